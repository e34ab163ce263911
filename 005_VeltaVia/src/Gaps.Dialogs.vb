''' <summary>
''' Names the dictionary, view-class and system-variable dialogs use and nothing declares: ids into VeltaVia's string
''' table (not in the repository; LoadResString gives the caller's default text), and separators.
''' </summary>
Friend Module DialogConst
    ''' <summary>Character 47, "/": separates the levels of a class's full path (frmAdm_StdClass).</summary>
    Friend ReadOnly gsSCh47 As String = Chr(47)
    ''' <summary>Separates the names of the system-variable list (frmDgn_SelSysVar).</summary>
    Friend Const SPLITER As String = ","
    Friend Const Query_Rep_Failed As String = "Query_Rep_Failed"
    Friend Const gc_sLanguageEmpty As String = "gc_sLanguageEmpty"
    Friend Const gc_sLanguageBadName As String = "gc_sLanguageBadName"
    Friend Const FILE_DGNSYSVAR As String = "FILE_DGNSYSVAR"
End Module
