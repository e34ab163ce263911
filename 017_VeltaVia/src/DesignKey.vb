' Maps an integer node type code to a bitmap file name, with several codes sharing one image.
Option Compare Text

Public Class DesignKey

    Friend Shared Function NodeIcon(ByVal tp As Integer) As String
        Select Case tp
            Case 1 : Return "Folder_64x64.bmp"  '设计库目录
            Case 12 : Return "TiXing.bmp" '检查项目目录
            Case 13, 14, 15, 16 : Return "TiXing.bmp" '提醒
            Case 17 : Return "Folder1.bmp" '文书模块目录
            Case 18, 19 : Return "WenShu1.bmp" '文书模板
            Case 20 : Return "Folder2.bmp" '流程目录
            Case 22 : Return "Flow.bmp" '流程
            Case 21 : Return "Tool.bmp" '流程工具目录
            Case 3 : Return "Procol.bmp" '样品类型目录
            ' Any code not listed above, such as 0, 2 or 11, falls back to the subsystem bitmap.
            Case Else : Return "SubSystem.bmp" '系统
        End Select
    End Function

End Class
