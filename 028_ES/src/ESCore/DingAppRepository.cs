/*
 * Maps DingTalk application records between the ES_DingApp table (read through the ES_v_DingApp
 * view) and DingApp_ objects. Init_ registers the columns on MainTable, and each lookup clears old
 * values and filters, sets one filter, queries, then copies rows into new DingApp_ objects through
 * _GetDingApp. Save2DB goes the other way: _SetDingAppValues writes an object's properties into
 * MainTable, then an insert or an update runs inside a transaction, chosen by the object's
 * Existing flag. Save2DB and Delete catch exceptions, record them with SetErr and return false
 * instead of throwing.
 */
namespace ESCore
{
    using System;
    using System.Collections.Generic;
    using CLDBCommon;

    /// <summary>
    /// 钉钉应用
    /// </summary>
    public class DingAppRepository : BOSet
    {
        #region overrides
        /// <summary>
        /// Registers the column layout the other methods rely on; the field names here must match
        /// those used in the SetFilter, SetFldValue and GetFldValue calls. Id is the key, tied to
        /// CESEnum_SysId.SysIdDingApp, and AgentId and DingAppName are each passed to AddAk.
        /// </summary>
        protected override void Init_()
        {
            this.MainTable.SetTableName("ES_DingApp", "ES_v_DingApp", "钉钉应用", "", "");
            this.MainTable.AddField("Id", ESDataTypes.Int, "", "编号", 0, true, CESEnum_SysId.SysIdDingApp);
            this.MainTable.AddField("AppId", ESDataTypes.Int);
            this.MainTable.AddField("Db", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);
            this.MainTable.AddField("CorpId", ESDataTypes.String, "", "", 100);
            // AgentId is held as a Double column although DingApp_.AgentId is a long; _GetDingApp
            // casts it back to long, which drops any fraction.
            this.MainTable.AddField("AgentId", ESDataTypes.Double, "", "钉钉中的应用号");
            this.MainTable.AddField("DingAppName", ESDataTypes.String, "", "钉钉中的应用名称", 100);
            this.MainTable.AddField("Secret", ESDataTypes.String, "", "", 100);
            this.MainTable.AddField("AppKey", ESDataTypes.String, "", "", 100);
            this.MainTable.AddField("Token", ESDataTypes.String, "", "", 100);
            this.MainTable.AddField("EncodingAESKey", ESDataTypes.String, "", "", 100);
            this.MainTable.AddField("Url", ESDataTypes.String, "", "", 100);
            this.MainTable.AddField("CustomMenu", ESDataTypes.Int, "", "");
            this.MainTable.AddField("ScanLogin", ESDataTypes.Int);
            this.MainTable.AddAk("AgentId");
            this.MainTable.AddAk("DingAppName");
        }
        #endregion

        #region 构造函数
        public DingAppRepository()
            : base()
        {
            this.Init_();
        }
        /// <summary>
        /// Connects to the ESSystem database after the parameterless constructor has set up the
        /// table layout.
        /// </summary>
        public DingAppRepository(CESTypeConnState connTypeState)
            : this()
        {
            Connect(connTypeState, "ESSystem");
        }
        #endregion

        #region 获取
        /// <summary>
        /// Shared tail of the lookup methods, so callers must set the filter first. Returns the
        /// first row of the result, or null when the query fails or finds no rows.
        /// </summary>
        private DingApp_ _GetOne()
        {
            DingApp_ ret = null;
            if (MainTable.GetOne(""))
            {
                if (MainTable.RecordNum != 0)
                {
                    ret = _GetDingApp(0);
                }
            }

            return ret;
        }

        /// <summary>
        /// 获取一个DingApp
        /// </summary>
        /// <param name="appId">关联应用Id</param>
        /// <returns></returns>
        public DingApp_ GetOneByAppId(int appId)
        {
            this.ClearErr();
            // Clearing before filtering keeps values or filters left from an earlier call from
            // narrowing this query.
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("AppId", appId);
            return _GetOne();
        }
        /// <summary>
        /// 获取一个DingApp
        /// </summary>
        /// <param name="id">编号</param>
        /// <returns></returns>
        public DingApp_ GetOne(int id)
        {
            this.ClearErr();
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("Id", id);
            return _GetOne();
        }

