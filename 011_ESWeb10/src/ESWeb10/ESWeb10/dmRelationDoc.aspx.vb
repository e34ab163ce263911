' Lists the documents related to a document (docid) or to a repcase (rcid), and also serves the
' AJAX actions that change those relations. When the query string has an action, Page_Load checks
' the lock and the id formats, dispatches to Delete, Depend, UnDepend or Add, and each of these
' answers with a JSON object through Json or JsonError. Otherwise LoadData gathers the related
' documents, keyed by relation kind, into anonymous rows for the grid. Before a dependency is
' added, CanSetDependRela walks the existing "be depended" links depth-first with HasDependCircle
' and refuses any link that would close a cycle.
Imports System.Text.RegularExpressions
Imports ESDm
Imports ESCal3

Namespace ESWeb10.ESWeb10
Public Class dmRelationDoc
    Inherits ESBasePage

    Private m_iPageIndex As Integer
    Private m_bShowSub As Boolean
    Protected m_iRowNo As Integer = 0
    ''' <summary>
    ''' Set only for repcase requests. When it is true, action requests return before any relation
    ''' is changed.
    ''' </summary>
    Protected m_bRepCaseLocked As Boolean = False
    Private thisstyle As inc.styleInfo

    Private Function ToJson(ByVal obj As Object) As String
        Dim js = New Web.Script.Serialization.JavaScriptSerializer()
        Dim str = js.Serialize(obj)
        Return str
    End Function

    ''' <summary>
    ''' Response.End stops the rest of the request. A JsonError reached in an action method
    ''' therefore replaces the later success reply, and no code after it runs.
    ''' </summary>
    Private Sub Json(ByVal obj As Object)
        Response.Clear()
        Response.Write(Me.ToJson(obj))
        Response.Flush()
        Response.End()
        Response.Close()
    End Sub

    Private Sub JsonError(ByVal err As Integer, ByVal desc As String)
        ' Failure replies always have result = False and a message of the form "code,
        ' description", for example "-1, <text>".
        Dim f = New With {.result = False, .message = CStr(err) & ", " & desc}
        Me.Json(f)
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, Global.ESWeb10.Resources.res.S00272, True)
            If mRm IsNot Nothing Then
                Me.Page.DataBind()
            End If
            Exit Sub
        End If

        Dim docid = Request.QueryString("docid")
        ' docid takes priority. rcid is read only when docid is missing, and if both are missing
        ' the page does nothing.
        Dim tp = "doc"
        If String.IsNullOrEmpty(docid) Then
            docid = Request.QueryString("rcid")
            tp = "rc"
            If String.IsNullOrEmpty(docid) Then
                Return
            End If
        End If
        If tp = "rc" Then
            m_bRepCaseLocked = CBool(Me.IsRepCaseLocked(docid))
        End If

        If Not String.IsNullOrEmpty(Request.QueryString("action")) Then
            '检测有写权限
            If m_bRepCaseLocked Then
                Return
            End If
            Dim ids = Request.QueryString("ids")
            Dim numberReg = "^[\drc]+$"
            ' The id may hold digits and the letters r and c in either case. ids may hold only
            ' digits and commas, so "12,34," passes while "12;34" is rejected with a JSON error.
            If Not Regex.IsMatch(docid, numberReg, RegexOptions.IgnoreCase) OrElse Not Regex.IsMatch(ids, "^[\d,]+$") Then
                Me.JsonError(-1, mRm.GetString("S04001"))
                Exit Sub
            End If
            Select Case Request.QueryString("action")
                Case "delete"
                    Me.Delete(docid, tp, ids)
                Case "dep"
                    Me.Depend(docid, tp, ids)
                Case "undep"
                    Me.UnDepend(docid, tp, ids)
                Case "add"
                    Dim tp2 = Request.QueryString("type")
                    Me.Add(docid, tp, ids, tp2)
                    ' This Return has the same effect as the Exit Sub below. Each action method
                    ' has already ended the response.
                    Return
            End Select
            Exit Sub
        End If

        ' The grid style is read only on the listing path, because action requests have ended
        ' before this point.
        Me.thisstyle = CType(Session("GridStyleStructure"), inc.styleInfo)
        If Not IsPostBack Then
            If mRm IsNot Nothing Then
                Me.Page.DataBind()
            End If
            Call LoadData(docid, tp)
        End If
    End Sub

    Private Sub Delete(ByVal sId As String, ByVal sType As String, ByVal ids As String)
        Dim iDocIds() As String = ids.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)

        Dim errtext As String = ""
        Dim ra As New cRelaMgr
        ra.Connect(thisConn.m_stateForEsCore3, "", "")
        If sType = "rc" Then
            ' The full comma list is passed through unchanged. For a document the id is converted
            ' with CInt, which the regex above allows only for purely numeric values.
            If Not ra.DeleteDocForRc(sId, ids) Then
                Me.JsonError(ra.ErrNumber, ra.ErrDescription)
            End If
        Else
            If Not ra.DeleteDocForDoc(CInt(sId), ids) Then
                Me.JsonError(ra.ErrNumber, ra.ErrDescription)
            End If
        End If

        Me.Json(New With {.result = True})
    End Sub

    Private Function IsRepCaseLocked(ByVal rcId As String) As Object
        Dim r As New cRepCaseRepo
        r.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim oRc As cRepCase = r.GetOne(rcId)
        ' The result is typed Object, and Page_Load converts it with CBool.
        Return oRc.Locked
    End Function

    Private Sub Add(ByVal sId As String, ByVal sType As String, ByVal ids As String, ByVal type As String)
        Dim ra As New cRelaMgr
        ra.Connect(thisConn.m_stateForEsCore3, "", "")
        If sType = "rc" Then
            ' Leading and trailing commas are trimmed, so "12,34," is sent as "12,34".
            If Not ra.AddDocForRc(sId, ids.Trim(","c)) Then
                Me.JsonError(ra.ErrNumber, ra.ErrDescription)
            End If
        Else
            ' Type "1" is checked for cycles before the relation is added. Any type value is
            ' converted with CInt and passed as the relation kind.
            If type = "1" Then
                Dim message As String
                If Not CanSetDependRela(CInt(sId), ids.Trim(","c), message) Then
                    JsonError(-1, message)
                End If
            End If
            If Not ra.AddDocForDoc(CInt(sId), ids.Trim(","c), CInt(type)) Then
                Me.JsonError(ra.ErrNumber, ra.ErrDescription)
            End If
        End If

        Me.Json(New With {.result = True})
    End Sub

