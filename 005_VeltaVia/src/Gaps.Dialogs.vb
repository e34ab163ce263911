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

''' <summary>The ids of the page-setup dialog's column titles and of its list of print variables (frmDgn_PrintProp).</summary>
Friend NotInheritable Class regtasResStringConst
    Public Const RES_STR_DbAlias As String = "RES_STR_DbAlias"
    Public Const RES_STR_CHNDBNAME As String = "RES_STR_CHNDBNAME"
    Public Const RES_STR_ExpType As String = "RES_STR_ExpType"
    Public Const RES_STR_CHNEXPRESSION As String = "RES_STR_CHNEXPRESSION"
    Public Const RES_CboItem_Desc As String = "RES_CboItem_Desc"
End Class

Namespace Global.ESDm
    ''' <summary>A watermark's kind, as the core's WaterMarking.Type draws it (frmDgn_WaterMarkingSetting).</summary>
    Public Enum WaterMarkingType
        Word = 0
        Picture = 1
    End Enum

    ''' <summary>Where the core's WaterMarking puts the mark (its Position); LRightTop is the bottom-left corner.</summary>
    Public Enum WaterMarkingPosition
        Center = 0
        LeftTop = 1
        Top = 2
        TopRight = 3
        LRightTop = 4
        Bottom = 5
        RightBottom = 6
    End Enum
End Namespace

''' <summary>The unit picker's separators (FrmPub_SelectDept): between the ids (or names …) of the units picked, and
''' between its lists of ids, names, full names, codes and path ("ids" Chr(2) "names" …, as frmDgn_WfProp splits it).</summary>
Friend Module SelectDeptConst
    Friend Const SELECT_LIST_SPLIT_CHAR As String = ","
    Friend ReadOnly NOD_IDENTIFIER_0 As String = Chr(2)
End Module

''' <summary>
''' The application chooser's names (frmDm_SelectOpenApp): the attributes of an application in the file utility's list
''' (CoCESFileUtilsLib's FileOpenas: Items/Item, as DMCode reads it), the keys of the two headings the applications go
''' under, and the image keys of their icons.
''' </summary>
Friend NotInheritable Class Sy_App
    Public Const Title As String = "sAppName"
    Public Const BODY As String = "sAppName"
    Public Const TYPE As String = "iAppType"
    Public Const ICON As String = "sAppIcon"
    Public Const RULED As String = "iAppIsOpen"
    Public Const SimpleTypeNode As String = "Recommended"
    Public Const SetECase As String = SimpleTypeNode
    Public Const SimpleTypeNode1 As String = "Other"
    Public Const UnRuledApp As String = SimpleTypeNode1
    Public Const iconindex As String = "icon"
    ''' <summary>Separates an icon's file from its index ("shell32.dll,-3").</summary>
    Public Const iconlocation As String = ","
End Class
