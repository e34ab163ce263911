' Holds shared Integer and String codes for log kinds, report kinds, lookup modes, periods, access
' rights, data types, default cell attributes and trigger timings. It also has two helpers for
' separated string lists. Both helpers treat an item as a whole token by wrapping the list and the
' item in the separator before searching, so one item is never matched inside another.
Namespace ESWeb10.ESWeb10.inc
Public Module pubfunc

    ''' <summary>
    ''' Log kind codes 1 to 3 are plain Integers, separate from the CESEnum_LogType values that
    ''' AddLog passes to ESCore3.
    ''' </summary>
    Public Const esLogOp As Integer = 1
    Public Const esLogErr As Integer = 2
    Public Const esLogBak As Integer = 3

    Public Const esRepOther As Integer = 0
    Public Const esRepSheet As Integer = 1
    Public Const esRepBook As Integer = 2
    Public Const esRepReport As Integer = 3

    Public Const esColorSelected As Integer = 192
    Public Const esColorDefault As Integer = &H80000008

    Public Const esFocusBtnColor As Integer = &HFFFFC8

    Public Const esBKTemp As String = "T"
    Public Const esBKCase As String = "C"  '案件底稿
    Public Const esBKBook As String = "B" '手册底稿
    Public Const esBKWi As String = "W"      '工作项中的底稿

    Public Const esMin As Integer = Integer.MinValue
    ''' <summary>
    ''' id
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esById As Integer = 1
    ''' <summary>
    ''' 名称
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esByName As Integer = 2
    ''' <summary>
    ''' 编号
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esByNo As Integer = 3
    ''' <summary>
    ''' 路径
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esByRt As Integer = 4

    ''' <summary>
    ''' Both share the value 3 with esByNo, so a comparison by value cannot tell these three lookup
    ''' modes apart.
    ''' </summary>
    Public Const esByPattern As Integer = 3
    Public Const esByLogin As Integer = 3

    ''' <summary>
    ''' 按年
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esCycleYear As Integer = 1
    ''' <summary>
    ''' 按半年 
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esCycleSemiYear As Integer = 2
    ''' <summary>
    ''' 按季度
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esCycleQuarter As Integer = 3
    ''' <summary>
    ''' 按月
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esCycleMonth As Integer = 4
    ''' <summary>
    ''' 按半月
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esCycleSemiMonth As Integer = 5
    ''' <summary>
    ''' 按旬10天
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esCycleTenDay As Integer = 6
    ''' <summary>
    ''' 按周
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esCycleWeek As Integer = 7
    ''' <summary>
    ''' 按天
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esCycleDay As Integer = 8
    ''' <summary>
    ''' 按上下班
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esCycleWorkShift As Integer = 9
    ''' <summary>
    ''' 不按周期
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esCycleNo As Integer = 0
    ''' <summary>
    ''' Two separate pairs: report month codes 0 and 1, and state codes 0 for stopped and 1 for in
    ''' use.
    ''' </summary>
    Public Const esRepGenMonth As Integer = 0
    Public Const esRepFinMonth As Integer = 1
    Public Const esRTStateStop As Integer = 0
    Public Const esRTStateUse As Integer = 1
    ''' <summary>
    ''' 写入
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esACWrite As Integer = 1
    ''' <summary>
    ''' 读取
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esACRead As Integer = 2
    ''' <summary>
    ''' 创建
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esACCreate As Integer = 3
    ''' <summary>
    ''' 设计
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esACDesign As Integer = 4

    Public Const esGiveTo As Integer = 1 '指向
    Public Const esGetFrom As Integer = 2 '来源

    Public Const esDTStateInitial As Integer = 0
    Public Const esDTStateCreated As Integer = 1
    Public Const esDTStateStop As Integer = 2

    ''' <summary>
    ''' Data-type codes: 0 is none and 1 to 7 are the basic kinds. 20 to 24 form a second, separate
    ''' range.
    ''' </summary>
    Public Const esTypeNum As Integer = 1  '数字
    Public Const esTypeString As Integer = 2 '文本
    Public Const esTypeDate As Integer = 3 '日期
    Public Const esTypeLogic As Integer = 4
    Public Const esTypeVar As Integer = 5
    Public Const esTypeNone As Integer = 0
    Public Const esTypePic As Integer = 6
    Public Const esTypeLink As Integer = 7

    Public Const esTypeUrl As Integer = 20
    Public Const esTypeFp As Integer = 21
    Public Const esType2dBarcode As Integer = 22
    Public Const esTypeEncode As Integer = 23
    Public Const esTypeSign As Integer = 24

    ''' <summary>
    ''' by document
    ''' </summary>
    ''' <remarks></remarks>
    Public Const esGlWord As Integer = 1
    Public Const esGlSubject As Integer = 2

    Public Const CFtr_assigned As Integer = 0
    Public Const CFtr_fixed As Integer = 1
    Public Const CFtr_calculated As Integer = 2

    ''' <summary>
    ''' Work item states run 0 wait, 1 open, 2 close.
    ''' </summary>
    Public Const wiState_wait As Integer = 0
    Public Const wiState_open As Integer = 1 '打开了，不管有没有动写一遍
    Public Const wiState_close As Integer = 2

    ''' <summary>
    ''' These are declared without an As clause, so each constant takes the type of its literal. The
    ''' numeric ones are Integer, and the font, size, alignment, class and colour ones are String.
    ''' Together they make up one default cell attribute set.
    ''' </summary>
    Public Const AttRn = 1
    Public Const AttCn = 1
    Public Const AttAutowrap = 0
    Public Const AttFont = "宋体"
    Public Const AttFontsize = "10pt" '字号
    Public Const AttAlign = "left" '水平对齐
    Public Const AttValign = "bottom" '垂直对齐
    Public Const AttClass = "td0000"
    Public Const AttBgcolor = "#FFFFFF" '背景色
    Public Const AttFontcolor = "#000000"
    Public Const AttEnabled = 1

    ''' <summary>
    ''' Timing codes 0 to 5. esWhenRead and esBeforeSave have no As clause but are still Integer
    ''' because of their literals.
    ''' </summary>
    Public Const esManual As Integer = 0
    Public Const esAuto As Integer = 1
    Public Const esWhenNew As Integer = 2
    Public Const esWhenOpen As Integer = 3
    Public Const esWhenRead = 4
    Public Const esBeforeSave = 5

    ''' <summary>
    ''' A separate save/delete pair that reuses 0 and 1, so these values overlap esManual and
    ''' esAuto.
    ''' </summary>
    Public Const esWhenSave As Integer = 0
    Public Const esWhenDelete As Integer = 1


    Public Enum esPrintProp
        eCopies = 0
        eRange = 1
        eTarget = 2
    End Enum

    ''' <summary>
    ''' Appends itemName to the separated list unless it is already there, and always returns True.
    ''' An empty or Nothing list becomes itemName alone, with no check. With ignoreChkRepeat set, r
    ''' keeps its default of 0, so the item is appended even if it is already present.
    ''' </summary>
    Public Function f_appItemToList(ByVal itemName As String, ByRef itemList As String, Optional ByVal splitChar As String = ",", Optional ByVal ignoreChkRepeat As Boolean = False) As Boolean
        Dim r As Integer

        If itemList Is Nothing OrElse itemList.Length = 0 Then
            itemList = itemName
        Else
            If Not ignoreChkRepeat Then
                ' Wrapping both sides in splitChar matches whole items only, and the match is
                ' case-sensitive. With list "a,bc", item "b" searches ",b," in ",a,bc,", finds
                ' nothing and is appended, while "bc" is found and skipped.
                r = InStr(1, splitChar & itemList & splitChar, splitChar & itemName & splitChar, CompareMethod.Binary)
            End If
            If r = 0 Then
                itemList = itemList & splitChar & itemName
            End If
        End If

        f_appItemToList = True
    End Function

    ''' <summary>
    ''' Uses the same wrapped, case-sensitive whole-item match as f_appItemToList, and an empty or
    ''' Nothing list gives False. itemList is passed ByRef but is never changed here.
    ''' </summary>
    Public Function f_itemExists(ByVal itemName As String, ByRef itemList As String, Optional ByVal splitChar As String = ",") As Boolean
        Dim r As Integer

        If itemList Is Nothing OrElse itemList.Length = 0 Then
            Return False
        End If

        r = InStr(splitChar & itemList & splitChar, splitChar & itemName & splitChar, CompareMethod.Binary)
        Return r > 0

    End Function

    ''' <summary>
    ''' Members take implicit values 0, 1 and 2 in declaration order.
    ''' </summary>
    Public Enum wi_state1
        ' 该阶段尚未进行。
        Normal
        ' 该阶段尚未完成，仅作临时记录。
        saveTemp
        ' 该阶段已挂起
        untread
    End Enum


    Public Const kCssHidden = "xlHidden"

    ''' <summary>
    ''' 1厘米=0.3937英寸 (1英寸=2.54cm)
    ''' 创建HSSFWorkbook时，指定DPI为96
    ''' </summary>
    Public Const kDpi As Integer = 96
    ''' <summary>
    ''' Together with kDpi, a size of 12 points corresponds to 12 * 96 / 72 = 16 pixels.
    ''' </summary>
    Public Const kPtPerInch As Integer = 72

End Module
End Namespace