#Region "设置关联关系时，循环关联判断"
    ''' <summary>
    ''' 判断是否能设置依赖关系
    ''' </summary>
    ''' <param name="deId">检查依赖关系开始start id</param>
    ''' <param name="beDepIds">被依赖ids</param>
    ''' <param name="message">提示信息</param>
    Private Function CanSetDependRela(ByVal deId As Integer, ByVal beDepIds As String, Optional ByRef message As String = "") As Boolean
        'bedepIds=123,123,
        Dim ids = beDepIds.Split(","c)
        ' A fresh stack seeded with deId is used for each candidate, so one check never sees the
        ' path left by another. For example, with deId 5 and ids "7", the check finds a cycle if 5
        ' is reachable from 7 through GetAllBeDepended.
        Dim stack As New Stack
        Dim i As Integer
        Dim d1, d2 As DmDoc
        ' Callers trim the commas first, so Split yields no empty entry for CInt to fail on.
        For i = 0 To UBound(ids)
            stack.Clear()
            stack.Push(deId)
            If HasDependCircle(stack, CInt(ids(i))) Then
                d1 = New DmDoc(thisConn.m_stateForEsCore3, "")
                d2 = New DmDoc(thisConn.m_stateForEsCore3, "")
                d1.GetOne(deId, False)
                d2.GetOne(CInt(ids(i)), False)
                ' The message is built from the names of the two documents involved. It is
                ' returned through the ByRef parameter.
                message = (New CesError).GetErrMsg(mRm.GetString("S04100"), d1.docName, d2.docName)
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' 判断是否有循环依赖
    ''' </summary>
    ''' <param name="dependStack">要循环依赖的id栈</param>
    ''' <param name="beDependDocId">被依赖的id</param>
    Private Function HasDependCircle(ByRef dependStack As Stack, beDependDocId As Integer) As Boolean
        dependStack.Contains(beDependDocId)
        ' The stack holds the current path from the starting document. Meeting any id already on
        ' it means the new link would close a loop.
        If dependStack.Contains(beDependDocId) Then
            Return True
        End If
        dependStack.Push(beDependDocId)
        Dim library As DmDocs = New DmDocs(thisConn.m_stateForEsCore3, "", False)
        ' Recursion follows every document that GetAllBeDepended returns for the current id,
        ' depth-first.
        library.GetAllBeDepended(beDependDocId, False)
        For Each doc In library.List
            If HasDependCircle(dependStack, doc.docId) Then
                Return True
            End If
        Next
        library = Nothing
        ' Pops on backtrack, so a document reached by two separate branches is not mistaken for a
        ' cycle. On a True result the stack is left as it is, and the caller clears it.
        dependStack.Pop()
        Return False
    End Function
#End Region

    Private Sub UnDepend(ByVal sId As String, ByVal sType As String, ByVal ids As String)
        Dim ra As New cRelaMgr
        ra.Connect(thisConn.m_stateForEsCore3, "", "")
        ' Only documents have dependencies. For a repcase this still replies with success and
        ' changes nothing.
        If sType = "doc" Then
            If Not ra.DeleteDependedForDoc(CInt(sId), ids) Then
                Me.JsonError(ra.ErrNumber, ra.ErrDescription)
            End If

        End If
        Me.Json(New With {.result = True})
    End Sub

    Private Sub Depend(ByVal sId As String, ByVal sType As String, ByVal ids As String)
        Dim ra As New cRelaMgr
        ra.Connect(thisConn.m_stateForEsCore3, "", "")
        If sType = "doc" Then
            Dim message As String
            ' The cycle check uses the trimmed list, while setDependedForDoc receives ids exactly
            ' as sent.
            If Not CanSetDependRela(CInt(sId), ids.Trim(","c), message) Then
                JsonError(-1, message)
            End If
            If Not ra.setDependedForDoc(CInt(sId), ids) Then
                Me.JsonError(ra.ErrNumber, ra.ErrDescription)
            End If
        End If
        Me.Json(New With {.result = True})
    End Sub

    Protected Sub LoadData(ByVal sId As String, ByVal sType As String)
        ' One DmDocs object is reused for several queries. Each result list is copied into a new
        ' List before the next query, so the entries already stored are kept.
        Dim dmDocLibrary = New DmDocs(thisConn.m_stateForEsCore3, "", True)
        Dim dicLibraries As New Dictionary(Of String, List(Of DmDoc)) 'key=类型
        If sType = "rc" Then
            If Not dmDocLibrary.GetAllLinkToRc(sId, False) Then
                errWindow.errDebug(Me, dmDocLibrary.ErrNumber, dmDocLibrary.ErrDescription, True)
                Exit Sub
            End If
            ' The empty key marks plain links. Only these rows get canDelete.
            dicLibraries.Add("", New List(Of DmDoc)(dmDocLibrary.List))
        Else
            If Not dmDocLibrary.GetAllBeLinked(CInt(sId), False) Then
                errWindow.errDebug(Me, dmDocLibrary.ErrNumber, dmDocLibrary.ErrDescription, True)
                Exit Sub
            End If
            dicLibraries.Add("", New List(Of DmDoc)(dmDocLibrary.List))
            If Not dmDocLibrary.GetAllBeDepended(CInt(sId), False) Then
                errWindow.errDebug(Me, dmDocLibrary.ErrNumber, dmDocLibrary.ErrDescription, True)
                Exit Sub
            End If
            ' "-->" marks documents returned by GetAllBeDepended, and only these rows get
            ' canDepend. "<--" marks those from GetAllDepend.
            dicLibraries.Add("-->", New List(Of DmDoc)(dmDocLibrary.List))
            If Not dmDocLibrary.GetAllDepend(CInt(sId), False) Then
                errWindow.errDebug(Me, dmDocLibrary.ErrNumber, dmDocLibrary.ErrDescription, True)
                Exit Sub
            End If
            dicLibraries.Add("<--", New List(Of DmDoc)(dmDocLibrary.List))
        End If

        Dim datas As New List(Of Object)
        Dim key As String
        Dim doc As DmDoc
        For Each key In dicLibraries.Keys
            For Each doc In dicLibraries(key)
                ' chkOut is empty unless the document is checked out. It then shows one of two
                ' strings, depending on whether the current login user holds the checkout.
                datas.Add(New With {.id = doc.docId, .flag = key, .docName = doc.docName, .fn = doc.filenameUser, .caxName = "", _
                                    .rev = doc.revision, .chkOut = IIf(doc.state = CESENUM_DMDOC_STATE.kDmDocStateCheckedout, _
                                                                           IIf(doc.checkoutById = thisConn.m_stateForEsCore3.loginInfo.userId, mRm.GetString("S04097"), mRm.GetString("S04098")), _
                                                                           ""), .lastOpTime = doc.lastOperateTime, .path = doc.pathName, .canDelete = (key = ""), .canDepend = (key = "-->")})
            Next
        Next

        Me.InitGrid()
        Me.dbGrid1.DataSource = datas
        Me.dbGrid1.DataBind()
    End Sub

    Private Sub InitGrid()
        With Me.dbGrid1
            publicCls.DataStyleSet(Me.dbGrid1, Me.thisstyle)
            .ItemStyle.BackColor = System.Drawing.Color.FromName(Me.thisstyle.turnColor1)
            .AlternatingItemStyle.BackColor = System.Drawing.Color.FromName(Me.thisstyle.turnColor2)
        End With
    End Sub

End Class
End Namespace
