' Implements IPushResult by collecting pushed cell values into a caller-owned Hashtable keyed by
' "sheet-row-col". Each entry is a nested Hashtable holding the sheet id, the field id and nr, the
' cell's offset within its table. Init must run first, because lookups go through both mbTables
' and xlTables. PushV and PushCell share FindOrCreateCellInHt, which creates an entry on first use
' and skips cells whose field fails ValidateField. GetTable supplies the xlTable that the offset
' is measured against.
#If Not CLIENT_IN_JS Then
Imports System.Data.SqlClient
Imports CLDBCommon
Imports ESMbCore
Imports ESCal3.CESEnum

Namespace ESWeb10.ESWeb10
Public Class IEsWebPushResult
    Implements IPushResult

    ''' <summary>
    ''' Held as Object so that either Init overload can store its table type. Its members are then
    ''' called late-bound.
    ''' </summary>
    Private mbTables As Object
    Private xlTables As xlTables

    Public Sub Init(mbTables As ESMbTables20, xlTables As xlTables)
        Me.mbTables = mbTables
        Me.xlTables = xlTables
    End Sub

    Public Sub Init(mbTables As EsMbTables, xlTables As xlTables)
        Me.mbTables = mbTables
        Me.xlTables = xlTables
    End Sub

    Private Function GetCellInHt(sh As Integer, r As Long, c As Long) As String
        ' For example, sheet 2, row 10, column 3 gives the key "2-10-3".
        Return sh.ToString() + "-" + r.ToString() + "-" + c.ToString()
    End Function

    Private Function FindOrCreateCellInHt(ByRef h As Hashtable, sh As Integer, r As Integer, c As Integer, fId As Integer) As Hashtable
        Dim shId As Integer = 0
        Dim key As String = GetCellInHt(sh, r, c)
        ' An existing entry is returned unchanged, so its sh, fId and nr stay as set by the first
        ' push and later pushes only add properties.
        If (h.ContainsKey(key)) Then
            Return h(key)
        Else
            ' shId starts at 0 and is passed to ValidateField. The sheet recorded and used for the
            ' table lookup is shId afterwards, not the sh argument.
            If Not mbTables.ValidateField(fId, shId) Then
                Return Nothing
            End If

            '按照当前的代码设计，这里必须是相对NR和FID
            Dim fSh As New Hashtable
            h.Add(key, fSh)
            fSh.Add("sh", shId)
            fSh.Add("fId", fId)
            Dim t As xlTable = GetTable(shId, fId)
            Dim nr As Integer = 0
            ' Row-style example: r1 = 5 and row 8 give nr 3. Column-style example: c1 = 2 and
            ' column 6 give nr 4. Any other style leaves nr at 0.
            If t.Style = CESEnum_TabStyle.Table_Style_Row Then
                nr = r - t.rng.r1
            ElseIf t.Style = CESEnum_TabStyle.Table_Style_Col Then
                nr = c - t.rng.c1
            End If
            fSh.Add("nr", nr)
            Return fSh
        End If
    End Function

    Public Sub PushV(ByRef h As Hashtable, sh As Integer, r As Integer, c As Integer, v As String, txt As String, fId As Integer) Implements IPushResult.PushV
        Dim fSh As Hashtable = FindOrCreateCellInHt(h, sh, r, c, fId)
        If fSh Is Nothing Then
            Return
        End If

        PubWeb.appendProp(fSh, "v", v)
    End Sub

    Public Sub PushCell(ByRef h As Hashtable, sh As Integer, r As Integer, c As Integer, bt As Integer, fId As Integer, v As String, txt As String, createdropdown As Boolean, s As String, sn As String, mia As Integer, src As String) Implements IPushResult.PushCell
        Dim fSh As Hashtable = FindOrCreateCellInHt(h, sh, r, c, fId)
        If fSh Is Nothing Then
            Return
        End If

        PubWeb.appendProp(fSh, "v", v)
        ' Dropdown cells always get s, sn and mia. Other cells get s and src only when those
        ' strings are non-empty.
        If createdropdown = True Then
            PubWeb.appendProp(fSh, "s", s)
            PubWeb.appendProp(fSh, "sn", sn)
            PubWeb.appendProp(fSh, "mia", mia)
        Else
            If s.Length > 0 Then
                PubWeb.appendProp(fSh, "s", s)
            End If
            If src.Length > 0 Then
                PubWeb.appendProp(fSh, "src", src)
            End If
        End If
    End Sub

    Private Function GetTable(sh As Integer, fId As Integer) As xlTable
        '尽量使用相对引用和相对NR，这里不用查数据库。因为在工作表中，相对引用的sh不再是sId，而是真实的sId（这个时候这个表不再是虚表，不能用虚表来找出路径）
        Dim t As xlTable = xlTables.item(xlTable.MakeLocalName(sh))
        If t IsNot Nothing Then
            Return t
        End If

        Dim key As String = ""
        Dim macroTab As Object = mbTables.Table(sh)
        If macroTab IsNot Nothing Then
            '交给客户自己保证数据完整性吧
            If macroTab.Style = CESEnum_TabStyle.Table_Style_Dic Then
                Dim i As Integer = 0
                Dim j As Integer = 0
                Dim n As Integer = xlTables.Count()
                For i = 1 To n
                    Dim c As Integer = xlTables.item(i).fieldNum
                    For j = 1 To c
                        If xlTables.item(i)(j).fldId = fId Then
                            GoTo FOUND_SUB_STYLE
                        End If
                    Next
                Next
                ' If no field matches, key stays "" and the lookup below repeats the plain local
                ' name.
                GoTo END_OF_SUB_STYLE_SEARCH
FOUND_SUB_STYLE:
                ' The GoTo leaves both loops with i still indexing the matching table.
                Select Case xlTables.item(i).Style
                    Case CESEnum_TabStyle.Table_Style_Row
                        key = "-dr"
                    Case CESEnum_TabStyle.Table_Style_Col
                        key = "-dc"
                    Case CESEnum_TabStyle.Table_Style_Dic
                        key = "-dd"
                End Select

END_OF_SUB_STYLE_SEARCH:
                t = xlTables.item(xlTable.MakeLocalName(sh) & key)
            End If
        End If
        ' Returns Nothing when the plain-name lookup fails and the macro table is missing or not
        ' dictionary-style.
        Return t
    End Function
End Class
End Namespace
#End If
