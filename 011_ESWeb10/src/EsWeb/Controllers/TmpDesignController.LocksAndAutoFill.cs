/*
 * Handles the workflow designer's template requests: it checks a workflow being edited, deletes
 * and copies workflow tasks and lines, and toggles a workflow on or off. It also stores and
 * returns a template's lock, delete-lock and hide expressions, its automatic notice, its auto-fill
 * plan and its delete-task settings. Most actions read their inputs from Request, connect a
 * repository with thisConn.m_stateForEsCore3, load or change one record, and answer through Api.
 * Actions that change a template or workflow call CacheHelper.ClearTmpCache on its rtId
 * afterwards. DeleteTask and DeleteRoute are shared helpers: they change the in-memory workflow
 * and its WFGraphic together, and they report errors through errMsg.
 */
using EsWeb.Models;
using EsWeb.Utility;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Mvc;
using System.Xml;


namespace EsWeb.Controllers
{
    /// <summary>
    /// 流程控制器
    /// </summary>
    public partial class TmpDesignController : BaseApiController
    {
        /// <summary>
        /// 检测起始任务能否驳回及流程是否成环
        /// </summary>
        /// <returns></returns>
        public ApiResult CheckTaskBy()
        {
            // wfJson, wtJson and graphic arrive URL-encoded, so each one is decoded before it is
            // parsed as JSON.
            cWorkflow wf = ConvertHelper.ToJsonObj<cWorkflow>(HttpUtility.UrlDecode(Request["wfJson"]));
            List<Web_WfTask> wfTasks = ConvertHelper.ToJsonObj<List<Web_WfTask>>(HttpUtility.UrlDecode(Request["wtJson"]));
            WFGraphic graphic = ConvertHelper.ToJsonObj<WFGraphic>(HttpUtility.UrlDecode(Request["graphic"]));
            int pId = ConvertHelper.ToInt32(Request["pId"]);
            string rtId = Request["rtId"];

            cWorkflowRepo m_oRepo = new cWorkflowRepo();
            m_oRepo.Connect( thisConn.m_stateForEsCore3);
            // A pId other than zero loads the stored workflow. Otherwise the posted wf object
            // itself becomes wfProc. Only a positive pId takes the merge branch below; any other
            // value rebuilds links and tasks from the posted data.
            cWorkflow wfProc = pId != 0 ? m_oRepo.GetOne(pId) : wf;//从后台获取当前流程信息

            if (pId > 0)
            {
                if (wfProc == null) EchoError(m_oRepo);
                // The stored links are replaced by the posted links, keyed by ShapeName, so the
                // check sees the links as they are drawn in the designer.
                wfProc.Links.Clear();
                foreach (cWfLink link in wf.Links)//附值 所有节点
                {
                    wfProc.Links.Add(link.ShapeName, link);
                }

                foreach (Web_WfTask wtask in wfTasks)//附值 有待修改的任务节点
                {
                    // A task that has no saved parent (PId 0) and is flagged deleted has nothing
                    // stored to keep, so it is skipped.
                    if (wtask.PId == 0 && wtask.IfDel)
                        continue;

                    // Posted tasks are matched to stored ones by TId. A new task (TId 0), or a TId
                    // that is not found, gets a fresh cWfTask.
                    cWfTask oldTask = (wtask.TId != 0) ? wfProc.Tasks.FirstOrDefault(p => p.TId == wtask.TId) : new cWfTask();
                    if (oldTask == null) oldTask = new cWfTask();

                    // oldName is set only when the task is renamed. It records the key the task is
                    // stored under now, so that key can be removed after Bind applies the new
                    // name.
                    string oldName = "";
                    if (wtask.TName != oldTask.TName)
                    {
                        oldName = oldTask.TName;
                        // Deleted tasks are keyed by name plus shape plus TId, so they cannot
                        // clash with a live task of the same name. For example, "Approve", shape
                        // "S3" and TId 12 give the key "ApproveS312".
                        if (oldTask.IfDel) oldName += oldTask.ShapeName + oldTask.TId;
                    }

                    // Bind takes oldTask by ref, so whatever object it leaves there is the one
                    // stored below.
                    wtask.Bind(ref oldTask);
                    if (wtask.TId == 0)
                    {
                        string key = oldTask.TName;
                        // The Remove on this line runs whether or not the task is deleted, so any
                        // entry already under the key is dropped before the new task is added.
                        if (oldTask.IfDel) key += oldTask.ShapeName + oldTask.TId; wfProc.Tasks.Remove(key);
                        wfProc.Tasks.Add(key, oldTask);
                    }
                    // A saved task that was renamed is moved from its old key to its new one. A
                    // saved task that kept its name stays under its existing entry.
                    if (wtask.TId > 0 && !string.IsNullOrWhiteSpace(oldName))
                    {
                        string key = oldTask.TName;
                        if (oldTask.IfDel) key += oldTask.ShapeName + oldTask.TId;
                        wfProc.Tasks.Remove(oldName);
                        wfProc.Tasks.Add(key, oldTask);
                    }
                }
            }
            else
            {
                // When pId is 0, wfProc and wf are the same object. The links are copied out first
                // because clearing wfProc.Links would otherwise empty the list being read.
                List<cWfLink> links = new List<cWfLink>();
                foreach (cWfLink link in wf.Links) links.Add(link);
                wfProc.Links.Clear();
                foreach (cWfLink link in links)
                {
                    wfProc.Links.Add(link.ShapeName, link);
                }
                // In this branch the tasks are rebuilt only from the posted list, using the same
                // key rule as above.
                wfProc.Tasks.Clear();
                foreach (Web_WfTask wtask in wfTasks)//附值 有待修改的任务节点
                {
                    if (wtask.PId == 0 && wtask.IfDel)
                        continue;

                    cWfTask oTmpTask = new cWfTask();
                    wtask.Bind(ref oTmpTask);

                    string key = oTmpTask.TName;
                    if (oTmpTask.IfDel) key += oTmpTask.ShapeName + oTmpTask.TId;

                    wfProc.Tasks.Add(key, oTmpTask);

                }
            }

            // These header fields come from the posted workflow in both branches.
            wfProc.ShowSelf = wf.ShowSelf;
            wfProc.PDesc = wf.PDesc;
            wfProc.PName = wf.PName;
            wfProc.SelfAcl = wf.SelfAcl;
            wfProc.RtId = wf.RtId;

            // The designer graphic is stored on the workflow as XML for the checks that follow.
            wfProc.Graphic = graphic.ToXmlString();

            string startTask = Request["startTask"];
            string endTask = Request["endTask"];
            string startName = Request["startName"];

            m_oRepo.Connect( thisConn.m_stateForEsCore3);
            //检测起始任务是否能驳回到
            bool ret = m_oRepo.CheckTaskBy(wfProc, startTask, true, CESEnum_wftaskCoManner.parallel);
            // The end task is checked only when the start-task check returns true. Both checks
            // must return true before error R84110 is returned with the start task's display name.
            if (ret)
            {
                bool ret2 = m_oRepo.CheckTaskBy(wfProc, endTask, false, CESEnum_wftaskCoManner.unknown, CESEnum_wfTaskType.TermTask);
                if (ret2) return Api(-1, string.Format(mRm.GetString("R84110"), startName));
            }

            // A false result from CheckCycle between the start and end tasks returns error R84111.
            // Api() with no arguments signals success.
            if (!wfProc.CheckCycle(startTask, endTask))
            {
                return Api(-1, mRm.GetString("R84111"));
            }

            return Api();
        }

