' Saves values posted by the browser for an open workbook into the local database and answers with
' JSON. Page_Init picks up the session's table of open books so that Page_Load can find the book
' by the kk query key. The posted data is merged into the session copy and then written through
' BaseBook.xl_2_localDb.
Imports ESWeb10.ESWeb10.inc

Namespace ESWeb10.ESWeb10

Class commitValue
    Inherits ESBasePage
    Dim mbHasError As Boolean = False
    Dim thisBookData As BookData
    Dim thisBookKey As String
    Dim mhBookDatas As Hashtable
    Dim m_oDba As CLDBCommon.IDBAccessor


    ''' <summary>
    ''' Error number and message sent when mbHasError is set: 60 for a missing session, and -34 with
    ''' the exception text for any failure while saving.
    ''' </summary>
    Dim miErrNum As Integer = -1
    Dim msErrMsg As String = "error"


    Protected Sub Page_Init1(sender As Object, e As EventArgs) Handles Me.Init
        mhBookDatas = CType(Session("bookDatas"), Hashtable)
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If IsPostBack = False Then
            Dim sResponse As String = "{isOk:false,errNum:-9,errMsg:'error'}"
            Dim oRetData As New Hashtable
            '获取当前连接的数据库
            m_oDba = thisConn.localDba
            If Session("conn") Is Nothing Then
                mbHasError = True
                miErrNum = 60
                msErrMsg = mRm.GetString("S00272")
            Else
                Try
                    thisBookKey = Request.QueryString("kk")
                    ' If the session has no bookDatas table, indexing it throws, and that is
                    ' reported as -34.
                    thisBookData = CType(mhBookDatas(thisBookKey), BookData)
                    Dim oBaseBook As New BaseBook(thisConn, thisBookData, False, Nothing, False)
                    Dim sRng As String = Request.Form("data")
                    ' The merged array returned for this book becomes the workbook's value array
                    ' before it is written to the local database.
                    oBaseBook.moArrV = mainfunc.joinClnArrvToSession(sRng, Page, thisBookKey, False)
                    oBaseBook.xl_2_localDb("", False, Nothing)
                Catch ex As Exception
                    mbHasError = True
                    miErrNum = -34
                    msErrMsg = ex.Message
                End Try
            End If

            oRetData.Add("isOk", Not mbHasError)
            If mbHasError Then
                oRetData.Add("errNum", miErrNum)
                oRetData.Add("errMsg", msErrMsg)
            End If 'mbHasError
            sResponse = JsonTools.toJson(oRetData, False)
            Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
            Response.Write(sResponse)
            Response.Flush()
            Response.End()
            Response.Close()
        End If


    End Sub

End Class

End Namespace
