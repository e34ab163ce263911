' Edits how one field links out to templates, to a URL or to a forced fill, and saves the result
' through ESRtFieldRepo. ShowAndReturn passes in the table and the field. Load then builds the
' list of source fields and the link-type combo, and InitGrd loads any links already stored. For
' template links, grdTmp keeps one row per template, with that template's settings in hidden
' cells. grdPara, the open-type combo and the check boxes edit only the current template row;
' RowColChange saves them back into row m_iRow through GetValue before it loads the newly selected
' row. CmdOk flushes the last row, validates, rebuilds the field's link list from the grids and
' saves it.
Option Compare Text

Imports CLDefLib3_x64.ESEnum
Imports ESBasic
Imports ESBasic.Helpers
Imports ESCMBRO3_vb.ESEnum
Imports CMBDAL3_vb.ESEntity
Imports CMBDAL3_vb.ESEnumDAL
Imports ESCMDmBRO_x64.ESDmEntity
Imports ESCMDmBRO_x64.ESEnumDm
Imports ESCMDmBRO_x64.ESDmDAL
Imports ESCMDmBRO_x64.Interface
Imports CMBDAL3_vb.ESInterface

Friend Class frmDgn_FldHpl
    Inherits BaseDialogForm
	''' <summary>
	''' Positions of grdPara's columns, counted from 1 in the order InitGrdPara adds them. FromFld
	''' and ToFld are zero-width cells that hold the field ids behind the visible names. Match and
	''' Fill are added only for the two template link types, and ChangeGrdPara rebuilds them.
	''' </summary>
	Private Enum CESEnum_GrdCol
		FromFldName = 1
		Op = 2
		ToFldName = 3
		FromFld = 4
		ToFld = 5
		Match = 6
		Fill = 7
	End Enum
	
	''' <summary>
	''' Positions of grdTmp's columns, in the order InitGrdTmp adds them. Only RtName and OpCond
	''' have width; the other cells hold one template's settings, so each template keeps its own
	''' parameters, open type and flags. DefaultOp stays non-empty until the op condition is edited
	''' or cleared.
	''' </summary>
	Private Enum CESEnum_GrdTmpCol
		RtId = 1
		RtName = 2
		OpCond = 3
		LinkPara = 4
		EditMode = 5
		IgnoreFill = 6
		DefaultOp = 7
		CheckAuth = 8
	End Enum
	
	
	''' <summary>
	''' The field whose links are edited, and its table. ShowAndReturn must set both before Load,
	''' CmdNewRow_Click and the popup handlers read them.
	''' </summary>
	Private m_oRf As ESRtField
	Private m_oRt As ESRtTable
	Private m_oRepo As ESRtFieldRepo
	''' <summary>
	''' Maps source-side field ids to "table::field" names. Load fills it once, and it is used to
	''' pick and show FromFld values.
	''' </summary>
	Private m_hFlds As Dictionary(Of String, String)
	''' <summary>
	''' True when the current template is query-only; SetForm_SetDropDown then offers only open type
	''' 2, with every field as a target.
	''' </summary>
	Private m_bQry As Boolean
	''' <summary>
	''' Index of the grdTmp row whose settings are shown in the editors, or -1 before any row has
	''' been loaded; GetValue writes back to this row.
	''' </summary>
	Private m_iRow As Integer
	Private m_oTmps As cTmps
	''' <summary>
	''' Maps target field ids to names for the ToFldName popup; SetForm_SetDropDown replaces it each
	''' time a template row is loaded.
	''' </summary>
	Private m_hLinkFlds As Dictionary(Of String, String)
	
	Private m_oFld As DataGridViewComboBoxEditingControl
	Public Sub New()
		MyBase.New()
		m_oRepo = New ESRtFieldRepo
		m_hFlds = New Dictionary(Of String, String)
		' -1 makes the first GetValue do nothing, since no template row is shown yet.
		m_iRow = -1
		m_hLinkFlds = New Dictionary(Of String, String)
		
        '此调用是Windows窗体设计器所必需的。
        InitializeComponent()
	End Sub
	
	''' <summary>
	''' Switching the link type discards every unsaved setting: the URL, the open type, the template
	''' rows and the target fields are reset, and grdPara is rebuilt for the new type before the
	''' controls are moved.
	''' </summary>
	Private Sub CboLinkType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboLinkType.SelectedIndexChanged
		Dim linkType As Enum_LinkType
        linkType = cboLinkType.ItemData
		txtUrl.Enabled = linkType = Enum_LinkType.eEdCel_ToUrl
		cmdSelTmp.Visible = linkType = Enum_LinkType.eEdCel_ToTmp_Column Or linkType = Enum_LinkType.eEdCel_ToTmp_RowCol
		' The label's resource key is built by appending a second number, which differs only
		' between URL links and the other types.
		lblTmp.Text = ResourceControl.LoadResString("35421" & CStr(IIf(linkType = Enum_LinkType.eEdCel_ToUrl, 25633, 25639)))
		lblPara.Text = ResourceControl.LoadResString("35422" & CStr(IIf(linkType = Enum_LinkType.eEdCel_ToUrl, 25634, 25641)))
		
		txtUrl.Text = ""
		cboOpenType.SelectedIndex = 0
		chkIgnoreFill.Checked = False
		grdTmp.RowCount = 0
		m_hLinkFlds.Clear()
		InitGrdPara(linkType)
		
		' Row/column links show the template grid with the parameters below it; the other types
		' hide it and give its space to the parameter grid. For column links the chosen template
		' is still kept in the hidden grdTmp, which Valid requires.
		If linkType = Enum_LinkType.eEdCel_ToTmp_RowCol Then
            lblPara.Top = grdTmp.Top + grdTmp.Height + 10
            grdPara.Top = lblPara.Top + lblPara.Height
            grdPara.Height = lblAction.Top - grdPara.Top - 8
            cmdNewRow.Top = grdPara.Top
            cmdDelRow.Top = cmdNewRow.Top + cmdNewRow.Height + 5
            grdTmp.Visible = True
        ElseIf linkType = Enum_LinkType.eEdCel_ToTmp_Column Then
            lblPara.Top = grdTmp.Top
            grdPara.Top = lblPara.Top + lblPara.Height
            grdPara.Height = lblAction.Top - grdPara.Top - 10
            cmdNewRow.Top = grdPara.Top
            cmdDelRow.Top = cmdNewRow.Top + cmdNewRow.Height + 5
            grdTmp.Visible = False
        ElseIf linkType = Enum_LinkType.eEdCel_ToUrl Then
            lblPara.Top = grdTmp.Top
            grdPara.Top = lblPara.Top + lblPara.Height
            grdPara.Height = lblAction.Top - grdPara.Top + lblAction.Height
            cmdNewRow.Top = grdPara.Top
            cmdDelRow.Top = cmdNewRow.Top + cmdNewRow.Height + 5
            grdTmp.Visible = False
            chkCheckAuth.Visible = False
        ElseIf linkType = Enum_LinkType.eEdCel_ToDisc_ForceFillCol Then
            ' Force-fill links keep the text box editable, as URL links do, and also hide the
            ' check-auth box.
            lblTmp.Text = ResourceControl.LoadResString(35421, "：：")
            lblPara.Text = ResourceControl.LoadResString(35422, "：：")
			txtUrl.Enabled = True
            lblPara.Top = grdTmp.Top
            grdPara.Top = lblPara.Top + lblPara.Height
            grdPara.Height = lblAction.Top - grdPara.Top + lblAction.Height
			cmdNewRow.Top = grdPara.Top
			cmdDelRow.Top = cmdNewRow.Top + cmdNewRow.Height + 5
            grdTmp.Visible = False
            chkCheckAuth.Visible = False
		End If
    End Sub
	
	''' <summary>
	''' Rebuilds grdPara's columns for a link type. The third column is a popup of target fields for
	''' template links, and free text for URL and force-fill links, whose parameters are
	''' "name::fromId" pairs. Match and Fill start as zero-width columns; ChangeGrdPara swaps them
	''' for check boxes when open type 3 is chosen.
	''' </summary>
	Private Sub InitGrdPara(ByRef linkType As Enum_LinkType)
		Dim formatName As String
		With grdPara
			.ClearCols()
			.AddCol(ResourceControl.LoadResString(35423, "来自::"), 200, MyGrid.CESEnum_GridColEditStyle.eStylePopup, MyGrid.CESEnum_GridColDataType.eColIsString)
			.AddCol("", 50, MyGrid.CESEnum_GridColEditStyle.eStyleGeneral)
			
            ' Picks the resource number appended to the header key: one for URL links, one for
            ' force-fill links and one for template links.
            formatName = IIf(linkType = Enum_LinkType.eEdCel_ToUrl, 25654, IIf(linkType = Enum_LinkType.eEdCel_ToDisc_ForceFillCol, 29454, 25656))
            If cboLinkType.ItemData = Enum_LinkType.eEdCel_ToTmp_Column Or cboLinkType.ItemData = Enum_LinkType.eEdCel_ToTmp_RowCol Then
                .AddCol(ResourceControl.LoadResString("35425" & formatName), 200, MyGrid.CESEnum_GridColEditStyle.eStylePopup, MyGrid.CESEnum_GridColDataType.eColIsString)
            Else
                .AddCol(ResourceControl.LoadResString("35424" & formatName), 200, MyGrid.CESEnum_GridColEditStyle.eStyleText, MyGrid.CESEnum_GridColDataType.eColIsString)
            End If
			.AddCol("hide参数域非RtId", 0)
			.AddCol("hide参数域非RtName", 0)
            If Not (linkType = Enum_LinkType.eEdCel_ToUrl Or linkType = Enum_LinkType.eEdCel_ToDisc_ForceFillCol) Then
                .AddCol(ResourceControl.LoadResString(35427, "是否匹配::"), 0, MyGrid.CESEnum_GridColEditStyle.eStyleGeneral)
                .AddCol(ResourceControl.LoadResString(35428, "是否Fill::"), 0, MyGrid.CESEnum_GridColEditStyle.eStyleGeneral)
            End If
			.RowCount = 0
			' The grid is never left without rows; its first row is prefilled with the edited
			' field as the source.
			CmdNewRow_Click(cmdNewRow, New System.EventArgs())
		End With
		ChangeGrdPara()
	End Sub
	
	''' <summary>
	''' One row per chosen template. Only the name and the op condition are visible, and the
	''' condition cell opens the expression editor through GrdTmp_popup.
	''' </summary>
	Private Sub InitGrdTmp()
		With grdTmp
			.RowCount = 0
			.ClearCols()
			.AddCol("", 0)
            .AddCol(ResourceControl.LoadResString(29420), 250)
            .AddCol(ResourceControl.LoadResString(29421), 250, MyGrid.CESEnum_GridColEditStyle.eStylePopup)
			.AddCol("", 0)
			.AddCol("", 0)
			.AddCol("", 0)
			.AddCol("", 0)
			.AddCol("", 0)
		End With
	End Sub
	
	
	
	Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub
	
	''' <summary>
	''' Removing the last row adds the default row back, so the edited field is always offered as
	''' the first source.
	''' </summary>
	Private Sub CmdDelRow_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDelRow.Click
		
		If grdPara.RowCount = 0 Then Exit Sub
		grdPara.Rows.Remove(grdPara.CurrentRow)
		If grdPara.RowCount = 0 Then
			CmdNewRow_Click(cmdNewRow, New System.EventArgs())
		End If
	End Sub
	
	''' <summary>
	''' Every new row gets "=" as its operator. When it is the only row, it also takes the edited
	''' field as its source, with m_oRf.Id in the hidden FromFld cell.
	''' </summary>
	Private Sub CmdNewRow_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNewRow.Click
		
		With grdPara
			.RowCount = .RowCount + 1
			.Text(.RowCount - 1, CESEnum_GrdCol.Op) = "="
			If .RowCount = 1 Then
                .Text(0, CESEnum_GrdCol.FromFldName) = m_oRt.Name & "：：" & m_oRf.Name
                .Text(0, CESEnum_GrdCol.FromFld) = m_oRf.Id
			End If
		End With
	End Sub
	
	''' <summary>
	''' Saves the dialog's state into m_oRf. Errors from Valid, from building the links or from
	''' SaveLink go to ErrHandle, which reports them and leaves the dialog open.
	''' </summary>
	Private Sub CmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
		
		On Error GoTo ErrHandle
		
		' Flushes the editors into the current template row first, since Valid and the loop below
		' read only grdTmp.
		If grdTmp.RowCount > 0 Then
			Call GetValue()
		End If
		
		If Not Valid() Then Exit Sub
		
		Dim f As ESRtFldLink
		Dim fs As ESRtFldLinks
		Dim i As Integer
		Dim oLink As ESRtFldLink
		
		fs = New ESRtFldLinks
		fs = m_oRf.FldLinks
		' The link list is cleared and then refilled entirely from the grids.
		fs.Clear()
		' URL and force-fill links produce one link. Its parameters are each row's typed target
		' name and source field id, e.g. rows (code, F2) and (qty, F5) give "code::F2&qty::F5".
		' Every row is included, even an incomplete one.
		If (cboLinkType.ItemData = Enum_LinkType.eEdCel_ToUrl) OrElse (cboLinkType.ItemData = Enum_LinkType.eEdCel_ToDisc_ForceFillCol) Then
			f = New ESRtFldLink()
			With f
				.LinkRtId = ""
				.LinkRtName = ""
				.LinkEditMode = 0
				.LinkIgnoreFill = False
				.LinkToUrl = Trim(txtUrl.Text)
				For i = 0 To grdPara.RowCount - 1
					.LinkPara = .LinkPara & IIf(.LinkPara = "", grdPara.Text(i, CESEnum_GrdCol.ToFldName) & "::" & grdPara.Text(i, CESEnum_GrdCol.FromFld), "&" & grdPara.Text(i, CESEnum_GrdCol.ToFldName) & "::" & grdPara.Text(i, CESEnum_GrdCol.FromFld))
				Next 
			End With
			fs.Add(f)
		Else
			' Template links produce one link per grdTmp row, with the settings read from that
			' row's hidden cells.
			For i = 0 To grdTmp.RowCount - 1
				f = New ESRtFldLink()
                oLink = f
                oLink.LinkRtId = grdTmp.Text(i, CESEnum_GrdTmpCol.RtId)
                oLink.LinkRtName = grdTmp.Text(i, CESEnum_GrdTmpCol.RtName)
							
                ' An empty edit mode is saved as 2, the same default that Valid writes into the
                ' grid.
                oLink.LinkEditMode = IIf(grdTmp.Text(i, CESEnum_GrdTmpCol.EditMode) = "", 2, grdTmp.Text(i, CESEnum_GrdTmpCol.EditMode))
                ' Matches "1", written by GetValue and the check box handlers, or the text InitGrd
                ' loads. Any other text, including empty, gives False.
                oLink.LinkIgnoreFill = IIf(grdTmp.Text(i, CESEnum_GrdTmpCol.IgnoreFill) = "1" Or grdTmp.Text(i, CESEnum_GrdTmpCol.IgnoreFill) = "允许转入对象已有数据", True, False)
                ' CheckAuth holds "1" or "0" once GetValue or the check box has written it, or the
                ' display text that InitGrd loads; only "1" and "允许" count as True.
                oLink.CheckAuth = IIf(grdTmp.Text(i, CESEnum_GrdTmpCol.CheckAuth) = "1" Or grdTmp.Text(i, CESEnum_GrdTmpCol.CheckAuth) = "允许", True, False)
                oLink.LinkPara = grdTmp.Text(i, CESEnum_GrdTmpCol.LinkPara)
                oLink.LinkToUrl = ""
                oLink.OpCond = grdTmp.Text(i, CESEnum_GrdTmpCol.OpCond)
                ' DefaultOp is emptied when an op condition is edited or cleared, so a single
                ' changed condition marks the whole field with ChgLinkOpCond.
                If grdTmp.Text(i, CESEnum_GrdTmpCol.DefaultOp) = "" Then
                    m_oRf.ChgLinkOpCond = True
                End If
            fs.Add(f)
		Next 
		
		End If
	
		With m_oRf
			' The link type is stored on the list itself, so one type applies to all links of the
			' field.
			m_oRf.FldLinks.LinkType = cboLinkType.ItemData
		End With
	
		' A failed save raises the repository's error into ErrHandle, so the dialog stays open and
		' DialogResult is never set to OK.
		m_oRepo.Connect(gModule.g_newConnState, "", "")
        If Not m_oRepo.SaveLink(m_oRf) Then Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
		
		
		DialogResult = System.Windows.Forms.DialogResult.OK
		Me.Close()
		
		
		Exit Sub
