using System;
using System.Linq;
using System.Collections.Generic;
using System.Web;
using System.Web.Mvc;
using EsWeb.Utility;
using EsWeb.Models;
using Newtonsoft.Json;
using ES;
using System.Threading;

namespace EsWeb.Controllers
{
    public partial class TmpDesignController : BaseApiController
    {
        #region task handle
        /// <summary>
        /// Creates or updates the delete task tied to template RtId. The posted JSON supplies the
        /// whole task only when none exists yet. The schedule that is stored comes from the bound
        /// schedule parameter, not from the posted JSON.
        /// </summary>
        public ApiResult SaveDelTask(ESSchedule schedule = null)
        {
            string RtId = Request["RtId"];
            // Besides being adopted as the new task, the posted model's Schedule.Cycle also
            // decides HasSche on the update path, so postJson must carry a Schedule.
            ESDelTask mdl = ConvertHelper.ToJsonObj<ESDelTask>(Request["postJson"]);
            string sCondExp = Request["CondExp"];

            cTmpRepo rep1 = new cTmpRepo();
            rep1.Connect(thisConn.m_stateForEsCore3);
            cTmp tmp = rep1.GetOne(RtId);
            // The template is loaded because its RtName becomes part of the task name below.
            if (tmp == null)
            {
                EchoError(rep1);
            }

            ESDelTaskRepo rep = new ESDelTaskRepo();
            rep.Connect(thisConn.m_stateForEsCore3);
            ESDelTask mdl1 = rep.GetOneTmpDesign(RtId);
            // A missing task becomes a blank one with Id 0, so a single Id check covers both "not
            // found" and "never saved".
            mdl1 = mdl1 ?? new ESDelTask();
            if (mdl1.Id == 0)
            {
                // A new task adopts the posted model. Its steps are then replaced by one step
                // numbered 1 that holds the condition expression, and HasCond is true only when
                // CondExp has non-whitespace text.
                mdl1 = mdl;
                mdl1.CreTime = DateTime.Now;
                mdl1.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                mdl1.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
                mdl1.Steps.Clear();
                mdl1.Steps.Add(new CESType_DelStep { RtId = RtId, StepNo = 1, CondSpec = "", CondExp = sCondExp, HasCond = !string.IsNullOrWhiteSpace(sCondExp) });
            }
            else
            {
                // For an existing task only the updater fields and the first step's condition are
                // overwritten; Steps[0] must already exist.
                mdl1.UpdTime = DateTime.Now;
                mdl1.UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                mdl1.UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName;
                mdl1.Steps[0].CondSpec = "";
                mdl1.Steps[0].CondExp = sCondExp;
                mdl1.Steps[0].HasCond = !string.IsNullOrWhiteSpace(sCondExp);
            }
            // Example: RtId "12" with template name "Sales" gives "tmp_dgn_deltask_12(Sales)".
            mdl1.Name = "tmp_dgn_deltask_" + RtId + "(" + tmp.RtName + ")";
            mdl1.HasSche = mdl.Schedule.Cycle != CESEnum_TimeUnit.tuNone;

            //清除时间数据
            if (schedule.Cycle != CESEnum_TimeUnit.tuWeek)
            {
                // The seven-character weekday string is reset to all zeros for any cycle other
                // than weekly, so weekdays left over from an earlier setting are not stored.
                schedule.Wks = "0000000";
            }

            if (schedule.Cycle != CESEnum_TimeUnit.tuMonth)
            {
                // The month list only applies to monthly cycles and is emptied otherwise.
                schedule.Months = "";
            }
            //一天执行一次，间隔天数置空
            if (schedule.TimesOneDay == 1)
            {
                // With one run per day, Interval becomes 1 and ValUnit becomes 0, replacing
                // whatever interval the client sent.
                schedule.Interval = 1;
                schedule.ValUnit = 0;
            }
            mdl1.Schedule = schedule;
            // Save takes the model by ref, so mdl1 holds the repository's saved state afterwards.
            if (!rep.Save(ref mdl1))
            {
                EchoError(rep);
            }
            Util.SendESMsg(thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone);
            return Api();
        }

