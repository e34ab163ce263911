' A dialog for adding a new template record. The caller passes a file format and an optional class
' id through ShowAndReturn, and Load uses them to set the default format and show the class name.
' Under the second layout option the user picks an Excel file on a separate STA thread. OK
' validates the inputs, stores m_oTmp with the chosen file through the repository, saves the new
' id as recently used, and keeps the id, name and path for the caller. Option Compare Text makes
' string comparisons in this file ignore case.
Option Compare Text
Imports VB = Microsoft.VisualBasic

Public Class frmDgn_TmpNew : Inherits BaseDialogForm

    '增加标准文件
#Region "窗体变量"
    Private m_sRtId As String
    Private m_sRtName As String
    Private m_sTmpFile As String
    ''' <summary>
    ''' The format the caller passed in. Xls limits the picker to .xls files and makes Xls the
    ''' default format; any other value allows .xlsx, .xlsm and .xlsb files, with Xlsx as the
    ''' default.
    ''' </summary>
    Private m_iXlFileFormat As CommonLib.CESEnum_fileFormat
    Private m_oTmp As New cTmp
    Private m_oRepo As New cTmpRepo
    Private m_sFileName As String = ""
#End Region

#Region "窗体事件"
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread started by cmdFile_Click. It sets m_sFileName only when the user
    ''' confirms, so cancelling keeps the earlier value. For non-Xls formats the filter pattern
    ''' becomes "*.xlsx;*.xlsm;*.xlsb", the semicolon form the dialog needs to match several
    ''' patterns.
    ''' </summary>
    Private Sub SelFile()
        Dim sFileExt As String
        Dim fileOpenDialog As OpenFileDialog

        If m_iXlFileFormat = CESEnum_fileFormat.Xls Then
            sFileExt = "*.xls"
        Else
            sFileExt = Replace("*.xlsx,*.xlsm,*.xlsb", ",", ";")
        End If

        fileOpenDialog = New OpenFileDialog
        fileOpenDialog.Filter = "Excel文件(" & sFileExt & ")|" & sFileExt
        fileOpenDialog.CheckFileExists = True

        If fileOpenDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            m_sFileName = fileOpenDialog.FileName
        End If

    End Sub

    Private Sub cmdFile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFile.Click

        Dim newThread As System.Threading.Thread
        Dim sFileExt As String
        Dim sFileTitle As String
        Dim iPos As Integer
        Dim fileFormat As CommonLib.CESEnum_fileFormat


        ' OpenFileDialog must run on a single-threaded apartment, so a new STA thread hosts it.
        ' Join blocks this handler until SelFile returns, so m_sFileName is read only after the
        ' user has picked or cancelled.
        newThread = New System.Threading.Thread(AddressOf SelFile)
        newThread.SetApartmentState(Threading.ApartmentState.STA)
        newThread.Start()
        newThread.Join()

        ' m_sFileName is cleared with the file name box, so cancelling a later pick keeps only a file still shown.
        If m_sFileName = "" Then Exit Sub
        txtFileName.Text = m_sFileName

        sFileTitle = ""
        ' Takes the text after the last dot by reversing the path. For example, "C:\a\b.XLSM"
        ' reversed has its first dot at position 5, so the first 4 characters "MSLX" are reversed
        ' back to "XLSM" and lowercased. A name with no dot gives an empty extension.
        iPos = InStr(StrReverse(m_sFileName), ".")
        If iPos > 0 Then
            sFileTitle = StrReverse(Mid(StrReverse(m_sFileName), 1, iPos - 1))
        End If
        sFileExt = LCase(sFileTitle)

        If sFileExt = "xlsx" Then
            fileFormat = CommonLib.CESEnum_fileFormat.Xlsx
        ElseIf sFileExt = "xlsm" Then
            fileFormat = CommonLib.CESEnum_fileFormat.Xlsm
        ElseIf sFileExt = "xlsb" Then
            fileFormat = CommonLib.CESEnum_fileFormat.Xlsb
        Else
            ' Any other extension, including "xls" or an empty one, is stored as Xls.
            fileFormat = CommonLib.CESEnum_fileFormat.Xls
        End If
        m_oTmp.FileFormat = fileFormat

    End Sub

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        Dim iRet As Integer
        Dim iPos As Integer

        On Error GoTo ErrorHandler

        txtNo.Text = ClearSpecChar(txtNo.Text)
        txtName.Text = ClearSpecChar(txtName.Text)

        iRet = TmpInputValidation(txtNo.Text, txtName.Text, optLayout1.Checked, txtFileName.Text)

        ' Focus moves to the control matching the validation code: 3 goes to the file button, 4 to
        ' the number box and 5 to the name box. Any other positive code only stops the save.
        If iRet > 0 Then
            Select Case iRet
                Case 3
                    cmdFile.Focus()
                Case 4
                    txtNo.Focus()
                Case 5
                    txtName.Focus()
            End Select
            Exit Sub
        End If

        m_oRepo.Connect(g_newConnState, "", "")

        With m_oTmp

            .RtNo = txtNo.Text
            .RtName = txtName.Text

            ' ClassName is the part after the last backslash. For example, "A\B\C" gives "C", and
            ' a full name without a backslash is used as it is.
            If .ClassFullName <> "" Then
                iPos = InStrRev(.ClassFullName, "\", , vbTextCompare)
                If iPos > 0 Then
                    .ClassName = Mid(.ClassFullName, iPos + 1)
                Else
                    .ClassName = .ClassFullName
                End If
            End If

            .CreUid = g_newConnState.loginInfo.userId
            .Prop.CalculationFormula = True
            .Prop.CalculationFormulaUpd = True

        End With

        ' A failed Add is turned into a raised error, so the ErrorHandler shows the repository's
        ' own error number and description.
        If m_oRepo.Add(m_oTmp, txtFileName.Text) = False Then
            Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
        End If

        '记忆窗体返回参数
        m_sRtId = m_oTmp.RtId
        m_sRtName = m_oTmp.RtName
        m_sTmpFile = txtFileName.Text

        '保存最近使用
        Dim oUserRepo As New ESUserRepo
        oUserRepo.Connect(g_newConnState, "", "")
        ' Stores the new template id as recently used for the logged-in user. A failure is
        ' reported the same way as a failed Add.
        If oUserRepo.SaveURecent(g_newConnState.loginInfo.userId, CStr(1), m_sRtId) = False Then
            Err.Raise(oUserRepo.ErrNumber, , oUserRepo.ErrDescription)
        End If


        Me.Close()
        ' ShowAndReturn reads Me.DialogResult after the base call returns, so the OK set here
        ' decides whether the values are copied back to the caller.
        DialogResult = System.Windows.Forms.DialogResult.OK
        Exit Sub
ErrorHandler:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub cmdSelectClass_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelectClass.Click
        Dim fullname As String
        Dim classId As Integer
        Dim className As String
        Dim bSelect As Boolean

        On Error GoTo ErrorHandler

        classId = m_oTmp.ClassId
        fullname = txtClass.Text
        className = m_oTmp.ClassName

        ' When the selector returns True, the current values of the three variables are written to
        ' the class box and to m_oTmp. When it returns False, nothing changes.
        bSelect = SelectTmpClass(classId, fullname, className, True, False, "")
        If bSelect Then
            txtClass.Text = fullname
            With m_oTmp
                .ClassId = classId
                .ClassName = className
                .ClassFullName = fullname
            End With
        End If
ExitHandler:
        Exit Sub
ErrorHandler:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitHandler
    End Sub

    Private Sub frmDgn_TmpNew_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim oTmpClass As ESTmpClassRepo
        Dim oClassCla As ESTmpClass


        ' The default format follows the caller's format: Xls stays Xls and every other value
        ' becomes Xlsx, until a picked file sets the exact format.
        If m_iXlFileFormat = CommonLib.CESEnum_fileFormat.Xls Then
            m_oTmp.FileFormat = CommonLib.CESEnum_fileFormat.Xls
        Else
            m_oTmp.FileFormat = CommonLib.CESEnum_fileFormat.Xlsx
        End If

        If m_oTmp.ClassId <> 0 Then
            oTmpClass = New ESTmpClassRepo
            oTmpClass.Connect(g_newConnState, "", "")
            oClassCla = oTmpClass.GetOne(m_oTmp.ClassId)
            ' If the class lookup fails, the error is shown and loading stops, which leaves the
            ' class box empty.
            If oTmpClass.ErrNumber <> 0 Then
                EchoError(oTmpClass.ErrNumber, oTmpClass.ErrDescription, Me.Text, True, 0)
                Exit Sub
            End If
            m_oTmp.ClassFullName = oClassCla.FullName
            m_oTmp.ClassName = oClassCla.ClassName
            Me.txtClass.Text = oClassCla.FullName
        End If
    End Sub


    Private Sub optLayout0_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optLayout0.CheckedChanged
        ' The file button is enabled only while the second layout option is selected, and
        ' optLayout1_CheckedChanged keeps the same rule.
        cmdFile.Enabled = Not optLayout0.Checked
        If optLayout0.Checked = True Then
            txtFileName.Text = ""
            m_sFileName = ""
            ' Returning to the default layout drops the chosen file and resets the format as in Load.
            m_oTmp.FileFormat = If(m_iXlFileFormat = CommonLib.CESEnum_fileFormat.Xls, CommonLib.CESEnum_fileFormat.Xls, CommonLib.CESEnum_fileFormat.Xlsx)
        End If
    End Sub

    Private Sub optLayout1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optLayout1.CheckedChanged

        cmdFile.Enabled = optLayout1.Checked

    End Sub
#End Region

#Region "父类虚函数和虚属性设置"

    ''' <summary>
    ''' The inputs are stored before the form is shown, because Load reads m_iXlFileFormat and
    ''' m_oTmp.ClassId. The ByRef arguments are changed only when the result is OK, so cancelling
    ''' leaves the caller's variables as they were.
    ''' </summary>
    Public Overloads Function ShowAndReturn(ByRef sRtId As String, ByRef sRtName As String, ByRef sTmpFile As String, _
                                              ByVal fileFormat As CommonLib.CESEnum_fileFormat, Optional ByVal classId As Integer = 0) As System.Windows.Forms.DialogResult
        Dim ret As DialogResult

        m_sRtId = sRtId
        m_sRtName = sRtName
        m_sTmpFile = sTmpFile
        m_iXlFileFormat = fileFormat
        m_oTmp.ClassId = classId

        MyBase.ShowAndReturn()
        ret = Me.DialogResult

        If ret = System.Windows.Forms.DialogResult.OK Then
            sRtId = m_sRtId
            sRtName = m_sRtName
            sTmpFile = m_sTmpFile
        End If

        Return ret
    End Function

#End Region


End Class
