''' <summary>
''' The kinds of node in the data trees (to-do, done, folders, templates by right, queries, views, notices …).
''' </summary>
Public Enum CESEnum_DataTvType
    Unknown = 0
    TodoRoot
    Todo
    DoneRoot
    Done
    Hanging
    Folder
    DataFolder
    FilterFolder
    Tmp
    TmpRW
    TmpRWC
    TmpRO
    TmpWO
    TmpWord
    Qry
    View
    RecentUse
    Navagition
    NoticeRoot
    Notice
    TmpNotice
    ValidNotice
    ExpiredNotice
    DashBoard
    DlgTreeAttrs
End Enum

''' <summary>
''' What a data tree node's key stands for: its real node type, the table (template) id and the filters.
''' </summary>
Public Class dataStateSet
    Public RealType As CESEnum_DataTvType
    Public RtId As String = ""
    Public Filter As String = ""
    Public DataFilter As String = ""
End Class

''' <summary>
''' The neighbour of a cell; ES_NullCell is none.
''' </summary>
Public Enum CESEnum_DirectionEnum
    ES_NullCell = 0
    ES_Left
    ES_Right
    ES_Up
    ES_Down
End Enum

''' <summary>
''' A paper of the print properties: its number, name, size and the unit of the size.
''' </summary>
Public Class typePaperInfo
    Public PaperNo As Integer
    Public paperName As String = ""
    Public PaperWidth As Single
    Public PaperHeight As Single
    Public PaperSizeUnit As Short
End Class
