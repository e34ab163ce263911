' Declares the fields for a dialog form whose other members live in other parts of this partial
' class, and adds Dispose cleanup and a few private state fields. Option Compare Text makes string
' comparisons with = and Like case-insensitive throughout the file. Option Strict Off allows late
' binding and implicit narrowing conversions.
Option Compare Text
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ESCDB
Imports ESCEK
Imports ESCEX
Imports ESCLB
Imports ESCDT

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmDgn_TmpProp
    Inherits BaseDialogForm
#Region "Windows 窗体设计器生成的代码 "

    '不要编辑 Dispose 的代码
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only when disposing is True. The finalizer path passes False and
        ' skips them, because other managed objects may already be gone by then.
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        ' The base class Dispose runs on both paths, so BaseDialogForm's own cleanup still happens
        ' when there is no container.
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '窗体需要 Windows 窗体设计器。
    '可以使用 Windows 窗体设计器修改它。
    '不要用代码编辑器修改它。
    ''' <summary>
    ''' Fields declared without WithEvents cannot appear in a Handles clause. Any event on these
    ''' labels and group boxes needs AddHandler instead.
    ''' </summary>
    Private lblMarkTmpClassic As System.Windows.Forms.Label
    Private lblMarkTmpName As System.Windows.Forms.Label
    Private lblMarkTmpNum As System.Windows.Forms.Label
    Private lblMarkCreateTime As System.Windows.Forms.Label
    Private lblMarkCreator As System.Windows.Forms.Label
    Private lblMarkLstUptTime As System.Windows.Forms.Label
    Private lblMarkLstUpt As System.Windows.Forms.Label
    Private grpCaxTypes As System.Windows.Forms.GroupBox
    Private grpFormDocMatch As System.Windows.Forms.GroupBox
    Private lblMarkAuthUsrOrRole As System.Windows.Forms.Label
    Private grpFillPro As System.Windows.Forms.GroupBox
    Private grpSetSave As System.Windows.Forms.GroupBox
    Private grpFillOp As System.Windows.Forms.GroupBox
    Private grpDigestItem As System.Windows.Forms.GroupBox
    Private lblMarkDigestDataItem As System.Windows.Forms.Label
    Private lblMarkExpTip As System.Windows.Forms.Label
    Private lblMarkOldAttr As System.Windows.Forms.Label
    Private grpCycle As System.Windows.Forms.GroupBox
    Private grpOldAttrSort As System.Windows.Forms.GroupBox
    Private tpgFormAttr As System.Windows.Forms.TabPage
    Private tpgTMPAuth As System.Windows.Forms.TabPage
    Private tpgPushAuth As System.Windows.Forms.TabPage
    Private tpgBaseAttr As System.Windows.Forms.TabPage
    Private tpgDigest As System.Windows.Forms.TabPage
    Private lblMarkDigestInfo As System.Windows.Forms.Label
    Private tpgWeb As System.Windows.Forms.TabPage
    Private tpglock As System.Windows.Forms.TabPage
    Private tpgOld As System.Windows.Forms.TabPage
#End Region

    ''' <summary>
    ''' As a Const, this value is fixed at compile time and copied into each place that uses it.
    ''' </summary>
    Private Const cstSysRoot As String = "sysVar"

    ''' <summary>
    ''' This flag is False until some part of the class sets it.
    ''' </summary>
    Private m_bAuthChange As Boolean

    ''' <summary>
    ''' This field and the next one are Nothing until assigned. Any part of this partial class can
    ''' read them.
    ''' </summary>
    Private m_sRtId As String
    Private m_sRtName As String

End Class
