' Manages the authorization grid and the protection checkboxes of the template property dialog,
' plus a tree whose checked "parent/child" items are written into the format text box. Tree check
' changes keep the format text and m_hTvChecked in step: bracketed items are added on check and
' removed on uncheck. The add-role and add-user buttons run a selection dialog, then AddItem
' appends default rows through SetAciToGrd_. Grid edits set m_bAuthChange, and SetTmpAcl copies
' every grid row into m_oTmp.Acl through GetAciFromGrd_ before the advanced dialog reads it. With
' Option Compare Text, string "=" tests such as the m_NoteChecked checks ignore case.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESCore.CommonLib
Imports CLDBCommon.DBCommonSql
Imports ESCore.DataBase
Imports ESMbCore.MB
Imports ESSignPad.cSignatureContainer
Imports ESCore.DataBase.Root
Imports ESCore.CommonLib.CPath
Imports CLDBCommon.DBCommonSql.SimpleQry

Partial Public Class frmDgn_TmpProp
	Inherits BaseDialogForm

#Region "成员变量&常量"

#End Region

	''' <summary>
	''' Checking a leaf adds one "[Parent/Leaf]" entry, and checking a parent adds one entry for
	''' each child not yet checked. Each entry starts with a line feed, so with parent "Sales" and
	''' leaf "Amount" sTooltip becomes vbLf &amp; "[Sales/Amount]". Unchecking removes the matching
	''' entries from the format text. A root node without children returns at once, because it has
	''' no parent text to build an entry from.
	''' </summary>
	Private Sub tvDigestitem_NodeCheckChanged(ByVal node As TreeNode) Handles tvDigestitem.NodeCheckChanged
		Dim i As Integer
		Dim sTooltip, sFmt As String
		Dim sItem As String
		Dim n2 As TreeNode
		Dim idx As Integer

		sTooltip = ""
		sFmt = Me.txtFormat.Text

		If node.Checked Then
			If node.Nodes.Count = 0 Then
				If node.Parent Is Nothing Then Return

				sItem = node.Parent.Text & "/" & node.Text
				sTooltip = sTooltip & vbLf & "[" & sItem & "]"

				If Not m_hTvChecked.ContainsKey(node.Name) Then
					m_hTvChecked.Add(node.Name, sItem)
				End If
			Else
				' The parent's children are checked here, and only children that were unchecked
				' produce text. A parent whose children are all checked already adds nothing.
				For i = 0 To node.Nodes.Count - 1
					n2 = node.Nodes.Item(i)
					If n2.Checked = False Then
						n2.Checked = True
						sItem = n2.Parent.Text & "/" & n2.Text
						sTooltip = sTooltip & vbLf & "[" & sItem & "]"

						If Not m_hTvChecked.ContainsKey(n2.Name) Then
							m_hTvChecked.Add(n2.Name, sItem)
						End If
					End If
				Next i
			End If

			' An empty format box takes the new entries with the leading line feed cut off by
			' Mid(…, 2), so the first line has no blank line above it.
			If sFmt = "" Then
				Me.txtFormat.Text = IIf(sTooltip = "", "", Mid(sTooltip, 2))
				Return
			End If

			' The new entries are tested as one block. If ItemExists finds that block in the
			' current text, the box is left as it is; otherwise the block, with its leading line
			' feed, is appended.
			If ItemExists(Mid(sTooltip, 2), sFmt, "") Then
				Return
			End If

			Me.txtFormat.Text = Me.txtFormat.Text & sTooltip
		Else
			' With an empty format box there is nothing to remove, so the handler returns before
			' m_hTvChecked is touched.
			If Len(sFmt) = 0 Then Return

			If node.Nodes.Count = 0 Then
				If node.Parent Is Nothing Then Return

				sItem = "[" & node.Parent.Text & "/" & node.Text & "]"

				If m_hTvChecked.ContainsKey(node.Name) Then
					m_hTvChecked.Remove(node.Name)
				End If

				' Three passes remove the entry: first with the line feed before it, then with the
				' line feed after it, then on its own. For "[A/x]" & vbLf & "[A/y]", unchecking y
				' removes vbLf & "[A/y]" and leaves "[A/x]". Unchecking x instead matches only the
				' second pass and leaves "[A/y]". A sole entry is caught by the third pass. Every
				' occurrence is removed, ignoring case.
				idx = InStr(sFmt, vbLf & sItem, CompareMethod.Text)
				If idx > 0 Then
					sFmt = Replace(sFmt, vbLf & sItem, "", 1, -1, CompareMethod.Text)
				End If

				idx = InStr(sFmt, sItem & vbLf, CompareMethod.Text)
				If idx > 0 Then
					sFmt = Replace(sFmt, sItem & vbLf, "", 1, -1, CompareMethod.Text)
				End If

				idx = InStr(sFmt, sItem, CompareMethod.Text)
				If idx > 0 Then
					sFmt = Replace(sFmt, sItem, "", 1, -1, CompareMethod.Text)
				End If
			Else
				' Each checked child is unchecked, and its entry is stripped with the same
				' three-pass removal used for a single leaf.
				For i = 0 To node.Nodes.Count - 1
					n2 = node.Nodes.Item(i)
					If n2.Checked = True Then
						n2.Checked = False
						sItem = "[" & n2.Parent.Text & "/" & n2.Text & "]"

						If m_hTvChecked.ContainsKey(n2.Name) Then
							m_hTvChecked.Remove(n2.Name)
						End If

						idx = InStr(sFmt, vbLf & sItem, CompareMethod.Text)
						If idx > 0 Then
							sFmt = Replace(sFmt, vbLf & sItem, "", 1, -1, CompareMethod.Text)
						End If

						idx = InStr(sFmt, sItem & vbLf, CompareMethod.Text)
						If idx > 0 Then
							sFmt = Replace(sFmt, sItem & vbLf, "", 1, -1, CompareMethod.Text)
						End If

						idx = InStr(sFmt, sItem, CompareMethod.Text)
						If idx > 0 Then
							sFmt = Replace(sFmt, sItem, "", 1, -1, CompareMethod.Text)
						End If
					End If
				Next i
			End If

			Me.txtFormat.Text = sFmt
		End If
	End Sub

#Region "权限控制按钮"

	''' <summary>
	''' The built-in role ids already in the grid are passed to SelectRole. A False result means
	''' nothing was chosen, and the grid and m_bAuthChange stay untouched.
	''' </summary>
	Private Sub btnAddRole_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnAddRole.Click
		Dim ids, names, sRoleIdsInGrd As String

		ids = "" : names = ""

		sRoleIdsInGrd = GetRolesInGrd()
		If SelectRole(ids, names, sRoleIdsInGrd) = False Then Return

		m_bAuthChange = True
		AddItem(ids, names, 0)
	End Sub

	''' <summary>
	''' ids and names are split on MSplitChar as parallel lists, so names must have at least as many
	''' entries as ids. authType 0 fills the role fields of the new row and any other value fills
	''' the user fields. Only user rows are checked for duplicates: a user id already present with
	''' auth type 1 is skipped, while roles are always appended. Each new row gets a fixed set of
	''' defaults: C, U, D, R, DeleteDetails and CanWatchWfProc are on; Prt, Export and SaveLocal are
	''' off; read scope is ChargerAndMe.
	''' </summary>
	Private Sub AddItem(ByVal ids As String, ByVal names As String, ByVal authType As Integer)
		Dim arrIds() As String
		Dim arrNames() As String
		Dim bOK As Boolean
		Dim i, idxRow, iUBound As Integer

		If ids = "" Then Return

		arrIds = Split(ids, MSplitChar, -1, CompareMethod.Text)
		arrNames = Split(names, MSplitChar, -1, CompareMethod.Text)

		iUBound = UBound(arrIds, 1)
		For i = 0 To iUBound
			bOK = True
			If authType = 1 Then
				Dim j As Integer
				For j = 0 To GrdAuth.Rows.Count - 1
					If GrdAuth.Text(j, AuthGrdcolEnum.c_m27_iUserOrRoleId) = arrIds(i) AndAlso GrdAuth.Text(j, AuthGrdcolEnum.c_m32_iAuthType) = authType Then
						bOK = False
						Exit For
					End If
				Next j
			End If

			If bOK Then
				With GrdAuth
					' Rows.Count is used as the new row's index, so each row is written just after
					' the current last row.
					idxRow = .Rows.Count
				End With

				Dim obj As New cBOAci
				With obj
					.RoleId = IIf(authType = 0, arrIds(i), 0)
					.RoleName = IIf(authType = 0, arrNames(i), "")
					.C = True
					.U = True
					.D = True
					.R = True
					.DeleteDetails = True
					.CanWatchWfProc = True
					.AdvRead.ReadScope = CESEnum_TmpReadScope.ChargerAndMe ''默认负责人和我
					.Prt = False
					.Export = False
					.SaveLocal = False

					.AuthBy = authType
					.UserId = IIf(authType <> 0, arrIds(i), 0)
					.UserName = IIf(authType <> 0, arrNames(i), "")
				End With
				SetAciToGrd_(idxRow, obj)
			End If
		Next i
	End Sub

	''' <summary>
	''' Collects the ids of role rows (auth type 0) for which RoleIsBuiltIn returns True, joined by
	''' AppItemToList. An empty grid returns "". A non-numeric id cell makes CInt throw.
	''' </summary>
	Private Function GetRolesInGrd() As String
		Dim i As Integer
		Dim sRtnRoleIds As String

		With Me.GrdAuth
			If .Rows.Count = 0 Then
				GetRolesInGrd = ""
				Exit Function
			End If

			sRtnRoleIds = ""
			For i = 0 To .Rows.Count - 1
				If .Text(i, AuthGrdcolEnum.c_m32_iAuthType) = 0 AndAlso RoleIsBuiltIn(CInt(.Text(i, AuthGrdcolEnum.c_m27_iUserOrRoleId))) Then
					AppItemToList(.Text(i, AuthGrdcolEnum.c_m27_iUserOrRoleId), sRtnRoleIds, , False)
				End If
			Next i
		End With

		GetRolesInGrd = sRtnRoleIds
	End Function

	''' <summary>
	''' GetGlobalSafe fills the global owner id and the global edit flag. If global editing is
	''' allowed, the logged-in user's id is passed to SelectUsers as ownerId; otherwise 0 is passed.
	''' An owner id of -1 becomes an empty globalAcl string.
	''' </summary>
	Private Sub btnAddUser_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnAddUser.Click
		Dim globalcanEdit As Boolean
		Dim globalOwnerId, ownerId As Integer
		Dim oRepo As cTmpRepo
		Dim userIds, userNames As String
		Dim globalAcl As String
		Dim roleIdsInAcl, selectUserTitle, sQueueUserName As String

		userIds = ""
		userNames = ""

		ownerId = 0
		oRepo = New cTmpRepo
		oRepo.Connect(g_newConnState, "", "")

		oRepo.GetGlobalSafe(globalOwnerId, globalcanEdit)

		If globalcanEdit Then
			ownerId = g_newConnState.loginInfo.userId
		End If

		If globalOwnerId = -1 Then
			globalAcl = ""
		Else
			globalAcl = CStr(globalOwnerId)
		End If

		roleIdsInAcl = ""
		selectUserTitle = ""
		sQueueUserName = ""

		If SelectUsers(userIds, userNames, roleIdsInAcl, selectUserTitle, sQueueUserName, globalAcl, ownerId, "", True) = False Then Return

		m_bAuthChange = True
		AddItem(userIds, userNames, 1)
	End Sub

	''' <summary>
	''' Removes only the current row, and does nothing when no row is current.
	''' </summary>
	Private Sub btnDelItem_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnDelItem.Click
		If Me.GrdAuth.CurrentRow Is Nothing Then Return

		GrdAuth.Rows.Remove(GrdAuth.CurrentRow)

		m_bAuthChange = True
	End Sub

	Private Sub GrdAuth_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles GrdAuth.CellEndEdit
		m_bAuthChange = True
	End Sub

	''' <summary>
	''' The header checkbox state is applied to every row through SetAuthLink, which changes only
	''' the columns linked to the clicked column.
	''' </summary>
	Private Sub GrdAuth_CheckBoxHeaderClicked(ByVal sender As Object, ByVal e As Ocx11.DataGridViewCheckBoxHeaderEventArgs) Handles GrdAuth.CheckBoxHeaderClicked
		Dim i As Integer

		With Me.GrdAuth
			For i = 0 To .RowCount - 1
				SetAuthLink(i, e.ColumnIndex, e.CheckState)
			Next i
		End With

		m_bAuthChange = True

	End Sub

	''' <summary>
	''' Column index 6 sets C, U, D and SaveLocal in row r to v. Column index 10 sets Export. Any
	''' other index changes nothing here.
	''' </summary>
	Private Sub SetAuthLink(ByVal r As Integer, ByVal c As Integer, ByVal v As Object)
		If c = 6 Then
			Me.GrdAuth.Text(r, CESEnum_GrdCol.C) = v
			Me.GrdAuth.Text(r, CESEnum_GrdCol.U) = v
			Me.GrdAuth.Text(r, CESEnum_GrdCol.D) = v

			Me.GrdAuth.Text(r, CESEnum_GrdCol.SaveLocal) = v
		End If

		If c = 10 Then
			Me.GrdAuth.Text(r, CESEnum_GrdCol.Export) = v
		End If

	End Sub

	''' <summary>
	''' Administrators choose from the GetTmps(False, 0) result, and other users from the
	''' user-scoped query. The current template is removed from the list; if no template remains, a
	''' message is shown and the handler stops. The pick is saved to the user's recent list. After
	''' CopyAuth, the grid is redrawn from m_oTmp.Acl even when the copy reported an error.
	''' m_bAuthChange is cleared because the grid now matches Acl.
	''' </summary>
	Private Sub btnCpyAuth_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCpyAuth.Click
		Dim oTmps As cTmps
		oTmps = New cTmps
		If goUser.IsAuthAdmin Then
			oTmps = SimpleQry.GetTmps(False, 0)
		Else
			oTmps = SimpleQry.GetTmps(g_newConnState.loginInfo.userId, True, False, False, False, False, False)
		End If
		oTmps.Remove(Me.m_sRtId)
		If oTmps.Count = 0 Then
			EchoMsg(LoadResString(52966))
			Return
		End If

		Dim sIdsInUrec As String = g_oEMnew.GetURecent(g_newConnState.loginInfo.userId, Enum_URecType.uTmp)
		Dim sSelIds As String = ""
		Dim sSelName As String = ""

		If ShowForm_SelectTmpToFill(oTmps, sIdsInUrec, sSelIds, sSelName, False) Then
			g_oEMnew.SaveURecent(g_newConnState.loginInfo.userId, Enum_URecType.uTmp, sSelIds)

			If m_oRepo.CopyAuth(sSelName, Me.m_oTmp) = False Then
				EchoError(Me.m_oRepo.ErrNumber, Me.m_oRepo.ErrDescription, "", True, 0)
			End If

			Me.ShowAuth_(Me.GrdAuth, Me.m_oTmp.Acl)
			m_bAuthChange = False
		End If
	End Sub

	''' <summary>
	''' Opens the designer for the current template's id and name; the result is not read back into
	''' this form.
	''' </summary>
	Private Sub btnDsnAuth_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnDsnAuth.Click
		Dim dlg As frmDgn_TmpDesigner
		dlg = New frmDgn_TmpDesigner
		dlg.ShowAndReturn(Me.m_sRtId, Me.m_sRtName)
	End Sub

	Private Sub btnAdvAuth_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnAdvAuth.Click
		''CIAuth设置中改变需要更新内存中的m_oTmp.Acl,改完再刷新m_oTmp.Acl中的数据
		Me.SetTmpAcl()

		' The dialog starts from the Acl just rebuilt from the grid and returns its result in
		' oRtnAcl. Only OK replaces m_oTmp.Acl and redraws the grid. On Cancel, Acl still holds
		' the rebuilt grid contents.
		Dim oRtnAcl As cBOAcl
		Dim dlg As frmDgn_TmpAuth
		dlg = New frmDgn_TmpAuth
		oRtnAcl = New cBOAcl
		'权限从模板权限中获取。

		If dlg.ShowAndReturn(Me.m_sRtId, Me.m_sRtName, Me.m_oTmp.Acl, False, oRtnAcl) = System.Windows.Forms.DialogResult.OK Then
			Me.m_oTmp.Acl = oRtnAcl
			ShowAuth_(Me.GrdAuth, Me.m_oTmp.Acl)

			m_bAuthChange = True
		End If
		dlg = Nothing
	End Sub

