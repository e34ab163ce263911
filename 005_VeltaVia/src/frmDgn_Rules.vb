' Manages the rules of one record type. It keeps them in an in-memory XML element that mirrors the
' repository and drives both a category tree and a grid. ShowAndReturn stores the type id, name
' and supported ids. Load then reads the settings and workflow tasks once, rebuilds the XML from
' the repository, builds the tree with per-category counts and selects the first node, whose
' AfterSelect handler fills the grid through an XPath query over the XML. Add, edit, delete and
' batch edit open per-type dialogs and write through repositories, then either patch the XML and
' grid or reload everything. Reordering happens in the grid and is saved only by OK, and any save
' bumps the type's version when the form closes.
Option Compare Text

Imports VB = Microsoft.VisualBasic
Imports System.Xml
Imports Ocx11.MyTree
Imports Ocx11.MyGrid

Friend Class frmDgn_Rules
   Inherits BaseDialogForm

#Region "  Grd ColSel "
   ''' <summary>
   ''' Column indexes used with grd.Text. SetGrid1Row writes each XML attribute into the column
   ''' given here, and the handlers read Id, Type, Name and Desc back from the same positions.
   ''' </summary>
   Private Enum CESEnum_GT
      Name = 1
      TypeName = 2
      Action = 3
      Task = 4
      Id = 5
      Desc = 6
      Type = 7
      AppOrd = 8
   End Enum
#End Region

#Region "  Tree ColSel "
   ''' <summary>
   ''' Numbers of the three group nodes in the tree. Every node key is "N" followed by one of these
   ''' or by an Enum_RuleType value, and handlers get the number back with Mid(key, 2), so "N-3"
   ''' gives -3.
   ''' </summary>
   Private Enum CESEnum_TN
      NodAll = -1
      NodGet = -2
      NodBack = -3
   End Enum
#End Region

   ''' <summary>
   ''' Record-type id, set by ShowAndReturn before the form loads. It filters the repository query,
   ''' scopes deletes and the workflow lookup, and is the id whose version is incremented on close.
   ''' </summary>
   Private m_sRtId As String
   Private m_sRtName As String
   Private m_sSupportsIds As String

   ''' <summary>
   ''' Detached &lt;Rules&gt; element with one &lt;Rule&gt; child per rule. Tree counts, grid
   ''' contents and in-place edits all go through it, so InitForm_Data must rebuild it before the
   ''' tree or grid is built.
   ''' </summary>
   Private m_oRulesRoot As Xml.XmlElement
   Private m_oRules As New cRules
   Private m_oRepo As New cRuleBaseRepo

   ''' <summary>
   ''' Guards InitPubVar, so settings and workflow tasks are read only on the first Load and not on
   ''' the reloads that add and save-as trigger.
   ''' </summary>
   Private m_bLoaded As Boolean

   ''' <summary>
   ''' True when the record type has a workflow. m_oWfTasks is filled only in that case, and both
   ''' are passed to every edit dialog.
   ''' </summary>
   Private m_bHasWf As Boolean
   Private m_oWfTasks As cWfTasks

   Private m_oWfRepo As New cWorkflowRepo

   ''' <summary>
   ''' Whether SMS and e-mail are switched on. They decide whether those tree nodes are built and
   ''' whether Add is enabled under them.
   ''' </summary>
   Private m_bSMSOpen As Boolean
   Private m_bEmailOpen As Boolean

   ''' <summary>
   ''' Set by CheckCanOrder from the selected tree node and read by CheckCmd to enable the up and
   ''' down buttons.
   ''' </summary>
   Private m_bCanOrder As Boolean

   ''' <summary>
   ''' Set once rows have been moved in the grid. It enables OK, and cmdOk_Click does nothing else
   ''' while it is False.
   ''' </summary>
   Private m_bMove As Boolean

   ''' <summary>
   ''' Set by every successful repository write. FormClosing uses it to decide whether the record
   ''' type's version must be incremented.
   ''' </summary>
   Private m_bSaveOccured As Boolean

   Private Sub cmdAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
      On Error GoTo ErrHandler

      Dim xRuleTypeDlg As frmDgn_RuleType = New frmDgn_RuleType
      Dim nRT As Integer
      ' With no selection nRT is -1, the same number as the All node, so both cases lead to the
      ' type dialog below.
      If tv.SelectedNode Is Nothing Then
         nRT = -1
      Else
         nRT = CShort(Mid(tv.SelectedNode.Name, 2))
      End If

      ' On a group node, or with nothing selected, the user must first pick a concrete type, and
      ' cancelling ends here with no change. GetFbyRuleType receives nRT next, so the chosen type
      ' has to come back through that argument; a group number left in it reaches the unknown-type
      ' error.
      If (nRT = -1 Or nRT = CESEnum_TN.NodBack Or nRT = CESEnum_TN.NodGet) Then
         Select Case CESEnum_TN.NodAll
            Case CESEnum_TN.NodAll, CESEnum_TN.NodGet, CESEnum_TN.NodBack
            If xRuleTypeDlg.ShowAndReturn(nRT, m_bSMSOpen, m_bEmailOpen) <> System.Windows.Forms.DialogResult.OK Then
               GoTo ExitHere
            End If
         End Select
      End If

      ' On OK a new rule exists in the repository, so the whole form is reloaded instead of
      ' patched, and the reload reselects the first tree node.
      If Me.GetFbyRuleType(nRT) Then
         m_bSaveOccured = True
         frmDgn_Rules_Load(Me, New System.EventArgs)
      End If

ExitHere:
      xRuleTypeDlg = Nothing
      Exit Sub
