' A static facade that opens modal Windows Forms dialogs and hands their results back to callers.
' Most methods follow one pattern: create a form, pass the caller's arguments to its
' ShowAndReturn, let the form write results into the ByRef parameters, compare the DialogResult
' with OK, drop the reference and return a Boolean. Connect must run first, because it fills the
' AppState values that the password checks, PopOCR, PopApi and Show2dBarcodeDialog read, and it
' pushes DPI settings into Localizer. Two shared forms are created with the class and reused: a
' waiting-message window for BeginShowMsg and EndShowMsg, and a debug window whose font Connect
' inspects.
Imports System.Threading
Imports MetroFramework

Namespace ExcelUi
''' <summary>
''' 窗体显示
''' </summary>
Public Class CMControl
#Region "设计时"
    ''' <summary>
    ''' Opens the expression designer. Every ByRef argument (funcExistText, boolJustFill, dataType,
    ''' xTalbeName, RefRecRtFieldId) is passed straight through, so any value the form writes back
    ''' reaches the caller. The result is True only when the form closes with OK; re starts as
    ''' False, so cancelling returns False.
    ''' </summary>
    Friend Shared Function ShowExpressionDialog(ByRef funcExistText As String, Optional ByRef boolJustFill As Boolean = False,
                                      Optional ByRef dataType As Enum_ExpDataType = Nothing,
                                      Optional useFor As Enum_esExpUseFor = Enum_esExpUseFor.底层开发,
                                      Optional rtDefFldDataType As Enum_ExpDataType = Enum_ExpDataType.Others,
                                      Optional ByRef xTalbeName As String = "", Optional curSheetName As String = "",
                                      Optional recRtIdsInRpt As String = "", Optional singleOnly As Boolean =
            False, Optional displaySubWorkSheetToWhich As Integer = 0, Optional RefRecrtId As String = "",
                                      Optional listRecRtId As String = "",
                                      Optional ByRef RefRecRtFieldId As String = "", Optional maySelfCalderId As Boolean = False) As Boolean
        Dim f As New frmDgn_Exp
        Dim re As Boolean
        ' The fixed empty string fills the frmDgn_Exp parameter between listRecRtId and
        ' RefRecRtFieldId, which this wrapper does not expose to its callers.
        If f.ShowAndReturn(funcExistText, boolJustFill, dataType, useFor, rtDefFldDataType, xTalbeName, curSheetName,
                           recRtIdsInRpt, singleOnly, displaySubWorkSheetToWhich, RefRecrtId, listRecRtId, "",
                           RefRecRtFieldId, maySelfCalderId) = DialogResult.OK Then
            re = True
        End If
        ' Clearing the local only drops this reference. The result has already been captured in
        ' re, so it is unaffected; other wrappers below repeat the same step.
        f = Nothing
        Return re
    End Function

    ''' <summary>
    ''' Opens the workflow designer for the given template id and name. Callers get no result back,
    ''' whichever way the dialog closes.
    ''' </summary>
    Public Shared Sub ShowWorkFlow(ByVal rtId As String, ByVal rtName As String)
        Dim f As New frmDgn_wf
        If f.ShowAndReturn(rtId, rtName) = DialogResult.OK Then

        End If
    End Sub

    ''' <summary>
    ''' tabIndex is passed to frmDgn_TmpProp ahead of the id. rtName is ByRef, so a name the form
    ''' writes back replaces the caller's value. The method returns True only for OK.
    ''' </summary>
    Public Shared Function TmpProp(ByVal rtId As String, ByRef rtName As String, Optional ByVal tabIndex As Integer = 0) As Boolean
        Dim f As New frmDgn_TmpProp
        Dim re As Boolean = f.ShowAndReturn(tabIndex, rtId, rtName) = DialogResult.OK
        f = Nothing
        Return re
    End Function

    Public Shared Function ShowOperationGroup(ByVal rtId As String, rtName As String) As Boolean
        Dim f As New frmDgn_OpGrp

        Dim re As Boolean = f.ShowAndReturn(rtId, rtName) = DialogResult.OK

        f = Nothing
        Return re
    End Function

    ''' <summary>
    ''' The literal arguments go to ShowTables' ByRef deleteIds and tabRngChanged as temporaries, so
    ''' the deletion list is discarded. Only the returned flag reaches the caller.
    ''' </summary>
    Friend Shared Function ShowTablesSimple(ByVal rtId As String) As Boolean
        Return ShowTables(rtId, "", False, 0)
    End Function

    ''' <summary>
    ''' Unlike the other wrappers, the result is the tabRngChanged flag the form leaves behind, not
    ''' the DialogResult. A dialog closed without OK still returns True if the form set the flag.
    ''' </summary>
    Public Shared Function ShowTables(ByVal rtId As String, ByRef deleteIds As String,
                                      ByRef tabRngChanged As Boolean, Optional ByVal toRtfId As Integer = 0) As Boolean

        Dim f As New TableCleaner()

        ' The DialogResult is ignored here. The outputs travel back only through deleteIds and
        ' tabRngChanged.
        f.ShowAndReturn(rtId, deleteIds, tabRngChanged, toRtfId)

        Dim tmp As Boolean = tabRngChanged

        f = Nothing
        Return tmp

    End Function

    ''' <summary>
    ''' Shortcut that shows a list by name alone. No ESStdList object or connection is passed. The
    ''' local selectedItems array receives the selection and is then discarded, so only OK versus
    ''' not-OK reaches the caller.
    ''' </summary>
    Friend Shared Function ShowListDialog(ByVal listName As String) As Boolean
        Dim selectedItems As String(,) = Nothing
        Return ShowListDialog("", "", listName, "", "", "", False, "", Nothing, Nothing, selectedItems, 1, -1, False, "")
    End Function

    ''' <summary>
    ''' Same as the name-only shortcut, but selectedItems is passed by reference, so the selection
    ''' made in the dialog reaches the caller. listFill is forwarded as well.
    ''' </summary>
    Friend Shared Function ShowListDialog(ByVal listName As String, ByRef selectedItems As String(,),
                                          Optional ByVal listFill As String = "") As Boolean
        Return ShowListDialog("", "", listName, "", "", listFill, False, "", Nothing, Nothing, selectedItems, 1, -1, False, "")
    End Function

    ''' <summary>
    ''' Takes the list name from list.Name, so list must not be Nothing or the call throws before
    ''' any dialog appears. The other arguments go to the full ShowListDialog overload unchanged and
    ''' in the same order.
    ''' </summary>
    Public Shared Function PopList(rtId As String, kk As String, ByVal v As String, ByVal spec As String,
                                   ByVal listFill As String, ByVal multiSelect As Boolean, ByVal grpSpec As String,
                                   ByVal conn As String,
                                   ByVal list As ESStdList, ByRef selectedItems As String(,),
                                   Optional ByVal distinctFromSelf As Integer = 1,
                                   Optional ByVal limitNum As Integer = -1,
                                   Optional ByVal mergeFill As Boolean = False, Optional ByVal separatorChar As String = "") As Boolean
        Return ShowListDialog(rtId, kk, list.Name, v, spec, listFill, multiSelect, grpSpec, conn, list, selectedItems, distinctFromSelf,
                       limitNum, mergeFill, separatorChar)
    End Function

    ''' <summary>
    ''' Drop-down variant placed at the given left, top, width and height. It uses
    ''' frmRun_ListDropdown instead of ListDialogHost, and it also reads list.Name, so list must be
    ''' set.
    ''' </summary>
    Public Shared Function PopListDropdown(left As Integer, top As Integer, width As Integer, height As Integer,
                                           rtId As String, kk As String, ByVal v As String, ByVal spec As String,
                                           ByVal listFill As String, ByVal multiSelect As Boolean, ByVal grpSpec As String,
                                           ByVal conn As String,
                                           ByVal list As ESStdList, ByRef selectedItems As String(,),
                                           Optional ByVal distinctFromSelf As Integer = 1,
                                           Optional ByVal limitNum As Integer = -1,
                                           Optional ByVal mergeFill As Boolean = False,
                                           Optional ByVal separatorChar As String = "") As Boolean
        Dim f As New frmRun_ListDropdown
        Return f.ShowAndReturn(left, top, width, height, rtId, kk, list.Name, v, spec, listFill, multiSelect, grpSpec,
                               conn, list, selectedItems, limitNum, mergeFill, separatorChar).Equals(DialogResult.OK)
    End Function

    ''' <summary>
    ''' Full list-dialog overload that every other list entry point except the drop-down funnels
    ''' into. selectedItems is a two-dimensional array that the host may replace. The default of 1
    ''' for distinctFromSelf and -1 for limitNum are the same values the shortcuts pass explicitly.
    ''' </summary>
    Friend Shared Function ShowListDialog(rtId As String, kk As String, ByVal listName As String, ByVal v As String, ByVal spec As String, ByVal listFill As String, ByVal multiSelect As Boolean, ByVal grpSpec As String, ByVal conn As String,
                                   ByVal list As ESStdList, ByRef selectedItems As String(,),
                                   Optional ByVal distinctFromSelf As Integer = 1,
                                   Optional ByVal limitNum As Integer = -1, Optional ByVal mergeFill As Boolean = False, Optional ByVal separatorChar As String = "") As Boolean

        Dim f As New ListDialogHost()

        Dim r As Boolean = f.ShowAndReturn(rtId, kk, listName, v, spec, listFill, multiSelect, grpSpec, conn, list, selectedItems,
                                 distinctFromSelf, limitNum, mergeFill, separatorChar).Equals(DialogResult.OK)


        f = Nothing
        Return r

    End Function

    ''' <summary>
    ''' Name-only tree shortcut. It uses return type 0, separate fill True and single selection. The
    ''' selected text and insertRow flag land in locals and are discarded.
    ''' </summary>
    Friend Shared Function ShowTreeDialog(ByVal treeName As String) As Boolean
        Dim selectedItems As String = ""
        Dim insertRow As Boolean = False
        Return ShowTreeDialog("", treeName, "", 0, Nothing, Nothing, selectedItems, True, False, "", False, False, False, insertRow)
    End Function

    ''' <summary>
    ''' Like the name-only shortcut, but the selected text is returned through selectedItems.
    ''' insertRow is still local and dropped.
    ''' </summary>
    Friend Shared Function ShowTreeDialog(ByVal treeName As String, ByRef selectedItems As String) As Boolean
        Dim insertRow As Boolean = False
        Return ShowTreeDialog("", treeName, "", 0, Nothing, Nothing, selectedItems, True, False, "", False, False, False, insertRow)
    End Function

    ''' <summary>
    ''' Public entry point for tree pop-ups. It inserts tree.Name as the tree name, so tree must not
    ''' be Nothing, and passes insertRow by reference so the dialog's request flag reaches the
    ''' caller.
    ''' </summary>
    Public Shared Function PopTree(rtId As String, ByVal v As String, ByVal treeRtnType As Integer, ByVal conn As String,
                                   ByVal tree As ESStdTree,
                                   ByRef selectedItems As String, ByVal treeSeparateFill As Boolean,
                                   ByVal multiSelect As Boolean, kk As String,
                                   Optional ByVal CheckDescendant As Boolean = False, Optional ByVal stdMia As Boolean = False,
                                   Optional ByVal sortByNode As Boolean = False, Optional ByRef insertRow As Boolean = False) As Boolean
        Return ShowTreeDialog(rtId, tree.Name, v, treeRtnType, conn, tree, selectedItems, treeSeparateFill, multiSelect, kk,
                       CheckDescendant, stdMia, sortByNode, insertRow)
    End Function

    ''' <summary>
    ''' Full tree-dialog overload behind the shortcuts and PopTree. It shows TreeDialogHost and
    ''' returns True only for OK, with selectedItems and insertRow written back by reference.
    ''' </summary>
    Friend Shared Function ShowTreeDialog(rtId As String, ByVal treeName As String, ByVal v As String, ByVal treeRtnType As Integer,
                                   ByVal conn As String, ByVal tree As ESStdTree,
                                   ByRef selectedItems As String,
                                   Optional ByVal treeSeparateFill As Boolean = True,
                                   Optional ByVal multiSelect As Boolean = False, Optional ByVal kk As String = "",
                                   Optional ByVal CheckDescendant As Boolean = False,
                                   Optional ByVal stdMia As Boolean = False,
                                   Optional ByVal sortByNode As Boolean = False, Optional ByRef insertRow As Boolean = False) As Boolean

        Dim f As New TreeDialogHost()

        Dim r As Boolean = f.ShowAndReturn(rtId, treeName, v, treeRtnType, conn, tree, selectedItems, treeSeparateFill, multiSelect,
                                 kk, CheckDescendant, stdMia, sortByNode, insertRow).Equals(DialogResult.OK)


        f = Nothing
        Return r

    End Function

    ''' <summary>
    ''' The reader form's own Boolean is returned directly rather than compared with a DialogResult.
    ''' info is ByRef, so the form may fill or replace the Hashtable the caller passed.
    ''' </summary>
    Public Shared Function PopIdCardReader(path As String, ByRef info As Hashtable) As Boolean
        Dim reader As New PribeVo.IdCardReaderForm
        Dim re As Boolean = reader.showAndReturn(path, info)
        reader = Nothing
        Return re
    End Function

    ''' <summary>
    ''' Loads the OCR definition named stdName through a repository connected with
    ''' AppState.ConnState, then shows it in frmRun_PopOcr. Connect must therefore have run first.
    ''' The instance created in the Dim of os is replaced by the GetOne result.
    ''' </summary>
    Public Shared Function PopOCR(stdName As String)
        Dim osr As New ESStdOCRRepo
        Dim os As New ESStdOCR

        osr.Connect(AppState.ConnState, "", "")
        os = osr.GetOne(stdName)
        Dim f As New frmRun_PopOcr
        f.ShowAndReturn(os)
        f = Nothing
    End Function

    ''' <summary>
    ''' Runs the named web API through ESWebApiRepo, connected with the shared AppState connection.
    ''' It then shows whatever message text Execute returns through ErrorControl.EchoCustomMsg.
    ''' </summary>
    Public Shared Function PopApi(stdName As String)
        Dim AR As ESWebApiRepo
        AR = New ESWebApiRepo
        AR.Connect(AppState.ConnState, "", "")
        ErrorControl.EchoCustomMsg(AR.Execute(stdName))
    End Function
#End Region
#Region "视图"
#Region "定义模板"
    ''' <summary>
    ''' All three values are ByRef, so the template type, class id and class name chosen in
    ''' frmDgn_TmpClass flow back to the caller.
    ''' </summary>
    Friend Shared Function ShowTmpClassDialog(ByRef tmpTypeId As Integer, ByRef tmpClassId As Integer, ByRef tmpClassName As String) As Boolean
        Dim re As Boolean
        Dim f As New frmDgn_TmpClass
        re = f.ShowAndReturn(tmpTypeId, tmpClassId, tmpClassName).Equals(DialogResult.OK)
        f = Nothing
        Return re
    End Function

    ''' <summary>
    ''' The class type is passed by value, while the type id, class id and class name are ByRef
    ''' outputs of frmAdm_StdClass. Each one is optional, so callers may ignore any of them.
    ''' </summary>
    Friend Shared Function ShowStdClassDialog(Optional ByRef comTypeId As Integer = 0, Optional ByRef ComClassId As Integer = 0,
                                    Optional ComClassType As CESEnum_StdType = Nothing, Optional ByRef ComClassName As String = "") As Boolean
        Dim re As Boolean
        Dim f As New frmAdm_StdClass
        re = f.ShowAndReturn(comTypeId, ComClassId, ComClassType, ComClassName) = DialogResult.OK
        f = Nothing
        Return re
    End Function

    ''' <summary>
    ''' The selected class id and its path come back by reference. hasData is also ByRef, so the
    ''' form can report a flag back alongside the selection.
    ''' </summary>
    Friend Shared Function ShowSelectStdClassDialog(ByVal stdType As CESEnum_StdType,
                                          ByRef selClassId As Integer, ByRef classPath As String,
                                          Optional ByVal className As String = "",
                                          Optional ByVal multiSelect As Boolean = False, Optional ByRef hasData As Boolean = False) As Boolean
        Dim re As Boolean
        Dim f As New frmDgn_SelectStdClass
        re = f.ShowAndReturn(stdType, selClassId, classPath, className, multiSelect, hasData) = DialogResult.OK
        f = Nothing
        Return re
    End Function

    Friend Shared Function ShowWebApiClassDialog(Optional ByRef comTypeId As Integer = 0,
                                       Optional ByRef comClassId As Integer = 0,
                                       Optional ByRef comClassPath As String = "") As Boolean
        Dim re As Boolean
        Dim f As New frmAdm_WebApiClass
        re = f.ShowAndReturn(comTypeId, comClassId, comClassPath) = DialogResult.OK
        f = Nothing
        Return re
    End Function
    ''' <summary>
    ''' Web API counterpart of ShowSelectStdClassDialog, with the same ByRef selection outputs but
    ''' no standard-type argument.
    ''' </summary>
    Friend Shared Function ShowSelectWebApiDialog(ByRef selClassId As Integer,
                                             ByRef classPath As String, Optional className As String = "", Optional multiSelect As Boolean = False,
                                             Optional ByRef hasData As Boolean = False) As Boolean
        Dim re As Boolean
        Dim f As New frmDgn_SelectWebApiClass
        re = f.ShowAndReturn(selClassId, classPath, className, multiSelect, hasData) = DialogResult.OK
        f = Nothing
        Return re
    End Function

#End Region
#Region "字典"
    ''' <summary>
    ''' The dictionary administration wrappers here share one shape: an optional path and type id go
    ''' in, and pByRef is a ByRef flag the form may set. Only the form class differs.
    ''' </summary>
    Friend Shared Function ShowStdAutoIdDialog(Optional ByVal path As String = "", Optional ByVal typeId As Integer = 0,
                                     Optional ByRef pByRef As Boolean = False) As Boolean
        Dim re As Boolean
        Dim f As New frmAdm_StdAutoId
        re = f.ShowAndReturn(path, typeId, pByRef) = DialogResult.OK
        f = Nothing
        Return re
    End Function

    Friend Shared Function ShowStdDropdownDialog(Optional ByVal path As String = "", Optional ByVal typeId As Integer = 0,
                                       Optional ByRef pByRef As Boolean = False) As Boolean

        Dim re As Boolean
        Dim f As New frmAdm_StdDropdown
        re = f.ShowAndReturn(path, typeId, pByRef) = DialogResult.OK
        f = Nothing
        Return re

    End Function

    Friend Shared Function ShowStdFormControlDialog(Optional ByVal path As String = "", Optional ByVal typeId As Integer = 0,
                                          Optional ByRef pByRef As Boolean = False) As Boolean
        Dim re As Boolean
        Dim f As New frmAdm_StdFormControl
        re = f.ShowAndReturn(path, typeId, pByRef) = DialogResult.OK
        f = Nothing
        Return re
    End Function

    Friend Shared Function ShowStdTreeDialog(Optional ByVal path As String = "", Optional ByVal typeId As Integer = 0,
                                   Optional ByRef pByRef As Boolean = False) As Boolean
        Dim re As Boolean
        Dim f As New frmAdm_StdTree
        re = f.ShowAndReturn(path, typeId, pByRef) = DialogResult.OK
        f = Nothing
        Return re
    End Function
    Friend Shared Function ShowStdListDialog(Optional ByVal path As String = "", Optional ByVal typeId As Integer = 0,
                                   Optional ByRef pByRef As Boolean = False) As Boolean
        Dim re As Boolean
        Dim f As New frmAdm_StdList
        re = f.ShowAndReturn(path, typeId, pByRef) = DialogResult.OK
        f = Nothing
        Return re
    End Function
    Friend Shared Function ShowWebApiNewDialog(Optional ByVal path As String = "", Optional ByVal typeId As Integer = 0,
                                     Optional ByRef pByRef As Boolean = False) As Boolean
        Dim re As Boolean
        Dim f As New frmAdm_WebApiNew
        re = f.ShowAndReturn(path, typeId, pByRef) = DialogResult.OK
        f = Nothing
        Return re
    End Function
    Friend Shared Function Show2dBarcodeDialog(Optional ByVal typeId As Integer = 0, Optional ByVal classId As Integer = 0,
                                      Optional ByRef pByRef As Boolean = False) As Boolean
        Dim re As Boolean
        ' Below feature level 2 in the login info the method returns False at once and never shows
        ' the form. For example, feature 1 gives False and feature 2 opens the dialog.
        If AppState.ConnState.loginInfo.feature < 2 Then
            Return re
        End If
        Dim f As New frmAdm_Std2dBarcode
        ' The form's return value is assigned directly instead of being compared with
        ' DialogResult.OK, so whatever it returns is used as the result.
        re = f.ShowAndReturn(typeId, classId, pByRef, "")
        f = Nothing
        Return re
    End Function

    ''' <summary>
    ''' The selected class id, path and name are all ByRef outputs. gxHasData and gxOpRtId are
    ''' passed by value to the form.
    ''' </summary>
    Friend Shared Function ShowSelectTmpClassDialog(ByRef selClassId As Integer, ByRef classPath As String, ByRef className As String,
                                     ByVal multiSelect As Boolean, ByVal gxHasData As Boolean, gxOpRtId As String) As Boolean
        Dim osc As New frmDgn_selectTmpClass
        Dim re As Boolean = osc.ShowAndReturn(selClassId, classPath, className, multiSelect, gxHasData, gxOpRtId).Equals(DialogResult.OK)
        osc = Nothing
        Return re
    End Function

    ''' <summary>
    ''' dropdownTableName, gxHasData and recRtId come back by reference. The other flags only
    ''' configure frmAdm_StdDropDown_SelTable.
    ''' </summary>
    Friend Shared Function ShowStdDropdownSelTableDialog(Optional ByRef dropdownTableName As String = "", Optional ByVal multiSelect As Boolean = False, Optional ByVal gxFromScriptFunc As Boolean = False, Optional ByVal gxFromSoleImp As Boolean = False, Optional ByRef gxHasData As Boolean = False, Optional ByVal SpecRt As String = "", Optional ByVal SupportRecRt As Boolean = False, Optional ByRef recRtId As String = "") As Boolean
        Dim re As Boolean
        Dim f As New frmAdm_StdDropDown_SelTable
        re = f.ShowAndReturn(dropdownTableName, multiSelect, gxFromScriptFunc, gxFromSoleImp, gxHasData, SpecRt,
        SupportRecRt, recRtId).Equals(DialogResult.OK)
        f = Nothing
        Return re
    End Function
#End Region
#End Region
#Region "网页"
    ''' <summary>
    ''' dimid is ByRef, so the identifier the save-as form settles on reaches the caller. path is
    ''' input only.
    ''' </summary>
    Friend Shared Function ShowTmpSaveAsDialog(ByVal path As String, ByRef dimid As String) As Boolean
        Dim re As Boolean
        Dim f As New frmDgn_TmpSaveAs
        re = f.ShowAndReturn(path, dimid) = DialogResult.OK
        f = Nothing
        Return re
    End Function

    Friend Shared Function ShowSaveFilterDialog(ByRef pDataFilter As CESType_DataFilter) As Boolean
        ' The initial True is always overwritten by the dialog comparison below, so the method
        ' returns True only for OK.
        Dim method As Boolean = True
        Dim f As New frmDat_SaveFilter()

        method = f.ShowAndReturn(pDataFilter) = DialogResult.OK
        f = Nothing
        Return method
    End Function

    ''' <summary>
    ''' tmps and recRtIds are handed to frmDgn_TmpSelect. The chosen template id and name come back
    ''' through rtId and rtName.
    ''' </summary>
    Public Shared Function ShowForm_SelectTmpToFill(ByVal tmps As cTmps,
                                                    ByVal recRtIds As String,
                                                    ByRef rtId As String, ByRef rtName As String,
                                                    Optional multiSelect As Boolean = False) As Boolean
        Dim re As Boolean
        Dim f As New frmDgn_TmpSelect
        re = f.ShowAndReturn(tmps, recRtIds, rtId, rtName, multiSelect).Equals(DialogResult.OK)
        f = Nothing
        Return re
    End Function

#End Region

    ''' <summary>
    ''' Maps the field's kind to a standard type before showing StdInputHost. The checks run in
    ''' order, so a field that reports both 2D barcode and signature is treated as a barcode. If
    ''' stdType is Nothing or matches none of the checks, tempSelect keeps the default (zero) value
    ''' of CESEnum_StdType.
    ''' </summary>
    Friend Shared Function ShowStdInputDialog(ByRef path As String, ByRef stdName As String, ByRef stdId As Integer,
                                          ByRef aid As String, ByRef Rtname As String,
                                          Optional ByVal stdType As ESRtField = Nothing) As Boolean
        Dim f As New StdInputHost
        Dim tempSelect As CESEnum_StdType

        If stdType IsNot Nothing Then

            If stdType.Is2dBarcode Then
                tempSelect = CESEnum_StdType.标准_二维码
            ElseIf stdType.IsSignature Then
                tempSelect = CESEnum_StdType.标准_电子章
            ElseIf stdType.IsOCR Then
                tempSelect = CESEnum_StdType.标准_OCR
            End If
        End If
        Dim re As Boolean
        re = f.ShowAndReturn(tempSelect, path, stdName, stdId, aid, Rtname).Equals(DialogResult.OK)
        f = Nothing
        Return re
    End Function

    ''' <summary>
    ''' selectedListText is the only output. The table structure, column flag, file path and
    ''' preselected object just configure frmDgn_SelectObject.
    ''' </summary>
    Friend Shared Function ShowSelectObjectDialog(ByVal tableStructure As DataTable, ByVal containIgnoreCol As Boolean, ByVal filePath As String, ByRef selectedListText As String, Optional ByVal selectedObj As String = "") As Boolean
        Dim re As Boolean
        Dim f As New frmDgn_SelectObject
        re = f.ShowAndReturn(tableStructure, containIgnoreCol, filePath, selectedListText, selectedObj).Equals(DialogResult.OK)
        f = Nothing
        Return re
    End Function

    ''' <summary>
    ''' edt is ByRef, so AutoIdSelectHost can hand back a different ESStdAutoId instance than the
    ''' one passed in.
    ''' </summary>
    Friend Shared Function ShowAutoIdSelectDialog(ByVal name As String, ByVal clId As String, ByRef edt As ESStdAutoId) As Boolean
        Dim re As Boolean

        Dim f As New AutoIdSelectHost

        re = f.ShowAndReturn(name, clId, edt).Equals(DialogResult.OK)


        f = Nothing
        Return re
    End Function
    ''' <summary>
    ''' filterType, minDate and showdates are ByRef outputs of NumberedInputHost. showAllDate and
    ''' nearestDays are inputs only.
    ''' </summary>
    Friend Shared Function ShowNumberedInputDialog(Optional ByRef filterType As Integer = 0, Optional ByRef minDate As String = "", Optional ByVal showAllDate As Boolean = True, Optional ByVal nearestDays As Integer = 0, Optional ByRef showdates As Boolean = False) As Boolean
        Dim re As Boolean
        Dim f As New NumberedInputHost
        re = f.ShowAndReturn(filterType, minDate, showAllDate, nearestDays, showdates).Equals(DialogResult.OK)
        f = Nothing
        Return re
    End Function

    ''' <summary>
    ''' Asks for a password before a deletion when the security settings require one. If no settings
    ''' object is supplied, it loads one through ESTmpSafeRepo. When that load fails, the repository
    ''' error is shown and the method returns False. chkDelTmp chooses which requirement flag is
    ''' consulted. If that flag is off, the method returns True without prompting.
    ''' </summary>
    Public Shared Function CheckPwd(ByVal chkDelTmp As Boolean, Optional ByVal tmpSafe As ESTmpSafe = Nothing) As Boolean
        Dim f As FrmPubInput
        Dim pwd As String, prompt As String
        If tmpSafe Is Nothing Then
            Dim safeRepo As New ESTmpSafeRepo
            ' Users with a positive LinkId connect against the ESSystem database, and others use
            ' the default. The same rule is repeated for ESUserRepo below.
            If AppState.User.LinkId > 0 Then
                safeRepo.Connect(AppState.ConnState, "ESSystem", "")
            Else
                safeRepo.Connect(AppState.ConnState, "", "")
            End If
            tmpSafe = safeRepo.GetOne()
            If tmpSafe Is Nothing Then
                ErrorControl.EchoError(safeRepo.ErrNumber, safeRepo.ErrDescription, "", True, 0)
                Return False
            End If
        End If
        If chkDelTmp Then
            If Not tmpSafe.DelTmpNeedPwd Then
                Return True
            End If
        ElseIf Not tmpSafe.DelTmpDataNeedPwd Then
            Return True
        End If
        pwd = ""
        f = New FrmPubInput
        ' The prompt depends on whether a deletion password is configured. When DelPwd is empty,
        ' the user is asked for their login password instead, which matches the check performed
        ' below.
        prompt = CStr(IIf(String.IsNullOrEmpty(tmpSafe.DelPwd), Localizer.GetText("R87305", "请输入登录密码"), Localizer.GetText("R87306", "请输入删除密码")))
        If f.ShowAndReturn(prompt, "", pwd, "", True, False) = DialogResult.OK Then
            ' The input form may leave pwd as Nothing. It is normalised to an empty string so both
            ' password checks receive a string.
            If pwd Is Nothing Then
                pwd = ""
            End If
            ' With no deletion password configured, the entry is verified as the current user's
            ' login password. For example, DelTmpNeedPwd True with an empty DelPwd makes CheckPwd1
            ' decide the outcome. Otherwise ChkDelPwd on the settings object decides.
            If String.IsNullOrEmpty(tmpSafe.DelPwd) Then
                Dim userRepo As New ESUserRepo
                If AppState.User.LinkId > 0 Then
                    userRepo.Connect(AppState.ConnState, "ESSystem", "")
                Else
                    userRepo.Connect(AppState.ConnState, "", "")
                End If
                If Not userRepo.CheckPwd1(AppState.User.Login, pwd) Then
                    ErrorControl.EchoError(-1, Localizer.GetText("R61213", "密码不正确"), "", True, 0)
                    Return False
                End If
                Return True
            End If
            If Not tmpSafe.ChkDelPwd(pwd) Then
                ErrorControl.EchoError(-1, Localizer.GetText("R61213", "密码不正确"), "", True, 0)
                Return False
            End If
            Return True
        End If
        ' Cancelling the password prompt counts as failure.
        Return False
    End Function

    ''' <summary>
    ''' Always prompts for and verifies the current user's login password, regardless of any
    ''' deletion settings. It uses the same LinkId-based database choice as CheckPwd and returns
    ''' False on cancel or a wrong password.
    ''' </summary>
    Public Shared Function CheckLoginPwd() As Boolean
        Dim f As FrmPubInput
        Dim pwd As String = ""
        f = New FrmPubInput
        Dim prompt As String = Localizer.GetText("R87305", "请输入登录密码")
        If f.ShowAndReturn(prompt, "", pwd, "", True, False) = DialogResult.OK Then
            If pwd Is Nothing Then
                pwd = ""
            End If
            Dim userRepo As New ESUserRepo
            If AppState.User.LinkId > 0 Then
                userRepo.Connect(AppState.ConnState, "ESSystem", "")
            Else
                userRepo.Connect(AppState.ConnState, "", "")
            End If
            If Not userRepo.CheckPwd1(AppState.User.Login, pwd) Then
                ErrorControl.EchoError(-1, Localizer.GetText("R61213", "密码不正确"), "", True, 0)
                Return False
            End If
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' One waiting-message form is shared across all callers. BeginShowMsg and EndShowMsg show and
    ''' hide it, and Connect also uses it as the window for DPI measurement.
    ''' </summary>
    Private Shared WaitingMessage As New frmPub_WaitingMessage
    ''' <summary>
    ''' Shared debug form. Connect reads its font and auto-scale dimensions to decide the high-DPI
    ''' adjustments.
    ''' </summary>
    Private Shared debugWindow As New frmDgn_Debug

    ''' <summary>
    ''' Stores the caller's session objects in AppState. Every later call that reads AppState
    ''' depends on this having run first. It then loads UI settings, measures DPI and copies the
    ''' results into Localizer. ExcelUseHDpi and ResetMetroForHighDpi are only ever set to True
    ''' here, never cleared, so callers get back their own initial values unless a high-DPI case is
    ''' detected.
    ''' </summary>
    Public Shared Sub Connect(conn As CESTypeConnState, xlProp As ESXlProp, esm As cESM, user As ESUser, home As ESHome,
                              userOption As CESType_UserOption, aclRule As CESType_AclRule, _
                              ByVal ES2011UseDpi As Boolean, ByVal ES2011fDpi As Single, ByRef ExcelUseHDpi As Boolean, ByRef ResetMetroForHighDpi As Boolean)
        AppState.ConnState = conn
        AppState.XlProp = xlProp
        AppState.Esm = esm
        AppState.User = user
        AppState.Home = home
        AppState.UserOption = userOption
        AppState.AclRule = aclRule
        ' A fixed comma-separated list is written to AppState.SpecialCustomers on every Connect,
        ' replacing any earlier value.
        AppState.SpecialCustomers = "示例甲企业,示例乙企业,示例丙企业"
        SettingXmlHelper.GetUiSetting()
        ' DPI is measured against the shared waiting-message form, and the result is read back
        ' through the DpiHelper properties used below.
        DpiHelper.GetDpi(WaitingMessage)

        '处理刚刚装上Esdesigner后未启动时直接启动Excel时，DpiXY=96，但用FrmPubInput测试DpiXY=120或144时，用户默认字体没有自动调整把FontAutoSacleMode=Dpi设置为False的问题。
        If ES2011UseDpi <> DpiHelper.UseDpi Then
            ' The adjustments run only when the caller's DPI flag disagrees with the detected one
            ' and detection says DPI scaling is in use.
            If DpiHelper.UseDpi Then
                With debugWindow
                    ' A system font under 8 points marks the test high-DPI case. For a 9-point
                    ' font, the check is whether 10 times the DPI factor exceeds the form's
                    ' current auto-scale width by at least 5. For example, 15 against a width of 7
                    ' gives 8 and sets both Metro flags, while a width of 12 gives 3 and sets
                    ' nothing.
                    If .Font.IsSystemFont AndAlso .Font.Size < 8 Then
                        Localizer.TestHighDpi = True
                        ExcelUseHDpi = True
                    ElseIf .Font.Size = 9 Then
                        If 10 * DpiHelper.Dpi - .CurrentAutoScaleDimensions.Width >= 5 Then
                            Localizer.ResetMetroForHighDpi = True
                            ResetMetroForHighDpi = True
                        End If
                    End If
                End With
            End If
        End If

        ' These assignments run whatever the outcome above, so Localizer always ends up with the
        ' freshly detected values.
        Localizer.WinformUseDpi = DpiHelper.UseDpi
        Localizer.WinformDpi = CSng(DpiHelper.Dpi)
        Localizer.WinformDpiX = DpiHelper.DpiX
        Localizer.WinformDpiY = DpiHelper.DpiY
    End Sub

    ''' <summary>
    ''' 开始发起打印
    ''' </summary>
    Public Shared Sub CasePrint(options As String, tpXml As String, rcXml As String, propXml As String,
                                shapeXml As String, printerName As String, ByRef printed As Boolean)

        ' printed is ByRef, so the print host reports through it whether printing happened. The
        ' method itself returns nothing.
        Dim f As New CasePrintHost()

        f.ShowAndReturn(options, tpXml, rcXml, propXml, shapeXml, printerName, printed)

        f = Nothing
    End Sub

    ''' <summary>
    ''' printOptions is both input and output. The form receives the current options string and may
    ''' write new ones back. The method returns True only for OK.
    ''' </summary>
    Public Shared Function ShowForm_PrePrint(ByRef printOptions As String) As Boolean
        Dim re As Boolean
        Dim f As New frmRun_PrePrint
        re = f.ShowAndReturn(printOptions).Equals(DialogResult.OK)
        f = Nothing
        Return re
    End Function

    ''' <summary>
    ''' 选择字段
    ''' </summary>
    Public Shared Function ShowSelFlds(ByVal rtId As String, ByVal caption As String, ByRef fldIds As String,
                                       ByRef fldNames As String,
                                       Optional ByVal DetailNumOnly As Boolean = False,
                                       Optional ByVal MultiSel As Boolean = True) As Boolean

        ' The chosen field ids and names come back through the ByRef fldIds and fldNames.
        ' DetailNumOnly and MultiSel only configure FieldSelectHost.
        Dim f As New FieldSelectHost()

        Dim r As Boolean = f.ShowAndReturn(rtId, caption, fldIds, fldNames, DetailNumOnly, MultiSel).Equals(DialogResult.OK)


        f = Nothing
        Return r

    End Function

    ''' <summary>
    ''' 打印纸张设置
    ''' </summary>
    Public Shared Function ShowPrintPaper(ByRef paperName As String, ByRef paperNo As Integer) As Boolean
        ' paperName and paperNo are ByRef, so the chosen paper comes back only through them, and
        ' the Boolean only signals OK.
        Dim re As Boolean

        Dim f As New PrintPaperHost

        re = f.ShowAndReturn(paperName, paperNo).Equals(DialogResult.OK)

        f = Nothing

        Return re

    End Function

    ''' <summary>
    ''' Both expression strings are ByRef and are updated in place by PrintExpHost. No result is
    ''' returned, so callers cannot tell an OK from a cancel.
    ''' </summary>
    Public Shared Sub ShowPrintExp(ByVal rtId As String, ByRef localExp As String, ByRef exp As String)

        Dim f As New PrintExpHost()

        f.ShowAndReturn(rtId, localExp, exp)

        f = Nothing

    End Sub

    ''' <summary>
    ''' Unlike the other wrappers, this returns the raw DialogResult, so callers can tell apart
    ''' every way the dialog closed. pagerChanged comes back by reference.
    ''' </summary>
    Public Shared Function ShowPropSetup(ByVal rtId As String, ByVal sheetName As String, ByVal sheetNo As String,
                                         ByVal which As Integer, ByVal propRoot As System.Xml.XmlElement,
                                         ByVal sheetNode As System.Xml.XmlElement, ByRef pagerChanged As Boolean) _
        As System.Windows.Forms.DialogResult

        Dim f As New PropSetupHost()

        Return f.ShowAndReturn(rtId, sheetName, sheetNo, which, propRoot, sheetNode, pagerChanged)

    End Function

    Public Shared Sub ShowDebugMsg(ByVal msg As String)
        debugWindow.Visible = False
    End Sub

    Public Shared Sub SetDebugWindowVisible()
    End Sub

    ''' <summary>
    ''' Sets the text and shows the shared form without blocking. Update forces an immediate
    ''' repaint, so the message appears even while the calling thread stays busy and cannot process
    ''' paint messages.
    ''' </summary>
    Public Shared Sub BeginShowMsg(ByVal msg As String)
        WaitingMessage.ShowMessage(msg)
        WaitingMessage.Show()
        WaitingMessage.Update()


    End Sub

    ''' <summary>
    ''' Raises the enable-Excel event with True before hiding the window. If a handler sets b, the
    ''' event is raised again with False after the hide. Any exception from the handlers or the hide
    ''' is caught and ignored, so this method never throws to its caller.
    ''' </summary>
    Public Shared Sub EndShowMsg()
        Try
            Dim b As Boolean
            ObtaTorEvent.RaiseEventEnableExcel(True, b)
            WaitingMessage.Hide()
            If b Then
                ObtaTorEvent.RaiseEventEnableExcel(False, b)
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' rtId, rtName and tmpfile are ByRef outputs filled by frmDgn_TmpNew. fileFormat and classId
    ''' are passed as inputs.
    ''' </summary>
    Public Shared Sub TmpNew(ByVal sheetNames As String, ByRef rtId As String, ByRef rtName As String,
                             ByRef tmpfile As String,
                             fileFormat As CESEnum_fileFormat, Optional ByVal classId As Integer = 0)
        Dim f As New frmDgn_TmpNew
        f.ShowAndReturn(rtId, rtName, tmpfile, fileFormat, classId)
        f = Nothing
    End Sub
    Public Shared Sub TmpSaveChoice(ByVal tmpName As String, ByVal mustSave As Boolean, ByVal xlVersion As Integer,
                                    ByRef shXml As String, ByRef saveLocal As Boolean, ByRef localFileName As String,
                                    ByRef makeWeb As Boolean, ByRef xlFileFormat As CESEnum_fileFormat,
                                    ByRef tmpChoice As CESEnum_SaveChoice)
        ' Every choice is returned through the ByRef parameters, with tmpChoice telling the caller
        ' what the user picked. The DialogResult itself changes nothing here.
        Dim f As New SaveChoiceHost

        If f.ShowAndReturn(tmpName, mustSave, xlVersion, shXml, saveLocal, localFileName, makeWeb, xlFileFormat,
                tmpChoice) = DialogResult.OK Then

        End If

    End Sub

    Public Shared Sub CaseSaveChoice(ByVal rtId As String, ByVal rtName As String, ByVal wftId As Integer,
                                     ByRef nextwfts As String, ByRef saveLocal As Boolean, ByRef localFileName As String,
                                     ByVal fileFormat As Integer, ByVal isReadonly As Boolean,
                                     ByRef tmpChoice As CESEnum_SaveChoice, ByVal temporary As Boolean, ByRef nextWftsUsers As String)

        ' TopMost keeps the save form above other non-topmost windows while it is open. The
        ' outcome reaches the caller through tmpChoice, nextwfts, nextWftsUsers and the local-save
        ' outputs.
        Dim f As New CaseSaveForm
        f.TopMost = True
        If f.ShowSaveDialog(rtId, rtName, wftId, nextwfts, saveLocal, localFileName, fileFormat, isReadonly, tmpChoice, temporary,
                 nextWftsUsers) Then

        End If

    End Sub

    ''' <summary>
    ''' Shows the date picker at position 0,0 with the default format. value is ByVal here, so the
    ''' picked date is discarded and only OK versus not-OK is returned.
    ''' </summary>
    Friend Shared Function ShowDateDialog(ByVal value As String) As Boolean
        Dim re As Boolean = ShowDateDialog(0, 0, value, CESEnum_TimeFmt.DateOrTime)
        Return re
    End Function

    ''' <summary>
    ''' Converts the incoming value to text in the requested format and shows the picker at the
    ''' given position. Only on OK is the edited text parsed back and written into value, so a
    ''' cancel leaves the caller's value untouched.
    ''' </summary>
    Public Shared Function PopDate(Left As Double, Top As Double, ByRef value As Object, Optional timeFmt As CESEnum_TimeFmt = CESEnum_TimeFmt.DateOrTime) As Boolean
        Dim re As Boolean
        Dim varString As String = DateValueHelper.DateVarToString(value, 0, timeFmt)

        re = ShowDateDialog(Left, Top, varString, timeFmt)
        If re Then
            value = DateValueHelper.StringToDateTimeValue(varString)
        End If
        Return re
    End Function

    ''' <summary>
    ''' value is ByRef, so the date string chosen in frmRun_Date replaces the caller's text.
    ''' </summary>
    Friend Shared Function ShowDateDialog(Left As Double, Top As Double, ByRef value As String, Optional timeFmt As CESEnum_TimeFmt = CESEnum_TimeFmt.DateOrTime) As Boolean
        Dim dt As New frmRun_Date
        Dim re As Boolean = dt.ShowAndReturn(Left, Top, value, timeFmt).Equals(DialogResult.OK)
        dt = Nothing
        Return re
    End Function

    Public Shared Function PopSign(useSignPad As Boolean, useHW As Boolean, ByRef SignId As Integer, ByRef SignName As String, ByRef SignPath As String) As Boolean
        Dim f As New frmRun_PopSign
        ' The signature form's own Boolean is returned directly. SignId, SignName and SignPath are
        ' ByRef outputs.
        Dim r As Boolean = f.ShowAndReturn(useSignPad, useHW, SignId, SignName, SignPath)
        f = Nothing
        Return r
    End Function

    ''' <summary>
    ''' Returns the number of fields the user defined, or 0 when the dialog is not confirmed.
    ''' Windows Forms dialogs need a single-threaded apartment, so on an STA thread the host is
    ''' shown directly. Otherwise a new STA thread shows it and this thread waits for it to finish.
    ''' For example, OK with three fields returns 3, and a cancel returns 0.
    ''' </summary>
    Public Shared Function DefineFlds(ByVal rtId As String, ByVal rtName As String, ByVal cells As String, simple As Boolean) As Integer
        Dim frtId = rtId, fsimple = simple, fcells = cells, frtName = rtName
        If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then
            Dim f As New DefineFieldsHost()
            Dim fldCount As Integer = 0
            If f.ShowAndReturn(frtId, frtName, fcells, fsimple, fldCount).Equals(DialogResult.OK) Then
                Return fldCount
            End If
        Else
            Dim threadFldCount As Integer
            ' The lambda captures the local copies and writes the count into threadFldCount, which
            ' the waiting thread reads after Join.
            Dim t As New Thread(Sub()
                                    Dim f As New DefineFieldsHost()
                                    Dim count As Integer = 0
                                    If f.ShowAndReturn(frtId, frtName, fcells, fsimple, count).Equals(DialogResult.OK) Then
                                        threadFldCount = count
                                    End If
                                End Sub)
            ' The apartment state has to be set before Start, because a thread's apartment can
            ' only be chosen before it begins running.
            t.TrySetApartmentState(ApartmentState.STA)
            t.Start()
            ' Join blocks until the dialog thread ends, so threadFldCount is fully written before
            ' it is returned.
            t.Join()
            Return threadFldCount
        End If
        Return 0
    End Function

    ''' <summary>
    ''' 选择查询过滤，利用查询展现报表标签结果
    ''' </summary>
    ''' <param name="ruleUpds">本操作序列需要更新的规则集合</param>
    Public Shared Function SelectRules(ByRef ruleQrys As cRuleQrys, ByVal rtId As String, ByRef ruleQryIds As String,
                                       ByRef ruleUpds As cRules) As Boolean
        Dim re As Boolean
        Dim f As New RuleSelectHost
        ' The host takes ruleQryIds first and rtId second, an order that differs from this
        ' method's signature. ruleQrys, ruleQryIds and ruleUpds are all ByRef and may be updated
        ' by the host.
        re = f.ShowAndReturn(ruleQryIds, rtId, ruleQrys, ruleUpds).Equals(DialogResult.OK)
        f = Nothing
        Return re
    End Function

    ''' <summary>
    ''' Shows the rule input prompt for input, with a fixed empty third argument. The entered values
    ''' come back through inputVals, and the method returns True only for OK.
    ''' </summary>
    Public Shared Function ShowForm_RuleInput(ByVal input As String, ByRef inputVals As String) As Boolean
        Dim re As Boolean
        Dim f As New RuleInputHost
        re = f.ShowAndReturn(input, inputVals, "").Equals(DialogResult.OK)
        f = Nothing
        Return re
    End Function
End Class
End Namespace
