' Maps an integer type code to the full path of an icon file in the application's
' Resources\Design\Key folder, so callers get an icon path from a code alone.
Option Compare Text

Public Class DesignKey

    ''' <summary>
    ''' tp defaults to 0, which falls to Case Else, so omitting it or passing an unlisted code such
    ''' as 2 or 23 returns control.ico; the directory path and relative path are joined as text
    ''' without checking the file exists.
    ''' </summary>
    Friend Shared Function NodeIcon(Optional ByVal tp As Integer = 0) As String
        Select Case tp
            Case 1
                NodeIcon = My.Application.Info.DirectoryPath + "\Resources\Design\Key\Treenodelist.ico"
            Case 12
                NodeIcon = My.Application.Info.DirectoryPath + "\Resources\Design\Key\toolboxitem.ico"
            ' Several codes share one icon: any of 13 through 16 yields Document.ico.
            Case 13, 14, 15, 16
                NodeIcon = My.Application.Info.DirectoryPath + "\Resources\Design\Key\Document.ico"
            Case 17
                NodeIcon = My.Application.Info.DirectoryPath + "\Resources\Design\Key\contact.ico"
            Case 18, 19
                NodeIcon = My.Application.Info.DirectoryPath + "\Resources\Design\Key\testdatasourcehs.ico"
            Case 20
                NodeIcon = My.Application.Info.DirectoryPath + "\Resources\Design\Key\run.ico"
            Case 22
                NodeIcon = My.Application.Info.DirectoryPath + "\Resources\Design\Key\Exe.ico"
            Case 21
                NodeIcon = My.Application.Info.DirectoryPath + "\Resources\Design\Key\dlloutput.ico"
            Case 3
                NodeIcon = My.Application.Info.DirectoryPath + "\Resources\Design\Key\code.ico"
            Case Else
                NodeIcon = My.Application.Info.DirectoryPath + "\Resources\Design\Key\control.ico"
        End Select
    End Function
End Class
