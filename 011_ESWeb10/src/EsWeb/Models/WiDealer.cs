/*
 * Loads the tables and fields that one workflow step asks a WeChat-side user to fill in, and
 * submits or sends back batches of work items. GetData drives the loading: _Init reads the step's
 * field rows and groups them into form tables held in m_oDts. It adds one default row per table
 * and fills system-variable fields from _GetSysVar, and _GetDropdown then fetches dropdown lists
 * for those fields into m_hDDs. The work-item id strings are only stored for callers to read back.
 * Bind supplies the connection state and connection that the loading and BatchSubmit use.
 */
using ESBasic;
using CLDBCommon;
using System.Data;
using System.Collections;
using System.Collections.Generic;
using System.Linq;


namespace EsWeb.Models
{
    /// <summary>
    /// 处理微信端批准事项者
    /// </summary>
    public class WiDealer : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        #region 变量
        /// <summary>
        /// Connection state used by the DBQry and repository queries; Bind replaces it.
        /// </summary>
        CESTypeConnState m_oSt = new CESTypeConnState();
        /// <summary>
        /// Connection passed to the EsWebCore calls for dropdowns and submission; Bind replaces it
        /// too.
        /// </summary>
        ConnInfo thisConn = new ConnInfo();

        /// <summary>
        /// Form tables keyed by DtName; _Init adds one per distinct RttId and never clears the
        /// dictionary first.
        /// </summary>
        private Dictionary<string, IESFormTable> m_oDts = new Dictionary<string, IESFormTable>();
        string m_sRtId = "";
        int m_iTid = 0;
        string m_sWiIds = "";
        string m_sRcIds = "";
        int m_iIsBack = 0;
        /// <summary>
        /// Cache from StdId to the current user's system-variable value, filled by _GetSysVar;
        /// m_bGotSysVar records that the load succeeded.
        /// </summary>
        Dictionary<int, string> m_hSysVar = new Dictionary<int, string>();
        bool m_bGotSysVar = false;
        /// <summary>
        /// Dropdown lists keyed by StdName, so fields that share a StdName share one list.
        /// </summary>
        Dictionary<string, ArrayList> m_hDDs = new Dictionary<string, ArrayList>();
        #endregion 变量 end

        #region 属性
        /// <summary>
        /// 下拉框的数据
        /// </summary>
        public Dictionary<string, ArrayList>    Dropdowns
        {
            get{return m_hDDs;}
        }

        /// <summary>
        /// 被抽取出来的表头数据, key：表名
        /// </summary>
        public Dictionary<string, IESFormTable> Tables
        {
            get { return m_oDts; }
        }

        /// <summary>
        /// 对应的预下达工作Id的字符串，“，”分隔
        /// </summary>
        public string WiIds
        {
            get { return m_sWiIds; }
        }
        /// <summary>
        /// 对应的工作项的Id的字符串，“，”分隔
        /// </summary>
        public string RcIds
        {
            get { return m_sRcIds; }
        }

        /// <summary>
        /// 当前工作流的Id
        /// </summary>
        public string    RtId
        {
            get{return m_sRtId;}
        }

        /// <summary>
        /// 当前步骤的Id
        /// </summary>
        public int    TaskId
        {
            get{return m_iTid;}
        }

        public int IsBack
        {
            get { return m_iIsBack; }
        }
        #endregion

        /// <summary>
        /// 设置Connection
        /// </summary>
        /// <param name="conn"></param>
        public void Bind(CESTypeConnState st, ConnInfo conn)
        {
            this.m_oSt = st;
            this.thisConn = conn;
        }

        /// <summary>
        /// 获取微信端工作事项待办事项数据
        /// </summary>
        /// <param name="rtId">工作流ID</param>
        /// <param name="tId">步骤ID</param>
        /// <param name="wiIds">预下达工作ID</param>
        /// <param name="rcIds">工作项ID</param>
        public void GetData(string rtId, int tId, string wiIds, string rcIds, int isBack)
        {
            this.m_sRtId = rtId;
            this.m_iTid = tId;
            // _Init must fill m_oDts before _GetDropdown walks it. The bool result is not checked,
            // so on failure the only sign is the error set by _Init, and Tables stays empty
            // because both failure exits come before any table is added.
            this._Init(rtId, tId);
            this._GetDropdown();

            this.m_sWiIds = wiIds;
            this.m_sRcIds = rcIds;
            this.m_iIsBack = isBack;
        }

