' Builds XML descriptions of the fields a user may filter on, and maps filter field codes and
' comparison operators to display text. ExportXml is the entry point: it checks the runtime type
' of the source and hands it to the table, query or standard-list exporter. Each exporter builds
' detached elements shaped tabs/tab/fld, adds a tab only when it has at least one fld, and returns
' the OuterXml. It returns an empty string when nothing qualifies. CurrentNodeBase is a separate
' holder for one node's id, name, text, value and active flag.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Xml

Namespace ObtaTor
''' <summary>
''' Holds the data for one node. IsActive starts as True through Initialize.
''' </summary>
Public Class CurrentNodeBase
    Friend Property NodeId As Integer
    Friend Property NodeName As String
    Friend Property NodeText As String
    Friend Property NodeValue As String
    Friend Property IsActive As Boolean

    ''' <summary>
    ''' Initialize is Overridable and is called from this constructor, so a derived override runs
    ''' before the derived class's own field initializers and constructor body.
    ''' </summary>
    Public Sub New()
        Initialize()
    End Sub

    Friend Overridable Sub Initialize()
        IsActive = True
    End Sub
End Class


Public Class DataFilterFunc
    ''' <summary>
    ''' Converts the code to upper case and maps it to a resource string id; any code not listed
    ''' returns an empty string. RCDESC and WIDESC share resource 5427, and REPLACERNAME_LSTFILL and
    ''' COMBYNAME_A share 5425, so editing either resource changes both labels.
    ''' </summary>
    Friend Shared Function LocalizeFilterField(ByVal pCode As String) As String
        Select Case UCase(pCode)
            Case "DATATABLE"
                ''章节信息
                LocalizeFilterField = LoadResString(5409)
            Case "LOCKSTATE"
                ''锁定标志
                LocalizeFilterField = LoadResString(5410)
            Case "LSTFILLERNAME"
                '' 最后填写人
                LocalizeFilterField = LoadResString(5411)
            Case "FILLDATE"
                '' 填写日期
                LocalizeFilterField = LoadResString(5412)
            Case "FILLUSERNAME"
                '' 填写人 
                LocalizeFilterField = LoadResString(5413)
            Case "FILLDEPTNAME"
                '' 所在科室
                LocalizeFilterField = LoadResString(5414)
            Case "RCDESC"
                '' 病案归类名
                LocalizeFilterField = LoadResString(5427)
            Case "PRINTTIME"
                ''打印时间
                LocalizeFilterField = LoadResString(5423)
            Case "LSTFILLDATE"
                ''  最后填写时间
                LocalizeFilterField = LoadResString(5424)
            Case "REPLACERNAME_LSTFILL"
                '' 最后替换人姓名
                LocalizeFilterField = LoadResString(5425)
            Case "TNAME"
                ''项目名称
                LocalizeFilterField = LoadResString(5403)
            Case "CREBYNAME"
                ''''创建人
                LocalizeFilterField = LoadResString(5404)
            Case "CREDATE"
                ''创建日期
                LocalizeFilterField = LoadResString(5405)
            Case "WIDESC"
                LocalizeFilterField = LoadResString(5427)
            Case "DLDATE"
                LocalizeFilterField = LoadResString(5407)
            Case "COMDATE"
                ''完成日期
                LocalizeFilterField = LoadResString(5408)
            Case "COMBYNAME_A"
                '' 签名人
                LocalizeFilterField = LoadResString(5425)
            Case Else
                LocalizeFilterField = ""
        End Select
    End Function


    ''' <summary>
    ''' Table-level attributes come from Item(0), so rtTables must hold at least one table.
    ''' bOnlyFilter True keeps hidden fields, while False drops them. For example, a field with
    ''' Hidden=True and IsFindFld=True is written when bOnlyFilter is True and skipped when it is
    ''' False.
    ''' </summary>
    Friend Shared Function ExportTablesXml(ByVal rtTables As ESRtTables, Optional ByVal bOnlyFilter As Boolean = True) As String
        Dim myXmlDocument As XmlDocument = New XmlDocument
        ExportTablesXml = ""

        Dim xEle_tabs As XmlElement
        xEle_tabs = myXmlDocument.CreateElement("tabs")
        xEle_tabs.SetAttribute("rtId", rtTables.Item(0).RtId)

        For Each mytab As ESRtTable In rtTables
            Dim xEle_tab As XmlElement
            xEle_tab = myXmlDocument.CreateElement("tab")

            With xEle_tab
                .SetAttribute("id", mytab.Id)
                ' Alias must not be Nothing, because its Length is read directly. An empty alias
                ' falls back to the table name.
                .SetAttribute("name", IIf(mytab.Alias.Length = 0, mytab.Name, mytab.Alias))
                .SetAttribute("tabstyle", mytab.Style)
            End With


            Dim xEle_fld As XmlElement
            Dim bShow As Boolean

            For Each myFld As ESRtField In mytab.Fields
                bShow = True

                If bOnlyFilter = False Then
                    bShow = Not myFld.Hidden
                End If
                ' IsFindFld decides whether a field is written at all. Hidden only narrows that
                ' further, through bShow.
                If myFld.IsFindFld Then
                    If bShow Then
                        xEle_fld = myXmlDocument.CreateElement("fld")
                        xEle_tab.AppendChild(xEle_fld)

                        With xEle_fld
                            .SetAttribute("id", myFld.Id)
                            .SetAttribute("name", IIf(myFld.Alias.Length = 0, myFld.Name, myFld.Alias))
                            .SetAttribute("dataType", myFld.BaseType)
                        End With

                    End If

                End If

            Next


            ' Attached fields ignore Hidden and bOnlyFilter and always use their own Name, with no
            ' alias fallback.
            If Not mytab.AttchFields Is Nothing Then
                ''需要增加核心表附加属性
                For Each attchFld As ESAttchField In mytab.AttchFields
                    If attchFld.IsFindFld Then
                        xEle_fld = myXmlDocument.CreateElement("fld")
                        xEle_tab.AppendChild(xEle_fld)

                        With xEle_fld
                            .SetAttribute("id", attchFld.Id)
                            .SetAttribute("name", attchFld.Name)
                            .SetAttribute("dataType", attchFld.BaseType)
                        End With


                    End If
                Next

            End If

            ' A table with no qualifying fields is left out entirely, so the output never holds an
            ' empty tab element.
            If xEle_tab.HasChildNodes Then
                xEle_tabs.AppendChild(xEle_tab)
            End If
        Next
        ' The elements are never attached to myXmlDocument. OuterXml on the detached root still
        ' serializes the whole tree.
        If xEle_tabs.HasChildNodes Then
            ExportTablesXml = xEle_tabs.OuterXml
        End If

    End Function
    ''' <summary>
    ''' Writes the main dataset as the first tab, then one tab per sub-table. Both use the same id,
    ''' name and dataType attributes as ExportTablesXml.
    ''' </summary>
    Friend Shared Function ExportQueryXml(ByVal mqry As cESQry, Optional ByVal bOnlyFilter As Boolean = True) As String
        Dim myXmlDocument As XmlDocument = New XmlDocument
        ExportQueryXml = ""
        Dim xEle_tab As XmlElement
        Dim xEle_fld As XmlElement
        Dim myMainTab As XmlElement
        Dim i As Integer

        myMainTab = myXmlDocument.CreateElement("tabs")
        xEle_tab = myXmlDocument.CreateElement("tab")
        With xEle_tab
            .SetAttribute("id", mqry.Ds.DtId)
            .SetAttribute("name", mqry.Ds.DtName)
        End With
        Dim bShow As Boolean

        For i = 0 To mqry.FldCount - 1
            Dim myFld As cESQryFld = mqry.Fld(i)
            bShow = True
            ' bOnlyFilter applies only to the main dataset's fields.
            If bOnlyFilter = False Then
                bShow = Not myFld.Hidden
            End If

            If myFld.IsFilter Then
                If bShow Then
                    xEle_fld = myXmlDocument.CreateElement("fld")
                    xEle_tab.AppendChild(xEle_fld)


                    With xEle_fld
                        .SetAttribute("id", myFld.FldId)
                        ' String.IsNullOrEmpty tolerates a Nothing alias, which the table
                        ' exporter's Length check does not.
                        .SetAttribute("name", IIf(String.IsNullOrEmpty(myFld.Alias), myFld.FldName, myFld.Alias))
                        .SetAttribute("dataType", myFld.BaseType)
                    End With
                End If
            End If

        Next
        If xEle_tab.HasChildNodes Then
            myMainTab.AppendChild(xEle_tab)
        End If


        '现在添加子表
        For i = 0 To mqry.SubTabCount - 1
            Dim mySubQry As cESQrySubTab = mqry.GetSubTab(i)
            xEle_tab = myXmlDocument.CreateElement("tab")
            With xEle_tab
                .SetAttribute("id", mySubQry.DtId)
                .SetAttribute("name", mySubQry.DtName)
            End With

            Dim j As Integer


            ' The loop bound comes from Flds.Count, while items are read through Fld(j), so the
            ' two must index the same list.
            For j = 0 To mySubQry.Flds.Count - 1
                Dim myFld As cESQryFld = mySubQry.Fld(j)
                If myFld.IsFilter Then
                    ' Sub-table fields always exclude hidden ones, whatever bOnlyFilter says.
                    If Not myFld.Hidden Then
                        xEle_fld = myXmlDocument.CreateElement("fld")
                        xEle_tab.AppendChild(xEle_fld)


                        With xEle_fld
                            .SetAttribute("id", myFld.FldId)
                            .SetAttribute("name", IIf(String.IsNullOrEmpty(myFld.Alias), myFld.FldName, myFld.Alias))
                            .SetAttribute("dataType", myFld.BaseType)
                        End With
                    End If
                End If

            Next

            If xEle_tab.HasChildNodes Then
                myMainTab.AppendChild(xEle_tab)
            End If
        Next
        If myMainTab.HasChildNodes Then
            ExportQueryXml = myMainTab.OuterXml
        End If
    End Function


    ''' <summary>
    ''' Writes every list field under a single tab for the list's dataset, with no filter or hidden
    ''' check. DispName is used as the name. The result is empty only when the list has no fields.
    ''' </summary>
    Friend Shared Function ExportStdListXml(ByVal stdList As ESStdList) As String
        Dim myXmlDocument As XmlDocument = New XmlDocument
        ExportStdListXml = ""

        Dim xEle_tab As XmlElement
        Dim xEle_fld As XmlElement

        Dim myMainTab As XmlElement

        myMainTab = myXmlDocument.CreateElement("tabs")
        xEle_tab = myXmlDocument.CreateElement("tab")
        With xEle_tab
            .SetAttribute("id", stdList.Ds.DtId)
            .SetAttribute("name", stdList.Ds.DtName)
        End With
        Dim j As Integer

        For j = 0 To stdList.CountListFld - 1
            Dim myFld As CESType_ListFld = stdList.ListFld(j)

            xEle_fld = myXmlDocument.CreateElement("fld")
            xEle_tab.AppendChild(xEle_fld)


            With xEle_fld
                .SetAttribute("id", myFld.FldId)
                .SetAttribute("name", myFld.DispName)
                .SetAttribute("dataType", myFld.BaseType)
            End With

        Next

        If xEle_tab.HasChildNodes Then
            myMainTab.AppendChild(xEle_tab)
        End If

        If myMainTab.HasChildNodes Then
            ExportStdListXml = myMainTab.OuterXml
        End If
    End Function

    ''' <summary>
    ''' The query exporter is called with bOnlyFilter True, and the table exporter gets its default,
    ''' which is also True. An object of any other type yields an empty string.
    ''' </summary>
    Friend Shared Function ExportXml(ByVal tableObj As Object) As String
        ExportXml = ""

        If TypeOf tableObj Is cESQry Then
            ''多表关系查询
            ExportXml = ExportQueryXml(DirectCast(tableObj, cESQry), True)

        ElseIf TypeOf tableObj Is ESStdList Then
            ExportXml = ExportStdListXml(DirectCast(tableObj, ESStdList))
        ElseIf TypeOf tableObj Is ESRtTables Then
            ExportXml = ExportTablesXml(DirectCast(tableObj, ESRtTables))
        End If

    End Function

    ''' <summary>
    ''' The six comparison operators return fixed symbols. Repeat, count and in load keyed
    ''' resources, each with fallback text.
    ''' </summary>
    Friend Shared Function LocalizeCompOp(ByVal pOp As CESEnum_CompOp) As String
        Select Case pOp
            Case CESEnum_CompOp.opEqual
                LocalizeCompOp = "="
            Case CESEnum_CompOp.opNotEqual
                LocalizeCompOp = "<>"
            Case CESEnum_CompOp.opGT
                LocalizeCompOp = ">"
            Case CESEnum_CompOp.opGE
                LocalizeCompOp = ">="
            Case CESEnum_CompOp.opLT
                LocalizeCompOp = "<"
            Case CESEnum_CompOp.opLE
                LocalizeCompOp = "<="
            Case CESEnum_CompOp.opRepeat
                LocalizeCompOp = LoadResString("R27549", "重复值")
            Case CESEnum_CompOp.opCount
                LocalizeCompOp = LoadResString("R27559", "计数")
            Case CESEnum_CompOp.opIn
                LocalizeCompOp = LoadResString("R27561", "属于")
            Case Else
                ' Every other operator loads a numeric resource at 27519 plus the enum value minus
                ' 7. For example, a value of 7 loads 27519, and a value of 9 loads 27521.
                LocalizeCompOp = LoadResString(27519 + CInt(pOp) - 7)
        End Select
    End Function
End Class
End Namespace
