' Asks the user whether to save even though fields of a report table overlap other fields. One
' overload relies on ESRtTables.FldsOverlap to detect overlaps and describe them. The other
' queries es_v_rtfs for fields on the same sheet of the same report whose cell rectangles
' intersect. Both overloads return True when nothing overlaps or the user answers Yes, and False
' otherwise.
Imports CLDBCommon


Module OverlapValidator

    ''' <summary>
    ''' When FldsOverlap reports an overlap, the text it leaves in info is appended to the prompt
    ''' below a line break.
    ''' </summary>
    Public Function CheckRtfsOverLap_(rt As ESRtTables) As Boolean
        Dim info As String = ""
        If (rt.FldsOverlap(info)) Then
            If (ErrorControl.EchoMsg(ResourceText.GetText("R21312", "本表字段与其他表字段区域有重叠，是否继续保存？重叠区域如下: ") & vbCrLf & info, MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.Yes) Then
                Return True
            Else
                Return False
            End If
        End If
        Return True
    End Function
    Public Function CheckRtfsOverLap_(r As ESRtTable) As Boolean
        '报表字段不能与其它报表字段重叠
        Dim dba As IDBAccessor, params As cESParams
        dba = DBHelper.CreateDba2Local(AppState.ConnState.db, "")
        params = New cESParams
        ' rtId, rttId
        DBHelper.SetCol(params, "RtId", r.RtId, ESDataTypes.esString, False, Nothing, False, -1)
        DBHelper.SetCol(params, "RttId", r.Id, ESDataTypes.esInteger, False, Nothing, False, -1)
        Dim rs As IESRecordset = Nothing
        Dim sql As String = ""
        ' Two rectangles overlap when, on each axis, the distance between their centres is at most
        ' the sum of their half-sizes. For example, rows 1–5 (centre 3, half 2) and rows 5–9
        ' (centre 7, half 2) give |3−7| = 4 ≤ 4, so touching edges count as an overlap.
        sql = "select t1.DtName as DtName1,t1.FldName as FldName1,t1.DataRng as DataRng1,t2.DtName as DtName2,t2.FldName as FldName2,t2.DataRng as DataRng2" & _
            " from es_v_rtfs t1, es_v_rtfs t2" & _
            " where abs((t1.Rt + t1.Rf)/2.0 - (t2.rt + t2.rf)/2.0) <= (t1.Rt - t1.Rf)/2.0 + (t2.rt - t2.rf)/2.0" & _
            " and abs((t1.Ct+t1.Cf)/2.0-(t2.Ct+t2.Cf)/2.0)<=(t1.Ct-t1.Cf)/2.0+(t2.Ct-t2.Cf)/2.0" & _
            " and t1.rtId=t2.rtId and t1.rtId= ? and t1.RttId =? and t1.sheetId =t2.sheetId and t1.rtfId<>t2.rtfId"
        rs = dba.ExecQuery(sql, params, Nothing)
        Dim checkList As String
        Dim str1 As String, str2 As String
        checkList = ""
        Dim info As String
        Using rs
            If (rs.rowCount > 0) Then
                info = ""
                Do While (rs.eof = False)
                    str1 = rs.fields("DtName1") & "." & rs.fields("FldName1") & "[" & rs.fields("DataRng1") & "]"
                    str2 = rs.fields("DtName2") & "." & rs.fields("FldName2") & "[" & rs.fields("DataRng2") & "]"
                    ' Each overlapping pair comes back twice, as (A,B) and (B,A). The reversed key
                    ' is checked against checkList so that each pair is listed only once.
                    If (PubFunc.ItemExists(str2 + str1, checkList, ",") = True) Then
                        rs.MoveNext()
                        Continue Do
                    End If
                    PubFunc.AppItemToList(str1 + str2, checkList, ",", False)
                    info = PubFunc.AppItemToList(str1 + ResourceText.GetText("R27543", "和") + str2, info, ",", False)
                    rs.MoveNext()
                Loop
                ' Returning False here still disposes rs through the Using block.
                If (ErrorControl.EchoMsg(ResourceText.GetText("R21312", "本表字段与其他表字段区域有重叠，是否继续保存？重叠区域如下: ") + vbCrLf + info, MessageBoxButtons.YesNo) <> System.Windows.Forms.DialogResult.Yes) Then
                    Return False
                End If
            End If
            rs.Close()
        End Using
        Return True
    End Function

End Module