        /// <summary>
        /// Looks up by DingAppName; if several rows share the name, only the first row returned is
        /// used.
        /// </summary>
        public DingApp_ GetOne(string name)
        {
            ClearErr();
            ClearValuesAndFilter();
            MainTable.SetFilter("DingAppName", name);
            return _GetOne();
        }
        #endregion

        #region 增删改
        /// <summary>
        /// 保存一个dingApp
        /// </summary>
        /// <param name="dingApp">钉钉应用</param>
        /// <returns></returns>
        public bool Save2DB(DingApp_ dingApp)
        {
            bool flag = false;
            bool transWasBegun = false;
            try
            {
                // BeginTrans sets transWasBegun by reference; the finally block hands the same
                // flag to EndTrans, so it runs on success, on failure and on exceptions alike.
                this.BeginTrans(ref transWasBegun);
                this.ClearValuesAndFilter();
                // Values are loaded before the branch because both Add2DB and Update2DB write from
                // the current MainTable values.
                _SetDingAppValues(dingApp);
                // Existing is just Id != 0: a new DingApp_ with Id 0 is inserted, and any non-zero
                // Id is treated as an update.
                if (!dingApp.Existing)
                {
                    //不存在数据时，是插入
                    flag = this.MainTable.Add2DB();
                    if (flag)
                    {
                        // The generated key is read back from record 0 into both Id and the stored
                        // key value; for example, if the new row gets Id 17, Id and Id0 both
                        // become 17, so a second Save2DB on the same object updates instead of
                        // inserting again.
                        dingApp.Id = MainTable.GetFldValue<int>("Id", 0);
                        dingApp.SetKeyValue(this.MainTable.GetFldValue<int>("Id", 0));
                    }
                }
                else
                {
                    //存在数据是，是更新
                    flag = this.MainTable.Update2DB();
                    if (flag)
                    {
                        // Refreshes the object's Text from the updated row.
                        dingApp.SetText(MainTable.ToString(0));
                    }
                }
                // Returns before CommitTrans, leaving EndTrans in the finally block to close the
                // transaction.
                if (!flag)
                {
                    return false;
                }

                return this.CommitTrans(ref transWasBegun);
            }
            catch (Exception ex)
            {
                // The exception is not rethrown; its message is kept through SetErr and the caller
                // only sees false.
                this.SetErr("Error in DingAppRepository.Save2DB: " + ex.Message);
                return false;
            }
            finally
            {
                this.EndTrans(transWasBegun);
            }
        }

        /// <summary>
        /// 删除
        /// </summary>
        /// <param name="dingApp"></param>
        /// <returns></returns>
        public bool Delete(DingApp_ dingApp)
        {
            bool flag = false;
            try
            {
                // Here flag is the transaction-begun marker, not a result, and the same value is
                // handed to EndTrans below.
                this.BeginTrans(ref flag);
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("Id", dingApp.Id);
                // Calls the base Delete overload with three true flags; the only filter set is
                // this object's Id.
                if (!this.Delete(true,true,true))
                {
                    return false;
                }

                return this.CommitTrans(ref flag);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in DingAppRepository.Delete: " + ex.Message);
                return false;
            }
            finally
            {
                this.EndTrans(flag);
            }
        }
        #endregion

