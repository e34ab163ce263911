' Moves a case workbook's data into database tables and handles its pictures through the
' clipboard. SaveNodeData2LocalDB parses XML of edited values and, inside a local transaction,
' updates single-row tables or inserts rows into detail, horizontal and cross tables keyed by
' m_sKk. Xl_2_Db first creates big tables for each detail, horizontal or cross table whose data
' volume fails the matching Check*DataNum test, collecting their ids. It then writes only those
' ids' XlTables, through Xl_2_Db_n, into session-prefixed temporary tables and records each one's
' largest rn. RemoveBigTable drops the same kinds of big tables.
Imports ES.Data.Models
Imports ESFPCore.DataInterface
Imports ESFPCore.DataModel
Imports ESFPCore.Models
Imports System.Drawing.Imaging
Imports System.Linq
Imports System.Windows.Forms
Imports CLDBCommon
Imports ESCore3
Imports ESFPCore


Partial Friend Class XlCaseBook
    Inherits XlBook

#Region "公有函数"
    
    ''' <summary>
    ''' Rewrites each child element's HANDLE attribute from a shape handle into a handle of a copied
    ''' picture of that shape, and returns the result through the ByRef string.
    ''' </summary>
    Private Sub AdjustShapeXml(ByRef shapeXml As String)
        ' An empty string is returned unchanged without being parsed.
        If Len(shapeXml) = 0 Then Exit Sub

        Dim doc As System.Xml.XmlDocument
        Dim e As System.Xml.XmlElement
        Dim shapeHandle As String
        Dim newHandle As Integer
        Dim shapeObj As Object
        Dim i As Integer

        doc = New System.Xml.XmlDocument
        shapeObj = Nothing
        doc.LoadXml(shapeXml)
        i = 0
        For Each e In doc.DocumentElement.ChildNodes
            shapeHandle = e.GetAttribute("HANDLE")
            ' If any handle has no shape, the method exits and shapeXml keeps its input value, so
            ' handles already changed in doc are discarded.
            shapeObj = m_oOperator.GetShapeObject(shapeHandle)

            If shapeObj Is Nothing Then
                Exit Sub
            End If

            '复制形状到剪切板

            If shapeObj.Type = CESShapeType.CESOLEControlObject Then
                ' The picture is placed on the clipboard and read back as an enhanced metafile.
                shapeObj.CopyPicture(2, cstXLPICTURE)
                If IsClipboardFormatAvailable(cstCFENHMETAFILE) Then
                    OpenClipboard(0)
                    newHandle = GetClipboardData(cstCFENHMETAFILE)
                    CloseClipboard()
                    ' The clipboard keeps ownership of the handle from GetClipboardData, so the
                    ' metafile is copied to get a handle the code owns after the clipboard
                    ' changes.
                    newHandle = CopyEnhMetaFile(newHandle, Nothing)
                Else
                    newHandle = False
                End If
            ElseIf shapeObj.type = CESShapeType.CESPicture Then
                ' Pictures go through clipboard format 2 instead, and CopyImage duplicates the
                ' clipboard-owned image handle.
                shapeObj.CopyPicture(1, 2)

                If IsClipboardFormatAvailable(2) Then
                    OpenClipboard(0)
                    newHandle = GetClipboardData(2)
                    CloseClipboard()

                    newHandle = CopyImage(newHandle, 0, 0, 0, 4)
                Else
                    ' False converts to 0 in the Integer, so the missing-format case and other
                    ' shape types (set to 0 below) store the same handle.
                    newHandle = False
                End If
            Else
                newHandle = 0
            End If

            e.SetAttribute("HANDLE", newHandle)

        Next

        ' Only a complete pass reaches this point and serializes the edited document.
        shapeXml = doc.OuterXml

    End Sub
    
    ''' <summary>
    ''' Expects child "table" elements named by TabName, each with a "fields" element. For
    ''' single-row tables each field node carries name and value attributes. For the other styles
    ''' each field node's children carry one row value each in their name attribute.
    ''' </summary>
    Friend Sub SaveNodeData2LocalDB(ByVal datasNode As System.Xml.XmlElement)

        '@功能：将记录编辑界面的数据保存到本地库中。
        '@Param：datasNode――编辑数据
        '@返回：无

        Dim nFld As Integer
        Dim fldNum As Integer
        Dim findFld As Boolean


        Dim transStarted As Boolean
        Dim stmt As String

        Dim oTable As XlTable

        Dim TransCount As Integer
        Dim nRow As Integer
        Dim arrVals() As Object
        Dim arrRowVals() As Object
        Dim nPos As Integer

        ' A null node or one with no children writes nothing and opens no transaction.
        If datasNode Is Nothing OrElse datasNode.HasChildNodes = False Then Exit Sub

        ' A transaction is begun, committed or rolled back here only when none was open, so a
        ' caller's open transaction stays under the caller's control.
        transStarted = m_oDbaLocal.inTrans
        If Not transStarted Then m_oDbaLocal.BeginTrans()

        Try
            For Each oTable In m_oXlTabs
                Dim nodeValues As New Hashtable
                Dim tableNode As System.Xml.XmlElement
                Dim n As Integer
                Dim fieldsNode As System.Xml.XmlElement

                n = 0
                fldNum = oTable.FieldNum

                Dim localTableName = oTable.LocalName
                ' Tables missing from the XML, or with an empty table or fields node, are skipped.
                tableNode = datasNode.SelectSingleNode("table[@name ='" & oTable.TabName & "']")
                If tableNode Is Nothing OrElse tableNode.HasChildNodes = False Then
                    Continue For
                Else
                    fieldsNode = tableNode.SelectSingleNode("fields")
                    If fieldsNode Is Nothing OrElse fieldsNode.HasChildNodes = False Then
                        Continue For
                    Else
                        Dim fieldNodeTemp As System.Xml.XmlElement
                        Select Case oTable.Style
                            Case CESEnum_TabStyle.ES_VERTICAL '单头
                                For Each fieldNodeTemp In fieldsNode.ChildNodes
                                    ' Hashtable.Add throws on a repeated field name, which rolls
                                    ' back the whole save.
                                    nodeValues.Add(fieldNodeTemp.GetAttribute("name"), fieldNodeTemp.GetAttribute("value"))
                                Next

                            Case CESEnum_TabStyle.ES_DETAIL, CESEnum_TabStyle.ES_HORIZONTAL, CESEnum_TabStyle.TE_CROSS '表体
                                '主表没有保存数据时，单头对应的表体可能也没有 这里需要判断一下
                                For Each fieldNodeTemp In fieldsNode.ChildNodes
                                    ' For local names containing an underscore, field nodes that
                                    ' match no field of this table are skipped.
                                    If localTableName.IndexOf("_") > -1 Then
                                        '单头字段对应的表体不算在内
                                        findFld = False
                                        For nFld = 1 To oTable.FieldNum
                                            Dim oFld As XlField = oTable.Item(nFld)
                                            If fieldNodeTemp.GetAttribute("name") = oFld.FldName Then
                                                findFld = True
                                                Exit For
                                            End If
                                            oFld = Nothing
                                        Next
                                        If Not findFld Then Continue For
                                    End If

                                    ' One slot per row value; a field node with no children yields
                                    ' an empty array.
                                    ReDim arrVals(fieldNodeTemp.ChildNodes.Count - 1)
                                    Dim nIdx As Integer
                                    nIdx = 0
                                    ' n ends as the longest value list among the fields, which
                                    ' sets how many rows are inserted.
                                    n = Max(n, fieldNodeTemp.ChildNodes.Count)

                                    Dim fieldTemp As System.Xml.XmlElement
                                    For Each fieldTemp In fieldNodeTemp
                                        arrVals(nIdx) = fieldTemp.GetAttribute("name")
                                        nIdx = nIdx + 1
                                    Next

                                    nodeValues.Add(fieldNodeTemp.GetAttribute("name"), arrVals)
                                Next

                                '2007-12-17，主写单头，副写表体的情况，临时表单头多一条记录
                                If localTableName.IndexOf("_1") > -1 Then
                                    TransCount = n
                                ElseIf localTableName.IndexOf("_2") > -1 Then '副表
                                    nRow = n
                                End If
                                ' TransCount and nRow are declared outside the table loop, so a
                                ' cross table uses the counts left by earlier tables whose names
                                ' contain "_1" and "_2". For example, 3 and 4 give 12 row slots.
                                If oTable.Style = CESEnum_TabStyle.TE_CROSS Then
                                    ReDim arrRowVals(TransCount * nRow - 1)
                                Else
                                    ReDim arrRowVals(n - 1)
                                End If
                            Case Else
                                '不会发生
                        End Select

                        Dim sFieldNames As String = ""
                        Dim sFieldValues As String = ""
                        stmt = ""
                        For nFld = 1 To fldNum
                            Dim oFld As XlField
                            oFld = oTable.Item(nFld)

                            ' Fields absent from the XML are left out of the column list and the
                            ' statement.
                            If Not nodeValues.ContainsKey(oFld.FldName) Then
                                Continue For
                            End If
                            Select Case oTable.Style
                                Case CESEnum_TabStyle.ES_VERTICAL
                                    ' Builds assignments such as COL='it''s', doubling single
                                    ' quotes so values stay inside the SQL literal.
                                    Call ESCore3.PubFunc.AppItemToList(oFld.LocalName & "='" & Replace(CStr(nodeValues(oFld.FldName)), "'", "''") & "'", sFieldValues, ",", True)
                                Case CESEnum_TabStyle.ES_DETAIL, CESEnum_TabStyle.ES_HORIZONTAL
                                    '2007-12-19修改，处理已做修改，更新表时，字段个数与记录集取回的不一致的问题，补充到与记录集取回字段个数一样
                                    ESCore3.PubFunc.AppItemToList(oFld.LocalName, sFieldNames, ",")
                                    arrVals = nodeValues(oFld.FldName)
                                    For nPos = 0 To n - 1
                                        ' Fields with fewer values than n are padded with '' so
                                        ' every row string has one item per column. For example, 2
                                        ' values with n = 3 give '' in row 3.
                                        If nPos > UBound(arrVals) Then
                                            ESCore3.PubFunc.AppItemToList("''", arrRowVals(nPos), ",", True)
                                        Else
                                            ESCore3.PubFunc.AppItemToList("'" & Replace(CStr(arrVals(nPos)), "'", "''") & "'", arrRowVals(nPos), ",", True)
                                        End If

                                    Next nPos
                                Case CESEnum_TabStyle.TE_CROSS
                                    ESCore3.PubFunc.AppItemToList(oFld.LocalName, sFieldNames, ",")
                                    arrVals = nodeValues(oFld.FldName)
                                    ' Cross tables fill TransCount * nRow slots in one flat
                                    ' sequence, padded the same way.
                                    For nPos = 0 To TransCount * nRow - 1
                                        If nPos > UBound(arrVals) Then
                                            ESCore3.PubFunc.AppItemToList("''", arrRowVals(nPos), ",", True)
                                        Else
                                            ESCore3.PubFunc.AppItemToList("'" & Replace(CStr(arrVals(nPos)), "'", "''") & "'", arrRowVals(nPos), ",", True)
                                        End If

                                    Next nPos
                            End Select
                            oFld = Nothing
                        Next nFld


                        Select Case oTable.Style
                            Case CESEnum_TabStyle.ES_VERTICAL
                                If Len(sFieldValues) > 0 Then
                                    ' The single row for the current case is updated in place by
                                    ' its kk value.
                                    stmt = "update @t set @f where kk='@kk'"
                                    stmt = Replace(stmt, "@t", localTableName, 1, -1, vbBinaryCompare)
                                    stmt = Replace(stmt, "@f", sFieldValues, 1, -1, vbBinaryCompare)
                                    stmt = Replace(stmt, "@kk", m_sKk, 1, -1, vbBinaryCompare)
                                    m_oDbaLocal.ExecSql(stmt)
                                End If
                            Case CESEnum_TabStyle.ES_DETAIL, CESEnum_TabStyle.ES_HORIZONTAL
                                Dim isDetail As Boolean
                                If Len(sFieldNames) > 0 Then
                                    ' Detail tables and tables whose local name ends in "_2" are
                                    ' numbered by rn; the other horizontal tables by cn.
                                    If oTable.Style = CESEnum_TabStyle.ES_DETAIL Then
                                        isDetail = True
                                    ElseIf localTableName.EndsWith("_2") Then
                                        isDetail = True
                                    Else
                                        isDetail = False
                                    End If

                                    For nPos = 0 To arrRowVals.Length - 1
                                        Call ESCore3.PubFunc.AppItemToList("kk", sFieldNames, ",", False)
                                        Call ESCore3.PubFunc.AppItemToList(IIf(isDetail, "rn", "cn"), sFieldNames, ",", False)
                                        ' INSERT ... SELECT with an aggregate always yields
                                        ' exactly one row, numbered as the current count of rows
                                        ' for this kk plus one. For example, 5 existing rows give
                                        ' the new row number 6, and an empty table gives 1.
                                        stmt = "insert into @t (@f) select @val,'@kk',@maxrncn from @t where kk='@kk'"
                                        stmt = Replace(stmt, "@t", localTableName, 1, -1, vbBinaryCompare)
                                        stmt = Replace(stmt, "@f", sFieldNames, 1, -1, vbBinaryCompare)
                                        stmt = Replace(stmt, "@kk", m_sKk, 1, -1, vbBinaryCompare)
                                        stmt = Replace(stmt, "@val", arrRowVals(nPos), 1, -1, vbBinaryCompare)
                                        stmt = Replace(stmt, "@maxrncn", IIf(isDetail, "count(rn) + 1", "count(cn) + 1"), 1, -1, vbBinaryCompare)
                                        m_oDbaLocal.ExecSql(stmt)
                                    Next
                                End If
                            Case CESEnum_TabStyle.TE_CROSS
                                If Len(sFieldNames) > 0 Then
                                    ' Each slot becomes one row with explicit coordinates instead
                                    ' of a counted number.
                                    For nPos = 0 To arrRowVals.Length - 1
                                        Call ESCore3.PubFunc.AppItemToList("kk,rn,cn", sFieldNames, ",", False)
                                        stmt = "insert into @t (@f) values (@val,'@kk',@rn,@cn)"
                                        stmt = Replace(stmt, "@t", localTableName, 1, -1, vbBinaryCompare)
                                        stmt = Replace(stmt, "@f", sFieldNames, 1, -1, vbBinaryCompare)
                                        stmt = Replace(stmt, "@kk", m_sKk, 1, -1, vbBinaryCompare)
                                        stmt = Replace(stmt, "@val", arrRowVals(nPos), 1, -1, vbBinaryCompare)
                                        ' The flat index is split by nRow. For example, with nRow
                                        ' = 4, nPos = 6 gives rn 2 and cn 3.
                                        stmt = Replace(stmt, "@rn", nPos \ nRow + 1, 1, -1, vbBinaryCompare)
                                        stmt = Replace(stmt, "@cn", nPos Mod nRow + 1, 1, -1, vbBinaryCompare)
                                        m_oDbaLocal.ExecSql(stmt)
                                    Next nPos
                                End If
                        End Select
                    End If
                End If

            Next

            If Not transStarted AndAlso m_oDbaLocal.inTrans Then m_oDbaLocal.CommitTrans()
        Catch ex As Exception
            ' Only the message is rethrown, so the original exception type and stack are not
            ' passed on.
            If Not transStarted AndAlso m_oDbaLocal.inTrans Then m_oDbaLocal.RollbackTrans()
            Throw New Exception(ex.Message)
        End Try
    End Sub
    
    ''' <summary>
    ''' Returns True when there are no tables or when every collected table was written, and False
    ''' after echoing the first error.
    ''' </summary>
    Private Function Xl_2_Db(Optional ByVal inBatchImport As Boolean = False) As Boolean

        Dim tabCount As Integer
        Dim nTab As Integer
        Dim oXlTable As XlTable

        '*** 清除所有表中提示信息（同时提示信息的功能会自动关闭）
        tabCount = m_oTabs.Count
        ' With no tables, the fill-prompt styles are neither cleared nor restored.
        If tabCount = 0 Then
            Xl_2_Db = True
            Exit Function
        End If
        m_oOperator.ClearStyleOfFillPromptCell_All()

        '写大表
        Dim strTmp As String = ""

        Dim oESRtRepo As ESRtTableRepo

        oESRtRepo = New ESRtTableRepo
        oESRtRepo.Connect(g_newConnState, "", "")
        ' m_oTabs is indexed from 0 here, while m_oXlTabs below is indexed from 1.
        For nTab = 0 To tabCount - 1
            Dim tmpTab As ESRtTable = m_oTabs(nTab)
            If tmpTab.Style = CESEnum_TabStyle.TE_CROSS Then
                ' A True result means the volume is small enough, so no big table is created and
                ' the id is not collected.
                If CheckCrossTableDataNum() Then
                    Continue For
                End If
                If Not oESRtRepo.CreateBigCrossTable(tmpTab) Then
                    ' The repository's error number and text are read through its ESBaseObj base
                    ' before returning.
                    JalbeLia.ErrorControl.EchoError(AppInstance.ExcelAppHwnd, CType(oESRtRepo, ESBaseObj).ErrNumber, CType(oESRtRepo, ESBaseObj).ErrDescription, "Xl_2_Db")
                    Return False
                Else
                    ESCore3.PubFunc.AppItemToList(tmpTab.Id, strTmp)
                End If

            ElseIf tmpTab.Style = CESEnum_TabStyle.ES_DETAIL OrElse tmpTab.Style = CESEnum_TabStyle.ES_HORIZONTAL Then


                If CheckDetailTableDataNum(Me.XlTables.ItemById(tmpTab.Id)) Then
                    Continue For
                End If
                If Not oESRtRepo.CreateBigDetailTable(tmpTab) Then
                    JalbeLia.ErrorControl.EchoError(AppInstance.ExcelAppHwnd, CType(oESRtRepo, ESBaseObj).ErrNumber, CType(oESRtRepo, ESBaseObj).ErrDescription, "Xl_2_Db")
                    Return False
                Else
                    ESCore3.PubFunc.AppItemToList(tmpTab.Id, strTmp)
                End If
            End If
        Next

        '写小表
        tabCount = m_oXlTabs.Count()
        For nTab = 1 To tabCount
            oXlTable = m_oXlTabs.Item(nTab)
            ' Tables whose ids were not collected are skipped; the error echoed on failure is the
            ' one Xl_2_Db_n stored in m_err.
            If ESCore3.PubFunc.ItemExists(oXlTable.TabId, strTmp) AndAlso Xl_2_Db_n(oXlTable, inBatchImport) = False Then
                Call JalbeLia.ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Me.m_err.ErrNumber, Me.m_err.ErrDescription, "Xl_2_Db")
                Return False
            End If
        Next nTab


        '*** 还原所有表中提示信息（同时提示信息的功能会自动开启）
        m_oOperator.SetStyleOfFillPromptCell_All()

        Return True

    End Function

    
    ''' <summary>
    ''' Gathers the values of fields whose Status is True, hands them to the batch-insert helpers,
    ''' then sets t.MaxRn. Returns False, with the error in m_err, when anything throws.
    ''' </summary>
    Private Function Xl_2_Db_n(ByVal t As XlTable, Optional ByVal inBatchImport As Boolean = False) As Boolean

        '********************************
        '* 功　　能：写一个表到数据库的临时表中（无论是否更改、是否有真实数据）
        '*********************************

        Dim nFld As Integer

        Dim oxlField As XlField
        Dim nRows As Integer
        Dim statement As String
        Dim isChar As Boolean

        Dim params As cESParams
        Dim rs As IESRecordset
        Dim dbaTmp As IDBAccessor
        Dim cncstr As String
        Dim sesPrefix As String
        Dim tmpTableName As String

        Dim nRcount As Integer
        Dim arrV_DB(), arrV() As Object

        Try
            ' The temporary table name combines an S, the session id and the table's local name.
            sesPrefix = "S" & g_newConnState.loginInfo.sesId
            tmpTableName = sesPrefix & "_" & t.LocalName
            cncstr = ""
            nRows = t.FieldNum
            ' A table with no fields counts as written.
            If nRows <= 0 Then Return True

            Dim arrValues() As String = Nothing
            Dim arrVals(,) As Object = Nothing
            ' Sized FieldNum + 1 so values can be stored from index 1 up to the number of included
            ' fields.
            ReDim arrV_DB(nRows)
            ReDim arrV(nRows)
            nRcount = 0

            '2.拼接数据
            For nFld = 1 To nRows
                oxlField = t.Item(nFld)
                If oxlField Is Nothing Then
                    Err.Raise(-1, Description:=ResourceControl.LoadResString("R28600"))
                End If
                ' Fields whose Status is not True are skipped and do not advance the index.
                If oxlField.Status <> True Then
                    Continue For
                End If
                nRcount = nRcount + 1
                isChar = oxlField.BaseType = CESEnum_BaseType.CET_CHARACTER
                Me.Xl_getFldValue2Arr_(oxlField, arrV_DB, arrV, nRcount, False, Nothing, t.Style, isChar, inBatchImport)

            Next nFld

            '4.写数据到临时表中


            dbaTmp = DBHelper.CreateDba(g_newConnState, "")  '肯定是写临时库

            '采用插入式时，修改之前逻辑不合理（主要是单元格没有修改默认空时，也要更新数据库），只保留修改过的单元格，删除用到的是空字符串的情况
            If t.Style <> CESEnum_TabStyle.TE_CROSS Then
                Me.Xl_getArrVForBatchIns1_2DB(arrV_DB, arrV, t)
            Else
                ' Cross tables pass only the first collected value entry and the first field.
                Me.Xl_getArrVForBatchIns_x_(tmpTableName, arrV_DB(1), t(1), dbaTmp, False)
            End If

            '增加返回最大行，列号
            statement = "select isnull(max(rn),0) as maxRn from " & tmpTableName & " where kk=?"
            ' Oracle lacks isnull, so COALESCE is used instead; an empty table gives 0 for MaxRn.
            If dbaTmp.DBMSType = DBMSTypes.DBMS_Oracle Then
                statement = statement.Replace("isnull", "COALESCE")
            End If
            params = New cESParams
            params.SetText(0, "kk", m_sKk)
            rs = dbaTmp.ExecQuery(statement, params)
            Using rs
                t.MaxRn = rs.fields(0, 0)
            End Using


            Return True

        Catch ex As Exception
            ' The function then falls through to its default return value of False.
            Me.m_err.SetError(ex)
        End Try

    End Function
    
    ''' <summary>
    ''' Returns True when the table stays out of a big table and False when its data goes to one.
    ''' </summary>
    Private Function CheckDetailTableDataNum(ByVal oXlTable As XlTable) As Boolean

        '返回False，数据量大，需要保存到大表中

        Dim nCount As Integer

        ' While m_bHasURuleWhenSave is set, no table uses a big table.
        If m_bHasURuleWhenSave Then
            Return True
        End If


        '********* 单头或横向无大表
        If oXlTable Is Nothing Then
            Return True
        End If
        If oXlTable.Status = False Then
            Return True
        End If
        If oXlTable.Style = CESEnum_TabStyle.ES_VERTICAL OrElse oXlTable.Style = CESEnum_TabStyle.TE_CROSS Then
            Return True
        End If
        If oXlTable.IsCross Then
            Return True
        End If

        '********* 检查数据量，超过40万就用大表
        nCount = oXlTable.RecNum * oXlTable.FieldCount
        ' Record count times field count is compared with 400000. For example, 10000 records with
        ' 40 fields give exactly 400000, which returns False.
        If nCount >= 400000 Then
            Return False
        Else
            Return True
        End If


    End Function
    
    ''' <summary>
    ''' Returns True only when the largest rn product over all cross tables for this kk is below
    ''' 65535. Otherwise it falls through to the default False.
    ''' </summary>
    Private Function CheckCrossTableDataNum() As Boolean
        Dim nCount As Integer = 0
        Dim params As New cESParams
        Dim rs As IESRecordset
        ' Both placeholders take m_sKk, once for each subquery.
        params.SetText(0, "kk", m_sKk)
        params.SetText(1, "kk", m_sKk)
        ' Every cross table is checked on each call, not only the table the caller is looking at.
        For Each tmpTab As ESRtTable In m_oTabs

            If tmpTab.Style = CESEnum_TabStyle.TE_CROSS Then

                Dim str As String = "select t1.c * t2.r as cnt from "
                ' ifnull turns a missing max(rn) into 1. For example, maxima of 300 and 250 give
                ' 75000, which is not below 65535, so the result is False.
                str = str & "(select ifnull(max(rn),1) as c from T" & tmpTab.Id & "_1 where kk=?) t1,"
                str = str & "(select ifnull(max(rn),1) as r from T" & tmpTab.Id & "_2 where kk=?) t2"

                rs = m_oDbaLocal.ExecQuery(str, params)
                Using rs
                    If rs.fields(0, 0) > nCount Then
                        nCount = rs.fields(0, 0)
                    End If
                End Using
            End If
        Next
        If nCount < 65535 Then
            Return True
        End If
    End Function
    
    ''' <summary>
    ''' Drops big tables for the same styles Xl_2_Db creates them for, ignoring each call's result.
    ''' </summary>
    Public Sub RemoveBigTable()
        Dim tabCount As Integer
        Dim nTab As Integer

        tabCount = m_oTabs.Count
        If tabCount = 0 Then
            Exit Sub
        End If
        Dim tmp As New ESRtTableRepo
        tmp.Connect(g_newConnState, "", "")
        For nTab = 0 To tabCount - 1
            If m_oTabs(nTab).Style = CESEnum_TabStyle.TE_CROSS Then
                Call tmp.RemoveBigCrossTable(m_oTabs(nTab))
            ElseIf m_oTabs(nTab).Style = CESEnum_TabStyle.ES_DETAIL OrElse m_oTabs(nTab).Style = CESEnum_TabStyle.ES_HORIZONTAL Then
                Call tmp.RemoveBigDetailTable(m_oTabs(nTab))
            End If
        Next
    End Sub
    
    ''' <summary>
    ''' The operator fills the file path, L and the size through its ByRef arguments; a picture is
    ''' added only when it reports success, using ActF's size limit and compression setting.
    ''' </summary>
    Public Sub PastePicFromClipboard()
        Dim sLocalFile As String
        Dim L As Integer, nWidth As Integer, nHeight As Integer
        sLocalFile = ""
        If m_oOperator.PastePicFromClipboard(sLocalFile, L, nWidth, nHeight) Then
            Call AddPicture(sLocalFile, L, nWidth, nHeight, ActF.FileSizeLimit, ActF.AutoCompress)
        End If
    End Sub
    



#End Region


End Class
