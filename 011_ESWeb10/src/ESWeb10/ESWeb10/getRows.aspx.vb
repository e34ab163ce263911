' Answers two kinds of browser request for a workbook held in the session. RequestUrl_getRows1
' takes one block of rows from the sheet data cached in Session("bookDatas"). It renders them as
' HTML table rows, plus a row-number column if asked, and always replies with a JSON object: isOk
' plus either main/left HTML or errNum/errMsg. Failures inside the work only set the
' errNumber/errDesc fields through pushErr_, and the JSON step reads them afterwards.
' getRuleWordFile sends the files in the session's word temp folder as one download, zipped when
' there is more than one, and then deletes the sent file, the zip folder and the source folder.
Imports System.Runtime.InteropServices

Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Web.UI

Namespace ESWeb10.ESWeb10
    ''' <summary>
    ''' Init fills mhBookDatas before Load runs, and Page_Load sets thisBookKey before calling
    ''' MakeHtmlMain, which reads both fields again for the book's QryOnly and IsReadOnly flags.
    ''' </summary>
    Public Class RequestUrl_getRows1
        Inherits ESBasePage

        ''' <summary>
        ''' Zero means success, and Page_Load derives isOk from it; only pushErr_ changes it.
        ''' </summary>
        Private errNumber As Integer = 0
        ''' <summary>
        ''' Sent to the client only when errNumber is non-zero, so this default text is never seen
        ''' on success.
        ''' </summary>
        Private errDesc As String = "unknow error"

        Private thisBookKey As String
        ''' <summary>
        ''' Maps a book key to that book's sheet data; if the session has no "bookDatas", this is
        ''' Nothing and the first lookup in Page_Load throws into the generic -41 catch.
        ''' </summary>
        Private mhBookDatas As Hashtable

        Protected Sub Page_Init1(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
            mhBookDatas = Session("bookDatas")
        End Sub

        ''' <summary>
        ''' Reads k (book key), sheetNo, begin (first row index), n (row count) and header (left
        ''' column wanted when "1") from the query string.
        ''' </summary>
        Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
            Dim htTmp As Hashtable
            Dim sHtml As String = ""

            Dim sHtmlLeft As String = ""

            Dim bHasLeft As Boolean = False

            Try
                If Session("conn") Is Nothing Then
                    ' Raising here skips all rendering, and the catch blocks below turn it into
                    ' the error JSON.
                    Err.Raise(-35, , mRm.GetString("S00272"))
                End If

                thisBookKey = Request.QueryString("k")
                ' Query values convert implicitly to numbers, so a non-numeric value throws and
                ' ends as error -41.
                Dim sheetNo As Integer = Request.QueryString("sheetNo")

                Dim begin As Long = Request.QueryString("begin")
                Dim n As Long = Request.QueryString("n")

                bHasLeft = (Request.QueryString("header") = "1")

                '不能一个范围请求，以免行高列宽无从获取
                n = Math.Min(n, mhBookDatas(thisBookKey).ArrV(sheetNo).Count - begin)

                ' n was clamped above so GetRange cannot run past the sheet, e.g. 100 rows, begin
                ' 90 and n 50 give n = 10, rows 90 to 99.
                Dim wsCurArr = mhBookDatas(thisBookKey)
                ' ArrayList.GetRange returns a view over the session list rather than a copy, so
                ' the cell hashtables rendered below are the cached ones.
                Dim arr As ArrayList = wsCurArr.ArrV(sheetNo).GetRange(begin, n)

                Dim mES As ESHomeRepo = New ESHomeRepo()
                mES.Connect(thisConn.m_stateForEsCore3, "", "")

                Dim homeRec As ESHome = mES.GetOne(True)
                Dim sPromptSytle = homeRec.WorkSectionPromptStyle
                ' Becomes the style argument of MakeHtmlMain, where SetCaseFieldCustomStyle picks
                ' out its keys prefixed enabledit_ or unabledit_.
                Dim markStyle As Hashtable = publicCls.MarkWorkSectionPromptStyle(homeRec.WorkSectionPromptStyle)

                ' Row 0 of the whole sheet is passed as colwidths, which only MakeImg uses.
                MakeHtmlMain(sHtml, arr, begin, sheetNo, wsCurArr.rowsHidden(sheetNo), wsCurArr.rowsNotstd(sheetNo), wsCurArr.rowsStd(sheetNo), wsCurArr.colsHidden(sheetNo),
                            wsCurArr.ArrV(sheetNo)(0), markStyle)

                If bHasLeft Then
                    MakeHtmlLeft(sHtmlLeft, arr, begin, wsCurArr.rowsHidden(sheetNo), wsCurArr.rowsNotstd(sheetNo), wsCurArr.rowsStd(sheetNo))
                End If

                wsCurArr = Nothing
            Catch COMEx As COMException
                ' COM failures keep their own error code, and the message is prefixed with the
                ' failing method's type and name.
                pushErr_(COMEx.ErrorCode, COMEx.TargetSite.DeclaringType.FullName + "." + COMEx.TargetSite.Name + ": " + COMEx.Message)
            Catch ex As Exception
                ' Every other exception is reported with the fixed code -41.
                pushErr_(-41, ex.Message)
            End Try

            htTmp = New Hashtable

            ' Stored as a Boolean, so the JSON carries true or false rather than a number.
            htTmp.Add("isOk", errNumber = 0)
            If errNumber <> 0 Then
                htTmp.Add("errNum", errNumber)
                htTmp.Add("errMsg", errDesc)
            Else
                htTmp.Add("main", sHtml)

                If bHasLeft Then
                    htTmp.Add("left", sHtmlLeft)
                End If
            End If

            ' The reply is written and the request ended here, outside the Try, so a reply is
            ' produced whether rendering succeeded or not.
            Dim sTmp = JsonTools.toJson(htTmp, False)

            Response.Write(sTmp)
            Response.Flush()
            Response.End()
            Response.Close()

        End Sub

        ''' <summary>
        ''' A later call overwrites an earlier one, so only the last error reaches the client.
        ''' </summary>
        Private Sub pushErr_(ByVal num As Integer, ByVal desc As String)
            errNumber = num
            errDesc = desc
        End Sub

        ''' <summary>
        ''' Builds one tr per row in arrT, returned through sHtml. Item 0 of a row is the header
        ''' cell and only its "width" key is used; items 1 to f are cell hashtables keyed by short
        ''' codes (s, v, css, auto, bt, link, txt and others). Hidden and non-standard-height
        ''' lookups use the absolute row index begin+i.
        ''' </summary>
        Private Sub MakeHtmlMain(ByRef sHtml As String, ByRef arrT As ArrayList, ByVal begin As Integer, ByVal sh As Integer, ByVal rowsHidden As Dictionary(Of Integer, Integer), _
          ByVal rowsNotstd As Dictionary(Of Integer, Integer), ByVal stdHeight As Integer, ByVal colsHidden As Dictionary(Of Integer, Integer), Optional ByVal colwidths As ArrayList = Nothing, _
          Optional ByVal style As Hashtable = Nothing)
            Dim i As Integer, j As Integer

            Dim bHidden As Boolean, bNotstd As Boolean, cellHidden As Boolean
            Dim c As Integer, f As Integer

            Dim htTmp As Hashtable
            Dim clsStyle As editStyle

            c = arrT.Count - 1
            ' The column count comes from the first row only, so every row must hold at least that
            ' many items.
            f = arrT(0).count - 1

            Dim sb, sbImg As StringBuilder
            sb = New StringBuilder
            sbImg = New StringBuilder

            Dim sTmp As String = "", bNoHref As Boolean = False

            For i = 0 To c
                Dim arrRow As ArrayList = arrT(i)
                htTmp = arrRow(0)

                ' A hidden row wins over a non-standard height: a row listed in both gets
                ' xlHidden.
                bHidden = rowsHidden.ContainsKey(begin + i)
                bNotstd = rowsNotstd.ContainsKey(begin + i)
                If (bHidden) Then
                    sTmp = "xlHidden"
                Else
                    If (bNotstd) Then
                        ' For non-standard rows the dictionary value is the height passed to
                        ' GetCssClsHeightName; every other row uses stdHeight.
                        sTmp = PubWeb.GetCssClsHeightName(rowsNotstd.Item(begin + i))
                    Else
                        sTmp = PubWeb.GetCssClsHeightName(stdHeight)
                    End If
                End If

                sb.Append("<tr")
                sb.Append(" class='" + sTmp + "' ")
                sb.Append(">")


                sb.Append("<th name='th'")

                Dim sStyle As String = ""

                sb.Append(" class='" + sTmp + "' ")

                If htTmp.ContainsKey("width") Then
                    sStyle &= " width:" & htTmp("width") & ";"
                End If

                If (sStyle.Length > 0) Then
                    sb.Append(" style='")
                    sb.Append(sStyle)
                    sb.Append("'")
                End If

                ' x is the absolute row index, and y='0' marks the header column, matching the x/y
                ' given to data cells.
                sb.Append(" x=" + (begin + i).ToString + " y='0'")

                sb.Append("></th>")

                For j = 1 To f
                    htTmp = arrRow(j)

                    sStyle = ""

                    ' True only when the cell's s value is DisplayNone.
                    bNoHref = IIf(htTmp.Contains("s") AndAlso htTmp("s") = editStyle.DisplayNone, True, False)

                    '列隐藏或者 空白单元格
                    cellHidden = If(bNoHref OrElse (Not bHidden AndAlso Not colsHidden.ContainsKey(j)), False, True)

                    ' cellHidden is set only for a cell that is not DisplayNone in a hidden row or
                    ' a colsHidden column. Such a cell collapses to an empty xlHidden td that
                    ' keeps its x/y and auto; DisplayNone cells go the other way and get
                    ' display:none.
                    If (cellHidden) Then
                        sb.Append("<td x=" + (begin + i).ToString + " y=" + j.ToString)
                        sb.Append(" class='xlHidden' ")
                        If htTmp.ContainsKey("auto") Then
                            sb.Append(" auto='" & HttpUtility.HtmlAttributeEncode(CStr(htTmp("auto"))) & "'")
                        End If
                        sb.Append(" />")
                    Else

                        sb.Append("<td x=" + (begin + i).ToString + " y=" + j.ToString)


                        If htTmp.ContainsKey("css") Then
                            sb.Append(" class='" & HttpUtility.HtmlAttributeEncode(CStr(htTmp("css"))) & "'")
                        End If

                        If htTmp.ContainsKey("s") Then
                            clsStyle = htTmp("s")
                        Else
                            ' A cell with no s value is treated as not editable.
                            clsStyle = editStyle.cantEdit
                        End If

                        If htTmp.ContainsKey("auto") Then
                            sb.Append(" auto='" & HttpUtility.HtmlAttributeEncode(CStr(htTmp("auto"))) & "'")
                        End If

                        ' DisplayNone and VisibitiHidden cells are emitted as empty self-closing
                        ' cells with no value or content.
                        If clsStyle = editStyle.DisplayNone Then
                            sb.Append(" style='display:none;' />")
                        ElseIf clsStyle = editStyle.VisibitiHidden Then
                            sb.Append(" style='visibility:hidden;' />")
                        ElseIf clsStyle = editStyle.hiddenV Then
                            ' hiddenV cells carry no content but keep their rowSpan, colSpan and
                            ' s, so merged areas keep their shape on the client.
                            If htTmp.ContainsKey("rowSpan") Then
                                sb.Append(" rowSpan='" & htTmp("rowSpan") & "'")
                            End If
                            If htTmp.ContainsKey("colSpan") Then
                                sb.Append(" colSpan='" & htTmp("colSpan") & "'")
                            End If
                            If htTmp.ContainsKey("s") Then
                                sb.Append(" s='" & htTmp("s") & "'")
                            End If
                            sb.Append(" />")
                        Else

                            ' Editable cells get enabledit_ styles unless the book is query-only.
                            ' Non-editable cells get unabledit_ styles only when they have a fid
                            ' and the book is neither query-only nor read-only.
                            If clsStyle <> editStyle.cantEdit Then
                                If style IsNot Nothing Then
                                    If Not mhBookDatas(thisBookKey).thisBook.QryOnly Then
                                        sStyle += SetCaseFieldCustomStyle(style, "enabledit")
                                    End If
                                End If

                            ElseIf clsStyle = editStyle.cantEdit Then
                                If htTmp.ContainsKey("fid") Then
                                    If style IsNot Nothing AndAlso Not mhBookDatas(thisBookKey).thisBook.QryOnly AndAlso Not mhBookDatas(thisBookKey).thisBook.IsReadOnly Then
                                        sStyle += SetCaseFieldCustomStyle(style, "unabledit")
                                    End If
                                End If
                            End If

                            ' The raw value attribute is written only when the style value is zero
                            ' or more.
                            If (htTmp.ContainsKey("v") AndAlso clsStyle >= 0) Then
                                sb.Append(" v='" & HttpUtility.HtmlAttributeEncode(CStr(htTmp("v"))) & "'")
                            End If

                            ' Any attribute named in cell.moAtts that the cell has is copied
                            ' through, HTML-encoded.
                            For i_at = 0 To cell.moAtts.Length - 1
                                If htTmp.ContainsKey(cell.moAtts(i_at)) Then
                                    sb.Append(" " + cell.moAtts(i_at) + "='" & HttpUtility.HtmlAttributeEncode(CStr(htTmp(cell.moAtts(i_at)))) & "'")
                                End If
                            Next

                            ' A cell with no bt counts as kind 2. Kinds 6 and 22 become images, 7
                            ' and 20 become links, and all others become text.
                            Dim bt As Integer = If(htTmp.ContainsKey("bt"), CInt(htTmp("bt")), 2)

                            ' The GotoLink click handler is added only when the cell has a link,
                            ' its txt is empty, and it is not one of the image or link kinds.
                            If (htTmp.ContainsKey("link") AndAlso String.IsNullOrEmpty(CStr(htTmp("txt")))) And _
                               bt <> 6 And bt <> 22 And bt <> 7 And bt <> 20 Then
                                sb.Append(" onclick=""" & HttpUtility.HtmlAttributeEncode("javascript:GotoLink(" & htTmp("link") & "," & (begin + i) & "," & j & ",'" & HttpUtility.JavaScriptStringEncode(thisBookKey) & "');") & """")
                            End If

                            If bt = 6 Then
                                sStyle += "text-align:center;vertical-align:middle;"
                            End If
                            ' The style attribute is always written, even when empty.
                            sb.Append(" style='" + sStyle + "'")

                            sb.Append(">")

                            If bt = 6 OrElse bt = 22 Then
                                sb.Append(ExcelView.MakeImg(htTmp, sh, begin + i, j, arrT, mRm, rowsHidden, rowsNotstd, stdHeight, Me, Nothing, colwidths))
                            ElseIf (bt = 7) Then
                                sb.Append(ExcelView.MakeHref(htTmp, Me))
                            ElseIf (bt = 20) Then
                                sb.Append(ExcelView.MakeHrefForUrl(htTmp, Me))
                            Else
                                ' Not bNotstd tells MakeTxt whether the row has the standard
                                ' height.
                                sb.Append(ExcelView.MakeTxt(htTmp, begin + i, j, thisBookKey, Not bNotstd, rowsHidden, rowsNotstd, stdHeight))
                            End If
                            sb.Append("</td>")
                        End If
                    End If


                Next j
                sb.Append("</tr>")

            Next i
            sHtml = sb.ToString()

        End Sub

        ''' <summary>
        ''' Collects the style entries whose key is target_property and passes each one as
        ''' "property:value" to Pubfunc.f_appItemToList with ";" as the separator. For example, with
        ''' target "enabledit", the key enabledit_color with value red contributes color:red, while
        ''' keys starting unabledit_ are skipped.
        ''' </summary>
        Private Function SetCaseFieldCustomStyle(ByVal style As Hashtable, _
        ByVal target As String) As String
            If style Is Nothing Then
                Return ""
            End If

            Dim ret As String

            For Each key As String In style.Keys
                If key.Split("_"c)(0) = target Then
                    Pubfunc.f_appItemToList(String.Format("{0}:{1}", key.Split("_"c)(1), style(key).ToString), ret, ";", False)
                End If
            Next

            Return ret
        End Function

        ''' <summary>
        ''' Builds the row-number column for the same rows as MakeHtmlMain, using the same row class
        ''' rules, so the two tables stay aligned row by row.
        ''' </summary>
        Private Sub MakeHtmlLeft(ByRef sHtml As String, ByRef arr As ArrayList, ByVal begin As Integer, ByVal rowsHidden As Dictionary(Of Integer, Integer), _
                                 ByVal rowsNotstd As Dictionary(Of Integer, Integer), ByVal stdHeight As Integer)
            Dim bHidden As Boolean, bNotstd As Boolean
            Dim i As Integer, j As Integer, c As Integer
            Dim htable As Hashtable
            c = arr.Count - 1
            j = arr(0).count - 1

            Dim sb As StringBuilder, sbImg As StringBuilder
            sb = New StringBuilder
            sbImg = New StringBuilder

            Dim sTmp As String

            For i = 0 To c

                bHidden = rowsHidden.ContainsKey(begin + i)
                bNotstd = rowsNotstd.ContainsKey(begin + i)
                Dim arrRow As ArrayList = arr(i)
                htable = arrRow(0)
                If (bHidden) Then
                    sTmp = "xlHidden"
                Else
                    If (bNotstd) Then
                        sTmp = PubWeb.GetCssClsHeightName(rowsNotstd.Item(begin + i))
                    Else
                        sTmp = PubWeb.GetCssClsHeightName(stdHeight)
                    End If
                End If

                sb.Append("<tr")
                sb.Append(" class='" + sTmp + "'")
                sb.Append(">")
                sb.Append("<th name='th'")

                Dim sStyle As String = ""

                sb.Append(" class='" + sTmp + "'")
                ' sStyle is always empty at this point, so no style attribute is written here.
                If sStyle.Length > 0 Then
                    sb.Append(" style='")
                    sb.Append(sStyle)
                    sb.Append("'")
                End If

                sb.Append(" x=" + (begin + i).ToString + " y='0'")
                sb.Append(">")
                ' Hidden rows keep an empty header cell, so row positions still line up with the
                ' main table.
                If Not bHidden Then
                    sb.Append((begin + i).ToString)
                End If
                sb.Append("</th>")

                sb.Append("</tr>")

            Next

            sHtml = sb.ToString()
        End Sub

    End Class

    ''' <summary>
    ''' Sends the session's generated Word files as one attachment and removes them afterwards, so
    ''' each set can be downloaded only once.
    ''' </summary>
    Public Class getRuleWordFile
        Inherits ESBasePage

        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

            Dim ht As New Hashtable
            ' Sent only when there is no session connection.
            Dim sErrStr As String = "{isOk:false,errNum:-2,errMsg:'error'}"

            If Session("conn") Is Nothing Then
                ht.Add("isOk", False)
                ht.Add("errNum", -2)
                ht.Add("errMsg", mRm.GetString("S00272"))

                sErrStr = JsonTools.toJson(ht, False)

                Response.AppendHeader("xh-id", inc.mainfunc.getXHID(Request.Headers))
                Response.Write(sErrStr)
                Response.Flush()
                ' Response.End stops the request here, so the code below runs only for a session
                ' with a connection.
                Response.End()
                Response.Close()

            End If

            ' Source files sit in ../chart/wordTmpFile/<session id>, and a zip folder, when
            ' needed, goes directly under ../chart.
            Dim sBasePath As String = Server.MapPath("../chart") & "\"
            Dim sWordTmpPath As String
            Dim sWordTmpFile As String
            Dim sZipDir As String = ""

            sWordTmpPath = sBasePath & "wordTmpFile\" & thisConn.m_stateForEsCore3.loginInfo.sesId

            ' With no folder or no files, the request returns without writing a download.
            If Not Directory.Exists(sWordTmpPath) Then
                Return
            End If

            Dim v() As String = Directory.GetFiles(sWordTmpPath)

            ' A single file is sent as it is; several files are packed into word.zip in a folder of
            ' this request's own under the base folder.
            If v.Length = 1 Then
                sWordTmpFile = v(0)
            ElseIf v.Length > 1 Then

                ' A new GUID folder per request, so two downloads at once never write the same
                ' word.zip.
                sZipDir = sBasePath & Guid.NewGuid().ToString("N")
                Directory.CreateDirectory(sZipDir)
                sWordTmpFile = sZipDir & "\word.zip"

                ' SharpZipLib writes the archive only at CommitUpdate, after all files have been
                ' added between BeginUpdate and CommitUpdate.
                Dim zf As ICSharpCode.SharpZipLib.Zip.ZipFile = ICSharpCode.SharpZipLib.Zip.ZipFile.Create(sWordTmpFile)
                zf.BeginUpdate()

                For Each sFullPath As String In v
                    If File.Exists(sFullPath) Then
                        ' Each entry is named by Pubfunc.GetPureFileName of the source path.
                        zf.Add(sFullPath, Pubfunc.GetPureFileName(sFullPath, ""))
                    End If
                Next

                zf.CommitUpdate()
                zf.Close()

            Else
                Return
            End If

            Response.AddHeader("Content-Type", "application/octet-stream")
            ' UrlEncode turns spaces into "+", which is then replaced by %20, e.g. "a b.doc"
            ' becomes "a%20b.doc", so the saved name keeps its space.
            Response.AddHeader("Content-Disposition", "attachment;filename=" + Server.UrlEncode(Pubfunc.GetPureFileName(sWordTmpFile, "")).Replace("+", "%20"))
            Response.ContentEncoding = System.Text.Encoding.Default
            Response.WriteFile(sWordTmpFile)
            Response.Flush()
            ' The sent file is deleted after flushing; for a single file this is the source file
            ' itself.
            If File.Exists(sWordTmpFile) Then
                File.Delete(sWordTmpFile)
            End If
            If sZipDir <> "" AndAlso Directory.Exists(sZipDir) Then
                Directory.Delete(sZipDir, True)
            End If

            ' The whole session temp folder is removed, so a repeated request finds no folder and
            ' returns with nothing.
            If Directory.Exists(sWordTmpPath) Then
                Directory.Delete(sWordTmpPath, True)
            End If
            Response.End()
            Response.Close()

        End Sub

    End Class


End Namespace
