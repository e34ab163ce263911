' Exposes the add-in's workbook, case and report operations to other components through COM as
' IJalbeLiaOperator. Each member forwards to AppState.XlMain, AppState.XlOperator or TextUtil, and
' holds no state of its own. StandardOleMarshalObject makes callers in other apartments go through
' the standard OLE marshaler. Template, case and work-item operations wrap their call in a
' SendOrPostCallback passed to XlMain.Invoke, together with a flag derived from the arguments.
' Save, export, print and query members call XlMain or XlOperator directly. Where a caller passes
' an async object, it is signalled through late-bound Result and Completed after the wrapped work
' runs.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ESCore3.Model.Entity
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The Guid and ProgId form the COM identity that clients use to create this object, for example by
''' the ProgId "JalbeLia.xlOperator". Changing either value breaks existing clients.
''' </summary>
<Guid("b7b776c8-856b-4584-acf6-f167bdefdd3e"),
ProgId("JalbeLia.xlOperator")>
Public Class JalbeLiaOperator
    Inherits StandardOleMarshalObject
    Implements IJalbeLiaOperator

    ''' <summary>
    '''     是否大于等于xl2007
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsEqualOrGreaterExcel2007() As Boolean Implements IJalbeLiaOperator.IsEqualOrGreaterExcel2007
        Get
            ' Both flags are read from TextUtil on each call; nothing is cached here.
            Return TextUtil.IsXlVerEx2007
        End Get
    End Property

    ''' <summary>
    '''     Gets a value indicating whether is wps.
    ''' </summary>
    ''' <value>
    '''   <c>true</c> if this instance is wps; otherwise, <c>false</c>.
    ''' </value>
    Public ReadOnly Property IsWps() As Boolean Implements IJalbeLiaOperator.IsWps
        Get
            Return TextUtil.IsXlWps
        End Get
    End Property


    ''' <summary>
    '''     查看文件
    ''' </summary>
    ''' <param name="path">The path.</param>
    ''' <remarks></remarks>
    Public Sub ShellDoc(ByVal path As String) Implements IJalbeLiaOperator.ShellDoc
        ' The path is passed unchanged to XlOperator.shellDoc.
        AppState.XlOperator.shellDoc(path)
    End Sub

    Public Function CheckBookOpen() As Boolean Implements IJalbeLiaOperator.CheckBookOpen
        Return AppState.XlMain.CheckBookOpen
    End Function

    ''' <summary>
    '''  更新全部变量
    ''' </summary>
    ''' <remarks></remarks>
    Sub UpdateGlobalVariable() Implements IJalbeLiaOperator.UpdateGlobalVariable
        AppState.XlMain.UpdateGlobalVariable()
    End Sub

    Public Sub ShowAi() Implements IJalbeLiaOperator.ShowAi

        AppState.XlMain.ShowAiDlg()
    End Sub


    ''' <summary>
    '''     刷新页面设置
    ''' </summary>  
    ''' <remarks></remarks>
    Public Sub refreshExcelPageSetup(Orientation As String, Margin As String, BlackAndWhite As String, PaperSize As String) Implements IJalbeLiaOperator.refreshExcelPageSetup
        ' All four page-setup values arrive as strings and are forwarded as they are; any parsing
        ' happens in XlOperator.
        AppState.XlOperator.refreshExcelPageSetup(Orientation, Margin, BlackAndWhite, PaperSize)
    End Sub


    ''' <summary>
    '''     注销用户
    ''' </summary>
    ''' <remarks></remarks>
    Public Function logout() As Boolean Implements IJalbeLiaOperator.logout
        Return AppState.XlOperator.logout
    End Function


    ''' <summary>
    '''     新建临时模板
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TmpNew(Optional classId As Integer = 0) Implements IJalbeLiaOperator.TmpNew
        ' The call is wrapped in a lambda that captures classId and is handed to XlMain.Invoke
        ' with False, rather than calling TmpNew directly.
        AppState.XlMain.Invoke(New SendOrPostCallback(Sub() AppState.XlMain.TmpNew(classId)), Nothing, False)
    End Sub


    ''' <summary>
    '''     打开临时模板
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OpenTmp(Optional rtId As String = "", Optional rtName As String = "") Implements IJalbeLiaOperator.OpenTmp
        ' Empty defaults for rtId and rtName are passed through to XlMain.OpenTmp unchanged.
        AppState.XlMain.Invoke(New SendOrPostCallback(Sub() AppState.XlMain.OpenTmp(rtId, rtName)), Nothing, False)
    End Sub

    ''' <summary>
    '''     新建案件
    ''' </summary>
    ''' <param name="rtId">模板编号</param>
    ''' <param name="rtName">模板名称</param>
    ''' <param name="isNextOne">是否为下一步</param>
    ''' <param name="keyOfLastbook">数据导入点关键字(上一步案件编号|上一步wfid)</param>
    ''' <param name="isCaxForm">是否为CAX表单调用</param>
    ''' <param name="needRestoreWorkBench">创建新案件时是否需要恢复工作台(透传到案件打开事件)</param>
    ''' <param name="rcId">复制案件编号</param>
    ''' <param name="caller">CAX列表窗口</param>
    ''' <param name="bannerId">工作台id</param>
    ''' <param name="recent">创建新案件时是否联动更新 latestTmpId 和 latestWfId 字段</param>
    ''' <param name="transData">工作流转时的传递数据，key为fldId,value指定值</param>
    ''' <remarks></remarks>
    Public Sub NewCase(rtId As String, rtName As String, isNextOne As Boolean, keyOfLastbook As String,
                       isCaxForm As Boolean, needRestoreWorkBench As Boolean, rcId As String, caller As Object,
                       bannerId As Integer, Optional recent As Boolean = True,
                       Optional transData As Dictionary(Of Int32, String) = Nothing) Implements IJalbeLiaOperator.NewCase
        ' The lambda captures the ten values it passes on, and XlMain.NewCase receives them in the
        ' same order as this method's own parameters.
        AppState.XlMain.Invoke(
            New SendOrPostCallback(Sub() AppState.XlMain.NewCase(rtId, rtName, isNextOne, keyOfLastbook, isCaxForm,
                                                        needRestoreWorkBench, rcId, caller, bannerId, recent)), Nothing, False)
    End Sub

    ''' <summary>
    '''     作为应用方法存在
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function InEditMode() As Boolean Implements IJalbeLiaOperator.InEditMode
        ' This is called directly rather than through Invoke, so the result comes back on the
        ' calling thread at once.
        Return AppState.XlOperator.InEditMode()
    End Function

    ''' <summary>
    '''     打开案件
    ''' </summary>
    ''' <param name="rcId">案件编号</param>
    ''' <param name="isReadonly">是否只读</param>
    ''' <param name="isCaxForm">是否引擎界面</param>
    ''' <param name="caller">调用者</param>
    ''' <param name="bannerId">所在工作台ID</param>
    ''' <param name="canUpd">是否可以再更新</param>
    ''' <param name="canRedo">是否可以重做</param> 
    ''' <param name="wiId">工作项目编号</param>
    ''' <param name="showWi">标准工作底色为需要处理时，打开案件时将自动激活还是用处理模式打开（wi为空且绑定有开始工作处理时不起作用）</param>
    ''' <param name="async">异步调用封装 用于回写结果</param>
    ''' <param name="noCheckAuth">是否检查权限</param>
    ''' <remarks></remarks>
    Sub OpenCase(rcId As String, isReadonly As Boolean, isCaxForm As Boolean, caller As Object, bannerId As Integer,
                 Optional canUpd As Boolean = False, Optional canRedo As Boolean = False, Optional wiId As String = "",
                 Optional showWi As Boolean = True, Optional [async] As Object = Nothing,
                 Optional noCheckAuth As Boolean = True) Implements IJalbeLiaOperator.OpenCase
        AppState.XlMain.Invoke(
            New SendOrPostCallback(Sub()
                                       ' The order differs from this method's own parameters: wiId
                                       ' moves to third position and noCheckAuth to eighth. The
                                       ' literals fill XlMain.OpenCase parameters that COM callers
                                       ' cannot set.
                                       AppState.XlMain.OpenCase(rcId, isReadonly, wiId, "", isCaxForm, True, caller, noCheckAuth, _
                                                       False, bannerId, False, "", True, canUpd, canRedo, showWi, False)

                                       '结果上传
                                       If [async] IsNot Nothing Then
                                           '进行结果回写
                                           [async].Completed()
                                       End If

                                   End Sub), Nothing, Not ([async] Is Nothing OrElse isCaxForm))
    End Sub

    ''' <summary>
    '''     将指定案件拷贝为一个新案件
    ''' </summary> 
    ''' <remarks></remarks>
    Public Sub CopyNewCase(rcId As String, Optional wiId As String = "", Optional bannerId As Integer = -1) _
        Implements IJalbeLiaOperator.CopyNewCase
        AppState.XlMain.Invoke(New SendOrPostCallback(Sub()
                                                 ' The source case is opened read-only first.
                                                 ' CaseCopyNew takes no case id, so the copy depends
                                                 ' on this OpenCase having run just before it inside
                                                 ' the same callback.
                                                 AppState.XlMain.OpenCase(rcId, True, wiId,
                                                                     "", False, False, Nothing, True, False, bannerId,
                                                                     False, "", True, False, False, False, False)

                                                 AppState.XlMain.CaseCopyNew(True)

                                             End Sub), Nothing, False)
    End Sub


    ''' <summary>
    '''     处理wi
    ''' </summary>
    ''' <param name="rcId">案件编号</param>
    ''' <param name="wiId">工作项目id</param>
    ''' <param name="bannerId">工作台id</param>
    ''' <remarks></remarks>
    Public Sub DealWi(rcId As String, wiId As String, bannerId As Integer) _
        Implements IJalbeLiaOperator.DealWi
        ' The three ids are captured by the lambda and passed on unchanged; the flag is always
        ' False.
        AppState.XlMain.Invoke(New SendOrPostCallback(Sub() AppState.XlMain.DealWi(rcId, wiId, bannerId)), Nothing, False)
    End Sub


    ''' <summary>
    '''     打开wi
    ''' </summary>
    ''' <param name="rcId">案件编号</param>
    ''' <param name="wiId">工作项目id</param>
    ''' <remarks></remarks>
    Public Sub OpenWi(rcId As String, wiId As String, Optional redo As Boolean = False) _
        Implements IJalbeLiaOperator.OpenWi
        ' redo defaults to False and is forwarded with the case and work-item ids.
        AppState.XlMain.Invoke(New SendOrPostCallback(Sub() AppState.XlMain.OpenWi(rcId, wiId, redo)), Nothing, False)
    End Sub


    ''' <summary>
    '''     再次保存案件.(从xl窗体接口)
    '''     获取结果时，阻塞调用
    ''' </summary>
    ''' <param name="saveSucceed">是否保存成功(可能会保持)</param>
    ''' <remarks>以rc+值类型才能获取结果的，通过 async回写结果</remarks>
    Public Sub ResaveCase(rcId As String, ByRef saveSucceed As Boolean,
                          Optional [async] As Object = Nothing) Implements IJalbeLiaOperator.ResaveCase
        ' A ByRef parameter cannot be used inside a lambda, so the lambda writes to this local and
        ' it is copied to saveSucceed afterwards.
        Dim succeed As Boolean
        AppState.XlMain.Invoke(
            New SendOrPostCallback(Sub()
                                       AppState.XlMain.ResaveCase(rcId, succeed)

                                       '进行结果回写
                                       If [async] IsNot Nothing Then
                                           ' Result is set before Completed, so whoever waits on
                                           ' the async object reads the final save outcome.
                                           [async].Result = succeed
                                           [async].Completed()
                                       End If
                                   End Sub), Nothing, [async] IsNot Nothing)
        ' This copies whatever the callback has written by the time Invoke returns; if the
        ' callback has not run yet, the value is the default False.
        saveSucceed = succeed
    End Sub


    '报表输出入——部分输出
    Public Sub ExportExl(ByVal fileName As String, ByVal shNames As List(Of String), ByVal data As Object) Implements IJalbeLiaOperator.ExportExl
        ' Called directly, without Invoke; shNames and data are forwarded as given.
        AppState.XlMain.ExportExl(fileName, shNames, data)
    End Sub

    '报表输出入——部分输出(指定起始行的导入导出) 2015-11-23
    Public Sub ExportExl2(ByVal fileName As String, ByVal shName As String, ByVal iSheet As Integer, ByVal data As Object, ByVal iStartRowIndex As Integer) Implements IJalbeLiaOperator.ExportExl2
        ' iSheet and iStartRowIndex are passed through as given; any range check happens in
        ' XlMain.ExportExl2.
        AppState.XlMain.ExportExl2(fileName, shName, iSheet, data, iStartRowIndex)
    End Sub


    '打印报表
    Public Sub PrintBook(Optional ByVal filename As String = "") Implements IJalbeLiaOperator.PrintBook
        ' An empty filename is the default and is forwarded as is to PrintBook2.
        AppState.XlOperator.PrintBook2(filename)
    End Sub


    '报表输出入——全部输出
    Public Sub ImportData(ByVal fileName As String, ByVal rcIds As String, ByRef shNames As List(Of String), ByRef data As Object) Implements IJalbeLiaOperator.ImportData
        ' shNames and data are ByRef, so values that XlMain.ImportData assigns flow back to the
        ' COM caller.
        AppState.XlMain.ImportData(fileName, rcIds, shNames, data)
    End Sub

    ''' <summary>
    '''     读取报表信息(若到最后一sheet返回True;否则返回false)
    ''' </summary>
    ''' <param name="fileName">第几个sheet的报表</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function readXlsData(ByVal fileName As String, Optional ByVal cursor As Int32 = 1, Optional ByVal fetchSize As Int32 = 0, Optional ByRef toTheEnd As Boolean = False) As Object Implements IJalbeLiaOperator.readXlsData
        ' With the defaults, reading starts at cursor 1 with fetchSize 0. toTheEnd is ByRef, so
        ' XlMain's end-of-data flag reaches the caller.
        Return AppState.XlMain.ReadXlsData(fileName, cursor, fetchSize, toTheEnd)
    End Function

    ''' <summary>
    '''     保存案件
    ''' </summary>
    ''' <param name="rcId">rcId.</param>
    ''' <param name="fileType">导出文件类型。pdf/word/excel</param>
    ''' <param name="waterMarkXml">
    '''     水印相关信息。具有三层嵌套,xml结构。
    '''     <WaterMarks>
    '''         <WaterMark>
    '''             <ID>水印id</ID>
    '''             <Text>文本信息</Text>
    '''             <Image>图片id</Image>
    '''         </WaterMark>
    '''     </WaterMarks>
    ''' </param>
    ''' <remarks></remarks>
    Public Sub SaveAsRep(ByVal rcId As String, ByVal nameType As String, ByVal num As Integer, ByRef caseName As String,
                         Optional ByVal fileType As CESEnum_ExportFileType = CESEnum_ExportFileType.ExportFileNormal,
                         Optional ByVal waterMarkXml As String = "") Implements IJalbeLiaOperator.SaveAsRep
        ' caseName is ByRef, so a name that XlMain sets comes back to the caller; nameType, num
        ' and fileType are forwarded.
        AppState.XlMain.SaveAsRep(rcId, nameType, num, caseName, fileType)
    End Sub

    '引擎另存,新建记录时启动EXCEL时使用
    Public Function CaseSaveAs(filePath As String, rtId As String, rtName As String, ByRef nextWfts As String, Optional resave As Boolean = False) As String Implements IJalbeLiaOperator.CaseSaveAs
        ' nextWfts is ByRef and receives what XlMain.CaseSaveAs writes, alongside the returned
        ' string.
        Return AppState.XlMain.CaseSaveAs(filePath, rtId, rtName, nextWfts)
    End Function

    '引擎保存—提供EXCEL调用 
    Public Function SaveCase(ByVal beforeClose As Boolean, ByVal noForm As Boolean, ByVal askfillNext As Boolean, ByVal tempSave As Boolean, ByRef errMsg As String, Optional resave As Boolean = False) As Boolean Implements IJalbeLiaOperator.SaveCase
        ' Called directly, not through Invoke; errMsg is ByRef and carries XlMain's message back
        ' with the Boolean result.
        Return AppState.XlMain.SaveCase(beforeClose, noForm, askfillNext, tempSave, errMsg, resave)
    End Function


    ''' <param name="rcId">案件rcId()</param>
    ''' <param name="sheetName">
    '''     sheetName可以传入1.报表名/报表分组名/sheetId
    '''                         
    ''' </param>
    ''' <param name="printerName">打印机名称</param>
    ''' <remarks></remarks>
    Public Sub PrintRep(rcId As String, sheetName As String, useCustom As Boolean, printerName As String) _
        Implements IJalbeLiaOperator.PrintRep
        ' sheetName may hold any of the forms listed above; it is forwarded unchanged, together
        ' with useCustom and printerName.
        AppState.XlMain.PrintRep(rcId, sheetName, useCustom, printerName)
    End Sub


    Public Function HasShowDialog() As Boolean Implements IJalbeLiaOperator.HasShowDialog
        ' Both values are read from XlMain on each call and are not cached.
        Return AppState.XlMain.HasShowDialog
    End Function

    Public Function EsBookCount() As Integer Implements IJalbeLiaOperator.EsBookCount
        Return AppState.XlMain.EsBookCount
    End Function

    '处理超链接
    Public Sub SheetFollowHyperlink(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, Optional ByVal closeAfterOpenLink As Boolean = False) Implements IJalbeLiaOperator.SheetFollowHyperlink
        ' sheetId, r1 and c1 locate the link cell. closeAfterOpenLink defaults to False.
        AppState.XlMain.SheetFollowHyperlink(sheetId, r1, c1, closeAfterOpenLink)
    End Sub

    Public Sub FillDataByCmdLogin(ByVal datasNode As String) Implements IJalbeLiaOperator.FillDataByCmdLogin
        ' The datasNode string is forwarded without being parsed here.
        AppState.XlMain.FillDataByCmdLogin(datasNode)
    End Sub

    Public Sub OpenCellSelector(ByRef address As String, ByRef activeBookName As String) Implements IJalbeLiaOperator.OpenCellSelector
        AppState.XlMain.OpenCellSelector(address)
        ' The book name is taken from Excel's ActiveWorkbook after the selector returns. When no
        ' workbook is active, ActiveWorkbook is Nothing and reading FullName throws.
        activeBookName = CType(TextUtil.ExcelApp, Excel.Application).ActiveWorkbook.FullName
    End Sub

    Public Sub SetActivateBookByRtId(rtId As String) Implements IJalbeLiaOperator.SetActivateBookByRtId
        AppState.XlMain.SetActivateBookByRtId(rtId)
    End Sub

    Public Function GetTmpFldNameByRng(bookName As String, sheetName As String, _
                                       r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) As String Implements IJalbeLiaOperator.GetTmpFldNameByRng
        Return AppState.XlMain.GetTmpFldNameByRng(bookName, sheetName, r1, c1, r2, c2)
    End Function

    Public Function TmpIsOpen(rtId As String) As String Implements IJalbeLiaOperator.TmpIsOpen
        ' This is the only member of the class that checks for a missing XlMain. Because the
        ' function returns String, the False literal reaches the caller as the string "False".
        If AppState.XlMain Is Nothing Then
            Return False
        Else
            Return AppState.XlMain.TmpIsOpen(rtId)
        End If
    End Function

    Public Sub AddInitData(rtId As String, destFieldName As String, srcField As Object, Optional isValue As Boolean = True) Implements IJalbeLiaOperator.AddInitData
        ' srcField is Object, so any value or field reference is passed through; isValue defaults
        ' to True.
        AppState.XlMain.AddInitData(destFieldName, srcField, isValue)
    End Sub

End Class
