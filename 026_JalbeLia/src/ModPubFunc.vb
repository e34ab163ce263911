' File and value helpers: converting between Excel date serial numbers and date strings, cleaning
' file names, mapping a file format to its extension, and checking numeric and date input.
' OpenFileWithDefaultApp first tries OpenExcelFile, which launches Excel or WPS for .xls and .xlsx
' files. It then falls back to ShellExecute and, for unassociated file types, the Open With
' dialog. F_NumToDate and F_DateToNum shift by Excel's extra 1900 leap day in opposite directions.
Imports ESCore
Imports ClESNfs
Imports ClESNfs.CESExcel
Imports ClESNfs.ESExcel.UI
Module ModPubFunc
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" _
            (ByVal hwnd As IntPtr, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Private Const SW_SHOWDEFAULT As Integer = 10 '默认状态
    Private Const SE_ERR_NOASSOC As Integer = 31 '未关联到应用程序
    ''' <summary>
    ''' Any format other than Xlsx, Xlsm and Xlsb maps to "xls". The result has no leading dot.
    ''' </summary>
    Function GetExp(fileFormat As CESEnum_fileFormat) As String
        Select Case fileFormat
            Case CESEnum_fileFormat.Xlsx
                Return "xlsx"
            Case CESEnum_fileFormat.Xlsm
                Return "xlsm"
            Case CESEnum_fileFormat.Xlsb
                Return "xlsb"
            Case Else
                Return "xls"
        End Select
    End Function


    ''' <summary>
    ''' Each character Windows forbids in file names becomes an underscore, e.g. "Q1/Q2: sales?"
    ''' gives "Q1_Q2_ sales_".
    ''' </summary>
    Public Function ReplaceFileName(ByVal rtName As String) As String
        Dim sName As String = rtName
        sName = Replace(sName, "/", "_")
        sName = Replace(sName, "\", "_")
        sName = Replace(sName, ":", "_")
        sName = Replace(sName, "*", "_")
        sName = Replace(sName, "?", "_")
        sName = Replace(sName, "<", "_")
        sName = Replace(sName, ">", "_")
        sName = Replace(sName, "|", "_")
        sName = Replace(sName, """", "_")
        ReplaceFileName = sName
    End Function

    ''' <summary>
    ''' Returns "yyyy-MM-dd H:m:s" with unpadded time fields, or "" for non-numeric or negative
    ''' input.
    ''' </summary>
    Public Function F_NumToDate(ByVal x As Object, Optional ByVal fmt As Integer = 0, Optional ByVal timeFmt As CESEnum_TimeFmt = CESEnum_TimeFmt.DateOrTime) As String
        Dim dt As Date
        Dim strD As String
        Dim msPerSecond As Integer
        Dim msPerMinute As Integer
        Dim msPerHour As Integer
        Dim msPerDay As Integer
        Dim strT As String

        If IsNumeric(x) = False Then
            F_NumToDate = ""
            Exit Function
        End If

        If x < 0 Then
            F_NumToDate = ""
            Exit Function
        End If

        Dim tH As Integer
        Dim tM As Integer
        Dim tS As Integer
        Dim timepart As Double
        Dim datepart As Double

        msPerSecond = 1000
        msPerMinute = 60 * msPerSecond
        msPerHour = 60 * msPerMinute
        msPerDay = 24 * msPerHour

        datepart = Int(x)
        timepart = CDbl(x) - datepart

        ' Serial 0 becomes -1 so that it lands on 1899-12-30. Serials above 59 lose one day
        ' because Excel counts a nonexistent 1900-02-29 as serial 60. Thus 1 gives 1900-01-01, and
        ' both 60 and 61 give 1900-03-01.
        If datepart = 0 Then
            datepart = -1
        End If

        If datepart > 59 Then datepart = datepart - 1
        '问题：在Exel中，1900-02-29为有效的日期值，所以其序列为60，
        'Excel中DATE函数将1900年作为闰年来计算。
        dt = DateAdd("d", datepart - 1, #1/1/1900#)
        '因为VB中没有考虑1900年2月为闰年，所以要在计算加进一天


        If fmt = 1 Then
            strD = Format(dt, "yyyy-MM-dd")
        Else
            strD = Format(dt, "yyyy-MM-dd")
        End If

        ' The fraction is rounded to whole milliseconds and split by integer division, e.g. 0.75
        ' is 64,800,000 ms, giving 18:0:0.
        tH = Math.Round(timepart * msPerDay) \ msPerHour
        tM = Math.Round(timepart * msPerDay - tH * msPerHour) _
                  \ msPerMinute
        tS = Math.Round(timepart * msPerDay - tH * msPerHour - tM * msPerMinute) \ msPerSecond

        ' Rounding a fraction just below 1 can yield 24 hours, so the hour wraps to 0 and the date
        ' moves forward one day.
        If tH = 24 Then
            tH = 0
            strD = Format(CDate(strD).AddDays(1), "yyyy-MM-dd")
        End If

        strT = tH & ":" & tM & ":" & tS

        ' PureDate zeroes the time, and PureTime replaces the date with 1899-12-30, the day serial
        ' 0 maps to.
        If timeFmt = CESEnum_TimeFmt.PureDate Then
            strT = "0:0:0"
        End If

        If timeFmt = CESEnum_TimeFmt.PureTime Then
            strD = "1899-12-30"
        End If
        F_NumToDate = strD & " " & strT
    End Function
    ''' <summary>
    ''' 是否Long类型的数字
    ''' </summary>
    ''' <param name="Expression"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsLong(ByVal Expression As Object) As Boolean
        'Expression 表达式，其值应为数字、字符串、错误或者对象变量。
        Try
            ' CLng rounds, so 2.5 compares 2.5 with 2 and gives False. Values outside the Long
            ' range make CLng throw and end in the Catch.
            If Not (IsNumeric(Expression)) Then Return False
            Return CDbl(Expression) = CLng(Expression)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function MyIsDate(ByVal v) As Boolean


        Try
            Return IsDate(v)
        Catch ex As Exception
            Return False
        End Try

    End Function
    Public Function IsNumberInput(ByVal c As Char) As Boolean
        If (c >= "0"c AndAlso c <= "9"c) OrElse c = Chr(Keys.Back) Then
            IsNumberInput = True
        Else
            IsNumberInput = False
        End If
    End Function
    ''' <summary>
    ''' A string that is not a date returns 0, the Double default, because the function exits before
    ''' assigning a result.
    ''' </summary>
    Function F_DateToNum(ByVal s As String) As Double
        Dim msPerSecond As Integer
        Dim msPerMinute As Integer
        Dim msPerHour As Integer
        Dim msPerDay As Integer
        Dim dDate As Date
        Dim intD As Double
        Dim floatT As Double
        msPerSecond = 1000
        msPerMinute = 60 * msPerSecond
        msPerHour = 60 * msPerMinute
        msPerDay = 24 * msPerHour

        If MyIsDate(s) = False Then '检查是否为日期类型数据
            Exit Function
        End If
        dDate = CDate(s)

        ' 1900-01-01 counts as 1, and earlier dates clamp to 0. From 1900-03-01 (count 60) one is
        ' added to match Excel's extra leap day, giving 61.
        intD = DateDiff("d", #1/1/1900#, dDate) + 1 '先算出天数，整数部分，在EXCEL中，1900-02-29定义为有效
        If intD < 0 Then
            intD = 0
        End If
        If intD > 59 Then intD = intD + 1 '为VB中的自动的闰年问题

        ' Only whole seconds are used, and the day fraction is rounded to ten decimals, e.g.
        ' 1900-01-01 12:00:00 gives 1.5.
        Dim tH, tM, tS As Integer
        tH = Hour(dDate)
        tM = Minute(dDate)
        tS = Second(dDate)
        '保证在Excel中按时间单元格设置为HH:MM:SS后，在单元格上看到的时间值和.vb里的时间是一致的
        floatT = CDbl(Format((CLng(tH * msPerHour + tM * msPerMinute + tS * msPerSecond) / msPerDay), "0.0000000000"))
        '确定Excel中在找到的时间值在单元格上的显示结果和VB里的时间是一致的
        F_DateToNum = intD + floatT
    End Function

    ''' <summary>
    ''' ShellExecute gets no verb, parameters or directory, so the file's default action runs, and a
    ''' return above 32 means success. When the type has no association (31), rundll32 shows the
    ''' Open With dialog for the path.
    ''' </summary>
    Public Function OpenFileWithDefaultApp(ByVal lpFile As String) As Boolean
        Dim returnValue As Integer
        Dim folder As String
        Dim operation As String
        Dim parameters As String
        ' OpenExcelFile returns True both when it starts Excel or WPS and after it reports a
        ' launch exception. In either case ShellExecute is not tried.
        If OpenExcelFile(lpFile) = True Then
            Return True
        End If

        Dim sFile As String = lpFile
        returnValue = ShellExecute(IntPtr.Zero, operation, sFile, parameters, folder, SW_SHOWDEFAULT)

        If returnValue = 2 Then
            If lpFile <> sFile AndAlso System.IO.File.Exists(lpFile) Then
                Call System.Diagnostics.Process.Start(lpFile)
                Return True
            End If
        End If

        If returnValue > 32 Then
            Return True
        End If

        If returnValue = SE_ERR_NOASSOC Then
            '如果文件没有被关联到一个执行程序
            operation = "SHELL32 OpenAs_RunDLL " & lpFile
            returnValue = ShellExecute(IntPtr.Zero, "open", "rundll32.exe", operation, vbNullString, SW_SHOWDEFAULT)
            If returnValue > 32 Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' The extension match is case-sensitive, so ".XLSX" or ".xlsm" return False and go to
    ''' ShellExecute. g_bIsWps selects ET instead of EXCEL, and the quoted path keeps spaces intact.
    ''' After starting ET the thread sleeps five seconds.
    ''' </summary>
    Private Function OpenExcelFile(ByVal FileName As String) As Boolean
        Try

            Select Case System.IO.Path.GetExtension(FileName)
                Case ".xls", ".xlsx"

                    If g_bIsWps = True Then
                        System.Diagnostics.Process.Start("ET", """" & FileName & """")
                        System.Threading.Thread.Sleep(5000)
                    Else
                        System.Diagnostics.Process.Start("EXCEL", """" & FileName & """")
                    End If

                Case Else
                    Return False
            End Select

        Catch ex As Exception
            MsgBox("open the excel file[" & FileName & "]occur exception:" & ex.Message)
        End Try

        Return True
    End Function


End Module
