' Backs a pop-up standard list for one runtime field: it loads a named list definition, works out
' which list columns fill which target fields, builds an optional group or tree navigator array,
' and pages list rows under keyword, tree and record-parameter filters. The constructor connects
' the list and tree repositories. SetTpXml or SetTpRoot supplies the template, and InitForCase or
' InitFldWithId fix the record array and cell. Init then loads the list and locates the field
' before GetFillInfo, GetTreeNode or GetData run. GetTreeNode fills m_oTreeRs and m_sGrpFlds,
' which MakeTreeFilter (called from GetData) reads to turn a selected node into filter conditions.
Option Strict Off
Option Explicit On

Imports CLDBCommon

Namespace ESWeb10.ESWeb10
    Partial Public Class EsPopList
        ''' <summary>
        ''' Receives repository errors through CheckExecIsOk whenever a repository reports a
        ''' non-zero ErrNumber, so callers should inspect it after a False or Nothing result.
        ''' </summary>
        Public m_err As New CesError

        Private thisConn As connInfo
        Private thisBook As BookProp

        ''' <summary>
        ''' When False, InitForCase ignores its arguments and Init reads runtime tables with GetAll
        ''' instead of GetAll_Local.
        ''' </summary>
        Private m_bHasKK As Boolean

        ''' <summary>
        ''' Record value array that getParasD passes, with m_iR and m_iC, to Rules.getTreeParams to
        ''' resolve parameter expressions.
        ''' </summary>
        Private moArrV As ArrayList

        ''' <summary>
        ''' List name used as the key for ESStdListRepo.GetOne and compared with StdName in
        ''' GetSpecOfList.
        ''' </summary>
        Private m_sName As String
        ''' <summary>
        ''' Loaded at most once by GetListObj and kept for the object's lifetime.
        ''' </summary>
        Private a_oList As ESStdList
        Private m_oListRepo As New ESStdListRepo

        Private m_oTreeRepo As New ESStdTreeRepo

        Private m_oRm As System.Resources.ResourceManager = Global.ESWeb10.Resources.res.ResourceManager
        Private m_oTreeFilter As New CESType_DataFilterCond

        '树状数组
        Private m_oTreeRs As Object = Nothing

        ''' <summary>
        ''' Comma-separated list-field indexes of the group columns, appended by GetTreeNode;
        ''' MakeTreeFilter maps path depth i to the i-th entry.
        ''' </summary>
        Private m_sGrpFlds As String = ""

        ''' <summary>
        ''' Runtime field the pop-up list serves; set by InitFldWithId or found by Init, and read
        ''' for its fill, std type and filter specs.
        ''' </summary>
        Private m_oF As ESRtField
        Private m_oT As ESRtTable
        Private m_oTabs As ESRtTables
        ''' <summary>
        ''' Sheet row and column of the current cell, used when resolving parameter values.
        ''' </summary>
        Private m_iR As Integer
        Private m_iC As Integer

        ''' <summary>
        ''' Template document whose root (moTpRoot) is queried in getParasD for ts/t/f nodes by
        ''' field id.
        ''' </summary>
        Private moTpXml As New Xml.XmlDocument
        Private moTpRoot As Xml.XmlElement
        ''' <summary>
        ''' Owner document for the record XML elements that getParasD builds.
        ''' </summary>
        Private moRcXml As New Xml.XmlDocument

        ''' <summary>
        ''' Merged with m_sFilter by getDataFilter; either one alone is returned unchanged.
        ''' </summary>
        Private msStdFilter As String = ""
        Private m_sFilter As String = ""
        ''' <summary>
        ''' Expression spec filled by GetSpecOfList and copied onto the list before each Execute.
        ''' </summary>
        Private m_sExpSpec As String = ""
        ''' <summary>
        ''' Accumulates the target field ids that GetFillInfo keeps, comma-separated.
        ''' </summary>
        Private msFillFlds As String = ""
        Private msRtfId As Integer
        ''' <summary>
        ''' Comma-separated parameter expressions from InitForCase; when non-empty, GetSpecOfList
        ''' runs getParasD.
        ''' </summary>
        Private msParas As String = ""
        ''' <summary>
        ''' Both repositories are connected to the same state and local database key here, which
        ''' GetListObj and BuildStdTreeGrp rely on.
        ''' </summary>
        Public Sub New(ByVal conn As connInfo, ByVal hasKK As Boolean, ByVal paraThisBook As BookProp)
            thisConn = conn

            thisBook = paraThisBook
            m_bHasKK = hasKK
            m_oListRepo.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            m_oTreeRepo.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        End Sub
        ''' <summary>
        ''' Decrypts the template bytes with the Tpxml operation and reloads moTpXml, replacing any
        ''' root set by SetTpRoot.
        ''' </summary>
        Public Sub SetTpXml(ByVal tpXml As Byte())
            Dim stps As String
            stps = Decrypt(tpXml, esSec_op.Tpxml)
            moTpXml.LoadXml(stps)
            moTpRoot = moTpXml.DocumentElement
        End Sub
        Public Sub SetTpRoot(ByVal xml As Xml.XmlElement)
            moTpRoot = xml
        End Sub
        ''' <summary>
        ''' Only takes effect when m_bHasKK is True. An empty filter leaves any earlier msParas in
        ''' place.
        ''' </summary>
        Public Sub InitForCase(ByVal arrV As ArrayList, ByVal r As Integer, ByVal c As Integer, ByVal filter As String)
            If Not m_bHasKK Then Return

            moArrV = arrV
            m_iR = r
            m_iC = c
            If Not String.IsNullOrEmpty(filter) Then
                msParas = filter
            End If
        End Sub
        ''' <summary>
        ''' Resolves the table and field by the keys "T"&amp;tId and "F"&amp;fId, then starts at the
        ''' top-left cell of the field's sheet range. Example: r1=5, c1=3, pos=2 in a vertical table
        ''' gives row 7, column 3; in a column list it gives row 5, column 5.
        ''' </summary>
        Public Sub InitFldWithId(ByVal tabs As ESRtTables, ByVal tId As Integer, ByVal fId As Integer, ByVal pos As Integer, ByVal xlTabs As xlTables)
            Dim xlT As xlTable
            Dim xlF As xlField

            m_oTabs = tabs
            m_oT = m_oTabs.Item("T" & tId)
            m_oF = m_oT.Fields.Item("F" & fId)

            xlT = xlTabs.item(xlTable.MakeLocalName(tId))
            xlF = xlT.Item(xlField.MakeLocalName(fId))
            m_iR = xlF.rng.r1
            m_iC = xlF.rng.c1
            ' In a vertical table, record pos lies pos rows below the field's first cell; in a column
            ' list, pos columns to its right.
            If xlT.Style = CESEnum_TabStyle.Tab_Virtical Then
                m_iR = m_iR + pos
            ElseIf xlT.Style = CESEnum_TabStyle.tsColList Then
                m_iC = m_iC + pos
            End If
        End Sub

        ''' <summary>
        ''' Loads the list by m_sName only on the first call. Later calls return True without a
        ''' lookup, so Init with another name keeps the first list.
        ''' </summary>
        Private Function GetListObj() As Boolean
            If a_oList Is Nothing Then
                a_oList = m_oListRepo.GetOne(m_sName)
                If m_oListRepo.ErrNumber <> 0 Then
                    m_err.CheckExecIsOk(m_oListRepo, "")
                    Return False
                End If
            End If
            Return True
        End Function
        ''' <summary>
        ''' Loads the list and, when InitFldWithId has not supplied tables, reads every runtime
        ''' table of the book (local copies when m_bHasKK) and keeps the first field keyed
        ''' "F"&amp;rtfId. If no table has it, m_oF is left Nothing. Returns False only when the
        ''' list fails to load.
        ''' </summary>
        Friend Function Init(ByVal name As String, ByVal rtfId As Integer) As Boolean
            msRtfId = rtfId
            m_sName = name
            If Not GetListObj() Then Return False
            If m_oTabs Is Nothing Then
                m_oTabs = New ESRtTables
                Dim rtTabRepo As New ESRtTableRepo
                rtTabRepo.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
                Dim rtTab As ESRtTable
                If Not m_bHasKK Then
                    m_oTabs = rtTabRepo.GetAll(thisBook.RtId, True, False, False)
                Else
                    m_oTabs = rtTabRepo.GetAll_Local(thisBook.RtId, DBHelper.CreateDba2Local(thisConn.localDBKey, ""), CESEnum_TabStyle.Tab_Free, False)
                End If
                For Each rtTab In m_oTabs
                    m_oF = rtTab.Fields.Item("F" & msRtfId)
                    If m_oF IsNot Nothing Then
                        Exit For
                    End If
                Next
            End If
            Return True
        End Function
        ''' <summary>
        ''' Returns one Hashtable per fill mapping: fmIdx is the source column index, toFId and
        ''' toTId are the target, and s=-1 marks a flagged source. The fill text reads "from-&gt;to"
        ''' pairs joined by commas, and "from" may be "fldId:flag". Example: "12:1-&gt;34,15-&gt;36"
        ''' yields {fmIdx=h("12"), toFId=34, s=-1} and {fmIdx=h("15"), toFId=36}.
        ''' </summary>
        Friend Function GetFillInfo(ByVal mbTables As Object) As ArrayList
            Dim arrFillInfo As New ArrayList
            Dim arrFlds() As String
            Dim arrFLd() As String
            Dim i, n As Integer
            Dim h As Hashtable
            Dim arr As Hashtable
            Dim toFId, toTId As Integer
            Dim fmFId As String
            Dim fillFld As String = m_oF.ListFill
            Dim to_ As String

            ' Fields whose std comes from another field take ListFill from the dynamic std info
            ' for this list name instead of their own.
            If m_oF.StdType = CESEnum_StdType.Cs_StdFromField Then
                Dim fldStd As ESRtFldStd = SetFldStdInfoOnDynamic(m_oF, m_sName, CESEnum_StdType.Cs_StdFromList)
                fillFld = fldStd.ListFill
            End If
            ' With no fill spec, the first list field flagged IsReturnText fills this field,
            ' falling back to list field 0. Example: fields 7 and 9 where only 9 returns text, for
            ' field 40, gives "9->40".
            If String.IsNullOrEmpty(fillFld) Then
                For i = 0 To a_oList.CountListFld - 1
                    If a_oList.ListFld(i).IsReturnText Then
                        fillFld = a_oList.ListFld(i).FldId & "->" & m_oF.Id
                        Exit For
                    End If
                Next
                If String.IsNullOrEmpty(fillFld) Then
                    fillFld = a_oList.ListFld(0).FldId & "->" & m_oF.Id
                End If
            End If

            '确定源字段是否已是初始字段
            h = New Hashtable
            Dim s As String = ""
            For i = 0 To a_oList.CountListFld - 1
                Dim listF As CESType_ListFld = a_oList.ListFld(i)
                ' Maps each list field id, as text, to its column index. Hashtable.Add throws if
                ' two list fields share an id.
                h.Add(listF.FldId.ToString, i)
                If listF.BaseType = CESEnum_BaseType.Cs_BaseType_Files Then
                    f_appItemToList(i + 1, s, ",", True)
                End If
            Next

            arrFlds = fillFld.Split(","c)
            n = UBound(arrFlds)
            For i = 0 To n
                toFId = 0
                ' Source id is the text before "->", with any ":flag" suffix split off; only a
                ' numeric flag is kept.
                fmFId = Split(arrFlds(i), "->")(0)
                If fmFId.IndexOf(":"c) >= 0 Then
                    arrFLd = fmFId.Split(":"c)
                    fmFId = arrFLd(0)
                    If IsNumeric(arrFLd(1)) Then
                        toFId = arrFLd(1)
                    End If
                End If
                to_ = Split(arrFlds(i), "->")(1)
                ' When mbTables is given, targets it does not hold are dropped from both
                ' msFillFlds and the result. toTId is stored as it stands after the ExistsFld
                ' call. With Nothing, every pair is kept.
                If Not mbTables Is Nothing AndAlso Not mbTables.ExistsFld(to_, toTId) Then
                    Continue For
                End If
                f_appItemToList(to_, msFillFlds, ",", True)
                arr = New Hashtable
                ' An id missing from h stores Nothing as fmIdx, because a Hashtable lookup of an
                ' absent key yields Nothing.
                arr.Add("fmIdx", h(fmFId.ToString))
                arr.Add("toFId", CInt(to_))
                arr.Add("toTId", toTId)
                If toFId = 1 Then
                    arr.Add("s", -1)
                End If
                arrFillInfo.Add(arr)
            Next
            Return arrFillInfo
        End Function
        ''' <summary>
        ''' Builds a 3 x N navigator array: row 0 holds a node key, row 1 its display value and row
        ''' 2 its parent key. Column 0 is the root, labelled with resource S00107 and with no
        ''' parent. Grouped lists build nodes from group query rows. Tree-grouped lists delegate to
        ''' BuildStdTreeGrp. Anything else returns Nothing.
        ''' </summary>
        Friend Function GetTreeNode() As Object
            If a_oList.HasGrp Then
                '分组列表
                Dim i, n As Integer
                Dim j As Integer
                Dim listGrpSpec As String
                Dim rsGrp As CLDBCommon.IESRecordset
                Dim sFields As String
                listGrpSpec = ""
                ' Also refreshes m_sExpSpec, and a field-level group spec overrides the list's own
                ' GrpSpec for the group query.
                GetSpecOfList(m_oTabs, m_sExpSpec, listGrpSpec)
                If Not String.IsNullOrEmpty(listGrpSpec) Then
                    a_oList.GrpSpec = listGrpSpec
                End If
                rsGrp = Me.m_oListRepo.ExecuteGrp(a_oList, 0, 1, Nothing, "", "", thisBook.kk)
                If m_oListRepo.ErrNumber <> 0 Then
                    m_err.CheckExecIsOk(m_oListRepo, "")
                    Return Nothing
                End If

                If a_oList.CountListFld = 0 OrElse rsGrp.rowCount = 0 Then
                    Return Nothing
                End If
                For i = 0 To a_oList.CountListFld - 1
                    If a_oList.ListFld(i).IsGrp Then
                        ' Each group column's index and display name are recorded. The names pick
                        ' the group columns out of the query result, and the indexes serve
                        ' MakeTreeFilter.
                        m_sGrpFlds = IIf(m_sGrpFlds = "", i.ToString, m_sGrpFlds & "," & i.ToString)
                        sFields = IIf(sFields = "", a_oList.ListFld(i).DispName, sFields & "," & a_oList.ListFld(i).DispName)
                    End If
                Next
                If sFields = "" Then Return Nothing

                j = 1
                ' Sized for one node per group column per record plus the root, because each
                ' record adds its own chain and repeated prefixes are not merged.
                m_oTreeRs = New Object(2, rsGrp.rowCount * m_sGrpFlds.Split(","c).Length) {}
                m_oTreeRs(0, 0) = m_oRm.GetString("S00107")
                m_oTreeRs(1, 0) = m_oRm.GetString("S00107")
                m_oTreeRs(2, 0) = ""
                Dim valueRelation As String
                Dim NameRelation As String
                For i = 0 To rsGrp.rowCount - 1
                    valueRelation = m_oRm.GetString("S00107")
                    NameRelation = m_oRm.GetString("S00107")
                    For n = 0 To rsGrp.fieldCount - 1
                        ' Wrapping the names in commas makes matches whole-name, so "Area" does
                        ' not match inside "SubArea".
                        If InStr("," & sFields & ",", "," & rsGrp.fieldName(n) & ",") > 0 Then
                            ' Keys chain down the path. With root label R and group values
                            ' "A","X", the nodes are (R-A, A, R) then (R-A-X, X, R-A). An empty
                            ' value appends the column index without a dash, e.g. "R2".
                            NameRelation = valueRelation
                            If rsGrp.fields(n).ToString = "" Then
                                valueRelation = valueRelation & n
                            Else
                                valueRelation = valueRelation & "-" & rsGrp.fields(n).ToString
                            End If
                            m_oTreeRs(0, j) = valueRelation
                            m_oTreeRs(1, j) = rsGrp.fields(n)
                            m_oTreeRs(2, j) = NameRelation
                            j += 1
                        End If
                    Next
                    rsGrp.MoveNext()
                Next
            Else
                If a_oList.GrpType = CESEnum_ListGrpType.Cs_ListGrp_Tree Then
                    Dim oFld As CESType_ListFld
                    Dim i As Integer
                    For i = 0 To a_oList.CountListFld - 1
                        oFld = a_oList.ListFld(i)
                        With oFld
                            If .TreeId <> 0 Then
                                BuildStdTreeGrp(.TreeId)
                                Exit For
                            End If
                        End With
                    Next
                Else
                    Return Nothing
                End If
            End If

            Return m_oTreeRs
        End Function
        ''' <summary>
        ''' Copies the standard tree into the local database with CreateLocalData, then reads table
        ''' Tree_&lt;id&gt; columns k, v and fk into m_oTreeRs as (k, v, fk) from column 1 on. An
        ''' empty table returns before m_oTreeRs is replaced. Using disposes the recordset on that
        ''' early return too.
        ''' </summary>
        Private Sub BuildStdTreeGrp(ByVal treeId As Integer)
            Dim i As Integer
            Dim dba As IDBAccessor
            Dim rsEx As IESRecordset
            Dim oTree As ESStdTree
            Dim params As New cESParams
            Dim errstr As Integer

            Dim k As String
            Dim fk As String
            Dim v As String

            oTree = m_oTreeRepo.GetOne(treeId)
            If m_oTreeRepo.ErrNumber <> 0 Then
                m_err.CheckExecIsOk(m_oTreeRepo, "")
                Return
            End If
            dba = DBHelper.CreateDba2Local(thisConn.localDBKey, "")
            If Not m_oTreeRepo.CreateLocalData(thisConn.localDBKey, oTree, errstr, "", "", Nothing) Then
                m_err.CheckExecIsOk(m_oTreeRepo, "")
                Return
            End If
            rsEx = dba.SelectTable("Tree_" & oTree.Id, "k,v,fk", params, Nothing, Nothing, Nothing)
            Using rsEx
                If rsEx.eof Then Return
                m_oTreeRs = New Object(2, rsEx.rowCount) {}
                m_oTreeRs(0, 0) = m_oRm.GetString("S00107")
                m_oTreeRs(1, 0) = m_oRm.GetString("S00107")
                m_oTreeRs(2, 0) = ""
                For i = 0 To rsEx.rowCount - 1
                    k = rsEx.fields("k")
                    fk = rsEx.fields("fk")
                    ' Top-level rows have no parent key, so they are attached to the root label of
                    ' column 0.
                    If fk = "" Then fk = m_oRm.GetString("S00107")
                    v = rsEx.fields("v")
                    m_oTreeRs(0, i + 1) = k
                    m_oTreeRs(1, i + 1) = v
                    m_oTreeRs(2, i + 1) = fk
                    rsEx.MoveNext()
                Next
            End Using
        End Sub
        ''' <summary>
        ''' Takes the filter and group specs from the FldStdList entry named m_sName when the field
        ''' draws its std from another field, and otherwise from the field itself. If none matches,
        ''' spec keeps its incoming value. An empty spec falls back to the list's ExpSpec and
        ''' GrpSpec and skips the rule agent and parameters.
        ''' </summary>
        Private Function GetSpecOfList(ByRef oTabs As ESRtTables, ByRef spec As String, Optional ByRef grpSpec As String = "") As Boolean
            If Not GetListObj() Then Return False
            Dim [oF] As ESRtField = m_oF
            Dim RtFldStd As ESRtFldStd
            If m_oF.StdType = CESEnum_StdType.Cs_StdFromField Then
                For Each RtFldStd In m_oF.FldStdList
                    If RtFldStd.StdName = m_sName Then
                        spec = RtFldStd.StdFilterSpec
                        grpSpec = RtFldStd.ListGrpSpec
                        Exit For
                    End If
                Next
            Else
                spec = m_oF.StdFilterSpec
                grpSpec = m_oF.ListGrpSpec
            End If
            If String.IsNullOrEmpty(spec) Then
                spec = a_oList.ExpSpec
                grpSpec = a_oList.GrpSpec
                Return True
            End If
            ' The rule agent is initialised with the book's runtime and record ids, the user, kk,
            ' workflow name and tables before parameter values are written.
            Dim myAgent As New cRuleAgent
            myAgent.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            myAgent.InitForApp(thisBook.RtId, thisConn.m_stateForEsCore3.loginInfo.userId, thisBook.RcId, thisBook.kk, thisBook.wftName, oTabs, Nothing)
            If msParas.Length > 0 Then
                getParasD()
            End If
            Return True
        End Function
        ''' <summary>
        ''' Builds a record document "d" holding the parameter fields listed in the tpara attribute
        ''' of field msRtfId and writes it to the local database, so the list query can use the
        ''' current record's values. The i-th tpara field takes the value of the i-th msParas
        ''' expression. Fields of the same template table share one "t" element.
        ''' </summary>
        Private Sub getParasD()
            Dim tpara As Object
            Dim v As Object
            Dim b As Boolean
            Dim i As Integer
            Dim rNode As Xml.XmlElement
            Dim dNode As Xml.XmlElement = moRcXml.CreateElement("d")
            Dim fNode As Xml.XmlElement
            Dim tNode As Xml.XmlElement
            Dim rowNode As Xml.XmlElement
            Dim sv As String
            Dim disp As String
            Dim paras As String
            '得到标准字段的所有参数域
            rNode = moTpRoot.SelectSingleNode("ts/t/f[@i='" & msRtfId & "']")
            If rNode.Attributes.GetNamedItem("tpara") IsNot Nothing Then
                paras = rNode.GetAttribute("tpara")
                If paras.Trim <> "" Then
                    tpara = Split(paras, ",")
                    v = Split(msParas, ",")
                    For i = 0 To UBound(tpara)
                        rNode = moTpRoot.SelectSingleNode("ts/t/f[@i='" & tpara(i) & "']")
                        tNode = rNode.ParentNode
                        ' Tables whose s attribute is 4 get x=1 and y=1 on their first record row.
                        b = tNode.GetAttribute("s") = 4
                        disp = tNode.GetAttribute("i")
                        ' Reusing an existing "t" keeps several parameters of one table in the
                        ' same record rows instead of creating duplicate tables.
                        rowNode = dNode.SelectSingleNode("t[@i='" & disp & "']")
                        If rowNode Is Nothing Then
                            rowNode = moRcXml.CreateElement("t")
                            dNode.AppendChild(rowNode)
                            rowNode.SetAttribute("i", disp)
                            ' A new table starts with a single record row r with n=1.
                            rowNode.SetAttribute("rn", 1)
                            rowNode.SetAttribute("rn1", 1)
                            rowNode.SetAttribute("rn2", 1)
                            fNode = moRcXml.CreateElement("r")
                            rowNode.AppendChild(fNode)
                            fNode.SetAttribute("n", 1)
                            fNode.SetAttribute("nu", 0)
                            If b Then
                                fNode.SetAttribute("x", 1)
                                fNode.SetAttribute("y", 1)
                            End If
                        Else
                            fNode = rowNode.ChildNodes(0)
                        End If
                        If IsArray(v) Then
                            sv = Rules.getTreeParams(CStr(v(i)), moArrV, m_iR, m_iC)
                        Else
                            sv = ""
                        End If
                        ' Multiple values come joined by "#####". Value k goes into record row
                        ' k+1, and rows are created as needed. "a#####b" fills rows 1 and 2 and
                        ' sets rn to 2.
                        If sv.IndexOf("#####") >= 0 Then '多值 v2#####v2.1#####v2.2 ...
                            Dim vt As Object() = System.Text.RegularExpressions.Regex.Split(sv, "#####")
                            Dim k As Long
                            For k = 0 To vt.Length - 1
                                If k > 0 Then
                                    If k + 1 > rowNode.ChildNodes.Count Then
                                        fNode = moRcXml.CreateElement("r")
                                        rowNode.AppendChild(fNode)
                                        fNode.SetAttribute("n", k + 1)
                                    Else
                                        fNode = rowNode.ChildNodes(k)
                                    End If
                                End If
                                tNode = moRcXml.CreateElement("f")
                                fNode.AppendChild(tNode)
                                With tNode
                                    .SetAttribute("i", rNode.GetAttribute("i"))
                                    ' A template s of -1 is written as 0, and other values are
                                    ' copied as they are.
                                    .SetAttribute("s", IIf(rNode.GetAttribute("s") = -1, 0, rNode.GetAttribute("s")))
                                    .SetAttribute("bt", rNode.GetAttribute("bt"))
                                    .SetAttribute("v", vt(k))
                                End With
                            Next
                            rowNode.SetAttribute("rn", vt.Length)
                        Else
                            tNode = moRcXml.CreateElement("f")
                            fNode.AppendChild(tNode)
                            With tNode
                                .SetAttribute("i", rNode.GetAttribute("i"))
                                .SetAttribute("s", IIf(rNode.GetAttribute("s") = -1, 0, rNode.GetAttribute("s")))
                                .SetAttribute("bt", rNode.GetAttribute("bt"))
                                .SetAttribute("v", sv)
                            End With
                        End If
                    Next
                End If
            End If
            ' Runs even when no tpara attribute exists, in which case the written "d" element is
            ' empty.
            localDB.RcXml2LocalDB(dNode, thisBook.RtId, thisBook.kk, thisConn.localDba, thisConn.localDBKey, False, False)
        End Sub
        ''' <summary>
        ''' Fetches one page of 20 list rows into arrRs and reports the total, page count and hidden
        ''' columns. When bFirst is set and the list only shows after filtering, no query runs:
        ''' recordNum and pageNum stay 0 and the page index is clamped to 0. Tree filters need
        ''' GetTreeNode to have run first.
        ''' </summary>
        Friend Function GetData(ByRef recordNum As Integer, ByRef pageIndexBaseOne As Integer, ByRef arrRs As Object, ByRef pageNum As Integer, ByRef rowNum As Integer, Optional ByVal filter As String = "", Optional ByVal bFirst As Boolean = False, Optional ByRef hiddenCols As String = "", Optional ByVal treeName As String = "", Optional ByRef fIds As List(Of Integer) = Nothing) As Boolean
            Dim i As Integer
            recordNum = 0
            pageNum = 0
            If Not GetListObj() Then Return False
            If Not bFirst Or (bFirst And (Not a_oList.ShowByFilter)) Then
                Dim pagesize As Integer = 20
                Dim notLoadAll As Integer = 0
                Dim rs As CLDBCommon.IESRecordset
                Dim dataFilter As String
                Dim m_sHiddenFlds As String

                dataFilter = getDataFilter()

                ' Runs getParasD when parameters exist, so record values reach the local database
                ' before Execute reads them.
                GetSpecOfList(m_oTabs, m_sExpSpec)
                a_oList.ExpSpec = m_sExpSpec
                MakeTreeFilter(treeName)
                ' The keyword filter is wrapped in % by GetFilter, and the tree conditions come
                ' from MakeTreeFilter.
                rs = Me.m_oListRepo.Execute(a_oList, notLoadAll, pagesize, pageIndexBaseOne, Me.m_oTreeFilter, Nothing, GetFilter(filter), "", CESEnum_OrdType.Cs_Ord_Asc, thisBook.RtId, thisBook.kk, thisConn.localDBKey)


                ' rowNum=1 tells the caller that column 0 is a row counter and real fields start
                ' at column 1.
                If rs.fieldName(0) = "_rowNum" Then
                    rowNum = 1
                Else
                    rowNum = 0
                End If

                m_sHiddenFlds = Me.GetHiddenFlds()
                ' Collects result column indexes, as text, whose names appear in the hidden-field
                ' list, e.g. "2,5".
                For i = 0 To rs.fieldCount - 1
                    If f_itemExists(rs.fieldName(i), m_sHiddenFlds, ",") Then
                        f_appItemToList(CStr(i), hiddenCols, ",", True)
                    End If
                Next
                If Me.m_oListRepo.ErrNumber <> 0 Then
                    m_err.CheckExecIsOk(m_oListRepo, "")
                    Return False
                End If
                ' A zero count from Execute means all rows were loaded, so the loaded row count
                ' serves as the total.
                If notLoadAll = 0 Then
                    notLoadAll = rs.rowCount
                End If
                recordNum = notLoadAll
                If Not rs.eof Then
                    arrRs = rs.GetRows(0, 0, False)
                    ' Example: 45 records give Ceiling(45/20)=3 pages. With no rows, eof skips
                    ' this and pageNum stays 0.
                    pageNum = CInt(Math.Max(1, Math.Ceiling(notLoadAll / pagesize)))
                End If
                ' Lists list FldIds in result-column order, matched by display name; columns such
                ' as _rowNum with no list field are skipped. Duplicate display names would make
                ' Dictionary.Add throw.
                If Not fIds Is Nothing Then
                    Dim hash As New Dictionary(Of String, Integer)
                    For i = 0 To a_oList.CountListFld - 1
                        hash.Add(a_oList.ListFld(i).DispName, a_oList.ListFld(i).FldId)
                    Next
                    For i = 0 To rs.fieldCount - 1
                        If hash.ContainsKey(rs.fieldName(i)) Then
                            fIds.Add(hash(rs.fieldName(i)))
                        End If
                    Next
                End If
            End If
            ' Example: asking for page 5 of 3 returns page 3, and with no pages the index becomes
            ' 0.
            If pageIndexBaseOne > pageNum Then
                pageIndexBaseOne = pageNum
            End If
            Return True
        End Function
        ''' <summary>
        ''' Wraps the keyword as "%abc%" for pattern matching unless it already begins or ends with
        ''' %. "abc%" and "%abc" pass through, and an empty filter stays empty.
        ''' </summary>
        Private Function GetFilter(ByVal filter As String) As String
            Dim s As String = filter
            '将%在后台添加
            If Not String.IsNullOrEmpty(s) Then
                If Left(s, 1) <> "%" AndAlso Right(s, 1) <> "%" Then
                    s = "%" & s & "%"
                End If
            End If
            Return s
        End Function
        ''' <summary>
        ''' When both filters exist, the last child of the standard filter's root is moved under
        ''' m_sFilter's root and the merged XML is returned.
        ''' </summary>
        Private Function getDataFilter() As String
            Dim filter As String
            If msStdFilter = "" Then
                filter = m_sFilter
            ElseIf m_sFilter = "" Then
                filter = msStdFilter
            Else
                Dim xmlDoc As New Xml.XmlDocument
                Dim xmlNodeFrom As Xml.XmlNode
                Dim xmlRoot As Xml.XmlElement
                Dim oRoot As Xml.XmlElement
                xmlDoc.LoadXml(m_sFilter)
                xmlRoot = xmlDoc.DocumentElement
                xmlDoc.LoadXml(msStdFilter)
                oRoot = xmlDoc.DocumentElement
                xmlNodeFrom = oRoot.LastChild
                xmlRoot.AppendChild(xmlNodeFrom)
                filter = xmlRoot.OuterXml
                xmlDoc = Nothing
                xmlRoot = Nothing
                oRoot = Nothing
                xmlNodeFrom = Nothing
            End If
            Return filter
        End Function

        ''' <summary>
        ''' Returns the FldName values of hidden list fields, comma-separated. It is empty when no
        ''' list or no fields are loaded, and any exception returns whatever was collected before
        ''' it.
        ''' </summary>
        Public Function GetHiddenFlds() As String
            Dim i As Integer
            Dim ret As String = ""
            Dim oLF As CESType_ListFld
            Try
                If a_oList Is Nothing Then
                    ret = ""
                    Return ret
                End If

                If a_oList.CountListFld = 0 Then
                    ret = ""
                    Return ret
                End If

                For i = 0 To a_oList.CountListFld - 1
                    oLF = a_oList.ListFld(i)
                    If oLF.Hidden Then
                        f_appItemToList(oLF.FldName, ret, ",", True)
                    End If
                Next
            Catch ex As Exception
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Turns a selected navigator path into tree filter conditions. Segments are joined by
        ''' "--", and each is "key|text". An empty path, or a single segment whose key equals the
        ''' root label, clears the conditions. Grouped lists get one equality per segment after the
        ''' root, matched to the group columns in m_sGrpFlds order. Example: "R--A--X" sets group
        ''' column 0 = "A" and column 1 = "X".
        ''' </summary>
        Private Sub MakeTreeFilter(ByVal treeName As String)
            Dim tFN() As String
            Dim oCond As CESType_DataFilterCondItem
            Dim oGrpFlds() As String

            Dim i, n As Integer
            Dim oFld As CESType_ListFld
            Dim findKV As String
            If Not String.IsNullOrEmpty(treeName) AndAlso Not (Split(treeName, "--").Length = 1 AndAlso treeName.Split("|"c)(0) = m_oRm.GetString("S00107")) Then
                tFN = Split(treeName, "--")
                m_oTreeFilter.CondList.Clear()
                oCond = New CESType_DataFilterCondItem
                If a_oList.HasGrp Then
                    oGrpFlds = Split(m_sGrpFlds, ",")
                    n = UBound(tFN) - 1
                    For i = 0 To n
                        oCond = New CESType_DataFilterCondItem
                        oCond.FName = a_oList.ListFld(oGrpFlds(i)).RealName
                        oCond.op = "="
                        ' Group values are quoted in double quotes before comparison.
                        oCond.v = """" & tFN(i + 1).Split("|"c)(0) & """"
                        oCond.BaseType = a_oList.ListFld(oGrpFlds(i)).BaseType
                        m_oTreeFilter.CondList.Add(oCond)
                    Next
                ElseIf a_oList.GrpType = CESEnum_ListGrpType.Cs_ListGrp_Tree Then
                    '统计树
                    treeName = tFN(UBound(tFN))
                    findKV = ""
                    For i = 0 To a_oList.CountListFld - 1
                        oFld = a_oList.ListFld(i)
                        With oFld
                            If .TreeId <> 0 Then
                                If .TreeFldId = 0 Then
                                    '一级树，比较对象是k;
                                    findKV = treeName.Split("|"c)(0)
                                Else
                                    '二级树,比较对象是树上的v;
                                    findKV = treeName.Split("|"c)(1)
                                End If
                                ' Appends the descendants of the node named by the last segment's
                                ' text to findKV, space-separated. When TreeFldId is 0, row 1
                                ' display values are appended; otherwise row 0 keys are.
                                getValue(findKV, treeName.Split("|"c)(1), Not .TreeFldId <> 0)
                                Exit For
                            End If
                        End With
                    Next
                    ' A single condition on the list's tree link field carries the whole
                    ' space-separated set.
                    oCond = New CESType_DataFilterCondItem
                    oCond.op = "="
                    oCond.FName = a_oList.TreeLinkFldName
                    oCond.v = findKV
                    oCond.BaseType = a_oList.TreeLinkFldBaseType
                    m_oTreeFilter.CondList.Add(oCond)
                End If
            Else
                m_oTreeFilter.CondList.Clear()
            End If
        End Sub
        '二级树树值，一定是第一级的子类，由子类的值可以找到所在的Tree节点
        '为一级的Value,key是二级树中第一级的key即saId
        Private Sub getValue(ByRef v As String, ByVal fk As String, ByVal disPlay As Boolean)
            ' Walks m_oTreeRs depth-first. Every column whose parent (row 2) equals fk has its row
            ' 1 or row 0 value appended to v, and the walk then recurses on that column's key.
            ' Example: v="A", nodes k2 under k1 and k3 under k2, fk="k1", disPlay False gives "A
            ' k2 k3". Nothing when the array is unset.
            Dim coll As New ArrayList
            Dim i As Integer
            If m_oTreeRs Is Nothing Then Return
            For i = 0 To UBound(m_oTreeRs, 2)
                If fk = m_oTreeRs(2, i) Then
                    coll.Add(m_oTreeRs(0, i))
                    If disPlay Then
                        f_appItemToList(m_oTreeRs(1, i), v, " ", True)
                    Else
                        f_appItemToList(m_oTreeRs(0, i), v, " ", True)
                    End If
                End If
            Next

            For i = 0 To coll.Count - 1
                getValue(v, coll.Item(i), disPlay)
            Next
        End Sub
    End Class
End Namespace
