' Loads, saves, numbers, deletes and moves through XML one row of the ES_MbFunc table, which ties
' a function number and name to a linked id, an operation type, a list, an icon and an Mp id.
' Public GetOne puts a single filter into m_oFilters, and the private GetOne turns it into query
' parameters, reads the view and fills the fields through SetPropFromRs and Init. Init derives
' m_bExistsDb from FuncId, and Save uses that flag to choose between Add and Update before it
' commits and marks the record as stored. ToXml2 writes the record with its list and scenarios.
' FromXml2 imports the list first, assigns a fresh number, saves, and only then imports the
' scenarios under the new FuncId. Delete removes one row and then sweeps orphaned rows from the
' dependent tables, parents before children.
Imports System.Runtime.InteropServices
Imports CLDBCommon

Public Class EsMbFunc
    Inherits Bo
    ''' <summary>
    ''' Selects the column that public GetOne filters on: kFilterId binds the value as an integer
    ''' FuncId, and kFilterName binds it as text FuncName.
    ''' </summary>
    Public Enum CESENUM_MBFUNC_FILTER
        kFilterId = 0
        kFilterName = 1
    End Enum
    Public Enum Enum_FuncOpType
        'MbFuncScenario
        unknown = 0
        fill = 1 '新增
        dataQuery = 2 '数据查询
        stdQry = 3 '标准查询
    End Enum
    Private m_iFuncId As Integer = 0
    Private m_sFuncNo As String = ""
    Private m_sFuncName As String = ""
    Private m_iLinkType As Integer = 0
    Private m_sLinkId As String = ""
    ''' <summary>
    ''' Stored in the database as an integer: Add binds it with SetInt, and SetPropFromRs reads it
    ''' back from the integer OpType column.
    ''' </summary>
    Private m_iOpType As EsMbConst.Enum_FuncOpType = EsMbConst.Enum_FuncOpType.unknown
    Private m_iVersion As Integer = 0
    Private m_sLinkName As String
    ''' <summary>
    ''' Written only by public GetOne, which clears it and adds exactly one entry, and read only by
    ''' the private GetOne.
    ''' </summary>
    Private m_oFilters As BoFilters(Of CESENUM_MBFUNC_FILTER) = New BoFilters(Of CESENUM_MBFUNC_FILTER)
    Private m_iListId As Integer = 0
    ''' <summary>
    ''' Raw icon bytes. They are not part of the ES_MbFunc insert; Add writes them afterwards as a
    ''' blob, and ToXml2/FromXml2 carry them as Base64.
    ''' </summary>
    Private m_Icon As Byte() = Nothing
    ''' <summary>
    ''' Id of a row in the ES_v_WxMp view of the ESSystem database. XML carries its Name rather than
    ''' this id, and FromXml2 resolves the name back to an id.
    ''' </summary>
    Private m_iMpId As Integer
    Private m_iDirectFill As Integer
    Private m_iEnable As Integer

    ''' <summary>
    ''' Gives the object a connection state, which is needed by every method that touches m_oDba or
    ''' m_oConnState.
    ''' </summary>
    Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb)
    End Sub
    ''' <summary>
    ''' Only sets the fields through Init, so for example a funcId of 5 makes the object count as
    ''' already stored.
    ''' </summary>
    Sub New(Optional ByVal funcId As Integer = 0, Optional ByVal funcNo As String = "", Optional ByVal funcName As String = "",
            Optional ByVal linkType As Integer = 0, Optional ByVal linkId As String = "", Optional ByVal opType As EsMbConst.Enum_FuncOpType = EsMbConst.Enum_FuncOpType.unknown,
            Optional ByVal version As Integer = 0, Optional ByVal linkName As String = "", Optional ByVal ListId As Integer = 0)
        Init(funcId, funcNo, funcName, linkType, linkId, opType, version, linkName, ListId)
    End Sub
    ''' <summary>
    ''' Called by the constructor and by SetPropFromRs to overwrite every field at once. Arguments
    ''' that are left out reset their fields to 0, an empty string or Nothing, so a partial call
    ''' also clears the icon, MpId, DirectFill and Enable.
    ''' </summary>
    Sub Init(Optional ByVal funcId As Integer = 0, Optional ByVal funcNo As String = "", Optional ByVal funcName As String = "",
            Optional ByVal linkType As Integer = 0, Optional ByVal linkId As String = "", Optional ByVal opType As EsMbConst.Enum_FuncOpType = EsMbConst.Enum_FuncOpType.unknown,
           Optional ByVal version As Integer = 0, Optional ByVal linkName As String = "", Optional ByVal ListId As Integer = 0, Optional ByVal Icon As Byte() = Nothing,
           Optional ByVal MpId As Integer = 0, Optional ByVal DirectFill As Integer = 0, Optional ByVal Enable As Integer = 0)
        m_iFuncId = funcId
        m_sFuncNo = funcNo
        m_sFuncName = funcName
        m_iLinkType = linkType
        m_sLinkId = linkId
        m_iOpType = opType
        m_iVersion = version
        m_sLinkName = linkName
        m_iListId = ListId
        m_Icon = Icon
        m_iMpId = MpId
        m_iDirectFill = DirectFill
        m_iEnable = Enable
        ' A FuncId of 0 means the record is not yet in the database, so the next Save inserts it;
        ' any other value makes Save update it.
        m_bExistsDb = If(m_iFuncId = 0, False, True)
    End Sub

    Public Property funcId() As Integer
        Get
            funcId = m_iFuncId
        End Get
        Set(ByVal value As Integer)
            m_iFuncId = value
        End Set
    End Property
    Public Property funcNo() As String
        Get
            funcNo = m_sFuncNo
        End Get
        Set(ByVal value As String)
            m_sFuncNo = value
        End Set
    End Property
    Public Property funcName() As String
        Get
            funcName = m_sFuncName
        End Get
        Set(ByVal value As String)
            m_sFuncName = value
        End Set
    End Property
    Public Property linkType() As Integer
        Get
            linkType = m_iLinkType
        End Get
        Set(ByVal value As Integer)
            m_iLinkType = value
        End Set
    End Property
    Public Property linkId() As String
        Get
            linkId = m_sLinkId
        End Get
        Set(ByVal value As String)
            m_sLinkId = value
        End Set
    End Property
    Public Property opType() As EsMbConst.Enum_FuncOpType
        Get
            opType = m_iOpType
        End Get
        Set(ByVal value As EsMbConst.Enum_FuncOpType)
            m_iOpType = value
        End Set
    End Property
    ''' <summary>
    ''' The enum as a plain integer, for callers that need the number instead of the enum.
    ''' </summary>
    Public ReadOnly Property opTypeVal() As Integer
        Get
            opTypeVal = Convert.ToInt32(m_iOpType)
        End Get
    End Property
    Public Property version() As Integer
        Get
            version = m_iVersion
        End Get
        Set(ByVal value As Integer)
            m_iVersion = value
        End Set
    End Property
    Public Property linkName() As String
        Get
            linkName = m_sLinkName
        End Get
        Set(ByVal value As String)
            m_sLinkName = value
        End Set
    End Property
    Public Property ListId() As Integer
        Get
            ListId = m_iListId
        End Get
        Set(ByVal value As Integer)
            m_iListId = value
        End Set
    End Property
    ''' <summary>
    ''' Writes the record and commits in one step. Add runs when m_bExistsDb is False and Update
    ''' runs otherwise. Returns False with m_err set if the write or the commit fails.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            m_err.Reset()
            If Not m_bExistsDb Then
                If Add(m_oDba) = False Then
                    Return False
                End If
            Else
                If Update(m_oDba) = False Then
                    Return False
                End If
            End If

            ' Add and Update only queue their changes on m_oDba; nothing is final until this
            ' commit succeeds.
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                Return False
            End If
            ' Set only after a successful commit, so a second Save on the same object updates the
            ' row instead of inserting it again.
            m_bExistsDb = True
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20900, ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Replaces any earlier filter with this one, so each call looks up exactly one id or one name.
    ''' On success every field, including m_bExistsDb, is overwritten from the row that was found.
    ''' </summary>
    Public Function GetOne(ByVal idOrName As Object, Optional ByVal filterType As CESENUM_MBFUNC_FILTER = CESENUM_MBFUNC_FILTER.kFilterId) As Boolean
        Try
            m_err.Reset()
            m_oFilters.Clear()
            m_oFilters.Add(filterType, idOrName)
            Return GetOne()
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20901, ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' 检查唯一性
    ''' </summary>
    ''' <returns>0 没有重码 </returns>
    Public Function CheckUnique() As Integer
        m_err.Reset()
        ' FuncId is passed as the key column only for a stored record, together with m_iFuncId; a
        ' new record passes an empty column name.
        If Not Me.CheckAKIsUnique(m_sFuncNo, "ES_MbFunc", "FuncNo", IIf(m_bExistsDb = True, "FuncId", ""), m_iFuncId) Then
            m_err.SetError(-1, ResourceExternal.LoadResString("R59807", "功能编号已存在"))
            Return 1
        End If
        If Not Me.CheckAKIsUnique(m_sFuncName, "ES_MbFunc", "FuncName", IIf(m_bExistsDb = True, "FuncId", ""), m_iFuncId) Then
            m_err.SetError(-1, ResourceExternal.LoadResString("R59808", "功能名称已存在"))
            Return 2
        End If
        ' CheckOpAndLinkIsUnique sets its own error 20905, but the SetError call below overwrites
        ' it with this -1 message. Callers therefore see the code -1 and the return value 3.
        If Not CheckOpAndLinkIsUnique() Then
            m_err.SetError(-1, ResourceExternal.LoadResString("R59809", "该类型的模板已存在"))
            Return 3
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns False for an id of 0 or less, or an id with no row. The GetOne call also reloads
    ''' this object's fields from the row that is about to be deleted.
    ''' </summary>
    Public Function Delete(ByVal id As Integer) As Boolean
        Try
            m_err.Reset()
            Dim cmmd As cESParams
            Dim sSql As String
            If id <= 0 Then
                m_err.SetError(-1, ResourceExternal.LoadResString("R59801", "参数 id 内容有误，id=" & id))
                Return False
            End If
            If GetOne(id, CESENUM_MBFUNC_FILTER.kFilterId) = False Then
                Return False
            End If
            cmmd = New cESParams
            cmmd.SetInt(0, "FuncId", id)
            ' Only this call targets the given id. The statements after it remove rows in other
            ' tables that no longer have a parent, across the whole table and not only for this
            ' function.
            Me.m_oDba.DeleteTable("ES_MbFunc", cmmd)
            Dim deletestr As String = ""
            ' Templates (LinkType 0) and queries (LinkType 1) are reached through LinkId. Once a
            ' function row is gone, any template or query that no function points to is removed.
            deletestr = "delete from ES_MbTmp where RtId not in (select LinkId from ES_MbFunc where LinkType=0) "
            m_oDba.ExecSql(deletestr)
            ' The order of these statements is required: each one looks for rows whose parent was
            ' deleted by an earlier step. For example, RTFS rows can only be found orphaned after
            ' their RTTS rows are removed.
            deletestr = "delete from ES_MbRTTS where RtId not in (select RtId from ES_MbTmp) "
            m_oDba.ExecSql(deletestr)
            deletestr = "delete from ES_MbRTFS where RttId not in (select RttId from ES_MbRTTS) "
            m_oDba.ExecSql(deletestr)
            ' Applies the same orphan rule as ES_MbTmp, but for rows linked with LinkType 1.
            deletestr = "delete from ES_MbQry where QryId not in (select LinkId from ES_MbFunc where LinkType=1)"
            m_oDba.ExecSql(deletestr)

            ' A template of the form delete child where key not in (select key from parent). The
            ' calls below prune the chain list→item, function→scenario→page→range→range item,
            ' scenario→link, and page→chart→chart item.
            sSql = "delete {0} where {1} not in (select {2} from {3})"
            'ListId
            deletestr = String.Format(sSql, "Es_MbListItem", "ListId", "ListId", "ES_MbList")
            ' Prunes items of lists that no longer exist. This statement does not depend on the
            ' function row that was just deleted.
            m_oDba.ExecSql(deletestr)
            'FuncId
            deletestr = String.Format(sSql, "Es_MbScenario", "FuncId", "FuncId", "ES_MbFunc")
            ' Scenarios must be pruned before pages, pages before ranges and charts, and charts
            ' before chart items. Otherwise the deeper rows would still see their parents and
            ' survive this pass.
            m_oDba.ExecSql(deletestr)
            'ScenarioId
            deletestr = String.Format(sSql, "Es_MbPage", "ScenarioId", "ScenarioId", "Es_MbScenario")
            m_oDba.ExecSql(deletestr)
            deletestr = String.Format(sSql, "Es_MbRange", "PageId", "PageId", "Es_MbPage")
            m_oDba.ExecSql(deletestr)
            deletestr = String.Format(sSql, "Es_MbRangeItem", "RangeId", "RangeId", "Es_MbRange")
            m_oDba.ExecSql(deletestr)
            deletestr = String.Format(sSql, "Es_MbScenarioLink", "ScenarioId", "ScenarioId", "Es_MbScenario")
            m_oDba.ExecSql(deletestr)
            deletestr = String.Format(sSql, "Es_MbChart", "PageId", "PageId", "Es_MbPage")
            m_oDba.ExecSql(deletestr)
            deletestr = String.Format(sSql, "ES_MbChartItem", "ChartId", "ChartId", "Es_MbChart")
            m_oDba.ExecSql(deletestr)

            ' The results of the individual ExecSql calls are not checked here. Only a failed
            ' commit is reported as a failure.
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba)
                Return False
            End If
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20902, ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Proposes the next function number by adding one to the numeric tail of the largest existing
    ''' FuncNo, keeping its width. For example, FN009 gives FN010, FN999 gives FN1000 and 123 gives
    ''' 124. With no rows, a NULL max, or no trailing digit, the result is FN001.
    ''' </summary>
    Public Function RecommandNo() As String
        RecommandNo = "FN001"
        Try
            m_err.Reset()
            Dim cmmd As New cESParams
            Dim rs As CLDBCommon.IESRecordset = Nothing
            ' max works on the text values, so the largest value is chosen by string order and not
            ' by the numeric part.
            Dim sSql As String = "select max(FuncNo) from ES_MbFunc"
            rs = m_oDba.ExecQuery(sSql, cmmd)
            If rs.eof Then
                Return RecommandNo
            End If
            Dim o As String = rs.fieldsText(0)
            If String.IsNullOrEmpty(o) Then
                Return RecommandNo
            End If
            Dim len0 As Integer = o.Length
            Dim idx As Integer = len0 - 1
            ' Walks back from the last character until it hits a non-digit. For FN009 it stops at
            ' N (idx 1); for 123 it runs past the start (idx -1).
            While idx >= 0
                If Not IsNumeric(o.Chars(idx)) Then
                    Exit While
                End If
                idx = idx - 1
            End While
            ' The last character is not a digit, so there is no counter to increase.
            If idx >= len0 - 1 Then
                Return RecommandNo
            End If
            Dim nStr As String = o.Substring(idx + 1)
            ' Keeps the old width unless the increment adds a digit. For 009 that is max(3, 2) =
            ' 3, so 10 becomes 010; for 999 it is max(3, 4) = 4. If the digits overflow CInt, the
            ' exception is caught before the result is cleared, and FN001 is returned.
            Dim k As Integer = Math.Max(nStr.Length, (CInt(nStr) + 1).ToString().Length)
            nStr = (CInt(nStr) + 1).ToString()
            nStr = nStr.PadLeft(k, "0"c)
            RecommandNo = ""
            ' When idx is -1 the whole value was digits, so there is no prefix and the result is
            ' only the increased number.
            If idx >= 0 Then
                RecommandNo = o.Substring(0, idx + 1)
            End If
            RecommandNo = RecommandNo & nStr
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20903, ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Builds one query parameter per filter, with consecutive indexes, and selects from the
    ''' ES_v_MbFunc view. Only the first row that comes back is used. A value that cannot be
    ''' converted to the filter's type throws and is reported as 20901.
    ''' </summary>
    Private Function GetOne() As Boolean
        Try
            m_err.Reset()
            Dim cmmd As New cESParams, rs As CLDBCommon.IESRecordset
            Dim i As Integer
            Dim lastErrMsg As String = ResourceExternal.LoadResString("R59802")
            Dim lastParamIndex As Integer = -1
            If m_oFilters.count > 0 Then
                For i = 0 To m_oFilters.count - 1
                    With m_oFilters(i)
                        ' Rebuilt for each filter, so the not-found message quotes the value of
                        ' the last filter.
                        lastErrMsg = m_err.GetErrMsg(ResourceExternal.LoadResString("R59803"), .v)
                        Select Case .filterType
                            Case CESENUM_MBFUNC_FILTER.kFilterId
                                lastParamIndex = lastParamIndex + 1
                                cmmd.SetInt(lastParamIndex, "FuncId", CInt(.v), False)
                            Case CESENUM_MBFUNC_FILTER.kFilterName
                                lastParamIndex = lastParamIndex + 1
                                cmmd.SetText(lastParamIndex, "FuncName", CStr(.v), False, False)
                        End Select
                    End With
                Next
            End If
            rs = m_oDba.SelectTable("ES_v_MbFunc", , cmmd)
            If Not m_err.CheckExecIsOk(m_oDba, ToString()) Then
                Return False
            End If
            ' An empty result is reported as 20904, separately from a database error, using the
            ' message built from the filter value.
            If rs.eof Then
                m_err.SetError(20904, lastErrMsg)
                Return False
            End If
            SetPropFromRs(rs)
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20901, ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Fills the fields from the current row. The Icon blob can only be read into a file, so it
    ''' goes through a temporary file in workDir, is loaded into memory and is then deleted. The
    ''' row's values are written through Init, which also resets m_bExistsDb from the row's FuncId.
    ''' </summary>
    Friend Sub SetPropFromRs(ByVal rs As CLDBCommon.IESRecordset)
        Dim saveDir As String = String.Format("{0}", m_oConnState.loginInfo.workDir)
        ' IconFileName runs before Init, so the file name comes from the FuncName this object held
        ' before the load. For a fresh object that name is just .png.
        Dim fileicon As String = String.Format("{0}\{1}", m_oConnState.loginInfo.workDir, IconFileName())
        If Not FileIO.FileSystem.DirectoryExists(saveDir) Then
            FileIO.FileSystem.CreateDirectory(saveDir)
        End If
        ' Removes any file left at that path, so that an old file cannot be read as this row's
        ' icon.
        If FileIO.FileSystem.FileExists(fileicon) Then
            FileIO.FileSystem.DeleteFile(fileicon)
        End If

        Dim iconValue() As Byte = Nothing
        Dim isReadOk As Boolean = True
        rs.ReadBlobToFile("Icon", fileicon, isReadOk)
        ' The file is read only if ReadBlobToFile produced it; otherwise iconValue stays Nothing
        ' and Init clears the icon.
        If FileIO.FileSystem.FileExists(fileicon) Then
            Dim fs As New IO.FileStream(fileicon, IO.FileMode.Open)
            Dim b(CInt(fs.Length) - 1) As Byte
            Using fs
                fs.Read(b, 0, CInt(fs.Length))
            End Using
            iconValue = b
            FileIO.FileSystem.DeleteFile(fileicon)
        End If
        Me.Init(rs.fieldsInt("FuncId"),
      rs.fieldsText("FuncNo"),
      rs.fieldsText("FuncName"),
      rs.fieldsInt("LinkType"),
      rs.fieldsText("LinkId"),
      rs.fieldsInt("OpType"),
      rs.fieldsInt("Version"),
      rs.fieldsText("LinkName"),
      rs.fieldsInt("ListId"),
      iconValue,
      rs.fieldsInt("MpId"),
      rs.fieldsInt("DirectFill"),
      rs.fieldsInt("Enable"))
    End Sub
    Private Function IconFileName() As String
        ' GetFileName keeps only the last path segment, so a function name such as a\b gives
        ' b.png. This stops the name from pointing into another folder.
        Return IO.Path.GetFileName(m_sFuncName & ".png")
    End Function
    ''' <summary>
    ''' Inserts a new row. A FuncId of 0 is first replaced by the next system id, and the version
    ''' starts at 1. The icon is then written in a second step as a blob. Nothing is committed here;
    ''' Save commits.
    ''' </summary>
    Private Function Add(ByVal dba As CLDBCommon.IDBAccessor) As Boolean
        If m_iFuncId = 0 Then
            m_iFuncId = DBPub.GetSysId(m_oDba, CESEnum_SysId.SysIdMbFuncId)
            If Not m_err.CheckExecIsOk(DBPub) Then
                Return False
            End If
        End If
        ' A new row always starts at version 1, whatever value the object held before.
        m_iVersion = 1
        Dim valParamIdx As Integer = -1
        Dim fldValues As New CLDBCommon.cESParams
        With fldValues
            valParamIdx = valParamIdx + 1 : .SetInt(valParamIdx, "FuncId", m_iFuncId)
            valParamIdx = valParamIdx + 1 : .SetText(valParamIdx, "FuncNo", m_sFuncNo)
            valParamIdx = valParamIdx + 1 : .SetText(valParamIdx, "FuncName", m_sFuncName)
            valParamIdx = valParamIdx + 1 : .SetInt(valParamIdx, "LinkType", m_iLinkType)
            valParamIdx = valParamIdx + 1 : .SetText(valParamIdx, "LinkId", m_sLinkId)
            valParamIdx = valParamIdx + 1 : .SetInt(valParamIdx, "OpType", m_iOpType)
            valParamIdx = valParamIdx + 1 : .SetInt(valParamIdx, "Version", m_iVersion)
            valParamIdx = valParamIdx + 1 : .SetInt(valParamIdx, "ListId", m_iListId)
            valParamIdx = valParamIdx + 1 : .SetInt(valParamIdx, "MpId", m_iMpId)
            valParamIdx = valParamIdx + 1 : .SetInt(valParamIdx, "DirectFill", m_iDirectFill)
            valParamIdx = valParamIdx + 1 : .SetInt(valParamIdx, "Enable", m_iEnable)
        End With
        If dba.InsertTable("ES_MbFunc", fldValues) = False Then
            m_err.CheckExecIsOk(dba, Me.ToString())
            Return False
        End If
        Dim blobParams As New CLDBCommon.cESParams
        Dim params As New CLDBCommon.cESParams
        ' The blob call takes a file path, so the icon bytes are first written to workDir\extmp
        ' under the icon file name.
        If Not m_Icon Is Nothing AndAlso m_Icon.Length > 0 Then
            Dim isReadOk As Boolean = True
            Dim saveDir As String = String.Format("{0}\extmp", m_oConnState.loginInfo.workDir)
            Dim fileicon As String = String.Format("{0}\extmp\{1}", m_oConnState.loginInfo.workDir, IconFileName())
            If Not FileIO.FileSystem.DirectoryExists(saveDir) Then
                FileIO.FileSystem.CreateDirectory(saveDir)
            End If
            ' FileMode.CreateNew throws if the file exists, so any earlier file at that path is
            ' deleted first.
            If FileIO.FileSystem.FileExists(fileicon) Then
                FileIO.FileSystem.DeleteFile(fileicon)
            End If
            Dim fs As IO.FileStream
            fs = New IO.FileStream(fileicon, IO.FileMode.CreateNew)
            Using fs
                fs.Write(m_Icon, 0, m_Icon.Length)
            End Using
            valParamIdx = valParamIdx + 1
            blobParams.SetBlob(0, "Icon", fileicon)
            ' The inserted field values are passed along with the blob parameters to the blob call
            ' for the same table.
            dba.SetBlob("ES_MbFunc", blobParams, fldValues)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Updates only FuncNo, FuncName and Version, matching the row by FuncId. Changes to the link,
    ''' operation type, list, icon, Mp id, DirectFill or Enable are not written. Each call adds one
    ''' to the version, so for example 3 becomes 4.
    ''' </summary>
    Friend Function Update(ByVal dba As CLDBCommon.IDBAccessor) As Boolean
        Dim valParamIdx As Integer = -1
        m_iVersion = m_iVersion + 1
        Dim fldValues As New CLDBCommon.cESParams
        With fldValues
            valParamIdx = valParamIdx + 1 : .SetText(valParamIdx, "FuncNo", m_sFuncNo)
            valParamIdx = valParamIdx + 1 : .SetText(valParamIdx, "FuncName", m_sFuncName)
            valParamIdx = valParamIdx + 1 : .SetInt(valParamIdx, "Version", m_iVersion)
        End With
        Dim filters As CLDBCommon.cESParams
        filters = New CLDBCommon.cESParams
        filters.SetInt(0, "FuncId", m_iFuncId)
        dba.UpdateTable("ES_MbFunc", fldValues, filters)
        If Not (m_err.CheckExecIsOk(dba)) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns False if another ES_MbFunc row already has the same LinkId and OpType, or if the
    ''' query fails. A stored record leaves out its own FuncId so that it does not match itself.
    ''' </summary>
    Private Function CheckOpAndLinkIsUnique() As Boolean
        Try
            Dim cmmd As New cESParams
            Dim lastParamIndex As Integer = -1
            Dim LinkId As String = m_sLinkId
            Dim linkName As String = m_sLinkName
            Dim rs As CLDBCommon.IESRecordset = Nothing
            Dim sqlStr As String = "select 1 from ES_MbFunc where LinkId=? and OpType=?"
            lastParamIndex = lastParamIndex + 1 : cmmd.SetText(lastParamIndex, "LinkId", LinkId)
            lastParamIndex = lastParamIndex + 1 : cmmd.SetInt(lastParamIndex, "OpType", m_iOpType)
            If Not m_bExistsDb Then
                rs = m_oDba.ExecQuery(sqlStr, cmmd)
            Else
                sqlStr = sqlStr & " and FuncId<>? "
                lastParamIndex = lastParamIndex + 1 : cmmd.SetInt(lastParamIndex, "FuncId", m_iFuncId)
                rs = m_oDba.ExecQuery(sqlStr, cmmd)
            End If
            If Not m_err.CheckExecIsOk(m_oDba) Then
                Return False
            End If
            ' Any match at all fails the check, and the error text quotes m_sLinkName rather than
            ' the LinkId.
            If rs.rowCount > 0 Then
                m_err.SetError(20905, m_err.GetErrMsg(ResourceExternal.LoadResString("R59804"), linkName), ToString())
                Return False
            End If
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20906, ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Creates a new function from an XML element that is linked to rtId. The id is cleared and a
    ''' fresh number is proposed, so Save always inserts. A missing node counts as success and
    ''' changes nothing.
    ''' </summary>
    Public Function FromXml(ByRef node As System.Xml.XmlElement, ByVal rtId As String) As Boolean
        Try
            If node Is Nothing Then Return True
            m_iFuncId = 0
            m_bExistsDb = False
            m_sFuncNo = RecommandNo()
            m_sFuncName = node.GetAttribute("FuncName")
            ' GetAttribute returns an empty string for a missing attribute, and converting that to
            ' an integer throws. The exception is caught below as error -1.
            m_iLinkType = node.GetAttribute("LinkType")
            m_iOpType = CType(node.GetAttribute("OpType"), EsMbConst.Enum_FuncOpType)
            m_sLinkId = rtId
            m_iVersion = 1
            If Save() = False Then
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
    ''' Writes the record as an MbFunc element. The Mp id is turned into its name, the icon into
    ''' Base64, and the list's XML and the scenarios' XML are nested inside it. FuncNo, LinkId and
    ''' ListId are left out; FromXml2 assigns new values for them on import.
    ''' </summary>
    Public Function ToXml2(ByRef xml As String) As Boolean
        Try
            Dim xmlDoc As New Xml.XmlDocument

            Dim strMpName As String = ""
            Dim dba As CLDBCommon.IDBAccessor
            Dim cmmd As CLDBCommon.cESParams
            Dim rs As CLDBCommon.IESRecordset
            Dim sqlstr As String
            ' The Mp name is read from the ESSystem database through a separate accessor built
            ' from the same connection settings. If the id is 0 or has no row, MpName is written
            ' as empty.
            If m_iMpId <> 0 Then
                cmmd = New CLDBCommon.cESParams
                Dim FacDba As New cDBAccessorCreator
                dba = FacDba.CreateAccessor(Me.m_oConnState.server,
                                        Me.m_oConnState.port,
                                        "ESSystem",
                                        Me.m_oConnState.token,
                                        Me.m_oConnState.isLocal <> 0,
                                        (Me.m_oConnState.loginInfo.appNo = 2 OrElse Me.m_oConnState.loginInfo.appNo = 3),
                                         Me.m_oConnState.loginInfo.sesId)
                sqlstr = ""
                sqlstr = "select Name from ES_v_WxMp where Id = " & m_iMpId
                rs = Nothing
                rs = dba.ExecQuery(sqlstr, cmmd)
                If rs.eof = False Then
                    strMpName = rs.fieldsText("Name")
                End If
            End If

            Dim fx As Xml.XmlElement = xmlDoc.CreateElement("MbFunc")
            With fx
                .SetAttribute("FuncName", m_sFuncName)
                .SetAttribute("LinkType", CStr(m_iLinkType))
                .SetAttribute("OpType", CStr(m_iOpType))
                .SetAttribute("LinkName", m_sLinkName)
                .SetAttribute("MpName", strMpName)
                .SetAttribute("DirectFill", CStr(m_iDirectFill))
                .SetAttribute("Enable", CStr(m_iEnable))
            End With
            Dim st As String = ""
            If m_Icon IsNot Nothing AndAlso m_Icon.Length > 0 Then
                st = Convert.ToBase64String(m_Icon)
            End If
            fx.SetAttribute("Icon", st)
            Dim linkOpBase As EsMbList = New EsMbList(m_oConnState)
            Dim xmlBase As String = ""
            ' If the list cannot be loaded, the element simply has no list and the export goes on.
            ' A list that loads but fails to serialize stops the export.
            If linkOpBase.GetOne(ListId) Then
                If linkOpBase.ToXml(xmlBase) = False Then
                    m_err.SetError(linkOpBase.ErrNumber, linkOpBase.ErrDescription)
                    Return False
                End If
                fx.InnerXml = xmlBase
            End If
            Dim o As EsMbScenarios = New EsMbScenarios(m_oConnState)
            Dim s0 As String = ""
            If o.GetByFuncId(funcId) = False Then
                m_err.SetError(o.ErrNumber, o.ErrDescription)
                Return False
            End If
            If o.ToXml(s0) = False Then
                m_err.SetError(o.ErrNumber, o.ErrDescription)
                Return False
            End If
            ' Appended after the list XML. FromXml2 finds both children by element name, so their
            ' order is not required on import.
            fx.InnerXml &= s0
            xml = fx.OuterXml
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Imports an element written by ToXml2. The list goes first because the new row needs its
    ''' ListId. Then the fields are set with a fresh number, the Mp name is resolved, the row is
    ''' saved, and finally the scenarios are imported under the FuncId that Save produced.
    ''' </summary>
    Public Function FromXml2(ByRef node As Xml.XmlElement, ByVal rtId As String, ByVal tabs As ESRtTables) As Boolean
        Try
            If node Is Nothing Then Return True
            Dim op As EsMbList = New EsMbList(m_oConnState)
            If op.FromXml(node.SelectSingleNode("MbList"), tabs) = False Then
                m_err.SetError(op.ErrNumber, op.ErrDescription)
                Return False
            End If
            m_iFuncId = 0
            m_bExistsDb = False
            m_sFuncNo = RecommandNo()
            m_sFuncName = node.GetAttribute("FuncName")
            m_iLinkType = node.GetAttribute("LinkType")
            m_iOpType = CType(node.GetAttribute("OpType"), EsMbConst.Enum_FuncOpType)
            m_sLinkId = rtId
            m_iVersion = 1
            m_iListId = op.ListId
            ' These are the values used when the XML has no DirectFill or Enable attribute:
            ' DirectFill 0 and Enable 1.
            m_iDirectFill = 0
            m_iEnable = 1
            If node.HasAttribute("DirectFill") Then
                m_iDirectFill = node.GetAttribute("DirectFill")
            End If
            If node.HasAttribute("Enable") Then
                m_iEnable = node.GetAttribute("Enable")
            End If
            ' An empty Icon attribute clears the icon. When the attribute is absent, whatever icon
            ' the object already held is kept.
            If node.HasAttribute("Icon") Then
                Dim st As String = ""
                st = node.GetAttribute("Icon")
                If Not st Is Nothing AndAlso st.Length > 0 Then
                    m_Icon = Convert.FromBase64String(st)
                Else
                    m_Icon = Nothing
                End If
            End If
            Dim MpName As String = ""
            If node.HasAttribute("MpName") Then
                MpName = node.GetAttribute("MpName")
            End If
            ' If the Mp name is empty or absent, m_iMpId keeps its current value.
            If Not String.IsNullOrEmpty(MpName) Then
                Dim cmmd As CLDBCommon.cESParams
                Dim dba As CLDBCommon.IDBAccessor
                Dim rs As CLDBCommon.IESRecordset
                Dim sqlstr As String
                cmmd = New CLDBCommon.cESParams
                Dim FacDba As New cDBAccessorCreator
                dba = FacDba.CreateAccessor(Me.m_oConnState.server,
                                        Me.m_oConnState.port,
                                        "ESSystem",
                                        Me.m_oConnState.token,
                                        Me.m_oConnState.isLocal <> 0,
                                        (Me.m_oConnState.loginInfo.appNo = 2 OrElse Me.m_oConnState.loginInfo.appNo = 3),
                                         Me.m_oConnState.loginInfo.sesId)
                sqlstr = ""
                ' The name is matched only among Mp rows of the current appId. If nothing matches,
                ' the first Mp row of that app is used, and if the app has none, the id becomes 0.
                sqlstr = "select Id from ES_v_WxMp where Name = ?" & " and EsAppId =" & m_oConnState.loginInfo.appId
                cmmd.SetText(0, "Name", MpName)
                rs = Nothing
                rs = dba.ExecQuery(sqlstr, cmmd)
                If rs.eof = False Then
                    m_iMpId = rs.fieldsInt("Id")
                Else
                    sqlstr = "select Id from ES_v_WxMp where EsAppId =" & m_oConnState.loginInfo.appId
                    rs = dba.ExecQuery(sqlstr, New CLDBCommon.cESParams)
                    If rs.eof = False Then
                        m_iMpId = rs.fieldsInt("Id")
                    Else
                        m_iMpId = 0
                    End If
                End If
            End If

            ' Must run before the scenario import: Add assigns m_iFuncId, and the scenarios are
            ' stored under that id.
            If Save() = False Then
                Return False
            End If

            Dim o As EsMbScenarios = New EsMbScenarios(m_oConnState)
            If o.FromXml(node.SelectSingleNode("MbScenarios"), m_iFuncId, tabs, rtId) = False Then
                m_err.SetError(o.ErrNumber, o.ErrDescription)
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
End Class
