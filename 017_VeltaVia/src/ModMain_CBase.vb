' Checks that the cell ranges of a table's fields fit together, raising an error at the first
' conflict. ValidFldsRng is the entry point. For series tables it runs ValidFldsRng1 three times:
' once for the headmark-0 corner field, then once for each header group (headmark 1 and 2). Other
' styles get a single run. ValidFldsRng1 compares each field's row range Rf..Rt and column range
' Cf..Ct with its group's reference field and with the earlier fields of the group. The two
' ValidFldsRngInAllTables overloads instead get conflicts from the table collection or from a
' database query, and let the user choose to continue.
Option Compare Text
Option Explicit On
Imports System.Windows.Forms
Imports ESBaseWinUI.Utils
Imports CommonTool

Module ModMain_CBase
    ''' <summary>
    ''' Returns True only when no check raised, because ValidFldsRng1 reports a conflict by raising
    ''' rather than by returning False. The series passes run in the order 0, 1, 2, so a mismatch
    ''' with the corner field is reported before any header overlap.
    ''' </summary>
    Public Function ValidFldsRng(ByRef t As ESRtTable) As Boolean
        If t.Style = CESEnum_TabStyle.seriesType Then
            ValidFldsRng = True
            '先仅检查本地点表本身
            If Not ValidFldsRng1(t) Then Exit Function
            If Not ValidFldsRng1(t, 1) Then Exit Function
            If Not ValidFldsRng1(t, 2) Then Exit Function
        Else
            Return ValidFldsRng1(t)
        End If
    End Function
    '检查地点表中的字段区域是否重叠
    Private Function ValidFldsRng1(ByRef t As ESRtTable, Optional ByVal headmark As Integer = 0) As Boolean
        ' Predefined tables skip every check.
        If t.Style = CESEnum_TabStyle.predefinedType Then Return True
        ' ctx starts as the field count, which diagnose and remedy tables loop over; series tables
        ' replace it with the size of the chosen header list.
        Dim ctx = t.Fields.Count, i As Integer, k As Integer
        Dim dtF As ESRtField = Nothing, dsF As ESRtField = Nothing, ddF As ESRtField = Nothing
        Dim dF As ESRtField = Nothing, dlF As ESRtField = Nothing
        Dim slHead1 = "", slHead2 = "", arrTmp() As String = Nothing
        ' Sorts series fields by HeadMark. The last headmark-0 field becomes dtF. The first
        ' headmark-1 and headmark-2 fields become the references dsF and ddF. The indexes of every
        ' headmark-1 and headmark-2 field are gathered into slHead1 and slHead2, which are later
        ' split on commas; other HeadMark values are ignored.
        If t.Style = CESEnum_TabStyle.seriesType Then
            For i = 0 To t.Fields.Count - 1
                Select Case t.Fields(i).HeadMark
                    Case 0
                        dtF = t.Fields(i)
                    Case 1
                        If dsF Is Nothing Then dsF = t.Fields(i)
                        PubFunc.AppItemToList(i, slHead1)
                    Case 2
                        If ddF Is Nothing Then ddF = t.Fields(i)
                        PubFunc.AppItemToList(i, slHead2)
                End Select
            Next
        Else
            ' For diagnose and remedy tables the first field is the reference, so the loop below
            ' also compares that field with itself, which always passes the equality test.
            If t.Style = CESEnum_TabStyle.iTypeTableDiagnose Then
                dsF = t.Fields(0)
            ElseIf t.Style = CESEnum_TabStyle.iTypeTableRemedy Then
                ddF = t.Fields(0)
            End If
        End If
        ' Corner pass: dtF must span exactly the rows of the headmark-1 reference and the columns
        ' of the headmark-2 reference. For example, dtF rows 2..5 against dsF rows 2..5 passes,
        ' while dsF rows 2..6 raises.
        If t.Style = CESEnum_TabStyle.seriesType And headmark = 0 Then
            If dtF.Rf <> dsF.Rf Or dtF.Rt <> dsF.Rt Then
                Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(1069), dtF.Name, dsF.Name))
            End If
            If dtF.Cf <> ddF.Cf Or dtF.Ct <> ddF.Ct Then
                Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(1070), dtF.Name, ddF.Name))
            End If
            Return True
        End If
        ' Headmark-1 group, or a diagnose table. A field whose Rf equals Rt is rejected, every
        ' field must share the reference's row range, and column ranges must not overlap.
        If t.Style = CESEnum_TabStyle.iTypeTableDiagnose Or headmark = 1 Then
            If t.Style = CESEnum_TabStyle.seriesType Then
                arrTmp = Split(slHead1, ",")
                ctx = UBound(arrTmp) + 1
            End If
            For i = 1 To ctx
                If t.Style = CESEnum_TabStyle.seriesType Then
                    dF = t.Fields(CInt(arrTmp(i - 1)))
                Else
                    dF = t.Fields(i - 1)
                End If
                If dF.Rf = dF.Rt Then
                    Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(1071), dF.Name))
                End If
                If dsF.Rf <> dF.Rf Or dsF.Rt <> dF.Rt Then
                    Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(1072), dsF.Name, dF.Name))
                End If
                If i > 1 Then
                    For k = 1 To i - 1
                        If t.Style = CESEnum_TabStyle.seriesType Then
                            dlF = t.Fields(CInt(arrTmp(k - 1)))
                        Else
                            dlF = t.Fields(k - 1)
                        End If
                        ' Two column ranges are disjoint only if the earlier one lies wholly left
                        ' or wholly right of dF; And binds tighter than Or here. Example: 1..3
                        ' against 4..6 passes since 1 and 3 are both below 4, but 2..5 against
                        ' 4..6 raises.
                        If Not (dlF.Cf < dF.Cf And dlF.Ct < dF.Cf Or dlF.Cf > dF.Ct And dlF.Ct > dF.Ct) Then
                            Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(1073), dlF.Name, dF.Name))
                        End If
                    Next
                End If
                ' Series header columns must also stay clear of the corner field's columns.
                If t.Style = CESEnum_TabStyle.seriesType Then
                    dlF = dtF
                    If Not (dlF.Cf < dF.Cf And dlF.Ct < dF.Cf Or dlF.Cf > dF.Ct And dlF.Ct > dF.Ct) Then
                        Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(1074), dlF.Name, dF.Name))
                    End If
                End If
            Next
            Return True
        End If

        ' Mirror of the headmark-1 pass with rows and columns swapped: fields share the
        ' reference's column range, and their row ranges must be disjoint.
        If t.Style = CESEnum_TabStyle.iTypeTableRemedy Or headmark = 2 Then
            If t.Style = CESEnum_TabStyle.seriesType Then
                arrTmp = Split(slHead2, ",")
                ctx = UBound(arrTmp) + 1
            End If
            For i = 1 To ctx
                If t.Style = CESEnum_TabStyle.seriesType Then
                    dF = t.Fields(CInt(arrTmp(i - 1)))
                Else
                    dF = t.Fields(i - 1)
                End If
                ' A field whose Cf equals Ct is rejected.
                If dF.Cf = dF.Ct Then Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(1075), dF.Name))
                If ddF.Cf <> dF.Cf Or ddF.Ct <> dF.Ct Then
                    Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(1076), ddF.Name, dF.Name))
                End If
                If i > 1 Then
                    For k = 1 To i - 1
                        If t.Style = CESEnum_TabStyle.seriesType Then
                            dlF = t.Fields(CInt(arrTmp(k - 1)))
                        Else
                            dlF = t.Fields(k - 1)
                        End If
                        ' Same disjoint test as for columns, applied to rows: 1..2 against 3..4
                        ' passes, 1..3 against 3..4 raises.
                        If Not (dlF.Rf < dF.Rf And dlF.Rt < dF.Rf Or dlF.Rf > dF.Rt And dlF.Rt > dF.Rt) Then
                            Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(1077), dlF.Name, dF.Name))
                        End If
                    Next
                End If
                If t.Style = CESEnum_TabStyle.seriesType Then
                    dlF = dtF
                    If Not (dlF.Rf < dF.Rf And dlF.Rt < dF.Rf Or dlF.Rf > dF.Rt And dlF.Rt > dF.Rt) Then
                        Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(1078), dlF.Name, dF.Name))
                    End If
                End If
            Next
            Return True
        End If
        ' Reached only by styles that are neither series, diagnose nor remedy, which pass
        ' unchecked.
        Return True
    End Function
    '检查所有地点表中的字段区域是否重叠
    Public Function ValidFldsRngInAllTables(ByVal ts As ESRtTables) As Boolean
        Dim str = ""
        If ts.FldsOverlap(str) Then
            If ErrorControl.EchoMsg(ResourceControl.LoadResString(1055), MessageBoxButtons.YesNo) = DialogResult.Yes Then
                Return True
            End If
            Return False
        End If
        Return True
    End Function
    '单个地点表的检查
    Public Function ValidFldsRngInAllTables(t As ESRtTable) As Boolean
        ' Runs the stored overlap query for this one table, keyed by its RtId and Id. Every
        ' returned row is treated as a conflict.
        Dim dba2 As CLDBCommon.IDBAccessor = DBHelper.CreateDba2Local(g_newConnState.db)
        Dim ep As New CLDBCommon.cESParams
        DBHelper.SetCol(ep, "cRtId", t.RtId)
        Dim tabIndex As Integer = t.Id
        DBHelper.SetCol(ep, "cId", tabIndex)
        Dim rst As CLDBCommon.IESRecordset = Nothing
        Dim SQL As String = ""
        SQL = g_SQL_ValidFldsRng
        rst = dba2.ExecQuery(SQL, ep)
        Using rst
            Dim sMessage As String, sMessage1 As String, sMessage2 As String, slError As String
            If rst.rowCount > 0 Then
                slError = ""
                Do Until rst.eof
                    ' Each row becomes one entry of table id, field name, row range text and
                    ' column range text, and the entries are joined with semicolons.
                    sMessage1 = CStr(rst.Fields("cRtId")) & ResourceControl.LoadResString(1068) & CStr(rst.Fields("cName")) & "，"
                    sMessage2 = CStr(rst.Fields("cRfRt")) & "，" & CStr(rst.Fields("cCfCt"))
                    slError = PubFunc.AppItemToList(sMessage1 & sMessage2, slError, ";")
                    rst.MoveNext()
                Loop
                sMessage = ResourceControl.LoadResString(1066) & ResourceControl.LoadResString(36802) & slError
                ' A Return inside Using still disposes the recordset; the explicit Close runs only
                ' on the path without an early return.
                If ErrorControl.EchoMsg(sMessage, MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return False
            End If
            rst.Close()
        End Using
        Return True
    End Function
End Module
