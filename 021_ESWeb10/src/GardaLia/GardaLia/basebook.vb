' Fills an in-memory workbook model from recordsets and table definitions, and records or clears
' per-table processing state in the CALCTABPROC table. moArrV holds one entry per sheet, indexed
' by SheetId minus one; each entry is a list of rows, and each row is a list of cell Hashtables.
' Every fill path locates a cell through this structure and passes it to autoFillCell. fillTable
' and delTabInsRow first turn a field's range and the table style (cross-tab, group-link, single
' or other) into sheet coordinates. delIESDI reads the CALCTABPROC rows for the workbook, restores
' the cells they point at, and then resets bProc.
Imports ES.ESCalUDF10
Imports ES.ESExcel10
Imports ES.ESCore10
Imports System.Xml
Imports CLDBCommon

Namespace GardaLia.GardaLia
Partial Public Class BaseBook
    ''' <summary>
    ''' Visible decides whether merged ranges are unprotected and re-protected around a fill, and kk
    ''' is bound as the TabName parameter in every CALCTABPROC statement here.
    ''' </summary>
    Private wb As BookProp

    ''' <summary>
    ''' 数组存所有单元格值
    ''' </summary>
    ''' <remarks></remarks>
    Public moArrV As ArrayList

    ''' <summary>
    ''' 存放各个工作表信息的集合
    ''' </summary>
    ''' <remarks></remarks>
    Public moSheetInfo As ArrayList

    ''' <summary>
    ''' Supplies the number and description raised by fillAddTable when SetSheet fails.
    ''' </summary>
    Private m_udtErrInfo As ErrInfo

    ''' <summary>
    ''' Resolves tables by name or by id as a string, and fields by id through GetFld.
    ''' </summary>
    Private m_xlTables As xlTables

    ''' <summary>
    ''' Runs every CALCTABPROC query and update in this class.
    ''' </summary>
    Private m_dbAccessor As IDBAccessor

    ''' <summary>
    ''' 根据列规则,填充某一数据表
    ''' </summary>
    ''' <param name="oTable">数据表对象 不能为空!!</param>
    ''' <param name="isCreate">是否创建 默认为False </param>
    ''' <param name="sTabDataType">TabDataType TabDataType &lt;0 ,0, >0 统一 </param>
    ''' <param name="isByAllKey">是否按所有关键词逐层展开</param>
    ''' <param name="sOnlyInds">只处理的列 列index列表</param>
    ''' <param name="sExcInds">排除的列 列index列表</param>
    ''' <param name="bReserved1"></param>
    ''' <param name="bReserved2"></param>
    ''' <param name="bFirstOnly">是否只取一条记录</param>
    ''' <remarks>
    ''' 调用前提:表头已经执行;(防止有不需要填数据的栏目)
    ''' </remarks>
    Friend Sub fillTable(ByVal oTable As xlTable _
                         , Optional ByVal isCreate As Boolean = False _
                         , Optional ByVal sTabDataType As String = "" _
                         , Optional ByVal isByAllKey As Boolean = False _
                         , Optional ByVal sOnlyInds As String = "" _
                         , Optional ByVal sExcInds As String = "" _
                         , Optional ByVal bReserved1 As Boolean = False _
                         , Optional ByVal bReserved2 As Boolean = False _
                         , Optional ByVal bFirstOnly As Boolean = False _
                         )
        Dim i As Integer
        Dim bOnly As Boolean, bExc As Boolean, bOK As Boolean
        Dim iCState As Integer, iCustIndent As Integer, iBeginRow As Integer
        ' iCState and iCustIndent are read after this call only for indented tables, where they
        ' set the starting row and the count of data columns.
        Dim rsTmp As IESRecordset = Me.openTable(oTable, sTabDataType, isByAllKey, True, iCState, iCustIndent, "")

        Dim vHead As System.Array
        Dim iRcol As Integer, iRow As Integer
        Dim styleTmp As CESEnum_TabStyle
        Dim iFromRow As Integer, iFromCol As Integer ' 第一行、列
        Dim iDataRows As Integer ' 数据行数
        Dim iColumnLen As Integer ' 数据列数
        Dim oComp As xlField
        Dim sCol As String
        Dim iSheetId As Integer
        Dim sheetRows As Object
        Dim iDataColCnt As Integer
        Dim oRng As xlRng
        Dim eBaseType As CESEnum_BaseType
        Dim hashtable1 As Hashtable, list1 As ArrayList
        Dim ivRow As Integer, ivCol As Integer
        Dim j As Integer

        ' The Using block disposes the recordset on every exit, including the early exit for an
        ' empty result.
        Using rsTmp
            If rsTmp.eof Then
                Exit Sub
            End If

            ' Fields before iRow are not written to cells. Field 0, and field 1 for the default
            ' style, hold the row and column offsets read in the inner loop.
            iRow = IIf(oTable.Style = CESEnum_TabStyle.TS_INDENT, 2, 1)
            iRcol = rsTmp.fieldCount

            ' GetRows returns the array indexed (field, record), so vHead(i, j) is field i of
            ' record j.
            vHead = rsTmp.GetRows(0, 0, False)

            styleTmp = oTable.Style

            ' rowCount is the record count. For example, field 0 values of 3 in the first record
            ' and 7 in the last give iFromCol = 7 - 3 + 1 = 5.
            iColumnLen = rsTmp.rowCount

            ' 取第一列取数的 行、列
            iFromRow = vHead(0, 0)
            If iFromRow = 0 Then
                iFromRow = 1
            End If

            ' 取第一行取数的行、列
            iFromCol = vHead(0, iColumnLen - 1) - vHead(0, 0) + 1

            ' For indented tables, iCState 2 and iCustIndent 4 give iBeginRow 2 and three data
            ' columns. Other styles use a single column starting at 1.
            If styleTmp = CESEnum_TabStyle.TS_INDENT Then
                iBeginRow = iCState
                iDataColCnt = iCustIndent - iCState + 1
            Else
                iBeginRow = 1
                iDataColCnt = 1
            End If
            ' SheetId is one-based, while moArrV is zero-based.
            iSheetId = oTable.SheetId - 1
            sheetRows = moArrV.Item(iSheetId)
            ' UBound of the second dimension is the last record index, so the inner loop visits
            ' every record.
            iDataRows = UBound(vHead, 2)

            ' Fields with no matching xlField in the table are skipped.
            For i = iRow To iRcol - 1
                sCol = rsTmp.fieldName(i)
                oComp = oTable.item(sCol)
                If oComp Is Nothing Then
                    Continue For
                End If
                eBaseType = oComp.BaseType
                ' A non-empty sOnlyInds skips every field not in it. An empty list lets all fields
                ' through.
                bOnly = inc.pubfunc.f_itemExists(sCol, sOnlyInds, "")
                If Len(sOnlyInds) > 0 AndAlso Not bOnly Then
                    Continue For
                End If
                If Len(sExcInds) > 0 Then
                    bExc = inc.pubfunc.f_itemExists(sCol, sExcInds, "")
                Else
                    bExc = False
                End If
                ' bOK is true only when bFirstOnly is set and the field is not excluded. It is
                ' handed to autoFillCell as the last argument.
                If bFirstOnly Then
                    If bExc Then
                        bOK = False
                    Else
                        bOK = True
                    End If
                Else
                    bOK = False
                End If

                ' 获取写入值 的 单元格范围
                oRng = GetRngByStyle(oComp, styleTmp, iFromCol, iFromRow, iDataColCnt, iBeginRow)

                ' This unprotect is paired with ProtectEmptyMergeCell after the loop, and both use
                ' the same condition, so a change to one must be made to the other.
                If oComp.isMerge = True AndAlso Me.wb.Visible Then
                    ' 处理合并单元格
                    Me.Unprotect(oRng, styleTmp)
                End If

                For j = 0 To iDataRows
                    Dim value As Object = vHead(i, j)
                    ' For cross-tab, a record offset of 3 with field r1 = 4 targets row 6 in the
                    ' field's first column. Group-link shifts the column instead. Other styles
                    ' shift both, using fields 0 and 1.
                    If styleTmp = CESEnum_TabStyle.TS_CROSSTAB Then
                        ivRow = vHead(0, j) + oComp.rng.r1 - 1
                        ivCol = oComp.rng.c1
                    ElseIf styleTmp = CESEnum_TabStyle.TS_GROUPLINK Then
                        ivRow = oComp.rng.r1
                        ivCol = vHead(0, j) + oComp.rng.c1 - 1
                    Else
                        ivRow = vHead(0, j) + oComp.rng.r1 - 1
                        ivCol = vHead(1, j) + oComp.rng.c1 - 1
                    End If

                    ' The indexes are absolute sheet positions, so the sheet's row list must
                    ' extend to every computed row and column.
                    list1 = CType(sheetRows(ivRow), ArrayList)
                    hashtable1 = CType(list1.Item(ivCol), Hashtable)

                    ' 自动填充单元格值
                    Me.autoFillCell(hashtable1, CType(value, String), oComp, isCreate, iSheetId, ivRow, ivCol, bExc, _
                                     False, "", 0, False, False, False, False, True, bOK)
                Next
                If oComp.isMerge = True AndAlso Me.wb.Visible Then
                    ProtectEmptyMergeCell(oRng, styleTmp, False, Nothing)
                End If
            Next
        End Using

    End Sub

    ''' <summary>
    ''' 填充新增一行的数据
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub fillAddTable(ByVal psTabName As String, ByVal psWhere As String)
        Dim ivSheet As xlTable
        Dim lvRows As Long
        ivSheet = Me.m_xlTables.item(psTabName)

        ' A failed SetSheet raises the error number and description stored in m_udtErrInfo.
        If Not Me.SetSheet(ivSheet, "", False, Nothing, False) Then
            Err.Raise(m_udtErrInfo.Number, , m_udtErrInfo.Description)
        End If
        ' A table with MaxRn of zero has no rows to fill.
        If ivSheet.MaxRn = 0 Then
            Exit Sub
        End If
        ' 根据已经得到数据填充所有规则
        Me.fillRules(ivSheet, False, "", "", 1, "", lvRows, psWhere, False, False, False)
        If ivSheet.MaxRn > lvRows Then
            '如果传入真实的插入行小于实际最大行,需充填以上行的数据
            Dim vSRng As xlRng
            Dim sfld_VA As Dictionary(Of String, Integer)

            ' The fill range is based on the first field's range.
            vSRng = ivSheet(1).rng.Copy()

            If ivSheet.Style = CESEnum_TabStyle.TS_CROSSTAB Then
                ' For example, r1 = 5, lvRows = 3 and MaxRn = 10 give rows 8 to 14. The group-link
                ' branch applies the same shift to columns, and other styles keep the range
                ' unchanged.
                vSRng.r1 = vSRng.r1 + lvRows
                vSRng.r2 = (vSRng.r1 - lvRows + ivSheet.MaxRn - 1)
            ElseIf ivSheet.Style = CESEnum_TabStyle.TS_GROUPLINK Then
                vSRng.c1 = vSRng.c1 + lvRows
                vSRng.c2 = (vSRng.c1 - lvRows + ivSheet.MaxRn - 1)
            End If
            sfld_VA = New Dictionary(Of String, Integer)

            ' Every column of the table is filled over vSRng. The style is passed as cross-tab
            ' whatever the table's own style.
            Me.lj_fillVal(sfld_VA, ivSheet, ivSheet.fldsList, Enum_RuleFillOp.RFO_Default, True, vSRng, 1, _
                          CESEnum_TabStyle.TS_CROSSTAB, False, "")
        End If
    End Sub

    ''' <summary>删除IESDI</summary>
    Friend Sub delIESDI(Optional ByVal pbOnlySave As Boolean = True, Optional ByRef sContext As String = "")
        Dim bChanged As Boolean
        ' A Nothing context becomes empty so that changed entries can be appended to it.
        If sContext Is Nothing Then
            sContext = ""
        End If
        Dim vcSqlParams As cESParams
        vcSqlParams = New cESParams
        ' The same parameter set is reused by the update at the end of the method.
        vcSqlParams.SetText(0, "TabName", Me.wb.kk, False, False, Nothing)

        Dim rsTmp As IESRecordset
        Dim sSql As String = "select iRow,iCol,iState,sWhereSql,"
        sSql &= "CyWhereSqlEx,bSheetProc "
        sSql &= "from CALCTABPROC where RefID=#TabName#"

        rsTmp = Me.m_dbAccessor.ExecQuery(sSql, vcSqlParams, Nothing)
        Using rsTmp
            ' With no matching rows the method returns before the update, so bProc is left
            ' untouched.
            If rsTmp.eof Then
                Exit Sub
            End If
            Do While Not rsTmp.eof
                ' 删除各个添加的行
                Me.delTabInsRow(CInt(rsTmp.fields("iRow")), CInt(rsTmp.fields("iCol")), _
                                CInt(rsTmp.fields("iState", 0)), CInt(rsTmp.fields("sWhereSql", 0)), _
                                CStr(rsTmp.fields("CyWhereSqlEx")), _
                                rsTmp.fields("bSheetProc") <> 0, pbOnlySave, bChanged)
                ' Only rows whose restore changed a cell are added to sContext.
                If bChanged Then
                    PubWeb.f_appItemToList("" & rsTmp.fields(""), sContext, "", True)
                End If
                rsTmp.MoveNext()
            Loop
        End Using

        ' Runs after every row has been processed and resets bProc for the whole workbook key.
        sSql = "update CALCTABPROC set bProc=0 where RefID=#TabName#"
        Me.m_dbAccessor.ExecSql(sSql, vcSqlParams, Nothing, False, Nothing)
    End Sub

    ''' <summary>
    ''' 将自动加入的数据行的单元格恢复
    ''' </summary>
    Private Sub delTabInsRow(ByVal iTabId As Integer, ByVal iFldId As Integer, _
                             ByVal iRow As Integer, ByVal iCol As Integer, _
                             ByVal sWhereSql As String, ByVal bSheetProc As Boolean, _
                             Optional ByVal pbOnlySave As Boolean = True, _
                             Optional ByRef bChanged As Boolean = False)
        Dim sheetRows As ArrayList, list1 As ArrayList
        Dim iC1 As Integer, iC2 As Integer, iProcFlag As Integer, iSheetIdx As Integer
        Dim hashtable1 As Hashtable
        Dim oFld As xlField
        ' Tables are looked up by id as a string. When none matches, the field is found by id and
        ' its parent table is used. An unknown field ends the method.
        Dim oTable As xlTable = Me.m_xlTables.item("" & CStr(iTabId))
        If oTable Is Nothing Then
            oFld = Me.m_xlTables.GetFld(iFldId)
            If oFld Is Nothing Then
                Exit Sub
            End If
            oTable = CType(oFld.Parent, xlTable)
        Else
            oFld = oTable("" & CStr(iFldId))
        End If
        Dim oRng As xlRng = oFld.rng
        Dim iR1 As Integer, iR2 As Integer, ivRow As Integer, ivCol As Integer
        Dim iMode As Integer = -1
        oRng.GetBounds(iR1, iC1, iR2, iC2, iMode)
        ' For single tables only the field's top-left cell is restored.
        If oTable.Style = CESEnum_TabStyle.TS_SINGLE Then
            iR2 = iR1
            iC2 = iC1
        ElseIf oTable.Style = CESEnum_TabStyle.TS_CROSSTAB Then
            iC2 = iC1
            If iRow > 0 Then
                iR1 = iR1 + iRow - 1
                iR2 = iR1
            End If
        ElseIf oTable.Style = CESEnum_TabStyle.TS_GROUPLINK Then
            iR2 = iR1
            If iRow > 0 Then
                iC1 = iC1 + iRow - 1
                iC2 = iC1
            End If
        Else
            If iRow > 0 Then
                iR1 = iR1 + iRow - 1
                iR2 = iR1
            End If
            If iCol > 0 Then
                iC1 = iC1 + iCol - 1
                iC2 = iC1
            End If
        End If
        ' The field's one-based sheetId becomes the zero-based index into moArrV.
        iSheetIdx = oFld.sheetId - 1
        sheetRows = CType(moArrV(iSheetIdx), ArrayList)
        iProcFlag = IIf(bSheetProc, 0, 1)
        For ivRow = iR1 To iR2
            list1 = CType(sheetRows(ivRow), ArrayList)
            For ivCol = iC1 To iC2
                hashtable1 = CType(list1(ivCol), Hashtable)
                ' Each cell's stored value is passed back to autoFillCell with sWhereSql, and with
                ' 1 when bSheetProc is set or 0 when it is not.
                Me.autoFillCell(hashtable1, CStr(hashtable1("")), oFld, pbOnlySave, iSheetIdx, ivRow, ivCol, _
                                False, True, sWhereSql, IIf(bSheetProc, 1, 0), False, False, bChanged, _
                                False, False, False)
            Next
        Next
    End Sub

    ''' <summary>
    ''' 更新指定缩进列的执行状态为已执行
    ''' </summary>
    ''' <param name="pcTabObj"></param>
    ''' <remarks></remarks>
    Friend Sub updateCState(ByRef pcTabObj As xlTable)
        Dim poCParams As cESParams
        poCParams = New cESParams
        ' The workbook key is bound as a parameter.
        poCParams.SetText(0, "TabName", Me.wb.kk, False, False, Nothing)

        Dim ivSql As String

        ' The table's LocalName is embedded as a literal, with single quotes doubled so that it
        ' stays one SQL string.
        ivSql = "update CALCTABPROC set bState=1 where RefID=#TabName# and WBName='" & Replace(pcTabObj.LocalName, "'", "''") & "'"
        Me.m_dbAccessor.ExecSql(ivSql, poCParams, Nothing, False, Nothing)
    End Sub

    ''' <summary>
    ''' 按表样式取写入值的单元格范围
    ''' </summary>
    Private Function GetRngByStyle(ByRef oComp As xlField, ByVal styleTmp As CESEnum_TabStyle, _
                                   Optional ByVal iRowCnt As Integer = 0, _
                                   Optional ByVal iFromRow As Integer = 1, _
                                   Optional ByVal iColCnt As Integer = 0, _
                                   Optional ByVal iFromCol As Integer = 1) As xlRng
        Dim iC1 As Integer, iC2 As Integer, iR1 As Integer, iR2 As Integer
        Dim oRng As xlRng = New xlRng()
        ' Cross-tab: a field r1 of 5 with iFromRow 1 and iRowCnt 3 covers rows 5 to 7 across the
        ' field's full column width. With the default iRowCnt of 0, the end falls one before the
        ' start.
        If styleTmp = CESEnum_TabStyle.TS_CROSSTAB Then
            iR1 = oComp.rng.r1 + iFromRow - 1
            iR2 = iR1 + iRowCnt - 1
            iC1 = oComp.rng.c1
            iC2 = oComp.rng.c2
        ElseIf styleTmp = CESEnum_TabStyle.TS_GROUPLINK Then
            iC1 = oComp.rng.c1 + iFromRow - 1
            iC2 = iC1 + iRowCnt - 1
            iR1 = oComp.rng.r1
            iR2 = oComp.rng.r2
        Else
            iR1 = oComp.rng.r1 + iFromRow - 1
            iR2 = iR1 + iRowCnt - 1
            iC1 = oComp.rng.c1 + iFromCol - 1
            iC2 = iC1 + iColCnt - 1
        End If
        ' The range is placed on the field's own sheet.
        oRng.SetRange(iR1, iC1, iR2, iC2, oComp.sheetId)
        GetRngByStyle = oRng
    End Function

    ''' <summary>
    ''' 按XML定义设置单元格属性
    ''' </summary>
    Private Sub setSheetCellProps(ByVal oXml As XmlElement)
        Dim iFrom As Integer, iTo As Integer, iSheet As Integer, h As Integer, k As Integer
        Dim hashtable1 As Hashtable
        Dim nodeList As XmlNodeList
        Dim oNode As XmlElement, oChild As XmlElement
        Dim oFirst As XmlElement = CType(oXml.GetElementsByTagName("").Item(0), XmlElement)
        ' An attribute value minus one gives the zero-based index into both moArrV and
        ' moSheetInfo.
        iSheet = oXml.GetAttribute("") - 1
        oNode = CType(oXml.SelectSingleNode(""), XmlElement)
        Dim iStart As Integer, iEnd As Integer
        If oNode IsNot Nothing Then
            ' Each child gives an inclusive start and end, used here as row indexes h. For each of
            ' those rows, every column k up to the count read from moSheetInfo receives the
            ' property.
            For Each oChild In oNode.ChildNodes
                iStart = CInt(oChild.GetAttribute(""))
                iEnd = CInt(oChild.GetAttribute(""))
                For k = 0 To CallByName(moSheetInfo(iSheet), "", CallType.Get, "") - 1
                    For h = iStart To iEnd
                        hashtable1 = CType(moArrV(iSheet)(h)(k), Hashtable)
                        PubWeb.appendProp(hashtable1, "", -4)
                    Next
                Next
            Next
        End If
        oNode = CType(oXml.SelectSingleNode(""), XmlElement)
        If oNode IsNot Nothing Then
            ' Here the child ranges index columns h across every row k. Row 0 also receives an
            ' extra property.
            For Each oChild In oNode.ChildNodes
                iFrom = CInt(oChild.GetAttribute(""))
                iTo = CInt(oChild.GetAttribute(""))
                For k = 0 To CallByName(moSheetInfo(iSheet), "", CallType.Get, "") - 1
                    For h = iFrom To iTo
                        hashtable1 = CType(moArrV(iSheet)(k)(h), Hashtable)
                        If k = 0 Then
                            PubWeb.appendProp(hashtable1, "", "")
                        End If
                        PubWeb.appendProp(hashtable1, "", -4)
                    Next
                Next
            Next
        End If
        nodeList = oXml.SelectNodes("")
        ' Only row 0 is touched in this section. The node's attribute is converted to Double and
        ' then back to text before it is stored.
        For Each oNode In nodeList
            For Each oChild In oNode.ChildNodes
                iFrom = CInt(oChild.GetAttribute(""))
                iTo = CInt(oChild.GetAttribute(""))
                For h = iFrom To iTo
                    hashtable1 = CType(moArrV(iSheet)(0)(h), Hashtable)
                    PubWeb.appendProp(hashtable1, "", CStr(CDbl(oNode.GetAttribute("")) + 0) & "")
                Next
            Next
        Next
    End Sub

End Class

End Namespace
