' Builds one property table per spreadsheet cell inside the caller's hashtable, as an
' implementation of the push-result interface. PushV and PushCell both find or create the cell's
' table through GetCellTable and then add their values with PubWeb.appendProp. Repeated pushes for
' the same sheet, row and column therefore collect their properties on one shared table.
Option Strict Off
Namespace ESDLL2Web
    Class CLSeaCellPack
        Implements ESWeb10.ESWeb10.IPushResult
        Private Function GetCellId(ByVal p_sh As Integer, ByVal p_r As Long, ByVal p_c As Long) As String
            ' For example, sheet 1, row 5, column 3 gives the key "1.5.3", which is used for both
            ' lookup and insertion.
            Return p_sh.ToString & "." & p_r.ToString & "." & p_c.ToString
        End Function
        Private Function GetCellTable(ByRef p_ht As Hashtable, ByVal p_sh As Integer, ByVal p_r As Integer, ByVal p_c As Integer) As Hashtable
            Dim oCellHT As Hashtable
            Dim id As String
            id = GetCellId(p_sh, p_r, p_c)
            ' A new table starts with its sh, r and c values and is added to p_ht before it is
            ' returned, so later calls for the same cell find it again.
            If p_ht.ContainsKey(id) Then
                oCellHT = DirectCast(p_ht.Item(id), Hashtable)
            Else
                oCellHT = New Hashtable
                oCellHT.Add("sh", p_sh)
                oCellHT.Add("r", p_r)
                oCellHT.Add("c", p_c)
                p_ht.Add(id, oCellHT)
            End If
            Return oCellHT
        End Function
        Public Sub PushV(ByRef p_ht As Hashtable, ByVal p_sh As Integer, ByVal p_r As Integer, ByVal p_c As Integer, ByVal p_v As String, ByVal p_f As String, ByVal p_obj As Integer) Implements ESWeb10.ESWeb10.IPushResult.PushV
            Dim o As Hashtable = GetCellTable(p_ht, p_sh, p_r, p_c)
            ' Both values are passed on even when they are empty.
            ESWeb10.ESWeb10.PubWeb.appendProp(o, "v", p_v)
            ESWeb10.ESWeb10.PubWeb.appendProp(o, "f", p_f)
        End Sub
        Public Sub PushCell(ByRef p_ht As Hashtable, ByVal p_sh As Integer, ByVal p_r As Integer,
                            ByVal p_c As Integer, ByVal p_colspan As Integer, ByVal p_rowspan As Integer, ByVal p_td As String, ByVal p_tg As String,
                            ByVal p_hasf As Boolean, ByVal p_f As String, ByVal p_v As String, ByVal p_obj As Integer, ByVal p_tab As String) Implements ESWeb10.ESWeb10.IPushResult.PushCell
            Dim o As Hashtable = GetCellTable(p_ht, p_sh, p_r, p_c)
            ESWeb10.ESWeb10.PubWeb.appendProp(o, "colSpan", p_colspan)
            ESWeb10.ESWeb10.PubWeb.appendProp(o, "rowSpan", p_rowspan)
            ' With a formula, v and obj are also written. Without one, f and tab are written only
            ' when non-empty. In that branch p_f and p_tab must not be Nothing, because their
            ' Length is read.
            If p_hasf Then
                ESWeb10.ESWeb10.PubWeb.appendProp(o, "td", p_td)
                ESWeb10.ESWeb10.PubWeb.appendProp(o, "tg", p_tg)
                ESWeb10.ESWeb10.PubWeb.appendProp(o, "f", p_f)
                ESWeb10.ESWeb10.PubWeb.appendProp(o, "v", p_v)
                ESWeb10.ESWeb10.PubWeb.appendProp(o, "obj", p_obj)
            Else
                If p_f.Length > 0 Then
                    ESWeb10.ESWeb10.PubWeb.appendProp(o, "f", p_f)
                End If
                ESWeb10.ESWeb10.PubWeb.appendProp(o, "td", p_td)
                ESWeb10.ESWeb10.PubWeb.appendProp(o, "tg", p_tg)
                If p_tab.Length > 0 Then
                    ESWeb10.ESWeb10.PubWeb.appendProp(o, "tab", p_tab)
                End If
            End If
        End Sub
    End Class
End Namespace
