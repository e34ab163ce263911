Namespace ObtaTor
    ''' <summary>
    ''' The dialogs' texts by resource id (this library's resources through VeltaVia's ResourceControl; an id that is
    ''' not there gives the default text), "@" placeholders filled in order, and the screen scale the dialogs were
    ''' laid out for (set by CMControl.Connect).
    ''' </summary>
    Public Module Localizer
        Public WinformUseDpi As Boolean
        Public WinformDpi As Single = 1.0!
        Public WinformDpiX As Single
        Public WinformDpiY As Single
        Public TestHighDpi As Boolean
        Public ResetMetroForHighDpi As Boolean
        ''' <summary>Set when the host zoomed its view; the dialogs then shrink wide columns by ViewPortScale.</summary>
        Public ViewPortHasBeenChanged As Boolean
        Public ViewPortScale As Single = 1.0!

        Public Function tdy(resId As Object, Optional defaultText As String = "") As String
            Return ResourceControl.LoadResString(CStr(resId), defaultText)
        End Function

        Public Function Translate(resId As Object, Optional defaultText As String = "") As String
            Return tdy(resId, defaultText)
        End Function

        Public Function GetText(resId As Object, Optional defaultText As String = "") As String
            Return tdy(resId, defaultText)
        End Function

        ''' <summary>Fills the "@" placeholders of msg with args in order.</summary>
        Public Function tdz(msg As String, ParamArray args() As Object) As String
            Return ErrorControl.GetErrMsg(msg, args)
        End Function
    End Module

    ''' <summary>
    ''' The session the dialogs work in, handed over by CMControl.Connect: connection, case, user and options.
    ''' </summary>
    Public Module AppState
        Public ConnState As CESTypeConnState
        Public Esm As cESM
        Public User As ESUser
        Public Home As ESHome
        Public UserOption As CESType_UserOption
        Public AclRule As CESType_AclRule
        Public PagingSettings As New PagingSetting

        ''' <summary>The connection (the name its callers read it under).</summary>
        Public ReadOnly Property srp As CESTypeConnState
            Get
                Return ConnState
            End Get
        End Property

        Public ReadOnly Property Current As CESTypeConnState
            Get
                Return ConnState
            End Get
        End Property

        Public Class PagingSetting
            Public MultiPage As Boolean
            Public PageSize As Integer
        End Class
    End Module

    ''' <summary>
    ''' Names of the cell font styles, in the order their index is stored (0 normal, 1 italic, 2 bold, 3 bold italic).
    ''' </summary>
    Public NotInheritable Class FontFormatter
        Public Enum FontStyle2
            Normal = 0
            Italic = 1
            Bold = 2
            BoldAndItalic = 3
        End Enum

        Public Shared Function GetFontStyle(style As FontStyle2) As String
            Select Case style
                Case FontStyle2.Italic
                    Return Localizer.tdy("R26901", "倾斜")
                Case FontStyle2.Bold
                    Return Localizer.tdy("R26902", "加粗")
                Case FontStyle2.BoldAndItalic
                    Return Localizer.tdy("R26903", "加粗 倾斜")
                Case Else
                    Return Localizer.tdy("R26900", "常规")
            End Select
        End Function
    End Class

    ''' <summary>
    ''' The file extension (no dot) of a workbook format: xlsx, xlsm, xlsb, else xls.
    ''' </summary>
    Public NotInheritable Class DateValueHelper
        Public Shared Function GetExtOfSheetIdx(fileFormat As CESEnum_fileFormat) As String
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
    End Class
End Namespace
