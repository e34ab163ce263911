/*
 * Maps a template's field-configuration rows onto ESRtField objects and writes them back. The rows
 * are the ES_Rtfs table, read through the ES_v_Rtfs view, and their child rows for links,
 * controls, id-part bindings, signature settings and property bindings. Init_, run from the
 * constructor, declares the columns, sub tables and foreign keys. Read methods filter MainTable,
 * call GetList and turn each row into a field with ReadField, whose helpers scan the loaded sub
 * tables for rows with the same RtfId. Write methods fill MainTable and the sub tables through
 * SetMainValues and the Set* helpers and persist only named columns between BeginTrans,
 * CommitTrans and EndTrans. MainTable's values and filters are shared by all calls, so most
 * methods clear them first, and a GetRtfId or GetOne call midway replaces them; m_refExpOper is
 * re-joined by every Connect and JoinTrans overload so expression references use the same
 * connection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using ESBasic;
using ESBasic.ObjectManagement;
using CLDBCommon;


namespace ES.Data.ESDesigner.ESRepo
{
    /********************************  新架构、基于xml扩展点   2013.06.01  **************************************/
    //与表ES_Rtfs配套的Repository
    //其功能：对各种字段属性配置xml进行处理
    public class ESRtFieldRepo : BOSet
    {
        /// <summary>
        /// The base connection is made first because that call sets m_oDba. The reference helper is
        /// then joined to that accessor, so its SetDataRef writes share the connection and any open
        /// transaction.
        /// </summary>
        public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
        {
            base.Connect(st, otherDB, localDbKey);
            m_refExpOper.JoinTrans(m_oDba);
        }

        /// <summary>
        /// Same ordering as the other overload: the base accessor must be in place before
        /// m_refExpOper can join m_oDba.
        /// </summary>
        public void Connect(CLDBCommon.IDBAccessor dba)
        {
            base.Connect(dba);
            m_refExpOper.JoinTrans(m_oDba);
        }

        /// <summary>
        /// Local-connection variant. Once the base class has set up m_oDba, the reference helper is
        /// joined to it, as in the remote overloads.
        /// </summary>
        public void ConnectLocal(string key = "", string fileName = "")
        {
            base.ConnectLocal(key, fileName);
            m_refExpOper.JoinTrans(m_oDba);
        }

        /// <summary>
        /// Joins a transaction owned by another accessor. m_refExpOper follows it, so references
        /// recorded here are written inside that same transaction.
        /// </summary>
        public void JoinTrans(CLDBCommon.IDBAccessor dba)
        {
            base.JoinTrans(dba);
            m_refExpOper.JoinTrans(m_oDba);
        }

        /// <summary>
        /// Unlike the accessor overload, the reference helper is joined to the operator x itself
        /// rather than to m_oDba.
        /// </summary>
        public void JoinTrans(BaseDBOperator x)
        {
            base.JoinTrans(x);
            m_refExpOper.JoinTrans(x);
        }

        protected override void Init_()
        {
            // ES_Rtfs is paired with the ES_v_Rtfs view. The view supplies the columns that the
            // calls below mark with true as their eighth argument.
            SetMainTable("ES_Rtfs", "ES_v_Rtfs", "", "", "RtfNo", "");
            // Most writable columns below share this one display caption, taken from
            // Enum_DispName.ES_HomeInfo_Id.
            string idName = GetDisplayName(Enum_DispName.ES_HomeInfo_Id);

            // RtfId is the record id. ReadBaseProps reads it as fld.Id, and every lookup, update
            // and foreign key in this class keys on it.
            AddFldInMain("RtfId", CLDBCommon.ESDataTypes.esInt, idName, "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RtId", CLDBCommon.ESDataTypes.esString, idName, "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("SheetId", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FldId", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RttId", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("HeadMark", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

            //基础字段(来自视图)
            AddFldInMain("DataType", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            // This group, starting with DataType, passes true as the eighth argument, as does the
            // read-only group further down. ReadBaseProps reads these columns, but SetMainValues
            // writes only DataEncrypt and DataDecrypt among them.
            AddFldInMain("DtId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FldName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FldNo", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("BaseType", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("InnerType", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IsIdentity", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RealName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IfPk", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("PicType", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("L", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("D", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IsVirtual", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DataEncrypt", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DataDecrypt", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("TimeFmt", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

            // Snapshot of the column names registered so far, the base group from RtfId to
            // TimeFmt. LoadFields passes it to GetList when withCfgXml is true, so moving an
            // AddFldInMain call across this point changes which columns that load fetches.
            m_baseFldNames = MainTable.FldNames(EnumFldPrefix.none, false, false, false, false, "", false, false, false, false, false, true);
            // DtName is registered only in the read-only group below, yet ReadBaseProps needs it
            // for FullName and DBField.DtName, so it is appended here by hand.
            m_baseFldNames += ",DtName";

            // From here to DateAutoPopup are the configuration columns that ReadCfgProps and
            // ReadFpProps read and SetMainValues writes back.
            AddFldInMain("OccurNo", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RtfNo", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DataRng", CLDBCommon.ESDataTypes.esString, idName, "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Rf", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Rt", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Cf", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Ct", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IsIndex", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // FullName is stored here, up to 200 characters, and is also rebuilt by ReadBaseProps
            // from DtName and FldName. GetRtfIdsByFullNames filters on the stored value.
            AddFldInMain("FullName", CLDBCommon.ESDataTypes.esString, idName, "", 200, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("NotNull", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("NotNullCond", CLDBCommon.ESDataTypes.esString, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("NotNullCondSpec", CLDBCommon.ESDataTypes.esString, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("NotNullCondDistinct", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IfHidden", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("NoClear", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Locked", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FldAlias", CLDBCommon.ESDataTypes.esString, idName, "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FldPrompt", CLDBCommon.ESDataTypes.esString, idName, "", 1500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FillPrompt", CLDBCommon.ESDataTypes.esString, idName, "", 1500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("OrdNo", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("OrdType", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("GrpNo", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("GrpOrdType", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("GrpSortFlds", CLDBCommon.ESDataTypes.esString, idName, "", 4000, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Overprint", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("NotPrint", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IsFindFld", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("LogUpd", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IsMerge", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("MergeDependFld", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FldSpecial", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DataFormat", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DFApplyToStdList", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DispTotal", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("InputFingerPrint", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RtnTypeOnFpMatched", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RtnOnFpMatched", CLDBCommon.ESDataTypes.esString, idName, "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RtnOnFpMatchFail", CLDBCommon.ESDataTypes.esString, idName, "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("ScopeOfFpMatch", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RtfIdForFpMatch", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FldMeanForFpMatch", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FpTmpSource", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FpTmpDtId", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FpTmpFldId", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("ShowFldId", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("LinkType", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("LinkOpSpec", CLDBCommon.ESDataTypes.esString, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("StdType", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // TreeFilter is filled from the field's OpCondSpec by SetMainValues and SaveStds, and
            // rewritten in bulk by UpdateTreeFilters. It is the only main column whose fifteenth
            // argument is true.
            AddFldInMain("TreeFilter", CLDBCommon.ESDataTypes.esString, idName, "", 3000, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", true, false, false);
            // OpCondSpec carries the view flag. ReadCfgProps reads the field's OpCondSpec from
            // this column, while saves write that value into TreeFilter instead.
            AddFldInMain("OpCondSpec", CLDBCommon.ESDataTypes.esString, idName, "", 3000, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.esDateTime, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DateAutoPopup", CLDBCommon.ESDataTypes.esInt, idName, "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

            //只读字段(来自视图)
            AddFldInMain("SpecialBaseType", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            // Read-only view columns, read by ReadBaseProps (SpecialBaseType, DtRefName),
            // ReadFileProps and GetAutoValueFlds. Nothing in this class writes them.
            AddFldInMain("RtName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IsUrl", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FileSizeLimit", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FileExt", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Is2dBarcode", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IsSignature", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IsOCR", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("LocType", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IgnoreChar", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("AutoCompress", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DtId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DtName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DtRefName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("State", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Style", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("StdName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("StdBuiltInId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("StdValRefresh", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("AutoIdGen", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("StdMia", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            // Declares the pair RtId and FldId as an alternate key of the main table.
            MainTable.AddAk("RtId,FldId", 0);

            //链接
            AddSubTable("ES_RtfLink", "ES_v_RtfLink", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
            // ES_RtfLink holds one row per link target, read through ES_v_RtfLink and saved with
            // add_upd. ReadLinks and SetLinkValues move these columns; RtName is flagged like a
            // view column and SetLinkValues does not set it.
            AddFldInSub("ES_RtfLink", "RtfId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RtfLink", "No", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RtfLink", "RtId", CLDBCommon.ESDataTypes.esString, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RtfLink", "Url", CLDBCommon.ESDataTypes.esString, "", "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RtfLink", "Para", CLDBCommon.ESDataTypes.esString, "", "", 1000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RtfLink", "EditMode", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RtfLink", "LinkIgnoreFill", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RtfLink", "OpCond", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RtfLink", "CheckAuth", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RtfLink", "CloseOriCase", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RtfLink", "SaveOriCase", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RtfLink", "RtName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RtfLink", "UpdTime", CLDBCommon.ESDataTypes.esDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            // Deleting a field cascades to its link rows through this key.
            AddFk("ES_RtfLink", "RtfId", "RtfId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            //控件配置
            AddSubTable("ES_RTF_STD", "ES_v_RtfStd", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
            // One row per control attached to a field, keyed by StdId and RtfId; ReadStds and
            // SetStdValues map these columns to ESRtFldStd. The differently flagged columns near
            // the end come from the view, and of them only LinkRtName is also set by SetStdValues.
            AddFldInSub("ES_RTF_STD", "StdId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "RtfId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "No", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "OpCond", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "Filter", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "FilterSpec", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "FilterSpecListGrp", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "TreeSeparateFill", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "ListMultiSel", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "ListFill", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "AutoIdGen", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "NoBindNoId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "NewIdBindChg", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "StdValRefresh", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "FilterNoMatch", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "TreeRtnType", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "UseTypeOf2dBarcode", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "BarcodeMia", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "BarcodeContainFldName", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "DistinctFromSelf", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "CheckDescendant", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "StdMia", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "UpdTime", CLDBCommon.ESDataTypes.esDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "AutoPopup", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "LimitExpand", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "MergeFill", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "SeparatorChar", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "FillDirect", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "SortByNode", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "DropdownMode", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "LinkRtId", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "LinkRtName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "LinkType", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "StdName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "StdType", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "DtName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "RtId", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "RttId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "RtfNo", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFk("ES_RTF_STD", "RtfId", "RtfId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            //绑定
            AddSubTable("ES_RTF_IDBIND", "ES_v_RtfIdBind", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
            // Id-part bindings per control, keyed by StdId, RtfId and PartId, with BindRtfId
            // holding the bound RtfId. SetStdValues writes only StdId, RtfId, PartId, BindRtfId
            // and PartType; the remaining columns come from the view for ReadStds.
            AddFldInSub("ES_RTF_IDBIND", "StdId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_IDBIND", "RtfId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_IDBIND", "PartId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_IDBIND", "BindRtfId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_IDBIND", "No", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_IDBIND", "PartType", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_IDBIND", "SysVar", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_IDBIND", "YmdStyle", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_IDBIND", "FixText", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_IDBIND", "NumLen", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_IDBIND", "PartName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_IDBIND", "BindRtfName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_IDBIND", "BindRttId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_RTF_IDBIND", "UpdTime", CLDBCommon.ESDataTypes.esDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFk("ES_RTF_IDBIND", "RtfId", "RtfId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            //同一字段被多个域引用
            AddSubTable("ES_v_RtfMatchOnSameFld", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
            // Read-only view with save action none, listing fields that share a base field.
            // DeleteFields queries it to keep base fields and physical columns that are still in
            // use.
            AddFldInSub("ES_v_RtfMatchOnSameFld", "FldId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_v_RtfMatchOnSameFld", "FldName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_v_RtfMatchOnSameFld", "RtfId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_v_RtfMatchOnSameFld", "RtId1", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_v_RtfMatchOnSameFld", "RtName1", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

            // Foreign keys with no registered sub-table columns. They declare that deleting a
            // field cascades into ES_WftDataTrans (as target or source), ES_WftJointCond and
            // ES_WftFld rows that name its RtfId.
            AddFk("ES_WftDataTrans", "RtfId", "RtfIdTo", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            AddFk("ES_WftDataTrans", "RtfId", "RtfIdFrom", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            AddFk("ES_WftJointCond", "RtfId", "RtfId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            AddFk("ES_WftFld", "RtfId", "RtfId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            // One-to-one link to ES_AttchFld. The composite pair RtfId and RttId is matched to
            // BindRtfId and RttId there, again with cascading delete.
            AddSubTable("ES_AttchFld", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One, "", "");
            AddFk("ES_AttchFld", "RtfId,RttId", "BindRtfId,RttId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            //信息采集
            AddSubTable("ES_InfoCollectionPart", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
            // Lookup-only table of parts per information-collection standard.
            // GetInfoCollectionPart filters it by StdId, and save action none keeps it from being
            // written.
            AddFldInSub("ES_InfoCollectionPart", "StdId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_InfoCollectionPart", "PartId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_InfoCollectionPart", "PartName", CLDBCommon.ESDataTypes.esString, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_InfoCollectionPart", "No", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_InfoCollectionPart", "BaseType", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_InfoCollectionPart", "UpdTime", CLDBCommon.ESDataTypes.esDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

            //签名
            AddSubTable("ES_SignFld", "", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
            // Signature settings per field and control. SetStdValues writes them only for
            // stdSignature controls, and ReadStds reads them back.
            AddFldInSub("ES_SignFld", "RtfId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SignFld", "StdId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SignFld", "BindRtfIds", CLDBCommon.ESDataTypes.esString, "", "", 1000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SignFld", "UseSignPad", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SignFld", "UseHW", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SignFld", "Float", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SignFld", "Style", CLDBCommon.ESDataTypes.esString, "", "", 1000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_SignFld", "UpdTime", CLDBCommon.ESDataTypes.esDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFk("ES_SignFld", "RtfId", "RtfId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            //OCR
            AddSubTable("ES_OCRParts", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "PartId");
            // Lookup-only table of OCR parts per standard, read by GetOCRPart. PartId is passed as
            // the last AddSubTable argument.
            AddFldInSub("ES_OCRParts", "StdId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_OCRParts", "PartId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_OCRParts", "PartName", CLDBCommon.ESDataTypes.esString, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_OCRParts", "PartType", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

            //属性绑定
            AddSubTable("ES_Rtf_PropBind", "ES_v_Rtf_PropBind", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
            // Each property-binding row ties this field to BindRtfId with a FldPropType in Type.
            // BindRtfName comes from the view.
            AddFldInSub("ES_Rtf_PropBind", "RtfId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_Rtf_PropBind", "Type", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_Rtf_PropBind", "BindRtfId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_Rtf_PropBind", "BindRtfName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_Rtf_PropBind", "UpdTime", CLDBCommon.ESDataTypes.esDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            // Two foreign keys remove the row when its owning field is deleted and also when the
            // field it points at through BindRtfId is deleted.
            AddFk("ES_Rtf_PropBind", "RtfId", "RtfId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            AddFk("ES_Rtf_PropBind", "RtfId", "BindRtfId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
        }

        /// <summary>
        /// 从主表第rowIndex行构造字段
        /// </summary>
        private ESRtField ReadField(int rowIndex = 0, bool baseOnly = true)
        {
            // Loaded rows are flagged ExistsInDB on both the field and its DBField, which makes
            // Save take the update path. With baseOnly false the extra readers scan the in-memory
            // sub tables for this field's RtfId, so those tables must have been loaded by the
            // preceding GetList for the settings to appear.
            ESRtField fld = new ESRtField();
            fld.ExistsInDB = true;
            fld.DBField.ExistsInDB = true;
            ReadBaseProps(ref fld, rowIndex);
            if (!baseOnly)
            {
                ReadCfgProps(ref fld, rowIndex);
                ReadFileProps(ref fld, rowIndex);
                ReadFpProps(ref fld, rowIndex);
                ReadStds(ref fld);
                ReadLinks(ref fld);
                ReadPropBinds(ref fld);
            }
            return fld;
        }

        /// <summary>
        /// Reads identity and base-field columns from MainTable row rowIndex, so rowIndex must be
        /// below MainTable.RecordNum.
        /// </summary>
        private void ReadBaseProps(ref ESRtField fld, int rowIndex = 0)
        {
            fld.Id = MainTable.GetFldValue<int>("RtfId", rowIndex);
            // Id_0 keeps the loaded id. SetMainValues passes it together with the current id when
            // writing RtfId.
            fld.Id_0 = fld.Id;
            fld.RtId = MainTable.GetFldValue<string>("RtId", rowIndex);
            fld.SheetId = MainTable.GetFldValue<int>("SheetId", rowIndex);
            fld.RttId = MainTable.GetFldValue<int>("RttId", rowIndex);
            // FullName is rebuilt as table name, dot, field name, so DtName "Orders" and FldName
            // "Amount" give "Orders.Amount".
            fld.FullName = MainTable.GetFldValue<string>("DtName", rowIndex) + "." + MainTable.GetFldValue<string>("FldName", rowIndex);
            fld.HeadMark = MainTable.GetFldValue<int>("HeadMark", rowIndex);
            fld.Alias = MainTable.GetFldValue<string>("FldAlias", rowIndex);
            fld.BaseFldId = MainTable.GetFldValue<int>("FldId", rowIndex);
            // The base-field id also becomes DBField.Id_0, which SetMainValues passes alongside
            // BaseFldId when writing FldId.
            fld.DBField.Id_0 = fld.BaseFldId;
            fld.SpecialBaseType = (CESEnum_SpecialBaseType)MainTable.GetFldValue<int>("SpecialBaseType", rowIndex);

            ESDBField dbFld = fld.DBField;
            // The _0 copies record the loaded state so later code can compare against it.
            // EncryptChange and EncryptFields do so for the field-level flags set in ReadCfgProps.
            dbFld.IsVirtual = MainTable.GetFldValue<int>("IsVirtual", rowIndex) == 1;
            dbFld.IsVirtual_0 = dbFld.IsVirtual;
            dbFld.DataEncrypt = MainTable.GetFldValue<int>("DataEncrypt", rowIndex) == 1;
            dbFld.DataEncrypt_0 = dbFld.DataEncrypt;
            dbFld.DataDecrypt = MainTable.GetFldValue<int>("DataDecrypt", rowIndex) == 1;
            dbFld.DataDecrypt_0 = dbFld.DataDecrypt;
            dbFld.Id = MainTable.GetFldValue<int>("FldId", rowIndex);
            dbFld.DataType = MainTable.GetFldValue<string>("DataType", rowIndex);
            dbFld.DtId = MainTable.GetFldValue<int>("DtId", rowIndex);
            dbFld.DtName = MainTable.GetFldValue<string>("DtName", rowIndex);
            dbFld.DtRefName = MainTable.GetFldValue<string>("DtRefName", rowIndex);
            dbFld.Name = MainTable.GetFldValue<string>("FldName", rowIndex);
            dbFld.Name_0 = fld.Name;
            dbFld.BaseType = (CESEnum_BaseType)MainTable.GetFldValue<int>("BaseType", rowIndex);
            dbFld.InnerType = MainTable.GetFldValue<string>("InnerType", rowIndex);
            dbFld.InnerType_0 = fld.InnerType;
            dbFld.IsIdentity = MainTable.GetFldValue<int>("IsIdentity", rowIndex) == 1;
            dbFld.RealName = MainTable.GetFldValue<string>("RealName", rowIndex);
            dbFld.IsPk = MainTable.GetFldValue<int>("IfPk", rowIndex) == 1;
            dbFld.IsPk_0 = fld.IsPk;
            dbFld.PicType = MainTable.GetFldValue<string>("PicType", rowIndex);
            dbFld.L = MainTable.GetFldValue<int>("L", rowIndex);
            dbFld.No = MainTable.GetFldValue<int>("FldNo", rowIndex);
            fld.D = MainTable.GetFldValue<int>("D", rowIndex);
            fld.TimeFmt = (CESEnum_TimeFmt)MainTable.GetFldValue<int>("TimeFmt", rowIndex);
        }

        /// <summary>
        /// Reads display, validation, ordering and link settings. It runs only when ReadField is
        /// called with baseOnly false.
        /// </summary>
        private void ReadCfgProps(ref ESRtField fld, int rowIndex = 0)
        {
            fld.DataRng = MainTable.GetFldValue<string>("DataRng", rowIndex);
            fld.Rf = MainTable.GetFldValue<int>("Rf", rowIndex);
            fld.Rt = MainTable.GetFldValue<int>("Rt", rowIndex);
            fld.Cf = MainTable.GetFldValue<int>("Cf", rowIndex);
            fld.Ct = MainTable.GetFldValue<int>("Ct", rowIndex);
            // Integer flags are stored as 0 or 1 and read as true only when exactly 1, so any
            // other stored value reads as false.
            fld.NotNull = MainTable.GetFldValue<int>("NotNull", rowIndex) == 1;
            // The three not-null columns fill one NotNullCond object: the raw condition, its
            // generated spec and the distinct flag. SaveNotNullCond writes them back together.
            fld.NotNullCond.Cond = MainTable.GetFldValue<string>("NotNullCond", rowIndex);
            fld.NotNullCond.Spec = MainTable.GetFldValue<string>("NotNullCondSpec", rowIndex);
            fld.NotNullCond.Distinct = MainTable.GetFldValue<int>("NotNullCondDistinct", rowIndex) == 1;
            fld.Hidden = MainTable.GetFldValue<int>("IfHidden", rowIndex) == 1;
            fld.NoClear = MainTable.GetFldValue<int>("NoClear", rowIndex) == 1;
            fld.Locked = MainTable.GetFldValue<int>("Locked", rowIndex) == 1;
            fld.Prompt = MainTable.GetFldValue<string>("FldPrompt", rowIndex);
            fld.FillPrompt = MainTable.GetFldValue<string>("FillPrompt", rowIndex);
            fld.LinkType = (Enum_LinkType)MainTable.GetFldValue<int>("LinkType", rowIndex);
            // LinkOpSpec, the stored spec of the link conditions, becomes OpCondSpecLinkRt.
            // UpdateLinkOpSpecs and SaveLink regenerate it.
            fld.OpCondSpecLinkRt = MainTable.GetFldValue<string>("LinkOpSpec", rowIndex);
            // OpCondSpec is read from the view column of that name. CheckOpCond rebuilds it, and
            // saves store it into TreeFilter.
            fld.OpCondSpec = MainTable.GetFldValue<string>("OpCondSpec", rowIndex);
            fld.OverPrint = MainTable.GetFldValue<int>("Overprint", rowIndex) == 1;
            fld.NoPrint = MainTable.GetFldValue<int>("NotPrint", rowIndex) == 1;
            fld.IsMerge = MainTable.GetFldValue<int>("IsMerge", rowIndex) == 1;
            fld.MergeDependFld = MainTable.GetFldValue<int>("MergeDependFld", rowIndex);
            fld.DataFormat = MainTable.GetFldValue<string>("DataFormat", rowIndex);
            fld.DFApplyToStdList = MainTable.GetFldValue<int>("DFApplyToStdList", rowIndex) == 1;
            fld.DateAutoPopup = MainTable.GetFldValue<int>("DateAutoPopup", rowIndex) == 1;
            // Field-level encryption flags with their load-time copies. EncryptChange returns
            // early while DataEncrypt still equals DataEncrypt_0.
            fld.DataEncrypt = MainTable.GetFldValue<int>("DataEncrypt", rowIndex) == 1;
            fld.DataEncrypt_0 = fld.DataEncrypt;
            fld.DataDecrypt = MainTable.GetFldValue<int>("DataDecrypt", rowIndex) == 1;
            fld.DataDecrypt_0 = fld.DataDecrypt;
            // The field's position number comes from RtfNo, not from FldNo.
            fld.No = MainTable.GetFldValue<int>("RtfNo", rowIndex);
            fld.IsIndex = MainTable.GetFldValue<int>("IsIndex", rowIndex) == 1;
            fld.OrdNo = MainTable.GetFldValue<int>("OrdNo", rowIndex);
            fld.OrdType = (CESEnum_OrdType)MainTable.GetFldValue<int>("OrdType", rowIndex);
            fld.GrpNo = MainTable.GetFldValue<int>("GrpNo", rowIndex);
            fld.GrpOrdType = (CESEnum_OrdType)MainTable.GetFldValue<int>("GrpOrdType", rowIndex);
            fld.GrpSortFlds = MainTable.GetFldValue<string>("GrpSortFlds", rowIndex);
            fld.IsFindFld = MainTable.GetFldValue<int>("IsFindFld", rowIndex) == 1;
            fld.FldSpecial = MainTable.GetFldValue<int>("FldSpecial", rowIndex) == 1;
            fld.DispTotal = MainTable.GetFldValue<int>("DispTotal", rowIndex) == 1;
        }

        /// <summary>
        /// File, barcode, signature, OCR and location attributes come from view-only columns, and
        /// SetMainValues does not write any of them back.
        /// </summary>
        private void ReadFileProps(ref ESRtField fld, int rowIndex = 0)
        {
            fld.IsUrl = MainTable.GetFldValue<int>("IsUrl", rowIndex) == 1;
            fld.FileSizeLimit = MainTable.GetFldValue<string>("FileSizeLimit", rowIndex);
            fld.FileExt = MainTable.GetFldValue<string>("FileExt", rowIndex);
            fld.Is2dBarcode = MainTable.GetFldValue<int>("Is2dBarcode", rowIndex) == 1;
            fld.IsSignature = MainTable.GetFldValue<int>("IsSignature", rowIndex) == 1;
            fld.IsOCR = MainTable.GetFldValue<int>("IsOCR", rowIndex) == 1;
            fld.LocType = MainTable.GetFldValue<int>("LocType", rowIndex);
            fld.IgnoreChar = MainTable.GetFldValue<string>("IgnoreChar", rowIndex);
            fld.AutoCompress = MainTable.GetFldValue<int>("AutoCompress", rowIndex) == 1;
        }

        /// <summary>
        /// Fingerprint settings. Two names differ from their columns: FpTmpDtId feeds FpTmpTable
        /// and ShowFldId feeds ShowFld, and SetMainValues maps them back the same way.
        /// </summary>
        private void ReadFpProps(ref ESRtField fld, int rowIndex = 0)
        {
            fld.InputFingerPrint = MainTable.GetFldValue<int>("InputFingerPrint", rowIndex) == 1;
            fld.RtnTypeOnFpMatched = (CESEnum_RtnTypeOnFpMatched)MainTable.GetFldValue<int>("RtnTypeOnFpMatched", rowIndex);
            fld.RtnOnFpMatched = MainTable.GetFldValue<string>("RtnOnFpMatched", rowIndex);
            fld.RtnOnFpMatchFail = MainTable.GetFldValue<string>("RtnOnFpMatchFail", rowIndex);
            fld.ScopeOfFpMatch = (CESEnum_ScopeOfFpMatch)MainTable.GetFldValue<int>("ScopeOfFpMatch", rowIndex);
            fld.RtfIdForFpMatch = MainTable.GetFldValue<int>("RtfIdForFpMatch", rowIndex);
            fld.FldMeanForFpMatch = (CESEnum_FldMeanForFpMatch)MainTable.GetFldValue<int>("FldMeanForFpMatch", rowIndex);
            fld.FpTmpSource = MainTable.GetFldValue<int>("FpTmpSource", rowIndex);
            fld.FpTmpTable = MainTable.GetFldValue<int>("FpTmpDtId", rowIndex);
            fld.FpTmpFldId = MainTable.GetFldValue<int>("FpTmpFldId", rowIndex);
            fld.ShowFld = MainTable.GetFldValue<int>("ShowFldId", rowIndex);
        }

        /// <summary>
        /// 读取控件配置及绑定
        /// </summary>
        private void ReadStds(ref ESRtField fld)
        {
            // After a batch GetList the sub tables can hold rows for many fields, so each row is
            // matched on RtfId before it is used.
            BOTable subStds = SubTable("ES_RTF_STD");
            BOTable subSignFld = SubTable("ES_SignFld");
            ESRtFldStd fs = null;
            for (int i = 0; i < subStds.RecordNum; i++)
            {
                if (subStds.GetFldValue<int>("RtfId", i) != fld.Id)
                {
                    continue;
                }

                fs = new ESRtFldStd();
                fs.StdId = subStds.GetFldValue<int>("StdId", i);
                fs.No = subStds.GetFldValue<int>("No", i);
                fs.OpCond = subStds.GetFldValue<string>("OpCond", i);
                fs.StdFilter = subStds.GetFldValue<string>("Filter", i);
                fs.StdFilterSpec = subStds.GetFldValue<string>("FilterSpec", i);
                fs.ListGrpSpec = subStds.GetFldValue<string>("FilterSpecListGrp", i);
                fs.TreeSeparateFill = subStds.GetFldValue<int>("TreeSeparateFill", i) == 1;
                fs.MultiSel = subStds.GetFldValue<int>("ListMultiSel", i) == 1;
                fs.AutoPopup = subStds.GetFldValue<int>("AutoPopup", i);
                fs.ListFill = subStds.GetFldValue<string>("ListFill", i);
                fs.AutoIdGen = (CesEnum_AutoIdGen)subStds.GetFldValue<int>("AutoIdGen", i);
                fs.NoBindNoId = subStds.GetFldValue<int>("NoBindNoId", i) == 1;
                fs.NewIdBindChg = subStds.GetFldValue<int>("NewIdBindChg", i) == 1;
                fs.StdValRefresh = subStds.GetFldValue<int>("StdValRefresh", i) == 1;
                fs.FilterNoMatch = subStds.GetFldValue<int>("FilterNoMatch", i) == 1;
                fs.TreeRtnType = subStds.GetFldValue<int>("TreeRtnType", i);
                fs.UseTypeOf2dBarcode = (CesEnum_UseTypeOf2dBarcode)subStds.GetFldValue<int>("UseTypeOf2dBarcode", i);
                fs.BarcodeMia = subStds.GetFldValue<int>("BarcodeMia", i) == 1;
                fs.BarcodeContainFldName = subStds.GetFldValue<int>("BarcodeContainFldName", i) == 1;
                fs.DistinctFromSelf = subStds.GetFldValue<int>("DistinctFromSelf", i) == 1;
                fs.CheckDescendant = subStds.GetFldValue<int>("CheckDescendant", i) == 1;
                fs.LimitExpand = subStds.GetFldValue<int>("LimitExpand", i) == 1;
                fs.MergeFill = subStds.GetFldValue<int>("MergeFill", i) == 1;
                fs.SeparatorChar = subStds.GetFldValue<string>("SeparatorChar", i);
                fs.FillDirect = (CesEnum_FillDirect)subStds.GetFldValue<int>("FillDirect", i);
                fs.SortByNode = subStds.GetFldValue<int>("SortByNode", i) == 1;
                fs.DropdownMode = subStds.GetFldValue<int>("DropdownMode", i) == 1;
                fs.LinkRtId = subStds.GetFldValue<string>("LinkRtId", i);
                fs.LinkRtName = subStds.GetFldValue<string>("LinkRtName", i);
                fs.LinkType = (CesEnum_2dBarcodeLinkType)subStds.GetFldValue<int>("LinkType", i);
                fs.StdName = subStds.GetFldValue<string>("StdName", i);
                fs.StdType = (CESEnum_StdType)subStds.GetFldValue<int>("StdType", i);
                fs.StdMia = subStds.GetFldValue<int>("StdMia", i) == 1;
                fs.DtName = subStds.GetFldValue<string>("DtName", i);
                // The list key joins the control name and numeric type, so a control "Depts" with
                // type value 3 is stored as "Depts_3". RefreshSpecs finds controls by this same
                // key, and StdId is the item id that ItemById uses.
                fld.FldStdList.Add(fs.StdName + "_" + (int)fs.StdType, fs, fs.StdId);

                // Signature controls take their settings from the field's ES_SignFld row. If
                // several rows match the field, the last one read wins.
                if (fs.StdType == CESEnum_StdType.stdSignature)
                {
                    for (int k = 0; k < subSignFld.RecordNum; k++)
                    {
                        if (subSignFld.GetFldValue<int>("RtfId", k) == fld.Id)
                        {
                            fs.FldSign.BindRtfIds = subSignFld.GetFldText("BindRtfIds", k);
                            fs.FldSign.UseSignPad = subSignFld.GetFldValue<int>("UseSignPad", k) == 1;
                            fs.FldSign.UseHW = subSignFld.GetFldValue<int>("UseHW", k) == 1;
                            fs.FldSign.Float = subSignFld.GetFldValue<int>("Float", k) == 1;
                            fs.FldSign.Style = subSignFld.GetFldText("Style", k);
                        }
                    }
                }
            }

            BOTable subIdBinds = SubTable("ES_RTF_IDBIND");
            // With no binding rows at all there is nothing to attach, so the per-control pass
            // below is skipped.
            if (subIdBinds.RecordNum == 0)
            {
                return;
            }

            foreach (ESRtFldStd std in fld.FldStdList)
            {
                for (int i = 0; i < subIdBinds.RecordNum; i++)
                {
                    // A binding belongs to a control only when both StdId and RtfId match, because
                    // one standard can serve several fields.
                    if (subIdBinds.GetFldValue<int>("StdId", i) != std.StdId || subIdBinds.GetFldValue<int>("RtfId", i) != fld.Id)
                    {
                        continue;
                    }

                    // Auto-id controls keep the full part description (type, fixed text, system
                    // variable, date style, length) plus the bound field.
                    if (std.StdType == CESEnum_StdType.stdAutoId)
                    {
                        std.BindList.Add(subIdBinds.GetFldValue<int>("PartId", i), (CESEnum_IdPartType)subIdBinds.GetFldValue<int>("PartType", i),
                            subIdBinds.GetFldValue<string>("FixText", i), subIdBinds.GetFldValue<int>("SysVar", i), subIdBinds.GetFldValue<int>("YmdStyle", i),
                            subIdBinds.GetFldValue<int>("NumLen", i), subIdBinds.GetFldValue<int>("BindRtfId", i), subIdBinds.GetFldValue<string>("BindRtfName", i),
                            subIdBinds.GetFldValue<int>("BindRttId", i), 0);
                    }
                    // Barcode and information-collection controls keep only part id, part name and
                    // the bound field, with 0 as the last argument.
                    if (std.StdType == CESEnum_StdType.std2dBarcode || std.StdType == CESEnum_StdType.stdInfoCollection)
                    {
                        std.BindList.Add(subIdBinds.GetFldValue<int>("PartId", i), subIdBinds.GetFldValue<string>("PartName", i),
                            subIdBinds.GetFldValue<int>("BindRtfId", i), subIdBinds.GetFldValue<string>("BindRtfName", i),
                            subIdBinds.GetFldValue<int>("BindRttId", i), 0);
                    }
                    // OCR controls use the same shape but pass the stored PartType last. Controls
                    // of any other type get no bindings.
                    if (std.StdType == CESEnum_StdType.stdOCR)
                    {
                        std.BindList.Add(subIdBinds.GetFldValue<int>("PartId", i), subIdBinds.GetFldValue<string>("PartName", i),
                            subIdBinds.GetFldValue<int>("BindRtfId", i), subIdBinds.GetFldValue<string>("BindRtfName", i),
                            subIdBinds.GetFldValue<int>("BindRttId", i), subIdBinds.GetFldValue<int>("PartType", i));
                    }
                }
            }
        }

        /// <summary>
        /// 读取链接配置
        /// </summary>
        private void ReadLinks(ref ESRtField fld)
        {
            // Links are added to FldLinks keyed by their target template id.
            BOTable subRtLink = SubTable("ES_RtfLink");
            ESRtFldLink fl = null;
            for (int i = 0; i < subRtLink.RecordNum; i++)
            {
                if (subRtLink.GetFldValue<int>("RtfId", i) == fld.Id)
                {
                    fl = new ESRtFldLink();
                    fl.LinkRtId = subRtLink.GetFldValue<string>("RtId", i);
                    fl.LinkToUrl = subRtLink.GetFldValue<string>("Url", i);
                    fl.LinkPara = subRtLink.GetFldValue<string>("Para", i);
                    fl.LinkEditMode = (CESEnum_linkOpenType)subRtLink.GetFldValue<int>("EditMode", i);
                    fl.LinkIgnoreFill = subRtLink.GetFldValue<int>("LinkIgnoreFill", i) == 1;
                    fl.OpCond = subRtLink.GetFldValue<string>("OpCond", i);
                    fl.CheckAuth = subRtLink.GetFldValue<int>("CheckAuth", i) == 1;
                    fl.LinkRtName = subRtLink.GetFldValue<string>("RtName", i);
                    fl.CloseOriCase = subRtLink.GetFldValue<int>("CloseOriCase", i) == 1;
                    fl.SaveOriCase = subRtLink.GetFldValue<int>("SaveOriCase", i) == 1;
                    fld.FldLinks.Add(fl.LinkRtId, fl, 0);
                }
            }

            // A stored link type with no link rows is reset to enolink in memory, so the field
            // does not claim links it lacks.
            if (fld.LinkType != Enum_LinkType.enolink && fld.FldLinks.Count == 0)
            {
                fld.LinkType = Enum_LinkType.enolink;
            }
        }

        /// <summary>
        /// 读取属性绑定
        /// </summary>
        private void ReadPropBinds(ref ESRtField fld)
        {
            // Each matching row adds one property binding; binds is only a local alias for
            // fld.PropBinds.
            BOTable subPropBinds = SubTable("ES_Rtf_PropBind");
            for (int i = 0; i < subPropBinds.RecordNum; i++)
            {
                if (subPropBinds.GetFldValue<int>("RtfId", i) == fld.Id)
                {
                    ESRtFldPropBinds binds = fld.PropBinds;
                    ESRtFldPropBind pb = new ESRtFldPropBind();
                    pb.BindRtfId = subPropBinds.GetFldValue<int>("BindRtfId", i);
                    pb.Type = (FldPropType)subPropBinds.GetFldValue<int>("Type", i);
                    pb.BindRtfName = subPropBinds.GetFldValue<string>("BindRtfName", i);
                    binds.Add(pb);
                }
            }
        }

        /// <summary>
        /// Comma-separated column list built by Init_ and used by both LoadFields overloads.
        /// </summary>
        private string m_baseFldNames = "";
        /// <summary>
        /// Shared reference writer used by CheckStdFilters, CheckOpCond, RemoveStds, RemoveLink,
        /// SaveLink and the not-null methods to record or clear expression references. Every
        /// Connect and JoinTrans overload joins it to the current accessor.
        /// </summary>
        private ESDataRef m_refExpOper = new ESDataRef();

        /// <summary>
        /// The table layout is built per instance here, before any Connect call.
        /// </summary>
        public ESRtFieldRepo()
        {
            Init_();
        }

        /// <summary>
        /// Regenerates the stored link spec for the listed fields whose LinkType is
        /// eLinkOptionalRt. When RtId or UserName is given, names inside each link's OpCond are
        /// replaced first and the rewritten conditions are saved too; all writes share one
        /// transaction started after the read.
        /// </summary>
        internal void UpdateLinkOpSpecs(string RtfIds, string RtId = "", string UserName = "")
        {
            bool transStarted = false;
            try
            {
                bool replaceName = (!string.IsNullOrEmpty(RtId) || !string.IsNullOrEmpty(UserName));

                ClearValuesAndFilter();
                MainTable.SetFilter("LinkType", (int)Enum_LinkType.eLinkOptionalRt);
                // RtfIds is a comma list such as "12,15": the first id opens an "in" filter and
                // the rest are added to it. An empty string makes int.Parse throw, so callers must
                // pass at least one id.
                string[] ids = RtfIds.Split(',');
                MainTable.SetFilter("RtfId", int.Parse(ids[0]), "in");
                for (int i = 1; i < ids.Length; i++)
                {
                    MainTable.AddValue2Filter("RtfId", int.Parse(ids[i]));
                }
                string subTableName = Enum_BOTableNames.ES_RtfLink.ToString();
                // Loads the matching ES_Rtfs rows together with their ES_RtfLink rows, and turns a
                // false return into an exception.
                if (!this.GetList(true, false, "", false, "RtId,RtfId", subTableName, false, false))
                {
                    this.ThrowError(this.ErrInfo);
                }
                // With nothing matched, the method returns before a transaction is opened.
                if (MainTable.RecordNum == 0)
                {
                    return;
                }

                // A separate reference writer joined to m_oDba records one eRefInOpCond entry per
                // processed field.
                ESDataRef oExp = new ESDataRef();
                oExp.JoinTrans(this.m_oDba);
                string curRtId = "";
                int curRtfId = 0;

                BOTable subRtLink = this.SubTable(Enum_BOTableNames.ES_RtfLink.ToString());
                ESRtFldLinks fldLinks = new ESRtFldLinks();
                ESRtFldLink fldLink = null;
                string opCondSpec = "";
                string opCond = "";
                ESType_RuleRelation relaTables = new ESType_RuleRelation();
                // The transaction begins only after reading, so the read above is not part of it.
                this.BeginTrans(ref transStarted);

                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    curRtId = MainTable.GetFldText("RtId", i);
                    curRtfId = MainTable.GetFldValue<int>("RtfId", i);
                    // A fresh link collection is built per field, always typed eLinkOptionalRt to
                    // match the filter.
                    fldLinks = new ESRtFldLinks();
                    fldLinks.LinkType = Enum_LinkType.eLinkOptionalRt;
                    for (int l = 0; l < subRtLink.RecordNum; l++)
                    {
                        if (subRtLink.GetFldValue<int>("RtfId", l) == curRtfId)
                        {
                            fldLink = new ESRtFldLink();
                            fldLink.LinkRtId = subRtLink.GetFldText("RtId", l);
                            opCond = subRtLink.GetFldText("OpCond", l);
                            if (replaceName)
                            {
                                opCond = RulePubFunc.ReplaceNameInExpr(opCond, RtId, UserName);
                                // The replaced condition is written back into the sub-table row so
                                // the OpCond update further down saves it.
                                subRtLink.SetFldValue("OpCond", opCond, l);
                            }
                            fldLink.OpCond = opCond;
                            fldLinks.Add(fldLink.LinkRtId, fldLink, 0);
                        }
                    }
                    // Builds the combined spec from all of this field's link conditions.
                    // relaTables receives the tables and fields those conditions touch, which are
                    // then registered as references for the field.
                    opCondSpec = fldLinks.GetOpCondSpec(this.m_oConnState, curRtId, curRtfId, ref relaTables, RtId, UserName);
                    if (!oExp.SetDataRef(Enum_DataRef_RefType.eRefInOpCond, curRtfId.ToString(), relaTables.RelaRtts, relaTables.RelaRtfs, relaTables.RelaDataTables, relaTables.RelaDataFields, ""))
                    {
                        this.ThrowError(oExp.ErrInfo);
                    }

                    // Only the LinkOpSpec column of these rows is written by the update below.
                    MainTable.SetFldValue("LinkOpSpec", opCondSpec, i);
                }

                //保存Op表达式改变了的项
                if (!MainTable.Update2DB(-1, "", "LinkOpSpec"))
                {
                    this.ThrowError(MainTable.ErrInfo);
                }

                //保存替换后的链接条件
                if (replaceName)
                {
                    if (!subRtLink.Update2DB(-1, "", "OpCond"))
                    {
                        this.ThrowError(subRtLink.ErrInfo);
                    }
                }
                //保存事务
                this.CommitTrans(ref transStarted);
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }
        /// <summary>
        /// 批量更新控件过滤条件
        /// </summary>
        /// <param name="RtfIds">字段Id列表</param>
        internal void UpdateTreeFilters(string RtfIds, string RtId = "", string UserName = "")
        {
            // Same pattern as UpdateLinkOpSpecs for fields whose control type is stdTree. Each
            // field's control OpCond values are built by a cRuleQry into the TreeFilter column,
            // and name replacement is saved back into ES_RTF_STD when requested.
            bool transStarted = false;
            try
            {
                bool replaceName = (!string.IsNullOrEmpty(RtId) || !string.IsNullOrEmpty(UserName)); //是否需要根据RtId及UserName替换过滤条件中的@系统常量

                ClearValuesAndFilter();
                MainTable.SetFilter("StdType", (int)CESEnum_StdType.stdTree);
                // SetFilterIn takes the comma list as it is, whereas UpdateLinkOpSpecs parses each
                // id.
                MainTable.SetFilterIn("RtfId", RtfIds, false);

                //获取Fld对应的过滤条件及相应得相关表达式表
                string subTableName = Enum_BOTableNames.ES_RTF_STD.ToString();
                // Loads the fields together with their ES_RTF_STD rows.
                if (!this.GetList(true, false, "", false, "RtId,RtfId", subTableName, false, false))
                {
                    this.ThrowError(this.ErrInfo);
                }
                if (MainTable.RecordNum == 0)
                {
                    return;
                }

                ESDataRef oExp = new ESDataRef();
                oExp.JoinTrans(this.m_oDba);
                string curRtId = "";
                int curRtfId = 0;

                BOTable subFldStds = this.SubTable(Enum_BOTableNames.ES_RTF_STD.ToString());

                ESRtFldStds fldStds = new ESRtFldStds();
                ESRtFldStd fldStd = null;

                // One rule query object serves every field. FillManner is cleared before each use
                // so entries from the previous field do not carry over.
                cRuleQry ruleQry = new cRuleQry();
                ruleQry.RuleType = Enum_RuleType.eRuleQrySimple;
                string filterTemp = "";
                string opCond = "";

                this.BeginTrans(ref transStarted);

                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    curRtId = MainTable.GetFldText("RtId", i);
                    curRtfId = MainTable.GetFldValue<int>("RtfId", i);
                    fldStds = new ESRtFldStds();
                    for (int l = 0; l < subFldStds.RecordNum; l++)
                    {
                        if (subFldStds.GetFldValue<int>("RtfId", l) == curRtfId)
                        {
                            fldStd = new ESRtFldStd();
                            fldStd.StdId = subFldStds.GetFldValue<int>("StdId", l);
                            fldStd.StdName = subFldStds.GetFldValue<string>("StdName", l);
                            opCond = subFldStds.GetFldText("OpCond", l);
                            if (replaceName)
                            {
                                // Only non-empty conditions are rewritten, so empty OpCond values
                                // stay empty in the sub table.
                                if (!string.IsNullOrEmpty(opCond))
                                {
                                    opCond = RulePubFunc.ReplaceNameInExpr(opCond, RtId, UserName);
                                    subFldStds.SetFldValue("OpCond", opCond, l);
                                }
                            }
                            fldStd.OpCond = opCond;
                            fldStds.Add(fldStd);
                        }
                    }

                    // The collection returns the condition text for CESEnum_StdType.unknown. An
                    // empty result clears the field's TreeFilter.
                    opCond = fldStds.OpCond(CESEnum_StdType.unknown);
                    if (string.IsNullOrEmpty(opCond))
                    {
                        filterTemp = "";
                    }
                    else
                    {
                        ruleQry.RtId = curRtId;
                        ruleQry.FillManner.Clear();
                        // The single fill entry is keyed by the field id with alias "F" plus the
                        // id (field 42 becomes "F42"), typed as string, with no ordering.
                        ruleQry.FillManner.Add(curRtfId, "F" + curRtfId.ToString(), fldStds.OpCond(CESEnum_StdType.unknown), Enum_RuleFillOp.esFillOpSetVal, CESEnum_OrdType.eOrderByNone, 1, false, CESEnum_BaseType.esBaseTypeString, 0);
                        // An empty spec means the query could not be built, and the query's error
                        // text is thrown.
                        filterTemp = ruleQry.GetSpec_(this.m_oConnState, RtId, UserName);
                        if (string.IsNullOrEmpty(filterTemp))
                        {
                            this.ThrowError(ruleQry.ErrInfo);
                        }
                        // References found by the query are recorded as eRefInOpCond under the
                        // field id.
                        if (!oExp.SetDataRef(Enum_DataRef_RefType.eRefInOpCond, curRtfId.ToString(), ruleQry.Rela.RelaRtts, ruleQry.Rela.RelaRtfs, ruleQry.Rela.RelaDataTables, ruleQry.Rela.RelaDataFields, ""))
                        {
                            this.ThrowError(oExp.ErrInfo);
                        }
                    }

                    MainTable.SetFldValue("TreeFilter", filterTemp, i);
                }

                //保存过滤条件改变了的控件
                if (!MainTable.Update2DB(-1, "", "TreeFilter"))
                {
                    this.ThrowError(MainTable.ErrInfo);
                }

                //保存替换后的控件条件
                if (replaceName)
                {
                    if (!subFldStds.Update2DB(-1, "", "OpCond"))
                    {
                        this.ThrowError(subFldStds.ErrInfo);
                    }
                }

                //保存事务
                this.CommitTrans(ref transStarted);
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }
        /// <summary>
        /// 检查列表及树控件的过滤条件，并生成其表达式
        /// </summary>
        /// <param name="cfg"></param>
        private void CheckStdFilters(ref ESRtField cfg)
        {
            // A field with no controls has no filters to check.
            if (cfg.FldStdList.Count == 0)
            {
                return;
            }

            //将列表控件的FillSpec拼到一起
            string lstIds = "";
            // Collects the ids of list and tree controls that have a filter into comma lists; list
            // controls 7 and 9 give lstIds "7,9".
            string tId = "";

            foreach (ESRtFldStd fs in cfg.FldStdList)
            {
                if (!string.IsNullOrEmpty(fs.StdFilter))
                {
                    if (fs.StdType == CESEnum_StdType.stdList)
                    {
                        Pubfunc.f_appItemToList(fs.StdId.ToString(), ref lstIds, ",", false);
                    }
                    if (fs.StdType == CESEnum_StdType.stdTree)
                    {
                        Pubfunc.f_appItemToList(fs.StdId.ToString(), ref tId, ",", false);
                    }
                }
            }

            // If neither kind has a filter, no repository is needed.
            if (string.IsNullOrEmpty(lstIds) && string.IsNullOrEmpty(tId))
            {
                return;
            }

            string rtId = cfg.RtId;
            int rtfId = cfg.Id;
            CESType_FilterDropdown stdFilter = new CESType_FilterDropdown();

            ESRtFldStd foundStd = null;
            //处理列表
            if (!string.IsNullOrEmpty(lstIds))
            {
                ESStdListRepo oListRepo = new ESStdListRepo();
                // The list repository connects with m_oConnState, while the tree repository below
                // uses this accessor, m_oDba, directly.
                oListRepo.Connect(this.m_oConnState);

                stdFilter.Ids = lstIds;
                ESStdLists subLists = oListRepo.GetAll(stdFilter);
                foreach (ESStdList lst in subLists)
                {
                    // Every returned list must map back by id to a control of this field;
                    // otherwise the method throws.
                    foundStd = cfg.FldStdList.ItemById(lst.Id);
                    if (foundStd == null)
                    {
                        this.ThrowError(string.Format("List {0} is not bind on field {1}", lst.Name, cfg.Name));                      
                    }

                    // Validation builds the list's expression spec and group spec. Both are copied
                    // onto the field's control for SetStdValues to save.
                    lst.ValidateAllDesigners_(this.m_oConnState, rtId, foundStd.StdFilter);
                    foundStd.StdFilterSpec = lst.ExpSpec;
                    foundStd.ListGrpSpec = lst.GrpSpec;
                    // References are recorded as eRefInStdFilter keyed by the list id, with the
                    // field id as the last argument.
                    if (!this.m_refExpOper.SetDataRef(Enum_DataRef_RefType.eRefInStdFilter, lst.Id.ToString(), lst.hmf.RelaRtts, lst.hmf.RelaRtfs,
                        lst.hmf.RelaDataTables, lst.hmf.RelaDataFields, rtfId.ToString()))
                    {
                        this.ThrowError(this.m_refExpOper.ErrInfo);
                    }
                }
            }
            //处理树
            if (!string.IsNullOrEmpty(tId))
            {
                // The tree repository is connected through the BOSet overload with m_oDba.
                ESStdTreeRepo oTreeRepo = new ESStdTreeRepo();
                ((BOSet)oTreeRepo).Connect(this.m_oDba);

                stdFilter.Ids = tId;
                ESStdTrees subTrees = oTreeRepo.GetAll(stdFilter);
                foreach (ESStdTree tr in subTrees)
                {
                    foundStd = cfg.FldStdList.ItemById(tr.Id);
                    if (foundStd == null)
                    {
                        this.ThrowError(string.Format("Tree {0} is not bind on field {1}", tr.Name, cfg.Name));
                    }

                    // BuildExpSpec builds the control's filter for this template. Only ExpSpec is
                    // copied, since no group spec is taken from trees here.
                    tr.BuildExpSpec(this.m_oConnState, rtId, foundStd.StdFilter);
                    foundStd.StdFilterSpec = tr.ExpSpec;
                    if (!this.m_refExpOper.SetDataRef(Enum_DataRef_RefType.eRefInStdFilter, tr.Id.ToString(), tr.Rela.RelaRtts, tr.Rela.RelaRtfs,
                        tr.Rela.RelaDataTables, tr.Rela.RelaDataFields, rtfId.ToString()))
                    {
                        this.ThrowError(this.m_refExpOper.ErrInfo);
                    }
                }
            }
        }


        /// <summary>
        /// 获取控件配置域的操作表达式
        /// </summary>
        /// <param name="cfg"></param>
        private void CheckOpCond(ref ESRtField cfg)
        {
            //检查规则是否正确
            string check_spec = cfg.FldStdList.OpCond(cfg.StdType);
            // The source is the control list's condition for the field's own control type. When it
            // is empty, OpCondSpec is cleared and no reference is written.
            if (string.IsNullOrEmpty(check_spec))
            {
                cfg.OpCondSpec = "";
                return;//没有指定表达式
            }

            //根据表达式获取相关信息
            int rtfId = cfg.Id;
            string rtId = cfg.RtId;
            string spec = ""; 
                    
            // The same single-entry rule query as in UpdateTreeFilters, except that GetSpec_ is
            // called with two empty strings.
            cRuleQry oRql = new cRuleQry(); oRql.RuleType = Enum_RuleType.eRuleQrySimple; oRql.RtId = rtId; oRql.FillManner.Clear();
            oRql.FillManner.Add(rtfId, "F" + rtfId.ToString(), check_spec, Enum_RuleFillOp.esFillOpSetVal, CESEnum_OrdType.eOrderByNone, 1,false, CESEnum_BaseType.esBaseTypeString, 0);

            spec = oRql.GetSpec_(this.m_oConnState, "", "");
            if (string.IsNullOrEmpty(spec))
            {
                this.ThrowError(oRql.ErrInfo);
            }
            // References used by the expression are recorded as eRefInOpCond for this field.
            if (!this.m_refExpOper.SetDataRef(Enum_DataRef_RefType.eRefInOpCond, rtfId.ToString(), oRql.Rela.RelaRtts, oRql.Rela.RelaRtfs, oRql.Rela.RelaDataTables, oRql.Rela.RelaDataFields, ""))
            {
                this.ThrowError(m_refExpOper.ErrInfo);
            }
            // SaveStds later writes this spec into the TreeFilter column.
            cfg.OpCondSpec = spec;
        }

              
        /// <summary>
        /// 获取指定RttId的所有字段
        /// </summary>
        internal void LoadFields(ref ESRtTable rtTable, bool withCfgXml = false)
        {
            // withCfgXml is passed to ReadField as its baseOnly parameter. True limits both the
            // fetched columns (m_baseFldNames) and the reading to base properties; false fetches
            // all columns with sub tables and reads every setting.
            ClearValuesAndFilter();
            MainTable.SetFilter("RttId", rtTable.Id);

            string fldNames = withCfgXml ? this.m_baseFldNames : "";
            if (!this.GetList(true, false, "", withCfgXml, fldNames))
            {
                this.ThrowError(this.ErrInfo);
            }

            ESRtField findFld = null;
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                findFld = this.ReadField(i, withCfgXml);
                // Fields are keyed by name, with the RtfId as item id.
                rtTable.Fields.Add(findFld.Name, findFld, findFld.Id);
            }

            // Group fields are worked out only after every field of the table is present.
            rtTable.SetGrpFields();
        }
        /// <summary>
        /// 获取指定nTables的所有字段
        /// </summary>
        internal void LoadFields(ref ESRtTables nTables, bool withCfgXml = false, bool includingVirtual = false)
        {
            // An empty table collection returns at once without querying.
            if (nTables.Count == 0)
            {
                return;
            }

            ClearValuesAndFilter();
            if (!includingVirtual)
            {
                // Virtual fields are left out unless includingVirtual is set.
                MainTable.SetFilter("IsVirtual", 0);
            }
            // A single table uses an equality filter. Several tables build an "in" filter from the
            // first id, adding the others, so tables 3, 8 and 11 give RttId in 3, 8, 11.
            if (nTables.Count == 1)
            {
                MainTable.SetFilter("RttId", nTables[0].Id);
            }
            else
            {
                MainTable.SetFilter("RttId", nTables[0].Id, "in");
                for (int i = 1; i < nTables.Count; i++)
                {
                    MainTable.AddValue2Filter("RttId", nTables[i].Id);
                }
            }

            string fldNames = withCfgXml ? this.m_baseFldNames : "";
            // As in the single-table overload, withCfgXml doubles as ReadField's baseOnly
            // argument.
            if (!this.GetList(true, false, "", withCfgXml, fldNames))
            {
                this.ThrowError(this.ErrInfo);
            }

            ESRtField findFld = null;
            ESRtTable findTable = null;
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                findFld = this.ReadField(i, withCfgXml);
                // Rows are filtered to the requested RttIds, so each field's table is found in
                // nTables.
                findTable = nTables.ItemById(findFld.RttId);
                // For numeric fields in tables whose DsId is positive, an InnerType containing
                // decimal, numeric or float gets L 38 and D 6, but only when both L and D are
                // zero. This method writes nothing back to the database.
                if (findTable.DsId > 0 && findFld.BaseType == CESEnum_BaseType.esBaseTypeNum &&
                    findFld.L == 0 && findFld.D == 0)
                {
                    // Lower-casing makes the match case-insensitive, so "DECIMAL(18,2)" and
                    // "Float" both match.
                    string innerType = findFld.InnerType.ToLower();
                    if (innerType.Contains("decimal") || innerType.Contains("numeric") || innerType.Contains("float"))
                    {
                        findFld.L = 38;
                        findFld.D = 6;
                    }
                }
                findTable.Fields.Add(findFld.Name, findFld, findFld.Id);

                // Table bounds are gathered from its fields. Rf and Cf keep the smallest value,
                // with 0 on the table treated as unset, and Rt and Ct keep the largest. Fields
                // with Rf 5, 3 and 8 on a table starting at 0 leave Rf at 3; Rt values 6, 9 and 7
                // leave Rt at 9.
                if (findFld.Rf < findTable.Rf || findTable.Rf == 0)
                {
                    findTable.Rf = findFld.Rf;
                }

                if (findFld.Rt > findTable.Rt)
                {
                    findTable.Rt = findFld.Rt;
                }

                if (findFld.Cf < findTable.Cf || findTable.Cf == 0)
                {
                    findTable.Cf = findFld.Cf;
                }

                if (findFld.Ct > findTable.Ct)
                {
                    findTable.Ct = findFld.Ct;
                }
            }

            // SetGrpFields runs for every table, including tables that received no rows.
            for (int i = 0; i < nTables.Count; i++)
            {
                findTable = nTables.Item(i);
                findTable.SetGrpFields();
            }
        }
        /// <summary>
        /// 根据RtfId获取ESRtFields
        /// </summary>
        /// <param name="rtfIds">Id之间用","分隔</param>
        internal ESRtFields GetFields(string rtfIds)
        {
            // Returns lightweight fields for a comma list of RtfIds. Only five columns are
            // requested, and ReadField reads base properties only.
            ClearValuesAndFilter();
            MainTable.SetFilterIn("RtfId", rtfIds, false);
            if (!MainTable.GetList(false, "RtfId,FldName,RealName,BaseType,DtName"))
            {
                this.ThrowError(MainTable.ErrInfo);
            }

            ESRtField findFld = null;
            ESRtFields fields = new ESRtFields();
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                findFld = this.ReadField(i, true);
                // Added without a name key, unlike the template-level read.
                fields.Add(findFld);
            }
            return fields;
        }

        /// <summary>
        /// 获取指定模板的所有字段
        /// </summary>
        /// <returns></returns>
        public ESRtFields GetAllFldsInTmp(string rtId)
        {
            // Same lightweight read for every field of one template, with Style added to the
            // requested columns.
            ClearValuesAndFilter();
            MainTable.SetFilter("RtId", rtId);

            if (!this.MainTable.GetList(false, "RtfId,FldName,RealName,BaseType,DtName,Style"))
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            ESRtField findFld = null;
            ESRtFields FLDs = new ESRtFields();
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                findFld = this.ReadField(i, true);
                // The key is "f" plus the RtfId, for example "f42".
                FLDs.Add("f" + findFld.Id, findFld, findFld.Id);
            }

            return FLDs;
        }
        /// <summary>
        /// 获取指定表的所有字段
        /// </summary>
        /// <param name="rttId"></param>
        /// <returns></returns>
        public ESRtFields GetAllFldsInTbl(int rttId)
        {
            // Lightweight read of one table's fields, added without a key.
            ClearValuesAndFilter();
            MainTable.SetFilter("RttId", rttId);

            if (!this.MainTable.GetList(false, "RtfId,FldName,RealName,BaseType,DtName,Style"))
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            ESRtField findFld = null;
            ESRtFields FLDs = new ESRtFields();
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                findFld = this.ReadField(i, true);
                FLDs.Add(findFld);
            }

            return FLDs;
        }

        /// <summary>
        /// 获取指定Id的Field
        /// </summary>
        /// <param name="rtfId">Fld主键</param>
        /// <returns></returns>
        public ESRtField GetOne(int rtfId)
        {
            // Reads the full configuration of one field from row 0. MainTable.GetList is used
            // rather than this.GetList, and earlier MainTable values and filters are cleared, so
            // callers lose any MainTable state they set before.
            ClearValuesAndFilter();
            MainTable.SetFilter("RtfId", rtfId);
            if (!MainTable.GetList(false))
            {
                this.ThrowError(MainTable.ErrInfo);
            }
            ESRtField rtFld = this.ReadField(0, false);
            return rtFld;
        }
        /// <summary>
        /// 保存
        /// </summary>
        public bool Save(ref ESRtField x, bool baseNoChg = false, bool tableCreated = false)
        {
            // Saves a field's main row, its control, link and property-binding rows and, unless
            // baseNoChg is set, its base field, all in one transaction.
            bool transStarted = false;
            try
            {
                this.ClearValues();

                // A field counts as new when it has no id or was never loaded from the database.
                bool add = (x.Id == 0 || !x.ExistsInDB);
                if (add)
                {
                    if (x.Id == 0)
                    {
                        // New ids come from the system id sequences: one for RtfId and, when still
                        // 0, one for the base field id.
                        x.Id = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdRtfId);
                    }

                    if (x.BaseFldId == 0)
                    {
                        x.BaseFldId = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdFldId);
                    }
                }
                //设置ES_Rtfs表的相关字段          
                this.SetMainValues(x);

                // SetMainValues has already set the values, with its default config true filling
                // the sub tables too; the transaction covers the base-field save and the add or
                // update below.
                this.BeginTrans(ref transStarted);

                if (!baseNoChg) //不用处理FldBase
                {
                    ESDBFieldRepo oDbFldOper = new ESDBFieldRepo();
                    ESDBField dbFld = x.DBField;
                    // The base field is saved with this accessor, so it runs in the same
                    // transaction; tableCreated and the DBMS type are passed through.
                    if (!oDbFldOper.Save(ref dbFld, this.m_oDba.DBMSType, tableCreated, this.m_oDba))
                    {
                        this.SetErr(oDbFldOper.ErrInfo);
                        // Returning here skips the commit; the finally block still calls EndTrans.
                        return false;
                    } 
                }

                bool R = false;
                if (add)
                {
                    // Add is used for new fields and Update for existing ones. A false return
                    // leaves the error set by the base class.
                    R = this.Add(true, "", true);
                }
                else
                {
                    R = this.Update(true, "", false, "");
                }
                if (!R)
                {
                    return false;
                }

                R = this.CommitTrans(ref transStarted);
                // The field refreshes itself from the database only when this repository owns the
                // transaction. When another caller started it (m_bInTransTriggerByOther), the
                // refresh is skipped.
                if (R && !m_bInTransTriggerByOther)
                {
                    x.RefreshByDB_();
                }

                return R;
            }
            catch (Exception er)
            {
                // Exceptions become a false return, with the message prefixed by the method name.
                this.SetErr("Error in ESRtField.Save: " + er.Message);
                return false;
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }
        /// <summary>
        /// 设置主表的值
        /// </summary>
        private void SetMainValues(ESRtField x, int rowIndex = 0, bool config = true)
        {
            // The key is written with both the current id and the Id_0 captured at load, and FldId
            // likewise with DBField.Id_0. The other columns use the plain form with false as the
            // last argument.
            this.MainTable.SetFldValue("RtfId", x.Id, x.Id_0, rowIndex);
            this.MainTable.SetFldValue("RtId", x.RtId, rowIndex, false); //增加RtId赋值，否则保存到服务器的时候RtId为空
            this.MainTable.SetFldValue("SheetId", x.SheetId, rowIndex, false);
            this.MainTable.SetFldValue("FldId", x.BaseFldId, x.DBField.Id_0, rowIndex);
            this.MainTable.SetFldValue("RttId", x.RttId, rowIndex, false);

            //cfg
            this.MainTable.SetFldValue("RtfNo", x.No, rowIndex, false);
            // Configuration columns are set on every call; the view-only columns declared in Init_
            // are not set here.
            this.MainTable.SetFldValue("DataRng", x.DataRng, rowIndex, false);
            this.MainTable.SetFldValue("Rf", x.Rf, rowIndex, false);
            this.MainTable.SetFldValue("Rt", x.Rt, rowIndex, false);
            this.MainTable.SetFldValue("Cf", x.Cf, rowIndex, false);
            this.MainTable.SetFldValue("Ct", x.Ct, rowIndex, false);
            this.MainTable.SetFldValue("IsIndex", x.IsIndex ? 1 : 0, rowIndex, false);
            this.MainTable.SetFldValue("FullName", x.FullName, rowIndex, false);

            this.MainTable.SetFldValue("NotNull", x.NotNull ? 1 : 0, rowIndex, false);
            this.MainTable.SetFldValue("NotNullCond", x.NotNullCond.Cond, rowIndex, false);
            this.MainTable.SetFldValue("NotNullCondSpec", x.NotNullCond.Spec, rowIndex, false);
            this.MainTable.SetFldValue("NotNullCondDistinct", x.NotNullCond.Distinct ? 1 : 0, rowIndex, false);
            this.MainTable.SetFldValue("IfHidden", x.Hidden || x.BaseType==CESEnum_BaseType.esBaseTypeFpTmp ? 1 : 0, rowIndex, false); //esBaseTypeFpTmp强制不可见
            this.MainTable.SetFldValue("NoClear", x.NoClear ? 1 : 0, rowIndex, false);
            this.MainTable.SetFldValue("Locked", x.Locked ? 1 : 0, rowIndex, false);
            this.MainTable.SetFldValue("FldAlias", x.Alias, rowIndex, false);
            this.MainTable.SetFldValue("FldPrompt", x.Prompt, rowIndex, false);
            this.MainTable.SetFldValue("FillPrompt", x.FillPrompt, rowIndex, false);
            this.MainTable.SetFldValue("HeadMark", x.HeadMark, rowIndex, false);
            this.MainTable.SetFldValue("OrdNo", x.OrdNo, rowIndex, false);
            this.MainTable.SetFldValue("OrdType", (int)x.OrdType, rowIndex, false);

            this.MainTable.SetFldValue("GrpNo", x.GrpNo, rowIndex, false);
            this.MainTable.SetFldValue("GrpOrdType", (int)x.GrpOrdType, rowIndex, false);
            this.MainTable.SetFldValue("GrpSortFlds", x.GrpSortFlds, rowIndex, false);

            this.MainTable.SetFldValue("LinkType", (int)x.LinkType, rowIndex, false);
            // The field's OpCondSpec is stored in TreeFilter. ReadCfgProps reads it back from the
            // OpCondSpec view column.
            this.MainTable.SetFldValue("TreeFilter", x.OpCondSpec, rowIndex, false);
            this.MainTable.SetFldValue("Overprint", x.OverPrint ? 1 : 0, rowIndex, false);
            this.MainTable.SetFldValue("NotPrint", x.NoPrint ? 1 : 0, rowIndex, false);
            this.MainTable.SetFldValue("IsFindFld", x.IsFindFld ? 1 : 0, rowIndex, false);

            this.MainTable.SetFldValue("IsMerge", x.IsMerge ? 1 : 0, rowIndex, false);

            this.MainTable.SetFldValue("FldSpecial", x.FldSpecial ? 1 : 0, rowIndex, false);

            this.MainTable.SetFldValue("StdType", (int)x.StdType, rowIndex, false);

            this.MainTable.SetFldValue("InputFingerPrint", x.InputFingerPrint ? 1 : 0, rowIndex, false); //录入指纹
            this.MainTable.SetFldValue("RtnTypeOnFpMatched", (int)x.RtnTypeOnFpMatched, rowIndex, false); //比对到相似度时返回的方式
            this.MainTable.SetFldValue("RtnOnFpMatched", x.RtnOnFpMatched, rowIndex, false); //比对上返回操作
            this.MainTable.SetFldValue("RtnOnFpMatchFail", x.RtnOnFpMatchFail, rowIndex, false); //比对不上返回操作
            this.MainTable.SetFldValue("ScopeOfFpMatch", (int)x.ScopeOfFpMatch, rowIndex, false); //目标指纹范围
            this.MainTable.SetFldValue("RtfIdForFpMatch", x.RtfIdForFpMatch, rowIndex, false); //指纹源信息
            this.MainTable.SetFldValue("FldMeanForFpMatch", (int)x.FldMeanForFpMatch, rowIndex, false); //指纹信息来源
            this.MainTable.SetFldValue("LinkOpSpec", x.OpCondSpecLinkRt, rowIndex, false); //联动的操作表达式

            this.MainTable.SetFldValue("FpTmpSource", x.FpTmpSource, rowIndex, false); //指纹来源
            this.MainTable.SetFldValue("FpTmpDtId", x.FpTmpTable, rowIndex, false); //指纹临时表
            this.MainTable.SetFldValue("FpTmpFldId", x.FpTmpFldId, rowIndex, false);
            this.MainTable.SetFldValue("ShowFldId", x.ShowFld, rowIndex, false);

            this.MainTable.SetFldValue("MergeDependFld", x.MergeDependFld, rowIndex, false);

            this.MainTable.SetFldValue("DataFormat", x.DataFormat, rowIndex, false);//设置字段数据格式
            this.MainTable.SetFldValue("DFApplyToStdList", x.DFApplyToStdList ? 1 : 0, rowIndex, false);//数据格式应用到列表

            this.MainTable.SetFldValue("DateAutoPopup", x.DateAutoPopup ? 1 : 0, rowIndex, false);//日期自动弹出

            // Setting these flags does not change stored data; EncryptChange and EncryptFields do
            // that.
            this.MainTable.SetFldValue("DataEncrypt", x.DataEncrypt ? 1 : 0, rowIndex, false);
            this.MainTable.SetFldValue("DataDecrypt", x.DataDecrypt ? 1 : 0, rowIndex, false);
            this.MainTable.SetFldValue("DispTotal", x.DispTotal ? 1 : 0, rowIndex, false);//是否显示合计


            // UpdateFields passes config false, so batch column updates add no sub-table rows.
            if (config)
            {
                SetStdValues(x);//保存域配置
                SetLinkValues(x); //保存链接
                SetPropBindValues(x); //保存属性
            }
        }

        /// <summary>
        /// 保存域配置
        /// </summary>
        private void SetStdValues(ESRtField x)
        {
            // A field without a control type adds no rows, even when FldStdList is not empty.
            if (x.StdType == CESEnum_StdType.unknown)
            {
                return;
            }

            BOTable subFldStds = this.SubTable(Enum_BOTableNames.ES_RTF_STD.ToString());
            // New rows are appended after any rows already in the sub table, and rs0 advances once
            // per control.
            int rs0 = subFldStds.RecordNum;
            BOTable subIdBinds = this.SubTable(Enum_BOTableNames.ES_RTF_IDBIND.ToString());
            BOTable subSignFld = this.SubTable(Enum_BOTableNames.ES_SignFld.ToString());

            foreach (ESRtFldStd fs in x.FldStdList)
            {
                subFldStds.SetFldValue("StdId", fs.StdId, rs0);
                subFldStds.SetFldValue("RtfId", x.Id, rs0);
                subFldStds.SetFldValue("No", fs.No, rs0);
                subFldStds.SetFldValue("OpCond", fs.OpCond, rs0);
                subFldStds.SetFldValue("Filter", fs.StdFilter, rs0);
                subFldStds.SetFldValue("FilterSpec", fs.StdFilterSpec, rs0);
                subFldStds.SetFldValue("FilterSpecListGrp", fs.ListGrpSpec, rs0);
                subFldStds.SetFldValue("TreeSeparateFill", fs.TreeSeparateFill ? 1 : 0, rs0);
                subFldStds.SetFldValue("ListMultiSel", fs.MultiSel ? 1 : 0, rs0);
                subFldStds.SetFldValue("AutoPopup", fs.AutoPopup, rs0);
                subFldStds.SetFldValue("ListFill", fs.ListFill, rs0);
                subFldStds.SetFldValue("AutoIdGen", (int)fs.AutoIdGen, rs0);

                subFldStds.SetFldValue("NoBindNoId", fs.NoBindNoId ? 1 : 0, rs0);
                subFldStds.SetFldValue("NewIdBindChg", fs.NewIdBindChg ? 1 : 0, rs0);
                subFldStds.SetFldValue("StdValRefresh", fs.StdValRefresh ? 1 : 0, rs0);
                subFldStds.SetFldValue("FilterNoMatch", fs.FilterNoMatch ? 1 : 0, rs0);
                subFldStds.SetFldValue("TreeRtnType", fs.TreeRtnType, rs0);
                subFldStds.SetFldValue("UseTypeOf2dBarcode", (int)fs.UseTypeOf2dBarcode, rs0);
                subFldStds.SetFldValue("BarcodeMia", fs.BarcodeMia ? 1 : 0, rs0);
                subFldStds.SetFldValue("BarcodeContainFldName", fs.BarcodeContainFldName ? 1 : 0, rs0);
                subFldStds.SetFldValue("DistinctFromSelf", fs.DistinctFromSelf ? 1 : 0, rs0);
                subFldStds.SetFldValue("CheckDescendant", fs.CheckDescendant ? 1 : 0, rs0);
                subFldStds.SetFldValue("StdMia", fs.StdMia ? 1 : 0, rs0);
                subFldStds.SetFldValue("LimitExpand", fs.LimitExpand ? 1 : 0, rs0);
                subFldStds.SetFldValue("MergeFill", fs.MergeFill ? 1 : 0, rs0);       
                subFldStds.SetFldValue("SeparatorChar",fs.SeparatorChar, rs0);
                subFldStds.SetFldValue("FillDirect", (int)fs.FillDirect, rs0);
                subFldStds.SetFldValue("SortByNode", fs.SortByNode ? 1 : 0, rs0);
                subFldStds.SetFldValue("DropdownMode", fs.DropdownMode ? 1 : 0, rs0);
                subFldStds.SetFldValue("LinkRtId", fs.LinkRtId, rs0);
                subFldStds.SetFldValue("LinkRtName", fs.LinkRtName, rs0);
                subFldStds.SetFldValue("LinkType", (int)fs.LinkType, rs0);

                // Signature controls also get an ES_SignFld row, written at the same index rs0 as
                // the control row.
                if (fs.StdType == CESEnum_StdType.stdSignature)
                {
                    subSignFld.SetFldValue("RtfId", x.Id,rs0);
                    subSignFld.SetFldValue("StdId", fs.StdId,rs0);
                    subSignFld.SetFldValue("BindRtfIds", fs.FldSign.BindRtfIds, rs0);
                    subSignFld.SetFldValue("UseSignPad", fs.FldSign.UseSignPad ? 1 : 0, rs0);
                    subSignFld.SetFldValue("UseHW", fs.FldSign.UseHW ? 1 : 0, rs0); //手写
                    subSignFld.SetFldValue("Float", fs.FldSign.Float ? 1 : 0, rs0); //浮动
                    subSignFld.SetFldValue("Style", fs.FldSign.Style, rs0);
                }
                
                rs0++;

                if (fs.BindList.Count > 0)
                {
                    //保存“绑定”信息
                    int rs = subIdBinds.RecordNum;
                    foreach (ESRtFldStd_BindTo nd in fs.BindList)
                    {
                        subIdBinds.SetFldValue("StdId", fs.StdId, rs);
                        subIdBinds.SetFldValue("RtfId", x.Id, rs);
                        subIdBinds.SetFldValue("PartId", nd.PartId, rs);
                        subIdBinds.SetFldValue("BindRtfId", nd.BindRtfId, rs);
                        // OCRPartType is written as PartType for every control type.
                        subIdBinds.SetFldValue("PartType", nd.OCRPartType, rs);
                    
                        rs++;
                    }
                }
            }
        }
        /// <summary>
        /// 保存链接配置
        /// </summary>
        private void SetLinkValues(ESRtField x)
        {
            // With no link type, no link rows are added.
            if (x.LinkType == Enum_LinkType.enolink)
            {
                return;
            }

            BOTable subRtLink = this.SubTable(Enum_BOTableNames.ES_RtfLink.ToString());
            int row = subRtLink.RecordNum;
            // No counts from 1 in collection order, so three links are numbered 1, 2 and 3.
            int no = 0;

            foreach (ESRtFldLink fl in x.FldLinks)
            {
                no++;
                subRtLink.SetFldValue("RtfId", x.Id, row);
                subRtLink.SetFldValue("No", no, row);
                subRtLink.SetFldValue("RtId", fl.LinkRtId, row);
                subRtLink.SetFldValue("Url", fl.LinkToUrl, row);
                subRtLink.SetFldValue("Para", fl.LinkPara, row);
                subRtLink.SetFldValue("EditMode", fl.LinkEditMode, row);
                subRtLink.SetFldValue("LinkIgnoreFill", fl.LinkIgnoreFill ? 1 : 0, row);
                subRtLink.SetFldValue("OpCond", fl.OpCond, row);
                subRtLink.SetFldValue("CheckAuth", fl.CheckAuth ? 1 : 0, row);
                subRtLink.SetFldValue("CloseOriCase", fl.CloseOriCase ? 1 : 0, row);
                subRtLink.SetFldValue("SaveOriCase", fl.SaveOriCase ? 1 : 0, row);

                row++;
            }
        }
        /// <summary>
        /// 保存属性配置
        /// </summary>
        private void SetPropBindValues(ESRtField x)
        {
            // With no bindings, no rows are added.
            if (x.PropBinds.Count == 0)
            {
                return;
            }

            BOTable subFldPropBinds = this.SubTable(Enum_BOTableNames.ES_Rtf_PropBind.ToString());
            // Rows are appended after the current count, one per binding.
            int rs = subFldPropBinds.RecordNum;
            foreach (ESRtFldPropBind nd in x.PropBinds)
            {
                subFldPropBinds.SetFldValue("RtfId", x.Id, rs);
                subFldPropBinds.SetFldValue("BindRtfId", nd.BindRtfId, rs);
                subFldPropBinds.SetFldValue("Type", nd.Type, rs);

                rs++;
            }
        }

        /// <summary>
        /// 保存 ES_Rtf_PropBind相关配置
        /// </summary>
        /// <param name="f"></param>
        internal bool SavePropBinds(ESRtField f)
        {
            // Replaces all property bindings of one field in one transaction: existing rows are
            // deleted by RtfId, then the current PropBinds are added. An empty PropBinds leaves
            // the field with no bindings.
            bool transStarted = false;
            try
            {

                this.BeginTrans(ref transStarted);

                BOTable subFldPropBinds = this.SubTable(Enum_BOTableNames.ES_Rtf_PropBind.ToString());
                subFldPropBinds.SetFilter("RtfId", f.Id);
                // A failed delete returns false without setting an error here; EndTrans still
                // runs.
                if (!subFldPropBinds.Delete(true))
                {
                    return false;
                }

                this.SetPropBindValues(f);
                if (!subFldPropBinds.Add2DB())
                {
                    // Add2DB inserts the rows just set by SetPropBindValues.
                    this.ThrowError(subFldPropBinds.ErrInfo);
                }

                return this.CommitTrans(ref transStarted);
            }
            catch (Exception er)
            {
                this.SetErr("Error in ESRtField:SaveFilePropBind: " + er.Message);
                return false;
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }
        /// <summary>
        /// 移除标准
        /// </summary>
        public bool RemoveStds(ref ESRtField f)
        {
            // Detaches every control from a field before one commit: StdType is set to 0, the
            // control, binding and signature rows are deleted, and the references of each control
            // are cleared.
            bool transStarted = false;
            try
            {
                this.ClearFilter();
                this.BeginTrans(ref transStarted);

                // Both the new and the original key value are the field id, which marks row 0 as
                // this field for the StdType-only update.
                MainTable.SetFldValue("RtfId", f.Id, f.Id);
                MainTable.SetFldValue("StdType", 0, 0, false);
                if (!MainTable.Update2DB(-1, "", "StdType"))
                {
                    return false;
                }

                BOTable subFldStds = null;

                subFldStds = this.SubTable(Enum_BOTableNames.ES_RTF_STD.ToString());
                subFldStds.SetFilter("RtfId", f.Id);
                if (!subFldStds.Delete(true))
                {
                    return false;
                }

                subFldStds = this.SubTable(Enum_BOTableNames.ES_RTF_IDBIND.ToString());
                subFldStds.SetFilter("RtfId", f.Id);
                if (!subFldStds.Delete(true))
                {
                    return false;
                }

                subFldStds = this.SubTable(Enum_BOTableNames.ES_SignFld.ToString());
                subFldStds.SetFilter("RtfId", f.Id);
                if (!subFldStds.Delete(true))
                {
                    return false;
                }

                for (int i = 0; i < f.FldStdList.Count; i++)
                {
                    // Empty relation lists clear the filter references of each control id. The
                    // field's condition references are cleared as well, once per control.
                    if (!this.m_refExpOper.SetDataRef(Enum_DataRef_RefType.eRefInStdFilter, f.FldStdList.Item(i).StdId.ToString(), "", "", "", "", f.Id.ToString()))
                    {
                        this.ThrowError(this.m_refExpOper.ErrInfo);
                    }

                    if (!this.m_refExpOper.SetDataRef(Enum_DataRef_RefType.eRefInOpCond, f.Id.ToString()))
                    {
                        this.ThrowError(this.m_refExpOper.ErrInfo);
                    }
                }

                bool R = this.CommitTrans(ref transStarted);
                if (R)
                {
                    // The in-memory list is cleared only after a successful commit.
                    f.FldStdList.Clear();
                }

                return R;
            }
            catch (Exception er)
            {
                this.SetErr("Error in ESRtField:RemoveStds: " + er.Message);
                return false;
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }
        /// <summary>
        /// 保存域 控件链接配置
        /// </summary>
        public bool SaveStds(ref ESRtField f)
        {
            // Saves one field's control configuration. Expressions are built and references
            // written first, so an invalid condition or filter throws before any row changes. The
            // main-row columns and three sub tables are written afterwards and committed together.
            bool transStarted = false;
            try
            {
                this.BeginTrans(ref transStarted);

                CheckOpCond(ref f);

                //检查过滤条件是否正确，并保存相关信息
                CheckStdFilters(ref f);         

                // Values are cleared after the checks and before this save's main row and control
                // rows are set.
                ClearValues();

                this.MainTable.SetFldValue("RtfId", f.Id, f.Id);
                // TreeFilter receives the OpCondSpec that CheckOpCond has just computed.
                this.MainTable.SetFldValue("StdType", f.StdType, 0, false);

                this.MainTable.SetFldValue("TreeFilter", f.OpCondSpec, 0, false);

                SetStdValues(f);//保存域配置


                if (!this.MainTable.Update2DB(-1, "", "StdType,TreeFilter"))
                {
                    return false;
                }

                // Each sub table is written by UpdateSubTable in turn, and any false return skips
                // the commit.
                if (!this.UpdateSubTable(Enum_BOTableNames.ES_RTF_STD.ToString()))
                {
                    return false;
                }

                if (!this.UpdateSubTable(Enum_BOTableNames.ES_RTF_IDBIND.ToString()))
                {
                    return false;
                }

                if (!this.UpdateSubTable(Enum_BOTableNames.ES_SignFld.ToString()))
                {
                    return false;
                }

                return this.CommitTrans(ref transStarted);
            }
            catch (Exception er)
            {
                this.SetErr("Error in ESRtField.SaveStds: " + er.Message);
                return false;
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }



        /// <summary>
        /// 移除链接
        /// </summary>
        public bool RemoveLink(ref ESRtField f)
        {
            // Removes all links of a field: LinkType is set to 0 on rows matching the RtfId
            // filter, the link rows are deleted, and the link-condition references are cleared
            // before the commit.
            bool transStarted = false;
            try
            {
                this.ClearValuesAndFilter();
                this.BeginTrans(ref transStarted);

                MainTable.SetFilter("RtfId", f.Id);
                MainTable.SetFldValue("LinkType", 0, 0, false);
                MainTable.UpdateByFilter("LinkType", -1);

                BOTable subRtLink = this.SubTable(Enum_BOTableNames.ES_RtfLink.ToString());
                subRtLink.SetFilter("RtfId", f.Id);
                subRtLink.Delete(true);

                if (!this.m_refExpOper.SetDataRef(Enum_DataRef_RefType.eRefInOpCondRtLink, f.Id.ToString()))
                {
                    this.ThrowError(this.m_refExpOper.ErrInfo);
                }

                bool R = this.CommitTrans(ref transStarted);
                if (R)
                {
                    // The in-memory link state changes only after a successful commit.
                    f.LinkType = Enum_LinkType.enolink;
                    f.FldLinks.Clear();
                }
                return R;
            }
            catch (Exception er)
            {
                this.SetErr("Error in ESRtField.RemoveLink: " + er.Message);
                return false;
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }

        /// <summary>
        /// Saves a field's link configuration. There is no catch block, so exceptions pass through
        /// the finally block, which ends the transaction, and reach the caller.
        /// </summary>
        public bool SaveLink(ref ESRtField x)
        {
            bool transStarted = false;
            try
            {
                this.BeginTrans(ref transStarted);

                ESType_RuleRelation relation = new ESType_RuleRelation();
                // Link conditions are built into OpCondSpecLinkRt, and the tables and fields they
                // use are recorded as eRefInOpCondRtLink references.
                x.OpCondSpecLinkRt = x.FldLinks.GetOpCondSpec(this.m_oConnState, x.RtId, x.Id, ref relation, "", "");

                if (!this.m_refExpOper.SetDataRef(Enum_DataRef_RefType.eRefInOpCondRtLink, x.Id.ToString(), relation.RelaRtts, relation.RelaRtfs, relation.RelaDataTables, relation.RelaDataFields, ""))
                {
                    this.ThrowError(this.m_refExpOper.ErrInfo);
                }

                // Template links need each LinkPara to start with a numeric field id before "=".
                // "101=205" adds 101 to rtfIds and the RttId of field 101, found through GetOne,
                // to rttIds; a non-numeric left side makes int.Parse throw.
                if (x.FldLinks.LinkType == Enum_LinkType.eLinkOptionalRt || x.FldLinks.LinkType == Enum_LinkType.eLinkToRt)
                {
                    string rtfIds = "";
                    string rttIds = "";
                    foreach (ESRtFldLink lnk in x.FldLinks)
                    {
                        string[] parts = lnk.LinkPara.Split('=');
                        string FldName = parts[0];
                        Pubfunc.f_appItemToList(FldName, ref rtfIds);
                        // GetOne clears and reloads MainTable, which is why values are cleared
                        // only after this loop and before the main row is set.
                        Pubfunc.f_appItemToList(this.GetOne(int.Parse(FldName)).RttId.ToString(), ref rttIds);
                    }
                    if (!this.m_refExpOper.SetDataRef(Enum_DataRef_RefType.eRefInRtLink, x.Id.ToString(), rttIds, rtfIds, "", "", ""))
                    {
                        this.ThrowError(this.m_refExpOper.ErrInfo);
                    }
                }

                this.ClearValues();

                this.MainTable.SetFldValue("RtfId", x.Id, x.Id_0);
                this.MainTable.SetFldValue("LinkType", (int)x.LinkType, 0, false);
                this.MainTable.SetFldValue("LinkOpSpec", x.OpCondSpecLinkRt, 0, false);

                SetLinkValues(x);//保存链接

                if (!this.MainTable.Update2DB(-1, "", "LinkType,LinkOpSpec"))
                {
                    this.ThrowError(this.MainTable.ErrInfo);
                }

                // This is the only UpdateSubTable call in the class that passes true as its second
                // argument.
                if (!this.UpdateSubTable(Enum_BOTableNames.ES_RtfLink.ToString(), true))
                {
                    return false;
                }

                return this.CommitTrans(ref transStarted);
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }

        /// <summary>
        /// 构造一个字段对应的自动编号标准
        /// </summary>
        /// <param name="f"></param>
        /// <param name="stdId"></param>
        /// <returns></returns>
        public bool GetIdPart(ref ESRtField f, int stdId)
        {
            // Replaces the field's controls with one auto-id control built from standard stdId.
            // Each id part becomes a binding with no bound field (BindRtfId 0).
            ESStdAutoIdRepo oIdOper = new ESStdAutoIdRepo();
            oIdOper.Connect(this.m_oDba);

            ESStdAutoId autoId = oIdOper.GetOne(stdId);

            // When the lookup fails, the field's existing controls are left untouched.
            if (autoId == null)
            {
                this.SetErr(oIdOper.ErrInfo);
                return false;
            }

            f.FldStdList.Clear();

            ESRtFldStd fldStd = new ESRtFldStd();
            fldStd.StdType = CESEnum_StdType.stdAutoId;
            fldStd.StdId = autoId.Id;
            fldStd.StdName = autoId.Name;
            f.FldStdList.Add(fldStd);

            CESType_IdPart id = null;
            for (int i = 0; i < autoId.Parts.Count; i++)
            {
                id = autoId.Parts[i];
                fldStd.BindList.Add(id.PartId, id.PartType, id.FixText, (int)id.SysVar, (int)id.YmdStyle, id.NumLen, 0, "", 0, 0);
            }
            
            return true;
        }

        /// <summary>
        /// 构造一个字段对应的二维码标准
        /// </summary>
        /// <param name="f"></param>
        /// <param name="stdId"></param>
        /// <returns></returns>
        public bool Get2dBarcodePart(ref ESRtField f, int stdId)
        {
            // Same as GetIdPart for a barcode standard, reading parts through PartNum and Getpart.
            // This repository connects with m_oConnState rather than with the accessor.
            ESStd2dBarCodeRepo oIdOper = new ESStd2dBarCodeRepo();
            oIdOper.Connect(this.m_oConnState);

            ESStd2dBarCode std2dBarCode = oIdOper.GetOne(stdId);

            if (std2dBarCode == null)
            {
                this.SetErr(oIdOper.ErrInfo);
                return false;
            }

            f.FldStdList.Clear();

            ESRtFldStd fldStd = new ESRtFldStd();
            fldStd.StdType = CESEnum_StdType.std2dBarcode;
            fldStd.StdId = std2dBarCode.Id;
            fldStd.StdName = std2dBarCode.Name;
            f.FldStdList.Add(fldStd);

            CESType_2dBarCodePart id = null;
            for (int i = 0; i < std2dBarCode.PartNum; i++)
            {
                id = std2dBarCode.Getpart(i);
                fldStd.BindList.Add(id.PartId, id.PartName, 0,"",0,0);
            }

            return true;
        }

        /// <summary>
        /// Builds one information-collection control from the ES_InfoCollectionPart rows of stdId.
        /// The sub table serves only as a query helper here, with its previous values and filter
        /// cleared first; StdName stays empty.
        /// </summary>
        public bool GetInfoCollectionPart(ref ESRtField f, int stdId)
        {
            BOTable oTmpBo = SubTable(Enum_BOTableNames.ES_InfoCollectionPart.ToString());
            oTmpBo.ClearValuesAndFilter();
            oTmpBo.SetFilter("StdId", stdId);

            if (!oTmpBo.GetList(false))
            {
                this.SetErr(oTmpBo.ErrInfo);
                return false;
            }

            f.FldStdList.Clear();

            ESRtFldStd fldStd = new ESRtFldStd();
            fldStd.StdType = CESEnum_StdType.stdInfoCollection;
            fldStd.StdId = stdId;
            f.FldStdList.Add(fldStd);

            for (int i = 0; i < oTmpBo.RecordNum; i++)
            {
                fldStd.BindList.Add(oTmpBo.GetFldValue<int>("PartId", i), oTmpBo.GetFldValue<string>("PartName", i),0,"",0,0);
            }

            return true;
        }

        /// <summary>
        /// Same as GetInfoCollectionPart for OCR parts, passing each part's PartType as the last
        /// binding argument.
        /// </summary>
        public bool GetOCRPart(ref ESRtField f, int stdId)
        {
            BOTable oTmpBo = SubTable(Enum_BOTableNames.ES_OCRParts.ToString());
            oTmpBo.ClearValuesAndFilter();
            oTmpBo.SetFilter("StdId", stdId);

            if (!oTmpBo.GetList(false))
            {
                this.SetErr(oTmpBo.ErrInfo);
                return false;
            }

            f.FldStdList.Clear();

            ESRtFldStd fldStd = new ESRtFldStd();
            fldStd.StdType = CESEnum_StdType.stdOCR;
            fldStd.StdId = stdId;
            f.FldStdList.Add(fldStd);

            for (int i = 0; i < oTmpBo.RecordNum; i++)
            {
                fldStd.BindList.Add(oTmpBo.GetFldValue<int>("PartId", i), oTmpBo.GetFldValue<string>("PartName", i),0,"",0,oTmpBo.GetFldValue<int>("PartType", i));
            }

            return true;
        }

        /// <summary>
        /// 从Xml获取字段配置信息,并校验合法性(由于在事务中进行同步，异常会回滚)
        /// </summary>
        /// <param name="fldE">Xml标记</param>
        /// <param name="x">RtField</param>
        /// <param name="dtName">字段所在表名</param>
        /// <param name="doc">用于创建节点的文档</param>
        internal void ImportFromXml(XmlElement fldE, ref ESRtField x, string dtName, XmlDocument doc, string stdCfg, ref bool stdMissing, string UserName = "")
        {
            //链接
            ReadLinksFromXml(fldE, ref x, dtName, doc);
            // Imports one field's settings from XML in three steps: links, controls, then property
            // bindings, each read and then saved. A failed save throws with the repository's error
            // text.
            if (!SaveLink(ref x))
            {
                this.ThrowError(this.ErrInfo);
            }

            //控件设置
            ReadStdsFromXml(fldE, ref x, dtName, doc, stdCfg, ref stdMissing, UserName);
            if (!SaveStds(ref x))
            {
                this.ThrowError(this.ErrInfo);
            }

            //属性设置
            ReadPropBindsFromXml(fldE, x, dtName, doc);
            // Property bindings are saved last, after links and controls.
            if (!SavePropBinds(x))
            {
                this.ThrowError(this.ErrInfo);
            }
        }
        /// <summary>
        /// 从Xml获取ES_Rtf_PropBind相关配置信息，并校验合法性
        /// </summary>
        /// <param name="fldE"></param>
        /// <param name="x"></param>
        /// <param name="dtName"></param>
        /// <param name="doc"></param>
        private void ReadPropBindsFromXml(XmlElement fldE, ESRtField x, string dtName, XmlDocument doc)
        {
            // Property bindings come from a "filePropBinds" child when present, otherwise from
            // "fldPropBinds". With neither, the field's bindings are left unchanged.
            XmlNode propBinds = fldE.SelectSingleNode("./filePropBinds"); //兼容老文件
            if (propBinds == null)
            {
                propBinds = fldE.SelectSingleNode("./fldPropBinds");
            }

            if (propBinds == null)
            {
                return;
            }

            x.PropBinds.Clear();
            int bindId;
            ESRtFldPropBind fa; 
            foreach (XmlElement fileE in propBinds.ChildNodes)
            {
                fa = new ESRtFldPropBind();
                // The type attribute must be an integer. GetAttribute returns an empty string for
                // a missing attribute, which makes int.Parse throw.
                fa.Type = (FldPropType)int.Parse(fileE.GetAttribute("type"));
                fa.BindRtfName = Pubfunc.getNodeAttr(fileE, "bindRtfName", "");
                

                // The bound name is looked up in table dtName of the field's template, and names
                // that resolve to 0 are dropped.
                bindId = GetRtfId(dtName, fa.BindRtfName, x.RtId);
                if (bindId != 0)
                {
                    fa.BindRtfId = bindId;
                    x.PropBinds.Add(fa);
                }
            }
        }
        
        /// <summary>
        /// Reads link settings from XML, replacing table.field names with RtfIds. The link type is
        /// read first; with enolink, FldLinks is left untouched and nothing more is read.
        /// </summary>
        internal void ReadLinksFromXml(XmlElement fldE, ref ESRtField x, string dtName, XmlDocument doc)
        {
            x.LinkType = (Enum_LinkType)Pubfunc.getNodeAttr(fldE, "LinkType", 0);
            if (x.LinkType == Enum_LinkType.enolink)
            {
                return;
            }
            if (x.LinkType == Enum_LinkType.eLinkOptionalRt)
            {
                // Optional template links set ChgLinkOpCond.
                x.ChgLinkOpCond = true;
            }

            XmlElement flLksE = (XmlElement)fldE.SelectSingleNode("FldLinks");
            ESRtFldLink fl = null;
            string st = "";
            string[] tk = null;
            cTmpRepo tmpRepo = new cTmpRepo();
            tmpRepo.Connect(this.m_oConnState);

            // Without a FldLinks child, a clone of the field element is wrapped in a new FldLinks
            // element, so the field's own attributes are read as a single link.
            if (flLksE == null)
            {
                flLksE = doc.CreateElement("FldLinks");
                flLksE.AppendChild(fldE.Clone());
            }

            x.FldLinks.Clear();
            string Pln = "";
            string Pmd = "";
            string Sln = "";
            string Smd = "";
            string cond_old_para = "";

            int posStart, posEnd;
            foreach (XmlElement e in flLksE.ChildNodes)
            {
                fl = new ESRtFldLink();
                fl.LinkEditMode = (CESEnum_linkOpenType)Pubfunc.getNodeAttr(e, "LinkEditMode", 0);
                // LinkIgnoreFill defaults to true when the attribute is absent; the other flags
                // default to false.
                fl.LinkIgnoreFill = Pubfunc.getNodeAttr(e, "LinkIgnoreFill", 1) == 0 ? false : true;
                fl.OpCond = Pubfunc.getNodeAttr(e, "opCond", "");
                fl.CheckAuth = Pubfunc.getNodeAttr(e, "CheckAuth", 0) == 0 ? false : true;
                fl.CloseOriCase = Pubfunc.getNodeAttr(e, "CloseOriCase", 0) == 0 ? false : true;
                fl.SaveOriCase = Pubfunc.getNodeAttr(e, "SaveOriCase", 0) == 0 ? false : true;

                if (x.LinkType == Enum_LinkType.eLinkToRt || x.LinkType == Enum_LinkType.eLinkOptionalRt)
                {
                    fl.LinkRtName = Pubfunc.getNodeAttr(e, "LinkRtName", "");
                    // Template links resolve the template name to an RtId. An unknown name
                    // switches the field's link type to enolink, though the link is still added
                    // below.
                    fl.LinkRtId = tmpRepo.GetRtIdByName(fl.LinkRtName);
                    if (string.IsNullOrEmpty(fl.LinkRtId))
                    {
                        x.LinkType = Enum_LinkType.enolink;
                    }
                }
                else
                {
                    fl.LinkToUrl = Pubfunc.getNodeAttr(e, "LinkUrl", "");

                    // Brace placeholders are replaced by the RtfId of the named table.field in
                    // this template, and the braces stay. "page?id={Orders.No}" becomes
                    // "page?id={57}" when that field has id 57, or "{0}" when it does not exist.
                    // Each next search starts one character after the brace just handled.
                    if (fl.LinkToUrl.Contains("{"))
                    {
                        posStart = fl.LinkToUrl.IndexOf("{");
                        while (posStart > -1)
                        {
                            posEnd = fl.LinkToUrl.IndexOf("}", posStart);
                            st = fl.LinkToUrl.Substring(posStart, posEnd - posStart + 1);
                            st = st.Substring(1, st.Length - 2);
                            fl.LinkToUrl = fl.LinkToUrl.Substring(0, posStart + 1) + GetRtfId(st.Split('.')[0], st.Split('.')[1], x.RtId).ToString() + fl.LinkToUrl.Substring(posEnd);
                            posStart = fl.LinkToUrl.IndexOf("{", posStart + 1);
                        }
                    }
                }

                // URL links have no template id, so they are added under an empty key.
                x.FldLinks.Add(fl.LinkRtId, fl);

                st = Pubfunc.getNodeAttr(e, "LinkPara", "");
                if (string.IsNullOrEmpty(st))
                {
                    continue;
                }

                // Each comma item has the form "Table.Field=Table.Field", optionally followed by
                // ":" and more text.
                tk = st.Split(',');
                foreach (string s in tk)
                {
                    cond_old_para = s;
                    ParseLinkPara(cond_old_para, ref Pln, ref Pmd, ref Sln, ref Smd, dtName);

                    // The left side names a field of the linked template and is resolved against
                    // fl.LinkRtId; the right side is resolved against the current template.
                    // "Cust.Id=Ord.CustId:1" becomes "31=88:1" when those fields have ids 31 and
                    // 88.
                    if (!string.IsNullOrEmpty(Pln) && !string.IsNullOrEmpty(Pmd))
                    {
                        cond_old_para = cond_old_para.Replace(Pln + "." + Pmd, GetRtfId(Pln, Pmd, fl.LinkRtId).ToString());
                    }

                    cond_old_para = cond_old_para.Replace(Sln + "." + Smd, GetRtfId(Sln, Smd, x.RtId).ToString());
                    // Converted items are appended to the link's comma list.
                    Pubfunc.f_appItemToList(cond_old_para, ref fl.LinkPara, ",", false);
                }
            }
        }

        /// <summary>
        /// 将"表.字段=表.字段"格式的链接参数拆分为两侧的表名和字段名
        /// </summary>
        /// <param name="para">链接参数</param>
        /// <param name="strFldName"></param>
        /// <param name="strRtName"></param>
        /// <param name="strSFldName"></param>
        /// <param name="strSRtName"></param>
        /// <param name="dtName">右侧未指定表名时使用的表名</param>
        private void ParseLinkPara(string para, ref string strFldName, ref string strRtName, ref string strSFldName, ref string strSRtName, string dtName = "")
        {
            // Splits a link item into table and field for each side; the callers' GetRtfId calls
            // show that the first and third out arguments receive the table part. Text after ":"
            // is dropped first, and an item with no "=" leaves all four outputs as they were.
            int pos = -1;
            pos = -1;
            pos = para.IndexOf(':');
            if (pos >= 0)
            {
                para = para.Substring(0, pos);
            }
            pos = para.IndexOf('=');
            if (pos < 0)
            {
                return;
            }

            string st = para.Substring(0, pos);
            string exp = para.Substring(pos + 1);

            Pubfunc.SplitStr(st, ".", ref strFldName, ref strRtName);
            if (!Pubfunc.SplitStr(exp, ".", ref strSFldName, ref strSRtName))
            {
                //格式1，不带表名
                strSFldName = dtName;
                // A right side with no dot is a bare field name of table dtName, so
                // "Cust.Id=CustId" with dtName "Ord" gives "Ord" and "CustId".
                strSRtName = exp;
            }
        }
        /// <summary>
        /// Rebuilds a field's control list from XML, then its id-part bindings. The list is cleared
        /// first, so a field element without StdType ends up with no controls.
        /// </summary>
        private void ReadStdsFromXml(XmlElement x, ref ESRtField cfg, string dtName, XmlDocument doc, string stdCfg, ref bool stdMissing, string UserName = "")
        {
            cfg.FldStdList.Clear();
            CESEnum_StdType stdType = CESEnum_StdType.unknown;

            stdType = (CESEnum_StdType)Pubfunc.getNodeAttr(x, "StdType", 0);
            if (stdType == CESEnum_StdType.unknown)
            {
                return;//没有指定标准类型
            }

            XmlElement fldStdsE = null;

            bool isOldStdStru = false; //兼容老格式
            // Old-format elements carry StdName directly and are wrapped in a synthetic FldStds
            // element, so the loop below handles one control either way.
            if (x.Attributes.GetNamedItem("StdName") == null)
            {
                fldStdsE = (XmlElement)x.SelectSingleNode("FldStds");
            }
            else
            {
                fldStdsE = doc.CreateElement("FldStds");
                fldStdsE.AppendChild(x.Clone());
                isOldStdStru = true;
            }

            ESRtFldStd oCfgStd = null;
            int i = 0;
            foreach (XmlElement xd in fldStdsE.ChildNodes)
            {
                // A control that cannot be resolved comes back as null. It is skipped, and
                // stdMissing tells the caller a control was lost.
                oCfgStd = ReadStdFromXml(xd, dtName, cfg.RtId, stdCfg, isOldStdStru, UserName);
                if (oCfgStd == null)
                {
                    stdMissing = true;
                }
                else
                {
                    // Numbering is consecutive over the controls that loaded: if the second of
                    // three fails, the others get 1 and 2.
                    i++;
                    oCfgStd.No = i;                    
                    cfg.FldStdList.Add(oCfgStd);
                }
            }
            
            //控件变换，重新绑定
            switch (stdType)
            {
                // Only these four control types read an idParts child, and without that child no
                // bindings are read.
                case CESEnum_StdType.stdAutoId:
                case CESEnum_StdType.std2dBarcode:
                case CESEnum_StdType.stdInfoCollection:
                case CESEnum_StdType.stdOCR:
                    {
                        XmlElement idParts = (XmlElement)x.SelectSingleNode("idParts");
                        if (idParts == null)
                        {
                            return;
                        }

                        ReadIdPartsFromXml(idParts, ref cfg);
                    }
                    break;
            }
        }

        /// <summary>
        /// 依次设置x中包含的所有id
        /// </summary>
        private void ReadIdPartsFromXml(XmlElement x, ref ESRtField y)
        {
            // Reads id-part bindings from an idParts element into y.FldIdBinds. Each bindRtfName
            // "Table.Field" is resolved in the field's own template, and parts whose name is not
            // found are not added.
            ESRtFldStd_BindTo rfb = null;


            // Barcode fields whose first control links to another template also resolve
            // linkRtfName against that template and store the found RtfId in PartId.
            bool is2dBarcodeLinkFld = y.StdType == CESEnum_StdType.std2dBarcode && y.FldStdList.Count > 0
                && y.FldStdList[0].LinkType != CesEnum_2dBarcodeLinkType.None;

            string lStrRtName = "";
            string fName = "";
            int bindId = 0;
            foreach (XmlElement nid in x.ChildNodes)
            {
                rfb = new ESRtFldStd_BindTo();
                if (y.StdType == CESEnum_StdType.stdAutoId)
                {
                    // Auto-id parts default to the thisCaseVar type.
                    rfb.Type = CESEnum_IdPartType.thisCaseVar; //默认为本案变量
                }

                rfb.PartId = Pubfunc.getNodeAttr(nid, "partId", 0);

                //数据表达式域BindTo
                rfb.BindRtfName = Pubfunc.getNodeAttr(nid, "bindRtfName", "");
                Pubfunc.SplitStr(rfb.BindRtfName, ".", ref lStrRtName, ref fName);
                bindId = GetRtfId(lStrRtName, fName, y.RtId);

                if (bindId != 0)
                {
                    rfb.BindRtfId = bindId;
                    y.FldIdBinds.Add(rfb);
                }

                if (is2dBarcodeLinkFld)
                {
                    rfb.Content = Pubfunc.getNodeAttr(nid, "linkRtfName", "");
                    if (!string.IsNullOrEmpty(rfb.Content))
                    {
                        Pubfunc.SplitStr(rfb.Content, ".", ref lStrRtName, ref fName);
                        bindId = GetRtfId(lStrRtName, fName, y.FldStdList[0].LinkRtId);

                        if (bindId != 0)
                        {
                            // If linkRtfName cannot be resolved, the PartId read from the XML is
                            // kept.
                            rfb.PartId = bindId;
                        }
                    }
                }
               
            }
        }

        /// <summary>
        /// 将xml变换成配置信息
        /// </summary>
        /// <param name="x">控件属性中的一个XML,该函数也处理Rt属性中的一个XML</param>
        /// <returns></returns>
        private ESRtFldStd ReadStdFromXml(XmlElement x, string dtName, string rtId, string stdCfg, bool isOldStdStru = false, string UserName = "")
        {
            // Turns one control element into an ESRtFldStd: the standard is found or imported
            // according to StdType, then the attributes are copied. Any exception is pushed onto
            // the error list and yields null, which the caller counts as a missing control.
            try
            {
                //设置标准

                string stdName = Pubfunc.getNodeAttr(x, "StdName", "");
                // The "std" child holds the standard's own definition for the importing
                // repositories.
                XmlElement stdE = (XmlElement)x.SelectSingleNode("std");
                CESEnum_StdType stdType = (CESEnum_StdType)Pubfunc.getNodeAttr(x, "StdType", 0);

                int stdId = 0;
                ESStdList oCwList = null;
                bool idGen = false;


                // Each branch yields a standard id. System variables are found by name, signature
                // and OCR take the first standard of their type, and the others import or match
                // the definition; types not listed keep 0.
                switch (stdType)
                {
                    case CESEnum_StdType.stdSysvar:
                        ESFillStdRepo FillStdRepo = new ESFillStdRepo();
                        FillStdRepo.Connect(this.m_oConnState);
                        CESType_FilterDropdown FillStdFilter = new CESType_FilterDropdown();
                        FillStdFilter.stdType = CESEnum_StdType.stdSysvar;
                        FillStdFilter.Name = stdName;
                        ESFillStds FillStds = FillStdRepo.GetAll(FillStdFilter);
                        // A null result throws, and the catch below turns that into a null return.
                        if (FillStds == null)
                        {
                            this.ThrowError(FillStdRepo.ErrInfo);
                        }

                        // When several system-variable standards match the name, the first is
                        // used.
                        if (FillStds.Count > 0)
                        {
                            stdId = FillStds.Item(0).Id;
                        }

                        break;
                    case CESEnum_StdType.stdAutoId:
                        ESStdAutoIdRepo oIdRepo = new ESStdAutoIdRepo();
                        oIdRepo.Connect(this.m_oConnState);
                        // The auto-id import also reports through idGen, which the old-format
                        // branch below uses.
                        stdId = oIdRepo.ImportOneIdNode(stdE, stdName, ref idGen);
                        break;
                    case CESEnum_StdType.stdDropdown:
                        ESStdDropdownRepo oDropdownRepo = new ESStdDropdownRepo();
                        oDropdownRepo.Connect(this.m_oConnState);
                        stdId = oDropdownRepo.ImportFromXml(stdE, stdName);
                        if (stdId == 0)
                        {
                            // The error is recorded, but execution continues to the stdId check,
                            // which returns null.
                            SetErr(oDropdownRepo.ErrInfo);
                        }
                        break;
                    case CESEnum_StdType.stdList:

                        ESStdListRepo oListRepo = new ESStdListRepo();
                        oListRepo.Connect(this.m_oConnState);
                        stdId = oListRepo.f_impStdListFromXml(stdE, stdName, ref oCwList);
                        if (stdId == 0)
                        {
                            SetErr(oListRepo.ErrInfo);
                        }
                        break;
                    case CESEnum_StdType.stdTree:
                        ESStdTreeRepo oTreeRepo = new ESStdTreeRepo();
                        oTreeRepo.Connect(this.m_oConnState);
                        stdId = oTreeRepo.ImportFromXml(stdE, stdName);
                        if (stdId == 0)
                        {
                            SetErr(oTreeRepo.ErrInfo);
                        }
                        break;
                    case CESEnum_StdType.std2dBarcode:
                        ESStd2dBarCodeRepo barcodeRepo = new ESStd2dBarCodeRepo();
                        barcodeRepo.Connect(this.m_oConnState);
                        stdId = barcodeRepo.GetIdForImport(stdE, stdCfg, stdName);
                        if (stdId == 0)
                        {
                            SetErr(barcodeRepo.ErrInfo);
                        }
                        break;
                    case CESEnum_StdType.stdSignature:
                    case CESEnum_StdType.stdOCR:
                        ESFillStdRepo oFillStdRepo = new ESFillStdRepo();
                        oFillStdRepo.Connect(this.m_oConnState);
                        CESType_FilterDropdown Filter = new CESType_FilterDropdown();
                        Filter.stdType = stdType;
                        ESFillStds oFillStds = oFillStdRepo.GetAll(Filter);

                        if (oFillStds != null && oFillStds.Count > 0)
                        {
                            stdId = oFillStds.Item(0).Id;
                        }
                        break;

                    case CESEnum_StdType.stdFormControl://通用窗体										
                        ESStdFormControlRepo oFCRepo = new ESStdFormControlRepo();
                        oFCRepo.Connect(this.m_oConnState);
                        stdId = oFCRepo.DesignStdFormControl_FromXmlNode(stdE, stdName);
                        if (stdId == 0)
                        {
                            SetErr(oFCRepo.ErrInfo);
                        }
                        break;
                }

                if (stdId == 0)
                {
                    // Without a standard there is no control.
                    return null;
                }

                //控件属性初始化
                ESRtFldStd oCurFld = new ESRtFldStd();
                oCurFld.StdId = stdId;
                oCurFld.StdName = stdName;
                oCurFld.StdType = stdType;
                // StdFilter keeps the raw filter text; CheckStdFilters builds its spec when the
                // controls are saved.
                oCurFld.StdFilter = Pubfunc.getNodeAttr(x, "StdFilter", "");
                oCurFld.TreeSeparateFill = (Pubfunc.getNodeAttr(x, "TreeSeparateFill", 0) == 1);
                            
                //签名控件配置属性
                oCurFld.FldSign.UseHW = (Pubfunc.getNodeAttr(x, "UseHW", 0) == 1);
                // Signature attributes are read for every control type, but SetStdValues saves
                // them only for signature controls.
                oCurFld.FldSign.UseSignPad = (Pubfunc.getNodeAttr(x, "UseSignPad", 0) == 1);
                oCurFld.FldSign.BindRtfNames = Pubfunc.getNodeAttr(x, "BindRtfNames", "");
                oCurFld.FldSign.Float = (Pubfunc.getNodeAttr(x, "Float", 0) == 1);
                oCurFld.FldSign.Style = Pubfunc.getNodeAttr(x, "Style", "");

                //如果绑定了关联字段，则将字段完整名称转换成Id
                if (!string.IsNullOrEmpty(oCurFld.FldSign.BindRtfNames))
                {
                    // BindRtfNames is a "||"-separated list of "Table.Field" names, each turned
                    // into "RttId.RtfId" using the template's tables. "Ord.Amt||Ord.Qty" becomes
                    // "12.301||12.302" when table Ord has id 12. With a UserName, names in each
                    // item are replaced first.
                    ESRtTableRepo oRTRepo = new ESRtTableRepo();
                    oRTRepo.Connect(this.m_oConnState);

                    ESRtTables RTs = oRTRepo.GetRtTablesOnRt(rtId, true);
                    string[] Objs = oCurFld.FldSign.BindRtfNames.Split(new string[] { "||" }, StringSplitOptions.RemoveEmptyEntries);
                    string tempObj = "";
                    string tempRt = "";
                    string tempRf = "";
                    foreach (string s in Objs)
                    {
                        tempObj = s;
                        if (!string.IsNullOrEmpty(UserName))
                        {
                            tempObj = RulePubFunc.ReplaceNameInExpr(s, UserName, "");
                        }
                        tempRt = tempObj.Split('.')[0];
                        tempRf = tempObj.Split('.')[1];
                        Pubfunc.f_appItemToList(RTs.Item(tempRt).Id + "." + RTs.Item(tempRt).Fields.Item(tempRf).Id, ref oCurFld.FldSign.BindRtfIds, "||");
                    }
                }

                //控件属性
                if (x.Attributes.GetNamedItem("StdLstIsMultiSel") != null)
                {
                    // The multi-select flag comes from StdLstIsMultiSel when that attribute
                    // exists, otherwise from StdIsMultiSel.
                    oCurFld.MultiSel = Pubfunc.getNodeAttr(x, "StdLstIsMultiSel", 0) == 1;
                }
                else
                {
                    oCurFld.MultiSel = Pubfunc.getNodeAttr(x, "StdIsMultiSel", 0) == 1;
                }
                // AutoPopup is -1 when the attribute is absent.
                oCurFld.AutoPopup = Pubfunc.getNodeAttr(x, "AutoPopup", -1);

                oCurFld.DistinctFromSelf = (Pubfunc.getNodeAttr(x, "DistinctFromSelf", 0) == 1);

                oCurFld.CheckDescendant = Pubfunc.getNodeAttr(x, "CheckDescendant", 0) == 0 ? false : true;

                oCurFld.StdValRefresh= Pubfunc.getNodeAttr(x, "stdValRefresh", 0) == 0 ? false : true;

                // OpCond keeps the raw condition text; CheckOpCond builds its spec when the
                // controls are saved.
                oCurFld.OpCond = Pubfunc.getNodeAttr(x, "opCond", "");

                oCurFld.FilterNoMatch = Pubfunc.getNodeAttr(x, "filterNoMatch", 0) == 0 ? false : true;

                oCurFld.TreeRtnType = Pubfunc.getNodeAttr(x, "treeRtnType", 0);

                oCurFld.StdMia = (Pubfunc.getNodeAttr(x, "StdMia", 0) == 1);

                oCurFld.LimitExpand = (Pubfunc.getNodeAttr(x, "LimitExpand", 0) == 1);

                oCurFld.MergeFill = (Pubfunc.getNodeAttr(x, "MergeFill", 0) == 1);

                oCurFld.SeparatorChar = Pubfunc.getNodeAttr(x, "SeparatorChar", "");

                oCurFld.FillDirect = (CesEnum_FillDirect)Pubfunc.getNodeAttr(x, "FillDirect", 0);

                oCurFld.SortByNode = Pubfunc.getNodeAttr(x, "SortByNode", 0) == 1;

                oCurFld.DropdownMode = Pubfunc.getNodeAttr(x, "DropdownMode", 0) == 1;

                oCurFld.LinkRtName = Pubfunc.getNodeAttr(x, "LinkRtName", "");

                oCurFld.LinkType = (CesEnum_2dBarcodeLinkType)Pubfunc.getNodeAttr(x, "LinkType", 0);

                if (!string.IsNullOrEmpty(oCurFld.LinkRtName))
                {
                    cTmpRepo oXfnRepo = new cTmpRepo();
                    oXfnRepo.Connect(this.m_oDba);
                    // The linked template name is resolved to its RtId through a template
                    // repository on this accessor.
                    oCurFld.LinkRtId = oXfnRepo.GetRtIdByName(oCurFld.LinkRtName);
                }

                // Old-format elements derive only AutoIdGen, and only for auto-id controls: Save
                // when the import reported idGen, the enum default otherwise. New-format elements
                // read six attributes directly.
                if (isOldStdStru)
                {
                    if (oCurFld.StdType == CESEnum_StdType.stdAutoId)
                    {
                        oCurFld.AutoIdGen = idGen ? CesEnum_AutoIdGen.Save : default(CesEnum_AutoIdGen);
                    }
                }
                else
                {
                    oCurFld.AutoIdGen = (CesEnum_AutoIdGen)Pubfunc.getNodeAttr(x, "autoIdGen", 0);

                    oCurFld.NoBindNoId = Pubfunc.getNodeAttr(x, "noBindNoId", 0) == 0 ? false : true;

                    oCurFld.NewIdBindChg = Pubfunc.getNodeAttr(x, "newIdBindChg", 0) == 0 ? false : true;

                    oCurFld.UseTypeOf2dBarcode = (CesEnum_UseTypeOf2dBarcode)Pubfunc.getNodeAttr(x, "useTypeOf2dBarcode", 0);

                    oCurFld.BarcodeMia = Pubfunc.getNodeAttr(x, "BarcodeMia", 0) == 0 ? false : true;

                    oCurFld.BarcodeContainFldName = Pubfunc.getNodeAttr(x, "BarcodeContainFldName", 0) == 0 ? false : true;
                }

                //处理列表扩展信息                
                string yt = Pubfunc.getNodeAttr(x, "ListFill", "");
                // ListFill maps list columns to fields as comma items "ListField[:suffix]->Field",
                // and each side becomes an id. "Code:upper->CustCode" becomes "14:upper->88" when
                // list column Code has FldId 14 and field CustCode has RtfId 88; items with either
                // side unresolved are dropped.
                if (!string.IsNullOrEmpty(yt))
                {
                    string newStr = "";
                    string[] tk = yt.Split(',');
                    string Fls = "";
                    string Rts = "";
                    int iPos = -1;
                    string strCustomFunc = "";
                    int cfgFldId = 0; //由于Fld在第一阶段中只存储必要的静态域，没有完全构造成功，所以需要到基础定义表中去查该域Id
                    int pSubFldId = 0; //lst中的域Id

                    for (int i = 0; i < tk.Length; i++)
                    {
                        Pubfunc.SplitStr(tk[i], "->", ref Fls, ref Rts);
                        strCustomFunc = "";

                        //先将"xfnFldName(参数)"形式变为xfnFldName和参数
                        iPos = Fls.IndexOf(':');
                        if (iPos >= 0)
                        {
                            strCustomFunc = Fls.Substring(iPos);
                            Fls = Fls.Substring(0, iPos);
                        }

                        //找c表中的FldId
                        cfgFldId = GetRtfId(dtName, Rts, rtId);
                        //找b表中的FldId
                        pSubFldId = 0;
                        // The list column id is looked up by name among the fields of the list
                        // returned by the list import.
                        for (int k = 0; k < oCwList.CountListFld; k++)
                        {
                            if (oCwList.ListFld(k).FldName == Fls)
                            {
                                pSubFldId = oCwList.ListFld(k).FldId;
                                break;
                            }
                        }

                        if (cfgFldId != 0 && pSubFldId != 0)
                        {
                            Pubfunc.f_appItemToList(pSubFldId.ToString() + strCustomFunc + "->" + cfgFldId.ToString(), ref newStr, ",", false);
                        }
                    }

                    // The converted list replaces the raw attribute text.
                    oCurFld.ListFill = newStr;
                }

                return oCurFld;
            }
            catch (Exception e)
            {
                this.PushErr(e.Message);
                return null;
            }
        }

        /// <summary>
        /// 通过表名、字段名得到RtfId, 若不存在则返回0
        /// </summary>
        /// <param name="rtName"></param>
        /// <param name="rfName"></param>
        /// <param name="rtId"></param>
        /// <returns></returns>
        internal int GetRtfId(string rtName, string rfName, string rtId)
        {            
            // Looks up one RtfId by table name, field name and template, and returns 0 when
            // nothing matches. It clears MainTable values and filters, so callers cannot rely on
            // MainTable state across this call.
            MainTable.ClearValuesAndFilter();
            MainTable.SetFilter("DtName", rtName);
            MainTable.SetFilter("FldName", rfName);
            MainTable.SetFilter("RtId", rtId);

            if (!MainTable.GetOne("RtfId", false))
            {
                this.ThrowError(MainTable.ErrInfo);
            }

            if (MainTable.RecordNum == 0)
            {
                return 0;
            }
            else
            {
                return MainTable.GetFldValue<int>("RtfId", 0);
            }
        }

        /// <summary>
        /// 检查字段name是否在x所在的表中是唯一的
        /// </summary>      
        public bool CheckUnique(ESRtField x, string name)
        {
            // Returns true when no other field of the same table (RtfId <> x.Id) uses name. The
            // first query filters on FldName; the name filter is then set to empty and FldAlias is
            // filtered instead.
            try
            {
                MainTable.ClearValuesAndFilter();
                MainTable.SetFilter("RttId", x.RttId);
                MainTable.SetFilter("RtfId", x.Id, "<>");
                MainTable.SetFilter("FldName", name);
                if (!MainTable.GetList(false, "RtfId,FldName,FldAlias", "", false))
                {
                    throw new ESCustomedException(MainTable.ErrDescription);
                }

                MainTable.SetFilter("FldName", "");
                MainTable.SetFilter("FldAlias", name);
                if (!MainTable.GetList(false, "RtfId,FldName,FldAlias", "", true))
                {
                    throw new ESCustomedException(MainTable.ErrDescription);
                }

                // The result is read from RecordNum after the alias query, whose last GetList
                // argument is true where the first query's is false.
                return MainTable.RecordNum == 0;
            }
            catch (Exception er)
            {
                // A false return can also mean a query failed, in which case ErrInfo holds the
                // message.
                this.SetErr(er.Message);
                return false;
            }
        }

        /// <summary>
        /// 保存域数据格式
        /// </summary>
        /// <param name="f"></param>
        public bool SaveDataFormat(ESRtField f)
        {
            // Writes only DataFormat and DFApplyToStdList for one field, inside a transaction.
            bool transStarted = false;
            try
            {
                this.BeginTrans(ref transStarted);

                UpdateFields(f, "DataFormat,DFApplyToStdList");

                return this.CommitTrans(ref transStarted);
            }
            catch (Exception er)
            {
                this.SetErr("Error in ESRtField.SaveDataFormat: " + er.Message);
                return false;
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }
        /// <summary>
        /// 移除域格式
        /// </summary>      
        public bool RemoveDataFormat(ref ESRtField f)
        {
            // Clears the stored data format of one field, and the in-memory value after a
            // successful commit.
            bool transStarted = false;
            try
            {
                this.ClearValuesAndFilter();
                MainTable.SetFldValue("RtfId", f.Id, f.Id);
                MainTable.SetFldValue("DataFormat", "", 0, false);

                //设置事务
                this.BeginTrans(ref transStarted);

                //保存ES_Rtfs表中的相关字段
                MainTable.Update2DB(-1, "", "DataFormat");

                bool R = this.CommitTrans(ref transStarted);
                if (R)
                {
                    f.DataFormat = "";
                }

                return R;
            }
            catch (Exception er)
            {
                this.SetErr("Error in ESRtField.RemoveDataFormat: " + er.Message);
                return false;
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }
    
        #region 初始化表

        /// <summary>
        /// 删除Fld(由于会删除字段，所以该操作无法在事务中进行)
        /// </summary>
        /// <returns></returns>
        internal bool DeleteFields(ESRtFields fields, ref string deletedIds, bool clearIdRef = false)
        {
            // Deletes fields of one table with their linked rows. With clearIdRef false, base
            // fields and physical columns no longer used by other fields are removed too: indexes
            // on them are rebuilt and the columns are dropped from the table and its _wi and _bak
            // copies.
            if (fields.Count == 0)
            {
                return true;
            }

            bool transStarted = false;
            try
            {
                string fIDs = "";
                string baseFIDs = "";
                string dbFields = "";

                BOTable subFldMaps = this.SubTable(Enum_BOTableNames.ES_v_RtfMatchOnSameFld.ToString());
                subFldMaps.ClearValuesAndFilter();

                bool first = true;
                int tId = 0;
                string tName = "";
                foreach (ESRtField fld in fields)
                {
                    if (fld.IsPk)
                    {
                        // This check runs before anything is deleted, so a single primary-key
                        // field in the list stops all deletions.
                        throw new ESUserInputException(ResourceExternal.ErrMsg(23809, fld.Name));
                    }

                    Pubfunc.f_appItemToList(fld.Id.ToString(), ref fIDs, ",");
                    if (!clearIdRef)
                    {
                        Pubfunc.f_appItemToList(fld.BaseFldId.ToString(), ref baseFIDs, ",");
                        //数据库物理字段只有非虚拟字段才有
                        if (!fld.IsVirtual)
                        {
                            // Only non-virtual fields have a physical column, whose name is
                            // bracketed for the current DBMS.
                            Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(fld.Name, m_oDba.DBMSType), ref dbFields, ",");
                        }
                    }

                    if (first)
                    {
                        // The first field opens "in" filters on both the view and the main table,
                        // and its DtId and DtName become the table for the index and column steps.
                        // Later fields only extend the filters.
                        subFldMaps.SetFilter("RtfId", fld.Id, "in");
                        MainTable.SetFilter("RtfId", fld.Id, "in");

                        tId = fld.DtId;
                        tName = fld.DtName;
                        first = false;
                    }
                    else
                    {
                        subFldMaps.AddValue2Filter("RtfId", fld.Id);
                        MainTable.AddValue2Filter("RtfId", fld.Id);
                    }
                }

                //检查字段是否正被引用
                ESDataRef oExp = new ESDataRef();
                // Deletion is refused while any field is still referenced; this check runs before
                // the transaction begins.
                oExp.JoinTrans(this.m_oDba);
                if (!oExp.CanDelete_(ESCore3.Enum_DataRef_ObjType.eObjIsRF, fIDs, false, false))
                {
                    this.ThrowError(oExp.ErrInfo);
                }

                //同一底层字段仍被其它域使用时，不删除底层字段
                if (!clearIdRef)
                {
                    // The view lists fields still sharing a base field, and their FldIds and names
                    // are removed from the deletion lists. Deleting fields with base ids 50 and 60
                    // when 60 is used elsewhere leaves baseFIDs "50".
                    if (!subFldMaps.GetList(false, "RtfId,FldId,FldName"))
                    {
                        this.ThrowError(subFldMaps.ErrInfo);
                    }

                    for (int i = 0; i < subFldMaps.RecordNum; i++)
                    {
                        Pubfunc.f_removeItemFromList(subFldMaps.GetFldText("FldId", i), ref baseFIDs);
                        Pubfunc.f_removeItemFromList(SqlHelper.AddSquareBrackets(subFldMaps.GetFldText("FldName", i), m_oDba.DBMSType), ref dbFields);
                    }
                }

                //开始事务
                this.BeginTrans(ref transStarted);

                //删除Flds(包含其关联信息)
                if (!this.Delete(true, false, true))
                {
                    // Delete works from the RtfId filter set above, including the cascading rows.
                    // A false return ends without a commit.
                    return false;
                }

                // Each index of the table that contains a removed base field loses that field and
                // is recreated.
                if (!string.IsNullOrEmpty(baseFIDs))
                {
                    string[] Ids = baseFIDs.Split(',');
                    ESDBIndexRepo oIndexOper = new ESDBIndexRepo();
                    oIndexOper.JoinTrans(this.m_oDba);
                    ESDBIndexs Indices = oIndexOper.GetAll(tId, "");
                    int FldId = 0;
                    bool R = false;
                    foreach (ESDBIndex f in Indices)
                    {
                        R = false;
                        for (int i = 0; i < Ids.Length; i++)
                        {
                            FldId = int.Parse(Ids[i]);
                            if (f.IdxFlds.ContainsId(FldId))
                            {
                                f.RemoveFldId(FldId);
                                R = true;
                            }
                        }

                        if (R)
                        {
                            oIndexOper.CreateIdx(f, null);
                        }
                    }

                    //删除底层的数据库字段
                    ESDBFieldRepo oDbFldOper = new ESDBFieldRepo();
                    // The base-field records are deleted on the same accessor. Error 10120 from
                    // that repository is reported as error 24103.
                    oDbFldOper.JoinTrans(this.m_oDba);
                    if (!oDbFldOper.Delete(tId, baseFIDs))
                    {
                        if (oDbFldOper.ErrNumber == 10120)
                        {
                            this.ThrowError(24103);
                        }
                        else
                        {
                            this.ThrowError(oDbFldOper.ErrInfo);
                        }
                    }

                    if (!string.IsNullOrEmpty(dbFields))
                    {
                        // Columns are dropped from the data table and from its "_wi" and "_bak"
                        // tables.
                        DBHelper.DropFlds(m_oDba, tName, dbFields);
                        DBHelper.DropFlds(m_oDba, tName + "_wi", dbFields);
                        DBHelper.DropFlds(m_oDba, tName + "_bak", dbFields);
                    }
                }

                bool committed = this.CommitTrans(ref transStarted);
                // deletedIds is set whether or not the commit succeeded.
                deletedIds = fIDs;

                return committed;
            }
            catch (Exception er)
            {
                this.SetErr("Error in ESRtField.DeleteFlds: " + er.Message);
                return false;
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }
        /// <summary>
        /// 为tt中尚未分配Id的字段分配RttId、DtId及Id
        /// </summary>
        private void AssignIds(ref ESRtTable tt)
        {
            //初始化没有Id的Field
            int notCreatedCount = 0;
            // Gives ids to fields that have none. Each sequence reserves one block sized to the
            // number of new fields and hands ids out in order: three new fields with a block
            // starting at 1000 get RtfIds 1000, 1001 and 1002. Fields whose RttId or DtId is 0
            // take the table's values.
            foreach (ESRtField fld in tt.Fields)
            {
                if (fld.Id == 0)
                {
                    notCreatedCount++;
                }
            }
            // With no new fields, no sequence is called.
            if (notCreatedCount == 0)
            {
                return;
            }

            int tmpBaseFldId = 0;
            int tmpFldId = 0;
            tmpBaseFldId = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdFldId, notCreatedCount);
            tmpFldId = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdRtfId, notCreatedCount);

            foreach (ESRtField fld in tt.Fields)
            {
                if (fld.RttId == 0)
                {
                    fld.RttId = tt.Id;
                }

                if (fld.DtId == 0)
                {
                    fld.DtId = tt.DtId;
                }

                if (fld.Id == 0)
                {
                    if (fld.BaseFldId == 0)
                    {
                        // Base ids come from their block only for fields that lack one, so part of
                        // that block can stay unused.
                        fld.BaseFldId = tmpBaseFldId;
                        tmpBaseFldId++;
                    }

                    fld.Id = tmpFldId;
                    // The new id is registered in the collection under the field's name.
                    tt.Fields.AddId(tmpFldId, fld.Name);
                    tmpFldId++;
                }
            }
        }
        #endregion

        #region 批量更新字段

        /// <summary>
        /// 保存Flds
        /// </summary>
        internal void UpdateFields(ESRtFields rts, string fldNameList)
        {
            // Batch update of selected main-table columns. Each field fills row i with config
            // false, and Update2DB writes only the columns in fldNameList, such as
            // "DataFormat,DFApplyToStdList"; failures throw and the caller owns the transaction.
            this.ClearValues();

            for (int i = 0; i < rts.Count; i++)
            {
                this.SetMainValues(rts[i], i, false);
            }

            //保存ES_Rtfs表中的相关字段
            if (!this.MainTable.Update2DB(-1, "", fldNameList))
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
        }

        /// <summary>
        /// 保存Flds
        /// </summary>
        internal void UpdateFields(ESRtField rts, string fldNameList)
        {
            // Single-field form of the batch column update.
            this.ClearValues();
            this.SetMainValues(rts, 0, false);

            //保存ES_Rtfs中的相关字段
            if (!this.MainTable.Update2DB(-1, "", fldNameList))
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
        }

        #endregion

        /// <summary>
        /// 从数据库中刷新指定字段的表达式
        /// </summary>
        internal bool RefreshSpecs(ref ESRtTables rtTables, string rtfIds)
        {
            // Copies freshly stored specs onto fields already loaded in rtTables: the condition
            // and link specs, and the filter, filter spec, group spec and condition of each
            // control. Ids not found in rtTables are skipped, and a failed read returns false.
            ClearValuesAndFilter();
            MainTable.SetFilterIn("RtfId", rtfIds, false);
            if (!this.GetList(true, false, "", false, "RtfId,LinkOpSpec,OpCondSpec", "ES_RTF_STD", false, false))
            {
                return false;
            }

            ESRtField loadedFld = null;
            ESRtField targetFld = null;
            int rtfId = 0;
            ESRtFldStd targetStd;
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                rtfId = MainTable.GetFldValue<int>("RtfId", i);
                targetFld = rtTables.FindFld(rtfId);
                if (targetFld == null)
                {
                    continue;
                }

                loadedFld = this.ReadField(i, false);
                targetFld.OpCondSpec = loadedFld.OpCondSpec;
                targetFld.OpCondSpecLinkRt = loadedFld.OpCondSpecLinkRt;
                foreach (ESRtFldStd fs in loadedFld.FldStdList)
                {
                    // Controls are matched by the same "name_type" key that ReadStds builds.
                    if (targetFld.FldStdList.ContainsKey(fs.StdName + "_" + (int)fs.StdType))
                    {
                        targetStd = targetFld.FldStdList.Item(fs.StdName + "_" + (int)fs.StdType);
                        targetStd.StdFilter = fs.StdFilter;
                        targetStd.StdFilterSpec = fs.StdFilterSpec;
                        targetStd.ListGrpSpec = fs.ListGrpSpec;
                        targetStd.OpCond = fs.OpCond;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// 获取模板中需要自动取值的字段
        /// </summary>
        internal List<AutoValueFld> GetAutoValueFlds(string rtId, string rtfIds = "*", bool includeAll = false)
        {
            // Lists a template's fields whose control is a system variable or an auto id. Unless
            // includeAll is set, auto-id fields are skipped when AutoIdGen is not 0 or when any of
            // their binding rows has PartType 5.
            List<AutoValueFld> result = new List<AutoValueFld>();
            string fldNames = "RttId,RtfId,StdType,StdName,AutoIdGen,StdBuiltInId,StdValRefresh,HeadMark,Style,BaseType,D,L";
            MainTable.SetFilter("RtId", rtId);
            // "*" means every field of the template; otherwise rtfIds is a comma list.
            if (rtfIds != "*")
            {
                MainTable.SetFilterIn("RtfId", rtfIds, false);
            }
            // Builds the filter StdType in (stdSysvar, stdAutoId).
            MainTable.SetFilter("StdType", (int)CESEnum_StdType.stdSysvar, "in");
            MainTable.AddValue2Filter("StdType", (int)CESEnum_StdType.stdAutoId);

            if (!this.GetList(true, false, "RttId", false, fldNames, "ES_RTF_IDBIND", false, false))
            {
                this.ThrowError(this.ErrInfo);
            }
            if (MainTable.RecordNum == 0)
            {
                return result;
            }

            BOTable subIdBinds = SubTable("ES_RTF_IDBIND");
            int bindCount = subIdBinds.RecordNum;
            AutoValueFld item = null;
            CESEnum_StdType stdType = CESEnum_StdType.unknown;
            int rtfId = 0;
            bool skip = false;
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                stdType = (CESEnum_StdType)MainTable.GetFldValue<int>("StdType", i);
                rtfId = MainTable.GetFldValue<int>("RtfId", i);
                if (stdType == CESEnum_StdType.stdAutoId)
                {
                    if (!includeAll && MainTable.GetFldValue<int>("AutoIdGen", i) != 0)
                    {
                        continue;
                    }

                    skip = false;
                    for (int k = 0; k < bindCount; k++)
                    {
                        // With includeAll true this test never matches, so no field is skipped.
                        if (subIdBinds.GetFldValue<int>("RtfId", k) == rtfId && subIdBinds.GetFldValue<int>("PartType", k) == 5 && !includeAll)
                        {
                            skip = true;
                            break;
                        }
                    }
                    if (skip)
                    {
                        continue;
                    }
                }

                item = new AutoValueFld();
                item.RttId = MainTable.GetFldValue<int>("RttId", i);
                item.RtfId = rtfId;
                item.StdType = stdType;
                item.StdName = MainTable.GetFldValue<string>("StdName", i);
                item.StdBuiltInId = MainTable.GetFldValue<int>("StdBuiltInId", i);
                item.StdValRefresh = MainTable.GetFldValue<int>("StdValRefresh", i);
                item.HeadMark = MainTable.GetFldValue<int>("HeadMark", i);
                item.Style = MainTable.GetFldValue<int>("Style", i);
                item.BaseType = (CESEnum_BaseType)MainTable.GetFldValue<int>("BaseType", i);
                item.L = MainTable.GetFldValue<int>("L", i);
                item.D = MainTable.GetFldValue<int>("D", i);
                result.Add(item);
            }
            return result;
        }

        /// <summary>
        /// 根据字段完整名称获取RtfId列表
        /// </summary>
        internal void GetRtfIdsByFullNames(string rtId, string fullNames, ref string rtfIds)
        {
            // Returns, joined with ",", the RtfIds of fields whose stored FullName is in the comma
            // list. An empty input gives an empty result without a query.
            if (string.IsNullOrEmpty(fullNames))
            {
                rtfIds = "";
                return;
            }

            MainTable.ClearValuesAndFilter();
            MainTable.SetFilter("RtId", rtId);
            MainTable.SetFilterIn("FullName", fullNames, false);
            if (!MainTable.GetList(false, "RtfId"))
            {
                this.ThrowError(MainTable.ErrInfo);
            }

            rtfIds = MainTable.LinkFldValue("RtfId", "", ",");
        }

        #region 不为空条件
        /// <summary>
        /// 保存不为空条件
        /// </summary>
        public bool SaveNotNullCond(ref ESRtField Fld)
        {
            // Builds the not-null condition, records its references and stores condition, spec and
            // distinct flag in one transaction. CheckNotNullCond throws on an invalid condition
            // before anything is written.
            this.ClearErr();
            bool transStarted = false;
            try
            {
                this.BeginTrans(ref transStarted);
                CheckNotNullCond(ref Fld);//检查表达式是否合法

                this.ClearValues();
                this.MainTable.SetFldValue("RtfId", Fld.Id, Fld.Id);
                this.MainTable.SetFldValue("NotNullCond", Fld.NotNullCond.Cond, 0, false);
                this.MainTable.SetFldValue("NotNullCondSpec", Fld.NotNullCond.Spec, 0, false);
                this.MainTable.SetFldValue("NotNullCondDistinct", Fld.NotNullCond.Distinct ? 1 : 0, 0, false);
                if (!this.MainTable.Update2DB(-1, "", "NotNullCond,NotNullCondSpec,NotNullCondDistinct"))
                {
                    return false;
                }

                return this.CommitTrans(ref transStarted);
            }
            catch (Exception er)
            {
                this.SetErr("Error in ESRtField.SaveNotNullCond: " + er.Message);
                return false;
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }
        /// <summary>
        /// 移除域不为空条件
        /// </summary>    
        public bool RemoveNotNullCond(ref ESRtField Fld)
        {
            // Clears the three not-null columns and the field's eRefInNotNullCond references, then
            // the in-memory values after the commit.
            this.ClearErr();
            bool transStarted = false;
            try
            {
                this.ClearValuesAndFilter();
                this.MainTable.SetFldValue("RtfId", Fld.Id, Fld.Id);
                this.MainTable.SetFldValue("NotNullCond", "", 0, false);
                this.MainTable.SetFldValue("NotNullCondSpec", "", 0, false);
                this.MainTable.SetFldValue("NotNullCondDistinct", 0, 0, false);

                this.BeginTrans(ref transStarted);
                bool R = this.MainTable.Update2DB(-1, "", "NotNullCond,NotNullCondSpec,NotNullCondDistinct");
                if (!R)
                {
                    this.ThrowError(this.MainTable.ErrInfo);
                }
                //移除相应关联表达式
                if (!this.m_refExpOper.SetDataRef(Enum_DataRef_RefType.eRefInNotNullCond, Fld.Id.ToString()))
                {
                    this.ThrowError(this.m_refExpOper.ErrInfo);
                }

                R = this.CommitTrans(ref transStarted);
                if (R)
                {
                    Fld.NotNullCond.Cond = "";
                    Fld.NotNullCond.Spec = "";
                    Fld.NotNullCond.Distinct = false;
                }

                return R;
            }
            catch (Exception er)
            {
                this.SetErr("Error in ESRtField.RemoveNotNullCond: " + er.Message);
                return false;
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }

        /// <summary>
        /// 检查不为空条件表达式及获取其中相关的表信息
        /// </summary>
        private void CheckNotNullCond(ref ESRtField Fld, string UserName = "", string BuId = "")
        {
            //域所在的表Id及域Id中只需要其中一个是对的，因为可以相互转换
            cRuleQry oRql = new cRuleQry();
            // Builds the spec for the field's template and table. Cond is passed by ref, so the
            // rule query can rewrite it; an empty spec throws with its error, otherwise references
            // are recorded and the spec is stored on the field.
            oRql.RuleType = Enum_RuleType.eRuleQrySimple;
            string spec = oRql.GetNotNullConditonSpec_(this.st, Fld.RtId, Fld.RttId, ref Fld.NotNullCond.Cond, "", UserName, BuId);
            if (string.IsNullOrEmpty(spec))
            {
                this.ThrowError(oRql.ErrInfo);
            }
            if (!this.m_refExpOper.SetDataRef(Enum_DataRef_RefType.eRefInNotNullCond, Fld.Id.ToString(),
                oRql.Rela.RelaRtts, oRql.Rela.RelaRtfs, oRql.Rela.RelaDataTables, oRql.Rela.RelaDataFields, ""))
            {
                this.ThrowError(this.m_refExpOper.ErrInfo);
            }
            Fld.NotNullCond.Spec = spec;
        }
        /// <summary>
        /// 检查不为空条件表达式及获取其中相关的表信息
        /// </summary>
        private string GetNotNullCondSpec(string rtId, int rttId, int fldId, string fldCond, string UserName = "", string BuId = "")
        {
            // Wraps the ids and the condition in a throwaway field to reuse CheckNotNullCond,
            // which also records references under fldId.
            ESRtField Fld = new ESRtField();
            Fld.RtId = rtId;
            Fld.Id = fldId;
            Fld.NotNullCond.Cond = fldCond;
            Fld.RttId = rttId;
            this.CheckNotNullCond(ref Fld, UserName, BuId);
            return Fld.NotNullCond.Spec;
        }
        /// <summary>
        /// 批量更新不为空条件
        /// </summary>
        /// <param name="rttId">字段所在表Id</param>
        /// <param name="RtfIds">字段Id列表</param>
        internal void UpdateNotNullConds(int rttId, string RtfIds, string UserName = "", string BuId = "")
        {
            bool transStarted = false;
            try
            {
                //此种批量取值方式优于多个rtfId in (...)方式
                this.ClearValuesAndFilter();
                // The comma list is split as in UpdateLinkOpSpecs, so an empty list makes
                // int.Parse throw.
                string[] ids = RtfIds.Split(',');
                this.MainTable.SetFilter("RtfId", int.Parse(ids[0]), "in");
                for (int i = 1; i < ids.Length; i++)
                {
                    this.MainTable.AddValue2Filter("RtfId", int.Parse(ids[i]));
                }
                if (!this.MainTable.GetList(false, "RtId,RtfId,NotNullCond,NotNullCondSpec"))
                {
                    this.ThrowError(this.ErrInfo);
                }
                if (this.MainTable.RecordNum == 0)
                {
                    return;
                }          

                string curRtId = "";
                int curRtfId = 0;
                string notNullCond = "";
                string notNullCondSpec = "";

                this.BeginTrans(ref transStarted);
                for (int i = 0; i < this.MainTable.RecordNum; i++)
                {
                    curRtId = this.MainTable.GetFldText("RtId", i);
                    curRtfId = this.MainTable.GetFldValue<int>("RtfId", i);
                    notNullCond = this.MainTable.GetFldText("NotNullCond", i);
                    // Each condition has names replaced using UserName and BuId, is saved back,
                    // and is built with the rttId parameter, which is applied to every listed
                    // field.
                    notNullCond = RulePubFunc.ReplaceNameInExpr(notNullCond, UserName, BuId);
                    this.MainTable.SetFldValue("NotNullCond", notNullCond, i);
                    notNullCondSpec = this.GetNotNullCondSpec(curRtId, rttId, curRtfId, notNullCond, UserName, BuId);
                    this.MainTable.SetFldValue("NotNullCondSpec", notNullCondSpec, i);
                }

                //保存不为空条件改变了的项
                if (!this.MainTable.Update2DB(-1, "", "NotNullCond,NotNullCondSpec"))
                {
                    this.ThrowError(this.MainTable.ErrInfo);
                } 
                //保存事务
                this.CommitTrans(ref transStarted);
            }
            finally
            {
                this.EndTrans(transStarted); 
            }
        }
        #endregion
        #region 是否加密
        /// <summary>
        /// 修改域加密状态
        /// </summary>
        public bool EncryptChange(ref ESRtField f, bool commit)
        {
            // Encrypts or decrypts one field's stored data when its encryption flag has changed
            // since load. With commit false the work runs in the caller's transaction, and the
            // flag copies are not updated here.
            this.ClearErr();
            if (f.DataEncrypt == f.DataEncrypt_0)
            {
                return true;
            }

            bool R = false;
            bool transStarted = false;
            try
            {
                if (commit)
                {
                    this.BeginTrans(ref transStarted);
                }

                // ChangeEncrypt rewrites the data in the table and its _wi and _bak copies.
                ChangeEncrypt(f.RtId, f.DtName, f);

                if (!commit)
                {
                    return true;
                }

                //保存事务
                R = this.CommitTrans(ref transStarted);
                return R;

            }
            catch (Exception er)
            {
                // The rollback happens before the finally block restores state.
                this.RollbackTrans(ref transStarted);
                this.SetErr(er.Message);
                return false;
            }
            finally
            {
                this.EndTrans(transStarted);
                if (commit)
                {
                    // On success the load-time copies catch up with the new flags.
                    if (R)
                    {
                        f.DataEncrypt_0 = f.DataEncrypt;
                        f.DataDecrypt_0 = f.DataDecrypt;

                    }
                    else
                    {
                        //过程中的错误有可能会影响到外部的事务，所以增加事务操作
                        try
                        {
                            // On failure the flags are restored to their load-time values and
                            // written to the base field in a separate transaction. Errors there
                            // only set the error text.
                            this.BeginTrans(ref transStarted);
                            
                            //还原为修改前的状态
                            f.DataEncrypt = f.DataEncrypt_0;
                            f.DataDecrypt = f.DataDecrypt_0;
                            
                            ESDBFieldRepo oDbFldOper = new ESDBFieldRepo();
                            oDbFldOper.JoinTrans(this);
                            ESDBField dbFld = f.DBField;
                            oDbFldOper.UpdateOneField(dbFld, "DataEncrypt,DataDecrypt");
                            
                            this.CommitTrans(ref transStarted);
                        }
                        catch (Exception er)
                        {
                            this.SetErr(er.Message);
                        }
                        finally
                        {
                            this.EndTrans(transStarted);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// 对指定表的字段修改加密状态
        /// </summary>
        private void ChangeEncrypt(string rtId, string tableName, ESRtField f)
        {
            // The temp table name is "#DataEncrypt" plus six random digits, e.g.
            // "#DataEncrypt482913". It holds one column for the field plus the RtId, RcId, Rn and
            // Cn system columns.
            string tmpTableName = "#DataEncrypt" + Pubfunc.RandomNumber(6); //临时表名
            BOTable oTmpTable = new BOTable();
            oTmpTable.SetTableName(tmpTableName, "", "", "", "");
            oTmpTable.AddField(f.Name, CLDBCommon.ESDataTypes.esString, "", "", f.L, false, CESEnum_SysId.none, false, "",
                  "", 0, false, true, "", 0, f.InnerType);
            oTmpTable.AddField("ExcelServerRtId", CLDBCommon.ESDataTypes.esString, "", "", 50);
            oTmpTable.AddField("ExcelServerRcId", CLDBCommon.ESDataTypes.esString, "", "", 50);
            oTmpTable.AddField("ExcelServerRn", CLDBCommon.ESDataTypes.esInt, "", "", 0);
            oTmpTable.AddField("ExcelServerCn", CLDBCommon.ESDataTypes.esInt, "", "", 0);
        
            // The field list has one "Name:flag" item, "1" to encrypt and "0" to decrypt, such as
            // "Memo:1".
            string fldsXml = string.Format("{0}:{1}", f.Name, f.DataEncrypt ? "1" : "0");

            List<CLDBCommon.IESRecordset> recordsets = new List<CLDBCommon.IESRecordset>();
            try
            {
                //重组数据
                recordsets.Add(QueryEncryptRecords(tableName, fldsXml, Enum_DataEncrypt_TriggerType.ByEncryptChange));
                // All three tables are queried before the temp table exists. A table that does not
                // exist yields null and is skipped when writing.
                recordsets.Add(QueryEncryptRecords(tableName + "_wi", fldsXml, Enum_DataEncrypt_TriggerType.ByEncryptChange));
                recordsets.Add(QueryEncryptRecords(tableName + "_bak", fldsXml, Enum_DataEncrypt_TriggerType.ByEncryptChange));

                //创建临时表，准备数据
                this.dba.BeginTrans();
                // The temp table joins the accessor after a transaction is begun on it. It is
                // refilled for each table and dropped at the end.
                oTmpTable.JoinTrans(this.dba);
                if (!oTmpTable.Create())
                {
                    this.ThrowError(oTmpTable.ErrInfo);
                }
                WriteEncryptedRecords(recordsets[0], oTmpTable, tableName, fldsXml);
                WriteEncryptedRecords(recordsets[1], oTmpTable, tableName + "_wi", fldsXml);
                WriteEncryptedRecords(recordsets[2], oTmpTable, tableName + "_bak", fldsXml);
                oTmpTable.Drop();
            }
            catch (Exception er)
            {
                this.ThrowError(er.Message);
            }
            finally
            {
                //关闭记录集
                for (int i = 0; i < recordsets.Count; i++)
                {
                    if (recordsets[i] != null)
                    {
                        // Every open record set is disposed by the using block, even after an
                        // error.
                        using (recordsets[i])
                        {
                        }
                    }
                }
            }
        }
        #endregion

        #region 数据加解密

        /// <summary>
        /// 对已创建的表中加密字段的数据进行加密或解密
        /// </summary>
        internal bool EncryptTables(ESRtTables rtTables, bool encrypt, string encryptRcIds, bool includeWi = false)
        {
            // Encrypts or decrypts the marked text fields of every created table in one
            // transaction. encryptRcIds, when given, limits the work to rows with those record
            // ids.
            this.ClearErr();
            if (rtTables.Count == 0)
            {
                return true;
            }

            bool R = false;
            bool transStarted = false;
            try
            {
                this.BeginTrans(ref transStarted);

                Enum_DataEncrypt_TriggerType triggerType = encrypt ? Enum_DataEncrypt_TriggerType.ByEncrypt : Enum_DataEncrypt_TriggerType.ByDecrypt;
                foreach (ESRtTable rtTable in rtTables)
                {
                    if (rtTable.Created)
                    {
                        // Tables not yet created are skipped.
                        EncryptFields(rtTable.Name, rtTable.Fields, triggerType, false, false, "", includeWi, encryptRcIds);
                    }
                }

                R = this.CommitTrans(ref transStarted);
                return R;
            }
            catch (Exception er)
            {
                this.RollbackTrans(ref transStarted);
                this.SetErr(er.Message);
                return false;
            }
            finally
            {
                this.EndTrans(transStarted);
            }
        }
        /// <summary>
        /// Encrypts or decrypts selected text fields of one table and its "_bak" copy, plus "_wi"
        /// when includeWi is set, by copying affected rows through a temp table. With byKey,
        /// columns are named "F" plus the field id and rows match on kk, rn and, with withCn, cn,
        /// not on the RcId, Rn and Cn system columns.
        /// </summary>
        internal void EncryptFields(string tableName, ESRtFields flds, Enum_DataEncrypt_TriggerType triggerType, bool byKey = false, bool withCn = false, string keyValue = "", bool includeWi = true, string encryptRcIds = "")
        {
            if (flds.Count == 0)
            {
                return;
            }

            string tmpTableName = "";
            // The "##" prefix is used for any DBMS type other than the default value, "#" for the
            // default.
            if (dba.DBMSType != default(CLDBCommon.DBMSTypes))
            {
                tmpTableName = "##DataEncrypt" + Pubfunc.RandomNumber(6); //临时表名
            }
            else
            {
                tmpTableName = "#DataEncrypt" + Pubfunc.RandomNumber(6); //临时表名
            }

            BOTable oTmpTable = new BOTable();
            oTmpTable.SetTableName(tmpTableName, "", "", "", "");

            //构造临时表：Fld的InnerType有可能会超长，但是没用到，应该不影响使用
            ESRtField fld;
            //需要处理的字段及其加密标记
            string fldsXml = "";
            // Fields are skipped when virtual, or when BaseType is neither esBaseTypeString nor
            // esBaseTypeNText. By trigger, ByEncryptChange needs a changed flag, and ByCaseSave,
            // ByDecrypt and ByEncrypt need DataEncrypt set; other triggers keep every remaining
            // text field.
            for (int i = 0; i < flds.Count; i++)
            {
                fld = flds.Item(i);
                if (fld.IsVirtual)
                {
                    continue;   //虚拟的暂时不支持
                }

                if (fld.BaseType != CESEnum_BaseType.esBaseTypeString && fld.BaseType != CESEnum_BaseType.esBaseTypeNText)
                {
                    continue;   //非文本的不处理
                }

                if (triggerType == Enum_DataEncrypt_TriggerType.ByEncryptChange && fld.DataEncrypt == fld.DataEncrypt_0)
                {
                    continue;   //加解密属性没有修改的也不处理
                }

                if (triggerType == Enum_DataEncrypt_TriggerType.ByCaseSave && !fld.DataEncrypt)
                {
                    continue;   //流程保存时，没有勾选加密的字段不处理
                }

                if (triggerType == Enum_DataEncrypt_TriggerType.ByDecrypt && !fld.DataEncrypt)
                {
                    continue; //界面上解密按钮与 数据表达式中 解密操作 时      对以前没有加密的不处理
                }

                if (triggerType == Enum_DataEncrypt_TriggerType.ByEncrypt && !fld.DataEncrypt)
                {
                    continue;
                }

                #region 建立字段列表和解密条件
                // The flag per field is "1" for ByEncrypt, "0" for ByDecrypt, and otherwise
                // follows the field's current DataEncrypt.
                string encFlag = "";
                if (triggerType == Enum_DataEncrypt_TriggerType.ByEncrypt)
                {
                    encFlag = "1";
                }
                else if (triggerType == Enum_DataEncrypt_TriggerType.ByDecrypt)
                {
                    encFlag = "0";
                }
                else
                {
                    encFlag = fld.DataEncrypt ? "1" : "0";
                }

                if (!byKey)
                {
                    Pubfunc.f_appItemToList(string.Format("{0}:{1}", fld.Name, encFlag), ref fldsXml, ",", false);
                    oTmpTable.AddField(fld.Name, CLDBCommon.ESDataTypes.esString, "", "", fld.L, false, CESEnum_SysId.none, false, "",
                          "", 0, false, true, "", 0, fld.InnerType);
                }
                else
                {
                    // In key mode, field 42 becomes "F42:1" with a temp column named "F42".
                    Pubfunc.f_appItemToList(string.Format("{0}:{1}", "F" + fld.Id, encFlag), ref fldsXml, ",", false);
                    oTmpTable.AddField("F" + fld.Id, CLDBCommon.ESDataTypes.esString, "", "", fld.L, false, CESEnum_SysId.none, false, "",
                          "", 0, false, true, "", 0, fld.InnerType);
                }

                #endregion
            }

            // With no eligible field there is no query and no temp table.
            if (string.IsNullOrEmpty(fldsXml))
            {
                //没有需要处理的字段
                return;
            }

            if (!byKey)
            {
                oTmpTable.AddField("ExcelServerRcId", CLDBCommon.ESDataTypes.esString, "", "", 50);
                oTmpTable.AddField("ExcelServerRn", CLDBCommon.ESDataTypes.esInt, "", "", 0);
                oTmpTable.AddField("ExcelServerCn", CLDBCommon.ESDataTypes.esInt, "", "", 0);
            }
            else
            {
                oTmpTable.AddField("kk", CLDBCommon.ESDataTypes.esString, "", "", 50);
                oTmpTable.AddField("rn", CLDBCommon.ESDataTypes.esInt, "", "", 0);
                if (withCn)
                {
                    oTmpTable.AddField("cn", CLDBCommon.ESDataTypes.esInt, "", "", 0);
                }

            }


            List<CLDBCommon.IESRecordset> recordsets = new List<CLDBCommon.IESRecordset>();
            try
            {
                //重组数据
                recordsets.Add(QueryEncryptRecords(tableName, fldsXml, triggerType, byKey, withCn, keyValue, encryptRcIds));

                // A null placeholder keeps the list positions fixed: 0 for the table, 1 for "_wi",
                // 2 for "_bak".
                if (includeWi)
                {
                    recordsets.Add(QueryEncryptRecords(tableName + "_wi", fldsXml, triggerType, byKey, withCn, keyValue, encryptRcIds));
                }
                else
                {
                    recordsets.Add(null);
                }

                recordsets.Add(QueryEncryptRecords(tableName + "_bak", fldsXml, triggerType, byKey, withCn, keyValue, encryptRcIds));


                //创建临时表，准备数据
                this.dba.BeginTrans();
                oTmpTable.JoinTrans(this.dba);
                if (!oTmpTable.Create())
                {
                    this.ThrowError(oTmpTable.ErrInfo);
                }

                WriteEncryptedRecords(recordsets[0], oTmpTable, tableName, fldsXml, byKey, withCn, keyValue);
                if (includeWi)
                {
                    WriteEncryptedRecords(recordsets[1], oTmpTable, tableName + "_wi", fldsXml, byKey, withCn, keyValue);
                }
                WriteEncryptedRecords(recordsets[2], oTmpTable, tableName + "_bak", fldsXml, byKey, withCn, keyValue);

                oTmpTable.Drop();

            }
            catch (Exception er)
            {
                this.ThrowError(er.Message);
            }
            finally
            {
                //关闭记录集
                for (int i = 0; i < recordsets.Count; i++)
                {
                    if (recordsets[i] != null)
                    {
                        using (recordsets[i])
                        {
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 获取需要加解密的记录
        /// </summary>      
        private CLDBCommon.IESRecordset QueryEncryptRecords(string tableName, string fldsXml, Enum_DataEncrypt_TriggerType triggerType, bool byKey = false, bool withCn = false, string keyValue = "", string encryptRcIds = "")
        {
            // Selects the listed columns of rows where at least one of them holds a non-empty
            // value. A table that does not exist returns null.
            if (!DBHelper.CheckTableExists(this.m_oDba, tableName))
            {
                return null;
            }

            string[] items = fldsXml.Split(',');
            int FldCnt = items.Length;
            string tmpStrFlds = "";
            string tmpStrCond = "";
            string[] tmpStr;
            for (int i = 0; i < FldCnt; i++)
            {
                tmpStr = items[i].Split(':');
                Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(tmpStr[0], dba.DBMSType), ref tmpStrFlds, ",", false);
                // For "A:1,B:0" the condition is "(not [A] is null and [A] <> '' or not [B] is
                // null and [B] <> '')", with the bracket style set by the DBMS.
                Pubfunc.f_appItemToList(string.Format("not {0} is null and {0} <> ''", SqlHelper.AddSquareBrackets(tmpStr[0], dba.DBMSType)), ref tmpStrCond, " or ", false);
            }

            tmpStrCond = "(" + tmpStrCond + ")";

            //编辑过滤条件 EncryptRcId
            if (!string.IsNullOrEmpty(encryptRcIds))
            {
                // Record ids are quoted with single quotes doubled and joined with "or", so
                // "R1,R2" adds "and (RcId='R1' or RcId='R2')" on the RcId column.
                string[] rcIds = encryptRcIds.Split(',');
                string Filter = "";
                foreach (string rcId in rcIds)
                {
                    Pubfunc.f_appItemToList(string.Format("ExcelServerRcId='{0}'", rcId.Replace("'", "''")), ref Filter, " or ", false);
                }
                tmpStrCond = tmpStrCond + " and (" + Filter + ")";
            }

            string strSelect = "";
            CLDBCommon.cESParams queryParams = new CLDBCommon.cESParams();

            if (!byKey)
            {
                // Rule-update triggers keep only rows whose system changed flag is 1.
                if (triggerType == Enum_DataEncrypt_TriggerType.ByUpdRule)
                {
                    tmpStrCond += string.Format(" and {0}=1", SqlHelper.SysFldName(CESEnum_SysFld.sysChanged));
                }
                strSelect = "select {0},ExcelServerRcId,ExcelServerRn,ExcelServerCn from {1} where ({2})";
                strSelect = string.Format(strSelect, tmpStrFlds, SqlHelper.AddSquareBrackets(tableName, dba.DBMSType), tmpStrCond);
            }
            else
            {
                // In key mode the key value is bound as the "?" parameter rather than placed in
                // the SQL text.
                DBHelper.SetCol(ref queryParams, "kk", keyValue, CLDBCommon.ESDataTypes.esString, false, null, false, -1);
                if (withCn)
                {
                    strSelect = "select {0},rn,cn from {1} where kk=? and ({2})";
                }
                else
                {
                    strSelect = "select {0},rn from {1} where kk=? and ({2})";
                }
                strSelect = string.Format(strSelect, tmpStrFlds, SqlHelper.AddSquareBrackets(tableName, dba.DBMSType), tmpStrCond);
            }

            return this.dba.CommitQuery(strSelect, queryParams);
        }

        /// <summary>
        /// 将加解密后的数据经临时表写回原表
        /// </summary>
        private void WriteEncryptedRecords(CLDBCommon.IESRecordset rs, BOTable oTmpTable, string tableName, string fldsXml, bool byKey = false, bool withCn = false, string keyValue = "")
        {
            // Encrypts or decrypts each row of rs into the temp table, then updates tableName from
            // it in one statement. A null or empty record set does nothing.
            if (rs == null || rs.eof)
            {
                return;
            }

            //先清空临时表
            this.m_oDba.DeleteTable(SqlHelper.AddSquareBrackets(oTmpTable.TableName, dba.DBMSType), null);

            //区分需要加密及解密的字段
            string encFlds = "";
            // fldsXml items are split by flag, so "A:1,B:0" gives encFlds "A" and decFlds "B".
            string decFlds = "";
            foreach (string s in fldsXml.Split(','))
            {
                string[] tmpStr = s.Split(':');
                if (tmpStr[1] == "1")    //是否加密
                {
                    Pubfunc.f_appItemToList(tmpStr[0], ref encFlds, ",", false);                   
                }
                else if (tmpStr[1] == "0")
                {
                    Pubfunc.f_appItemToList(tmpStr[0], ref decFlds, ",", false);
                }
            }

            if (encFlds == "" && decFlds == "")
            {
                return;
            }

            // Encrypted fields come first, and this order fixes the parameter indexes: with A and
            // B, the values use 0 and 1 and the key columns start at k = 2.
            string allFlds = encFlds;
            Pubfunc.f_appItemToList(decFlds, ref allFlds, ",", false);
            string[] Flds = allFlds.Split(',');
            int FldCount = Flds.Length;
            string Columns = "";
            for (int i = 0; i < FldCount; i++)
            {
                // The SET list copies each column from the temp table, e.g. "[T].[A]=[tmp].[A]".
                Pubfunc.f_appItemToList(string.Format("{0}.{1}={2}.{1}", SqlHelper.AddSquareBrackets(tableName, dba.DBMSType), SqlHelper.AddSquareBrackets(Flds[i], dba.DBMSType), SqlHelper.AddSquareBrackets(oTmpTable.TableName, dba.DBMSType)), ref Columns, ",", false);
            }

            string strRefresh = "";
            string strUpdate = "";
            if (!byKey)
            {
                // Rows match on RcId and Rn, and on Cn or a null Cn in the target.
                strUpdate = "update {0} set {1} from {2} where {0}.ExcelServerRcId={2}.ExcelServerRcId and {0}.ExcelServerRn={2}.ExcelServerRn and ({0}.ExcelServerCn={2}.ExcelServerCn or {0}.ExcelServerCn is null)";
            }
            else if (withCn)
            {
                strUpdate = "update {0} set {1} from {2} where {0}.kk={2}.kk and {0}.rn={2}.rn and {0}.cn={2}.cn";
            }
            else
            {
                strUpdate = "update {0} set {1} from {2} where {0}.kk={2}.kk and {0}.rn={2}.rn";
            }
            // One parameter set is reused for every row, and each row overwrites the same indexes.
            CLDBCommon.cESParams insParams = new CLDBCommon.cESParams();
            while (!rs.eof)
            {
                int k = FldCount;
            
                for (int i = 0; i < FldCount; i++)
                {
                    object value = rs.get_fields(Flds[i], System.Reflection.Missing.Value);
                    if (value == null)
                    {
                        // Null values are treated as empty and stay empty, since only non-empty
                        // values are transformed.
                        value = "";
                    }
                    if (value.ToString() != "")
                    {
                        value = Pubfunc.f_itemExists(Flds[i], encFlds, ",") ? DBHelper.DataEncryptSM4(value) : DBHelper.DataDecryptSM4(value);
                    }
                    if (Pubfunc.f_itemExists(Flds[i], encFlds, ","))
                    {
                        // Encrypted values are checked against the temp column's length through
                        // CheckFldLen.
                        oTmpTable.CheckFldLen(Flds[i], value);
                    }
                    insParams.SetText(i, Flds[i], value.ToString());
                }

                string rcId = "";
                int rn = 0;
                int cn = 0;
                if (!byKey)
                {
                    // In normal mode the three system key columns are read from the row,
                    // defaulting to empty or 0.
                    rcId = rs.get_fieldsText("ExcelServerRcId", "");
                    rn = rs.get_fieldsInt("ExcelServerRn", 0);
                    cn = rs.get_fieldsInt("ExcelServerCn", 0);
                    insParams.SetText(k, "ExcelServerRcId", rcId);
                    insParams.SetInt(k + 1, "ExcelServerRn", rn);
                    insParams.SetInt(k + 2, "ExcelServerCn", cn);
                }
                else
                {
                    // In key mode every row uses the same keyValue, and cn is read only with
                    // withCn, matching the selected columns.
                    rn = rs.get_fieldsInt("rn", 0);
                    insParams.SetText(k, "kk", keyValue);
                    insParams.SetInt(k + 1, "rn", rn);
                    if (withCn)
                    {
                        cn = rs.get_fieldsInt("cn", 0);
                        insParams.SetInt(k + 2, "cn", cn);
                    }
                }
              
                // One insert per row read.
                m_oDba.InsertTable(SqlHelper.AddSquareBrackets(oTmpTable.TableName, dba.DBMSType), insParams);
                rs.MoveNext();
            }
            // The temp table is filled with one insert per row read. A single UPDATE ... FROM then
            // copies the values back into the target table.
            strRefresh = string.Format(strUpdate, SqlHelper.AddSquareBrackets(tableName, dba.DBMSType), Columns, SqlHelper.AddSquareBrackets(oTmpTable.TableName, dba.DBMSType));
            // A failed update throws the accessor's error description.
            if (!this.m_oDba.ExecSql(ref strRefresh))
            {
                this.ThrowError(this.m_oDba.errDescription);
            }
        }
        #endregion

    }
    /********************************  新架构、基于xml扩展点   2013.06.01  **************************************/
}