        /// <summary>
        /// Returns the resave task for RtId. When none is stored, it returns a blank default with a
        /// new schedule and one empty step so the client always receives a step list. Description
        /// stays empty for tasks whose Id is not positive, so defaults show no schedule text.
        /// </summary>
        public ApiResult GetResaveTask()
        {
            string RtId = Request["RtId"];

            ESResaveTaskRepo rep = new ESResaveTaskRepo();
            rep.Connect(thisConn.m_stateForEsCore3);
            ESResaveTask mdl = rep.GetOneTmpDesign(RtId);
            if (mdl == null || mdl.Id == 0)
            {
                mdl = new ESResaveTask { TaskType = CESEnum_AutoTaskType.Resave, Schedule = new ESSchedule() };
                mdl.Steps.Add(new CESType_ResaveStep());
            }
            // Util.Mixin merges the schedule's fields with the extra Description field into one
            // object for the client.
            return Api(new
            {
                tabType = mdl.TaskType,
                Sch = Util.Mixin(mdl.Schedule, new { Description = mdl.Id <= 0 ? "" : mdl.Schedule.Description() }),
                steps = mdl.Steps,
                taskName = mdl.Name
            });
        }

        /// <summary>
        /// Same flow as SaveDelTask, using a resave step and the "tmp_dgn_resavetask_" name prefix.
        /// The same rules apply: the posted model is adopted only for a new task, and the schedule
        /// parameter is normalized and stored.
        /// </summary>
        public ApiResult SaveResaveTask(ESSchedule schedule = null)
        {
            string RtId = Request["RtId"];
            ESResaveTask mdl = ConvertHelper.ToJsonObj<ESResaveTask>(Request["postJson"]);
            string sCondExp = Request["CondExp"];

            cTmpRepo rep1 = new cTmpRepo();
            rep1.Connect(thisConn.m_stateForEsCore3);
            cTmp tmp = rep1.GetOne(RtId);
            if (tmp == null)
            {
                EchoError(rep1);
            }

            //重算
            ESResaveTaskRepo rep = new ESResaveTaskRepo();
            rep.Connect(thisConn.m_stateForEsCore3);
            ESResaveTask mdl1 = rep.GetOneTmpDesign(RtId);
            mdl1 = mdl1 ?? new ESResaveTask();
            if (mdl1.Id == 0)
            {
                mdl1 = mdl;
                mdl1.CreTime = DateTime.Now;
                mdl1.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                mdl1.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
                mdl1.Steps.Clear();
                mdl1.Steps.Add(new CESType_ResaveStep { RtId = RtId, StepNo = 1, CondSpec = "", CondExp = sCondExp, HasCond = !string.IsNullOrWhiteSpace(sCondExp) });
            }
            else
            {
                mdl1.UpdTime = DateTime.Now;
                mdl1.UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                mdl1.UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName;
                // Updating touches only the first step; any further steps of a stored task keep
                // their conditions.
                mdl1.Steps[0].CondSpec = "";
                mdl1.Steps[0].CondExp = sCondExp;
                mdl1.Steps[0].HasCond = !string.IsNullOrWhiteSpace(sCondExp);
            }
            mdl1.Name = "tmp_dgn_resavetask_" + RtId + "(" + tmp.RtName + ")";
            // HasSche is taken from the posted model's schedule, while the schedule actually
            // stored is the bound parameter.
            mdl1.HasSche = mdl.Schedule.Cycle != CESEnum_TimeUnit.tuNone;

            //清除时间数据
            if (schedule.Cycle != CESEnum_TimeUnit.tuWeek)
            {
                schedule.Wks = "0000000";
            }

            if (schedule.Cycle != CESEnum_TimeUnit.tuMonth)
            {
                schedule.Months = "";
            }
            //一天执行一次，间隔天数置空
            if (schedule.TimesOneDay == 1)
            {
                schedule.Interval = 1;
                schedule.ValUnit = 0;
            }
            mdl1.Schedule = schedule;

            if (!rep.Save(ref mdl1))
            {
                EchoError(rep);
            }

            Util.SendESMsg(thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone);
            return Api();
        }

        /// <summary>
        /// Like GetResaveTask, but an initial-data task has no steps. It returns the ShowDesc text
        /// and XmlData instead.
        /// </summary>
        public ApiResult GetInitDataTask()
        {
            string RtId = Request["RtId"];

            ESInitDataTaskRepo rep = new ESInitDataTaskRepo();
            rep.Connect(thisConn.m_stateForEsCore3);
            ESInitDataTask mdl = rep.GetOneTmpDesign(RtId);
            if (mdl == null || mdl.Id == 0)
            {
                mdl = new ESInitDataTask { TaskType = CESEnum_AutoTaskType.InitData, Schedule = new ESSchedule() };
            }
            return Api(new
            {
                tabType = mdl.TaskType,
                Sch = Util.Mixin(mdl.Schedule, new { Description = mdl.Id <= 0 ? "" : mdl.Schedule.Description() }),
                taskName = mdl.Name,
                showDesc = mdl.ShowDesc(),
                xmlData = mdl.XmlData
            });
        }

