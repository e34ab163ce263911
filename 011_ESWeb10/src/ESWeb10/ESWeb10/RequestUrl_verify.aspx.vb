' Checks the posted sheet data of a session workbook before it is saved, and returns a JSON
' verdict. Page_Init1 loads the session's bookDatas table, and the query key k picks the book.
' Page_Load merges the posted data into the book and may run auto-id formulas. It then copies the
' book to the local database and may check required cells. Failed cells collected by ValidNotNull_
' go to makeErrMsg, which builds an HTML message grouped by sheet. Every path writes a single JSON
' body with an xh-id header.
Imports System.Web
Namespace ESWeb10.ESWeb10
Partial Public Class RequestUrl_verify
    Inherits ESBasePage

    Private moBaseBook As BaseBook
    Private msReturn As String = ""
    Private thisBookData As BookData
    Private thisBookKey As String
    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        mhBookDatas = Session("bookDatas")
    End Sub
    Private mhBookDatas As Hashtable
    Const ExceptionErrNo As Integer = -2
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ohReturn As New Hashtable
        ' This hand-built fallback is overwritten on every path that reaches the Finally block.
        Dim sReturn As String = "{isOk:false,errNum:" & ExceptionErrNo.ToString() & ",errMsg:'error'}"
        ' With no connection the error JSON is written and Response.End stops the request, so the
        ' code below does not run.
        If Session("conn") Is Nothing Then
            ohReturn.Add("isOk", False)
            ohReturn.Add("errNum", ExceptionErrNo)
            ohReturn.Add("errMsg", mRm.GetString("S00272"))
            sReturn = JsonTools.toJson(ohReturn)
            Response.AppendHeader("xh-id", inc.getXHID(Request.Headers))
            Response.Write(sReturn)
            Response.Flush()
            Response.End()
            Response.Close()
        End If
        thisBookKey = Request.QueryString("k")


        Dim bErrHitExit As Boolean = False
        ' ValidNotNull_ fills row by reference, and it is returned as errSheetNo.
        Dim row As Integer = -1 '定位到实在的 rowIndex 或 colIndex
        Dim errNum As Integer = -1
        Dim sErrMsg As String = "error"
        Dim aErrSpec As New ArrayList
        Dim bDoValidNotNull As Boolean = True, bDoValidType As Boolean = True
        Try
            moBaseBook = New BaseBook(thisConn, mhBookDatas(thisBookKey), True)
            Dim sData As String = Request.Form("data")
            moBaseBook.moArrV = inc.mainfunc.joinClnArrvToSession(sData, Me.Page, thisBookKey, False)
            ' If verify is "false", both checks are switched off. Only when verify is absent is
            ' verifynull read, and verifynull="false" switches off just the not-null check.
            If Request.Form("verify") IsNot Nothing Then
                If Request.Form("verify") = "false" Then
                    bDoValidNotNull = False : bDoValidType = False
                End If
            ElseIf Request.Form("verifynull") IsNot Nothing Then
                If Request.Form("verifynull") = "false" Then
                    bDoValidNotNull = False
                End If
            End If

            ' Auto-id formulas are computed only when the not-null check is on, and before
            ' xl_2_localDb.
            If bDoValidNotNull Then
                Dim arrErrScope As New ArrayList()
                moBaseBook.CalFormulasOnAutoIdsBeforeSave(arrErrScope)
            End If

            ' Any failure of xl_2_localDb or ValidNotNull_ is raised with the book's
            ' ErrDescription, so the Catch block reports it with errNum -2.
            If moBaseBook.xl_2_localDb() = False Then
                Throw New Exception(moBaseBook.ErrDescription)
            End If

            If bDoValidNotNull Then

                Dim bNotNullPassed As Boolean
                ' The return value reports whether the check itself ran; bNotNullPassed reports
                ' whether the data passed.
                If moBaseBook.ValidNotNull_(bNotNullPassed, row, aErrSpec) = False Then
                    Throw New Exception(moBaseBook.ErrDescription)
                End If
                If bNotNullPassed = False Then
                    bErrHitExit = True
                End If
            End If

            ' On success the reply holds only isOk:true; the error fields are added only when a
            ' cell failed.
            ohReturn.Add("isOk", Not bErrHitExit)
            If bErrHitExit Then
                ohReturn.Add("errSheetNo", row)
                ohReturn.Add("errSpec", aErrSpec)
                ohReturn.Add("errNum", errNum)
                sErrMsg = makeErrMsg(aErrSpec)
                ohReturn.Add("errMsg", sErrMsg)

            End If
            sReturn = JsonTools.toJson(ohReturn)
        Catch ex As Exception
            ' The exception text goes through toJSON_execTranslate before it is placed inside the
            ' double quotes.
            sReturn = "{isOk:false,errNum:" & ExceptionErrNo.ToString() & ",errMsg:""" & JsonTools.toJSON_execTranslate(ex.Message) & """}"
        Finally
            ' Runs after success or failure, so exactly one body is written.
            Response.AppendHeader("xh-id", inc.getXHID(Request.Headers))
            Response.Write(sReturn)
            Response.Flush()
            Response.End()
            Response.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Builds the message from a list of Hashtables. An entry with pp carries ready-made tip text.
    ''' An entry with trequired names a required range rng. Any other entry lists a cell r,c under
    ''' error kind err on zero-based sheet t.
    ''' </summary>
    Private Function makeErrMsg(arrErrSpec) As String
        If arrErrSpec Is Nothing Then Return "error"
        Dim ohOneSheet As Hashtable
        Dim oh As Hashtable
        Dim eSheet As IEnumerator
        Dim oSheetNo As Object
        Dim xeBK As Xml.XmlElement
        Dim sErrMsg As String = ""
        If arrErrSpec.GetType().Name.ToLower() <> "arraylist" Then
            Return sErrMsg
        End If
        Dim sExistedVCell As String = ""
        Dim pNeedTip As String = ""
        eSheet = arrErrSpec.GetEnumerator()
        ohOneSheet = New Hashtable()
        Do While eSheet.MoveNext()
            oh = eSheet.Current
            Dim t As Integer = oh("t")
            ' A pp tip is appended only if its text does not already occur in the collected tips,
            ' which prevents repeats.
            If oh.ContainsKey("pp") Then
                pNeedTip = oh("pp")
                If sExistedVCell.IndexOf(pNeedTip) < 0 Then
                    sExistedVCell &= pNeedTip & vbCrLf
                End If
                ' 处理必填项 
            ElseIf oh.ContainsKey("trequired") Then
                pNeedTip = rmFunc(mRm.GetString("S28626"), oh("rng"))
                sExistedVCell &= pNeedTip & vbCrLf
            Else
                Dim ohOneError As Hashtable
                ' Each sheet gets one bucket table, keyed by t as a string, with the kinds "*",
                ' "#" and "d".
                If (ohOneSheet.ContainsKey(t.ToString())) Then
                    ohOneError = ohOneSheet(t.ToString())
                Else
                    ohOneError = New Hashtable()
                    ohOneError.Add("*", "")
                    ohOneError.Add("#", "")
                    ohOneError.Add("d", "")
                    ohOneSheet.Add(t.ToString(), ohOneError)
                End If
                ' Each cell adds ",cell" to its kind. For example, two cells X and Y give ",X,Y",
                ' and Substring(1) below turns this into "X,Y". Only those three kinds are
                ' printed.
                ohOneError(oh("err")) &= "," & PubWeb.CellCombiner(oh("r"), oh("c"))
            End If
        Loop
        If sExistedVCell <> "" Then
            sErrMsg = vbCrLf & sExistedVCell & vbCrLf
        End If
        eSheet = ohOneSheet.GetEnumerator()


        ' Sheet names come from the template XML. The sh attribute i is one-based, so t=0 matches
        ' sh[@i=1]. Hashtable enumeration order is unspecified, so sheets are not sorted.
        xeBK = moBaseBook.moTpRoot.SelectSingleNode("WebContent/bk")
        Do While eSheet.MoveNext()
            oSheetNo = eSheet.Current
            Dim xe As Xml.XmlElement = xeBK.SelectSingleNode("sh[@i=" & (CInt(oSheetNo.key) + 1) & "]")
            sErrMsg &= vbCrLf & Space(2) & rmFunc(mRm.GetString("S00414"), xe.GetAttribute("n")) & vbCrLf
            oh = oSheetNo.value
            If oh("*") <> "" Then
                sErrMsg &= Space(6) & oh("*").Substring(1) & Space(1) & mRm.GetString("S00415") & vbCrLf
            End If
            If oh("#") <> "" Then
                sErrMsg &= Space(6) & oh("#").Substring(1) & Space(1) & mRm.GetString("S00416") & vbCrLf
            End If
            If oh("d") <> "" Then
                sErrMsg &= Space(6) & oh("d").Substring(1) & Space(1) & mRm.GetString("S00417") & vbCrLf
            End If
        Loop
        ' The text is HTML-encoded before line breaks become <br> and spaces become &nbsp;, so the
        ' added tags are not encoded themselves. The result is meant for HTML display.
        sErrMsg = HttpUtility.HtmlEncode(sErrMsg).Replace(vbCrLf, "<br>").Replace(" ", "&nbsp;")
        Return sErrMsg
    End Function
End Class
End Namespace
