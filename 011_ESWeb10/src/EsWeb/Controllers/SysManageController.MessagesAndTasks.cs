/*
 * Serves the system-management screens for outgoing mail, SMS and instant-message queues,
 * scheduled tasks and the operation and login logs. Each action reads its form or query values,
 * opens a new repository on the current connection state, and returns the result through Api().
 * The SMS actions share StartSendSms, which builds one sender from the stored SMS settings and
 * then drains the waiting queue. Several list actions sort in memory by reflecting on the property
 * named in "sort". The log-export actions delete any old file first, so that the file's presence
 * afterwards shows whether the repository wrote it.
 */
using CLDBCommon;
using EsWeb.Models;
using ICSharpCode.SharpZipLib.Zip;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Http;
using System.IO;
namespace EsWeb.Controllers
{
    public partial class SysManageController : BaseApiController
    {
        #region

        /// <summary>
        /// Sends queued email. State 0 sends only the selected waiting items. Any other state first
        /// puts the selected items back in the queue with Resend and then sends waiting mail with
        /// an empty id list.
        /// </summary>
        [System.Web.Http.HttpPost]
        public ApiResult SendMail()
        {
            var selDataStr = this.Request["selData"];
            // The client sends ids as a comma list with a trailing comma, e.g. "3,8," becomes
            // "3,8".
            var selIds = selDataStr.TrimEnd(',');
            var state = ConvertHelper.ToInt32(this.Request["state"]);
            var m_repository = new ESMailQ();
            m_repository.Connect(this.thisConn.m_stateForEsCore3,"","");
            var retMsg = "";
            var res = false;
            if (state == 0)
            {
                res = m_repository.SendWaitingEmail(selIds, ref retMsg);
            }
            else
            {
                // An empty selection skips Resend and falls through to the send. Only a failed
                // Resend stops the action, returning a resource-string error before anything is
                // sent.
                if (!string.IsNullOrWhiteSpace(selIds) && !m_repository.Resend(selIds))
                {
                    return Api(ApiResultType.Error, mRm.GetString("R84212"));
                }
                res = m_repository.SendWaitingEmail("", ref retMsg);
            }
            // retMsg is filled by SendWaitingEmail through ref, so the error text comes from the
            // repository.
            if (!res)
            {
                return Api(ApiResultType.Error, retMsg);
            }

            return Api();

        }
        /// <summary>
        /// Builds the SMS list by loading the export set for the requested state and filtering,
        /// searching, sorting and paging it in memory. "total" is the number of matches before
        /// paging.
        /// </summary>
        [System.Web.Http.HttpPost]
        public ApiResult GetSmsList()
        {
            var pageId = ConvertHelper.ToInt32(this.Request["pageId"]);
            var pageSize = ConvertHelper.ToInt32(this.Request["pageSize"]);
            var state = ConvertHelper.ToInt32(this.Request["state"]);
            // The search text is lowercased here, and each field is lowercased before Contains, so
            // matching ignores case.
            var search = (this.Request["search"] ?? "").ToLower();
            var sort = this.Request["sort"];
            // Only an order value of 1 sorts ascending; 0, a missing value or anything else sorts
            // descending.
            var order = ConvertHelper.ToInt32(this.Request["order"]) != 1 ? CESEnum_OrdType.eOrderByDesc : CESEnum_OrdType.eOrderByAsc;
            var global = ConvertHelper.ToInt32(this.Request["global"]);
            var targetId = ConvertHelper.ToInt32(this.Request["appId"]);
            // Unless the caller asks for global scope or names an app, the list is limited to the
            // logged-in user's app.
            if (global == 0 && targetId == 0)
            {
                targetId = this.thisConn.m_stateForEsCore3.loginInfo.appId;
            }
            var m_repository = new ESSmsQ();
            m_repository.Connect(this.thisConn.m_stateForEsCore3, "", "");
            var set = m_repository.GetAllForExport((CESEnum_SmState)state, this.thisConn.m_stateForEsCore3.loginInfo.appId);
            var list = new List<object>();
            var m_IApp_repository = new ESApplicationRepo();
            m_IApp_repository.Connect(this.thisConn.m_stateForEsCore3, "", "");
            // All applications are loaded once so each row can be matched to its app name without
            // a query per row.
            var appList = m_IApp_repository.GetAll().ToList();
            // The record set is a cursor. Every path through the loop body must call MoveNext, or
            // the same row would be read again on the next pass.
            for (var i = 0; i < set.rowCount; i++)
            {
                var m_appId = set.get_fieldsInt("AppId");
                // A targetId of 0 keeps rows from every app; a positive one skips rows from other
                // apps.
                if (targetId > 0 && m_appId != targetId)
                {
                    set.MoveNext();
                    continue;
                }
                var app = appList.FirstOrDefault(e => e.AppId == m_appId);
                var userName = set.get_fieldsText(mRm.GetString("R84190"));
                var st = set.get_fieldsInt("state");
                var smText = set.get_fieldsText(mRm.GetString("R84189"));
                var errDesc = set.get_fieldsText(mRm.GetString("R84220"));
                // A row is kept only if its app still exists and its own state equals the
                // requested one. Rows from deleted apps are dropped silently.
                if (app != null && state == st)
                {
                    // A row passes the search if the user name, the text or the error description
                    // contains the term. An empty or whitespace term keeps every row.
                    if (!string.IsNullOrWhiteSpace(search) &&
                        !userName.ToLower().Contains(search) &&
                        !smText.ToLower().Contains(search) &&
                        !errDesc.ToLower().Contains(search))
                    {
                        set.MoveNext();
                        continue;
                    }
                    list.Add(
                        new
                        {
                            id = set.get_fieldsInt("SmId"),
                            targetId = app.AppId,
                            userName = userName,
                            sendTime = set.get_fieldsDate(mRm.GetString("R84188")),
                            smText = smText,
                            errDesc = errDesc,
                            target = app.AppName,
                            remark = st == 3 ? set.get_fieldsText("ErrDesc") : ""
                        });
                }
                set.MoveNext();
            }
            var total = list.Count;
            // Sorting and paging happen only when both pageSize and pageId are positive. Otherwise
            // the full unsorted list is returned.
            if (pageSize > 0 && pageId > 0)
            {
                if (order == CESEnum_OrdType.eOrderByAsc)
                {
                    // sort must name a property of the anonymous row object above (id, userName,
                    // sendTime and so on), since it is looked up by reflection on each item.
                    list = list.OrderBy(e => e.GetType().GetProperty(sort).GetValue(e, null)).ToList();
                }
                else
                {
                    list = list.OrderByDescending(e => e.GetType().GetProperty(sort).GetValue(e, null)).ToList();
                }
                // Pages are 1-based: pageSize 20 and pageId 3 skip 40 rows and take the next 20.
                list = list.Skip(pageSize * (pageId - 1)).Take(pageSize).ToList();
            }
            return Api(new { list = list, total = total });
        }
        /// <summary>
        /// Deletes the selected SMS entries. The filter carries both the ids and the state, so it
        /// targets entries in the list the user was viewing.
        /// </summary>
        [System.Web.Http.HttpPost]
        public ApiResult DelSms()
        {
            var selDataStr = this.Request["selData"];
            var selIds = selDataStr.TrimEnd(',');
            var state = ConvertHelper.ToInt32(this.Request["state"]);
            var m_repository = new ESSmsQ();
            m_repository.Connect(this.thisConn.m_stateForEsCore3, "", "");
            // With nothing selected, no delete runs and the call still reports success.
            if (!string.IsNullOrWhiteSpace(selIds))
            {
                m_repository.Delete(new cCESType_FilterSmQ { State = (CESEnum_SmState)state, Ids = selIds });
            }
            return Api();
        }

