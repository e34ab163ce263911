' Holds the controls and per-dialog state of a dialog form built on the shared base dialog form.
' The constructor builds the controls through InitializeComponent, and Dispose releases the
' designer's component container before handing off to the base class. Option Compare Text makes
' string comparisons with = and Like in this file case-insensitive.
Option Compare Text

Imports ESEventCommand.cWfETL
Imports ESEventCommand.cWfDataFilter
Imports System.Windows.Forms
Imports ESMB.cDistributeDB
Imports ESBASE.Constant
Imports ESEventCommand.vbRuleModule
Imports ESBASE.Constant.Workflow

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmDgn_wfTask
    Inherits VeltaVia.BaseDialogForm

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' Managed components are freed only on an explicit Dispose (Disposing True), not from the
        ' finalizer; components stays Nothing when no designer component was added, hence the
        ' check.
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base class is disposed in both cases, so its own resources are released even when
        ' Disposing is False.
        MyBase.Dispose(Disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these controls' events.
    ''' </summary>
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents CmdOk As System.Windows.Forms.Button
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents Label11 As System.Windows.Forms.Label
    Private WithEvents cboTaskType As Ocx11.MyCbo
    Private WithEvents chkNoTempSave As System.Windows.Forms.CheckBox
    Friend WithEvents spt As System.Windows.Forms.SplitContainer
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents chkAll As System.Windows.Forms.CheckBox
    Friend WithEvents cboCol As Ocx11.MyCbo
    Friend WithEvents cboTab As Ocx11.MyCbo
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents uo_EffectSearchBox As Ocx11.SearchBoxControl
    Friend WithEvents btnSelectProc As System.Windows.Forms.Button
    Friend WithEvents txtTransProc As System.Windows.Forms.TextBox
    Friend WithEvents rdoSelectTask As System.Windows.Forms.RadioButton
    Friend WithEvents rdoStarter As System.Windows.Forms.RadioButton
    Friend WithEvents rdoSender As System.Windows.Forms.RadioButton
    Friend WithEvents btnSelectUser As System.Windows.Forms.Button
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents _chkAuthType_3 As System.Windows.Forms.CheckBox

    Private m_sRtId As String

    Private m_sTasksExists As String

    ''' <summary>
    ''' Created together with the form, so it is not Nothing even before any task is loaded.
    ''' </summary>
    Private m_oWfTask As New cWfTask
    Private m_oRepo As New cWorkflowRepo
    Private m_iTaskType As Integer

    Private m_bNew As Boolean       '任务是否是新建
    Private m_arrSysVar() As String
    Private m_bAutoCommit As Boolean
    ''' <summary>
    ''' Declared with upper bound 6, so it has seven slots, indices 0 through 6.
    ''' </summary>
    Private m_arrNotices(6) As String '运行期间提示信息
    Private m_arrSysVars() As String '系统变量
    Private m_arrSysVarNames() As String '系统变量
    Private m_oWftFlds As New cWftFlds
    ''' <summary>
    ''' Initialised to an empty string, unlike the other string fields, which start as Nothing.
    ''' </summary>
    Private m_sUserIds As String = ""
End Class
