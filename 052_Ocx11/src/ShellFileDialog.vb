Imports System.Runtime.InteropServices

' The Windows shell's folder picker (shobjidl.h) that ESFolderBrowserDialogVista drives. Where COM
' can't create it, ESFolderBrowserDialog falls back to FolderBrowserDialog.

<ComImport(), Guid("DC1C5A9C-E88A-4dde-A5A1-60F82A20AEF7")>
Friend Class FileOpenDialog
End Class

<Flags()>
Friend Enum FOS As UInteger
    FOS_PICKFOLDERS = &H20
    FOS_FORCEFILESYSTEM = &H40
End Enum

Friend Enum SIGDN As UInteger
    SIGDN_FILESYSPATH = &H80058000UI
End Enum

<ComImport(), Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IShellItem
    Sub BindToHandler(pbc As IntPtr, ByRef bhid As Guid, ByRef riid As Guid, ByRef ppv As IntPtr)
    Sub GetParent(ByRef ppsi As IShellItem)
    Sub GetDisplayName(sigdnName As SIGDN, <MarshalAs(UnmanagedType.LPWStr)> ByRef ppszName As String)
    Sub GetAttributes(sfgaoMask As UInteger, ByRef psfgaoAttribs As UInteger)
    Sub Compare(psi As IShellItem, hint As UInteger, ByRef piOrder As Integer)
End Interface

<ComImport(), Guid("d57c7288-d4ad-4768-be02-9d969532d960"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IFileOpenDialog
    <PreserveSig()> Function Show(hwndOwner As IntPtr) As UInteger
    Sub SetFileTypes(cFileTypes As UInteger, rgFilterSpec As IntPtr)
    Sub SetFileTypeIndex(iFileType As UInteger)
    Sub GetFileTypeIndex(ByRef piFileType As UInteger)
    Sub Advise(pfde As IntPtr, ByRef pdwCookie As UInteger)
    Sub Unadvise(dwCookie As UInteger)
    Sub SetOptions(fos As FOS)
    Sub GetOptions(ByRef pfos As FOS)
    Sub SetDefaultFolder(psi As IShellItem)
    Sub SetFolder(psi As IShellItem)
    Sub GetFolder(ByRef ppsi As IShellItem)
    Sub GetCurrentSelection(ByRef ppsi As IShellItem)
    Sub SetFileName(<MarshalAs(UnmanagedType.LPWStr)> pszName As String)
    Sub GetFileName(<MarshalAs(UnmanagedType.LPWStr)> ByRef pszName As String)
    Sub SetTitle(<MarshalAs(UnmanagedType.LPWStr)> pszTitle As String)
    Sub SetOkButtonLabel(<MarshalAs(UnmanagedType.LPWStr)> pszText As String)
    Sub SetFileNameLabel(<MarshalAs(UnmanagedType.LPWStr)> pszLabel As String)
    Sub GetResult(ByRef ppsi As IShellItem)
    Sub AddPlace(psi As IShellItem, fdap As Integer)
    Sub SetDefaultExtension(<MarshalAs(UnmanagedType.LPWStr)> pszDefaultExtension As String)
    Sub Close(hr As Integer)
    Sub SetClientGuid(ByRef guid As Guid)
    Sub ClearClientData()
    Sub SetFilter(pFilter As IntPtr)
    Sub GetResults(ByRef ppenum As IntPtr)
    Sub GetSelectedItems(ByRef ppsai As IntPtr)
End Interface
