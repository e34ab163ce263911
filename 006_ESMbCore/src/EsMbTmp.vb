' Loads, saves and moves through XML the main record of a document template and its separate
' template-property record. EsMbTmp reads an ES_MbTmp row by RtId, rebuilds its index lists
' against the template's created tables, loads its EsMbTables and checks ES_WorkFlow. Save
' replaces the row by delete, insert and commit. BuildXml and FromXml write and read an MbTmp
' element, exporting index entries by table and field name and turning them back into id markers
' against a given table list. EsTmpProp does the same for the ES_TmpProp auto-fill section
' settings, exchanging section ids for full names in XML. Failures are recorded on m_err and
' signalled by a False return rather than thrown.
Imports CLDBCommon
Imports System.Runtime.InteropServices
Imports System.Xml
Imports CESTypeLib

Public Class EsMbTmp
    Inherits BusinessObject
    ''' <summary>
    ''' Replaced in every constructor path through Init or the connection constructor, and again in
    ''' GetOne, so a loaded template never keeps this initial instance.
    ''' </summary>
    Private m_tables As New EsMbTables()

    Private m_rtId As String = ""
    Private m_title As String = ""
    ''' <summary>
    ''' Comma list of index markers, either "&lt;T{tableId}.F{fieldId}&gt;" or an entry starting
    ''' with "&lt;sysVar"; paired by position with m_indexDesc.
    ''' </summary>
    Private m_indexSpec As String = ""
    ''' <summary>
    ''' Comma list of descriptions; field entries take the form "&lt;TableName.FieldName&gt;".
    ''' </summary>
    Private m_indexDesc As String = ""
    ''' <summary>
    ''' Persisted as 1 or 0 in the OnlyShowCompletedFlds column.
    ''' </summary>
    Private m_bOnlyShowCompletedFlds As Boolean = False
    '工作流属性
    Private m_haveWorkFlow As Boolean = False

    ''' <summary>
    ''' Binds to a connection and rebuilds the table collection on it, so later loads and saves use
    ''' this connection.
    ''' </summary>
    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb)
        m_tables = New EsMbTables(m_oConnState)
    End Sub

    Public Sub New(Optional ByVal rtId As String = "", Optional ByVal title As String = "", _
        Optional ByVal indexSpec As String = "", Optional ByVal indexDesc As String = "", _
        Optional ByVal onlyShowCompletedFlds As Boolean = False)
        Init(rtId, title, indexSpec, indexDesc, onlyShowCompletedFlds)
    End Sub

    ''' <summary>
    ''' Also replaces m_tables with an empty collection, so calling Init after tables were loaded
    ''' discards them; GetOne relies on loading tables only after this runs.
    ''' </summary>
    Public Sub Init(Optional ByVal rtId As String = "", Optional ByVal title As String = "", _
        Optional ByVal indexSpec As String = "", Optional ByVal indexDesc As String = "", Optional ByVal onlyShowCompletedFlds As Boolean = False)
        m_rtId = rtId
        m_title = title
        m_indexSpec = indexSpec
        m_indexDesc = indexDesc
        m_tables = New EsMbTables(m_oConnState)
        m_bOnlyShowCompletedFlds = onlyShowCompletedFlds
    End Sub

    Public Property RtId() As String
        Get
            Return m_rtId
        End Get
        Set(ByVal Value As String)
            m_rtId = Value
        End Set
    End Property

    Public Property title() As String
        Get
            Return m_title
        End Get
        Set(ByVal Value As String)
            m_title = Value
        End Set
    End Property

    Public Property indexSpec() As String
        Get
            Return m_indexSpec
        End Get
        Set(ByVal Value As String)
            m_indexSpec = Value
        End Set
    End Property

    Public Property indexDesc() As String
        Get
            Return m_indexDesc
        End Get
        Set(ByVal Value As String)
            m_indexDesc = Value
        End Set
    End Property

    Public ReadOnly Property tables() As EsMbTables
        Get
            Return m_tables
        End Get
    End Property

    Public Property OnlyShowCompletedFlds() As Boolean
        Get
            Return m_bOnlyShowCompletedFlds
        End Get
        Set(ByVal Value As Boolean)
            m_bOnlyShowCompletedFlds = Value
        End Set
    End Property

    ''' <summary>
    ''' 是否存在工作流模板
    ''' </summary>
    Public ReadOnly Property HaveWorkFlow() As Boolean
        Get
            Return m_haveWorkFlow
        End Get
    End Property


    ''' <summary>
    ''' Fills this object from the ES_MbTmp row for rtId, then its tables and workflow flag. With
    ''' rwFlag "w" (any case), it also collects the section ids referenced by list-fill settings and
    ''' rule fills, so GetAll loads those lists too. Returns False with error 21100 when no row
    ''' exists.
    ''' </summary>
    Public Function GetOne(ByVal rtId As String, Optional ByVal rwFlag As String = "") As Boolean
        Try
            m_err.Reset()
            ' Must be set before LoadFromRecordset, whose table lookup filters by m_rtId.
            Me.m_rtId = rtId
            Dim params As New cESParams
            Dim strTmp As String
            ' Resource text used only as the description of the missing-record error below.
            strTmp = ResourceExternal.LoadResString("R59806") '文档模板主表
            params.SetText(0, "RtId", rtId)
            Dim rsAll As IESRecordset = m_oDba.SelectTable("ES_MbTmp", "*", params)
            If Not m_err.CheckExecIsOk(m_oDba, ToString) Then Return False

            If rsAll.eof Then
                m_err.SetError(21100, strTmp)
                Return False
            End If

            LoadFromRecordset(rsAll)
            ' LoadFromRecordset is a Sub and reports failure only through the error state, so the
            ' error number is checked here.
            If Me.ErrNumber <> 0 Then Return False

            ' Comma list grown with PubFunc.AppItemToList; stays empty unless rwFlag is "w", and
            ' is passed to GetAll below.
            Dim strUpdTables As String = "" '需要更新的表
            If rwFlag.Equals("w", StringComparison.CurrentCultureIgnoreCase) Then
                '读写时,需要获取模板中所有列表域中的表，以便将所有的列表都加载出来
                Dim sSql As String, ds As String
                Dim arrDs() As String
                Dim sRtfId As String
                ' Single quotes are doubled because rtId is concatenated into literal SQL text
                ' below.
                Dim sRtIdSql As String = Replace(rtId, "'", "''")
                ' Each ListFill value is a comma list of "x->y" entries; the part after "->" is
                ' taken as a section id, so "5->12,6->15" adds 12 and 15. An entry without "->"
                ' raises an index error that the outer Catch records as 21101.
                sSql = "SELECT ListFill as RtfId FROM ES_RTF_STD WHERE RtfId IN (SELECT RtfId FROM ES_Rtfs WHERE RtId='" & sRtIdSql & "')"
                rsAll = m_oDba.ExecQuery(sSql)
                ds = ""
                While Not rsAll.eof
                    ds = rsAll.fieldsText(0)
                    If Not String.IsNullOrEmpty(ds) Then
                        arrDs = ds.Split(","c)

                        For j As Integer = 0 To UBound(arrDs)
                            sRtfId = Split(arrDs(j), "->")(1)
                            PubFunc.AppItemToList(sRtfId, strUpdTables)

                        Next

                    End If

                    rsAll.MoveNext()
                End While

                '同时将规则的中列表导入内容的表也放入其中
                sSql = "SELECT f.RtfIdDest as RtfId from ES_RuleFill f,ES_Rules r where r.RuleId = f.RuleId and r.RtId='" & sRtIdSql & "'"
                rsAll = m_oDba.ExecQuery(sSql)
                While Not rsAll.eof
                    ' The destination id is read as an integer and converted to text to match the
                    ' string list.
                    sRtfId = CStr(rsAll.fieldsInt(0))
                    PubFunc.AppItemToList(sRtfId, strUpdTables)

                    rsAll.MoveNext()
                End While


            End If

            '读取文档模板表信息
            m_tables = New EsMbTables(m_oConnState)
            ' On failure the error is copied from the table collection before returning.
            If Not m_tables.GetAll(rtId, rwFlag, strUpdTables) Then
                m_err.CheckExecIsOk(m_tables)
                Return False
            End If

            '读取工作流
            GetWorkFlow()

            ' Errors from GetWorkFlow are recorded but do not change this True result.
            Return True
        Catch comExc As COMException
            m_err.SetError(comExc)
        Catch ex As Exception
            m_err.SetError(21101, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds both index lists from the stored row. Each stored marker is checked against the
    ''' created tables of the current m_rtId, and field descriptions are regenerated from current
    ''' table and field names. Stored markers that match no field and are not system entries are
    ''' dropped. Ends by calling Init with the row's values.
    ''' </summary>
    Friend Sub LoadFromRecordset(ByVal rs As IESRecordset)
        Dim indexSpec, indexDesc As String
        Dim arrIndexSpec, arrIndexDesc As String()
        indexSpec = rs.fieldsText("IndexSpec")  '索引字段名
        indexDesc = rs.fieldsText("IndexDesc") '索引字段含义
        Dim sFDesc, sField As String
        sFDesc = ""
        sField = ""
        arrIndexSpec = Split(indexSpec, ",")
        ' Descriptions are paired with specs by position, so both columns are expected to hold the
        ' same number of entries.
        arrIndexDesc = Split(indexDesc, ",")

        '取出完整的indexSpec、indexDesc，存储的时候只是编号
        Dim tables As ESRtTables
        tables = Nothing

        ' Restricts the lookup to this template's tables with Style 1 that are marked as created.
        Dim flt As New CESType_FilterRtTable

        With flt
            .RtId = m_rtId
            .Style = 1
            .CreatedOnly = True
        End With

        Dim repo_tb As New ESRtTableRepo()
        repo_tb.Connect(m_oConnState)

        tables = repo_tb.GetAll(flt, True, False, False)
        ' No table list means the index lists are left as they were and the error number set here
        ' makes GetOne return False.
        If tables Is Nothing Then
            m_err.SetError(21101, repo_tb.ErrDescription)
            Exit Sub
        End If


        Dim table As ESRtTable
        Dim n, j, k As Integer
        ' Cleared so the loop below rebuilds both lists from scratch.
        m_indexSpec = ""
        m_indexDesc = ""

        ' Example: table Id 3 named "Doc" with field Id 7 named "Code" yields "<T3.F7>" and
        ' "<Doc.Code>"; if the stored spec at this position is "<T3.F7>", both are appended, and
        ' the stored description is ignored. System entries keep their stored description.
        For n = 0 To arrIndexSpec.Length - 1
            '只处理系统域即标识符
            If arrIndexSpec(n).StartsWith("<sysVar") Then
                ' Init below then stores the lists.
                PubFunc.AppItemToList(arrIndexSpec(n), m_indexSpec)
                PubFunc.AppItemToList(arrIndexDesc(n), m_indexDesc)
            End If


            For j = 0 To tables.Count - 1
                table = tables.Item(j)
                For k = 0 To table.Fields.Count - 1
                    sField = "<T" & table.Id & ".F" & table.Fields.Item(k).Id & ">"
                    sFDesc = "<" & table.Name & "." & table.Fields.Item(k).Name & ">"
                    If sField = arrIndexSpec(n) Then
                        PubFunc.AppItemToList(sField, m_indexSpec)
                        PubFunc.AppItemToList(sFDesc, m_indexDesc)

                    End If
                Next
            Next
        Next

        ' Init also overwrites m_rtId with the row's RtId and resets m_tables. The flag is True
        ' only when the column equals 1, read with 0 as the fallback argument.
        Init(rs.fieldsText("RtId"), rs.fieldsText("Title"), m_indexSpec, _
            m_indexDesc, rs.fieldsInt("OnlyShowCompletedFlds", 0) = 1)

    End Sub

    ''' <summary>
    ''' Replaces the template row: deletes any row with this RtId, inserts the current values, then
    ''' commits. A failure after the delete returns False before the commit.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            m_err.Reset()

            '删除已经存在的主表文档模板记录

            Dim paramsd As New cESParams
            paramsd.SetText(0, "RtId", RtId)
            If Not m_oDba.DeleteTable("ES_MbTmp", paramsd) Then
                m_err.CheckExecIsOk(m_oDba)
                Return False
            End If

            '保存到临时文档模板主表信息数据表中
            Dim params As New cESParams
            Dim iParam As Integer
            ' Starts at -1 and is incremented before each set, so parameters take indexes 0
            ' through 5.
            iParam = -1
            With params
                iParam += 1
                .SetText(iParam, "RtId", m_rtId)
                iParam += 1
                .SetText(iParam, "Title", m_title)
                iParam += 1
                .SetText(iParam, "IndexSpec", m_indexSpec)
                iParam += 1
                .SetText(iParam, "IndexDesc", m_indexDesc)
                iParam += 1
                .SetInt(iParam, "OnlyShowCompletedFlds", IIf(m_bOnlyShowCompletedFlds, 1, 0))
                iParam += 1
                ' Stamps the local current time on every save.
                .SetDate(iParam, "UpdTime", Date.Now)
            End With
            If Not Me.m_oDba.InsertTable("ES_MbTmp", params) Then
                m_err.CheckExecIsOk(m_oDba)
                Return False
            End If
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba, ToString)
                Return False
            End If

            Return True
        Catch comExc As COMException
            m_err.SetError(comExc)
        Catch ex As Exception
            m_err.SetError(21102, ex.Message)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' 获取工作流属性
    ''' </summary>
    Private Sub GetWorkFlow()
        ' m_haveWorkFlow becomes True only when exactly one ES_WorkFlow row has this RtId; a count
        ' of 0 or more than 1 gives False. On an exception the flag keeps its previous value and
        ' only the error is recorded.
        Dim i As Integer
        Dim rs As IESRecordset
        Dim params As cESParams
        Dim ino As Nullable(Of Boolean) = Nothing
        Try

            params = New cESParams

            params.SetText(0, "RtId", m_rtId)

            rs = Me.m_oDba.SelectTable("ES_WorkFlow", "COUNT(1)", params, Nothing, Nothing, Nothing, ino)
            i = rs.fieldsInt(0, 0)

            m_haveWorkFlow = (i = 1)

        Catch ex As COMException

            m_err.SetError(ex)

        Catch ex As Exception

            m_err.SetError(-1, ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' 将当前文档保存到xml中
    ''' </summary>
    Friend Function BuildXml(ByRef xmlCont As String) As Boolean
        ' Writes Title, IndexDesc and the completed-fields flag as attributes of an MbTmp element,
        ' with the table XML as its child. IndexSpec is not written; FromXml rebuilds it from the
        ' descriptions. The attribute name "OnlyShowCompleteFlds" must match the one FromXml
        ' reads.
        Try
            Dim xmlDoc As New XmlDocument
            '保存临时模板主表信息
            Dim mbTmpNode As XmlElement
            Dim sXml As String
            With xmlDoc
                mbTmpNode = .CreateElement("MbTmp")
                With mbTmpNode
                    .SetAttribute("Title", m_title)
                    .SetAttribute("IndexDesc", m_indexDesc)
                    .SetAttribute("OnlyShowCompleteFlds", IIf(m_bOnlyShowCompletedFlds, 1, 0))
                End With
                sXml = ""
                If Not m_tables.ToXml(sXml) Then
                    m_err.SetError(m_tables.ErrNumber, m_tables.ErrDescription)
                    Return False
                Else
                    ' mbTmpNode was created by xmlDoc but never attached to it, so replacing the
                    ' document content here leaves it intact, and the loaded root, owned by the
                    ' same document, can be moved under it.
                    xmlDoc.LoadXml(sXml)
                    Dim eRoot As XmlElement
                    eRoot = xmlDoc.DocumentElement
                    mbTmpNode.AppendChild(eRoot)
                End If
            End With
            ' Only the element's markup is returned, without an XML declaration.
            xmlCont = mbTmpNode.OuterXml
            Return True
        Catch comExc As COMException
            m_err.SetError(comExc)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' 从xml中读取文档模板信息
    ''' </summary>
    Friend Function FromXml(ByRef node As XmlElement, ByVal sRtId As String, ByVal tbList As ESRtTables) As Boolean
        ' Restores the main fields from the attributes, converts the index descriptions to markers
        ' using tbList, and saves and commits the main row before importing the tables. If the
        ' table import then fails, the committed main row stays. Tables go through a separate
        ' EsMbTables instance, not m_tables.
        Try
            '临时模板主表信息
            Dim mbTmpNode As XmlElement
            mbTmpNode = node
            Dim mbTables As New EsMbTables(m_oConnState)
            Me.m_rtId = sRtId
            Me.m_title = mbTmpNode.GetAttribute("Title")
            Me.m_indexDesc = mbTmpNode.GetAttribute("IndexDesc")
            Me.m_indexSpec = Is_Pub_Mark_By_FieldName(m_indexDesc, tbList)

            ' GetAttribute returns an empty string for a missing attribute, so CInt throws and the
            ' Catch records error -1.
            Me.m_bOnlyShowCompletedFlds = IIf(CInt(mbTmpNode.GetAttribute("OnlyShowCompleteFlds")) = 1, True, False)

            If Not Save() Then
                Return False
            End If

            '保存到临时文档的其它表信息
            Dim mbTablesNode As XmlElement
            ' Passes Nothing on to the table import when there is no MbTables child.
            mbTablesNode = mbTmpNode.SelectSingleNode("MbTables")
            If Not mbTables.FromXml(mbTablesNode, sRtId, tbList) Then
                m_err.SetError(mbTables.ErrNumber, mbTables.ErrDescription)
                Return False
            End If

            Return True
        Catch comExc As COMException
            m_err.SetError(comExc)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Inverse of the description building in LoadFromRecordset: each "&lt;Table.Field&gt;" item
    ''' loses its first and last character and is split at ".". The first table in tbList with that
    ''' name and a field of that name gives "&lt;T{Id}.F{Id}&gt;". GoTo leaves both loops after the
    ''' first match, so each description adds at most one marker, and unmatched descriptions add
    ''' nothing.
    ''' </summary>
    Private Function Is_Pub_Mark_By_FieldName(indexDesc As String, tbList As ESRtTables) As String
        Dim res As String = ""
        If indexDesc = "" Then
            '返回空
            Return res
        End If

        Dim arrDesc = indexDesc.Split(",")
        Dim arrF As String()
        Dim desc As String
        Dim sCount As Integer
        Dim tb As ESRtTable
        Dim i As Integer
        For Each desc In arrDesc
            desc = desc.Substring(1, desc.Length - 2)
            arrF = desc.Split(".")
            For Each tb In tbList
                If tb.Name = arrF(0) Then
                    sCount = tb.Fields.Count
                    For i = 0 To sCount - 1
                        If tb.Fields.Item(i).Name = arrF(1) Then
                            res = res & ",<T" & tb.Id & ".F" & tb.Fields.Item(i).Id & ">"
                            GoTo NextDesc
                        End If
                    Next
                End If
            Next
