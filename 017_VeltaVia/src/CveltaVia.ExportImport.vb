' Exposes script-facing members of CveltaVia that hand Excel export, import and read requests to
' g_oOperator, and that wrap OpenCase to save a case as a report, print it, open a workflow item
' or resave it. SaveAsRep is the main path: it parses an XML descriptor, opens the case, builds a
' file name from template, record and field values, saves the active book through
' g_oOperator.SaveWorkbook, closes it, and on higher feature levels converts the saved file to PDF
' with Spire.Xls. Steps that use m_oActBook run only after OpenCase reports success, and closing
' by name relies on the key kept in m_oBooks. Option Compare Text makes every string comparison
' here, including Select Case and `=`, case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Xml
Imports ESCore3
Imports CLDBCommon.DBModule
Imports ESBasic
Imports ESBasic.Db
Imports ESMbCore12
Imports ESCommBizServer
Imports ESClientControl.ClBitffice

Partial Public Class CveltaVia

#Region "接脚本接口"

    '************************** 接口开始 ****************************************

    Private m_oXml As XmlDocument

#Region "Excel导出"
    ''' <summary>
    ''' 导出数据到新建Excel工作簿中
    ''' </summary>
    ''' <param name="fileName">文件名</param>
    ''' <param name="shNames">表名列表SheetNames,T,N,T,N</param>
    ''' <param name="data">数据体（事先转化好）:没有数据行为空新建的表</param>
    Public Sub ExportExl(ByVal fileName As String, ByVal shNames As List(Of String), ByVal data As ArrayList)
        ' The ArrayList is passed on as an Object array, so a Nothing data argument fails here
        ' before the operator is reached.
        Call g_oOperator.ClientEventExportExl(fileName, shNames, data.ToArray)
    End Sub

    ''' <summary>
    ''' 导出数据到指定Excel工作簿指定工作表
    ''' </summary>
    ''' <param name="fileName">文件名</param>
    ''' <param name="shName">工作表名称</param>
    ''' <param name="iSheet">工作表序号</param>
    ''' <param name="data">数据体（事先转化好）数据体没有行，则不新建工作表，只用SHEETNAME定位</param>
    ''' <param name="iStartRowIndex">起始行序号</param>
    Public Sub ExportExl(ByVal fileName As String _
                           , ByVal shName As String _
                           , ByVal iSheet As Integer _
                           , ByVal data As ArrayList _
                           , ByVal iStartRowIndex As Integer)

        ' Same conversion as the other overload; the start row and sheet index are forwarded
        ' unchanged.
        Call g_oOperator.ClientEventExportExl(fileName, shName, iSheet, data.ToArray, iStartRowIndex)
    End Sub

