Option Compare Text

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRun_PopList
    Inherits BaseDialogForm

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    Private WithEvents picTool As System.Windows.Forms.Panel
    Private WithEvents tv As Ocx11.MyTree
    Private WithEvents stBar As System.Windows.Forms.StatusBar
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents picRight As System.Windows.Forms.Panel
    Private WithEvents imlToolbarIcons As ImageList
    Private WithEvents imlTreeIcons As ImageList
    Private WithEvents lblPage As Label
    Private WithEvents lblline As Label
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents sptGrid As System.Windows.Forms.SplitContainer
    Friend WithEvents grdSelect As Ocx11.MyGrid
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents tbExpandAllOrCollapseAll As System.Windows.Forms.ToolStripButton

    Private m_sRtId As String
    Private m_sKk As String
    Private m_sExpSpec As String
    Private m_sListName As String
    Private m_oList As ESStdList
    Private m_oListRepo As ESStdListRepo = New ESStdListRepo()
    Private m_sLocalConn As String
    Private m_sListFill As String
    Private m_bMultiSelect As Boolean
    Private m_sGrpSpec As String
    Private m_arrReturnVal As String(,) = Nothing
    Private m_bMultiPage As Boolean
    Private m_bExpandAll As Boolean = False
    Private m_oRs As CLDBCommon.IESRecordset
    Private m_sTreeFilter As String
    Private m_oTreeFilter As CESType_DataFilterCond = New CESType_DataFilterCond()
    Private m_sFld As String
    Private m_sDataFilter As String = ""
    Private m_oDataFilter As CESType_DataFilterCond = New CESType_DataFilterCond()
    Private m_iPageNo As Integer
    Private m_iPageCount As Integer
    Private m_iRecordNum As Integer
    Private m_iPageSize As Integer
    Private Const cstDftPageSize As Integer = 50
    Private Const cstTop As Integer = 1
    Private Const cstLeft As Integer = 2
    Private Const cstRight As Integer = 3
    Private Const cstBottom As Integer = 4
    Private Const cstSpace1 As Integer = 50
    Private Const cstSpace2 As Integer = 20
    Private m_sSelectRows As String
    Private m_iNodeCount As Integer
    Private Const cstNodeLoading As String = "..."
    Private m_oTree As ESStdTree
    Private m_oTreeRepo As ESStdTreeRepo = New ESStdTreeRepo()
    Private m_oLocalRs As CLDBCommon.IESRecordset
    Private m_arrTreeNode() As PubSelectFunc.CESType_TreeNode
    Private m_iTreeId As Integer
    Private m_bOther As Boolean
    Private m_bDisplay As Boolean
    Private m_iListFldId As Integer
    Private m_sStdFilter As String
    Private m_oLocalConn As CLDBCommon.IDBAccessor
    Private m_hPics As Dictionary(Of String, String) = New Dictionary(Of String, String)()
    Private m_oPopButton As Ocx11.DataGridViewPopButtonEditingControl
    Private m_bNonNumberEntered As Boolean = False
    Private m_bLostFocusEnabled As Boolean = True
    Private m_oDic As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
    Private m_bInitGrdSelect As Boolean = False
    Private Const cstSplitInV As String = "|*1+|-0|"
    Private m_iDistinctFromSelf As Integer

    Private Declare Ansi Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
End Class
