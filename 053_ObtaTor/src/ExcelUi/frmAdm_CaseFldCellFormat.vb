' Edits the border, fill and font of one target cell inside an XML collection of cell styles, and
' returns the whole collection as a string. ShowAndReturn stores the target and the XML. Load
' parses them into the shared XmlDocument and caches the cellstyle, borders, fill and font
' elements in fields. Each button or colour box then edits those cached elements in place,
' creating any missing parent first, and drawDisplay repaints the preview from the borders element
' after border changes. Option Compare Text makes every = on strings here case-insensitive, while
' the XPath lookups stay case-sensitive.
Option Compare Text

Namespace ExcelUi
Public Class frmAdm_CaseFldCellFormat
#Region " Private Enums "
    ''' <summary>
    ''' Line style codes, written as integers into each border's linestyle attribute; the numbers
    ''' follow Excel's line style constants of the same names, so -4142 means no line.
    ''' </summary>
    Private Enum BorderLineStyle
        xlContinuous = 1
        xlDash = -4115
        xlDashDot = 4
        xlDashDotDot = 5
        xlDot = -4118
        xlDouble = -4119
        xlLineStyleNone = -4142
        xlSlantDashDot = 13
    End Enum


    ''' <summary>
    ''' Border thickness codes stored in the weight attribute; drawDisplay maps them to pen widths
    ''' 0.1, 2, 4 and 1 in the order declared here.
    ''' </summary>
    Private Enum BorderWeight
        xlHairline = 1
        xlMedium = -4138
        xlThick = 4
        xlThin = 2
    End Enum
