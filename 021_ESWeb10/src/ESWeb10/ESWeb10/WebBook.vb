' Opens or creates a form case and prepares what a web page needs to show it. NewBook asks the
' case manager m_ESM to open or create the case. InitRtCode then loads the template, its table
' metadata and its query and update rules once into the m_ fields, and dealwithInputs joins the
' template CSS document and the generated field-data XML under one root. ProcView_ applies print
' rights and locked, hidden, dependent and mandatory field flags to that tree; the rule menu
' strings and maMenus are derived from the cached rule lists, so InitRtCode must have run first.
' When a new case follows an earlier one, noClear and trandealwithRuleClear copy carried-over
' values into its tables inside a database transaction and extend a changed-fields list that is
' handed to BaseBook. NewBook catches every exception, records it through RaiseErr and returns
' Nothing, while ProcView_ records its own failures and lets NewBook go on building the book.
Imports System.Xml
Imports ESWeb10.ESWeb10.ES
Imports ESWeb10.ESWeb10.inc
Imports ESWeb10.Resources
Imports ESBasic
Imports CLDBCommon

Namespace ESWeb10.ESWeb10

Partial Public Class WebBook
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Zero after ClearErr. RaiseErr stores a code here together with errDesc, for example -190
    ''' when the template's MakeWeb property is zero, -201 for a general exception, or the HRESULT
    ''' of a COM failure.
    ''' </summary>
    Public errNumber As Integer
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public errDesc As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public WorkDir As String
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Maps a button name to its resource text or to a state word such as "displaynone", "hide" or
    ''' "displayExec". It is filled with Hashtable.Add, which throws when the key already exists, so
    ''' a second dealMenu or SetCommonMenu call on the same instance can fail on a key the first
    ''' call added.
    ''' </summary>
    Public maMenus As New Hashtable
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Extra rule buttons added through the two-argument dealRuleMenu, with the same unique-key
    ''' rule as maMenus.
    ''' </summary>
    Public maRuleMenus As New Hashtable
#End If

    ''' <summary>
    ''' Connection state given to the constructor. Its m_stateForEsCore3 and localDBKey are passed
    ''' to every repository this class connects.
    ''' </summary>
    Private m_conn As connInfo
    ''' <summary>
    ''' Accessor created in ConnectDB. It runs all SQL issued directly by this class, including the
    ''' transactions in noClear and trandealwithRuleClear.
    ''' </summary>
    Private m_DBAccessor As IDBAccessor
    ''' <summary>
    ''' Case manager connected in ConnectDB. When CaseOpen or CaseNew fails, NewBook copies its
    ''' ErrNumber and ErrDescription into this object.
    ''' </summary>
    Private m_ESM As New cESM
    ''' <summary>
    ''' Template cache. InitRtCode loads it only while it is Nothing, so the template, tables and
    ''' rule lists come from the RtId and wftId of the first book this instance handles and are
    ''' reused for every later book.
    ''' </summary>
    Private m_Tmp As cTmp
    ''' <summary>
    ''' Tables of the template with their fields, reached by index and by string key. Filled by
    ''' InitRtCode, and replaced again by dealMenu.
    ''' </summary>
    Private m_newall As ESRtTables
    Private m_tdic As New Dictionary(Of String, ESRtField)

    ''' <summary>
    ''' Query rules of the template, narrowed to the workflow task when wftId is positive. They feed
    ''' the rule menu, the interval list and the input-variable tree.
    ''' </summary>
    Private m_QueryRules As cRuleQrys

    ''' <summary>
    ''' Update rules, selected by their super rule type. Only the two menu builders read them.
    ''' </summary>
    Private m_updaterules As cRules

    Private Const conSpace As String = "&nbsp;"
    Private m_InsertRules As New cRules 'obselete
    Private m_ShowDetails As ArrayList

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Enum clickedBtnSave
        notClicked = 0
        clicked = 1
    End Enum
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Stores the connection and, when a local accessor is supplied, puts it on the connection. It
    ''' then connects the database and the case manager at once, so NewBook can be called straight
    ''' after construction.
    ''' </summary>
    Public Sub New(ByRef conn As connInfo, ByRef localDba As CLDBCommon.IDBAccessor)
        m_conn = conn
        If localDba Is Nothing = False Then
            m_conn.localDBConn = localDba
        End If

        Call ConnectDB()

    End Sub
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Rebuilds a BaseBook from stored book data without reopening the case, then refreshes the
    ''' template-derived properties of its BookProp. On a fresh instance this first call also loads
    ''' and caches the template metadata.
    ''' </summary>
    Public Function loadFromSession(ByRef thisBookData As BookData) As BaseBook
        Dim bkObj As BaseBook
        bkObj = New BaseBook(m_conn, thisBookData, False, Nothing, False)
        Call dealwithrtcodes(bkObj.BookProp)
        Return bkObj
    End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public ReadOnly Property errDescription() As String
        Get
            Return errDesc
        End Get
    End Property
#End If

    Private Sub ClearErr()
        errNumber = 0
        errDesc = ""
    End Sub

    ''' <summary>
    ''' Records an error instead of throwing. A later call overwrites the previous number and text.
    ''' </summary>
    Private Sub RaiseErr(ByVal num As Integer, ByVal desc As String)
        errNumber = num
        errDesc = desc
    End Sub

    ''' <summary>
    ''' Both objects use m_conn.localDBKey: the accessor for direct SQL and the case manager for
    ''' opening and creating cases. NewBook needs both of them.
    ''' </summary>
    Private Sub ConnectDB()
        '加载外部库相关配置
        m_DBAccessor = DBHelper.CreateDba2Local(m_conn.localDBKey, "")
        m_ESM.Connect(m_conn.m_stateForEsCore3, "", m_conn.localDBKey)

    End Sub

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Returns a BaseBook, or Nothing with errNumber/errDesc set. The steps run in a fixed order,
    ''' because each one reads BookProp values filled by the one before: open or create the case
    ''' (which sets RtId, kk and wftId), load the template, check web access, apply workflow edit
    ''' flags, copy carried-over values, build the XML tree, and for visible books add menus and
    ''' view rules.
    ''' </summary>
    Public Function NewBook(ByRef thisBook As BookProp, Optional ByVal userId As Integer = 0, Optional ByVal lastRepref As String = "", Optional ByVal lastKK As String = "", Optional ByVal TransPara As Hashtable = Nothing, _
    Optional ByVal noFormatConditions As Boolean = False, Optional ByVal onlyShowCompletedFlds As Boolean = False) As BaseBook

        ' Resets the error fields so a failure from an earlier call cannot be mistaken for this
        ' call's result.
        Call ClearErr()

        Dim myBook As BaseBook = Nothing
        Dim bHasFile As Boolean
        Dim newFN As String = ""
        Dim LockFlds As String = ""
        Dim hideFlds As String = ""
        Dim e_r_msg As String = ""

        Try
            ' A work-item id or a case id means an existing case. CaseOpen fills a result object
            ' whose values are copied onto thisBook, along with the lock and hide lists used later
            ' by ProcView_. Notice and link books are both passed to CaseOpen through the same
            ' flag.
            If thisBook.WiId <> "" Or thisBook.RcId <> "" Then
                Dim ro As New cOpenResult
                If Not m_ESM.CaseOpen(ro, thisBook.RcId, thisBook.IsReadOnly, thisBook.WiId, thisBook.IsNotice Or thisBook.IsLink, False, False, "", onlyShowCompletedFlds) Then
                    Call RaiseErr(m_ESM.ErrNumber, m_ESM.ErrDescription)
                    Return myBook
                End If

                thisBook.RtId = ro.rtId
                bHasFile = ro.withFile
                thisBook.kk = ro.kk
                thisBook.wftId = ro.wftId
                thisBook.wftName = ro.wftName
                thisBook.piId = ro.piId
                LockFlds = ro.lockFlds
                hideFlds = ro.hideFlds
                thisBook.WiIsTempSaved = ro.wiIsTempSaved

                thisBook.isFirst = ro.isFirst
                thisBook.bLogoutAfterCommit = ro.logoutAfterCommit

                thisBook.bSaveRetData = ro.saveRetData
                thisBook.bWiIsReadOnly = ro.taskReadOnly
            Else
                ' CaseNew creates the case and returns the new ids, kk, lock and hide lists and a
                ' message through its ByRef arguments. The message in e_r_msg is later used as the
                ' changed-fields list.
                If Not m_ESM.CaseNew(thisBook.RtId, newFN, thisBook.RcId, thisBook.WiId, thisBook.piId, thisBook.wftId, thisBook.wftName, thisBook.kk, LockFlds, hideFlds, e_r_msg, thisBook.bLogoutAfterCommit, userId, "", onlyShowCompletedFlds) Then
                    Call RaiseErr(m_ESM.ErrNumber, m_ESM.ErrDescription)
                    Return myBook
                End If
                ' Only this branch marks the book as new. watchOpenBook and the BaseBook
                ' constructor below both depend on IsNew.
                thisBook.IsNew = True
            End If
            ' This call must follow the open or create step, because InitRtCode filters the rules
            ' by thisBook.RtId and wftId, which are only known at this point.
            Call dealwithrtcodes(thisBook)

            ' A MakeWeb value of zero stops here with -190 and returns Nothing, even though the
            ' case has already been opened or created.
            If m_Tmp.Prop.MakeWeb = 0 Then
                Call RaiseErr(-190, res.S00641) 'you don't have an access to this template
                Return myBook
            End If
            ' The default caption is set before Dealedit, so a workflow task with its own
            ' SaveCaption can replace it.
            thisBook.BtnSaveCaption = res.S00402 '提交
            Call Dealedit(thisBook)

            Dim bNoClearDetail As Boolean = False
            ' May set bNoClearDetail and extend e_r_msg with the tables and fields that received
            ' carried-over values. Both are passed to BaseBook below.
            Call watchOpenBook(thisBook, e_r_msg, lastRepref, lastKK, bNoClearDetail, TransPara)

            Dim tpRoot As XmlElement = Nothing
            Call dealwithInputs(tpRoot, thisBook)
            ' This keeps a reference to the same element, not a copy, so the changes ProcView_
            ' makes to the tree are also visible through moTpRootOld.
            Dim tpRootOLD As XmlElement = tpRoot
            '现在跟表单里的数据用一个结点 

            Dim printProp As String = ""
            Dim inputRoot As XmlElement = Nothing
            ' Hidden books skip the menus and view rules, so printProp stays empty and inputRoot
            ' stays Nothing.
            If thisBook.Visible Then
                Call dealRuleMenu(thisBook.RulesManul)
                Call dealwithmenu(thisBook.RulesMenu)
                Call dealRuleInterval(thisBook.RulesInterval)

                Call ProcView_(thisBook, tpRoot, printProp, inputRoot, bNoClearDetail, LockFlds, hideFlds)
            End If
            ' The sixth argument is False only for a new book without carried-over detail values.
            ' With IsNew = True and bNoClearDetail = False it is False; with bNoClearDetail =
            ' True, or for an existing case, it is True.
            myBook = New BaseBook(tpRoot, thisBook, m_conn, printProp, inputRoot, Not (thisBook.IsNew AndAlso bNoClearDetail = False), e_r_msg, noFormatConditions)
            If Not myBook Is Nothing Then
                myBook.moTpRootOld = tpRootOLD
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            ' COM failures keep their HRESULT as the error number, and the message is prefixed
            ' with the type and method that failed. Any other exception falls to the next handler
            ' and becomes -201.
            Call RaiseErr(ex.ErrorCode, ex.TargetSite.DeclaringType.FullName + "." + ex.TargetSite.Name + ": " + ex.Message)

            Return myBook
        Catch ex As Exception
            Call RaiseErr(-201, ex.Message)

            Return myBook
        End Try

        Return myBook
    End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Builds only the XML tree for a book. The template metadata is loaded first because
    ''' dealwithInputs reads m_Tmp and m_newall; no case is opened and no view rules are applied.
    ''' </summary>
    Public Sub MakeTpRoot(ByRef TpRoot As XmlElement, ByVal thisBook As BookProp)
        Call dealwithrtcodes(thisBook)
        Call dealwithInputs(TpRoot, thisBook)
    End Sub
#End If

    ''' <summary>
    ''' Produces one "RuleId:value" line, ended by CrLf, for each query rule whose Op list contains
    ''' the fill-interval operation. HInterval is multiplied by 60 when its unit is minutes and used
    ''' as is otherwise, so rule 7 with HInterval 5 in minutes gives "7:300". The output is cleared
    ''' first and stays empty when there are no query rules.
    ''' </summary>
    Private Sub dealRuleInterval(ByRef l_QueryRuleInterval As String)
        l_QueryRuleInterval = String.Empty
        If m_QueryRules.Count = 0 Then Exit Sub
        Dim m_qry As cRuleQry
        For Each m_qry In m_QueryRules
            If Pubfunc.f_itemExists(Enum_esRuleOp.eFill_Interval, m_qry.Op, vbCrLf) Then
                l_QueryRuleInterval &= m_qry.RuleId & ":" & m_qry.HInterval * IIf(m_qry.IntervalUnit = CESEnum_TimeUnit.minute, 60, 1) & vbCrLf
            End If
        Next m_qry
    End Sub
    ''' <summary>
    ''' Passes the same five strings to Rules.GetQryRules for the query rules and then for the
    ''' update rules. The result is the ids, names, icons, types and variables sections joined by
    ''' CrLf, in that order. If either ids or names comes back empty, the output argument is left as
    ''' the caller passed it.
    ''' </summary>
    Private Sub dealRuleMenu(ByRef l_QueryRuleMenu As String)
        Dim ids As String = ""
        Dim names As String = ""
        Dim dsps As String = ""
        Dim icos As String = ""
        Dim rtypes As String = ""
        Dim vars As String = ""
        If m_QueryRules.Count <> 0 Then
            Call Rules.GetQryRules(m_QueryRules, ids, Enum_RuleType.eRuleQry, names, icos, rtypes, vars)
        End If

        If m_updaterules.Count <> 0 Then
            Call Rules.GetQryRules(m_updaterules, ids, Enum_RuleType.eRuleUpd, names, icos, rtypes, vars)
        End If

        If ids.Length = 0 Then
            Exit Sub
        End If
        If names.Length = 0 Then
            Exit Sub
        End If

        l_QueryRuleMenu = ids & vbCrLf & names & vbCrLf & icos & vbCrLf & rtypes & vbCrLf & vars
    End Sub

    ''' <summary>
    ''' Lists only rules flagged AppMenu. A query rule must also have the query-rule type in its
    ''' CrLf-separated Op list, while an update rule needs only the flag. The output is the ids,
    ''' names and types sections joined by CrLf, and it is left untouched when no ids or names were
    ''' found.
    ''' </summary>
    Private Sub dealwithmenu(ByRef l_RulesManul As String)
        If m_QueryRules.Count = 0 AndAlso m_updaterules.Count = 0 Then
            Exit Sub
        End If
        Dim i As Integer
        Dim ids As String = ""
        Dim names As String = ""
        Dim rtypes As String = ""
        For i = 0 To m_QueryRules.Count - 1
            If pubfunc.f_itemExists(Enum_RuleType.eRuleQry, m_QueryRules.Item(i).Op, vbCrLf) AndAlso m_QueryRules.Item(i).AppMenu Then
                pubfunc.f_appItemToList(m_QueryRules.Item(i).RuleId, ids, vbCrLf, True)
                pubfunc.f_appItemToList(m_QueryRules.Item(i).RuleName, names, vbCrLf, True)
                pubfunc.f_appItemToList(m_QueryRules.Item(i).RuleType, rtypes, vbCrLf, False)
            End If
        Next i

        For i = 0 To m_updaterules.Count - 1
            If m_updaterules.Item(i).AppMenu Then
                pubfunc.f_appItemToList(m_updaterules.Item(i).RuleId, ids, vbCrLf, True)
                pubfunc.f_appItemToList(m_updaterules.Item(i).RuleName, names, vbCrLf, True)
                pubfunc.f_appItemToList(m_updaterules.Item(i).RuleType, rtypes, vbCrLf, False)
            End If
        Next

        If ids.Length = 0 Then
            Exit Sub
        End If
        If names.Length = 0 Then
            Exit Sub
        End If

        l_RulesManul = ids & vbCrLf & names & vbCrLf & rtypes
    End Sub

    ''' <summary>
    ''' Ensures the template is loaded, then copies its name, number, version, query-only flag and
    ''' prompt settings onto the book. fn is RtId, an underscore and the version, so RtId "R1" with
    ''' version 3 gives "R1_3".
    ''' </summary>
    Private Sub dealwithrtcodes(ByRef thisBook As BookProp)
        Call InitRtCode(thisBook)

        thisBook.RtName = m_Tmp.RtName
        thisBook.RtNo = m_Tmp.RtNo
        thisBook.version = m_Tmp.Version

        thisBook.fn = thisBook.RtId & "_" & thisBook.version

        thisBook.QryOnly = m_Tmp.QryOnly

        thisBook.LockFormula = CBool(m_Tmp.Prop.LockFormula)
        thisBook.PromptNext = CBool(m_Tmp.Prop.PromptNext)
        thisBook.NoPromptAfterSave = CBool(m_Tmp.Prop.NoPromptAfterSave)

        thisBook.PromptNextSilent = m_Tmp.Prop.PromptNextSilent
    End Sub

    ''' <summary>
    ''' Two independent carry-overs into the new case. NoClear values are copied from the previous
    ''' case only when the book is new, is not a link, the previous template id equals RtId and a
    ''' previous kk is present. Transferred values are written when hasTransData is set and
    ''' TransPara was supplied. Both carry-overs append to changedFlds.
    ''' </summary>
    Private Sub watchOpenBook(ByVal thisBook As BookProp, ByRef changedFlds As String, ByVal lastRepref As String, ByVal lastKK As String, ByRef bNoClearDetail As Boolean, ByVal TransPara As Hashtable)
        If Not thisBook.IsLink And thisBook.IsNew AndAlso Not lastRepref Is Nothing AndAlso Not lastKK Is Nothing AndAlso lastRepref = thisBook.RtId AndAlso lastKK.Length > 0 Then
            noClear(lastKK, thisBook.kk, bNoClearDetail, changedFlds)
        End If

        If thisBook.hasTransData AndAlso Not TransPara Is Nothing Then 'hasRuleClear
            trandealwithRuleClear(TransPara, changedFlds, thisBook.kk)
        End If
    End Sub

    ''' <summary>
    ''' Applies only to a work item opened for editing. It reads the task definition for wftId and
    ''' sets save-related flags on the book. A repository error is raised as an exception, which
    ''' ends in NewBook's handler.
    ''' </summary>
    Private Sub Dealedit(ByRef thisBook As BookProp)

        If thisBook.WiId <> "" And Not thisBook.IsReadOnly Then
            Dim myWf As cWorkflowRepo = New cWorkflowRepo
            Call myWf.Connect(m_conn.m_stateForEsCore3, "", "")
            Dim myWftask As cWfTask
            myWftask = myWf.GetOneTask(thisBook.wftId, False)
            If myWf.ErrNumber <> 0 Then
                Err.Raise(myWf.ErrNumber, , myWf.ErrDescription)
            End If
            '获取当前工作的活动信息
            '1 tmpsave
            If myWftask.Flag <> CESEnum_wftaskCoManner.CoMustRetCoHoldOn Then
                ' Temporary saving is allowed unless the task's co-manner flag is
                ' CoMustRetCoHoldOn.
                thisBook.CanSaveTempWi = True
            End If
            ' NoTempSave
            If myWftask.NoTempSave Then
                thisBook.NoTempSave = True
            End If
            ' can untreadwi
            If myWftask.CanReturn Then
                ' Returning a work item also needs an existing case whose isFirst state is not
                ' NotBegin.
                If Not thisBook.IsNew AndAlso thisBook.isFirst <> CESEnum_BookIsFirst.NotBegin Then
                    thisBook.CanUntreadWI = True
                End If
            End If

            If Not thisBook.IsNew Then
                ' For an existing case, a temp-saved work item does not count as a new one.
                thisBook.IsNewWi = Not thisBook.WiIsTempSaved
            End If

            '设置特殊用户保存按钮的名称
            If myWftask.SaveCaption.Length > 0 Then
                ' An empty task caption keeps the default caption set by NewBook.
                thisBook.BtnSaveCaption = myWftask.SaveCaption
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loads the template with its properties, the table metadata, the query rules and the update
    ''' rules, but only while m_Tmp is Nothing, and then returns the cached template. Both rule
    ''' filters get the RtId, and a wftId filter only when wftId is greater than zero. Load errors
    ''' from the template and query-rule repositories are raised as exceptions.
    ''' </summary>
    Private Function InitRtCode(ByVal thisBook As BookProp) As cTmp
        If m_Tmp Is Nothing Then
            m_Tmp = New cTmp()
            Dim myrules As cRuleQryRepo
            Dim myall As ESRtTableRepo
            Dim myupdaterules As cRuleUpdRepo
            Dim mytmp As New cTmpRepo()

            m_Tmp = mytmp.GetOne_Local(thisBook.RtId, m_conn.localDBKey)
            If mytmp.ErrNumber <> 0 Then
                Err.Raise(mytmp.ErrNumber, , mytmp.ErrDescription)
            End If
            If Not mytmp.GetProp_Local(m_conn.localDBKey, m_Tmp) Then
                Err.Raise(mytmp.ErrNumber, , mytmp.ErrDescription)
            End If

            m_newall = New ESRtTables
            myall = New ESRtTableRepo()
            Call myall.Connect(m_conn.m_stateForEsCore3, "", m_conn.localDBKey)
            m_newall = myall.GetAll_Local(thisBook.RtId, DBHelper.CreateDba2Local(m_conn.localDBKey, ""))

            myrules = New cRuleQryRepo()
            Call myrules.Connect(m_conn.m_stateForEsCore3, "", m_conn.localDBKey)
            Dim myfltr As New CESType_FilterRule()
            myfltr.rtIds = thisBook.RtId
            myfltr.RuleType = Enum_RuleType.eRuleQry
            If thisBook.wftId > 0 Then
                myfltr.wftId = thisBook.wftId
            End If
            m_QueryRules = myrules.GetAll(myfltr)
            If myrules.ErrNumber <> 0 Then
                Err.Raise(myrules.ErrNumber, , myrules.ErrDescription)
            End If

            m_updaterules = New cRules
            myupdaterules = New cRuleUpdRepo()
            Call myupdaterules.Connect(m_conn.m_stateForEsCore3, "", m_conn.localDBKey)
            myfltr = New CESType_FilterRule()
            myfltr.rtIds = thisBook.RtId
            ' Update rules are selected by SuperRuleType with an empty RuleType, unlike the query
            ' rules above, which are selected by RuleType.
            myfltr.RuleType = ""
            myfltr.SuperRuleType = Enum_RuleType.eRuleUpd
            If thisBook.wftId > 0 Then
                myfltr.wftId = thisBook.wftId
            End If
            m_updaterules = myupdaterules.GetAll(myfltr)
        End If
        Return m_Tmp
    End Function

    ''' <summary>
    ''' Returns in ndRetData a RootRetData element that holds the root of the template CSS document
    ''' and then the root of the generated field-data document. Both documents are loaded into one
    ''' XmlDocument. The CSS root is moved under RootRetData before the second LoadXml, so replacing
    ''' the document's content does not drop it.
    ''' </summary>
    Private Sub dealwithInputs(ByRef ndRetData As XmlElement, ByVal thisBook As BookProp)

        Dim myall As ESRtTableRepo
        Dim Tp As New cTmp()
        Dim mytmp As New cTmpRepo()
        Call mytmp.Connect(m_conn.m_stateForEsCore3, "", "")
        Dim eleFalds As XmlElement
        Dim eleAppl As XmlElement
        Dim newcss As String = mytmp.GetCss(thisBook.RtId)
        ' An empty CSS result, or the error marker string that GetCss can return, stops the build
        ' with an exception that reaches NewBook's handler.
        If Len(newcss) = 0 Then
            Err.Raise(-1, , "Get template CSS error.")
        End If
        If newcss = "ERRC002" Then
            Err.Raise(-1, , "dispatch of prct2css failed.")
        End If
        Dim doc As New XmlDocument()
        doc.XmlResolver = Nothing
        Dim msg As String
        Dim RootData As String
        Dim mynewdataxml As String

        Try
            doc.LoadXml(newcss)
        Catch ex As Exception
            Err.Raise(-1, , "New css text load error, Reason is:" & ex.Message)
        End Try
        eleAppl = doc.DocumentElement

        '新增根结点
        ndRetData = doc.CreateElement("RootRetData")
        ndRetData.AppendChild(eleAppl)

        If m_Tmp Is Nothing = False Then
            ' PromptPrint is copied as is, while PromptNext is written as "1" or "0".
            ndRetData.SetAttribute("PromptPrint", m_Tmp.Prop.PromptPrint)
            ndRetData.SetAttribute("PromptNext", IIf(m_Tmp.Prop.PromptNext, "1", "0"))
        End If

        msg = ""

        ' Stored initial values for this template and task. They and msg are passed to GenerateXML
        ' together with the table metadata.
        RootData = getinputs(thisBook.RtId, thisBook.wftId, msg)

        myall = New ESRtTableRepo()
        myall.ConnectLocal(m_conn.localDBKey, "")
        mynewdataxml = myall.GenerateXML(m_newall, True, thisBook.wftId, RootData, thisBook.RtId, msg)
        doc.LoadXml(mynewdataxml)

        eleFalds = doc.DocumentElement
        ndRetData.AppendChild(eleFalds)

        If thisBook.Visible Then
            ' For visible books, each Tab element gets an edtstyle2 derived from its fieldtype and
            ' field metadata, and tree-node-select fields also get edtstyle3 "10002". The fieldid
            ' attribute must be numeric for CInt.
            Dim lstTabEles As XmlNodeList = eleFalds.SelectNodes("//Tab")

            If lstTabEles.Count > 0 Then
                Dim eleAttPro As XmlElement
                Dim fld As ESRtField
                For Each note As XmlElement In lstTabEles
                    eleAttPro = note
                    fld = m_newall.FindFld(CInt(eleAttPro.GetAttribute("fieldid")))
                    eleAttPro.SetAttribute("edtstyle2", ExcelView.stdType2TdStyleNew(CInt(eleAttPro.GetAttribute("fieldtype")), fld))
                    If fld.SpecialBaseType = CESEnum_NormalFieldType.TreeNodeSel Then
                        eleAttPro.SetAttribute("edtstyle3", "10002")
                    End If
                Next
            End If

            Call updateVFldValue(eleFalds, thisBook.RtId)
        End If

    End Sub
    ''' <summary>
    ''' Reads the first wftinputRtVals row for the template and task using bound parameters. Field
    ''' index 1 is returned as the input data and field index 4 goes into msg. With no row the
    ''' result is empty and msg is left unchanged.
    ''' </summary>
    Private Function getinputs(ByVal RtId As String, ByVal wftId As Integer, ByRef msg As String) As String
        Dim params As CLDBCommon.cESParams
        Dim rdo As CLDBCommon.IESRecordset
        Dim retsdata As String = ""

        params = New CLDBCommon.cESParams
        params.SetText(0, "rtId", RtId, False, False, Nothing)
        params.SetInt(1, "wftid", wftId, False, Nothing)
        rdo = m_DBAccessor.SelectTable("wftinputRtVals", "rtid=[rtid] and wftid=[wftid]", params, Nothing, Nothing, Nothing)
        Using rdo
            If Not rdo.eof Then
                retsdata = CStr(rdo.fields(1))
                msg = CStr(rdo.fields(4))
            End If
        End Using
        Return retsdata
    End Function

    Private Sub updateVFldValue(ByRef valueEle As XmlElement, ByVal rtid As String)
        '初始化表单时更新对应的不显示的字段值（查询规则赋的初值）
        Dim params As New CLDBCommon.cESParams
        Dim rdo As CLDBCommon.IESRecordset

        ' Each row of type-0 rules for this template supplies the table key in field 0, the field
        ' key within that table in field 1, and in field 2 the fieldid of the Tab node that
        ' receives the related ids.
        rdo = m_DBAccessor.ExecQuery("select * from esrtrule where RuleType=0 and rtid='" & Replace(rtid, "'", "''") & "' ", params, Nothing)

        Dim fld As ESRtField
        Dim mytableid As String
        Dim myfldkey As String
        Dim myfieldid As String
        Dim t As ESRtTable
        Dim mystdspec As String
        Dim myfldstd As ESRtFldStd
        Using rdo
            Do While Not rdo.eof
                mytableid = CStr(rdo.fields(0))
                myfldkey = CStr(rdo.fields(1))
                myfieldid = CStr(rdo.fields(2))
                t = m_newall.Item(mytableid)
                fld = t.Fields.Item(myfldkey)
                mystdspec = fld.StdFilterSpec
                ' Only fields that have a standard filter spec take part. Each of their standards
                ' adds its related ids to the same node, so relaflds accumulates across standards.
                If mystdspec.Length <> 0 Then
                    For Each myfldstd In fld.FldStdList
                        XMLStdFilterSpec(myfldstd.StdFilterSpec, valueEle.SelectSingleNode("//Tab[@fieldid='" & myfieldid & "']"))
                    Next
                End If
                rdo.MoveNext()
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Collects related field ids from a filter spec document. These are the Value of each Filter
    ''' with ValueType 7 under Filters (passed through TrimFldValue) and the FldId of each RelaFld
    ''' child. They are comma-joined into the node's relaflds attribute and merged into any list
    ''' already there; when no ids are found the node is not touched.
    ''' </summary>
    Private Sub XMLStdFilterSpec(ByVal stdFilterSpec As String, ByVal fldNode As XmlElement)
        Dim nl As XmlNodeList
        Dim ele As XmlElement
        Dim filterEle As XmlElement
        Dim specRoot As XmlElement
        Dim specDoc As New XmlDocument()
        Dim relaFlds As String = ""
        specDoc.XmlResolver = Nothing
        specDoc.LoadXml(stdFilterSpec)
        specRoot = specDoc.DocumentElement
        filterEle = specRoot.SelectSingleNode("Filters")
        Dim oldFlds As String
        Dim fldId As String
        If Not filterEle Is Nothing Then
            nl = filterEle.SelectNodes("Filter[@ValueType=" & 7 & "]")
            For Each ele In nl
                pubfunc.f_appItemToList(TrimFldValue(ele.GetAttribute("Value")), relaFlds, ",", True)
            Next
        End If
        nl = specRoot.SelectNodes("RelaFld")
        If nl.Count > 0 Then
            For Each ele In nl
                pubfunc.f_appItemToList(ele.GetAttribute("FldId"), relaFlds, ",", True)
            Next
        End If
        If relaFlds.Length > 0 Then
            If fldNode.HasAttribute("relaflds") Then
                oldFlds = fldNode.GetAttribute("relaflds")
                For Each fldId In relaFlds.Split(","c)
                    pubfunc.f_appItemToList(fldId, oldFlds, ",", True)
                Next
                relaFlds = oldFlds
            End If
            fldNode.SetAttribute("relaflds", relaFlds)
        End If
    End Sub

    Private Function TrimFldValue(ByVal fldValue As String) As String
        If fldValue.StartsWith("'") Then
            fldValue = fldValue.Substring(1, fldValue.Length - 2)
        End If
        If fldValue.StartsWith("@") Then
            fldValue = fldValue.Substring(1)
        End If
        Return fldValue
    End Function

    ''' <summary>
    ''' Builds a separate TPList tree with a TempList for the template, followed by CombineList and
    ''' NoticeTmpList when their tables have rows. The root comes from a new XmlDocument but is not
    ''' appended to it. createNewTagInXML uses its OwnerDocument to create every child.
    ''' </summary>
    Private Sub creatXMLDoc(ByRef tpRoot As XmlElement, ByVal rtid As String)
        Dim eleTmpList As XmlElement
        Dim xmldoc As New XmlDocument
        tpRoot = xmldoc.CreateElement("TPList")

        eleTmpList = createNewTagInXML(tpRoot, "TempList")

        '一个TEMPLATE
        addTmpToList(eleTmpList, rtid)
        addTypeDomainListToList(tpRoot, rtid)
        addNoticeTmpListToList(tpRoot, rtid)
    End Sub

    ''' <summary>
    ''' The rows are ordered by rtid, so equal ids are adjacent. A new Template element starts
    ''' whenever the id changes, and each row adds a Name child under the current one. With no rows
    ''' nothing is added.
    ''' </summary>
    Private Sub addTmpToList(ByRef eleTmpList As XmlElement, ByVal rtId As String)
        Dim params As New CLDBCommon.cESParams
        Dim myrds As CLDBCommon.IESRecordset
        myrds = m_DBAccessor.ExecQuery("select rtid, rtname from esrtmain where rtid='" & Replace(rtId, "'", "''") & "' order by rtid", params, Nothing)
        Dim eleTmp As XmlElement
        Dim eleItem As XmlElement
        Dim lastId As String
        Dim thisId As String
        Dim thisValue As String

        Using myrds
            If myrds.eof Then
                Exit Sub
            End If
            lastId = ""
            eleTmp = Nothing
            Do While Not myrds.eof
                thisId = CStr(myrds.fields(0, ""))
                thisValue = CStr(myrds.fields(1, ""))
                If thisId <> lastId Then
                    eleTmp = createNewTagInXML(eleTmpList, "Template", "rtid", thisId)
                    lastId = thisId
                End If
                eleItem = createNewTagInXML(eleTmp, "Name")
                eleItem.InnerText = thisValue
                myrds.MoveNext()
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' A CombineList is added only when the template has combine rows. Each row becomes a Combine
    ''' element with attributes copied from the named columns, using the default given for each
    ''' column, plus a Cells value that PubWeb.CellCombiner builds from row and col.
    ''' </summary>
    Private Sub addTypeDomainListToList(ByRef tpRoot As XmlElement, ByVal rtId As String)
        Dim params As CLDBCommon.cESParams
        Dim myrds As CLDBCommon.IESRecordset
        myrds = m_DBAccessor.ExecQuery("select * from esrtcombine where rtid='" & Replace(rtId, "'", "''") & "'", params, Nothing)
        Dim eleItem As XmlElement
        Dim eleList As XmlElement

        Using myrds
            If myrds.eof Then
                Exit Sub
            End If
            eleList = createNewTagInXML(tpRoot, "CombineList")
            Do While Not myrds.eof
                eleItem = createNewTagInXML(eleList, "Combine")
                With eleItem
                    .SetAttribute("Id", CStr(myrds.fields("id", "")))
                    .SetAttribute("TabId", CStr(myrds.fields("tableid", 0)))
                    .SetAttribute("Name", CStr(myrds.fields("name", "")))
                    .SetAttribute("Caption", CStr(myrds.fields("caption", "")))
                    .SetAttribute("FldId", CStr(myrds.fields("fieldid", 0)))
                    .SetAttribute("Style", CStr(myrds.fields("style", "")))
                    .SetAttribute("Format", CStr(myrds.fields("format", "")))
                    .SetAttribute("Cells", PubWeb.CellCombiner(CInt(myrds.fields("row")), CInt(myrds.fields("col"))))
                End With
                myrds.MoveNext()
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Same pattern for notice templates: a NoticeTmpList is added only when rows exist, and each
    ''' row becomes a NoticeTmp element with its Cells built from row and col.
    ''' </summary>
    Private Sub addNoticeTmpListToList(ByRef tpRoot As XmlElement, ByVal rtId As String)
        Dim params As New CLDBCommon.cESParams
        Dim myrds As CLDBCommon.IESRecordset
        myrds = m_DBAccessor.ExecQuery("select * from noticeRt where rtid='" & Replace(rtId, "'", "''") & "'", params, Nothing)
        Dim eleItem As XmlElement
        Dim eleList As XmlElement

        Using myrds
            If myrds.eof Then
                Exit Sub
            End If
            eleList = createNewTagInXML(tpRoot, "NoticeTmpList")
            Do While Not myrds.eof
                eleItem = createNewTagInXML(eleList, "NoticeTmp")
                With eleItem
                    .SetAttribute("TmpId", CStr(myrds.fields("tmpids", "")))
                    .SetAttribute("TabId", CStr(myrds.fields("tableid", 0)))
                    .SetAttribute("RoleIds", CStr(myrds.fields("roleids", "")))
                    .SetAttribute("FldId", CStr(myrds.fields("fieldid", 0)))
                    .SetAttribute("Caption", CStr(myrds.fields("caption", "")))
                    .SetAttribute("Style", CStr(myrds.fields("style", "")))
                    .SetAttribute("Cells", PubWeb.CellCombiner(CInt(myrds.fields("row")), CInt(myrds.fields("col"))))
                End With
                myrds.MoveNext()
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Creates the child element through the parent's owner document and appends it, then reads
    ''' atts as name/value pairs: atts(0) names the first attribute and atts(1) gives its value. An
    ''' even count is required. With three items, CInt(1.5) rounds to 2 and the loop reads atts(3),
    ''' which does not exist.
    ''' </summary>
    Private Function createNewTagInXML(ByRef parentEle As XmlElement, ByVal tagName As String, ByVal ParamArray atts() As Object) As XmlElement
        Dim i, n As Integer
        Dim doc As XmlDocument = parentEle.OwnerDocument
        Dim newEle As XmlElement = doc.CreateElement(tagName)
        parentEle.AppendChild(newEle)
        n = atts.GetLength(0)
        If n = 0 Then
            Return newEle
        End If
        n = CInt(n / 2)
        With newEle
            For i = 0 To n - 1
                .SetAttribute(CStr(atts(i * 2)), CStr(atts(i * 2 + 1)))
            Next
        End With
        Return newEle
    End Function

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Applies user and task view rules to the tree from dealwithInputs. The user's template ACL
    ''' first sets the print and delete-detail rights. Any failure, including an Err.Raise from the
    ''' ACL check, is recorded as -201 by the handler at the end, and NewBook still builds the
    ''' BaseBook.
    ''' </summary>
    Public Sub ProcView_(ByRef thisBook As BookProp, ByRef tpRoot As XmlElement, ByRef printProp As String, ByRef inputsRoot As XmlElement, ByVal bNoClearDetail As Boolean, ByVal sLockFlds As String, ByVal sHideFlds As String)
        Dim CanInsert As Boolean
        Dim zzCanPrintCase As Boolean
        Dim CanUpdate As Boolean
        Dim zzCanDeleteDetails As Boolean
        Try

            '在处理层判断是否能够打印个案。
            Dim managerA As New UserInfoForm.cACMgr
            Call managerA.Connect(m_conn.m_stateForEsCore3, "", "")
            If Not managerA.UserTmpAcl(m_conn.m_stateForEsCore3.loginInfo.userId, thisBook.RtId, CanInsert, zzCanPrintCase, CanUpdate, zzCanDeleteDetails) Then
                Err.Raise(managerA.ErrNumber, , managerA.ErrDescription)
            End If

            thisBook.canPrintCase = zzCanPrintCase
            thisBook.CanDeleteDetails = zzCanDeleteDetails

            Dim eleRuleHide As XmlElement
            Dim eleDepends As XmlElement
            Dim eleFlds As XmlElement
            Dim eleTmp As XmlElement
            If thisBook.canPrintCase Then

                ' Print permission that the ACL allows is narrowed further. An open work item uses
                ' the task's read or edit print flag, depending on IsReadOnly. A case without a
                ' work item uses the last completed task's read print flag, and keeps the ACL
                ' value when there is no such task.
                If thisBook.WiId <> "" Then
                    Dim myTask As New cWfTask
                    Dim myWt As New cWorkflowRepo
                    Call myWt.Connect(m_conn.m_stateForEsCore3, "", "")
                    myTask = myWt.GetOneTask(thisBook.wftId, False)
                    If myWt.ErrNumber <> 0 Then
                        Throw New Exception(myWt.ErrDescription)
                    End If
                    If thisBook.IsReadOnly Then
                        thisBook.canPrintCase = myTask.PrtReadEnabled
                    Else
                        thisBook.canPrintCase = myTask.PrtEnabled
                    End If
                Else
                    Dim myTask As cWfTask
                    Dim myWt As New cWorkflowRepo
                    Call myWt.Connect(m_conn.m_stateForEsCore3, "", "")
                    myTask = myWt.GetLastCompleteTask(thisBook.RcId)
                    If myWt.ErrNumber <> 0 Then
                        Throw New Exception(myWt.ErrDescription)
                    End If
                    If Not myTask Is Nothing Then
                        thisBook.canPrintCase = myTask.PrtReadEnabled
                    End If
                End If
            End If
            ' Sheet print settings are loaded only while printing is still allowed. An empty
            ' setting leaves printProp as the caller passed it.
            If thisBook.canPrintCase Then
                Dim sheetprop As New ESMetaObj.ESSheetPropRepo
                Call sheetprop.Connect(m_conn.m_stateForEsCore3, "", "")
                Call sheetprop.Init(thisBook.RtId, 0)
                Call sheetprop.Load()

                If Not String.IsNullOrEmpty(sheetprop.Prop()) Then
                    printProp = sheetprop.Prop()
                End If
            End If

            ' RuleHide must exist: setruleHide selects nodes under it, and a missing element makes
            ' it throw into the handler below.
            eleRuleHide = tpRoot.SelectSingleNode("//RuleHide")
            setruleHide(eleRuleHide, sLockFlds, sHideFlds, thisBook.IsReadOnly, thisBook.bWiIsReadOnly)

            eleDepends = tpRoot.SelectSingleNode("//Depends")
            If Not eleDepends Is Nothing Then
                setDependfldstoBtn(eleRuleHide, eleDepends)
            End If

            eleFlds = tpRoot.SelectSingleNode("//DeteailTabButtons")
            eleTmp = tpRoot.SelectSingleNode("//DetailTabs")
            If Not eleFlds Is Nothing Then
                setDeteailTabButtons(eleFlds, eleTmp)
            End If

            ' Mandatory-rule flags are applied only to editable books, after the lock and hide
            ' pass.
            If Not thisBook.IsReadOnly Then
                Dim eleRuleMustDo As XmlElement
                eleRuleMustDo = tpRoot.SelectSingleNode("//RuleMustDo")
                setRuleMustDo(eleRuleMustDo, eleRuleHide)
            End If

            ' Replaces inputsRoot with a new Rules element from its own document. It is not
            ' attached to tpRoot.
            mydealwithRule(inputsRoot)

            'qry need inputs

            thisBook.LinkFlds = getLinkFlds()
        Catch ex As Exception
            Call RaiseErr(-201, ex.Message)
        End Try
    End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Returns the ids of fields with a nonzero LinkType, separated by semicolons and visited in
    ''' table and field index order. The result is empty when there are none.
    ''' </summary>
    Private Function getLinkFlds() As String
        Dim fld As ESMetaObj.ESRtField
        Dim s As String = ""
        Dim t As ESMetaObj.ESRtTable
        Dim tbIndex As Integer
        Dim fldIndex As Integer

        For tbIndex = 0 To m_newall.Count - 1
            t = m_newall.Item(tbIndex)
            For fldIndex = 0 To t.Fields.Count - 1
                fld = t.Fields.Item(fldIndex)
                If fld.LinkType <> 0 Then
                    inc.pubfunc.f_appItemToList(fld.Id, s, ";", False)
                End If
            Next fldIndex
        Next tbIndex
        Return s
    End Function
#End If
    ''' <summary>
    ''' Sets OnlyView on Fld nodes in three passes. A read-only work item turns every value of 0 or
    ''' more into -1. In an editable book the lockflds value, matched whole against FldId, becomes
    ''' -1. Each hidden field then becomes -3, so hiding wins over locking.
    ''' </summary>
    Private Sub setruleHide(ByRef ruleRoot As XmlElement, ByVal lockflds As String, ByVal hideflds As String, ByVal isReadOnly As Boolean, Optional ByVal IsWiReadOnly As Boolean = False)

        Dim flds() As String
        Dim prompt As String = "select *"
        Dim i As Integer
        Dim node As XmlElement
        Dim nl As System.Xml.XmlNodeList

        If IsWiReadOnly Then
            For Each node In ruleRoot.SelectNodes("//Fld[@OnlyView>=0]")
                node.SetAttribute("OnlyView", -1)
            Next
        End If
        If Not isReadOnly And (Not lockflds Is Nothing AndAlso lockflds.Length > 0) Then
            nl = ruleRoot.SelectNodes("//Fld[@FldId='" + lockflds + "']")
            For Each node In nl
                node.SetAttribute("OnlyView", -1)
            Next
        End If
        '处理隐藏的属性
        If Not hideflds Is Nothing AndAlso hideflds.Length > 0 Then

            ' Each entry of hideflds is separated by ";" and its text after the first "_" is the
            ' field id, so "3_27;4_30" hides FldId 27 and 30. An entry without "_" is used whole,
            ' because IndexOf returns -1 and Substring(0) keeps everything.
            flds = hideflds.Split(";")
            If flds.Length > 0 Then
                For i = 0 To flds.Length - 1
                    If flds(i).Length > 0 Then
                        prompt = flds(i).Substring(flds(i).IndexOf("_") + 1)
                        nl = ruleRoot.SelectNodes("//Fld[@FldId='" & prompt & "']")
                        For Each node In nl
                            node.SetAttribute("OnlyView", -3)
                        Next
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' For each Depend child, copies its DependId onto every direct Fld child of RuleHide whose
    ''' FldId appears in the comma-separated sourceid. Ids without a matching Fld are skipped. A
    ''' field named by several Depend entries keeps the DependId of the last one.
    ''' </summary>
    Private Sub setDependfldstoBtn(ByRef eleruleHide As XmlElement, ByRef eleDepends As XmlElement)
        If eleDepends Is Nothing Then Exit Sub
        Dim fldIds() As String
        Dim i As Integer
        Dim ubounds As Integer
        Dim dependNode As XmlElement
        Dim dependNodes As System.Xml.XmlNodeList
        Dim fldNode As XmlElement
        Dim soureids As String
        Dim dependids As String = ""

        dependNodes = eleDepends.SelectNodes("Depend")

        For Each dependNode In dependNodes
            dependids = dependNode.Attributes("DependId").Value
            soureids = dependNode.GetAttribute("sourceid")
            fldIds = soureids.Split(",")
            ubounds = UBound(fldIds)
            For i = 0 To ubounds
                fldNode = eleruleHide.SelectSingleNode("Fld[@FldId='" & fldIds(i) & "']")
                If Not fldNode Is Nothing Then
                    fldNode.SetAttribute("DependId", dependids)
                End If
            Next
        Next
    End Sub

    Private Sub setDeteailTabButtons(ByVal eleFlds As XmlElement, ByVal eletemp As XmlElement)
    End Sub

    ''' <summary>
    ''' For each Fld under RuleMustDo, writes its RuleFlag onto the Fld found for each
    ''' comma-separated id in FldIds. The path starts with "//", so the search is not limited to
    ''' RuleHide's own children.
    ''' </summary>
    Private Sub setRuleMustDo(ByRef eleRuleMustDo As XmlElement, ByRef eleruleHide As XmlElement)
        Dim fldIds
        Dim i As Integer
        Dim ubounds As Integer
        Dim eles As System.Xml.XmlNodeList
        Dim fldNode As XmlElement
        Dim ele As XmlElement
        Dim soureids As String
        Dim flag As String = ""
        If eleRuleMustDo Is Nothing Then Exit Sub

        eles = eleRuleMustDo.SelectNodes("Fld")
        For Each ele In eles
            flag = ele.Attributes("RuleFlag").Value
            soureids = ele.GetAttribute("FldIds")
            fldIds = soureids.Split(",")
            ubounds = UBound(fldIds)
            For i = 0 To ubounds
                fldNode = eleruleHide.SelectSingleNode("//Fld[@FldId='" & fldIds(i) & "']")
                fldNode.SetAttribute("RuleFlag", flag)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Builds a new Rules element containing, for each query rule that has input variables, a Rule
    ''' element with one InputVar per comma-separated "fieldId#value" item. "12#abc,15#" gives field
    ''' 12 with value "abc" and field 15 with an empty value. Only the first "#" splits an item, so
    ''' "12#a#b" gives the value "a#b".
    ''' </summary>
    Private Sub mydealwithRule(ByRef eleRulesRoot As XmlElement)

        Dim arystr() As String
        Dim n As Integer
        Dim m As Integer
        Dim ubounds As Integer
        Dim eleInputsRoot As XmlElement
        Dim eleFldVar As XmlElement
        Dim rr As cRuleQry
        Dim ruleagent As cRuleAgent
        Dim doc As XmlDocument
        Dim p_intjh As Integer
        Dim v As String
        Dim fldid As String
        Dim fldValue As String
        Dim str As String = ""

        doc = New XmlDocument()
        eleRulesRoot = doc.CreateElement("Rules")
        ruleagent = New cRuleAgent

        For n = 0 To m_QueryRules.Count - 1
            rr = m_QueryRules.Item(n)

            v = ruleagent.getInputVar(rr.RuleSpec)
            If v <> "" Then
                eleInputsRoot = doc.CreateElement("Rule")
                eleRulesRoot.AppendChild(eleInputsRoot)

                eleInputsRoot.SetAttribute("RuleId", rr.RuleId)
                eleInputsRoot.SetAttribute("RuleName", rr.RuleName)

                arystr = Split(v, ",")
                ubounds = UBound(arystr)
                For m = 0 To ubounds
                    eleFldVar = doc.CreateElement("InputVar")
                    p_intjh = arystr(m).IndexOf("#")
                    fldid = arystr(m).Substring(0, p_intjh)
                    fldValue = arystr(m).Substring(p_intjh + 1)

                    eleFldVar.SetAttribute("fieldId", fldid)
                    eleFldVar.SetAttribute("fieldValue", fldValue)
                    eleInputsRoot.AppendChild(eleFldVar)
                Next
            End If
        Next n
    End Sub

    Private Function CanDoQry() As Boolean
        Return True
    End Function

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Fills maMenus for this book. Read-only books get the common buttons plus the OK and redo
    ''' entries where editing or redoing is not allowed. Editable books get save entries; query-only
    ''' books get the common set with bbtnOK marked displaynone; others get work-item or management
    ''' entries. The print and flow-tracking entries follow for every book.
    ''' </summary>
    Public Sub dealMenu(ByVal thisBook As BookProp)
        If thisBook.IsReadOnly Then
            SetCommonMenu()
            If Not thisBook.bCaseEdit Then
                maMenus.Add("txtbtnOK", res.ResourceManager.GetString("S00478"))
            End If
            If Not thisBook.bCaseRedo Then
                maMenus.Add("txtbtnReDo", res.ResourceManager.GetString("S00477"))
            End If
            If thisBook.hasRulesManual Then
                If maMenus.ContainsKey("ruleMenu") Then
                    maMenus.Item("ruleMenu") = "displayExec"
                End If
            End If
        Else
            maMenus.Add("bbtnOK", res.ResourceManager.GetString("S00400")) '存草稿，可以重新编辑
            maMenus.Add("bbtnSaveAndClose", res.ResourceManager.GetString("S00401")) '提交，直接关闭

            If thisBook.QryOnly Then '仅由查询入口新建个案时
                Call SetCommonMenu()
                If maMenus.ContainsKey("bbtnOK") Then
                    maMenus.Item("bbtnOK") = "displaynone" '强制个案可编辑情况下是只读模式
                End If
            Else
                maMenus.Add("txtbtnOK", res.ResourceManager.GetString("S00188")) '新增或者修改个案时的操作菜单

                If thisBook.WiId <> "" Then
                    If thisBook.CanSaveTempWi = False Or thisBook.NoTempSave Then
                        maMenus.Add("btndoSave", res.ResourceManager.GetString("S0007")) 'tmpsave "暂存"
                    End If
                    If thisBook.CanUntreadWI = False Then '退回
                        maMenus.Add("bbtnBackToBegin", res.ResourceManager.GetString("S00498")) 'unread
                    End If
                Else
                    maMenus.Add("btnMgt", res.ResourceManager.GetString("S00005"))
                    maMenus.Add("btnBrowse", res.ResourceManager.GetString("S00497"))
                End If
            End If

            If thisBook.hasRulesManual Then
                If maMenus.ContainsKey("ruleMenu") Then
                    maMenus.Item("ruleMenu") = "displayExec"
                End If
            Else
                If maMenus.ContainsKey("ruleMenu") Then
                    maMenus.Item("ruleMenu") = "hide"
                Else
                    maMenus.Add("ruleMenu", "Hide")
                End If
            End If

        End If

        ' And binds tighter than Or. The three print-related entries are therefore added whenever
        ' canPrintCase is False, or when NoSaveNoPrint and (IsNew Or isFirst) hold together.
        If Not thisBook.canPrintCase Or m_Tmp.Prop.NoSaveNoPrint And (thisBook.IsNew Or thisBook.isFirst) Then
            'Prop.NoSaveNoPrint这个属性就是“只有表单第一次保存的时候才能够打印得设置”
            maMenus.Add("btnTable", res.ResourceManager.GetString("S00738")) '表库
            maMenus.Add("bbtnNewPrint", res.ResourceManager.GetString("S0003")) '新增打印
            maMenus.Add("bbtnPrint", res.ResourceManager.GetString("S00748")) '打印
        End If

        ' Flow tracking is added when the book has neither a work item nor an opened work item, or
        ' when the user may not watch the process.
        If (thisBook.WiId = "" AndAlso thisBook.OpenWiId = "") OrElse Not thisBook.CanWatchWfProc Then
            maMenus.Add("btnWatchFlow", res.ResourceManager.GetString("S00726")) '跟踪流程
        End If

        ' Replaces the cached table metadata with a fresh load. Its count drives the check below.
        m_newall = New ESMetaObj.ESRtTables
        Dim myall As New ESRtTableRepo()
        Call myall.Connect(m_conn.m_stateForEsCore3, "", m_conn.localDBKey)
        m_newall = myall.GetAll_Local(thisBook.RtId, CLDBCommon.DBHelper.CreateDba2Local(m_conn.localDBKey, ""))

        '表单辅助工具特殊处理 
        If m_newall.Count = 0 AndAlso maMenus.ContainsValue("displaynone") Then
            ' For a template without tables that already has a displaynone entry, bbtnOK is set to
            ' "hide", unless bbtnOK is itself the displaynone entry, in which case the template
            ' tool button is added instead.
            If maMenus("bbtnOK") <> "displaynone" Then
                maMenus("bbtnOK") = "hide"
            Else
                maMenus.Add("bbtnTplTool", "displayExec")
            End If
        End If
    End Sub
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Adds one rule button to maRuleMenus. A duplicate name throws.
    ''' </summary>
    Public Sub dealRuleMenu(ByVal btnName As String, ByVal sText As String)
        maRuleMenus.Add(btnName, sText)
    End Sub
#End If

    ''' <summary>
    ''' Adds the five common buttons. The read-only and query-only paths of dealMenu each call this,
    ''' and each dealMenu call takes only one of those paths.
    ''' </summary>
    Private Sub SetCommonMenu()
        maMenus.Add("bbtnQryData", res.ResourceManager.GetString("S0004")) '查询
        maMenus.Add("btnHelp", res.ResourceManager.GetString("S0080")) '帮助
        maMenus.Add("bbtnExit", res.ResourceManager.GetString("S0005")) '退出
        maMenus.Add("btnVer", res.ResourceManager.GetString("S00756")) '历史版本
        maMenus.Add("txtruleMenu", res.ResourceManager.GetString("S00759")) '业务执行
    End Sub

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Copies NoClear fields from the previous case (sLastKK) into the new case (kk) within one
    ''' transaction, and records every such field per table in changedFlds. Any failure rolls back
    ''' every table's changes without being recorded, and the function returns True in every case.
    ''' </summary>
    Public Function noClear(ByVal sLastKK As String, ByVal kk As String, ByRef bNoClearDetail As Boolean, ByRef changedFlds As String) As Boolean
        Dim i As Integer
        Dim flds() As String '
        Dim nf As Integer
        Dim record As CLDBCommon.IESRecordset
        Dim updSql As String
        Dim resultV As String = ""
        Dim rdFlds As String = "" '记录变化的字段用于truncate
        Dim whereStr As String
        Dim fldName As String
        '用于返回需要写的正确的sizeflds
        Dim ChangedDict As New Dictionary(Of String, String)
        Dim params As New CLDBCommon.cESParams
        Dim thisFldObj As ESMetaObj.ESRtField

        '对于clientAdd进来的客户端Changed域，首先进行拆分
        If Len(changedFlds) > 0 Then
            ' Each incoming CrLf line is split at commas into a table key (first item) and a value
            ' (second item), so "T1,fld_5" maps T1 to fld_5. A repeated table key would make Add
            ' throw.
            flds = Split(changedFlds, vbCrLf)
            For i = 0 To flds.Length - 1
                ChangedDict.Add(Split(flds(i), ",")(0), Split(flds(i), ",")(1))
            Next
        End If

        Dim arrFlds() As String
        Dim thistable As ESMetaObj.ESRtTable
        Dim lnFld As Integer
        Dim fldIndex As Integer

        Try
            m_DBAccessor.BeginTrans()
            Dim ff As String = ",,"
            ' ",," splits into three empty strings, one slot for each HeadMark value 0 to 2. The
            ' array is reset again for every table, so field groups from one table do not carry
            ' into the next.
            arrFlds = ff.Split(",")
            For Each thistable In m_newall
                resultV = ""
                rdFlds = ""
                arrFlds = ff.Split(",")
                lnFld = thistable.Fields.Count

                ' The table name is the fixed prefix followed by the table Id, so Id 8 gives
                ' "esrttid398". The same string is the key in ChangedDict.
                whereStr = "esrttid39" & CStr(thistable.Id)
                For fldIndex = 0 To lnFld - 1
                    thisFldObj = thistable.Fields.Item(fldIndex)
                    If thisFldObj.NoClear Then
                        fldName = "fld_" & CStr(thisFldObj.Id)

                        ' For dynamic tables the value is copied in SQL from the old case's row to
                        ' the new one, and only when the old value is not empty.
                        If thistable.Style = CESEnum_TabStyle.dynamic Then
                            updSql = "Select " & fldName & " From " & whereStr & " Where kk='" & Replace(sLastKK, "'", "''") & "'"

                            record = m_DBAccessor.ExecQuery(updSql, params, Nothing)
                            Using record
                                If CStr(record.fields(0, "")) <> "" Then
                                    updSql = "Update @tableControlName Set @clmControName=(Select @clmControName From @tableControlName Where kk='@kkold') Where kk='@kknew'"
                                    updSql = Replace(updSql, "@tableControlName", whereStr)
                                    updSql = Replace(updSql, "@clmControName", fldName)
                                    updSql = Replace(updSql, "@kkold", Replace(sLastKK, "'", "''"))
                                    updSql = Replace(updSql, "@kknew", Replace(kk, "'", "''"))
                                    m_DBAccessor.ExecSql(updSql, params, Nothing, False, Nothing)
                                End If
                            End Using
                        End If
                        ' Every NoClear field, whatever the table style, is listed tab-separated
                        ' in resultV and comma-separated in rdFlds, and rdFlds then feeds
                        ' ChangedDict. Hand-style fields are also grouped by HeadMark for their
                        ' numbered tables.
                        PubWeb.f_appItemToList(fldName, resultV, vbTab, True)
                        PubWeb.f_appItemToList(fldName, rdFlds, ",", True)
                        'hand没有复制
                        If thistable.Style = CESEnum_TabStyle.hand Then
                            PubWeb.f_appItemToList(fldName, arrFlds(thisFldObj.HeadMark), ",", True)
                        End If
                    End If
                    thisFldObj = Nothing
                Next fldIndex

                If thistable.Style <> CESEnum_TabStyle.dynamic And Len(resultV) > 0 Then
                    ' A non-dynamic table with NoClear fields sets bNoClearDetail, which NewBook
                    ' uses when building BaseBook.
                    bNoClearDetail = True
                    Dim lnbeginI As Integer
                    ' Hand-style tables loop over three numbered tables, _0 to _2, each taking its
                    ' own HeadMark group from arrFlds. Other tables run once with nf = 0, using
                    ' the plain table name and the whole resultV list.
                    lnbeginI = IIf(thistable.Style = CESEnum_TabStyle.hand, 2, 0)
                    For nf = 0 To lnbeginI
                        If thistable.Style = CESEnum_TabStyle.hand Then
                            resultV = arrFlds(nf)
                            whereStr = "esrttid39" & CStr(thistable.Id) & "_" & nf.ToString
                        End If
                        If Not String.IsNullOrEmpty(resultV) Then
                            resultV = vbTab & resultV
                            If (thistable.Style = CESEnum_TabStyle.hand) And nf = 0 Then
                                resultV = "&nbsp" & resultV
                            End If
                            updSql = "Update @subtnm SET @subfldn=''Where @subfldn is not null And (@subkok=''old_kk'' or @subknw=''new_kk'' )"
                            updSql = Replace(updSql, "@subtnm", whereStr)
                            updSql = Replace(updSql, "@subfldn", resultV)
                            updSql = Replace(updSql, "@subkok", Replace(sLastKK, "'", "''"))
                            updSql = Replace(updSql, "@subknw", Replace(kk, "'", "''"))
                            m_DBAccessor.ExecSql(updSql, params, Nothing, False, Nothing)
                        End If
                    Next nf
                    ' Restores the base table name after the numbered-table loop, so ChangedDict
                    ' is keyed by the base table for hand-style tables as well.
                    whereStr = "esrttid39" & CStr(thistable.Id)

                End If
                If Len(rdFlds) > 0 Then
                    '合并chgflds
                    If ChangedDict.ContainsKey(whereStr) Then
                        ' An existing entry for the table is merged with the new field list, and
                        ' new tables are added.
                        Dim tofoundStr As String = ChangedDict(whereStr)
                        PubWeb.f_mergeSet(tofoundStr, rdFlds, ",")
                        ChangedDict(whereStr) = tofoundStr
                    Else
                        ChangedDict.Add(whereStr, rdFlds)
                    End If
                End If
            Next thistable

            m_DBAccessor.CommitTrans()
        Catch ex As Exception
            ' Rolls back every table's copy. changedFlds is still rebuilt below from the entries
            ' collected so far.
            m_DBAccessor.RollbackTrans()
        End Try

        '对于clientAdd进来的客户端Changed域，首先进行拆分,现在拼接起来
        If ChangedDict.Count > 0 Then
            changedFlds = PubWeb.joinHash(ChangedDict, ",", vbTab, True)
        End If
        Return True
    End Function
