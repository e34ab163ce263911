' Declares integer code sets: which finished work items to show, key selectors for fetching,
' access-right kinds, give-or-get direction, and one outer-link parameter.
Option Strict On
Namespace ESWeb10.ESWeb10.inc

    Public Enum CesEnum_ShowDoneWiType
        CesShowDoneWiAll = 0
        CesShowDoneWiNo = 1   '默认不显示已完成和已删除的工作
        CesShowDoneWiFilter = 2   '用户自己定义过滤条件
    End Enum

    Public Enum esKeyNameForGet
        esById = 1
        esByName = 2
        esByNo = 3
        esByRt = 4
        ''' <summary>
        ''' esByNo, esByPattern and esByLogin are all 3, and other members reuse 1 to 7, so these
        ''' values only identify a member within its group.
        ''' </summary>
        esByPattern = 3
        esByLogin = 3
        esByRepName = 5

        esACWrite = 1
        esACRead = 2
        esACCreate = 3
        esACDesign = 4
        esACTabRead = 5
        esACTabWrite = 6
        esACTabMap = 7

        esGiveTo = 1
        esGetFrom = 2

    End Enum
    Public Enum esOuterLinkPara
        loginName = 1
    End Enum
End Namespace
