' Shows one document's dependency structure as a diagram of boxes and arrows and lets the user add
' documents, draw and delete dependency links, and save them. The constructor is not involved:
' ShowAndReturn stores the document id, Load calls Init, and Init reads the document's dependency
' tree and lays it out on UoGraphic. Toolbar buttons and canvas clicks then build two pending
' comma lists, one of links to add and one to delete. Save first walks the diagram from the root
' and rejects any cycle, then passes both lists to updateDepend. Option Compare Text makes every
' "=" string comparison here case-insensitive.
Option Compare Text

Imports ESDm

Public Class frmDm_DependStru
    Inherits BaseDialogForm

#Region "属性"
    ''' <summary>
    ''' Every shape box is drawn 120 wide and 20 high.
    ''' </summary>
    Private m_iShapeWidth As Integer = 120, m_iShapeWidthhight As Integer = 20

    ''' <summary>
    ''' Sibling boxes are staggered by these offsets per index, so the third child sits 130 right
    ''' and 80 down from the first.
    ''' </summary>
    Private m_iStepX As Integer = 65, m_iStepY As Integer = 40
    ''' <summary>
    ''' Vertical gap between a parent's row and its children's row.
    ''' </summary>
    Private m_iSepteLength As Integer = 120
    Private m_iShape As Integer = 2
    ''' <summary>
    ''' Decides what a canvas click means: False places the next queued document, True picks link
    ''' endpoints.
    ''' </summary>
    Private m_bLine As Boolean
    ''' <summary>
    ''' Line style for all links; with style 0 a link from a shape to itself is refused.
    ''' </summary>
    Private m_iLStyle As Integer = 0
    ''' <summary>
    ''' Only links read from the database use this colour; links the user draws are blue.
    ''' </summary>
    Private m_iColor As Color = Color.Green


    ''' <summary>
    ''' Key of the first shape picked in line mode; empty means no start shape has been chosen yet.
    ''' </summary>
    Private m_sYSelectS As String
    Private m_sCSelectS As String
    Private m_iDocId As Integer
    ''' <summary>
    ''' Pending links to add, each stored as a "start,end" pair inside one comma list.
    ''' </summary>
    Private m_sDependDBStr As String = ""
    Private m_oDoc As DmDoc
    Private m_oDependTree As DTreeNode
    ''' <summary>
    ''' Document trees chosen with the add button wait here, and each canvas click places the oldest
    ''' one.
    ''' </summary>
    Private m_arrTempDependTree As Queue(Of DTreeNode) = New Queue(Of DTreeNode)
    ''' <summary>
    ''' Pending links to remove, stored in the same "start,end" pair form as the add list.
    ''' </summary>
    Private m_sDelDependDBStr As String = ""
#End Region


#Region "共有函数"
    ''' <summary>
    ''' The id must be stored before ShowDialog, because the Load handler reads it.
    ''' </summary>
    Public Function ShowAndReturn(ByVal docId As Integer) As DialogResult
        m_iDocId = docId
        Dim tmpResult As DialogResult = Me.ShowDialog()
        If tmpResult = Windows.Forms.DialogResult.OK Then

        End If
        Return tmpResult
    End Function

    Private Sub frmDm_DependStru_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Call Init(m_iDocId)
        Catch ex As Exception
            Call EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
