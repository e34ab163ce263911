' Returns a JSON message about the next steps of work item wiId. When cESM.NextStepsHasCom is true
' it sends resource S58507; otherwise flag '0' picks S00305 and any other flag picks S00304.
' Failures are recorded in the page fields instead of ending early, so a single reply path writes
' isOk, msg, and errNum and errMsg when an error occurred.
Imports System
Imports System.Data
Imports ADODB
Imports System.Text
Namespace ESWeb10.ESWeb10
Public Class nextStepsHasCom
    Inherits ESBasePage

#Region " Web 窗体设计器生成的代码 "

    Protected Sub Page_Init1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
    End Sub

#End Region

    Private mbHasError As Boolean = False
    Private miErrNum As Integer = -1
    Private msErrMsg As String = "error"
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sMsg As String
        Dim jsonOut = "{isOk:false,errNum:-22,errMsg:'error'}"
        Dim mhRet As Hashtable = New Hashtable
        ' A missing session connection is reported as error 60, and msg is then Nothing.
        If Session("conn") Is Nothing Then
            mbHasError = True
            miErrNum = 60
            msErrMsg = mRm.GetString("S00272")
        Else
            sMsg = ""
            Try
                Dim wiId As String = Request.QueryString("wiId")
                Dim sFlag As String = Request.QueryString("flag")
                Dim oESM As New cESM
                oESM.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
                If oESM.NextStepsHasCom(wiId) Then
                    sMsg = mRm.GetString("S58507")
                ElseIf sFlag = "0" Then
                    sMsg = mRm.GetString("S00305")
                Else
                    sMsg = mRm.GetString("S00304")
                End If
            Catch ex As Exception
                mbHasError = True
                miErrNum = -45
                msErrMsg = ex.Message
            End Try
        End If

        mhRet.Add("isOk", Not mbHasError)
        mhRet.Add("msg", sMsg)
        If mbHasError Then
            mhRet.Add("errNum", miErrNum)
            mhRet.Add("errMsg", msErrMsg)
        End If
        jsonOut = JsonTools.toJson(mhRet, False)
        Response.AppendHeader("xh-id", ESWeb10.inc.mainfunc.getXHID(Request.Headers))
        Response.Write(jsonOut)
        Response.Flush()
        Response.End()
        Response.Close()
    End Sub

End Class
End Namespace
