''' <summary>
''' The editable drop-down of text/value pairs: MyNoEditCbo's items, ItemData, AddItem and AddRange
''' with the DropDown style, so the text can also be typed. Callers may set any DropDownStyle.
''' </summary>
<ToolboxBitmap(GetType(ComboBox))> Public Class MyCbo
    Inherits MyNoEditCbo

    Public Sub New()
        MyBase.New()
        DropDownStyle = ComboBoxStyle.DropDown
    End Sub
End Class
