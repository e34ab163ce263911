/*
 * Web API endpoints that, for a named database, send messages to a user through the Wx and Ding
 * helpers and trigger an automatic commit of work items. SendReminder, SubmitWi and PostSubmitWi
 * log the posted CESType_Im and pass it to private workers. Each public action returns the
 * worker's string as 200 text: empty means the sends went through, and other text says why it
 * stopped. Workers look up per-database agent ids, get helpers from StateManager, and point
 * StateManager.StaticConn at the database before a repository connects. Work-item notices fill a
 * prompt template from MbSetting; the Wx text is cut to a byte budget.
 */
using ObmeNix.Models;
using ICSharpCode.SharpZipLib.GZip;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;
using System.Web.Hosting;
using System.Web.Http;

namespace ObmeNix.Controllers
{
    /// <summary>
    /// 供ESAdmin调用的接口.
    /// </summary>
    public class MbOpenInterfaceController : ApiController
    {
        [HttpPost]
        private string _SendReminder(string db, string uid, string msgTxt)
        {
            try
            {
                // A negative agent id means the database has no app on that channel. The early
                // return happens only when both ids are negative.
                int wxAgentId = StateManager.AllWxApps.GetAgentId(db);
                int dingAgentId = StateManager.AllDingApps.GetAgentId(db);
                if (wxAgentId < 0 && dingAgentId < 0)
                {
                    string s = string.Format("当前网站没有接入企业号+钉钉系统，跳过:{0}...", db);
                    StateManager.log.log(s);
                    return s;
                }

                string notice = "";
                IWxHelper wxHelper = null;
                // An id of exactly zero passes the check above but gets no helper here. If the
                // other channel also yields none, control falls through to the "no permission"
                // return below.
                if (wxAgentId > 0)
                {
                    // The lookup may write text into notice. That text appears in the message
                    // returned when both helpers come back null.
                    wxHelper = StateManager.GetWxHelper(wxAgentId, ref notice);
                }

                IDingHelper dingHelper = null;
                if (dingAgentId > 0)
                {
                    dingHelper = StateManager.GetDingHelper(dingAgentId, ref notice);
                }
                if (wxHelper == null && dingHelper == null)
                {
                    string s = string.Format("读取AgentId:{0}时，无权限; {1}", wxAgentId, notice);
                    StateManager.log.log(s);
                    return s;
                }
                // Sets db on the connection state taken from StateManager.StaticConn so the
                // repository below queries the requested database.
                CESTypeConnState baseState = StateManager.StaticConn;
                baseState.db = db;
                ESUserRepo userRepo = new ESUserRepo();
                userRepo.Connect(baseState);
                // The user is looked up by login name. Their WxUserId and DingUserId decide which
                // channels are used; a channel whose id is empty is skipped without any error.
                ESUser user = userRepo.GetOne(uid, CESEnum_UserFilterType.UserLogin);
                // The body arrives URL-encoded and is decoded as UTF-8 before it is put into the
                // JSON payload.
                msgTxt = HttpUtility.UrlDecode(msgTxt, Encoding.UTF8);
                if (wxHelper != null && !string.IsNullOrEmpty(user.WxUserId))
                {
                    //给个人应用发送消息
                    var para = new { touser = user.WxUserId, toparty = "", totag = "", msgtype = "text", agentid = wxAgentId, text = new { content = msgTxt },safe = 0};
                    wxHelper.SendWxMessage(wxAgentId, JsonConvert.SerializeObject(para));
                }

                if (dingHelper != null && !string.IsNullOrEmpty(user.DingUserId))
                {
                    //给个人应用发送消息
                    var para = new { touser = user.DingUserId, toparty = "", agentid = dingAgentId, msgtype = "text", text = new { content = msgTxt } };
                    dingHelper.SendDingMessage(dingAgentId, JsonConvert.SerializeObject(para));
                }

                // The empty string returned next reports success even when neither channel had a
                // user id to send to.
                StateManager.log.log(string.Format("发消息: {0} {1} ", uid, msgTxt));
                return "";
            }
            catch (Exception error)
            {
                // Any exception, including one from the lookups or the sends, becomes the returned
                // error text after being logged.
                string s = "userName转化成wxUserId时，出现异常:" + error.Message;
                StateManager.log.log(s);
                return s;
            }
        }


