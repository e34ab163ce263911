/*
 * Writes log entries through log4net and adds request details to each entry. A static constructor
 * finds the log4net config file, starts watching it and takes the logger named "DNLog". The config
 * file sits under the site root when a web request is running, and under the application base
 * folder otherwise. The public Warn, Error, Debug, Fatal and Info methods pass their level to
 * AddLog. AddLog packs the message, exception, time and request fields into a LogInfo, turns it
 * into JSON with the outer braces removed and writes it. Failures inside AddLog are swallowed, so
 * logging never throws back to its caller.
 */
using log4net;
using System;
using System.Web;
using System.IO;
using log4net.Config;
using System.Diagnostics;
using Newtonsoft.Json;

namespace MiviBex.Common
{
    /// <summary>
    /// 日志帮助类
    /// </summary>
    public class LogHelper
    {
        /// <summary>
        /// Set once by the static constructor and shared by every call, so all entries go to this
        /// one logger.
        /// </summary>
        private static readonly ILog log;

        /// <summary>
        /// Runs before the first use of any member, so log4net is configured before AddLog writes
        /// anything.
        /// </summary>
        static LogHelper()
        {
            FileInfo configPath = null;
            // HttpContext.Current is non-null only on a thread serving a web request; background
            // threads and non-web hosts take the else branch.
            if (HttpContext.Current != null)
            {
                // MapPath resolves "/Config/Log4net.Config" against the site root, not against the
                // folder of the current page.
                configPath = new FileInfo(HttpContext.Current.Server.MapPath("/Config/Log4net.Config"));
            }
            else
            {
                string configFilePath = Path.Combine(AppDomain.CurrentDomain.SetupInformation.ApplicationBase, @"Config\Log4net.Config");
                configPath = new FileInfo(configFilePath);
            }
            //配置监控 当文件发生改变的时候 立马将其写入
            XmlConfigurator.ConfigureAndWatch(configPath);
            // The level and appenders come from the config entry for "DNLog", or from the root
            // logger if no entry has that name.
            log = LogManager.GetLogger("DNLog");
        }

        #region 记录相关

        /// <summary>
        /// 记录相关
        /// </summary>
        /// <param name="level"></param>
        /// <param name="message"></param>
        private static void AddLog(log4net.Core.Level level, object message)
        {
            // Passes a null exception, so the Exception property is serialized as null for these
            // entries.
            AddLog(level, message, null);
        }

        /// <summary>
        /// 记录相关
        /// </summary>
        /// <param name="level"></param>
        /// <param name="message"></param>
        /// <param name="exception"></param>
        private static void AddLog(log4net.Core.Level level, object message, Exception exception)
        {
            // These defaults stay in place when no web request is running: UserId stays 0,
            // RequestTime 0 and AppVersion null.
            string userName = string.Empty;
            int userId = 0;
            LogInfo logInfo = new LogInfo();
            logInfo.LogTime = DateTime.Now;
            logInfo.Message = message;
            logInfo.Exception = exception;
            logInfo.UserName = userName;
            logInfo.UserId = userId;
            try
            {
                if (HttpContext.Current != null && HttpContext.Current.Request != null)
                {
                    var context = HttpContext.Current.Request;
                    // The HttpRequest indexer searches the query string, form, cookies and server
                    // variables in turn, so userId, RequestTime and AppVersion may come from any
                    // of them.
                    logInfo.UserId = ConvertHelper.ToInt32(context["userId"]);
                    logInfo.RequestTime = ConvertHelper.ToLong(context["RequestTime"]);
                    logInfo.AppVersion = ConvertHelper.ToString(context["AppVersion"]);
                }
                // Sits outside the request check, so UserName always takes the result of
                // HttpHelper.GetCustomerIp(false); if that call throws, the catch below drops the
                // whole entry.
                logInfo.UserName = HttpHelper.GetCustomerIp(false);
                // The LogInfo is built and serialized before log4net applies its level filter, so
                // entries below the threshold still pay that cost. The exception is sent both
                // inside the JSON text and as log4net's own argument, and the layout decides
                // whether to print it again.
                log.Logger.Log(null, level, logInfo.ToString(), exception);
            }
            catch
            { }
        }

