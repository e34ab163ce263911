/*
 * Provides shared server settings and helpers for the web application. Global holds process-wide
 * state and password checks. SyncHelper opens a TCP connection to a main server, sends one
 * message, and reads back `<Message>` blocks until the peer closes or the socket times out; the
 * results are parsed into an ESSyncSetting. TmpSaveHelper loads one Excel template into a static
 * Spire workbook. It exports the template's bitmap pictures, registers them, and renames them in
 * the same workbook that TmpCreateWebContent later renders. WebCache picks Redis or the ASP.NET
 * cache from the session-state config, and UserCache layers per-user key prefixes over it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Drawing.Printing;
using System.Drawing;
using System.Net.Http.Headers;
using System.Net.Http;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.IO;
using StackExchange.Redis;
using System.ServiceProcess;
using Spire.Xls;

using ESBasic;


using ESCore;
using EsWeb.Utility;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;
using System.Web.Http;

namespace EsWeb
{
    public static class Global
    {
        public const int cstVbObjectError = -2147221504;
        public const string cstServiceName = "ES_Server";
        public const string cstSMCServiceName = "ES_SMCServer";
        public const string cstNFSService = "ES_NFS_Service";
        public const string cstIMServiceName = "GalteNia";
        public static string g_sSysPwdMD5;
        public static bool g_bNFSLoginOk;
        public static int g_un;
        public static ServerIni g_oIni = new ServerIni();
        public static cESSysSetting m_oSysSetting;
        public static ESImSetting g_oImSetting;
        public const string cstSyncService = "ES_Sync_Server";     

        public static bool g_bOnServer { get; set; }

        /// <summary>
        /// Not stored: every read calls Pubfunc.GetESVersion again.
        /// </summary>
        public static string g_sVersion
        {
            get { return Pubfunc.GetESVersion(); }
        }

        public static bool g_bOnDBServer { get; set; }

        public static CESTypeConnState g_connState = new CESTypeConnState();

        /// <summary>
        /// Only Int32 text counts, so "1.5" and "3000000000" both return false.
        /// </summary>
        public static bool IsNumeric(string value)
        {
            int retNum;
            return int.TryParse(value, out retNum);
        }

        /// <summary>
        /// Parsing uses the current thread's culture, so the same text can pass on one server and
        /// fail on another.
        /// </summary>
        public static bool IsDate(string value)
        {
            DateTime date;
            return DateTime.TryParse(value, out date);
        }

        /// <summary>
        /// Returns false for a null or empty password without touching the database. Otherwise it
        /// connects a settings repo through the shared g_connState and defers to CheckPwd.
        /// </summary>
        public static bool CheckSysAdminPwd(string pwd = "")
        {
            string newPwd = pwd;
            if (string.IsNullOrEmpty(newPwd))
            {
                return false;
            }

            var repo = new ESSysSettingRepo();
            repo.Connect(g_connState, "", "");
            if (!repo.CheckPwd(pwd, false))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Stores the MD5 of the new password and clears g_bNFSLoginOk together, so the next NFS
        /// use must log in again with the new hash.
        /// </summary>
        public static void LogSysPwd(string newPwd)
        {
            Global.g_sSysPwdMD5 = Pubfunc.MD5_Str(newPwd);
            Global.g_bNFSLoginOk = false;
        }

        /// <summary>
        /// g_oImSetting must be assigned before this is called; while it is null, the property read
        /// throws NullReferenceException.
        /// </summary>
        public static bool UseImServer()
        {
            return g_oImSetting.UseIm;
        }
    }

    public class SyncHelper
    {
        /// <summary>
        /// One socket per helper instance; NotifyMainServer replaces it on each call.
        /// </summary>
        private Socket m_oSocket = null;
        private bool m_bConnSucc;
        private ESSyncSetting m_oESSyncSetting = new ESSyncSetting();
        private ESSyncSettingRepo m_oESSyncSettingRepo = new ESSyncSettingRepo();

        /// <summary>
        /// Reset before connecting and set by CallBackConn, so anything waiting on it is released
        /// once a connect attempt finishes.
        /// </summary>
        private ManualResetEvent m_oTimeoutObject = new ManualResetEvent(false);

        public string ErrMsg = "";

        private enum CESEnum_ServerValid
        {
            notValid = 1,
            succ = 2,
            fail = 3,
        }

        /// <summary>
        /// Starts as notValid; DealMsg moves it to fail when a reply carries an error, and to succ
        /// otherwise.
        /// </summary>
        private CESEnum_ServerValid m_iServerValid = CESEnum_ServerValid.notValid;

        /// <summary>
        /// Replaces the repo created by the field initializer with the caller's, which DealMsg uses
        /// to look up existing distribution servers.
        /// </summary>
        public SyncHelper(ESSyncSettingRepo settingRepo)
        {
            m_oESSyncSettingRepo = settingRepo;
        }

        /// <summary>
        /// 将域名转换成IP地址
        /// </summary>
        /// <param name="hostname"></param>
        /// <returns></returns>
        private static string GetIPAddress(string hostname)
        {
            // Returns the first IPv4 address in the DNS answer. If there is none, the hostname
            // comes back unchanged, and the later IPAddress.Parse throws.
            IPHostEntry hostEntry = Dns.GetHostEntry(hostname);

            foreach (IPAddress addr in hostEntry.AddressList)
            {
                if (addr.AddressFamily == AddressFamily.InterNetwork)      //ipv4
                {
                    string ip = addr.ToString();
                    return ip;
                }
            }
            return hostname;
        }

        /// <summary>
        /// Splits complete `&lt;Message ...&lt;/Message&gt;` blocks off the front of the buffer and
        /// passes each to DealMsg. An unfinished tail is returned so the next receive can complete
        /// it.
        /// </summary>
        private string UnPack(string orgStr)
        {
            string oneMsg;

            int begin = orgStr.IndexOf("<Message");
            int end = orgStr.IndexOf("</Message>");
            if (begin == -1 || end == -1)
            {
                return orgStr;
            }
            while (begin != -1 && end != -1)
            {
                // The +10 is the length of "</Message>". For "<Message>x</Message><Mess": begin 0,
                // end 10, length 20 gives "<Message>x</Message>", and "<Mess" is kept.
                oneMsg = orgStr.Substring(begin, end - begin + 10);
                DealMsg(oneMsg);
                orgStr = orgStr.Substring(end + 10);
                begin = orgStr.IndexOf("<Message");
                end = orgStr.IndexOf("</Message>");
            }
            return orgStr;
        }

        /// <summary>
        /// Only shuts down both directions of a connected socket, and ignores any exception raised
        /// while doing so.
        /// </summary>
        public void DisposeSocket()
        {
            try
            {
                if (m_oSocket != null && m_oSocket.Connected)
                    m_oSocket.Shutdown(SocketShutdown.Both);
            }
            catch (Exception err)
            {
            }

        }

        /// <summary>
        /// Returns silently when there is no connected socket. The text goes out as raw UTF-8 with
        /// no length prefix or terminator added.
        /// </summary>
        public void SendMsg(string msg)
        {
            try
            {
                if (m_oSocket == null || !m_oSocket.Connected)
                {
                    return;
                }
                string ss = msg;
                Byte[] byteNumber = System.Text.Encoding.UTF8.GetBytes(ss);
                m_oSocket.Send(byteNumber);
            }
            catch (Exception ee)
            {
                throw ee;
            }
        }

        /// <summary>
        /// Each reply sets the validity state. An Err text records fail plus ErrMsg and stops. Any
        /// other reply marks success, and a registration reply fills m_oESSyncSetting.DistServer.
        /// </summary>
        private void DealMsg(string msg)
        {
            if (string.IsNullOrEmpty(msg))
            {
                return;
            }
            SyncMsg oSyncMsg = new SyncMsg();
            oSyncMsg.FromXml(msg);

            if (!string.IsNullOrEmpty(oSyncMsg.Err))
            {
                m_iServerValid = CESEnum_ServerValid.fail;
                ErrMsg = oSyncMsg.Err;
                return;
            }

            m_iServerValid = CESEnum_ServerValid.succ;

            if (oSyncMsg.Op == CESEnum_Syncop.esopRegist)
            {
                ESDistServer oEsAdderess = new ESDistServer();

                // When a server with this name already exists, its id is reused, so the setting
                // points at the existing record.
                if (m_oESSyncSettingRepo.DistServerExists(oSyncMsg.DistServer.DistServerName, ref oEsAdderess))
                {
                    m_oESSyncSetting.DistServer.DistServerId = oEsAdderess.DistServerId;
                }
                m_oESSyncSetting.DistServer.DistServerName = oSyncMsg.DistServer.DistServerName;
                m_oESSyncSetting.DistServer.DistServerIp = oSyncMsg.DistServer.DistServerIp;
                m_oESSyncSetting.DistServer.DistServerPort = oSyncMsg.DistServer.DistServerPort;
                m_oESSyncSetting.DistServer.WinLogin = oSyncMsg.DistServer.WinLogin;
                m_oESSyncSetting.DistServer.WinPwd = oSyncMsg.DistServer.WinPwd;
                m_oESSyncSetting.DistServer.RootPath = oSyncMsg.DistServer.RootPath;
            }
        }

        /// <summary>
        /// Reads until Receive returns 0 (the peer closed) or throws, for example after the 1000 ms
        /// receive timeout; either way the loop ends. One Decoder is kept across reads, so a UTF-8
        /// character split between two receives still decodes correctly.
        /// </summary>
        private string RecMsg()
        {
            string str = "";
            Decoder decoder = Encoding.UTF8.GetDecoder();
            try
            {
                while (true)
                {
                    // A fresh 2 MiB buffer is allocated for every Receive call.
                    byte[] buffer = new byte[1024 * 1024 * 2];
                    int len = m_oSocket.Receive(buffer);
                    if (len == 0)
                    {
                        break;
                    }
                    char[] chars = new char[decoder.GetCharCount(buffer, 0, len)];
                    int charLength = decoder.GetChars(buffer, 0, len, chars, 0);
                    string strTmp = new string(chars, 0, charLength);
                    str += strTmp;

                    // Unpacking after every read hands complete messages to DealMsg as soon as
                    // they arrive, so only the unfinished remainder accumulates in str.
                    str = UnPack(str); //拆包
                }
            }
            catch (Exception ex)
            {
                DisposeSocket();
            }
            return str;
        }

        /// <summary>
        /// Records whether the socket passed as AsyncState ended up connected. The finally block
        /// signals m_oTimeoutObject even when reading Connected throws.
        /// </summary>
        private void CallBackConn(IAsyncResult res)
        {
            try
            {
                if (res != null)
                {
                    Socket oSktTmp = (Socket)res.AsyncState;
                    m_bConnSucc = oSktTmp.Connected;
                }
            }
            catch (Exception e)
            {
            }
            finally
            {
                m_oTimeoutObject.Set();
            }
        }

        /// <summary>
        /// Resolves the server, connects with a blocking Connect, sends msg, then reads until close
        /// or timeout. It returns the registration data DealMsg collected, or null when no
        /// distribution server IP arrived. The socket is shut down on every path.
        /// </summary>
        public ESSyncSetting NotifyMainServer(string server, int port, string msg)
        {
            try
            {
              
                IPAddress tmpIP;
                // Literal IPs are used as given; anything else goes through DNS first.
                if (!IPAddress.TryParse(server, out tmpIP))
                {
                    server = GetIPAddress(server);
                }
                IPAddress ip = IPAddress.Parse(server);
                IPEndPoint endPoint = new IPEndPoint(ip, port);
                m_oSocket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                // These 1000 ms timeouts are what end RecMsg when the server keeps the connection
                // open without sending more.
                m_oSocket.ReceiveTimeout = 1000;
                m_oSocket.SendTimeout = 1000;

                m_bConnSucc = false;

                m_oTimeoutObject.Reset();

                m_oSocket.Connect(endPoint); //连接

                if (m_oSocket == null)
                {
                    ErrMsg = "connect socket error";
                    return null;
                }

                SendMsg(msg);
                RecMsg();
                // An empty IP means no registration reply was handled, so the caller gets null
                // instead of a half-filled setting.
                if (string.IsNullOrWhiteSpace(m_oESSyncSetting.DistServer.DistServerIp))
                {
                    m_oESSyncSetting = null;
                }
                return m_oESSyncSetting;

            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                DisposeSocket();
            }
        }

    }

}

namespace EsWeb.Utility
{
    /// <summary>工作表和图表操作类.
    /// 
    /// </summary>
    public class TmpSaveHelper
    {
        //插入 excel图片
        const int idx_sh = 0;
        /// <summary>
        /// Column indexes into each 8-element row that GetTmpPics builds: sheet number, top row,
        /// left column, left, top, height, width and name.
        /// </summary>
        const int idx_r = 1;
        const int idx_c = 2;
        const int idx_left = 3;
        const int idx_top = 4;
        const int idx_height = 5;
        const int idx_width = 6;
        const int idx_name = 7;
        const string sPicExt = ".bmp";

        /// <summary>
        /// One static workbook shared by all callers. TmpSave_TmpPic loads it, and GetTmpPics,
        /// ChangePicNames and TmpCreateWebContent read it, so those need TmpSave_TmpPic to have run
        /// first.
        /// </summary>
        private static Spire.Xls.Workbook m_oXl;  //excel 对象

        //将tmp 图表保存为 图片
        public static void GetTmpPics(string path, ref List<List<object>> arrPic, ref Int32 num, string sFilePath, List<ExcelPicture> picList)
        {
            // Becomes the number of saved pictures minus one, so num is -1 when no bitmap was
            // exported.
            var numIndex = -1;
            string imgPathForSave = "";
            string pictureFileName = "";
            Dictionary<string, Int32> imgNames = new Dictionary<string, int>();
            int iCount = 0;

            foreach (Worksheet oWs in m_oXl.Worksheets)
            {
                var oPics = oWs.Pictures;

                if (oPics.Count <= 0)
                {
                    continue;
                }
                foreach (ExcelPicture ep in oPics)
                {
                    if (ep.ShapeType == ExcelShapeType.Bitmap)
                    {
                        // The file name is keyed by 1-based sheet number and anchor cell: sheet
                        // index 0, row 3, column 2 gives "pic_1_3_2.bmp". Of two bitmaps anchored
                        // at the same cell, only the first is saved.
                        pictureFileName = "pic_" + (oWs.Index + 1) + "_" + ep.TopRow + "_"
                                + ep.LeftColumn
                                + sPicExt;
                        //检测文件名是否重复，如果重复，则跳过
                        if (imgNames.ContainsKey(pictureFileName))
                        {
                            continue;
                        }
                        imgNames.Add(pictureFileName, 0);//加入到图片列表中

                        numIndex = numIndex + 1;
                        var arr = new object[8];
                        arr[0] = oWs.Index + 1;
                        arr[1] = ep.TopRow;
                        arr[2] = ep.LeftColumn;

                        imgPathForSave = Path.Combine(path, pictureFileName);
                        ep.SaveToImage(imgPathForSave);
                        // Positions and sizes are converted from pixels to points before being
                        // stored in the row.
                        arr[3] = Px2Pt(ep.Left);
                        arr[4] = Px2Pt(ep.Top);
                        arr[5] = Px2Pt(ep.Height);
                        arr[6] = Px2Pt(ep.Width);
                        arr[7] = ep.Name;
                        arrPic.Add(new List<object>(arr));
                        iCount++;
                    }
                }
            }
            num = numIndex;
        }

        /// <summary>
        /// 保存模板图片: loads the template file into the shared workbook (which TmpCreateWebContent then reads),
        /// exports its pictures to workDir, stores each as a picture of the template (ES_TmpPic, the old ones
        /// cleared first) and renames it in the workbook to its picture number.
        /// </summary>
        public static void TmpSave_TmpPic(string rtId, string workDir, CESTypeConnState st, string tmpPath)
        {
            // A new workbook is loaded on each call, replacing the one earlier calls left in
            // m_oXl.
            m_oXl = new Spire.Xls.Workbook();
            m_oXl.LoadFromFile(tmpPath);
            var arrPic = new List<List<object>>();
            int num = 0;
            GetTmpPics(workDir, ref arrPic, ref num, tmpPath, null);

            var repo = new cTmpRepo();
            repo.Connect(st, "", "");
            // The template's old pictures are cleared before the loop adds the new ones.
            repo.ClearTmpPic(rtId);
            var names = new List<string>();
            foreach (var pic in arrPic)
            {
                // Rebuilds the same sheet_row_col part used for the exported file name, so the
                // path handed to AddTmpPic matches the saved file.
                string cell = pic[idx_sh] + "_" + pic[idx_r] + "_" + pic[idx_c];
                string no = repo.AddTmpPic(rtId, Path.Combine(workDir, "pic_" + cell + sPicExt));
                // Each entry has the form "sheet_row_col_name:number", for example "1_3_2_Picture
                // 1:5". ChangePicNames splits the joined entries on ';' and ':', which it assumes
                // do not occur inside names.
                names.Add(cell + "_" + pic[idx_name] + ":" + no);
            }
            ChangePicNames(string.Join(";", names));
        }

       
        //将像素转化成 pt
        private static double Px2Pt(double v)
        {
            // Assumes 96 pixels and 72 points per inch, so 96 px becomes 72 pt.
            return v * 72 / 96;
        }

        /// <summary>
        /// 修改图片名字
        /// </summary>
        /// <param name="picChangedNames"></param>
        public static void ChangePicNames(string picChangedNames)
        {
            // An empty or null list leaves the workbook unchanged.
            if (string.IsNullOrEmpty(picChangedNames))
            {
                return;
            }

            var pics = picChangedNames.Split(';');
            var hsNames = new Hashtable();

            foreach (var pic in pics)
            {
                var arr = pic.Split(':');
                // Hashtable.Add throws on a repeated key, so each sheet_row_col_name may appear
                // only once.
                hsNames.Add(arr[0], arr[1]);
            }
            string key = "";

            foreach (Worksheet oWs in m_oXl.Worksheets)
            {
                var oPics = oWs.Pictures;
                var iSh = oWs.Index + 1;

                if (oPics.Count <= 0)
                {
                    continue;
                }
                foreach (ExcelPicture ep in oPics)
                {
                    if (ep.ShapeType == ExcelShapeType.Bitmap)
                    {
                        // Built in the same format TmpSave_TmpPic writes. A picture is renamed
                        // only when its sheet, anchor cell and current name all match an entry.
                        key = iSh + "_" + ep.TopRow + "_" + ep.LeftColumn + "_" + ep.Name;

                        if (hsNames.ContainsKey(key))
                        {
                            ep.Name = hsNames[key].ToString();
                        }
                    }
                }
            }
        }

        //生成WEB页面
        public static bool TmpCreateWebContent(string sFilePath, ref string sCss, string shXml, string sXml, string workDir, ref string sErr)
        {
            // Renders from the shared m_oXl. Failures from the renderer or from any exception both
            // come back as false, with the exception message placed in sErr.
            try
            {
                if (new ModGetWebContent()
                    .tmp_createWebContent(ref sCss, shXml, sXml, sFilePath, ref sErr,m_oXl) == false)
                {
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                sErr = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Releases every runtime reference the COM wrapper holds for o.
        /// </summary>
        private static void NAR(object o)
        {
            try
            {
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(o);
            }
            finally
            {
                o = null;
            }
        }
    }
}

namespace EsWeb.Utility
{
    public static class ApiValid
    {
        /// <summary>
        /// Extension for validating a class name. CR and LF are removed and the text trimmed before
        /// checking. Empty results and any comma throw ApiException with code -1, and a null txt
        /// throws at Replace.
        /// </summary>
        public static string ValidClassName(this string txt, string name = "")
        {
            txt = txt.Replace("\r", "").Replace("\n", "").Trim();
            if (string.IsNullOrWhiteSpace(txt))
            {
                throw new ApiException(-1, "不能为空");
            }

            if (txt.IndexOf(',') > -1)
            {
                throw new ApiException(-1, "不能输入 ','号");
            }
            return txt;
        }
    }
}

namespace EsWeb
{
    public class WebCache
    {
        static ICache _cache;
        /// <summary>
        /// Created on first use. Redis is chosen only when session state is Custom with the
        /// provider "RedisSessionProvider", and it reuses that provider's configured parameters.
        /// Any other setup uses the in-process ASP.NET cache.
        /// </summary>
        public static ICache Cache
        {
            get
            {
                if (_cache == null)
                {
                    var sessionStateSection = (System.Web.Configuration.SessionStateSection)System.Configuration.ConfigurationManager.GetSection("system.web/sessionState");
                    if (sessionStateSection.Mode == System.Web.SessionState.SessionStateMode.Custom
                        && sessionStateSection.CustomProvider == "RedisSessionProvider")
                    {
                        var setting = sessionStateSection.Providers[sessionStateSection.CustomProvider];
                        _cache = new RedisCache(setting.Parameters);
                    }
                    else
                    {
                        _cache = new InnerCache();
                    }
                }
                return _cache;
            }
        }

        /// <summary>
        /// Keys get "_" plus the short name of T appended, so Get&lt;int&gt;("a") and
        /// Get&lt;string&gt;("a") read different entries.
        /// </summary>
        public static T Get<T>(string key = "")
        {
            return Cache.Get<T>(key + "_" + typeof(T).GetShortName());
        }

        /// <summary>
        /// Empty key and the default lifetime of 5 minutes.
        /// </summary>
        public static void Set<T>(T obj)
        {
            Set<T>("", obj, 5);
        }

        public static void Set<T>(string key, T obj, double minutes = 5)
        {
            Cache.Set(key + "_" + typeof(T).GetShortName(),
                obj, minutes);
        }

        public static void Remove<T>(string key = "")
        {
            Cache.Remove(key + "_" + typeof(T).GetShortName());
        }

        /// <summary>
        /// Uses the key exactly as given with no type suffix, so the caller must pass the full
        /// stored key, as UserCache.Clear does.
        /// </summary>
        public static void Remove(string key)
        {
            Cache.Remove(key);
        }
    }

    public class InnerCache : ICache
    {
        static System.Web.Caching.Cache _cache;
        /// <summary>
        /// Captures HttpContext.Current.Cache on first access, so that first call must happen
        /// inside a request.
        /// </summary>
        public static System.Web.Caching.Cache Cache
        {
            get
            {
                if (_cache == null)
                {
                    _cache = System.Web.HttpContext.Current.Cache;
                }
                return _cache;
            }
        }

        /// <summary>
        /// Missing entries return default(T); an entry of another type makes the cast throw
        /// InvalidCastException.
        /// </summary>
        public T Get<T>(string key)
        {
            var val = Cache.Get(key);
            if (val == null)
            {
                return default(T);
            }
            return (T)val;
        }

        public void Set(string key, object obj, double minutes = 5)
        {
            // Absolute expiry with no sliding window: reading an entry does not extend its life.
            Cache.Insert(key, obj, null, DateTime.Now.AddMinutes(minutes), System.Web.Caching.Cache.NoSlidingExpiration);
        }

        public void Remove(string key)
        {
            Cache.Remove(key);
        }
    }

    public class RedisCache : ICache
    {
        /// <summary>
        /// Static and assigned in every constructor, so the most recently built RedisCache decides
        /// the connection for all instances.
        /// </summary>
        static ConnectionMultiplexer Multiplexer;
        /// <summary>
        /// The primitive types that Set stores natively and that Get converts back with
        /// Convert.ChangeType; every other type goes through JSON.
        /// </summary>
        static List<Type> types = new List<Type>() {
            typeof(string), typeof(double), typeof(int), typeof(long), typeof(bool), typeof(byte[])
        };
        /// <summary>
        /// -1 asks StackExchange.Redis for the configuration's default database.
        /// </summary>
        int DefaultDB = -1;

        static Newtonsoft.Json.JsonSerializerSettings JsonSetting => JsonSerializeObj.JsonSetting;

        public RedisCache(System.Collections.Specialized.NameValueCollection parameters)
        {
            // The port defaults to 6379 when the parameters have none; accessKey, when present,
            // becomes the password.
            var hostport = string.Format("{0}:{1}", parameters["host"],
                parameters.ContainsKey("port") ? parameters["port"] : "6379");
            var config = new ConfigurationOptions();
            config.EndPoints.Add(hostport);
            if (parameters.ContainsKey("accessKey"))
            {
                config.Password = parameters["accessKey"];
            }
            Multiplexer = ConnectionMultiplexer.Connect(config);
        }

        public T Get<T>(string key)
        {
            var val = Multiplexer.GetDatabase(DefaultDB).StringGet(key);
            if (!val.HasValue)
            {
                return default(T);
            }
            var type = typeof(T);
            if (types.Contains(type))
            {
                return (T)Convert.ChangeType(val, type);
            }
            // Non-primitive values are JSON text written by Set with the same serializer settings.
            return Newtonsoft.Json.JsonConvert.DeserializeObject<T>(val, JsonSetting);
        }

        public void Set(string key, object obj, double minutes = 5)
        {
            // Minutes become whole seconds, truncated: 5 gives 300 s, and 0.5 gives 30 s.
            var timeSpan = new TimeSpan(0, 0, (int)(minutes * 60));
            if (obj is string)
            {
                Multiplexer.GetDatabase(DefaultDB).StringSet(key, (string)obj, timeSpan);
            }
            else if (obj is double)
            {
                Multiplexer.GetDatabase(DefaultDB).StringSet(key, (double)obj, timeSpan);
            }
            else if (obj is int)
            {
                Multiplexer.GetDatabase(DefaultDB).StringSet(key, (int)obj, timeSpan);
            }
            else if (obj is long)
            {
                Multiplexer.GetDatabase(DefaultDB).StringSet(key, (long)obj, timeSpan);
            }
            else if (obj is bool)
            {
                Multiplexer.GetDatabase(DefaultDB).StringSet(key, (bool)obj, timeSpan);
            }
            else if (obj is byte[])
            {
                Multiplexer.GetDatabase(DefaultDB).StringSet(key, (byte[])obj, timeSpan);
            }
            else
            {
                // Anything not matched above is stored as JSON, which Get deserializes for
                // non-listed types.
                Multiplexer.GetDatabase(DefaultDB).StringSet(key, Newtonsoft.Json.JsonConvert.SerializeObject(obj, JsonSetting), timeSpan);
            }
        }

        public void Remove(string key)
        {
            Multiplexer.GetDatabase(DefaultDB).KeyDelete(key);
        }
    }

    /// <summary>
    /// Scopes cache entries to one database, user and session by prefixing every key.
    /// </summary>
    public class UserCache
    {
        public string Pre;
        public UserCache(string db, int uid, string sesId)
        {
            // For db "main", uid 7 and session "abc", the prefix is "main_7_abc_".
            Pre = db + "_" + uid + "_" + sesId + "_";
        }

        public T Get<T>()
        {
            // This passes an empty key, so the lookup is Pre. It reads the value
            // written by Set<T>(obj), which stores under Pre.
            return Get<T>("");
        }

        /// <summary>
        /// Records a full WebCache key under this prefix so Clear can delete it later. The lock
        /// guards the shared static registry.
        /// </summary>
        void _SaveKeys(string key)
        {
            lock (Keys)
            {
                if (!Keys.ContainsKey(Pre))
                {
                    Keys.Add(Pre, new HashSet<string>());
                }
                if (!Keys[Pre].Contains(key))
                {
                    Keys[Pre].Add(key);
                }
            }
        }

        /// <summary>
        /// Removes every key this process registered under the prefix, then forgets the prefix.
        /// Entries stored under the same prefix by another process are not listed here.
        /// </summary>
        public void Clear()
        {
            lock (Keys)
            {
                if (!Keys.ContainsKey(Pre))
                {
                    return;
                }
                foreach (var key in Keys[Pre])
                {
                    WebCache.Remove(key);
                }
                Keys[Pre].Clear();
                Keys.Remove(Pre);
            }
        }

        /// <summary>
        /// Writes under the bare prefix, the key that Get&lt;T&gt;() reads.
        /// </summary>
        public void Set<T>(T obj)
        {
            Set<T>("", obj);
        }

        /// <summary>
        /// This registry is static and kept in process memory, shared by all instances and
        /// accessed under a lock on itself. With Redis, Clear only reaches keys set through this process.
        /// </summary>
        static Dictionary<string, HashSet<string>> Keys = new Dictionary<string, HashSet<string>>();
        public T Get<T>(string key)
        {
            return WebCache.Get<T>(Pre + key);
        }

        public void Set<T>(string key, T obj)
        {
            // Records the exact key WebCache.Set builds, with the type suffix, because Clear
            // removes keys verbatim.
            _SaveKeys(Pre + key + "_" + typeof(T).GetShortName());
            WebCache.Set<T>(Pre + key, obj);
        }

        /// <summary>
        /// Deletes the cache entry but leaves its key in the registry; a later Clear simply removes
        /// it again.
        /// </summary>
        public void Remove<T>(string key)
        {
            WebCache.Remove<T>(Pre + key);
        }
    }
}
