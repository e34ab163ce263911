' Reads an optional CA login setting from WebAddtionalConfig.xml and wraps a CA login name into a
' small XML parameter document. Load must run before JsFilePath is read. It sets the path and the
' flag only when a CACheck element holds a LoadJsFile child with a non-empty path attribute, and
' it returns that flag.
Imports Microsoft.VisualBasic
Imports System.IO
Imports ESCore
Imports System.Xml


Namespace ESWeb10
    Friend Class CACheck

        Private m_sJsFilePath As String
        Property JsFilePath() As String
            Get
                Return m_sJsFilePath
            End Get
            Set(ByVal Value As String)
                m_sJsFilePath = Value
            End Set
        End Property

        Private m_bHasCALogin As Boolean
        Public Sub New()
            m_sJsFilePath = ""
            m_bHasCALogin = False
        End Sub

        ''' <summary>
        ''' inSubFolder makes MapPath resolve the file one folder above the current page.
        ''' </summary>
        Public Function Load(ByVal context As System.Web.HttpServerUtility, ByVal inSubFolder As Boolean) As Boolean
            LoadWebAddtionalConfigXml(context, inSubFolder)
            Return m_bHasCALogin
        End Function

        Public Function GetAddtionalInput(ByVal input As String) As String
            ' Input must look like "1,name"; null, empty or any other prefix gives an empty
            ' string.
            If String.IsNullOrEmpty(input) OrElse Not input.StartsWith("1,") Then
                Return ""
            End If

            input = input.Substring(2)

            Dim doc As New XmlDocument
            doc.LoadXml("<LoginAddtional><CACheck><Param id=""1"" name=""loginName"" value=""""/></CACheck></LoginAddtional>")
            ' SetAttribute escapes the value, so input "1,a<b" yields value="a&lt;b" in the
            ' output.
            DirectCast(doc.SelectSingleNode("//Param"), XmlElement).SetAttribute("value", input)

            Return doc.OuterXml
        End Function

        Private Sub LoadWebAddtionalConfigXml(ByVal server As System.Web.HttpServerUtility, ByVal pageIsInSubFolder As Boolean)
            Dim xmlName As String
            xmlName = "WebAddtionalConfig.xml"
            If pageIsInSubFolder Then
                xmlName = "../" + xmlName
            End If
            Dim xmlPath As String = server.MapPath(xmlName)
            LoadWebAddtionalConfigXml(xmlPath)
        End Sub

        Private Sub LoadWebAddtionalConfigXml(ByVal xmlPath As String)
            ' A missing file, a missing CACheck or LoadJsFile element, or an empty path each
            ' leaves the defaults: an empty path and no CA login.
            If Not File.Exists(xmlPath) Then
                Return
            End If

            Dim doc As New XmlDocument
            doc.Load(xmlPath)

            If doc Is Nothing Then
                Return
            End If

            ' The first CACheck anywhere in the document is used; LoadJsFile must be its direct
            ' child.
            Dim caCheckElement As XmlElement = doc.SelectSingleNode("//CACheck")

            If caCheckElement Is Nothing Then
                Return
            End If

            Dim loadJsFileElement As XmlElement = caCheckElement.SelectSingleNode("LoadJsFile")

            If loadJsFileElement Is Nothing Then
                Return
            End If

            Dim jsFilePath As String = loadJsFileElement.GetAttribute("path")

            If String.IsNullOrEmpty(jsFilePath) Then
                Return
            End If

            Me.m_sJsFilePath = jsFilePath
            Me.m_bHasCALogin = True
        End Sub
    End Class
End Namespace
