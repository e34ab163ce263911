' Shows the paged operation log of one document, revision or folder in a modal dialog, with
' context-menu actions on the log rows. ShowAndReturn stores the object id, log object type and
' tree types in fields and opens the dialog. Load then sets up paging and the label and calls
' GetLogs, which the grid's page/sort event also calls. GetLogs fetches one page through
' DmLogs.GetAll, TransRs turns it into a DataTable with readable operation names and formatted
' times, and ShowData displays it. Row selection decides which menu items appear, and their
' handlers read ids from grid columns numbered by grdCol.
Option Compare Text
Imports ESCore
Imports ESDm
Imports System.Runtime.InteropServices.Marshal
Imports ESBo
Imports ESMbCore

Public Class frmDm_showDmLogs
    ''' <summary>
    ''' Object whose log is shown; set by ShowAndReturn before ShowDialog, so Load and every GetLogs
    ''' call read the value passed there.
    ''' </summary>
    Private m_iObjectId As Integer
    Private m_iObjectType As CESENUM_DMLOG_OBJTYPE
    ''' <summary>
    ''' Tree types from the caller; only the row-selection handler uses them, to decide which menu
    ''' items are offered.
    ''' </summary>
    Private m_iDMType As DMTvType
    Private m_iFolderType As DMTvType

#Region " Windows 窗体设计器生成的代码 "

    Public Sub New()
        MyBase.New()
        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
        '在 InitializeComponent() 调用之后添加任何初始化
    End Sub
#End Region