        public ApiResult GetTmpWithWF()
        {
            cTmpRepo m_oRepo = new cTmpRepo();
            m_oRepo.Connect( thisConn.m_stateForEsCore3);

            cTmps tmps = new cTmps();
            // Authorized admins get every template together with its workflow. Any other user gets
            // only the list GetAllForDesigner returns for their userId.
            if(thisConn.m_stateForEsCore3.loginInfo.isAuthAdmin)
            {
                tmps = m_oRepo.GetAll_WithWorkflow();
            }
            else
            {
                tmps = m_oRepo.GetAllForDesigner(thisConn.m_stateForEsCore3.loginInfo.userId);
            }

            return Api(tmps);
        }

        /// <summary>
        /// 删除任务
        /// </summary>
        /// <param name="m_oRepo"></param>
        /// <param name="m_oProc"></param>
        /// <param name="shapeName"></param>
        /// <param name="graphic"></param>
        /// <param name="errMsg"></param>
        /// <returns></returns>
        bool DeleteTask(cWorkflowRepo m_oRepo, cWorkflow m_oProc, string shapeName, WFGraphic graphic, ref string errMsg)
        {
            // The task is found by its shape key.
            cWfTask oTask = m_oProc.FindTask(shapeName);
            bool bb = true;
            if (oTask != null)
            {
                // Only a saved task (TId not 0) is checked with CheckDoExist. If that returns
                // true, the deletion is refused with R84112, the task name and the repository's
                // detail text.
                if (oTask.TId != 0)
                {
                    string errMsg1 = "";
                    if (m_oRepo.CheckDoExist(oTask.TId, ref errMsg1))
                    {
                        errMsg = string.Format(mRm.GetString("R84112"), oTask.TName) + "\r\n" + errMsg1;
                        return false;
                    }
                }
                // bb holds the model's deletion result, and that result is returned at the end
                // unless a line deletion fails first.
                bb = m_oProc.DeleteTask(oTask.TName);
                //当删除任务的时候，应把删除的任务的信息保存起来，而不是简单的把任务删除。之前的做法会导致再次连线的时候把删除的任务当成新的任务
                //连线存储不用像任务存储那样做，存储时按顺序遍历的，就算把删除的任务的连线不删除，存储和连线速度并不会有受影响
                if (oTask.TId != 0)
                {
                    // The task is re-added flagged IfDel, so the model keeps it under the
                    // deleted-task key described in CheckTaskBy.
                    oTask.IfDel = true;
                    m_oProc.AddTask(oTask);
                }
            }

            WFShape shape = graphic.shapes.FirstOrDefault(t => t.key == shapeName);
            // shape.lines lists the keys of the lines attached to the shape, separated by commas.
            // Each line is deleted, and the first failure stops the loop and returns false with
            // errMsg set.
            if (shape != null && shape.lines != "")
            {
                foreach (string line in shape.lines.Split(','))
                {
                    if (!DeleteRoute(m_oProc, line, graphic, ref errMsg))
                        return false;
                }
            }
            // The shape is removed from the graphic only after its lines have been removed.
            graphic.shapes.Remove(shape);

            // The template cache for the workflow's RtId is cleared so later reads see the change.
            CacheHelper.ClearTmpCache(m_oProc.RtId, st, this.Cache, 0, true);
            return bb;
        }

