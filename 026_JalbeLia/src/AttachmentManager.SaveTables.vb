' Saves a workbook's sheet tables into the case database and reads saved values back, alongside
' helpers for rules, pasted pictures and prompt styles. SaveAllTables first decides, for each
' runtime table of the big cross or big detail styles, whether a big table must be created (using
' IsRowCountWithinLimit and IsSmallTable). It then calls SaveTable only for the tables it created.
' SaveTable gathers each active field's values with FillColumnValues, inserts them and refreshes
' the table's MaxRn. RemoveBigTables undoes the creation step. Every statement is filtered by
' _caseKey bound to a kk placeholder, and fill-prompt cell styles are cleared for the save and
' restored on each return.
Imports Ocx11.Ent
Imports OcQMqBAAOUtLFluzudkSRmUnNjaH.AsPruvLsVDNedxINpoiT
Imports System.IO
Imports System.Xml

Partial Class AttachmentManager
    Inherits BookBase

#Region "Variables types"

    ''' <summary>
    ''' Serializable record of one cell change: the target range, the value grid, whether values are
    ''' updated or rows or columns inserted or deleted (NofInsOrDel giving how many), plus the
    ''' field's base type, table style, id and lock flag; AtFstRowBottom starts True unless a caller
    ''' clears it.
    ''' </summary>
    <Serializable()> _
    Public Class CellUpdate
        Public Range As CellRange
        Public Val(,) As Object
        Public Operation As UpdateOperation
        Public NofInsOrDel As Integer
        Public BaseKind As CESEnum_BaseType
        Public TableStyle As CESEnum_TabStyle
        Public FieldId As Integer
        Public Lock As Boolean
        Public AtFstRowBottom As Boolean = True
    End Class

    ''' <summary>
    ''' Holds a name so MatchesRuleName can be passed wherever a rule-matching delegate is expected;
    ''' matching is plain string equality with VB's = operator.
    ''' </summary>
    Friend Class RuleNameFilter
        Public RuleName As String

        Public Function MatchesRuleName(ByVal rule As cRuleQry) As Boolean
            Return rule.RuleName = RuleName
        End Function

        Friend Class ClonedRuleNameFilter
            Public RuleName As String

            ''' <summary>
            ''' Copy constructor; a Nothing source leaves RuleName as Nothing, which under VB's =
            ''' also equals an empty rule name.
            ''' </summary>
            Public Sub New(ByVal other As ClonedRuleNameFilter)
                If other IsNot Nothing Then
                    RuleName = other.RuleName
                End If
            End Sub

            Public Function MatchesClonedRuleName(ByVal rule As cRuleQry) As Boolean
                Return rule.RuleName = RuleName
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Captures the arguments of a later FillRange call so it can be queued: RunWriteJob has the
    ''' shape of a thread-pool WaitCallback, ignores its state argument and runs ExecuteWrite
    ''' synchronously through a WorkDelegate.
    ''' </summary>
    Friend Class DeferredRefresh
        Public Row As Integer
        Public Column As Integer
        Public Style As CESEnum_TabStyle
        Public Table As XlTable
        Public Owner As AttachmentManager

        Public Sub RunWriteJob(ByVal state As Object)
            Call New WorkDelegate(AddressOf ExecuteWrite).Invoke()
        End Sub

        Public Sub ExecuteWrite()
            Owner.FillRange(Table, Style, Row, Column)
        End Sub
    End Class

    ''' <summary>
    ''' OnFileChanged matches FileSystemEventHandler and forwards the remembered field plus the
    ''' changed file's full path to the owner's SyncFiles.
    ''' </summary>
    Friend Class FileChangeHandler
        Public Field As XlField
        Public Owner As AttachmentManager

        Public Sub OnFileChanged(ByVal sender As Object, ByVal e As FileSystemEventArgs)
            Owner.SyncFiles(Field, e.FullPath)
        End Sub
    End Class

    Private Structure AutoIdSettings
        Public KeyName As String
        Public TableName As String
        Public Prefix As String
        Public Suffix As String
        Public Sql As String
        Public Text As String
        Public Index As Integer
        Public Tag As String
    End Structure

    ''' <summary>
    ''' UpdVal rewrites values; InsertRC and DeleteRC insert or delete rows or columns, their count
    ''' given by CellUpdate.NofInsOrDel.
    ''' </summary>
    Public Enum UpdateOperation : UpdVal : InsertRC : DeleteRC : End Enum

#End Region

#Region "Public methods"
    '将所有的表的数据采集到数据库中
    Private Function SaveAllTables(Optional ByVal isAfterDtlRowsMove As Boolean = False) As Boolean
        Dim i As Integer
        ' RtTables is read 0-based here while _tables below is walked 1-based; the two are matched
        ' by id, rt.Id against oTable.TabId.
        Dim tCnt1 As Integer = RtTables.Count
        Dim rtRepo As ESRtTableRepo
        Dim rt As ESRtTable
        Dim oTable As XlTable
        Dim reletedRtIds As String
        Dim res As Boolean

        ' With no runtime tables no big table can be needed, so success returns before styles or
        ' the database are touched.
        If tCnt1 = 0 Then
            SaveAllTables = True
            Exit Function
        End If

        ' Prompt-cell styles are cleared before saving and restored at the end, and also before
        ' any early False return.
        CalcEngine.ClearStyleOfFillPromptCell_All()

        ' Comma list of the runtime table ids for which a big table was created; the second loop
        ' saves only these tables.
        reletedRtIds = ""

        rtRepo = New ESRtTableRepo
        rtRepo.Connect(AppState.ConnState, "", "")

        For i = 0 To tCnt1 - 1
            rt = RtTables.Item(i)
            ' A big cross table is created only when IsRowCountWithinLimit fails; that check takes
            ' the maximum over all cross-style tables and does not depend on rt.
            If rt.Style = CESEnum_TabStyle.iAutoRc_Big2NrCol_ Then
                If Not IsRowCountWithinLimit() Then
                    If Not rtRepo.CreateBigCrossTable(rt) Then
                        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, rtRepo.ErrNumber, rtRepo.ErrDescription, "Xl_2_Db", True, False)
                        CalcEngine.SetStyleOfFillPromptCell_All()
                        Return False
                    End If
                    PubFunc.AppItemToList(rt.Id, reletedRtIds, ",", False)
                End If
            ElseIf rt.Style = CESEnum_TabStyle.iAutoRc_Big1M_ _
            OrElse rt.Style = CESEnum_TabStyle.iAutoRc_Big1MFix_ Then
                ' A detail-style table gets a big table only when IsSmallTable reports it too
                ' large.
                If Not IsSmallTable(Tables.ItemById(rt.Id)) Then
                    If Not rtRepo.CreateBigDetailTable(rt) Then
                        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, rtRepo.ErrNumber, rtRepo.ErrDescription, "Xl_2_Db", True, False)
                        CalcEngine.SetStyleOfFillPromptCell_All()
                        Return False
                    End If
                    PubFunc.AppItemToList(rt.Id, reletedRtIds, ",", False)
                End If
            End If
        Next

        tCnt1 = _tables.Count()
        ' Tables are saved in _tables order and the first failure stops the loop, so earlier
        ' tables are already written while later ones are not.
        For i = 1 To tCnt1
            oTable = _tables.Item(i)
            If PubFunc.ItemExists(oTable.TabId, reletedRtIds, ",") Then
                res = SaveTable(oTable, isAfterDtlRowsMove)
                If Not res Then
                    ' SaveTable reports through ErrorReporter instead of throwing, so the error
                    ' number and text are read from there.
                    ErrorControl.EchoError(AppInstance.ExcelAppHwnd, ErrorReporter.ErrNumber, ErrorReporter.ErrDescription, "Xl_2_Db", True, False)
                    CalcEngine.SetStyleOfFillPromptCell_All()
                    Return False
                End If
            End If
        Next

        CalcEngine.SetStyleOfFillPromptCell_All()

        SaveAllTables = True
    End Function

    '将表映射到数据库
    Private Function SaveTable(ByVal oTable As XlTable, Optional ByVal isAfterDtlRowsMove As Boolean = False) As Boolean
        Dim Ra() As String
        Dim ua(,) As Object
        Dim Rarr() As Object
        Dim uArr() As Object
        Dim pp As CLDBCommon.cESParams
        Dim isImg As Boolean
        Dim i, c1 As Integer
        Dim fCnt As Integer
        Dim dba As CLDBCommon.IDBAccessor
        Dim f0 As XlField
        Dim oConn As CLDBCommon.IESRecordset
        Dim fStr As String
        Dim rtName As String
        Dim tnsid As String
        Dim sSql As String

        Try
            ' Session-scoped table name, e.g. session 42 and local name Orders give S42_Orders; it
            ' is used for the cross insert and the MaxRn query.
            tnsid = "S" & AppState.ConnState.loginInfo.sesId
            rtName = tnsid & "_" & oTable.LocalName

            fStr = ""

            fCnt = oTable.FieldNum
            If fCnt <= 0 Then
                SaveTable = True
                Exit Function
            End If

            Ra = Nothing
            ua = Nothing
            ' Upper bound is fCnt and c1 is raised before each use, so filled slots start at 1;
            ' slot 0 stays empty, and trailing slots stay Nothing when some fields are inactive.
            ReDim Rarr(fCnt)
            ReDim uArr(fCnt)
            c1 = 0
            For i = 1 To fCnt
                f0 = oTable(i)
                If f0 Is Nothing Then
                    ' A gap in the field list aborts the whole table; the Catch turns it into a
                    ' False return.
                    Err.Raise(-1, Nothing, ResourceText.GetText("R28600"))
                End If
                ' Inactive fields (Status False) add no column and do not advance c1.
                If Not f0.Status Then
                    GoTo Go1
                End If
                c1 = c1 + 1
                isImg = f0.BaseType = CESEnum_BaseType.iEsImage
                FillColumnValues(f0, Rarr, uArr, c1, False, Nothing, oTable.Style, isImg, isAfterDtlRowsMove)
Go1:
            Next

            dba = DBHelper.CreateDba(AppState.ConnState, "")
            ' Cross-style tables are written cell by cell from Rarr(1) with oTable(1); every other
            ' style goes through one batch insert of all collected columns.
            If oTable.Style <> CESEnum_TabStyle.iAutoRc_Big2NrCol_ Then
                BatchInsertTable(Rarr, uArr, oTable)
            Else
                InsertCrossCells(rtName, Rarr(1), oTable(1), dba, False)
            End If

            ' Highest stored row number for this case, 0 when none; isnull is SQL Server syntax,
            ' so MySQL and MariaDB get COALESCE, which takes the same two arguments.
            sSql = "select isnull(max(rn),0) as maxRn from " & rtName & " where kk=?"
            If dba.DBMSType = CLDBCommon.DBMSTypes.MySql OrElse dba.DBMSType = CLDBCommon.DBMSTypes.MariaDB Then
                '对于mysql,将isnull替换成COALESCE
                sSql = sSql.Replace("isnull", "COALESCE")
            End If
            pp = New CLDBCommon.cESParams
            pp.SetText(0, "kk", _caseKey)
            oConn = dba.ExecQuery(sSql, pp)
            Using oConn
                ' CInt throws on a non-numeric value, which the Catch reports as a False result.
                oTable.MaxRn = CInt(oConn.fields(0, 0))
            End Using

            SaveTable = True
        Catch ex As Exception
            ' SaveTable is never assigned on this path, so the function returns its default False.
            ErrorReporter.SetError(ex, -1)
        End Try
    End Function

    ''' <summary>
    ''' True (no big table needed) for pending changes, a missing or inactive table, the iAutoRc_
    ''' and Big2NrCol styles, and cross tables; otherwise small means rows times fields below
    ''' 400000, e.g. 3000 × 100 = 300000 is small but 5000 × 80 = 400000 is not.
    ''' </summary>
    Private Function IsSmallTable(ByVal oTable As XlTable) As Boolean
        Dim res As Boolean
        If _hasPendingChanges Then
            res = True
        ElseIf oTable Is Nothing Then
            res = True
        ElseIf Not oTable.Status Then
            res = True
        ElseIf oTable.Style = CESEnum_TabStyle.iAutoRc_ OrElse oTable.Style = CESEnum_TabStyle.iAutoRc_Big2NrCol_ Then
            res = True
        ElseIf oTable.IsCross Then
            res = True
        Else
            res = oTable.RecNum * oTable.FieldCount < 400000
        End If
        Return res
    End Function

    ''' <summary>
    ''' For each big-cross runtime table, multiplies the highest rn in T&lt;id&gt;_1 by that in
    ''' T&lt;id&gt;_2 (each 1 when empty) and keeps the largest product; e.g. 300 × 200 = 60000
    ''' passes while 300 × 250 = 75000 fails. With no cross tables the count stays 0 and the result
    ''' is True.
    ''' </summary>
    Private Function IsRowCountWithinLimit() As Boolean
        Dim cnt0 As Integer
        Dim sSql As String
        Dim oConn As CLDBCommon.IESRecordset
        Dim i As Integer
        Dim pp As CLDBCommon.cESParams
        Dim rt As ESRtTable
        Const c_MaxSpareTableCount As Integer = 65535

        pp = New CLDBCommon.cESParams
        ' One kk placeholder per subquery, both bound to the same case key.
        pp.SetText(0, "kk", _caseKey)
        pp.SetText(1, "kk", _caseKey)
        cnt0 = 0
        For i = 0 To RtTables.Count - 1
            rt = RtTables.Item(i)
            If rt.Style <> CESEnum_TabStyle.iAutoRc_Big2NrCol_ Then
                Continue For
            End If
            sSql = "select t1.c * t2.r as cnt from "
            sSql = sSql & "(select ifnull(max(rn),1) as c from T" & rt.Id & "_1 where kk=?) t1,"
            sSql = sSql & "(select ifnull(max(rn),1) as r from T" & rt.Id & "_2 where kk=?) t2"
            oConn = CaseDatabase.ExecQuery(sSql, pp, Nothing)
            Using oConn
                If oConn.fields(0, 0) > cnt0 Then
                    cnt0 = CInt(oConn.fields(0, 0))
                End If
            End Using
        Next
        ' Falling past this test ends the function with the Boolean default False.
        If cnt0 < c_MaxSpareTableCount Then
            Return True '杂的表的元素数目没有超过64K
        End If
    End Function

    '删除以创建的备用表
    Public Sub RemoveBigTables()
        ' Removal runs for every runtime table of the big styles, whether or not SaveAllTables
        ' created one, and the repository's results are not checked.
        Dim i As Integer
        Dim tCnt1 As Integer = RtTables.Count
        Dim rtRepo As ESRtTableRepo

        If tCnt1 = 0 Then
            Exit Sub
        End If

        rtRepo = New ESRtTableRepo
        rtRepo.Connect(AppState.ConnState, "", "")

        For i = 0 To tCnt1 - 1
            Dim rt As ESRtTable = RtTables.Item(i)
            If rt.Style = CESEnum_TabStyle.iAutoRc_Big2NrCol_ Then
                rtRepo.RemoveBigCrossTable(rt)
            ElseIf rt.Style = CESEnum_TabStyle.iAutoRc_Big1M_ _
            OrElse rt.Style = CESEnum_TabStyle.iAutoRc_Big1MFix_ Then
                rtRepo.RemoveBigDetailTable(rt)
            End If
        Next
    End Sub

    Public Sub PastePictureFromClipboard()
        Dim _iLeft As Integer
        Dim _iCol As Integer
        Dim _iRow As Integer
        Dim ClipBoardPasteFile As String = ""
        ' The saved file path and target row, column and left offset come back through ByRef
        ' arguments; upload happens only on success, using the active field's size limit and
        ' compression flag.
        If (CalcEngine.PastePicFromClipboard(ClipBoardPasteFile, _iRow, _iCol, _iLeft)) Then
            Me.UploadPic2FldZip(ClipBoardPasteFile, _iRow, _iCol, _iLeft, ActiveField.FileSizeLimit, ActiveField.AutoCompress, False, "")
        End If
    End Sub

    Friend Sub SetFormControlValue(controlId As Integer, val As String)
        CalcEngine.FormControlValue2Excel(controlId, val)
    End Sub

    '获取生成到excel中的值当前行数据库数据
    Public Function GetAutoSaveFieldValues(ByVal iRowS As String) As Dictionary(Of String, Object)
        ' Returns the current case's stored values of the fields in AutoSaveFillRtfIds as a
        ' column-name to value map; names listed in iRowS map to Nothing instead.
        Dim tableStr As String
        Dim tStr As String
        Dim _dicRes As New Dictionary(Of String, Object)
        Dim s As String
        Dim oRecordset As CLDBCommon.IESRecordset
        Dim pp As CLDBCommon.cESParams

        If String.IsNullOrEmpty(_tempProperties.AutoSaveFillRtfIds) Then
            Return _dicRes
        End If

        Dim paraRes As String = ""
        Dim _paraIds() As String
        ' iRowS holds semicolon-separated items and the part after each colon is collected; an
        ' item without a colon makes Split(...)(1) throw.
        If Not String.IsNullOrEmpty(iRowS) Then
            _paraIds = iRowS.Split(";"c)
            For Each pid As String In _paraIds
                PubFunc.AppItemToList(pid.Split(":"c)(1), paraRes, ",", False)
            Next
        End If
        Dim azds() As String = _tempProperties.AutoSaveFillRtfIds.Split(","c)
        Dim SheetId As Integer
        Dim FldId As Integer
        Dim oXlField As XlField
        ' Each id is sheet.field, e.g. "3.10,4.12" yields tables T3,T4 and columns F10,F12; fields
        ' that _tables does not know are skipped.
        For Each fid As String In azds
            SheetId = fid.Split("."c)(0)
            FldId = fid.Split("."c)(1)
            oXlField = _tables.GetFld(FldId)
            If oXlField Is Nothing Then Continue For
            PubFunc.AppItemToList("T" & SheetId, tableStr, ",", False)
            PubFunc.AppItemToList("F" & FldId, tStr, ",", False)
        Next

        If String.IsNullOrEmpty(tStr) OrElse String.IsNullOrEmpty(tableStr) Then
            Return _dicRes
        End If

        Dim tbls() As String = tableStr.Split(","c)
        ' Binds the first table to the case key and joins the others on equal kk, giving for the
        ' example: select F10,F12 from T3,T4 where T3.kk=? and T4.kk=T3.kk.
        Dim kkCond As String = tbls(0) & ".kk=?"
        Dim k As Integer
        For k = 1 To tbls.Length - 1
            kkCond = kkCond & " and " & tbls(k) & ".kk=" & tbls(0) & ".kk"
        Next
        s = String.Format("select {0} from {1} where {2}", tStr, tableStr, kkCond)
        pp = New CLDBCommon.cESParams
        pp.SetText(0, "kk", _caseKey)
        oRecordset = CaseDatabase.ExecQuery(s, pp, Nothing)
        Using oRecordset
            ' Only the first row is read; no row for the case gives an empty map.
            If oRecordset.eof Then
                Return _dicRes
            End If
            With oRecordset
                Dim i As Integer
                For i = 0 To .fieldCount - 1
                    If PubFunc.ItemExists(.fieldName(i), paraRes, ",") Then
                        _dicRes.Add(.fieldName(i), Nothing)
                    Else
                        _dicRes.Add(.fieldName(i), .fields(i))
                    End If
                Next
            End With
        End Using
        Return _dicRes
    End Function

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Fills every ByRef output from the procedure object found by RuleId in _ruleProcedures for
    ''' procedure rules, otherwise from the rule itself.
    ''' </summary>
    Private Sub GetRuleInfo(ByVal oRule As cRuleQry, ByRef RuleOpType As String, ByRef RuleOpType_Jg As Enum_RuleFillOp,
                            ByRef QueryCondDef As String, ByRef FldNames_RtnVals As String, ByRef ischGotoPagFirst_RtnVal As Boolean,
                            ByRef ischFillQryVals As Boolean, ByRef DViewWhat As String, ByRef DViewConfig As String)
        Dim oRuleProcedure As cRuleProcedure

        If oRule.RuleType = Enum_RuleType.RuleProcedure Then
            oRuleProcedure = _ruleProcedures.Item(oRule.RuleId)
            oRuleProcedure.GetInfo(RuleOpType, RuleOpType_Jg, QueryCondDef, FldNames_RtnVals, ischGotoPagFirst_RtnVal, ischFillQryVals, DViewWhat, DViewConfig)
        Else
            oRule.GetInfo(RuleOpType, RuleOpType_Jg, QueryCondDef, FldNames_RtnVals, ischGotoPagFirst_RtnVal, ischFillQryVals, DViewWhat, DViewConfig)
        End If
    End Sub

    ''' <summary>
    ''' bs is a comma list of rule ids and ids absent from _rules are ignored. Query rules whose Op
    ''' list holds 8 run at once; rules whose Op holds 1 or 5 are gathered into one AppendRules
    ''' call, and FireAutoRules runs afterwards even when nothing was gathered.
    ''' </summary>
    Private Sub AppendRulesById(ByVal fieldId As Integer, ByVal bs As String)
        If String.IsNullOrEmpty(bs) Then Exit Sub

        Dim RuleIds() As String
        Dim rulesAssigned As String = ""
        Dim sRuleId As String, oRuleBase As cRuleBase, oRuleQry As cRuleQry

        RuleIds = bs.Split(","c)
        For Each sRuleId In RuleIds
            If _rules.ContainsKey(sRuleId) Then
                oRuleBase = _rules.Item(sRuleId)
                If (TypeOf (oRuleBase) Is cRuleQry) AndAlso PubFunc.ItemExists("8", oRuleBase.Op, ",") Then
                    oRuleQry = oRuleBase
                    ExecuteQueryRule(oRuleQry, True)
                End If
                If PubFunc.ItemExists("1", oRuleBase.Op, ",") OrElse PubFunc.ItemExists("5", oRuleBase.Op, ",") Then
                    PubFunc.AppItemToList(sRuleId, rulesAssigned, ",", False)
                End If
            End If
        Next

        If Not String.IsNullOrEmpty(rulesAssigned) Then
            _ruleAgent.AppendRules(rulesAssigned, False, False, 0, True)
        End If

        FireAutoRules()
    End Sub

    Friend Sub SetXmlRoot(ByVal xmlEl As XmlElement)
        XmlRoot = xmlEl
    End Sub

    ''' <summary>
    ''' Empty for NoUse, the application-wide style for GlobalSet, the document's own style for
    ''' Special; any other value leaves styleResult unassigned, so Nothing is returned.
    ''' </summary>
    Friend Function GetWorkSectionPromptStyle() As String
        Dim styleResult As String
        If (_tempProperties.WorkSectionPromptUseType = CESEnum_WorkSectionPromptUseType.NoUse) Then
            styleResult = ""
        ElseIf (_tempProperties.WorkSectionPromptUseType = CESEnum_WorkSectionPromptUseType.GlobalSet) Then
            styleResult = AppState.Home.WorkSectionPromptStyle
        ElseIf (_tempProperties.WorkSectionPromptUseType = CESEnum_WorkSectionPromptUseType.Special) Then
            styleResult = _tempProperties.WorkSectionPromptStyle
        End If

        Return styleResult
    End Function

    ''' <summary>
    ''' Sort comparison by ascending AppOrder: a negative result puts item1 first, e.g. 2 against 5
    ''' gives -3.
    ''' </summary>
    Private Shared Function CompareAppOrder(item1 As cRuleBase, item2 As cRuleBase) As Integer
        Return item1.AppOrder - item2.AppOrder
    End Function
#End Region

End Class
