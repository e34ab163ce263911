Imports System.Xml
Imports CLDBCommon
Imports ESCore

Namespace ESWeb10.ESWeb10
''' <summary>
''' 目录下挂载的属性
''' </summary>
Public Class getTreeProp
    Inherits ESBasePage

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Dim moXml As New XmlDocument
    Dim moRoot As XmlElement
    Dim msUrl As String
    Dim miTid As Integer
    
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim bHasErr As Boolean
        Dim hsh As New Hashtable
        Dim ESState As CESEnum_wiState
        Dim theOid As Long
        Dim errDesc As String
        Dim retVal As String = "{isOk:false,errNum:-2,errMsg:'error'}"
        Dim menuUnid As String
        Dim menuId As String
        Dim menuName As String
        Dim url As String
        Dim firstMenu As String
        Dim goMenuId As String = ""
        If Session("conn") Is Nothing Then
            errWindow.ResponseErr(Me, -120, mRm.GetString("S00272"))
        End If

        url = ""
        ' tid is read from the request with surrounding blanks removed; a missing or blank value
        ' gives 0.
        miTid = CInt(If(If(Request("tid"), "").Trim() = "", 0, CInt(Request("tid").Trim())))
        Dim menuRp As New cMenuRepo()
        menuRp.Connect(thisConn.m_stateForEsCore3)
        Dim grps As New cMenus()
        If thisConn.m_oUserOption.ShowTodo Then
            grps = menuRp.GetWiTree(thisConn.m_stateForEsCore3.loginInfo.userId, CESEnum_wiState.esWiStateTodo, thisConn.m_stateForEsCore3.loginInfo.agentId, miTid, , "")
            If menuRp.ErrNumber <> 0 Then
                errWindow.ResponseErr(Me, menuRp.ErrNumber, menuRp.ErrDescription)
            End If
        End If
        '1、 先看有无待办任务
        firstMenu = ""
        For i = 0 To grps.Count - 1
            With grps.Item(i)
                ESState = .Menu
                menuUnid = Split(.Id, "-")(0)
                menuId = Split(menuUnid, "/")(0)
                theOid = Split(menuUnid, "/")(1)
                menuName = .Name
                bHasErr = .HasGrp
                errDesc = menuName & " (" & .MenuPath & ")"
                firstMenu = errDesc
                goMenuId = "../main/todolist.aspx?tid1=" + CStr(theOid) + "&repref=" & menuId
            End With
        Next
        '2、 再看有无已办任务
        If thisConn.m_oUserOption.ShowDoneWi Then
            grps = New cMenus()
            menuRp.Connect(thisConn.m_stateForEsCore3)
            grps = menuRp.GetWiTree(thisConn.m_stateForEsCore3.loginInfo.userId, CESEnum_wiState.esWiStateDone, thisConn.m_stateForEsCore3.loginInfo.agentId, miTid, , "")
            If menuRp.ErrNumber <> 0 Then
                errWindow.ResponseErr(Me, menuRp.ErrNumber, menuRp.ErrDescription)
                Return
            End If
        End If
        If grps.Count > 0 Then
            With grps.Item(0)
                ' textComp is Path, an underscore, Name, then the menu path in parentheses.
                url = .Path & "_" & .Name & " (" & .MenuPath & ")"
            End With
        End If
        If firstMenu = "" Then
            firstMenu = "empty"
            goMenuId = "empty"
        End If
        hsh.Add("isOk", True)
        hsh.Add("text", firstMenu)
        hsh.Add("textComp", url)
        hsh.Add("url", goMenuId)
        retVal = JsonTools.toJson(hsh)
        Response.AppendHeader("xh-id", inc.mainfunc.getXHID(Me.Request.Headers))
        Response.Write(retVal)
        Response.Flush()
        Response.End()
        Response.Close()
    End Sub
End Class
End Namespace
