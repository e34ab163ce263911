' Holds one serializable set of display settings as a value type. It pairs a server and database
' name with two parallel groups of colour, font, height and text-decoration settings. It also has
' colours for selected, hovered and unfocused states, two extra colours with an integer flag, and
' a page size. Because it is a structure, assigning it copies every field.
Option Explicit On
Option Strict On
Namespace ESWeb10.ESWeb10.inc
    <Serializable()> _
    Public Structure styleInfo
        ''' <summary>
        ''' These two strings tie the style set to a server and database name; nothing here checks
        ''' them.
        ''' </summary>
        Public Server_style As String
        Public DBName_style As String
        ''' <summary>
        ''' The th-prefixed fields and the H-prefixed fields below form two matching groups:
        ''' background colour, font colour, font name, font size and height.
        ''' </summary>
        Public thBgColor As String  '颜色
        Public thbgFontColor As String
        Public thbgFontName As String
        Public thbgFontSize As Integer
        Public theight As Integer '高度
        ''' <summary>
        ''' Decoration and alignment switches are Integers rather than Booleans; the values they
        ''' take are set by the code that fills this structure.
        ''' </summary>
        Public setBold As Integer  '加粗
        Public setItalic As Integer '倾斜
        Public setOverline As Integer '上划线
        Public setUnderline As Integer  '下划线
        Public setStrikeout As Integer  '删除的中横线
        Public setClrj As Integer  '水平居中
        ''' <summary>
        ''' The second group repeats the first and adds setHWeight.
        ''' </summary>
        Public HbgColor As String  '颜色
        Public HbgFontColor As String
        Public HbgFontName As String
        Public HbgFontSize As Integer
        Public Htheight As Integer
        Public setHBold As Integer  '加粗
        Public setHItalic As Integer '倾斜
        Public setHOverline As Integer '上划线
        Public setHUnderline As Integer  '下划线
        Public setHStrikeout As Integer  '删除的中横线
        Public setHClrj As Integer  '水平居中
        Public setHWeight As Integer  '粗体
        Public thselBgColor As String '选中的节点背景色
        Public thoverColor As String '鼠标覆盖时的背景色
        Public thoutColor As String '丢掉焦点时的背景色
        Public turnColor1 As String
        Public turnColor2 As String
        Public turnflag As Int32

        ''' <summary>
        ''' Page size is kept with the style settings, so a copy of the structure carries it along.
        ''' </summary>
        Public pageSize As Int32
    End Structure
End Namespace
