' Moves case-library content between sheet XML, the calculation engine and the case database.
' Print areas kept in _sheetProps are copied onto the sheet Prop elements of a result XML, and
' sheet references are pruned from such XML. Table data from CalcEngine is gathered under one "d"
' element, shape ids are swapped for image handles taken from the clipboard, and pasted table HTML
' is written into the case tables inside a transaction. _xmlDoc is shared: it creates new
' elements, and MergeTabData reloads its content. The print-time and picture methods read or write
' the case database through the repository and CaseDatabase helpers.
Imports VB = Microsoft.VisualBasic
Imports System.Xml

Partial Friend Class AttachmentManager
    Inherits BookBase

    ''' <summary>
    ''' With exceptShid at -1 every sheet node in _sheetProps is handled; any other value handles
    ''' only the sheet whose i attribute equals it. The raw print-area string goes to PropValue1.
    ''' Each area found in it is parsed into r1, c1, r2, c2 coordinates.
    ''' </summary>
    Private Sub WritePrintAreas(ByRef Rsxml As System.Xml.XmlElement, Optional ByVal exceptShid As Integer = -1)
        '从xml数据中删除案例插入的内容
        Dim i As Integer
        Dim c As Integer, R As Integer, c1 As Integer, R1 As Integer
        Dim EleSht As XmlElement
        Dim nss As String
        Dim TmpSht As XmlElement, insertPropEle As XmlElement
        ' Without sheet properties Rsxml is left as it is.
        If _sheetProps Is Nothing Then
            Exit Sub
        End If

        For Each TmpSht In _sheetProps.ChildNodes
            i = TmpSht.GetAttribute("i")
            If exceptShid <> -1 AndAlso exceptShid <> i Then Continue For

            ' Each sheet node must have a Tags(9) child with a v attribute; if it does not,
            ' Item(0) is Nothing and the read throws.
            nss = TmpSht.GetElementsByTagName(XmlNames.Tags(9)).Item(0).Attributes.GetNamedItem("v").Value

            ' The matching RT/Sheet element must exist, because EleSht is used below without a
            ' check.
            EleSht = Rsxml.SelectSingleNode("RT/Sheet[@sh='" & TmpSht.GetAttribute("i") & "']")
            insertPropEle = EleSht.SelectSingleNode("Prop[@PropName='" & XmlNames.Tags(9) & "']")

            If nss <> "" Then
                If insertPropEle Is Nothing Then
                    ' The new element comes from _xmlDoc, so Rsxml must belong to that same
                    ' document or AppendChild rejects it.
                    insertPropEle = _xmlDoc.CreateElement("Prop")
                    EleSht.AppendChild(insertPropEle)
                    insertPropEle.SetAttribute("PropName", XmlNames.Tags(9))
                End If

                With insertPropEle
                    .SetAttribute("PropValue1", nss)

                    Dim rs() As String
                    rs = nss.Split(","c)
                    ' No comma means a single area, and its four parsed numbers go straight into
                    ' the attributes.
                    If rs.Length = 1 Then
                        If RangeParser.RangeStringToPos(nss, R1, c1, R, c) = True Then
                            .SetAttribute("r1", R1)
                            .SetAttribute("c1", c1)
                            .SetAttribute("r2", R)
                            .SetAttribute("c2", c)
                        Else
                            ' The Prop is removed before the error is raised, so Rsxml keeps no
                            ' half-filled print area. This holds even when the Prop existed
                            ' before. The error propagates to the caller.
                            EleSht.RemoveChild(insertPropEle)
                            Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceText.GetText("R28628", "不识别的打印区域 @ "), nss))
                        End If
                    Else
                        '连续多打印区域
                        Dim pv2 As String = ""
                        ' A value such as "X,Y" splits into two pieces, and each piece is parsed
                        ' as its own area.
                        For ir = 0 To rs.Length - 1
                            Dim str As String = rs(ir)
                            RangeParser.RangeStringToPos(str, R1, c1, R, c)
                            ' Only the first area is written to r1..c2. Every area, the first
                            ' included, goes into PropValue2.
                            If ir = 0 Then
                                .SetAttribute("r1", R1)
                                .SetAttribute("c1", c1)
                                .SetAttribute("r2", R)
                                .SetAttribute("c2", c)
                            End If
                            ' Each area is added to pv2 as its four numbers joined by commas, with
                            ' ";" passed as the list separator.
                            PubFunc.AppItemToList(R1 & "," & c1 & "," & R & "," & c, pv2, ";")
                        Next
                        .SetAttribute("PropValue2", pv2)
                    End If
                End With
            ElseIf Not insertPropEle Is Nothing Then
                EleSht.RemoveChild(insertPropEle)
            End If

            ' When one sheet was requested, the loop stops after that sheet. With exceptShid at
            ' -1, it ends early only if a sheet's i is itself -1.
            If exceptShid = TmpSht.GetAttribute("i") Then '注意i等于0的情况
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Collects into STR the ids of the sheets to drop. When shid is above -1, this is every bk/sh
    ''' sheet other than shid. Every sheet marked hide=1 is added too. Then ts/t nodes are removed
    ''' by their sh attribute, and bk/sh and cs/cssh nodes by their i attribute.
    ''' </summary>
    Private Sub RemoveHiddenSheetReferences(ByRef Rsxml As System.Xml.XmlElement, ByVal shid As Integer)
        Dim KmsNodeList As XmlNodeList
        Dim KmsNode As XmlElement
        Dim STR As String = ""


        ' A shid of -1 keeps all visible sheets and drops only the hidden ones.
        If shid > -1 Then
            KmsNodeList = Rsxml.SelectNodes("WebContent/bk/sh[@i!=" & shid & "]")
            If KmsNodeList.Count > 0 Then
                For Each KmsNode In KmsNodeList
                    PubFunc.AppItemToList(KmsNode.GetAttribute("i"), STR)
                Next
            End If
        End If
        '删除隐藏的sheet
        KmsNodeList = Rsxml.SelectNodes("WebContent/bk/sh[@hide=1]")
        ' A hidden sheet other than shid can be listed twice, which does not change the contains
        ' test below.
        If KmsNodeList.Count > 0 Then
            For Each KmsNode In KmsNodeList
                PubFunc.AppItemToList(KmsNode.GetAttribute("i"), STR)
            Next
        End If

        Dim shFstr As String

        If STR <> "" Then
            ' Wrapping both the list and the attribute in commas avoids partial matches. With STR
            ' "2,12", ",2,12," contains ",12," but not ",1,". This relies on STR being comma
            ' separated.
            shFstr = "[contains('," + STR + ",',concat(',',@sh,','))]"
            KmsNodeList = Rsxml.SelectNodes("ts/t" + shFstr)
            For Each KmsNode In KmsNodeList
                KmsNode.ParentNode.RemoveChild(KmsNode)
            Next

            shFstr = "[contains('," + STR + ",',concat(',',@i,','))]"
            KmsNodeList = Rsxml.SelectNodes("WebContent/bk/sh" + shFstr)
            For Each KmsNode In KmsNodeList
                KmsNode.ParentNode.RemoveChild(KmsNode)
            Next

            ' Reuses the @i filter built for bk/sh.
            KmsNodeList = Rsxml.SelectNodes("WebContent/cs/cssh" + shFstr)
            For Each KmsNode In KmsNodeList
                KmsNode.ParentNode.RemoveChild(KmsNode)
            Next
        End If
    End Sub

    '将案例库粘贴内容存到ret，以便插入
    Private Function MergeTabData(ByRef ret As String, ByRef Rtfs As XmlNodeList) As Boolean
        ' For each node in Rtfs, its s attribute picks the CalcEngine getter, which receives the
        ' node's XML. The returned XML's root is moved under a new "d" element, and ret gets the
        ' whole "d" element as a string. The result is True when Rtfs is empty, leaving ret
        ' untouched, or when every getter succeeds. It is False when a getter fails or an error is
        ' raised; ret is then also untouched.
        Dim ok As Boolean
        MergeTabData = True

        '该函数内变量声明：
        Dim rtfType As CESEnum_TabStyle
        Dim rtfId As Integer
        Dim retRtf As String = String.Empty

        Dim retXE As XmlElement = Nothing
        Dim retdoc As XmlElement
        Dim n As XmlElement

        On Error GoTo EH
        If Rtfs.Count = 0 Then Exit Function

        ' From here any exit before the end leaves the result False.
        MergeTabData = False
        retdoc = _xmlDoc.CreateElement("d")
        For Each n In Rtfs
            rtfId = n.GetAttribute("i")
            rtfType = n.GetAttribute("s")
            retRtf = String.Empty
            retXE = Nothing

            '获取查询该字段的数据存放到xmlstring内
            Select Case rtfType
                Case CESEnum_TabStyle.One_Row
                    ok = CalcEngine.getData_1(n.OuterXml, retRtf)
                Case CESEnum_TabStyle.Row_More, CESEnum_TabStyle.Col_More
                    ok = CalcEngine.getData_rc(n.OuterXml, retRtf)
                Case CESEnum_TabStyle.RowCol
                    ok = CalcEngine.getData_x(n.OuterXml, retRtf)
            End Select

            ' A failed getter stops the merge at once, and later nodes are not read.
            If Not ok Then
                GoTo EX
            Else
                If Not String.IsNullOrEmpty(retRtf) Then
                    ' LoadXml replaces _xmlDoc's content on each pass, so earlier content of
                    ' _xmlDoc is lost. retdoc survives because it was never attached to the
                    ' document. AppendChild then moves the new root out of the document and under
                    ' retdoc.
                    _xmlDoc.LoadXml(retRtf)
                    retXE = _xmlDoc.DocumentElement
                End If
                If retXE IsNot Nothing Then retdoc.AppendChild(retXE)
            End If
        Next

        ' With two results, ret looks like "<d><a .../><b .../></d>", in the order of Rtfs.
        ret = retdoc.OuterXml
        MergeTabData = True
