' Lets the user edit a field's display format and saves it as XML on the field. The format covers
' a class (plain, number, date, time or custom), decimal places, thousands separator, negative
' style, alignment, font style, and text and background colours. ShowAndReturn must set the field
' before the form loads, because Load reads its BaseType to fill the lists and pick defaults, then
' overwrites those defaults from the stored XML. OK validates the custom format text, rebuilds the
' XML from the controls, puts it on the field and saves it through the repository. Each control
' that affects the preview redraws the sample label.
Option Compare Text

Imports Ocx11
Imports System.Xml
Imports System.Drawing

Friend Class frmDgn_FldDataFormat
    Inherits BaseDialogForm


    ''' <summary>
    ''' Field being edited, assigned by ShowAndReturn before the dialog opens; InitNumeral and
    ''' InitAlign read its BaseType without a null check, so it must be set before Load.
    ''' </summary>
    Private m_oRf As ESRtField
    ''' <summary>
    ''' Created with the form but connected only when OK is pressed.
    ''' </summary>
    Private m_oRepo As New ESRtFieldRepo
    ''' <summary>
    ''' Filled by CreateFormatXml from the class tree and handed back to the caller through
    ''' ShowAndReturn.
    ''' </summary>
    Private m_iClassType As CESEnum_FontClass


    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Any failure from the save jumps to ErrHandler, so the dialog stays open and DialogResult is
    ''' not set to OK.
    ''' </summary>
    Private Sub CmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        On Error GoTo ErrHandler
        Dim oCellCustomStyle As New CellCustomStyle

        '保证效验结果数组有效
        Dim oItems As New Collections.Hashtable
        Dim sErr As String = ""

        '获取活动单元格的自定义格式
        If Not String.IsNullOrEmpty(Me.txtCustom.Text.Trim) Then
            ' Only sErr decides the outcome; oItems is filled but not used afterwards, and an
            ' empty custom box skips validation entirely.
            oCellCustomStyle.AnalysisFormat(Me.txtCustom.Text.Trim, oItems, sErr)

            '有错误
            If Not String.IsNullOrEmpty(sErr) Then
                ' Shows the message and leaves the dialog open so the custom format can be
                ' corrected.
                Call ErrorControl.EchoMsg(ResourceControl.LoadResString(60828, "ClassSheetTools"))
                Exit Sub
            End If

        End If

        ' The old XML is kept so ErrHandler can put it back, leaving the field unchanged when
        ' building or saving the new format fails.
        Dim sOldFormat As String = m_oRf.DataFormat
        Dim bRestoreFormat As Boolean = True
        m_oRf.DataFormat = CreateFormatXml()

        m_oRepo.Connect(g_newConnState)
        If Not m_oRepo.SaveDataFormat(m_oRf) Then
            ' Turns the repository's failure into a runtime error so it reaches ErrHandler with
            ' the repository's own number and text.
            Err.Raise(m_oRepo.ErrNumber,, m_oRepo.ErrDescription)
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
        Exit Sub
ErrHandler:
        If bRestoreFormat Then m_oRf.DataFormat = sOldFormat
        Call ErrorControl.EchoError(Err.Number, Err.Description, "mnuFldSave_Click")
    End Sub

    ''' <summary>
    ''' Builds FieldDataFormat with four children: kzje for number settings, kzdq for alignment,
    ''' kzzt for font and kzbj for background. Their attribute names must match what InitFromData
    ''' reads. All number attributes are written whatever class is chosen, so switching class keeps
    ''' the other settings.
    ''' </summary>
    Private Function CreateFormatXml() As String
        Dim oDocument As New System.Xml.XmlDocument
        Dim oRootElement As XmlElement = oDocument.CreateElement("FieldDataFormat")
        oDocument.AppendChild(oRootElement)

        Dim oNumericalElement As XmlElement = oDocument.CreateElement("kzje")
        oRootElement.AppendChild(oNumericalElement)

        Dim oAlignElement As XmlElement = oDocument.CreateElement("kzdq")
        oRootElement.AppendChild(oAlignElement)

        Dim oFontElement As XmlElement = oDocument.CreateElement("kzzt")
        oRootElement.AppendChild(oFontElement)

        Dim oBgColorElement As XmlElement = oDocument.CreateElement("kzbj")
        oRootElement.AppendChild(oBgColorElement)

        ' Side effect: records the chosen class for ShowAndReturn, so this must run before the
        ' dialog closes with OK.
        m_iClassType = Me.tvClass.GetKeyByNode
        oNumericalElement.SetAttribute("lx", Me.tvClass.GetKeyByNode)
        oNumericalElement.SetAttribute("xsws", Me.nudDigits.Value)
        ' Stored as "1" or "0"; InitFromData compares it numerically with 1.
        oNumericalElement.SetAttribute("qfw", IIf(Me.chkThousand.Checked, "1", "0"))
        oNumericalElement.SetAttribute("fs", Me.tvNegative.GetKeyByNode)
        oNumericalElement.SetAttribute("rqzs", Me.tvDateTimeType.GetKeyByNode)
        oNumericalElement.SetAttribute("sjzs", Me.tvTimeType.GetKeyByNode)
        oNumericalElement.SetAttribute("zdy", Me.txtCustom.Text.Trim)

        ' Combo indices are stored 1-based, e.g. the third alignment entry (index 2) is written as
        ' "3"; InitFromData subtracts 1.
        oAlignElement.SetAttribute("dm", Me.cboAlign.SelectedIndex + 1)

        oFontElement.SetAttribute("dm", Me.cboTxtFont.SelectedIndex + 1)
        ' ToArgb gives a signed 32-bit value including alpha, e.g. opaque black is -16777216;
        ' Color.FromArgb restores it exactly.
        oFontElement.SetAttribute("ys", Me.cboTxtColor.BackColor.ToArgb)

        oBgColorElement.SetAttribute("ys", Me.cboBgColor.BackColor.ToArgb)

        Return oRootElement.OuterXml
    End Function

    ''' <summary>
    ''' The lists must be filled before InitFromData so it has nodes and items to select. An error
    ''' while reading stored XML is reported, but the form still opens with whatever was set up to
    ''' that point.
    ''' </summary>
    Private Sub frmDgn_FldDataFormat_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrHandler
        Call Me.InitNumeral()
        Call Me.InitAlign()
        Call Me.InitFont()

        Call Me.InitFromData()
        Exit Sub
