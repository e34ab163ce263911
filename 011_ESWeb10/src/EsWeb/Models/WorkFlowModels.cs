/*
 * Supports editing and copying workflow steps. Web_WfTask carries a step's settings on the web
 * side, and its Bind pours them into an existing cWfTask after clearing that task's lists.
 * WorkFlowCopy rebuilds each non-deleted step of a source workflow as a fresh cWfTask in a target
 * workflow. It copies general properties first, then fills the target's field list, then copies
 * authority, deadline, data transfer and notices. Authority, deadline and notice settings are
 * checked against the fields the new step has. Links and SelfAcl are copied after all steps, and
 * any exception becomes an error message and a false return.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Web;
using CLDBCommon;
using ESCore;

namespace EsWeb.Models
{
    public class WFNotice
    {
        public CESEnum_wftNoticeType Type;
        public string TypeName;
        public bool IsChecked;
        public CESType_wftNotice Notice;
        public CESType_wftNotice Origin;
    }

    public class Web_WfTask : cWfTask
    {
        public int PId;
        public int TId;
        public int TId_0;
        public CESEnum_wfTaskType TType;
        public bool Exist;
        public CESEnum_wftaskCoManner Flag;
        public CESType_wftDeadLine DLType;

        public cWftAuth Auth;
        public cWftRules Rules;
        public cWftNotices Notices;
        public cWftFlds Flds;
        public cWftDataTrans DataTrans;
        public int TIdNew;
        public int PIdNew;
        public string RtIdNew;
        public string RtId = "";
        public string RtName = "";
        public string TName = "";
        public string TDesc = "";
        public string ShapeName = "";

        /// <summary>
        /// Members not declared here, such as CommitByData or JointConds, are inherited from
        /// cWfTask. Scalars are assigned one by one, lists are refilled with AddRange, and deadline
        /// settings are copied member by member. The ref parameter is never reassigned, so the
        /// caller's object is the one changed.
        /// </summary>
        public void Bind(ref cWfTask task)
        {
            // The six lists are cleared before any AddRange below, so binding a second time
            // replaces the earlier entries instead of appending duplicates.
            task.Flds.Clear();
            task.Notices.Clear();
            task.Auth.Scopes.Clear();
            task.DataTrans.Clear();
            task.JointConds.Clear();
            task.Rules.Clear();

            task.TName = TName;
            task.Auth.ExceptCom = Auth.ExceptCom;
            task.Auth.LogicAnd = Auth.LogicAnd;
            task.Auth.Roles = Auth.Roles;
            task.Auth.AuthType = Auth.AuthType;
            task.Auth.Scopes.AddRange(Auth.Scopes);

            task.CommitByData = CommitByData;
            task.CommitByDataExecRuleQry = CommitByDataExecRuleQry;
            task.Exist = Exist;
            task.Flag = Flag;
            task.IfDel = IfDel;
            task.IfJointData = IfJointData;
            task.IfReadOnly = IfReadOnly;
            task.JointConds.AddRange(JointConds);
            task.LogoutAfterCommit = LogoutAfterCommit;
            task.NoTempSave = NoTempSave;
            task.PId = PId;
            task.PIdFrom = PIdFrom;
            task.PIdNew = PIdNew;
            task.PrtEnabled = PrtEnabled;
            task.PrtReadEnabled = PrtReadEnabled;
            task.PrintTimes = PrintTimes;
            task.SubmitByMail = SubmitByMail;
            task.QuickOpen = QuickOpen;
            task.ReturnType = ReturnType;
            task.RtId = RtId;
            task.RtIdFrom = RtIdFrom;
            task.RtIdNew = RtIdNew;
            task.RtName = RtName;
            task.SaveCaption = SaveCaption;
            task.SavePrompt = SavePrompt;
            task.SaveRetData = SaveRetData;
            task.ShapeName = ShapeName;
            task.TDesc = TDesc;
            task.TIdFrom = TIdFrom;
            task.TIdNew = TIdNew;
            task.TName = TName;
            task.TType = TType;
            task.CanBatchDealWi = CanBatchDealWi;
            task.OtherVisible = OtherVisible;
            task.TodoUserCanDel = TodoUserCanDel;

            task.DataTrans.AddRange(DataTrans);
            task.Rules.AddRange(Rules);
            task.Flds.AddRange(Flds);
            task.Notices.AddRange(Notices);

            // Deadline members are assigned into task.DLType one at a time rather than replacing
            // the whole deadline object.
            task.DLType.AutoCommit = DLType.AutoCommit;
            task.DLType.AutoCommitExecRuleQry = DLType.AutoCommitExecRuleQry;
            task.DLType.DlDay = DLType.DlDay;
            task.DLType.DlRtfId = DLType.DlRtfId;
            task.DLType.DlTime = DLType.DlTime;
            task.DLType.DlWk = DLType.DlWk;
            task.DLType.IfDeadLine = DLType.IfDeadLine;
            task.DLType.IfRemind = DLType.IfRemind;
            task.DLType.RemindWithMail = DLType.RemindWithMail;
            task.DLType.ReNum = DLType.ReNum;
            task.DLType.ReUnit = DLType.ReUnit;
            task.DLType.RmdNum = DLType.RmdNum;
            task.DLType.RmdUnit = DLType.RmdUnit;
            task.DLType.TdNum = DLType.TdNum;
            task.DLType.TdUnit = DLType.TdUnit;
            task.DLType.IfRmdTime = DLType.IfRmdTime;
            task.DLType.RmdStartTime = DLType.RmdStartTime;
            task.DLType.RmdEndTime = DLType.RmdEndTime;

            task.SenderIsSelfAutoCommit = SenderIsSelfAutoCommit;
            task.CommitByCond = CommitByCond;
            task.CommitByCondDesc = CommitByCondDesc;
            task.CommitByCondExecRuleQry = CommitByCondExecRuleQry;
        }
    }

    public class WorkFlowCopy
    {
        /// <summary>
        /// Supplies the localized text that CopyTasks appends to the exception message when a copy
        /// fails.
        /// </summary>
        protected static System.Resources.ResourceManager mRm = Resources.res.ResourceManager;

        ///把原环节中的步骤互连属性参数，复制到目标环节中
        private static void CopyLinks(ref cWfLinks linksf, ref cWfLinks linkst)
        {
            // Appends to linkst and never clears it, so links already in the target stay. tmpLinkT
            // holds the source link and tmpLinkF the new copy. Only the ten listed properties
            // carry over. FromTaskName and ToTaskName are copied as text, alongside the TName
            // values that CopyGeneral copies unchanged.
            for (int i = 0; i < linksf.Count; i++)
            {
                cWfLink tmpLinkF = new cWfLink();
                cWfLink tmpLinkT = linksf[i];

                tmpLinkF.JointNum = tmpLinkT.JointNum;
                tmpLinkF.JointNumType = tmpLinkT.JointNumType;
                tmpLinkF.JointType = tmpLinkT.JointType;
                tmpLinkF.LinkDesc = tmpLinkT.LinkDesc;
                tmpLinkF.ShapeName = tmpLinkT.ShapeName;
                tmpLinkF.ToTaskName = tmpLinkT.ToTaskName;
                tmpLinkF.FromTaskName = tmpLinkT.FromTaskName;
                tmpLinkF.ExpDesc = tmpLinkT.ExpDesc;
                tmpLinkF.ExpSpec = tmpLinkT.ExpSpec;
                tmpLinkF.HasExp = tmpLinkT.HasExp;


                linkst.Add(tmpLinkF);
            }
        }

        /// <summary>
        /// 环节附件中的提醒内容FldId在目标环节中没有时，清除该FldId的内容        
        /// 方法 将其源中的退信内容替换为目标中的退信内容
        /// </summary>
        public static void CopyNotice(ref cWfTask taskf, ref cWfTask taskt)
        {
            // Runs once per source notice. For each notice, every source field is compared with
            // every target field, so the cost grows as notices × source fields × target fields.
            for (int i = 0; i < taskf.Notices.Count; i++)
            {
                CESType_wftNotice TmpNoticeF = taskf.Notices[i];
                CESType_wftNotice TmpNoticeT = new CESType_wftNotice();

                TmpNoticeT.NoticeType = TmpNoticeF.NoticeType;
                TmpNoticeT.NoticeTitle = TmpNoticeF.NoticeTitle;
                string spec = TmpNoticeF.NoticeSpec;

                //判断Notice中的FldId，在当前环节中是否有效
                for (int j = 0; j < taskf.Flds.Count; j++)
                {
                    // found is reset for each source field and turns true when any target field
                    // has the same RtfId.
                    bool found = false;
                    CESType_wftFld tmpFldf = taskf.Flds[j];
                    for (int k = 0; k < taskt.Flds.Count; k++)
                    {
                        CESType_wftFld tmpFldt = taskt.Flds[k];
                        if (tmpFldf.RtfId == tmpFldt.RtfId)
                        {
                            found = true;
                        }
                    }
                    if (!found)
                    {
                        // A source field that the target lacks is erased wherever its reference
                        // token appears. With RttId 3 and RtfId 12, the token T3.F12 is removed
                        // from both the title and the spec, and the surrounding text is left as it
                        // was.
                        string temstr = "T" + tmpFldf.RttId + ".F" + tmpFldf.RtfId;
                        // Rewrites the copy's text, not the source notice.
                        spec = spec.Replace(temstr, "");  //清空掉退信内容中的该字段值
                        TmpNoticeT.NoticeTitle = TmpNoticeT.NoticeTitle.Replace(temstr, "");  //清空掉退信内容中的该字段值
                    }
                }
                // spec is stored only after all fields are processed, so every removal applies to
                // it cumulatively.
                TmpNoticeT.NoticeSpec = spec;
                taskt.Notices.Add(TmpNoticeT);
            }
        }

        private static void CopyDataTrans(ref cWfTask taskf, ref cWfTask taskt)
        {
            // Each transfer entry becomes a new object with its six members; unlike notices and
            // authority, entries are not filtered against the target's fields.
            for (int i = 0; i < taskf.DataTrans.Count; i++)
            {
                CESType_wftDataTran TmpTransF = taskf.DataTrans[i];
                CESType_wftDataTran TmpTransT = new CESType_wftDataTran();

                TmpTransT.RtfNameFrom = TmpTransF.RtfNameFrom;
                TmpTransT.RtfIdFrom = TmpTransF.RtfIdFrom;
                TmpTransT.DtName = TmpTransF.DtName;
                TmpTransT.RtfNameTo = TmpTransF.RtfNameTo;
                TmpTransT.RtfIdTo = TmpTransF.RtfIdTo;
                TmpTransT.IfIndex = TmpTransF.IfIndex;
                taskt.DataTrans.Add(TmpTransT);
            }
        }

        private static void CopyDeadLine(ref cWfTask taskf, cWfTask taskt)
        {
            CESType_wftDeadLine tkDLf = taskf.DLType;
            CESType_wftDeadLine tkDLt = taskt.DLType;
            bool bRtf = false;
            tkDLt.IfDeadLine = tkDLf.IfDeadLine;
            // Copies only the members the chosen deadline mode uses, and the rest keep the
            // target's values. Interval takes unit and count, timePoint the time, and IvAndTp
            // unit, count, time, day and week. fldtime takes the field id only when the target has
            // that field.
            switch (tkDLt.IfDeadLine)
            {
                case CESEnum_wfdlType.Interval:
                    tkDLt.TdUnit = tkDLf.TdUnit;
                    tkDLt.TdNum = tkDLf.TdNum;
                    break;
                case CESEnum_wfdlType.timePoint:
                    tkDLt.DlTime = tkDLf.DlTime;
                    break;
                case CESEnum_wfdlType.IvAndTp:
                    tkDLt.TdUnit = tkDLf.TdUnit;
                    tkDLt.TdNum = tkDLf.TdNum;
                    tkDLt.DlTime = tkDLf.DlTime;
                    tkDLt.DlDay = tkDLf.DlDay;
                    tkDLt.DlWk = tkDLf.DlWk;
                    break;
                case CESEnum_wfdlType.fldtime:
                    for (int i = 0; i < taskt.Flds.Count; i++)
                    {
                        if (tkDLf.DlRtfId == taskt.Flds[i].RtfId)
                        {
                            tkDLt.DlRtfId = tkDLf.DlRtfId;
                            bRtf = true;
                        }
                    }
                    // When no target field matches DlRtfId, the step falls back to noDeadline
                    // rather than pointing at a field it lacks, and DlRtfId keeps the target's
                    // value.
                    if (!bRtf)
                    {
                        tkDLt.IfDeadLine = CESEnum_wfdlType.noDeadline;
                    }
                    break;
            }
            // Reminders are always switched off on the copy, although ReUnit and RmdNum are still
            // carried over.
            tkDLt.IfRemind = CESEnum_wfrmdManner.noRemind;
            tkDLt.ReUnit = tkDLf.ReUnit;
            tkDLt.RmdNum = tkDLf.RmdNum;
            tkDLt.AutoCommit = tkDLf.AutoCommit;
        }

        /// <summary>
        /// Copies the step's own settings, then ties the copy to the target workflow: RtId becomes
        /// the target workflow's id, and PId is set to 0 instead of taking the source value.
        /// </summary>
        private static void CopyGeneral(cWfTask taskf, cWfTask taskt, string rtId)
        {
            taskt.TName = taskf.TName;
            taskt.ShapeName = taskf.ShapeName;
            taskt.TType = taskf.TType;
            taskt.TDesc = taskf.TDesc;
            taskt.Flag = taskf.Flag;
            taskt.PIdNew = taskf.PIdNew;
            taskt.IfReadOnly = taskf.IfReadOnly;
            taskt.RtIdNew = taskf.RtIdNew;
            taskt.ReturnType = taskf.ReturnType;
            taskt.TIdNew = taskf.TIdNew;
            taskt.IfJointData = taskf.IfJointData;
            taskt.IfDel = taskf.IfDel;
            taskt.SaveCaption = taskf.SaveCaption;
            taskt.SavePrompt = taskf.SavePrompt;
            taskt.QuickOpen = taskf.QuickOpen;
            taskt.CommitByData = taskf.CommitByData;
            taskt.LogoutAfterCommit = taskf.LogoutAfterCommit;
            taskt.SaveRetData = taskf.SaveRetData;
            taskt.BackData = taskf.BackData;
            taskt.NoTempSave = taskf.NoTempSave;
            taskt.PrtEnabled = taskf.PrtEnabled;
            taskt.CanBatchDealWi = taskf.CanBatchDealWi;
            taskt.PrtReadEnabled = taskf.PrtReadEnabled;
            taskt.RtId = rtId;
            taskt.PId = 0;
            taskt.TType = taskf.TType;
        }

        /// taskt权限只可以赋于map里面的经办人和map里的角色，不可以赋于其他环节里的经办人和角色
        public static void CopyAuth(ref cWfTask taskf, ref cWfTask taskt)
        {
            cWftAuth tkAuhtt = taskt.Auth;
            cWftAuth tkAuhtf = taskf.Auth;

            tkAuhtt.AuthType = tkAuhtf.AuthType;
            tkAuhtt.ExceptCom = tkAuhtf.ExceptCom; //例外人员里包含的人，复制时要去掉
            // With authority type None, nothing more is copied: no scopes and no roles, only the
            // AuthType and ExceptCom set just above.
            if (tkAuhtf.AuthType == CESEnum_wfAuthType.None) return;

            string fldIdList = "";
            for (int i = 0; i < tkAuhtf.Scopes.Count; i++)
            {
                bool bIsExist = true;
                CESType_wftAuthScope tempAuthf = tkAuhtf.Scopes[i];
                CESType_wftAuthScope tempAutht = new CESType_wftAuthScope();

                tempAutht.ScopeType = tempAuthf.ScopeType;
                // byField copies the role display text, Actor copies the actor type and clears the
                // display, and job copies a filtered field list. Any other scope type copies only
                // ScopeType and Relation.
                switch (tempAutht.ScopeType)
                {
                    case CESEnum_wfScopeType.byField:
                        tempAutht.RoleDisp = tempAuthf.RoleDisp;
                        break;
                    case CESEnum_wfScopeType.Actor: //取经办人
                        tempAutht.ActorType = tempAuthf.ActorType; //角色类型
                        tempAutht.RoleDisp = "";
                        break;
                    case CESEnum_wfScopeType.job:
                        // The job scope keeps only fields the target step has, in the target's
                        // field order. For example, source RtfIds 5,7,9 and target fields 9 then 7
                        // build ,9,7, and Substring(1) drops the leading comma to store 9,7. If
                        // nothing matches, bIsExist turns false and the scope is dropped.
                        string[] arradd = tempAuthf.RtfIds.Split(',');
                        fldIdList = "";
                        for (int k = 0; k < taskt.Flds.Count; k++)
                        {
                            if (arradd.Contains(taskt.Flds[k].RtfId.ToString()))
                            {
                                fldIdList += "," + taskt.Flds[k].RtfId;
                            }
                        }
                        if (string.IsNullOrEmpty(fldIdList))
                        {
                            bIsExist = false;
                        }
                        else
                        {
                            tempAutht.RtfIds = fldIdList.Substring(1);
                            tempAutht.RtfMeaning = tempAuthf.RtfMeaning;
                            tempAutht.RoleDisp = "";
                            tempAutht.ActorType = CESEnum_wftActorType.sender;
                        }
                        break;
                }
                tempAutht.Relation = tempAuthf.Relation;
                if (bIsExist)
                {
                    tkAuhtt.Scopes.Add(tempAutht);
                }
            }
            // Assigned once after the loop, so roles are copied even when there are no scopes.
            tkAuhtt.Roles = tkAuhtf.Roles;
        }

        /// <summary>
        /// Returns true on success. On any exception, errMsg gets the exception text plus a
        /// localized message and the method returns false; tasks already added to proct stay there.
        /// </summary>
        public static bool CopyTasks(cWorkflowRepo m_oRepo, cWorkflow procf, ref cWorkflow proct, ref string errMsg)
        {
            try
            {
                for (int i = 0; i < procf.Tasks.Count; i++)
                {
                    cWfTask tkf = procf.Tasks[i];
                    // Deleted steps are skipped, so the target receives only live steps.
                    if (tkf.IfDel) continue;

                    cWfTask tkt = new cWfTask();
                    //复制环节的基本属性
                    CopyGeneral(tkf, tkt, proct.RtId);
                    // Must run after CopyGeneral and before the copies below. CopyAuth,
                    // CopyDeadLine and CopyNotice all test against tkt.Flds, so with an empty list
                    // every field-based setting would be dropped.
                    m_oRepo.InitWftFlds(ref tkt);
                    CopyAuth(ref tkf, ref tkt); //复制权限设置
                    CopyDeadLine(ref tkf, tkt);
                    CopyDataTrans(ref tkf, ref tkt);           //数据转储
                    CopyNotice(ref tkf, ref tkt);           //附件通知信息复制
                    proct.AddTask(tkt);
                }

                // Links are copied only after every step has been added to proct.
                cWfLinks lksf = procf.Links;
                cWfLinks lkst = proct.Links;
                CopyLinks(ref lksf, ref lkst);
                proct.SelfAcl = procf.SelfAcl;

            }
            catch (Exception ex)
            {
                errMsg = ex.Message + " -- " + mRm.GetString("R84113"); //复制环节出错，请检查是否有重复的环节或源流程配置不完整
                return false;
            }
            return true;
        }

    }
}
