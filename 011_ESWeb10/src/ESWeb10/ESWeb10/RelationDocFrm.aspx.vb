' Shows the relations attached to one document and also acts as a JSON endpoint for adding or
' removing them. When the query carries action=add or action=delete, Page_Load validates docid and
' ids, calls cRelaMgr and writes a JSON result. Response.End in Json then stops the request before
' any grid work. Otherwise, on first load, LoadData fetches the document's cases through
' cRelaMgr.GetRcForDoc and binds them to the grid with the session's style.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports ESWeb10.Resources

Namespace ESWeb10.ESWeb10
Partial Public Class dmRelationFrm
    Inherits ESBasePage
#Region "Variable"
    Private m_iPageIndex As Integer
    Private m_bShowSub As Boolean

    Protected m_iRowNo As Integer = 0

    Dim thisstyle As inc.styleInfo
#End Region


#Region "JSON"
    Private Function ToJson(obj As Object) As String
        Dim ser As New JavaScriptSerializer
        Dim json = ser.Serialize(obj)
        Return json
    End Function

    ''' <summary>
    ''' Clears buffered output so the response holds only the JSON. Response.End ends the request by
    ''' raising ThreadAbortException, so code after a Json or JsonError call does not run.
    ''' </summary>
    Private Sub Json(obj As Object)
        Response.Clear()
        Response.Write(ToJson(obj))
        Response.Flush()
        Response.End()
        Response.Close()
    End Sub

    '返回JSON错误
    Private Sub JsonError(err As Integer, desc As String)
        ' For example, err -1 with desc "X" gives {"result":false,"message":"-1, X"}.
        Dim res = New With {Key .result = False, Key .message = err & ", " & desc}
        Json(res)
    End Sub
#End Region


    '功能：页面初始化相关事件:输出工具栏、视图选择项、初始化相关用户信息
    '-------------------------------------------------------------------
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, res.S00272, True)
            If mRm Is Nothing Then Exit Sub
            Me.Page.DataBind()
            Exit Sub
        End If

        Dim action As String = Request.QueryString("action")
        ' Runs before the grid is built, and on success ends the response inside Json.
        If action = "add" Then
            Add(Request.QueryString("docid"), Request.QueryString("ids"))
        ElseIf action = "delete" Then
            Delete(Request.QueryString("docid"), Request.QueryString("ids"))
        End If

        thisstyle = CType(Session("GridStyleStructure"), inc.styleInfo)
        If Not IsPostBack Then
            '第一次加载时的处理
            If mRm IsNot Nothing Then Me.Page.DataBind() '多语言转换
            LoadData()
        End If
    End Sub

    Protected Sub Add(ByVal docId As String, ByVal ids As String)
        ' docId must be digits only, and ids may contain only digits, commas and the letters r and
        ' c. For example, "12,r3,c4" passes and "12;3" fails.
        If Not Regex.IsMatch(docId, "^[\d]+$") OrElse Not Regex.IsMatch(ids, "^[\d,rc]+$") Then
            JsonError(-1, mRm.GetString("S04001"))
        End If
        Dim mgr As New cRelaMgr()
        mgr.Connect(thisConn.m_stateForEsCore3)
        If Not mgr.AddRcForDoc(docId, ids) Then
            JsonError(mgr.ErrNumber, mgr.ErrDescription)
        End If
        Json(New With {.result = True})
    End Sub


    Private Sub Delete(ByVal docId As String, ByVal ids As String)
        If Not Regex.IsMatch(docId, "^[\d]+$") OrElse Not Regex.IsMatch(ids, "^[\d,rc]+$") Then
            JsonError(-1, mRm.GetString("S04001"))
        End If
        Dim mgr As New cRelaMgr()
        mgr.Connect(thisConn.m_stateForEsCore3)
        If Not mgr.DeleteRcForDoc(docId, ids) Then
            JsonError(mgr.ErrNumber, mgr.ErrDescription)
        End If
        Json(New With {.result = True})
    End Sub


    Protected Sub LoadData()
        Dim docId = Request.QueryString("docid")
        ' XSS过滤
        If Not Regex.IsMatch(docId, "^[\d]+$") Then
            errWindow.errDebug(Me, -1, mRm.GetString("S04001"), True)
        End If
        Dim folderMgr As New cRelaMgr
        Dim oCases As New cRepCases
        Dim oCase As cRepCase

        folderMgr.Connect(thisConn.m_stateForEsCore3)

        oCases = folderMgr.GetRcForDoc(docId)

        Dim datas As New List(Of Object)
        ' A Nothing result from GetRcForDoc just yields an empty grid.
        If oCases IsNot Nothing Then
            For i As Integer = 0 To oCases.Count - 1

                oCase = oCases.Item(i)
                datas.Add(New With {.Id = oCase.Id, .rtId = oCase.RtId, .rtName = oCase.RtName, .Desc = oCase.Desc, .fillDate = oCase.FillDate})

            Next
        End If

        InitGrid()

        ' The grid style is applied before binding.
        dbGrid1.DataSource = datas
        dbGrid1.DataBind()
    End Sub

    Private Sub InitGrid()  'jb342
        With dbGrid1
            publicCls.DataStyleSet(dbGrid1, thisstyle)
            .ItemStyle.BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
            .AlternatingItemStyle.BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
        End With
    End Sub
End Class
End Namespace
