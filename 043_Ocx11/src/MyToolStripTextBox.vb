' Extends a tool-strip text box with a clear button docked inside the edit box and a hidden
' history combo. Text changes show or hide the button and narrow the edit area through EM_SETRECT
' so typed text does not run under it. Clicking the box or giving it focus drops down
' InputHistory. Choosing an entry copies it into the box and then runs the lost-focus logic, which
' hides the button and closes the list.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class MyToolStripTextBox

    ''' <summary>
    ''' The button stays hidden while the text is empty.
    ''' </summary>
    Private btnClr As Button
    Private cboHistory As ComboBox
    ''' <summary>
    ''' When this is Nothing or empty, no history list is shown.
    ''' </summary>
    Private myInputHistory As List(Of String)

    ''' <summary>
    ''' These messages read and set the edit control's formatting rectangle, the area where text is
    ''' drawn.
    ''' </summary>
    Private Const EM_SETRECT As Integer = &HB3
    Private Const EM_GETRECT As Integer = &HB2

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As UInteger, ByVal wParam As Integer, ByRef lParam As Rectangle) As Integer

    Public Property InputHistory() As List(Of String)
        Get
            Return myInputHistory
        End Get
        Set(ByVal value As List(Of String))
            myInputHistory = value
        End Set
    End Property

    ''' <summary>
    ''' The child controls are added before InitializeComponent, and their handlers are wired after
    ''' it.
    ''' </summary>
    Public Sub New()
        btnClr = CType(CreateClearButton(), Button)
        Me.Control.Controls.Add(btnClr)
        cboHistory = CType(CreateHistoryCombo(), ComboBox)
        Me.Control.Controls.Add(cboHistory)

        InitializeComponent()

        AddHandler TextBox.TextChanged, AddressOf TextBox_TextChanged
        ' Enter is swallowed because the multiline box would otherwise insert a line break.
        AddHandler TextBox.KeyPress, Sub(sender As Object, e As KeyPressEventArgs)
                                         If e.KeyChar = ControlChars.Cr Then
                                             e.Handled = True
                                         End If
                                     End Sub
        AddHandler btnClr.Click, AddressOf btnClr_Click
        AddHandler btnClr.MouseDown, AddressOf btnClr_MouseDown
        AddHandler TextBox.Click, Sub(sender As Object, e As EventArgs)
                                      If Not Me.Focused Then
                                          Me.Focus()
                                      End If
                                      ShowInputHistory()
                                  End Sub
        ' Clearing from a mouse-up only happens when there is text; the history list is then
        ' reopened.
        AddHandler btnClr.MouseUp, Sub(sender As Object, e As EventArgs)
                                       If TextBox.Text <> "" Then
                                           btnClr_Click(sender, e)
                                           ShowInputHistory()
                                       End If
                                   End Sub
        ' Reparenting the button into the TextBox makes DockStyle.Right place it against the edit
        ' box's right edge.
        btnClr.Parent = TextBox
        ' EM_SETRECT is processed only by multiline edit controls, and WordWrap off keeps the text
        ' on one line.
        TextBox.Multiline = True
        TextBox.WordWrap = False
    End Sub

    Private Shared Function CreateClearButton() As Control
        Dim btnClear As New Button()
        Dim resources As New ComponentResourceManager(GetType(DataGridViewPopButtonEditingControl))
        btnClear.Width = 18
        btnClear.BackColor = SystemColors.ControlLightLight
        btnClear.Cursor = Cursors.Hand
        btnClear.FlatAppearance.BorderSize = 0
        btnClear.FlatAppearance.MouseDownBackColor = Color.White
        btnClear.FlatAppearance.MouseOverBackColor = SystemColors.Control
        btnClear.FlatStyle = FlatStyle.Flat
        btnClear.Image = CType(resources.GetObject("btnClear.Image"), Image)
        btnClear.Location = New Point(198, 0)
        btnClear.Name = "btnClear"
        btnClear.Size = New Size(20, 23)
        btnClear.TabIndex = 0
        btnClear.UseVisualStyleBackColor = False
        btnClear.Dock = DockStyle.Right
        btnClear.Text = ""
        btnClear.Visible = False
        Return btnClear
    End Function

    ''' <summary>
    ''' Clearing the text raises TextChanged, which hides the button again.
    ''' </summary>
    Protected Sub btnClr_Click(sender As Object, e As EventArgs)
        TextBox.Focus()
        Me.Text = ""
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        MyBase.OnGotFocus(e)
        If Not String.IsNullOrEmpty(TextBox.Text) Then
            ChangeClearButtonVisible(True)
        End If
        ShowInputHistory()
    End Sub

    Protected Sub btnClr_MouseDown(sender As Object, e As MouseEventArgs)
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
    End Sub

    Private Function CreateHistoryCombo() As Control
        Dim cbo As Object = New ComboBox()
        cbo.Dock = DockStyle.Bottom
        cbo.Visible = False
        cbo.Margin = New Padding(0)
        cbo.AutoCompleteMode = AutoCompleteMode.None
        Return cbo
    End Function

    ''' <summary>
    ''' BeginInvoke delays this until the current event finishes. TextChanged is unhooked while
    ''' DataSource and Text are set, so filling the list does not copy text into the box.
    ''' </summary>
    Private Sub ShowInputHistory()
        If InputHistory IsNot Nothing Then
            If InputHistory.Count = 0 Then
                Return
            End If
            cboHistory.BeginInvoke(Sub()
                                       RemoveHandler cboHistory.TextChanged, AddressOf cboHistory_TextChanged
                                       cboHistory.DataSource = InputHistory.ToArray()
                                       cboHistory.Text = ""
                                       If Not cboHistory.DroppedDown Then
                                           cboHistory.Location = New Point(-2, -3)
                                           cboHistory.DroppedDown = True
                                       End If
                                       AddHandler cboHistory.TextChanged, AddressOf cboHistory_TextChanged
                                   End Sub)
        End If
    End Sub

    ''' <summary>
    ''' OnLostFocus is then called to hide the clear button and close the list.
    ''' </summary>
    Private Sub cboHistory_TextChanged(sender As Object, e As EventArgs)
        TextBox.Text = cboHistory.Text
        OnLostFocus(e)
    End Sub

    ''' <summary>
    ''' Losing focus to the clear button keeps it visible. While the open history list has focus, it
    ''' stays open; otherwise it is closed.
    ''' </summary>
    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        If btnClr.Focused Then
            Return
        End If
        btnClr.BeginInvoke(Sub() btnClr.Visible = False)
        If cboHistory.DroppedDown AndAlso cboHistory.Focused Then
            Return
        End If
        If cboHistory.DroppedDown Then
            cboHistory.DroppedDown = False
        End If
        MyBase.OnLostFocus(e)
    End Sub

    ''' <summary>
    ''' Nothing happens if the button is already in the requested state. For example, with Width 200
    ''' the text area is 175 wide when the button shows and 200 when it is hidden.
    ''' </summary>
    Private Sub ChangeClearButtonVisible(ByVal vis As Boolean)
        If btnClr.Visible = vis Then
            Return
        End If
        btnClr.Visible = vis

        Dim ewrc As Rectangle
        ewrc = New Rectangle()

        If vis Then
            SendMessage(TextBox.Handle, EM_GETRECT, CInt(IntPtr.Zero), ewrc)
            ewrc.X = 0
            ewrc.Width = Width - 25
            SendMessage(TextBox.Handle, EM_SETRECT, CInt(IntPtr.Zero), ewrc)
        Else
            SendMessage(TextBox.Handle, EM_GETRECT, CInt(IntPtr.Zero), ewrc)
            ewrc.X = 0
            ewrc.Width = Width
            SendMessage(TextBox.Handle, EM_SETRECT, CInt(IntPtr.Zero), ewrc)
        End If
    End Sub

    ''' <summary>
    ''' BeginInvoke needs a window handle, so this handler does nothing until the TextBox has one.
    ''' </summary>
    Protected Sub TextBox_TextChanged(sender As Object, e As EventArgs)
        If Not TextBox.IsHandleCreated Then
            Return
        End If
        btnClr.BeginInvoke(Sub()
                               ChangeClearButtonVisible(Not String.IsNullOrEmpty(TextBox.Text))
                               If TextBox.WordWrap Then
                                   TextBox.WordWrap = False
                               End If
                               Me.Invalidate()
                           End Sub)

    End Sub

    ''' <summary>
    ''' The control is repainted whenever its bounds change.
    ''' </summary>
    Protected Overrides Sub OnBoundsChanged()
        MyBase.OnBoundsChanged()
        Invalidate()

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

    End Sub

End Class