        #region private methods
        /// <summary>
        /// 设置对象中存储的值
        /// </summary>
        /// <param name="dingApp"></param>
        private void _SetDingAppValues(DingApp_ dingApp)
        {
            // Passes Id0, the key stored when the object was loaded or inserted, alongside the
            // current Id.
            MainTable.SetFldValue("Id", dingApp.Id, dingApp.Id0);
            this.MainTable.SetFldValue("AppId", dingApp.AppId);
            this.MainTable.SetFldValue("Db", dingApp.Db);
            this.MainTable.SetFldValue("CorpId", dingApp.CorpId);
            this.MainTable.SetFldValue("AgentId", dingApp.AgentId);
            this.MainTable.SetFldValue("DingAppName", dingApp.DingAppName);
            this.MainTable.SetFldValue("Token", dingApp.Token);
            this.MainTable.SetFldValue("EncodingAESKey", dingApp.EncodingAESKey);
            this.MainTable.SetFldValue("Secret", dingApp.Secret);
            // A null AppKey is written as an empty string; the other string fields are passed as
            // they are.
            this.MainTable.SetFldValue("AppKey", dingApp.AppKey == null ? "" : dingApp.AppKey);
            this.MainTable.SetFldValue("CustomMenu", dingApp.CustomMenu);
            this.MainTable.SetFldValue("Url", dingApp.Url);
            // ScanLogin is stored as 1 or 0; _GetDingApp reads back only 1 as true, so any other
            // stored value loads as false.
            this.MainTable.SetFldValue("ScanLogin", dingApp.ScanLogin ? 1 : 0);
        }
        /// <summary>
        /// 从Recordset中获取当前数据实体
        /// </summary>
        /// <param name="recordIndex"></param>
        /// <returns></returns>
        private DingApp_ _GetDingApp(int recordIndex = 0)
        {
            // Builds a fresh object from row recordIndex of the last query result; recordIndex
            // must be below MainTable.RecordNum.
            DingApp_ dingApp = new DingApp_();
            dingApp.SetKeyValue(MainTable.GetFldValue<int>("Id", recordIndex));
            dingApp.Id = this.MainTable.GetFldValue<int>("Id", recordIndex);
            dingApp.AppId = this.MainTable.GetFldValue<int>("AppId", recordIndex);
            dingApp.Db = this.MainTable.GetFldValue<string>("Db", recordIndex);
            dingApp.CorpId = this.MainTable.GetFldValue<string>("CorpId", recordIndex);
            dingApp.AgentId = (long)this.MainTable.GetFldValue<double>("AgentId", recordIndex);
            dingApp.DingAppName = this.MainTable.GetFldValue<string>("DingAppName", recordIndex);
            dingApp.Token = this.MainTable.GetFldValue<string>("Token", recordIndex);
            dingApp.EncodingAESKey = this.MainTable.GetFldValue<string>("EncodingAESKey", recordIndex);
            dingApp.Secret = this.MainTable.GetFldValue<string>("Secret", recordIndex);
            dingApp.AppKey = this.MainTable.GetFldValue<string>("AppKey", recordIndex);
            dingApp.CustomMenu = this.MainTable.GetFldValue<int>("CustomMenu", recordIndex);
            dingApp.Url = this.MainTable.GetFldValue<string>("Url", recordIndex);
            dingApp.ScanLogin = this.MainTable.GetFldValue<int>("ScanLogin", recordIndex) == 1;
            dingApp.SetText(MainTable.ToString(recordIndex));
            return dingApp;
        }

        /// <summary>
        /// 获取所有的DingApp
        /// </summary>
        /// <returns></returns>
        public List<DingApp_> GetAll()
        {
            List<DingApp_> ret = new List<DingApp_>();
            // Calls the base GetList without setting a filter in this method; each returned row
            // becomes one DingApp_, and a failed query gives an empty list.
            if (GetList(true, false, ""))
            {
                for (int i = 0; i < this.MainTable.RecordNum; i++)
                {
                    ret.Add( _GetDingApp(i));
                }
            }
            return ret;
        }

        public List<DingApp_> GetAll(int appId)
        {
            List<DingApp_> ret = new List<DingApp_>();
            ClearValuesAndFilter();
            MainTable.SetFilter("AppId", appId);
            // Queries MainTable directly; a failed query returns an empty list, the same as
            // finding no rows.
            if (MainTable.GetList(false, "", "", false,0 ))
            {
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    ret.Add(_GetDingApp(i));
                }
            }
            return ret;
        }
        #endregion

        #region ftns
        /// <summary>
        /// Object-level load and store through GetBO_ and SetBO_ are not supported, so callers must
        /// use the typed methods above.
        /// </summary>
        protected override void GetBO_()
        {
            throw new NotSupportedException();
        }

        protected override void SetBO_()
        {
            throw new NotSupportedException();
        }
        #endregion
    }
}
