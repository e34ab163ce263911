''' <summary>
''' Names the template, table, field-standard and dictionary dialogs use (frmDgn_Tmp*, frmDgn_Tables, frmDgn_FldStds,
''' frmAdm_*).
''' </summary>
Friend Module DialogsTmpConst
    ''' <summary>Joins a field's standards' ids and names (frmDgn_FldStds), as the core's ESRtField.StdName joins them.</summary>
    Friend Const KEY_JOIN As String = ","
    ''' <summary>The template's local copy of its fields (frmDgn_Tables.FldsToLocalDB writes each field's cells there):
    ''' LocalDB's ES_v_Rtfs, keyed by RtId and RtfId, as ModMain_CBase's range check reads it.</summary>
    Friend Const TABLE_CESRTF As String = "ES_v_Rtfs"
    Friend Const pkCol As String = "RtfId"
    ''' <summary>The attributes of a field's data-filter items and single data items in a template's XML, which save-as
    ''' renames tables in (frmDgn_TmpSaveAs): the table.field, the value, the table; the table ends at the dot.</summary>
    Friend Const ES_DF_PropDTDF As String = "DTDF"
    Friend Const ES_DF_PropDVValue As String = "DVValue"
    Friend Const ES_DF_DFDTTable As String = "DTTable"
    Friend Const CESC_DT_SPLITER As String = "."
    ''' <summary>A print right's department id that the right may only render (frmDgn_TmpProp's rights grid): an id into the
    ''' string table, its own name.</summary>
    Friend Const STR_RenderOnly As String = "STR_RenderOnly"

    ''' <summary>
    ''' A drop-down's items from a comma list (frmDgn_FldStds' list-field column): an item that begins with an id is
    ''' "id" + separator + text, its value the id; any other item is a text with value 0. Rows as MyGrid.SetDropDown
    ''' takes them: (0, i) the value, (1, i) the text.
    ''' </summary>
    Friend Function SplitStrForCbo(list As String) As Object(,)
        Dim items() As String = Split(list, ",")
        Dim arr(1, UBound(items)) As Object
        Dim sep As String = ResourceControl.LoadResString(1022)
        For i As Integer = 0 To UBound(items)
            Dim id As Integer = CInt(Val(items(i)))
            arr(0, i) = id
            arr(1, i) = If(id = 0, items(i), Mid(items(i), Len(CStr(id)) + Len(sep) + 1))
        Next
        Return arr
    End Function
End Module

''' <summary>The columns of the template's local field table (frmDgn_Tables.FldsToLocalDB): a field's rows and columns,
''' its cell range and name, and the template.</summary>
Friend NotInheritable Class CLDBConst
    Friend Const Fld_RCF As String = "Rf"
    Friend Const Fld_RCT As String = "Rt"
    Friend Const Fld_RCCF As String = "Cf"
    Friend Const Fld_RCCT As String = "Ct"
    Friend Const Fld_DataRng As String = "DataRng"
    Friend Const Fld_Rtid As String = "RtId"
End Class

Friend NotInheritable Class cESMb
    Friend Const CESMbFld_FldName As String = "FldName"
End Class

''' <summary>The table designer's toolbar buttons that the fields' multi-select enables (frmDgn_Tables), by their names;
''' the checked fields are cut out by the delete button (DeleteItem deletes the checked ones in multi-select).</summary>
Friend NotInheritable Class CESEnum_TbrID
    Friend Const tbr_rfUp As String = "up"
    Friend Const tbr_rfDown As String = "down"
    Friend Const tbr_rfDelete As String = "delete"
    Friend Const tbr_rfCut As String = "delete"
End Class

