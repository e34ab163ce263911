' Drives the card reader through ReaderApi and turns the files it leaves in BASEPATH into an
' IdCardInfo. ReadIDCard authenticates the card, clears any old zp.bmp and asks the reader to dump
' the content. It then parses wz.txt and the photo (read types 1 and 2) or newadd.txt (type 3).
' Failures inside a read go into the returned object's ErrNumber and ErrDesc. Afterwards the dump
' files are deleted and the port is closed, so InitComm has to run again before the next read.
Option Compare Text
Option Explicit On
Imports System.IO
Imports System.Text

Public Class IdCardReader
    Dim BASEPATH As String = ""
    ''' <summary>
    ''' Holds what InitComm or InitCommExt returned; set by New and by InitComm.
    ''' </summary>
    Dim m_iPort As Integer

    ''' <summary>
    ''' Maps the two-digit ethnic code from wz.txt to its name. Codes "01" to "56" each have a name;
    ''' any other value falls through to the default set on the next line.
    ''' </summary>
    Private Function EthnicIDtoText(ethnicId As String) As String
        Dim ethnicStr As String = "其他"
        Select Case ethnicId
            Case "01"
                ethnicStr = "汉"
            Case "02"
                ethnicStr = "蒙古"
            Case "03"
                ethnicStr = "回"
            Case "04"
                ethnicStr = "藏"
            Case "05"
                ethnicStr = "维吾尔"
            Case "06"
                ethnicStr = "苗"
            Case "07"
                ethnicStr = "彝"
            Case "08"
                ethnicStr = "壮"
            Case "09"
                ethnicStr = "布依"
            Case "10"
                ethnicStr = "朝鲜"
            Case "11"
                ethnicStr = "满"
            Case "12"
                ethnicStr = "侗"
            Case "13"
                ethnicStr = "瑶"
            Case "14"
                ethnicStr = "白"
            Case "15"
                ethnicStr = "土家"
            Case "16"
                ethnicStr = "哈尼"
            Case "17"
                ethnicStr = "哈萨克"
            Case "18"
                ethnicStr = "傣"
            Case "19"
                ethnicStr = "黎"
            Case "20"
                ethnicStr = "傈僳"
            Case "21"
                ethnicStr = "佤"
            Case "22"
                ethnicStr = "畲"
            Case "23"
                ethnicStr = "高山"
            Case "24"
                ethnicStr = "拉祜"
            Case "25"
                ethnicStr = "水"
            Case "26"
                ethnicStr = "东乡"
            Case "27"
                ethnicStr = "纳西"
            Case "28"
                ethnicStr = "景颇"
            Case "29"
                ethnicStr = "柯尔克孜"
            Case "30"
                ethnicStr = "土"
            Case "31"
                ethnicStr = "达斡尔"
            Case "32"
                ethnicStr = "仫佬"
            Case "33"
                ethnicStr = "羌"
            Case "34"
                ethnicStr = "布朗"
            Case "35"
                ethnicStr = "撒拉"
            Case "36"
                ethnicStr = "毛南"
            Case "37"
                ethnicStr = "仡佬"
            Case "38"
                ethnicStr = "锡伯"
            Case "39"
                ethnicStr = "阿昌"
            Case "40"
                ethnicStr = "普米"
            Case "41"
                ethnicStr = "塔吉克"
            Case "42"
                ethnicStr = "怒"
            Case "43"
                ethnicStr = "乌孜别克"
            Case "44"
                ethnicStr = "俄罗斯"
            Case "45"
                ethnicStr = "鄂温克"
            Case "46"
                ethnicStr = "德昂"
            Case "47"
                ethnicStr = "保安"
            Case "48"
                ethnicStr = "裕固"
            Case "49"
                ethnicStr = "京"
            Case "50"
                ethnicStr = "塔塔尔"
            Case "51"
                ethnicStr = "独龙"
            Case "52"
                ethnicStr = "鄂伦春"
            Case "53"
                ethnicStr = "赫哲"
            Case "54"
                ethnicStr = "门巴"
            Case "55"
                ethnicStr = "珞巴"
            Case "56"
                ethnicStr = "基诺"
        End Select

        Return ethnicStr
    End Function

    ''' <summary>
    ''' Handles only "1", "2", "0" and "9". Any other character returns the parse-error text instead
    ''' of throwing, so the rest of the card still parses.
    ''' </summary>
    Private Function SexIDtoText(sexId As String) As String

        If sexId = "1" Then
            Return "男"
        ElseIf sexId = "2" Then
            Return "女"
        ElseIf sexId = "0" Then
            Return "未知"
        ElseIf sexId = "9" Then
            Return "未说明"
        End If

        Return "性别解析出错"
    End Function

    ''' <summary>
    ''' path is the folder that is searched for the reader's output files. A port of 0 selects
    ''' InitCommExt; any other value is passed to InitComm.
    ''' </summary>
    Sub New(path As String, Optional port As Integer = 0)
        BASEPATH = path
        If (port = 0) Then
            m_iPort = ReaderApi.InitCommExt()
        Else
            m_iPort = ReaderApi.InitComm(port)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same port choice as the constructor; ReadIDCard closes the port when it finishes,
    ''' so this reopens it for a further read.
    ''' </summary>
    Sub InitComm(Optional port As Integer = 0)
        If (port = 0) Then
            m_iPort = ReaderApi.InitCommExt()
        Else
            m_iPort = ReaderApi.InitComm(port)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when GetSAMStatus returns exactly 1.
    ''' </summary>
    Function Inspect() As Boolean
        If ReaderApi.GetSAMStatus() = 1 Then
            Return True
        End If
        Return False
    End Function

    Sub Close()
        ReaderApi.CloseComm()
    End Sub

    ''' <summary>
    ''' Removes the reader's output so that a later read can't parse stale data. zp.bmp is not
    ''' deleted here; ReadIDCard deletes it before reading.
    ''' </summary>
    Private Sub _DeleteFiles()
        System.IO.File.Delete(BASEPATH & "\wz.txt")
        System.IO.File.Delete(BASEPATH & "\xp.wlt")
        System.IO.File.Delete(BASEPATH & "\newadd.txt")
        System.IO.File.Delete(BASEPATH & "\fp.dat")
    End Sub

    ''' <summary>
    ''' Makes an eight-digit field dotted for CDate: "12345678" becomes "123456.78" and then
    ''' "1234.56.78". Inserting at 6 first keeps that index valid, because inserting at 4 first
    ''' would shift it by one.
    ''' </summary>
    Private Function _StringToDate(s As String) As String
        Dim t As String = s.Insert(6, ".")
        t = t.Insert(4, ".")
        Return t
    End Function

    Private Function _GetTextInfo(ByRef info As IdCardInfo) As Boolean
        Try
            If Not (File.Exists(BASEPATH & "\wz.txt")) Then
                Throw New Exception
            End If

            Dim _content As String, str As StreamReader = Nothing
            _content = ""
            str = New StreamReader(BASEPATH & "\wz.txt", Encoding.Unicode)

            ' Peek returns -1 at end of file, so the loop stops there. Each ReadLine overwrites
            ' _content, so only the last line is kept.
            While (str.Peek() > 0)
                _content = str.ReadLine()
            End While

            str.Close()
            str = Nothing

            ' The record is 256 bytes of UTF-16, which is 128 characters, so the byte ranges below
            ' are halved. Name bytes 1-30 are characters 0-14, sex is character 15, and the
            ' reserved part is characters 110-127.
            If _content.Length = 128 Then
                ' 姓名，保存于文件wz.txt第一行前30字节；
                ' 性别，保存于文件wz.txt第一行31－32字节，以Unicode字符表示；
                ' 民族，保存于文件wz.txt第一行33－36字节，以Unicode字符表示；
                ' 出生日期，保存于文件wz.txt第一行37－52字节，以Unicode字符表示；
                ' 住址，保存于文件wz.txt第一行53－122字节，以Unicode字符表示；
                ' 公民身份号码，保存于文件wz.txt第一行123－158字节，以Unicode字符表示；
                ' 签发机关，保存于文件wz.txt第一行159－188字节（第二行前30字节），以Unicode字符表示；
                ' 有效开始日期，保存于文件wz.txt第一行（第二行）189－204字节，以Unicode字符表示；
                ' 有效截止日期，保存于文件wz.txt第一行（第二行）205－220字节，以Unicode字符表示；
                ' 预留字节保存于文件wz.txt第一行（第二行）221－256字节，以Unicode字符表示；

                With info
                    ' Substrings are taken as they are, with no trimming of padding in fixed-width
                    ' fields such as Name, Addr and Office.
                    .Name = _content.Substring(0, 15)
                    .Sex = SexIDtoText(_content.Substring(15, 1))
                    .Ethnic = EthnicIDtoText(_content.Substring(16, 2))
                    ' CDate parses with the current culture. A date field it can't read throws,
                    ' and the Catch below handles it.
                    .BirthDay = CDate(_StringToDate(_content.Substring(18, 8)))
                    .Addr = _content.Substring(26, 35)
                    .Id = _content.Substring(61, 18)
                    .Office = _content.Substring(79, 15)
                    .StartDate = CDate(_StringToDate(_content.Substring(94, 8)))
                    ' When the end-date field holds this marker instead of digits, EndDate keeps
                    ' the default Date value.
                    If Not _content.Substring(102, 8).Contains("长期") Then
                        .EndDate = CDate(_StringToDate(_content.Substring(102, 8)))
                    End If
                End With

            Else
                info.ErrNumber = ERR_NUMBER.API_ERR
                info.ErrDesc = "解析错误，内容长度不符合要求"
                Return False
            End If

            Return True
        Catch ex As Exception
            info.ErrNumber = ERR_NUMBER.API_ERR
            info.ErrDesc = "未能成功读取信息，请直接启动客户端，避免使用Excel登录客户端 " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses zp.bmp if it exists. Otherwise it asks GetBmpPhoto to convert xp.wlt and expects zp.bmp
    ''' to have been written when the status is 1. Having neither file is routed to the Catch.
    ''' </summary>
    Private Function _GetPhoto(ByRef info As IdCardInfo) As Boolean
        Try
            If (File.Exists(BASEPATH & "\zp.bmp")) Then
                info.PhotPath = BASEPATH & "\zp.bmp"
                ' Copies the image into a new Bitmap so that the stream and file can close when
                ' the Using blocks end; an image made by FromStream needs its stream to stay open.
                Using strm = File.Open(info.PhotPath, FileMode.Open)
                    Using img = System.Drawing.Image.FromStream(strm)
                        info.Photo = New System.Drawing.Bitmap(img)
                    End Using
                End Using
                Return True
            ElseIf (File.Exists(BASEPATH & "\xp.wlt")) Then
                Dim ping = BASEPATH & "\xp.wlt"
                Dim status = ReaderApi.GetBmpPhoto(ping)
                If (status = 1) Then
                    info.PhotPath = BASEPATH & "\zp.bmp"
                    Using strm = File.Open(info.PhotPath, FileMode.Open)
                        Using img = System.Drawing.Image.FromStream(strm)
                            info.Photo = New System.Drawing.Bitmap(img)
                        End Using
                    End Using
                    Return True
                Else
                    info.ErrNumber = ERR_NUMBER.API_ERR
                    info.ErrDesc = "照片解析失败"
                    Return False
                End If
            Else
                Throw New Exception
            End If
        Catch
            info.ErrNumber = ERR_NUMBER.API_ERR
            info.ErrDesc = "未能成功读取信息，请直接启动客户端，避免使用Excel登录客户端"
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Keeps only the last line of newadd.txt in NewAddr and returns False when the file is absent.
    ''' There is no Try here, so read errors reach ReadIDCard's Catch.
    ''' </summary>
    Private Function _GetNewAdd(ByRef info As IdCardInfo) As Boolean
        If Not File.Exists(BASEPATH & "\newadd.txt") Then
            Return False
        End If

        Dim str As StreamReader = New StreamReader(BASEPATH & "\newadd.txt", Encoding.Unicode)

        While (str.Peek() > 0)
            info.NewAddr = str.ReadLine()
        End While

        str.Close()
        str = Nothing

        Return True
    End Function

    ''' <summary>
    ''' readType goes to Read_Content unchanged and also selects the parsing: 1 or 2 parse the text
    ''' and photo, 3 reads the new address, and any other value parses nothing.
    ''' </summary>
    Function ReadIDCard(Optional readType As Integer = 2) As IdCardInfo
        Dim info As IdCardInfo = New IdCardInfo
        Try

            ' auth
            Dim authStatus As Integer = ReaderApi.Authenticate()
            If authStatus <> 1 Then
                info.ErrNumber = ERR_NUMBER.NO_ID_CARD
                info.ErrDesc = CStr(authStatus) & " 未放卡或者卡片放置不不正确"
                GoTo final
            End If

            ' Deleting zp.bmp here stops _GetPhoto from returning a picture left over from an
            ' earlier card.
            File.Delete(BASEPATH & "\zp.bmp")
            ' read
            Dim retstatus As Integer = ReaderApi.Read_Content(readType)
            If retstatus <> 1 Then
                info.ErrNumber = ERR_NUMBER.GET_ID_CARD_INFO_ERR
                info.ErrDesc = CStr(retstatus) & " 读卡出错"
                GoTo final
            End If

            If readType = 1 Or readType = 2 Then
                ' Return values are ignored and failures show only in info. If both helpers fail,
                ' the photo's ErrDesc replaces the text one.
                _GetTextInfo(info)
                _GetPhoto(info)
            ElseIf readType = 3 Then
                _GetNewAdd(info)
            End If

        Catch e As Exception
            info.ErrNumber = ERR_NUMBER.API_ERR
            info.ErrDesc = e.Message
        End Try
' Each GoTo and the Catch end here, so the files are deleted and the port is closed before info is
' returned.
final:
        _DeleteFiles()
        Close()
        Return info
    End Function
End Class
