' Edits a database view definition in a dialog: either a designed view built from base tables,
' joins, a logical filter and a field list, or a view given as a direct SQL select statement.
' ShowAndReturn seeds the view id, class and OK-button state before showing the form. The Load
' handler then fetches the view, flattens its join XML and fields into caret-separated strings,
' and fills the designer-permission grid. The table, filter and field buttons edit m_oView through
' sub-dialogs, refresh those cached strings and call ShowView to rebuild the text preview. OK and
' Save As run Valid, copy the form's values into m_oView and persist it.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESCore

Friend Class frmDgn_View
    Inherits BaseDialogForm
    ''' <summary>
    ''' Zero means a new view, which Load checks; after a successful OK it holds the id the save
    ''' left on m_oView.
    ''' </summary>
    Private m_iViewId As Integer '视图ID号
    Private m_sViewName As String '视图名称
    ''' <summary>
    ''' Working copy of the view; Load replaces it with the repository's copy when m_iViewId is
    ''' nonzero, and the sub-dialogs edit it in place.
    ''' </summary>
    Private m_oView As New ESDBView '视图
    Private m_oRepo As New ESDBViewRepo '视图仓库
    ''' <summary>
    ''' Cached base-table list shown by ShowView; set on Load and after table selection.
    ''' </summary>
    Private m_sDS As String
    ''' <summary>
    ''' Joins flattened from the JoinCond XML: the first node gives Ds1 &amp; Op &amp; Ds2, and each
    ''' later node adds "^" &amp; Flag &amp; Ds1 &amp; Op &amp; Ds2.
    ''' </summary>
    Private m_sJoins As String
    ''' <summary>
    ''' Mirror of m_oView.Filter, kept for the preview.
    ''' </summary>
    Private m_sFilter As String
    ''' <summary>
    ''' Name^Expr pairs joined by "^", e.g. fields (Amt, [T].Amt) and (Qty, [T].Qty) give
    ''' "Amt^[T].Amt^Qty^[T].Qty"; Valid rejects a designed view while this is empty.
    ''' </summary>
    Private m_sFlds As String
    ''' <summary>
    ''' Set once the combo handler has built the preview, so later selection changes do not rebuild
    ''' it there.
    ''' </summary>
    Private m_bIsGetView As Boolean

    ''' <summary>
    ''' Zero means no class; written to ClassId on OK and changed by the class picker.
    ''' </summary>
    Private m_iClassId As Integer
    Private m_sClassName As String
    ''' <summary>
    ''' Latches True when the class picker reports a new class; returned to the caller whatever the
    ''' dialog result.
    ''' </summary>
    Private m_bAddNew As Boolean = False

    ''' <summary>
    ''' viewId and viewName are written back only when the dialog ends with OK, but addNew is always
    ''' written back; notReadOnly=False disables only the OK button.
    ''' </summary>
    Public Shadows Function ShowAndReturn(ByRef viewId As Integer, ByRef viewName As String, Optional ByVal notReadOnly As Boolean = True, Optional ByVal classId As Integer = 0, Optional ByRef addNew As Boolean = False) As System.Windows.Forms.DialogResult
        Dim lDialogResult As System.Windows.Forms.DialogResult

        m_iViewId = viewId
        m_sViewName = viewName
        Me.cmdOK.Enabled = notReadOnly

        m_iClassId = classId
        ' The class's FullName is looked up only for a nonzero class id; otherwise the class box
        ' is blank.
        If (m_iClassId <> 0) Then
            Dim oClassRepo As New ESViewClassRepo
            Dim oClass As New ESViewClassItem

            oClassRepo.Connect(g_newConnState)

            oClass = oClassRepo.GetOne(Me.m_iClassId)
            m_sClassName = oClass.FullName
        Else
            m_sClassName = ""
        End If
        Me.txtClass.Text = m_sClassName

        ' ShowDialog raises Load, which reads m_iViewId, so the fields above must be set before
        ' this call.
        lDialogResult = Me.ShowDialog()
        If lDialogResult = Windows.Forms.DialogResult.OK Then
            viewId = m_iViewId
            viewName = m_sViewName
        End If
        addNew = m_bAddNew
        Return lDialogResult
    End Function
    ''' <summary>
    ''' Index 0 is the designed view and index 1 is direct SQL; the matching page P0 or P1 is
    ''' attached to Stab and the other is detached.
    ''' </summary>
    Private Sub cboDirectSql_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDirectSql.SelectedIndexChanged
        If Me.cboDirectSql.SelectedIndex = 0 Then
            Me.P0.Parent = Me.Stab
            Me.P1.Parent = Nothing
        ElseIf Me.cboDirectSql.SelectedIndex = 1 Then
            Me.P0.Parent = Nothing
            Me.P1.Parent = Me.Stab
        End If
        ' Detaching and reattaching P2 and P3 appends them again after whichever of P0 or P1 was
        ' just attached.
        Me.P2.Parent = Nothing
        Me.P2.Parent = Me.Stab

        Me.P3.Parent = Nothing
        Me.P3.Parent = Me.Stab
        Me.Stab.SelectedIndex = 0
        ' The preview is built only the first time this handler runs with the first page selected.
        If Me.Stab.SelectedIndex = 0 And Not Me.m_bIsGetView Then
            ShowView()
            Me.m_bIsGetView = True
        End If

        ' DISTINCT applies only to designed views; OK and Save As also gate IsDistinct on this
        ' Enabled state.
        Me.chkDistinct.Enabled = Me.cboDirectSql.SelectedIndex = 0
    End Sub
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' Needs base tables first (error 37033); the expression editor gets the current filter and the
    ''' base tables, and whatever sFilter holds afterwards goes into both m_sFilter and the view
    ''' before the preview refresh.
    ''' </summary>
    Private Sub cmdFilter_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFilter.Click
        On Error GoTo ErrHandle
        Dim sFilter As String
        If Me.m_oView.BaseTables = "" Then
            Err.Raise(37033, , ResourceControl.LoadResString(g_iBaseCtlResMin + 33, "基础表不能为空，请先选择基础表！"))
        End If

        sFilter = Me.m_oView.Filter
        ModUiExpFunc.InputExp(sFilter, False, Enum_ExpDataType.esLogical, Enum_esExpUseFor.devView, Enum_ExpDataType.esLogical, Me.m_oView.BaseTables)

        Me.m_sFilter = sFilter
        Me.m_oView.Filter = sFilter

        ShowView()

