/*
 * Reads and writes database view definitions. Each ESDBView maps to a main record plus a
 * one-to-one row in ES_ViewTable, and every saved definition is kept in step with a real view in
 * the database. Save and RefreshSpec first rebuild the select statement, either by probing raw SQL
 * through a throwaway view or by regenerating it from the designer spec with _getSpec. In one
 * transaction they then write the record and the data-reference links held in m_oDDRelas, drop the
 * old view after a rename, and recreate the view. The ESDataRef helper must share the repository's
 * accessor, so Connect and both JoinTrans overloads hand it on. Readers set filters, load main
 * rows, then turn each row into an ESDBView through _FillBOFld.
 */
using CLDBCommon;
using System;
using System.IO;
using System.Linq;
using Newtonsoft.Json;

namespace CASDBWrapperLib
{
    /// <summary>
    /// es_ViewTable 的数据读写类
    /// </summary>
    public class ESDBViewRepo : cPurDtRepo
    {

        #region Basic

        /// <summary>
        /// 初始化所有数据库表字段信息
        /// </summary>
        protected override void Init_()
        {
            // Base setup runs first; the ES_ViewTable sub table and its fields are then added on
            // top of it.
            base.Init_();

            String tableName;

            #region es_ViewTable的结构定义

            tableName = "ES_ViewTable";
            // The view row is a One2One sub table saved with add_upd, so each main record carries
            // at most one view row, inserted or updated along with it.
            AddSubTable(tableName, "ES_v_View", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One, "", "");
            // DtId ties the view row to its main record; _FillBOFld matches rows on it and the
            // AddFk below joins it to the main table's DtId.
            AddFldInSub(tableName, "DtId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInSub(tableName, "DefineType", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInSub(tableName, "DefineData", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInSub(tableName, "SelectStmt", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInSub(tableName, "CreateStmt", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInSub(tableName, "ViewDesc", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            // BaseTables and JoinCond get explicit sizes (500 and 1000); GetDependTmps searches
            // BaseTables as a comma-separated list of table names.
            AddFldInSub(tableName, "BaseTables", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
            AddFldInSub(tableName, "JoinCond", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000);
            AddFldInSub(tableName, "Filter", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInSub(tableName, "UseIsNull", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInSub(tableName, "ClassId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInSub(tableName, "Remark", ESDataTypes.esString, "", "", 2000);
            // Path and ClassFullName pass an extra true flag; _FillBOFld reads them, but _SetBO
            // never writes them.
            AddFldInSub(tableName, "Path", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub(tableName, "ClassFullName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub(tableName, "IsDistinct", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            // UpdTime is not set by _SetBO; GetAllForDesigner sorts its list on it, newest first.
            AddFldInSub(tableName, "UpdTime", ESDataTypes.esTimestamp, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");

            AddFldInSub(tableName, "NotAddRcIdRel", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            //AddFK
            AddFk(tableName, "DtId", "DtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            #endregion

        }

        /// <summary>
        /// 将第row行记录填充为ESDBView实例
        /// </summary>
        private ESDBView _FillBOFld(Int32 row = 0)
        {
            // ExistsInDB is set to true so that Save treats a loaded view as an update unless its
            // Id is 0.
            ESDBView x = new ESDBView();
            x.ExistsInDB = true;
            // The view is handed on as its cPureDt base so that _GetBO0 can fill the common
            // main-table fields (Id, Name and so on) from main row 'row'.
            cPureDt dt = x;
            _GetBO0(ref dt, row);
            BOTable sbt = SubTable("ES_ViewTable");
            // Sub rows are matched by DtId rather than by index, because GetAll loads many main
            // rows and their view rows need not share positions; if no row matches, the
            // view-specific fields keep their defaults.
            for (Int32 i = 0; i < sbt.RecordNum; i++)
            {
                if (sbt.GetFldValue<Int32>("DtId", i, false) == x.Id)
                {
                    x.DefineType = (CESEnum_ViewDefineType)sbt.GetFldValue<Int32>("DefineType", i, false);
                    x.DefineData = sbt.GetFldValue<String>("DefineData", i, false);
                    // DefineData is parsed as a UnionDefine on every load whatever the DefineType;
                    // Save stores an empty string here for non-union views.
                    x.UnionDefine = JsonConvert.DeserializeObject<UnionDefine>(x.DefineData);
                    x.SelectStmt = sbt.GetFldValue<String>("SelectStmt", i, false);
                    x.CreateStmt = sbt.GetFldValue<String>("CreateStmt", i, false);
                    x.Description = sbt.GetFldValue<String>("ViewDesc", i, false);
                    x.BaseTables = sbt.GetFldValue<String>("BaseTables", i, false);
                    x.JoinCond = sbt.GetFldValue<String>("JoinCond", i, false);
                    x.Filter = sbt.GetFldValue<String>("Filter", i, false);
                    // Flags are stored as integers; any nonzero value reads as true, matching the
                    // 1/0 that _SetBO writes.
                    x.UseIsNull = sbt.GetFldValue<Int32>("UseIsNull", i, false) != 0;
                    x.ClassId = sbt.GetFldValue<Int32>("ClassId", i, false);
                    x.Path = sbt.GetFldValue<String>("Path", i, false);
                    x.Remark = sbt.GetFldValue<String>("Remark", i, false);
                    x.ClassFullName = sbt.GetFldValue<String>("ClassFullName", i, false);
                    x.IsDistinct = sbt.GetFldValue<Int32>("IsDistinct", i, false) != 0;
                    x.NotAddRcIdRel = sbt.GetFldValue<Int32>("NotAddRcIdRel", i, false) != 0;
                    // Only the first matching sub row is used.
                    break;
                }
            }
            return x;
        }

        /// <summary>
        /// 将ESDBView实例写入第row行记录
        /// </summary>
        private void _SetBO(ESDBView x, Int32 row = 0)
        {
            // RealName is forced to follow Name on every write.
            x.RealName = x.Name;
            // Values left over from an earlier load are cleared before the main row is written, so
            // they cannot leak into this save.
            ClearValues();
            _SetBO0(x, row);
            BOTable sbt = SubTable("ES_ViewTable");
            // DtId is written with both the current Id and the previous Id_0, through a different
            // overload than the other fields.
            sbt.SetFldValue("DtId", x.Id, x.Id_0, row, null, Enum_FldValueState.normal, true, false);
            // The enum is stored as its integer value; _FillBOFld casts it back.
            sbt.SetFldValue("DefineType", (Int32)x.DefineType, row, false, null, Enum_FldValueState.normal, true, false, true);
            sbt.SetFldValue("DefineData", x.DefineData, row, false, null, Enum_FldValueState.normal, true, false, true);
            sbt.SetFldValue("SelectStmt", x.SelectStmt, row, false, null, Enum_FldValueState.normal, true, false, true);
            sbt.SetFldValue("CreateStmt", x.CreateStmt, row, false, null, Enum_FldValueState.normal, true, false, true);
            sbt.SetFldValue("ViewDesc", x.Description, row, false, null, Enum_FldValueState.normal, true, false, true);
            sbt.SetFldValue("BaseTables", x.BaseTables, row, false, null, Enum_FldValueState.normal, true, false, true);
            sbt.SetFldValue("JoinCond", x.JoinCond, row, false, null, Enum_FldValueState.normal, true, false, true);
            sbt.SetFldValue("Filter", x.Filter, row, false, null, Enum_FldValueState.normal, true, false, true);
            sbt.SetFldValue("UseIsNull", x.UseIsNull ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
            sbt.SetFldValue("ClassId", x.ClassId, row, false, null, Enum_FldValueState.normal, true, false, true);
            sbt.SetFldValue("Remark", x.Remark, row, false, null, Enum_FldValueState.normal, true, false, true);
            sbt.SetFldValue("IsDistinct", x.IsDistinct ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
            // Booleans are stored as 1/0; Path, ClassFullName and UpdTime are not written here.
            sbt.SetFldValue("NotAddRcIdRel", x.NotAddRcIdRel ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
        }
        #endregion

        /// <summary>
        /// Writes the data-reference rows that record which rules, tables and fields a view uses.
        /// It must run on the repository's accessor so its writes join the same transaction as the
        /// view record.
        /// </summary>
        private ESDataRef m_oDDRelas = new ESDataRef();

        public ESDBViewRepo() : base()
        {
            // The table layout must be defined before any filter or query, so the constructor runs
            // Init_ straight away.
            Init_();
        }

        public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
        {
            // Hides the base Connect; after connecting, the data-reference helper is attached to
            // the new accessor.
            base.Connect(st, otherDB);
            this.m_oDDRelas.JoinTrans(base.m_oDba);
        }

        public new void JoinTrans(IDBAccessor dba)
        {
            // The helper joins through base.m_oDba once the base has joined, so both share the
            // caller's transaction.
            base.JoinTrans(dba);
            this.m_oDDRelas.JoinTrans(base.m_oDba);
        }

        public new void JoinTrans(BaseDBOperator x)
        {
            base.JoinTrans(x);
            // The helper joins the given operator directly, the same object the base joined.
            this.m_oDDRelas.JoinTrans(x);
        }

        /// <summary>
        /// 根据唯一id（数据表Id自动生成）返回ESDBView实例
        /// </summary>
        public ESDBView GetOne(Int32 id)
        {
            try
            {
                // The repository instance is reused, so earlier filters and values are cleared
                // before the DtId filter is set.
                ClearValuesAndFilter();
                MainTable.SetFilter("DtId", id);
                // A failed load or an empty result both return null; exceptions record error 24201
                // and also return null, so callers tell them apart through the error state.
                if (!GetOne())
                {
                    return null;
                }
                if (MainTable.RecordNum == 0) { return null; }
                ESDBView oRst = _FillBOFld(0);
                return oRst;
            }
            catch (Exception ex)
            {
                SetErr(24201, default(CESEnum_ErrType), ex.Message);
                return null;
            }
        }
        /// <summary>
        /// 根据名称返回ESDBView实例
        /// </summary>
        public ESDBView GetOne(String name)
        {
            try
            {
                ClearValuesAndFilter();
                // Same flow as GetOne(id), filtering the main table on DtName instead.
                MainTable.SetFilter("DtName", name);
                if (!GetOne())
                {
                    return null;
                }
                if (MainTable.RecordNum == 0) { return null; }
                ESDBView oRst = _FillBOFld(0);
                return oRst;
            }
            catch (Exception ex)
            {
                SetErr(24201, default(CESEnum_ErrType), ex.Message);
                return null;
            }
        }

        /// <summary>
        /// 将x写入数据库
        /// </summary>
        public bool Save(ref ESDBView x, string replaceDtName = "", string replaceFldNames = "")
        {
            // Clears any earlier error so that a false return reflects only this call.
            ClearErr();
            // tmpTrans records whether this call opened the transaction; the finally block passes
            // it to EndTrans on every exit path.
            bool tmpTrans = false;
            try
            {
                ESType_RuleRelation ruleReturn = new ESType_RuleRelation();
                // DirectSql views need a SelectStmt and are probed to rebuild their field list.
                // Every other type regenerates SelectStmt through _getSpec, which also fills
                // ruleReturn; only that path fills ruleReturn.
                if (x.DefineType == CESEnum_ViewDefineType.DirectSql)
                {
                    if (string.IsNullOrEmpty(x.SelectStmt)) { SetErr(24204); return false; }
                    if (!RefreshDirectSql(ref x)) { return false; }
                }
                else if (!x._getSpec(m_oConnState, ref ruleReturn, replaceDtName, replaceFldNames))//根据消息刷新视图设计器提供的数据
                {
                    SetErr(x.ErrInfo);
                    return false;
                }

                // For example, with SelectStmt "select 1 as a", CreateStmt becomes "create view
                // <name quoted for the DBMS> as select 1 as a".
                x.CreateStmt = string.Format("create view {0} as {1}", SqlHelper.AddSquareBrackets(x.Name, dba.DBMSType), x.SelectStmt);

                // boNew is worked out before _GenId, because _GenId can assign an Id and a new
                // view would then look existing.
                bool boNew = !x.ExistsInDB || x.Id == 0;
                cPureDt dt = x;
                _GenId(ref dt);

                // 检测Sql中所包含的Df，要求Df存在
                var dnBuilder = ruleReturn.RelaDataFields;
                // RelaDataFields is a comma-separated list of data field names, and every distinct
                // name must exist. For "A,B,A" there are 2 distinct names, so GetList must return
                // at least 2 fields, or error 24103 is set.
                if (!string.IsNullOrEmpty(dnBuilder))
                {
                    ESDBFieldRepo dfRepo = new ESDBFieldRepo();
                    // The field lookup runs on this repository's accessor.
                    dfRepo.JoinTrans(this.m_oDba);
                    ESDBFields dfs = dfRepo.GetList(dnBuilder);
                    if (dfs == null || dfs.Count < dnBuilder.Split(',').Distinct().Count())
                    {
                        SetErr(24103);
                        return false;
                    }
                }

                // Only Union views keep a JSON definition; every other type clears DefineData, so
                // the stored row never holds a stale union spec.
                if (x.DefineType == CESEnum_ViewDefineType.Union)
                {
                    x.DefineData = JsonConvert.SerializeObject((UnionDefine)x.UnionDefine);
                }
                else
                {
                    x.DefineData = "";
                }


                // The row is written only after DefineData and CreateStmt are final.
                _SetBO(x);

                // 增加数据字典关系
                this.BeginTrans(ref tmpTrans);
                bool r = false;

                // The insert or update runs only after BeginTrans, so it is committed together
                // with the data references and the view DDL. If any step returns false, no commit
                // happens and the finally block's EndTrans deals with the open transaction.
                if (boNew)//添加
                {
                    r = Add(false, "", true);
                }
                else //修改
                {
                    r = Update(false, "ES_DataField");
                }
                if (!r)
                {
                    return false;
                }

                // References are keyed by the view Id as text, read after _GenId so a new view
                // already has its Id. The four lists from ruleReturn replace whatever was recorded
                // for this view before.
                if (!m_oDDRelas.SetDataRef(Enum_DataRef_RefType.eRefInView, (x.Id).ToString(), ruleReturn.RelaRtts, ruleReturn.RelaRtfs, ruleReturn.RelaDataTables, ruleReturn.RelaDataFields))
                {
                    SetErr(m_oDDRelas.ErrInfo);
                    return false;
                }



                // 如果有改名, 则先drop老的视图
                if (!string.IsNullOrEmpty(x.Name_0)) { _DropView(x.Name_0); }

                // 创建sql试图
                _CreateView(x.Name, x.CreateStmt);

                // x is reloaded from the database only when the commit succeeded and the
                // transaction was not started by another caller.
                r = CommitTrans(ref tmpTrans);
                if (r && !this.m_bInTransTriggerByOther)
                {
                    x.RefreshByDB_();
                }
                return r;
            }
            catch (Exception ex)
            {
                // Any exception records error 24200 with its message and returns false.
                SetErr(24200, default(CESEnum_ErrType), ex.Message);
                return false;
            }
            finally
            {
                EndTrans(tmpTrans);
            }
        }

        private void _CreateView(String viewName, String stmt)
        {
            // Any existing view with the same name is dropped first, so that the create statement
            // does not collide with it.
            _DropView(viewName);
            cESParams empty = new cESParams();
            // Runs on the repository's accessor, so the DDL goes with the current transaction.
            m_oDba.ExecSql(ref stmt, empty, "", false, 0);
        }

        private void _DropView(String viewName)
        {
            cESParams empty = new cESParams();
            String sql = "";
            // A null name is treated as empty.
            String name = viewName ?? "";
            String ident = name;

            // Outside SQL Server the name goes in double quotes with embedded quotes doubled,
            // under "drop view if exists". SQL Server first checks sysobjects for a type V object
            // and uses a bracketed name with ']' doubled.
            if (m_oDba.DBMSType != DBMSTypes.SqlServer)
            {
                sql = "drop view if exists \"{0}\"";
                ident = name.Replace("\"", "\"\"");
            }
            else
            {
                sql = "if exists(select * from sysobjects where xType='V' and name=N'{1}')";
                sql += " drop view [{0}]";
                ident = name.Replace("]", "]]");
            }
            // {0} receives the quoted identifier and {1} the name with single quotes doubled. For
            // example, on SQL Server the name O'Hara]x gives N'O''Hara]x' and [O'Hara]]x]; the
            // non-SQL Server text has no {1}.
            sql = string.Format(sql, ident, name.Replace("'", "''"));
            m_oDba.ExecSql(ref sql, empty, null);
        }

        /// <summary>
        /// 根据视图定义返回数据库的实际字段定义
        /// </summary>
        /// <param name="stmt"></param>
        /// <returns></returns>
        private IESRecordset GetViewFldDef(String stmt)
        {
            // The probe runs on a new accessor created from st and commits on its own, so the
            // temporary view never touches the repository's transaction.
            IDBAccessor dbaLocal = DBHelper.CreateDba(st);
            cESParams empty = new cESParams();
            // The temporary view name carries a timestamp, so it varies from call to call.
            String tmpView = "ES_v_Test_" + Pubfunc.GetTimestamp();
            String createStmt = string.Format("create view {0} as {1}", SqlHelper.AddSquareBrackets(tmpView, dbaLocal.DBMSType), stmt);
            String selStmt;
            IESRecordset rs;
            try
            {
                dbaLocal.ExecSql(ref createStmt, empty, "", false, 0);
                // The create statement is committed so that the view exists before it is selected
                // from.
                if (!dbaLocal.CommitTrans())
                {
                    SetErr(dbaLocal.errDescription, CESEnum_ErrType.Customed, "");
                    return null;
                }
                // "top 1" is used unless the DBMS is PostgreSQL, which gets "limit 1". Only one
                // row is fetched, since callers read the column names and types.
                selStmt = string.Format("select top 1 * from {0} as a", tmpView);
                if (dbaLocal.DBMSType == DBMSTypes.PostgreSQL)
                {
                    selStmt = string.Format("select * from {0} as a limit 1", tmpView);
                }
                rs = dbaLocal.ExecQuery(selStmt, empty);
                return rs;
            }
            catch (Exception ex)
            {
                SetErr(ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
            finally
            {
                string dropStmt = "";

                // The drop runs in finally, so the temporary view is removed after success,
                // failure or an exception alike. Its name is generated here, so it is formatted in
                // without quote escaping.
                if (dbaLocal.DBMSType != DBMSTypes.SqlServer)
                {
                    dropStmt = "drop view if exists \"{0}\"";
                }
                else
                {
                    dropStmt = "if exists(select * from sysobjects where xType='V' and name=N'{0}')";
                    dropStmt += " drop view [{0}]";
                }
                dropStmt = string.Format(dropStmt, tmpView);
                dbaLocal.ExecSql(ref dropStmt, empty, null);
                dbaLocal.CommitTrans();
            }
        }

        /// <summary>
        /// 根据dtId删除一个视图，不检查in
        /// </summary>
        public bool Delete(Int32 id)
        {
            bool tmpTrans = false;
            try
            {
                ClearFilter();
                MainTable.SetFilter("DtId", id);

                // The record delete, the clearing of data references and the drop of the database
                // view share one transaction.
                BeginTrans(ref tmpTrans);
                if (!Delete(true, false))
                {
                    return false;
                }
                // Passing empty lists clears every data reference recorded for this view.
                if (!m_oDDRelas.SetDataRef(Enum_DataRef_RefType.eRefInView, (id).ToString(), "", "", "", ""))
                {
                    SetErr(m_oDDRelas.ErrInfo);
                    return false;
                }
                // 先删除视图
                _DropView(id);

                bool r = CommitTrans(ref tmpTrans);
                return r;

            }
            catch (Exception ex)
            {
                // Exceptions, including the ESProgException thrown by _DropView(Int32), record
                // error 24206 and return false.
                SetErr(24206, default(CESEnum_ErrType), ex.Message);
                return false;
            }
            finally
            {
                EndTrans(tmpTrans);
            }
        }

        private void _DropView(Int32 daId)
        {
            // Resets the main table and loads only DtName for this id; if that fails, it throws,
            // leaving the caller's catch to handle it.
            MainTable.ClearValuesAndFilter();
            MainTable.SetFilter("DtId", daId);
            if (!MainTable.GetOne("DtName"))
            {
                throw new ESProgException("Error in ESDBView._DropView: " + MainTable.ErrDescription);
            }
            string name = MainTable.GetFldText("DtName");
            _DropView(name);
            // add log
            ESLogItem li = new ESLogItem(ResourceExternal.Name(59617), ResourceExternal.ErrMsg(59618, name),
            CESEnum_AppNo.ExcelClient,
            CESEnum_LogType.UserOperation);
            // Logs the drop as a user operation on the shared accessor.
            DBHelper.LogAction(li, m_oDba, this.st);
        }

        /// <summary>
        /// 重新生成非直接SQL视图的定义并重建数据库视图
        /// </summary>
        public bool RefreshSpec(ESDBView x, string replaceDtName = "", string replaceFldNames = "")
        {
            // DirectSql views hold user-written SQL with no spec to regenerate, so they are
            // reported as done unchanged.
            if (x.DefineType == CESEnum_ViewDefineType.DirectSql)
            {
                return true;
            }
            bool tmpTrans = false;
            try
            {
                ESType_RuleRelation ruleReturn = new ESType_RuleRelation();
                // Same regeneration as Save's non-DirectSql branch. Unlike Save, it skips the data
                // field check and the data-reference update, and it always updates an existing
                // record.
                if (!x._getSpec(m_oConnState, ref ruleReturn, replaceDtName, replaceFldNames))
                {
                    SetErr(x.ErrInfo);
                    return false;
                }

                x.CreateStmt = string.Format("create view {0} as {1}", SqlHelper.AddSquareBrackets(x.Name, dba.DBMSType), x.SelectStmt);

                if (x.DefineType == CESEnum_ViewDefineType.Union)
                {
                    x.DefineData = JsonConvert.SerializeObject(x.UnionDefine);
                }
                else
                {
                    x.DefineData = "";
                }

                // Here the transaction opens before the row is written.
                BeginTrans(ref tmpTrans);
                _SetBO(x);
                bool r = Update(false, "ES_DataField");
                if (!r)
                {
                    return false;
                }

                // 如果有改名, 则先drop老的视图
                if (!string.IsNullOrEmpty(x.Name_0)) { _DropView(x.Name_0); }

                _CreateView(x.Name, x.CreateStmt);

                r = CommitTrans(ref tmpTrans);
                // Unlike Save, x is reloaded whenever the commit succeeds, even inside an outer
                // caller's transaction.
                if (r)
                {
                    x.RefreshByDB_();
                }
                return r;
            }
            catch (Exception ex)
            {
                SetErr("Error in ESDBView:RefreshSpec: " + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                EndTrans(tmpTrans);
            }
        }

        /// <summary>
        /// 检测SQL是否有误
        /// </summary>
        /// <param name="stmt"></param>
        /// <returns></returns>
        public bool VerifySelectSql(string stmt)
        {
            try
            {
                // The SQL counts as valid when the probe view can be created and selected from.
                // Errors inside GetViewFldDef are recorded there; the using block disposes the
                // recordset and accepts a null one.
                var rs = GetViewFldDef(stmt);
                using (rs)
                {
                    return !(rs == null);
                }
            }
            catch (Exception ex)
            {
                SetErr(24203, default(CESEnum_ErrType), ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 刷新数据库类型的视图字段类型(类型同时会影响引用该视图信息项的类型)
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        private bool RefreshDirectSql(ref ESDBView x)
        {
            try
            {
                // Only DirectSql views take their fields from the database.
                if (x.DefineType != CESEnum_ViewDefineType.DirectSql)
                {
                    return true;
                }
                // A null result means the probe failed and its error is already set.
                IESRecordset rs = GetViewFldDef(x.SelectStmt);
                if (rs == null)
                {
                    return false;
                }
                using (rs)
                {
                    String fName = "";
                    ESDBField newFld = null, oldFld = null;
                    ESDBFields datasrcFlds = new ESDBFields();
                    for (Int32 i = 0; i < rs.fieldCount; i++)
                    {
                        // Columns are walked in recordset order. A field that already exists by
                        // name is reused so its other settings survive; an unknown column gets a
                        // new ESDBField.
                        fName = rs.get_fieldName(i);

                        //fld的类型，从数据库而来
                        if (x.Fields.ContainsKey(fName))
                        {
                            newFld = x.Fields.Item(fName);
                        }
                        else
                        {
                            newFld = new ESDBField();
                            x.Fields.Add(fName, newFld, 0);
                        }
                        // 旧有属性ui设计器和关系定义使用
                        if (x.OrgFields.ContainsKey(fName))
                        {
                            oldFld = x.OrgFields.Item(fName);
                            // A field with Id 0 takes back the Id of the same-named field in
                            // OrgFields, so a column keeps its identity across edits.
                            if (newFld.Id == 0)
                            {
                                newFld.Id = oldFld.Id;
                            }
                        }
                        newFld.Name = fName;
                        // The base type comes from the column type the database reports, not from
                        // the user.
                        newFld.BaseType = DBHelper.DataType2BaseType(rs.get_fieldType(i));
                        newFld.RealName = SqlHelper.AddSquareBrackets(fName, dba.DBMSType);
                        newFld.Expr = newFld.RealName;
                        // No is 1-based: column 0 becomes No 1.
                        newFld.No = i + 1;
                        datasrcFlds.Add(fName, newFld, newFld.Id);
                    }
                    // The rebuilt collection replaces x.Fields, so any field no longer returned by
                    // the select is dropped.
                    x.Fields = datasrcFlds;
                }
                return true;
            }
            catch (Exception ex)
            {
                SetErr(24203, default(CESEnum_ErrType), ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 将视图复制为新名称的视图（重置Id后保存）
        /// </summary>
        public bool CopyNew(ref ESDBView x, string newName)
        {
            try
            {
                var origName = x.Name;
                // The view and field identities are reset so that Save takes the add path and
                // _GenId gives new Ids. Clearing Name_0 stops Save from dropping the original view
                // as if it were a rename.
                x.ExistsInDB = false;
                x.Name = newName;
                x.Name_0 = "";
                x.Id = 0;
                x.Id_0 = 0;
                for (int i = 0; i < x.Fields.Count; i++)
                {
                    x.Fields[i].Id = 0;
                    x.Fields[i].Id_0 = 0;
                }

                // 刷新视图设计数据
                x.RefreshDesigner_(m_oConnState);

                // 刷新结构
                bool r = this.Save(ref x);

                // add log
                ESLogItem li = new ESLogItem(ResourceExternal.Name(53130), ResourceExternal.ErrMsg(53131, origName, newName),
                    CESEnum_AppNo.ExcelClient,
                    CESEnum_LogType.UserOperation);

                // The log entry is written through its own repository connected with st, whether
                // or not Save succeeded.
                ESLogRepo log = new ESLogRepo();
                log.Connect(this.st);
                log.Add(li);

                // The result of Save is returned; a logging exception instead gives false with a
                // CopyNew error.
                return r;
            }
            catch (Exception ex)
            {
                SetErr("Error in ESDBView.CopyNew: " + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        /// <summary>
        /// 根据视图获取数据
        /// </summary>
        public bool GetData(String viewName, Int32 pageSize, Int32 pageNo, ref Int32 rowCount, ref IESRecordset rs, string filter = "")
        {
            try
            {
                // A filter becomes an OR of per-field tests: string fields match with LIKE
                // '%filter%', and numeric fields match by equality only when the filter is
                // numeric. For filter "12" on fields Name (string) and Qty (number), the where
                // clause holds "Name like <Name>" or "Qty = <Qty>", bound to "%12%" and 12.
                string whereStr = "";
                var cols = new cESParams();

                if (!string.IsNullOrEmpty(filter))
                {
                    // The view is loaded by name only to learn its fields and their base types.
                    var view = GetOne(viewName);
                    for (int i = 0; i < view.Fields.Count; i++)
                    {
                        var fld = view.Fields[i];
                        if (fld.BaseType == CESEnum_BaseType.esBaseTypeString)
                        {
                            Pubfunc.f_appItemToList(
                                $" {fld.RealName} like <{fld.RealName}> ESCAPE '''' "
                                , ref whereStr
                                , " or ");
                            DBHelper.SetCol(ref cols, "<" + fld.RealName + ">", "%" + filter + "%", ESDataTypes.esString);
                        }
                        else if (fld.BaseType == CESEnum_BaseType.esBaseTypeNum && Pubfunc.IsNumeric(filter))
                        {
                            Pubfunc.f_appItemToList(
                                $" {fld.RealName} = <{fld.RealName}> "
                                , ref whereStr
                                , " or ");
                            DBHelper.SetCol(ref cols, "<" + fld.RealName + ">", filter, ESDataTypes.esDouble);
                        }
                    }
                }

                // With no filter, or no field that fits it, the whole view is selected.
                var sql = "select * from " + SqlHelper.AddSquareBrackets(viewName, m_oDba.DBMSType);
                if (!string.IsNullOrEmpty(whereStr))
                {
                    sql += " where " + whereStr;
                }
                // MakeSql replaces the <RealName> placeholders with the collected values for the
                // connected DBMS.
                sql = SqlHelper.MakeSql(sql, cols, m_oConnState.dbmsType, "");
                // Paging is left to getPageData, which also receives rowCount by reference.
                rs = SqlHelper.getPageData(m_oDba, sql, pageSize, pageNo, ref rowCount, st.dbMajorVersion);
                if (rs == null)
                {
                    SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                SetErr("Error in ESDBView.GetData: " + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        /// <summary>
        /// 根据Id返回ESDBView集合
        /// </summary>
        /// <param name="ids">视图Id，逗号分割</param>
        /// <returns></returns>
        public ESDBViews GetAll(string ids = "")
        {
            try
            {
                // ids is a comma-separated list: the first id sets the DtId filter and each
                // further id is added to it. An empty string loads every view; a non-numeric entry
                // throws, which is caught and gives null.
                ClearValuesAndFilter();
                if (!string.IsNullOrEmpty(ids))
                {
                    var arr = ids.Split(',');
                    MainTable.SetFilter("DtId", Int32.Parse(arr[0]));
                    for (int i = 1; i < arr.Length; i++)
                    {
                        MainTable.AddValue2Filter("DtId", Int32.Parse(arr[i]));
                    }
                }

                var sbt = SubTable("ES_ViewTable");
                // Only view rows with a positive DtId are loaded before GetList fills the main
                // rows.
                sbt.SetFilter("DtId", 0, ">");

                // 主表只加载列表所需字段
                if (!GetList(false, false, "", false))
                {
                    return null;
                }

                ESDBViews names = new ESDBViews();
                ESDBView x = null;
                // Each main row becomes one ESDBView, keyed by name with its Id.
                for (Int32 i = 0; i < MainTable.RecordNum; i++)
                {
                    x = _FillBOFld(i);
                    names.Add(x.Name, x, x.Id);
                }
                return names;
            }

            catch (Exception ex)
            {
                SetErr("Error in ESDBView.GetAll: " + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }

        // 由设计器刷新用到(超级视图)
        public ESDBViews GetAllForDesigner(Int32 userId = 0)
        {
            try
            {
                ClearValuesAndFilter();

                #region 过滤权限表----------------------------

                var subTb = SubTable("ES_DtDesignAcl");
                // With userId 0 the ACL sub table is not filtered, so views are listed for every
                // user.
                if (userId != 0)
                {
                    subTb.SetFilter("UserId", userId);
                }

                #endregion


                var t0 = SubTable("ES_ViewTable");
                t0.SetFilter("DtId", 0, ">");
                // Both sub tables are named for GetList, which orders the main rows by UpdTime,
                // newest first.
                var strTab = "ES_ViewTable,ES_DtDesignAcl";

                // 主表只加载列表所需字段
                if (!GetList(false, false, "UpdTime desc", false, "", strTab))
                {
                    return null;
                }

                ESDBViews names = new ESDBViews();
                ESDBView x = null;
                for (Int32 i = 0; i < MainTable.RecordNum; i++)
                {
                    x = _FillBOFld(i);

                    names.Add(x.Name, x, x.Id);
                }

                return names;
            }

            catch (Exception ex)
            {
                SetErr("Error in ESDBView.GetAllForDesigner: " + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }

        /*将该视图被哪些智能规则反引用过的信息返回
         * 不一定是读取的BasaTables,这种方式不太好，要求BasaTables维护的准确性
         * IN : 视图Id
         * OUT: 智能规则Id,多个用逗号割开
         * OUT: 智能规则名称，多个用逗号割开
         * 
        */
        public bool GetDependTmps(Int32 dtId, ref String rtIds, ref String rtNames)
        {
            // 找到所有依赖于此视图的智能规则Id
            string sql = string.Format("select tmp.RtId,tmp.RtName from es_rtts rtts join es_tmp tmp on rtts.rtId = tmp.rtId " +
                " where exists( select DtId from ES_DataTable " +//只要当前规则与这个视图相关就行
                " dt where CharIndex( ',' {1} DtName {1} ',',(select ',' {1} BaseTables {1} ',' from ES_ViewTable " +
                "where DtId = '{0}')) > 0 and CharIndex('sys_',dtName) = 0 and rtts.dtId = dt.dtId)",
                dtId,
                m_oDba.DBMSType == CLDBCommon.DBMSTypes.SqlServer ? "+" : "||");
            // Both DtName and BaseTables are wrapped in commas so that only whole names match:
            // ",Orders," is found in ",Orders,Items," while ",Order," is not. Names containing
            // "sys_" are excluded. The concatenation operator is "+" on SQL Server and "||"
            // elsewhere, and CharIndex becomes position on Oracle11G and fcharindex on PostgreSQL.
            if (m_oDba.DBMSType == CLDBCommon.DBMSTypes.Oracle11G)
            {
                sql = sql.Replace("CharIndex", "position");
            }
            else if (m_oDba.DBMSType == CLDBCommon.DBMSTypes.PostgreSQL)
            {
                sql = sql.Replace("CharIndex", "fcharindex");
            }

            cESParams cols = new cESParams();
            var rsHid = this.m_oDba.ExecQuery(sql, cols);
            // Each rule id and name is appended to the ref strings without clearing what they
            // already held; the method always returns true.
            while (!rsHid.eof)
            {
                Pubfunc.f_appItemToList(rsHid.get_fieldsText(0), ref rtIds, ",");
                Pubfunc.f_appItemToList(rsHid.get_fieldsText(1), ref rtNames, ",");
                rsHid.MoveNext();
            }
            return true;
        }

        /// <summary>
        /// 从XML元素读取视图定义并保存
        /// </summary>
        /// <returns></returns>
        public bool FromXml(System.Xml.XmlElement elem, ESDBView view)
        {
            // A missing attribute reads as an empty string.
            view.Name = elem.GetAttribute("Name");
            view.UseIsNull = elem.GetAttribute("UseIsNull") == "1";
            view.Description = elem.GetAttribute("Description");
            view.BaseTables = elem.GetAttribute("BaseTables");
            view.JoinCond = elem.GetAttribute("JoinCond");
            view.Filter = elem.GetAttribute("Filter");
            view.SelectStmt = elem.GetAttribute("SelectStmt");
            view.CreateStmt = elem.GetAttribute("CreateStmt");
            // An element with the DirectSql attribute maps "0" to Simple and any other value to
            // DirectSql. Without it, DefineType is parsed as an integer and DefineData as union
            // JSON; a missing DefineType makes int.Parse throw.
            if (elem.HasAttribute("DirectSql"))
            {
                view.DefineType = (elem.GetAttribute("DirectSql") == "0") ? CESEnum_ViewDefineType.Simple : CESEnum_ViewDefineType.DirectSql;
            }
            else
            {
                view.DefineType = (CESEnum_ViewDefineType)int.Parse(elem.GetAttribute("DefineType"));
                view.DefineData = elem.GetAttribute("DefineData");
                view.UnionDefine = JsonConvert.DeserializeObject<UnionDefine>(view.DefineData);
            }
            view.ClassFullName = elem.GetAttribute("ClassFullName");
            view.Remark = elem.GetAttribute("Remark");
            view.IsDistinct = elem.GetAttribute("IsDistinct") == "1";
            view.NotAddRcIdRel = elem.GetAttribute("NotAddRcIdRel") == "1";

            // The class is looked up or created by its full name through a separately connected
            // repository.
            if (!string.IsNullOrEmpty(view.ClassFullName))
            {
                var vcRepo = new ESViewClassRepo();
                vcRepo.Connect(this.m_oConnState);
                view.ClassId = vcRepo.GetOrCreateByFullName(view.ClassFullName);
            }
            // A view not yet in the database gets an ACL entry granting the current user Qry,
            // Rewrite and Map.
            if (!view.ExistsInDB)
            {
                var oRl = new CESType_DtDesignerACI();
                oRl.UserId = this.m_oConnState.loginInfo.userId;
                oRl.Qry = true;
                oRl.Rewrite = true;
                oRl.Map = true;
                view.Acl.Add(oRl);
            }

            // 序列化信息项
            ESDBField fld;
            // The first child element holds the field elements. A field already on the view only
            // takes DataFormat and Expr from the XML; any other field is added whole.
            var elemRoot = (System.Xml.XmlElement)elem.FirstChild;
            for (Int32 i = 0; i < elemRoot.ChildNodes.Count; i++)
            {
                fld = new ESDBField();
                fld.LoadFromXml(((System.Xml.XmlElement)elemRoot.ChildNodes[i]));

                if (view.Fields.ContainsKey(fld.Name))
                {
                    view.Fields.Item(fld.Name).DataFormat = fld.DataFormat;
                    view.Fields.Item(fld.Name).Expr = fld.Expr;
                }
                else
                {
                    view.Fields.Add(fld);
                }
            }

            // The import ends with Save, which stores the view and rebuilds it in the database.
            return Save(ref view);
        }
    }
}