        /// <summary>
        /// Sends waiting SMS through either a modem or an HTTP gateway, chosen by SmsSenderType in
        /// the stored settings. When a list is passed, only the waiting messages it names are sent;
        /// when it is null, every waiting message is sent. Each sent message is removed from the
        /// queue. The first failure is written back to its queue entry and ends the run, so
        /// messages already sent stay removed and the rest stay waiting.
        /// </summary>
        protected ApiResult StartSendSms(ESSmsQ esSmsQ, List<CESType_Sm> list = null)
        {
            var esSmSetting_repository = new ESSmsSettingRepo();
            esSmSetting_repository.Connect(this.thisConn.m_stateForEsCore3, "", "");
            var esSmSetting = esSmSetting_repository.GetOne();
            // Both senders are created up front. Only the one matching SmsSenderType is configured
            // and used; the other stays a default instance.
            var sms = new ESSms.ESSms();
            var smsSend = new ESSmsHttpSender();
            // Type 0 is the modem path. It copies the port and line settings, and Init must
            // succeed before any message can go out.
            if (esSmSetting.SmsSenderType == 0)
            {
                sms = new ESSms.ESSms();
                sms.ModemType = esSmSetting.ModemType;
                sms.CommPort = esSmSetting.CommPort;
                sms.Settings = esSmSetting.Settings;
                sms.Handshaking = esSmSetting.HandShaking;
                sms.SMSCCode = esSmSetting.SmsCCode;
                sms.MaxLen = esSmSetting.MaxLen;
                sms.RegionCode = esSmSetting.RegionCode;
                if (!sms.Init())
                {
                    // The error text joins the modem's error number and description, e.g. "12
                    // :SmsModem-init <desc>".
                    return Api(ApiResultType.Error, sms.ErrNumber + " :SmsModem-init " + sms.ErrDesc);
                }
            }
            else
            {
                smsSend = new ESSmsHttpSender();
                smsSend.SendSmsToUrl = esSmSetting.SendSmsToUrl;
                smsSend.SuccessFlag = esSmSetting.SuccessFlag;
                smsSend.EncodeUrl = esSmSetting.EncodeUrl;
                smsSend.PlatformInfo = esSmSetting.PlatformInfo;
            }
            long errNumber = 0;
            string errDesc = "";
            // Only entries in the waiting state are fetched, so messages already sent or removed
            // are not picked up again.
            var dataSet = esSmsQ.GetAll(CESEnum_SmState.smwait);
            foreach (var msg in dataSet)
            {
                var ok = true;
                // Each queue row is cast to CESType_SmSend, which carries the send-time fields
                // read and updated below.
                var oMsg = (CESType_SmSend)msg;
                // A message matches the caller's list only when queue id, phone number and text
                // are all equal. A changed text or number means it is skipped.
                if (list == null || list.FirstOrDefault(e => e.SmsQId == oMsg.SmsQId && e.MobilePhone == oMsg.MobilePhone && e.SmText == oMsg.SmText) != null)
                {
                    if (esSmSetting.SmsSenderType == 0)
                    {
                        if (!sms.SendMsgToCom(oMsg.MobilePhone, oMsg.SmText))
                        {
                            // ErrCount on the message is set to the sender's error number, and
                            // that value is then saved by UpdateSendSm.
                            errNumber = sms.ErrNumber;
                            errDesc = sms.ErrDesc;
                            oMsg.ErrCount = sms.ErrNumber;
                            oMsg.ErrDesc = sms.ErrDesc;
                            ok = false;
                        }
                    }
                    else
                    {
                        if (!smsSend.SendOneMsg(oMsg.MobilePhone, oMsg.SmText))
                        {
                            errNumber = smsSend.ErrNumber;
                            errDesc = smsSend.ErrDescription;
                            oMsg.ErrCount = smsSend.ErrNumber;
                            oMsg.ErrDesc = smsSend.ErrDescription;
                            ok = false;
                        }
                    }
                    // The Remove branch is reached only when the send succeeded.
                    if (ok)
                    {
                        esSmsQ.Remove(oMsg, errNumber != 0, errDesc);
                    }
                    else
                    {
                        // The failure is saved before returning, so the queue entry keeps the
                        // error number and description for the SMS list's error column.
                        esSmsQ.UpdateSendSm(oMsg);
                        return Api(ApiResultType.Error, "send fail, userName:" + oMsg.UserName + ", ErrDesc: " + oMsg.ErrDesc);
                    }
                }
            }
            return Api();
        }

