/*
 * Stores delete-detail rules: the shared rule row plus one sub-table row with the destination
 * template and data table. Init_ declares the sub-table and its key. RowToBO_ and BOToTable_ move
 * data between the loaded rows and cRuleDelDetail objects. Add and Update rebuild the rule spec
 * before writing, run the write inside a transaction that can join a caller's accessor, log the
 * action and reload the object after a commit. Add also asks the table repository to create a
 * special table for the destination table. RefreshSpec_ re-saves stored rules to rebuild their
 * specs, and _ImportRuleFromEslcxFile builds a rule from an XML node, checks its destination, then
 * adds or updates it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Xml;
using ClESRule;
using CLDBCommon;

namespace ESTypeDesign
{
    #region 记录删除操作明细
    /// <summary>
    /// 记录删除操作明细。
    /// </summary>
    public class cRuleDelDetailRepo : cRuleBaseRepo
    {
        public cRuleDelDetailRepo()
        {
        }
        /// <summary>
        /// 每个子类，必须定义自己的DIC表结构。实际上就是添加表和字段的信息
        /// </summary>
        protected override void Init_()
        {
            //
            // 使用一个子表
            //
            base.Init_();
            // One sub-table, linked one-to-one to the rule row.
            this.AddSubTable(ESCst.cst_SysTab_RuleDelDetail, "ES_v_RuleDelDeta", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One);
            // RuleId is the link to the main rule row and has length 20.
            this.AddFldInSub(ESCst.cst_SysTab_RuleDelDetail, ESCst.cst_FldName_RuleId, ESDataTypes.String, "", "", 20, true, CESEnum_SysId.none,false, "",true, "", false);
            this.AddFldInSub(ESCst.cst_SysTab_RuleDelDetail, "RtIdDest", ESDataTypes.String, "", "", 20, false, CESEnum_SysId.none, false);
            this.AddFldInSub(ESCst.cst_SysTab_RuleDelDetail, "DtIdDest", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);

            // DtName and RtNameDest differ from the fields above only in the last flag, and
            // BOToTable_ writes neither of them.
            this.AddFldInSub(ESCst.cst_SysTab_RuleDelDetail, "DtName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);
            this.AddFldInSub(ESCst.cst_SysTab_RuleDelDetail, "RtNameDest", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);

            this.AddFldInSub(ESCst.cst_SysTab_RuleDelDetail, ESCst.cst_FldName_UpdTime, ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false);
            // Joins the sub-table to the main table on RuleId with cascade as the first delete
            // action.
            this.AddFk(ESCst.cst_SysTab_RuleDelDetail, ESCst.cst_FldName_RuleId, ESCst.cst_FldName_RuleId, BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
        }
        protected override void GetBO_()
        {
            base.GetBO_();
        }
        /// <summary>
        /// Fills the shared rule fields from main-table row `row`. It then scans the sub-table for
        /// the first row with the same RuleId. When no row matches, the four destination fields
        /// keep their defaults.
        /// </summary>
        private cRuleDelDetail RowToBO_(int row = 0)
        {
            cRuleDelDetail res = new cRuleDelDetail();
            res.ExistsInDB = true;

            cRuleBase x = res;
            this._GetBO0(ref x, row);
            BOTable oTab = null;

            oTab = this.SubTable(ESCst.cst_SysTab_RuleDelDetail);
            for (int i = 0; i < oTab.RecordNum; i++)
            {
                if (oTab.GetFldValue<string>(ESCst.cst_FldName_RuleId, i) != res.RuleId)
                    continue;

                res.RtIdDest = oTab.GetFldValue<string>("RtIdDest", i);
                res.DtIdDest = oTab.GetFldValue<int>("DtIdDest", i);
                res.DtNameDest = oTab.GetFldValue<string>("DtName", i);
                res.RtNameDest = oTab.GetFldValue<string>("RtNameDest", i);
                break;
            }
            return res;
        }

        protected override void SetBO_()
        {
            base.SetBO_();
        }

        /// <summary>
        /// Clears the loaded values first, so any rows read before this call are gone.
        /// </summary>
        private void BOToTable_(cRuleDelDetail x)
        {
            ClearValues();
            this._SetBO0(x);

            int row = 0;
            BOTable oTab = this.SubTable(ESCst.cst_SysTab_RuleDelDetail);
            // The rule's old id goes in as well, so an update can find the existing row when the
            // id has changed.
            oTab.SetFldValue(ESCst.cst_FldName_RuleId, x.RuleId, x.OldId, row, null, Enum_FldValueState.normal, true, false);
            oTab.SetFldValue("RtIdDest", x.RtIdDest, row, false);
            oTab.SetFldValue("DtIdDest", x.DtIdDest, row, false);

        }

        /// <summary>
        /// Returns false on a spec error, on a failed insert or table creation, or on a caught
        /// exception. When dba is given, the work joins that accessor's transaction.
        /// </summary>
        public bool Add(ref cRuleDelDetail x, CLDBCommon.IDBAccessor dba = null)
        {
            bool hasStartTrans = false;
            try
            {
                if (dba !=  null)
                    this.JoinTrans(dba);

                x.ErrInfo.Reset();
                cRuleBase xx = x;
                this.PrepareSave_(ref xx);
                // The spec is built before any table write. A spec error is copied to this
                // repository and nothing is saved.
                x.RuleSpec = x.MakeRowForRuleSpec_(this.m_oConnState);
                if (x.ErrInfo.HasError())
                {
                    this.SetErr(x.ErrInfo);
                    return false;
                }

                this.BOToTable_(x);
                // hasStartTrans records whether this call opened the transaction, and the finally
                // block passes it to EndTrans.
                this.BeginTrans(ref hasStartTrans);

                if (!this.Add(false, "", true))
                    return false;
                
                ESDBTableRepo rp = new ESDBTableRepo();
                rp.JoinTrans(this.m_oDba);

                // Joins the same transaction, so a failure here returns before the commit.
                if (!rp.CreateSpecialTable(x.DtNameDest, 2))
                {
                    this.SetErr(rp.ErrInfo);
                    return false;
                }

                this.LogAction(35825, this.GetErrMsg(35826, x.RuleName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);

                bool bResult  = this.CommitTrans(ref hasStartTrans);
                // Reloads the object from the database only after a successful commit.
                if (bResult)
                    x.RefreshByDB_();
                return bResult;
            }
            catch (System.Exception ex)
            {
                this.SetErr("Error in RuleInsDetail.Add: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(hasStartTrans);
            }
        }

        /// <summary>
        /// 查表。若不存在则返回null.
        /// 注意：返回的数据中包括主表和从表的所有字段
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public cRuleDelDetail GetOne(string id)
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter(ESCst.cst_FldName_RuleId, id);

            // Loads the main and sub rows; null when nothing matches the id.
            if (!GetOne(false, "", "", true))
                return null;
            return RowToBO_();
        }

        /// <summary>
        /// 按规则名称和模板Id查表。若不存在则返回null.
        /// </summary>
        /// <param name="name"></param>
        /// <param name="rtId"></param>
        /// <returns></returns>
        public cRuleDelDetail GetOne(string name, string rtId)
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter(ESCst.cst_FldName_RuleName, name);
            this.MainTable.SetFilter(ESCst.cst_FldName_RtId, rtId);

            if (!GetOne(false, "", "", true))
                return null;
            return RowToBO_();
        }

        
        /// <summary>
        /// Deletes the rule row with the given id and logs it, all inside one transaction.
        /// </summary>
        public bool Delete(string ruleId)
        {
            bool hasStartTrans = false;

            try
            {
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter(ESCst.cst_FldName_RuleId, ruleId);
                this.BeginTrans(ref hasStartTrans);

                if (!this.Delete(true, false, true))
                    return false;

                this.LogAction(35827, this.GetErrMsg(35828, ruleId), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                return this.CommitTrans(ref hasStartTrans);
            }
            catch (System.Exception ex)
            {
                this.SetErr("Error in cRuleInsDetail.Delete: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(hasStartTrans);
            }
        }

        public bool Update(ref cRuleDelDetail x, CLDBCommon.IDBAccessor dba = null, string replaceDtName = "", string replaceFldNames = "")
        {
            bool hasStartTrans = false;
            try
            {
                if (dba !=  null)
                    this.JoinTrans(dba);

                x.ErrInfo.Reset();
                cRuleBase xx = x;
                this.PrepareSave_(ref xx);
                // The rename arguments go only into the spec build, which rewrites the rule's
                // names before the spec is made.
                x.RuleSpec = x.MakeRowForRuleSpec_(this.m_oConnState, replaceDtName, replaceFldNames);
                if (x.ErrInfo.HasError() )
                {
                    this.SetErr(x.ErrInfo);
                    return false;
                }

                this.BOToTable_(x);

                this.BeginTrans(ref hasStartTrans);

                if (!this.Update(false, "", false, ""))
                    return false;

                this.LogAction(35829, this.GetErrMsg(35830, x.RuleName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);

                bool bResult = this.CommitTrans(ref hasStartTrans);
                if (bResult)
                    x.RefreshByDB_();
                return bResult;
            }
            catch (System.Exception ex)
            {
                this.SetErr("Error in cRuleDelDetail.Update: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(hasStartTrans);
            }
        }
        //
        // 检查或刷新规则的Spec
        //
        internal bool RefreshSpec_(string ruleIds, string replaceDtName = "", string replaceFldNames = "")
        {
            // An empty id list counts as success with nothing to do.
            if (string.IsNullOrEmpty(ruleIds))
                return true;

            try
            {
                this.ClearValuesAndFilter();
                // The first id opens an "in" filter and each further id is added to it. Example:
                // "r1,r2" filters RuleId in (r1, r2), narrowed to delete-detail rules.
                string[] rs = ruleIds.Split(',');
                this.MainTable.SetFilter(ESCst.cst_FldName_RuleId, rs[0], "in");
                for (int i = 1; i < rs.Length; i++)
                    this.MainTable.AddValue2Filter(ESCst.cst_FldName_RuleId, rs[i]);

                this.MainTable.SetFilter(ESCst.cst_FldName_RuleType, (int)Enum_RuleType.eRuleDelDetail);
                if (!this.GetList(true, false, "", false, "", "", false))
                    return false;

                cRuleDelDetail x = null;
                List<cRuleDelDetail> arr = new List<cRuleDelDetail>();
                // Every row becomes an object before any update runs, because Update reloads the
                // repository tables through BOToTable_ and would replace the loaded rows.
                for (int row = 0; row < this.MainTable.RecordNum; row++)
                {
                    x = RowToBO_(row);
                    arr.Add(x);
                }

                for (int i = 0; i < arr.Count; i++)
                {
                    x = arr[i];
                    // Stops at the first rule that fails to update.
                    if (!this.Update(ref x, null, replaceDtName, replaceFldNames))
                        return false;
                }
                return true;
            }
            catch (System.Exception ex)
            {
                this.SetErr("Error in cRuleDelDetail.RefreshSpec_: "+ ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }



        //
        // 通过Ruleid获取规则信息。ruleIds之间采用逗号间隔
        //
        public cRuleDelDetails GetList(string ruleIds, bool containDisabled = false)
        {
            try
            {
                this.ClearValuesAndFilter();
                this.MainTable.SetFilterIn(ESCst.cst_FldName_RuleId, ruleIds);

                // Unless asked otherwise, leaves out rules whose Op matches the disabled value
                // under a "not like" test.
                if (!containDisabled)
                    this.MainTable.SetFilter(ESCst.cst_FldName_Op, ((int)Enum_esRuleOp.eDisabled).ToString(), "not like");

                if (!this.GetList(true, false, "", false, "", "", false))
                    return null;

                cRuleDelDetails res = new cRuleDelDetails();
                for (int i = 0; i < this.MainTable.RecordNum; i++)
                    res.Add(this.RowToBO_(i));
                return res;
            }
            catch (System.Exception ex)
            {
                this.SetErr(ex);
                return null;
            }
        }
        
        //
        // 从配置节点导入规则
        //
        internal cRuleBase _ImportRuleFromEslcxFile(System.Xml.XmlElement oRuleNode, string rtId, string parentRuleId = "")
        {
            // The new rule gets the given template id.
            cRuleDelDetail rx = new cRuleDelDetail();
            rx.RtId = rtId;

            if (!string.IsNullOrEmpty(parentRuleId))
            {
                // With a parent id, the stored rule replaces the new object and keeps its own
                // template id, so the import updates it. A missing parent gives null.
                rx = GetOne(parentRuleId);
                if (rx == null) return null;
            }

            //
            // 分析配置信息
            //
            rx.RuleName = Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_RuleName, "");
            rx.RuleType = (Enum_RuleType)Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_RuleType, 0);
            rx.FilterCond = Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_FilterCond, "");
            rx.Op = Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_Op, "");
            rx.AppOrder = Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_AppOrder, 0);
            rx.DbType = (DBMSTypes)Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_DBType, 0);
            rx.RtNameDest = Pubfunc.getNodeAttr(oRuleNode, "RtNameDest", "");
            rx.AppHide = Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_AppHide, 0)!=0;
            rx.AppMenu = Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_AppMenu, 0)!=0;
            rx.AppVBA = Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_AppVBA, 0)!=0;
            rx.UseIsNull = Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_UseIsNull, 0)!=0;
            rx.UpdTmpCase = Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_UpdTmpCase, 0)!=0;
            rx.UpdWfHisData = Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_UpdWfHisData, 0)!=0;
            rx.RuleRemark = Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_RuleRemark, "");

            rx.ExecCond = Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_ExecCond, "");
            rx.ReSave = Pubfunc.getNodeAttr(oRuleNode, ESCst.cst_FldName_ReSave, 0)!=0;

            cTmpRepo r = new cTmpRepo();
            r.Connect(this.m_oDba);
            // The destination template is given by name and resolved to its id here.
            rx.RtIdDest = r.GetRtIdByName(rx.RtNameDest);

            rx.DtNameDest = Pubfunc.getNodeAttr(oRuleNode, "DtNameDest", "");

            //获取目标表的Id，并检查数据表的合法性
            ESDBTableRepo dr = new ESDBTableRepo();
            dr.Connect(this.m_oDba);
            ESDBTable dt = dr.GetOne(rx.DtNameDest, true, true);
            // The destination table must exist; the table repository's error is passed on.
            if (dt == null)
            {
                this.SetErr(dr.ErrInfo);
                return null;
            }

            // 目标数据表必须属于当前模板
            if (!Pubfunc.f_itemExists(rx.RtIdDest , dt.MapByRtIds))
            {
                this.SetErr(string.Format("Table '{0}' is not defined on template '{1}'", rx.DtNameDest, rx.RtNameDest), CESEnum_ErrType.Customed);
                return null;
            }

            rx.DtIdDest = dt.Id;

            //生成描述信息
            rx.MakeDesc();

            bool b = false;
            // Rules loaded from the database are updated; a newly built rule is added.
            if (rx.ExistsInDB)
                b = this.Update(ref rx);
            else
                b = this.Add(ref rx);

            if (!b)
                return null;
            //
            // 返回导入的规则对象
            //
            return rx;
        }
    }
    #endregion
}