        /// <summary>
        /// 删除连线
        /// </summary>
        /// <param name="m_oProc"></param>
        /// <param name="shapeName"></param>
        /// <param name="graphic"></param>
        /// <param name="errMsg"></param>
        /// <returns></returns>
        bool DeleteRoute(cWorkflow m_oProc, string shapeName, WFGraphic graphic, ref string errMsg)
        {
            try
            {
                // The line is removed from the graphic and the cache is cleared before the model
                // route is deleted. If the model deletion throws, the message plus R84113 goes
                // into errMsg and the method returns false.
                WFLine fLine = graphic.lines.FirstOrDefault(t => t.key == shapeName);
                if (fLine != null) graphic.lines.Remove(fLine);

                CacheHelper.ClearTmpCache(m_oProc.RtId, st, this.Cache, 0, true);

                return m_oProc.DeleteRoute(shapeName);
            }
            catch (System.Exception exc)
            {
                errMsg = exc.Message + mRm.GetString("R84113");
                return false;
            }
        }

        /// <summary>
        /// 复制流程
        /// </summary>
        /// <returns></returns>
        public ApiResult CopyWorkFlow()
        {
            string rtId = Request["rtId"];
            string cpyRtId = Request["cpyRtId"];
            cWorkflowRepo m_oRepo = new cWorkflowRepo();
            m_oRepo.Connect( thisConn.m_stateForEsCore3);
            // The source workflow and the target workflow are loaded with different option flags.
            // The target is then given cpyRtId as its RtId.
            cWorkflow m_oSource = m_oRepo.GetOne(rtId, true, false, true, false);
            cWorkflow m_oTarget = m_oRepo.GetOne(cpyRtId, false, false, false, false);

            string errMsg = "";
            m_oTarget.RtId = cpyRtId;

            WFGraphic graphic = null;

            //清除目标流程图上所有内容
            if (m_oSource != null)
            {
                // These steps work on the loaded source object and on the graphic parsed from its
                // Graphic. Every task not already flagged deleted and every link is removed from
                // them.
                string tasks = "", lines = "";

                graphic = WFGraphic.FromXmlString(m_oSource.Graphic);

                foreach (cWfTask task in m_oSource.Tasks)
                {
                    if (task.IfDel) continue;
                    // Shape names are collected into a comma list before any deletion. DeleteTask
                    // changes the Tasks collection by removing entries and re-adding flagged ones,
                    // so it must not run while that collection is being enumerated.
                    Pubfunc.f_appItemToList(task.ShapeName, ref tasks, ",", false);
                }

                if (!string.IsNullOrWhiteSpace(tasks))
                {
                    foreach (string task in tasks.Split(','))
                    {
                        // The first task that cannot be deleted (for example, one that
                        // CheckDoExist reports) ends the copy with that error.
                        if (!this.DeleteTask(m_oRepo, m_oSource, task, graphic, ref errMsg))
                            return Api(-1, errMsg);
                    }
                }

                foreach (cWfLink l in m_oSource.Links)
                {
                    // Link keys are also collected first, because DeleteRoute changes the
                    // workflow's links.
                    Pubfunc.f_appItemToList(l.ShapeName, ref lines, ",", false);
                }

                if (!string.IsNullOrWhiteSpace(lines))
                {
                    foreach (string line in lines.Split(','))
                    {
                        if (!this.DeleteRoute(m_oSource, line, graphic, ref errMsg))
                            return Api(-1, errMsg);
                    }
                }
            }
            //清除目标流程图上所有内容 结束

            if (!WorkFlowCopy.CopyTasks(m_oRepo, m_oTarget, ref m_oSource, ref errMsg)) 
                return Api(-1, errMsg);

            //已拷贝
            graphic = WFGraphic.FromXmlString(m_oTarget.Graphic);
            CacheHelper.ClearTmpCache(cpyRtId, st, this.Cache, 0, true);

            // CopyTasks receives m_oSource by ref, so the wf returned is whatever object that call
            // leaves there. The graphic is re-parsed from the target's Graphic, and the target
            // rtId's cache is cleared.
            return Api(new { wf = m_oSource, graphic = graphic});
        }