#End If

    ''' <summary>
    ''' Writes transferred values into the case identified by tranKK. transHash maps a field
    ''' reference, either an id or a name and optionally of the form "parent_child", to an ArrayList
    ''' of row values. All writes share one transaction, which on failure is rolled back only if
    ''' BeginTrans reported success.
    ''' </summary>
    Private Sub trandealwithRuleClear(ByVal transHash As Hashtable, ByRef changedFlds As String, ByVal tranKK As String)
        Dim words() As String '
        Dim dbCon As Boolean
        Dim thisFld As ESRtField
        Dim td As New ESRtTable()
        Dim transKeyId_n_FldId As Dictionary(Of String, String)
        Dim SrcChgFlds As New Dictionary(Of String, String)
        transKeyId_n_FldId = New Dictionary(Of String, String)
        Dim tableIndex, endI As Integer

        Dim transKey, thisFieldID, sql, validFldIdstr, tofoundStr, thiskeyid As String
        Dim wordsFlds() As String
        Dim upstr As CLDBCommon.cESParams
        Dim keyI As IEnumerator
        Dim ltk, tkx, copyRowNoNow, ubk3 As Integer
        Dim insValues, insFlds, thisTableLayout As String
        Dim testObj As Object

        '存在的就继续往下复时，失败了就退出并回滚
        If Len(changedFlds) > 0 Then
            ' changedFlds is parsed the same way as in noClear: the first comma item of each CrLf
            ' line is the table key and the second is its value.
            words = Split(changedFlds, vbCrLf)
            For tableIndex = 0 To UBound(words)
                SrcChgFlds.Add(Split(words(tableIndex), ",")(0), Split(words(tableIndex), ",")(1))
            Next
        End If

        endI = transHash.Count
        dbCon = False
        Try
            ' dbCon records whether a transaction was started, and every commit or rollback below
            ' depends on it.
            dbCon = m_DBAccessor.BeginTrans()
            keyI = transHash.Keys.GetEnumerator
            upstr = New CLDBCommon.cESParams

            While keyI.MoveNext
                transKey = CStr(keyI.Current)
                If transKey = "" Then
                Else
                    ' GetFldObj also sets td to the field's table, which selects the table name
                    ' and the write path below.
                    thisFld = GetFldObj(transKey, m_newall, td)

                    testObj = CType(transHash.Item(transKey), System.Collections.ArrayList).Item(0)
                    thiskeyid = "esrttid39" & CStr(td.Id)
                    thisFieldID = "fld_" & CStr(thisFld.Id)

                    ' Dynamic tables get an UPDATE of the case's row with the first list value,
                    ' skipped when that value is empty. Fields of other tables are grouped per
                    ' table name for the inserts below.
                    If td.Style = CESEnum_TabStyle.dynamic Then
                        If CStr(testObj) <> "" Then
                            sql = "update " & thiskeyid & " set " & thisFieldID & "='" & Replace(CStr(testObj), "'", "''") & "' where KK='" & Replace(tranKK, "'", "''") & "'; "
                            m_DBAccessor.ExecSql(sql, upstr, Nothing, False, Nothing)
                        End If
                    ElseIf transKeyId_n_FldId.ContainsKey(thiskeyid) Then
                        transKeyId_n_FldId(thiskeyid) = transKeyId_n_FldId(thiskeyid) & "," & transKey
                    Else
                        transKeyId_n_FldId.Add(thiskeyid, transKey)
                    End If

                    ''添加钩子
                    validFldIdstr = thiskeyid
                    ' Every transferred field is added to the changed list of its table, whatever
                    ' the table style.
                    If SrcChgFlds.ContainsKey(validFldIdstr) Then
                        tofoundStr = SrcChgFlds(validFldIdstr)
                        pubfunc.f_appItemToList(thisFieldID, tofoundStr, ",", True)
                        SrcChgFlds(validFldIdstr) = tofoundStr
                    Else
                        SrcChgFlds.Add(validFldIdstr, thisFieldID)
                    End If
                End If
            End While

            If SrcChgFlds.Count > 0 Then
                ' changedFlds is rebuilt before any insert runs, so it already holds the
                ' transferred fields even if a later insert fails.
                changedFlds = PubWeb.joinHash(SrcChgFlds, ",", vbTab, True)
            End If

            'No Hook's are involved
            If transKeyId_n_FldId.Count = 0 Then
                ' With no grouped fields only the dynamic updates exist, so the transaction is
                ' committed here.
                If dbCon Then m_DBAccessor.CommitTrans()
                Exit Sub
            End If

            endI = transKeyId_n_FldId.Count

            For Each tkey As String In transKeyId_n_FldId.Keys
                insFlds = ""
                insValues = ""
                thisTableLayout = tkey
                td = m_newall.Item(thisTableLayout)

                wordsFlds = Split(transKeyId_n_FldId(tkey), ",")
                ubk3 = UBound(wordsFlds)
                ' The row count comes from the value list of the table's first field, so the other
                ' fields of that table need at least as many values.
                ltk = CType(transHash(wordsFlds(0)), System.Collections.ArrayList).Count

                For tkx = 0 To ubk3
                    transKey = wordsFlds(tkx)
                    thisFld = GetFldObj(transKey, m_newall, td)
                    If tkx = 0 Then
                        insFlds = "kk,rowno"
                        If td.Style = CESEnum_TabStyle.hand Then
                            insFlds &= ",head"
                        End If
                    End If
                    insFlds = insFlds & ",fld_" & CStr(thisFld.Id)
                Next

                ' One INSERT per row, with rowno running from 1 to ltk. For two fields with three
                ' values each in a hand-style table, this gives three rows of kk, rowno, head 0
                ' and the two field values.
                For copyRowNoNow = 1 To ltk
                    For tkx = 0 To ubk3
                        transKey = wordsFlds(tkx)
                        thisFld = GetFldObj(transKey, m_newall, td)
                        If tkx = 0 Then
                            insValues = "'" & Replace(tranKK, "'", "''") & "'," & CStr(copyRowNoNow)
                            If td.Style = CESEnum_TabStyle.hand Then
                                insValues &= ",0"
                            End If
                        End If
                        testObj = CType(transHash(transKey), System.Collections.ArrayList)(copyRowNoNow - 1)
                        insValues = insValues & ",'" & Replace(CStr(testObj), "'", "''") & "'"
                    Next
                    sql = "insert into @tblnm (@fldnms) values (@fldvals)"
                    sql = Replace(sql, "@tblnm", thisTableLayout)
                    sql = Replace(sql, "@fldnms", insFlds)
                    sql = Replace(sql, "@fldvals", insValues)
                    m_DBAccessor.ExecSql(sql, upstr, Nothing, False, Nothing)
                Next copyRowNoNow
            Next
            If dbCon Then m_DBAccessor.CommitTrans()
        Catch Exp As Exception
            ' Errors are recorded after rollback, and NewBook carries on opening the case.
            If dbCon Then m_DBAccessor.RollbackTrans()
            Call RaiseErr(-201, Exp.Message)
        End Try

    End Sub

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Looks up a field by id when the name part is numeric, otherwise by Name. With an underscore,
    ''' the second "_"-separated part is searched, so "5_27" finds id 27 and "Parent_Amount" finds
    ''' the name "Amount". The first match in table order wins. When nothing matches, Nothing is
    ''' returned and tab is left unchanged.
    ''' </summary>
    Public Function GetFldObj(ByVal FldName As String, ByVal tabs As ESMetaObj.ESRtTables, ByRef tab As ESMetaObj.ESRtTable) As ESMetaObj.ESRtField
        Dim fatherFld As String = ""
        Dim ff As Boolean = False
        Dim tabIdx, fldIdx As Integer
        Dim f_tab As ESMetaObj.ESRtTable
        Dim f_fld As ESMetaObj.ESRtField
        Dim thisFldName As String
        If InStr(FldName, "_") > 0 Then
            ff = True
            fatherFld = Split(FldName, "_")(0)
            thisFldName = Split(FldName, "_")(1)
        Else
            thisFldName = FldName
        End If
        f_tab = Nothing
        f_fld = Nothing
        For tabIdx = 0 To tabs.Count - 1
            For fldIdx = 0 To tabs(tabIdx).Fields.Count - 1
                If IsNumeric(thisFldName) Then
                    If tabs(tabIdx).Fields(fldIdx).Id = CDbl(thisFldName) Then
                        f_tab = tabs(tabIdx)
                        f_fld = tabs(tabIdx).Fields(fldIdx)
                        Exit For
                    End If
                Else
                    If tabs(tabIdx).Fields(fldIdx).Name = thisFldName Then
                        f_tab = tabs(tabIdx)
                        f_fld = tabs(tabIdx).Fields(fldIdx)
                        Exit For
                    End If
                End If
            Next fldIdx
            If Not f_tab Is Nothing Then Exit For
        Next tabIdx
        If f_fld Is Nothing Then Return Nothing
        tab = f_tab
        Return f_fld
    End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Clears clientHash, then records tree parameters for each Fld under tsNode whose edtstyle is
    ''' 2, 3 or 4. Dynamic-style fields are resolved through their parent's tableId and their own
    ''' fieldid. Each of their standards first merges its related ids into relaflds, then each
    ''' standard name is passed to calTreePara, and stdname ends up holding the last one.
    ''' </summary>
    Public Sub GetTreeInfo(ByRef clientHash As Hashtable, ByRef tpRoot As XmlElement, ByRef tsNode As XmlElement)
        clientHash.Clear()

        Dim nl As XmlNodeList
        nl = tsNode.SelectNodes(".//Fld[@edtstyle=" & 2 & " or @edtstyle=" & 3 & " or @edtstyle=" & 4 & "]")

        If nl.Count = 0 Then Exit Sub

        Dim i As Integer
        Dim f As ESMetaObj.ESRtField
        Dim fldNode As XmlElement
        Dim fStyle As editStyle
        Dim fFldStds As ESMetaObj.ESRtFldStds
        Dim myfield As ES.Field

        For Each fldNode In nl
            fStyle = CInt(fldNode.GetAttribute("edtstyle"))
            myfield = New ES.Field(fldNode)
            If fStyle = editStyle.dynamic Then
                Dim myTable As ESMetaObj.ESRtTable
                myTable = m_newall.Item(fldNode.ParentNode.Attributes.Item("tableId").Value)
                f = myTable.Fields.Item(fldNode.GetAttribute("fieldid"))
                fFldStds = f.FldStdList
                For i = 0 To fFldStds.Count - 1
                    Dim fldStd As ESMetaObj.ESRtFldStd
                    fldStd = fFldStds.Item(i)
                    If Not String.IsNullOrEmpty(fldStd.StdFilterSpec) Then
                        XMLStdFilterSpec(fldStd.StdFilterSpec, fldNode)
                    End If
                    fldStd = Nothing
                Next i
                For i = 0 To fFldStds.Count - 1
                    Dim fldStd As ESMetaObj.ESRtFldStd
                    fldStd = fFldStds.Item(i)
                    fldNode.SetAttribute("stdname", fldStd.StdName)
                    fldStd = Nothing
                    Call calTreePara(myfield, clientHash, tpRoot, fFldStds.Item(i).StdName)
                Next i
            Else
                Call calTreePara(myfield, clientHash, tpRoot)
            End If

        Next
    End Sub
