Namespace ESWeb10.ESWeb10
''' <summary>
''' Puts a signature into one cell of a session workbook and records it in the case_pic table. The
''' signature comes either from a drawn Base64 image or from a posted existing signature. Page_Load
''' merges the posted sheet data into the book, copies it to the local database, marks the cell's
''' content as signed, and calls insertSign to replace the cell's row. It then stores the book back
''' in the session. The reply always echoes the sign type, name, path and URL, even when an error
''' occurred.
''' </summary>
Public Class SetSignContent
    Inherits ESBasePage
    Private mbHasError As Boolean = False
    Private thisBookData As BookData
    Private thisBookKey As String
    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        mhBookDatas = Session("bookDatas")
    End Sub
    Private mhBookDatas As Hashtable
    Private m_oDba As CLDBCommon.IDBAccessor
    ''' <summary>
    ''' Holds sheet, row and column, indexes 0 to 2, parsed from sCell.
    ''' </summary>
    Private m_arrCell(2) As Integer
    Private m_sRtfId As String
    Private m_sSignId As String
    Private m_sSignName As String = ""
    Private m_sSignPath As String = ""
    Private m_sSignUrl As String = ""
    Private miErrNum As Integer = -1
    Private msErrMsg As String = "error"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack = False Then
            Dim sJson As String = "{isOk:false,errNum:-9,errMsg:'error'}"
            Dim ohs As New Hashtable
            Dim sType As String = "Select"
            m_oDba = Me.thisConn.localDba
            If Session("conn") Is Nothing Then
                mbHasError = True
                miErrNum = 60
                msErrMsg = mRm.GetString("S00272")
            Else
                Try
                    sType = Request.Form("signType")
                    thisBookKey = Request.QueryString("kk")
                    m_sRtfId = Request.Form("rtfId")
                    ' Write saves the drawn image and uses signId "0". Select takes id, name and
                    ' path from the form. Any other type leaves the name, path and URL empty.
                    If sType = "Write" Then
                        m_sSignId = "0"
                        Dim sImg As String = Request.Form("signImage")
                        SaveSignImage(sImg, m_sSignName, m_sSignPath, m_sSignUrl)
                    ElseIf sType = "Select" Then
                        m_sSignId = Request.Form("signId")
                        m_sSignName = Request.Form("signName")
                        m_sSignPath = Request.Form("signPath")
                    End If
                    Dim sCell As String = Request.Form("sCell")
                    ' sCell must be "sheet|row|col". Missing parts or non-numeric parts throw, and
                    ' the error is reported as -34.
                    Dim sC() = sCell.Split("|")
                    m_arrCell(0) = CInt(sC(0))
                    m_arrCell(1) = CInt(sC(1))
                    m_arrCell(2) = CInt(sC(2))


                    ' The query key kk, not k, picks the book data from the session table.
                    thisBookData = mhBookDatas(thisBookKey)
                    Dim moBaseBook As New BaseBook(thisConn, thisBookData, False)
                    Dim sData As String = Request.Form("data")
                    moBaseBook.moArrV = inc.mainfunc.joinClnArrvToSession(sData, Me.Page, thisBookKey, False)
                    moBaseBook.xl_2_localDb()
                    Dim iTbdtRttId As Integer
                    ' GetRttId returns through its second argument the id that SetSignContent
                    ' needs.
                    moBaseBook.GetRttId(m_sRtfId, iTbdtRttId)
                    moBaseBook.SetSignContent(m_sRtfId, iTbdtRttId, m_sSignId)
                    insertSign()

                    ' The changed book goes back to the session so that later requests see the
                    ' signature.
                    EsWebCore.SaveBookToSession(Me, moBaseBook)

                Catch ex As Exception
                    mbHasError = True
                    miErrNum = -34
                    msErrMsg = ex.Message
                End Try

            End If
            ohs.Add("isOk", Not mbHasError)
            ohs.Add("signType", sType)
            ohs.Add("signName", m_sSignName)
            ohs.Add("signPath", m_sSignPath)
            ohs.Add("signUrl", m_sSignUrl)
            If mbHasError Then
                ohs.Add("errNum", miErrNum)
                ohs.Add("errMsg", msErrMsg)
            End If
            sJson = JsonTools.toJson(ohs)
            Response.AppendHeader("xh-id", inc.getXHID(Request.Headers))
            Response.Write(sJson)
            Response.Flush()
            Response.End()
            Response.Close()
        End If
    End Sub
    ''' <summary>
    ''' Decodes the Base64 text to bytes and saves it as a PNG in the login work directory, under a
    ''' random name. Its URL is "../chart/" plus that name. Bad Base64 or non-image bytes throw, and
    ''' the caller reports the error. The function returns True on every path that does not throw.
    ''' </summary>
    Private Function SaveSignImage(imgStr As String, ByRef name As String, ByRef path As String, ByRef url As String) As Boolean
        Dim arrImg As Byte() = Convert.FromBase64String(imgStr)
        ' The stream stays open until the image is saved, because an Image built by FromStream
        ' needs its stream during that time.
        Using ms As New System.IO.MemoryStream(arrImg)
        Using ig As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
        Dim fName = GetRndName() & ".png"
        Dim newPath As String = Me.thisConn.m_stateForEsCore3.loginInfo.workDir & "\\" & fName
        Dim newUrl As String = "../chart/" & fName
        ig.Save(newPath, System.Drawing.Imaging.ImageFormat.Png)
        name = fName
        path = newPath
        url = newUrl
        End Using
        End Using
        Return True
    End Function
    ''' <summary>
    ''' Replaces the case_pic row for this book key, cell and rtfId: first it deletes any matching
    ''' row, then it inserts a new one with state 1.
    ''' </summary>
    Private Function insertSign() As Boolean
        Dim cESPs As New CLDBCommon.cESParams
        cESPs.SetText(0, "kk", thisBookKey)
        cESPs.SetInt(1, "sh", m_arrCell(0))
        cESPs.SetInt(2, "r", m_arrCell(1))
        cESPs.SetInt(3, "c", m_arrCell(2))
        cESPs.SetText(4, "rtfId", m_sRtfId)

        m_oDba.DeleteTable("case_pic", cESPs)

        Dim theCESPs As New CLDBCommon.cESParams
        theCESPs.SetText(0, "kk", thisBookKey)
        theCESPs.SetText(1, "no", "")
        theCESPs.SetInt(2, "state", 1)
        ' The file name is split at its dots. For example, "abc.png" gives the name "abc" and the
        ' type ".png". A name without a dot throws here.
        theCESPs.SetText(3, "name", m_sSignName.Split(".")(0))
        theCESPs.SetText(4, "type", "." & m_sSignName.Split(".")(1))
        theCESPs.SetText(5, "path", m_sSignPath)
        theCESPs.SetText(6, "rtfId", m_sRtfId)
        theCESPs.SetInt(7, "sh", m_arrCell(0))
        theCESPs.SetInt(8, "r", m_arrCell(1))
        theCESPs.SetInt(9, "c", m_arrCell(2))

        m_oDba.InsertTable("case_pic", theCESPs)
        Return True
    End Function


End Class
End Namespace
