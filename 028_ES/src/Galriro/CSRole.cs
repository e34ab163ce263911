/*
 * Maps role groups between an ESRoleGroup object and two tables: a main table holding the group id
 * and name, and a child table of group-role pairs linked by GId. Reading joins the child rows'
 * RoleId values into one comma-separated RoleIds string, and writing splits that string back into
 * child rows. The repository keeps one working object, reginBO. SetBO_ writes it into the tables
 * and GetBO_ fills it from the current record, so each lookup, CheckUnique and Save sets or reads
 * it around the base operations. New groups get an id from a system sequence before they are
 * added.
 */
using CLDBCommon;
using System;

namespace Galriro
{
    //角色信息
    public class ESRoleGroup : BOItem
    {
        //UI专用
        public int Id, Id_0;
        public string Name, Name_0;
        public string RoleIds;

        public ESRoleGroup()
        {
            // Id_0 and Name_0 hold the values as last loaded or saved; SetFlds_ passes them next
            // to the current values so a changed key or name can be told apart.
            Id = 0; Id_0 = 0;
            Name = "";
            Name_0 = "";
            RoleIds = "";
        }
        /// <summary>
        /// Called after Save so the next save compares against what was written; RoleIds has no
        /// such snapshot.
        /// </summary>
        internal override void RefreshByDB_()
        {
            Id_0 = Id;
            Name_0 = Name;
        }


    }
    public class ESRoleGroups : BOList<ESRoleGroup>
    {

    }

    public class ESRoleGroupRepo : BOSet
    {
        public ESRoleGroupRepo()
        {
            Init_();
        }

        /// <summary>
        /// Error codes are offsets from this base, so not_found is 55414.
        /// </summary>
        const int no_err_base = 55400;
        protected override void Init_()
        {

            SetMainTable("ES_RoleGroup");
            AddFldInMain("GId", ESDataTypes.Int, "", "", default, true);
            AddFldInMain("GName", ESDataTypes.String, "", "", 50);
            AddFldInMain("UpdTime", ESDataTypes.DateTime, "", "");


            MainTable.AddAk("GName", 0);



            // Child rows are tied to their group through GId, and the foreign key below deletes
            // them together with the group.
            AddSubTable("ES_GrpRole", "", "", "", true, Enum_SaveAction.add_upd);
            AddFldInSub("ES_GrpRole", "GId", ESDataTypes.Int, "", "", default, true);
            AddFldInSub("ES_GrpRole", "RoleId", ESDataTypes.Int, "", "", default, true);
            AddFldInSub("ES_GrpRole", "UpdTime", ESDataTypes.DateTime);


            AddFk("ES_GrpRole", "GId", "GId", Enum_DelAction.cascade);

        }

        protected override void GetBO_()
        {
            reginBO = CurrentRecToBO_(0, false);

        }


        /// <summary>
        /// With inCursor false, all child rows are taken as belonging to the one loaded group. With
        /// inCursor true, as in GetList, LocateInSubTable gives the comma-separated child row
        /// indexes for main record rec. For example, locs "3,4", with RoleId 7 and 9 in those rows,
        /// gives RoleIds "7,9".
        /// </summary>
        private ESRoleGroup CurrentRecToBO_(int rec = 0, bool inCursor = false)

        {
            ESRoleGroup q = new ESRoleGroup();
            q.ExistsInDB = true;
            q.Id = MainTable.GetFldValue<int>("GId", rec);
            q.Id_0 = q.Id;
            q.Name = MainTable.GetFldValue<string>("GName", rec);
            q.Name_0 = q.Name;
            var ssub = SubTable("ES_GrpRole");

            if (!inCursor)
            {

                for (int r = 0; r < ssub.RecordNum; r++)
                {
                    if (r > 0)
                    {
                        q.RoleIds += ",";
                    }

                    q.RoleIds += ssub.GetFldText("RoleId", r);


                }
            }
            else
            {
                var locs = LocateInSubTable("ES_GrpRole", rec);
                // An empty result means the group has no roles, and RoleIds stays "".
                if (locs != "")
                {
                    for (int r = 0; r < locs.Split(',').Length; r++)
                    {
                        if (r > 0)
                        {
                            q.RoleIds += ",";
                        }

                        q.RoleIds += ssub.GetFldText("RoleId", int.Parse(locs.Split(',')[r]));


                    }
                }

            }

            return q;

        }

        protected override void SetBO_()
        {

            SetFlds_(reginBO, 0);
        }


