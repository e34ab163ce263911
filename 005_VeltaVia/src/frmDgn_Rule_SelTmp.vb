' Lets the user pick one template, or one word template, from a category tree and a two-column
' grid, and hands the chosen id and name back to the caller. ShowAndReturn copies the caller's
' values into fields and opens the form modally. Load fills the grid and tree from the collection
' chosen by the rule type, then preselects the previous choice. Choosing a tree node refills the
' grid with that category's items. Entering a grid row stores its id and name, and the caller
' receives the fields only on OK.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESLock
Imports Ocx11.ConstDef

Friend Class frmDgn_Rule_SelTmp
    Inherits BaseDialogForm

    '入口
    Private m_sRtId As String '入口的模板id
    ''' <summary>
    ''' Id of the chosen row. grd_RowEnter writes it, ShowAndReturn returns it on OK, and FillData
    ''' uses it to find the row to preselect.
    ''' </summary>
    Private m_sRtIdDest As String '输出时的Id

    ''' <summary>
    ''' A non-empty value at load makes FillData preselect this choice. The OK button requires the
    ''' name box, which mirrors this value.
    ''' </summary>
    Private m_sRtNameDest As String '输出时的名称
    ''' <summary>
    ''' Rt_Expr_TmpWord makes every method read m_oTmpWords, and any other value makes them read
    ''' m_oTmps. The value also sets the window title, and it is handed back unchanged.
    ''' </summary>
    Private m_iRuleType As Enum_RuleType '表达式类型
    Private m_oTmps As cTmps = New cTmps()
    Private m_oTmpWords As ESTmpWords = New ESTmpWords()


    ''' <summary>
    ''' Column numbers passed to grd.Text and grd.FindRow. They follow the AddCol order in
    ''' InitFormGrd, name first and then id.
    ''' </summary>
    Private Enum CESEnum_GH
        RtName = 1
        RtId = 2
    End Enum


    '如果是取消的话，sRtId,sRtName保持不变
    Public Function ShowAndReturn(ByRef sRtId As String, ByRef sRtIdDesc As String, ByRef sRtNameDesc As String, ByRef eRuleType As Enum_RuleType) As Windows.Forms.DialogResult
        m_sRtId = sRtId
        m_sRtIdDest = sRtIdDesc

        m_sRtNameDest = sRtNameDesc
        m_iRuleType = eRuleType

        ' ShowDialog blocks until the form closes, so Load and all user choices happen inside this
        ' call.
        ShowAndReturn = Me.ShowDialog()
        ' On Cancel or any other close, the ByRef arguments keep the caller's values.
        If ShowAndReturn = Windows.Forms.DialogResult.OK Then
            sRtId = m_sRtId
            sRtIdDesc = m_sRtIdDest
            sRtNameDesc = m_sRtNameDest
            eRuleType = m_iRuleType
        End If
        ' Settings are saved whatever the result, with the same arguments Load uses to read them.
        SettingXmlHelper.SaveFormSettingsXml(Me, "", 0)
    End Function

    '模板-取消
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    '模板-确定
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        On Error GoTo ErrHandle
        ' An empty name box shows a message and leaves the dialog open. Only grd_RowEnter or
        ' FillData fill the box.
        If Len(txtRtNameDest.Text) = 0 Then
            Call ErrorControl.EchoMsg(ResourceControl.LoadResString(SDC_S121))
            Exit Sub
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
        Exit Sub
ErrHandle:
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub frmDgn_Rule_SelTmp_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Resume Next reports each error and carries on with the next statement, so one failure
        ' does not stop the rest of the setup.
        On Error GoTo ErrHandler
        SettingXmlHelper.LoadFormSettingsXml(Me, "", 0)

        '初始化整个模板
        If m_iRuleType = Enum_RuleType.Rt_Expr_TmpWord Then
            m_oTmpWords = GetWordTmps()
        Else
            m_oTmps = GetTmps(g_newConnState.loginInfo.userId)
        End If

        ' The grid columns must exist before InitTree, because InitTree ends by filling rows
        ' through tv_AfterSelect. The tree must be built before FillData looks up nodes in it.
        Call InitFormGrd()
        Call InitTree()
        If m_iRuleType = Enum_RuleType.Rt_Expr_Dir Then
            Me.Text = ResourceControl.LoadResString(SDC_S128, ResKey_Rule_Edit.SDC_L000016) ' "选择数据-目录"
        ElseIf m_iRuleType = Enum_RuleType.Rt_Expr_Tmp Or m_iRuleType = Enum_RuleType.Rt_Expr_TmpWord Then
            Me.Text = ResourceControl.LoadResString(SDC_S129, ResKey_Rule_Edit.SDC_L000017) ' "选择数据-模板文件"
        End If

        If m_sRtNameDest <> "" Then
            FillData()
        End If

        TmpSearchBox.Grid = grd
        Exit Sub
