/*
 * Writes every log entry through one log4net logger, configured once from a file. Each message is
 * wrapped with request details into a JSON-like line. The public Warn, Error, Debug, Fatal and
 * Info overloads all go through one private Log method. That method reads the current HTTP request
 * when there is one and never lets a logging failure reach the caller.
 */
using log4net;
using log4net.Config;
using Newtonsoft.Json;
using System;
using System.IO;
using System.Web;

namespace MiviBex.Common
{
    public class LogHelper
    {
        private static readonly ILog _log = null;
        /// <summary>
        /// Under ASP.NET the config is "~/log4net.config" mapped to disk; otherwise it is
        /// "log4net.cfg" in the application base folder. ConfigureAndWatch applies the file again
        /// whenever it changes on disk.
        /// </summary>
        static LogHelper()
        {
            FileInfo fileInfo = null;
            if (HttpContext.Current != null)
            {
                fileInfo = new FileInfo(HttpContext.Current.Server.MapPath("~/log4net.config"));
            }
            else
            {
                string baseConfigPath = Path.Combine(AppDomain.CurrentDomain.SetupInformation.ApplicationBase, "log4net.cfg");
                fileInfo = new FileInfo(baseConfigPath);
            }
            XmlConfigurator.ConfigureAndWatch(fileInfo);

            _log = LogManager.GetLogger("default");
        }
        private static void Log(log4net.Core.Level level, object message)
        {
            Log(level, message, null);
        }
        private static void Log(log4net.Core.Level level, object message, Exception exception)
        {
            var ip = string.Empty;
            var userId = 0;
            // 包装日志消息
            LoggerModel logger = new LoggerModel
            {
                CreateTime = DateTime.Now,
                Message = message,
                Ex = exception,
                IP = ip,
                UserId = userId
            };
            try
            {
                // Outside a web request these fields keep their defaults (UserId 0, RequestTime 0,
                // AppVersion null); inside one they are read by name from the request's "UserID",
                // "RequestTime" and "AppVersion" values.
                if (HttpContext.Current != null && HttpContext.Current.Request != null)
                {
                    var request = HttpContext.Current.Request;
                    logger.UserId = request.Get("UserID").ToInt32();
                    logger.RequestTime = request.Get("RequestTime").ToLong();
                    logger.AppVersion = ConvertHelper.ToString(request.Get("AppVersion"));
                }
                logger.IP = HttpHelper.GetCustomerIp(false);
                // The exception is used twice: it is serialized inside the JSON text as Ex, and it
                // is passed to log4net so the configured layout can render it as well.
                _log.Logger.Log(null, level, logger.ToString(), exception);
            }
            catch (Exception ex)
            {
                // Any failure while building or writing the entry is reported once as
                // WriteLogError. A failure of that report is swallowed, so logging never throws.
                try { _log.Error("WriteLogError", ex); } catch { }
            }
        }

        public static void Warn(object message) { Log(log4net.Core.Level.Warn, message); }
        public static void Warn(object message, Exception exception) { Log(log4net.Core.Level.Warn, message, exception); }

        public static void Error(object message) { Log(log4net.Core.Level.Error, message); }
        public static void Error(object message, Exception exception) { Log(log4net.Core.Level.Error, message, exception); }

        public static void Debug(object message) { Log(log4net.Core.Level.Debug, message); }
        public static void Debug(object message, Exception exception) { Log(log4net.Core.Level.Debug, message, exception); }

        public static void Fatal(object message) { Log(log4net.Core.Level.Fatal, message); }
        public static void Fatal(object message, Exception exception) { Log(log4net.Core.Level.Fatal, message, exception); }

        public static void Info(object message) { Log(log4net.Core.Level.Info, message); }
        public static void Info(object message, Exception exception) { Log(log4net.Core.Level.Info, message, exception); }

        private class LoggerModel
        {
            public int ID { get; set; }
            public DateTime CreateTime { get; set; }
            public Exception Ex { get; set; }
            public string IP { get; set; }
            public object Message { get; set; }
            public int UserId { get; set; }
            public long RequestTime { get; set; }
            public string AppVersion { get; set; }
            /// <summary>
            /// 重写ToString方法，将实体转化为JSON
            /// </summary>
            public override string ToString()
            {
                // The outer braces are stripped so the fields read as a flat list, e.g.
                // {"ID":0,"UserId":5} becomes "ID":0,"UserId":5.
                var json = JsonConvert.SerializeObject(this);
                if (!string.IsNullOrEmpty(json))
                {
                    json = json.TrimStart('{');
                    json = json.TrimEnd('}');
                }
                return json ?? string.Empty;

            }
        }
    }
}