        /// <summary>
        /// 初始化
        /// </summary>
        /// <param name="rtId">工作流Id，当与tId一起区分工作项，已区分出来的工作项可以为空</param>
        /// <param name="tId">步骤Id，当与rtId一起区分工作项，已区分出来的工作项可以为空</param>
        ///<returns>true=成功，false=失败</returns>
        private bool _Init(string rtId, int tId)
        {
            // Each row of the view describes one fillable field of the step, and rows with the
            // same RttId belong to one table.
            DBQry qry = new DBQry();
            qry.Connect(this.m_oSt);
            qry.SetTableName("ES_v_WxWftFld");
            qry.AddField("RtId");
            qry.AddField("TId");
            qry.AddField("RttId");
            qry.AddField("RtfId");
            qry.AddField("DtName");
            qry.AddField("FldName");
            qry.AddField("BaseType");
            qry.AddField("SpecialBaseType");
            qry.AddField("L");
            qry.AddField("StdName");
            qry.AddField("StdType");
            qry.AddField("StdId");
            qry.SetFilter("RtId", rtId);
            qry.SetFilter("TId", tId);
            // Sorting by RttId keeps all rows of a table next to each other, which the grouping
            // loop below depends on.
            qry.SetOrderFld("RttId", false);
            if (false == qry.GetList())
            {
                this.SetErr(qry.ErrInfo);
                return false;
            }
            // A step with no rows is treated as a failure, not as an empty form.
            if (qry.RecordNum == 0)
            {
                this.SetErr("工作流的这一步没有可填报的字段。");
                return false;
            }
            // The workflow's table definitions supply each field's NotNull flag, which is copied
            // into Required below.
            ESRtTableRepo tableRepo = new ESRtTableRepo();
            tableRepo.Connect(this.m_oSt);
            //包含这一步需填报的表格
            ESRtTables tables = tableRepo.GetAll(rtId, true, false, false, false);//只取有editmode，不取系统内置字段


            // A row whose RttId differs from the previous row opens a new table; starting at 0
            // makes the first row open one unless its RttId is 0.
            int oldTid = 0;
            int tid = 0;
            string dtName = "";
            IESFormTable ft = new MbFormTable();

            RtFld rtFld;
            
            for (int i = 0; i < qry.RecordNum; i++)
            {
                tid = qry.GetFldValue<int>("RttId", i);
                // Example: RttId values 7, 7, 5 give two tables, the first with two fields. A
                // DtName that appears under two different RttIds would make Dictionary.Add throw.
                if (tid != oldTid)
                {
                    dtName = qry.GetFldValue<string>("DtName", i);
                    ft = new MbFormTable();                   
                    ft.SetTable(tid, dtName);

                    this.m_oDts.Add(dtName, ft);

                    oldTid = tid;
                }
                // StdType 2 fields are skipped, but only after the table check, so a table whose
                // rows are all StdType 2 still appears with no fields.
                if (qry.GetFldValue<int>("StdType", i) == 2)
                {
                   continue;
                }

                rtFld = new RtFld();              
                rtFld.RtfId = qry.GetFldValue<int>("RtfId", i);
                rtFld.FldName = qry.GetFldValue<string>("FldName", i);
                rtFld.BaseType = (CESEnum_BaseType)qry.GetFldValue<int>("BaseType", i);
                // The alias is set to the field name itself.
                rtFld.FldAlias = qry.GetFldValue<string>("FldName", i);
                rtFld.StdType = qry.GetFldValue<int>("StdType", i);
                rtFld.StdId = qry.GetFldValue<int>("StdId", i);
                rtFld.StdName = qry.GetFldValue<string>("StdName", i);
                // SpecialBaseType and the StdType-derived input kind feed UiProp.Init, so StdType
                // 3 becomes a dropdown input, 4 a tree and 5 a list.
                rtFld.SpecialBaseType = (CESEnum_SpecialBaseType)qry.GetFldValue<int>("SpecialBaseType", i);
                //设置输入类型
                rtFld.UiProp.Init((int)rtFld.SpecialBaseType, this._GetInputDsTypeFromStdType(rtFld.StdType), rtFld.StdName, 0);
                //其它属性的设置
                rtFld.Required = (bool)tables.Item(dtName).Fields.Item(rtFld.FldName).NotNull;
                ft.AddField(rtFld);
            }
            // Every table gets one empty row at index 0, and the system-variable defaults are
            // written into that row.
            foreach (IESFormTable oneFt in this.m_oDts.Values)
            {
                ft = oneFt;
                //添加默认一行   
                ft.AddRow();
                //初始化默认时等于系统变量的字段值
                foreach (RtFld fld in ft.Flds().Where(x => x.StdType == 1))//具有系统变量的字段
                {
                    // Called once per field, but it only queries the database until a load
                    // succeeds; a variable with no value for this user leaves the field empty.
                    this._GetSysVar();
                    if (this.m_hSysVar.ContainsKey(fld.StdId))
                    {
                        ft.SetFldValue(this.m_hSysVar[fld.StdId], fld.RtfId, 0);
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// 获取当前sysvar值
        /// </summary>
        private void _GetSysVar()
        {
            // Once loaded, the values are reused for the life of the object.
            if (this.m_bGotSysVar)
            {
                return;
            }

            DBQry qry = new DBQry();
            qry.Connect(this.m_oSt);
            qry.SetTableName("ES_v_WxSysVar");
            qry.AddField("UserId");
            qry.AddField("StdId");
            qry.AddField("V");
            qry.SetFilter("UserId", this.m_oSt.loginInfo.userId);

            // On query failure the flag stays false, so the next call queries again; no error is
            // recorded.
            if (false == qry.GetList())
            {
                return ;
            }

            int stdid = 0;
            string v = "";
            for (int i = 0; i < qry.RecordNum; i++)
            {
                stdid = qry.GetFldValue<int>("StdId", i);
                v = qry.GetFldValue<string>("V", i);
                // If the view returns several rows for one StdId, the last one wins.
                if (false == this.m_hSysVar.ContainsKey(stdid))
                {
                    this.m_hSysVar.Add(stdid, v);
                }
                else
                {
                    this.m_hSysVar[stdid] = v;
                }
            }
            this.m_bGotSysVar = true;
        }


        /// <summary>
        /// 获取下拉框的数据
        /// </summary>
        private void _GetDropdown()
        {
            string key = "";
            int stdId = 0;
            ArrayList ar = null;

            foreach (IESFormTable tb in this.m_oDts.Values)
            {
                // Only StdType 3 fields get lists. The first field met for a StdName decides which
                // StdId is fetched, and later fields with that name reuse the same list.
                foreach (RtFld fld in tb.Flds().Where(x => x.StdType == 3))
                {
                    stdId = fld.StdId;
                    key = fld.StdName;
                    if (false == this.m_hDDs.ContainsKey(key))
                    {
                        ar = EsWebCore.GetDropdown(this.thisConn, stdId);
                        this.m_hDDs.Add(key, ar);
                    }

                }
            }
        }

        /// <summary>
        /// 输入数据集类型
        /// </summary>
        /// <param name="stdType"></param>
        /// <returns></returns>
        private int _GetInputDsTypeFromStdType(int stdType)
        {
            CESEnum_InputDsType e; 
            // Example: StdType 4 gives tree, while 1, 2 or any other value falls back to general.
            // The enum is returned as an int because UiProp.Init takes one.
            switch (stdType)
            {
                case 3: e = CESEnum_InputDsType.dropdown; break;
                case 4: e = CESEnum_InputDsType.tree; break;
                case 5: e = CESEnum_InputDsType.list; break;
                default: e = CESEnum_InputDsType.general; break;
            }
            return (int)e;
        }

        /// <summary>
        /// 批量提交批准事项者
        /// </summary>
        /// <param name="wiIds"></param>
        /// <param name="data"></param>
        /// <param name="rtId"></param>
        /// <param name="rcIds"></param>
        /// <returns></returns>
        public bool BatchSubmit(string wiIds, string data, string rtId, string rcIds, bool isBack)
        {

            int errCode = 0;
            string errInfo = "";

            // isBack chooses sending the items back instead of dealing them. Both paths take the
            // same arguments and report EsWebCore's error code and text as a customised error.
            if (isBack)
            {
                if (false == EsWebCore.BackWis(this.thisConn, wiIds, data, rtId, rcIds, ref errCode, ref errInfo))
                {
                    this.SetErr(errInfo, errCode, CESEnum_ErrType.Customed);
                    return false;
                }
                return true;
            }

            if (false == EsWebCore.DealWis(thisConn, wiIds, data, rtId, rcIds, ref errCode, ref errInfo))
            {
                this.SetErr(errInfo, errCode, CESEnum_ErrType.Customed);
                return false;
            }
            return true;
        }


    }
}