ErrHandler:
        ErrorControl.EchoError(Err.Number, Err.Description, Text)
        Resume Next
    End Sub


    ''' <summary>
    ''' Puts the stored name in the box, finds the stored item by id, and selects its class node. It
    ''' then refreshes the grid and highlights the item's row. If the id is not found, the name
    ''' stays in the box but nothing is selected.
    ''' </summary>
    Private Sub FillData()
        txtRtNameDest.Text = m_sRtNameDest
        If tv.Nodes.Count = 0 Then Exit Sub
        Dim oNode As Windows.Forms.TreeNode
        If m_iRuleType = Enum_RuleType.Rt_Expr_TmpWord Then
            Dim oTmpWord As ESTmpWord = m_oTmpWords.Item(m_sRtIdDest)
            If Not oTmpWord Is Nothing Then
                oNode = tv.GetNode("KEY" & oTmpWord.ClassId)
                If Not oNode Is Nothing Then
                    tv.SelectedNode = oNode
                    ' The explicit call reruns ShowTmp for the chosen node, so the grid holds that
                    ' category's rows before FindRow searches them.
                    tv_AfterSelect(tv, New Windows.Forms.TreeViewEventArgs(oNode))
                    Dim lRow As Integer
                    ' FindRow searches the id column starting at row 0, and a negative result
                    ' means no match.
                    lRow = grd.FindRow(CESEnum_GH.RtId, m_sRtIdDest, 0)
                    If lRow >= 0 Then
                        grd.SelectedRow(lRow)
                    End If
                End If
            End If
        Else
            Dim oTmp As cTmp = m_oTmps.Item(m_sRtIdDest)
            If Not oTmp Is Nothing Then
                oNode = tv.GetNode("KEY" & oTmp.ClassId)
                If Not oNode Is Nothing Then
                    tv.SelectedNode = oNode
                    tv_AfterSelect(tv, New Windows.Forms.TreeViewEventArgs(oNode))
                    Dim lRow As Integer
                    lRow = grd.FindRow(CESEnum_GH.RtId, m_sRtIdDest, 0)
                    If lRow > 0 Then
                        grd.SelectedRow(lRow)
                    End If
                End If
            End If
        End If
    End Sub



    '初始化模板分类树
    Private Sub InitTree()
        tv.ImageList = ImageLst
        tv.AddNode("KEY0", ResourceControl.LoadResString(SDC_S136, ResKey_Rule_Edit.SDC_L000021), "", ResKey_Rule_Edit.SDC_L000022, "", False, False, False, Nothing)

        Dim strPath As String = ""
        If m_iRuleType = Enum_RuleType.Rt_Expr_TmpWord Then
            For i As Int32 = 0 To m_oTmpWords.Count - 1
                With m_oTmpWords.Item(i)
                    If .Path = "" Then
                        strPath = ""
                    Else
                        ' Drops the first and last characters of the path, so "/a/b/" becomes
                        ' "a/b" before AddClassToTree splits it.
                        strPath = Mid(.Path, 2, Len(.Path) - 2)
                    End If
                    AddClassToTree(m_oTmpWords.Item(i).ClassFullName, strPath)
                End With
            Next
        Else
            For i As Int32 = 0 To m_oTmps.Count - 1
                With m_oTmps.Item(i)
                    If .Path = "" Then
                        strPath = ""
                    Else
                        strPath = Mid(.Path, 2, Len(.Path) - 2)
                    End If
                    AddClassToTree(m_oTmps.Item(i).ClassFullName, strPath)
                End With
            Next
        End If

        ' Selecting the root and calling tv_AfterSelect directly fills the grid before the form is
        ' shown.
        tv.Nodes.Item("KEY0").Expand()
        tv.SelectedNode = tv.Nodes("KEY0")
        tv_AfterSelect(tv, New Windows.Forms.TreeViewEventArgs(tv.Nodes("KEY0")))
    End Sub

    ''' <summary>
    ''' Builds one tree branch per level. Level i pairs name segment i with path segment i, so the
    ''' path needs at least as many segments as the full name. A node is added only if its key is
    ''' not already present, which lets items share branches. Each level hangs under the previous
    ''' one, and the first hangs under KEY0. An empty path adds nothing, so the item is listed only
    ''' under the root.
    ''' </summary>
    Private Sub AddClassToTree(ByVal classFullName As String, ByVal path As String)
        If path = "" Then Exit Sub
        Dim arrClsName() As String = Split(classFullName, ResKey_Rule_Edit.SDC_L000023)
        Dim arrClsPath() As String = Split(path, ResKey_Rule_Edit.SDC_L000024)
        Dim strKey As String
        Dim oNode As Windows.Forms.TreeNode
        Dim strPrevKey As String = ""
        Dim i As Int32
        For i = 0 To UBound(arrClsName)
            strKey = ResKey_Rule_Edit.SDC_L000025 & arrClsPath(i)
            oNode = tv.GetNode(strKey)
            If oNode Is Nothing Then
                tv.AddNode(strKey, arrClsName(i), IIf(strPrevKey = "", "KEY0", strPrevKey), ResKey_Rule_Edit.SDC_L000026, "", False, False, False, Nothing)
            End If
            strPrevKey = strKey
        Next
    End Sub

    '初始化表单网格
    Private Sub InitFormGrd()
        With grd
            .AddCol(ResourceControl.LoadResString(SDC_L001007), 310, MyGrid.CESEnum_GridColEditStyle.CES_ReadOnly, , DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            ' The id column gets width 0 against 310 for the name column, yet it still holds the
            ' id that grd_RowEnter and FindRow read.
            .AddCol(ResKey_Rule_Edit.SDC_L000027, 0, MyGrid.CESEnum_GridColEditStyle.CES_ReadOnly, , DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        End With
    End Sub

    '双击鼠标时触发
    Private Sub grd_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellDoubleClick
        ' Stores the clicked row before OK checks the name box. A double-click on a header does neither.
        If e.RowIndex < 0 Then Exit Sub
        grd_RowEnter(sender, e)
        cmdOk_Click(cmdOk, New System.EventArgs())
    End Sub

    Private Sub tv_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterSelect
        ' Drops the first character of the node key and uses the rest as the class filter, so a
        ' key "Xabc" filters on "abc".
        ShowTmp(Strings.Right(e.Node.Name, Len(e.Node.Name) - 1))
    End Sub

    ''' <summary>
    ''' Clears the grid, then adds one row of name and id for each item whose path matches the
    ''' filter, growing RowCount one row at a time. An empty filter lists every item.
    ''' </summary>
    Private Sub ShowTmp(Optional ByVal className As String = "")
        grd.RowCount = 0

        If m_iRuleType = Enum_RuleType.Rt_Expr_TmpWord Then
            For i As Int32 = 0 To m_oTmpWords.Count - 1
                With m_oTmpWords.Item(i)
                    If String.IsNullOrEmpty(className) OrElse InPath(className, .Path) Then
                        grd.RowCount = grd.RowCount + 1
                        grd.SetRow(grd.RowCount - 1, New Object() {.RtName, .RtId})
                    End If
                End With
            Next
        Else
            For i As Int32 = 0 To m_oTmps.Count - 1
                With m_oTmps.Item(i)
                    If String.IsNullOrEmpty(className) OrElse InPath(className, .Path) Then
                        grd.RowCount = grd.RowCount + 1
                        grd.SetRow(grd.RowCount - 1, New Object() {.RtName, .RtId})
                    End If
                End With
            Next
        End If
    End Sub

    ''' <summary>
    ''' Matches a whole segment only. For className "b", path "/a/b/" contains "/b/" and matches,
    ''' while "/a/bc/" does not. Under Option Compare Text, both the equality test and InStr ignore
    ''' case.
    ''' </summary>
    Private Function InPath(ByVal className As String, ByVal path As String) As Boolean
        Dim bInPath As Boolean = False
        If className = path Then
            bInPath = True
        ElseIf InStr(1, path, "/" & className & "/", CompareMethod.Text) > 0 Then
            bInPath = True
        End If
        InPath = bInPath
    End Function

    '单击某行事件
    Private Sub grd_RowEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.RowEnter
        If e.RowIndex < 0 And e.ColumnIndex < 0 Then Exit Sub
        If e.RowIndex < 0 Then Exit Sub
        txtRtNameDest.Text = grd.Text(e.RowIndex, CESEnum_GH.RtName)
        ' A row with an empty name clears the box but keeps the previously stored id and name, and
        ' it does not enable OK.
        If String.IsNullOrEmpty(txtRtNameDest.Text) Then Exit Sub
        m_sRtIdDest = grd.Text(e.RowIndex, CESEnum_GH.RtId)
        m_sRtNameDest = grd.Text(e.RowIndex, CESEnum_GH.RtName)
        cmdOk.Enabled = True
    End Sub

End Class
