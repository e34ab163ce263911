' Handles client requests against one case book (BaseBook): opening a new or existing case,
' filling popup trees and lists, recalculating after an edit, adding and deleting rows, attaching
' files and barcode or ID-card text, saving and sending back a work item, and building the URL for
' a linked case. The constructor loads the form template into mo_tmpl. Most public methods then
' point esb at the book they are given, change it, write it back with EsWebCore.SaveBookToSession,
' and turn its tables into client DTOs through fillDataTables. Failures land in m_err and the
' method returns Nothing or False, so callers read err() afterwards. OpenLink must run before
' GetVal, because GetVal reads the template root that OpenLink stores.
Imports ES.Data.Models
Imports ES.Data.Models.ESSignature
Imports ESServices.Repositories
Imports ES.Data.Models.ESRtFldSign
Imports GardaLia

Namespace ESWeb10.ESWeb10
Public Class EsFuncBook
    ''' <summary>
    ''' Holds the error of the last failing call. Most public methods call Reset first.
    ''' GetDynamicInfo, SetSignContent, GetFldSign, AddRow, DeleteRow, SplitIce and RequestCal do
    ''' not, so an earlier error can still be there after they succeed.
    ''' </summary>
    Dim m_err As New ESDm.CesError
    Dim conn As connInfo
    ''' <summary>
    ''' The book this instance is working on. NewCase sets it, and so does each method that takes a
    ''' baseBook. The private helpers (saveWi, applyRulesOnAutoIdsBeforeSave,
    ''' getLinkWbIdHaveRowAndColToWbWhere, getESRtByRtfId, pushFirstValueSetChangedLog,
    ''' fillDataTables) read it instead of taking a parameter, so it must be assigned before they
    ''' run.
    ''' </summary>
    Dim esb As BaseBook
    ''' <summary>
    ''' The HTTP session this instance reads and writes. It holds the books table, the worker
    ''' identity, one-shot flags and the task-user lists that the methods below exchange with later
    ''' requests.
    ''' </summary>
    Dim session As System.Web.SessionState.HttpSessionState

    ''' <summary>
    ''' Form template loaded by Open. It stays Nothing when the constructor got an empty rtId.
    ''' NewCase, RequestCal, GetPopListData, getChkRuleDescErrMsg, fillDataTable_forBlock's callers
    ''' and pushFirstValueSetChangedLog all dereference it, so those need an instance built with an
    ''' rtId.
    ''' </summary>
    Dim mo_tmpl As ESMbTmp20

    ''' <summary>
    ''' Exposes the collected error so callers can inspect it after a method returns Nothing or
    ''' False.
    ''' </summary>
    Public Function err() As ESDm.ICesError
        Return m_err
    End Function
    ''' <summary>
    ''' Returns esb. fillDataTables reads tables, values and formats through this accessor, so
    ''' conversion always uses the current esb.
    ''' </summary>
    Public Function BaseBook() As BaseBook
        Return esb
    End Function
    ''' <summary>
    ''' Resource manager for localized messages. It is never Nothing after construction, because the
    ''' constructor falls back to the project resources.
    ''' </summary>
    Private rm As System.Resources.ResourceManager
    ''' <summary>
    ''' Stores the connection, session and resources, then loads the template only when rtId is
    ''' non-empty. A failed template load is recorded in m_err and not raised, so callers check
    ''' err() after constructing. The optional tId selects the scenario in Open: 0 means a
    ''' single-form new case, any other value means a table query, and isReadOnly overrides both.
    ''' </summary>
    Public Sub New(conn As connInfo, session As System.Web.SessionState.HttpSessionState, rtId As String, isReadOnly As Boolean, rm As System.Resources.ResourceManager, Optional tId As Integer = 0)
        Me.conn = conn
        Me.session = session
        If rm IsNot Nothing Then
            Me.rm = rm
        Else
            Me.rm = Global.ESWeb10.Resources.res.ResourceManager
        End If

        ' With an empty rtId no template is loaded. Such an instance can only serve calls that
        ' never touch mo_tmpl, such as GetUserSigns or GetLocation.
        If Not String.IsNullOrEmpty(rtId) Then
            Me.Open(rtId, isReadOnly, tId)
        End If
    End Sub

    ''' <summary>
    ''' Stores an uploaded or already-present server file as an attachment of the case, through
    ''' CaseFile keyed by the book's kk. On success it either parses barcode text into data or
    ''' writes a message that ends with the stored path into msg. It returns False with m_err set
    ''' when input is missing or CaseFile.Save fails. For the barcode branch it returns True even
    ''' when SplitBarcodeText returns Nothing.
    ''' </summary>
    Public Function ProcFileWithExistsFile(ByVal Server As System.Web.HttpServerUtility, ByVal baseBook As BaseBook, paraIEsWebPushResult As IEsWebPushResult,
                                      ByVal opType As String,
                                      ByVal extraParas As String,
                                      ByVal fileFullPathOnServer As String,
                                      ByVal file As System.Web.HttpPostedFile,
                                   ByVal sourceFileName As String,
                                      ByVal forBarcode As String,
                                      ByVal barcodeText As String,
                                      ByRef data As DataRequestCalToMb,
                                      ByRef msg As String,
                                      Optional displayName As String = "") As Boolean

        ' For these two operation types, the call needs either a path of a file already on the
        ' server or an uploaded file. If both are missing it stops before any CaseFile is created.
        ' Or evaluates both comparisons.
        If opType = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(66960) Or opType = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(66986) Then
            If String.IsNullOrEmpty(fileFullPathOnServer) AndAlso file Is Nothing Then
                m_err.SetError(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67010))
                Return False
            End If
        End If

        ' The attachment is bound to the book key kk, so the stored file belongs to the book
        ' currently held in session.
        Dim instFile As New CaseFile(sourceFileName,
                                                                          baseBook.BookProp.kk,
                                                                          opType, extraParas, Server, displayName)
        instFile.SetLocalDba(Me.conn.localDba)
        instFile.SetResourceManager(Me.rm)

        Dim savedPath As String
        ' The path reported back defaults to CaseFile's own default location. It is replaced only
        ' when an existing server file is reused.
        savedPath = instFile.DefaultPath()

        If opType = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67080) Or opType = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67106) Then

            ' An existing server file takes precedence over the upload. CaseFile is pointed at it
            ' and the upload, if any, is ignored.
            If Not String.IsNullOrEmpty(fileFullPathOnServer) Then
                instFile.UseFile(fileFullPathOnServer)
                savedPath = fileFullPathOnServer
            Else
                ' Otherwise the posted file is written to the default path before Save is called,
                ' so Save finds it there.
                file.SaveAs(savedPath)
            End If
        End If

        If instFile.Save() Then
            Dim thisDatarequestcalToMb As DataRequestCalToMb
            ' In the barcode branch, data is replaced by the parse result and msg keeps the value
            ' the caller passed in.
            If forBarcode = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67130) Then
                thisDatarequestcalToMb = SplitBarcodeText(baseBook, paraIEsWebPushResult, extraParas, barcodeText)
                data = thisDatarequestcalToMb
            Else
                Dim thisMsg As String = ""
                ' The message is one of two fixed prefixes followed by the stored path. The
                ' operation type chooses the prefix.
                If opType = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67136) Then
                    thisMsg = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67162) + savedPath
                Else
                    thisMsg = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67176) + savedPath
                End If
                msg = thisMsg

            End If
        Else
            ' The CaseFile error text is appended to a fixed prefix, so the caller sees both the
            ' context and the underlying cause.
            m_err.SetError(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67192) + instFile.Err.ErrDescription)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Rebuilds a BaseBook from the BookData stored under thisBookKey in the session's books
    ''' Hashtable. The session table must exist and contain the key, because thisBookData.thisBook
    ''' is read without a check. When params is non-empty, the client values it carries are merged
    ''' through joinClnArrvToSession and the result becomes the new book's moArrV.
    ''' </summary>
    Public Shared Function GetBaseBook(conn As connInfo, session As System.Web.SessionState.HttpSessionState, thisBookKey As String, paraIEsWebPushResult As IEsWebPushResult, Optional params As String = "") As BaseBook
        Dim thisBookHash As Hashtable = CType(session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67210)), Hashtable)
        Dim thisBookData As BookData
        Dim objTmp As Object
        objTmp = thisBookHash(thisBookKey)
        If objTmp Is Nothing Then
            thisBookData = Nothing
        Else
            thisBookData = CType(objTmp, BookData)
        End If
        Dim thisBookProp As BookProp
        thisBookProp = thisBookData.thisBook
        GetBaseBook = New BaseBook(conn, thisBookData, True, paraIEsWebPushResult, True)
        If Not String.IsNullOrEmpty(params) Then
            GetBaseBook.moArrV = Global.ESWeb10.ESWeb10.inc.mainfunc.joinClnArrvToSession(params, session, thisBookKey, False, Nothing)
        End If

    End Function
    ''' <summary>
    ''' Returns the stored BookData for thisBookKey, or Nothing when the key is absent. The session
    ''' books table itself must exist, otherwise the index read fails.
    ''' </summary>
    Public Shared Function GetBookData(session As System.Web.SessionState.HttpSessionState, thisBookKey As String) As BookData
        Dim thisBookHash As Hashtable = CType(session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67232)), Hashtable)
        Dim thisBookData As BookData
        Dim objTmp As Object
        objTmp = thisBookHash(thisBookKey)
        If objTmp Is Nothing Then
            thisBookData = Nothing
        Else
            thisBookData = CType(objTmp, BookData)
        End If

        Return thisBookData
    End Function
    ''' <summary>
    ''' Creates the session book for a case and returns it converted for the client. It can run a
    ''' state check, undo a work item or make the book writable, depending on flag. It then builds
    ''' the book through WebBook.NewBook, stores it in session, records a recent entry and converts
    ''' it with the template. rcId and wiId are ByRef: for one flag value they receive the ids that
    ''' NewBook assigned. Nothing is returned on any failure, with m_err set.
    ''' </summary>
    Public Function NewCase(ByRef rcId As String, ByRef wiId As String, isReadOnly As Boolean, flag As String, Optional addRecent As Boolean = True, Optional hasTransData As Boolean = False) As DataRepCaseToMb
        m_err.Reset()
        Dim wc As New WebBook(conn, conn.localDba)
        Dim rtId As String = mo_tmpl.RtId
        Dim bIsReadOnly As Boolean = isReadOnly
        ' Connected with the local DB key. It serves both the Undo below and the recent-list entry
        ' written at the end.
        Dim esm As New cESM
        esm.Connect(conn.m_stateForEsCore3, "", conn.localDBKey)

        ' String.Compare with ignoreCase True, so the flag matches regardless of letter case.
        ' Either of two flag values triggers the case-state check.
        If String.Compare(flag, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67254), True) = 0 OrElse String.Compare(flag, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67266), True) = 0 Then
            Dim repo As New cRepCaseRepo
            repo.Connect(conn.m_stateForEsCore3, "", "")
            Dim state As String = ""
            Dim stateInfo As String
            Dim bOutFlag1 As Boolean
            Dim stateOk As Boolean
            Dim bOutFlag2 As Boolean
            ' Two different failures: CheckState itself failing copies the repository's error,
            ' while a completed check that reports the state as not OK gives error 817 with a
            ' localized message.
            If Not repo.CheckState(rcId, "", "", bOutFlag1, state, stateInfo, stateOk, bOutFlag2) Then
                m_err.SetError(repo.ErrNumber, repo.ErrDescription, "")
                Return Nothing
            End If
            If Not stateOk Then
                m_err.SetError(817, rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67282)), "")
                Return Nothing
            End If
        End If

        If String.Compare(flag, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67298), True) = 0 Then
            If Not String.IsNullOrEmpty(wiId) Then
                ' The work item is undone before the book is built, so the book opens writable.
                ' bIsReadOnly is cleared only when there was a wiId to undo.
                If Not esm.Undo(wiId, "", "", False) Then
                    m_err.CheckExecIsOk(esm, "")
                    Return Nothing
                End If
                bIsReadOnly = False
            End If
        ElseIf String.Compare(flag, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67310), True) = 0 Then
            ' With this flag an existing rcId alone is enough to open the case writable.
            If Not String.IsNullOrEmpty(rcId) Then
                bIsReadOnly = False
            End If
        End If

        ' The read-only flag passed here is the one the flag handling above may have cleared, not
        ' the caller's original value.
        Dim bookProp As New BookProp(True, rtId, rcId, wiId, bIsReadOnly)
        '检查是否是行为数上游实例作为参数打开的
        checkIsLinkWb(bookProp)
        bookProp.hasTransData = hasTransData
        Dim succ As Boolean = True
        ' The worker id and name come from session entries under fixed keys and are passed to
        ' NewBook together with the session's books table.
        Dim wId As String = CStr(session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67326)))
        Dim wName As String = CStr(session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67350)))
        Me.esb = wc.NewBook(bookProp, 0, wId, wName, CType(session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67366)), Hashtable), True, False)

        ' NewBook reports failure through errNumber, not its return value. A book that was partly
        ' created is checked back in before returning, so it is not left registered for this case.
        If wc.errNumber <> 0 Then
            m_err.CheckExecIsOk(wc, "")
            If Me.esb IsNot Nothing Then
                EsWebCore.checkInBook(conn, bookProp, True)
            End If
            Return Nothing
        End If

        ' Only for this flag are the caller's rcId and wiId overwritten with the ids now held in
        ' bookProp.
        If String.Compare(flag, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67388), True) = 0 Then
            rcId = bookProp.RcId
            wiId = bookProp.WiId
        End If
        ' Prepares the book's value array before conversion, because fillDataTables reads ArrV for
        ' every cell.
        Me.esb.MakeArrv_PreRender()

        Dim colSpecNode As New Hashtable

        ' Tree information is gathered only for editable books. For read-only books colSpecNode
        ' stays empty, the lookup below yields Nothing, and toDataRepCaseToMb leaves treeSpec
        ' unset.
        If Not esb.BookProp.IsReadOnly Then
            wc.GetTreeInfo(colSpecNode, Me.esb.moTpRoot, Me.esb.moTsNode)
        End If

        ' The book is stored in session before conversion, so later requests can find it through
        ' GetBaseBook under its kk.
        EsWebCore.SaveBookToSession(session, Me.esb)
        If addRecent Then
            ' Records the template rtId as a recent item of type Car for the logged-in user.
            ' Callers can skip this with addRecent False.
            esm.SaveURecent(conn.m_stateForEsCore3.loginInfo.userId, Enum_URecType.Car, rtId)
        End If
        NewCase = toDataRepCaseToMb(Me.esb, mo_tmpl, CType(colSpecNode.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67404)), Hashtable))
    End Function
    ''' <summary>
    ''' Consumes a one-shot session flag. When the flag is present and true, the book is marked as a
    ''' link and the flag is cleared, so only the first book created afterwards is treated as a
    ''' link. Otherwise IsLink is set False.
    ''' </summary>
    Private Sub checkIsLinkWb(ByRef bookProp As BookProp)

        If session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67424)) Is Nothing OrElse Not session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67440)) Then
            bookProp.IsLink = False
        Else
            bookProp.IsLink = True
            session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67456)) = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Loads the popup tree for the field named in activeId and returns its options and nodes.
    ''' activeId has the form td_rtf_withType: for example "12_345_1" gives table 12, field 345 and
    ''' withType 1. Fewer than three parts, or non-numeric parts, throw. Nothing is returned with
    ''' m_err set when the tree's Init fails.
    ''' </summary>
    Public Function GetPopTreeData(baseBook As BaseBook, activeId As String, treeName As String, filter As String) As DataTreeToMb
        m_err.Reset()
        Me.esb = baseBook

        Dim parentKeys() As String = activeId.Split("_"c)
        Dim thisTdId As Integer = Integer.Parse(parentKeys(0))
        Dim thisRtfId As Integer = Integer.Parse(parentKeys(1))
        Dim withType As Integer = Integer.Parse(parentKeys(2))
        ' The tree is built from the book's template root, current values and filter, then bound
        ' to the field, before Init(treeName, rtfId) loads its definition.
        Dim thisTree As New EsPopTree(conn, True, baseBook.BookProp)
        thisTree.SetTpRoot(baseBook.moTpRoot)
        thisTree.InitForCase(baseBook.ArrV(), 0, 0, filter)
        thisTree.InitFldWithId(baseBook.EsTables(), thisTdId, thisRtfId, withType, baseBook.Tables)
        If Not thisTree.Init(treeName, thisRtfId) Then
            m_err.CheckExecIsOk(thisTree.m_err)
            Return Nothing
        End If
        Dim oRes As New DataTreeToMb
        Dim tmpTree As ESStdTree = thisTree.tree
        ' Copies display options from the tree's standard and from the ESStdTree before nodes are
        ' added. The options do not depend on the node data.
        oRes.mia = thisTree.FldStd.StdMia
        ' Multi-select applies only when IsMultiSelect is set and MaxSelNum is not 1.
        oRes.multiSel = If(thisTree.IsMultiSelect AndAlso thisTree.MaxSelNum <> 1, True, False)
        oRes.leafOnly = tmpTree.LeafOnly
        oRes.retType = thisTree.RetType
        oRes.splitChar = tmpTree.SplitChar
        tmpTree = Nothing

        Dim ra
        Dim nUBnd As Integer

        ra = Nothing
        ' GetLocalData fills ra as a 3 x n array holding key, value and parent key per column, and
        ' returns its upper bound. A bound of -1 gives an empty node list.
        nUBnd = thisTree.GetLocalData(ra)
        Dim ix As Integer
        Dim thisDTN As DataTreeToMb.DataNodeOfTree
        ' Copies each node from the key, value and parent-key rows of ra into the result, in the
        ' order GetLocalData returned them.
        For ix = 0 To nUBnd
            thisDTN = New DataTreeToMb.DataNodeOfTree
            thisDTN.k = CStr(ra(0, ix))
            thisDTN.v = CStr(ra(1, ix))
            thisDTN.fk = CStr(ra(2, ix))
            oRes.nodes.Add(thisDTN)
        Next
        Return oRes
    End Function
    ''' <summary>
    ''' Returns one page of a popup list for the field named in activeId, which has the same
    ''' td_rtf_withType form as in GetPopTreeData, plus optional tree nodes for grouping the list.
    ''' pageBaseOne is 1-based. search and treeName narrow the rows through GetData, and oRes.fIds
    ''' is filled by GetData. Nothing is returned with m_err set when Init or GetData fails.
    ''' </summary>
    Public Function GetPopListData(baseBook As BaseBook, activeId As String, listName As String, pageBaseOne As Integer, filter As String, search As String, treeName As String) As DataListToMb
        m_err.Reset()

        Me.esb = baseBook

        Dim parentKeys() As String = activeId.Split("_"c)
        Dim thisTdId As Integer = Integer.Parse(parentKeys(0))
        Dim thisRtfId As Integer = Integer.Parse(parentKeys(1))
        Dim withType As Integer = Integer.Parse(parentKeys(2))


        Dim thisList As New EsPopList(Me.conn, True, baseBook.BookProp)
        thisList.SetTpRoot(baseBook.moTpRoot)
        thisList.InitForCase(baseBook.ArrV, 0, 0, filter)
        thisList.InitFldWithId(baseBook.EsTables, thisTdId, thisRtfId, withType, baseBook.Tables)

        If Not thisList.Init(listName, thisRtfId) Then
            m_err.CheckExecIsOk(thisList.m_err)
            Return Nothing
        End If
        Dim oRes As New DataListToMb
        Dim ra
        ra = Nothing
        ' GetTreeNode yields Nothing when the list has no grouping tree. Otherwise it yields a 3 x
        ' n array of key, value and parent key, which is copied into treeNodes with all selection
        ' options turned off.
        ra = thisList.GetTreeNode()
        Dim ix As Integer
        Dim nUBnd As Integer
        Dim nUBndProp As Integer
        Dim thisDTN As DataTreeToMb.DataNodeOfTree

        If Not IsNothing(ra) Then
            nUBndProp = UBound(ra, 2)
            Dim mlTn As New DataTreeToMb
            mlTn.mia = False
            mlTn.multiSel = False
            mlTn.leafOnly = False


            For ix = 0 To nUBndProp
                thisDTN = New DataTreeToMb.DataNodeOfTree
                thisDTN.k = CStr(ra(0, ix))
                thisDTN.v = CStr(ra(1, ix))
                thisDTN.fk = CStr(ra(2, ix))
                mlTn.nodes.Add(thisDTN)
            Next
            oRes.treeNodes = mlTn
            ' ra is cleared here because the same variable is then passed to GetData to receive
            ' the page rows.
            ra = Nothing
        End If



        Dim sIdx As String
        Dim stotlPage As Integer
        stotlPage = 0

        Dim pRowCnt As Integer
        Dim colBegin As Integer
        sIdx = ""

        ' GetData fills the row count, a column-by-row array of values, the total page count,
        ' colBegin (the first column to expose) and sIdx (the columns kept out of the row index).
        If Not thisList.GetData(pRowCnt, pageBaseOne, ra, stotlPage, colBegin, search, True, sIdx, treeName, oRes.fIds) Then
            m_err.CheckExecIsOk(thisList.m_err)
            Return Nothing
        End If

        ' With zero rows only treeNodes and fIds are returned. page, totalPage, items and fillInfo
        ' keep their defaults.
        If pRowCnt > 0 Then
            oRes.page = pageBaseOne
            oRes.totalPage = stotlPage
            oRes.rowCount = pRowCnt
            Dim cUbnd As Integer = UBound(ra, 1)
            nUBnd = UBound(ra, 2)

            Dim cIx As Integer
            Dim thisDLO As DataListToMb.DataItemOfList
            Dim sIdx2 As String
            Dim strT As String
            For ix = 0 To nUBnd
                sIdx2 = ""
                thisDLO = New DataListToMb.DataItemOfList
                ' Columns before colBegin are skipped entirely. Each remaining column is added to
                ' v, so v has cUbnd - colBegin + 1 entries per row.
                For cIx = colBegin To cUbnd
                    ' DBNull and Nothing both become an empty string, so every list cell is a
                    ' string.
                    If IsDBNull(ra(cIx, ix)) OrElse IsNothing(ra(cIx, ix)) Then
                        strT = ""
                    Else
                        strT = CStr(ra(cIx, ix))
                    End If
                    ' Columns listed in sIdx still appear in v but are left out of the row's index
                    ' string. For example, if sIdx lists column 3, that column's text is shown but
                    ' is not part of index.
                    If Not pubfunc.f_itemExists(CStr(cIx), sIdx, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67472)) Then
                        pubfunc.f_appItemToList(strT, sIdx2, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67478), True)
                    End If
                    thisDLO.v.Add(strT)
                Next
                thisDLO.index = sIdx2
                oRes.items.Add(thisDLO)
            Next
            ' Fill information is taken from the template tables, so mo_tmpl must be loaded for a
            ' non-empty page.
            oRes.fillInfo = thisList.GetFillInfo(mo_tmpl.MbTablesObj)
        End If
        Return oRes
    End Function

    ''' <summary>
    ''' Lists the signatures of a user. UserId 0, the default, means the logged-in user. Each
    ''' signature becomes a Hashtable with five entries: id, description, name, file path, and a
    ''' fixed prefix joined with the name. m_err is reset but never set here.
    ''' </summary>
    Public Function GetUserSigns(Optional UserId As Integer = 0) As DataUserSignToMb
        Dim ret As New DataUserSignToMb
        m_err.Reset()
        If UserId = 0 Then UserId = conn.m_stateForEsCore3.loginInfo.userId
        Dim sign1
        sign1 = Nothing
        Dim signRepo As New ESSignatureRepo
        Dim signAll As New ESSignatures()
        signRepo.Connect(conn.m_stateForEsCore3, "", "")
        signAll = signRepo.GetUserSign(UserId)

        ret.UserId = CStr(UserId)
        ' One Hashtable per signature, in the order GetUserSign returned them. With no signatures
        ' SignsInfo stays empty.
        For Each thisSignature As ESSignature In signAll
            Dim hs As Hashtable
            hs = New Hashtable
            hs.Add(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67484), thisSignature.SignId)
            hs.Add(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67500), thisSignature.SignDesc)
            hs.Add(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67520), thisSignature.SignatureName)
            hs.Add(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67540), thisSignature.SignatureFilePath)
            hs.Add(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67560), UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67578) + thisSignature.SignatureName)
            ret.SignsInfo.Add(hs)
        Next

        Return ret

    End Function
    ''' <summary>
    ''' Returns the signature settings of a field, from the first standard of the field found by
    ''' table id rttId and field id rtfId, both prefixed with fixed strings to form the collection
    ''' keys. A missing table, field or standard throws. The book is written back to session after
    ''' the lookup.
    ''' </summary>
    Public Function GetFldSign(baseBook As BaseBook, rtfId As Integer, rttId As Integer) As ESRtFldSign
        Me.esb = baseBook
        Dim sign As New ESRtFldSign
        sign = Me.esb.EsTables.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67600) + CStr(rttId)).Fields.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67606) + CStr(rtfId)).FldStdList(0).FldSign
        EsWebCore.SaveBookToSession(session, Me.esb)
        Return sign
    End Function
    ''' <summary>
    ''' Delegates to the book, then stores it back in session whatever the result, and returns the
    ''' book's success flag.
    ''' </summary>
    Public Function SetSignContent(baseBook As BaseBook, rtfId As Integer, rttId As Integer, signId As Integer) As Boolean
        Me.esb = baseBook
        SetSignContent = Me.esb.SetSignContent(rtfId, rttId, signId)
        EsWebCore.SaveBookToSession(session, Me.esb)
    End Function

    ''' <summary>
    ''' Works out at run time which standard a field uses at cell (R, C) on sheet Sh. It evaluates
    ''' the field's opCondSpec through cRuleAgent and reads the first value as a standard id. If
    ''' that id is non-zero, the standard is applied to the field. The returned name, style, mia and
    ''' multi-select flag describe it, or are defaults when there is none. m_err is not reset here.
    ''' </summary>
    Public Function GetDynamicInfo(baseBook As BaseBook, fid As Integer, Sh As Integer, R As Integer, C As Integer) As DataDynamicListToMb
        Dim thisFld As xlField = baseBook.Tables.GetFld(fid)
        Dim thisTab As xlTable = CType(thisFld.Parent, xlTable)
        Dim bWithNull As Boolean
        Dim beginPnt As xlRng
        Dim rsOps As CLDBCommon.IESRecordset
        Dim ruleFld As Rules
        Dim repVar As String
        Dim appCalVar As New cRuleAgent
        appCalVar.Connect(conn.m_stateForEsCore3, "", conn.localDBKey)
        ' The rule agent is initialized with the book's template, the user, the case, the book key
        ' and the workflow step name, so variables in the spec can refer to them.
        appCalVar.InitForApp(baseBook.BookProp.RtId, conn.m_stateForEsCore3.loginInfo.userId, baseBook.BookProp.RcId, baseBook.BookProp.kk, baseBook.BookProp.wftName, Nothing, Nothing)


        Dim resRepVar As String
        resRepVar = thisFld.opCondSpec
        ruleFld = New Rules(baseBook)
        repVar = appCalVar.getRepVar(resRepVar)
        ' Variables may resolve to empty values for every table style except Direct.
        bWithNull = thisTab.Style <> CESEnum_TabStyle.Direct
        beginPnt = New xlRng
        ' The start point is the single cell (R, C) on sheet Sh. Rule_GetRepVar uses it as the
        ' position when it resolves the variable list for the book.
        beginPnt.setRng(R, C, R, C, Sh)
        ruleFld.Rule_GetRepVar(repVar, thisTab.tabId, bWithNull, beginPnt, True)
        rsOps = appCalVar.ApplySimple(resRepVar, 0, 1, "", "", "", "", Nothing)


        Dim stdVal As Integer
        ' An empty result gives 0, which means no standard. Otherwise the first column of the
        ' first row is converted to Integer, so a non-numeric value throws.
        If rsOps.rowCount = 0 Then
            stdVal = 0
        Else
            stdVal = CInt(rsOps.fields(0, 0))
        End If


        Dim stdName As String = ""
        Dim stdStyle As Integer = 0
        Dim mia As Integer = 0

        Dim bMultiSel As Boolean = False
        If stdVal <> 0 Then


            ' Sets the field's standard information from the id. The name, mia, style and
            ' multi-select values below are read from the field only afterwards, and only if that
            ' produced a standard name.
            EsWebCore.SetFldStdInfoOnDynamic(thisFld, stdVal.ToString, CESEnum_StdType.Std)

            If thisFld.stdName <> "" Then
                mia = thisFld.StdMia
                stdName = thisFld.stdName
                ' The field's standard type is mapped to the client's style code through
                ' ExcelView.stdType2TdStyle.
                stdStyle = ExcelView.stdType2TdStyle(thisFld.StdType)
                bMultiSel = thisFld.multiSelList
            End If
        End If
        Dim oRes As New DataDynamicListToMb
        oRes.sn = stdName
        oRes.style = CStr(stdStyle)
        oRes.mia = CStr(mia)
        oRes.bMultiSel = bMultiSel

        Return oRes

    End Function
    ''' <summary>
    ''' Looks up stored coordinates for one location field of the current case, by rcId, field id,
    ''' record number rn (default 0) and address. It returns the stored and the real latitude and
    ''' longitude as strings. rtfId must be numeric, because it goes through CInt.
    ''' </summary>
    Public Function GetLocation(baseBook As BaseBook, rtfId As String, address As String, Optional rn As Integer = 0) As DataGetLocationToMb
        m_err.Reset()

        Me.esb = baseBook
        Dim bp As BookProp = baseBook.BookProp
        Dim repo As ESLocationRepo = New ESLocationRepo
        Dim location As ESLocation = New ESLocation

        With repo
            .Connect(conn.m_stateForEsCore3, "", "")
            location = .GetLocation(bp.RcId, CInt(rtfId), rn, address)
        End With


        Dim oRes As New DataGetLocationToMb
        With oRes
            .sLatitude = CStr(location.Latitude)
            .sLongitude = CStr(location.Longitude)
            .sRealLat = CStr(location.RealLatitude)
            .sRealLon = CStr(location.RealLongitude)
        End With
        Return oRes
    End Function
    ''' <summary>
    ''' Saves the work item without validation, signature checks or rules. The sheet is first
    ''' written to the local database, then saveWi runs with bLeaveBook True, so no message is sent.
    ''' Returns False with m_err set when either step fails.
    ''' </summary>
    Public Function SaveTempWi(baseBook As BaseBook, locationInfos As String) As Boolean
        If Not baseBook.xl_2_localDb("", False, Nothing) Then
            m_err.CheckExecIsOk(baseBook, "")
            Return False
        End If
        Me.esb = baseBook
        Return saveWi(baseBook.BookProp, True, "", "", "", locationInfos)
    End Function
    ''' <summary>
    ''' Saves a case through these steps in order: recalculate auto ids, apply the save rules, write
    ''' to the local database, check required fields, check whether the next workflow steps need
    ''' users chosen, save signatures, save the work item, then build the result message and release
    ''' the book. Hard failures return Nothing with m_err set. Outcomes the user must act on jump to
    ''' lblEnd and return oRes carrying errSpec/errDesc, tasksInfo or an error text.
    ''' </summary>
    Public Function SaveCase(baseBook As BaseBook, paraIEsWebPushResult As IEsWebPushResult, Optional selectedTaskUsers As String = "", Optional location As String = "", Optional saveTempWi As Boolean = False) As DataSaveCaseToMb
        m_err.Reset()
        Me.esb = baseBook
        pushFirstValueSetChangedLog(paraIEsWebPushResult)

        Dim errIxSpec As ArrayList, noNullOk As Boolean

        Dim oRes As New DataSaveCaseToMb
        ' Formulas on auto-id cells are recalculated first. Their changed values go into the
        ' result so the client sees the ids the save will store.
        Me.esb.CalFormulasOnAutoIdsBeforeSave(oRes.dataCal.resArrV)
        If Not applyRulesOnAutoIdsBeforeSave(oRes.dataCal.ops, oRes.dataCal.tables, oRes.dataCal.resArrV) Then
            Return Nothing
        End If

        ' The sheet is written to the local database only after the rules ran, so values changed
        ' by the rules are the ones saved.
        If Not Me.esb.xl_2_localDb("", False, Nothing) Then
            m_err.CheckExecIsOk(Me.esb, "")
            Return Nothing
        End If

        Dim bBackupSign As Boolean

        bBackupSign = True

        Dim success As Boolean
        success = True
        Dim bPromptNext As Boolean = True
        Dim updId As String = ""
        Dim repId As String = ""

        errIxSpec = New ArrayList

        Dim ruleIdx As Integer = -1
        ' bPromptNext is always True here, so the required-field check always runs.
        If bPromptNext Then
            If Not esb.ValidNotNull_(noNullOk, ruleIdx, errIxSpec) Then
                m_err.CheckExecIsOk(Me.esb, "")
                Return Nothing
            End If

            ' getChkRuleDescErrMsg drops entries whose table or field is not in the template. The
            ' Count test therefore sees only the remaining entries, and when all were dropped the
            ' save goes on.
            If Not noNullOk Then
                oRes.errSpec = errIxSpec
                oRes.errDesc = getChkRuleDescErrMsg(errIxSpec)
                If errIxSpec.Count > 0 Then
                    GoTo lblEnd
                End If
            End If
        End If

        Dim cMe As New cESM
        Dim bookProp As BookProp = baseBook.BookProp
        Dim strDoc As String
        cMe.Connect(conn.m_stateForEsCore3, "", conn.localDBKey)
        strDoc = ""


        ' Fills strDoc with XML that describes the next workflow steps for this case and step. Its
        ' return value is not checked, and only the emptiness of strDoc is used.
        cMe.CheckNextWfts(bookProp.kk, bookProp.RtId, bookProp.RcId, bookProp.piId, bookProp.wftId, strDoc)
        ' Users must be chosen only for a case with a work item, when the caller passed none and
        ' there is a next-step document. Otherwise the save goes straight on.
        If bookProp.WiId <> "" And selectedTaskUsers = "" And strDoc <> "" Then


            Dim xmlDoc As New Xml.XmlDocument

            Dim ls_tasksInfo As String = ""
            Dim arr_task_list As New ArrayList
            xmlDoc.LoadXml(strDoc)

            Dim First_node As Xml.XmlElement

            First_node = xmlDoc.DocumentElement


            Dim TagList As Xml.XmlNodeList


            Dim oneTagInTagList As Xml.XmlElement


            ' Each selected node is one next task. Its attributes give the node id, a parameter
            ' kind, a multi-finish flag, a group type and a multi-user flag.
            TagList = First_node.SelectNodes(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67612))
            Dim lLen As Integer
            Dim lIx As Integer

            lLen = TagList.Count

            For lIx = 0 To lLen - 1
                Dim selectedUserGroup As String = ""
                Dim wftName As String = ""
                oneTagInTagList = CType(TagList.Item(lIx), Xml.XmlElement)
                Dim iNodeId As Integer = CInt(oneTagInTagList.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67624)))
                Dim sParaKind As String = oneTagInTagList.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67632))
                Dim isMultiFinish As Boolean = oneTagInTagList.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67644)) <> 0
                Dim groupType As String = oneTagInTagList.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67666))
                Dim isMultiUsers As Boolean = oneTagInTagList.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67696)) <> 0
                Dim selectedUsers As ESUsers = New ESUsers
                ' Candidate users: all users when several users are allowed and no group is set,
                ' the users of the group when a group is set, and an empty ESUsers otherwise.
                If isMultiUsers AndAlso groupType = "" Then
                    selectedUsers = SimpleQry.GetUsers(conn.m_stateForEsCore3, "", 0, -1, "", False, "", True, 0)
                ElseIf groupType <> "" Then
                    selectedUsers = SimpleQry.GetUsers(conn.m_stateForEsCore3, "", 0, -1, "", False, groupType, True, 0)
                End If
                ' For a task several users finish, chosen from all users, the current login user
                ' is taken off the list.
                If isMultiFinish AndAlso isMultiUsers AndAlso groupType = "" Then
                    selectedUsers.Remove(conn.m_stateForEsCore3.loginInfo.userName)
                End If
                ' The candidate lists are kept in task order and stored in session under a fixed
                ' key, so each task's list can be fetched again by its position.
                arr_task_list.Add(selectedUsers)
                Dim ls_taskInfo As String = iNodeId & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67714) & sParaKind
                pubfunc.f_appItemToList(ls_taskInfo, ls_tasksInfo, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67720), True)
            Next lIx
            session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67726)) = arr_task_list
            oRes.tasksInfo = ls_tasksInfo

            ' When any task needs a choice, the method returns the task list and saves nothing in
            ' this call.
            If ls_tasksInfo.Length > 0 Then GoTo lblEnd
        End If

        ' Signatures are saved before the work item. If that fails, a fixed error text is returned
        ' and saveWi is not called.
        If Not Me.esb.SaveSign Then
            oRes.errDesc = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67748)
            GoTo lblEnd
        End If




        ' On a failed work-item save, saveWi has set m_err, and its description is copied into the
        ' result for the client.
        If Not saveWi(Me.esb.BookProp, False, updId, repId, selectedTaskUsers, location) Then
            oRes.errDesc = m_err.ErrDescription
            GoTo lblEnd
        End If

        ' setSaveResultMsg may turn success to False, for a new case that should prompt for the
        ' next step, which changes the session handling below.
        setSaveResultMsg(bookProp, oRes, success, updId, repId, False)
        oRes.updId = updId

        session.Remove(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67784))
        ' When success is False the book is written back to session so it stays available. Then
        ' checkInAtLeave is told the outcome.
        If Not success Then
            EsWebCore.SaveBookToSession(session, Me.esb)
        End If
        EsWebCore.checkInAtLeave(session, Me.esb.BookProp.kk, success, False)
