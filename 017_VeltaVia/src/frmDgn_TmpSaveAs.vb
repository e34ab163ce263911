Option Compare Text
Option Strict Off
Option Explicit On
Imports ESCore2.ESEnumeration
Imports ESCore3

''' <summary>
''' Wizard that saves an existing record template under a new number, name and class. Page 0 takes
''' the basics. Page 1 renames the tables, page 2 picks the rules and page 3 names the workflow.
''' Pages the options do not need are skipped by stepping two at a time.
''' </summary>
Public Class frmDgn_TmpSaveAs
	Inherits VeltaVia.BaseDialogForm

	Private Const cstMaxPage As Integer = 3
	Private Const cstPageHeight As Integer = 552
	Private Const cstPageWidth As Integer = 860


	Private Const cstBtnColor As Integer = &HFFFF00


	Const cstColOName As Integer = 1
	Const cstColName As Integer = 2
	Const cstColCreate As Integer = 3
	Const cstColDsName As Integer = 4

	Const cstName As Integer = 1
	Const cstType As Integer = 2
	Const cstAction As Integer = 3
	Const cstId As Integer = 4
	Const cstDesc As Integer = 5

	Const cstType0 As Integer = 6
	Const cstShift As Integer = 20
    ''' <summary>
    ''' True while the current page is the last one the options allow, and after a save;
    ''' ShowAndReturn reads it once the dialog closes.
    ''' </summary>
    Dim m_bOK As Boolean 'OK clicked?
    Dim m_sRtId As String
    Dim m_sOldRtId As String '老的模板id
    Dim m_bHasWorkflow As Boolean '老模板是否有工作流
    ''' <summary>
    ''' The number of pages to move, shared by Back and Next.
    ''' </summary>
    Dim m_iBackStep As Integer '向前的步数

    Dim m_oOldTmp As New cTmp '老的模板
    Dim m_oOldTabs As New ESRtTables '老的表定义
    Dim m_oTabs As New ESRtTables '新的表定义
    Dim m_oRttRepo As New ESRtTableRepo
    

    Dim m_oTmp As cTmp '新的模板
    Dim m_oRtRepo As New cTmpRepo


    Dim m_oRules As New cRules '老的规则
    Dim m_oRuleRepo As New cRuleBaseRepo


    Dim m_oESRules As New cRules


    Dim m_oOldWf As New cWorkflow
    Dim m_oWf As New cWorkflowRepo

    Dim m_oExp As New ClESRule.CESExpresstion

    ''' <summary>
    ''' The list of renamed tables built by SaveTables, consumed by every expression rewrite through
    ''' m_oExp.
    ''' </summary>
    Dim m_sReplaceTabs As String '替换的表

    '选择的记录分类
    Dim m_iClassIdSelected As Integer
    Dim m_sClassNameSelected As String

    '执行页面切换功能
    Dim m_iCurrentPage As Integer

    ''' <summary>
    ''' Rules and workflow are copied only together with the tables. On re-check the workflow option
    ''' returns only if the old template has one.
    ''' </summary>
    Private Sub chkTable_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkTable.CheckStateChanged

        '-------------------------------------------------
        '如果不拷贝表，就不拷贝规则和工作流
        '-------------------------------------------------
        If chkTable.Checked = False Then
            chkRule.Checked = False
            chkWorkFlow.Checked = False
            chkRule.Enabled = False
            chkWorkFlow.Enabled = False
        Else
            chkRule.Enabled = True
            chkWorkFlow.Enabled = m_bHasWorkflow
        End If

        WizardShowPage()
    End Sub


    '---------------------------
    '返回前一页
    '---------------------------
    Private Sub CmdBack_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBack.Click
        On Error GoTo ErrHandle
        m_iBackStep = 1
        ' Page 3 is reached from page 1 in one jump when rules are not copied, so Back must also
        ' jump two pages.
        If m_iCurrentPage = 3 And chkRule.Checked = False Then
            m_iBackStep = 2
        End If
        If m_iCurrentPage > 0 Then
            m_iCurrentPage = m_iCurrentPage - m_iBackStep
            WizardShowPage()
        End If
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub
    '-------------------------------------------------------
    '显示下一页
    '--------------------------------------------------------
    Private Sub cmdNext_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNext.Click
        On Error GoTo ErrHandle

        ' m_iBackStep is reused here as the forward step. If it stays 0 the current page is shown
        ' again.
        m_iBackStep = 0
        Select Case m_iCurrentPage
            Case 0
                '检查模板编号,名称的唯一性,并得到输入值
                Dim validState As Integer
                ' A positive result means the input was rejected. Code 4 points at the number and
                ' code 5 at the name; other codes only block the step.
                validState = TmpInputValidation(Me.txtRepNo.Text, Me.txtRepName.Text, False, "")
                If validState > 0 Then
                    Select Case validState
                        Case 4
                            Me.txtRepNo.Focus()
                        Case 5
                            Me.txtRepName.Focus()
                    End Select
                    Return
                End If

                ' ReplaceTable runs every time page 0 is left, so new names typed on page 1 are
                ' replaced by the proposals if the user goes back to page 0 and forward again.
                If chkTable.Checked = True Then
                    m_iBackStep = 1
                    ReplaceTable()
                End If

            Case 1

                If ValidTable() = False Then Exit Sub
                If chkRule.Checked = True Then
                    '-----------------------------------------
                    '如果不拷贝表，则不能拷贝规则,工作流
                    '-----------------------------------------
                    m_iBackStep = 1

                Else
                    ' Without rules the rule page is skipped. The workflow name is pre-filled with
                    ' the new template name each time page 3 is entered.
                    If chkWorkFlow.Checked = True Then
                        m_iBackStep = 2
                        txtProcName.Text = Me.txtRepName.Text
                    End If
                End If

            Case 2

                '-----------------------------------------
                '如果选择了工作流
                '-----------------------------------------
                If chkWorkFlow.Checked = True Then
                    m_iBackStep = 1
                    txtProcName.Text = Me.txtRepName.Text
                End If

        End Select
        m_iCurrentPage = m_iCurrentPage + m_iBackStep
        WizardShowPage()
        Exit Sub

ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)

    End Sub
    Private Function ValidTable() As Boolean
        On Error GoTo ErrHandle

        Dim strInvalidRow, O_strName, N_strName As String
        Dim i As Integer
        Dim iret As Microsoft.VisualBasic.MsgBoxResult
        Dim j, iRowCount As Integer
        Dim strDsName As String
        strInvalidRow = ""
        strDsName = ""

        iRowCount = Me.gridTab.RowCount
        For i = 1 To iRowCount

            O_strName = gridTab.Text(i - 1, cstColOName)
            ' The value returned by PureString is written back into the grid, so the later steps
            ' read the same text that was checked here.
            N_strName = PureString(gridTab.Text(i - 1, cstColName), "")
            gridTab.Text(i - 1, cstColName) = N_strName
            ' Rows with a data-source name keep their old name and skip every name check.
            If gridTab.Text(i - 1, cstColDsName) <> "" Then '不是一联二
                Continue For
            End If
            '缺省新名字同老名字不与其他的新名字重名
            If O_strName = N_strName Then
                If strInvalidRow = "" Then
                    strInvalidRow = CStr(i)
                Else
                    strInvalidRow = strInvalidRow & ResourceControl.LoadResString(StringTable.MSG_Dot_Space) & CStr(i)
                End If
            Else
                ' Each row is compared only with earlier rows, so a duplicate pair is reported
                ' once, at the later row.
                For j = 1 To i - 1
                    If N_strName = Me.gridTab.Text(j - 1, cstColName) Then
                        ' Err.Raise jumps to ErrHandle, which shows the message and returns False,
                        ' so the wizard stays on the page.
                        Err.Raise(-2147194293, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(StringTable.CliERR_IDS_TABNAME_DLU), i, N_strName, j))
                    End If
                Next j
                '名称规则
                If Not Valid_TableName(N_strName, strDsName) Then
                    Me.gridTab.SelectedRow(i - 1)
                    Err.Raise(-2147194286, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(StringTable.CliERR_IDS_TABNAME_F), i, N_strName) & strDsName)
                End If
                If SimpleQry.CheckDtExists(N_strName) Then
                    Me.gridTab.SelectedRow(i - 1)
                    Err.Raise(-2147194285, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(StringTable.CliERR_IDS_TABNAME_EXISTS), i, N_strName))
                    Return False
                End If
            End If

        Next

        If strInvalidRow <> "" Then

            ' OK accepts reusing the old names and lets the wizard continue; Cancel keeps the user
            ' on the table page.
            iret = MsgBox(ErrorControl.GetErrMsg(ResourceControl.LoadResString(CStr(27220)), strInvalidRow) & ResourceControl.LoadResString(StringTable.CliMSG_Sure_Continue) & ResourceControl.LoadResString(StringTable.OptionOkCancelCommand), MsgBoxStyle.OkCancel, ResourceControl.LoadResString(StringTable.CliMSG_IDANIL_CONFIRM))
            If iret = MsgBoxResult.Ok Then
                ValidTable = True
            Else
                ValidTable = False
            End If
            Exit Function
        End If
        ValidTable = True
        Exit Function
