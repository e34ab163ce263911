/*
 * Serves the system-management API for four kinds of scheduled task (deletion, resave, data repair
 * and data initialisation), for enabling, disabling or running any auto task at once, and for
 * external links. Each handler creates its own repository and connects it with the session state.
 * Parameters come from Request or from method arguments. The get handlers flatten the task's
 * Schedule into an anonymous object and attach template display names to the steps. Every save and
 * delete handler for the four task kinds, and SetTaskEnable, ends with Util.SendESMsg, as the
 * region note requires; the external-link handlers do not send it.
 */
using ESBasic;
using ESCal3;
using EsWeb.Utility;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;

namespace EsWeb.Controllers
{
    public partial class SysManageController : BaseApiController
    {
        #region 定时任务 -- 自动化任务如果有修改添加删除的话，请在执行最后中添加清除缓存的管理函数。
        /// <summary>
        /// 获取删除任务
        /// </summary>
        /// <returns></returns>
        public ApiResult GetDelTask()
        {
            int id = ConvertHelper.ToInt32(Request["id"]);
            ESDelTaskRepo repo = new ESDelTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            // The id arrives as a request string and ConvertHelper.ToInt32 turns it into the key
            // for GetOne.
            ESDelTask task = repo.GetOne(id);
            

            cTmpRepo tRepo = new cTmpRepo();
            tRepo.Connect(st);
            // The full template list is loaded so each step's Operand can be matched against a
            // template RtId below. Note that this repository connects with st, not
            // m_stateForEsCore3.
            List<cTmp> ts = tRepo.GetAll().ToList();

            // Schedule fields are copied out flat so the client edits them as top-level
            // properties. CronDesc stays empty when Cycle is zero or below, so Description() only
            // runs for a real schedule. Steps starts empty and the loop below fills it.
            var result = new
            {
                task.Id,
                Steps = new List<object>(),
                task.Name,
                Cycle = task.Schedule.Cycle,
                CycleNum = task.Schedule.CycleNum,
                Wks = task.Schedule.Wks,
                MonthDay = task.Schedule.MonthDay,
                TimesOneDay = task.Schedule.TimesOneDay,
                StartTime = task.Schedule.StartTime,
                EndTime = task.Schedule.EndTime,
                Interval = task.Schedule.Interval,
                ValUnit = task.Schedule.ValUnit,
                Months = task.Schedule.Months,
                CronDesc = task.Schedule.Cycle <= 0 ? "" : task.Schedule.Description(),
                BaseTime = task.Schedule.BaseTime,
                task.Schedule.CustomInterval,
                task.Schedule.CustomUnit,
                task.Schedule.Times
            };

            foreach (var step in task.Steps)
            {
                // Util.Mixin receives the step together with an object carrying OperandRtName.
                // When no template's RtId equals the step's Operand, FirstOrDefault yields null
                // and the ?. leaves the name null instead of throwing.
                result.Steps.Add(Util.Mixin(step, new { OperandRtName = ts.FirstOrDefault(d => d.RtId == step.Operand)?.RtName }));
            }

            return Api(result);
        }

        /// <summary>
        /// 删除指定任务
        /// </summary>
        /// <returns></returns>
        public ApiResult DeleteDelTask(List<int> ids)
        {
            ESDelTaskRepo repo = new ESDelTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);

            // Ids are deleted one at a time. Each id whose Delete returns false is reported
            // through EchoError with the repository's error.
            foreach (int id in ids)
            {
                if (!repo.Delete(id))
                {
                    EchoError(repo);
                }
            }
            // This sits after the loop, so one message covers the whole batch of deletions.
            Util.SendESMsg(thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone, "", "");//发送清除缓存的消息
            return Api();
        }

        /// <summary>
        /// 保存删除任务
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveDelTask()
        {
            int id = ConvertHelper.ToInt32(Request["id"]);
            // postJson carries the whole edited task. A new task uses the object itself, while an
            // update takes over only its Steps, Name and Schedule.
            var postJson = ConvertHelper.ToJsonObj<ESDelTask>(Request["postJson"]);

            ESDelTaskRepo repo = new ESDelTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);