        /// <summary>
        /// 流程启禁用
        /// </summary>
        /// <returns></returns>
        public ApiResult WfEnable()
        {
            string rtId = Request["rtId"];
            bool enable = ConvertHelper.ToBoolean(Request["enable"]);

            cWorkflowRepo m_oRepo = new cWorkflowRepo();
            m_oRepo.Connect( thisConn.m_stateForEsCore3);
            // On failure the repository's ErrDescription is returned. The cache is cleared only
            // after a successful switch.
            if (!m_oRepo.WfEnable(rtId, enable)) return Api(-1, m_oRepo.ErrDescription);

            CacheHelper.ClearTmpCache(rtId, st, null, 0, true);
            return Api();
        }

        /// <summary>
        /// 保存表达式
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveTmpLockExp()
        {
            string rtId = Request["RtId"];
            cTmpRepo m_oRepo = new cTmpRepo();
            m_oRepo.Connect( thisConn.m_stateForEsCore3);
            cTmp tmp = m_oRepo.GetOne(rtId, CESEnum_KeyName.esById, false, false);
            if (tmp == null) EchoError(m_oRepo);

            // The expression flag and text for locking edits and for locking deletion are stored
            // separately.
            tmp.IfLockByExp = ConvertHelper.ToBoolean(Request["IfLockByExp"]);
            tmp.LockExpText = Request["LockExpText"];

            tmp.IfLockDeleteByExp = ConvertHelper.ToBoolean(Request["IfLockDeleteByExp"]);
            tmp.LockDeleteExpText = Request["LockDeleteExpText"];

            List<LinkCondParam> joinCond = ConvertHelper.ToJsonObj<List<LinkCondParam>>(Request["conds"]);
            List<RulesDsModel> dts = ConvertHelper.ToJsonObj<List<RulesDsModel>>(Request["dts"]);
            // The posted data-source list is flattened to a comma-separated string of Ids, which
            // ClearNotUseDataSource then prunes in place.
            string tmpLockDts = string.Join(",", dts.Select(t=>t.Id));

            // The join conditions are serialized to XML here for pruning, and again below for
            // storage.
            ClearNotUseDataSource(tmp.LockExpText,LinkCondParam.ToXml(joinCond),ref tmpLockDts);

            List<LinkCondParam> joinCond_del = ConvertHelper.ToJsonObj<List<LinkCondParam>>(Request["conds_del"]);
            List<RulesDsModel> dts_del = ConvertHelper.ToJsonObj<List<RulesDsModel>>(Request["dts_del"]);
            string tmpLockDeleteDts = string.Join(",", dts_del.Select(t => t.Id));

            ClearNotUseDataSource(tmp.LockDeleteExpText,LinkCondParam.ToXml(joinCond_del),ref tmpLockDeleteDts);

            tmp.LockJoinCond = LinkCondParam.ToXml(joinCond);
            tmp.LockDeleteJoinCond = LinkCondParam.ToXml(joinCond_del);

            tmp.LockDts = tmpLockDts;
            tmp.LockDeleteDts = tmpLockDeleteDts;

            // UpdateProp takes the template by ref and saves all the lock fields together.
            if (!m_oRepo.UpdateProp(ref tmp)) EchoError(m_oRepo);

            return Api();
        }
        
