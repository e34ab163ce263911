' Builds a grouping menu tree as TREENODES XML, for a report template or, when flag is 3, for a
' query view. Page_Load checks the flag, rtId and url query values. addGrpMenu then takes a
' recordset from GetTabRs or GetViewRs and passes it to setGrpMenu, which turns each row's column
' values into a path of nested TREENODE elements and shares nodes between rows that start with the
' same values. Each node's NavigateUrl is the given url with the field ids and values of its path
' appended. The XML document, its root and the query object are page fields shared by these
' methods.
Imports System.Xml
Imports ESCore
Imports ES_DocHelperC
Imports CLDBCommon

Namespace ESWeb10.ESWeb10
''' <summary>
''' 获取某租户的菜单树
''' </summary>
Public Class getTreeGrp
    Inherits ESBasePage


    Dim moXml As New XmlDocument
    Dim moRoot As XmlElement
    ''' <summary>
    ''' Flow mode from the flag query value. 0 takes rtId as is; any other value expects rtId and a
    ''' task id joined by an underscore.
    ''' </summary>
    Dim miWithflow As Integer = 0
    Dim mlTaskId As Long = -1
    Dim msRtId As String = ""
    ''' <summary>
    ''' Set when flag is 3. The tree is then read from a query view, and column names are mapped
    ''' through moQry.
    ''' </summary>
    Dim mbIsView As Boolean
    '====================工作流流程使用================
    Private msUrl As String
    Private moQry As cESQry                 '查询
    Private m_oQryRepo As ESQryRepo         '查询仓储
    '======================================
    ''' <summary>
    ''' 添加分组菜单
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '生成菜单树.添加分组下的表信息

        If Session("conn") Is Nothing Then
            Response.Write("<TREENODES/>")
            Response.Flush()
            Response.End()
            Response.Close()
            Return
        End If
        '-------------------------------------------------------------

        If Request.QueryString("flag") Is Nothing Then
            Response.Write("<TREENODES/>")
            Return
        Else
            If Request.QueryString("flag") Is Nothing Then
                Response.Write("<TREENODES/>")
            Else
                If Request.QueryString("url") Is Nothing Then
                    Response.Write("<TREENODES/>")
                    Return
                End If
            End If
        End If


        miWithflow = Request.QueryString("flag")
        ' Flag 3 selects view mode and is otherwise treated as flag 0.
        mbIsView = (miWithflow = 3)
        If (miWithflow = 3) Then miWithflow = 0
        If (miWithflow = 0) Then
            msRtId = Request.QueryString("rtId")
        Else
            ' For example rtId "25_7" gives template 25 and task 7; a value with no underscore
            ' yields an empty tree.
            Dim vSubValue = Split(Request.QueryString("rtId"), "_")
            If (UBound(vSubValue) = 0) Then
                Response.Write("<TREENODES/>")
                Return
            End If
            msRtId = vSubValue(0)
            mlTaskId = vSubValue(1)
        End If
        '===============获取变量
        msUrl = Request.QueryString("url")
        ' A url that fails the check is blanked, which makes the page write the empty tree below
        ' instead of a menu.
        If Not IsNavigableUrl(msUrl) Then msUrl = String.Empty
        '================================
        If Not msRtId = String.Empty And Not msUrl = String.Empty Then
            Call addGrpMenu()
            If (Not moRoot Is Nothing) Then
                Response.Write(moRoot.OuterXml)
            End If
        Else
            Response.Write("<TREENODES/>")
        End If

    End Sub
    ''' <summary>
    ''' 添加分组菜单
    ''' </summary>
    Public Sub addGrpMenu()
        Dim rs As CLDBCommon.IESRecordset
        moRoot = moXml.CreateElement("TREENODES")

        '--------------------------------------------------------
        If Not mbIsView Then
            rs = GetTabRs()
        Else
            rs = GetViewRs()
        End If
        ' With no rows the root stays childless, so Page_Load writes an empty TREENODES element.
        If rs Is Nothing Then Exit Sub
        If rs.rowCount = 0 Then Exit Sub
        Call setGrpMenu(moRoot, rs, msUrl)
    End Sub
    ''' <summary>
    ''' 获取表结构
    ''' </summary>
    Public Function GetTabRs() As CLDBCommon.IESRecordset
        Dim moTabs As New ESRtTables
        Dim oGetData As New cGetData
        ' GetTabs_new_ fills moTabs. If it fails or finds nothing the function returns Nothing;
        ' otherwise only the first table is used to build the group tree.
        If Not GetTabs_new_(Me, moTabs, thisConn, msRtId, mlTaskId) Then
            Exit Function

        End If
        If moTabs.Count = 0 Then
            Exit Function
        End If
        Dim oRtTable As ESRtTable = moTabs(0)
        Dim SQLGrpTables As String = ""

        Dim rs As CLDBCommon.IESRecordset
        oGetData.Connect(thisConn.m_stateForEsCore3)
        rs = oGetData.GetGrpTree(oRtTable, thisConn.m_stateForEsCore3.loginInfo.userId, miWithflow, mlTaskId)

        If oGetData.ErrNumber <> 0 Then
            ' Data layer errors are raised as exceptions to the caller instead of being returned.
            Err.Raise(oGetData.ErrNumber, , oGetData.ErrDescription)
        End If
        If rs Is Nothing Then Exit Function

        If rs.rowCount = 0 Then Exit Function

        If Not rs Is Nothing Then
            Return rs
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' 获取视图的分组信息
    ''' </summary>
    Public Function GetViewRs() As CLDBCommon.IESRecordset
        '构造cESQry
        Dim iRowCount As Integer = 0
        m_oQryRepo = New ESQryRepo
        m_oQryRepo.Connect(thisConn.m_stateForEsCore3)
        ' The query is loaded by the same rtId value, for the logged-in user.
        moQry = m_oQryRepo.GetOne(msRtId, True, thisConn.m_stateForEsCore3.loginInfo.userId, True)
        If m_oQryRepo.ErrNumber <> 0 Then
            Err.Raise(m_oQryRepo.ErrNumber, , m_oQryRepo.ErrDescription)
        End If
        Dim rs As CLDBCommon.IESRecordset = m_oQryRepo.GetData(moQry, iRowCount)
        If rs Is Nothing OrElse rs.rowCount = 0 Then Return Nothing
        If Not rs Is Nothing Then
            Return rs
        End If
        Return Nothing

    End Function

    Public Sub setGrpMenu(ByRef root As XmlElement, ByVal rs As CLDBCommon.IESRecordset, ByVal url As String)
        Dim i As Integer
        Dim sVals As String = ""
        Dim sv As String
        Dim fieldName As String
        '===拼接url中的参数 点击分组节点指定flow中的fldid和val
        Dim fldIds As String
        Dim fldIdArr As String()
        Dim fldValues As String
        Dim iCount As Integer
        Dim hshNodes As Hashtable
        Dim preValues As String
        Dim curNode As XmlElement
        Dim fieldValue As String
        Dim cntFld As Integer = 0
        '-----------------------------------
        '查询视图取列集合
        '-------------------
        Dim sSVColSet As String = ""
        '-------------------------
        '定制表头
        '-------------------
        cntFld = rs.fieldCount
        ReDim fldIdArr(cntFld)
        hshNodes = New Hashtable
        '-------------------
        While Not rs.eof
            sVals = ""
            fldIds = ""
            fldValues = ""
            For i = 0 To cntFld - 1
                fieldValue = rs.fields(i, "")
                If fieldValue.Length = 0 Then Exit For
                preValues = sVals
                sVals = sVals & "|" & fieldValue
                fieldName = rs.fieldName(i)
                If mbIsView Then
                ' In view mode the url carries F plus the field id from the query definition
                ' instead of the recordset column name.
                fieldName = "F" & moQry.Fld(fieldName).FldId.ToString
                End If
                ' Names and values are URL-encoded and each is followed by _$, so node B gets
                ' url&fldId=colA_$colB_$&fldV=A_$B_$.
                fldIds = fldIds & Server.UrlEncode(fieldName) & "_$"
                fldValues = fldValues & Server.UrlEncode(fieldValue) & "_$"
                If Not hshNodes.ContainsKey(sVals) Then
                    '当前节点在hshNodes中不存在

                    If preValues.Length = 0 OrElse Not hshNodes.ContainsKey(preValues) Then
                        curNode = root
                    Else
                        curNode = hshNodes.Item(preValues)
                    End If
                    hshNodes.Add(sVals, NewNode(curNode, fieldValue, url & "&fldId=" & fldIds & "&fldV=" & fldValues))
                End If
                '-------------------
            Next

            '-------------------
            rs.MoveNext()

        End While
    End Sub
    ''' <summary>
    ''' 分组树
    ''' </summary>
    Public Function NewNode(ByRef PNode As XmlElement, ByVal text As String, ByVal url As String) As XmlElement
        Dim oNode As XmlElement = moXml.CreateElement("TREENODE")
        PNode.AppendChild(oNode)
        oNode.SetAttribute("Text", text)
        oNode.SetAttribute("NavigateUrl", url)
        Return oNode
    End Function

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
    End Sub

    Private Shared Function IsNavigableUrl(ByVal url As String) As Boolean
        ' An empty url passes. So does any url whose part before the first slash, backslash,
        ' question mark or hash has no colon, as with a relative path; "page.aspx?x=a:b" passes.
        If String.IsNullOrEmpty(url) Then Return True
        Dim sHead As String = url.Split("/"c, "\"c, "?"c, "#"c)(0)
        If Not sHead.Contains(":") Then Return True
        Dim oUri As Uri = Nothing
        If Uri.TryCreate(url.Trim(), UriKind.Absolute, oUri) Then
            Return oUri.Scheme = Uri.UriSchemeHttp OrElse oUri.Scheme = Uri.UriSchemeHttps
        End If
        Return False
    End Function

End Class
End Namespace
