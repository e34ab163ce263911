''' <summary>
''' The options of the rules that VeltaVia's rule dialogs keep in a rule's Op, a comma-separated list of numbers: each
''' option is the number of its check box (_optOp_N), as frmDgn_RuleDet, frmDgn_RuleInsSysDT and frmDgn_RuleCaseBatch
''' write them.
''' </summary>
Friend Enum Enum_V6_Op
    V4Op_ESREG_PROC_NOCHEN = 0
    V4Op_ESREG_PROC_NOREDIR = 1
    V4Op_ESREG_PROC_ONLYPRIV = 2
    V4Op_ESREG_PROC_CHEN = 3
End Enum

''' <summary>The document rule's options (frmDgn_RuleNewWord).</summary>
Friend Enum Enum_esAppliedOp
    esUpdate = 0
    esInsertMultiple = 1
    esInsertSingle = 3
End Enum

''' <summary>The document rules' batch options (frmDgn_RuleNewWordBatch).</summary>
Friend Enum EM_NEWCASE_Op
    ncoNewWord = 0
    ncoAutoExecute = 1
    ncoWordOnProc = 3
End Enum

''' <summary>The detail rules' options, as frmDgn_RuleDet writes them one by one (frmDgn_RuleDetBatch).</summary>
Friend Enum EnumExeRuleOp
    None = 0
    Ask = 1
    Link = 2
    Upd = 3
    Pop = 4
    UpdWfTaskHis = 5
End Enum

''' <summary>The icon of a view class's node (frmDgn_TRule_Table): DesignKey.NodeIcon's list icon.</summary>
Friend Enum CESEnum_BaseTreeNode
    NodViewClass = 1
End Enum

''' <summary>The kinds of rule the run-time rule picker lists (frmRun_RuleSel), by the core's rule types.</summary>
Friend Enum RuleType
    eQuery = Enum_RuleType.eRuleQry
    eExchange = Enum_RuleType.eRuleCaxQry
    eAlter = Enum_RuleType.eRuleUpd
    etAdd = Enum_RuleType.eRuleInsDetail
    eRemove = Enum_RuleType.eRuleDelDetail
    eReport = Enum_RuleType.eRuleNewCase
    eReportDeal = Enum_RuleType.eRuleDelCase
    eCrItems = Enum_RuleType.eRuleNewWord
    eExport = Enum_RuleType.eRuleCaxWriter
End Enum

Friend Module RuleTypes
    ''' <summary>A rule type as the picker's type column holds it (the type's number as text).</summary>
    Friend Function T_Name(ByVal t As RuleType) As String
        Return CStr(CInt(t))
    End Function
End Module

''' <summary>The separator that VeltaVia's workflow designer splits its lists by (frmDgn_wf).</summary>
Friend NotInheritable Class DataTypeCS
    Friend Const VBComma As String = ","
End Class

Friend Module DialogsRulesConst
    ''' <summary>frmRun_RuleSel: ends the state part of a template id; wraps each entry of gsReportsHidden.</summary>
    Friend Const StateSplitChar As String = "|"
    Friend Const StatesBosHided As String = ";"
    ''' <summary>frmRun_PopList: the first column of a list with several choices, and the mark before each value of a
    ''' picked row's key (frmRun_PopList.ExpandCollapse builds the key so).</summary>
    Friend Const c_sGrdSelectNodeName As String = "Multi"
    Friend Const c_sItemDelimiter As String = " and displayedName "
    ''' <summary>frmDgn_ViewFld: quotes a view field's real name.</summary>
    Friend Const PureName As String = """"
    ''' <summary>frmDgn_RuleDet: what a copied rule's name gets.</summary>
    Friend Const UI_MSG_POSTITEM_SUFFIX_CP As String = "_1"
    ''' <summary>frmDgn_RuleCase_Fill: no expression type asked of the fill expression.</summary>
    Friend Const eA_Default As Enum_ExpDataType = Enum_ExpDataType.None
    ''' <summary>frmDgn_wfTask: the tokens a task's save prompt keeps for the case's number and title, the work item's
    ''' name and id (shown as the bracketed names of m_arrSysVar).</summary>
    Friend Const DOC_NUM As String = "#DOC_NUM#"
    Friend Const DOC_TITLE As String = "#DOC_TITLE#"
    Friend Const WI_NAME As String = "#WI_NAME#"
    Friend Const WI_ID As String = "#WI_ID#"

    ''' <summary>frmDgn_RuleQry: the texts of the string-table ids, one after the other.</summary>
    Friend Function LoadResStringEx(ParamArray ids() As Integer) As String
        Return String.Concat(ids.Select(Function(id) ResourceControl.LoadResString(id)))
    End Function

    ''' <summary>frmDgn_RuleQry: the items of a drop-down for its AddRange (row 0 the values, row 1 the texts), the texts
    ''' numbered from 0, or from 1 where oneBased.</summary>
    Friend Function GetCboArr(ByVal oneBased As Boolean, ParamArray texts() As String) As Object(,)
        Dim items(1, texts.Length - 1) As Object
        For i As Integer = 0 To texts.Length - 1
            items(0, i) = i - CInt(oneBased)
            items(1, i) = texts(i)
        Next
        Return items
    End Function
End Module

''' <summary>The comparison a pick list's filter item takes where its XML names none (frmRun_PopList).</summary>
Friend NotInheritable Class CESEnum_BaseOper
    Friend Const Eq As String = "="
End Class

''' <summary>The bases of the string-table ids of the query rule's batch fill (frmDgn_RuleQuery_Fld_Simple adds its offsets).</summary>
Friend Module DialogsRulesResIds
    Friend Const gCore_PubResID As Integer = 0
    Friend Const gCore_ESRule_PubResID As Integer = 0
End Module
