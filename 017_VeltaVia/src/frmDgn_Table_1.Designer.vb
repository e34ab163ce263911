Option Compare Text

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmDgn_Table_1
    Inherits BaseDialogForm
#Region "Windows 窗体设计器生成的代码 "
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
    End Sub
    '窗体重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer
    Private WithEvents btnSelTable As System.Windows.Forms.Button
    Private WithEvents _optHeadMark_1 As System.Windows.Forms.RadioButton
    Private WithEvents _optHeadMark_0 As System.Windows.Forms.RadioButton
    Private WithEvents Label10 As System.Windows.Forms.Label
    Private WithEvents picHeadMark As System.Windows.Forms.Panel
    Private WithEvents txtTableName As System.Windows.Forms.TextBox
    Private WithEvents optAdd As System.Windows.Forms.RadioButton
    Private WithEvents cboRTTab As Ocx11.MyCbo
    Private WithEvents optMap As System.Windows.Forms.RadioButton
    Private WithEvents optNew As System.Windows.Forms.RadioButton
    Private WithEvents cboTab As Ocx11.MyCbo
    Private WithEvents pic_2 As System.Windows.Forms.PictureBox
    Private WithEvents _txtCells_1 As System.Windows.Forms.TextBox
    Private WithEvents _txtColNum_1 As System.Windows.Forms.TextBox
    Private WithEvents _txtRowNum_1 As System.Windows.Forms.TextBox
    Private WithEvents _txtColNum_0 As System.Windows.Forms.TextBox
    Private WithEvents _txtRowNum_0 As System.Windows.Forms.TextBox
    Private WithEvents _chkToR_1 As System.Windows.Forms.CheckBox
    Private WithEvents _chkToD_1 As System.Windows.Forms.CheckBox
    Private WithEvents _chkToD_0 As System.Windows.Forms.CheckBox
    Private WithEvents _chkToR_0 As System.Windows.Forms.CheckBox
    Private WithEvents _btnStyle_0 As System.Windows.Forms.Button
    Private WithEvents _btnStyle_1 As System.Windows.Forms.Button
    Private WithEvents _btnStyle_2 As System.Windows.Forms.Button
    Private WithEvents Label8 As System.Windows.Forms.Label
    Private WithEvents Label7 As System.Windows.Forms.Label
    Private WithEvents Label5 As System.Windows.Forms.Label
    Private WithEvents _Label2_0 As System.Windows.Forms.Label
    Private WithEvents Frame2 As System.Windows.Forms.GroupBox
    Private WithEvents Label9 As System.Windows.Forms.Label
    Private WithEvents pic_1 As System.Windows.Forms.PictureBox
    Private WithEvents _txtCells_0 As System.Windows.Forms.TextBox
    Private WithEvents _btnName_4 As System.Windows.Forms.Button
    Private WithEvents _btnName_2 As System.Windows.Forms.Button
    Private WithEvents _btnName_0 As System.Windows.Forms.Button
    Private WithEvents _btnName_3 As System.Windows.Forms.Button
    Private WithEvents _btnName_1 As System.Windows.Forms.Button
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents pic_0 As System.Windows.Forms.PictureBox
    Private WithEvents cmdSetDataType As System.Windows.Forms.Button
    Private WithEvents cboDataType As Ocx11.MyCbo
    Private WithEvents Label11 As System.Windows.Forms.Label
    Private WithEvents picDataType As System.Windows.Forms.Panel
    Private WithEvents cmdDelete As System.Windows.Forms.Button
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents pic_3 As System.Windows.Forms.PictureBox
    Private WithEvents _optCreate_0 As System.Windows.Forms.RadioButton
    Private WithEvents _optCreate_1 As System.Windows.Forms.RadioButton
    Private WithEvents Label6 As System.Windows.Forms.Label
    Private WithEvents pic_4 As System.Windows.Forms.PictureBox
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents btnName As System.Windows.Forms.Button
    Private WithEvents btnStyle As System.Windows.Forms.Button
    Private WithEvents chkToD As System.Windows.Forms.CheckBox
    Private WithEvents chkToR As System.Windows.Forms.CheckBox
    Private WithEvents optCreate As System.Windows.Forms.RadioButton
    Private WithEvents optHeadMark As System.Windows.Forms.RadioButton
    Private WithEvents picPage As System.Windows.Forms.Panel
    Private WithEvents txtCells As System.Windows.Forms.TextBox
    Private WithEvents txtColNum As System.Windows.Forms.TextBox
    Private WithEvents txtRowNum As System.Windows.Forms.TextBox
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cmdNext As System.Windows.Forms.Button
    Private WithEvents cmdPrev As System.Windows.Forms.Button
    Private WithEvents Line2 As System.Windows.Forms.Label
    Private WithEvents btnUp As System.Windows.Forms.Button
    Private WithEvents btnDown As System.Windows.Forms.Button
#End Region

    Private Const cstMaxPage As Short = 4
    Private m_iCurrentPage As Integer
    Private m_bOk As Boolean
    Private m_sCells As String
    Private m_sRtId As String
    Private m_sRtName As String
    Private m_bSimple As Boolean
    Private m_iRttId As Integer
    Private m_iFstPage As Integer
    Private m_iSheetId As Integer
    Private m_oXml As New System.Xml.XmlDocument
    Private m_oRoot As System.Xml.XmlElement
    Private m_iStyle As CESEnum_TabStyle
    Private m_oRepo As New ESRtTableRepo
    Private m_oXlTabs As New ESRtTables
    Private m_oXlt As ESRtTable
    Private m_oDbTabs As New ESDBTables
    Private m_oDbt As ESDBTable
    Private m_oDDs As New ESDataDomains
    Private m_oStds As New ESFillStds
    Private m_arrDD As New System.Collections.ArrayList
    Private m_arrStds As New System.Collections.ArrayList
    Private m_iOldFldsCount As Integer = 0
    Private m_sSimpleNaming As String
    Private Const cstBtnColor As Integer = 16776960
End Class