        /// <summary>
        /// Returns the database's work-item prompt template. A read failure is logged and
        /// swallowed, so callers always get some template.
        /// </summary>
        private string _GetWorkItemPrompt(string db)
        {
            string prompt = "";
            try
            {
                CESTypeConnState baseState = StateManager.StaticConn;
                baseState.db = db;
                MbSettingRepository mbSettingRepo = new MbSettingRepository(baseState);
                MbSetting mbSetting = mbSettingRepo.GetMbSetting();
                prompt = mbSetting.WorkItemPrompt;
            }
            catch(Exception error)
            {
                StateManager.log.log("[" + db + "]获取收到待办提示词模板时出错:" + error.Message);
            }
            // Falls back to a default that uses the @r@, @t@ and @d@ placeholders filled by the
            // format methods.
            if( string.IsNullOrEmpty(prompt) )
            {
                prompt = "@r@您收到一项任务：@t@\n\n@d@";
            }
             
            return prompt;

        }

        private string _FormatWorkItemPrompt_ding(string s, TodoItem wi)
        {
            s = s.Replace("@r@", wi.RtName).Replace("@t@", wi.TaskName).Replace("@d@", "");
            return string.Format("{0}\n\n步骤详解:{1}", s,wi.WiDesc);
        }

        /// <summary>
        /// Limits are counted in UTF-8 bytes, not characters. A Chinese character counts as 3, so a
        /// 10-character Chinese line costs 30.
        /// </summary>
        private int Utf8Length(string txt)
        { 
            return Encoding.UTF8.GetByteCount(txt);
        }

        //把wi的描述，截取字数限制以内.
        private string _FormatWorkItemPrompt_Wx(string s, TodoItem wi,int maxLen = 512)
        {
            // Builds the Wx text as the filled header plus one template fragment per description
            // segment. The whole stays within maxLen bytes as long as the header plus one empty
            // fragment fits.
            s = s.Replace("@r@", wi.RtName).Replace("@t@", wi.TaskName).Replace("@d@", "");
            List<string> lines = new List<string>();
            lines.Add(string.Format("{0}\n\n步骤详解:", s));
            int curLen = Utf8Length(lines[0]);
            // Description segments are split on <br/> in any letter case.
            string[] ss = Regex.Split(wi.WiDesc, "<br/>", RegexOptions.IgnoreCase);
            string separator = "<a href='{0}'>查看详细信息...</a>";
            // Each segment is put in place of {0}, so a fragment costs len2 - 3 plus the segment's
            // own bytes.
            int len2 = Utf8Length(separator);

            foreach (string item in ss)
            {
                // Overflow check for this segment's fragment. With maxLen 512, curLen 450, a
                // 40-byte segment and len2 of 39: 450 + 40 + 36 = 526, so it takes the cut-off
                // branch.
                if (curLen + Utf8Length(item) + len2 - 3 > maxLen)
                {
                    string line = "";
                    // When even an empty fragment no longer fits, up to two earlier entries are
                    // removed to make room. The last one removed becomes the text to shorten.
                    if (curLen + len2 > maxLen)
                    {
                        line = lines.Last();
                        lines.RemoveAt(lines.Count - 1);
                        curLen -= Utf8Length(line);

                        if (curLen + len2 > maxLen)
                        {
                            line = lines.Last();
                            lines.RemoveAt(lines.Count - 1);
                            curLen -= Utf8Length(line);
                        }

                        // If the removed entry is a formatted fragment, its raw segment is
                        // recovered. The substring starts at the {0} position, and its length is
                        // the fragment length minus the template length plus the three characters
                        // of {0}.
                        line = line.StartsWith(separator.Substring(0, separator.IndexOf("{0}"))) ? line.Substring(separator.IndexOf("{0}"), line.Length - separator.Length +  3) : line;
                    }
                    else
                    {
                        line = item;
                    }
                    // In the example above, maxRemain is 512 - 450 - 39 = 23. The segment loses
                    // characters from its end until it is at most 23 bytes.
                    int maxRemain = maxLen - curLen - len2;
                    while (Utf8Length(line) > maxRemain)
                    {
                        line = line.Substring(0, line.Length - 1);
                    }
                    // The added "..." costs the same 3 bytes as the {0} it replaces, so this
                    // fragment takes at most len2 + maxRemain bytes. Because of that, the total
                    // stays at or under maxLen, and the loop stops.
                    lines.Add(string.Format(separator, line + "..."));
                    break;
                }
                else
                {
                    // The segment fits, so its fragment is kept and its byte length is added to
                    // curLen.
                    lines.Add(string.Format(separator, item));
                    curLen += Utf8Length(lines[lines.Count - 1]);
                }
            }
            return string.Join("",lines.ToArray());
        }

