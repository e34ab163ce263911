' Generates a random verification code, draws it as a small bordered image, and checks a typed
' answer against a code. Callers set the write-only options, call CreateImg, then read Code and
' Img, or ErrNumber and ErrDescription when it returns False. GetVerity compares whatever two
' strings it is given under the VerityMode case rule and never reads the stored code, so the
' caller must keep Code and pass it back.
Imports Microsoft.VisualBasic
Imports System
Namespace ESWeb10.ESWeb10
''' <summary>
''' Each instance (one a request) holds its own settings and results. Code and Img hold the output of
''' its most recent CreateImg call.
''' </summary>
Public Class ESImgCode
    ''' <summary>
    ''' Number of code characters; CreateImg resets any value outside 2 to 8 back to 4.
    ''' </summary>
    Private miCharNum As Integer = 4
    ''' <summary>
    ''' Character set read by GetRandomCode: 1 gives digits, 2 gives letters, and any other value
    ''' gives digits plus letters.
    ''' </summary>
    Private miCharMode As Integer = 1
    ''' <summary>
    ''' 0 makes GetVerity compare case-insensitively; any other value compares exactly.
    ''' </summary>
    Private miVerityMode As Integer = 0
    Private msFont As String = "Arial"
    ''' <summary>
    ''' A value of 0 or less makes CreateImg compute a width from the character count on each call.
    ''' </summary>
    Private miWidth As Integer = 0
    Private miHeight As Integer = 20
    Private Const miFontSize As Integer = 12
    Private Const miConstWidthDegree As Integer = 12
    Private Const miConstHeight As Integer = 20
    Private msCode As String
    Private mImg As Drawing.Image
    ''' <summary>
    ''' Set to -2 only when drawing fails; a successful call leaves values from an earlier failure
    ''' in place.
    ''' </summary>
    Private miErrNumber As Integer
    Private msErrDescription As String

    Public WriteOnly Property CharNum() As Integer
        Set(ByVal Value As Integer)
            miCharNum = Value
        End Set
    End Property
    Public WriteOnly Property CharMode() As Integer
        Set(ByVal Value As Integer)
            miCharMode = Value
        End Set
    End Property
    Public WriteOnly Property VerityMode() As Integer
        Set(ByVal Value As Integer)
            miVerityMode = Value
        End Set
    End Property
    Public WriteOnly Property Font() As String
        Set(ByVal Value As String)
            msFont = Value
        End Set
    End Property
    Public WriteOnly Property ImgWidth() As Integer
        Set(ByVal Value As Integer)
            miWidth = Value
        End Set
    End Property
    Public WriteOnly Property ImgHeight() As Integer
        Set(ByVal Value As Integer)
            miHeight = Value
        End Set
    End Property
    Public ReadOnly Property Code() As String
        Get
            Return msCode
        End Get
    End Property
    Public ReadOnly Property Img() As Drawing.Image
        Get
            Return mImg
        End Get
    End Property
    Public ReadOnly Property ErrNumber() As Integer
        Get
            Return miErrNumber
        End Get
    End Property
    Public ReadOnly Property ErrDescription() As String
        Get
            Return msErrDescription
        End Get
    End Property

    '**************************************************
    '函数名：Sub CreateImg
    '作  用：创建一个图片，以显示随机码图片
    '参  数：无
    '返回值：布尔
    '**************************************************
    Public Function CreateImg() As Boolean
        Dim bmp As Drawing.Bitmap
        Dim gp As Drawing.Graphics
        Dim RndBrush As Drawing.Drawing2D.LinearGradientBrush
        Dim oFont As Drawing.Font

        '--检查字符个数
        If miCharNum < 2 Or miCharNum > 8 Then miCharNum = 4
        '--生成随机码
        msCode = GetRandomCode()

        '--检查宽度
        Dim iWidth As Integer = miWidth
        If iWidth <= 0 Then iWidth = Math.Ceiling(miCharNum * miConstWidthDegree)
        '--检查高度
        If miHeight <= 0 Then miHeight = miConstHeight
        ' A default width is computed on each call from CharNum. For example, 4 characters give 4
        ' * 12 = 48 px.
        bmp = New Drawing.Bitmap(iWidth, miHeight)
        gp = Drawing.Graphics.FromImage(bmp)

        ' Any exception while drawing becomes ErrNumber -2 with the exception message, and the
        ' graphics and bitmap are released before returning False.
        Try
            '--计算背景范围，此练为普通北景，也可以改为线条等背景
            gp.Clear(Drawing.Color.White)
            '--定义字体
            oFont = New Drawing.Font(msFont, miFontSize)
            '--采用线性渐变画刷
            '--定义渐变区域大小
            Dim rect As New Drawing.Rectangle(0, 0, bmp.Width, bmp.Width)
            '--定义渐变画刷
            RndBrush = New Drawing.Drawing2D.LinearGradientBrush(rect, Drawing.Color.Blue, Drawing.Color.Purple, 1.2F, True)

            '--生成图片码
            gp.DrawString(msCode, oFont, RndBrush, 2, 2)
            ' The font and brush are released as soon as the text is drawn because neither is used
            ' again.
            oFont.Dispose()
            RndBrush.Dispose()

            '--画一个边框
            Using oPen As New Drawing.Pen(Drawing.Color.SaddleBrown)
                ' The border is drawn one pixel inside each edge so the right and bottom lines
                ' stay on the bitmap; for a 48 by 20 image it spans 0,0 to 47,19.
                gp.DrawRectangle(oPen, 0, 0, bmp.Width - 1, bmp.Height - 1)
            End Using

            '--将图片码实例化，到网页显示
            Dim stream As New System.IO.MemoryStream
            bmp.Save(stream, Drawing.Imaging.ImageFormat.Gif)
            ' Encoding to GIF and reading it back gives an Image separate from bmp, so Img still
            ' works after bmp is disposed. The memory stream is left open because an image from
            ' Image.FromStream needs its stream for as long as it is used.
            Dim image As Drawing.Image = Drawing.Image.FromStream(stream)
            stream = Nothing
            gp.DrawImage(image, 2, 2, iWidth, miHeight)
            ' Img changes only on success; a failed call keeps the previous image even though Code
            ' already holds the new code.
            mImg = image
        Catch err As Exception
            miErrNumber = -2
            msErrDescription = err.Message
            gp.Dispose()
            bmp.Dispose()
            Return False
        End Try

        gp.Dispose()
        bmp.Dispose()
        Return True
    End Function
    '**************************************************
    '函数名：GetRandomCode
    '作  用：生成指定大小的的随机码
    '参  数：无
    '返回值：字符串
    '**************************************************
    Private Function GetRandomCode() As String
        Dim i As Integer
        Dim sRandomCode As String = ""

        ' A cryptographic generator supplies four fresh bytes for each character.
        Dim rndRandomObj As Security.Cryptography.RandomNumberGenerator = Security.Cryptography.RandomNumberGenerator.Create()
        Dim rndBytes(3) As Byte
        Dim seed As String = ""
        i = 0
        '--生成随机码的基本字符库
        If miCharMode.Equals(1) Then
            seed = "0123456789"
        ElseIf miCharMode.Equals(2) Then
            ' 46 letters: lowercase without l, o and x, and uppercase without I, O and X.
            seed = "abcdefghijkmnpqrstuvwyzABCDEFGHJKLMNPQRSTUVWYZ"
        Else
            ' 56 characters: the 10 digits followed by the 46 letters.
            seed = "0123456789abcdefghijkmnpqrstuvwyzABCDEFGHJKLMNPQRSTUVWYZ"
        End If
        '--根据字符库，生成随机码
        For i = 1 To miCharNum
            '--生成字符库字符随机码
            rndRandomObj.GetBytes(rndBytes)
            ' The four bytes are read as an unsigned 32-bit number, and the remainder after
            ' dividing by the set's length picks one character. For example, 1234567 with the
            ' 10-digit set gives index 7, which is the character 7.
            sRandomCode &= seed.Substring(CInt(BitConverter.ToUInt32(rndBytes, 0) Mod CUInt(seed.Length)), 1)
        Next i
        Return sRandomCode
    End Function
    ''' <summary>
    ''' Under mode 0 both strings are uppercased first, so "ab3K" matches "AB3k". In that mode a
    ''' null argument throws from ToUpper; in other modes only a null vfcode throws.
    ''' </summary>
    Public Function GetVerity(ByVal vfcode As String, ByVal imgcode As String) As Boolean
        '--是否大小写敏感，大小写不敏感，都转化为大写
        If miVerityMode.Equals(0) Then imgcode = imgcode.ToUpper : vfcode = vfcode.ToUpper()
        If vfcode.Equals(imgcode) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
End Namespace
