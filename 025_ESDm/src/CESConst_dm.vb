''' <summary>
''' Shared constants: the backslash path separator and the trunk, history and baseline folder names.
''' </summary>
Module CESConst_dm
    Public Const kFolderPathNameSplitChar As String = "\"

    Public Const kDirTrunk As String = "trunk"
    Public Const kDirHistory As String = "history"
    Public Const kDirBaseline As String = "baseline"
End Module