        /// <summary>
        /// State 1 sends just the messages described in sendJson. Any other state requeues the
        /// selected ids with SendAgain and then sends the whole waiting queue.
        /// </summary>
        [System.Web.Http.HttpPost]
        public ApiResult SendSms()
        {
            var selDataStr = this.Request["selData"];
            var selIds = selDataStr.TrimEnd(',');
            var sendJson = this.Request["sendJson"];
            // sendJson is deserialized into queue items whose SmsQId, MobilePhone and SmText must
            // match waiting entries exactly to be sent.
            var list = ConvertHelper.ToJsonObj<List<CESType_Sm>>(sendJson);
            var state = ConvertHelper.ToInt32(this.Request["state"]);
            var m_repository = new ESSmsQ();
            m_repository.Connect(this.thisConn.m_stateForEsCore3, "", "");
            if (state == 1)
            {
                return StartSendSms(m_repository, list);
            }
            else if (!string.IsNullOrWhiteSpace(selIds) && m_repository.SendAgain(selIds))
            {
                return StartSendSms(m_repository);
            }

            return Api(ApiResultType.Error, "Resend fail");
        }

        #endregion

        #region

        /// <summary>
        /// Lists instant messages, with paging, state, target and content filtering done by the
        /// repository. count is filled through ref with the repository's total.
        /// </summary>
        [System.Web.Http.HttpPost]
        public ApiResult GetIMList()
        {
            var pageId = ConvertHelper.ToInt32(this.Request["pageId"]);
            var pageSize = ConvertHelper.ToInt32(this.Request["pageSize"]);
            var state = ConvertHelper.ToInt32(this.Request["state"]);
            var target = ConvertHelper.ToInt32(this.Request["target"]);
            var search = this.Request["search"];
            var global = ConvertHelper.ToInt32(this.Request["global"]);
            var sort = this.Request["sort"];
            var order = ConvertHelper.ToInt32(this.Request["order"]) != 1 ? CESEnum_OrdType.eOrderByDesc : CESEnum_OrdType.eOrderByAsc;
            var targetId = ConvertHelper.ToInt32(this.Request["appId"]);
            if (global == 0 && targetId == 0)
            {
                targetId = this.thisConn.m_stateForEsCore3.loginInfo.appId;
            }
            var m_repository = new ESImQ();
            m_repository.Connect(this.thisConn.m_stateForEsCore3, "", "");
            var count = 0;
            var set = m_repository.GetAll(new CESType_ImFilter
            {
                State = (CESEnum_ImQSendState)state,
                Target = this.thisConn.m_stateForEsCore3.loginInfo.feature >= 3 ? (CESEnum_ImQTarget)target : CESEnum_ImQTarget.client,
                Content = search
            }, ref count, targetId, pageSize, pageId);

            var list = new List<object>();
            var appName = "";
            // With a fixed app, its name is looked up once and used as the target for every row.
            // Otherwise each row supplies its own target text.
            if (targetId > 0)
            {
                var m_IApp_repository = new ESApplicationRepo();
                m_IApp_repository.Connect(this.thisConn.m_stateForEsCore3, "", "");
                var app = m_IApp_repository.GetOne(targetId);
                appName = app == null ? "" : app.AppName;
            }
            for (var i = 0; i < set.rowCount; i++)
            {
                // The remark column is read only for state 2 and is empty for every other state.
                list.Add(new { id = set.get_fieldsInt("ImId"), content = set.get_fieldsText(mRm.GetString("R84205")), sendTime = set.get_fieldsDate(mRm.GetString("R84149")), receiveTime = set.get_fieldsDate(mRm.GetString("R84187")), sendUserInfo = set.get_fieldsText(mRm.GetString("R84204")), sendUserId = set.get_fieldsText(mRm.GetString("R84206")), reciveUserId = set.get_fieldsText(mRm.GetString("R84207")), target = targetId != 0 ? appName : set.get_fieldsText(mRm.GetString("R84208")), remark = state != 2 ? "" : set.get_fieldsText(mRm.GetString("R84213")) });
                set.MoveNext();
            }
            // The repository has already paged the rows, so this sort reorders only the current
            // page, by the property named in sort.
            if (pageSize > 0 && pageId > 0)
            {
                if (order == CESEnum_OrdType.eOrderByAsc)
                {
                    list = list.OrderBy(e => e.GetType().GetProperty(sort).GetValue(e, null)).ToList();
                }
                else
                {
                    list = list.OrderByDescending(e => e.GetType().GetProperty(sort).GetValue(e, null)).ToList();
                }
            }
            return Api(new { list = list, total = count });
        }

