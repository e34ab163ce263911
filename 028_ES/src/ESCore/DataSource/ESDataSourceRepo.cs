/*
 * Keeps a registry of external data sources in ES_DataSource and inspects the databases behind
 * them. Each cESDataSource is copied into row 0 of the main table by SetMainFields and read back
 * from any row by ReadDataSource. The write paths (Add, Update, Delete, RegisterFDS, CheckValid)
 * share one sequence: ClearValuesAndFilter, BeginTrans with a ref flag, set fields, write,
 * CommitTrans, and EndTrans in finally. Failures go to SetErr and return null or false. Discovery
 * runs GetNativeTables → GetTables for table lists, and GetNativeTabDef → one Get*Columns reader,
 * then GetBaseType/GetMapType, a link name and the EXCELSERVER column check. Connect must run
 * before CheckValid, because it creates m_oDbm.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

using ESBasic;
using CLDBCommon;
using ESCore;

namespace ESCore.DataSource
{
    /// <summary>
    /// One instance carries filter and field state in its BOSet tables from one call to the next.
    /// For that reason most public methods start with ClearValuesAndFilter, so that a filter left
    /// by an earlier call does not narrow the next query or write.
    /// </summary>
    public class ESDataSourceRepo:BOSet
    {
        /// <summary>
        /// Created in Connect from st.dbmsType and used only by CheckValid, for CheckDbExists,
        /// CheckLinkSvrExists and FdsIsODBC. It stays null until Connect runs. In that state
        /// CheckValid's calls on it end in its catch block, which reports through SetErr and
        /// returns false.
        /// </summary>
        IDBM20 m_oDbm;
         

        public ESDataSourceRepo()
        {
            // Init_ is called here directly, so the ES_DataSource, ES_DataTable and
            // ES_v_DataSource definitions exist before Connect or any query method touches
            // MainTable or SubTable.
            Init_();
        }
        public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
        {
            // The base connection gets the caller's otherDB and localDbKey. The m_oDbm helper
            // created next is connected with empty strings for both instead of the caller's
            // values.
            base.Connect(st, otherDB, localDbKey);
            
            m_oDbm = IDBMFactory.CreateIDBM(st.dbmsType, st);
            m_oDbm.Connect(st, "", "");
        }

        protected override void Init_()
        {
            // SetMainFields, ReadDataSource and the filters in GetOne and CheckValid all address
            // these columns by name. Renaming a field here means changing those string literals
            // too. Every field reuses the same display-name key.
            this.SetMainTable("ES_DataSource");
            this.AddFldInMain("DsId", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("DsName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("DsType", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("DbmsType", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("DataSrc", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("Port", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("UId", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("Pwd", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("Db", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("LnkServerName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("SubType", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("SupportTrans", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("CreTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("State", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("JoinType", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("UpdTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            this.AddFldInMain("Provider", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            // DsName is the alternate key of the main table. CheckUnique sets only DsName before
            // it calls MainTable.CheckUnique, so this key is the column that check can compare.
            this.MainTable.AddAk("DsName");

            // ES_DataTable holds one row per table registered under a data source. The DsId column
            // is what the foreign key below ties back to ES_DataSource.DsId.
            AddSubTable("ES_DataTable");
            this.AddFldInSub("ES_DataTable", "DtId", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "DsId", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "DtName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "State", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "CreDate", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "RealName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "Schem", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "Catalog", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "RefName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2500, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "IsView", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "IfReadOnly", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "IfCanMap", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "BuiltIn", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "RefNameBak", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2500, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "CreUId", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "CreUName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "UpdUId", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "UpdUName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DataTable", "UpdTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            AddFk("ES_DataTable", "DsId", "DsId",  Enum_DelAction.cascade, Enum_DelAction.none);
            // The one-line restriction described in the comment is carried by this alternate key
            // on DtName within the ES_DataTable sub table. It works together with the DsId foreign
            // key declared just above.
            this.SubTable("ES_DataTable").AddAk("DtName");//要求ES_DataTable中DtName在单个ES_DataSource数据源下唯一，在这个制约的情况下允许不同数据源下存在dbo.xxx.同名表，
            //但是不推荐用户配置多个数据源下存在dbo.xxx.的同名表或者在一个数据源下配置dbo.xxx.表跟当前具体连接表同名。

            AddSubTable("ES_v_DataSource");
            // ES_v_DataSource is read only by CheckCanDelete. That method filters it by DsId and
            // reads NumReg and DsName from its first row, so these three fields are all the view
            // definition needs.
            AddFldInSub("ES_v_DataSource", "DsId", ESDataTypes.Integer);
            AddFldInSub("ES_v_DataSource", "DsName", ESDataTypes.String, "", "", 50);
            AddFldInSub("ES_v_DataSource", "NumReg", ESDataTypes.Integer);
        }

        protected override void GetBO_()
        {
            // Object mapping in this class goes through SetMainFields and ReadDataSource instead.
            // Any base-class path that reaches GetBO_ or SetBO_ gets a NotSupportedException.
            throw new NotSupportedException();
        }
        protected override void SetBO_()
        {
            throw new NotSupportedException();
        }
        private static string EscapeSql(string value)
        {
            // Doubles each single quote so that the value can sit inside a '...' SQL literal; null
            // passes through unchanged. Callers apply it twice when the literal sits inside an
            // OPENQUERY string. For example, it's becomes it''s after one pass and it''''s after
            // two. The outer literal reduces that to it''s for the remote query, which reads it as
            // it's.
            return value == null ? value : value.Replace("'", "''");
        }
        private static string EscapeBracketName(string value)
        {
            // Doubles each closing bracket for names written as [name]. For example, a]b becomes
            // a]]b, so [a]]b] still names a]b and does not end the identifier early. Null passes
            // through.
            return value == null ? value : value.Replace("]", "]]");
        }
        private static string EscapeQuotedName(string value)
        {
            // Doubles each double quote for names written as "name", as in the @"link" suffixes
            // built for a DM8 host. For example, a"b becomes a""b. Null passes through.
            return value == null ? value : value.Replace("\"", "\"\"");
        }
        private void SetMainFields(cESDataSource ds, int row = 0)
        {
            // DsId and DsName go through the overload that takes two values (Id with DbId, Name
            // with DbName); the rest use the single-value overload with row and false. State and
            // UpdTime are not written here. CheckValid sets State on its own.
            this.MainTable.SetFldValue("DsId", ds.Id, ds.DbId, row, null, Enum_FldValueState.normal);
            this.MainTable.SetFldValue("DsName", ds.Name, ds.DbName, row, null, Enum_FldValueState.normal);
            this.MainTable.SetFldValue("DsType", ds.DsType, row, false, null, Enum_FldValueState.normal);
            this.MainTable.SetFldValue("DbmsType", ds.DbmsType, row, false, null, Enum_FldValueState.normal);
            this.MainTable.SetFldValue("DataSrc", ds.DataSrc, row, false, null, Enum_FldValueState.normal);
            this.MainTable.SetFldValue("Port", ds.Port, row, false, null, Enum_FldValueState.normal);
            this.MainTable.SetFldValue("UId", ds.UId, row, false, null, Enum_FldValueState.normal);
            this.MainTable.SetFldValue("Pwd", ds.Pwd, row, false, null, Enum_FldValueState.normal);
            this.MainTable.SetFldValue("Db", ds.Db, row, false, null, Enum_FldValueState.normal);
            this.MainTable.SetFldValue("SubType", ds.SubType, row, false, null, Enum_FldValueState.normal);
            // DateTime.MinValue counts as "no creation time". An object built with the default
            // CreTime, as a new source usually is, gets the current time from
            // SetFldValueCurrentTime instead of year 1.
            if (ds.CreTime == DateTime.MinValue)
            {
                this.MainTable.SetFldValueCurrentTime("CreTime", row);
            }
            else
            {
                this.MainTable.SetFldValue("CreTime", ds.CreTime, row, false, null, Enum_FldValueState.normal);
            }
            // A home-instance source stores an empty LnkServerName. Any other source stores its
            // Name, so the data source name doubles as the link-server name. RegisterFDS creates
            // and drops links by x.Name, and Delete drops by the stored LnkServerName, which is
            // this value.
            this.MainTable.SetFldValue("LnkServerName", ds.SqlHomeInst ? "" : ds.Name, row, false, null, Enum_FldValueState.normal);
            // The enums are stored as their int values. ReadDataSource casts SupportTrans and
            // JoinType back to CESEnum_DBTransType and CESEnum_JoinType, so renumbering those
            // enums changes what existing rows mean.
            this.MainTable.SetFldValue("SupportTrans", (int)ds.TransType, row, false, null, Enum_FldValueState.normal);
            this.MainTable.SetFldValue("JoinType", (int)ds.JoinType, row, false, null, Enum_FldValueState.normal);
            this.MainTable.SetFldValue("Provider", ds.Provider, row, false, null, Enum_FldValueState.normal);
        }
        private cESDataSource ReadDataSource(int row = 0)
        {
            cESDataSource v = new cESDataSource();
            // Every object built here is marked ExistsInDB. RegisterFDS uses that flag to choose
            // Update over Add and to drop the old link before re-creating it.
            v.ExistsInDB = true;
            v.Id = this.MainTable.GetFldValue<int>("DsId", row, false);
            // DbId and DbName are seeded from the same columns as Id and Name. This matches the
            // pairs that SetMainFields writes back for DsId and DsName.
            v.DbId = v.Id;
            v.Name = this.MainTable.GetFldValue<string>("DsName", row, false);
            v.DbName = v.Name;
            v.DsType = (CESEnum_DsType)this.MainTable.GetFldValue<int>("DsType", row, false);
            v.Db = this.MainTable.GetFldValue<string>("Db", row, false);
            v.DbmsType = (CLDBCommon.DBMSTypes)this.MainTable.GetFldValue<int>("DbmsType", row, false);
            v.DataSrc = this.MainTable.GetFldValue<string>("DataSrc", row, false);
            v.Port = this.MainTable.GetFldValue<int>("Port", row, false);
            v.UId = this.MainTable.GetFldValue<string>("UId", row, false);
            v.Pwd = this.MainTable.GetFldValue<string>("Pwd", row, false);

            v.CreTime = this.MainTable.GetFldValue<DateTime>("CreTime", row, false);
            v.SubType = this.MainTable.GetFldValue<int>("SubType", row, false);
            // Any nonzero State reads as InDoubt. CheckValid writes State = 1 when the stored
            // connection details no longer match the server, so such a row reloads with InDoubt
            // true.
            v.InDoubt = this.MainTable.GetFldValue<int>("State", row, false) != 0;
            v.TransType = (CESEnum_DBTransType)this.MainTable.GetFldValue<int>("SupportTrans", row, false);
            
            v.JoinType = (CESEnum_JoinType)this.MainTable.GetFldValue<int>("JoinType", row, false);
            v.LnkServerName = this.MainTable.GetFldValue<string>("LnkServerName", row, false);

            v.Provider = this.MainTable.GetFldValue<string>("Provider", row, false);
            return v;
        }
        public cESDataSource GetOne(int dsId)
        {
            try
            {
                // The filter is reset first so that a DsName filter left by the other GetOne
                // overload, or any earlier filter, cannot combine with the DsId filter.
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("DsId", dsId, "=", null, false);
                // When no matching row is fetched, the table's ErrInfo goes to ThrowError. The
                // catch below then records it with SetErr and returns null; Delete(int) and other
                // callers test for that null.
                bool v = this.MainTable.GetOne("", false);
                if (v == false)
                {
                    ThrowError(this.MainTable.ErrInfo);
                }
                // Row 0 is read because the DsId filter selects at most the one record GetOne
                // fetched.
                return this.ReadDataSource(0);
            }
            catch (Exception ex)
            {
                SetErr("Error in ESDataSourceRepo.GetOne:" + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }
        public cESDataSource GetOne(string dsName)
        {
            try
            {
                this.ClearValuesAndFilter();
                // Same flow as the DsId overload, keyed on DsName. GetNativeTables uses this
                // overload to resolve a data source from the name it is given.
                this.MainTable.SetFilter("DsName", dsName, "=", null, false);
                bool v = this.MainTable.GetOne("", false);
                if (v == false)
                {
                    ThrowError(this.MainTable.ErrInfo);
                }
                return this.ReadDataSource(0);
            }
            catch (Exception ex)
            {
                SetErr("Error in ESDataSourceRepo.GetOne:" + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }
        public bool Delete(cESDataSource ds)
        {
            // hi is passed by ref to BeginTrans and later to CommitTrans. The finally hands it to
            // EndTrans on every exit path: the early false from CheckCanDelete, the normal return
            // and the catch.
            bool hi = false;
            try
            {
                this.ClearValuesAndFilter();
                this.BeginTrans(ref hi);
                // The registration check runs after BeginTrans, inside the same transaction as the
                // delete. When tables are still registered, CheckCanDelete has already set error
                // 55020, and the method returns false before anything is dropped or deleted.
                if (!this.CheckCanDelete(ds.Id))
                {
                    return false;
                }
                //处理连接服务器
                if (!string.IsNullOrEmpty(ds.LnkServerName))
                {
                    // The link server is dropped before the row is deleted. Home-instance sources
                    // have an empty LnkServerName (see SetMainFields) and skip this step.
                    DBHelper.DropLinkSvr(this.m_oDba, ds.LnkServerName);
                }

                this.MainTable.SetFilter("DsId", ds.Id, "=", null, false);
                // The DsId filter set just above selects the one row to delete.
                bool v = this.MainTable.Delete(true, 0, -1);
                if (v == false)
                {
                    ThrowError(this.MainTable.ErrInfo);
                }
                //记录事件
                ESLogItem mm = new ESLogItem(ResourceExternal.Name(55002), ResourceExternal.Name(55003).Replace("@", "[" + ds.Name + "]"), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
                mm.SesId = this.st.loginInfo.sesId;
                mm.AppNo = this.st.loginInfo.appNo;
                mm.LogType = 1;
                DBHelper.LogAction(mm, this.m_oDba, this.st);

                // The delete's result is CommitTrans's result. A failed commit returns false, with
                // no exception, and EndTrans still runs in finally.
                return this.CommitTrans(ref hi);
            }
            catch (Exception ex)
            {
                SetErr("Error in ESDataSourceRepo.Delete:" + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(hi);
            }
        }
        public bool Delete(int dsId)
        {
            // The full record is loaded first because Delete(ds) needs Name for the log text and
            // LnkServerName for the link drop, not just the id. A missing id returns false and
            // keeps the error GetOne set.
            cESDataSource v = GetOne(dsId);
            if (v == null)
            {
                return false;
            }
            return this.Delete(v);
        }
        /// <summary>
        /// 判断数据源是否能被删除，已经登记的表所在数据源不能被删除
        /// </summary>
        public bool CheckCanDelete(int dsId = 0)
        {
            try
            {
                // Filters ES_v_DataSource by DsId and inspects only the first row. The source can
                // be deleted when the view returns no row or NumReg is 0. For example, NumReg = 3
                // sets error 55020 with that row's DsName and returns false. Delete calls
                // ClearValuesAndFilter before it calls this method.
                BOTable bb = this.SubTable("ES_v_DataSource");
                bb.SetFilter("DsId", dsId, "=", null, false);
                bool v = bb.GetList(false, "", "", false, 0, false);
                if (v == false)
                {
                    ThrowError(bb.ErrInfo);
                }
                if (bb.RecordNum > 0 && bb.GetFldValue<int>("NumReg", 0, false) > 0)
                {
                    SetErr(55020, new string[] { bb.GetFldValue<string>("DsName", 0, false) });
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESDataSourceRepo.CheckCanDetele:" + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        public cESDataSource Add(cESDataSource dataSource)
        {
            bool hi = false;
            try
            {
                this.ClearValuesAndFilter();
                this.BeginTrans(ref hi);
                // A fresh id from GetSysId replaces whatever Id the object had, even when it was
                // nonzero. If the insert or commit then fails, the object keeps this new Id while
                // the method returns null.
                dataSource.Id = DBHelper.GetSysId(this.st, CESEnum_SysId.SysIdDsId, 1,"");
                this.SetMainFields(dataSource, 0);
                // SetMainFields has just filled row 0, including DsId with the new id. Add2DB
                // writes that row.
                bool v = this.MainTable.Add2DB(-1, "", true, -1, false, true);
                if (v == false)
                {
                    this.ThrowError(this.MainTable.ErrInfo);
                }
                if (this.CommitTrans(ref hi) == false)
                {
                    ThrowError(this.MainTable.ErrInfo);
                }
                // RefreshByDB_ runs only after a successful commit. The caller gets back the same
                // object it passed in, not a reloaded copy.
                dataSource.RefreshByDB_();
                return dataSource;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESDataSourceRepo.Add:" + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
            finally
            {
                this.EndTrans(hi);
            }
        }
        public cESDataSource Update(cESDataSource dataSource)
        {
            bool hi = false;
            try
            {
                this.ClearValuesAndFilter();
                this.BeginTrans(ref hi);
                // No id is allocated here. The row to update is identified by the DsId that
                // SetMainFields copies from dataSource.Id, so an object whose Id does not match a
                // stored row has nothing to update.
                this.SetMainFields(dataSource, 0);

                bool v = this.MainTable.Update2DB(-1, "", "");
                if (v == false)
                {
                    ThrowError(this.MainTable.ErrInfo);
                }
                if (this.CommitTrans(ref hi) == false)
                {
                    // When the commit fails, the set-level ErrInfo is passed rather than
                    // MainTable.ErrInfo. In both cases the catch turns the failure into SetErr and
                    // a null result.
                    ThrowError(this.ErrInfo);
                }
                dataSource.RefreshByDB_();
                return dataSource;
            }
            catch (Exception ex)
            {
                this.SetErr("Error In ESDataSourceRepo.Update:" + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
            finally
            {
                this.EndTrans(hi);
            }
        }
        /// <summary>
        /// first need to call this.Connect()
        /// </summary>
        public bool CheckUnique(cESDataSource dataSource,ref string msg)
        {
            try
            {
                // Only DsName is set, and ClearValuesAndFilter is not called, so the other fields
                // of row 0 keep what the last call on this instance left there. On a clash, msg
                // receives MainTable.ErrDescription and error 55009 is set.
                this.MainTable.SetFldValue("DsName", dataSource.Name, dataSource.DbName, 0, null, Enum_FldValueState.normal);
               
                bool v = this.MainTable.CheckUnique(0, false);
                if (v == false)
                {
                    msg = this.MainTable.ErrDescription;
                    this.SetErr(55009);
                }
                return v;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESDataSource.CheckUnique:" + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }
        public bool CheckValid(cESDataSource ds)
        {
            // v8 is the transaction flag. It stays false unless the "cannot connect" branch calls
            // BeginTrans, so the finally's EndTrans(v8) also runs with false when the source
            // checks out.
            bool v8 =false;
            try
            {
                bool canConnect = false;

                if (ds.SqlHomeInst)
                {
                    // A home-instance source only needs its database to exist on the server m_oDbm
                    // is connected to; no link server is involved.
                    canConnect = m_oDbm.CheckDbExists(ds.Db);
                }
                else
                {
                    // These are starting values handed by ref to CheckLinkSvrExists. The
                    // comparisons below read whatever that call leaves in them, and they are not
                    // used when it returns false.
                    CLDBCommon.DBMSTypes valueLinkServerType = CLDBCommon.DBMSTypes.MSSQL2005;
                    string empty = "";
                    int num = 0;
                    string empty3 = "";
                    if (m_oDbm.CheckLinkSvrExists(ds.Name, ref valueLinkServerType, ref empty, ref num, ref empty3))
                    {
                        // The link matches when its type equals ds.DbmsType, or when the link is
                        // ODBC and FdsIsODBC accepts the stored type. DataSrc, Port and Db must
                        // also be exactly equal. For example, a stored Port of 1433 against a link
                        // reporting 1434 leaves canConnect false.
                        if (valueLinkServerType == ds.DbmsType || (valueLinkServerType == CLDBCommon.DBMSTypes.ODBC && m_oDbm.FdsIsODBC(ds.DbmsType)))
                        {
                            if (empty == ds.DataSrc && num == ds.Port && empty3 == ds.Db)
                            {
                                canConnect = true;
                            }
                        }
                    }
                }
                if (!canConnect) //说明索引信息中存在，但具体连接信息未更新
                {
                    v8 = false;
                    this.ClearValuesAndFilter();
                    this.BeginTrans(ref v8);//要求外部不处于事务中
                    // The row is identified by ds.Id and ds.DbId, and State becomes 1. Update2DB
                    // is told DsId and State, so no other column is written. ReadDataSource later
                    // reports that row as InDoubt.
                    this.MainTable.SetFldValue("DsId", ds.Id, ds.DbId, 0, null, Enum_FldValueState.normal);
                    this.MainTable.SetFldValue("State", 1, 0, false, null, Enum_FldValueState.normal);
                    bool v = this.MainTable.Update2DB(-1, "DsId", "State");
                    if (v == false)
                    {
                        this.ThrowError(this.MainTable.ErrInfo);
                    }
                    // In this branch the method's result is the outcome of the write and commit. A
                    // source that checks out returns true without opening a transaction.
                    return this.CommitTrans(ref v8);
                }
                else
                {
                    return true;
                }
               
                
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESDataSourceRepo.CheckValid:" + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(v8);
            }
        }
        /// <summary>
        /// 获取所有外部数据库数据源的集合
        /// </summary>
        public cESDataSources GetAppFDS(string appDb = "")
        {
            try
            {
                this.ClearValuesAndFilter();
                
                // MainTable is pointed at appDb through st before listing. Nothing here switches
                // it back, so later calls on this instance run against whatever connection
                // MainTable now holds.
                this.MainTable.Connect(st, appDb);
                // No filter is set after ClearValuesAndFilter, so the list covers every row the
                // connection returns. An empty table yields an empty cESDataSources, while a
                // failure yields null.
                bool v = this.MainTable.GetList(false, "", "", false, 0, false);
                if (v == false)
                {
                    this.ThrowError(this.MainTable.ErrInfo);
                }
                cESDataSources v2 = new cESDataSources();
                // Each fetched record becomes one cESDataSource, in the order the list returned
                // them, through the same ReadDataSource mapping GetOne uses.
                for (int i = 0; i < this.MainTable.RecordNum; i++)
                {
                    v2.Add(this.ReadDataSource(i));
                }
                return v2;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESDataSourceRepo.GetAppFDS:" + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }
        /// <summary>
        /// 获取所有外部表数据源
        /// </summary>
        public cESDataSources GetAll()
        {
            try
            {
                this.ClearValuesAndFilter();
               
                // Same listing as GetAppFDS without switching MainTable's connection, so it reads
                // ES_DataSource on the connection the instance already has.
                bool v = this.MainTable.GetList(false, "", "", false, 0, false);
                if (v == false)
                {
                    ThrowError(this.MainTable.ErrInfo);
                }
                cESDataSources v2 = new cESDataSources();
                for (int i = 0; i < this.MainTable.RecordNum; i++)
                {
                    v2.Add(this.ReadDataSource(i));
                }
                return v2;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESDataSourceRepo.GetAll:" + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }
        public bool RegisterFDS(cESDataSource x)
        {
            // A source that is new, or that has no id yet, gets one from GetSysId on m_oDba before
            // the transaction starts. SetMainFields then copies the object into row 0, also before
            // BeginTrans.
            if (!x.ExistsInDB || x.Id == 0)
            {
                x.Id = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdDsId, 1);
            }
            SetMainFields(x);
            bool hi = false;
            bool v;
            try
            {
                this.BeginTrans(ref hi);

                if (!x.SqlHomeInst)
                {
                    // A source that already exists has its old link dropped by x.Name first, so
                    // the link is re-created from the current DataSrc, Port, Db, UId, Pwd and
                    // Provider.
                    if (x.ExistsInDB)
                    {
                        DBHelper.DropLinkSvr(this.m_oDba, x.Name);
                    }
                    // The helper used to add the link is chosen by the DBMS of m_oDba (DM8,
                    // KINGBASE, or anything else), not by x.DbmsType, which is passed along as the
                    // remote type.
                    if (this.m_oDba.DBMSType == DBMSTypes.DM8)
                    {
                        DBHelper.AddLinkSvr_DM(this.m_oDba, x.Name, x.DbmsType, x.DataSrc, x.Port, x.Db, x.UId, x.Pwd, x.Provider);
                    }
                    else if (this.m_oDba.DBMSType == DBMSTypes.KINGBASE)
                    {
                        DBHelper.AddLinkSvr_Kingbase(this.m_oDba, x.Name, x.DbmsType, x.DataSrc, x.Port, x.Db, x.UId, x.Pwd, x.Provider);
                    }
                    else
                    {
                        DBHelper.AddLinkSvr(this.m_oDba, x.Name, x.DbmsType, x.DataSrc, x.Port, x.Db, x.UId, x.Pwd, x.Provider);
                    }
                }
                v = false;
                if (!x.ExistsInDB)
                {                    
                    // These are other overloads of Add and Update, not the cESDataSource methods
                    // above. They write the row that SetMainFields filled before BeginTrans.
                    v = this.Add(false, "", true);
                }
                else
                {
                    v = this.Update(false, "", false, "");
                }
                if (!v)
                {
                    // A failed Add or Update returns false without logging or committing. The
                    // finally still runs EndTrans(hi).
                    return false;
                }
                // The log entry uses 55006, with message 55007 filled with the data source name.
                // It is written before CommitTrans, inside the same transaction flag.
                this.LogAction(55006, this.GetErrMsg(55007, new string[]
				{
					x.Name
				}), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false, "");
                v = this.CommitTrans(ref hi);
                return v;
            }
            catch (Exception ex)
            {
                // Any exception records error 55014 with the exception text, calls RollbackTrans
                // with the same flag, and then EndTrans runs in finally.
                this.SetErr(55014, new string[]
				{
					ex.Message
				});
                this.RollbackTrans(ref hi);
                v = false;
                return v;
            }
            finally
            {
                this.EndTrans(hi);
            }
        }
        public DDTables GetNativeTables(string dsName, ref CLDBCommon.DBMSTypes dbmsType, ref string db)
        {
            // An unknown name returns null from here before dbmsType and db are touched. The
            // caller's ref values then stay as they were.
            cESDataSource ds = this.GetOne(dsName);
            if (ds == null)
            {
                return null;
            }
            string empty = "";
            // Only ForeignDB sources pass a link name, which is the data source name itself. A
            // ForeignDB MSSQL2005 source with SubType 1 is cleared back to "" and read through the
            // local path. For example, a ForeignDB DM8 source Sales calls GetTables("Sales", db,
            // DM8).
            if (ds.DsType == CESEnum_DsType.ForeignDB)
            {
                empty = dsName;
                if (ds.DbmsType == CLDBCommon.DBMSTypes.MSSQL2005 && ds.SubType == 1)
                {
                    empty = "";
                }
            }
            dbmsType = ds.DbmsType;
            db = ds.Db;
            return this.GetTables(empty, ds.Db, ds.DbmsType);
        }
        private DDTables GetTables(string linkServer, string db, CLDBCommon.DBMSTypes dbmsType)
        {
            DDTables v = new DDTables();
            // An empty link name means the tables are read directly from database db through
            // GetLocalTables.
            if (string.IsNullOrEmpty(linkServer))
            {
                this.GetLocalTables(ref v, db);

            }
            else
            {
                // For linked sources, the query style follows the host accessor's DBMSType:
                // sp_tables_ex for MSSQL2005 and link-suffixed queries for DM8. Any other host
                // goes to ThrowError.
                switch (this.m_oDba.DBMSType)
                {
                    case DBMSTypes.MSSQL2005:
                        this.GetLinkTablesBySqlServer(ref v, linkServer, db, dbmsType);
                        break;
                    case DBMSTypes.DM8:
                        this.GetLinkTablesByDm(ref v, linkServer, db, dbmsType);
                        break;
                    default:
                        ThrowError("暂不支持此数据库");
                        break;
                }
                
            }
            return v;
        }
        private void GetLocalTables(ref DDTables tables, string db)
        {
            IESRecordset rs=null; 

            try
            {
                // db is set on the state taken from m_oConnState, and DBHelper.CreateDba builds
                // the accessor that runs sp_tables for that database.
                CESTypeConnState cESTypeConnState = this.m_oConnState;
                cESTypeConnState.db = db;
                CLDBCommon.IDBAccessor iDBAccessor = DBHelper.CreateDba(cESTypeConnState, "");
                string sql = "sp_tables";
                CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
                rs = iDBAccessor.ExecQuery(sql, cESParams);
                
                string b_type = "";
                string owner = "";
                string name = "";
                while (!rs.eof)
                {
                    b_type = rs.get_fieldsText("TABLE_TYPE", "");
                    owner = rs.get_fieldsText("TABLE_OWNER", "");
                    name = rs.get_fieldsText("TABLE_NAME", "");
                    // Rows are kept only when the owner is not SYS or INFORMATION_SCHEMA, the type
                    // is TABLE or VIEW, and the name is not one of the three listed system tables.
                    // The type is cut to its first letter: TABLE gives T and VIEW gives V.
                    if (owner != "SYS" && owner != "INFORMATION_SCHEMA")
                    {
                        if (b_type == "TABLE" || b_type == "VIEW")
                        {
                            if (name != "dtproperties" && name != "sysconstraints" && name != "syssegments")//系统表
                            {
                                b_type = b_type.Substring(0, 1).ToUpper();
                                tables.Add(name, b_type, owner, rs.get_fieldsText("TABLE_QUALIFIER", ""));
                            }
                        }
                    }

                    rs.MoveNext();
                }
            }
            finally
            {
                // The empty using block disposes rs on every exit. If ExecQuery threw, rs is still
                // null, and using skips Dispose for a null reference.
                using (rs)
                {
                }
            }
        }
        private void GetLinkTablesBySqlServer(ref DDTables tables, string linkServer, string db, CLDBCommon.DBMSTypes dbmsType = CLDBCommon.DBMSTypes.MSSQL2005)
        {
            // The server name is escaped for N'...' literals. When db is given, remote types that
            // use schemas (ORACLE, OB, DM8, HD) filter by @table_schema; MYSQL, DB2, INFORMIX,
            // SQLITE and POSTSQL get no filter; every other type filters by @table_catalog. For
            // example, ORACLE with db HR adds ,@table_schema=N'HR'.
            string sql = string.Format("sp_tables_ex @table_server=N'{0}'", EscapeSql(linkServer));
                
            IESRecordset rs = null;
            if (!string.IsNullOrEmpty(db))
            {
                switch (dbmsType)
                {
                    case DBMSTypes.MYSQL:
                    case DBMSTypes.DB2:
                    case DBMSTypes.INFORMIX:
                    case DBMSTypes.SQLITE:
                    case DBMSTypes.POSTSQL:
                        break;
                    case DBMSTypes.ORACLE:
                    case DBMSTypes.OB:
                    case DBMSTypes.DM8:
                    case DBMSTypes.HD:
                        sql += string.Format(",@table_schema=N'{0}'", EscapeSql(db));
                        break;
                    default:
                        sql += string.Format(",@table_catalog=N'{0}'", EscapeSql(db));
                        break;
                }
                
            }
            CLDBCommon.IDBAccessor iDBAccessor = this.m_oDba;
            try
            {
                CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
                rs = iDBAccessor.ExecQuery(sql, cESParams);
                string type = "";
                while (!rs.eof)
                {
                    // Type names are upper-cased before the check, so "table" and "TABLE" both
                    // pass. Only the first letter is stored, matching the T/V codes that
                    // GetLocalTables produces.
                    type = rs.get_fieldsText("TABLE_TYPE","").ToUpper();
                    if (type == "TABLE" || type == "VIEW")
                    {
                        type = type.Substring(0, 1);
                        tables.Add(rs.get_fieldsText("TABLE_NAME",""), type, rs.get_fieldsText("TABLE_SCHEM",""), rs.get_fieldsText("TABLE_CAT",""));
                    }
                    rs.MoveNext();
                }
            }
            finally
            {
                using (rs)
                {
                }
            }
        }
        private void GetLinkTablesByDm(ref DDTables tables, string linkServer, string db, CLDBCommon.DBMSTypes dbmsType = CLDBCommon.DBMSTypes.MSSQL2005)
        {
            
            IESRecordset rs = null;

            string text = "";
            // Each remote type gets a query over its own catalog through the DM8 link. Every query
            // returns the same four columns (name, tableType, schem, cat), so one loop reads them
            // all. A remote type not listed goes to ThrowError before any query runs.
            switch (dbmsType)
            {
                case DBMSTypes.DM8:
                    text = "select name,subtype$ as tableType,'{1}' as schem,'' as cat";
                    text += " from sysobjects@{0} ";
                    text += " where subtype$ in ('UTAB','VIEW') ";
                    text += " and SCHID=(select ID from sysobjects@{0} where type$='sch' and name='{1}')";
                    text = string.Format(text, linkServer, EscapeSql(db));
                    break;
                case DBMSTypes.MSSQL2005:
                    // For a SQL Server remote, user tables and views are listed with category 0.
                    // schem is fixed to 'dbo' and cat to the db argument, so the rows carry
                    // catalog information the remote query does not supply.
                    text = "select name,xtype as tableType,'dbo' as schem,'{0}' as cat from sysobjects@\"{1}\" where xtype in ('U','V') and category=0 order by name";
                    text = string.Format(text, EscapeSql(db), EscapeQuotedName(linkServer));
                    break;
                case DBMSTypes.ORACLE:
                case DBMSTypes.OB://Oceanbase,基本与oracle兼容
                    // ALL_TABLES lists only tables, so every row here becomes T. The db argument
                    // acts as the owner filter and is left out when empty.
                    text = "select table_name name,'U' tableType,owner schem,'' cat from ALL_TABLES@\"{0}\"";
                    text = string.Format(text, EscapeQuotedName(linkServer));
                    if (!string.IsNullOrEmpty(db))
                    {
                        text += string.Format(" where owner='{0}'", EscapeSql(db));
                    }
                    text += " order by table_name";
                    break;
                case DBMSTypes.HD:
                    text = "select OBJECT_NAME name,OBJECT_TYPE as tableType,'{1}' as schem,'' as cat";
                    text += " from SYS.OBJECTS@\"{0}\"";
                    text += " where schema_name='{1}' and OBJECT_TYPE in ('TABLE','VIEW')";
                    text = string.Format(text, EscapeQuotedName(linkServer), EscapeSql(db));
                    break;
                default:
                    ThrowError("暂不支持此数据库");
                    break;
            }
            IDBAccessor iDBAccessor = this.m_oDba;
            try
            {
                CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
                rs = iDBAccessor.ExecQuery(text, cESParams);
                string tableType = "";
                while (!rs.eof)
                {
                    // The different type codes collapse to T or V. UTAB, U and TABLE become T, and
                    // anything else, such as VIEW or V, becomes V.
                    tableType = rs.get_fieldsText("tableType","").ToUpper().Trim();
                    if (tableType == "UTAB" || tableType == "U" || tableType == "TABLE")
                    {
                        tableType = "T";
                    }
                    else
                    {
                        tableType = "V";
                    }
                    tables.Add
                        (
                            rs.get_fieldsText("name", ""), tableType, rs.get_fieldsText("schem", ""), rs.get_fieldsText("cat", ""));
                    rs.MoveNext();
                }
            }
            finally
            {
                using (rs)
                {
                }
            }
        }
        /// <summary>
        /// 返回的columns是属于标准的，可以直接用来比较
        /// </summary>
        public DDColumns GetNativeTabDef(string linkServer, CLDBCommon.DBMSTypes dbmsType, string db, string table, string schem, ref string linkName, ref bool canMap)
        {
            // The reader is chosen by the remote dbmsType. A type missing from this switch leaves
            // v empty and still goes on to build linkName. An MSSQL2005 remote with an empty
            // linkServer is read locally through sp_MShelpcolumns.
            DDColumns v = new DDColumns();
            switch (dbmsType)
            {
                case DBMSTypes.MSSQL2005:
                    if (string.IsNullOrEmpty(linkServer))
                    {
                        this.GetLocalColumns(ref v, db, table);
                    }
                    else
                    {
                        this.GetSqlServerLinkColumns(ref v, linkServer, db, table, schem);
                    }
                    break;
                case DBMSTypes.ORACLE:
                case DBMSTypes.OB:
                    this.GetOracleColumns(ref v, linkServer, schem, table);
                    break;
                case DBMSTypes.ACCESS:
                    this.GetAccessColumns(ref v, linkServer, table);
                    break;
                case DBMSTypes.MYSQL:
                    this.GetMySqlColumns(ref v, linkServer, db, table);
                    break;
                case DBMSTypes.DB2:
                    this.GetDb2Columns(ref v, linkServer, table, schem);
                    break;
                case DBMSTypes.INFORMIX:
                    this.GetInformixColumns(ref v, linkServer, table, schem, db);
                    break;
                case DBMSTypes.DM8:
                    this.GetDmColumns(ref v, linkServer, schem, table);
                    break;
                case DBMSTypes.POSTSQL:
                    this.GetPostgreColumns(ref v, linkServer, db, table);
                    break;
                case DBMSTypes.SYNBASE:
                case DBMSTypes.SQLITE:
                    this.GetColumnsEx(ref v, linkServer, table, schem);
                    break;
                case DBMSTypes.HD:
                    this.GetHanaColumns(ref v, linkServer, table, schem);
                    break;
                    

            }
            //指定格式的链接信息
            if (this.DBMSType2 == DBMSTypes.MSSQL2005)
            {
                linkName = this.GetLinkNameForSqlServer(dbmsType, linkServer, table, schem, db);
            }
            else if (this.DBMSType2 == DBMSTypes.DM8)
            {
                linkName = this.GetLinkNameForDm(dbmsType, linkServer, table, schem, db);
            }
            else
            {
                ThrowError("暂不支持此数据库");
            }

            bool flag = false;
            int num = 0;
            CESType_DDColumn cESType_DDColumn = null;
            List<int> list = new List<int>();
            // Scans from the end and counts the seven EXCELSERVER columns that have their expected
            // base types: four strings and three numbers. canMap needs a count of exactly 7. The
            // indexes are collected in descending order.
            for (int i = v.Count - 1; i >= 0; i--)
            {
                cESType_DDColumn = v.Item(i);
                flag = false;
                switch (cESType_DDColumn.columnName.ToUpper())
                {
                    case "EXCELSERVERRCID":
                        flag = (cESType_DDColumn.baseType == CESEnum_BaseType.esBaseTypeString);
                        break;
                    case "EXCELSERVERRC1":
                        flag = (cESType_DDColumn.baseType == CESEnum_BaseType.esBaseTypeString);
                        break;
                    case "EXCELSERVERRTID":
                        flag = (cESType_DDColumn.baseType == CESEnum_BaseType.esBaseTypeString);
                        break;
                    case "EXCELSERVERWIID":
                        flag = (cESType_DDColumn.baseType == CESEnum_BaseType.esBaseTypeString);
                        break;
                    case "EXCELSERVERRN":
                        flag = (cESType_DDColumn.baseType == CESEnum_BaseType.esBaseTypeNum);
                        break;
                    case "EXCELSERVERCN":
                        flag = (cESType_DDColumn.baseType == CESEnum_BaseType.esBaseTypeNum);
                        break;
                    case "EXCELSERVERCHG":
                        flag = (cESType_DDColumn.baseType == CESEnum_BaseType.esBaseTypeNum);
                        break;
                }
                if (flag)
                {
                    num++;
                    list.Add(i);
                }
            }
            canMap = (num == 7);
            if (canMap)
            {
                // Because the list is descending, each RemoveAt leaves the positions still to be
                // removed unchanged. For example, matches at 5 and 2 give [5, 2]; removing 5 first
                // keeps 2 valid. When canMap is false, the columns stay in the result.
                for (int i = 0; i < list.Count; i++)
                {
                    v.RemoveAt(list[i]);
                }
            }
            return v;
        }
        private void GetLocalColumns(ref DDColumns columns, string db, string table)
        {
            CESTypeConnState cESTypeConnState = this.m_oConnState;
            cESTypeConnState.db = db;
            // Like GetLocalTables, this sets db on the m_oConnState state and opens an accessor
            // for it. The table name goes through a ? parameter rather than string formatting.
            CLDBCommon.IDBAccessor iDBAccessor = DBHelper.CreateDba(cESTypeConnState, "");
            string text = "exec sp_MShelpcolumns @tablename=?";
            CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
            DBHelper.SetCol(ref cESParams, "tablename", table, CLDBCommon.ESDataTypes.String);
            CLDBCommon.IESRecordset rs = null;
            try
            {
                rs = iDBAccessor.ExecQuery(text, cESParams);
                CESType_DDColumn cESType_DDColumn = null;
                while (!rs.eof)
                {
                    cESType_DDColumn = new CESType_DDColumn();
                    cESType_DDColumn.columnName = rs.get_fieldsText("col_name", "");
                    cESType_DDColumn.typeName = rs.get_fieldsText("col_basetypename", "");
                    cESType_DDColumn.baseType = this.GetBaseType(DBMSTypes.MSSQL2005, cESType_DDColumn.typeName);
                    // col_prec is used first, and col_len is the fallback when the precision is 0.
                    // For example, a column with col_prec 0 and col_len 40 gets Length 40.
                    cESType_DDColumn.Length = rs.get_fieldsInt("col_prec", 0);
                    if (cESType_DDColumn.Length == 0)
                    {
                        cESType_DDColumn.Length = rs.get_fieldsInt("col_len", 0);
                    }
                    cESType_DDColumn.scale = rs.get_fieldsInt("col_scale", 0);
                    cESType_DDColumn.mapType = this.GetMapType(DBMSTypes.MSSQL2005, cESType_DDColumn.typeName, cESType_DDColumn.Length, cESType_DDColumn.scale);
                    columns.Add(cESType_DDColumn);
                    rs.MoveNext();
                }
            }
            finally
            {
                using (rs)
                {
                }
            }
        }
        private void GetSqlServerLinkColumns(ref DDColumns columns, string linkServer, string db, string table, string schem)
        {
            IDBAccessor iDBAccessor = m_oDba;  
            string text = "";
            CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();


            // With a SQL Server host, sp_columns_ex receives four ? markers. The SetCol calls
            // follow the same order: server, catalog, table, schema. A DM8 host instead queries
            // INFORMATION_SCHEMA.columns over the link by table name only, with no parameters.
            if(DBMSType2 == DBMSTypes.MSSQL2005)
            {
                text = "exec sp_columns_ex @table_server=?";
                text += ",@table_catalog=?";
                text += ",@table_name=?";
                text += ",@table_schema=?";
                DBHelper.SetCol(ref cESParams, "table_server", linkServer, CLDBCommon.ESDataTypes.String);
                DBHelper.SetCol(ref cESParams, "table_catalog", db, CLDBCommon.ESDataTypes.String);
                DBHelper.SetCol(ref cESParams, "table_name", table, CLDBCommon.ESDataTypes.String);
                DBHelper.SetCol(ref cESParams, "table_schema", schem, CLDBCommon.ESDataTypes.String);
            }
            else if (DBMSType2 == DBMSTypes.DM8)
            {
                text = string.Format("select COLUMN_NAME,DATA_TYPE as type_name,character_maximum_length,numeric_precision,numeric_scale as decimal_digits, IS_NULLABLE as NULLANLE", new object[0]);
                text += string.Format(" from INFORMATION_SCHEMA.columns@\"{0}\" where table_name='{1}'", EscapeQuotedName(linkServer), EscapeSql(table));
            }
            else
            {
                ThrowError("暂不支持此数据库");
            }
            CLDBCommon.IESRecordset rs = null;
            try
            {
                rs = iDBAccessor.ExecQuery(text, cESParams);
                CESType_DDColumn cESType_DDColumn = null;
                while (!rs.eof)
                {
                    cESType_DDColumn = new CESType_DDColumn();
                    cESType_DDColumn.columnName = rs.get_fieldsText("COLUMN_NAME", "");
                    // DATA_TYPE is read as a number only for the sp_columns_ex result. The DM8
                    // query renames DATA_TYPE to type_name, so typeNumber is 0 there.
                    if (DBMSType2 == DBMSTypes.MSSQL2005)
                    {
                        cESType_DDColumn.typeNumber = rs.get_fieldsInt("DATA_TYPE", 0);
                    }
                    else
                    {
                        cESType_DDColumn.typeNumber = 0;
                    }
                    cESType_DDColumn.typeName = rs.get_fieldsText("TYPE_NAME", "");
                    cESType_DDColumn.baseType = this.GetBaseType(DBMSTypes.MSSQL2005, cESType_DDColumn.typeName);
                    // The DM8 result has no COLUMN_SIZE. Character columns take
                    // character_maximum_length, and when that is null the numeric precision is
                    // used. For example, an integer column with a null character length takes its
                    // numeric_precision.
                    if (DBMSType2 == DBMSTypes.MSSQL2005)
                    {
                        cESType_DDColumn.Length = rs.get_fieldsInt("COLUMN_SIZE", 0);
                    }
                    else if (rs.get_fieldIsNull("character_maximum_length"))
                    {
                        cESType_DDColumn.Length = rs.get_fieldsInt("numeric_precision", 0);
                    }
                    else
                    {
                        cESType_DDColumn.Length = rs.get_fieldsInt("character_maximum_length", 0);
                    }
                    cESType_DDColumn.scale = rs.get_fieldsInt("DECIMAL_DIGITS", 0);
                    cESType_DDColumn.mapType = this.GetMapType(DBMSTypes.MSSQL2005, cESType_DDColumn.typeName, cESType_DDColumn.Length, cESType_DDColumn.scale);
                    columns.Add(cESType_DDColumn);
                    rs.MoveNext();
                }
            }
            finally
            {
                using (rs)
                {
                }
            }
        }
        private void GetColumnsEx(ref DDColumns columns, string linkServer, string table, string schem)
        {
            // Handles SYNBASE and SQLITE remotes through sp_columns_ex with no catalog argument.
            // The base type uses the MSSQL2005 rules, and the mapping uses SYNBASE, which
            // GetMapType sends to MapSqlServerType.
            IDBAccessor iDBAccessor = m_oDba;
            string text = "exec sp_columns_ex @table_server=?";
            text += ",@table_name=?";
            text += ",@table_schema=?";
            CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
            DBHelper.SetCol(ref cESParams, "table_server", linkServer, CLDBCommon.ESDataTypes.String);
            DBHelper.SetCol(ref cESParams, "table_name", table, CLDBCommon.ESDataTypes.String);
            DBHelper.SetCol(ref cESParams, "table_schema", schem, CLDBCommon.ESDataTypes.String);
            CLDBCommon.IESRecordset rs = null;
            try
            {
                rs = iDBAccessor.ExecQuery(text, cESParams);
                CESType_DDColumn cESType_DDColumn = null;
                while (!rs.eof)
                {
                    cESType_DDColumn = new CESType_DDColumn();
                    cESType_DDColumn.columnName = rs.get_fieldsText("COLUMN_NAME", "");
                    cESType_DDColumn.typeNumber = rs.get_fieldsInt("DATA_TYPE", 0);
                    cESType_DDColumn.typeName = rs.get_fieldsText("TYPE_NAME", "");
                    cESType_DDColumn.baseType = this.GetBaseType(DBMSTypes.MSSQL2005, cESType_DDColumn.typeName);
                    cESType_DDColumn.Length = rs.get_fieldsInt("COLUMN_SIZE", 0);
                    cESType_DDColumn.scale = rs.get_fieldsInt("DECIMAL_DIGITS", 0);
                    cESType_DDColumn.mapType = this.GetMapType(DBMSTypes.SYNBASE, cESType_DDColumn.typeName, cESType_DDColumn.Length, cESType_DDColumn.scale);
                    columns.Add(cESType_DDColumn);
                    rs.MoveNext();
                }
            }
            finally
            {
                using (rs)
                {
                }
            }
        }
        private void GetOracleColumns(ref DDColumns columns, string linkServer, string schem, string table)
        {
            IDBAccessor iDBAccessor = m_oDba;
            string text = "";
            //for oracle大小写敏感
            if(DBMSType2 == DBMSTypes.MSSQL2005)
            {
                // With a SQL Server host, the names sit inside a literal that is itself inside the
                // OPENQUERY string, hence the double EscapeSql. Without schem, every owner's table
                // of that name is returned.
                if (string.IsNullOrEmpty(schem))
                {

                    text = "select * from OPENQUERY([{0}], 'select COLUMN_NAME, DATA_TYPE, DATA_LENGTH, DATA_PRECISION, DATA_SCALE, NULLABLE from all_tab_columns where table_name = ''{1}''')";
                    text = string.Format(text, EscapeBracketName(linkServer), EscapeSql(EscapeSql(table)));
                }
                else
                {
                    text = "select * from OPENQUERY([{0}], 'select COLUMN_NAME, DATA_TYPE, DATA_LENGTH, DATA_PRECISION, DATA_SCALE, NULLABLE from all_tab_columns where table_name = ''{1}'' and owner= ''{2}''')";
                    text = string.Format(text, EscapeBracketName(linkServer), EscapeSql(EscapeSql(table)), EscapeSql(EscapeSql(schem)));
                }
            }
            else if (DBMSType2 == DBMSTypes.DM8)
            {
                // With a DM8 host, the query goes through the ES_V_TRANS_ALL_TAB_COLUMNS view over
                // the link, so one EscapeSql is enough. The owner filter is added only when schem
                // is given.
                text = string.Format("SELECT TABLE_NAME,OWNER,COLUMN_NAME,DATA_TYPE,DATA_LENGTH,DATA_PRECISION,DATA_SCALE,NULLABLE  FROM ES_V_TRANS_ALL_TAB_COLUMNS@\"{0}\" WHERE TABLE_NAME='{1}'", EscapeQuotedName(linkServer), EscapeSql(table));
                if (!string.IsNullOrEmpty(schem))
                {
                    text += string.Format(" and OWNER='{0}'", EscapeSql(schem));
                }
            }
            else
            {
                ThrowError("暂不支持此数据库");
            }
            CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
            CLDBCommon.IESRecordset rs = null;
            try
            {
                
                rs = iDBAccessor.ExecQuery(text, cESParams);
                CESType_DDColumn cESType_DDColumn = null;
                while (!rs.eof)
                {
                    cESType_DDColumn = new CESType_DDColumn();
                    cESType_DDColumn.columnName = rs.get_fieldsText("COLUMN_NAME", "");

                    cESType_DDColumn.typeName = rs.get_fieldsText("DATA_TYPE", "");
                    cESType_DDColumn.baseType = this.GetBaseType(DBMSTypes.ORACLE, cESType_DDColumn.typeName);
                    // DATA_PRECISION wins when present and DATA_LENGTH is the fallback. Each value
                    // is read according to the field type the recordset reports: Integer, Float,
                    // or else text parsed with int.Parse. For example, VARCHAR2(30) with a null
                    // precision gets Length 30, and NUMBER(10,2) gets 10.
                    if (rs.get_fields("DATA_PRECISION",Missing.Value) == null)
                    {
                        if (rs.get_fieldType("DATA_LENGTH") == CLDBCommon.ESDataTypes.Integer)
                        {
                            cESType_DDColumn.Length = rs.get_fieldsInt("DATA_LENGTH", 0);
                        }
                        else if (rs.get_fieldType("DATA_LENGTH") == CLDBCommon.ESDataTypes.Float)
                        {
                            cESType_DDColumn.Length = (int)rs.get_fieldsDouble("DATA_LENGTH", 0);
                        }
                        else
                        {
                            // Text that is not an integer makes int.Parse throw FormatException.
                            // There is no catch here or in GetNativeTabDef, so the exception
                            // reaches GetNativeTabDef's caller.
                            cESType_DDColumn.Length = int.Parse(  rs.get_fieldsText("DATA_LENGTH", "0"));
                        }
                    }
                    else
                    {
                        if (rs.get_fieldType("DATA_PRECISION") == CLDBCommon.ESDataTypes.Integer)
                        {
                            cESType_DDColumn.Length = rs.get_fieldsInt("DATA_PRECISION", 0);
                        }
                        else if (rs.get_fieldType("DATA_PRECISION") == CLDBCommon.ESDataTypes.Float)
                        {
                            cESType_DDColumn.Length = (int)rs.get_fieldsDouble("DATA_PRECISION", 0);
                        }
                        else
                        {
                            cESType_DDColumn.Length = int.Parse(rs.get_fieldsText("DATA_PRECISION", "0"));
                        }
                    }
                    

                    if (rs.get_fieldType("DATA_SCALE") == CLDBCommon.ESDataTypes.Integer)
                    {
                        cESType_DDColumn.scale = rs.get_fieldsInt("DATA_SCALE", 0);
                    }
                    else if (rs.get_fieldType("DATA_SCALE") == CLDBCommon.ESDataTypes.Float)
                    {
                        cESType_DDColumn.scale = (int)rs.get_fieldsDouble("DATA_SCALE", 0);
                    }
                    else
                    {
                       cESType_DDColumn.scale = int.Parse( rs.get_fieldsText("DATA_SCALE", "0"));
                    }
                    // Only "Y" counts as nullable. The mapping then goes through OB, which
                    // GetMapType sends to the same MapOracleType as ORACLE.
                    cESType_DDColumn.nullable = (rs.get_fieldsText("NULLABLE", "") == "Y");
                    cESType_DDColumn.mapType = this.GetMapType(DBMSTypes.OB, cESType_DDColumn.typeName, cESType_DDColumn.Length, cESType_DDColumn.scale);
                    columns.Add(cESType_DDColumn);
                    rs.MoveNext();
                }
            }
            finally
            {
                using (rs)
                {
                }
            }
        }
        private void GetAccessColumns(ref DDColumns columns, string linkServer, string table)
        {
            IDBAccessor iDBAccessor = m_oDba;
            // An Access remote gets sp_columns_ex with only the server and table. SYNBASE is
            // passed to GetBaseType, so any LONG type counts as numeric, and the mapping uses
            // MapAccessType.
            string text = "exec sp_columns_ex @table_server=?";
            text += ",@table_name=?";
            CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
            DBHelper.SetCol(ref cESParams, "table_server", linkServer, CLDBCommon.ESDataTypes.String);
            DBHelper.SetCol(ref cESParams, "table_name", table, CLDBCommon.ESDataTypes.String);
            CLDBCommon.IESRecordset rs = null;
            try
            {
                rs = iDBAccessor.ExecQuery(text, cESParams);
                CESType_DDColumn cESType_DDColumn = null;
                while (!rs.eof)
                {
                    cESType_DDColumn = new CESType_DDColumn();
                    cESType_DDColumn.columnName = rs.get_fieldsText("COLUMN_NAME", "");
                    cESType_DDColumn.typeNumber = rs.get_fieldsInt("DATA_TYPE", 0);
                    cESType_DDColumn.typeName = rs.get_fieldsText("TYPE_NAME", "");
                    cESType_DDColumn.baseType = this.GetBaseType(DBMSTypes.SYNBASE, cESType_DDColumn.typeName);
                    cESType_DDColumn.Length = rs.get_fieldsInt("COLUMN_SIZE", 0);
                    cESType_DDColumn.scale = rs.get_fieldsInt("DECIMAL_DIGITS", 0);
                    cESType_DDColumn.mapType = this.GetMapType(DBMSTypes.ACCESS, cESType_DDColumn.typeName, cESType_DDColumn.Length, cESType_DDColumn.scale);
                    columns.Add(cESType_DDColumn);
                    rs.MoveNext();
                }
            }
            finally
            {
                using (rs)
                {
                }
            }
        }
        private void GetMySqlColumns(ref DDColumns columns, string linkServer, string db, string table)
        {
            IDBAccessor iDBAccessor = m_oDba;
            IESRecordset rs = null;
            try
            {
                string sqlStr = "";
                CLDBCommon.cESParams eSParams = new CLDBCommon.cESParams();

                bool isLowerVersion = false;
                
                // The server version is queried first through OPENQUERY. If no row comes back,
                // isLowerVersion stays false and the information_schema query is used.
                sqlStr = " select Value";
                sqlStr += " FROM OPENQUERY([<linkServer>],  'show variables like ''version''')";
                sqlStr = sqlStr.Replace("<linkServer>", EscapeBracketName(linkServer));

                rs = iDBAccessor.ExecQuery(sqlStr, eSParams);
                string version = "";
                if (!rs.eof)
                {
                    version = rs.get_fieldsText("Value", "");
                    isLowerVersion = IsLowerVersion(version);
                }

                // Older servers are read with show columns, which returns only the name and type.
                // Newer ones are read from information_schema.COLUMNS, where TABLE_SCHEMA is
                // matched to db and the nested literal needs the double EscapeSql.
                if (isLowerVersion)
                {
                    sqlStr = " select Field as COLUMN_NAME,Type as type_name  ,1 as nullable";
                    sqlStr += " FROM OPENQUERY([<linkServer>],  'show columns from <db>.<table>')";
                    sqlStr = sqlStr.Replace("<linkServer>", EscapeBracketName(linkServer));
                    sqlStr = sqlStr.Replace("<db>", EscapeSql(db));
                    sqlStr = sqlStr.Replace("<table>", EscapeSql(table));
                }
                else
                {
                    sqlStr = " SELECT COLUMN_NAME,DATA_TYPE as type_name,isnull(CHARACTER_MAXIMUM_LENGTH,0) as COLUMN_SIZE, ";
                    sqlStr += "     NUMERIC_PRECISION as numeric_size ,NUMERIC_SCALE as decimal_digits,IS_NULLABLE as nullable ";
                    sqlStr += " FROM OPENQUERY([<linkServer>], ";
                    sqlStr += "    'select COLUMN_NAME,DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, ";
                    sqlStr += "         NUMERIC_PRECISION, NUMERIC_SCALE,IS_NULLABLE";
                    sqlStr += "     from information_schema.COLUMNS";
                    sqlStr += "     where information_schema.COLUMNS.TABLE_SCHEMA=''<db>'' ";
                    sqlStr += "         and information_schema.COLUMNS.TABLE_NAME=''<table>''' )";
                    sqlStr = sqlStr.Replace("<linkServer>", EscapeBracketName(linkServer));
                    sqlStr = sqlStr.Replace("<db>", EscapeSql(EscapeSql(db)));
                    sqlStr = sqlStr.Replace("<table>", EscapeSql(EscapeSql(table)));

                }
             
                rs = iDBAccessor.ExecQuery(sqlStr, eSParams);
                CESType_DDColumn cESType_DDColumn = null;
                double len = 0;
                while (!rs.eof)
                {
                    cESType_DDColumn = new CESType_DDColumn();
                    cESType_DDColumn.columnName = rs.get_fieldsText("COLUMN_NAME", "");
                    cESType_DDColumn.typeName = rs.get_fieldsText("TYPE_NAME", "");
                    cESType_DDColumn.baseType = this.GetBaseType(DBMSTypes.MYSQL, cESType_DDColumn.typeName);
                    if (isLowerVersion)
                    {
                        cESType_DDColumn.Length = 0;
                    }
                    else
                    {
                        // longtext and longblob keep the default Length. Other sizes above
                        // int.MaxValue become 0 rather than overflowing Convert.ToInt32. For
                        // example, 4294967295 gives 0.
                        if (cESType_DDColumn.typeName.ToLower() != "longtext" &&  cESType_DDColumn.typeName.ToLower() != "longblob")
                        {
                            len = rs.get_fieldsDouble("COLUMN_SIZE", 0);
                            cESType_DDColumn.Length = len > 2147483647 ? 0 : Convert.ToInt32(len);
                        }
                        cESType_DDColumn.scale = Convert.ToInt32(rs.get_fieldsDouble("DECIMAL_DIGITS", 0));
                    }
                    // MapMySqlType is called directly with the detected version flag. For older
                    // servers, the raw type string from show columns is therefore kept as the map
                    // type.
                    cESType_DDColumn.mapType = this.MapMySqlType(isLowerVersion, cESType_DDColumn.typeName, cESType_DDColumn.Length, cESType_DDColumn.scale);
                    columns.Add(cESType_DDColumn);
                    rs.MoveNext();
                }
            }
            finally
            {
                using (rs)
                {
                }
            }
        }
        private bool IsLowerVersion(string version)
        {
            int mainVersion = 0;
            int minorVersion = 0;
            int patchVersion = 0;
            // Anything from the first '-' on is dropped before the split. For example, 5.7.33-log
            // becomes 5.7.33.
            int indexOfLineSeparator = version.IndexOf('-');
            if (indexOfLineSeparator >= 0) //Oceanbase的处理
            {
                version = version.Substring(0, indexOfLineSeparator);
            }
            string[] strs = version.Split('.');
            // A first segment that is not an integer makes int.Parse throw before TryParse runs.
            // Minor and patch default to 0 when missing or not numeric.
            mainVersion = int.Parse(strs[0]);
            int.TryParse(strs[0], out mainVersion);
            if (strs.Length >= 2)
            {
                int.TryParse(strs[1], out minorVersion);
            }
            if (strs.Length >= 3)
            {
                int.TryParse(strs[2], out patchVersion);
            }

            // The version counts as lower when the major number is below 5, or the version is
            // 5.0.x with x below 2. Examples: 4.1.22 → true, 5.0.1 → true, 5.0.2 → false, 5.7.33 →
            // false.
            return mainVersion < 5 || (mainVersion == 5 && minorVersion == 0 && patchVersion < 2);
        }
        private void GetDb2Columns(ref DDColumns columns, string linkServer, string table, string schem)
        {
            IDBAccessor iDBAccessor = m_oDba;
            IESRecordset rs = null;
            try
            {
                string text = "";
                // DBHelper.GetTableName turns SYSIBM.SYSCOLUMNS into a name reachable through the
                // link for the host type. TBNAME and TBCREATOR are bound as ? parameters in the
                // order of the SetCol calls, and rows come back in colno order.
                string linkTableNameString =DBHelper.GetTableName ("SYSIBM.SYSCOLUMNS", linkServer, m_oConnState.dbmsType);
                text += "select name as COLUMN_NAME, ";
                text += "typename as [type_name],";
                text += "length as COLUMN_SIZE";
                text += ",length as numeric_size";
                text += ",scale as decimal_digits";
                text += ",1 as nullable";
                text = text + " from " + linkTableNameString + " where TBNAME=? and TBCREATOR=?";
                text += " order by colno ";
                CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
                DBHelper.SetCol(ref cESParams, "table_name", table, CLDBCommon.ESDataTypes.String);
                DBHelper.SetCol(ref cESParams, "tabcretor", schem, CLDBCommon.ESDataTypes.String);
                rs = iDBAccessor.ExecQuery(text, cESParams);
                CESType_DDColumn cESType_DDColumn = null;
                while (!rs.eof)
                {
                    cESType_DDColumn = new CESType_DDColumn();
                    cESType_DDColumn.columnName = rs.get_fieldsText("COLUMN_NAME", "");
                    cESType_DDColumn.typeName = rs.get_fieldsText("TYPE_NAME", "");
                    cESType_DDColumn.baseType = this.GetBaseType(DBMSTypes.DB2, cESType_DDColumn.typeName);
                    cESType_DDColumn.Length = rs.get_fieldsInt("COLUMN_SIZE", 0);
                    cESType_DDColumn.scale = rs.get_fieldsInt("DECIMAL_DIGITS", 0);
                    cESType_DDColumn.mapType = this.GetMapType(DBMSTypes.DB2, cESType_DDColumn.typeName, cESType_DDColumn.Length, cESType_DDColumn.scale);
                    columns.Add(cESType_DDColumn);
                    rs.MoveNext();
                }
            }
            finally
            {
                using (rs)
                {
                }
            }
        }
        private void GetInformixColumns(ref DDColumns columns, string linkServer, string table, string schem, string db)
        {
            IDBAccessor iDBAccessor = m_oDba;
            IESRecordset rs = null;
            try
            {
                string text = "";
                // Uses the same SYSIBM.SYSCOLUMNS name through DBHelper.GetTableName. It selects
                // ODBC-style column names (COLUMN_NAME, type_name, table_schem), with table and
                // schema bound as ? parameters.
                string linkTableNameString =DBHelper.GetTableName ("SYSIBM.SYSCOLUMNS", linkServer, m_oConnState.dbmsType);
                text += "select COLUMN_NAME, ";
                text += "[type_name],";
                text += "COLUMN_SIZE";
                text += ",COLUMN_SIZE as numeric_size";
                text += ",decimal_digits";
                text += ",nullable";
                text = text + " from " + linkTableNameString + " where table_name=? and table_schem=?";
                CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
                DBHelper.SetCol(ref cESParams, "table_name", table, CLDBCommon.ESDataTypes.String);
                DBHelper.SetCol(ref cESParams, "table_schem", schem, CLDBCommon.ESDataTypes.String);
                rs = iDBAccessor.ExecQuery(text, cESParams);
                CESType_DDColumn cESType_DDColumn = null;
                while (!rs.eof)
                {
                    cESType_DDColumn = new CESType_DDColumn();
                    cESType_DDColumn.columnName = rs.get_fieldsText("COLUMN_NAME", "");
                    cESType_DDColumn.typeName = rs.get_fieldsText("TYPE_NAME", "");
                    cESType_DDColumn.baseType = this.GetBaseType(DBMSTypes.INFORMIX, cESType_DDColumn.typeName);
                    cESType_DDColumn.Length = rs.get_fieldsInt("COLUMN_SIZE", 0);
                    cESType_DDColumn.scale = rs.get_fieldsInt("DECIMAL_DIGITS", 0);
                    cESType_DDColumn.mapType = this.GetMapType(DBMSTypes.INFORMIX, cESType_DDColumn.typeName, cESType_DDColumn.Length, cESType_DDColumn.scale);
                    columns.Add(cESType_DDColumn);
                    rs.MoveNext();
                }
            }
            finally
            {
                using (rs)
                {
                }
            }
        }
        private void GetDmColumns(ref DDColumns columns, string linkServer, string schem, string table)
        {
            IDBAccessor iDBAccessor = this.m_oDba;
            IESRecordset rs = null;
            try
            {
                string text = "";
                // With a SQL Server host, the DM catalog is reached through OPENQUERY, so table
                // and schem are escaped twice. With a DM8 host, SYS.ALL_TAB_COLUMNS is read over
                // the link directly with single escaping. Any other host goes to ThrowError.
                if (DBMSType2 == DBMSTypes.MSSQL2005)
                {
                    text = "SELECT COLUMN_NAME,DATA_TYPE as type_name,isnull(DATA_LENGTH,0) as COLUMN_SIZE, ";
                    text += "     DATA_PRECISION as numeric_size ,DATA_SCALE as decimal_digits,NULLABLE  ";
                    text += " FROM OPENQUERY([<linkServer>], ";
                    text += "    'select  COLUMN_NAME,DATA_TYPE, DATA_LENGTH, DATA_PRECISION, DATA_SCALE,NULLABLE ";
                    text += "     from SYS.ALL_TAB_COLUMNS ";
                    text += "     where table_name = ''<table>'' and OWNER = ''<schem>''')";
                    text = text.Replace("<linkServer>", EscapeBracketName(linkServer));
                    text = text.Replace("<table>", EscapeSql(EscapeSql(table)));
                    text = text.Replace("<schem>", EscapeSql(EscapeSql(schem)));
                }
                else if (DBMSType2 == DBMSTypes.DM8)
                {
                    text = "select  COLUMN_NAME,DATA_TYPE as type_name, isnull(DATA_LENGTH,0) as COLUMN_SIZE, DATA_PRECISION as numeric_size, DATA_SCALE as decimal_digits,NULLABLE";
                    text += " from SYS.ALL_TAB_COLUMNS@{0}";
                    text += " where table_name = '{1}' and OWNER = '{2}'";
                    text = string.Format(text, linkServer, EscapeSql(table), EscapeSql(schem));
                }
                else
                {
                    ThrowError("暂不支持此数据库");
                }
                CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
                rs = iDBAccessor.ExecQuery(text, cESParams);
                CESType_DDColumn cESType_DDColumn = null;
                while (!rs.eof)
                {
                    cESType_DDColumn = new CESType_DDColumn();
                    cESType_DDColumn.columnName = rs.get_fieldsText("COLUMN_NAME", "");
                    cESType_DDColumn.typeName = rs.get_fieldsText("TYPE_NAME", "");
                    cESType_DDColumn.baseType = this.GetBaseType(DBMSTypes.DM8, cESType_DDColumn.typeName);
                    // longtext keeps the default Length. Every other type takes COLUMN_SIZE, which
                    // the query defaults to 0 when DATA_LENGTH is null.
                    if (cESType_DDColumn.typeName.ToLower() != "longtext")
                    {
                        cESType_DDColumn.Length = rs.get_fieldsInt("COLUMN_SIZE", 0);
                    }
                    cESType_DDColumn.scale = rs.get_fieldsInt("DECIMAL_DIGITS", 0);
                    cESType_DDColumn.mapType = this.GetMapType(DBMSTypes.DM8, cESType_DDColumn.typeName, cESType_DDColumn.Length, cESType_DDColumn.scale);
                    columns.Add(cESType_DDColumn);
                    rs.MoveNext();
                }
            }
            finally
            {
                using (rs)
                {
                }
            }
        }
        private void GetPostgreColumns(ref DDColumns columns, string linkServer, string db, string table)
        {
            IDBAccessor iDBAccessor = this.m_oDba;
            IESRecordset rs = null;
            try
            {
                string text = "";
                // The remote information_schema.COLUMNS is read through OPENQUERY, with
                // TABLE_CATALOG matched to db. The type comes from DATA_TYPE and the scale from
                // NUMERIC_SCALE, because this query does not alias them to TYPE_NAME and
                // DECIMAL_DIGITS.
                text = "SELECT COLUMN_NAME,DATA_TYPE ,isnull(CHARACTER_MAXIMUM_LENGTH,0) as COLUMN_SIZE, ";
                text += "     NUMERIC_PRECISION as NUMERIC_SIZE ,NUMERIC_SCALE ,IS_NULLABLE  ";
                text += " FROM OPENQUERY([<linkServer>], ";
                text += "   'select COLUMN_NAME,DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, ";
                text += "         NUMERIC_PRECISION, NUMERIC_SCALE,IS_NULLABLE";
                text += "     from information_schema.COLUMNS";
                text += "     where information_schema.COLUMNS.TABLE_CATALOG=''<db>'' ";
                text += "         and information_schema.COLUMNS.TABLE_NAME=''<table>''' )";
                text = text.Replace("<linkServer>", EscapeBracketName(linkServer));
                text = text.Replace("<db>", EscapeSql(EscapeSql(db)));
                text = text.Replace("<table>", EscapeSql(EscapeSql(table)));
                CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
                rs = iDBAccessor.ExecQuery(text, cESParams);
                CESType_DDColumn cESType_DDColumn = null;
                while (!rs.eof)
                {
                    cESType_DDColumn = new CESType_DDColumn();
                    cESType_DDColumn.columnName = rs.get_fieldsText("COLUMN_NAME", "");
                    cESType_DDColumn.typeName = rs.get_fieldsText("DATA_TYPE", "");
                    cESType_DDColumn.baseType = this.GetBaseType(DBMSTypes.POSTSQL, cESType_DDColumn.typeName);
                    if (cESType_DDColumn.typeName.ToLower() != "longtext")
                    {
                        cESType_DDColumn.Length = rs.get_fieldsInt("COLUMN_SIZE", 0);
                    }
                    cESType_DDColumn.scale = rs.get_fieldsInt("NUMERIC_SCALE", 0);
                    cESType_DDColumn.mapType = this.GetMapType(DBMSTypes.POSTSQL, cESType_DDColumn.typeName, cESType_DDColumn.Length, cESType_DDColumn.scale);
                    columns.Add(cESType_DDColumn);
                    rs.MoveNext();
                }
            }
            finally
            {
                using (rs)
                {
                }
            }
        }
        private CESEnum_BaseType GetBaseType(CLDBCommon.DBMSTypes dbmsType, string typeName)
        {
            // Substring tests on the upper-cased name run in order, and the first hit wins. For
            // example, DATETIME hits DATE → date; SMALLINT hits INT → number; TIMESTAMP hits TIME
            // → date; VARCHAR2 hits CHAR → string. A name that matches nothing, such as
            // UNIQUEIDENTIFIER, falls to string.
            CESEnum_BaseType cESEnum_BaseType = CESEnum_BaseType.esBaseTypeString;
            string text = typeName.ToUpper();
            if (text.IndexOf("CHAR") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeString;//只考虑内部数据类型，在公式中对待之
            } else if (text.IndexOf("TEXT") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeString;//只考虑内部数据类型，在公式中对待之
            }
            else if (text.IndexOf("BINARY") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeString;
            }
            else if (text.IndexOf("DATE") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeDate;
            }
            else if (text.IndexOf("TIME") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeDate;
            }
            else if (text.IndexOf("INT") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
            }
            else if (text.IndexOf("NUMERIC") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
            }
            else if (text.IndexOf("MONEY") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
            }
            else if (text.IndexOf("NUMBER") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
            }
            else if (text.IndexOf("FLOAT") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
            }
            else if (text.IndexOf("REAL") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
            }
            else if (text.IndexOf("BIT") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
            }
            else if (text.IndexOf("DECIMAL") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
            }
            else if (text.IndexOf("LONG") >= 0)
            {
                // LONG is the only name whose result depends on dbmsType. It counts as a string
                // when DBHelper.IsOracle accepts the type and as a number otherwise, and LONG RAW
                // takes the same branch.
                if (DBHelper.IsOracle(dbmsType)) 
                {
                    cESEnum_BaseType = CESEnum_BaseType.esBaseTypeString;
                }
                else
                {
                    cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
                }
            }
            else if (text.IndexOf("SHORT") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
            }
            else if (text.IndexOf("SINGLE") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
            }
            else if (text.IndexOf("DOUBLE") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
            }
            else if (text.IndexOf("BYTE") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
            }
            else if (text.IndexOf("GUID") >= 0)
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeNum;
            }
            else
            {
                cESEnum_BaseType = CESEnum_BaseType.esBaseTypeString;
            }

            return cESEnum_BaseType;
        }
        private string GetMapType(CLDBCommon.DBMSTypes dbmsType, string typeName, int length, int scale)
        {
            string text = "";
            // Chooses the type mapper for the given dbmsType. A type not listed returns "". The
            // MYSQL case passes true as the version flag, so through this path MapMySqlType
            // returns the type name unchanged.
            switch(dbmsType)
            {
                case DBMSTypes.MSSQL2005:
                case DBMSTypes.SYNBASE:
                    text = this.MapSqlServerType(typeName, length, scale);
                    break;
                case DBMSTypes.ORACLE:
                case DBMSTypes.OB://Oceanbase,与oracle基本兼容
                    text = this.MapOracleType(typeName, length, scale);
                    break;
                case DBMSTypes.MYSQLLOWVERSION:
                case DBMSTypes.DB2:
                case DBMSTypes.INFORMIX:
                case DBMSTypes.DM8:
                case DBMSTypes.POSTSQL:
                    text = this.MapGenericType(typeName, length, scale);
                    break;
                case DBMSTypes.ACCESS:
                    text = this.MapAccessType(typeName, length, scale);
                    break;
                case DBMSTypes.MYSQL:
                    text = this.MapMySqlType(true, typeName, length, scale);
                    break;
                case DBMSTypes.HD:
                    text = this.MapHanaType(typeName, length, scale);
                    break;
            }
            return text;
        }
        private string MapOracleType(string typeName, int length, int scale)
        {
            string text = "";
            // The names are compared exactly and in upper case. NVARCHAR2 halves the length, so
            // 100 becomes nvarchar(50). NUMBER with scale 0 gives numeric(10) for length 10, and
            // with scale 2 gives numeric(10,2). Any name not listed, such as FLOAT or CLOB, maps
            // to "".
            if (typeName == "CHAR")
            {
                text = string.Format("char({0})", length);
            }
            else if (typeName == "VARCHAR")
            {
                text = string.Format("varchar({0})", length);
            }
            else if (typeName == "VARCHAR2")
            {
                text = string.Format("varchar({0})", length);
            }
            else if (typeName == "NCHAR")
            {
                text = string.Format("char({0})", length);
            }
            else if (typeName == "NVARCHAR2")
            {
                text = string.Format("nvarchar({0})", length / 2);
            }
            else if (typeName == "DATE")
            {
                text = "datetime";
            }
            else if (typeName == "NUMBER")
            {
                if (scale == 0)
                {
                    text = string.Format("numeric({0})", length);
                }
                else
                {
                    text = string.Format("numeric({0},{1})", length, scale);
                }
            }
            else if (typeName == "LONG")
            {
                text = "text";
            }
            else if (typeName == "RAW")
            {
                text = "image";
            }
            else if (typeName == "LONG RAW")
            {
                text = "image";
            }
            else if (typeName == "ROWID")
            {
                text = "nvarchar(18)";
            }
            else if (typeName.IndexOf("TIMESTAMP") >= 0)
            {
                text = "TIMESTAMP";
            }
            return text;
        }
        private string MapSqlServerType(string typeName, int length, int scale)
        {
            string text = "";
            // A match in MapCommonType is returned first. Otherwise, char types keep their own
            // name plus the length (varchar with 40 gives varchar(40)), and NUMERIC or DECIMAL is
            // clamped to 50 when the length is negative or above 50 (numeric with 60 and scale 2
            // gives numeric(50,2)).
            text = this.MapCommonType(typeName);
            if (!string.IsNullOrEmpty(text))
            {
                return text;
            }
            if (typeName.ToUpper().IndexOf("CHAR") >= 0)
            {
                text = string.Format("{0}({1})", typeName, length);
            }
            else if (typeName.ToUpper() == "NUMERIC" || typeName.ToUpper() == "DECIMAL")
            {
                if (length < 0 || length > 50)
                {
                    length = 50;
                }
                if (scale == 0)
                {
                    text = string.Format("{0}({1})", typeName, length);
                }
                else
                {
                    text = string.Format("{0}({1},{2})", typeName, length, scale);
                }
            }
            else
            {
                text = typeName;
            }
            return text;
        }
        private string MapCommonType(string typeName)
        {
            string text = "";
            // The case labels match exact upper-case names. The default catches any name
            // containing DATE. An empty result tells the calling mapper to go on to its own rules.
            switch (typeName)
            {
                case "SHORT":
                case "INTEGER":
                case "LONG":
                    text = "int";
                    break;
                case "DATE":
                case "TIME":
                    text = "datetime";
                    break;
                case "SINGLE":
                case "DOUBLE":
                case "SMALLFLOAT":
                    text = "float";
                    break;
                default:
                    if (typeName.IndexOf("DATE") >= 0)
                    {
                        text = "datetime";
                    }
                    break;
            }
            return text;
        }
        private string MapGenericType(string typeName, int length, int scale)
        {
            string text = "";
            text = this.MapCommonType(typeName);
            if (!string.IsNullOrEmpty(text))
            {
                return text;
            }
            // The CHAR test here is case-sensitive. A length above 8000 becomes text, so VARCHAR
            // with 10000 gives text and VARCHAR with 255 gives VARCHAR(255). MONEY is renamed to
            // NUMERIC before the same clamp to 50 that MapSqlServerType applies.
            if (typeName.IndexOf("CHAR") >= 0)
            {
                if (length > 8000)
                {
                    text = "text";
                }
                else
                {
                    text = string.Format("{0}({1})", typeName, length);
                }
            }
            else if (typeName == "NUMERIC" || typeName == "DECIMAL" || typeName == "MONEY")
            {
                if (typeName == "MONEY")
                {
                    typeName = "NUMERIC";
                }
                if (length < 0 || length > 50)
                {
                    length = 50;
                }
                if (scale == 0)
                {
                    text = string.Format("{0}({1})", typeName, length);
                }
                else
                {
                    text = string.Format("{0}({1},{2})", typeName, length, scale);
                }
            }
            else if (typeName.IndexOf("timestamp") >= 0)
            {
                text = "TIMESTAMP";
            }
            else
            {
                text = typeName;
            }
            return text;
        }
        private string MapAccessType(string typeName, int length, int scale)
        {
            string text = "";
            text = this.MapCommonType(typeName);
            if (!string.IsNullOrEmpty(text))
            {
                return text;
            }
            // After the common names, char types keep their length, NUMERIC and DECIMAL both
            // become float, and any other name passes through unchanged.
            if (typeName.IndexOf("CHAR") >= 0)
            {
                text = string.Format("{0}({1})", typeName, length);
            }
            else if (typeName == "NUMERIC" || typeName == "DECIMAL")
            {
                text = "float";
            }
            else
            {
                text = typeName;
            }
            return text;
        }
        private string MapMySqlType(bool lowerVersion, string typeName, int length, int scale)
        {
            if (lowerVersion)
            {
                return typeName;
            }
            // Upper-casing first lets the exact checks match MySQL's lower-case type names. For
            // example, varchar with 50 gives VARCHAR(50), decimal with 12 and 4 gives
            // DECIMAL(12,4), and longtext gives NTEXT.
            typeName = typeName.ToUpper();
            string text = "";
            text = this.MapCommonType(typeName);
            if (!string.IsNullOrEmpty(text))
            {
                return text;
            }
            if (typeName.IndexOf("CHAR") >= 0)
            {
                text = string.Format("{0}({1})", typeName, length);
            }
            else if (typeName == "NUMERIC" || typeName == "DECIMAL")
            {
                if (length < 0 || length > 50)
                {
                    length = 50;
                }
                if (scale == 0)
                {
                    text = string.Format("{0}({1})", typeName, length);
                }
                else
                {
                    text = string.Format("{0}({1},{2})", typeName, length, scale);
                }
            }
            else if (typeName == "LONGTEXT")
            {
                text = "NTEXT";
            }
            else
            {
                text = typeName;
            }
            return text;
        }
        private string GetLinkNameForSqlServer(CLDBCommon.DBMSTypes dbmsType, string linkServer, string table, string schem, string db)
        {
            string text = "";
            // Only linkServer is escaped; db, schem and table are inserted as given. For example,
            // link Sales, db Shop, schema dbo and table Orders give [Sales].[Shop].[dbo].[Orders].
            // An empty schema gives [Sales].[Shop]..[Orders], and an empty link gives
            // [Shop].[dbo].[Orders].
            linkServer = EscapeBracketName(linkServer);
            switch (dbmsType)
            {
                case DBMSTypes.MSSQL2005:
                    if (!string.IsNullOrEmpty(linkServer))
                    {
                        text = "[" + linkServer + "].";
                    }
                    text = text + "[" + db + "].";
                    if (!string.IsNullOrEmpty(schem))
                    {
                        text = text + "[" + schem + "]";
                    }
                    text = text + ".[" + table + "]";
                    break;
                case DBMSTypes.MYSQL:
                    // MYSQL, DM8, POSTSQL, SQLITE and HD remotes are reached with an OPENQUERY
                    // pass-through instead of a bracketed four-part name. For example, MYSQL gives
                    // OPENQUERY([Sales], 'select * from  `Shop`.`Orders` ').
                    text = string.Format("OPENQUERY([{0}], 'select * from  `{1}`.`{2}` ')", linkServer, db, table);
                    break;
                case DBMSTypes.DM8:
                    text = string.Format("OPENQUERY([{0}], 'select * from  {1}.{2} ')", linkServer, db, table);
                    break;
                case DBMSTypes.POSTSQL:
                    text = string.Format("OPENQUERY([{0}], 'select * from {1} ')", linkServer, table);
                    break;
                case DBMSTypes.ORACLE:
                case DBMSTypes.OB:
                    // Oracle-style remotes leave out the catalog part. Link Ora, schema HR and
                    // table EMP give [Ora]..[HR].[EMP].
                    text = "[" + linkServer + "]..";
                    if (!string.IsNullOrEmpty(schem))
                    {
                        text = text + "[" + schem + "]";
                    }
                    text = text + ".[" + table + "]";
                    break;
                case DBMSTypes.DB2:
                    text = "[" + linkServer + "]..";
                    if (!string.IsNullOrEmpty(schem))
                    {
                        text = text + "[" + schem + "]";
                    }
                    text = text + ".[" + table + "]";
                    break;
                case DBMSTypes.INFORMIX:
                    text = string.Format("[{0}].[{1}]", linkServer, db);
                    if (!string.IsNullOrEmpty(schem))
                    {
                        text = text + "[" + schem + "]";
                    }
                    text = text + ".[" + table + "]";
                    break;
                case DBMSTypes.SQLITE:
                    text = string.Format("OPENQUERY([{0}], 'select * from {1} ')", linkServer, table);
                    break;
                case DBMSTypes.HD:
                    text = string.Format("OPENQUERY([{0}], 'select * from  {1}.{2} ')", linkServer, db, SqlHelper.AddSquareBrackets(table, DBMSTypes.HD));
                    break;
                default:
                    text = "[" + linkServer + "].";
                    if (string.IsNullOrEmpty(db))
                    {
                        text += ".";
                    }
                    else
                    {
                        text = text + "[" + db + "]";
                    }
                    if (!string.IsNullOrEmpty(schem))
                    {
                        text = text + ".[" + schem + "]";
                    }
                    text = text + ".[" + table + "]";
                    break;
            }
            return text;
        }
       
        /// <summary>
        /// oracle对于大小写敏感
        /// </summary>
        private string GetLinkNameForDm(CLDBCommon.DBMSTypes dbmsType, string linkServer, string table, string schem, string db)
        {
            // The result differs in shape by remote type. MSSQL2005 and DM8 give a full select
            // statement, for example select * from Orders@"Sales" or select * from
            // Shop.Orders@Sales. ORACLE, OB and HD give a bare object reference, where the table
            // is upper-cased for ORACLE and OB: HR.EMP@"Ora" for table emp.
            string text = "";
            switch (dbmsType)
            {
                case DBMSTypes.MSSQL2005: 
                    text = string.Format("select * from {0}@\"{1}\"", table, EscapeQuotedName(linkServer));
                    break;
               
                case DBMSTypes.DM8:
                    text = string.Format("select * from {0}.{1}@{2}", db, table, linkServer);
                    break;
                case DBMSTypes.ORACLE:
                case DBMSTypes.OB:
                    text = string.Format("{0}@\"{1}\"", table.ToUpper(), EscapeQuotedName(linkServer));
                    if (!string.IsNullOrEmpty(schem))
                    {
                        text = schem + "." + text;
                    }
                    break;
                case DBMSTypes.HD:
                    text = string.Format("{0}.{1}@\"{2}\"", schem, table, EscapeQuotedName(linkServer));
                    break;
                default:
                    text = "[" + EscapeBracketName(linkServer) + "].";
                    if (string.IsNullOrEmpty(db))
                    {
                        text += ".";
                    }
                    else
                    {
                        text = text + "[" + db + "]";
                    }
                    if (!string.IsNullOrEmpty(schem))
                    {
                        text = text + ".[" + schem + "]";
                    }
                    text = text + ".[" + table + "]";
                    break;
            }
            return text;
        }

        private void GetHanaColumns(ref DDColumns columns, string linkServer, string table, string schem)
        {
            IDBAccessor iDBAccessor = m_oDba;
            IESRecordset rs = null;
            try
            {
                string text = "";
                if (DBMSType2 == DBMSTypes.MSSQL2005)
                {
                    // Columns of both tables and views are read by a UNION of SYS.TABLE_COLUMNS
                    // and SYS.VIEW_COLUMNS, so one call covers either kind of object. A SQL Server
                    // host wraps this in OPENQUERY with double escaping, and a DM8 host uses
                    // @"link" with single escaping.
                    text = "SELECT COLUMN_NAME, DATA_TYPE_NAME as TYPE_NAME,isnull(LENGTH,0) as COLUMN_SIZE, isnull(SCALE,0) as DECIMAL_DIGITS, IS_NULLABLE as NULLABLE";
                    text += " from OPENQUERY([<linkServer>],  'SELECT COLUMN_NAME,DATA_TYPE_NAME,LENGTH, SCALE,IS_NULLABLE  FROM SYS.TABLE_COLUMNS WHERE SCHEMA_NAME=''<schem>''  AND TABLE_NAME=''<tableName>'' UNION SELECT COLUMN_NAME,DATA_TYPE_NAME,LENGTH, SCALE,IS_NULLABLE  FROM SYS.VIEW_COLUMNS WHERE SCHEMA_NAME=''<schem>''  AND VIEW_NAME=''<tableName>''')";
                    text = text.Replace("<linkServer>", EscapeBracketName(linkServer));
                    text = text.Replace("<tableName>", EscapeSql(EscapeSql(table)));
                    text = text.Replace("<schem>", EscapeSql(EscapeSql(schem)));
                }
                else if (DBMSType2 == DBMSTypes.DM8)
                {
                    text = "SELECT COLUMN_NAME, DATA_TYPE_NAME as TYPE_NAME,isnull(LENGTH,0) as COLUMN_SIZE, isnull(SCALE,0) as DECIMAL_DIGITS, IS_NULLABLE as NULLABLE";
                    text += " FROM SYS.TABLE_COLUMNS@\"{0}\" WHERE SCHEMA_NAME='{1}' AND TABLE_NAME='{2}'";
                    text += " UNION ";
                    text += "SELECT COLUMN_NAME, DATA_TYPE_NAME as TYPE_NAME,isnull(LENGTH,0) as COLUMN_SIZE, isnull(SCALE,0) as DECIMAL_DIGITS, IS_NULLABLE as NULLABLE";
                    text += " FROM SYS.VIEW_COLUMNS@\"{0}\" WHERE SCHEMA_NAME='{1}' AND VIEW_NAME='{2}'";
                    text = string.Format(text, EscapeQuotedName(linkServer), EscapeSql(schem), EscapeSql(table));
                }
                CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
                rs = iDBAccessor.ExecQuery(text, cESParams);
                CESType_DDColumn cESType_DDColumn = null;
                while (!rs.eof)
                {
                    cESType_DDColumn = new CESType_DDColumn();
                    cESType_DDColumn.columnName = rs.get_fieldsText("COLUMN_NAME", "");
                    cESType_DDColumn.typeName = rs.get_fieldsText("TYPE_NAME", "");
                    cESType_DDColumn.baseType = this.GetBaseType(DBMSTypes.DB2, cESType_DDColumn.typeName);
                    cESType_DDColumn.Length = rs.get_fieldsInt("COLUMN_SIZE", 0);
                    cESType_DDColumn.scale = rs.get_fieldsInt("DECIMAL_DIGITS", 0);
                    cESType_DDColumn.mapType = this.GetMapType(DBMSTypes.DB2, cESType_DDColumn.typeName, cESType_DDColumn.Length, cESType_DDColumn.scale);
                    // Only the text TRUE counts as nullable. Both the base type and the map type
                    // use DB2, which GetMapType sends to MapGenericType.
                    cESType_DDColumn.nullable = (rs.get_fieldsText("NULLABLE", "") == "TRUE");
                    columns.Add(cESType_DDColumn);
                    rs.MoveNext();
                }
            }
            finally
            {
                using (rs)
                {
                }
            }
        }
        private string MapHanaType(string typeName, int length, int scale)
        {
            string text = "";
            text = this.MapCommonType(typeName);
            if (!string.IsNullOrEmpty(text))
            {
                return text;
            }
            // After the common names, ALPHANUM and SHORTTEXT become nvarchar with the length.
            // DECIMAL and SMALLDECIMAL keep their name with the clamp to 50: SMALLDECIMAL with 16
            // gives SMALLDECIMAL(16), and DECIMAL with 60 and 3 gives DECIMAL(50,3). SECONDDATE
            // becomes DATE, and the binary and large-object types become BLOB.
            if (typeName == "ALPHANUM" || typeName == "SHORTTEXT")
            {
                text = string.Format("nvarchar({0})", length);
            }
            else if (typeName == "DECIMAL" || typeName == "SMALLDECIMAL")
            {
                text = string.Format("DECIMAL({0})", length);
                if (length < 0 || length > 50)
                {
                    length = 50;
                }
                if (scale == 0)
                {
                    text = string.Format("{0}({1})", typeName, length);
                }
                else
                {
                    text = string.Format("{0}({1},{2})", typeName, length, scale);
                }
            }
            else if (typeName == "SECONDDATE")
            {
                text = "DATE";
            }
            else if (typeName == "BLOB" || typeName == "CLOB" || typeName == "NCLOB" || typeName == "VARBINARY")
            {
                text = "BLOB";
            }
            else
            {
                text = typeName;
            }
            return text;
        }


    }
}
