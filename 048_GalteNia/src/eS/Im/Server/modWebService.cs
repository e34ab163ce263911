/*
 * Sends queued IM messages to a mobile open interface over HTTP. Init fills the shared static
 * fields: the base url, two enable flags and any config error from modXml.GetMbOpeninterfaceInfo,
 * plus the AppIds that may receive messages from Global.g_DBAgent. SendMsg2Wx checks the message's
 * AppId, the config error and the flag for its source type, in that order. It then builds the
 * endpoint and posts the message JSON through CallMbOpenInterface. Until Init runs, the AppId list
 * is empty, so every send is refused as not started.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Net;
using System.Net.Sockets;


namespace eS.Im.Server
{
    public class modWebService
    {
        /// <summary>
        /// Endpoints are built as m_sUrl + cstController + "/" + method name, e.g. base "B" gives
        /// "B/api/mbopeninterface/SendReminder".
        /// </summary>
        public const string cstController = "/api/mbopeninterface";

        /// <summary>
        /// modXml compares these names case-insensitively with each Server's Method name attribute
        /// to set the two enable flags.
        /// </summary>
        public const string cstMethod_submitwi = "submitwi";
        public const string cstMethod_SendReminder = "SendReminder";

        static bool m_bWorkItemSubmited = false;
        static bool m_bReminder = false;
        static string m_sUrl = "";
        /// <summary>
        /// When this is non-empty, every SendMsg2Wx call whose AppId passes returns it as the
        /// error.
        /// </summary>
        static string m_sConfigErr = "";
        static List<int> m_oWxDDApp = new List<int>();

        public static void Init()
        {
            //初始化WebService
            modXml.GetMbOpeninterfaceInfo(ref m_sUrl, ref m_bWorkItemSubmited,ref m_bReminder, ref m_sConfigErr);

            //初始化能够接收微信信息的AppId
            m_oWxDDApp = Global.g_DBAgent.GetWxDDApp();
            // Logs the allowed AppIds joined with commas, or a placeholder when the list is null
            // or empty.
            modLogFile.WriteLog_($"允许接收微信消息的AppId：{(m_oWxDDApp != null && m_oWxDDApp.Count > 0 ? String.Join(",", m_oWxDDApp.ToArray()) : "空")}");
        }

        /// <summary>
        /// Posts the UTF-8 JSON body and reads the whole response into errmsg. It returns true only
        /// for an empty body, so any returned text counts as an error message. Exceptions, such as
        /// the WebException GetResponse throws for an error HTTP status, return false with the
        /// exception message.
        /// </summary>
        private static bool CallMbOpenInterface(string url, string json, ref string errmsg, string type="post")
        {
            try
            {
                errmsg = "";

                System.Text.Encoding encoding = System.Text.Encoding.UTF8;

                //创建web请求
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
                request.Accept = "application/json";
                request.ContentType = "application/json";
                // The default "post" becomes "POST".
                request.Method = type.ToUpper().ToString();
                byte[] buffer = encoding.GetBytes(json);

                //写入到web服务器流中
                request.ContentLength = buffer.Length;
                request.GetRequestStream().Write(buffer, 0, buffer.Length);
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                using (StreamReader reader = new StreamReader(response.GetResponseStream(), encoding))
                {
                    errmsg = reader.ReadToEnd();
                }

                return String.IsNullOrEmpty(errmsg);
            }
            catch (Exception oEx)
            {
                errmsg = oEx.Message;
                return false;
            }
        }

        public static bool SendMsg2Wx(cImq imq, ref string errmsg)
        {
            // Runs first, so an unlisted AppId is refused even when the configuration also failed.
            if (m_oWxDDApp == null || !m_oWxDDApp.Contains(imq.AppId))
            {
                errmsg = "开放接口未启动";
                return false;
            }
            errmsg = m_sConfigErr;
            if (!String.IsNullOrEmpty(errmsg))
            {
                return false;
            }
            try
            {
                bool bRet = false;
                string url;
                // Only the listed source types are sent; each group also needs its own flag from
                // the configuration file.
                switch (imq.SourceType)
                {
                    case CESEnum_ImQSourceType.autoCmd:
                    case CESEnum_ImQSourceType.ruleMessageApply:
                    case CESEnum_ImQSourceType.caseFill:
                    case CESEnum_ImQSourceType.regAudit:
                    case CESEnum_ImQSourceType.smartRmd:
                    case CESEnum_ImQSourceType.taskExecErr:
                        if (!m_bReminder)
                        {
                            errmsg = "未配置或未开启提醒消息开放接口，消息发送失败";
                            return false;
                        }
                        url = m_sUrl + cstController + "/" + cstMethod_SendReminder;
                        break;
                    case CESEnum_ImQSourceType.wfBack:
                    case CESEnum_ImQSourceType.wfTodo:
                    case CESEnum_ImQSourceType.wfDeadLine:
                        if (!m_bWorkItemSubmited)
                        {
                            errmsg = "未配置或未开启工作流消息开放接口，消息发送失败";
                            return false;
                        }
                        url = m_sUrl + cstController + "/" + cstMethod_submitwi;
                        break;
                    default:
                        errmsg = "接收历史消息时，不发送微信消息";
                        return false;
                }
                bRet = CallMbOpenInterface(url, imq.ToJson(), ref errmsg, "post");
                return bRet;
            }
            catch (Exception oEx)
            {
                errmsg = oEx.Message;
                modLogFile.WriteLog_(errmsg);
                return false;
            }
        }

    }
}
