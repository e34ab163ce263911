' Loads document rows from the ES_V_DMDOC view into this collection as DmDoc objects. GetAll turns
' the stored filter list into a WHERE clause with bound parameters. The single-purpose loaders
' replace that list with one filter and delegate to GetAll, so m_filters still holds that filter
' afterwards. FindAll builds its query from findCond instead, and the paged
' GetAllInFolderIncludeSubDir overload first stages the readable folder ids in a temporary table.
' With no explicit sort, AppendTwoSort builds the ORDER BY from the logged-in user's column
' settings; failures return False and leave the error in m_err.
Imports ESBasic
Imports ESBasic.Helper
Imports ESCore
Imports CLDBCommon
Imports ESDm


Namespace ESDm
''' <summary>
''' Typed collection of DmDoc; each loader below fills it from a query and reports success as a
''' Boolean rather than throwing.
''' </summary>
Public Class DmDocs
    Inherits Bos(Of DmDoc)

    ''' <summary>
    ''' Filter list consumed by GetAll; the convenience loaders clear it and add exactly one entry
    ''' before calling GetAll.
    ''' </summary>
    Private m_filters As BoFilters(Of CESENUM_DMDOCS_FILTER)

    ''' <summary>
    ''' Sort-field holder exposed through orderBys; built by both constructors alongside the filters
    ''' and find criteria.
    ''' </summary>
    Private m_orderBys As BoOrderBys(Of CESENUM_DMDOCS_ORDERBY_FLD)
    ''' <summary>
    ''' Both constructors create fresh filter, order-by and FindCond holders, so the properties
    ''' never return Nothing on a new instance.
    ''' </summary>
    Sub New(Optional ByVal bGlobal As Boolean = False)
        MyBase.New(bGlobal)

        m_filters = New BoFilters(Of CESENUM_DMDOCS_FILTER)
        m_orderBys = New BoOrderBys(Of CESENUM_DMDOCS_ORDERBY_FLD)
        m_findCond = New FindCond()

    End Sub
    ''' <summary>
    ''' Same setup as the other constructor, but passes a connection state and optional database
    ''' name to the base collection.
    ''' </summary>
    Sub New(ByVal connState As CESTypeConnState, Optional ByVal dbName As String = "", Optional ByVal bGlobal As Boolean = False)
        MyBase.New(connState, dbName, bGlobal)

        m_filters = New BoFilters(Of CESENUM_DMDOCS_FILTER)
        m_orderBys = New BoOrderBys(Of CESENUM_DMDOCS_ORDERBY_FLD)
        m_findCond = New FindCond()
    End Sub

    ReadOnly Property filters As BoFilters(Of CESENUM_DMDOCS_FILTER)
        Get
            Return m_filters
        End Get
    End Property

    ReadOnly Property orderBys As BoOrderBys(Of CESENUM_DMDOCS_ORDERBY_FLD)
        Get
            Return m_orderBys
        End Get

    End Property

    ''' <summary>
    ''' Search criteria read field by field by FindAll; callers fill this (or assign a new FindCond)
    ''' before calling FindAll.
    ''' </summary>
    Private m_findCond As FindCond

    Public Property findCond() As FindCond
        Get
            Return m_findCond
        End Get
        Set(ByVal value As FindCond)
            m_findCond = value
        End Set
    End Property

    ''' <summary>
    ''' Pages through a folder's documents. With includeSubDir it also covers every subfolder the
    ''' user may read. Both branches check the user's read right in the permission view.
    ''' </summary>
    Public Function GetAllInFolderIncludeSubDir(ByVal folderId As Integer, ByVal userId As Integer, ByVal dataFilter As String,
                                Optional ByVal pageSize As Integer = 0, Optional ByVal pageIndex As Integer = 1, _
                                Optional ByRef orderBy As String = "", _
                                Optional ByVal sortMode As Windows.Forms.SortOrder = Windows.Forms.SortOrder.None, _
                                Optional ByRef rowCount As Integer = 0, _
                                Optional ByVal getDocLocalInfo As Boolean = True, Optional ByVal includeSubDir As Boolean = True, _
                                Optional keyword As String = "") As Boolean
        ' Temp table name stays empty in the non-subfolder branch, which keeps the Finally block
        ' from dropping anything there.
        m_err.Reset()
        Dim tempFolderTb As String = ""
        Try
            Me.Clear()
            Dim oParams As New cESParams
            Dim sSql As String

            ' The subfolder branch collects the ids of every folder the user may read into a temp
            ' table, then joins documents against it.
            If includeSubDir Then
                ' For any DBMS type other than kUnknown, each call uses its own randomly suffixed
                ' temporary table; the SQL Server style #DmFolder branch below is used only for
                ' kUnknown.
                If m_oDba.DBMSType <> DBMSTypes.kUnknown Then
                    '2011-07-07
                    tempFolderTb = "##DmFolder" + PubFunc.RandomString(6)
                    ' MySQL needs the name quoted, because the generated name starts with ##
                    ' characters.
                    If m_oDba.DBMSType = DBMSTypes.kMySql OrElse m_oDba.DBMSType = DBMSTypes.kMySql41 Then
                        tempFolderTb = """" + tempFolderTb + """"
                    End If

                    ' Dropping first lets a leftover table with the same name not break the create
                    ' statement.
                    m_oDba.ExecSql(String.Format("drop table if exists {0}", tempFolderTb))
                    m_oDba.ExecSql(String.Format("create temporary table {0} (FOLDER_ID int) on commit preserve rows", tempFolderTb))
                Else
                    tempFolderTb = "#DmFolder"
                    m_oDba.ExecSql(String.Format("if exists (select * from  tempdb.dbo.sysobjects where id = object_id(N'tempdb..{0}') and type='U') begin drop table {0} end", tempFolderTb))
                    m_oDba.ExecSql(String.Format("create table {0} (FOLDER_ID int)", tempFolderTb))
                End If
                ' USER_ID is bound at index 0 for the single placeholder in the insert statement
                ' below.
                oParams.SetInt(0, "USER_ID", userId)
                '2017-08-02 ES_V_DMFOLDER_WITHAUTH
                m_oDba.ExecSql(String.Format("insert into {0} select c.FOLDER_ID as C from ES_DMFOLDER b, ES_V_DMFOLDER_WITHAUTH c where c.PATH_ID like b.PATH_ID {1} '%' and b.FOLDER_ID = " & folderId & " and c.USER_ID = ?  and  c.R > 0", tempFolderTb, SqlHelper.ConcatStr(m_oDba.DBMSType)), oParams)
                ' Clearing here means the document query below starts binding again at index 0,
                ' since it has no USER_ID placeholder of its own.
                oParams.Clear()
                sSql = String.Format("select a.* from ES_V_DMDOC a,{0} c where a.FOLDER_ID = c.FOLDER_ID ", tempFolderTb)
            Else
                ' Without subfolders the folder id is written into the SQL and the read check is
                ' done directly in the join; USER_ID stays bound at index 0.
                sSql = "select a.* from ES_V_DMDOC a, ES_V_DMFOLDER_WITHAUTH b where a.FOLDER_ID = b.FOLDER_ID and a.FOLDER_ID = " & folderId & " and b.USER_ID = ? and b.R > 0 "
                oParams.SetInt(0, "USER_ID", userId)
            End If

            ' The keyword is used as the LIKE pattern exactly as given (no % added) and is bound
            ' twice, once per placeholder, at the next free indexes.
            If Not String.IsNullOrEmpty(keyword) Then
                sSql += " and (a.DOC_NAME like ? ESCAPE '''' or a.FILENAME_USER like ? ESCAPE '''' )"
                oParams.SetText(oParams.count, "DOC_NAME", keyword)
                oParams.SetText(oParams.count, "FILENAME_USER", keyword)
            End If
            '2017-08-2
            Dim strOrderBy As String = ""
            ' A caller-supplied column wins; otherwise the user's saved two-level sort from
            ' AppendTwoSort is used, and an empty result means no ORDER BY.
            If Not String.IsNullOrEmpty(orderBy) Then
                strOrderBy = SqlHelper.AppendSortStr(orderBy, sortMode)
            Else
                strOrderBy = AppendTwoSort()
            End If
            If Not String.IsNullOrEmpty(strOrderBy) Then
                ' The alias a. is put only at the start of the sort string, so it qualifies the
                ' first sort column.
                sSql = sSql + " order by " + "a." + strOrderBy
            End If

            ' Paged execution; rowCount is passed ByRef to SqlHelper.ExecQuery together with the
            ' page size and index.
            Dim oRs = SqlHelper.ExecQuery(sSql, oParams, pageSize, pageIndex, rowCount, m_oDba)

            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString) Then
                Return False
            End If

            ' An empty result is a success and leaves the collection empty.
            If oRs.eof Then
                Return True
            End If

            Dim docTemp As DmDoc = Nothing
            While Not oRs.eof
                docTemp = New DmDoc(m_oConnState)

                docTemp.SetPropFromRs(oRs)

                Me.Add(docTemp)
                oRs.MoveNext()
            End While

            ' Local info is loaded only after every row has been added; a failure there makes the
            ' whole call return False.
            If getDocLocalInfo Then
                If Not Me.GetDocLocalInfo() Then
                    Return False
                End If
            End If

            Return True

        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)

        Catch ex As System.Exception
            m_err.SetError(kCesErrDmDocsFnGetAll, ex.Message)

        Finally
            '2011-08-26
            If tempFolderTb <> "" AndAlso m_oDba.DBMSType <> DBMSTypes.kUnknown Then
                m_oDba.ExecSql(String.Format("drop table if exists {0}", tempFolderTb))
                m_oDba.CommitTrans()
            End If
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Loads documents matching the current m_filters, without paging, sorted by AppendTwoSort.
    ''' </summary>
    Public Function GetAll(Optional ByVal getDocLocalInfo As Boolean = False) As Boolean
        Try
            m_err.Reset()
            Me.Clear()
            Dim oParams As New cESParams
            Dim sSqlFilter = ""

            '0 过滤器
            Dim paramIdx As Integer = -1
            ' All filters bind starting at index 0; only the link filter uses two placeholders and
            ' advances paramIdx to bind the second.
            If m_filters.count > 0 Then
                paramIdx = paramIdx + 1
                For n As Integer = 0 To m_filters.count - 1
                    Dim filter As BoFilters(Of CESENUM_DMDOCS_FILTER).BoFilter = m_filters(n)
                    Select Case filter.filterType
                        ' Repository and folder id filters leave sSqlFilter empty and only add a
                        ' named parameter, which is then passed to SelectTable.
                        Case CESENUM_DMDOCS_FILTER.kFilterRepositoryId
                            oParams.SetInt(paramIdx, "REPOSITORY_ID", filter.v)
                        Case CESENUM_DMDOCS_FILTER.kFilterFolderId
                            oParams.SetInt(paramIdx, "FOLDER_ID", filter.v)
                        Case CESENUM_DMDOCS_FILTER.kFilterFolderIdIncludeSubDir
                            ' Matches rows whose PATH_ID contains the given value between dots,
                            ' e.g. value 12 gives the pattern %.12.% once concatenated.
                            sSqlFilter = String.Format("PATH_ID like '%.'{0}?{0}'.%'", SqlHelper.ConcatStr(m_oDba.DBMSType))
                            oParams.SetText(paramIdx, "PATH_ID", filter.v)
                        Case CESENUM_DMDOCS_FILTER.kFilterRcIdBeLinked
                            ' Keeps documents that have a row in ES_DMDOC_RC for the given RC_ID.
                            sSqlFilter = " exists (select * from ES_DMDOC_RC b  where RC_ID=? and b.DOC_ID=a.DOC_ID)"
                            oParams.SetText(paramIdx, "RC_ID", filter.v)
                        Case CESENUM_DMDOCS_FILTER.kFilterDocIds
                            ' Reverses the usual LIKE: the id list, wrapped in commas, is tested
                            ' against a pattern built from DOC_ID. For list 3,17,42 the text
                            ' ,3,17,42, matches %,17,% for DOC_ID 17 but not %,1,% for DOC_ID 1.
                            sSqlFilter = String.Format(" ','{0}?{0}',' like '%,'{0}cast(DOC_ID as nvarchar(20)){0}',%'", SqlHelper.ConcatStr(m_oDba.DBMSType))
                            oParams.SetText(paramIdx, "DOC_ID", filter.v)
                        Case CESENUM_DMDOCS_FILTER.kFilterDocIdGetLinkDocs
                            ' Finds documents linked in either direction with DEPENDON = 0, so the
                            ' same doc id fills both placeholders.
                            sSqlFilter = " exists (select * from ES_DMDOC_LINK b  where ((DOC_ID=? and b.LINKTO_DOC_ID=a.DOC_ID) or (LINKTO_DOC_ID=? and b.DOC_ID=a.DOC_ID))  and 0 = DEPENDON)"
                            oParams.SetInt(paramIdx, "DOC_ID", filter.v)
                            paramIdx += 1
                            oParams.SetInt(paramIdx, "LINKTO_DOC_ID", filter.v)
                        Case CESENUM_DMDOCS_FILTER.kFilterDocIdGetDependDocs
                            ' Returns the documents the given document points to through
                            ' ES_DMDOC_LINK with DEPENDON = 1.
                            sSqlFilter = " exists (select * from ES_DMDOC_LINK b  where DOC_ID=? and b.LINKTO_DOC_ID=a.DOC_ID and 1 = DEPENDON)"
                            oParams.SetInt(paramIdx, "DOC_ID", filter.v)
                        Case CESENUM_DMDOCS_FILTER.kFilterDocIdGetBeDependDocs
                            ' Opposite direction: documents whose link row points at the given
                            ' document with DEPENDON = 1.
                            sSqlFilter = " exists (select * from ES_DMDOC_LINK b  where LINKTO_DOC_ID=? and b.DOC_ID=a.DOC_ID and 1 = DEPENDON)"
                            oParams.SetInt(paramIdx, "DOC_ID", filter.v)
                    End Select
                Next
            End If

            Dim sOrderBy As String = Me.AppendTwoSort()
            Dim oRs As IESRecordset
            ' Without a raw filter string the view name, parameters and sort go to SelectTable;
            ' otherwise the filter is written into an explicit query with alias a, which the
            ' EXISTS subqueries refer to.
            If String.IsNullOrEmpty(sSqlFilter) Then
                oRs = m_oDba.SelectTable("ES_V_DMDOC", "*", oParams, sOrderBy)
            Else
                Dim strSql As String = "select * from ES_V_DMDOC a where " & sSqlFilter
                If Not String.IsNullOrEmpty(sOrderBy) Then
                    strSql += " order by " + sOrderBy
                End If
                oRs = m_oDba.ExecQuery(strSql, oParams)
            End If

            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString) Then
                Return False
            End If

            If oRs.eof Then
                Return True
            End If

            Dim docTemp As DmDoc = Nothing
            While Not oRs.eof
                docTemp = New DmDoc(m_oConnState)

                docTemp.SetPropFromRs(oRs)

                Me.Add(docTemp)
                oRs.MoveNext()
            End While

            If getDocLocalInfo Then
                If Not Me.GetDocLocalInfo() Then
                    Return False
                End If
            End If

            Return True

        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)

        Catch ex As System.Exception
            m_err.SetError(kCesErrDmDocsFnGetAll, ex.Message)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Searches documents in folders the user in findCond may access, applying each non-empty
    ''' criterion; placeholders and parameter indexes are added in the same order, so any new
    ''' criterion must keep the two in step.
    ''' </summary>
    Public Function FindAll(Optional ByVal pageSize As Integer = 0, Optional ByVal pageIndex As Integer = 1, _
                             Optional ByRef orderBy As String = "", _
                             Optional ByVal sortMode As Windows.Forms.SortOrder = Windows.Forms.SortOrder.None, _
                             Optional ByRef rowCount As Integer = 0, _
                             Optional ByVal getDocLocalInfo As Boolean = True) As Boolean
        Try
            m_err.Reset()
            Me.Clear()
            Dim oParams As New cESParams
            Dim sWhereFolder As String = ""
            Dim sWhere As String = ""
            Dim sWhereLog As String = ""
            Dim nParamIndex As Integer = -1

            ' Always the first clause, so USER_ID is always parameter 0; it also requires the
            ' folder to belong to the document's repository.
            sWhereFolder = "a.FOLDER_ID in (select b.FOLDER_ID from ES_V_DMFOLDER_WITHAUTH b where b.User_Id = ? and b.REPOSITORY_ID = a.REPOSITORY_ID)"
            nParamIndex = nParamIndex + 1
            oParams.SetInt(nParamIndex, "USER_ID", Me.findCond.UserId)

            ' DMId 0 means all repositories; the > 0 comparison keeps a placeholder in both cases
            ' so later indexes shift the same way.
            If Me.findCond.DMId <> 0 Then
                sWhere = sWhere + " and REPOSITORY_ID = ?"
                nParamIndex = nParamIndex + 1
                oParams.SetInt(nParamIndex, "REPOSITORY_ID", Me.findCond.DMId)
            Else
                sWhere = sWhere + " and REPOSITORY_ID > ?"
                nParamIndex = nParamIndex + 1
                oParams.SetInt(nParamIndex, "REPOSITORY_ID", 0)
            End If

            If Me.findCond.Folder <> "" Then
                ' A value that starts or ends with % is used as the caller's own pattern;
                ' otherwise it is wrapped, so report becomes %report%. The same rule applies to
                ' the text criteria below.
                sWhere = sWhere + " and PATH_NAME like ? ESCAPE '''' "
                If Me.findCond.Folder.StartsWith("%") Or Me.findCond.Folder.EndsWith("%") Then
                    nParamIndex = nParamIndex + 1
                    oParams.SetText(nParamIndex, "PATH_NAME", Me.findCond.Folder)
                Else
                    nParamIndex = nParamIndex + 1
                    oParams.SetText(nParamIndex, "PATH_NAME", "%" + Me.findCond.Folder + "%")
                End If
            End If

            If Me.findCond.DocName <> "" Then
                sWhere = sWhere + " and DOC_NAME like ? ESCAPE '''' "
                If Me.findCond.DocName.StartsWith("%") Or Me.findCond.DocName.EndsWith("%") Then
                    nParamIndex = nParamIndex + 1
                    oParams.SetText(nParamIndex, "DOC_NAME", Me.findCond.DocName)
                Else
                    nParamIndex = nParamIndex + 1
                    oParams.SetText(nParamIndex, "DOC_NAME", "%" + Me.findCond.DocName + "%")
                End If
            End If

            If Me.findCond.FileName <> "" Then
                sWhere = sWhere + " and FILENAME_USER like ? ESCAPE '''' "
                If Me.findCond.FileName.StartsWith("%") Or Me.findCond.FileName.EndsWith("%") Then
                    nParamIndex = nParamIndex + 1
                    oParams.SetText(nParamIndex, "FILENAME_USER", Me.findCond.FileName)
                Else
                    nParamIndex = nParamIndex + 1
                    oParams.SetText(nParamIndex, "FILENAME_USER", "%" + Me.findCond.FileName + "%")
                End If
            End If

            If Me.findCond.CheckInName <> "" Then
                sWhere = sWhere + " and OPERATOR_NAME like ? ESCAPE '''' "
                If Me.findCond.CheckInName.StartsWith("%") Or Me.findCond.CheckInName.EndsWith("%") Then
                    nParamIndex = nParamIndex + 1
                    oParams.SetText(nParamIndex, "OPERATOR_NAME", Me.findCond.CheckInName)
                Else
                    nParamIndex = nParamIndex + 1
                    oParams.SetText(nParamIndex, "OPERATOR_NAME", "%" + Me.findCond.CheckInName + "%")
                End If
            End If

            ' Equal begin and end times turn the time filter off; otherwise both bounds are bound
            ' in order for BETWEEN.
            If Me.findCond.BeginTime <> Me.findCond.EndTime Then
                sWhere = sWhere + " and OPERATE_TIME between ? and ?"
                nParamIndex = nParamIndex + 1
                oParams.SetDate(nParamIndex, "OPERATE_TIME", Me.findCond.BeginTime)
                nParamIndex = nParamIndex + 1
                oParams.SetDate(nParamIndex, "OPERATE_TIME", Me.findCond.EndTime)
            End If

            If Me.findCond.CheckInMes <> "" Then
                ' Matches documents having a log row of OBJECT_TYPE 3 whose description fits the
                ' pattern; added after sWhere so its parameter comes last.
                sWhereLog = sWhereLog + " and exists(select 1 from  ES_V_DMLOG where OBJECT_TYPE = 3 and LOG_DESC like  ? ESCAPE '''' and OBJECT_ID = DOC_ID)"
                If Me.findCond.CheckInMes.StartsWith("%") Or Me.findCond.CheckInMes.EndsWith("%") Then
                    nParamIndex = nParamIndex + 1
                    oParams.SetText(nParamIndex, "OP_SPEC", Me.findCond.CheckInMes)
                Else
                    nParamIndex = nParamIndex + 1
                    oParams.SetText(nParamIndex, "OP_SPEC", "%" + Me.findCond.CheckInMes + "%")
                End If
            End If

            ' sWhereFolder has no leading and, while each later clause starts with one, so they
            ' can be joined directly.
            Dim sSql As String = "select a.* from ES_V_DMDOC a" & " where " & sWhereFolder + sWhere + sWhereLog

            Dim strOrderBy As String = ""
            If Not String.IsNullOrEmpty(orderBy) Then
                strOrderBy = SqlHelper.AppendSortStr(orderBy, sortMode)
            Else
                strOrderBy = AppendTwoSort()
            End If
            If Not String.IsNullOrEmpty(strOrderBy) Then
                sSql = sSql + " order by " + strOrderBy
            End If

            Dim oRs = SqlHelper.ExecQuery(sSql, oParams, pageSize, pageIndex, rowCount, m_oDba)

            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString) Then
                Return False
            End If

            If oRs.eof Then
                Return True
            End If

            Dim docTemp As DmDoc = Nothing
            While Not oRs.eof
                docTemp = New DmDoc(m_oConnState)

                docTemp.SetPropFromRs(oRs)

                Me.Add(docTemp)
                oRs.MoveNext()
            End While

            If getDocLocalInfo Then
                If Not Me.GetDocLocalInfo() Then
                    Return False
                End If
            End If

            Return True

        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)

        Catch ex As System.Exception
            ' This path sets a literal error code rather than the named constant used by the other
            ' loaders.
            m_err.SetError(20420, ex.Message)
        End Try
        Return False
    End Function

