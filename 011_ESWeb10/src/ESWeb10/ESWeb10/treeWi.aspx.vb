Imports System.Xml
Imports ESCore

Namespace ESWeb10.ESWeb10
''' <summary>
''' 流程:未发起的， 我提交的、 我跟踪的等
''' </summary>
Public Class getTreeWi
    Inherits ESBasePage
    Dim moXml As New XmlDocument
    Dim moRoot As XmlElement
    Dim msUrl As String
    Dim miTid As Integer
    Dim msType As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("conn") Is Nothing Then
            Response.Write("<TREENODES/>")
            Response.Flush()
            Response.End()
            Response.Close()
            Return
        End If
        If Not IsPostBack Then
            ' Visual Basic treats a missing tid as equal to the empty string, so it becomes 0 just
            ' as a blank one does.
            miTid = CInt(If(Request.QueryString("tid") = "", 0, CInt(Request.QueryString("tid"))))
            msType = Request.QueryString("t")
            Call addGrpMenu()
            If (Not moRoot Is Nothing) Then
                Response.Write(moRoot.OuterXml)
            End If
        End If
    End Sub
    Public Sub addGrpMenu()
        moRoot = moXml.CreateElement("TREENODES")
        Call setGrpMenu(moRoot, msUrl)
    End Sub
    Public Sub setGrpMenu(ByRef root As XmlElement, ByVal url As String)
        Dim i As Integer
        Dim curNode As XmlElement
        Dim ESState As CESEnum_wiState
        Dim theOid As Long
        Dim menuId As String
        Dim menuUnid As String
        Dim menuName As String
        Dim hasGrp As Boolean

        Dim goMenuId As String
        Dim caption As String
        Dim grps As New cMenus()
        Dim menuRp As New cMenuRepo()
        menuRp.Connect(thisConn.m_stateForEsCore3)
        grps = menuRp.GetWiTree(thisConn.m_stateForEsCore3.loginInfo.userId, CESEnum_wiState.esWiStateMy, thisConn.m_stateForEsCore3.loginInfo.agentId, miTid, , "")
        If menuRp.ErrNumber <> 0 Then
            errWindow.ResponseErr(Me, menuRp.ErrNumber, menuRp.ErrDescription)
            Return
        End If
        For i = 0 To grps.Count - 1

            With grps.Item(i)
                ESState = .Menu
                ' Id is split at the first dash and then at the slash into menu id and object id,
                ' so "12/345-x" gives menuId 12 and theOid 345.
                menuUnid = Split(.Id, "-")(0)
                menuId = Split(menuUnid, "/")(0)
                theOid = Split(menuUnid, "/")(1)
                menuName = .Name
                hasGrp = .HasGrp
                caption = menuName & " (" & .MenuPath & ")"
            End With
            If ESState = CESEnum_wiState.esWiStateTodo Then

               
                If msType = "notGrp" Then
                    '创建待办节点
                    '打开待办节点
                    curNode = root
                    goMenuId = "../main/todolist.aspx?tid1=" + CStr(theOid) + "&repref=" & menuId
                    curNode = NewNode(curNode, caption, goMenuId, theOid)

                    '创建分组节点
                    If hasGrp Then
                        NewNode(curNode, IIf(ESState = CESEnum_wiState.esWiStateTodo, "grpNode1", "grpNode2"), menuId & "_" & theOid, theOid)
                    End If
                Else
                    ' Other modes skip the caption and attach only group nodes, directly under the
                    ' root.
                    If hasGrp Then
                        '创建分组节点
                        curNode = root
                        NewNode(curNode, IIf(ESState = CESEnum_wiState.esWiStateTodo, "grpNode1", "grpNode2"), menuId & "_" & theOid, theOid)
                    End If
                End If

            End If
        Next
    End Sub
    Private Function NewNode(ByRef PNode As XmlElement, ByVal text As String, Optional ByVal url As String = "", Optional ByVal tid As String = "") As XmlElement
        Dim oNode As XmlElement = moXml.CreateElement("TREENODE")
        PNode.AppendChild(oNode)
        oNode.SetAttribute("Text", text)
        oNode.SetAttribute("id", tid)
        ' A missing or empty url is written as an empty NavigateUrl attribute; the id attribute
        ' carries the object id.
        If url Is Nothing OrElse url.Length = 0 Then url = ""
        oNode.SetAttribute("NavigateUrl", url)
        Return oNode
    End Function
End Class
End Namespace
