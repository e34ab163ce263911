' Constant tables and small enums that the site's pages and 021's BaseBook/Rules/EsPopList read and
' that stand nowhere else, written from what their callers use them for.

Namespace ESBase
    ''' <summary>XML names of the list/filter documents and resource keys of the pop-up lists.</summary>
    Public Class ESConst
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
        Public Const kdataInputFieldID As String = "dataInputFieldID"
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

    Public Enum CESEnum_UserVerifyLevel
        None = 0
        High = 2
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
        ''' <summary>Resource key of the empty entry of a pop-up list, and the operator a tree group filters with.</summary>
        Public Const g_FB_NULL As String = "g_FB_NULL"
        Public Const g_ef_List_TreeGrp_Like As String = "like"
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