        /// <summary>
        /// Deletes the selected instant messages for the given state. An empty selection does
        /// nothing and succeeds.
        /// </summary>
        [System.Web.Http.HttpPost]
        public ApiResult DelIM()
        {
            var selDataStr = this.Request["selData"];
            var selIds = selDataStr.TrimEnd(',');
            var state = ConvertHelper.ToInt32(this.Request["state"]);
            var m_repository = new ESImQ();
            m_repository.Connect(this.thisConn.m_stateForEsCore3, "", "");
            // On a failed delete, EchoError is called with the repository, and the action then
            // still returns Api().
            if (!string.IsNullOrWhiteSpace(selIds) && !m_repository.Delete(selIds, state))
            {
                EchoError(m_repository);
            }
            return Api();
        }

        /// <summary>
        /// State 0 sends the selected messages now with SendNow; any other state queues them again
        /// with SendAgain. The calls' results are not checked, so the action reports success either
        /// way.
        /// </summary>
        [System.Web.Http.HttpPost]
        public ApiResult SendIM()
        {
            var selDataStr = this.Request["selData"];
            var selIds = selDataStr.TrimEnd(',');
            var state = ConvertHelper.ToInt32(this.Request["state"]);
            if (!string.IsNullOrWhiteSpace(selIds))
            {
                var m_repository = new ESImQ();
                m_repository.Connect(this.thisConn.m_stateForEsCore3, "", "");
                if (state == 0)
                {
                    m_repository.SendNow(selIds);
                }
                else
                {
                    m_repository.SendAgain(selIds);
                }
            }
            return Api();
        }
        #endregion

