''' <summary>
''' A modal dialog that polls an ID card reader and hands the card's data back to its caller.
''' showAndReturn stores the client path before calling ShowDialog, so Load can build the reader
''' from it. Load starts the timer only when the device check passes. Each tick reads a card into
''' the shared m_oInfo field, updates the labels, and stops polling after a success or an API error.
''' Pressing OK turns m_oInfo into a Hashtable for the caller, while Escape cancels.
''' </summary>
Public Class IdCardReaderForm

    Private m_sRtId As String
    ''' <summary>
    ''' 卡口号
    ''' </summary>
    ''' <remarks></remarks>
    Private m_sKk As String

    ''' <summary>
    ''' 标准名称
    ''' </summary>
    ''' <remarks></remarks>
    Private m_sStdName As String

    ''' <summary>
    ''' 身份证阅读器的DLL句柄
    ''' </summary>
    ''' <remarks></remarks>
    Dim m_oReader As IdCardReader
    ''' <summary>
    ''' 身份证信息
    ''' </summary>
    ''' <remarks></remarks>
    Dim m_oInfo As IdCardInfo

    Dim m_lhwnd As Integer

    Dim m_sClientPath As String

    ''' <summary>
    ''' keydown事件，监听按下ESC键返回Cancel
    ''' </summary>
    Private Sub IdCardReaderForm_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Escape sets Cancel, so showAndReturn returns False and leaves the caller's info
        ' untouched.
        If (e.KeyValue = Keys.Escape) Then
            DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        End If
    End Sub

    Private Sub IdCardReaderForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_oReader = New IdCardReader(m_sClientPath, 0)
        ' If the check fails the timer is never enabled, so m_oInfo stays Nothing and a later OK
        ' yields no info.
        If m_oReader.Inspect() Then
            pic_state.Image = My.Resources.greenlight
            t_Reader.Enabled = True
        Else
            lb_state.Text = "设备检测失败，请连接设备"
        End If
    End Sub

    ''' <summary>
    ''' 在界面上显示身份证阅读器读到的信息
    ''' </summary>
    ''' <param name="info"></param>
    ''' <remarks></remarks>
    Private Sub ShowInfo(ByVal info As IdCardInfo)
        With info
        lb_name.Text = .Name
        lb_sex.Text = .Sex
        lb_ethnic.Text = .Ethnic
        ' Dates are shown only when both the birthday and the start date are set (not MinValue);
        ' the end date is not checked. A birthday of 1990-05-03 shows "1990", "5" and "3", because
        ' Integer.ToString adds no leading zero.
        If (.BirthDay <> System.DateTime.MinValue And .StartDate <> System.DateTime.MinValue) Then
            lb_year.Text = .BirthDay.Year.ToString()
            lb_month.Text = .BirthDay.Month.ToString()
            lb_day.Text = .BirthDay.Day.ToString()
            lb_date.Text = Format(.StartDate, "yyyy.MM.dd") & "-" & Format(.EndDate, "yyyy.MM.dd")
        Else
            lb_year.Text = ""
            lb_month.Text = ""
            lb_day.Text = ""
            lb_date.Text = ""
        End If
        lb_addr.Text = .Addr
        lb_id.Text = .Id
        lb_office.Text = .Office
        lb_newaddr.Text = .NewAddr
        pic_photo.Image = .Photo
        End With
    End Sub


    ''' <summary>
    ''' 每隔一秒读一次身份证
    ''' </summary>
    Private Sub t_Reader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles t_Reader.Tick
        ' Communication is re-initialised on every tick, before each read attempt.
        m_oReader.InitComm(0)
        m_oInfo = m_oReader.ReadIDCard(2)
        ' Success and API errors disable the timer, so a good read stays in m_oInfo. No-card and
        ' read errors keep polling and retry on the next tick. Any other code leaves the status
        ' label unchanged.
        Select Case m_oInfo.ErrNumber
            Case ERR_NUMBER.SUCCESS
                Me.BackgroundImage = My.Resources.IdCardGreen
                ShowInfo(m_oInfo)
                lb_state.Text = "读卡成功"
                t_Reader.Enabled = False
            Case ERR_NUMBER.NO_ID_CARD
                lb_state.Text = "请放置身份证"
            Case ERR_NUMBER.GET_ID_CARD_INFO_ERR
                lb_state.Text = "读卡出错"
            Case ERR_NUMBER.API_ERR
                lb_state.Text = m_oInfo.ErrDesc
                t_Reader.Enabled = False
        End Select
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' 将身份证信息结构体转化为hashtable
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IdCardInfoToHash() As Hashtable
        ' Returns Nothing if no read has happened yet or if the last read did not succeed.
        If m_oInfo Is Nothing OrElse m_oInfo.ErrNumber <> ERR_NUMBER.SUCCESS Then
            Return Nothing
        End If
        Dim hasInfo As New Hashtable
        With m_oInfo
            ' Spaces are stripped from the name, address, office and new address. The other
            ' fields, including the DateTime values, are copied as they are.
            hasInfo.Add(INDEX.NAME, .Name.Replace(" ", ""))
            hasInfo.Add(INDEX.SEX, .Sex)
            hasInfo.Add(INDEX.ETHNIC, .Ethnic)
            hasInfo.Add(INDEX.BIRTHDAY, .BirthDay)
            hasInfo.Add(INDEX.ADDR, .Addr.Replace(" ", ""))
            hasInfo.Add(INDEX.ID, .Id)
            hasInfo.Add(INDEX.STARTDATE, .StartDate)
            hasInfo.Add(INDEX.ENDDATE, .EndDate)
            hasInfo.Add(INDEX.OFFICE, .Office.Replace(" ", ""))
            hasInfo.Add(INDEX.NEWADDR, .NewAddr.Replace(" ", ""))
            hasInfo.Add(INDEX.PHOTPATH, .PhotPath)
        End With

        Return hasInfo
    End Function

#Region "-------------------外部调用-------------------"
    Function showAndReturn(ByVal path As String, ByRef info As Hashtable) As Boolean
        m_sClientPath = path
        Me.ShowDialog()
        ' The caller's info is assigned only on OK.
        If (DialogResult = Windows.Forms.DialogResult.OK) Then
            ' This may be Nothing even though True is returned, when OK is pressed before a
            ' card has been read successfully.
            info = IdCardInfoToHash()
            Return True
        End If
        Return False
    End Function
#End Region


End Class
