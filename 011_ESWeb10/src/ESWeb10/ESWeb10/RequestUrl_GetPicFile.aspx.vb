' Serves picture requests for the page script, choosing the work by the posted flag. Flag 1
' resolves one picture number to a URL. Flag 2 rebuilds the book stored in the session under the
' query key and gets picture data for a posted list. Errors only set the three error fields, which
' the shared reply code at the end turns into JSON sent with an xh-id header.
Namespace ESWeb10.ESWeb10
Public Class RequestUrl_GetPicFile
    Inherits ESBasePage
    ''' <summary>
    ''' Values match the numeric "flag" form field; any other value yields a reply holding only isOk
    ''' true.
    ''' </summary>
    Public Enum EnumCallReason
        kGetFileFowShow = 1
        kGetFilesAfterSelectedNoExpendForm = 2
    End Enum
    Private moBaseBook As BaseBook 'new这个类，为了把cpexcelCtrl合并上去
    Private mbHasError As Boolean = False
    Private miErrNum As Integer = -1
    Private msErrMsg As String = "error"
    Private thisBookKey As String '特有filestamp，用于从session中取book
    Private mhBookDatas As Hashtable '从session中取的book
    ''' <summary>
    ''' Loads the session's book table during Init, before Page_Load needs it for flag 2.
    ''' </summary>
    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        mhBookDatas = Session.Item("bookDatas")
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim jsonString As String = "{isOk:false,errNum:-22,errMsg:'error'}"
        Dim result As New Hashtable
        If Session("conn") Is Nothing Then '会话已失效
            ' Session expiry is recorded as error 60 rather than stopping early, so the common
            ' reply code below still runs.
            mbHasError = True
            miErrNum = 60
            msErrMsg = mRm.GetString("S00272")
        Else
            Dim flag As EnumCallReason
            Try
                flag = CInt(Request.Form("flag"))
                If flag = EnumCallReason.kGetFileFowShow Then '上来用于显示图片
                    Dim picNo As String '照片编号（连同后缀名）
                    Dim picOrLink As Integer '1图片，2链接
                    Dim sUrl As String  '最后获得给js的url
                    picNo = Request.Form("picNo")
                    picOrLink = 1
                    If Not Request.Form("picOrLink") Is Nothing Then
                        picOrLink = CType(Request.Form("picOrLink"), Integer)
                    End If
                    sUrl = ExcelView.GetPicFileToLocal(picNo, thisConn, , picOrLink)

                    result.Add("src", sUrl)
                ElseIf flag = EnumCallReason.kGetFilesAfterSelectedNoExpendForm Then  '上来用于显示其他列图片
                    '增加编号的刷新，编号从session取值
                    '----------1
                    thisBookKey = Request.QueryString("k")
                    ' The key from query value "k" selects the book; if the session has no
                    ' bookDatas table, this lookup throws and the request reports error -45.
                    moBaseBook = New BaseBook(thisConn, mhBookDatas.Item(thisBookKey), True)
                    '----------2
                    Dim data As ArrayList
                    data = JsonTools.JSONto(Request.Form("data"))

                    ' The same list parsed from the posted "data" field is returned as arrFill
                    ' after this call.
                    ExcelView.GetPicAfterSelected(thisBookKey, thisConn, Me, data)
                    result.Add("arrFill", data)
                End If

            Catch ex As Exception
                ' Any failure, including a flag that cannot be converted, is reported as -45 with
                ' the exception message.
                mbHasError = True
                miErrNum = -45
                msErrMsg = ex.Message
            End Try
            

        End If

        result.Add("isOk", Not mbHasError)
        '-------------------以下两部分可选，设置函数默认值或者下行-------------
        If mbHasError Then
            result.Add("errNum", miErrNum)
            result.Add("errMsg", msErrMsg)
        End If
        '----------------------------------------------

        jsonString = JsonTools.toJson(result, False)
        Response.AppendHeader("xh-id", inc.mainfunc.getXHID(Request.Headers))  '当前用户的唯一Session
        Response.Write(jsonString)

        Response.Flush()
        Response.End()
        Response.Close()
    End Sub
End Class
End Namespace