        #region task

        /// <summary>
        /// Lists task schedule log entries. The repository pages and filters by state, task type
        /// and search, and the date range is then applied in memory. "total" is the repository's
        /// count, not the number of entries left after the date filter.
        /// </summary>
        [System.Web.Http.HttpPost]
        public ApiResult GetTaskScheList()
        {
            var pageId = ConvertHelper.ToInt32(this.Request["pageId"]);
            var pageSize = ConvertHelper.ToInt32(this.Request["pageSize"]);
            var state = ConvertHelper.ToInt32(this.Request["state"]);
            var taskType = ConvertHelper.ToInt32(this.Request["taskType"]);
            var search = (this.Request["search"] ?? "").ToLower();
            var global = ConvertHelper.ToInt32(this.Request["global"]);
            var targetId = ConvertHelper.ToInt32(this.Request["appId"]);
            var sort = this.Request["sort"];
            var order = ConvertHelper.ToInt32(this.Request["order"]) != 1 ? CESEnum_OrdType.eOrderByDesc : CESEnum_OrdType.eOrderByAsc;
            var startDate = ConvertHelper.ToDateTime(this.Request["startDate"]);
            var endDate = ConvertHelper.ToDateTime(this.Request["endDate"]);
            if (global == 0 && targetId == 0)
            {
                targetId = this.thisConn.m_stateForEsCore3.loginInfo.appId;
            }
            int count = 0;
            var m_repository = new ESAutoTaskRepo();
            // This repository connects with st, unlike most actions here, which use
            // thisConn.m_stateForEsCore3.
            m_repository.Connect(this.st, "", "");
            var taskLogList = m_repository.GetTaskScheLog(pageId, pageSize, ref count, state, taskType, search);
            var list = new List<ESAutoTaskModel>();
            foreach (var taskLog in taskLogList)
            {
                // A date with year 1 (default(DateTime)) means that bound is open, so a missing
                // start or end date does not filter.
                if (startDate.Year == 1 || taskLog.PTime >= startDate)
                {
                    if (endDate.Year == 1 || taskLog.PTime <= endDate)
                    {
                        list.Add(new ESAutoTaskModel()
                        {
                            Id = taskLog.TaskId.ToString(),
                            SchNo = taskLog.SchNo,
                            Name = taskLog.TaskName,
                            TaskType = (int)taskLog.TaskType,
                            CTime = taskLog.PTime,
                            PTime = taskLog.PTime.ToString("yyyy-MM-dd HH:mm:ss"),
                            Description = taskLog.TaskName,
                            AppName = taskLog.AppName,
                            RunName = taskLog.TaskType == CESEnum_AutoTaskType.AutoFill ? taskLog.TaskName.Split('_')[taskLog.TaskName.Split('_').Length - 1] : "",
                            Msg = taskLog.Msg,
                            State = taskLog.State
                        });
                    }
                }
            }
            // Unlike the SMS list, this sort always runs, so sort must name an ESAutoTaskModel
            // property on every call.
            if (order == CESEnum_OrdType.eOrderByAsc)
            {
                list = list.OrderBy(e => e.GetType().GetProperty(sort).GetValue(e, null)).ToList();
            }
            else
            {
                list = list.OrderByDescending(e => e.GetType().GetProperty(sort).GetValue(e, null)).ToList();
            }
            return Api(new { list = list, total = count });
        }