lblEnd:
        Return oRes
    End Function
    ''' <summary>
    ''' Builds the user-facing result of a save into oRes. The text is repId, or a localized default
    ''' when repId is empty. For a new case with PromptNext it also stores kk and RtId in session
    ''' and sets success False, which SaveCase acts on. It always returns True.
    ''' </summary>
    Private Function setSaveResultMsg(ByRef bp As BookProp, ByRef oRes As DataSaveCaseToMb, ByRef success As Boolean, Optional ByVal updId As String = "", Optional ByVal repId As String = "", Optional bLateUpdatePush As Boolean = False) As Boolean
        Dim isSaveNewCase As Boolean
        Dim msg As String
        Dim showingMsg As String

        If repId = "" Then
            showingMsg = rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67806))
        Else
            showingMsg = repId
        End If
        If bp.IsNew Then
            If bp.PromptNext Then
                session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67820)) = bp.kk
                session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67836)) = bp.RtId
                success = False
            End If
        End If
        ' A session message is read, then a session entry is cleared, so the message applies to
        ' this save only.
        msg = CStr(session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67860)))
        session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67894)) = Nothing

        isSaveNewCase = bp.bLogoutAfterCommit
        ' Either a fixed session message or bLogoutAfterCommit selects a branch that checks the
        ' template root's node attribute instead of PromptNext.
        If msg = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67928) Or isSaveNewCase Then
            Dim nodeId As Integer
            nodeId = CInt(Me.esb.moTpRoot.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67934)))
            ' Only new cases get text in this branch. An existing case gets neither okDesc nor
            ' promptMsg.
            If bp.IsNew Then
                If nodeId = 0 Then '结束
                    oRes.okDesc = showingMsg
                ElseIf nodeId <> 0 Then
                    ' A non-zero node id means a further step remains, so the text is a prompt
                    ' with a localized suffix instead of a plain confirmation.
                    oRes.promptMsg = showingMsg & rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67952))
                End If
            End If


        Else
            ' A new case with PromptNext gets a prompt plus a silent flag, and the client decides
            ' how to show it.
            If bp.IsNew AndAlso bp.PromptNext Then
                oRes.promptMsg = showingMsg & rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67968))
                oRes.promptNextSilent = bp.PromptNextSilent
            Else


                '不询问是否转调度做下个环节
                If bp.NoPromptAfterSave Then showingMsg = ""
                oRes.okDesc = showingMsg
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Returns users of one task position together with the department or role entries used to
    ''' group them. type selects departments when it equals a fixed value, otherwise roles. With an
    ''' empty cls, every user and all their grouping entries are returned. With a cls, only the
    ''' users in that department or role are returned and sClassInfos is empty.
    ''' </summary>
    Public Function GetUserList(type As String, cls As String, position As Integer) As DataUsersInfoToMb
        Dim oRes As New DataUsersInfoToMb
        Dim bOrg As Boolean
        Dim thisUsers As ESUsers
        Dim oneUser As ESUser
        bOrg = True
        Dim sJStr As String
        Dim sUsers As String = ""

        If type <> UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67984) Then
            bOrg = False
        End If
        ' The user list comes from a session object through a late-bound property call with index
        ' position - 1, so position is 1-based: position 1 reads entry 0.
        thisUsers = CType(CallByName(session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(67996)), UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68018), CallType.Get, position - 1), ESUsers)
        Dim sClsInfs As String = ""
        Dim strT As String
        If cls = "" Then
            strT = ""
            If bOrg Then
                Dim esDept As ESDept
                Dim deptReop As ESDeptRepo = New ESDeptRepo
                deptReop.Connect(conn.m_stateForEsCore3, "", "")
                For counts As Integer = 0 To thisUsers.Count - 1
                    oneUser = thisUsers.Item(counts)

                    Dim tmpEsDept As ESDept = deptReop.GetOne(oneUser.DeptId)
                    ' The department path is split, and only the inner elements are looked up,
                    ' skipping the first and the last. For example, a path that splits into 5
                    ' elements gives ids at indexes 1 to 3. Fewer than 3 elements add no
                    ' departments.
                    Dim arrPath As String() = Split(tmpEsDept.Path, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68030))
                    For i As Integer = 1 To arrPath.Length - 2
                        esDept = deptReop.GetOne(CInt(arrPath(i)))
                        ' Department names that contain either of two fixed substrings have them
                        ' replaced before the name is used in an entry.
                        If esDept.Name.Contains(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68036)) OrElse esDept.Name.Contains(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68042)) Then
                            esDept.Name = esDept.Name.Replace(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68048), UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68054)).Replace(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68060), UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68066))
                        End If
                        ' Each department entry joins id, name and parent id with fixed
                        ' separators, so the client can rebuild the department tree.
                        strT = esDept.Id.ToString + UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68072) + esDept.Name + UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68078) + esDept.SuperId.ToString
                        pubfunc.f_appItemToList(strT, sClsInfs, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68084), True)

                    Next

                    sJStr = oneUser.Id.ToString & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68090) & oneUser.Name
                    pubfunc.f_appItemToList(sJStr, sUsers, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68096), True)
                Next

            Else
                Dim rolesR As ESUserRoles = New ESUserRoles
                Dim rolesRepo As ESUserRoleRepo = New ESUserRoleRepo
                rolesRepo.Connect(conn.m_stateForEsCore3, "", "")
                For counts As Integer = 0 To thisUsers.Count - 1
                    oneUser = thisUsers.Item(counts)

                    rolesR = rolesRepo.GetList(oneUser.Id, True, False)
                    For k As Integer = 0 To rolesR.Count - 1
                        Dim thisRole As ESUserRole = rolesR.Item(k)
                        ' Role id 1 and one role with a fixed name are never offered as grouping
                        ' entries.
                        If thisRole.RoleId = 1 OrElse thisRole.RoleName = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68102) Then
                            Continue For
                        End If
                        sJStr = thisRole.RoleId.ToString & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68120) & thisRole.RoleName
                        pubfunc.f_appItemToList(sJStr, sClsInfs, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68126), True)
                    Next

                    sJStr = oneUser.Id.ToString & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68132) & oneUser.Name
                    pubfunc.f_appItemToList(sJStr, sUsers, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68138), True)
                Next
            End If

            oRes.sClassInfos = sClsInfs
            oRes.sUserInfos = sUsers
        Else
            If bOrg Then
                For counts As Integer = 0 To thisUsers.Count - 1
                    oneUser = thisUsers.Item(counts)
                    ' A user matches when the department id, wrapped in fixed strings, occurs in
                    ' cls wrapped in fixed strings. InStr returns 0 when there is no match.
                    If InStr(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68144) & cls & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68150), UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68156) & oneUser.DeptId & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68162)) > 0 Then
                        sJStr = oneUser.Id.ToString() & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68168) & oneUser.Name
                        pubfunc.f_appItemToList(sJStr, sUsers, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68174), True)
                    End If
                Next
            Else
                Dim thisRoles As ESRoles
                Dim oneRole As ESRole
                thisRoles = New ESRoles
                ' Roles are resolved from cls, and each user whose RoleNames contains a role name,
                ' wrapped the same way, is added. The outer loop is over roles, so users are
                ' appended role by role.
                thisRoles = SimpleQry.GetRoles(conn.m_stateForEsCore3, cls)
                For k As Integer = 0 To thisRoles.Count - 1
                    oneRole = thisRoles.Item(k)
                    For counts As Integer = 0 To thisUsers.Count - 1
                        oneUser = thisUsers.Item(counts)
                        If InStr(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68180) & oneUser.RoleNames & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68186), UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68192) & oneRole.Name & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68198)) > 0 Then
                            sJStr = oneUser.Id.ToString() & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68204) & oneUser.Name
                            pubfunc.f_appItemToList(sJStr, sUsers, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68210), True)
                        End If
                    Next counts
                Next k

            End If
            oRes.sUserInfos = sUsers
            oRes.sClassInfos = ""
        End If
        Return oRes
    End Function
    ''' <summary>
    ''' Turns the required-field errors from ValidNotNull_ into one message, and removes from
    ''' errIxSpec any entry whose table or field is not in the template. Callers see that removal in
    ''' their own list. A table-level entry gives a localized text with the table title. An entry
    ''' with its own text adds that text once. Any other entry contributes its field title to one
    ''' combined message at the end.
    ''' </summary>
    Private Function getChkRuleDescErrMsg(errIxSpec As ArrayList) As String
        Dim strT As String = ""
        Dim strTbarr As String = ""

        If errIxSpec Is Nothing Then
            Return UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68216)
        End If

        Dim nErrFld As String = ""

        Dim i As Integer
        Dim thisTb As ESMbTable20
        Dim thisFld As ESMbField20
        Dim tables As Generic.List(Of ESMbTable20)
        tables = mo_tmpl.Tables

        ' The loop runs backwards, so RemoveAt(i) only shifts entries that were already visited.
        For i = errIxSpec.Count - 1 To 0 Step -1

            Dim errInfo As Hashtable = CType(errIxSpec.Item(i), Hashtable)
            ' The entry's table id is compared late-bound with each template table's RttId. No
            ' match means the entry is dropped.
            thisTb = tables.Find(Function(x) x.RttId = errInfo(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(71430)))
            If thisTb Is Nothing Then
                'There are no the tb any more
                errIxSpec.RemoveAt(i)
                Continue For
            End If


            If errInfo.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68230)) Then
                Dim strA As String = rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68252))
                strT = PubWeb.rmFunc(strA, thisTb.Title)
                strTbarr &= strT & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68268)
            Else

                thisFld = thisTb.Fields.Find(Function(x) x.RtfId = errInfo(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(71440)))
                If thisFld Is Nothing Then
                    'There are no the tb any more
                    errIxSpec.RemoveAt(i)
                    Continue For
                End If

                If errInfo.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68276)) Then
                    strT = CStr(errInfo.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68284)))
                    ' The same text is added once, even when several fields report it.
                    If strTbarr.IndexOf(strT) < 0 Then
                        strTbarr &= strT & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68292)
                    End If
                Else
                    pubfunc.f_appItemToList(thisFld.Title, nErrFld, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68300), True)
                End If

            End If

        Next i

        ' Field titles collected above become one message, formatted by PubWeb.rmFunc with a fixed
        ' template. Field entries are visited from last to first, so titles are collected in that
        ' order.
        If Not String.IsNullOrEmpty(nErrFld) Then
            strT = PubWeb.rmFunc(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68306), nErrFld)
            strTbarr &= strT & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68320)
        End If

        Return strTbarr
    End Function
    ''' <summary>
    ''' Applies the template's auto-id save rules to the book before saving. Rules are selected by
    ''' template, rule type 0, workflow step (only when wftId &gt; 0) and operation (new or modify).
    ''' With no matching rules it returns True and leaves the book alone. Otherwise it sets ops when
    ''' the rules performed operations, and then fills either full tables (when bCalOk) or only the
    ''' changed values.
    ''' </summary>
    Private Function applyRulesOnAutoIdsBeforeSave(ByRef ops As Hashtable, ByRef tables As ArrayList, ByRef resArrV As ArrayList) As Boolean
        Dim bCalOk As Boolean = False
        Dim bOp As Boolean = False

        Dim goUrule As Rules
        Dim ruleRepo As cRuleBaseRepo
        Dim filter As CESType_FilterRule
        Dim rules As cRules
        ruleRepo = New cRuleBaseRepo
        rules = New cRules
        Dim ruleIds As String = ""
        ruleRepo.Connect(conn.m_stateForEsCore3, "", "")
        filter = New CESType_FilterRule
        With filter
            .rtIds = esb.BookProp.RtId
            .RuleType = 0
            If esb.BookProp.wftId > 0 Then
                .wftId = esb.BookProp.wftId
            End If
            .Op = IIf(esb.BookProp.IsNew, Enum_esRuleOp.新建, Enum_esRuleOp.修改)
        End With

        rules = ruleRepo.GetAll(filter)
        ' A Nothing result means the repository failed, which is kept apart from an empty rule
        ' list.
        If rules Is Nothing Then
            m_err.SetError(ruleRepo.ErrNumber, ruleRepo.ErrDescription, "")
            Return False
        End If

        Dim thisRule As cRuleBase
        Dim i As Integer
        For i = 0 To rules.Count - 1
            thisRule = rules.Item(i)
            pubfunc.f_appItemToList(thisRule.RuleId, ruleIds, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68328), True)
        Next i
        ' An empty id list means nothing applies, so the book is neither changed nor saved to
        ' session.
        If String.IsNullOrEmpty(ruleIds) Then Return True

        ' The book prepares its auto ids before Rule_Apply runs all matching rule ids at once,
        ' with no cell position (-1).
        Me.esb.ApplyRulesOnAutoIdsBeforeSave()

        goUrule = New Rules
        If Not goUrule.Rule_Apply(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68334), ruleIds, Nothing, conn, rm, Me.esb, bOp, bCalOk, False, -1, -1, -1, -1, -1) Then
            m_err.SetError(goUrule.errNumber, goUrule.errDesc, "")
            Return False
        End If
        ' The book changed by the rules is stored in session before the results are read.
        EsWebCore.SaveBookToSession(session, Me.esb)
        If bOp Then
            ops = localDB.getOpsHash(conn.localDba, Me.esb.BookProp.kk)
        End If
        ' When the rules made calculations, full tables are rebuilt. Otherwise only the changed
        ' values are returned.
        If bCalOk Then
            fillDataTables(tables, mo_tmpl, esb.Tables, esb.ArrV, esb.moFormat, "", 0)
        Else
            resArrV = esb.ArrVResult
        End If

        Return True
    End Function

    ''' <summary>
    ''' Adds one row to the table tId and returns that table part from the new row on. The table
    ''' node is found in the book's sheet XML. A fixed form name is used, switched to another one
    ''' when the node's attribute equals 3. The current row count cRn comes from the first child's
    ''' attribute named formName plus a fixed suffix (0 if absent). Nothing is returned with error
    ''' -1 when the table node is missing.
    ''' </summary>
    Public Function AddRow(baseBook As BaseBook, tId As Integer) As DataAddRowToMb
        Me.esb = baseBook
        Dim tdNode As Xml.XmlElement
        tdNode = CType(Me.esb.moTsNode.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68360) & CStr(tId) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68374)), Xml.XmlElement)
        If tdNode Is Nothing Then
            m_err.SetError(-1, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68380), "")
            Return Nothing
        End If
        Dim formName As String = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68408)
        If PubWeb.GetXmlAttrInt(tdNode, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68414), 0) = 3 Then
            formName = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68420)
        End If
        Dim rowsToAdd As Integer
        Dim cRn As Integer
        rowsToAdd = 1
        cRn = PubWeb.GetXmlAttrInt(CType(tdNode.FirstChild, Xml.XmlElement), formName & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68426), 0)
        ' Adds exactly one row after row cRn, then stores the book in session before conversion.
        Me.esb.expandForm(formName, rowsToAdd, cRn, tdNode, True, False)
        EsWebCore.SaveBookToSession(session, Me.esb)

        ' cRn + 1 is passed as the current row, so fillDataTable starts output at the new row.
        ' Tables whose range does not contain that row produce no rows.
        Return toDataAddRowToMb(Me.esb, formName, cRn + 1)

    End Function
    ''' <summary>
    ''' Loads the template c into mo_tmpl. The scenario follows from the flags: read-only d gives
    ''' 预览, otherwise e = 0 gives 单表单新建 and any other e gives 独立表查询. On failure the template's error
    ''' goes into m_err and False is returned.
    ''' </summary>
    Private Function Open(ByVal c As String, ByVal d As Boolean, Optional ByVal e As Integer = 0) As Boolean
        Me.mo_tmpl = New ESMbTmp20(conn.m_stateForEsCore3)
        Dim scenario As Enum_ScenarioType
        If d Then
            scenario = Enum_ScenarioType.预览
        ElseIf e = 0 Then
            scenario = Enum_ScenarioType.单表单新建
        Else
            scenario = Enum_ScenarioType.独立表查询
        End If
        If Not mo_tmpl.GetOne(c, scenario, e) Then
            m_err.CheckExecIsOk(mo_tmpl.ErrInfo, "")
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Removes row rnBaseZero (0-based) of table tId, stores the book, and returns only the changed
    ''' values, not full tables.
    ''' </summary>
    Public Function DeleteRow(baseBook As BaseBook, paraIEsWebPushResult As IEsWebPushResult, tId As Integer, rnBaseZero As Integer) As DataDelRowToMb
        Me.esb = baseBook
        pushFirstValueSetChangedLog(paraIEsWebPushResult)
        Me.esb.RemoveData(tId, rnBaseZero)
        EsWebCore.SaveBookToSession(session, Me.esb)
        Dim oRes As New DataDelRowToMb
        oRes.resArrV = esb.ArrVResult
        Return oRes
    End Function

    ''' <summary>
    ''' Barcode variant of SplitIce (type 0). The photo field id it returns is discarded.
    ''' </summary>
    Public Function SplitBarcodeText(baseBook As BaseBook, paraIEsWebPushResult As IEsWebPushResult, extraParas As String, barcodeText As String) As DataRequestCalToMb
        Dim photoRtfId As Integer = 0
        Return SplitIce(baseBook, paraIEsWebPushResult, extraParas, barcodeText, 0, photoRtfId)
    End Function
    ''' <summary>
    ''' ID-card variant of SplitIce (type 1). photoRtfId receives the photo field id that
    ''' SetIdCardInfo reports.
    ''' </summary>
    Public Function SetIdCardInfo(baseBook As BaseBook, paraIEsWebPushResult As IEsWebPushResult, extraParas As String, idCardText As String, ByRef photoRtfId As Integer) As DataRequestCalToMb

        Return SplitIce(baseBook, paraIEsWebPushResult, extraParas, idCardText, 1, photoRtfId)
    End Function
    ''' <summary>
    ''' Writes scanned text into the book at the position encoded in extraParas. The part after the
    ''' first '|' must be col-sheet-field separated by '-' with a leading row part: for example
    ''' "x|4-2-1-88" gives cn 2, sh 1 and rtfId 88. It returns either full tables or changed values,
    ''' plus ops when operations ran, or Nothing with m_err set on failure.
    ''' </summary>
    Private Function SplitIce(baseBook As BaseBook, paraIEsWebPushResult As IEsWebPushResult, extraParas As String, idCardText As String, type As Integer, ByRef photoRtfId As Integer) As DataRequestCalToMb
        Dim allPara As String = extraParas.Split("|"c)(1)
        Dim arr() As String = allPara.Split("-"c)
        Dim rn As Integer = CInt(arr(0) + 1)
        Dim cn As Integer = CInt(arr(1))
        Dim sh As Integer = CInt(arr(2))
        Dim rtfId As Integer = CInt(arr(3))

        Me.esb = baseBook
        pushFirstValueSetChangedLog(paraIEsWebPushResult)
        Dim bFormulaRes As Boolean = False
        Dim bOpRes As Boolean = False
        Dim ops As Hashtable = Nothing
        Select Case type
            Case 0
                ' Type 0 parses barcode text and type 1 sets ID-card data. Any other type calls
                ' neither, and both flags stay False.
                If Not Me.esb.SplitBarcodeText(rtfId, cn, sh, idCardText, bOpRes, bFormulaRes) Then
                    m_err.CheckExecIsOk(Me.esb, "")
                    Return Nothing
                End If
            Case 1

                If Not Me.esb.SetIdCardInfo(rtfId, cn, sh, idCardText, bOpRes, bFormulaRes, photoRtfId) Then
                    m_err.CheckExecIsOk(Me.esb, "")
                    Return Nothing
                End If

        End Select

        ' Operations are read from the local database only when the book reports that some ran.
        If bOpRes Then
            ops = localDB.getOpsHash(conn.localDba, Me.esb.BookProp.kk)
        End If

        EsWebCore.SaveBookToSession(session, Me.esb)

        Dim oRes As New DataRequestCalToMb
        ' A formula result needs full tables. Otherwise only the changed values are sent.
        If bFormulaRes Then
            fillDataTables(oRes.tables, mo_tmpl, Me.esb.Tables, Me.esb.ArrV, Me.esb.moFormat, "", 0)
        Else
            oRes.resArrV = Me.esb.ArrVResult
        End If
        If bOpRes AndAlso ops IsNot Nothing Then
            oRes.ops = ops
        End If
        Return oRes
    End Function
    ''' <summary>
    ''' Recalculates after an edit at activeId (row_col_sheet, row made 1-based). requestType is a
    ''' bit mask: 1 formulas, 2 the cell's rules, 16 data validation, 32 row auto ids, 64 column
    ''' encoding. For example, 19 = 16 + 2 + 1 runs formulas, rules and validation. manualApplyRules
    ''' adds rules the user picked. The result carries full tables or changed values, plus ops.
    ''' </summary>
    Public Function RequestCal(baseBook As BaseBook, paraIEsWebPushResult As IEsWebPushResult, requestType As Integer, activeId As String, manualApplyRules As String) As DataRequestCalToMb
        Me.esb = baseBook
        pushFirstValueSetChangedLog(paraIEsWebPushResult)
        Dim bFormula As Boolean = False
        Dim bApplyRules As Boolean = False
        Dim bRowLayoutRules As Boolean = False
        Dim bColLayoutRules As Boolean = False
        Dim bDataValidation As Boolean = False

        bFormula = (requestType And 1) = 1
        bApplyRules = (requestType And 2) = 2
        bRowLayoutRules = (requestType And 32) = 32
        bColLayoutRules = (requestType And 64) = 64
        bDataValidation = (requestType And 16) = 16

        Dim parentKeys() As String = activeId.Split("_"c)
        ' The client row is 0-based and the book's is 1-based. For example, "3_4_0" gives row 4,
        ' column 4, sheet 0.
        Dim thisRn As Integer = Integer.Parse(parentKeys(0)) + 1
        Dim thisCn As Integer = Integer.Parse(parentKeys(1))
        Dim thisSh As Integer = Integer.Parse(parentKeys(2))

        '有两种类型需要处理：自动计算，模型规则

        Dim bOp As Boolean = False
        Dim bCalOk As Boolean = False
        Dim ops As Hashtable = Nothing
        If bFormula Then
            ' The cells that depend on the edited cell are collected into mhFormulaCells first.
            ' CalFormulas runs only when that collection asks for a calculation.
            Me.esb.moCalculator.getNeedCalCellsByParam(thisRn, thisCn, thisSh, Me.esb.mhFormulaCells)
            If Me.esb.NeedCalFormulas Then
                Me.esb.CalFormulas()
            End If
        End If
        Dim oStr As String
        oStr = ""
        If bApplyRules Then
            Dim stdPtr As System.Xml.XmlElement
            ' The node that defines rules for the edited cell is found by an XPath built from the
            ' row, the column twice and the sheet twice. Its rule list is read from a fixed
            ' attribute when present.
            stdPtr = CType(Me.esb.moTsNode.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68432) & CStr(thisRn) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68454) & CStr(thisCn) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68480) & CStr(thisCn) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68504) & CStr(thisSh) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68528) & CStr(thisSh) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68552)), Xml.XmlElement)
            If stdPtr.Attributes.GetNamedItem(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68558)) IsNot Nothing Then
                oStr = stdPtr.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68572))
            End If
            ' An empty rule list skips Rule_Apply. Otherwise the rules run at the edited cell's
            ' position.
            If Not String.IsNullOrEmpty(oStr) Then

                Dim goUrule As New Rules
                If Not goUrule.Rule_Apply(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68586), oStr, Nothing, conn, rm, Me.esb, bOp, bCalOk, False, thisRn, thisCn, thisSh, -1, -1) Then
                    m_err.CheckExecIsOk(goUrule, "")
                    Return Nothing
                End If

            End If


        End If

        ' Bits 32 and 64 run independently of each other and after the rules, so they see values
        ' the rules changed.
        If bRowLayoutRules Then
            Me.esb.MakeAutoIdByPosition(thisSh, thisRn, thisCn)
        End If

        If bColLayoutRules Then

            Me.esb.EncodeByPosition(thisSh, thisRn, thisCn)

        End If

        If Not String.IsNullOrEmpty(manualApplyRules) Then

            Dim strRuleDesc As String = ""
            Dim strFmlRuleDesc As String = ""
            Dim strRuleType As String = ""
            Dim sArr() As String
            Dim sP() As String
            Dim ix As Integer
            sArr = manualApplyRules.Split(","c)
            ' Each comma-separated entry is either a plain rule id or id#type#kind. Kinds 0 and 9
            ' go to the plain list. Kinds 1 to 7 and 11 go to the formula list, with their type in
            ' a parallel list. Other kinds are ignored. For example, "5,7#2#1,8#0#9" gives plain 5
            ' and 8, and formula 7 with type 2.
            For ix = 0 To sArr.Length - 1
                sP = sArr(ix).Split("#"c)
                ' An entry without '#' is added to the plain rule list.
                ' Entries with '#' need at least three parts because sP(2) is read.
                If sP.Length = 1 Then
                    strRuleDesc = strRuleDesc & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68600) & sP(0)
                    Continue For
                End If
                Select Case sP(2)
                    Case 0, 9
                        strRuleDesc = strRuleDesc & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68600) & sP(0)
                    Case 1, 2, 3, 4, 5, 6, 7, 11
                        strFmlRuleDesc = strFmlRuleDesc & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68606) & sP(0)
                        strRuleType = strRuleType & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68612) & sP(1)
                End Select
            Next ix
            ' Each list is built with a fixed prefix before every entry. Substring(1) drops the
            ' first character when the list starts with the checked prefix.
            If strRuleDesc.StartsWith(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68618)) Then
                strRuleDesc = strRuleDesc.Substring(1)
            End If
            If strFmlRuleDesc.StartsWith(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68624)) Then
                strFmlRuleDesc = strFmlRuleDesc.Substring(1)
            End If
            If strRuleType.StartsWith(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68630)) Then
                strRuleType = strRuleType.Substring(1)
            End If
            If strRuleDesc <> "" Then
                Dim thisRules As New Rules
                ' Plain rules run with no cell position (-1).
                If Not thisRules.Rule_Apply(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68636), strRuleDesc, Nothing, conn, rm, Me.esb, bOp, bCalOk, False, -1, -1, -1, -1, -1) Then
                    m_err.CheckExecIsOk(thisRules, "")
                    Return Nothing
                End If

            End If

            If strFmlRuleDesc <> "" Then
                Dim strTmp As String
                Dim nRuleId As String
                Dim sheetId As String
                Dim thisWbBook As WebBook
                Dim tpRootNode As Xml.XmlElement
                Dim tHis1Rule As Rules
                ' The temporary file path is the application base directory plus a fixed part plus
                ' the session id, so concurrent sessions use different files.
                strTmp = System.AppDomain.CurrentDomain.BaseDirectory + UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68662) + conn.m_stateForEsCore3.loginInfo.sesId
                nRuleId = ""
                tpRootNode = Nothing
                thisWbBook = New WebBook(conn, conn.localDba)
                ' A fresh template root is built and stored as moTpRootOld before CreateRcFile,
                ' which writes the book to the temporary file.
                thisWbBook.MakeTpRoot(tpRootNode, Me.esb.BookProp)
                Me.esb.moTpRootOld = tpRootNode
                ' CreateRcFile returns the sheet id and reports any error text through nRuleId. A
                ' non-empty value means failure, and the file is deleted first.
                sheetId = Me.esb.CreateRcFile(strTmp, False, nRuleId, strFmlRuleDesc)
                If Not String.IsNullOrEmpty(nRuleId) Then
                    Me.esb.DeleteRcFile(strTmp)
                    m_err.SetError(-1, nRuleId, "")
                    Return Nothing
                End If

                tHis1Rule = New Rules
                ' Formula rules run against the sheet written to the temporary file. The file is
                ' deleted on success and on failure alike.
                If Not tHis1Rule.ExecURule(strFmlRuleDesc, strRuleType, conn, rm, Me.esb, "", sheetId) Then
                    Me.esb.DeleteRcFile(strTmp)
                    m_err.CheckExecIsOk(tHis1Rule, "")
                    Return Nothing
                End If
                Me.esb.DeleteRcFile(strTmp)
            End If
        End If

        If bOp Then
            ops = localDB.getOpsHash(conn.localDba, Me.esb.BookProp.kk)
        End If

        '得到数据验证项，应用数据验证
        Dim dvArr As Hashtable
        Dim thisSheetRoot As Xml.XmlElement

        thisSheetRoot = Me.esb.moDvsAllRoot
        dvArr = New Hashtable
        ' Validation runs only when the book has validation definitions, bit 16 is set, and at
        ' least one definition applies to the edited cell.
        If Not thisSheetRoot Is Nothing Then
            If thisSheetRoot.ChildNodes.Count > 0 Then
                If bDataValidation Then
                    Me.esb.moCalculator.getDataValidationByParam(thisSheetRoot, thisRn, thisCn, thisSh, dvArr)
                    If dvArr.Count > 0 Then
                        Me.esb.moCalculator.calDataValidation(thisSheetRoot, Me.esb.mhResult, thisRn, thisCn, thisSh)
                    End If
                End If
            End If
        End If

        ' The book is stored in session before the result is built, so the next request sees these
        ' changes.
        EsWebCore.SaveBookToSession(session, Me.esb)

        Dim oRes As New DataRequestCalToMb
        Dim ifBlock As Boolean = False
        Dim es_tmpl_tbArray As List(Of ESMbTable20) = mo_tmpl.Tables
        Dim es_tmpl_table As ESMbTable20
        Dim tbIx As Integer
        For tbIx = 0 To es_tmpl_tbArray.Count - 1
            es_tmpl_table = es_tmpl_tbArray.Item(tbIx)
            ' Manual rules together with a template table of style 4 force full tables in the
            ' result, just like a calculation result.
            If Not String.IsNullOrEmpty(manualApplyRules) Then
                If es_tmpl_table.Style = 4 Then
                    ifBlock = True
                    Exit For
                End If
            End If
        Next

        If bCalOk OrElse ifBlock Then
            fillDataTables(oRes.tables, mo_tmpl, Me.esb.Tables, Me.esb.ArrV, Me.esb.moFormat, "", 0)
        Else
            oRes.resArrV = esb.ArrVResult
        End If
        If bOp AndAlso ops IsNot Nothing Then
            oRes.ops = ops
        End If
        Return oRes

    End Function

    ''' <summary>
    ''' Converts the book for AddRow, passing formName and the first new row so fillDataTable limits
    ''' output to the rows from there on.
    ''' </summary>
    Private Function toDataAddRowToMb(ByVal esb As BaseBook, formName As String, curRn As Integer) As DataAddRowToMb
        m_err.Reset()
        Dim oRes As New DataAddRowToMb
        fillDataTables(oRes.tables, mo_tmpl, esb.Tables, esb.ArrV, esb.moFormat, formName, curRn)


        Return oRes
    End Function
    ''' <summary>
    ''' Connects a push-result sink to the book, so changes the following steps make are reported
    ''' through it. It does nothing when the sink is Nothing. It needs mo_tmpl and esb set, and each
    ''' caller assigns esb just before calling it.
    ''' </summary>
    Private Sub pushFirstValueSetChangedLog(paraIEsWebPushResult As IEsWebPushResult)
        If paraIEsWebPushResult Is Nothing Then
            Exit Sub
        End If
        paraIEsWebPushResult.Init(mo_tmpl.MbTablesObj, Me.esb.Tables)
        Me.esb.CacheCellsChanged = True
        Me.esb.SetPushResult(True, paraIEsWebPushResult)
    End Sub
    ''' <summary>
    ''' Builds the response for an opened case: book properties, the template title, the tree spec
    ''' (only when present), the manual rules (only when non-empty), every template table, and the
    ''' local operations for the book key kk.
    ''' </summary>
    Private Function toDataRepCaseToMb(ByVal toBeConvert As BaseBook, ByVal mb As ESMbTmp20, colSpecNodes As Hashtable) As DataRepCaseToMb
        Dim oRes As New DataRepCaseToMb
        Dim ops As Hashtable
        Dim kk As String
        With toBeConvert.BookProp
            '赋值属性
            kk = .kk
            oRes.canDeleteDetails = .CanDeleteDetails
            oRes.kk = kk
            oRes.title = mb.Title
            oRes.qryOnly = .QryOnly
            If colSpecNodes IsNot Nothing Then
                oRes.treeSpec = colSpecNodes
            End If
            If Not String.IsNullOrEmpty(.RulesManul) Then
                oRes.rulesManual = .RulesManul
            End If
        End With
        fillDataTables(oRes.tables, mb, toBeConvert.Tables, toBeConvert.ArrV, toBeConvert.moFormat, "", 0)
        ops = localDB.getOpsHash(conn.localDba, kk)
        oRes.ops = ops
        Return oRes
    End Function
    ''' <summary>
    ''' Converts every template table, in template order. Tables of style 4 use the block variant,
    ''' the rest use fillDataTable. The data always comes from the current esb through BaseBook(),
    ''' not from the xlTables, arrv and h arguments. formName and curRn are passed only to
    ''' fillDataTable.
    ''' </summary>
    Private Sub fillDataTables(ByVal tables As ArrayList, ByVal mb As ESMbTmp20, ByVal xlTables As xlTables, ByVal arrv As ArrayList, ByVal h As ESFormat, Optional ByVal formName As String = "", Optional ByVal curRn As Integer = 0)
        Dim mbTable As ESMbTable20
        Dim cnt As Integer
        Dim tmplTables As Generic.List(Of ESMbTable20)
        tmplTables = mb.Tables
        For cnt = 0 To tmplTables.Count - 1
            mbTable = tmplTables.Item(cnt)
            If mbTable.Style <> 4 Then
                fillDataTable(tables, mbTable, Me.BaseBook.Tables, Me.BaseBook.ArrV, Me.BaseBook.moFormat, formName, curRn)

            Else

                fillDataTable_forBlock(tables, mbTable, Me.BaseBook.Tables, Me.BaseBook.ArrV, Me.BaseBook.moFormat)
            End If

        Next

    End Sub
    ''' <summary>
    ''' Builds one DataTable with header data, one DataField per template field and one row of cells
    ''' per record. Direct tables have one record, other tables have RecNum records. Tc tables
    ''' advance records down rows and Br tables advance them across columns, and any other style
    ''' throws. formName limits output to records from curRn on. For example, a Tc table starting at
    ''' row 10 with 5 records and curRn 12 gives records 3 to 5.
    ''' </summary>
    Private Sub fillDataTable(ByVal tables As ArrayList, ByVal mb_table As ESMbTable20, ByVal xlTables As xlTables, ByVal arrv As ArrayList, ByVal h As ESFormat, Optional ByVal formName As String = "", Optional ByVal curRn As Integer = 0)
        Dim r1 As Integer
        Dim c1 As Integer
        Dim beginRow As Integer = 1
        Dim endRow As Integer
        Dim maxRow As Integer
        Dim jx As Integer
        Dim fx As Integer
        Dim iix As Integer
        Dim fldRtfId As Integer
        Dim cellHash As Hashtable
        Dim thisCell As DataTable.DataRow.DataCell
        Dim thisField As DataTable.DataField
        Dim thisRow As DataTable.DataRow
        Dim dt As DataTable
        Dim es_mbtable As ESMbTable20
        es_mbtable = mb_table
        Dim mbField As ESMbField20
        Dim xl_field As xlField
        Dim xl_table As xlTable
        ' The sheet table is found by the local name built from the template table's RttId. Every
        ' field below is looked up inside it.
        xl_table = xlTables.item(xlTable.MakeLocalName(es_mbtable.RttId))

        dt = New DataTable
        Dim strRowIndexSpec As String
        Dim indexTextSpec As String
        Dim thisStrToBeReplace As String
        Dim thisIndexText As String

        With es_mbtable
            dt.id = .RttId
            dt.title = .Title
            dt.style = CInt(xl_table.Style)
            ' The sheet id is 1-based in the book, so the client gets a 0-based sheet index.
            dt.sh = xl_table.SheetId - 1
            dt.maxRn = xl_table.MaxRn
            dt.extDownward = xl_table.ExtDownward
            dt.extRightward = xl_table.ExtRightward
            maxRow = dt.maxRn
        End With

        If xl_table.Style = CESEnum_TabStyle.Direct Then
            endRow = 1
        Else
            endRow = xl_table.RecNum
        End If

        beginRow = 1
        ' When curRn lies outside the table, or formName and style do not match, beginRow becomes
        ' endRow + 1. The row loops then add nothing, while the fields are still listed.
        If Not String.IsNullOrEmpty(formName) AndAlso xl_table.Style <> CESEnum_TabStyle.Direct Then
            If formName = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68678) AndAlso xl_table.Style = CESEnum_TabStyle.Tc AndAlso curRn >= xl_table.rng.r1 AndAlso curRn <= xl_table.rng.r2 Then
                beginRow = curRn - xl_table.rng.r1 + 1
            ElseIf formName = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68684) AndAlso xl_table.Style = CESEnum_TabStyle.Br AndAlso curRn >= xl_table.rng.c1 AndAlso curRn <= xl_table.rng.c2 Then
                beginRow = curRn - xl_table.rng.c1 + 1
            Else
                beginRow = endRow + 1
            End If
        End If

        strRowIndexSpec = dt.rowIndexSpec
        Dim arr() As String
        arr = Nothing
        If Not String.IsNullOrEmpty(strRowIndexSpec) AndAlso xl_table.Style <> CESEnum_TabStyle.Direct Then
            arr = strRowIndexSpec.Split(","c)
        End If

        For jx = beginRow To endRow
            thisRow = New DataTable.DataRow()
            dt.rows.Add(thisRow)
            thisRow.indexText = ""
            If Not String.IsNullOrEmpty(strRowIndexSpec) AndAlso xl_table.Style <> CESEnum_TabStyle.Direct Then
                indexTextSpec = strRowIndexSpec
                ' Each token of the spec is an id with one character on each side, which
                ' Substring(1, Length - 2) strips. For example, "x123y" gives field 123. The token
                ' is then replaced by the index text of that field's cell in this record.
                For iix = 0 To arr.Length - 1
                    thisStrToBeReplace = arr(iix)
                    fldRtfId = CInt(thisStrToBeReplace.Substring(1, thisStrToBeReplace.Length - 2))
                    xl_field = xl_table(xlField.MakeLocalName(fldRtfId))
                    r1 = xl_field.rng.r1
                    c1 = xl_field.rng.c1
                    ' Records are offset from the field's first cell: for example, a Tc field at
                    ' row 10 in record 3 reads row 12. A Br field in the same record reads column
                    ' c1 + 2.
                    If xl_table.Style = CESEnum_TabStyle.Tc Then
                        r1 = r1 + (jx - 1)
                    ElseIf xl_table.Style = CESEnum_TabStyle.Br Then
                        c1 = c1 + (jx - 1)
                    Else
                        Throw New Exception(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68690))
                    End If

                    ' Values are indexed sheet (0-based), then row, then column. Each cell is a
                    ' Hashtable of attributes, and missing keys simply give defaults.
                    cellHash = CType(CType(CType(arrv.Item(xl_table.SheetId - 1), ArrayList).Item(r1), ArrayList).Item(c1), Hashtable)
                    If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68710)) Then
                        thisIndexText = cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68716)).ToString
                    Else
                        thisIndexText = ""
                    End If
                    indexTextSpec = indexTextSpec.Replace(thisStrToBeReplace, thisIndexText)
                Next
                thisRow.indexText = indexTextSpec
            End If
        Next

        For fx = 0 To es_mbtable.Fields.Count - 1
            mbField = es_mbtable.Fields.Item(fx)
            xl_field = xl_table(xlField.MakeLocalName(mbField.RtfId))
            thisField = New DataTable.DataField()
            thisField.id = mbField.RtfId
            thisField.name = mbField.Name
            thisField.title = mbField.Title
            thisField.baseType = CInt(xl_field.BaseType)
            thisField.timeFmt = CInt(xl_field.TimeFmt)
            thisField.locType = CInt(xl_field.LocType)
            thisField.r = xl_field.rng.r1
            thisField.c = xl_field.rng.c1
            thisField.l = xl_field.l
            thisField.notNull = xl_field.notNull
            thisField.notNullPrompt = xl_field.notNullPrompt
            thisField.mia = xl_field.StdMia
            thisField.specialBaseType = xl_field.SpecialBaseType
            thisField.hidden = mbField.Hidden
            ' The field-level data-validation type is read from the field's first cell only, not
            ' from each record.
            cellHash = CType(CType(CType(arrv.Item(xl_table.SheetId - 1), ArrayList).Item(thisField.r), ArrayList).Item(thisField.c), Hashtable)
            thisField.multiSelList = xl_field.multiSelList
            If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68722)) Then
                thisField.dvt = CInt(cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68732)))
            End If


            dt.flds.Add(thisField)
            For jx = beginRow To endRow
                ' rows starts at beginRow, so record jx is stored at index jx - beginRow.
                thisRow = CType(dt.rows.Item(jx - beginRow), DataTable.DataRow)
                r1 = xl_field.rng.r1
                c1 = xl_field.rng.c1

                If xl_table.Style <> CESEnum_TabStyle.Direct Then
                    If xl_table.Style = CESEnum_TabStyle.Tc Then
                        r1 = r1 + (jx - 1)
                    ElseIf xl_table.Style = CESEnum_TabStyle.Br Then
                        c1 = c1 + (jx - 1)
                    Else
                        Throw New Exception(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68742))
                    End If
                End If
                thisCell = New DataTable.DataRow.DataCell()
                cellHash = CType(CType(CType(arrv.Item(xl_table.SheetId - 1), ArrayList).Item(r1), ArrayList).Item(c1), Hashtable)

                ' Hidden fields always get state -3. Otherwise the cell's own state is used when
                ' present.
                If mbField.Hidden Then
                    thisCell.s = -3
                ElseIf cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68762)) Then
                    thisCell.s = CInt(cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68768)))
                End If

                If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68774)) Then
                    thisCell.v = cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68780)).ToString
                Else
                    thisCell.v = ""
                End If
                thisCell.format = h.getValFormat(CStr(mbField.RtfId))
                If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68786)) Then
                    ' The link parameter joins the table style, a cell attribute and the cell's
                    ' row and column with fixed separators, so the client can pass it back to
                    ' locate the cell.
                    thisCell.lnk = CInt(xl_table.Style) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68798) & cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68804)) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68816) & r1 & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68822) & c1
                End If
                ' The standard name and mia are sent only for states 1 to 4. State 6 sends only
                ' mia and state 7 only the name.
                If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68828)) AndAlso (thisCell.s = 1 OrElse thisCell.s = 2 OrElse thisCell.s = 3 OrElse thisCell.s = 4) Then
                    thisCell.sn = cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68836)).ToString
                    thisCell.mia = CInt(cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68844)))
                ElseIf cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68854)) AndAlso thisCell.s = 6 Then
                    thisCell.mia = CInt(cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68862)))
                ElseIf cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68886)) AndAlso thisCell.s = 7 Then
                    thisCell.sn = CStr(cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68894)))
                End If
                If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68902)) Then
                    thisCell.src = cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68912)).ToString
                End If
                If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68922)) Then
                    thisCell.auto = CInt(cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68934)))
                End If

                thisRow.cells.Add(thisCell)

            Next jx

        Next fx

        tables.Add(dt)
    End Sub

    ''' <summary>
    ''' Converts a style-4 block table into a flat grid. The block is made of three sheet tables,
    ''' found by the table's local name plus three fixed suffixes. The first part gives the record
    ''' count (MaxRn, or RecNum when that is 0) and the second gives the column count. Each field is
    ''' looked up in the three parts in order. For example, 3 records and 4 columns give 12 rows,
    ''' and record 2, column 3 sits at index (2-1)*4+3-1 = 6.
    ''' </summary>
    Private Sub fillDataTable_forBlock(ByVal tables As ArrayList, ByVal mb_table As ESMbTable20, ByVal xlTables As xlTables, ByVal arrv As ArrayList, ByVal h As ESFormat)
        Dim r1 As Integer
        Dim c1 As Integer
        Dim jx As Integer
        Dim cx As Integer
        Dim fx As Integer
        Dim iix As Integer
        Dim fldRtfId As Integer
        Dim cellHash As Hashtable
        Dim thisCell As DataTable.DataRow.DataCell
        Dim thisField As DataTable.DataField
        Dim thisRow As DataTable.DataRow
        Dim xl_table As xlTable
        Dim xl_table_f As xlTable
        Dim xl_table_d As xlTable
        Dim dt As DataTable
        Dim es_mbtable As ESMbTable20
        es_mbtable = mb_table
        Dim mbField As ESMbField20
        Dim xl_field As xlField
        xl_table = xlTables.item(xlTable.MakeLocalName(es_mbtable.RttId) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68946))
        xl_table_f = xlTables.item(xlTable.MakeLocalName(es_mbtable.RttId) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68954))
        xl_table_d = xlTables.item(xlTable.MakeLocalName(es_mbtable.RttId) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68962))
        dt = New DataTable
        Dim strRowIndexSpec As String
        Dim indexTextSpec As String
        Dim thisStrToBeReplace As String
        Dim thisIndexText As String

        With es_mbtable
            dt.id = .RttId
            dt.title = .Title
            dt.style = 4
            dt.sh = xl_table.SheetId - 1
            ' The product uses the raw MaxRn values, before the RecNum fallback below is applied
            ' to the loop bounds.
            dt.maxRn = xl_table.MaxRn * xl_table_f.MaxRn
            dt.extDownward = xl_table.ExtDownward
            dt.extRightward = xl_table.ExtRightward
        End With
        Dim maxRow As Integer
        Dim maxCol As Integer

        maxRow = xl_table.MaxRn
        maxCol = xl_table_f.MaxRn
        If maxRow = 0 Then maxRow = xl_table.RecNum
        If maxCol = 0 Then maxCol = xl_table_f.RecNum

        Dim beginRow As Integer
        Dim endRow As Integer
        beginRow = 1
        endRow = maxRow
        Dim beginCol As Integer
        Dim endCol As Integer
        beginCol = 1
        endCol = maxCol

        strRowIndexSpec = dt.rowIndexSpec
        Dim arr() As String
        arr = Nothing
        If Not String.IsNullOrEmpty(strRowIndexSpec) Then
            arr = strRowIndexSpec.Split(","c)
        End If
        For jx = beginRow To endRow
            For cx = beginCol To endCol
                thisRow = New DataTable.DataRow()
                dt.rows.Add(thisRow)
                thisRow.indexText = ""
                If Not String.IsNullOrEmpty(strRowIndexSpec) Then
                    indexTextSpec = strRowIndexSpec
                    For iix = 0 To arr.Length - 1
                        thisStrToBeReplace = arr(iix)
                        fldRtfId = CInt(thisStrToBeReplace.Substring(1, thisStrToBeReplace.Length - 2))
                        xl_field = xl_table(xlField.MakeLocalName(fldRtfId))
                        If xl_field Is Nothing Then
                            xl_field = xl_table_f(xlField.MakeLocalName(fldRtfId))
                            If xl_field Is Nothing Then
                                xl_field = xl_table_d(xlField.MakeLocalName(fldRtfId))
                            End If
                        End If
                        r1 = xl_field.rng.r1
                        c1 = xl_field.rng.c1

                        ' The offset depends on the style of the part that owns the field, read
                        ' late-bound: Tc moves by record, Br moves by column, and any other style
                        ' moves by both.
                        If CallByName(xl_field.Parent, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68970), CallType.Get) = CESEnum_TabStyle.Tc Then
                            r1 = r1 + (jx - 1)
                        ElseIf CallByName(xl_field.Parent, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68984), CallType.Get) = CESEnum_TabStyle.Br Then
                            c1 = c1 + (cx - 1)
                        Else
                            r1 = r1 + (jx - 1)
                            c1 = c1 + (cx - 1)
                        End If


                        ' Cells of all three parts are read from the sheet of the first part.
                        cellHash = CType(CType(CType(arrv.Item(xl_table.SheetId - 1), ArrayList).Item(r1), ArrayList).Item(c1), Hashtable)
                        If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(68998)) Then
                            thisIndexText = cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69004)).ToString
                        Else
                            thisIndexText = ""
                        End If
                        indexTextSpec = indexTextSpec.Replace(thisStrToBeReplace, thisIndexText)
                    Next
                    thisRow.indexText = indexTextSpec
                End If

            Next cx
        Next
        For fx = 0 To es_mbtable.Fields.Count - 1
            mbField = es_mbtable.Fields.Item(fx)
            xl_field = xl_table(xlField.MakeLocalName(mbField.RtfId))
            If xl_field Is Nothing Then
                xl_field = xl_table_f(xlField.MakeLocalName(mbField.RtfId))
                If xl_field Is Nothing Then
                    xl_field = xl_table_d(xlField.MakeLocalName(mbField.RtfId))
                End If
            End If
            thisField = New DataTable.DataField()
            thisField.id = mbField.RtfId
            thisField.name = mbField.Name
            thisField.title = mbField.Title
            thisField.baseType = CInt(xl_field.BaseType)
            thisField.timeFmt = CInt(xl_field.TimeFmt)
            thisField.locType = CInt(xl_field.LocType)
            thisField.r = xl_field.rng.r1
            thisField.c = xl_field.rng.c1
            thisField.l = xl_field.l
            thisField.notNull = xl_field.notNull
            thisField.notNullPrompt = xl_field.notNullPrompt
            thisField.mia = xl_field.StdMia
            thisField.specialBaseType = xl_field.SpecialBaseType
            thisField.hidden = mbField.Hidden
            thisField.headMark = xl_field.headMark
            cellHash = CType(CType(CType(arrv.Item(xl_table.SheetId - 1), ArrayList).Item(thisField.r), ArrayList).Item(thisField.c), Hashtable)

            If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69010)) Then
                ' In block tables the link parameter is set once per field, from the field's first
                ' cell, rather than once per cell.
                thisField.openLinkParam = CInt(xl_table.Style) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69022) & cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69028)) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69040) & thisField.r & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69046) & thisField.c
            End If
            If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69052)) Then
                thisField.dvt = CInt(cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69062)))
            End If

            dt.flds.Add(thisField)
            For jx = beginRow To endRow
                For cx = beginCol To endCol
                    thisRow = CType(dt.rows.Item((jx - 1) * maxCol + cx - 1), DataTable.DataRow)
                    r1 = xl_field.rng.r1
                    c1 = xl_field.rng.c1

                    If CallByName(xl_field.Parent, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69072), CallType.Get) = CESEnum_TabStyle.Tc Then
                        r1 = r1 + (jx - 1)
                    ElseIf CallByName(xl_field.Parent, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69086), CallType.Get) = CESEnum_TabStyle.Br Then
                        c1 = c1 + (cx - 1)
                    Else
                        r1 = r1 + (jx - 1)
                        c1 = c1 + (cx - 1)
                    End If

                    thisCell = New DataTable.DataRow.DataCell()
                    cellHash = CType(CType(CType(arrv.Item(xl_table.SheetId - 1), ArrayList).Item(r1), ArrayList).Item(c1), Hashtable)

                    ' Here the cell state is never read from the cell. It is -3 for hidden fields
                    ' and 0 for all others.
                    If mbField.Hidden Then
                        thisCell.s = -3
                    Else
                        thisCell.s = 0
                    End If

                    If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69100)) Then
                        thisCell.v = cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69106)).ToString
                    Else
                        thisCell.v = ""
                    End If
                    thisCell.format = h.getValFormat(CStr(mbField.RtfId))
                    If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69112)) AndAlso (thisCell.s = 1 OrElse thisCell.s = 2 OrElse thisCell.s = 3 OrElse thisCell.s = 4) Then
                        thisCell.sn = cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69120)).ToString
                        thisCell.mia = CInt(cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69128)))
                    ElseIf cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69138)) AndAlso thisCell.s = 6 Then
                        thisCell.mia = CInt(cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69146)))
                    End If
                    If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69170)) Then
                        thisCell.src = cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69180)).ToString
                    End If
                    If cellHash.ContainsKey(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69190)) Then
                        thisCell.auto = CInt(cellHash.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69202)))
                    End If

                    thisRow.cells.Add(thisCell)

                Next cx
            Next
        Next fx

        tables.Add(dt)
    End Sub

    ''' <summary>
    ''' Writes the book to a temporary file under a per-session path and saves the case from it
    ''' through cESM.CaseSave. updId and repId are ByRef outputs. The temporary file is deleted on
    ''' every path after it is created. Unless bLeaveBook is set, the current work item id is added
    ''' to the ids CaseSave returned and a message is sent for all of them.
    ''' </summary>
    Private Function saveWi(ByVal bp As BookProp, Optional ByVal bLeaveBook As Boolean = False, Optional ByRef updId As String = "", Optional ByRef repId As String = "", Optional ByVal selectedTaskUserIds As String = "", Optional ByVal locationInfos As String = "") As Boolean
        '保存
        Dim esM As New cESM
        esM.Connect(conn.m_stateForEsCore3, "", conn.localDBKey)

        Dim wc As WebBook
        Dim tpRoot As Xml.XmlElement
        Dim rcFileErr As String
        Dim tempRcId As String

        Dim modId As String = ""
        Dim tmpPath As String = System.AppDomain.CurrentDomain.BaseDirectory & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69214) & conn.m_stateForEsCore3.loginInfo.sesId


        rcFileErr = ""
        tpRoot = Nothing
        wc = New WebBook(conn, conn.localDba)
        ' A fresh template root is built from the book properties and stored as moTpRootOld before
        ' CreateRcFile writes the file.
        wc.MakeTpRoot(tpRoot, bp)
        Me.esb.moTpRootOld = tpRoot


        ' CreateRcFile returns the id passed on to CaseSave and reports errors through rcFileErr
        ' rather than its return value.
        tempRcId = Me.esb.CreateRcFile(tmpPath, True, rcFileErr, "")
        If Not String.IsNullOrEmpty(rcFileErr) Then
            Me.esb.DeleteRcFile(tmpPath)
            m_err.SetError(-1, rcFileErr, "")
            Return False
        End If

        modId = ""
        Dim repWiIds As String = ""

        If Not esM.CaseSave(bp.kk, bp.RtId, bp.RcId, modId, repId, updId, repWiIds, bp.IsNew, bp.WiId, bp.wftId, bp.wftName, bLeaveBook, 0, selectedTaskUserIds, bp.bWiIsReadOnly, tempRcId, locationInfos, False) Then
            Me.esb.DeleteRcFile(tmpPath)
            m_err.CheckExecIsOk(esM, "")
            Return False
        End If
        Me.esb.DeleteRcFile(tmpPath)
        ' SaveTempWi passes True here, so saving a temporary work item sends no message.
        If Not bLeaveBook Then
            pubfunc.f_appItemToList(bp.WiId, repWiIds, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69230), True)
            Dim imMsg As New ImMsg
            imMsg.SendWiMsg2ESServer(conn, repWiIds)
        End If
        Return True


    End Function
    ''' <summary>
    ''' Sends the current work item back to an earlier step. The book is written to the local
    ''' database first, then cESM.BackWorkItem runs with the book's work item, case, template and
    ''' key. A BackWorkItem failure is reported through errNum and errDesc, not m_err. On success
    ''' the book is checked in as left successfully.
    ''' </summary>
    Public Function BackWorkItem(baseBook As BaseBook, paraIEsWebPushResult As IEsWebPushResult, thisConn As connInfo, ByRef errNum As Integer, ByRef errDesc As String) As Boolean
        m_err.Reset()
        Me.esb = baseBook
        pushFirstValueSetChangedLog(paraIEsWebPushResult)

        If Not esb.xl_2_localDb("", False, Nothing) Then
            m_err.CheckExecIsOk(Me.esb, "")
            Return False
        End If

        Dim esm As New cESM
        esm.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)

        Dim strDoc As String

        Dim bookProp As BookProp = baseBook.BookProp
        strDoc = ""
        If Not esm.BackWorkItem(bookProp.WiId, "", bookProp.RcId, bookProp.RtId, bookProp.kk, strDoc) Then
            ' Subtracting the negative constant adds 2147221504. For example, an ErrNumber of
            ' -2147221503 becomes 1.
            errNum = esm.ErrNumber - -2147221504
            errDesc = esm.ErrDescription
            Return False
        End If
        EsWebCore.checkInAtLeave(session, Me.esb.BookProp.kk, True, False)
        Return True
    End Function
    ''' <summary>
    ''' Template root decoded by OpenLink and read by GetVal. GetVal needs OpenLink to have run
    ''' earlier on the same instance.
    ''' </summary>
    Private tpRootForFuncBook As Xml.XmlElement
    ''' <summary>
    ''' Works out where a link field at cell (r, c) should open. It finds the field, picks its link,
    ''' collects the link parameter values from the book, and then either builds a query URL
    ''' (auto-id links) or asks cESM for the linked case, checks template permissions and fills a
    ''' URL template for the link's edit mode. It returns the URL, the link type and the target
    ''' template, or Nothing with m_err set.
    ''' </summary>
    Public Function OpenLink(baseBook As BaseBook, thisBookData As BookData, paraIEsWebPushResult As IEsWebPushResult, thisConn As connInfo, rtfId As Integer, r As Integer, c As Integer) As DataOpenLinkToMb
        Dim bExist As Boolean
        Dim bWithRowCol As Boolean
        Dim nPopWithType As Integer
        Dim strRtIdAndRtf As String
        m_err.Reset()
        Me.esb = baseBook
        pushFirstValueSetChangedLog(paraIEsWebPushResult)


        Dim openUrl As String = ""
        Dim strBookId As String = ""
        Dim esm As New cESM
        esm.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        Dim xmlDoc As New Xml.XmlDocument
        ' The template XML stored with the book is decrypted, and its root is kept for GetVal.
        xmlDoc.LoadXml(PubWeb.Decrypt(thisBookData.TpXml, PubWeb.esSec_op.Tpxml))


        Me.tpRootForFuncBook = xmlDoc.DocumentElement


        Dim theRt As ESRtTable
        Dim theRtf As ESRtField

        theRt = Nothing
        theRtf = Nothing

        If Not getESRtByRtfId(theRt, theRtf, rtfId) Then
            Return Nothing
        End If
        Dim theLink As ESRtFldLink
        ' The first link is the default. For row-and-column links,
        ' getLinkWbIdHaveRowAndColToWbWhere replaces it with the link a rule selects for this
        ' cell, and OpenLink returns Nothing if none is selected.
        theLink = theRtf.FldLinks.Item(0)
        If theRtf.LinkType = Enum_LinkType.HaveRowAndColToWb Then

            If Not getLinkWbIdHaveRowAndColToWbWhere(theRt, theRtf, r, c, theLink) Then

                Return Nothing
            End If

        End If


        Dim linkParam() As String
        linkParam = Split(theLink.LinkPara, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69236))
        If Not IsArray(linkParam) Then
            m_err.SetError(rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69242)))
            Return Nothing
        End If
        '先获得多行行的值

        Dim toRtId As String
        Dim linkRcId As String

        Dim nUBound As Integer

        Dim ix As Integer
        Dim vals(,) As Object
        Dim rtfIds
        Dim rtfIdAndVal
        Dim iRtfId As Long
        Dim thisToRtF As ESRtField

        toRtId = theLink.LinkRtId
        nUBound = UBound(linkParam, 1)
        ' Split on an empty LinkPara yields one empty element, so nUBound becomes -1 and no
        ' parameters are collected.
        If nUBound = 0 Then
            If linkParam(0).Length = 0 Then
                nUBound = -1
            End If
        End If


        '取开到某个业务下的多行的值
        Dim nLastPos As Integer
        ix = 0

        ' vals has 6 rows: parameter name, base type, value, two flags, and a sixth row for
        ' grouping. It has one column per parameter. With nUBound -1 it has no columns.
        ReDim vals(5, nUBound)
        Dim allowedToRead As Boolean
        Dim withRowColInLinks As Boolean

        nLastPos = -1
        Dim toRt As ESRtTable
        toRt = Nothing
        For ix = 0 To nUBound
            ' Each parameter is split into parts. The first part is split again into a name
            ' (element 0) and a field id (element 1), and any further parts are the two flags.
            rtfIds = Split(linkParam(ix), UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69256))
            rtfIdAndVal = Split(CStr(rtfIds(0)), UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69262))
            iRtfId = CLng(rtfIdAndVal(1))

            ' The field is searched in the link field's own table first and then in all tables of
            ' the template. A parameter whose field is found nowhere is skipped.
            thisToRtF = theRt.Fields.Item(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69268) & CStr(iRtfId))

            If thisToRtF Is Nothing Then
                If Not getESRtByRtfId(toRt, thisToRtF, iRtfId) Then
                    Continue For
                End If
            Else
                toRt = theRt
            End If

            If thisToRtF Is Nothing Then
                Continue For
            Else
                ' nLastPos counts only the parameters kept, so vals is filled without gaps and the
                ' columns after nLastPos stay empty.
                nLastPos = nLastPos + 1
                vals(0, nLastPos) = rtfIdAndVal(0)
                vals(1, nLastPos) = thisToRtF.BaseType
                vals(2, nLastPos) = GetVal(thisBookData, thisToRtF, toRt.Style, r, c)

                If UBound(rtfIds, 1) > 0 Then
                    vals(3, nLastPos) = rtfIds(1)
                    vals(4, nLastPos) = rtfIds(2)
                Else
                    ' Without explicit flags they follow the edit mode: below 2 gives (1, 0),
                    ' CreateOrOpen gives (1, 1), and any other mode gives (0, 1).
                    If CInt(theLink.LinkEditMode) < 2 Then
                        vals(3, nLastPos) = 1
                        vals(4, nLastPos) = 0
                    ElseIf theLink.LinkEditMode = CESEnum_linkOpenType.CreateOrOpen Then
                        vals(3, nLastPos) = 1
                        vals(4, nLastPos) = 1
                    Else
                        vals(3, nLastPos) = 0
                        vals(4, nLastPos) = 1
                    End If
                End If

            End If

        Next

        ' Auto-id links open LinkToUrl with each kept parameter added as name and URL-encoded
        ' value. A '?' is added first when the URL has none, and a separator is added unless the
        ' URL already ends with one of two fixed strings. A fixed prefix is put in front when the
        ' URL does not start with it.
        If theRtf.LinkType = Enum_LinkType.HaveAutoIdJoinRtIdToRt_AutoId Then
            openUrl = theLink.LinkToUrl
            If nLastPos >= 0 Then
                If openUrl.IndexOf("?"c) < 0 Then
                    openUrl += UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69274)
                End If
            End If
            For ix = 0 To nLastPos

                If Not openUrl.EndsWith(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69280)) Then
                    If Not openUrl.EndsWith(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69286)) Then
                        openUrl += UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69292)
                    End If
                End If
                openUrl = openUrl & vals(0, ix) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69298) & System.Web.HttpUtility.UrlEncode(vals(2, ix))
            Next
            If Not openUrl.StartsWith(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69326)) Then
                openUrl = UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69338) & openUrl
            End If

        Else
            linkRcId = ""

            ' cESM finds the linked case from the parameter values and reports whether it exists.
            ' A failure gives a localized error.
            If Not esm.GetLinkCaseRcId(strBookId, vals, nLastPos, theLink.LinkRtId, linkRcId, bExist, strRtIdAndRtf, nPopWithType, bWithRowCol, CInt(theLink.LinkEditMode)) Then
                m_err.SetError(rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69356)))
                Return Nothing
            End If

            ' Edit modes below 2 only open existing cases, so no linked case id is an error.
            If (Len(linkRcId) = 0 And CInt(theLink.LinkEditMode) < 2) Then
                m_err.SetError(rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69370)))
                Return Nothing
            End If
            allowedToRead = False
            ' Opening an existing case needs query permission only when the link checks
            ' authorization. Creating needs the rule-operation permission. For the remaining
            ' modes, when the read-operation permission is denied, query permission is checked (if
            ' CheckAuth) and allowedToRead becomes True. A case that already exists also sets
            ' allowedToRead.
            If theLink.LinkEditMode = CESEnum_linkOpenType.Open OrElse (theLink.LinkEditMode = CESEnum_linkOpenType.CreateOrOpen AndAlso linkRcId <> "") Then
                If theLink.CheckAuth Then
                    If Not esm.GetTmpAcl_withUser(toRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.QryOnly) Then
                        m_err.SetError(rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69384)))
                        Return Nothing
                    End If
                End If
                allowedToRead = True
            ElseIf theLink.LinkEditMode = CESEnum_linkOpenType.TxzList OrElse (theLink.LinkEditMode = CESEnum_linkOpenType.editOrCreate AndAlso linkRcId = "") OrElse (theLink.LinkEditMode = CESEnum_linkOpenType.CreateOrOpen AndAlso linkRcId = "") Then
                If Not esm.GetTmpAcl_withUser(toRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.ReadRuleOp) Then
                    m_err.SetError(rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69398)))
                    Return Nothing
                End If
            Else
                If Not esm.GetTmpAcl_withUser(toRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.CanHaveReadOp) Then
                    If theLink.CheckAuth Then
                        If Not esm.GetTmpAcl_withUser(toRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.QryOnly) Then
                            m_err.SetError(rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69412)))
                            Return Nothing
                        End If
                    End If
                    allowedToRead = True
                End If
                If bExist Then
                    allowedToRead = True
                End If
            End If

            ' A session flag under a fixed key is set to True before the URL is built, so the
            ' request that opens the link can detect it.
            session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69426)) = True
            withRowColInLinks = False
            If theLink.LinkEditMode = CESEnum_linkOpenType.Open Then
                ' Each edit mode fills its own URL template, with the target template and either
                ' the linked case id or a 1/0 flag from getWithRowColInLinks.
                openUrl = String.Format(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69442), toRtId, linkRcId)
            ElseIf theLink.LinkEditMode = CESEnum_linkOpenType.DlgViewList Then
                If allowedToRead Then
                    openUrl = String.Format(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69538), toRtId, linkRcId)
                Else
                    openUrl = String.Format(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69634), toRtId, linkRcId)
                End If

            ElseIf theLink.LinkEditMode = CESEnum_linkOpenType.TxzList Then
                ' getWithRowColInLinks also stores the grouped values in session when it finds
                ' any.
                withRowColInLinks = getWithRowColInLinks(vals)

                openUrl = String.Format(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69700), toRtId, IIf(withRowColInLinks, 1, 0))
            ElseIf theLink.LinkEditMode = CESEnum_linkOpenType.editOrCreate Then
                If linkRcId <> "" Then
                    If allowedToRead Then
                        openUrl = String.Format(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69770), toRtId, linkRcId)
                    Else
                        openUrl = String.Format(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69866), toRtId, linkRcId)
                    End If
                Else
                    withRowColInLinks = getWithRowColInLinks(vals)

                    openUrl = String.Format(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(69932), toRtId, IIf(withRowColInLinks, 1, 0))
                End If
            ElseIf theLink.LinkEditMode = CESEnum_linkOpenType.CreateOrOpen Then
                If allowedToRead Then
                    openUrl = String.Format(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70002), toRtId, linkRcId)
                Else
                    withRowColInLinks = getWithRowColInLinks(vals)

                    openUrl = String.Format(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70098), toRtId, IIf(withRowColInLinks, 1, 0))
                End If
            End If

        End If
        ' Every link except the auto-id kind gets a fixed suffix on its URL.
        If theRtf.LinkType <> Enum_LinkType.HaveAutoIdJoinRtIdToRt_AutoId Then
            openUrl &= UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70168)
        End If
        Dim oRes As New DataOpenLinkToMb
        oRes.iLinkType = theRtf.LinkType
        oRes.sUrl = openUrl
        oRes.sRtId = toRtId
        Return oRes

    End Function
    ''' <summary>
    ''' Groups the values (row 2) of every parameter whose second flag (row 4) is 1, keyed by row 5,
    ''' and stores the grouping in session under a fixed key when it is non-empty. It returns
    ''' whether any value was grouped. Unused columns past nLastPos hold Nothing in row 4, so they
    ''' are not grouped.
    ''' </summary>
    Private Function getWithRowColInLinks(ByRef vals As Array) As Boolean
        Dim linkparaInVals As New Hashtable
        Dim ix As Integer
        Dim thisArr As ArrayList
        For ix = 0 To vals.GetLength(1) - 1
            If vals(4, ix) = 1 Then
                If linkparaInVals.ContainsKey(vals(5, ix)) Then
                    thisArr = CType(linkparaInVals.Item(vals(5, ix)), ArrayList)
                Else
                    thisArr = New ArrayList
                    linkparaInVals.Add(vals(5, ix), thisArr)
                End If
                thisArr.Add(vals(2, ix))
            End If
        Next
        If linkparaInVals.Count > 0 Then
            session(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70206)) = linkparaInVals
        End If


        Return linkparaInVals.Count > 0
    End Function

    ''' <summary>
    ''' Picks the link for a row-and-column link field. The field's OpCondSpecLinkRt is evaluated at
    ''' cell (r, c) on the table's sheet, and the first value of the result is used as the key into
    ''' the field's links. It returns False with m_err set only when the rule agent reports an
    ''' error. An empty result or an unknown key returns False without an error.
    ''' </summary>
    Private Function getLinkWbIdHaveRowAndColToWbWhere(theRt As ESRtTable, theRtf As ESRtField, r As Integer, c As Integer, ByRef theLink As ESRtFldLink) As Boolean


        Dim custVar As New cRuleAgent
        custVar.Connect(conn.m_stateForEsCore3, "", conn.localDBKey)
        custVar.InitForApp(esb.BookProp.RtId,
            conn.m_stateForEsCore3.loginInfo.userId,
            esb.BookProp.RcId,
            esb.BookProp.kk,
            esb.BookProp.wftName, Nothing, Nothing)
        Dim rules As Rules = New Rules(Me.esb)
        Dim repVar As String
        Dim bWithNull As Boolean
        Dim beginPnt As xlRng

        Dim rowSpec As String = theRtf.OpCondSpecLinkRt
        repVar = custVar.getRepVar(rowSpec)
        bWithNull = theRt.Style <> CESEnum_TabStyle.Direct
        beginPnt = New xlRng
        ' The start point is the single cell (r, c) on the table's sheet, as in GetDynamicInfo.
        beginPnt.setRng(r, c, r, c, theRt.SheetId)
        rules.Rule_GetRepVar(repVar, theRt.Id, bWithNull, beginPnt, True)
        Dim rs As CLDBCommon.IESRecordset = custVar.ApplySimple(rowSpec, 0, 1, "", "", "", "", Nothing)
        If custVar.ErrNumber <> 0 Then
            m_err.SetError(rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70228)))
            Return False
        End If
        If rs Is Nothing OrElse rs.eof Then
            Return False
        End If
        Dim nameAndVal As String

        nameAndVal = CStr(rs.fields(0, ""))
        Dim thisRtfLink As ESRtFldLink
        thisRtfLink = theRtf.FldLinks.Item(nameAndVal)
        If thisRtfLink Is Nothing Then
            Return False
        End If
        theLink = thisRtfLink
        Return True
    End Function

    ''' <summary>
    ''' Loads every table of the book's template from the local database and finds the field with id
    ''' rtfId by a linear search. It returns True with theRt and theRtf set on success. On a miss it
    ''' sets m_err and returns False, leaving theRt and theRtf at the last table and field examined,
    ''' so callers must check the result.
    ''' </summary>
    Private Function getESRtByRtfId(ByRef theRt As ESRtTable, ByRef theRtf As ESRtField, rtfId As Long) As Boolean
        Dim RtRepo As ESRtTableRepo
        Dim rts As ESRtTables
        RtRepo = New ESRtTableRepo
        rts = New ESRtTables
        RtRepo.ConnectLocal(conn.localDBKey, "")
        rts = RtRepo.GetAll(esb.BookProp.RtId, True, False, False)
        If RtRepo.ErrNumber <> 0 Then
            m_err.SetError(rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70242)) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70256) & RtRepo.ErrDescription)
            Return False
        End If
        Dim ix As Integer
        Dim rtfIx As Integer
        Dim bExist As Boolean
        bExist = False
        For ix = 0 To rts.Count - 1
            theRt = rts.Item(ix)
            For rtfIx = 0 To theRt.Fields.Count - 1
                theRtf = theRt.Fields.Item(rtfIx)
                If theRtf.Id = rtfId Then
                    bExist = True
                    Exit For
                End If
            Next
            If bExist Then Exit For
        Next


        If Not bExist Then
            m_err.SetError(rm.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70264)))
        End If
        Return bExist
    End Function
    ''' <summary>
    ''' Reads a field's value for record (r, c) from the book data. The field's node in
    ''' tpRootForFuncBook supplies fixed coordinates. Direct tables take both row and column from
    ''' the node, Tc tables take the column, and Br tables take the row. Ex tables take the column
    ''' or the row when a style attribute is 1 or 2, and keep r and c otherwise. The value is read
    ''' late-bound from the cell at sheet SheetId - 1.
    ''' </summary>
    Public Function GetVal(thisBookData As BookData, ByRef f As ESRtField, style As CESEnum_TabStyle, r As Long, c As Long) As Object
        Dim style2 As String

        Dim jx As Integer
        Dim zixRnIn As Long
        Dim zsCnIn As Long
        Dim tmpNode As Xml.XmlElement
        jx = f.SheetId - 1
        zixRnIn = r
        zsCnIn = c
        tmpNode = CType(tpRootForFuncBook.SelectSingleNode(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70278) & CStr(f.Id) & UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70302)), Xml.XmlElement)
        If tmpNode Is Nothing Then
            ' A field with no node returns the enum member VariantType.Empty as the value, not
            ' Nothing.
            Return VariantType.Empty
        End If

        If style = CESEnum_TabStyle.Direct Then
            zixRnIn = CLng(tmpNode.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70308)))
            zsCnIn = CLng(tmpNode.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70316)))

        ElseIf style = CESEnum_TabStyle.Tc Then
            zsCnIn = CLng(tmpNode.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70324)))
        ElseIf style = CESEnum_TabStyle.Br Then
            zixRnIn = CLng(tmpNode.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70332)))
        ElseIf style = CESEnum_TabStyle.Ex Then
            style2 = tmpNode.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70340))
            ' The style attribute string is compared with numbers late-bound, so 1 and 2 pick the
            ' column or the row, and any other value keeps the caller's r and c.
            If style2 = 1 Then
                zsCnIn = CLng(tmpNode.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70348)))
            ElseIf style2 = 2 Then
                zixRnIn = CLng(tmpNode.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70356)))

            End If
        End If

        ' The cell object is reached through ArrV by sheet, row and column, and its value is read
        ' through a late-bound property call with a fixed argument.
        GetVal = CallByName(thisBookData.ArrV(jx)(zixRnIn)(zsCnIn), UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70364), CallType.Get, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(70376))

        Return GetVal
    End Function
End Class
End Namespace
