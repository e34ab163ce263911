' Loads, saves and transfers the table rows (and each table's field list) tied to one RtId. GetAll
' clears the list and runs two batched queries, one for tables and one for fields, then builds one
' EsMbTable per table row and lets its EsMbFields read the field recordset. Save deletes the
' stored tables for the RtId and any orphaned field rows, inserts the current tables, saves every
' table's fields on the same data access object, and commits last. The xml region writes tables
' and fields out by title only, and FromXml maps titles back to ids through an ESRtTables list.
' Failures are recorded in m_err and reported as a False return.
Imports System.Xml
Imports System.Text.RegularExpressions
Imports ESCore
Imports CLDBCommon

Public Class EsMbTables
    Inherits Bos(Of EsMbTable)

    Public Sub New()
        MyBase.New(True)
    End Sub

    ''' <summary>
    ''' connState and otherDb are passed straight to the base constructor.
    ''' </summary>
    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb, True)
    End Sub

    ''' <summary>
    ''' Tables with no match in xlTables keep their current style, and the method still returns
    ''' True, even when nothing matched.
    ''' </summary>
    Public Function CopyFromEsXlTables(ByVal xlTables As ESRtTables) As Boolean
        Try
            m_err.Reset()
            For Each tb As EsMbTable In Me.List
                Dim xlTb As ESRtTable = xlTables.ItemById(tb.rttId)
                If xlTb IsNot Nothing Then
                    tb.style = xlTb.Style
                End If
            Next
            Return True
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(21000, ex.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' rwFlag is a column name, such as R or W, that filters both tables and fields to rows where
    ''' that column equals 1; an empty rwFlag loads everything for the RtId.
    ''' </summary>
    Public Function GetAll(ByVal rtId As String, Optional ByVal rwFlag As String = "", Optional ByVal fldsHidden As String = "") As Boolean
        Try
            Dim tb As EsMbTable
            m_err.Reset()
            ' The list is cleared before validation, so any failure leaves it empty or partly
            ' filled.
            Me.Clear()
            ' The column name is formatted into the SQL text rather than bound, so only
            ' identifier-shaped names pass; for example "W" passes and "W;x" throws.
            If Not String.IsNullOrEmpty(rwFlag) AndAlso Not Regex.IsMatch(rwFlag, "^[A-Za-z_][A-Za-z0-9_]*$") Then
                Throw New ArgumentException("Invalid column name.", "rwFlag")
            End If
            ' Index 0 binds RtId and index 1 binds the flag value 1 for the first query's two
            ' placeholders.
            Dim params As New cESParams 'ES_MbRtts
            params.SetText(0, "RtId", rtId)
            If Not String.IsNullOrEmpty(rwFlag) Then
                params.SetInt(1, rwFlag, 1)
            End If
            Me.m_oDba.BeginQueryBatch()
            Dim sqlText As String = "select mbrt.*,rt.Style from es_mbrtts mbrt, es_rtts rt where mbrt.rttId = rt.rttId and mbrt.RtId=? "
            If Not String.IsNullOrEmpty(rwFlag) Then
                sqlText &= "and mbrt.{0}=? "
                sqlText = String.Format(sqlText, rwFlag)
            End If
            sqlText &= "order by mbrt.SortNo"
            Me.m_oDba.ExecQuery(sqlText, params)
            sqlText = "SELECT f.RttId,f.RtfId,f.Title,f.SortNo,f.IfHasExcelFunc,f.R,f.W " &
                " ,f1.FldName,t.SortNo,0 as Hidden " &
                " FROM ES_MbRTFS f,ES_MbRTTS t,ES_v_RTFS f1 " &
                " WHERE t.RtId=? AND f.RttId = t.RttId AND f1.RtfId = f.RtfId"
            If Not String.IsNullOrEmpty(rwFlag) Then
                ' Both the table and the field column are filtered by the same flag, so the field
                ' query needs a third bound value.
                sqlText &= " AND t.{0}=?"
                sqlText &= " AND f.{0}=?"
                sqlText = String.Format(sqlText, rwFlag)
                params.SetInt(2, rwFlag, 1)
            End If
            ' Hidden fields are added only when rwFlag is "w" or "W".
            If Not String.IsNullOrEmpty(fldsHidden) AndAlso rwFlag.Equals("w", StringComparison.CurrentCultureIgnoreCase) Then
                ' The id list is pasted into the SQL, so only comma-separated integers with
                ' optional spaces pass; "12, 34" passes and "12;34" throws.
                If Not Regex.IsMatch(fldsHidden, "^\s*\d+(\s*,\s*\d+)*\s*$") Then
                    Throw New ArgumentException("Invalid field id list.", "fldsHidden")
                End If
                ' The union adds listed fields that are not writable in any ES_MbRtfs row, as
                ' write-only rows with Hidden 1, R 0, W 1 and sort numbers 9999 and 999.
                sqlText &= " UNION " &
                " SELECT f.RttId,f.RtfId,f.FldName as Title,9999 as SortNo, 0 as IfHasExcelFunc, " &
                " 0 as R, 1 as W, f.FldName,999 as SortNo, 1 as Hidden" &
                " FROM ES_v_RTFS f " &
                " WHERE RtfId IN (<<fldsHidden>>) " &
                " AND RtfId NOT IN (SELECT RtfId FROM ES_MbRtfs WHERE W=1)"
                sqlText = sqlText.Replace("<<fldsHidden>>", fldsHidden)
            End If
            ' This ORDER BY follows the union, so it sorts the combined rows.
            sqlText &= " ORDER BY t.SortNo,f.RttId,f.SortNo"
            Me.m_oDba.ExecQuery(sqlText, params)
            ' The batch runs both queries; result 0 holds the table rows and result 1 holds the
            ' field rows.
            Me.m_oDba.ExecQueryBatch()
            If Not m_err.CheckExecIsOk(Me.m_oDba, Me.ToString) Then
                Return False
            End If
            Dim rsTable As IESRecordset = Me.m_oDba.rsListItem(0)
            ' No table rows counts as success and leaves the list empty.
            If rsTable.eof Then
                Return True
            End If
            Dim rsFld As IESRecordset = Me.m_oDba.rsListItem(1)
            tb = Nothing
            While Not rsTable.eof
                ' NewTable appends here, because no index is passed, so tables keep the SortNo
                ' order of the query.
                tb = NewTable(rsTable.fieldsInt("RttId"))
                SetTableFromRs(tb, rsTable)
                ' The same field recordset is handed to every table's GetAll; both queries sort by
                ' table SortNo, so field rows arrive grouped in table order.
                If Not tb.fields.GetAll(tb.rttId, rsFld) Then
                    m_err.CheckExecIsOk(tb.fields)
                    Return False
                End If
                rsTable.MoveNext()
            End While
            Return True
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(21001, ex.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Replaces the stored tables for rtId with the current list, then saves each table's fields,
    ''' and commits only if every step succeeds.
    ''' </summary>
    Public Function Save(ByVal rtId As String) As Boolean
        Try
            Dim tforSave As EsMbTable 'ft4save
            Dim i As Integer, j As Integer
            '1.delete from db that not Exists in Me
            m_err.Reset()
            Dim params As New cESParams
            params.SetText(0, "RtId", rtId)
            ' Table rows matching the RtId parameter are deleted first.
            If Not m_oDba.DeleteTable("ES_MbRTTS", params) Then
                m_err.CheckExecIsOk(Me.m_oDba)
                Return False
            End If
            ' Removes field rows whose table row no longer exists, which includes the fields of
            ' the tables just deleted.
            Dim sqlText As String = "delete f from ES_MbRTFS f where not exists (select * from ES_MbRTTs t where t.rttId=f.rttId)"
            If Not m_oDba.ExecSql(sqlText) Then
                m_err.CheckExecIsOk(Me.m_oDba)
                Return False
            End If
            '2.save to db
            Dim tCnt As Integer = Me.Count
            params = New cESParams
            For i = 0 To tCnt - 1
                tforSave = Me.Item(i)
                With params
                    ' j restarts at -1 for each table, so every table sets indices 0 to 8 in the
                    ' same column order.
                    j = -1
                    j += 1 : .SetInt(j, "RttId", tforSave.rttId)
                    j += 1 : .SetText(j, "RtId", rtId)
                    j += 1 : .SetText(j, "Title", tforSave.title)
                    j += 1 : .SetInt(j, "ShowStyle", tforSave.showStyle)
                    j += 1 : .SetText(j, "IndexSpec", tforSave.indexSpec)
                    j += 1 : .SetText(j, "IndexDesc", tforSave.indexDesc)
                    j += 1 : .SetInt(j, "SortNo", tforSave.sortNo)
                    j += 1 : .SetInt(j, "R", tforSave.r)
                    j += 1 : .SetInt(j, "W", tforSave.w)
                End With
            Next
            ' One insert call runs after the loop, using the parameter set built for all tables.
            If Not m_oDba.InsertTable("ES_MbRTTS", params) Then
                m_err.CheckExecIsOk(Me.m_oDba)
                Return False
            End If
            '3.more
            For i = 0 To tCnt - 1
                tforSave = Me.Item(i)
                ' Fields are saved through this object's own m_oDba, and CommitTrans below runs
                ' only after every table's fields have saved.
                If Not tforSave.fields.Save(Me.m_oDba, tforSave.rttId) Then
                    m_err.CheckExecIsOk(tforSave.fields)
                    Return False
                End If
            Next
            If Not m_oDba.CommitTrans Then
                m_err.CheckExecIsOk(Me.m_oDba)
                Return False
            End If
            Return True
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(21002, ex.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The new table goes in at idxBasedZero when it lies from 0 to Count-1 and is appended
    ''' otherwise; with Count 3, index 1 inserts at position 1, while -1 or 3 appends.
    ''' </summary>
    Public Function NewTable(ByVal rttId As Integer, Optional ByVal idxBasedZero As Integer = -1) As EsMbTable
        Dim tb As New EsMbTable
        tb.fields = New EsMbFields
        tb.rttId = rttId
        If idxBasedZero < 0 OrElse idxBasedZero > (Me.Count - 1) OrElse Me.Count <= 0 Then
            Me.Add(tb)
        Else
            Me.Insert(tb, idxBasedZero)
        End If
        Return tb
    End Function

    ''' <summary>
    ''' rtfId 0 returns False without changing the caller's rttId; otherwise rttId is reset to 0 and
    ''' set to the first table that holds the field.
    ''' </summary>
    Public Function ExistsFld(ByVal rtfId As Integer, Optional ByRef rttId As Integer = 0) As Boolean
        If rtfId = 0 Then Return False
        rttId = 0
        For Each t As EsMbTable In Me.List
            If t.fields.FindByKey(rtfId) IsNot Nothing Then
                rttId = t.rttId
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Style is read from the es_rtts column joined in GetAll's first query.
    ''' </summary>
    Private Sub SetTableFromRs(ByVal t As EsMbTable, ByVal rs As IESRecordset)
        With t
            .rttId = rs.fieldsInt("RttId")
            .title = rs.fieldsText("Title")
            .showStyle = rs.fieldsInt("ShowStyle")
            .indexSpec = rs.fieldsText("IndexSpec")
            .indexDesc = rs.fieldsText("IndexDesc")
            .sortNo = rs.fieldsInt("SortNo")
            .r = rs.fieldsInt("R")
            .w = rs.fieldsInt("W")
            .style = rs.fieldsInt("Style")
        End With
    End Sub

