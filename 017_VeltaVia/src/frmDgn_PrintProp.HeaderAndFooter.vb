' Edits one sheet's print properties, held as XML under the caller's property root, in a dialog
' owned by the Excel window. ShowAndReturn stores the sheet context in fields and blocks until the
' form closes. Load fills the controls from that XML, and the handlers keep buttons, frames and
' tabs enabled to match the choices. cmdOk writes everything back into the same XML and closes
' with OK. Fields carry state between steps: m_iCmdClick tells the cell selector where its address
' goes, m_oESWaterMarking keeps the sheet's own watermark from Load through the settings button to
' OK, and m_bPaperChanged goes back to the caller.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESCore
Imports System.Xml
Imports Ocx11
Imports ESCore.ModPrint
Imports ESMbCore.ModCor
Imports System.Windows.Forms

Partial Friend Class frmDgn_PrintProp
    Inherits BaseDialogForm

    ''' <summary>
    ''' Paper number before the first accepted paper pick; stays Nothing until then, so later picks
    ''' still compare against the paper the form loaded with.
    ''' </summary>
    Private m_iLoadedPaperNo As Integer?

    ''' <summary>
    ''' Shows the form modelessly over Excel, then sleeps 50 ms and pumps messages until Close
    ''' disposes the form. This makes the call block like ShowDialog without being modal.
    ''' pagerChanged is written only on OK; on Cancel it keeps the caller's value.
    ''' </summary>
    Public Function ShowAndReturn(ByVal rtId As String, ByVal sheetName As String, ByVal sheetNo As String, ByVal which As Integer, ByVal propRoot As XmlElement, ByVal sheetNode As XmlElement, ByRef pagerChanged As Boolean) As System.Windows.Forms.DialogResult
        m_sRtId = rtId
        m_sSheetName = sheetName
        m_sSheetNo = sheetNo
        m_iWhich = which
        m_oPropRoot = propRoot
        m_oSheetNode = sheetNode

        Me.Show(New WindowWrapper(AppInstance.ExcelAppHwnd))
        Do While Not Me.IsDisposed
            System.Threading.Thread.Sleep(50)
            System.Windows.Forms.Application.DoEvents()
        Loop

        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            pagerChanged = m_bPaperChanged
        End If
        ' Hands focus back to Excel once the dialog is gone.
        NativeMethods.SetForegroundWindow(AppInstance.ExcelAppHwnd)

        ShowAndReturn = Me.DialogResult
    End Function

	''' <summary>
	''' With a single row, row 0 is reused if its name (column 1) is blank; otherwise a row is
	''' appended and selected. Column 3 of the current row then gets the second image of ImageList1.
	''' </summary>
	Private Sub AddEmptyRow()
		If GridVars.RowCount = 1 Then
			If GridVars.Text(0, 1) = "" Then
				GridVars.SelectedRow(0)
			Else
				GridVars.RowCount = GridVars.RowCount + 1
				GridVars.SelectedRow(GridVars.RowCount - 1)
			End If
		Else
			GridVars.RowCount = GridVars.RowCount + 1
			GridVars.SelectedRow(GridVars.RowCount - 1)
		End If
		GridVars.ImageValue(GridVars.CurrentRowIndex, 3) = ImageList1.Images(1)
	End Sub
	
	''' <summary>
	''' Scans from row 1, so row 0 is never counted; a row is empty only when both name (column 1)
	''' and column 2 are blank. A one-row grid always returns False, and AddEmptyRow then decides
	''' whether row 0 can be reused.
	''' </summary>
	Private Function IsThereEmptyRow() As Boolean
		
		Dim i As Integer
		
		For i = 1 To GridVars.RowCount - 1
			If GridVars.Text(i, 1) = "" And GridVars.Text(i, 2) = "" Then
				IsThereEmptyRow = True
				Exit Function
			End If
		Next 
		IsThereEmptyRow = False
	End Function
	
	''' <summary>
	''' Only the item with ItemData 0 lets the user pick fields. Any other item also drops a
	''' previous pick, so no stale list is saved by OK.
	''' </summary>
	Private Sub cboNotPrintArea_SelectedIndexChanged(ByVal sender As System.Object, ByVal args As EventArgs) Handles cboNotPrintArea.SelectedIndexChanged
		If CInt(cboNotPrintArea.ItemData) = 0 Then
			cmdSelFldsNotPrint.Enabled = True
		Else
			cmdSelFldsNotPrint.Enabled = False
			m_sFldsNotPrint = ""
			txtFldsNotPrint.Text = ""
		End If
	End Sub
	
	''' <summary>
	''' Both controls follow one check state: checked enables the field frame and disables tab 4,
	''' unchecked does the reverse, and indeterminate disables both.
	''' </summary>
	Private Sub chkOverprint_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkOverprint.CheckStateChanged
        fraPrintFlds.Enabled = (chkOverprint.CheckState = System.Windows.Forms.CheckState.Checked)
        SSTab.TabPages.Item(4).Enabled = (chkOverprint.CheckState = System.Windows.Forms.CheckState.Unchecked)
    End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub
	
	Private Sub cmdSelPaper_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelPaper.Click
        On Error GoTo Err_Handle
        Dim iPaperType As Integer = m_oThisPaperInfo.PaperNo
        Dim sPaperName As String = m_oThisPaperInfo.paperName

        ' The current paper goes in, and on acceptance the chosen number and name come back
        ' through the same variables.
        If CesControl.ShowPrintPaper(sPaperName, iPaperType) Then
            ' Compared against the paper first loaded, captured before PaperNo is first overwritten.
            If Not m_iLoadedPaperNo.HasValue Then m_iLoadedPaperNo = m_oThisPaperInfo.PaperNo
            ' Picking the original paper again resets the flag to False.
            m_bPaperChanged = Not (m_iLoadedPaperNo.Value = iPaperType)
            m_oThisPaperInfo.PaperNo = iPaperType
            m_oThisPaperInfo.paperName = sPaperName
            ' gaPaperSize is indexed from 0 while PaperNo starts at 1, so paper 9 reads
            ' gaPaperSize(8).
            m_oThisPaperInfo.PaperHeight = gaPaperSize(m_oThisPaperInfo.PaperNo - 1).y
            m_oThisPaperInfo.PaperWidth = gaPaperSize(m_oThisPaperInfo.PaperNo - 1).x
            Call SetPaperInfoToForm()
        End If

