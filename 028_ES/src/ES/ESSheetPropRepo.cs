/*
 * Stores and loads per-sheet print settings for one report template. It keeps property rows in
 * ES_SheetProp, keyed by template id, sheet id, property type and name, along with per-field print
 * flags in ES_Rtfs and custom print watermarks in ES_TmpWaterMarking. Callers pick the template
 * and, optionally, one sheet with Init. Load then fills an in-memory property map and a watermark
 * map, and Prop serializes both into an RTSheetProp/RT/Sheet XML tree. Save reads XML of that
 * RT/Sheet/Prop shape and, in one transaction, deletes the template's stored properties and UseFor
 * 0 watermarks and rewrites them, turning field lists into Overprint/NotPrint flags. Watermark
 * text carries <Table.Field> names in the XML and <T id.F id> tokens in the database, and
 * setWordID2Name and setMoreLoadTables convert between the two.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Xml;
namespace ES
{
    /// <summary>
    /// Repository over a BOSet with one main table and two sub tables. mRtId and mSheet, set by
    /// Init, scope every Load and Save. mMap and mWaterMarkingMap hold what the last Load read and
    /// are what PropToXml serializes, so Prop reflects only data that Load put there.
    /// </summary>
    public class ESSheetPropRepo : BOSet
    {
        /// <summary>
        /// Known property names. In this class only entries 0 and 1 (page header and footer) and 9
        /// (print area) are read, by PropToXml, to choose how PropValue1 is split into row and
        /// column attributes. Reordering the first ten entries changes which properties get those
        /// attributes.
        /// </summary>
        string[] sh_key = new string[] { "PageHeader", "PageFooter", "Margin", "Orientation", "Zoom",
                                            "WebPageHeader","WebPageFooter","IgnoreColor","IgnoreLine",
                                            "PrintArea","MarginL","MarginT","MarginR","MarginB","PaperSize",
                                            "PaperWidth","PaperHeight","PaperSizeUnit","Overprint",
                                            "PrintFlds","NotPrint_rngType","FldsNotPrint",
                                        "ComputerName","PaperName","FooterFixed","RptFooterFixed","RefreshHeight",
                                        "FitToPagesWide","FitToPagesTall" };

        /// <summary>
        /// Template id that scopes Load and Save. Load reports an error while it is still empty.
        /// </summary>
        string mRtId = "";
        /// <summary>
        /// Sheet filter for Load. Zero or less means every sheet of the template. Save ignores this
        /// and always replaces all sheets of mRtId.
        /// </summary>
        int mSheet = 0;
        /// <summary>
        /// Properties read by Load, keyed as sheet id, a slash and the property name, for example
        /// "2/Zoom". A later row with the same key replaces an earlier one.
        /// </summary>
        Dictionary<string, ESSheetProp> mMap = new Dictionary<string, ESSheetProp>();
        /// <summary>
        /// Print watermarks read by Load, keyed by the sheet id as text, for example "2". PropToXml
        /// uses this key as the sh attribute of the Sheet element.
        /// </summary>
        Dictionary<string, ESWaterMarking> mWaterMarkingMap = new Dictionary<string, ESWaterMarking>();

       
        /// <summary>
        /// Returns the live dictionary, not a copy, so a caller's changes show up in the next Prop
        /// call and are discarded by the next Load.
        /// </summary>
        public Dictionary<string, ESSheetProp> Map() { return mMap; }
        /// <summary>
        /// Builds the XML each time from the current maps. Call Load first, or the result holds
        /// only an empty RTSheetProp element.
        /// </summary>
        public string Prop() { return PropToXml(); }
        public ESSheetPropRepo(){ Init_(); }
        /// <summary>
        /// Passes straight through to BOSet.Connect. It must run before Load or Save so the tables
        /// have a database to work on.
        /// </summary>
        public void Connect(CESTypeConnState st, string otherDB="", string localDbKey="")
        {
            base.Connect(st, otherDB, localDbKey);
        }
        #region BOSet 成员

        /// <summary>
        /// 初始化表结构
        /// </summary>
        protected override void Init_()
        {
            // Main table of property rows. The remaining arguments are left empty here.
            SetMainTable("ES_SheetProp", "", "", "", "", "");

            // RtId, PropType, PropName and SheetId are the four columns added with true in the
            // last argument. setValue_ writes these same four with an old value, and getValue_
            // copies them into the underscore fields.
            AddFldInMain("RtId", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true); 
            AddFldInMain("PropType", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true); //1为单元格，2为表格选项
            AddFldInMain("PropName", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true); 
            AddFldInMain("SheetId",  ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true); 
            // The value columns are limited to 128 characters. Save fills PropValue2 and
            // DisplayValue with field lists, then blanks them before writing, so long lists do not
            // hit this limit.
            AddFldInMain("PropValue1", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 128, false); 
            AddFldInMain("PropValue2", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 128, false); 
            AddFldInMain("DisplayValue", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 128, false); 
            AddFldInMain("UpdTime", ESDataTypes.cdt_DateTime, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false); 

            // Per-field definitions of the template, reached under a second name, ES_v_Rtfs, with
            // RtfNo as the last argument. In this class only RtId, SheetId, RtfId, Overprint,
            // NotPrint, DtName and FldName are read or written. The other columns are declared so
            // the table shape is complete.
            AddSubTable("ES_Rtfs", "ES_v_Rtfs", "", "", false, BOSet.Enum_SaveAction.none
                     , BOSet.Enum_RelaType.One2Many, "", "RtfNo");
            // Every ES_Rtfs column here is added with the same flag pattern. Only DtName and
            // FldName, further down, differ, with an empty display name and true in the ninth
            // argument.
            AddFldInSub("ES_Rtfs", "RtfId", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "RtId", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "SheetId", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "StdId", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "OccurNo", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "FldId", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "RttId", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "RtfNo", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "DataRng", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "Rf", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "Rt", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "Cf", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "Ct", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "IsIndex", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "FullName", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "NotNull", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "IfHidden", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "NoClear", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "Locked", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "FldAlias", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "FldPrompt", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "FillPrompt", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "HeadMark", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "OrdNo", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "OrdType", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "GrpNo", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "GrpOrdType", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "LinkType", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "LinkRtFld", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "TreeFilter", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "TreeFilterSpec", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "ListGrpSpec", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "TreeSeparateFill", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "StdLstIsMultiSel", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "ListFill", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            // Overprint and NotPrint are the two per-field flags. rptFieldsOverPrintSet_ and
            // fieldsNotPrint_Set rewrite them, and getFldString_ reads back the rows where they
            // equal 1.
            AddFldInSub("ES_Rtfs", "Overprint", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "NotPrint", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "IsFindFld", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "LogUpd", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); //是否记录该字段的更改记录
            AddFldInSub("ES_Rtfs", "IsMerge", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "InExprWfLink", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); //只表示工作流转连接处，非流程图中用到的字段
            AddFldInSub("ES_Rtfs", "InExprTmpLock", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);//是否属于模板关联资料
            AddFldInSub("ES_Rtfs", "InExprTmpNotice", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_Rtfs", "ListFillSpec", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "LinkRt", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "LinkFld", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "StdValRefresh", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "FldSpecial", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "StdType", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "InputFingerPrint", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "RtnTypeOnFpMatched", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "RtnOnFpMatched", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "RtnOnFpMatchFail", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "ScopeOfFpMatch", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "RtfIdForFpMatch", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "FldMeanForFpMatch", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "LinkOpSpec", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_Rtfs", "FpTmpSource", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_Rtfs", "FpTmpDtId", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_Rtfs", "FpTmpFldId", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_Rtfs", "ShowFldId", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_Rtfs", "MergeDependFld", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "DataFormat", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_Rtfs", "DFApplyToStdList", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            // Both name columns are passed true in the ninth argument, unlike the columns above.
            // getFldString_ lists them in its GetList call and reads FldName to build the display
            // list.
            AddFldInSub("ES_Rtfs", "DtName", ESDataTypes.cdt_String, "", "", 200, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_Rtfs", "FldName", ESDataTypes.cdt_String, "", "", 100, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            AddFldInSub("ES_Rtfs", "UpdTime", ESDataTypes.cdt_DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

            // Watermark rows, one set per template and sheet. UseFor splits the custom print
            // watermarks, which Save and Load filter on UseFor 0, from other uses.
            AddSubTable("ES_TmpWaterMarking", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
            // RtId, SheetId and UseFor are added with true in the key-flag position, and
            // setWaterMarkingContent writes exactly these three with an old value.
            AddFldInSub("ES_TmpWaterMarking", "RtId", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_TmpWaterMarking", "SheetId", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_TmpWaterMarking", "WaterMarkingStyle", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_TmpWaterMarking", "WaterMarkingContent", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_TmpWaterMarking", "WaterMarkingFontName", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_TmpWaterMarking", "WaterMarkingFontSize", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false); 
            AddFldInSub("ES_TmpWaterMarking", "WaterMarkingFontColor", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_TmpWaterMarking", "WaterMarkingAngle", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            // The image column is the only one here of type cdt_Byte and the only one with false
            // in the eleventh argument. It is written through SetFldBlob and read back as text
            // through GetFldSource.
            AddFldInSub("ES_TmpWaterMarking", "WaterMarkingImage", ESDataTypes.cdt_Byte, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", false, "", false, false, false, false);
            AddFldInSub("ES_TmpWaterMarking", "WaterMarkingImageFormat", ESDataTypes.cdt_String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_TmpWaterMarking", "WaterMarkingOpacity", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_TmpWaterMarking", "WaterMarkingPosition", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_TmpWaterMarking", "UseFor", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_TmpWaterMarking", "UpdTime", ESDataTypes.cdt_DateTime, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_TmpWaterMarking", "ImgWidth", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            AddFldInSub("ES_TmpWaterMarking", "ImgHeight", ESDataTypes.cdt_Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        }
        #endregion
        /// <summary>
        /// Copies one property into main-table row `row`. The four identifying columns get both the
        /// current value and the underscore copy, and the three value columns get only the new
        /// value. Save calls it with the loop index, so XML node i becomes row i before a single
        /// Add2DB call.
        /// </summary>
        private void setValue_(ESSheetProp sp, int row = 0)
        {
            MainTable.SetFldValue("RtId", sp.RtId, sp._RtId, row);
            MainTable.SetFldValue("SheetId", sp.Sh, sp._Sh, row);
            MainTable.SetFldValue("PropType", sp.PropType, sp._PropType, row);
            MainTable.SetFldValue("PropName", sp.PropName, sp._PropName, row);
            MainTable.SetFldValue("PropValue1", sp.PropValue1, row, false);
            MainTable.SetFldValue("PropValue2", sp.PropValue2, row, false);
            MainTable.SetFldValue("DisplayValue", sp.DisplayValue, row, false);
        }
        /// <summary>
        /// Builds a watermark object from row `row` of ES_TmpWaterMarking, the inverse of
        /// setWaterMarkingContent. GetWaterMarking and Load call it after a successful read.
        /// </summary>
        private ESWaterMarking getWaterMarkingContent(int row = 0)
        {
            ESWaterMarking oWm = new ESWaterMarking();
            BOTable sub = SubTable("ES_TmpWaterMarking");

            oWm.RtId = sub.GetFldValue<string>("RtId", row);
            oWm._RtId = oWm.RtId;
            // The object comes from a stored row, so SaveWaterMarking will take the Update2DB path
            // for it, not Add2DB.
            oWm.ExistsInDB = true;

            oWm.SheetId = sub.GetFldValue<int>("SheetId", row);
            oWm._SheetId = oWm.SheetId;
            oWm.UseFor = (CESEnum_WaterMarkingUseFor)sub.GetFldValue<int>("UseFor", row);
            oWm.WaterMarking.Word = sub.GetFldValue<string>("WaterMarkingContent", row);
            oWm.WaterMarking.FontName = sub.GetFldValue<string>("WaterMarkingFontName", row);
            oWm.WaterMarking.FontSize = sub.GetFldValue<int>("WaterMarkingFontSize", row);
            oWm.WaterMarking.Angle = sub.GetFldValue<int>("WaterMarkingAngle", row);
            // Any nonzero stored value is treated as a packed ARGB integer, which is the form
            // setWaterMarkingContent stores through ToArgb.
            oWm.WaterMarking.FontColor = sub.GetFldValue<int>("WaterMarkingFontColor", row) == 0 ? //为0您一般表示的是黑色。通过Color.FromArgb(0)得到灰度色而不是黑色。
                                                    System.Drawing.Color.Black : System.Drawing.Color.FromArgb(sub.GetFldValue<int>("WaterMarkingFontColor", row));
            oWm.WaterMarking.Type = sub.GetFldValue<int>("WaterMarkingStyle", row);
            oWm.WaterMarking.Opacity = sub.GetFldValue<int>("WaterMarkingOpacity", row);
            // The image is kept as Base64 text. An empty or null source leaves Image at the
            // default of a new ESWaterMarking instead of calling the decoder.
            string imageHex = sub.GetFldSource("WaterMarkingImage", row);
            if (!string.IsNullOrEmpty(imageHex))
                oWm.WaterMarking.Image = ESWaterMarking.Base64ToBitmap(imageHex);
            oWm.WaterMarking.ImageFormat = sub.GetFldValue<string>("WaterMarkingImageFormat", row);
            oWm.WaterMarking.Position = sub.GetFldValue<int>("WaterMarkingPosition", row);

            oWm.WaterMarking.ImgWidth = sub.GetFldValue<int>("ImgWidth", row);
            oWm.WaterMarking.ImgHeight = sub.GetFldValue<int>("ImgHeight", row);

            return oWm;
        }
        /// <summary>
        /// Reads main-table row `row` into a new ESSheetProp. The underscore copies are set equal
        /// to the loaded values, which gives setValue_ the old values it passes for the identifying
        /// columns.
        /// </summary>
        private ESSheetProp getValue_(int row = 0)
        {
            ESSheetProp sp = new ESSheetProp();
            sp.RtId = MainTable.GetFldValue<string>("RtId", row);
            sp._RtId = sp.RtId;
            sp.PropType = MainTable.GetFldValue<int>("PropType", row);
            sp._PropType = sp.PropType;
            sp.PropName = MainTable.GetFldValue<string>("PropName", row);
            sp._PropName = sp.PropName;
            sp.PropValue1 = MainTable.GetFldValue<string>("PropValue1", row);
            sp.PropValue2 = MainTable.GetFldValue<string>("PropValue2", row);
            sp.DisplayValue = MainTable.GetFldValue<string>("DisplayValue", row);
            sp.Sh = MainTable.GetFldValue<int>("SheetId", row);
            sp._Sh = sp.Sh;
            return sp; 
        }
        /// <summary>
        /// Writes one watermark into row `row` of ES_TmpWaterMarking. RtId, SheetId and UseFor are
        /// passed with their old values, while the rest carry only new values. Save uses the loop
        /// index as the row, and SaveWaterMarking uses row 0.
        /// </summary>
        private void setWaterMarkingContent(ESWaterMarking oWm, int row = 0)
        {
            BOTable subT = SubTable("ES_TmpWaterMarking");
            subT.SetFldValue("RtId", oWm.RtId, oWm._RtId, row);
            subT.SetFldValue("SheetId", oWm.SheetId, oWm._SheetId, row);
            subT.SetFldValue("WaterMarkingStyle", oWm.WaterMarking.Type, row, false);
            subT.SetFldValue("WaterMarkingContent", oWm.WaterMarking.Word, row, false);
            subT.SetFldValue("WaterMarkingFontName", oWm.WaterMarking.FontName, row, false);
            subT.SetFldValue("WaterMarkingFontSize", oWm.WaterMarking.FontSize, row, false);
            // Stored as the ARGB integer, so getWaterMarkingContent can rebuild the same color
            // with FromArgb. A color whose ARGB is 0 comes back as Black.
            subT.SetFldValue("WaterMarkingFontColor", oWm.WaterMarking.FontColor.ToArgb(), row, false);
            subT.SetFldValue("WaterMarkingAngle", oWm.WaterMarking.Angle, row, false);
            // The encoder gets the image together with its format name, and the format is also
            // saved in WaterMarkingImageFormat for the reader.
            string imageHex = ESWaterMarking.BitmapToBase64(oWm.WaterMarking.Image, oWm.WaterMarking.ImageFormat);

            // An empty encoding marks the column with the isNull state instead of storing an empty
            // blob. On reload, GetFldSource then yields an empty source and no image is decoded.
            if (string.IsNullOrEmpty(imageHex))
            {
                subT.SetFldValue("WaterMarkingImage", null, row, false, null, Enum_FldValueState.isNull);
            }
            else
            {
                subT.SetFldBlob("WaterMarkingImage", imageHex, row);
            }


            subT.SetFldValue("WaterMarkingImageFormat", oWm.WaterMarking.ImageFormat, row, false);
            subT.SetFldValue("WaterMarkingOpacity", oWm.WaterMarking.Opacity, row, false);
            subT.SetFldValue("WaterMarkingPosition", oWm.WaterMarking.Position, row, false);
            // UseFor is passed as both new and old value, so whatever the object carries is used
            // as is.
            subT.SetFldValue("UseFor", (int)oWm.UseFor,(int)oWm.UseFor, row);

            subT.SetFldValue("ImgWidth", oWm.WaterMarking.ImgWidth, row, false);
            subT.SetFldValue("ImgHeight", oWm.WaterMarking.ImgHeight, row, false);
        }


        /// <summary>
        /// These are the values of NotPrint_rngType as text in PropValue1: specific is "0", All is
        /// "1" and none is "2". Save and Load compare with PrintScope.specific, so reordering the
        /// members changes what the stored values mean.
        /// </summary>
        private enum PrintScope
        {
            specific, All, none
        }
        /// <summary>
        /// 初始化 RtId 和 Sheetid 是为了新增的时候，直接达到清空原来记录然后添加新记录的功能
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="sh"> 当Sh为0的时候表示一次返回全部</param>
        public void Init(string rtId,int sh=0)
        {
            // These two fields only change what the next Load and Save use. Nothing is read from
            // the database here.
            mRtId = rtId;
            mSheet = sh;
        }
        /// <summary>
        /// 更改表格是否打印保护的设置，使在设置窗体中选中的资料都设置0，未选中的资料都设置1
        /// </summary>
        /// <param name="rt"></param>
        /// <param name="st"></param>
        /// <param name="rtfids">逗号合并</param>
        private void rptFieldsOverPrintSet_(string rt, int st, string rtfids)
        {
            // Sets the Overprint flag of each ES_Rtfs row of this template and sheet. The RtfIds
            // listed in rtfids end with 1 and every other field with 0, which is the set
            // getFldString_ reads back when printFld is true. It runs in its own
            // BeginTrans/CommitTrans pair even when Save calls it inside Save's transaction.
            bool trans = false;
            try
            {
                BeginTrans(ref trans);
                BOTable bo;
                bo = SubTable("ES_Rtfs");
                // Filters and values left from an earlier use of the sub table would otherwise
                // shape this update.
                bo.ClearFilter();
                bo.ClearValues();
                bo.SetFldValue("SheetId", st, st);         //首先将所有他们都变为普通状态
                bo.SetFldValue("RtId", rt, rt);
                // New value 0 with old value 1. Overprint also appears in the key list of the next
                // call, next to the column being updated, so this pass resets flags that are 1
                // back to 0 across the whole sheet.
                bo.SetFldValue("Overprint", 0, 1);
                bo.Update2DB(-1, "SheetId,RtId,Overprint", "Overprint");
                // An empty list stops after the reset, which leaves no field of the sheet flagged.
                if (!string.IsNullOrEmpty(rtfids))
                {
                    bo.ClearFilter();
                    bo.ClearValues();
                    // Each id from the comma-separated text fills one row i. For example, "3,7"
                    // gives row 0 with RtfId 3 and row 1 with RtfId 7, and both are updated in the
                    // single Update2DB call below.
                    int[] rtfs = Pubfunc.ToIntArray(rtfids, ',');
                    for (int i = 0; i < rtfs.Length; i++)
                    {
                        bo.SetFldValue("RtId", rt, rt, i);
                        bo.SetFldValue("SheetId", st, st, i);
                        bo.SetFldValue("RtfId", rtfs[i], rtfs[i], i);
                        bo.SetFldValue("Overprint", 1, 0, i);
                    }
                    // This time RtfId is in the key list, so only the listed fields are matched
                    // and given Overprint 1.
                    bo.Update2DB(-1, "RtId,SheetId,RtfId", "Overprint");
                }
                CommitTrans(ref trans);
            }
            catch (Exception ex)
            {
                // The error is recorded and not rethrown, so a caller such as Save goes on with
                // its own steps.
                SetErr(ex);
            }
            finally { EndTrans(trans); }
        }
        /// <summary>
        /// 设置字段的是否参与打印，表格之间打印独立存储，将未选择字段的参与打印设置为1；，参与打印设置为0
        /// </summary>
        /// <param name="rt"></param>
        /// <param name="st"></param>
        /// <param name="rtfids"></param>
        private void fieldsNotPrint_Set(string rt, int st, string rtfids)
        {
            // Same two-pass pattern as rptFieldsOverPrintSet_, applied to NotPrint. All fields of
            // the sheet are first set to 0, then the listed RtfIds to 1. Load shows the rows with
            // NotPrint 1 when the range type is the specific choice.
            bool trans = false;
            try
            {
                BeginTrans(ref trans);
                BOTable bo;
                bo = SubTable("ES_Rtfs");
                bo.ClearValues();
                bo.ClearFilter();
                bo.SetFldValue("RtId", rt, rt);
                bo.SetFldValue("SheetId", st, st);
                // New value 0 with old value 1, and NotPrint is in the key list, so the pass below
                // clears every flag of the sheet before the listed ones are set.
                bo.SetFldValue("NotPrint", 0, 1);
                bo.Update2DB(-1, "RtId,SheetId,NotPrint", "NotPrint");  //全部先更新为可打印
                if (!string.IsNullOrEmpty(rtfids))
                {
                    int[] rtfs = Pubfunc.ToIntArray(rtfids, ',');
                    bo.ClearValues();
                    bo.ClearFilter();
                    for (int i = 0; i < rtfs.Length; i++)
                    {
                        bo.SetFldValue("RtId", rt, rt, i);
                        bo.SetFldValue("SheetId", st, st, i);
                        bo.SetFldValue("RtfId", rtfs[i], rtfs[i], i);
                        // Unlike the first pass, only the new value 1 is given. The match is on
                        // RtId, SheetId and RtfId alone.
                        bo.SetFldValue("NotPrint", 1, i);
                    }
                    bo.Update2DB(-1, "RtId,SheetId,RtfId", "NotPrint");
                }
                CommitTrans(ref trans);
            }
            catch (Exception ex)
            {
                // Recorded and not rethrown, as in rptFieldsOverPrintSet_.
                SetErr(ex);
            }
            finally { EndTrans(trans); }
        }
        /// <summary>
        /// 保存报表的属性
        /// </summary>
        /// <param name="aXML"></param>
        /// <returns></returns>
        public bool Save(string aXML, bool withField=true)
        {
            // Replaces every stored print property and custom print watermark of mRtId with those
            // in aXML. With withField false, the Overprint and NotPrint field flags in ES_Rtfs are
            // left untouched. Init must have set mRtId first. Any exception, an XML parse error
            // included, is recorded and gives false, and the finally block ends the transaction.
            bool ltrans = false;
            try
            {
                //上传的数据格式：（只有选项卡被打开后）表格选项卡：PropType表打印属性，PropName属性文本，PropValue1属性值（状态True|False存数据库），DisplayValue属性值
                //           页面属性：PropType=1 , PropName 从1到6
                string _fieldtext="";
                string _fielddis="";
                // Clears filters and values across the whole set so rows from an earlier Load or
                // Save cannot be written again as new rows.
                this.ClearValuesAndFilter();
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(aXML);
                XmlElement _root = doc.DocumentElement;

                // One transaction holds the deletes and the inserts of the main table and the
                // watermark table. CommitTrans runs only on the last line of the try, so a failure
                // in between is meant to leave the stored data as it was.
                BeginTrans(ref ltrans);
                // Only RtId is filtered, so the properties of every sheet of the template are
                // deleted, even when Init was given a single sheet. XML that names only some
                // sheets therefore drops the others.
                MainTable.SetFilter("RtId", mRtId);
                if (!MainTable.Delete())
                    ThrowError(MainTable.ErrInfo);
                //只更改用于打印的自定义水印
                BOTable Subtable = SubTable("ES_TmpWaterMarking");
                // Joins the sub table to the repository's database access object, so its delete
                // and later insert happen inside the transaction opened above.
                Subtable.JoinTrans(m_oDba);
                Subtable.SetFilter("RtId", mRtId, "=");
                // Only UseFor 0 rows are removed. Watermarks stored for other uses of this
                // template survive the save.
                Subtable.SetFilter("UseFor", 0, "=");
                if (!Subtable.Delete())
                    ThrowError(Subtable.ErrInfo);
                // The delete filters must be cleared before rows are filled, or they would carry
                // over into the insert.
                this.ClearValuesAndFilter();

                // Paths are relative to the document element, so this matches the
                // RTSheetProp/RT/Sheet/Prop tree that PropToXml builds.
                XmlNodeList WorkSheets = _root.SelectNodes("RT/Sheet/Prop");
                for (int i = 0; i < WorkSheets.Count; i++)
                {
                    ESSheetProp sp = new ESSheetProp();
                    XmlNode _Sheetnode = WorkSheets[i];
                    XmlElement ele = (XmlElement)_Sheetnode;
                    // A missing or non-numeric PropType makes int.Parse throw, and the whole save
                    // then returns false.
                    sp.PropType = int.Parse(ele.GetAttribute("PropType"));
                    sp.PropName = ele.GetAttribute("PropName");
                    sp.PropValue1 =ele.GetAttribute("PropValue1");
                    sp.PropValue2 = ele.GetAttribute("PropValue2");
                    sp.DisplayValue = ele.GetAttribute("DisplayValue");
                    sp.RtId = mRtId;
                    // The sheet id comes from the sh attribute of the parent Sheet element, not
                    // from the Prop element.
                    sp.Sh = int.Parse(_Sheetnode.ParentNode.Attributes.GetNamedItem("sh").InnerText);        //只用于区分存储的是哪个sheet
                    #region XML中属性读取
                    // The field lists that travel in PropValue2 and DisplayValue for these two
                    // properties are turned into ES_Rtfs flags here. They are then blanked so the
                    // main table keeps only the on/off choice in PropValue1.
                    switch (sp.PropName)
                    {
                        case "Overprint":
                            if (sp.PropValue1 == "1")
                            {
                                if (withField)
                                {
                                    _fieldtext = sp.PropValue2;                     //这几个是统一放在文档设置里面的
                                    _fielddis = sp.DisplayValue;
                                    rptFieldsOverPrintSet_(sp.RtId, sp.Sh, _fieldtext);
                                }
                            }

                            // The list is now held as flags in ES_Rtfs, and Load rebuilds both
                            // texts from those flags, so nothing is lost by clearing them here.
                            sp.PropValue2 = "";
                            sp.DisplayValue = "";
                            break;
                        case "NotPrint_rngType":
                            // PrintScope.specific is 0, so this compares with "0". The All and none
                            // choices leave the NotPrint flags in ES_Rtfs as they were.
                            if (sp.PropValue1==((int)PrintScope.specific).ToString())
                            {
                                if (withField)
                                {
                                    _fieldtext = sp.PropValue2;
                                    _fielddis = sp.DisplayValue;
                                    fieldsNotPrint_Set(sp.RtId, sp.Sh, _fieldtext);
                                }
                            }
                            sp.PropValue2 = "";
                            sp.DisplayValue = "";
                            break;

                    }
                    #endregion
                    // Uses the node index as the row. Every Prop node, whatever its name, becomes
                    // one row of the single Add2DB call after the loop.
                    setValue_(sp,i);
                }
                // Writes every row filled in the loop in one call. With no Prop nodes, this is
                // reached with no rows set.
                if (!MainTable.Add2DB())
                    ThrowError(MainTable.ErrInfo);
                //只更改用于打印的自定义水印
                ESRtTableRepo repo = new ESRtTableRepo();
                // Shares this repository's database object, so the lookup below goes through the
                // same connection.
                repo.Connect(m_oDba);
                // The table and field definitions are needed so setWordID2Name can turn the
                // <Table.Field> names in the watermark text into id tokens. A null result is
                // reported through the repo's error.
                ESRtTables tables = repo.GetRtTablesOnRt(mRtId.ToString());
                if (tables == null)
                    ThrowError(repo.ErrInfo);
                WorkSheets = _root.SelectNodes("RT/Sheet/WaterMarking");
                for (int i=0;i<WorkSheets.Count;i++)
                {
                    ESWaterMarking wm = new ESWaterMarking();
                    // Watermark nodes sit next to the Prop nodes under each Sheet. Their content
                    // is read by ESWaterMarking.FromXml, while template, sheet and use are set
                    // here.
                    wm.FromXml((XmlElement)WorkSheets[i]);
                    wm.RtId = mRtId;
                    wm.SheetId = int.Parse(WorkSheets[i].ParentNode.Attributes.GetNamedItem("sh").InnerText);        //只用于区分存储的是哪个sheet
                    // Every watermark saved here is marked as a custom print watermark, whatever
                    // the XML says.
                    wm.UseFor = CESEnum_WaterMarkingUseFor.customPrint;
                    setWordID2Name(ref wm, tables);
                    // Row i of the sub table takes watermark node i, and a second node under the
                    // same sheet becomes its own row.
                    setWaterMarkingContent(wm,i);
                }
                // Inserts all watermark rows at once, after the UseFor 0 rows were deleted above.
                if (!Subtable.Add2DB())
                    ThrowError(Subtable.ErrInfo);
                // The result of CommitTrans becomes the result of Save.
                return CommitTrans(ref ltrans);
            }
            catch (Exception ex)
            {
                   SetErr(ex);
                   return false;
               
            }
            finally { EndTrans(ltrans); }
        }
        /// <summary>
        /// 根据资料表的编号和字段的编号替换成资料表和字段的名称
        /// </summary>
        private void setWordID2Name(ref ESWaterMarking wm, ESRtTables tables)
        {
            // Converts the readable watermark text into stored form. WordDesc is copied to Word,
            // and each <TableName.FieldName> in it is replaced with <T{table id}.F{field id}>. An
            // alias is used in place of a name when it is not empty. For example, table 5 aliased
            // Order with field 12 named Qty turns "<Order.Qty>" into "<T5.F12>". Only tables whose
            // style is simple are looked at.
            try
            {
                // With no readable text, Word keeps whatever FromXml put there and no conversion
                // takes place.
                if (string.IsNullOrEmpty(wm.WaterMarking.WordDesc))
                    return;
                wm.WaterMarking.Word = wm.WaterMarking.WordDesc;
                foreach (ESRtTable table in tables)
                {
                    // Fields of tables of any other style are not replaced, so their names stay in
                    // Word as written.
                    if (table.Style == CESEnum_TabStyle.simple)
                    {
                        foreach (ESRtField field in table.Fields)
                        {
                            string dtFldName = (string.IsNullOrEmpty(table.Alias) ? table.Name : table.Alias) + "." + (string.IsNullOrEmpty(field.Alias) ? field.Name : field.Alias);
                            string dtFldID = "T" + table.Id + ".F" + field.Id;
                            dtFldName = "<" + dtFldName + ">";
                            dtFldID = "<" + dtFldID + ">";
                            wm.WaterMarking.Word = wm.WaterMarking.Word.Replace(dtFldName, dtFldID);
                        }
                    }
                }
              
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// 单独保存用于打印的水印（编辑窗体单独保存打印配置）
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        public bool SaveWaterMarking(ESWaterMarking x)
        {
            // Inserts or updates one watermark, depending on ExistsInDB. The object is written
            // into row 0 of the sub table after all values and filters are cleared. Errors are
            // recorded and give false, and the finally block ends the transaction on every path,
            // early returns included.
            this.ClearValuesAndFilter();
            bool trans = false;
            try
            {
                // Objects built by getWaterMarkingContent have ExistsInDB set, so a watermark from
                // GetWaterMarking is updated, while a new ESWaterMarking is inserted.
                bool isAdd = !x.ExistsInDB;
                BOTable Subtable = SubTable("ES_TmpWaterMarking");
                setWaterMarkingContent(x);
                BeginTrans(ref trans);
                if (isAdd)
                {
                    if (!Subtable.Add2DB())
                    {
                        SetErr(Subtable.ErrInfo);
                        return false;
                    }
                    // Runs only after a successful insert, before the commit.
                    x.RefreshByDB_();
                }
                else
                {
                    if (!Subtable.Update2DB())
                    {
                        SetErr(Subtable.ErrInfo);
                        return false;
                    }
                }
                return CommitTrans(ref trans);
            }
            catch (Exception e)
            {
                SetErr("ESSheetPropRepo.SaveWaterMarking:" + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally { EndTrans(trans); }
        }
        /// <summary>
        /// 删除某个报表文档里面某个sheet表的用于打印的自定义水印
        /// </summary>
        /// <param name="rtId">资料模板标识</param>
        /// <param name="SheetId">sheet表对应的资料模板sheet标识</param>
        /// <returns>成功返回true</returns>
        public bool DeleteWaterMarking(string rtId, int SheetId)
        {
            // Deletes every watermark row of the template and sheet. Unlike Save, there is no
            // UseFor filter, so rows of all uses for that sheet go. The transaction is committed
            // only when the delete succeeds.
            bool trans = false;
            this.ClearValuesAndFilter();
            BeginTrans(ref trans);
            BOTable Subtable = SubTable("ES_TmpWaterMarking");
            Subtable.SetFilter("RtId", rtId,"=");
            Subtable.SetFilter("SheetId", SheetId, "=");
            if (!Subtable.Delete())
            {
                SetErr(Subtable.ErrInfo);
                return false;
            }
            return CommitTrans(ref trans);
        }
        /// <summary>
        /// 获取指定模板和sheet的水印
        /// </summary>
        /// <param name="rtId">报表的ID</param>
        /// <param name="SheetId">sheetID</param>
        /// <returns>返回实例</returns>
        public ESWaterMarking GetWaterMarking(string rtId, int SheetId)
        {
            // Reads one watermark by template and sheet. The result is null both when the read
            // fails, with the error recorded, and when nothing matches. There is no UseFor filter
            // here.
            this.ClearValuesAndFilter();
            BOTable Subtable = SubTable("ES_TmpWaterMarking");
            Subtable.SetFilter("RtId", rtId,"=");
            Subtable.SetFilter("SheetId", SheetId, "=");
            if(!Subtable.GetOne())
            {
                SetErr(Subtable.ErrInfo);
                return null;
            }
            if (Subtable.RecordNum == 0)
                return null;
            // getWaterMarkingContent reads row 0 by default, the row GetOne just loaded.
            return getWaterMarkingContent();
        }
        /// <summary>
        /// 取得处于打印状态或非打印状态的字段
        /// </summary>
        /// <param name="RtId"></param>
        /// <param name="SheetId"></param>
        /// <param name="fldSysid">逗号合并的字段编号</param>
        /// <param name="fldName">逗号合并的字段名</param>
        /// <param name="printFld">True取Overprint字段，False取NotPrint字段</param>
        private void getFldString_(string RtId, int SheetId,ref string fldSysid,ref string fldName, bool printFld)
        {
            // Fills fldSysid and fldName with the RtfIds and field names of the sheet's ES_Rtfs
            // rows whose Overprint (printFld true) or NotPrint (printFld false) flag is 1. For
            // example, rows with RtfId 3 and FldName A and RtfId 7 and FldName B give "3,7" and
            // "A,B". Errors are recorded with SetErr and not thrown.
            try
            {
                // An empty RtId or a sheet id of zero or less stops here. The error is recorded,
                // and both ref strings are left as the caller passed them.
                if (string.IsNullOrEmpty(RtId))
                    ThrowError("Initialization pending");
                if (SheetId <= 0)
                    ThrowError("Initialization pending");

                BOTable sub = SubTable("ES_Rtfs");
                sub.ClearFilter();
                sub.SetFilter("RtId", RtId);
                sub.SetFilter("SheetId", SheetId);
                if (printFld)
                {
                    sub.SetFilter("Overprint", 1);
                }
                else
                {
                    sub.SetFilter("NotPrint", 1);
                }
                if (!sub.GetList(false, "DtName,FldName,RtfId"))
                    ThrowError(sub.ErrInfo);
                // Reset only after a successful read, so no rows yields two empty strings, never
                // the previous call's values.
                fldSysid = "";
                fldName = "";
                for (int i = 0; i < sub.RecordNum; i++)
                {
                    Pubfunc.f_appItemToList(sub.GetFldValue<int>("RtfId", i).ToString(), ref fldSysid, ",");
                    Pubfunc.f_appItemToList(sub.GetFldValue<string>("FldName", i).ToString(), ref fldName, ",");
                }
            }
            catch (Exception ex)
            { SetErr(ex); }
           
        }
        /// <summary>
        /// 从SQL数据中读取打印配置业务对象(页面设置对话框，报表设置对话框中)和用于打印的水印（最终保存到WaterMarkingMap）
        /// </summary>
        /// <param name="getMore">True表示还需要加载打印字段信息</param>
        /// <returns></returns>
        public bool Load(bool getMore = false)
        {
            // Both strings are shared by every row of the loop. Each getFldString_ call overwrites
            // them, and the values are copied into the property at once.
            string fldsys = "", fldname = "";
            try
            {
                // Init must have set a template id, or Load records this error and returns false.
                if (string.IsNullOrEmpty(mRtId))
                    ThrowError("Initialization pending");
                // Earlier contents are dropped first, so after a failure the map holds only the
                // rows read before the error.
                mMap.Clear();
                MainTable.SetFilter("RtId", mRtId);
                // Sheet 0 (or less) means all sheets of the template are loaded.
                if(mSheet>0)
                MainTable.SetFilter("SheetId", mSheet);
                if (!MainTable.GetList())
                    ThrowError(MainTable.ErrInfo);
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    ESSheetProp sp = getValue_(i);
                    // The key combines sheet and name, so several PropType values with the same
                    // name on one sheet collapse into the last row read.
                    if (mMap.ContainsKey(sp.Sh + "/" + sp.PropName))
                        mMap.Remove(sp.Sh + "/" + sp.PropName);                //不判断可能会引起异常 又添加了一次
                    mMap.Add(sp.Sh + "/" + sp.PropName, sp);

                    #region 获取存储在数据库的打印信息
                    // Rebuilds the field lists that Save removed from PropValue2 and DisplayValue,
                    // reading them from the ES_Rtfs flags. The result is XML with the same shape
                    // Save accepts.
                    switch (sp.PropName)
                    {
                        case "Overprint":
                            //这几个是统一放在文档设置里面的
                            if (sp.PropValue1 == "1")
                            {
                                getFldString_(sp.RtId, sp.Sh, ref fldsys, ref fldname, true);
                                sp.PropValue2 = fldsys;                     //目的存储序号
                                sp.DisplayValue = fldname;                      //目的存储字段名
                            }
                            break;
                        case "NotPrint_rngType":
                            if (sp.PropValue1 == ((int)PrintScope.specific).ToString())
                            {
                                getFldString_(sp.RtId, sp.Sh, ref fldsys, ref fldname, false);
                                sp.PropValue2 = fldsys;                     //目的存储序号
                                sp.DisplayValue = fldname;                      //目的存储字段名
                            }
                            break;
                    }
                    #endregion
                }
                // Only watermarks with UseFor 0 are loaded, the same set Save deletes and
                // rewrites.
                mWaterMarkingMap.Clear();
                BOTable subTable = SubTable("ES_TmpWaterMarking");
                subTable.SetFilter("RtId", mRtId);
                subTable.SetFilter("UseFor", 0);//报表文档的自定义水印
                if (mSheet > 0)
                     subTable.SetFilter("SheetId", mSheet);
                if (!subTable.GetList())
                    ThrowError(subTable.ErrInfo);
                for (int i = 0; i < subTable.RecordNum; i++)
                {
                    ESWaterMarking wm = getWaterMarkingContent(i);
                    // Keyed by sheet id alone. A second matching row for the same sheet makes
                    // Dictionary.Add throw, and the catch then turns that into a false return.
                    mWaterMarkingMap.Add(wm.SheetId+"", wm);

                }
                // The name conversion needs the template's table definitions, so it runs only on
                // request.
                if (getMore)
                    setMoreLoadTables(mRtId);
                return true;
            }
            catch (Exception ex)
            {
                SetErr(ex);
                return false;
            }
        }
        /// <summary>
        /// 获取表格资料标签的格式转换编号为对应名称的
        /// </summary>
        /// <param name="mRtId"></param>
        private void setMoreLoadTables(string mRtId)
        {
            // For every loaded watermark, sets WordDesc to Word with each <T{table id}.F{field
            // id}> token replaced by <TableName.FieldName>, using aliases where set. This is the
            // inverse of setWordID2Name. Only simple-style tables are looked at, and nothing
            // happens when no watermark was loaded.
            try
            {
                if (mWaterMarkingMap.Count > 0)
                {
                    ESRtTableRepo repo = new ESRtTableRepo();
                    // Uses the inherited dba, where Save passes m_oDba to the same Connect call.
                    repo.Connect(dba);
                    ESRtTables tables = repo.GetRtTablesOnRt(mRtId.ToString());
                    if (tables == null)
                        throw new Exception(repo.ErrDescription);

                    foreach (KeyValuePair<string, ESWaterMarking> item in mWaterMarkingMap)
                    {
                        // Starts from the stored text each time, so WordDesc holds only the result
                        // of this conversion and nothing from before.
                        item.Value.WaterMarking.WordDesc = item.Value.WaterMarking.Word;
                        foreach (ESRtTable table in tables)
                        {
                            if (table.Style == CESEnum_TabStyle.simple)
                            {
                                foreach (ESRtField field in table.Fields)
                                {
                                    string dtFldID = "T" + table.Id + ".F" + field.Id;
                                    string dtFldName = (string.IsNullOrEmpty(table.Alias) ? table.Name : table.Alias) + "." + (string.IsNullOrEmpty(field.Alias) ? field.Name : field.Alias);
                                    dtFldID = "<" + dtFldID + ">";
                                    dtFldName = "<" + dtFldName + ">";
                                    item.Value.WaterMarking.WordDesc = item.Value.WaterMarking.WordDesc.Replace(dtFldID, dtFldName);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// 配置属性转化为XML字符
        /// </summary>
        /// <returns></returns>
        private string PropToXml()
        {
            // Serializes mMap and mWaterMarkingMap into one RTSheetProp element with a single RT
            // child and one Sheet child per sheet id. Properties become Prop elements, some with
            // row and column attributes, and each watermark's own XML is appended under its sheet.
            XmlElement ele;
            ESSheetProp oSheetProp;
            XmlElement elParent, eltop, eSheet;
            // These variables carry over between iterations, and each branch writes them only from
            // a fresh parse or a successful rngBound call.
            string rngs = "";
            int row1 = 0, row2 = 0, col1 = 0, col2 = 0;
            XmlDocument doc = new XmlDocument();
            // elParent is never appended to doc. Because of that, the doc.LoadXml calls further
            // down replace only the document's own content and leave the tree built here intact.
            elParent = doc.CreateElement("RTSheetProp");
            foreach (KeyValuePair<string, ESSheetProp> o in mMap)
            {
                oSheetProp = o.Value;

                // Every property shares one RT element. Its RtId attribute comes from the first
                // property handled, while the watermark loop uses mRtId.
                if (elParent.SelectSingleNode("RT") == null)                                        //判断当前节点下有没有资料模板节点没有的话就创建
                {
                    ele = doc.CreateElement("RT");
                    ele.SetAttribute("RtId", oSheetProp.RtId);
                    elParent.AppendChild(ele);
                }
                else ele = (XmlElement)elParent.SelectSingleNode("RT");
                // Sheet elements are looked up by their sh attribute, so properties of the same
                // sheet land under one Sheet element no matter their order in the map.
                if (ele.SelectSingleNode("Sheet[@sh='" + oSheetProp.Sh + "']") == null)              //如果没有该sheet节点就创建并添加sheet属性值为页属性编号
                {
                    eSheet = doc.CreateElement("Sheet");
                    eSheet.SetAttribute("sh", oSheetProp.Sh.ToString());
                    ele.AppendChild(eSheet);
                }
                else eSheet = (XmlElement)ele.SelectSingleNode("Sheet[@sh='" + oSheetProp.Sh + "']");

                // Prop attributes use the same names that Save reads back through GetAttribute.
                eltop = doc.CreateElement("Prop");
                eSheet.AppendChild(eltop);
                eltop.SetAttribute("PropType", oSheetProp.PropType.ToString());
                eltop.SetAttribute("PropName", oSheetProp.PropName);
                eltop.SetAttribute("PropValue1", oSheetProp.PropValue1);
                eltop.SetAttribute("PropValue2", oSheetProp.PropValue2);
                eltop.SetAttribute("DisplayValue", oSheetProp.DisplayValue);
                // Header and footer rows are stored as one number or as "first:last". For example,
                // "3" gives r1=3 and r2=3, and "1:2" gives r1=1 and r2=2.
                if (oSheetProp.PropName == sh_key[0] || oSheetProp.PropName == sh_key[1])                                         //存储页眉页脚的行号
                {
                    rngs = oSheetProp.PropValue1;
                    if (Pubfunc.IsNumeric(rngs))                             //存储数据库的页眉页脚行号和设置界面的不一样，一个是（1：2）形式，数据库一个是1，2形式区分开
                    {
                        row1 = int.Parse(rngs);
                        row2 = int.Parse(rngs);
                    }
                    else
                    {
                        row1 = int.Parse(rngs.Split(':')[0]);
                        row2 = int.Parse(rngs.Split(':')[1]);
                    }
                    eltop.SetAttribute("r1", row1.ToString());
                    eltop.SetAttribute("r2", row2.ToString());
                }
                else if (oSheetProp.PropName == sh_key[9])
                {                                                                   //存储打印区域
                    rngs = oSheetProp.PropValue1;
                    if (xlFunc.rngBound(rngs, ref row1, ref col1, ref row2, ref col2))
                    {
                        eltop.SetAttribute("r1", row1.ToString());
                        eltop.SetAttribute("c1", col1.ToString());
                        eltop.SetAttribute("r2", row2.ToString());
                        eltop.SetAttribute("c2", col2.ToString());
                    }
                }
                else if (oSheetProp.PropType == 1)
                {                                            //除了上面两种特殊行列值外，还有编辑栏和标题行也同时存储
                    rngs = oSheetProp.PropValue2;
                    if (xlFunc.rngBound(rngs, ref row1, ref col1, ref row2, ref col2))
                    {
                        eltop.SetAttribute("r1", row1.ToString());
                        eltop.SetAttribute("c1", col1.ToString());
                    }
                }
            }
            // Watermarks go under the same RT element. A sheet that has a watermark but no
            // properties gets a new Sheet element keyed by the dictionary key.
            foreach (KeyValuePair<string, ESWaterMarking> o in mWaterMarkingMap)
            {
  
                if (elParent.SelectSingleNode("RT") == null)                                        //判断当前节点下有没有资料模板节点没有的话就创建
                {
                    ele = doc.CreateElement("RT");
                    ele.SetAttribute("RtId", mRtId);
                    elParent.AppendChild(ele);
                }
                else ele = (XmlElement)elParent.SelectSingleNode("RT");
                if (ele.SelectSingleNode("Sheet[@sh='" + o.Key + "']") == null)              //如果没有该sheet节点就创建并添加sheet属性值为页属性编号
                {
                    eSheet = doc.CreateElement("Sheet");
                    eSheet.SetAttribute("sh", o.Key);
                    ele.AppendChild(eSheet);
                }
                else eSheet = (XmlElement)ele.SelectSingleNode("Sheet[@sh='" + o.Key + "']");
                // Loads the watermark's own XML into doc, which replaces the previous document
                // content. Its root is then moved under the Sheet element, which works because
                // both nodes have doc as owner document.
                doc.LoadXml(o.Value.ToXml());
                XmlElement _wm = doc.DocumentElement;
                eSheet.AppendChild(_wm);
            }
            // Returns the XML text of the detached tree, which Save can later read with its
            // relative RT/Sheet paths.
            return elParent.OuterXml;
        }
    }
}
