Imports System.Runtime.InteropServices
Imports ObtaTor
Imports ADODB
Imports CLDBCommon
''' <summary>
''' The GUID fixes this interface's identity for COM. Early-bound clients reach members by vtable
''' slot, which follows declaration order. Reordering, inserting or removing members under this GUID
''' therefore breaks clients built against it.
''' </summary>
<Guid("1835C06F-1BDC-4151-9459-F77E49CA4DC0")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<ComVisible(True)>
Public Interface IOperator
    Property changed As Boolean
    ''' <summary>
    ''' Integer and Int32 are the same 32-bit type in VB. The mix of both spellings across this
    ''' interface makes no difference to callers or to the exported signatures.
    ''' </summary>
    ReadOnly Property activeSheetId As Integer
    ''' <summary>
    ''' 选中区域地址
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property selection As String

    ''' <summary>
    ''' As an Object property this travels as a VARIANT over COM, so a caller may assign either a
    ''' scalar or an array.
    ''' </summary>
    Property value2 As Object

    ''' <summary>
    ''' 取值
    ''' </summary>
    ''' <param name="sheetId">sheetId </param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getValue2(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer) As Object

    ''' <summary>
    ''' COM has no overloading, so type library export publishes this second getValue2 under a
    ''' decorated name such as getValue2_2. Late-bound COM callers must use that name to reach the
    ''' range form.
    ''' </summary>
    Function getValue2(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, r2 As Integer, c2 As Integer) As Object
    ''' <summary>
    ''' 设置值
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="value">不能为空的值</param>
    ''' <remarks></remarks>
    Sub setValue2(ByVal sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32, value As Object)

    ''' <summary>
    ''' 激活的工作表(书页)的名称
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property activeSheetName As String
    ''' <summary>
    ''' 当前所选单元格所在的行
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property activeRow As Integer
    ''' <summary>
    ''' 当前所选单元格所在的列
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property activeColumn As Integer

    ''' <summary>
    ''' 多文档书页个数
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property sheetCount As Integer

    ''' <summary>
    ''' 根据名称返回sheetId
    ''' </summary>
    ''' <param name="sheetName"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property sheetId(sheetName As String) As Int32

    ReadOnly Property hasLink As Boolean


    ''' <summary>
    ''' This property is read-only. Switching the active workbook goes through setActivateWorkBook,
    ''' which reports the outcome as a Boolean.
    ''' </summary>
    ReadOnly Property ActivateWorkBook As String
    ''' <summary>
    ''' 根据bookType 将当前的excel表  封装  有的类型仅提交有DtName的行  有的类型是提交整个excel表
    ''' </summary>
    '''  <param name="Paste">粘贴</param>
    ''' <param name="bk"></param>
    ''' <remarks></remarks>
    Sub bookProp(bk As CESEnum_BookType, Paste As Boolean, PasteVOnly As Boolean, tmpPropLockFormula As Boolean, pasteKeepFormula As Boolean)

    ''' <summary>
    ''' 返回当前选中的sheet,第一个,最左上的单元格的RC,从表格1开始
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c2"></param>
    ''' <remarks></remarks>
    Sub activeSelection(ByRef sheetId As Integer, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer)

    ''' <summary>
    ''' 增加菜单栏
    ''' </summary>
    ''' <remarks></remarks>
    Sub initMenu()
    ''' <summary>
    ''' 删除菜单
    ''' </summary>
    ''' <remarks></remarks>
    Sub deleteMenu()
    ''' <summary>
    ''' 菜单状态
    ''' </summary>
    ''' <param name="Id"></param>
    ''' <param name="visible"></param>
    ''' <remarks></remarks>
    Sub CustomUIMenuState(Id As CESEnum_MenuPara, visible As Boolean)
    ''' <summary>
    ''' 菜单状态,有Label的
    ''' </summary>
    ''' <param name="Id"></param>
    ''' <param name="visible"></param>
    ''' <param name="Label"></param>
    ''' <remarks></remarks>
    Sub CustomUIMenuStateWithLable(Id As CESEnum_MenuPara, visible As Boolean, Label As String)
    ''' <summary>
    ''' 创建最近曾经使用过的工具
    ''' </summary>
    ''' <param name="tmpLists"></param>
    ''' <remarks></remarks>
    Sub createTmpRecent(tmpLists As String)

    ''' <summary>
    ''' 创建曾经执行过的指令
    ''' </summary>
    ''' <param name="caseLists"></param>
    ''' <remarks></remarks>
    Sub createCaseRecent(caseLists As String)

    ''' <summary>
    ''' 创建快捷键功能
    ''' </summary>
    ''' <param name="shortCutLists"></param>
    ''' <remarks></remarks>
    Sub createShortCut(shortCutLists As String)

    ''' <summary>
    ''' 创建设置规则的菜单
    ''' </summary>
    ''' <param name="ruleCutLists"></param>
    ''' <remarks></remarks>
    Sub createRuleCut(ruleCutLists As String)

    ''' <summary>
    ''' 创建打开曾经创建过的表格(组)菜单
    ''' </summary>
    ''' <param name="grpCutLists"></param>
    ''' <remarks></remarks>
    Sub createGrpCut(grpCutLists As String)
    Function activeNotWorkSheet() As Boolean
    ''' <summary>
    ''' Besides the Boolean result, ProtectSheets and protectWorkbook are ByRef. The call can write
    ''' information back through them, so callers must pass variables.
    ''' </summary>
    Function checkProtectBook(ByRef ProtectSheets As String, ByRef protectWorkbook As Boolean) As Boolean
    ''' <summary>
    ''' Results can come back through several ByRef arguments: ddSheetIndex, ddSheetMaxCol, hNames,
    ''' arrV, nameOnSheet, colOnSheet and errMsg. errMsg sits next to the Boolean result so a
    ''' message can accompany a False return.
    ''' </summary>
    Function dd_create(ByRef ddSheetIndex As Integer, ByRef ddSheetMaxCol As Integer, ByRef hNames As Dictionary(Of String, Integer), cboName As String, ByRef arrV As Object, ByRef nameOnSheet As String, ByRef colOnSheet As Integer, ByRef errMsg As String) As Boolean
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c1"></param>
    ''' <param name="c2"></param>
    ''' <param name="nameOnSheet"></param>
    ''' <param name="canEdit"></param>
    ''' <param name="isSingleCell"></param>
    ''' <param name="CallOnOpenCase"></param>
    ''' <param name="bValChg"></param>
    ''' <param name="withLink"></param>
    ''' <param name="IgnoreBlank">空白值忽视掉,不进行下拉选择</param>
    ''' <remarks></remarks>
    Sub dd_bind(sheetId As Int32, ByVal r1 As Int32, ByVal r2 As Int32, ByVal c1 As Int32, ByVal c2 As Int32, nameOnSheet As String, canEdit As Boolean, isSingleCell As Boolean, Optional CallOnOpenCase As Boolean = True, Optional ByRef bValChg As Boolean = False, Optional withLink As Boolean = False, Optional IgnoreBlank As Boolean = True _
                 , Optional fillFirstOp As Boolean = False)

    ''' <summary>
    ''' The coordinates arrive as r1, r2, c1, c2 here, not r1, c1, r2, c2 as in getValue2. Swapping
    ''' them silently addresses a different block. rngs is a VB Collection, which indexes from 1.
    ''' </summary>
    Function DeleteRCSelection(rcFlag As CESEnum_TabStyle, r1 As Integer, r2 As Integer, c1 As Integer, c2 As Integer, ByRef rngs As Collection) As Boolean
    ''' <summary>
    ''' 删行列
    ''' </summary>
    ''' <param name="rcFlag"></param>
    ''' <param name="shIdx"></param>
    ''' <param name="baseRc"></param>
    ''' <param name="num"></param>
    ''' <param name="topRC">要删除的第一行</param>
    ''' <param name="bottomRC">要删除的最后一行</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DeleteRC(rcFlag As CESEnum_TabStyle, shIdx As Int32, ByVal baseRc As Int32, ByRef num As Int32, topRC As Int32, bottomRC As Int32, startRC As Int32, Optional ByRef bclearFstRow As Boolean = False, Optional ByRef bclearLstRow As Boolean = False, Optional ByRef RCForCopytoFstRow As Int32 = 0, Optional ByRef RCForCopytoLstRow As Int32 = 0) As Boolean

    ''' <summary>
    ''' 删除图片
    ''' </summary>
    ''' <remarks></remarks>
    Sub deletePics()
    Sub deletePic(Name As String, Optional sheetId As Int32 = 0, Optional r As Int32 = 0, Optional c As Int32 = 0, Optional delByName As Boolean = False)
    ''' <summary>
    ''' 返回当前打印的“页面设置 - 工作表”中设置的单元格范围
    ''' </summary>
    ''' <remarks></remarks>
    Sub dealMenuPrint()
    ''' <summary>
    ''' The range comes in r1, r2, c1, c2 order. arrFormat is a two-dimensional array handed back
    ''' ByRef, and num comes back with it, so callers must read both together.
    ''' </summary>
    Sub getFont(rcFlag As CESEnum_TabStyle, sheetId As Int32, ByVal r1 As Int32, ByVal r2 As Int32, ByVal c1 As Int32, ByVal c2 As Int32, ByRef arrFormat As Object(,), ByRef num As Int32)
    ''' <summary>
    ''' The range comes in r1, c1, r2, c2 order, the opposite of getFont and DeleteRCSelection just
    ''' above. Keep the argument positions straight when moving calls between these members.
    ''' </summary>
    Function SavePicToTmpPath(name As String, path As String, shId As Int32, r1 As Int32, c1 As Int32, r2 As Int32, c2 As Int32) As Boolean

    ''' <summary>
    ''' 获取单元格的图片
    ''' </summary>
    ''' <param name="arrPic"></param>
    ''' <param name="num"></param>
    Sub GetPics(ByRef arrPic As Object(,), ByRef num As Int32, Optional pos As Dictionary(Of String, Tuple(Of Int32, Int32)) = Nothing)
    ''' <summary>
    ''' 获取单元格的超链接
    ''' </summary>
    ''' <param name="arrLink"></param>
    ''' <param name="num"></param>
    Sub GetLinks(ByRef arrLink As Object(,), ByRef num As Int32)
    ''' <summary>
    ''' 获取行列高宽信息转化成json结构
    ''' </summary>
    ''' <param name="tpRoot"></param>
    ''' <param name="sh"></param>
    Sub GetRowColSize(ByRef tpRoot As String, ByVal sh As Int32)

    ''' <summary>
    ''' 获取组
    ''' </summary>
    ''' <param name="t">格式形如：Sheet2[4:6]</param>
    ''' <param name="d">返回的数据，格式形如： w=”2”=100\t 或 w=”3,,2”=Sheet1[1,3~ 5,4]\t</param>
    Function getData_1(t As String, ByRef d As String) As Boolean

    ''' <summary>
    ''' This has the same shape as getData_1: t is the input, and d is a ByRef string the call may
    ''' fill, with a Boolean result. The d format is documented only for getData_1.
    ''' </summary>
    Function getData_rc(t As String, ByRef d As String) As Boolean

    ''' <summary>
    ''' This has the same shape as getData_1 and getData_rc: t in, d back through ByRef, Boolean
    ''' result.
    ''' </summary>
    Function getData_x(t As String, ByRef d As String) As Boolean

    ''' <summary>
    ''' Both arguments are ByRef strings, so the sheet name and the field range can come back
    ''' through them. Callers must pass variables.
    ''' </summary>
    Function GetDtRng(ByRef dtSheet As String, ByRef fldRng As String) As Boolean
    ''' <summary>
    ''' 隐藏的Pageset含有合并单元格的信息组合<PRIVATE></PRIVATE>
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c2"></param>
    ''' <param name="ignoreZero"></param>
    ''' <param name="address"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetRngVal_(ByVal sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32, ByVal r2 As Int32, ByVal c2 As Int32, Optional ignoreZero As Boolean = False, Optional ByRef address As String = "", Optional asOne As Boolean = False) As Object
    ''' <summary>
    ''' 获取公式
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetRngFormula_(sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32, ByVal r2 As Int32, ByVal c2 As Int32) As Object

    ''' <summary>
    ''' 粘贴只是数值(按键5)
    ''' </summary>
    ''' <remarks></remarks>
    Sub PasteVOnly()
    ''' <summary>
    ''' 获取shape的xml格式，参数为false表示仅获取从DM上下载下来文件中的，全空则获取全部
    ''' </summary>
    ''' <param name="IsAll"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetShapeXml(IsAll As Boolean) As String

    ''' <summary>
    ''' 根据id到shapes里取对应的对象
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetShapeObject(id As String) As Object
    ''' <summary>
    '''  表单或报表时设置的行列数据
    ''' </summary>
    ''' <param name="va"></param>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="bt"></param>
    ''' <param name="CacheVOnFormuCell">是否缓存数值到公式单元格</param>
    ''' <param name="setFormula">是否设置公式</param>
    ''' <param name="doLock">是否锁控制
    ''' <para>true：是，将锁控制作为整行整列控制，此时会将非数据区域不允许输入的某个数据区域从可输入区域设置为不可输入区域。</para>
    ''' <para>false：否，此时前面设置过的部分可编辑设置为不可编辑会自动设置回可以编辑的状态。</para></param>
    ''' <param name="nullLock">自由格式时用，因为手动插入行列需要保持锁状态
    ''' <para>true：空值保存锁定状态，false：强制解锁</para></param>
    ''' <remarks></remarks>
    Sub setRngVal_1(va As Object, ByVal sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32, ByVal bt As Int32, Optional CacheVOnFormuCell As Boolean = False, Optional setFormula As Boolean = False, Optional ByVal doLock As Boolean = False, Optional ByVal nullLock As Boolean = False _
         , Optional ByVal unLock As Boolean = False)

    ''' <summary>
    '''  给行列设置数据
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1">行列始行和终行</param>
    ''' <param name="c1">行列始列和终列</param>
    ''' <param name="r2"></param>
    ''' <param name="c2"></param>
    ''' <param name="idxOnVals">数组Vals索引 下标位置，比如第2个或第3个</param>
    ''' <param name="style">0，表示行，1表示列</param>
    ''' <param name="bt">1表示该行列元素是下拉选择或弹窗录入，0表示普通行列</param>
    ''' <param name="matchSetV">对应列是否匹配的布尔数组，用于设置普通行列是是否设置对应列中的值，1设置</param>
    ''' <param name="strFldLen">字符类型字段长度  大于则截断 为0时无截断</param>
    ''' <param name="CacheVOnFormuCell">是否缓存数值到公式单元格（如单元格内点击设置为 是 时）</param>
    ''' <param name="setFormula">是否设置公式</param>
    ''' <param name="doLock"> 强锁
    ''' 是否锁控制
    ''' <para>true：是，将锁控制作为整行整列控制，此时会将非数据区域不允许输入的某个数据区域从可输入区域设置为不可输入区域。</para>
    ''' <para>false：否，此时前面设置过的部分可编辑设置为不可编辑会自动设置回可以编辑的状态。</para></param>
    ''' <remarks></remarks>
    Sub SetRngVal_n_(sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32, ByVal r2 As Int32, ByVal c2 As Int32, ByVal idxOnVals As Int32, style As Int32, ByVal bt As Int32, matchSetV As Boolean, Optional strFldLen As Int32 = 0, Optional CacheVOnFormuCell As Boolean = False, Optional setFormula As Boolean = False, Optional ByVal doLock As Boolean = False _
                      , Optional ByVal startRn As Int32 = 1, Optional ByVal startCn As Int32 = 1, Optional ByVal fldCanEdit As Boolean = True, Optional ByVal nullLock As Boolean = False _
                     , Optional ByVal unLock As Boolean = False, Optional ByVal setFormulaVal As Boolean = False)

    ''' <summary>
    ''' 删除分区等信息
    ''' </summary>
    ''' <remarks></remarks>
    Sub RemoveDtNames()

    ''' <summary>
    ''' 注意检索时不要使用这个函数，因为缓存问题导致地址有问题！
    ''' </summary>
    ''' <param name="rng"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c2"></param>
    ''' <remarks></remarks>
    Sub rngBound(rng As String, ByRef r1 As Int32, ByRef c1 As Int32, ByRef r2 As Int32, ByRef c2 As Int32)

    ''' <summary>
    ''' 表单和数据模版的行列高宽，激活单元格等信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Print_GetPageSetup() As String



    ''' <summary>
    ''' 获取单元格的值
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="txt"></param>
    ''' <remarks></remarks>
    Function GetCellVal(ByVal sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32, Optional ByRef txt As String = "") As Object


    ''' <summary>
    ''' 删除单元格超链接
    ''' </summary>
    ''' <param name="sh"></param>
    ''' <param name="r1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c1"></param>
    ''' <param name="c2"></param>
    ''' <remarks></remarks>
    Sub deleteLinks(ByVal sh As Int32, ByVal r1 As Int32, ByVal r2 As Int32, ByVal c1 As Int32, ByVal c2 As Int32)

    ''' <summary>
    ''' 以Spire组件写入图片,修复连续操作的bug
    ''' </summary>
    ''' <param name="shIdx"></param>
    ''' <param name="r"></param>
    ''' <param name="c"></param>
    ''' <param name="path"></param>
    ''' <param name="picName"></param>
    ''' <param name="visible"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AddPicture(shIdx As Int32, ByVal r As Int32, ByVal c As Int32, path As String, ByRef picName As String, Optional visible As Boolean = True, Optional isBarcode As Boolean = False, Optional fld2dBarcodeType As Int32 = 0, Optional doUnlock As Boolean = True, Optional ByRef w As Int32 = 0, Optional ByRef h As Int32 = 0 _
                        , Optional ByVal float As Boolean = False, Optional style As String = "") As Boolean
    ''' <summary>
    ''' 退出登陆
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function logout() As Boolean

    ''' <summary>
    ''' 获取所选单元格的地址包括工作表名
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SelectCellSpec(simple As Boolean) As String


    ''' <summary>
    '''  获取当前工作表xml格式的信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetShXml() As String

    ''' <summary>
    ''' 下载服务器文件到本地，并且把最后的数据写到文件中供主进程使用
    ''' </summary>
    ''' <param name="workDir"></param>
    ''' <param name="fileName"></param>
    ''' <param name="oldFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function saveBook(workDir As String, ByRef fullName As String, ByRef fileName As String, Optional ByRef oldFileName As String = "", Optional noBeforeSaveEvent As Boolean = False, Optional compatibleDownward As Int32 = 0) As Boolean

    Function CellHasFormula(ByVal sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32) As Boolean

    Function setFldFormat(shIdx As Int32, ByVal r As Int32, ByVal c As Int32, Data As String) As Boolean

    ''' <summary>
    ''' sheetName is ByRef, so the call can change the caller's variable.
    ''' </summary>
    Function AddValidationCircles(ByRef sheetName As String) As Boolean

    ''' <summary>
    ''' 打开文件
    ''' </summary>
    ''' <param name="workDir"></param>
    ''' <param name="fileName"></param>
    ''' <param name="bkType">0不调事件;1调事件,上传完成事件;2调事件,下载完成事件</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function openBook(workDir As String, ByRef fileName As String, bkType As CESEnum_BookType) As Boolean


    ''' <summary>
    ''' The anchor cell comes first as r and c, and the optional r2 and c2 trail at the end with a
    ''' default of 0. This order matches neither of the range conventions used elsewhere. The mix of
    ''' "_" and a bare trailing comma as line continuations is valid VB, since a comma allows
    ''' implicit continuation.
    ''' </summary>
    Function AddLink(ByVal shIdx As Int32, ByVal r As Int32, ByVal c As Int32, Optional path As String = "", Optional display As String = "", _
                     Optional linkFile As Boolean = False, Optional notSetStyle As Boolean = False,
                     Optional r2 As Int32 = 0, Optional c2 As Int32 = 0, Optional setPromptStyleType As CESEnum_SetPromptStyleType = CESEnum_SetPromptStyleType.Nothing) As Boolean

    ''' <summary>
    ''' 解保护工作簿结构
    ''' </summary>
    ''' <param name="sheetIds"></param>
    ''' <param name="pwd"></param>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function UnProtectBook(ByVal sheetIds As String, pwd As String, Optional fileName As String = "", Optional forSaveFile As Boolean = False) As Boolean


    ''' <summary>
    ''' 解保护结构
    ''' </summary>
    ''' <param name="pwd"></param>
    ''' <remarks></remarks>
    Sub UnProtectBookStructure(pwd As String, fileName As String)


    ''' <summary>
    ''' 解保护会在SetProp中判断
    ''' </summary>
    ''' <param name="sheetIds"></param>
    ''' <param name="pwd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ProtectBook(ByVal sheetIds As String, pwd As String, SelLockedCell As Boolean, setFormat As Boolean, Optional fileName As String = "", Optional ByRef sheetIdsProtected As String = "") As Boolean


    ''' <summary>
    ''' 插入行列
    ''' </summary>
    ''' <param name="rcFlag"></param>
    ''' <param name="sheetId"></param>
    ''' <param name="base"></param>
    ''' <param name="num"></param>
    ''' <param name="baseStick">表单和报表中,插入行,base+1行是否要和base行绑定起来</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history></history>
    Function InsertRC(rcFlag As CESEnum_TabStyle, sheetId As Int32, ByVal base As Int32, ByVal num As Int32,
                      Optional baseStick As Boolean = False, Optional ByVal baseCopyToInsRng As Int32 = 0,
                      Optional isInBatch As Boolean = False, Optional atFstRowBottom As Boolean = True) As Boolean

    ''' <summary>
    ''' 删行插行,处理表单和报表插行时,第一行带公式是的问题
    ''' </summary>
    ''' <param name="rcFlag"></param>
    ''' <param name="sheetId"></param>
    ''' <param name="base"></param>
    ''' <param name="num"></param>
    ''' <remarks></remarks>
    Sub CacheFormulaCell_InsertRow(rcFlag As CESEnum_TabStyle, sheetId As Int32, ByVal base As Int32, ByVal num As Int32)

    ''' <summary>
    ''' 初始化继承内容
    ''' </summary>
    ''' <remarks></remarks>
    Sub CacheFormulaCell_init()

    ''' <summary>
    ''' This belongs with CacheFormulaCell_init and CacheFormulaCell_InsertRow, which share the
    ''' CacheFormulaCell_ prefix.
    ''' </summary>
    Sub CacheFormulaCell_show()

    ''' <summary>
    ''' 获取行列的r1,c1,r2,c2
    ''' </summary>
    ''' <param name="shIdx"></param>
    ''' <param name="fldId"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function setFldRCByXlsFile(shIdx As Int32, fldId As Int32, ByRef r1 As Int32, ByRef c1 As Int32, ByRef r2 As Int32, ByRef c2 As Int32, tabStyle As CESEnum_TabStyle, Optional extRows As Boolean = True, Optional ByRef notFindFld As Boolean = False) As Boolean


    ''' <summary>
    ''' exl宏(锁整个book)
    ''' </summary>
    ''' <remarks></remarks>
    Sub lockAllSheets()
    ''' <summary>
    ''' 锁行列
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c2"></param>
    ''' <param name="isSingleCell">是单个单元格</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function LockFormula(sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32, ByVal r2 As Int32, ByVal c2 As Int32, isSingleCell As Boolean) As Boolean

    ''' <summary>
    ''' 设置行列的锁
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c1"></param>
    ''' <param name="c2"></param>
    ''' <param name="locked"></param>
    ''' <param name="isSingleCell">手动插入行列时有单个单元格的情况</param>
    ''' <remarks></remarks>
    Sub SetRngLocked(sheetId As Int32, ByVal r1 As Int32, ByVal r2 As Int32, ByVal c1 As Int32, ByVal c2 As Int32, locked As Boolean, ByVal isSingleCell As Boolean,
                      Optional setPromptStyleType As CESEnum_SetPromptStyleType = CESEnum_SetPromptStyleType.Nothing)

    ''' <summary>
    ''' 设置工作区域的提示样式
    ''' </summary>
    ''' <param name="rng"></param>
    ''' <param name="isEnable"></param>
    ''' <remarks></remarks>
    Sub SetWorkSectionPromptStyle(rng As Microsoft.Office.Interop.Excel.Range, isEnable As Boolean)

    ''' <summary>
    '''  设置行列的时间格式和颜色
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1">1表示个人日期  2表示个人时间，3表示日期，4表示时间 5表示在浏览器上显示当前日期，但是日期是灰色的</param>
    ''' <param name="TimeFmt">是时间还是日期格式</param>
    ''' <remarks></remarks>
    Sub SetRngFormat(sheetId As Int32, ByVal r1 As Int32, ByVal r2 As Int32, ByVal c1 As Int32, ByVal c2 As Int32, TimeFmt As CESEnum_TimeFmt)

    ''' <summary>
    ''' 设置有效性
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c1"></param>
    ''' <param name="c2"></param>
    ''' <param name="bt"></param>
    ''' <param name="iLen"></param>
    ''' <remarks></remarks>
    Sub SetRngValid(sheetId As Int32, ByVal r1 As Int32, ByVal r2 As Int32, ByVal c1 As Int32, ByVal c2 As Int32, bt As Int32, iLen As Int32, ByRef referenceStyleChanged As Boolean)

    ''' <summary>
    ''' 在点确定后把地址模式更改回A1格式
    ''' </summary>
    ''' <remarks></remarks>
    Sub ResetReferenceStyle()

    ''' <summary>
    ''' 设置行列隐藏([设置「体系-有效性」])
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c1"></param>
    ''' <param name="c2"></param>
    ''' <remarks></remarks>
    Sub SetRngHidden(sheetId As Int32, ByVal r1 As Int32, ByVal r2 As Int32, ByVal c1 As Int32, ByVal c2 As Int32, isSingleCell As Boolean, Optional ByVal ignoreLock As Boolean = False)


    ''' <summary>
    ''' 清空行列
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c1"></param>
    ''' <param name="c2"></param>
    ''' <remarks></remarks>
    Sub ClearRngVal(sheetId As Int32, ByVal r1 As Int32, ByVal r2 As Int32, ByVal c1 As Int32, ByVal c2 As Int32, Optional unlockRng As Boolean = False, Optional isSingleCell As Boolean = False, Optional clearPic As Boolean = False, Optional ByRef picNames As String = "", Optional withLink As Boolean = False _
   , Optional ByRef valChanged As Boolean = False, Optional clearVal As Boolean = False)

    ''' <summary>
    ''' 清空下拉选择的下拉
    ''' </summary>
    ''' <remarks></remarks>
    Sub ClearRngDropDown(sheetId As Int32, ByVal r1 As Int32, ByVal r2 As Int32, ByVal c1 As Int32, ByVal c2 As Int32)

    ''' <summary>
    ''' 设置winDow窗口标题
    ''' </summary>
    ''' <param name="name"></param>
    ''' <remarks></remarks>
    Sub SetWinCaption(name As String, Optional saved As Boolean = False)

#If 1 Then
    ''' <summary>
    ''' 合并单元格
    ''' </summary>
    ''' <param name="flag">合并的类型</param>
    ''' <param name="sheetId">暂时没有用</param>
    ''' <param name="r1">解合并区域左上角r1</param>
    ''' <param name="c1">解合并区域左上角c1</param>
    ''' <param name="r2">解合并区域右下角r2</param>
    ''' <param name="c2">解合并区域右下角c2</param>
    ''' <param name="withLink">是否关联关联项小范围合并</param>
    ''' <param name="dependR1">依存r1仅合并下拉选择 合并范围跟随依赖项</param>
    ''' <param name="dependC1">依存c1仅合并下拉选择</param>
    ''' <param name="dependR2">依存r2仅合并下拉选择</param>
    ''' <param name="dependC2">依存c2仅合并下拉选择</param>
    ''' <remarks></remarks>
    Sub setMerge(flag As Int32, sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32, ByVal r2 As Int32, ByVal c2 As Int32, Optional withLink As Boolean = False, Optional dependR1 As Int32 = 0, Optional dependC1 As Int32 = 0, Optional dependR2 As Int32 = 0, Optional dependC2 As Int32 = 0, Optional isPicFld As Boolean = False)


