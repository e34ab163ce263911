/*
 * Loads form-table layouts for one rtId and task id, builds a form table per table id with its
 * fields, fills system-variable fields for the logged-in user, and caches dropdown items for
 * dropdown fields. BatchSubmit then sends work-item data through EsWebCore, either backward or
 * forward. Bind must run before GetData or BatchSubmit, because every query and call uses the
 * state and connection it stores. Results accumulate in instance dictionaries, so one instance
 * suits one GetData call. WxDepts fetches departments from a helper as a JSON array into a
 * dictionary keyed by id, and WxDept converts them to string form.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Web;

using ESBasic;
using ESBasic.ObjectManagement;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using CLDBCommon;
using ESWeb10.ESWeb10;

namespace ObmeNix.Models
{
    public class WiDealer : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        #region Members

        private CESTypeConnState m_oSt;
        private ESWeb10.ESWeb10.connInfo thisConn;

        /// <summary>
        /// Form tables keyed by table name, filled by _Init. Tables returns this same live
        /// dictionary, not a copy.
        /// </summary>
        private Dictionary<string, IESFormTable> m_oDts = new Dictionary<string, IESFormTable>();

        public Dictionary<string, IESFormTable> Tables
        {
            get { return m_oDts; }
        }



        private string m_sWiIds = "";
        public string WiIds
        {
            get { return m_sWiIds; }
        }

        private string m_sRcIds = "";
        public string RcIds
        {
            get { return m_sRcIds; }
        }

        private string m_sRtId = "";
        public string RtId
        {
            get { return m_sRtId; }
        }

        private int m_iTid;
        public int TaskId
        {
            get { return m_iTid; }
        }

        private int m_iIsBack = 0;
        public int IsBack
        {
            get { return m_iIsBack; }
        }

        /// <summary>
        /// System-variable values keyed by std id, loaded once per instance by _GetSysVar.
        /// </summary>
        private Dictionary<int, string> m_hSysVar = new Dictionary<int, string>();

        private bool m_bGotSysVar = false;

        /// <summary>
        /// Dropdown item lists keyed by std name rather than std id, so fields that share a name
        /// share the first list loaded.
        /// </summary>
        private Dictionary<string, ArrayList> m_hDDs = new Dictionary<string, ArrayList>();

        public Dictionary<string, ArrayList> Dropdowns
        {
            get { return m_hDDs; }
        }

        #endregion


        #region Methods

        /// <summary>
        /// Stores the state used for DBQry and repository calls and the connection used for
        /// EsWebCore calls; nothing is validated here.
        /// </summary>
        public void Bind(CESTypeConnState st, ESWeb10.ESWeb10.connInfo conn)
        {
            m_oSt = st;
            thisConn = conn;
        }




        public void GetData(string rtId, int tId, string wiIds, string rcIds, int isBack)
        {
            m_sRtId = rtId;
            m_iTid = tId;

            // An _Init failure is recorded through SetErr. _GetDropdown still runs over whatever
            // tables m_oDts holds by then.
            _Init(rtId, tId);
            _GetDropdown();


            m_sWiIds = wiIds;
            m_sRcIds = rcIds;
            m_iIsBack = isBack;
        }

        /// <summary>
        /// Reads one field-definition row per field, ordered so rows of the same table id lie
        /// together, and turns them into MbFormTable objects in m_oDts. Returns false and sets an
        /// error when the query fails or finds no rows.
        /// </summary>
        private bool _Init(string rtId, int tId)
        {
            DBQry q = new DBQry();
            q.Connect(m_oSt);
            q.SetTableName(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55390));
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55420), "", ESDataTypes.Int);
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55432), "", ESDataTypes.String);
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55442), "", ESDataTypes.String);
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55456), "", ESDataTypes.String);
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55470), "", ESDataTypes.Int);
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55486), "", ESDataTypes.Int);
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55504), "", ESDataTypes.String);
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55524), "", ESDataTypes.String);
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55558), "", ESDataTypes.String);
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55564), "", ESDataTypes.Int);
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55582), "", ESDataTypes.String);
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55600), "", ESDataTypes.String);
            q.SetFilter(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55614), rtId, eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55626), null);
            q.SetFilter(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55632), tId, eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55642), null);
            q.SetOrderFld(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55648), false);
            bool r;
            r = q.GetList();
            if (!r)
            {
                SetErr(q.ErrInfo);
                return false;
            }


            // No rows for this rtId and task id counts as an object-scope error, not an empty
            // success.
            if (q.RecordNum == 0)
            {
                SetErr(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55662), CESEnum_ErrType.ObjScope);
                return false;
            }

            int lastId = 0;
            int newTid = 0;


            // Table metadata for the rtId supplies each field's NotNull flag below.
            ESRtTableRepo tsRepo = new ESRtTableRepo();
            tsRepo.Connect(m_oSt);
            ESRtTables ts = tsRepo.GetAll(rtId);


            IESFormTable formTable = new MbFormTable();
            string rtName = "";
            // A new table starts whenever the table id differs from the previous row. Ids 5,5,7
            // give two tables; 5,7,5 would start a third table for id 5, and Dictionary.Add throws
            // if that name is already present. Since lastId starts at 0, a first row with id 0
            // adds its fields to the unregistered initial table.
            for (int index = 0; index < q.RecordNum; index++)
            {

                newTid = q.GetFldValue<int>(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55698), index);
                if (newTid != lastId)
                {
                    rtName = q.GetFldValue<string>(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55712), index);
                    formTable = new MbFormTable();
                    formTable.SetTable(newTid, rtName);
                    m_oDts.Add(rtName, formTable);

                    lastId = newTid;
                }

                // Button-type rows are skipped only after the table switch, so a table with only
                // button rows is still registered, with no fields.
                if (q.GetFldValue<int>(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55728), index) == (int)ESEnum_RtFldType.btnFld)
                {
                    continue;
                }


                RtFld fld = new RtFld();
                fld.RtfId = q.GetFldValue<int>(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55746), index);
                fld.FldName = q.GetFldValue<string>(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55760), index);
                fld.BaseType = (CESEnum_BaseType)q.GetFldValue<int>(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55778), index);
                fld.FldAlias = q.GetFldValue<string>(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55798), index);
                fld.StdType = q.GetFldValue<int>(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55816), index);
                fld.StdId = q.GetFldValue<int>(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55834), index);
                fld.StdName = q.GetFldValue<string>(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55848), index);

                // The input data-source type comes from StdType via _GetInputDsTypeFromStdType.
                fld.UiProp.Init((int)fld.SpecialBaseType, _GetInputDsTypeFromStdType(fld.StdType), fld.StdName);

                // Looks up metadata by table name and field name, so both must exist in ts for
                // this line to find the NotNull flag.
                fld.Required = ts.Item(rtName).Fields.Item(fld.FldName).NotNull;

                formTable.AddField(fld);
            }



            // formTable now refers to the table built last, so only that table gets a row and
            // system-variable values.
            formTable.AddRow();
            foreach (RtFld fld in formTable.Flds().Where(x => x.StdType == (int)CESEnum_StdFldType.SystemVar))
            {
                // Called once per system-variable field, but the m_bGotSysVar flag makes only the
                // first successful call query the database.
                _GetSysVar();
                if (m_hSysVar.ContainsKey(fld.StdId))
                {
                    formTable.SetFldValue(m_hSysVar[fld.StdId], fld.RtfId);
                }
            }


            return true;
        }

        /// <summary>
        /// Loads the current user's system variables into m_hSysVar, filtered by the user id in the
        /// login info.
        /// </summary>
        private void _GetSysVar()
        {
            if (m_bGotSysVar)
            {
                return;
            }

            DBQry q = new DBQry();
            q.Connect(m_oSt);
            q.SetTableName(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55866));
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55896), "", ESDataTypes.String);
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55912), "", ESDataTypes.String);
            q.AddField(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55926), "", ESDataTypes.Int);
            q.SetFilter(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55932), m_oSt.loginInfo.userId, eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55948), null);
            bool r;
            r = q.GetList();
            // On failure the flag stays false, so a later call retries the query.
            if (r == false)
            {
                return;
            }

            int stdid = 0;
            string varValue = "";
            for (int index = 0; index < q.RecordNum; index++)
            {
                stdid = q.GetFldValue<int>(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55954), index);
                varValue = q.GetFldValue<string>(eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55968), index);

                // With duplicate std ids, the later row's value wins.
                if (m_hSysVar.ContainsKey(stdid) == false)
                {
                    m_hSysVar.Add(stdid, varValue);
                }
                else
                {
                    m_hSysVar[stdid] = varValue;
                }
            }

            // Set only after a successful query, even if it returned zero rows.
            m_bGotSysVar = true;
        }


        /// <summary>
        /// Collects dropdown items for every dropdown-typed field across all loaded tables,
        /// fetching each std name's list from EsWebCore only once.
        /// </summary>
        private void _GetDropdown()
        {
            string stdName = "";
            int stdId = 0;
            ArrayList ddItems = null;
            foreach (IESFormTable vftable in m_oDts.Values)
            {
                foreach (RtFld fld in vftable.Flds().Where(x => x.StdType == (int)CESEnum_StdFldType.Dropdown))
                {
                    stdId = fld.StdId;
                    stdName = fld.StdName;
                    if (m_hDDs.ContainsKey(stdName) == false)
                    {
                        // Fetched by std id but cached by std name. A second field with the same
                        // name and a different id reuses this list.
                        ddItems = EsWebCore.GetDropdown(thisConn, stdId);

                        m_hDDs.Add(stdName, ddItems);
                    }
                }
            }

        }

        /// <summary>
        /// Maps a std type to an input data-source type. Dropdown, tree and list map to their
        /// counterparts; any other value, including unknown ones, maps to general.
        /// </summary>
        private int _GetInputDsTypeFromStdType(int stdType)
        {
            CESEnum_InputDsType dsType;
            switch (stdType)
            {
                case (int)CESEnum_EsSpecFormFld.dropdown:
                    {
                        dsType = CESEnum_InputDsType.dropdown;
                        break;
                    }
                case (int)CESEnum_EsSpecFormFld.tree:
                    {
                        dsType = CESEnum_InputDsType.tree;
                        break;
                    }
                case (int)CESEnum_EsSpecFormFld.list:
                    {
                        dsType = CESEnum_InputDsType.list;
                        break;
                    }
                default:
                    {
                        dsType = CESEnum_InputDsType.general;
                        break;
                    }
            }

            return (int)dsType;
        }

        /// <summary>
        /// Submits work items through EsWebCore using the values passed in, not the ones stored by
        /// GetData. isBack picks BackWis, otherwise DealWis. On failure, the returned code and text
        /// are stored as an error of type other and false is returned.
        /// </summary>
        public bool BatchSubmit(string wiIds, string data, string rtId, string rcIds, bool isBack)
        {
            int errCode = 0;
            string errInfo = "";
            if (isBack)
            {
                if (!EsWebCore.BackWis(thisConn, wiIds, data, rtId, rcIds, ref errCode, ref errInfo))
                {
                    SetErr(errInfo, errCode, CESEnum_ErrType.other);
                    return false;
                }
            }
            else
            {
                if (!EsWebCore.DealWis(thisConn, wiIds, data, rtId, rcIds, ref errCode, ref errInfo))
                {
                    SetErr(errInfo, errCode, CESEnum_ErrType.other);
                    return false;
                }
            }

            return true;
        }

        #endregion


    }

    public class WxDept
    {
        public int id { get; set; }
        public string name { get; set; }
        public int parentid { get; set; }
        public long order { get; set; }


        /// <summary>
        /// Converts numbers to strings for the server form. Zero id and zero order become null,
        /// while parentid is converted as is. For example, id 0, parentid 1, order 0 gives id null,
        /// parentid "1", order null.
        /// </summary>
        public WxDeptToServer ChangeToServer()
        {
            WxDeptToServer dept = new WxDeptToServer();
            dept.id = id != 0 ? id.ToString() : null;
            dept.name = name;
            dept.parentid = parentid.ToString();
            dept.order = order != 0 ? order.ToString() : null;
            return dept;
        }
    }

    public class WxDeptToServer
    {
        public string id { get; set; }
        public string name { get; set; }
        public string parentid { get; set; }
        public string order { get; set; }
    }

    /// <summary>
    /// Departments keyed by their id, with error details kept in ErrInfo instead of thrown for
    /// helper failures.
    /// </summary>
    public class WxDepts : Dictionary<int, WxDept>
    {
        private CESError m_oErrInfo;

        private CESTypeConnState m_st;

        /// <summary>
        /// Leaves m_st null, and GetAll reads m_st.db, so only the constructor taking a state suits
        /// GetAll.
        /// </summary>
        public WxDepts()
        {
            m_oErrInfo = new CESError();
        }
        public WxDepts(CESTypeConnState st)
        {
            m_oErrInfo = new CESError();

            m_st = st;
        }

        public CESError ErrInfo
        {
            get { return m_oErrInfo; }
        }

        /// <summary>
        /// Clears first, so after any failure the dictionary is empty and ErrInfo holds the reason.
        /// </summary>
        public void GetAll()
        {
            Clear();

            string corpSecret = "";
            // Without a helper the error text comes back here.
            var wxHelper = StateManager.GetWxHelper(m_st.db, ref corpSecret);
            if (wxHelper == null)
            {
                m_oErrInfo.SetError(-1, corpSecret, "", CESEnum_ErrType.NORMAL);
                return;
            }

            string depts = wxHelper.GetWxDepts();
            if (string.IsNullOrEmpty(depts))
            {
                // Replaces the error object with the helper's own, so callers read the helper's
                // error through ErrInfo.
                m_oErrInfo = wxHelper.ErrInfo;
                return;
            }

            // A specific reply text, distinct from an empty one, is reported as error -1 with its
            // own message.
            if (depts == eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55974))
            {
                m_oErrInfo.SetError(-1, eibMRcQ0Ks0IoRspGg.e4C95TCrIaf4yGe7oL.e6ehhpDAp(55982));
                return;
            }

            // JArray.Parse throws if the text is not a JSON array; that exception is not turned
            // into an ErrInfo entry.
            JArray depArr = JArray.Parse(depts);

            WxDept dept;
            foreach (var depJ in depArr)
            {
                dept = new WxDept();
                dept = depJ.ToObject<WxDept>();

                // Dictionary.Add throws on a repeated department id.
                Add(dept.id, dept);
            }
        }
    }
}
