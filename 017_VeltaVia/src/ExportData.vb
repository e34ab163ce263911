Option Compare Text

Public Class ExportData

    ''' <summary>
    ''' Writes the main table and, when detail tables apply, each further table either into the one
    ''' chosen file or, when multiFile is True, into a separate file per further table. The
    ''' parameters wftId, state and state1 are not read here.
    ''' </summary>
    Friend Shared Sub ExportToTxt(ByVal multiFile As Boolean, ByVal tabName As String, ByVal grd As Ocx11.MyGrid, ByVal realType As CESEnum_DataTvType, ByVal hiddenCols As String, ByVal wftId As Integer, ByVal state As CESEnum_wiState, ByVal state1 As CESEnum_wiState1, ByVal tabs As ESRtTables, ByVal rcId As Integer, ByVal wiId As Integer, ByVal canExport As Integer, ByVal exportT As Boolean)
        ' Any failing statement passes control to ErrHand.
        On Error GoTo ErrHand
        Dim multi, exportAble, exportTmp As Boolean
        Dim col, vPos, k, rowc, colCount, cArr, r As Integer
        Dim c As Integer
        Dim f As System.IO.StreamWriter
        Dim rs As CLDBCommon.IESRecordset
        Dim rec As Integer
        Dim fn, filePath, fName As String
        Dim str As String = ""
        Dim fStr As String = ""
        Dim fld As String
        Dim colName As String
        Dim tmpRcIds As String = ""

        ' The loop stops at the first checked row, so selectedC is only ever 0 or 1 and just
        ' answers whether anything is checked.
        Dim selectedC As Integer
        If grd.ChkMultiSelect Then
            selectedC = 0
            For r = 0 To grd.RowCount - 1
                If grd.Checked(r) Then
                    selectedC += 1
                    Exit For
                End If
            Next
            If selectedC = 0 Then
                ErrorControl.EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(CESEnum_DbMsg.DBM_NoDataSelected), ResourceControl.LoadResString(CESEnum_GlobalResStr.GRS_ExportData)))
                Exit Sub
            End If
        End If

        Dim dftPathStr As String
        dftPathStr = SettingXmlHelper.GetDftPath(CESEnum_pathType.ExportData)
        filePath = ModFolder.SelectFileDlg(ResourceControl.LoadResString(CESEnum_SysStr.SsExportDataFilter), False, dftPathStr)
        If filePath = vbNullString Then
            Exit Sub
        End If

        fn = ""
        ' vPos > 1 keeps the folder with its trailing backslash, e.g. "C:\out\" from
        ' "C:\out\data.csv"; with no backslash fn stays "" and the default path is not updated.
        vPos = InStrRev(filePath, "\")
        If vPos > 1 Then
            fn = Left(filePath, vPos)
            SettingXmlHelper.SetDftPath(CESEnum_pathType.ExportData, fn)
        End If

        ' Only when the file name after the last backslash has no dot is ".txt" appended to filePath.
        ' fName and fld are used only for the per-table file names built below.
        k = InStrRev(filePath, "\")
        If k >= 0 And k < Len(filePath) Then
            fStr = Mid(filePath, k + 1)
        Else
            fStr = filePath
        End If
        ' Worked example: "C:\out\data.csv" gives fName "data" and fld ".csv", so the per-table
        ' files become "C:\out\data-0.csv", "C:\out\data-1.csv" and so on; "C:\out\data" is
        ' written as "C:\out\data.txt" while its per-table files get no extension.
        k = InStrRev(fStr, ".")
        If k > 0 Then
            fName = Left(fStr, k - 1)
            fld = Mid(fStr, k)
        Else
            fName = fStr
            fld = ""
            filePath = filePath & ".txt"
        End If

        ' The second argument True opens the file for appending, so anything already in the file
        ' is kept ahead of this export.
        f = New System.IO.StreamWriter(filePath, True) 'open file stream


        ' Each table block is its name, a line holding a single tab, a header line and then one
        ' line per row, every cell followed by a tab.
        str = tabName
        f.WriteLine(str)


        f.WriteLine(vbTab)

        colCount = grd.ColumnCount
        str = ""
        ' With a checkbox column the loop runs from 2 and subtracts 1, so grid indexes 1 to
        ' ColumnCount-1 are read; without it indexes 1 to ColumnCount are read. Index 0 is never
        ' exported.
        For col = 1 + IIf(grd.ChkMultiSelect, 1, 0) To colCount
            ' Wrapping both the list and the item in vbCrLf makes this an exact entry match: for
            ' hiddenCols "2" & vbCrLf & "5", column 5 is found, but column 15 does not match the
            ' entry "5".
            If InStr(1, vbCrLf & hiddenCols & vbCrLf, vbCrLf & col - IIf(grd.ChkMultiSelect, 1, 0) & vbCrLf) <= 0 Then
                str &= grd.Columns(col - IIf(grd.ChkMultiSelect, 1, 0)).HeaderText & vbTab
            End If
        Next
        f.WriteLine(str)

        Dim tmpCols As String = ""
        ' Names (or aliases when set) of the first table's CES_RLFBase fields, one per line; grid
        ' columns with those header texts are read differently below.
        If Not (tabs Is Nothing) AndAlso tabs.Count > 0 Then
            With tabs.Item(0)
                For k = 0 To .Fields.Count - 1
                    If .Fields.Item(k).BaseType = CESEnum_BaseType.CES_RLFBase Then
                        If String.IsNullOrEmpty(.Fields.Item(k).Alias) Then
                            AppItemToList(.Fields.Item(k).Name, tmpCols, vbCrLf, False)
                        Else
                            AppItemToList(.Fields.Item(k).Alias, tmpCols, vbCrLf, False)
                        End If
                    End If
                Next
            End With
        End If
        Dim wiIds As String = String.Empty
        Dim rcIds As String = String.Empty
        multi = (realType = CESEnum_DataTvType.TmpRW Or realType = CESEnum_DataTvType.TmpRWC Or realType = CESEnum_DataTvType.TmpRO Or realType = CESEnum_DataTvType.Todo Or realType = CESEnum_DataTvType.Done) AndAlso tabs.Count > 1
        rowc = grd.RowCount
        exportTmp = exportT
        cArr = 0
        For k = 0 To rowc - 1
            exportAble = exportTmp
            If exportTmp Then
                If Not realType = CESEnum_DataTvType.View Then
                    If Not realType = CESEnum_DataTvType.Done And Not realType = CESEnum_DataTvType.Todo Then
                        exportAble = grd.Text(k, canExport)
                    End If
                End If
            End If
            If exportAble Then
                ' In multi-select grids only checked rows are exported; otherwise every row that
                ' passed the canExport test is.
                If (grd.ChkMultiSelect And grd.Checked(k)) Or Not grd.ChkMultiSelect Then
                    cArr = cArr + 1
                    tmpRcIds = grd.Text(k, rcId)
                    If multi Then
                        AppItemToList(tmpRcIds, rcIds, ",", False)
                        If realType = CESEnum_DataTvType.Done Or realType = CESEnum_DataTvType.Todo Then
                            AppItemToList(grd.Text(k, wiId), wiIds, ",", False)
                        End If
                    End If
                    
                    str = ""
                    For col = 1 + IIf(grd.ChkMultiSelect, 1, 0) To colCount
                        If InStr(1, vbCrLf & hiddenCols & vbCrLf, vbCrLf & col - IIf(grd.ChkMultiSelect, 1, 0) & vbCrLf) <= 0 Then
                            Dim fldVal As String = grd.Text(k, col - IIf(grd.ChkMultiSelect, 1, 0))
                            ' For a column whose header text matches an RLF field, the cell is
                            ' read through the Text overload that takes an extra "" argument
                            ' instead of the two-argument one.
                            If InStr(1, vbCrLf & tmpCols & vbCrLf, vbCrLf & grd.Columns(col - IIf(grd.ChkMultiSelect, 1, 0)).HeaderText & vbCrLf) > 0 Then
                                fldVal = grd.Text(k, col - IIf(grd.ChkMultiSelect, 1, 0), "")
                            End If
                            str = str & fldVal & vbTab
                        End If
                        
                    Next
                    ' The line is empty only when every column is hidden, in which case nothing is
                    ' written for the row.
                    If str <> "" Then
                        f.WriteLine(str)
                    End If
                End If
            End If
        Next 'row

        f.WriteLine()

        ' The writer stays open only in single-file mode when detail tables will follow; in every
        ' other case the main file is finished here.
        If multiFile Or cArr = 0 Or Not multi Then
            f.Close()
        End If

        ' cArr > 0 means no detail query runs unless at least one grid row was exported, so an
        ' empty id list is never sent.
        If multi And cArr > 0 Then
            rec = 0
            Dim oLData As New cGetData
            oLData.Connect(g_newConnState, "", "")
            For k = 1 To tabs.Count - 1
                Dim arrWiIds() As String

                If multiFile Then
                    ' Detail file names use k - 1, so the first detail table (k = 1) gets suffix
                    ' "-0".
                    f = New System.IO.StreamWriter(fn & fName & "-" & k - 1 & fld, True) 'open file stream

                End If
                f.WriteLine(tabs.Item(k).RealName)

                f.WriteLine(vbTab)

                Dim fldList As String
                fldList = ""

                ' Fields named in this list are left out of every detail line.
                fldList = CesControl.GetNfsFieldList
                ' An empty wiIds list means the type is one of the temporary types, so one query
                ' filtered by all record ids returns every row of this table.
                If String.IsNullOrEmpty(wiIds) Then
                    rs = oLData.GetData(tabs.Item(k), rec, fldList, rcIds, wiIds, 0, 0, "", 0, "", "", "")
                    If rs Is Nothing Then
                        Err.Raise(oLData.ErrNumber, , oLData.ErrDescription)
                    End If
                    rowc = rs.rowCount
                    ' Iteration 0 writes the field names without moving; iterations 1 to rowCount
                    ' each write the current record and then advance, giving rowCount + 1 lines.
                    For r = 0 To rs.rowCount
                        str = ""
                        For col = 0 To rs.fieldCount - 1
                            colName = rs.fieldName(col)
                            If InStr(1, vbCrLf & fldList & vbCrLf, vbCrLf & colName & vbCrLf) <= 0 Then
                                If r = 0 Then
                                    fStr = colName
                                Else
                                    fStr = rs.fields(col, "")
                                End If
                                str = str & fStr & vbTab
                            End If
                        Next
                        f.WriteLine(str)
                        If r > 0 Then
                            rs.MoveNext()
                        End If
                    Next
                    rs.Dispose()
                    rs = Nothing
                Else
                    arrWiIds = wiIds.Split(",")
                    For c = 0 To arrWiIds.Length - 1
                        rs = oLData.GetData(tabs.Item(k), rec, fldList, rcIds, arrWiIds(c), 0, 0, "", 0, "", "", "")
                        If rs Is Nothing Then
                            Err.Raise(oLData.ErrNumber, , oLData.ErrDescription)
                        End If
                        ' Only the first work item writes a header, so later work items with no
                        ' rows are skipped entirely.
                        If c = 0 OrElse rs.rowCount <> 0 Then
                            ' Worked example: with wiIds "7,9", if item 7 returns 2 rows the loop
                            ' runs r = 0..2 (header plus 2 rows); if item 9 returns 1 row it runs
                            ' r = 0..0 and writes that single record.
                            For r = 0 To rs.rowCount - IIf(c = 0, 0, 1)
                                str = ""
                                For col = 0 To rs.fieldCount - 1
                                    colName = rs.fieldName(col)
                                    If InStr(1, vbCrLf & fldList & vbCrLf, vbCrLf & colName & vbCrLf) <= 0 Then
                                        If r = 0 AndAlso c = 0 Then
                                            fStr = colName
                                        Else
                                            fStr = rs.fields(col, "")
                                        End If
                                        str = str & fStr & vbTab
                                    End If
                                Next
                                f.WriteLine(str)
                                ' The header iteration (r = 0, c = 0) is the only one that does
                                ' not consume a record.
                                If r > 0 OrElse c > 0 Then
                                    rs.MoveNext()
                                End If
                            Next
                        End If
                        rs.Dispose()
                        rs = Nothing
                    Next

                End If

                f.WriteLine()
                If multiFile Then
                    f.Close()
                End If
            Next
        End If

        ' In single-file mode this closes the writer that has stayed open since the main table.
        If Not multiFile Then
            f.Close()
        End If

        ' The completion message is reached only when no statement raised an error.
        ErrorControl.EchoMsg(ResourceControl.LoadResString(CStr(27649)))
        
GoExit:
        ' Reached after both success and failure, so the writer and any open recordset are
        ' released either way.
        If f IsNot Nothing Then f.Dispose()
        f = Nothing
        If rs IsNot Nothing Then rs.Dispose()
        rs = Nothing
        Exit Sub
ErrHand:
        ' Resume GoExit clears the error and routes the failure through the same cleanup as
        ' success.
        ErrorControl.EchoError(Err.Number, Err.Description, ResourceControl.LoadResString(CESEnum_MsgStr.MsgExportDataEx), True, 0)
        Resume GoExit
    End Sub
    ''' <summary>
    ''' Builds one array pair per table instead of writing text: the cell array (row 1 headers) and
    ''' a per-column blob flag array, with table names kept in flds in the same order. fileName
    ''' receives the chosen path as the dialog returned it.
    ''' </summary>
    Friend Shared Sub ExportExl(ByVal tabName As String, ByVal grd As Ocx11.MyGrid, ByVal realType As CESEnum_DataTvType, ByVal hiddenCols As String, ByVal wftId As Integer, ByVal state As CESEnum_wiState, ByVal state1 As CESEnum_wiState1, ByVal tabs As ESRtTables, ByVal rcId As Integer, ByVal wiId As Integer, ByVal canExport As Integer, ByVal exportT As Boolean, Optional ByRef fileName As String = "")
        Dim flds As New List(Of String)
        Dim tmpArr As ArrayList = New ArrayList
        Dim L1R1, l1R2, l1C1, L1C2 As Integer
        Dim arr As Array = Nothing
        Dim arrTemp As Array = Nothing
        Dim arrCol As Array = Nothing
        Dim arr1 As Array
        Dim arrFull As Array
        Dim exportTmp As Boolean
        Dim col As Integer
        Dim rowc As Integer
        Dim c As Integer
        Dim vPos As Integer
        Dim multi As Boolean
        Dim r As Integer
        Dim rs As CLDBCommon.IESRecordset
        Dim filePath As String
        Dim dftPathStr As String
        Dim fn As String
        Dim tabN As String
        Dim tmpCols As String = ""
        Dim blobCols As String = ""
        Dim exportAble As Boolean
        Dim expR As Integer
        Dim val As String = ""
        Dim fldStr As String = ""
        Dim fldArr As String()
        Dim rec As Integer
        Dim rcIds As String = ""
        Dim rcIdVal As String = ""
        Dim wiIds As String = ""
        Dim selectedC As Integer
        On Error GoTo ErrHand
        ' The ExecutePageCol column, when present, is added to the hidden list by its real index;
        ' hiddenCols is ByVal, so the caller's list is unchanged.
        If grd.Columns(CESResxCompatibility.ESColumn.ExecutePageCol.ToString) IsNot Nothing Then
            AppItemToList(CStr(grd.RealColumnIndex(grd.Columns(CESResxCompatibility.ESColumn.ExecutePageCol.ToString).Index)), hiddenCols, vbCrLf, False)
        End If
        If grd.ChkMultiSelect Then
            selectedC = 0
            For r = 0 To grd.RowCount - 1
                If grd.Checked(r) Then
                    selectedC += 1
                    Exit For
                End If
            Next
            If selectedC = 0 Then
                ErrorControl.EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(CESEnum_DbMsg.DBM_NoDataSelected), ResourceControl.LoadResString(CESEnum_GlobalResStr.GRS_ExportData)))
                Exit Sub
            End If
        End If

        dftPathStr = SettingXmlHelper.GetDftPath(CESEnum_pathType.ExportData)
        filePath = ModFolder.SelectFileDlg(ResourceControl.LoadResString(CESEnum_SysStr.SsExportDataFilter), False, dftPathStr)
        If filePath = vbNullString Then
            Exit Sub
        End If

        fileName = filePath
        vPos = InStrRev(filePath, "\")
        If vPos > 1 Then
            fn = Left(filePath, vPos)
            SettingXmlHelper.SetDftPath(CESEnum_pathType.ExportData, fn)
        End If

        tabN = tabName

        ' The main array spans rows 1 to RowCount+1 and columns 1 to ColumnCount; row 1 holds
        ' headers and exported rows start at row 2. Rows and columns left unfilled stay Nothing.
        L1R1 = 1
        c = grd.ColumnCount
        l1R2 = grd.RowCount + 1
        l1C1 = 1
        L1C2 = c
        arr = ArrDeclareWithLow(l1C1, l1R2, L1R1, L1C2)
        arrCol = ArrDeclareWithLow(L1R1, L1C2)
        Dim colC As Integer
        colC = 0
        For col = 1 + IIf(grd.ChkMultiSelect, 1, 0) To c
            If InStr(1, vbCrLf & hiddenCols & vbCrLf, vbCrLf & col - IIf(grd.ChkMultiSelect, 1, 0) & vbCrLf) <= 0 Then
                colC += 1
                arrCol(colC) = 0
                arr(1, colC) = grd.Columns(col - IIf(grd.ChkMultiSelect, 1, 0)).HeaderText
            End If
        Next
        ' The flag array is cut down to the colC visible columns, keeping its lower bound of 1.
        arrTemp = ArrDeclareWithLow(L1R1, colC)
        Array.ConstrainedCopy(arrCol, L1R1, arrTemp, L1R1, colC)
        arrCol = arrTemp
        multi = realType = CESEnum_DataTvType.TmpRW Or realType = CESEnum_DataTvType.TmpRWC Or realType = CESEnum_DataTvType.TmpRO Or realType = CESEnum_DataTvType.Todo Or realType = CESEnum_DataTvType.Done
        If multi AndAlso tabs.Count > 1 Then
            multi = True
        Else
            multi = False
        End If
        tmpCols = ""
        blobCols = ""
        ' blobCols lists the first table's CES_BlobBase fields by name or alias, so matching grid
        ' columns get flag 1.
        If Not (tabs Is Nothing) AndAlso tabs.Count > 0 Then
            With tabs.Item(0)
                For r = 0 To .Fields.Count - 1
                    If .Fields.Item(r).BaseType = CESEnum_BaseType.CES_RLFBase Then
                        If String.IsNullOrEmpty(.Fields.Item(r).Alias) Then
                            AppItemToList(.Fields.Item(r).Name, tmpCols, vbCrLf, False)
                        Else
                            AppItemToList(.Fields.Item(r).Alias, tmpCols, vbCrLf, False)
                        End If
                    End If
                    If .Fields.Item(r).BaseType = CESEnum_BaseType.CES_BlobBase Then
                        If String.IsNullOrEmpty(.Fields.Item(r).Alias) Then
                            AppItemToList(.Fields.Item(r).Name, blobCols, vbCrLf, False)
                        Else
                            AppItemToList(.Fields.Item(r).Alias, blobCols, vbCrLf, False)
                        End If
                    End If
                Next
            End With
        End If
        rowc = grd.RowCount
        exportTmp = exportT
        expR = 0
        For r = 0 To rowc - 1
            ' colC restarts on every row so each value lands in the same column as its header.
            colC = 0
            exportAble = exportTmp
            If exportTmp Then
                If Not realType = CESEnum_DataTvType.View Then
                    If Not realType = CESEnum_DataTvType.Done AndAlso Not realType = CESEnum_DataTvType.Todo Then
                        exportAble = grd.Text(r, canExport)
                    End If
                End If
            End If
            If exportAble Then
                If (grd.ChkMultiSelect And grd.Checked(r)) Or Not grd.ChkMultiSelect Then
                    expR += 1
                    ' When rcId is 0 the id column is not read and rcIdVal keeps its previous
                    ' value, which starts as "".
                    If rcId <> 0 Then
                        rcIdVal = grd.Text(r, rcId)
                    End If
                    If multi Then
                        AppItemToList(rcIdVal, rcIds, ",", False)
                        If realType = CESEnum_DataTvType.Todo Or realType = CESEnum_DataTvType.Done Then
                            AppItemToList(grd.Text(r, wiId), wiIds, ",", False)
                        End If
                    End If
                    For col = 1 + IIf(grd.ChkMultiSelect, 1, 0) To c
                        If InStr(1, vbCrLf & hiddenCols & vbCrLf, vbCrLf & col - IIf(grd.ChkMultiSelect, 1, 0) & vbCrLf) <= 0 Then
                            colC += 1
                            val = grd.Text(r, col - IIf(grd.ChkMultiSelect, 1, 0))
                            If InStr(1, vbCrLf & tmpCols & vbCrLf, vbCrLf & grd.Columns(col - IIf(grd.ChkMultiSelect, 1, 0)).HeaderText & vbCrLf) > 0 Then
                                val = grd.Text(r, col - IIf(grd.ChkMultiSelect, 1, 0), "")
                            End If
                            If InStr(1, vbCrLf & blobCols & vbCrLf, vbCrLf & grd.Columns(col - IIf(grd.ChkMultiSelect, 1, 0)).HeaderText & vbCrLf) > 0 Then
                                arrCol(colC) = 1
                            End If
                            ' expR counts exported rows only, so skipped grid rows leave no gaps:
                            ' the nth exported row goes to array row n + 1.
                            arr(expR + 1, colC) = val
                        End If
                    Next
                End If
            End If
        Next 'row
        ' tmpArr always grows in pairs, data array then flag array, one pair per name added to
        ' flds.
        If expR > 0 Then
            flds.Add(tabN)
            tmpArr.Add(arr)
            tmpArr.Add(arrCol)
        End If
        arr1 = Nothing
        arrFull = Nothing
        ' arr now points to a fresh empty array; the main table's data stays reachable only
        ' through tmpArr.
        arr = Array.CreateInstance(GetType(Object), 0, 0)

        If multi AndAlso expR > 0 Then
            Dim oLData As New cGetData
            oLData.Connect(g_newConnState, "", "")
            Dim headStr As String = ""
            rec = 0
            For col = 1 To tabs.Count - 1
                If Not String.IsNullOrEmpty(tabs.Item(col).Alias) Then
                    tabN = tabs.Item(col).Alias
                Else
                    tabN = tabs.Item(col).Name
                End If
                ' The NFS field list is passed to Record2ArrNew as hidden columns, and iStart 0
                ' keeps field 0 in the output.
                fldStr = CesControl.GetNfsFieldList
                If String.IsNullOrEmpty(wiIds) Then
                    rs = oLData.GetData(tabs.Item(col), rec, fldStr, rcIds, wiIds, 0, 0, "", 0, "", "", "")
                    Using rs
                        If rs Is Nothing Then
                            Err.Raise(oLData.ErrNumber, , oLData.ErrDescription)
                        End If
                        ' Record2ArrNew assigns new arrays to arr and arrCol, so the pair already
                        ' stored in tmpArr is not altered.
                        Record2ArrNew(rs, arr, arrCol, 0, fldStr, True)
                    End Using
                Else
                    fldArr = wiIds.Split(",")
                    For c = 0 To fldArr.Length - 1
                        rs = oLData.GetData(tabs.Item(col), rec, fldStr, rcIds, fldArr(c), 0, 0, "", 0, "", "", "")
                        Using rs
                            If rs Is Nothing Then
                                Err.Raise(oLData.ErrNumber, , oLData.ErrDescription)
                            End If
                            ' The first work item supplies the header row and becomes the starting
                            ' accumulated array.
                            If c = 0 Then
                                Record2ArrNew(rs, arr1, arrCol, 0, fldStr)
                                arr = arr1
                                arrFull = arr
                                Continue For
                            End If
                            If rs.rowCount > 0 Then
                                Record2ArrNew(rs, arr1, arrCol, 0, fldStr, False)
                                ' Later items are added without a header. Example: accumulated 3×4
                                ' (header plus 2 rows, 12 cells) and new 1×4 give a 4×4 array;
                                ' both copies treat the 1-based arrays as flat row-major
                                ' sequences, so the old 12 cells fill positions 1 to 12 and the
                                ' new 4 start at position 16 - 4 + 1 = 13, the fourth row.
                                arr = ArrDeclareWithLow(1, UBound(arr, 1) + UBound(arr1, 1), 1, UBound(arr1, 2))
                                Array.Copy(arrFull, 1, arr, 1, arrFull.Length)
                                Array.Copy(arr1, 1, arr, arr.Length - arr1.Length + 1, arr1.Length)
                            End If
                            ' A work item with no rows leaves the accumulated array as it was.
                            arrFull = arr
                        End Using
                    Next
                End If
                ' arrCol here holds the blob flags from the last Record2ArrNew call for this
                ' table.
                flds.Add(tabN)
                tmpArr.Add(arr)
                tmpArr.Add(arrCol)
            Next
        End If
        ' tmpArr is empty only when no grid row qualified, because detail tables are fetched only
        ' after at least one main row was exported.
        If tmpArr.Count > 0 Then
            CesControl.PopExportExl(filePath, flds, tmpArr)
            ErrorControl.EchoMsg(ResourceControl.LoadResString(CStr(27649)))
        Else
            ErrorControl.EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(CESEnum_DbMsg.DBM_NoDataExport), ResourceControl.LoadResString(CESEnum_GlobalResStr.GRS_ExportData)))
        End If