#Region "便捷方法"

    ''' <summary>
    ''' Replaces any existing filters with one folder id filter and loads through GetAll.
    ''' </summary>
    Public Function GetAllInFolder(ByVal folderId As Integer, _
        Optional ByVal getDocLocalInfo As Boolean = False) As Boolean

        Try
            m_err.Reset()
            Me.m_filters.Clear()

            Me.m_filters.Add(CESENUM_DMDOCS_FILTER.kFilterFolderId, folderId)

            Return Me.GetAll(getDocLocalInfo)
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmDocsFnGetAll, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Replaces the filters with one repository id filter and loads through GetAll.
    ''' </summary>
    Public Function GetAllInRepository(ByVal repositoryId As Integer, _
      Optional ByVal getDocLocalInfo As Boolean = False) As Boolean

        Try
            m_err.Reset()
            Me.m_filters.Clear()

            Me.m_filters.Add(CESENUM_DMDOCS_FILTER.kFilterRepositoryId, repositoryId)

            Return Me.GetAll(getDocLocalInfo)
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmDocsFnGetAll, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Non-paged variant: replaces the filters with the PATH_ID pattern filter, so matching relies
    ''' on the dotted path rather than the permission view used by the paged overload.
    ''' </summary>
    Public Function GetAllInFolderIncludeSubDir(ByVal folderId As Integer, _
      Optional ByVal getDocLocalInfo As Boolean = False) As Boolean

        Try
            m_err.Reset()
            Me.m_filters.Clear()

            Me.m_filters.Add(CESENUM_DMDOCS_FILTER.kFilterFolderIdIncludeSubDir, folderId)

            Return Me.GetAll(getDocLocalInfo)
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmDocsFnGetAll, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Replaces the filters with one RC_ID filter, loading documents linked to that id.
    ''' </summary>
    Public Function GetAllLinkToRc(ByVal rcId As String, _
      Optional ByVal getDocLocalInfo As Boolean = False) As Boolean

        Try
            m_err.Reset()
            Me.m_filters.Clear()

            Me.m_filters.Add(CESENUM_DMDOCS_FILTER.kFilterRcIdBeLinked, rcId)

            Return Me.GetAll(getDocLocalInfo)
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmDocsFnGetAll, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' docIds is a comma-separated id list matched by the comma-wrapping LIKE built in GetAll.
    ''' </summary>
    Public Function GetAllByDocIds(ByVal docIds As String, Optional ByVal getDocLocalInfo As Boolean = False) As Boolean
        Try
            m_err.Reset()
            Me.m_filters.Clear()

            Me.m_filters.Add(CESENUM_DMDOCS_FILTER.kFilterDocIds, docIds)
            Return Me.GetAll(getDocLocalInfo)
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmDocsFnGetAll, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Loads local info for each loaded document in list order, stopping at the first failure and
    ''' copying that document's error into m_err.
    ''' </summary>
    Public Function GetDocLocalInfo() As Boolean
        Try
            m_err.Reset()
            If Me.Count = 0 Then
                Return True
            End If

            For Each oDoc As DmDoc In Me.m_oList
                If Not oDoc.GetLocalInfo() Then
                    m_err.CheckExecIsOk(oDoc)
                    Return False
                End If

            Next

            Return True
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmDocsFnGetDocLocalInfo, ex.Message)
        End Try
        Return False
    End Function

    '获取连接文档集合
    Public Function GetAllBeLinked(ByVal docId As Integer, _
     Optional ByVal getDocLocalInfo As Boolean = False) As Boolean

        Try
            m_err.Reset()
            Me.m_filters.Clear()

            Me.m_filters.Add(CESENUM_DMDOCS_FILTER.kFilterDocIdGetLinkDocs, docId)

            Return Me.GetAll(getDocLocalInfo)
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmDocsFnGetAll, ex.Message)
        End Try
        Return False
    End Function


    '获取依赖文档集合（依赖当前文档）
    Public Function GetAllBeDepended(ByVal docId As Integer, _
    Optional ByVal getDocLocalInfo As Boolean = False) As Boolean

        Try
            m_err.Reset()
            Me.m_filters.Clear()

            Me.m_filters.Add(CESENUM_DMDOCS_FILTER.kFilterDocIdGetDependDocs, docId)

            Return Me.GetAll(getDocLocalInfo)
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmDocsFnGetAll, ex.Message)
        End Try
        Return False
    End Function

    '获取当前文档的被依赖文档集合
    Public Function GetAllBeDependedAll(ByVal docId As Integer, _
   Optional ByVal getDocLocalInfo As Boolean = False) As Boolean
        ' Runs the ES_p_GetDocDependOn procedure for docId, collects the returned ids, then
        ' reloads them through GetAllByDocIds, which leaves m_filters holding that id list.
        Try
            m_err.Reset()

            Dim oParams As New cESParams()
            Dim oRs As IESRecordset
            ' Call syntax differs by DBMS type: bare name with parentheses for Oracle, escaped
            ' call for kMySql, plain call for kMySql41, and name followed by the argument for the
            ' rest.
            If m_oDba.DBMSType = DBMSTypes.kOracle Then
                oRs = m_oDba.ExecQuery("ES_p_GetDocDependOn (" & docId & ")", oParams)
            ElseIf m_oDba.DBMSType = DBMSTypes.kMySql Then
                oRs = m_oDba.ExecQuery("{call ES_p_GetDocDependOn (" & docId & ")}", oParams)
            ElseIf m_oDba.DBMSType = DBMSTypes.kMySql41 Then
                oRs = m_oDba.ExecQuery("call ES_p_GetDocDependOn (" & docId & ")", oParams)
            Else
                oRs = m_oDba.ExecQuery("ES_p_GetDocDependOn " & docId, oParams)
            End If

            If Not (m_err.CheckExecIsOk(m_oDba, Me.ToString())) Then
                Return False
            End If

            Dim iResvId As Integer
            Dim str As String = ""

            While (Not oRs.eof)
                ' Each row's fieldsInt(1) value is appended to a comma-separated list, e.g. rows 5
                ' and 9 give 5,9.
                iResvId = oRs.fieldsInt(1)
                PubFunc.AppItemToList(iResvId, str, ",")
                oRs.MoveNext()
            End While

            ' With no rows the collection is cleared and left empty.
            If String.IsNullOrEmpty(str) Then
                Me.Clear()
                Return True
            Else
                Return GetAllByDocIds(str, getDocLocalInfo)
            End If

        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmDocsFnGetAll, ex.Message)
        End Try
        Return False
    End Function

    '获取依赖文档集合（当前文档依赖）
    Public Function GetAllDepend(ByVal docId As Integer, _
    Optional ByVal getDocLocalInfo As Boolean = False) As Boolean

        Try
            m_err.Reset()
            Me.m_filters.Clear()

            Me.m_filters.Add(CESENUM_DMDOCS_FILTER.kFilterDocIdGetBeDependDocs, docId)

            Return Me.GetAll(getDocLocalInfo)
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmDocsFnGetAll, ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Only parts that parse as integers are kept and rewritten, so " 5, x ,7" becomes 5,7 before
    ''' being placed in the IN list. This method does not Clear or Reset first, so found rows are
    ''' added to whatever the collection already holds, and it never loads local info.
    ''' </summary>
    Public Function GetDocsByIds(ByVal ids As String) As Boolean
        Try
            Dim safeIds As New List(Of String)
            For Each part As String In If(ids, "").Split(","c)
                Dim idValue As Integer
                If Integer.TryParse(part.Trim(), idValue) Then
                    safeIds.Add(idValue.ToString())
                End If
            Next
            ' Nothing parseable means no query is run and the call counts as a success.
            If safeIds.Count = 0 Then
                Return True
            End If
            Dim strSql As String = "select * from ES_V_DMDOC where DOC_ID in ( " + String.Join(",", safeIds) + ")"
            Dim tParams As cESParams = New cESParams
            tParams.Clear()
            Dim rs As IESRecordset = m_oDba.ExecQuery(strSql, tParams)
            If rs.eof Then
                Return True
            End If
            Dim doc As DmDoc = Nothing
            While Not rs.eof
                doc = New DmDoc(m_oConnState)
                doc.SetPropFromRs(rs)
                Me.Add(doc)
                rs.MoveNext()
            End While
            Return True
        Catch ex1 As System.Runtime.InteropServices.COMException
            m_err.SetError(ex1)
        Catch ex As System.Exception
            m_err.SetError(ex.Message)
            Return False
        End Try
    End Function
#End Region

#Region "二重排序"

    ''' <summary>
    ''' Builds a sort string from the logged-in user's column settings (not any userId passed to a
    ''' loader). Sorting 1 gives Asc, 2 gives Desc, other values are skipped, in settings order;
    ''' e.g. DOC_NAME=1 and OPERATE_TIME=2 give DOC_NAME Asc, OPERATE_TIME Desc joined with a comma.
    ''' </summary>
    Private Function AppendTwoSort() As String
        Dim colSettings As New DmColSettings(m_oConnState)
        colSettings.GetAll(m_oConnState.loginInfo.userId)

        Dim colSetting As DmColSetting
        Dim str As String = ""
        For i As Integer = 0 To colSettings.Count - 1
            colSetting = colSettings(i)
            If colSetting.Sorting = 1 Then

                PubFunc.AppItemToList(colSetting.ColKey + " Asc  ", str, ",")
            ElseIf colSetting.Sorting = 2 Then
                PubFunc.AppItemToList(colSetting.ColKey + " Desc ", str, ",")
            End If
        Next
        Return str

    End Function
#End Region

End Class
End Namespace
