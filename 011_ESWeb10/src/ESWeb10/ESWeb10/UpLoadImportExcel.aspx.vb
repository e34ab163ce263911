' Receives the first uploaded workbook file and saves it in a per-session folder under ../chart,
' named by the session id plus "_u". Only .xls, .xlsx and .xlsm are kept. The reply gives isOk and
' the stored file name, or an error message.
Imports System.IO
Imports System.IO.Path
Imports System.Web
Namespace ESWeb10.ESWeb10
Public Class UpLoadImportExcel
    Inherits ESBasePage

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ohReturn As New Hashtable
        Dim sReturn As String = "{isOk:false,errNum:-2,errMsg:'error'}"
        ' With no connection, Response.End stops the request after the error JSON is written.
        If Session("conn") Is Nothing Then
            ohReturn.Add("isOk", False)
            ohReturn.Add("errNum", -2)
            ohReturn.Add("errMsg", mRm.GetString("S00272"))
            sReturn = JsonTools.toJson(ohReturn)
            Response.AppendHeader("xh-id", inc.getXHID(Request.Headers))
            Response.Write(sReturn)
            Response.Flush()
            Response.End()
            Response.Close()
        End If

        If Request.Files.Count = 0 Then
            ohReturn.Add("isOk", False)
            ohReturn.Add("fileName", "")
            ohReturn.Add("errMsg", "")
        Else
            Dim strFileName As String, strPath As String, rootPath As String

            rootPath = Server.MapPath("../chart") & "\"
            strPath = rootPath & thisConn.m_stateForEsCore3.loginInfo.sesId & "_u"
            ' The per-session folder is created on first use, and each upload goes into it under
            ' its own file name.
            If Not IO.Directory.Exists(strPath) Then
                IO.Directory.CreateDirectory(strPath)
            End If
            Dim file As HttpPostedFile = Request.Files(0)
            strFileName = strPath & "\" & GetPureFileName(file.FileName)

            ' The test uses the lower-cased name, so "Book.XLSX" is accepted. An .xlsb file gets
            ' its own message; otherwise it would fail the general check below.
            If strFileName.ToLower.EndsWith(".xlsb") Then
                ohReturn.Add("isOk", False)
                ohReturn.Add("fileName", "")
                ohReturn.Add("errMsg", mRm.GetString("S5820"))
            ElseIf Not strFileName.ToLower.EndsWith(".xls") AndAlso Not strFileName.ToLower.EndsWith(".xlsx") AndAlso Not strFileName.ToLower.EndsWith(".xlsm") Then
                ohReturn.Add("isOk", False)
                ohReturn.Add("fileName", "")
                ohReturn.Add("errMsg", mRm.GetString("S00215"))
            Else
                ' A file already stored under the same name is removed before saving, so a
                ' repeated upload replaces it.
                If IO.File.Exists(strFileName) Then
                    IO.File.Delete(strFileName)
                End If
                file.SaveAs(strFileName)
                ohReturn.Add("isOk", True)
                ohReturn.Add("fileName", GetPureFileName(file.FileName))
            End If
        End If
        sReturn = JsonTools.toJson(ohReturn)
        Response.Write(sReturn)
        Response.Flush()
        Response.End()
        Response.Close()
    End Sub

End Class
End Namespace
