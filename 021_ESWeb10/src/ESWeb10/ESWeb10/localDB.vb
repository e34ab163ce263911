' Writes one form record held as XML into a local cache database, replacing what was stored before
' under the same transaction key kk. RcXml2LocalDB opens a transaction on the shared accessor and
' loads the form's table definitions. It passes each tableRecord to one of three savers chosen by
' table style, then can store document links and pictures, and rolls back on any failure. Each
' saver builds a BOTable with fields named fld<id>, typed through baseType2DataTypeConvert from
' each cell's baseType attribute. NewDB prepares a connection's cache accessor and key, and
' getOpsHash reads option lists back.
Imports System.Xml
Imports CLDBCommon
Imports ESCal3

Namespace ESWeb10.ESWeb10
Partial Public Class localDB
    Private Const cnESOaRoleId As String = "80411"
    ''' <summary>
    ''' Lookup table for baseType2DataTypeConvert: only numbers and dates get their own storage
    ''' types, while yes, reformulate and reference values are stored as strings, as is any base
    ''' type missing from this map.
    ''' </summary>
    Private Shared mapESBaseType2DataType As Dictionary(Of CESEnum_BaseType, ESDataTypes) = New Dictionary(Of CESEnum_BaseType, ESDataTypes)() _
From {
        {CESEnum_BaseType.esbNumber, ESDataTypes.esdTNumber},
        {CESEnum_BaseType.esbDate, ESDataTypes.esdTDate},
        {CESEnum_BaseType.esbText, ESDataTypes.esdTString},
        {CESEnum_BaseType.esbYes, ESDataTypes.esdTString},
        {CESEnum_BaseType.esbReformulate, ESDataTypes.esdTString},
        {CESEnum_BaseType.esbReference, ESDataTypes.esdTString}
    }

    ''' <summary>
    ''' 根据connInfo创建本地数据库
    ''' </summary>
    ''' <param name="thisconn">根据connInfo创建本地数据库</param>
    ''' <param name="path">非网络上传下载接口时留空</param>
    ''' <param name="createDBAlways"></param>
    ''' <returns></returns>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Shared Function NewDB(ByRef thisconn As connInfo, Optional ByVal path As String = "", Optional ByVal createDBAlways As Boolean = False) As Boolean
        ' A Nothing path is turned into an empty string so the Length test below can run without a
        ' null check.
        If path Is Nothing Then path = ""
        ' With createDBAlways False, a connection that already has an accessor is left as it is
        ' and the result is False, so the caller can tell that nothing new was created.
        If Not createDBAlways AndAlso Not thisconn.dba Is Nothing Then
            '已经打开了本地数据库，不用重新创建
            Return False
        End If
        Try

            ' 先删除目录中的旧文件
            If path.Length > 0 Then
                PubWeb.DeleteOldFileInDir(path)
            End If

            '构造本地库Key
            thisconn.localDBKey = ""
            If thisconn.m_stateForEsCore3.loginInfo.sesId <> "" Then
                thisconn.localDBKey = thisconn.m_stateForEsCore3.loginInfo.sesId
            End If
            If thisconn.m_stateForEsCore3.db <> "" Then
                thisconn.localDBKey &= "@" & thisconn.m_stateForEsCore3.db
            End If

            ' The accessor is opened with the key built above, so connections with the same
            ' session and database get the same key.
            thisconn.dba = DBHelper.CreateDba2Local(thisconn.localDBKey, "")

            '建立连接（本地数据库建立连接之后，读取表信息和连接数据库。SaveAs之后，不用如此）
            If thisconn.m_stateForEsCore3.assigned <> 0 AndAlso Not thisconn.m_stateForEsCore3.db Is Nothing AndAlso thisconn.m_stateForEsCore3.db.Length > 0 Then
                ' Runs only when the state is assigned and names a database; the new cESM connects
                ' with the same key, so OpenLocalDB works on the cache just created.
                Dim esm As cESM = New cESM()
                esm.Connect(thisconn.m_stateForEsCore3, "", thisconn.localDBKey)

                '自动被服务端和Web端调用，登录后同步服务端的数据库到本地数据库
                esm.OpenLocalDB()
            End If

            ' True means a new accessor was made; any exception in the steps above gives False
            ' instead, and thisconn may keep whatever key or accessor was set before the failure.
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
#End If

    ''' <summary>
    ''' 把onlyRecord那条记录保存到本地缓存库
    ''' 缓存库和事务库不是同一个库。事务库保存全部记录，缓存库只保存最后一条记录
    ''' </summary>
    ''' <param name="root">onlyRecord那条记录的xml根节点。需要把RTable信息转正文。正文也是保存到rt000001表</param>
    ''' <param name="rtId">表单Id</param>
    ''' <param name="conn">缓存库连接</param>
    ''' <param name="localDBKey">缓存库key，主要用于清空数据</param>
    ''' <param name="saveLinkAndPic">是否要保存链接和图片，word转入其他格式不用保存链接和图片</param>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    <CLSCompliant(False)>
    Public Shared Sub RcXml2LocalDB(ByVal root As XmlElement, ByVal rtId As String, ByVal kk As String, ByRef conn As CLDBCommon.IDBAccessor, ByVal localDBKey As String, Optional ByVal saveLinkAndPic As Boolean = False, Optional onSaveByXl As Boolean = False)
        conn.BeginTrans()
        Try
            Dim tmpL As Long
            ' root可能就是xml根节点，也可能是onlyRecord那条记录的xml根节点
            Dim onlyRecord As XmlElement
            Dim tabs As ESRtTables = New ESRtTables()
            Dim tabRepo As ESRtTableRepo = New ESRtTableRepo()
            ' The table definitions for rtId are read through the same conn, so they reflect the
            ' cache database being written.
            tabRepo.ConnectLocal(localDBKey)
            tabs = tabRepo.GetAll_Local(rtId, conn)

            ' A node named "root" is treated as the record itself; any other node must hold an
            ' onlyRecord child, and without one the transaction is rolled back and nothing is
            ' written.
            If root.Name = "root" Then
                onlyRecord = root
            Else
                onlyRecord = root.SelectSingleNode("onlyRecord")
            End If

            If onlyRecord Is Nothing Then
                conn.RollbackTrans()
                Exit Sub
            End If

            ' Only non-empty tableRecord children are saved; other child nodes are skipped, so the
            ' savers can assume the record has at least one row.
            For Each tableRecord As XmlElement In onlyRecord.ChildNodes
                If tableRecord.Name <> "tableRecord" Then
                    Continue For
                End If
                ' 检查tableRecord是否空，tableRecord为空就不必保存到数据库了
                If tableRecord.ChildNodes.Count = 0 Then
                    Continue For
                End If
                ' tabId is read as a number, so "5" finds the definition "rt5"; a tabId with no
                ' matching definition is skipped.
                tmpL = CLng(tableRecord.GetAttribute("tabId"))
                ' 表单的定义
                Dim tt As ESRtTable = tabs.Item("rt" & tmpL)
                If tt Is Nothing Then
                    Continue For
                End If
                '保存一个表的实际值到库
                If tt.Style = CESEnum_TabStyle.esTsPrjInfo Then
                    ' A row-style table stores only its first row, and that row is skipped when it
                    ' has no cells.
                    If tableRecord.FirstChild.ChildNodes.Count = 0 Then
                        Continue For
                    End If
                    '行式表单只保存一行
                    saveOnlyPrjRow2DB(conn, tt, DirectCast(tableRecord.FirstChild, XmlElement), kk, onSaveByXl)
                ElseIf tt.Style <> CESEnum_TabStyle.esTsMultiTables Then
                    '主表
                    saveTable2LocalDB(conn, tt, tableRecord, kk)
                Else
                    ' 保存几个子主表的实际值到库
                    saveMultiTables2LocalDB(conn, tt, tableRecord, kk, 1)
                    ' A multi-table form is stored in three tables, one per head mark, in the
                    ' order 1, 2, 0; each call only deletes and adds rows in its own rt<id>_HM<n>
                    ' table.
                    saveMultiTables2LocalDB(conn, tt, tableRecord, kk, 2)
                    saveMultiTables2LocalDB(conn, tt, tableRecord, kk, 0)
                End If
            Next

            ' 以下是保存正文的链接和图片
            If saveLinkAndPic Then
                ' 保存office文件的链接
                saveLink2LocalDB(conn, DirectCast(root.SelectSingleNode("linksOfWord"), XmlElement), kk)
                ' 保存office文件的图片
                savePic2LocalDB(conn, DirectCast(root.SelectSingleNode("picsOfWord"), XmlElement), kk)
            End If


            ' The transaction is committed only after every table, and the optional links and
            ' pictures, have been written.
            conn.CommitTrans()
        Catch ex As Exception
            conn.RollbackTrans()
            ' The exception is thrown again after the rollback, so callers still see the failure.
            Throw ex
        End Try
    End Sub
#End If

    ''' <summary>
    ''' 把link的xml信息保存到缓存库
    ''' </summary>
    ''' <param name="conn">数据库连接</param>
    ''' <param name="links">link的xml信息</param>
    ''' <param name="kk">事物号</param>
    Private Shared Sub saveLink2LocalDB(ByRef conn As CLDBCommon.IDBAccessor, ByRef links As XmlElement, ByVal kk As String)
        ' Link rows go to rt000009. All rows for kk are deleted first, so a Nothing or empty links
        ' node leaves the key with no stored links.
        Dim no, cellCol, cellRow As Integer
        Dim tb As BOTable = New BOTable
        tb.SetTableName("rt000009")
        tb.AddField("kk", ESDataTypes.esdTString)
        tb.AddField("id", ESDataTypes.esdTString)
        tb.AddField("no", ESDataTypes.esdTInteger)
        tb.AddField("fromRt", ESDataTypes.esdTString)
        tb.AddField("fromRc", ESDataTypes.esdTString)
        tb.AddField("fromField", ESDataTypes.esdTString)
        tb.AddField("toRt", ESDataTypes.esdTString)
        tb.AddField("toRc", ESDataTypes.esdTString)
        tb.AddField("row", ESDataTypes.esdTString)
        tb.AddField("col", ESDataTypes.esdTString)
        tb.AddField("toField", ESDataTypes.esdTString)
        tb.AddField("val", ESDataTypes.esdTString)
        tb.Connect(conn)
        tb.SetFilter("kk=?", kk)
        tb.Delete()
        Dim cellRef As String
        ' A cell reference string is split into row and column numbers by PubWeb.CellInterpreter
        ' before it is stored.
        If Not links Is Nothing Then
            If links.ChildNodes.Count = 0 Then
                Exit Sub
            End If
            tb.ClearValuesAndFilter()
            no = 0
            ' no is the zero-based row index in the BOTable buffer; it goes up once per link, so
            ' three links fill rows 0, 1 and 2 before one Add2DB call writes them all.
            For Each item As XmlElement In links.ChildNodes
                With item
                    tb.SetFldValue("kk", kk, no)
                    tb.SetFldValue("id", .GetAttribute("id"), no)
                    tb.SetFldValue("no", 1, no)
                    tb.SetFldValue("fromRt", .GetAttribute("fromRt"), no)
                    tb.SetFldValue("fromRc", .GetAttribute("fromRc"), no)
                    tb.SetFldValue("fromField", .GetAttribute("fromField"), no)
                    tb.SetFldValue("toRt", .GetAttribute("toRt"), no)
                    tb.SetFldValue("toRc", .GetAttribute("toRc"), no)
                    cellRef = .GetAttribute("cell")
                    PubWeb.CellInterpreter(cellRef, cellRow, cellCol)
                    tb.SetFldValue("row", cellRow, no)
                    tb.SetFldValue("col", cellCol, no)
                    tb.SetFldValue("toField", .GetAttribute("toField"), no)
                    tb.SetFldValue("val", .GetAttribute("val"), no)
                    no += 1
                End With
            Next
            tb.Add2DB(-1, "", True)
        End If
    End Sub

    ''' <summary>
    ''' 把图片的xml信息保存到缓存库
    ''' </summary>
    ''' <param name="conn">数据库连接</param>
    ''' <param name="pics">图片的xml信息</param>
    ''' <param name="kk">事物号</param>
    Private Shared Sub savePic2LocalDB(ByRef conn As CLDBCommon.IDBAccessor, ByRef pics As XmlElement, ByVal kk As String)
        ' Picture rows go to rt000010 and use the same delete-then-add pattern as the links: old
        ' rows for kk go first, and an empty pics node leaves none.
        Dim no, cellCol, cellRow As Integer
        Dim tb As BOTable = New BOTable
        tb.SetTableName("rt000010")
        tb.AddField("kk", ESDataTypes.esdTString)
        tb.AddField("id", ESDataTypes.esdTString)
        tb.AddField("no", ESDataTypes.esdTString)
        tb.AddField("toRt", ESDataTypes.esdTString)
        tb.AddField("toRc", ESDataTypes.esdTString)
        tb.AddField("toField", ESDataTypes.esdTString)
        tb.AddField("picW", ESDataTypes.esdTString)
        tb.AddField("picH", ESDataTypes.esdTString)
        tb.AddField("row", ESDataTypes.esdTString)
        tb.AddField("col", ESDataTypes.esdTString)
        tb.Connect(conn)
        tb.SetFilter("kk=?", kk)
        tb.Delete()
        Dim cellRef As String
        If Not pics Is Nothing Then
            If pics.ChildNodes.Count = 0 Then
                Exit Sub
            End If
            tb.ClearValuesAndFilter()
            no = 0
            For Each item As XmlElement In pics.ChildNodes
                With item
                    tb.SetFldValue("kk", kk, no)
                    tb.SetFldValue("id", .GetAttribute("id"), no)
                    tb.SetFldValue("no", 1, no)
                    tb.SetFldValue("toRt", .GetAttribute("toRt"), no)
                    tb.SetFldValue("toRc", .GetAttribute("toRc"), no)
                    tb.SetFldValue("toField", .GetAttribute("toField"), no)
                    tb.SetFldValue("picW", .GetAttribute("picW"), no)
                    tb.SetFldValue("picH", .GetAttribute("picH"), no)
                    cellRef = .GetAttribute("cell")
                    PubWeb.CellInterpreter(cellRef, cellRow, cellCol)
                    tb.SetFldValue("row", cellRow, no)
                    tb.SetFldValue("col", cellCol, no)
                End With
                ' The buffer index goes up once per picture element, so each picture is one row in
                ' the single Add2DB call below.
                no += 1
            Next
            tb.Add2DB(-1, "", True)
        End If
    End Sub

    ''' <summary>
    ''' 保存行式表单的一行，【修改】，任何行式表单，只保存一行
    ''' </summary>
    ''' <param name="conn">数据库连接</param>
    ''' <param name="tt">表单定义</param>
    ''' <param name="tr">该行的xml数据信息</param>
    ''' <param name="kk">事物号</param>
    ''' <param name="onSaveByXl">是否通过Excel状态下保存的，通过Excel状态下保存的，有空值，不触发Onsave，不触发任何操作，所以不给内容为空的字段赋值</param>
    ''' <remarks></remarks>
    Private Shared Sub saveOnlyPrjRow2DB(ByRef conn As CLDBCommon.IDBAccessor, ByRef tt As ESRtTable, ByRef tr As XmlElement, ByVal kk As String, Optional ByVal onSaveByXl As Boolean = False)
        ' Unlike the other savers, this one changes the existing row with Update2DB and deletes
        ' nothing.
        If tr.ChildNodes.Count = 0 Then
            Exit Sub
        End If
        Dim j, tmpI, no As Integer
        Dim tmpL As Long
        Dim CellValueI As Integer
        Dim tc As XmlElement
        Dim tb As BOTable = New BOTable
        Dim tt2 As String = "rt" & tt.Id
        tb.SetTableName(tt2)
        tb.JoinTrans(conn)

        '检查一行中的字段是否有为数字的内容，日期类型的有的话转为日期
        CellValueI = tr.ChildNodes.Count
        no = 0
        For j = 1 To CellValueI
            tc = DirectCast(tr.ChildNodes(j - 1), XmlElement)
            tmpL = CLng(tc.GetAttribute("id"))
            tmpI = CInt(tc.GetAttribute("baseType"))
            Dim tmpV As Object = tc.GetAttribute("v")
            ' When saving from Excel, an empty value is skipped before its field is even added, so
            ' the update leaves that column's stored value unchanged.
            If onSaveByXl AndAlso String.IsNullOrEmpty(CStr(tmpV)) Then    '针对通过Excel辅助功能保存时的情况
                Continue For
            End If
            tb.AddField("fld" & tmpL, baseType2DataTypeConvert(tmpI))
            ' A date field whose value is numeric is turned into a date with PubWeb.numToDate; any
            ' other value is stored as the string it had.
            If baseType2DataTypeConvert(tmpI) = ESDataTypes.esdTDate AndAlso IsNumeric(tmpV) Then
                tb.SetFldValue("fld" & tmpL, PubWeb.numToDate(CDbl(tmpV)))
            Else
                tb.SetFldValue("fld" & tmpL, tmpV)
            End If
            no += 1
        Next
        ' An rg field set from kk is added last, and Update2DB is given the condition "kk=?".
        tb.AddField("rg", ESDataTypes.esdTString)
        tb.SetFldValue("rg", kk, kk)
        tb.Update2DB(-1, "kk=?")
    End Sub

    ''' <summary>
    ''' 保存主表的全部行
    ''' </summary>
    ''' <param name="conn">数据库连接</param>
    ''' <param name="tt">表单定义</param>
    ''' <param name="tr">该表的xml数据信息</param>
    ''' <param name="kk">事物号</param>
    Private Shared Sub saveTable2LocalDB(ByRef conn As CLDBCommon.IDBAccessor, ByRef tt As ESRtTable, ByRef tr As XmlElement, ByVal kk As String)
        Dim no, fldCount As Integer
        Dim tc As XmlElement
        Dim tb As BOTable = New BOTable
        Dim tr1 As XmlElement
        Dim rn As Integer
        Dim tt2 As String = "rt" & tt.Id
        tb.SetTableName(tt2)
        ' The field list comes from the first row's cells. This works because RcXml2LocalDB only
        ' passes tableRecords that have child rows.
        tr1 = DirectCast(tr.FirstChild, XmlElement)
        fldCount = tr1.ChildNodes.Count
        tb.AddField("kk", ESDataTypes.esdTString)
        tb.AddField("rn", ESDataTypes.esdTString)
        For Each tc In tr1.ChildNodes
            tb.AddField("fld" & tc.GetAttribute("id"), baseType2DataTypeConvert(CInt(tc.GetAttribute("baseType"))))
        Next
        tb.JoinTrans(conn)
        tb.SetFilter("kk=?", kk)
        ' All rows already stored under kk are deleted before the new rows are buffered, so the
        ' table ends up with exactly the rows of this record.
        tb.Delete()
        tb.ClearValuesAndFilter()
        If tr.ChildNodes.Count = 0 Then
            Exit Sub
        End If

        no = 0
        For Each tr1 In tr.ChildNodes
            ' Rows flagged with cGFlag="opInvisible" are left out, and they do not use up a buffer
            ' row.
            If tr1.Attributes.GetNamedItem("cGFlag") IsNot Nothing AndAlso tr1.GetAttribute("cGFlag") = "opInvisible" Then
                Continue For
            End If
            ' The stored rn is the row's own rowNr attribute, not its position in the buffer, so
            ' gaps left by skipped rows are kept.
            rn = CInt(tr1.GetAttribute("rowNr"))
            no += 1
            ' no is raised before the row's values are set, so no - 1 is the zero-based buffer
            ' index; after three saved rows no is 3.
            tb.SetFldValue("kk", kk, kk, no - 1)
            tb.SetFldValue("rn", rn, rn, no - 1)
            rn = CInt(tr1.GetAttribute("baseType"))
            For Each tc In tr1.ChildNodes
                If baseType2DataTypeConvert(CInt(tc.GetAttribute("baseType"))) = ESDataTypes.esdTDate AndAlso IsNumeric(tc.GetAttribute("v")) Then
                    '增加 日期类型，而内容是数字的处理
                    tb.SetFldValue("fld" & tc.GetAttribute("id"), PubWeb.numToDate(CDbl(tc.GetAttribute("v"))), no - 1)
                Else
                    ' Each cell is written to the column fld<id>, where id is that cell's id
                    ' attribute.
                    tb.SetFldValue("fld" & tc.GetAttribute("id"), tc.GetAttribute("v"), no - 1)
                End If
            Next
        Next

        '保存任意行，可能list里面一行都没有
        If no = 0 Then
            Exit Sub
        End If
        tb.Add2DB(-1, "", True)
    End Sub

    ''' <summary>
    ''' 保存多表式主表
    ''' </summary>
    ''' <param name="conn">数据库连接</param>
    ''' <param name="tt">表单定义</param>
    ''' <param name="tr">该表的xml数据信息</param>
    ''' <param name="kk">事物号</param>
    ''' <remarks></remarks>
    Private Shared Sub saveMultiTables2LocalDB(ByRef conn As CLDBCommon.IDBAccessor, ByRef tt As ESRtTable, ByRef tr As XmlElement, ByVal kk As String, Optional ByVal headMark As Integer = 0)
        Dim cLoop, cellLoop As Boolean
        Dim rowNr As Long
        Dim saveFlds As Hashtable = New Hashtable
        Dim cellBaseType, tmpFidBaseType As CESEnum_BaseType
        Dim CellValueI, tmpL As Long
        ' saveFlds gets the ids of fields whose HeadMark equals headMark. tmpL and tmpFidBaseType
        ' keep the id and type of the last field with HeadMark 0, and headMark 0 uses them below.
        For Each fld As ESRtField In tt.Fields
            If fld.HeadMark = 0 Then
                tmpL = fld.Id
                tmpFidBaseType = fld.BaseType
            End If
            If fld.HeadMark = headMark Then
                saveFlds.Add(fld.Id.ToString, 0)
            End If
        Next
        Dim tb As BOTable = New BOTable
        ' The target table depends on the head mark; for example table id 12 with headMark 1 gives
        ' "rt12_HM1".
        Dim tt2 As String = "rt" & tt.Id & "_HM" & headMark.ToString
        tb.SetTableName(tt2)
        tb.AddField("kk", ESDataTypes.esdTString)
        tb.AddField("rn", ESDataTypes.esdTString)
        ' Only the HeadMark 0 table has a rowNr column besides kk and rn.
        If headMark = 0 Then
            tb.AddField("rowNr", ESDataTypes.esdTString)
        End If
        Dim tr1 As XmlElement
        Dim tc As XmlElement
        tr1 = DirectCast(tr.FirstChild, XmlElement)
        ' Columns are declared only for cells of the first row whose id is in saveFlds, so each
        ' head-mark table holds just its own fields.
        For Each tc In tr1.ChildNodes
            If saveFlds.ContainsKey(tc.GetAttribute("id").ToString) Then
                tb.AddField("fld" & tc.GetAttribute("id"), baseType2DataTypeConvert(CInt(tc.GetAttribute("baseType"))))
            End If
        Next
        tb.JoinTrans(conn)
        tb.SetFilter("kk=?", kk)
        tb.Delete()
        tb.ClearValuesAndFilter()
        If tr.ChildNodes.Count = 0 Then
            Exit Sub
        End If
        Dim no As Integer
        ' no starts at 1 and goes up only when a row is kept, so no - 1 is always the next free
        ' buffer index.
        no = 1

        '检查字段是否为空

        Dim efts As XmlNodeList = Nothing

        Dim tmpfr As Long
        Dim tmprfr As Long
        ' rfr and rrfr on the first row are the base numbers for the rn offsets below; when an
        ' attribute is missing the base is 1.
        If tr1.HasAttribute("rfr") Then
            tmpfr = CLng(tr1.GetAttribute("rfr"))
        Else
            tmpfr = 1
        End If
        If tr1.HasAttribute("rrfr") Then
            tmprfr = CLng(tr1.GetAttribute("rrfr"))
        Else
            tmprfr = 1
        End If
        ' XPath picks the rows to save. For headMark 1 it takes tr and its rrfr-th following
        ' sibling (rrfr 3 means the third sibling after tr); for headMark 2 it uses rfr; for
        ' headMark 0 it takes tr and every following sibling whose form_id equals tmpL.
        If headMark = 1 Then
            '同时保存子主表1和子主表0的行 
            efts = tr.SelectNodes("self::*|following-sibling::*[" & tmprfr.ToString & "]")
        ElseIf headMark = 2 Then
            '同时保存子主表2和子主表0的行 
            efts = tr.SelectNodes("self::*|following-sibling::*[" & tmpfr.ToString & "]")
        ElseIf headMark = 0 Then
            '同时保存相同form_id的input的行
            efts = tr.SelectNodes("self::*|following-sibling::*[@form_id = '" & tmpL & "']")
        End If
        Dim rn As Long
        Dim tmpV As Object
        For Each tr1 In efts
            ' cLoop stays True while every value checked so far counts as empty, and a row is kept
            ' only when tConvertV set it to False.
            cLoop = True
            ' For headMark 0 the value comes from the element's own v attribute and is checked
            ' against the type of the HeadMark 0 field.
            If headMark = 0 Then
                tmpV = tr1.GetAttribute("v")
                tConvertV(tmpV, tmpFidBaseType, cLoop)
                If Not cLoop Then
                    If baseType2DataTypeConvert(tmpFidBaseType) = ESDataTypes.esdTDate AndAlso IsNumeric(tmpV) Then
                        tb.SetFldValue("fld" & tmpL, PubWeb.numToDate(CDbl(tmpV)), no - 1)
                    Else
                        tb.SetFldValue("fld" & tmpL, tmpV, no - 1)
                    End If
                End If
            Else
                CellValueI = 0
                For Each tc In tr1.ChildNodes
                    cellLoop = True
                    ' Cells whose id is not in saveFlds are ignored. Only non-empty values are
                    ' written, so empty cells leave their columns unset in that buffer row.
                    If saveFlds.ContainsKey(tc.GetAttribute("id").ToString) Then
                        CellValueI += 1
                        cellBaseType = CInt(tc.GetAttribute("baseType"))
                        tmpV = tc.GetAttribute("v")
                        tConvertV(tmpV, cellBaseType, cellLoop)
                        If Not cellLoop Then
                            cLoop = False
                        End If
                        If Not cellLoop Then
                            If baseType2DataTypeConvert(cellBaseType) = ESDataTypes.esdTDate AndAlso IsNumeric(tmpV) Then
                                tb.SetFldValue("fld" & tc.GetAttribute("id"), PubWeb.numToDate(CDbl(tmpV)), no - 1)
                            Else
                                tb.SetFldValue("fld" & tc.GetAttribute("id"), tmpV, no - 1)
                            End If
                        End If
                    End If
                Next
            End If
            If Not cLoop Then
                tb.SetFldValue("kk", kk, kk, no - 1)

                If headMark = 1 Then
                    ' rn is the element's rfr minus the base plus 1; for example rfr 5 with base 3
                    ' gives rn 3, and a missing rfr counts as 1.
                    rn = CLng(IIf(tr1.HasAttribute("rfr"), tr1.GetAttribute("rfr"), 1) - tmpfr + 1)
                ElseIf headMark = 2 Then
                    rn = CLng(IIf(tr1.HasAttribute("rfr"), tr1.GetAttribute("rfr"), 1) - tmprfr + 1)
                Else
                    ' For headMark 0, rn and rowNr are taken from the parent element's rrfr and
                    ' rfr attributes. The bases are crossed here: rn subtracts the rfr base and
                    ' rowNr subtracts the rrfr base.
                    rn = CLng(IIf(CType(tr1.ParentNode, XmlElement).HasAttribute("rrfr"), CType(tr1.ParentNode, XmlElement).GetAttribute("rrfr"), 1) - tmpfr + 1)
                    rowNr = CLng(IIf(CType(tr1.ParentNode, XmlElement).HasAttribute("rfr"), CType(tr1.ParentNode, XmlElement).GetAttribute("rfr"), 1) - tmprfr + 1)
                End If
                tb.SetFldValue("rn", rn, no - 1)
                If headMark = 0 Then
                    tb.SetFldValue("rowNr", rowNr, no - 1)
                End If
                no += 1
            End If
        Next
        ' no was one ahead of the last used index, so after this step it equals the number of kept
        ' rows; zero means nothing is added.
        no -= 1
        If no = 0 Then
            Exit Sub
        End If
        tb.Add2DB(-1, "", True)
    End Sub

    ''' <summary>
    ''' 检查一个值是否为空。cLoop为True时检查，值不为空时把cLoop设为False
    ''' 数字类型的值为0也当作空
    ''' </summary>
    ''' <param name="v">值</param>
    ''' <param name="t">值的数据类型</param>
    ''' <param name="cLoop">值是否仍为空</param>
    ''' <remarks></remarks>
    Private Shared Sub tConvertV(ByRef v As Object, ByVal t As CESEnum_BaseType, ByRef cLoop As Boolean)
        ' Error values, a lone tab and one other single character are all treated as an empty
        ' string. Because v is passed ByRef, the caller also gets the cleaned value.
        If IsError(v) Then
            v = ""
        End If

        If v = ControlChars.Tab Then
            v = ""
        End If

        If v = Chr(-24159) Then
            v = ""
        End If
        If cLoop Then
            ' A number counts as empty when it is not numeric or equals zero; for example "0.00"
            ' keeps cLoop True and "2.5" sets it False. Any other type counts as non-empty once it
            ' has at least one character.
            If t = CESEnum_BaseType.esbNumber Then
                '对于数字Decimal 0.00000000000……
                If IsNumeric(v) Then
                    ' cLoop is only ever set to False here, never back to True, so one non-empty
                    ' cell is enough to mark the whole row for saving.
                    If v <> 0 Then
                        cLoop = False
                    End If
                End If
            Else
                If Len(v) > 0 Then
                    cLoop = False
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' 数据类型转换
    ''' </summary>
    ''' <param name="baseType">int值</param>
    ''' <returns></returns>
    Private Shared Function baseType2DataTypeConvert(ByVal baseType As CESEnum_BaseType) As ESDataTypes
        Dim tmpDataType As ESDataTypes
        ' Base types not in the map are stored as strings rather than raising an error.
        If Not mapESBaseType2DataType.TryGetValue(baseType, tmpDataType) Then
            '没有找到值就用esdTString
            tmpDataType = ESDataTypes.esdTString
        End If
        Return tmpDataType
    End Function

    ''' <summary>
    ''' 获取保存可选内容的hash表
    ''' </summary>
    ''' <param name="conn">缓存数据库连接</param>
    ''' <returns>hash表，值为系统id，引用为可选项值的hash表</returns>
    ''' <remarks></remarks>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared Function getOpsHash(ByRef conn As IDBAccessor, kk As String) As Hashtable
        Dim tmpHt As Hashtable = New Hashtable
        Dim params As cESParams = New cESParams
        ' Quotes in kk are doubled before it goes into the SQL text. The ordering by sys_id puts
        ' all rows of one sys_id next to each other, which the grouping below depends on.
        Dim rs As IESRecordset = conn.ExecQuery("select sys_id,op_id from rc000095 where sesId='" & Replace(kk, "'", "''") & "' order by sys_id, op_id", params)
        Dim p_sys_id As String = ""
        Dim cur_sys_id As String
        Dim p_op_id As String
        Dim list As ArrayList
        Using rs
            If Not rs.eof Then
                list = New ArrayList()
                While Not rs.eof
                    ' Rows are grouped by sys_id. For example rows (A,x), (A,y), (B,z) give A →
                    ' ["", "x", "y"] and B → ["", "z"]. Each list starts with an empty entry, a
                    ' Nothing op_id becomes "", and no rows give an empty table.
                    cur_sys_id = CStr(rs.fields(0))
                    p_op_id = CStr(rs.fields(1))
                    If p_op_id Is Nothing Then
                        p_op_id = ""
                    End If
                    ' A new list is made and added to the table only when sys_id changes. This
                    ' relies on the ORDER BY, since adding the same key twice to a Hashtable would
                    ' throw.
                    If cur_sys_id <> p_sys_id Then
                        list = New ArrayList()
                        list.Add("")
                        tmpHt.Add(cur_sys_id, list)
                        p_sys_id = cur_sys_id
                    End If
                    list.Add(p_op_id)
                    rs.MoveNext()
                End While
            End If
        End Using
        Return tmpHt

    End Function
#End If

End Class
End Namespace
