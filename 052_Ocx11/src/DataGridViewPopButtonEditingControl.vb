''' <summary>
''' Grid cell editor made of a text box, a pop-up button and a clear button. The buttons do not
''' change the value themselves: they raise Popup or popClear with the grid's current row and
''' column, then reload the text box from that cell's value, so any value a handler writes into the
''' cell is shown. PrepareEditingControlForEdit loads the text and records it as a baseline. On
''' Enter the text is compared with that baseline, and the cell is marked dirty only if it differs.
''' The grid reference must be set before any button click, Enter key or edit preparation.
''' </summary>
Public Class DataGridViewPopButtonEditingControl
    Implements IDataGridViewEditingControl

    Public Event popClear(ByVal rowIndex As Integer, ByVal columnIndex As Integer)

    Public Event Popup(ByVal sender As Object, ByVal e As BtnPopupEventArgs)

    Dim m_oDataGridView As DataGridView = Nothing

    Dim m_iRowIndex As Integer = 0

    Dim m_bValueChanged As Boolean = False

    ''' <summary>
    ''' Text at the start of editing; NotifyChange compares the current text against it.
    ''' </summary>
    Dim m_sLastText As String = String.Empty

    '添加属性文本框是否ReadOnly和是否只有一个弹出按钮
    Dim m_bReadOnly As Boolean = True


    Dim m_bSinglePopUp As Boolean = False

    Public Sub New()
        ' By default the text box is read-only and both buttons are shown.
        Me.New(True, False)
    End Sub

    Public Sub New(ByVal txtReadOnly As Boolean, ByVal singlePopUp As Boolean)
        InitializeComponent()

        ' These properties are set after InitializeComponent because their setters touch txt,
        ' btnClear and pnl.
        Me.TxtReadOnly = txtReadOnly
        Me.SinglePopUp = singlePopUp
    End Sub


    Public Sub New(ByVal txtReadOnly As Boolean)
        Me.New(txtReadOnly, False)
    End Sub

    Public Property SinglePopUp() As Boolean
        Get
            Return m_bSinglePopUp
        End Get
        Set(ByVal value As Boolean)
            m_bSinglePopUp = value
            btnClear.Visible = Not value
            If value Then
                ' The text box widens into the hidden clear button's space: width = pnl.X +
                ' btnClear width - txt.X, for example 100 + 20 - 0 = 120. Setting the option back
                ' to False shows the button again but leaves this width.
                txt.Width = pnl.Location.X + btnClear.Size.Width - txt.Location.X

            End If

        End Set
    End Property

    Public Property TxtReadOnly() As Boolean
        Get
            Return m_bReadOnly
        End Get
        Set(ByVal value As Boolean)
            m_bReadOnly = value
            Me.txt.ReadOnly = value
        End Set
    End Property

#Region "IDataGridViewEditingControl 成员"

    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As System.Windows.Forms.DataGridViewCellStyle) Implements System.Windows.Forms.IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        Me.Font = dataGridViewCellStyle.Font
        Me.ForeColor = dataGridViewCellStyle.ForeColor
        Me.BackColor = dataGridViewCellStyle.BackColor


        Me.txt.Font = dataGridViewCellStyle.Font
        Me.txt.ForeColor = dataGridViewCellStyle.ForeColor
        Me.txt.BackColor = dataGridViewCellStyle.BackColor

    End Sub

    Property EditingControlDataGridView() As System.Windows.Forms.DataGridView Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlDataGridView
        Get
            Return m_oDataGridView
        End Get
        Set(ByVal value As System.Windows.Forms.DataGridView)
            m_oDataGridView = value
        End Set
    End Property

    Property EditingControlFormattedValue() As Object Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            Return Me.txt.Text
        End Get
        Set(ByVal value As Object)
            Me.txt.Text = value.ToString
        End Set
    End Property

    Property EditingControlRowIndex() As Integer Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlRowIndex
        Get
            Return m_iRowIndex
        End Get
        Set(ByVal value As Integer)
            m_iRowIndex = value
        End Set
    End Property

    Property EditingControlValueChanged() As Boolean Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return m_bValueChanged
        End Get
        Set(ByVal value As Boolean)
            m_bValueChanged = value
        End Set
    End Property

    Function EditingControlWantsInputKey(ByVal keyData As System.Windows.Forms.Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlWantsInputKey
        ' Modifiers are masked off before matching. Key code 9 (Tab) stays with the editor. Home
        ' and End have empty branches, so they return False and go to the grid.
        Select Case keyData And Keys.KeyCode
            Case &H9
                Return True
            Case Keys.Home
            Case Keys.End
            Case Keys.Left
                ' Left goes to the grid only when the whole text is selected; otherwise the caret
                ' moves within txt.
                If Me.txt.SelectionLength = Me.txt.Text.Length Then

                    Return False
                Else
                    Return True
                End If

            Case Keys.Right

                Return True

            ' Delete empties the text box without marking the cell dirty; only Enter runs
            ' NotifyChange.
            Case Keys.Delete
                Me.txt.Text = ""
                Return True


            ' Enter first marks the cell dirty if the text changed, then returns False so the grid
            ' handles Enter itself.
            Case Keys.Enter
                NotifyChange()
                Return False

        End Select
        Return False
    End Function

    ReadOnly Property EditingPanelCursor() As System.Windows.Forms.Cursor Implements System.Windows.Forms.IDataGridViewEditingControl.EditingPanelCursor
        Get
            Return Cursors.IBeam
        End Get
    End Property

    Function GetEditingControlFormattedValue(ByVal context As System.Windows.Forms.DataGridViewDataErrorContexts) As Object Implements System.Windows.Forms.IDataGridViewEditingControl.GetEditingControlFormattedValue
        Return Me.txt.Text
    End Function

    Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements System.Windows.Forms.IDataGridViewEditingControl.PrepareEditingControlForEdit
        ' The text is reloaded from the grid's current cell rather than from the formatted value,
        ' then recorded as the baseline for NotifyChange.
        SetTxt()
        If selectAll Then
            Me.txt.SelectAll()
        End If
        m_sLastText = Me.txt.Text
    End Sub

    ReadOnly Property RepositionEditingControlOnValueChange() As Boolean Implements System.Windows.Forms.IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            Return False
        End Get
    End Property

#End Region

    Private Sub NotifyChange()

        ' If the text is unchanged, neither the flag nor the dirty state is touched, so pressing
        ' Enter without an edit does not mark the cell.
        If Me.txt.Text <> m_sLastText Then
            m_bValueChanged = True
            Me.m_oDataGridView.NotifyCurrentCellDirty(True)
        End If
    End Sub

    Private Sub btnPop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPop.Click
        ' Row and column come from the grid's current cell, not from EditingControlRowIndex.
        Dim egtPopup As BtnPopupEventArgs = New BtnPopupEventArgs
        egtPopup.RowIndex = Me.m_oDataGridView.CurrentCell.RowIndex
        egtPopup.ColumnIndex = Me.m_oDataGridView.CurrentCell.ColumnIndex
        RaiseEvent Popup(Me, egtPopup)
        ' Reload so that a value set by a Popup handler appears in txt.
        SetTxt()
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        RaiseEvent popClear(Me.m_oDataGridView.CurrentCell.RowIndex, Me.m_oDataGridView.CurrentCell.ColumnIndex)
        SetTxt()
    End Sub

    Private Sub SetTxt()
        ' A Nothing value becomes empty text; any other value uses its ToString.
        If Me.m_oDataGridView.CurrentCell.Value Is Nothing Then
            Me.txt.Text = ""
        Else
            Me.txt.Text = Me.m_oDataGridView.CurrentCell.Value.ToString
        End If

    End Sub
End Class

''' <summary>
''' Row and column of the cell whose pop-up button was clicked, sent with the Popup event.
''' </summary>
Public Class BtnPopupEventArgs
    Inherits EventArgs
    Dim m_iRowIndex As Integer
    Dim m_iColumnIndex As Integer
    Public Property RowIndex() As Integer
        Get
            Return m_iRowIndex
        End Get
        Set(ByVal value As Integer)
            m_iRowIndex = value
        End Set
    End Property
    Public Property ColumnIndex() As Integer
        Get
            Return m_iColumnIndex
        End Get
        Set(ByVal value As Integer)
            m_iColumnIndex = value
        End Set
    End Property
End Class
