' Lets a user pick a folder, preferring the shell's Vista-style IFileOpenDialog in folder-picking
' mode and falling back to the WinForms FolderBrowserDialog. ESFolderBrowserDialog is the public
' entry point: it copies its DirectoryPath and Description into an ESFolderBrowserDialogVista and
' shows it. It reads the chosen path back only when the result is OK. If anything in that path
' throws, it shows the classic dialog instead, seeded with the same starting path.
' FolderNameEditor is attached to the Vista class as its design-time editor.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing

Public Class FolderNameEditor
	Inherits Drawing.Design.UITypeEditor
	''' <summary>
	''' Returns the incoming value unchanged, so editing through this editor never alters the
	''' property.
	''' </summary>
	Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
		Dim d As New FolderBrowserDialog()
		'上面只是摆设,别觉得奇怪
		Return value
	End Function
End Class
	
Public Class ESFolderBrowserDialog
	Public Sub New()
		m_sDescription = ""
	End Sub

	Private m_DirectoryPath As String
	Public Property DirectoryPath() As String
		Get
			Return m_DirectoryPath
		End Get
		Set(ByVal value As String)
			m_DirectoryPath = value
		End Set
	End Property

	Private m_sDescription As String
	Public Property Description() As String
		Get
			Return Me.m_sDescription
		End Get
		Set(ByVal value As String)
			Me.m_sDescription = value
		End Set
	End Property
	''' <summary>
	''' 显示打开文件的界面
	''' </summary>
	''' <param name="owner"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ShowDialog(ByVal owner As IWin32Window) As DialogResult
		' Any exception raised while creating or showing the shell dialog lands in the Catch
		' below, which switches to the classic dialog.
		Try
			Dim dialog As New ESFolderBrowserDialogVista()
			If Not String.IsNullOrEmpty(m_DirectoryPath) Then
				dialog.DirectoryPath = Me.m_DirectoryPath
			End If

			If Not String.IsNullOrEmpty(Me.m_sDescription) Then
				dialog.Description = Me.m_sDescription
			End If

			' The path is copied back only on OK; an Abort from the inner dialog is reported to
			' callers as Cancel.
			If dialog.ShowDialog(owner) = DialogResult.OK Then
				Me.m_DirectoryPath = dialog.DirectoryPath
				Return Windows.Forms.DialogResult.OK
			Else
				Return DialogResult.Cancel
			End If
		Catch ex As Exception
			' The fallback dialog is shown without the owner window and without the Description
			' text.
			Dim dialog As New FolderBrowserDialog()
			If Not String.IsNullOrEmpty(m_DirectoryPath) Then
				dialog.SelectedPath = Me.m_DirectoryPath
			End If

			If dialog.ShowDialog() = DialogResult.OK Then
				Me.m_DirectoryPath = dialog.SelectedPath
				Return DialogResult.OK
			Else
				Return DialogResult.Cancel
			End If
		End Try
	End Function

End Class

<Editor(GetType(FolderNameEditor), GetType(Drawing.Design.UITypeEditor)), System.ComponentModel.Description("提供一个Vista样式的选择文件对话框")> _
Friend Class ESFolderBrowserDialogVista
	Public Sub New()
		m_sDescription = ""
	End Sub

	#Region "属性"

	Private m_DirectoryPath As String
	Public Property DirectoryPath() As String
		Get
			Return m_DirectoryPath
		End Get
		Set(ByVal value As String)
			m_DirectoryPath = value
		End Set
	End Property

	Private m_sDescription As String
	Friend Property Description() As String
		Get
			Return Me.m_sDescription
		End Get
		Set(ByVal value As String)
			Me.m_sDescription = value
		End Set
	End Property
	#End Region

	<DllImport("shell32.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
	Private Shared Function SHILCreateFromPath(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal pszPath As String, ByRef ppId1 As IntPtr, ByRef rgfInOut As UInt32) As Int32

	End Function

	<DllImport("shell32.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
	Private Shared Function SHCreateShellItem(ByVal pidIParent As IntPtr, ByVal psfParent As IntPtr, ByVal pid1 As IntPtr, ByRef ppsi As IShellItem) As Int32

	End Function
	<DllImport("user32.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
	Private Shared Function GetActiveWindow() As IntPtr

	End Function
	Private Const ERROR_CANCELLED As Int64 = &H800704C7
	''' <summary>
	''' 显示打开文件的界面
	''' </summary>
	''' <param name="owner"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Function ShowDialog(ByVal owner As IWin32Window) As DialogResult
		Dim ownerHandle As IntPtr
		' With no owner given, the calling thread's active window becomes the parent so the dialog
		' stays modal to it.
		If owner Is Nothing Then
			ownerHandle = GetActiveWindow()
		Else
			ownerHandle = owner.Handle
		End If

		Dim dialog As IFileOpenDialog = CType((New FileOpenDialog()), IFileOpenDialog)
		dialog.SetTitle(Me.m_sDescription)
		Dim item As IShellItem

		Dim attr As UInt32
		Dim result As Int32
		Dim idlist As IntPtr
		If Not String.IsNullOrEmpty(Me.DirectoryPath) Then
			' The starting path is turned into an item ID list and then a shell item for
			' SetFolder; if either call fails, the dialog opens at its default folder. The ID list
			' is freed whether or not the shell item was created.
			result = SHILCreateFromPath(Me.DirectoryPath, idlist, attr)
			If result = 0 Then
				result = SHCreateShellItem(IntPtr.Zero, IntPtr.Zero, idlist, item)
				If result = 0 Then
					dialog.SetFolder(item)
				End If
				Marshal.FreeCoTaskMem(idlist)
			End If
		End If


		' Most of these options can be defaulted to period - including the FOS_FORCEFILESYSTEM option turned on here.
		dialog.SetOptions(FOS.FOS_PICKFOLDERS Or FOS.FOS_FORCEFILESYSTEM)
		Try
			Dim hr As UInt32 = dialog.Show(ownerHandle)
			' The hex literal is a negative Integer widened to Int64, so masking with &HFFFFFFFF
			' brings it back to 2147943623 before CUInt; without the mask CUInt would overflow.
			If hr = CUInt(ERROR_CANCELLED And &HFFFFFFFFL) Then
				Return Windows.Forms.DialogResult.Cancel
			ElseIf hr <> 0 Then
				Return Windows.Forms.DialogResult.Abort
			End If
			' GetResult reuses the item variable; FOS_FORCEFILESYSTEM makes SIGDN_FILESYSPATH
			' yield a real file system path.
			dialog.GetResult(item)
			Dim path As String
			item.GetDisplayName(SIGDN.SIGDN_FILESYSPATH, path)
			Me.DirectoryPath = path
			Return Windows.Forms.DialogResult.OK
		Catch ex As Exception
			' Any exception after showing is reported as Cancel, and DirectoryPath keeps its
			' previous value.
			Return Windows.Forms.DialogResult.Cancel
		Finally
			' Runs on every return path, including both early returns, so the COM dialog is always
			' released.
			Marshal.ReleaseComObject(dialog)
		End Try
	End Function

End Class
