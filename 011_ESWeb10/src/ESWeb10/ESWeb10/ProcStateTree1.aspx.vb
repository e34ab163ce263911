' Returns a workflow instance's schedule as JSON for a client-side tree. The instance id comes
' from the query string, the schedule XML is read through the process-instance repository, and the
' XML's root element is converted to JSON. Every failure path writes an empty response, so the
' client gets either the JSON tree or nothing.
Imports ESDm
Imports ESCore3
Imports CLDBCommon
Imports ESCal3


Imports System.Collections.Generic

Imports ADODB
Imports System.Xml

Imports ESWeb10.ESWeb10.inc
Namespace ESWeb10.ESWeb10
''' <summary>
'''     for jQuery.jsTree just ask for TS
'''     โปรแกรม ES Workflow Application
''' </summary>
''' <remarks></remarks>
Partial Class ProcStateTree1
    Inherits ESBasePage
    ''' <summary>
    '''   debug: ProcStateTree1.aspx?wiId=5
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim wiId As String = Request.QueryString("wiId")
        If wiId Is Nothing Then
            Response.Write("")
            Return
        End If
        Dim sXmlStr As String = ""
        Dim currentId As String = ""

        Dim procInst As New cProcInst
        Dim oFR As New cProcInstRepo
        Dim nodeData As Dictionary(Of String, String) = New Dictionary(Of String, String)
        oFR.Connect(thisConn.m_stateForEsCore3, "", "")
        ' GetSchedule fills sXmlStr by reference and returns False when the instance cannot be
        ' read.
        If Not oFR.GetSchedule(wiId, sXmlStr, currentId, nodeData) Then
            Response.Write("")
            Return
        End If
        procInst = Nothing

        Dim oXmlD As New XmlDocument
        Try
            oXmlD.LoadXml(sXmlStr)
        Catch ex As System.Xml.XmlException
            Response.Write("")
            Return
        End Try
        Dim rootEle As XmlElement = oXmlD.DocumentElement
        ' The whole document element is converted, so the JSON mirrors the XML structure from the
        ' root down.
        Response.Write(JsonTools.Xml2Json(rootEle, False))
    End Sub
End Class
End Namespace
