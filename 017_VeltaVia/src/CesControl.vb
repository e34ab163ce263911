' Provides shared entry points for case handling, printing, Excel export and import, and design
' dialogs. Most methods either forward their arguments to the global g_oOperator or g_oEMnew
' objects, or create a form, call its ShowAndReturn and return True only for DialogResult.OK. The
' class keeps no state of its own, so any required order between calls comes from those global
' objects. Option Compare Text makes string comparisons in this file case-insensitive.
Option Compare Text

Imports ESBasic
Imports CodeEnvironment

Public Class CesControl

    ''' <summary>
    ''' Returns True when g_oEMnew.MarkOpen succeeds and False otherwise. On failure the On Error
    ''' handler at L1 sets the result, shows the error through EchoError only when bErr is set, and
    ''' resumes at L0 to leave. ifReadOnly is passed on to g_oEMnew.MarkOpen by reference.
    ''' </summary>
    Friend Shared Function MarkOpen(ByVal rcId As String, ByVal wiId As String, ByVal bReadOnly As Boolean, ByVal bErr As Boolean, Optional ByRef ifReadOnly As Boolean = False, Optional ByVal withUser As Boolean = True) As Boolean
        On Error GoTo L1

        ' Raising the engine's own error number and text sends this failure through the same
        ' handler as any runtime error thrown inside the call.
        If (Not g_oEMnew.MarkOpen(rcId, wiId, bReadOnly, ifReadOnly, withUser)) Then
            Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
        End If

        MarkOpen = True
L0:
        Exit Function
L1:
        MarkOpen = False
        If bErr Then
            EchoError(Err.Number, Err.Description, Err.Source, True, 0)
        End If

        Resume L0
    End Function

    Friend Shared Function ShowForm_PrePrint(ByRef printOptions As String) As Boolean

        Dim dlg As New frmRun_PrePrint
        ' Any dialog result other than OK, such as Cancel, gives False.
        ShowForm_PrePrint = dlg.ShowAndReturn(printOptions).Equals(DialogResult.OK)
        dlg = Nothing

    End Function

    Friend Shared Function ShowSelFlds(rtId As String, caption As String, ByRef fldIds As String, ByRef fldNames As String, Optional DetailNumOnly As Boolean = False, Optional MultiSel As Boolean = True) As Boolean

        Dim oForm As New frmDgn_SelFlds
        ShowSelFlds = oForm.ShowAndReturn(rtId, caption, fldIds, fldNames, DetailNumOnly, MultiSel).Equals(DialogResult.OK)
        oForm = Nothing

    End Function

    ''' <summary>
    ''' Has no error handler, so a failed load raises g_oEMnew's error to the caller instead of
    ''' returning Nothing. The tables are read for the logged-in user's id, with tId defaulting to
    ''' 0.
    ''' </summary>
    Shared Function GetTabs_new_(ByVal rtId As String, Optional ByVal tId As Int32 = 0) As ESRtTables
        Dim tabs As ESRtTables = Nothing
        If (Not g_oEMnew.GetBenchTmpTable(tabs, rtId, g_newConnState.loginInfo.userId, tId)) Then
            Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
        End If
        GetTabs_new_ = tabs
        tabs = Nothing
    End Function

    Friend Shared Function ShowPrintPaper(ByRef paperName As String, ByRef paperNo As Integer) As Boolean
        Dim dlg As New frmPub_Paper
        ShowPrintPaper = dlg.ShowAndReturn(paperName, paperNo).Equals(DialogResult.OK)
        dlg = Nothing
    End Function

    Friend Shared Sub ShowPrintExp(ByVal rtId As String, ByRef localExp As String, ByRef exp As String)
        Dim dlg As New frmDgn_PrintExp
        ' The dialog's result is discarded, so this tells the caller nothing about how the dialog
        ' was closed.
        dlg.ShowAndReturn(rtId, localExp, exp)
        dlg = Nothing
    End Sub

    Friend Shared Sub NewCase(ByVal rtId As String, Optional ByVal isCaxForm As Boolean = False, Optional ByVal rcId As String = "", Optional ByVal caller As ICAXCallerForExcel = Nothing, Optional bannerId As Integer = -1)

        ' Blank strings and fixed flags fill the g_oOperator.NewCase parameters that this wrapper
        ' does not expose.
        g_oOperator.NewCase(rtId, "", False, "", isCaxForm, True, rcId, caller, bannerId)

    End Sub

    Friend Shared Sub PopExportExl(fileName As String, shNames As List(Of String), data As ArrayList)
        g_oOperator.PopExportExl(fileName, shNames, data)
    End Sub

    Friend Shared Sub PopExportExl(fileName As String, shName As String, iSheet As Integer, data As ArrayList, iStartRowIndex As Integer)
        g_oOperator.PopExportExl(fileName, shName, iSheet, data, iStartRowIndex)
    End Sub

    Friend Shared Sub PopImportData(fileName As String, rcIds As String, ByRef shNames As List(Of String), ByRef data As Array)
        g_oOperator.PopImportData(fileName, rcIds, shNames, data)
    End Sub

    Friend Shared Function ShowPropSetup(ByVal rtId As String, _
                                         ByVal sheetName As String, _
                                         ByVal sheetNo As String, _
                                         ByVal which As Integer, _
                                         ByVal propRoot As System.Xml.XmlElement, _
                                         ByVal sheetNode As System.Xml.XmlElement, _
                                         ByRef pagerChanged As Boolean) As Boolean
        Dim dlg As New frmDgn_PrintProp
        ShowPropSetup = dlg.ShowAndReturn(rtId, sheetName, sheetNo, which, propRoot, sheetNode, pagerChanged) = DialogResult.OK
    End Function


    Friend Shared Sub CasePrint(ByVal options As String, ByVal tpXml As String, ByVal rcXml As String, ByVal propXml As String, ByVal shapeXml As String, ByVal printerName As String)
        Dim dlg As New frmRun_Printer
        dlg.ShowAndReturn(options, tpXml, rcXml, propXml, shapeXml, printerName)
        dlg = Nothing
    End Sub


    Friend Shared Sub OpenCase(ByVal rcId As String _
            , ByVal bReadOnly As Boolean, _
            Optional ByVal isCaxForm As Boolean = False, _
            Optional ByVal caller As ICAXCallerForExcel = Nothing, _
            Optional ByVal bannerId As Integer = -1, _
            Optional ByVal canUpd As Boolean = False _
            , Optional ByVal canRedo As Boolean = False _
            , Optional ByVal wiId As String = "", _
            Optional ByVal showWi As Boolean = True)
        ' All nine arguments pass through in order, so these defaults (bannerId -1, empty wiId,
        ' showWi True) decide what OpenCase receives when callers omit them.
        g_oOperator.OpenCase(rcId, bReadOnly, isCaxForm, caller, bannerId, canUpd, canRedo, wiId, showWi)
    End Sub

    Friend Shared Sub OpenCellSelector(ByRef address As String)
        g_oOperator.OpenCellSelector(address)
    End Sub

    Friend Shared Sub RaiseOnTime(execTime As Date, fileName As String)
        g_oOperator.RaiseOnTime(execTime, fileName)
    End Sub

    Friend Shared Sub RaiseExecTimeQry()
        g_oOperator.RaiseExecTimeQry()
    End Sub

    Friend Shared Sub RaiseOnTimingSave(execTime As Date, fileName As String)
        g_oOperator.RaiseOnTimingSave(execTime, fileName)
    End Sub

    Friend Shared Sub RaiseExecTimingSave()
        g_oOperator.RaiseExecTimingSave()
    End Sub

    Friend Shared Function CaseSave(ByVal tempSave As Boolean, Optional ByRef errmsg As String = "") As Boolean
        ' The last argument is the inverse of tempSave: tempSave True passes False there, and a
        ' full save passes True. The other three flags are fixed, and errmsg is handed on for the
        ' operator to fill.
        Return g_oOperator.CaseSave(False, True, False, tempSave, errmsg, Not tempSave)
    End Function

    ''' <summary>The columns of a data list that are no fields (cGetData's case, work item, row and column ids),
    ''' one a line: an export leaves them out.</summary>
    Friend Shared Function GetNfsFieldList() As String
        ' The result has no trailing line break: the four ids give four lines joined by three
        ' vbCrLf pairs.
        Return String.Join(vbCrLf, {ES_FldId.CES_RCID, ES_FldId.CES_CWI_ID, "_rn", "_cn"})
    End Function

End Class
