/*
 * Manages role classes, a tree of categories in which each item names its parent through SuperId.
 * The main table ES_RoleClass is registered with a second source, ES_v_RoleClass, and adds
 * SuperFullName and Level to its columns. Roles in ES_Role reference a class by ClassId. Save
 * writes one item inside a transaction and then runs ES_p_AdjustRoleClassPath for that id, before
 * committing. UpdateSubOrder renumbers OrdNum across several rows at once. GetList returns all
 * classes ordered by Level and then by OrdNum.
 */
using CLDBCommon;
using System;

namespace Galriro
{
    /// <summary>
    /// 角色分类
    /// </summary>
    public class ESRoleClassItem : BOItem
    {

        //UI专用
        public int Id;
        

        /// <summary>
        /// 标识
        /// </summary>
        public int Id_0 { get; internal set; }

        public int SuperId;
        public int SuperId_0 { get; internal set; }
        public string Name = "";
        public string Name_0 { get; internal set; }

        public string FullName = "";
        public string SuperFullName = "";
        public string Path = "";
        public int OrdNum;


        public ESRoleClassItem()
        {
            Id_0 = 0;
            Name_0 = "";
            SuperId_0 = 0;
        }
        internal override void RefreshByDB_()
        {
            Id_0 = Id;
            Name_0 = Name;
            ExistsInDB = true;
        }
    }
    public class ESRoleClasses : BOList<ESRoleClassItem>
    {

    }

    /// <summary>
    /// BOSet 角色分类
    /// </summary>
    public class ESRoleClassRepo : BOSet
    {
        public ESRoleClassRepo()
        {
            Init_();
        }

