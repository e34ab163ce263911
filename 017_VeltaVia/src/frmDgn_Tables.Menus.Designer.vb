Partial Class frmDgn_Tables
	Inherits BaseDialogForm
	Private WithEvents cboGrpOrdType As Ocx11.MyCbo
	Private WithEvents cboOrdNo As Ocx11.MyCbo
	Private WithEvents cboOrdType As Ocx11.MyCbo
	Private WithEvents fraTab As System.Windows.Forms.Panel
    Private WithEvents mnuTreePop As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _mnuTreePop_0 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _mnuTreePop_1 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _mnuTreePop_2 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _mnuTreePop_3 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _mnuTreePop_4 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _mnuTreePop_5 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _mnuTreePop_6 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _mnuTreePop_7 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _mnuTreePop_8 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents _mnuTreePop_9 As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuTreeAction As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
End Class
