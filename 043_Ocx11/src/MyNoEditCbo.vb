Imports MetroFramework.Controls

''' <summary>
''' Read-only drop-down of text/value pairs. The designer sets the DropDownList style. DisplayMember
''' and ValueMember point at members named "text" and "item" on each entry.
''' </summary>
<ToolboxBitmap(GetType(ComboBox))> Public Class MyNoEditCbo

    ''' <summary>
    ''' Pixels per width unit from CalculateStringLen. For example, a 20-unit text widens the list
    ''' to 140 pixels.
    ''' </summary>
    Private Const CHAR_WIDTH As Integer = 7

    Public Sub New()
        InitializeComponent()
        MyBase.Name = "MyMetroCbo"
        MyBase.DisplayMember = "text"
        MyBase.ValueMember = "item"
        ' This sets only the shadowed flag. Here autosizing means widening DropDownWidth to fit
        ' item text, not resizing the control itself.
        AutoSize = True
 
    End Sub

    Private myAutoSize As Boolean 'must use my own autosize because original autosize doen't work well
    ''' <summary>
    ''' This shadows rather than overrides, so code holding this control as a base type reads the
    ''' base AutoSize instead.
    ''' </summary>
    Public Shadows Property AutoSize() As Boolean
        Get
            Return myAutoSize
        End Get
        Set(ByVal value As Boolean)
            myAutoSize = value
        End Set
    End Property

    '--------------------------------- set items ---------------------------------------
    ''' <summary>
    ''' Set items to the combobox
    ''' </summary>
    ''' <param name="defaultVal">set default Value to item considered</param>
    Public Overloads Sub SetItems(ByVal itemText() As String, Optional ByVal defaultVal As String = "")
        ' Items are added with sizing off, so the SetItems overloads never widen the list.
        Call Clear()
        Dim selectedIdx As Integer = 0
        For i As Integer = 0 To itemText.Length - 1
            Call AddItem(itemText(i), itemText(i), False)
            ' With no match, selectedIdx stays 0 and the first item is selected. With duplicates,
            ' the last match wins.
            If String.Compare(itemText(i).Trim, defaultVal.Trim) = 0 Then
                selectedIdx = i
            End If
        Next
        If MyBase.Items.Count > 0 Then MyBase.SelectedIndex = selectedIdx
    End Sub

    ''' <summary>
    ''' Set items to the combobox
    ''' </summary>
    ''' <param name="itemData">data value of item</param>
    ''' <param name="itemText">text value of item</param>
    ''' <param name="defaultVal">set default Value to item considered</param>
    Public Overloads Sub SetItems(ByVal itemData() As String, ByVal itemText() As String, Optional ByVal defaultVal As String = "")
        Call Clear()
        Dim selectedIdx As Integer = 0
        For i As Integer = 0 To itemData.Length - 1
            Call AddItem(itemData(i), itemText(i), False)
            ' The default is matched against the data value, not the display text.
            If String.Compare(itemData(i).Trim, defaultVal.Trim) = 0 Then
                selectedIdx = i
            End If
        Next
        If MyBase.Items.Count > 0 Then MyBase.SelectedIndex = selectedIdx
    End Sub

    ''' <summary>
    ''' Set the item to the ComboBox
    ''' </summary>
    ''' <param name="itemList">[itemData]:[itemText]</param>
    Public Overloads Sub SetItems(ByVal itemList As String, Optional ByVal defaultVal As String = "")
        Call Clear()
        Dim selectedIdx As Integer = 0
        ' Format is "a:Alpha,b:Beta". An entry without a colon shows its key as text. Keys are
        ' stored untrimmed; only the default comparison trims.
        Dim item As String() = itemList.Split(",")
        For i As Integer = 0 To item.Length - 1
            Dim keyValue As String() = item(i).Split(":")
            If keyValue.Length = 2 Then
                Call AddItem(keyValue(0), keyValue(1), False)
            ElseIf keyValue.Length = 1 Then
                Call AddItem(keyValue(0), "", False)
            End If
            If String.Compare(keyValue(0).Trim, defaultVal.Trim) = 0 Then
                selectedIdx = i
            End If
        Next
        MyBase.SelectedIndex = selectedIdx
    End Sub


    ''' <summary>
    ''' items is a 2-D array with one column per entry: row 0 holds the values, row 1 the texts. An
    ''' empty text falls back to the value.
    ''' </summary>
    Public Sub AddRange(items As System.Array)
        If Not IsArray(items) Then
            Return
        End If
        Dim defaultWidth As Integer
        Dim maxContentWidth As Integer
        If myAutoSize Then
            defaultWidth = MyBase.DropDownWidth
            maxContentWidth = 0
        End If
        ' The second dimension counts the entries.
        For i As Integer = 0 To UBound(items, 2)
            Dim itemText As String = items(1, i).ToString
            If itemText = String.Empty Then
                itemText = items(0, i).ToString
            End If
            AddItem(items(0, i), itemText, False)
            If myAutoSize Then
                Dim Item As Integer = CalculateStringLen(itemText)
                If Item > maxContentWidth Then
                    maxContentWidth = Item
                End If
            End If
        Next

        If myAutoSize Then
            ' The widest text is measured once after the loop. For example, 30 units gives 210
            ' pixels, applied only if wider than the current list. The list never shrinks.
            maxContentWidth = maxContentWidth * CHAR_WIDTH
            If maxContentWidth > defaultWidth Then
                MyBase.DropDownWidth = maxContentWidth
            End If
        End If
    End Sub

    ''' <summary>
    ''' Add item to the list
    ''' </summary>
    ''' <remarks>If sing ,then same string to display and value</remarks>
    Public Shadows Function AddItem(ByVal Item As Object, Optional ByVal Text As String = "", Optional sizing As Boolean = True) As Integer
        Dim defaultWidth As Integer

        ' The list only ever grows. Clear and removal leave DropDownWidth as it is.
        If myAutoSize And sizing Then
            defaultWidth = MyBase.DropDownWidth
        End If

        Dim itemTxt As String
        If Text = String.Empty Then
            itemTxt = Item.ToString
        Else
            itemTxt = Text
        End If
        AddItem = MyBase.Items.Add(New CboItem(itemTxt, Item))

        If myAutoSize And sizing Then
            Dim contentWidth As Integer
            contentWidth = CalculateStringLen(itemTxt)
            contentWidth = contentWidth * CHAR_WIDTH
            If contentWidth > defaultWidth Then
                MyBase.DropDownWidth = contentWidth
            End If
        End If
    End Function

    ''' <summary>
    ''' Calculate the length of the string. Chinese alphabet are counted as 2 byte
    ''' </summary>
    ''' <param name="str">the string need to calculate</param>
    ''' <returns>Length in integer</returns>
    ''' <remarks>Chinese alphabet value is 19968 - 40891</remarks>
    Private Shared Function CalculateStringLen(ByVal str As String) As Integer
        'string.length is not accurate, use chinese value 19968-40891, set the normal length as one, chinese caracters length is 2 
        If str = String.Empty Then
            Return 0
        End If
        Dim strLen As Integer = 0
        For Each word As Char In str.ToCharArray
            ' Each char in this range counts 2 and every other char counts 1. For example, "ab"
            ' plus two such characters gives 6.
            If Convert.ToInt32(word) >= 19968 AndAlso Convert.ToInt32(word) <= 40891 Then
                strLen += 2
            Else
                strLen += 1
            End If
        Next
        Return strLen

    End Function

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Getter returns the selected entry's value, or Nothing with no selection. Setter selects the
    ''' first entry whose value compares equal; with no match the selection is left unchanged.
    ''' </summary>
    Public Property ItemData() As Object
        Get
            If MyBase.SelectedIndex <> -1 Then
                Return MyBase.SelectedItem.item
            End If
            Return Nothing
        End Get
        Set(ByVal value As Object)
            For i As Integer = 0 To MyBase.Items.Count - 1
                If MyBase.Items(i).item = value Then
                    MyBase.SelectedIndex = i
                    Exit For
                End If
            Next

        End Set
    End Property
    Public Overrides Property SelectedIndex As Integer
        Get
            Return MyBase.SelectedIndex
        End Get
        Set(ByVal value As Integer)
            MyBase.SelectedIndex = value
        End Set
    End Property
    ''' <summary>
    ''' Clear All item in collection
    ''' </summary>
    Public Shadows Sub Clear()
        MyBase.Items.Clear()
    End Sub

    ''' <summary>
    ''' remove the item determined by value
    ''' </summary>
    Public Shadows Sub RemoveItem(ByVal value As Object)
        ' Only the first matching entry is removed.
        For i As Integer = 0 To MyBase.Items.Count - 1
            If MyBase.Items(i).item = value Then
                MyBase.Items.RemoveAt(i)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Remove the item in index 
    ''' </summary>
    Public Shadows Sub RemoveIndex(ByVal index As Integer)
        ' -1 (no selection) is ignored. Any other index goes straight to RemoveAt.
        If index = -1 Then Exit Sub
        MyBase.Items.RemoveAt(index)
    End Sub
End Class
