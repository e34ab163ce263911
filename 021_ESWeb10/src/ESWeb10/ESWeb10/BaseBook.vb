' Keeps one workbook's working state in memory: the template XML with its section roots, the
' nested cell-value array moArrV, the formula-cell index, the row and column lists, and the
' calculator built over them. One constructor restores all this from a session BookData, and the
' other parses a fresh template, applies open rules and fills the value array. Both constructors
' funnel into ParseTemplate, which fixes the order of setup: XML roots and formats first, then
' sheet info, the calculator, the tables and the formula cells. toSession writes the state back
' into BookData and FromSession reads it, so fields added to one usually need handling in the
' other.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports CLDBCommon
Imports ESEnumGlobal

Namespace ESWeb10.ESWeb10
 Partial Public Class BaseBook
    Public moDebug As New ESDebug
    ''' <summary>
    ''' Built in ParseTemplate from moStsRoot and passed to the calculator; moIfFormat below is
    ''' built the same way from moIfStsRoot.
    ''' </summary>
    Public moFormat As ESFormat

    Public moIfFormat As ESFormat

    ''' <summary>
    ''' Assigned by either constructor before any rule or pre-render step reads Visible, IsReadOnly
    ''' or LockFormula.
    ''' </summary>
    Private m_oBookProp As BookProp
    ''' <summary>
    ''' Indexed sheet, then row, then column; each cell is a Hashtable holding a format entry and a
    ''' value entry (see GetArrVValue). The calculator receives this reference in ParseTemplate, so
    ''' a replacement array must be in place before ParseTemplate runs.
    ''' </summary>
    Public moArrV As New ArrayList
    ''' <summary>
    ''' Set in ParseTemplate and used as the base for later node selections; toSession serializes
    ''' its OuterXml.
    ''' </summary>
    Public moTpRoot As XmlElement
    Public moTpRootOld As XmlElement '所有类型为3，4的表
    ''' <summary>
    ''' The roots from here on are selected in ParseTemplate from one shared container node under
    ''' moTpRoot.
    ''' </summary>
    Public moBkRoot As XmlElement
    Public moFsRoot As XmlElement
    Public moCsRoot As XmlElement
    Public moChartsRoot As XmlElement
    Public moCssNode As XmlElement
    Public moStsRoot As XmlElement
    ''' <summary>
    ''' Emptied with RemoveAll in ParseTemplate when the book is opened with noFormatConditions.
    ''' </summary>
    Public moFcsAllRoot As XmlElement
    Public moPicRoot As XmlElement
    Public moLinkRoot As XmlElement

    Public moIfStsRoot As XmlElement
    Public moDvsAllRoot As XmlElement
    Public moOptions As XmlElement

    '获取所有锁定项信息
    Public moLockAreaRoot As XmlElement

    ''' <summary>
    ''' Filled by LoadSheetInfo before the calculator is created, because the calculator takes it as
    ''' an argument.
    ''' </summary>
    Public moSheetInfo As ArrayList
    Public moRulesInputsRoot As XmlElement

    '需要计算的公式单元格，键为单元格地址，值为单元格所在在moArrV中的位置
    Public mhFormulaCells As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Its presence is the caching flag: CacheCellsChanged reads True only while this is not
    ''' Nothing.
    ''' </summary>
    Public mhResult As Hashtable

    Public moCalculator As ESCalculator
    '打印设置信息
    Public msPrintProp As String = ""
    Public msLockArea As String '锁定行列信息
    Public m_oRuleAgent As cRuleAgent
    '公式单元格地址
    Private m_hFormulaAddrs As New Dictionary(Of String, String)
    '隐藏行集合
    Public m_oRowsHidden As New ArrayList

    '所有非标准行行号的集合
    Public m_oRowsNotstd As New ArrayList
    '所有标准行的集合
    Public m_oRowsStd As New List(Of Integer)

    '隐藏列集合
    Public m_oColsHidden As New ArrayList

    '存放前台rptData中，有权限的字段,使用分号分隔
    Public m_sFldsHasAuth As String = Nothing

    ''' <summary>
    ''' Written by SetErrInfo in ResetTableSize and exposed through errNumber and ErrDescription.
    ''' </summary>
    Private m_oErr As ErrInfo
    Private m_oConn As connInfo
    Private m_oDba As IDBAccessor
    Private m_oPushResult As IPushResult
    ''' <summary>
    ''' Must be set before ParseTemplate runs, because ParseTemplate decides on it whether to clear
    ''' the format-condition root.
    ''' </summary>
    Private m_bNoFormatConditions As Boolean = False
    Private m_oSignRcs As ESSignRcInfos

    ''' <summary>
    ''' Restores a book from session data. The steps run in a fixed order: the connection comes
    ''' first because FromSession reads its login type, and the push result comes before FromSession
    ''' so the calculator gets it when ParseTemplate creates it.
    ''' </summary>
    Public Sub New(ByRef conn As ESEnumGlobal.ESSCHEMAGlobal.connInfo, ByRef bookData As ESEnumGlobal.ESSCHEMAGlobal.BookData, _
                   Optional ByVal pCacheCellsChanged As Boolean = False, Optional ByVal pushResult As IPushResult = Nothing, _
                       Optional noFormatConditions As Boolean = False)
        m_oConn = conn
        '20120209改造获取Dba2的方式
        m_oDba = DBHelper.CreateDba2Local(m_oConn.localDBKey, "")

        '是否需要缓存。如果需要缓存，则结果存放在hashtable中
        Me.CacheCellsChanged = pCacheCellsChanged
        m_bNoFormatConditions = noFormatConditions
        ' moCalculator is still Nothing at this point, so the push result only takes effect
        ' through m_oPushResult when ParseTemplate passes it to the new calculator.
        InitPushResult(pCacheCellsChanged, pushResult)
        '直接从重算的bookdata中获取数据，从session中取出数据
        FromSession(bookData)
        InitAfterLoad()
    End Sub

    Private m_bExpended As Boolean = False
    Public Property Expended() As Boolean
        Get
            Return m_bExpended
        End Get
        Set(value As Boolean)
            m_bExpended = value
        End Set
    End Property

    ''' <summary>
    ''' 初始化原先打开时内容
    ''' </summary>
    ''' <param name="tpRoot"></param>
    ''' <param name="conn"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal tpRoot As XmlElement, ByRef book As BookProp, ByRef conn As connInfo, _
                  Optional ByVal printProp As String = "", _
                  Optional ByVal inputsRoot As XmlElement = Nothing, Optional ByVal needExpand As Boolean = False, _
                  Optional ByVal ChangedFlds As String = "", Optional noFormatConditions As Boolean = False)

        ' Set before ParseTemplate for the same reason as in the session constructor.
        m_bNoFormatConditions = noFormatConditions
        m_oBookProp = book
        m_oConn = conn
        '20120209改造获取Dba2的方式
        m_oDba = DBHelper.CreateDba2Local(m_oConn.localDBKey, "")

        ' moTpRoot is only valid after this call, and the CSS node selection below depends on it.
        ParseTemplate(tpRoot)
        InitAfterLoad()
        Dim cssNode As XmlElement

        cssNode = moTpRoot.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21236))
        Dim sRule As String = ""

        ' sRule is handed in empty, and this call may fill it; if it comes back empty, the
        ' rule-apply block below is skipped.
        Rules.GetOpenDoRule_(m_oRuleQrys, m_oBookProp, cssNode, sRule, ChangedFlds)

        ' Normalizes Nothing to an empty string so msPrintProp never holds Nothing after this
        ' constructor.
        If printProp Is Nothing Then printProp = ""
        msPrintProp = printProp
        ' When no inputs root is given, whatever moRulesInputsRoot already holds is kept.
        If inputsRoot IsNot Nothing Then
            moRulesInputsRoot = inputsRoot
        End If
        ' Runs after the inputs root is stored and before any rule is applied, so the rule works
        ' on a filled value array.
        MakeArrV(ChangedFlds)
        '执行 预置在合计范围内的全部分析项
        If sRule.Length > 0 Then
            Dim ole As New Rules
            Dim bSuccess As Boolean
            ' One of two mode strings is chosen by BookProp.Visible, and the book itself is passed
            ' so the rule can act on it. A failure is raised with the Rules object's own error
            ' number and description.
            bSuccess = ole.Rule_Apply(IIf(m_oBookProp.Visible, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21244), UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21264)), sRule, , m_oConn, Nothing, Me)
            If bSuccess = False Then
                Err.Raise(ole.errNumber, , ole.errDesc)
            End If
        End If
    End Sub
    Private m_oRuleQrys As cRuleQrys
    Private m_oRuleInsDetails As cRuleInsDetails
    Public ReadOnly Property RuleInsDetails() As cRuleInsDetails
        Get
            Return m_oRuleInsDetails
        End Get
    End Property
    Public ReadOnly Property errNumber() As Integer
        Get
            '进行错误处理 20090805
            Return m_oErr.Number
        End Get
    End Property
    Public ReadOnly Property ErrDescription() As String
        Get
            '进行错误处理 20090805
            Return m_oErr.Description
        End Get
    End Property
    Public ReadOnly Property BookProp() As BookProp
        Get
            Return m_oBookProp
        End Get
    End Property

    Private m_oEsTables As ESRtTables
#Region "For向前兼容"
    ''' <summary>
    ''' 返回是否存在公式单元格
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NeedCalFormulas() As Boolean
        Get
            ' True once at least one formula cell has been registered, for example by
            ' LoadFormulaCells during ParseTemplate.
            Return mhFormulaCells.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' 数组，存放单元格数据信息
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ArrV() As ArrayList
        Get
            Return moArrV
        End Get
    End Property
#End Region
    Public Property SheetInfo() As ArrayList
        Get
            Return moSheetInfo
        End Get
        Set(ByVal val As ArrayList)
            moSheetInfo = val
        End Set
    End Property

    Private m_oTables As xlTables
    ''' <summary>
    ''' Built lazily: BuildTables is called when the backing field is Nothing, and EsTables below
    ''' does the same.
    ''' </summary>
    Public ReadOnly Property Tables() As xlTables
        Get
            If m_oTables Is Nothing Then
                BuildTables()
            End If
            Return m_oTables
        End Get
    End Property

    Public ReadOnly Property EsTables() As ESRtTables
        Get
            If m_oEsTables Is Nothing Then
                BuildTables()
            End If
            Return m_oEsTables
        End Get
    End Property

    Public Property CacheCellsChanged() As Boolean
        Get
            ' Derived from mhResult, and the setter always replaces it, so setting True again also
            ' discards cached results.
            Return Not mhResult Is Nothing
        End Get
        Set(ByVal value As Boolean)
            If value Then
                mhResult = New Hashtable
            Else
                mhResult = Nothing
            End If
        End Set
    End Property

    Public ReadOnly Property ArrVResult() As ArrayList
        Get
            ' Copies the cached values into a new list. It needs caching to be on, because
            ' otherwise mhResult is Nothing.
            Return New ArrayList(mhResult.Values)
        End Get
    End Property

#Region "Private函数"

    ''' <summary>
    ''' An explicit pushResult wins. With none given but caching on, an ESNotifyNothng is used, and
    ''' with neither, the current m_oPushResult is left unchanged. The choice is forwarded to the
    ''' calculator only if one exists.
    ''' </summary>
    Friend Sub InitPushResult(ByVal cacheCells As Boolean, ByVal pushResult As IPushResult)
        If Not pushResult Is Nothing Then
            m_oPushResult = pushResult
        ElseIf cacheCells Then
            m_oPushResult = New ESNotifyNothng
        End If

        '向Calculator中传入值
        If Not moCalculator Is Nothing Then
            moCalculator.PushResult = m_oPushResult
        End If
    End Sub

    ''' <summary>
    ''' 需要退出权限重算的字段ID列表
    ''' </summary>
    ''' <remarks></remarks>
    Private m_hExitAuthFlds As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Locates the cell node in moTsNode with a path built from the sheet, the row twice and the
    ''' column twice, then resolves the node's field-number attribute through Tables. It throws a
    ''' formatted message holding sh, r and c when either the node or the field is missing.
    ''' </summary>
    Public Function GetFldWithPosition(ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer) As xlField
        Dim oRslt As xlField = Nothing
        Dim oCellNode As XmlElement
        Dim iFld As Integer

        oCellNode = moTsNode.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21290) & sh & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21312) & r & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21338) & r & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21362) & c & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21386) & c & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21410))
        If oCellNode IsNot Nothing Then
            ' With Option Strict Off, the attribute string is converted to Integer implicitly, so
            ' a non-numeric value throws here.
            iFld = oCellNode.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21416))
            oRslt = Me.Tables.GetFld(iFld)
        End If
        If oRslt Is Nothing Then
            Throw New Exception(PubWeb.rmFunc(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21422), New String() {CStr(sh), CStr(r), CStr(c)}))
        End If
        Return oRslt
    End Function


    ''' <summary>
    ''' Walks moArrV as sheet, row, column and returns the cell's value entry. The format entry goes
    ''' back to the caller through the ByRef fmt.
    ''' </summary>
    Friend Function GetArrVValue(ByVal sheet As Integer, ByVal row As Long, ByVal col As Long, Optional ByRef fmt As String = "") As Object
        Dim oSht As Object = ArrV(sheet)
        Dim oRw As Object = oSht(row)
        Dim oCol As Hashtable = TryCast(oRw(col), Hashtable)
        fmt = oCol(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21486))
        Return oCol(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21496))
    End Function

    ''' <summary>
    ''' Resizes a table by first expanding at its far edge and then deleting from the target size.
    ''' For a time-style table with rows 5 to 10 and iCount 3, it expands at row 10 and then deletes
    ''' from row 8. Horizontal tables use columns in the same way, and Style_Other fails with error
    ''' info set.
    ''' </summary>
    Friend Function ResetTableSize(ByVal iTable As Integer, ByVal iCount As Integer) As Boolean
        Dim sNewR1 As Integer, sNewR2 As Integer
        Dim oTb As xlTable
        Dim oTs As XmlElement
        Dim sStyle As String

        ' Reads m_oTables directly rather than through Tables, so it relies on BuildTables having
        ' already run in ParseTemplate.
        oTb = Me.m_oTables.item(xlTable.GetTableKey(iTable))
        If oTb Is Nothing Then
            SetErrInfo(m_oErr, -1, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21502), UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21530))
            Return False
        End If
        sStyle = ""
        If oTb.Style = CESEnum_TabStyle.Style_Time Then
            sStyle = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21554)
            sNewR1 = oTb.rng.r2
            sNewR2 = oTb.rng.r1 + iCount
        ElseIf oTb.Style = CESEnum_TabStyle.Style_Hor Then
            sStyle = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21560)
            sNewR1 = oTb.rng.c2
            sNewR2 = oTb.rng.c1 + iCount
        ElseIf oTb.Style = CESEnum_TabStyle.Style_Other Then
            SetErrInfo(m_oErr, -1, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21566), UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21594))
            Return False
        End If
        oTs = moTsNode.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21618) & iTable & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21634))

        Me.expandForm(sStyle, 1, sNewR1, oTs, True, False)

        ' Clears cached changed-cell results between the expand and the delete steps.
        If mhResult IsNot Nothing Then mhResult.Clear()

        Me.delRC(sStyle, 1, sNewR2, oTb(1), 0, 0, 0, False)
        Return True
    End Function

    ''' <summary>
    ''' Parses the template string into a new document and hands its root to ParseTemplate, which
    ''' assigns moTpRoot again itself.
    ''' </summary>
    Public Sub loadXml(ByVal sTp As String)
        Dim oTpDom As New XmlDocument
        oTpDom.LoadXml(sTp)
        moTpRoot = oTpDom.DocumentElement
        ParseTemplate(moTpRoot)
    End Sub

    ''' <summary>
    ''' Sets moTsNode and the section roots, which depend on the container node existing. It then
    ''' builds the formats, and after them sheet info, because the calculator needs both. Tables and
    ''' formula cells come last.
    ''' </summary>
    Private Sub ParseTemplate(ByRef tpRoot As XmlElement)
        moTpRoot = tpRoot
        moTsNode = moTpRoot.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21642))
        Dim oXNd As XmlNode = moTpRoot.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21650))
        moCsRoot = oXNd.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21674))
        moFsRoot = oXNd.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21682))
        moChartsRoot = oXNd.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21690))
        moCssNode = oXNd.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21706))
        moStsRoot = oXNd.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21716))
        moIfStsRoot = oXNd.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21726))
        moFormat = New ESFormat(moStsRoot)
        moIfFormat = New ESFormat(moIfStsRoot)
        moBkRoot = oXNd.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21740))
        moFcsAllRoot = oXNd.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21748))
        If m_bNoFormatConditions Then
            Me.moFcsAllRoot.RemoveAll()
        End If
        moDvsAllRoot = oXNd.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21764))
        moOptions = oXNd.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(21780))
        oXNd = Nothing
        LoadSheetInfo()
        moCalculator = New ESCalculator(tpRoot, moArrV, moFormat, moIfFormat, Me.moSheetInfo, m_oPushResult)
        BuildTables()
        LoadFormulaCells()
    End Sub
    Public Sub toSession(ByRef thisBookData As BookData)
        ' Only the template, lock area and print settings are encrypted; input variables are
        ' stored as plain XML, and the arrays and calculator are stored as the same object
        ' references.
        thisBookData.TpXml = PubWeb.Encrypt(moTpRoot.OuterXml, PubWeb.esSec_op.Tpxml)

        ' Lock area and print settings are written only when they are non-empty, so an empty value
        ' leaves the BookData field as it was.
        If msLockArea IsNot Nothing AndAlso msLockArea.Length > 0 Then
            thisBookData.LockArea = PubWeb.Encrypt(msLockArea, PubWeb.esSec_op.LockAreaXml)
        End If

        If msPrintProp IsNot Nothing AndAlso msPrintProp.Length > 0 Then
            thisBookData.printProp = PubWeb.Encrypt(msPrintProp, PubWeb.esSec_op.printXml)
        End If

        If Not moRulesInputsRoot Is Nothing Then
            thisBookData.InputVars = moRulesInputsRoot.OuterXml
        End If


        thisBookData.thisBook = m_oBookProp

        thisBookData.ArrV = moArrV

        thisBookData.rowsHidden = m_oRowsHidden
        thisBookData.rowsNotStd = m_oRowsNotstd
        thisBookData.rowsStd = m_oRowsStd
        thisBookData.colsHidden = m_oColsHidden

        thisBookData.signRcs = m_oSignRcs

        thisBookData.Calculator = moCalculator
        thisBookData.FldsHasAuth = m_sFldsHasAuth
    End Sub

    Private Sub FromSession(ByRef data As BookData)
        Dim sTpxml As String
        ' The template is decrypted here but parsed only at the end, after moArrV has been
        ' replaced, so the new calculator gets the restored array.
        sTpxml = PubWeb.Decrypt(data.TpXml, PubWeb.esSec_op.Tpxml)
        m_oBookProp = data.thisBook

        m_oRowsHidden = data.rowsHidden
        m_oRowsNotstd = data.rowsNotStd
        m_oRowsStd = data.rowsStd
        m_oColsHidden = data.colsHidden

        m_oSignRcs = data.signRcs
        m_sFldsHasAuth = data.FldsHasAuth

        ' Print settings are restored only for DLFX logins with a non-empty decrypted value.
        ' Because And is used here, both operands are always evaluated.
        If Not data.printProp Is Nothing And m_oConn.loginType = CESEnum_LoginType.DLFX Then
            Dim sPrint As String = PubWeb.Decrypt(data.printProp, PubWeb.esSec_op.printXml)
            If sPrint.Length > 0 Then
                msPrintProp = sPrint
            End If
        End If

        '重算的时候复制过来的arrv
        If data.ArrV IsNot Nothing Then moArrV = data.ArrV
        ' Input variables are parsed into a new document of their own, and its root becomes
        ' moRulesInputsRoot.
        If data.InputVars IsNot Nothing AndAlso data.InputVars.Length > 0 Then
            '输入变量信息
            Dim oRulesDom As New XmlDocument
            oRulesDom.LoadXml(data.InputVars)
            moRulesInputsRoot = oRulesDom.DocumentElement
        End If
        loadXml(sTpxml)
    End Sub

    ''' <summary>
    ''' Does nothing for hidden books. Formula locking needs an editable book with LockFormula set,
    ''' and hidden-row registration needs only an editable book.
    ''' </summary>
    Public Sub MakeArrv_PreRender()
        If m_oBookProp.Visible = False Then Exit Sub
        PrepareRows()

        If m_oBookProp.IsReadOnly = False AndAlso m_oBookProp.LockFormula Then
            LockFormulaCells()
        End If

        If m_oBookProp.IsReadOnly = False Then
            RegHidedRowToArrV()
        End If
    End Sub

    ''' <summary>
    ''' 生成并转换Arrv
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeArrV(Optional changedFlds As String = "") As ArrayList
        ' InitArrV must run before FillArrV; the changed-field list is passed only to the fill
        ' step.
        InitArrV()
        FillArrV(changedFlds)
        Return moArrV
    End Function

#End Region
#Region "选择初始 InitialArrayList"
    Private Const c_iSelInit1 As Integer = 0
#End Region
#Region "选择初始 InitialArrayList"
    Private Const c_iSelInit2 As Integer = 0
#End Region
#Region "选择初始 InitialArrayList"
    Private Const c_iSelInit3 As Integer = 0
#End Region
#Region "proces"
    ''' <summary>
    ''' Fixed row heights kept as CSS pixel strings.
    ''' </summary>
    Private Const c_sRowHeight22 = "22px"
    Private Const c_sRowHeight38 = "38px"
#End Region
    ''' <summary>
    ''' 不可参加公式重算的单元格的信息
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oNoCalCells As NoCalCellsInfo

#Region "选择初始 InitialArrayList"
    Private Const c_iSelInit0 As Integer = 0
#End Region

End Class
End Namespace