#End Region

    Private Sub tspButAddNewNode_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspButAddNewNode.Click
        Try
            Dim sel_result As String = ""
            Dim selForm As New frmDm_SelectDoc
            Dim ret As DialogResult = selForm.ShowAndReturn(sel_result)
            If ret <> Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If
            ' Ids come back comma separated, and CInt throws on a non-numeric id, which the Catch
            ' reports. A failed GetOne stops the loop, but trees already queued stay queued.
            Dim selArray() As String = sel_result.Split(","c)
            Dim childDepend As DTreeNode
            Dim oThisDoc As New DmDoc(gModule.g_newConnState, "")
            Dim pId As String
            For i As Integer = 0 To selArray.Length - 1
                If oThisDoc.GetOne(CInt(selArray(i)), False) = False Then
                    Call EchoError(oThisDoc)
                    Exit Sub
                End If
                childDepend = New DTreeNode
                pId = ""
                oThisDoc.readDependStru(childDepend, pId)
                m_arrTempDependTree.Enqueue(childDepend)
            Next
            ' Leaves line mode so the next click places a queued tree instead of picking an
            ' endpoint.
            m_bLine = False

        Catch ex As Exception
            Call EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Private Sub tspButAddLine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tspButAddLine.Click
        Try
            Call AddLine()
        Catch ex As Exception
            Call EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Sub

    Private Sub tspButSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tspButSave.Click
        Try
            Dim stack As Stack(Of String) = New Stack(Of String)
            Dim dependStr As String = ""

            ' The search starts at the root document's shape, so only links reachable from it are
            ' checked. Nothing is written unless no cycle is found.
            If Not HaveCircles(stack, CStr(m_iDocId), dependStr) Then
                If dependStr.EndsWith(",") Then dependStr = dependStr.Substring(0, dependStr.Length - 1)
                ' Deletions and additions are sent in one call, and the dialog closes with OK only
                ' if it succeeds.
                If Not m_oDoc.updateDepend(m_sDelDependDBStr, m_sDependDBStr) Then
                    Call EchoError(m_oDoc)
                    Exit Sub
                End If
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            Else
                Call EchoMsg(ResourceControl.LoadResString(ConstMsgCommon.CONST_FUNCRET_MOD_CODE_346, ConstMsg.CONST_MSG_DOC_DEPENDCIRCLE))
            End If
        Catch ex As Exception
            Call EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Private Sub tspButDel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspButDel.Click
        Try
            Call DelNode()
        Catch ex As Exception
            Call EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Sub

    Private Sub uoGraphic_eventMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs) Handles UoGraphic.EventMouseDown
        Dim x As Integer = e.X, y As Integer = e.Y
        Try
            If m_bLine = False Then
                If m_arrTempDependTree.Count > 0 Then
                    Dim node As DTreeNode = m_arrTempDependTree.Dequeue
                    ' Shape keys are document ids, so a document already on the canvas is reported
                    ' and dropped from the queue rather than drawn twice.
                    If UoGraphic.Shapes.Contains(CType(node.id, String)) = True Then
                        Call EchoMsg(GetErrMsg(ResourceControl.LoadResString(ConstMsgCommon.CONST_FUNCRET_MOD_CODE_348, ConstMsg.CONST_MSG_DOC_EXESTTINGDOCNODE), node.name))
                        node = Nothing
                    Else
                        Call DrawStru(x, y, node)
                        node = Nothing
                    End If
                End If
                Exit Sub
            Else
                If CStr(UoGraphic.CurrentS) <> "" Then
                    If m_sYSelectS <> "" Then
                        m_sCSelectS = UoGraphic.CurrentS
                        ' Clicking the start shape again with style 0 clears only the second pick,
                        ' so the first selection remains.
                        If m_sCSelectS = m_sYSelectS And m_iLStyle = 0 Then
                            m_sCSelectS = ""
                            Exit Sub
                        End If
                        ' Refuses a link if the reverse link, from this shape back to the start
                        ' shape, already exists.
                        If UoGraphic.Lines.Contains(UoGraphic.CurrentS & "<=" & m_sYSelectS) Then
                            Call EchoMsg(GetErrMsg(ResourceControl.LoadResString(ConstMsgCommon.CONST_FUNCRET_MOD_CODE_349, ConstMsg.CONST_MSG_DOC_EXESTDOCSRELATION), CType(UoGraphic.Shapes(m_sYSelectS), CShape).Text, CType(UoGraphic.Shapes(UoGraphic.CurrentS), CShape).Text), _
                               ResourceControl.LoadResString(ConstMsg.CONST_MSG_TITLE_INFOR, ConstMsg.CONST_MSG_DOC_DEONDREFLECT))
                            Exit Sub
                        End If
                        Dim tmpS As String
                        ' The new link's key is "start<=end", and an empty return means the
                        ' control did not add it.
                        tmpS = UoGraphic.AddLine(m_sYSelectS, UoGraphic.CurrentS, m_iLStyle, Color.Blue, m_sYSelectS + "<=" + UoGraphic.CurrentS, 3)
                        If tmpS <> "" Then
                            ' Line mode ends only after a link is really added, so a failed
                            ' attempt lets the user try another end shape.
                            m_bLine = False
                            UoGraphic.IsLine = False
                        End If

                        ' The separator becomes a comma before the key is listed, so "12<=34" is stored
                        ' as the pair "12,34" that updateDepend reads.
                        PubFunc.AppItemToList(tmpS.Replace("<=", ","), m_sDependDBStr, ",", False)
                        m_sYSelectS = ""
                    Else
                        m_sYSelectS = UoGraphic.CurrentS
                    End If
                End If
            End If
        Catch ex As Exception
            Call EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Sub

    Private Sub uoGraphic_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles UoGraphic.KeyDown
        If e.KeyCode = Keys.Delete Then
            Call DelNode()
        End If
    End Sub

