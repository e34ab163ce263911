' A modal dialog that asks whether to save a case, optionally to a local file, and which user
' should handle each next workflow step. ShowAndReturn copies the caller's arguments into the
' fields, shows the form, and on an OK result writes the fields back through its ByRef parameters.
' Load fills the read-only case details and, when next steps exist, builds the grid from the
' next-steps XML and the saved step/user list. The OK, Cancel and Close buttons each record a
' choice in m_iChoice; only OK validates the input and rebuilds the next-step strings from the
' grid.
Option Compare Text
Option Strict Off
Option Explicit On
Friend Class frmRun_CaseSave
	Inherits BaseDialogForm
	Private m_sRtId As String
	Private m_sRtName As String
	Private m_iWfTid As Integer
	''' <summary>
	''' Holds XML on input, which InitGrd and grd_popup parse; cmdOk replaces it with a ';'-joined
	''' list of "column2@userId" items.
	''' </summary>
	Private m_sNextWfts As String
	Private m_bSaveLocal As Boolean
	Private m_sLocalFileName As String
	Private m_iFileFormat As Integer
	Private m_bTemporary As Boolean
	''' <summary>
	''' Records which button closed the form; ShowAndReturn resets it to cancel so that closing by
	''' any other means reports cancel.
	''' </summary>
	Private m_iChoice As Enum_ESCBase.CESEnum_SaveChoice

    Private Sub cmdBrowse_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBrowse.Click
        ' SaveFileDialog needs an STA thread, so it runs on its own STA thread while Join blocks
        ' this one until the dialog closes; the form is hidden meanwhile.
        Me.Hide()
        Dim SelFileThread As System.Threading.Thread
        SelFileThread = New System.Threading.Thread(AddressOf SelFile)
        SelFileThread.SetApartmentState(System.Threading.ApartmentState.STA)
        SelFileThread.Start()
        SelFileThread.Join()
        If m_sFileName <> "" Then
            txtFileName.Text = m_sFileName
        End If
        Me.Show()
    End Sub
    ''' <summary>
    ''' Set only when the user confirms a file, and kept across browses, so a cancelled later browse
    ''' puts the last confirmed name back in the text box.
    ''' </summary>
    Private m_sFileName As String = ""
    Private Sub SelFile()
        Dim strFilterExp As String = ModPubFunc.GetExp(m_iFileFormat)
        Dim dlg As New SaveFileDialog
        dlg.InitialDirectory = SettingXmlHelper.GetDftPath(CESEnum_pathType.SaveRep2Local)
        ' The extension comes from the caller's file format, and the filter only lists files with
        ' that extension.
        dlg.Filter = "Word文档(*." & strFilterExp & ")|*." & strFilterExp
        dlg.CheckFileExists = False
        If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            m_sFileName = dlg.FileName
        End If
    End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		m_iChoice = Enum_ESCBase.CESEnum_SaveChoice.eChoiceCancel
		' Cancel still reports OK, so ShowAndReturn writes the fields back; they still hold the
		' inputs because only cmdOk rewrites them, and the caller tells the outcomes apart by
		' eChoice.
		Me.DialogResult = Windows.Forms.DialogResult.OK
		Me.Close()
	End Sub
	
	Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
		m_iChoice = Enum_ESCBase.CESEnum_SaveChoice.eChoiceClose
		Me.DialogResult = Windows.Forms.DialogResult.OK
		Me.Close()
	End Sub
	
	Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
		Dim i As Integer
		Dim i_pos As Integer
		Dim strPath As String
		If Not InputValid() Then Exit Sub
		If chkSaveLocal.CheckState = System.Windows.Forms.CheckState.Checked Then
			' Keeps the folder, trailing backslash included, as the next default path:
			' "C:\Rep\a.doc" gives 7 and "C:\Rep\". A name with no backslash, or one only at the
			' first character, leaves the default unchanged.
			i_pos = InStrRev(txtFileName.Text, "\")
			If i_pos > 1 Then
				strPath = Strings.Left(txtFileName.Text, i_pos)
				SettingXmlHelper.SetDftPath(CESEnum_pathType.SaveRep2Local, strPath)
			End If
		End If
		m_bSaveLocal = (chkSaveLocal.CheckState = System.Windows.Forms.CheckState.Checked)
		m_sLocalFileName = txtFileName.Text
		m_sNextWfts = ""
        m_sNextWftsUsers = ""
		If tabs.TabPages.Contains(P1) Then
			'需要构造m_sNextWfts
			For i = 0 To grd.RowCount - 1
				' Column 2 is the step key and column 4 the chosen user ID; column 3 holds the
				' user name, stored in the "~~" list so InitGrd can restore it next time.
				PubFunc.AppItemToList(grd.Text(i, 2) & "@" & grd.Text(i, 4), m_sNextWfts, ";")
                PubFunc.AppItemToList(grd.Text(i, 2) & "&&" & grd.Text(i, 4) & "||" & grd.Text(i, 3), m_sNextWftsUsers, "~~")
			Next i
		End If
		m_iChoice = Enum_ESCBase.CESEnum_SaveChoice.eChoiceSave
		Me.DialogResult = Windows.Forms.DialogResult.OK
		Me.Close()
	End Sub
	
	Private Sub frmRun_CaseSave_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo EH
		' With no case name the form stays unfilled and the next-steps tab is not removed.
		If String.IsNullOrEmpty(m_sRtName) Then Exit Sub
		If m_bTemporary Then
			Me.Text = ResourceControl.LoadResString(g_ResId.ESA_RunCaseSave)
		End If
		ShowCaseInfo()
		ShowSaveLocal()
		' The tab is removed when there is no workflow ID or when no next steps were passed in.
		If m_iWfTid = 0 Or m_sNextWfts = "" Then
			tabs.TabPages.Remove(P1)
		End If
		If tabs.TabPages.Contains(P1) Then
			Call InitGrd()
			tabs.SelectedIndex = 1
		End If
        ModUIFunc.SetTxtboxTransparent(txtRt)
        ModUIFunc.SetTxtboxTransparent(txtStartTime)
        ModUIFunc.SetTxtboxTransparent(txtUserName)
		Exit Sub
EH:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True)
		' After a load error, OK is disabled so the user can only cancel or close.
		Me.cmdOk.Enabled = False
	End Sub
	
	Private Sub InitGrd()
		Dim ele As System.Xml.XmlElement
        Dim objWfts As System.Xml.XmlElement
        Dim doc As System.Xml.XmlDocument
        Dim aryUsers() As String, arySelected() As String
        Dim lngUserID As Integer
        Dim strUserID As String, strUserName As String, strWfTName As String
        Dim k As Integer
        ' The button column shows the user name; popClear and grd_popup write the user ID into the
        ' column after it.
        With grd
            .ClearCols()
            .AddCol(ResourceControl.LoadResString(g_ResId.PUB_StepName, g_VeltaViaType), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.ESC_locked)
            .AddCol("", 0)
            .AddCol(ResourceControl.LoadResString(g_ResId.ESA_Wdbl, g_VeltaViaType), IIf(ResourceControl.m_bUseDpi AndAlso ResourceControl.m_fDpi > 1.0, 150 / ResourceControl.m_fDpi, 150), Ocx11.MyGrid.CESEnum_GridColEditStyle.ESC_Button)
            .AddCol("", 0)
            .RowCount = 0
        End With
        doc = New System.Xml.XmlDocument
        If m_sNextWfts <> "" Then
            doc.LoadXml(m_sNextWfts)
            objWfts = doc.DocumentElement
            For Each ele In objWfts.SelectNodes("NextWft")
                grd.RowCount = grd.RowCount + 1
                ' Each NextWft element adds one row holding its Name and Tid attributes.
                grd.SetRow(grd.RowCount - 1, ele.GetAttribute("Name"), ele.GetAttribute("Tid"))
            Next
        End If
        If m_sNextWftsUsers <> "" Then
            aryUsers = Split(m_sNextWftsUsers, "~~")
            For k = 0 To UBound(aryUsers)
                'strWfTName & "&&" & UserID & "||" & UserName
                arySelected = Split(Replace(aryUsers(k), "||", "&&"), "&&")
                strWfTName = arySelected(0)
                strUserID = arySelected(1)
                strUserName = arySelected(2)
                lngUserID = grd.FindRow(2, strWfTName, 0)
                ' Saved entries whose step matches no row in column 2 are skipped.
                If lngUserID >= 0 Then
                    grd.Text(lngUserID, 3) = strUserName
                    grd.Text(lngUserID, 4) = strUserID
                End If
            Next
        End If