        /// <summary>
        /// 自动提交
        /// </summary>
        /// <param name="db"></param>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage AutoSubmit(string db)
        {
            // Returns the commit's error description as the body of a 200 response.
            string result = _AutoSubmit(db);
            HttpResponseMessage response = new HttpResponseMessage(HttpStatusCode.OK);
            response.Content = new StringContent(result);
            return response;
        }

        /// <summary>
        /// 给某人发送提醒
        /// </summary>
        [HttpPost]
        public HttpResponseMessage SendReminder(CESType_Im imq)
        {
            StateManager.log.log("SendReminder Post:" + JsonConvert.SerializeObject(imq));
            // Maps Db, UserLogin and ImBody from the request onto the worker's database, login and
            // message text.
            string result = _SendReminder(imq.Db, imq.UserLogin,imq.ImBody);
            HttpResponseMessage response = new HttpResponseMessage(HttpStatusCode.OK);
            response.Content = new StringContent(result);
            return response;
        }

        /// <summary>
        /// 提交工作项.
        /// </summary>
        /// <param name="imq"></param>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage SubmitWi(CESType_Im imq)
        {
            StateManager.log.log("SubmitWi:" + JsonConvert.SerializeObject(imq));
            string result = _SubmitWi(imq);
            HttpResponseMessage response = new HttpResponseMessage(HttpStatusCode.OK);
            response.Content = new StringContent(result);
            return response;
        }

        [HttpPost]
        public HttpResponseMessage PostSubmitWi(CESType_Im imq)
        {
            StateManager.log.log("PostSubmitWi:" + JsonConvert.SerializeObject(imq));
            // Does the same work as SubmitWi under a different action name.
            string result = _SubmitWi(imq);
            HttpResponseMessage response = new HttpResponseMessage(HttpStatusCode.OK);
            response.Content = new StringContent(result);
            return response;
        }

        [HttpPost]
        private string _SubmitWi(CESType_Im imq)
        {
            StateManager.log.log("AWIIIIIIIIIIIIIIIII");
            try
            {
                // The agent lookup and helper checks follow the same rules as in _SendReminder.
                int wxAgentId = StateManager.AllWxApps.GetAgentId(imq.Db);
                int dingAgentId = StateManager.AllDingApps.GetAgentId(imq.Db);
                StateManager.log.log(string.Format("_SubmitWi:wxAgentId:{0},dingAgentId:{1}", wxAgentId, dingAgentId));
                if (wxAgentId < 0 && dingAgentId < 0)
                {
                    string s = string.Format("当前网站没有接入企业号+钉钉系统，跳过:{0}...", imq.Db);
                    StateManager.log.log(s);
                    return s;
                }

                string notice = "";
                IWxHelper wxHelper = null;
                if (wxAgentId > 0)
                {
                    wxHelper = StateManager.GetWxHelper(wxAgentId, ref notice);
                }

                IDingHelper dingHelper = null;
                if (dingAgentId > 0)
                {
                    dingHelper = StateManager.GetDingHelper(dingAgentId, ref notice);
                }
                if (wxHelper == null && dingHelper == null)
                {
                    string s = string.Format("读取AgentId:{0}时，无权限; {1}", wxAgentId, notice);
                    StateManager.log.log(s);
                    return s;
                }

                // The template is read once, before the work item is fetched, and is used for both
                // channels.
                string workItemPrompt = _GetWorkItemPrompt(imq.Db);

                CESError error = null;
                TodoItem wi = null;
                int tryTimes = 0;
                // Fetches the work item up to four times. Only failures whose error text contains
                // ECONNRESET are retried, while tryTimes is below 3; any other failure, or the
                // fourth one, returns the error text at once.
                while (wi == null && tryTimes < 4)
                {
                    wi = _GetWiInfo(imq.Db, imq.SourceId, imq.UserLogin, out error);
                    if (wi == null)
                    {
                        if (error.ToString().Contains("ECONNRESET") && tryTimes < 3)
                        {
                            tryTimes++;
                            Thread.Sleep(5);
                            // Called between attempts; its return value is not used.
                            StateManager.GetStaticConn();
                        }
                        else
                        {
                            string s = string.Format("数据库{0}，实例ID{1}，获取待办任务信息时出错:{2}", imq.Db, imq.SourceId, error.ToString());
                            StateManager.log.log(s);
                            return s;
                        }
                    }
                }

                if (wi == null)
                {
                    string s = "重试了三次还是无法获取wi信息.";
                    StateManager.log.log(s);
                    return s;
                }

                string txt = "";
                string url = "";
                string url2 = "";
                //发送给消息给关联的本人.
                if (wxHelper != null)
                {
                    //WxUserId可能有多个，用“|”隔开.
                    url = String.Format("{0}/oa/LinkWeb?agentid={1}&&proc_inst_id={2}", StateManager.AppRoot, wxAgentId, imq.SourceId);
                    // The Wx description is limited to 512 bytes by the truncating formatter. The
                    // link carries imq.SourceId as proc_inst_id.
                    txt =_FormatWorkItemPrompt_Wx(workItemPrompt,wi, 512);
                    string workItemOwnerId = wi.AssignedToWxUserId;
                    var para = new { touser = workItemOwnerId, toparty = "", totag = "", agentid = wxAgentId, msgtype = "news", news = new { title = "您收到一项待办任务：", description = txt, url = url, picurl = "" } };
                    wxHelper.SendWxMessage(wxAgentId, JsonConvert.SerializeObject(para));
                    StateManager.log.log("发送wx消息成功");
                }
                //发送给消息给关联的本人.
                if (dingHelper != null)
                {
                    //建议url指向一个http地址。当图文消息被点击时，会跳转至此页面，可填入最长1000字节，仅支持http(忽略验证证书检查)或者https链接
                    url2 = String.Format("{0}/oa/LinkWeb?agentid={1}&&proc_inst_id={2}", StateManager.AppRoot, dingAgentId, wi.WiId);
                    // The Ding text is not truncated, so the full description is sent.
                    txt = _FormatWorkItemPrompt_ding(workItemPrompt,wi);
                    string workItemOwnerId = wi.AssignedToDingUserId;
                    var para = new { touserid = workItemOwnerId, agentid = dingAgentId, msgtype = "link", link = new { messageUrl = url2, head = new { picUrl = "@lALOA2f6cxRUJw0CwA", title = "您收到一项待办任务：" }, text = new { content = txt } } };
                    dingHelper.SendDingMessage(dingAgentId, JsonConvert.SerializeObject(para));
                    StateManager.log.log("发送ding消息成功");
                }
                // An empty string means every available channel was sent to.
                return "";
            }
            catch (Exception error)
            {
                // Exceptions from formatting or sending are logged and returned as the response
                // text.
                string s = "发送消息出现异常:" + error.Message;
                StateManager.log.log(s);
                return s;
            }
        }

