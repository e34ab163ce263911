' Holds the string names of database tables and columns that the module's data classes pass to
' queries, so that each name is spelled in one place. The ES_ constants name tables and other
' objects given to calls such as SelectTable, InsertTable and DeleteTable. The FLD_ constants name
' columns, and they serve as parameter keys, recordset field names and XML attribute names.
' EsMbTmp, for example, reads, deletes and inserts the ES_MBTMP row keyed on FLD_MB_RTID, and
' counts ES_WORKFLOW rows for the same key.
Imports ESMbCore.CESConst_mb_msg
Module CESConst_mb_fldDefine
    ''' <summary>
    ''' Object names are passed verbatim into query calls. The casing varies between entries, for
    ''' example "ES_MbList" and "Es_MbListItem", so copy a value exactly when reusing it elsewhere.
    ''' </summary>
    Public Const ES_MBFUNC As String = "ES_MbFunc"
    Public Const ES_V_MBFUNC As String = "ES_v_MbFunc"
    Public Const ES_V_MBFUNCUSER As String = "ES_v_MbFuncUser"
    Public Const ES_V_MBMENUTMPS_WITODO As String = "ES_v_MbMenuTmpsWiTodo"
    ''' <summary>
    ''' The table that EsMbTmp reads in GetOne and replaces in Save. It holds one row per RtId with
    ''' the Title, IndexSpec, IndexDesc and OnlyShowCompletedFlds columns.
    ''' </summary>
    Public Const ES_MBTMP As String = "ES_MbTmp"
    Public Const ES_MBRTTS As String = "ES_MbRTTS"
    Public Const ES_MBRTFS As String = "ES_MbRTFS"
    Public Const ES_MBQRY As String = "ES_MbQry"
    ''' <summary>
    ''' EsMbTmp.JudgeWorkFlow counts the rows here whose RtId matches the template to decide
    ''' HaveWorkFlow.
    ''' </summary>
    Public Const ES_WORKFLOW As String = "ES_WorkFlow"
    Public Const ES_V_RTFS As String = "ES_v_RTFS"
    Public Const ES_MBLIST As String = "ES_MbList"
    Public Const ES_MBLISTITEM As String = "Es_MbListItem"
    Public Const ES_MBSCENARIO As String = "Es_MbScenario"
    Public Const ES_MBPAGE As String = "Es_MbPage"
    Public Const ES_MBRANGE As String = "Es_MbRange"
    Public Const ES_MBRANGEITEM As String = "Es_MbRangeItem"
    Public Const ES_RTFS As String = "ES_RTFS"
    Public Const ES_RTTS As String = "ES_RTTS"
    Public Const ES_TMP As String = "ES_Tmp"
    Public Const ES_V_RTTS As String = "ES_v_RTTS"
    Public Const ES_V_MBSCENARIO As String = "ES_v_MbScenario"
    Public Const ES_WFTASK As String = "ES_WfTask"
    Public Const ES_MBLISTITEMGRID As String = "Es_MbListItemGrid"
    Public Const ES_MBSCENARIOLINK As String = "Es_MbScenarioLink"
    Public Const ES_MBCHART As String = "Es_MbChart"
    Public Const ES_MBCHARTITEM As String = "ES_MbChartItem"
    ''' <summary>
    ''' Column names start here. They double as keys for cESParams.SetText/SetInt, as names for
    ''' IESRecordset.fieldsText/fieldsInt, and as XML attribute names in ToXml/FromXml.
    ''' </summary>
    Public Const FLD_MB_FUNCID As String = "FuncId"
    Public Const FLD_MB_FUNCNO As String = "FuncNo"
    Public Const FLD_MB_FUNCNAME As String = "FuncName"
    Public Const FLD_MB_LINKTYPE As String = "LinkType"
    Public Const FLD_MB_LINKID As String = "LinkId"
    Public Const FLD_MB_OPTYPE As String = "OpType"
    Public Const FLD_MB_VERSION As String = "Version"
    Public Const FLD_MB_LINKNAME As String = "LinkName"
    Public Const FLD_MB_LISTID As String = "ListId"
    Public Const FLD_MB_ICON As String = "Icon"
    Public Const FLD_MB_RTNAME As String = "RtName"
    Public Const FLD_MB_MPID As String = "MpId"
    Public Const FLD_MB_DIRECTFILL As String = "DirectFill"
    Public Const FLD_MB_ENABLE As String = "Enable"
    ''' <summary>
    ''' The key column for the template row: GetOne filters on it, Save deletes by it, and
    ''' SetPropFromRs reads it back into rtId.
    ''' </summary>
    Public Const FLD_MB_RTID As String = "RtId"
    Public Const FLD_MB_RTTID As String = "RttId"
    Public Const FLD_MB_TITLE As String = "Title"
    Public Const FLD_MB_SHOWSTYLE As String = "ShowStyle"
    ''' <summary>
    ''' Stores comma-separated "&lt;T{tableId}.F{fieldId}&gt;" or "&lt;sysVar..." tokens. IndexDesc
    ''' at the next constant holds the matching "&lt;TableName.FieldName&gt;" tokens in the same
    ''' positions.
    ''' </summary>
    Public Const FLD_MB_INDEXSPEC As String = "IndexSpec"
    Public Const FLD_MB_INDEXDESC As String = "IndexDesc"
    Public Const FLD_MB_SORTNO As String = "SortNo"
    Public Const FLD_MB_R As String = "R"
    Public Const FLD_MB_W As String = "W"
    ''' <summary>
    ''' The column is read with fieldsInt and treated as true only when it equals 1. Save writes 1
    ''' or 0.
    ''' </summary>
    Public Const FLD_MB_ONLYSHOWCOMPLETEDFLDS As String = "OnlyShowCompletedFlds"
    Public Const FLD_MB_STYLE As String = "Style"
    Public Const FLD_MB_RTFID As String = "RtfId"
    Public Const FLD_MB_IFHAS_EXCELFUNC As String = "IfHasExcelFunc"
    Public Const FLD_MB_FLDNAME As String = "FldName"
    ''' <summary>
    ''' These FLD_ES_ values use different casing from their FLD_MB_ counterparts, for example
    ''' "rtId" here versus "RtId" in FLD_MB_RTID. They are separate constants and are not
    ''' interchangeable in code.
    ''' </summary>
    Public Const FLD_ES_USER_ID As String = "userId"
    Public Const FLD_ES_RTID As String = "rtId"
    Public Const FLD_ES_NUM As String = "num"
    Public Const FLD_ES_FULLNAME As String = "FullName"
    Public Const FLD_ES_DTNAME As String = "DtName"
    Public Const FLD_ES_STDNAME As String = "StdName"
    Public Const FLD_MB_QRYID As String = "QryId"
    Public Const FLD_MB_APPLYTO As String = "ApplyTo"
    Public Const FLD_MB_LISTITEMMAXHEIGHT As String = "ListItemMaxHeight"
    Public Const FLD_MB_SHOWTYPE As String = "ShowType"
    Public Const FLD_MB_STATE As String = "State"
    Public Const FLD_MB_LISTITEMID As String = "ListItemId"
    Public Const FLD_MB_FLDINDEX As String = "FldIndex"
    Public Const FLD_MB_MODE As String = "Mode"
    Public Const FLD_MB_TABID As String = "TabId"
    Public Const FLD_MB_FLDID As String = "FldId"
    Public Const FLD_MB_SYSVAR As String = "SysVar"
    Public Const FLD_MB_CONSTCONTENT As String = "ConstContent"
    Public Const FLD_MB_PREVIEWCONTENT As String = "PreviewContent"
    Public Const FLD_MB_CUSTOMCONTENT As String = "CustomContent"
    Public Const FLD_MB_CUSTOMCONTENTINNERSPEC As String = "CustomContentInnerSpec"
    Public Const FLD_MB_X As String = "X"
    Public Const FLD_MB_Y As String = "Y"
    Public Const FLD_MB_H As String = "H"
    Public Const FLD_MB_COLOR As String = "Color"
    Public Const FLD_MB_FONTSIZE As String = "FontSize"
    Public Const FLD_MB_ITEMTYPE As String = "ItemType"
    Public Const FLD_MB_SHOWTITLE As String = "ShowTitle"
    Public Const FLD_MB_IMG As String = "Img"
    Public Const FLD_MB_GRID_TITLE_BLOD As String = "GridTitleBold"
    Public Const FLD_MB_GRID_TITLE_COLOR As String = "GridTitleColor"
    Public Const FLD_MB_GRID_TITLE_BGCOLOR As String = "GridTitleBgColor"
    Public Const FLD_MB_GRID_CONTENT_COLOR As String = "GridContentColor"
    Public Const FLD_MB_GRID_CONTENT_BGCOLOR As String = "GridContentBgColor"
    Public Const FLD_MB_AUTOHEIGHT As String = "AutoHeight"
    Public Const FLD_MB_GRIDCOLSW As String = "GridColsW"
    Public Const FLD_MB_SCENARIOID As String = "ScenarioId"
    Public Const FLD_MB_SCENARIOTYPE As String = "ScenarioType"
    Public Const FLD_MB_LAYOUT As String = "Layout"
    ''' <summary>
    ''' The constant name and its value differ: FLD_MB_TASKNAME resolves to the column "TName".
    ''' </summary>
    Public Const FLD_MB_TASKNAME As String = "TName"
    Public Const FLD_MB_TID As String = "TId"
    Public Const FLD_MB_PAGEID As String = "PageId"
    Public Const FLD_MB_PAGETITLE As String = "PageTitle"
    Public Const FLD_MB_PAGEORDER As String = "PageOrder"
    Public Const FLD_MB_RANGEID As String = "RangeId"
    Public Const FLD_MB_RANGESHOWTITLE As String = "RangeShowTitle"
    Public Const FLD_MB_RANGETITLE As String = "RangeTitle"
    Public Const FLD_MB_RANGEORDER As String = "RangeOrder"
    Public Const FLD_MB_AUTOEXPEND As String = "AutoExpend"
    Public Const FLD_MB_TITLESTYLE As String = "TitleStyle"
    ''' <summary>
    ''' FLD_MB_ITEMID and FLD_MB_CHARTITEMID both resolve to "ItemId". Changing one does not change
    ''' the other.
    ''' </summary>
    Public Const FLD_MB_ITEMID As String = "ItemId"
    Public Const FLD_MB_EXPAND As String = "Expand"
    Public Const FLD_MB_FLDORDER As String = "FldOrder"
    Public Const FLD_MB_ATTRS As String = "Attrs"
    Public Const FLD_MB_CHARTID As String = "ChartId"
    Public Const FLD_MB_TYPE As String = "Type"
    Public Const FLD_MB_EXCHANGE As String = "Exchange"
    Public Const FLD_MB_IND As String = "Ind"
    ''' <summary>
    ''' This shares the value "ItemId" with FLD_MB_ITEMID. Keep both if a table uses the column
    ''' under either name.
    ''' </summary>
    Public Const FLD_MB_CHARTITEMID As String = "ItemId"
End Module
