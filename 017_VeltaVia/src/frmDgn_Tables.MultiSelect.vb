' Supports multi-select editing of the field grid in a table design dialog, along with saving
' field positions to a local temporary table, refreshing specs and reading a data format's name. A
' change to a checked row's cell is copied to every other checked row by MultiCellChanged, which
' reuses the single-row handlers. MultiUpDown moves checked rows. MultiMenuStatus then recomputes
' which toolbar buttons are enabled. KeepMultiSelect keeps the checked flags across a grid reload:
' a save call must come before a restore call, and the row count must not change in between.
' Option Compare Text makes string comparisons here case-insensitive.
Option Compare Text
Imports CLDBCommon
Imports ESCore
Imports ESBaseControl
Imports Ocx11
Imports ESPM
Imports Spire.Xls
Imports ESRTBase
Imports ESTmp
Imports ESLib
Imports ESLib.CommonDbDesportDir
Imports ESLib.CommonDataFormatDir
Imports ESLib.CommonFieldDir
Imports ESLib.CommonTextDir
Imports ESBase.Impl.Fld
Imports FIAT_Aot_Lib

Partial Friend Class frmDgn_Tables
    Inherits BaseDialogForm

#Region "枚举定义"
    ''' <summary>
    ''' grdFld column indices start at 1 because column 0 is the check column; MultiCellChanged
    ''' treats c = 0 as a click on a checkbox.
    ''' </summary>
    Private Enum CESEnum_Fld
        Pk = 1
        FldName
        Rng
        DataType
        InnerType
        NotNull
        NoEdit
        Hidden
        IsFindFld
        StdName
        NoClear
        IsMerge
        MergeDependFld
        Special
        IsVirtual
        Link
        FldId
        BaseType
        OldName
        StdId
        AliasName
        Prompt
        InputFinger
        DataFormat
    End Enum


    ''' <summary>
    ''' Compared with tabs.SelectedIndex, so the order matters: Flds is page index 1.
    ''' </summary>
    Private Enum CESEnum_TabName
        Table   '表
        Flds    '字段 
        All     '单元格
        Grp
        Ord
    End Enum


    Private Enum CESEnum_Table
        TableName = 1
        SheetName
        Created
        Style
        ExtDown
        ExtRight
        Hidden
        AliasName
        Required
        TableId
        OldTabName '20090401 keep old name
    End Enum


    Private Enum CESEnum_tvType
        Tables
        Table
        Flds
        Fld
        Grp
        Ord
    End Enum
#End Region

    Private Structure FieldDependRelation
        Dim RtfId As Integer
        Dim DependField As Integer
    End Structure
    Private Structure StateSet
        Dim NodType As CESEnum_tvType
        Dim NodKey As String
        Dim ItemKey As String
        Dim ItemText As String
    End Structure


#Region "保存临时库"
    ''' <summary>
    ''' Writes each field's row range (Rf..Rt), column range (Cf..Ct), DataRng and name to
    ''' TABLE_CESRTF, in the row matched by m_sRtId and the field id. The temporary table is
    ''' refreshed for m_sRtId first.
    ''' </summary>
    Private Function FldsToLocalDB() As Boolean
        Dim orstmptmp As CLDBCommon.cESParams
        Dim ors2 As CLDBCommon.cESParams
        g_oEMnew.refreshTmpTable(m_sRtId, 0)

        Dim ItemID As Integer


        Dim oDBAccessor As CLDBCommon.IDBAccessor
        oDBAccessor = DBHelper.CreateDba2Local(g_newConnState.db, "")


        Dim iCol As Integer
        Dim iRow As Integer
        Dim iRowMax As Integer
        Dim iColMax As Integer

        Dim Fld As ESRtField
        Dim tb As ESRtTable

        ' Both parameter sets are reused for every field and cleared per iteration, so columns
        ' from the previous field do not carry over.
        orstmptmp = New CLDBCommon.cESParams
        ors2 = New CLDBCommon.cESParams
        ' One transaction covers the updates of every table's fields; they are committed together
        ' after both loops.
        oDBAccessor.BeginTrans()

        iRowMax = m_oTabs.Count
        For iRow = 1 To iRowMax
            ' The loops count from 1 while the collections are zero-based, hence the -1.
            tb = m_oTabs.Item(iRow - 1)
            iColMax = tb.Fields.Count
            For iCol = 1 To iColMax
                Fld = tb.Fields.Item(iCol - 1)

                orstmptmp.Clear()
                DBHelper.SetCol(orstmptmp, CLDBConst.Fld_RCF, Fld.Rf, ESDataTypes.esInteger, False, Nothing, False, -1)
                DBHelper.SetCol(orstmptmp, CLDBConst.Fld_RCT, Fld.Rt, ESDataTypes.esInteger, False, Nothing, False, -1)
                DBHelper.SetCol(orstmptmp, CLDBConst.Fld_RCCF, Fld.Cf, ESDataTypes.esInteger, False, Nothing, False, -1)
                DBHelper.SetCol(orstmptmp, CLDBConst.Fld_RCCT, Fld.Ct, ESDataTypes.esInteger, False, Nothing, False, -1)
                DBHelper.SetCol(orstmptmp, CLDBConst.Fld_DataRng, Fld.DataRng, ESDataTypes.esString, False, Nothing, False, -1)
                DBHelper.SetCol(orstmptmp, cESMb.CESMbFld_FldName, Fld.Name, ESDataTypes.esString, False, Nothing, False, -1)
                ItemID = Fld.Id

                ors2.Clear()
                ' These two parameters form the match condition: report id plus the field's
                ' primary key column.
                DBHelper.SetCol(ors2, CLDBConst.Fld_Rtid, m_sRtId, ESDataTypes.esString, False, Nothing, False, -1)
                DBHelper.SetCol(ors2, pkCol, ItemID, ESDataTypes.esInteger, False, Nothing, False, -1)

                oDBAccessor.UpdateTable(TABLE_CESRTF, orstmptmp, ors2, Nothing, Nothing, Nothing)
            Next
        Next
        oDBAccessor.CommitTrans()

    End Function