            // A positive id loads the stored task so its creation fields survive the save. Id 0
            // has this object replaced by postJson in the branch below.
            ESDelTask task = id <= 0 ? new ESDelTask() : repo.GetOne(id);
            if (id == 0)
            {
                // The posted object becomes the task as it is, then gets its creation time, user
                // id and user name from the current login.
                task = postJson;
                task.CreTime = DateTime.Now;
                task.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                task.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            else
            {
                // Update stamps come from the same login info as the creation stamps, and the
                // stored creation fields are left untouched.
                task.UpdTime = DateTime.Now;
                task.UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                task.UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName;

                // Steps are replaced wholesale rather than merged: clearing first makes a step
                // removed in the editor disappear from the stored task.
                task.Steps.Clear();
                task.Steps.AddRange(postJson.Steps);
            }

            task.Name = postJson.Name;
            // HasSche is derived, not posted. Any Cycle other than tuNone marks the task as
            // scheduled: a daily cycle gives true, tuNone gives false.
            task.HasSche = (postJson.Schedule.Cycle == CESEnum_TimeUnit.tuNone) ? false : true;
            task.Schedule = postJson.Schedule;

            // Save takes task by ref, so the repository can replace the variable's instance during
            // the save.
            if (!repo.Save(ref task))
            {
                EchoError(repo);
            }

            Util.SendESMsg(thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone, "", "");//发送清除缓存的消息
            return Api();
        }
        #endregion 定时任务

        #region 定时重存任务
        /// <summary>
        /// 获取重存任务列表
        /// </summary>
        /// <returns></returns>
        public ApiResult GetAllResaveTask()
        {
            cTmpRepo tRepo = new cTmpRepo();
            tRepo.Connect(thisConn.m_stateForEsCore3);
            var oTmps = tRepo.GetAll();
            ESResaveTaskRepo repo = new ESResaveTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            // Only this task list feeds the response below.
            ESResaveTasks tasks = repo.GetAll();

            // Each row keeps just the list columns, and Steps becomes a count string with the 个
            // suffix: three steps give "3个".
            var result = tasks.Select(t => new { t.Id, t.Name, t.CronDesc, t.HasSche, Steps = t.Steps.Count + "个" });
            return Api(result);
        }

        /// <summary>
        /// 获取指定的重存任务
        /// </summary>
        /// <returns></returns>
        public ApiResult GetResaveTask()
        {
            int id = ConvertHelper.ToInt32(Request["id"]);
            ESResaveTaskRepo repo = new ESResaveTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            // The id is read from the request just as in GetDelTask.
            ESResaveTask task = repo.GetOne(id);

            cTmpRepo tRepo = new cTmpRepo();
            tRepo.Connect(st);
            // GetAll_WithoutWorkflow supplies the lookup list here. A step whose TableId is not
            // among the templates it returns gets a null TRtName.
            List<cTmp> ts = tRepo.GetAll_WithoutWorkflow().ToList();

            // Same flattened schedule shape as the delete task, so the client can share one
            // schedule editor for both kinds.
            var result = new
            {
                task.Id,
                Steps = new List<object>(),
                task.Name,
                Cycle = task.Schedule.Cycle,
                CycleNum = task.Schedule.CycleNum,
                Wks = task.Schedule.Wks,
                MonthDay = task.Schedule.MonthDay,
                TimesOneDay = task.Schedule.TimesOneDay,
                StartTime = task.Schedule.StartTime,
                EndTime = task.Schedule.EndTime,
                Interval = task.Schedule.Interval,
                ValUnit = task.Schedule.ValUnit,
                Months = task.Schedule.Months,
                CronDesc = task.Schedule.Cycle <= 0 ? "" : task.Schedule.Description(),
                BaseTime = task.Schedule.BaseTime,
                task.Schedule.CustomInterval,
                task.Schedule.CustomUnit,
                task.Schedule.Times
            };

            foreach (var step in task.Steps)
            {
                // Resave steps name their template by TableId, and the display name is stored
                // under TRtName. This differs from the Operand and OperandRtName pair used by
                // delete tasks.
                result.Steps.Add(Util.Mixin(step, new { TRtName = ts.FirstOrDefault(d => d.RtId == step.TableId)?.RtName }));
            }

            return Api(result);
        }

