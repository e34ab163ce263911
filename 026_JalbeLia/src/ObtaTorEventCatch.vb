' Connects an ObtaTor.ObtaTorEvent source to the Excel-side objects and declares AppState, the
' module of shared application state. The handlers call ESXlMain, AppState.XlMain and
' AppState.XlOperator directly, so those members must be assigned before any event is raised.
Imports Microsoft.Office.Interop.Excel




''' <summary>
''' Relays events raised by ObtaTor.ObtaTorEvent to the workbook logic. Each answer goes back to
''' the raiser through the ByRef argument.
''' </summary>
Public Class ObtaTorEventCatch


    ''' <summary>
    ''' Created along with each catcher instance; the Handles clauses below are bound to the object
    ''' held in this field.
    ''' </summary>
    Private WithEvents m_oObtaTorEvent As New ObtaTor.ObtaTorEvent

    Private Shared Sub OnReLogin() Handles m_oObtaTorEvent.ReLogin
        ESXlMain.ReLogin()
    End Sub

    ''' <summary>
    ''' The ByRef string is passed on to OpenCellSelector, so whatever it writes goes back to the
    ''' raiser.
    ''' </summary>
    Private Shared Sub OnOpenCellSelector(ByRef ans As String) Handles m_oObtaTorEvent.OpenCellSelector
        AppState.XlMain.OpenCellSelector(ans)
    End Sub


    Public Shared Sub OnIsSupportPaperSize(ByVal paperNo As Integer, ByRef ans As Boolean) Handles m_oObtaTorEvent.IsSupportPaperSize
        ans = AppState.XlOperator.IsSupportPaperSize(paperNo)

    End Sub

    Public Shared Sub OnEnableExcel(ByVal enable As Boolean, ByRef ans As Boolean) Handles m_oObtaTorEvent.EnableExcel
        ans = AppState.XlOperator.EnableExcel(enable)
    End Sub


End Class

Module AppState

    Public ConnState As CESTypeConnState


    Public AclRule As CESType_AclRule



    Public CurrentUser As ESUser
    Public Home As ESHome
    Public XlMain As ESXlMain
    Public SessionManager As cESM
    Public UserOptions As CESType_UserOption
    Public HostName As String

    Public XlOperator As JalbeLia.xlOperator
    ''' <summary>
    ''' Unlike the other members, which keep their default value until something assigns them,
    ''' ShareDocHelper is constructed when the module is initialized.
    ''' </summary>
    Public ShareDocHelper As New JalbeLia.ESShareDocHelper
End Module