ErrHandler:
      EchoError(Err.Number, Err.Description, Me.Text)
      Resume ExitHere
   End Sub
   Private Sub CmdCancle_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdCancle.Click
      Me.DialogResult = Windows.Forms.DialogResult.Cancel
      Me.Close()
   End Sub

   Private Sub cmdDel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDel.Click
      '同时删除数据库
      On Error GoTo ErrHandler
      Dim i As Integer

      ' With an empty grid there is nothing to delete, and the buttons are only re-evaluated at
      ' ExitHere.
      If grd.RowCount < 1 Then
         GoTo ExitHere

      End If

      If MsgBox(ResourceControl.LoadResString(3230), MsgBoxStyle.OkCancel + MsgBoxStyle.Question, ResourceControl.LoadResString(3203)) = MsgBoxResult.Cancel Then
         Exit Sub
      End If
      Dim bHasCheck As Boolean = False
      Dim nRT As Integer
      Dim oRule As New cRuleBase
      Dim oRepo As New cRuleBaseRepo
      oRepo.Connect(g_newConnState, "", "")
      Dim sId As String
      Dim oNode As XmlElement
      ' Walks from the last row upward so RemoveAt does not shift the rows still to be visited.
      ' Each checked, saved rule is deleted in the repository before its XML node and grid row, so
      ' a failed delete raises before the local copies change. Rows without an Id stay in place.
      For i = grd.RowCount - 1 To 0 Step -1
         If grd.Checked(i) Then
            bHasCheck = True
            '删除掉
            sId = grd.Text(i, CESEnum_GT.Id) '5是grd的Id列
            If sId = "" Then
               '未保存过
            Else
               nRT = CInt(grd.Text(i, CESEnum_GT.Type))

               '7是grd的Type列
               oRule = New cRuleBase
               oRule.RuleId = sId
               oRule.RuleName = grd.Text(i, CESEnum_GT.Name)
               oRule.RuleType = nRT
               oRule.RtId = m_sRtId
               If Not oRepo.Delete(oRule) Then
                  Err.Raise(oRepo.ErrNumber, , oRepo.ErrDescription)
               End If
               m_bSaveOccured = True

               oNode = m_oRulesRoot.SelectSingleNode("//Rule[@_Id='" & sId & "']")
               m_oRulesRoot.RemoveChild(oNode)

               grd.Rows.RemoveAt(i)
            End If
         End If
      Next i

      ' When no row is checked, only the current row is deleted, with the same order of
      ' repository, XML and grid removal.
      If Not bHasCheck Then
         sId = grd.Text(grd.CurrentRowIndex, CESEnum_GT.Id) '5是grd的Id列
         If sId = "" Then
            '未保存过
            GoTo ExitHere
         Else
            nRT = CInt(grd.Text(grd.CurrentRowIndex, CESEnum_GT.Type))

            '7是grd的Type列
            oRule = New cRuleBase
            oRule.RuleId = sId
            oRule.RuleName = grd.Text(grd.CurrentRowIndex, CESEnum_GT.Name)
            oRule.RuleType = nRT
            oRule.RtId = m_sRtId
            If Not oRepo.Delete(oRule) Then
               Err.Raise(oRepo.ErrNumber, , oRepo.ErrDescription)
            End If

            oNode = m_oRulesRoot.SelectSingleNode("//Rule[@_Id='" & sId & "']")
            m_oRulesRoot.RemoveChild(oNode)

            grd.Rows.RemoveAt(grd.CurrentRowIndex)
         End If
      End If

      '刷新规则个数
      RefreshTreeRuleCount()

      ' Set here because the single-row path above does not set it itself.
      m_bSaveOccured = True

ExitHere:
      ' These run even after an early exit or an error, so the order and edit buttons match the
      ' grid as it now stands.
      CheckCanOrder()
      CheckState()
      Exit Sub
