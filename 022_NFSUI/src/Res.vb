Namespace My.Resources

    ''' <summary>The control's texts by id.</summary>
    Friend Class Res
        Friend Shared ReadOnly Property S00001 As String = "本地目录"
        Friend Shared ReadOnly Property S00003 As String = "大小: "
        Friend Shared ReadOnly Property S00004 As String = "  已完成: "
        Friend Shared ReadOnly Property S00005 As String = "  速度: "
        Friend Shared ReadOnly Property S00006 As String = "未知"
        Friend Shared ReadOnly Property S00007 As String = "  剩余时间: "
        Friend Shared ReadOnly Property S00008 As String = "完成"
        Friend Shared ReadOnly Property S00009 As String = "失败"
        Friend Shared ReadOnly Property S00010 As String = "用时: "
        Friend Shared ReadOnly Property S00011 As String = "  原因:"
        Friend Shared ReadOnly Property S00021 As String = "搜索"
        Friend Shared ReadOnly Property S00026 As String = "停止"
        Friend Shared ReadOnly Property S00027 As String = "Please enter a search for content"
        Friend Shared ReadOnly Property S00043 As String = "下载文件夹"
        Friend Shared ReadOnly Property S00044 As String = "下载文件"
        Friend Shared ReadOnly Property S00053 As String = "上传文件夹"
        Friend Shared ReadOnly Property S00054 As String = "上传文件"
        Friend Shared ReadOnly Property S00064 As String = "本地目录"
        Friend Shared ReadOnly Property S00065 As String = "服务器目录"
        Friend Shared ReadOnly Property S00069 As String = "选项"
        Friend Shared ReadOnly Property S00070 As String = "上传列表"
        Friend Shared ReadOnly Property S00071 As String = "下载列表"
        Friend Shared ReadOnly Property S00072 As String = "日志"
        Friend Shared ReadOnly Property S00074 As String = "状态栏"
        Friend Shared ReadOnly Property S00075 As String = "帮助"
        Friend Shared ReadOnly Property S00076 As String = "关于"
        Friend Shared ReadOnly Property S00077 As String = "工具"
        Friend Shared ReadOnly Property S00078 As String = "操作"
        Friend Shared ReadOnly Property S00079 As String = "文件"
        Friend Shared ReadOnly Property S00080 As String = "NFS"
        Friend Shared ReadOnly Property S00083 As String = "Include subfolders"
        Friend Shared ReadOnly Property S00084 As String = "Case sensitive"
    End Class

End Namespace
