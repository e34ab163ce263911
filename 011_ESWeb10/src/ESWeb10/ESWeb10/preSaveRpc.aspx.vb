' Takes a sheet's record XML posted before a save, writes it into the local database for the book
' named by query key "k", and then applies the pre-save sheet rules to that book. The book state
' comes from the session "bookDatas" table, and the book is written back to the session after the
' rules run. Each response is a small JSON object with isOk, and on failure errNum and errMsg.
Imports System.Data
Imports System.Text

Imports ADODB

Imports ESCore3
Imports CLDBCommon
Imports ESCal3

Imports ESWeb10.ESWeb10.inc

Imports ESDm

Namespace ESWeb10.ESWeb10
Partial Public Class RequestUrl_preSaveByXl
    Inherits ESBasePage




    Private thisBookData As BookData
    Private thisBookKey As String

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim hs As New Hashtable
        ' Without a session connection, error 60 is returned; Response.End then stops the request,
        ' so nothing below runs.
        If Session("conn") Is Nothing Then
            hs.Add("isOk", False) : hs.Add("errNum", 60) : hs.Add("errMsg", mRm.GetString("S00272"))
            Dim strJson As String = JsonTools.toJson(hs, False)

            Response.AppendHeader("xh-id", getXHID(Request.Headers))
            Response.Write(strJson)
            Response.Flush()
            Response.End()
            Response.Close()
        End If
        Dim sBookKey As String = Request.QueryString("k")
        Dim hBookDatas As Hashtable = CType(Session("bookDatas"), Hashtable)
        thisBookData = CType(hBookDatas(sBookKey), BookData)

        Dim sXmlData As String = Server.UrlDecode(Request.Form("data"))
        Dim xmlD As New Xml.XmlDocument
        ' Clearing the resolver stops the parser from fetching external DTDs or entities named in
        ' the posted XML.
        xmlD.XmlResolver = Nothing
        xmlD.LoadXml(sXmlData)
        Dim root As Xml.XmlElement = xmlD.DocumentElement
        Try
            ' The record XML must be in the local database before applyRulesAtPreSave, because
            ' BaseBook reads the book from that state.
            localDB.RcXml2LocalDB(root, thisBookData.thisBook.RtId, sBookKey, thisConn.localDba, thisConn.localDBKey, True, True)
        Catch ex As Exception
            hs.Add("isOk", False) : hs.Add("errNum", -1) : hs.Add("errMsg", ex.Message)
            Dim strJson As String = JsonTools.toJson(hs, False)

            Response.AppendHeader("xh-id", getXHID(Request.Headers))
            Response.Write(strJson)
            Response.Flush()
            Response.End()
            Response.Close()
        End Try
        applyRulesAtPreSave()
        hs.Add("isOk", True)
        Response.Write(JsonTools.toJson(hs, False))
        Response.Flush()

        Response.End()
        Response.Close()
    End Sub
    ''' <summary>
    ''' Collects the ids of the sheet rules that match this book, rebuilds the book, applies the
    ''' rules and saves the result back to the session.
    ''' </summary>
    Private Sub applyRulesAtPreSave()
        Dim conn As connInfo = CType(Session("conn"), connInfo)
        Dim i As Integer

        Dim oFF As New cRuleQrys
        Dim oFR As New cRuleQryRepo
        Dim sRuleId As String = ""
        oFR.Connect(conn.m_stateForEsCore3, "", "")

        Dim oFil As New CESType_FilterRule
        With oFil
            .rtIds = thisBookData.thisBook.RtId
            .RuleType = CType(esElementType.esEtSheet, String)
            If thisBookData.thisBook.wftId > 0 Then .wftId = thisBookData.thisBook.wftId
            ' A new book asks for readonly-op rules and an existing book asks for pre-save-op
            ' rules; the workflow filter is set only when wftId is positive.
            .Op = IIf(thisBookData.thisBook.IsNew, Enum_esRuleOp.esRuleReadonly, Enum_esRuleOp.esRuleUsePreSave)
        End With

        oFF = oFR.GetAll(oFil)
        If oFR.ErrNumber <> 0 Then
            Dim hsErr As New Hashtable
            hsErr.Add("isOk", False) : hsErr.Add("errNum", oFR.ErrNumber) : hsErr.Add("errMsg", oFR.ErrDescription)
            Response.AppendHeader("xh-id", getXHID(Request.Headers))
            Response.Write(JsonTools.toJson(hsErr, False))
            Response.Flush()
            Response.End()
            Response.Close()
        End If
        If oFR.ErrNumber = 0 Then
            For i = 0 To oFF.Count - 1
                ' Builds a comma-separated id list; for rule ids 3 and 7 sRuleId becomes "3,7".
                pubfunc.f_appItemToList(oFF(i).RuleId, sRuleId, ",", True)
            Next
        End If

        Dim oBaseBook As BaseBook = New BaseBook(conn, thisBookData, False, Nothing, False)
        oBaseBook.showDataOnOpenCase_(False, False, False, False)


        ' With no matching rules, the rebuilt book is saved unchanged.
        If sRuleId.Length() = 0 Then
            EsWebCore.SaveBookToSession(Me, oBaseBook)
            Return
        End If

        Dim oRule As New Rules
        ' The -1 row and column arguments pass no trigger cell, so the rules apply to the book as
        ' a whole.
        oRule.Rule_Apply("manualApply", sRuleId, Nothing, conn, mRm, oBaseBook, False, False, False, -1, -1, -1, -1, -1)
        ' Writes the values the rules changed back into the local database before the book goes to
        ' the session.
        oBaseBook.xl_2_localDb("", False, Nothing)
        EsWebCore.SaveBookToSession(Me, oBaseBook)
    End Sub
End Class
End Namespace