ErrHandler:
      EchoError(Err.Number, Err.Description, Me.Text)
      Resume ExitHere
   End Sub

   ''' <summary>
   ''' Rewrites each tree node's caption as its label plus the current count; a node with two
   ''' matching rules becomes "label(2)". Keys whose node was never built, such as SMS when it is
   ''' off, are skipped by the Nothing check.
   ''' </summary>
   Private Sub RefreshTreeRuleCount()
      Dim sBaseKey = "N"
      Dim RuleNameMap As Dictionary(Of Integer, String)
      RuleNameMap = New Dictionary(Of Integer, String)
      RuleNameMap.Add(CESEnum_TN.NodAll, LoadResString(36342))
      RuleNameMap.Add(CESEnum_TN.NodGet, LoadResString(36343))
      RuleNameMap.Add(Enum_RuleType.qry, LoadResString(36343))
      RuleNameMap.Add(Enum_RuleType.insdetail, "")
      RuleNameMap.Add(CESEnum_TN.NodBack, LoadResString(36344))
      RuleNameMap.Add(Enum_RuleType.upd, LoadResString(36345))
      RuleNameMap.Add(Enum_RuleType.ins, LoadResString(36346))
      RuleNameMap.Add(Enum_RuleType.delDetail, LoadResString(36347))
      RuleNameMap.Add(Enum_RuleType.newcase, LoadResString(36348))
      RuleNameMap.Add(Enum_RuleType.delcase, LoadResString(36349))
      RuleNameMap.Add(Enum_RuleType.ntySms, LoadResString(36350))
      RuleNameMap.Add(Enum_RuleType.ntyEmail, LoadResString(36351))
      RuleNameMap.Add(Enum_RuleType.insSysDT, LoadResString(36354, "插入日期控件"))
      RuleNameMap.Add(Enum_RuleType.newWordTemplate, LoadResString(36362, "生成文档"))
      Dim node As TreeNode
      For Each kvp As KeyValuePair(Of Integer, String) In RuleNameMap
         node = tv.GetNode(sBaseKey & kvp.Key)
         If Not node Is Nothing Then
            node.Text = kvp.Value & "(" & GetRuleNum(kvp.Key) & ")"
         End If
      Next kvp
   End Sub

   ''' <summary>
   ''' Saves the grid's current row order for the record type as the row Ids joined with "|" in
   ''' display order, so rows A, B, C give "A|B|C".
   ''' </summary>
   Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click

      Dim sIds As String = ""
      Dim i As Integer
      On Error GoTo ErrHandler
      ' Nothing has been moved, so OK is only switched off.
      If Not m_bMove Then
         Me.cmdOk.Enabled = False
         Exit Sub
      End If

      With grd
         For i = 0 To .RowCount - 1
            If Len(sIds) > 0 Then
               sIds = sIds & "|"
            End If
            sIds = sIds & .Text(i, CESEnum_GT.Id)
         Next
      End With

      If Not (m_oRepo.SetRuleOrder(sIds)) Then
         Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
      End If

      m_bSaveOccured = True

      ' Reloads the XML from the repository so it follows the saved order; the tree and grid are
      ' left as they are.
      InitForm_Data()

      m_bMove = False
      Me.cmdOk.Enabled = False
ExitHere:
      Exit Sub
ErrHandler:
      EchoError(Err.Number, Err.Description, Me.Text)
      GoTo ExitHere
   End Sub
   Private Sub cmdUp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdUp.Click
      On Error GoTo ErrHandler
      ' Only the grid changes here. Nothing is stored until OK, which CheckState enables through
      ' m_bMove.
      grd.UpSelectedRows()
      m_bMove = True

      CheckState()

      Exit Sub
ErrHandler:
      EchoError(Err.Number, Err.Description, Me.Text)
   End Sub
   Private Sub cmdDown_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDown.Click
      On Error GoTo ErrHandler
      ' As with moving up, the change stays in the grid until OK.
      grd.DownSelectedRows()
      m_bMove = True

      CheckState()

      Exit Sub
ErrHandler:
      EchoError(Err.Number, Err.Description, Me.Text)
   End Sub

   ''' <summary>
   ''' Opens the edit dialog that matches the rule type and returns True when it closes with OK. An
   ''' empty ruleId creates a new rule. isSaveAs and oRuleDotNet are passed on by reference, and
   ''' cmdUpd_Click reads them afterwards to choose between a reload and an in-place update. Query
   ''' and detail insert share one dialog told apart by a flag, while the other paired types share a
   ''' dialog that receives the type.
   ''' </summary>
   Private Function GetFbyRuleType(ByVal ruleType As Enum_RuleType, Optional ByVal ruleId As String = "", Optional ByRef isSaveAs As Boolean = False, Optional ByRef oRuleDotNet As cRuleBase = Nothing) As Boolean
      Select Case ruleType
         Case Enum_RuleType.qry
            Dim xDlg As frmDgn_RuleQry = New frmDgn_RuleQry()
            Return xDlg.ShowAndReturn(ruleId, m_sRtId, m_sRtName, m_bHasWf, m_oWfTasks, m_sSupportsIds, False, isSaveAs, oRuleDotNet) = System.Windows.Forms.DialogResult.OK
         Case Enum_RuleType.insdetail
            Dim xDlg As frmDgn_RuleQry = New frmDgn_RuleQry()
            Return xDlg.ShowAndReturn(ruleId, m_sRtId, m_sRtName, m_bHasWf, m_oWfTasks, m_sSupportsIds, True, isSaveAs, oRuleDotNet) = System.Windows.Forms.DialogResult.OK
         Case Enum_RuleType.upd
            Dim xDlg As frmDgn_RuleUpd = New frmDgn_RuleUpd()
            Return xDlg.ShowAndReturn(ruleId, m_sRtId, m_bHasWf, m_oWfTasks, isSaveAs, oRuleDotNet) = System.Windows.Forms.DialogResult.OK
         Case Enum_RuleType.delDetail, Enum_RuleType.ins
            Dim xDlg As frmDgn_RuleDet = New frmDgn_RuleDet()
            Return xDlg.ShowAndReturn(ruleId, m_sRtId, m_sRtName, m_bHasWf, m_oWfTasks, ruleType, isSaveAs, oRuleDotNet) = System.Windows.Forms.DialogResult.OK
         Case Enum_RuleType.delcase, Enum_RuleType.newcase
            Dim xDlg As frmDgn_RuleCase = New frmDgn_RuleCase()
            Return xDlg.ShowAndReturn(ruleId, m_sRtId, m_sRtName, m_bHasWf, ruleType, m_oWfTasks, isSaveAs, oRuleDotNet) = System.Windows.Forms.DialogResult.OK
         Case Enum_RuleType.ntySms, Enum_RuleType.ntyEmail, Enum_RuleType.insSysDT
            Dim xDlg As frmDgn_RuleInsSysDT = New frmDgn_RuleInsSysDT()
            Return xDlg.ShowAndReturn(ruleId, m_sRtId, m_bHasWf, m_oWfTasks, ruleType, isSaveAs, oRuleDotNet) = System.Windows.Forms.DialogResult.OK
         Case Enum_RuleType.newWordTemplate
            Dim xDlg As frmDgn_RuleNewWord = New frmDgn_RuleNewWord()
            Return xDlg.ShowAndReturn(ruleId, m_sRtId, m_sRtName, m_bHasWf, m_oWfTasks, isSaveAs, oRuleDotNet) = System.Windows.Forms.DialogResult.OK
         ' This type opens no dialog and falls through to the final Return Nothing, which the
         ' Boolean result turns into False.
         Case Enum_RuleType.ntyMobile
         ' Any other number, a group node's included, raises an error whose message ends with that
         ' number.
         Case Else
            Dim sPrompt As String
            sPrompt = LoadResString(10183, "未知的规则类型") & ruleType
            Err.Raise(-1, , sPrompt)
            Return Nothing
         End Select
      Return Nothing
   End Function

   Private Sub cmdUpd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdUpd.Click
      Dim nRT As Enum_RuleType
      ' A row without a name, or no current row at all, cannot be edited.
      If grd.CurrentRowIndex < 0 Or grd.Text(grd.CurrentRowIndex, CESEnum_GT.Name) = "" Then
         GoTo ExitHere
      End If

      Dim sId As String = ""
      Dim oRule As cRuleBase = Nothing
      Dim oNode As Xml.XmlElement

      On Error GoTo ErrHandler
      nRT = CInt(grd.Text(grd.CurrentRowIndex, CESEnum_GT.Type)) '7是grd的Type列
      sId = grd.Text(grd.CurrentRowIndex, CESEnum_GT.Id) '5是grd的Id列
      ' A row without an Id was never saved and has nothing to open.
      If sId = "" Then
         '未保存过
         GoTo ExitHere
      Else
         Dim bSave As Boolean = False
         Dim bNew As Boolean = False

         '是旧的
         '修改旧的
         If GetFbyRuleType(nRT, sId, bSave, oRule) Then
            m_bSaveOccured = True
            ' A save-as created a new rule, so everything is reloaded. Otherwise only the edited
            ' rule's XML node and grid row are rewritten from the rule object the dialog returned.
            If bSave Then
               frmDgn_Rules_Load(Me, New System.EventArgs)
            Else
               oNode = m_oRulesRoot.SelectSingleNode("//Rule[@_Id='" & sId & "']")
               Select Case nRT
                  Case Enum_RuleType.qry, Enum_RuleType.upd, Enum_RuleType.newcase, Enum_RuleType.ins, Enum_RuleType.delDetail, Enum_RuleType.ntySms, Enum_RuleType.ntyEmail, Enum_RuleType.delcase, Enum_RuleType.insdetail, Enum_RuleType.insSysDT, Enum_RuleType.newWordTemplate
                     SetNode_new(oNode, oRule)
                  Case Else
                     SetNode_new(oNode, oRule)
               End Select
               SetGrid1Row(grd.CurrentRowIndex, oNode)
               CheckState()
            End If
         End If
      End If

ExitHere:
      Exit Sub
