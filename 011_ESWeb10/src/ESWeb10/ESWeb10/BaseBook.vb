' Builds a server-side workbook from a template XML, either from a supplied template root or by
' restoring encrypted session data. Both paths go through loadRoot, which caches the "ts" node and
' the WebContent child nodes. It then builds the two formats and the per-sheet info, creates the
' ESCalculator over moArrV, and loads tables and row and column info. The template constructor
' fetches the open rules before MakeArrv and applies them afterwards. toSession and fmSession
' mirror each other: one stores the template, array and row state into BookData, and the other
' reads them back before reparsing the template.
Imports Utility
Imports ESCal3
Imports ESWeb10.PubWeb
Imports ESWeb10.Rules
Imports System.Xml
Imports EesNfs
Imports ESBasic
Imports ESBasic.ObjectExtention
Imports ESBasic.Global
Imports CLDBCommon
Imports Spire.Xls
Imports ESCalCln                    '_LOG_REASON_CODE
Imports ESBasic.ADO

Imports ESCalCln10
Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook
    Public moDebug As New ESDebug

    Private Const cstRows As Integer = 0
    Private Const cstCols As Integer = 0
    Private Const cstWidthExcursion = 0
    Private Const cstHeightExcursion = 0
    Private Const cstHeaderHeight = "22px" '表头行高

    ''' <summary>
    ''' Holds the error number and description returned by errNumber and ErrDescription; RemoveData
    ''' fills it through assignErr before returning False.
    ''' </summary>
    Private m_err As ErrInfo
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Private thisBook As BookProp
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Private thisConn As connInfo
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public moFormat As ESFormat
#End If
    ''' <summary>
    ''' Built in loadRoot from the ifsts node, separately from moFormat, which is built from sts.
    ''' </summary>
    Public moIfFormat As ESFormat

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public moArrV As New ArrayList
#End If
    Public moTpRoot As XmlElement
    Public moTpRootOld As XmlElement
    ''' <summary>
    ''' The bk node; each of its children is one sheet, walked in order by MakeSheetInfo.
    ''' </summary>
    Public moBkRoot As XmlElement
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public moTsNode As XmlElement
#End If
    ''' <summary>
    ''' The fs node; GetParmasRng searches its pc descendants and returns zeros when it is missing
    ''' or empty.
    ''' </summary>
    Public moFsRoot As XmlElement
    ''' <summary>
    ''' The cs node; GetMaxRngOfMerged expects one cssh child per sheet number.
    ''' </summary>
    Public moCsRoot As XmlElement
    Public moChartsRoot As XmlElement
    Public moCssNode As XmlElement
    Public moStsRoot As XmlElement
    ''' <summary>
    ''' Emptied in loadRoot when m_bNoFormatConditions is set, so later processing sees no format
    ''' conditions.
    ''' </summary>
    Public moFcsAllRoot As XmlElement
    Public moPicRoot As XmlElement
    Public moLinkRoot As XmlElement
    Public moIfStsRoot As XmlElement
    Public moDvsAllRoot As XmlElement

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public moOptions As XmlElement '[8395]加 以满足打印等配置选项的需要
#End If

    Public moLockAreaRoot As XmlElement
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public moSheetInfo As ArrayList
#End If

    Public moRulesInputsRoot As XmlElement '规则输入参数的子Xml.格式：<para pId="1" v="Avalue" />,v的属性可以是Variant、Array、Array2，现在暂时不反序列化，而是保存成字符串。从ESF取到的字符串原样发送给juice,然后Juice保存到ESB Xml中

    ''' <summary>
    ''' NeedCalFormulas reports True as soon as this holds any entry.
    ''' </summary>
    Public mhFormulaCells As New Dictionary(Of String, Integer)   '保存本次需要计算的单元格个数
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public mhResult As Hashtable    '保存需要从ESB返回到ESF的单元格的计算结果
#End If

    ''' <summary>
    ''' Created in loadRoot with moArrV, both formats, moSheetInfo and the current m_oPushResult;
    ''' SetPushResult updates it once it exists.
    ''' </summary>
    Public moCalculator As ESCalculator

    Public msPrintProp As String = "" '保存打印设置
    Public msLockArea As String         '单锁-解锁区域
    Public m_oRuleAgent As cRuleAgent

    Private m_hBarcodeTabs As New Dictionary(Of String, String) '需要生成条码的mt数据表;key:data table id,value: barcode column index in vPos

    ''' <summary>
    ''' These row and column lists are written to BookData in toSession, and fmSession replaces them
    ''' with the session's instances.
    ''' </summary>
    Public m_oRowsHidden As New ArrayList '[8447],隐藏的行必须单独记录，显示行也必须单独记录
    Public m_oRowsNotstd As New ArrayList
    Public m_oRowsStd As New List(Of Integer)
    Public m_oColsHidden As New ArrayList

    Public m_sFldsHasAuth As String '认证结果

    Private mhAutoPostbackCells As New Dictionary(Of String, Integer)
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Private m_oESTabs As ESRtTables
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Private m_oTabs As xlTables
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Private m_oSignRcs As ESSignRcInfos
#End If
    Private m_oFillProp As CESType_FillProp

    Public Sub New(ByRef conn As connInfo, ByRef bookData As BookData, Optional ByVal pCacheCellsChanged As Boolean = False, Optional ByVal pushResult As IPushResult = Nothing, Optional noFormatConditions As Boolean = False)
        ' The connection is set first because CreateDba2Local reads localDBKey, and fmSession
        ' later tests loginType.
        Me.thisConn = conn
        Me.m_oDba = DBHelper.CreateDba2Local(Me.thisConn.localDBKey, "")

        ' True creates a fresh mhResult table and False drops it.
        Me.CacheCellsChanged = pCacheCellsChanged

        m_bNoFormatConditions = noFormatConditions
        ' Must precede fmSession, which ends in loadRoot, where m_oPushResult is handed to the new
        ' ESCalculator; at this point moCalculator is still Nothing, so only the field is set.
        SetPushResult(pCacheCellsChanged, pushResult) '[6437]

        Me.fmSession(bookData) '从Session中加入相关信息。

        GetESRules_()

    End Sub

    Public Sub New(ByVal tpRoot As XmlElement, ByRef book As BookProp, ByRef conn As connInfo, _
    Optional ByVal printProp As String = "", Optional ByVal inputsRoot As XmlElement = Nothing,
    Optional ByVal needExpand As Boolean = False, Optional ByVal ChangedFlds As String = "", Optional noFormatConditions As Boolean = False)
        m_bNoFormatConditions = noFormatConditions
        Me.thisBook = book
        Me.thisConn = conn

        Me.m_oDba = DBHelper.CreateDba2Local(Me.thisConn.localDBKey, "")

        ' loadRoot runs first so that moTpRoot and the calculator exist before the open rules are
        ' looked up and MakeArrv runs.
        Me.loadRoot(tpRoot)

        GetESRules_()

        'Gd打开单据事件/前台计算4.4 可能在打开单据前就有规则根据传入的参数改变某些数据，所以要在MakeArrv()前执行
        Dim moTsNode As XmlElement = moTpRoot.SelectSingleNode("ts")
        ' Starts empty and goes to GetOpenDoRule_; only a non-empty value afterwards leads to
        ' Rule_Apply below.
        Dim sGdRules As String = ""
        Rules.GetOpenDoRule_(m_oRuleQrys, Me.thisBook, moTsNode, sGdRules, ChangedFlds)

        ' Normalizes Nothing to an empty string, so msPrintProp is never Nothing on this path.
        If printProp Is Nothing Then printProp = ""
        msPrintProp = printProp

        ' Replaces the inputs only when supplied; otherwise moRulesInputsRoot keeps its current
        ' value.
        If inputsRoot IsNot Nothing Then Me.moRulesInputsRoot = inputsRoot

        '用Xml数据建立由值Hashtable对象组成的数组。
        MakeArrv(ChangedFlds)

        If sGdRules.Length > 0 Then
            Dim oRules As New Rules
            ' The event name is "PageLoad" for a visible book and "autofilling" otherwise; a
            ' failed apply is raised with the rule's own number and description, so the
            ' constructor throws.
            If Not oRules.Rule_Apply(IIf(Me.thisBook.Visible, "PageLoad", "autofilling"), sGdRules, Nothing, Me.thisConn, Nothing, Me, False, False, False, -1, -1, -1, -1, -1) Then
                Err.Raise(oRules.errNumber, , oRules.errDesc)
            End If
        End If

    End Sub

    Public ReadOnly Property RuleInsDetails() As cRuleInsDetails
        Get
            Return m_oRuleInsDetails
        End Get
    End Property

    Public ReadOnly Property errNumber() As Integer
        Get
            errNumber = Me.m_err.Number
        End Get
    End Property

    Public ReadOnly Property ErrDescription() As String
        Get
            ErrDescription = Me.m_err.Description
        End Get
    End Property
    Public ReadOnly Property BookProp() As BookProp
        Get
            BookProp = Me.thisBook
        End Get
    End Property
    ''' <summary>
    ''' True when at least one formula cell was recorded in mhFormulaCells.
    ''' </summary>
    Public ReadOnly Property NeedCalFormulas() As Boolean
        Get
            Return mhFormulaCells.Count > 0
        End Get
    End Property
    Public ReadOnly Property ArrV() As ArrayList
        Get
            Return moArrV
        End Get
    End Property

    Public Property SheetInfo() As ArrayList
        Get
            Return moSheetInfo
        End Get
        Set(ByVal Value As ArrayList)
            moSheetInfo = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaded lazily through GetTables; loadRoot also calls GetTables, so this is normally already
    ''' set.
    ''' </summary>
    Public ReadOnly Property Tables() As xlTables
        Get
            If m_oTabs Is Nothing Then
                GetTables()
            End If
            Tables = m_oTabs
        End Get
    End Property

    Public ReadOnly Property EsTables() As ESRtTables
        Get
            If m_oESTabs Is Nothing Then
                GetTables()
            End If
            EsTables = m_oESTabs
        End Get
    End Property

    ''' <summary>
    ''' Caching is represented only by whether mhResult exists; setting True always starts a new
    ''' empty table, even if caching was already on.
    ''' </summary>
    Public Property CacheCellsChanged() As Boolean
        Get
            Return Not mhResult Is Nothing
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                mhResult = New Hashtable
            Else
                mhResult = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' Copies the cached values into a new list; this is only usable while CacheCellsChanged is
    ''' True, because with mhResult Nothing reading Values raises a NullReferenceException.
    ''' </summary>
    Public ReadOnly Property ArrVResult() As ArrayList
        Get
            Return New ArrayList(mhResult.Values)
        End Get
    End Property

    Private m_bExpended As Boolean = False
    Public Property Expended() As Boolean
        Get
            Return m_bExpended
        End Get
        Set(ByVal value As Boolean)
            m_bExpended = value
        End Set
    End Property

    ''' <summary>
    ''' An explicit value wins; otherwise a new EsWebPushResult is made only when caching is on, and
    ''' with neither, m_oPushResult keeps its previous value.
    ''' </summary>
    Friend Sub SetPushResult(ByVal cacheCellsChanged As Boolean, ByVal value As IPushResult)
        If Not value Is Nothing Then
            m_oPushResult = value
        ElseIf cacheCellsChanged Then
            m_oPushResult = New EsWebPushResult
        End If

        If Not moCalculator Is Nothing Then
            moCalculator.m_oPushResult = m_oPushResult
        End If
    End Sub

    '获取位于指定位置上的字段。
    Public Function GetFldWithPosition(ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer) As xlField
        Dim oFld As xlField = Nothing
        ' Selects the first f under a ts/t node on sheet sh whose r1..r2 and c1..c2 box contains
        ' the cell; for example, sh=1, r=5, c=3 matches an f with r1=4, r2=6, c1=2, c2=3, and its
        ' i attribute is passed to Tables.GetFld.
        Dim oFNode As XmlElement = Me.moTsNode.SelectSingleNode("t/f[@sh='" & sh & "' and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]")
        Dim I As Integer
        If Not oFNode Is Nothing Then
            I = CInt(oFNode.GetAttribute("i"))
            oFld = Me.Tables.GetFld(I)
        End If

        ' A missing f node and a Nothing from GetFld raise the same exception; rmFunc fills the @
        ' marks in order with sheet, row and column.
        If oFld Is Nothing Then
            Dim sMsg As String = "第 @ 个 Sheet, @ 行, @ 列上未定义数据字段。"
            sMsg = PubWeb.rmFunc(sMsg, sh, r, c)
            Throw New Exception(sMsg)
        End If

        Return oFld

    End Function

    '获取指定Sheet、行和列的Value值。
    Friend Function GetCellVal(ByVal sh As Integer, ByVal r1 As Long, ByVal c1 As Long, Optional ByRef txt As String = "") As Object
        ' moArrV is indexed by sheet, then row, then column, and each cell is a Hashtable; "txt"
        ' goes back through the ByRef argument and "v" is returned.
        Dim hValue As Hashtable = TryCast(ArrV(sh)(r1)(c1), Hashtable)
        txt = hValue("txt")
        Return hValue("v")

    End Function

    ''' <summary>
    ''' rnBaseZero is an offset from the table's first row or column; for a Rangle table with
    ''' rng.r1=10 and rnBaseZero=2, iInsRn is 12 and iLastRn is rng.r2.
    ''' </summary>
    Friend Function RemoveData(ByVal tId As Integer, ByVal rnBaseZero As Integer) As Boolean
        ' Reads m_oTabs directly rather than through Tables, so it relies on GetTables having run,
        ' which loadRoot does.
        Dim xlT As xlTable = m_oTabs.item(xlTable.MakeLocalName(tId))

        If xlT Is Nothing Then
            Me.assignErr(Me.m_err, -1, "数据表不存在，无法插行。")
            Return False
        End If

        ' A table style other than the three checked leaves sType empty and both positions zero.
        Dim sType As String = ""
        Dim iLastRn, iInsRn As Integer
        If xlT.Style = CESEnum_TabStyle.Rangle Then
            sType = "r"
            iLastRn = xlT.rng.r2
            iInsRn = xlT.rng.r1 + rnBaseZero
        ElseIf xlT.Style = CESEnum_TabStyle.Column Then
            sType = "c"
            iLastRn = xlT.rng.c2
            iInsRn = xlT.rng.c1 + rnBaseZero
        ElseIf xlT.Style = CESEnum_TabStyle.CrossTab Then
            Me.assignErr(Me.m_err, -1, "交叉表暂不支持删行功能。")
            Return False
        End If

        Dim oTNode As XmlElement = Me.moTsNode.SelectSingleNode("t[@i='" & tId & "']")

        ' expandForm runs on the table's last row or column, then any results cached so far are
        ' discarded before delRC removes the row or column at iInsRn.
        expandForm(sType, 1, iLastRn, oTNode, True)
        If Me.mhResult IsNot Nothing Then
            Me.mhResult.Clear()
        End If

        Me.delRC(sType, 1, iInsRn, xlT.Item(1))

        Return True
    End Function

#Region "加载xml文件"
    Public Sub loadXml(ByVal sTp As String)
        Dim oXmlDoc As New XmlDocument
        oXmlDoc.LoadXml(sTp)
        Me.moTpRoot = oXmlDoc.DocumentElement
        Me.loadRoot(Me.moTpRoot)
    End Sub

    ''' <summary>
    ''' The order matters: MakeSheetInfo reads moBkRoot, moCsRoot and moFsRoot set above, and
    ''' ESCalculator then receives moSheetInfo, both formats and moArrV.
    ''' </summary>
    Private Sub loadRoot(ByRef tpRoot As XmlElement)
        Me.moTpRoot = tpRoot
        Me.moTsNode = Me.moTpRoot.SelectSingleNode("ts")
        Dim oNode As XmlNode
        ' WebContent must exist; if it does not, SelectSingleNode returns Nothing and the next
        ' line throws.
        oNode = Me.moTpRoot.SelectSingleNode("WebContent")
        Me.moCsRoot = oNode.SelectSingleNode("cs")
        Me.moFsRoot = oNode.SelectSingleNode("fs")
        Me.moChartsRoot = oNode.SelectSingleNode("charts")
        Me.moCssNode = oNode.SelectSingleNode("css")
        Me.moStsRoot = oNode.SelectSingleNode("sts")
        Me.moIfStsRoot = oNode.SelectSingleNode("ifsts")
        Me.moFormat = New ESFormat(Me.moStsRoot)
        '数据字典的ifStyle属性格式判断
        Me.moIfFormat = New ESFormat(Me.moIfStsRoot)
        Me.moBkRoot = oNode.SelectSingleNode("bk")

        Me.moFcsAllRoot = oNode.SelectSingleNode("fcsall") 'Fws
        ' XmlElement.RemoveAll strips every child and attribute of fcsall, while the node itself
        ' stays in the template.
        If m_bNoFormatConditions Then
            '前台过来的取数请求不需要计算前台格式条件，所以将 fcsall 节点数据清出，这样后续的CalculateAll()会忽略处理前台的格式条件。
            moFcsAllRoot.RemoveAll()
        End If
        Me.moDvsAllRoot = oNode.SelectSingleNode("dvsall") 'Dvs

        moOptions = oNode.SelectSingleNode("options")

        oNode = Nothing
        Me.MakeSheetInfo()
        Me.moCalculator = New ESCalculator(tpRoot, Me.moArrV, Me.moFormat, Me.moIfFormat, Me.moSheetInfo, m_oPushResult)

        Me.GetTables()
        Me.GetRowsColsInfo()

    End Sub

#End Region

#Region "序列化成Session"
    ''' <summary>
    ''' The template, lock area and print settings are encrypted, each under its own esSec_op; the
    ''' arrays, lists, sign records and calculator are stored as object references.
    ''' </summary>
    Public Sub toSession(ByRef thisBookData As BookData)
        thisBookData.TpXml = PubWeb.Encrypt(moTpRoot.OuterXml, PubWeb.esSec_op.Tpxml) '可能要保存moTp和moIfRoot
        If msLockArea IsNot Nothing AndAlso msLockArea.Length > 0 Then
            thisBookData.LockArea = PubWeb.Encrypt(msLockArea, PubWeb.esSec_op.LockAreaXml)
        End If
        If msPrintProp IsNot Nothing AndAlso msPrintProp.Length > 0 Then
            thisBookData.printProp = PubWeb.Encrypt(msPrintProp, PubWeb.esSec_op.printXml) '特殊处理。因为保存时可能是Local传上来的，所以只需要在Server上加密即可
        End If

        ' Stored as plain OuterXml and reparsed by fmSession into a new XmlDocument.
        If Not Me.moRulesInputsRoot Is Nothing Then thisBookData.InputVars = Me.moRulesInputsRoot.OuterXml '规则输入参数序列化
        thisBookData.thisBook = thisBook
        thisBookData.ArrV = Me.moArrV
        thisBookData.rowsHidden = m_oRowsHidden '保存隐藏的行
        thisBookData.rowsNotStd = m_oRowsNotstd '保存非标准行
        thisBookData.rowsStd = m_oRowsStd
        thisBookData.colsHidden = m_oColsHidden '保存隐藏的列
        thisBookData.signRcs = Me.m_oSignRcs '[11241]
        thisBookData.Calculator = Me.moCalculator
        '认证结果
        thisBookData.FldsHasAuth = m_sFldsHasAuth

    End Sub

    ''' <summary>
    ''' The restored ArrV is put in place before loadXml, because loadRoot builds the ESCalculator
    ''' over whatever moArrV holds at that moment.
    ''' </summary>
    Private Sub fmSession(ByRef thisBookData As BookData)
        Dim sTp As String

        sTp = PubWeb.Decrypt(thisBookData.TpXml, PubWeb.esSec_op.Tpxml)
        Me.thisBook = thisBookData.thisBook '20100706
        Me.m_oRowsHidden = thisBookData.rowsHidden '保存隐藏的行
        Me.m_oRowsNotstd = thisBookData.rowsNotStd '保存非标准行 20140806
        Me.m_oRowsStd = thisBookData.rowsStd
        Me.m_oColsHidden = thisBookData.colsHidden
        Me.m_oSignRcs = thisBookData.signRcs
        '认证结果
        Me.m_sFldsHasAuth = thisBookData.FldsHasAuth

        ' Print settings are restored only for a Local login; the others keep the default empty
        ' string.
        If Not thisBookData.printProp Is Nothing And thisConn.loginType = CESEnum_LoginType.Local Then
            Dim sTmp As String = PubWeb.Decrypt(thisBookData.printProp, PubWeb.esSec_op.printXml)
            ' An empty decrypted value leaves msPrintProp unchanged.
            If sTmp.Length > 0 Then
                msPrintProp = sTmp '=打印设置=
            End If
        End If
        ' Without a session array, moArrV keeps its initial empty ArrayList.
        If Not thisBookData.ArrV Is Nothing Then Me.moArrV = thisBookData.ArrV
        If Not thisBookData.InputVars Is Nothing AndAlso thisBookData.InputVars.Length > 0 Then
            Dim oXmlDoc As New XmlDocument
            oXmlDoc.LoadXml(thisBookData.InputVars)
            Me.moRulesInputsRoot = oXmlDoc.DocumentElement
        End If

        loadXml(sTp)

    End Sub

#End Region
    Private m_oRuleQrys As cRuleQrys
    Private m_oRuleInsDetails As cRuleInsDetails
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Private m_oDba As IDBAccessor
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Private m_oPushResult As IPushResult
#End If

#Region "序列化成moArrV"
    ''' <summary>
    ''' Calls Clear, then Update with the changed fields, and returns the same moArrV instance.
    ''' </summary>
    Private Function MakeArrv(Optional ByVal ChangedFlds As String = "") As ArrayList
        Me.Clear()
        Me.Update(ChangedFlds)
        Return moArrV
    End Function