Exit_Handle:
        Exit Sub
Err_Handle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume Exit_Handle
    End Sub

    ''' <summary>
    ''' sFlds passes the current field ids in and gets the new ones back; sFldNoVal returns the text
    ''' shown to the user. Both are kept only when the selector is accepted.
    ''' </summary>
    Private Sub cmdSelRng_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelRng.Click
        Dim sFlds As String
        Dim sFldIds As String
        Dim sFldNoVal As String

        sFlds = m_sFldIds
        sFldNoVal = ""
        sFldIds = LoadResString(33031)
        If CesControl.ShowSelFlds(m_sRtId, sFldIds, sFlds, sFldNoVal, False, True) Then
            txtPrintFlds.Text = sFldNoVal
            m_sFldIds = sFlds
        End If
    End Sub
    ''' <summary>
    ''' Same exchange as cmdSelRng, but for the fields left out of printing.
    ''' </summary>
    Private Sub cmdSelFldsNotPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelFldsNotPrint.Click
        Dim sFlds As String
        Dim sFldIds As String
        Dim sFldNoVals As String

        sFlds = m_sFldsNotPrint
        sFldNoVals = ""
        sFldIds = LoadResString(33034)
        If CesControl.ShowSelFlds(m_sRtId, sFldIds, sFlds, sFldNoVals, False, True) Then
            txtFldsNotPrint.Text = sFldNoVals
            m_sFldsNotPrint = sFlds
        End If
    End Sub
	
	Private Sub CommandCellSelectorFooter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandCellSelectorFooter.Click
        On Error GoTo Err_Handle
		' Must be set before the selector opens, so the picked address is routed to the footer.
		m_iCmdClick = esPropName.ePageFooter
		OpenCellSelector(AddrTrans(txtFooter.Text))
		
		Exit Sub
Err_Handle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)

	End Sub
	
	Private Sub CommandCellSelectorHeader_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandCellSelectorHeader.Click
        On Error GoTo Err_Handle
		' Must be set before the selector opens, so the picked address is routed to the header.
		m_iCmdClick = esPropName.ePageHeader
		OpenCellSelector(AddrTrans(txtHeader.Text))
		
		Exit Sub
Err_Handle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)

	End Sub
	
	''' <summary>
	''' Turns "A|B" into "$A$B". Text without "|" is used for both halves, so "X" gives "$X$X". Only
	''' the first two parts count, so "1|2|3" gives "$1$2", and an empty string gives "$$".
	''' </summary>
	Private Function AddrTrans(ByVal addr As String) As String
		Dim pStrAddr As String
		Dim apicAddr() As String
		Dim iPos As Integer
		
		iPos = InStr(1, addr, "|")
		If iPos > 0 Then
            apicAddr = Split(addr, "|")
        Else
            ReDim apicAddr(2)
            apicAddr(0) = addr
            apicAddr(1) = addr
        End If

		pStrAddr = "$" & apicAddr(0) & "$" & apicAddr(1)
		
		AddrTrans = pStrAddr
		
	End Function
	
	Private Sub CommandRemoveFooter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandRemoveFooter.Click
        On Error GoTo Err_Handle
		' Clearing the text also runs txtFooter_TextChanged, which disables the set button.
		txtFooter.Text = ""
		CommandRemoveFooter.Enabled = False
		LabelFooter.Text = LoadResString(33009)
		Exit Sub
Err_Handle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)

	End Sub
	
	Private Sub CommandRemoveHeader_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandRemoveHeader.Click
        On Error GoTo Err_Handle
		' Clearing the text also runs txtHeader_TextChanged, which disables the set button.
		txtHeader.Text = ""
        CommandCellSelectorHeader.Tag = ""
		CommandRemoveHeader.Enabled = False
		LabelHeader.Text = LoadResString(33012)
		Exit Sub
Err_Handle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)

	End Sub
	
	Private Sub CommandSetHeader_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandSetHeader.Click
        On Error GoTo Err_Handle
		' A header of only spaces counts as empty here and in txtHeader_TextChanged, while the
		' footer checks test for an exact "".
		If Trim(txtHeader.Text) = "" Then
			Exit Sub
		End If
		LabelHeader.Text = LoadResString(33013)
		CommandRemoveHeader.Enabled = True
		CommandSetHeader.Enabled = False
		
		Exit Sub
Err_Handle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)

	End Sub
	
	Private Sub CommandSetFooter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandSetFooter.Click
        On Error GoTo Err_Handle
		If txtFooter.Text = "" Then
			Exit Sub
		End If
		LabelFooter.Text = LoadResString(33014)
		CommandRemoveFooter.Enabled = True
		CommandSetFooter.Enabled = False
		
		Exit Sub
Err_Handle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)

	End Sub
    Private Sub FrmDgn_PrintProp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrHandle
        ' Reset before SetForm reads the paper, so a reopened form starts from no change.
        m_bPaperChanged = False
        InitGrid()
        GetCboList()
        With cboNotPrintArea
            .AddItem(rngType.None, LoadResString(33057), True)
            .AddItem(rngType.Specific, LoadResString(33058), True)

            ' Selected before SetForm, which may choose the stored item instead.
            .SelectedIndex = 0
        End With
        SetForm()
        ' Called directly because loading may not raise the change events, and the enabled states
        ' must match the loaded values.
        cboNotPrintArea_SelectedIndexChanged(cboNotPrintArea, New System.EventArgs())
        chkOverprint_CheckStateChanged(chkOverprint, New System.EventArgs())

        ' Which values 0 and 1 open tab 1; any other value opens tab 0.
        Select Case m_iWhich
            Case 0
                SSTab.SelectedIndex = 1
            Case 1
                SSTab.SelectedIndex = 1
            Case 2
                SSTab.SelectedIndex = 0
            Case Else
                SSTab.SelectedIndex = 0
        End Select

        Dim iNode As XmlNode
        Dim sWaterMarking As String
        ' The watermark choice lives in a Watermarking child of the Sheet element whose Text is
        ' the sheet number. An unknown value or a missing node falls back to no watermark.
        iNode = m_oPropRoot.SelectSingleNode("Sheet[@Text=""" & m_sSheetNo & """]/Watermarking")
        If Not iNode Is Nothing Then
            sWaterMarking = iNode.Attributes.GetNamedItem("WaterMarking").InnerText
            If sWaterMarking = ESWaterMarking.CONST_NO_WATER_MARKING Then
                optNoWaterMarking.Checked = True
            ElseIf sWaterMarking = ESWaterMarking.CONST_CUSTOM_WATER_MARKING Then
                optCustomWaterMarking.Checked = True
            ElseIf sWaterMarking = ESWaterMarking.CONST_SYSCOMPANY_WATER_MARKING Then
                optSysWaterMarking.Checked = True
            Else
                optNoWaterMarking.Checked = True
            End If
        Else
            optNoWaterMarking.Checked = True
        End If
        ' Setting Checked in code does not raise Click, so the settings button is synced by hand.
        Call optCustomWaterMarking_Click(optCustomWaterMarking, New EventArgs)
        Dim oNode As System.Xml.XmlNode
        ' The sheet's own watermark settings are a separate WaterMarking element directly under
        ' the root, tagged with a Sheet attribute; cmdOk writes it in the same shape.
        oNode = m_oPropRoot.SelectSingleNode("WaterMarking[@Sheet=""" & m_sSheetNo & """]")
        If Not oNode Is Nothing Then
            m_oESWaterMarking = New ESWaterMarking()
            m_oESWaterMarking.FromXml(oNode)
        End If
        Exit Sub

ErrHandle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
		' A failed load disables OK, so a half-filled form cannot be written back.
		cmdOk.Enabled = False
	End Sub

    ''' <summary>The cell selector for the header, the footer or a print variable: the address the user picks there
    ''' goes where m_iCmdClick says (CellSelected).</summary>
    Private Sub OpenCellSelector(ByVal address As String)
        CesControl.OpenCellSelector(address)
        CellSelected(address)
    End Sub

    ''' <summary>The bulb beside a print variable's name picks its cell.</summary>
    Private Sub PictureBulb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBulb.Click
        ' -1 marks a print variable rather than the header or footer, and the row's name is
        ' offered as the starting address.
        m_iCmdClick = -1
        OpenCellSelector(GridVars.Text(GridVars.CurrentRowIndex, 1))
    End Sub

    ''' <summary>The bulb shows only while a variable's name is edited.</summary>
    Private Sub GridVars_CellEnter(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles GridVars.CellEnter
        ' Column 1 holds the variable's name.
        PictureBulb.Visible = GridVars.RealColumnIndex(e.ColumnIndex) = 1
    End Sub

    ''' <summary>A variable given a name or value leaves an empty row below it for the next one.</summary>
    Private Sub GridVars_CellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles GridVars.CellEndEdit
        If Not IsThereEmptyRow() Then AddEmptyRow()
    End Sub

    Private Sub txtHeader_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtHeader.TextChanged
        CommandSetHeader.Enabled = Trim(txtHeader.Text) <> ""
    End Sub

    Private Sub txtFooter_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFooter.TextChanged
        CommandSetFooter.Enabled = txtFooter.Text <> ""
    End Sub

    ''' <summary>Only the sheet's own watermark has settings; the company's and none have none.</summary>
    Private Sub optCustomWaterMarking_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optCustomWaterMarking.Click, optNoWaterMarking.Click, optSysWaterMarking.Click
        btnWaterMarkingSetting.Enabled = optCustomWaterMarking.Checked
    End Sub

    Private Sub btnWaterMarkingSetting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWaterMarkingSetting.Click
        Dim oWaterMarking As ESWaterMarking = If(m_oESWaterMarking, New ESWaterMarking With {.RtId = m_sRtId})
        ' An existing watermark is handed to the settings dialog; a new one is kept only if that
        ' dialog returns OK.
        If New frmDgn_WaterMarkingSetting().ShowAndReturn(oWaterMarking) = DialogResult.OK Then m_oESWaterMarking = oWaterMarking
    End Sub

    ''' <summary>
    ''' Writes the form back into the sheet's print properties under propRoot (gCstNdTmp_Print_Prop_*), as SetForm read
    ''' them: orientation, margins in points, colours, paper, header and footer, the print variables, the overprint and
    ''' not-printed fields, row heights and zoom; and the sheet's watermark choice with its own watermark.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        On Error GoTo ErrHandle
        Dim sheet As XmlElement = Print_getSheetNode(m_oPropRoot, m_sSheetNo)
        ' The orientation is stored as one of two fixed strings, picked by the second orientation
        ' option.
        SetNode(sheet, 0, gaPrintPropName(esPropName.eOrientation), IIf(_optOrientation_2.Checked, "横向", "纵向"), "", "")
        ' Each margin is read with Val, so non-numeric text becomes 0, then converted from
        ' centimetres to points. The four values are joined in left, top, right, bottom order.
        SetNode(sheet, 0, gaPrintPropName(esPropName.eMargin), Join({CentimetersToPoints(Val(txtMarginL.Text)), CentimetersToPoints(Val(txtMarginT.Text)),
                CentimetersToPoints(Val(txtMarginR.Text)), CentimetersToPoints(Val(txtMarginB.Text))}, esDelimiter.gc_SEPARATOR), "", "")
        ' Check states are stored as their integers: Unchecked 0, Checked 1, Indeterminate 2.
        SetNode(sheet, 0, gaPrintPropName(esPropName.eIgnoreColor), CStr(CInt(chkIgnoreColor.CheckState)), "", "")
        SetPaperInfoToXml(sheet)
        SetNode(sheet, 0, gaPrintPropName(esPropName.ePageHeader), txtHeader.Text, "", "")
        SetNode(sheet, 0, gaPrintPropName(esPropName.ePageFooter), txtFooter.Text, "", "")
        SetNode(sheet, 0, gaPrintPropName(esPropName.eFooterFixed), CStr(CInt(chkFooterFixed.CheckState)), "", "")
        SetNode(sheet, 0, gaPrintPropName(esPropName.eRptFooterFixed), CStr(CInt(chkRptFooterFixed.CheckState)), "", "")
        SetNode(sheet, 0, gaPrintPropName(esPropName.eWebPageHeader), txtWebHeader.Text, "", "")
        SetNode(sheet, 0, gaPrintPropName(esPropName.eWebPageFooter), txtWebFooter.Text, "", "")
        ' The overprint node keeps the field ids and their display text together with the flag.
        SetNode(sheet, 0, gaPrintPropName(esPropName.eOverprint), CStr(CInt(chkOverprint.CheckState)), m_sFldIds, txtPrintFlds.Text)
        ' The second item is stored as "0" and the first as empty text, with the chosen fields and
        ' their display text.
        SetNode(sheet, 0, gaPrintPropName(esPropName.eNotPrint_rngType), IIf(cboNotPrintArea.SelectedIndex = 1, "0", ""), m_sFldsNotPrint, txtFldsNotPrint.Text)
        SetNode(sheet, 0, gaPrintPropName(esPropName.eRefreshHeight), CStr(CInt(chkRefreshHeight.CheckState)), "", "")
        ' Only one zoom mode is kept: zoom type 0 stores the percentage and blanks the
        ' fit-to-pages values. Zoom type 1 stores "0" for the zoom and keeps the page counts.
        SetNode(sheet, 0, gaPrintPropName(esPropName.eZoom), IIf(optZoomType0.Checked, txtZoom.Text, "0"), "", "")
        SetNode(sheet, 0, gaPrintPropName(esPropName.eFitToPagesWide), IIf(optZoomType1.Checked, txtFitToPagesWide.Text, ""), "", "")
        SetNode(sheet, 0, gaPrintPropName(esPropName.eFitToPagesTall), IIf(optZoomType1.Checked, txtFitToPagesTall.Text, ""), "", "")

        ' All old variable elements are dropped first, so deleted rows do not survive.
        For Each old As XmlNode In sheet.SelectNodes("影响步长的列")
            sheet.RemoveChild(old)
        Next
        Dim i As Integer
        For i = 0 To GridVars.RowCount - 1
            ' Rows without a name, such as the trailing empty row, are not saved. Each saved row
            ' takes its attributes from columns 1, 5 and 4.
            If GridVars.Text(i, 1) <> "" Then
                Dim oViewCol As XmlElement = sheet.AppendChild(sheet.OwnerDocument.CreateElement("影响步长的列"))
                oViewCol.SetAttribute("显示名属性", GridVars.Text(i, 1))
                oViewCol.SetAttribute("表达式类型属性", GridVars.Text(i, 5))
                oViewCol.SetAttribute("汉化表达式属性", GridVars.Text(i, 4))
            End If
        Next

        Dim oWaterMarking As XmlElement = m_oPropRoot.SelectSingleNode("Sheet[@Text=""" & m_sSheetNo & """]/Watermarking")
        ' The Sheet element and its Watermarking child are created when missing, so the choice is
        ' always stored where Load looks for it.
        If oWaterMarking Is Nothing Then
            Dim oSheet As XmlElement = m_oPropRoot.SelectSingleNode("Sheet[@Text=""" & m_sSheetNo & """]")
            If oSheet Is Nothing Then
                oSheet = m_oPropRoot.AppendChild(m_oPropRoot.OwnerDocument.CreateElement("Sheet"))
                oSheet.SetAttribute("Text", m_sSheetNo)
            End If
            oWaterMarking = oSheet.AppendChild(m_oPropRoot.OwnerDocument.CreateElement("Watermarking"))
        End If
        oWaterMarking.SetAttribute("WaterMarking", IIf(optCustomWaterMarking.Checked, ESWaterMarking.CONST_CUSTOM_WATER_MARKING,
                IIf(optSysWaterMarking.Checked, ESWaterMarking.CONST_SYSCOMPANY_WATER_MARKING, ESWaterMarking.CONST_NO_WATER_MARKING)))
        ' The own watermark is always removed first and re-added only for the custom choice.
        ' Choosing none or the company watermark therefore drops the saved settings.
        Dim oOwn As XmlNode = m_oPropRoot.SelectSingleNode("WaterMarking[@Sheet=""" & m_sSheetNo & """]")
        If oOwn IsNot Nothing Then m_oPropRoot.RemoveChild(oOwn)
        If optCustomWaterMarking.Checked AndAlso m_oESWaterMarking IsNot Nothing Then
            Dim doc As New XmlDocument
            ' The watermark XML is parsed into its own document and imported deep into the
            ' property document, so it can be appended there.
            doc.LoadXml(m_oESWaterMarking.ToXml())
            Dim oNew As XmlElement = m_oPropRoot.OwnerDocument.ImportNode(doc.DocumentElement, True)
            ' The Sheet tag lets Load find this element again by sheet number.
            oNew.SetAttribute("Sheet", m_sSheetNo)
            m_oPropRoot.AppendChild(oNew)
        End If

        DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
        Exit Sub
ErrHandle:
        ' On an error the form stays open, so ShowAndReturn keeps waiting and the user can correct
        ' the input or cancel.
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub
End Class
