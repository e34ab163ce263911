''' <summary>
''' Dialog hosting ctlPrinter1. ShowAndReturn stores the template, record, property, shape and
''' option XML plus a printer name, then shows the form. The Load handler passes these to the
''' control and starts it with KickOff, and the control's OnExit closes the dialog.
''' </summary>
Friend Class frmRun_Printer
    Inherits BaseDialogForm
    Private m_sTpXml As String
    Private m_sRCXML As String
    Private m_sPropXml As String
    Private m_sOptions As String
    Private m_sShapeXml As String
    Private m_sPrinterName As String

    Private Sub ctlPrinter1_OnExit(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ctlPrinter1.OnExit
        Me.Close()
    End Sub

    Public Function ShowAndReturn(ByVal options As String, ByVal tpXml As String, ByVal rcXml As String, ByVal propXml As String, ByVal shapeXml As String, Optional ByVal printerName As String = "") As System.Windows.Forms.DialogResult
        m_sOptions = options
        m_sTpXml = tpXml
        m_sRCXML = rcXml
        m_sPropXml = propXml
        m_sShapeXml = shapeXml
        m_sPrinterName = printerName
        ' The fields must be set before this call, because the Load handler that reads them runs
        ' while the form is being shown.
        MyBase.ShowAndReturn()
        ShowAndReturn = Me.DialogResult
    End Function

    Private Sub frmRun_Printer_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' A failing property assignment or KickOff is skipped, and no error reaches the caller.
        On Error Resume Next
        With ctlPrinter1
            .App = 1
            .TpXml = m_sTpXml
            .RcXml = m_sRCXML
            .PropXml = m_sPropXml
            .Options = m_sOptions
            .ShapeXml = m_sShapeXml
            .PrinterName = m_sPrinterName
            .KickOff()
        End With
    End Sub
End Class
