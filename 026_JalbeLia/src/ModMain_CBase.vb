' Checks whether the field areas of report tables overlap other field areas, and if they do, lists
' the overlaps and asks the user whether to keep saving. The first overload relies on the table
' collection's own overlap check. The second queries the field view directly for one table. Both
' return True when there is no overlap or the user answers Yes, and False when the user answers
' No.
Imports System.Windows.Forms
Imports ESCommonClass
Imports ESMServerIRpc

Module ModMain_CBase
    Public Function ValidFldsRngInAllTables(ts As ESRtTables) As Boolean
        Dim sRecords As String = "", rst As Windows.Forms.DialogResult
        ' FldsOverlap fills sRecords with the overlap text that the prompt shows.
        If ts.FldsOverlap(sRecords) = True Then
            rst = ErrorControl.EchoMsg(ResourceControl.LoadResString("R21312", "本表字段与其他表字段区域有重叠，是否继续保存？重叠区域如下: ") + vbNewLine + sRecords, MessageBoxButtons.YesNo)
            If rst = DialogResult.Yes Then
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    Public Function ValidFldsRngInAllTables(t As ESRtTable) As Boolean
        Dim dba As CLDBCommon.IDBAccessor = DBHelper.CreateDba2Local(g_newConnState.Db, "")
        Dim pc = New CLDBCommon.cESParams
        DBHelper.SetCol(pc, "RtId", t.RtId, CLDBCommon.ESDataTypes.kESDataInteger, False, Nothing, False, -1)
        Dim rttId As Integer
        rttId = t.Id
        DBHelper.SetCol(pc, "RttId", rttId, CLDBCommon.ESDataTypes.kESDataLong, False, Nothing, False, -1)
        Dim rst As CLDBCommon.IESRecordset = Nothing
        Dim sW As String = ""

        ' Two field rectangles overlap when, on both the row and the column axis, the distance
        ' between their centres is no more than the sum of their half-extents. For rows 1 to 3 and
        ' 3 to 5 the centres are 2 and 4, and that distance of 2 equals 1 + 1, so they overlap. t1
        ' is limited to the given table, while t2 can be any other field of the same report on the
        ' same sheet.
        sW = "select t1.DtName as DtName1,t1.FldName as FldName1,t1.DataRng as DataRng1," _
                     + "t2.DtName as DtName2,t2.FldName as FldName2,t2.DataRng as DataRng2" _
                     + " from es_v_rtfs t1, es_v_rtfs t2" _
                     + " where abs((t1.Rt + t1.Rf)/2.0 - (t2.rt + t2.rf)/2.0) <= (t1.Rt - t1.Rf)/2.0 + (t2.rt - t2.rf)/2.0" _
                     + " and abs((t1.Ct+t1.Cf)/2.0-(t2.Ct+t2.Cf)/2.0)<=(t1.Ct-t1.Cf)/2.0+(t2.Ct-t2.Cf)/2.0" _
                     + " and t1.rtId=t2.rtId" _
                     + " and t1.rtId= ? and t1.RttId =?" _
                     + " and t1.sheetId =t2.sheetId" _
                     + " and t1.rtfId<>t2.rtfId"
        rst = dba.ExecQuery(sW, pc, Nothing)
        Dim sRecords As String = ""
        Dim s1, s2 As String, sResult As String
        Using rst
            If rst.rowCount > 0 Then
                sResult = ""
                While (Not rst.eof)
                    s1 = rst.Fields("DtName1") & "." & rst.Fields("FldName1") & "[" & rst.Fields("DataRng1") & "]"
                    s2 = rst.Fields("DtName2") & "." & rst.Fields("FldName2") & "[" & rst.Fields("DataRng2") & "]"
                    ' Each overlapping pair comes back twice, as (a,b) and (b,a), so the reversed
                    ' key is checked to let only one direction reach the message.
                    If PubFunc.ItemExists(s2 & s1, sRecords, ",") = True Then
                        rst.MoveNext()
                        Continue While
                    Else
                        PubFunc.AppItemToList(s1 & s2, sRecords, ",", False)
                        sResult = PubFunc.AppItemToList(s1 & ResourceControl.LoadResString("R27543", "和") & s2, sResult, ",", False)
                    End If
                    rst.MoveNext()
                End While
                Dim rstDlg As Windows.Forms.DialogResult
                rstDlg = ErrorControl.EchoMsg(ResourceControl.LoadResString("R21312", "本表字段与其他表字段区域有重叠，是否继续保存？重叠区域如下: ") _
                                              + vbNewLine _
                                              + sResult,
                                              MessageBoxButtons.YesNo)
                ' On Yes, execution falls through to close the recordset and return True. When no
                ' rows come back, no prompt is shown at all.
                If rstDlg = DialogResult.Yes Then
                Else
                    Return False
                End If
            End If
            rst.Close()
        End Using
        Return True
    End Function
End Module
