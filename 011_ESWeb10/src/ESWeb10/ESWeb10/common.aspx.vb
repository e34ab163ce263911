' Handles small JSON requests, chosen by the posted opType, for a book identified by the k query
' key. getClientConfig returns settings for the browser. flush merges posted data into the session
' copy of the book. saveContinue clears the book's new flag and checks the book out again through
' cESM, and any other opType writes nothing. Option Strict Off allows the implicit conversions and
' the Object-typed data used below.
Option Strict Off

Imports ESWeb10.ESWeb10.inc

Namespace ESWeb10.ESWeb10

Class common
    Inherits ESBasePage


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' With no session connection the reply is error 60, and Response.End stops the request.
        If Session("conn") Is Nothing Then
            Dim oRetObj As New Hashtable
            oRetObj.Add("isOk", False)
            oRetObj.Add("errNum", 60)
            oRetObj.Add("errMsg", mRm.GetString("S00272"))
            Dim sResponse As String = JsonTools.toJson(oRetObj, False)
            Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
            Response.Write(sResponse)
            Response.Flush()
            Response.End()
            Response.Close()
        End If

        Dim sBookKey As String = Request.QueryString("k")
        Dim sOpType As String = Request.Form("opType")
        If sOpType = "getClientConfig" Then
            Dim oRetObj As New Hashtable
            oRetObj.Add("isOk", True)
            oRetObj.Add("clientConfig", getClientConfig())
            Response.Write(JsonTools.toJson(oRetObj, False))
            Response.Flush()
            Response.End()
            Response.Close()
        ElseIf sOpType = "setClientConfig" Then
            ' This branch writes plain text and does not end the response.
            Response.Write("Not implemented yet.")
        ElseIf sOpType = "flush" Then
            Dim sRcSpec As Object = Request.Form("data")

            Dim oRetObj As New Hashtable
            Try
                ' The return value is not used here; only the merge into the session matters, and
                ' a failure is reported as error 71.
                mainfunc.joinClnArrvToSession(sRcSpec, Page, sBookKey, False)
            Catch ex As Exception
                oRetObj.Add("isOk", False)
                oRetObj.Add("errNum", 71)
                oRetObj.Add("errMsg", ex.Message)

                Dim sResponse As String = JsonTools.toJson(oRetObj, False)
                Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
                Response.Write(sResponse)
                Response.Flush()
                Response.End()
                Response.Close()
                Exit Sub
            End Try
            oRetObj.Add("isOk", True)
            Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
            Response.Write(JsonTools.toJson(oRetObj, False))
            Response.Flush()
            Response.End()
            Response.Close()
        ElseIf sOpType = "saveContinue" Then
            Dim oRetObj As New Hashtable
            Dim oCheckOut As New cESM
            Dim oBooks As Hashtable = CType(Session("bookDatas"), Hashtable)
            Dim thisBookData As BookData = CType(oBooks(sBookKey), BookData)

            Dim thisBook As BookProp = thisBookData.thisBook
            ' The flag is written back at each level (book data, books table, session) so that
            ' later requests read IsNew as False.
            If thisBook.IsNew Then
                thisBook.IsNew = False
                thisBookData.thisBook = thisBook
                oBooks(sBookKey) = thisBookData
                Session("bookDatas") = oBooks
            End If
            ' Checkout uses this session's connection state and local database key together with
            ' the book's RcId and WiId.
            oCheckOut.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            oCheckOut.CheckOut(thisBook.RcId, thisBook.WiId)
            oRetObj.Add("isOk", True)
            Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
            Response.Write(JsonTools.toJson(oRetObj, False))
            Response.Flush()
            Response.End()
            Response.Close()
        End If

    End Sub

    Private Function getClientConfig() As Hashtable
        Dim hRet As New Hashtable

        Dim iBufferSize As Integer = 50
        ' BufferSize from the application settings overrides the default of 50; with Option Strict
        ' Off the string is converted implicitly, so a non-numeric value throws.
        If System.Configuration.ConfigurationManager.AppSettings("BufferSize") IsNot Nothing Then
            iBufferSize = System.Configuration.ConfigurationManager.AppSettings("BufferSize")
        End If
        hRet.Add("bufferSize", iBufferSize)
        Return hRet
    End Function

End Class

End Namespace