ErrHandle: 
		Call ErrorControl.EchoError(Err.Number, Err.Description, "")
	End Sub
	
	''' <summary>
	''' Serialises grdPara into a parameter string for the current template row. Rows lacking either
	''' id are skipped, so a grid of only half-filled rows yields "".
	''' </summary>
	Private Function GetLinkPara(ByRef linkType As Enum_LinkType) As String
		Dim i As Integer
		Dim tmpPara As String
		Dim iRow As Integer
		Dim linkPara As String
		GetLinkPara = ""
		tmpPara = ""
		linkPara = ""
		iRow = grdPara.RowCount
		If iRow > 0 Then
			With grdPara
				For i = 0 To iRow - 1
					If .Text(i, CESEnum_GrdCol.ToFld) <> "" And .Text(i, CESEnum_GrdCol.FromFld) <> "" Then
                        ' Template links store "toId::fromId", while URL links keep only the ToFld
                        ' id. With open type 3, the match and fill flags follow as 1 or 0, e.g.
                        ' "F9::F2;1;0". Items are joined with "&".
                        tmpPara = IIf(linkType = Enum_LinkType.eEdCel_ToUrl, .Text(i, CESEnum_GrdCol.ToFld), .Text(i, CESEnum_GrdCol.ToFld) & "::" & .Text(i, CESEnum_GrdCol.FromFld))
                        If cboOpenType.ItemData = 3 Then
                            tmpPara = tmpPara & ";" & IIf(CBool(grdPara.EditedFormattedValue(i, CESEnum_GrdCol.Match)), 1, 0) & ";" & IIf(CBool(grdPara.EditedFormattedValue(i, CESEnum_GrdCol.Fill)), 1, 0)
                        End If
						Call PubFunc.AppItemToList(tmpPara, linkPara, "&", False)
					End If
				Next 
			End With
			GetLinkPara = linkPara
		End If
	End Function
	
	''' <summary>
	''' Checks the settings before saving; after showing a message it returns False. Along the way
	''' it writes the default edit mode 2 into rows that lack one, and moves the template selection
	''' to the row at fault.
	''' </summary>
	Private Function Valid() As Boolean
        Valid = False
        Dim iLink As Enum_LinkType

        iLink = cboLinkType.ItemData
		
        ' Template links need at least one template and URL links need a non-empty URL; URL links
        ' are not checked any further.
        If iLink = Enum_LinkType.eEdCel_ToTmp_Column Or iLink = Enum_LinkType.eEdCel_ToTmp_RowCol Then
            If grdTmp.RowCount = 0 Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(25645))
                Exit Function
            End If
        ElseIf iLink = Enum_LinkType.eEdCel_ToUrl Then
            If Trim(txtUrl.Text) = "" Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(25647))
                Exit Function
        End If
        End If
		
        If iLink = Enum_LinkType.eEdCel_ToUrl Then
            Valid = True
            Exit Function
        End If
		
		Dim i As Integer
		Dim arrPara() As String
		Dim tPara As String
		Dim iRow As Integer
		Dim rtFrom As ESRtField
		Dim rtTo As ESRtField
        Dim rtRepo As ESRtFieldRepo
        Dim b() As String
        Dim fldIds() As String
        Dim j, k As Integer
        Dim nRef As Integer
        rtRepo = New ESRtFieldRepo
        rtRepo.Connect(g_newConnState, "", "")
        ' Rows with no op condition are counted. With several templates only one row may lack a
        ' condition, e.g. three rows whose first and last are empty stop at the last. A single
        ' row/column template must always have a condition.
        For i = 0 To grdTmp.RowCount - 1
            If grdTmp.Text(i, CESEnum_GrdTmpCol.OpCond) = "" Then
                nRef = nRef + 1
                If grdTmp.RowCount > 1 AndAlso nRef > 1 Then
                    grdTmp.SelectedRow(i)
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(29423))
                    Exit Function
                End If
                If (iLink = Enum_LinkType.eEdCel_ToTmp_RowCol) Then
                    If grdTmp.RowCount = 1 And nRef > 0 Then
                        grdTmp.SelectedRow(i)
                        ErrorControl.EchoMsg(ResourceControl.LoadResString(35446, "请选择连接关系条件"))
                        Exit Function
                    End If
                End If
            End If

            tPara = grdTmp.Text(i, CESEnum_GrdTmpCol.LinkPara)
            If grdTmp.Text(i, CESEnum_GrdTmpCol.EditMode) = "" Then
                grdTmp.Text(i, CESEnum_GrdTmpCol.EditMode) = "2"
            End If

            ' A row with no parameters is shown in the editors and rejected, unless its edit-mode
            ' text equals the numeric value of eEdCel_ToUrl.
            If tPara = "" And (grdTmp.Text(i, CESEnum_GrdTmpCol.EditMode) <> CStr(Enum_LinkType.eEdCel_ToUrl)) Then
                grdTmp.SelectedRow(i)
                Call RowColChange()
                ErrorControl.EchoMsg(ResourceControl.LoadResString(25646))
                Exit Function
            End If
            ' When the edit-mode text equals the value of eEdCel_ToTmp_RowCol, at least one item
            ' must set the match or fill flag. For "F9::F2;0;0&F7::F3;0;0" both sums stay 0, and
            ' the message names the fields of the last item, F3 as source and F7 as target,
            ' because b still holds the final pass.
            If (grdTmp.Text(i, CESEnum_GrdTmpCol.EditMode) = CStr(Enum_LinkType.eEdCel_ToTmp_RowCol)) Then
                arrPara = Split(tPara, "&")
                j = 0
                k = 0
                For iRow = 0 To UBound(arrPara)
                    ' Items are split on "&" and their flags on ";". An item without two ';'
                    ' parts, or with non-numeric flags, raises. Valid has no handler, so the error
                    ' lands in CmdOk's ErrHandle and nothing is saved.
                    b = Split(arrPara(iRow), ";")
                    j = j + b(1)
                    k = k + b(2)
                Next

                '如果既没有主键匹配，也没有默认值，则检查是否匹配
                If j = 0 And k = 0 Then
                    grdTmp.SelectedRow(i)
                    fldIds = Split(b(0), "::")
                    rtFrom = rtRepo.GetOne(fldIds(1))
                    If rtRepo.ErrNumber <> 0 Then
                        Call ErrorControl.EchoError(rtRepo.ErrNumber, rtRepo.ErrDescription, Me.Text)
                        Exit Function
                    End If
                    rtTo = rtRepo.GetOne(fldIds(0))
                    If rtRepo.ErrNumber <> 0 Then
                        Call ErrorControl.EchoError(rtRepo.ErrNumber, rtRepo.ErrDescription, Me.Text)
                        Exit Function
                    End If
                    ErrorControl.EchoMsg(ResourceControl.GetErrMsg(ResourceControl.LoadResString(59456, "设置错误：从 ${ITModel.Name}, 对目标对象 ${ITModel.Name} 中没有指定转入字段"), rtFrom.FullName, rtTo.FullName))
                    Exit Function
                End If

            End If
        Next
		Valid = True
	End Function
	
	''' <summary>
	''' Lets the user pick templates and syncs grdTmp with the choice. Row/column links allow
	''' several templates and pass in the ids already listed; column links start from an empty
	''' choice. If the picker returns False, nothing changes.
	''' </summary>
	Private Sub CmdSelTmp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelTmp.Click
		
        On Error GoTo ErrHandle

        Dim tmpArr() As String
        Dim linkArr() As String
        Dim bMltSelOrder As Boolean
        Dim idx As Integer

        Dim tIds As String
        Dim tNames As String
        Dim uRecs As String
        Dim currTmpId As String
        tIds = ""
        tNames = ""
        ' Templates available to the logged-in user; an empty list ends the handler here with a
        ' message.
        m_oTmps = SimpleQry.GetTmps(g_newConnState.loginInfo.userId, True, False, False, False, True, False)
        If m_oTmps.Count = 0 Then
            Call ErrorControl.EchoMsg(ResourceControl.LoadResString(25650))
            Exit Sub
        End If
        uRecs = g_oEMnew.GetURecent(g_newConnState.loginInfo.userId, Enum_URecType.eObjectSelectRecently)
        If cboLinkType.ItemData = Enum_LinkType.eEdCel_ToTmp_RowCol Then
            bMltSelOrder = True
            For idx = 0 To grdTmp.RowCount - 1
                Call PubFunc.AppItemToList(grdTmp.Text(idx, CESEnum_GrdTmpCol.RtId), tIds, ",", False)
            Next

        Else
            bMltSelOrder = False
        End If
        If CMControl.ShowForm_SelectTmpToFill(m_oTmps, uRecs, tIds, tNames, bMltSelOrder) = False Then
            Exit Sub
        End If
        ' AddData pairs the ";"-separated names with the ","-separated ids by position.
        txtUrl.Text = tNames
        Call AddData(tIds, tNames)


        tmpArr = Split(tIds, ",")
        linkArr = Split(txtUrl.Text, ";")
		
        For idx = 0 To UBound(tmpArr)
            ' Each chosen id is recorded as recently selected for this user.
            g_oEMnew.SaveURecent(g_newConnState.loginInfo.userId, Enum_URecType.eObjectSelectRecently, tmpArr(idx))
        Next
        ' The query-only state is taken from the first row here; RowColChange then recomputes it
        ' from the current row.
        currTmpId = grdTmp.Text(0, CESEnum_GrdTmpCol.RtId)
        m_bQry = m_oTmps.Item(currTmpId).QryOnly
		Call RowColChange()
