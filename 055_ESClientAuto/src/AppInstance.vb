' Starts or reuses one shared spreadsheet host through COM automation, choosing Excel, ET or KET
' from a registry setting or from which products are installed. It then logs in through a named
' COM add-in and hands work items to it. All state is shared: GetApp creates the host object,
' shows it and, through GetxlFileFormat, caches its window handle and process id and refines the
' host kind from the running executable. Login must follow a successful GetApp, since it uses that
' object and the cached handle, and DealWi acts only after Login has stored the add-in object.
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Friend Class AppInstance
    Private Const cstRegKeyWow = "SOFTWARE\Wow6432Node\Cynoren\ES2016"
    Private Const cstRegKey = "SOFTWARE\Cynoren\ES2016"

    Private Enum CESEnum_fileFormat As Integer
        Xlsx = 0
        Xls = 1
        Xlsm = 2
        Xlsb = 3
    End Enum
    Private Shared m_oApp As Object
    Friend Shared ReadOnly Property ExcelApp As Object
        Get
            Return m_oApp
        End Get
    End Property

    Friend Shared ReadOnly Property IsEqualOrGreaterExcel2013 As Boolean
        Get
            ' Late-bound on the host object, so it throws if GetApp has not set it; the version
            ' string must convert with CInt, e.g. "16.0" gives 16 and True.
            Return (CInt(m_oApp.version) >= 15)
        End Get
    End Property

    Friend Shared Function GetApp() As Boolean
        ' Creation runs only while no host object exists; later calls reuse it but still show it
        ' and refresh the cached handle, process id and file format below.
        If m_oApp Is Nothing Then
            GetClientHost()
            Try
                If m_iHost = 3 Then
                    m_oApp = CreateObject("KET.Application")
                ElseIf m_iHost = 2 Then
                    ' For host 2, KET is tried first and any error is swallowed; ET is created
                    ' only if that yields nothing, and m_iHost is rewritten to record which ProgID
                    ' answered.
                    Try
                        m_oApp = CreateObject("KET.Application")
                    Catch ex As Exception
                    End Try
                    If m_oApp Is Nothing Then
                        m_oApp = CreateObject("ET.Application")
                        m_iHost = 2
                    Else
                        m_iHost = 3
                    End If
                Else
                    m_oApp = CreateObject("Excel.Application")
                End If
            Catch ex As Exception
                ' Any creation failure ends here: the user sees a localized message naming the
                ' product, and GetApp returns False with the host object still Nothing.
                Dim strType As String = ""
                If m_iHost = 2 Then
                    strType = ResourceExternal.LoadResString("R62700", "WPS表格")
                Else
                    strType = "Excel"
                End If
                Dim strMsg = String.Format(ResourceExternal.LoadResString("R62701", "{0}启动失败，请检查系统环境！"), strType)
                MsgBox(strMsg)
                Return False
            End Try
        End If
        If m_oApp Is Nothing = False Then
            ' The host is shown before GetxlFileFormat reads its hwnd, and GetxlFileFormat then
            ' sets the visibility flag again.
            ShowApp(True)
            GetxlFileFormat()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Fills in the id of the process that owns a window; GetxlFileFormat uses it to find which
    ''' executable really hosts the automation object.
    ''' </summary>
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As Integer, ByRef lpdwProcessId As Integer) As Integer

    <DllImport("user32.dll", EntryPoint:="SetForegroundWindow")>
    Public Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    '1 Excel, 2 ET, 3 WPS
    Private Shared m_iHost As Integer
    Private Shared Sub GetClientHost()
        ' A nonzero m_iHost means the kind is already decided, so this sub never overwrites it.
        If m_iHost Then Exit Sub
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim strValue As String = ""
        ' The native key is read first and the Wow6432Node copy only if that is absent; a
        ' clientHost value that is missing, empty or non-numeric falls through to probing.
        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(cstRegKey)
        If regKey Is Nothing = True Then
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(cstRegKeyWow)
        End If
        If regKey Is Nothing = False Then
            strValue = CStr(regKey.GetValue("clientHost"))
            regKey.Close()
        End If
        If String.IsNullOrEmpty(strValue) Or IsNumeric(strValue) = False Then
            ' Excel wins when both are installed, and 1 is also the default when neither is found.
            If CheckExcelExist() Then
                m_iHost = 1
            ElseIf CheckEtExist() Then
                m_iHost = 2
            Else
                m_iHost = 1
            End If
        Else
            ' Any numeric value is taken as is, e.g. "3" selects the KET path in GetApp without
            ' probing.
            m_iHost = CInt(strValue)
        End If
    End Sub
    Private Shared Function CheckExcelExist() As Boolean
        ' Fourteen HKLM subkeys, native and Wow6432Node, are tried in array order, and the first
        ' that opens ends the search; only existence matters, not contents.
        Dim strSubKey(13) As String
        strSubKey(0) = "Software\Microsoft\Office\11.0\Excel"
        strSubKey(1) = "Software\Microsoft\Office\12.0\Excel"
        strSubKey(2) = "Software\Microsoft\Office\14.0\Excel"
        strSubKey(3) = "Software\Microsoft\Office\Excel"

        strSubKey(4) = "Software\Wow6432Node\Microsoft\Office\11.0\Excel"
        strSubKey(5) = "Software\Wow6432Node\Microsoft\Office\12.0\Excel"
        strSubKey(6) = "Software\Wow6432Node\Microsoft\Office\14.0\Excel"
        strSubKey(7) = "Software\Wow6432Node\Microsoft\Office\Excel"

        strSubKey(8) = "Software\Microsoft\Office\15.0\Excel"
        strSubKey(9) = "Software\Wow6432Node\Microsoft\Office\15.0\Excel"

        strSubKey(10) = "Software\Microsoft\Office\16.0\Excel"
        strSubKey(11) = "Software\Wow6432Node\Microsoft\Office\16.0\Excel"

        strSubKey(12) = "Software\Microsoft\Office\17.0\Excel"
        strSubKey(13) = "Software\Wow6432Node\Microsoft\Office\17.0\Excel"


        Dim bFind = False
        Dim regKey As Microsoft.Win32.RegistryKey

        Dim regLM As Microsoft.Win32.RegistryKey
        regLM = Microsoft.Win32.Registry.LocalMachine
        For i = 0 To UBound(strSubKey)
            regKey = regLM.OpenSubKey(strSubKey(i))
            If regKey Is Nothing = False Then
                regKey.Close()
                bFind = True
                Exit For
            End If
        Next
        regLM.Close()
        Return bFind
    End Function
    Private Shared Function CheckEtExist() As Boolean
        Dim strSubKey(0) As String
        strSubKey(0) = "Software\Kingsoft\Office\6.0\et"
        Dim bFind = False
        Dim regKey As Microsoft.Win32.RegistryKey

        Dim regLM As Microsoft.Win32.RegistryKey
        regLM = Microsoft.Win32.Registry.LocalMachine
        For i = 0 To UBound(strSubKey)
            regKey = regLM.OpenSubKey(strSubKey(i))
            If regKey Is Nothing = False Then
                regKey.Close()
                bFind = True
                Exit For
            End If
        Next
        regLM.Close()
        Return bFind
    End Function
    Friend Shared Function ShowApp(Optional appVisible As Boolean = True) As Boolean
        Try
            ' Visible and UserControl are set together and the flag mirrors them; any late-bound
            ' failure, including a Nothing host object, lands in a handler and returns False.
            m_oApp.Visible = appVisible
            m_oApp.UserControl = appVisible
            m_bExcelVisible = appVisible
            ' Only when showing: a window whose state is -4140 is switched to -4143, while hiding
            ' leaves the state untouched.
            If appVisible = True AndAlso m_oApp.WindowState = -4140 Then
                m_oApp.WindowState = -4143
            End If
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            System.Windows.Forms.MessageBox.Show(ResourceExternal.LoadResString("R62702", "Excel异常，请先切换到Excel界面完成操作！"))
            Return False
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            Return False
        End Try
    End Function
    Private Shared Sub GetxlFileFormat()
        ' State is reset first, so a missing host object leaves Xls, a zero handle and process id,
        ' and not visible.
        m_iXlFileFormat = CESEnum_fileFormat.Xls
        m_iAppHwnd = 0
        m_iProcessId = 0
        m_bExcelVisible = False
        If m_oApp Is Nothing Then Exit Sub
        m_iAppHwnd = m_oApp.hwnd
        m_bExcelVisible = True

        Try
            GetWindowThreadProcessId(m_iAppHwnd, m_iProcessId)
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
            ' No user32 here (Mono): the host that CreateObject made runs in this process.
            m_iProcessId = System.Diagnostics.Process.GetCurrentProcess().Id
        End Try

        ' Ensures m_iHost has a registry or probed value before the executable check below may
        ' override it.
        GetClientHost()
        Dim process As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessById(m_iProcessId)

        If process Is Nothing = False Then
            ' An Excel process keeps the kind already chosen; otherwise the executable path
            ' decides, with wps.exe checked before et.exe.
            If process.ProcessName.ToLower() <> "excel" Then
                Dim strPath As String = ProcessExecutablePath(process).ToLower()
                If strPath.Contains("wps.exe") Then
                    m_iHost = 3
                ElseIf strPath.Contains("et.exe") Then
                    Dim iESVersion As Integer
                    Dim iNewModelESVersion As Long = 11108415
                    Dim mtch As Match
                    Dim eXstring As String

                    If strPath.Contains("~") = False Then
                        ' The digits of the version folder are joined into one number, e.g. a path
                        ' containing 10.1.0.6758 gives "10106758", which is below 11108415, so the
                        ' host becomes 2.
                        Dim rgParent As New Regex("[0-9]{2}.[0-9]{1}.[0-9]{1}.[0-9]{1,4}")
                        mtch = rgParent.Match(strPath)
                        eXstring = mtch.Value.Replace(".", "")
                    Else
                        ' Paths with a tilde use this pattern and a lower threshold, e.g.
                        ' 0110~1.84 gives "0110184".
                        Dim rgParent As New Regex("[0-9]{4}~[0-9]{1}.[0-9]{1,3}")
                        mtch = rgParent.Match(strPath)
                        eXstring = mtch.Value.Replace(".", "").Replace("~", "")
                        iNewModelESVersion = 11101841
                    End If
                    ' Short results are right-padded to eight digits, e.g. "0110184" becomes
                    ' 01101840, which is below 11101841; no match gives "00000000", hence host 2.
                    eXstring = eXstring.PadRight(8, "0"c)
                    iESVersion = Convert.ToInt32(eXstring)
                    If iESVersion >= iNewModelESVersion Then
                        m_iHost = 3
                    Else
                        m_iHost = 2
                    End If
                End If
            End If
        End If
        ' Versions above 11 switch to Xlsx and otherwise Xls stays; this runs for every host kind.
        If CInt(m_oApp.version) > 11 Then m_iXlFileFormat = CESEnum_fileFormat.Xlsx
    End Sub

    Private Shared Function ProcessExecutablePath(ByVal process As System.Diagnostics.Process) As String
        Try
            ' MainModule can throw, e.g. on access denial; the fallback scans all processes
            ' through WMI Win32_Process and matches ids as strings.
            Return process.MainModule.FileName
        Catch
            Dim query As String = "SELECT ExecutablePath, ProcessID FROM Win32_Process"
            Using search As New Management.ManagementObjectSearcher(query)
            Using results As Management.ManagementObjectCollection = search.Get()

            Dim mo As Management.ManagementObject
            For Each mo In results
                Dim processId = mo("ProcessID")
                Dim strPath = mo("ExecutablePath")
                If strPath <> Nothing Then
                    If processId.ToString = process.Id.ToString Then
                        Return strPath.ToString
                    End If
                End If
            Next

            ' With no match or no path, an empty string is returned, which the caller treats as
            ' neither wps.exe nor et.exe.
            Return ""
            End Using
            End Using
        End Try
    End Function

    Friend Shared Function GetAddInObject(addInName As String) As Object
        If m_oApp Is Nothing Then Return Nothing
        Dim oAddIn As Object = Nothing
        Dim iTry = 0
        ' The add-in may not be ready right after start, so lookup errors are swallowed and
        ' retried up to 60 times, 100 ms apart (about six seconds), before Nothing is returned.
        Do While oAddIn Is Nothing AndAlso iTry < 60
            iTry += 1
            Try
                oAddIn = m_oApp.COMAddIns.Item(addInName).object
            Catch ex As Exception
            End Try
            If oAddIn Is Nothing Then
                System.Threading.Thread.Sleep(100)
            End If
        Loop
        Return oAddIn
    End Function

    Private Shared m_bExcelVisible As Boolean = False
    Private Shared m_iXlFileFormat As CESEnum_fileFormat = CESEnum_fileFormat.Xls
    ''' <summary>
    ''' Cached by GetxlFileFormat and refreshed by ExcelAppHwnd; Login passes it to
    ''' SetForegroundWindow.
    ''' </summary>
    Private Shared m_iAppHwnd As Integer = 0
    Private Shared m_iProcessId As Integer = 0
    Private Shared m_iNewHwndInExcel2013 As Integer = 0

    Private Shared m_oAddIn As Object
    Friend Shared Function Login(server As String, port As String, appDb As String, uid As String, pwd As String) As Boolean
        ' The add-in object is kept in m_oAddIn for later DealWi calls.
        m_oAddIn = GetAddInObject("JalbeLia.Connect")
        If m_oAddIn Is Nothing Then Return False
        ' A false result quits the host and clears the host object, so the next GetApp creates a
        ' fresh instance.
        Dim ouserLogin = m_oAddIn.Login(server, port, appDb, uid, pwd)

        If Not ouserLogin Then
            m_oApp.Quit()
            m_oApp = Nothing
            Return False
        End If

        Dim iTry = 0
        Dim bOk As Boolean
        ' The login is confirmed by polling checkUserLogin up to 200 times, 100 ms apart (about 20
        ' seconds); after that the host is quit and both objects are cleared.
        Do While iTry < 200 And bOk = False
            iTry += 1
            bOk = m_oAddIn.checkUserLogin(server, port, appDb, uid)
            If bOk = False Then System.Threading.Thread.Sleep(100)
        Loop

        If bOk = False Then
            m_oApp.Quit()
            m_oApp = Nothing
            m_oAddIn = Nothing
            Return False
        End If
        Try
            SetForegroundWindow(New IntPtr(m_iAppHwnd))
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
            ' No user32 here (Mono): the host's window was shown by ShowApp.
        End Try
        Return True
    End Function
    Friend Shared Sub DealWi(rcId As String, wiId As String)
        ' Does nothing unless Login has stored the add-in object.
        If m_oAddIn Is Nothing Then Exit Sub
        m_oAddIn.DealWi(rcId, wiId)
    End Sub
    Friend Shared ReadOnly Property ExcelAppHwnd As Integer
        Get
            ' With no host this returns 0. For version 15 or above, a nonzero stored handle wins
            ' over the live hwnd. Any late-bound error keeps the last cached value, e.g. a failing
            ' version query returns whatever GetxlFileFormat stored.
            If m_oApp Is Nothing Then Return 0
            Try
                If IsNumeric(m_oApp.version) AndAlso CInt(m_oApp.version) >= 15 Then
                    If m_iNewHwndInExcel2013 Then
                        m_iAppHwnd = m_iNewHwndInExcel2013
                    Else
                        m_iAppHwnd = m_oApp.hwnd
                    End If
                Else
                    m_iAppHwnd = m_oApp.hwnd
                End If
            Catch ex As Exception
            End Try
            Return m_iAppHwnd
        End Get
    End Property

End Class