        /// <summary>
        /// 保存表达式
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveTmpHidExp()
        {
            string rtId = Request["RtId"];
            cTmpRepo m_oRepo = new cTmpRepo();
            m_oRepo.Connect( thisConn.m_stateForEsCore3);
            cTmp tmp = m_oRepo.GetOne(rtId, CESEnum_KeyName.esById, false, false);
            if (tmp == null) EchoError(m_oRepo);

            // Hide rules follow the same pattern as the lock rules, with one expression, one
            // join-condition set and one data-source list.
            tmp.IfHidByExp = ConvertHelper.ToBoolean(Request["IfHidByExp"]);
            tmp.HidExpText = Request["HidExpText"];

            List<LinkCondParam> joinCond = ConvertHelper.ToJsonObj<List<LinkCondParam>>(Request["conds"]);
            List<RulesDsModel> dts = ConvertHelper.ToJsonObj<List<RulesDsModel>>(Request["dts"]);
            string tmpHidDts = string.Join(",", dts.Select(t => t.Id));

            // Data sources that are used neither in the hide expression nor in any join condition
            // are dropped before saving.
            ClearNotUseDataSource(tmp.HidExpText, LinkCondParam.ToXml(joinCond), ref tmpHidDts);

            tmp.HidJoinCond = LinkCondParam.ToXml(joinCond);
            tmp.HidDts = tmpHidDts;

            if (!m_oRepo.UpdateProp(ref tmp)) EchoError(m_oRepo);

            return Api();
        }

        /// <summary>
        /// 锁定规则
        /// </summary>
        /// <returns></returns>
        public ApiResult GetLockInfo()
        {
            string rtId = Request["rtId"];
            cTmpRepo m_oRepo = new cTmpRepo();
            m_oRepo.Connect( thisConn.m_stateForEsCore3);
            cTmp tmp = m_oRepo.GetOne(rtId, CESEnum_KeyName.esById, false, false);
            ESDBTables dts = new ESDBTables();
            ESDBTableRepo tableRepo = new ESDBTableRepo();
            tableRepo.Connect( thisConn.m_stateForEsCore3);

            // The stored Ids are comma-separated. Each Id is looked up on its own, and an Id whose
            // lookup returns null is left out of the result.
            string[] LockDts = tmp.LockDts.Split(',');

            foreach(string id in LockDts)
            {
                ESDBTable dts_temp = tableRepo.GetOne(id);
                if (dts_temp != null) dts.Add(dts_temp);
            }

            ESDBTables dtsDelete = new ESDBTables();
            string[] LockDeleteDts = tmp.LockDeleteDts.Split(',');
            foreach (string id in LockDeleteDts)
            {
                ESDBTable dts_temp = tableRepo.GetOne(id);
                if (dts_temp != null) dtsDelete.Add(dts_temp);
            }

            // The join conditions are stored as XML and are parsed back into lists for the
            // designer.
            List<LinkCondParam> lock_cond = LinkCondParam.FromXml(tmp.LockJoinCond);
            List<LinkCondParam> lock_delete_cond = LinkCondParam.FromXml(tmp.LockDeleteJoinCond);

            return Api(new
            {
                ifLockByExp = tmp.IfLockByExp,
                LockExpText = tmp.LockExpText,
                ifLockDeleteByExp = tmp.IfLockDeleteByExp,
                LockDeleteExpText = tmp.LockDeleteExpText,
                dts = dts,
                dts_del = dtsDelete,
                lock_cond = lock_cond,
                lock_del_cond = lock_delete_cond,
            });
        }