        /// <summary>
        /// 自动提交工作项.
        /// </summary>
        /// <param name="db"></param>
        /// <returns></returns>
        private string _AutoSubmit(string db)
        {
            // The result is the description from the cESM error info, whether the commit ran or
            // threw.
            CESError error;
            try
            {
                CESTypeConnState baseState = StateManager.StaticConn;
                baseState.db = db;
                cESM cESM = new cESM();
                cESM.Connect(baseState);
                string lastOutNotices = "";
                // The commit writes notices into lastOutNotices, which is then discarded. Only
                // ErrInfo is reported back.
                cESM.CommitDataWriterWorkItems(ref lastOutNotices, false, true);
                error = cESM.ErrInfo;
                return error.ErrDescription;
            }
            catch (Exception error1)
            {
                // An exception is turned into a CESError through SetError so that both paths
                // return ErrDescription.
                error = new CESError();
                error.SetError(error1);
                StateManager.log.log("自动提交工作项出现异常:" + error1.Message);
            }
            return error.ErrDescription;
        }

        /// <summary>
        /// 获取wi任务的一些关联信息.
        /// </summary>
        /// <param name="db"></param>
        /// <param name="wiId"></param>
        /// <param name="userLogin"></param>
        /// <returns></returns>
        private TodoItem _GetWiInfo(string db, string wiId, string userLogin, out CESError err)
        {
            try
            {
                CESTypeConnState baseState = StateManager.StaticConn;
                baseState.db = db;
                TodoRepository todoRepo = new TodoRepository(baseState);
                TodoItem ttl = todoRepo.GetWiInfo(wiId, userLogin);
                err = todoRepo.ErrInfo;
                return ttl;
            }
            catch (Exception error)
            {
                err = new CESError();
                err.SetError(error);
                StateManager.log.log("获取待办任务信息出现异常:" + error.Message);
            }
            return null;
        }

        /// <summary>
        /// Pairs a work-item id with the name of its database.
        /// </summary>
        public class submitInfo
        {
            public string wiId { get; set; }
            public string db { get; set; }
        }
    }
}