        /// <summary>
        /// Exports the task schedule log to TaskScheLog.txt in the user's work directory and
        /// returns its path relative to the site.
        /// </summary>
        [System.Web.Http.HttpPost]
        public ApiResult SaveTaskScheLog()
        {
            GetAllApp();
            var logFile = st.loginInfo.workDir + Path.DirectorySeparatorChar + "TaskScheLog.txt";
            // Any old file is deleted first. Otherwise the existence check below would pass even
            // when SaveLog wrote nothing.
            if (System.IO.File.Exists(logFile))
            {
                System.IO.File.Delete(logFile);
            }
            var m_repository = new ESAutoTaskRepo();
            // Connects with "ESSystem" as the second argument, where the other actions here pass
            // an empty string.
            m_repository.Connect(thisConn.m_stateForEsCore3,"ESSystem","");
            m_repository.SaveLog(logFile);
            if (!System.IO.File.Exists(logFile))
            {
                return Api(ApiResultType.Error, "save-log fail");
            }
            return Api(Util.MakeRelative(logFile));
        }

        /// <summary>
        /// Deletes task schedules by schedule number. Entries that are zero or negative are
        /// skipped, so an array of [5, 0, 7] deletes schedules 5 and 7 only.
        /// </summary>
        [System.Web.Http.HttpPost]
        public ApiResult DelTaskSchNo()
        {
            var selIds = this.Request["selData"];
            var selData = selIds.TrimEnd(',');

            var m_repository = new ESAutoTaskRepo();
            m_repository.Connect(this.thisConn.m_stateForEsCore3, "", "");
            if (!string.IsNullOrWhiteSpace(selData))
            {
                var schNos = selData.ToIntArray(',');
                for (var i = 0; i < schNos.Length; i++)
                {
                    var no = schNos[i];
                    if (no > 0)
                    {
                        m_repository.DeleteBySchNo(no);
                    }
                }
            }
            return Api();
        }

