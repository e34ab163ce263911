' A modal dialog that edits a watermark settings object in place. ShowAndReturn stores the
' caller's ESWaterMarking, and the Load handler copies its WaterMarking values into the controls.
' The font picker, colour dialog and image picker change only the controls and m_sImageFormat.
' btnOk_Click writes everything back into the same object. ShowAndReturn must run before the form
' loads, because Load reads m_oESWaterMarking. RefreshWaterMarkingState keeps the text controls
' and the image button in step with the chosen watermark type.
Option Compare Text
Imports System.Drawing
Imports System.IO
Imports System.Drawing.Imaging
Public Class frmDgn_WaterMarkingSetting
    ''' <summary>
    ''' The shared settings object. Load and OK read and write its WaterMarking directly, so the
    ''' caller sees OK's changes without a copy step.
    ''' </summary>
    Dim m_oESWaterMarking As ESWaterMarking
    ''' <summary>
    ''' Format name of an image picked in this session. It stays Nothing if no image is picked, and
    ''' then OK leaves the stored ImageFormat as it was.
    ''' </summary>
    Dim m_sImageFormat As String
    ''' <summary>
    ''' The field is assigned before ShowDialog so the Load handler can read it. The return value is
    ''' whatever DialogResult the form ends with.
    ''' </summary>
    Public Shadows Function ShowAndReturn(ByRef esWaterMarking As ESWaterMarking) As DialogResult
        m_oESWaterMarking = esWaterMarking
        Return Me.ShowDialog()
    End Function
    Private Sub frmDgn_WaterMarkingSetting_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        With m_oESWaterMarking
            ' Any type other than Word is shown as the image option.
            If .WaterMarking.Type = ESDm.WaterMarkingType.Word Then
                Me.optText.Checked = True
            Else
                Me.optImage.Checked = True
            End If
            Me.txtContent.Text = .WaterMarking.Word

            ' An empty font name, or a zero font size or opacity, leaves the control's designer
            ' default in place instead of loading the stored value.
            If Not String.IsNullOrEmpty(.WaterMarking.FontName) Then
                Me.txtFontName.Text = .WaterMarking.FontName
            End If
            If .WaterMarking.FontSize <> 0 Then
                Me.FontSize.Value = .WaterMarking.FontSize
            End If
            Me.btnFontColor.BackColor = .WaterMarking.FontColor

            Me.Angle.Value = .WaterMarking.Angle
            ' The preview holds the settings object's own image instance, which is why
            ' btnSelImage_Click avoids disposing that instance.
            Me.picPreview.Image = .WaterMarking.Image

            If .WaterMarking.Opacity <> 0 Then
                Me._Opacity.Value = .WaterMarking.Opacity
            End If

            ' A position that matches no branch checks no radio button here, so the designer's
            ' default selection stays.
            If .WaterMarking.Position = ESDm.WaterMarkingPosition.LeftTop Then
                Me.rdoTopLeft.Checked = True
            ElseIf .WaterMarking.Position = ESDm.WaterMarkingPosition.Top Then
                Me.rdoTopMiddle.Checked = True
            ElseIf .WaterMarking.Position = ESDm.WaterMarkingPosition.TopRight Then
                Me.rdoTopRight.Checked = True
            ElseIf .WaterMarking.Position = ESDm.WaterMarkingPosition.Center Then
                Me.rdoCenter.Checked = True
            ' LRightTop is shown on the bottom-left button. GetWaterMarkingPosition and
            ' btnOk_Click use the same pairing.
            ElseIf .WaterMarking.Position = ESDm.WaterMarkingPosition.LRightTop Then
                Me.rdoBottomLeft.Checked = True
            ElseIf .WaterMarking.Position = ESDm.WaterMarkingPosition.Bottom Then
                Me.rdoBottomMiddle.Checked = True
            ElseIf .WaterMarking.Position = ESDm.WaterMarkingPosition.RightBottom Then
                Me.rdoBottomRight.Checked = True
            End If
        End With
        ' Sets the enabled state to match the type option just loaded.
        Me.RefreshWaterMarkingState()
    End Sub

    Private Sub btnSelFont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelFont.Click
        Dim banFont As New Drawing.Text.InstalledFontCollection
        Dim fontsDict As New Generic.Dictionary(Of String, String)
        ' Each family name is both key and value. Dictionary.Add throws on a duplicate key, so the
        ' names must be distinct.
        Dim fontFamilys() As FontFamily = banFont.Families
        Dim FontFamily As FontFamily
        For Each FontFamily In fontFamilys
            fontsDict.Add(FontFamily.Name, FontFamily.Name)
        Next
        ' Starts empty and is read back as the new font name only when the picker returns OK.
        Dim curcompny As String = ""
        Dim frm As New frmPub_ComboToGrid
        If frm.ShowAndReturn("字体设置", "字体设置", fontsDict, curcompny) = Windows.Forms.DialogResult.OK Then
            Me.txtFontName.Text = curcompny
        End If
        frm.Dispose()
    End Sub

    Private Sub btnSelImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelImage.Click
        Dim ofd As New OpenFileDialog()
        ofd.Filter = "图片文件（*.gif,*.jpg,*.png）|*.gif;*.jpg;*.png"

        ' 1 is the numeric value of DialogResult.OK.
        If ofd.ShowDialog = 1 Then
            Dim oldImage As Image = Me.picPreview.Image
            ' The image is decoded from an in-memory copy of the file's bytes, so the file is not
            ' held open by the image.
            Me.picPreview.Image = Image.FromStream(New MemoryStream(File.ReadAllBytes(ofd.FileName)))
            ' The previous preview is disposed unless it is the settings object's own image, which
            ' must stay usable if the dialog is cancelled.
            If oldImage IsNot Nothing AndAlso oldImage IsNot m_oESWaterMarking.WaterMarking.Image Then oldImage.Dispose()
            ' Only ".png" is recorded as Png. Every other picked file, including jpg, is recorded
            ' as Gif. The format is written to the settings object only on OK.
            If Path.GetExtension(ofd.FileName).ToLower = ".png" Then
                m_sImageFormat = System.Drawing.Imaging.ImageFormat.Png.ToString()
            Else
                m_sImageFormat = System.Drawing.Imaging.ImageFormat.Gif.ToString()
            End If
        End If
        ofd.Dispose()
    End Sub

    Private Sub btnFontColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFontColor.Click
        Dim colorSet As New ColorDialog
        If colorSet.ShowDialog() = DialogResult.OK Then
            Me.btnFontColor.BackColor = colorSet.Color
        End If
        colorSet.Dispose()
    End Sub
    ''' <summary>
    ''' Uses the same button-to-position pairing as btnOk_Click and returns 0 when no button is
    ''' checked.
    ''' </summary>
    Private Function GetWaterMarkingPosition() As Integer
        If Me.rdoTopLeft.Checked Then
            Return ESDm.WaterMarkingPosition.LeftTop
        ElseIf Me.rdoTopMiddle.Checked Then
            Return ESDm.WaterMarkingPosition.Top
        ElseIf Me.rdoTopRight.Checked Then
            Return ESDm.WaterMarkingPosition.TopRight
        ElseIf Me.rdoCenter.Checked Then
            Return ESDm.WaterMarkingPosition.Center
        ElseIf Me.rdoBottomLeft.Checked Then
            Return ESDm.WaterMarkingPosition.LRightTop
        ElseIf Me.rdoBottomMiddle.Checked Then
            Return ESDm.WaterMarkingPosition.Bottom
        ElseIf Me.rdoBottomRight.Checked Then
            Return ESDm.WaterMarkingPosition.RightBottom
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Both option buttons share this handler, so a click on either one refreshes the enabled
    ''' controls.
    ''' </summary>
    Private Sub optText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optText.Click, optImage.Click
        Me.RefreshWaterMarkingState()
    End Sub
    Private Sub RefreshWaterMarkingState()
        ' Angle and opacity are never disabled here. Only the text-specific controls and the image
        ' button follow the type option.
        Me.txtContent.Enabled = Me.optText.Checked
        Me.btnSelFont.Enabled = Me.optText.Checked
        Me.btnFontColor.Enabled = Me.optText.Checked
        Me.FontSize.Enabled = Me.optText.Checked
        Me.btnSelImage.Enabled = Me.optImage.Checked
    End Sub
    ''' <summary>
    ''' Nothing is written back, because the settings object changes only in btnOk_Click.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        m_oESWaterMarking.WaterMarking.Angle = Me.Angle.Value
        m_oESWaterMarking.WaterMarking.Opacity = Me._Opacity.Value
        ' IIf returns Object, so the enum value is converted on assignment.
        m_oESWaterMarking.WaterMarking.Type = IIf(Me.optText.Checked, ESDm.WaterMarkingType.Word, ESDm.WaterMarkingType.Picture)
        ' The Center button is not tested. The Else branch stores Center both when Center is
        ' checked and when no button is checked.
        If Me.rdoTopLeft.Checked Then
            m_oESWaterMarking.WaterMarking.Position = ESDm.WaterMarkingPosition.LeftTop
        ElseIf Me.rdoTopMiddle.Checked Then
            m_oESWaterMarking.WaterMarking.Position = ESDm.WaterMarkingPosition.Top
        ElseIf Me.rdoTopRight.Checked Then
            m_oESWaterMarking.WaterMarking.Position = ESDm.WaterMarkingPosition.TopRight
        ElseIf Me.rdoBottomLeft.Checked Then
            m_oESWaterMarking.WaterMarking.Position = ESDm.WaterMarkingPosition.LRightTop
        ElseIf Me.rdoBottomMiddle.Checked Then
            m_oESWaterMarking.WaterMarking.Position = ESDm.WaterMarkingPosition.Bottom
        ElseIf Me.rdoBottomRight.Checked Then
            m_oESWaterMarking.WaterMarking.Position = ESDm.WaterMarkingPosition.RightBottom
        Else
            m_oESWaterMarking.WaterMarking.Position = ESDm.WaterMarkingPosition.Center
        End If
        ' The text type clears the image. The picture type keeps the earlier Word, font and colour
        ' values untouched.
        If Me.optText.Checked Then
            m_oESWaterMarking.WaterMarking.Word = Me.txtContent.Text.Trim()
            m_oESWaterMarking.WaterMarking.FontName = Me.txtFontName.Text.Trim()
            m_oESWaterMarking.WaterMarking.FontSize = CType(Me.FontSize.Value, Single)
            m_oESWaterMarking.WaterMarking.FontColor = Me.btnFontColor.BackColor
            m_oESWaterMarking.WaterMarking.Image = Nothing
        Else
            m_oESWaterMarking.WaterMarking.Image = Me.picPreview.Image
            If m_sImageFormat IsNot Nothing Then m_oESWaterMarking.WaterMarking.ImageFormat = m_sImageFormat
        End If
        Me.Close()
        ' ShowAndReturn returns this OK value to its caller.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub chkWaterMarking_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Recomputes the enabled controls in the same way as optText_Click.
        Me.RefreshWaterMarkingState()
    End Sub
End Class