' The normal path falls through to here and releases the XML references before leaving.
EH:
        doc = Nothing
        objWfts = Nothing
        ele = Nothing
        Exit Sub
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True)
        Resume EH
    End Sub
    ''' <summary>
    ''' Returns False by default, so each Exit Function rejects the input.
    ''' </summary>
    Private Function InputValid() As Boolean
        If chkSaveLocal.CheckState = System.Windows.Forms.CheckState.Checked And Trim(txtFileName.Text) = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(g_ResId.ESA_RunCaseSave1), True, ResourceControl.LoadResString(g_ResId.g_MSG_Warning))
            Exit Function
        End If
        If tabs.TabPages.Contains(P1) Then
            Dim i As Integer
            For i = 0 To grd.RowCount - 1
                ' A row with no user ID stops the save, and the first such row is selected on the
                ' next-steps tab.
                If grd.Text(i, 4) = "" Then
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(g_ResId.ESA_RunCaseSave), True, ResourceControl.LoadResString(g_ResId.g_MSG_Warning))
                    tabs.SelectedIndex = 1
                    grd.Focus()
                    grd.SelectedRow(i)
                    Exit Function
                End If
            Next
        End If
        Return True
    End Function
    Private Sub grd_popClear(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles grd.popClear
        grd.Text(rowIndex, columnIndex) = ""
        ' Clears the user name and, in the next column, its ID together so the two cannot
        ' disagree.
        grd.Text(rowIndex, columnIndex + 1) = ""
    End Sub

    Private Sub grd_popup(ByVal sender As Object, ByVal e As Ocx11.BtnPopupEventArgs) Handles grd.popup
        Dim defaultSelUser As String
        Dim aryUser() As String = Nothing
        Dim ele As System.Xml.XmlElement, objWfts As System.Xml.XmlElement
        Dim doc As System.Xml.XmlDocument
        Dim bCanQueried As Boolean, bCanModified As Boolean, bCanQueriedByWftIDs As Boolean
        Dim strQueriedByWftIDs As String, strModifiedByWftIDs As String, strApplicableWftIds As String
        ' The current ID from the next column is passed to the selector as its default.
        defaultSelUser = grd.Text(e.RowIndex, e.ColumnIndex + 1)
        doc = New System.Xml.XmlDocument
        doc.LoadXml(m_sNextWfts)
        objWfts = doc.DocumentElement
        ' The step's permission attributes are read from the Wft element whose TID matches the
        ' row's column 2 value.
        ele = objWfts.SelectSingleNode("Wft[@TID='" & grd.Text(e.RowIndex, 2) & "']")
        bCanQueried = CBool(ele.GetAttribute("CanQueried"))
        bCanModified = CBool(ele.GetAttribute("CanModified"))
        bCanQueriedByWftIDs = CBool(ele.GetAttribute("SelectedWftIDList"))
        strQueriedByWftIDs = ele.GetAttribute("QueriedByWftIDs")
        strModifiedByWftIDs = ele.GetAttribute("ModifiedByWftIDs")
        strApplicableWftIds = ele.GetAttribute("ApplicableWftIds")
        If Not PubSelectFunc.SelectUser(defaultSelUser, bCanQueried, bCanModified, bCanQueriedByWftIDs, strQueriedByWftIDs, strModifiedByWftIDs, strApplicableWftIds, m_sRtId) Then
            Exit Sub
        End If
        ' The selection is split on a comma: part 0 goes to the ID column and part 1 to the name
        ' column, so "12,Ann" shows "Ann" and stores "12".
        aryUser = Split(defaultSelUser, ",")
        grd.Text(e.RowIndex, e.ColumnIndex) = aryUser(1)
        grd.Text(e.RowIndex, e.ColumnIndex + 1) = aryUser(0)
        doc = Nothing
        objWfts = Nothing
        ele = Nothing
    End Sub

    Private Sub ShowCaseInfo()
        txtRt.Text = m_sRtName
        txtUserName.Text = g_newConnState.loginInfo.userName
        txtStartTime.Text = Format(Today, g_ESDateTimeFormat_System)
    End Sub

    Private Sub ShowSaveLocal()
        ' The frame with the local-save options is shown only when the caller passes saveLocal as
        ' True.
        Frame2.Visible = m_bSaveLocal
        ' A file name from an earlier save ticks the box and fills it in again.
        If m_sLocalFileName <> "" Then
            chkSaveLocal.Checked = True
            txtFileName.Text = m_sLocalFileName
        End If
    End Sub

    ''' <summary>
    ''' Items of the form "step&amp;&amp;userId||userName" joined by "~~"; InitGrd reads them and
    ''' cmdOk rebuilds them.
    ''' </summary>
    Private m_sNextWftsUsers As String = ""
    Public Overloads Function ShowAndReturn(ByVal rtId As String, ByVal rtName As String, ByVal wftId As Integer, ByRef nextwfts As String, ByRef saveLocal As Boolean, ByRef localFileName As String, ByVal fileFormat As Integer, ByVal isReadonly As Boolean, ByRef eChoice As Enum_ESCBase.CESEnum_SaveChoice, ByVal temporary As Boolean, ByRef nextWftsUsers As String) As System.Windows.Forms.DialogResult
        On Error Resume Next
        m_sRtId = rtId
        m_sRtName = rtName
        m_iWfTid = wftId
        m_sNextWfts = nextwfts
        m_bSaveLocal = saveLocal
        m_sLocalFileName = localFileName
        m_iChoice = Enum_ESCBase.CESEnum_SaveChoice.eChoiceCancel
        m_iFileFormat = fileFormat
        m_bTemporary = temporary
        m_sNextWftsUsers = nextWftsUsers
        ' For a read-only case with no next steps, the Close button is hidden and Cancel takes its
        ' place.
        If isReadonly And Len(nextwfts) = 0 Then
            cmdClose.Visible = False
            cmdCancel.Top = cmdClose.Top
        End If
        MyBase.ShowAndReturn()
        ShowAndReturn = Me.DialogResult
        ' The outputs are copied back only on an OK result, but eChoice is always set.
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            nextwfts = m_sNextWfts
            saveLocal = m_bSaveLocal
            localFileName = m_sLocalFileName
            nextWftsUsers = m_sNextWftsUsers
        End If
        eChoice = m_iChoice
    End Function

    Private Sub chkSaveLocal_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSaveLocal.CheckedChanged
        ' Browse is enabled only while saving locally is ticked.
        cmdBrowse.Enabled = chkSaveLocal.Checked
    End Sub

    Private Sub frmRun_CaseSave_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        ' Clears any application-wide wait cursor left on while the form opened.
        System.Windows.Forms.Application.UseWaitCursor = False
        NativeMethods.SendMessage(Me.Handle, 32, Me.Handle, CType(1, IntPtr))
    End Sub
End Class