NextDesc:
        Next
        ' Removes the leading comma; for example ",<T3.F7>,<T4.F2>" becomes "<T3.F7>,<T4.F2>".
        If res <> "" Then
            res = res.Substring(1)
        End If

        Return res
    End Function

End Class

''' <summary>
''' Holds a template's auto-fill section settings stored in ES_TmpProp, keyed by RtId.
''' </summary>
Public Class EsTmpProp
    Inherits BusinessObject

    Private m_rtId As String = ""

    ''' <summary>
    ''' Comma list of "x.y" pairs; ToXml reads the part after "." as the section id, and FromXml
    ''' writes it as data id "." section id.
    ''' </summary>
    Private m_strAutoSaveFillRtfIds As String
    ''' <summary>
    ''' A section id; ToXml resolves a name only when it is greater than 0.
    ''' </summary>
    Private m_iAutoFillRtfId As Integer

    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb)
    End Sub

    Public Sub New(Optional ByVal RtId As String = "", Optional ByVal AutoSaveFillRtfIds As String = "", Optional ByVal AutoFillRtfId As Integer = 0)
        Init(RtId, AutoSaveFillRtfIds, AutoFillRtfId)
    End Sub

    Public Sub Init(Optional ByVal RtId As String = "", Optional AutoSaveFillRtfIds As String = "", Optional AutoFillRtfId As Integer = 0)
        Me.m_rtId = RtId
        Me.m_strAutoSaveFillRtfIds = AutoSaveFillRtfIds
        Me.m_iAutoFillRtfId = AutoFillRtfId
    End Sub
    ''' <summary>
    ''' Writes both settings through UpdateTable with a second parameter set holding only RtId,
    ''' which selects the row.
    ''' </summary>
    Private Function Save1(ByVal oDba As IDBAccessor) As Boolean
        Dim iParam As Integer
        Dim params(1) As cESParams
        iParam = -1

        params(0) = New cESParams
        With params(0)
            iParam += 1
            .SetText(iParam, "AutoSaveFillRtfIds", m_strAutoSaveFillRtfIds)
            iParam += 1
            .SetInt(iParam, "AutoFillRtfId", m_iAutoFillRtfId)
        End With
        params(1) = New cESParams
        iParam = -1
        With params(1)
            iParam += 1
            .SetText(iParam, "RtId", Me.m_rtId)
        End With

        If Not (oDba.UpdateTable("ES_TmpProp", params(0), params(1))) Then
            m_err.CheckExecIsOk(oDba, ToString)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Updates and then commits on the same accessor, so failures come from either step.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            m_err.Reset()
            If Not Save1(m_oDba) Then
                Return False
            End If
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba, ToString)
                Return False
            End If
            Return True
        Catch comExc As COMException
            m_err.SetError(comExc)
        Catch ex As Exception
            m_err.SetError(20900, ex.Message)
        End Try
        Return False
    End Function

    Public Function GetOne(ByVal rtId As String) As Boolean
        Try
            m_err.Reset()
            Dim params As New cESParams
            params.SetText(0, "RtId", rtId)
            Dim rsAll As IESRecordset = m_oDba.SelectTable("ES_TmpProp", "*", params)
            If Not m_err.CheckExecIsOk(m_oDba, ToString) Then Return False
            If rsAll.eof Then
                '没有临时的属性参数说明就是还没有设置，无关紧要
                Return False
            Else
                ' Copies RtId and both settings from the found row through Init.
                SetPropFromRs(rsAll)
            End If
            Return True
        Catch comExc As COMException
            m_err.SetError(comExc)
        Catch ex As Exception
            m_err.SetError(21101, ex.Message)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Builds a TmpProp element where section ids are replaced by full names from GeRtfsFullName.
    ''' For example, "2.15,3.16" looks up ids 15 and 16 and joins their names with commas; the part
    ''' before "." is not exported.
    ''' </summary>
    Public Function ToXml(ByRef xml As String) As Boolean
        Try
            Dim xmlDoc As New XmlDocument
            Dim rtfFullName As String
            rtfFullName = ""

            '获取自动填充的文档模板区段编号和区段全名称
            Dim rtfId As Integer
            ' A value of 0 or less leaves AutoFillRtfName empty.
            If m_iAutoFillRtfId > 0 Then
                If Me.GeRtfsFullName(m_iAutoFillRtfId, rtfFullName) = False Then
                    m_err.SetError(Me.ErrNumber, Me.ErrDescription)
                    Return False
                End If
            End If



            Dim strAutoSaveFillRtfFullName As String
            strAutoSaveFillRtfFullName = ""
            Dim autoSaveFillRtfFullName2 As String
            autoSaveFillRtfFullName2 = ""

            If Not String.IsNullOrWhiteSpace(m_strAutoSaveFillRtfIds) Then
                Dim strAutoSaveFillRtfIds2() As String
                strAutoSaveFillRtfIds2 = m_strAutoSaveFillRtfIds.Split(","c)

                For Each s As String In strAutoSaveFillRtfIds2
                    ' An entry without "." or with a non-numeric id throws, and the Catch records
                    ' error -1.
                    rtfId = CInt(s.Split("."c)(1))

                    '获取区段全名称
                    If Me.GeRtfsFullName(rtfId, autoSaveFillRtfFullName2) = False Then
                        m_err.SetError(Me.ErrNumber, Me.ErrDescription)
                        Return False
                    End If

                    ' Every name gets a trailing comma, which the TrimEnd below removes.
                    strAutoSaveFillRtfFullName &= autoSaveFillRtfFullName2 & ","
                Next
            End If


            '保存临时模板主表信息
            Dim mbTmpPropNode As XmlElement
            With xmlDoc
                mbTmpPropNode = .CreateElement("TmpProp")
                With mbTmpPropNode
                    .SetAttribute("RtId", Me.m_rtId)
                    .SetAttribute("AutoSaveFillRtfNames", strAutoSaveFillRtfFullName.TrimEnd(","c))
                    .SetAttribute("AutoFillRtfName", rtfFullName)
                End With
            End With

            xml = mbTmpPropNode.OuterXml
            Return True
        Catch comExc As COMException
            m_err.SetError(comExc)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Turns names from a TmpProp element back into ids and saves them. A missing node returns True
    ''' without saving. The result of the single auto-fill lookup is not checked, so whatever
    ''' tmpRtfFid holds afterwards, starting from 0, is stored. A failed list lookup aborts before
    ''' Save, and the list is rebuilt as data id "." section id.
    ''' </summary>
    Public Function FromXml(ByRef node As XmlElement, ByVal sRtId As String) As Boolean
        Try
            Dim sAutoSaveFillRtfIds As String

            Dim tmpRtfFid As Integer
            Dim tmpDataFid As Integer
            If node Is Nothing Then
                Return True
            End If
            m_rtId = sRtId

            tmpRtfFid = 0
            tmpDataFid = 0
            '取自动填充区段编号
            Dim sAutoFillDispRtfName As String
            sAutoFillDispRtfName = node.GetAttribute("AutoFillRtfName")
            getRtfIdByFullName(sAutoFillDispRtfName, tmpRtfFid, tmpDataFid)

            m_iAutoFillRtfId = tmpRtfFid


            Dim sAutoSaveFillRtfIdsName As String

            sAutoSaveFillRtfIdsName = node.GetAttribute("AutoSaveFillRtfNames")
            sAutoSaveFillRtfIds = ""
            Dim sDispArr() As String
            Dim sDisp As String

            If Not String.IsNullOrWhiteSpace(sAutoSaveFillRtfIdsName) Then
                sDispArr = sAutoSaveFillRtfIdsName.Split(",")
                For Each sDisp In sDispArr

                    tmpRtfFid = 0
                    tmpDataFid = 0

                    If getRtfIdByFullName(sDisp, tmpRtfFid, tmpDataFid) = False Then
                        '获取区段ID失败
                        m_err.SetError(Me.ErrNumber, Me.ErrDescription)
                        Return False
                    End If

                    ' Written in the same order ToXml reads it, so the section id follows the ".".
                    sAutoSaveFillRtfIds &= tmpDataFid & "." & tmpRtfFid & ","
                Next
            End If
            With Me
                .m_strAutoSaveFillRtfIds = sAutoSaveFillRtfIds.TrimEnd(",")
            End With
            ' Save commits, so a successful import is persisted immediately.
            If Me.Save = False Then Return False

            Return True
        Catch comExc As COMException
            m_err.SetError(comExc)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads the three ES_TmpProp columns and passes them through Init.
    ''' </summary>
    Public Sub SetPropFromRs(ByVal rs As IESRecordset)
        Init(rs.fieldsText("RtId"), rs.fieldsText("AutoSaveFillRtfIds"), rs.fieldsInt("AutoFillRtfId"))
    End Sub

End Class