        /// <summary>
        /// Runs the tasks posted in taskJson that have State 1. Each one is looked up for a
        /// schedule number, and only a positive number leads to Exec.
        /// </summary>
        [System.Web.Http.HttpPost]
        public ApiResult RunTask()
        {
            var taskJson = this.Request["taskJson"];
            var list = ConvertHelper.ToJsonObj<List<ESAutoTaskModel>>(taskJson);
            if (list.Count > 0)
            {
                foreach (var task in list.Where(e => e.State == 1))
                {
                    // A new schedule repository is created and connected for each task.
                    var taskSch = new ESTaskScheRepo();
                    taskSch.Connect(thisConn.m_stateForEsCore3, "", "", "");
                    var schNo = taskSch.getSchByTaskId(ConvertHelper.ToInt32(task.Id), this.st.db);
                    if (schNo > 0)
                    {
                        var execBackupCnt = 0;
                        var msg = "";
                        // A failed Exec is passed to EchoError, and the loop goes on to the
                        // remaining tasks. execBackupCnt and msg are filled but not used
                        // afterwards.
                        if (!taskSch.Exec(ref execBackupCnt, ref msg))
                        {
                            EchoError(taskSch);
                        }
                    }
                }
            }
            return Api();
        }
        #endregion

        /// <summary>
        /// get log list
        /// </summary>
        /// <param name="pageId"></param>
        /// <param name="pageSize"></param>
        /// <param name="search"></param>
        /// <param name="dateType">today,yesterday,week,month</param>
        /// <param name="sort"></param>
        /// <param name="order"></param>
        /// <param name="logType">0normal,1login</param>
        /// <returns></returns>
        [HttpGet]
        [Auth(Roles = "Admin,DeptAdmin,LogAdmin")]
        public ApiResult GetLogList(int pageId, int pageSize, string search, string dateType, string sort, CESEnum_OrdType order, int logType)
        {
            // With no recognised dateType, the range runs from 1900-01-01 to now, which covers the
            // whole log.
            DateTime d1 = new DateTime(1900, 1, 1), d2 = DateTime.Now;
            switch (dateType)
            {
                case "today":
                    d1 = DateTime.Now.Date;
                    // Each range ends one second before the next period starts, e.g. today
                    // 00:00:00 to 23:59:59.
                    d2 = d1.AddDays(1).AddSeconds(-1);
                    break;
                case "yesterday":
                    d1 = DateTime.Now.Date.AddDays(-1);
                    d2 = d1.AddDays(1).AddSeconds(-1);
                    break;
                case "week":
                    // The week starts on Monday. DayOfWeek makes Sunday 0, so it is treated as 7:
                    // on a Wednesday (3) d1 goes back 2 days, and on a Sunday it goes back 6, both
                    // landing on Monday.
                    var w = (int)DateTime.Now.DayOfWeek;
                    d1 = DateTime.Now.Date.AddDays(1 - (w != 0 ? w : 7));
                    d2 = d1.AddDays(7).AddSeconds(-1);
                    break;
                case "month":
                    // From the first of the current month to its last second, e.g. 1 Feb 00:00:00
                    // to 28 or 29 Feb 23:59:59.
                    d1 = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
                    d2 = d1.AddMonths(1).AddSeconds(-1);
                    break;
                default:
                    break;
            }
            // logType 0 reads the operation log; any other value reads the login log.
            if (logType == 0)
            {
                var list = new List<ESLogItem>();
                var count = 0;
                var m_repository = new ESLogRepo();
                m_repository.Connect(this.thisConn.m_stateForEsCore3, "", "");
                var set = m_repository.GetAll(new CESType_FilterLog
                {
                    startDate = d1,
                    endDate = d2,
                    Desc = search,
                }, ref count, pageSize, pageId, sort, order, false);
                // A repository error goes to EchoError, after which the rows in set are still read
                // and returned.
                if (m_repository.ErrNumber != 0)
                {
                    EchoError(m_repository);
                }
                for (int i = 0; i < set.rowCount; i++)
                {
                    var opDesc = set.get_fieldsText("OpDesc");
                    var userName = set.get_fieldsText("UserName");
                    list.Add(
                        new ESLogItem
                        {
                            OpTime = set.get_fieldsDate("OpTime"),
                            UserName = userName,
                            Computer = set.get_fieldsText("Computer"),
                            AppName = set.get_fieldsText("AppName"),
                            FuncName = set.get_fieldsText("FuncName"),
                            OpDesc = opDesc,
                            RtName = set.get_fieldsText("RtName"),
                            AgentName = set.get_fieldsText("AgentName"),
                            LoginTypeDesc = set.get_fieldsText("LoginTypeDesc"),
                            Ip = set.get_fieldsText("Ip")
                        }
                    );
                    set.MoveNext();
                }
                return Api(new
                {
                    list = list,
                    total = count
                });
            }
            else
            {
                var deptIds = "";
                //如果是部门管理员
                if (st.loginInfo.isDeptAdmin && !st.loginInfo.isAdmin)
                {
                    deptIds = st.loginInfo.chargeDeptId;
                    if (string.IsNullOrEmpty(deptIds))
                    {
                        return Api();
                    }
                }
                var list = new List<ESLoginLog>();
                var count = 0;
                var m_repository = new ESLoginLogRepo();
                m_repository.Connect(this.thisConn.m_stateForEsCore3, "", "");
                var set = m_repository.GetAll(new CESType_FilterLoginLog
                {
                    startDate = d1,
                    endDate = d2,
                    likeStr = search,
                    deptIds = deptIds
                }, ref count, pageSize, pageId, sort, order, false);
                if (m_repository.ErrNumber != 0)
                {
                    EchoError(m_repository);
                }
                for (int i = 0; i < set.rowCount; i++)
                {
                    list.Add(
                        new ESLoginLog
                        {
                            OpTime = set.get_fieldsDate("OpTime"),
                            UserName = set.get_fieldsText("UserName"),
                            UserLogin = set.get_fieldsText("UserLogin"),
                            Computer = set.get_fieldsText("Computer"),
                            StateDesc = set.get_fieldsText("StateDesc"),
                            ErrMsg = set.get_fieldsText("ErrMsg"),
                            LoginTypeDesc = set.get_fieldsText("LoginTypeDesc"),
                            Ip = set.get_fieldsText("Ip")
                        }
                    );
                    set.MoveNext();
                }
                return Api(new
                {
                    list = list,
                    total = count
                });
            }
        }
        /// <summary>
        /// Clears the operation log when logType is 0 and the login log for any other value.
        /// </summary>
        [HttpPost]
        public ApiResult ClearLog(int logType)
        {
            if (logType == 0)
            {
                var m_LogRepo = new ESLogRepo();
                m_LogRepo.Connect(this.st, "", "");
                m_LogRepo.ClearLog();
            }
            else
            {
                var m_LoginLogRepo = new ESLoginLogRepo();
                m_LoginLogRepo.Connect(this.st, "", "");
                m_LoginLogRepo.ClearLog();
            }
            return Api();
        }
        /// <summary>
        /// Writes a log to log.txt in the work directory and returns its relative path. logType 0
        /// saves the operation log, 2 the web API request log, and any other value the login log.
        /// </summary>
        [HttpPost]
        public ApiResult SaveLog(int logType)
        {
            var logFile = st.loginInfo.workDir + Path.DirectorySeparatorChar + "log.txt";
            // The old file is removed first, so the existence check after saving shows whether
            // this call produced the file.
            if (System.IO.File.Exists(logFile))
            {
                System.IO.File.Delete(logFile);
            }

            if (logType == 0)
            {
                var m_LogRepo = new ESLogRepo();
                m_LogRepo.Connect(this.st, "", "");
                m_LogRepo.SaveLog(logFile);
            }
            else if (logType == 2)
            {
                var m_RequestLogRepo = new ESWebApiRequestLogRepo();
                m_RequestLogRepo.Connect(this.st, "", "");
                m_RequestLogRepo.SaveLog(logFile);
            }
            else
            {
                var m_LoginLogRepo = new ESLoginLogRepo();
                m_LoginLogRepo.Connect(this.st, "", "");
                m_LoginLogRepo.SaveLog(logFile);
            }

            if (!System.IO.File.Exists(logFile))
            {
                return Api(ApiResultType.Error, "save-log fail");
            }
            return Api(Util.MakeRelative(logFile));
        }
    }
}
