/*
 * Serves the mobile web client's JSON API and login redirects. It counts and lists the signed-in
 * user's to-do, in-progress and completed work items, builds the field list for batch handling,
 * and submits or withdraws items. It also returns a work item's process nodes, builds the mobile
 * desk, recent list and menus, and lets a user act on another user's behalf. Nearly every action
 * takes the session state st, whose loginInfo holds the current user id and role flags, and passes
 * it to a repository or list object. The rows that come back are reshaped into anonymous objects
 * returned through Api, and failures go out via EchoError or as Api(-1, message). AgentLogin
 * rewrites loginInfo and saves it back into thisConn and the session, so later requests run under
 * the new identity. GetDesk, GetRecent and the visitor menu share MbFuncInfoToSubItem to turn a
 * function record into a desk entry.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Xml;
using System.Threading;

using CLDBCommon;
using ESBasic;
using BribeNex;

using EsWeb.Utility;
using EsWeb.Models;

namespace EsWeb.Controllers
{
    /// <summary>
    /// Index and VisitorMenu carry AllowAnonymous and Valid carries Visitor on top of this
    /// class-level attribute. All other actions read st.loginInfo directly and expect a logged-in
    /// session.
    /// </summary>
    [Auth]
    public class MbController : BaseApiController
    {
        /// <summary>The login page's news when the system settings name none (ObmeNix's default).</summary>
        private const string cstNewsUrl = "http://www.dormero.com/chinese/mindex3.htm";

        #region 工作和待办
        /// <summary>
        /// 工作数量统计
        /// </summary>
        /// <param name="filter"></param>
        /// <returns></returns>
        public ActionResult TodoSummary(string filter = "")
        {
            // The counts object is keyed by task id; GetAll fills it for the current user and
            // passes filter through unchanged.
            ESTodoNums list = new ESTodoNums(st);
            list.GetAll(st.loginInfo.userId, filter);
            List<object> rtnResults = new List<object>();

            // Keys are sorted ascending so tasks come out in task-id order, e.g. keys {7, 3, 12}
            // are emitted as 3, 7, 12.
            foreach (int taskId in list.Keys.OrderBy(o => o))
            {
                // IconProp is stored as a JSON string. When it is empty or whitespace, iconProp
                // stays null, and the row then gets icon "" and iconProp null.
                IconProp iconProp = !string.IsNullOrWhiteSpace(list[taskId].IconProp) ? ConvertHelper.ToJsonObj<IconProp>(list[taskId].IconProp) : null;
                rtnResults.Add(new
                {
                    UserId = list[taskId].UserId,
                    RtId = list[taskId].RtId,
                    RtName = list[taskId].RtName,
                    TaskId = list[taskId].TaskId,
                    TaskName = list[taskId].TaskName,
                    Num = list[taskId].Num,
                    ReadCount = list[taskId].ReadCount,
                    icon = iconProp != null ? iconProp.icon : "",
                    iconProp = iconProp != null ? iconProp.iconProp : null

                });
            }
            // Returns one entry per task. Num and ReadCount are passed as read, so the client can
            // work out unread counts itself.
            return Api(rtnResults);
        }

        #region 进行中的工作
        /// <summary>
        /// 取得进行中的工作汇总
        /// </summary>
        /// <param name="filter"></param>
        /// <returns></returns>
        public ActionResult DoingSummary(string filter = "")
        {
            // GetDoingList returns a cursor-style query that is walked with eof and MoveNext
            // rather than indexed.
            MbTodoList list = new MbTodoList(st);
            var qry = list.GetDoingList(st.loginInfo.userId);
            List<object> rtnResults = new List<object>();

            // The loop only ends because MoveNext runs on every pass, including rows rejected by
            // the filter below.
            while (!qry.eof)
            {
                // An empty or whitespace filter keeps every row. Otherwise a row is kept when
                // RtName or TName contains the filter text as an ordinal, case-sensitive
                // substring.
                if (string.IsNullOrWhiteSpace(filter) || qry.get_fieldsText("RtName").Contains(filter) || qry.get_fieldsText("TName").Contains(filter))
                {
                    IconProp iconProp = !string.IsNullOrWhiteSpace(qry.get_fieldsText("IconProp")) ? ConvertHelper.ToJsonObj<IconProp>(qry.get_fieldsText("IconProp")
                    ) : null;
                    rtnResults.Add(new
                    {
                        CheckOutBy = qry.get_fieldsInt("CheckoutBy"),
                        RtId = qry.get_fieldsText("RtId"),
                        RtName = qry.get_fieldsText("RtName"),
                        TaskId = qry.get_fieldsInt("TId"),
                        TaskName = qry.get_fieldsText("TName"),
                        ReadCount = 0,
                        icon = iconProp != null ? iconProp.icon : "",
                        iconProp = iconProp != null ? iconProp.iconProp : null,
                        WiDesc = qry.get_fieldsText("WiDesc")
                    });
                }
                // Advances outside the filter branch on purpose; moving this inside the if would
                // loop forever on the first rejected row.
                qry.MoveNext();

            }
            // The result is not paged; every matching in-progress row is returned at once.
            return Api(rtnResults);
        }

        /// <summary>
        /// 取得进行中的工作明细
        /// </summary>
        /// <param name="pageId"></param>
        /// <param name="pageSize"></param>
        /// <param name="filter"></param>
        /// <returns></returns>
        
        public ActionResult DoingList(int pageId = 1, int pageSize = 20, string filter = "")
        {
            // GetDoing loads every in-progress item for the user, and filtering and paging then
            // happen in memory below.
            WxWorkItemsRepository repo = new WxWorkItemsRepository(st);
            List<WorkItem> lst = repo.GetDoing(st.loginInfo.userId);
            if (!string.IsNullOrWhiteSpace(filter))
            {
                // Matches the filter as a substring of either the item description or the
                // creator's name.
                lst = lst.Where(o => o.WiDesc.Contains(filter) || o.CreByName.Contains(filter)).ToList();
            }
            // pageSize 0 returns the whole list. Otherwise pageId is 1-based: pageId 3 with
            // pageSize 20 skips 40 and takes 20. total is always the filtered count before paging.
            return Api(pageSize == 0 ? new { data = lst, total = lst.Count } : new { data = lst.Skip((pageId - 1) * pageSize).Take(pageSize), total = lst.Count});
        }


        /// <summary>
        /// 工作签出
        /// </summary>
        /// <returns></returns>
        public ActionResult CheckIn(string rcIds, string wiIds)
        {
            // Any exception from the engine is turned into Api(-1, message) instead of escaping to
            // the client.
            try
            {
                // The engine object is connected with the session's m_stateForEsCore3 state before
                // any call on it.
                cESM esm = new cESM();
                esm.Connect(thisConn.m_stateForEsCore3, "", "");
                // The id lists are passed through exactly as received, with the two boolean
                // options fixed at true and false. A false result reports the engine's
                // ErrDescription.
                if (!esm.CheckIn(rcIds, wiIds, true, false))
                {
                    return Api(-1, esm.ErrDescription);
                }
            }
            catch (Exception ex)
            {
                return Api(-1, ex.Message);
            }
            // An empty Api() signals success once the check-in call returned true.
            return Api();
        }

        #endregion 进行中的工作

        #region 待办的工作

        /// <summary>
        /// 待办的工作明细
        /// </summary>
        /// <param name="taskId"></param>
        /// <param name="rtId"></param>
        /// <param name="pageId"></param>
        /// <param name="filter"></param>
        /// <returns></returns>
        public ActionResult TodoList(int taskId, string rtId = "", int pageId = 1, string filter = "")
        {
            // title stays empty when the task lookup fails.
            string title = "";
            // Loads the task definition, which supplies the page title and the CanBatchDealWi flag
            // returned at the end.
            WfTaskRepository taskRepo = new WfTaskRepository(st);
            WfTask task = taskRepo.GetOne(taskId);
            if (task != null)
            {
                // The title has the form "<RtName>-<TaskName>"; the char '-' is joined as text
                // because the left operand is a string.
                title = task.RtName + '-' + task.TaskName;
            }
            else
            {
                // Reports the repository's error number and description when no task was found for
                // taskId.
                EchoError(taskRepo.ErrNumber, taskRepo.ErrDescription);
            }

            MbTodoList list = new MbTodoList(st);
            // GetPage loads one page of the user's to-do items for this task, narrowed by filter
            // and, when non-empty, by rtId. RecordNum and TotalRecordCount are read afterwards.
            if (!list.GetPage(taskId, st.loginInfo.userId, pageId, filter, rtId))
            {
                EchoError(list.ErrNumber, list.ErrDescription);
            }

            // Declared outside the loop, so the top-level canUntreadWi in the response is the
            // value computed for the last row of the page, or 0 when the page is empty.
            int canUntreadWi = 0;
            List<object> rtnList = new List<object>();
            for (int i = 0; i < list.RecordNum; i++)
            {
                // canUntreadWi is 0 when CanReturn is 0 or IsFirst equals ENDED, and 1 otherwise.
                // Example: CanReturn 1 with IsFirst not ENDED gives 1; CanReturn 0 gives 0
                // whatever IsFirst is.
                canUntreadWi = list.GetFldValue<int>("CanReturn", i) == 0 || list.GetFldValue<int>("IsFirst", i) == (int)Enum_IsFirst.ENDED ? 0 : 1;
                // Builds the query string the client uses to open the item. op=1 marks the to-do
                // list, while DoneList builds the same string with op=0 and no canUntreadWi.
                string url = "rtId=" + list.GetFldText("RtId", i) + "&rcId=" + list.GetFldText("RcId", i) + "&op=1" + "&wiId=" + list.GetFldText("WiId", i) + "&canUntreadWi=" + canUntreadWi
                    + "&canWatchWfProc=" + list.GetFldText("CanWatchWfProc", i);
                // The lock states come from the underscore-prefixed columns of the page row and
                // feed canCloseOrAssign below.
                int lockState = list.GetFldValue<int>("_lockState", i);
                int lockDeleteState = list.GetFldValue<int>("_lockDeleteState", i);
                int isFirst = list.GetFldValue<int>("IsFirst", i); 
                // canCloseOrAssign needs both locks open: lockState is AllowAll, AllowNoReturn or
                // AllowOnlyTo, and lockDeleteState is AllowAll or AllowOnlyPrevious. Any other
                // value of either gives false.
                bool canCloseOrAssign = (lockState == (int)Enum_lockState.AllowAll || lockState == (int)Enum_lockState.AllowNoReturn || lockState == (int)Enum_lockState.AllowOnlyTo) &&
                    (lockDeleteState == (int)Enum_lockDeleteState.AllowAll || lockDeleteState == (int)Enum_lockDeleteState.AllowOnlyPrevious);

                // Withdrawing needs an item that has not ENDED, CanReturn equal to 1, and both
                // locks open.
                bool withdrawable = isFirst != (int)Enum_IsFirst.ENDED && list.GetFldValue<int>("CanReturn", i) == 1 && canCloseOrAssign;
                // The && chain binds tighter than ?:. So deletable equals canCloseOrAssign only
                // when _del is 1 and either IsFirst is ENDED or _todoUserCanDel is 1; otherwise it
                // is false. Example: _del 1, IsFirst not ENDED, _todoUserCanDel 0 gives false.
                bool deletable = list.GetFldValue<int>("_del", i) == 1 && (isFirst == (int)Enum_IsFirst.ENDED || list.GetFldValue<int>("_todoUserCanDel", i) == 1) ? canCloseOrAssign : false;//待办人可以删除未发送的工作
                // Forwarding is offered only when IsFirst equals None and State1 is 1.
                bool forwardable = isFirst == (int)Enum_IsFirst.None && list.GetFldValue<int>("State1", i) == 1;
                // The flags in wiInfo use the key withdrawble here, while DoneList uses
                // withdrawable, so clients read each list with its own key names. switchable and
                // withdrawFirstable depend on the process-admin flag.
                rtnList.Add(new
                {
                    canUntreadWi = canUntreadWi,
                    url = url,
                    wiInfo = new
                    {
                        isFirst = list.GetFldValue<int>("IsFirst", i),
                        canWatchWfProc = list.GetFldValue<int>("CanWatchWfProc", i) == 1,
                        withdrawble = withdrawable,
                        deletable = deletable,
                        forwardable = forwardable,
                        switchable = st.loginInfo.isProcessAdmin ? canCloseOrAssign : false,
                        withdrawFirstable = st.loginInfo.isProcessAdmin
                    },
                    rcId = list.GetFldText("RcId", i),
                    wiId = list.GetFldText("WiId", i),
                    desc = list.GetFldText("WiDesc", i),
                    procState = list.GetFldText("State1", i),
                    _read = list.GetFldText("_read", i)
                }); 
            }
            // forbiddenSearch stays false when no rtId was given or the template cannot be found.
            bool forbiddenSearch = false;
            if (!string.IsNullOrEmpty(rtId))
            {
                cTmpRepo tmpRepo = new cTmpRepo();
                tmpRepo.Connect(st, "", "");
                // Looks the template up by id, and its Prop.ForbiddenSearch setting is copied
                // straight into the response.
                cTmp tmp = tmpRepo.GetOne(rtId, CESEnum_KeyName.esById, false, false);
                if (tmp != null)
                {
                    forbiddenSearch = tmp.Prop.ForbiddenSearch;
                }
            }
            // data holds only the current page, while total is TotalRecordCount across all pages,
            // so the client can compute the page count.
            return Api(new
            {
                data = rtnList,
                canBatchDealWi = task.CanBatchDealWi,
                title = title,
                canUntreadWi = canUntreadWi,
                total = list.TotalRecordCount,
                forbiddenSearch = forbiddenSearch
            });
        }

        #endregion 待办的工作

        #region 已完成的工作

        /// <summary>
        /// 已完成的工作汇总
        /// </summary>
        /// <param name="filter"></param>
        /// <returns></returns>
        public ActionResult DoneSummary(string filter = "")
        {
            ESDoneNums list = new ESDoneNums(st);
            list.GetAll(st.loginInfo.userId, filter);
            List<object> rtnResults = new List<object>();

            foreach (int taskId in list.Keys)
            {
                // An empty IconProp string yields icon "" and iconProp null, as in the other
                // summaries.
                IconProp iconProp = !string.IsNullOrWhiteSpace(list[taskId].IconProp) ? ConvertHelper.ToJsonObj<IconProp>(list[taskId].IconProp
                ) : null;
                rtnResults.Add(new
                {
                    ComBy = list[taskId].ComBy,
                    RtId = list[taskId].RtId,
                    RtName = list[taskId].RtName,
                    TaskId = list[taskId].TaskId,
                    TaskName = list[taskId].TaskName,
                    Num = list[taskId].Num,
                    icon = iconProp != null ? iconProp.icon : "",
                    iconProp = iconProp != null ? iconProp.iconProp : null
                });
            }
            // Each entry carries ComBy and Num, but no ReadCount.
            return Api(rtnResults);
        }

        /// <summary>
        /// 已办工作列表
        /// </summary>
        /// <param name="taskId"></param>
        /// <param name="title"></param>
        /// <param name="rtId"></param>
        /// <param name="filter"></param>
        /// <param name="pageId"></param>
        /// <returns></returns>
        public ActionResult DoneList(int taskId, string title = "", string rtId = "", string filter = "", int pageId = 0)
        {
            // The title argument is replaced by "<RtName>-<TaskName>" when the task is found;
            // otherwise the caller's title is returned as given.
            WfTaskRepository taskRepo = new WfTaskRepository(st);
            WfTask task = taskRepo.GetOne(taskId);
            if (task != null)
            {
                title = task.RtName + '-' + task.TaskName;
            }
            else
            {
                // Reports the task repository's error when no task matches taskId.
                EchoError(taskRepo.ErrNumber, taskRepo.ErrDescription);
            }

            MbDoneList list = new MbDoneList(st);
            if (!list.GetPage(taskId, st.loginInfo.userId, pageId, filter, rtId))
            {
                // Reports the list's error when the page could not be loaded.
                EchoError(list.ErrNumber, list.ErrDescription);
            }

            List<object> rtnList = new List<object>();
            for (int i = 0; i < list.RecordNum; i++)
            {
                // op=0 marks an item opened from the completed list. Unlike the to-do list, no
                // canUntreadWi parameter is added.
                string url = "rtId=" + list.GetFldText("RtId", i) + "&rcId=" + list.GetFldText("RcId", i) + "&op=0" + "&wiId=" + list.GetFldText("WiId", i)
                    + "&canWatchWfProc=" + list.GetFldText("CanWatchWfProc", i);
                int lockState = list.GetFldValue<int>("_lockState", i);
                int lockDeleteState = list.GetFldValue<int>("_lockDeleteState", i);
                bool canCloseOrAssign = (lockState == (int)Enum_lockState.AllowAll || lockState == (int)Enum_lockState.AllowNoReturn || lockState == (int)Enum_lockState.AllowOnlyTo) &&
                       (lockDeleteState == (int)Enum_lockDeleteState.AllowAll || lockDeleteState == (int)Enum_lockDeleteState.AllowOnlyPrevious);

                bool canWatchWfProc = list.GetFldValue<int>("CanWatchWfProc", i) == 1;
                // For completed items, withdrawing depends only on the locks, with no IsFirst or
                // CanReturn check.
                bool withdrawable = canCloseOrAssign;
                bool deletable = list.GetFldValue<int>("_del", i) == 1 && (list.GetFldValue<int>("IsFirst", i) == (int)Enum_IsFirst.ENDED || list.GetFldValue<int>("_todoUserCanDel", i) == 1) ? canCloseOrAssign : false;
                // Retracting is offered only to process admins, and then only when both locks
                // allow it.
                bool retractable =   st.loginInfo.isProcessAdmin ?  canCloseOrAssign : false;
                // For process admins, withdrawing to the first step is offered when _procState is
                // 0; other users always get false.
                bool withdrawableFirst = st.loginInfo.isProcessAdmin ? (list.GetFldValue<int>("_procState", i) == 0) : false;

                rtnList.Add(new
                {
                    url = url,
                    wiInfo = new
                    {
                        canWatchWfProc = canWatchWfProc,
                        withdrawable = withdrawable,
                        deletable = deletable,
                        retractable = retractable,
                        withdrawFirstable = withdrawableFirst
                    },
                    rcId = list.GetFldText("RcId", i),
                    wiId = list.GetFldText("WiId", i),
                    desc = list.GetFldText("WiDesc", i),
                    procState = list.GetFldText("State1", i)
                }); 
            }
            bool forbiddenSearch = false;
            if (!string.IsNullOrEmpty(rtId))
            {
                cTmpRepo tmpRepo = new cTmpRepo();
                tmpRepo.Connect(st, "", "");
                cTmp tmp = tmpRepo.GetOne(rtId, CESEnum_KeyName.esById, false, false);
                if (tmp != null)
                {
                    forbiddenSearch = tmp.Prop.ForbiddenSearch;
                }
            }
            // total is the full count across pages, while data holds only this page's rows.
            return Api(new
            {
                data = rtnList,
                canBatchDealWi = task.CanBatchDealWi,
                title = title,
                total = list.TotalRecordCount,
                forbiddenSearch = forbiddenSearch
            });
        }

        /// <summary>
        ///处理工作
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="taskId"></param>
        /// <param name="wiIds"></param>
        /// <returns></returns>
        public ApiResult DoWis(string rtId, int taskId, string wiIds, string rcIds, int isBack = 0)
        {
            // The dealer must be bound to the session state and connection before GetData loads
            // the selected items, their tables and dropdown sources.
            WiDealer dealer = new WiDealer();
            dealer.Bind(st, thisConn);
            dealer.GetData(rtId, taskId, wiIds, rcIds, isBack);
            List<object> rtnFlds = new List<object>();

            MbScenarioRepository msrepo = new MbScenarioRepository(st);
            // The scenario is looked up with the task id the dealer resolved in GetData, not with
            // the taskId argument itself.
            MbScenario ms = msrepo.GetOne(rtId, Enum_ScenarioType.WorkFlow, dealer.TaskId);

            ESRtTableRepo rtRepo = new ESRtTableRepo();
            rtRepo.Connect(st, "", "");
            // Loads every table of the template together with its field definitions; these supply
            // types and standard settings missing from the dealer's tables.
            ESRtTables allRtTables = rtRepo.GetAll(rtId, true, false, false, false);

            foreach (var rtTable in dealer.Tables.Values)
            {
                // Matches the dealer's table to the template table with the same id.
                ESRtTable srcTable = allRtTables.FirstOrDefault(o => o.Id == rtTable.RttId);

                foreach (var rtFld in rtTable.Flds())
                {
                    // The dropdown list stays empty unless the field's input source is a dropdown
                    // and the dealer loaded options under that source name.
                    ArrayList dropdownArr = new ArrayList();
                    if (!string.IsNullOrEmpty(rtFld.UiProp.InputDsName) && rtFld.UiProp.InputDsType == CESEnum_InputDsType.dropdown)
                    {
                        if (dealer.Dropdowns.ContainsKey(rtFld.UiProp.InputDsName))
                        {
                            dropdownArr = dealer.Dropdowns[rtFld.UiProp.InputDsName];
                        }
                    }

                    string inputStyle = "";
                    // Only row 0 of each table is read, so each field gets its first-row value.
                    string value = rtTable.FldValue(rtFld.RtfId, 0);
                    // Fields with no matching template field are skipped entirely and never reach
                    // the client.
                    ESRtField rtField = srcTable.Fields.FirstOrDefault(o => o.Id == rtFld.RtfId);
                    if (rtField != null)
                    {
                        // Copies the special base type from the template field onto the dealer's
                        // field, because the style and date handling below depend on it.
                        rtFld.SpecialBaseType = rtField.SpecialBaseType;

                        // With no scenario ranges, the input style is derived from the field's
                        // types. Otherwise every range is scanned, the last range holding this
                        // field decides the style, and the style stays "" when none holds it.
                        if (ms.RangeList.Count == 0)
                        {
                            inputStyle = Util.GetItemSty(rtFld.SpecialBaseType, (int)rtFld.BaseType, (CESEnum_StdType)rtFld.StdType, rtFld.StdId, rtField.StdMia);
                        }
                        else
                        {
                            foreach (MbRange range in ms.RangeList)
                            {
                                MbRangeItem rangeItem = range.Items.FirstOrDefault(o => o.RtfId == rtFld.RtfId);
                                if (rangeItem != null)
                                {
                                    inputStyle = rangeItem.InputStyle;
                                }
                            }
                        }
                        // Date or time values are parsed with the current culture and reduced to
                        // yyyy-MM-dd with the ymd style, so any time part is dropped. A value that
                        // does not parse throws here.
                        if (rtFld.SpecialBaseType == CESEnum_SpecialBaseType.dateortime && !string.IsNullOrWhiteSpace(value))
                        {
                            //前端待办处理javascript无法解析DateTimeExtend,
                            DateTime dt = DateTime.Parse(value);
                            value = dt.ToString("yyyy-MM-dd");
                            inputStyle = "ymd";
                        }

                        // value is sent empty and the field's current value travels in newStart
                        // and newEnd. ft has the form "<RttId>.<RtfId>", the same shape DealWis
                        // expects after its leading F.
                        rtnFlds.Add(new
                        {
                            baseType = rtFld.BaseType,
                            id = 0,
                            idn = false,
                            value = "",
                            dec = 5d,
                            hide = false,
                            readOnly = false,
                            ft = rtTable.RttId + "." + rtFld.RtfId,
                            fn = rtFld.FldAlias,
                            kind = 0,
                            dropdown = dropdownArr,
                            sin = rtFld.StdId != 0 ? rtFld.StdId : ConvertHelper.ToInt32(Util.GetInputDsName(rtFld)),
                            stp = rtFld.StdType,
                            style = inputStyle,
                            defaultvalue = 0,
                            newStart = value,
                            newEnd = value,
                            lock_flag = false,
                            locked = rtFld.UiProp.Locked,
                            canNull = rtFld.Required ? 1 : 0,
                            isDecimal = rtFld.UiProp.Dvt != 0 && rtFld.UiProp.Dvt != 3,
                            requiredPrompt = rtFld.RequiredPrompt,
                            ignoreChar = !string.IsNullOrWhiteSpace(rtFld.IgnoreChar) ? rtFld.IgnoreChar : "",
                            fpb = rtFld.UiProp.Fpb ? 1 : 0,
                            selList = new object(),
                            allUserList = "",
                            msList = rtFld.MultiSelList ? 1 : 0
                        });
                    }

                }
            }

            // resetLang is the thread's UI culture name in lower case, e.g. "zh-CN" becomes
            // "zh-cn".
            return Api(new
            {
                dealer = dealer,
                flds = rtnFlds,
                headcontent = new
                {
                    resetLang = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower()
                }
            });
        }

        /// <summary>
        /// The item ids and the options are read from Request, so they may come from the query
        /// string or the form.
        /// </summary>
        [HttpPost]
        public ApiResult DealWis()
        {
            string rtId = Request["rtId"];
            string wiIds = Request["wiIds"];
            string rcIds = Request["rcIds"];
            // ConvertHelper.ToInt32 converts taskId and isBack; only isBack equal to 1 later
            // counts as a return.
            int taskId = ConvertHelper.ToInt32(Request["taskId"]);
            int isBack = ConvertHelper.ToInt32(Request["isBack"]);

            // Field values are packed into an XML fragment: one Data element per posted key that
            // starts with F. Example: key "F12.34" with value "abc" becomes <Data Id="34"
            // v="abc"/>, and the table part 12 is dropped.
            XmlDocument doc = new XmlDocument();
            XmlElement docElm = doc.CreateElement("Datas");
            foreach (string k in Request.Form.Keys)
            {
                if (k.Substring(0, 1) == "F")
                {
                    // Strips the leading F, then keeps only the part after the first dot as the
                    // field id.
                    string key = k.Substring(1);
                    XmlElement e = doc.CreateElement("Data");
                    e.SetAttribute("Id", key.Split('.')[1]);
                    e.SetAttribute("v", Request.Form[k]);
                    docElm.AppendChild(e);
                }
            }
            // The XML text is taken from the element alone; the element is never appended to the
            // document, which OuterXml does not need.
            string values = docElm.OuterXml;
            WiDealer dealer = new WiDealer();
            dealer.Bind(st, thisConn);

            // All selected items are submitted in one call with the same value set. isBack == 1
            // turns the numeric flag into the boolean the dealer takes.
            if (!dealer.BatchSubmit(wiIds, values, rtId, rcIds, isBack == 1))
            {

                return Api(-1, dealer.ErrInfo.ErrDescription);

            }


            // Returns the task id so the client knows which to-do list to reload.
            return Api(taskId);
        }

        /// <summary>
        ///撤回工作
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="taskId"></param>
        /// <param name="wiIds"></param>
        /// <returns></returns>
        public ApiResult BackWis(int taskId, string rtId, string wiIds, string rcIds)
        {
            // The dealer is bound to the session and connection before BatchSubmit.
            WiDealer dealer = new WiDealer();
            dealer.Bind(st, thisConn);

            // Withdrawal reuses BatchSubmit with no field values and the return flag fixed to
            // true.
            if (!dealer.BatchSubmit(wiIds, "", rtId, rcIds, true))
            {
                return Api(-1, dealer.ErrInfo.ErrDescription);
            }

            // Echoes taskId and rtId back so the client can return to the list it came from.
            return Api(new { taskId = taskId, rtId = rtId });
        }
        /// <summary>
        /// 已完成的工作--撤回动作(只有管理员有此权限)
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public ApiResult BackWorkItem()
        {
            try
            {
                // kk names the form instance held for this client. _GetCurrentFm finds it, and the
                // posted values are copied onto it before BackWorkItem runs, which needs them
                // already in place.
                string key = Request["kk"];
                MbForm mbForm = MbFormHelper._GetCurrentFm(key, HttpContext, Session, true);
                MbFormHelper._SetFldValueWithFormValue(Request.Form, mbForm, 0, -1, 0);

                // On failure the form's ErrInfo text is returned as the message.
                if (!mbForm.BackWorkItem(Session))
                {
                    return Api(-1, mbForm.ErrInfo.ToString());
                }
                return Api();
            }
            catch (Exception ex)
            {
                // Exceptions come back with the full ToString text, including the stack trace.
                return Api(-1, ex.ToString());
            }
        }
        #endregion 已完成的工作

        #region 办理工作
        /// <summary>
        /// 取得工作办理页面参数
        /// </summary>
        /// <param name="wiId"></param>
        /// <returns></returns>
        public ApiResult DoWi(string wiId, int source = 0)
        {
            // Loads a single to-do row for wiId; every value below is read from row 0.
            MbTodoList list = new MbTodoList(st);
            if (!list.GetOne(wiId))
            {
                return Api(-1, list.ErrInfo.ErrDescription);
            }

            string rtId = list.GetFldText("RtId", 0);
            string rcId = list.GetFldText("RcId", 0);
            // CanUntreadWi is always 1 in this response, whatever the row says.
            int canUntreadWi = 1;
            string wiId2 = list.GetFldText("WiId", 0);
            int isFirst = list.GetFldValue<int>("IsFirst", 0) == (int)Enum_IsFirst.ENDED || list.GetFldValue<int>("CanReturn", 0) == 0 ? 0 : 1;
            return Api(new { RtId = rtId, RcId = rcId, CanUntreadWi = canUntreadWi, WiId = wiId2, IsFirst = isFirst, source = source });


        }
        #endregion 办理工作
        #endregion

        /// <summary>
        /// 工作流程图
        /// </summary>
        /// <param name="wiId">工作id</param>
        /// <param name="rtId">表单id</param>
        /// <returns></returns>
        public ActionResult WiProc(string wiId, string rtId)
        {
            ESWfSchedule esWf = new ESWfSchedule(st);
            bool hasSetCall = false;
            // GetList returns the process nodes for the item and also sets hasSetCall through the
            // ref argument.
            List<WfNode> wfNodeList = esWf.GetList(wiId, ref hasSetCall);
            int f = 0;

            // f stays 0 when there are no nodes. Otherwise the case of the first node is loaded,
            // and f becomes 1 when that case is locked.
            if (wfNodeList.Count() > 0)
            {
                string rcId = wfNodeList[0].RcId;

                cRepCaseRepo rcRepo = new cRepCaseRepo();
                rcRepo.Connect(thisConn.m_stateForEsCore3, "", "");
                // Only the first node's RcId is checked; all nodes of one item are taken to share
                // it.
                cRepCase rc = rcRepo.GetOne(rcId);
                f = rc.Locked ? 1 : 0;
            }

           
            // asAdmin is 1 for system admins and process admins, and 0 otherwise.
            return Api(new { 
                nodes = wfNodeList, 
                asAdmin = st.loginInfo.isAdmin || st.loginInfo.isProcessAdmin ? 1 : 0, 
                loginUserId = st.loginInfo.userId, 
                rtId = rtId, 
                f = f,
                hasSetCall = hasSetCall //是否触发过表单事件或者目标表单时表单更新类型动作,目标表单新建时记录也做为已触发过的情况
            });
        }

        /// <summary>
        /// Picks the confirmation text before a withdraw or redo. R277 is used when later steps
        /// have already been handled; otherwise flag 0 gives the withdraw prompt R79 and any other
        /// flag the redo prompt R80.
        /// </summary>
        public ApiResult NextStepsHasCom(string wiId, int flag)
        {
            Dictionary<string, object> result = new Dictionary<string, object>();
            try
            {
                result.Add("err", 0);
                string msg = "";
                cESM esm = new cESM();
                // Unlike CheckIn, this connection passes the local database key as the third
                // argument.
                esm.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey);
                if (esm.NextStepsHasCom(wiId))
                {
                    // Util.GetString looks the resource up by key, and the literal is the fallback
                    // text.
                    msg = Util.GetString(mRm, "R277", "后续步骤已被办理，是否要全部撤回？如果全部撤回，后续步骤填写的数据会被清除。");
                }
                else
                {
                    if (flag == 0)
                    {
                        msg = Util.GetString(mRm, "R79", "确定要撤回吗? ");
                    }
                    else
                    {
                        msg = Util.GetString(mRm, "R80", "确定要重做吗? ");
                    }
                }
                return Api(msg);
                
            }
            catch (Exception ex)
            {
                result = new Dictionary<string, object>();

                // Failures return the message plus the stack trace joined by a line break.
                return Api(-1, ex.Message + "\r\n" + ex.StackTrace);
            }

           
        }

        #region 基本配置
        /// <summary>
        /// 进入系统主页
        /// </summary>
        /// <returns></returns>
        [AllowAnonymous]
        public ActionResult Index(string agentId = "", string uid = "", string fromMenuId = "",
            CESEnum_FromOtherApp from = CESEnum_FromOtherApp.ESApp, string openId = "")
        {
            // _CheckSessionVallid fills estoken through the ref argument when the session is still
            // valid.
            string estoken = "";
            if (_CheckSessionVallid(ref estoken, agentId.ToString()))
            {
                string url = "~/iesweb/m.html#/desk";


                // The URL has no '?' yet, so "?estoken=…" is appended after the #/desk fragment.
                // The token therefore reaches the client-side router rather than the server.
                url += ((url.Contains("?") ? "&" : "?") + "estoken=" + estoken);
                return Redirect(url);
            }
            // Without a valid session, the login redirect is built with an empty db and appServer.
            return Login(agentId, uid, fromMenuId, "", "", from, openId);


        }




        /// <summary>
        /// 登录页面
        /// </summary>
        /// <param name="agentId"></param>
        /// <param name="fromMenuId"></param>
        /// <param name="db"></param>
        /// <param name="appServer"></param>
        /// <returns></returns>
        public ActionResult Login(string agentId = "", string uid = "", string fromMenuId = "", string db = "", string appServer = "",
            CESEnum_FromOtherApp fromOtherApp = CESEnum_FromOtherApp.ESApp, string openId = "", bool reLogin = false)
        {
            CESError err = new CESError();
            ESServerInfo mServerInfo = StateManager.ServerInfo;
           
            // An empty Host in the server info means setup has not been done, and the user is sent
            // to the error page.
            if (mServerInfo.Host == "")
            {
                return Redirect("~/iesweb/error.html?msg=需要系统管理员先做初始设置，然后您才能在手机上操作。");
            }
            long numAgentId = 0;
            string strAgentId = "";
            try
            {
                // Numeric agent ids are parsed as long for the Wx and Ding lookups. Any other
                // text, including an empty string, ends up in strAgentId for the Fs lookup.
                numAgentId = long.Parse(agentId);
            }
            catch
            {
                strAgentId = agentId;
            }
            // A plain ESApp login with no agentId uses the given db, or the server default when db
            // is empty.
            if ((int)fromOtherApp == (int)CESEnum_FromOtherApp.ESApp && agentId == "")
            {
                if (string.IsNullOrEmpty(db))
                {
                    db = mServerInfo.Db;
                }
            }
            else if (fromOtherApp == CESEnum_FromOtherApp.Wx)//企业微信
            {
                // Wx apps are keyed by int, so the agent id is converted again here; an unknown id
                // goes to the error page.
                if (!StateManager.AllWxApps.ContainsKey(ConvertHelper.ToInt32(agentId)))
                {
                    return Redirect("~/iesweb/error.html?msg=未登记微信企业号应用，无法继续操作");
                }
                db =  StateManager.AllWxApps[ConvertHelper.ToInt32(agentId)].Db;
            }
            else if (fromOtherApp == CESEnum_FromOtherApp.Ding && st.loginInfo.feature >= (int)Enum_AuthFeature.APPSwitch)
            {
                if (!StateManager.AllDingApps.ContainsKey(numAgentId))
                {
                    return Redirect("~/iesweb/error.html?msg=未登记钉钉应用，无法继续操作");
                }
                db =  StateManager.AllDingApps[numAgentId].Db;
            }
            else if (fromOtherApp == CESEnum_FromOtherApp.Fs && st.loginInfo.feature >= (int)Enum_AuthFeature.FSThirdPartyApp)
            {
                if (!StateManager.AllFsApps.ContainsKey(strAgentId))
                {
                    return Redirect("~/iesweb/error.html?msg=未登记飞书应用，无法继续操作");
                }
                db = StateManager.AllFsApps[strAgentId].Db;
            }
            else if (string.IsNullOrEmpty(db))
            {
                // Any other case keeps the caller's db, or falls back to the server default when
                // it is empty.
                db = mServerInfo.Db;
            }

            // Each source id is passed only for its own source; the others are sent as 0 or "".
            long wxAgentId = fromOtherApp == CESEnum_FromOtherApp.Wx ? numAgentId : 0;
            long _dingAgentId = fromOtherApp == CESEnum_FromOtherApp.Ding ? numAgentId : 0;
            string _fsAppId = fromOtherApp == CESEnum_FromOtherApp.Fs ? strAgentId : "";
            string _likeAdmin = uid;
            string _fromMenuId = fromMenuId;
            string _appSvr = appServer;
            string _newsUrl = GetNewsUrl();
            List<string> _dbList = GetLoginHisAppList();
            string _miniOpenId = openId;
            // The Wx user id is forwarded only for Wx logins that are not re-logins; a re-login
            // sends it empty.
            string _wxUid = reLogin || fromOtherApp != CESEnum_FromOtherApp.Wx ? "" : uid;

            // All values are joined into the login page query string as they are, with the login
            // history list sent as JSON.
            return Redirect("~/iesweb/m/login.html?db=" + db + "&wxAgentId=" + wxAgentId + "&dingAgentId=" + _dingAgentId
                + "&uid=" + _likeAdmin + "&fromMenuId=" + _fromMenuId + "&appServer=" + _appSvr + "&newsUrl=" + _newsUrl
                + "&miniOpenId=" + _miniOpenId + "&wxUid=" + _wxUid + "&dbList=" + ConvertHelper.ToJson(_dbList) + "&fsAppId=" + _fsAppId);

        }

        /// <summary>
        /// 登录后替他人办理
        /// </summary>
        /// <param name="id">被代办人的用户Id，为0时退出代办</param>
        /// <returns></returns>
        public String AgentLogin(int id = 0)
        {

            // result stays empty unless a switch into or out of the agent role succeeds.
            String result = "";
            //验证 ，通过客户端首先是自己可以办理的(避免渠道伪造漏洞)，然后选中的人也必须是继续自己ID中的
            if (st.loginInfo.workAsAgent && id == 0)//返
            {
                // While acting for someone, loginInfo.agentId holds the real user's id, so that
                // user is loaded here to restore the identity.
                ESUserRepo agentuRepo = new ESUserRepo();
                agentuRepo.Connect(st, "", "");
                ESUser agentUser = agentuRepo.GetOne(st.loginInfo.agentId, null, true, false, true, false, null);
                if (agentUser == null)
                {
                    EchoError(agentuRepo);
                }

                ESSessionRepo sesRepo = new ESSessionRepo();
                sesRepo.Connect(st);
                // The session record is released from the on-behalf state first; the in-memory
                // login info is rewritten only after that.
                if (!sesRepo.UnBehalf(st.loginInfo.sesId))
                {
                    EchoError(sesRepo);
                }

                var state = st;

                // Clears the agent fields and restores the real user's id, names and role flags.
                state.loginInfo.agentId = 0;
                state.loginInfo.agentLogin = "";
                state.loginInfo.agentName = "";
                state.loginInfo.userId = agentUser.Id;
                state.loginInfo.userLogin = agentUser.Login;
                state.loginInfo.userName = agentUser.Name;
                state.loginInfo.workAsAgent = false;
                state.loginInfo.isAdmin = agentUser.IsAdministrator;
                state.loginInfo.isDeptAdmin = agentUser.IsDeptAdmin;
                state.loginInfo.isProcessAdmin = agentUser.IsProcAdmin;
                state.loginInfo.isAuthAdmin = agentUser.IsAuthAdmin;
                state.loginInfo.isDesigner = agentUser.IsDesigner;
                state.loginInfo.isNoticeAdmin = agentUser.IsNoticeAdmin;
                state.loginInfo.isAIUser = agentUser.IsAIUser;
                // The rewritten state is stored on the connection and saved to the session, so
                // later requests run as the real user again.
                thisConn.m_stateForEsCore3 = state;
                SaveConn2Session();

                // The message is built from resource R84263 and also written to the log under the
                // R84261/R84262 title.
                result = Util.FmtRes(mRm.GetString("R84263"), state.loginInfo.agentName, state.loginInfo.userName);
                Util.AddLog(st, mRm.GetString("R84261") + " - " + mRm.GetString("R84262"), result);


            }
            else
            {
                // The target must appear among this user's agent clients. The comparison is with
                // id as text, so id 0 with no agent role finds no match and is refused.
                List<NameValueParam<string, string>> userList = GetAgentClients();
                if (userList.Exists(t => t.Value == id.ToString()))
                {

                    ESUserRepo userRepo = new ESUserRepo();
                    userRepo.Connect(st, "", "");
                    ESUser user = userRepo.GetOne(id, null, false, false, false, false, null);
                    if (user == null)
                    {
                        EchoError(userRepo);
                    }
                    ESSessionRepo sessionRepo = new ESSessionRepo();
                    sessionRepo.Connect(st);
                    // OnBehalf marks the session as acting for id before the in-memory state is
                    // switched.
                    if (!sessionRepo.OnBehalf(st.loginInfo.sesId, id))
                    {
                        EchoError(sessionRepo);
                    }


                    var state = st;

                    // The current user becomes the agent, and the target's id, names and role
                    // flags replace the user fields.
                    state.loginInfo.agentId = st.loginInfo.userId;
                    state.loginInfo.agentLogin = st.loginInfo.userLogin;
                    state.loginInfo.agentName = st.loginInfo.userName;
                    state.loginInfo.userId = user.Id;
                    state.loginInfo.userLogin = user.Login;
                    state.loginInfo.userName = user.Name;
                    state.loginInfo.workAsAgent = true;
                    state.loginInfo.isAdmin = user.IsAdministrator;
                    state.loginInfo.isDeptAdmin = user.IsDeptAdmin;
                    state.loginInfo.isProcessAdmin = user.IsProcAdmin;
                    state.loginInfo.isAuthAdmin = user.IsAuthAdmin;
                    state.loginInfo.isDesigner = user.IsDesigner;
                    state.loginInfo.isAIUser = user.IsAIUser;
                    thisConn.m_stateForEsCore3 = state;
                    // Saving to the session makes the switch last for later requests.
                    SaveConn2Session();

                    result = Util.FmtRes(mRm.GetString("R84263"), state.loginInfo.agentName, state.loginInfo.userName);
                    Util.AddLog(st, mRm.GetString("R84261") + " - " + mRm.GetString("R84262"), result);
                }
                else
                {
                    // Requests for a user outside the client list end here with "no auth.".
                    EchoError(-1, "no auth.");
                }

            }
            return result;
        }

        /// <summary>
        /// Parses the client list for the base UserId. The string is comma-separated entries of the
        /// form value|name|flag, and only entries ending in "|0" are kept. Example:
        /// "15|ops|0,16|hr|1" yields one item with Value "15" and Name "ops".
        /// </summary>
        private List<NameValueParam<string, string>> GetAgentClients()
        {
            List<NameValueParam<string, string>> userList;
            ESAgentSetRepo repo = new ESAgentSetRepo();
            repo.Connect(st, "", "");
            string clients = "";

            repo.GetClients(UserId, ref clients);
            userList = clients.Split(new
                    char[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Where(t => t.EndsWith("|0")).
                    Select(t => new NameValueParam<string, string> { Value = t.Split('|')[0], Name = t.Split('|')[1] }).ToList();

            return userList;
        }

        /// <summary>
        /// 可代为办理的人员列表
        /// </summary>
        /// <returns></returns>
        public ActionResult GetAgentList()
        {
            // Each entry gets its position (0, 1, 2, …) as id. loginName carries Value, the same
            // string AgentLogin compares with its id argument.
            List<NameValueParam<string, string>> userList = new List<NameValueParam<string, string>>();
            List<object> rtnResult = new List<object>();
            int i = 0;

            userList = GetAgentClients();
            foreach (NameValueParam<string, string> user in userList)
            {
                rtnResult.Add(new
                {
                    id = i,
                    alias = user.Name, //待办人员的别名
                    loginName = user.Value
                });
                i++;

            }
            return Api(rtnResult);
        }

        /// <summary>
        /// 是否代办理状态
        /// </summary>
        /// <returns></returns>
        public ActionResult GetAgentState()
        {
            // Reports whether the session is acting for another user and the agent name stored by
            // AgentLogin.
            return Api(new
            {
                workAsAgent = st.loginInfo.workAsAgent,
                agentName = st.loginInfo.agentName,
            });
        }

        /// <summary>
        /// 重新登录，同登录一样，支持跳转app服务器，支持处理新机构传过来的参数agentId,URL中的agentId为客户端用户ID，原生微信传过来的是企业微信应用Id
        /// </summary>
        /// <returns></returns>
        public ActionResult ReLogin(string appServer)
        {
            // The session cookie is read first because it is removed before the redirect.
            string session = WebUtility.GetSessionCookie(this);

            string agentId = ""; //内层注意区分agentId
            CESEnum_FromOtherApp fromOtherApp = CESEnum_FromOtherApp.ESApp;

            // The source is taken from the client info in a fixed order: Wx, then Ding, then Fs.
            // The first non-empty id wins, and ESApp is used when all are empty.
            if (st.clientInfo.wxAgentId != 0)
            {
                fromOtherApp = CESEnum_FromOtherApp.Wx;
                agentId = st.clientInfo.wxAgentId.ToString();
            }
            else if (st.clientInfo.dingAgentId != 0)
            {
                fromOtherApp = CESEnum_FromOtherApp.Ding;
                agentId = st.clientInfo.dingAgentId.ToString();
            }
            else if (st.clientInfo.fsAppId != "")
            {
                fromOtherApp = CESEnum_FromOtherApp.Fs;
                agentId = st.clientInfo.fsAppId;
            }

            WebUtility.RemoveSessionCookie(this, session);
            string _appSvr = appServer;
            if (string.IsNullOrEmpty(_appSvr))
            {
                // Without an explicit appServer, the one recorded for the client is reused.
                _appSvr = st.clientInfo.appServer; //考虑客户端连接外网服务器而WEB在内网的情况
            }

            // Goes through Login with the current login name as uid and the current db, so the
            // login page is prefilled.
            return Login(agentId, st.loginInfo.userLogin, "", st.db, _appSvr, fromOtherApp);
        }

        /// <summary>
        /// Returns the databases from the db cookie, plus one closing entry with the localized
        /// clear-history text. Example: cookie "a,b" gives ["a", "b", "&lt;clear text&gt;"]; an
        /// empty cookie gives an empty list.
        /// </summary>
        List<string> GetLoginHisAppList()
        {
            List<string> _dbList = new List<string> { };
            string dbCk = WebUtility.GetDbCookie(this);
            if (!string.IsNullOrEmpty(dbCk))
            {
                foreach (string d in dbCk.Split(','))
                {
                    _dbList.Add(d);
                }
                _dbList.Add(Util.GetString(mRm, "R252", "<点此清空记录>"));
            }
            return _dbList;
        }


        /// <summary>
        /// 取得登录页的图文地址
        /// </summary>
        private string GetNewsUrl()
        {
            // A newsUrl cookie short-cuts the whole lookup; the system settings are read only when
            // the cookie is absent.
            string newsUrl = "";
            string n = Request.GetCookie("newsUrl");
            if (!string.IsNullOrEmpty(n))
            {
                newsUrl = n;
            }
            else
            {
                newsUrl = cstNewsUrl;
                ESServerInfo mServerInfo = StateManager.ServerInfo;

                // The settings are read through a pre-login connection to ESSystem, since this
                // runs before the user is known.
                CESTypeConnState stateBeforeLogin = GetConnBeforeLogin("", 0, "ESSystem");
                ESSysSettingRepo sysSetRepo = new ESSysSettingRepo();
                sysSetRepo.Connect(stateBeforeLogin, "", "");
                cESSysSetting opt = sysSetRepo.GetOption(false);
                // When the settings cannot be read, the error is logged and the default is
                // returned without setting the cookie, so the next call tries again.
                if (opt == null)
                {
                    StateManager.log.log(string.Format("获取自定义窗口设置出错了：\r\n {0}", sysSetRepo.ErrDescription));
                    return cstNewsUrl;
                }
                // A configured login image suppresses the news page, and an empty string is
                // returned. Without an image, a configured news URL is used, or the default when
                // none is set.
                if (string.IsNullOrEmpty(opt.LoginImage))
                {
                    if (!string.IsNullOrEmpty(opt.LoginNewsUrl))
                    {
                        newsUrl = opt.LoginNewsUrl;
                        if (!newsUrl.ToLower().StartsWith("http://") && !newsUrl.ToLower().StartsWith("https://"))
                        {
                            newsUrl = "http://" + newsUrl;
                        }
                    }
                }
                else
                {
                    newsUrl = "";
                }
                // The chosen value, even an empty one, is cached in the newsUrl cookie so later
                // calls skip the settings lookup.
                WebUtility.SetCookie(this, "newsUrl", newsUrl, 1);
            }



            return newsUrl;
        }

        /// <summary>
        /// Only icons whose path contains a chart directory between separators are rewritten to a
        /// relative path; f.Icon is changed in place.
        /// </summary>
        private void RefreshIcon(MbFuncInfo f)
        {
            if (!string.IsNullOrWhiteSpace(f.Icon) && f.Icon.Contains(Path.DirectorySeparatorChar + "chart" + Path.DirectorySeparatorChar))
            {
                f.Icon = Util.MakeRelative(f.Icon);
            }
        }


        #endregion

        /// <summary>
        /// 移动端桌面
        /// </summary>
        /// <returns></returns>
        public ApiResult GetDesk()
        {
            // Loads every function entry, and permissions decide below which ones reach the desk.
            MbFuncInfoRepository repo = new MbFuncInfoRepository();
            repo.Connect(st, "", "");


            List<MbFuncInfo> funcList = repo.GetList(false, "");

            if (repo.ErrNumber != 0)
            {
                EchoError(repo);
            }
            EsWeb.Models.MenuItem allMenu = new EsWeb.Models.MenuItem();
            cMenuRepo menurepo = new cMenuRepo();
            menurepo.Connect(st, "", "");
            // The menu tree visible to this user and their replacer, used as the permission gate
            // for function entries.
            cMenus lstMmenu = menurepo.GetAll(UserId, thisConn.replacerId, false, 0, "", true);
            if (menurepo.ErrNumber != 0)
            {
                EchoError(menurepo);
            }


            cTmpRepo tmpRepo = new cTmpRepo();
            tmpRepo.Connect(st, "", "");
            // dictIfMakeWeb holds the template ids enabled for web use, and acls the user's
            // read/write rights per template.
            HashSet<string> dictIfMakeWeb = tmpRepo.GetIfMakeWeb("");
            List<TmpWriteReadAcl> acls = tmpRepo.GetAllCanWriteOrRead(UserId, "");

            List<MbFuncInfo> permissionList = new List<MbFuncInfo>();
            // A menu item is kept when it is a plain menu or its id is a web-enabled template.
            List<CESType_ESMenuItem> permissionMenuList = lstMmenu
                .Where(o => o.ObjType == (int)Enum_ObjType.Menu || dictIfMakeWeb.Contains(o.Id)).ToList();
            foreach (CESType_ESMenuItem bo in permissionMenuList)
            {

                // Uses the first enabled function linked to this menu id; menu items without one
                // add nothing.
                MbFuncInfo func = funcList.FirstOrDefault(o => o.LinkId == bo.Id && o.Enable);
                if (func != null)
                {
                    SubItem item = new SubItem();
                    // Path and ClassName come from the menu. Path's first segment later decides
                    // the default group.
                    func.Path = bo.MenuPath;
                    func.ClassName = bo.Menu;

                    //类型为0表单类型，表示是否有填报权限，类型为1时可能是表单查询或者其他
                    if (func.LinkType == 0)
                    {
                        // Template-type functions (LinkType 0) need an ACL row. Without one they
                        // are left out, and with C equal to NO direct fill is switched off.
                        TmpWriteReadAcl acl = acls.FirstOrDefault(o => o.RtId == func.LinkId);
                        if (acl != null)
                        {
                            if (func.DirectFill && acl.C == (int)CESEnum_QivPermission.NO)
                            {
                                func.DirectFill = false;
                            }
                            permissionList.Add(func);
                        }
                    }
                    else
                    {
                        // Other link types are added without an ACL check.
                        permissionList.Add(func);
                    }

                }

            }

            MbUserSetRepository userSetRepo = new MbUserSetRepository();
            userSetRepo.Connect(st, "", "");
            // userSet is null when the user has never saved a custom desk layout.
            MbUserSet userSet = userSetRepo.GetOne(st.loginInfo.userId);
            if (userSetRepo.ErrNumber != 0)
            {
                EchoError(userSetRepo);
            }

            ESTmpClassRepo tRepo = new ESTmpClassRepo();
            tRepo.Connect(st, "", "");
            ESTmpClasss tList = tRepo.GetAll(0);
            if (tRepo.ErrNumber != 0)
            {
                EchoError(tRepo);
            }

            List<Blk> tmpTypes = new List<Blk>();
            // Only top-level template classes (SuperId 0) become default groups.
            List<ESTmpClass> firstLvl = tList.Where(o => o.SuperId == 0).ToList();

            // Records which functions the custom layout already placed, as "LinkType_LinkId" keys
            // such as "0_R12", so the default grouping does not add them twice.
            HashSet<string> idHSet = new HashSet<string>();
            //自定义的桌面菜单
            if (userSet != null && !string.IsNullOrWhiteSpace(userSet.DeskSet)) //无此记录时读出来的是null
            {
                // The saved layout is a JSON list of blocks. Each block keeps only sub-items that
                // match a permitted function by rtId or qryId, refreshed from that function.
                List<Blk> jsonBlk = ConvertHelper.ToJsonObj<List<Blk>>(userSet.DeskSet);
                if (jsonBlk != null && jsonBlk.Count > 0)
                {
                    foreach (Blk blk in jsonBlk)
                    {
                        List<SubItem> sub = new List<SubItem>();
                        if (blk.sub != null)
                        {
                            foreach (SubItem item in blk.sub.Where(o => o != null))//没办理权限的自设置菜单移除
                            {
                                MbFuncInfo func = permissionList.FirstOrDefault(o => o.LinkId == item.rtId || o.LinkId == item.qryId);
                                if (item != null && func != null)
                                {
                                    idHSet.Add(func.LinkType + "_" + func.LinkId);
                                    SubItem subItem = item;
                                    MbFuncInfoToSubItem(ref subItem, func);
                                    sub.Add(subItem);
                                }
                            }
                        }

                        // Every saved block is kept even when all its items were removed, and its
                        // sub list is never null afterwards.
                        blk.sub = sub;
                        tmpTypes.Add(blk);
                    }
                }
            }
            //菜单中文件默认形式展示
            foreach (var c in firstLvl)
            {
                // Matches a top-level class to an existing block whose id equals the class name.
                Blk list = tmpTypes.FirstOrDefault(o => o.id == c.ClassName);
                List<SubItem> funcSubList = new List<SubItem>();
                foreach (MbFuncInfo func in permissionList.Where(o => !string.IsNullOrWhiteSpace(o.Path))) //防止菜单为空的错误数据
                {
                    // A function belongs to a class when the first segment of its trimmed path
                    // equals the class name. Example: ",Sales,Orders," becomes "Sales,Orders",
                    // whose first segment is "Sales".
                    if (func.Path.Trim(',').Split(',')[0] == c.ClassName && !idHSet.Contains(func.LinkType + "_" + func.LinkId))
                    {
                        SubItem item = new SubItem();
                        MbFuncInfoToSubItem(ref item, func);
                        funcSubList.Add(item);
                    }
                }

                // Missing class groups are added expanded, and existing blocks get the new items
                // appended after their saved ones.
                if (list == null)
                {
                    tmpTypes.Add(new Blk { id = c.ClassName, typ = "grp", name = c.ClassName, sub = funcSubList, expand = true });
                }
                else
                {
                    list.sub.AddRange(funcSubList);
                }
            }


            List<SubItem> favefuncItems = new List<SubItem>();
            // Functions with no path would match no class, so they are gathered into a group with
            // an empty name.
            foreach (MbFuncInfo func in permissionList.Where(o => string.IsNullOrWhiteSpace(o.Path)))//容错处理
            {
                if (!idHSet.Contains(func.LinkType + "_" + func.LinkId))
                {
                    SubItem item = new SubItem();
                    MbFuncInfoToSubItem(ref item, func);
                    favefuncItems.Add(item);
                }
            }
            if (favefuncItems.Count > 0)
            {
                // Reuses an existing block with an empty name if the saved layout has one;
                // otherwise it creates that group.
                Blk list2 = tmpTypes.FirstOrDefault(o => string.IsNullOrWhiteSpace(o.name));
                if (list2 == null)
                {
                    tmpTypes.Add(new Blk { id = "", typ = "grp", name = "", sub = favefuncItems, expand = true });
                }
                else
                {
                    list2.sub.AddRange(favefuncItems);
                }
            }

            #region 显示最近办的表单，最多显示4个，最新提交的显示最左边
            // Returns up to four recent function ids as a comma-separated string, newest first.
            string recentFuncIds = repo.GetRecentFuncIds(st.loginInfo.userId, 4);
            if (repo.ErrNumber != 0)
            {
                EchoError(repo);
            }

            int i = 0;
            string[] funcIds = recentFuncIds.Split(',');

            // Functions are ordered by their position in the recent-id list, so the newest comes
            // first. Those without an ACL row for their LinkId are dropped, and DirectFill is
            // switched off on the shared function object when C is NO.
            List<SubItem> recentFuncItems = funcList.Where(func => Pubfunc.f_itemExists(func.FuncId + "", recentFuncIds, ",")).OrderBy(e =>
             {
                 i = Array.IndexOf(funcIds, e.FuncId + "");
                 if (i != -1)
                 {
                     return i;
                 }
                 return int.MaxValue;
             }).Select(f =>
                {
                    TmpWriteReadAcl acl = acls.FirstOrDefault(o => o.RtId == f.LinkId);
                    if (acl != null)
                    {
                        SubItem item = new SubItem();
                        if (f.DirectFill && acl.C == (int)CESEnum_QivPermission.NO)
                        {
                            f.DirectFill = false;
                        }
                        MbFuncInfoToSubItem(ref item, f);
                        return item;
                    }
                    return null;
                }).Where(o => o != null).ToList();

            #endregion 我最近办的

            // desk holds the grouped blocks and recent the ordered recent items.
            return Api(new
            {
                desk = new { list = tmpTypes, name = "desk", icon = "desk" },
                recent = recentFuncItems
            });
        }

        /// <summary>
        /// item is passed by ref so a null argument can be replaced with a new instance.
        /// </summary>
        private void MbFuncInfoToSubItem(ref SubItem item, MbFuncInfo f)
        {
            if (item == null)
            {
                item = new SubItem();
            }
            // Rewrites chart icons to relative paths before the icon is copied into the item.
            RefreshIcon(f);
            IconProp iconProp = !string.IsNullOrWhiteSpace(f.IconProp) ? ConvertHelper.ToJsonObj<IconProp>(f.IconProp) : null;

            // Query links (LinkType 1) open as a function query. Otherwise direct-fill or
            // query-only templates open the form directly, and everything else opens as a web
            // page.
            item.act = f.LinkType == 1 ? (int)Enum_ModuleItemLinkType.mlitFuncQuery : (f.DirectFill || f.RtQryOnly ? (int)Enum_ModuleItemLinkType.mlitRt : (int)Enum_ModuleItemLinkType.mlitWeb);
            item.name = f.FuncName;
            item.n = ConvertHelper.ToInt32(f.OrdNum);
            // Exactly one of rtId and qryId is set, chosen by LinkType; the other is "".
            item.rtId = f.LinkType == (int)Enum_ESMenuItem.Rt ? f.LinkId : "";
            item.qryId = f.LinkType == (int)Enum_ESMenuItem.Qry ? f.LinkId : "";
            item.id = f.FuncId.ToString();
            item.icon = iconProp != null ? iconProp.icon : f.Icon;
            // Without saved icon properties, the item falls back to the raw Icon and a colour
            // setting that follows the theme.
            item.iconProp = iconProp != null ? iconProp.iconProp : new IconColorProp() { useThemeColor = true };
            item.classId = f.ClassId;
            item.rtQryOnly = f.RtQryOnly;
        }

        /// <summary>
        /// 游客版本
        /// </summary>
        /// <returns></returns>
        /// 
        [AllowAnonymous]
        public ApiResult VisitorMenu(string app = "", bool getApps = false)
        {
            // Runs before login, so all reads go through a pre-login connection for the given app.
            CESTypeConnState stateBeforeLogin =  GetConnBeforeLogin("", 0, app);


            List<string> apps = null;
            // With getApps, the list holds flat pairs: each application's Db followed by its
            // AppName.
            if (getApps)
            {
                apps = new List<string>();
                ESApplicationRepo gRepo = new ESApplicationRepo();
                gRepo.Connect(stateBeforeLogin, "ESSystem", "");
                foreach (cESApplication e in gRepo.GetAll())
                {

                    apps.Add(e.Db);
                    apps.Add(e.AppName);
                }
            }
            // Every early return below sends this result: apps, which is null unless requested,
            // and no menus.
            ApiResult api = new ApiResult { ret = 0, data = new { apps = apps } };

            if (string.IsNullOrEmpty(app))
            {
                
                return api;
            }

            MbSettingRepository msRepo = new MbSettingRepository();
            msRepo.Connect(stateBeforeLogin, "", ""); //不传localdb，设置参数与菜单均取主库中的

            ESApplicationRepo appRepo = new ESApplicationRepo();
            appRepo.Connect(msRepo.st, "ESSystem", "");

            // The app argument is tried first as the application id and then as an alias when no
            // valid app (AppId 0) comes back.
            cESApplication opt = appRepo.GetOne(app); //应用程序的ID为数据库的KeyValue

            if (appRepo.ErrNumber != 0)
            {
                EchoError(appRepo);
            }
            if (opt == null || opt.AppId == 0) //若没有有效的对象，通过Alias查找一次。
            {
                opt = appRepo.GetOne(CESEnum_KeyName.esByAlias, app);
                if (appRepo.ErrNumber != 0)
                {
                    EchoError(appRepo);
                }
            }
            // When the application's database differs from the app argument, ignoring case, the
            // settings repository is reconnected to that database.
            if (opt != null && opt.AppId != 0 && !opt.Db.Equals(app, StringComparison.CurrentCultureIgnoreCase))
            {
                //对比应用的数据库名是否有被定义的不同于配置库Db值的情况
                msRepo.Connect(msRepo.st, opt.Db, ""); //最终加载这个目标数据库的模块设置
            }


            MbSetting mbset = msRepo.GetMbSetting(); //直接读单个KeyValue对应的值
            // Visitor menus are returned only when the loaded mobile settings enable visitor mode.
            if (mbset == null || !mbset.Visitor)
            {
                return api;
            }

            MbMenuRepo fmRepo = new MbMenuRepo();
            fmRepo.Connect(msRepo.st, "", "");
            List<MbMenu> menus = fmRepo.GetAll();
            if (fmRepo.ErrNumber != 0)
            {
                EchoError(fmRepo);
            }

            // Stops unless at least one menu is both valid and open to visitors.
            if (!menus.Exists(t => t.Valid && t.Visitor))
            {
                return api;
            }


            foreach (var m in menus)
            {
                m.IdName = m.MenuId.ToString();
                // The Message entry is marked by negating its BuiltIn value, and the final filter
                // keeps it even when it is not a visitor menu.
                if (m.BuiltIn == (int)MbBuiltIn.Message)
                {
                    m.BuiltIn = -(int)MbBuiltIn.Message;//游客时不需要ws或者http长连接
                }
            }

            // Stores the resolved database in the __VisitorDB cookie for later visitor requests.
            Response.AppendCookie("__VisitorDB", msRepo.st.db, "/");//直接记录当前app，不区分传入的app为配置库或者业务库

            
            return Api(new
            {
                menus = menus.Where(o => o.Valid && (o.BuiltIn == -(int)MbBuiltIn.Message || o.Visitor)),
                visitor = true,
                apps = apps
            });
        }


        /// <summary>
        /// 验证是否已登录，未登录时返回游客菜单
        /// </summary>
        [Visitor]
        public ApiResult Valid()
        {
            if (!IsLogin)
            {
                // Sessions that are not logged in get the visitor menu for the database kept in
                // VisitorDB.
                return VisitorMenu(VisitorDB);
            }

            int todocount = 0;
            ESTodoNums todoNums = new ESTodoNums(st);
            todoNums.GetAll(st.loginInfo.userId, "");
            if (todoNums.err.ErrNumber != 0)
            {
                EchoError(todoNums.err);
            }
            List<object> todoList = new List<object>();
            // The badge is the unread total, the sum of Num minus ReadCount. Example: tasks with
            // (5, 2) and (3, 3) give 3.
            foreach (int taskId in todoNums.Keys)
            {
                todocount += todoNums[taskId].Num - todoNums[taskId].ReadCount;
            }


            cBORepo authPermissionsRepo = new cBORepo();
            authPermissionsRepo.Connect(st, "", "");
            // Loads the authority objects this user holds, used to gate menus that require
            // authorization.
            cBOs hasAuthList = authPermissionsRepo.GetAll(new CESType_FilterObj { UserId = st.loginInfo.userId, ObjTypes = ((int)Enum_ObjType.ESAuthority).ToString() });

            MbMenuRepo repo = new MbMenuRepo();
            repo.Connect(st, "", "");
            // Keeps valid menus. A menu with BuiltIn None and UseAuth set also needs its MenuId
            // among the user's authorities; all others pass.
            IEnumerable<MbMenu> lst = repo.GetAll().Where(t =>
                                               t.Valid && (t.BuiltIn == (int)MbBuiltIn.None && t.UseAuth ? hasAuthList.ContainsId(t.MenuId) : true));

            if (repo.ErrNumber != 0)
            {
                EchoError(repo);
            }
            foreach (var m in lst)
            {
                m.IdName = m.MenuId.ToString();
                if (m.BuiltIn == (int)MbBuiltIn.Todo)
                {
                    m.Badge = todocount;//待办数量
                }
            }
            // Returns the menus with the client version known to the connection.
            return Api(new
            {
                data = lst,
                version = thisConn.clnVersion
            });
        }

        #region 移动端主页

        /// <summary>
        /// 取得移动端常办的功能，取表单和应用的类型数据
        /// </summary>
        /// <returns></returns>
        public ApiResult GetRecent()
        {
            MbFuncInfoRepository repo = new MbFuncInfoRepository();
            repo.Connect(st, "", "");
            // Loads all function entries; only the recent ones are returned.
            List<MbFuncInfo> funcList = repo.GetList(false, "");
            cTmpRepo tmpRepo = new cTmpRepo();
            tmpRepo.Connect(st, "", "");
            List<TmpWriteReadAcl> acls = tmpRepo.GetAllCanWriteOrRead(UserId, "");

            // Up to four recent function ids, newest first, as in GetDesk.
            string recentFuncIds = repo.GetRecentFuncIds(st.loginInfo.userId, 4);
            if (repo.ErrNumber != 0)
            {
                EchoError(repo);
            }

            int i = 0;
            string[] funcIds = recentFuncIds.Split(',');

            // Same ordering and ACL gate as the recent list in GetDesk. Here direct fill is
            // switched off only for template links the user can read but not write.
            List<SubItem> recentFuncItems = funcList.Where(func => Pubfunc.f_itemExists(func.FuncId + "", recentFuncIds, ",")).OrderBy(e =>
             {
                 i = Array.IndexOf(funcIds, e.FuncId + "");
                 if (i != -1)
                 {
                     return i;
                 }
                 return int.MaxValue;
             }).Select(f =>
             {
                 TmpWriteReadAcl acl = acls.FirstOrDefault(o => o.RtId == f.LinkId);
                 if (acl != null)
                 {
                     SubItem item = new SubItem();
                     if (f.LinkType == 0 && f.DirectFill && acl.W == (int)CESEnum_QivPermission.NO && acl.R == (int)CESEnum_QivPermission.YES)
                     {
                         f.DirectFill = false;
                     }
                     MbFuncInfoToSubItem(ref item, f);
                     return item;
                 }
                 return null;
             }).Where(o => o != null).ToList();
            return Api(recentFuncItems);
        }

        /// <summary>
        /// 还原桌面模块布局
        /// </summary>
        /// <returns></returns>
        public ApiResult ResetDesk()
        {
            MbUserSetRepository repo = new MbUserSetRepository();
            repo.Connect(st, "", "");
            // Deleting the saved layout makes GetDesk fall back to the default grouping by
            // template class.
            repo.Delete(st.loginInfo.userId);
            if (repo.ErrNumber != 0)
            {
                EchoError(repo);
            }

            return Api();
        }
        #endregion

        /// <summary>
        /// 根据path在服务器端生成图表的一个副本并返回特定cache地址，专供电子印章调用
        /// </summary>
        /// <param name="path">路径将通过icon、i参数传入，并且服务端已经做过校验绝小路径访问漏洞</param>
        /// <returns></returns>
        public ApiResult MkChartLink(string path)
        {
            // The path must start with /chart/, ignoring case, and contain no ../ or ..\ sequence;
            // otherwise the generic parameter error is returned.
            if (!path.StartsWith("/chart/", StringComparison.CurrentCultureIgnoreCase) || path.IndexOf("../") > -1 || path.IndexOf("..\\") > -1)
            {
                return Api(-1, Util.GetString(mRm, "R84054", "参数错误"));
            }

            // GetDirectoryName gives the directory with platform separators. The file must sit
            // directly in chart or under chart followed by this session's id, e.g.
            // "/chart/<sesId>/x.png".
            string dirName = Path.GetDirectoryName(path).ToLower();
            if (dirName != Path.DirectorySeparatorChar + "chart")
            {
                if (!dirName.StartsWith(Path.DirectorySeparatorChar + "chart" + Path.DirectorySeparatorChar + st.loginInfo.sesId))
                {
                    return Api(-1, Util.GetString(mRm, "R84054", "参数错误"));
                }
            }

            // Maps the host-prefixed path to a physical file, which must exist before a copy is
            // made.
            string webPhysicalPath = Util.MapPath(Redirect_Host + path);
            if (!System.IO.File.Exists(webPhysicalPath))
            {
                return Api(-1, Util.GetString(mRm, "R84054", "参数错误"));
            }

            // The file is copied into the cache, and the link is the cache prefix followed by the
            // name SaveFile returns.
            return Api(new { link = Cache.Pre + Util.SaveFile(this.Cache, null, Path.GetFileName(path), "", "", -1, "", "", webPhysicalPath) });
        }
    }
}
