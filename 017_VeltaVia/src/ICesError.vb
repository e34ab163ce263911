''' <summary>
''' 2018/06/22 统一Cld之类，之后难以拆分
''' </summary>
''' <remarks></remarks>
Public Interface ICesError
    ReadOnly Property ErrNumber() As Integer

    ReadOnly Property ErrDescription As String
    ''' <summary>
    ''' 2018/08/19
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Source() As String

    ''' <summary>
    ''' ErrType is a plain Integer, so no enum limits its values.
    ''' </summary>
    ReadOnly Property ErrType As Integer
    ''' <summary>
    ''' 2019/03/04
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ErrLocation As String
    ''' <summary>
    ''' 2018/10/18
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ErrMethodName As String

    ''' <summary>
    ''' 2018/06/22 立即获取所有错误
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ToString() As String


    ''' <summary>
    ''' IsOk and HasError are declared separately, and nothing here forces IsOk to equal Not
    ''' HasError, so each implementer must keep them in step.
    ''' </summary>
    Function IsOk() As Boolean


    Function HasError() As Boolean

End Interface
