Imports ADODB
Imports CLDBCommon
Imports ESCore3
Imports ESDm
Imports ESFpCore
Imports ESSocket
Imports Excel = Microsoft.Office.Interop.Excel
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO

Partial Friend Class XlCaseBook
    Inherits XlBook



#Region "大值类型判断"

    ''' <summary>
    ''' 数值/时间的大类型，不能仅用 VarValue 来区分
    ''' </summary>
    ''' <param name="v"></param>
    ''' <param name="bt"></param>
    ''' <param name="zeroIsNull">为0或'0'时是否为空</param>
    ''' <param name="timeFmt"></param>
    ''' <remarks></remarks>
    Friend Sub Xl_getV(ByRef v As Object, bt As CESEnum_BaseType, Optional ByRef bIsNull As Boolean = False, Optional ByVal zeroIsNull As Boolean = True, Optional timeFmt As CESEnum_TimeFmt = CESEnum_TimeFmt.cstYYYYMMDD, Optional ignoreChars As String = "")
        If IsError(v) Then v = ""
        ' A cell holding only a non-breaking space counts as empty.
        If CType(v, String) = ChrW(&HA0) Then v = ""

        ' 此处不能有空值判断，否则，如果文本型包括日期/数值，这两行的处理将收不到发生作用

        If Not bIsNull OrElse IsDBNull(v) OrElse IsNothing(v) Then
            ' 外部已经判断好，空值不再处理
        ElseIf bt = CESEnum_BaseType.cstBln_Number Then
            ' Non-numeric text leaves bIsNull unchanged, so it is not marked non-null here.
            If IsNumeric(v) Then
                ' 数值非0即为非空
                If v <> 0 Then
                    bIsNull = False
                ElseIf Not zeroIsNull Then
                    ' 数值0不认为是空，除非设置了空值的含义
                    bIsNull = False
                End If
            End If
        ElseIf bt = CESEnum_BaseType.cstBln_Date Then
            ' 文本型设置上时间格式，录入文本后，是时间类型错误不存储
            ' 年月日很方便，主要是考虑时分秒
            Dim isDate_ As Boolean
            ' Blank or "0" is never a date. Dates at or before OLE date 0 are also rejected.
            If Trim(CStr(v)) = "" Or v = "0" Then
                isDate_ = False
            ElseIf IsDate(v) Then
                If CType(v, Date).ToOADate <= 0 Then
                    isDate_ = False
                Else
                    isDate_ = True
                End If
            ElseIf IsNumeric(v) Then
                ' Numbers are read as dates through timeFmt, e.g. a yyyymmdd number when timeFmt
                ' is cstYYYYMMDD.
                v = F_NumToDate(v, 0, timeFmt)
                If v IsNot Nothing AndAlso CStr(v).Length > 0 AndAlso IsDate(CType(v, Date)) Then
                    isDate_ = True
                Else
                    isDate_ = False
                End If
            Else
                isDate_ = False
            End If

            If isDate_ Then
                bIsNull = False
            Else
                ' Anything that is not a valid date is stored as null.
                v = Nothing
                bIsNull = True
            End If
        Else
            ' 文本类型，取值，都是不需要转换的，用文本转成任意型都行
            '   与web界面保持一致，否则不利于bug流转
            PubFunc.IgnoreChar(ignoreChars, v)

            ' 除0/空的以外都是有效的（外键项，字典错误，仍然置入数据，校验或者显示不合要求，录入调整即可）
            If Len(v) > 0 Then bIsNull = zeroIsNull And CStr(v) = "0"
        End If
    End Sub

