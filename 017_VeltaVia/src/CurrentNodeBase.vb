' Holds the tree's current selection: the node's type and key, plus the selected item's key and
' name; construction runs the overridable Init, which marks BEmpty True.
Option Compare Text

Public Class CurrentNodeBase
    '当前结点的类型
    Friend Property NodType() As Integer
    '当前结点的主键
    Friend Property NodKey() As String
    '当前选中数据的主键
    Friend Property ItemKey() As String
    '当前选中数据的名称
    Friend Property ItemName() As String

    Friend Property BEmpty() As Boolean


    Sub New()
        Init()
    End Sub


    ''' <summary>
    ''' 初始化
    ''' </summary>
    ''' <remarks></remarks>
    Friend Overridable Sub Init()
        BEmpty = True
    End Sub

End Class
