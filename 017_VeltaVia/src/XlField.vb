Option Compare Text
Option Explicit On
Option Strict On

<Serializable()> _
Public Class XlField
    Public fldId As Int32
    Public FldName As String
    Public LocalName As String
    Public sheetId As Int32
    Public headMark As Int32
    ''' <summary>
    ''' This field and the other NonSerialized members are not restored on deserialization. They
    ''' come back as 0 or Nothing and must be filled in again before use.
    ''' </summary>
    <NonSerialized()> Public CtlType As CESxlEnum_ctlType
    Public stdName As String
    Public notNull As Boolean
    Public notNullPrompt As String
    Public l As Integer
    Public isLock As Boolean '只读，还是可编辑
    Public lockeFormulaDone As Boolean '只读时的编辑方式 false表示否
    Public isHidden As Boolean '是否隐藏
    Public linkRtId As String '联动的 Ref表，单据表，界面表，RT表
    Public linkRtName As String
    Public linkUrl As String '联动的URL串，
    Public linkPara As String '联动引用的参数
    '配置后，自动进行数值面板操作，并直接引用到其它表
    Public linkEditMode As Int32 '联动填充的方式，可以是填自己，直接引用，也可以是引用到别的Excel文件。
    ''' <summary>
    ''' 若为文件联动是否同时处理同文件其它关联单元格
    ''' </summary>
    ''' <remarks>false 不同时联动，true 同时触发联动</remarks>
    Public LinkIgnoreFill As Boolean
    ''' <summary>
    ''' 联动是否判断可见性
    ''' </summary>
    ''' <remarks>true 判断， false 不判断</remarks>
    Public LinkCheckAuth As Boolean
    Public triggerRule As String '包含列，触发规则表达式
    Public linkRtSql As String
    Public linkRtAciU As Int32
    Public linkRtAciC As Int32
    Public stdObject As Object
    Public TreeSeparateFill As Boolean
    Public StdFilter As String
    Public StdFilterSpec As String
    Public StdMia As Boolean
    Public ListFill As String
    Public NoClear As Boolean
    Public isMerge As Boolean
    Public MergeDependFld As Integer
    Public multiSel As Boolean
    ''' <summary>
    ''' 表示根节点
    ''' </summary>
    Public Parent As Object
    Public FldSpecial As Boolean '是否特殊字段，特殊字段的值不能覆盖普通字段的值，只能引用。
    Public listGrpSpec As String
    ''' <summary>
    ''' 联动时，若未匹配上是否将该字段置空
    ''' </summary>
    Public filterNoMatch As Boolean
    Public treeRtnType As Integer
    Public isUrl As Boolean
    Public CheckDescendant As Boolean
    Public opCondSpec As String
    Public notNullCondSpec As String
    Public notNullCondDistinct As Boolean
    Public fillPrompt As String
    Public LinkSaveOriCase As Boolean
    Public LinkCloseOriCase As Boolean
    Public SortByNode As Boolean
    Public AutoCompress As Boolean
    Public HasDD As Boolean = False
    Public IgnoreChar As String
    Public DateAutoPopup As Boolean
    <NonSerialized()> _
    Public PropBinds As ESRtFldPropBinds
    ''' <summary>
    ''' Rng0 and Rng are separate objects, so changing one range never moves the other.
    ''' </summary>
    Private m_oRng0 As XlRng '联动区域：包括事件字段、事件字段依赖列、若为关联字段则还需包括联动字段
    Private m_oRng As XlRng  '列区域，它只是一个用于联动的列范围，不表示行与列之间的关系

    Public Property Rng0() As XlRng
        Get
            Return m_oRng0
        End Get
        Set(ByVal value As XlRng)
            m_oRng0 = value
        End Set
    End Property
    Public Property Rng() As XlRng
        Get
            Return m_oRng
        End Get
        Set(ByVal value As XlRng)
            m_oRng = value
        End Set
    End Property
    ''' <summary>
    ''' A new field starts with Status set to True.
    ''' </summary>
    Private m_bStatus As Boolean = True
    Public Property Status() As Boolean
        Get
            Return m_bStatus
        End Get
        Set(ByVal value As Boolean)
            m_bStatus = value
        End Set
    End Property
    Public triggerAutoId As String
    Public triggerBarcode As String
    Public is2dBarcode As Boolean
    Public fld2dBarcodeType As Integer
    Public triggerSign As String
    Public isSignature As Boolean
    Public InputFingerPrint As Boolean
    Public RtnOnFpMatched As String
    ''' <summary>
    ''' 1.不敏感 0.敏感
    ''' </summary>
    Public RtnOnFpMatchFail As String
    ''' <summary>
    ''' 确定指纹匹配源的Rt，目前为简单方式的转单
    ''' </summary>
    Public RtfIdForFpMatch As Integer
    Public fpTmpSource As Long
    Public fpTmpTable As Long
    Public fpTmpFld As Long
    ''' <summary>
    ''' 指定要显示的字段（联动其他单据时用到）
    ''' </summary>
    Public ShowFld As Long
    Public OpCondSpecLinkRt As String
    Public FileSizeLimit As String '文件大小限制
    Public FileExt As String '文件格式限制
    Public TimeFmt As CESEnum_TimeFmt
    Public BaseType As CESEnum_BaseType
    ''' <summary>
    ''' 显示填单日期
    ''' </summary>
    Public ShowFillDate As Boolean = True
    Public IsMulti As Boolean
    <NonSerialized()> Public LinkType As Enum_LinkType
    <NonSerialized()> Public StdType As CESEnum_StdType
    <NonSerialized()> Public m_oFldStdList As ESRtFldStds
    <NonSerialized()> Public m_oFldIdBinds As ESRtFldStdBindList

    ''' <summary>
    ''' 指纹匹配后的返回动作
    ''' </summary>
    <NonSerialized()> Public RtnTypeOnFpMatched As CESEnum_RtnTypeOnFpMatched
    ''' <summary>
    ''' 指纹匹配范围
    ''' </summary>
    <NonSerialized()> Public ScopeOfFpMatch As CESEnum_ScopeOfFpMatch
    ''' <summary>
    ''' 指纹匹配更新字段含义
    ''' </summary>
    <NonSerialized()> Public FldMeanForFpMatch As CESEnum_FldMeanForFpMatch
    ''' <summary>
    ''' 1.文件 2.流程表指标 3.单据表|界面表 4.指标
    ''' </summary>
    <NonSerialized()> Public m_oFldLinks As ESRtFldLinks
    <NonSerialized()> Public locType As CESEnum_LocType

    ''' <summary>
    ''' Both ranges are created here so Rng and Rng0 are never Nothing on a newly built field.
    ''' </summary>
    Public Sub New()
        Me.m_oRng0 = New XlRng
        Me.m_oRng = New XlRng
    End Sub
    ''' <summary>
    ''' Both ranges get identical bounds and take the current sheetId, so set sheetId before calling
    ''' this.
    ''' </summary>
    Public Sub InitRng(ByVal r1_ As Integer, ByVal c1_ As Integer, ByVal r2_ As Integer, ByVal c2_ As Integer)
        Me.m_oRng0.SetRng(r1_, c1_, r2_, c2_, Me.sheetId)
        Me.m_oRng.SetRng(r1_, c1_, r2_, c2_, Me.sheetId)
    End Sub
End Class
