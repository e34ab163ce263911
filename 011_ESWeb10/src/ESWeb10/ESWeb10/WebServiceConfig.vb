' Loads the web-service switch and the user/password list from WebServiceConfig.xml and checks
' credentials against them. The public LoadFromXml must run before IsValid. It maps the file path
' and hands it to the private overload, which resets the state and then reads the root's
' enableWebService, Security's enableUserAuthentication, and the children of Security/Users.
' Failures surface as exceptions whose messages come from resource strings.
Imports System.Web
Imports System.Xml

Namespace ESWeb10.ESWeb10
''' <summary>
''' 用于读取webServiceConfig.xml文件信息
''' </summary>
''' <remarks></remarks>
Public Class WebServiceConfig
    Private m_bEnableWebService As Boolean = False
    Private m_bEnableUserAuthentication As Boolean = True
    ''' <summary>
    ''' Keys are lower-cased user names and values are passwords, so names match case-insensitively
    ''' while passwords must match exactly.
    ''' </summary>
    Private m_oUsers As New Collections.Hashtable
    Private m_oRm As System.Resources.ResourceManager = Resources.res.ResourceManager


    Public Sub LoadFromXml(ByVal server As HttpServerUtility)
        Dim xmlPath As String = "WebServiceConfig.xml"
        ' A relative MapPath path is resolved against the path of the current request.
        Dim path As String = server.MapPath(xmlPath)
        LoadFromXml(path)
    End Sub

    Public Function IsValid(ByVal name As String, ByVal password As String) As Boolean
        ' A disabled service always throws, even when authentication is switched off.
        If Not m_bEnableWebService Then Throw New Exception(m_oRm.GetString("S02100"))
        If Not m_bEnableUserAuthentication Then Return True
        ' An unknown user and a wrong password raise the same S02103 message.
        If Not m_oUsers.ContainsKey(name.ToLower) Then Throw New Exception(m_oRm.GetString("S02103"))
        If Not CType(m_oUsers.Item(name.ToLower), String).Equals(password) Then Throw New Exception(m_oRm.GetString("S02103"))

        Return True
    End Function

    Private Sub LoadFromXml(ByVal xmlPath As String)
        ' The state is reset before loading, so a load that throws partway leaves the service
        ' disabled.
        m_bEnableWebService = False
        m_bEnableUserAuthentication = True
        m_oUsers.Clear()

        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim node As XmlElement

        xmlDoc.Load(xmlPath)

        If xmlDoc Is Nothing Then
            Exit Sub
        End If

        node = xmlDoc.DocumentElement
        m_bEnableWebService = PubWeb.GetXmlAttrBool(node, "enableWebService", False)

        ' A disabled service already throws here, at load time, as well as later in IsValid.
        If Not m_bEnableWebService Then Throw New Exception(m_oRm.GetString("S02100"))

        node = node.SelectSingleNode("Security")

        If node Is Nothing Then Throw New Exception(m_oRm.GetString("S02101"))
        m_bEnableUserAuthentication = PubWeb.GetXmlAttrBool(node, "enableUserAuthentication", True)

        If Not m_bEnableUserAuthentication Then Exit Sub

        node = node.SelectSingleNode("Users")

        If node Is Nothing Then Throw New Exception(m_oRm.GetString("S02102"))

        Dim childnode As XmlElement
        For Each childnode In node.SelectNodes("*")
            ' Every child element of Users is read; a missing name or password becomes "". Two
            ' names that are equal after lower-casing make Hashtable.Add throw.
            m_oUsers.Add(PubWeb.GetXmlAttrStr(childnode, "name", "").ToLower, PubWeb.GetXmlAttrStr(childnode, "password", ""))
        Next

    End Sub
End Class
End Namespace
