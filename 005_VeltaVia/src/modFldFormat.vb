''' <summary>
''' The cell formats a field's DataFormat names (frmDgn_FldDataFormat, frmDgn_Tables): their classes and the sample each
''' shows. The values are those of the format XML's attributes, as Ocx11's MyGrid reads them.
''' </summary>
Friend Module modFldFormat
    Friend Enum CESEnum_FontClass
        Normal = 1
        Numerial = 2
        DateTime = 3
        Time = 4
        Custom = 5
    End Enum
    Friend Enum CESEnum_FontAlign
        MiddleLeft = 1
        MiddleCenter = 2
        MiddleRight = 3
    End Enum
    Friend Enum CESEnum_FontTxtFont
        Normal = 1
        Italic = 2
        Bold = 3
        BoldAndItalic = 4
    End Enum
    ''' <summary>Format1 -1234.10, Format2 (1234.10), Format3 (1234.10) red, Format4 1234.10 red, Format5 -1234.10 red.</summary>
    Friend Enum CESEnum_FontNegative
        Format1 = 1
        Format2 = 2
        Format3 = 3
        Format4 = 4
        Format5 = 5
    End Enum
    Friend Enum CESEnum_FontDateTimeType
        Format1 = 1
        Format2 = 2
        Format3 = 3
        Format4 = 4
        Format5 = 5
        Format6 = 6
        Format7 = 7
        Format8 = 8
        Format9 = 9
    End Enum
    Friend Enum CESEnum_FontTimeType
        Format1 = 1
        Format2 = 2
        Format3 = 3
        Format4 = 4
        Format5 = 5
        Format6 = 6
        Format7 = 7
        Format8 = 8
    End Enum

    Private ReadOnly SampleDate As New DateTime(2011, 8, 31, 14, 30, 59)
    Private ReadOnly DateFormats() As String = {"yyyy-M-d", "yy-M-d", "M-d", "M/d/yy", "d-MMM-yy", "yyyy年M月d日", "yyyy-M-d HH:mm:ss", "yyyy-MM", "yyyy年MM月"}
    Private ReadOnly TimeFormats() As String = {"HH:mm", "h:mm tt", "HH:mm:ss", "h:mm:ss tt", "HH时mm分", "HH时mm分ss秒", "tt h时mm分", "tt h时mm分ss秒"}

    Friend Function GetFontClassName(ByVal fontClass As CESEnum_FontClass) As String
        Return fontClass.ToString()
    End Function

    Friend Function GetFontNegativeName(ByVal negative As CESEnum_FontNegative) As String
        Return GetNegativSample(negative, False, 2, Nothing)
    End Function

    Friend Function GetFontDateTimeTypeName(ByVal type As CESEnum_FontDateTimeType) As String
        Return GetDateTimeSample(type)
    End Function

    Friend Function GetFontTimeTypeName(ByVal type As CESEnum_FontTimeType) As String
        Return GetTimeSample(type)
    End Function

    Friend Function GetFontAlignName(ByVal align As CESEnum_FontAlign) As String
        Return align.ToString()
    End Function

    Friend Function GetFontTxtFontName(ByVal font As CESEnum_FontTxtFont) As String
        Return font.ToString()
    End Function

    ''' <summary>-1234.1 written in the negative format, with the digits and thousands separator; color is red for
    ''' the red formats, black otherwise.</summary>
    Friend Function GetNegativSample(ByVal negative As CESEnum_FontNegative, ByVal thousand As Boolean, ByVal digits As Integer, ByRef color As Color) As String
        Dim text As String = (1234.1).ToString(If(thousand, "#,##0", "0") & If(digits > 0, "." & New String("0"c, digits), ""))
        color = If(negative >= CESEnum_FontNegative.Format3, Color.Red, Color.Black)
        Select Case negative
            Case CESEnum_FontNegative.Format2, CESEnum_FontNegative.Format3
                Return "(" & text & ")"
            Case CESEnum_FontNegative.Format4
                Return text
            Case Else
                Return "-" & text
        End Select
    End Function

    Friend Function GetDateTimeSample(ByVal type As CESEnum_FontDateTimeType) As String
        Return SampleDate.ToString(DateFormats(type - 1), Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Function GetTimeSample(ByVal type As CESEnum_FontTimeType) As String
        Return SampleDate.ToString(TimeFormats(type - 1), Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
