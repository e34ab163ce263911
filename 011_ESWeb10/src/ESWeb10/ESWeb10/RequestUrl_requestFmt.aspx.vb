' Returns the text format for one posted value as JSON, using a workbook held in the session. The
' query key k picks an entry from the session's bookDatas table. A BaseBook built from that entry
' turns the posted column f and value v into text through its format object. Page_Init1 must run
' before Page_Load so that mhBookDatas is set.
Imports System.Web
Namespace ESWeb10.ESWeb10
Public Class RequestUrl_requestFmt
    Inherits ESBasePage
    Dim mhBookDatas As Hashtable
    Dim moBaseBook As BaseBook
    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        If Session("bookDatas") IsNot Nothing Then
            mhBookDatas = Session("bookDatas")
        Else
            ' An empty table is used when the session has none, so every key lookup then fails and
            ' the page replies with the default result.
            mhBookDatas = New Hashtable
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This default {result:false} is sent unchanged when the session has no connection, the
        ' key is unknown, or any step throws.
        Dim resultObj As Object = New With {.result = False}
        If Session("conn") Is Nothing Then
            JsonResult(resultObj)
            Return
        End If
        Dim vRowNoOfKey, vColNoOfKey, vRtfOfKey As String
        Try
            vRowNoOfKey = Request.QueryString("k")
            vColNoOfKey = Request.Form("f")
            vRtfOfKey = Request.Form("v")
            Dim sFmt As String = ""
            If Not mhBookDatas.ContainsKey(vRowNoOfKey) Then
                JsonResult(resultObj)
                Return
            End If
            moBaseBook = New BaseBook(thisConn, mhBookDatas(vRowNoOfKey), True)
            ' getValByStyle fills sFmt through its third argument, and that text becomes the text
            ' field of the reply.
            moBaseBook.moFormat.getValByStyle(vColNoOfKey, vRtfOfKey, sFmt)
            resultObj = New With {.result = True, .text = sFmt}
        Catch ex As Exception
        End Try
        JsonResult(resultObj)
    End Sub
    ''' <summary>
    ''' Serializes any object, including anonymous types, replaces whatever was buffered, and ends
    ''' the request with Response.End.
    ''' </summary>
    Private Sub JsonResult(obj As Object)
        Dim serializer As New Script.Serialization.JavaScriptSerializer
        Dim json As String = serializer.Serialize(obj)
        Response.Clear()
        Response.Write(json)
        Response.Flush()
        Response.End()
    End Sub

End Class
End Namespace
