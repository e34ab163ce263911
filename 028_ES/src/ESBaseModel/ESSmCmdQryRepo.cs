/*
 * Runs short-message query commands. Init_ maps the main record onto the ES_SmQry row, the
 * ES_SmCmd row, a user view for access checks and the ES_SmQSend outgoing table. GetOne, GetAll,
 * Save and Delete move ESSmCmdQry objects in and out of these tables through _GetOne and _SetOne.
 * Save and Delete also update data references through m_cwt, inside the same transaction. Execute
 * splits an incoming text at '#', checks the sender, runs the stored query spec and queues one
 * reply row per result record. m_smCmd caches the last resolved command between calls on the same
 * instance.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
namespace ESBaseModel
{
    /// <summary>
    /// 短信查询命令的存取类
    /// </summary>
    public class ESSmCmdQryRepo : cBORepo
    {
        public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
        {
            // Each connect overload first lets the base class set m_oDba, then joins m_cwt to that
            // accessor, so SetDataRef in Save and Delete writes through the repository's own
            // transaction; the base call must come first or m_cwt would join the previous
            // accessor.
            base.Connect(st, otherDB, localDbKey);
            m_cwt.JoinTrans(m_oDba);
        }

        public void Connect(CLDBCommon.IDBAccessor dba)
        {
            base.Connect(dba);
            m_cwt.JoinTrans(m_oDba);
        }

        public void ConnectLocal(string key = "", string fileName = "")
        {
            base.ConnectLocal(key, fileName);
            m_cwt.JoinTrans(m_oDba);
        }

        public new void JoinTrans(CLDBCommon.IDBAccessor dba)
        {
            base.JoinTrans(dba);
            m_cwt.JoinTrans(m_oDba);
        }

        /// <summary>
        /// Unlike the other overloads, m_cwt joins the operator passed in directly rather than
        /// m_oDba, so both objects follow the caller's operator.
        /// </summary>
        public void JoinTrans(BaseDBOperator x)
        {
            base.JoinTrans(x);
            m_cwt.JoinTrans(x);
        }

        /// <summary>
        /// Data-reference helper used by Save and Delete; it shares the connection set up by the
        /// Connect, ConnectLocal and JoinTrans overloads above.
        /// </summary>
        private ESDataRef m_cwt = new ESDataRef();

        public ESSmCmdQryRepo()
        {
            Init_();
        }

        protected override void Init_()
        {
            base.Init_();

            ////SubTable{ESSmCmdQry}
            AddSubTable("ES_SmQry", "", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One, "", "");
            // ES_SmQry holds the query definition for one main record, one to one, and is saved
            // with add or update. It is linked to the main table by ObjId in the AddFk call below.
            AddFldInSub("ES_SmQry", "CmdId", CLDBCommon.ESDataTypes.esInt32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQry", "ObjId", CLDBCommon.ESDataTypes.esInt32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQry", "QryParams", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQry", "RtnSyntax", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQry", "DataSrc", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQry", "JoinCond", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQry", "Filter", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQry", "FillManner", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQry", "QryDesc", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQry", "QrySpec", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQry", "UpdTime", CLDBCommon.ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            // The delete action here is cascade, paired with the ObjId columns on both sides;
            // Delete filters the main table by ObjId and relies on this link for the query row.
            AddFk("ES_SmQry", "ObjId", "ObjId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            //SubTable{ESSmCmdQry}.中关联表
            AddSubTable("ES_SmCmd",
                "",
                "",
                "",
                false,
                BOSet.Enum_SaveAction.add_upd,
                BOSet.Enum_RelaType.One2One,
                "ESSystem",
                "");

            // ES_SmCmd is the command row kept in the ESSystem database; its CmdName is written
            // from the object's Name in _SetOne and is what incoming messages are matched against.
            AddFldInSub("ES_SmCmd", "CmdId", ESDataTypes.esInt32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmCmd", "AppId", ESDataTypes.esInt32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmCmd", "CmdName", ESDataTypes.esString, "", "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmCmd", "CmdType", ESDataTypes.esInt32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmCmd", "CmdDesc", ESDataTypes.esString, "", "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            // Links ES_SmQry to ES_SmCmd by CmdId, also with a cascade delete action, so the
            // command row follows its query row.
            AddFk("ES_SmQry", "ES_SmCmd", "CmdId", "CmdId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            //ES_v_SmQryAclUser
            AddSubTable("ES_v_SmQryAclUser",
                "",
                "",
                "",
                false,
                BOSet.Enum_SaveAction.none,
                BOSet.Enum_RelaType.One2Many,
                "",
                "");
            // Read-only view (save action none, one to many) queried in _CheckAcl to match a
            // command name and phone number to a user.
            AddFldInSub("ES_v_SmQryAclUser", "CmdId", ESDataTypes.esInt32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_v_SmQryAclUser", "CmdName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_v_SmQryAclUser", "UserId", ESDataTypes.esInt32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);       
            AddFldInSub("ES_v_SmQryAclUser", "UserName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_v_SmQryAclUser", "MobilePhone", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

            //SubTable{ESSmCmdQry}.短信待发送表
            AddSubTable("ES_SmQSend",
                "",
                "",
                "",
                false,
                BOSet.Enum_SaveAction.none,
                BOSet.Enum_RelaType.One2Many,
                "ESSystem",
                "");
            // Outgoing message queue; its save action is none, so Save never writes it and rows
            // are added only by Execute through Add2DB.
            AddFldInSub("ES_SmQSend", "SmId", ESDataTypes.esInt32, "", "", 0, true, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQSend", "AppId", ESDataTypes.esInt32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQSend", "SmType", ESDataTypes.esInt32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQSend", "CreTime", ESDataTypes.esDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQSend", "MobilePhone", ESDataTypes.esString, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQSend", "SmText", ESDataTypes.esString, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQSend", "RelaId", ESDataTypes.esString, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQSend", "UserId", ESDataTypes.esInt32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_SmQSend", "UserName", ESDataTypes.esString, "", "", 300, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQSend", "Pri", ESDataTypes.esInt32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQSend", "State", ESDataTypes.esInt32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQSend", "SendTime", ESDataTypes.esDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQSend", "ErrCount", ESDataTypes.esInt32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SmQSend", "ErrDesc", ESDataTypes.esString, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        }

        protected override void GetBO_()
        {
            base.GetBO_();
        }

        protected override void SetBO_()
        {
            base.SetBO_();
        }

        /// <summary>
        /// 根据输入的主表记录调和创建设置类
        /// </summary>
        /// <param name="mainRecNum"></param>
        /// <param name="bWithAuth"></param>
        /// <returns></returns>
        #region GetOne
        private ESSmCmdQry _GetOne(int mainRecNum = 0, bool bWithAuth = false)
        {
            // The object is filled from the current main record first; its ObjId then selects the
            // matching ES_SmQry row.
            ESSmCmdQry x = new ESSmCmdQry();
            cBO bo = x;
            // mainRecNum picks which loaded main record to read, so GetAll can call this once per
            // record and the GetOne overloads call it with 0; bWithAuth is passed for both flags.
            _GetBO0(ref bo, mainRecNum, bWithAuth, bWithAuth);
            ////.设置子表中的看图
            BOTable BOChild = null;

            { ////.检查子表"ESSmCmdQry"
                BOChild = SubTable("ES_SmQry");

                // Linear scan of the loaded ES_SmQry rows for the one whose ObjId equals the main
                // record's; if none matches, the query fields keep whatever defaults ESSmCmdQry
                // sets.
                for (int Id = 0; Id < BOChild.RecordNum; Id++)
                {
                    if (x.ObjId == BOChild.GetFldValue<int>("ObjId", Id))
                    {
                        //有关联,则记录.
                        x.Id = BOChild.GetFldValue<int>("CmdId", Id);
                        // Id_0 keeps the id as loaded; _SetOne passes both Id and Id_0 for CmdId,
                        // so the table can tell the stored key from the current one.
                        x.Id_0 = x.Id;
                        x.QryParams = BOChild.GetFldValue<string>("QryParams", Id);
                        x.RtnSyntax = BOChild.GetFldValue<string>("RtnSyntax", Id);
                        x.DataSrc = BOChild.GetFldValue<string>("DataSrc", Id);
                        x.JoinCond = BOChild.GetFldValue<string>("JoinCond", Id);
                        x.Filter = BOChild.GetFldValue<string>("Filter", Id);
                        x.FillManner = BOChild.GetFldValue<string>("FillManner", Id);
                        x.QryDesc = BOChild.GetFldValue<string>("QryDesc", Id);
                        x.QrySpec = BOChild.GetFldValue<string>("QrySpec", Id);
                        break;
                    }
                }
            }
            return x;
        }
        #endregion


        /// <summary>
        /// 根据输入的对象设置相关的配置句柄
        /// </summary>
        /// <param name="x"></param>
        #region SetOne
        private void _SetOne(ESSmCmdQry x)
        {
            // No and AppId are set before _SetBO0 so the main record is written with the command
            // name and the caller's application.
            x.No = x.Name;
            x.AppId = m_oConnState.loginInfo.appId;

            {
                //主表对象一览
                cBO bo = x;
                // Copies the common object fields into the main table; the sub table values below
                // are then set on row 0 of each table.
                _SetBO0(ref bo, true, true);
            }

            // Only row 0 is written because both sub tables are one to one with the main record.
            int Idx = 0;
            {//保存子对象时用
                BOTable BOChild = SubTable("ES_SmQry");
                BOChild.SetFldValue("CmdId", x.Id, x.Id_0, Idx);
                BOChild.SetFldValue("ObjId", x.ObjId, Idx);
                BOChild.SetFldValue("QryParams", x.QryParams, Idx);
                BOChild.SetFldValue("RtnSyntax", x.RtnSyntax, Idx);
                BOChild.SetFldValue("DataSrc", x.DataSrc,Idx);
                BOChild.SetFldValue("JoinCond", x.JoinCond, Idx);
                BOChild.SetFldValue("Filter", x.Filter, Idx);
                BOChild.SetFldValue("FillManner", x.FillManner, Idx);
                BOChild.SetFldValue("QryDesc", x.QryDesc, Idx);
                BOChild.SetFldValue("QrySpec", x.QrySpec, Idx);
            }

            {//SmCmd
                BOTable BOChild = SubTable("ES_SmCmd");
                BOChild.SetFldValue("CmdId", x.Id, x.Id_0, Idx);
                BOChild.SetFldValue("AppId", x.AppId, Idx);
                BOChild.SetFldValue("CmdName", x.Name, Idx);
                // The command type is always stored as 0 by this repository.
                BOChild.SetFldValue("CmdType", 0, Idx);
                BOChild.SetFldValue("CmdDesc", x.CmdDesc, Idx);
            }
        }
        #endregion

        #region GetOne
        /// <summary>
        /// 从数据库中获取对象
        /// </summary>
        /// <param name="name"></param>
        /// <param name="withAuth"></param>
        /// <returns></returns>
        public ESSmCmdQry GetOne(string name, bool withAuth = false)
        {
            // Values and filters from any earlier call are cleared so only the name filter
            // applies.
            ClearValuesAndFilter();
            MainTable.SetFilter("ObjName", name, "=");

            bool bOk=GetOne(false, "", "", true);
            if (!bOk)
            {
                return null;
            }

            // Row 0 is the first main record that passed the name filter.
            ESSmCmdQry x = _GetOne(0, withAuth);
            return x;
        }
        #endregion

        #region GetOne
        /// <summary>
        /// 根据CmdId获取具体的实体
        /// </summary>
        /// <param name="cmdId"></param>
        /// <param name="withAuth"></param>
        /// <returns></returns>
        public ESSmCmdQry GetOne(int cmdId, bool withAuth = false)
        {
            ClearValuesAndFilter();

            {//根据子表关联
                BOTable boChild = SubTable("ES_SmQry");
                // Here the filter goes on the child ES_SmQry table by CmdId instead of on the main
                // table; the main record is then read from row 0.
                boChild.SetFilter("CmdId", cmdId);
            }

            // The last argument differs from the by-name overload (false here, true there).
            bool bOk = GetOne(false, "", "", false);
            if (!bOk)
            {
                return null;
            }

            ESSmCmdQry x = _GetOne(0, withAuth);
            return x;
        }
        #endregion

        #region Save
        /// <summary>
        /// 结合ObjId进行数据存储
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        public bool Save(ref ESSmCmdQry x)
        {
            bool bSelfTrans = false;
            try
            {
                //判定是否存在
                bool fExists = x.ExistsInDB;
                if (x.Id == 0)
                {
                    // A zero Id is replaced by one new system id drawn from the ESSystem database
                    // before the rows are filled.
                    x.Id = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdSmCmdId, 1, "ESSystem");
                }


                // 定义数据补齐操作规则对象
                x.RefreshDesigner_(m_oConnState);

                // 补齐其他数据
                x.GetSpec_(m_oConnState, "", "");

                _SetOne(x);
                bool bOk = false;
                // bSelfTrans becomes the flag passed back to CommitTrans and EndTrans; the finally
                // block calls EndTrans on every exit, including the early return false and any
                // exception.
                BeginTrans(ref bSelfTrans);
                if (!fExists)
                {
                    bOk = Add(true, "", true);
                }
                else
                {
                    bOk = Update(true, "", false, "");
                }
                if (!bOk)
                {
                    return false;
                }

                // Registers the tables, fields and other references listed in the object's
                // m_oHoDraw under this ObjId, inside the same transaction as the row writes; a
                // failure here goes to the catch block and the method returns false.
                if (!m_cwt.SetDataRef(Enum_DataRef_RefType.eRefInCmdQry, x.ObjId.ToString(), 
                    x.m_oHoDraw.RelaRtts, x.m_oHoDraw.RelaRtfs,
                    x.m_oHoDraw.RelaDataTables,
                    x.m_oHoDraw.RelaDataFields, ""))
                {
                    ThrowError(m_cwt.ErrInfo);
                }

                // The result of the commit is the method's result; a false from Add, Update or
                // SetDataRef returns before this point.
                bOk = CommitTrans(ref bSelfTrans);

                return bOk;
            }
            catch (Exception exp)
            {
                // Any exception becomes a custom error on this repository and a false result; the
                // caller reads the text from the error info.
                this.SetErr("Error in ESSmCmdQry.Save: " + exp.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally { EndTrans(bSelfTrans); }
        }
        #endregion

        /// <summary>
        /// 根据配置信息生成规则
        /// </summary>
        /// <param name="x"></param>
        /// <param name="loginIP"></param>
        /// <param name="loginUUID"></param>
        private void _SimpleRuleGen(ref ESSmCmdQry x, string loginIP = "", string loginUUID = "")
        {
            //生成规则,并分配 Eng
            cRuleQry rule = new cRuleQry();
            rule.RuleName = x.Name;
            rule.RuleType = Enum_RuleType.eRuleQrySimple;
            rule.Dts = x.DataSrc;
            rule.FilterCond = x.Filter;
            rule.JoinCond = x.JoinCond;

            CESType_SmCmdVar VarItem = null;
            for (int varIdx = 0; varIdx < x.VarCount; varIdx++)
            {
                VarItem = x.Var(varIdx);

                rule.FillManner.Add(varIdx + 1,
                    VarItem.VName,
                    VarItem.Text, 
                    Enum_RuleFillOp.esFillOpSetVal, 
                    CESEnum_OrdType.eOrderByNone, 
                    varIdx + 1, 
                    false, 
                    CESEnum_BaseType.esBaseTypeString,
                    0);
            }

            rule.GetSpec_(m_oConnState, loginIP, loginUUID, false);
        }

        /// <summary>
        /// 根据ObjId删除一个简单的查询设计记录
        /// </summary>
        /// <param name="objId"> 对应DesignSimQry的objId 名称</param>
        /// <returns></returns>
        public bool Delete(int objId)
        {
            //事务开始中.
            bool bSelfTrans = false;
            try
            {
                // Only the filter is cleared here, not values, before selecting the main record by
                // ObjId.
                ClearFilter();
                MainTable.SetFilter("ObjId", objId);

                BeginTrans(ref bSelfTrans);

                //主句柄删除：
                if (!Delete(true, true, true))
                {
                    return false;
                }

                //注册项进行清理,判定是否有关系人,进行删除和清理.
                if (!m_cwt.SetDataRef(Enum_DataRef_RefType.eRefInCmdQry, objId.ToString(), "", "", "", "", ""))
                {
                    ThrowError(m_cwt.ErrInfo);
                }

                return CommitTrans(ref bSelfTrans);
            }
            catch (Exception exp)
            {
                SetErr("Error In ESSmCmdQry.Delete: " + exp.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally { EndTrans(bSelfTrans); }
        }

        /// <summary>
        /// 检查名称是否重复
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public bool CheckUnique(string name)
        {
            // The name and the fixed ObjType 3 are placed in the current main table row and tested
            // together as a key pair, so a name only clashes with other records of the same type;
            // GetAll filters on the same type value.
            MainTable.SetFldValue("ObjName", name);
            MainTable.SetFldValue("ObjType", 3);
            bool bOk = MainTable.CheckKeyUnique("ObjType,ObjName");
            if (!bOk)
            {
                // The table's own error text is copied so the caller can read it from this
                // repository.
                SetErr(MainTable.ErrInfo);
            }

            return bOk;
        }

        /// <summary>
        /// 刷新指定短信命令的查询规格并写回数据库
        /// </summary>
        /// <param name="objIds"></param>
        /// <param name="loginIP"></param>
        /// <param name="loginUUID"></param>
        internal void _RefreshSmCmdSpec(string objIds, string loginIP = "", string loginUUID = "")
        {
            // GetAll leaves the ES_SmQry rows for these ids loaded in the sub table, which the
            // loop below edits in place.
            ESSmCmdQrys lstSmCmd=GetAll(objIds);
            if (lstSmCmd == null)
            {
                // GetAll returns null only when GetList fails, and ErrInfo then holds that
                // failure.
                ThrowError(ErrInfo);
            }

            if (lstSmCmd.Count == 0)
            {
                return;
            }


            BOTable smCmdBOTable = SubTable("ES_SmQry");

            int objId = 0;
            ESSmCmdQry smCmd = null;
            // Each loaded ES_SmQry row whose ObjId is in the list has its spec recomputed with the
            // given login IP and UUID; the five derived columns are copied back into that same
            // row.
            for (int recIndex = 0; recIndex < smCmdBOTable.RecordNum; recIndex++)
            {
                objId = smCmdBOTable.GetFldValue<int>("ObjId", recIndex);
                if (lstSmCmd.ContainsId(objId))
                {
                    smCmd = lstSmCmd.ItemById(objId);
                    smCmd.GetSpec_(m_oConnState, loginIP, loginUUID);

                    smCmdBOTable.SetFldValue("DataSrc", smCmd.DataSrc, recIndex);
                    smCmdBOTable.SetFldValue("JoinCond", smCmd.JoinCond, recIndex);
                    smCmdBOTable.SetFldValue("Filter", smCmd.Filter, recIndex);
                    smCmdBOTable.SetFldValue("FillManner", smCmd.FillManner, recIndex);
                    smCmdBOTable.SetFldValue("QrySpec", smCmd.QrySpec, recIndex);
                }
            }

            // Only the five listed columns are written back, so the other query fields in these
            // rows are not sent in the update.
            if (!smCmdBOTable.Update2DB(-1, "", "DataSrc,JoinCond,Filter,FillManner,QrySpec"))
            {
                ThrowError(smCmdBOTable.ErrInfo);
            }
        }

        /// <summary>
        /// 获取全部的SmCmd列表
        /// </summary>
        /// <returns></returns>
        #region GetAll
        public ESSmCmdQrys GetAll(string objIds="", int designerId = 0)
        {
            ClearValuesAndFilter();
            // Type 3 restricts the list to these commands; objIds, when given, is passed as an IN
            // list on ObjId.
            MainTable.SetFilter("ObjType", 3);
            
            if (!string.IsNullOrEmpty(objIds))
            {
                MainTable.SetFilterIn("ObjId", objIds);
            }

            bool bCheckDesignAcl = true;
            
            // A nonzero designerId filters the ES_DesignAcl sub table by that user and turns off
            // the design ACL check passed to GetList; with 0 the check stays on.
            if (designerId != 0)
            {
                BOTable designAcl = SubTable("ES_DesignAcl");
                designAcl.SetFilter("UserId", designerId);
                bCheckDesignAcl = false;
            }

            //获取配置句柄的列表
            bool bOk = GetList(bCheckDesignAcl);
            if (!bOk)
            {
                return null;
            }

            ESSmCmdQrys list = new ESSmCmdQrys();

            //枚举没行输入
            ESSmCmdQry x = null;
            // One object per loaded main record, keyed in the list by name and by ObjId so callers
            // such as _RefreshSmCmdSpec can look items up by id.
            for(int recIdx=0;recIdx<MainTable.RecordNum;recIdx++)
            {
                x = _GetOne(recIdx);
                list.Add(x.Name,x, x.ObjId);
            }

            return list;
        }
        #endregion

        #region Execute
        /// <summary>
        /// 通过短信指定命令行
        /// </summary>
        /// <param name="msg"></param>
        /// <param name="mobilePhone"></param>
        /// <returns></returns>
        public bool Execute(string msg, string mobilePhone)
        {
            List<string> lstRtnMsg = new List<string>();
            // Errors inside the analysis are also returned as message text, so a failed command
            // still produces a reply to send.
            _AnalyAndFindRtnMsg(msg, mobilePhone, ref lstRtnMsg);
            if (lstRtnMsg.Count == 0)
            {
                // Nothing to send, for example an empty message, counts as success with no
                // database write.
                return true;
            }

            bool bSelfTrans = false;
            try
            {
                //生成短信待发送表记录.
                BOTable smSend = SubTable("ES_SmQSend");
                // Old values are cleared so row indexes 0 to n-1 below hold only this call's
                // replies.
                smSend.ClearValues();

                //获取共同信息.
                int appId = m_oConnState.loginInfo.appId;
                int userId = m_oConnState.loginInfo.userId;
                string userName = m_oConnState.loginInfo.userName;

                BeginTrans(ref bSelfTrans);

                // One queue row per reply: a query that returned three records gives rows 0, 1 and
                // 2, each with the same phone, user and fixed type, priority and state values.
                for (int recordIdx = 0; recordIdx < lstRtnMsg.Count; recordIdx++)
                {
                    smSend.SetFldValue("AppId", appId, recordIdx);
                    smSend.SetFldValue("SmType", 3, recordIdx);
                    smSend.SetFldValueCurrentTime("CreTime", recordIdx);
                    smSend.SetFldValue("MobilePhone", mobilePhone, recordIdx);
                    smSend.SetFldValue("SmText", lstRtnMsg[recordIdx], recordIdx);
                    // RelaId is the id of the command last resolved into m_smCmd, or empty if the
                    // lookup left it null.
                    smSend.SetFldValue("RelaId", m_smCmd == null ? "" : m_smCmd.Id.ToString(), recordIdx);
                    smSend.SetFldValue("UserId", userId, recordIdx);
                    smSend.SetFldValue("UserName", userName, recordIdx);
                    smSend.SetFldValue("Pri", 2, recordIdx);
                    smSend.SetFldValue("State", 1, recordIdx);
                }

                // All prepared rows are inserted in one call inside the transaction; on failure
                // the table's error is copied and EndTrans still runs.
                bool bOk = smSend.Add2DB(-1, "", true, -1, false, true);
                if (!bOk)
                {
                    SetErr(smSend.ErrInfo);
                    return false;
                }

                bOk = CommitTrans(ref bSelfTrans);
                return bOk;
            }
            catch (Exception exp)
            {
                SetErr("Error in ESSmCmdQry.Execute: " + exp.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally { EndTrans(bSelfTrans); }
        }


        /// <summary>
        /// 测试SmCmd配置的结果
        /// </summary>
        /// <param name="x"></param>
        /// <param name="msg"></param>
        /// <returns></returns>
        public bool Execute_Test(ref ESSmCmdQry x, string msg)
        {
            // Putting the object under test into the cache means a message whose command name
            // equals x.Name uses x as given, with no database lookup.
            m_smCmd = x;
            List<string> lstRtnMsg = new List<string>();

            // An empty phone number skips the access check and the login override in
            // _AnalyAndFindRtnMsg.
            int errNum= _AnalyAndFindRtnMsg(msg, "", ref lstRtnMsg);
            if (lstRtnMsg.Count > 0)
            {
                // Only the first reply line, or the error text when analysis failed, is kept on
                // the object for display.
                x.RtnVars = lstRtnMsg[0];
            }

            if (errNum > 0)
            {
                this.SetErr(x.RtnVars, CESEnum_ErrType.Customed, "");
            }

            // The test passes only when no exception was caught during analysis.
            return errNum == 0;
        }
        #endregion

        #region AnalyAndFindRtnMsg
        /// <summary>
        /// Cache of the last resolved command, shared by Execute and Execute_Test on the same
        /// instance; it starts as an empty object, so the first real command name triggers a lookup
        /// by name.
        /// </summary>
        private ESSmCmdQry m_smCmd = new ESSmCmdQry();
        private int _AnalyAndFindRtnMsg(string msg, string mobilePhone, ref List<string> lstRtnMsg)
        {
            // Null or empty text yields no reply lines and no error.
            if (string.IsNullOrEmpty(msg))
            {
                return 0;
            }

            string rtnMsg = "";
            int errNum = 0;
            try
            {
                //根据拆分符号分析短消息的内容.
                string[] splitList = msg.Split('#');
                // Parts are split at '#', as in the SMS fill commands (ESSmCmdFillRepo). A command name followed by two
                // values gives three parts, so paraNum is 2.
                string cmdName = splitList[0];
                if (string.IsNullOrEmpty(cmdName))
                {
                    // An empty command name, as in a message starting with '#', is reported with
                    // the same code used below for unknown commands and bad parameters.
                    ThrowError(29204);
                }

                // Everything after the command name counts as a parameter.
                int paraNum = splitList.Length - 1;

                int userId = 0;
                string userName = "";
                // With a phone number, the sender must appear in the ACL view for this command;
                // the user found there is used for the query below.
                if (mobilePhone != "")
                {
                    if (!_CheckAcl(cmdName, mobilePhone, out userId, out userName))
                    {
                        ThrowError(29203);
                    }
                }


                // The command is reloaded only when the name differs from the cached one; a failed
                // lookup leaves m_smCmd null, so the next call looks it up again.
                if (m_smCmd == null || cmdName != m_smCmd.Name)
                {
                    m_smCmd = GetOne(cmdName);
                    if (m_smCmd == null)
                    {
                        ThrowError(29204);
                    }
                }

                // The parameter count must match the command exactly; "CMD#5" against a
                // two-parameter command is rejected.
                if (paraNum != m_smCmd.ParaCount)
                {
                    ThrowError(29204);
                }

                // A command saved without a spec has it generated here before the query is run.
                if (string.IsNullOrEmpty(m_smCmd.QrySpec))
                {
                    m_smCmd.GetSpec_(m_oConnState, "", "");
                }

                //如果没有转换的部分，那么以回送值作为返回
                if (m_smCmd.VarCount == 0)
                {
                    // A command without return variables replies with its return syntax text as it
                    // stands, with no query run.
                    rtnMsg = m_smCmd.RtnSyntax;
                    lstRtnMsg.Add(rtnMsg);
                    return errNum;
                }

                cRuleAgent rA = new cRuleAgent();
                // When a phone number is given, the user id and name from the ACL match are put
                // into the login info handed to the rule agent.
                CESTypeConnState st = m_oConnState;
                if (mobilePhone != "")
                {
                    st.loginInfo.userId = userId;
                    st.loginInfo.userName = userName;
                }
                rA.Connect(st, "", m_sLocalDbKey);

                string inPutVarStr = "";
                string varName = "";
                string varVal = "";
                ////NUM
                decimal Decimal;
                //DATE
                DateTime dtm;
                CESType_SmCmdPara cmdPara = null;
                // Parameter i of the message maps to the command's parameter definition i-1;
                // "CMD#12#abc" gives 12 for the first definition and abc for the second.
                for (int paraIdx = 1; paraIdx < splitList.Length; paraIdx++)
                {
                    cmdPara = m_smCmd.Para(paraIdx - 1);
                    varName = cmdPara.PName;
                    varVal = splitList[paraIdx];


                    //实验数据有效性,不是必须的步骤,这儿是为后面可能的变化留下基础.
                    switch (cmdPara.DType)
                    {
                        case CESEnum_BaseType.esBaseTypeNum:
                            {
                                // Numeric and date parameters must parse or the command is
                                // rejected; values of other types are passed unchecked.
                                if (!decimal.TryParse(varVal, out Decimal))
                                {
                                    ThrowError(29204);
                                }
                                break;
                            }
                        case CESEnum_BaseType.esBaseTypeDate:
                            {
                                if (!DateTime.TryParse(varVal, out dtm))
                                {
                                    ThrowError(29204);
                                }
                                break;
                            }
                    }

                    // Each parameter is added to the input string as name:value for the rule
                    // agent.
                    Pubfunc.f_appItemToList(varName + ":" + varVal, ref inPutVarStr);
                }
                rA.InputVar = inPutVarStr;
                // The stored query spec is applied with the collected variables; each returned
                // record becomes one reply message.
                IESRecordset rs = rA.ApplySimple(m_smCmd.QrySpec, 0, 1, "", "", "");

                //一个数据都没有的情况,直接放弃,当作返回.
                if (rs.eof)
                {
                    // An empty result is treated as an error, so the reply is that error's message
                    // rather than silence.
                    ThrowError(29206);
                }

                // The query must return exactly one field per return variable, since each variable
                // is read by name from a field.
                if (rs.fieldCount!=m_smCmd.VarCount)
                {
                    ThrowError(29204);
                }


                CESType_SmCmdVar  smCmdVar = null;
                while (!rs.eof)
                {
                    // The template is reset for each record; with syntax "Total ${Amt}" and a
                    // record whose Amt field is 5, the reply is "Total 5".
                    rtnMsg = m_smCmd.RtnSyntax;

                    for (int varIdx = 0; varIdx < m_smCmd.VarCount; varIdx++)
                    {
                        smCmdVar = m_smCmd.Var(varIdx);
                        rtnMsg = rtnMsg.Replace("${" + smCmdVar.VName + "}",
                            rs.get_fields(smCmdVar.VName).ToString());
                    }

                    lstRtnMsg.Add(rtnMsg);
                    rs.MoveNext();
                }

            }
            catch (ESCustomedException exp)
            {
                // Custom errors are counted, returned as the reply text and also recorded on the
                // repository with their error number.
                errNum++;
                rtnMsg = exp.Message;
                lstRtnMsg.Add(rtnMsg);
                this.SetErr(exp.Message, exp.errNumber, CESEnum_ErrType.Customed);
            }
            catch (Exception exp)
            {
                // Other exceptions are counted and returned as reply text but do not set the
                // repository error.
                errNum++;
                rtnMsg = exp.Message;
                lstRtnMsg.Add(rtnMsg);
            }

            return errNum;
        }

        //检查访问控制
        private bool _CheckAcl(string cmdName, string mobilePhone, out int userId, out string userName)
        {
            BOTable aclUser = SubTable("ES_v_SmQryAclUser");
            // Old values and filters are cleared so each check runs only on this command name and
            // phone.
            aclUser.ClearValuesAndFilter();
            aclUser.SetFilter("CmdName", cmdName);
            // The phone is matched with a like comparison rather than equality.
            aclUser.SetFilter("MobilePhone", mobilePhone,"like");
            bool bOk = aclUser.GetList();
            if (!bOk)
            {
                ThrowError(aclUser.ErrInfo);
            }

            // When several users match, the first row supplies the user id and name; with no match
            // the outputs are zero and empty and the check fails.
            bool fFind = aclUser.RecordNum > 0;
            if (fFind)
            {
                userId = aclUser.GetFldValue<int>("UserId", 0);
                userName = aclUser.GetFldValue<string>("UserName", 0);
            }
            else
            {
                userId = 0;
                userName = "";
            }

            return fFind;
        }
        #endregion

        #region SmCmdRtnSyntax
        /// <summary>
        /// 查询回送语法
        /// </summary>
        /// <param name="x"></param>
        /// <param name="rsVar"></param>
        /// <returns></returns>
        private string _SmCmdRtnSyntax(ESSmCmdQry x, string rsVar)
        {
            return "";
        }
        #endregion
    }
}