#Region " 窗体/菜单/按钮 事件 "

    ''' <summary>
    ''' Fired by the grid when the user pages or sorts, so each page is fetched from the database
    ''' with the grid's current sort rather than sorted locally.
    ''' </summary>
    Private Sub uoLogs_PageIndexChangedWithOrderBy(ByVal pageIndex As Integer, ByVal pageSize As Integer, ByVal sortName As String, ByVal sortMode As SortOrder) Handles UoLogs.PageIndexChangedWithOrderBy
        GetLogs(pageIndex, pageSize, sortName, sortMode)
    End Sub

    Private Sub frmDm_showLogs_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        UoLogs.dataGrid.ContextMenuStrip = cmsLogs
        ' Paging settings must be in place before the first GetLogs, which asks ShowData for the
        ' page size.
        UoLogs.SetPageInfo(g_oUserOpt.MultiPage, g_oUserOpt.PageSize)
        ' Picks the label text by log object type; any other type leaves the label unchanged.
        Select Case m_iObjectType
            Case CESENUM_DMLOG_OBJTYPE.DMLOG_OBJTYPE_DOC
                lblName.Text = LoadResString(1420, "概述")
            Case CESENUM_DMLOG_OBJTYPE.DMLOG_OBJTYPE_REV
                lblName.Text = LoadResString(1421, "概述")
            Case CESENUM_DMLOG_OBJTYPE.DMLOG_OBJTYPE_FOLDER
                lblName.Text = LoadResString(1496, "概述")
        End Select

        GetLogs()

    End Sub

    Private Sub GetLogs()
        ' First load: page 1, default page size, no sort column.
        GetLogs(1, ShowData.PageSize(), "", SortOrder.None)
    End Sub

    Private Sub GetLogs(ByVal pageIndex As Integer, ByVal pageSize As Integer, ByVal sortName As String, ByVal sortMode As SortOrder)
        Try
            Dim dt As DataTable
            Dim iTotalRecords As Integer
            Dim oDmLogs As New DmLogs(g_newConnState, "")
            iTotalRecords = 0
            ' GetAll is given iTotalRecords, which then reaches ShowData as the total for the
            ' pager.
            Dim rs As CLDBCommon.IESRecordset = oDmLogs.GetAll(m_iObjectId, m_iObjectType, _
                    pageSize, pageIndex, sortName, _
                    sortMode, iTotalRecords)
            ' On a reported error the message is shown and the grid keeps whatever it displayed
            ' before.
            If oDmLogs.Err.HasError Then
                EchoError(oDmLogs)
                Exit Sub
            End If

            dt = TransRs(rs)
            UoLogs.ShowData(dt, GetHiddenCols(), sortName, sortMode, "", pageSize, iTotalRecords, _
                            pageIndex, "", "", Nothing, "", Nothing, 0, 0, "")
            ' Runs after every ShowData so each newly loaded page gets the localized headers.
            ResetCaption()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Private Sub ResetCaption()
        Dim i As Integer
        ' Covers grid columns 3 to 11; RevExists (10) falls in this range but matches no case in
        ' GetCaption, so its header becomes an empty string.
        For i = grdCol.FuncName To grdCol.Content
            UoLogs.dataGrid.HeaderText(i) = GetCaption(i)
        Next
    End Sub

    Private Shared Function GetCaption(ByVal col As grdCol) As String
        Dim strResult As String = ""

        Select Case col

            Case grdCol.FuncName
                strResult = LoadResString(1424, "操作")
            Case grdCol.OpType
                strResult = LoadResString(1425, "操作")
            Case grdCol.Desc
                strResult = LoadResString(1426, "操作")
            Case grdCol.Spec
                strResult = LoadResString(1429, "操作")
            Case grdCol.Revision
                strResult = LoadResString(1430, "操作")
            Case grdCol.OpTime
                strResult = LoadResString(1427, "操作")
            Case grdCol.UserName
                strResult = LoadResString(1431, "操作")
            Case grdCol.Content
                strResult = LoadResString(1432, "操作")

        End Select

        Return strResult
    End Function

    ''' <summary>
    ''' Yields "1,2,10": ObjectId, ObjectType and RevExists stay in the grid for the menu logic but
    ''' are not shown.
    ''' </summary>
    Private Shared Function GetHiddenCols() As String
        Return Join(New String() {CStr(grdCol.ObjectId), _
                CStr(grdCol.ObjectType), _
                CStr(grdCol.RevExists)}, ",")
    End Function

    Private Shared Function GetOpName(ByVal opType As CESENUM_DMLOG_OPTYPE) As String
        Dim strOrgi As String = ""

        Select Case opType
            Case CESENUM_DMLOG_OPTYPE.DMLOG_OPTYPE_CHECKIN
                strOrgi = LoadResString(1777, "检入")
            Case CESENUM_DMLOG_OPTYPE.DMLOG_OPTYPE_CHECKOUT
                strOrgi = LoadResString(1778, "检出")
            Case CESENUM_DMLOG_OPTYPE.DMLOG_OPTYPE_CANCELCHECKOUT
                strOrgi = LoadResString(1779, "取消检出")
            Case CESENUM_DMLOG_OPTYPE.DMLOG_OPTYPE_UPDATE
                strOrgi = LoadResString(1780, "更新")
            Case CESENUM_DMLOG_OPTYPE.DMLOG_OPTYPE_DELETE
                strOrgi = LoadResString(1781, "删除")
            Case CESENUM_DMLOG_OPTYPE.DMLOG_OPTYPE_INSTOREASBROWSE
                strOrgi = LoadResString(1782, "入库(浏览)")
            Case CESENUM_DMLOG_OPTYPE.DMLOG_OPTYPE_INSTORELINK
                strOrgi = LoadResString(1783, "入库(链接)")
            Case CESENUM_DMLOG_OPTYPE.DMLOG_OPTYPE_FREEZE
                strOrgi = LoadResString(1784, "冻结")
            Case CESENUM_DMLOG_OPTYPE.DMLOG_OPTYPE_UNFREEZE
                strOrgi = LoadResString(1785, "解冻")
            ' Any code not listed, including unknown values from the database, gets the
            ' "undefined" text instead of failing.
            Case Else
                strOrgi = LoadResString(1786, "未定义")
        End Select

        Return strOrgi
    End Function

    Private Function TransRs(ByVal rs As CLDBCommon.IESRecordset) As DataTable
        Dim i As Integer, dt As New DataTable, col As DataColumn
        Dim dr As DataRow, objValue As Object
        ' Offset added to every recordset index so a leading row-number column is skipped.
        Dim iTypeCol As Integer   '类型在rs中的列号
        Dim iFieldsCount As Integer = rs.fieldCount
        Dim iDataType As CLDBCommon.ESDataTypes
        iTypeCol = 0
        ' Option Compare Text makes this name match in any letter case.
        If rs.fieldName(0) = "ROWNUM_" Then
            iTypeCol = 1
        End If

        '构造DataTable表结构
        For i = iTypeCol To iFieldsCount - 1
            col = New DataColumn
            col.ColumnName = rs.fieldName(i)
            iDataType = rs.fieldType(i)
            ' The fourth kept column holds the numeric operation type; it is declared as text
            ' because its values are replaced by names below.
            If i - iTypeCol = 3 Then '操作类型
                iDataType = CLDBCommon.ESDataTypes.ES_NVARCHAR
            End If
            col.DataType = TransData.AdoType(iDataType)
            col.AllowDBNull = True
            dt.Columns.Add(col)
        Next

        While Not rs.eof
            dr = dt.NewRow

            ' Column i of the table comes from recordset field i + iTypeCol; e.g. with ROWNUM_
            ' present, table column 3 reads field 4.
            For i = 0 To dt.Columns.Count - 1
                objValue = rs.fields(i + iTypeCol)
                If i = 3 Then
                    objValue = GetOpName(CInt(objValue))
                ElseIf (Not objValue.GetType.Equals(GetType(String))) AndAlso (rs.fieldType(i + iTypeCol) = CLDBCommon.ESDataTypes.ES_DATETIME) Then
                    If IsDate(objValue) Then
                        objValue = Format(objValue, "yyyy-MM-dd HH:mm:ss")
                    Else
                        objValue = String.Empty
                    End If

                End If
                dr(i) = objValue
            Next
            dt.Rows.Add(dr)
            rs.MoveNext()
        End While
        Return dt
    End Function

#End Region