GetOut:
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume GetOut
    End Sub

    ''' <summary>
    ''' The field dialog edits m_oView's fields; on OK the cached field string is rebuilt and the
    ''' preview refreshed, and if no fields remain the refresh is skipped.
    ''' </summary>
    Private Sub cmdFlds_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFlds.Click
        On Error GoTo ErrHandle

        If Me.m_oView.BaseTables = "" Then
            Err.Raise(37033, , ResourceControl.LoadResString(g_iBaseCtlResMin + 33, "基础表不能为空，请先选择基础表！"))
        End If
        Dim frmSubFlds As New frmDgn_ViewFld

        If frmSubFlds.ShowAndReturn(Me.m_oView) = Windows.Forms.DialogResult.OK Then
            If Not CreateFlds() Then
                GoTo GetOut
            End If

            ShowView()

        End If

GetOut:
        frmSubFlds = Nothing
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume GetOut
    End Sub
    ''' <summary>
    ''' Rebuilds m_sFlds from m_oView.Fields; it returns False, leaving m_sFlds empty, when there
    ''' are no fields or an error occurs.
    ''' </summary>
    Private Function CreateFlds() As Boolean
        On Error GoTo ErrHandle

        CreateFlds = False
        m_sFlds = ""
        Dim i As Short
        Dim j As Short
        Dim oField As ESDBField
        j = Me.m_oView.Fields.Count
        If j = 0 Then Exit Function

        For i = 0 To j - 1
            oField = Me.m_oView.Fields.Item(i)
            If m_sFlds = "" Then
                m_sFlds = oField.Name & "^" & oField.Expr
            Else
                m_sFlds = m_sFlds & "^" & oField.Name & "^" & oField.Expr
            End If
            oField = Nothing
        Next i
        CreateFlds = True
GetOut:
        Exit Function