#End If

    ''' <summary>
    ''' 解合并单元格(2016年到2017年的续笔补帐已实现自动解合并)
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c2"></param>
    ''' <param name="doRestoreAutoFilter">是否恢复自动筛选(在原来有自动筛选的地方按解除全部筛选恢复)</param>
    ''' <remarks></remarks>
    Sub UnMerge(flag As Int32, sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32, ByVal r2 As Int32, ByVal c2 As Int32, Optional ByVal isPicFld As Boolean = False, Optional ByVal doRestoreAutoFilter As Boolean = False)


    ''' <summary>
    ''' left and top are ByRef, so the call can rewrite the caller's position. Horizontal and
    ''' vertical DPI are passed separately because they can differ. Excel measures positions in
    ''' points, so at 96 DPI 72 points span 96 pixels.
    ''' </summary>
    Sub MoveFormToCellAt(ByRef left As Double, ByRef top As Double, dpiX As Single, dpiY As Single)
    Function screenRefresh(ByVal refresh As Boolean) As Boolean
    Function EnableEvent(enabled As Boolean) As Boolean
    ''' <summary>
    ''' 将当前的excel表上传到服务器上,并且打印出来,显示直观的获取数据信息
    ''' </summary>
    ''' <remarks></remarks>
    Sub PrintBook(Optional sheetName As String = "", Optional printerName As String = "")
    ''' <summary>
    ''' 关闭窗口
    ''' </summary>
    ''' <remarks></remarks>
    Sub CloseBook(Optional noSave As Boolean = True, Optional ByRef closed As Boolean = False, Optional ByVal fileName As String = "")


    Function DisplayAlerts(enabled As Boolean) As Boolean

    ''' <summary>
    ''' 设置命名区域
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c2"></param>
    ''' <param name="name"></param>
    ''' <remarks></remarks>
    Sub setRngName(sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32, ByVal r2 As Int32, ByVal c2 As Int32, name As String, Optional ByVal chgUsedRange As Boolean = False)

    Sub activeBook(bk As CESEnum_BookType)

    ''' <summary>
    ''' 读取xls文件的数据
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <param name="cursor">从第几条开始输出，以1为底</param>
    ''' <param name="fetchSize">>0 输出fetchSize个记录 </param>
    ''' <param name="toTheEnd">=true 则输出cursor后的所有</param>
    ''' <remarks></remarks>
    Function readXlsData(fileName As String, Optional cursor As Int32 = 1, Optional fetchSize As Int32 = 0, Optional ByRef toTheEnd As Boolean = False) As Object



    ''' <summary>
    ''' 将Excell文件读取到程序(注意第二行至尾部)
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <param name="shNames"></param>
    ''' <param name="Data"></param>
    ''' <remarks></remarks>
    Sub ExportExl(fileName As String, shNames As Object, Data As Object)

    ''' <summary>
    ''' iStartRowIndex defaults to 0, while readXlsData documents its cursor as counting from 1.
    ''' Check which base a caller assumes before passing a row position between the two.
    ''' </summary>
    Sub ExportExl2(fileName As String, shName As String, iSheet As Int32, data As Object, Optional iStartRowIndex As Int32 = 0)
    ''' <summary>
    ''' 将excell文件导入到表格
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <param name="rcIds"></param>
    ''' <param name="shNames"></param>
    ''' <param name="Data"></param>
    ''' <remarks></remarks>
    Sub ImportData(fileName As String, rcIds As String, ByRef shNames As List(Of String), ByRef data As Object)
    ''' <summary>
    ''' 手机端 取得文件 传给父节点
    ''' </summary>
    ''' <param name="webNode"></param>
    ''' <param name="sBk"></param>
    ''' <param name="tabs"></param>
    ''' <param name="sPath"></param>
    ''' <param name="errMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function tmp_createWebContent(ByRef webNode As String, sBk As String, tabs As String, Optional ByVal sPath As String = "", Optional ByRef errMsg As String = "") As Boolean
    ''' <summary>
    ''' 单元格地址选取
    ''' </summary>
    ''' <param name="address"></param>
    ''' <remarks></remarks>
    Sub OpenCellSelector(ByRef address As String)

    ''' <summary>
    ''' 用ESOCX退出系统时通过bookProp保存工作簿的相关信息
    ''' </summary>
    ''' <remarks></remarks>
    Sub refreshExcelPageSetup(Orientation As String, Margin As String, BlackAndWhite As String, PaperSize As String)

    ''' <summary>
    ''' width and height are ByRef outputs. The barcode case has its own member below, so use that
    ''' one when sizing a barcode picture.
    ''' </summary>
    Sub GetCellSize(ByVal sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32, ByRef width As Int32, ByRef height As Int32)

    ''' <summary>
    ''' This is a separate size query for barcode cells, matching the isBarcode option on
    ''' AddPicture. Results return through the ByRef width and height.
    ''' </summary>
    Sub GetCellSizeForBarCode(ByVal sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32, ByRef width As Int32, ByRef height As Int32)

    Sub shellDoc(path As String)
    ''' <summary>
    ''' This uses the same output shape as GetPics: a two-dimensional arrPic plus a ByRef num. Code
    ''' that reads GetPics results can read these the same way, except here the source is a path.
    ''' </summary>
    Sub getTmpPics(path As String, ByRef arrPic As Object(,), ByRef num As Int32)
    ''' <summary>
    ''' The range comes in r1, c1, r2, c2 order, unlike SetRngLocked, SetRngFormat and ClearRngVal,
    ''' which take r1, r2, c1, c2.
    ''' </summary>
    Sub SetRngPattern(sheetId As Int32, ByVal r1 As Int32, ByVal c1 As Int32, ByVal r2 As Int32, ByVal c2 As Int32)

    ''' <summary>
    ''' If the implementing member keeps this name, unqualified InputBox calls inside that class
    ''' resolve to it. They will not reach Microsoft.VisualBasic.Interaction.InputBox.
    ''' </summary>
    Function InputBox(prompt As String, title As String, defaultValue As String) As String


    ''' <summary>
    ''' This is the writer for the read-only ActivateWorkBook property. fileName is the only input,
    ''' so the workbook is chosen by file name.
    ''' </summary>
    Function setActivateWorkBook(fileName As String) As Boolean
    ''' <summary>
    ''' 选中单元格中是否有图片
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ActiveCellHasPic() As Boolean

    ''' <summary>
    ''' Unlike PrintBook, whose sheet and printer names are optional, this variant requires a
    ''' fileName.
    ''' </summary>
    Sub PrintBook2(fileName As String)


    ''' <summary>
    ''' 打印时获取需要打印的Pageset加入隐藏行列、公式、超链接、分页线和数据分区
    ''' </summary>
    ''' <remarks></remarks>
    Function GetPageBreaks(sheetId As Integer) As String


    '''  <param name="sheetId"></param>
    '''  <param name="r1"></param>
    '''  <param name="c1"></param>
    '''  <param name="r2"></param>
    '''  <param name="c2"></param>
    '''  <param name="controlType"></param>
    '''  <param name="tabStyle"></param>
    '''  <param name="data"></param>
    '''  <param name="maxOfRow">最大分割数(Wap端下拉)</param>
    '''  <param name="splitChar">分隔符(Wap端下拉)</param>
    '''  <remarks></remarks>
    Sub MakeFormControl(sheetId As Integer, ByVal r1 As Int32, ByVal c1 As Int32, ByVal r2 As Int32, ByVal c2 As Int32, controlType As CESEnum_StdFormControlType, tabStyle As CESEnum_TabStyle, data As String, maxOfRow As Integer, splitChar As String, enable As Boolean)
End Interface
