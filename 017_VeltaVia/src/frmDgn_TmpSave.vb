' Shows a modal dialog for saving a template. ShowAndReturn stores the caller's values (template
' name, Excel version, sheet XML, file format) in fields before showing the form. Load then uses
' those fields to fill the sheet-protection grid, the protection combo and the file-format combo.
' Save validates the input, records the chosen folder, applies the protection choice to each sheet
' and re-serializes the sheets to XML, while Close and Cancel only record which button was
' pressed. When the form closes, ShowAndReturn copies the fields back to its ByRef arguments if
' the result is OK and reports the button choice. Option Compare Text makes the string comparisons
' here case-insensitive, including sheet-name matching.
Option Compare Text
Imports Ocx11

Friend Class frmDgn_TmpSave
    Inherits BaseDialogForm

    Private m_sRtName As String
    Private m_bMustSave As Boolean
    ''' <summary>
    ''' Only one of the three click flags is set at a time, because each button handler calls
    ''' ClearChoice_ first.
    ''' </summary>
    Private m_bClickSave As Boolean
    Private m_bClickClose As Boolean
    Private m_bClickCancel As Boolean
    Private m_sShXml As String
    Private m_bSaveLocal As Boolean
    Private m_sLocalFile As String
    Private m_bMakeWeb As Boolean
    Private m_iXlVersion As Integer
    Private m_iXlFileFormat As CESEnum_fileFormat
    '(子)表格数组
    Private m_oShs As New cTmpSheets
    ''' <summary>
    ''' Written by SelFile on the dialog thread and read after Join. It is not reset between clicks,
    ''' so cancelling a later dialog puts the previously chosen name back into the text box.
    ''' </summary>
    Private m_sFileName As String = ""

    '功能：    显示，并返回各种选择值
    '参数：    tmpName--文件模板名称，mustSave=是否需要必须保存
    '          shXml=sheet的xml字符串，saveLocal=是否本地保存，localFileName=本地文件全称
    '          tmpChoice=返回用户选择（取消、关闭、保存）
    '返回：    对话按钮（ok（保存、关闭）、取消）
    Public Shadows Function ShowAndReturn(ByVal tmpName As String, ByVal mustSave As Boolean, ByVal xlVersion As Integer, ByRef shXml As String, _
                                          ByRef saveLocal As Boolean, ByRef localFileName As String, ByRef makeWeb As Boolean, _
                                          ByRef xlFielFormat As CESEnum_fileFormat, _
                                          ByRef tmpChoice As Enum_ESCBase.CESEnum_SaveChoice) As System.Windows.Forms.DialogResult
        ' The fields must be set before the base call shows the form, because Load and SetProp
        ' read them.
        m_sRtName = tmpName
        m_bMustSave = mustSave
        m_sShXml = shXml
        m_iXlVersion = xlVersion
        m_iXlFileFormat = xlFielFormat

        MyBase.ShowAndReturn()
        Dim oRet As System.Windows.Forms.DialogResult

        '取值-------------------------------------------------------------
        oRet = Me.DialogResult
        ' The ByRef outputs change only on OK, which comes from Save or Close. After Close, they
        ' hold the input XML, any file picked with the browse button, and the format as adjusted
        ' by InitCboXlFormat or the combo.
        If oRet = System.Windows.Forms.DialogResult.OK Then
            saveLocal = m_bSaveLocal
            localFileName = m_sLocalFile
            makeWeb = m_bMakeWeb
            shXml = m_sShXml
            xlFielFormat = m_iXlFileFormat
        End If
        ' If the form closes without any of the three buttons, no flag is set and tmpChoice keeps
        ' the caller's value.
        If m_bClickCancel Then
            tmpChoice = Enum_ESCBase.CESEnum_SaveChoice.eChoiceCancel
        ElseIf m_bClickClose Then
            tmpChoice = Enum_ESCBase.CESEnum_SaveChoice.eChoiceClose
        ElseIf m_bClickSave Then
            tmpChoice = Enum_ESCBase.CESEnum_SaveChoice.eChoiceSave
        End If

        '返回值-----------------------------------------------------------------
        ShowAndReturn = oRet
    End Function

    Private Sub cboProtect_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboProtect.SelectedIndexChanged
        ' BeginInvoke runs SetProtectSheet on the UI thread after the selection-change event has
        ' finished, not inside it.
        Me.BeginInvoke(New PubDelegate.dl_0(AddressOf SetProtectSheet))
    End Sub
    Private Sub SetProtectSheet()
        ' SelectedIndex is compared directly with CESEnum_ProtectType, so each combo item's
        ' position must equal its protect-type value, as SetProp adds them with keys 0 to 2.
        If cboProtect.SelectedIndex = CESEnum_ProtectType.eProtect_Self Then
            Me.grdSheet.ReadOnly = False
            SetAllGrdSheetProtect(cboProtect.SelectedIndex)
        Else
            Me.grdSheet.ReadOnly = True
            If cboProtect.SelectedIndex = CESEnum_ProtectType.eProtect_Yes Then
                SetAllGrdSheetProtect(CESEnum_ProtectType.eProtect_Yes)
            ElseIf cboProtect.SelectedIndex = CESEnum_ProtectType.eProtect_No Then
                SetAllGrdSheetProtect(CESEnum_ProtectType.eProtect_No)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes the check state in column 2 of each grid row and locks the cell whenever the grid is
    ''' read-only.
    ''' </summary>
    Private Sub SetAllGrdSheetProtect(ByVal protectType As CESEnum_ProtectType)
        Dim i As Short
        Dim iRecCount As Short

        iRecCount = grdSheet.RowCount
        For i = 1 To iRecCount
            Select Case protectType
                Case CESEnum_ProtectType.eProtect_Yes
                    grdSheet.Text(i - 1, 2) = True
                Case CESEnum_ProtectType.eProtect_Self
                    ' In the per-sheet mode, the stored values are restored only when there are at
                    ' least as many sheets as grid rows; otherwise the cells keep their current
                    ' state.
                    If m_oShs.Count >= iRecCount Then
                        grdSheet.Text(i - 1, 2) = m_oShs.Item(i - 1).IfProtect
                    End If
                Case CESEnum_ProtectType.eProtect_No
                    grdSheet.Text(i - 1, 2) = False
            End Select
            grdSheet.CellReadonly(i - 1, 2) = grdSheet.ReadOnly

        Next
    End Sub

    ''' <summary>
    ''' Replaces or appends the extension for the selected format. For example, "C:\out\rpt.xls"
    ''' reversed has its dot at position 4 and its backslash at 8, so four characters are dropped
    ''' and the new extension is added to "C:\out\rpt".
    ''' </summary>
    Private Sub ChangeFileName()
        If Trim(txtFileName.Text) = "" Then Exit Sub
        txtFileName.Text = Trim(txtFileName.Text)

        Dim iRetFind As Integer, sFileFormat As String
        sFileFormat = GetExp(m_iXlFileFormat)

        ' The position in the reversed text equals the length of the old extension plus its dot,
        ' which is exactly the number of characters to cut.
        iRetFind = InStr(1, StrReverse(txtFileName.Text), "."c)
        ' A dot that lies in a folder name, before the last backslash, is not an extension.
        If InStr(1, StrReverse(txtFileName.Text), "\"c) > 0 AndAlso iRetFind > InStr(1, StrReverse(txtFileName.Text), "\"c) Then iRetFind = 0
        txtFileName.Text = Mid(txtFileName.Text, 1, Len(txtFileName.Text) - iRetFind) & "." & sFileFormat

    End Sub




    Private Sub chkSaveLocal_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSaveLocal.CheckedChanged
        cmdFile.Enabled = chkSaveLocal.Checked
    End Sub


    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        ClearChoice_()
        m_bClickCancel = True
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        ClearChoice_()
        m_bClickClose = True
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdFile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFile.Click
        ' The save dialog runs on its own STA thread, and Join blocks the form until it closes, so
        ' m_sFileName is final when it is read below.
        Dim tr As New System.Threading.Thread(AddressOf SelFile)
        tr.SetApartmentState(Threading.ApartmentState.STA)
        tr.Start()
        tr.Join() '确保文件窗体进程-----   
        If m_sFileName <> "" Then
            Me.txtFileName.Text = m_sFileName
            Me.m_sLocalFile = Me.txtFileName.Text
        End If
    End Sub
    Private Sub SelFile()
        Dim sFileFormat As String = GetExp(m_iXlFileFormat)
        Dim opf As New System.Windows.Forms.SaveFileDialog
        opf.InitialDirectory = SettingXmlHelper.GetDftPath(CESEnum_pathType.SaveTmp2Local)
        ' A single filter entry limits the dialog to the current format's extension.
        opf.Filter = "*." & sFileFormat & "|*." & sFileFormat
        opf.CheckFileExists = False
        If opf.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            m_sFileName = opf.FileName
        End If
    End Sub

    Private Sub cmdSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSave.Click
        If ValidInput() = False Then Exit Sub
        Dim i As Integer, oProtect As CESEnum_ProtectType

        '记录最后保存位置
        If Me.chkSaveLocal.Checked Then
            Dim lLoc As Integer
            ' For "D:\rep\a.xlsx" this gives 7, so "D:\rep\" (with the trailing backslash) becomes
            ' the default folder for the next SelFile. A value of 1 or less means no folder part.
            lLoc = InStrRev(txtFileName.Text, "\", -1, CompareMethod.Text)
            If lLoc > 1 Then
                Dim sPath As String = Strings.Left(txtFileName.Text, lLoc)
                SettingXmlHelper.SetDftPath(CESEnum_pathType.SaveTmp2Local, sPath)
            End If
        End If

        ClearChoice_()
        m_bClickSave = True
        m_bSaveLocal = chkSaveLocal.Checked
        m_sLocalFile = txtFileName.Text
        m_bMakeWeb = chkMakeWeb.Checked

        '修改是否保护表格
        Dim size As Integer = m_oShs.Count
        ' Protection is applied from the combo, not the grid, except in the per-sheet mode, where
        ' each grid row's column 2 is read back into the sheet at the same index.
        oProtect = cboProtect.SelectedIndex

        For i = 0 To size - 1 Step 1
            If oProtect = CESEnum_ProtectType.eProtect_No Then
                m_oShs.Item(i).IfProtect = False
            ElseIf oProtect = CESEnum_ProtectType.eProtect_Yes Then
                m_oShs.Item(i).IfProtect = True
            ElseIf oProtect = CESEnum_ProtectType.eProtect_Self Then
                m_oShs.Item(i).IfProtect = grdSheet.Text(i, 2)
            End If
        Next

        ' The updated protection flags reach the caller only through this XML, which ShowAndReturn
        ' copies to shXml.
        m_sShXml = m_oShs.ToXml(True)

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub frmDgn_TmpSave_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' With no template name, no setup runs, so the grid and both combos stay empty.
        If m_sRtName = "" Then Exit Sub

        txtName.Text = m_sRtName
        cmdClose.Enabled = Not m_bMustSave

        SetProp()

        ' A version of 0 is treated as 11, which falls below the threshold in
        ' EqualOrGreaterExcel2007, so only the Xls format is offered.
        If m_iXlVersion = 0 Then m_iXlVersion = 11

        '限定excel版本对应的属性
        InitCboXlFormat()

        '零售版本，自动隐藏生成文件供查询功能
        If g_newConnState.loginInfo.feature <= 0 Then
            chkMakeWeb.Visible = False
            chkMakeWeb.Checked = False
            lblMakeWeb.Visible = False
        End If

    End Sub

    Private Sub InitCboXlFormat()
        If EqualOrGreaterExcel2007() Then
            cboXlFileFormat.AddItem(CESEnum_fileFormat.Xlsx, _
                ResourceControl.LoadResString("48512", ""), True)
            cboXlFileFormat.AddItem(CESEnum_fileFormat.Xlsm, _
                                     ResourceControl.LoadResString("48528", ""), True)
            ' Xlsb is listed only for the desktop host. For other hosts, a requested Xlsb becomes
            ' Xlsx so that the value assigned to ItemData below is in the list.
            If AppInstance.Host = CESEnum_AutomationHost.eHostDesktopClient Then
                cboXlFileFormat.AddItem(CESEnum_fileFormat.Xlsb, _
                                     ResourceControl.LoadResString("48542", ""), True)
            Else
                If m_iXlFileFormat = CESEnum_fileFormat.Xlsb Then
                    m_iXlFileFormat = CESEnum_fileFormat.Xlsx
                End If

            End If
            cboXlFileFormat.AddItem(CESEnum_fileFormat.Xls, _
                                    ResourceControl.LoadResString("48554", ""), True)
            cboXlFileFormat.ItemData = m_iXlFileFormat
        Else
            lblXlFileFormat.Visible = False
            cboXlFileFormat.Visible = False
            ' Below the threshold the format combo is hidden and the format is forced to Xls
            ' whatever the caller passed.
            If m_iXlFileFormat <> CESEnum_fileFormat.Xls Then
                m_iXlFileFormat = CESEnum_fileFormat.Xls
            End If
        End If

    End Sub

    Private Sub ClearChoice_()
        m_bClickSave = False
        m_bClickClose = False
        m_bClickCancel = False
    End Sub

    '功能：   验证用户输入
    Private Function ValidInput() As Boolean
        ValidInput = False

        If chkSaveLocal.Checked And txtFileName.Text = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString("49026"))
            Exit Function
        End If
        ValidInput = True
    End Function

    '功能：   设置对话框信息
    Private Sub SetProp()
        ' The Throw below and any runtime error jump to errProc, which shows the error and resumes
        ' at L1, so the dialog still opens with whatever was filled in before the failure.
        On Error GoTo errProc

        Dim oPropTmp As cTmp = New cTmp
        Dim oRepo As New cTmpRepo

        oRepo.Connect(g_newConnState, "", "")
        ' The template's stored properties supply the protection mode, the web option and the
        ' per-sheet flags.
        oPropTmp = oRepo.GetOneByName(m_sRtName, True)
        If oPropTmp Is Nothing Then
            Throw New ApplicationException(oRepo.ErrDescription)
        End If

        Dim tmpProtType As CESEnum_ProtectType = oPropTmp.Prop.ProtectType
        chkMakeWeb.Checked = oPropTmp.Prop.MakeWeb

        If m_sShXml <> "" Then m_oShs.FromXml(m_sShXml)

        'sheet信息-----------------------------------------------------------
        With grdSheet
            .ClearCols()
            .AddCol(ResourceControl.LoadResString(49042), 200, MyGrid.CESEnum_GridColEditStyle.CESEGridEsReadOnly, _
                            MyGrid.CESEnum_GridColDataType.CESEGridDataStr, , -1, _
                           Windows.Forms.DataGridViewColumnSortMode.Automatic, False)
            .AddCol(ResourceControl.LoadResString(49064), 80, MyGrid.CESEnum_GridColEditStyle.CESEGridEsCheckBox, _
                            MyGrid.CESEnum_GridColDataType.CESEGridDataStr, , -1, _
                           Windows.Forms.DataGridViewColumnSortMode.Automatic, False)
            .RowCount = 0
        End With
        '插入sheet信息
        Dim i As Integer, iCount As Integer
        Dim sh As cTmpSheet

        '(子)表格-----------------------------------------------------------
        iCount = m_oShs.Count
        grdSheet.RowCount = iCount

        For i = 0 To iCount - 1
            sh = m_oShs.Item(i)
            grdSheet.SetRow(i, sh.Name)
            ' In the per-sheet mode, each sheet takes the flag of the template sheet with the same
            ' name, compared case-insensitively; sheets without a match keep the flag from the
            ' XML. In any other mode, all sheets start protected.
            If tmpProtType = CESEnum_ProtectType.eProtect_Self Then
                For index As Integer = 0 To oPropTmp.Sheets.Count - 1
                    If sh.Name = oPropTmp.Sheets.Item(index).Name Then
                        sh.IfProtect = oPropTmp.Sheets.Item(index).IfProtect
                        Exit For
                    End If
                Next
            Else
                sh.IfProtect = True
            End If
        Next

        If cboProtect.Items.Count > 0 Then
            cboProtect.Clear()
        End If
        For i = 0 To 2
            cboProtect.AddItem(i, ResourceControl.LoadResString(CStr(52928 + i)), True)
        Next
        ' Selecting the template's mode here goes through cboProtect's change handler, which
        ' applies the mode to the grid rows.
        cboProtect.ItemData = tmpProtType

L1:
        oPropTmp = Nothing
        Exit Sub

errProc:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume L1
    End Sub


    Private Sub frmDgn_TmpSave_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Clearing the wait cursor alone does not redraw it until the mouse moves, so WM_SETCURSOR
        ' with hit-test value 1 (client area) forces an immediate refresh.
        Windows.Forms.Application.UseWaitCursor = False
        Const WM_SETCURSOR As Integer = &H20
        NativeMethods.SendMessage(Me.Handle, WM_SETCURSOR, Me.Handle, New IntPtr(1))
    End Sub


    Private Function EqualOrGreaterExcel2007() As Boolean
        ' Version numbers of 12 or more unlock the newer file formats in InitCboXlFormat.
        Return m_iXlVersion >= 12
    End Function

    Private Sub cboXlFileFormat_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboXlFileFormat.SelectedIndexChanged
        m_iXlFileFormat = CType(cboXlFileFormat.ItemData, CESEnum_fileFormat)
        ' A format change immediately rewrites the extension of the file name already typed.
        ChangeFileName()
    End Sub


End Class