        /// <summary>
        /// Saves the initial-data task. postJson is URL-decoded before it is parsed, and XmlData is
        /// URL-decoded once more below, on both the create and the update path.
        /// </summary>
        public ApiResult SaveInitDataTask(ESSchedule schedule = null)
        {
            string RtId = Request["RtId"];
            ESInitDataTask mdl = ConvertHelper.ToJsonObj<ESInitDataTask>(HttpUtility.UrlDecode(Request["postJson"]));

            cTmpRepo rep1 = new cTmpRepo();
            rep1.Connect(thisConn.m_stateForEsCore3);
            cTmp tmp = rep1.GetOne(RtId);
            if (tmp == null)
            {
                EchoError(rep1);
            }

            //预设数据
            ESInitDataTaskRepo rep = new ESInitDataTaskRepo();
            rep.Connect(thisConn.m_stateForEsCore3);
            ESInitDataTask mdl1 = rep.GetOneTmpDesign(RtId);
            mdl1 = mdl1 ?? new ESInitDataTask();
            if (mdl1.Id == 0)
            {
                mdl1 = mdl;
                mdl1.CreTime = DateTime.Now;
                mdl1.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                mdl1.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            else
            {
                mdl1.UpdTime = DateTime.Now;
                mdl1.UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                mdl1.UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            // XmlData always comes from the posted model, so an update replaces the stored data.
            mdl1.XmlData = HttpUtility.UrlDecode(mdl.XmlData);
            // Unlike the two step-based tasks, this task keeps RtId on the task itself.
            mdl1.RtId = RtId;
            mdl1.Name = "tmp_dgn_initdatatask_" + RtId + "(" + tmp.RtName + ")";

            // Same schedule handling as the other task savers: HasSche follows the posted
            // schedule, and the parameter is cleaned and stored.
            mdl1.HasSche = mdl.Schedule.Cycle != CESEnum_TimeUnit.tuNone;

            //清除时间数据
            if (schedule.Cycle != CESEnum_TimeUnit.tuWeek)
            {
                schedule.Wks = "0000000";
            }

            if (schedule.Cycle != CESEnum_TimeUnit.tuMonth)
            {
                schedule.Months = "";
            }
            //一天执行一次，间隔天数置空
            if (schedule.TimesOneDay == 1)
            {
                schedule.Interval = 1;
                schedule.ValUnit = 0;
            }
            mdl1.Schedule = schedule;
            if (!rep.Save(ref mdl1))
            {
                EchoError(rep);
            }
            Util.SendESMsg(thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone);
            return Api();
        }

        #endregion

        #region operator
        /// <summary>
        /// GetAll returning null counts as a failure; an empty list is returned to the client as it
        /// is.
        /// </summary>
        public ApiResult GetOpGroupList()
        {
            string RtId = Request["RtId"];

            cTmpOpGroupRepo rep = new cTmpOpGroupRepo();
            rep.Connect(thisConn.m_stateForEsCore3);
            List<cTmpOpGroup> models = rep.GetAll(RtId);

            if (models == null)
            {
                EchoError(rep);
            }

            return Api(models);
        }

        /// <summary>
        /// Returns one operation group together with the rules of template RtId, which the client
        /// offers for selection. An id that is not above zero yields a new, empty group.
        /// </summary>
        public ApiResult GetOpGroup()
        {
            int id = ConvertHelper.ToInt32(Request["opGroupId"]);
            string RtId = Request["RtId"];

            cTmpOpGroupRepo rep = new cTmpOpGroupRepo();
            rep.Connect(thisConn.m_stateForEsCore3);
            cTmpOpGroup mdl = new cTmpOpGroup();
            if (id > 0)
            {
                mdl = rep.GetOne(id);
                if (mdl == null)
                {
                    EchoError(rep);
                }
            }
            // RtId from the request overwrites the value on a loaded group as well.
            mdl.RtId = RtId;

            //操作list
            CESType_FilterRule ft = new CESType_FilterRule();
            ft.rtIds = RtId;
            cRuleBaseRepo rep1 = new cRuleBaseRepo();
            rep1.Connect(thisConn.m_stateForEsCore3);
            // The rule filter is limited to this template's RtId through rtIds.
            cRules rul = rep1.GetAll(ft);

            return Api(new { mdl, rul });
        }

        /// <summary>
        /// For an existing OpGroupId, only name, run type, form operation, rules and Hide are
        /// copied from the post onto the stored record, and every other stored field is kept.
        /// Otherwise the posted group is saved as a new one.
        /// </summary>
        public ApiResult SaveOpGroup()
        {
            cTmpOpGroup mdl = ConvertHelper.ToJsonObj<cTmpOpGroup>(Request["postJson"]);

            cTmpOpGroupRepo rep = new cTmpOpGroupRepo();
            rep.Connect(thisConn.m_stateForEsCore3);
            cTmpOpGroup mdl1 = new cTmpOpGroup();
            if (mdl.OpGroupId > 0)
            {
                mdl1 = rep.GetOne(mdl.OpGroupId);
                if (mdl1 == null)
                {
                    EchoError(rep);
                }
                mdl1.OpGroupName = mdl.OpGroupName;
                mdl1.RunType = mdl.RunType;
                mdl1.FormOp = mdl.FormOp;
                mdl1.UpdTime = DateTime.Now;
                mdl1.UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                mdl1.UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName;
                mdl1.Rules = mdl.Rules;
                mdl1.Hide = mdl.Hide;
            }
            else
            {
                mdl1 = mdl;
                mdl1.CreTime = DateTime.Now;
                mdl1.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                mdl1.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }

            // Each rule's UpdTime is stamped on both paths, since the rule list is always replaced
            // by the posted one.
            foreach (var rule in mdl1.Rules)
            {
                rule.UpdTime = DateTime.Now;
            }

            // Uniqueness is checked on the merged model before anything is written.
            if (!rep.CheckUnique(mdl1))
            {
                EchoError(rep);
            }

            if (!rep.Save(ref mdl1))
            {
                EchoError(rep);
            }
            return Api(mdl1);
        }

        /// <summary>
        /// Deletes groups listed as comma-separated ids. Example: ",3,5," is trimmed to "3,5", and
        /// ids 3 and 5 are then deleted one at a time, with any failure reported through EchoError.
        /// </summary>
        public ApiResult DelOpGroup()
        {
            string opGroupIds = Request["opGroupIds"];
            opGroupIds = opGroupIds.Trim(',');

            cTmpOpGroupRepo rep = new cTmpOpGroupRepo();
            rep.Connect(thisConn.m_stateForEsCore3);
            if (!string.IsNullOrWhiteSpace(opGroupIds))
            {
                var ids = opGroupIds.ToIntArray(',');
                foreach (var id in ids)
                {
                    if (!rep.Delete(id))
                    {
                        EchoError(rep);
                    }
                }
            }
            return Api();
        }
        /// <summary>
        /// Same list pattern as GetOpGroupList, applied to the template's reminders.
        /// </summary>
        public ApiResult GetTmpRmdList()
        {
            string RtId = Request["RtId"];

            cTmpRmdRepo rep = new cTmpRmdRepo();
            rep.Connect(thisConn.m_stateForEsCore3);
            List<cTmpRmd> models = rep.GetAll(RtId);

            if (models == null)
            {
                EchoError(rep);
            }

            return Api(models);
        }

        /// <summary>
        /// For an existing reminder, loads its linked task and converts the title and body from
        /// stored to display form using the template's tables. A new reminder instead gets its
        /// schedule start time set to now.
        /// </summary>
        public ApiResult GetTmpRmd()
        {
            int id = ConvertHelper.ToInt32(Request["rmdId"]);
            string RtId = Request["RtId"];

            cTmpRmdRepo rep = new cTmpRmdRepo();
            rep.Connect(thisConn.m_stateForEsCore3);
            cTmpRmd mdl = new cTmpRmd();
            if (id > 0)
            {
                mdl = rep.GetOne(id);
                if (mdl == null)
                {
                    EchoError(rep);
                }
                ESAutoTaskRepo task_rep = new ESAutoTaskRepo();
                task_rep.Connect(thisConn.m_stateForEsCore3);
                mdl.Task = task_rep.GetOne(mdl.TaskId);

                ESRtTableRepo rtt_rep = new ESRtTableRepo();
                rtt_rep.Connect(thisConn.m_stateForEsCore3);
                var rtts = rtt_rep.GetAll(RtId);
                mdl.Title = TmpRmdDesc2Spec(mdl.Title, false, rtts);
                mdl.Body = TmpRmdDesc2Spec(mdl.Body, false, rtts);
            }
            else
            {
                mdl.Task.Schedule.StartTime = DateTime.Now;
            }
            // TaskType is forced to TmpRmd on both paths, so the schedule description and the
            // client treat the task as a reminder.
            mdl.Task.TaskType = CESEnum_AutoTaskType.TmpRmd;

            return Api(new
            {
                tmpRmd = mdl,
                sch = mdl.Task.Schedule.Description()
            });
        }

        /// <summary>
        /// Converts reminder text between display and stored forms. If desc2Spec is true, display
        /// becomes stored; if false, the reverse. Null or empty input returns "". First, three
        /// placeholders such as {vTmpName} are swapped with a localized template-name prefix, a dot
        /// and a localized label. Then field references of simple-style tables only are swapped.
        /// Example: table Id 3 named "Order" with field Id 7 named "Qty" maps "&lt;Order.Qty&gt;"
        /// to "&lt;T3.F7&gt;" and back.
        /// </summary>
        private string TmpRmdDesc2Spec(string s, bool desc2Spec, ESRtTables rtts)
        {
            if (string.IsNullOrEmpty(s))
            {
                return "";
            }
            string sSource, sDest;
            string sRet = s;
            // R84123 supplies the localized prefix that the three placeholder labels are joined
            // to.
            string sSpecTmpName = mRm.GetString("R84123");
            if (desc2Spec)
            {
                sRet = sRet.Replace(sSpecTmpName + "." + Util.GetString(mRm, "R84114", "模板名称"), "{vTmpName}");
                sRet = sRet.Replace(sSpecTmpName + "." + Util.GetString(mRm, "R84690", "数据条数"), "{vQryRowCnt}");
                sRet = sRet.Replace(sSpecTmpName + "." + Util.GetString(mRm, "R84691", "数据详细"), "{vQryDataDetail}");
            }
            else
            {
                sRet = sRet.Replace("{vTmpName}", sSpecTmpName + "." + Util.GetString(mRm, "R84114", "模板名称"));
                sRet = sRet.Replace("{vQryRowCnt}", sSpecTmpName + "." + Util.GetString(mRm, "R84690", "数据条数"));
                sRet = sRet.Replace("{vQryDataDetail}", sSpecTmpName + "." + Util.GetString(mRm, "R84691", "数据详细"));
            }
            foreach (var rtt in rtts)
            {
                // Tables of any other style are left untouched, so their references pass through
                // in either direction.
                if (rtt.Style == CESEnum_TabStyle.simple)
                {
                    foreach (var fld in rtt.Fields)
                    {
                        if (desc2Spec)
                        {//转换为存储形式
                            sSource = rtt.Name + "." + fld.Name;
                            sDest = "T" + rtt.Id + ".F" + fld.Id;
                        }
                        else
                        {//转换为可显示
                            sSource = "T" + rtt.Id + ".F" + fld.Id;
                            sDest = rtt.Name + "." + fld.Name;
                        }
                        // The angle brackets limit a replacement to complete references, so
                        // "<Order.Qty>" does not change part of "<Order.QtyMax>".
                        sSource = "<" + sSource + ">";
                        sDest = "<" + sDest + ">";
                        sRet = sRet.Replace(sSource, sDest);
                    }
                }
            }
            return sRet;
        }

        /// <summary>
        /// Saves a reminder and its scheduled task. The task is saved first so its Id can be
        /// written into TaskId; uniqueness is then checked and the reminder is saved. Conditions
        /// are compiled into expressions, and the title and body are converted to stored form
        /// before saving.
        /// </summary>
        public ApiResult SaveTmpRmd()
        {
            string RtId = Request["RtId"];
            cTmpRmd mdl = ConvertHelper.ToJsonObj<cTmpRmd>(Request["postJson"]);

            ESAutoTaskRepo task_rep = new ESAutoTaskRepo();
            task_rep.Connect(thisConn.m_stateForEsCore3);

            cTmpRmdRepo rep = new cTmpRmdRepo();
            rep.Connect(thisConn.m_stateForEsCore3);
            cTmpRmd mdl1 = new cTmpRmd();
            // On update, the timing, condition, trigger, title and body fields are copied from the
            // post. The stored task is then reloaded and only its schedule is replaced.
            if (mdl.RmdId > 0)
            {
                mdl1 = rep.GetOne(mdl.RmdId);
                if (mdl1 == null)
                {
                    EchoError(rep);
                }
                mdl1.RmdTimeType = mdl.RmdTimeType;
                mdl1.RmdTimeNum = mdl.RmdTimeNum;
                mdl1.RmdTimeUnit = mdl.RmdTimeUnit;
                mdl1.RmdTimeVal = mdl.RmdTimeVal;

                mdl1.RtfId = mdl.RtfId;
                // Expr and TriggerExpr copied here are recomputed from Cond and TriggerCond
                // further down, on both paths.
                mdl1.Expr = mdl.Expr;
                mdl1.Cond = mdl.Cond;
                mdl1.TriggerExpr = mdl.TriggerExpr;
                mdl1.TriggerCond = mdl.TriggerCond;
                mdl1.TriggerType = mdl.TriggerType;

                mdl1.Title = mdl.Title;
                mdl1.Body = mdl.Body;
                mdl1.UpdTime = DateTime.Now;
                mdl1.UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                mdl1.UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName;
                mdl1.Task = task_rep.GetOne(mdl1.TaskId);
                mdl1.Task.Schedule = mdl.Task.Schedule;
            }
            else
            {
                mdl1 = mdl;
                mdl1.CreTime = DateTime.Now;
                mdl1.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                mdl1.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            mdl1.Task.TaskType = CESEnum_AutoTaskType.TmpRmd;
            // The task name and the reminder name are both set from the posted RmdName.
            mdl1.Task.Name = mdl.RmdName;
            mdl1.RmdName = mdl.RmdName;

            ESRtTableRepo rtt_rep = new ESRtTableRepo();
            rtt_rep.Connect(thisConn.m_stateForEsCore3);
            var rtts = rtt_rep.GetAll(new CESType_FilterRtTable { RtId = RtId });
            // Builds the list of the template's tables, e.g. tables 3 and 8 give "T3,T8", which
            // GetSpec receives together with the table objects.
            string sFlds = string.Join(",", rtts.Select(r => "T" + r.Id).ToArray());

            mdl1.Expr = rep.GetSpec(sFlds, rtts, mdl1.Cond);
            mdl1.TriggerExpr = rep.GetSpec(sFlds, rtts, mdl1.TriggerCond);

            // Title and Body go to stored form (desc2Spec true), which GetTmpRmd reverses when the
            // reminder is read.
            mdl1.Title = TmpRmdDesc2Spec(mdl1.Title, true, rtts);
            mdl1.Body = TmpRmdDesc2Spec(mdl1.Body, true, rtts);

            // The task is saved by ref, so a newly created task comes back with its Id filled in.
            if (!task_rep.Save(ref mdl1.Task, true))
            {
                EchoError(rep);
            }

            // TaskId is assigned only after the task save, because a new task has no Id before it.
            mdl1.TaskId = mdl1.Task.Id;
            mdl1.RtId = RtId;

            if (!rep.CheckUnique(mdl1))
            {
                EchoError(rep);
            }

            if (!rep.Save(ref mdl1))
            {
                EchoError(rep);
            }
            return Api(mdl1);
        }

        /// <summary>
        /// Same comma-list deletion as DelOpGroup, applied to reminder ids.
        /// </summary>
        public ApiResult DelTmpRmd()
        {
            string rmdIds = Request["rmdIds"];
            rmdIds = rmdIds.Trim(',');

            cTmpRmdRepo rep = new cTmpRmdRepo();
            rep.Connect(thisConn.m_stateForEsCore3);
            if (!string.IsNullOrWhiteSpace(rmdIds))
            {
                var ids = rmdIds.ToIntArray(',');
                foreach (var id in ids)
                {
                    if (!rep.Delete(id))
                    {
                        EchoError(rep);
                    }
                }
            }
            return Api();
        }

        #endregion

        #region save tmp pop

        /// <summary>
        /// Updates a fixed set of save, paste, print, export and NFS properties of one template
        /// from rolesJson. Prop fields that are not listed keep their stored values.
        /// </summary>
        public ApiResult SaveTmpPop()
        {
            string rtId = Request["RtId"];
            cTmpProp postProp = ConvertHelper.ToJsonObj<cTmpProp>(Request["rolesJson"]);

            cTmpRepo repTmp = new cTmpRepo();
            repTmp.Connect(thisConn.m_stateForEsCore3);

            // The template is looked up by RtId (esByRt), with the two flags passed as shown.
            cTmp tmp = repTmp.GetOne(rtId, CESEnum_KeyName.esByRt, false, true);
            if (tmp == null)
            {
                EchoError(repTmp);
            }

            tmp.Prop.NoPaste = postProp.NoPaste;
            tmp.Prop.PasteVOnly = postProp.PasteVOnly;
            tmp.Prop.MakeThumbnail = postProp.MakeThumbnail;
            tmp.Prop.CheckValid = postProp.CheckValid;
            tmp.Prop.CheckDataType = postProp.CheckDataType;
            tmp.Prop.PopWinOnSave = postProp.PopWinOnSave;
            tmp.Prop.NoPromptAfterSave = postProp.NoPromptAfterSave;
            tmp.Prop.CloseAfterSave = postProp.CloseAfterSave;
            tmp.Prop.PromptNextSilent = postProp.PromptNextSilent;
            tmp.Prop.PromptNext = postProp.PromptNext;
            tmp.Prop.TimingSave = postProp.TimingSave;
            tmp.Prop.TimingSaveInterval = postProp.TimingSaveInterval;
            tmp.Prop.TimingSaveIntervalUnit = postProp.TimingSaveIntervalUnit;
            tmp.Prop.PromptPrint = postProp.PromptPrint;
            tmp.Prop.NoSaveNoPrint = postProp.NoSaveNoPrint;
            tmp.Prop.ExportFileType = postProp.ExportFileType;
            tmp.Prop.InheritNFS = postProp.InheritNFS;
            tmp.Prop.SaveFileInNFS = postProp.SaveFileInNFS;
            tmp.Prop.AutoSaveFillRtfIds = postProp.AutoSaveFillRtfIds;
            tmp.Prop.ExportSysCol = postProp.ExportSysCol;

            if (!repTmp.UpdateProp(ref tmp, true, false, true, false))
            {
                EchoError(repTmp);
            }

            // The template's cache entry is cleared after the update so later requests read the
            // new properties.
            CacheHelper.ClearTmpCache(rtId, st, Cache);

            return Api();
        }

        /// <summary>
        /// Applies one property set to the templates found for rtNames. Each property is written
        /// only when its paired Enable/Checked flag is set, so properties left unflagged keep their
        /// stored values on every template.
        /// </summary>
        public ApiResult BatchSaveTmpPop()
        {
            string rtName = ConvertHelper.ToString(Request["rtNames"]);
            var prop = ConvertHelper.ToJsonObj<TmpPropModel>(Request["prop"]);

            cTmpRepo repTmp = new cTmpRepo();
            repTmp.Connect(thisConn.m_stateForEsCore3);

            var tmps = repTmp.GetAll(rtName, 0);
            if (tmps == null)
            {
                EchoError(repTmp);
            }

            bool hasTmpToUpdate;
            for (int i = 0; i < tmps.Count; i++)
            {
                var tmp = tmps[i];
                //属性修改内容
                hasTmpToUpdate = false;
                if (prop.WebFillableEnable)
                {
                    hasTmpToUpdate = true;
                    tmp.Prop.WebFillable = prop.WebFillable;
                }
                if (prop.CanDownloadEnable)
                {
                    hasTmpToUpdate = true;
                    tmp.Prop.CanDownload = prop.CanDownload;
                }
                if (prop.WebFormCenterEnable)
                {
                    hasTmpToUpdate = true;
                    tmp.Prop.WebFormCenter = prop.WebFormCenter;
                }
                bool isMbEnableChange = false;
                if (prop.MbEnableChecked)
                {
                    isMbEnableChange = true;
                    hasTmpToUpdate = true;
                    // MbEnable sits on the template rather than on Prop. isMbEnableChange passes
                    // that change to UpdateProp as the last flag.
                    tmp.MbEnable = prop.MbEnable;
                }

                if (hasTmpToUpdate)
                {
                    if (!repTmp.UpdateProp(ref tmp, false, false, false, isMbEnableChange))
                    {
                        EchoError(repTmp);
                    }

                    CacheHelper.ClearTmpCache(tmp.RtId, st, Cache);
                }
            }

            return Api();
        }

        #endregion

        #region wps

        /// <summary>
        /// Tests whether path resolves inside workDir. The separator appended before GetFullPath
        /// makes the base end with a separator, so a sibling such as "C:\work2\a" does not match
        /// "C:\work". GetFullPath resolves ".." segments, so a path that climbs out of the base
        /// fails. The comparison ignores case.
        /// </summary>
        private static bool IsInWorkDir(string workDir, string path)
        {
            string baseDir = System.IO.Path.GetFullPath(workDir + System.IO.Path.DirectorySeparatorChar);
            string fullPath = System.IO.Path.GetFullPath(path);
            return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Returns what HasCheckoutRC reports for rtId and fills userNames. If the repository
        /// records an error, the error is reported and false is returned.
        /// </summary>
        private bool TmpHasCheckoutRC(string rtId, ref string userNames)
        {

            cRepCaseRepo rep = new cRepCaseRepo();
            rep.Connect(st);
            bool has = rep.HasCheckoutRC(rtId, ref userNames);
            if (rep.ErrNumber != 0)
            {
                EchoError(rep);
                return false;
            }
            return has;
        }

        /// <summary>
        /// Unless igCheckout is set, a template with checkouts returns only a message holding the
        /// names found. Otherwise the template is checked in and then checked out into the user's
        /// work directory, and the response carries the file's relative path, the template's tables
        /// and its sheet, property and format details.
        /// </summary>
        public ApiResult WpsGetTmpFile(string rtId, bool igCheckout = false)
        {
            string sMsg = "";
            if (!igCheckout && TmpHasCheckoutRC(rtId, ref sMsg))
            {
                return Api(new { msg = sMsg });
            }
            string lang = Thread.CurrentThread.CurrentUICulture.Name.ToLower();//模板语言

            //checkin all cks
            cTmpRepo repTmp = new cTmpRepo();
            repTmp.Connect(st);
            repTmp.CheckIn(rtId);
            // The default target file is the work directory plus rtId with dots replaced by
            // underscores; e.g. "a.b" becomes "a_b". CheckOut may change it through ref.
            string sFile = st.loginInfo.workDir + System.IO.Path.DirectorySeparatorChar + rtId.Replace(".", "_");
            cTmp tmp = repTmp.GetOne(rtId, CESEnum_KeyName.esByRt, true);
            string ori_sFile = "";
            int iVersion = 1;
            // The third argument is true for any non-empty rtId. ori_sFile and iVersion are filled
            // by CheckOut.
            if (!repTmp.CheckOut(rtId, ref ori_sFile, rtId != "", st.loginInfo.workDir, ref sFile, ref iVersion))
            {
                EchoError(repTmp);
            }
            // The error number is checked again, so an error recorded by the repository is
            // reported even when CheckOut returned true.
            if (repTmp.ErrNumber != 0)
            {
                EchoError(repTmp);
            }

            return Api(new
            {
                rtId,
                ori_sFile,
                file = Util.MakeRelative(sFile),
                rtTables = GetRtTables(rtId),
                tmp = new { sheets = tmp.Sheets.ToArray(), prop = tmp.Prop, tmp.RtId, tmp.RtName, tmp.RtNo, fileFormat = (int)tmp.FileFormat, sesId = st.loginInfo.sesId }
            });
        }

        /// <summary>
        /// Refreshes the template's tables through cESM, then reloads them from the local database
        /// keyed by Util.localDbKey(st). If valid is set, each table's field ranges are checked and
        /// the loop stops at the first failure, adding valid with ret false and the error text.
        /// When every table passes, the response has no valid member.
        /// </summary>
        public ApiResult WpsRefreshTmpTable(string rtId, bool valid = false)
        {
            cESM esm = new cESM();
            esm.Connect(st);
            if (!esm.refreshTmpTable(rtId, false))
            {
                EchoError(esm);
            }

            //更新字段引用区域
            ESRtTableRepo rep = new ESRtTableRepo();
            rep.ConnectLocal(Util.localDbKey(st));
            var rtTables = rep.GetAll(rtId);
            //验证字段的引用区域
            object objRet = new { rtTables };
            if (valid)
            {
                foreach (var rt in rtTables)
                {
                    if (!rep.ValidFldsRng(rt))
                    {
                        objRet = Util.Mixin(objRet, new { valid = new { ret = false, msg = rep.ErrDescription } });
                        break;
                    }
                }
            }
            return Api(objRet);
        }

        /// <summary>
        /// Request validation is turned off so that shXml can carry markup.
        /// </summary>
        [ValidateInput(false)]
        public ApiResult WpsSaveTmp(string rtId, string shXml, List<string> dtSheet, List<string> fldRng, CESEnum_fileFormat xlFileFormat, string file, bool makeWeb = false)
        {
            cTmpRepo repTmp = new cTmpRepo();
            repTmp.Connect(st);
            cTmp tmp = repTmp.GetOne(rtId);
            // The client-supplied file name is joined to the work directory, and IsInWorkDir
            // rejects any result outside it with a 400 before anything is written.
            string destFile = st.loginInfo.workDir + System.IO.Path.DirectorySeparatorChar + file;
            if (!IsInWorkDir(st.loginInfo.workDir, destFile))
            {
                throw new HttpException(400, "Invalid file path.");
            }
            //xml save to _.xml
            if (!repTmp.SaveFile(rtId, destFile, shXml, xlFileFormat))
            {
                EchoError(repTmp);
            }

            //save to tmp
            if (!repTmp.UpdateSheetsProtect(tmp))
            {
                EchoError(repTmp);
            }

            // Stays null unless makeWeb is set, in which case the client receives the generated
            // picture map.
            Dictionary<string, string> webPicDic = null;
            if (makeWeb)
            {
                webPicDic = _WpsSaveTmpPic(rtId, destFile);
            }

            cESM esm = new cESM();
            esm.Connect(st);
            string errMsg = "";
            // The sheet and range lists are sent as comma-joined strings, e.g. ["S1","S2"] becomes
            // "S1,S2"; a null list becomes "".
            string dt_content = dtSheet == null ? "" : string.Join(",", dtSheet);
            string fldRng_val = fldRng == null ? "" : string.Join(",", fldRng);
            if (!esm.TmpSave(ref errMsg, rtId, destFile, shXml, dt_content, fldRng_val, xlFileFormat))
            {
                EchoError(esm);
            }

            if (!repTmp.UpdatePropMakeWeb(rtId, makeWeb))
            {
                EchoError(repTmp);
            }
            //checkin
            repTmp.CheckIn(rtId);

            // Messages collected by TmpSave are returned after check-in together with the picture
            // map; they do not stop the save.
            if (!string.IsNullOrEmpty(errMsg))
            {
                return Api(new { errMsg, webPicDic });
            }

            return Api(new { webPicDic });
        }

        #endregion
    }
}