ErrHandler:
      EchoError(Err.Number, Err.Description, Me.Text)
      Resume ExitHere
   End Sub
   ''' <summary>
   ''' Also called directly after add and save-as to rebuild everything. The first tree node is All,
   ''' so the grid ends up showing every rule. On failure OK is disabled, so no pending order can be
   ''' saved from a half-built form.
   ''' </summary>
   Private Sub frmDgn_Rules_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
      On Error GoTo ErrHandler
      If Not m_bLoaded Then
         InitPubVar()
         m_bLoaded = True
      End If
      InitForm()
      tv_AfterSelect(tv, New System.Windows.Forms.TreeViewEventArgs(tv.Nodes(0)))
      Exit Sub
ErrHandler:
      EchoError(Err.Number, Err.Description, Me.Text)
      cmdOk.Enabled = False
   End Sub

   ''' <summary>
   ''' Runs once per form instance. Workflow tasks are loaded only when the record type has a
   ''' workflow, and a Nothing result is turned into an error that carries the repository's own
   ''' number and text.
   ''' </summary>
   Private Sub InitPubVar()

      m_bSMSOpen = g_oHome.UseSms
      m_bEmailOpen = g_oHome.UseSmtp

      '=== 先得到本规则类型涉及的工作流的流程名
      m_oWfRepo.Connect(g_newConnState, "", "")
      m_bHasWf = m_oWfRepo.HasWorkflow(m_sRtId)
      If m_bHasWf = True Then
         '得到本RT涉及的工作流分类的流程
         m_oWfTasks = m_oWfRepo.GetWftsUserCanOperator(m_sRtId)
         If m_oWfTasks Is Nothing Then
            Err.Raise(m_oWfRepo.ErrNumber, , m_oWfRepo.ErrDescription)
         End If
      End If
   End Sub

   ''' <summary>
   ''' Order matters: the tree captions count rules in the XML that InitForm_Data builds.
   ''' </summary>
   Private Sub InitForm()
      InitForm_Data()
      InitForm_Grd()
      InitForm_Tree()
      InitForm_SearchBox()
   End Sub
   ''' <summary>
   ''' Four visible, translated columns plus four zero-width columns that hold the values
   ''' SetGrid1Row writes by CESEnum_GT index.
   ''' </summary>
   Private Sub InitForm_Grd()
      Me.grd.ClearCols()

      With Me.grd
         .AddCol(ResourceControl.LoadResString(3205), 100)
         .AddCol(ResourceControl.LoadResString(3207), 100)
         .AddCol(ResourceControl.LoadResString(3208), 150)
         .AddCol(ResourceControl.LoadResString(3209), 100)
         .AddCol("_Name", 0)
         .AddCol("_Id", 0)
         .AddCol("_Desc", 0)
         .AddCol("_Type", 0)
      End With
   End Sub

   ''' <summary>
   ''' Builds the category tree: All at the root, the query node and the write-back group beneath
   ''' it, and each write-back type under that group. Every caption carries the count from
   ''' GetRuleNum.
   ''' </summary>
   Private Sub InitForm_Tree()
      If Me.tv.Nodes.Count > 0 Then
         Me.tv.Clear()
      End If

      Dim sBaseKey = "N"
      Dim nodUsrDefKey As String
      Dim tmpColor As System.Drawing.Color
      '妙极了: 规则树的第一个节点一定要存储全部规则文件
      Dim sKey As String
      sKey = sBaseKey & CESEnum_TN.NodAll
      tv.AddNode(sKey, LoadResString(3211) & "(" & CStr(GetRuleNum()) & ")", "", "", "", False, False, False, tmpColor)
      tv.AddNode(sBaseKey & CStr(Enum_RuleType.qry), LoadResString(3212) & "(" & CStr(GetRuleNum(CStr(Enum_RuleType.qry))) & ")", sKey, "", "", False, False, False, tmpColor)
      tv.AddNode(sBaseKey & CStr(CESEnum_TN.NodBack), LoadResString(3213) & "(" & CStr(GetRuleNum(CStr(CESEnum_TN.NodBack))) & ")", sKey, "", "", False, False, False, tmpColor)
      nodUsrDefKey = sBaseKey & CStr(CESEnum_TN.NodBack)
      tv.AddNode(sBaseKey & CStr(Enum_RuleType.upd), LoadResString(3215) & "(" & CStr(GetRuleNum(CStr(Enum_RuleType.upd))) & ")", nodUsrDefKey, "", "", False, False, False, tmpColor)
      tv.AddNode(sBaseKey & CStr(Enum_RuleType.ins), LoadResString(3217) & "(" & CStr(GetRuleNum(CStr(Enum_RuleType.ins))) & ")", nodUsrDefKey, "", "", False, False, False, tmpColor)
      tv.AddNode(sBaseKey & CStr(Enum_RuleType.delDetail), LoadResString(3216) & "(" & CStr(GetRuleNum(CStr(Enum_RuleType.delDetail))) & ")", nodUsrDefKey, "", "", False, False, False, tmpColor)
      tv.AddNode(sBaseKey & CStr(Enum_RuleType.newcase), LoadResString(18881) & "(" & CStr(GetRuleNum(CStr(Enum_RuleType.newcase))) & ")", nodUsrDefKey, "", "", False, False, False, tmpColor)
      tv.AddNode(sBaseKey & CStr(Enum_RuleType.delcase), LoadResString(18880) & "(" & CStr(GetRuleNum(CStr(Enum_RuleType.delcase))) & ")", nodUsrDefKey, "", "", False, False, False, tmpColor)

      ' The SMS and e-mail nodes appear when the channel is on, or when rules of that type already
      ' exist, so those rules can still be seen and removed.
      If m_bSMSOpen Or GetRuleNum(CStr(Enum_RuleType.ntySms)) > 0 Then
         tv.AddNode(sBaseKey & CStr(Enum_RuleType.ntySms), LoadResString(10860) & "(" & CStr(GetRuleNum(CStr(Enum_RuleType.ntySms))) & ")", nodUsrDefKey, "", "", False, False, False, tmpColor)
      End If
      If m_bEmailOpen Or GetRuleNum(CStr(Enum_RuleType.ntyEmail)) > 0 Then
         tv.AddNode(sBaseKey & CStr(Enum_RuleType.ntyEmail), LoadResString(10858) & "(" & CStr(GetRuleNum(CStr(Enum_RuleType.ntyEmail))) & ")", nodUsrDefKey, "", "", False, False, False, tmpColor)
      End If
      tv.AddNode(sBaseKey & CStr(Enum_RuleType.insSysDT), LoadResString(10992, ",插入日期控件") & "(" & CStr(GetRuleNum(CStr(Enum_RuleType.insSysDT))) & ")", nodUsrDefKey, "", "", False, False, False, tmpColor)
      ' The document-template node is shown only when the global feature level is above 3.
      If DMConst.g_iFeature > 3 Then
         tv.AddNode(sBaseKey & CStr(Enum_RuleType.newWordTemplate), LoadResString(10992, ",生成文档") & "(" & CStr(GetRuleNum(CStr(Enum_RuleType.newWordTemplate))) & ")", nodUsrDefKey, "", "", False, False, False, tmpColor)
      End If
      tv.Nodes(0).Expand()
      tv.GetNode(nodUsrDefKey).Expand()
   End Sub

   ''' <summary>
   ''' Replaces the XML with a new detached root that holds one Rule element per rule the repository
   ''' returns for this record type, in the order returned. A Nothing result is raised as an error.
   ''' </summary>
   Private Sub InitForm_Data()
      Dim xDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
      m_oRulesRoot = xDoc.CreateElement("Rules")

      m_oRepo.Connect(g_newConnState, "", "")
      Dim xf As New CESType_FilterRule
      xf.rtIds = m_sRtId
      If m_oRules.Count > 0 Then
         m_oRules.Clear()
      End If
      m_oRules = m_oRepo.GetAll(xf)
      If m_oRules Is Nothing Then
         Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
      End If


      Dim oNode As XmlElement
      Dim i As Integer
      For i = 0 To m_oRules.Count - 1
         oNode = xDoc.CreateElement("Rule")
         m_oRulesRoot.AppendChild(oNode)
         SetNode_new(oNode, m_oRules.Item(i))
      Next
   End Sub
   Private Sub InitForm_SearchBox()
      SearchBox.Grid = Me.grd
   End Sub
   Private Sub ResetSearchBox()
      SearchBox.Reset()
   End Sub

   'comvert to cRule
   Private Sub SetNode_new(ByRef oNode As Xml.XmlElement, ByRef rule As cRuleBase)
      ' Copies a rule into an XML node. The visible attribute names are resource strings, the same
      ' ones SetGrid1Row reads, so both sides must use identical keys.
      Dim sTxt As String = ""
      Dim aryOp() As String
      Dim temp2 As Integer
      '通过操作设置当前rule的desc

      'assume all rule op ds is connected by "&"
      With rule
         ' Op holds operation codes separated by "&". Each code becomes a resource text, and the
         ' texts are joined with "、". For a query rule, code 8 uses resource 3219 and any other
         ' code n uses 36303 + n, so "1&3" gives resources 36304 and 36306. Other rules map codes
         ' 4 and 5 to resources 18910 and 18911, and any other n to 36311 + n.
         aryOp = Split(.Op, "&")
         For temp2 = 0 To UBound(aryOp)
            If .RuleType = Enum_RuleType.qry Then
               If aryOp(temp2) = 8 Then
                  sTxt = sTxt & "、" & LoadResString(3219, "无")
               Else
                  sTxt = sTxt & "、" & LoadResString("" & (36303 + CInt(aryOp(temp2))))
               End If
            Else
               If aryOp(temp2) = 4 Then
                  sTxt = sTxt & "、" & LoadResString(18910)
               ElseIf aryOp(temp2) = 5 Then
                  sTxt = sTxt & "、" & LoadResString(18911)
               Else
                  sTxt = sTxt & "、" & LoadResString("" & (36311 + CInt(aryOp(temp2))))
               End If
            End If
         Next
         ' Drops the separator that was placed before the first item.
         If Len(sTxt) > 0 Then
            sTxt = Mid(sTxt, 2)
         End If
         oNode.SetAttribute(LoadResString(3205, "Name"), .RuleName)
         oNode.SetAttribute(LoadResString(3207, "Name"), GetRuleTypeName(.RuleType))
         oNode.SetAttribute(LoadResString(3208, "Name"), sTxt)
         oNode.SetAttribute("_Id", .RuleId)
         oNode.SetAttribute("_Desc", .RuleDesc)
         oNode.SetAttribute("_Type", .RuleType)
         ' GetRuleTypeList's groups and counts select on Type.
         oNode.SetAttribute("Type", .RuleType)
         oNode.SetAttribute(LoadResString(3209, "Name"), .WftNames)
         oNode.SetAttribute("_AppOrder", .AppOrder)
      End With

   End Sub

   ''' <summary>
   ''' Returns a rule type's display name. Most types use resource 36315 plus the type number, two
   ''' types use fixed resources, detail insert gets an empty name, and an unrecognised number
   ''' throws.
   ''' </summary>
   Private Function GetRuleTypeName(ByVal ruleType As Integer) As String
      Dim sRet As String = ""
      Select Case ruleType
         Case Enum_RuleType.qry, Enum_RuleType.upd, Enum_RuleType.newcase, Enum_RuleType.ins, Enum_RuleType.delDetail, Enum_RuleType.ntySms, Enum_RuleType.ntyEmail, Enum_RuleType.delcase
            sRet = LoadResString("" & (36315 + ruleType))
         Case Enum_RuleType.insSysDT
            sRet = LoadResString(18910, "插")
         Case Enum_RuleType.insdetail
            sRet = ""
         Case Enum_RuleType.newWordTemplate
            sRet = LoadResString(18911, "生")
         Case Else
            Throw New Exception("规则类型有误")
      End Select
      Return sRet
   End Function

   ''' <summary>
   ''' Counts the XML rules for a tree key with the same selection the grid uses, so captions and
   ''' rows agree. Returns 0 when the XML has not been built yet.
   ''' </summary>
   Private Function GetRuleNum(Optional ByVal sFlag As String = "") As Short
      '------------------------------------------------------------------------------------------------
      '  Summmary:   sFlag 未传-VBN:返回所有规则的数量
      '              sFlag 为-2,   (取)返回所有取规则的数量
      '              sFlag 为-3,   (回)返回所有回写规则的数量
      '------------------------------------------------------------------------------------------------
      Dim list As XmlNodeList
      If m_oRulesRoot Is Nothing Then
         GetRuleNum = 0
         Exit Function
      End If
      On Error GoTo ErrHandler

      list = GetRuleTypeList(sFlag)
      If list Is Nothing Then
         Exit Function
      End If

      GetRuleNum = list.Count
ExitHere:
      list = Nothing
      Exit Function
ErrHandler:
      EchoError(Err.Number, Err.Description, Me.Text)
      Resume ExitHere
   End Function

   ''' <summary>
   ''' Up is enabled only below the first row and Down only above the last. Both stay off when
   ''' ordering is not allowed or the grid is empty.
   ''' </summary>
   Private Sub CheckCmd()
      '最后一行也不能向下
      Dim idx As Integer
      If Not m_bCanOrder Then
         cmdUp.Enabled = False
         cmdDown.Enabled = False
         Exit Sub
      End If
      With grd
         idx = grd.CurrentRowIndex
         If .RowCount <= 0 Then
            cmdUp.Enabled = False
            cmdDown.Enabled = False
            Exit Sub
         End If
         cmdUp.Enabled = idx > 0
         cmdDown.Enabled = idx < .RowCount - 1
      End With
   End Sub

   ''' <summary>
   ''' Decides whether rows under the selected node may be reordered. The two group nodes and the
   ''' query node allow it. Under All there must be more than one rule, and ordering is then allowed
   ''' as soon as either of the two lookups below finds no node.
   ''' </summary>
   Private Sub CheckCanOrder()
      m_bCanOrder = False
      If Me.tv.SelectedNode Is Nothing Then
         Exit Sub
      End If
      Dim sRet As String = Mid(tv.SelectedNode.Name, 2)

      If sRet = CStr(CESEnum_TN.NodGet) Or sRet = CStr(CESEnum_TN.NodBack) Then
         '取或者回写可以排序
         m_bCanOrder = True
      ElseIf sRet = CStr(CESEnum_TN.NodAll) Then
         '全部需要大于一条记录时才可以排序
         If Me.m_oRulesRoot.ChildNodes.Count > 1 Then
            If m_oRulesRoot.SelectSingleNode("//Rule[@Name='" & LoadResString(3205, "Name") & "']") Is Nothing Then
               m_bCanOrder = True
               Exit Sub
            End If
            If m_oRulesRoot.SelectSingleNode("//Rule[@Type='" & GetRuleTypeName(Enum_RuleType.ntySms) & "']") Is Nothing Then
               m_bCanOrder = True
               Exit Sub
            End If
         End If
      ElseIf sRet = Enum_RuleType.qry Then
         m_bCanOrder = True
      End If
   End Sub

   ''' <summary>
   ''' After any save, the record type's version is incremented once when the form closes. If that
   ''' fails, the error is shown and closing is cancelled, so the form stays open; Cancel also
   ''' passes through here.
   ''' </summary>
   Private Sub frmDgn_Rules_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
      Dim oTmpRepo As New cTmpRepo
      If m_bSaveOccured Then
         oTmpRepo.Connect(g_newConnState, "", "")
         If Not oTmpRepo.IncrementVer(m_sRtId) Then
            EchoError(oTmpRepo.ErrNumber, oTmpRepo.ErrDescription, Me.Text)
            eventArgs.Cancel = True
            Exit Sub
         End If
      End If
   End Sub

   ''' <summary>
   ''' CheckState runs first so that cmdUpd.Enabled reflects the clicked row before the edit handler
   ''' is reused.
   ''' </summary>
   Private Sub grd_CellDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellDoubleClick
      On Error GoTo ErrHandler

      CheckState()
      If Not cmdUpd.Enabled Then
         Exit Sub

      End If
      cmdUpd_Click(cmdUpd, New System.EventArgs())
      Exit Sub
ErrHandler:
      EchoError(Err.Number, Err.Description, Me.Text)
   End Sub


   Private Sub grd_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grd.SelectionChanged
      On Error GoTo Err_Renamed

      CheckState()

      Exit Sub
Err_Renamed:
      EchoError(Err.Number, Err.Description, Me.Text)
   End Sub

   ''' <summary>
   ''' A pending reorder is offered for saving before the grid is refilled. Whatever the answer, the
   ''' pending state is dropped, so moves do not carry over into the new view.
   ''' </summary>
   Private Sub tv_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterSelect
      Dim msgbox_res As MsgBoxResult
      Dim sKey As String
      On Error GoTo ErrHandler
      If cmdOk.Enabled Then
         msgbox_res = MsgBox(ResourceControl.LoadResString(3240), MsgBoxStyle.YesNo, ResourceControl.LoadResString(3237))
         If msgbox_res = MsgBoxResult.Yes Then
            Call cmdOk_Click(cmdOk, New System.EventArgs())
         End If
         cmdOk.Enabled = False
         m_bMove = False
      End If

      lblType.Text = e.Node.Text & ":"

      ' Strips the "N" prefix to get the node number. The All node shows every rule and gets a
      ' fixed label instead of its caption.
      sKey = VB.Mid(e.Node.Name, 2)
      Select Case sKey
         Case CStr(CESEnum_TN.NodAll)
            '要显示所有
            FillGrid()
            lblType.Text = LoadResString(10638)
         Case Else
            FillGrid(sKey)
      End Select

      CheckCanOrder()
      CheckState()
      Exit Sub
ErrHandler:
      EchoError(Err.Number, Err.Description, Me.Text)
   End Sub

   '这个函数用来处理含有其他类型规则的情况，2010年10月8日更新
   Private Function GetRuleTypeList(Optional ByVal sFlag As String = "") As XmlNodeList
      ' Maps a tree key to the Rule elements it shows. Empty or -1 gives all children, -2 the
      ' retrieval group, -3 the write-back group, and any other value the rules whose Type
      ' attribute equals it. For -3, a rule of type upd matches because its Type attribute holds
      ' that same number.
      If sFlag = "" OrElse sFlag = CStr(CESEnum_TN.NodAll) Then
         Return m_oRulesRoot.ChildNodes
      ElseIf sFlag = CStr(CESEnum_TN.NodGet) Then
         Return m_oRulesRoot.SelectNodes("//Rule[@Type='" & CESEnum_TN.NodGet & "' or @Type='" & Enum_RuleType.qry & "' or @Type='" & Enum_RuleType.ntyEmail & "' or @Type='" & Enum_RuleType.ntySms & "' or @Type='" & Enum_RuleType.ntyMobile & "' or @Type='" & Enum_RuleType.newWord & "']")
      ElseIf sFlag = CStr(CESEnum_TN.NodBack) Then
         Return m_oRulesRoot.SelectNodes("//Rule[@Type='" & CESEnum_TN.NodBack & "' or @Type='" & Enum_RuleType.upd & "' or @Type='" & Enum_RuleType.insdetail & "' or @Type='" & Enum_RuleType.ins & "' or @Type='" & Enum_RuleType.delDetail & "' or @Type='" & Enum_RuleType.newcase & "' or @Type='" & Enum_RuleType.delcase & "' or @Type='" & Enum_RuleType.insSysDT & "' or @Type='" & Enum_RuleType.newWordTemplate & "']")
      Else
         Return m_oRulesRoot.SelectNodes("//Rule[@Type='" & sFlag & "']")
      End If
   End Function

   ''' <summary>
   ''' Refills the grid with the rules for a tree key. Setting RowCount to 0 first drops the old
   ''' rows, then the new count creates one row per node before each row is filled. The search box
   ''' is reset before the rows change.
   ''' </summary>
   Private Sub FillGrid(Optional ByVal sFlag As String = "")

      Dim list As XmlNodeList
      Dim rowCount As Integer
      Dim xNode As Xml.XmlElement
      Dim rowIdx As Integer

      If m_oRulesRoot Is Nothing Then
         Exit Sub
      End If
      On Error GoTo ErrHandler

      ResetSearchBox()
      '填grd1
      '先设置一些列的数据
      list = GetRuleTypeList(sFlag)
      If list Is Nothing Then
         Exit Sub
      End If

      rowCount = list.Count
      Me.grd.RowCount = 0  '先清一下
      Me.grd.RowCount = rowCount
      If rowCount = 0 Then
         GoTo ExitHere
      End If

      With Me.grd

         For rowIdx = 0 To rowCount - 1
            xNode = list.Item(rowIdx)
            SetGrid1Row(rowIdx, xNode)
         Next rowIdx
      End With

