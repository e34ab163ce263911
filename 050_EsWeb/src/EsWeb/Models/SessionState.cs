using System;
using System.Collections.Concurrent;
using System.IO;
using System.Xml;
using EsWeb.Utility.Im;

namespace EsWeb.Models
{
    /// <summary>An error an action answers with: ret (ErrNumber) and its text, turned into an ApiResult by
    /// BaseApiController.OnException.</summary>
    public class ApiException : Exception
    {
        public int ErrNumber { get; }

        public ApiException(int errNumber, string message) : base(message)
        {
            ErrNumber = errNumber;
        }
    }

    /// <summary>
    /// What the site keeps for the logged-in sessions beside the ASP.NET session: objects by key (the IM connection of
    /// a session is "im &lt;sesId&gt;") and the session's last activity in the ES server's session table.
    /// </summary>
    public static class SessionState
    {
        public static readonly ConcurrentDictionary<string, object> Values = new ConcurrentDictionary<string, object>();

        public static SessionValues Instance { get; } = new SessionValues();

        public class SessionValues
        {
            public object this[string key]
            {
                get { return Values.TryGetValue(key, out var v) ? v : null; }
                set { if (value == null) Values.TryRemove(key, out _); else Values[key] = value; }
            }
        }

        /// <summary>Closes and forgets the IM connection of the session.</summary>
        public static void CloseIm(string sesId)
        {
            if (Values.TryRemove("im " + sesId, out var o) && o is ImClient im) im.Dispose();
        }

        /// <summary>Stamps the session's last activity in ES_SesLog, which the server's time-out reads.</summary>
        public static void UpdLastActTime(CESTypeConnState st)
        {
            if (string.IsNullOrEmpty(st.loginInfo.sesId)) return;
            st.db = "ESSystem";
            var dba = DBHelper.CreateDba(st);
            if (dba == null) return;
            var ps = new CLDBCommon.cESParams();
            ps.SetDate(0, "LastActTime", DateTime.Now);
            ps.SetText(1, "SesId", st.loginInfo.sesId);
            var sql = "update ES_SesLog set LastActTime=? where SesId=?";
            dba.ExecSql(ref sql, ps);
        }
    }

    /// <summary>The WebSocket push's TLS settings, kept in ws.config beside Web.config: whether to use wss, the
    /// certificate (its bytes, Base64 in the file), its name and password.</summary>
    public class WebSocketSetting
    {
        public bool Ssl;
        public string Name;
        public string Pw;
        public byte[] Cert;

        public static WebSocketSetting FromXmlFile(string path)
        {
            var s = new WebSocketSetting();
            if (!File.Exists(path)) return s;
            var doc = new XmlDocument();
            doc.Load(path);
            var x = doc.DocumentElement;
            s.Ssl = x.GetAttribute("ssl") == "1";
            s.Name = x.GetAttribute("name");
            s.Pw = x.GetAttribute("pw");
            var cert = x.SelectSingleNode("cert")?.InnerText;
            s.Cert = string.IsNullOrEmpty(cert) ? null : Convert.FromBase64String(cert);
            return s;
        }

        public void ToXmlFile(string path)
        {
            var doc = new XmlDocument();
            var x = (XmlElement)doc.AppendChild(doc.CreateElement("ws"));
            x.SetAttribute("ssl", Ssl ? "1" : "0");
            x.SetAttribute("name", Name ?? "");
            x.SetAttribute("pw", Pw ?? "");
            if (Cert != null) x.AppendChild(doc.CreateElement("cert")).InnerText = Convert.ToBase64String(Cert);
            doc.Save(path);
        }
    }
}