        /// <summary>
        /// Values are cleared first, so only this object's data is in the tables. RoleIds "5,8"
        /// becomes child rows 0 and 1, each carrying the group's Id. An empty RoleIds writes no
        /// child rows, and a non-numeric entry makes int.Parse throw.
        /// </summary>
        private void SetFlds_(ESRoleGroup x, int rec = 0)
        {
            ClearValues();


            MainTable.SetFldValue("GId", x.Id, x.Id_0, rec);
            MainTable.SetFldValue("GName", x.Name, x.Name_0, rec);
            if (x.RoleIds != "")
            {
                var ss = SubTable("ES_GrpRole");
                string[] roleIds = x.RoleIds.Split(',');
                for (int r = 0; r < roleIds.Length; r++)
                {
                    ss.SetFldValue("GId", x.Id, r, false, null, Enum_FldValueState.normal, true, false, true);
                    ss.SetFldValue("RoleId", int.Parse(roleIds[r]), r, false, null, Enum_FldValueState.normal, true, false, true);
                }

            }

        }

        private ESRoleGroup reginBO = new ESRoleGroup();

        /// <summary>
        /// Returns null either when the base query fails or when no record matches; only the second
        /// case sets not_found here.
        /// </summary>
        private ESRoleGroup GetOne_()
        {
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
        public ESRoleGroup GetOne(int id)
        {

            ClearValues();
            // Clearing first keeps a filter from an earlier lookup from narrowing this one.
            MainTable.ClearFilter();
            MainTable.SetFilter("GId", id);
            return GetOne_();
        }

        public ESRoleGroup GetOne(string name)
        {

            ClearValues();
            MainTable.ClearFilter();
            MainTable.SetFilter("GName", name);
            return GetOne_();

        }

        /// <summary>
        /// Loads x into the tables through the working object, then copies the main table's error
        /// so msg can report it.
        /// </summary>
        public bool CheckUnique(ESRoleGroup x, ref string msg)
        {
            reginBO = x;
            SetBO_();
            bool b = MainTable.CheckUnique();
            if (!b)
            {
                m_err = MainTable.ErrInfo;
                msg = m_err.ErrDescription;
            }
            return b;
        }
        public bool Delete(int id = 0)
        {

            bool b = false;
            // Id 0 deletes using whatever filter and values are already set; any other id filters
            // on GId first.
            if (id == 0)
            {
                b = Delete(false);
            }
            else
            {
                MainTable.ClearFilter();
                MainTable.SetFilter("GId", id);

                b = Delete(true);
            }


            return b;
        }
        public bool Save(ESRoleGroup x)
        {

            try
            {
                // A group counts as new when its Id is zero or it was never loaded. In that case
                // it always takes a freshly issued id, even if Id was nonzero.
                bool isAdd = x.Id == 0 || !x.ExistsInDB;
                if (isAdd)
                {
                    var nid = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdGroupId, 1);
                    x.Id = nid;
                }

                reginBO = x;

                SetBO_();


                bool b1 = false;

                if (isAdd)
                {
                    b1 = Add(true);

                }
                else

                {

                    b1 = Update(true);

                }

                // The snapshot is refreshed whether Add or Update succeeded or not.
                x.RefreshByDB_();
                return b1;


            }
            catch (Exception e1)
            {
                SetErr(e1);
                return false;
            }


        }

        /// <summary>
        /// Returns null when the query fails. Groups are keyed by Name, and each record's roles
        /// come from the cursor branch of CurrentRecToBO_.
        /// </summary>
        public ESRoleGroups GetList()
        {
            ESRoleGroups x = new ESRoleGroups();

            bool b = GetList(true);

            if (!b)
            {
                return null;
            }
            var y = new ESRoleGroup();

            for (int r = 0; r < MainTable.RecordNum; r++)
            {
                y = CurrentRecToBO_(r, true);

                x.Add(y.Name, y);
            }

            return x;
        }


        enum enumErr
        {
            Undefined = -1,
            not_found = no_err_base + 14,

        }
    }

    /// <summary>
    /// Holds one session's login, user, app and token details; its RefreshByDB_ keeps no snapshot.
    /// </summary>
    public class CESType_Session : BOItem
    {
        public string Id = "";
        public DateTime BeginTime;
        public string Computer = "";
        public string Ip = "";
        public int AppId;
        public string AppAlias = "";
        public string AppName = "";
        public int UserId;
        public string UserLogin = "";
        public string UserName = "";
        public int AgentId;
        public string AgentName = "";
        public string ModuName = "";
        public string Db = "";
        public DateTime LastActTime;
        public CESEnum_LoginType LoginType;
        public string LoginTypeDesc = "";
        public string OpenId;
        public string AuthToken;
        public DateTime AuthTokenExpire;


        public string DeptFullName = "";
        public string RoleNames = "";
        public string ServerName;

        internal override void RefreshByDB_()
        {

        }
    }

    public class ESSessions : BOList<CESType_Session>
    {


    }
}
