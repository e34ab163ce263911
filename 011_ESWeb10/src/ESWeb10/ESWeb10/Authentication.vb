' SOAP header type carrying a user name and password for service calls.
Imports System.Web.Services.Protocols

Namespace ESWeb10.ESWeb10
Public Class Authentication
    Inherits SoapHeader

    Public User As String
    Public Password As String
End Class
End Namespace
