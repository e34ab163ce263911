' Opens the application's dialog forms and hands their results back to callers. Each wrapper
' creates a new form, passes its arguments to that form's ShowAndReturn, lets the form write
' results into the caller's ByRef variables, and usually turns the DialogResult into a Boolean.
' Overloads supply defaults and funnel into one full signature, as with PopList, PopTree, TmpProp,
' ShowTables and PopDate. The only state the wrappers share is one waiting-message form, which
' BeginShowMsg shows and EndShowMsg hides. DefineFlds runs its dialog on an STA thread when the
' calling thread is not one.
Option Compare Text

Imports System.Threading

Public Class CMControl
    ''' <summary>
    ''' Created once, when the class is first used, and reused by BeginShowMsg and EndShowMsg. Those
    ''' methods only show and hide it, so the same instance keeps its state from one message to the
    ''' next.
    ''' </summary>
    Private Shared m_fWaittingMessage As New VeltaVia.frm_WaitingMessage

    ''' <summary>
    ''' The expression designer can write back exp, expIsFld, expType, sourceTables and joinCond
    ''' because they are ByRef. An empty string is passed for the form parameter that sits between
    ''' enumXml and joinCond.
    ''' </summary>
    Friend Shared Function InputExp(ByRef exp As String, Optional ByRef expIsFld As Boolean = False, Optional ByRef expType As Enum_ExpDataType = Enum_ExpDataType.None,
                            Optional ByVal useFor As Enum_esExpUseFor = Enum_esExpUseFor.All, Optional ByVal typeRequried As Enum_ExpDataType = Enum_ExpDataType.Any,
                            Optional ByRef sourceTables As String = "", Optional ByVal hostRtId As String = "", Optional ByVal formTitle As String = "",
                            Optional ByVal createOnly As Boolean = False, Optional ByVal caxDocType As Integer = 0, Optional ByVal caxXmlStr As String = "",
                            Optional ByVal enumXml As String = "", Optional ByRef joinCond As String = "") As Boolean
        Dim frmUI As VeltaVia.frmDgn_Exp
        Dim rt As Boolean
        frmUI = New VeltaVia.frmDgn_Exp
        ' Only OK sets rt. Cancel or any other result leaves it at its default of False.
        If frmUI.ShowAndReturn(exp, expIsFld, expType, useFor, typeRequried, sourceTables, hostRtId, formTitle, createOnly, caxDocType, caxXmlStr, enumXml, "", joinCond) = DialogResult.OK Then
            rt = True
        End If
        frmUI = Nothing
        Return rt
    End Function

    ''' <summary>
    ''' The dialog result is not used. The workflow form is shown for its own effects, and nothing
    ''' is returned to the caller.
    ''' </summary>
    Friend Shared Sub ShowWorkFlow(ByVal rtId As String, ByVal rtName As String)
        Dim frmUI As VeltaVia.frmDgn_wf
        frmUI = New VeltaVia.frmDgn_wf
        If frmUI.ShowAndReturn(rtId, rtName) = DialogResult.OK Then
        End If
    End Sub

    ''' <summary>
    ''' Opens the template property dialog on its first tab, index 0.
    ''' </summary>
    Friend Shared Function TmpProp(ByVal rtId As String, ByRef rtName As String) As Boolean
        Return TmpProp(rtId, rtName, 0)
    End Function

    ''' <summary>
    ''' tabIndex selects the tab that is shown first. rtName is ByRef, so a name edited in the
    ''' dialog reaches the caller.
    ''' </summary>
    Friend Shared Function TmpProp(ByVal rtId As String, ByRef rtName As String, ByVal tabIndex As Integer) As Boolean
        Dim frmUI As VeltaVia.frmDgn_TmpProp
        Dim rt As Boolean
        frmUI = New VeltaVia.frmDgn_TmpProp
        rt = frmUI.ShowAndReturn(tabIndex, rtId, rtName) = DialogResult.OK
        frmUI = Nothing
        Return rt
    End Function

    ''' <summary>
    ''' Has no return value. The new template's id, name and file come back only through rtId,
    ''' rtName and tmpfile, and classId defaults to 0.
    ''' </summary>
    Friend Shared Sub TmpNew(ByVal sheetNames As String, ByRef rtId As String, ByRef rtName As String, ByRef tmpfile As String, ByVal fileFormat As CESEnum_fileFormat, Optional ByVal classId As Integer = 0)
        Dim frmUI As VeltaVia.frmDgn_TmpNew
        frmUI = New VeltaVia.frmDgn_TmpNew
        frmUI.ShowAndReturn(rtId, rtName, tmpfile, fileFormat, classId)
        frmUI = Nothing
    End Sub

    ''' <summary>
    ''' Reuses the property dialog but opens it at tab index 2. rtName is ByVal here, so a name
    ''' changed in the dialog does not reach the caller.
    ''' </summary>
    Friend Shared Function TmpAuth(ByVal rtId As String, ByVal rtName As String) As Boolean
        Return TmpProp(rtId, rtName, 2)
    End Function

    ''' <summary>
    ''' Discards the deleted ids and reports only whether the table range changed.
    ''' </summary>
    Friend Shared Function ShowTables(ByVal rtId As String) As Boolean
        Dim deleteIds As String = ""
        Dim tabRngChanged As Boolean = False
        Return ShowTables(rtId, deleteIds, tabRngChanged)
    End Function

    ''' <summary>
    ''' Returns the tabRngChanged flag as the dialog left it, not the DialogResult. A dialog that
    ''' closes without touching the flag returns the caller's starting value, which is False when
    ''' called from the short overload.
    ''' </summary>
    Friend Shared Function ShowTables(ByVal rtId As String, ByRef deleteIds As String, ByRef tabRngChanged As Boolean) As Boolean
        Dim frmUI As VeltaVia.frmDgn_Tables
        Dim rt As Boolean
        frmUI = New VeltaVia.frmDgn_Tables
        frmUI.ShowAndReturn(rtId, deleteIds, tabRngChanged)
        rt = tabRngChanged
        frmUI = Nothing
        Return rt
    End Function

    ''' <summary>
    ''' The ruleIds the form may fill are local and discarded. modal is passed through unchanged,
    ''' and nothing is returned.
    ''' </summary>
    Friend Shared Sub ShowRules(ByVal rtId As String, ByVal rtName As String, Optional ByVal modal As Boolean = True)
        Dim frmUI As VeltaVia.frmDgn_Rules
        Dim ruleIds As String = ""
        frmUI = New VeltaVia.frmDgn_Rules
        frmUI.ShowAndReturn(rtId, rtName, ruleIds, modal)
        frmUI = Nothing
    End Sub

    ''' <summary>
    ''' Opens a standard list by name only. Every other argument is empty or Nothing, multi-select
    ''' is off and distinctFromSelf is 1, and the selection is dropped.
    ''' </summary>
    Friend Shared Function PopList(ByVal stdName As String) As Boolean
        Dim selectedItems As String(,) = Nothing
        Return PopList("", "", stdName, "", "", "", False, "", Nothing, Nothing, selectedItems, 1)
    End Function

    Friend Shared Function PopList(ByVal stdName As String, ByRef selectedItems As String(,), Optional ByVal fillList As String = "") As Boolean
        ' fillList lands in the listFill position of the full overload, and the selection comes
        ' back through selectedItems.
        Return PopList("", "", stdName, "", "", fillList, False, "", Nothing, Nothing, selectedItems, 1)
    End Function

    ''' <summary>
    ''' The standard name is read from list.Name, so list must not be Nothing here. The other
    ''' arguments shift one position to fit the full overload.
    ''' </summary>
    Friend Shared Function PopList(ByVal rtId As String, ByVal kk As String, ByVal v As String, ByVal spec As String, ByVal listFill As String, ByVal multiSelect As Boolean,
                            ByVal grpSpec As String, ByVal conn As String, ByVal list As ESStdList, ByRef selectedItems As String(,), Optional ByVal distinctFromSelf As Integer = 1) As Boolean
        Return PopList(rtId, kk, list.Name, v, spec, listFill, multiSelect, grpSpec, conn, list, selectedItems, distinctFromSelf)
    End Function

    Friend Shared Function PopList(ByVal rtId As String, ByVal kk As String, ByVal stdName As String, ByVal v As String, ByVal spec As String, ByVal listFill As String, ByVal multiSelect As Boolean,
                            ByVal grpSpec As String, ByVal conn As String, ByVal list As ESStdList, ByRef selectedItems As String(,), Optional ByVal distinctFromSelf As Integer = 1) As Boolean
        Dim frmUI As VeltaVia.frmRun_PopList
        Dim rt As Boolean
        frmUI = New VeltaVia.frmRun_PopList
        ' Returns True only when the popup closes with OK. selectedItems then holds whatever
        ' two-dimensional array the form wrote.
        rt = frmUI.ShowAndReturn(rtId, kk, stdName, v, spec, listFill, multiSelect, grpSpec, conn, list, selectedItems, distinctFromSelf).Equals(DialogResult.OK)
        frmUI = Nothing
        Return rt
    End Function

    ''' <summary>
    ''' Opens a tree by name with defaults: treeRtnType 0, no connection or tree object, separate
    ''' fill on, single select, and the selection discarded.
    ''' </summary>
    Friend Shared Function PopTree(ByVal stdName As String) As Boolean
        Dim selectedItems As String = ""
        Return PopTree("", stdName, "", 0, Nothing, Nothing, selectedItems, True, False, "", False, False)
    End Function

    Friend Shared Function PopTree(ByVal stdName As String, ByRef selectedItems As String) As Boolean
        Return PopTree("", stdName, "", 0, Nothing, Nothing, selectedItems, True, False, "", False, False)
    End Function

    ''' <summary>
    ''' The tree name comes from tree.Name, so tree must not be Nothing.
    ''' </summary>
    Friend Shared Function PopTree(ByVal rtId As String, ByVal v As String, ByVal treeRtnType As Integer, ByVal conn As String, ByVal tree As ESStdTree, ByRef selectedItems As String,
                            ByVal treeSeparateFill As Boolean, ByVal multiSelect As Boolean, ByVal kk As String, Optional ByVal CheckDescendant As Boolean = False, Optional ByVal stdMia As Boolean = False) As Boolean
        Return PopTree(rtId, tree.Name, v, treeRtnType, conn, tree, selectedItems, treeSeparateFill, multiSelect, kk, CheckDescendant, stdMia)
    End Function

    Friend Shared Function PopTree(ByVal rtId As String, ByVal stdName As String, ByVal v As String, ByVal treeRtnType As Integer, ByVal conn As String, ByVal tree As ESStdTree, ByRef selectedItems As String,
                            Optional ByVal treeSeparateFill As Boolean = True, Optional ByVal multiSelect As Boolean = False, Optional ByVal kk As String = "",
                            Optional ByVal CheckDescendant As Boolean = False, Optional ByVal stdMia As Boolean = False) As Boolean
        Dim frmUI As VeltaVia.frmRun_PopTree
        Dim rt As Boolean
        frmUI = New VeltaVia.frmRun_PopTree
        ' True only on OK. selectedItems is a single string here, unlike the array that PopList
        ' returns.
        rt = frmUI.ShowAndReturn(rtId, stdName, v, treeRtnType, conn, tree, selectedItems, treeSeparateFill, multiSelect, kk, CheckDescendant, stdMia).Equals(DialogResult.OK)
        frmUI = Nothing
        Return rt
    End Function

    ''' <summary>
    ''' Unlike most wrappers, this returns the reader form's own Boolean directly. The card fields
    ''' arrive through the ByRef Hashtable info.
    ''' </summary>
    Friend Shared Function PopIdCardReader(ByVal path As String, ByRef info As Hashtable) As Boolean
        Dim frmUI As PribeVo.IdCardReaderForm
        Dim rt As Boolean
        frmUI = New PribeVo.IdCardReaderForm
        rt = frmUI.showAndReturn(path, info)
        frmUI = Nothing
        Return rt
    End Function

    ''' <summary>
    ''' classId, superId and className are ByRef, so edits or a newly created class come back to the
    ''' caller. The result is True only on OK.
    ''' </summary>
    Friend Shared Function EditClass(ByRef classId As Integer, ByRef superId As Integer, ByRef className As String) As Boolean
        Dim rt As Boolean
        Dim frmUI As New VeltaVia.frmDgn_TmpClass
        rt = frmUI.ShowAndReturn(classId, superId, className).Equals(DialogResult.OK)
        frmUI = Nothing
        Return rt
    End Function

    ''' <summary>
    ''' Every parameter is optional, so a call with no arguments opens the editor with ids of 0 and
    ''' type None.
    ''' </summary>
    Friend Shared Function EditStdClass(Optional ByRef classId As Integer = 0, Optional ByRef superId As Integer = 0, Optional ByVal stdType As CESEnum_StdType = CESEnum_StdType.None, Optional ByRef className As String = "") As Boolean
        Dim rt As Boolean
        Dim frmUI As New VeltaVia.frmAdm_StdClass
        rt = frmUI.ShowAndReturn(classId, superId, stdType, className) = DialogResult.OK
        frmUI = Nothing
        Return rt
    End Function

    ''' <summary>
    ''' hideClass and newAllowed shape the picker. addNew reports back whether the user created a
    ''' class instead of picking one.
    ''' </summary>
    Friend Shared Function EditSelectStdClass(ByVal stdType As CESEnum_StdType, ByRef superId As Integer, ByRef superName As String, Optional ByVal hideClass As String = "", Optional ByVal newAllowed As Boolean = False, Optional ByRef addNew As Boolean = False) As Boolean
        Dim rt As Boolean
        Dim frmUI As New VeltaVia.frmDgn_SelectStdClass
        rt = frmUI.ShowAndReturn(stdType, superId, superName, hideClass, newAllowed, addNew) = DialogResult.OK
        frmUI = Nothing
        Return rt
    End Function

    ''' <summary>
    ''' The same pattern serves the AutoId, Dropdown, Tree and List editors that follow: name and
    ''' classId go in, addNew comes back, and OK gives True.
    ''' </summary>
    Friend Shared Function EditAutoId(Optional ByVal name As String = "", Optional ByVal classId As Integer = 0, Optional ByRef addNew As Boolean = False) As Boolean
        Dim rt As Boolean
        Dim frmUI As New VeltaVia.frmAdm_StdAutoId
        rt = frmUI.ShowAndReturn(name, classId, addNew) = DialogResult.OK
        frmUI = Nothing
        Return rt
    End Function

    Friend Shared Function EditDropdown(Optional ByVal name As String = "", Optional ByVal classId As Integer = 0, Optional ByRef addNew As Boolean = False) As Boolean
        Dim rt As Boolean
        Dim frmUI As New VeltaVia.frmAdm_StdDropdown
        rt = frmUI.ShowAndReturn(name, classId, addNew) = DialogResult.OK
        frmUI = Nothing
        Return rt
    End Function

    Friend Shared Function EditTree(Optional ByVal name As String = "", Optional ByVal classId As Integer = 0, Optional ByRef addNew As Boolean = False) As Boolean
        Dim rt As Boolean
        Dim frmUI As New VeltaVia.frmAdm_StdTree
        rt = frmUI.ShowAndReturn(name, classId, addNew) = DialogResult.OK
        frmUI = Nothing
        Return rt
    End Function

    Friend Shared Function EditList(Optional ByVal name As String = "", Optional ByVal classId As Integer = 0, Optional ByRef addNew As Boolean = False) As Boolean
        Dim rt As Boolean
        Dim frmUI As New VeltaVia.frmAdm_StdList
        rt = frmUI.ShowAndReturn(name, classId, addNew) = DialogResult.OK
        frmUI = Nothing
        Return rt
    End Function

    Friend Shared Function Edit2dBarcode(Optional ByVal id As Integer = 0, Optional ByVal classId As Integer = 0, Optional ByRef addNew As Boolean = False) As Boolean
        Dim rt As Boolean
        ' The barcode editor opens only when the feature level is at least 2. At level 1, for
        ' example, no form appears and the uninitialised rt returns False.
        If DMConst.g_iFeature >= 2 Then
            Dim frmUI As New VeltaVia.frmAdm_Std2dBarcode
            Dim barcodeName As String = ""
            ' Returns the form's result as given rather than comparing it with OK, and the
            ' barcodeName it fills is discarded.
            Return frmUI.ShowAndReturn(id, classId, addNew, barcodeName)
        End If
        Return rt
    End Function

    Friend Shared Function SelectTmpClass(ByRef iClassId As Integer, ByRef sFullName As String, ByRef sSelfName As String, ByVal bNewAllowed As Boolean, Optional ByVal bHideClassIn As Boolean = False, Optional ByVal sHideClass As String = "") As Boolean
        Dim frmUI As VeltaVia.frmDgn_selectTmpClass
        Dim rt As Boolean
        frmUI = New VeltaVia.frmDgn_selectTmpClass
        ' iClassId, sFullName and sSelfName come back on selection. bHideClassIn and sHideClass
        ' control which classes the picker leaves out.
        rt = frmUI.ShowAndReturn(iClassId, sFullName, sSelfName, bNewAllowed, bHideClassIn, sHideClass).Equals(DialogResult.OK)
        frmUI = Nothing
        Return rt
    End Function

    Friend Shared Function SelectTable(Optional ByRef tid As String = "", Optional ByVal notQry As Boolean = False, Optional ByVal rewriTe As Boolean = False, Optional ByVal map As Boolean = False,
                            Optional ByRef newView As Boolean = False, Optional ByVal exceptDtIds As String = "", Optional ByVal onlyCreated As Boolean = False) As Boolean
        Dim frmUI As VeltaVia.frmAdm_StdDropDown_SelTable
        Dim rt As Boolean
        frmUI = New VeltaVia.frmAdm_StdDropDown_SelTable
        ' tid returns the chosen table id, and newView reports whether a new view was made.
        ' exceptDtIds and onlyCreated narrow the choices.
        rt = frmUI.ShowAndReturn(tid, notQry, rewriTe, map, newView, exceptDtIds, onlyCreated).Equals(DialogResult.OK)
        frmUI = Nothing
        Return rt
    End Function

    Friend Shared Function TmpSaveAs(ByVal rtId As String, ByRef rtIdNew As String) As Boolean
        Dim frmUI As VeltaVia.frmDgn_TmpSaveAs
        Dim rt As Boolean
        frmUI = New VeltaVia.frmDgn_TmpSaveAs
        ' rtIdNew receives the id of the copy and is meaningful only when this returns True.
        rt = frmUI.ShowAndReturn(rtId, rtIdNew) = DialogResult.OK
        frmUI = Nothing
        Return rt
    End Function

    Friend Shared Function SaveFilter(ByRef dataFilter As CESType_DataFilter) As Boolean
        Dim frmUI As VeltaVia.frmDat_SaveFilter
        ' The initial True is always overwritten by the OK comparison below.
        Dim rt As Boolean = True
        frmUI = New VeltaVia.frmDat_SaveFilter
        rt = frmUI.ShowAndReturn(dataFilter) = DialogResult.OK
        frmUI = Nothing
        Return rt
    End Function

    Friend Shared Function ShowForm_SelectTmpToFill(ByVal tmps As cTmps, ByVal recRtIds As String, ByRef rtId As String, ByRef rtName As String, Optional ByVal multiSelect As Boolean = False) As Boolean
        Dim frmUI As VeltaVia.frmDgn_TmpSelect
        Dim rt As Boolean
        frmUI = New VeltaVia.frmDgn_TmpSelect
        ' tmps and recRtIds supply the candidate templates. The chosen id and name return through
        ' rtId and rtName, and with multiSelect these may carry more than one entry.
        rt = frmUI.ShowAndReturn(tmps, recRtIds, rtId, rtName, multiSelect).Equals(DialogResult.OK)
        frmUI = Nothing
        Return rt
    End Function

    Friend Shared Sub CaseRelaDocs(ByVal rcId As String, ByVal name As String, ByRef caller As Object)
        Dim frmUI As VeltaVia.frmDm_RelationDoc
        frmUI = New VeltaVia.frmDm_RelationDoc
        ' False is passed as the form's last argument, and caller is handed over ByRef. No result
        ' is returned.
        frmUI.ShowAndReturn(rcId, name, caller, False)
        frmUI = Nothing
    End Sub

    Friend Shared Function SelectStds(ByVal find2dBarcode As Boolean, ByVal findSign As Boolean, ByRef stdIds As String, ByRef stdNames As String, ByRef stdType As Integer, ByRef stdTypes As String, ByRef stdDtName As String) As Boolean
        Dim frmUI As VeltaVia.frmDgn_SelectStd
        Dim rt As Boolean
        frmUI = New VeltaVia.frmDgn_SelectStd
        ' All the selection outputs are ByRef strings or integers filled by the form.
        ' find2dBarcode and findSign are ByVal flags passed straight to it.
        rt = frmUI.ShowAndReturn(find2dBarcode, findSign, stdIds, stdNames, stdType, stdTypes, stdDtName).Equals(DialogResult.OK)
        frmUI = Nothing
        Return rt
    End Function

    Friend Shared Function ShowInitAutoId(ByVal stdId As String, ByVal rtfId As String, ByRef stdAutoId As ESStdAutoId) As Boolean
        Dim frmUI As VeltaVia.frmDgn_ShowInitAutoId
        Dim rt As Boolean
        frmUI = New VeltaVia.frmDgn_ShowInitAutoId
        ' stdAutoId is ByRef, so the form can replace the AutoId object it was given.
        rt = frmUI.ShowAndReturn(stdId, rtfId, stdAutoId).Equals(DialogResult.OK)
        frmUI = Nothing
        Return rt
    End Function

    Friend Shared Function EditView(Optional ByRef id As Integer = 0, Optional ByRef viewName As String = "", Optional ByVal notReadOnly As Boolean = True, Optional ByVal classId As Integer = 0, Optional ByRef addNew As Boolean = False) As Boolean
        Dim rt As Boolean
        Dim frmUI As New VeltaVia.frmDgn_View
        ' notReadOnly defaults to True, so views open editable unless the caller says otherwise.
        rt = frmUI.ShowAndReturn(id, viewName, notReadOnly, classId, addNew) = DialogResult.OK
        frmUI = Nothing
        Return rt
    End Function

    ''' <summary>
    ''' Sets the text, then shows the shared form modelessly. Update forces an immediate repaint, so
    ''' the message is visible even when the calling thread goes straight into long work without
    ''' pumping messages.
    ''' </summary>
    Public Shared Sub BeginShowMsg(ByVal msg As String)
        m_fWaittingMessage.ShowMessage(msg)
        m_fWaittingMessage.Show()
        m_fWaittingMessage.Update()

    End Sub

    ''' <summary>
    ''' Asks the operator for its waiting-message state by passing True, hides the shared form, and
    ''' passes False only if the operator reported it was showing. Any exception is swallowed, so
    ''' ending the message never interrupts the caller.
    ''' </summary>
    Public Shared Sub EndShowMsg()
        Try
            Dim isShowing As Boolean
            isShowing = g_oOperator.ShowWaitingMsg(True)
            m_fWaittingMessage.Hide()
            If isShowing Then
                g_oOperator.ShowWaitingMsg(False)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Friend Shared Sub TmpOpen(ByRef isNew As Boolean, ByRef rtId As String, ByRef rtName As String, ByRef tmpfile As String, ByVal xlFileFormat As CESEnum_fileFormat)

        Dim frmUI As VeltaVia.frmDgn_TmpOpen
        frmUI = New VeltaVia.frmDgn_TmpOpen

        ' After OK there are three outcomes. A non-empty rtId opens an existing template. An empty
        ' rtId with isNew set runs TmpNew to create one. An empty rtId without isNew leaves rtId
        ' empty. Any result other than OK leaves the variables as the dialog set them.
        If frmUI.ShowAndReturn(rtId, rtName, isNew) = DialogResult.OK Then
            If rtId <> "" Then
                isNew = False
            Else
                If isNew Then
                    isNew = True
                    ' TmpNew fills rtId, rtName and tmpfile through the same ByRef variables, so
                    ' the caller sees the newly created template.
                    TmpNew("", rtId, rtName, tmpfile, xlFileFormat)
                Else
                    rtId = ""
                End If
            End If
        End If
        frmUI = Nothing
    End Sub

    Friend Shared Sub TmpSaveChoice(ByVal tmpName As String, ByVal mustSave As Boolean, ByVal xlVersion As Integer,
                            ByRef shXml As String,
                            ByRef saveLocal As Boolean, ByRef localFileName As String, ByRef makeWeb As Boolean, ByRef xlFileFormat As CESEnum_fileFormat, ByRef tmpChoice As Enum_ESCBase.CESEnum_SaveChoice)
        Dim frmUI As VeltaVia.frmDgn_TmpSave
        frmUI = New VeltaVia.frmDgn_TmpSave
        ' The result is ignored. The caller reads the user's choice only from shXml, saveLocal,
        ' localFileName, makeWeb, xlFileFormat and tmpChoice.
        If frmUI.ShowAndReturn(tmpName, mustSave, xlVersion, shXml, saveLocal, localFileName, makeWeb, xlFileFormat, tmpChoice) = DialogResult.OK Then
        End If

    End Sub

    Friend Shared Sub CaseSaveChoice(ByVal rtId As String, ByVal rtName As String, ByVal wftId As Integer,
                            ByRef nextwfts As String,
                            ByRef saveLocal As Boolean, ByRef localFileName As String, ByVal fileFormat As Integer, ByVal isReadonly As Boolean,
                            ByRef tmpChoice As Enum_ESCBase.CESEnum_SaveChoice, ByVal temporary As Boolean, ByRef nextWftsUsers As String)
        Dim frmUI As frmRun_CaseSave
        frmUI = New VeltaVia.frmRun_CaseSave
        ' TopMost keeps the save dialog above other windows.
        frmUI.TopMost = True
        ' Both branches are empty, so callers rely only on the ByRef outputs such as nextwfts,
        ' tmpChoice and nextWftsUsers.
        If frmUI.ShowAndReturn(rtId, rtName, wftId, nextwfts, saveLocal, localFileName, fileFormat, isReadonly, tmpChoice, temporary, nextWftsUsers) <> DialogResult.None Then
        Else

        End If

    End Sub

    ''' <summary>
    ''' value is ByVal, so the picked date is lost. The call binds to the String overload at screen
    ''' position 0, 0 and reports only whether the user chose OK.
    ''' </summary>
    Friend Shared Function PopDate(ByVal value As String) As Boolean
        Return PopDate(0, 0, value, CESEnum_TimeFmt.DateOrTime)
    End Function
    Friend Shared Function PopDate(ByVal left As Double, ByVal top As Double, ByRef value As Object, Optional timeFmt As CESEnum_TimeFmt = CESEnum_TimeFmt.DateOrTime) As Boolean
        Dim value2 As String
        Dim rt As Boolean
        ' The numeric value is turned into date text for the picker. It is converted back with
        ' F_DateToNum only on OK, so a cancel leaves value unchanged.
        value2 = F_NumToDate(value, 0, timeFmt)
        rt = PopDate(left, top, value2, timeFmt)
        If rt Then
            value = F_DateToNum(value2)
        End If
        Return rt
    End Function
    ''' <summary>
    ''' 弹出日期选择面板（启动下方的日期选择按钮）
    ''' </summary>
    Friend Shared Function PopDate(ByVal left As Double, ByVal top As Double, ByRef value As String, Optional timeFmt As CESEnum_TimeFmt = CESEnum_TimeFmt.DateOrTime) As Boolean
        Dim frmUI As VeltaVia.frmRun_Date
        Dim result As DialogResult

        frmUI = New VeltaVia.frmRun_Date
        result = frmUI.ShowAndReturn(left, top, value, timeFmt)
        frmUI = Nothing

        ' True only for OK. value holds the text the form wrote.
        Return result = DialogResult.OK

    End Function

    ''' <summary>
    ''' 发送消息 不要删
    ''' </summary>
    Friend Shared Sub SendESMsg(ByVal esop As CESEnum_IMesop, Optional ByVal subject As String = "", Optional ByVal body As String = "", Optional ByVal rcId As String = "", Optional ByVal wiId As String = "", Optional ByVal backWi As String = "", Optional ByVal stopSesIds As String = "")
        ' Forwards every argument unchanged to the host's SendESMsg. Empty strings stand in for
        ' any optional parts the caller omits.
        g_oOperator.Host.SendESMsg(esop, subject, body, rcId, wiId, backWi, stopSesIds)
    End Sub

    Public Shared Sub RefreshDMSData()
        g_oOperator.Host.RefreshDMSData()
    End Sub

    Friend Shared Function PopSign(ByVal useSignPad As Boolean, ByVal useHW As Boolean, ByRef SignId As Integer, ByRef SignName As String, ByRef SignPath As String) As Boolean
        Dim frmUI1 As VeltaVia.frmRun_PopSign
        frmUI1 = New VeltaVia.frmRun_PopSign
        ' Any result other than None returns True, including Cancel. Callers should check SignId
        ' or SignPath rather than rely on the Boolean alone.
        If frmUI1.ShowAndReturn(useSignPad, useHW, SignId, SignName, SignPath) <> DialogResult.None Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Returns the rtType the dialog picked on OK and 0 otherwise. Windows Forms dialogs need an
    ''' STA thread, so the form is shown directly only when the caller is already on one.
    ''' </summary>
    Friend Shared Function DefineFlds(ByVal rtId As String, ByVal rtName As String, ByVal cells As String, ByVal simple As Boolean) As Integer
        Dim rt As Integer
        If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then
            Dim frm As New VeltaVia.frmDgn_Table_1
            Dim rtType As Integer
            rtType = 0
            If frm.ShowAndReturn(rtId, rtName, cells, simple, AppInstance.ExcelAppHwnd, rtType) = DialogResult.OK Then
                rt = rtType
            End If
        Else
            Dim t As Thread
            Dim threadRt As Integer
            ' The lambda captures the arguments and writes threadRt, which the caller can read
            ' safely after Join returns.
            t = New Thread(Sub()
                               Dim frm As New VeltaVia.frmDgn_Table_1
                               Dim rtType As Integer
                               rtType = 0
                               If frm.ShowAndReturn(rtId, rtName, cells, simple, AppInstance.ExcelAppHwnd, rtType) = DialogResult.OK Then
                                   threadRt = rtType
                               End If
                           End Sub)
            ' The apartment state must be set before Start. The Boolean result of
            ' TrySetApartmentState is not checked.
            t.TrySetApartmentState(ApartmentState.STA)
            t.Start()
            ' Join blocks the calling thread until the dialog on the new thread closes.
            t.Join()
            Return threadRt

        End If
        Return rt

    End Function
    Friend Shared Function SelectRules(ByRef ruleQrys As cRuleQrys, ByVal rtId As String, ByRef ruleQryIds As String, ByRef ruleUpds As cRules, ByRef ruleUpdNames As String) As Boolean
        Dim rt As Boolean

        Dim form As frmRun_RuleSel
        form = New frmRun_RuleSel
        ' ruleQryIds, ruleQrys, ruleUpds and ruleUpdNames are all ByRef, so the chosen query and
        ' update rules come back to the caller. The result is True only on OK.
        rt = form.ShowAndReturn(ruleQryIds, rtId, ruleQrys, ruleUpds, ruleUpdNames) = DialogResult.OK

        form = Nothing
        Return rt
    End Function

    Friend Shared Function ShowForm_RuleInput(ByVal input As String, ByRef inputVals As String) As Boolean

        Dim rt As Boolean

        Dim form As frmRun_RuleInput
        form = New frmRun_RuleInput
        ' input describes the values to request, and inputVals receives what was entered when the
        ' user confirms with OK.
        rt = form.ShowAndReturn(input, inputVals) = DialogResult.OK
        form = Nothing

        Return rt
    End Function

    Public Shared Sub UpdateGlobalVariable()
        ' Forwards to the host with no arguments and returns nothing to the caller.
        g_oOperator.Host.UpdateGlobalVariable()
    End Sub
End Class
