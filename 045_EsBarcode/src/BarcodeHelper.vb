Imports System.Collections.Generic
Imports System.Drawing.Imaging
Imports ZXing
Imports ZXing.Common

''' <summary>
''' Makes and reads the barcode pictures of 2D barcode fields. The code type is the number of the
''' callers' CESEnum_CodeType (1 QR, 2 PDF417, 3 DataMatrix, 4 Code128, 5 Code39, 6 ITF, 7 EAN-13,
''' 8 Code39 extended); the error correction level is 1 H, 2 Q, 3 M, 4 L.
''' </summary>
Public Class BarcodeHelper

    Private Shared ReadOnly m_aFormats() As BarcodeFormat = {BarcodeFormat.QR_CODE, BarcodeFormat.PDF_417,
        BarcodeFormat.DATA_MATRIX, BarcodeFormat.CODE_128, BarcodeFormat.CODE_39, BarcodeFormat.ITF,
        BarcodeFormat.EAN_13, BarcodeFormat.CODE_39}

    Private Shared ReadOnly m_aLevels() As ZXing.QrCode.Internal.ErrorCorrectionLevel = {
        ZXing.QrCode.Internal.ErrorCorrectionLevel.H, ZXing.QrCode.Internal.ErrorCorrectionLevel.Q,
        ZXing.QrCode.Internal.ErrorCorrectionLevel.M, ZXing.QrCode.Internal.ErrorCorrectionLevel.L}

    ''' <summary>
    ''' Draws content as a barcode of w by h pixels. textStyle is empty or
    ''' &lt;root&gt;&lt;font fontName="Arial" fontSize="9"/&gt;&lt;/root&gt;, the font of the text under a
    ''' linear code; pureBarcode leaves that text out. A logo file is drawn in the middle, and a
    ''' protective strip is a frame round the code. Content the code type can't hold throws.
    ''' </summary>
    Public Function Encode(ByVal content As String, ByVal codeType As [Enum], ByVal w As Integer, ByVal h As Integer,
                           ByVal hasLogo As Boolean, ByVal logoPath As String, ByVal pureBarcode As Boolean,
                           ByVal textStyle As String, ByVal errorCorrectionLevel As Integer, ByVal protectiveStrip As Boolean) As Bitmap
        Dim iType As Integer = Convert.ToInt32(codeType)
        Dim writer As New BarcodeWriter()
        writer.Format = m_aFormats(iType - 1)
        writer.Options = New EncodingOptions With {.Width = w, .Height = h, .PureBarcode = pureBarcode}
        writer.Options.Hints(EncodeHintType.CHARACTER_SET) = "UTF-8"
        If writer.Format = BarcodeFormat.QR_CODE AndAlso errorCorrectionLevel >= 1 AndAlso errorCorrectionLevel <= 4 Then
            writer.Options.Hints(EncodeHintType.ERROR_CORRECTION) = m_aLevels(errorCorrectionLevel - 1)
        End If
        If Not String.IsNullOrEmpty(textStyle) Then
            Dim doc As New System.Xml.XmlDocument()
            doc.LoadXml(textStyle)
            Dim font As System.Xml.XmlElement = doc.SelectSingleNode("root/font")
            If font IsNot Nothing Then
                writer.Renderer = New ZXing.Rendering.BitmapRenderer With {
                    .TextFont = New Font(font.GetAttribute("fontName"), Single.Parse(font.GetAttribute("fontSize"), Globalization.CultureInfo.InvariantCulture))}
            End If
        End If

        Dim bmp As Bitmap = writer.Write(content)
        Using g As Graphics = Graphics.FromImage(bmp)
            If hasLogo AndAlso File.Exists(logoPath) Then
                Using logo As Image = Image.FromFile(logoPath)
                    Dim side As Integer = Math.Min(bmp.Width, bmp.Height) \ 5
                    Dim rc As New Rectangle((bmp.Width - side) \ 2, (bmp.Height - side) \ 2, side, side)
                    g.FillRectangle(Brushes.White, Rectangle.Inflate(rc, 2, 2))
                    g.DrawImage(logo, rc)
                End Using
            End If
            If protectiveStrip Then
                Dim pw As Integer = Math.Max(2, Math.Min(bmp.Width, bmp.Height) \ 40)
                Using pen As New Pen(Color.Black, pw)
                    g.DrawRectangle(pen, pw \ 2, pw \ 2, bmp.Width - pw, bmp.Height - pw)
                End Using
            End If
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Encode, saved as a PNG file at fileName.
    ''' </summary>
    Public Sub EncodeAndSaveFile(ByVal content As String, ByVal codeType As [Enum], ByVal w As Integer, ByVal h As Integer,
                                 ByVal hasLogo As Boolean, ByVal logoPath As String, ByVal fileName As String,
                                 ByVal pureBarcode As Boolean, ByVal textStyle As String, ByVal errorCorrectionLevel As Integer,
                                 ByVal protectiveStrip As Boolean)
        Using bmp As Bitmap = Encode(content, codeType, w, h, hasLogo, logoPath, pureBarcode, textStyle, errorCorrectionLevel, protectiveStrip)
            bmp.Save(fileName, ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>
    ''' The text of the first barcode of any of the code types found in bmp, or "" when there is none.
    ''' </summary>
    Public Function Decode(ByVal bmp As Bitmap) As String
        Dim reader As New BarcodeReader()
        reader.Options.TryHarder = True
        reader.Options.PossibleFormats = New List(Of BarcodeFormat)(m_aFormats)
        reader.Options.CharacterSet = "UTF-8"
        reader.Options.UseCode39ExtendedMode = True
        reader.Options.UseCode39RelaxedExtendedMode = True
        Dim res As Result = reader.Decode(bmp)
        If res Is Nothing Then
            Return ""
        End If
        Return res.Text
    End Function

    ''' <summary>
    ''' Decode of an image file; a missing or unreadable file throws.
    ''' </summary>
    Public Function DecodeFile(ByVal fileName As String) As String
        Using bmp As New Bitmap(fileName)
            Return Decode(bmp)
        End Using
    End Function

End Class
