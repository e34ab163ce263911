' Builds everything a web client needs to open a case form and sends it back directly. NewBook
' opens an existing case or creates a new one through m_oEmNew, then loads the template, its
' tables and its rules once through TmpInstance_. It can copy kept or transferred values into the
' new case's tables (noClear, TransData), assembles the template XML (MakeTpRoot_) and adjusts it
' for permissions, locked and hidden fields, styles and rule inputs (ProcView_). The result is
' wrapped in a BaseBook. Failures are recorded in errNumber and errDesc instead of being thrown to
' callers, and dealMenu then turns the BookProp flags that were filled along the way into button
' states in maMenus.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports ESCal3
Imports ESCalCln10
Imports CLDBCommon
Imports ESDm
Imports ESBaseConst
Imports ESCore
Imports ESBaseControls
Imports ESBaseTypes

Namespace ESWeb10.ESWeb10
Partial Public Class WebBook
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' 用于web的
    ' 由于ocx与aspx之间数据传输困难，因此ws不再保留ocx所使用的系列函数，如处理对newbook、buildbook等函数的支持，
    ' 直接返回所需的客户端数据
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''' 

    Public errNumber As Integer
    ''' <summary>
    ''' errNumber and errDesc hold the last failure recorded by pushErr_; NewBook clears both on
    ''' entry, so callers read them right after a call that returned Nothing.
    ''' </summary>
    Public errDesc As String
    Public WorkDir As String
    ''' <summary>
    ''' Button states keyed by button name, with values "hidden", "show" or "disable". Entries are
    ''' inserted with Hashtable.Add, which throws on an existing key, so dealMenu fills this table
    ''' once per instance.
    ''' </summary>
    Public maMenus As System.Collections.Hashtable = New System.Collections.Hashtable
    ''' <summary>
    ''' Rule-menu captions keyed by button name, filled only through dealRuleMenu.
    ''' </summary>
    Public maRuleMenus As System.Collections.Hashtable = New System.Collections.Hashtable

    ''' <summary>
    ''' Connection state passed to the constructor; its localDBKey and m_stateForEsCore3 are used to
    ''' connect every repository created in this class.
    ''' </summary>
    Private thisConn As connInfo
    ''' <summary>
    ''' Local database accessor created in connESM_; all raw SQL here (noClear, TransData, tree and
    ''' record queries) runs through it.
    ''' </summary>
    Private m_oDba As CLDBCommon.IDBAccessor
    Private m_oEmNew As cESM = New cESM

    '-- 模板定义
    Private m_oTmp As cTmp
    ''' <summary>
    ''' Tables and fields of the current template, first filled by TmpInstance_ and replaced by
    ''' dealMenu; field lookups in GetFldObj, GetLinkFlds, GetTreeParas and GetTreeInfo_ read
    ''' whichever set was loaded last.
    ''' </summary>
    Private m_oESTabs As ESRtTables
    Private m_oFlds As Dictionary(Of String, ESRtField) = New Dictionary(Of String, ESRtField)
    Private Const cstEmpty As String = "&nbsp;"

    ''' <summary>
    ''' Query rules of the template loaded in TmpInstance_. The rule-string builders and
    ''' GetInputParaInRules read .Count, so they need the template loaded first.
    ''' </summary>
    Private m_oRuleQrys As cRuleQrys
    ''' <summary>
    ''' Update rules loaded in TmpInstance_ with SuperRuleType eRuleUpd; they are merged with query
    ''' rules in GetRulesManul_ and GetRulesMenu_.
    ''' </summary>
    Private m_oRuleUpds As cRules
    Private m_oRule As cRules = New cRules
    Private maSheetInfo As ArrayList  ' of cSheetStyle
    ''' <summary>
    ''' When localDba is supplied it is stored on the connection before connESM_ runs, so the case
    ''' manager and accessor are ready before any public method is called.
    ''' </summary>
    Public Sub New(ByRef conn As connInfo, ByRef localDba As CLDBCommon.IDBAccessor)
        thisConn = conn
        If localDba IsNot Nothing Then
            thisConn.localDba = localDba
        End If
        Call connESM_()
    End Sub
    ''' <summary>
    ''' Rebuilds a book from data kept between requests, then loads the template and refreshes name,
    ''' number, version and prompt flags on the rebuilt book's BookProp.
    ''' </summary>
    Public Function loadFromSession(ByRef thisBookData As BookData) As BaseBook
        Dim bki As BaseBook
        bki = New BaseBook(thisConn, thisBookData, False, Nothing, False)
        SetThisBookPropOnTmp_(bki.BookProp)
        Return bki
    End Function
    Public ReadOnly Property errDescription() As String
        Get
            Return errDesc
        End Get
    End Property
    Private Sub ResetErr_()
        errNumber = 0
        errDesc = ""
    End Sub
    Private Sub pushErr_(ByVal num As Integer, ByVal desc As String)
        errNumber = num
        errDesc = desc
    End Sub
    '-- connESM_
    Private Sub connESM_()
        ' Creates the local accessor from localDBKey and connects the case manager with the same
        ' key; every later case and SQL call depends on both.
        m_oDba = DBHelper.CreateDba2Local(thisConn.localDBKey, "")
        m_oEmNew.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
    End Sub
    ''' <summary>
    ''' Returns Nothing with errNumber set on any failure. The order of steps matters: the case must
    ''' be opened or created first so RtId and kk are known, the template is loaded from RtId, data
    ''' is transferred into the case's tables, and only then is the template XML built and adjusted
    ''' for the client.
    ''' </summary>
    Public Function NewBook(ByRef thisBook As BookProp, Optional ByVal userId As Integer = 0, Optional ByVal lastRepref As String = "", _
            Optional ByVal lastKK As String = "", Optional ByVal TransPara As Hashtable = Nothing, Optional ByVal noFormatConditions As Boolean = False, _
                       Optional onlyShowCompletedFlds As Boolean = False) As BaseBook
        ResetErr_()
        Dim nb As BaseBook = Nothing
        Dim bWithFile As Boolean
        Dim kk0 As String = ""
        Dim sLockFlds As String = ""
        Dim sHideFlds As String = ""
        Dim sChangedFlds As String = ""
        Dim bNoClearDetail As Boolean
        Dim TpRoot As XmlElement
        Dim TpRootOld As XmlElement
        Dim printProp As String
        Dim inputsRoot As XmlElement
        Dim openResult As cOpenResult
        Try
            ' A non-empty WiId or RcId means an existing case; otherwise a new one is created and
            ' CaseNew fills RtId, RcId, WiId, kk and the lock, hide and changed-field lists
            ' through its ByRef arguments.
            If thisBook.WiId <> "" Or thisBook.RcId <> "" Then
                ' 打开旧案件

                openResult = New cOpenResult
                ' Notice and link views are both passed to CaseOpen as the same flag; a False
                ' result leaves the case manager's error in errNumber and errDesc.
                If Not m_oEmNew.CaseOpen(openResult, thisBook.RcId, thisBook.IsReadOnly,
                        thisBook.WiId, thisBook.IsNotice OrElse thisBook.IsLink, False, False, "", onlyShowCompletedFlds) Then
                    pushErr_(m_oEmNew.ErrNumber, m_oEmNew.ErrDescription)
                    Return nb
                End If
                ' Copies the open result onto thisBook so later steps (template loading, task
                ' lookup, menu state) can see it.
                thisBook.RtId = openResult.rtId
                bWithFile = openResult.withFile
                thisBook.kk = openResult.kk
                thisBook.wftId = openResult.wftId
                thisBook.wftName = openResult.wftName
                thisBook.piId = openResult.piId
                sLockFlds = openResult.lockFlds
                sHideFlds = openResult.hideFlds
                thisBook.WiIsTempSaved = openResult.wiIsTempSaved
                thisBook.isFirst = openResult.isFirst
                thisBook.bLogoutAfterCommit = openResult.logoutAfterCommit
                thisBook.bSaveRetData = openResult.saveRetData
                thisBook.bWiIsReadOnly = openResult.taskReadOnly
            Else
                ' 新案件
                If Not m_oEmNew.CaseNew(thisBook.RtId, kk0, thisBook.RcId, thisBook.WiId, thisBook.piId, _
                                            thisBook.wftId, thisBook.wftName, thisBook.kk, _
                                            sLockFlds, sHideFlds, sChangedFlds, _
                                            thisBook.bLogoutAfterCommit, userId, "", onlyShowCompletedFlds) Then
                    pushErr_(m_oEmNew.ErrNumber, m_oEmNew.ErrDescription)
                    Return nb
                End If
                ' IsNew drives both ProcTransData_ (copying only happens for new cases) and the
                ' detail-clearing flag passed to BaseBook.
                thisBook.IsNew = True
            End If
            ' Loads the template on first use; any Err.Raise inside it lands in the general Catch
            ' below and becomes error -201.
            SetThisBookPropOnTmp_(thisBook)
            '*** 新增ES模板制作工具生成
            If m_oTmp.Prop.MakeWeb = False Then
                ' Templates not marked for the web are refused with error -190 before any XML is
                ' built.
                pushErr_(-190, Global.ESWeb10.Resources.res.S00641)
                Return nb
            End If
            ' This default caption may be replaced by the workflow task's own caption in
            ' GetWiTaskInfo_.
            thisBook.BtnSaveCaption = Global.ESWeb10.Resources.res.S00402   '  "保存(D)"
            Call GetWiTaskInfo_(thisBook)

            '-- 初始新案件填报的内容
            bNoClearDetail = False  '-- 是否已经初始化了第一个表

            '转移数据
            ProcTransData_(thisBook, sChangedFlds, lastRepref, lastKK, bNoClearDetail, TransPara)
            '-- 生成案件届填报的模板
            'ProcView_ 包括: 1. 保存格式转换为客户端格式，2. 执行界面级规则，
            'MakeTpRoot_(匹配xml文档) -- 生成模板的xml内容， 包括保存格式、sheet打印设置等

            TpRoot = Nothing
            ' TpRoot is created here as a "tp" element that wraps both the stored layout and the
            ' generated table XML.
            Call MakeTpRoot_(TpRoot, thisBook)
            TpRootOld = Nothing
            ' Both variables refer to the same XmlElement; ProcView_ changes attributes inside
            ' that element without replacing it, so those changes are also visible through
            ' TpRootOld.
            TpRootOld = TpRoot
            printProp = ""
            inputsRoot = Nothing
            ' Rule strings and view processing are only built for a visible book; a hidden book
            ' gets the raw template with printProp empty and inputsRoot Nothing.
            If thisBook.Visible Then
                Call GetRulesManul_(thisBook.RulesManul)    ' 获得界面级手工公式
                Call GetRulesMenu_(thisBook.RulesMenu)    ' 获得界面级规则
                Call GetRulesInterval_(thisBook.RulesInterval)    ' 获得界面级轮询公式的刷新设置
                'TpRoot 应该不修改，在后台进行安全检查时应按原file检查
                Call ProcView_(thisBook, TpRoot, printProp, inputsRoot, bNoClearDetail, sLockFlds, sHideFlds)
            End If

            ' The sixth argument is False only for a new case where noClear copied no detail rows.
            ' For example, a new case with nothing kept gives Not (True AndAlso True) = False, an
            ' opened case gives True, and a new case with kept rows gives True. ProcView_ records
            ' its own errors without throwing, so a book can be returned while errNumber is set.
            nb = New BaseBook(TpRoot, thisBook, thisConn, printProp, inputsRoot, Not (thisBook.IsNew AndAlso Not bNoClearDetail), sChangedFlds, noFormatConditions)

            If Not (nb Is Nothing) Then
                nb.moTpRootOld = TpRootOld
            End If
        Catch exc As COMException
            ' COMException has to be caught before Exception because it derives from it; the
            ' message is prefixed with the failing method's type and name.
            pushErr_(exc.ErrorCode, exc.TargetSite.DeclaringType.FullName & "." & exc.TargetSite.Name & ": " & exc.Message)
            Return nb
        Catch exc As Exception
            ' Other failures, including Err.Raise calls from the helpers, are reported as -201
            ' with the exception's message.
            pushErr_(-201, exc.Message)
            Return nb
        End Try
        Return nb
    End Function

    '-- MakeTpRoot, 生成模板定义的xml(文档节点), 
    '-- TpRoot_, 移入Mod_Book_Build.Module1, 包括: Save_, LoadLayout_, MakeRcRoot_,...
    Public Sub MakeTpRoot(ByRef TpRoot As XmlElement, ByVal thisBook As BookProp)
        SetThisBookPropOnTmp_(thisBook)
        MakeTpRoot_(TpRoot, thisBook)
    End Sub
    ''' <summary>
    ''' Produces "ruleId:interval;" entries for query rules whose Op list contains eFill_Interval,
    ''' and an empty string when there are none.
    ''' </summary>
    Private Sub GetRulesInterval_(ByRef RulesInterval As String)
        Dim qr As cRuleQry
        RulesInterval = String.Empty
        If m_oRuleQrys.Count = 0 Then
            Exit Sub

        End If
        For Each qr In m_oRuleQrys
            If Pubfunc.f_itemExists(CStr(Enum_esRuleOp.eFill_Interval), qr.Op, ",") Then
                ' Minute intervals are multiplied by 60 and other units by 1, so a rule R5 with
                ' HInterval 2 in minutes adds "R5:120;".
                RulesInterval &= qr.RuleId & ":" & qr.HInterval * IIf(qr.IntervalUnit = CESEnum_TimeUnit.min, 60, 1) & ";"
            End If
        Next
    End Sub
    ''' <summary>
    ''' RulesManul is written only when both the rule-id and rule-name lists are non-empty;
    ''' otherwise the caller's value stays as it was. Query rules with eFill_Manual are gathered
    ''' first, then update rules, into the same accumulators.
    ''' </summary>
    Private Sub GetRulesManul_(ByRef RulesManul As String)
        Dim QryRuleIDs, QryRuleNames As String
        QryRuleIDs = "" : QryRuleNames = ""
        Dim UpdRuleIDs, UpdRuleNames As String
        UpdRuleIDs = "" : UpdRuleNames = ""
        Dim UpdRuleType As String = ""

        If m_oRuleQrys.Count <> 0 Then
            Call Rules.GetQryRules(m_oRuleQrys, QryRuleIDs, CStr(Enum_esRuleOp.eFill_Manual), QryRuleNames, UpdRuleIDs, UpdRuleNames, UpdRuleType)
        End If
        If m_oRuleUpds.Count <> 0 Then
            ' Update rules are gathered with op code 4 into the same lists, after the query rules.
            Call Rules.GetQryRules(m_oRuleUpds, QryRuleIDs, CStr(4), QryRuleNames, UpdRuleIDs, UpdRuleNames, UpdRuleType)
        End If
        If QryRuleIDs.Length <> 0 Then
            If QryRuleNames.Length = 0 Then Exit Sub
            ' Five parts joined by "@@@": query ids, query names, update ids, update names and
            ' update types.
            RulesManul = QryRuleIDs & "@@@" & QryRuleNames & "@@@" & UpdRuleIDs & "@@@" & UpdRuleNames & "@@@" & UpdRuleType

        End If
    End Sub
    ''' <summary>
    ''' Lists the rules that appear in the menu. Query rules qualify only when they are manual and
    ''' have AppMenu set; update rules qualify on AppMenu alone. The ids, names and types stay
    ''' aligned by position because each qualifying rule adds one item to each list.
    ''' </summary>
    Private Sub GetRulesMenu_(ByRef RulesMenu As String)
        If m_oRuleQrys.Count = 0 AndAlso m_oRuleUpds.Count = 0 Then Exit Sub
        Dim i As Integer
        Dim QryRuleIDs As String = ""
        Dim QryRuleNames As String = ""
        Dim QryRuleType As String = ""

        For i = 0 To m_oRuleQrys.Count - 1
            ' Both conditions must hold, so a manual query rule without AppMenu is left out here
            ' while still appearing in GetRulesManul_.
            If pubfunc.f_itemExists(CStr(Enum_esRuleOp.eFill_Manual), m_oRuleQrys.Item(i).Op, ",") AndAlso m_oRuleQrys.Item(i).AppMenu Then
                Call pubfunc.f_appItemToList(m_oRuleQrys.Item(i).RuleId, QryRuleIDs, ",", True)
                Call pubfunc.f_appItemToList(m_oRuleQrys.Item(i).RuleName, QryRuleNames, ",", True)
                Call pubfunc.f_appItemToList(CStr(m_oRuleQrys.Item(i).RuleType), QryRuleType, ",", False)
            End If
        Next
        For i = 0 To m_oRuleUpds.Count - 1
            If m_oRuleUpds.Item(i).AppMenu Then
                Call pubfunc.f_appItemToList(m_oRuleUpds.Item(i).RuleId, QryRuleIDs, ",", True)
                Call pubfunc.f_appItemToList(m_oRuleUpds.Item(i).RuleName, QryRuleNames, ",", True)
                Call pubfunc.f_appItemToList(CStr(m_oRuleUpds.Item(i).RuleType), QryRuleType, ",", False)
            End If
        Next
        If QryRuleIDs.Length <> 0 Then
            If QryRuleNames.Length = 0 Then Exit Sub
            ' Three "@@@"-separated parts: ids, names and types, each a comma list; like
            ' RulesManul it is left unchanged when there are no names.
            RulesMenu = QryRuleIDs & "@@@" & QryRuleNames & "@@@" & QryRuleType

        End If

    End Sub
    ''' <summary>
    ''' Copies template identity and prompt settings onto the book, loading the template on first
    ''' call.
    ''' </summary>
    Private Sub SetThisBookPropOnTmp_(ByRef thisBook As BookProp)
        TmpInstance_(thisBook)
        thisBook.RtName = m_oTmp.RtName
        thisBook.RtNo = m_oTmp.RtNo
        thisBook.version = m_oTmp.Version
        ' The file name joins RtId and version with a dot; for example, RtId "R12" at version 3
        ' gives "R12.3".
        thisBook.fn = thisBook.RtId & "." & thisBook.version
        thisBook.QryOnly = m_oTmp.QryOnly
        ' Comparing with False turns the template property into a plain Boolean for the BookProp
        ' flag.
        thisBook.LockFormula = (m_oTmp.Prop.LockFormula <> False)
        thisBook.PromptNext = (m_oTmp.Prop.PromptNext <> False)
        thisBook.NoPromptAfterSave = (m_oTmp.Prop.NoPromptAfterSave <> False)
        thisBook.PromptNextSilent = m_oTmp.Prop.PromptNextSilent
    End Sub

    ''' <summary>
    ''' Carries data into the new case in two steps: fields marked to be kept are copied from the
    ''' previous case of the same template, then values passed in TransPara are written. Both steps
    ''' add to sChangedFlds so the client knows which fields were filled.
    ''' </summary>
    Private Sub ProcTransData_(thisBook As BookProp, ByRef sChangedFlds As String, lastRepref As String, lastKK As String, _
                               ByRef bNoClearDetail As Boolean, TransPara As Collections.Hashtable)
        ' Copying only applies to new cases that are not opened as links.
        If Not thisBook.IsLink And thisBook.IsNew Then
            If lastRepref IsNot Nothing AndAlso lastKK IsNot Nothing Then
                'lastEsw判断rtid是否已经打开过
                If lastRepref = thisBook.RtId Then
                    If lastKK.Length > 0 Then
                        ' 取消单头不清空
                        noClear(lastKK, thisBook.kk, bNoClearDetail, sChangedFlds)
                    End If
                End If
            End If
        End If

        '-- 2. 处理上一案件转入信息
        If thisBook.hasTransData Then
            ' Transfer needs both the book's hasTransData flag and a TransPara table; either one
            ' missing skips TransData.
            If Not TransPara Is Nothing Then
                Call Me.TransData(TransPara, sChangedFlds, thisBook.kk)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets the workflow flags of the current work item: temp-save, no-temp-save, send-back,
    ''' new-item status and the save caption. It runs only for an editable case with a WiId, and a
    ''' repository error is raised so NewBook reports it.
    ''' </summary>
    Private Sub GetWiTaskInfo_(ByRef thisBook As BookProp)
        If (thisBook.WiId <> "" And Not thisBook.IsReadOnly) Then

            Dim t As cWfTask
            Dim repo As cWorkflowRepo = New cWorkflowRepo()
            repo.Connect(thisConn.m_stateForEsCore3, "", "")
            t = repo.GetOneTask(thisBook.wftId, False)
            If repo.ErrNumber <> 0 Then
                ' Err.Raise throws, so the task flags below are never set from a failed lookup.
                Err.Raise(repo.ErrNumber, , repo.ErrDescription)
            End If
            ' Any co-working manner other than step_not_leaveword allows temporary saving of the
            ' work item.
            If t.Flag <> CESEnum_wftaskCoManner.step_not_leaveword Then
                thisBook.CanSaveTempWi = True
            End If
            If t.NoTempSave Then
                thisBook.NoTempSave = True
            End If
            ' Sending back is offered only for an opened case whose task allows it and whose step
            ' is not the first one.
            If Not thisBook.IsNew And t.CanReturn And thisBook.isFirst <> CESEnum_IsFirst.first Then
                thisBook.CanUntreadWi = True
            End If
            If Not thisBook.IsNew Then
                ' An opened work item counts as new unless it was temp-saved before.
                thisBook.IsNewWi = Not thisBook.WiIsTempSaved
            End If
            '-- 2. 设定保存按钮标题
            If t.SaveCaption.Length > 0 Then
                thisBook.BtnSaveCaption = t.SaveCaption
            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads the template, its tables, its query rules and its update rules from the local store
    ''' once per WebBook instance and caches them in fields. Later calls return the cached template
    ''' even when thisBook names a different RtId, so one instance serves one template.
    ''' </summary>
    Private Function TmpInstance_(ByVal thisBook As BookProp) As cTmp
        If m_oTmp Is Nothing Then
            m_oTmp = New cTmp
            '到客户端用rtdblocal
            Dim oTmps = New cTmpRepo
            ' GetOne_Local and GetProp_Local report failure through ErrNumber or a False result;
            ' each case is raised so the caller's Catch reports it.
            m_oTmp = oTmps.GetOne_Local(thisBook.RtId, thisConn.localDBKey)
            If oTmps.ErrNumber <> 0 Then
                Err.Raise(oTmps.ErrNumber, , oTmps.ErrDescription)
            End If
            If Not oTmps.GetProp_Local(thisConn.localDBKey, m_oTmp) Then
                Err.Raise(oTmps.ErrNumber, , oTmps.ErrDescription)
            End If
            ' 取模板定义
            m_oESTabs = New ESRtTables
            Dim oList = New ESRtTableRepo
            oList.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            ' Loads every general table of the template; m_oESTabs is the field set that later
            ' field and tree lookups search.
            m_oESTabs = oList.GetAll_Local(thisBook.RtId, DBHelper.CreateDba2Local(thisConn.localDBKey, ""), CESEnum_TabStyle.general_tab, False)    ' 取全部表

            Dim RqRepo As cRuleQryRepo = New cRuleQryRepo
            RqRepo.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            Dim rType = New CESType_FilterRule
            rType.rtIds = thisBook.RtId
            rType.RuleType = CStr(Enum_RuleType.eRuleQry)
            If thisBook.wftId > 0 Then rType.wftId = thisBook.wftId
            ' Query rules are filtered by template and, when a task id is set, by that task.
            m_oRuleQrys = RqRepo.GetAll(rType)
            If RqRepo.ErrNumber <> 0 Then
                Err.Raise(RqRepo.ErrNumber, , RqRepo.ErrDescription)
            End If
            '如果是“表update”、“记录update”、“数值加减1update” 读出的规则，那么该案件完成时，这些规则将执行的，读出规则到m_oRuleUpds
            '这三种updata规则只有在签章时才执行，补充条件只有这3种isstored=true  规则
            m_oRuleUpds = New cRules

            Dim oRuleUpdRepo = New cRuleUpdRepo()
            oRuleUpdRepo.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)

            '表的新增、删除、更新等功能
            rType = New CESType_FilterRule
            rType.rtIds = thisBook.RtId
            rType.RuleType = ""
            rType.SuperRuleType = CInt(Enum_RuleType.eRuleUpd)
            If thisBook.wftId > 0 Then rType.wftId = thisBook.wftId
            ' Update rules use SuperRuleType with an empty RuleType, so every sub-type under
            ' eRuleUpd is included.
            m_oRuleUpds = oRuleUpdRepo.GetAll(rType)
        End If
        Return m_oTmp
    End Function
    ''' <summary>
    ''' Builds the "tp" element from two sources: the stored web layout (GetCss) and table XML
    ''' generated from the template's tables together with the fill properties of the current task.
    ''' For visible books it also converts field style codes for the client and adds tree
    ''' parameters.
    ''' </summary>
    Private Sub MakeTpRoot_(ByRef TpRoot As XmlElement, _
            thisBook As BookProp)
        Dim sTpRoot As String
        Dim rtDbLocal As ESRtTableRepo
        Dim oTmprp As cTmp
        Dim oTmprps As cTmpRepo
        Dim oTSRoot As Xml.XmlElement = Nothing
        Dim tpRoot_xml_string As String
        Dim fldIdsHasAutoIdBeforeSave As String
        '默认，为后台cal安全检查取出原tpRoot，框架本身自动对结构进行了修改，应注意这一点
        oTmprp = New cTmp
        oTmprps = New cTmpRepo
        oTmprps.Connect(thisConn.m_stateForEsCore3, "", "")
        ' An empty layout and the literal "a" are both rejected before parsing, so LoadXml only
        ' receives stored layouts.
        sTpRoot = oTmprps.GetCss(thisBook.RtId)
        If Len(sTpRoot) = 0 Then
            Err.Raise(-1, , "模板格式未保存过。")
        End If
        If sTpRoot = "a" Then
            Err.Raise(-1, , "web 格式有误 (-2)。")
        End If

        Dim doc As Xml.XmlDocument = New Xml.XmlDocument()
        Try
            ' A parse failure is raised with the XML error text appended.
            doc.LoadXml(sTpRoot)
        Catch exc As Exception
            Err.Raise(-1, , "web 格式有误 (-3), " & exc.Message)
        End Try
        ' TpRoot是模板，不能修改原来的sTpRoot中的内容，只能向里面添加。最后要把TpRoot文档元素返回。
        oTSRoot = doc.DocumentElement
        ' The new "tp" element is never added to doc; moving the layout root under it takes that
        ' root out of doc's tree.
        TpRoot = doc.CreateElement("tp")
        TpRoot.AppendChild(oTSRoot)
        If m_oTmp IsNot Nothing Then
            ' popprint is the integer value of PromptPrint, and popNext is "1" or "0" from
            ' PromptNext.
            TpRoot.SetAttribute("popprint", CStr(CInt(m_oTmp.Prop.PromptPrint)))
            TpRoot.SetAttribute("popNext", CStr(IIf(m_oTmp.Prop.PromptNext, "1", "0")))
        End If

        fldIdsHasAutoIdBeforeSave = ""
        ' Reads the fill-property XML and the auto-id field list for this template and task; both
        ' are passed on to GenerateXML.
        tpRoot_xml_string = case_FillPropFromLocal_(thisBook.RtId, thisBook.wftId, fldIdsHasAutoIdBeforeSave)
        rtDbLocal = New ESRtTableRepo
        rtDbLocal.ConnectLocal(thisConn.localDBKey, "")
        Dim xx = rtDbLocal.GenerateXML(m_oESTabs, True, thisBook.wftId, tpRoot_xml_string, thisBook.RtId, fldIdsHasAutoIdBeforeSave)
        ' The same XmlDocument is reused, so LoadXml clears only doc's own tree. The detached
        ' layout under TpRoot survives, and the new root has the same owner document, which
        ' AppendChild requires.
        doc.LoadXml(xx)
        Dim XmlDA_GetTableXML_root = doc.DocumentElement

        oTSRoot = XmlDA_GetTableXML_root
        TpRoot.AppendChild(XmlDA_GetTableXML_root)
        If thisBook.Visible Then

            ' Only fields whose "s" attribute is non-empty get a converted client style; the XPath
            ' is relative to the generated table root.
            Dim nodeList As XmlNodeList = oTSRoot.SelectNodes("t/f[@s!='']")
            Dim xnF As XmlElement
            Dim tsF As ESRtField
            If nodeList.Count > 0 Then
                For Each xnF In nodeList
                    tsF = m_oESTabs.FindFld(CInt(xnF.GetAttribute("i")))
                    ' Each field's stored style code is mapped to the client style using the
                    ' template field found by its "i" id.
                    xnF.SetAttribute("s", CStr(CInt(ExcelView.stdType2TdStyleNew(CInt(xnF.GetAttribute("s")), tsF))))
                    ' 加入多选态
                    If tsF.SpecialBaseType = CESEnum_FldType.ESUser_MultSelect_FT Then
                        xnF.SetAttribute("multi", "1")
                    End If
                Next
            End If
            ' Tree parameters are added to the same generated table XML, so fields with tree
            ' filters carry a tpara list.
            GetTreeParas(oTSRoot, thisBook.RtId)
        End If

    End Sub
    '-- case_FillPropFromLocal_
    Private Function case_FillPropFromLocal_(ByVal rtId As String, ByVal tId As Integer, ByRef fldIdsHasAutoIdBeforeSave As String) As String
        ' Returns column 1 of the first Rt_FillProp row for this template and task id, and writes
        ' column 4 into fldIdsHasAutoIdBeforeSave; when there is no row, the result is "" and the
        ' ByRef value is left unchanged.
        Dim sResult As String = ""
        Dim para As cESParams = New cESParams
        para.SetText(0, "RtId", rtId, False, False, Nothing)
        para.SetInt(1, "TId", tId, False, Nothing)
        Dim rs As CLDBCommon.IESRecordset = m_oDba.SelectTable("Rt_FillProp", "*", para, Nothing, Nothing, Nothing)
        Using rs
            If Not rs.eof Then
                sResult = CStr(rs.fields(1))
                fldIdsHasAutoIdBeforeSave = CStr(rs.fields(4))
            End If
        End Using

        Return sResult
    End Function
    '-- GetTreeParas, 从服务器取树为提供的足够数据，节约带宽资源。修改FNode扩展
    '-- FNode 补充以下属性:
    '     tpara="param1,param2,..."
    Private Sub GetTreeParas(ByRef oTSRoot As XmlElement, ByVal rtId As String)
        Dim para As CLDBCommon.cESParams = New CLDBCommon.cESParams
        ' Finds fields of this template that have a tree filter; SqlText_ doubles quotes in rtId,
        ' so "a'b" becomes "a''b" inside the literal.
        Dim rs As CLDBCommon.IESRecordset = m_oDba.ExecQuery(
                "select dtname,fldname,rtfId from es_v_rtfs where rtId='" & SqlText_(rtId) & "' and treefilter<>''",
                para, Nothing)
        Dim dtName, fldName, rtfId As String
        Using rs
            ' Returns at once when no field has a tree filter, leaving the XML unchanged.
            If rs.eof() Then Return
            Do While Not rs.eof()
                dtName = CStr(rs.fields(0))
                fldName = CStr(rs.fields(1))
                rtfId = CStr(rs.fields(2))
                ' Table and field are looked up by the names from the view; the field's filter
                ' spec decides whether any tpara is set.
                Dim tsT As ESRtTable = m_oESTabs.Item(dtName)
                Dim tsF As ESRtField = tsT.Fields.Item(fldName)
                '>通过ESlit获取树过滤条件
                Dim sSpec As String = tsF.StdFilterSpec
                ' The field-level spec only acts as a gate; each standard's own spec is what gets
                ' applied below.
                If sSpec.Length <> 0 Then
                    For Each std As ESRtFldStd In tsF.FldStdList

                        ' Every standard adds its parameters to the same field node, found by
                        ' matching "i" to rtfId, so a field with two standards gets the union of
                        ' their lists.
                        SetFNodeTPara(std.StdFilterSpec,
                                            CType(oTSRoot.SelectSingleNode("t/f[@i=" & rtfId & "]"), XmlElement))

                    Next
                End If
                rs.MoveNext()
            Loop

        End Using
    End Sub

    '-------------------------------------------------------------------------
    '-- SetFNodeTPara(sSpec, oFNode)
    '-- Desc: 设置fnode的tpara属性
    '-- Modi: 10/05/03 content改为属性可单独使用, 增加树节点对其他字段值 的支持
    '-------------------------------------------------------------------------
    Private Sub SetFNodeTPara(ByVal sSpec As String, oFNode As Xml.XmlElement)
        ' Parses a filter spec XML and collects the field ids it depends on, from field-type
        ' parameters under "params" and from "id" attributes under "rtts/t/f". The ids are added
        ' to the node's tpara attribute.
        Dim oDoc As New Xml.XmlDocument
        Dim dc As String
        Dim cNodes As Xml.XmlNodeList
        Dim cNode As Xml.XmlElement
        Dim oFRoot As Xml.XmlElement
        Dim ptors As Xml.XmlElement
        Dim sPNames As String = ""

        oDoc.LoadXml(sSpec)
        oFRoot = oDoc.DocumentElement
        ptors = CType(oFRoot.SelectSingleNode("params"), Xml.XmlElement)
        If Not ptors Is Nothing Then
            ' Only parameters whose paramsymbol equals the field value type count; their paramname
            ' is reduced to a bare id by GetRtfIdInPara_.
            cNodes = ptors.SelectNodes("*[@paramsymbol=" & CStr(CESEnum_ValueType.field) & "]")
            For Each cNode In cNodes
                pubfunc.f_appItemToList(GetRtfIdInPara_(cNode.GetAttribute("paramname")), sPNames, ",", True)
            Next
        End If

        ' Fields listed under rtts contribute their id attribute directly.
        cNodes = oFRoot.SelectNodes("rtts/t/f")
        If cNodes.Count > 0 Then
            For Each cNode In cNodes
                pubfunc.f_appItemToList(cNode.GetAttribute("id"), sPNames, ",", True)
            Next
        End If
        ' With no ids found, the node is left as it was, so an existing tpara is never cleared.
        If sPNames.Length > 0 Then
            ' 合并可能已有的唯一属性
            If oFNode.HasAttribute("tpara") Then
                ' Ids already on the node come first and the new ids are appended to them through
                ' f_appItemToList before the merged list is written back.
                dc = oFNode.GetAttribute("tpara")
                For Each sf As String In sPNames.Split(","c)
                    pubfunc.f_appItemToList(sf, dc, ",", True)
                Next
                sPNames = dc
            End If
            oFNode.SetAttribute("tpara", sPNames)
        End If
    End Sub

    '-- GetRtfIdInPara_(s) As String
    Private Function GetRtfIdInPara_(ByVal s As String) As String
        ' Strips one character from each end when the name starts with "<", then a leading "F".
        ' For example, "<F12>" becomes "F12" and then "12", "F7" becomes "7", and "9" is returned
        ' unchanged.
        If s.StartsWith("<") Then
            s = s.Substring(1, s.Length - 2)
        End If
        If s.StartsWith("F") Then s = s.Substring(1)
        Return s
    End Function

    '-- MakeRcRoot_
    Private Sub MakeRcRoot_(ByRef RcRoot As XmlElement, ByVal kk As String)
        ' Builds an "rc" element in a fresh document for the given kk, with option values under
        ' its "d" child and links and pictures directly under "rc".
        Dim oRd As XmlElement
        Dim xDoc As New XmlDocument
        RcRoot = xDoc.CreateElement("rc")
        oRd = NewNode(RcRoot, "d")

        Call MakeRcRoot_ops(oRd, kk)
        Call MakeRcRoot_links(RcRoot, kk)
        Call MakeRcRoot_pics(RcRoot, kk)
    End Sub


    '-- MakeRcRoot_ops
    Private Sub MakeRcRoot_ops(ByRef root As XmlElement, ByVal kk As String)
        Dim rs As CLDBCommon.IESRecordset
        Dim oPR As XmlElement, oV As XmlElement
        Dim sPcn_ As String, sv As String
        Dim para As CLDBCommon.cESParams = New CLDBCommon.cESParams
        ' Sorting by cboName keeps rows with the same name next to each other, which the grouping
        ' loop below relies on.
        rs = m_oDba.ExecQuery("select cboName,v from case_dd_v where kk='" & SqlText_(kk) & "' order by cboName ", para, Nothing)
        Using rs
            If rs.eof Then Return
            sPcn_ = ""
            oPR = Nothing
            Do While Not rs.eof()
                Dim pn As String = CStr(rs.fields(0, ""))
                sv = CStr(rs.fields(1, ""))
                ' A new "ops" element starts only when the name changes. For example, rows
                ' (A,1),(A,2),(B,3) give ops sn="A" holding v 1 and v 2, then ops sn="B" holding v
                ' 3.
                If pn <> sPcn_ Then
                    oPR = NewNode(root, "ops", "sn", pn)
                    sPcn_ = pn
                End If
                oV = NewNode(oPR, "v")
                oV.InnerText = sv
                rs.MoveNext()
            Loop

        End Using
    End Sub

    '-- MakeRcRoot_links
    Private Sub MakeRcRoot_links(ByRef root As XmlElement, ByVal kk As String)
        Dim rs As CLDBCommon.IESRecordset
        Dim oL As XmlElement, oPR As XmlElement
        Dim para As CLDBCommon.cESParams = Nothing
        ' No "links" element is added when the kk has no link rows.
        rs = m_oDba.ExecQuery(
                "select no,sh,name,display,rtfId,path,type,r,c from case_link where kk='" & SqlText_(kk) & "'", para, Nothing)
        Using rs
            If rs.eof Then Return
            oPR = NewNode(root, "links")

            Do While Not rs.eof()
                oL = NewNode(oPR, "link")
                With oL
                    .SetAttribute("i", CStr(rs.fields("no", "")))
                    .SetAttribute("sh", CStr(rs.fields("sh", 0)))
                    .SetAttribute("name", CStr(rs.fields("name", "")))
                    .SetAttribute("display", CStr(rs.fields("display", "")))
                    .SetAttribute("fId", CStr(rs.fields("rtfId", 0)))
                    .SetAttribute("path", CStr(rs.fields("path", "")))
                    .SetAttribute("type", CStr(rs.fields("type", "")))
                    ' Row and column are combined into one range string for the client by
                    ' PubWeb.CellCombiner.
                    .SetAttribute("rng", PubWeb.CellCombiner(CInt(rs.fields("r")), CInt(rs.fields("c"))))
                End With
                rs.MoveNext()
            Loop

        End Using
    End Sub

    '-- MakeRcRoot_pics
    Private Sub MakeRcRoot_pics(ByRef root As XmlElement, ByVal kk As String)
        Dim rs As CLDBCommon.IESRecordset
        Dim oL As XmlElement
        Dim oPR As XmlElement
        Dim para As CLDBCommon.cESParams = New CLDBCommon.cESParams
        ' Same layout as the links, without the display column; no "pics" element is added when
        ' there are no rows.
        rs = m_oDba.ExecQuery(
                "select no,sh,name,rtfId,path,type,r,c from case_pic where kk='" & SqlText_(kk) & "'", para, Nothing)
        Using rs
            If rs.eof Then Return
            oPR = NewNode(root, "pics")
            Do While Not rs.eof()
                oL = NewNode(oPR, "pic")
                With oL
                    .SetAttribute("i", CStr(rs.fields("no", "")))
                    .SetAttribute("sh", CStr(rs.fields("sh", 0)))
                    .SetAttribute("name", CStr(rs.fields("name", "")))
                    .SetAttribute("fId", CStr(rs.fields("rtfId", 0)))
                    .SetAttribute("path", CStr(rs.fields("path", "")))
                    .SetAttribute("type", CStr(rs.fields("type", "")))
                    .SetAttribute("rng", PubWeb.CellCombiner(CInt(rs.fields("r")), CInt(rs.fields("c"))))
                End With
                rs.MoveNext()
            Loop

        End Using
    End Sub

    '-- NewNode(PNode, tag, atts as property pairs list)
    '           as system.xml.xmlnode

    Private Function NewNode(ByRef PNode As XmlElement, ByVal tag As String, ByVal ParamArray atts() As Object) As XmlElement
        ' Creates an element named tag in the parent's own document, appends it, and sets
        ' attributes from atts read as name/value pairs. For example, NewNode(root, "ops", "sn",
        ' "A") adds <ops sn="A"/>.
        Dim doc As Xml.XmlDocument
        Dim oItem As XmlElement
        Dim ic, i As Integer

        doc = PNode.OwnerDocument()
        oItem = doc.CreateElement(tag)
        PNode.AppendChild(oItem)

        ic = atts.GetLength(0)
        If ic = 0 Then Return oItem
        ' The pair count is half the argument count; with no extra arguments, the element is
        ' returned without attributes.
        ic = CInt(ic / 2)
        With oItem
            For i = 0 To ic - 1
                .SetAttribute(CStr(atts(i * 2)), CStr(atts(i * 2 + 1)))
            Next
        End With
        Return oItem
    End Function

    '-- 文本值写入SQL字符串前将单引号转义
    Private Shared Function SqlText_(ByVal v As Object) As String
        ' Concatenating with "" turns Nothing into an empty string, and each single quote is
        ' doubled, so O'Neil becomes O''Neil inside a SQL literal.
        Return Replace(v & "", "'", "''")
    End Function

    ''' <summary>
    ''' Adjusts the template for this user and case: print permission from the ACL and the workflow
    ''' task, print settings, lock and hide states, style and format ids, rule inputs, and link
    ''' fields. Any failure is recorded as -201 and the method returns without throwing, so NewBook
    ''' still builds a book.
    ''' </summary>
    Public Sub ProcView_(ByRef thisBook As BookProp, _
                ByRef tpRoot As XmlElement, ByRef printProp As String _
                , ByRef inputsRoot As XmlElement _
                , ByVal bNoClearDetail As Boolean, ByVal sLockFlds As String, ByVal sHideFlds As String)
        Dim canDeleteDetailRec, canAddDetailRec, canPrintCase, canAppendNewSheet As Boolean
        Try
            Dim acl = New cACMgr
            acl.Connect(thisConn.m_stateForEsCore3, "", "")
            ' The ACL call returns several permissions through ByRef arguments; only printing and
            ' deleting details are stored on the book.
            If Not acl.UserTmpAcl(thisConn.m_stateForEsCore3.loginInfo.userId, thisBook.RtId,
                                  canAddDetailRec, canPrintCase, canAppendNewSheet, canDeleteDetailRec) Then
                Err.Raise(acl.ErrNumber, , acl.ErrDescription)
            End If
            thisBook.canPrintCase = canPrintCase
            thisBook.CanDeleteDetails = canDeleteDetailRec
            ' Workflow settings can only narrow printing; it is rechecked only when the ACL
            ' already allows it.
            If thisBook.canPrintCase Then
                If thisBook.WiId <> "" Then


                    Dim taskModel = New cWfTask
                    Dim repo As cWorkflowRepo = New cWorkflowRepo
                    repo.Connect(thisConn.m_stateForEsCore3, "", "")
                    taskModel = repo.GetOneTask(thisBook.wftId, False)
                    If repo.ErrNumber <> 0 Then
                        Throw New Exception(repo.ErrDescription)
                    End If
                    ' On a work item, a read-only view uses the task's read-print flag and an
                    ' editable view uses its print flag.
                    If thisBook.IsReadOnly Then
                        thisBook.canPrintCase = taskModel.PrtReadEnabled
                    Else
                        thisBook.canPrintCase = taskModel.PrtEnabled
                    End If

                Else
                    Dim taskModel As cWfTask
                    Dim repo = New cWorkflowRepo
                    repo.Connect(thisConn.m_stateForEsCore3, "", "")
                    ' Without a work item, the last completed task of the case decides; when none
                    ' exists, the ACL value is kept.
                    taskModel = repo.GetLastCompleteTask(thisBook.RcId)
                    If repo.ErrNumber <> 0 Then
                        Throw New Exception(repo.ErrDescription)
                    End If
                    If taskModel IsNot Nothing Then
                        thisBook.canPrintCase = taskModel.PrtReadEnabled
                    End If
                End If
            End If
            Dim oSheet As Xml.XmlElement
            ' View级属性设置 from esc3        
            If thisBook.canPrintCase Then
                ' Sheet print settings are loaded only for printable cases; an empty Prop leaves
                ' printProp as the caller passed it.
                Dim shetPrintRepo = New ESSheetPropRepo()
                shetPrintRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                shetPrintRepo.Init(thisBook.RtId, 0)
                shetPrintRepo.Load()

                If Not String.IsNullOrEmpty(shetPrintRepo.Prop) Then
                    printProp = shetPrintRepo.Prop
                End If
            End If

            ' ts 节点的设置
            oSheet = CType(tpRoot.SelectSingleNode("ts"), Xml.XmlElement)
            ' Applied to the "ts" child of tpRoot; lock and hide states are written into each
            ' field's "s" attribute.
            Call case_setArea(oSheet, sLockFlds, sHideFlds, thisBook.IsReadOnly, thisBook.bWiIsReadOnly)  '设置表单一致性
            Dim cssNode As XmlElement
            ' Css ids come from the "WebContent/css" child; when it is missing, field css ids are
            ' not set.
            cssNode = CType(tpRoot.SelectSingleNode("WebContent/css"), Xml.XmlElement)
            If cssNode IsNot Nothing Then
                Call setFldCss(oSheet, cssNode)  '设置表单一致性
            End If

            '前端图表处理
            Dim bkNode As XmlElement
            Dim chartsNode As XmlElement
            chartsNode = CType(tpRoot.SelectSingleNode("WebContent/charts"), Xml.XmlElement)
            bkNode = CType(tpRoot.SelectSingleNode("WebContent/bk"), Xml.XmlElement)
            If chartsNode IsNot Nothing Then
                Call setSheetToNo(chartsNode, bkNode) '设置与sheet相关联的折线图的关系
            End If

            ' Number formats are attached only when the case is editable.
            If Not thisBook.IsReadOnly Then          ' 批量修改状态不处理格式
                Dim stsRoot As XmlElement
                ' 只用于获取字段格式信息，自动调整数值格式和修正字段长度时需要用到
                stsRoot = CType(tpRoot.SelectSingleNode("WebContent/sts"), Xml.XmlElement)
                Call setFldFormat(stsRoot, oSheet)
            End If

            ' inputsRoot is replaced here with a new element, even when no rule has input
            ' variables.
            Call GetInputParaInRules(inputsRoot)

            ' Get Linkflds
            thisBook.LinkFlds = Me.GetLinkFlds()
        Catch exc As Exception
            ' Errors from any step above, including Err.Raise from case_setArea's callers, end
            ' processing here; steps after the failing one are skipped.
            pushErr_(-201, exc.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns a comma list of the ids of every field, across all loaded tables, whose LinkType is
    ''' not None, in table and field order.
    ''' </summary>
    Private Function GetLinkFlds() As String
        Dim s As String = ""
        Dim ft As ESRtField
        Dim i, A As Integer
        For i = 0 To Me.m_oESTabs.Count - 1
            With m_oESTabs.Item(i)
                For A = 0 To .Fields.Count - 1
                    ft = .Fields.Item(A)
                    If ft.LinkType <> Enum_LinkType.None Then
                        inc.pubfunc.f_appItemToList(CStr(ft.Id), s, ",", False)
                    End If
                Next
            End With
        Next
        Return s
    End Function

    '-- case_setArea 与 caseSetRc,caseSetSht 合并 有吗？
    Private Sub case_setArea(ByRef tsNode As XmlElement, ByVal sLockFlds As String, ByVal sHiddenFlds As String, _
            ByVal isReadOnly As Boolean, Optional ByVal wiReadOnly As Boolean = False)
        ' Sets the "s" style of field nodes under tsNode. A read-only work item marks every field
        ' as na. On an editable case, fields in sLockFlds are marked na, and fields named in
        ' sHiddenFlds get the hidden style. Hidden runs last, so it wins over na for a field in
        ' both lists.
        Dim tmp As Array
        Dim sArrlock As String
        Dim i As Integer
        Dim oNode As XmlElement
        Dim oNodes As XmlNodeList
        sArrlock = ","
        ' Applied to every field regardless of the lock list.
        If wiReadOnly Then
            For Each oNode In tsNode.SelectNodes("t/f")
                ' s的EDITSTYPE_NA属性赋值为-1，根据生成规则对要生成公式的原无公式格子生成
                oNode.SetAttribute("s", CStr(CInt(editStyle.na)))
            Next
        End If

        If Not isReadOnly _
                And (sLockFlds IsNot Nothing _
                AndAlso sLockFlds.Length > 0) Then
            ' The list is wrapped in commas and each id is tested as ",id,". For example, "3,7"
            ' becomes ",3,7,", so field 7 matches while field 17 does not.
            oNodes = tsNode.SelectNodes("t/f[contains('," & sLockFlds & ",',concat(',',@i,','))]")
            For Each oNode In oNodes
                ' s的EDITSTYPE_NA属性赋值为-1，根据生成规则对要生成公式的原无公式格子生成
                oNode.SetAttribute("s", CStr(CInt(editStyle.na)))
            Next

        End If
        If Not (sHiddenFlds Is Nothing) _
                AndAlso sHiddenFlds.Length > 0 Then
            ' Each ";"-separated entry keeps the text after its first colon. "x:5;y:9" gives
            ' ",5,9,"; an entry without a colon is kept whole because IndexOf returns -1.
            tmp = sHiddenFlds.Split(";"c)   '- split by ";"
            If tmp.Length > 0 Then
                For i = 0 To tmp.Length - 1
                    If CStr(tmp(i)).Length > 0 Then
                        ' 这个增加字段存在bug: 将loginID.2_1作为000.2_1保存到sLockFlds串中
                        sArrlock = sArrlock & CStr(tmp(i)).Substring(CStr(tmp(i)).IndexOf(":") + 1) & ","
                    End If
                Next
            End If
            ' Hidden fields are applied even on read-only cases, since this part is outside the
            ' isReadOnly test.
            oNodes = tsNode.SelectNodes("t/f[contains('" & sArrlock & "',concat(',',@i,','))]")
            For Each oNode In oNodes
                oNode.SetAttribute("s", CStr(CInt(editStyle.hidden_num_cmt)))

            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies each css rule's id onto the fields listed in its flds attribute as an "xl" attribute.
    ''' Ids that match no field are skipped, and a field listed under several rules keeps the last
    ''' rule's id.
    ''' </summary>
    Private Sub setFldCss(ByRef tsNode As XmlElement, ByRef cssNode As XmlElement)
        'tsnode表示xmltp文档  cssnode表示css文档xmlcss文档
        If cssNode Is Nothing Then
            Exit Sub
        End If
        Dim oNodes As XmlNodeList
        Dim oNode As XmlElement
        Dim cssId As String = ""
        oNodes = cssNode.SelectNodes("xl[@flds!='']")

        For Each oNode In oNodes
            Dim arrayElement() As String
            Dim allflds As String
            Dim ii As Integer
            Dim totnums As Integer
            cssId = oNode.Attributes("id").Value
            allflds = oNode.GetAttribute("flds")
            arrayElement = allflds.Split(","c)
            totnums = UBound(arrayElement)
            For ii = 0 To totnums
                Dim tpnode As XmlElement
                ' Fields are matched on their "i" id as a string.
                tpnode = CType(tsNode.SelectSingleNode("t/f[@i='" & arrayElement(ii) & "']"), XmlElement)

                If Not (tpnode Is Nothing) Then
                    tpnode.SetAttribute("xl", cssId)
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Same mapping as setFldCss, using "st" rules and writing the rule id into each listed field's
    ''' "st" attribute.
    ''' </summary>
    Private Sub setFldFormat(ByRef stsRoot As XmlElement, ByRef tsNode As XmlElement)
        Dim oNodes As XmlNodeList
        Dim oNode As XmlElement
        Dim cssId As String = ""
        If stsRoot Is Nothing Then

            Exit Sub
        End If
        oNodes = stsRoot.SelectNodes("st[@flds!='']")

        For Each oNode In oNodes
            Dim arrayElement As Object
            Dim allflds As String
            Dim ii As Integer
            Dim totnums As Integer
            cssId = oNode.Attributes("id").Value
            allflds = oNode.GetAttribute("flds")
            arrayElement = allflds.Split(","c)
            totnums = UBound(arrayElement)
            For ii = 0 To totnums
                Dim tpnode As XmlElement
                tpnode = CType(tsNode.SelectSingleNode("t/f[@i='" & arrayElement(ii) & "']"), XmlElement)
                If Not (tpnode Is Nothing) Then
                    tpnode.SetAttribute("st", cssId)
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Builds an allInputVars element with one InputVars child for each query rule that has input
    ''' variables. Each child holds InputVar entries split from the rule's "a:b,c:d" list.
    ''' </summary>
    Private Sub GetInputParaInRules(ByRef inputsRoot As XmlElement)
        ' get input paras in rules for FormatConditions_
        Dim qr As cRuleQry
        Dim x As String
        Dim arrBase() As String
        Dim oDoc As System.Xml.XmlDocument ' As DOMDocument
        Dim i, p As Integer
        Dim InputsNode As XmlElement
        Dim opNode As XmlElement
        Dim oRA As cRuleAgent
        Dim inputVars As String = ""
        ' The element is created in a new document but never added to it; it is returned
        ' standalone through inputsRoot.
        oDoc = New System.Xml.XmlDocument
        '-- 1. 生成数据节点
        inputsRoot = oDoc.CreateElement("allInputVars")
        oRA = New cRuleAgent

        ' Only query rules are scanned; update rules add no input variables.
        For i = 0 To m_oRuleQrys.Count - 1
            qr = m_oRuleQrys.Item(i)
            With qr
                x = oRA.getInputVar(.RuleSpec)  ' returns ‘bt:fld,bt:fld’
                If x <> "" Then
                    InputsNode = oDoc.CreateElement("InputVars")
                    inputsRoot.AppendChild(InputsNode)
                    InputsNode.SetAttribute("id", .RuleId)
                    InputsNode.SetAttribute("rulename", .RuleName)
                    ' Each comma entry becomes one InputVar.
                    arrBase = Split(x, ",")
                    For p = 0 To UBound(arrBase)
                        opNode = oDoc.CreateElement("InputVar")
                        ' The part before the first colon goes to "name" and the rest to "bt". For
                        ' example, "12:Qty" gives name="12" and bt="Qty". An entry with no colon
                        ' makes Substring throw, which ProcView_ records as -201.
                        Dim iPos As Integer = arrBase(p).IndexOf(":")
                        Dim fldId As String = arrBase(p).Substring(0, iPos)
                        Dim caption As String = arrBase(p).Substring(iPos + 1)
                        opNode.SetAttribute("name", fldId)
                        opNode.SetAttribute("bt", caption)
                        InputsNode.AppendChild(opNode)
                    Next
                End If
            End With
        Next
    End Sub
    Private Sub setSheetToNo(ByVal chartsNode As XmlElement, ByVal bkNode As XmlElement)
        '-- 描述：设置与sheet相关联的折线图的关系。只有表单和SHEET有关联关系时才使用。当单元格指定了关联的画图的时候才调用

    End Sub
    Private Function testIsReadOnly() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Sets button states in maMenus from BookProp flags and template settings. It also reloads
    ''' m_oESTabs from the local store, replacing the table set cached by TmpInstance_. It uses Add
    ''' for most keys, so it should run once on a fresh instance.
    ''' </summary>
    Public Sub dealMenu(ByVal thisBook As BookProp)

        ' A read-only case hides every editing button, then hides edit and redo unless allowed;
        ' manual rules only switch btnAppRules to "show".
        If thisBook.IsReadOnly = True Then
            Call dealMenu_hideAllBtn()
            If thisBook.bCaseEdit = False Then
                maMenus.Add("btnCaseEdit", "hidden")
            End If
            If thisBook.bCaseRedo = False Then
                maMenus.Add("btnCaseRedo", "hidden")
            End If
            If thisBook.hasRulesManual = True Then
                If maMenus.ContainsKey("btnAppRules") Then
                    maMenus("btnAppRules") = "show"

                End If

            End If

        Else
            ' Editable cases never show edit or redo.
            maMenus.Add("btnCaseEdit", "hidden")
            maMenus.Add("btnCaseRedo", "hidden")

            ' A query-only template hides all editing buttons and shows only btnQry.
            If thisBook.QryOnly Then
                Call dealMenu_hideAllBtn()
                If maMenus.ContainsKey("btnQry") Then
                    maMenus("btnQry") = "show"
                End If
            Else
                ' On a work item, temp save and send-back follow the flags from GetWiTaskInfo_;
                ' outside a work item, both are hidden.
                maMenus.Add("btnQry", "hidden")

                If thisBook.WiId <> "" Then
                    If Not thisBook.CanSaveTempWi Or thisBook.NoTempSave Then
                        maMenus.Add("btnSaveTempWi", "hidden")
                    End If
                    If Not thisBook.CanUntreadWi Then
                        maMenus.Add("btnUntreadWi", "hidden")
                    End If
                Else
                    maMenus.Add("btnSaveTempWi", "hidden")
                    maMenus.Add("btnUntreadWi", "hidden")
                End If

            End If

            ' The indexer assignment adds or replaces, so btnAppRules can be set even when
            ' dealMenu_hideAllBtn already added it.
            If thisBook.hasRulesManual = True Then
                If maMenus.ContainsKey("btnAppRules") Then
                    maMenus("btnAppRules") = "show"
                End If

            Else
                ' Without manual rules, btnAppRules ends up "disable" on both branches; the check
                ' only picks between indexer and Add.
                If maMenus.ContainsKey("btnQry") Then
                    maMenus("btnAppRules") = "disable"
                Else
                    maMenus.Add("btnAppRules", "disable")
                End If
            End If

        End If
        '-- 表单是否可以打印
        If Not thisBook.canPrintCase Or (m_oTmp.Prop.NoSaveNoPrint _
                    And (thisBook.IsNew Or thisBook.isFirst)) Then
            ' Printing is disabled when not allowed, or when the template forbids printing before
            ' saving and the case is new or at its first step.
            maMenus.Add("tbtn_print", "disable")
            maMenus.Add("tbtn_print_preview", "disable")
            maMenus.Add("tbtn_print_custom", "disable")
        End If
        ' 批量修改无案件进度
        If (thisBook.WiId = "" AndAlso thisBook.OpenWiId = "") OrElse Not thisBook.CanWatchWfProc Then
            ' The schedule button needs a work item id, either current or opened, and permission
            ' to watch the workflow.
            maMenus.Add("btnSchedule", "hidden")
        End If
        '-- get all rt tables for checking data
        m_oESTabs = New ESRtTables
        ' Tables are reloaded here; the check below uses the table count.
        Dim rtRepo As New ESRtTableRepo
        rtRepo.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        m_oESTabs = rtRepo.GetAll_Local(thisBook.RtId, DBHelper.CreateDba2Local(thisConn.localDBKey, ""), CESEnum_TabStyle.general_tab, False)    ' 取全部表

        If m_oESTabs.Count = 0 AndAlso maMenus.ContainsValue("btnSave") Then
            If maMenus("btnSave") <> "hidden" Then
                maMenus("btnSave") = "disable"
            Else
                maMenus.Add("btnSave", "disable")
            End If

        End If

    End Sub
    ''' <summary>
    ''' Hashtable.Add throws when btnName is already present, so each rule button is registered
    ''' once.
    ''' </summary>
    Public Sub dealRuleMenu(ByVal btnName As String, ByVal sText As String)
        maRuleMenus.Add(btnName, sText)
    End Sub
    ''' <summary>
    ''' Hides save, query, temp-save and send-back, and disables rules. Callers must not have added
    ''' these keys before.
    ''' </summary>
    Private Sub dealMenu_hideAllBtn()
        maMenus.Add("btnSave", "hidden")
        maMenus.Add("btnQry", "hidden")
        maMenus.Add("btnSaveTempWi", "hidden")
        maMenus.Add("btnUntreadWi", "hidden")
        maMenus.Add("btnAppRules", "disable")
    End Sub

    ''' <summary>
    ''' Copies fields marked NoClear from the previous case (sLastKK) into the new case (kk) inside
    ''' one transaction and adds their ids to changedFlds. Group tables are updated in place, and
    ''' detail tables get copied rows. bNoClearDetail becomes True once rows are copied. The method
    ''' returns True on every path.
    ''' </summary>
    Public Function noClear(ByVal sLastKK As String, ByVal kk As String, _
                        ByRef bNoClearDetail As Boolean, ByRef changedFlds As String) As Boolean
        ' 取消不清空属性 2007/02/22
        ' 复制属性noclear属性为yes的所有字段
        Dim arrChangedFlds As String()
        Dim sNoClearFlds As String = ""
        Dim dt As String = ""
        Dim slDBKeys As Dictionary(Of String, String)
        Dim nflds As Integer
        Dim ic As Integer
        Dim para As CLDBCommon.cESParams
        Dim sql As String
        Dim rs As CLDBCommon.IESRecordset
        Dim flds As String
        Dim oT As ESRtTable
        Dim Key As String
        Dim fldKey As String
        Dim itemsD() As String

        dt = ""
        sNoClearFlds = ""
        slDBKeys = New Dictionary(Of String, String)
        para = New CLDBCommon.cESParams()

        ' changedFlds has the form "T1:F1,F2;T3:F5"; each entry needs a colon and a distinct table
        ' key, and this parse runs outside the Try, so a bad entry reaches the caller.
        If Len(changedFlds) > 0 Then
            arrChangedFlds = Split(changedFlds, ";")
            For ic = 0 To UBound(arrChangedFlds)
                slDBKeys.Add(Split(arrChangedFlds(ic), ":")(0), Split(arrChangedFlds(ic), ":")(1))
            Next
        End If

        Try
            ' Every update and insert below runs in this transaction; an exception rolls all of
            ' them back and is not rethrown.
            m_oDba.BeginTrans()
            ' itemsD holds three empty buckets, one for each HeadMark value 0 to 2 of a row table;
            ' it is reset for each table.
            itemsD = ",,".Split(","c)

            For Each oT In m_oESTabs

                dt = "" : sNoClearFlds = ""
                itemsD = ",,".Split(","c)
                nflds = oT.Fields.Count
                Key = "T" & CStr(oT.Id) 'dbtName

                For ic = 0 To nflds - 1
                    With oT.Fields.Item(ic)
                        If .NoClear Then
                            fldKey = "F" & CStr(.Id)

                            '-- 1. fill the changed fld 
                            ' generates [update set f0 = <N-1>.f0...]
                            If oT.Style = CESEnum_TabStyle.group_tab Then
                                ' Group-table values are copied only when the previous case has a
                                ' non-empty value, so an empty old value is not written over the
                                ' new case's value.
                                sql = "select " & fldKey & " from " & Key & " where kk='" & SqlText_(sLastKK) & "'"
                                rs = m_oDba.ExecQuery(sql, para, Nothing)
                                Using rs
                                    If CStr(rs.fields(0, "")) <> "" Then
                                        ' The placeholders are replaced by text, so the update
                                        ' copies column F<id> from the old kk row to the new kk
                                        ' row of table T<id>.
                                        sql = "update @t set @f=(select @f from @t where kk='@kk0') where kk='@kk1' "
                                        sql = Replace(sql, "@t", Key)
                                        sql = Replace(sql, "@f", fldKey)
                                        sql = Replace(sql, "@kk0", SqlText_(sLastKK))
                                        sql = Replace(sql, "@kk1", SqlText_(kk))
                                        m_oDba.ExecSql(sql, para, Nothing, False, Nothing)
                                    End If
                                End Using

                            End If
                            ' dt collects every kept column of the table for the row copy, and
                            ' sNoClearFlds collects them for changedFlds.
                            pubfunc.f_appItemToList(fldKey, dt, ",", True)
                            '在自动明细表不清空的处理
                            pubfunc.f_appItemToList(fldKey, sNoClearFlds, ",", True)
                            If oT.Style = CESEnum_TabStyle.row_tab Then
                                ' Row-table fields are also sorted into the bucket for their
                                ' HeadMark, which must be 0, 1 or 2 to index itemsD.
                                pubfunc.f_appItemToList(fldKey, itemsD(.HeadMark), ",", True)
                            End If
                        End If
                    End With
                Next

                '-- 2. 引用不清空的字段值
                If Not oT.Style = CESEnum_TabStyle.group_tab And Len(dt) > 0 Then

                    ' Reached only for non-group tables with kept fields, so BaseBook later knows
                    ' detail rows already exist.
                    bNoClearDetail = True

                    ' 可能有问题 bhv, 在可加行状态下，怎么确定有几行
                    nflds = CInt(IIf(oT.Style = CESEnum_TabStyle.row_tab, 2, 0))
                    ' A row table loops over three sub-tables T<id>_0 to T<id>_2, each with its
                    ' own bucket; other tables run once against T<id> with all kept columns.
                    For ic = 0 To nflds
                        If oT.Style = CESEnum_TabStyle.row_tab Then
                            dt = itemsD(ic)
                            Key = "T" & CStr(oT.Id) & "_" & ic.ToString
                        End If
                        ' A sub-table with no kept fields is skipped, so no rows are inserted into
                        ' it.
                        If String.IsNullOrEmpty(dt) Then
                            Continue For
                        End If
                        ' rn is always copied, and cn is added only for sub-table 0 of a row
                        ' table. For example, a row table 4 with F10 at HeadMark 0 copies
                        ' "cn,rn,F10" within T4_0.
                        dt = "rn," & dt
                        If oT.Style = CESEnum_TabStyle.row_tab And ic = 0 Then
                            dt = "cn," & dt
                        End If
                        ' Copies every row of the old kk into the new kk, keeping the listed
                        ' column values.
                        sql = "insert into @t (kk,@f) select '@kk1',@f from @t where kk='@kk0' "
                        sql = Replace(sql, "@t", Key)
                        sql = Replace(sql, "@f", dt)
                        sql = Replace(sql, "@kk0", SqlText_(sLastKK))
                        sql = Replace(sql, "@kk1", SqlText_(kk))
                        m_oDba.ExecSql(sql, para, Nothing, False, Nothing)
                    Next
                    ' The key is reset to T<id> so changedFlds is recorded under the table, not
                    ' under the last sub-table.
                    Key = "T" & CStr(oT.Id)
                End If

                ' Kept fields are merged into any list already given for the same table, otherwise
                ' added as a new entry.
                If Len(sNoClearFlds) > 0 Then
                    If slDBKeys.ContainsKey(Key) Then
                        flds = slDBKeys(Key)
                        Call PubWeb.f_mergeSet(flds, sNoClearFlds, ",")
                        slDBKeys(Key) = flds
                    Else
                        slDBKeys.Add(Key, sNoClearFlds)
                    End If
                End If
            Next

            ' Committed only after every table succeeded; a failure in any table undoes all of
            ' them.
            m_oDba.CommitTrans()
        Catch exc As Exception
            ' On failure the exception is swallowed; changedFlds is still rebuilt below from what
            ' was gathered.
            m_oDba.RollbackTrans()
        End Try

        ' Rebuilt in the same "T:F,F;T:F" form that was parsed at the top.
        If slDBKeys.Count > 0 Then
            changedFlds = PubWeb.joinHash(slDBKeys, ";", ":", True)
        End If

        ' The caller does not receive a success flag; it reads the outcome from bNoClearDetail and
        ' changedFlds.
        Return True
    End Function

    '-- 2010/09/10, 从不清空中分离出来的函数
    Private Sub TransData(ByVal TransPara As Hashtable, ByRef changedFlds As String, ByVal kk As String)
        ' Writes values from TransPara into the new case's tables. Keys are field names,
        ' "table.field" names or numeric ids, and each value is an ArrayList of values.
        ' Group-table fields get one update; fields of other tables are gathered by table and
        ' inserted as rows. Every written field is added to changedFlds in the same format noClear
        ' uses.
        Dim arrChangedFlds As String()
        Dim beginTrans As Boolean
        Dim field As ESRtField
        Dim tab As New ESRtTable
        Dim tabFlds As Dictionary(Of String, String)
        Dim totFlds As Dictionary(Of String, String) = New Dictionary(Of String, String)
        tabFlds = New Dictionary(Of String, String)
        Dim ic As Integer
        Dim flNos As Integer
        Dim qfldName, key, sql, vFlds, flds, vKey As String
        Dim itemsName() As String
        Dim para As cESParams
        Dim en As System.Collections.IEnumerator
        Dim vtilNo, i, nRowIndex As Integer
        Dim hNames, tdNames As String
        Dim tabKey As String
        Dim values As Object

        ' Existing entries from noClear are loaded first so both sources end up in one list.
        If Len(changedFlds) > 0 Then
            arrChangedFlds = Split(changedFlds, ";")
            For ic = 0 To UBound(arrChangedFlds)
                totFlds.Add(Split(arrChangedFlds(ic), ":")(0), Split(arrChangedFlds(ic), ":")(1))
            Next
        End If

        flNos = TransPara.Count

        beginTrans = False
        Try
            ' BeginTrans reports whether a transaction was started; commit and rollback run only
            ' when it returned True.
            beginTrans = m_oDba.BeginTrans()
            en = TransPara.Keys.GetEnumerator()
            para = New cESParams()
            While en.MoveNext()   ' the Key in hash is fldName
                qfldName = CStr(en.Current)  ' qfld.fld.Name  (hash key)
                If qfldName = "" Then Continue While

                '- 2. get this field object in Fields collection
                field = GetFldObj(qfldName, m_oESTabs, tab)

                ' A group-table field takes only the first value from its list.
                values = CType(TransPara(qfldName), System.Collections.ArrayList)(0)    ' qfld.values
                vKey = "T" & tab.Id
                key = "F" & field.Id

                ' An empty first value leaves the group field unchanged.
                If tab.Style = CESEnum_TabStyle.group_tab Then ' "group_tab"
                    If CStr(values) <> "" Then
                        sql = "update " & vKey & " set " & key & "='" & SqlText_(values) & "' where kk='" & SqlText_(kk) & "' "
                        m_oDba.ExecSql(sql, para, Nothing, False, Nothing)
                    End If
                Else  ' qry_table and file_table
                    ' Non-group fields are gathered per table key, keeping the TransPara names to
                    ' look up their value lists later.
                    If tabFlds.ContainsKey(vKey) Then
                        tabFlds(vKey) = tabFlds(vKey) & "," & qfldName
                    Else
                        tabFlds.Add(vKey, qfldName)
                    End If
                End If

                '-- for changedFlds to pass to client 
                vFlds = vKey
                ' Each field is recorded as F<id> under T<id>, adding to any fields already listed
                ' for that table.
                If totFlds.ContainsKey(vFlds) Then
                    flds = totFlds(vFlds)
                    pubfunc.f_appItemToList(key, flds, ",", True)
                    totFlds(vFlds) = flds
                Else
                    totFlds.Add(vFlds, key)
                End If
            End While
            ' changedFlds is set before the row inserts, so it lists the fields even if an insert
            ' later fails and is rolled back.
            If totFlds.Count > 0 Then
                changedFlds = PubWeb.joinHash(totFlds, ";", ":", True)
            End If
            ' When only group fields were given, the updates are committed here and no rows are
            ' inserted.
            If tabFlds.Count = 0 Then
                If beginTrans Then m_oDba.CommitTrans()
                Exit Sub
            End If

            flNos = tabFlds.Count

            For Each tabKey In tabFlds.Keys
                tdNames = ""
                hNames = ""
                tab = m_oESTabs.Item(tabKey)

                itemsName = Split(tabFlds(tabKey), ",")

                '声明图片在表格内使用添加按钮可以依次添加，而不是每次都是在第一行添加
                flNos = UBound(itemsName)
                ' The row count comes from the first field's value list; every other field of the
                ' table must have at least that many values, or the index fails and everything is
                ' rolled back.
                vtilNo = CType(TransPara(itemsName(0)), System.Collections.ArrayList).Count

                For i = 0 To flNos
                    qfldName = itemsName(i)    ' qfld.fld.cn
                    field = GetFldObj(qfldName, m_oESTabs, tab)

                    If i = 0 Then
                        ' Column list for the insert: kk, rn, cn for row tables, then F<id> for
                        ' each field, in the same order as the values.
                        tdNames = "kk,rn"
                        If tab.Style = CESEnum_TabStyle.row_tab Then
                            tdNames = tdNames & ",cn"
                        End If
                    End If
                    tdNames = tdNames & ",F" & field.Id   '  有的数据编号还是N(3)_N(4)_0，因为不同列上字段数量不同，所以和标准格式不符
                Next

                ' One insert per row, with rn counting from 1. For example, fields a and b with
                ' two values each give rows with rn 1 and 2 holding (a1,b1) and (a2,b2).
                For nRowIndex = 1 To vtilNo
                    For i = 0 To flNos
                        qfldName = itemsName(i)     'qfld.fld.cn
                        field = GetFldObj(qfldName, m_oESTabs, tab)
                        If i = 0 Then
                            ' Row tables always get cn = 1 for transferred rows.
                            hNames = "'" & SqlText_(kk) & "', " & nRowIndex
                            If tab.Style = CESEnum_TabStyle.row_tab Then
                                hNames = hNames & ", 1"
                            End If
                        End If
                        values = CType(TransPara(qfldName), System.Collections.ArrayList)(nRowIndex - 1)    ' qfld.values(nRowIndex)
                        hNames = hNames & ", '" & SqlText_(values) & "'"
                    Next

                    ' All values are inserted as quoted text with quotes doubled by SqlText_.
                    sql = "insert into @t1(@f1) values( @f0 )"
                    sql = Replace(sql, "@t1", tabKey)
                    sql = Replace(sql, "@f1", tdNames)
                    sql = Replace(sql, "@f0", hNames)
                    m_oDba.ExecSql(sql, para, Nothing, False, Nothing)
                Next
            Next

            If beginTrans Then m_oDba.CommitTrans()

        Catch exc As Exception
            ' Any failure, including a field name GetFldObj cannot find, undoes the writes and
            ' sets error -201.
            If beginTrans Then m_oDba.RollbackTrans()
            pushErr_(-201, exc.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Finds a field across tabs by id or by name and returns it, setting tab to its table. When
    ''' nothing matches, it returns Nothing and leaves tab unchanged.
    ''' </summary>
    Public Function GetFldObj(ByVal FldName As String, tabs As ESRtTables, ByRef tab As ESRtTable) As ESRtField
        Dim isFull As Boolean
        Dim t, f As Integer
        Dim tsF As ESRtField
        Dim tsT As ESRtTable
        Dim fieldName As String
        Dim objTb As String = ""
        isFull = False ' 完整的参数
        ' Only the part after the first dot is matched: "T1.amount" searches for "amount", and the
        ' table part is not used to narrow the search.
        If InStr(FldName, ".") > 0 Then
            isFull = True
            objTb = Split(FldName, ".")(0)
            fieldName = Split(FldName, ".")(1)
        Else
            fieldName = FldName
        End If

        tsT = Nothing
        tsF = Nothing

        For t = 0 To tabs.Count - 1
            For f = 0 To tabs(t).Fields.Count - 1
                ' A numeric name is compared with the field Id, so "12" finds the field with Id
                ' 12; any other name must equal the field's Name.
                If IsNumeric(fieldName) Then
                    If tabs(t).Fields(f).Id <> CDbl(fieldName) Then
                        Continue For
                    End If
                    tsT = tabs(t)
                    tsF = tabs(t).Fields(f)
                    Exit For
                Else
                    If tabs(t).Fields(f).Name = fieldName Then
                        tsT = tabs(t)
                        tsF = tabs(t).Fields(f)
                        Exit For
                    End If
                End If
            Next
            ' The first table with a match ends the search, so a duplicate name in a later table
            ' is never returned.
            If Not (tsT Is Nothing) Then
                Exit For
            End If
        Next
        ' tab is assigned only on success.
        If tsF Is Nothing Then Return Nothing
        tab = tsT
        Return tsF
    End Function

    ''' <summary>
    ''' Fills clientHash with a "treeSpec" table describing every tree-backed field under tsNode.
    ''' Node-select and linked multi-select fields need a non-empty tree attribute, while dynamic
    ''' fields always qualify. clientHash is cleared first, so earlier content is lost.
    ''' </summary>
    Public Sub GetTreeInfo(ByRef clientHash As Hashtable, ByRef tpRoot As XmlElement, ByRef tsNode As XmlElement)
        clientHash.Clear()
        Dim oSNode As XmlElement
        Dim oSNodes As XmlNodeList
        Dim oSNodeF As ES.Field
        ' 解决带校验属性, 工作记录单元格，多选框 树能显示
        oSNodes = tsNode.SelectNodes("t/f[((@s=" & CStr(CInt(editStyle.Node_Select)) & " or @s=" _
                    & CStr(CInt(editStyle.MultSelectLinkSub)) & ") and @tree!='') " _
                    & "or @s=" & CStr(CInt(editStyle.dynamic)) & "]")
        ' With no matching fields, clientHash stays empty after the Clear.
        If oSNodes.Count = 0 Then Exit Sub
        For Each oSNode In oSNodes
            Dim edtType As editStyle
            Dim dynaFld As ESRtField    '  为了获取父目录下的所有子级目录的详细信息
            Dim dynaTable As ESRtTable

            edtType = CType(CInt(oSNode.GetAttribute("s")), editStyle)
            oSNodeF = New ES.Field(oSNode)

            ' Dynamic fields take their tree names from their field standards instead of the
            ' stored tree attribute.
            If edtType = editStyle.dynamic Then
                ' The table is found through the parent node's "n" attribute and the field through
                ' the node's own "n".
                dynaTable = Me.m_oESTabs.Item(oSNode.ParentNode.Attributes("n").Value)
                dynaFld = dynaTable.Fields.Item(oSNode.GetAttribute("n"))  ' 在原始数据里面查找
                '动态树
                Dim FldStdList As ESRtFldStds = dynaFld.FldStdList
                Dim i As Integer

                '获取过滤条件
                For i = 0 To FldStdList.Count - 1
                    With FldStdList.Item(i)
                        '- 获取“标准”对象的spec
                        If Not String.IsNullOrEmpty(.StdFilterSpec) Then
                            ' Filter specs of all standards are merged into the node's tpara
                            ' before any tree entry is built.
                            SetFNodeTPara(.StdFilterSpec, oSNode)
                        End If
                    End With
                Next

                '修改2012-08-16
                For i = 0 To FldStdList.Count - 1
                    With FldStdList.Item(i)
                        ' The tree attribute is overwritten by each standard in turn, and an entry
                        ' is built under that standard's name, so one dynamic field can give
                        ' several treeSpec entries.
                        oSNode.SetAttribute("tree", .StdName)
                    End With
                    GetTreeInfo_(oSNodeF, clientHash, tpRoot, FldStdList.Item(i).StdName)
                Next

            Else
                ' Other fields use their stored tree and the default standard.
                GetTreeInfo_(oSNodeF, clientHash, tpRoot, "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds one treeSpec entry keyed "tree,fieldId", holding the field id and a comma list of
    ''' coordinates for every field named in tpara. A key already present is not rebuilt, and fields
    ''' without a tree add nothing.
    ''' </summary>
    Private Sub GetTreeInfo_(ByRef field As ES.Field, ByRef clientHash As Hashtable, ByRef tpRoot As XmlElement, Optional ByVal stdName As String = "")
        If field.tree Is Nothing Then
            Exit Sub
        End If
        If Not clientHash.ContainsKey("treeSpec") Then
            clientHash.Add("treeSpec", New Collections.Hashtable)
        End If
        Dim treeSpecH As Collections.Hashtable = CType(clientHash("treeSpec"), Collections.Hashtable)
        ' The key makes the same tree on the same field appear once, even when several nodes lead
        ' here.
        If Not treeSpecH.ContainsKey(field.tree & "," & field.fieldId) Then
            Dim off As ES.Field
            Dim tpv_str As String
            Dim splitH As String()
            Dim tpv As Object
            Dim valueStrList As String
            Dim infoL As Collections.ArrayList
            '获取树连接参数
            tpv_str = field.tpara
            valueStrList = ""
            If tpv_str IsNot Nothing Then
                splitH = tpv_str.Split(","c)
                For Each sF As String In splitH

                    off = New ES.Field(tpRoot, sF)
                    If valueStrList.Length > 0 Then
                        valueStrList = valueStrList & ","
                    End If
                    ' tpv stays False unless a matching standard sets it. It chooses whether the
                    ' parameter's coordinates use -1 or the current field's table id.
                    tpv = False
                    For Each t As ESRtTable In Me.m_oESTabs
                        Dim f0 As ESRtField = t.Fields.Item("F" & off.fieldId)
                        If f0 IsNot Nothing AndAlso f0.FldStdList.Count > 0 Then
                            If stdName = "" Then
                                ' With no standard name, the first standard of the parameter field
                                ' decides.
                                tpv = f0.FldStdList(0).FilterNoMatch
                            Else
                                For Each std As ESRtFldStd In f0.FldStdList
                                    If std.StdName = stdName Then
                                        tpv = std.FilterNoMatch
                                        ' The jump skips the remaining standards of this table
                                        ' only; later tables are still checked and can replace
                                        ' tpv.
                                        GoTo gotTreeFilterInfo
                                    End If
                                Next
                            End If
                        End If
gotTreeFilterInfo:
                    Next

                    ' For example, a tpara of "12,15" gives the coordinates of field 12, a comma,
                    ' and the coordinates of field 15.
                    valueStrList = valueStrList & off.coordinatesEx(CInt(IIf(tpv, -1, field.tabId)))    ' -1 -> 全部表, 否则 field.tabId
                Next
            End If
            ' The entry stores the field id at index 0 and the coordinate list at index 1.
            infoL = New Collections.ArrayList(2)
            infoL.Add(field.fieldId)
            infoL.Add(valueStrList)
            treeSpecH.Add(field.tree & "," & field.fieldId, infoL)
            clientHash("treeSpec") = treeSpecH
        End If

    End Sub

    Public Enum clickedBtnSave
        '- 保存按钮点击状态
        '    notClicked = 0: 未点击
        '    clicked = 1: 已点击过
        notClicked = 0
        clicked = 1
    End Enum
End Class

End Namespace