#End Region

    ''' <summary>
    ''' 保存为报表
    ''' </summary>
    ''' <param name="rcId">案件ID</param>
    ''' <param name="nameType">表名称</param>
    ''' <param name="num">2</param>
    Public Sub SaveAsRep(ByVal rcId As String, ByVal nameType As String, ByVal num As Integer _
                         , ByRef caseName As String, Optional ByVal fileType As CESEnum_ExportFileType = Nothing)
        ' Set only when book protection is lifted below, so the book is re-protected after saving
        ' only in that case.
        Dim isReadOnly As Boolean
        Dim caseNames As String = ""
        Dim rc As New cRepCase
        Dim rcRepo As New cRepCaseRepo
        ' nameType is XML text, not a plain name: the root's attributes steer the save and its
        ' child elements list the parts of the file name in order.
        m_oXml.LoadXml(nameType)
        Dim root As XmlElement = m_oXml.DocumentElement
        ' The RO attribute chooses how the case is opened; on failure the method returns silently
        ' and nothing is saved.
        If Not OpenCase(rcId, True, "", "", False, False, Nothing, True, False, -1, CBool(root.GetAttribute("RO")), root.GetAttribute("IsOffice"), False, False, False, True, False) Then
            Return
        End If
        rcRepo.Connect(g_newConnState, "", "")
        ' The stored record supplies the fill date and filler; a missing record raises the
        ' repository's own error number and text.
        rc = rcRepo.GetOne(rcId)
        If rc Is Nothing Then
            Err.Raise(rcRepo.ErrNumber, , rcRepo.ErrDescription)
        End If
        Dim oBook As XlCaseBook = m_oActBook
        Dim oChild As XmlElement
        Dim ofield As XlField
        ' Each child appends "_" plus one part, in document order. Example: children rtname
        ' (template "A") and addnum with num = 3 give "_A_3", which becomes "A_3" once the leading
        ' separator is removed below.
        For Each oChild In root.ChildNodes
            Select Case oChild.GetAttribute("fldFrom")
                Case "rtname" '模板名称
                    caseNames = caseNames & "_" & oBook.GetRtName
                Case "fillDate" '填写日期
                    caseNames = caseNames & "_" & Format(rc.FillDate, "yyyy-MM-dd")
                Case "filler" '填写人
                    caseNames = caseNames & "_" & rc.Filler.UserName
                Case "addnum" '附加序号
                    caseNames = caseNames & "_" & CStr(num)
                Case Else '字段
                    ' Any other fldFrom value is read as a field named "FLD_" plus fieldName in
                    ' the first table; an unknown field adds nothing.
                    ofield = oBook.XlTables.Item(1).Item("FLD_" & oChild.GetAttribute("fieldName"))
                    If ofield IsNot Nothing Then
                        Dim v As Object = oBook.GetRngVal_(ofield.Rng, True, False, "")
                        Dim bIsNull As Boolean = True
                        ' Xl_getV converts the cell value to the field's base type and reports
                        ' whether it is empty; empty values add no part.
                        oBook.Xl_getV(v, ofield.BaseType, bIsNull, False, CESEnum_TimeFmt.DateOrTime)
                        If Not bIsNull Then
                            If ofield.BaseType = CESEnum_BaseType.ftDatetime Then
                                ' Date fields contribute only year and month, in the Chinese
                                ' year/month format.
                                v = Format(CDate(v), "yyyy年MM月")
                            End If
                            caseNames = caseNames & "_" & v
                        End If
                    End If
            End Select
        Next
        caseNames = Mid(caseNames, 2)
        ' The caller gets the name before the num fallback and the cleaning, so it can be empty
        ' even though a file is still written.
        caseName = caseNames
        If caseNames = "" Then
            caseNames = CStr(num)
        End If
        caseNames = PureString(caseNames)
        '修复名称重复文档名称过大，另存时出现“文件不存在”
        If root.GetAttribute("RepCaseNamePre").Length >= 200 Then
            caseName = ""
            Exit Sub
        End If
        ' Keeps prefix plus name within 200 characters: a 150-character prefix and an 80-character
        ' name cut the name to 50.
        If Len(root.GetAttribute("RepCaseNamePre") & caseNames) > 200 Then
            caseNames = caseNames.Substring(0, 200 - root.GetAttribute("RepCaseNamePre").Length)
        End If
        Dim bookExt As String = GetExp(oBook.FileFormat)
        Dim fileDir As String = root.GetAttribute("TemFileSaveDir")
        PubFunc.AppendPathSplitChar(fileDir)
        Dim file As String = fileDir & caseNames & ".ESCASE" & bookExt
        ' An existing file is avoided once by adding "_" and num - 1 (num = 2 gives "_1"); that
        ' second path is not checked again.
        If My.Computer.FileSystem.FileExists(file) Then
            caseNames = fileDir & caseNames & "_" & CStr(num - 1) & ".ESCASE" & bookExt
        Else
            caseNames = file
        End If
        ' Protection is lifted when the ReadOnly attribute is false or the export is PDF or Otif.
        If Not CBool(root.GetAttribute("ReadOnly")) OrElse fileType = CESEnum_ExportFileType.XPdf OrElse fileType = CESEnum_ExportFileType.Otif Then
            isReadOnly = True
            oBook.UnProtectBook(True)
        End If
        Dim bookName As String = ""
        Dim sthChecked As String = ""
        Dim bOpenAsReadOnly As Boolean = False
        Dim otif As Integer = Nothing
        If fileType = CESEnum_ExportFileType.XPdf OrElse fileType = CESEnum_ExportFileType.Otif Then
            otif = 1
        End If
        ' For PDF/Otif exports of an xlsb book, or an xlsx book when the operator supports xlsb,
        ' the copy is saved as xls, and bOpenAsReadOnly marks that this copy is deleted and
        ' re-saved later.
        If (otif <> 0) AndAlso (oBook.FileFormat = CESEnum_fileFormat.Xlsb OrElse (g_oOperator.SupportXlsb AndAlso oBook.FileFormat = CESEnum_fileFormat.Xlsx)) Then
            bOpenAsReadOnly = True
            g_oOperator.SaveWorkbook(g_newConnState.loginInfo.workDir, caseNames, sthChecked, bookName, , CESEnum_fileFormat.Xls)
        Else
            g_oOperator.SaveWorkbook(g_newConnState.loginInfo.workDir, caseNames, sthChecked, bookName, , oBook.FileFormat)
        End If
        ' SaveWorkbook reports the name it actually used; the m_oBooks key is renamed so that
        ' CloseBook below finds the book under caseNames.
        If caseNames <> bookName Then
            '只有别入操作会出现，本身Client操作不出现，况且出现调整的话服务器的是无法变更的
            Me.m_oBooks.ChgKey(bookName, caseNames)
        End If
        If isReadOnly Then oBook.ProtectBook(0)

        Me.CloseBook(caseNames, True, False, False, "")

        '网点测试
        If DMConst.g_iFeature > 3 Then
            If FileIO.FileSystem.FileExists(caseNames) = False Then Exit Sub
            If fileType = CESEnum_ExportFileType.XPdf OrElse fileType = CESEnum_ExportFileType.Otif Then
                Dim wb As New Spire.Xls.Workbook
                Using fs As New IO.FileStream(caseNames, IO.FileMode.Open)
                    wb.LoadFromStream(fs)
                    fs.Close()
                End Using
                wb.ConverterSetting.SheetFitToPage = False
                ' Temp.pdf is written to the same folder as the saved workbook, taken from the
                ' text before the last backslash.
                wb.SaveToFile(caseNames.Substring(0, caseNames.LastIndexOf("\")) & "\Temp.pdf")
                wb.Dispose()
                ' For Otif, or for the xls copy, the saved workbook is removed once the PDF
                ' exists.
                If fileType = CESEnum_ExportFileType.Otif OrElse bOpenAsReadOnly Then
                    If FileIO.FileSystem.FileExists(caseNames) Then
                        FileIO.FileSystem.DeleteFile(caseNames)
                    End If
                End If

                ' And binds tighter than OrElse, so this runs for (NoShowInNet_Temp and XPdf) or
                ' whenever the xls copy was made.
                If CBool(root.GetAttribute("NoShowInNet_Temp")) AndAlso fileType = CESEnum_ExportFileType.XPdf OrElse bOpenAsReadOnly Then

                    '不显示在网点上
                    If FileIO.FileSystem.FileExists(caseNames) Then
                        FileIO.FileSystem.DeleteFile(caseNames)
                    End If

                    ' The case is reopened, using NoShowInNet in the position RO took earlier,
                    ' then saved again in the book's own format and closed, so a workbook file
                    ' exists again after the deletions above.
                    If Not OpenCase(rcId, True, "", "", False, False, Nothing, True, False, -1, CBool(root.GetAttribute("NoShowInNet")), root.GetAttribute("IsOffice"), False, False, False, True, False) Then
                        Return
                    End If

                    oBook = m_oActBook

                    g_oOperator.SaveWorkbook(g_newConnState.loginInfo.workDir, caseNames, sthChecked, bookName, , oBook.FileFormat)

                    Call Me.CloseBook(caseNames, True, False, False, "")
                End If
            End If
        End If

    End Sub


    '<summary>
    ' 调用客户端ToolBarClicked中的"输出"功能。
    '</summary>
    Public Sub PrintRep(ByVal rcId As String, ByVal sheetName As String, ByVal useCustom As Boolean, ByVal printerName As String)
        ' If the case cannot be opened, nothing is printed.
        If Not OpenCase(rcId, True, "", "", False, False, Nothing, True, False, -1, False, "", True, False, False, True, False) Then
            Exit Sub
        End If

        If useCustom Then
            g_oOperator.SetSheetForPrint = sheetName
            Me.CasePrint_Custom_(True, sheetName, printerName)
        Else
            g_oOperator.SetBookForPrint(sheetName, printerName)
        End If
        ' AfterPrint always runs after a whole-book print, but after a custom print only when
        ' m_bCasePrinted is set.
        If Not useCustom OrElse m_bCasePrinted Then Me.AfterPrint()
        ' Closes the book by the active book's full name, not by rcId.
        Me.CloseBook(m_oActBook.FullName, True, False, False, "")
    End Sub

#Region "新加，导入Excel的功能,原来的不删除，是为了防止导入row属性被强制修改"

    ''' <summary>
    ''' 导入Excel的功能
    ''' </summary>
    Public Sub ImportData(ByVal fileName As String, ByVal rcIds As String, ByRef shNames As List(Of String), ByRef data As Array)
        g_oOperator.ClientEventImportData(fileName, rcIds, shNames, data)
    End Sub

#Region "新加 读Excle相应内容，从省略的 toTheEnd 开始最前没有传入值从指定位置开始 fetchSize 所以返回一笔函数结果"

    ''' <summary>
    ''' 从省略的读取开始ToTheEnd缺省值从cursor = 位置开始，取fetchSize 行，返回一行
    ''' </summary>
    ''' <param name="fileName">文件名</param>
    ''' <param name="cursor">游标位置默认为1=开始行</param>
    ''' <param name="fetchSize">取行数：缺省为0 = 到最后一行</param>
    ''' <param name="toTheEnd">第一次call用：缺省 = false ，指定 cursor = fetchSize = 0 表示要判断行存在问题</param>
    ''' <returns>返回1笔读取结果</returns>
    Public Function ReadXlsData(ByVal fileName As String, _
                                Optional ByVal cursor As Integer = 1, _
                                Optional ByVal fetchSize As Integer = 0, _
                                Optional ByRef toTheEnd As Boolean = False) As Object
        ' cursor defaults to 1 and fetchSize to 0, and toTheEnd is passed through by reference
        ' together with the file name.
        Return g_oOperator.ClientEventReadXlsData(fileName, cursor, fetchSize, toTheEnd)
    End Function
#End Region

#End Region

    ''' <summary>
    ''' 从工程页打开工作流，默认为待作业，可以重新作业
    ''' </summary>
    ''' <param name="redo">是否重做</param>
    Public Sub OpenWi(ByVal rcId As String, ByVal wiId As String, Optional ByVal redo As Boolean = False)
        '打开工作流
        Call OpenCase(rcId, True, wiId, "", False, True, Nothing, False, False, -1, False, "", True, False, redo, True, False)
    End Sub

    Public Sub ResaveCase(ByVal rcId As String, ByRef saveSucceed As Boolean)
        ' Cleared first, so a failed open leaves the caller with False.
        saveSucceed = False
        If Not OpenCase(rcId, False, "", "", False, False, Nothing, True, False, -1, False, "", True, False, False, True, False) Then
            Exit Sub
        End If
        ' The outcome of CaseSave_ becomes the caller's success flag.
        saveSucceed = CaseSave_(True, False, False, False, True, False)
    End Sub


    ''' <summary>
    ''' 判断是否办公文件
    ''' </summary>
    Public Function IsNotCaseBook(ByVal fileName As String) As Boolean
        ' Names not held in m_oBooks keep the BkGeneral default, so unknown files count as not
        ' being case books.
        Dim s As CESEnum_BookType = CESEnum_BookType.BkGeneral
        If m_oBooks.Exists(fileName) Then
            s = m_oBooks.Item(fileName).BookType
        End If
        IsNotCaseBook = Not s.Equals(CESEnum_BookType.BkCase)
    End Function


    ''' <summary>
    ''' 响应登出
    ''' </summary>
    Public Function Logout() As Boolean
        ' Returns the operator's result for the user leaving.
        Return g_oOperator.ClientUserLeave()
    End Function


#End Region

    ''' <summary>
    ''' 设置Excel自动化的选项
    ''' </summary>
    ''' <param name="excelOpt">自动化选项</param>
    Public Sub SetExcelOpt(ByVal excelOpt As Object)
        ' The options object goes unchanged to m_ClientEvent.
        Me.m_ClientEvent.SetExcelOpt(excelOpt)
    End Sub

#Region "TYPES"
    ''' <summary>
    ''' Returns the first type in the assembly whose simple name equals "AppEvents",
    ''' case-insensitively and whatever its namespace, or Nothing if none matches. A Nothing
    ''' assembly raises the localized resource message "1000" instead.
    ''' </summary>
    Private Function GetTypeAppEvents_Event(ByVal assem As Assembly) As Type
        If assem Is Nothing Then
            Throw New System.Exception(ResourceControl.LoadResString("1000", "没有成功加载包含 AppEvents 类的程序集，或未提供程序集文件名。"))
        End If
        Dim assemType As Type
        For Each assemType In assem.GetTypes
            If assemType.Name = "AppEvents" Then
                Return assemType
            End If
        Next assemType
        Return Nothing
    End Function
#End Region
End Class
