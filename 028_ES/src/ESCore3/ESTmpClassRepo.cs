/*
 * Maps a tree of template classes, each linked to its parent through SuperId, between ESTmpClass
 * objects and the ES_TmpClass table, using the BOSet base for storage. Init_ declares the main
 * table, a tree view sub-table and an ES_BO link, and the other methods rely on that field layout.
 * Read paths fill ESTmpClass objects from MainTable rows or from raw queries. Write paths stage
 * values into MainTable, save them inside a transaction, and then run ES_p_AdjustClassPath with a
 * class id and a comma before committing. MainTable is shared by every method, so each one first
 * clears its values and filters before using it.
 */
using System;
using CLDBCommon;
namespace ESCore3
{
    public class ESTmpClassRepo : BOSet
    {

        public ESTmpClassRepo()
        {
            // Init_ runs in the constructor, so the table layout exists before any read or write
            // method touches MainTable.
            Init_();
        }
        /// <summary>
        /// The field names declared here are the ones that ToMainTable, FromMainTable, the filters
        /// and the SQL strings below refer to, so a rename must be made in all of those places.
        /// </summary>
        protected override void Init_()
        {
            SetMainTable("ES_TmpClass", "ES_v_TmpClass", "", "", "", "");
            this.AddFldInMain("ClassId", ESDataTypes.Int32, GetDisplayName (Enum_DispName.ES_HomeInfo_Id ), "", 0, true, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("SuperId", ESDataTypes.Int32, GetDisplayName (Enum_DispName.ES_HomeInfo_Id ), "", 0, false, CESEnum_SysId.none, false, "", "ClassId", 1403);
            this.AddFldInMain("ClassName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("OrdNum", ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("OrdPath", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("Path", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("FullName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain ("CreUId", ESDataTypes.Int32, GetDisplayName (Enum_DispName.ES_HomeInfo_Id ), "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain ("CreUName", ESDataTypes.String, GetDisplayName (Enum_DispName.ES_HomeInfo_Id ), "", 50, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain ("CreTime", ESDataTypes.DateTime, GetDisplayName (Enum_DispName.ES_HomeInfo_Id ), "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain ("UpdUId", ESDataTypes.Int32, GetDisplayName (Enum_DispName.ES_HomeInfo_Id ), "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain ("UpdUName", ESDataTypes.String, GetDisplayName (Enum_DispName.ES_HomeInfo_Id ), "", 50, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain ("UpdTime", ESDataTypes.DateTime, GetDisplayName (Enum_DispName.ES_HomeInfo_Id ), "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain ("OtherCanUpd", ESDataTypes.Int32, GetDisplayName (Enum_DispName.ES_HomeInfo_Id ), "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("SuperFullName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "");
            this.AddFldInMain("Level", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, true, "", "");
            // SuperId plus ClassName is registered as an alternate key, which means sibling
            // classes are told apart by name; CheckUnique fills exactly these fields.
            MainTable.AddAk("SuperId,ClassName", 0);
            // The tree view is added as a one-to-many sub-table with Enum_SaveAction.none;
            // FromSubTable reads its ClassId, ClassName and SuperId.
            AddSubTable("ES_v_TmpClassTree", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many);
            this.AddFldInSub("ES_v_TmpClassTree", "ClassId", ESDataTypes .Int32 , "", "", 0, true, CESEnum_SysId.none, true, "", true, "");
            this.AddFldInSub("ES_v_TmpClassTree", "ClassName", ESDataTypes .String , "", "", 50, false, CESEnum_SysId.none, true, "", true, "");
            this.AddFldInSub("ES_v_TmpClassTree", "SuperId", ESDataTypes .Int32 , "", "", 0, false, CESEnum_SysId.none, true, "", true, "");
            this.AddFldInSub("ES_v_TmpClassTree", "ChildPath", ESDataTypes .String , "", "", 200, false, CESEnum_SysId.none, true, "", true, "");
            this.AddFldInSub("ES_v_TmpClassTree", "Level", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, true, "", true, "");
            this.AddFldInSub("ES_v_TmpClassTree", "OrdNum", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, true, "", true, "");
            AddSubTable("ES_BO", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many);
            this.AddFldInSub("ES_BO", "ClassId", ESDataTypes .Int32 , "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
            // ES_BO.ClassId is tied to ClassId with Enum_DelAction.setnull as the first delete
            // action.
            this.AddFk("ES_BO", "ClassId", "ClassId", Enum_DelAction.setnull, Enum_DelAction.none);
        }

        protected override void GetBO_()
        {
            throw new NotImplementedException();
        }

        protected override void SetBO_()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Stages one item into row 0 of MainTable. Only ClassId, SuperId and ClassName are passed
        /// with their _0 original values; the remaining fields are passed without one.
        /// </summary>
        private void ToMainTable(ESTmpClass tmpClass)
        {
            int subIdx = 0;
            MainTable.SetFldValue("ClassId", tmpClass.ClassId, tmpClass.ClassId_0, subIdx, null, Enum_FldValueState.normal, true, false);
            // A SuperId of 0 is written with the isnull state, so root classes are stored with a
            // null parent rather than 0; AddItem filters on "is null" for the same case.
            MainTable.SetFldValue("SuperId", tmpClass.SuperId, tmpClass.SuperId_0, subIdx, null, tmpClass.SuperId == 0 ? Enum_FldValueState.isnull : Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("ClassName", tmpClass.ClassName, tmpClass.ClassName_0, subIdx, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("OrdNum", tmpClass.OrdNum, subIdx , false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("OrdPath", tmpClass.OrdPath, subIdx, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("Path", tmpClass.Path, subIdx, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("FullName", tmpClass.FullName, subIdx, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("CreUId", tmpClass.CreUid, subIdx, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("CreUName", tmpClass.CreUName, subIdx, false, null, Enum_FldValueState.normal, true, false, true);
            // For an item flagged ExistsInDB, CreTime takes the current time; otherwise the item's
            // own CreTime is written.
            if (tmpClass.ExistsInDB)
                MainTable.SetFldValueCurrentTime("CreTime", subIdx);
            else
                MainTable.SetFldValue("CreTime", tmpClass.CreTime, subIdx, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("UpdUId", tmpClass.UpdUid, subIdx, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("UpdUName", tmpClass.UpdUName, subIdx, false, null, Enum_FldValueState.normal, true, false, true);
            // UpdTime is always set to the current time, whatever the item holds.
            MainTable.SetFldValueCurrentTime("UpdTime", subIdx);
            MainTable.SetFldValue("OtherCanUpd", tmpClass.OtherCanUpd, subIdx, false, null, Enum_FldValueState.normal, true, false, true);
        }

        /// <summary>
        /// Builds an item from row subtableIndex of MainTable and marks it ExistsInDB. Level is not
        /// read back, but SuperFullName is.
        /// </summary>
        private ESTmpClass FromMainTable(int subtableIndex = 0)
        {
            ESTmpClass item = new ESTmpClass();
            item.ExistsInDB = true;

            item.ClassId = MainTable.GetFldValue<int>("ClassId", subtableIndex, false);
            // The _0 copies record the loaded values of ClassId, SuperId and ClassName;
            // ToMainTable and CheckUnique pass them as the original values alongside the current
            // ones.
            item.ClassId_0 = item.ClassId;
            item.SuperId = MainTable.GetFldValue<int>("SuperId", subtableIndex, false);
            item.SuperId_0 = item.SuperId;
            item.ClassName = MainTable.GetFldValue<string>("ClassName", subtableIndex, false);
            item.ClassName_0 = item.ClassName;
            item.OrdNum = MainTable.GetFldValue<int>("OrdNum", subtableIndex, false);
            item.OrdPath = MainTable.GetFldValue<string>("OrdPath", subtableIndex, false);
            item.Path = MainTable.GetFldValue<string>("Path", subtableIndex, false);
            item.FullName = MainTable.GetFldValue<string>("FullName", subtableIndex, false);
            item.CreTime = MainTable.GetFldValue<DateTime>("CreTime", subtableIndex, false);
            item.CreUid = MainTable.GetFldValue<int>("CreUId", subtableIndex, false);
            item.CreUName = MainTable.GetFldValue<string>("CreUName", subtableIndex, false);
            item.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", subtableIndex, false);
            item.UpdUid = MainTable.GetFldValue<int>("UpdUId", subtableIndex, false);
            item.UpdUName = MainTable.GetFldValue<string>("UpdUName", subtableIndex, false);
            item.OtherCanUpd = MainTable.GetFldValue<int>("OtherCanUpd", subtableIndex, false);

            item.SuperFullName = MainTable.GetFldValue<string>("SuperFullName", subtableIndex, false);
            return item;
        }

        /// <summary>
        /// Reads only the id, name and parent of one tree-view row, leaving every other field at
        /// its default.
        /// </summary>
        private ESTmpClass FromSubTable(int subtableIndex = 0)
        {
            BOTable subTable = this.SubTable("ES_v_TmpClassTree");
            ESTmpClass item = new ESTmpClass();
            item.ExistsInDB = true;
            item.ClassId = subTable.GetFldValue<int>("ClassId", subtableIndex, false);
            item.ClassId_0 = item.ClassId;
            item.ClassName = subTable.GetFldValue<string>("ClassName", subtableIndex, false);
            item.SuperId = subTable.GetFldValue<int>("SuperId", subtableIndex, false);

            return item;
        }

        /// <summary>
        /// Returns null both when the fetch reports failure and when no row has this ClassId, so
        /// callers cannot tell those two cases apart from the result alone.
        /// </summary>
        public ESTmpClass GetOne(int classId)
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("ClassId", classId, "=");
            bool ret = GetOne();
            if (!ret) return null;
            if (MainTable.RecordNum == 0)
            {
                return null;
            }

            ESTmpClass item = this.FromMainTable();
            return item;
        }


        /// <summary>
        /// Returns the classes reachable from a user's menu entries, or null after recording the
        /// error through SetErr. forDesign switches the join to the designer menu view.
        /// </summary>
        public ESTmpClasss GetTree(int userId, bool forDesign = false)
        {
            try
            {
                ClearValuesAndFilter();

                // distinct collapses classes matched by several menu rows. Ordering by Level and
                // then OrdNum places every parent before its children.
                string strSql = "select distinct t.ClassId,t.ClassName,t.SuperId,t.Level,t.OrdNum "
                    + "from ES_v_TmpClassTree t,ES_v_UserMenu m where t.ChildPath = m.MenuIdPath and m.userId = ? Order by t.Level,t.OrdNum ";
                if (forDesign)
                    strSql = "select distinct t.ClassId,t.ClassName,t.SuperId,t.Level,t.OrdNum "
                       + "from ES_v_TmpClassTree t,ES_v_DesignerMenu m where t.ChildPath = m.Path and m.userId = ? Order by t.Level,t.OrdNum ";
                // On PostgreSQL, Level is double-quoted in both the select list and the ORDER BY
                // clause, and the forDesign choice is applied again.
                if (this.DBMSType2 == DBMSTypes.Pgsql)
                {
                    strSql = "select distinct t.ClassId,t.ClassName,t.SuperId,t.\"Level\",t.OrdNum "
                        + "from ES_v_TmpClassTree t,ES_v_UserMenu m where t.ChildPath = m.MenuIdPath and m.userId = ? Order by t.\"Level\",t.OrdNum ";
                    if (forDesign)
                        strSql = "select distinct t.ClassId,t.ClassName,t.SuperId,t.\"Level\",t.OrdNum "
                           + "from ES_v_TmpClassTree t,ES_v_DesignerMenu m where t.ChildPath = m.Path and m.userId = ? Order by t.\"Level\",t.OrdNum ";
                }
                cESParams argParam = new cESParams();
                DBHelper.SetCol(ref argParam, "userId", userId, ESDataTypes.Int32, false);
                IESRecordset rst = null;

                ESTmpClasss items = new ESTmpClasss();
                rst = this.m_oDba.ExecQuery(strSql, argParam);
                // Only ClassId, ClassName and SuperId are copied; Level and OrdNum are selected
                // just so the query can sort on them.
                while (!(rst.eof))
                {
                    ESTmpClass item = new ESTmpClass();
                    item.ExistsInDB = true;

                    item.ClassId = rst.get_fieldsInt("ClassId");
                    item.ClassId_0 = item.ClassId;
                    item.ClassName = rst.get_fieldsText("ClassName");
                    item.SuperId = rst.get_fieldsInt("SuperId");

                    // Items are keyed by the ClassId text, for example "42", so each class appears
                    // under a single key.
                    items.Add(item.ClassId.ToString(), item);
                    rst.MoveNext();
                }
                return items;
            }
            catch (Exception exp)
            {
                this.SetErr(exp);
                return null;
            }
            finally
            {
                // EndTrans runs with false on every exit path, including after an exception.
                this.EndTrans(false);
            }
        }


        /// <summary>
        /// Resolves a comma-separated class path such as "A,B,C" to a ClassId, creating through
        /// AddItem any trailing levels that have no stored row yet. An empty or null path returns
        /// 0.
        /// </summary>
        internal int GetClassIdByFullName(string fullName)
        {
            if (string.IsNullOrEmpty(fullName)) return 0;

            ClearValuesAndFilter();
            cESParams argParam = new cESParams();
            DBHelper.SetCol(ref argParam, "fullName", fullName, ESDataTypes.String, false);

            // The row selected is one whose FullName is a prefix of the given path, taking the
            // highest Level first and then the longest name. Access concatenates with + while the
            // other database systems use CONCAT.
            string strSql = "select {3} * from ES_v_TmpClass where {0} like FullName+'%' ESCAPE ''''  order by {1} desc, {2} desc {4}";
            if (this.DBMSType2 != DBMSTypes.Access)
            {
                strSql = "select {3} * from ES_v_TmpClass where {0} like CONCAT(FullName,'%') ESCAPE ''''  order by {1} desc, {2} desc {4}";
            }
            // The placeholders take, in order: the parameter marker, the Level column bracketed
            // for the DBMS, the length function (length on PostgreSQL and MySQL, len elsewhere),
            // then "top 1" or MySQL's "limit 1" to keep a single row.
            strSql = string.Format(strSql,
                "?",
                SqlHelper.AddSquareBrackets("Level", this.DBMSType2),
                (this.DBMSType2 == DBMSTypes.Pgsql || this.DBMSType2 == DBMSTypes.Mysql) ? "length(FullName)" : "len(FullName)",
                (this.DBMSType2 == DBMSTypes.Mysql ? "" : "top 1"),
                (this.DBMSType2 == DBMSTypes.Mysql ? "limit 1" : ""));

            IESRecordset rst = this.m_oDba.ExecQuery(strSql, argParam);
            string s = "";
            int lastId = 0;
             if (!rst.eof)
            {

                s = rst.get_fieldsText("FullName");
                lastId = rst.get_fieldsInt("ClassId");
                // An exact FullName match means nothing has to be created, so the stored id is
                // returned at once.
                if (s == fullName)
                {
                    return lastId;
                }
            }
      
            // Prefixes are rebuilt one segment at a time, and only those longer than the matched
            // name s are created. For example, with "A,B,C" and a stored "A,B" with id 7 (length
            // 3), "A" (1) and "A,B" (3) are skipped, while "A,B,C" (5) creates class C under
            // SuperId 7. If nothing matched, s is empty and lastId is 0, so every segment is
            // created, starting at the root.
            string[] arr = fullName.Split(',');
            string name = "";
            ESTmpClass o = null;

            this.MainTable.ClearValues();
            int lvl = -1;

            for (int i = 0; i < arr.Length; i++)
            {
                if (i > 0) name = name + ",";
                name = name + arr[i];
                if (name.Length > s.Length)
                {
                    lvl++;
                    o = new ESTmpClass();
                    o.ClassName = arr[i];
                    o.SuperId = lastId;
                    // If an insert fails, the id of the deepest level already resolved is returned
                    // instead of the full path's id.
                    if (!AddItem(ref o)) return lastId;
                    // Each new class becomes the parent of the next segment.
                    lastId = o.ClassId;
                }
            }
            return o.ClassId;
        }

        /// <summary>
        /// Inserts x as the last child of its parent, writes the new ClassId and OrdNum back into
        /// x, and then runs the path procedure for the parent id.
        /// </summary>
        public bool AddItem(ref ESTmpClass x)
        {
            x.ClassId = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdTmpClass, 1);
            x.RefreshDesigner_(m_oConnState);
            this.ClearValues();
            // Siblings are found through a null parent when SuperId is 0, which matches how
            // ToMainTable stores root classes.
            if (x.SuperId == 0)
            {
                this.MainTable.SetFilter("SuperId", null, "is null");
            }
            else
            {
                this.MainTable.SetFilter("SuperId", x.SuperId, "=");
            }
            // Fetches at most one sibling row, the one with the highest OrdNum, by sorting on
            // OrdNum in descending order.
            if (!this.MainTable.GetList(true, "OrdNum", "OrdNum desc", false, 1))
            {
                SetErr(this.MainTable.ErrInfo);
                return false;
            }
            if (this.MainTable.RecordNum > 0)
            {
                // With siblings at OrdNum 1, 2 and 5, the new class gets 6. With no siblings, x
                // keeps the OrdNum it came with.
                x.OrdNum = this.MainTable.GetFldValue<int>("OrdNum", 0, false) + 1;
            }

            // ClearValues was applied before the sibling lookup, and staging the item only after
            // that lookup keeps the lookup's row from mixing with the insert.
            this.ToMainTable(x);
            Boolean tranFlag = false;
            try
            {
                this.BeginTrans(ref tranFlag);
                // Returning here still passes through the finally block, where EndTrans receives
                // the current tranFlag.
                if (!this.Add(true)) return (false);

                CLDBCommon.cESParams p;
                p = new CLDBCommon.cESParams();
                // The parent id is passed as the procedure argument; UpdateItem passes the class's
                // own id instead.
                p.SetInt(0, "id", x.SuperId);
                p.SetText(1, "splitChar", ",");
                string strSql = "exec ES_p_AdjustClassPath ?,?";
                // PostgreSQL takes the arguments in parentheses after exec, and MySQL uses call,
                // while the other systems use exec with bare arguments.
                if (this.m_oDba.DBMSType == DBMSTypes.Pgsql)
                {
                    strSql = "exec ES_p_AdjustClassPath (?,?)";
                }
                else if (this.m_oDba.DBMSType == DBMSTypes.Mysql)
                {
                    strSql = "call ES_p_AdjustClassPath (?,?)";
                }

                this.m_oDba.ExecSql(ref strSql, p);

                bool ret = this.CommitTrans(ref tranFlag);
                if (!ret) return false;

                // The log entry is written only after a successful commit.
                LogAction((int)ES_LogActionType.AddInfo, this.GetErrMsg((int)ES_LogActionType.AddInfo) + x.ClassName, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESTmpClass.AddItem: " + ex.Message, CESEnum_ErrType.Customed);
                this.RollbackTrans(ref tranFlag);
                return false;
            }
            finally
            {
                this.EndTrans(tranFlag);
            }
        }

        /// <summary>
        /// Saves an existing class, then runs the path procedure for that class's own id inside the
        /// same transaction.
        /// </summary>
        public bool UpdateItem(ref ESTmpClass x)
        {
            // Only an admin, the user with id 1, or the class's creator as recorded in x.CreUid
            // may update; anyone else gets the no-privilege error before anything is staged.
            if (!st.loginInfo.isAdmin && st.loginInfo .userId != 1 && x.CreUid != st.loginInfo.userId)
            {
                this.SetErr((int)ES_basicerrorno.No_privilege_to_update_tmpclass);
                return false;
            }
            x.RefreshDesigner_(m_oConnState);
            this.ClearValues();
            this.ToMainTable(x);

            Boolean tranFlag = false;
            try
            {
                this.BeginTrans(ref tranFlag);
                if (!this.Update(true)) return (false);

                CLDBCommon.cESParams p;
                p = new CLDBCommon.cESParams();
                p.SetInt(0, "id", x.ClassId);
                p.SetText(1, "splitChar", ",");
                string strSql = "exec ES_p_AdjustClassPath ?,?";
                if (this.m_oDba.DBMSType == DBMSTypes.Pgsql)
                {
                    strSql = "exec ES_p_AdjustClassPath (?,?)";
                }
                else if (this.m_oDba.DBMSType == DBMSTypes.Mysql)
                {
                    strSql = "call ES_p_AdjustClassPath (?,?)";
                }

                this.m_oDba.ExecSql(ref strSql, p);

                bool ret = this.CommitTrans(ref tranFlag);
                if (!ret) return false;
                LogAction((int)ES_LogActionType.UpdInfo, this.GetErrMsg((int)ES_LogActionType.UpdInfo) + x.ClassName, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESTmpClass.UpdateItem: " + ex.Message, CESEnum_ErrType.Customed);
                this.RollbackTrans(ref tranFlag);
                return false;
            }
            finally
            {
                this.EndTrans(tranFlag);
            }
        }

        /// <summary>
        /// Deletes one class after checking rights and that it has no child classes. An id with no
        /// row counts as success, so repeated deletes return true.
        /// </summary>
        public bool DeleteItem(int id)
        {
            this.ClearValuesAndFilter();

            this.MainTable.SetFilter("ClassId", id, "=");

            if (!this.MainTable.GetOne("ClassName,CreUid"))
            {
                this.SetErr(this.MainTable.ErrInfo);
                return false;
            }
            if (this.MainTable.RecordNum == 0)
            {
                return true;
            }
            int CreUid = this.MainTable.GetFldValue<int>("CreUid", 0);
            // This is the same rights rule as UpdateItem, but here the creator id comes from the
            // stored row rather than from a caller's object.
            if (!st.loginInfo.isAdmin && st.loginInfo .userId != 1 && CreUid != st.loginInfo.userId)
            {
                this.SetErr((int)ES_basicerrorno.No_privilege_to_delete_tmpclass);
                return false;
            }
            string className = this.MainTable.GetFldText("ClassName");

            // Child classes are any rows whose SuperId equals id. A class that still has children
            // is refused, so a subtree has to be removed from the leaves upward.
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("SuperId", id, "=");
            this.MainTable.GetList(false, "ClassId", "");
            if (this.MainTable.ErrNumber !=0)
            {
                this.SetErr((int)ES_basicerrorno.Tmpclass_NoExist, className);
                return false;
            }
            if (this.MainTable.RecordNum > 0)
            {
                this.SetErr((int)ES_basicerrorno.Tmpclass_HasChilds);
                return false;
            }

            bool tranFlag = false;
            try
            {
                // The filter is cleared and then set again because the child lookup above left a
                // SuperId filter on MainTable.
                this.ClearValuesAndFilter();
                this.BeginTrans(ref tranFlag);

                this.MainTable.SetFilter("ClassId", id, "=");


                if (!this.Delete(true, true, true)) return (false);

                bool ret = this.CommitTrans(ref tranFlag);
                if (ret)
                {
                    LogAction((int)ES_LogActionType.DelItem, this.GetErrMsg((int)ES_LogActionType.DelItem, className), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                }
                return ret;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESTmpClass.DeleteItem: " + ex.Message, CESEnum_ErrType.Customed);
                this.RollbackTrans(ref tranFlag);
                return false;
            }
            finally
            {
                this.EndTrans(tranFlag);
            }
        }

        /// <summary>
        /// Returns all classes ordered by Level and then OrdNum, or null on a read error. A nonzero
        /// superId limits the result using the Path text.
        /// </summary>
        public ESTmpClasss GetAll(int superId = 0)
        {
            this.ClearValuesAndFilter();
            if (superId != 0)
            {
                // For a superId of 12, the pattern is "%.12.%", which keeps rows whose Path
                // contains the segment ".12.".
                this.MainTable.SetFilter("Path", string.Format("%.{0}.%", superId), "like");
            }

            if (!this.MainTable.GetList(false, "", SqlHelper.AddSquareBrackets("Level,OrdNum", ',', DBMSType2)))
            {
                this.SetErr(this.MainTable.ErrInfo);
                return null;
            }
            ESTmpClasss items = new ESTmpClasss();
            ESTmpClass item = null;
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                item = FromMainTable(i);

                items.Add(item);
            }
            return items;
        }

        /// <summary>
        /// Renumbers the children listed in subIds by their position, then runs the path procedure
        /// for id in the same transaction. An empty list is a no-op that returns true.
        /// </summary>
        public bool UpdateSubOrder(int id, string subIds)
        {
            if (string.IsNullOrEmpty(subIds)) return true;
            this.ClearValuesAndFilter();
            string[] ids = subIds.Split(',');
            int subId = 0;
            for (int i = 0; i < ids.Length; i++)
            {
                // int.Parse throws on any non-numeric entry. Because this happens before the try
                // block, the exception propagates to the caller and no transaction is opened.
                subId = int.Parse(ids[i]);
                // Each listed child occupies MainTable row i and gets OrdNum i + 1, so "8,3,5"
                // gives 8 the value 1, 3 the value 2 and 5 the value 3.
                this.MainTable.SetFldValue("ClassId", subId, subId, i, null, Enum_FldValueState.normal, true, false);
                this.MainTable.SetFldValue("OrdNum", (i + 1), i, false, null, Enum_FldValueState.normal, true, false, true);

            }
            Boolean tranFlag = false;
            try
            {
                this.BeginTrans(ref tranFlag);
                // The column argument "OrdNum" is passed to Update2DB here together with -1 and an
                // empty string.
                if (!MainTable.Update2DB(-1, "", "OrdNum"))
                {
                    this.SetErr(this.MainTable.ErrInfo);
                    return false;
                }
                CLDBCommon.cESParams p;
                p = new CLDBCommon.cESParams();
                p.SetInt(0, "id", id);
                p.SetText(1, "splitChar", ",");
                string strSql = "exec ES_p_AdjustClassPath ?,?";
                if (this.m_oDba.DBMSType == DBMSTypes.Pgsql)
                {
                    strSql = "exec ES_p_AdjustClassPath (?,?)";
                }
                if (this.m_oDba.DBMSType == DBMSTypes.Mysql)
                {
                    strSql = "call ES_p_AdjustClassPath (?,?)";
                }

                this.m_oDba.ExecSql(ref strSql, p);

                bool ret = this.CommitTrans(ref tranFlag);
                if (!ret) return false;
                LogAction((int)ES_LogActionType.OrderItems, this.GetErrMsg((int)ES_LogActionType.OrderItems, subIds), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESTmpClassRepo.UpdateSubOrder: " + ex.Message, CESEnum_ErrType.Customed);
                this.RollbackTrans(ref tranFlag);
                return false;
            }
            finally
            {
                this.EndTrans(tranFlag);
            }
        }

        /// <summary>
        /// Checks the item against the other rows through MainTable.CheckUnique and records any
        /// failure through SetErr.
        /// </summary>
        public bool CheckUnique(ESTmpClass tmpClass)
        {
            this.ClearValuesAndFilter();

            // These three fields, each with its original value, cover the SuperId,ClassName key
            // from Init_ and the ClassId that identifies the row being checked.
            this.MainTable.SetFldValue("SuperId", tmpClass.SuperId, tmpClass.SuperId_0, 0);
            this.MainTable.SetFldValue("ClassName", tmpClass.ClassName, tmpClass.ClassName_0, 0);
            this.MainTable.SetFldValue("ClassId", tmpClass.ClassId, tmpClass.ClassId_0, 0);

            if (!this.MainTable.CheckUnique(0, false))
            {
                this.SetErr(this.MainTable.ErrInfo);
                return false;
            }
            return true;
        }
    }
}