        /// <summary>
        /// 警告消息
        /// </summary>
        /// <param name="message"></param>
        public static void Warn(object message)
        {
            // All ten public methods only choose a level and forward to AddLog; the one-argument
            // forms log without an exception.
            AddLog(log4net.Core.Level.Warn, message);
        }

        /// <summary>
        /// 警告消息
        /// </summary>
        /// <param name="message"></param>
        /// <param name="exception"></param>
        public static void Warn(object message, Exception exception)
        {
            AddLog(log4net.Core.Level.Warn, message, exception);
        }

        /// <summary>
        /// 错误消息
        /// </summary>
        /// <param name="message"></param>
        public static void Error(object message)
        {
            AddLog(log4net.Core.Level.Error, message);
        }

        /// <summary>
        /// 错误消息
        /// </summary>
        /// <param name="message"></param>
        /// <param name="exception"></param>
        public static void Error(object message, Exception exception)
        {
            AddLog(log4net.Core.Level.Error, message, exception);
        }

        /// <summary>
        /// 调试消息
        /// </summary>
        /// <param name="message"></param>
        public static void Debug(object message)
        {
            AddLog(log4net.Core.Level.Debug, message);
        }

        /// <summary>
        /// 调试消息
        /// </summary>
        /// <param name="message"></param>
        /// <param name="exception"></param>
        public static void Debug(object message, Exception exception)
        {
            AddLog(log4net.Core.Level.Debug, message, exception);
        }

        /// <summary>
        /// 致命错误消息
        /// </summary>
        /// <param name="message"></param>
        public static void Fatal(object message)
        {
            AddLog(log4net.Core.Level.Fatal, message);
        }

        /// <summary>
        /// 致命错误消息
        /// </summary>
        /// <param name="message"></param>
        /// <param name="exception"></param>
        public static void Fatal(object message, Exception exception)
        {
            AddLog(log4net.Core.Level.Fatal, message, exception);
        }

        /// <summary>
        /// 信息消息
        /// </summary>
        /// <param name="message"></param>
        public static void Info(object message)
        {
            AddLog(log4net.Core.Level.Info, message);
        }

        /// <summary>
        /// 信息消息
        /// </summary>
        /// <param name="message"></param>
        /// <param name="exception"></param>
        public static void Info(object message, Exception exception)
        {
            AddLog(log4net.Core.Level.Info, message, exception);
        }
        #endregion

        /// <summary>
        /// 日志实体类
        /// </summary>
        private class LogInfo
        {
            /// <summary>
            /// 用户ID
            /// </summary>
            private int userId;

            /// <summary>
            /// 日志时间
            /// </summary>
            private DateTime logTime;

            /// <summary>
            /// 异常
            /// </summary>
            private Exception exception;

            /// <summary>
            /// 用户名
            /// </summary>
            private string userName;

            /// <summary>
            /// 消息
            /// </summary>
            private object message;

            /// <summary>
            /// 用户ID
            /// </summary>
            public int UserId
            {
                get { return this.userId; }
                set { this.userId = value; }
            }

            /// <summary>
            /// 请求时间
            /// </summary>
            public long RequestTime { get; set; }

            /// <summary>
            /// App版本
            /// </summary>
            public string AppVersion { get; set; }

            /// <summary>
            /// 日志时间
            /// </summary>
            public DateTime LogTime
            {
                get { return this.logTime; }
                set { this.logTime = value; }
            }

            /// <summary>
            /// 异常
            /// </summary>
            public Exception Exception
            {
                get { return this.exception; }
                set { this.exception = value; }
            }

            /// <summary>
            /// 用户名
            /// </summary>
            public string UserName
            {
                get { return this.userName; }
                set { this.userName = value; }
            }

            /// <summary>
            /// 消息
            /// </summary>
            public object Message
            {
                get { return this.message; }
                set { this.message = value; }
            }

            /// <summary>
            /// Json.NET writes only the public properties, so the private backing fields do not
            /// appear twice. The outer braces are then trimmed so the entry reads as a list of
            /// fields: {"UserId":7,...} becomes "UserId":7,...
            /// </summary>
            public override string ToString()
            {
                string content = JsonConvert.SerializeObject(this);
                if (!string.IsNullOrEmpty(content))
                {
                    // TrimStart and TrimEnd remove every leading or trailing brace, not just one.
                    string result = content.TrimStart('{');
                    return result.TrimEnd('}');
                }
                    return string.Empty;
            }
        }
    }
}