GoExit1:
        ' Shared exit for success and failure; the Erase calls release the local array references.
        rs = Nothing
        tmpArr = Nothing
        If IsArray(arr) Then
            Erase arr
        End If
        If IsArray(arrCol) Then
            Erase arrCol
        End If
        If IsArray(arrTemp) Then
            Erase arrTemp
        End If
        Exit Sub
ErrHand:
        ErrorControl.EchoError(Err.Number, Err.Description, ResourceControl.LoadResString(CESEnum_MsgStr.MsgExExportData), True, 0)
        Resume GoExit1
    End Sub

    ''' <summary>
    ''' Converts a recordset into a 1-based array whose row 1 holds the field names and rows 2 to
    ''' rowCount+1 hold the records, skipping fields before iStart and those named in sHiddenCols.
    ''' arrCol receives 1 for each kept blob field and 0 otherwise.
    ''' </summary>
    Friend Shared Sub Record2Arr(ByVal oRs As CLDBCommon.IESRecordset, ByRef arr As Array, Optional ByRef arrCol As Array = Nothing, Optional ByVal iStart As Integer = 1, Optional ByVal sHiddenCols As String = "")
        Dim arrTemp As Array = Nothing
        Dim arrVal As Array = Nothing
        Dim arrFinalCol As Array = Nothing
        Dim r, c, rowc, colc As Integer
        Dim colName As String

        rowc = oRs.rowCount
        ' The array is as wide as fieldCount even though only the kept fields, counted by colc,
        ' are filled.
        arrVal = ArrDeclareWithLow(1, rowc + 1, 1, oRs.fieldCount)
        arrTemp = ArrDeclareWithLow(1, oRs.fieldCount)
        For r = 0 To rowc
            colc = 0
            For c = iStart To oRs.fieldCount - 1
                colName = oRs.fieldName(c)
                If InStr(1, vbCrLf & sHiddenCols & vbCrLf, vbCrLf & colName & vbCrLf) <= 0 Then
                    colc += 1
                    ' Blob flags are recorded once, on the header pass, when each kept field gets
                    ' its column number.
                    If r = 0 Then
                        arrTemp(colc) = IIf(oRs.fieldType(c) = CLDBCommon.ESDataTypes.ES_BLOB, 1, 0)
                        arrVal(r + 1, colc) = colName
                    Else
                        Dim str As String = oRs.fields(c, "")
                        arrVal(r + 1, colc) = str
                    End If
                End If
            Next
            ' The header pass does not move the recordset; each data pass reads the current record
            ' and then advances.
            If r > 0 Then
                oRs.MoveNext()
            End If
        Next
        ' The flag array is cut down to the colc kept fields.
        arrFinalCol = ArrDeclareWithLow(1, colc)
        Array.ConstrainedCopy(arrTemp, 1, arrFinalCol, 1, colc)
        arr = arrVal
        arrCol = arrFinalCol
    End Sub

    Friend Shared Sub Record2ArrNew(ByVal rs As CLDBCommon.IESRecordset, ByRef arr As Array, Optional ByRef arrCol As Array = Nothing, Optional ByVal iStart As Integer = 1, Optional ByVal sHiddenCols As String = "", Optional ByVal withHead As Boolean = True, Optional ByVal hasDetail As Boolean = False, Optional ByVal isTodoOrDone As Boolean = False, Optional ByRef wiIds As String = "", Optional ByRef rcIds As String = "")

        Dim arrVal As Array = Nothing
        Dim r, c, rowc, colc As Integer
        Dim colName As String
        colc = 0
        colName = ""
        Dim arrTemp As List(Of Integer) = New List(Of Integer)
        Dim arrColName As List(Of String) = New List(Of String)
        Dim arrColIdx As List(Of Integer) = New List(Of Integer)
        ' The kept fields are found once up front, so each record is read by stored field index.
        ' Example: fieldCount 5, iStart 0 and field 2 hidden give indexes {0,1,3,4} and colc 4.
        For c = iStart To rs.fieldCount - 1
            colName = rs.fieldName(c)
            If Not ItemExists(colName, sHiddenCols, vbCrLf) Then
                colc += 1
                arrTemp.Add(IIf(rs.fieldType(c) = CLDBCommon.ESDataTypes.ES_BLOB, 1, 0))
                arrColName.Add(colName)
                arrColIdx.Add(c)
            End If
        Next
        arrCol = ArrDeclareWithLow(1, arrTemp.Count)
        For c = 0 To arrTemp.Count - 1
            arrCol(c + 1) = arrTemp(c)
        Next
        ' rowc is the array row of the first record: 1 without a header, 2 with one. With a header
        ' and 3 records the array is 4×4 in the example above and the records fill rows 2 to 4.
        If Not withHead Then
            arrVal = ArrDeclareWithLow(1, rs.rowCount, 1, colc)
            rowc = 1
        Else
            arrVal = ArrDeclareWithLow(1, rs.rowCount + 1, 1, colc)
            rowc = 2
            For c = 0 To arrColName.Count - 1
                arrVal(1, c + 1) = arrColName.Item(c)
            Next
        End If
        ' Reading starts from the first record wherever the recordset was positioned before.
        rs.MoveFirst()
        For r = 0 To rs.rowCount - 1
            If hasDetail Then
                AppItemToList(rs.fieldsText(ES_FldId.CES_RCID, ""), rcIds, ",", False)
                If isTodoOrDone Then
                    AppItemToList(rs.fieldsText(ES_FldId.CES_CWI_ID, 0), wiIds, ",", False)
                End If
            End If

            For c = 0 To arrColIdx.Count - 1
                Dim str As String = rs.fields(arrColIdx.Item(c), "")
                arrVal(r + rowc, c + 1) = str
            Next
            rs.MoveNext()
        Next
        arr = arrVal
    End Sub

End Class