#Region "右键菜单操作"

    Private Sub uoLogs_RowIndexSelectChanged(ByVal rowIndex As Integer) Handles UoLogs.RowIndexSelectChanged
        Dim bCurVisible As Boolean
        Dim bRevSelected As Boolean = False
        Dim bPreVisible As Boolean = False

        ' With an empty grid all flags stay False and every optional menu item is hidden.
        If UoLogs.dataGrid.RowCount > 0 Then
            Dim iType As CESENUM_DMLOG_OBJTYPE = CInt(UoLogs.dataGrid.Text(rowIndex, grdCol.ObjectType))

            '修订选中
            bRevSelected = iType = CESENUM_DMLOG_OBJTYPE.DMLOG_OBJTYPE_DOC And _
                    m_iDMType = DMTvType.Doc
            '文件夹选中
            bPreVisible = iType = CESENUM_DMLOG_OBJTYPE.DMLOG_OBJTYPE_FOLDER And _
                    (m_iFolderType = DMTvType.FolderR Or _
                    m_iFolderType = DMTvType.FolderRW)

            If iType = CESENUM_DMLOG_OBJTYPE.DMLOG_OBJTYPE_FOLDER AndAlso CInt(UoLogs.dataGrid.Text(rowIndex, grdCol.RevExists)) = 0 Then
                bPreVisible = False
            End If
        End If

        tsmOpenDoc.Visible = bPreVisible
        tsmProp.Visible = bRevSelected
        tsmSaveAs.Visible = bPreVisible

        bCurVisible = bPreVisible

        ' This separator shows only when both groups are visible; e.g. bPreVisible True and
        ' bRevSelected False hides it.
        tsmSepOpenDoc.Visible = bCurVisible And bRevSelected

        ' bCurVisible becomes bPreVisible Or bRevSelected, so the And below leaves tsmSepProp
        ' visible exactly when bPreVisible is True.
        If Not bCurVisible Then bCurVisible = bRevSelected
        tsmSepProp.Visible = bCurVisible And bPreVisible
    End Sub
#End Region

#Region " 主要业务 "

    Public Sub ShowAndReturn(ByVal objectId As Integer, _
                ByVal objectName As String, _
                ByVal objectType As CESENUM_DMLOG_OBJTYPE, _
                ByVal dmType As DMTvType, _
                ByVal folderType As DMTvType)
        m_iObjectId = objectId
        m_iObjectType = objectType
        m_iDMType = dmType
        m_iFolderType = folderType
        txtName.Text = objectName
        ShowDialog()
    End Sub

    Private Sub tsmProp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmProp.Click
        Dim iRevId As Integer
        ' Reads grid column 1, the grdCol.ObjectId position, as the revision id.
        iRevId = CInt(UoLogs.dataGrid.Text(1))
        DmControl.RepositoryProp(iRevId, "")
    End Sub

    Private Sub tsmOpenDoc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmOpenDoc.Click

        Dim iRevId As Integer
        Dim iFileId As Integer
        iRevId = CInt(UoLogs.dataGrid.Text(1))
        ' Grid column 7, the grdCol.Revision position, is used as the file id.
        iFileId = CInt(UoLogs.dataGrid.Text(7))
        Dim oDoc As New DmDoc(g_newConnState, "")
        ' GetOne fills oDoc before its filenameUser and caxDocType are read for the open call; a
        ' failure shows the error and stops before downloading.
        If Not oDoc.GetOne(iRevId, False) Then
            EchoError(oDoc)
            Exit Sub
        End If
        If Not oDoc.DownloadFile(iRevId, iFileId, g_newConnState.loginInfo.workDir) Then
            EchoError(oDoc)
            Exit Sub
        End If
        ' The file is opened from the working folder where DownloadFile just placed it.
        g_oDmController.DocOpenFile(g_newConnState.loginInfo.workDir & "\" & oDoc.filenameUser, oDoc.caxDocType, iRevId, Nothing)
    End Sub


    Private Sub tsmSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmSaveAs.Click
        Try
            Dim dlg As New Ocx11.ESFolderBrowserDialog
            dlg.Description = LoadResString(1433, "浏览文件夹")
            ' Cancelling the folder dialog ends the action without downloading.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Dim strSaveFolder As String = dlg.DirectoryPath
            Dim iRevId As Integer
            Dim iFileId As Integer
            iRevId = CInt(UoLogs.dataGrid.Text(1))
            iFileId = CInt(UoLogs.dataGrid.Text(7))
            Dim oDoc As New DmDoc(g_newConnState, "")
            ' Unlike open, no GetOne is made; the file goes straight to the chosen folder and the
            ' success message appends that folder path.
            If Not oDoc.DownloadFile(iRevId, iFileId, strSaveFolder) Then
                EchoError(oDoc)
                Exit Sub
            End If

            EchoMsg(LoadResString(1434, "文件下载成功") & strSaveFolder)

        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try
            ' OK and Cancel both close with DialogResult.Cancel, so the caller gets the same
            ' result either way.
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Grid column indexes used by the header, hidden-column and menu code; numbering starts at 1
    ''' and runs to Content = 11.
    ''' </summary>
    Private Enum grdCol
        ObjectId = 1
        ObjectType = 2
        FuncName
        OpType
        Desc
        Spec
        Revision
        OpTime
        UserName
        RevExists
        Content
    End Enum
End Class
