' Keeps the working state of one case workbook and replays or records structural and value edits
' to its tables. InsertRows unmerges a table's merged fields, inserts rows or columns through
' CalcEngine, shifts the sheet's tables and re-merges the fields afterwards. When _barcodeMode is
' on, each insert is also queued in _pendingUpdates, which SerializePendingUpdates turns into JSON
' and TryGetSysId pairs with a lazily fetched update-stack id. ApplyUpdateStack takes such JSON
' and replays value, picture, link, insert and delete items under a lock shared by all instances.
' Every edit path turns off events, screen refresh and protection first and restores only what it
' changed in a Finally block.
Imports DbLocalCntr
Imports System.Runtime.InteropServices 'DllImport
Imports WebSocket4Net
Imports ADODB 'Recordset
Imports Microsoft.VisualBasic.FileIO 'FileSystem.FileCopy
Imports ESCore3.Public 'CesDebug
Imports CLDBCommon 'cESParams
Imports JalbeLia.Enum_DefTagType
Imports System.Threading 'Monitor..., Thread.Sleep()
Imports MetroFramework' MetroMessageBox.Show(
Imports ICSharpCode.SharpZipLib.Zip

Partial Class AttachmentManager
    Inherits BookBase


    Const FlagOne As Integer = 1
    Const FlagTwo As Integer = 2
    Const ErrorCode As Integer = -4147
    Const FlagThree As Integer = 2
    Const FlagFour As Integer = 2
    Const FlagZero As Integer = 0
    Const FlagFive As Integer = 4
    Const FlagFourteen As Integer = 14
    Dim _applyState As AutoIdSettings
    Dim CondParamOne As String
    Dim WorkflowId As Integer
    Dim CondParamTwo As String
    Dim SavePath As String
    Dim _isDirty As Boolean
    Dim LockSheetIds As String
    Dim _caseDescription As String
    Dim AppendCommaFlag As Boolean
    Dim _isLoaded As Boolean
    Dim _isSaving As Boolean = False
    Dim _isClosing As Boolean = False
    Dim _isBusy As Boolean = False
    Dim PreviewMode As Boolean = False
    Dim _isUpdatesAllowed As Boolean = True
    Dim _isReadOnlyMode As Boolean = False

    Dim _pendingCount As Integer
    Dim _colSeed As Integer
    Dim _fieldIndexByName As New Dictionary(Of String, Integer)
    Dim _tables As New XlTables
    Dim _ruleAgent As cRuleAgent
    Dim _rules As cRules
    Dim Queries As cRuleQrys
    Dim _opGroups As List(Of cTmpOpGroup) 'store group
    Dim _insertDataRules As cRuleInsDTs
    Dim _ruleProcedures As cRuleProcedures
    Dim Rules As cRules
    Dim _auxRules As cRules
    Dim _updPrintRules As cRules
    Dim _formatRules As cRules
    Dim _hasPendingChanges As Boolean
    Dim _tempCase As cTmp
    Dim _tempRepo As New cTmpRepo
    Dim _tempProperties As cTmpProp
    Dim _bookProtected As Boolean
    Dim _exemptIds As String = ""
    Dim _isFirstLoad As Boolean
    Dim _isDeferred As Boolean
    Dim _activeTable As XlTable
    Dim _activeField As XlField
    Dim _lastValue As Object
    Dim PendingRefresh, _hasLinkFld, AutoSaveFlag As Boolean
    Dim _fieldIdList As String
    Dim LockTrackingEnabled As Boolean
    Dim _specialFldIds As String
    Dim _hasNoClearFld, _hasFillPrompts, _canPrint, _canExport, _canDeleteDetail, _isAutoRefresh As Boolean
    Dim _configNode As System.Xml.XmlElement
    Dim _optionFlag As Boolean
    Dim _canCreate As Boolean
    Dim _canSaveLocal As Boolean
    Dim _currentSheet As String
    Dim _selectedAddress As String
    Dim _isPictureMode As Boolean
    Public _tag As Object
    Dim _lockLevel As Integer
    Dim LastMessage As String
    Dim ExecTimes As New SortedList
    Dim TimingSaveTime As Date = Nothing

    Dim SheetNameMap As Dictionary(Of String, String)
    Dim SheetMapName As String = ""
    Dim _isFillingList As Boolean
    Dim _isShowHeaders, _isShowFormulas, _isPrintPreview, _isHighlighted As Boolean
    Dim _signInfos As ESSignRcInfos
    Dim TempFiles As New List(Of String)
    Dim PendingTableValues As Specialized.OrderedDictionary
    Dim _extraData As Dictionary(Of String, Object)
    Const Base64CodeField As String = "Base64Code"
    Const Base64CodeNeedComputeField As String = "Base64Code_NeedCompute"


    Public _barcodeMode As Boolean = False

    Public _lastModified As DateTime
    ''' <summary>
    ''' Cell updates queued by InsertRows when _barcodeMode is set and the insert is neither a
    ''' replay nor skipAdjust. SerializePendingUpdates reads this list, and ClearPending empties it.
    ''' </summary>
    Private _pendingUpdates As New List(Of CellUpdate)
    ''' <summary>
    ''' Ids of update stacks that ApplyUpdateStack has fully replayed. A repeated id returns at
    ''' once, so a stack is applied at most once until ClearPending empties the set.
    ''' </summary>
    Private _appliedUpdateIds As New HashSet(Of Integer)
    Private _pendingFormula As String = ""
    Private _linkIds As String = ""
    ''' <summary>
    ''' Zero means no id has been fetched yet. TryGetSysId fills it once and ClearPending resets it
    ''' to zero.
    ''' </summary>
    Private _cachedSysId As Integer = 0
    Public IgnoreCellLock As Boolean = False
    Private _formControlValues As New Dictionary(Of Integer, String)

    Private Declare Function OpenClipboard Lib "user32" (ByVal hWnd As Integer) As Integer
    Private Declare Function EmptyClipboard Lib "user32" () As Integer
    Private Declare Function GetClipboardData Lib "user32" (ByVal wFormat As Integer) As Integer
    Private Declare Function CloseClipboard Lib "user32" () As Integer
    Private Declare Function IsClipboardFormatAvailable Lib "user32" (ByVal wFormat As Integer) As Integer
    Private Declare Function CopyImage Lib "user32" (ByVal handle As Integer, ByVal imageType As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal flags As Integer) As Integer
    Private Declare Function CopyEnhMetaFileA Lib "gdi32" (ByVal hemfSrc As Integer, ByVal lpszFile As String) As Integer

    ''' <summary>
    ''' Shared, so one lock serializes ApplyUpdateStack across every instance of this class, not
    ''' just within one workbook.
    ''' </summary>
    Private Shared _syncLock As Object = New Object

    ''' <summary>
    ''' Resets all pending state together. After this, TryGetSysId returns False until new work is
    ''' queued, and then it fetches a fresh id.
    ''' </summary>
    Public Sub ClearPending()
        Me._pendingUpdates.Clear()
        _appliedUpdateIds.Clear()
        _pendingFormula = ""
        _linkIds = ""
        _cachedSysId = 0
    End Sub

    ''' <summary>
    ''' Returns False and leaves sysId untouched when there are no queued updates, no formula text
    ''' and no link ids. Otherwise it fetches an UpdStack id from DBHelper on first need and caches
    ''' it. Repeated calls between ClearPending calls therefore hand back the same id.
    ''' </summary>
    Public Function TryGetSysId(ByRef sysId As Integer) As Boolean
        If Me._pendingUpdates.Count = 0 AndAlso String.IsNullOrEmpty(_pendingFormula) AndAlso String.IsNullOrEmpty(_linkIds) Then
            Return False
        Else
            If _cachedSysId = 0 Then
                _cachedSysId = DBHelper.GetSysId(AppState.ConnState, CESEnum_SysId.UpdStack, 1, "")
            End If

            sysId = _cachedSysId
            Return True
        End If
    End Function

    Public Function HasPendingText() As Boolean
        ' IIf yields 0 only when both strings are empty. So the result is True when either
        ' _pendingFormula or _linkIds holds text, whatever _pendingUpdates contains.
        Return (IIf(String.IsNullOrEmpty(_pendingFormula) AndAlso String.IsNullOrEmpty(_linkIds), 0, 1) <> 0)
    End Function


    Public Function SerializePendingUpdates() As String
        ' Returns an empty string rather than an empty JSON array when nothing is queued, so
        ' callers can test the result with String.IsNullOrEmpty.
        If _pendingUpdates.Count > 0 Then
            Return Newtonsoft.Json.JsonConvert.SerializeObject(_pendingUpdates)
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Replays the JSON list of CellUpdate records for stackId. A failing item is logged and the
    ''' loop moves on to the next one. The id is recorded only after the whole loop, so an error
    ''' outside the items leaves the id unrecorded, and the same stack can be applied again later.
    ''' </summary>
    Public Sub ApplyUpdateStack(ByVal stackId As Integer, ByVal json As String)
        ' These flags record what this call actually switched off, so the Finally block restores
        ' only those settings.
        Dim eventsOff As Boolean = False
        Dim screenOff As Boolean = False
        Dim unprotected As Boolean = False
        Try
            ' Entering inside the Try means the early Exit Sub on the next line still runs
            ' Finally, so the lock is released.
            Monitor.Enter(_syncLock)
            If _appliedUpdateIds.Contains(stackId) Then Exit Sub
            ' Polls once a second while the host is in cell edit mode. There is no timeout, and
            ' the shared lock stays held while waiting.
            While AppState.XlOperator.InEditMode
                Thread.Sleep(1000)
            End While
            eventsOff = DisableEvents()
            screenOff = DisableScreenRefresh()
            unprotected = UnprotectWorkbook(False)

            ' Empty or malformed JSON fails here or in the For Each and lands in the outer Catch,
            ' so the stack id is not recorded.
            Dim updates As List(Of CellUpdate) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of CellUpdate))(json)

            For Each upd As CellUpdate In updates

                Try
                    Select Case upd.Operation
                        Case UpdateOperation.UpdVal
                            ' For free-style tables the recorded anchor is replaced by the field's
                            ' current range. For example, an update recorded at r1=5,c1=3 for a
                            ' field now at r1=7,c1=3 is rewritten to the field's whole current
                            ' range, r1 through r2 and c1 through c2.
                            If upd.FieldId <> 0 Then
                                Dim fld As XlField = _tables.GetFld(upd.FieldId)
                                If fld IsNot Nothing Then
                                    Dim table As XlTable = fld.Parent
                                    If table.Style = CESEnum_TabStyle.Free Then
                                        If upd.Range.r1 <> fld.Rng.r1 OrElse upd.Range.c1 <> fld.Rng.c1 Then
                                            upd.Range.r1 = fld.Rng.r1
                                            upd.Range.c1 = fld.Rng.c1

                                            upd.Range.r2 = fld.Rng.r2
                                            upd.Range.c2 = fld.Rng.c2
                                        End If
                                    End If
                                End If
                            End If

                            ' Pictures and attachments take their own routes. Both read only
                            ' Val(0,0) and then set the lock on the single top-left cell.
                            If upd.BaseKind = CESEnum_BaseType.Pic Then
                                ApplyPictureUpdate(upd)
                            ElseIf upd.BaseKind = CESEnum_BaseType.Att Then
                                ApplyLinkUpdate(upd)
                            Else
                                ' More than one row in Val goes through the table-values cache and
                                ' a range write. A single row, even with several columns, writes
                                ' only Val(0,0) to the top-left cell.
                                If upd.Val.GetLength(0) > 1 Then
                                    Me.CalcEngine.SetTableValsCache(upd.Val)
                                    Me.CalcEngine.SetRngVal_n_(upd.Range.sheetIdx, upd.Range.r1, upd.Range.c1, upd.Range.r2, upd.Range.c2, 1, upd.TableStyle, upd.BaseKind, False, 0, False, False, upd.Lock, 1, 1, True, False, Not upd.Lock, False)
                                Else
                                    Me.CalcEngine.setRngVal_1(upd.Val(0, 0), upd.Range.sheetIdx, upd.Range.r1, upd.Range.c1, upd.BaseKind, False, False, upd.Lock, False, Not upd.Lock)
                                End If
                            End If

                        Case UpdateOperation.InsertRC
                            ' Row tables insert at r1 and column tables at c1. Passing
                            ' fromStack=True keeps InsertRows from queueing the replayed insert
                            ' into _pendingUpdates again.
                            InsertRows(upd.TableStyle, upd.Range.sheetIdx, IIf(upd.TableStyle = CESEnum_TabStyle.Row, upd.Range.r1, upd.Range.c1), upd.NofInsOrDel, Nothing, , , , , True, upd.AtFstRowBottom)
                        Case UpdateOperation.DeleteRC
                            DeleteRange(upd.TableStyle, IIf(upd.TableStyle = CESEnum_TabStyle.Row, upd.Range.r1, upd.Range.c1), upd.NofInsOrDel, Nothing, upd.Range.sheetIdx, False, True)
                    End Select
                Catch ex As Exception
                    CesDebug.UnitTest_DEBUG("ApplyUpdStack item error: " & ex.Message, "ces_cax_log.txt", True, "")
                End Try
            Next


            ' Captures the engine's current value after the replay, so LastValue matches the cell
            ' state once all items have run.
            Me.LastValue = Me.CalcEngine.value2

            _appliedUpdateIds.Add(stackId)
        Catch ex As Exception
            CesDebug.UnitTest_DEBUG("ApplyUpdStack error: " & ex.Message, "ces_cax_log.txt", True, "")
        Finally

            ' Errors while restoring are swallowed, so Monitor.Exit below always runs and the lock
            ' is never left held.
            Try
                If eventsOff Then
                    EnableEvents()
                End If
                If unprotected Then
                    ProtectWorkbook(0)
                End If
                If screenOff Then
                    EnableScreenRefresh()
                End If
            Catch ex As Exception

            End Try

            Monitor.Exit(_syncLock)
        End Try

    End Sub


    ''' <summary>
    ''' Clears rule-filled values in the target range, then stores the Base64 image in Val(0,0) for
    ''' this case through ESCasePic and resyncs the case pictures. An empty string exits right after
    ''' the clear, leaving the range cleared and its lock unchanged.
    ''' </summary>
    Private Sub ApplyPictureUpdate(ByVal upd As CellUpdate)
        Dim pic As ESCasePic
        Me.ClearRuleFillValues(Enum_RuleFillOp.None, upd.Range, False, True, True, False, False, False)
        Dim base64Image As String = upd.Val(0, 0)

        If String.IsNullOrEmpty(base64Image) Then Exit Sub

        pic = New ESCasePic
        pic.Connect(AppState.ConnState, "", "")
        ' _caseKey and CondParamOne (exposed as CaseId) identify the case the picture is stored
        ' under.
        pic.Db2Local_(CESEnum_PicOrLink.Pic, _caseKey, CondParamOne, "", base64Image, True, False, True, False)

        SyncCasePictures(False, False, False, False, False)

        AppState.XlOperator.SetRngLocked(upd.Range.sheetIdx, upd.Range.r1, upd.Range.r1, upd.Range.c1, upd.Range.c1, upd.Lock, True, ObtaTor.CESEnum_SetPromptStyleType.None)
    End Sub

    ''' <summary>
    ''' Same flow as ApplyPictureUpdate, but Val(0,0) is an attachment id stored as a Link, and
    ''' SyncCaseLinks does the resync. The clear call here passes True in one more position than the
    ''' picture path does.
    ''' </summary>
    Private Sub ApplyLinkUpdate(ByVal upd As CellUpdate)
        Dim pic As ESCasePic
        Me.ClearRuleFillValues(Enum_RuleFillOp.None, upd.Range, False, True, True, True, False, False)
        Dim strID As String = upd.Val(0, 0)

        If String.IsNullOrEmpty(strID) Then Exit Sub

        pic = New ESCasePic
        pic.Connect(AppState.ConnState, "", "")
        pic.Db2Local_(CESEnum_PicOrLink.Link, _caseKey, CondParamOne, "", strID, True, False, True, False)

        SyncCaseLinks(False, False)
        AppState.XlOperator.SetRngLocked(upd.Range.sheetIdx, upd.Range.r1, upd.Range.r1, upd.Range.c1, upd.Range.c1, upd.Lock, True, ObtaTor.CESEnum_SetPromptStyleType.None)
    End Sub

    Public Property ExtraData() As Dictionary(Of String, Object)
        Get
            Return _extraData
        End Get
        Set(ByVal value As Dictionary(Of String, Object))
            _extraData = value
        End Set
    End Property
    Public Property IsReadOnlyMode() As Boolean
        Get
            Return _isReadOnlyMode
        End Get
        Set(ByVal value As Boolean)
            _isReadOnlyMode = value
        End Set
    End Property
    Public Property IsUpdatesAllowed() As Boolean
        Get
            Return _isUpdatesAllowed
        End Get
        Set(ByVal value As Boolean)
            _isUpdatesAllowed = value
        End Set
    End Property

    Public Property LockLevel() As Integer
        Get
            Return _lockLevel
        End Get
        Set(ByVal value As Integer)
            _lockLevel = value
        End Set
    End Property

    Friend Property IsPictureMode() As Boolean
        Get
            Return _isPictureMode
        End Get
        Set(ByVal value As Boolean)
            _isPictureMode = value
        End Set
    End Property
    Friend ReadOnly Property TempProps() As cTmpProp
        Get
            Return _tempProperties
        End Get
    End Property
    Friend ReadOnly Property TempCase() As cTmp
        Get
            Return _tempCase
        End Get
    End Property
    ''' <summary>
    ''' Built by GetSheetProps on every read. It does not return the _configNode field.
    ''' </summary>
    Friend ReadOnly Property ConfigNode() As System.Xml.XmlElement
        Get
            Return GetSheetProps()
        End Get
    End Property
    Friend ReadOnly Property IsRowFrozen() As Boolean
        Get
            Return _canSaveLocal
        End Get
    End Property
    Friend ReadOnly Property IsColFrozen() As Boolean
        Get
            Return _canCreate
        End Get
    End Property

    Friend Property CurrentSheet() As String
        Get
            Return _currentSheet
        End Get
        Set(ByVal value As String)
            _currentSheet = value
        End Set
    End Property
    Friend Property SelectedAddress() As String
        Get
            Return _selectedAddress
        End Get
        Set(ByVal value As String)
            _selectedAddress = value
        End Set
    End Property
    Friend ReadOnly Property IsExporting() As Boolean
        Get
            Return _canPrint
        End Get
    End Property
    Friend ReadOnly Property IsBusy() As Boolean
        Get
            Return Me._isBusy
        End Get
    End Property
    Friend ReadOnly Property IsSorting() As Boolean
        Get
            Return _canExport
        End Get
    End Property
    Friend ReadOnly Property IsFiltered() As Boolean
        Get
            Return _canDeleteDetail
        End Get
    End Property
    Friend Property IsShowHeaders() As Boolean
        Get
            Return _isShowHeaders
        End Get
        Set(ByVal value As Boolean)
            _isShowHeaders = value
        End Set
    End Property
    Friend Property IsShowFormulas() As Boolean
        Get
            Return _isShowFormulas
        End Get
        Set(ByVal value As Boolean)
            _isShowFormulas = value
        End Set
    End Property
    Friend Property IsPrintPreview() As Boolean
        Get
            Return _isPrintPreview
        End Get
        Set(ByVal value As Boolean)
            _isPrintPreview = value
        End Set
    End Property
    ''' <summary>
    ''' Both branches store the value as given, so this acts as a plain get/set of _activeTable.
    ''' </summary>
    Friend Property ActiveTable() As XlTable
        Get
            If _activeTable IsNot Nothing Then Return _activeTable
            Return Nothing
        End Get
        Set(ByVal value As XlTable)
            If value IsNot Nothing Then
                _activeTable = value
            Else
                _activeTable = Nothing
            End If

        End Set
    End Property
    Friend Property ActiveField() As XlField
        Get
            If _activeField IsNot Nothing Then Return _activeField
            Return Nothing
        End Get
        Set(ByVal value As XlField)
            If value IsNot Nothing Then
                _activeField = value
            Else
                _activeField = Nothing
            End If

        End Set
    End Property
    Friend Property LastValue() As Object
        Get
            Return _lastValue
        End Get
        Set(ByVal value As Object)
            _lastValue = value
        End Set
    End Property

    Friend ReadOnly Property RuleQueries() As cRuleQrys
        Get
            Return Queries
        End Get
    End Property
    Friend ReadOnly Property OpGroups() As List(Of cTmpOpGroup)
        Get
            Return _opGroups
        End Get
    End Property
    Friend ReadOnly Property RuleSet() As cRules
        Get
            Return _rules
        End Get
    End Property
    Friend ReadOnly Property SecondaryRules() As cRules
        Get
            Return Rules
        End Get
    End Property
    Friend ReadOnly Property IsTemplateMode() As Boolean
        Get
            Return _hasNoClearFld
        End Get
    End Property
    Friend ReadOnly Property RuleAgent() As cRuleAgent
        Get
            Return _ruleAgent
        End Get
    End Property

    ''' <summary>
    ''' Forwards to ViewOnly instead of using _isReadOnlyMode, which IsReadOnlyMode exposes
    ''' separately.
    ''' </summary>
    Property IsReadOnly() As Boolean
        Get
            Return ViewOnly
        End Get
        Set(ByVal value As Boolean)
            ViewOnly = value
        End Set
    End Property
    Property IsLocked() As Boolean
        Get
            Return AppendCommaFlag
        End Get
        Set(ByVal value As Boolean)
            AppendCommaFlag = value
        End Set
    End Property
    Property IsLoaded() As Boolean
        Get
            Return _isLoaded
        End Get
        Set(ByVal value As Boolean)
            _isLoaded = value
        End Set
    End Property
    Property IsSaving() As Boolean
        Get
            Return _isSaving
        End Get
        Set(ByVal value As Boolean)
            _isSaving = value
        End Set
    End Property
    Property IsClosing() As Boolean
        Get
            Return _isClosing
        End Get
        Set(ByVal value As Boolean)
            _isClosing = value
        End Set
    End Property
    Property CaseDescription() As String
        Get
            Return _caseDescription
        End Get
        Set(ByVal value As String)
            _caseDescription = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by CondParamOne, which ApplyPictureUpdate and ApplyLinkUpdate pass to Db2Local_
    ''' together with _caseKey.
    ''' </summary>
    Property CaseId() As String
        Get
            Return CondParamOne
        End Get
        Set(ByVal value As String)
            CondParamOne = value
        End Set
    End Property
    Property CaseType() As Integer
        Get
            Return WorkflowId
        End Get
        Set(ByVal value As Integer)
            WorkflowId = value
        End Set
    End Property
    Property CaseName() As String
        Get
            Return CondParamTwo
        End Get
        Set(ByVal value As String)
            CondParamTwo = value
        End Set
    End Property
    Property CaseTitle() As String
        Get
            Return SavePath
        End Get
        Set(ByVal value As String)
            SavePath = value
        End Set
    End Property
    Friend Property CaseFolder() As String
        Get
            Return LockSheetIds
        End Get
        Set(ByVal value As String)
            LockSheetIds = value
        End Set
    End Property
    ReadOnly Property Tables() As XlTables
        Get
            Return Me._tables
        End Get
    End Property

    ''' <summary>
    ''' _caseKey is the key used by MigratePicPaths and by the picture and link replays.
    ''' </summary>
    Property CaseKey() As String
        Get
            Return _caseKey
        End Get
        Set(ByVal value As String)
            _caseKey = value
        End Set
    End Property


    ''' <summary>
    ''' _ruleAgent must be assigned before this is read, because IsEmpty is called on it directly.
    ''' </summary>
    ReadOnly Property HasRules() As Boolean
        Get
            Return Not _ruleAgent.IsEmpty
        End Get
    End Property

    ''' <summary>
    ''' Backed by the PreviewMode field.
    ''' </summary>
    Property IsCalculating() As Boolean
        Get
            Return PreviewMode
        End Get
        Set(ByVal value As Boolean)
            PreviewMode = value
        End Set
    End Property

    Friend Property IsHighlighted() As Boolean
        Get
            Return Me._isHighlighted
        End Get
        Set(ByVal value As Boolean)
            _isHighlighted = value
        End Set
    End Property


    ''' <summary>
    ''' Only this constructor sets _isFirstLoad to True. The other constructor leaves it False.
    ''' </summary>
    Public Sub New()
        MyBase.New(CESEnum_BookType.BkCase)
        _isFirstLoad = True
        _isAutoRefresh = True
    End Sub

    Public Sub New(ByVal SheetName As String, ByVal ComboWithProamName As JalbeLia.xlOperator,
                   ByVal FullName As String, ByVal rtTabs As ESRtTables)
        MyBase.New(CESEnum_BookType.BkCase)
        ' Hands the sheet name and operator to the base class before the runtime tables and full
        ' name are stored.
        MyBase.InitSheet(SheetName, ComboWithProamName) '传递参数
        Me._rtTables = rtTabs '传递参数
        Me._fullName = FullName '传递参数
        _isAutoRefresh = True
    End Sub


    ''' <summary>
    ''' Moves the case_link and case_pic rows of the current _caseKey over to newKey. For each
    ''' numbered row whose path is empty or contains the current key, it first rewrites the path to
    ''' the result of picToLocal. Only after that does it move no into fromNo, clear no and re-key
    ''' the rows.
    ''' </summary>
    Public Sub MigratePicPaths(ByVal newKey As String)
        Dim keyParams, queryParams As New cESParams
        Dim rs As IESRecordset
        ' queryParams is reused for the select, the per-row update and the re-key, so it is
        ' cleared before each use.
        For Each tableName As String In {"case_link", "case_pic"}

            queryParams.Clear()
            queryParams.SetText(0, "kk", _caseKey, False, False, Nothing)

            ' Only rows with a non-empty no are read, because the per-row update below finds rows
            ' by no.
            rs = CaseDatabase.ExecQuery("select no,path from " & tableName & " where no<>'' and kk=?", queryParams, Nothing)

            While (Not rs.eof)
                Dim strNo As String = rs.fieldsText("no", Nothing)
                Dim picPath As String = rs.fieldsText("path", Nothing)
                ' A non-empty path that does not contain the current key is left alone. Empty
                ' paths and paths under the current key are recomputed.
                If picPath <> "" AndAlso Not picPath.Contains(Me._caseKey) Then rs.MoveNext() : Continue While
                ' picToLocal receives 2 for link rows and 1 for picture rows.
                picPath = AppState.SessionManager.picToLocal(strNo, IIf(tableName = "case_link", 2, 1))

                queryParams.Clear()
                queryParams.SetText(0, "path", picPath, False, False, Nothing)
                queryParams.SetText(1, "no", strNo, False, False, Nothing)

                CaseDatabase.ExecSql("update " & tableName & " set path=? where no=?", queryParams, Nothing, False, Nothing)

                rs.MoveNext()
            End While

            queryParams.Clear()
            queryParams.SetText(0, "kk", _caseKey, False, False, Nothing)

            ' This must come after the path loop, because it nulls no, which the loop selects and
            ' updates by. The old number is kept in fromNo.
            CaseDatabase.ExecSql("update " & tableName & " set fromNo=no,no=null where kk=?", queryParams, Nothing, False, Nothing)

            keyParams.Clear()
            keyParams.SetText(0, "kk", newKey, False, False, Nothing)
            ' UpdateTable is given newKey in keyParams and the old-key filter still in
            ' queryParams, which moves the rows to the new case.
            CaseDatabase.UpdateTable(tableName, keyParams, queryParams, Nothing, Nothing, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Inserts count rows or columns into a table and returns True on success. It returns False
    ''' when CalcEngine.InsertRC fails or when any error is caught and echoed. Merged fields are
    ''' split before the insert and re-merged in Finally at their shifted positions.
    ''' </summary>
    Public Function InsertRows(Optional ByVal style As CLDBCommon.CESEnum_TabStyle = CESEnum_TabStyle.Row, Optional ByVal sheetId As Integer = 0, Optional index As Integer = 0, Optional ByVal count As Integer = 1, Optional ByVal table As XlTable = Nothing,
                    Optional ByVal insertMode As Integer = 0, Optional ByVal skipAdjust As Boolean = False, Optional ByVal skipMerge As Boolean = False, Optional ByVal unlockNew As Boolean = False, Optional ByVal fromStack As Boolean = False,
                    Optional ByVal atBottom As Boolean = True) As Boolean
        ' A zero sheetId or index means the active sheet, and the active row or column depending
        ' on style.
        If sheetId = 0 Then sheetId = Me.CalcEngine.activeSheetId
        If index = 0 Then index = IIf(style = CESEnum_TabStyle.Row, Me.CalcEngine.activeRow, Me.CalcEngine.activeColumn)

        Dim spanStart, spanEnd As Integer
        Dim atTail As Boolean
        Dim eventsOff As Boolean = False
        Dim hadMerge, unprotected As Boolean
        hadMerge = False
        unprotected = False
        Dim screenOff As Boolean = False
        Dim excelOff As Boolean = False
        Try
            ' Without an explicit table, the one covering index on that sheet is looked up. If
            ' none is found, an error is raised, reported in the Catch, and the function returns
            ' False.
            If table Is Nothing Then table = Me.FindTableAt(sheetId, style, index)
            If table Is Nothing Then ErrorControl.RaiseError(28612, "")

            excelOff = Me.CalcEngine.EnableExcel(False)
            eventsOff = DisableEvents()

            ' The insert is queued only in _barcodeMode, not during replay or skipAdjust. The
            ' anchor is index on the inserted axis and the table's first cell on the other. For
            ' example, a row insert at 12 in a table starting at column 3 records r1=12, c1=3.
            If (_barcodeMode AndAlso Not skipAdjust AndAlso Not fromStack) Then
                Dim newRng As New CellRange

                newRng.sheetIdx = sheetId

                newRng.r1 = IIf(style = CESEnum_TabStyle.Row, index, table.Rng.r1)
                newRng.c1 = IIf(style = CESEnum_TabStyle.Row, table.Rng.c1, index)
                Dim rng As CellRange = newRng
                Dim upd As CellUpdate = New CellUpdate With {.Operation = UpdateOperation.InsertRC, .Range = rng, .TableStyle = style, .NofInsOrDel = count, .AtFstRowBottom = atBottom}

                _pendingUpdates.Add(upd)
            End If

            screenOff = DisableScreenRefresh()
            unprotected = UnprotectWorkbook(False)

            ' GetSpanBounds returns the range insertion is allowed in, and an index outside it
            ' raises an error.
            Me.GetSpanBounds(style, table.SheetId, index, spanStart, spanEnd)

            If (index < spanStart) Or (index > spanEnd) Then ErrorControl.RaiseError(28622, "")

            ' With a header, an insert at the table's first row or column is moved one position
            ' down. For example, with r1=5, index 5 becomes 6, so the header row stays in place.
            If (style = CESEnum_TabStyle.Row And index = table.Rng.r1) Or (style = CESEnum_TabStyle.Col And index = table.Rng.c1) Then index += 1 '含表头时，首行插入行影响到表头（转换成数据）
            ''bs参数，用于区分单元格区域中，插入的行、列位于尾首端，此时不改变选区本身的属性，而含表头时，尾首端不能插行，为此将其调整为数据行
            ''，因此需要调整选区属性；否则不调整
            atTail = False
            ' atTail is True only when index is the table's last row or column, and skipAdjust
            ' always leaves it False.
            If Not skipAdjust Then
                If style = CESEnum_TabStyle.Row Then
                    atTail = (index = table.Rng.r2)
                ElseIf style = CESEnum_TabStyle.Col Then
                    atTail = (index = table.Rng.c2)
                End If
            End If

            ' Merged fields are split first so the insert does not cut through a merge. hadMerge
            ' tells Finally to re-merge them.
            If Not skipMerge Then hadMerge = UnmergeTableFields(table)

            ' Returning here still runs Finally, which re-merges fields and restores protection,
            ' screen refresh, events and the Excel state.
            If Not CalcEngine.InsertRC(style, sheetId, index, count, atTail, insertMode, skipMerge, atBottom) Then Return False

            ' Tables are shifted from index when inserting below and from index-1 when inserting
            ' above.
            ShiftTablesOnSheet(style, sheetId, IIf(atBottom, index, index - 1), count, skipAdjust)

            ' New-line range when inserting below. With index=10 and count=3 it is 10..12 when not
            ' at the tail, and 11..13 at the tail.
            If atBottom Then
                Dim firstIdx, lastIdx As Integer

                firstIdx = index
                If atTail Then firstIdx += 1

                lastIdx = index + count
                If Not atTail Then lastIdx = lastIdx - 1
                If unlockNew Then LockRangeFields(table, style, firstIdx, lastIdx)
            Else
                ' New-line range when inserting above. With index=10 and count=3 it is 9..11.
                Dim startIdx, endIdx As Integer
                startIdx = index - 1
                endIdx = startIdx + count - 1
                If unlockNew Then LockRangeFields(table, style, startIdx, endIdx)
            End If

            If Not skipAdjust And Not skipMerge Then
                ' table.Rng is read after ShiftTablesOnSheet, so the refresh covers the table's
                ' new extent.
                RefreshTableSpan(style, sheetId, IIf(table.Style = CESEnum_TabStyle.Row, table.Rng.r1, table.Rng.c1), CInt(IIf(table.Style = CESEnum_TabStyle.Row, table.Rng.r2 - table.Rng.r1 + 1, table.Rng.c2 - table.Rng.c1 + 1)))
                ' One extra line is refreshed only for a tail insert with insertMode 0. For
                ' example, count 2 then refreshes 3 lines.
                RefreshFormControls(style, sheetId, index, CInt(count + CInt(IIf(Not atTail OrElse insertMode <> 0, 0, 1))))
            End If

            Return True
        Catch cex As Runtime.InteropServices.COMException
            ' COM failures are reported with their own HRESULT, and other exceptions with a fixed
            ' code. Both fall through to Return False.
            ErrorControl.EchoError(cex, cex.ErrorCode, "InsertRow", AppInstance.ExcelAppHwnd)
        Catch ex As Exception
            ErrorControl.EchoError(ex, -595, "InsertRow", AppInstance.ExcelAppHwnd)
        Finally
            ' Re-merging has its own Try, so a failure there does not stop protection, screen
            ' refresh, events and the Excel state from being restored.
            Try
                If hadMerge Then RestoreMergedFields(table)
            Catch ex As Exception

            End Try
            If unprotected Then ProtectWorkbook(0)
            If screenOff Then EnableScreenRefresh()
            If eventsOff Then EnableEvents()
            If excelOff Then CalcEngine.EnableExcel(True)
        End Try

        Return False
    End Function
    ''' <summary>
    ''' For each eligible field of the table, clears the lock on the given lines crossed with the
    ''' field's own columns for row inserts, or its own rows for column inserts. Fields already
    ''' locked or marked lockeFormulaDone are skipped.
    ''' </summary>
    Private Sub LockRangeFields(ByVal table As XlTable, ByVal style As CESEnum_TabStyle, ByVal fromIdx As Integer, ByVal toIdx As Integer)
        Dim col1, col2, row1, row2 As Integer, singleLine As Boolean
        ' singleLine is passed to SetRngLocked to tell it whether only one line is affected.
        singleLine = (fromIdx = toIdx)

        If style = CESEnum_TabStyle.Row Then
            row1 = fromIdx
            row2 = toIdx
        Else
            col1 = fromIdx
            col2 = toIdx
        End If

        For i As Integer = 1 To table.FieldNum
            Dim fld As XlField = table(i)
            If fld.isLock OrElse fld.lockeFormulaDone Then Continue For
            ' In Exc tables, headMark 0 fields are never touched, headMark 1 only on row inserts
            ' and headMark 2 only on column inserts.
            If table.Style = CESEnum_TabStyle.Exc Then
                If fld.headMark = 0 Then Continue For
                If fld.headMark = 1 AndAlso style <> CESEnum_TabStyle.Row Then Continue For
                If fld.headMark = 2 AndAlso style <> CESEnum_TabStyle.Col Then Continue For
            End If
            If style = CESEnum_TabStyle.Row Then
                col1 = fld.Rng.c1
                col2 = fld.Rng.c2
            Else
                row1 = fld.Rng.r1
                row2 = fld.Rng.r2
            End If

            Me.CalcEngine.SetRngLocked(fld.sheetId, row1, row2, col1, col2, False, singleLine, ObtaTor.CESEnum_SetPromptStyleType.None)
        Next
    End Sub
    ''' <summary>
    ''' 插入行列之前检查是否存在合并单元格，如果存在，取消合并。本函数不考虑锁定单元格的情况
    ''' </summary>
    ''' <param name="table"></param>
    ''' <returns>true：有合并单元格，否则没有</returns>
    ''' <remarks></remarks>
    Private Function UnmergeTableFields(ByVal table As XlTable) As Boolean
        Dim hasMerge As Boolean = False
        Dim fld As XlField = Nothing

        ' Fields are visited by index from 1 to FieldNum. The same Status and isMerge filter is
        ' used in RestoreMergedFields, so both work on the same set of fields.
        For i As Integer = 1 To table.FieldNum
            fld = table(i)
            With fld
                If (Not .Status OrElse Not .isMerge) Then Continue For

                hasMerge = True
                UnmergeField(table.Style, fld)
            End With
        Next

        Return hasMerge
    End Function
    Private Sub UnmergeField(ByVal style As CESEnum_TabStyle, ByVal fld As XlField)
        ' The picture flag and the RestoreAutoFilter setting from TempProps go to UnMerge, so
        ' _tempProperties must be set before an insert.
        Me.CalcEngine.UnMerge(style, fld.sheetId, fld.Rng.r1, fld.Rng.c1, fld.Rng.r2, fld.Rng.c2, (fld.BaseType = CESEnum_BaseType.Pic), Me.TempProps.RestoreAutoFilter)
    End Sub

    ''' <summary>
    ''' Runs after the insert and the table shift, so each field's Rng already holds its new
    ''' position when it is re-merged.
    ''' </summary>
    Private Sub RestoreMergedFields(ByVal table As XlTable)
        Dim fld As XlField = Nothing

        For i As Integer = 1 To table.FieldNum
            fld = table(i)
            With fld
                If Not .Status OrElse Not .isMerge Then Continue For

                RestoreMergedField(fld)
            End With
        Next
    End Sub
    ''' <summary>
    ''' Re-merges one field, passing the range of its dependent field if it has one. Without a
    ''' dependent field, zeros are passed. Link fields are refreshed after merging.
    ''' </summary>
    Private Sub RestoreMergedField(ByVal fld As XlField)

        Dim depR1, depR2, depC1, depC2 As Integer
        Dim table As XlTable = fld.Parent
        Dim depFld As XlField = Nothing


        ' Dependent fields are looked up by key. For example, MergeDependFld=3 looks up "F3".
        If fld.MergeDependFld > 0 Then depFld = table("F" & fld.MergeDependFld)


        If depFld IsNot Nothing Then
            depR1 = depFld.Rng.r1
            depR2 = depFld.Rng.r2
            depC1 = depFld.Rng.c1
            depC2 = depFld.Rng.c2
        End If

        Me.CalcEngine.setMerge(table.Style, table.SheetId, fld.Rng.r1, fld.Rng.c1, fld.Rng.r2, fld.Rng.c2, fld.LinkType <> Enum_LinkType.type_UnDefine, depR1, depC1, depR2, depC2, fld.BaseType = CESEnum_BaseType.Pic)
        If fld.Status AndAlso fld.LinkType <> Enum_LinkType.type_UnDefine Then Me.RefreshLinkField(fld, 0, 0, 0, 0)
    End Sub
End Class