#End Region

	''' <summary>
	''' Clears m_oTmp.Acl and adds one entry per grid row, in grid order. The loop runs from 1 to
	''' Count because GetAciFromGrd_ takes a 1-based row: three rows give i = 1..3, which read grid
	''' rows 0..2. An empty grid leaves Acl empty.
	''' </summary>
	Private Sub SetTmpAcl()
		Dim i As Integer
		Dim obj As cBOAci
		Me.m_oTmp.Acl.Clear()

		For i = 1 To Me.GrdAuth.Rows.Count
			obj = Nothing
			obj = New cBOAci
			obj = GetAciFromGrd_(i)
			m_oTmp.Acl.Add(obj)
		Next i

	End Sub

	''' <summary>
	''' r is 1-based and is shifted down by one before reading. The id and name columns are shared:
	''' auth type 0 fills RoleId and RoleName and zeroes the user fields, and any other type does
	''' the reverse. DeptScope is 1 exactly when DeptIds is not empty. Each flag is True only when
	''' its cell text equals m_NoteChecked. A non-numeric auth id, type, user/role id or read-scope
	''' cell makes CInt throw.
	''' </summary>
	Private Function GetAciFromGrd_(ByVal r As Integer) As cBOAci
		Dim p As cBOAci
		p = New cBOAci

		r = r - 1

		With Me.GrdAuth
			p.AuthId = CInt(.Text(r, AuthGrdcolEnum.c_m26_iAuthId))
			p.AuthBy = CInt(.Text(r, AuthGrdcolEnum.c_m32_iAuthType))

			p.RoleId = CInt(IIf(p.AuthBy = 0, .Text(r, AuthGrdcolEnum.c_m27_iUserOrRoleId), 0))
			p.RoleName = IIf(p.AuthBy = 0, .Text(r, AuthGrdcolEnum.c_m2_iUserOrRoleName), "")
			p.UserId = CInt(IIf(Not p.AuthBy = 0, .Text(r, AuthGrdcolEnum.c_m27_iUserOrRoleId), 0))
			p.UserName = IIf(Not p.AuthBy = 0, .Text(r, AuthGrdcolEnum.c_m2_iUserOrRoleName), "")
			p.DeptIds = .Text(r, AuthGrdcolEnum.c_m4_iDeptIds)
			p.DeptNames = .Text(r, AuthGrdcolEnum.c_m5_iDeptNames)
			p.DeptScope = CInt(IIf(Not p.DeptIds = "", 1, 0))

			p.C = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m7_iC) = m_NoteChecked, True, False))
			p.U = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m8_iU) = m_NoteChecked, True, False))
			p.D = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m9_iD) = m_NoteChecked, True, False))
			p.R = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m10_iR) = m_NoteChecked, True, False))
			p.Prt = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m11_iPrt) = m_NoteChecked, True, False))
			p.CanLock = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m12_iCanLock) = m_NoteChecked, True, False))
			p.CanUnlock = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m13_iCanUnlock) = m_NoteChecked, True, False))
			p.SaveLocal = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m14_iSaveLoc) = m_NoteChecked, True, False))
			p.Export = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m15_iExport) = m_NoteChecked, True, False))
			p.InitData = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m16_iInitData) = m_NoteChecked, True, False))
			p.DeleteDetails = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m17_iDeleteDetails) = m_NoteChecked, True, False))
			p.InitPic = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m18_iInitPic) = m_NoteChecked, True, False))
			p.CanWatchWfProc = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m19_iCanWatchProc) = m_NoteChecked, True, False))

			p.AdvRead.PartInProc = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m21_iPartInProc) = m_NoteChecked, True, False))
			p.AdvRead.FillBySub = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m22_iFillBySub) = m_NoteChecked, True, False))
			p.AdvRead.FillBySuper = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m23_iFillBySuper) = m_NoteChecked, True, False))

			p.AdvRead.ReadScope = CInt(.Text(r, AuthGrdcolEnum.c_m20_iReadScope))
			p.AdvUpd.FillFlds = .Text(r, AuthGrdcolEnum.c_m24_iFillFlds)
			p.AdvUpd.HiddenFlds = .Text(r, AuthGrdcolEnum.c_m25_iHiddenFlds)
			p.AdvUpd.SelfUpd = CBool(IIf(.Text(r, AuthGrdcolEnum.c_m28_iSelfUpd) = m_NoteChecked, True, False))

			p.AdvRead.ByFlds = .Text(r, AuthGrdcolEnum.c_m29_iScopeReadByFlds)
			p.AdvRead.ExpSpec = .Text(r, AuthGrdcolEnum.c_m30_iScopeReadExpSpec)
			p.AdvRead.ExpDesc = .Text(r, AuthGrdcolEnum.c_m31_iScopeReadExpDesc)
		End With

		GetAciFromGrd_ = p
	End Function

	''' <summary>
	''' Like the other protection checkboxes here, this one stores 1 or 0 in m_oProp; Option Strict
	''' Off converts the IIf result to the property's type.
	''' </summary>
	Private Sub chkOnProSltCell_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkOnProSltCell.CheckedChanged
		Me.m_oProp.SelLockedCell = IIf(Me.chkOnProSltCell.Checked, 1, 0)
	End Sub

	''' <summary>
	''' The two calculation-formula boxes can be used only while formula locking is on and rboNoPro
	''' is off. Turning formula locking off unchecks both boxes and sets both m_oProp values to
	''' False.
	''' </summary>
	Private Sub chkOnProExcelFml_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkOnProExcelFml.CheckedChanged
		Me.m_oProp.LockFormula = IIf(Me.chkOnProExcelFml.Checked, 1, 0)

		Me.chkOnProCalculationFml.Enabled = (Me.chkOnProExcelFml.Checked AndAlso Not Me.rboNoPro.Checked)
		If Not Me.chkOnProExcelFml.Checked Then
			Me.chkOnProCalculationFml.Checked = False
			Me.m_oProp.CalculationFormula = False
		End If

		Me.chkOnProCalculationFmlUpd.Enabled = (Me.chkOnProExcelFml.Checked AndAlso Not Me.rboNoPro.Checked)
		If Not Me.chkOnProExcelFml.Checked Then
			Me.chkOnProCalculationFmlUpd.Checked = False
			Me.m_oProp.CalculationFormulaUpd = False
		End If
	End Sub

	Private Sub chkOnProCalculationFml_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkOnProCalculationFml.CheckedChanged
		Me.m_oProp.CalculationFormula = IIf(Me.chkOnProCalculationFml.Checked, 1, 0)
	End Sub

	Private Sub chkOnProCalculationFmlUpd_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkOnProCalculationFmlUpd.CheckedChanged
		Me.m_oProp.CalculationFormulaUpd = IIf(Me.chkOnProCalculationFmlUpd.Checked, 1, 0)
	End Sub

	Private Sub chkOnProChnCell_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkOnProChnCell.CheckedChanged
		Me.m_oProp.SetFormat = IIf(Me.chkOnProChnCell.Checked, 1, 0)
	End Sub

	Private Sub chkFlActFbnPst_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkFlActFbnPst.CheckedChanged
		'禁止粘贴
		Me.m_oProp.NoPaste = IIf(Me.chkFlActFbnPst.Checked, 1, 0)
	End Sub

	Private Sub chkFlActpstCtt_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkFlActpstCtt.CheckedChanged
		'允许粘贴纯文本
		Me.m_oProp.PasteVOnly = IIf(Me.chkFlActpstCtt.Checked, 1, 0)
	End Sub

End Class