ErrHandle:
        ValidTable = False
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Function

    '-----------------------------------------------
    '完成按钮，保存模板，表，规则，流程
    '-----------------------------------------------
    Private Sub CmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        On Error GoTo ErrHandle
        Dim H_Msg, SCap_Msg As String
        SCap_Msg = ResourceControl.LoadResString(StringTable.ServerName_cEform) '系统名称
        ' Before the last page the OK button only offers to cancel, after a confirmation.
        If Not m_bOK Then
            H_Msg = ResourceControl.LoadResString(StringTable.MSG_OO_Cancel)
            If MsgBox(H_Msg, MsgBoxStyle.Question + MsgBoxStyle.YesNo, SCap_Msg) = MsgBoxResult.Yes Then
                m_bOK = False
                Me.Close()
            End If
            Exit Sub
        End If

        ' Finish can be pressed on page 1 without passing through Next, so the table names are
        ' checked here too.
        If m_iCurrentPage = 1 Then
            If Not ValidTable() Then
                Exit Sub
            End If
        End If

        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        '执行保存功能
        SaveRpt()
        If Not m_bOK Then
        Else
            H_Msg = ResourceControl.LoadResString(StringTable.MSG_TF_RUN_SUCCESS)
            ErrorControl.EchoMsg(H_Msg)
            Me.Close()
            Exit Sub
        End If
ErrExit:
        Me.Cursor = System.Windows.Forms.Cursors.Arrow
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ErrExit
    End Sub

    Private Sub frmDgn_TmpSaveAs_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrHandle
        Me.Label2.Text = ResourceControl.LoadResString(CStr(Me.Label2.Tag)) ''待保存的表名
        m_bOK = False
        m_bHasWorkflow = False

        ' The designer places the pages apart. They are stacked on page 0's bounds so that
        ' WizardShowPage only needs to toggle Visible.
        picPage0.SetBounds(0, 0, picPage0.Width, picPage0.Height)
        picPage0.BorderStyle = System.Windows.Forms.BorderStyle.None
        picPage1.SetBounds(picPage0.Left, picPage0.Top, picPage0.Width, picPage0.Height)
        picPage1.BorderStyle = System.Windows.Forms.BorderStyle.None
        picPage2.SetBounds(picPage0.Left, picPage0.Top, picPage0.Width, picPage0.Height)
        picPage2.BorderStyle = System.Windows.Forms.BorderStyle.None
        picPage3.SetBounds(picPage0.Left, picPage0.Top, picPage0.Width, picPage0.Height)
        picPage3.BorderStyle = System.Windows.Forms.BorderStyle.None


        m_iCurrentPage = 0

        ' m_oOldTmp was loaded in ShowAndReturn before ShowDialog, so the old template's class is
        ' the default.
        Me.txtTmpClass.Text = m_oOldTmp.ClassFullName
        m_iClassIdSelected = m_oOldTmp.ClassId
        m_sClassNameSelected = m_oOldTmp.ClassFullName
        ' The text of cmdOK and the state of the buttons depend on chkTable, chkRule and
        ' chkWorkFlow, so this call must be repeated whenever those change.
        WizardShowPage()
        '-------------------------------
        '初始化表定义
        '-------------------------------
        Call InitTable()


        '-------------------------------
        '初始化工作流
        '-------------------------------
        Call InitWF()
        ' Must follow InitWF, which is what sets m_bHasWorkflow.
        Me.chkWorkFlow.Enabled = m_bHasWorkflow
        If m_bHasWorkflow Then
            Me.chkWorkFlow.Checked = True
        Else
            Me.chkWorkFlow.Checked = False
        End If
        '-------------------------------
        '初始化规则
        '-------------------------------
        Call InitRule()
ErrExit:
        Exit Sub
ErrHandle:
        ' If loading fails, Back and Next are disabled so that the wizard cannot go on with
        ' partial data; only cancel stays available.
        cmdBack.Enabled = False
        cmdNext.Enabled = False
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ErrExit
    End Sub
    '----------------------------------------------------------------------------
    '设置向导页
    '-----------------------------------------------------------------------------
    Private Sub WizardShowPage()
        On Error GoTo ErrHandle
        picPage0.Visible = False
        picPage1.Visible = False
        picPage2.Visible = False
        picPage3.Visible = False
        Select Case m_iCurrentPage
            Case 0
                picPage0.Visible = True
            Case 1
                picPage1.Visible = True
            Case 2
                picPage2.Visible = True
            Case 3
                picPage3.Visible = True
        End Select
        Me.Text = ErrorControl.GetErrMsg(ResourceControl.LoadResString(StringTable.MSG_XX_OF_XX_STEPS), m_iCurrentPage + 1) '步骤头
        '按钮默认设置
        If (m_iCurrentPage = 3) Or (m_iCurrentPage = 0 And chkTable.Checked = False) Or (m_iCurrentPage = 1 And chkRule.Checked = False And chkWorkFlow.Checked = False) Or (m_iCurrentPage = 2 And chkWorkFlow.Checked = False) Then
            'NORMAL
            m_bOK = True
            ' m_bOK here means the current page is the last one the checked options lead to. That
            ' is page 3, page 0 without a table copy, page 1 with neither rules nor workflow, or
            ' page 2 without a workflow.
            Me.cmdOK.Text = ResourceControl.LoadResString(StringTable.MSG_TF_FINISHING)

        Else
            m_bOK = False
            cmdOK.Text = ResourceControl.LoadResString(StringTable.MSG_OO_OK)

        End If

        cmdBack.Enabled = (m_iCurrentPage > 0)
        ' Next is offered only while a later page exists; on the last page the OK button turns
        ' into Finish.
        cmdNext.Enabled = Not m_bOK
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)

    End Sub
    '-------------------------
    '通过替换保存表
    '--------------------------
    Private Sub ReplaceTable()
        Dim iRowCount As Integer
        Dim i As Integer
        iRowCount = Me.gridTab.RowCount
        Dim strName As String
        Dim strNew As String


        For i = 1 To iRowCount
            strName = gridTab.Text(i - 1, cstColOName)
            If gridTab.Text(i - 1, cstColDsName) = "" Then
                ' This is a case-insensitive replacement of every occurrence of the old template
                ' name. For example, with the old name Order and the new name Sale, the table
                ' OrderLines is proposed as SaleLines.
                strNew = Replace(strName, m_oOldTmp.RtName, txtRepName.Text, 1, -1, CompareMethod.Text)
                If strName = strNew Then
                    ' When the old template name does not occur in the table name, the proposal is
                    ' the new template name, the MSG_Dot_Space text and the 1-based row number.
                    strNew = txtRepName.Text & ResourceControl.LoadResString(StringTable.MSG_Dot_Space) & CStr(i)
                End If
            Else
                strNew = strName
            End If
            gridTab.Text(i - 1, cstColName) = strNew
        Next

    End Sub
    '----------------------------
    '初始化表定义
    '----------------------------
    Private Sub InitTable()
        On Error GoTo ErrHandle

        Dim i As Integer
        Dim l_iRowCount As Integer
        Dim l_otab As ESRtTable

        Call InitGrid()
        m_oRttRepo.Connect(g_newConnState, "", "")
        m_oOldTabs = m_oRttRepo.GetAll(m_sOldRtId, True, False, True)
        If m_oOldTabs Is Nothing Then
            ErrorControl.EchoError(m_oRttRepo.ErrNumber, m_oRttRepo.ErrDescription, "", True, 0)
            Exit Sub
        End If

        l_iRowCount = m_oOldTabs.Count
        Me.gridTab.RowCount = l_iRowCount
        For i = 0 To l_iRowCount - 1
            l_otab = m_oOldTabs.Item(i)
            ' The values follow the AddCol order in InitGrid: old name, new name (empty until
            ' ReplaceTable), created flag as 1/0, and data-source name.
            gridTab.SetRow(i, l_otab.Name, "", IIf(l_otab.Created, 1, 0), l_otab.DsName(False))
        Next

