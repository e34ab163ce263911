' Builds a filled Word document from a report template and sends it as a download. The output is a
' Word file, a PDF, or a zip holding both. Page_Load gathers values into one shared Hashtable in a
' fixed order. ApplyRule runs first and feeds rule query results through Rule_doAfterQry_ and
' MakeData_1/MakeData_n. Then MakeInputFldData adds query-string field values and
' MakeInputFldSysVar adds current-user values; both skip fields already present, so earlier
' sources win. Each entry is keyed "<table>|<style number>" and maps field names to ArrayLists of
' WordData. The table is handed to XmlWord.FillDataToWord, and the page then zips if needed, logs,
' streams the file and deletes the temporary files.
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO

Imports ICSharpCode.SharpZipLib.Checksums
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Zip.Compression

Imports ESBasic
Imports ESCore
Imports ESBasic.Helper
Imports ESCal
Imports ESDictionary
Imports adodb
Imports ESBasic.Parallel
Imports CLDBCommon
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports ESWeb10.ESWeb10.inc
Namespace ESWeb10.ESWeb10


    Partial Public Class getWordFileUrl
        Inherits ESBasePage

        ''' <summary>
        ''' Template record loaded in Page_Load from the session's "repref" id; its ExportFileType
        ''' decides the output extension, whether a zip is built and which file is sent.
        ''' </summary>
        Private m_oTmpWord As ESTmpWord
        ''' <summary>
        ''' Connected in Page_Load before ApplyRule runs, because Rule_doAfterQry_ also uses it to
        ''' download rule pictures.
        ''' </summary>
        Private m_oTmpWordRepo As New ESTmpWordRepo
        ''' <summary>
        ''' Folder "wordPic" under the chart folder where rule pictures are saved; it must be set
        ''' before ApplyRule.
        ''' </summary>
        Private m_sPicPath As String
        ''' <summary>
        ''' Word-side table definitions of the report; table lookups by name and GetFieldNameByRtfId
        ''' give the ids, styles, names and base types used to build keys and WordData items.
        ''' </summary>
        Private m_oRtTabs As ESRtTablesWord
        ''' <summary>
        ''' Second table collection of the same report, used only as an argument to ApplySimple
        ''' during rule evaluation.
        ''' </summary>
        Private m_oRtTabs_1 As ESRtTables
        ''' <summary>
        ''' Maps a picture value from a recordset to its local file path; reset on each
        ''' Rule_doAfterQry_ call that has rows, and its paths are deleted after the fill.
        ''' </summary>
        Private m_hPic As Dictionary(Of String, String)

        ''' <summary>
        ''' Without a session connection, writes a JSON error (errNum -2) and ends the response;
        ''' Response.End aborts the request thread, so the export code below does not run.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
            Dim hRes As New Hashtable
            Dim sRes As String = "{isOk:false,errNum:-2,errMsg:'error'}"
            If Session("conn") Is Nothing Then
                hRes.Add("isOk", False)
                hRes.Add("errNum", -2)
                hRes.Add("errMsg", mRm.GetString("S00272"))
                sRes = JsonTools.toJson(hRes, False)
                ' Echoes an id derived from the request headers so the client can match this error
                ' response to its request.
                Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
                Response.Write(sRes)
                Response.Flush()
                Response.End()
                Response.Close()
            End If
            ' All export work happens only when the connection's feature value exceeds 3;
            ' otherwise the page writes nothing further.
            If Me.thisConn.feature > 3 Then
                Dim sLogOrgSpec As String
                Dim sFileRealName As String
                Dim sChartPath As String
                Dim hData As Hashtable
                Dim oLogItem As ESLogItem
                Dim sTempTileName As String
                Dim oLogRepo As ESLogRepo
                Dim oRtTabWRepo As New ESRtTableWordRepo


                Dim oRtTabRepo As New ESRtTableRepo
                Dim sZIPFullName As String
                Dim sPDFFullName As String
                Dim aryFileName() As String

                Randomize()
                sTempTileName = DateAndTime.Timer & Rnd()
                ' Every generated file (Word, PDF, zip, pictures) is written under this folder and
                ' removed again at the end of the request.
                sChartPath = Server.MapPath("../chart") & "\"
                ' Path.GetFileName keeps only the name part of the query value. Names without a
                ' .doc/.docx ending get ".docx", e.g. "report" becomes "report.docx", while
                ' "a.doc" stays unchanged.
                sFileRealName = Path.GetFileName(Request.QueryString("fileRealName").ToString())
                If sFileRealName.ToLower.EndsWith(".doc") = False AndAlso sFileRealName.ToLower.EndsWith(".docx") = False Then
                    sFileRealName &= ".docx"
                End If
                m_oTmpWordRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                m_oTmpWord = m_oTmpWordRepo.GetOne(Session("repref"), CESEnum_KeyName.Id, True, "", False)
                ' For PDF-only export the target name switches to .pdf before the fill, so
                ' FillDataToWord writes the PDF path. E.g. "x.docx" gives "x.pdf" through the
                ' first Replace, and "x.doc" through the second.
                If m_oTmpWord.ExportFileType = CESEnum_ExportFileType.PDF Then
                    sFileRealName = sFileRealName.Replace(".docx", ".pdf").Replace(".doc", ".pdf")
                End If

                m_sPicPath = sChartPath & "wordPic"
                oRtTabWRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                ' Word-side tables drive field-name mapping; the collection loaded next is only
                ' passed to rule evaluation.
                m_oRtTabs = oRtTabWRepo.GetRtTablesOnRt(Session("repref"))
                oRtTabRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                m_oRtTabs_1 = oRtTabRepo.GetRtTablesOnRt(Session("repref"), False)
                hData = New Hashtable

                ' Order matters: rule results fill hData first, then query-string inputs and
                ' user-info values, which never overwrite a field already present.
                ApplyRule(hData)
                MakeInputFldData(hData)
                MakeInputFldSysVar(hData)
                Try
                    ' Negative results mean the fill failed. Only -1 and -2 have their own
                    ' messages; other negative values return without a message.
                    ' The core's FillDataToWord takes the tables as dictionaries, and the user's connection state.
                    Dim dData = hData.Keys.Cast(Of String)().ToDictionary(Function(t) t, Function(t) CType(hData(t), Hashtable).Keys.Cast(Of String)().ToDictionary(Function(f) f, Function(f) CType(hData(t), Hashtable)(f)))
                    ' dData keeps the two-level shape of hData (table key, then field name), and
                    ' each field value stays the ArrayList of WordData built earlier.
                    Dim nRet As Integer = XmlWord.FillDataToWord(m_oTmpWord, dData, sChartPath & sFileRealName, thisConn.m_stateForEsCore3)
                    If nRet < 0 Then
                        If nRet = -1 Then
                            errWindow.innerScript(Me, "alert('" & mRm.GetString("S58564") & "')", "JavaScript", "showMsgClientScript", True, 0)
                        ElseIf nRet = -2 Then
                            errWindow.innerScript(Me, "alert('" & mRm.GetString("S58566") & "')", "JavaScript", "showMsgClientScript", True, 0)
                        End If

                        Return
                    End If
                Catch ex As Exception
                    ' Any exception from the conversion or the fill is shown as an alert and the
                    ' method returns without streaming a file.
                    errWindow.innerScript(Me, "alert('" & ex.Message & "')", "JavaScript", "showMsgClientScript", True, 0)
                    Return

                End Try
                '删除临时图片

                If Not m_hPic Is Nothing AndAlso m_hPic.Count > 0 Then
                    ' Pictures downloaded for rule fields are removed once the fill has finished;
                    ' paths already gone are skipped.
                    For Each sPicPath As String In m_hPic.Values
                        If FileIO.FileSystem.FileExists(sPicPath) Then
                            FileIO.FileSystem.DeleteFile(sPicPath)
                        End If

                    Next
                End If


                sLogOrgSpec = mRm.GetString("S5801")
                ' Records the export in the log against the template's report id and name.
                oLogItem = New ESLogItem(sLogOrgSpec, mRm.GetString("S00649") & ":" & m_oTmpWord.RtName & "," & mRm.GetString("S5801"), CESEnum_AppNo.Report, CESEnum_LogType.ExportReportPageAction, "")
                oLogItem.RtId = m_oTmpWord.RtId
                oLogItem.RtName = m_oTmpWord.RtName
                oLogRepo = New ESLogRepo
                oLogRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                oLogRepo.Add(oLogItem, Nothing)

                ' Both derived names come from the final target name, e.g. "sales.docx" gives
                ' "sales.zip" and "sales.pdf"; for PDF-only export sPDFFullName equals
                ' sFileRealName.
                sZIPFullName = sFileRealName.Replace(".docx", ".zip").Replace(".doc", ".zip")
                sPDFFullName = sFileRealName.Replace(".docx", ".pdf").Replace(".doc", ".pdf")
                ReDim aryFileName(1)
                ' For PDFAndWord the fill is expected to leave both the PDF and the Word file in
                ' the chart folder; both go into one zip.
                If m_oTmpWord.ExportFileType = CESEnum_ExportFileType.PDFAndWord Then
                    aryFileName(0) = sPDFFullName
                    aryFileName(1) = sFileRealName
                    Dim oZipOutPutStream As New ZipOutputStream(File.Create(sChartPath & sZIPFullName))
                    Dim oCrc32 As New Crc32

                    ' Level 0 stores the entries without compression.
                    oZipOutPutStream.SetLevel(0)

                    Try
                        For i As Integer = 0 To 1
                            Dim oSourseStream As FileStream = File.OpenRead(sChartPath & aryFileName(i))
                            ' The whole source file is read into memory, so size and CRC can be
                            ' set on the entry before its data is written.
                            Dim data(CInt(oSourseStream.Length - 1)) As Byte
                            oSourseStream.Read(data, 0, data.Length)
                            Dim oEntry As ZipEntry
                            oEntry = New ZipEntry(aryFileName(i))
                            oEntry.DateTime = DateTime.Now
                            oEntry.Size = oSourseStream.Length
                            oSourseStream.Close()
                            ' The checksum object is shared across both entries, so it is reset
                            ' before each file.
                            oCrc32.Reset()
                            oCrc32.Update(data)
                            oEntry.Crc = oCrc32.Value
                            oZipOutPutStream.PutNextEntry(oEntry)
                            oZipOutPutStream.Write(data, 0, data.Length)
                        Next
                    Catch ex As Exception

                    Finally
                        ' Finally always finishes and closes the zip, even when an entry fails;
                        ' the Catch above keeps such errors silent, so the zip holds whichever
                        ' entries were written.
                        oZipOutPutStream.Finish()
                        oZipOutPutStream.Close()
                    End Try
                End If
                Dim exportName As String
                ' Chooses which file to send: the Word name, the PDF name or the zip name,
                ' matching the three export types.
                Select Case m_oTmpWord.ExportFileType
                    Case CESEnum_ExportFileType.Word
                        exportName = sFileRealName
                    Case CESEnum_ExportFileType.PDF
                        exportName = sPDFFullName
                    Case CESEnum_ExportFileType.PDFAndWord
                        exportName = sZIPFullName
                End Select


                Response.AddHeader("Content-Type", "application/octet-stream;")
                ' Server.UrlEncode turns spaces into "+", which are replaced with "%20" so the
                ' browser shows spaces in the saved name.
                Response.AddHeader("Content-Disposition", "attachment;filename=" & Server.UrlEncode(exportName).Replace("+", "%20"))

                Response.ContentEncoding = System.Text.Encoding.Default
                Response.WriteFile(sChartPath & exportName)
                Response.Flush()
                ' Temporary outputs are deleted after the response is flushed; each delete is
                ' guarded because not every export type creates all three files.
                If IO.File.Exists(sChartPath & sFileRealName) Then
                    IO.File.Delete(sChartPath & sFileRealName)
                End If
                If IO.File.Exists(sChartPath & sPDFFullName) Then
                    IO.File.Delete(sChartPath & sPDFFullName)
                End If
                If IO.File.Exists(sChartPath & sZIPFullName) Then
                    IO.File.Delete(sChartPath & sZIPFullName)
                End If
                Response.End()
                Response.Close()
            End If
        End Sub
        Private Sub MakeInputFldData(ByRef data As Hashtable)
            Dim sData As String
            Dim aryTemp() As String

            sData = Request.QueryString("fldVal").ToString()
            ' An empty fldVal adds nothing.
            If String.IsNullOrEmpty(sData) Then Return

            Dim word_result As String = sData
            aryTemp = word_result.Split(";")
            Dim sTmpArr2() As String
            Dim oTab As ESRtTableWord
            Dim oFld As ESRtFieldWord
            Dim sTblCode As String
            Dim sTblName As String
            Dim sFldName As String
            Dim nIdx As Integer
            Dim ht As Hashtable
            Dim oRecordItems As ArrayList
            Dim oItem As WordData

            Dim sFldValue As String
            Dim tblCode As String
            For nIdx = 0 To aryTemp.Length - 1

                ' "@@@" contains no regex metacharacters, so Regex.Split here acts as a plain
                ' string split.
                sTmpArr2 = Regex.Split(aryTemp(nIdx), "@@@")
                sFldName = sTmpArr2(0)
                sFldValue = sTmpArr2(1)
                ' The part before the dot names the table in m_oRtTabs; the part after it
                ' (sTblCode) names the field within it.
                sTblName = sFldName.Split(".")(0)
                sTblCode = sFldName.Split(".")(1)
                oTab = m_oRtTabs.Item(sTblName)
                oFld = oTab.Fields.Item(sTblCode)

                ' Concatenating the enum style with "&" yields its numeric value, so this key
                ' matches the CInt(style) keys built in MakeData_1 and MakeData_n.
                tblCode = "T" & oTab.Id
                Dim nStyle As CESEnum_TabStyle = m_oRtTabs.Item(sTblName).Style
                If data.ContainsKey(tblCode & "|" & nStyle) Then
                    ht = data.Item(tblCode & "|" & nStyle)
                    ' A field already in this table's entry, e.g. from a rule, keeps its existing
                    ' value.
                    If ht.ContainsKey(sTblCode) Then
                        Continue For
                    End If
                Else
                    ht = New Hashtable()
                End If


                oRecordItems = New ArrayList()

                oItem = New WordData
                oItem.BaseType = oFld.BaseType
                oItem.Val = sFldValue
                oRecordItems.Add(oItem)
                ht.Add(sTblCode, oRecordItems)
                ' When the entry already exists, ht is that same Hashtable, so this reassignment
                ' leaves the entry unchanged.
                If data.ContainsKey(tblCode & "|" & nStyle) Then
                    data.Item(tblCode & "|" & nStyle) = ht
                Else
                    data.Add(tblCode & "|" & nStyle, ht)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Collects the StdIds of General-type fields across the report's Word tables and loads
        ''' those standards. It then reads the current user's info into a dictionary. Each
        ''' standard's user value, found through its BuiltInId key, is written into every field that
        ''' references that standard, unless the field is already filled.
        ''' </summary>
        Private Sub MakeInputFldSysVar(ByRef data As Hashtable)
            Dim oTabRepo As New ESDBTableWordRepo
            Dim tabs As ESDBTablesWord
            Dim ht As Hashtable
            Dim oRecordItems As ArrayList
            Dim oItem As WordData
            Dim sStdIds As String = ""
            oTabRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            Dim filterTable As New CESType_FilterTable
            filterTable.rtId = Session("repref")
            tabs = oTabRepo.GetAll(filterTable, True, False, False)
            For Each tabItem As ESDBTableWord In tabs
                For Each fldItem As ESDBFieldWord In tabItem.Fields
                    If fldItem.StdType = CESEnum_StdType.General Then
                        ' Appends each qualifying StdId to sStdIds with "," as the separator.
                        f_appItemToList(CStr(fldItem.StdId), sStdIds, ",", False)
                    End If
                Next
            Next
            ' Without any General-type field, no standards or user info are loaded.
            If String.IsNullOrEmpty(sStdIds) Then Return
            Dim oStdRepo As New ESFillStdRepo
            Dim stds As ESFillStds
            Dim filter As New CESType_FilterDropdown
            oStdRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            filter.stdType = CESEnum_StdType.General
            filter.Ids = sStdIds
            stds = oStdRepo.GetAll(filter)
            If stds Is Nothing Then Return
            Dim oUserMgr As New cESM
            oUserMgr.Connect(thisConn.m_stateForEsCore3, "", "")

            Dim dic As New Dictionary(Of String, Object)
            ' Loads the logged-in user's info into dic; getUserInfoKey maps a standard's BuiltInId
            ' to the key used in dic.
            oUserMgr.getUserInfo(dic, thisConn.m_stateForEsCore3.loginInfo.userId, True)
            Dim val As Object
            Dim strTempTblName As String
            For Each pItem As StdBase In stds
                val = dic.Item(oUserMgr.getUserInfoKey(pItem.BuiltInId))
                For Each tabItem As ESDBTableWord In tabs
                    For Each fldItem As ESDBFieldWord In tabItem.Fields
                        If fldItem.StdId = pItem.Id Then
                            ' The key is built the same way as in MakeInputFldData, so user values
                            ' land in the same table entry as query-string values.
                            strTempTblName = "T" & m_oRtTabs.Item(tabItem.Name).Id
                            Dim nStyle As CESEnum_TabStyle = m_oRtTabs.Item(tabItem.Name).Style
                            If data.ContainsKey(strTempTblName & "|" & nStyle) Then
                                ht = data.Item(strTempTblName & "|" & nStyle)
                                ' Fields already filled by a rule or a query-string value are
                                ' skipped.
                                If ht.ContainsKey(fldItem.Name) Then
                                    Continue For
                                End If
                            Else
                                ht = New Hashtable()
                            End If

                            oRecordItems = New ArrayList()
                            oItem = New WordData
                            oItem.BaseType = fldItem.BaseType
                            oItem.Val = val

                            oRecordItems.Add(oItem)

                            ht.Add(fldItem.Name, oRecordItems)
                            If data.ContainsKey(strTempTblName & "|" & nStyle) Then
                                data.Item(strTempTblName & "|" & nStyle) = ht
                            Else
                                data.Add(strTempTblName & "|" & nStyle, ht)
                            End If
                        End If
                    Next
                Next
            Next
        End Sub
        ''' <summary>
        ''' Loads the report's rules with SuperRuleType 1 and queues them in a cRuleAgent. It then
        ''' pops and evaluates one rule at a time. For each rule it resolves input variables from
        ''' the query string, runs ApplySimple, and merges the resulting recordset into data through
        ''' Rule_doAfterQry_.
        ''' </summary>
        Private Sub ApplyRule(ByRef data As Hashtable)
            Dim ruleRepo As New cRuleQryRepo
            ruleRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            Dim filter As New CESType_FilterRule
            filter.rtIds = Session("repref")
            filter.SuperRuleType = 1
            Dim rule As cRuleQry
            Dim rules As cRuleQrys = ruleRepo.GetAll(filter)

            '1. 入队
            Dim oAgent As New cRuleAgent()
            oAgent.Connect(thisConn.m_stateForEsCore3, "", "")
            With oAgent
                For Each rule In rules
                    oAgent.AppendRuleObj(rule)
                Next

                '2.出队
                oAgent.Pop(rule)


                ' Pop runs before this check; a Nothing rule ends the method before any query
                ' runs.
                If rule Is Nothing Then Exit Sub
                Dim bExit As Boolean
                Dim inputVarNames As String
                Dim rs As IESRecordset

                Dim inputVar_String As String
                Do

                    ' getInputVar gives the variable names the rule needs; only when there are
                    ' some are values pulled from the "params" query string, otherwise InputVar is
                    ' cleared.
                    inputVarNames = .getInputVar(rule.RuleSpec)
                    If Len(inputVarNames) > 0 Then

                        inputVar_String = GetInputVar(inputVarNames)
                        .InputVar = inputVar_String
                    Else
                        .InputVar = ""
                    End If


                    '3计算
                    rs = .ApplySimple(rule.RuleSpec, 0, 1, "", "", Session("repref"), "", Me.m_oRtTabs_1)
                    ' A nonzero agent error becomes an exception. ApplyRule is called before the
                    ' Try in Page_Load, so that Try does not catch it.
                    If .ErrNumber <> 0 Then Err.Raise(.ErrNumber, , .ErrDescription)
                    Rule_doAfterQry_(rs, data, rule)


                    '4出队
                    If Not .IsEmpty Then

                        ' Takes the next queued rule; when the queue is empty, bExit ends the
                        ' loop.
                        .Pop(rule)
                    Else

                        bExit = True
                    End If

                Loop Until bExit Or .ErrNumber <> 0
            End With
        End Sub

        ''' <summary>
        ''' Skips empty recordsets. Otherwise it joins every ESADOC-typed cell into a
        ''' comma-separated list, e.g. "a.png" and "b.png" give "a.png,b.png", and downloads those
        ''' pictures into m_sPicPath. The result goes by the rule's destination style: single-style
        ''' tables to MakeData_1, all others to MakeData_n.
        ''' </summary>
        Private Sub Rule_doAfterQry_(ByVal rs As CLDBCommon.IESRecordset, ByRef data As Hashtable, ByVal rule As cRuleQry)
            If rs.rowCount = 0 Then
                Exit Sub
            End If
            ' Cleared before the scan, so a rule with no picture columns leaves m_hPic as Nothing.
            m_hPic = Nothing
            Dim nRowIdx, nFldIdx, nRowNum, nFldNum As Integer
            Dim pics As String = ""
            nFldNum = rs.fieldCount
            nRowNum = rs.rowCount
            For nRowIdx = 0 To nRowNum - 1
                For nFldIdx = 0 To nFldNum - 1
                    If rs.fieldType(nFldIdx) = CLDBCommon.ESDataTypes.ESADOC Then
                        pics = IIf(pics = "", "", pics & ",") & rs.fields(nFldIdx, "")
                    End If
                Next
                rs.MoveNext()
            Next
            ' The scan left the cursor past the last row; rewinding lets MakeData_1/MakeData_n
            ' read from the first row.
            rs.MoveFirst()
            If pics <> "" Then
                m_hPic = m_oTmpWordRepo.GetPicsToLocal(pics, m_sPicPath)
            End If

            If rule.FillManner.DestTabStyle = CESEnum_TabStyle.single Then
                Me.MakeData_1(rs, data, rule.DestTabLocalName, m_hPic)
            Else
                Me.MakeData_n(rs, data, rule.DestTabLocalName, m_hPic, rule.FillManner.DestTabStyle)
            End If

        End Sub
        ''' <summary>
        ''' Builds a field-name to list-of-WordData map from the recordset, one item per row. Column
        ''' names carry a one-character prefix before a numeric field id, e.g. "x12" gives id 12.
        ''' Columns without a matching field are skipped. The result is merged under
        ''' "localName|single", replacing the lists of fields that already exist and adding new
        ''' ones.
        ''' </summary>
        Private Sub MakeData_1(ByVal rs As CLDBCommon.IESRecordset, ByRef data As Hashtable, ByVal localName As String, ByVal pic As Dictionary(Of String, String))
            If thisConn.feature <= 3 Then Return
            Dim dataOfTable As Hashtable
            Dim oFld As ESDBFieldWord
            Dim oRecords As ArrayList
            Dim nRowIdx As Int32
            Dim nColIdx As Int32
            Dim nRowNum As Int32
            Dim nColNum As Int32
            Dim oItem As WordData
            dataOfTable = New Hashtable()

            nColNum = rs.fieldCount
            nRowNum = rs.rowCount
            For nRowIdx = 0 To nRowNum - 1
                For nColIdx = 0 To nColNum - 1

                    oItem = New WordData

                    oFld = m_oRtTabs.GetFieldNameByRtfId(CInt(rs.fieldName(nColIdx).Substring(1)))
                    If oFld Is Nothing Then
                        Continue For
                    End If

                    ' Row 0 creates each field's list; later rows fetch the same list and append
                    ' to it.
                    If nRowIdx = 0 AndAlso Not dataOfTable.Contains(oFld.Name) Then
                        oRecords = New ArrayList()
                    Else
                        oRecords = dataOfTable(oFld.Name)
                    End If

                    oItem.BaseType = oFld.BaseType
                    ' PicUrl values are swapped for the local downloaded path when the picture map
                    ' has that value; otherwise the raw value is kept.
                    If oItem.BaseType = CESEnum_BaseType.PicUrl AndAlso Not pic Is Nothing AndAlso pic.Count > 0 Then
                        If pic.ContainsKey(rs.fields(nColIdx, "")) Then
                            oItem.Val = pic.Item(rs.fields(nColIdx, ""))
                        Else
                            oItem.Val = rs.fields(nColIdx, "")
                        End If
                    Else
                        oItem.Val = rs.fields(nColIdx, "")
                    End If


                    oRecords.Add(oItem)

                    ' On later rows this stores back the same list object, so the map keeps one
                    ' list per field.
                    If dataOfTable.ContainsKey(oFld.Name) Then
                        dataOfTable(oFld.Name) = oRecords
                    Else
                        dataOfTable.Add(oFld.Name, oRecords)
                    End If


                Next
                rs.MoveNext()
            Next

            '3. 将新数据合并到 Repository中
            If dataOfTable.Count > 0 Then

                Dim tmp As Hashtable
                Dim sFldCode As String

                Dim keyName As String = localName & "|" & CInt(CESEnum_TabStyle.single)
                ' Replacing whole lists means a later single-style rule overwrites an earlier
                ' rule's values for the same field.
                If data.ContainsKey(keyName) Then
                    tmp = data.Item(keyName)

                    For Each sFldCode In dataOfTable.Keys
                        If tmp.ContainsKey(sFldCode) Then
                            tmp.Item(sFldCode) = dataOfTable.Item(sFldCode)
                        Else
                            tmp.Add(sFldCode, dataOfTable.Item(sFldCode))
                        End If
                    Next
                Else
                    data.Add(localName & "|" & CInt(CESEnum_TabStyle.single), dataOfTable)
                End If

            End If
        End Sub
        ''' <summary>
        ''' Builds per-field row lists like MakeData_1 and keys the merge with the passed style.
        ''' Rows from another rule for the same table are appended, not replaced. E.g. a field with
        ''' 2 rows from one rule and 3 from the next ends with 5 items.
        ''' </summary>
        Private Sub MakeData_n(ByVal rs As CLDBCommon.IESRecordset, ByRef data As Hashtable, ByVal localName As String, ByVal pic As Dictionary(Of String, String), ByVal style As CESEnum_TabStyle)
            If thisConn.feature <= 3 Then Return
            Dim dataOfTable As Hashtable
            Dim oFld As ESDBFieldWord
            Dim oRecords As ArrayList
            Dim nRowIdx As Int32
            Dim nColIdx As Int32
            Dim nRowNum As Int32
            Dim nColNum As Int32
            Dim oItem As WordData
            dataOfTable = New Hashtable()

            nColNum = rs.fieldCount
            nRowNum = rs.rowCount
            For nRowIdx = 0 To nRowNum - 1
                For nColIdx = 0 To nColNum - 1

                    oItem = New WordData
                    oFld = m_oRtTabs.GetFieldNameByRtfId(CInt(rs.fieldName(nColIdx).Substring(1)))
                    If oFld Is Nothing Then
                        Continue For
                    End If
                    If nRowIdx = 0 AndAlso Not dataOfTable.Contains(oFld.Name) Then
                        oRecords = New ArrayList()
                    Else
                        oRecords = dataOfTable(oFld.Name)
                    End If

                    oItem.BaseType = oFld.BaseType
                    ' Unlike MakeData_1, PicUrl values are read from the picture map directly,
                    ' with no fallback to the raw value.
                    If oItem.BaseType = CESEnum_BaseType.PicUrl AndAlso Not pic Is Nothing Then
                        oItem.Val = pic.Item(rs.fields(nColIdx, ""))
                    Else
                        oItem.Val = rs.fields(nColIdx, "")
                    End If


                    oRecords.Add(oItem)

                    If dataOfTable.ContainsKey(oFld.Name) Then
                        dataOfTable(oFld.Name) = oRecords
                    Else
                        dataOfTable.Add(oFld.Name, oRecords)
                    End If


                Next
                rs.MoveNext()
            Next

            '3. 将新数据合并到 Repository中
            If dataOfTable.Count > 0 Then
                Dim fldCode As WordData
                Dim keyName As String = localName & "|" & CInt(style)
                Dim sFldCode As String
                If Not data.ContainsKey(keyName) Then
                    data.Add(keyName, dataOfTable)
                Else
                    Dim hTmp As Hashtable = data.Item(keyName)


                    For Each sFldCode In dataOfTable.Keys
                        If hTmp.ContainsKey(sFldCode) Then


                            ' Appends each new row item to the field's existing list, keeping
                            ' earlier rules' rows first.
                            For Each fldCode In dataOfTable.Item(sFldCode)
                                CType(hTmp.Item(sFldCode), ArrayList).Add(fldCode)
                            Next
                        Else
                            hTmp.Add(sFldCode, dataOfTable.Item(sFldCode))
                        End If

                    Next
                End If

            End If
        End Sub

        Private Function GetInputVar(ByVal paramNames As String) As String
            Dim nTabIdx As Integer
            Dim nFldIdx As Integer
            Dim inputVar As String = Request.QueryString("params").ToString()

            Dim strTmp As String = ""
            Dim aryParamName() As String
            Dim aryVarValue() As String
            Dim strVarName As String
            Dim strVarValue As String

            aryParamName = paramNames.Split(",")
            aryVarValue = inputVar.Split(";")
            For nTabIdx = 0 To aryVarValue.Length - 1
                For nFldIdx = 0 To aryParamName.Length - 1

                    strVarName = Regex.Split(aryVarValue(nTabIdx), "@@@")(0)
                    strVarValue = Regex.Split(aryVarValue(nTabIdx), "@@@")(1)
                    ' Only the part before ":" in each parameter name is compared; Exit For stops
                    ' after the first match, so a pair is added at most once.
                    If aryParamName(nFldIdx).Split(":")(0) = strVarName Then
                        strTmp = IIf(strTmp = "", "", strTmp & ",") & strVarName & ":" & strVarValue
                        Exit For

                    End If
                Next
            Next
            Return strTmp
        End Function
    End Class


End Namespace
