' Lets the user inspect and edit the table definitions that belong to one rtId. ShowAndReturn
' stores the rtId before the form loads. The Load handler then fetches that id's tables and sheets
' from repositories, builds a tree of tables with their field, group and order branches, and
' starts change monitoring. Combo and checkbox handlers pass edits to ChangeOn. Option Compare
' Text makes string comparisons in this file case-insensitive.
Option Compare Text

Imports Ocx11.MyUtils
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Drawing
Imports ESFpCore

Partial Friend Class frmDgn_Tables
	Inherits BaseDialogForm

#Region "Windows 窗体设计器生成的代码 "
	Private WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
	Private WithEvents optHidden As System.Windows.Forms.RadioButton
	Private WithEvents optVisible As System.Windows.Forms.RadioButton
	Private WithEvents txtAlias As System.Windows.Forms.TextBox
	Private WithEvents Label4 As System.Windows.Forms.Label
	Private WithEvents tb As System.Windows.Forms.ToolStrip
	Private WithEvents cboSheetName As Ocx11.MyCbo
	Private WithEvents unCreate As System.Windows.Forms.ToolStripButton
	Private WithEvents mnuTreeMenu As System.Windows.Forms.ContextMenuStrip
	Private WithEvents mnuTreePop0 As System.Windows.Forms.ToolStripMenuItem
	Private WithEvents mnuTreePop1 As System.Windows.Forms.ToolStripMenuItem
	Private WithEvents mnuTreePop2 As System.Windows.Forms.ToolStripMenuItem
	Private WithEvents mnuTreePop3 As System.Windows.Forms.ToolStripMenuItem
	Private WithEvents mnuTreePop4 As System.Windows.Forms.ToolStripMenuItem
	Private WithEvents mnuTreePop5 As System.Windows.Forms.ToolStripMenuItem
	Private WithEvents mnuTreePop6 As System.Windows.Forms.ToolStripMenuItem
	Private WithEvents mnuTreePop7 As System.Windows.Forms.ToolStripMenuItem
	Private WithEvents mnuTreePop8 As System.Windows.Forms.ToolStripMenuItem
	Private WithEvents mnuTreePop9 As System.Windows.Forms.ToolStripMenuItem
