' Shows a modal dialog that maps each field of one destination table to a source expression and
' returns the mapping as a fill set. ShowAndReturn stores the table, the existing fill set and the
' source table list, then the Load handler fills the grid with one row per field and builds a
' source tree from the option XML of the expression wrapper. Double-clicking a tree node checks it
' against the current row's field type and writes it into that row. Clicking an expression cell
' opens the full expression editor. The OK button copies the grid rows into the output fill set,
' which ShowAndReturn hands back after the dialog closes.
Option Compare Text

Imports ESCProv31

Public Class frmDgn_RuleQuery_Fld_Simple

    ''' <summary>
    ''' Values are grid column positions as the grid's Text accessor takes them, starting at 1. The
    ''' third column holds the destination field id and gets width 0 on load.
    ''' </summary>
    Private Enum CESEnum_GH
        eFldname = 1
        eExp = 2
        eFldId = 3
    End Enum

    Private m_oESTab As ESRtTable
    Private m_oFillSet As ESRuleQry_FillSet 
    ''' <summary>
    ''' Created once and refilled only by the OK button, so after Cancel or closing the window on
    ''' first use, ShowAndReturn hands it back empty.
    ''' </summary>
    Private m_oOutFillSet As New ESRuleQry_FillSet 
    Private m_sSourceTables As String = ""
    Private m_iTypeRequired As Enum_ExpDataType
    Private m_oExp As New cExpressionWrapper
    Private m_sFields As String
    Private m_iCaxDocType As Integer
    Private m_sCaxXmlStr As String
    Private m_oXml As New Xml.XmlDocument
    Private m_bIsWordTmp As Boolean

    Public Function ShowAndReturn(ByVal tab As ESRtTable, _
                                  ByVal fillSet As ESRuleQry_FillSet, _
                                  ByVal sourceTables As String, _
                                  ByVal typeRequried As Enum_ExpDataType, _
                                  ByRef outfillSet As ESRuleQry_FillSet, _
                                  Optional ByVal caxDocType As Integer = -1, _
                                  Optional ByVal caxXmlStr As String = "", _
                                  Optional ByVal IsWordTmp As Boolean = False _
                                  ) As System.Windows.Forms.DialogResult

        m_oESTab = tab
        m_oFillSet = fillSet
        m_sSourceTables = sourceTables
        m_iTypeRequired = typeRequried
        m_bIsWordTmp = IsWordTmp
        Me.ShowDialog()

        ' Runs after the modal dialog closes. The caller gets this form's own set object, which is
        ' filled only if OK was pressed.
        outfillSet = m_oOutFillSet

        Return Me.DialogResult
    End Function

    Private Sub frmDgn_RuleQuery_Fld_Simple_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' The first column is 80 wide for EDMS-style tables and 110 otherwise. The third
            ' column has width 0, which keeps the field id out of sight.
            grdDest.AddCol(ResourceControl.LoadResString(gCore_PubResID + 205), 80 + IIf(m_oESTab.Style = CESEnum_TabStyle.eRtStyleEDMS, 0, 30), , ,  System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, , , , True)
            grdDest.AddCol(ResourceControl.LoadResString(gCore_ESRule_PubResID + 26), 150, , ,  System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, , , , True)
            grdDest.AddCol("标识", 0, , , System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, , , , True)

            Dim ht As New Dictionary(Of String, Integer)

            ' Existing mappings are reused only when the fill set targets this same table. Their
            ' rows come first, in fill-set order, and ht records each name so the next loop skips
            ' it. A repeated field name makes Add throw, which the Catch below reports.
            If m_oFillSet.RttIdDest = m_oESTab.Id Then


                For i As Integer = 0 To m_oFillSet.Count - 1
                    grdDest.RowCount += 1
                    grdDest.Text(i, CESEnum_GH.eFldname) = m_oFillSet.Item(i).FldName
                    grdDest.Text(i, CESEnum_GH.eExp) = m_oFillSet.Item(i).Expr
                    grdDest.Text(i, CESEnum_GH.eFldId) = m_oFillSet.Item(i).RtfIdDest

                    ht.Add(m_oFillSet.Item(i).FldName, i)
                Next

            End If


            For i As Integer = 0 To m_oESTab.Fields.Count - 1
                Dim fld As ESRtField = m_oESTab.Fields.Item(i)
                ' ht uses the default case-sensitive key comparison, which Option Compare Text
                ' does not affect. Unmapped identity fields get an empty expression; other fields
                ' get the placeholder resource string that the OK button treats as no mapping.
                If Not ht.ContainsKey(fld.Name) Then
                    grdDest.RowCount += 1
                    With fld
                        grdDest.SetRow(grdDest.RowCount - 1, .Name, IIf(.IsIdentity = True, "", ResourceControl.LoadResString(gCore_PubResID + 250)), .Id)
                    End With
                End If
            Next

            m_oExp.Conn(g_newConnState)
            If Not String.IsNullOrEmpty(m_sSourceTables) Then
                m_oExp.setDts(m_sSourceTables)
            End If

            If Not String.IsNullOrEmpty(m_oESTab.RtId) Then
                m_oExp.setRt(m_oESTab.RtId)
            End If
            ' One check covers any error left by Conn, setDts or setRt.
            If m_oExp.ErrNumber <> 0 Then
                Throw New Exception(m_oExp.ErrDescription)
            End If

            ' Every option flag is set to False before any options XML is requested below.
            Dim optExists As CESType_ExpOptionExists
            With optExists
                .hasDT_SysVar_Rep = False
                .hasInputVar = False
                .hasSysVar_Rep = False
                .hasSysVar_User = False
                .hasSysVar_CurrentForm = False
            End With
            m_oExp.expOptionExists = optExists

            Dim oSourceTraderXml As New Xml.XmlDocument
            Dim ele As Xml.XmlElement = Nothing
            Dim OptionsXml As String = ""

            ' Each comma-separated source table gets its own options XML. The root element itself
            ' goes to CreateTreeNode, so each table shows as a top node. An empty result stops
            ' loading through the Catch.
            If Not String.IsNullOrEmpty(m_sSourceTables) Then
                Dim oDts() As String = m_sSourceTables.Split(",")
                For i As Integer = 0 To oDts.Length - 1
                    OptionsXml = m_oExp.GetOptions_DT(oDts(i))
                    If String.IsNullOrEmpty(OptionsXml) Then
                        Throw New Exception(m_oExp.ErrDescription)
                    End If
                    oSourceTraderXml.LoadXml(OptionsXml)
                    If oSourceTraderXml.DocumentElement IsNot Nothing Then
                        CreateTreeNode(oSourceTraderXml.DocumentElement)
                    End If
                Next
            End If

            ' Options for the table's own RtId are skipped for Word templates. Here the root's
            ' children, not the root, become top nodes, and an empty result raises the wrapper's
            ' error number.
            If Not String.IsNullOrEmpty(m_oESTab.RtId) AndAlso Not m_bIsWordTmp Then


                OptionsXml = m_oExp.GetOptions_rtts(m_oESTab.RtId, , )
                If OptionsXml = "" Then
                    Err.Raise(m_oExp.ErrNumber, , m_oExp.ErrDescription)
                End If

                oSourceTraderXml.LoadXml(OptionsXml)

                If oSourceTraderXml.DocumentElement IsNot Nothing Then

                    For Each node As Xml.XmlElement In oSourceTraderXml.DocumentElement.ChildNodes
                        CreateTreeNode(node)
                    Next
                End If
            End If


            Me.tv_Source.Scrollable = True

        Catch ex As Exception
            EchoError(-1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds at most three levels from the element: the element itself, its children and their
    ''' children; deeper elements are ignored. The third AddNode argument names the parent, and the
    ''' top node uses its own prefix-stripped exp2 text for all three arguments.
    ''' </summary>
    Private Sub CreateTreeNode(ByVal node As Xml.XmlElement)
        '创建树形结构
        Dim text As String = node.GetAttribute("exp2").Replace("网络文件名称.", "").Replace("本文件内容.", "")

        Me.tv_Source.AddNode(text, text, text)

        For Each _node As Xml.XmlElement In node.ChildNodes
            Me.tv_Source.AddNode(_node.GetAttribute("exp2"), _node.GetAttribute("text"), text)

            For Each __node As Xml.XmlElement In _node
                Me.tv_Source.AddNode(__node.GetAttribute("exp2"), __node.GetAttribute("text"), _node.GetAttribute("text"))
            Next
        Next

    End Sub

    Private Sub tv_Source_NodeMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tv_Source.NodeMouseDoubleClick
        If tv_Source.CurrentNode Is Nothing Then Exit Sub

        ' Node text that both starts with '[' and ends with ']' is never inserted, so a
        ' double-click on it does nothing. For example, '[X]' is ignored but 'X.[Y]' goes on to
        ' verification.
        If tv_Source.CurrentNode.Text.IndexOf("[") = 0 And tv_Source.CurrentNode.Text.IndexOf("]") = tv_Source.CurrentNode.Text.Length - 1 Then
            Exit Sub
        End If
        Dim type1 As Integer
        Dim Dst As Boolean
        ' The target is the grid's current row. Its hidden id column gives the field whose base
        ' type the expression must match.
        Dim fldId As Integer = CType(grdDest.Text(grdDest.CurrentRowIndex, CESEnum_GH.eFldId), System.Int32)
        type1 = m_oESTab.Fields.ItemById(fldId).BaseType
        Dim baseTyperef As String = ""
        Dim TypeC As Integer = 0
        ' Every '[' is removed for verification only; the cell below receives the node text
        ' unchanged.
        If Not m_oExp.verify(type1, Replace(tv_Source.CurrentNode.Text, "[", ""), baseTyperef, Dst, TypeC) Then
            EchoMsg(m_oExp.ErrDescription)
            Exit Sub
        End If

        grdDest.Text(grdDest.CurrentRowIndex, CESEnum_GH.eExp) = tv_Source.CurrentNode.Text

        ' After a successful insert the selection moves one row down in the same column, except on
        ' the last row, so repeated double-clicks fill fields in order.
        If grdDest.CurrentRowIndex = grdDest.RowCount - 1 Then
            Exit Sub
        End If
        grdDest.CurrentCell = grdDest.Rows(grdDest.CurrentRowIndex + 1).Cells(grdDest.CurrentCell.ColumnIndex)
    End Sub
    
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
        ' Close is called first; Cancel is the DialogResult that ShowAndReturn then returns.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim i As Integer
        Dim fillitem As ESRuleQry_FillItem
        '赋值属性

        m_oOutFillSet.Clear()
        For i = 0 To grdDest.RowCount - 1
            ' Option Compare Text makes this placeholder test case-insensitive. Rows with an empty
            ' expression, as set for identity fields, do not match the placeholder and are still
            ' output with an empty Expr.
            If grdDest.Text(i, CESEnum_GH.eExp) <> ResourceControl.LoadResString(gCore_PubResID + 250) Then
                fillitem = New ESRuleQry_FillItem

                fillitem.FldName = grdDest.Text(i, CESEnum_GH.eFldname)
                fillitem.Expr = grdDest.Text(i, CESEnum_GH.eExp)
                fillitem.RtfIdDest = grdDest.Text(i, CESEnum_GH.eFldId)

                m_oOutFillSet.Add(fillitem)
            End If
        Next

        Me.Close()
        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    Private Sub grdDest_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdDest.CellContentClick
        ' e.ColumnIndex counts from 0, so the expression column, 2 in the enum, is index 1 here.
        If e.ColumnIndex <> CESEnum_GH.eExp - 1 Then
            Exit Sub
        End If
        ' Empty cells, such as unmapped identity fields, are not opened in the editor.
        If grdDest.Text(e.RowIndex, CESEnum_GH.eExp) = "" Then
            Exit Sub
        End If
        Dim oform As frmDgn_Exp = New frmDgn_Exp
        On Error GoTo error1
        Dim rValue As String
        rValue = String.Empty
        ' The placeholder is turned into an empty starting expression for the editor.
        If grdDest.Text(e.RowIndex, CESEnum_GH.eExp) <> ResourceControl.LoadResString(gCore_PubResID + 250) Then
            rValue = grdDest.Text(e.RowIndex, CESEnum_GH.eExp)
        End If
        Dim baseType As Integer
        Dim dataRng As String
        Dim dataType As String

        ' The field type, name, data type and range found by the current row's field id go to the
        ' editor as its base type and caption text.
        Dim FldId As Integer = CType(grdDest.Text(grdDest.CurrentRowIndex, CESEnum_GH.eFldId), System.Int32)
        baseType = m_oESTab.Fields.ItemById(FldId).BaseType
        Dim RttId As String = m_oESTab.RtId
        Dim FieldName As String = m_oESTab.Fields.ItemById(FldId).Name
        dataType = m_oESTab.Fields.ItemById(FldId).DataType
        dataRng = m_oESTab.Fields.ItemById(FldId).DataRng
        Select Case oform.ShowAndReturn(rValue, , , Enum_esExpUseFor.eSrcLookup, _
                                          baseType, m_sSourceTables, RttId, ResourceControl.LoadResString(gCore_ESRule_PubResID + 40) & FieldName & "，数据类型：" & dataType & "，值域：" & dataRng)
            Case Windows.Forms.DialogResult.OK
                ' An empty result from the editor restores the placeholder, so OK leaves the row
                ' out.
                If rValue <> "" Then
                    grdDest.Text(e.RowIndex, CESEnum_GH.eExp) = rValue
                Else
                    grdDest.Text(e.RowIndex, CESEnum_GH.eExp) = ResourceControl.LoadResString(gCore_PubResID + 250)
                End If
        End Select

exit1:
        oform = Nothing
        Exit Sub
' Any runtime error is shown with the form caption, then exit1 drops the editor reference.
error1:
        EchoError(Err.Number, Err.Description, Me.Text)
        Resume exit1
    End Sub

End Class
