using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using ES_Tests;
using Xunit;

namespace ObmeNix.Tests
{
    /// <summary>
    /// The ES databases of ES.Tests (EsDatabase) with a WeChat Work app and a DingTalk app of the application registered
    /// in ESSystem and BriroDor's official-account tables, and a copy of 031_ObmeNix/web (its Web.config naming the application's database) started through
    /// start-obmenix.sh.
    /// </summary>
    public class Site : EsDatabase, IDisposable
    {
        public const int Port = 8096, WxAgentId = 1000002, DingAgentId = 2000003;
        public const string CorpId = "wwtestcorp", Token = "wxtoken";
        /// <summary>The app's EncodingAESKey: 43 characters, Base64 of a 32-byte AES key without its "=".</summary>
        public static readonly string AesKey = Convert.ToBase64String(Enumerable.Range(1, 32).Select(i => (byte)i).ToArray()).TrimEnd('=');
        readonly string m_run, m_root;

        public Site()
        {
            Exec(Dba("ESSystem"), "insert into ES_WxApp (Id, AppId, CorpId, AgentId, WxAppName, Secret, Token, EncodingAESKey, AppType) values (1, "
                + AppId + ", '" + CorpId + "', " + WxAgentId + ", 'tests', 'secret', '" + Token + "', '" + AesKey + "', 0)");
            Exec(Dba("ESSystem"), "insert into ES_DingApp (Id, AppId, CorpId, AgentId, DingAppName, Secret, AppKey) values (1, "
                + AppId + ", 'dingcorp', " + DingAgentId + ", 'tests ding', 'secret', 'dingkey')");
            // The official accounts' tables (BriroDor), in the databases that connStrEsMp names.
            BriroDorSchema.Load(AppDb, "ESSystem");
            string repo = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(repo, "Backend.sln"))) repo = Path.GetDirectoryName(repo);
            m_run = Path.Combine(Path.GetTempPath(), "obmenix-test-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            m_root = Path.Combine(m_run, "site");
            Directory.CreateDirectory(m_run);
            using (var p = Process.Start("cp", "-a \"" + Path.Combine(repo, "031_ObmeNix", "web") + "\" \"" + m_root + "\"")) p.WaitForExit();
            // The in-process host of the pages behind the login (MobileHost) is loaded from the site's bin.
            // Its shadow copies find the kernel32 stand-in beside ES.dll through a dllmap, as the start script's
            // LD_LIBRARY_PATH does.
            File.Copy(typeof(Site).Assembly.Location, Path.Combine(m_root, "bin", "ObmeNix.Tests.dll"), true);
            File.WriteAllText(Path.Combine(m_root, "bin", "ES.dll.config"), "<configuration><dllmap dll=\"kernel32\" target=\""
                + Path.Combine(m_root, "bin", "libkernel32.so") + "\" /></configuration>");
            string config = Path.Combine(m_root, "Web.config");
            File.WriteAllText(config, File.ReadAllText(config).Replace("key=\"db\" value=\"ESApp1\"", "key=\"db\" value=\"" + AppDb + "\"")
                .Replace("127.0.0.1:8086", "127.0.0.1:" + Port));
            Run("");
            for (int i = 0; i < 120 && !Ready(); i++) Thread.Sleep(1000);
        }

        MobileHost m_pages;
        /// <summary>The site's pages in-process, behind the login (see MobileHost), started on first use.</summary>
        public MobileHost Pages { get { return m_pages ?? (m_pages = MobileHost.Start(m_root)); } }

        bool Ready()
        {
            try { using (var c = Client()) return c.GetAsync("M/Login").Result.StatusCode == HttpStatusCode.OK; }
            catch (Exception) { return false; }
        }

        void Run(string arg)
        {
            var psi = new ProcessStartInfo("/bin/sh", Path.Combine(m_root, "start-obmenix.sh") + " " + arg) { UseShellExecute = false, RedirectStandardOutput = true };
            psi.EnvironmentVariables["OBMENIX_PORT"] = Port.ToString();
            psi.EnvironmentVariables["OBMENIX_FCGI_PORT"] = (Port + 1000).ToString();
            psi.EnvironmentVariables["OBMENIX_RUN"] = m_run;
            using (var p = Process.Start(psi))
            {
                p.StandardOutput.ReadToEnd();
                p.WaitForExit();
            }
        }

        /// <summary>A client of the site with its own cookies (its own ASP.NET session).</summary>
        public HttpClient Client()
        {
            var c = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer(), AllowAutoRedirect = false });
            c.BaseAddress = new Uri("http://127.0.0.1:" + Port + "/");
            c.Timeout = TimeSpan.FromMinutes(3);
            return c;
        }

        /// <summary>
        /// A text encrypted for the WeChat Work app as its server sends it (AES-256-CBC with the app's key, IV its first
        /// 16 bytes: 16 random bytes, the length big-endian, the text, the corp id, padded PKCS#7 to 32).
        /// </summary>
        public static string Encrypt(string text)
        {
            byte[] key = Convert.FromBase64String(AesKey + "=");
            byte[] msg = Encoding.UTF8.GetBytes(text), corp = Encoding.UTF8.GetBytes(CorpId);
            byte[] len = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(msg.Length));
            byte[] plain = new byte[16].Concat(len).Concat(msg).Concat(corp).ToArray();
            int pad = 32 - plain.Length % 32;
            plain = plain.Concat(Enumerable.Repeat((byte)pad, pad)).ToArray();
            using (var aes = Aes.Create())
            {
                aes.Key = key;
                aes.IV = key.Take(16).ToArray();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.None;
                return Convert.ToBase64String(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length));
            }
        }

        /// <summary>The callback's signature: SHA1 over the sorted token, timestamp, nonce and cipher text.</summary>
        public static string Sign(string timestamp, string nonce, string encrypt)
        {
            var parts = new[] { Token, timestamp, nonce, encrypt };
            Array.Sort(parts, StringComparer.Ordinal);
            using (var sha = SHA1.Create())
                return string.Concat(sha.ComputeHash(Encoding.ASCII.GetBytes(string.Concat(parts))).Select(b => b.ToString("x2")));
        }

        public void Dispose()
        {
            Run("stop");
            Directory.Delete(m_run, true);
        }
    }

    [CollectionDefinition("site")]
    public class SiteCollection : ICollectionFixture<Site> { }
}
