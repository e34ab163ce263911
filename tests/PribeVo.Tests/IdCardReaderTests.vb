Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports PribeVo
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The reader is the stand-in stubs/Termb: a card lies on it while TERMB_CARD names a folder with
''' the card's records, which it copies into the current folder as the device does.
''' </summary>
Public Class IdCardReaderTests
    Implements IDisposable

    Private ReadOnly m_sCard As String = Path.Combine(Path.GetTempPath(), "termb-card-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_sWork As String = Path.Combine(Path.GetTempPath(), "termb-work-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_sOldDir As String = Environment.CurrentDirectory

    Public Sub New()
        Directory.CreateDirectory(m_sCard)
        Directory.CreateDirectory(m_sWork)
        Environment.CurrentDirectory = m_sWork
        Environment.SetEnvironmentVariable("TERMB_CARD", m_sCard)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("TERMB_CARD", Nothing)
        Environment.CurrentDirectory = m_sOldDir
        Directory.Delete(m_sCard, True)
        Directory.Delete(m_sWork, True)
    End Sub

    ''' <summary>The card's text record: 128 UTF-16 characters in the fixed layout of the chip.</summary>
    Private Sub PlaceCard(sex As String, ethnic As String, endDate As String, Optional photo As Boolean = True)
        Dim record = "张三".PadRight(15) & sex & ethnic & "19900517" & "北京市东城区某街1号".PadRight(35) &
            "110101199005170011" & "北京市公安局东城分局".PadRight(15) & "20150301" & endDate
        File.WriteAllText(Path.Combine(m_sCard, "wz.txt"), record.PadRight(128), Encoding.Unicode)
        If photo Then
            Using bmp As New Bitmap(10, 12)
                bmp.Save(Path.Combine(m_sCard, "xp.wlt"), Imaging.ImageFormat.Bmp)
            End Using
        End If
    End Sub

    ''' <summary>Shows the reader dialog the way its callers do, and presses a key once the state reads as wanted.</summary>
    Private Function RunDialog(wantedState As String, key As Keys) As String
        Dim seen As String = Nothing
        Dim waited = 0
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick,
            Sub()
                waited += 1
                Dim f = Application.OpenForms.OfType(Of IdCardReaderForm)().FirstOrDefault()
                If f Is Nothing Then Exit Sub
                seen = f.Controls.Find("lb_state", True)(0).Text
                If seen = wantedState OrElse waited > 50 Then
                    t.Stop()
                    If key = Keys.Enter Then
                        CType(f.Controls.Find("btnOk", True)(0), Button).PerformClick()
                    Else
                        f.Close()
                    End If
                End If
            End Sub
        t.Start()
        Dim r = New UseIdCardReader().GetReaderForm()
        t.Dispose()
        Assert.Equal(wantedState, seen)
        Return r
    End Function

    <Fact>
    Public Sub GetReaderForm_ReadsThePlacedCardAndJoinsItsFields()
        PlaceCard("1", "01", "20350301")
        Dim fields = RunDialog("读卡成功", Keys.Enter).Split("|"c)

        Assert.Equal(11, fields.Length)
        Assert.Equal({"张三", "男", "汉"}, fields.Take(3).ToArray())
        Assert.Equal(New Date(1990, 5, 17), CDate(fields(3)))
        Assert.Equal("北京市东城区某街1号", fields(4))
        Assert.Equal("110101199005170011", fields(5))
        Assert.Equal(New Date(2015, 3, 1), CDate(fields(6)))
        Assert.Equal(New Date(2035, 3, 1), CDate(fields(7)))
        Assert.Equal("北京市公安局东城分局", fields(8))
        Assert.EndsWith("zp.bmp", fields(10))
        Assert.Equal(New Size(10, 12), Image.FromFile(Path.Combine(m_sWork, "zp.bmp")).Size)
    End Sub

    <Fact>
    Public Sub GetReaderForm_WithoutCardAsksForOneAndEscapeReturnsNothing()
        Assert.Equal("", RunDialog("请放置身份证", Keys.Escape))
    End Sub

    <Fact>
    Public Sub GetReaderForm_OkAfterAFailedReadReturnsNothing()
        PlaceCard("2", "03", "20350301", photo:=False)
        Assert.Equal("", RunDialog("未能成功读取信息，请直接启动客户端，避免使用Excel登录客户端", Keys.Enter))
    End Sub

    <Fact>
    Public Sub ReadIDCard_MapsCodesAndLongTermValidity()
        PlaceCard("9", "99", "长期      ")
        File.WriteAllText(Path.Combine(m_sCard, "newadd.txt"), "北京市西城区某路2号", Encoding.Unicode)
        Dim reader As New IdCardReader(m_sWork)
        Dim info = reader.ReadIDCard()

        Assert.Equal(0, info.ErrNumber)
        Assert.Equal("未说明", info.Sex)
        Assert.Equal("其他", info.Ethnic)
        Assert.Equal(Date.MinValue, info.EndDate)
        Assert.False(File.Exists(Path.Combine(m_sWork, "wz.txt")))

        reader.InitComm()
        Assert.Equal("北京市西城区某路2号", reader.ReadIDCard(3).NewAddr)
    End Sub

    <Fact>
    Public Sub ReadIDCard_ReportsMissingCardBadRecordAndMissingPhoto()
        Dim reader As New IdCardReader(m_sWork)
        Dim info = reader.ReadIDCard()
        Assert.Equal(1, info.ErrNumber)
        Assert.Contains("未放卡", info.ErrDesc)

        PlaceCard("2", "03", "20350301", photo:=False)
        info = reader.ReadIDCard()
        Assert.Equal("女", info.Sex)
        Assert.Equal(-1, info.ErrNumber)
        Assert.Null(info.Photo)

        PlaceCard("1", "01", "20350301")
        File.WriteAllText(Path.Combine(m_sCard, "wz.txt"), "张三", Encoding.Unicode)
        info = reader.ReadIDCard()
        Assert.Equal(-1, info.ErrNumber)
        Assert.StartsWith("解析错误", info.ErrDesc)
        Assert.NotNull(info.Photo)
    End Sub
End Class
