' Declares the controls of a print-settings dialog built on BaseDialogForm, along with the private
' state it works with. The controls cover paper size and orientation, margins, measurement unit,
' colour handling, zoom or fit-to-pages scaling, watermark choice, and header and footer labels.
' The constructor builds the control tree through InitializeComponent, and Dispose releases the
' designer's component container before handing off to the base form. String comparisons in this
' class ignore case under Option Compare Text, and Option Strict Off lets its code rely on
' implicit conversions and late binding.
Option Compare Text
Option Strict Off
Option Explicit On
imports System.Runtime.InteropServices
imports System.Xml
imports Ocx11.MyGrid
imports Ocx11.MyCbo
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmDgn_PrintProp
	Inherits BaseDialogForm

	''' <summary>
	''' Instance field initializers, such as the New ArrayList, frmDgn_PrintExp and typePaperInfo
	''' objects below, run right after MyBase.New and before InitializeComponent, so those objects
	''' already exist when the controls are built.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		' Managed resources are released only on an explicit Dispose call; on the finalizer path
		' Disposing is False and the container is left untouched.
		If Disposing Then
			' Guards against the component container never having been assigned.
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		' The base form is disposed on both paths, so its own cleanup always runs.
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Private WithEvents cmdCancel As System.Windows.Forms.Button
	Private WithEvents cmdOk As System.Windows.Forms.Button
	Private WithEvents Label7 As System.Windows.Forms.Label
	Private WithEvents txtPaperHeight As System.Windows.Forms.TextBox
	Private WithEvents txtPaperWidth As System.Windows.Forms.TextBox
	Private WithEvents Label9 As System.Windows.Forms.Label
	Private WithEvents Label8 As System.Windows.Forms.Label
	Private WithEvents frmPaperSize As System.Windows.Forms.GroupBox
	Private WithEvents _optOrientation_1 As System.Windows.Forms.RadioButton
	Private WithEvents _optOrientation_2 As System.Windows.Forms.RadioButton
	Private WithEvents Frame5 As System.Windows.Forms.GroupBox
	Private WithEvents txtMarginB As System.Windows.Forms.TextBox
	Private WithEvents txtMarginR As System.Windows.Forms.TextBox
	Private WithEvents txtMarginL As System.Windows.Forms.TextBox
	Private WithEvents txtMarginT As System.Windows.Forms.TextBox
	Private WithEvents Label17 As System.Windows.Forms.Label
	Private WithEvents Label18 As System.Windows.Forms.Label
	Private WithEvents Label15 As System.Windows.Forms.Label
	Private WithEvents Label16 As System.Windows.Forms.Label
	Private WithEvents Frame6 As System.Windows.Forms.GroupBox
	Private WithEvents chkIgnoreColor As System.Windows.Forms.CheckBox
	Private WithEvents Frame1 As System.Windows.Forms.GroupBox
	Private WithEvents _optUnit_0 As System.Windows.Forms.RadioButton
	Private WithEvents _optUnit_1 As System.Windows.Forms.RadioButton
	Private WithEvents _optUnit_2 As System.Windows.Forms.RadioButton
	Private WithEvents frmUnit As System.Windows.Forms.GroupBox
	Private WithEvents cmdSelPaper As System.Windows.Forms.Button
	Private WithEvents txtPaperSize As System.Windows.Forms.TextBox
	Private WithEvents page As System.Windows.Forms.TabPage
	Private WithEvents Label2 As System.Windows.Forms.Label
	Private WithEvents LabelFooter As System.Windows.Forms.Label
	Private WithEvents Label3 As System.Windows.Forms.Label
	Private WithEvents LabelHeader As System.Windows.Forms.Label
	Private WithEvents ImageList1 As System.Windows.Forms.ImageList
	Private WithEvents frmZoom As System.Windows.Forms.GroupBox
	Private WithEvents optZoomType1 As System.Windows.Forms.RadioButton
	Private WithEvents optZoomType0 As System.Windows.Forms.RadioButton
	Private WithEvents Label19 As System.Windows.Forms.Label
	Private WithEvents Label12 As System.Windows.Forms.Label
	Private WithEvents Label11 As System.Windows.Forms.Label
	Private WithEvents txtZoom As System.Windows.Forms.TextBox
	Private WithEvents txtFitToPagesTall As System.Windows.Forms.TextBox
	Private WithEvents txtFitToPagesWide As System.Windows.Forms.TextBox
	Private WithEvents PictureBulb As System.Windows.Forms.Button
	Private WithEvents btnWaterMarkingSetting As System.Windows.Forms.Button
	Private WithEvents optCustomWaterMarking As System.Windows.Forms.RadioButton
	Private WithEvents optSysWaterMarking As System.Windows.Forms.RadioButton
	Private WithEvents optNoWaterMarking As System.Windows.Forms.RadioButton

	Private m_sRtId As String = ""
	''' <summary>
	''' The sheet number is kept as a zero-padded string, "001", rather than as a number.
	''' </summary>
	Private m_sSheetNo As String = "001" '分单号
	''' <summary>
	''' Starts at -1, which lies outside both values named in its comment: 0 for the whole table and
	''' 1 for a sub-sheet.
	''' </summary>
	Private m_iWhich As Integer = -1 '0:整表，1：分单
	Private m_oPropRoot As XmlElement
	Private m_oSheetNode As XmlElement
	''' <summary>
	''' Defaults to the first sub-sheet's name, which matches the default number "001".
	''' </summary>
	Private m_sSheetName As String = "分单1"
	Private m_bPaperChanged As Boolean

	Private Const cstShift As Integer = 30
	Private Const cstCustomPaper As Integer = 42

	Private m_iCmdClick As esPropName
	Private m_sFldIds As String
	Private m_sFldsNotPrint As String
	''' <summary>
	''' Typed as the editing control that a DataGridView shows while a combo-box cell is being
	''' edited.
	''' </summary>
	Private m_oDisplay As DataGridViewComboBoxEditingControl
	Private m_arrList As New ArrayList
	Private m_oESWaterMarking As ESWaterMarking
	Private m_oTxt As TextBox
	''' <summary>
	''' Created when this form is constructed rather than on first use.
	''' </summary>
	Private m_frmExp As New frmDgn_PrintExp

	Private m_oThisPaperInfo As New typePaperInfo

End Class
