' Loads a standard tree for one report field, prepares its local working data and, when a filter
' applies, writes fill parameters into the local database. The caller can first set the template
' root (LoadTpXml or SetTpRoot), the field position (SetFieldPos) and fill parameters
' (SetFillParams), then call LoadTree. LoadTree reads the tree, resets its local rows, resolves
' the field and its standard settings, and ends in BuildLocalData, which runs ApplyFilter and then
' creates the local tree data. The template root must be set before LoadTree whenever GetFillSpec
' or FillTreeParams will run, because both read nodes from it.
Imports System.Xml
Imports ESWeb10
Imports ESCore3
Imports ESCalCln10

Imports CLDBCommon
Imports ESMbCore12

Namespace ESWC130023
    Friend Class cescfgStdCln
        Public ErrInfo As CesError = New CesError
        Private m_connInfo As ESWeb10.ESWeb10.connInfo
        ''' <summary>
        ''' Kept after LoadTree so BuildLocalData can call CreateLocalData on the same connected
        ''' repository.
        ''' </summary>
        Private m_treeRepo As ESStdTreeRepo
        Private m_bookProp As ESWeb10.ESWeb10.BookProp
        ''' <summary>
        ''' Receives the count that CreateLocalData reports while building local data.
        ''' </summary>
        Private m_localCount As Integer
        Private m_tree As ESStdTree
        ''' <summary>
        ''' Only set by SetFillParams, so it stays Nothing in non-local mode.
        ''' </summary>
        Private m_treeParams As ArrayList
        Private m_isLocal As Boolean
        ''' <summary>
        ''' Zero makes LoadTree build the whole tree without field settings; otherwise it selects
        ''' "fld" and "sheet" nodes by number.
        ''' </summary>
        Private m_fieldId As Integer
        Private m_row As Integer
        Private m_col As Integer
        Private m_tpXml As XmlDocument = New XmlDocument
        Private m_tpRoot As XmlElement
        Private m_fillXml As XmlDocument = New XmlDocument
        ''' <summary>
        ''' Comma-separated values, paired by position with the field ids of the FillSpec Field
        ''' attribute in FillTreeParams.
        ''' </summary>
        Private m_fillValues As String = ""
        Private m_field As ESRtField
        Private m_table As ESRtTable
        Private m_tables As ESRtTables
        Private m_fldStd As ESRtFldStd
        ''' <summary>
        ''' Holds the tab style minus one after GetFillSpec runs, or 0 if it never ran.
        ''' </summary>
        Private m_fillStyle As Integer = 0
        Private m_style As CESEnum_TreeStyle = CESEnum_TreeStyle.DefaultStyle
        Private m_separateFill As Integer = 0
        Private m_multiSel As Boolean = False
        Private m_fillCount As Integer = 0
        ''' <summary>
        ''' Taken from the first standard entry of the field, even when a dynamic standard later
        ''' replaces m_fldStd.
        ''' </summary>
        Private m_rtnType As Integer
        Private m_checkDescendant As Boolean

        ''' <summary>
        ''' isLocal decides whether LoadTree reads report tables from the local store and whether
        ''' SetFillParams has any effect.
        ''' </summary>
        Public Sub New(ByVal conn As ESWeb10.ESWeb10.connInfo, ByVal isLocal As Boolean, ByVal bookProp As ESWeb10.ESWeb10.BookProp)
            m_connInfo = conn
            m_bookProp = bookProp
            m_isLocal = isLocal
        End Sub

        Public Function FldStd() As ESRtFldStd
            Return m_fldStd
        End Function

        Public ReadOnly Property tree() As ESStdTree
            Get
                Return m_tree
            End Get
        End Property

        Public Function FillStyle() As Integer
            Return m_fillStyle
        End Function

        Public Function RtnType() As Integer
            Return m_rtnType
        End Function

        Public ReadOnly Property Style() As Integer
            Get
                Return m_style
            End Get
        End Property

        Public Function SeparateFill() As Integer
            Return m_separateFill
        End Function

        Public Function FillCount() As Integer
            Return m_fillCount
        End Function

        Public Function MultiSel() As Boolean
            Return m_multiSel
        End Function

        Public Function CheckDescendant() As Boolean
            Return m_checkDescendant
        End Function

        Public Function LocalCount() As Integer
            Return m_localCount
        End Function

        ''' <summary>
        ''' The bytes are decrypted to XML text, parsed into m_tpXml, and the document root becomes
        ''' the template root.
        ''' </summary>
        Public Sub LoadTpXml(ByVal data As Byte())
            Dim xml As String = ESWeb10.ESWeb10.PubWeb.Decrypt(data, ESWeb10.ESWeb10.PubWeb.esSec_op.Tpxml)

            m_tpXml.LoadXml(xml)
            m_tpRoot = m_tpXml.DocumentElement
        End Sub

        ''' <summary>
        ''' Lets a caller reuse an already parsed template element instead of decrypting one.
        ''' </summary>
        Public Sub SetTpRoot(ByVal root As XmlElement)
            m_tpRoot = root
        End Sub

        ''' <summary>
        ''' Ignored unless the instance is local; an empty or Nothing values string leaves earlier
        ''' fill values in place.
        ''' </summary>
        Public Sub SetFillParams(ByVal params As ArrayList, ByVal row As Integer, ByVal col As Integer, ByVal values As String)
            If m_isLocal = False Then Return

            m_treeParams = params
            m_row = row
            m_col = col

            If Not String.IsNullOrEmpty(values) Then
                m_fillValues = values
            End If
        End Sub

        ''' <summary>
        ''' Position comes from the field range's top-left cell; a horizontal table moves down by
        ''' offset rows and a vertical one right by offset columns, e.g. r1=5, offset=2 in a
        ''' horizontal table gives row 7. Setting m_tables here makes LoadTree skip its own field
        ''' search.
        ''' </summary>
        Public Sub SetFieldPos(ByVal tables As ESRtTables, ByVal tabId As Integer, ByVal fldId As Integer, ByVal offset As Integer, ByVal xlTabs As ESWeb10.ESWeb10.xlTables)
            Dim xlTab As ESWeb10.ESWeb10.xlTable, xlFld As ESWeb10.ESWeb10.xlField

            m_tables = tables
            m_table = m_tables.Item("tab" & tabId)
            m_field = m_table.Fields.Item("fld" & fldId)

            xlTab = xlTabs.item(tabId)
            xlFld = xlTab.item(fldId)
            m_row = xlFld.rng.r1
            m_col = xlFld.rng.c1
            If xlTab.Style = CESEnum_TabStyle.Horizontal Then
                m_row = m_row + offset
            ElseIf xlTab.Style = CESEnum_TabStyle.Vertical Then
                m_col = m_col + offset
            End If

        End Sub

        ''' <summary>
        ''' Returns -1 when the tree has no temporary rows; otherwise rows receives the GetRows
        ''' array and the result is the last row index, e.g. 3 rows return 2.
        ''' </summary>
        Public Function GetRowIds(ByRef rows As Object) As Integer
            Dim sql As String = "select RowID from sTmpStdTree where STId=" & m_tree.Id
            Dim pm As cESParams = New cESParams

            Dim dbA As IDBAccessor = DBHelper.CreateDba2Local(m_connInfo.localDBKey, "")
            Dim rs As IESRecordset = dbA.ExecQuery(sql, pm, Nothing)
            Using rs
                If rs.eof Then
                    Return -1
                End If
                rows = rs.GetRows(0, 0, False)
                Return rs.rowCount - 1
            End Using
        End Function

        ''' <summary>
        ''' Returns False with ErrInfo filled on any repository, lookup or build failure.
        ''' </summary>
        Public Function LoadTree(ByVal stdKey As String, ByVal fieldId As Integer) As Boolean
            m_tree = New ESStdTree
            m_treeRepo = New ESStdTreeRepo
            m_treeRepo.Connect(m_connInfo.m_stateForEsCore3, "", "")
            m_tree = m_treeRepo.GetOne(stdKey)
            If m_treeRepo.ErrNumber <> 0 Then
                ErrInfo.CheckExecIsOk(m_treeRepo.ErrNumber, m_treeRepo.ErrDescription, "")
                Return False
            End If
            m_style = m_tree.Style
            m_fieldId = fieldId

            Dim pm As cESParams = New cESParams
            Dim dbA As IDBAccessor = DBHelper.CreateDba2Local(m_connInfo.localDBKey, "")
            Dim sql As String = "update Sobject_StdSheet set ObjectId=" & m_tree.Id
            sql &= ",ObjectName=''"
            sql &= ",OwnerType="
            sql &= ",OwnerID="
            sql &= ",LastBuildDate=''"
            sql &= ",LastModifyDate=''"
            sql &= ",RelObject="
            sql &= ",BuildState="
            dbA.ExecSql(sql, pm, Nothing, False, Nothing)
            ' Resets PostValue on every temporary row of this tree before data is rebuilt.
            sql = "update sTmpStdTree set PostValue=0 where Stid=" & m_tree.Id
            dbA.ExecSql(sql, pm, Nothing, False, Nothing)

            ' With no field the whole tree is built with no report id or key, and selection
            ' defaults to multiple with no separate fill.
            If fieldId = 0 Then
                If m_treeRepo.CreateLocalData(m_connInfo.localDBKey, m_tree, m_localCount, "", "", Nothing) = False Then
                    ErrInfo.CheckExecIsOk(m_treeRepo.ErrNumber, m_treeRepo.ErrDescription, "")
                    Return False
                End If
                m_separateFill = 0
                m_multiSel = True

                Return True
            End If

            ' The first table holding a field named "fld" plus the id wins; if SetFieldPos already
            ' ran, its field is used unchanged.
            If m_tables Is Nothing Then
                m_tables = New ESRtTables
                Dim rti As New ESRtTableRepo
                rti.Connect(m_connInfo.m_stateForEsCore3, "", m_connInfo.localDBKey)
                If m_isLocal Then
                    m_tables = rti.GetAll_Local(m_bookProp.RtId, dbA, 0, False)
                Else
                    m_tables = rti.GetAll(m_bookProp.RtId, True, False, False)
                End If
                For Each rtTab As ESRtTable In m_tables
                    m_field = rtTab.Fields.Item("fld" & m_fieldId)
                    If Not (m_field Is Nothing) Then Exit For
                Next
            End If
            If m_field Is Nothing Then
                ErrInfo.SetError(-250, "fld" & m_fieldId, "")
                Return False
            End If

            m_rtnType = m_field.FldStdList.Item(0).TreeRtnType
            m_fldStd = m_field.FldStdList.Item(0)
            ' A dynamic standard replaces the field's first standard entry, so separate fill,
            ' multi-select and descendant checks below come from the dynamic entry.
            If m_field.StdType = CESEnum_StdType.DynamicStd Then
                m_fldStd = ESWeb10.ESWeb10.EsWebCore.SetFldStdInfoOnDynamic(m_field, stdKey, CESEnum_StdType.CodeNameStd)
            End If
            If Not (m_field Is Nothing) Then m_separateFill = IIf(m_fldStd.TreeSeparateFill = True, 1, 0)

            If Not (m_field Is Nothing) Then m_multiSel = m_fldStd.MultiSel
            If Not (m_field Is Nothing) Then m_checkDescendant = m_fldStd.CheckDescendant

            ' Fill style and count are only needed when several values may be filled into separate
            ' cells.
            If m_multiSel = True AndAlso m_separateFill = 1 Then
                GetFillSpec(m_tree, m_fillStyle, m_fillCount)
            End If

            Return BuildLocalData(m_tree, m_table, m_field, m_tables)

        End Function

        ''' <summary>
        ''' COM exceptions keep their error code plus the failing method's type and name; any other
        ''' exception is recorded as -250 with its message.
        ''' </summary>
        Private Function BuildLocalData(ByRef stdTree As ESStdTree, ByRef rtTable As ESRtTable, ByRef rtField As ESRtField, ByRef rtTables As ESRtTables) As Boolean
            Try
                If ApplyFilter(stdTree, rtTable, rtField, rtTables) = False Then
                    Return False
                End If

                ' A failure here is recorded in ErrInfo, and the function returns False.
                If m_treeRepo.CreateLocalData(m_connInfo.localDBKey, stdTree, m_localCount, m_bookProp.RtId, m_bookProp.kk, Nothing) = False Then
                    ErrInfo.CheckExecIsOk(m_treeRepo.ErrNumber, m_treeRepo.ErrDescription, "")
                    Return False
                End If

                Return True
            Catch ex As Runtime.InteropServices.COMException
                ErrInfo.SetError(ex.ErrorCode, ex.TargetSite.DeclaringType.FullName & "." & ex.TargetSite.Name & "_" & ex.Message, "")
                Return False
            Catch ex As Exception
                ErrInfo.SetError(-250, ex.Message, "")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Acts only when the tree's data source type is 1 and the field has a filter; in every
        ''' path it returns True, so filtering never stops the build.
        ''' </summary>
        Private Function ApplyFilter(ByRef stdTree As ESStdTree, ByRef rtTable As ESRtTable, ByRef rtField As ESRtField, ByRef rtTables As ESRtTables) As Boolean
            If stdTree.Ds.DsType <> 1 Then Return True

            If Len(rtField.StdFilter) <> 0 Then
                Dim exp As String = m_fldStd.StdFilterSpec
                ' The filter expression comes from m_fldStd, which may be the dynamic entry chosen
                ' in LoadTree.
                stdTree.ExpSpec = exp
                Dim ra As New cRuleAgent
                ra.Connect(m_connInfo.m_stateForEsCore3, "", m_connInfo.localDBKey)
                ra.InitForApp(m_bookProp.RtId, m_connInfo.m_stateForEsCore3.loginInfo.userId, m_bookProp.RcId, m_bookProp.kk, m_bookProp.wftName, rtTables, Nothing)

                If Not String.IsNullOrEmpty(m_fillValues) Then
                    FillTreeParams()
                End If

            End If
            Return True
        End Function

        ''' <summary>
        ''' Builds one XML block from the template's FillSpec and the fill values and hands it to
        ''' RcXml2LocalDB for the current report and key. Field ids from the Field attribute are
        ''' matched to values by index, e.g. fields "3,7" with values "a,b" pair 3 with a and 7 with
        ''' b.
        ''' </summary>
        Private Sub FillTreeParams()
            Dim fldIds, values As Object, i As Integer
            Dim p As XmlElement = m_fillXml.CreateElement("FillRange")
            Dim fs As XmlElement = m_tpRoot.SelectSingleNode("sheet" & m_fieldId & "/FillSpec")
            If Not fs.Attributes.GetNamedItem("Field") Is Nothing Then
                Dim ii As String = fs.GetAttribute("Field")
                If ii.Trim <> "" Then

                    fldIds = Split(ii, ",")
                    values = Split(m_fillValues, ",")

                    For i = 0 To UBound(fldIds)
                        Dim v As String = fldIds(i)
                        ' The parent of each tree fill field carries the Rt attribute, which
                        ' decides which FillSheet the field joins.
                        Dim f1 As XmlElement = m_tpRoot.SelectSingleNode("window0/TreeFillSpec/fld" & v)
                        Dim p1 As XmlElement = f1.ParentNode
                        Dim rt As String = p1.GetAttribute("Rt")
                        Dim fs1 As XmlElement = p.SelectSingleNode("FillSheet[@Rt='" & rt & "']")
                        Dim r As XmlElement
                        ' A new FillSheet starts with one FillRange anchored at the current row
                        ' and column; fields sharing the same Rt reuse its first range.
                        If fs1 Is Nothing Then
                            fs1 = m_fillXml.CreateElement("FillSheet")
                            p.AppendChild(fs1)
                            fs1.SetAttribute("Rt", rt)
                            fs1.SetAttribute("Def", 1)
                            fs1.SetAttribute("FirstFill", 1)
                            fs1.SetAttribute("LastFill", 1)
                            r = m_fillXml.CreateElement("FillRange")
                            fs1.AppendChild(r)
                            r.SetAttribute("FRng", 1)
                            r.SetAttribute("r0", m_row)
                            r.SetAttribute("c0", m_col)
                            r.SetAttribute("T", 0)
                        Else
                            r = fs1.ChildNodes(0)
                        End If

                        Dim fullText As String
                        If IsArray(values) Then
                            fullText = ESWeb10.ESWeb10.Rules.getTreeParams(values(i), m_treeParams, m_row, m_col)
                        Else
                            fullText = ""
                        End If

                        ' Multi-line text is spread over FillRange 1, 2, 3 and so on, creating
                        ' ranges as needed, and LastFill is set to the line count; text whose only
                        ' line feed is at position 0 is treated as a single line.
                        If fullText.IndexOf(vbLf) > 0 Then
                            Dim aa() As String = System.Text.RegularExpressions.Regex.Split(fullText, vbLf)
                            Dim bb As Long
                            For bb = 0 To aa.Length - 1
                                If bb > 0 Then
                                    If bb + 1 > fs1.ChildNodes.Count Then
                                        r = m_fillXml.CreateElement("FillRange")
                                        fs1.AppendChild(r)
                                        r.SetAttribute("FRng", bb + 1)
                                    Else
                                        r = fs1.ChildNodes(bb)
                                    End If
                                End If

                                Dim x As XmlElement = m_fillXml.CreateElement("Fld")
                                r.AppendChild(x)
                                With x
                                    .SetAttribute("Fid", f1.GetAttribute("id"))
                                    ' A Descendant value of -1 is written as 0; any other value is
                                    ' copied as it is.
                                    .SetAttribute("Descendant", IIf(f1.GetAttribute("Descendant") = -1, 0, f1.GetAttribute("Descendant")))
                                    .SetAttribute("Dyn", f1.GetAttribute("Dyn"))
                                    .SetAttribute("FillText", aa(bb))
                                End With
                            Next

                            fs1.SetAttribute("LastFill", aa.Length)
                        Else
                            Dim x As XmlElement = m_fillXml.CreateElement("Fld")
                            r.AppendChild(x)
                            With x
                                .SetAttribute("Fid", f1.GetAttribute("id"))
                                .SetAttribute("Descendant", IIf(f1.GetAttribute("Descendant") = -1, 0, f1.GetAttribute("Descendant")))
                                .SetAttribute("Dyn", f1.GetAttribute("Dyn"))
                                .SetAttribute("FillText", fullText)
                            End With
                        End If
                    Next
                End If
            End If

            ' Even when no Field attribute exists, the empty block is still passed on.
            ESWeb10.ESWeb10.localDB.RcXml2LocalDB(p, m_bookProp.RtId, m_bookProp.kk, DBHelper.CreateDba2Local(m_connInfo.localDBKey, ""), m_connInfo.localDBKey, False, False)

        End Sub


        ''' <summary>
        ''' Leaves both outputs unchanged when the template has no FillSpec for this field.
        ''' </summary>
        Private Sub GetFillSpec(ByVal stdTree As ESStdTree, ByRef tabStyle As CESEnum_TabStyle, ByRef count As Long)
            Dim p As XmlElement = m_tpRoot.SelectSingleNode("sheet" & m_fieldId & "/FillSpec")
            If p Is Nothing Then Return
            tabStyle = p.ParentNode.Attributes.GetNamedItem("Style").Value
            ' A cross table becomes simple when WStyle is 0, horizontal when WStyle is 1, and
            ' vertical for any other WStyle.
            If tabStyle = CESEnum_TabStyle.cross Then
                If p.GetAttribute("WStyle") = 0 Then
                    tabStyle = CESEnum_TabStyle.simple
                Else
                    tabStyle = IIf(p.GetAttribute("WStyle") = 1, CESEnum_TabStyle.Horizontal, CESEnum_TabStyle.Vertical)
                End If
            End If

            ' The count runs from the current cell to the FillSpec end inclusive, e.g. R1=12 with
            ' m_row=5 gives 8 rows; a simple table gets 0.
            Select Case tabStyle
                Case CESEnum_TabStyle.Horizontal
                    count = p.GetAttribute("R1") - m_row + 1
                Case CESEnum_TabStyle.Vertical
                    count = p.GetAttribute("C1") - m_col + 1
                Case Else
                    count = 0
            End Select
            ' The style is handed back one lower than the enum value, which is what FillStyle
            ' later returns.
            tabStyle = tabStyle - 1
        End Sub

    End Class


End Namespace