ExitHandle:
		Exit Sub
ErrHandle: 
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
		Resume ExitHandle
	End Sub
	
	''' <summary>
	''' Makes grdTmp match the chosen ids. Rows for ids no longer chosen are removed, rows already
	''' present keep their settings, and each new id gets a row with empty settings plus a DefaultOp
	''' marker. The first new row is selected; if nothing was added, the selection is unchanged.
	''' </summary>
	Private Sub AddData(ByVal rtIds As String, ByVal rtNames As String)
		Dim i As Integer
        Dim b() As String
        Dim crr() As String
        Dim iRow As Integer


		' Walking backwards keeps RemoveAt from shifting rows not yet visited. Both sides are
		' wrapped in commas so that only whole ids match: ",12," is not found in ",112,5,".
		For i = grdTmp.RowCount - 1 To 0 Step - 1
            If InStr(1, "," + rtIds + ",", "," + grdTmp.Text(i, CESEnum_GrdTmpCol.RtId) + ",") <= 0 Then
                grdTmp.Rows.RemoveAt(i)
            End If
        Next

        b = Split(rtIds, ",")
		crr = Split(rtNames, ";")
		
		iRow = - 1
        ' rtIds and rtNames must have the same number of items, since name i labels id i.
        For i = 0 To UBound(b)
            With grdTmp
                Dim idx As Integer
                idx = .FindRow(1, b(i), 0)
                If idx = -1 Then
                    .RowCount = .RowCount + 1
				
                    idx = .RowCount - 1
                    .SetRow(idx, b(i), crr(i), "", "", "", "", "参数不齐整")
                    If iRow = -1 Then iRow = idx
                End If
            End With
        Next
		
		If iRow > - 1 Then
			grdTmp.SelectedRow(iRow)
		End If
	End Sub
	
	
	'获取相关的域列表
	
	Private Sub SetForm_SetDropDown(ByVal linkRtId As String)
		
        ' Loads the fields of a template's tables into m_hLinkFlds for the target popup and fits
        ' the open-type choice to them. Every field can be a target. Fields become sources only
        ' when the template is not query-only and the table is created; if there are none, only
        ' open type 2 is offered and all fields are used. An empty id leaves no target fields.
        Dim i As Integer
        Dim j As Integer
        Dim tmpId As String
        Dim tmpName As String

		Dim rt As ESRtTable
		Dim fs As ESRtFields
        Dim f As ESRtField
        Dim rtFs As ESRtTables
        Dim rtRepo As ESRtTableRepo
        Dim hFromIds As Dictionary(Of String, String)
        Dim hToIds As Dictionary(Of String, String)

        rtFs = New ESRtTables
        rtRepo = New ESRtTableRepo
        hFromIds = New Dictionary(Of String, String)
        hToIds = New Dictionary(Of String, String)
        Dim stFlt As CESType_FilterRtTable
        stFlt = New CESType_FilterRtTable

        If linkRtId <> "" Then
            rtRepo.Connect(g_newConnState, "", "")
            stFlt.Style = CESEnum_TabStyle.simple
            stFlt.RtId = linkRtId
            rtFs = rtRepo.GetAll(stFlt, True, False)
            If rtFs Is Nothing Then Err.Raise(rtRepo.ErrNumber, , rtRepo.ErrDescription)
            ' Keys are field ids and values are "table::field"; Dictionary.Add raises if an id
            ' appears twice across the loaded tables.
            For Each rt In rtFs
                j = rt.Fields.Count
                tmpName = rt.Name
                For i = 0 To j - 1
                    If Not m_bQry And rt.Created Then
                        hFromIds.Add(rt.Fields.Item(i).Id, tmpName & "::" & rt.Fields.Item(i).Name)
                    End If
                    hToIds.Add(rt.Fields.Item(i).Id, tmpName & "::" & rt.Fields.Item(i).Name)
                Next
            Next

            If hFromIds.Count = 0 Then
                cboOpenType.Clear()
                cboOpenType.AddItem(2, ResourceControl.LoadResString(25669), True)
                cboOpenType.SelectedIndex = 0
            Else
                cboOpenType.Clear()
                InitCboOpenType()
                cboOpenType.SelectedIndex = 0

            End If
            m_hLinkFlds.Clear()
            ' After a refill the first entry is selected, so the all-fields list is picked only
            ' when the combo holds just the open type 2 entry.
            If cboOpenType.ItemData = 2 Then
                m_hLinkFlds = hToIds
            Else
                m_hLinkFlds = hFromIds
            End If

            ' Rows whose ToFldName text is not a key of the new list lose both their target name
            ' and id.
            With grdPara
                If .RowCount > 0 Then
                    For i = 0 To .RowCount - 1
                        If Not m_hLinkFlds.ContainsKey(.Text(i, CESEnum_GrdCol.ToFldName)) Then
                            .Text(i, CESEnum_GrdCol.ToFldName) = ""
                            .Text(i, CESEnum_GrdCol.ToFld) = ""

                        End If
                    Next
                End If
            End With
        Else
            m_hLinkFlds.Clear()
        End If
	End Sub
	
	
	''' <summary>
	''' Rebuilds grdPara from a stored parameter string, one row per "&amp;" item. With rtId the
	''' items are template parameters; without it they are URL or force-fill items "name::fromId",
	''' and the name is shown as typed. An id missing from m_hFlds or m_hLinkFlds makes the
	''' dictionary lookup raise, which the callers' handlers report. An empty string leaves the grid
	''' untouched.
	''' </summary>
	Private Sub SetForm_setGrdLinkFld(ByVal linkPara As String, Optional ByVal rtId As String = "")
		If Len(linkPara) = 0 Then Exit Sub
		
        Dim iRow As Integer
        Dim topCnt As Integer
        Dim fldId As String
        Dim fldName As String
        Dim tCop() As String
        Dim gPara() As String
        Dim gPara2() As String
		
		tCop = Split(linkPara, "&")
        topCnt = UBound(tCop)
		
		With grdPara
            .RowCount = 0
            For iRow = 0 To topCnt
                Call CmdNewRow_Click(cmdNewRow, New System.EventArgs)
                If rtId <> "" Then
                    ' With rtId, each item is "toId::fromId", optionally followed by ";match;fill"
                    ' flags of 0 or 1. Items are joined by "&", e.g. "F9::F2;1;0&F7::F3;0;0".
                    gPara2 = Split(tCop(iRow), ";")
                    ' The For limit was read on entry, so reusing topCnt here changes only the
                    ' flag check below, not the number of rows.
                    topCnt = UBound(gPara2)
                    gPara = Split(gPara2(0), "::")
                    .Text(iRow, CESEnum_GrdCol.ToFld) = gPara(0)
                    .Value(iRow, CESEnum_GrdCol.ToFldName) = m_hLinkFlds(gPara(0))
                    ' fldId receives the source field's display name, not its id; the id goes into
                    ' the hidden FromFld cell.
                    fldId = m_hFlds(gPara(1))
                    If topCnt > 0 Then
                        .Text(iRow, CESEnum_GrdCol.Match) = IIf(gPara2(1) = 1, True, False)
                        .Text(iRow, CESEnum_GrdCol.Fill) = IIf(gPara2(2) = 1, True, False)
                    End If
                Else
                    gPara = Split(tCop(iRow), "::")
                    .Value(iRow, CESEnum_GrdCol.ToFldName) = gPara(0)
                    fldId = m_hFlds(gPara(1))
                End If
                .Value(iRow, CESEnum_GrdCol.FromFldName) = fldId
                .Value(iRow, CESEnum_GrdCol.FromFld) = gPara(1)
            Next
		End With
	End Sub
	
	
	''' <summary>
	''' Needs m_oRt and m_oRf from ShowAndReturn. Builds m_hFlds from the simple-style tables
	''' returned for the edited table plus that table itself, so these fields are the possible
	''' sources. It then fills the link-type combo, and either defaults a new link to the
	''' template-column type or loads the existing links.
	''' </summary>
	Private Sub frmDgn_FldHpl_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim rtFs As ESRtTables
		Dim rt As ESRtTable
		Dim fs As ESRtFields
        Dim tmpName As String
		Dim i As Integer
		Dim j As Integer
		
		Dim rtRepo As ESRtTableRepo
		
		rtFs = New ESRtTables
		rt = New ESRtTable
		rtRepo = New ESRtTableRepo
		
		On Error GoTo ErrHandle
		
		
        rtRepo.Connect(g_newConnState, "", "")
        rtFs = rtRepo.GetAll(m_oRt.RtId, True, False, False)
        If rtFs Is Nothing Then Err.Raise(rtRepo.ErrNumber, , rtRepo.ErrDescription)
		
		
		For Each rt In rtFs
			j = rt.Fields.Count
            tmpName = rt.Name
			If rt.Style = CESEnum_TabStyle.simple Or rt.Id = m_oRt.Id Then
				For i = 0 To j - 1
					' A field id seen twice raises from Dictionary.Add, and ErrHandle reports it.
					m_hFlds.Add(rt.Fields.Item(i).Id, tmpName & "::" & rt.Fields.Item(i).Name)
				Next 
			End If
		Next
		With cboLinkType
            .Items.Add(New Ocx11.CboItem(ResourceControl.LoadResString(35425), Enum_LinkType.eEdCel_ToTmp_Column))
            .Items.Add(New Ocx11.CboItem(ResourceControl.LoadResString(25674), Enum_LinkType.eEdCel_ToUrl))
            .Items.Add(New Ocx11.CboItem(ResourceControl.LoadResString(25642), Enum_LinkType.eEdCel_ToTmp_RowCol))
            .Items.Add(New Ocx11.CboItem(ResourceControl.LoadResString(29662), Enum_LinkType.eEdCel_ToDisc_ForceFillCol))
		End With
		
		Call InitGrdTmp()
		Call InitCboOpenType()
		If m_oRf.LinkType = Enum_LinkType.NoLink Then
			cboLinkType.ItemData = Enum_LinkType.eEdCel_ToTmp_Column
		Else
			Call InitGrd()
		End If
		
		
		Exit Sub
