' Saves a case workbook and runs user rules on it, making one copy of the file per mail rule under
' DocOut for outgoing mail. Save and ExecURule follow the same path: write the book to a file,
' copy it for each rule in m_oRuleMail, strip unsent data from copies whose rule lists
' AttShowRtfIds, then hand off to g_oEMnew and call DownWordFile so the user can collect generated
' files. UnProtectBook and ProtectBook must be paired around every write so the book is left
' protected. Option Compare Text makes the file-name comparisons below case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Windows.Forms
Imports ESBasic
Imports ESCommonClass

Partial Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' Returns True only when SaveAs succeeded and the server save raised nothing. Any error jumps
    ''' to L1, is recorded in m_err and leaves the result False. An empty sFileName is replaced with
    ''' m_sFullName before saving, and cancel becomes True when the book was saved under a different
    ''' name.
    ''' </summary>
    Friend Function Save(temporary As Boolean, sNextWfts As String, ByRef sFileName As String, Optional ByRef sPrompt As String = "", Optional ByRef openIds As String = "", Optional ByRef wiIds As String = "", Optional ByRef cancel As Boolean = False) As Boolean

        On Error GoTo L1
        m_err.Reset()
        Dim bDoSave As Boolean
        Dim rule As cRuleInsDT
        Dim i As Integer, sMailFileName As String
        Dim bAsTemplate As Boolean
        Dim hbRowId As String = ""

        ' The book is unprotected for writing when local saving with LocalUnprotect is allowed and
        ' a name was given, or when the template's SaveFile flag is set. bAsTemplate remembers to
        ' protect it again later.
        If (m_bSaveLocal And (m_oTmpProp.LocalUnprotect) And sFileName <> "") Or m_oTmpProp.SaveFile Then
            UnProtectBook(True)
            bAsTemplate = True
        End If

        Dim sTitle As String = ""
        If String.IsNullOrEmpty(sFileName) Then
            sFileName = m_sFullName
        End If

        ' The stored full name and title are updated only when a non-empty name comes back that
        ' differs from m_sFullName, and differs case-insensitively.
        bDoSave = m_oOperator.SaveAs(g_newConnState.loginInfo.workDir & "DBCtl\" & m_sKk, sFileName, sTitle, "", , FileFormat)
        If bDoSave And sFileName <> "" And sFileName <> m_sFullName Then
            cancel = True
            m_sFullName = sFileName
            m_sFileName = sTitle
        End If
        '保存文件到公共目录的外发处理
        sMailFileName = ""
        ' The extension starts at the first dot, so "Case.v1.xlsx" gives InStr 5 and Mid returns
        ' ".v1.xlsx". Each mail copy reuses this suffix.
        Dim iInx As Integer = InStr(m_sFileName, ".")
        Dim sExFileName As String = Mid(m_sFileName, iInx)

        ' Each mail rule gets its own copy named after the rule, replacing any earlier one. For
        ' rules with AttShowRtfIds, the copy is cleared of form data, ranges not meant for sending
        ' are emptied, and it is saved again.
        For i = 0 To m_oRuleMail.Count - 1
            rule = m_oRuleMail.Item(i)
            sMailFileName = g_newConnState.loginInfo.workDir & ("DocOut\") & (m_sKk) & "\" & (rule.RuleName) & sExFileName
            If File.Exists(sMailFileName) Then
                File.Delete(sMailFileName)
            End If
            File.Copy(sFileName, sMailFileName)
            If rule.AttShowRtfIds <> "" Then
                m_oOperator.ClrFormDataAll(g_newConnState.loginInfo.workDir & "DBCtl\" & m_sKk, sMailFileName, CESEnum_BookType.BkCase)
                ClearRngValNotSend(rule.AttShowRtfIds)
                m_oOperator.SaveAs(g_newConnState.loginInfo.workDir & "DBCtl\" & m_sKk, sMailFileName, sTitle, "", , FileFormat)
                m_oOperator.CopyTextBoxPic()
            End If
        Next

        ' Protection is restored before the server call. bAsTemplate is reset so the L0 cleanup
        ' does not protect the book twice.
        If bAsTemplate Then
            ProtectBook(0)
            bAsTemplate = False
        End If
        If Not bDoSave Then Exit Function
        '非临时保存，调用关联的规则。

        If Not SimpleQry.UseNewVersionOfSaveForm(RtId, WftId) Then
        Else
            If Not g_oEMnew.CaseSave(KK, RtId, RcId, hbRowId, sPrompt, openIds, wiIds, IsNew, WiId, WftId, WftName, temporary, 0, sNextWfts, m_bWiIsReadOnly, IIf(m_oTmpProp.SaveFile, sFileName, ""), "", False) Then
                Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
            End If
        End If
        DownWordFile()
        Save = True

' Both success and error paths reach L0. Resume Next makes the cleanup best-effort. bAsTemplate is
' still True only if an error occurred before protection was restored.
L0:
        On Error Resume Next
        If bAsTemplate Then
            ProtectBook(0)
        End If
        ' After a non-temporary save that returned a row id, that row is shown again in the
        ' fields. The document is reopened only if the reload left no error in m_err.
        If Not temporary And Not TmpProp.SaveFile And Len(hbRowId) > 0 Then
            ShowDataOnFlds(hbRowId, False, True)
            If m_err.ErrNumber = 0 Then
                m_oOperator.OpenDoc(g_newConnState.loginInfo.workDir & "DBCtl\" & m_sKk, sFileName, "", "", , FileFormat)
            End If
        End If
        Exit Function

L1:
        ' The error is recorded with a fixed looked-up source string. Resume L0 clears the active
        ' error and runs the cleanup.
        m_err.SetError(Err.Number, Err.Description, er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(&H39EAC))
        Resume L0
    End Function
    ''' <summary>
    ''' Returns the first table in m_oXlTabs with the given style and sheet whose range covers base.
    ''' Row-style tables test r1..r2 and other styles test c1..c2. For a byRow table on rows 5 to
    ''' 10, base 7 returns it. Base 12 skips it through Continue For, so the column test never runs
    ''' for row tables. Returns Nothing when no table matches.
    ''' </summary>
    Private Function GetTabForDelRow_(ByVal sheetId As Integer, ByVal rcFlag As CESEnum_TabStyle, ByVal base As Integer) As XlTable
        Dim oX As XlTable = Nothing
        For Each oX In m_oXlTabs
            If oX.Style = rcFlag And oX.SheetId = sheetId Then
                If rcFlag = CESEnum_TabStyle.byRow Then
                    If oX.Rng.r1 <= base And base <= oX.Rng.r2 Then
                        Return oX
                    Else
                        Continue For
                    End If
                End If
                If oX.Rng.c1 <= base And base <= oX.Rng.c2 Then
                    Return oX
                End If
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' ruleNames is a Chr(1)-separated list. Only rules of SuperRuleType 2 for this RtId are
    ''' loaded, and any requested name that is not found raises an error before anything is saved.
    ''' </summary>
    Friend Sub ExecURule(ruleNames As String, ByRef openIds As String, Optional ByRef cancel As Boolean = False)
        Dim ruleList As cRules = New cRules
        Dim rules As cRuleBaseRepo = New cRuleBaseRepo()
        rules.Connect(g_newConnState, "", "")

        Dim oFilter As CESType_FilterRule = New CESType_FilterRule()
        oFilter.rtIds = RtId
        oFilter.SuperRuleType = 2
        oFilter.Names = ruleNames

        ruleList = rules.GetAll(oFilter)
        If ruleList Is Nothing Then
            Err.Raise(rules.ErrNumber, , rules.ErrDescription)
        End If
        Dim arrRules = Split(ruleNames, Chr(1))
        Dim nrules As Integer = UBound(arrRules) + 1
        Dim i As Integer, ik As Integer

        '检查要执行的规则是否存在。
        Dim NoIdx As String = ""
        ' Missing names are searched only when the counts differ. With three names and two found,
        ' each name absent from ruleList is appended to NoIdx. A duplicated name makes the counts
        ' differ, but it is found, so no error follows.
        If ruleList.Count = 0 Then
            NoIdx = ruleNames
        Else
            If ruleList.Count <> nrules Then
                For ik = 0 To nrules - 1
                    If Not ruleList.ContainsKey(arrRules(ik)) Then
                        PubFunc.AppItemToList(arrRules(ik), NoIdx, Chr(1), False)
                    End If
                Next
            End If
        End If
        If Len(NoIdx) > 0 Then
            Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(&H39ECE), er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(&H39EDE)), NoIdx))
        End If


        Dim sIds As String

        Dim oCasePic As ESCasePic
        Dim rule As cRuleInsDT
        Dim sRangeIds As String


        sIds = ""
        If Not PreSave_NotExistPics(sIds) Then
            Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
        End If

        ' When pictures are missing, the user is asked. Yes removes them and continues. No sets
        ' cancel and returns before any file is written.
        If Not String.IsNullOrEmpty(sIds) Then
            If ErrorControl.EchoMsg(ResourceControl.LoadResString(er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(&H39EF6), er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(&H39F06)), MessageBoxButtons.YesNo).Equals(DialogResult.Yes) Then
                If Not PreSave_RemoveNotExistPics(sIds) Then
                    Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
                End If
            Else
                cancel = True
                Return
            End If
        End If

        If Not PreSave_GetPics() Then
            Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
        End If

        If Not PreSave_GetLinks() Then
            Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
        End If
        If Not PreSave_getFormat() Then
            Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
        End If
        ' Replacement variables used by the selected rules are gathered from the book's controls
        ' and fetched before the local save, so the saved file carries them.
        sRangeIds = m_oRuleAgent.GetRepVarInRules(ruleList, Enum_DataIn.DBCtlsInBook_NoCurRowInGrids_NoSubTabs_NoSubResult)
        Rule_GetRepVar(sRangeIds, 0, False, Nothing, False)

        ' The book is written to Temp\KK\FileName, and this file is the source for every mail copy
        ' below.
        Dim sCaseFileName As String = SaveCaseLocal()
        '保存文件到公共目录的外发处理
        Dim sMailFileName As String = ""

        Dim iInx As Integer = InStr(Path.GetFileName(sCaseFileName), ".")
        Dim sExFileName As String = Mid(Path.GetFileName(sCaseFileName), iInx)

        For i = 0 To m_oRuleMail.Count - 1
            rule = m_oRuleMail.Item(i)
            ' Only mail rules among the requested names get copies. Copies without AttShowRtfIds
            ' are passed with RtId and RcId to ESCasePic.SaveRcFile_.
            If PubFunc.ItemExists((rule.RuleName), ruleNames, er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(&H39F32)) Then
                sMailFileName = g_newConnState.loginInfo.workDir & ("DocOut\") & (m_sKk) & "\" & (rule.RuleName) & sExFileName
                If File.Exists(sMailFileName) Then
                    File.Delete(sMailFileName)
                End If
                File.Copy(sCaseFileName, sMailFileName)
                If rule.AttShowRtfIds <> "" Then
                    m_oOperator.ClrFormDataAll(g_newConnState.loginInfo.workDir & "DBCtl\" & m_sKk, sMailFileName, CESEnum_BookType.BkCase)
                    ClearRngValNotSend(rule.AttShowRtfIds)
                    m_oOperator.SaveAs(g_newConnState.loginInfo.workDir & "DBCtl\" & m_sKk, sMailFileName, "", "", , FileFormat)
                    m_oOperator.CopyTextBoxPic()
                Else
                    oCasePic = New ESCasePic()
                    oCasePic.Connect(g_newConnState, "", "")
                    oCasePic.SaveRcFile_(RtId, RcId, sMailFileName)
                End If
            End If
        Next

        ' The local file is removed before execution. ExecURules receives the last mail copy
        ' built, or an empty string when none was made.
        File.Delete(sCaseFileName)

        If Not g_oEMnew.ExecURules(ruleList, RtId, RcId, openIds, KK, WftId, WftName, sMailFileName) Then
            Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
        End If
        DownWordFile()

    End Sub

    ''' <summary>
    ''' If the session's vPDF folder holds files, the user picks a folder and every file is copied
    ''' there, overwriting same-named files. The Finally block deletes the folder even when the user
    ''' cancels or a copy fails, so the files are not kept. Exceptions are raised again as error -1.
    ''' </summary>
    Private Sub DownWordFile()
        Dim tempPath As String = g_newConnState.loginInfo.workDir & ("vPDF\") & g_newConnState.loginInfo.sesId
        If Not Directory.Exists(tempPath) Then Exit Sub
        Try
            Dim files As String() = Directory.GetFiles(tempPath)
            If files.Length = 0 Then Exit Sub

            Dim oFrm As New Ocx11.ESFolderBrowserDialog
            oFrm.Description = ResourceControl.LoadResString(er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(&H39FAC), er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(&H39FB8))
            If oFrm.ShowDialog(Nothing) = DialogResult.OK Then
                Dim clienPath As String = oFrm.DirectoryPath
                For Each filename As String In files
                    File.Copy(filename, clienPath & er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(&H39FD0) & PubFunc.GetFileName(filename), True)
                Next
            End If
        Catch ex As Exception
            Err.Raise(-1, Description:=ex.Message)
        Finally
            Directory.Delete(tempPath, True)
        End Try

    End Sub

    ''' <summary>
    ''' Works like the other overload on wordTmpFile under the KK working directory. It also starts
    ''' each copied file whose name is in the comma list openWordFiles.
    ''' </summary>
    Private Sub DownWordFile(ByVal openWordFiles As String)
        Dim dir As String = DBHelper.GetKKWkDir(g_newConnState, "") & "\wordTmpFile"
        If Not Directory.Exists(dir) Then
            Exit Sub
        End If
        Try
            Dim files() As String = Directory.GetFiles(dir)
            If files.Length = 0 Then Exit Sub
            Dim fileDlg As New Ocx11.ESFolderBrowserDialog
            fileDlg.Description = ResourceControl.LoadResString("R28633", "word文件保存目录")
            If fileDlg.ShowDialog(Nothing) = System.Windows.Forms.DialogResult.OK Then
                Dim desDir As String = fileDlg.DirectoryPath
                Dim sFile As String
                For Each sFile In files
                    File.Copy(sFile, desDir & "\" & PubFunc.GetFileName(sFile), True)
                    If PubFunc.ItemExists(PubFunc.GetFileName(sFile), openWordFiles, ",") Then
                        Process.Start(desDir & "\" & PubFunc.GetFileName(sFile))
                    End If
                Next
            End If
        Catch ex As Exception
            Err.Raise(-1, , ex.Message)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' Any earlier file at the target path is deleted. The book is then saved unprotected through a
    ''' late-bound property of m_oOperator and protected again. Returns the path written.
    ''' </summary>
    Private Function SaveCaseLocal() As String
        Dim sCaseFileName As String = g_newConnState.loginInfo.workDir & ("Temp\") & (KK) & "\" & (FileName)
        If File.Exists(sCaseFileName) Then
            File.Delete(sCaseFileName)
        End If
        UnProtectBook(False)
        CallByName(m_oOperator, er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(&H39FE6), CallType.Get).OldSave(sCaseFileName)
        ProtectBook(0)
        Return sCaseFileName
    End Function

    Friend Sub GetAcl()
        Dim acl As cACMgr = New cACMgr()
        acl.Connect(g_newConnState, "", "")

        ' UserTmpAcl is passed the export, print, local-save and delete-details flags for the
        ' current user and template. A failure raises the ACL error.
        If Not acl.UserTmpAcl(g_newConnState.loginInfo.userId, m_sRtId, m_bCanExport, m_bCanPrint, m_bSaveLocal, m_bCanDeleteDetails) Then
            Err.Raise(acl.ErrNumber, , acl.ErrDescription)
        End If
    End Sub

    Private Sub GetRuleInfo(ByVal rule As cRuleQry, ByRef fillFlds As String, ByRef fillOp As Enum_RuleFillOp, ByRef setFormulaFlds As String, ByRef lockFlds As String, ByRef showPic As Boolean, ByRef showLink As Boolean, ByRef picFlds As String, ByRef matchFlds As String)
        ' Procedure-run rules take their fill, lock, picture and match settings from the
        ' cRuleProcedure stored under their RuleId. Every other rule reports them itself.
        If rule.RuleType = Enum_RuleType.ProcedureRun Then
            Dim oRuleProcedure As cRuleProcedure = m_oRuleProcedures(rule.RuleId)
            oRuleProcedure.GetInfo(fillFlds, fillOp, setFormulaFlds, lockFlds, showPic, showLink, picFlds, matchFlds)
        Else
            rule.GetInfo(fillFlds, fillOp, setFormulaFlds, lockFlds, showPic, showLink, picFlds, matchFlds)
        End If
    End Sub

    ''' <summary>
    ''' The comma list of rule names is processed in order, and names not in m_oRuleAll are skipped.
    ''' Query rules with op 8 run at once. Rules with op 1 or 5 are collected and appended in a
    ''' single call. OnTime runs even when nothing was appended.
    ''' </summary>
    Private Sub AppendTriggerRules(ByVal rtfId As Int32, ByVal rules As String)
        If String.IsNullOrEmpty(rules) Then Exit Sub
        Dim aryRule() As String = rules.Split(","c)
        Dim rule As cRuleBase
        Dim appendRules As String = ""
        For Each ruleName As String In aryRule
            If Not m_oRuleAll.ContainsKey(ruleName) Then Continue For
            rule = m_oRuleAll(ruleName)
            If TypeOf rule Is cRuleQry Then
                If ItemExists(8, rule.Op, ",") Then
                    CalExecQry(DirectCast(rule, cRuleQry), True)
                End If
            End If
            If ItemExists(1, rule.Op, ",") OrElse ItemExists(5, rule.Op, ",") Then
                AppItemToList(ruleName, appendRules, ",", False)
            End If
        Next
        If Not String.IsNullOrEmpty(appendRules) Then m_oRuleAgent.AppendRules(appendRules, False, False, 0, True)
        OnTime()
    End Sub

    Friend Sub SetPrtPropRoot(ByVal value As Xml.XmlElement)
        m_oPrtPropRoot = value
    End Sub

    Public Enum EnumUpdOp
        UpdVal
        InsertRC
        DeleteRC
    End Enum

    <Serializable()>
    Public Class tUpdInfo
        Public Rng As XlRng
        Public Val(,) As Object
        Public UpdOp As EnumUpdOp
        Public NofInsOrDel As Int32
        Public Bt As CESEnum_BaseType
        Public tSty As CESEnum_TabStyle
        Public fId As Int32
        Public Lock As Boolean
    End Class
End Class