ErrHandler:
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
    End Sub

    ''' <summary>
    ''' The ByRef arguments are written only when the result is OK, so on cancel the caller's
    ''' classType keeps its value. The DataFormat change is made on the field object itself.
    ''' </summary>
    Public Shadows Function ShowAndReturn(ByRef rf As ESRtField, ByRef classType As CESEnum_FontClass) As Windows.Forms.DialogResult
        m_oRf = rf
        ShowAndReturn = MyBase.ShowDialog()
        If ShowAndReturn <> Windows.Forms.DialogResult.OK Then Exit Function

        rf = m_oRf
        classType = m_iClassType
    End Function

    ''' <summary>
    ''' Returns with the base-type defaults when there is no field or no stored format. It has no
    ''' error handler, so a failure propagates to Load's handler.
    ''' </summary>
    Private Sub InitFromData()
        If m_oRf Is Nothing Then Exit Sub
        If m_oRf.DataFormat = "" Then Exit Sub

        Dim oDom As New XmlDocument
        ' Stops the parser from resolving external DTDs or entities referenced by the stored XML.
        oDom.XmlResolver = Nothing
        oDom.LoadXml(m_oRf.DataFormat)

        ' Assumes all four child elements exist; SelectSingleNode returns Nothing for a missing
        ' one and the next GetAttribute call then throws.
        Dim oNumeralElement As XmlElement = oDom.SelectSingleNode("FieldDataFormat/kzje")

        '数值
        Dim enuNumeral As CESEnum_FontClass
        Dim iXsws As Integer
        Dim bQfw As Boolean
        Dim enuFs As CESEnum_FontNegative
        Dim enuRqzs As CESEnum_FontDateTimeType
        Dim enuSjzs As CESEnum_FontTimeType

        ' Attribute strings are converted implicitly to enums and integers; GetAttribute returns
        ' "" for a missing attribute, and converting "" to a number throws.
        enuNumeral = oNumeralElement.GetAttribute("lx")
        iXsws = oNumeralElement.GetAttribute("xsws")
        bQfw = oNumeralElement.GetAttribute("qfw") = 1
        enuFs = oNumeralElement.GetAttribute("fs")
        enuRqzs = oNumeralElement.GetAttribute("rqzs")
        enuSjzs = oNumeralElement.GetAttribute("sjzs")

        ' Nodes are looked up by their key string. Setting SelectedNode on tvClass raises
        ' AfterSelect, which shows the matching panel and redraws the sample.
        Me.tvClass.SelectedNode = Me.tvClass.GetNode(CType(enuNumeral, String))
        ' NumericUpDown throws if the stored digit count lies outside the control's Minimum and
        ' Maximum.
        Me.nudDigits.Value = iXsws
        Me.chkThousand.Checked = bQfw
        Me.tvNegative.SelectedNode = Me.tvNegative.GetNode(CType(enuFs, String))
        Me.tvDateTimeType.SelectedNode = Me.tvDateTimeType.GetNode(CType(enuRqzs, String))
        Me.tvTimeType.SelectedNode = Me.tvTimeType.GetNode(CType(enuSjzs, String))
        Me.txtCustom.Text = oNumeralElement.GetAttribute("zdy")

        '对齐方式
        Dim iDm As Integer
        Dim oElement As XmlElement = oDom.SelectSingleNode("FieldDataFormat/kzdq")

        iDm = oElement.GetAttribute("dm")
        ' Converts the 1-based stored code back to a combo index, e.g. "3" becomes 2.
        Me.cboAlign.SelectedIndex = iDm - 1

        '字形属性
        Dim iFontDm As Integer
        Dim iFontColor As Integer
        oElement = oDom.SelectSingleNode("FieldDataFormat/kzzt")
        iFontDm = oElement.GetAttribute("dm")
        iFontColor = oElement.GetAttribute("ys")
        Me.cboTxtFont.SelectedIndex = iFontDm - 1
        Me.cboTxtColor.BackColor = System.Drawing.Color.FromArgb(iFontColor)

        '图案颜色
        Dim iBgColor As Integer
        oElement = oDom.SelectSingleNode("FieldDataFormat/kzbj")
        iBgColor = oElement.GetAttribute("ys")
        Me.cboBgColor.BackColor = System.Drawing.Color.FromArgb(iBgColor)
    End Sub

    ''' <summary>
    ''' Plain is always offered; the other classes are added only when the base type is not link,
    ''' picture or FpTmp. Node names are later read back as CESEnum_FontClass values, so these keys
    ''' must equal the matching enum values.
    ''' </summary>
    Private Sub InitNumeral()
        Me.tvClass.AddNode(1, GetFontClassName(CESEnum_FontClass.Normal))

        If m_oRf.BaseType <> CESEnum_BaseType.esBaseTypeLink AndAlso m_oRf.BaseType <> CESEnum_BaseType.esBaseTypePic AndAlso m_oRf.BaseType <> CESEnum_BaseType.esBaseTypeFpTmp Then
            Me.tvClass.AddNode(2, GetFontClassName(CESEnum_FontClass.Numerial))
            Me.tvClass.AddNode(3, GetFontClassName(CESEnum_FontClass.DateTime))
            Me.tvClass.AddNode(4, GetFontClassName(CESEnum_FontClass.Time))
            Me.tvClass.AddNode(5, GetFontClassName(CESEnum_FontClass.Custom))
        End If
        ' Selecting the first node raises AfterSelect, so the panels and sample start in the plain
        ' state.
        Me.tvClass.SelectedNode = Me.tvClass.Nodes.Item(0)

        Me.tvNegative.AddNode(1, GetFontNegativeName(CESEnum_FontNegative.Format1))
        Me.tvNegative.AddNode(2, GetFontNegativeName(CESEnum_FontNegative.Format2))
        ' Formats 3 to 5 are drawn in red through a trailing optional argument of AddNode.
        Me.tvNegative.AddNode(3, GetFontNegativeName(CESEnum_FontNegative.Format3), , , , , , , Color.Red)
        Me.tvNegative.AddNode(4, GetFontNegativeName(CESEnum_FontNegative.Format4), , , , , , , Color.Red)
        Me.tvNegative.AddNode(5, GetFontNegativeName(CESEnum_FontNegative.Format5), , , , , , , Color.Red)
        Me.tvNegative.SelectedNode = Me.tvNegative.Nodes.Item(0)

        Me.tvDateTimeType.AddNode(1, GetFontDateTimeTypeName(CESEnum_FontDateTimeType.Format1))
        Me.tvDateTimeType.AddNode(2, GetFontDateTimeTypeName(CESEnum_FontDateTimeType.Format2))
        Me.tvDateTimeType.AddNode(3, GetFontDateTimeTypeName(CESEnum_FontDateTimeType.Format3))
        Me.tvDateTimeType.AddNode(4, GetFontDateTimeTypeName(CESEnum_FontDateTimeType.Format4))
        Me.tvDateTimeType.AddNode(5, GetFontDateTimeTypeName(CESEnum_FontDateTimeType.Format5))
        Me.tvDateTimeType.AddNode(6, GetFontDateTimeTypeName(CESEnum_FontDateTimeType.Format6))
        Me.tvDateTimeType.AddNode(7, GetFontDateTimeTypeName(CESEnum_FontDateTimeType.Format7))
        Me.tvDateTimeType.AddNode(8, GetFontDateTimeTypeName(CESEnum_FontDateTimeType.Format8))
        Me.tvDateTimeType.AddNode(9, GetFontDateTimeTypeName(CESEnum_FontDateTimeType.Format9))
        Me.tvDateTimeType.SelectedNode = Me.tvDateTimeType.Nodes.Item(0)

        Me.tvTimeType.AddNode(1, GetFontTimeTypeName(CESEnum_FontTimeType.Format1))
        Me.tvTimeType.AddNode(2, GetFontTimeTypeName(CESEnum_FontTimeType.Format2))
        Me.tvTimeType.AddNode(3, GetFontTimeTypeName(CESEnum_FontTimeType.Format3))
        Me.tvTimeType.AddNode(4, GetFontTimeTypeName(CESEnum_FontTimeType.Format4))
        Me.tvTimeType.AddNode(5, GetFontTimeTypeName(CESEnum_FontTimeType.Format5))
        Me.tvTimeType.AddNode(6, GetFontTimeTypeName(CESEnum_FontTimeType.Format6))
        Me.tvTimeType.AddNode(7, GetFontTimeTypeName(CESEnum_FontTimeType.Format7))
        Me.tvTimeType.AddNode(8, GetFontTimeTypeName(CESEnum_FontTimeType.Format8))
        Me.tvTimeType.SelectedNode = Me.tvTimeType.Nodes.Item(0)
    End Sub

    ''' <summary>
    ''' Items are added left, center, right, so index 2 means right. Number fields default to right,
    ''' link and picture fields to center, and all others to left.
    ''' </summary>
    Private Sub InitAlign()
        Me.cboAlign.Items.Add(GetFontAlignName(CESEnum_FontAlign.MiddleLeft))
        Me.cboAlign.Items.Add(GetFontAlignName(CESEnum_FontAlign.MiddleCenter))
        Me.cboAlign.Items.Add(GetFontAlignName(CESEnum_FontAlign.MiddleRight))

        If m_oRf.BaseType = CESEnum_BaseType.esBaseTypeNum Then
            Me.cboAlign.SelectedIndex = 2
        ElseIf m_oRf.BaseType = CESEnum_BaseType.esBaseTypeLink OrElse m_oRf.BaseType = CESEnum_BaseType.esBaseTypePic Then
            Me.cboAlign.SelectedIndex = 1
        Else
            Me.cboAlign.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' The add order defines the stored font code: 1 normal, 2 italic, 3 bold, 4 bold italic.
    ''' </summary>
    Private Sub InitFont()
        Me.cboTxtFont.Items.Add(GetFontTxtFontName(CESEnum_FontTxtFont.Normal))
        Me.cboTxtFont.Items.Add(GetFontTxtFontName(CESEnum_FontTxtFont.Italic))
        Me.cboTxtFont.Items.Add(GetFontTxtFontName(CESEnum_FontTxtFont.Bold))
        Me.cboTxtFont.Items.Add(GetFontTxtFontName(CESEnum_FontTxtFont.BoldAndItalic))
        Me.cboTxtFont.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Number shows pnlNum; date and time share pnlDate with only their own tree visible; custom
    ''' shows pnlCustom; plain hides all of them.
    ''' </summary>
    Private Sub TvType_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvClass.AfterSelect
        Dim iClass As CESEnum_FontClass = e.Node.Name

        Me.pnlNum.Visible = iClass = CESEnum_FontClass.Numerial
        Me.pnlDate.Visible = iClass = CESEnum_FontClass.DateTime OrElse iClass = CESEnum_FontClass.Time
        Me.pnlCustom.Visible = iClass = CESEnum_FontClass.Custom
        Me.tvDateTimeType.Visible = iClass = CESEnum_FontClass.DateTime
        Me.tvTimeType.Visible = iClass = CESEnum_FontClass.Time

        Call Me.RefushSample()
    End Sub

    ''' <summary>
    ''' The colour is reset to black on every call so a red negative style does not carry over to
    ''' another class. The custom class has no case here and shows an empty sample.
    ''' </summary>
    Private Sub RefushSample()
        If Me.tvClass.SelectedNode Is Nothing Then Exit Sub

        Dim oColor As Color = Color.Black
        Me.lblSample.ForeColor = oColor

        Dim sSample As String = ""
        Select Case Me.tvClass.SelectedNode.Name
            Case CStr(CESEnum_FontClass.Normal)
                sSample = ResourceControl.LoadResString(57019, "ClassField")

            Case CStr(CESEnum_FontClass.Numerial)
                ' Relies on a node being selected in tvNegative; InitNumeral selects the first
                ' one. The label takes whatever oColor holds after this call.
                sSample = modFldFormat.GetNegativSample(Me.tvNegative.SelectedNode.Name, Me.chkThousand.Checked,
                                                        nudDigits.Value, oColor)

                Me.lblSample.ForeColor = oColor

            Case CStr(CESEnum_FontClass.DateTime)
                sSample = modFldFormat.GetDateTimeSample(Me.tvDateTimeType.SelectedNode.Name)

            Case CStr(CESEnum_FontClass.Time)
                sSample = modFldFormat.GetTimeSample(Me.tvTimeType.SelectedNode.Name)
        End Select

        Me.lblSample.Text = sSample
    End Sub

    Private Sub tvNegative_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvNegative.AfterSelect
        Call Me.RefushSample()
    End Sub

    Private Sub chkThousand_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkThousand.CheckedChanged
        Call Me.RefushSample()
    End Sub

    Private Sub nudDigits_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudDigits.ValueChanged
        Call Me.RefushSample()
    End Sub

    Private Sub tvTimeType_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvTimeType.AfterSelect
        Call Me.RefushSample()
    End Sub

    Private Sub tvDateTimeType_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvDateTimeType.AfterSelect
        Call Me.RefushSample()
    End Sub

    ''' <summary>
    ''' The combo's BackColor itself holds the chosen colour and is what CreateFormatXml saves. The
    ''' shared dialog opens with the last colour picked in either box.
    ''' </summary>
    Private Sub cboTxtColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboTxtColor.Click
        With Me.cdgColor
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Me.cboTxtColor.BackColor = .Color
            End If
        End With
        Me.lblTxtColor.Focus()
    End Sub

    Private Sub cboBgColor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboBgColor.Click
        With Me.cdgColor
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Me.cboBgColor.BackColor = .Color
            End If
        End With
        Me.lblBgColor.Focus()
    End Sub

    ''' <summary>
    ''' Copies a preset into the custom box; it is validated only when OK is pressed.
    ''' </summary>
    Private Sub lstCustom_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstCustom.SelectedIndexChanged
        If Me.lstCustom.SelectedItem IsNot Nothing Then
            Me.txtCustom.Text = Me.lstCustom.SelectedItem.ToString
        End If
    End Sub
End Class
