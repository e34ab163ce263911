' Answers a request with a JSON object that describes a book for Excel export. The object holds
' the record XML, the older template XML, the name and a date. It also holds a filler name, the
' template's export file type, and '|'-joined chart-folder file names for picture and link fields.
' Page_Load builds the book in one of two ways: from session data when sKK is given, or new from
' sRtId and sRcid. GetFileNames then walks each field's cell range, and GetFileNameByNo maps each
' cell value to a file name. Each reply writes the JSON and an xh-id header, then ends the
' response.
Imports System.Xml
Imports System
Imports System.Data
Imports ADODB
Imports System.Text

Namespace ESWeb10.ESWeb10
Public Class ImportExcel
    Inherits ESBasePage
    Private mhBookDatas As Hashtable

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim mhRet As New Hashtable
        Dim jsonOut = "{isOk:false,errNum:-2,errMsg:'error'}"
        ' Without a connection in session, the page replies with errNum -2 and ends. Response.End
        ' stops the page here, so the code below runs only when a session connection exists.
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

        ' All four request values must be present, because Trim on a missing value throws.
        Dim wiId = Request("sRcid").Trim
        Dim sRtId = Request("sRtId").Trim
        Dim sFlag = Request("sFlag").Trim
        Dim sKK = Request("sKK").Trim()
        Dim moBook As WebBook = New WebBook(thisConn, thisConn.localDba)
        Dim mo As BaseBook
        Dim rcXml As String
        Dim tpNodeRoot As XmlElement
        ' With sKK, the book is restored from the session's bookDatas table under that key, and a
        ' new read-only template root built from sRtId becomes its old root. Without sKK, a new
        ' read-only book is opened for record sRcid of template sRtId.
        If sKK <> "" Then
            Dim bookDatas As Hashtable
            bookDatas = Session("bookDatas")
            Dim bookProp = New BookProp(False, sRtId, "", "", False)
            bookProp.IsReadOnly = True
            Dim TpRootOld As XmlElement = Nothing
            moBook.MakeTpRoot(tpNodeRoot, bookProp)
            mo = moBook.loadFromSession(bookDatas(sKK))
            ' Only a book actually restored from session gets the new root as its old root.
            If mo IsNot Nothing Then mo.moTpRootOld = tpNodeRoot
        Else
            Dim bookProp = New BookProp(False, sRtId, wiId, "", False)
            bookProp.IsReadOnly = True
            mo = moBook.NewBook(bookProp, 0, "", "", Nothing, False, False)
        End If

        ' Errors that WebBook reports while loading or creating the book are logged through
        ' errWindow and sent back as errDesc and errNum.
        If moBook.errNumber <> 0 Then
            errWindow.errDebug(Me, moBook.errNumber, moBook.errDesc, True)
            mhRet.Add("isOk", False)
            mhRet.Add("errDesc", moBook.errDesc)
            mhRet.Add("errNum", moBook.errNumber)

            jsonOut = JsonTools.toJson(mhRet, False)
            Response.AppendHeader("xh-id", ESWeb10.inc.mainfunc.getXHID(Request.Headers))
            Response.Write(jsonOut)
            Response.Flush()
            Response.End()
            Response.Close()
            moBook = Nothing
            Exit Sub
        End If

        rcXml = mo.makeRcXml(Nothing, True, False, False, False, -1, Nothing, False, -1, Nothing)
        Dim tpNodeRootOld As String
        ' The old template root is sent when it is set, which happens on the sKK path. Otherwise
        ' the current template root is sent in its place.
        If mo.moTpRootOld Is Nothing Then
            tpNodeRootOld = mo.moTpRoot.OuterXml
        Else
            tpNodeRootOld = mo.moTpRootOld.OuterXml
        End If

        Dim o As BookProp = mo.BookProp
        ' IIf evaluates both branches and yields an empty string when RtName is Nothing.
        Dim sName As String = IIf(o.RtName = Nothing, "", mo.BookProp.RtName)


        Dim sDate As String
        Dim sFilter As String = ""
        Dim oRcDate As cRepCase
        Dim oCmCase As cRepCaseRepo
        ' Flag Q uses today's date and the logged-in user name. Any other flag reads the fill date
        ' and filler user name from the stored case for sRcid. In both cases '-' and the current
        ' culture's date separator are removed from the date text.
        If sFlag = "Q" Then
            sDate = Replace(Replace(DateValue((Today)), "-", ""), Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator, "")
            sFilter = thisConn.m_stateForEsCore3.loginInfo.userName
        Else
            oCmCase = New cRepCaseRepo
            oCmCase.Connect(thisConn.m_stateForEsCore3, "", "")
            oRcDate = oCmCase.GetOne(wiId)
            sDate = Replace(Replace(DateValue(oRcDate.FillDate), "-", ""), Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator, "")
            sFilter = oRcDate.Filler.UserName
        End If

        Dim sServerName As String
        Dim ss As String = "HTTP://"
        If Request.Url.ToString.ToUpper.StartsWith("HTTPS") Then
            ss = "HTTPS://"
        End If
        If Request.ServerVariables("SERVER_PORT") = "80" Then
            sServerName = ss & Request.ServerVariables("SERVER_NAME") & Request.ServerVariables("URL")
        Else
            sServerName = ss & Request.ServerVariables("SERVER_NAME") & ":" & Request.ServerVariables("SERVER_PORT") & Request.ServerVariables("URL")
        End If

        ' Lowercasing first makes the replace match whatever the case:
        ' .../requesturl/importexcel.aspx becomes .../chart/, the same folder that GetFileNameByNo
        ' searches on disk.
        Dim serverUrl As String = sServerName.ToLower.Replace("requesturl/importexcel.aspx", "chart/")

        Dim sPicFN As String = ""
        ' Fields with bt=6 are resolved as pictures (kind 1) into sPicFN. The parent t element's s
        ' attribute gives the range style, and the field's sh, r1, c1, r2 and c2 attributes bound
        ' the cells read from ArrV.
        Dim ps = mo.moTpRoot.SelectNodes("ts/t/f[@bt=6]")
        If ps.Count > 0 Then
            For i = 0 To ps.Count - 1
                Dim sh As Integer = ps.Item(i).Attributes("sh").Value
                Dim r1 As Integer = ps.Item(i).Attributes("r1").Value
                Dim c1 As Integer = ps.Item(i).Attributes("c1").Value
                Dim r2 As Integer = ps.Item(i).Attributes("r2").Value
                Dim c2 As Integer = ps.Item(i).Attributes("c2").Value
                Dim tStyle As CESEnum_TabStyle = CInt(CType(ps.Item(i).ParentNode, XmlElement).GetAttribute("s"))
                GetFileNames(mo.ArrV, sh, r1, r2, c1, c2, tStyle, 1, sPicFN)
            Next
        End If

        Dim sLinkFN As String = ""
        ' Fields with bt=7 are resolved the same way as links (kind 2) into sLinkFN.
        ps = mo.moTpRoot.SelectNodes("ts/t/f[@bt=7]")
        If ps.Count > 0 Then
            For i = 0 To ps.Count - 1
                Dim sh As Integer = ps.Item(i).Attributes("sh").Value
                Dim r1 As Integer = ps.Item(i).Attributes("r1").Value
                Dim c1 As Integer = ps.Item(i).Attributes("c1").Value
                Dim r2 As Integer = ps.Item(i).Attributes("r2").Value
                Dim c2 As Integer = ps.Item(i).Attributes("c2").Value
                Dim tStyle As CESEnum_TabStyle = CInt(CType(ps.Item(i).ParentNode, XmlElement).GetAttribute("s"))
                GetFileNames(mo.ArrV, sh, r1, r2, c1, c2, tStyle, 2, sLinkFN)
            Next
        End If

        Dim oIhhTmpRepo As New cTmpRepo()
        oIhhTmpRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        ' The template record for sRtId supplies exportFileType.
        Dim oIhh As cTmp = oIhhTmpRepo.GetOne(sRtId, CESEnum_KeyName.ID, False)
        Dim ExportFileType As Integer = oIhh.Prop.ExportFileType
        mhRet.Add("exportFileType", ExportFileType)
        mhRet.Add("linkFileNames", sLinkFN)
        mhRet.Add("picFileNames", sPicFN)
        mhRet.Add("serverUrl", serverUrl)
        mhRet.Add("isOk", True)

        ' The XML payloads are URL-encoded so they travel inside the JSON as plain strings.
        ' sFilter is added only when it is non-empty.
        mhRet.Add("rcspec", Server.UrlEncode(rcXml))
        mhRet.Add("tpspecold", Server.UrlEncode(tpNodeRootOld))
        mhRet.Add("sName", sName)
        mhRet.Add("sDate", sDate)
        If sFilter <> "" Then
            mhRet.Add("sFilter", sFilter)
        End If

        jsonOut = JsonTools.toJson(mhRet, False)
        Response.AppendHeader("xh-id", ESWeb10.inc.mainfunc.getXHID(Request.Headers))
        Response.Write(jsonOut)
        Response.Flush()
        Response.End()
        Response.Close()

    End Sub

    ''' <summary>
    ''' Reads values from sheet sh of arrV, using sh - 1 because sh is 1-based, and appends each
    ''' mapped file name to fileNames through f_appItemToList with a '|' separator. Style 1 reads
    ''' the single cell r1,c1; style 2 walks rows r1 to r2 in column c1; style 3 walks columns c1 to
    ''' c2 in row r1. Any other style adds nothing. For example, style 2 with r1=3, r2=5 and c1=2
    ''' reads rows 3, 4 and 5 of column 2.
    ''' </summary>
    Private Sub GetFileNames(ByVal arrV As ArrayList,
                            ByVal sh As Integer,
                            ByVal r1 As Integer,
                            ByVal r2 As Integer,
                            ByVal c1 As Integer,
                            ByVal c2 As Integer,
                            ByVal style As Integer,
                            ByVal linkOrPic As Integer,
                            ByRef fileNames As String)

        Dim sText As String
        If style = 1 Then
            sText = arrV(sh - 1)(r1)(c1).item("v")
            Pubfunc.f_appItemToList(GetFileNameByNo(sText, linkOrPic), fileNames, "|", False)
        ElseIf style = 2 Then
            For i As Integer = r1 To r2
                sText = arrV(sh - 1)(i)(c1).item("v")
                Pubfunc.f_appItemToList(GetFileNameByNo(sText, linkOrPic), fileNames, "|", False)
            Next
        ElseIf style = 3 Then
            For i As Integer = c1 To c2
                sText = arrV(sh - 1)(r1)(i).item("v")
                Pubfunc.f_appItemToList(GetFileNameByNo(sText, linkOrPic), fileNames, "|", False)
            Next
        End If

    End Sub

    Private Function GetFileNameByNo(ByVal no As String,
                                     ByVal picorlink As Integer) As String
        ' An empty cell value maps to Nothing, before any disk lookup.
        If no = "" Then
            Return Nothing
        End If
        Dim sPath As String = Server.MapPath("..//chart//")
        If picorlink = 1 Then
            ' For pictures, Dir returns the first file named exactly the value plus any extension,
            ' or an empty string when none matches.
            Dim sPicFileName = Dir(sPath & no & ".*")
            Return sPicFileName
        Else
            Try
                ' Links match by prefix and return the file name of the first hit. A lookup error
                ' and no match both return Nothing.
                Dim arr1 = System.IO.Directory.GetFiles(sPath, no & "*.*")
                If arr1.Length > 0 Then
                    Return System.IO.Path.GetFileName(arr1(0))
                End If
            Catch ex As Exception
            End Try
        End If
    End Function
End Class
End Namespace
