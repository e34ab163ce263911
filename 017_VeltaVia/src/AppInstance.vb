' Holds shared settings and helpers for the host Excel application: two plain stored integers,
' plus version and window-handle queries that defer to gModule.g_oOperator. Active uses the
' version and handle queries to decide whether to bring an Excel window to the foreground.
Option Compare Text

Public Class AppInstance

    Private Shared _Host As Integer
    Public Shared Property Host() As Integer
        Get
            Return _Host
        End Get
        Set(value As Integer)
            _Host = value
        End Set
    End Property

    Private Shared _XlFileFormat As Integer
    Public Shared Property XlFileFormat() As Integer
        Get
            Return _XlFileFormat
        End Get
        Set(value As Integer)
            _XlFileFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Get the version of Excel.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property XlVersion() As Integer
        Get
            Return gModule.g_oOperator.OATOGetVersion()
        End Get
    End Property

    Friend Shared ReadOnly Property IsEqualOrGreaterExcel2013() As Boolean
        Get
            ' Version 15 or higher counts as Excel 2013 or later; for example 16 returns True and
            ' 14 returns False.
            Return gModule.g_oOperator.OATOGetVersion() >= 15
        End Get
    End Property

    ''' <summary>
    ''' with Hwnd
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property ExcelAppHwnd() As Integer
        Get
            Return gModule.g_oOperator.OATOGetHwnd()
        End Get
    End Property

    Public Shared ReadOnly Property ExcelAppHwndAtOpening() As Integer
        Get
            Return gModule.g_oOperator.OATOGetHwndAtOpening()
        End Get
    End Property

    Friend Shared Sub Active(Optional hwnd As Integer = 0, Optional esBookCount As Integer = 0)
        ' Any exception raised inside is caught and discarded, so callers never see a failure from
        ' Active.
        Try
            ' On version 15 or later, with no explicit handle and at least one book, nothing is
            ' activated.
            If IsNumeric(gModule.g_oOperator.OATOGetVersion()) AndAlso gModule.g_oOperator.OATOGetVersion() >= 15 AndAlso hwnd = 0 AndAlso esBookCount >= 1 Then
                Exit Sub
            End If

            Dim nForeWindow As IntPtr = NativeMethods.GetForegroundWindow ' get window handle
            Dim nTargetWindow As Integer
            If hwnd <> 0 Then
                nTargetWindow = hwnd
            Else
                ' A zero hwnd falls back to the current Excel window handle.
                nTargetWindow = ExcelAppHwnd
            End If

            ' On 2013 or later, activation runs even when the target is already the foreground
            ' window.
            If CType(nTargetWindow, IntPtr) <> nForeWindow OrElse IsEqualOrGreaterExcel2013 Then
                ModUIFunc.ActiveProcByHwnd(nTargetWindow)
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
