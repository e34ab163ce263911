' Returns, as JSON, the values of a dropdown-type standard named by the posted stdId. The page
' loads the standard through ESStdDropdownRepo, runs it to get a recordset, and gathers the first
' column of the rows into the result string. Every outcome, errors included, is written in the
' Finally block with an xh-id header taken from the request.
Imports System.Text
Imports ES_DocHelperC
Imports ESCal
Imports ESCore
Imports ESCal3
Namespace ESWeb10.ESWeb10

''' <summary>
''' 获取某个规范的所有数据
''' </summary>
''' <remarks>不是指定范围指定规范</remarks>
Public Class getStdData
    Inherits ESBasePage
    Private Const ExceptionErrNo As Integer = -2
    

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim bHasErr As Boolean = False
        Dim errNum As Integer = -1
        Dim iStdTp As Integer = -1
        Dim errDesc As String = "error"
        Dim hshRtn As New Hashtable
        ' Default reply, written whenever the code leaves the Try block without building another
        ' value.
        Dim retVal As String = "{isOk:false,errNum:" & ExceptionErrNo.ToString & ",errMsg:'error'}"

        If Session("conn") Is Nothing Then
            hshRtn.Add("isOk", False)
            hshRtn.Add("errNum", ExceptionErrNo)
            hshRtn.Add("errMsg", mRm.GetString("S00272"))
            retVal = JsonTools.toJson(hshRtn)
            Response.AppendHeader("xh-id", inc.mainfunc.getXHID(Me.Request.Headers))
            Response.Write(retVal)
            Response.Flush()
            Response.End()
            Response.Close()
        End If
        Try
            Dim sStr As String = ""
            Dim iStdId As Integer = CInt(Request.Form("stdId"))
            Dim iStdType As Integer = CInt(Request.Form("stdType"))
            ' Only dropdown standards are handled. For any other stdType the Return still runs
            ' Finally, so the client gets the default isOk:false reply above.
            If Not iStdType = CESEnum_StdType.stdDropdown Then
                Return
            End If

            
            Dim stdRp As New ESStdDropdownRepo()
            stdRp.Connect(thisConn.m_stateForEsCore3)
            Dim stdObj As ESStdDropdown = stdRp.GetOne(iStdId)
            ' The repository reports failure through ErrNumber instead of throwing, so it is
            ' turned into an exception to reach the Catch.
            If stdRp.ErrNumber <> 0 Then
                Throw New Exception(stdRp.ErrDescription)
            End If
            Dim rs As CLDBCommon.IESRecordset = stdRp.Execute(stdObj)
            ' Walks the rows by count with MoveNext, passing each row's first field with sStr to
            ' f_appItemToList; sStr is what the client receives as result.
            For i = 0 To rs.rowCount - 1
                f_appItemToList(rs.fields(0).ToString, sStr)
                rs.MoveNext()
            Next

            hshRtn.Add("isOk", Not bHasErr)
            hshRtn.Add("result", sStr)
            retVal = JsonTools.toJson(hshRtn)
        Catch ex As Exception
            ' Built by hand, with the exception message passed through toJSON_execTranslate before
            ' it goes inside the quoted errMsg.
            retVal = "{isOk:false,errNum:" & ExceptionErrNo.ToString & ",errMsg:""" & "获取数据规范数据出错：<br/>" & JsonTools.toJSON_execTranslate(ex.Message) & """}"
        Finally
            Response.AppendHeader("xh-id", inc.mainfunc.getXHID(Me.Request.Headers))
            Response.Write(retVal)
            Response.Flush()
            Response.End()
            Response.Close()
        End Try

    End Sub


End Class
End Namespace
