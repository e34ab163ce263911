' Declares the designer half of a dialog form: its child controls (check boxes, buttons, grids,
' tab pages, a tree), constants bounding form height and button offsets, and private state for a
' field, its table and tables, standard names, IDs and types, list lookups and an auto-ID object.
' Option Compare Text makes the comparison operators, Like and the StrComp and InStr defaults in
' this file ignore letter case. The constructor runs InitializeComponent before any control field
' is used. Dispose releases the components container, then hands off to the base dialog form.
Option Compare Text

Imports Ocx11

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmDgn_FldStds
    Inherits BaseDialogForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' WithEvents lets methods in this class attach to these controls' events through Handles
    ''' clauses, and re-attaches them whenever a field is reassigned.
    ''' </summary>
    Private WithEvents chkRefresh As System.Windows.Forms.CheckBox
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents grdAutoId As MyGrid
    Private WithEvents frmAutoIdFld As System.Windows.Forms.GroupBox
    Private WithEvents _optAutoIdGen_1 As System.Windows.Forms.RadioButton
    Private WithEvents _optAutoIdGen_2 As System.Windows.Forms.RadioButton
    Private WithEvents _optAutoIdGen_0 As System.Windows.Forms.RadioButton
    Private WithEvents chkNoBindNoId As System.Windows.Forms.CheckBox
    Private WithEvents chkNewIdBindChg As System.Windows.Forms.CheckBox
    Private WithEvents picAutoIdGen As System.Windows.Forms.Panel
    Private WithEvents frmAutoId As System.Windows.Forms.GroupBox
    Private WithEvents picAutoId As System.Windows.Forms.Panel
    Private WithEvents chkListMulti As System.Windows.Forms.CheckBox
    Private WithEvents grdList As MyGrid
    Private WithEvents frmList As System.Windows.Forms.GroupBox
    Private WithEvents picDynamic As System.Windows.Forms.Panel
    Private WithEvents P0 As System.Windows.Forms.TabPage
    Private WithEvents SSTab1 As System.Windows.Forms.TabControl
    Private WithEvents cmdSelStd As System.Windows.Forms.Button
    Private WithEvents cmdClearStd As System.Windows.Forms.Button
    Private WithEvents txtStdName As System.Windows.Forms.TextBox
    Private WithEvents txtFld As System.Windows.Forms.TextBox
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents P3 As System.Windows.Forms.TabPage
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnInitAutoId As System.Windows.Forms.Button
    Friend WithEvents pageInfoCollection As System.Windows.Forms.TabPage
    Friend WithEvents grdInfoCollection As MyGrid
    Friend WithEvents chkInputStr As System.Windows.Forms.CheckBox
    Friend WithEvents chkDistinctFromSelf As System.Windows.Forms.CheckBox
    Friend WithEvents chkCheckDescendant As System.Windows.Forms.CheckBox
    Friend WithEvents chkTreeMultiSel As System.Windows.Forms.CheckBox
    Friend WithEvents pageSignature As System.Windows.Forms.TabPage
    Friend WithEvents chkSignPad As System.Windows.Forms.CheckBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tvSign As MyTree
    Friend WithEvents chkHW As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents btnMatch As System.Windows.Forms.Button

    '根据字段压缩界面高度
    '原高度
    Private Const cstMaxFormHeight As Short = 570
    '压缩的最小高度
    Private Const cstMinFormHeight As Short = 170
    '记录原始的按钮底部距离窗体底部的距离
    Private Const cstMaxButtonTop As Short = 700
    '记录最小窗体时按钮顶部距离窗体底部的距离
    Private Const cstMinButtonTop As Short = 100
    ''' <summary>
    ''' The field, table and table-collection references start as Nothing, so code reading them must
    ''' run only after they are assigned.
    ''' </summary>
    Private m_oRf As ESRtField
    Private m_oRt As ESRtTable
    Private m_oTabs As ESRtTables
    Private m_oRepo As New ESRtFieldRepo()
    Private m_iStdType As CESEnum_StdType  '字段标准类型
    Private m_sStdNames As String  '字段标准名
    Private m_sStdIds As String  '字段标准ID号
    Private m_sStdTypes As String '字段标准类型
    Private m_sStdDtName As String '如果采用了动态列表的标准，记录动态列表关联的字段名
    ''' <summary>
    ''' Starts at -1 rather than 0, because DataGridView row indexes begin at 0 and -1 lies outside
    ''' every valid row.
    ''' </summary>
    Private m_iRow As Integer = -1
    ''' <summary>
    ''' Uses the default String comparer, so its keys stay case-sensitive despite Option Compare
    ''' Text, which changes only Visual Basic's own string comparisons.
    ''' </summary>
    Private m_hLists As New Dictionary(Of String, ESStdList)()
    Private m_oFld As DataGridViewComboBoxEditingControl
    Private m_oButSel As DataGridViewPopButtonEditingControl
    '自动标识
    Private m_oStdAutoId As ESStdAutoId = Nothing
    Private m_oStdAutoIdRepo As New ESStdAutoIdRepo()
    Private m_sBindSignFlds As String = ""

    ''' <summary>
    ''' InitializeComponent must run first, because it creates the controls that the WithEvents
    ''' fields hold.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' Managed components are disposed only on an explicit Dispose call and are skipped when
        ' Disposing is False.
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        ' The base form's cleanup runs in both cases, so its window resources are released even
        ' when Disposing is False.
        MyBase.Dispose(Disposing)
    End Sub
End Class
