' Holds the state of a case workbook built on XlBook with the case book type: record, workflow and
' key identifiers, permission flags, rule sets, and the active table, field and value, mostly
' exposed as plain properties. ChangeLinksToNewKK moves the CES_CNTFD and ESP_DMS_BLOB rows stored
' under the current KK onto a new key, re-localizing their paths on the way. An update stack
' records edits as tUpdInfo entries. UpdStack serializes it to JSON, and ApplyUpdStack replays
' such JSON from another client under a lock shared by every instance, with events, refresh and
' protection suspended and then restored. Option Compare Text makes the = and <> string
' comparisons here case-insensitive, so sTName = "ESP_DMS_BLOB" matches in any letter case.
Option Compare Text
Imports System.Threading

Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' Named copies of Excel enumeration values used by the class, kept as plain integers.
    ''' </summary>
    Private Const cstXLSCREEN As Integer = 1
    Private Const cstXLPRINTER As Integer = 2

    Private Const cstXLPICTURE As Integer = -4147

    ''' <summary>
    ''' Clipboard-format and image-copy flag values passed to the user32 and gdi32 declarations
    ''' further down.
    ''' </summary>
    Private Const cstXLBITMSP As Integer = 2
    Private Const cstCFBITMAP As Integer = 2
    Private Const cstIMAGEBITMAP As Integer = &H0
    Private Const cstLRCOPYRETURNORG As Integer = &H4
    Private Const cstCFENHMETAFILE As Integer = 14

    Private m_oFillProp As CESType_FillProp

    Private m_sRcId As String
    Private m_iWftId As Integer
    Private m_sWftName As String
    Private m_sWiId As String
    Private m_bChanged As Boolean
    Private m_sKk As String
    Private m_sProtectSheetIds As String
    '22397------
    Private m_sPiId As String
    '------------
    Private m_bReadOnly As Boolean
    Private m_bWiIsTempSaved As Boolean
    Private m_bIsFirst As Boolean
    ''' <summary>
    ''' The logout and save-return flags start False, and only callers of their properties change
    ''' them.
    ''' </summary>
    Private m_bLogoutAfterCommit As Boolean = False
    Private m_bSaveRetData As Boolean = False

    Private m_bQryOnly As Boolean = False
    Private m_bWiIsReadOnly As Boolean = False
    Private m_bPrtEnabled As Boolean = True
    ''' <summary>
    ''' m_bPrtEnabled is initialized True, so printing is enabled until a caller sets this to False.
    ''' </summary>
    Public Property PrtEnabled() As Boolean
        Get
            Return m_bPrtEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_bPrtEnabled = Value
        End Set
    End Property
    Private m_iDDSheetIndex As Integer
    Private m_iDDSheetMaxCol As Integer

    Private m_hNames As New Dictionary(Of String, Integer)
    Private m_oXlTabs As New XlTables
    Private m_oRuleAgent As cRuleAgent
    Private m_oRuleQrys As cRuleQrys
    Private m_oRuleMail As cRuleInsDTs
    'Add 2007.12.12----------------
    Private m_oRuleUpdsManualExec As cRules
    Private m_oRuleInsDetails As cRuleInsDetails
    Private m_oRuleInsDetailsWaiting As cRuleInsDetails
    '------------------------------
    Private m_oTmp As cTmp
    Private m_oRtRepo As New cTmpRepo
    Private m_oTmpProp As cTmpProp
    Private m_bBookProtected As Boolean
    Private m_sSheetIdsProtected As String = ""
    Private m_bEventEnabled As Boolean
    Private m_bMakeweb As Boolean
    Private m_bXlRefreshDisabled As Boolean
    Private m_oActT As XlTable
    Private m_oActF As XlField
    Private m_oActV As Object
    Private m_bHasPicFld As Boolean
    Private m_bHasLinkFld As Boolean
    Private m_bHasSpecialFld As Boolean
    Private m_sSpecialFlds As String
    Private m_bHasLinkTo As Boolean
    Private m_sFldsHasLinkTo As String
    Private m_bHasNoClearFld As Boolean

    Private m_bCanPrint As Boolean
    Private m_bCanExport As Boolean
    Private m_bCanDeleteDetails As Boolean
    'protected w/out Deny
    Private m_bCanUpd As Boolean
    Private m_bCanRedo As Boolean

    Private m_oTpRoot As Xml.XmlElement
    Private m_bExpended As Boolean
    Private m_bSaveLocal As Boolean
    Private m_sLocalFileName As String
    Private m_sNextWftsUsers As String

    Private m_bIsCaxForm As Boolean
    Public m_oCaxCaller As Object

    Private m_iBannerId As Integer

    Private m_sHiddenFlds As String

    ''' <summary>
    ''' SortedList keeps its entries ordered by key, so enumeration follows the sort key rather than
    ''' insertion order.
    ''' </summary>
    Private m_oTimeRulesBySort As New Collections.SortedList
    ''' <summary>
    ''' Assigning Nothing to a Date gives its default value, Date.MinValue, not a null.
    ''' </summary>
    Private m_dTimingSaveDate As Date = Nothing

    Private m_hBarcodeTabs As Dictionary(Of String, String)

    Private m_sBarcodeTabs As String = ""

    Private m_bOnGetFingerPrintValue As Boolean

    Private m_oSignRcs As ESSignRcInfos

    Private m_oClearFiles As New List(Of String)

    Private m_hOrder As System.Collections.Specialized.OrderedDictionary

    Public Property BannerId() As Integer
        Get
            Return m_iBannerId
        End Get
        Set(ByVal Value As Integer)
            m_iBannerId = Value
        End Set
    End Property

    Friend Property IsCaxForm() As Boolean
        Get
            Return m_bIsCaxForm
        End Get
        Set(ByVal Value As Boolean)
            m_bIsCaxForm = Value
        End Set
    End Property

    Friend ReadOnly Property TmpProp() As cTmpProp
        Get
            Return m_oTmpProp
        End Get
    End Property

    Friend ReadOnly Property PrtPropRoot() As Xml.XmlElement
        Get
            Return GetPrtPropRoot_()
        End Get
    End Property

    Friend ReadOnly Property SaveLocal() As Boolean
        Get
            Return m_bSaveLocal
        End Get
    End Property

    Friend Property LocalFileName() As String
        Get
            Return m_sLocalFileName
        End Get
        Set(ByVal Value As String)
            m_sLocalFileName = Value
        End Set
    End Property

    Friend Property NextWftsUsers() As String
        Get
            Return m_sNextWftsUsers
        End Get
        Set(ByVal Value As String)
            m_sNextWftsUsers = Value
        End Set
    End Property

    Friend ReadOnly Property CanPrint() As Boolean
        Get
            Return m_bCanPrint
        End Get
    End Property

    Friend ReadOnly Property QryOnly() As Boolean
        Get
            Return m_bQryOnly
        End Get
    End Property

    Friend ReadOnly Property CanExport() As Boolean
        Get
            Return m_bCanExport
        End Get
    End Property

    Friend ReadOnly Property CanDeleteDetails() As Boolean
        Get
            Return m_bCanDeleteDetails
        End Get
    End Property

    Friend Property CanUpd() As Boolean
        Get
            Return m_bCanUpd
        End Get
        Set(ByVal Value As Boolean)
            m_bCanUpd = Value
        End Set
    End Property

    Friend Property CanRedo() As Boolean
        Get
            Return m_bCanRedo
        End Get
        Set(ByVal Value As Boolean)
            m_bCanRedo = Value
        End Set
    End Property

    ''' <summary>
    ''' Both accessors pass the value through unchanged; the Nothing checks do not alter what is
    ''' stored or returned.
    ''' </summary>
    Friend Property ActT() As XlTable
        Get
            If Not m_oActT Is Nothing Then Return m_oActT Else Return Nothing
        End Get
        Set(ByVal value As XlTable)
            If Not value Is Nothing Then
                m_oActT = value
            Else
                m_oActT = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like ActT, the checks here only return or store the value as given.
    ''' </summary>
    Friend Property ActF() As XlField
        Get
            If Not m_oActF Is Nothing Then Return m_oActF Else Return Nothing
        End Get
        Set(ByVal value As XlField)
            If Not value Is Nothing Then
                m_oActF = value
            Else
                m_oActF = Nothing
            End If
        End Set
    End Property

    Friend Property ActV() As Object
        Get
            Return m_oActV
        End Get
        Set(ByVal value As Object)
            m_oActV = value
        End Set
    End Property

    Friend ReadOnly Property RuleQrys() As cRuleQrys
        Get
            Return m_oRuleQrys
        End Get
    End Property

    Friend ReadOnly Property RuleUpdsManualExec() As cRules
        Get
            Return m_oRuleUpdsManualExec
        End Get
    End Property

    'TKOF0190 2013-06-14
    Friend ReadOnly Property HasNoClearFld As Boolean
        Get
            Return m_bHasNoClearFld
        End Get
    End Property

    Friend ReadOnly Property RuleAgent() As cRuleAgent
        Get
            Return m_oRuleAgent
        End Get
    End Property

    Public Property IsReadonly() As Boolean
        Get
            Return m_bReadOnly
        End Get
        Set(ByVal Value As Boolean)
            m_bReadOnly = Value
        End Set
    End Property

    Public Property WiIsTempSaved() As Boolean
        Get
            Return m_bWiIsTempSaved
        End Get
        Set(ByVal Value As Boolean)
            m_bWiIsTempSaved = Value
        End Set
    End Property

    Public Property IsFirst() As Boolean
        Get
            Return m_bIsFirst
        End Get
        Set(ByVal Value As Boolean)
            m_bIsFirst = Value
        End Set
    End Property

    Public Property LogoutAfterCommit() As Boolean
        Get
            Return m_bLogoutAfterCommit
        End Get
        Set(ByVal Value As Boolean)
            m_bLogoutAfterCommit = Value
        End Set
    End Property

    Public Property SaveRetData() As Boolean
        Get
            Return m_bSaveRetData
        End Get
        Set(ByVal Value As Boolean)
            m_bSaveRetData = Value
        End Set
    End Property

    Public Property PiId() As String
        Get
            Return m_sPiId
        End Get
        Set(ByVal value As String)
            m_sPiId = value
        End Set
    End Property

    Public Property RcId() As String
        Get
            Return m_sRcId
        End Get
        Set(ByVal Value As String)
            m_sRcId = Value
        End Set
    End Property
    Public Property WftId() As Integer
        Get
            Return m_iWftId
        End Get
        Set(ByVal Value As Integer)
            m_iWftId = Value
        End Set
    End Property
    Public Property WftName() As String
        Get
            Return m_sWftName
        End Get
        Set(ByVal Value As String)
            m_sWftName = Value
        End Set
    End Property

    Public Property WiId() As String
        Get
            Return m_sWiId
        End Get
        Set(ByVal Value As String)
            m_sWiId = Value

        End Set
    End Property

    Friend Property ProtectSheetIds() As String
        Get
            Return m_sProtectSheetIds
        End Get
        Set(ByVal Value As String)
            m_sProtectSheetIds = Value
        End Set
    End Property

    Public ReadOnly Property XlTables() As XlTables
        Get
            Return m_oXlTabs
        End Get
    End Property
    Public Property KK() As String
        Get
            Return m_sKk
        End Get
        Set(ByVal Value As String)
            m_sKk = Value
        End Set
    End Property

    ''' <summary>
    ''' IsEmpty is called directly on m_oRuleAgent, so reading this before the rule agent is
    ''' assigned raises a NullReferenceException.
    ''' </summary>
    Public ReadOnly Property HasRulesWating() As Boolean
        Get
            Return Not m_oRuleAgent.IsEmpty
        End Get
    End Property

    Public Property WiIsReadOnly() As Boolean
        Get
            Return m_bWiIsReadOnly
        End Get
        Set(ByVal Value As Boolean)
            m_bWiIsReadOnly = Value
        End Set
    End Property

    ''' <summary>
    ''' Win32 clipboard and image-copy entry points declared with 32-bit Integer handles;
    ''' CopyEnhMetaFile binds to the ANSI export.
    ''' </summary>
    Private Declare Function OpenClipboard Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Function EmptyClipboard Lib "user32" () As Integer
    Private Declare Function GetClipboardData Lib "user32" (ByVal wFormat As Integer) As Integer
    Private Declare Function CloseClipboard Lib "user32" () As Integer
    Private Declare Function IsClipboardFormatAvailable Lib "user32" (ByVal wFormat As Integer) As Integer
    Private Declare Function CopyImage Lib "user32" (ByVal handle As Integer, ByVal un1 As Integer, ByVal n1 As Integer, ByVal n2 As Integer, ByVal un2 As Integer) As Integer
    Private Declare Function CopyEnhMetaFile Lib "gdi32" Alias "CopyEnhMetaFileA" (ByVal hemfSrc As Integer, ByVal lpszFile As String) As Integer

    ''' <summary>
    ''' The base constructor receives the case book type; events and the makeweb flag start enabled.
    ''' </summary>
    Public Sub New()
        MyBase.New(CESEnum_BookType.BkCase)
        m_bEventEnabled = True
        m_bMakeweb = True
    End Sub

    ''' <summary>
    ''' m_sKk is read as the old key throughout and is never changed here, so it must still hold the
    ''' old key when this runs. Each table is processed completely, row rewrite, rekey and delete,
    ''' before the next one.
    ''' </summary>
    Public Sub ChangeLinksToNewKK(ByVal newKK As String)
        ' vSql carries the new column values for UpdateTable, and sSql carries the filter and
        ' per-row parameters.
        Dim vSql As New CLDBCommon.cESParams
        Dim sSql As New CLDBCommon.cESParams

        Dim rs As CLDBCommon.IESRecordset
        Dim sPid, sPath As String
        Dim sTName As String
        Dim sFTables, arFTables() As String
        sFTables = "CES_CNTFD,ESP_DMS_BLOB"
        arFTables = sFTables.Split(",")
        For Each sTName In arFTables
            sSql.Clear()
            sSql.SetText(0, "KK", m_sKk)
            ' Only the table name is concatenated, and it comes from the fixed list above; the key
            ' value is bound through :KK.
            rs = m_oDbaLocal.ExecQuery("select PID, Path from " & sTName & " where t_Name='CES_KK' and Ref=:KK", sSql, Nothing)
            Do While Not rs.eof
                sPid = rs.fieldsText("Pid")
                sPath = rs.fieldsText("Path")
                ' A row is rewritten only when its Path is empty or contains the old key; any
                ' other stored path is left as it is.
                If sPath <> "" AndAlso Not sPath.Contains(m_sKk) Then
                    rs.MoveNext()
                    Continue Do
                End If
                ' The second argument is 2 for ESP_DMS_BLOB and 1 for other tables, so CES_CNTFD
                ' rows call picToLocal(sPid, 1).
                sPath = gModule.g_oEMnew.picToLocal(sPid, CInt(IIf(sTName = "ESP_DMS_BLOB", 2, 1)))
                ' sSql is reused for this row's Path and PID parameters, which replaces the KK
                ' binding used by the select.
                sSql.Clear()
                sSql.SetText(0, "Path", sPath)
                sSql.SetText(1, "PID", sPid)
                Me.m_oDbaLocal.ExecSql("update " & sTName & " set Path=:path where PID=:PID", sSql, Nothing, False, Nothing)
                rs.MoveNext()
            Loop
            sSql.Clear()
            ' The KK parameter is bound again because the loop reused sSql for Path and PID.
            ' Without this, the update and the delete would bind the last row's values.
            sSql.SetText(0, "KK", m_sKk)
            vSql.Clear()
            vSql.SetText(0, "REF", newKK)
            ' sSql holds the old-key binding when it is passed here, and
            ' vSql carries the new REF.
            m_oDbaLocal.UpdateTable(sTName, vSql, sSql, Nothing, Nothing, Nothing)
            ' Runs after UpdateTable and removes any row of this table that is still tagged with
            ' the old key.
            Me.m_oDbaLocal.ExecSql("delete from " & sTName & " where t_Name='CES_KK' and Ref=:KK", sSql, Nothing, False, Nothing)
        Next
    End Sub
    ''' <summary>
    ''' Exposes m_hVInDb directly, so callers share the same dictionary instance and do not get a
    ''' copy.
    ''' </summary>
    Property VInDb As Dictionary(Of String, Object)
        Get
            Return m_hVInDb
        End Get
        Set(value As Dictionary(Of String, Object))
            m_hVInDb = value
        End Set
    End Property

    Private m_oRuleAll As cRules

    Private m_oOpGrps As List(Of cTmpOpGroup)

    Private m_oRuleProcedures As cRuleProcedures

    Private m_oRuleUpds As cRules
    Private m_oRuleUpdPrint As cRules
    Private m_oRuleUpdExport As cRules
    Private m_bHasURuleWhenSave As Boolean

    Private m_bHasFillPromptFld As Boolean

    Private m_bCreate As Boolean

    Friend ReadOnly Property Create() As Boolean
        Get
            Return m_bCreate
        End Get
    End Property

    Friend Property CanUnprotect() As Boolean
        Get
            Return m_bCanUnprotect
        End Get
        Set(ByVal value As Boolean)
            m_bCanUnprotect = value
        End Set
    End Property

    Friend ReadOnly Property OpGrps() As List(Of cTmpOpGroup)
        Get

            Return m_oOpGrps
        End Get
    End Property

    Friend ReadOnly Property AllRules() As cRules
        Get
            Return m_oRuleAll
        End Get
    End Property

    Friend Property ManualUnProtected() As Boolean
        Get
            Return m_bManualUnProtected
        End Get
        Set(ByVal value As Boolean)
            m_bManualUnProtected = value
        End Set
    End Property

    Friend ReadOnly Property Tmp() As cTmp
        Get
            Return m_oTmp
        End Get
    End Property

    Private m_bCanUnprotect As Boolean

    Private m_bManualUnProtected As Boolean

    ''' <summary>
    ''' A class-level Dim declares a private field.
    ''' </summary>
    Dim m_hVInDb As Dictionary(Of String, Object)

    Public EnableShareDoc As Boolean = False
    Public OpenTime As DateTime

    ''' <summary>
    ''' Shared, so a single lock serializes ApplyUpdStack across all XlCaseBook instances in the
    ''' process.
    ''' </summary>
    Private Shared locker As New Object

    ''' <summary>
    ''' Local edits queued for other clients. ClearUpdStack resets it together with the applied-id
    ''' set, the name lists and the cached update id.
    ''' </summary>
    Private m_oUpdStack As New List(Of tUpdInfo)
    Private m_oUpdStackApplyed As New HashSet(Of Integer)   '已经应用过的UpdStack
    Private m_sUpdStackPicNames As String = ""
    Private m_sUpdStackLinkNames As String = ""
    ''' <summary>
    ''' Zero means no update id has been allocated yet. HasUpdStack fills it in, and ClearUpdStack
    ''' resets it.
    ''' </summary>
    Private m_iUpdStackUpdId As Integer = 0
    Public LockSyncData As Boolean = False

    Public Sub ClearUpdStack()
        m_oUpdStack.Clear()
        m_oUpdStackApplyed.Clear()
        m_sUpdStackPicNames = ""
        m_sUpdStackLinkNames = ""
        m_iUpdStackUpdId = 0
    End Sub
    ''' <summary>
    ''' Returns False with updId untouched when nothing is queued. Otherwise the first call fetches
    ''' one id from DBHelper.GetSysId, and later calls return that same id until ClearUpdStack sets
    ''' it back to zero.
    ''' </summary>
    Public Function HasUpdStack(ByRef updId As Integer) As Boolean
        If m_oUpdStack.Count = 0 AndAlso String.IsNullOrEmpty(m_sUpdStackPicNames) AndAlso String.IsNullOrEmpty(m_sUpdStackLinkNames) Then Return False
        If m_iUpdStackUpdId = 0 Then m_iUpdStackUpdId = DBHelper.GetSysId(g_newConnState, CESEnum_SysId.Updid, 1, "")
        updId = m_iUpdStackUpdId
        Return True
    End Function

    Public Function HasUpdStackPicsOrLinks() As Boolean
        ' The If yields 1 when either name string is non-empty and 0 when both are empty, and
        ' CBool turns that into True or False.
        Return CBool(If(String.IsNullOrEmpty(m_sUpdStackPicNames) AndAlso String.IsNullOrEmpty(m_sUpdStackLinkNames), 0, 1))
    End Function

    ''' <summary>
    ''' An empty stack returns "" rather than a JSON empty array, so callers can test for an empty
    ''' string.
    ''' </summary>
    Public Function UpdStack() As String
        If m_oUpdStack.Count > 0 Then
            Return Newtonsoft.Json.JsonConvert.SerializeObject(m_oUpdStack)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' rcUpdId identifies the incoming batch. A batch is marked applied only after its whole list
    ''' has been processed, so a repeated id is ignored, while a call that fails before that point
    ''' leaves the id unmarked and can be replayed.
    ''' </summary>
    Public Sub ApplyUpdStack(rcUpdId As Integer, updStatckFromOtherClient As String)
        Dim bEvtClosed As Boolean = False
        Dim bReshUnClosed As Boolean = False
        Dim bSheetUnPrected As Boolean = False
        Try
            ' The Enter is inside Try, so the Finally's Monitor.Exit also runs on the early Exit
            ' Sub for an already applied id.
            Monitor.Enter(locker)
            If m_oUpdStackApplyed.Contains(rcUpdId) Then Exit Sub
            '等待DD宏事件执行完毕
            Do While (g_oOperator.InEditMode)
                Thread.Sleep(1000)
            Loop

            ' Each flag records whether this call actually changed the state, so the Finally
            ' restores only what was changed here.
            bEvtClosed = Me.DisableEvent()
            bReshUnClosed = Me.DisableRefresh()

            bSheetUnPrected = Me.UnProtectBook(False)
            ' A malformed payload throws here; the outer Catch logs it, and the id is not
            ' recorded.
            Dim lstUpdUnit = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of tUpdInfo))(updStatckFromOtherClient)
            For Each u In lstUpdUnit
                Try
                    Select Case u.UpdOp
                        Case EnumUpdOp.UpdVal
                            ' A non-zero fId lets the local field position take precedence over
                            ' the sender's range.
                            If u.fId <> 0 Then
                                Dim fld = m_oXlTabs.GetFld(u.fId)
                                If fld IsNot Nothing Then
                                    Dim t = fld.Parent
                                    ' Only row-style tables get the correction. For example, if
                                    ' the sender sent r1=10 while local inserts moved the field to
                                    ' r1=12, the whole range r1..c2 is replaced with the local
                                    ' field's range.
                                    If t.Style = CESEnum_TabStyle.Row Then
                                        If u.Rng.r1 <> fld.Rng.r1 OrElse u.Rng.c1 <> fld.Rng.c1 Then
                                            u.Rng.r1 = fld.Rng.r1
                                            u.Rng.c1 = fld.Rng.c1
                                            u.Rng.r2 = fld.Rng.r2
                                            u.Rng.c2 = fld.Rng.c2
                                        End If
                                    End If
                                End If
                            End If
                            ' Picture and link updates go to their own handlers. Otherwise a Val
                            ' with more than one row in its first dimension takes the range path,
                            ' and any other Val writes only Val(0,0) to the single cell at r1, c1.
                            If u.Bt = CESEnum_BaseType.Pic Then
                                ApplyUpdStackPics(u)
                            ElseIf u.Bt = CESEnum_BaseType.Link Then
                                ApplyUpdStackLinks(u)
                            ElseIf u.Val.GetLength(0) > 1 Then
                                '数组
                                m_oOperator.SetTableValsCache(u.Val)
                                ' The array is placed in the operator's cache first, and the range
                                ' write that follows reads the values from there.
                                m_oOperator.SetRngVal_n_(u.Rng.sheetIdx, u.Rng.r1, u.Rng.c1, u.Rng.r2, u.Rng.c2, 1, u.tSty, u.Bt, False, 0, False, False, u.Lock, 1, 1, True, False, Not u.Lock, False)
                            Else
                                m_oOperator.setRngVal_1(u.Val(0, 0), u.Rng.sheetIdx, u.Rng.r1, u.Rng.c1, u.Bt, False, False, u.Lock, False, Not u.Lock)
                            End If
                        Case EnumUpdOp.InsertRC
                            ' The insert position is r1 for column-style tables and c1 otherwise,
                            ' so a Col table with r1=12 inserts NofInsOrDel rows at 12.
                            InsertRow(u.tSty, u.Rng.sheetIdx, IIf(u.tSty = CESEnum_TabStyle.Col, u.Rng.r1, u.Rng.c1), u.NofInsOrDel, Nothing, 0, False, False, False, True)
                        Case EnumUpdOp.DeleteRC
                            ' Uses the same position rule as InsertRC: r1 for column-style tables
                            ' and c1 otherwise.
                            DeleteRC(u.tSty, IIf(u.tSty = CESEnum_TabStyle.Col, u.Rng.r1, u.Rng.c1), u.NofInsOrDel, Nothing, u.Rng.sheetIdx, False, True)
                    End Select
                Catch ex2 As Exception
                    ' A failing entry is logged and skipped, and the loop moves on to the next
                    ' entry, so one bad item does not stop the batch or keep its id from being
                    ' recorded.
                    ESCore3.[Public].CesDebug.UnitTest_DEBUG("ApplyUpdStack item error: " + ex2.Message, "ces_cax_log.txt", True, "")
                End Try

            Next
            ' ActV is refreshed from the operator after replay because the replayed writes may
            ' have changed the active cell's value.
            Me.ActV = m_oOperator.value2
            m_oUpdStackApplyed.Add(rcUpdId)
        Catch ex As Exception
            ESCore3.[Public].CesDebug.UnitTest_DEBUG("ApplyUpdStack error: " + ex.Message, "ces_cax_log.txt", True, "")
        Finally
            ' Restores events, then protection, then refresh. A failure while restoring is
            ' swallowed so that the lock is still released below.
            Try
                If bEvtClosed Then
                    Me.EnableEvent()
                End If
                If bSheetUnPrected Then
                    Me.ProtectBook(0)
                End If
                If bReshUnClosed Then
                    Me.EnableRefresh()
                End If
            Catch ex As Exception
            End Try

            Monitor.Exit(locker)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the target range first, so a message with an empty picture name leaves the cell
    ''' cleared.
    ''' </summary>
    Private Sub ApplyUpdStackPics(u As tUpdInfo)
        Me.Rule_clearRng(0, u.Rng, False, True, True, False, False, False)
        Dim picName As String = u.Val(0, 0)
        If String.IsNullOrEmpty(picName) Then Exit Sub
        Dim oPic As New ESCasePic
        ' The picture is fetched under the current m_sKk and m_sRcId, so those must already
        ' identify this record.
        oPic.Connect(g_newConnState, "", "")
        oPic.Db2Local_(CESEnum_PicOrLink.Pic, m_sKk, m_sRcId, "", picName, True, False, True, False)
        ' Redraws the pictures after the new one has been copied to local storage.
        Me.Show_Pic_(False, False, False, False, False)
        ' Only the top-left cell (r1, c1) of the range has its lock state set.
        g_oOperator.SetRngLocked(u.Rng.sheetIdx, u.Rng.r1, u.Rng.r1, u.Rng.c1, u.Rng.c1, u.Lock, True, CESEnum_SetPromptStyleType.None)
    End Sub

    ''' <summary>
    ''' Mirrors ApplyUpdStackPics but works on links; the only difference in the clear step is the
    ''' sixth argument to Rule_clearRng, which is True here.
    ''' </summary>
    Private Sub ApplyUpdStackLinks(u As tUpdInfo)
        Me.Rule_clearRng(0, u.Rng, False, True, True, True, False, False)
        Dim linkName As String = u.Val(0, 0)
        If String.IsNullOrEmpty(linkName) Then Exit Sub
        Dim oLink As New ESCasePic
        oLink.Connect(g_newConnState, "", "")
        oLink.Db2Local_(CESEnum_PicOrLink.Link, m_sKk, m_sRcId, "", linkName, True, False, True, False)
        Me.Show_Link_(False, False)
        ' As with pictures, the lock state is applied only to the top-left cell of the range.
        g_oOperator.SetRngLocked(u.Rng.sheetIdx, u.Rng.r1, u.Rng.r1, u.Rng.c1, u.Rng.c1, u.Lock, True, CESEnum_SetPromptStyleType.None)
    End Sub
End Class