#Region "xml"
    ''' <summary>
    ''' Only titles and display values are written, not RttId, RtfId or IndexSpec, so FromXml has to
    ''' map titles back to ids.
    ''' </summary>
    Friend Function ToXml(ByRef sXml As String) As Boolean
        Try
            Dim doc As New XmlDocument
            Dim el As XmlElement, els As XmlElement, el1 As XmlElement
            el = doc.CreateElement("MbTables")
            Dim tb As EsMbTable, f As EsMbField
            Dim fs As EsMbFields
            For i As Integer = 0 To Me.Count - 1
                tb = Me.Item(i)
                els = doc.CreateElement("MbTable")
                With els
                    .SetAttribute("Title", tb.title)
                    .SetAttribute("ShowStyle", tb.showStyle)
                    .SetAttribute("IndexDesc", tb.indexDesc)
                    .SetAttribute("SortNo", tb.sortNo)
                    .SetAttribute("R", tb.r)
                    .SetAttribute("W", tb.w)
                End With
                el1 = doc.CreateElement("MbFields")
                fs = tb.fields
                Dim sFld As String = ""
                For j As Integer = 0 To fs.Count - 1
                    f = fs.Item(j)
                    Dim elFld As XmlElement = doc.CreateElement("MbField")
                    With elFld
                        .SetAttribute("Title", f.title)
                        .SetAttribute("SortNo", f.sortNo)
                        .SetAttribute("IfHasExcelFunc", f.ifHasExcelFunc)
                        .SetAttribute("R", f.r)
                        .SetAttribute("W", f.w)
                    End With
                    el1.AppendChild(elFld)
                Next
                ' The field element is serialized and reloaded, and the reloaded root is what gets
                ' appended under the table element.
                sFld = el1.OuterXml
                doc.LoadXml(sFld)
                el1 = doc.DocumentElement
                els.AppendChild(el1)
                el.AppendChild(els)
            Next
            sXml = el.OuterXml
            Return True
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(-1, ex.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Each table whose Title matches a name in tabs is added and saved, and unmatched tables and
    ''' fields are skipped. Attribute strings go into numeric members by implicit conversion, so a
    ''' non-numeric value throws and the method returns False.
    ''' </summary>
    Friend Function FromXml(ByRef node As XmlElement, ByVal rtId As String, ByVal tabs As ESRtTables) As Boolean
        Try
            Dim rttId As Integer
            For Each el As XmlElement In node.ChildNodes
                rttId = Me.GetRttId(el.GetAttribute("Title"), tabs)
                If rttId <> 0 Then
                    Dim tb As New EsMbTable
                    tb.rttId = rttId
                    tb.rtId = rtId
                    tb.title = el.GetAttribute("Title")
                    tb.showStyle = el.GetAttribute("ShowStyle")
                    ' IndexSpec is rebuilt from IndexDesc because ToXml does not export it.
                    tb.indexSpec = Me.GetIndexSpec(el.GetAttribute("IndexDesc"), rttId, tabs)
                    tb.indexDesc = el.GetAttribute("IndexDesc")
                    tb.sortNo = el.GetAttribute("SortNo")
                    tb.r = el.GetAttribute("R")
                    tb.w = el.GetAttribute("W")
                    Dim fs As New EsMbFields
                    tb.fields = fs
                    Dim elFs As XmlElement = el.SelectSingleNode("MbFields")
                    For Each elF As XmlElement In elFs
                        Dim rtfId As Integer = Me.GetRtfId(elF.GetAttribute("Title"), rttId, tabs)
                        If rtfId <> 0 Then
                            Dim f As New EsMbField
                            f.rtfId = rtfId
                            f.title = elF.GetAttribute("Title")
                            f.sortNo = elF.GetAttribute("SortNo")
                            f.ifHasExcelFunc = elF.GetAttribute("IfHasExcelFunc")
                            f.r = elF.GetAttribute("R")
                            f.w = elF.GetAttribute("W")
                            fs.Add(f)
                        End If
                    Next
                    ' The list is not cleared first, and Save runs after each table is added, so
                    ' each call rewrites every table collected so far for rtId.
                    Me.Add(tb)
                    If Not Me.Save(rtId) Then
                        Return False
                    End If
                End If
            Next
            Return True
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(-1, ex.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Each comma-separated item has its first and last characters stripped to get a field name,
    ''' which is then looked up in table rttId; for example "&lt;Code&gt;,&lt;Qty&gt;" with ids 5
    ''' and 7 gives "&lt;5&gt;,&lt;7&gt;". Names that are not found are dropped.
    ''' </summary>
    Private Function GetIndexSpec(ByVal indexDesc As String, ByVal rttId As Integer, ByVal tabs As ESRtTables) As String
        Dim result As String = "", arr() As String, subStr As String
        If indexDesc = "" Then
            Return result
        End If
        arr = indexDesc.Split(",")
        For Each str As String In arr
            subStr = str.Substring(1, str.Length - 2)
            For Each tb As ESRtTable In tabs
                If tb.Id = rttId Then
                    Dim cnt As Integer = tb.Fields.Count
                    For i As Integer = 0 To cnt - 1
                        If tb.Fields.Item(i).Name = subStr Then
                            result &= "," & "<" & tb.Fields.Item(i).Id & ">"
                            ' Once a name matches, the rest of the search for that item is
                            ' skipped.
                            GoTo nxtFld
                        End If
                    Next
                End If
            Next
nxtFld:
        Next
        If result <> "" Then
            ' Removes the leading comma added before the first id.
            result = result.Substring(1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the id of the first table whose Name equals dtName, or 0 if none does, and FromXml
    ''' treats 0 as a signal to skip.
    ''' </summary>
    Private Function GetRttId(ByVal dtName As String, ByVal tabs As ESRtTables) As Integer
        Dim result As Integer = 0
        For Each tb As ESRtTable In tabs
            If tb.Name = dtName Then
                result = tb.Id
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the id of the first field named title in table rttId, or 0 when the table or field
    ''' is not found.
    ''' </summary>
    Private Function GetRtfId(ByVal title As String, ByVal rttId As Integer, ByVal tabs As ESRtTables) As Integer
        Dim result As Integer = 0
        For Each tb As ESRtTable In tabs
            If tb.Id = rttId Then
                Dim cnt As Integer = tb.Fields.Count
                For i As Integer = 0 To cnt - 1
                    If tb.Fields.Item(i).Name = title Then
                        result = tb.Fields.Item(i).Id
                        Return result
                    End If
                Next
            End If
        Next
        Return result
    End Function
#End Region

End Class
