' Declares the form's designer-built parts: a status strip with three panels, a toolbar of eight
' buttons split by separators, and group, checkbox, grid, button and search-box controls, along
' with the form's working state such as repositories, table collections, sort arrays and change
' flags. Option Compare Text makes string comparisons and Like in this file ignore case. The
' constructor must run InitializeComponent before any control is touched.
Option Compare Text
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Net.Sockets
Imports ADODB
Imports ClESRule.ClCESRule
Imports CLDBCom.Consts
Imports CLDBCom.modFuncs
Imports CLDBCom.NetType
Imports ESCore3.ESDataDomain
Imports ESCore3.ESRtTable
Imports ESCore3.ESRtTableRepo
Imports ESCore3.ESExcel
Imports ESDm.ESDmHandler
Imports ESMbCore12.ESCardCore
Imports ESMbCore12.ESMobileCore
Imports ESPrinter3.ClPrinter
Imports ESSignPad.ESTousu
Imports Ocx11.FrmOcxClass
Imports Spire.Xls

Partial Friend Class frmDgn_Tables
    Inherits VeltaVia.BaseDialogForm
#Region "    Windows 窗体设计器生成的代码 "
    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        ' The base form is built first, so InitializeComponent can rely on inherited members
        ' already existing.
        MyBase.New()
        '调用 Windows 窗体设计器所必需的
        InitializeComponent()
    End Sub
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' components stays Nothing when the designer added no container-owned components, so it is
        ' checked before disposing.
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Runs on both the Disposing and finalizer paths, so the base form always releases its own
        ' resources.
        MyBase.Dispose(Disposing)
    End Sub
    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer
    Private WithEvents _StatusBar1_Panel1 As System.Windows.Forms.ToolStripStatusLabel
    Private WithEvents _StatusBar1_Panel2 As System.Windows.Forms.ToolStripStatusLabel
    Private WithEvents _StatusBar1_Panel3 As System.Windows.Forms.ToolStripStatusLabel
    Private WithEvents StatusBar1 As System.Windows.Forms.StatusStrip
    ''' <summary>
    ''' Each toolbar button below is followed by a separator, giving eight buttons and eight
    ''' separators.
    ''' </summary>
    Private WithEvents back As System.Windows.Forms.ToolStripButton
    Private WithEvents _tb_Button3 As System.Windows.Forms.ToolStripSeparator
    Private WithEvents flds As System.Windows.Forms.ToolStripButton
    Private WithEvents _tb_Button5 As System.Windows.Forms.ToolStripSeparator
    Private WithEvents prop As System.Windows.Forms.ToolStripButton
    Private WithEvents _tb_Button7 As System.Windows.Forms.ToolStripSeparator
    Private WithEvents link As System.Windows.Forms.ToolStripButton
    Private WithEvents _tb_Button9 As System.Windows.Forms.ToolStripSeparator
    Private WithEvents up As System.Windows.Forms.ToolStripButton
    Private WithEvents _tb_Button11 As System.Windows.Forms.ToolStripSeparator
    Private WithEvents down As System.Windows.Forms.ToolStripButton
    Private WithEvents _tb_Button13 As System.Windows.Forms.ToolStripSeparator
    Private WithEvents refInfo As System.Windows.Forms.ToolStripButton
    Private WithEvents _tb_Button15 As System.Windows.Forms.ToolStripSeparator
    Private WithEvents delete As System.Windows.Forms.ToolStripButton
    Private WithEvents _tb_Button17 As System.Windows.Forms.ToolStripSeparator
#End Region
    Dim m_sRtId As String
    Dim m_bTabRngChanged As Boolean
    Dim m_sDeleteTabIds As String
    Const cstSplitLimit As Integer = 500
    ''' <summary>
    ''' An upper bound of 5 gives six slots, indices 0 to 5.
    ''' </summary>
    Dim m_arrTreePopup(5) As String
    Dim m_arrToolbar(5) As String
    Dim m_oState As StateSet
    ''' <summary>
    ''' The repositories and collections here are created with New and are never Nothing, while
    ''' m_oState and m_oTab stay Nothing until assigned elsewhere.
    ''' </summary>
    Dim m_oDDs As New ESDataDomains
    Dim m_oTabs As New ESRtTables
    Dim m_oTab As ESRtTable
    Dim m_oRepo As New ESRtTableRepo
    Dim m_oFldRepo As New ESRtFieldRepo
    Dim m_bChangedOnTab As Boolean  '用于记录是否在操作表定义时修改过表定义
    Dim m_bMonitorChange As Boolean '用于标识时候监听表定义中的改变
    ''' <summary>
    ''' An upper bound of 2 gives three slots, indices 0 to 2, matching m_arrOrdType.
    ''' </summary>
    Dim m_arrOrdNo(2) As Integer
    Dim m_arrOrdType(2) As Integer
    Dim m_bSaveOccured As Boolean ''点过保存按钮回为True
    Dim m_arrFldType As New System.Collections.ArrayList   '用于保存ComboBox Type 的机制
    Dim m_arrMergeDependFld As New System.Collections.ArrayList   '用于保存复印机制
    Friend WithEvents frmRequired As System.Windows.Forms.GroupBox
    Friend WithEvents chkRequired As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents grdGrp As Ocx11.MyGrid
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnDown As System.Windows.Forms.Button
    Friend WithEvents btnUp As System.Windows.Forms.Button
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents SearchBoxFlds As Ocx11.SearchBoxControl
    Friend WithEvents SearchBoxTables As Ocx11.SearchBoxControl
    Friend WithEvents chkMultiSelect As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' This combo box is declared without WithEvents, so no Handles clause can attach to its
    ''' events.
    ''' </summary>
    Private _cboGrpNo_1 As Ocx11.MyCbo
End Class