#End Region



    ''' <summary>
    ''' Binds each search box to the grid it searches.
    ''' </summary>
    Private Sub InitForm_SearchBox()
        '初始化查找框
        SearchBoxFlds.Grid = grdFld
        SearchBoxTables.Grid = grdTable

    End Sub


#Region "grd_CellContentDblClk"


    ''' <summary>
    ''' 获取名称
    ''' </summary>
    ''' <param name="xml">xml</param>
    ''' <remarks></remarks>
    Private Function GetDataFormatName(ByVal xml As String) As String
        ' An empty XML string yields an empty name without attempting to parse.
        If xml = "" Then
            Return ""
        End If
        Dim fontClass As modFldFormat.CESEnum_FontClass

        Dim oDOM As System.Xml.XmlDocument
        Dim oNode As System.Xml.XmlElement

        oDOM = New System.Xml.XmlDocument()
        oDOM.LoadXml(xml)
        ' The format XML must have a TableElement root with a Param child whose FontClass
        ' attribute is numeric; that number is mapped to a display name.
        oNode = CType(oDOM.SelectSingleNode("TableElement/Param"), System.Xml.XmlElement)
        fontClass = CInt(oNode.GetAttribute("FontClass"))
        Return GetFontClassName(fontClass)
    End Function

#End Region
#Region "<<刷新相关程序>>"


    ''' <summary>
    ''' 刷新Spec
    ''' </summary>
    ''' <param name="t"></param>
    ''' <remarks></remarks>
    Private Sub RefreshSpec(ByVal t As ESRtTable)

        ' A fresh cESM connection is made for each call; on failure, its error number and text are
        ' raised as a VB error for the caller to handle.
        Dim oESM As cESM

        oESM = New cESM()
        oESM.Connect(g_newConnState, "", "")

        If oESM.RefreshSpecAfterCreateAndUnCreate(t) = False Then
            Err.Raise(oESM.ErrNumber, Description:=oESM.ErrDescription)
        End If

        Exit Sub

    End Sub

    Private Sub RefreshIndexSpec()

        Dim m_cTmpRepo As cTmpRepo
        m_cTmpRepo = New cTmpRepo
        m_cTmpRepo.Connect(g_newConnState, "", "")
        Dim m_cExpressionWrapper As New cExpressionWrapper()
        ' Both strings start empty and are passed to GetSysVar, then handed to RefreshIndexSpec in
        ' value-then-name order.
        Dim sysCodeName As String = ""
        Dim sysCodeValue As String = ""
        m_cExpressionWrapper.GetSysVar(sysCodeName, sysCodeValue)
        m_cTmpRepo.RefreshIndexSpec(m_sRtId, sysCodeValue, sysCodeName)
    End Sub
#End Region

    ''' <summary>
    ''' Turning multi-select on checks the current row so the selection starts non-empty. Turning it
    ''' off re-evaluates the move and delete buttons with the single-row logic.
    ''' </summary>
    Private Sub chkMultiSelect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMultiSelect.CheckedChanged
        grdFld.ChkMultiSelect = chkMultiSelect.Checked
        If grdFld.ChkMultiSelect = True Then
            grdFld.Checked(grdFld.CurrentRowIndex) = True
        Else
            CheckTbrUpDown()
            CheckTbrDelete()
        End If
    End Sub
#Region "快捷键"


    ''' <summary>
    ''' r is the target row and s the source row; fields are looked up by the text in the OldName
    ''' column. MultiCellChanged passes (checked row, edited row), so the edited row's format is
    ''' copied to each checked row. For the edited row itself the formats are equal and nothing is
    ''' saved.
    ''' </summary>
    Private Sub CopyDataFormat(ByVal r As Integer, ByVal s As Integer)
        Dim tF As ESRtField
        Dim sF As ESRtField

        Dim tFNewName As String
        Dim sFNewName As String
        tFNewName = grdFld.Text(s, CESEnum_Fld.OldName)
        sFNewName = grdFld.Text(r, CESEnum_Fld.OldName)

        tF = m_oTab.Fields.Item(tFNewName) '源
        sF = m_oTab.Fields.Item(sFNewName) '目标

        ' Saves only when the format actually differs, which avoids a repository write per
        ' unchanged row.
        If sF.DataFormat <> tF.DataFormat Then
            sF.DataFormat = tF.DataFormat
            If Not m_oFldRepo.SaveDataFormat(sF) Then
                Err.Raise(m_oFldRepo.ErrNumber, Description:=m_oFldRepo.ErrDescription)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs only in multi-select mode, and only when the edited row is itself checked; the edited
    ''' value is then pushed to every checked row.
    ''' </summary>
    Private Sub MultiCellChanged(ByVal r As Integer, ByVal c As Integer)
        If grdFld.ChkMultiSelect = False Then Exit Sub
        If c = 0 Then
            MultiMenuStatus()
        ElseIf c = CESEnum_Fld.DataType _
        Or c = CESEnum_Fld.DataFormat _
        Or c = CESEnum_Fld.NotNull _
        Or c = CESEnum_Fld.NoEdit _
        Or c = CESEnum_Fld.Pk _
        Or c = CESEnum_Fld.Hidden _
        Or c = CESEnum_Fld.IsFindFld _
        Or c = CESEnum_Fld.NoClear _
        Or c = CESEnum_Fld.IsMerge _
        Or c = CESEnum_Fld.Special Then '特殊处理
            If grdFld.Checked(r) = True Then
                Dim cellValue As Object = grdFld.Rows(r).Cells(c).Value
                For ir2 As Integer = 0 To grdFld.RowCount - 1
                    If grdFld.Checked(ir2) = True Then
                        If c = CESEnum_Fld.DataFormat Then
                            CopyDataFormat(ir2, r)
                        End If
                        ' Read-only cells in other rows keep their own value, but the follow-up
                        ' handlers below still run for that row.
                        If grdFld.Rows(ir2).Cells(c).Value <> cellValue Then
                            If grdFld.CellReadonly(ir2, c) = False Then
                                grdFld.Rows(ir2).Cells(c).Value = cellValue
                            End If
                        End If
                        If c = CESEnum_Fld.DataType Then
                            ' Re-runs the data type change handler per row so the extra data tied
                            ' to the type is refreshed.
                            grdFld_SelectedIndexChanged(ir2, c, cellValue, CStr(cellValue)) '刷新附加数据
                        End If
                        If CESEnum_Fld.Pk = c OrElse CESEnum_Fld.IsMerge = c Then
                            ' Pk and IsMerge changes replay the cell click handler for each
                            ' checked row, so its side effects happen per row, not just on the
                            ' edited one.
                            grdFld_CellContentClick(grdFld, New DataGridViewCellEventArgs(c, ir2))
                        End If
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' A checked row moves only when its neighbour in the direction of travel is unchecked. Row 0
    ''' never moves up and the last row never moves down, because the loops start at 1 and at
    ''' RowCount-2. The upward pass scans top-down and the downward pass bottom-up, so rows nearer
    ''' the destination are handled first.
    ''' </summary>
    Private Sub MultiUpDown(ByVal isUp As Boolean)
        If grdFld.ChkMultiSelect = False Then Exit Sub
        If isUp = True Then
            For ir2 As Integer = 1 To grdFld.RowCount - 1
                If grdFld.Checked(ir2) = True Then
                    If grdFld.Checked(ir2 - 1) = False Then
                        grdFld.UpRow(ir2)
                    End If
                End If
            Next
        Else
            For ir2 As Integer = grdFld.RowCount - 2 To 0 Step -1
                If grdFld.Checked(ir2) = True Then
                    If grdFld.Checked(ir2 + 1) = False Then
                        grdFld.DownRow(ir2)
                    End If
                End If
            Next
        End If
        MultiMenuStatus()
    End Sub


    ''' <summary>
    ''' Applies only on the fields tab in multi-select mode. Delete is always disabled here. Up is
    ''' enabled when an unchecked row lies above the lowest checked row, and down when an unchecked
    ''' row lies below the topmost checked row.
    ''' </summary>
    Private Sub MultiMenuStatus()

        If tabs.SelectedIndex <> CESEnum_TabName.Flds Then Exit Sub


        If grdFld.ChkMultiSelect = False Then Exit Sub

        tb.Items(CESEnum_TbrID.tbr_rfDown).Enabled = False '向下
        tb.Items(CESEnum_TbrID.tbr_rfUp).Enabled = False '向上
        tb.Items(CESEnum_TbrID.tbr_rfDelete).Enabled = False '删除
        If grdFld.CheckedRowsCount > 0 Then
            tb.Items(CESEnum_TbrID.tbr_rfCut).Enabled = True
            Dim iFirstChkedIndexFromUp As Integer '最上行
            Dim lastUpIdxExist As Boolean
            Dim firstDwIdxExist As Boolean
            iFirstChkedIndexFromUp = -1
            lastUpIdxExist = False
            firstDwIdxExist = False

            For ir2 As Integer = 0 To grdFld.RowCount - 1
                ' The "already found" test comes before recording the first checked row, so that
                ' row itself is never counted as the unchecked row below.
                If iFirstChkedIndexFromUp <> -1 Then
                    If grdFld.Checked(ir2) = False Then
                        firstDwIdxExist = True
                        Exit For
                    End If
                End If

                If grdFld.Checked(ir2) = True Then
                    If iFirstChkedIndexFromUp = -1 Then
                        iFirstChkedIndexFromUp = ir2
                    End If
                End If
            Next
            ' Reused for the bottom-up scan, where it now holds the lowest checked row. Example
            ' with five rows and rows 1 and 2 checked: the top-down scan finds 1, then hits
            ' unchecked row 3, so down is enabled. The bottom-up scan finds 2, then hits unchecked
            ' row 0, so up is enabled. With rows 0 and 1 checked, the bottom-up scan ends without
            ' finding an unchecked row, so up stays disabled.
            iFirstChkedIndexFromUp = -1
            For ir2 As Integer = grdFld.RowCount - 1 To 0 Step -1
                If iFirstChkedIndexFromUp <> -1 Then
                    If grdFld.Checked(ir2) = False Then
                        lastUpIdxExist = True
                        Exit For
                    End If
                End If
                If grdFld.Checked(ir2) = True Then
                    If iFirstChkedIndexFromUp = -1 Then
                        iFirstChkedIndexFromUp = ir2
                    End If
                End If
            Next

            tb.Items(CESEnum_TbrID.tbr_rfUp).Enabled = lastUpIdxExist  '向上
            tb.Items(CESEnum_TbrID.tbr_rfDown).Enabled = firstDwIdxExist '向下
        Else
            tb.Items(CESEnum_TbrID.tbr_rfCut).Enabled = False
            tb.Items(CESEnum_TbrID.tbr_rfUp).Enabled = False '向上
            tb.Items(CESEnum_TbrID.tbr_rfDown).Enabled = False '向下
        End If
    End Sub
#End Region


    ''' <summary>
    ''' The Static list lives for the form instance across calls. Call with isLoad False to capture
    ''' each row's checked flag, and with True to restore them. The restore is skipped when the row
    ''' count differs, so flags are never applied to a different set of rows. Nothing happens in
    ''' either phase while multi-select is off.
    ''' </summary>
    Public Sub KeepMultiSelect(Optional ByVal isLoad As Boolean = False)
        Static msStatus As List(Of Boolean) = New List(Of Boolean)

        If grdFld.ChkMultiSelect Then
            Dim ir2, ir4 As Integer
            If isLoad = False Then
                msStatus.Clear()
                For ir2 = 0 To grdFld.RowCount - 1
                    msStatus.Add(grdFld.Checked(ir2))
                Next
            Else
                If msStatus.Count <> grdFld.RowCount Then Exit Sub
                For ir4 = 0 To grdFld.RowCount - 1
                    grdFld.Checked(ir4) = msStatus.Item(ir4)
                Next
            End If
        End If
    End Sub
End Class
