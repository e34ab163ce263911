/*
 * A Web API controller that pushes workflow notifications to the wx, ding and fs messaging apps
 * tied to a database ID. Each public action logs its request, delegates to a private helper that
 * returns an error string (empty on success), and wraps that string in an HTTP 200 response, so
 * callers must read the body to detect failure. Both sending helpers follow the same sequence:
 * resolve per-channel app IDs for the database, build whichever helpers are available, load data
 * through StateManager.StaticConn after setting its db, then send once per enabled channel. Any
 * exception inside a helper becomes the returned error text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Web.Http;
using EsWeb.Models;
using Newtonsoft.Json;

namespace ObmeNix.Controllers
{
    /// <summary>
    /// Marked AllowAnonymous, so none of these actions require an authenticated caller.
    /// </summary>
    [AllowAnonymous]
    public class MbOpenInterfaceController : ApiController
    {
        #region 工作流的帮助方法
        /// <summary>
        /// 给指定的用户发送带提醒消息
        /// </summary>
        /// <param name="db">系统ID</param>
        /// <param name="uid">被发送的人员的真实ID，而不是工作流的WIID（工作流的WIID是系统全局ID的一部分）</param>
        /// <param name="msgTxt">待发送的消息文本[已经进行了Url编码的UTF8编码类型]</param>
        /// <param name="targetEnable">发送目标，可能是：wx-2，ding-4，fs-8，任意组合</param>
        /// <returns></returns>
        [HttpPost]
        private string _SendReminder(string db, string uid, string msgTxt, int targetEnable)
        {
            string err;
            try
            {
                // Each lookup signals a missing app with a negative ID (or an empty string for
                // fs); all three are checked together below.
                int agentId = StateManager.AllWxApps.GetAgentId(db);
                long aidDing = StateManager.AllDingApps.GetAgentId(db);
                string fsId = StateManager.AllFsApps.GetFsAppId(db);
                // The message says only wx, but it is returned only when none of the three
                // channels has an app.
                if (agentId<0 && aidDing<0 && string.IsNullOrEmpty(fsId))
                {
                    err = $"{db} 对应的微信应用不存在。";
                    StateManager.log.log(err);
                    return err;
                }

                // err is passed by ref to every helper factory, so after this block it holds
                // whatever the last failing factory wrote.
                err = "";
                IWxHelper wx = null;
                // An ID of exactly 0 passes the existence check above yet creates no helper here;
                // if all three end up null, the next check rejects the call.
                if (agentId > 0) 
                    wx = StateManager.GetWxHelper(agentId, ref err);
                IDingHelper ding = null;
                if (aidDing > 0)
                    ding = StateManager.GetDingHelper(aidDing, ref err);
                IFsHelper fs = null;
                if (!string.IsNullOrEmpty(fsId))
                    fs = StateManager.GetFsHelperByAppId(fsId, ref err);

                if (wx==null && ding==null && fs==null)
                {
                    // The interpolation {-1} prints a literal -1, so the text reads "Error in
                    // _SendReminder(-1): " followed by the factory error.
                    err = $"Error in _SendReminder({-1}): {err}";
                    StateManager.log.log(err);
                    return err;
                }

                //uid需要在MB_REMIND的接收者，需要拿到真实账号
                CESTypeConnState conn = StateManager.StaticConn;
                // Sets the target database on the connection state returned by StaticConn before
                // any repository connects with it.
                conn.db = db;
                   
                var repo = new ESUserRepo();
                repo.Connect(conn);
                // uid is matched as a login name, and the per-channel user IDs come from that
                // record.
                var emp = repo.GetOne(uid, CESEnum_UserFilterType.userName);

                // Decoding as UTF-8 turns percent escapes back into multibyte characters and '+'
                // into spaces, so callers must encode the text first.
                msgTxt = System.Web.HttpUtility.UrlDecode(msgTxt, Encoding.UTF8);
                // A channel sends only when its helper exists, its bit is set in targetEnable and
                // the employee has a user ID for it; otherwise it is skipped without any error.
                if (wx!=null && Pubfunc.CheckImTargetEnable(targetEnable, CESEnum_ImQTargetEnable.wx) && !string.IsNullOrEmpty(emp.WxUserId))
                {
                    var msg = new
                    {
                        touser = emp.WxUserId,
                        toparty = "",
                        totag = "",
                        msgtype = "text",
                        agentid = agentId,
                        text = new
                        {
                            content = msgTxt
                        },
                        safe = 0
                    };
                    // A throw from any send jumps to the catch, so channels later in the sequence
                    // are not attempted.
                    wx.SendWxMessage(agentId, JsonConvert.SerializeObject(msg));
                }
                // userid_list is passed through unchanged, so it targets exactly the single ding
                // ID stored on the employee.
                if (ding!=null && Pubfunc.CheckImTargetEnable(targetEnable, CESEnum_ImQTargetEnable.ding) && !string.IsNullOrEmpty(emp.DingUserId))
                {
                    var msg = new
                    {
                        userid_list = emp.DingUserId,
                        agent_id = aidDing,
                        msg = new
                        {
                            msgtype = "text",
                            text = new
                            {
                                content = msgTxt
                            }
                        }
                    };
                    ding.SendDingMessage(aidDing, JsonConvert.SerializeObject(msg));
                }
                if (fs!=null && Pubfunc.CheckImTargetEnable(targetEnable, CESEnum_ImQTargetEnable.fs) && !string.IsNullOrEmpty(emp.FsUserId))
                {
                    // The fs text content is serialized to a JSON string first and then embedded
                    // as a string field inside the outer message JSON.
                    var content = new { text = msgTxt };
                    var msg = new
                    {
                        receive_id = emp.FsUserId,
                        msg_type = "text",
                        content = JsonConvert.SerializeObject(content)
                    };
                    fs.SendFsMessage(fsId, JsonConvert.SerializeObject(msg));
                     StateManager.log.log("飞书消息发送完毕。");
                }

                StateManager.log.log($"Send reminder message to {uid}: {msgTxt}");
                // Clearing err here discards any text a helper factory left in it, so a call that
                // sends successfully returns empty.
                err = "";
            }
            catch (Exception exception)
            {
                // Only the exception message is kept; the caller receives it as the response body.
                err = "Error in SendReminder: " + exception.Message;
                StateManager.log.log(err);
            }
            return err;
        }

        /// <summary>
        /// 获取传阅消息的提示语
        /// </summary>
        /// <param name="db"></param>
        /// <returns></returns>
        private string _GetWorkItemPrompt(string db)
        {
            // Falls back to the built-in template below when the setting is missing, empty, or its
            // read throws.
            string rt = "";
            try
            {
                CESTypeConnState conn = StateManager.StaticConn;
                conn.db = db;
                MbSettingRepository repo = new MbSettingRepository(conn);
                MbSetting setting = repo.GetMbSetting();
                rt = setting.WorkItemPrompt;
            }
            catch (Exception exception)
            {
                
                StateManager.log.log("_GetWorkItemPrompt:" + db + "," + exception.Message);
            }
            // The default keeps the same two placeholders that both formatting methods replace.
            if (string.IsNullOrEmpty(rt))
            {
                rt = "有一项新的 {系统变量.模板名称} 等待您 {系统变量.节点名称}：";
            }
            return rt;
        }

        /// <summary>
        /// Example: with RtName "Leave", TaskName "Approve" and the default template, this yields
        /// "有一项新的 Leave 等待您 Approve：" followed by CRLF and WiDesc; ding and fs both use this
        /// plain-text form.
        /// </summary>
        private string _FormatWorkItemPrompt_ding(string s, TodoItem wi)
        {
            s = s.Replace("{系统变量.模板名称}", wi.RtName)
                .Replace("{系统变量.节点名称}", wi.TaskName);
            return $"{s}\r\n{wi.WiDesc}";

        }

        /// <summary>
        /// Sizes are counted in UTF-8 bytes, not characters, so each Chinese character counts as 3.
        /// </summary>
        private int Utf8Length(string txt)
        {
            return Encoding.UTF8.GetByteCount(txt);
        }

        /// <summary>
        /// Builds HTML for a wx textcard description, with the prompt in a gray div and each
        /// description line in a normal div, keeping the total within maxLen UTF-8 bytes.
        /// </summary>
        private string _FormatWorkItemPrompt_Wx(string s, TodoItem wi, int maxLen = 512)
        {
            s = s.Replace("{系统变量.模板名称}", wi.RtName)
                .Replace("{系统变量.节点名称}", wi.TaskName);

            var lst = new List<string>();

            // The prompt div is always added first, and its size seeds the running byte count.
            var ste0 = $"<div class=\"gray\">{s}</div>";
            lst.Add(ste0);
            int len = Utf8Length(ste0); //长度统计

            // Splitting on the literal CRLF means a description that uses bare LF line breaks
            // stays a single row.
            var rows = System.Text.RegularExpressions.Regex.Split(wi.WiDesc, "\r\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            // This wrapper is 29 bytes, and once {0} is replaced it adds 26 bytes around a row,
            // which explains the "sdLen - 3" in the checks.
            var sd = "<div class=\"normal\">{0}</div>";
            var sdLen = Utf8Length(sd);
            foreach (var row in rows)
            {
                // This is true when wrapping the row would push the total past maxLen; a truncated
                // final div is then built and the loop stops.
                if (len + Utf8Length(row) + sdLen - 3 > maxLen)
                {
                    //超出范围，取最后一项缩短
                    string s2 = "";
                    // When not even a wrapper with three bytes of text fits, the last div is
                    // removed to make room and its text is reused instead of the current row.
                    if (len + sdLen > maxLen)
                    {
                        s2 = lst.Last();
                        lst.RemoveAt(lst.Count - 1);
                        len -= Utf8Length(s2);

                        // A second removal covers the case where freeing one div still leaves too
                        // little room.
                        if (len + sdLen > maxLen)
                        {
                            s2 = lst.Last();
                            lst.RemoveAt(lst.Count - 1);
                            len -= Utf8Length(s2);
                        }
                        // Extracts the inner text by skipping the 20-byte opening tag and dropping
                        // the 26 wrapper characters in total.
                        s2 = s2.Substring(sd.IndexOf("{0}"), s2.Length - sd.Length+3);
                    }
                    else
                    {
                        // Example (ASCII bytes): len 450 and a 100-byte row give 450+100+26 = 576
                        // > 512, but 450+29 = 479 fits, so the row itself is truncated.
                        s2 = row;
                    }
                    
                    // len9 is the text budget left after a wrapper and the 3-byte ellipsis; in the
                    // example above it is 512-450-29 = 33.
                    int len9 = maxLen - len - sdLen;
                    // Trims one character at a time, so multibyte characters drop up to 3 bytes
                    // per step; the result plus "..." ends at most at maxLen (450+26+33+3 = 512).
                    while (Utf8Length(s2) > len9)
                        s2 = s2.Substring(0, s2.Length - 1);
                    lst.Add(string.Format(sd, s2 + "..."));
                    break;
                }

                // Bytes are counted on the wrapped div, so the 26 wrapper bytes are included in
                // len.
                lst.Add(string.Format(sd, row));
                len += Utf8Length(lst[lst.Count - 1]);
            }
            return string.Join("", lst.ToArray());
        }

        /// <summary>
        /// 对指定的DB执行自动处理绑定了发起方式的工作项
        /// </summary>
        /// <param name="db"></param>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage AutoSubmit(string db)
        {
            // The helper's error description goes back in the body of an OK response, whatever the
            // outcome.
            string err = _AutoSubmit(db);
            return new HttpResponseMessage(HttpStatusCode.OK)
            {
                Content = new StringContent(err)
            };
        }
        #endregion

        #region 工作流

        /// <summary>
        /// Post参数获取起来太烦人了，使用类吧
        /// </summary>
        public class submitInfo
        {
            public string wiId { get; set; }
            public string db { get; set; }
        }

       

        [HttpPost]
        public HttpResponseMessage SendReminder(CESType_Im imq)
        {
            // The whole request is logged as JSON before any validation.
            StateManager.log.log($"调用webservice SendReminder，参数：{JsonConvert.SerializeObject(imq)}");
            // UserLogin is treated as the recipient login and ImBody as the URL-encoded text,
            // which _SendReminder decodes.
            var err = _SendReminder(imq.Db, imq.UserLogin, imq.ImBody, imq.TargetEnable);
            return new HttpResponseMessage(HttpStatusCode.OK)
            {
                Content = new StringContent(err)
            };

        }

        /// <summary>
        /// 对指定的DB执行WI的提交[GET/POST]
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        [HttpGet]
        public HttpResponseMessage SubmitWi(CESType_Im imq)
        {
            // SubmitWi and PostSubmitWi differ only in allowed verbs and log text; both run
            // _SubmitWi on the same request body.
            StateManager.log.log(
                $"调用webservice SubmitWi，参数：{JsonConvert.SerializeObject(imq)}");
            var err =_SubmitWi(imq);
            return new HttpResponseMessage(HttpStatusCode.OK)
            {
                Content = new StringContent(err)
            };
        }
        [HttpPost]
        public HttpResponseMessage PostSubmitWi(CESType_Im imq)
        {
            StateManager.log.log(
                $"调用webservice PostSubmitWi，参数：{JsonConvert.SerializeObject(imq)}");
            string err = _SubmitWi(imq);
            return new HttpResponseMessage(HttpStatusCode.OK)
            {
                Content = new StringContent(err)
            };
        }
        /// <summary>
        /// 用于微信验证URL，不需要任何处理
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public HttpResponseMessage ValidUrl()
        {
            // Returns a constant "ok" with no checks, so any successful GET proves the app is
            // reachable.
            return new HttpResponseMessage(HttpStatusCode.OK)
            {
                Content = new StringContent("ok")
            }; 
        }

        /// <summary>
        /// 访问本应用的ValidUrl，用于通讯验证
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public HttpResponseMessage StartTLS()
        {
            var error = new CESError();
            // Calls this application's own ValidUrl through WxAppRoot; the returned string is sent
            // back as is and the error object is not inspected.
            string errorInfo = EsWeb.Models.WebUtility.GetData(ref error, StateManager.WxAppRoot+"api/MbOpenInterface/validurl");
            return new HttpResponseMessage(HttpStatusCode.OK)
            {
                Content = new StringContent(errorInfo)
            };
        }

        /// <summary>
        /// 给指定的用户发送有关某个workitem的提醒消息
        /// </summary>
        /// <param name="imq"></param>
        /// <returns></returns>
        /// <remarks>
        /// 提示语默认为：有一项新的 {模板名称} 等待您 {节点名称}：
        /// </remarks>
        [HttpPost]
        private string _SubmitWi(CESType_Im imq)
        {
            // Sends a workflow item notification, with a link to handle the item, to its assigned
            // users on each enabled channel.
            StateManager.log.log("call SendMessage");
            try
            {
                // Reloads the app registries before the first lookup if they are not ready yet.
                if (!StateManager.AppsReady)
                {
                    StateManager.Reload();
                    StateManager.log.log("执行StateManager.Reload()");
                }
                int agentId = StateManager.AllWxApps.GetAgentId(imq.Db);
                long aidDing = StateManager.AllDingApps.GetAgentId(imq.Db);
                string fsId = StateManager.AllFsApps.GetFsAppId(imq.Db);
                StateManager.log.log($"WxAgentId={agentId}, DingAgentId={aidDing}, FsAppId={fsId}");
                // Same existence and helper checks as _SendReminder, with r collecting factory
                // errors.
                if (agentId<0 && aidDing<0 && string.IsNullOrEmpty(fsId))
                {
                    string err = $"{imq.Db} 对应的微应用不存在。";
                    StateManager.log.log(err);
                    return err;
                }

                string r = "";
                IWxHelper wx = null;
                if (agentId > 0)
                    wx = StateManager.GetWxHelper(agentId, ref r);
                IDingHelper ding = null;
                if (aidDing > 0)
                    ding = StateManager.GetDingHelper(aidDing, ref r);
                IFsHelper fs = null;
                if (!string.IsNullOrEmpty(fsId))
                    fs = StateManager.GetFsHelperByAppId(fsId, ref r);
                if (wx==null && ding==null && fs==null)
                {
                    var err = $"Error in _SubmitWi({-1}): {r}";
                    StateManager.log.log(err);
                    return err;
                }


                // The prompt template is read before the item lookup, and every channel reuses it.
                string wiDesc = _GetWorkItemPrompt(imq.Db);
                CESError err2 = null;
                TodoItem wi = null;
                // Retries only on a "connection does not exist" error: times 1..4 sleeps 5, 10, 15
                // and 20 seconds and refreshes the static connection, so at most four lookups
                // occur over 50 seconds of waiting.
                int times = 0;
                while (wi==null && times<4)
                {
                    wi = _GetWiInfo(imq.Db, imq.SourceId, imq.UserLogin, out err2);
                    if (wi == null)
                    {
                        // Any other lookup error returns at once with the repository's error text.
                        if (err2.ToString().Contains("连接不存在。"))
                        {
                            times++;
                            System.Threading.Thread.Sleep(5000 * times);
                            StateManager.GetStaticConn();
                            continue;
                        }
                        var err = $"查询 {imq.Db} 中的 {imq.SourceId} 的相关信息出错了：\r\n {err2.ToString()}";
                        StateManager.log.log(err);
                        return err;
                    }
                }
                
                // Reached when all four attempts hit the missing-connection error.
                if (wi == null)
                {
                    var err = "没有要发送的消息。";
                    StateManager.log.log(err);
                    return err;
                }
                // The request body replaces the stored description, so every channel shows ImBody
                // under the prompt.
                wi.WiDesc = imq.ImBody;

                // userDst is overwritten by each channel block in turn, so it only holds the
                // current channel's recipients.
                string wxMsg = "", wxUrl ="", dingMsg = "", dingUrl = "", fsMsg = "", fsUrl = "", userDst = "";
                //企业号
                if (wx!=null && Pubfunc.CheckImTargetEnable(imq.TargetEnable, CESEnum_ImQTargetEnable.wx))
                {
                    // The wx link uses the request's SourceId, while the ding and fs links use the
                    // looked-up WiId.
                    wxUrl = $"{StateManager.WxAppRoot}wxlink/dowi/{agentId}/{imq.SourceId}";
                    wxMsg = _FormatWorkItemPrompt_Wx(wiDesc, wi);
                    // touser is given the assigned wx user string unchanged.
                    userDst = wi.AssignedToWxUserId;
                    var msg = new
                    {
                        touser = userDst,
                        toparty = "",
                        totag = "",
                        agentid = agentId,
                        msgtype = "textcard",
                        textcard = new
                        {
                            title = "工作流提醒",
                            description = wxMsg,
                            url = wxUrl,
                            btntxt = "办理"
                        }
                    };
                    wx.SendWxMessage(agentId, JsonConvert.SerializeObject(msg));
                    StateManager.log.log("微信消息发送完毕。");
                }
                //钉钉
                if (ding!=null && Pubfunc.CheckImTargetEnable(imq.TargetEnable, CESEnum_ImQTargetEnable.ding))
                {
                    dingUrl = $"{StateManager.WxAppRoot}dinglink/{aidDing}/{wi.WiId}"; 
                    dingMsg = _FormatWorkItemPrompt_ding(wiDesc, wi);
                    // Assigned ding users are stored '|'-separated; replacing with commas turns
                    // them into the comma list that userid_list takes.
                    userDst = wi.AssignedToDingUserId;
                    var msg = new
                    {
                        userid_list = userDst.Replace('|', ','), 
                        agent_id = aidDing,
                        msg = new
                        {
                            msgtype = "oa",
                            oa = new
                            {
                                message_url = dingUrl,
                                pc_message_url = dingUrl,
                                head = new { bg_color = "FFBBBBBB", text = "工作流提醒" },
                                body = new { content = dingMsg }
                            }
                        }
                    };
                    ding.SendDingMessage(aidDing, JsonConvert.SerializeObject(msg));
                    StateManager.log.log("钉钉消息发送完毕。");
                }

                //飞书
                if (fs != null && Pubfunc.CheckImTargetEnable(imq.TargetEnable, CESEnum_ImQTargetEnable.fs))
                {
                    // fs reuses the ding plain-text prompt format but wraps it in an interactive
                    // card.
                    fsUrl = $"{StateManager.WxAppRoot}FsLink?appId={fsId}&&wiId={wi.WiId}";
                    fsMsg = _FormatWorkItemPrompt_ding(wiDesc, wi);  //就是钉钉发送的格式
                    userDst = wi.AssignedToFsUserId;

                    // The card is serialized once and the same JSON string is embedded as content
                    // in each user's message.
                    var card = _CreateWiMsgCard(fsMsg, fsUrl);
                    string cardJson = JsonConvert.SerializeObject(card);
                    // Sends one message per '|'-separated fs user ID, because each message carries
                    // a single receive_id.
                    for (int i = 0; i < userDst.Split('|').Length ; i++)
                    {
                        var msg = new
                        {
                            receive_id = userDst.Split('|')[i],
                            msg_type = "interactive",
                            content = cardJson
                        };
                        fs.SendFsMessage(fsId, JsonConvert.SerializeObject(msg));
                    }
                    StateManager.log.log("飞书消息发送完毕。");
                }

               
                // Empty string signals success to the callers, even when no channel was enabled.
                return "";
            }
            catch (Exception e)
            {
                // Any exception, including one from a send, ends processing and returns its
                // message.
                var err = "Error in SendMessage: " + e.Message;
                StateManager.log.log(err);
                return err;
            }
        }
       
        /// <summary>
        /// Runs the automatic commit of pending data-writer work items for the given database and
        /// returns the resulting error description.
        /// </summary>
        private string _AutoSubmit(string db)
        {
            CESError err = null;
            try
            {
                CESTypeConnState conn = StateManager.StaticConn;
                conn.db = db;
                cESM obj = new cESM();
                obj.Connect(conn);
                string d="";
                // The ref string d is required by the call but never read afterward; the outcome
                // is read from ErrInfo.
                obj.CommitDataWriterWorkItems(ref d, false, true, null);
                err = obj.ErrInfo;
                return err.ErrDescription;

            }
            catch (Exception exception)
            {
                err = new CESError();
                err.SetError(exception);
                StateManager.log.log("_GetWiInfo:" + exception.Message);
            }
            return err.ErrDescription;
        }
        /// <summary>
        /// 查询WI的相关信息
        /// </summary>
        /// <param name="db"></param>
        /// <param name="wiId"></param>
        /// <param name="userLogin"></param>
        /// <param name="err"></param>
        /// <returns></returns>
        private TodoItem _GetWiInfo(string db, string wiId, string userLogin, out CESError err)
        {
            // The repository's ErrInfo is returned alongside the item; _SubmitWi reads it when the
            // item is null to choose between retrying and failing.
            try
            {
                CESTypeConnState conn = StateManager.StaticConn;
                conn.db = db;
                TodoRepository repository = new TodoRepository(conn);
                TodoItem todoItem = repository.GetWiInfo(wiId, userLogin);
                err = repository.ErrInfo;
                return todoItem;
                
            }
            catch (Exception exception)
            {
                // On an exception, the error is built from it and the method returns null, which
                // _SubmitWi handles through err.
                err = new CESError();
                err.SetError(exception);
                StateManager.log.log("_GetWiInfo:"+exception.Message);
            }
            return null;
        }

        /// <summary>
        /// Builds an fs interactive card (schema 2.0) with a blue "工作流" header, the prompt as
        /// markdown, and a full-width button that opens the work item link.
        /// </summary>
        private object _CreateWiMsgCard(string wiDesc, string wiUrl)
        {
            var message = new
            {
                schema = "2.0",
                config = new
                {
                    wide_screen_mode = true
                },
                body = new
                {
                    direction = "vertical",
                    elements = new object[]
                    {
                        new
                        {
                            // The prompt is rendered as markdown, so markdown characters in the
                            // text affect how it is displayed.
                            tag = "markdown", 
                            content  = wiDesc,
                            text_align = "normal",
                            text_size = "0px 0px 0px 0px"
                        },
                        new
                        {
                            tag = "button",
                            text = new {tag= "plain_text", content = "立即办理"},
                            type = "primary_filled",
                            width = "fill",
                            behaviors = new object[]
                            {
                                new
                                {
                                    // Mobile and default targets open wiUrl directly; the desktop
                                    // target passes it URL-encoded as a query parameter of the
                                    // client app link so it opens inside the app center.
                                    type = "open_url",
                                    url = wiUrl,
                                    pc_url = $"https://applink.feishu.cn/client/web_url/open?mode=appCenter&url={System.Web.HttpUtility.UrlEncode(wiUrl)}",
                                    android_url = wiUrl,
                                    ios_url = wiUrl
                                }
                            },
                            margin = "4px 0px 4px 0px"
                        }
                    }
                },
                header = new
                {
                    title = new
                    {
                       tag = "plain_text",
                        content = "工作流"
                    },
                    subtitle = new
                    {
                        tag = "plain_text",
                        content = ""
                    },
                    template = "blue",
                    padding = "12px 8px 12px 8px"
                },
            };
            return message;
        }
        #endregion
    }
}
