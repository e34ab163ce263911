''' <summary>
''' 2019/02/25
''' </summary>
Public Interface ICAXCallerForExcel
    ''' <summary>
    '''  2018/02/25
    ''' </summary>
    ''' <param name="tables"></param>
    ''' <param name="localDb"></param>
    ''' <param name="errMsg"></param>
    ''' <returns></returns>
    Function RefreshTable(tables As String, localDb As String, ByRef errMsg As String) As Boolean
End Interface

''' <summary>
''' 2018/07/03
''' </summary>
Friend Interface _xlBook
    ''' <summary>
    ''' These mirror the members of ICesError, but _xlBook does not inherit ICesError, so a book
    ''' cannot be passed where an ICesError is expected.
    ''' </summary>
    ReadOnly Property ErrNumber() As Integer

    ReadOnly Property ErrDescription As String
    ''' <summary>
    ''' 2018/07/16 
    ''' </summary>
    ''' <returns></returns>
    Property FileFormat() As CESEnum_fileFormat
    ''' <summary>
    ''' 2018/07/16
    ''' </summary>
    ''' <returns></returns>
    ReadOnly Property BookType As CESEnum_BookType

    Property RtId As String
    Property RtName As String
    Property SheetNum As Integer
    ReadOnly Property FileName As String
    Property FullName As String
    Property IsNew As Boolean

    ''' <summary>
    ''' 2018/07/02 标识当前工作薄是否是新创建的（未来得及填写）
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property IsNewFile As Boolean
    ''' <summary>
    ''' 2018/08/22 激活单元格所在的工作表的Id号
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ActiveSheetId() As Integer
    ''' <summary>
    ''' 2018/08/22 获取激活格所在行列信息
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ActiveRng As XlRng
    ''' <summary>
    ''' 2018/09/04
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Changed As Boolean

    ReadOnly Property Tables() As ESRtTables

    ''' <summary>
    ''' 2018/09/19 是否需要恢复工作台
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property NeedRestoreWorkBench() As Boolean


    ''' <summary>
    ''' The range runs from r1,c1 to r2,c2 on sheet sheetId, and rtfId and rtfName come back ByRef.
    ''' The default style 0 matches no CESEnum_TabStyle member.
    ''' </summary>
    Function CheckCellInFld(sheetId As Integer, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, _
         ByRef rtfId As Integer, ByRef rtfName As String, Optional ByRef bt As CESEnum_BaseType = 0, _
         Optional ByRef style As CESEnum_TabStyle = 0) As Boolean


    ''' <summary>
    ''' xlOperator is typed Object, so implementers must cast or late-bind it, and a wrong type
    ''' shows up only at run time.
    ''' </summary>
    Sub Init(conn As String, xlOperator As Object)

End Interface