EX:
        retXE = Nothing
        retdoc = Nothing

        Exit Function
' The error is shown to the user, then control resumes at EX with the result still False.
EH:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, , , False)
        Resume EX
    End Function

    ''' <summary>
    ''' 保存打印时间
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub SavePrintTimes()
        ' _isReadOnlyMode is set only after setPrintTime reports success. A False result is turned
        ' into a raised error, which the Catch below shows to the user, so nothing reaches the
        ' caller.
        Dim BMRDB As cRepCaseRepo
        Try
            BMRDB = New cRepCaseRepo
            BMRDB.Connect(AppState.ConnState)
            If Not BMRDB.setPrintTime(CondParamOne, WorkflowId, SavePath) Then
                Err.Raise(BMRDB.ErrNumber, , BMRDB.ErrDescription)
            End If
            BMRDB = Nothing
            _isReadOnlyMode = True
        Catch ex As Exception
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, , Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the repository's check for TaskNo, CondParamOne and WorkflowId. A failure to connect
    ''' or query is shown to the user and gives False.
    ''' </summary>
    Friend Function ValidatePrintTimes() As Boolean
        Dim BMRDB As cRepCaseRepo
        Try
            BMRDB = New cRepCaseRepo
            BMRDB.Connect(AppState.ConnState)
            ValidatePrintTimes = BMRDB.CheckPrintTimes(TaskNo, CondParamOne, WorkflowId)

        Catch ex As Exception
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, , ex.Message)
            ValidatePrintTimes = False

        End Try

    End Function
    ''' <summary>
    ''' Looks up the case_pic row for _caseKey, the active field and the engine's active row and
    ''' column. A stored path is returned as it is. An empty path is filled by copying the picture
    ''' locally through pictureCopier, and no row gives "".
    ''' </summary>
    Friend Function GetPictureLocalPath(ByVal pictureCopier As PictureCopier) As String
        Dim sSQL As String
        Dim no As String, path As String
        Dim params As CLDBCommon.cESParams
        Dim rs As CLDBCommon.IESRecordset
        Dim sid As Integer, r As Integer, c As Integer
        ' Without an active field there is no rtfId to query, so "" is returned.
        If _activeField Is Nothing Then
            GetPictureLocalPath = ""
            Exit Function
        End If

        params = New CLDBCommon.cESParams

        On Error GoTo EH
        sid = CalcEngine.activeSheetId
        r = CalcEngine.activeRow
        c = CalcEngine.activeColumn

        ' The ? placeholders are bound by position, in the order of indexes 0 to 3 below.
        sSQL = "select no,path,fromNo from case_pic where kk=? and rtfId=? and r = ? and c = ?"
        params.SetText(0, "kk", _caseKey)
        params.SetInt(1, "rtfId", _activeField.fldId)
        params.SetInt(2, "r", r)
        params.SetInt(3, "c", c)
        rs = CaseDatabase.ExecQuery(sSQL, params)
        Using rs
            If Not rs.eof Then
                path = rs.fields(1)
                If path = "" Then
                    ' A non-empty fromNo is copied with 1 as the extra argument; otherwise the
                    ' row's own no is copied.
                    If rs.fields("fromNo", "") <> "" Then
                        path = pictureCopier.SrcPicToLocal(_caseKey, rs.fields("fromNo", ""), 1)
                        ' The copier reports failure through ErrNumber rather than by throwing, so
                        ' the failure is raised here to reach EH.
                        If pictureCopier.ErrNumber <> 0 Then
                            Err.Raise(pictureCopier.ErrNumber, , pictureCopier.ErrDescription)
                        End If
                    Else
                        no = rs.fields(0)
                        path = pictureCopier.SrcPicToLocal(_caseKey, no)
                        If pictureCopier.ErrNumber <> 0 Then
                            Err.Raise(pictureCopier.ErrNumber, , pictureCopier.ErrDescription)
                        End If
                    End If
                End If
            Else
                path = ""
            End If
        End Using
        ' Reached only on success. After an error, the function returns without assigning, so its
        ' result is Nothing rather than "".
        GetPictureLocalPath = path
EX:
        On Error Resume Next
        Exit Function
EH:
        ErrorControl.EchoError(Err.Number, Err.Description, "getPicNo")
        Resume EX
    End Function

    '将Shape的图片数据存放在E10EntX下面，因为Sheet重新生成后，Shape删除重建了
    '图片在后面插入，ID更新了，因此，先保存一下。
    '案例管理器，右键复制，出来的htm中，Shape的属性HANDLE要存放图片的位图
    Private Sub ReplacePictureHandles(ByRef rs As String)
        ' rs holds XML whose root children carry a shape id in HANDLE. Each shape found through
        ' CalcEngine is copied to the clipboard, and the clipboard data is duplicated so the
        ' handle stays valid after the clipboard changes. That handle is written back into HANDLE.
        Dim doc As XmlDocument, ob As XmlElement
        Dim i As Integer, idd As String, HDDevInfo As Object, bret As Integer
        ' An empty string is left unchanged.
        If VB.Len(rs) = 0 Then Exit Sub
        doc = New XmlDocument
        HDDevInfo = Nothing
        doc.LoadXml(rs)
        i = 0
        For Each ob In doc.DocumentElement.ChildNodes
            idd = ob.GetAttribute("HANDLE")
            bret = 0
            HDDevInfo = CalcEngine.GetShapeObject(idd)
            ' A shape that cannot be found ends the whole conversion. rs is rewritten only at the
            ' end, so it keeps its original text even if earlier handles were already taken.
            If HDDevInfo Is Nothing Then Exit Sub
            If HDDevInfo.Type = CESShapeType.CESOLEControlObject Then  'Microsoft Equation 3.0
                HDDevInfo.CopyPicture(2, -4147)
                If IsClipboardFormatAvailable(14) <> 0 Then
                    OpenClipboard(0)
                    bret = GetClipboardData(14)
                    CloseClipboard()
                    ' GetClipboardData returns a handle owned by the clipboard, so a copy is made
                    ' here that stays valid after CloseClipboard.
                    bret = CopyEnhMetaFileA(bret, Nothing)
                Else
                    bret = 0
                End If
            ElseIf HDDevInfo.type = CESShapeType.CESPicture Then
                HDDevInfo.CopyPicture(1, 2)
                If IsClipboardFormatAvailable(2) <> 0 Then
                    OpenClipboard(0)
                    bret = GetClipboardData(2)
                    CloseClipboard()
                    ' Same reason as the metafile branch: CopyImage makes a handle that does not
                    ' depend on the clipboard.
                    bret = CopyImage(bret, 0, 0, 0, 4)
                Else
                    bret = 0
                End If
            End If
            ' HANDLE changes from a shape id to an image handle here, or to 0 when no image is
            ' taken for the shape.
            ob.SetAttribute("HANDLE", bret)
        Next
        ' rs is replaced only after every child has been processed.
        rs = doc.OuterXml
    End Sub

    ''' <summary>
    ''' 粘贴非本文件交互保存的案例格式
    ''' </summary>
    ''' <param name="caseHtml">案例库中的表的Html格式</param>
    ''' <remarks></remarks>
    Friend Sub WriteTableRecords(ByVal caseHtml As XmlElement)
        ' For each table in _tables, the matching table element in caseHtml gives its fields.
        ' One-row tables become one UPDATE for _caseKey. Row and column lists get one INSERT per
        ' value position, and RowCol grids one INSERT per cell.
        If caseHtml Is Nothing OrElse caseHtml.HasChildNodes = False Then Exit Sub

        ' A transaction is begun, committed or rolled back here only if none was already open;
        ' otherwise the caller decides.
        Dim needck As Boolean = Not CaseDatabase.inTrans
        If needck Then CaseDatabase.BeginTrans()
        Try
            '添加插入记录
            Dim sh As XmlElement, n As XmlElement, ss As XmlElement
            Dim c As Integer, maxColSc As Integer
            Dim flds As Hashtable, xr As XlTable, i As Integer
            Dim fvs() As Object, vals() As Object
            Dim maxpv1 As Integer, maxpv2 As Integer
            Dim tn As String
            For Each xr In _tables
                flds = New Hashtable
                maxColSc = 0
                c = xr.FieldNum
                tn = xr.LocalName
                sh = caseHtml.SelectSingleNode("table[@name ='" & xr.TabName & "']")
                ' Tables with no matching element or no fields are skipped.
                If sh Is Nothing OrElse sh.HasChildNodes = False Then Continue For
                n = sh.SelectSingleNode("fields")
                If n Is Nothing OrElse n.HasChildNodes = False Then Continue For

                Dim fvi As Integer, F1 As XlField
                Select Case xr.Style
                    Case CESEnum_TabStyle.One_Row
                        For Each ss In n.ChildNodes
                            ' Field name maps to value. A repeated name makes Hashtable.Add throw,
                            ' which rolls back the transaction.
                            flds.Add(ss.GetAttribute("name"), ss.GetAttribute("value"))
                        Next
                    Case CESEnum_TabStyle.Col_More, CESEnum_TabStyle.Row_More, CESEnum_TabStyle.RowCol
                        For Each ss In n.ChildNodes
                            ' For names containing "_", fields the table does not define are
                            ' ignored.
                            If tn.IndexOf("_") > -1 Then '列表
                                Dim hasF As Boolean = False
                                For ii As Integer = 1 To xr.FieldNum
                                    F1 = xr(ii)
                                    If ss.GetAttribute("name") = F1.FldName Then
                                        hasF = True
                                        Exit For
                                    End If
                                    F1 = Nothing
                                Next
                                If hasF = False Then Continue For
                            End If
                            ' Each child's name attribute becomes one value of the field, in
                            ' document order.
                            ReDim fvs(0 To ss.ChildNodes.Count - 1)
                            fvi = 0
                            maxColSc = ArrayHelper.SCom_BigInt(maxColSc, ss.ChildNodes.Count)
                            For Each XCol As XmlElement In ss
                                fvs(fvi) = XCol.GetAttribute("name")
                                fvi = fvi + 1
                            Next
                            flds.Add(ss.GetAttribute("name"), fvs)
                        Next

                        ' maxpv1 and maxpv2 are declared outside the table loop, so their values
                        ' carry over from earlier tables. A RowCol table sizes its grid from
                        ' whatever values the "_1" and "_2" tables left.
                        If tn.IndexOf("_1") > -1 Then
                            maxpv1 = maxColSc
                        ElseIf tn.IndexOf("_2") > -1 Then
                            maxpv2 = maxColSc
                        End If
                        If xr.Style = CESEnum_TabStyle.RowCol Then
                            ' If either count is 0, vals becomes an empty array and no rows are
                            ' inserted.
                            ReDim vals(0 To maxpv1 * maxpv2 - 1)
                        Else
                            ReDim vals(0 To maxColSc - 1)
                        End If
                End Select

                Dim StrFld As String, sSQL As String
                Dim strVal As String
                strFld = ""
                strVal = ""
                sSQL = ""
                For F = 1 To c
                    Dim fld As XlField
                    fld = xr(F)
                    If flds.ContainsKey(fld.FldName) = False Then
                        Continue For
                    End If
                    Select Case xr.Style
                        Case CESEnum_TabStyle.One_Row
                            ' Single quotes are doubled so values can be embedded in the SQL text.
                            PubFunc.AppItemToList(fld.LocalName & "='" & Replace(CStr(flds(fld.FldName)), "'", "''") & "'", strVal, , True)
                        Case CESEnum_TabStyle.Col_More, CESEnum_TabStyle.Row_More
                            PubFunc.AppItemToList(fld.LocalName, strfld, , False)
                            fvs = flds(fld.FldName)
                            ' vals(ii) gathers the ii-th value of every field into one row. A
                            ' field with fewer values gets '' there, so fields x,y and z give
                            ' vals(1) = 'y',''.
                            For ii = 0 To maxColSc - 1
                                If ii > UBound(fvs, 1) Then
                                    PubFunc.AppItemToList("''", vals(ii), , True)
                                Else
                                    PubFunc.AppItemToList("'" & Replace(CStr(fvs(ii)), "'", "''") & "'", vals(ii), , True)
                                End If
                            Next
                        Case CESEnum_TabStyle.RowCol
                            PubFunc.AppItemToList(fld.LocalName, strfld, , False)
                            fvs = flds(fld.FldName)
                            For ii = 0 To maxpv1 * maxpv2 - 1
                                If ii > UBound(fvs, 1) Then
                                    PubFunc.AppItemToList("''", vals(ii), , True)
                                Else
                                    PubFunc.AppItemToList("'" & Replace(CStr(fvs(ii)), "'", "''") & "'", vals(ii), , True)
                                End If
                            Next
                    End Select
                    fld = Nothing
                Next

                Select Case xr.Style
                    Case CESEnum_TabStyle.One_Row
                        If VB.Len(strVal) > 0 Then
                            sSQL = "update " & tn & " set " & strVal & " where kk='" & Replace(_caseKey, "'", "''") & "'"
                            CaseDatabase.ExecSql(sSQL)
                        End If
                    Case CESEnum_TabStyle.Col_More, CESEnum_TabStyle.Row_More
                        If VB.Len(strfld) > 0 Then
                            Dim colMore As Boolean
                            If xr.Style = CESEnum_TabStyle.Col_More Then
                                colMore = True
                            Else
                                ' A Row_More table whose name ends in "_2" is numbered by rn like
                                ' Col_More; other Row_More tables are numbered by cn.
                                If tn.EndsWith("_2") Then
                                    colMore = True
                                Else
                                    colMore = False
                                End If
                            End If
                            For i = 0 To vals.Length - 1
                                PubFunc.AppItemToList("kk", strfld, , False)
                                PubFunc.AppItemToList(IIf(colMore, "rn", "cn"), strfld, , False)
                                ' The SELECT counts this case's existing rows, so each insert
                                ' takes the next number: 1 for the first row, then 2, and so on.
                                sSQL = "insert into " & tn & " (" & strfld & ") select " & vals(i) & ",'" & Replace(_caseKey, "'", "''") & "'," & IIf(colMore, "count(rn) + 1", "count(cn) + 1") & " from " & tn & " where kk='" & Replace(_caseKey, "'", "''") & "'"
                                CaseDatabase.ExecSql(sSQL)
                            Next
                        End If
                    Case CESEnum_TabStyle.RowCol
                        If VB.Len(strfld) > 0 Then
                            For i = 0 To vals.Length - 1
                                PubFunc.AppItemToList("kk,rn,cn", strfld, , False)
                                ' For a 3 by 4 grid, index 7 gives rn = 7 \ 4 + 1 = 2 and cn = 7
                                ' Mod 4 + 1 = 4.
                                sSQL = "insert into " & tn & " (" & strfld & ") values (" & vals(i) & ",'" & Replace(_caseKey, "'", "''") & "'," & CStr(i \ maxpv2 + 1) & "," & CStr(i Mod maxpv2 + 1) & ")"
                                CaseDatabase.ExecSql(sSQL)
                            Next
                        End If
                End Select
            Next
            If needck Then
                If CaseDatabase.inTrans Then CaseDatabase.CommitTrans()
            End If
        Catch ex As Exception
            If needck Then
                If CaseDatabase.inTrans Then CaseDatabase.RollbackTrans()
            End If
            ' Only the message is kept; the original exception type and stack trace are lost.
            Throw New Exception(ex.Message)
        End Try
    End Sub


End Class
