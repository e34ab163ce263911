' Constant tables and small enums that the site's pages and 021's BaseBook/Rules/EsPopList read and
' that stand nowhere else, written from what their callers use them for.

Namespace ESBase
    ''' <summary>Separators, XML names of the list/filter documents and resource keys of the pop-up lists.</summary>
    Public Class ESConst
        ''' <summary>Joins the items of a list of ids, names or fields (f_appItemToList, Split).</summary>
        Public Const cstMESepa As String = ","
        ''' <summary>Joins the values of a range's cells (Rules.cstSplitInV).</summary>
        Public Const cstSplitInV As String = "#####"
        Public Const g_EO_Xml_LIST As String = "list"
        Public Const g_EO_Xml_E_fld As String = "fld"
        ''' <summary>Start of the XPath to a field element by its name; the caller closes it with the name and "']".</summary>
        Public Const g_EO_XmlEle_fld As String = "fld[@name='"
        Public Const g_EO_XmlAtt_Id As String = "id"
        Public Const g_EO_XmlAtt_Name As String = "name"
        Public Const g_EO_XmlAtt_Len As String = "len"
        Public Const g_EO_XmlAtt_dataType As String = "dataType"
        Public Const g_EO_XmlEle_list_plural As String = "plural"
        Public Const g_EO_XmlAtt_list_plural_Type As String = "type"
        Public Const g_EO_XmlAtt_list_plural_ItemCount As String = "itemCount"
        Public Const g_EO_XmlAtt_list_plural_Status As String = "status"
        Public Const g_EO_XmlAtt_list_plural_ListType As String = "listType"
        Public Const g_EO_XmlEle_list_Val_fId As String = "val"
        Public Const g_EO_XmlAtt_list_Val_pItem As String = "pItem"
        Public Const g_EO_XmlAtt_list_Val_Pos As String = "pos"
        Public Const g_EO_XmlAtt_list_Val_ArrayType As String = "arrayType"
        Public Const g_EO_XmlAtt_list_Val_filter As String = "filter"
        Public Const g_EO_Xml_ELName_fList_Filter_FilterOnLine As String = "filterOnLine"
        Public Const g_EO_Xml_ELName_Type As String = "type"
        Public Const g_EO_Xml_ELName_list_fid As String = "fid"
        ''' <summary>The standard type whose list is built on the fly, and the one it is built as.</summary>
        Public Const g_CJ_StdType As Integer = CESEnum_StdType.stdDynamic
        Public Const g_CJ_EnumOrg As Integer = CESEnum_StdType.stdTree
        ''' <summary>A list grouped as a tree (CESEnum_ListGrpType.GrpSelf).</summary>
        Public Const g_G_TreeGrp As Integer = CESEnum_ListGrpType.GrpSelf
        ' Resource keys of the pop-up list's column titles: each key is its own name.
        Public Const g_CE_stdList_Title_ItmName As String = "g_CE_stdList_Title_ItmName"
        Public Const g_CE_stdList_Title_FieldType As String = "g_CE_stdList_Title_FieldType"
        Public Const g_CE_stdList_Title_Left As String = "g_CE_stdList_Title_Left"
        Public Const g_CE_stdList_FldType_分组组合名称 As String = "g_CE_stdList_FldType_分组组合名称"
        Public Const g_Ce_stdList_FldType_分组名称 As String = "g_Ce_stdList_FldType_分组名称"
        Public Const g_CE_stdList_FldType_根节点 As String = "g_CE_stdList_FldType_根节点"
    End Class
End Namespace

