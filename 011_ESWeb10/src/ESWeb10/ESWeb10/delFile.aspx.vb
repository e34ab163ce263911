' Deletes one file, named by sfN, from the chart folder and answers with JSON. The name is
' resolved under chart and checked with IsInFolder before deletion. A missing or blank sfN ends
' the request with no reply body. A name that fails the check or does not exist still reports
' success.
Imports ESWeb10.ESWeb10.inc

Namespace ESWeb10.ESWeb10
Partial Public Class delFile
    Inherits ESBasePage

    Dim mhBookDatas As Hashtable

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ajaxResult As New Hashtable
        Dim sResponse As String = "{isOk:false,errNum:-2,errMsg:'error'}"
        ' Without a session connection, Response.End stops the request after the error reply.
        If Session("conn") Is Nothing Then
            ajaxResult.Add("isOk", False)
            ajaxResult.Add("errNum", -2)
            ajaxResult.Add("errMsg", mRm.GetString("S00272"))
            sResponse = JsonTools.toJson(ajaxResult, False)

            Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
            Response.Write(sResponse)
            Response.Flush()
            Response.End()
            Response.Close()
        End If
        If Request("sfN") Is Nothing OrElse Request("sfN").Trim = "" Then
            Exit Sub
        Else
            Dim sFname As String = Request("sfN").Trim
            sFname = Server.MapPath("../chart") + "\" + sFname
            ' A name like '..\web.config' resolves outside chart and is left untouched.
            If IsInFolder(Server.MapPath("../chart"), sFname) AndAlso System.IO.File.Exists(sFname) Then
                System.IO.File.Delete(sFname)
            End If
            ajaxResult.Add("isOk", True)
            ajaxResult.Add("bOk", True)

            sResponse = JsonTools.toJson(ajaxResult, False)
            Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
            Response.Write(sResponse)
            Response.Flush()
            Response.End()
            Response.Close()
        End If
    End Sub

    ''' <summary>
    ''' Prefix test on normalized full paths, with one trailing separator on the folder; errors from
    ''' GetFullPath count as outside.
    ''' </summary>
    Private Function IsInFolder(ByVal sFolder As String, ByVal sPath As String) As Boolean
        Try
            Dim sBase As String = System.IO.Path.GetFullPath(sFolder).TrimEnd("\"c, System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar
            Dim sFull As String = System.IO.Path.GetFullPath(sPath)
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
End Namespace