#End Region

    '边框
    Private mBorderLabels(8) As Label
    ''' <summary>
    ''' Owner document for every element this form creates; Load replaces its content when XML is
    ''' supplied, and elements created before that still belong to this same document object.
    ''' </summary>
    Private xmlDocCellStyle As New Xml.XmlDocument
    ''' <summary>
    ''' The element whose OuterXml OkButton_Click returns; when no XML was passed in, it is the
    ''' detached element created by btnBorderTopStyle_set during Load.
    ''' </summary>
    Private xmlElCellStyles As Xml.XmlElement = Nothing               '样式集
    Private xmlElCellStyle As Xml.XmlElement = Nothing                 '某一个样式
    Private xmlElBorders As Xml.XmlElement = Nothing
    Private xmlElFill As Xml.XmlElement = Nothing
    Private xmlElFont As Xml.XmlElement = Nothing
    ''' <summary>
    ''' True only while Load runs, so that selecting the no-line label records a None style instead
    ''' of deleting every border.
    ''' </summary>
    Private mInit As Boolean = False
    ''' <summary>
    ''' Value of the target attribute that picks this cell's cellstyle element; it is also written
    ''' on any cellstyle this form creates.
    ''' </summary>
    Private mTarget As String = ""      '当前单元格
    ''' <summary>
    ''' In/out XML: set by ShowAndReturn and replaced by OkButton_Click with the serialised
    ''' collection.
    ''' </summary>
    Private mCellStyleXml As String = ""    '单元格XML
    ''' <summary>
    ''' Current style for the border buttons; mLineStyle and mWidth change only through
    ''' BorderStyleLabel_Click, and mColor mirrors BorderColorComboBox.
    ''' </summary>
    Private mLineStyle As BorderLineStyle
    Private mWidth As BorderWeight
    Private mColor As Integer

    ''' <summary>
    ''' Calls the base ShowAndReturn, then overwrites the caller's xml with the edited collection
    ''' only when the result is OK; otherwise the argument keeps its original string.
    ''' </summary>
    Public Overloads Function ShowAndReturn(ByVal target As String, ByRef xml As String) As DialogResult
        mTarget = target
        mCellStyleXml = xml
        MyBase.ShowAndReturn()

        ShowAndReturn = Me.DialogResult

        If DialogResult = Windows.Forms.DialogResult.OK Then
            xml = mCellStyleXml
        End If

    End Function

    ''' <summary>
    ''' Runs in a fixed order: default style, then the font list, then the supplied XML, with mInit
    ''' set so the style labels only record values. A target without a cellstyle gets one with four
    ''' borders in the current style, and empty XML keeps the tree built by the first style
    ''' selection.
    ''' </summary>
    Private Sub frmAdm_CaseFldCellFormat_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim el As Xml.XmlElement
        Dim i As Integer

        mInit = True

        ' Fixes which labels BorderStyleLabel_Click unframes; the size declared in the field is
        ' replaced here by eight entries.
        mBorderLabels = New Label(7) {BorderStyle1Label, BorderStyle3Label, BorderStyle6Label, BorderStyle7Label, BorderStyle11Label, BorderStyle12Label, BorderStyle13Label, BorderStyle14Label}

        BorderColorComboBox.BackColor = Color.Black
        ' Selecting a label before any XML is read sets the style for this label's Name
        ' (continuous thin for lblBorderStyle7) and, through btnBorderTopStyle_set, already builds
        ' a cellstyles, cellstyle and four-border tree.
        BorderStyleLabel_Click(BorderStyle7Label, Nothing)

        ' Setting the first font index raises cboTxtFont_SelectedIndexChanged, which writes a font
        ' element into whichever tree is current at that moment.
        cboTxtFont_Init()

        If Not String.IsNullOrEmpty(mCellStyleXml) Then
            ' Replaces the document content; the element fields that point at the tree built above
            ' are reassigned below, so later edits go into the loaded tree.
            xmlDocCellStyle.LoadXml(mCellStyleXml)
            xmlElCellStyles = xmlDocCellStyle.DocumentElement

            xmlElCellStyle = xmlElCellStyles.SelectSingleNode(String.Format("cellstyle[@target='{0}']", mTarget))


            If xmlElCellStyle IsNot Nothing Then
                xmlElBorders = xmlElCellStyle.SelectSingleNode("borders")

                If xmlElBorders IsNot Nothing Then


                    ' Each border present lights its button; positions other than the four names
                    ' are ignored here.
                    For i = 0 To xmlElBorders.ChildNodes.Count - 1
                        el = xmlElBorders.ChildNodes.Item(i)

                        If el.GetAttribute("position") = "Top" Then
                            BorderTopButton.BackColor = Color.DarkGray
                        ElseIf el.GetAttribute("position") = "Right" Then
                            BorderRightButton.BackColor = Color.DarkGray
                        ElseIf el.GetAttribute("position") = "Bottom" Then
                            BorderBottomButton.BackColor = Color.DarkGray
                        ElseIf el.GetAttribute("position") = "Left" Then
                            BorderLeftButton.BackColor = Color.DarkGray
                        End If


                        ' Only the first border sets the colour box and style. When its pair
                        ' matches one of the eight labels, cboBorderStyle reaches
                        ' btnBorderTopStyle_set, which rewrites every border to match. For
                        ' example, a dotted thin top and a thick bottom load as two dotted thin
                        ' borders.
                        If i = 0 Then
                            ' The colour attribute holds a signed ARGB integer, e.g. -16777216 for
                            ' opaque black; a missing colour here makes Integer.Parse throw,
                            ' unlike the checked fill and font colours.
                            BorderColorComboBox.BackColor = Color.FromArgb(Integer.Parse(el.GetAttribute("color")))
                            cboBorderStyle(CType(CInt(el.GetAttribute("linestyle")), BorderLineStyle), CType(CInt(el.GetAttribute("weight")), BorderWeight))

                        End If

                    Next

                End If


                ' A fill without a colour leaves the background box at its designer colour.
                xmlElFill = xmlElCellStyle.SelectSingleNode("fill")

                If xmlElFill IsNot Nothing Then
                    Dim strColor As String = xmlElFill.GetAttribute("color")
                    If Not String.IsNullOrEmpty(strColor) Then
                        BackgroundColorComboBox.BackColor = Color.FromArgb(Integer.Parse(strColor))
                    End If
                End If

                ' The preview depends only on the borders, so it can be drawn before the font is
                ' read.
                drawDisplay()

                xmlElFont = xmlElCellStyle.SelectSingleNode("font")

                If xmlElFont IsNot Nothing Then
                    Dim strColor As String = xmlElFont.GetAttribute("color")
                    If Not String.IsNullOrEmpty(strColor) Then
                        FontColorComboBox.BackColor = Color.FromArgb(Integer.Parse(strColor))
                    End If

                    Dim strFont As String = xmlElFont.GetAttribute("font")
                    If Not String.IsNullOrEmpty(strFont) Then
                        ' The font attribute is the list index, 0 to 3 in the order
                        ' cboTxtFont_Init adds the items; changing it raises the change handler,
                        ' which writes the same index back.
                        cboTxtFont.SelectedIndex = Integer.Parse(strFont)
                    End If

                End If


            Else
                ' With no cellstyle for this target, this creates one with four borders in the
                ' current style and appends it to the loaded collection.
                xmlElBorders = Nothing
                btnBorderTopStyle_set()
            End If
        End If
        ' From here on the no-line label deletes all borders; mColor is synced to the colour box,
        ' which may now hold the first loaded border's colour.
        mInit = False
        mColor = BorderColorComboBox.BackColor.ToArgb
    End Sub

    ''' <summary>
    ''' Shared handler of all eight style labels: frames the clicked one, sets mLineStyle and mWidth
    ''' from its Name, then restyles every existing border and redraws. A Name not listed leaves the
    ''' style unchanged but still restyles.
    ''' </summary>
    Private Sub BorderStyleLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BorderStyle13Label.Click, BorderStyle14Label.Click, BorderStyle12Label.Click, BorderStyle11Label.Click, BorderStyle7Label.Click, BorderStyle6Label.Click, BorderStyle3Label.Click, BorderStyle1Label.Click
        Dim i As Integer
        For i = 0 To UBound(mBorderLabels)
            mBorderLabels(i).BorderStyle = System.Windows.Forms.BorderStyle.None
        Next
        Dim lblBorder As Label = CType(sender, Label)
        lblBorder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle

        Select Case lblBorder.Name
            Case "lblBorderStyle1"
                ' Outside Load, the no-line label removes the borders element instead of storing a
                ' style; during Load it stores None with thin weight, so a saved None border
                ' reselects this label.
                If mInit = False Then
                    BorderNoneButton_Click(Nothing, Nothing)
                    Exit Sub
                Else
                    mLineStyle = BorderLineStyle.xlLineStyleNone
                    mWidth = BorderWeight.xlThin
                End If

            Case "lblBorderStyle3"
                mLineStyle = BorderLineStyle.xlDot
                mWidth = BorderWeight.xlThin
            Case "lblBorderStyle6"
                mLineStyle = BorderLineStyle.xlDash
                mWidth = BorderWeight.xlThin
            Case "lblBorderStyle7"
                mLineStyle = BorderLineStyle.xlContinuous
                mWidth = BorderWeight.xlThin
            Case "lblBorderStyle11"
                mLineStyle = BorderLineStyle.xlDash
                mWidth = BorderWeight.xlMedium
            Case "lblBorderStyle12"
                mLineStyle = BorderLineStyle.xlContinuous
                mWidth = BorderWeight.xlMedium
            Case "lblBorderStyle13"
                mLineStyle = BorderLineStyle.xlContinuous
                mWidth = BorderWeight.xlThick
            Case "lblBorderStyle14"
                mLineStyle = BorderLineStyle.xlDouble
                mWidth = BorderWeight.xlThick

        End Select
        ' Creates four borders if none exist, so picking any style other than no-line after Border
        ' None brings all four sides back.
        btnBorderTopStyle_set()
        drawDisplay()

    End Sub

    ''' <summary>
    ''' Applies the chosen colour to every existing border at once; a cancelled dialog changes
    ''' nothing.
    ''' </summary>
    Private Sub BorderColorComboBox_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BorderColorComboBox.Click
        Dim cdl As New ColorDialog
        With cdl
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                BorderColorComboBox.BackColor = .Color
                mColor = .Color.ToArgb
                btnBorderTopStyle_set()
                drawDisplay()

            End If
        End With

        LineColorLabel.Focus()
    End Sub




    ''' <summary>
    ''' Toggles one side. If the button is unlit and the border differs from the current style, it
    ''' lights the button and writes the style; otherwise it unlights the button and deletes the
    ''' border element.
    ''' </summary>
    Private Sub btnBorder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BorderRightButton.Click, BorderLeftButton.Click, BorderBottomButton.Click, BorderTopButton.Click
        Dim borderButton As Button = CType(sender, Button)
        ' The position is the button's Name after its first nine characters, and it must read Top,
        ' Right, Bottom or Left for Load and drawDisplay to use it.
        Dim strPosition = borderButton.Name.Substring(9)

        If xmlElCellStyles Is Nothing Then
            xmlElCellStyles = xmlDocCellStyle.CreateElement("cellstyles")
        End If

        If xmlElCellStyle Is Nothing Then
            xmlElCellStyle = xmlDocCellStyle.CreateElement("cellstyle")
            xmlElCellStyle.SetAttribute("target", mTarget)
            xmlElCellStyles.AppendChild(xmlElCellStyle)
        End If

        If xmlElBorders Is Nothing Then
            xmlElBorders = xmlDocCellStyle.CreateElement("borders")
            xmlElCellStyle.AppendChild(xmlElBorders)
        End If

        ' Reuses an existing border for this side, so this handler never adds a second element for
        ' the same position.
        Dim el As Xml.XmlElement = xmlElBorders.SelectSingleNode(String.Format("border[@position='{0}']", strPosition))

        If el Is Nothing Then
            el = xmlDocCellStyle.CreateElement("border")
            el.SetAttribute("position", strPosition)
            xmlElBorders.AppendChild(el)
        End If

        ' An unlit side whose border already holds the current line style, weight and colour is
        ' removed, not rewritten. A newly created element has no attributes, so with an unlit
        ' button it always takes the first branch.
        If borderButton.BackColor = Color.Transparent AndAlso Not (el.GetAttribute("linestyle") = CStr(mLineStyle) AndAlso el.GetAttribute("weight") = CStr(mWidth) AndAlso el.GetAttribute("color") = CStr(mColor)) Then
            borderButton.BackColor = Color.DarkGray
            el.SetAttribute("position", strPosition)
            ' Comparing these values with Nothing compares them with zero, so an attribute is
            ' dropped only while the field is zero. For example, an mColor of 0 (transparent
            ' black) leaves no colour, which drawDisplay then paints black.
            If mLineStyle <> Nothing Then
                el.SetAttribute("linestyle", mLineStyle)
            Else
                el.RemoveAttribute("linestyle")
            End If
            If mWidth <> Nothing Then
                el.SetAttribute("weight", mWidth)
            Else
                el.RemoveAttribute("color")
            End If
            If mColor <> Nothing Then
                el.SetAttribute("color", mColor)
            Else
                el.RemoveAttribute("color")
            End If
        Else
            borderButton.BackColor = Color.Transparent
            ' A missing element was appended above, so there is always a parent to remove it from.
            el.ParentNode.RemoveChild(el)
        End If

        drawDisplay()

    End Sub

    ''' <summary>
    ''' Unlights all four sides and detaches the whole borders element; drawDisplay then leaves the
    ''' preview without an image.
    ''' </summary>
    Private Sub BorderNoneButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BorderNoneButton.Click
        BorderTopButton.BackColor = Color.Transparent
        BorderRightButton.BackColor = Color.Transparent
        BorderBottomButton.BackColor = Color.Transparent
        BorderLeftButton.BackColor = Color.Transparent

        If xmlElBorders IsNot Nothing Then
            If xmlElCellStyle IsNot Nothing Then
                xmlElCellStyle.RemoveChild(xmlElBorders)
            End If
            xmlElBorders = Nothing
        End If

        drawDisplay()

    End Sub

    ''' <summary>
    ''' The fill colour is written from the colour box even when the dialog is cancelled, so a
    ''' cancelled pick still stores the box's existing colour.
    ''' </summary>
    Private Sub BackgroundColorComboBox_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BackgroundColorComboBox.Click
        Dim cdl As New ColorDialog

        With cdl
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                BackgroundColorComboBox.BackColor = .Color
            End If

        End With

        If xmlElCellStyles Is Nothing Then
            xmlElCellStyles = xmlDocCellStyle.CreateElement("cellstyles")
        End If

        If xmlElCellStyle Is Nothing Then
            xmlElCellStyle = xmlDocCellStyle.CreateElement("cellstyle")
            xmlElCellStyle.SetAttribute("target", mTarget)
            xmlElCellStyles.AppendChild(xmlElCellStyle)
        End If

        If xmlElFill Is Nothing Then
            xmlElFill = xmlDocCellStyle.CreateElement("fill")
            xmlElCellStyle.AppendChild(xmlElFill)
        End If

        xmlElFill.SetAttribute("color", BackgroundColorComboBox.BackColor.ToArgb)

        BackgroundColorLabel.Focus()
    End Sub

    ''' <summary>
    ''' Looks the fill up again from the collection rather than using the cached field, and with no
    ''' collection there is nothing to clear; white then stands for no fill in the colour box.
    ''' </summary>
    Private Sub ClearBackgroundColorButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearBackgroundColorButton.Click
        If xmlElCellStyles Is Nothing Then
            Exit Sub
        End If

        xmlElFill = xmlElCellStyles.SelectSingleNode(String.Format("cellstyle[@target='{0}']/fill", mTarget))

        If xmlElFill IsNot Nothing Then
            xmlElFill.ParentNode.RemoveChild(xmlElFill)
            xmlElFill = Nothing
            BackgroundColorComboBox.BackColor = Color.White
        End If

    End Sub

    ''' <summary>
    ''' Repaints the preview bitmap from the border elements; the previous image is disposed first,
    ''' and the label holds the new one until the next call.
    ''' </summary>
    Private Sub drawDisplay()

        Dim i As Integer
        Dim width As BorderWeight
        Dim oldImage As Image = PreviewLabel.Image
        PreviewLabel.Image = Nothing
        If oldImage IsNot Nothing Then
            oldImage.Dispose()
        End If
        Dim strPosition As String = ""
        Dim bm As New Bitmap(Me.PreviewLabel.Width, Me.PreviewLabel.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        If xmlElBorders Is Nothing Then
            g.Dispose()
            bm.Dispose()
            Exit Sub
        End If
        For i = 0 To xmlElBorders.ChildNodes.Count - 1
            Dim BorderElement As Xml.XmlElement = xmlElBorders.ChildNodes.Item(i)
            Dim objPen As Pen
            ' A border without a colour is drawn black; one without a line style or weight is
            ' skipped entirely.
            If String.IsNullOrEmpty(BorderElement.GetAttribute("color")) Then
                objPen = New Pen(Color.Black)
            Else
                objPen = New Pen(Color.FromArgb(Integer.Parse(BorderElement.GetAttribute("color"))))
            End If
            Dim lineStyle As Integer
            If String.IsNullOrEmpty(BorderElement.GetAttribute("linestyle")) = False Then
                lineStyle = Integer.Parse(BorderElement.GetAttribute("linestyle"))
            Else
                objPen.Dispose()
                Continue For
            End If
            ' Continuous has no case and keeps the default solid pen; custom dash patterns are
            ' lengths in multiples of the pen width.
            Select Case lineStyle

                Case BorderLineStyle.xlDash
                    objPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash

                Case BorderLineStyle.xlDashDot
                    objPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Custom
                    objPen.DashPattern = New Single() {2.0F, 2.0F, 6.0F, 2.0F}
                Case BorderLineStyle.xlDashDotDot
                    objPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Custom
                    objPen.DashPattern = New Single() {6.0F, 2.0F, 2.0F, 2.0F, 2.0F, 2.0F}
                Case BorderLineStyle.xlDot
                    objPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
                Case BorderLineStyle.xlSlantDashDot
                    objPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Custom
                    objPen.DashPattern = New Single() {6.0F, 2.0F, 4.0F, 2.0F}
                    objPen.DashCap = System.Drawing.Drawing2D.DashCap.Triangle
                Case BorderLineStyle.xlDouble
                    ' Splits the pen across its width into two strips, 0 to 0.3 and 0.7 to 1; with
                    ' the thick width of 4, each strip is about 1.2 pixels with a 1.6 pixel gap.
                    objPen.CompoundArray = New Single() {0.0F, 0.3F, 0.7F, 1.0F}
                Case BorderLineStyle.xlLineStyleNone
                    objPen.Dispose()
                    Continue For
            End Select
            If String.IsNullOrEmpty(BorderElement.GetAttribute("weight")) = False Then
                width = CType(Integer.Parse(BorderElement.GetAttribute("weight")), BorderWeight)
            Else
                objPen.Dispose()
                Continue For
            End If
            ' Any weight not listed keeps the pen's default width of 1.
            Select Case width
                Case BorderWeight.xlHairline
                    objPen.Width = 0.1F
                Case BorderWeight.xlMedium
                    objPen.Width = 2
                Case BorderWeight.xlThick
                    objPen.Width = 4
                Case BorderWeight.xlThin
                    objPen.Width = 1

            End Select
            objPen.LineJoin = System.Drawing.Drawing2D.LineJoin.Bevel
            strPosition = BorderElement.GetAttribute("position")

            ' Lines run 4 pixels inside the label edges. For a 100 by 40 label, the top border
            ' goes from (4,4) to (96,4) and the right one from (96,4) to (96,36).
            If strPosition = "Top" Then
                g.DrawLine(objPen, New Point(4, 4), New Point(PreviewLabel.Width - 4, 4))
            ElseIf strPosition = "Right" Then
                g.DrawLine(objPen, New Point(PreviewLabel.Width - 4, 4), New Point(PreviewLabel.Width - 4, PreviewLabel.Height - 4))
            ElseIf strPosition = "Bottom" Then
                g.DrawLine(objPen, (New Point(4, PreviewLabel.Height - 4)), New Point(PreviewLabel.Width - 4, PreviewLabel.Height - 4))
            ElseIf strPosition = "Left" Then
                g.DrawLine(objPen, New Point(4, 4), New Point(4, PreviewLabel.Height - 4))
            End If
            objPen.Dispose()

        Next
        ' Only the Graphics is disposed; the bitmap stays alive because the label now shows it.
        PreviewLabel.Image = bm

        g.Dispose()

    End Sub

    ''' <summary>
    ''' Lights all four sides and replaces each side's border with a fresh element in the current
    ''' style, appended in Top, Right, Bottom, Left order.
    ''' </summary>
    Private Sub BorderOuterButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BorderOuterButton.Click
        BorderTopButton.BackColor = Color.DarkGray
        BorderRightButton.BackColor = Color.DarkGray
        BorderBottomButton.BackColor = Color.DarkGray
        BorderLeftButton.BackColor = Color.DarkGray

        If xmlElCellStyles Is Nothing Then
            xmlElCellStyles = xmlDocCellStyle.CreateElement("cellstyles")
        End If

        If xmlElCellStyle Is Nothing Then
            xmlElCellStyle = xmlDocCellStyle.CreateElement("cellstyle")
            xmlElCellStyle.SetAttribute("target", mTarget)
            xmlElCellStyles.AppendChild(xmlElCellStyle)
        End If

        If xmlElBorders Is Nothing Then
            xmlElBorders = xmlDocCellStyle.CreateElement("borders")
            xmlElCellStyle.AppendChild(xmlElBorders)
        End If

        Dim el As Xml.XmlElement

        For i As Integer = 0 To 3

            ' The nested IIf maps 0 to 3 onto Top, Right, Bottom and Left.
            el = xmlElBorders.SelectSingleNode(String.Format("border[@position='{0}']", IIf(i = 0, "Top", IIf(i = 1, "Right", IIf(i = 2, "Bottom", "Left")))))

            If el IsNot Nothing Then
                el.ParentNode.RemoveChild(el)
            End If

            el = xmlDocCellStyle.CreateElement("border")
            ' Fields still at zero leave their attribute out; drawDisplay skips a border missing
            ' linestyle or weight.
            If Not mLineStyle = Nothing Then
                el.SetAttribute("linestyle", mLineStyle)
            End If
            If Not mColor = Nothing Then
                el.SetAttribute("color", mColor)
            End If

            If Not mWidth = Nothing Then
                el.SetAttribute("weight", mWidth)
            End If

            el.SetAttribute("position", IIf(i = 0, "Top", IIf(i = 1, "Right", IIf(i = 2, "Bottom", "Left"))))

            xmlElBorders.AppendChild(el)

        Next
        drawDisplay()
    End Sub

    ''' <summary>
    ''' An empty borders element is dropped before saving; the returned string is the whole
    ''' collection, including other targets' cellstyles that were loaded.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        If xmlElBorders IsNot Nothing AndAlso xmlElBorders.ChildNodes.Count = 0 Then
            xmlElCellStyle.RemoveChild(xmlElBorders)
        End If
        mCellStyleXml = xmlElCellStyles.OuterXml
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    ''' <summary>
    ''' Leaves mCellStyleXml as passed in; ShowAndReturn hands it back only on OK.
    ''' </summary>
    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click

        Me.Close()

    End Sub


    ''' <summary>
    ''' Item order defines the stored font index: 0 Normal, 1 Italic, 2 Bold, 3 BoldAndItalic.
    ''' Resetting xmlElFont after the index change stops later handlers from writing to the font
    ''' element just created under the default tree.
    ''' </summary>
    Private Sub cboTxtFont_Init()

        cboTxtFont.Items.Add(FontFormatter.GetFontStyle(FontFormatter.FontStyle2.Normal))
        cboTxtFont.Items.Add(FontFormatter.GetFontStyle(FontFormatter.FontStyle2.Italic))
        cboTxtFont.Items.Add(FontFormatter.GetFontStyle(FontFormatter.FontStyle2.Bold))
        cboTxtFont.Items.Add(FontFormatter.GetFontStyle(FontFormatter.FontStyle2.BoldAndItalic))
        cboTxtFont.SelectedIndex = 0

        xmlElFont = Nothing
        FontColorComboBox.BackColor = Color.Black
    End Sub

    ''' <summary>
    ''' Stores the selected index on the font element, reusing the cellstyle's existing font child
    ''' before creating one.
    ''' </summary>
    Private Sub cboTxtFont_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboTxtFont.SelectedIndexChanged
        If xmlElCellStyles Is Nothing Then
            xmlElCellStyles = xmlDocCellStyle.CreateElement("cellstyles")
        End If

        If xmlElCellStyle Is Nothing Then
            xmlElCellStyle = xmlDocCellStyle.CreateElement("cellstyle")
            xmlElCellStyle.SetAttribute("target", mTarget)
            xmlElCellStyles.AppendChild(xmlElCellStyle)
        End If

        If xmlElFont Is Nothing Then xmlElFont = xmlElCellStyle.SelectSingleNode("font")
        If xmlElFont Is Nothing Then
            xmlElFont = xmlDocCellStyle.CreateElement("font")
            xmlElCellStyle.AppendChild(xmlElFont)
        End If
        xmlElFont.SetAttribute("font", cboTxtFont.SelectedIndex)

    End Sub

    ''' <summary>
    ''' Writes the font colour only when the dialog is confirmed, creating the cellstyle and font
    ''' elements on first use.
    ''' </summary>
    Private Sub FontColorComboBox_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FontColorComboBox.Click
        Dim cdl As New ColorDialog

        With cdl
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                FontColorComboBox.BackColor = .Color
                If xmlElCellStyles Is Nothing Then
                    xmlElCellStyles = xmlDocCellStyle.CreateElement("cellstyles")
                End If

                If xmlElCellStyle Is Nothing Then
                    xmlElCellStyle = xmlDocCellStyle.CreateElement("cellstyle")
                    xmlElCellStyle.SetAttribute("target", mTarget)
                    xmlElCellStyles.AppendChild(xmlElCellStyle)
                End If
                If xmlElFont Is Nothing Then
                    xmlElFont = xmlDocCellStyle.CreateElement("font")
                    xmlElCellStyle.AppendChild(xmlElFont)
                End If
                xmlElFont.SetAttribute("color", .Color.ToArgb)

            End If

        End With
        FontColorLabel.Focus()

    End Sub

    ''' <summary>
    ''' Brings the borders in line with the current style. With no borders element it creates four
    ''' borders (Top, Right, Bottom, Left); otherwise it overwrites line style, weight and colour on
    ''' every existing border, keeping their positions. The colour comes from BorderColorComboBox,
    ''' not mColor.
    ''' </summary>
    Private Sub btnBorderTopStyle_set()
        If xmlElCellStyles Is Nothing Then
            xmlElCellStyles = xmlDocCellStyle.CreateElement("cellstyles")
        End If

        If xmlElCellStyle Is Nothing Then
            xmlElCellStyle = xmlDocCellStyle.CreateElement("cellstyle")
            xmlElCellStyle.SetAttribute("target", mTarget)
            xmlElCellStyles.AppendChild(xmlElCellStyle)
        End If
        Dim itembtnBorderTopStyle As Integer
        Dim xmlElBorder As Xml.XmlElement
        If xmlElBorders Is Nothing Then
            xmlElBorders = xmlDocCellStyle.CreateElement("borders")
            xmlElCellStyle.AppendChild(xmlElBorders)
            For i As Integer = 0 To 3
                xmlElBorder = xmlDocCellStyle.CreateElement("border")
                xmlElBorder.SetAttribute("linestyle", mLineStyle)
                xmlElBorder.SetAttribute("color", BorderColorComboBox.BackColor.ToArgb)
                xmlElBorder.SetAttribute("weight", mWidth)
                xmlElBorder.SetAttribute("position", IIf(i = 0, "Top", IIf(i = 1, "Right", IIf(i = 2, "Bottom", "Left"))))
                xmlElBorders.AppendChild(xmlElBorder)
            Next
        Else
            For itembtnBorderTopStyle = 0 To xmlElBorders.ChildNodes.Count - 1
                xmlElBorder = CType(xmlElBorders.ChildNodes.Item(itembtnBorderTopStyle), Xml.XmlElement)
                xmlElBorder.SetAttribute("linestyle", mLineStyle)
                xmlElBorder.SetAttribute("color", BorderColorComboBox.BackColor.ToArgb)
                xmlElBorder.SetAttribute("weight", mWidth)
            Next

            ' Detaches the borders child found by name and re-appends the cached element, which
            ' leaves borders as the last child of the cellstyle.
            If xmlElCellStyle.HasChildNodes Then
                Dim strborder As Xml.XmlElement
                strborder = xmlElCellStyle.SelectSingleNode("borders")
                xmlElCellStyle.RemoveChild(strborder)

            End If
            xmlElCellStyle.AppendChild(xmlElBorders)

        End If

    End Sub
    ''' <summary>
    ''' Selects the style label that matches a stored line style and weight pair; inside this method
    ''' the parameter mLineStyle hides the field of that name. A pair outside the eight
    ''' combinations, such as dot with medium weight, selects nothing and leaves the current style.
    ''' </summary>
    Private Sub cboBorderStyle(ByVal mLineStyle As BorderLineStyle, ByVal mVBorderWidth As BorderWeight)
        If mLineStyle = BorderLineStyle.xlLineStyleNone AndAlso mVBorderWidth = BorderWeight.xlThin Then
            BorderStyleLabel_Click(BorderStyle1Label, Nothing)
        ElseIf mLineStyle = BorderLineStyle.xlDot AndAlso mVBorderWidth = BorderWeight.xlThin Then
            BorderStyleLabel_Click(BorderStyle3Label, Nothing)
        ElseIf mLineStyle = BorderLineStyle.xlDash AndAlso mVBorderWidth = BorderWeight.xlThin Then
            BorderStyleLabel_Click(BorderStyle6Label, Nothing)
        ElseIf mLineStyle = BorderLineStyle.xlContinuous AndAlso mVBorderWidth = BorderWeight.xlThin Then
            BorderStyleLabel_Click(BorderStyle7Label, Nothing)
        ElseIf mLineStyle = BorderLineStyle.xlDash AndAlso mVBorderWidth = BorderWeight.xlMedium Then
            BorderStyleLabel_Click(BorderStyle11Label, Nothing)
        ElseIf mLineStyle = BorderLineStyle.xlContinuous AndAlso mVBorderWidth = BorderWeight.xlMedium Then
            BorderStyleLabel_Click(BorderStyle12Label, Nothing)
        ElseIf mLineStyle = BorderLineStyle.xlContinuous AndAlso mVBorderWidth = BorderWeight.xlThick Then
            BorderStyleLabel_Click(BorderStyle13Label, Nothing)
        ElseIf mLineStyle = BorderLineStyle.xlDouble AndAlso mVBorderWidth = BorderWeight.xlThick Then
            BorderStyleLabel_Click(BorderStyle14Label, Nothing)

        End If
    End Sub

End Class
End Namespace