ErrExit:
        l_otab = Nothing
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ErrExit
    End Sub
    '----------------------------------
    '初始化网格
    '-----------------------------------
    Private Sub InitGrid()

        With Me.gridTab
            .ClearCols()

            ' The cstColOName..cstColDsName constants must stay in step with the order of these
            ' AddCol calls.
            .AddCol(ResourceControl.LoadResString(StringTable.Tmp_OldTabName), 160, Ocx11.MyGrid.CESEnum_GridColEditStyle.CESGC_ETReadOnly, Ocx11.MyGrid.CESEnum_GridColDataType.CESGD_DTString, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString(StringTable.Tmp_NewTabName), 160, Ocx11.MyGrid.CESEnum_GridColEditStyle.CESGC_ETEdit, Ocx11.MyGrid.CESEnum_GridColDataType.CESGD_DTString, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString(StringTable.Tmp_IsNew), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.CESGC_ETCheck, Ocx11.MyGrid.CESEnum_GridColDataType.CESGD_DTString, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
            ' Width 0 hides the column, but ValidTable and ReplaceTable still read it.
            .AddCol(ResourceControl.LoadResString(StringTable.FLD_DSNAME), 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.CESGC_ETReadOnly, Ocx11.MyGrid.CESEnum_GridColDataType.CESGD_DTString, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
        End With
    End Sub
    '---------------------------------------------------------------------
    '初始化规则
    '---------------------------------------------------------------------
    Private Sub InitRule()
        '--------------------------------
        '初始化网格
        '--------------------------------
        Dim i As Integer
        Dim l_iRowCount As Integer
        Dim l_oRuleSearcher As CESType_FilterRule
        With Me.grdRules
            .ClearCols()
            .AddCol(ResourceControl.LoadResString(StringTable.Bitem_Cap_RuleName), 120, Ocx11.MyGrid.CESEnum_GridColEditStyle.CESGC_ETReadOnly, Ocx11.MyGrid.CESEnum_GridColDataType.CESGD_DTString, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString(StringTable.Bitem_Cap_RuleType), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.CESGC_ETReadOnly, Ocx11.MyGrid.CESEnum_GridColDataType.CESGD_DTString, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString(StringTable.Cap_Rule_Use), 150, Ocx11.MyGrid.CESEnum_GridColEditStyle.CESGC_ETReadOnly, Ocx11.MyGrid.CESEnum_GridColDataType.CESGD_DTString, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
            ' Hidden RuleId column; SaveRules reads it through cstId to drop the unchecked rules.
            .AddCol("RuleId", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.CESGC_ETReadOnly, Ocx11.MyGrid.CESEnum_GridColDataType.CESGD_DTString, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)

        End With


        '-------------------------------
        '初始化记录类型的规则
        '-------------------------------
        m_oRuleRepo.Connect(g_newConnState, "", "")
        l_oRuleSearcher = New CESType_FilterRule
        With l_oRuleSearcher
            .SuperRuleType = CustRuleType.RULE_ALL_CUST
            .rtIds = m_sOldRtId
        End With


        ' InitRule has no error handler of its own, so an error here reaches the Load handler.
        m_oRules = m_oRuleRepo.GetAll(l_oRuleSearcher)
        If m_oRules Is Nothing Then
            ErrorControl.EchoError(m_oRuleRepo.ErrNumber, "", m_oRuleRepo.ErrDescription, True, 0)
            Exit Sub
        End If

        ' A template without rules leaves the rule option unchecked and disabled. Otherwise every
        ' rule starts checked.
        If m_oRules.Count = 0 Then
            Me.chkRule.Checked = False
            Me.chkRule.Enabled = False
        Else
            '将规则保存到网格上
            chkRule.Checked = True
            l_iRowCount = m_oRules.Count
            With grdRules
                .RowCount = l_iRowCount
                For i = 0 To l_iRowCount - 1
                    '规则名称、规则类型、操作符、规则Id
                    .SetRow(i, m_oRules.Item(i).RuleName, ResourceControl.LoadResString(StringTable.Rule_RuleType_Begin + m_oRules.Item(i).RuleType), GetOpDisp(m_oRules.Item(i).Op), m_oRules.Item(i).RuleId)
                    .Checked(i) = True
                Next
            End With
        End If
    End Sub
    '----------------------------------------------------------------              ----
    '初始化工作流
    '----------------------------------------------------------------              ----
    Private Sub InitWF()
        On Error GoTo ErrHandle

        txtProcName.Text = ""
        txtProcDesc.Text = ""
        '-------------------------------
        '初始化工作流
        '-------------------------------
        m_oWf.Connect(g_newConnState, "", "")
        m_oOldWf = m_oWf.GetOne(m_sOldRtId, False, True, False)
        If m_oWf.ErrNumber <> 0 Then
            Err.Raise(m_oWf.ErrNumber, , m_oWf.ErrDescription)
        End If
        ' PId 0 means the old template has no workflow.
        If m_oOldWf.PId <> 0 Then
            m_bHasWorkflow = True
            txtProcName.Text = m_oOldWf.PName
            txtProcDesc.Text = m_oOldWf.PDesc
        End If
        Exit Sub
ErrHandle:
        ' After an error m_bHasWorkflow stays False, so the workflow option is disabled.
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub
    '--------------------------------------------------------------------
    '保存记录类型
    '--------------------------------------------------------------------
    Private Sub SaveRpt()
        On Error GoTo ErrHandle

        Dim i As Integer


        Dim oXmlDoc As New System.Xml.XmlDocument
        ' With no resolver, LoadXml does not fetch external DTDs or entities.
        oXmlDoc.XmlResolver = Nothing

        Dim oRtNode As System.Xml.XmlElement : oRtNode = Nothing


        Dim oESOldAcl As cBOAcl
        Dim oESOldAci As cBOAci

        Dim oODAci As cBODesignAci
        Dim oODAcl As cBODesignAcl

        oESOldAcl = New cBOAcl '旧的Acl的Aci
        '将表定义，规则，工作流保存成XML
        m_oTmp = New cTmp

        Call m_oRtRepo.Connect(g_newConnState, "", "")
        '将模板转换成XML
        Dim sOldRtXml As String = m_oOldTmp.ToXml(g_newConnState.loginInfo.workDir)
        Call oXmlDoc.LoadXml(sOldRtXml)
        oRtNode = oXmlDoc.DocumentElement
        If oRtNode Is Nothing Then
            oRtNode = oXmlDoc.CreateElement("Tmp")
        End If

        Dim sNewRepNo As String = Trim(Me.txtRepNo.Text)
        Dim sNewRepName As String = Trim(Me.txtRepName.Text)

        '检查编号合法性
        If sNewRepNo = "" Then
            Err.Raise(-2147184797, , ResourceControl.LoadResString(StringTable.CliERR_IDS_NOTEMPLATENO))
        End If
        ' This matches the MaxLength of 49 on both text boxes.
        If Len(sNewRepNo) > 49 Then
            Err.Raise(-2147184792, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(StringTable.CliERR_IDS_TEMPNO_LEN), 50))
        End If

        '检查名字合法性
        If sNewRepName = "" Then
            Err.Raise(-2147184796, , ResourceControl.LoadResString(CStr(36708)))
        End If
        If Len(sNewRepName) > 49 Then
            Err.Raise(-2147184791, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(StringTable.CliERR_IDS_TEMPNAME_LEN), 50))
        End If

        '检查唯一性
        Dim sJugeErrText As String = ""
        If Not Me.m_oRtRepo.IsUnique(Me.m_oTmp, Trim(Me.txtRepName.Text), Trim(Me.txtRepNo.Text), "") Then
            ErrorControl.EchoMsg(sJugeErrText, True)
        End If

        Call oRtNode.SetAttribute("RtName", PubFunc.ClearSpecChar(txtRepName.Text))
        Call oRtNode.SetAttribute("RtNo", PubFunc.ClearSpecChar(txtRepNo.Text))

        Call oRtNode.SetAttribute("ClassId", CStr(m_iClassIdSelected))
        Call oRtNode.SetAttribute("ClassNamePath", m_sClassNameSelected)
        '先保存xml, 取表单
        If Not m_oRtRepo.FromSXml(oRtNode.OuterXml, g_newConnState.loginInfo.workDir, m_oTmp) Then
            Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
        End If
        m_sRtId = m_oTmp.RtId

        '设置设计者
        oODAcl = m_oOldTmp.DesignAcl
        ' The first designer of the new template is added to the old template's designer list
        ' unless a designer with that name is already there. The merged list is then saved for the
        ' new template.
        oODAci = m_oTmp.DesignAcl.Item(0)
        If Not oODAcl.ContainsKey(oODAci.DesignerName) Then
            oODAcl.Add(oODAci)
        End If
        m_oTmp.DesignAcl = oODAcl

        If Not m_oRtRepo.SetDesigners(m_oTmp) Then
            Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
        End If


        If Not m_oRtRepo.GetSheets(m_oOldTmp) Then
            Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
        End If
        Dim sSheets As String = m_oOldTmp.Sheets.ToXml(False)

        Dim sTmpFile As String = ""
        Dim sOrgFileName As String = ""
        ' The template file and the sheet list are read from the old template's id and saved under
        ' the new id.
        If Not m_oRtRepo.GetTmpFile(m_oOldTmp.RtId, sTmpFile, sOrgFileName, m_oTmp.FileFormat, True) Then
            Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
        End If
        If Not m_oRtRepo.SaveFile(m_sRtId, sTmpFile, sSheets, m_oTmp.FileFormat) Then
            Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
        End If

        ' SaveTables must run before the ACL copy, the lock expression and SaveRules. It rebuilds
        ' m_sReplaceTabs and rewrites the field ids held in m_oOldTmp.Acl, and the loop below
        ' copies that ACL into the new template. Without a table copy m_sReplaceTabs stays empty
        ' and no expression is rewritten.
        If Me.chkTable.Checked = True Then
            '保存表定义
            Call SaveTables()
        End If
        For i = 0 To m_oOldTmp.Acl.Count - 1
            oESOldAci = m_oOldTmp.Acl.Item(i)
            ' Each ACI is reused from the old template with AuthId reset to 0.
            oESOldAci.AuthId = 0
            If (m_sReplaceTabs <> "" And oESOldAci.AdvRead.ExpDesc <> "") Then
                oESOldAci.AdvRead.ExpDesc = m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", oESOldAci.AdvRead.ExpDesc)
                ' ExpSpec is emptied whenever ExpDesc is rewritten, so only the rewritten text
                ' carries over.
                oESOldAci.AdvRead.ExpSpec = ""
            End If
            oESOldAcl.Add(oESOldAci)
        Next
        m_oTmp.Acl = oESOldAcl
        If Not m_oRtRepo.SetAcl(m_oTmp) Then
            Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
        End If


        '锁定表达式
        If m_sReplaceTabs <> "" Then

            ' Lock settings are saved again only when tables were renamed. Otherwise the values in
            ' the XML passed to FromSXml stand as they are.
            Dim sExp As String = oRtNode.GetAttribute("LockExpText")
            If sExp <> "" Then
                sExp = m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", sExp)
                m_oTmp.LockExpText = sExp
                m_oTmp.IfLockByExp = CBool(oRtNode.GetAttribute("IfLockByExp"))
                m_oTmp.LockDts = oRtNode.GetAttribute("LockDts")
                If Not m_oRtRepo.UpdateProp(m_oTmp, False, False) Then
                    Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
                End If
            End If


        End If

        If Me.chkRule.Checked = True Then
            '保存规则
            Call SaveRules()
        End If

        ' The workflow is saved only when the old template has one and the option is still
        ' checked.
        If m_bHasWorkflow And Me.chkWorkFlow.Checked Then
            '保存流程
            Call SaveProcess()
        End If

        ' ShowAndReturn reports OK based on this flag.
        m_bOK = True

ErrExit:
        oXmlDoc = Nothing
        oRtNode = Nothing


        oODAcl = Nothing

        oESOldAcl = Nothing
        oESOldAci = Nothing

        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ErrExit
    End Sub
    Private Function SaveProcess() As Boolean
        Dim oProcessNode As System.Xml.XmlElement
        Dim sOldPrc As String = ""
        Dim odoc As New System.Xml.XmlDocument
        odoc.XmlResolver = Nothing
        On Error GoTo ErrHandle

        '将流程定义取回来
        If Not m_oOldWf.ToXml(sOldPrc) Then
            Err.Raise(m_oOldWf.ErrNumber, , m_oOldWf.ErrDescription)
        End If

        If sOldPrc <> "" Then
            odoc.LoadXml(sOldPrc)
            oProcessNode = odoc.DocumentElement
        Else
            ' When the old process XML is empty, an empty Process element carries only the new
            ' name and description.
            oProcessNode = odoc.CreateElement("Process")
        End If
        With oProcessNode
            .SetAttribute("PrcName", Me.txtProcName.Text)
            .SetAttribute("PrcDesc", Me.txtProcDesc.Text)
        End With
        '将流程中的表达式中表名换成新的表名
        ReplaceProcess(oProcessNode)

        ' ReplaceProcess edits oProcessNode in place, so OuterXml here already holds the new table
        ' names.
        If Not m_oWf.FromSXml(oProcessNode.OuterXml, m_sRtId, True) Then
            Err.Raise(m_oWf.ErrNumber, , m_oWf.ErrDescription)
        End If
ErrExit:
        odoc = Nothing
        oProcessNode = Nothing
        Exit Function
ErrHandle:
        ErrorControl.EchoError(Err.Number, ResourceControl.LoadResString(StringTable.MSG_Error_In_Process) & Err.Description & ResourceControl.LoadResString(StringTable.MSG_Do_Not_Save_Process), "", True, 0)
        Resume ErrExit
    End Function
    '-----------------------------------------------------------------------------------------
    '替换流程中表达式中的表名
    '-----------------------------------------------------------------------------------------
    Private Sub ReplaceProcess(ByRef node As System.Xml.XmlElement)
        Dim sOName, sNName, sElement As String
        Dim iRow As Integer
        Dim strDTValue, strDFValue, strCondName As String
        Dim strSplitFirstArrary() As String
        Dim strSplitSecordArrary() As String
        Dim strSplit() As String = Nothing
        Dim iCount As Integer
        Dim iDfRow As Integer

        Dim oRoot As System.Xml.XmlElement
        ' Every child of Node must have Filter/FilterDTDF, ActionSubject, ModifySubject,
        ' CreateSubject and ToNodes. If one is missing, an error is raised that SaveProcess
        ' reports, and the workflow is not saved.
        oRoot = node.SelectSingleNode("Node")
        Dim oToActRoot As System.Xml.XmlElement '弹出动作
        oToActRoot = node.SelectSingleNode("NodeMsgs")
        Dim oToActItem As System.Xml.XmlElement
        Dim oRule, onodethTable, oFilter, nDF, nodeActionSubject, nDT As System.Xml.XmlElement
        Dim Oue, D1, Ocreate, D3, Oth, D5 As System.Xml.XmlElement

        If Not oToActRoot Is Nothing Then
            If oToActRoot.HasChildNodes Then
                For Each oToActItem In oToActRoot.ChildNodes
                    If CBool(oToActItem.GetAttribute("LockByExp")) Then
                        sElement = oToActItem.GetAttribute("LockExp")
                        '替换表达式中的表名
                        If m_sReplaceTabs <> "" Then
                            sElement = m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", sElement)
                            oToActItem.SetAttribute("LockExp", sElement)
                        End If
                    End If
                Next
            End If
        End If


        If Not oRoot Is Nothing Then
            If oRoot.HasChildNodes Then
                For Each oRule In oRoot.ChildNodes

                    '更换流程中的表达式或者过滤文本中的表名
                    onodethTable = oRule.SelectSingleNode("Filter")
                    oFilter = onodethTable.SelectSingleNode("FilterDTDF")

                    For Each nDF In oFilter.ChildNodes
                        ' Only filter items with DFDT equal to 2 carry table references in
                        ' DFVALUE.
                        If CDbl(nDF.GetAttribute("DFDT")) = 2 Then
                            strDTValue = ""
                            strDFValue = ""
                            strDTValue = nDF.GetAttribute("DFVALUE")
                            If strDTValue <> "" Then
                                ' DFVALUE is a list joined by ES_ESCAPE_COMMA, and each item is
                                ' "table<ES_SET_SPLITER>rest". Only the table part is renamed.
                                strSplitFirstArrary = Split(strDTValue, ES_ESCAPE_COMMA, , CompareMethod.Text)
                                For iCount = 0 To UBound(strSplitFirstArrary)
                                    strSplitSecordArrary = Split(strSplitFirstArrary(iCount), ES_SET_SPLITER, , CompareMethod.Text)
                                    iDfRow = Me.gridTab.FindRow(cstColOName, strSplitSecordArrary(0), 0)
                                    If iDfRow >= 0 Then
                                        sOName = gridTab.Text(iDfRow, cstColOName)
                                        sNName = PubFunc.ClearSpecChar(gridTab.Text(iDfRow, cstColName))
                                        If sOName <> sNName Then
                                            strSplitFirstArrary(iCount) = sNName & ES_SET_SPLITER & strSplitSecordArrary(1)
                                        End If

                                        Call PubFunc.AppItemToList(strSplitFirstArrary(iCount), strDFValue, ES_ESCAPE_COMMA, False)
                                    End If
                                Next
                                nDF.SetAttribute("DFVALUE", strDFValue)
                            End If
                        End If
                    Next

                    '动作主体节点
                    nodeActionSubject = oRule.SelectSingleNode("ActionSubject")
                    For Each nDT In nodeActionSubject.ChildNodes
                        sOName = nDT.GetAttribute("DTTable")
                        iRow = Me.gridTab.FindRow(cstColOName, sOName, 0)
                        If iRow >= 0 Then
                            sOName = gridTab.Text(iRow, cstColOName)
                            sNName = PubFunc.ClearSpecChar(gridTab.Text(iRow, cstColName))
                            If sOName <> sNName Then
                                nDT.SetAttribute("DTTable", sNName)
                            End If
                        End If
                        sElement = nDT.GetAttribute("DTFilterExp")
                        If sElement <> "" And m_sReplaceTabs <> "" Then
                            sElement = m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", sElement)
                            nDT.SetAttribute("DTFilterExp", sElement)
                        End If
                    Next

                    '修改主体节点
                    Oue = oRule.SelectSingleNode("ModifySubject")
                    ' DDName is "table<ES_SET_SPLITER>field"; only the table part is swapped.
                    For Each D1 In Oue.ChildNodes
                        strCondName = D1.GetAttribute("DDName")
                        strSplit = Split(strCondName, ES_SET_SPLITER, , CompareMethod.Text)
                        sOName = strSplit(0)
                        iRow = Me.gridTab.FindRow(cstColOName, sOName, 0)
                        If iRow >= 0 Then
                            sOName = gridTab.Text(iRow, cstColOName)
                            sNName = PubFunc.ClearSpecChar(gridTab.Text(iRow, cstColName))
                            If sOName <> sNName Then
                                strCondName = sNName & ES_SET_SPLITER & strSplit(1)
                                D1.SetAttribute("DDName", strCondName)
                            End If
                        End If
                    Next

                    '创建记录节点
                    Ocreate = oRule.SelectSingleNode("CreateSubject")
                    For Each D3 In Ocreate.ChildNodes
                        sOName = D3.GetAttribute("DTName")
                        iRow = Me.gridTab.FindRow(cstColOName, sOName, 0)
                        If iRow >= 0 Then
                            sOName = gridTab.Text(iRow, cstColOName)
                            sNName = PubFunc.ClearSpecChar(gridTab.Text(iRow, cstColName))
                            If sOName <> sNName Then
                                D3.SetAttribute("DTName", sNName)
                            End If
                        End If
                    Next

                    Oth = oRule.SelectSingleNode("ToNodes")
                    For Each D5 In Oth.ChildNodes
                        strCondName = D5.GetAttribute("ToName")
                        sOName = D5.GetAttribute("ToTable")
                        iRow = Me.gridTab.FindRow(cstColOName, sOName, 0)
                        If iRow >= 0 Then
                            sOName = gridTab.Text(iRow, cstColOName)
                            sNName = PubFunc.ClearSpecChar(gridTab.Text(iRow, cstColName))
                            If sOName <> sNName Then
                                ' The old table name is replaced as a substring of ToName,
                                ' case-insensitively, wherever it occurs.
                                D5.SetAttribute("ToName", Replace(strCondName, sOName, sNName, 1, -1, CompareMethod.Text))
                            End If
                        End If
                    Next
                Next
            End If
        End If

        oRoot = Nothing
        oRule = Nothing
        oToActRoot = Nothing
        oToActItem = Nothing
        onodethTable = Nothing
        oFilter = Nothing
        nDF = Nothing
        nodeActionSubject = Nothing
        nDT = Nothing
        Oue = Nothing
        D1 = Nothing
        Ocreate = Nothing
        D3 = Nothing
        Oth = Nothing
        D5 = Nothing
    End Sub
    '-----------------------------------------------------------------------------------------
    '替换规则中的表名
    '-----------------------------------------------------------------------------------------
    Private Sub ReplaceRules(ByRef node As System.Xml.XmlElement)
        Dim sOName, sNName, sElement As String
        Dim strSplitFirstArrary() As String
        Dim strSplit() As String
        Dim iCount As Integer
        If Not node.HasChildNodes Then Exit Sub

        Dim iRows As Integer
        Dim iRuleType As Enum_RuleType
        iRows = Me.gridTab.RowCount
        ' With no tables in the grid the rules are saved unchanged.
        If iRows = 0 Then Exit Sub
        Dim oXml As New System.Xml.XmlDocument
        oXml.XmlResolver = Nothing
        Dim oRules As System.Xml.XmlElement
        Dim oRule As System.Xml.XmlElement
        Dim ofld As System.Xml.XmlElement
        Dim onodethTable As System.Xml.XmlElement
        Dim oTODf As System.Xml.XmlElement
        strSplit = Nothing
        For Each oRule In node.ChildNodes
            ' The RuleType attribute must hold the numeric enum value; it is converted implicitly
            ' under Option Strict Off.
            iRuleType = oRule.GetAttribute("RuleType")
            '更换流程中的表达式或者过滤文本中的表名

            sElement = oRule.GetAttribute("Exp")
            If sElement <> "" And m_sReplaceTabs <> "" Then '是使用动词自动生成的
                sElement = m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", sElement)
                oRule.SetAttribute("Exp", sElement)
            End If

            If iRuleType = Enum_RuleType.RT_ConField Or iRuleType = Enum_RuleType.RT_ModifyRecord Then
            ElseIf (iRuleType = Enum_RuleType.RT_ToAct) OrElse (iRuleType = Enum_RuleType.RT_OpenLinkForm) OrElse (iRuleType = Enum_RuleType.RT_OpenWill) OrElse _
                (iRuleType = Enum_RuleType.RT_Br) OrElse (iRuleType = Enum_RuleType.RT_SetConfig) OrElse (iRuleType = Enum_RuleType.RT_CreateOtherRecord) Then 'select tables
                onodethTable = oRule.SelectSingleNode("DtNameGroup")
                For Each ofld In onodethTable.ChildNodes
                    sElement = ofld.GetAttribute("DTTable")

                    If sElement <> "" Then
                        If m_sReplaceTabs <> "" Then
                            sElement = m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", sElement)
                            ofld.SetAttribute("DTTable", sElement)
                        End If
                    End If


                Next


                '更换过滤中的表或字段
                If iRuleType = Enum_RuleType.RT_Br Then
                    sElement = oRule.GetAttribute("DestTable")
                    If sElement <> "" And m_sReplaceTabs <> "" Then
                        sElement = m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", sElement)
                        oRule.SetAttribute("DestTable", sElement)
                    End If
                End If

                If iRuleType = Enum_RuleType.RT_SetConfig Then 'set config

                    sElement = oRule.GetAttribute("DestTable")
                    If sElement <> "" Then


                        iRows = Me.gridTab.FindRow(cstColOName, sElement, 0)
                        sOName = gridTab.Text(iRows, cstColOName)
                        sNName = PubFunc.ClearSpecChar(gridTab.Text(iRows, cstColName))
                        If sOName <> sNName Then
                            oRule.SetAttribute("DestTable", sNName)
                        End If

                    End If
                End If

                '截取
            Else
                sElement = oRule.GetAttribute("SrcTable")
                If sElement <> "" And m_sReplaceTabs <> "" Then
                    sElement = m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", sElement)
                    oRule.SetAttribute("SrcTable", sElement)
                End If
                onodethTable = oRule.SelectSingleNode("Field")
                sElement = onodethTable.GetAttribute("FieldUseName")
                iRows = Me.gridTab.FindRow(cstColOName, sElement, 0)

                sOName = gridTab.Text(iRows, cstColOName)
                sNName = PubFunc.ClearSpecChar(gridTab.Text(iRows, cstColName))
                If sOName <> sNName Then
                    onodethTable.SetAttribute("FieldUseName", sNName)
                End If


                For Each ofld In onodethTable.ChildNodes
                    sElement = ofld.GetAttribute("ValueExp")

                    If sElement <> "" And m_sReplaceTabs <> "" Then
                        sElement = m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", sElement)
                        ofld.SetAttribute("ValueExp", sElement)
                    End If

                Next


            End If
            If iRuleType = Enum_RuleType.RT_ConField Or iRuleType = Enum_RuleType.RT_ModifyRecord Or iRuleType = Enum_RuleType.RT_Br Or iRuleType = Enum_RuleType.RT_SetConfig Then
                sElement = oRule.GetAttribute("SrcTable")
                ' A rule whose source is the template itself is pointed at the new template name.
                ' This comparison is case-insensitive.
                If sElement = m_oOldTmp.RtName Then
                    sElement = m_oTmp.RtName
                    oRule.SetAttribute("SrcTable", sElement)
                End If
            End If
            If iRuleType = Enum_RuleType.RT_ModifyRecord Or iRuleType = Enum_RuleType.RT_Br Or (iRuleType = Enum_RuleType.RT_OpenWill) Or (iRuleType = Enum_RuleType.RT_ToAct) Or (iRuleType = Enum_RuleType.RT_OpenLinkForm) Then

                sElement = oRule.GetAttribute("SrcTable")
                If sElement <> "" Then
                    iRows = Me.gridTab.FindRow(cstColOName, sElement, 0)
                    If iRows >= 0 Then
                        sOName = gridTab.Text(iRows, cstColOName)
                        sNName = PubFunc.ClearSpecChar(gridTab.Text(iRows, cstColName))
                        If sOName <> sNName Then
                            oRule.SetAttribute("SrcTable", sNName)
                        End If
                    End If
                End If


            End If
            If iRuleType = Enum_RuleType.RT_ToAct Or iRuleType = Enum_RuleType.RT_OpenLinkForm Or iRuleType = Enum_RuleType.RT_ConfigRecord Then  ' for kp

                ' 在数据定义过滤中,替换过滤表达式中的表名
                sElement = oRule.GetAttribute("DtDfFilter")

                If sElement <> "" Then


                    ' The DtDfFilter parts are split on ES_SET_SPLITER. Parts that name a grid
                    ' table are renamed; other parts are kept as they are.
                    strSplitFirstArrary = Split(sElement, ES_SET_SPLITER, , CompareMethod.Text)
                    sElement = ""
                    For iCount = 0 To UBound(strSplitFirstArrary)

                        iRows = Me.gridTab.FindRow(cstColOName, strSplitFirstArrary(iCount), 0)
                        If iRows >= 0 Then
                            sNName = PubFunc.ClearSpecChar(gridTab.Text(iRows, cstColName))
                            Call PubFunc.AppItemToList(sNName, sElement, ES_SET_SPLITER, False)
                        Else
                            Call PubFunc.AppItemToList(strSplitFirstArrary(iCount), sElement, ES_SET_SPLITER, False)
                        End If


                    Next
                    oRule.SetAttribute("DtDfFilter", sElement)

                End If

                sElement = oRule.GetAttribute("ToDTDF")
                If sElement <> "" Then
                    ' ToDTDF holds an XML document inside an attribute. It is parsed, each item's
                    ' DFTable and DFValue are rewritten, and it is stored back as a string.
                    oXml.LoadXml(sElement)
                    oRules = oXml.DocumentElement
                    For Each oTODf In oRules.ChildNodes
                        oTODf.SetAttribute("DFTable", m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", oTODf.GetAttribute("DFTable")))
                        oTODf.SetAttribute("DFValue", m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", oTODf.GetAttribute("DFValue")))
                    Next
                    oRule.SetAttribute("ToDTDF", oRules.OuterXml)
                End If

            End If
        Next

        oRule = Nothing
        onodethTable = Nothing
        ofld = Nothing
        oXml = Nothing
        oRules = Nothing
        oTODf = Nothing

    End Sub
    '-----------------------------------------------------------------------------------------
    '重新保存规则
    '-----------------------------------------------------------------------------------------
    Private Sub SaveRules()
        Dim i As Integer
        Dim oXml As New System.Xml.XmlDocument
        oXml.XmlResolver = Nothing
        Dim sXml As String = ""
        Dim oRules As System.Xml.XmlElement

        m_oESRules = m_oRules

        On Error GoTo ErrHandle

        Dim iRows As Integer
        iRows = grdRules.RowCount
        For i = 0 To iRows - 1
            If grdRules.Checked(i) = False Then
                ' Unchecked rules are removed by the id in the hidden RuleId column.
                m_oESRules.Remove(grdRules.Text(i, cstId))
            End If
        Next

        ' When every rule is unchecked, no rule is saved.
        If m_oESRules.Count > 0 Then

            If Not m_oRuleRepo.ToXml(m_oESRules, sXml) Then
                Err.Raise(m_oRuleRepo.ErrNumber, , m_oRuleRepo.ErrDescription)
            End If

            oXml.LoadXml(sXml)
            oRules = oXml.DocumentElement
            If oRules Is Nothing Then
                oRules = oXml.CreateElement("Rules")
            End If

            ReplaceRules(oRules)

            If Not m_oRuleRepo.FromXml(oRules, m_sRtId, False) Then
                Err.Raise(m_oRuleRepo.ErrNumber, , m_oRuleRepo.ErrDescription)
            End If

        End If

ErrExit:
        oRules = Nothing

        oXml = Nothing
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, ResourceControl.LoadResString(CStr(27227)) & Err.Description, Me.Text, True, 0)
        Resume ErrExit
    End Sub

    Private Sub SaveTables()
        Dim oTabs As System.Xml.XmlDocument = New System.Xml.XmlDocument
        oTabs.XmlResolver = Nothing
        On Error GoTo ErrHandle


        Dim iGridIndexStart, iGridIndexEnd As Integer
        Dim j, k As Integer
        Dim l_Dt As ESRtTable
        Dim oTabsNode As System.Xml.XmlElement : oTabsNode = oTabs.CreateElement("Tables")
        Dim oTabNode, oFieldsNode, oFields, oSingleNode As System.Xml.XmlElement
        Dim aryOLDDt As ESRtTable
        Dim aryOLDDf, aryNEWDf As ESRtField
        Dim strOName, strNName, sO_DFName As String
        Dim bCreate As Boolean
        Dim tmp As String
        Dim sDF() As String
        Dim sOldDF As String
        Dim nDF As System.Xml.XmlElement
        Dim nTmp As System.Xml.XmlElement
        Dim nDFs As System.Xml.XmlElement
        Dim strDF As String
        Dim sDT1 As String
        Dim sDFF() As String
        Dim sDTF() As String
        Dim sRepTabs() As String

        ' Rebuilt on every save. It holds one "old<ES_ESCAPE_LINE>new" entry per renamed table,
        ' joined by ES_ESCAPE_SEMICOLON. For example, Orders renamed to SaleOrders and Items to
        ' SaleItems gives "Orders<line>SaleOrders<semicolon>Items<line>SaleItems". Tables whose
        ' name did not change get no entry.
        m_sReplaceTabs = ""
        iGridIndexEnd = Me.gridTab.RowCount
        Dim oOdoAcis As cBOAci
        Dim sAdvFlds() As String
        Dim sN_Flds As String
        For iGridIndexStart = 1 To iGridIndexEnd
            strOName = gridTab.Text((iGridIndexStart - 1), cstColOName)
            strNName = PubFunc.ClearSpecChar(gridTab.Text((iGridIndexStart - 1), cstColName))
            bCreate = CBool(gridTab.FormattedValue((iGridIndexStart - 1), cstColCreate))

            aryOLDDt = m_oOldTabs.Item(strOName)
            sO_DFName = ""


            '--------------------------------------------------------------------------
            '保存表记录属性,将表转成xml文件
            '--------------------------------------------------------------------------
            If Not aryOLDDt.ToXml(sO_DFName) Then
                Err.Raise(aryOLDDt.ErrNumber, , aryOLDDt.ErrDescription)
            End If
            '变量判空
            If sO_DFName = "" Then
                ' A table whose XML comes back empty is not created, and its rename is not added
                ' to m_sReplaceTabs.
                Continue For
            End If

            '添加表节点到oTabsNode
            oTabs.LoadXml(sO_DFName)
            oTabNode = oTabs.DocumentElement
            oTabNode.SetAttribute("NEWNAME", strNName)
            oTabNode.SetAttribute("OLDNAME", strOName)
            ' Option Compare Text makes this comparison case-insensitive. A rename that only
            ' changes letter case counts as unchanged and is left out of m_sReplaceTabs.
            If strOName <> strNName Then
                oTabNode.SetAttribute("COPYNAME", strNName)
                Call PubFunc.AppItemToList(strOName & ES_ESCAPE_LINE & strNName, m_sReplaceTabs, ES_ESCAPE_SEMICOLON, False)
            End If

            l_Dt = New ESRtTable
            l_Dt.RtId = m_sRtId

            '添加表定义到l_Dt中
            If Not m_oRttRepo.FromXml(oTabNode, l_Dt, bCreate) Then
                Err.Raise(m_oRttRepo.ErrNumber, , m_oRttRepo.ErrDescription)
            End If

            ' oTabsNode was created by oTabs, and oTabNode comes from oTabs.LoadXml on the same
            ' document, so it can be appended without ImportNode. The next LoadXml replaces only
            ' the root, not the nodes already moved under oTabsNode.
            oTabsNode.AppendChild(oTabNode)
            m_oTabs.Add(l_Dt)



            ' Runs once per copied table, over the old template's ACL entries. Each pass maps only
            ' the field ids it finds in the current old table to the ids of the same-named fields
            ' in the new table; ids it cannot find are left as they are. The edited ACL objects
            ' are the ones SaveRpt later copies into the new template.
            For k = 0 To m_oOldTmp.Acl.Count - 1
                oOdoAcis = m_oOldTmp.Acl.Item(k)

                If (oOdoAcis.AdvRead.ByFlds <> "") Then
                    sN_Flds = ""
                    sAdvFlds = Split(oOdoAcis.AdvRead.ByFlds, ES_SET_COMMA, , CompareMethod.Text)
                    For j = 0 To UBound(sAdvFlds)
                        sDF = Split(sAdvFlds(j), ES_SET_SPLITER, , CompareMethod.Text)


                        ' Entries marked ADV_READ_CANSELECT are kept verbatim. Every other entry
                        ' is "fieldId<ES_SET_SPLITER>access", and its id is swapped for the new
                        ' field's id while the access part is kept.
                        If CInt(sDF(1)) <> EnumADVAccess.ADV_READ_CANSELECT Then
                            ' Old fields are looked up by CESC_FIELD_SPLITERS followed by the id,
                            ' and the new field by the old field's name. When either lookup fails
                            ' the entry is kept unchanged.
                            aryOLDDf = aryOLDDt.Fields.Item(CESC_FIELD_SPLITERS & sDF(0))
                            If aryOLDDf Is Nothing Then
                                strDF = sAdvFlds(j)
                            Else
                                sO_DFName = aryOLDDf.Name
                                aryNEWDf = l_Dt.Fields.Item(sO_DFName)
                                If aryNEWDf Is Nothing Then
                                    strDF = sAdvFlds(j)
                                Else
                                    strDF = CStr(aryNEWDf.Id) & ES_SET_SPLITER & sDF(1)
                                End If
                            End If
                        Else
                            strDF = sAdvFlds(j)
                        End If

                        PubFunc.AppItemToList(strDF, sN_Flds, ES_SET_COMMA, False)
                    Next j
                    oOdoAcis.AdvRead.ByFlds = sN_Flds
                End If
                '添加更新
                If (oOdoAcis.AdvUpd.FillFlds <> "") Then

                    sN_Flds = ""
                    sAdvFlds = Split(oOdoAcis.AdvUpd.FillFlds, ES_ESCAPE_LINE, , CompareMethod.Text)
                    For j = 0 To UBound(sAdvFlds)
                        tmp = sAdvFlds(j)
                        If tmp <> "" Then
                            aryOLDDf = aryOLDDt.Fields.Item(CESC_FIELD_SPLITERS & tmp)
                            If Not aryOLDDf Is Nothing Then

                                sO_DFName = aryOLDDf.Name
                                aryNEWDf = l_Dt.Fields.Item(sO_DFName)
                                If Not aryNEWDf Is Nothing Then
                                    tmp = CStr(aryNEWDf.Id)
                                End If
                            End If
                        End If
                        PubFunc.AppItemToList(tmp, sN_Flds, ES_ESCAPE_COMMA, False)
                    Next j
                    oOdoAcis.AdvUpd.FillFlds = sN_Flds
                End If

                '添加更新
                If (oOdoAcis.AdvUpd.HiddenFlds <> "") Then

                    sN_Flds = ""
                    sAdvFlds = Split(oOdoAcis.AdvUpd.HiddenFlds, ES_ESCAPE_LINE, , CompareMethod.Text)
                    For j = 0 To UBound(sAdvFlds)
                        tmp = sAdvFlds(j)
                        If tmp <> "" Then
                            aryOLDDf = aryOLDDt.Fields.Item(CESC_FIELD_SPLITERS & tmp)
                            If Not aryOLDDf Is Nothing Then

                                sO_DFName = aryOLDDf.Name
                                aryNEWDf = l_Dt.Fields.Item(sO_DFName)
                                If Not aryNEWDf Is Nothing Then
                                    tmp = CStr(aryNEWDf.Id)
                                End If
                            End If
                        End If
                        PubFunc.AppItemToList(tmp, sN_Flds, ES_ESCAPE_COMMA, False)
                    Next j
                    oOdoAcis.AdvUpd.HiddenFlds = sN_Flds
                End If


            Next k

        Next iGridIndexStart

        '修改卡片顺序必须在添加新表之后，循环里，否则维护新旧对象表中定义的时候会出错
        If oTabsNode.HasChildNodes Then
            ' This second pass runs only after every new table has been created in the loop above.
            ' Field filters, links and single-item settings can point at any of the new tables,
            ' and the full m_sReplaceTabs list is needed to rewrite them.
            For Each oTabNode In oTabsNode.ChildNodes
                oFieldsNode = oTabNode.SelectSingleNode("Fields")
                For Each nTmp In oFieldsNode.ChildNodes

                    'save表达式中的字段名称
                    _ReplaceTableNameInLinkXml(nTmp)

                    oFields = nTmp.SelectSingleNode("DFFilter")
                    If oFields Is Nothing Then
                        Continue For
                    End If
                    For Each nDF In oFields.ChildNodes
                        sOldDF = nDF.GetAttribute(ES_DF_PropDTDF)
                        If sOldDF <> "" Then
                            If m_sReplaceTabs <> "" Then
                                sOldDF = m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", sOldDF)
                                nDF.SetAttribute(ES_DF_PropDTDF, sOldDF)
                            End If
                        End If
                        sOldDF = nDF.GetAttribute(ES_DF_PropDVValue)
                        If sOldDF <> "" Then
                            If m_sReplaceTabs <> "" Then
                                sOldDF = m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", sOldDF)
                                nDF.SetAttribute(ES_DF_PropDVValue, sOldDF)
                            End If
                        End If

                        oSingleNode = nTmp.SelectSingleNode("DFSingle")
                        If Not oSingleNode Is Nothing Then
                            '更新单项数据字段
                            For Each nDFs In oSingleNode.ChildNodes
                                sDT1 = nDFs.GetAttribute(ES_DF_DFDTTable)
                                If sDT1 <> "" Then
                                    If m_sReplaceTabs <> "" Then
                                        sDFF = Split(sDT1, CESC_DT_SPLITER, , CompareMethod.Text)
                                        sRepTabs = Split(m_sReplaceTabs, ES_ESCAPE_SEMICOLON, , CompareMethod.Text)
                                        For j = 0 To UBound(sRepTabs)
                                            sDTF = Split(sRepTabs(j), ES_ESCAPE_LINE, , CompareMethod.Text)
                                            If sDFF(0) = sDTF(0) Then
                                                ' Only the table part before CESC_DT_SPLITER is
                                                ' matched. For example, "Orders<dt>Amount" becomes
                                                ' "SaleOrders<dt>Amount" when Orders was renamed to
                                                ' SaleOrders. The first matching entry wins.
                                                sDT1 = Replace(sDT1, sDFF(0), sDTF(1), 1, -1, CompareMethod.Text)
                                                nDFs.SetAttribute(ES_DF_DFDTTable, sDT1)
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    Next nDF

                Next nTmp


                ' Field properties are written to the new table found by its NEWNAME, which is why
                ' NEWNAME was stamped on every table node.
                l_Dt = m_oTabs.Item(oTabNode.GetAttribute("NEWNAME"))
                If Not m_oRttRepo.FldPropFromSXml(oTabNode.OuterXml, "", l_Dt) Then
                    Err.Raise(m_oRttRepo.ErrNumber, , m_oRttRepo.ErrDescription)
                End If


            Next
        End If

ErrExit:
        l_Dt = Nothing
        aryOLDDt = Nothing

        oTabs = Nothing
        oTabsNode = Nothing
        oTabNode = Nothing
        oFieldsNode = Nothing
        nTmp = Nothing
        oFields = Nothing
        nDF = Nothing
        oSingleNode = Nothing
        nDFs = Nothing
        Exit Sub
ErrHandle:
        ErrorControl.EchoError(Err.Number, ResourceControl.LoadResString(CStr(27237)) & Err.Description, Me.Text, True, 0)
        Resume ErrExit
    End Sub
    '-----------------------------------------------------------------------------------------
    '替换字段链接定义中的表名
    '-----------------------------------------------------------------------------------------
    Private Sub _ReplaceTableNameInLinkXml(ByRef fldNode As System.Xml.XmlElement)
        Dim oLinkNode As System.Xml.XmlElement = fldNode.SelectSingleNode("LinkInfo")
        If oLinkNode Is Nothing Then
            Return
        End If
        Dim sLinkTable, sLinkExp As String
        Dim sLinkType As String = ""
        sLinkTable = ""
        sLinkExp = ""
        Dim oLinkItem As System.Xml.XmlElement
        For Each oLinkItem In oLinkNode.ChildNodes
            sLinkType = PubFunc.getNodeAttr(oLinkItem, "LinkTarget", "")
            ' Only link items with a LinkTarget have their table and expression rewritten.
            If sLinkType = "" Then
            Else
                sLinkTable = PubFunc.getNodeAttr(oLinkItem, "LinkDtDf", "")
                If sLinkTable <> "" Then
                    sLinkTable = m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", sLinkTable)
                    oLinkItem.SetAttribute("LinkDtDf", sLinkTable)
                End If
                sLinkExp = PubFunc.getNodeAttr(oLinkItem, "LinkExp", "")
                If Not String.IsNullOrEmpty(sLinkExp) Then
                    sLinkExp = m_oExp.ChangeExpWithNewDtDfNames(m_sReplaceTabs, "", sLinkExp)
                    oLinkItem.SetAttribute("LinkExp", sLinkExp)
                End If
            End If
        Next
    End Sub

    Public Overloads Function ShowAndReturn(ByRef rtId As String, ByRef rtIdNew As String) As System.Windows.Forms.DialogResult
        On Error GoTo ErrHandle

        '在这里取出记录类型
        m_sOldRtId = rtId '得到老的rtid。
        m_oRtRepo.Connect(g_newConnState, "", "")
        ' The old template is loaded before ShowDialog because the Load handler reads it.
        m_oOldTmp = m_oRtRepo.GetOne(m_sOldRtId, CESEnum_KeyName.CESKN_Id, False)
        If m_oOldTmp Is Nothing Then
            Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
        End If
        If m_oOldTmp.CheckOuted Then
            Call ErrorControl.RaiseError(27240, "", m_oOldTmp.RtName, m_oOldTmp.CheckOutBy)

        End If
        Me.ShowDialog()
        ' m_sRtId is set only once SaveRpt has created the new template.
        rtIdNew = m_sRtId
        If m_bOK Then
            ShowAndReturn = System.Windows.Forms.DialogResult.OK
        Else
            ShowAndReturn = System.Windows.Forms.DialogResult.Cancel
        End If
        Exit Function
ErrHandle:
        ErrorControl.EchoError(Err.Number, Err.Description, "", True, 0)
    End Function
    '--------------------------------------------------------------------------------------
    '选择文档分类按钮事件处理
    '---------------------------------------------------------------------------------------
    Private Sub btnSelectTmpClass_Click(sender As System.Object, e As System.EventArgs) Handles btnSelectTmpClass.Click
        Dim frm As New frmDgn_selectTmpClass
        ' The text box is refreshed only on OK. SaveRpt reads m_iClassIdSelected and
        ' m_sClassNameSelected, not the text box.
        If frm.ShowAndReturn(m_iClassIdSelected, m_sClassNameSelected, "", True, False, "") = Windows.Forms.DialogResult.OK Then
            txtTmpClass.Text = m_sClassNameSelected
        End If
    End Sub

End Class
