Option Compare Text
Option Explicit On
Option Strict On

Partial Friend Class XlCaseBook : Inherits XlBook
    Partial Friend Class u

        Public Function bi(ByVal r As cRuleQry) As Boolean
            ' Option Compare Text at the top of the file makes this match case-insensitive, so
            ' rule names differing only in letter case count as equal.
            Return r.RuleName = bh
        End Function
    End Class

    Friend Class z
        Public bj As Integer
        Public bk As Integer
        Public bl As CESEnum_TabStyle
        Public bn As XlTable
        Public bo As XlCaseBook

        Public Sub bp(ByVal a0 As Object)
            ' The argument a0 is ignored. The delegate's Invoke runs bq synchronously on the
            ' calling thread, so bj, bk, bl, bn and bo must all be set before bp is called.
            Dim d As New Action(AddressOf bq)
            d.Invoke()
        End Sub

        Public Sub bq()
            ' The fields are passed in the order table, tab style, bj, bk, which must match the
            ' parameter order of ProcTriggerObjsOnDeleteRC.
            bo.ProcTriggerObjsOnDeleteRC(bn, bl, bj, bk)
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
