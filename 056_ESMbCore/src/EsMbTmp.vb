' Loads, saves and converts to and from XML one template row of ES_MbTmp, keyed by rtId, together
' with its child collection EsMbTables. GetOne reads the row, then rebuilds the index lists so
' that they keep only entries that still match fields of the current created task tables or start
' with "<sysVar". It then loads the child tables and checks for a workflow. Save replaces the row
' by deleting and then inserting. ToXml nests the tables' XML under an MbTmp element, and FromXml
' reverses this: it saves the main row before the child tables, and rebuilds IndexSpec from the
' field names in IndexDesc against the tables supplied. m_sRtId is shared state, and GetOne must
' set it before SetPropFromRs runs, because the table filter reads it.
Imports System.Windows.Forms
Imports BribeNex.PubFunc
Imports BribeNex.ResourceExternal
Imports CLDBCommon_x64.CLDBConst
Imports CLDBCommon_x64.ESDbComConst
Imports BribeNex
Imports System.Xml
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Public Class EsMbTmp
    Inherits Bo
    ''' <summary>
    ''' This is replaced with a fresh EsMbTables by the connection constructor, by Init and by
    ''' GetOne, so any reference obtained earlier through tables becomes stale.
    ''' </summary>
    Private m_oTables As New EsMbTables
    Private m_sRtId As String = ""
    ''' <summary>
    ''' rtId
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property rtId() As String
        Get
            Return m_sRtId
        End Get
        Set(ByVal value As String)
            m_sRtId = value
        End Set
    End Property

    Private m_sTitle As String = ""
    ''' <summary>
    ''' title
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property title() As String
        Get
            Return m_sTitle
        End Get
        Set(ByVal value As String)
            m_sTitle = value
        End Set
    End Property
    Private m_sIndexSpec As String = ""
    ''' <summary>
    ''' IndexSpec
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property indexSpec() As String
        Get
            Return m_sIndexSpec
        End Get
        Set(ByVal value As String)
            m_sIndexSpec = value
        End Set
    End Property

    Private m_sIndexDesc As String = ""
    ''' <summary>
    ''' indexDesc
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property indexDesc() As String
        Get
            Return m_sIndexDesc
        End Get
        Set(ByVal value As String)
            m_sIndexDesc = value
        End Set
    End Property

    Public ReadOnly Property tables() As EsMbTables
        Get
            Return m_oTables
        End Get
    End Property
    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb)

        m_oTables = New EsMbTables(m_oConnState, "")
    End Sub
    Public Sub New(Optional ByVal rtId As String = "", Optional ByVal title As String = "", _
                Optional ByVal indexSpec As String = "", _
          Optional ByVal indexDesc As String = "", Optional ByVal onlyShowCompletedFlds As Boolean = False)

        Init(rtId, title, indexSpec, indexDesc, onlyShowCompletedFlds)
    End Sub
    ''' <summary>
    ''' Overwrites all five template properties and swaps in an empty EsMbTables built on the
    ''' current connection state. SetPropFromRs calls it, so tables loaded before that point are
    ''' dropped.
    ''' </summary>
    Public Sub Init(Optional ByVal rtId As String = "", Optional ByVal title As String = "", Optional ByVal indexSpec As String = "", _
        Optional ByVal indexDesc As String = "", Optional ByVal onlyShowCompletedFlds As Boolean = False)
        m_sRtId = rtId
        m_sTitle = title
        m_sIndexSpec = indexSpec
        m_sIndexDesc = indexDesc
        m_oTables = New EsMbTables(m_oConnState, "")
        m_bOnlyShowCompletedFlds = onlyShowCompletedFlds
    End Sub

    ''' <summary>
    ''' 是否只显示填报完成的字段（0：不是，1：是）
    ''' </summary>
    ''' <remarks></remarks>
    Private m_bOnlyShowCompletedFlds As Boolean = False
    Public Property OnlyShowCompletedFlds() As Boolean
        Get
            Return m_bOnlyShowCompletedFlds
        End Get
        Set(ByVal value As Boolean)
            m_bOnlyShowCompletedFlds = value
        End Set
    End Property
    ''' <summary>
    ''' 配置的任务表是否有流程。当前版本中，流程不允许配置两个或两个以上任务表
    ''' </summary>
    ''' <remarks></remarks>
    Private m_bHaveWorkFlow As Boolean = False

    ''' <summary>
    ''' Only JudgeWorkFlow sets this, and it runs last in a successful GetOne. It stays False until
    ''' then.
    ''' </summary>
    Public ReadOnly Property HaveWorkFlow() As Boolean
        Get
            Return m_bHaveWorkFlow
        End Get
    End Property

    ''' <summary>
    ''' 根据模板Id获取所有信息模板（主表）信息
    ''' </summary>
    ''' <param name="rtId"></param> 
    ''' <param name="rwFlag">获取配置的任务表字段时用到：可能获取申报的R，或者是上报的W任务表</param>
    ''' <returns></returns>
    Public Function GetOne(ByVal rtId As String, Optional ByVal rwFlag As String = "") As Boolean
        Try
            m_err.Reset()
            ' Set before SetPropFromRs, because that method filters task tables by m_sRtId.
            m_sRtId = rtId
            Dim objParams As New CLDBCommon.cESParams
            Dim strNoExist As String = ResourceExternal.LoadResString("R59806")
            objParams.SetText(0, FLD_MB_RTID, rtId)
            Dim rs As CLDBCommon.IESRecordset = m_oDba.SelectTable(CESConst_mb_fldDefine.ES_MBTMP, "*", objParams)

            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString) Then
                Return False
            End If
            ' No row for rtId: sets error 21100 with the resource text and returns False.
            If rs.eof Then
                m_err.SetError(21100, strNoExist)
                Return False
            End If
            SetPropFromRs(rs)
            ' SetPropFromRs reports a failed task-table lookup only through m_err, so the error
            ' number is checked here.
            If Me.ErrNumber <> 0 Then Return False

            Dim sRtFIds As String = "" '包含了关联表配置的表单Id
            ' Only the "w" flag (any case) gathers extra form ids. Any other value leaves sRtFIds
            ' empty before it is passed to GetAll.
            If rwFlag.Equals("w", StringComparison.CurrentCultureIgnoreCase) Then
                ' Each ListFill value is a comma list of "x->y" entries, and the part after the
                ' first "->" is kept. For example, "a->5,b->9" adds 5 and 9. An entry without "->"
                ' raises an index exception, which ends as error 21101.
                Dim sSql As String = "SELECT ListFill as RtfId FROM ES_RTF_STD WHERE RtfId IN (SELECT RtfId FROM ES_Rtfs WHERE RtId='" & Replace(rtId, "'", "''") & "')"
                rs = m_oDba.ExecQuery(sSql)
                Dim strTemp As String = ""
                While rs.eof = False
                    strTemp = rs.fieldsText(0)
                    If Not String.IsNullOrEmpty(strTemp) Then
                        Dim strArr() As String = strTemp.Split(","c)
                        Dim iBound As Integer = UBound(strArr)
                        For index As Integer = 0 To iBound
                            Dim strRtfId As String = Split(strArr(index), "->")(1)
                            AppItemToList(strRtfId, sRtFIds, ",")
                        Next
                    End If
                    rs.MoveNext()
                End While
                ' A second source of ids is the RtfIdDest of fill rules belonging to this
                ' template's rules. It is read as an integer with 0 as the default.
                sSql = "SELECT f.RtfIdDest as RtfId from ES_RuleFill f,ES_Rules r " & _
                        "where r.RuleId = f.RuleId and r.RtId='" & Replace(rtId, "'", "''") & "'"
                rs = m_oDba.ExecQuery(sSql)
                While rs.eof = False
                    Dim strRtfId As String = CStr(rs.fieldsInt(0, 0))
                    AppItemToList(strRtfId, sRtFIds, ",")

                    rs.MoveNext()
                End While
            End If

            m_oTables = New EsMbTables(m_oConnState, "")
            If Not m_oTables.GetAll(rtId, rwFlag, sRtFIds) Then
                ' Copies the child collection's error into this object's error state before
                ' failing.
                m_err.CheckExecIsOk(m_oTables, "")
                Return False
            End If

            ' Errors from JudgeWorkFlow land in m_err, but GetOne still returns True.
            JudgeWorkFlow()

            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(21101, ex.Message)
        End Try

        Return False
    End Function
    ''' <summary>
    ''' 从记录集中填充属性
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <remarks></remarks>
    Friend Sub SetPropFromRs(ByVal rs As CLDBCommon.IESRecordset)
        ' Rebuilds IndexSpec and IndexDesc from the stored ones, treating them as parallel comma
        ' lists where item i of the spec pairs with item i of the description.
        Dim sIndexSpec As String = rs.fieldsText(FLD_MB_INDEXSPEC, "")
        Dim sIndexDesc As String = rs.fieldsText(FLD_MB_INDEXDESC, "")
        Dim sNewIndexSpec As String = ""
        Dim sNewIndexDesC As String = ""
        Dim aIndexSpec() As String = Split(sIndexSpec, ",")
        Dim aIndexDesc() As String = Split(sIndexDesc, ",")

        Dim indesx As Integer
        m_sIndexSpec = ""
        m_sIndexDesc = ""

        Dim rtTable As ESRtTable
        Dim rtTables As ESRtTables = Nothing

        ' Takes only created tables of this template. Style 1 selects the W task tables, according
        ' to the existing note.
        Dim filterRtTable As New CESType_FilterRtTable
        With filterRtTable
            .RtId = m_sRtId
            .Style = 1 '上报时应该从W任务表获取
            .CreatedOnly = True
        End With
        Dim rtTableRepo As New ESRtTableRepo
        rtTableRepo.Connect(m_oConnState, "", "")
        rtTables = rtTableRepo.GetAll(filterRtTable, True, False)
        If rtTables Is Nothing Then
            m_err.SetError(21101, rtTableRepo.ErrDescription)
            Return
        End If

        ' An entry is kept if it starts with "<sysVar" or equals some "<T{tableId}.F{fieldId}>" of
        ' a current field. Kept field entries get a fresh description from the current names:
        ' "<T3.F7>" with table 3 "Orders" and field 7 "Amount" yields "<Orders.Amount>". Entries
        ' for fields that no longer exist are dropped. An empty stored spec splits into one empty
        ' item, which matches nothing.
        For indesx = 0 To aIndexSpec.Length - 1
            If aIndexSpec(indesx).StartsWith("<sysVar") Then
                ' Init then stores the lists back.
                AppItemToList(aIndexSpec(indesx), m_sIndexSpec, ",")
                AppItemToList(aIndexDesc(indesx), m_sIndexDesc, ",")
            End If
            For itabe As Integer = 0 To rtTables.Count - 1
                rtTable = rtTables.Item(itabe)
                For ifield As Integer = 0 To rtTable.Fields.Count - 1
                    sNewIndexSpec = "<T" & rtTable.Id & ".F" & rtTable.Fields.Item(ifield).Id & ">"
                    sNewIndexDesC = "<" & rtTable.Name & "." & rtTable.Fields.Item(ifield).Name & ">"

                    If sNewIndexSpec = aIndexSpec(indesx) Then
                        AppItemToList(sNewIndexSpec, m_sIndexSpec, ",")
                        AppItemToList(sNewIndexDesC, m_sIndexDesc, ",")
                    End If
                Next
            Next

        Next


        ' Also replaces m_sRtId with the row's RtId. OnlyShowCompletedFlds becomes True only when
        ' the stored column equals 1.
        Init(
            rs.fieldsText(FLD_MB_RTID, ""),
            rs.fieldsText(FLD_MB_TITLE, ""),
            m_sIndexSpec,
            m_sIndexDesc, rs.fieldsInt(FLD_MB_ONLYSHOWCOMPLETEDFLDS, 0) = 1)
    End Sub
    ''' <summary>
    ''' 保存主表里面填充的内容。
    ''' （1）   模板Id不存在，model等于cESModeAdd，执行添加操作
    ''' （2）   模板Id已经存在，model等于cESModeEdit，执行修改操作 
    '''  只写入主表，不写入所有的子表，也不写入自己
    ''' </summary> 
    ''' <returns>布尔值</returns>
    ''' <remarks>布尔值</remarks>
    Public Function Save() As Boolean
        ' Handles add and edit alike: it deletes any row with this rtId, inserts the current
        ' values, then commits. Child tables are not written.
        Try
            m_err.Reset()
            Dim objParams As New CLDBCommon.cESParams
            objParams.SetText(0, FLD_MB_RTID, rtId)
            If Not m_oDba.DeleteTable(CESConst_mb_fldDefine.ES_MBTMP, objParams) Then
                m_err.CheckExecIsOk(m_oDba, "")
                Return False
            End If
            ' The parameter positions run 0 to 4 in the order of the SetText/SetInt calls below.
            Dim iptIndx As Integer = -1
            objParams = New CLDBCommon.cESParams
            With objParams
                iptIndx += 1
                .SetText(iptIndx, FLD_MB_RTID, m_sRtId)
                iptIndx += 1
                .SetText(iptIndx, FLD_MB_TITLE, m_sTitle)
                iptIndx += 1
                .SetText(iptIndx, FLD_MB_INDEXSPEC, m_sIndexSpec)
                iptIndx += 1
                .SetText(iptIndx, FLD_MB_INDEXDESC, m_sIndexDesc)
                iptIndx += 1
                .SetInt(iptIndx, FLD_MB_ONLYSHOWCOMPLETEDFLDS, CInt(IIf(m_bOnlyShowCompletedFlds, 1, 0)))
            End With

            If Not m_oDba.InsertTable(CESConst_mb_fldDefine.ES_MBTMP, objParams) Then
                m_err.CheckExecIsOk(m_oDba, "")
                Return False
            End If
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString)
                Return False
            End If
            Return True

        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(21102, ex.Message)
        End Try

        Return False
    End Function
    ''' <summary>
    ''' 判断是否存在配置了工作流的任务表
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub JudgeWorkFlow()
        ' HaveWorkFlow is True only when exactly one ES_WorkFlow row matches m_sRtId. Zero rows,
        ' or two or more, give False.
        Dim iCount As Integer
        Try
            Dim objParams As New CLDBCommon.cESParams
            objParams.SetText(0, FLD_MB_RTID, m_sRtId)
            Dim rs As CLDBCommon.IESRecordset = m_oDba.SelectTable(CESConst_mb_fldDefine.ES_WORKFLOW, "COUNT(1)", objParams)

            iCount = rs.fieldsInt(0, 0)
            m_bHaveWorkFlow = (iCount = 1)
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' IndexSpec is not written: FromXml derives it from IndexDesc, so the output stays free of
    ''' table and field ids.
    ''' </summary>
    Friend Function ToXml(ByRef sXml As String) As Boolean
        Try
            Dim oXmlDoc As New XmlDocument
            Dim oRoot As XmlElement
            oRoot = oXmlDoc.CreateElement("MbTmp")
            With oRoot
                .SetAttribute(CESConst_mb_fldDefine.FLD_MB_TITLE, m_sTitle)
                .SetAttribute(CESConst_mb_fldDefine.FLD_MB_INDEXDESC, m_sIndexDesc)
                ' This literal attribute name differs from FLD_MB_ONLYSHOWCOMPLETEDFLDS. FromXml
                ' reads the same literal, so the two must change together.
                .SetAttribute("OnlyShowCompleteFlds", CStr(IIf(m_bOnlyShowCompletedFlds, 1, 0)))
            End With
            Dim strXml As String = ""
            If Not m_oTables.ToXml(strXml) Then
                m_err.SetError(m_oTables.ErrNumber, m_oTables.ErrDescription)
                Return False
            End If

            ' LoadXml replaces the document's content with the tables' XML. oRoot was created by
            ' this same document, so it can adopt that element as its child.
            oXmlDoc.LoadXml(strXml)
            Dim el As XmlElement = oXmlDoc.DocumentElement
            oRoot.AppendChild(el)
            sXml = oRoot.OuterXml
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' 从字符串初始化实体和子实体
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FromXml(ByRef node As XmlElement, ByVal rtId As String, ByVal tabs As ESRtTables) As Boolean
        ' The main row is saved before the child tables are imported. The tables go into a local
        ' EsMbTables, so m_oTables is not updated by this call.
        Try
            Dim tables As New EsMbTables(m_oConnState, "")

            m_sRtId = rtId
            m_sTitle = node.GetAttribute(CESConst_mb_fldDefine.FLD_MB_TITLE)
            m_sIndexDesc = node.GetAttribute(CESConst_mb_fldDefine.FLD_MB_INDEXDESC)
            ' The ids come from the tables passed in as tabs, matched by name, so the stored spec
            ' refers to the ids of the target tables.
            m_sIndexSpec = GetIndexSpec(m_sIndexDesc, tabs)
            ' A missing or non-numeric attribute makes CInt throw, and the method then fails with
            ' error -1 before anything is saved.
            m_bOnlyShowCompletedFlds = CBool(IIf(CInt(node.GetAttribute("OnlyShowCompleteFlds")) = 1, True, False))
            If Not Save() Then Return False

            Dim tablesNode As XmlElement = CType(node.SelectSingleNode("MbTables"), XmlElement)
            If Not tables.FromXml(tablesNode, rtId, tabs) Then
                m_err.SetError(tables.ErrNumber, tables.ErrDescription)
                Return False
            End If

            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Maps each "&lt;Table.Field&gt;" entry to "&lt;T{tableId}.F{fieldId}&gt;" using the first
    ''' table and field whose names match. For example, "&lt;Orders.Amount&gt;" with Orders id 3 and
    ''' Amount id 7 gives "&lt;T3.F7&gt;". Entries with no match are dropped.
    ''' </summary>
    Private Function GetIndexSpec(ByVal indexDesc As String, ByVal tabs As ESRtTables) As String
        Dim strIndexSpec As String = ""
        Dim i As Integer
        If indexDesc = "" Then Return strIndexSpec
        Dim strFlds() As String = indexDesc.Split(","c)
        Dim strDesc As String
        Dim strFld() As String
        For Each fld As String In strFlds
            ' Strips the first and last characters, which are expected to be the angle brackets,
            ' before splitting on the dot.
            strDesc = fld.Substring(1, fld.Length - 2)
            strFld = strDesc.Split("."c)
            Dim bFound As Boolean = False
            For Each tab As ESRtTable In tabs
                If tab.Name = strFld(0) Then
                    Dim icount As Integer = CType(tab.Fields, List(Of ESRtField)).Count
                    For i = 0 To icount - 1
                        If tab.Fields.Item(i).Name = strFld(1) Then
                            strIndexSpec = strIndexSpec & ",<T" & tab.Id & ".F" & tab.Fields.Item(i).Id & ">"
                            bFound = True
                            Exit For
                        End If
                    Next
                    ' Stops at the first table whose name and field both match, so later tables
                    ' with the same name are ignored.
                    If bFound Then Exit For
                End If
            Next
        Next

        If strIndexSpec <> "" Then
            ' Removes the leading comma that each appended entry brings.
            strIndexSpec = strIndexSpec.Substring(1)
        End If
        Return strIndexSpec
    End Function
End Class
