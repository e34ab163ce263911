' Holds one document baseline, a snapshot of a repository's folders, document revisions, links and
' dependencies, plus a collection that loads all baselines of a repository. CreateBaseLine copies
' the repository's current folders and revisions into four ES_DMBASELINE_* tables and commits.
' GetAllDocs reads back the revisions that were snapshotted, and DownLoad fetches each of them.
' Every public operation resets m_err first and reports failure through it, so callers check m_err
' after a False or Nothing result. The id field decides which row the parameterless overloads act
' on.
Imports CLDBCommon
Imports ESCore

Public Class DmBaseLine
    Inherits Bo
    Implements IBoHasKey
    ''' <summary>
    ''' Stays 0 until Init, SetPropFromRs or a committed CreateBaseLine sets it. It is the Key, the
    ''' default id for Delete, GetAllDocs and DownLoad, and the id excluded in CheckNameIsUnique.
    ''' </summary>
    Private m_iBaseLineId As Integer = 0
    Private m_iRepositoryId As Integer = 0
    Private m_sBaseLineName As String = ""
    ''' <summary>
    ''' 1/1/1900 marks "not loaded". CreateBaseLine writes the database's own time and never sets
    ''' this field, so it keeps this value until the row is read back with GetOne.
    ''' </summary>
    Private m_dCreateTime As DateTime = #1/1/1900#
    Private m_sDescription As String = ""

    ''' <summary>
    ''' Passes an empty otherDb to the base constructor, as the two-argument overload does with an
    ''' explicit one.
    ''' </summary>
    Public Sub New(ByVal connState As CESTypeConnState)
        Me.New(connState, "")
    End Sub

    Public Sub New(ByVal connState As CESTypeConnState, ByVal otherDb As String)
        MyBase.New(connState, otherDb)
    End Sub

    ''' <summary>
    ''' Overwrites all five fields at once, so calling it with no arguments resets the object to its
    ''' unsaved defaults. SetPropFromRs fills the object through this method.
    ''' </summary>
    Public Sub Init(Optional ByVal baseLineId As Integer = 0, Optional ByVal repositoryId As Integer = 0, _
    Optional ByVal baseLineName As String = "", Optional ByVal createTime As DateTime = #1/1/1900#, Optional ByVal description As String = "")
        m_iBaseLineId = baseLineId
        m_iRepositoryId = repositoryId
        m_sBaseLineName = baseLineName
        m_dCreateTime = createTime
        m_sDescription = description
    End Sub

#Region "主键"
    ''' <summary>
    ''' Exposes the baseline id as the collection key, so an unsaved object's key is 0.
    ''' </summary>
    ReadOnly Property Key() As Object Implements IBoHasKey.Key
        Get
            Return m_iBaseLineId
        End Get
    End Property
#End Region

#Region "属性定义"
    ''' <summary>
    ''' Read-only because the id must come from the database, through Init, SetPropFromRs or
    ''' CreateBaseLine.
    ''' </summary>
    ReadOnly Property baseLineId() As Integer
        Get
            Return m_iBaseLineId
        End Get
    End Property

    Property repositoryId() As Integer
        Get
            Return m_iRepositoryId
        End Get
        Set(ByVal value As Integer)
            m_iRepositoryId = value
        End Set
    End Property

    Property baseLineName() As String
        Get
            Return m_sBaseLineName
        End Get
        Set(ByVal value As String)
            m_sBaseLineName = value
        End Set
    End Property

    ReadOnly Property createTime() As DateTime
        Get
            Return m_dCreateTime
        End Get
    End Property

    Property description() As String
        Get
            Return m_sDescription
        End Get
        Set(ByVal value As String)
            m_sDescription = value
        End Set
    End Property

#End Region

#Region "获取基准信息"
    ''' <summary>
    ''' Loads one ES_DMBASELINE row into the fields. A database error or a missing id returns False
    ''' and leaves the fields unchanged. An exception is recorded in m_err and the function returns
    ''' the default False.
    ''' </summary>
    Public Function GetOne(ByVal baseLineId As Integer) As Boolean
        Dim rs As CLDBCommon.IESRecordset
        Dim params As cESParams
        Try
            m_err.Reset()
            params = New cESParams

            params.SetInt(0, "BASELINE_ID", baseLineId)
            rs = m_oDba.SelectTable("ES_DMBASELINE", "*", params)
            If m_err.CheckExecIsOk(m_oDba) = False Then
                Return False
            End If
            ' An empty result means the id does not exist. This is reported as
            ' kCesErrDmBaseLineNotExists rather than as a database error.
            If rs.eof Then
                m_err.SetError(kCesErrDmBaseLineNotExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1001"), baseLineId))
                Return False
            End If
            SetPropFromRs(rs)
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmBaseLineFnGetOne, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads the recordset's current row without advancing it, so loops that call it must call
    ''' MoveNext themselves.
    ''' </summary>
    Sub SetPropFromRs(ByVal rs As CLDBCommon.IESRecordset)
        Init(rs.fieldsInt("BASELINE_ID"), rs.fieldsInt("REPOSITORY_ID"), rs.fieldsText("BASELINE_NAME"), rs.fieldsDate("CREATE_TIME"), rs.fieldsText("DESCRIPTION"))
    End Sub
#End Region

#Region "新建基准"
    ''' <summary>
    ''' Uses repositoryId, baseLineName and description as set by the caller. It inserts the header
    ''' row and then takes four snapshots of the repository's current state, all under the new id.
    ''' It commits only after every step has succeeded, and on success sets the id and writes an add
    ''' log.
    ''' </summary>
    Public Function CreateBaseLine() As Boolean
        m_err.Reset()
        Try
            Dim baseLineId As Integer

            ' The id is reserved before any insert. If a later step fails, that number is still
            ' consumed.
            baseLineId = Me.DBPub.GetSysId(m_oDba, CESENUM_SYSID.SysIdDmBaseLineId, 1)
            ' The counter gives consecutive parameter positions 0 to 4, in the same order as the
            ' columns are set.
            Dim i As Integer = -1
            Dim params As New cESParams
            With params
                i = i + 1
                .SetInt(i, "BASELINE_ID", baseLineId)
                i = i + 1
                .SetInt(i, "REPOSITORY_ID", m_iRepositoryId)
                i = i + 1
                .SetText(i, "BASELINE_NAME", m_sBaseLineName)
                i = i + 1
                ' CREATE_TIME gets the database's current-time function for this DBMS type, not a
                ' client-side value.
                .SetText(i, "CREATE_TIME", Me.DBPub.SqlFuncDateTime(m_oDba.DBMSType), True)
                i = i + 1
                .SetText(i, "DESCRIPTION", m_sDescription)
            End With
            If m_oDba.InsertTable("ES_DMBASELINE", params) = False Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                Return False
            End If

            ' The values bind to the ? placeholders by position. The first ? is the constant
            ' BASELINE_ID in each select list and the second is REPOSITORY_ID in the where clause,
            ' so every statement below must keep that order.
            Dim params1 As New cESParams
            i = -1
            i = i + 1
            params1.SetInt(i, "BASELINE_ID", baseLineId)
            i = i + 1
            params1.SetInt(i, "REPOSITORY_ID", m_iRepositoryId)
            ' Copies every folder row of the repository from ES_V_DMFOLDER, including its path and
            ' level, and tags each row with the new baseline id.
            Dim sql As String = "insert into ES_DMBASELINE_FOLDER(" & _
                                Join(New String() {"BASELINE_ID", "FOLDER_ID", "FOLDER_NAME", _
                                                   "PARENT_FOLDER_ID", "PATH_ID", "PATH_NAME", "FOLDER_LEVEL"}, ",") & _
                                ") select " & _
                                Join(New String() {"?", "FOLDER_ID", "FOLDER_NAME", _
                                                   "PARENT_FOLDER_ID", "PATH_ID", "PATH_NAME", "FOLDER_LEVEL"}, ",") & _
                                " from ES_V_DMFOLDER where REPOSITORY_ID = ?"
            If m_oDba.ExecSql(sql, params1) = False Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                Return False
            End If

            ' Records each document of the repository with the REVISION it has now. GetAllDocs
            ' later uses this to return exactly these revisions.
            sql = "insert into ES_DMBASELINE_DOCS(" & _
                     Join(New String() {"BASELINE_ID", "DOC_ID", "REVISION"}, ",") & _
                   ") select " & _
                     Join(New String() {"?", "DOC_ID", "REVISION"}, ",") & _
                   " from ES_DMDOC where REPOSITORY_ID = ?"
            If m_oDba.ExecSql(sql, params1) = False Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                Return False
            End If
            ' For each link whose source document is in the repository, stores the target's
            ' current revision. For example, if document 5 links to document 9 and document 9 is
            ' at revision 3, the row is (new id, 5, 9, 3).
            sql = "insert into ES_DMBASELINE_DOC_LINK(" & _
                  Join(New String() {"BASELINE_ID", "DOC_ID", "LINKTO_DOC_ID", "LINKTO_REVISION"}, ",") & _
                  ") select " & _
                  Join(New String() {"?", "b.DOC_ID", "b.LINKTO_DOC_ID", "c.REVISION"}, ",") & _
                  " from ES_DMDOC a,ES_DMDOC_LINK b,ES_DMDOC c where a.REPOSITORY_ID = ? and b.DOC_ID = a.DOC_ID and c.DOC_ID = b.LINKTO_DOC_ID"
            If m_oDba.ExecSql(sql, params1) = False Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                Return False
            End If
            ' Uses the same join as the link snapshot but keeps only link rows with DEPENDON = 1,
            ' and stores them in the DEPENDON_* columns.
            sql = "insert into ES_DMBASELINE_DOC_DEPEND(" & _
                  Join(New String() {"BASELINE_ID", "DOC_ID", "DEPENDON_DOC_ID", "DEPENDON_REVISION"}, ",") & _
                  ") select " & _
                        Join(New String() {"?", "b.DOC_ID", "b.LINKTO_DOC_ID", "c.REVISION"}, ",") & _
                        " from ES_DMDOC a,ES_DMDOC_LINK b,ES_DMDOC c where a.REPOSITORY_ID = ? and b.DOC_ID = a.DOC_ID and c.DOC_ID = b.LINKTO_DOC_ID and b.DEPENDON = 1"
            If m_oDba.ExecSql(sql, params1) = False Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                Return False
            End If
            ' Reached only when all five inserts succeeded. Any earlier failure returns before
            ' this commit.
            If m_oDba.CommitTrans() = False Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                Return False
            End If
            ' The id is set only after the commit, so a failed create leaves the object's previous
            ' id in place.
            m_iBaseLineId = baseLineId

            ' The log entry takes the name and repository from this object's fields.
            NewLogSaveOrDelete(baseLineId, CESENUM_DMLOG_OPTYPE.kDmLogOpAdd)
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20505, ex.Message)
        End Try
    End Function
#End Region

#Region "获取基准中文档"
    Public Function GetAllDocs() As DmDocs
        Return GetAllDocs(m_iBaseLineId)
    End Function

    ''' <summary>
    ''' Joins on both DOC_ID and REVISION, so each document comes back as the revision stored in the
    ''' baseline rather than its latest one. Nothing is returned on a query error, on an exception
    ''' and when the baseline has no documents, so only m_err tells these cases apart.
    ''' </summary>
    Public Function GetAllDocs(ByVal baseLineId As Integer) As DmDocs
        Try
            Dim docs As New DmDocs(m_oConnState, "", True)
            Dim rs As CLDBCommon.IESRecordset
            Dim params As New cESParams
            params.SetInt(0, "BASELINE_ID", baseLineId)
            Dim sql As String = ""
            sql = "select a.* from ES_V_DMDOC_ALL a,ES_DMBASELINE_DOCS b where b.BASELINE_ID = ? and a.DOC_ID = b.DOC_ID and a.REVISION = b.REVISION"
            rs = m_oDba.ExecQuery(sql, params)
            If m_err.CheckExecIsOk(m_oDba, Me.ToString()) = False Then
                Return Nothing
            End If
            ' An empty baseline yields Nothing rather than an empty DmDocs collection.
            If rs.eof = True Then
                Return Nothing
            End If
            Dim doc As DmDoc = Nothing
            ' Builds one DmDoc per row on this object's connection state.
            Do Until rs.EOF
                doc = New DmDoc(m_oConnState, "")
                doc.SetPropFromRs(rs)
                docs.Add(doc)
                rs.MoveNext()
            Loop

            Return docs
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmBaseLineFnGetAllDocs, ex.Message)
        End Try
    End Function
#End Region

#Region "删除基准"
    Public Function Delete() As Boolean
        Return Delete(m_iBaseLineId)
    End Function

    ''' <summary>
    ''' When a different id is given, its name and repository are read first so the log names the
    ''' baseline actually deleted, under its repository; this object keeps its own. A missing id
    ''' fails with 20501 before anything is deleted.
    ''' </summary>
    Public Function Delete(ByVal baseLineId As Integer) As Boolean
        m_err.Reset()
        ' These are put back in the Finally block on every exit path, whether the function returns
        ' early, throws or succeeds.
        Dim ownName As String = m_sBaseLineName
        Dim ownRepositoryId As Integer = m_iRepositoryId
        Try
            Dim params As New cESParams

            params.SetInt(0, "BASELINE_ID", baseLineId)
            ' When the id is this object's own, the current name and repository fields are used
            ' for the log as they are.
            If baseLineId <> m_iBaseLineId Then
                Dim oRs As CLDBCommon.IESRecordset
                oRs = m_oDba.SelectTable("ES_DMBASELINE", "BASELINE_NAME,REPOSITORY_ID", params)
                If m_err.CheckExecIsOk(m_oDba) = False Then
                    Return False
                End If
                If oRs.eof Then
                    m_err.SetError(kCesErrDmBaseLineNotExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1001"), baseLineId))
                    Return False
                End If
                m_sBaseLineName = oRs.fieldsText("BASELINE_NAME")
                m_iRepositoryId = oRs.fieldsInt("REPOSITORY_ID")
            End If
            ' The header and all four snapshot tables are removed with the same BASELINE_ID
            ' parameter. A failed delete stops before the commit.
            m_oDba.DeleteTable("ES_DMBASELINE", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False
            m_oDba.DeleteTable("ES_DMBASELINE_FOLDER", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False
            m_oDba.DeleteTable("ES_DMBASELINE_DOCS", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False
            m_oDba.DeleteTable("ES_DMBASELINE_DOC_LINK", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False
            m_oDba.DeleteTable("ES_DMBASELINE_DOC_DEPEND", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False
            ' The commit runs only after all five deletes have passed their checks.
            If m_oDba.CommitTrans() = False Then
                m_err.CheckExecIsOk(m_oDba)
                Return False
            End If
            ' This runs before Finally restores the fields, so the log still sees the looked-up
            ' name and repository.
            NewLogSaveOrDelete(baseLineId, CESENUM_DMLOG_OPTYPE.kDmLogOpDelete)
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmBaseLineFnDelete, ex.Message)
        Finally
            m_sBaseLineName = ownName
            m_iRepositoryId = ownRepositoryId
        End Try
    End Function

    ''' <summary>
    ''' Any opType other than kDmLogOpAdd is logged with the delete resources. The entry takes the
    ''' name and repository from the fields at the time of the call.
    ''' </summary>
    Private Sub NewLogSaveOrDelete(ByVal baseLineId As Integer, ByVal opType As CESENUM_DMLOG_OPTYPE)
        Dim log As New DmLog(m_oConnState, "")
        Dim opName As String = ""
        Dim opInfo As String = ""
        If opType = CESENUM_DMLOG_OPTYPE.kDmLogOpAdd Then
            opName = ResourceExternal.LoadResString("R1002")
            opInfo = m_err.GetErrMsg(ResourceExternal.LoadResString("R1003"), m_sBaseLineName)
        Else
            opName = ResourceExternal.LoadResString("R1004")
            opInfo = m_err.GetErrMsg(ResourceExternal.LoadResString("R1005"), m_sBaseLineName)
        End If
        log.SaveNewLog(opName, "", baseLineId, CESENUM_DMLOG_OBJTYPE.kObjIsBaseLine, opType, opInfo, m_iRepositoryId, "", "", 0)
    End Sub
#End Region

#Region "检查基准名称是否唯一"
    ''' <summary>
    ''' Looks for another baseline in this object's repository with the given name and a different
    ''' id. An unsaved object has id 0 and so is compared against all baselines. For example, with
    ''' repository 3, id 7 and name "A", any row in repository 3 named "A" whose id is not 7 makes
    ''' the result False. A database error or an exception also returns False.
    ''' </summary>
    Public Function CheckNameIsUnique(ByVal baseLineName As String) As Boolean
        m_err.Reset()
        Try
            Dim rs As CLDBCommon.IESRecordset
            Dim params As New cESParams
            Dim i As Integer = -1
            i = i + 1
            params.SetInt(i, "REPOSITORY_ID", m_iRepositoryId)
            i = i + 1
            ' The "<>" operator excludes this baseline itself, so renaming it to its own name
            ' still counts as unique.
            params.SetInt(i, "BASELINE_ID", m_iBaseLineId, False, "<>")
            i = i + 1
            params.SetText(i, "BASELINE_NAME", baseLineName)
            rs = m_oDba.SelectTable("ES_DMBASELINE", "1", params)
            If m_err.CheckExecIsOk(m_oDba) = False Then
                Return False
            End If
            ' Only an empty result counts as unique. When a name is taken, the error carries that
            ' name.
            If rs.rowCount = 0 Then
                Return True
            End If
            m_err.SetError(kCesErrDmBaseLineNameExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1006"), baseLineName), Me.ToString())
            Return False
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20503, ex.Message)
        End Try
    End Function
#End Region

#Region "下载基准"
    Public Function DownLoad(ByVal localFolder As String) As Boolean
        Return DownLoad(localFolder, m_iBaseLineId)
    End Function

    ''' <summary>
    ''' Looks up the documents of the given baseline and downloads each into localFolder. A baseline
    ''' with no documents returns True without doing anything.
    ''' </summary>
    Public Function DownLoad(ByVal localFolder As String, ByVal baseLineId As Integer) As Boolean
        m_err.Reset()
        Try
            Dim docs As DmDocs = GetAllDocs(baseLineId)
            ' This check is needed because GetAllDocs returns Nothing both on failure and when the
            ' baseline has no documents.
            If m_err.HasError Then
                Return False
            End If
            If docs Is Nothing Then
                Return True
            End If
            If docs.Count = 0 Then
                Return True
            End If
            Dim doc As DmDoc = Nothing
            For i As Integer = 0 To docs.Count - 1
                doc = docs.Item(i)
                doc.DownLoad(localFolder, False, False)
            Next
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmBaseLineFnDownLoad, ex.Message)
        End Try
    End Function
#End Region
End Class

''' <summary>
''' A keyed collection of DmBaseLine objects. GetAll fills it for one repository.
''' </summary>
Public Class DmBaseLines
    Inherits Bos(Of DmBaseLine)

    Public Sub New()
        MyBase.New(True, False)
    End Sub

    Public Sub New(ByVal connstate As CESTypeConnState)
        Me.New(connstate, "")
    End Sub

    Public Sub New(ByVal connState As CESTypeConnState, ByVal otherDb As String)
        MyBase.New(connState, otherDb, True, False)

    End Sub

#Region "获取所有基准"
    ''' <summary>
    ''' Clears the collection first, so earlier contents never mix with the new result. A repository
    ''' with no baselines returns True with an empty collection. An error part way through the loop
    ''' can leave a partial list.
    ''' </summary>
    Public Function GetAll(ByVal repositoryId As Integer) As Boolean
        m_err.Reset()
        Try
            Clear()
            Dim rs As CLDBCommon.IESRecordset
            Dim params As New cESParams
            params.SetInt(0, "REPOSITORY_ID", repositoryId)

            rs = m_oDba.SelectTable("ES_DMBASELINE", "*", params)
            If m_err.CheckExecIsOk(m_oDba, Me.ToString()) = False Then
                Return False
            End If
            If rs.eof = True Then
                Return True
            End If
            Dim base As DmBaseLine = Nothing
            Do Until rs.EOF
                ' Each item shares this collection's connection state and uses the default
                ' database.
                base = New DmBaseLine(m_oConnState)
                base.SetPropFromRs(rs)
                Me.Add(base)
                rs.MoveNext()
            Loop
            Return True

        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmBaseLinesFnGetAll, ex.Message)
        End Try
    End Function
#End Region
End Class
