' Keeps an editable filter combo, cboFilter, in step with this control's own item list so the user
' can type to narrow the choices. Each time cboFilter opens, the display texts of Me.Items are
' copied into cboItems and into cboFilter. While the list is open, each text change filters it by
' case-insensitive substring and resizes the native list window through user32 calls. On close, an
' exact case-insensitive match selects the matching item in this control; any other text is
' replaced by the current Me.Text. Filtering depends on the drop-down handler having filled
' cboItems first.
Imports System.Runtime.InteropServices
Imports MetroFramework.Controls

<ToolboxBitmap(GetType(ComboBox))> Public Class MyNoEditCboAllowFilter
    ''' <summary>
    ''' Holds the item texts in the same order as Me.Items, so an index found here can be used as
    ''' Me.SelectedIndex.
    ''' </summary>
    Private cboItems As List(Of String)

    ''' <summary>
    ''' These are SetWindowPos arguments: HWND_TOP is the insert-after handle, and SWP_NOMOVE keeps
    ''' the window's position while it is resized.
    ''' </summary>
    Private Const HWND_TOP As Integer = 0
    Private Const HWND_TOPMOST As Integer = -1
    Private Const HWND_NOTOPMOST As Integer = -2
    Private Const SWP_NOSIZE As Integer = 1
    Private Const SWP_NOMOVE As Integer = 2

    ''' <summary>
    ''' Requires pcbi.cbSize to be set before the call, which GetComboBoxListHandle does.
    ''' </summary>
    Private Declare Function GetComboBoxInfo Lib "user32" (ByVal hWnd As IntPtr, ByRef pcbi As COMBOBOXINFO) As Boolean
    Private Declare Function SetWindowPos Lib "user32" (ByVal hWnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    Private Declare Function GetWindowRect Lib "user32" (ByVal hWnd As Integer, ByRef lpRect As RECT) As Boolean

    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    Public Sub New()
        'init cboitems, control variable
        cboItems = New List(Of String)

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The list is opened only from the closed state, so the drop-down reload runs once per opening
    ''' and not on every click or keystroke.
    ''' </summary>
    Private Sub OpenFilterDropDown()
        If Not cboFilter.DroppedDown Then
            cboFilter.DroppedDown = True
        End If
    End Sub

    Private Sub cboFilter_Click(sender As Object, e As EventArgs) Handles cboFilter.Click
        OpenFilterDropDown()
    End Sub

    ''' <summary>
    ''' Any key other than Enter, Escape or Tab opens the list, so typing starts filtering at once.
    ''' </summary>
    Private Sub cboFilter_KeyUp(sender As Object, e As KeyEventArgs) Handles cboFilter.KeyUp
        If e.KeyCode <> Keys.Enter Then
            If e.KeyCode = Keys.Escape Then
                Return
            End If
            If e.KeyCode = Keys.Tab Then
                Return
            End If
            OpenFilterDropDown()
        End If
    End Sub

    ''' <summary>
    ''' Both lists are cleared first so that repeated openings do not duplicate entries. CboItem
    ''' entries contribute their Text, and other objects contribute ToString.
    ''' </summary>
    Private Sub cboFilter_DropDown(sender As Object, e As EventArgs) Handles cboFilter.DropDown
        cboItems.Clear()
        cboFilter.Items.Clear()
        For Each item As Object In Me.Items
            If TypeOf item Is CboItem Then
                cboItems.Add(CType(item, CboItem).Text)
            Else
                cboItems.Add(item.ToString())
            End If
        Next
        cboFilter.Items.AddRange(cboItems.ToArray())
    End Sub

    Private Sub MyNoEditCboAllowFilter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Me.SelectedIndexChanged
        cboFilter.Text = Me.Text
    End Sub

    ''' <summary>
    ''' Text set while the list is closed, such as by the selection handlers, is not filtered.
    ''' Example: with items "Apple", "Grape" and "Plum", typing "ap" leaves "Apple" and "Grape".
    ''' </summary>
    Private Sub cboFilter_TextChanged(sender As Object, e As EventArgs) Handles cboFilter.TextChanged
        If Not cboFilter.DroppedDown Then
            Return
        End If
        ' Clearing and refilling Items can move the caret, so it is saved here and put back at the
        ' end.
        Dim selStart As Integer = cboFilter.SelectionStart
        Dim listHandle As IntPtr
        Dim listHeight As Integer
        Dim filterText As String = cboFilter.Text.ToLower()
        cboFilter.Items.Clear()
        For Each itemText As String In cboItems
            If itemText.ToLower().IndexOf(filterText) > -1 Then
                cboFilter.Items.Add(itemText)
            End If
        Next
        ' For example, 3 matches × ItemHeight 15 gives a 45-pixel list, and no matches gives 0.
        listHeight = cboFilter.Items.Count * cboFilter.ItemHeight
        listHandle = GetComboBoxListHandle(cboFilter)
        If listHandle <> IntPtr.Zero Then
            Dim rc As RECT = New RECT()
            Dim comboTop As Integer = 0
            If GetWindowRect(CInt(cboFilter.Handle), rc) Then
                comboTop = rc.Top
            End If
            If GetWindowRect(CInt(listHandle), rc) Then
                ' If the list lies below the combo, it keeps its position and is only resized.
                ' Otherwise it opened above the combo and is moved so its bottom sits 1 pixel
                ' above: y = comboTop − listHeight − 1.
                If comboTop < rc.Top Then
                    SetWindowPos(CInt(listHandle), HWND_TOP, 0, 0, rc.Right - rc.Left, listHeight, SWP_NOMOVE)
                Else
                    SetWindowPos(CInt(listHandle), HWND_TOP, rc.Left, comboTop - listHeight - 1, rc.Right - rc.Left, listHeight, 0)
                End If
            End If
        End If
        cboFilter.SelectionStart = selStart
    End Sub

    ''' <summary>
    ''' Only a full-text match counts. Typing "apple" selects "Apple" by its cboItems position,
    ''' while partial text reverts to the current selection.
    ''' </summary>
    Private Sub cboFilter_DropDownClosed(sender As Object, e As EventArgs) Handles cboFilter.DropDownClosed
        If cboFilter.Items.Count = 0 Then
            cboFilter.Items.Add("")
        End If
        Dim filterText As String = cboFilter.Text.ToLower()
        For Each itemText As String In cboItems
            If String.Compare(itemText, filterText, True) = 0 Then
                cboFilter.Text = itemText
                Me.Text = itemText
                Me.SelectedIndex = cboItems.IndexOf(itemText)
                Return
            End If
        Next
        cboFilter.Text = Me.Text
        cboFilter.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns the native drop-down list window handle, or IntPtr.Zero when there is no combo or
    ''' handle or the call fails.
    ''' </summary>
    Private Function GetComboBoxListHandle(ByVal combo As ComboBox) As IntPtr
        If combo Is Nothing OrElse combo.Handle = IntPtr.Zero Then
            Return IntPtr.Zero
        End If
        Dim info As COMBOBOXINFO
        info = New COMBOBOXINFO()
        info.cbSize = Marshal.SizeOf(GetType(COMBOBOXINFO))
        If GetComboBoxInfo(combo.Handle, info) Then
            Return info.hwndList
        End If
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' The field order and types follow the Win32 COMBOBOXINFO layout that GetComboBoxInfo fills.
    ''' </summary>
    Public Structure COMBOBOXINFO
        Public cbSize As Integer
        Public rcItem As RECT
        Public rcButton As RECT
        Public stateButton As Integer
        Public hwndCombo As IntPtr
        Public hwndItem As IntPtr
        Public hwndList As IntPtr
    End Structure

    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

End Class
