' Runs a modal print dialog that collects a copy count, an optional page range and a sheet target,
' and hands them back to the caller as one slash-separated string. The Print and Preview buttons
' first check the range. ReturnOk then builds the string into m_sPrintOptions and closes with OK,
' and ShowAndReturn copies it out. Key filters keep the number boxes to digits and backspace, and
' focus-loss handlers refill blank boxes with defaults.
Option Compare Text
Option Strict Off
Option Explicit On

Public Class frmRun_PrePrint
    Inherits BaseDialogForm
    ''' <summary>
    ''' Positions of the fields inside the joined option string.
    ''' </summary>
    Public Enum OT
        eCopies = 0
        ePageRange = 1
        eSheetRange = 2
    End Enum

    Private m_sPrintOptions As String

    'Check this function to determine whether to print or cancel the dialog, to determine print options,
    ' and to determine the printoptions.sprinttext to print
    Public Function ShowAndReturn(ByRef sPrintOptions As String) As System.Windows.Forms.DialogResult
        MyBase.ShowAndReturn()
        ShowAndReturn = Me.DialogResult
        ' On Cancel or any other result, the caller's sPrintOptions is left unchanged.
        If ShowAndReturn = System.Windows.Forms.DialogResult.OK Then
            sPrintOptions = m_sPrintOptions
        End If
    End Function

    Private Sub btnCnl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCnl.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPreview.Click
        ' Valid returns True only when it rejected the range, so the dialog stays open for
        ' correction.
        If Valid() Then Return

        ReturnOk(False)
    End Sub

    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint.Click
        If Valid() Then Return

        ReturnOk(True)
    End Sub

    Private Sub TextCopies_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextCopies.KeyPress
        ' Only digits and backspace (char 8) pass; replacing the key with char 0 discards it.
        If Not IsNumeric(e.KeyChar) And e.KeyChar <> Convert.ToChar(8) Then
            e.KeyChar = Convert.ToChar(0)
        End If
    End Sub

    Private Sub TextCopies_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextCopies.LostFocus
        If Trim(TextCopies.Text) = "" Then
            TextCopies.Text = "1"
        End If
    End Sub

    Private Sub TextRangeEnd_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextRangeEnd.KeyPress
        If Not IsNumeric(e.KeyChar) And e.KeyChar <> Convert.ToChar(8) Then
            e.KeyChar = Convert.ToChar(0)
        End If
    End Sub

    Private Sub TextRangeEnd_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextRangeEnd.LostFocus
        InitTextRangeV()
    End Sub

    Private Sub TextRangeStart_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextRangeStart.KeyPress
        If Not IsNumeric(e.KeyChar) And e.KeyChar <> Convert.ToChar(8) Then
            e.KeyChar = Convert.ToChar(0)
        End If
    End Sub

    Private Sub ReturnOk(ByVal printNow As Boolean)
        Dim sArray(2) As String

        sArray(OT.eCopies) = GetNumVal(TextCopies.Text, "1")
        sArray(OT.ePageRange) = ""
        If OptionRange_Page.Checked Then
            ' A blank or non-numeric end falls back to "0", giving for example "1TO0".
            sArray(OT.ePageRange) = GetNumVal(TextRangeStart.Text, "1") & "TO" & GetNumVal(TextRangeEnd.Text)
        End If

        sArray(OT.eSheetRange) = IIf(Me.OptionTarget_Sel.Checked, "SELVIEW", "ALL")
        Me.m_sPrintOptions = Join(sArray, "/")

        ' With 2 copies, pages 3 to 5, the selection target and Print, the result is
        ' "2/3TO5/SELVIEW/1"; with no page range and Preview it is "2//ALL/0".
        Me.m_sPrintOptions = Me.m_sPrintOptions & "/" & IIf(printNow = True, 1, 0)

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Function GetNumVal(ByVal s As String, Optional ByVal [defaultV] As String = "0") As String
        If IsNumeric(Trim(s)) Then
            GetNumVal = Trim(s)
        Else
            GetNumVal = [defaultV]
        End If
    End Function

    ''' <summary>
    ''' Returns True only when a page range is chosen, both ends are numeric and the end is below
    ''' the start, for example 5 to 3. In that case it shows a warning and sets the start to 0;
    ''' every other case falls through as False.
    ''' </summary>
    Private Function Valid() As Boolean
        If Not Me.OptionRange_Page.Checked Then
            Exit Function
        End If

        If Not IsNumeric(Me.TextRangeStart.Text) Then
            Exit Function
        End If

        Dim x As Double = CDbl(Me.TextRangeStart.Text)
        If Not IsNumeric(Me.TextRangeEnd.Text) Then
            Exit Function
        End If
        Dim y As Double = CDbl(Me.TextRangeEnd.Text)
        If y < x Then
            Me.LabelWarning.Text = ResourceControl.LoadResString("186290")
            Me.TextRangeStart.Text = CStr(0)
            Valid = True
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Fills a non-numeric start with 1, then a non-numeric end with the start, so a blank end
    ''' after start 4 becomes 4.
    ''' </summary>
    Private Sub InitTextRangeV()
        If Not IsNumeric(Trim(Me.TextRangeStart.Text)) Then
            Me.TextRangeStart.Text = "1"
        End If

        If Not IsNumeric(Trim(Me.TextRangeEnd.Text)) Then
            Me.TextRangeEnd.Text = Me.TextRangeStart.Text
        End If
    End Sub
End Class