        /// <summary>
        /// 删除指定的重存任务
        /// </summary>
        /// <returns></returns>
        public ApiResult DeleteResaveTask(List<int> ids)
        {
            ESResaveTaskRepo repo = new ESResaveTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);

            // Each id is deleted separately, and a false result from Delete is passed to EchoError
            // with the repository.
            foreach (int id in ids)
            {
                if (!repo.Delete(id))
                {
                    EchoError(repo);
                }
            }
            // The message is sent once, after every id has been handled.
            Util.SendESMsg(thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone, "", "");//发送清除缓存的消息
            return Api();
        }

        /// <summary>
        /// 保存重存任务
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveResaveTask()
        {
            int id = ConvertHelper.ToInt32(Request["id"]);
            // The posted resave task provides Name, Schedule and, for updates, the replacement
            // Steps.
            var postJson = ConvertHelper.ToJsonObj<ESResaveTask>(Request["postJson"]);

            ESResaveTaskRepo repo = new ESResaveTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);

            // A positive id keeps the stored record so that CreTime, CreUid and CreUName are not
            // overwritten.
            ESResaveTask task = id <= 0 ? new ESResaveTask() : repo.GetOne(id);
            if (id == 0)
            {
                task = postJson;
                task.CreTime = DateTime.Now;
                task.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                task.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            else
            {
                task.UpdTime = DateTime.Now;
                task.UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                task.UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName;

                // Clearing before AddRange makes the stored step list match the posted one
                // exactly, including removals.
                task.Steps.Clear();
                task.Steps.AddRange(postJson.Steps);
            }

            task.Name = postJson.Name;
            // As with delete tasks, only Cycle decides HasSche; the other schedule fields play no
            // part.
            task.HasSche = (postJson.Schedule.Cycle == CESEnum_TimeUnit.tuNone) ? false : true;
            task.Schedule = postJson.Schedule;

            // The task is passed by ref, as Save requires.
            if (!repo.Save(ref task))
            {
                EchoError(repo);
            }

            Util.SendESMsg(thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone, "", "");//发送清除缓存的消息
            return Api();
        }
        #endregion

        #region 定时修复数据任务 自动化任务需求.4.3
        /// <summary>
        /// 获取定时修复数据任务列表
        /// </summary>
        /// <returns></returns>
        public ApiResult GetAllRepairDataTask()
        {
            cTmpRepo tRepo = new cTmpRepo();
            tRepo.Connect(thisConn.m_stateForEsCore3);
            var oTmps = tRepo.GetAll();
            ESRepairDataTaskRepo repo = new ESRepairDataTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            // The repair task list is projected the same way as the resave list.
            ESRepairDataTasks repDts = repo.GetAll();

            // For example, a repair task with two steps shows Steps as "2个".
            var result = repDts.Select(t => new { t.Id, t.Name, t.CronDesc, t.HasSche, Steps = t.Steps.Count + "个" });
            return Api(result);
        }

        /// <summary>
        /// 获取指定的修复数据任务
        /// </summary>
        /// <returns></returns>
        public ApiResult GetRepairDataTask()
        {
            int id = ConvertHelper.ToInt32(Request["id"]);
            ESRepairDataTaskRepo repo = new ESRepairDataTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            // GetOne loads the repair task by the requested id, and its Schedule and Steps feed
            // the result.
            ESRepairDataTask task = repo.GetOne(id);

            cTmpRepo tRepo = new cTmpRepo();
            tRepo.Connect(st);
            // This lookup uses GetAll, unlike GetResaveTask, which uses GetAll_WithoutWorkflow.
            List<cTmp> ts = tRepo.GetAll().ToList();

            var result = new
            {
                task.Id,
                Steps = new List<object>(),
                task.Name,
                Cycle = task.Schedule.Cycle,
                CycleNum = task.Schedule.CycleNum,
                Wks = task.Schedule.Wks,
                MonthDay = task.Schedule.MonthDay,
                TimesOneDay = task.Schedule.TimesOneDay,
                StartTime = task.Schedule.StartTime,
                EndTime = task.Schedule.EndTime,
                Interval = task.Schedule.Interval,
                ValUnit = task.Schedule.ValUnit,
                Months = task.Schedule.Months,
                CronDesc = task.Schedule.Cycle <= 0 ? "" : task.Schedule.Description(),
                BaseTime = task.Schedule.BaseTime,
                task.Schedule.CustomInterval,
                task.Schedule.CustomUnit,
                task.Schedule.Times
            };

            foreach (var step in task.Steps)
            {
                // Besides RtName, matched through the step's RtId, OpName carries step.Op cast to
                // int, so the client receives the enum as a number.
                result.Steps.Add(Util.Mixin(step, new { RtName = ts.FirstOrDefault(d => d.RtId == step.RtId)?.RtName,OpName=(int)step.Op }));
            }

            return Api(result);
        }

        /// <summary>
        /// 删除指定的修复数据任务
        /// </summary>
        /// <returns></returns>
        public ApiResult DeleteRepairDataTask(List<int> ids)
        {
            ESRepairDataTaskRepo repo = new ESRepairDataTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);

            // Each failed Delete is reported through EchoError. The cache message below is sent
            // after the loop.
            foreach (int id in ids)
            {
                if (!repo.Delete(id))
                {
                    EchoError(repo);
                }
            }
            Util.SendESMsg(thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone, "", "");//发送清除缓存的消息
            return Api();
        }

        /// <summary>
        /// 保存修复数据任务
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveRepairDataTask()
        {
            int id = ConvertHelper.ToInt32(Request["id"]);
            var postJson = ConvertHelper.ToJsonObj<ESRepairDataTask>(Request["postJson"]);

            ESRepairDataTaskRepo repo = new ESRepairDataTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);

            // For a positive id the stored repair task is loaded first, so only the fields set
            // below change.
            ESRepairDataTask task = id <= 0 ? new ESRepairDataTask() : repo.GetOne(id);
            if (id == 0)
            {
                task = postJson;
                task.CreTime = DateTime.Now;
                task.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                task.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            else
            {
                task.UpdTime = DateTime.Now;
                task.UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                task.UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName;

                // Repair steps are replaced as a whole from the posted list.
                task.Steps.Clear();
                task.Steps.AddRange(postJson.Steps);
            }

            task.Name = postJson.Name;
            // HasSche is true whenever the posted Cycle is anything other than tuNone.
            task.HasSche = (postJson.Schedule.Cycle == CESEnum_TimeUnit.tuNone) ? false : true;
            task.Schedule = postJson.Schedule;

            // If the save fails, the repository's error is reported through EchoError.
            if (!repo.Save(ref task))
            {
                EchoError(repo);
            }

            Util.SendESMsg(thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone, "", "");//发送清除缓存的消息
            return Api();
        }
        #endregion

        #region 定时割接数据任务 自动化任务需求.4.2
        /// <summary>
        /// 获取定时割接数据任务列表
        /// </summary>
        /// <returns></returns>
        public ApiResult GetAllInitDataTask()
        {
            cTmpRepo tRepo = new cTmpRepo();
            tRepo.Connect(thisConn.m_stateForEsCore3);
            var oTmps = tRepo.GetAll();
            ESInitDataTaskRepo repo = new ESInitDataTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            ESInitDataTasks initDts = repo.GetAll();

            // An init task targets a single template, so each row shows that template's name
            // instead of a step count. When no template in oTmps has the task's RtId, the name
            // falls back to the text 已删除 (deleted).
            var result = initDts.Select(t => new
            {
                t.Id,
                t.Name,
                CronDesc = t.CronDesc ,
                t.HasSche,
                RtName = oTmps.FirstOrDefault(s => s.RtId == t.RtId)?.RtName ?? "已删除"
            });
            return Api(result);
        }

        /// <summary>
        /// 获取指定的割接数据任务
        /// </summary>
        /// <returns></returns>
        public ApiResult GetInitDataTask()
        {
            int id = ConvertHelper.ToInt32(Request["id"]);
            ESInitDataTaskRepo repo = new ESInitDataTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            // The task's RtId decides which single template is loaded next.
            ESInitDataTask task = repo.GetOne(id);

            cTmpRepo tRepo = new cTmpRepo();
            tRepo.Connect(st);
            // The template is fetched by the task's RtId, and its RtId and RtName go into the
            // result.
            cTmp t = tRepo.GetOne(task.RtId);

            // Besides the flattened schedule, the result carries HowToShow, the text ShowDesc
            // builds from the task, and the raw XmlData for editing.
            var result = new { task.Id, task.Name, Cycle = task.Schedule.Cycle, CycleNum = task.Schedule.CycleNum, Wks = task.Schedule.Wks, MonthDay = task.Schedule.MonthDay, TimesOneDay = task.Schedule.TimesOneDay, StartTime = task.Schedule.StartTime, EndTime = task.Schedule.EndTime, Interval = task.Schedule.Interval, ValUnit = task.Schedule.ValUnit, Months = task.Schedule.Months, CronDesc = task.Schedule.Cycle <= 0 ? "" : task.Schedule.Description(), BaseTime = task.Schedule.BaseTime,  task.Schedule.CustomInterval, task.Schedule.CustomUnit, task.Schedule.Times, t.RtId, t.RtName,HowToShow= task.ShowDesc(), task.XmlData };

            return Api(result);
        }

        /// <summary>
        /// 刷新数据对应列
        /// </summary>
        /// <returns></returns>
        public ApiResult RefreshInitDataTaskDesc()
        {
            // A throwaway task exists only to run ShowDesc on XML the client is still editing;
            // nothing is loaded or saved.
            ESInitDataTask task  = new ESInitDataTask();
            // xmlData arrives URL-encoded and holds a JSON string, so it is decoded first and then
            // parsed into a plain string.
            task.XmlData = ConvertHelper.ToJsonObj<string>(HttpUtility.UrlDecode(Request["xmlData"]));

            string result = task.ShowDesc();

            return Api(result);
        }

        /// <summary>
        /// 删除指定的割接数据任务
        /// </summary>
        /// <returns></returns>
        public ApiResult DeleteInitDataTask(List<int> ids)
        {
            ESInitDataTaskRepo repo = new ESInitDataTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);

            foreach (int id in ids)
            {
                if (!repo.Delete(id))
                {
                    EchoError(repo);
                }
            }
            Util.SendESMsg(thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone, "", "");//发送清除缓存的消息
            return Api();
        }

        /// <summary>
        /// 保存割接数据任务
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveInitDataTask()
        {
            int id = ConvertHelper.ToInt32(Request["id"]);
            // Unlike the other save handlers, this one URL-decodes the posted JSON before parsing
            // it.
            var postJson = ConvertHelper.ToJsonObj<ESInitDataTask>(HttpUtility.UrlDecode(Request["postJson"]));

            ESInitDataTaskRepo repo = new ESInitDataTaskRepo();
            repo.Connect(thisConn.m_stateForEsCore3);

            ESInitDataTask task = id <= 0 ? new ESInitDataTask() : repo.GetOne(id);
            if (id == 0)
            {

                task = postJson;
                task.CreTime = DateTime.Now;
                task.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                task.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            else
            {
                // Updates keep the stored creation fields. Init tasks have no step list to
                // replace, so the assignments below carry all the changes.
                task.UpdTime = DateTime.Now;
                task.UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                task.UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName;

            }

            task.Name = postJson.Name;
            task.HasSche = (postJson.Schedule.Cycle == CESEnum_TimeUnit.tuNone) ? false : true;
            task.Schedule = postJson.Schedule;
            // The target template is taken from the post on both paths, so editing can move the
            // task to another template.
            task.RtId = postJson.RtId;
            // XmlData is URL-decoded once more after the whole payload was decoded above, and the
            // result of that second decoding is what gets stored.
            task.XmlData = HttpUtility.UrlDecode(postJson.XmlData);

            if (!repo.Save(ref task))
            {
                EchoError(repo);
            }

            Util.SendESMsg(thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone, "", "");//发送清除缓存的消息
            return Api();
        }
        #endregion

        #region 定时任务集中管理
        /// <summary>
        /// 启用、禁用定时任务
        /// </summary>
        /// <returns></returns>
        public ApiResult SetTaskEnable(List<int> ids, bool enable)
        {
            // ESAutoTaskRepo is not tied to one of the four task kinds above, so this handler
            // enables or disables tasks by id alone.
            ESAutoTaskRepo repo = new ESAutoTaskRepo();
            repo.Connect(st);
            foreach (int id in ids)
            {
                // Each id whose SetEnable returns false is reported through EchoError.
                if (!repo.SetEnable(id, enable))
                {
                    EchoError(repo);
                }
            }
            Util.SendESMsg(st, CESEnum_IMesop.esopNone, "", "");//发送清除缓存的消息
            return Api();
        }

        /// <summary>
        /// 立即执行定时任务
        /// </summary>
        /// <returns></returns>
        public ApiResult ExecTask(int id)
        {
            ESAutoTaskRepo repo = new ESAutoTaskRepo();
            repo.Connect(st);
            // The auto-task record is read for its TaskType, and each branch passes the same id to
            // a repository for that type.
            ESAutoTask task = repo.GetOne(id);

            EsWeb.Utility.ESWebBook book = new EsWeb.Utility.ESWebBook();
            // book connects to the server and port in st before the switch, and every branch that
            // calls it uses this connection.
            book.conn(st.server, st.port);
            string err = "";
            switch (task.TaskType)
            {
                case CESEnum_AutoTaskType.AutoFill:
                    ESAFPlanRepo ESAFPlanRepo = new ESAFPlanRepo();
                    ESAFPlanRepo.Connect(st);
                    // GetOnePlan is keyed by the task id. The plan's RtIds is a comma-separated
                    // list: "5,8" starts one NewCase for template 5 and one for 8, each with the
                    // plan's UserId and ValidNotNull setting.
                    ESAFPlan Plan=ESAFPlanRepo.GetOnePlan(id);
                    foreach (string s in Plan.RtIds.Split(','))
                    {
                        if (!book.NewCase(st.db, s, Plan.UserId, ref err, "", st.loginInfo.appId, Plan.ValidNotNull, false, false, 0))
                        {
                            // A failed case reports the book's error number and text rather than a
                            // repository error.
                            EchoError(book.errNumber(), book.errDesc());
                        }
                    }
                    break;
                case CESEnum_AutoTaskType.DelData:
                    ESDelTaskRepo ESDelTaskRepo = new ESDelTaskRepo();
                    ESDelTaskRepo.Connect(st);
                    ESDelTask ESDel = null;
                    // The repository's Execute carries out the deletion for this id, and ESDel is
                    // passed by ref for it to fill.
                    if (!ESDelTaskRepo.Execute(id, ref ESDel))
                    {
                        EchoError(ESDelTaskRepo);
                    }
                    break;
                case CESEnum_AutoTaskType.WfDeadline:
                    break;
                case CESEnum_AutoTaskType.AppSync:
                    break;
                    break;
                case CESEnum_AutoTaskType.TmpRmd:
                    break;
                    break;
                case CESEnum_AutoTaskType.RepairData:
                    cTmpRmdRepo cTmpRmdRepo = new cTmpRmdRepo();
                    cTmpRmdRepo.Connect(st);
                    cTmpRmd cTmpRmd = null;
                    int cCount = 0;
                    if (!cTmpRmdRepo.QrySchedule(id,ref cCount, ref cTmpRmd))
                    {
                        EchoError(cTmpRmdRepo);
                    }
                    break;
                case CESEnum_AutoTaskType.Resave:
                    string rcIds = "";
                    ESResaveTaskRepo ESResaveTaskRepo = new ESResaveTaskRepo();
                    ESResaveTaskRepo.Connect(st);
                    ESResaveTask ESResave = null;

                    // GetResaveRcIds fills rcIds with the records to resave as one string, which
                    // ReSave then receives whole.
                    if (!ESResaveTaskRepo.GetResaveRcIds(id, ref ESResave, ref rcIds))
                    {
                        EchoError(ESResaveTaskRepo);
                    }

                    if (!string.IsNullOrEmpty(rcIds))
                    {
                        // A failed resave is recorded through BrthFileMgr with the ids, the
                        // current time and the book's error text instead of EchoError.
                        if (!book.ReSave(st.db, rcIds, 1, st.loginInfo.appId))
                        {
                            BrthFileMgr.Instance_.AddBrokenFile(rcIds, ESBasic.Helpers.DateTimeHelper.Now, "执行定时重新归档错误，rcid:" + rcIds + "   " + book.errDesc());
                        }
                    }
                    else
                    {
                        // With no ids there is nothing to resave, and the message comes from
                        // ResourceExternal.LoadResString under key R84732.
                        EchoError(-1, ResourceExternal.LoadResString("R84732", "没有需要重存的表单"));
                    }
                    break;
                case CESEnum_AutoTaskType.InitData:
                    ESInitDataTaskRepo ESInitRepo = new ESInitDataTaskRepo();
                    ESInitRepo.Connect(st);
                    ESInitDataTask ESInit = ESInitRepo.GetOne(id);

                    // The init task supplies the template RtId and the XmlData mapping passed to
                    // book.InitData, and a false result reports the book's error.
                    if (!book.InitData(st.db, 1, ESInit.RtId, ESInit.XmlData, st.loginInfo.appId))
                    {
                        EchoError(book.errNumber(), book.errDesc());
                    }
                    break;

                    ESRepairDataTaskRepo RepairDataTaskRepo = new ESRepairDataTaskRepo();
                    RepairDataTaskRepo.Connect(st);
                    ESRepairDataTask RepairData = null;
                    if (!RepairDataTaskRepo.Execute(id, ref RepairData))
                    {
                        EchoError(RepairDataTaskRepo.ErrNumber, RepairDataTaskRepo.ErrDescription);
                    }
                    break;
            }
            return Api();
        }
        #endregion

        #region 外链
        /// <summary>
        /// 获取外链列表
        /// </summary>
        /// <returns></returns>
        public ApiResult GetOutLinkList()
        {
            ESOuterLinkRepo repo = new ESOuterLinkRepo();
            repo.Connect(st);
            // Every external link is returned, unfiltered.
            ESOuterLinks list = repo.GetAll();

            return Api(list);
        }

        /// <summary>
        /// 获取指定外链
        /// </summary>
        /// <returns></returns>
        public ApiResult GetOutLink(int id)
        {
            ESOuterLinkRepo repo = new ESOuterLinkRepo();
            repo.Connect(st);
            ESOuterLink link = new ESOuterLink();
            // An id of 0 or below means a new link: the blank object goes back with IfOpen and
            // IfShow already true as form defaults.
            if (id > 0)
            {
                link = repo.GetOne(id);
            }
            else
            {
                link.IfOpen = true;
                link.IfShow = true;
            }

            return Api(link);
        }

        /// <summary>
        /// 保存指定外链
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveOutLink(int id)
        {
            ESOuterLink postJson = ConvertHelper.ToJsonObj<ESOuterLink>(Request["postJson"]);
            // The suffix is appended before the branch, so both the add and the update path store
            // it.
            postJson.Paras += "|1";//缓存重构编译时就缓存

            ESOuterLinkRepo repo = new ESOuterLinkRepo();
            repo.Connect(st);

            if (id > 0)
            {
                // Updates copy only the editable fields onto the stored link, so any other stored
                // field keeps its value.
                ESOuterLink link = repo.GetOne(id);
                link.Acl = postJson.Acl;
                link.ClassId = postJson.ClassId;
                link.Desc = postJson.Desc;
                link.IfOpen = postJson.IfOpen;
                link.IfShow = postJson.IfShow;
                link.Name = postJson.Name;
                link.Paras = postJson.Paras;
                link.Path = postJson.Path;
                link.Url = postJson.Url;
                if (!repo.Update(link))
                {
                    EchoError(repo);
                }
            }
            else
            {
                // For a new link the posted object, with its extended Paras, is stored as is.
                if (!repo.Add(postJson))
                {
                    EchoError(repo);
                }
            }

            return Api();
        }

        /// <summary>
        /// 删除指定外链
        /// </summary>
        /// <returns></returns>
        public ApiResult DelOutLink(string ids)
        {
            // A null, empty or whitespace ids string skips the repository entirely and still
            // returns success.
            if (!string.IsNullOrWhiteSpace(ids))
            {
                ESOuterLinkRepo repo = new ESOuterLinkRepo();
                repo.Connect(st);
                // ids is comma-separated: "4,9" deletes link 4 and then link 9, and each failed
                // Delete goes to EchoError.
                foreach (int id in ConvertHelper.ToInt32Array(ids, ','))
                {
                    if (!repo.Delete(id))
                    {
                        EchoError(repo);
                    }
                }
            }

            return Api();
        }
        #endregion 
    }
}
