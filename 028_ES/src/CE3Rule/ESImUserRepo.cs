/*
 * Maps rows of the ES_ImUser table in the ESSystem database to ESImUser objects. The constructor
 * runs Init_, which registers the main table and its columns. GetOne and GetList clear earlier
 * values and filters, set new filters on MainTable and run the query. They then copy the result
 * rows into ESImUser objects through ReadItem by row index. Any failed query or caught exception
 * is recorded with SetErr and reported to the caller as a null return.
 */
using CE3Rule;
using System;

namespace CE3Rule
{
    public class ESImUserRepo:BOSet
    {
        public ESImUserRepo() { Init_(); }
        public  void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
        {
            base.Connect(st, "ESSystem");
        }

        protected override void GetBO_()
        {
        }

        protected override void SetBO_()
        {
        }


        protected override void Init_()
        {
            // The table has to be set before the AddFldInMain calls below, because they add
            // columns to this main table.
            base.SetMainTable("ES_ImUser", "", "", "", "", "ESSystem");

            // The trailing numbers give the column lengths: 50 for ImId and 200 for Pwd.
            base.AddFldInMain("ImId", (CLDBCommon.ESDataTypes)1, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            base.AddFldInMain("UType", (CLDBCommon.ESDataTypes)2, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            base.AddFldInMain("AppId", (CLDBCommon.ESDataTypes)2, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            base.AddFldInMain("ESUserId", (CLDBCommon.ESDataTypes)2, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            base.AddFldInMain("Pwd", (CLDBCommon.ESDataTypes)1, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
            base.AddFldInMain("PwdType", (CLDBCommon.ESDataTypes)2,"");
            base.AddFldInMain("UpdTime", (CLDBCommon.ESDataTypes)4, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        }

        /// <summary>
        /// Reads row k of the most recent query result, so a query must run before this is called.
        /// The column names here must match the ones registered in Init_.
        /// </summary>
        ESImUser ReadItem(int k=0)
        {
            ESImUser esm = new ESImUser();
            esm.ImId = MainTable.GetFldValue<string>("ImId", k, false);
            esm.UType = MainTable.GetFldValue<int>("UType", k, false);
            esm.AppId = MainTable.GetFldValue<int>("AppId", k, false);
            esm.ESUserId = MainTable.GetFldValue<int>("ESUserId", k, false);
            esm.Pwd_md5 = MainTable.GetFldValue<string>("Pwd", k, false);
            // PwdType is stored as an int and cast to CESEnum_PwdType without any range check.
            esm.ESPwdType = (CESEnum_PwdType)MainTable.GetFldValue<int>("PwdType", k, false);
            return esm;
        }
        /// <summary>
        /// 获取单条数据
        /// </summary>
        /// <param name="imId">IMID</param>
        /// <returns></returns>
        public ESImUser GetOne(string imId)
        {
            try
            {
                // Clearing first keeps filters from an earlier call from being combined with this
                // one.
                base.ClearValuesAndFilter();
                MainTable.SetFilter("ImId", imId, "=", null, false);
                var rec = MainTable.GetOne("");
                // A false result covers both a failed query and a missing ImId, so the caller gets
                // null with the table's error info in either case.
                if (!rec)
                {
                    base.SetErr(MainTable.ErrInfo);
                    return null;
                }
                // Only the first row is read, even if more than one record matches the ImId.
                return ReadItem(0);
            }
            catch (Exception ex)
            {
                SetErr("Error in ESApplicationRepo.GetOne:" + ex.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }
        /// <summary>
        /// 获取列表
        /// </summary>
        /// <returns>IMUser列表</returns>
        public ESImUsers GetList(int appId, string account = "")
        {
            try
            {
                base.ClearErr();
                ClearValuesAndFilter();
                ESImUsers ret = new ESImUsers();
                MainTable.SetFilter("AppId", appId);
                // Only records with UType 0 for the given AppId are listed.
                MainTable.SetFilter("UType", 0);
                if (!string.IsNullOrEmpty(account))
                {
                    // The account is used as a like pattern. A null or empty account skips this
                    // filter and lists every UType 0 user of the app.
                    MainTable.SetFilter("ImId", account, "like");
                }
                bool rec = MainTable.GetList(false);
                if (!rec)
                {
                    SetErr(MainTable.ErrDescription,CESEnum_ErrType.Customed);
                    return null;
                }
                // When no rows match, the loop does nothing and an empty collection is returned,
                // not null.
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    ret.Add(ReadItem(i));
                }
                return ret;
            }
            catch (Exception ex)
            {
                SetErr(ex);
                return null;
            }
        }
    }
}
