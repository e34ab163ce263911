/*
 * Maintains report templates and the rows derived from them. A template's stored lock, delete-lock
 * or hide expression is run to reset and recompute those states on ES_RepCase rows. Templates are
 * loaded by name or id, with their grants and an optional watermark, and can also be loaded from a
 * local database. Grants and their data references are saved in one transaction. Check-in and
 * check-out are tracked through flags on the ES_Tmp row, and the template file is fetched into a
 * work directory. Deleting a template also removes its dependent records inside one transaction.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

public partial class cTmpRepo : cBORepo
{

    // The reference helper that Connect joins to this repository's connection and transaction (cTmpRepo.cs).
    private ESDataRef dataRef => Helper;

    /// <summary>
    /// Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
    /// becomes O''Neil; null or empty input is returned unchanged.
    /// </summary>
    private static string EscapeSqlText(string value)
    {
        return string.IsNullOrEmpty(value) ? value : value.Replace("'", "''");
    }

    /// <summary>
    /// Resets and recomputes one state kind for the case rows of template rtId. It filters
    /// ES_RepCase and zeroes the state, runs the expression SQL with a condition chosen by
    /// chooseType, then marks rows with the in-server field. The second update reuses bo4Upd with
    /// the filter and values left by the first.
    /// </summary>
    internal void SetLock_Rt(string rtId, string expSpec, bool dependDate, int lockType = 0, int chooseType = 0, string rcId = "", string wiId = "")
    {
        string stateFld = "";
        string lockInFld = "";
        // lockType picks the field pair that every later step reads and writes: 0 uses
        // LockState/LockInServer, 1 LockDeleteState/LockDeleteInServer, 2 HidState/HidInServer.
        switch (lockType)
        {
            case 0:
                stateFld = "LockState";
                lockInFld = "LockInServer";
                break;
            case 1:
                stateFld = "LockDeleteState";
                lockInFld = "LockDeleteInServer";
                break;
            case 2:
                stateFld = "HidState";
                lockInFld = "HidInServer";
                break;
        }

        // updFields stays empty for chooseType values without a case below (e.g. 4), and then the
        // reset update is skipped.
        string updFields = "";
        BOTable bo4Upd = SubTable("ES_RepCase");
        bo4Upd.ClearValuesAndFilter();
        bo4Upd.SetFilter("RtId", rtId);
        switch (chooseType)
        {
            case 0:
                if (lockType == 0)
                {
                    // For chooseType 0 on plain locks, rows whose state is 2 keep their state.
                    bo4Upd.SetFilter(stateFld, 2, op: "<>");
                }
                // chooseType 0 writes both fields, so matching rows end with state 0 and in-server
                // 0.
                updFields = stateFld + "," + lockInFld;
                break;
            case 5:
                // A non-empty wiId takes precedence over rcId; the same choice is repeated in the
                // SQL condition and in the final update.
                if (string.IsNullOrEmpty(wiId))
                {
                    bo4Upd.SetFilter("RcId", rcId);
                }
                else
                {
                    bo4Upd.SetFilter("WiId", wiId);
                }
                if (lockType == 0)
                {
                    // With lockType 0, only rows currently in state 1 are reset for chooseType 5.
                    bo4Upd.SetFilter(stateFld, 1);
                }
                updFields = stateFld;
                break;
            case 6:
            case 7:
                //删除，隐藏取消，在后面更细化处理
                bo4Upd.SetFilter(lockInFld, 2);//在后面更细化处理
                updFields = stateFld;
                break;
            case 8:
                if (string.IsNullOrEmpty(wiId))
                {
                    bo4Upd.SetFilter("RcId", rcId);
                }
                else
                {
                    bo4Upd.SetFilter("WiId", wiId);
                }
                // chooseType 8 filters the state field with 3 and 4 as set here, and writes the
                // state only.
                bo4Upd.SetFilter(stateFld, 3, op: "<>");
                bo4Upd.AddValue2Filter(stateFld, "4");
                updFields = stateFld;
                break;
        }
        // Both values are set, but UpdateByFilter is given updFields, so for chooseType 5 to 8
        // only the state field is listed.
        bo4Upd.SetFldValue(stateFld, (int)0);
        bo4Upd.SetFldValue(lockInFld, (int)0);
        if (!string.IsNullOrEmpty(updFields))
        {
            if (!bo4Upd.UpdateByFilter(updFields))
            {
                ThrowError(bo4Upd.ErrInfo);
            }
        }
        // Without an expression only the reset above runs.
        if (string.IsNullOrEmpty(expSpec))
        {
            return;
        }
        cRuleAgent ruleAgent = new cRuleAgent();
        // Joining the transaction makes the rule SQL run on this repository's connection and take
        // part in its commit or rollback.
        ruleAgent.JoinTrans(m_oDba);
        // condstr replaces the ".RcId=@rcId" text in the generated SQL. It begins with "." so it
        // attaches to the alias in front of that placeholder. Example: rtId "R1", chooseType 6,
        // lockType 0 gives ".RtId='R1' and t_sysVar_Case.LockInServer=2".
        string condstr = "";
        switch (chooseType)
        {
            //锁定前的计算
            case 4:
                // condstr is empty here, so += acts as a plain assignment.
                condstr += string.Format(".RtId='{0}' and t_sysVar_Case.{1}=0 and t_sysVar_Case.{2}=1", EscapeSqlText(rtId), stateFld, lockInFld);
                break;
            //添加某记录回去，要求将当前的做成对应的锁定状态
            case 5:
                if (string.IsNullOrEmpty(wiId))
                {
                    // Ids are quoted through EscapeSqlText because they are spliced into the SQL
                    // text rather than bound as parameters.
                    condstr = string.Format(".RcId='{0}'", EscapeSqlText(rcId));
                }
                else
                {
                    condstr = string.Format(".WiId='{0}'", EscapeSqlText(wiId));
                }
                condstr += string.Format(" and t_sysVar_Case.{0}<>2 and t_sysVar_Case.{0}<>4", stateFld);
                break;
            //删除,隐藏取消，重新设置为从服务器
            case 6:
            case 7:
                condstr = string.Format(".RtId='{0}' and t_sysVar_Case.{1}=2", EscapeSqlText(rtId), lockInFld);
                break;
            case 8:
                if (string.IsNullOrEmpty(wiId))
                {
                    condstr = string.Format(".RcId='{0}'", EscapeSqlText(rcId));
                }
                else
                {
                    condstr = string.Format(".WiId='{0}'", EscapeSqlText(wiId));
                }
                condstr += string.Format(" and t_sysVar_Case.{0}<>3 and t_sysVar_Case.{0}<>4", stateFld);
                break;
            default:
                condstr = string.Format(".RtId='{0}'", EscapeSqlText(rtId));
                break;
        }
        // The final SQL is generated from expSpec and then edited textually; parms stays empty
        // since the condition is inlined.
        string finalSql = ruleAgent.getFinalSql_(expSpec, "", 0, "");
        finalSql = finalSql.Replace(".RcId=@rcId", condstr);

        cESParams parms = new cESParams();
        m_oDba.ExecSql(ref finalSql, parms);

        //已经导致从服务器重新取到的，都置为1
        if (chooseType == 6)
        {
            if (dependDate)
            {
                bo4Upd.SetFldValue(lockInFld, (int)1);
            }
            if (!bo4Upd.UpdateByFilter(lockInFld))
            {
                ThrowError(bo4Upd.ErrInfo);
            }
        }
        else if (chooseType == 7)
        {
            if (dependDate)
            {
                bo4Upd.SetFldValue(lockInFld, (int)1);
            }
            if (!bo4Upd.UpdateByFilter(lockInFld))
            {
                ThrowError(bo4Upd.ErrInfo);
            }
        }

        //将还没有算过的都算一遍
        if (dependDate && chooseType != 4 && chooseType != 6 && chooseType != 7 && chooseType != 8)
        {
            // A fresh filter: rows of the record or work item for chooseType 5, otherwise of the
            // template. Rows still at state 0 and in-server 0 get in-server 1. Example: rows at
            // (0,0), (1,0), (0,1) become (0,1), (1,0), (0,1).
            bo4Upd.ClearValuesAndFilter();
            if (chooseType == 5)
            {
                if (string.IsNullOrEmpty(wiId))
                {
                    bo4Upd.SetFilter("RcId", rcId);
                }
                else
                {
                    bo4Upd.SetFilter("WiId", wiId);
                }
            }
            else
            {
                bo4Upd.SetFilter("RtId", rtId);
            }
            bo4Upd.SetFilter(stateFld, 0);//锁定只针对未使用的
            bo4Upd.SetFilter(lockInFld, 0);
            bo4Upd.SetFldValue(lockInFld, (int)1);
            if (!bo4Upd.UpdateByFilter(lockInFld))
            {
                ThrowError(bo4Upd.ErrInfo);
            }
        }
    }
    /// <summary>
    /// chooseType:0 更新模板： 1 --&gt; 0
    ///1 删除： 0 --&gt; 1
    ///2 隐藏模板： 0 --&gt; 1
    ///3 隐藏取消：
    ///4 隐藏跟新： 1 --&gt; 0
    ///
    ///5 添加用户更新记录的情况
    ///6 模板还原
    ///7 剔除还原
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="lockType"></param>
    /// <param name="chooseType"></param>
    internal void SetLock_Rt(string rtId, int lockType = 0, int chooseType = 0, string rcId = "", string wiId = "")
    {
        // Reads the expression and dependDate flag for lockType from ES_Tmp on the local database
        // key. It then delegates to the overload above. It returns silently when the template row
        // is missing, when the expression is empty, or when lockType is not 0, 1 or 2, because
        // sqlStr then stays empty.
        ClearValuesAndFilter();
        BOTable subTable = SubTable("ES_Tmp");
        subTable.ConnectLocal(m_sLocalDbKey, "");
        subTable.SetFilter("RtId", rtId);
        bool dependDate = false;
        string sqlStr = "";
        if (lockType == 0)
        {
            if (!subTable.GetOne("LockExpSpec,LockDependDate"))
            {
                // A failed read throws. A read that finds no row is handled by the RecordNum check
                // that follows.
                ThrowError("Error in cTmp.SetLock_Rt: " + subTable.ErrDescription);
            }
            if (subTable.RecordNum == 0)
            {
                return;
            }
            sqlStr = subTable.GetFldText("LockExpSpec");
            dependDate = subTable.GetFldValue<int>("LockDependDate") != 0;
        }
        else if (lockType == 1)
        {
            if (!subTable.GetOne("LockDeleteExpSpec,LockDeleteDependDate"))
            {
                ThrowError("Error in cTmp.SetLock_Rt: " + subTable.ErrDescription);
            }
            if (subTable.RecordNum == 0)
            {
                return;
            }
            sqlStr = subTable.GetFldText("LockDeleteExpSpec");
            dependDate = subTable.GetFldValue<int>("LockDeleteDependDate") != 0;
        }
        //hide
        else if (lockType == 2)
        {
            if (!subTable.GetOne("HidExpSpec,HidDependDate"))
            {
                ThrowError("Error in cTmp.SetLock_Rt: " + subTable.ErrDescription);
            }
            if (subTable.RecordNum == 0)
            {
                return;
            }
            sqlStr = subTable.GetFldText("HidExpSpec");
            dependDate = subTable.GetFldValue<int>("HidDependDate") != 0;
        }
        //重新将这个模板之下的计算一遍
        if (string.IsNullOrEmpty(sqlStr))
        {
            return;
        }
        SetLock_Rt(rtId, sqlStr, dependDate, lockType, chooseType,rcId, wiId);
    }
    /// <summary>
    /// 此函数不做权限控制，是为之后的流程提供实在东西的入口
    /// </summary>
    /// <param name="rtName"></param>
    /// <returns></returns>
    public cTmp GetOneByName(string rtName, bool withSheetInfo = false,bool withWaterMark=false)
    {
        // Finds the template's object row by ObjType 1 and its name. A failed read or a missing
        // template returns null, and only the read failure leaves an error set.
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", 1);
        MainTable.SetFilter("ObjName", rtName);
        //根实体信息
        // LoadTmp reads the template's grants (withAcl), so they are fetched with its default sub-tables.
        string subTbls = this.SubTablesToGet_() + ",ES_Acl,ES_AclDept";
        if (withSheetInfo)
        {
            subTbls = subTbls + ",ES_TmpSheet";
        }
        if (!GetOne(false, subTbls))
        {
            //错误信息已由函数内部设置
            return null;
        }
        if (MainTable.RecordNum == 0)
        {
            return null;
        }
        // The template is built from the sub-tables just read, so withSheetInfo must match the one
        // passed to GetOne above.
        cTmp cTmp = LoadTmp(0,true,withSheetInfo);
        //水印
        if (withWaterMark)
        {
            // WaterMarkingUseType 0 means no watermark, so ESWaterMarking is cleared to null
            // rather than left at whatever LoadTmp filled in.
            if ((int)cTmp.Prop.WaterMarkingUseType != 0)
            {
                // The system watermark type and the custom type filter ES_TmpWatermarking
                // differently. Custom narrows to this template with UseFor 2, and its field ids
                // are then turned into word descriptions.
                BOTable boTmpWaterMarking = SubTable("ES_TmpWaterMarking");
                boTmpWaterMarking.ClearValuesAndFilter();
                if (cTmp.Prop.WaterMarkingUseType == CESEnum_WaterMarkingUseType.system)
                {
                    boTmpWaterMarking.SetFilter("RtId", "");
                }
                else
                {
                    boTmpWaterMarking.SetFilter("RtId", cTmp.RtId);
                    boTmpWaterMarking.SetFilter("UseFor", 2);
                }
                // A failed watermark read discards the loaded template: the call records the error
                // and returns null.
                if (!boTmpWaterMarking.GetOne())
                {
                    SetErr(boTmpWaterMarking.ErrInfo);
                    return null;
                }
                LoadWaterMarking(ref cTmp.Prop.ESWaterMarking);
                if (cTmp.Prop.WaterMarkingUseType == CESEnum_WaterMarkingUseType.custom)
                {
                    FieldIdsToWordDesc(cTmp.RtId, ref cTmp.Prop.ESWaterMarking);
                }
            }
            else
            {
                cTmp.Prop.ESWaterMarking = null;
            }
        }
        return cTmp;
    }
    public cTmp GetOne(string rtIdOrName, CESEnum_KeyName byWhat = CESEnum_KeyName.esById, bool withSheetInfo = false, bool withWaterMark = false)
    {
        // By id, RtName is looked up first and the load then goes through GetOneByName. Both paths
        // therefore load the same sub-tables and ACL data.
        ClearErr();
        ClearValuesAndFilter();
        string rtName = rtIdOrName;
        if (byWhat == CESEnum_KeyName.esById)
        {
            BOTable subTable = SubTable("ES_Tmp");
            subTable.SetFilter("RtId", rtIdOrName);
            if (!subTable.GetOne("RtName"))
            {
                SetErr(subTable.ErrInfo);
                return null;
            }
            rtName = subTable.GetFldText("RtName");
        }
        return GetOneByName(rtName, withSheetInfo,withWaterMark);
    }
    public cTmp GetOne_Local(string rtId, string localDbKey)
    {
        ClearValuesAndFilter();
        BOTable subTable = SubTable("ES_Tmp");
        // Reads from the local database key instead of this repository's connection. A read error
        // throws, while a missing row returns null.
        subTable.ConnectLocal(localDbKey, "");
        subTable.SetFilter("RtId", rtId);
        if (!subTable.GetOne())
        {
            ThrowError("Error in cTmp.GetOne_Local: " + subTable.ErrDescription);
        }
        if (subTable.RecordNum == 0)
        {
            return null;
        }
        cTmp cTmp = new cTmp();
        cTmp.ObjId = subTable.GetFldValue<int>("ObjId");
        cTmp.RtId = rtId;
        // RtId_0 is set to the same id as RtId on a freshly loaded local template.
        cTmp.RtId_0 = rtId;
        Load_ES_Tmp(ref cTmp);
        // The bool result is ignored here; a missing property row leaves the error set but still
        // returns the template.
        GetProp_Local(localDbKey, ref cTmp);
        return cTmp;
    }
    public bool GetProp_Local(string localDbKey, ref cTmp x)
    {
        BOTable subTable = SubTable("ES_TmpProp");
        subTable.ConnectLocal(localDbKey,"");
        subTable.SetFilter("RtId", x.RtId);
        if (!subTable.GetOne())
        {
            ThrowError("Error in cTmp.GetProp_Local: " + subTable.ErrDescription);
        }
        // A missing property row is an expected case: it sets a customized error and returns false
        // instead of throwing.
        if (subTable.RecordNum == 0)
        {
            SetErr(string.Format("The properties of template '{0}' does not exist.", x.RtId), CESEnum_ErrType.Customed, "");
            return false;
        }
        Load_ES_TmpProp(ref x);
        return true;
    }
    public void GetGlobalSafe(ref int iRootDeptId, ref bool bRoleScope)
    {
        IESRecordset rs = null;
        try
        {
            iRootDeptId = -1;
            bRoleScope = false;

            int iDeptSet = 0;
            int iRoleSet = 0;
            int iExcludeAdmin = 0;
            string sql = "";
            cESParams parms = new cESParams();

            ESUserRepo up = new ESUserRepo();
            up.Connect(st, "");
            ESUser user = up.GetOne(m_oConnState.loginInfo.userId);

            // The current database name is captured before the global-safe repository connects to
            // "ESSystem". This repository is then connected again to that name.
            string b_name = st.db;
            if (user.LinkId > 0)
            {
                ESGlobalSafeRepo gSa = new ESGlobalSafeRepo();
                gSa.Connect(st, "ESSystem", "");
                CESType_AclRule eSRule = gSa.GetAclRule();
                iDeptSet = eSRule.RWDeptSet;
                iRoleSet = eSRule.RWRoleSet;
                iExcludeAdmin = eSRule.ExcludeAdmin ? 1 : 0;
                Connect(st, b_name);
                // When admins are excluded and the user is an admin, the defaults stand and no
                // scope is applied.
                if (iExcludeAdmin != 0 && m_oConnState.loginInfo.isAdmin)
                {
                    return;
                }
            }
            else
            {
                // Users without a link read the Ass* columns of ES_GlobalSafe; a table with no row
                // leaves the defaults.
                sql = "select AssRWDeptSet,AssRWRoleSet,AssExcludeAdmin from ES_GlobalSafe";
                rs = m_oDba.ExecQuery(sql, parms);
                if (rs.eof)
                {
                    return;
                }
                iDeptSet = rs.get_fieldsInt("AssRWDeptSet", 0);
                iRoleSet = rs.get_fieldsInt("AssRWRoleSet", 0);
                iExcludeAdmin = rs.get_fieldsInt("AssExcludeAdmin", 0);
                if (iExcludeAdmin != 0 && m_oConnState.loginInfo.isAdmin)
                {
                    return;
                }
            }

            bRoleScope = iRoleSet == 1;

            // iDeptSet 1 uses the user's own department. 2 uses the organisation of that
            // department, e.g. a user in department 15 whose organisation is 3 gets iRootDeptId 3.
            // Other values leave -1.
            if (iDeptSet > 0)
            {
                sql = "select deptId from ES_v_UserRole where userId=? and builtinId=8";
                parms.Clear();
                DBHelper.SetCol(ref parms, "userId", m_oConnState.loginInfo.userId, ESDataTypes.esInteger);
                rs = m_oDba.ExecQuery(sql, parms);
                if(rs.eof)
                {
                    return;
                }
                int userDeptId = rs.get_fieldsInt("deptId", 0);
                //本部门
                if (iDeptSet == 1)
                {
                    iRootDeptId = userDeptId;
                }   //个人所属的单位
                else if (iDeptSet == 2)
                {
                    sql = "select orgId from ES_v_DeptOrg where deptId=?"; parms.Clear();
                    DBHelper.SetCol(ref parms, "deptId", userDeptId, ESDataTypes.esInteger);
                    rs = m_oDba.ExecQuery(sql, parms);
                    if (rs.eof)
                    {
                        return;
                    }
                    iRootDeptId = rs.get_fieldsInt("orgId", 0);
                }
            }
        }
        catch (Exception e)
        {
            SetErr("Error in cTmpRepo.GetGlobalSafe: " + e.Message, CESEnum_ErrType.Customed, "");
            throw e;
        }
        finally
        {
            // The using block disposes the last recordset assigned; a null rs is allowed by using
            // and does nothing.
            using (rs) { }
        }
    }

    /// <summary>
    /// Copies the grants of the template named fromRtName into x, replacing x.Acl. This lets one
    /// template take another's grants. An unknown name returns true and leaves x untouched.
    /// </summary>
    public bool GetAcl(ref cTmp x, string fromRtName)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", 1);
        MainTable.SetFilter("ObjName", fromRtName);
        if (!GetOne(true, "ES_Acl,ES_AclDept"))
        {
            return false;
        }
        if (MainTable.RecordNum == 0)
        {
            return true;
        }
        int objId = MainTable.GetFldValue<int>("ObjId");
        x.Acl.Clear();
        cBO b = x;
        _GetBO_Acl(ref b, objId);

        return true;
    }
    private void PrepareAclRelations(ref cTmp x, ref Dictionary<int, ESType_RuleRelation> relaCol)
    {
        cBO b = x;
        _NewAuthId(ref b);

        string finalDesc = "";
        string tmpDesc = "";
        ESType_RuleRelation rela = null;

        foreach (cBOAci cBOAci in x.Acl)
        {
            // Only data-scoped reads with an expression are compiled. Every other grant gets an
            // empty relation, so its data references are still written and cleared by SetAcl.
            if (cBOAci.AdvRead.ReadScope != CESEnum_TmpReadScope.byData || string.IsNullOrEmpty(cBOAci.AdvRead.ExpDesc))
            {
                rela = new ESType_RuleRelation();
                rela.RelaRtts = "";
                rela.RelaRtfs = "";
                rela.RelaDataTables = "";
                rela.RelaDataFields = "";
            }
            else
            {
                tmpDesc = cBOAci.AdvRead.ExpDesc;
                rela = new ESType_RuleRelation();
                finalDesc = GetReadFilterSql(x.RtId, ref tmpDesc, ref rela, "", "", cBOAci.AdvRead.ExpDts, cBOAci.AdvRead.ExpJoinCond);
                // The compiled spec is stored back on the grant before UpdAcl saves it.
                cBOAci.AdvRead.ExpSpec = finalDesc;
            }
            relaCol.Add(cBOAci.AuthId, rela);
        }
    }
    public bool SetAcl(ref cTmp x)
    {
        bool bDid = false;
        try
        {
            Dictionary<int, ESType_RuleRelation> col = new Dictionary<int, ESType_RuleRelation>();
            ESType_RuleRelation rela = null;
            cBO b = x;
            // Relations are compiled before the transaction starts. A compile error thrown there
            // is caught while bDid is still false, so nothing needs rolling back.
            PrepareAclRelations(ref x, ref col);
            BeginTrans(ref bDid);
            if (!UpdAcl(ref b))
            {
                return false;
            }
            foreach (int key in col.Keys)
            {
                rela = col[key];
                // Each grant's relation is recorded as a custom-query data reference under its
                // AuthId, in the same transaction as the grant update.
                dataRef.SetDataRef(Enum_DataRef_RefType.eRefInCustomQry, key.ToString(), rela.RelaRtts, rela.RelaRtfs, rela.RelaDataTables, rela.RelaDataFields, x.RtId);
            }
            return CommitTrans(ref bDid);
        }
        catch (Exception e)
        {
            SetErr("Error in cTmp.SetAcl: " + e.Message, CESEnum_ErrType.Customed, "");
            RollbackTrans(ref bDid);
            return false;
        }
        finally
        {
            EndTrans(bDid);
        }
    }
    private string GetReadFilterSql(string rtId, ref string filterCond, ref ESType_RuleRelation rela, string currRtt = "", string currRtf = "", string dts = "", string joinCond = "")
    {
        string ret = "";
        cRuleSelectRcId obj = new cRuleSelectRcId();
        obj.RtId = rtId;
        obj.FilterCond = filterCond;
        obj.Dts = dts;
        obj.JoinCond = joinCond;
        obj.UseIsNull = true;
        ret = obj.GetSpecXml(m_oConnState, currRtt, currRtf, true);
        if (string.IsNullOrEmpty(ret))
        {
            ThrowError(obj.ErrInfo);
        }
        if (!string.IsNullOrEmpty(currRtt) || !string.IsNullOrEmpty(currRtf))
        {
            filterCond = obj.FilterCond;
        }
        rela = obj.Rela;
        return ret;
    }

    public void GetDesigners(ref cTmp x, string rtName)
    {
        cBO b = x;
        GetDesigners_(ref b, rtName, CESEnum_objType.objRt);
    }

    public bool SetDesigners(cTmp x)
    {
        cBO b = x;
        return base.SetDesigners(b);
    }
    public bool CheckIn(string rtId)
    {
        bool bDid = false;
        try
        {
            BOTable subTable = SubTable("ES_Tmp");
            subTable.ClearValues();
            // Clears all four checkout fields for the template row; any failure is reported under
            // code 52806 with the message.
            subTable.SetFldValue("RtId", rtId, rtId);
            subTable.SetFldValue("IfCheckout", (int)0);
            subTable.SetFldValue("CheckoutBy", (int)0);
            subTable.SetFldValue("CheckoutByName", "");
            subTable.SetFldValue("CheckoutBySesId", "");
            BeginTrans(ref bDid);
            if (!subTable.Update2DB(-1, "", "IfCheckout,CheckoutBy,CheckoutByName,CheckoutBySesId"))
            {
                SetErr(subTable.ErrInfo);
                return false;
            }
            return CommitTrans(ref bDid);
        }
        catch (Exception e)
        {
            SetErr(52806, new string[]
            {
                e.Message
            });
            return false;
        }
        finally
        {
            EndTrans(bDid);
        }
    }
    /// <summary>
    /// Checks the template out to the current user. It reads the row and throws inside the try if
    /// the row is missing or already checked out. The file is downloaded before the transaction
    /// starts, so a download failure leaves the flags unchanged. Every thrown error ends up as code
    /// 52814 and a false return.
    /// </summary>
    public bool CheckOut(string rtId, ref string rtName, bool getFile, string workDir, ref string fileName, ref int fileFormat)
    {
        bool bDid = false;
        try
        {
            BOTable subTable = SubTable("ES_Tmp");
            subTable.ClearValuesAndFilter();
            subTable.SetFilter("RtId", rtId);
            string fields = "RtId,IfCheckout,CheckoutBy,CheckoutByName,CheckoutBySesId,RtName,FileFormat";
            if (!subTable.GetOne(fields))
            {
                ThrowError(subTable.ErrInfo);
            }
            if (subTable.RecordNum == 0)
            {
                ThrowError(52800, new string[0]);
            }
            // Any non-zero IfCheckout blocks, including a checkout held by the same user; the
            // holder's name goes into the error.
            if (subTable.GetFldValue<int>("IfCheckout") != 0)
            {
                ThrowError(52813, new string[]
                {
                    subTable.GetFldText("CheckoutByName")
                });
            }
            rtName = subTable.GetFldText("RtName");
            fileFormat = subTable.GetFldValue<int>("FileFormat");
            if (getFile)
            {
                DownloadTmpFile(rtId, ref fileName, workDir, GetFileExt((CESEnum_fileFormat)fileFormat));
            }
            BeginTrans(ref bDid);
            subTable.SetFldValue("IfCheckout", (int)1);
            subTable.SetFldValue("CheckoutBy", m_oConnState.loginInfo.userId);
            subTable.SetFldValue("CheckoutByName", m_oConnState.loginInfo.userName);
            subTable.SetFldValue("CheckoutBySesId", m_oConnState.loginInfo.sesId);
            if (!subTable.Update2DB(-1, "", "IfCheckout,CheckoutBy,CheckoutByName,CheckoutBySesId"))
            {
                ThrowError(subTable.ErrInfo);
            }
            // The recent-items entry is saved in the same transaction, so a failure there also
            // leaves the template not checked out.
            ESUserRepo eSUserRepo = new ESUserRepo();
            eSUserRepo.JoinTrans(this);
            if (!eSUserRepo.SaveURecent(m_oConnState.loginInfo.userId, Enum_URecType.eRecTmpOpen, rtId, 10))
            {
                ThrowError(eSUserRepo.ErrInfo);
            }
            return CommitTrans(ref bDid);
        }
        catch (Exception e)
        {
            SetErr(52814, new string[]
            {
                e.Message
            });
            return false;
        }
        finally
        {
            EndTrans(bDid);
        }
    }

    /// <summary>
    /// Runs the same existence and checkout checks as CheckOut without writing anything, and
    /// returns the name and stored format.
    /// </summary>
    private void GetTmpInfoForFile(string rtId, ref string rtName, ref CESEnum_fileFormat fileFormat)
    {
        BOTable subTable = SubTable("ES_Tmp");
        subTable.ClearValuesAndFilter();
        subTable.SetFilter("RtId", rtId);
        string fields = "RtId,IfCheckout,CheckoutBy,CheckoutByName,CheckoutBySesId,RtName,FileFormat";
        if (!subTable.GetOne(fields))
        {
            ThrowError(subTable.ErrInfo);
        }
        if (subTable.RecordNum == 0)
        {
            ThrowError(52800, new string[0]);
        }
        if (subTable.GetFldValue<int>("IfCheckout") != 0)
        {
            ThrowError(52813, new string[]
            {
                subTable.GetFldText("CheckoutByName")
            });
        }
        rtName = subTable.GetFldText("RtName");
        fileFormat = (CESEnum_fileFormat)subTable.GetFldValue<int>("FileFormat");
    }
    public bool GetTmpFile(string rtId, ref string fileName, ref string ext, CESEnum_fileFormat xlsDftFileFormat = CESEnum_fileFormat.xls, bool tmpChanged = true)
    {
        try
        {
            string rtName = "";
            CESEnum_fileFormat realFileFormat = CESEnum_fileFormat.xls;
            GetTmpInfoForFile(rtId, ref rtName, ref realFileFormat);
            // With the default xls format, templates stored in any other format are refused with
            // error 52815.
            if (xlsDftFileFormat == CESEnum_fileFormat.xls && realFileFormat != CESEnum_fileFormat.xls)
            {
                SetErr(52815, new string[]
                {
                    rtName
                });
                return false;
            }
            if (string.IsNullOrEmpty(ext))
            {
                ext = GetFileExt(realFileFormat);
            }
            //优化：若之前的已经下载过，则不再重复删除。（因为服务器的段map过去的地址不可以全读，所以为了优化速度选择这样的策略）
            bool flag = tmpChanged;
            // When tmpChanged is false, a file already at <work dir>/<rtId>.<ext> is reused. For
            // example, rtId "T7" with ext "xlsx" returns that path without a download if the file
            // exists.
            string targetFile = Pubfunc.FileSpec(DBHelper.GetKKWkDir(m_oConnState), rtId + "." + ext);
            if (!flag)
            {
                flag = !System.IO.File.Exists(targetFile);
            }
            if (flag)
            {
                if (!DownloadTmpFile(rtId, ref fileName, "", ext))
                {
                    return false;
                }
            }
            else
            {
                fileName = targetFile;
            }

            return true;
        }
        catch (ESCustomedException e)
        {
            SetErr(e);
            return false;
        }
        catch (Exception e)
        {
            SetErr("Error in cTmp.GetTmpFile: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }
    private bool DownloadTmpFile(string rtId, ref string fileName, string xlsWkDir = "", string ext = "xls")
    {
        // With no fileName, the target is <saveDir>/<rtId>.<ext>; otherwise the extension is
        // appended to fileName.
        string saveDir = xlsWkDir;
        if (string.IsNullOrEmpty(saveDir))
        {
            saveDir = DBHelper.GetKKWkDir(m_oConnState);
        }
        string realFile = "";
        if (string.IsNullOrEmpty(fileName))
        {
            realFile = Pubfunc.FileSpec(saveDir, rtId + "." + ext);
        }
        else
        {
            realFile = fileName + "." + ext;
        }
        string realFileName = "";
        Pubfunc.GetPureFileName(realFile, ref realFileName);
        // The value GetPureFileName returns for realFile is created as a directory when missing.
        if (!string.IsNullOrEmpty(realFileName) && !System.IO.Directory.Exists(realFileName))
        {
            System.IO.Directory.CreateDirectory(realFileName);
        }
        BOTable subTable = SubTable("ES_TmpAdd");
        subTable.ClearValuesAndFilter();
        subTable.SetFilter("RtId", rtId);
        if (!System.IO.Directory.Exists(saveDir))
        {
            System.IO.Directory.CreateDirectory(saveDir);
        }
        // SourceFilePath tells the table where to write the TmpFile content, and GetFldSource then
        // returns that file's path.
        subTable.SourceFilePath = saveDir;
        if (!subTable.GetOne("TmpFile"))
        {
            ThrowError(subTable.ErrInfo);
        }
        string tmpFile = subTable.GetFldSource("TmpFile");
        // No stored file content gives error 52805 and a false return instead of an exception.
        if (string.IsNullOrEmpty(tmpFile))
        {
            SetErr(52805, new string[]
            {
                rtId
            });
            return false;
        }
        //文件存在的时候，某些条件下会反写进去数据：在截获数据之后，会反写一次数据进去
        if (tmpFile != realFile)
        {
            // File.Move throws when the destination exists, so an older copy at realFile is
            // deleted first.
            if (System.IO.File.Exists(realFile))
            {
                System.IO.File.Delete(realFile);
            }
            System.IO.File.Move(tmpFile, realFile);
        }
        fileName = realFile;
        return true;
    }
    /// <summary>
    /// Maps xlsx, xlsm and xlsb to their own extensions; every other format, including xls, yields
    /// "xls".
    /// </summary>
    private string GetFileExt(CESEnum_fileFormat fileFormat = CESEnum_fileFormat.xls)
    {
        string ext = "xls";
        CESEnum_fileFormat eSEnum_fileFormat = fileFormat;
        if (eSEnum_fileFormat != CESEnum_fileFormat.xlsx)
        {
            if (eSEnum_fileFormat != CESEnum_fileFormat.xlsm)
            {
                if (eSEnum_fileFormat == CESEnum_fileFormat.xlsb)
                {
                    ext = "xlsb";
                }
            }
            else
            {
                ext = "xlsm";
            }
        }
        else
        {
            ext = "xlsx";
        }
        return ext;
    }
    /// <summary>
    /// Deletes a template and its dependents in one transaction. The removal covers workflows,
    /// rules, the data references of its three expressions and custom queries, its tables, and its
    /// delete, resave and init-data tasks. The object row is deleted after those. The log entry is
    /// written only after a successful commit.
    /// </summary>
    private bool DeleteTmp(int rtIdVal, string rtId, string rtName, bool try1Delref = false)
    {
        bool bDid = false;
        try
        {
            BeginTrans(ref bDid);
            cWorkflowRepo cWorkflowRepo = new cWorkflowRepo();
            cWorkflowRepo.JoinTrans(this);
            if (!cWorkflowRepo.Delete(rtId))
            {
                ThrowError(cWorkflowRepo.ErrInfo);
            }
            cRuleBaseRepo cRuleBaseRepo = new cRuleBaseRepo();
            cRuleBaseRepo.JoinTrans(this);
            if (!cRuleBaseRepo.DelByRt(rtId))
            {
                ThrowError(cRuleBaseRepo.ErrInfo);
            }
            dataRef.SetDataRef(Enum_DataRef_RefType.eRefInLockExp, rtId, "", "", "", "", "");
            dataRef.SetDataRef(Enum_DataRef_RefType.eRefInLockDeleteExp, rtId, "", "", "", "", "");
            dataRef.SetDataRef(Enum_DataRef_RefType.eRefInHidExp, rtId, "", "", "", "", "");
            //自定义查询所涉及的表的变化也记录下来
            dataRef.SetDataRef(Enum_DataRef_RefType.eRefInCustomQry, "", "", "", "", "", rtId);
            ESRtTableRepo eSRtTableRepo = new ESRtTableRepo();
            eSRtTableRepo.JoinTrans(m_oDba);
            if (!eSRtTableRepo.DeleteAll_(rtId))
            {
                ThrowError(eSRtTableRepo.ErrInfo);
            }
            ESDelTaskRepo eSDelTaskRepo = new ESDelTaskRepo();
            eSDelTaskRepo.JoinTrans(this);
            if (!eSDelTaskRepo.RemoveTemplateSteps(rtId))
            {
                ThrowError(eSDelTaskRepo.ErrInfo);
            }
            ESResaveTaskRepo eSResaveTaskRepo = new ESResaveTaskRepo();
            eSResaveTaskRepo.JoinTrans(this);
            if (!eSResaveTaskRepo.DeleteByRtId(rtId))
            {
                ThrowError(eSResaveTaskRepo.ErrInfo);
            }
            ESInitDataTaskRepo eSInitDataTaskRepo = new ESInitDataTaskRepo();
            eSInitDataTaskRepo.JoinTrans(this);
            if (!eSInitDataTaskRepo.DeleteByRtId(rtId))
            {
                ThrowError(eSInitDataTaskRepo.ErrInfo);
            }
            ClearFilter();
            MainTable.SetFilter("ObjId", rtIdVal);
            if (!Delete(true, true, true))
            {
                return false;
            }
            // After the delete, fields of link type 1 or 3 that no longer appear in ES_RtfLink are
            // reset to link type 0. The SQL uses getdate(), which is replaced by now() on MySQL
            // and MariaDB.
            string sqlStr = "update ES_Rtfs set LinkType=0,UpdTime=getdate() where (LinkType=1 or LinkType=3) and RtfId not in (select RtfId from ES_RtfLink)";
            if (m_oConnState.dbmsType == DBMSTypes.MySql || m_oConnState.dbmsType == DBMSTypes.MariaDB)
            {
                sqlStr = sqlStr.Replace("getdate()", "now()");
            }
            m_oDba.ExecSql(ref sqlStr, null, null, false, null);
            bool bRes = CommitTrans(ref bDid);
            if (bRes)
            {
                LogAction(ResourceExternal.LoadResString("R52816", "删除模板"), ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R52843", "删除模板 @ - @"), new string[]
                {
                    rtName,
                    ResourceExternal.LoadResString("R53161", "执行完毕")
                }), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", true, "");
            }
            return bRes;
        }
        catch (ESCustomedException eSCustomedException)
        {
            // On a custom error whose message contains "24103", invalid references are removed and
            // the delete is retried once. The retry passes false, so it cannot repeat again.
            if (try1Delref && eSCustomedException.Message.Contains("24103"))
            {
                DBHelper.DeleteInvalidRef(this.st);
                return DeleteTmp(rtIdVal, rtId, rtName, false);
            }
            SetErr(eSCustomedException);
            return false;
        }
        catch (Exception e)
        {
            SetErr("Error in cTmp.Delete: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bDid);
        }
    }
    public bool Delete(string rtId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RtId", rtId);
        MainTable.SetFilter("ObjType", 1);
        // Looks up the object row by RtId and ObjType 1; a template that does not exist counts as
        // already deleted and returns true.
        if (!MainTable.GetOne("ObjId,ObjName"))
        {
            SetErr(MainTable.ErrInfo);
            return false;
        }
        if (MainTable.RecordNum == 0)
        {
            return true;
        }
        int rtIdVal = MainTable.GetFldValue<int>("ObjId");
        string rtName = MainTable.GetFldValue<string>("ObjName");
        return DeleteTmp(rtIdVal, rtId, rtName, true);
    }

    public bool FromSXml(string s, string tmpFolder, ref cTmp x)
    {
        // XmlDocument.LoadXml throws XmlException on malformed input; only the root element is
        // passed on to FromXml.
        XmlDocument xml = new XmlDocument();
        xml.LoadXml(s);
        return FromXml(xml.DocumentElement, tmpFolder, ref x);
    }
}