''' <summary>A cross table's field that is neither a row head nor a column head (the core's HeadMark 0).</summary>
Friend Enum ESEnum_HeadMark
    NoHead = 0
End Enum

''' <summary>The kind of a reading condition of a template right (frmDgn_TmpAuth: "field id,kind|…", as cACMgr reads
''' them): kinds 0 to 3 compare a field with the user, 4 is an expression.</summary>
Friend Enum CESEnum_ExpDataType
    ES_TypeExp = 4
End Enum

''' <summary>The expression condition of a right's reading fields (frmDgn_TmpSaveAs keeps it as it is).</summary>
Friend Enum EnumADVAccess
    ADV_READ_CANSELECT = CESEnum_ExpDataType.ES_TypeExp
End Enum

''' <summary>The rules the template dialogs read (CESType_FilterRule.SuperRuleType): 0, every rule of the template.</summary>
Friend Enum CustRuleType
    RULE_ALL_CUST = 0
End Enum

''' <summary>The program that hosts the library (AppInstance.Host): the desktop client, which nothing changes.</summary>
Friend Enum CESEnum_AutomationHost
    eHostDesktopClient = 0
End Enum

Namespace Global.ESMbCore12
    ''' <summary>The base of the card reader's string ids (frmDgn_FldStds' information-collection page); its texts are
    ''' not in the string table.</summary>
    Friend Module CardReaderRes
        Friend Const G_RES_RC_START As Integer = 0
    End Module
End Namespace

Partial Class frmDgn_Tables
    ''' <summary>The field grid's columns whose pop-up clears a value (grdFld_popClear).</summary>
    Private Const COL_INDEX_PopClearType_Std As Integer = CESEnum_Fld.StdName
    Private Const COL_INDEX_PopClearType_LinkFld As Integer = CESEnum_Fld.Link
    Private Const COL_INDEX_PopClearType_DataFormat As Integer = CESEnum_Fld.DataFormat
    Private Const COL_INDEX_LinkFld As Integer = CESEnum_Fld.Link
    ''' <summary>The base type column of a field whose data domain is not known.</summary>
    Private Const cCEunknowType As Integer = 0
    ''' <summary>The group grid's placeholder row: no field.</summary>
    Private Const GRDGRP_NOTDEFINE As String = ResID_NoOrdFld
    ''' <summary>The number of the simple style (1) in the ids of the tables' style texts: the prefix and the style's
    ''' number (simple 1 … cross 4), as the tables' grid reads them.</summary>
    Private Const STR_TabStyle_Normal As Integer = 1
    ''' <summary>The node kinds' toolbar keys (m_arrToolbar, CheckTbr*) that this designer's toolbar has under its own
    ''' button names: creating and dropping the table, saving, moving and deleting.</summary>
    Private Const TB_CREATERSTER As String = "create", TB_RECREATERSTER As String = "unCreate", TB_DELSTRUCTURE As String = "unCreate"
    Private Const TB_SAVE_STRC As String = "save", CMD_UP As String = "up", CMD_DOWN As String = "down"
    Private Const TB_DELTABLE As String = "delete", TB_DELFIELD As String = "delete", CMD_DELFLD As String = "delete"
    Private Const CMD_DELALLFLDS As String = "delete", TB_DELALLFIELDS As String = "delete"

    ''' <summary>The toolbar keys that the specs enable and this designer has no button for (adding tables and fields,
    ''' the grouping and ordering commands) get hidden items, so that AdjustToolBar finds each key it names; so does the
    ''' Edit key, whose state a table's selection reads (tv_AfterSelect: disabled, the table is read-only).</summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        For Each key As String In {CMD_ADD_TBL, TB_LOADTABLE, TB_ADDFIELD, CMD_ADDFRMFLD, CMD_RECALL, CMD_DEFINE, CMD_SELECTFLD, CMD_ADDFLD, CMD_DELGSTARTFLD, Lan.Lookup("Edit")}
            tb.Items.Add(New ToolStripButton With {.Name = key, .Visible = False})
        Next
        MyBase.OnLoad(e)
    End Sub
    ''' <summary>Where an error was raised, as EchoError shows it.</summary>
    Private Const ES_FILE As String = "frmDgn_Tables.vb: "
    Private Const ES_FORM As String = "frmDgn_Tables"
    Private Const ES_METHOD As String = ".UnCreateTable"
End Class

Partial Class frmDgn_FldStds
    ''' <summary>The ids of the standard kinds' names (GetStdType): this base and the kind's number; the texts are not in
    ''' the string table.</summary>
    Private Const gc_iStartStdScene As Integer = 0
    ''' <summary>True while the field's auto-id standard has given no number yet (no counter row): only then is the page
    ''' that initialises its numbering (P3) offered.</summary>
    Private Function AutoIdNotUsed() As Boolean
        If Val(m_sStdIds) = 0 Then Return False
        m_oStdAutoIdRepo.Connect(g_newConnState, "", "")
        Return Not m_oStdAutoIdRepo.CheckBeenUsed(CInt(Val(m_sStdIds)))
    End Function
End Class