#Region "私有函数"
    ''' <summary>
    ''' The root box is placed at (100, 50). If the document cannot be loaded, the error is shown
    ''' and the canvas stays empty.
    ''' </summary>
    Private Sub Init(ByVal docId As Integer)
        m_oDoc = New DmDoc(gModule.g_newConnState, "")
        If m_oDoc.GetOne(docId, False) = False Then
            Call EchoError(m_oDoc)
            Exit Sub
        End If
        Dim bX As Integer, bY As Integer
        Dim dependTree As DTreeNode
        Dim pId As String = ""
        m_oDependTree = New DTreeNode
        m_oDoc.readDependStru(m_oDependTree, pId)
        bX = 100
        bY = 50
        dependTree = m_oDependTree
        Call DrawStru(bX, bY, dependTree)
        dependTree = Nothing
    End Sub

    ''' <summary>
    ''' Depth-first search over the links, where the stack holds the current path. Example: with
    ''' links 1&lt;=2 and 2&lt;=1, the search pushes 1, follows to 2, pushes 2, then reaches 1,
    ''' which is already on the stack, so it returns True.
    ''' </summary>
    Private Function HaveCircles(ByRef s As Stack(Of String), ByVal key As String, ByRef dependStr As String) As Boolean
        Dim retFlag As Boolean
        Dim curShape As CShape = CType(UoGraphic.Shapes(key), CShape)
        If s.Contains(key) Then
            retFlag = True
        Else
            s.Push(key)
            If curShape.Lines <> "" Then
                Dim lineArr() As String = curShape.Lines.Split(","c)
                Dim cLine As CLine
                For i As Integer = 0 To UBound(lineArr)
                    cLine = CType(UoGraphic.Lines(lineArr(i)), CLine)
                    ' Links that end at this shape are skipped, so the walk only follows links
                    ' leading away from it.
                    If cLine.EndKey = key Then Continue For
                    If Not CheckDependInDependStr(dependStr, key & "->" & cLine.EndKey) Then
                        dependStr = dependStr & key & "->" & cLine.EndKey & ","
                    End If
                    retFlag = HaveCircles(s, cLine.EndKey, dependStr)
                    If retFlag Then Exit For
                Next i
            End If
            ' Popping while backtracking keeps the stack equal to the current path. With 1->2,
            ' 1->3, 2->4 and 3->4, shape 4 is reached twice and is not reported as a cycle.
            If Not retFlag Then s.Pop()
        End If
        Return retFlag
    End Function

    ''' <summary>
    ''' Draws a tree at the given point; a Nothing tree only redraws the canvas.
    ''' </summary>
    Private Sub DrawStru(ByVal bX As Single, ByVal bY As Single, ByVal dependTree As DTreeNode)
        If dependTree Is Nothing Then
            UoGraphic.DrawAll()
            Exit Sub
        End If
        If UoGraphic.Shapes.Contains(CType(dependTree.id, String)) = False Then
            Call NewShape(CType(dependTree.id, String), dependTree.name, CInt(bX), CInt(bY))
            ' Only a newly drawn root moves its children down; for example, a root at (100, 50)
            ' puts its children's row at y 170.
            bY = bY + m_iSepteLength
        End If
        Call DrawChildren(dependTree, CInt(bX), CInt(bY), m_iStepX)
        UoGraphic.DrawAll()
    End Sub

    Private Sub AddLine()
        m_bLine = True
        UoGraphic.IsLine = True
        UoGraphic.SetNewShapeOrLine("添加依存")
    End Sub

    Private Sub DelNode()
        Try
            If UoGraphic.CurrentL <> "" Then
                ' Answering No here cancels the whole delete, including any selected shape.
                If MsgBox(ResourceControl.LoadResString(ConstMsg.CONST_MSG_COMMON_SUREDELETE, ConstMsg.CONST_MSG_ITEM_LINE), MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Question, ResourceControl.LoadResString(ConstMsg.CONST_MSG_TITLE_QUESTION)) = MsgBoxResult.No Then
                    Exit Sub
                End If
                PubFunc.AppItemToList(UoGraphic.CurrentL.Replace("<=", ","), m_sDelDependDBStr, ",", False)
                UoGraphic.RemoveLine(UoGraphic.CurrentL)
            End If
            If UoGraphic.CurrentS <> "" Then
                ' The root document's shape can never be removed.
                If UoGraphic.CurrentS = CStr(m_iDocId) Then
                    Call EchoMsg(ResourceControl.LoadResString(ConstMsg.CONST_MSG_DOC_CANTDELETEROOT, ConstMsg.CONST_MSG_TITLE_WARNING))
                    Exit Sub
                End If
                If MsgBox(ResourceControl.LoadResString(ConstMsg.CONST_MSG_COMMON_SUREDELETE, ConstMsg.CONST_MSG_ITEM_DOCNODE) & vbCrLf & ResourceControl.LoadResString(ConstMsg.CONST_MSG_DOC_NODELINEALSO, ConstMsg.CONST_MSG_ITEM_DOCINFORMATION), MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Question, ResourceControl.LoadResString(ConstMsg.CONST_MSG_TITLE_QUESTION)) = MsgBoxResult.No Then
                    Exit Sub
                End If
                Dim delShape As CShape = CType(UoGraphic.Shapes(UoGraphic.CurrentS), CShape)
                ' Every link attached to the shape is queued for deletion, whichever end it
                ' touches, because removing the shape also removes them from the diagram.
                If delShape.Lines <> "" Then
                    For Each lineKey As String In delShape.Lines.Split(","c)
                        PubFunc.AppItemToList(lineKey.Replace("<=", ","), m_sDelDependDBStr, ",", False)
                    Next
                End If
                UoGraphic.RemoveShape(UoGraphic.CurrentS)
            End If
            m_bLine = False
            UoGraphic.IsLine = False
        Catch ex As Exception
            Call EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Sub

    Private Sub NewShape(ByVal key As String, ByVal text As String, ByVal pX As Integer, ByVal pY As Integer)
        Dim tmpShape As New CShape
        With tmpShape
            .Key = key
            .Text = text
            .Style = m_iShape
            .Add(pX, pY, UoGraphic, (New PictureBox).CreateGraphics, m_iShapeWidth, m_iShapeWidthhight)
        End With
        UoGraphic.Shapes.Add(tmpShape, tmpShape.Key)
    End Sub

    ''' <summary>
    ''' Each child is boxed at most once, but a link from the parent is added for every child.
    ''' Example: at (100, 170), children 0, 1 and 2 go to (100, 170), (165, 210) and (230, 250).
    ''' </summary>
    Private Sub DrawChildren(ByVal tree As DTreeNode, ByVal bX As Integer, ByVal bY As Integer, ByVal stepLength As Integer)
        For index As Integer = 0 To tree.Children.Count - 1
            If UoGraphic.Shapes.Contains(CType(tree.Children(index).id, String)) = False Then
                Call NewShape(CType(tree.Children(index).id, String), tree.Children(index).name, bX + index * m_iStepX, bY + index * m_iStepY)
            End If
            Call NewLine(CType(tree.id, String), CType(tree.Children(index).id, String))
        Next

        For index As Integer = 0 To tree.Children.Count - 1
            ' Each child's own children start back at the same x, 120 lower, and are not shifted
            ' by the child's index.
            Call DrawChildren(tree.Children(index), bX, bY + m_iSepteLength, stepLength)
        Next
    End Sub

    Private Sub NewLine(ByVal beginK As String, ByVal endK As String)
        ' The key puts the parent first and the child second, matching the "start<=end" form of
        ' user-drawn links.
        UoGraphic.AddLine(beginK, endK, m_iLStyle, m_iColor, beginK & "<=" & endK, 3)
    End Sub

    Public Function Lines(ByVal key As String) As CLine
        Return CType(UoGraphic.Lines(key), CLine)
    End Function

    ''' <summary>
    ''' Expects the list to end with a trailing comma, as HaveCircles builds it, and strips that
    ''' comma before splitting.
    ''' </summary>
    Private Shared Function CheckDependInDependStr(ByVal dependStr As String, ByVal line As String) As Boolean
        If dependStr = "" Then Return False
        Dim parts() As String = Split(dependStr.Substring(0, dependStr.Length - 1), ",")
        For i As Integer = 0 To UBound(parts)
            ' Matches only whole "a->b" entries, so "1->2" does not match "11->22".
            If parts(i) = line Then
                Return True
            End If
        Next i
        Return False
    End Function

#End Region
End Class