Namespace ESWeb10.ESWeb10
    ''' <summary>Keys of a cell's property table (ExcelView).</summary>
    Public Class ProNames
        Public Const kvalue As String = "value"
        Public Const kcolspan As String = "colspan"
        Public Const krowspan As String = "rowspan"
        Public Const kinputType As String = "inputType"
        Public Const kdataInputFieldID As String = "dataInputFieldID"
        Public Const kcellId As String = "cellId"
        Public Const krowId As String = "rowId"
        Public Const krowid2 As String = "rowid2"
        Public Const kFileName As String = "FileName"
        Public Const kPicFileName As String = "PicFileName"
        Public Const kPicFileNo As String = "PicFileNo"
        Public Const kattachFileName As String = "attachFileName"
        Public Const kbtnName As String = "btnName"
        Public Const kcodeType As String = "codeType"
        Public Const kdivStyleName As String = "divStyleName"
        Public Const kdownLink As String = "downLink"
        Public Const kfilesExtName As String = "filesExtName"
        Public Const kformLinkKind As String = "formLinkKind"
        Public Const kguid As String = "guid"
        Public Const kjobresultsImageNo As String = "jobresultsImageNo"
        Public Const klocalPicPath As String = "localPicPath"
        Public Const ksCAattachFileName As String = "sCAattachFileName"
        Public Const ksPicFullPath As String = "sPicFullPath"
        Public Const ksTmpValue As String = "sTmpValue"
        Public Const kupLoadFile As String = "upLoadFile"
    End Class

    ''' <summary>Error numbers that errWindow.errDebug shows.</summary>
    Public Enum DebugID
        UserDefine = 0
        AppServerIIS_SessionOut = 1
        AppServerIIS_ArgueError = 2
        GetFldLinkErr = 3
    End Enum

    ''' <summary>A cell's "bt": how Main1 draws it. BaseBook sets 20 for a URL, 22 for a filled barcode; a template's bt is the field's base type.</summary>
    Public Enum CellBt
        xlNormal = 0
        xlPic = CESEnum_BaseType.esBaseTypePic
        xlHref = CESEnum_BaseType.esBaseTypeLink
        xlHrefForUrl = 20
        xlBarcode = 22
        xlChart = 24
        xlDrill = 25
    End Enum

    ''' <summary>Why a cell posts back (bits of mhAutoPostbackCells); 1 is the default that adds nothing.</summary>
    Public Enum boundType
        byFm = 2
        byRule = 4
        byChartTitle = 8
    End Enum

    ''' <summary>Column types of a grid column (BaseBook.5).</summary>
    Public Enum CESEnum_colType
        clnumFloat = 1
        clnumDateTime = 3
        clnumCheckBox = 5
        clnumRadio = 6
    End Enum

    Public Enum CESEnum_UserVerifyLevel
        None = 0
        High = 2
    End Enum

    ''' <summary>Who fills a signature field: the system or the user.</summary>
    Public Enum SignFldType
        System = 0
        FillIn = 1
    End Enum

    ''' <summary>Excel's border weights, as the cell formats store them.</summary>
    Public Enum xlWeight
        xlThin = 2
        xlMedium = -4138
        xlThick = 4
    End Enum

    ''' <summary>A session on the local store (CESTypeConnState.isLocal).</summary>
    Public Enum CESEnum_IsLocal
        ES_server = 0
        ES_local = 1
    End Enum

    ''' <summary>A work item's isFirst: 1 is the first step of its process, which no one has returned from.</summary>
    Public Enum CESEnum_IsFirst
        notFirst = 0
        first = 1
    End Enum

    Public Enum CESEnum_BookIsFirst
        NotBegin = 1
    End Enum

    ''' <summary>Field kinds the forms test SpecialBaseType for; no special base type of this version holds them.</summary>
    Public Enum CESEnum_FldType
        ESUser_MultSelect_FT = -2
    End Enum

    Public Enum CESEnum_NormalFieldType
        TreeNodeSel = -3
    End Enum

    ''' <summary>What a rule parameter's paramsymbol reads: a constant or a field.</summary>
    Public Enum CESEnum_ValueType
        constant = 0
        field = 1
    End Enum

    ''' <summary>What a data condition compares with: a value or a field.</summary>
    Public Enum CESEnum_CompType
        Value = 0
        Field = 1
    End Enum

    ''' <summary>Where a rule applies (CESType_FilterRule.SuperRuleType: 0 any, 1 flow rules, 2 system rules).</summary>
    Public Enum CESEnum_RuleApp
        mainBook = 0
    End Enum

    ''' <summary>How a link opens a case: new, edit, show.</summary>
    Public Enum Enum_WizOpenCase
        esWizCaseNew = 0
        esWizCaseEdit = 1
        esWizCaseShow = 2
    End Enum

    Public Enum esCellFmt
        esCell_Null = 0
    End Enum

    Public Enum esElementType
        esEtSheet = 0
    End Enum

    Public Module ESWebConst
        ''' <summary>Prefix of a local table's name; the table's id follows (as cescfgStdCln's "tab" &amp; tabId).</summary>
        Public Const cstTab As String = "tab"
        Public Const c_cTabFldsList As String = ""
        ''' <summary>Resource key of the empty entry of a pop-up list, and the operator a tree group filters with.</summary>
        Public Const g_FB_NULL As String = "g_FB_NULL"
        Public Const g_ef_List_TreeGrp_Like As String = "like"
        Public Const LOCAL_VAL_SCP_TABLE_NM As String = "tab"
        Public Const LOCAL_VAL_SCP_FLD_NM As String = "kk"
        ''' <summary>Insert flags of BaseBook.delRC: rows or columns.</summary>
        Public Const cRAREA As String = "r"
        Public Const cCAREA As String = "c"
        Public Enum enumubDirect
            Up = 0
            Down = 1
            Left = 2
            Right = 3
        End Enum
        Public ReadOnly cubDirect() As String = {"up", "down", "left", "right"}
    End Module
End Namespace

Namespace ESCore
    ''' <summary>A role's department scope (DeptScope): none, the user's own department, the departments named.</summary>
    Public Enum DeptScopeType
        [Nothing] = 0
        PrimaryDept = 1
        Specified = 2
    End Enum
End Namespace
