' Writes a report document, received as XML, into a per-session local database and reads dropdown
' options back out of it. NewDB builds the connection's local key from its session id and database
' name, then creates the local accessor that later calls receive as conn. RcXml2LocalDB runs
' inside one transaction on that accessor and sends each "t" table node to a writer by table
' style: single-row, cross-tab or multi-row. Links and pictures can be written too. Every writer
' first deletes the rows stored under the same kk and then inserts, so saving again replaces the
' earlier data for that key instead of adding to it.
Namespace ESWeb10.ESWeb10
Partial Public Class localDB
    Const cstKey As String = ""
    ''' <summary>
    ''' Returns False without changing anything when the connection already has a local accessor and
    ''' createDBAlways is False. It also returns False when any step throws, and in that case the
    ''' key and accessor may already be replaced. It returns True otherwise.
    ''' </summary>
    Public Shared Function NewDB(ByRef thisconn As connInfo, Optional path As String = "", Optional createDBAlways As Boolean = False) As Boolean
        If path Is Nothing Then path = ""
        If Not createDBAlways AndAlso thisconn.localDba IsNot Nothing Then Return False
        Try
            ' An empty path skips the cleanup of old files in the directory.
            If path.Length > 0 Then PubWeb.DeleteOldFileInDir(path)
            ' The key is rebuilt on every call so no value from an earlier session carries over.
            ' For example, session "abc" with database "main" gives "abc main", and no session
            ' with database "main" gives " main".
            thisconn.localDBKey = ""
            If Not String.IsNullOrEmpty(thisconn.m_stateForEsCore3.loginInfo.sesId) Then
                thisconn.localDBKey = thisconn.m_stateForEsCore3.loginInfo.sesId
            End If
            If Not String.IsNullOrEmpty(thisconn.m_stateForEsCore3.db) Then
                thisconn.localDBKey = thisconn.localDBKey & " " & thisconn.m_stateForEsCore3.db
            End If
            ' The accessor is created from the key built above, so the key and the accessor always
            ' describe the same session and database pair.
            thisconn.localDba = DBHelper.CreateDba2Local(thisconn.localDBKey, "")
            ' The cESM connection and OpenLocalDB run only when the state is assigned (non-zero)
            ' and names a non-empty database. Otherwise only the accessor exists.
            If thisconn.m_stateForEsCore3.assigned <> 0 AndAlso thisconn.m_stateForEsCore3.db IsNot Nothing AndAlso thisconn.m_stateForEsCore3.db.Length > 0 Then
                Dim m_esm = New cESM
                m_esm.Connect(thisconn.m_stateForEsCore3, "", thisconn.localDBKey)
                m_esm.OpenLocalDB()
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Writes every known table in the document's "d" node to the local tables for key kk. rtId
    ''' selects the table metadata that decides each table's style and whether it is written at all.
    ''' </summary>
    <CLSCompliant(False)>
    Public Shared Sub RcXml2LocalDB(root As System.Xml.XmlElement, rtId As String, kk As String, ByRef conn As CLDBCommon.IDBAccessor, localDBKey As String, Optional saveLinkAndPic As Boolean = False, Optional onSaveByXl As Boolean = False)
        ' The transaction opens before the Try so that any failure inside it, including loading
        ' the metadata, rolls back every table written so far. The exception is then thrown again
        ' to the caller.
        conn.BeginTrans()
        Dim t As Long
        Dim vtNode As System.Xml.XmlElement
        Dim oTNode As System.Xml.XmlElement
        Try
            Dim oRtTs As ESRtTables
            Dim oRtRepo As ESRtTableRepo
            oRtTs = New ESRtTables
            oRtRepo = New ESRtTableRepo
            oRtRepo.ConnectLocal(localDBKey, "")
            ' The metadata is read through the caller's conn and inside its transaction. Tables
            ' are later looked up by the key "T" plus the node's "i" attribute.
            oRtTs = oRtRepo.GetAll_Local(rtId, conn, CESEnum_TabStyle.none, False)
            ' The root may be the "d" node itself or an element that contains it. If neither
            ' holds, the empty transaction is committed and nothing is written.
            If root.Name = "d" Then
                vtNode = root
            Else
                vtNode = root.SelectSingleNode("d")
            End If
            If vtNode Is Nothing Then
                conn.CommitTrans()
                Return
            End If
            For Each oTNode In vtNode.ChildNodes
                If oTNode.Name <> "t" Then Continue For
                ' Tables with no row children are skipped entirely, so their existing local rows
                ' under kk are kept, not cleared.
                If oTNode.ChildNodes.Count = 0 Then Continue For
                t = CLng(oTNode.GetAttribute("i"))
                Dim localTab As ESRtTable = oRtTs.Item("T" & t)
                ' A "t" node whose id has no metadata entry for this rtId is ignored.
                If localTab Is Nothing Then Continue For
                If localTab.Style = CESEnum_TabStyle.sglR Then
                    ' A single-row table writes only its first row node, and only when that row
                    ' has cells.
                    If oTNode.FirstChild.ChildNodes.Count = 0 Then Continue For
                    RcXml2LocalDB_1(conn, localTab, CType(oTNode.FirstChild, System.Xml.XmlElement), kk, onSaveByXl)
                    Continue For
                End If
                ' A cross-tab is written to three tables: the headmark 1 pass, the headmark 2
                ' pass, then the body pass with headmark 0. Each pass deletes and rewrites its own
                ' T{id}_{headmark} table.
                If localTab.Style = CESEnum_TabStyle.xTab Then
                    RcXml2LocalDB_x(conn, localTab, oTNode, kk, 1)
                    RcXml2LocalDB_x(conn, localTab, oTNode, kk, 2)
                    RcXml2LocalDB_x(conn, localTab, oTNode, kk)
                    Continue For
                End If
                ' Every other style is treated as a multi-row table.
                RcXml2LocalDB_n(conn, localTab, oTNode, kk)
            Next
            ' When saveLinkAndPic is set, a missing "links" or "pics" node still clears that
            ' kind's rows for kk, because both writers delete before they check for input.
            If saveLinkAndPic Then
                Link2LocalDB(conn, CType(root.SelectSingleNode("links"), System.Xml.XmlElement), kk)
                Pic2LocalDB(conn, CType(root.SelectSingleNode("pics"), System.Xml.XmlElement), kk)
            End If
            conn.CommitTrans()
        Catch ex As Exception
            conn.RollbackTrans()
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Replaces the case_link rows for kk with one row for each child of root. The field list is
    ''' declared here in code, so the table layout is set by these AddField calls.
    ''' </summary>
    Private Shared Sub Link2LocalDB(ByRef conn As CLDBCommon.IDBAccessor, ByRef root As System.Xml.XmlElement, kk As String)
        Dim oTable As New BOTable
        oTable.SetTableName("case_link", "", "", "", "")
        oTable.AddField("kk", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("no", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("state", CLDBCommon.ESDataTypes.DB_LONG, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("name", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("type", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("path", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("rtfId", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("sh", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("r", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("c", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("display", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("fileName", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.Connect(conn)

        ' The delete for kk runs before root is checked, so a null or empty root leaves the link
        ' rows for kk cleared.
        oTable.SetFilter("kk", kk, "=", Nothing)
        oTable.Delete(True, 0, -1)
        If root Is Nothing Then Return '如果要存空的啥，先要删除
        If root.ChildNodes.Count = 0 Then Return
        oTable.ClearValuesAndFilter()
        Dim o As Integer
        Dim i As Integer
        Dim c As Integer
        Dim oNode As System.Xml.XmlElement
        Dim sLink As String
        o = 0
        ' The counter o is the row slot in oTable, so the links are buffered as rows 0, 1, 2 and
        ' so on, in document order, and all of them are inserted together at the end.
        For Each oNode In root.ChildNodes

            With oNode
                oTable.SetFldValue("kk", kk, o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("no", .GetAttribute("i"), o, False, Nothing, Enum_FldValueState.normal)
                ' Every stored link gets state 1.
                oTable.SetFldValue("state", 1, o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("name", .GetAttribute("name"), o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("type", .GetAttribute("type"), o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("path", .GetAttribute("path"), o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("rtfId", .GetAttribute("fId"), o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("sh", .GetAttribute("sh"), o, False, Nothing, Enum_FldValueState.normal)
                ' The "rng" cell reference is handed to PubWeb.CellInterpreter, and the i and c
                ' values read after that call are stored as the row and column fields.
                sLink = .GetAttribute("rng")
                PubWeb.CellInterpreter(sLink, i, c)
                oTable.SetFldValue("r", i, o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("c", c, o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("display", .GetAttribute("display"), o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("fileName", .GetAttribute("display"), o, False, Nothing, Enum_FldValueState.normal)
                o += 1
            End With
        Next
        ' A single insert writes all the buffered rows, inside the caller's transaction because
        ' the table was connected through conn.
        oTable.Add2DB(-1, "", True, -1)
    End Sub
    ''' <summary>
    ''' Replaces the case_pic rows for kk the same way Link2LocalDB does for links. It reads rtfId
    ''' from the "rtfId" attribute, not "fId", and it has no display or fileName fields.
    ''' </summary>
    Private Shared Sub Pic2LocalDB(ByRef conn As CLDBCommon.IDBAccessor, ByRef root As System.Xml.XmlElement, kk As String)
        Dim oTable As New BOTable
        oTable.SetTableName("case_pic", "", "", "", "")
        oTable.AddField("kk", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("no", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("state", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("name", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("type", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("path", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("rtfId", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("sh", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("r", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.AddField("c", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        oTable.Connect(conn)
        oTable.SetFilter("kk", kk, "=", Nothing)
        oTable.Delete(True, 0, -1)
        ' As with links, the delete above has already run, so a null or empty root leaves no
        ' picture rows for kk.
        If root Is Nothing Then Return '如果要存空的啥，先要删除
        If root.ChildNodes.Count = 0 Then Return
        oTable.ClearValuesAndFilter()
        Dim o As Integer
        Dim i As Integer
        Dim c As Integer
        Dim oNode As System.Xml.XmlElement
        Dim sLink As String
        o = 0
        For Each oNode In root.ChildNodes
            With oNode
                oTable.SetFldValue("kk", kk, o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("no", .GetAttribute("i"), o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("state", 1, o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("name", .GetAttribute("name"), o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("type", .GetAttribute("type"), o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("path", .GetAttribute("path"), o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("rtfId", .GetAttribute("rtfId"), o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("sh", .GetAttribute("sh"), o, False, Nothing, Enum_FldValueState.normal)

                sLink = .GetAttribute("rng")
                PubWeb.CellInterpreter(sLink, i, c)
                oTable.SetFldValue("r", i, o, False, Nothing, Enum_FldValueState.normal)
                oTable.SetFldValue("c", c, o, False, Nothing, Enum_FldValueState.normal)
            End With
            ' The row slot moves on once per child node, so pictures stay in document order.
            o += 1
        Next
        oTable.Add2DB(-1, "", True, -1)
    End Sub
    ''' <summary>
    ''' Writes one row node into table T{id} as an update keyed on kk. Each cell becomes a field "F"
    ''' plus the cell's "i" attribute, typed from its "bt" attribute.
    ''' </summary>
    Private Shared Sub RcXml2LocalDB_1(ByRef conn As CLDBCommon.IDBAccessor, ByRef t As ESRtTable, ByRef oRNode As System.Xml.XmlElement, kk As String, Optional onSaveByXl As Boolean = False)
        Dim otatble As BOTable
        Dim tabName As String
        Dim i As Integer
        Dim [cType] As Integer
        Dim c As Integer
        Dim rn As Long
        Dim eN As Integer
        Dim eNode As System.Xml.XmlElement

        If oRNode.ChildNodes.Count = 0 Then Return

        otatble = New BOTable
        tabName = "T" & t.Id

        otatble.SetTableName(tabName, "", "", "", "")
        ' The table joins the caller's transaction, so this update commits or rolls back together
        ' with the other tables.
        otatble.JoinTrans(conn)
        eN = oRNode.ChildNodes.Count
        c = 0
        Dim v
        For i = 1 To eN
            ' ChildNodes is zero-based, so the loop's 1-to-eN counter is shifted by one.
            eNode = oRNode.ChildNodes(i - 1)
            rn = CLng(eNode.GetAttribute("i"))
            [cType] = CInt(eNode.GetAttribute("bt"))
            v = eNode.GetAttribute("v")
            ' With onSaveByXl, an empty cell gets no field at all, so the update leaves that
            ' column's stored value unchanged instead of blanking it.
            If (onSaveByXl) AndAlso String.IsNullOrEmpty(CType(v, String)) Then Continue For
            otatble.AddField("F" & rn, dbType_([cType]), "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
            ' A numeric value in a date field is converted with PubWeb.numToDate. A non-numeric
            ' value is stored as given.
            If dbType_([cType]) = CLDBCommon.ESDataTypes.DB_DATETIME Then
                If IsNumeric(v) Then
                    otatble.SetFldValue("F" & rn, PubWeb.numToDate(CDbl(v)), 0, False, Nothing, Enum_FldValueState.normal)
                    c += 1
                    Continue For
                End If
                otatble.SetFldValue("F" & rn, v, 0, False, Nothing, Enum_FldValueState.normal)
                c += 1
                Continue For
            End If
            otatble.SetFldValue("F" & rn, v, 0, False, Nothing, Enum_FldValueState.normal)
            c += 1
        Next
        ' kk is added last and serves as the key column for Update2DB, so an existing row for kk
        ' is updated in place.
        otatble.AddField("kk", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        otatble.SetFldValue("kk", kk, kk, 0, Nothing, Enum_FldValueState.normal)
        otatble.Update2DB(-1, "kk", "")
    End Sub
    ''' <summary>
    ''' Rewrites table T{id} for kk with one row per "r" node. The columns are kk, rn (the row's "n"
    ''' attribute) and one "F" field for each cell in the first row node.
    ''' </summary>
    Private Shared Sub RcXml2LocalDB_n(ByRef conn As CLDBCommon.IDBAccessor, ByRef t As ESRtTable, ByRef oTNode As System.Xml.XmlElement, kk As String)
        Dim rn As Integer
        Dim eN As Integer
        Dim eNode As System.Xml.XmlElement
        Dim otable As BOTable
        Dim tabName As String
        Dim n As Integer
        Dim oRNode As System.Xml.XmlElement

        otable = New BOTable

        tabName = "T" & t.Id
        otable.SetTableName(tabName, "", "", "", "")

        ' The schema comes only from the first row node. Any later row with a cell id not declared
        ' here writes to a field that was never added.
        oRNode = CType(oTNode.FirstChild, System.Xml.XmlElement)
        eN = oRNode.ChildNodes.Count
        otable.AddField("kk", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        otable.AddField("rn", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)

        For Each eNode In oRNode.ChildNodes
            otable.AddField("F" & eNode.GetAttribute("i"), dbType_(CInt(eNode.GetAttribute("bt"))), "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        Next
        otable.JoinTrans(conn)
        otable.SetFilter("kk", kk, "=", Nothing)
        ' The old rows for kk are deleted before the new ones are buffered, so a table node with
        ' no usable rows leaves the table empty for kk.
        otable.Delete(True, 0, -1)
        otable.ClearValuesAndFilter()
        If oTNode.ChildNodes.Count = 0 Then Return
        n = 0
        For Each oRNode In oTNode.ChildNodes
            ' A row whose "nu" attribute is "1" is skipped and does not use up a row slot.
            If oRNode.Attributes.GetNamedItem("nu") IsNot Nothing AndAlso oRNode.GetAttribute("nu") = "1" Then Continue For
            rn = CInt(oRNode.GetAttribute("n"))
            ' n counts the rows kept and n - 1 is the zero-based slot. Three rows with the second
            ' flagged nu="1" fill slots 0 and 1.
            n += 1
            otable.SetFldValue("kk", kk, kk, n - 1, Nothing, Enum_FldValueState.normal)
            otable.SetFldValue("rn", rn, rn, n - 1, Nothing, Enum_FldValueState.normal)
            rn = CInt(oRNode.GetAttribute("n"))
            For Each eNode In oRNode.ChildNodes
                ' A numeric value in a date field is converted to a date. Anything else, including
                ' a non-numeric value in a date field, is stored as the raw attribute text.
                If dbType_(CInt(eNode.GetAttribute("bt"))) = CLDBCommon.ESDataTypes.DB_DATETIME Then
                    If IsNumeric(eNode.GetAttribute("v")) Then
                        otable.SetFldValue("F" & eNode.GetAttribute("i"), PubWeb.numToDate(CDbl(eNode.GetAttribute("v"))), n - 1, False, Nothing, Enum_FldValueState.normal)
                        Continue For
                    End If
                End If
                otable.SetFldValue("F" & eNode.GetAttribute("i"), eNode.GetAttribute("v"), n - 1, False, Nothing, Enum_FldValueState.normal)
            Next
        Next
        ' No insert is issued when every row was skipped.
        If n = 0 Then Return
        otable.Add2DB(-1, "", True, -1)
    End Sub
    ''' <summary>
    ''' Writes one part of a cross-tab into table T{id}_{headmark}. Headmark 1 and 2 store the
    ''' header cells found along the origin row and the origin column. Headmark 0 stores body values
    ''' with their column offset in rn and their row offset in cn.
    ''' </summary>
    Private Shared Sub RcXml2LocalDB_x(ByRef conn As CLDBCommon.IDBAccessor, ByRef t As ESRtTable, ByRef oTNode As System.Xml.XmlElement, kk As String, Optional headmark As Integer = 0)
        Dim eNode As System.Xml.XmlElement
        Dim otable As BOTable
        Dim tabName As String
        Dim bIsNull As Boolean
        Dim bIsNull1 As Boolean
        Dim n As Integer
        Dim oRNode As System.Xml.XmlElement
        Dim dicIds As New Hashtable
        Dim f As ESRtField
        Dim [cType] As CESEnum_BaseType
        Dim fBaseType As CESEnum_BaseType
        Dim rno As Long
        Dim cno As Long
        Dim c1 As Long
        Dim v As Object
        Dim h As Long
        Dim c As Long
        ' dicIds collects the field ids whose HeadMark equals headmark. c and fBaseType are taken
        ' from the field with HeadMark 0, and if more than one such field exists, the last one
        ' wins.
        For Each f In t.Fields
            If f.HeadMark = 0 Then
                c = f.Id
                fBaseType = f.BaseType
            End If
            If f.HeadMark = headmark Then
                dicIds.Add(f.Id.ToString(), 0)
            End If
        Next
        otable = New BOTable

        tabName = "T" & t.Id
        ' Each pass writes its own table, for example T5_1, T5_2 and T5_0 for table 5, so the
        ' three passes never delete each other's rows.
        tabName &= "_" & headmark.ToString()
        otable.SetTableName(tabName, "", "", "", "")

        otable.AddField("kk", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        otable.AddField("rn", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        ' Only the body table has the extra cn column for the row offset.
        If headmark = 0 Then
            otable.AddField("cn", CLDBCommon.ESDataTypes.DB_STRING, "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
        End If

        ' The first row node supplies both the field list and the origin. Its "x" and "y"
        ' attributes, each defaulting to 1, are c1 and rno.
        oRNode = CType(oTNode.FirstChild, System.Xml.XmlElement)
        For Each eNode In oRNode.ChildNodes
            If dicIds.ContainsKey(eNode.GetAttribute("i").ToString()) Then
                otable.AddField("F" & eNode.GetAttribute("i"), dbType_(CInt(eNode.GetAttribute("bt"))), "", "", 0, False, CESEnum_SysId.NULL, False, "", "", 0, False, True, "", 0, "", "", False, False, True, True)
            End If
        Next
        otable.JoinTrans(conn)
        otable.SetFilter("kk", kk, "=", Nothing)
        otable.Delete(True, 0, -1)
        otable.ClearValuesAndFilter()
        ' As in the other writers, the delete for kk has already run, so an empty table node
        ' clears this part.
        If oTNode.ChildNodes.Count = 0 Then Return
        Dim c2 As Long
        ' n starts at 1 and moves on only for rows that are stored, so n - 1 is always the next
        ' free slot.
        n = 1
        Dim eNodesT As System.Xml.XmlNodeList = Nothing
        c1 = CLng(IIf(oRNode.HasAttribute("x"), oRNode.GetAttribute("x"), 1))
        rno = CLng(IIf(oRNode.HasAttribute("y"), oRNode.GetAttribute("y"), 1))
        ' Headmark 1 selects the rows on the origin row (y = rno) and headmark 2 selects those on
        ' the origin column (x = c1), in both cases only rows whose nu is 0. Headmark 0 selects
        ' every cell of field c across all rows.
        If headmark = 1 Then
            eNodesT = oTNode.SelectNodes("r[@y=" & rno & " and @nu=0]")
        ElseIf headmark = 2 Then
            eNodesT = oTNode.SelectNodes("r[@x=" & c1 & " and @nu=0]")
        ElseIf headmark = 0 Then
            eNodesT = oTNode.SelectNodes("r/f[@i=" & c & "]")
        End If

        For Each oRNode In eNodesT
            bIsNull = True
            ' For the body pass, each selected node is a single cell, and whether its value is
            ' empty alone decides if it is stored.
            If headmark = 0 Then
                v = oRNode.GetAttribute("v")
                xl_getV(v, fBaseType, bIsNull)
                If (Not bIsNull) Then
                    If dbType_(fBaseType) = CLDBCommon.ESDataTypes.DB_DATETIME Then
                        If IsNumeric(v) Then
                            otable.SetFldValue("F" & c, PubWeb.numToDate(CDbl(v)), n - 1, False, Nothing, Enum_FldValueState.normal)
                        Else
                            otable.SetFldValue("F" & c, v, n - 1, False, Nothing, Enum_FldValueState.normal)
                        End If
                    Else
                        otable.SetFldValue("F" & c, v, n - 1, False, Nothing, Enum_FldValueState.normal)
                    End If
                End If
            Else
                ' For the header passes, a row is stored when at least one of its cells listed in
                ' dicIds is non-empty. Empty cells get no value.
                c2 = 0
                For Each eNode In oRNode.ChildNodes
                    bIsNull1 = True
                    If dicIds.ContainsKey(eNode.GetAttribute("i").ToString()) Then
                        c2 += 1
                        [cType] = CInt(eNode.GetAttribute("bt"))
                        v = eNode.GetAttribute("v")
                        xl_getV(v, [cType], bIsNull1)
                        If (Not bIsNull1) Then
                            bIsNull = False
                        End If
                        If (Not bIsNull1) Then
                            If dbType_(CInt([cType])) = CLDBCommon.ESDataTypes.DB_DATETIME Then
                                If IsNumeric(v) Then
                                    otable.SetFldValue("F" & eNode.GetAttribute("i"), PubWeb.numToDate(CDbl(v)), n - 1, False, Nothing, Enum_FldValueState.normal)
                                Else
                                    otable.SetFldValue("F" & eNode.GetAttribute("i"), v, n - 1, False, Nothing, Enum_FldValueState.normal)
                                End If
                            Else
                                otable.SetFldValue("F" & eNode.GetAttribute("i"), v, n - 1, False, Nothing, Enum_FldValueState.normal)
                            End If
                        End If
                    End If
                Next
            End If
            ' Header passes compute rn from the row's own position. The body pass uses the
            ' position of the cell's parent row. For example, with origin x=3, a row at x=5 gets
            ' rn 5 - 3 + 1 = 3.
            If (Not bIsNull) Then
                otable.SetFldValue("kk", kk, kk, n - 1, Nothing, Enum_FldValueState.normal)
                If headmark = 1 Then
                    h = CLng(IIf(oRNode.HasAttribute("x"), oRNode.GetAttribute("x"), 1) - c1 + 1)
                ElseIf headmark = 2 Then
                    h = CLng(IIf(oRNode.HasAttribute("y"), oRNode.GetAttribute("y"), 1) - rno + 1)
                Else
                    h = CLng(
                        IIf(
                            CType(oRNode.ParentNode, System.Xml.XmlElement).HasAttribute("x"),
                                CType(oRNode.ParentNode, System.Xml.XmlElement).GetAttribute("x"),
                                1) - c1 + 1)
                    ' cn is the row offset from the origin. With rno 2 and a parent at y=4, cn is
                    ' 3.
                    cno = CLng(
                        IIf(
                            CType(oRNode.ParentNode, System.Xml.XmlElement).HasAttribute("y"),
                                CType(oRNode.ParentNode, System.Xml.XmlElement).GetAttribute("y"),
                                1) - rno + 1)
                End If
                otable.SetFldValue("rn", h, n - 1, False, Nothing, Enum_FldValueState.normal)
                If headmark = 0 Then
                    otable.SetFldValue("cn", cno, n - 1, False, Nothing, Enum_FldValueState.normal)
                End If
                n += 1
            End If
        Next
        ' This turns the next-slot counter back into a count of stored rows, so nothing is
        ' inserted when no row passed the empty check.
        n -= 1
        If n = 0 Then Return
        otable.Add2DB(-1, "", True, -1)
    End Sub
    ''' <summary>
    ''' Normalises v and clears bIsNull only for real content. The caller must set bIsNull to True
    ''' first, because a value that is already False is never set back.
    ''' </summary>
    Private Shared Sub xl_getV(ByRef v As Object, bt As CESEnum_BaseType, ByRef bIsNull As Boolean)
        ' Error values and a bare tab are turned into "", and so is the one specific character
        ' compared below, so all of them count as empty.
        If IsError(v) Then v = ""
        If v = vbTab Then v = ""
        If v = Chr(-24159) Then v = ""

        If bIsNull Then
            ' For FInt, only a numeric, non-zero value counts as content, so "0" and non-numeric
            ' text both stay null. Any other type counts as content when it is non-empty.
            If bt = CESEnum_BaseType.FInt Then
                If IsNumeric(v) Then
                    If v <> 0 Then bIsNull = False
                End If
            ElseIf Len(v) > 0 Then
                bIsNull = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Maps report base types to local column types. Numbers become double, time becomes datetime,
    ''' and the text and number-label types become string.
    ''' </summary>
    Private Shared dataTypeDic As New Dictionary(Of CESEnum_BaseType, CLDBCommon.ESDataTypes) From
    {
        {CESEnum_BaseType.FInt, CLDBCommon.ESDataTypes.DB_DOUBLE},
        {CESEnum_BaseType.FTime, CLDBCommon.ESDataTypes.DB_DATETIME},
        {CESEnum_BaseType.FStr, CLDBCommon.ESDataTypes.DB_STRING},
        {CESEnum_BaseType.RNo, CLDBCommon.ESDataTypes.DB_STRING},
        {CESEnum_BaseType.CNo, CLDBCommon.ESDataTypes.DB_STRING},
        {CESEnum_BaseType.SNo, CLDBCommon.ESDataTypes.DB_STRING}
   }
    ''' <summary>
    ''' Any base type missing from the map falls back to DB_STRING.
    ''' </summary>
    Private Shared Function dbType_(bt As CESEnum_BaseType) As CLDBCommon.ESDataTypes
        Dim result As CLDBCommon.ESDataTypes
        If dataTypeDic.TryGetValue(bt, result) Then
            Return result
        End If
        Return CLDBCommon.ESDataTypes.DB_STRING
    End Function
    ''' <summary>
    ''' Returns the dropdown options stored for kk, keyed by combo name. Each list starts with an
    ''' empty entry followed by the stored values, so rows (A,x),(A,y),(B,z) give A -&gt; ["", "x",
    ''' "y"] and B -&gt; ["", "z"].
    ''' </summary>
    Public Shared Function getOpsHash(ByRef conn As CLDBCommon.IDBAccessor, kk As String) As Hashtable
        Dim oli As Hashtable
        Dim params As New CLDBCommon.cESParams
        Dim cboName As String
        Dim pName As String
        Dim oOs As ArrayList
        Dim vv As String
        oli = New Hashtable

        ' Single quotes in kk are doubled before the key goes into the SQL text. Sorting by
        ' cboName keeps each name's rows together, which the grouping below relies on.
        Using esRs As CLDBCommon.IESRecordset = conn.ExecQuery("select cboName,v from case_dd_v where kk='" & Replace(kk, "'", "''") & "' order by cboName ", params, Nothing)
            ' With no rows for kk, an empty Hashtable is returned.
            If esRs.EOF Then
                Return oli
            End If
            pName = ""
            oOs = New ArrayList
            Do While Not esRs.EOF
                cboName = CStr(esRs.Fields(0, ""))
                vv = CStr(esRs.Fields(1, ""))
                ' A null value is stored as "".
                If vv Is Nothing Then vv = ""
                ' A new list is started whenever the name changes from the previous row. If one
                ' name came back in two separate runs, Hashtable.Add would throw on the second
                ' run.
                If cboName <> pName Then
                    oOs = New ArrayList
                    oOs.Add("")
                    oli.Add(cboName, oOs)
                    pName = cboName
                End If
                oOs.Add(vv)
                esRs.MoveNext()
            Loop
            Return oli
        End Using
    End Function
End Class
End Namespace