#End Region

	''' <summary>
	''' m_sRtId must be set before the base call, because the Load handler reads it. The
	''' deleted-table ids and the range-changed flag are copied to the ByRef outputs only after the
	''' base call returns.
	''' </summary>
	Public Function ShowAndReturn(ByVal rtId As String, ByRef deleteTabIds As String, ByRef tabRngChanged As Boolean) As System.Windows.Forms.DialogResult
		m_sRtId = rtId

        ShowAndReturn = MyBase.ShowAndReturn()
        tabRngChanged = m_bTabRngChanged
		deleteTabIds = m_sDeleteTabIds
	End Function
	
	''' <summary>
	''' Reports a repository error when GetAll returns Nothing and leaves m_oTabs as Nothing, which
	''' the Load handler checks before going on.
	''' </summary>
	Private Sub GetTables()
		m_oRepo.Connect(g_newConnState, "", "")
        m_oTabs = m_oRepo.GetAll(m_sRtId, True, False, False)
		If m_oTabs Is Nothing Then
			ErrorControl.EchoError(m_oRepo.ErrNumber, m_oRepo.ErrDescription, "GetTables", True, 0)
        End If
	End Sub
	
	''' <summary>
	''' Rebuilds the tree from scratch: first a root tables node with id "0", then one subtree per
	''' table in m_oTabs order.
	''' </summary>
	Private Sub ShowTree()
		tv.Clear()
		AddNode(CESEnum_tvType.Tables, "0", ResourceControl.LoadResString(46010), "", "", False)
		For i As Integer = 0 To m_oTabs.Count - 1
			AddTableToTree(m_oTabs.Item(i))
		Next i
    End Sub

    ''' <summary>
    ''' The table node and its three child branches all use the table id, but NodeKey also folds in
    ''' the node type, so the four keys differ. Only the table node is expanded, and fields hang
    ''' under the Flds branch.
    ''' </summary>
    Private Sub AddTableToTree(ByRef t As ESRtTable)
        AddNode(CESEnum_tvType.Table, t.Id, t.Name, "", "", True)
        Dim k As String = NodeKey(CESEnum_tvType.Table, t.Id)
        AddNode(CESEnum_tvType.Flds, t.Id, ResourceControl.LoadResString(46020), k, "", False)
        AddNode(CESEnum_tvType.Grp, t.Id, ResourceControl.LoadResString(46030), k, "", False)
        AddNode(CESEnum_tvType.Ord, t.Id, ResourceControl.LoadResString(46040), k, "", False)
        tv.GetNode(k).Expand()
        AddColToTree(t)
    End Sub

    ''' <summary>
    ''' With bDelete set, the existing field nodes are cleared before the current fields are
    ''' re-added, so nothing is listed twice.
    ''' </summary>
    Private Sub AddColToTree(ByRef t As ESRtTable, Optional ByVal bDelete As Boolean = False)
        '删除树上列
        Dim k As String = NodeKey(CESEnum_tvType.Flds, t.Id)
        If bDelete Then
            Dim n, m As TreeNode
            If tv.GetNode(k).Nodes.Count > 0 Then
                m = tv.GetNode(k).Nodes.Item(0)
            Else
                m = Nothing
            End If
            ' The next sibling is read before each removal. For fields A and B: n=A, m=B, A
            ' removed; then n=B, m=Nothing, B removed, and the loop ends.
            Do Until m Is Nothing
                n = m
                m = n.NextNode
                tv.Remove(n.Name)
            Loop
            m = Nothing
            n = Nothing
        End If

        For lngX As Integer = 0 To t.Fields.Count - 1
            Dim r As ESRtField = t.Fields.Item(lngX)
            AddNode(CESEnum_tvType.Fld, r.Id, r.Name, k, "", False)
            r = Nothing
        Next lngX

    End Sub

    Private Sub CboGrpNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboGrpNo.SelectedIndexChanged
        ChangeOn()
    End Sub

    Private Sub CboGrpOrdType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboGrpOrdType.SelectedIndexChanged
        ' Uses late binding on sender. Only items whose ItemData is above zero count as a change.
        If sender.ItemData > 0 Then
            ChangeOn()
        End If
    End Sub

    Private Sub CboOrdNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cboOrdNo_1.SelectedIndexChanged, _cboOrdNo_2.SelectedIndexChanged, _cboOrdNo_3.SelectedIndexChanged
        ChangeOn()
    End Sub

    Private Sub CboOrdType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cboOrdType_1.SelectedIndexChanged, _cboOrdType_2.SelectedIndexChanged, _cboOrdType_3.SelectedIndexChanged
        ChangeOn()
    End Sub

    Private Sub chkExtDown_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkExtDown.CheckStateChanged
        ChangeOn()
    End Sub

    Private Sub chkExtRight_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkExtRight.CheckStateChanged
        ChangeOn()
    End Sub

    ''' <summary>
    ''' Runs once per opening, in this order: settings, tab captions, style combo, repositories,
    ''' tables, sheets, tree, grid, first tree click, monitoring.
    ''' </summary>
    Private Sub frmDgn_Tables_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrHandler
        SettingXmlHelper.LoadFormSettingsXml(Me, m_sRtId, 0)

        Dim i As Integer
        '清空sheet名称
        For i = 0 To 4 '同CreateTab函数中的上限
            ' Clears the captions of tab pages 0 through 4, five pages in all.
            tabs.TabPages(i).Text = ""
        Next i
        tabs.Top = tb.Height
        For i = 1 To 4
            ' Adds four style items. For i=1 the text comes from resource 35981 and the value is
            ' 1; for i=4 it is 35984 with value 4.
            cboStyle.Items.Add(New Ocx11.CboItem(ResourceControl.LoadResString(35981 + i - 1), i))
        Next i

        InitGrdFld_SetDataTypeCbo()

        InitPopMenu_Tree()
		m_oRepo.Connect(g_newConnState, "", "")
        m_oFldRepo.Connect(g_newConnState, "", "")

        GetTables()
        ' If loading the tables fails, the rest of setup is skipped and m_bMonitorChange stays
        ' unset.
        If m_oTabs Is Nothing Then Exit Sub
        InitSheetName()
        ShowTree()

        InitGrdTable()
        ClickTvByKey(0)

        '注：打开窗体后不要立刻给m_bMonitorChange赋值，不然无法自动生成规则（也可能是其它原因？）
        '    可能是因为需要延时，所以放在GetTables或Form_Load结尾处
        m_bMonitorChange = True
        InitForm_SearchBox()
        Exit Sub
' Any runtime error in this handler or in the routines it calls is reported with the form caption
' as its source.
ErrHandler:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    ''' <summary>
    ''' Has no error handler of its own, so an error raised here when GetSheets fails goes up to the
    ''' Load handler's ErrHandler.
    ''' </summary>
    Private Sub InitSheetName()
        Me.cboSheetName.Clear()
        Dim o As cTmp
        Dim oRepo As cTmpRepo
        o = New cTmp
        oRepo = New cTmpRepo
        oRepo.Connect(g_newConnState, "", "")

        Dim bRet As Boolean
        o.RtId = m_sRtId
        ' GetSheets fills o.Sheets for the rtId stored on o and returns False on failure.
        bRet = oRepo.GetSheets(o)
        If Not bRet Then Err.Raise(oRepo.ErrNumber, , oRepo.ErrDescription)

        Dim i As Integer
        For i = 0 To o.Sheets.Count - 1
            Dim s As cTmpSheet
            s = o.Sheets.Item(i)
            Me.cboSheetName.AddItem(s.Id, s.Name, True)
            s = Nothing
        Next i

        o = Nothing
    End Sub
End Class
