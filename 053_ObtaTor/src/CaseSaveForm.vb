' Runs a modal save dialog for a case. ShowSaveDialog copies the caller's values into fields,
' shows the form, and afterwards copies the edited values back through ByRef parameters. On load
' the form fills the case header and local-file options. When a flow type is set and task XML is
' supplied, it also keeps a task tab whose grid lists each task so an executor can be picked per
' row. OK validates the input, then rewrites m_sXml and m_ischangeWflow from the grid as
' pipe-separated lists.
Option Compare Text
Imports System.Xml
Imports ObtaTor
Imports Ocx11

Partial Friend Class CaseSaveForm
    Inherits BaseDialogForm

    Private m_sFlowSourceFile As String
    Private m_sSheetFullName As String
    Private m_iFlowType As Integer
    Private m_sXml As String
    Private m_bSaveLocalRep As Boolean
    Private m_sFileName As String
    Private m_fileFormat As Integer
    Private m_isSaveAs As Boolean
    ''' <summary>
    ''' Starts as eChoiceCancel in ShowSaveDialog and is set by whichever of Cancel, Close or OK
    ''' ends the dialog.
    ''' </summary>
    Private m_saveChoice As CESEnum_SaveChoice
    ''' <summary>
    ''' Kept across Browse clicks and replaced only when the file dialog is confirmed, so cancelling
    ''' Browse puts the earlier chosen name back into the text box.
    ''' </summary>
    Private m_saveFileName As String = ""
    ''' <summary>
    ''' Holds pipe-separated "column2-column4-column3" items, one per task row; it is seeded from
    ''' the caller's _saveFileName argument and read by FillTask to restore earlier choices.
    ''' </summary>
    Private m_ischangeWflow As String = ""

    ''' <summary>
    ''' The form is hidden while the file dialog runs on its own STA thread, which the common dialog
    ''' requires; Join blocks this handler until the dialog closes, so m_saveFileName is settled
    ''' before it is read.
    ''' </summary>
    Private Sub cmdBrowse_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBrowse.Click
        Me.Hide()
        Dim t As New System.Threading.Thread(AddressOf threadFunc)
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        t.Join()
        If Not m_saveFileName = "" Then txtFileName.Text = m_saveFileName
        Me.Show()
    End Sub
    Private Sub threadFunc()
        ' Offers only the extension for the requested file format and opens in the stored default
        ' folder that cmdOk_Click updates.
        Dim oExt As String = DateValueHelper.GetExtOfSheetIdx(CType(Me.m_fileFormat, CESEnum_fileFormat))
        Dim dlgSave As New System.Windows.Forms.SaveFileDialog
        dlgSave.InitialDirectory = SettingXmlHelper.GetDftPath(CESEnum_pathType.SaveRep2Local)
        dlgSave.Filter = "*." & oExt & "|*." & oExt
        dlgSave.CheckFileExists = False
        If dlgSave.ShowDialog = DialogResult.OK Then
            m_saveFileName = dlgSave.FileName
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        ' Cancel and Close both report OK as the dialog result, so only m_saveChoice tells the
        ' caller which button was pressed.
        m_saveChoice = CESEnum_SaveChoice.eChoiceCancel
        Me.DialogResult = _
         System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        '不保存
        m_saveChoice = CESEnum_SaveChoice.eChoiceClose
        Me.DialogResult = _
         System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        If Not chkData() Then Exit Sub
        Dim iPos As Integer
        If chkSaveLocal.CheckState = CheckState.Checked Then
            ' Stores the folder part of the name, with its last backslash, as the new default; for
            ' C:\Rep\a.xls InStrRev gives 7 and the stored path is C:\Rep\. A name with no
            ' backslash, or only a leading one, leaves the default unchanged.
            iPos = InStrRev(txtFileName.Text, "\")
            If iPos > 1 Then
                Dim sLocalPath As String = Strings.Left(txtFileName.Text, iPos)
                SettingXmlHelper.SetDftPath(CESEnum_pathType.SaveRep2Local, sLocalPath)
            End If
        End If
        m_bSaveLocalRep = chkSaveLocal.CheckState = CheckState.Checked
        m_sFileName = txtFileName.Text
        ' Both outputs are cleared first, so the caller gets them back empty when the task tab was
        ' removed.
        m_sXml = ""
        m_ischangeWflow = ""
        If tabs.TabPages.Contains(P1) Then
            For i As Integer = 0 To grd.RowCount - 1
                ' Column 2 holds the task Id, and columns 3 and 4 hold the executor values set by
                ' grd_popup. The second list keeps column 3 as well, so FillTask can restore both.
                ' Values must not contain "-" or "|", because those are the separators.
                PubFunc.AppItemToList(grd.Text(i, 2) & "-" & grd.Text(i, 4), m_sXml, "|", False)
                PubFunc.AppItemToList(grd.Text(i, 2) & "-" & grd.Text(i, 4) & "-" & grd.Text(i, 3), m_ischangeWflow, "|", False)
            Next
        End If
        m_saveChoice = CESEnum_SaveChoice.eChoiceSave
        Me.DialogResult = _
         System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub CaseSaveForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo Err
        ' Without a sheet name, nothing is filled and the task tab is left as designed.
        If String.IsNullOrEmpty(m_sSheetFullName) Then Exit Sub
        If m_isSaveAs Then
            Me.Text = Localizer.Translate("R26814")
        End If
        ShowCaseInfo()
        ShowLocalFileParam()
        ' The task tab is dropped for flow type 0 or when no task XML was passed. chkData and
        ' cmdOk_Click check whether it is present to decide if grid rows matter.
        If m_iFlowType = 0 Or m_sXml = "" Then
            tabs.TabPages.Remove(P1)
        End If
        If tabs.TabPages.Contains(P1) Then
            FillTask()
            tabs.SelectedIndex = 1
        End If
        Exit Sub
Err:
        ' After the error is reported, OK is disabled, so the form can only be left through Cancel
        ' or Close.
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        cmdOk.Enabled = False

    End Sub

    '初始化任务信息
    Private Sub FillTask()
        Dim oTask As XmlElement
        Dim oXmlDoc As XmlDocument
        Dim oRoot As XmlElement
        Dim oCollTask As XmlNodeList
        Dim oTmp(), oExe(), sExe, sExeDept, sChoose As String
        Dim i, iRow As Integer

        ' Rebuilds the grid from scratch on each call: it adds four columns, clears the rows, then
        ' adds one row per Task element under the root, passing its Name and Id attributes to
        ' SetRow.
        With grd
            .ClearCols()
            .AddCol(Localizer.Translate("R26808", "任务名称"), 80, MyGrid.CESEnum_GridColEditStyle.eEditStyleLabel)
            .AddCol("")
            .AddCol(Localizer.Translate("R26809", "指定执行人"), IIf(Localizer.ViewPortHasBeenChanged AndAlso Localizer.ViewPortScale > 1, 150 / Localizer.ViewPortScale, 150), MyGrid.CESEnum_GridColEditStyle.eEditStyleInbox)
            .AddCol("")

            .RowCount = 0
        End With

        oXmlDoc = New XmlDocument
        If Not m_sXml = "" Then
            oXmlDoc.LoadXml(m_sXml)
            oRoot = oXmlDoc.DocumentElement
            oCollTask = oRoot.SelectNodes("Task")

            For Each oTask In oCollTask
                With grd
                    .RowCount += 1
                    .SetRow(.RowCount - 1, oTask.GetAttribute("Name"), oTask.GetAttribute("Id"))
                End With
            Next
        End If

        ' Each "|" item is split on "-" into an Id, a column-4 value and a column-3 value. These
        ' are applied to the row whose column 2 matches the Id, and items for Ids not in the grid
        ' are skipped. Every item needs at least three parts.
        If Not m_ischangeWflow = "" Then
            oTmp = Split(m_ischangeWflow, "|")
            For i = 0 To UBound(oTmp)
                oExe = Split(oTmp(i), "-")
                sExe = oExe(0)
                sExeDept = oExe(1)
                sChoose = oExe(2)
                iRow = grd.FindRow(2, sExe)
                If iRow >= 0 Then
                    grd.Text(iRow, 3) = sChoose
                    grd.Text(iRow, 4) = sExeDept
                End If
            Next
        End If

L0:
        oTask = Nothing
        oRoot = Nothing
        oCollTask = Nothing
        oXmlDoc = Nothing
        Exit Sub
Err:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume L0
    End Sub


    ''' <summary>
    ''' Shows a message and returns False, the function's default, at the first failed check. The
    ''' checks are a blank file name while local save is ticked, or any task row with an empty
    ''' column 4; in that case the task tab and that row are brought forward.
    ''' </summary>
    Private Function chkData() As Boolean
        If chkSaveLocal.CheckState = CheckState.Checked And Trim(txtFileName.Text) = "" Then
            ErrorControl.EchoMsg(Localizer.Translate("R26810"), True, Localizer.Translate("R14"))
            Exit Function
        End If
        If (tabs.TabPages.Contains(P1)) Then
            For i As Integer = 0 To grd.RowCount - 1
                If grd.Text(i, 4) = "" Then
                    ErrorControl.EchoMsg(Localizer.Translate("R26811"), True, Localizer.Translate("R14"))
                    tabs.SelectedIndex = 1
                    grd.Focus()
                    grd.SelectedRow(i)
                    Exit Function
                End If
            Next
        End If

        chkData = True
    End Function
    Private Sub grd_popClear(ByVal Row As Integer, ByVal Col As Integer) Handles grd.popClear
        ' Clears the clicked column and the one beside it together, so chkData rejects the row
        ' again.
        grd.Text(Row, Col) = ""
        grd.Text(Row, Col + 1) = ""
    End Sub
    Private Sub grd_popup(ByVal eventSender As System.Object, ByVal eventArgs As Ocx11.BtnPopupEventArgs) Handles grd.popup
        Dim sStr, sDept As String
        Dim af() As String
        Dim bExceptCom, bAllUser, bAssignedInOther As Boolean
        Dim oTask As XmlElement
        Dim oRoot As XmlElement
        Dim oXmlDoc As XmlDocument
        Dim sRoles, sId As String

        ' The row's current value from the next column is passed ByRef to the picker. On success
        ' the result is split on "|", with the second part going into the clicked column and the
        ' first into the next one.
        sStr = grd.Text(eventArgs.RowIndex, eventArgs.ColumnIndex + 1)
        af = Nothing
        oXmlDoc = New XmlDocument
        oXmlDoc.LoadXml(m_sXml)
        oRoot = oXmlDoc.DocumentElement
        ' The Id goes into the XPath without quotes, so it is compared as a number. The matching
        ' Task supplies the picker's restrictions, and its three boolean attributes must be
        ' present and convertible by CBool.
        oTask = oRoot.SelectSingleNode("Task[@Id=" & grd.Text(eventArgs.RowIndex, 2) & "]")
        bExceptCom = CBool(oTask.GetAttribute("ExceptCom"))
        bAllUser = CBool(oTask.GetAttribute("AllUser"))
        bAssignedInOther = CBool(oTask.GetAttribute("AssignedInOther"))
        sId = oTask.GetAttribute("AssignedUsers")
        sRoles = oTask.GetAttribute("Roles")
        sDept = oTask.GetAttribute("Depts")
        If TaskUserPicker.SelectUser(sStr, bExceptCom, bAllUser, bAssignedInOther, sId, sRoles, sDept, m_sFlowSourceFile) Then
            af = Split(sStr, "|")
            grd.Text(eventArgs.RowIndex, eventArgs.ColumnIndex) = af(1)
            grd.Text(eventArgs.RowIndex, eventArgs.ColumnIndex + 1) = af(0)
        End If
        oXmlDoc = Nothing
        oRoot = Nothing
        oTask = Nothing
    End Sub

    Private Sub ShowCaseInfo()
        txtRt.Text = m_sSheetFullName
        txtUserName.Text = AppState.Current.loginInfo.userName
        txtStartTime.Text = Format(Today, "yyyy-MM-dd")
    End Sub

    Private Sub ShowLocalFileParam()
        ' Frame2 appears only when the caller allowed local saving. A preset file name ticks the
        ' box, and through chkSaveLocal_CheckedChanged this also enables Browse.
        Frame2.Visible = m_bSaveLocalRep
        If Not m_sFileName = "" Then
            chkSaveLocal.Checked = True
            txtFileName.Text = m_sFileName
        End If
    End Sub

    Public Function ShowSaveDialog(ByVal sFlowSourceFile As String, ByVal sSheetFullName As String, _
                           ByVal iFlowType As Integer, ByRef sXml As String, _
                           ByRef bSaveLocalRep As Boolean, ByRef sFileName As String, _
                           ByVal fileFormat As Integer, ByVal isSaveAsdialog As Boolean, ByRef saveChoice As CESEnum_SaveChoice, _
                           ByVal _isSaveAs As Boolean, ByRef _saveFileName As String) As DialogResult

        ' Execution continues past any failing statement, so the copy-back below still runs.
        On Error Resume Next

        m_sFlowSourceFile = sFlowSourceFile
        m_sSheetFullName = sSheetFullName
        m_iFlowType = iFlowType
        m_sXml = sXml
        m_bSaveLocalRep = bSaveLocalRep
        m_sFileName = sFileName
        m_saveChoice = CESEnum_SaveChoice.eChoiceCancel
        m_fileFormat = fileFormat
        m_isSaveAs = _isSaveAs
        ' m_ischangeWflow is seeded from _saveFileName and returned through it, so this argument
        ' carries the task items rather than a file name.
        m_ischangeWflow = _saveFileName
        ' For a save-as dialog with no task XML, Close is hidden and Cancel moves into its
        ' position.
        If isSaveAsdialog = True Then
            If Len(sXml) = 0 Then
                Me.cmdClose.Visible = False
                Me.cmdCancel.Top = Me.cmdClose.Top
            End If
        End If
        ShowAndReturn()

        ShowSaveDialog = Me.DialogResult
        ' Values are copied back whenever the result is OK, which every button sets; after Cancel
        ' or Close they are still the values passed in. saveChoice is returned in every case.
        If ShowSaveDialog = System.Windows.Forms.DialogResult.OK Then
            sXml = m_sXml
            bSaveLocalRep = m_bSaveLocalRep
            sFileName = m_sFileName
            _saveFileName = m_ischangeWflow
        End If
        saveChoice = m_saveChoice
    End Function

    Private Sub chkSaveLocal_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSaveLocal.CheckedChanged
        Me.cmdBrowse.Enabled = Me.chkSaveLocal.Checked
    End Sub

    Private Sub CaseSaveForm_Shown(ByVal byEventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Shown
        ' Clears the application-wide wait cursor once the dialog is on screen, then sends a
        ' native message to the form's own window handle.
        Application.UseWaitCursor = False
        NativeMethods.SendMessage(Me.Handle, &H20, Me.Handle, New IntPtr(1))
    End Sub
End Class
