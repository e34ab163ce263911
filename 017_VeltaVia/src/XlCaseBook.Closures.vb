Option Compare Text
Option Explicit On
Option Strict On

Partial Friend Class XlCaseBook : Inherits XlBook
    Partial Friend Class RuleNameMatch

        Public Function Matches(ByVal r As cRuleQry) As Boolean
            ' Option Compare Text at the top of the file makes this match case-insensitive, so
            ' rule names differing only in letter case count as equal.
            Return r.RuleName = RuleName
        End Function
    End Class

    Friend Class DeleteRcTriggerCall
        Public DelRngR1 As Integer
        Public DelRngR2 As Integer
        Public RcFlag As CESEnum_TabStyle
        Public Table As XlTable
        Public Book As XlCaseBook

        Public Sub Callback(ByVal state As Object)
            ' The state argument is ignored. The delegate's Invoke runs Run synchronously on the
            ' calling thread, so DelRngR1, DelRngR2, RcFlag, Table and Book must all be set before Callback is called.
            Dim d As New Action(AddressOf Run)
            d.Invoke()
        End Sub

        Public Sub Run()
            ' The fields are passed in the order table, tab style, DelRngR1, DelRngR2, which must match the
            ' parameter order of ProcTriggerObjsOnDeleteRC.
            Book.ProcTriggerObjsOnDeleteRC(Table, RcFlag, DelRngR1, DelRngR2)
        End Sub
    End Class

    Private Structure CESType_FillProp
        Public rtId As String
        Public fldsHasAuth As String
        Public fldsHasAutoIdBefsave As String
        Public IndexSpec As String
        Public fldIdsHasAutoIdBeforeSave As String
        Public fldsHasBarcodeBefSave As String
        Public tId As Integer
        Public fldsBase64 As String
    End Structure
End Class