ErrHandle: 
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        
	End Sub
	
	''' <summary>
	''' Loads m_oRf's saved links into the controls. URL and force-fill links read only the first
	''' link. Each template link becomes one grdTmp row, with its flags as display texts and "D" in
	''' DefaultOp to mark the condition as unchanged; the template names are joined by ";" in
	''' txtUrl.
	''' </summary>
	Private Sub InitGrd()
		Dim iCol As Integer
		Dim i As Integer
		Dim rf As ESRtField
        Dim ml As ESRtFldLink
		Dim tUrl As String
        Dim tLinkPara As String

        tUrl = ""

		With m_oRf
			cboLinkType.ItemData = .LinkType
			If .LinkType = Enum_LinkType.eEdCel_ToUrl Then
				' These types expect at least one stored link, since Item(0) is read.
				tUrl = m_oRf.FldLinks.Item(0).LinkToUrl
                tLinkPara = m_oRf.FldLinks.Item(0).LinkPara
                Call SetForm_setGrdLinkFld(tLinkPara, "")
            ElseIf .LinkType = Enum_LinkType.eEdCel_ToDisc_ForceFillCol Then
                tUrl = m_oRf.FldLinks.Item(0).LinkToUrl
                tLinkPara = m_oRf.FldLinks.Item(0).LinkPara
                Call SetForm_setGrdLinkFld(tLinkPara, "")
            ElseIf .LinkType = Enum_LinkType.eEdCel_ToTmp_RowCol Or .LinkType = Enum_LinkType.eEdCel_ToTmp_Column Then
				grdTmp.RowCount = m_oRf.FldLinks.Count
				For i = 1 To m_oRf.FldLinks.Count
                    ml = m_oRf.FldLinks.Item(i - 1)
                    grdTmp.SetRow(i - 1, ml.LinkRtId, ml.LinkRtName, ml.OpCond, ml.LinkPara, CStr(ml.LinkEditMode), IIf(ml.LinkIgnoreFill, "允许转入对象已有数据", "默认模板填入之前数据"), "D", IIf(ml.CheckAuth, "允许", "禁止"))
					tUrl = tUrl & IIf(tUrl = "", grdTmp.Text(i - 1, CESEnum_GrdTmpCol.RtName), ";" & grdTmp.Text(i - 1, CESEnum_GrdTmpCol.RtName))
				Next 
				' Shows the current template row's settings in the editors.
				If grdTmp.RowCount > 0 Then
					Call RowColChange()
				End If
			End If
			
		
			txtUrl.Text = tUrl
		End With
	End Sub
	
	''' <summary>
	''' Rebuilds grdPara's match and fill columns for the current open type: visible check boxes for
	''' type 3, zero-width cells otherwise. URL and force-fill grids have no such columns and are
	''' left alone.
	''' </summary>
	Private Sub ChangeGrdPara()
		Dim iLink As Enum_LinkType
		
		iLink = cboLinkType.ItemData
        If iLink = Enum_LinkType.eEdCel_ToUrl Then Exit Sub
        If iLink = Enum_LinkType.eEdCel_ToDisc_ForceFillCol Then Exit Sub
        Dim ck0 As DataGridViewCheckBoxColumn
        Dim ck1 As DataGridViewCheckBoxColumn
		With grdPara
			If cboOpenType.ItemData = 3 Then
				If grdPara.ColumnCount = 0 Then Exit Sub
				ck0 = New DataGridViewCheckBoxColumn
                ck0.HeaderText = .Columns(6).HeaderText
				ck0.Width = 80
				' Removing column 7 before column 6 keeps index 6 pointing at the match column;
				' the values in both columns are lost.
				.Columns.RemoveAt(grdPara.ColumnIndex(7))
				.Columns.RemoveAt(grdPara.ColumnIndex(6))
				.AddCol(ResourceControl.LoadResString(35427, "是否匹配"), 60, MyGrid.CESEnum_GridColEditStyle.eStyleCheckBox)
				.AddCol(ResourceControl.LoadResString(35428, "是否填充"), 60, MyGrid.CESEnum_GridColEditStyle.eStyleCheckBox)
			Else
                If grdPara.ColumnCount = 0 Then Exit Sub
				ck1 = New DataGridViewCheckBoxColumn
                ck1.HeaderText = .Columns(6).HeaderText
				ck1.Width = 0
				.Columns.RemoveAt(grdPara.ColumnIndex(7))
				.Columns.RemoveAt(grdPara.ColumnIndex(6))
				.AddCol(ResourceControl.LoadResString(35427, "hide是否匹配"), 0, MyGrid.CESEnum_GridColEditStyle.eStyleGeneral)
				.AddCol(ResourceControl.LoadResString(35428, "hide是否填充"), 0, MyGrid.CESEnum_GridColEditStyle.eStyleGeneral)
			End If
		End With
		chkIgnoreFill.Visible = cboOpenType.ItemData = 3
		chkCheckAuth.Visible = cboOpenType.ItemData <> CESEnum_linkOpenType.eEdCel_toNode
        ' If the box was checked, clearing it fires ChkCheckAuth_CheckedChanged, which writes 0
        ' into the current template row; RowColChange sets the box again from its saved copy.
        chkCheckAuth.Checked = False
	End Sub
	
	''' <summary>
	''' Entry point: stores the table and the field before ShowDialog runs Load, and hands the field
	''' back on OK.
	''' </summary>
	Public Overloads Function ShowAndReturn(ByVal rt As ESRtTable, ByRef rf As ESRtField) As DialogResult
		m_oRt = rt
		m_oRf = rf
		ShowAndReturn = MyBase.ShowDialog()
		If ShowAndReturn = System.Windows.Forms.DialogResult.OK Then
			rf = m_oRf
		End If
	End Function
	
	
    ''' <summary>
    ''' Ticking match or fill rewrites the current template row's parameters at once, so the flags
    ''' are kept without waiting for GetValue.
    ''' </summary>
    Private Sub GrdPara_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdPara.CellValueChanged
        With grdPara
            If e.ColumnIndex = grdPara.ColumnIndex(CESEnum_GrdCol.Match) Or e.ColumnIndex = grdPara.ColumnIndex(CESEnum_GrdCol.Fill) Then
                If grdTmp.CurrentRow Is Nothing Then Exit Sub
                grdTmp.Text(grdTmp.CurrentRowIndex, CESEnum_GrdTmpCol.LinkPara) = GetLinkPara(cboLinkType.ItemData)
            End If
        End With
    End Sub
	
	''' <summary>
	''' GetLinkPara tests for ItemData 3, SetForm_SetDropDown for 2 and ChangeGrdPara for 3. Entries
	''' are appended, so a refill must clear the combo first.
	''' </summary>
	Private Sub InitCboOpenType()
		cboOpenType.AddItem(0, ResourceControl.LoadResString(25667), True)
		cboOpenType.AddItem(1, ResourceControl.LoadResString(25668), True)
        cboOpenType.AddItem(2, ResourceControl.LoadResString(25669), True)
        cboOpenType.AddItem(3, ResourceControl.LoadResString(25670), True)
        cboOpenType.AddItem(4, ResourceControl.LoadResString(25692, "快速录入"), True)
        cboOpenType.SelectedIndex = 0
    End Sub
	
	''' <summary>
	''' Switches the editors to the current grdTmp row. GetValue first saves the editors into row
	''' m_iRow; this must happen before grdPara is cleared, or that row's mappings are lost. The new
	''' row is then loaded and m_iRow moves to it.
	''' </summary>
	Private Sub RowColChange()
		'用于定位grid,因为grid可能有刷新
		
		
		On Error GoTo ErrHandle
		
		Dim sOaF As String
		Dim tRtId As String
		Dim tLinkPara As String
		Dim tIgFill As String
        Dim tChkAuth As String

		If grdTmp.RowCount = 0 Then Exit Sub
		
		Call GetValue()
		
		grdPara.RowCount = 0
		
		' m_oTmps exists only after a template selection; otherwise m_bQry keeps its last value.
		tRtId = grdTmp.Text(grdTmp.CurrentRowIndex, CESEnum_GrdTmpCol.RtId)
		If tRtId <> "" Then
            If Not m_oTmps Is Nothing Then
                m_bQry = m_oTmps.Item(tRtId).QryOnly
            End If
        End If
		' The row's values are copied into locals first, because the steps below may run
		' ChangeGrdPara. ChangeGrdPara unchecks chkCheckAuth, and its CheckedChanged handler then
		' writes 0 into the current row.
		sOaF = grdTmp.Text(grdTmp.CurrentRowIndex, CESEnum_GrdTmpCol.EditMode)
		tLinkPara = grdTmp.Text(grdTmp.CurrentRowIndex, CESEnum_GrdTmpCol.LinkPara)
		tIgFill = grdTmp.Text(grdTmp.CurrentRowIndex, CESEnum_GrdTmpCol.IgnoreFill)
        tChkAuth = grdTmp.Text(grdTmp.CurrentRowIndex, CESEnum_GrdTmpCol.CheckAuth)
		Call CmdNewRow_Click(cmdNewRow, New System.EventArgs())
		
		Call SetForm_SetDropDown(grdTmp.Text(grdTmp.CurrentRowIndex, CESEnum_GrdTmpCol.RtId))
        ' The open type is set before the parameters are loaded, so any column rebuild by
        ' ChangeGrdPara, which drops the match and fill values, comes before the flags are
        ' written. An empty edit mode shows as type 0.
        cboOpenType.ItemData = IIf(sOaF = "", CStr(0), grdTmp.Text(grdTmp.CurrentRowIndex, CESEnum_GrdTmpCol.EditMode))
		Call SetForm_setGrdLinkFld(tLinkPara, tRtId)
		chkIgnoreFill.Checked = tIgFill = "允许转入对象已有数据" Or tIgFill = "1"
        chkCheckAuth.Checked = tChkAuth = "允许" Or tChkAuth = "1"
		m_iRow = grdTmp.CurrentRowIndex
		Exit Sub