ExitHere:

      xNode = Nothing
      list = Nothing
      Exit Sub
ErrHandler:
      EchoError(Err.Number, Err.Description, Me.Text)
      Resume ExitHere
   End Sub

   ''' <summary>
   ''' Writes one Rule element into grid row i. The hidden columns get the Id, description, type and
   ''' application order, which delete, edit, batch edit and OK read back.
   ''' </summary>
   Private Sub SetGrid1Row(ByVal i As Integer, ByRef oNode As Xml.XmlElement)
      With Me.grd
         .Text(i, CESEnum_GT.Name) = oNode.GetAttribute(LoadResString(3205, "Name"))
         .Text(i, CESEnum_GT.TypeName) = oNode.GetAttribute(LoadResString(3207, "Name"))
         .Text(i, CESEnum_GT.Action) = oNode.GetAttribute(LoadResString(3208, "Name"))
         .Text(i, CESEnum_GT.Task) = oNode.GetAttribute(LoadResString(3209, "Name"))

         '第5列放ID
         .Text(i, CESEnum_GT.Id) = oNode.GetAttribute("_Id")
         '第6列放Desc
         .Text(i, CESEnum_GT.Desc) = oNode.GetAttribute("_Desc")
         '第7列放RuleType
         .Text(i, CESEnum_GT.Type) = oNode.GetAttribute("_Type")
         '第8列放AppOrder
         .Text(i, CESEnum_GT.AppOrd) = oNode.GetAttribute("_AppOrder")
      End With
   End Sub


   ''' <summary>
   ''' Re-evaluates every button for the current tree node and grid row. With no selected node, nRT
   ''' stays 0. Edit and Delete need a current row with a name, the batch button follows the grid's
   ''' multi-select check mode, Add under the SMS or e-mail node follows whether that channel is on,
   ''' and OK mirrors m_bMove.
   ''' </summary>
   Private Sub CheckState()
      Dim nRT As Integer

      If Not Me.tv.SelectedNode Is Nothing Then
         nRT = CInt(Mid(tv.SelectedNode.Name, 2))
      End If
      CheckCmd()
      With Me.grd
         If Me.grd.RowCount > 0 Then
            cmdUpdateBatch.Visible = grd.ChkMultiSelect
            cmdUpd.Enabled = Not (.Text(.CurrentRowIndex, CESEnum_GT.Name) = "")
            cmdDel.Enabled = Not (.Text(.CurrentRowIndex, CESEnum_GT.Name) = "")
            ShowRuleDescription(txtRule, .Text(.CurrentRowIndex, CESEnum_GT.Desc))
         Else
            cmdUpdateBatch.Visible = False
            cmdUpd.Enabled = False
            cmdDel.Enabled = False
            Me.txtRule.Text = ""
         End If
         If nRT = Enum_RuleType.ntySms Then
            cmdAdd.Enabled = m_bSMSOpen
         ElseIf nRT = Enum_RuleType.ntyEmail Then
            cmdAdd.Enabled = m_bEmailOpen
         Else
            cmdAdd.Enabled = True
         End If
         cmdOk.Enabled = m_bMove
      End With
   End Sub

   ''' <summary>
   ''' Entry point. The record-type id, name and supported ids must be set before the form is shown,
   ''' because Load reads them. Modal use returns the result after closing. Otherwise the form is
   ''' shown modelessly, owned by the window whose handle AppInstance.ExcelAppHwnd gives, and the
   ''' current DialogResult is returned at once.
   ''' </summary>
   Public Function ShowAndReturn(ByVal rtId As String, ByVal rtName As String, ByVal supportsIds As String, Optional ByVal modal As Boolean = True) As Windows.Forms.DialogResult
      m_sRtId = rtId
      m_sRtName = rtName
      m_sSupportsIds = supportsIds
      If modal Then
         MyBase.ShowAndReturn()
         Return Me.DialogResult
      Else
         Me.Show(New WindowWrapper(CType(AppInstance.ExcelAppHwnd, IntPtr)))
      End If
      Return Me.DialogResult
   End Function

   ''' <summary>
   ''' Batch-edits the checked rules, which must all share one rule type; the first mismatch shows a
   ''' message and stops. The Ids are joined with "|" and passed to the batch dialog for that type.
   ''' </summary>
   Private Sub cmdUpdateBatch_Click(sender As System.Object, e As System.EventArgs) Handles cmdUpdateBatch.Click
      Try
          '1 判断都选中的是同一个分组，同一种规则
         Dim selectedRuleType As Integer = -1
         Dim ruleIds As String
         Dim i As Integer
         For i = 0 To grd.RowCount - 1
            If grd.Checked(i) Then
               If selectedRuleType = -1 Then
                  selectedRuleType = CInt(grd.Text(i, CESEnum_GT.Type))
               Else
                  If selectedRuleType <> grd.Text(i, CESEnum_GT.Type) Then
                     EchoMsg(LoadResString(10680, "必须选择同种规则"))
                     Exit Sub
                  End If
               End If
            End If
         Next
         '拼接所有ruleid
         ruleIds = ""
         For i = 0 To grd.RowCount - 1
            If grd.Checked(i) Then
               ruleIds = AppItemToList(grd.Text(i, CESEnum_GT.Id), ruleIds, "|", False)
            End If
         Next
         ' With no checked rows ruleIds stays empty, so the user is told and no dialog opens.
         If ruleIds = "" Then
            EchoMsg(LoadResString(10661, "您没有选中要批量修改的规则"))
            Exit Sub
         End If
         '根据规则类型调用不同的批量修改
         Select Case selectedRuleType
            Case Enum_RuleType.qry, Enum_RuleType.insdetail
               RuleQryBatchUpdate(ruleIds)
            Case Enum_RuleType.upd
               RuleUpd(ruleIds)
            Case Enum_RuleType.ins, Enum_RuleType.delDetail
               RuleInsDetail(ruleIds, selectedRuleType)
            Case Enum_RuleType.newcase, Enum_RuleType.delcase
               RuleNewCase(ruleIds, selectedRuleType)
            Case Enum_RuleType.ntySms, Enum_RuleType.ntyEmail, Enum_RuleType.insSysDT
               RuleInsSysDTBatch(ruleIds, selectedRuleType)
            Case Enum_RuleType.newWordTemplate
               RuleNewWord(ruleIds)
         End Select
      Catch ex As Exception
         ErrorControl.EchoError(ex)
      End Try
   End Sub

   '查询批量更新
   Private Sub RuleQryBatchUpdate(ByVal ruleIds As String)
      ' Each batch handler follows the same path: on OK it reloads the edited rules by Id,
      ' rewrites their XML nodes with SetNode_new, and refills the grid through RefreshGrid.
      Dim xDlg As frmDgn_RuleUpdBatch = New frmDgn_RuleUpdBatch()
      If xDlg.ShowAndReturn(ruleIds, m_bHasWf, m_oWfTasks) Then
         m_bSaveOccured = True
         'Refresh
         Dim xNode As Xml.XmlElement = Nothing
         Dim oRules As cRuleQrys = SimpleQry.GetRuleQrys(ruleIds)
         For Each oRule As cRuleQry In oRules
            xNode = m_oRulesRoot.SelectSingleNode("//Rule[@_Id='" & oRule.RuleId & "']")
            SetNode_new(xNode, oRule)
         Next
         RefreshGrid()
      End If
   End Sub

   '刷新
   Private Sub RefreshGrid()
      ' Refills the grid for the tree's current node, or with all rules when there is none, then
      ' recomputes ordering and button states.
      Dim sFlag As String = ""
      If tv.CurrentNode Is Nothing Then
         sFlag = ""
      Else
         sFlag = Mid(tv.CurrentNode.Name, 2)
      End If
      FillGrid(sFlag)
      CheckCanOrder()
      CheckState()
   End Sub

   '初始化更新(1个规则)
   Private Sub RuleUpd(ByVal ruleIds As String)
      ' On OK the updated rules are reloaded by Id, and their XML nodes and grid rows are
      ' refreshed like those of the other batch handlers.
      Dim xDlg As frmDgn_RuleUpd1Batch = New frmDgn_RuleUpd1Batch()
      If xDlg.ShowAndReturn(ruleIds, m_bHasWf, m_oWfTasks) = Windows.Forms.DialogResult.OK Then
         m_bSaveOccured = True
         'Refresh
         Dim xNode As Xml.XmlElement = Nothing
         Dim oRules As cRuleUpds = SimpleQry.GetRuleUpds(ruleIds)
         For Each oRule As cRuleUpd In oRules
            xNode = m_oRulesRoot.SelectSingleNode("//Rule[@_Id='" & oRule.RuleId & "']")
            SetNode_new(xNode, oRule)
         Next
         RefreshGrid()
      End If
   End Sub

   '插入删除明细批量更新
   Private Sub RuleInsDetail(ByVal ruleIds As String, ByVal ruleType As Enum_RuleType)
      Dim xDlg As frmDgn_RuleDetBatch = New frmDgn_RuleDetBatch()
      If xDlg.ShowAndReturn(ruleIds, m_bHasWf, m_oWfTasks, ruleType) = Windows.Forms.DialogResult.OK Then
         m_bSaveOccured = True
         'Refresh
         Dim xNode As Xml.XmlElement = Nothing
         ' Insert and delete-detail rules are reloaded through different queries, so the type
         ' decides which collection updates the XML.
         If ruleType = Enum_RuleType.delDetail Then
            '删除
            Dim oRules As cRuleDelDetails = SimpleQry.GetRuleDelDetails(ruleIds)
            For Each oRule As cRuleDelDetail In oRules
               xNode = m_oRulesRoot.SelectSingleNode("//Rule[@_Id='" & oRule.RuleId & "']")
               SetNode_new(xNode, oRule)
            Next
         ElseIf ruleType = Enum_RuleType.ins Then
            '插入
            Dim oRules As cRuleInsDetails = SimpleQry.GetRuleInsDetails(ruleIds)
            For Each oRule As cRuleInsDetail In oRules
               xNode = m_oRulesRoot.SelectSingleNode("//Rule[@_Id='" & oRule.RuleId & "']")
               SetNode_new(xNode, oRule)
            Next
         End If
         RefreshGrid()
      End If
   End Sub

   '生成/删除案卷批量更新
   Private Sub RuleNewCase(ByVal ruleIds As String, ByVal ruleType As Enum_RuleType)
      Dim xDlg As frmDgn_RuleCaseBatch = New frmDgn_RuleCaseBatch()
      If xDlg.ShowAndReturn(ruleIds, m_bHasWf, m_oWfTasks, ruleType) = Windows.Forms.DialogResult.OK Then
         m_bSaveOccured = True
         'Refresh
         Dim xNode As Xml.XmlElement = Nothing
         ' New-case and delete-case rules likewise load from separate queries chosen by the type.
         If ruleType = Enum_RuleType.newcase Then
            Dim oRules As cRuleNewCases = SimpleQry.GetRuleNewCases(ruleIds)
            For Each oRule As cRuleNewCase In oRules
               xNode = m_oRulesRoot.SelectSingleNode("//Rule[@_Id='" & oRule.RuleId & "']")
               SetNode_new(xNode, oRule)
            Next
         ElseIf ruleType = Enum_RuleType.delcase Then
            Dim oRules As cRuleDelCases = SimpleQry.GetRuleDelCases(ruleIds)
            For Each oRule As cRuleDelCase In oRules
               xNode = m_oRulesRoot.SelectSingleNode("//Rule[@_Id='" & oRule.RuleId & "']")
               SetNode_new(xNode, oRule)
            Next
         End If
         RefreshGrid()
      End If
   End Sub

   '发送短信，邮件，插入日期控件批量更新
   Private Sub RuleInsSysDTBatch(ByVal ruleIds As String, ByVal ruleType As Enum_RuleType)
      ' SMS, e-mail and date-insert rules share one batch dialog and one reload query, and the
      ' type is passed on to the dialog.
      Dim xDlg As frmDgn_RuleInsSysDTBatch = New frmDgn_RuleInsSysDTBatch()
      If xDlg.ShowAndReturn(ruleIds, m_bHasWf, m_oWfTasks, ruleType) = Windows.Forms.DialogResult.OK Then
         m_bSaveOccured = True
         'Refresh
         Dim xNode As Xml.XmlElement = Nothing
         Dim oRules As cRuleInsDTs = SimpleQry.GetRuleInsDTs(ruleIds)
         For Each oRule As cRuleInsDT In oRules
            xNode = m_oRulesRoot.SelectSingleNode("//Rule[@_Id='" & oRule.RuleId & "']")
            SetNode_new(xNode, oRule)
         Next
         RefreshGrid()
      End If
   End Sub

   '生成word文件的批量更新
   Private Sub RuleNewWord(ByVal ruleIds As String)
      ' Document-template rules follow the same reload-and-refresh path after OK.
      Dim xDlg As frmDgn_RuleNewWordBatch = New frmDgn_RuleNewWordBatch()
      If xDlg.ShowAndReturn(ruleIds, m_bHasWf, m_oWfTasks) = Windows.Forms.DialogResult.OK Then
         m_bSaveOccured = True

         Dim xNode As Xml.XmlElement = Nothing
         Dim oRules As cRuleNewWords = SimpleQry.GetRuleNewWords(ruleIds)
         For Each oRule As cRuleNewWord In oRules
            xNode = m_oRulesRoot.SelectSingleNode("//Rule[@_Id='" & oRule.RuleId & "']")
            SetNode_new(xNode, oRule)
         Next
         RefreshGrid()
      End If
   End Sub

End Class