#End Region


    Private Sub Xl_getFldValue2Arr_(ByRef f As XlField, ByRef vFld As Object(), ByRef vFldFormula As Object(), fldIdxBaseOne As Integer,
            Optional hasMatchRng As Boolean = False, Optional ByRef rngLimit As XlRng = Nothing, Optional style As CESEnum_TabStyle = CESEnum_TabStyle.cstTsNone,
            Optional getFldFormula As Boolean = False, Optional ByVal inBatchImport As Boolean = False)

        Dim bIsNull As Boolean
        Dim r1 As Integer = f.Rng.r1, c1 As Integer = f.Rng.c1, r2 As Integer = f.Rng.r2, c2 As Integer = f.Rng.c2
        Dim rng_ As XlRng = f.Rng.Clone

        ' Clipping applies only when the limit is on the same sheet. If the ranges do not overlap,
        ' the field's own bounds are kept, e.g. field rows 5-20 with limit 10-30 gives rows 10-20.
        If hasMatchRng Then
            If rng_.sheetIdx = rngLimit.sheetIdx Then
                If style = CESEnum_TabStyle.cstTsRowFill OrElse _
                  style = CESEnum_TabStyle.cstTsRngMatchMerge AndAlso f.headMark = XlRowsType.cstHeadFld Then
                    If rngLimit.r2 >= rng_.r1 AndAlso rngLimit.r1 <= rng_.r2 Then '判断两行有无重叠
                        r1 = Max(rngLimit.r1, rng_.r1)
                        r2 = Min(rngLimit.r2, rng_.r2)
                    End If
                ElseIf style = CESEnum_TabStyle.cstTsColFill OrElse _
                   style = CESEnum_TabStyle.cstTsRngMatchMerge AndAlso f.headMark = XlRowsType.cstHeadData Then
                    If rngLimit.c2 >= rng_.c1 AndAlso rngLimit.c1 <= rng_.c2 Then '判断两列有无重叠
                        c1 = Max(rngLimit.c1, rng_.c1)
                        c2 = Min(rngLimit.c2, rng_.c2)
                    End If
                ElseIf style = CESEnum_TabStyle.cstTsRngMatchMerge AndAlso f.headMark = XlRowsType.cstHeadCross Then
                    If rngLimit.r2 >= rng_.r1 AndAlso rngLimit.r1 <= rng_.r2 AndAlso rngLimit.c2 >= rng_.c1 AndAlso rngLimit.c1 <= rng_.c2 Then '判断有无重叠
                        r1 = Max(rngLimit.r1, rng_.r1)
                        r2 = Min(rngLimit.r2, rng_.r2)
                        c1 = Max(rngLimit.c1, rng_.c1)
                        c2 = Min(rngLimit.c2, rng_.c2)
                    End If
                End If
                rng_.SetRng(r1, c1, r2, c2, -1)
            End If
        End If

        '-----------------------------------------------
        ' 表中字段值取得
        vFld(fldIdxBaseOne) = GetRngVal_(rng_)

        ' Only text values are written back to the array. Number and date cells are checked here
        ' but stay raw in vFld.
        If inBatchImport Then
            For r As Integer = 1 To UBound(vFld(fldIdxBaseOne), 1)
                For c As Integer = 1 To UBound(vFld(fldIdxBaseOne), 2)

                    bIsNull = True
                    Dim v As Object = vFld(fldIdxBaseOne)(r, c)
                    Dim vOriginal As Object = v

                    If f.BaseType = CESEnum_BaseType.cstBln_Number Then
                        ' zeroIsNull is False, so a 0 is kept as a value and not treated as empty.
                        Xl_getV(v, f.BaseType, bIsNull, False, f.TimeFmt)
                        If Not v Is Nothing AndAlso Not String.IsNullOrEmpty(CStr(v)) AndAlso Not IsNumeric(v) Then
                            Err.Raise(-1, , ResourceControl.GetErrMsg(ResourceControl.LoadResString("R54954", "@ 列是数字类型，值 @ 无效。"), f.FldName, v))
                        End If
                    ElseIf f.BaseType = CESEnum_BaseType.cstBln_Date Then
                        Xl_getV(v, f.BaseType, bIsNull, False, f.TimeFmt)
                        If Not vOriginal Is Nothing AndAlso Not String.IsNullOrEmpty(CStr(v)) AndAlso Not IsDate(v) Then
                            ' The message shows the original cell text, because v may already be
                            ' converted or cleared.
                            Err.Raise(-1, , ResourceControl.GetErrMsg(ResourceControl.LoadResString("R54955", "@ 列是时间类型，值 @ 无效。"), f.FldName, vOriginal))
                        End If
                    ElseIf f.BaseType = CESEnum_BaseType.cstBln_String Then
                        Xl_getV(v, f.BaseType, bIsNull, False, f.TimeFmt, f.IgnoreChar)
                        vFld(fldIdxBaseOne)(r, c) = v
                    End If

                Next
            Next
        End If
        If getFldFormula Then
            ' Formulas are read over the clipped range, matching the values.
            vFldFormula(fldIdxBaseOne) = m_oOperator.GetRngFormula_(rng_.sheetIdx, rng_.r1, rng_.c1, rng_.r2, rng_.c2)
        End If

    End Sub


    ''' <summary>
    ''' 行交叉信息转化为fields，通过指定ID/列名
    ''' </summary>
    ''' <param name="fldIds">意图为检索一部分字段内容，则输入逗号隔开的字段ID
    ''' 【注意】为空，则返回表中所有字段内容，否则检索指定ID的字段</param>
    ''' <param name="fldIdFst">为空检索表格所有列，获取得到真正有值的的第一列，好判断空</param>
    ''' <remarks></remarks>
    Private Function GetCrossFlds_(ByRef t As XlTable, headMark As Integer, ByVal fldIds As String, ByRef fldIdFst As String) As String
        Dim flds() As String = Nothing
        Dim f As XlField
        Dim res As String
        Dim idx As Integer

        Dim fldCount As Integer = t.FieldNum

        If Len(fldIds) > 0 Then
            flds = Split(fldIds, ",")
            ' 20150627: 支持字段ID为中文情况，如'交易树'
            fldCount = UBound(flds) + 1
        End If

        res = ""

        ' With fldIds given, the count comes from the list, and fields are looked up by "F" & id,
        ' not by position.
        For idx = 1 To fldCount
            If IsArray(flds) Then
                ' 数组序号从0开始，字段序号从1开始
                f = t.Item("F" & flds(idx - 1))
            Else
                f = t.Item(idx)
            End If

            With f
                If .headMark = headMark Then
                    If Len(fldIds) > 0 Then
                        fldIds = fldIds & ","
                    Else
                        fldIdFst = t.Item(idx).fldId
                    End If
                    res = res & CStr(.fldId)
                End If
            End With

        Next

        GetCrossFlds_ = res
    End Function

    ''' <summary>
    ''' 从 XL 取值入本地库表；主要用于调用者对数据进行缓存
    ''' </summary>
    ''' <param name="t"></param>
    ''' <param name="fldIds">字段ID,当实录数据时，可以指定有限几个特定字段，同时，flds的序号有意义
    ''' fldIds为空时，序号不知，任何字段都可以用，第一个有内容，那里的所有字段按序赋值</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Xl_2_localDb_1(Optional t As XlTable = Nothing, Optional ByVal fldIds As String = "", Optional ByVal inBatchImport As Boolean = False) As Boolean

        Dim fldIds_ As String()
        Dim fldAllFld As Boolean
        Dim cnt As Integer
        Dim i As Integer

        Dim f As XlField
        Dim v As Object
        Dim vRaw As Object

        Dim bIsNull As Boolean

        If fldIds = "" Then
            ' 所有字段都按数组序号排列，对整体生效；
            fldAllFld = True
            cnt = t.FieldCount
        Else
            fldAllFld = False
            fldIds_ = Split(fldIds, ",")
            cnt = fldIds_.Length
        End If

        ' "*" means every field is authorised; otherwise fldsHasAuth is a comma list of field ids.
        If m_oFillProp.fldsHasAuth <> "*" Then
            '只有一部分字段具有权限
            For i = 1 To t.FieldNum
                f = t.Item(i)
                If Not PubFunc.ItemExists(f.fldId, m_oFillProp.fldsHasAuth, ",") AndAlso f.BaseType = CESEnum_BaseType.cstBln_other Then
                    '当前字段不具有权限，且为底色
                    If fldAllFld OrElse PubFunc.ItemExists("F" & f.fldId, fldIds, ",") Then
                        ' cnt only decides whether any writable field is left. It is reset below
                        ' before the loop.
                        cnt -= 1
                    End If
                End If
            Next
        End If

        Dim tName As String = "T" & t.TabId

        Dim cStart As Integer
        If cnt > 0 Then

            cStart = 0
            Dim cs As New CLDBCommon.cESParams

            If fldAllFld Then
                cnt = t.FieldNum
            Else
                cnt = fldIds_.Length
            End If

            For i = 1 To cnt

                If fldAllFld Then
                    f = t.Item(i)
                Else
                    ' Entries of fldIds are item keys of the form "F" & fldId.
                    f = t.Item(fldIds_(i - 1))
                End If

                With f
                    If m_oFillProp.fldsHasAuth <> "*" AndAlso Not PubFunc.ItemExists(.fldId, m_oFillProp.fldsHasAuth, ",") Then
                        If f.BaseType = CESEnum_BaseType.cstBln_other Then
                            ' 没有权限的：不同客户端可能有的不一样
                            If fldAllFld OrElse PubFunc.ItemExists("F" & .fldId, fldIds, ",") Then
                                Continue For
                            End If
                        End If
                    End If

                    If FldIsBase64(f.fldId) Then
                        '文件类型独自处理
                        Continue For
                    End If

                    ' Fields with a False Status are not read or written.
                    If .Status Then
                        v = GetRngVal_(.Rng, True)
                        vRaw = v

                        bIsNull = True
                        ' zeroIsNull False: a 0 is stored as 0, not as null.
                        Xl_getV(v, .BaseType, bIsNull, False, .TimeFmt, .IgnoreChar)
                        If inBatchImport Then
                            If .BaseType = CESEnum_BaseType.cstBln_Number Then
                                If Not v Is Nothing AndAlso Not String.IsNullOrEmpty(CStr(v)) AndAlso Not IsNumeric(v) Then
                                    Err.Raise(-1, , ResourceControl.GetErrMsg(ResourceControl.LoadResString("R54954", "@ 列是数字类型，值 @ 无效。"), f.FldName, v))
                                End If
                            ElseIf .BaseType = CESEnum_BaseType.cstBln_Date Then
                                If Not vRaw Is Nothing AndAlso Not String.IsNullOrEmpty(CStr(v)) AndAlso Not IsDate(v) Then
                                    Err.Raise(-1, , ResourceControl.GetErrMsg(ResourceControl.LoadResString("R54955", "@ 列是时间类型，值 @ 无效。"), f.FldName, vRaw))
                                End If
                            End If
                        End If

                        ' cStart is the parameter index and only advances for columns actually
                        ' added.
                        DBHelper.SetColObject(cs, "F" & .fldId, v, DbType_(.BaseType), bIsNull, Nothing, False, cStart)

                        cStart += 1
                    End If

                End With

            Next

            ' The update is keyed by kk only and is skipped when no column was added.
            If cStart > 0 Then
                ' 有写入新值
                Dim csVals As New CLDBCommon.cESParams
                csVals.SetText(0, "kk", m_sKk, False, False, Nothing)
                m_oDbaLocal.UpdateTable(tName, cs, csVals, Nothing, Nothing, Nothing)
            End If

            ' Runs even when no plain column was written, so file fields are still filled.
            ComputeFileBase64(t, fldIds)
        End If

        Return True

    End Function

    Private Function FldIsBase64(rtfId As Integer) As Boolean
        Dim strFldsBase64 As String = m_oFillProp.fldsBase64
        If String.IsNullOrEmpty(strFldsBase64) Then
            Return False
        End If
        ' True when the id appears after a colon in fldsBase64, i.e. for the keys of
        ' GetBase64Flds. Those fields are written only by ComputeFileBase64, so the plain update
        ' skips them.
        Return strFldsBase64.Contains(":" & rtfId.ToString)
    End Function


    ''' <summary>
    ''' Base64:序号,字段ID:字段ID
    ''' </summary>
    Private Function GetBase64Flds(t As XlTable) As Dictionary(Of Integer, Integer)
        '序号，字段ID
        Dim arrBase64() As String
        Dim dic As New Dictionary(Of Integer, Integer)

        Dim strFldsBase64 As String = m_oFillProp.fldsBase64
        If String.IsNullOrEmpty(strFldsBase64) Then
            Return dic
        End If

        arrBase64 = strFldsBase64.Split(",")
        Dim fldItem As String
        Dim fldsTarget As Integer 'b64文本
        Dim fldsSource As Integer 'b64存储文件路径
        For Each fldItem In arrBase64
            ' CInt throws on an item without a numeric part on each side of the colon.
            fldsTarget = CInt(fldItem.Split(":")(0))
            fldsSource = CInt(fldItem.Split(":")(1))

            Dim f As XlField = m_oXlTabs.GetFld(fldsSource)
            ' Only pairs whose field belongs to table t are kept.
            If Not f.Parent Is t Then
                Continue For
            End If
            '一个附件分类可能对应多个图片字段
            If dic.ContainsKey(fldsSource) Then
                Continue For
            End If

            dic.Add(fldsSource, fldsTarget)
        Next

        Return dic
    End Function


    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="t"></param>
    ''' <remarks>适用于填充和导入</remarks>
    Private Sub ComputeFileBase64(t As XlTable, Optional ByVal fldIds As String = "")
        Dim dic As Dictionary(Of Integer, Integer) = GetBase64Flds(t)
        If dic Is Nothing OrElse dic.Count = 0 Then
            Return
        End If

        ' A transaction is opened and committed here only when none is open. Inside a caller's
        ' transaction, commit and rollback are left to the caller.
        Dim allowSelfTrans As Boolean = m_oDbaLocal.inTrans
        If Not allowSelfTrans Then
            m_oDbaLocal.BeginTrans()
        End If

        Try

            Dim cstTgtRow As Integer
            Dim cstTgtCol As Integer
            Dim cstSrcRow As Integer
            Dim cstSrcCol As Integer

            Dim fileName As String = "" '缓存最近一次文件路径
            Dim dicFilesInfo As New Dictionary(Of String, String)
            Dim sqlFileInfo As String = "select path from {0} where kk=? and rtfId={1} and r={2} and c={3}"
            Dim cs As New CLDBCommon.cESParams
            Dim csKK As New CLDBCommon.cESParams
            csKK.SetText(0, "kk", m_sKk, False, False, Nothing)
            Dim pic As New ESCasePic
            pic.Connect(g_newConnState, "", "")
            For Each fldBase64Target As Integer In dic.Keys '附件填充字段
                If fldIds <> "" AndAlso Not PubFunc.ItemExists("F" & fldBase64Target, fldIds, ",") Then
                    Continue For
                End If

                Dim f As XlField = m_oXlTabs.GetFld(fldBase64Target)
                ' The key of dic is the field after the colon and receives the Base64 text; the
                ' value before the colon is the attachment category rtfId. Its own field (fSrc)
                ' gives the source cell position and whether case_pic or case_link is read.
                Dim fileType As Integer = dic(fldBase64Target) '附件分类RtfID fldBase64Source
                Dim fSrc = m_oXlTabs.GetFld(fileType)
                Dim bUpdate As Boolean = False

                If t.Style = CESEnum_TabStyle.cstTsFixed Then
                    Dim val = GetRngVal_(f.Rng, True)
                    ' The cell holds the marker text, not the data. cstBase64Desc means this field
                    ' is already done.
                    If Not val Is Nothing AndAlso val.ToString = cstBase64Desc Then
                        '已经保存了Base64，不在处理
                        Continue For
                    End If

                    If Not val Is Nothing AndAlso val.ToString.StartsWith(cstBase64Desc_NeedCompute) Then
                        cstSrcRow = fSrc.Rng.r1
                        cstSrcCol = fSrc.Rng.c1
                        ' Cleared first, so that an empty string is stored when no path row exists
                        ' for this kk, rtfId and source cell.
                        val = ""

                        Using dr = m_oDbaLocal.ExecQuery(String.Format(sqlFileInfo, IIf(fSrc.BaseType = CESEnum_BaseType.cstBln_Pic, "case_pic", "case_link"), fileType, cstSrcRow, cstSrcCol), csKK, Nothing)
                            If Not dr.eof Then
                                val = PubFunc.File2Base64(dr.fieldsText("path", ""))
                                bUpdate = True
                            End If
                        End Using
                    End If

                    ' This runs for any other cell content too, and then the cell value itself is
                    ' written to the column.
                    cs.Clear()
                    cs.SetText(0, f.LocalName, CStr(val), False, False, Nothing)
                    m_oDbaLocal.UpdateTable(t.LocalName, cs, csKK, Nothing, Nothing, Nothing)

                    '标注base64已完成
                    If bUpdate Then m_oOperator.setRngVal_1(cstBase64Desc, t.SheetId, f.Rng.r1, f.Rng.c1, f.BaseType, False, False, False, False, False)

                ElseIf t.Style = CESEnum_TabStyle.cstTsRowFill OrElse t.Style = CESEnum_TabStyle.cstTsColFill Then
                    ' The LIKE prefix matches both cstBase64Desc and cstBase64Desc_NeedCompute, so
                    ' records already marked done are read again too.
                    Dim strCustomerCodeBase64 = String.Format(" (F{0} like '{1}%') ", fldBase64Target, cstBase64Desc)
                    Dim sqlGetKK As String = String.Format("select rn,F{0} from {1} where kk=? and ({2})", fldBase64Target, t.LocalName, strCustomerCodeBase64)
                    Using dr = m_oDbaLocal.ExecQuery(sqlGetKK, csKK, Nothing)
                        If Not dr.eof Then
                            '预加载客户资料文件路径信息
                            dicFilesInfo = pic.GetLocalFileInfo(m_sKk, fileType)
                        Else
                            Continue For
                        End If

                        While Not dr.eof
                            If t.Style = CESEnum_TabStyle.cstTsRowFill Then
                                ' rn is the 1-based record number within the fill area, e.g. rn 3
                                ' with source starting at row 10 gives sheet row 12; the target
                                ' cell shares that row.
                                cstSrcRow = dr.fieldsInt("rn", 0) + fSrc.Rng.r1 - 1
                                cstSrcCol = fSrc.Rng.c1
                                cstTgtRow = cstSrcRow
                                cstTgtCol = f.Rng.c1
                            ElseIf t.Style = CESEnum_TabStyle.cstTsColFill Then
                                cstSrcRow = fSrc.Rng.r1
                                cstSrcCol = dr.fieldsInt("rn", 0) + fSrc.Rng.c1 - 1
                                cstTgtRow = f.Rng.r1
                                cstTgtCol = cstSrcCol
                            End If

                            Dim base64Targe As String = ""
                            Dim tmpKey As String = String.Format("{0}-{1}-{2}", t.SheetId, cstSrcRow, cstSrcCol)
                            If dicFilesInfo.ContainsKey(tmpKey) Then
                                fileName = dicFilesInfo(tmpKey)
                                base64Targe = PubFunc.File2Base64(fileName)
                            End If

                            ' Rebuilt for every record so that the update is limited to this kk
                            ' and this rn.
                            csKK.Clear()
                            csKK.SetText(0, "kk", m_sKk, False, False, Nothing)
                            csKK.SetInt(1, "rn", dr.fieldsInt("rn", 0), False, Nothing)

                            cs.Clear()
                            cs.SetText(0, f.LocalName, base64Targe, False, False, Nothing)

                            m_oDbaLocal.UpdateTable(t.LocalName, cs, csKK, Nothing, Nothing, Nothing)
                            ' A missing file stores an empty string and clears the cell marker; a
                            ' found file stores the text and marks the cell done.
                            m_oOperator.setRngVal_1(IIf(base64Targe <> "", cstBase64Desc, ""), t.SheetId, cstTgtRow, cstTgtCol, f.BaseType, False, False, False, False, False)

                            dr.MoveNext()
                        End While
                    End Using

                End If

            Next

            If Not allowSelfTrans AndAlso m_oDbaLocal.inTrans Then
                m_oDbaLocal.CommitTrans()
            End If

        Catch ex As Exception
            If Not allowSelfTrans AndAlso m_oDbaLocal.inTrans Then
                m_oDbaLocal.RollbackTrans()
            End If
            ' The error is reported and not rethrown, so Xl_2_localDb_1 still returns True.
            ErrorControl.EchoError(ex, -1, "ComputeFileBase64", AppInstance.ExcelAppHwnd)
        End Try

    End Sub

    ''' <summary>
    '''
    ''' </summary>
    ''' <param name="rng"></param>
    ''' <param name="asOne">是否当前单元格单元值输出，而不含关联区域</param>
    ''' <param name="ignoreZero"></param>
    ''' <returns></returns>
    ''' <remarks>旧代码getRng_1</remarks>
    Friend Function GetRngVal_(ByRef rng As XlRng, Optional asOne As Boolean = False,
                    Optional ignoreZero As Boolean = False, Optional ByRef address As String = "") As Object
        Dim v1 As Object = m_oOperator.GetRngVal_(rng.sheetIdx, rng.r1, rng.c1, rng.r2, rng.c2, ignoreZero, address, asOne)
        Dim v3(,) As Object
        Dim rowStart As Integer, colStart As Integer, rowEnd As Integer, colEnd As Integer
        Dim rowRef As Integer

        If asOne Then
            ' Only the top-left value is returned, even for a multi-cell range.
            GetRngVal_ = v1(1, 1)
            Return GetRngVal_

        ElseIf rng.c1 = rng.c2 AndAlso rng.r2 - rng.r1 + 1 < UBound(v1) Then
            '查询行数大于range框大小，防止overflow发生。
            ReDim v3(rng.r2 - rng.r1, 0)
            ' With one column, the flat copy order is the row order.
            Array.Copy(v1, v3, rng.r2 - rng.r1 + 1)
            v1 = v3

        ElseIf rng.c1 = rng.c2 AndAlso (rng.r2 - rng.r1 + 1 = UBound(v1)) AndAlso v1.length <> (rng.r2 - rng.r1 + 1) Then
            '一列值但仅实际一个单元格地址，这样的二维数组访问出错
            If Not String.IsNullOrEmpty(address) Then
                Try
                    XlFunc.RngBound(address, rowStart, colStart, rowEnd, colEnd, "")
                    ReDim v3(rng.r2 - rng.r1, 0)
                    rowRef = rng.c1 - colStart + 1
                    For r As Integer = 1 To rng.r2 - rng.r1 + 1
                        '--- v1 实际为 1行[行数组]
                        v3(r - 1, 0) = v1(r, rowRef)
                    Next
                    GetRngVal_ = v3
                    Return GetRngVal_
                Catch ex As Exception
                    GetRngVal_ = v1
                    Return GetRngVal_
                End Try
            Else
                GetRngVal_ = v1
                Return GetRngVal_
            End If
        End If

        GetRngVal_ = v1

    End Function

    Private Function DbType_(bt As CESEnum_BaseType) As CLDBCommon.ESDataTypes
        Select Case bt
            Case CESEnum_BaseType.cstBln_Number
                Return CLDBCommon.ESDataTypes.ES_DOUBLE
            Case CESEnum_BaseType.cstBln_Date
                Return CLDBCommon.ESDataTypes.ES_DATETIME
            Case Else
                ' Every other base type, including pictures, is stored as text.
                Return CLDBCommon.ESDataTypes.ES_VARCHAR
        End Select
    End Function


End Class
