' Collects cell results into a caller-owned Hashtable keyed by sheet, row and column, holding one
' nested Hashtable per cell. PushV and PushCell both go through PushIn to find or create that
' entry, then attach values with PubWeb.appendProp, so repeated pushes to one cell share one
' entry.
Imports ESSv

Namespace ESWeb10.ESWeb10
Friend Class EsWebPushResult
    Implements IPushResult

    Friend Shared Function joinId(sh As Integer, r As Long, c As Long) As String
        ' For sheet 2, row 5, column 3 the key is "2-5-3".
        Return sh.ToString & "-" & r.ToString & "-" & c.ToString
    End Function

    Friend Shared Function PushIn(ByRef h As Hashtable, sh As Integer, r As Integer, c As Integer) As Hashtable
        Dim k As String = joinId(sh, r, c)
        Dim o As Hashtable
        ' An existing key returns its entry unchanged, so t, r and c are set only when the entry
        ' is first created.
        If h.ContainsKey(k) Then
            o = h(k)
            'mix value
        Else
            'new val
            o = New Hashtable
            o.Add("t", sh)
            o.Add("r", r)
            o.Add("c", c)
            h.Add(k, o)
        End If
        Return o
    End Function

    'Tag push
    Public Sub PushV(ByRef h As Hashtable, sh As Integer, r As Integer, c As Integer, v As String, txt As String, fId As Integer) Implements IPushResult.PushV
        Dim o As Hashtable = PushIn(h, sh, r, c)
        PubWeb.appendProp(o, "v", v)
        PubWeb.appendProp(o, "txt", txt)
    End Sub

    Public Sub PushCell(ByRef h As Hashtable, sh As Integer, r As Integer, c As Integer, bt As Integer, f As Integer, v As String, txt As String, createdropdown As Boolean, s As String, sn As String, mia As Integer, src As String) Implements IPushResult.PushCell
        Dim o As Hashtable = PushIn(h, sh, r, c)
        PubWeb.appendProp(o, "bt", bt)
        PubWeb.appendProp(o, "f", f)
        ' Dropdown cells always get s, sn and mia but never src; other cells get s and src only
        ' when non-empty.
        If createdropdown Then
            PubWeb.appendProp(o, "v", v)
            PubWeb.appendProp(o, "txt", txt)
            PubWeb.appendProp(o, "s", s)
            PubWeb.appendProp(o, "sn", sn)
            PubWeb.appendProp(o, "mia", mia)
        Else
            If s.Length > 0 Then
                PubWeb.appendProp(o, "s", s)
            End If
            PubWeb.appendProp(o, "v", v)
            PubWeb.appendProp(o, "txt", txt)
            If src.Length > 0 Then
                PubWeb.appendProp(o, "src", src)
            End If
        End If
    End Sub
End Class

End Namespace
