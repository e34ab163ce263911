Imports System
Imports System.Drawing
Imports System.IO
Imports EsBarcode
Imports Xunit

Public Class BarcodeHelperTests

    ' The numbers of the callers' CESEnum_CodeType.
    Public Enum CodeType
        kQRCode = 1
        kPDF417 = 2
        kDataMatrix = 3
        kCode128 = 4
        kCode39 = 5
        kITF = 6
        kEan13 = 7
        kCode39Ex = 8
    End Enum

    Private Const FontStyle As String = "<root><font fontName=""Arial"" fontSize=""9"" /></root>"

    Private Shared Function TempPng() As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
    End Function

    <Theory>
    <InlineData(CodeType.kQRCode, "esapp://fill/ES/12?data=%7b%222%22%3a%22A01%22%7d", 258, 258, "")>
    <InlineData(CodeType.kPDF417, "A01|2026-12-14|42", 300, 120, "")>
    <InlineData(CodeType.kDataMatrix, "A01|B02", 200, 200, "")>
    <InlineData(CodeType.kCode128, "ES-2026-0042", 300, 120, FontStyle)>
    <InlineData(CodeType.kCode39, "ES2026-0042", 400, 120, FontStyle)>
    <InlineData(CodeType.kITF, "12345678901231", 400, 120, FontStyle)>
    <InlineData(CodeType.kEan13, "6901234567892", 300, 120, FontStyle)>
    <InlineData(CodeType.kCode39Ex, "Case no. 42", 500, 120, FontStyle)>
    Public Sub EachCodeTypeIsSavedAndReadBack(ByVal type As CodeType, ByVal content As String, ByVal w As Integer, ByVal h As Integer, ByVal textStyle As String)
        Dim file As String = TempPng()
        Try
            Dim helper As New BarcodeHelper()
            helper.EncodeAndSaveFile(content, type, w, h, False, "", file, textStyle = "", textStyle, 1, False)
            Assert.Equal(content, helper.DecodeFile(file))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub QrCodeWithLogoAndProtectiveStripStillReads()
        Dim logo As String = TempPng()
        Try
            Using b As New Bitmap(40, 40)
                Using g As Graphics = Graphics.FromImage(b)
                    g.Clear(Color.Red)
                End Using
                b.Save(logo, Imaging.ImageFormat.Png)
            End Using
            Using bmp As Bitmap = New BarcodeHelper().Encode("工单 A01|数量 3", CodeType.kQRCode, 300, 300, True, logo, False, "", 1, True)
                Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(0, 0).ToArgb())
                Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(150, 150).ToArgb())
                Assert.Equal("工单 A01|数量 3", New BarcodeHelper().Decode(bmp))
            End Using
        Finally
            IO.File.Delete(logo)
        End Try
    End Sub

    <Fact>
    Public Sub NoBarcodeReadsAsEmptyAndBadInputThrows()
        Dim helper As New BarcodeHelper()
        Using blank As New Bitmap(200, 200)
            Using g As Graphics = Graphics.FromImage(blank)
                g.Clear(Color.White)
            End Using
            Assert.Equal("", helper.Decode(blank))
        End Using
        Assert.ThrowsAny(Of Exception)(Function() helper.DecodeFile(TempPng()))
        Assert.ThrowsAny(Of Exception)(Function() helper.Encode("ABC", CodeType.kEan13, 300, 120, False, "", True, "", 1, False))
    End Sub

End Class
