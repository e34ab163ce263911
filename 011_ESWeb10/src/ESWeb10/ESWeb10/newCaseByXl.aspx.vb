' Creates a new book from template TmpID and fills it from an uploaded Excel file, replying in
' JSON. Page_Init1 copies the session's bookDatas table into mhBookDatas before Page_Load runs.
' Page_Load first checks in any book named by query k, then builds the book, stores it in session,
' and passes the template XML and upload path to SaveByXl.GetXmls. On success the reply carries k,
' the produced XML and a presave.aspx URL, and the uploaded file is removed.
Imports System.Xml
Imports System
Imports System.Data
Imports ADODB
Imports System.Text
Namespace ESWeb10.ESWeb10
Public Class newCaseByXl
    Inherits ESBasePage

#Region " Web 窗体设计器生成的代码 "

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Init1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        If Session("bookDatas") IsNot Nothing Then
            mhBookDatas = Session("bookDatas")
        End If
    End Sub

#End Region
    Private mhBookDatas As Hashtable
    Private m_oBook As WebBook

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim mhRet As New Hashtable
        Dim jsonOut = "{isOk:false,errNum:-2,errMsg:'error'}"
        ' When no connection is in session, the page replies with errNum -2 and the request ends.
        If Session("conn") Is Nothing Then
            mhRet.Add("isOk", False)
            mhRet.Add("errNum", -2)
            mhRet.Add("errMsg", mRm.GetString("S00272"))
            jsonOut = JsonTools.toJson(mhRet, False)
            Response.AppendHeader("xh-id", ESWeb10.inc.mainfunc.getXHID(Request.Headers))
            Response.Write(jsonOut)
            Response.Flush()
            Response.End()
            Response.Close()
        End If

        ' A key is checked in only when the session table already holds it, so unknown keys are
        ' ignored.
        If ("" & Request.QueryString("k")).Trim <> "" Then
            If mhBookDatas IsNot Nothing Then
                If mhBookDatas.ContainsKey(Request.QueryString("k").Trim) Then
                    Call EsWebCore.checkInAtLeave(Me, Request.QueryString("k").Trim, True, False)
                End If
            End If
        End If

        Dim wiId As String
        wiId = Request.Form("TmpID").Trim
        ' Without TmpID the page returns with nothing written.
        If wiId = "" Then Exit Sub

        m_oBook = New WebBook(thisConn, thisConn.localDba)
        Dim mo = m_oBook.NewBook(New BookProp(False, wiId, "", "", False), 0, "", "", Nothing, False, False)
        If m_oBook.errNumber <> 0 Then
            mhRet.Add("isOk", False)
            mhRet.Add("errNum", m_oBook.errNumber)
            mhRet.Add("errMsg", m_oBook.errDesc)
            jsonOut = JsonTools.toJson(mhRet, False)
            Response.AppendHeader("xh-id", ESWeb10.inc.mainfunc.getXHID(Request.Headers))
            Response.Write(jsonOut)
            Response.Flush()
            Response.End()
            Response.Close()
            Exit Sub
        End If

        Dim oKXml As String
        Dim k As String = mo.BookProp.kk
        Dim tpRoot As XmlElement = mo.moTpRoot.SelectSingleNode("ts")
        Dim nodes As XmlNodeList
        Dim f As XmlElement
        ' Fields flagged nn=1 whose s attribute is 1 or 2 are reset to nn=0 before the book is
        ' saved and the template is serialized. Because of this order, the XML sent to GetXmls
        ' carries the change.
        nodes = tpRoot.SelectNodes("./t/f[@nn=1]")
        For Each f In nodes
            If f.GetAttribute("s") = "1" OrElse f.GetAttribute("s") = "2" Then
                f.SetAttribute("nn", 0)
            End If
        Next

        Call EsWebCore.SaveBookToSession(Me, mo)
        oKXml = tpRoot.OuterXml
        Dim rcXml = mo.makeRcXml(Nothing, True, False, False, False, -1, Nothing, False, -1, Nothing)

        ' url1 passes the template id, saveByXl.aspx as the follow-on page, and the new book's
        ' WiId to presave.aspx.
        Dim url1 As String = "presave.aspx?repref=" & wiId & "&aepUrl=saveByXl.aspx&wiId=" & mo.BookProp.WiId


        Dim sUsFileName As String
        Dim sUsPath As String
        Dim sFullPath As String

        Dim sChartPath As String = Server.MapPath("../chart") & "\"

        ' Uploads live in a per-session folder named sesId plus '_u' under the chart folder, and
        ' FileName names the file inside it.
        sUsPath = sChartPath & thisConn.m_stateForEsCore3.loginInfo.sesId & "_u"
        sUsFileName = Request.Form("FileName").Trim
        sFullPath = sUsPath & "\" & sUsFileName

        ' The trailing separator stops a sibling folder such as <sesId>_u2 from passing the prefix
        ' test. A FileName that resolves outside the folder, such as ..\x.xls, gets the default
        ' error reply.
        Dim sUsBase As String = IO.Path.GetFullPath(sUsPath).TrimEnd("\"c, IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        If Not IO.Path.GetFullPath(sFullPath).StartsWith(sUsBase, StringComparison.OrdinalIgnoreCase) Then
            Response.AppendHeader("xh-id", ESWeb10.inc.mainfunc.getXHID(Request.Headers))
            Response.Write(jsonOut)
            Response.Flush()
            Response.End()
            Response.Close()
            Exit Sub
        End If

        Dim ocls As New ESCalCln10.SaveByXl
        ' rcXml is replaced by the XML that GetXmls builds from the template XML and the uploaded
        ' file.
        rcXml = ocls.GetXmls(oKXml, sFullPath)
        If ocls.ErrNumber <> 0 Then
            mhRet.Add("errNum", ocls.ErrNumber)
            mhRet.Add("errMsg", ocls.ErrDesc)
            mhRet.Add("isOk", False)
        Else
            ' On success the upload is deleted and its folder is removed once empty. On error both
            ' are kept.
            If IO.File.Exists(sFullPath) Then IO.File.Delete(sFullPath)
            If Not IO.Directory.GetFiles(IO.Path.GetDirectoryName(sFullPath)).Length > 0 Then
                IO.Directory.Delete(IO.Path.GetDirectoryName(sFullPath))
            End If
            mhRet.Add("isOk", True)
            mhRet.Add("k", k)
            mhRet.Add("FsXml", Server.UrlEncode(rcXml))
            mhRet.Add("url1", url1)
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