#End Region

    Private m_bNoFormatConditions As Boolean = False
    '在整个表格workbook的数值加载完毕后,页面未render前调用，主要是为了动态计算formatCondition的值,和锁定单个单元格
    Public Sub MakeArrv_PreRender()
        ' Does nothing for an invisible book; a visible one always gets its format conditions
        ' calculated, while formula locking and auto-postback cells are handled only when it is
        ' editable.
        If Me.thisBook.Visible Then
            Me.calFormatConditions_All() '这个函数应该放到 Me.thisBook.Visible之后，不管Me.m_bNoFormatConditions是True or False都要执行

            If Not (Me.thisBook.IsReadOnly) AndAlso Me.thisBook.LockFormula Then
                Me.case_LockFormula()
            End If

            If Not Me.thisBook.IsReadOnly Then
                Me.case_getAutoPostbackCells()
            End If
        End If

    End Sub

#Region "工作薄sheet个数和在tp中的次序修订2010.1.4"
    ''' <summary>
    ''' 记录所有sheet表的若干信息
    ''' </summary>
    Private Sub MakeSheetInfo()
        ' Rebuilt from scratch on every load; there is one Hashtable per bk child, in document
        ' order.
        Me.moSheetInfo = New ArrayList()

        Dim isHide As Boolean
        ' Starts at -1 so the first visible sheet gets index 0; a hidden sheet repeats the index
        ' of the last visible sheet before it, so hide flags 0,1,0 give indexes 0,0,1.
        Dim shIdx As Integer = -1
        Dim cNo As Integer
        Dim r2, c2 As Integer
        Dim shNode As XmlElement
        Dim r1, c1, rows, cols As Integer
        Dim dispOuterBorder As Boolean
        Dim hInfo As Hashtable
        Dim sColWid, sRowHgt As String

        For Each shNode In Me.moBkRoot.ChildNodes
            cNo = CInt(shNode.GetAttribute("i"))
            hInfo = New Hashtable()
            '以前对属性"hide"的取值 1和2 都认为是隐藏sheet。现在标准化了，取值1表示隐藏，0表示可见
            If (shNode.Attributes.GetNamedItem("hide") IsNot Nothing AndAlso shNode.GetAttribute("hide") = "1") Then
                isHide = True
            Else
                isHide = False
            End If
            If Not isHide Then
                shIdx = shIdx + 1
            End If
            '将原有传值 i 更新为 n
            hInfo.Add("name", shNode.GetAttribute("n"))
            '当从VB端获取sh的时候，直接用index而不考虑isHide
            hInfo.Add("index", shIdx)
            ' "no" is the zero-based form of the sheet's i attribute, so i=3 gives 2.
            hInfo.Add("no", cNo - 1)
            hInfo.Add("isHide", IIf(isHide, True, False))

            ' Parameter range keys are added only when a minimum r1 was found, that is r1 > 0.
            Me.GetParmasRng(cNo, r1, c1, r2, c2)
            If r1 > 0 Then
                hInfo.Add("RngPramsR1", r1)
                hInfo.Add("RngPramsR2", r2)
                hInfo.Add("RngPramsC1", c1)
                hInfo.Add("RngPramsC2", c2)
            End If

            Me.GetMaxRowCol(shNode, cNo, rows, cols)

            ' Dimensions are raised to cover the parameter range; for example, rows=20 with r2=35
            ' gives 35.
            rows = Math.Max(rows, r2)
            cols = Math.Max(cols, c2)
            hInfo.Add("rows", rows)
            hInfo.Add("cols", cols)
            hInfo.Add("rowsLoaded", 0)

            '增加存储:沉淀sheet的表头是否显示
            dispOuterBorder = False
            ' The header flag defaults to False and is read only for visible sheets with children,
            ' from the first "standard" element anywhere beneath the sheet.
            If (isHide = False) AndAlso shNode.ChildNodes.Count > 0 Then
                dispOuterBorder = (DirectCast(shNode.GetElementsByTagName("standard").Item(0), XmlElement).GetAttribute("header") = 1)
            End If
            hInfo.Add("DisplayHeader", dispOuterBorder)
            ''add on 20120111 增加存储:沉淀sheet的表格线是否显示
            dispOuterBorder = True
            If shNode.ChildNodes.Count > 0 Then
                dispOuterBorder = (DirectCast(shNode.GetElementsByTagName("standard").Item(0), XmlElement).GetAttribute("gridline") = 1)
            End If
            hInfo.Add("DisplayGridline", dispOuterBorder)

            ' Defaults apply to sheets with no children; otherwise width and height come from
            ' att/standard with "pt" appended.
            sColWid = "56pt"
            sRowHgt = "18pt"
            If shNode.ChildNodes.Count > 0 Then
                Dim oAttStandNode As XmlElement = shNode.SelectSingleNode("att").SelectSingleNode("standard")
                sColWid = oAttStandNode.GetAttribute("width") & "pt"
                sRowHgt = oAttStandNode.GetAttribute("height") & "pt"
            End If
            hInfo.Add("RowHeight", sRowHgt)
            hInfo.Add("ColWidth", sColWid)
            ''at 20120111 增加存储: 保存MergeCell的信息: 所有的合并单元格最小行和最大行号；所有的合并单元格最小列号和最大列号
            Me.GetMaxRngOfMerged(shNode, cNo, r1, r2, c1, c2)
            If r1 > 0 AndAlso r2 > 0 Then
                hInfo.Add("RngMergedMinR1", r1)
                hInfo.Add("RngMergedMaxR2", r2)
            End If
            If c1 > 0 AndAlso c2 > 0 Then
                hInfo.Add("RngMergedMinC1", c1)
                hInfo.Add("RngMergedMaxC2", c2)
            End If

            Me.moSheetInfo.Add(hInfo)
        Next


    End Sub

    '获取Sheet中所有合并单元格的最小行、最大行；最小列、最大列范围
    Private Sub GetMaxRngOfMerged(ByVal shNode As XmlElement, ByVal no As Integer, ByRef r1 As Integer, ByRef r2 As Integer, ByRef c1 As Integer, ByRef c2 As Integer)
        ' Zero means not yet set. The first pass scans cells with c2>0 for the row span, and the
        ' second scans cells with r2>0 for the column span. For example, cells r1=3, r2=5 and r1=8
        ' with no r2 give r1=3, r2=8.
        r1 = 0 : r2 = 0 : c1 = 0 : c2 = 0
        Dim tmp As Integer, tr2 As Integer
        ' Expects a cssh child whose i equals the sheet number; if it is missing, cssNode is
        ' Nothing and the next line throws.
        Dim cssNode As XmlElement = Me.moCsRoot.SelectSingleNode("cssh[@i=" & no & "]")
        Dim cNodes As XmlNodeList = cssNode.SelectNodes("c[@c2>0]")
        For Each cNode As XmlElement In cNodes
            tmp = cNode.GetAttribute("r1")
            tr2 = tmp
            If cNode.Attributes.GetNamedItem("r2") IsNot Nothing Then
                tr2 = cNode.GetAttribute("r2")
            End If
            If r1 > tmp OrElse r1 = 0 Then r1 = tmp
            If r2 < tr2 OrElse r2 = 0 Then r2 = tr2
        Next
        cNodes = cssNode.SelectNodes("c[@r2>0]")
        For Each cNode As XmlElement In cNodes
            tmp = cNode.GetAttribute("c1")
            tr2 = tmp
            If cNode.Attributes.GetNamedItem("c2") IsNot Nothing Then
                tr2 = cNode.GetAttribute("c2")
            End If
            If c1 > tmp OrElse c1 = 0 Then c1 = tmp
            If c2 < tr2 OrElse c2 = 0 Then c2 = tr2
        Next
    End Sub

    '计算当前的numeric 参数
    Private Sub GetParmasRng(ByVal no As Integer, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer)
        ' All four outputs are zeroed first, so a sheet with no pc entries reports zeros.
        r1 = 0 : c1 = 0 : r2 = 0 : c2 = 0
        If Me.moFsRoot Is Nothing Then Return
        If Me.moFsRoot.ChildNodes.Count = 0 Then Return
        Dim node As XmlElement
        ' A pc on this sheet whose r2 is not less than any other pc's r2 on the same sheet, before
        ' or after it, holds the maximum; with r2 values 4 and 9 this picks 9.
        node = DirectCast(Me.moFsRoot.SelectSingleNode(".//pc[@sh='" & no & "' and @r2>0 and not(@r2 < preceding::pc[@sh='" & no & "' and @r2>0]/@r2) and not (@r2 <following::pc[@sh='" & no & "' and @r2>0]/@r2)]"), XmlElement)
        If node IsNot Nothing Then r2 = CInt(node.GetAttribute("r2"))
        node = DirectCast(Me.moFsRoot.SelectSingleNode(".//pc[@sh='" & no & "' and @c2>0 and not(@c2 < preceding::pc[@sh='" & no & "' and @c2>0]/@c2) and not (@c2 <following::pc[@sh='" & no & "' and @c2>0]/@c2)]"), XmlElement)
        If node IsNot Nothing Then c2 = CInt(node.GetAttribute("c2"))
        node = DirectCast(Me.moFsRoot.SelectSingleNode(".//pc[@sh='" & no & "' and @r2_n>0 and not(@r2_n < preceding::pc[@sh='" & no & "' and @r2_n>0]/@r2_n) and not(@r2_n < following::pc[@sh='" & no & "' and @r2_n>0]/@r2_n)]"), XmlElement)
        ' The r2_n and c2_n attributes can only raise the maxima found from r2 and c2.
        If node IsNot Nothing Then r2 = Math.Max(r2, CInt(node.GetAttribute("r2_n")))
        node = DirectCast(Me.moFsRoot.SelectSingleNode(".//pc[@sh='" & no & "' and @c2_n>0 and not(@c2_n < preceding::pc[@sh='" & no & "' and @c2_n>0]/@c2_n) and not(@c2_n < following::pc[@sh='" & no & "' and @c2_n>0]/@c2_n)]"), XmlElement)
        If node IsNot Nothing Then c2 = Math.Max(c2, CInt(node.GetAttribute("c2_n")))
        ' The comparisons flip to > here, so the match is the minimum r1, and likewise below for
        ' c1.
        node = DirectCast(Me.moFsRoot.SelectSingleNode(".//pc[@sh='" & no & "' and @r1>0 and not(@r1 > preceding::pc[@sh='" & no & "' and @r1>0]/@r1) and not (@r1 > following::pc[@sh='" & no & "' and @r1>0]/@r1)]"), XmlElement)
        If node IsNot Nothing Then r1 = CInt(node.GetAttribute("r1"))
        node = DirectCast(Me.moFsRoot.SelectSingleNode(".//pc[@sh='" & no & "' and @c1>0 and not(@c1 > preceding::pc[@sh='" & no & "' and @c1>0]/@c1) and not (@c1 > following::pc[@sh='" & no & "' and @c1>0]/@c1)]"), XmlElement)
        If node IsNot Nothing Then c1 = CInt(node.GetAttribute("c1"))
    End Sub

#End Region

End Class

End Namespace
