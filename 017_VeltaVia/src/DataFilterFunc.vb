' Shared helpers that prepare a filter or condition screen. GetColName turns known system column
' names into localized captions, and GetOpName turns comparison operators into symbols or
' localized text. The FilterTablesToXml overloads flatten three kinds of table configuration into
' one XML shape, <Tables><Table Id Name><Field Id Name Type/></Table></Tables>, and the Object
' overload picks the typed overload by runtime type. Each builder drops tables that end up with no
' Field nodes and returns an empty string when no table remains.
Option Compare Text

Public Class DataFilterFunc

    ''' <summary>
    ''' Matching ignores case twice over: the argument is upper-cased, and Option Compare Text also
    ''' makes the Select Case string tests case-insensitive, so "obj_x" and "Obj_X" both reach the
    ''' OBJ_X branch. Any name not listed, including an empty string, gives an empty string.
    ''' </summary>
    Friend Shared Function GetColName(ByVal col As String) As String
        Select Case UCase$(col)
            Case "OBJECTID"
                GetColName = ResourceControl.LoadResString(5409)
            Case "CREATE_PERSON"
                GetColName = ResourceControl.LoadResString(5410)
            Case "CREATE_UNIT"
                GetColName = ResourceControl.LoadResString(5411)
            Case "CREATE_TIME"
                GetColName = ResourceControl.LoadResString(5412)
            Case "CHG_PERSON"
                GetColName = ResourceControl.LoadResString(5413)
            Case "CHG_UNIT"
                GetColName = ResourceControl.LoadResString(5414)
            Case "CHG_TIME"
                GetColName = ResourceControl.LoadResString(5415)

            Case "OBJ_X"
                GetColName = ResourceControl.LoadResString(5423)
            Case "OBJ_Y"
                GetColName = ResourceControl.LoadResString(5424)
            Case "OBJ_R"
                GetColName = ResourceControl.LoadResString(5425)

            Case "OBS_STR"
                GetColName = ResourceControl.LoadResString(5403)
            Case "OBS_MD5"
                GetColName = ResourceControl.LoadResString(5404)
            Case "OBS_CONNECTED"
                GetColName = ResourceControl.LoadResString(5405)
            Case "OBS_TIME"
                GetColName = ResourceControl.LoadResString(5406)
            Case "SYS_VERSION"
                GetColName = ResourceControl.LoadResString(5407)
            Case "SYS_CODEVERSION"
                GetColName = ResourceControl.LoadResString(5408)
            Case "SYS_TABLEVERSION"
                GetColName = ResourceControl.LoadResString(5425)
            Case Else
                GetColName = ""
        End Select
    End Function


    ''' <summary>根据报表的数据表配置，生成用于查询条件的数据表(数据表Id、数据表名、数据表属性)</summary>
    Friend Shared Function FilterTablesToXml(ByVal tables As ESRtTables, _
                                             Optional ByVal ignoreHidden As Boolean = True) As String
        Dim filterHidden As Boolean
        Dim xml As String
        ' The document serves only to create elements; nothing is appended to it, and the result
        ' is read from the detached root's OuterXml.
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlTables As System.Xml.XmlElement
        Dim xmlTable As System.Xml.XmlElement
        Dim xmlFld As System.Xml.XmlElement

        xml = ""
        xmlTables = xmlDoc.CreateElement("Tables")
        For Each tab As ESRtTable In tables
            xmlTable = xmlDoc.CreateElement("Table")
            With xmlTable
                .SetAttribute("Id", tab.Id)
                ' An empty alias falls back to the table name; for example, Name "T1" with Alias
                ' "" gives Name="T1".
                .SetAttribute("Name", IIf(tab.Alias.Length = 0, tab.Name, tab.Alias))
            End With

            For Each fld As ESRtField In tab.Fields
                '过滤隐藏字段
                filterHidden = True
                ' With ignoreHidden True (the default), filterHidden stays True and hidden fields
                ' are emitted as well; only when it is False does a field's Hidden flag leave it
                ' out.
                If Not ignoreHidden Then
                    filterHidden = Not fld.Hidden
                End If
                ' Only fields flagged IsFindFld become Field nodes, and they must also pass the
                ' hidden check above.
                If fld.IsFindFld Then
                    If filterHidden Then
                        '创建Fld结点
                        xmlFld = xmlDoc.CreateElement("Field")
                        xmlTable.AppendChild(xmlFld)

                        '添加Fld属性
                        With xmlFld
                            .SetAttribute("Id", fld.Id)
                            .SetAttribute("Name", IIf(fld.Alias.Length = 0, fld.Name, fld.Alias))
                            .SetAttribute("Type", fld.BaseType)
                        End With
                    End If

                End If
            Next
            '表中有字段，添加到表格中
            If xmlTable.HasChildNodes Then
                ' A table is added only if at least one of its fields passed both checks.
                xmlTables.AppendChild(xmlTable)
            End If
        Next
        ' With no qualifying table, the result is an empty string rather than an empty <Tables/>
        ' element.
        If xmlTables.HasChildNodes Then
            xml = xmlTables.OuterXml
        End If

        Return xml
    End Function

    ''' <summary>根据报表的数据表配置，生成用于查询条件的数据表(数据表Id、数据表名、数据表属性)</summary>
    Friend Shared Function FilterTablesToXml(ByVal qry As cESQry, _
                                             Optional ByVal ignoreHidden As Boolean = True) As String
        Dim filterHidden As Boolean
        Dim xml As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlTables As System.Xml.XmlElement
        Dim xmlTable As System.Xml.XmlElement
        Dim xmlFld As System.Xml.XmlElement
        Dim qryFld As cESQryFld
        Dim [sub] As cESQrySubTab


        xml = ""
        xmlTables = xmlDoc.CreateElement("Tables")

        ' The query's main dataset always comes first, before any sub-table, and uses DtId and
        ' DtName with no alias fallback.
        xmlTable = xmlDoc.CreateElement("Table")
        With xmlTable
            .SetAttribute("Id", qry.Ds.DtId)
            .SetAttribute("Name", qry.Ds.DtName)
        End With

        '主数据表
        For i As Integer = 0 To qry.FldCount - 1
            qryFld = qry.Fld(i)

            '过滤隐藏字段
            filterHidden = True
            ' Main-table fields follow ignoreHidden in the same way as the ESRtTables overload.
            If Not ignoreHidden Then
                filterHidden = Not qryFld.Hidden
            End If

            If qryFld.IsFilter Then '过滤字段
                If filterHidden Then
                    '创建Fld结点
                    xmlFld = xmlDoc.CreateElement("Field")
                    xmlTable.AppendChild(xmlFld)

                    '添加Fld属性
                    With xmlFld
                        .SetAttribute("Id", qryFld.FldId)
                        ' String.IsNullOrEmpty lets both a Nothing alias and an empty alias fall
                        ' back to FldName.
                        .SetAttribute("Name", IIf(String.IsNullOrEmpty(qryFld.Alias), qryFld.FldName, qryFld.Alias))
                        .SetAttribute("Type", qryFld.BaseType)
                    End With
                End If
            End If
        Next
        '主数据表中有字段，添加到表格中
        If xmlTable.HasChildNodes Then
            xmlTables.AppendChild(xmlTable)
        End If


        '查询子数据表
        For i As Integer = 0 To qry.SubTabCount - 1
            [sub] = qry.GetSubTab(i)

            '创建表结点
            xmlTable = xmlDoc.CreateElement("Table")
            With xmlTable
                .SetAttribute("Id", [sub].DtId)
                .SetAttribute("Name", [sub].DtName)
            End With

            '创建字段结点
            For k As Integer = 0 To [sub].Flds.Count - 1
                qryFld = [sub].Fld(k)

                ' Sub-table fields drop hidden ones no matter what ignoreHidden is. With the
                ' default of True, a hidden filter field of the main table is emitted, but one in
                ' a sub-table is not.
                If qryFld.IsFilter AndAlso (Not qryFld.Hidden) Then '隐藏字段不显示
                    '创建Fld结点
                    xmlFld = xmlDoc.CreateElement("Field")
                    xmlTable.AppendChild(xmlFld)

                    '添加Fld属性
                    With xmlFld
                        .SetAttribute("Id", qryFld.FldId)
                        .SetAttribute("Name", IIf(String.IsNullOrEmpty(qryFld.Alias), qryFld.FldName, qryFld.Alias))
                        .SetAttribute("Type", qryFld.BaseType)
                    End With
                End If
            Next

            '附属数据表中有字段，添加到表格中
            If xmlTable.HasChildNodes Then
                xmlTables.AppendChild(xmlTable)
            End If
        Next

        If xmlTables.HasChildNodes Then
            xml = xmlTables.OuterXml
        End If

        Return xml
    End Function

    ''' <summary>根据报表的数据表配置，生成用于查询条件的数据表(数据表Id、数据表名、数据表属性)</summary>
    Friend Shared Function FilterTablesToXml(ByVal list As ESStdList) As String
        Dim xml As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlTables As System.Xml.XmlElement
        Dim xmlTable As System.Xml.XmlElement
        Dim xmlFld As System.Xml.XmlElement
        Dim fld As CESType_ListFld

        xml = ""
        xmlTables = xmlDoc.CreateElement("Tables")

        xmlTable = xmlDoc.CreateElement("Table")
        With xmlTable
            .SetAttribute("Id", list.Ds.DtId)
            .SetAttribute("Name", list.Ds.DtName)
        End With

        ' Every list field is emitted, with no filter flag or hidden check, and it is named by
        ' DispName. The single table is therefore added exactly when CountListFld is above zero.
        For i As Integer = 0 To list.CountListFld - 1
            fld = list.ListFld(i)

            '创建Fld结点
            xmlFld = xmlDoc.CreateElement("Field")
            xmlTable.AppendChild(xmlFld)

            '添加Fld属性
            With xmlFld
                .SetAttribute("Id", fld.FldId)
                .SetAttribute("Name", fld.DispName)
                .SetAttribute("Type", fld.BaseType)
            End With
        Next
        If xmlTable.HasChildNodes Then
            xmlTables.AppendChild(xmlTable)
        End If

        If xmlTables.HasChildNodes Then
            xml = xmlTables.OuterXml
        End If

        Return xml
    End Function

    ''' <summary>
    ''' The type checks run in the order cESQry, ESStdList, ESRtTables; the cESQry and ESRtTables
    ''' calls use the default ignoreHidden of True. Nothing, or any other type, gives an empty
    ''' string.
    ''' </summary>
    Friend Shared Function FilterTablesToXml(ByVal obj As Object) As String
        Dim xml As String

        xml = ""
        If TypeOf obj Is cESQry Then
            xml = FilterTablesToXml(DirectCast(obj, cESQry))
        ElseIf TypeOf obj Is ESStdList Then
            xml = FilterTablesToXml(DirectCast(obj, ESStdList))
        ElseIf TypeOf obj Is ESRtTables Then
            xml = FilterTablesToXml(DirectCast(obj, ESRtTables))
        End If

        Return xml
    End Function

    Friend Shared Function GetOpName(ByVal opType As CESEnum_CompOp) As String
        Dim name As String

        ' The six plain comparisons map straight to their operator symbols.
        Select Case opType
            Case CESEnum_CompOp.OpEqual
                name = "="
            Case CESEnum_CompOp.OpNotEqual
                name = "<>"
            Case CESEnum_CompOp.OpGT
                name = ">"
            Case CESEnum_CompOp.OpGE
                name = ">="
            Case CESEnum_CompOp.OpLT
                name = "<"
            Case CESEnum_CompOp.OpLE
                name = "<="
            Case Else
                ' Any other operator loads a localized name from a resource block offset by the
                ' enum value: a value of 7 reads resource 27519, a value of 8 reads 27520, and so
                ' on.
                name = ResourceControl.LoadResString(27519 + opType - 7)
        End Select

        Return name
    End Function

End Class
