' SOAP header that carries a user name and password with each web-service call. Both values start
' as "". The parameterless constructor lets the header be deserialised from the SOAP message, and
' the second constructor fills both values for a client building the call.
Imports System.Web.Services.Protocols

Namespace ESWeb10
''' <summary>
''' 用于定义身份信息的soapHeader
''' </summary>
''' <remarks></remarks>
Public Class MySoapHeader
    Inherits SoapHeader

    Public Property User As String
        Get
            Return m_sUser
        End Get
        Set(ByVal value As String)
            m_sUser = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return m_sPassword
        End Get
        Set(ByVal value As String)
            m_sPassword = value
        End Set
    End Property

    Private m_sUser As String = ""
    Private m_sPassword As String = ""

    Sub New()

    End Sub

    Sub New(ByVal name As String, ByVal password As String)
        m_sUser = name
        m_sPassword = password
    End Sub


End Class
End Namespace