        /// <summary>
        /// 隐藏规则
        /// </summary>
        /// <returns></returns>
        public ApiResult GetHidInfo()
        {
            string rtId = Request["rtId"];
            cTmpRepo m_oRepo = new cTmpRepo();
            m_oRepo.Connect( thisConn.m_stateForEsCore3);
            cTmp tmp = m_oRepo.GetOne(rtId, CESEnum_KeyName.esById, false, false);
            ESDBTables dts = new ESDBTables();

            ESDBTableRepo tableRepo = new ESDBTableRepo();
            tableRepo.Connect( thisConn.m_stateForEsCore3);

            // Hide data sources are resolved in the same way, and Ids whose lookup returns null
            // are skipped.
            string[] HidDts = tmp.HidDts.Split(',');

            foreach (string id in HidDts)
            {
                ESDBTable dts_temp = tableRepo.GetOne(id);
                if (dts_temp != null) dts.Add(dts_temp);
            }

            List<LinkCondParam> hid_cond = LinkCondParam.FromXml(tmp.HidJoinCond);

            return Api(new
            {
                IfHidByExp = tmp.IfHidByExp,
                HidExpText = tmp.HidExpText,
                dts = dts,
                hid_cond = hid_cond,
            });
        }

        /// <summary>
        /// Removes from dts every Id that appears neither in exp nor as the table prefix (the part
        /// before the first '.') of a child element's left or right attribute in joinCond. For
        /// example, dts "T1,T2,T3", exp containing "T1", and one condition with left "T2.Name"
        /// leave "T1,T2".
        /// </summary>
        private void ClearNotUseDataSource(string exp,string joinCond,ref string dts)
        {
            // An empty list has nothing to prune.
            if (string.IsNullOrEmpty(dts)) return;
            string[] tmpDts = dts.Split(',');

            XmlDocument xmldoc = new XmlDocument();
            XmlElement xmlDts = null;
            if (!string.IsNullOrEmpty(joinCond))
            {
                xmldoc.LoadXml(joinCond);
                xmlDts = xmldoc.DocumentElement;
            }

            bool exist = false;

            // The loop walks the original split, so removing items from dts does not shift it.
            for (int i = 0; i < tmpDts.Length; i++)
            {
                // This is a plain substring search, so an Id found anywhere inside exp, even
                // within a longer token, counts as used.
                if (exp.IndexOf(tmpDts[i]) == -1)
                {
                    // With no join conditions, an Id that does not appear in the expression is
                    // removed right away.
                    if (!string.IsNullOrEmpty(joinCond))
                    {
                        exist = false;
                        foreach (XmlElement xelement in xmlDts.ChildNodes)
                        {
                            if (xelement.GetAttribute("left").Split('.')[0] == tmpDts[i] || xelement.GetAttribute("right").Split('.')[0] == tmpDts[i])
                            {
                                exist = true;
                                break;
                            }
                        }

                        if (!exist)
                            Pubfunc.f_removeItemFromList(tmpDts[i], ref dts, ",");
                    }
                    else
                        Pubfunc.f_removeItemFromList(tmpDts[i], ref dts, ",");
                }
            }
        }

