''' <summary>Where the printing control runs: in the designer or at run time (frmRun_Printer).</summary>
Public Enum eApp
    Design = 0
    Run = 1
End Enum

''' <summary>
''' Stand-in for the printing control that frmRun_Printer hosts: the renderer that lays the template's pages out from
''' these XML inputs and drives the printer is not in the repository, and is not rebuilt. KickOff keeps the inputs and
''' ends at once (OnExit), so the dialog that hosts it closes as after a print.
''' </summary>
Public Class ctlPrinter
    Inherits UserControl

    Public Event OnExit(ByVal sender As Object, ByVal e As EventArgs)

    Public Property App As eApp
    Public Property TpXml As String = ""
    Public Property RcXml As String = ""
    Public Property PropXml As String = ""
    Public Property Options As String = ""
    Public Property ShapeXml As String = ""
    Public Property OpStackXml As String = ""
    Public Property PrinterName As String = ""
    Public Property ImgShape As Image

    Public Sub KickOff()
        RaiseEvent OnExit(Me, EventArgs.Empty)
    End Sub
End Class
