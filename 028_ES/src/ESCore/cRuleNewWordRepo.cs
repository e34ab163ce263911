/*
 * Reads and writes cRuleNewWord rules. The base repository handles the shared rule row, and Init_
 * adds two sub tables joined by RuleId: one row of target-type settings and many fill rows that
 * describe how target fields are filled. Reads set filters on the main table and load rows, and
 * then m_CurObj assembles one object per main row by picking the matching sub rows. Saves prepare
 * and validate the rule and copy it into the tables through SaveBO2DB, then run the base add or
 * update inside a transaction, log the action and refresh the object on commit. Batch spec
 * refresh, type-name lookup for export and XML import are built on these paths.
 */
using System;

using System.Collections.Generic;
using CLDBCommon;
using System.Data;


using System.Xml;


namespace ESCore
{
    public class cRuleNewWordRepo : cRuleBaseRepo
    {
        #region 构造和初始化

        public cRuleNewWordRepo()
        {
        }

        protected override void Init_()
        {
            base.Init_();

            AddSubTable("ES_RuleNewWord", "ES_v_RuleNewWord", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2One, "", "");
            AddFldInSub("ES_RuleNewWord", "RuleId", ESDataTypes.esString, "", "", 20, true);
            AddFldInSub("ES_RuleNewWord", "RtIdDest", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
            AddFldInSub("ES_RuleNewWord", "DistinctFromSelf", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_RuleNewWord", "IfQuickOpen", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_RuleNewWord", "UpdTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // RtNameDest, and in the fill table FldName, BaseType, RttId and Style, are read back
            // by m_CurObj but never written by SaveBO2DB. They are registered with a different
            // trailing flag than the stored fields.
            AddFldInSub("ES_RuleNewWord", "RtNameDest", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);

            AddFk("ES_RuleNewWord", "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);

            // Fill rows relate one-to-many to the rule. m_CurObj collects every row with the
            // rule's RuleId, and SaveBO2DB writes one row per FillManner entry.
            AddSubTable("ES_URuleFillRt", "ES_v_URuleFillRt", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2Many, "", "");
            AddFldInSub("ES_URuleFillRt", "RuleId", ESDataTypes.esString, "", "", 20);
            AddFldInSub("ES_URuleFillRt", "RtfIdDest", ESDataTypes.esInt);
            AddFldInSub("ES_URuleFillRt", "Expr", ESDataTypes.esString, "", "", 3000);
            AddFldInSub("ES_URuleFillRt", "IfIndex", ESDataTypes.esInt);
            AddFldInSub("ES_URuleFillRt", "FldName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_URuleFillRt", "BaseType", ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_URuleFillRt", "RttId", ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_URuleFillRt", "Style", ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_URuleFillRt", "RtfNo", ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);

            AddFldInSub("ES_URuleFillRt", "UpdTime", ESDataTypes.esDateTime);

            AddFk("ES_URuleFillRt", "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        }

        protected override void GetBO_()
        {
            base.GetBO_();
        }

        #endregion

        #region 从数据库转换读取BO

        // 读取一个单据
        cRuleNewWord m_CurObj(int rowindex = 0)
        {
            cRuleNewWord obj = new cRuleNewWord();
            // Marked as stored because the object is built from database rows; Xml2RuleNewWord
            // later uses this flag to choose Update over Add.
            obj.ExistsInDB = true;
            cRuleBase obj_base = obj;
            _GetBO0(ref obj_base, rowindex);
            // Sub1
            BOTable oSub = null;
            oSub = this.SubTable("ES_RuleNewWord");
            // After a list read, the sub tables can hold rows for several rules, so each row is
            // checked against this rule's RuleId. The first match is used and the loop stops.
            for (int i = 0; i < oSub.RecordNum; i++)
            {
                if (oSub.GetFldValue<string>("RuleId", i) != obj.RuleId)
                    continue;

                obj.RtIdDest = oSub.GetFldValue<string>("RtIdDest", i);
                // Stored flags are ints: exactly 1 means true, and any other value, such as 2,
                // gives false.
                obj.DistinctFromSelf = oSub.GetFldValue<int>("DistinctFromSelf", i) == 1;
                obj.RtNameDest = oSub.GetFldValue<string>("RtNameDest", i);
                obj.IfQuickOpen = oSub.GetFldValue<int>("IfQuickOpen", i) == 1;
                break;
            }

            // Sub2
            oSub = this.SubTable("ES_URuleFillRt");
            CESType_URuleFillRt aItem = null;
            for (int i = 0; i < oSub.RecordNum; i++)
            {
                if (oSub.GetFldValue<string>("RuleId", i) != obj.RuleId)
                    continue;

                // Each matching fill row becomes one item in FillManner, keyed by its RtfIdDest as
                // text.
                aItem = new CESType_URuleFillRt();
                aItem.RtfIdDest = oSub.GetFldValue<int>("RtfIdDest", i);
                aItem.Expr = oSub.GetFldValue<string>("Expr", i);
                aItem.IfIndex = oSub.GetFldValue<int>("IfIndex", i) == 1;
                aItem.FldName = oSub.GetFldValue<string>("FldName", i);
                aItem.BaseType = (CESEnum_BaseType)oSub.GetFldValue<int>("BaseType", i);
                aItem.RttId= oSub.GetFldValue<int>("RttId", i);
                aItem.Style = (CESEnum_TabStyle)oSub.GetFldValue<int>("Style", i);

                // 加入填入主键，方便与界面传递数据
                obj.FillManner.Add(aItem.RtfIdDest.ToString(), aItem, aItem.RtfIdDest);
            }

            return obj;
        }

        #endregion  从数据库转换读取BO

        #region 把BO的值，保存到数据库，对MainTable、SubTable设值

        protected override void SetBO_()
        {
            base.SetBO_();
        }

        void SaveBO2DB(cRuleNewWord obj)
        {
            // ClearValues runs first so rows left from an earlier read or save are not written
            // again with this rule.
            this.ClearValues();

            _SetBO0(obj);
            // Sub1
            int i = 0;
            BOTable oSub = null;
            oSub = this.SubTable("ES_RuleNewWord");
            // The single settings row always goes at index 0.
            oSub.SetFldValue("RuleId", obj.RuleId, obj.OldId, i);
            oSub.SetFldValue("RtIdDest", obj.RtIdDest, i, false, null, Enum_FldValueState.normal, true, false, true);
            oSub.SetFldValue("DistinctFromSelf", obj.DistinctFromSelf ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
            oSub.SetFldValue("IfQuickOpen", obj.IfQuickOpen ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
            // Sub2
            oSub = this.SubTable("ES_URuleFillRt");
            CESType_URuleFillRt fill;
            // Fill rows are written at the same index as their position in FillManner. Only
            // RuleId, RtfIdDest, Expr and IfIndex are stored, with IfIndex written as 1 or 0.
            for (int j = 0; j < obj.FillManner.Count; j++)
            {
                fill = obj.FillManner.Item(j);
                oSub.SetFldValue("RuleId", obj.RuleId, obj.OldId, j);
                oSub.SetFldValue("RtfIdDest", fill.RtfIdDest, j, false, null, Enum_FldValueState.normal, true, false, true);
                oSub.SetFldValue("Expr", fill.Expr, j, false, null, Enum_FldValueState.normal, true, false, true);
                oSub.SetFldValue("IfIndex", fill.IfIndex ? 1 : 0, j, false, null, Enum_FldValueState.normal, true, false, true);
            }
        }


        #endregion 把BO的值，保存到数据库，对MainTable、SubTable设值

        #region 数据库操作

        public bool Add(ref cRuleNewWord x, CLDBCommon.IDBAccessor dba = null)
        {
            bool ifTrans = false;
            try
            {
                // With an outside accessor, this save joins that accessor's transaction.
                if (dba != null)    // 加入带事务的连接
                    this.JoinTrans(dba);

                x.ErrInfo.Reset();

                cRuleBase objBase = x;
                // PrepareSave_ and MakeRuleSpec run before any table is filled; any error they
                // record ends the call with false and no database work.
                this.PrepareSave_(ref objBase);
                x.RuleSpec = x.MakeRuleSpec(m_oConnState, "", "");
                if (x.ErrInfo.HasError())
                {
                    SetErr(x.ErrInfo);
                    return false;
                }

                // 保存基本信息，以便处理下面的子表记录
                this.SaveBO2DB(x);

                // The tables are filled before the transaction starts. BeginTrans sets ifTrans,
                // and the finally block passes it to EndTrans, so an early return or an exception
                // after this point still ends the transaction.
                this.BeginTrans(ref ifTrans);

                if (!Add(false))
                    return false;

                LogAction(35864, GetErrMsg(35865, new string[] { x.RuleName }), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);

                bool ifSucc = CommitTrans(ref ifTrans);
                if (ifSucc)     // 成功了，标识一下对象BO中的相应属性
                {
                    // Only after a successful commit is the object refreshed to match the
                    // database.
                    x.RefreshByDB_(); // 重置一下相关属性
                }
                return ifSucc;
            }
            catch (Exception exp)
            {
                // Exceptions are turned into a Customed error on the repository and a false
                // result, not rethrown.
                this.SetErr("Error in cRuleNewWord.Add: " + exp.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(ifTrans);
            }
        }


        public cRuleNewWord GetOne(string id, bool getMoreInfo2Export = false)
        {
            // 准备让数据库中的过滤和排序生效
            this.ClearValuesAndFilter();

            MainTable.SetFilter("RuleId", id, "=");

            // 读取，读出的第一条记录即缺省为当前有效记录
            bool ifget = GetOne(false);
            if (!ifget)
                return null;

            cRuleNewWord obj = m_CurObj();
            // Target document names are looked up only for export, which costs a separate query on
            // ES_v_Rtfs.
            if (getMoreInfo2Export)
            {
                FillDtNames(ref obj);
            }

            return obj;
        }

        public cRuleNewWord GetOne(string name, string rtId)
        {
            this.ClearValuesAndFilter();

            // Both filters apply, so the rule must match the name and the RtId.
            MainTable.SetFilter("RuleName", name, "=");
            MainTable.SetFilter("RtId", rtId, "=");

            bool ifget = GetOne(false);
            if (!ifget)
                return null;

            return m_CurObj();

        }

        public bool Delete(string ruleId)
        {
            bool ifTrans = false;
            try
            {
                this.ClearValuesAndFilter();

                this.MainTable.SetFilter("RuleId", ruleId, "=");

                this.BeginTrans(ref ifTrans);

                // A false result returns before CommitTrans is reached, and the finally block
                // still ends the transaction.
                if (!this.Delete(true, false, true))
                    return false;

                // The log entry names the rule id, whereas Add and Update log the rule name.
                this.LogAction(35866, GetErrMsg(35867, new string[] { ruleId }), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);

                return this.CommitTrans(ref ifTrans);
            }
            catch (System.Exception exp)
            {
                this.SetErr("Error in cRuleNewWord.Delete: " + exp.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(ifTrans);
            }
        }

        /// <summary>
        /// 更新一条，可以使用外部的连接
        /// </summary>
        /// <param name="x"></param>
        /// <param name="dba">外部带事务的连接</param>
        /// <param name="replaceDtName"></param>
        /// <param name="replaceFldNames"></param>
        /// <returns></returns>
        public bool Update(ref cRuleNewWord x, CLDBCommon.IDBAccessor dba = null
            , string replaceDtName = "", string replaceFldNames = "")
        {
            bool ifTrans = false;
            try
            {
                if (dba != null)    // 加入带事务的连接
                    this.JoinTrans(dba);

                x.ErrInfo.Reset();

                // 将BO中的主表在保存之前的其它数据进行设置，比如合并字段、从子表中填充字段值等
                cRuleBase objBase = x;
                this.PrepareSave_(ref objBase);
                // Same sequence as Add, except that the replace names reach MakeRuleSpec for the
                // rebuilt spec and the base Update is used.
                x.RuleSpec = x.MakeRuleSpec(m_oConnState, replaceDtName, replaceFldNames);
                if (x.ErrInfo.HasError())
                {
                    SetErr(x.ErrInfo);
                    return false;
                }

                // 保存基本信息，以便处理下面的子表记录
                this.SaveBO2DB(x);

                this.BeginTrans(ref ifTrans);

                if (!this.Update(false, "", false, ""))
                    return false;

                this.LogAction(35868, GetErrMsg(35869, new string[] { x.RuleName }), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);

                bool ifSucc = this.CommitTrans(ref ifTrans);
                if (ifSucc)
                {
                    x.RefreshByDB_();     // 设置为已经是数据中的旧值
                }

                return ifSucc;

            }
            catch (System.Exception exp)
            {
                this.SetErr("Error in cRuleNewWord.Update: " + exp.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(ifTrans);
            }
        }

        /// <summary>
        /// 批量更新一批规则的规格说明
        /// </summary>
        /// <param name="ruleIds">逗号分隔的规则编号</param>
        /// <param name="replaceDtName">在替换SQL中的属性名时，指定可以替换的单据类型名称，如果包含则替换</param>
        /// <param name="replaceFldNames">在替换SQL中的属性名时，指定可以替换的属性名称，可以多个，逗号分隔</param>
        internal bool RefreshSpec_(string ruleIds, string replaceDtName = "", string replaceFldNames = "")
        {
            // An empty id list counts as success with nothing to refresh.
            if (string.IsNullOrEmpty(ruleIds))
                return true;
                       
            try
            {
                // 准备按单据编号过滤
                ClearValuesAndFilter();
                string[] ids = ruleIds.Split(',');
                // The first id opens an "in" filter and the rest are appended, so "R1,R2,R3"
                // filters RuleId in R1, R2 and R3. The RuleType filter keeps out rules of other
                // kinds.
                MainTable.SetFilter("RuleId", ids[0], "in");
                for (int i = 1; i < ids.Length; i++)
                {
                    MainTable.AddValue2Filter("RuleId", ids[i]);
                }
                MainTable.SetFilter("RuleType", (int)Enum_RuleType.eRuleNewWord, "=");
                // 读取，读出的第一条记录即缺省为当前有效记录
                bool ifget = GetList(true, false, "", false);
                if (!ifget)
                    return false;

                cRuleNewWord rule = null;

                // 先全部读出来，后进行处理，由于循环要多次处理
                List<cRuleNewWord> lst = new List<cRuleNewWord>();
                // All rules are built into a list first, because each Update calls SaveBO2DB,
                // which starts with ClearValues on these same tables while the loop would still be
                // reading MainTable.
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    rule = m_CurObj(i);

                    lst.Add(rule);
                }

                for (int i = 0; i < lst.Count; i++)
                {
                    rule = lst[i];

                    // Each Update gets no outside accessor, so each commits on its own. A failure
                    // stops the loop, but rules updated before it stay saved, and the error comes
                    // from that Update.
                    if (!this.Update(ref rule, null, replaceDtName, replaceFldNames))
                        return false;
                }

                return true;
            }
            catch (System.Exception exp)
            {
                this.SetErr("Error in cRuleNewWord.RefreshSpec_: " + exp.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }

        /// <summary>
        /// 获取指定编号的规则信息
        /// </summary>
        /// <returns></returns>
        public cRuleNewWords GetList(string ruleIds, bool containDisabled = false)
        {
            try
            {
                // 准备让数据库中的过滤和排序生效
                this.ClearValuesAndFilter();

                // 过滤符合ID的条件
                this.MainTable.SetFilterIn("RuleId", ruleIds);
                // 过滤已经禁用的规则
                if (!containDisabled)
                {
                    // Disabled rules are excluded by matching Op against the eDisabled code with
                    // "not like".
                    this.MainTable.SetFilter("Op", ((int)Enum_esRuleOp.eDisabled).ToString(), "not like");
                }

                // 读取，读出的第一条记录即缺省为当前有效记录
                bool ifget = this.GetList(true, false, "", false);
                // A false read result gives null, not an empty list.
                if (!ifget)
                    return null;

                cRuleNewWords lstRet = new cRuleNewWords();
                // 循环
                for (int i = 0; i < this.MainTable.RecordNum; i++)
                {
                    lstRet.Add(m_CurObj(i));
                }

                return lstRet;
            }
            catch (System.Exception exp)
            {
                this.SetErr("Error in cRuleNewWordRepo.GetList:" + exp.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }

        // 为填写方式补充目标属性所在的单据名称
        void FillDtNames(ref cRuleNewWord x)
        {
            // Builds a comma-separated list of target field ids; with no fill items, nothing is
            // queried.
            string s = "";
            foreach (CESType_URuleFillRt fi in x.FillManner)
            {
                 Pubfunc.f_appItemToList(fi.RtfIdDest.ToString(), ref s, ",");
            }
            if (string.IsNullOrEmpty(s))
                return;

            // A separate BOTable on the same accessor reads ES_v_Rtfs, so the repository's own
            // table values are not changed by this lookup.
            BOTable table = new BOTable();
            table.Connect(this.m_oDba);
            table.SetTableName("ES_v_Rtfs", "", "", "");
            // 添加要获取的字段
            table.AddField("RtfId", ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "");
            table.AddField("DtName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "");
            table.AddField("FldName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "");
                        
            // 添加过滤条件
            table.SetFilterIn("RtfId", s);
            // 读取
            if (!table.GetList(false, ""))
            {
                // A read failure is raised through ThrowError rather than returned, and GetOne
                // does not catch it.
                ThrowError(table.ErrInfo);
            }
            if (table.RecordNum == 0)
                return;
            int RtfId = 0;
            string rt = "";

            string fldName = "";
            for (int ib = 0; ib < table.RecordNum; ib++)
            {
                RtfId = table.GetFldValue<int>("RtfId", ib);
                rt = table.GetFldText("DtName", ib);
                fldName = table.GetFldText("FldName", ib);

                // Each returned row sets DtName on the first fill item with that RtfIdDest; items
                // that no row matches keep their DtName.
                foreach (CESType_URuleFillRt fi in x.FillManner)
                {
                    if (fi.RtfIdDest==RtfId)
                    {
                        fi.DtName = rt;
                        break;
                    }
                }
                
            }
        }

        /// <summary>
        /// 从XML导入一个规则，已存在则更新，否则新增
        /// </summary>
        /// <param name="XmlE"></param>
        /// <param name="rtIdSrc"></param>
        /// <param name="ruleIdSet"></param>
        /// <returns></returns>
        internal cRuleBase Xml2RuleNewWord(XmlElement XmlE, string rtIdSrc, string ruleIdSet = "")
        {


            cRuleNewWord rule = new cRuleNewWord();

            rule.RtId = rtIdSrc;

            ESTmpWordRepo rtRepo = new ESTmpWordRepo();
            rtRepo.Connect(this.m_oDba);
            // A non-empty ruleIdSet replaces the fresh object with the stored rule, so rtIdSrc
            // applies only to new rules. If that id is not found, the import returns null.
            if (!String.IsNullOrEmpty(ruleIdSet))
            {
                rule = GetOne(ruleIdSet);
                if(rule==null)
                {
                    return null;
                }
            }

            rule.RuleName = Pubfunc.getNodeAttr(XmlE, "RuleName");
            // Numeric attributes default to 0 when absent, and flags become true for any non-zero
            // value.
            rule.RuleType = (Enum_RuleType)Pubfunc.getNodeAttr(XmlE, "RuleType", 0);
            rule.FilterCond = Pubfunc.getNodeAttr(XmlE, "FilterCond");
            rule.ExecCond = Pubfunc.getNodeAttr(XmlE, "ExecCond");
            rule.Op = Pubfunc.getNodeAttr(XmlE, "Op");
            rule.AppOrder = Pubfunc.getNodeAttr(XmlE, "AppOrder", 0);
            rule.DbType = (DBMSTypes)Pubfunc.getNodeAttr(XmlE, "DBType", 0);                       
            rule.AppHide = (Pubfunc.getNodeAttr(XmlE, "AppHide", 0) != 0);            
            rule.AppMenu = (Pubfunc.getNodeAttr(XmlE, "AppMenu", 0) != 0);
            rule.AppVBA = (Pubfunc.getNodeAttr(XmlE, "AppVBA", 0) != 0);
            rule.UseIsNull = (Pubfunc.getNodeAttr(XmlE, "UseIsNull", 0) != 0);
            rule.RuleRemark = Pubfunc.getNodeAttr(XmlE, "RuleRemark"); 
            rule.RtNameDest = Pubfunc.getNodeAttr(XmlE, "RtNameDest");
            // The target type is resolved from RtNameDest by name, and the fill fields below are
            // looked up within that resolved type.
            rule.RtIdDest = rtRepo.getRtIdByName(rule.RtNameDest);
            ESRtFieldRepo fieldRepo = new ESRtFieldRepo();
            fieldRepo.Connect(m_oDba);
            int rtfIdDest = 0;

            
            rule.DistinctFromSelf = (Pubfunc.getNodeAttr(XmlE, "DistinctFromSelf", 0) != 0);                   
            rule.IfQuickOpen = (Pubfunc.getNodeAttr(XmlE, "IfQuickOpen", 0) != 0);
            
            XmlElement xManner = (XmlElement)XmlE.SelectSingleNode("Manners");
            string fldName = "";
            // The fill list is rebuilt entirely from the Manners children, so manners stored
            // earlier but missing from the XML disappear.
            rule.FillManner.Clear();

            foreach (XmlElement fItem in xManner.ChildNodes)
            {
                fldName = Pubfunc.getNodeAttr(fItem, "FldName");
                // Each manner is resolved to a field id from its document type name, its field
                // name and the target type; a manner that resolves to 0 is skipped without error.
                rtfIdDest = fieldRepo.GetRtfId(Pubfunc.getNodeAttr(fItem, "DTName"), fldName, rule.RtIdDest);
                if(rtfIdDest!=0)
                {
                    rule.FillManner.Add(rtfIdDest, fldName, Pubfunc.getNodeAttr(fItem, "expr"), Pubfunc.getNodeAttr(fItem, "ifIndex", 0) != 0,
                        (CESEnum_BaseType)Pubfunc.getNodeAttr(fItem, "BaseType", 0), 0, CESEnum_TabStyle.simple);
                }


            }

            // Both descriptions are regenerated after the fill list is rebuilt, so they reflect
            // the imported manners.
            rule.FillManner.MakeDesc();
            rule.MakeDesc();

            bool result = false;
            // A rule loaded through GetOne carries ExistsInDB from m_CurObj and is updated;
            // otherwise it is added.
            if (rule.ExistsInDB)
                result = Update(ref rule);
            else
                result = Add(ref rule);
            // A failed save returns null; Add or Update has already recorded the reason through
            // SetErr.
            if (!result)
            {
                return null;
            }

           return rule;
        }

        #endregion 数据库操作
    }
}
