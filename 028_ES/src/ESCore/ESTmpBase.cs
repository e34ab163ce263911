/*
 * Defines the template business object set (main table ES_Tmp, sub-tables ES_v_TmpRef and ES_Acl),
 * a flat permission record and a keyed list of those records. ESTmpBase declares its schema in
 * Init_, which the constructor runs. Each operation then follows the same order: clear values and
 * filters, set filters, load with GetList, change fields in memory, and write back with Update2DB.
 * RefreshVer raises Ver on templates matched through the reference sub-table. GetFuncCfgCompResult
 * recompiles ACL authorization expressions, and GetRuleCompResult recompiles template lock,
 * lock-delete and hide expressions. Both compile methods record each expression's dependencies
 * through an ESDataRef joined to this set's database access object.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using CLDBCommon;
using ICSharpCode.SharpZipLib.Zip;


namespace ESCore
{
    /// <summary>
    /// Flat in-memory form of one ACL entry; its fields mirror ES_Acl columns declared in Init_,
    /// except that the permission columns are bools here while ES_Acl stores them as ints.
    /// </summary>
    class ESTempObject
    {
        public int AuthId;
        public int ObjId;
        public int AuthBy;
        public string RtId = "";
        public int RoleId;
        public string RoleName = "";
        public int DeptScope;
        public string DeptIds = "";
        public string FillFlds = "";

        public bool R;
        public bool Export;
        public bool C;
        public bool U;
        public bool D;
        public bool PartInProc;
        public bool FillBySub;
        public bool FillBySuper;
        public bool SelfUpd;
        public bool Prt;
        public bool SaveLocal;
        public bool Lock;
        public bool Unlock;

        public CESEnum_TmpReadScope ReadScope;

        public bool InitData;
        public bool DeleteDetails;
        public bool InitPic;

        public string ExpDesc = "";
        public string ExpSpec = "";
        public string ExpDts = "";
        public string ExpJoinCond = "";
        public string HiddenFlds = "";

        public bool CreateWord;
    }

    /// <summary>
    /// List of ACL entries keyed by a composite string, so entries differing in any key part are
    /// stored separately.
    /// </summary>
    class ESTempObjectList : BOList<ESTempObject>
    {
        public void Add( ESTempObject oTempObj )
        {
            // Key parts are ObjId, RoleId, DeptScope, DeptIds, AuthBy and ReadScope, joined by
            // "|". For example, ObjId 5, RoleId 2, DeptScope 1, DeptIds "3,4" and AuthBy 0 give
            // "5|2|1|3,4|0|" followed by ReadScope's enum text. The permission flags are not part
            // of the key.
            string sKey = string.Format( "{0}|{1}|{2}|{3}|{4}|{5}", oTempObj.ObjId, oTempObj.RoleId, oTempObj.DeptScope, oTempObj.DeptIds, oTempObj.AuthBy, oTempObj.ReadScope );
            Add( sKey, oTempObj );
        }
    }

    class ESTmpBase : BOSet
    {
        public ESTmpBase()
        {
            // The schema must be declared here before any filter or GetList call, because those
            // calls address the tables and fields by name.
            Init_();
        }

        protected override void Init_()
        {
            SetMainTable( "ES_Tmp", "", "", "", "", "" );
            // RtId is the only main-table field declared with the sixth argument true. It is also
            // the key that GetRuleCompResult passes to Update2DB and the column ES_v_TmpRef links
            // on.
            AddFldInMain( "RtId",	ESDataTypes.eString,  "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "Ver", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "ObjId", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true );

            // Three expression groups (lock, lock-delete, hide) share one layout: an If...ByExp
            // flag, the expression text, its compiled spec, a depends-on-date flag, a Dts list and
            // a join condition. GetRuleCompResult reads and rewrites exactly these columns.
            AddFldInMain( "IfLockByExp", ESDataTypes.eInt, GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "LockExpText", ESDataTypes.eString, GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), "", 2000, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "LockExpSpec", ESDataTypes.eString, GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), "", 2000, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "LockDependDate", ESDataTypes.eInt, GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "LockDts", ESDataTypes.eString, "", "", 1000, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "LockJoinCond", ESDataTypes.eString, "", "", 4000, false, CESEnum_SysId.none, false, "", "", 0, false, true );

            AddFldInMain( "IfLockDeleteByExp", ESDataTypes.eInt, GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "LockDeleteExpText", ESDataTypes.eString, GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), "", 2000, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "LockDeleteExpSpec", ESDataTypes.eString, GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), "", 2000, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "LockDeleteDependDate", ESDataTypes.eInt, GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "LockDeleteDts", ESDataTypes.eString, "", "", 1000, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "LockDeleteJoinCond", ESDataTypes.eString, "", "", 4000, false, CESEnum_SysId.none, false, "", "", 0, false, true );

            AddFldInMain( "UpdTime", ESDataTypes.eDateTime, GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true );

            AddFldInMain( "IfHidByExp", ESDataTypes.eInt, GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "HidExpText", ESDataTypes.eString, GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), "", 2000, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "HidExpSpec", ESDataTypes.eString, GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), "", 2000, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "HidDependDate", ESDataTypes.eInt, GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "HidDts", ESDataTypes.eString, "", "", 1000, false, CESEnum_SysId.none, false, "", "", 0, false, true );
            AddFldInMain( "HidJoinCond", ESDataTypes.eString, "", "", 4000, false, CESEnum_SysId.none, false, "", "", 0, false, true );

            // Reference rows tie a template's RtId to something it depends on (DependOnType and
            // DependOnId); RefreshVer filters on these two columns.
            AddSubTable( "ES_v_TmpRef" );
            AddFldInSub( "ES_v_TmpRef", "RtId", ESDataTypes.eString,"", "", 0, false, CESEnum_SysId.none,false,"",true );
            AddFldInSub( "ES_v_TmpRef", "DependOnType", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_v_TmpRef", "DependOnId", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFk("ES_v_TmpRef", "RtId", "RtId");

            // ACL rows belong to a template by ObjId; AuthId is the only field here declared with
            // the seventh argument true.
            AddSubTable( "ES_Acl" );
            AddFldInSub( "ES_Acl", "AuthId", ESDataTypes.eInt,"", "", 0, true, CESEnum_SysId.none,false,"",true );
            AddFldInSub( "ES_Acl", "ObjId", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "AuthBy", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "UserId", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "RoleId", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "DeptScope", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub("ES_Acl", "DeptIds", ESDataTypes.eString, "", "", 1000, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub( "ES_Acl", "R", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "Export", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "C", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "U",ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "D", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "ReadScope", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "PartInProc", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "FillBySub", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "FillBySuper", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "SelfUpd", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "Prt", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "SaveLocal", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "FillFlds", ESDataTypes.eString, "", "", 4000, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "HiddenFlds", ESDataTypes.eString, "", "", 4000, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "ByFlds", ESDataTypes.eString, "", "", 200, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "ExpDesc", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "ExpSpec", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "ExpDts", ESDataTypes.eString, "", "", 1000, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "ExpJoinCond", ESDataTypes.eString, "", "", 4000, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "Lock", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "Unlock", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "InitData", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "DeleteDetails", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "InitPic", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "CreateWord", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            AddFldInSub( "ES_Acl", "UpdTime",ESDataTypes.eDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true );
            // ACL rows are linked by ObjId with the cascade delete action.
            AddFk("ES_Acl", "ObjId", "ObjId", BOSet.Enum_DelAction.cascade);
        }

        /// <summary>
        /// 刷新当前表Ver字段
        /// </summary>
        /// <param name="RefType">调用类型</param>
        /// <param name="RefObj">调用类型Id</param>
        /// <returns></returns>
        public bool RefreshVer(Enum_DataRef_RefType RefType, string RefObj)
        {
            try
            {
                // Dependon方式
                ClearValuesAndFilter();
                // The filters go on the reference sub-table; the loop below then updates whatever
                // main rows GetList returns.
                BOTable oDepongOnTableRef = SubTable("ES_v_TmpRef");

                // RefType is stored as its integer value in DependOnType, so the enum cast must
                // match how reference rows were written.
                oDepongOnTableRef.SetFilter("DependOnType", (int)RefType);
                oDepongOnTableRef.SetFilter("DependOnId", RefObj);

                if (!GetList(false, false, "", false, "", "", false, false))
                {
                    return false;
                }

                for (int k = 0; k < MainTable.RecordNum; k++)
                {
                    // "Ver+1" is passed with the plainText state, so it is used as written text
                    // rather than as a literal value; a row stored with Ver 3 is meant to end at
                    // 4.
                    MainTable.SetFldValue("Ver", "Ver+1", k, false, null, Enum_FldValueState.plainText);
                }

                // Failure reports come from the table's ErrInfo and are returned as false, not
                // thrown.
                if (!MainTable.Update2DB(-1, "", ""))
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }
                return true;

            }
            catch (Exception ex)
            {
                // Any exception is turned into a customed error and a false return, so callers
                // only need to check the bool.
                SetErr("Error in ESTmpBase.RefreshVer: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }


        
        /// <summary>
        /// 取得功能配置规则ID列表中：1.正则表达式'授权条件'编译结果
        /// </summary>
        /// <param name="sAuthIdAry">功能配置规则ID列表</param>
        internal void GetFuncCfgCompResult( string sAuthIdAry, string sUserName = "", string sRoleName = "" )
        {
            // An empty or null id list returns at once, leaving filters and loaded data untouched.
            if (string.IsNullOrEmpty(sAuthIdAry))
                return;

            // Names are substituted into expressions only when at least one of the user name or
            // role name is given.
            bool bReplaceName = (!string.IsNullOrEmpty(sUserName) || !string.IsNullOrEmpty(sRoleName));

            ClearValuesAndFilter();
            BOTable oAclTable = SubTable("ES_Acl");
            // Only ACL rows whose ReadScope is 4 are loaded for compilation.
            oAclTable.SetFilter("ReadScope", 4);

            // The list is comma separated and each part goes through int.Parse. "12,15,20" gives
            // an "in" filter on 12 with 15 and 20 appended, while an empty part such as in
            // "12,,20" throws FormatException.
            string[] asAuthId = sAuthIdAry.Split(',');
            oAclTable.SetFilter("AuthId", int.Parse(asAuthId[0]), "in");
            for (int i = 1; i < asAuthId.Length; i++)
            {
                oAclTable.AddValue2Filter("AuthId", int.Parse(asAuthId[i]));                
            }

            // The main rows are loaded with only ObjId and RtId along with ES_Acl; a failed load
            // throws with this set's ErrInfo.
            if (!GetList(false, false, "", false, "ObjId,RtId", "ES_Acl"))
                ThrowError(ErrInfo);

            if (MainTable.RecordNum == 0)
                return;

            // Maps each loaded template's ObjId to its RtId. Dictionary.Add throws
            // ArgumentException if two main rows share an ObjId.
            Dictionary<int, string> objmap = new Dictionary<int, string>();
            string rtid = "";
            int objid = 0;
            for (int j = 0; j < MainTable.RecordNum; j++) 
            {                
                objid = MainTable.GetFldValue<int>("ObjId", j);
                rtid = MainTable.GetFldValue<string>("RtId", j);
                objmap.Add(objid,rtid);
            }
            ESDataRef oRef = new ESDataRef();
            oRef.JoinTrans(m_oDba);
            cRuleSelectRcId oRuleRcId = new cRuleSelectRcId();

            int iAuthId = 0;
            string rtId = "";
            string sFilter = "";
            string sDts = "";
            string sJoin = "";
            string sExpRes = "";
            for (int k=0;k<oAclTable.RecordNum;k++)
            {
                iAuthId = oAclTable.GetFldValue<int>("AuthId", k);
                objid = oAclTable.GetFldValue<int>("ObjId", k);
                // The indexer throws KeyNotFoundException when an ACL row's ObjId is not among the
                // loaded main rows.
                rtId = objmap[objid];
                sFilter = oAclTable.GetFldText("ExpDesc", k);
                sDts = oAclTable.GetFldText("ExpDts", k);
                sJoin = oAclTable.GetFldText("ExpJoinCond", k);
                // Rows with an empty ExpDesc are skipped and keep their stored spec, Dts and join
                // condition.
                if (!string.IsNullOrEmpty(sFilter))
                {
                    if (bReplaceName)
                    {
                        // The name-substituted text is also written back to ExpDesc, so the saved
                        // description matches what was compiled.
                        sFilter = RulePubFunc.ReplaceNameInExpr(sFilter, sUserName, sRoleName);
                        oAclTable.SetFldValue("ExpDesc", sFilter, k);
                    }

                    oRuleRcId.RtId = rtId;
                    oRuleRcId.FilterCond = sFilter;
                    oRuleRcId.Dts = sDts;
                    oRuleRcId.JoinCond = sJoin ;
                    
                    // An empty result marks a failed compile and raises the compiler's ErrInfo,
                    // which stops the loop before anything is saved.
                    sExpRes = oRuleRcId.GetSpecXml(m_oConnState, sUserName, sRoleName, true);
                    if (string.IsNullOrEmpty(sExpRes))
                        ThrowError(oRuleRcId.ErrInfo);
                    // The compiler may rewrite Dts and JoinCond, so the stored values are taken
                    // back from it rather than from the inputs.
                    oAclTable.SetFldValue("ExpDts", oRuleRcId.Dts, k);
                    oAclTable.SetFldValue("ExpJoinCond", oRuleRcId.JoinCond, k);
                    oAclTable.SetFldValue("ExpSpec", sExpRes, k);

                    // The dependencies found while compiling are recorded under the custom-query
                    // reference type, keyed by the AuthId text and tagged with the template's
                    // RtId.
                    oRef.SetDataRef(Enum_DataRef_RefType.eRefInCustomQry, iAuthId.ToString(), oRuleRcId.Rela.RelaRtts, oRuleRcId.Rela.RelaRtfs, oRuleRcId.Rela.RelaDataTables, oRuleRcId.Rela.RelaDataFields, rtId);                   
                }
            }
            // Only the four expression columns are written, so permission flags loaded with the
            // rows are not saved by this call.
            if (!oAclTable.Update2DB(-1, "", "ExpDesc,ExpSpec,ExpDts,ExpJoinCond"))
                ThrowError(oAclTable.ErrInfo);
        }



        /// <summary>
        /// 依据表达式内容，取得被编译子表达式
        /// </summary>
        /// <param name="RtIds">规则ID列表</param>
        internal void GetRuleCompResult( string RtIds , string sUserName = "", string sRoleName = "")
        {
            // An empty or null list returns at once; here the ids stay strings and are not parsed.
            if (string.IsNullOrEmpty(RtIds))
                return;

            ClearValuesAndFilter();

            string[] asRtId = RtIds.Split(',');
            // The first RtId opens an "in" filter and the rest are appended, so "A,B" loads
            // templates A and B.
            MainTable.SetFilter("RtId", asRtId[0], "in");
            for (int i = 1; i < asRtId.Length; i++)
            {
                MainTable.AddValue2Filter("RtId", asRtId[i]);                
            }

            // The select list is the flags plus every expression column. The same expression list
            // is reused for the update, so a column left out of it would be neither loaded nor
            // saved.
            string sSelFldList = "RtId,IfLockByExp,IfLockDeleteByExp,IfHidByExp";
            string sSetAllFldList = "LockExpText,LockExpSpec,LockDependDate,LockDts,LockJoinCond,LockDeleteExpText,LockDeleteExpSpec,LockDeleteDependDate,LockDeleteDts,LockDeleteJoinCond,HidExpText,HidJoinCond,HidDts,HidExpSpec,HidDependDate";
            if (!MainTable.GetList(false, sSelFldList + "," + sSetAllFldList))
                ThrowError(MainTable.ErrInfo);
            if (MainTable.RecordNum == 0)
                return;

            ESDataRef oRef = new ESDataRef();
            oRef.JoinTrans(m_oDba);
            // One compiler object is reused for every row and group. RtId, Usage, FilterCond, Dts
            // and JoinCond are reset before each compile, and Rela and TimeRelated are read right
            // after it, so nothing carries over between groups.
            cRuleChgFormState oRuleChgState = new cRuleChgFormState();

            string sExpRes = "";
            string sFilter = "";
            string sJoin = "";
            string sDts = "";
            string rtId = "";
            for (int j = 0; j < MainTable.RecordNum; j++)
            {
                //重新设置备份结果
                rtId = MainTable.GetFldText("RtId",j);
                oRuleChgState.RtId = rtId;

                // A group is compiled only when its flag equals 1; any other value leaves that
                // group's stored columns as loaded.
                if (MainTable.GetFldValue<int>("IfLockByExp", j) == 1)
                {
                    // 取得相应字段值
                    sFilter = MainTable.GetFldText("LockExpText",j);
                    sJoin = MainTable.GetFldText("LockJoinCond",j);
                    sDts = MainTable.GetFldText("LockDts",j);

                    // 编译获得结果
                    oRuleChgState.Usage = Enum_esExpUseFor.esLockExp;
                    oRuleChgState.FilterCond = sFilter;
                    oRuleChgState.Dts = sDts;
                    oRuleChgState.JoinCond = sJoin;
                    sExpRes = oRuleChgState._MakeRowForRuleSpec(m_oConnState,sUserName,sRoleName);
                    // An empty result means the compile failed; throwing here abandons the whole
                    // batch before Update2DB runs.
                    if (string.IsNullOrEmpty(sExpRes))
                        ThrowError(oRuleChgState.ErrInfo);

                    // 对冗余数据库表中数据修改
                    MainTable.SetFldValue("LockExpText", oRuleChgState.FilterCond, j);
                    MainTable.SetFldValue("LockJoinCond", oRuleChgState.JoinCond, j);
                    MainTable.SetFldValue("LockDts", oRuleChgState.Dts, j);
                    MainTable.SetFldValue("LockExpSpec", sExpRes, j);
                    // The depends-on-date column becomes 1 when the compiled expression is time
                    // related, otherwise 0.
                    MainTable.SetFldValue("LockDependDate", oRuleChgState.TimeRelated ? 1 : 0, j);
                    // Each group records its dependencies under its own reference type (lock,
                    // lock-delete or hide), keyed by the template RtId.
                    oRef.SetDataRef(Enum_DataRef_RefType.eRefInLockExp, rtId, oRuleChgState.Rela.RelaRtts, oRuleChgState.Rela.RelaRtfs, oRuleChgState.Rela.RelaDataTables, oRuleChgState.Rela.RelaDataFields);
                }

                if (MainTable.GetFldValue<int>("IfLockDeleteByExp", j) == 1)
                {
                    sFilter = MainTable.GetFldText("LockDeleteExpText", j);
                    sJoin = MainTable.GetFldText("LockDeleteJoinCond", j);
                    sDts = MainTable.GetFldText("LockDeleteDts", j);
                    // Same steps as the lock group, applied to the lock-delete columns.
                    oRuleChgState.Usage = Enum_esExpUseFor.eslockDeleteExp;
                    oRuleChgState.FilterCond = sFilter;
                    oRuleChgState.Dts = sDts;
                    oRuleChgState.JoinCond = sJoin;
                    sExpRes = oRuleChgState._MakeRowForRuleSpec(m_oConnState, sUserName, sRoleName);
                    if (string.IsNullOrEmpty(sExpRes))
                        ThrowError(oRuleChgState.ErrInfo);
                    MainTable.SetFldValue("LockDeleteExpText", oRuleChgState.FilterCond, j);
                    MainTable.SetFldValue("LockDeleteJoinCond", oRuleChgState.JoinCond, j);
                    MainTable.SetFldValue("LockDeleteDts", oRuleChgState.Dts, j);
                    MainTable.SetFldValue("LockDeleteExpSpec", sExpRes, j);
                    MainTable.SetFldValue("LockDeleteDependDate", oRuleChgState.TimeRelated ? 1 : 0, j);
                    oRef.SetDataRef(Enum_DataRef_RefType.eRefInLockDeleteExp, rtId, oRuleChgState.Rela.RelaRtts, oRuleChgState.Rela.RelaRtfs, oRuleChgState.Rela.RelaDataTables, oRuleChgState.Rela.RelaDataFields);
                }

                if (MainTable.GetFldValue<int>("IfHidByExp", j) == 1)
                {
                    sFilter = MainTable.GetFldText("HidExpText", j);
                    sJoin = MainTable.GetFldText("HidJoinCond", j);
                    sDts = MainTable.GetFldText("HidDts", j);
                    // Same steps again for the hide columns.
                    oRuleChgState.Usage = Enum_esExpUseFor.esHidExp;
                    oRuleChgState.FilterCond = sFilter;
                    oRuleChgState.Dts = sDts;
                    oRuleChgState.JoinCond = sJoin;
                    sExpRes = oRuleChgState._MakeRowForRuleSpec(m_oConnState, sUserName, sRoleName);
                    if (string.IsNullOrEmpty(sExpRes))
                        ThrowError(oRuleChgState.ErrInfo);
                    MainTable.SetFldValue("HidExpText", oRuleChgState.FilterCond, j);
                    MainTable.SetFldValue("HidJoinCond", oRuleChgState.JoinCond, j);
                    MainTable.SetFldValue("HidDts", oRuleChgState.Dts, j);                    
                    MainTable.SetFldValue("HidExpSpec", sExpRes, j);
                    MainTable.SetFldValue("HidDependDate", oRuleChgState.TimeRelated ? 1 : 0, j);
                    oRef.SetDataRef(Enum_DataRef_RefType.eRefInHidExp, rtId, oRuleChgState.Rela.RelaRtts, oRuleChgState.Rela.RelaRtfs, oRuleChgState.Rela.RelaDataTables, oRuleChgState.Rela.RelaDataFields);
                }
            }

            // The update is keyed by RtId and writes every expression column, including unchanged
            // ones of groups whose flag was not 1.
            if (!MainTable.Update2DB(-1, "RtId", sSetAllFldList))
                ThrowError(MainTable.ErrInfo);
        }
    }
}