ErrHandle: 
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
	End Sub
	
	''' <summary>
	''' Writes the editors back into row m_iRow as text: the open type as a number, the flags as 1
	''' or 0 and the parameters from GetLinkPara. Does nothing until a row has been loaded.
	''' </summary>
	Private Sub GetValue()
		If m_iRow = - 1 Then Exit Sub
		
		With grdTmp
            .Text(m_iRow, CESEnum_GrdTmpCol.EditMode) = CInt(cboOpenType.ItemData)
            .Text(m_iRow, CESEnum_GrdTmpCol.IgnoreFill) = IIf(chkIgnoreFill.Checked, 1, 0)
            .Text(m_iRow, CESEnum_GrdTmpCol.LinkPara) = GetLinkPara(cboLinkType.ItemData)
            .Text(m_iRow, CESEnum_GrdTmpCol.CheckAuth) = IIf(chkCheckAuth.Checked, 1, 0)
		End With
	End Sub
	
	''' <summary>
	''' Check-box changes go straight into the current template row, as do the LostFocus handlers
	''' below.
	''' </summary>
	Private Sub ChkIgnoreFill_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIgnoreFill.CheckedChanged
		If grdTmp.CurrentRow Is Nothing Then Exit Sub
        grdTmp.Text(grdTmp.CurrentRowIndex, CESEnum_GrdTmpCol.IgnoreFill) = IIf(chkIgnoreFill.Checked, 1, 0)
    End Sub
	
	Private Sub GrdTmp_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdTmp.MouseClick
        If grdTmp.CurrentRow Is Nothing Then Exit Sub
		Call RowColChange()
	End Sub
	
	''' <summary>
	''' Clearing the op condition also empties DefaultOp, which makes CmdOk set ChgLinkOpCond.
	''' </summary>
	Private Sub GrdTmp_popClear(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles grdTmp.popClear
        grdTmp.Text(rowIndex, columnIndex) = ""
        grdTmp.Text(rowIndex, CESEnum_GrdTmpCol.DefaultOp) = ""
	End Sub
	
    ''' <summary>
    ''' Opens the expression editor on the clicked cell, in the context of the edited field's table.
    ''' Only a changed expression is written back, and it clears DefaultOp just as popClear does.
    ''' </summary>
    Private Sub GrdTmp_popup(ByVal sender As Object, ByVal e As Ocx11.BtnPopupEventArgs) Handles grdTmp.popup
        On Error GoTo ErrHandle
        Dim tmp As String
        Dim sOld As String
        tmp = grdTmp.Text(e.RowIndex, e.ColumnIndex)
        sOld = tmp
        ModUiExpFunc.InputExp(tmp, False, Enum_ExpDataType.eExp_String, Enum_esExpUseFor.eUseFor_SetDefault, , "", m_oRf.RtId, ResourceControl.LoadResString(25688), False, 0, "", "")
        If sOld <> tmp Then
            grdTmp.Text(e.RowIndex, e.ColumnIndex) = tmp
            grdTmp.Text(e.RowIndex, CESEnum_GrdTmpCol.DefaultOp) = ""
        End If
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
    End Sub
	
	Private Sub CboOpenType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboOpenType.SelectedIndexChanged
		Call ChangeGrdPara()
	End Sub
	
	
	Private Sub CboOpenType_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboOpenType.LostFocus
        If grdTmp.CurrentRow Is Nothing Then Exit Sub
        grdTmp.Text(grdTmp.CurrentRowIndex, CESEnum_GrdTmpCol.EditMode) = CInt(cboOpenType.ItemData)
    End Sub
	
	Private Sub ChkIgnoreFill_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkIgnoreFill.LostFocus
		If grdTmp.CurrentRow Is Nothing Then Exit Sub
        grdTmp.Text(grdTmp.CurrentRowIndex, CESEnum_GrdTmpCol.IgnoreFill) = IIf(chkIgnoreFill.Checked, 1, 0)
	End Sub
	
	Private Sub ChkCheckAuth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCheckAuth.CheckedChanged
		If grdTmp.CurrentRow Is Nothing Then Exit Sub
        grdTmp.Text(grdTmp.CurrentRowIndex, CESEnum_GrdTmpCol.CheckAuth) = IIf(chkCheckAuth.Checked, 1, 0)
	End Sub
	
	''' <summary>
	''' Picks a field for a parameter row: source fields come from m_hFlds and target fields from
	''' m_hLinkFlds. The picker returns the chosen id in sOld; the name goes into the visible cell
	''' and the id into the hidden one. An empty choice leaves the row as it was.
	''' </summary>
	Private Sub grdPara_popup(ByVal sender As Object, ByVal e As Ocx11.BtnPopupEventArgs) Handles grdPara.popup
		Dim frm As frmPub_ComboToGrid
		Dim sCol As String
		
		Dim sTypeId As String
		Dim sOld As String
		Dim sNew As String
		Dim hCol As Dictionary(Of String, String)

        frm = New frmPub_ComboToGrid
        sTypeId = ""
        sCol = ""

        sOld = ""
        sNew = ""

        If e.ColumnIndex = CESEnum_GrdCol.FromFldName Then
            hCol = m_hFlds
            If frm.ShowAndReturn(sTypeId, sCol, hCol, sOld) = DialogResult.OK Then
                If String.IsNullOrEmpty(sOld) Then
                    Exit Sub
                End If
                grdPara.Text(e.RowIndex, CESEnum_GrdCol.FromFldName) = hCol.Item(sOld)
                grdPara.Text(e.RowIndex, CESEnum_GrdCol.FromFld) = sOld
            End If

        ElseIf e.ColumnIndex = CESEnum_GrdCol.ToFldName Then
            hCol = m_hLinkFlds
            If frm.ShowAndReturn(sTypeId, sCol, hCol, sOld) = DialogResult.OK Then
                If String.IsNullOrEmpty(sOld) Then
                    Exit Sub
                End If
                grdPara.Text(e.RowIndex, CESEnum_GrdCol.ToFldName) = hCol.Item(sOld)
                grdPara.Text(e.RowIndex, CESEnum_GrdCol.ToFld) = sOld
            End If
        End If
	End Sub
	
	''' <summary>
	''' Name and id are cleared together, so GetLinkPara then skips the row.
	''' </summary>
	Private Sub grdPara_popClear(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles grdPara.popClear
		If columnIndex = CESEnum_GrdCol.FromFldName Then
			grdPara.Text(rowIndex, CESEnum_GrdCol.FromFldName) = ""
			grdPara.Text(rowIndex, CESEnum_GrdCol.FromFld) = ""
		ElseIf columnIndex = CESEnum_GrdCol.ToFldName Then
			grdPara.Text(rowIndex, CESEnum_GrdCol.ToFldName) = ""
			grdPara.Text(rowIndex, CESEnum_GrdCol.ToFld) = ""
		End If
	End Sub
	
End Class
