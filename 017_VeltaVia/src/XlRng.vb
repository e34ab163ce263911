' Holds a rectangular cell block (first and last row and column) plus a sheet index, and lets
' callers set it, read it back or copy it as a unit.
Option Compare Text

<Serializable()> _
Public Class XlRng
    Public r1 As Integer
    Public c1 As Integer
    Public r2 As Integer
    Public c2 As Integer
    Public sheetIdx As Integer
    ''' <summary>
    ''' Non-positive r1_, c1_ or sheetIdx_ keep the current value, and an omitted end copies the
    ''' start, so SetRng(3, 2) yields the single cell 3,2.
    ''' </summary>
    Sub SetRng(ByVal r1_ As Integer, ByVal c1_ As Integer, Optional ByVal r2_ As Integer = -1, _
    Optional ByVal c2_ As Integer = -1, _
    Optional ByVal sheetIdx_ As Integer = -1)
        If r1_ > 0 Then r1 = r1_
        If c1_ > 0 Then c1 = c1_
        If r2_ < 0 Then r2 = r1 Else r2 = r2_
        If c2_ < 0 Then c2 = c1 Else c2 = c2_
        If sheetIdx_ > 0 Then sheetIdx = sheetIdx_
    End Sub

    Sub GetRngInfo(ByRef r1_ As Integer, ByRef c1_ As Integer, Optional ByRef r2_ As Integer = 0, Optional ByRef c2_ As Integer = 0, Optional ByRef sheetIdx_ As Integer = 0)
        r1_ = r1
        c1_ = c1
        r2_ = r2
        c2_ = c2
        sheetIdx_ = sheetIdx
    End Sub

    Function Clone() As XlRng
        Dim r As New XlRng
        r.SetRng(r1, c1, r2, c2, sheetIdx)
        Return r
    End Function
End Class