        const int no_err_base = 60100;
        protected override void Init_()
        {

            SetMainTable("ES_RoleClass", "ES_v_RoleClass", "", "", "", "");
            AddFldInMain("ClassId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", default, true);
            AddFldInMain("ClassName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            AddFldInMain("FullName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
            // SuperId points back to ClassId of the same table. Its error code, no_err_base + 2,
            // is 60102, the same value as can_not_delete_cz_sub_exist.
            AddFldInMain("SuperId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", default, default, default, default, "", "ClassId", no_err_base + 2);
            AddFldInMain("OrdNum", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("Path", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
            AddFldInMain("UpdTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));

            // SuperFullName and Level carry an extra flag and are never written by SetFlds_.
            AddFldInMain("SuperFullName", ESDataTypes.String, "", "", default, default, default, true);
            AddFldInMain("Level", ESDataTypes.Int, "", "", default, default, default, true);

            // A class name has to be unique only among classes with the same parent.
            MainTable.AddAk("ClassName,SuperId", 0);

            AddSubTable("ES_Role");
            AddFldInSub("ES_Role", "ClassId", ESDataTypes.String);
            // Deleting a class sets the ClassId of its roles to the default value instead of
            // deleting them.
            AddFk("ES_Role", "ClassId", "ClassId", Enum_DelAction.setdefault);
        }


        ESRoleClassItem reginBO = new ESRoleClassItem();
        enum enumErr
        {
            Undefined = -1,
            /// <summary>
            /// These are written as literals equal to no_err_base + 2, + 3 and + 5.
            /// </summary>
            can_not_delete_cz_sub_exist = 60102,
            not_found = 60103,
            duplicate = 60105,
        }


        /// <summary>
        /// Only Id, Name and SuperId get snapshots; FullName, OrdNum and Path are written without
        /// an old value.
        /// </summary>
        private ESRoleClassItem CurrentRecToBO_(int rec = 0)
        {
            ESRoleClassItem q = new ESRoleClassItem();
            q.ExistsInDB = true;
            q.Id = MainTable.GetFldValue<int>("ClassId", rec);
            q.Name = MainTable.GetFldValue<string>("ClassName", rec);
            q.FullName = MainTable.GetFldValue<string>("FullName", rec);
            q.SuperId = MainTable.GetFldValue<int>("SuperId", rec);
            q.OrdNum = MainTable.GetFldValue<int>("OrdNum", rec);
            q.Path = MainTable.GetFldValue<string>("Path", rec);

            q.Id_0 = q.Id;
            q.Name_0 = q.Name;
            q.SuperId_0 = q.SuperId;


            return q;

        }

        protected override void GetBO_()
        {
            reginBO = CurrentRecToBO_();

        }


        public ESRoleClassItem GetOne(int id)
        {
            ClearValuesAndFilter();

            MainTable.SetFilter("ClassId", id);

            bool b = GetOne();
            if (!b)
            {
                return null;

            }
            if (MainTable.RecordNum == 0)
            {
                SetErr((int)enumErr.not_found);
                return null;
            }
            GetBO_();
            return reginBO;
        }

        /// <summary>
        /// Does not clear the tables itself. SetBO_ clears them before one item, and UpdateSubOrder
        /// fills rows 0..n-1 in one pass.
        /// </summary>
        private void SetFlds_(ESRoleClassItem x, int rec = 0)
        {
            MainTable.SetFldValue("ClassId", x.Id, x.Id_0, rec);
            MainTable.SetFldValue("ClassName", x.Name, x.Name_0, rec);
            MainTable.SetFldValue("FullName", x.FullName, rec, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("SuperId", x.SuperId, x.SuperId_0, rec);
            MainTable.SetFldValue("OrdNum", x.OrdNum, rec, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("Path", x.Path, rec, false, null, Enum_FldValueState.normal, true, false, true);
        }

        protected override void SetBO_()
        {
            ClearValues();
            SetFlds_(reginBO, 0);
        }

        /// <summary>
        /// b1 is passed by ref through BeginTrans and CommitTrans, and the finally block hands it
        /// to EndTrans, so every early return or exception still ends the transaction.
        /// </summary>
        public bool Save(ESRoleClassItem x)
        {
            bool b1 = false;

            try
            {
                BeginTrans(ref b1);

                bool isAdd = x.Id == 0 || !x.ExistsInDB;

                if (isAdd)
                {
                    // A new id is issued only when Id is zero; an item with a nonzero Id that was
                    // never loaded is added under that Id.
                    if (x.Id == 0)
                    {
                        x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdRoleClassId, 1);
                    }
                }

                reginBO = x;
                SetBO_();

                bool b2 = false;

                if (isAdd)
                {
                    b2 = Add();
                }
                else
                {
                    b2 = Update();
                }

                if (!b2)
                {
                    // Returning here skips the path adjustment and the commit, and EndTrans in
                    // finally still runs.
                    return false;
                }

                cESParams prms = new cESParams();
                int argx = 0;
                prms.SetInt(argx++, "id", reginBO.Id);
                prms.SetText(argx++, "splitChar", ",");

                // The call text depends on the database: "exec ... ?,?" by default, the arguments
                // in parentheses for ACCESS, and "call" for PGSQL.
                string spNameOrSql = "exec ES_p_AdjustRoleClassPath ?,?";
                if (m_oDba.DBMSType == DBMSTypes.ACCESS)
                {
                    spNameOrSql = "exec ES_p_AdjustRoleClassPath (?,?)";
                }else if(m_oDba.DBMSType == DBMSTypes.PGSQL)
                {
                    spNameOrSql = "call ES_p_AdjustRoleClassPath (?,?)";
                }
                m_oDba.ExecSql(ref spNameOrSql, prms);

                b2 = CommitTrans(ref b1);

                if (b2)
                {
                    // The snapshot is refreshed only after a successful commit.
                    x.RefreshByDB_();
                }

                return b2;

            }
            catch (Exception e1)
            {
                SetErr(e1);
                return false;
            }
            finally
            {
                EndTrans(b1);
            }

        }

        public bool DeleteItem(int id)
        {
            try
            {
                this.MainTable.ClearFilter();
                this.MainTable.SetFilter("ClassId", id);
                bool b = Delete(true);

                return b;


            }
            catch (Exception ee1)
            {
                SetErr(ee1);
                return false;
            }
        }

        public ESRoleClasses GetList()
        {
            ESRoleClasses x = new ESRoleClasses();

            // Column names are bracketed for the DBMS type, and each item is keyed "K" plus its
            // id, for example "K12".
            bool b = GetList(true, false, SqlHelper.AddSquareBrackets("Level" + "," + "OrdNum", ',', DBMSType2));

            if (!b)
            {
                return null;
            }

            for (int r = 0; r < MainTable.RecordNum; r++)
            {
                var q = CurrentRecToBO_(r);

                x.Add("K" + q.Id, q);
            }

            return x;
        }

        /// <summary>
        /// subIds gives child class ids in display order: "9,4,7" sets OrdNum 1 for class 9, 2 for
        /// class 4 and 3 for class 7, one row each. The transaction starts only after all rows are
        /// filled. A non-numeric id throws, and with no catch the exception reaches the caller
        /// after EndTrans.
        /// </summary>
        public bool UpdateSubOrder(int id, string subIds)
        {
            bool b1 = false;
            try
            {
                this.MainTable.ClearValues();
                string[] ids = subIds.Split(',');
                int subId = 0;

                for (int i = 0; i < ids.Length; i++)
                {
                    subId = int.Parse(ids[i]);

                    var p = new ESRoleClassItem();
                    p.Id = subId;
                    p.Id_0 = subId;
                    p.OrdNum = i + 1;

                    SetFlds_(p, i);

                }

                BeginTrans(ref b1);
                // OrdNum is the only field named for this update.
                bool b2 = MainTable.Update2DB(-1, "", "OrdNum");

                if (!b2)
                {
                    return false;
                }

                return CommitTrans(ref b1);
            }
            finally
            {
                EndTrans(b1);
            }


        }

        /// <summary>
        /// Fills a temporary item holding only name and parent, so the check covers the ClassName
        /// and SuperId key. A clash sets duplicate, which is 60105.
        /// </summary>
        public bool CheckUnique(int superId, string className)
        {
            var c = new ESRoleClassItem();
            c.Name = className;
            c.SuperId = superId;

            SetFlds_(c);

            bool b = MainTable.CheckUnique();

            if (!b)
            {
                SetErr((int)enumErr.duplicate);
            }

            return b;

        }

    }
}
