' Declares shared value types, an error interface and enumerations used across the web project.
' The error interface exposes an error number, description, location and method, plus IsOk and
' HasError checks. The enumerations cover comparison operators, barcode kinds, the done-work
' display choice, the default window, and cell edit styles. colIndex is a serializable group of
' Integer fields, and nodeValue has the same shape as the tree entry used by the user-settings
' page.
Namespace ESWeb10
Public Structure PreviewImage
    Public Width As Integer
    Public Height As Integer
    Public src As String
End Structure
Public Structure WebServiceUser
    Public Name As String
    Public Password As String
End Structure
Public Interface ICesError
    ReadOnly Property ErrNumber() As Integer
    ReadOnly Property ErrDescription() As String
    ReadOnly Property Source() As String
    ReadOnly Property ErrType() As Integer
    ReadOnly Property ErrLocation() As String
    ReadOnly Property ErrMethodName() As String
    Function ToString() As String
    Function IsOk() As Boolean
    Function HasError() As Boolean
End Interface

End Namespace
Namespace ESWeb10.ESWeb10
#Region "importfile also in web side"

''' <summary>
''' opBetween, opNotNull and opNull have no single operator comment; opLike is marked as SQL LIKE.
''' </summary>
Public Enum CESEnum_CompOp
    opEqual = 1    '=
    opNotEqual = 2    '<>
    opGT = 3    '>
    opGE = 4    '>=
    opLT = 5    '<
    opLE = 6    '<=
    opBetween = 7
    opLike = 8  'like :SqlLike
    opNotNull = 9    'Not null
    opNull = 10
End Enum

Public Enum CESEnum_CodeType
    kQRCode = 1
    ''' <summary>
    ''' Members after kQRCode are not given values, so they take the next integers: kPDF417 is 2 and
    ''' kITF is 6.
    ''' </summary>
    kPDF417
    kDataMatrix
    kCode128
    kCode39
    kITF
End Enum

Public Enum CesEnum_ShowDoneWiType
    CesShowDoneWiAll = 0
    CesShowDoneWiNo = 1   '默认不显示已完成和已删除的工作
    CesShowDoneWiFilter = 2   '用户自己定义过滤条件
End Enum


Public Enum CESEnum_DefaultWin
    none = 0
    myWork = 1
    repFill = 2
    OpenTmp = 3
    newRep = 4
End Enum
''' <summary>
''' Negative values mark non-editable or hidden states; zero and above are input kinds.
''' </summary>
Public Enum editStyle
    DisplayNone = -5
    VisibitiHidden = -4
    hiddenV = -3
    cantEdit = -1 '可以推导出来、错误、只读
    textbox = 0 '文本输入框
    dropdown = 1 '受限下拉
    tree = 2 '受限树
    list = 3 '受限列表框
    [dynamic] = 4 '动态列
    k2dBarcodeUseTypeEncode = 5  '二维码编码
    k2dBarcodeUseTypeDecode = 6   '二维码解码
    sign = 7 '手绘签名
    infoCollection = 8 '信息采集
    ''' <summary>
    ''' These four are aliases: na is -1, hidden_num_cmt is -3, Node_Select is 2 and
    ''' MultSelectLinkSub is 3. A Select Case on them matches the earlier member too.
    ''' </summary>
    na = cantEdit
    hidden_num_cmt = hiddenV
    Node_Select = tree
    MultSelectLinkSub = list
    ''' <summary>
    ''' The numbering continues after infoCollection, which is 8.
    ''' </summary>
    clientCalc = 9
    clientCalcNew = 10
End Enum
''' <summary>
''' Each member is a plain Integer; the structure is marked serializable and carries no behaviour.
''' </summary>
<Serializable()> _
Public Structure colIndex
    Public rcId As Integer
    Public lstFiller As Integer
    Public wiId As Integer
    Public lockState As Integer
    Public dlDate As Integer
    Public state1 As Integer

    Public canUpdate As Integer
    Public CanDelete As Integer
    Public canExport As Integer
    Public canPrint As Integer
    Public isFirst As Integer

    Public noticeState As Integer
    Public canLock As Integer
    Public canUnlock As Integer
    Public lockDeleteState As Integer
    Public canWatchWfProc As Integer  '查看工作流历程
    Public canPrintDeal As Integer '打印在办
    Public canPrintRead As Integer '打印阅件
    Public read As Integer
    Public tId As Integer '报表模板id
    Public canReturn As Integer  '能否在工作流中撤回
    Public saveRetData As Integer  '能否保存退回报表处理人
End Structure

#End Region
''' <summary>
''' Has the same fields as sysUsersSet.nodeValue, but that page declares and uses its own nested
''' Public copy.
''' </summary>
Friend Structure nodeValue
    Public parent As String
    Public children() As String
    Public text As String
End Structure
End Namespace