#End If
    ''' <summary>
    ''' Fields without a tree are skipped. Otherwise one entry is added to clientHash("treeinfo"),
    ''' which is created on first use. The key is the tree, an underscore and the fieldId, and the
    ''' value is an ArrayList of the fieldId and the coordinate lines.
    ''' </summary>
    Private Sub calTreePara(ByRef myField As ES.Field, ByRef clientHash As Hashtable, ByRef tpRoot As XmlElement, Optional ByVal specStdName As String = "")
        '对于特殊字段，需要获取特殊的数据连接
        If myField.tree Is Nothing Then Exit Sub

        If clientHash.ContainsKey("treeinfo") = False Then
            clientHash.Add("treeinfo", New Hashtable())
        End If

        Dim treeInfo As Hashtable = clientHash("treeinfo")

        ' An existing key is left as it is, so for a field with several standards the first one
        ' processed decides the entry.
        If treeInfo.ContainsKey(myField.tree & "_" & myField.fieldId) Then
            Exit Sub
        End If

        Dim tpara As String = myField.tpara
        Dim ttpra As String = ""
        If Not tpara Is Nothing Then
            Dim tparaFields() As String
            Dim i As String
            Dim myTpField As ES.Field
            Dim myESRtField As ESRtField
            Dim thisTable As ESRtTable
            Dim thisStd As ESRtFldStd
            Dim isStdnomatch As Boolean
            tparaFields = tpara.Split(",")

            ' Each comma-separated tpara id becomes one coordinate line, and the lines are joined
            ' by CrLf.
            For Each i In tparaFields
                myTpField = New ES.Field(tpRoot, i)
                If ttpra.Length > 0 Then
                    ttpra = ttpra & vbCrLf
                End If
                isStdnomatch = False
                For Each thisTable In m_newall
                    myESRtField = thisTable.Fields.Item("fld_" & myTpField.fieldId)
                    ' The first standard is used when no name is given, otherwise the standard
                    ' with that name. Every table holding the field is checked and the last match
                    ' decides.
                    If Not myESRtField Is Nothing AndAlso myESRtField.FldStdList.Count > 0 Then
                        If specStdName = "" Then
                            isStdnomatch = myESRtField.FldStdList(0).FilterNoMatch
                        Else
                            For Each thisStd In myESRtField.FldStdList
                                If thisStd.StdName = specStdName Then
                                    isStdnomatch = thisStd.FilterNoMatch
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next
                ' A FilterNoMatch standard passes -1 to coordinatesEx in place of the tree field's
                ' tabId.
                ttpra = ttpra & myTpField.coordinatesEx(CInt(IIf(isStdnomatch, -1, myField.tabId)))
            Next i
        End If

        Dim arylst As New ArrayList(2)
        arylst.Add(myField.fieldId)
        arylst.Add(ttpra)
        treeInfo.Add(myField.tree & "_" & myField.fieldId, arylst)
        clientHash.Item("treeinfo") = treeInfo
    End Sub

End Class

End Namespace
