' Exposes report and to-do queries as SOAP web methods, each guarded by a user name and password
' check and answered as an XmlDataDocument. Every public method follows the same order:
' UserHasAuth validates the header credentials and returns Nothing on failure, InitConn binds the
' connection for the requested database, and only then is the matching WsCore query run. The
' connection state is cached in application state under "wsConn", so all requests share one
' connection record whose database name is switched per call.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml

Namespace ESWeb10.ESWeb10
<System.Web.Services.WebService(Namespace:="http://www.dormero.com/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class DataQuery
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Filled from the incoming SOAP header named by each SoapHeader("MyHeader") attribute;
    ''' UserHasAuth reads its User and Password.
    ''' </summary>
    Public MyHeader As New MySoapHeader
    Private m_oWsCore As New WsCore

    <WebMethod(), SoapHeader("MyHeader")> _
    Public Function GetToDoListByLoginName(ByVal db As String, ByVal loginName As String, ByVal outerFields As String, ByVal orderBy As String) As XmlDataDocument
        If Not Me.UserHasAuth() Then
            Return Nothing
        End If
        InitConn(Me.Context, db)
        Return m_oWsCore.GetTodolistByLoginName(loginName, outerFields, orderBy)
    End Function
    <WebMethod(), SoapHeader("MyHeader")> _
    Public Function GetToDoList(ByVal db As String, ByVal queryParams As String, ByVal outerFields As String, ByVal orderBy As String) As XmlDataDocument
        If Not Me.UserHasAuth() Then
            Return Nothing
        End If
        InitConn(Me.Context, db)
        Return m_oWsCore.GetTodolist(queryParams, outerFields, orderBy)
    End Function
    <WebMethod(), SoapHeader("MyHeader")> _
    Public Function GetReportsByName(ByVal db As String, ByVal reportName As String, ByVal queryParams As String, ByVal outerFields As String, ByVal orderBy As String, ByVal perPage As Integer, ByVal page As Integer) As XmlDataDocument
        If Not Me.UserHasAuth() Then
            Return Nothing
        End If
        ' Adds an RtName parameter holding the report name to the parameter XML. With empty
        ' queryParams and report "R1" this yields <Params><Param name="RtName"
        ' value="R1"/></Params>. Otherwise queryParams must be well-formed XML, because LoadXml
        ' throws on bad input, and the new Param is appended under its root element.
        Dim wholeQuery As String = ""
        If String.IsNullOrEmpty(queryParams) Then
            Dim dom As New XmlDocument
            dom.AppendChild(dom.CreateElement("Params"))
            Dim nd As XmlElement
            nd = dom.CreateElement("Param")
            nd.SetAttribute("name", "RtName")
            nd.SetAttribute("value", reportName)
            dom.DocumentElement.AppendChild(nd)
            wholeQuery = dom.OuterXml
        Else
            Dim dom As New XmlDocument
            dom.LoadXml(queryParams)
            Dim nd As XmlElement
            nd = dom.CreateElement("Param")
            nd.SetAttribute("name", "RtName")
            nd.SetAttribute("value", reportName)
            dom.DocumentElement.AppendChild(nd)
            wholeQuery = dom.OuterXml
        End If

        Return GetReports(db, wholeQuery, outerFields, orderBy, perPage, page)
    End Function
    ''' <summary>
    ''' Not a web method; reached through GetReportsByName, yet it repeats the credential check
    ''' before binding the connection.
    ''' </summary>
    Private Function GetReports(ByVal db As String, ByVal queryParams As String, ByVal outerFields As String, ByVal orderBy As String, ByVal perPage As Integer, ByVal page As Integer) As XmlDataDocument
        If Not Me.UserHasAuth() Then
            Return Nothing
        End If
        InitConn(Me.Context, db)
        Return m_oWsCore.GetReports(queryParams, outerFields, orderBy, perPage, page)
    End Function
    <WebMethod(), SoapHeader("MyHeader")> _
    Public Function GetReportData(ByVal db As String, ByVal rcId As String) As XmlDataDocument
        If Not Me.UserHasAuth() Then
            Return Nothing
        End If
        InitConn(Me.Context, db)
        Return m_oWsCore.GetReportData(rcId)
    End Function

    '一个接口，获取用户加入其中的所有模板，对于所有其所在组都具有“加入案件”权限的，则认为它拥有新建权限
    <WebMethod(), SoapHeader("MyHeader")> _
    Public Function GetCanNewCaseTmpListByLoginName(ByVal db As String, ByVal loginName As String) As XmlDataDocument
        If Not Me.UserHasAuth() Then
            Return Nothing
        End If
        InitConn(Me.Context, db)
        Return m_oWsCore.GetCanNewCaseTmplist(loginName)
    End Function

    ''' <summary>
    ''' Reloads the service configuration from the server on every call and checks only the header's
    ''' user name and password.
    ''' </summary>
    Private Function UserHasAuth() As Boolean
        Dim wsConfig As New WebServiceConfig
        wsConfig.LoadFromXml(Me.Server)

        'IP 未验证
        '返回权限是否具备
        Return wsConfig.IsValid(Me.MyHeader.User, Me.MyHeader.Password)
    End Function

    ''' <summary>
    ''' On the first call, builds connection state from the Server and Port settings (port defaults
    ''' to 7777) and stores it in application state. Later calls take the stored state and overwrite
    ''' its db only when the name differs, ignoring case.
    ''' </summary>
    Private Sub InitConn(ByVal context As HttpContext, ByVal db As String)
        Dim thisConn As CESTypeConnState

        If context.Application("wsConn") IsNot Nothing Then
            thisConn = CType(context.Application("wsConn"), CESTypeConnState)
            If String.Compare(db, thisConn.db, True) <> 0 Then
                thisConn.db = db
            End If
        Else
            thisConn = DBHelper.GetConnBeforeLogin(CStr(WebPubFunc.GetSettings("Server", "")), CType(WebPubFunc.GetSettings("Port", "7777"), Integer), db, "")
            context.Application("wsConn") = thisConn
        End If
        ' Must run before any m_oWsCore query so the query reaches the requested database.
        m_oWsCore.SetConn(thisConn)
    End Sub
End Class
End Namespace