        /// <summary>
        /// 获取流程自动提示
        /// </summary>
        /// <returns></returns>
        public ApiResult GetTmpNotice()
        {
            string rtId = Request["RtId"];

            ESTmpNoticeRepo tmpNoticeRepo = new ESTmpNoticeRepo();
            tmpNoticeRepo.Connect( thisConn.m_stateForEsCore3);
            ESTmpNotice tmpNotice = tmpNoticeRepo.GetOne(rtId);
            // EchoError is called with the repository when no notice record is returned.
            if (tmpNotice == null) EchoError(tmpNoticeRepo);

            return Api(tmpNotice);
        }


        /// <summary>
        /// 保存流程自动提示
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveTmpNotice()
        {
            string rtId = Request["RtId"];

            ESTmpNoticeRepo tmpNoticeRepo = new ESTmpNoticeRepo();
            tmpNoticeRepo.Connect( thisConn.m_stateForEsCore3);
            // The existing notice record is loaded first so its remaining fields are kept when it
            // is saved.
            ESTmpNotice tmpNotice = tmpNoticeRepo.GetOne(rtId);
            if (tmpNotice == null) EchoError(tmpNoticeRepo);

            cTmpRepo m_stateForEsCore3oRepo = new cTmpRepo();
            m_stateForEsCore3oRepo.Connect( thisConn.m_stateForEsCore3);
            cTmp tmp = m_stateForEsCore3oRepo.GetOne(rtId, CESEnum_KeyName.esById, false, false);
            if (tmp == null) EchoError(m_stateForEsCore3oRepo);

            // The notice copies the template's name, the current app and the rtId.
            tmpNotice.RtName = tmp.RtName;
            tmpNotice.AppId = thisConn.m_stateForEsCore3.loginInfo.appId;
            tmpNotice.RtId = rtId;
            tmpNotice.Expr = Request["Expr"];
            tmpNotice.HasEndTime = ConvertHelper.ToBoolean(Request["HasEndTime"]);
            // ValidDays is kept only when HasEndTime is true; otherwise it is stored as 0.
            tmpNotice.ValidDays = (tmpNotice.HasEndTime) ? ConvertHelper.ToInt32(Request["validDays"]) : 0;

            // An empty or whitespace expression deletes the notice for this rtId instead of saving
            // it.
            if (string.IsNullOrWhiteSpace(tmpNotice.Expr))
            {
                tmpNoticeRepo.Delete(tmpNotice.RtId);
            }
            else
            {
                if (!tmpNoticeRepo.Save(ref tmpNotice)) EchoError(tmpNoticeRepo);
            }
            // The cache is cleared after both the delete and the save.
            CacheHelper.ClearTmpCache(rtId, st, this.Cache, 0, true);
            return Api();
        }


        /// <summary>
        /// 获取流程自动填入信息
        /// </summary>
        /// <returns></returns>
        public ApiResult GetAutoFill()
        {
            string rtId = Request["RtId"];
            cTmpRepo m_oRepo = new cTmpRepo();
            m_oRepo.Connect( thisConn.m_stateForEsCore3);
            cTmp tmp = m_oRepo.GetOne(rtId, CESEnum_KeyName.esById, false, false);
            if (tmp == null) EchoError(m_oRepo);

            ESAFPlanRepo afPlanRepo = new ESAFPlanRepo();
            afPlanRepo.Connect(thisConn.m_stateForEsCore3);
            ESAFPlan autoFillPlan = afPlanRepo.GetOneTmpDesignPlan(rtId);
            // When no plan is stored, an unsaved default is returned with Id 0, this template as
            // its only target, the current user as creator, FillType 2 and an empty schedule.
            if (autoFillPlan == null || autoFillPlan.Id == 0)
            {
                autoFillPlan = new ESAFPlan()
                {
                    Id = 0,
                    RtIds = rtId,
                    RtNames = tmp.Name,
                    CreatorId = thisConn.m_stateForEsCore3.loginInfo.userId,
                    CreatorName = thisConn.m_stateForEsCore3.loginInfo.userName,
                    FillType = 2,
                    Schedule = new ESSchedule()
                };
            }

            // The desc passed to Mixin is empty when Id is 0 or less, so a default plan gets no
            // schedule description.
            return Api(new
            {
                name = autoFillPlan.Name,
                rtIds = autoFillPlan.RtIds,
                rtNames = autoFillPlan.RtNames,
                schedule = autoFillPlan.Schedule.Mixin(new { desc = (autoFillPlan.Id <= 0) ? "" : autoFillPlan.Schedule.Description() }),
                creatorId = autoFillPlan.CreatorId,
                creatorName = autoFillPlan.CreatorName,
                fillType = autoFillPlan.FillType,
                userIds = autoFillPlan.UserIds,
                userName = autoFillPlan.UserName
            });
        }