ErrHandle:
        CreateFlds = False
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume GetOut
    End Function
    ''' <summary>
    ''' Valid runs before the error handler is armed, and it reports its own errors.
    ''' </summary>
    Private Sub CmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        If Not Valid() Then Exit Sub
        On Error GoTo ErrHandle
        Dim lRow As Integer
        Dim udtCESM As cESM
        Dim sDesigners As String = ""
        Dim s As String

        With Me.m_oView
            ' A direct SQL view keeps only the statement, so the design parts (base tables,
            ' description, filter, joins) are cleared; a designed view clears SelectStmt instead.
            .DirectSql = Me.cboDirectSql.SelectedIndex = 1
            .Remark = Me.txtRemark.Text
            If Not .DirectSql Then
                .Description = txtDesc.Text
                .SelectStmt = ""
            Else
                .SelectStmt = Me.txtSql.Text
                .BaseTables = ""
                .Description = ""
                .Filter = ""
                .JoinCond = ""
            End If
            .Name = txtName.Text
            .ClassId = m_iClassId

            ' AuthDesigners always starts with the current user and then appends the id (column 2)
            ' of each checked row that has a name (column 1), e.g. user 5 with rows 7 and 9
            ' checked gives "5,7,9".
            s = g_newConnState.loginInfo.userId
            For lRow = 0 To grdAcl.RowCount - 1
                If (grdAcl.Text(lRow, 1) <> "") Then
                    If grdAcl.Checked(lRow) Then
                        s = s & "," & grdAcl.Text(lRow, 2)
                    Else
                    End If
                End If
            Next lRow
            .AuthDesigners = s
            .UseIsNull = chkUseIsNull.Checked
            .IsDistinct = chkDistinct.Enabled AndAlso chkDistinct.Checked
        End With
        udtCESM = New cESM
        udtCESM.Connect(g_newConnState)

        ' SaveView signals failure by returning False; its error is raised so the handler shows it
        ' and the dialog stays open.
        If Not udtCESM.SaveView(Me.m_oView) Then
            Err.Raise(udtCESM.ErrNumber, , udtCESM.ErrDescription)
        End If
        ' Id is read after SaveView, so the caller receives whatever id the save left on the view.
        Me.m_iViewId = Me.m_oView.Id '返回保存的ID
        Me.m_sViewName = txtName.Text '返回查询名称
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
GetOut:
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume GetOut
    End Sub
    ''' <summary>
    ''' Checks run in order and the first failure is raised, shown by EchoError, and makes Valid
    ''' return False.
    ''' </summary>
    Private Function Valid() As Boolean
        On Error GoTo ErrHandle
        Dim sTmpName As String
        Valid = False
        ' The name is cleaned by PureString and written back to the box before every check.
        Me.txtName.Text = PureString(txtName.Text)

        If Me.txtName.Text = "" Then
            Err.Raise(37017, , ResourceControl.LoadResString(g_iBaseCtlResMin + 17, "新表的名称不能为空！"))
        End If
        sTmpName = ""
        ' Valid_TableName fills sTmpName with the message used when the name is rejected.
        If Not Valid_TableName(txtName.Text, sTmpName) Then
            Me.txtName.Focus()
            Err.Raise(-1, , sTmpName)
        End If
        '当查询名称改变时，检查其新的名称（用于另存为的情况）
        If m_oView.Name <> txtName.Text Then
            ' Uniqueness is checked only when the name differs from the loaded view's name, so
            ' keeping the current name does not clash with the view itself.
            If SimpleQry.CheckDtExists(txtName.Text) Then
                Me.txtName.Focus()
                Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(g_iBaseCtlResMin + 1), txtName.Text))
            End If
        End If
        ' A designed view needs at least one field and a description; a direct SQL view needs
        ' statement text that the repository accepts, and the repository's message is appended
        ' when it is rejected.
        If Me.cboDirectSql.SelectedIndex = 0 And Me.m_sFlds = "" Then
            Err.Raise(37031, , ResourceControl.LoadResString(g_iBaseCtlResMin + 31))
        End If

        If Me.cboDirectSql.SelectedIndex = 0 Then
            If Me.txtDesc.Text = "" Then
                Err.Raise(37018, , ResourceControl.LoadResString(g_iBaseCtlResMin + 18))
            End If
        Else
            If Me.txtSql.Text = "" Then
                Err.Raise(37019, , ResourceControl.LoadResString(g_iBaseCtlResMin + 19))
            ElseIf Not m_oRepo.VerifySelectSql(Trim(Me.txtSql.Text)) Then
                Err.Raise(37032, , ResourceControl.LoadResString(g_iBaseCtlResMin + 32) & vbCrLf & "Answer:" & m_oRepo.ErrDescription)
            End If
        End If
        Valid = True
GetOut:
        Exit Function
ErrHandle:
        Valid = False
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume GetOut
    End Function
    ''' <summary>
    ''' Opens the table/join dialog on the view's BaseTables and JoinCond, then refreshes the cached
    ''' table, join, filter and field state from the view.
    ''' </summary>
    Private Sub cmdSelTable_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelTable.Click
        On Error GoTo ErrHandle
        Dim frmTmp As New frmDgn_TRule_Table
        Dim oDoc As New Xml.XmlDocument
        Dim p As Xml.XmlElement
        Dim o As Xml.XmlElement
        Dim sDD As String
        Dim lOld As String 'M_oView.BaseTables
        '获取旧值
        lOld = Me.m_oView.BaseTables

        If frmTmp.ShowAndReturn(Me.m_oView.BaseTables, m_oView.JoinCond) Then
            Me.m_sDS = Me.m_oView.BaseTables
            ' With no base tables left, the filter and cached fields are reset, since they can
            ' only refer to tables.
            If String.IsNullOrEmpty(Me.m_sDS) Then
                '基础表为空时，清空条件和筛选将字段
                Me.m_sFilter = "" '置默认值
                m_oView.Filter = ""
                Me.m_sFlds = ""
            End If
            Me.m_sJoins = "" '置默认值

            ' The join XML is re-flattened the same way as in Load.
            If m_oView.JoinCond <> "" Then
                oDoc.LoadXml(m_oView.JoinCond)
                p = oDoc.DocumentElement
                For Each o In p.ChildNodes
                    If Me.m_sJoins = "" Then
                        '第一个关联表
                        Me.m_sJoins = o.GetAttribute("Ds1") & o.GetAttribute("Op") & o.GetAttribute("Ds2")
                    Else
                        Me.m_sJoins = Me.m_sJoins & "^" & o.GetAttribute("Flag") & o.GetAttribute("Ds1") & o.GetAttribute("Op") & o.GetAttribute("Ds2")
                    End If
                Next
            End If
            '检查是否有表已经被删除，删除后，其包涵的表达式是否合法
            If lOld <> "" And lOld <> Me.m_sDS Then
                sDD = PubFunc.SetMinus(lOld, Me.m_sDS)
                DelDS(sDD)
            End If
            ShowView() '刷新预览
        End If

GetOut:
        oDoc = Nothing

        frmTmp = Nothing
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume GetOut
    End Sub
    ''' <summary>
    ''' sDelDS is a "^"-separated list of removed tables; the filter is rewritten by
    ''' cExpressionWrapper.removeDt, and fields referring to those tables are deleted.
    ''' </summary>
    Private Sub DelDS(ByVal sDelDS As String)
        On Error GoTo ErrHandle
        Dim l As Short
        If sDelDS = "" Then Exit Sub
        If Me.m_oView.Filter <> "" Then
            Dim oT As New cExpressionWrapper
            Dim strFilter As String
            strFilter = Me.m_oView.Filter
            oT.Conn(g_newConnState)
            oT.removeDt(sDelDS, strFilter, Enum_ExpDataType.esLogical)
            Me.m_oView.Filter = strFilter
            Me.m_sFilter = Me.m_oView.Filter
            oT = Nothing
        End If
        If Me.m_sFlds <> "" Then
            Dim sValue() As String
            ReDim sValue(0)
            sValue = Split(sDelDS, "^")
            l = sValue.Length - 1
            Dim i As Short, j As Short
            Dim oField As ESDBField
            Dim s1 As String, s2 As String
            ' A field is removed when its Expr contains "[table]" ignoring case, e.g. table B and
            ' Expr "[B].Qty" gives s2 "[[B].Qty", which contains "[B]".
            For i = 0 To l
                j = 0
                s1 = "[" & sValue(i) & "]"
                ' Walking backwards keeps RemoveAt from shifting fields not yet visited.
                For j = Me.m_oView.Fields.Count - 1 To 0 Step -1
                    oField = Me.m_oView.Fields.Item(j)
                    s2 = "[" & oField.Expr
                    If InStr(s2, s1, CompareMethod.Text) Then
                        Me.m_oView.Fields.RemoveAt(j)
                    End If
                Next j
            Next i
            ' The cached field string must follow the pruned field list.
            CreateFlds()
        End If
GetOut:
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume GetOut
    End Sub

    ''' <summary>
    ''' Sets up the grid and combo, loads an existing view into the controls and cached strings,
    ''' then fills the designer grid.
    ''' </summary>
    Private Sub frmDgn_View_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrHandle

        Dim j As Integer, i As Integer
        Dim oNode As Xml.XmlElement
        Dim oNode2 As Xml.XmlElement
        Dim oDoc As Xml.XmlDocument
        With Me.grdAcl
            .ClearCols()
            ' Two columns: the designer name and a zero-width column filled with the user id by
            ' InitGrid.
            .AddCol(ResourceControl.LoadResString(g_iBaseCtlResMin + 55, "设计者"), 200, MyGrid.CESEnum_GridColEditStyle.eStyleGeneral, MyGrid.CESEnum_GridColDataType.eColIsString)
            .AddCol("未用", 0, MyGrid.CESEnum_GridColEditStyle.eStyleGeneral, MyGrid.CESEnum_GridColDataType.eColIsString)
            .RowCount = 0
        End With
        With Me.cboDirectSql
            .Clear()
            .Items.Add(New Ocx11.CboItem(ResourceControl.LoadResString(g_iBaseCtlResMin + 7, "更新")))
            ' The direct SQL choice is offered only when g_oHome.DirectSql is set.
            If g_oHome.DirectSql Then

                .Items.Add(New Ocx11.CboItem(ResourceControl.LoadResString(g_iBaseCtlResMin + 8, "直接SQL")))

            End If
        End With
        m_oRepo.Connect(g_newConnState)
        oDoc = New Xml.XmlDocument
        ' A new view starts in design mode, and Save As is disabled because there is no saved view
        ' to copy.
        If Me.m_iViewId = 0 Then
            Me.cboDirectSql.SelectedIndex = 0
            Me.cmdSaveAs.Enabled = False
        Else
            Me.m_oView = m_oRepo.GetOne(m_iViewId)
            ' GetOne returning Nothing means the load failed; the repository's error is raised.
            If m_oView Is Nothing Then Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
            With Me.m_oView
                Me.txtName.Text = .Name
                Me.m_sViewName = .Name
                Me.txtRemark.Text = .Remark
                If Not .DirectSql Then
                    Me.txtDesc.Text = .Description
                    Me.m_sDS = .BaseTables
                    Me.m_sFilter = .Filter
                    If .JoinCond <> "" Then
                        oDoc.LoadXml(.JoinCond)
                        oNode2 = oDoc.DocumentElement
                        For Each oNode In oNode2.ChildNodes
                            If Me.m_sJoins = "" Then
                                '第一个关联表
                                Me.m_sJoins = oNode.GetAttribute("Ds1") & oNode.GetAttribute("Op") & oNode.GetAttribute("Ds2")
                            Else
                                Me.m_sJoins = Me.m_sJoins & "^" & oNode.GetAttribute("Flag") & oNode.GetAttribute("Ds1") & oNode.GetAttribute("Op") & oNode.GetAttribute("Ds2")
                            End If
                        Next
                    End If
                    j = .Fields.Count
                    If j > 0 Then
                        Dim oField As ESDBField
                        For i = 0 To j - 1 Step 1
                            oField = .Fields.Item(i)
                            If Me.m_sFlds = "" Then
                                Me.m_sFlds = oField.Name & "^" & oField.Expr
                            Else
                                Me.m_sFlds = Me.m_sFlds & "^" & oField.Name & "^" & oField.Expr
                            End If
                            oField = Nothing
                        Next i
                    End If
                Else
                    Me.txtSql.Text = .SelectStmt
                End If
                ' The combo is set only after the cached strings are filled, so a preview built by
                ' its change handler sees them.
                Me.cboDirectSql.SelectedIndex = IIf(.DirectSql, 1, 0)
                Me.chkUseIsNull.Checked = .UseIsNull

                Me.chkDistinct.Enabled = Me.cboDirectSql.SelectedIndex = 0
                Me.chkDistinct.Checked = Me.chkDistinct.Enabled AndAlso .IsDistinct
            End With
        End If
        '初始化审核人员列表
        InitGrid()

GetOut:
        oDoc = Nothing

        oNode2 = Nothing
        oNode = Nothing
        Exit Sub
ErrHandle:
        ' After a load error OK is disabled, so a partly loaded view cannot be saved through it.
        Me.cmdOK.Enabled = False
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume GetOut
    End Sub
    ''' <summary>
    ''' Adds every designer except the current user, who OK and Save As always add first, and checks
    ''' those already in AuthDesigners.
    ''' </summary>
    Private Sub InitGrid()
        On Error GoTo ErrHandle
        Dim oAry As New ESUsers
        Dim i As Integer
        oAry = SimpleQry.GetDesigners
        If oAry.Count = 0 Then Exit Sub
        With Me.grdAcl
            For i = 0 To oAry.Count - 1
                If oAry.Item(i).Id <> g_newConnState.loginInfo.userId Then
                    .RowCount = .RowCount + 1
                    .SetRow(.RowCount - 1, oAry.Item(i).Name, oAry.Item(i).Id)
                    ' Wrapping both sides in commas prevents partial matches: with AuthDesigners
                    ' "5,17", id 7 searches ",7," in ",5,17," and is not checked.
                    If InStr("," & Me.m_oView.AuthDesigners & ",", "," & oAry.Item(i).Id & ",") > 0 Then
                        '检查
                        grdAcl.Checked(Me.grdAcl.RowCount - 1) = True
                    End If
                End If
            Next i
        End With
GetOut:
        oAry = Nothing

        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume GetOut
    End Sub
    ''' <summary>
    ''' Builds a plain-text summary and a Rule XML element holding one child for each non-empty
    ''' cached part (tables, joins, filter, fields), each child with its own format attributes.
    ''' </summary>
    Private Sub ShowView()
        On Error GoTo ErrHandle

        Dim oDoc As Xml.XmlDocument
        Dim s As String
        Dim oNode2 As Xml.XmlElement
        Dim oNodeJoin As Xml.XmlElement
        Dim oNodeFilter As Xml.XmlElement
        Dim oNodeFields As Xml.XmlElement
        oDoc = New Xml.XmlDocument
        s = ""
        oNode2 = oDoc.CreateElement("Rule")


        If m_sDS <> "" Then

            s = ResourceControl.LoadResString(g_iBaseCtlResMin + 40, "表：") & vbLf & m_sDS & vbLf


            oNodeJoin = oDoc.CreateElement("Join")
            oNodeJoin.SetAttribute("Join", "表：" & m_sDS & vbLf)
            oNodeJoin.SetAttribute("Color", 255)
            oNodeJoin.SetAttribute("Bold", 0)
            oNodeJoin.SetAttribute("UnderLine", 0)
            oNode2.AppendChild(oNodeJoin)
            oNodeJoin = Nothing
        End If

        If m_sJoins <> "" Then
            s = s & ResourceControl.LoadResString(g_iBaseCtlResMin + 41, "关联：") & vbLf & "(" & m_sJoins & ")" & vbLf
            oNodeJoin = oDoc.CreateElement("Join")
            oNodeJoin.SetAttribute("Join", "关联条件：(" & m_sJoins & ")" & vbLf)
            oNodeJoin.SetAttribute("Color", 255)
            oNodeJoin.SetAttribute("Bold", 0)
            oNodeJoin.SetAttribute("UnderLine", 0)
            oNode2.AppendChild(oNodeJoin)
            oNodeJoin = Nothing
        End If


        If m_sFilter <> "" Then
            s = s & ResourceControl.LoadResString(g_iBaseCtlResMin + 42, "筛选：") & vbLf & m_sFilter & vbLf
            oNodeFilter = oDoc.CreateElement("Filter")
            oNodeFilter.SetAttribute("Filter", "筛选条件：" & m_sFilter & vbLf)
            oNodeFilter.SetAttribute("Color", 0)
            oNodeFilter.SetAttribute("Bold", 128)
            oNodeFilter.SetAttribute("UnderLine", 0)
            oNode2.AppendChild(oNodeFilter)
            oNodeFilter = Nothing
        End If
        If m_sFlds <> "" Then
            s = s & ResourceControl.LoadResString(g_iBaseCtlResMin + 43, "字段：") & vbLf & m_sFlds & vbLf
            oNodeFields = oDoc.CreateElement("Fields")
            oNodeFields.SetAttribute("Fields", "字段：" & m_sFlds & vbLf)
            oNodeFields.SetAttribute("Color", 0)
            oNodeFields.SetAttribute("Bold", 0)
            oNodeFields.SetAttribute("UnderLine", 192)
            oNode2.AppendChild(oNodeFields)
            oNodeFields = Nothing
        End If

        ' The text goes into txtDesc, which OK saves as a designed view's Description and which
        ' Valid requires, and ShowRuleDescription then renders the XML into the same box.
        Me.txtDesc.Text = s
        oNode2.SetAttribute("Desc", s)
        ShowRuleDescription(Me.txtDesc, oNode2.OuterXml)

GetOut:
        oDoc = Nothing

        oNode2 = Nothing
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text & Err.Source)
        Resume GetOut
    End Sub


    ''' <summary>
    ''' Validates, asks for a new name (default: the current name plus a resource suffix), and
    ''' copies the view under that name through the repository.
    ''' </summary>
    Private Sub CmdSaveAs_Click(sender As Object, e As EventArgs) Handles cmdSaveAs.Click
        If Not Valid() Then Exit Sub
        Dim lRow As Integer
        Dim sName As String
        Dim pInput As FrmPubInput

        pInput = New FrmPubInput
        On Error GoTo ErrHandle

        sName = Me.m_sViewName & ResourceControl.LoadResString(g_iBaseCtlResMin + 35)

        If pInput.ShowAndReturn(ResourceControl.LoadResString(g_iBaseCtlResMin + 38), ResourceControl.LoadResString(g_iBaseCtlResMin + 37), sName) <> Windows.Forms.DialogResult.OK Then Exit Sub
        '是否保存为新表
        If sName = "" Then Exit Sub
        If SimpleQry.CheckDtExists(sName) Then
            Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(g_iBaseCtlResMin + 6), sName))
        End If
        Dim sDesigners As String = ""

        ' The same values as OK are copied, except Name and ClassId; m_iViewId and m_sViewName are
        ' not changed, so the caller gets back the values held before.
        With Me.m_oView
            .DirectSql = Me.cboDirectSql.SelectedIndex = 1
            .Remark = Me.txtRemark.Text
            If Not .DirectSql Then
                .Description = txtDesc.Text
                .SelectStmt = ""
            Else
                .SelectStmt = Me.txtSql.Text
                .BaseTables = ""
                .Description = ""
                .Filter = ""
                .JoinCond = ""
            End If
            sDesigners = g_newConnState.loginInfo.userId
            For lRow = 0 To grdAcl.RowCount - 1
                If (grdAcl.Text(lRow, 1) <> "") Then
                    If grdAcl.Checked(lRow) Then
                        sDesigners = sDesigners & "," & grdAcl.Text(lRow, 2)
                    Else
                    End If
                End If
            Next lRow
            .AuthDesigners = sDesigners
            .UseIsNull = chkUseIsNull.Checked
            .IsDistinct = chkDistinct.Enabled AndAlso chkDistinct.Checked


            If Not m_oRepo.CopyNew(Me.m_oView, sName) Then
                Err.Raise(Me.m_oRepo.ErrNumber, , Me.m_oRepo.ErrDescription)
            End If
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End With


GetOut:
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume GetOut
    End Sub

    ''' <summary>
    ''' The picker updates the class id and name; the text box is refreshed only on acceptance, but
    ''' a reported new class is remembered even if the picker is cancelled.
    ''' </summary>
    Private Sub btnSelectClass_Click(sender As Object, e As EventArgs) Handles btnSelectClass.Click
        Dim bAddNew As Boolean = False
        Dim objFrm As New VeltaVia.frmDgn_SelectViewClass

        If objFrm.ShowAndReturn(m_iClassId, m_sClassName, "", True, bAddNew) Then
            txtClass.Text = m_sClassName
        End If

        If bAddNew Then
            Me.m_bAddNew = bAddNew
        End If
    End Sub
End Class
