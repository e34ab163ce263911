''' <summary>
'''     自定义xl常用公共属性
''' </summary>
''' <remarks></remarks>
Public Class AppInstance
    ''' <summary>
    ''' Both shared fields hold one value for the whole process; the properties store and return
    ''' whatever was last assigned, with no checks, and no shown method here reads them.
    ''' </summary>
    Private Shared m_Host As Integer
    Private Shared m_xlFileFormat As Integer

    Public Shared Property Host As Integer
        Get
            Return m_Host
        End Get
        Set(value As Integer)
            m_Host = value
        End Set
    End Property

    ''' <summary>
    '''     获取或者设置xl文件格式
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property XlFileFormat As Integer
        Get
            Return m_xlFileFormat
        End Get
        Set(value As Integer)
            m_xlFileFormat = value
        End Set
    End Property

    Public Shared ReadOnly Property XlVersion As Integer
        Get
            ' CInt turns the version string into a whole number, for example "16.0" becomes 16;
            ' text that is not numeric makes CInt throw.
            Return CInt(AppState.XlOperator.Version)
        End Get
    End Property

    ''' <summary>
    '''     获取当前Xl版本是否大于等于2013
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared ReadOnly Property IsExcelVersion15OrLater As Boolean
        Get
            ' This is the same conversion as XlVersion compared with 15, so "15.0" and "16.0" give
            ' True and "14.0" gives False.
            Return CInt(AppState.XlOperator.Version) >= 15
        End Get
    End Property


    ''' <summary>
    '''     获取当前Xl对象的Hwnd
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property ExcelAppHwnd As Integer
        Get
            Return AppState.XlOperator.Hwnd()
        End Get
    End Property

    ''' <summary>
    '''     获取当前Xl对象在正在打开的模板中设定的Hwnd
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property ExcelAppHwndAtOpening As Integer
        Get
            Return AppState.XlOperator.MyHwnd()
        End Get
    End Property

    ''' <summary>
    '''     置xl.Application指定对象为前景窗口
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub ActivateExcelWindow(Optional ByVal hwnd As Integer = 0, Optional ByVal iLevel As Integer = 0)
        Try
            ' AndAlso checks IsNumeric first, so CInt never sees a non-numeric version here. The
            ' early exit happens only when the version is 15 or later, no hwnd was passed, and
            ' iLevel is 1 or more.
            If IsNumeric(AppState.XlOperator.Version) AndAlso CInt(AppState.XlOperator.Version) >= 15 Then
                If hwnd = 0 Then
                    If iLevel >= 1 Then
                        Exit Sub
                    End If
                End If
            End If

            Dim hwndFgApp As IntPtr
            Dim needSetFgWnd As Integer
            ' The current foreground window is read so that activation can be skipped when the
            ' target already has focus, which applies only below version 15.
            hwndFgApp = NativeMethods.GetForegroundWindow()
            If hwnd <> 0 Then
                needSetFgWnd = hwnd
            Else
                needSetFgWnd = AppInstance.ExcelAppHwnd
            End If


            '当前应用程序为CES系列组件,所以当是2013以上版本时,每次都强制设置焦点
            '以解决Excel行为变化(关闭活动工作簿将同时关闭整个应用程序)
            If needSetFgWnd <> hwndFgApp OrElse IsExcelVersion15OrLater Then
                TextUtil.SetActiveWnd(needSetFgWnd)
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