        /// <summary>
        /// 新建/修改流程自动填入
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveAutoFill(ESSchedule schedule = null)
        {
            string rtId = Request["RtId"];
            // The plan fields come as JSON in Request["Plan"]. The schedule arrives through the
            // action's schedule parameter.
            ESAFPlan autoFillPlan = ConvertHelper.ToJsonObj<ESAFPlan>(Request["Plan"]);

            ESAFPlanRepo afPlanRepo = new ESAFPlanRepo();
            afPlanRepo.Connect(thisConn.m_stateForEsCore3);
            //插入
            ESAFPlan plan = afPlanRepo.GetOneTmpDesignPlan(rtId) ?? new ESAFPlan();
            // When no plan is stored for this template, the posted plan is saved as a new one with
            // creation stamps. Otherwise the stored plan is kept and only update stamps are added.
            if (plan.Id == 0)
            {
                plan = autoFillPlan;
                plan.CreTime = DateTime.Now;
                plan.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                plan.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
                plan.CreatorId = thisConn.m_stateForEsCore3.loginInfo.userId;
                plan.CreatorName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            //更新
            else
            {
                plan.UpdTime = DateTime.Now;
                plan.UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                plan.UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            // The name is built from the rtId and the posted template names. For example, rtId
            // "42" with RtNames "Leave" gives "tmp_dgn_fill_42(Leave)".
            plan.Name = string.Format("tmp_dgn_fill_{0}({1})", rtId, autoFillPlan.RtNames);
            plan.RtIds = rtId;
            plan.UserId = 0;
            plan.RtNames = autoFillPlan.RtNames;
            plan.UserIds = autoFillPlan.UserIds;
            plan.FillType = autoFillPlan.FillType;

            //调整天周时的里面的数据
            if (schedule.Cycle != CESEnum_TimeUnit.tuWeek) schedule.Wks = "0000000";
            // Only a weekly cycle keeps its weekday mask, and any other cycle resets Wks to
            // "0000000". Only a monthly cycle keeps Months.
            if (schedule.Cycle != CESEnum_TimeUnit.tuMonth) schedule.Months = "";
            // With one run per day, the interval is forced to one day.
            if (schedule.TimesOneDay == 1) { schedule.Interval = 1; schedule.ValUnit = (int)CESEnum_TimeUnit.tuDay; }

            plan.Schedule = schedule;
            if (!afPlanRepo.Save(plan)) EchoError(afPlanRepo);

            // After a successful save, a message with esopNone is sent through Util.SendESMsg.
            Util.SendESMsg(thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone);

            return Api();
        }
        /// <summary>
        /// 获取删除任务信息
        /// </summary>
        /// <returns></returns>
        public ApiResult GetDelTask()
        {
            string rtId = Request["RtId"];

            ESDelTaskRepo delTaskRepo = new ESDelTaskRepo();
            delTaskRepo.Connect( thisConn.m_stateForEsCore3);
            ESDelTask task = delTaskRepo.GetOneTmpDesign(rtId);
            // When no delete task is stored, a default is returned with type Resave, an empty
            // schedule and one blank step for the designer to fill in.
            if (task == null || task.Id == 0)
            {
                task = new ESDelTask()
                {
                    TaskType = CESEnum_AutoTaskType.Resave,
                    Schedule = new ESSchedule()
                };
                task.Steps.Add(new CESType_DelStep());
            }

            // As in GetAutoFill, the schedule description is empty for a task with Id 0 or less.
            return Api(new
            {
                taskType = task.TaskType,
                schedule = task.Schedule.Mixin(new { desc = (task.Id <= 0) ? "" : task.Schedule.Description() }),
                steps = task.Steps,
                name = task.Name
            });
        }
    }
}
