' Loads sets of document rows from the ES_V_DMDOC view into this collection as DmDoc objects. Each
' loader clears the collection, builds SQL with positional "?" parameters, fetches a recordset
' through m_oDba (paged via showPageData, or plain), creates one DmDoc per row and can then load
' each document's local information. The ordering comes from an explicit orderBy argument or else
' from the logged-in user's column sort settings. Loaders return True on success, including when
' no rows are found, and False with the error held in m_err. Queries are driven by call arguments,
' by m_oFilters or by m_oFindCond.
Imports System.Windows.Forms
Imports CLDBCommon
Imports ESCom
   ''' <summary>
   ''' 文档集合
   ''' </summary>
Public Class DmDocs
       Inherits Bos(Of DmDoc)

#Region "属性定义"
       '查询条件对象
       Private m_oFilters As New BoFilters(Of CESENUM_DMDOCS_FILTER)
       ''' <summary>
       ''' Sort field collection exposed through orderBys; none of the loading methods here read it,
       ''' since ordering is built by GetOrderBy or from the orderBy argument.
       ''' </summary>
       Private m_oOrderBys As New BoOrderBys(Of CESENUM_DMDOCS_ORDERBY_FLD)
       ''' <summary>
       ''' Search criteria read only by FindAll; callers fill it, or replace it through the findCond
       ''' setter, before calling FindAll.
       ''' </summary>
       Private m_oFindCond As New FindCond

       ''' <summary>
       ''' Returns the live filter collection, so filters a caller adds here are what GetAll
       ''' translates into SQL on its next call.
       ''' </summary>
       Public ReadOnly Property filters() As BoFilters(Of CESENUM_DMDOCS_FILTER)
           Get
               Return m_oFilters
           End Get
       End Property
       Public ReadOnly Property orderBys() As BoOrderBys(Of CESENUM_DMDOCS_ORDERBY_FLD)
           Get
               Return m_oOrderBys
           End Get
       End Property

       ''' <summary>
       ''' Assigning replaces the whole criteria object that FindAll will read.
       ''' </summary>
       Public Property findCond() As FindCond
           Get
               Return m_oFindCond
           End Get
           Set(ByVal value As FindCond)
               m_oFindCond = value
           End Set
       End Property

#End Region

#Region "构造/初始化"
       '新建一个
       Sub New(Optional ByVal canFindByKey As Boolean = False)
           MyBase.New(canFindByKey)
       End Sub
       ''' <summary>
       ''' Both constructors only forward to Bos; this one passes the connection state and an
       ''' alternate database name.
       ''' </summary>
       Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "", Optional ByVal canFindByKey As Boolean = False)
           MyBase.New(connState, otherDb, canFindByKey)
       End Sub
#End Region

#Region "获取"

       ''' <summary>
       ''' 获取所有的对象
       ''' </summary>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Function GetAllInFolderIncludeSubDir(ByVal folderId As Integer, ByVal userId As Integer, ByVal dataFilter As String, Optional ByVal pageSize As Integer = 0, Optional ByVal pageIndex As Integer = 1,
                       Optional ByRef orderBy As String = "", Optional ByVal sortMode As SortOrder = SortOrder.None, Optional ByRef rowCount As Integer = 0,
                       Optional ByVal getDocLocalInfo As Boolean = True, Optional ByVal includeSubDir As Boolean = True) As Boolean
           ' Loads one page of documents in a folder; with includeSubDir it also takes every
           ' subfolder the user can read, otherwise userId is not used.
           m_err.Reset()
           Try
               ' Clears first, so the collection holds only this call's rows even if the query
               ' fails.
               Clear()
               Dim oParams As New cESParams
               ' Parameters are positional: index 0 fills the first "?" (b.FOLDER_ID or
               ' a.FOLDER_ID) and index 1 fills the second, which exists only in the subfolder
               ' query.
               oParams.SetInt(0, "FOLDER_ID", folderId)
               Dim sWhere As String
               If includeSubDir Then
                   ' Subfolders are found by prefix on PATH_ID: a folder whose PATH_ID starts with
                   ' the chosen folder's PATH_ID is a descendant, and only folders where the
                   ' user's row in ES_V_DMFOLDER_WITHAUTH has R > 0 are kept.
                   sWhere = "select a.* from ES_V_DMDOC a,ES_DMFOLDER b,ES_V_DMFOLDER_WITHAUTH c where b.FOLDER_ID = ? and c.PATH_ID like b.PATH_ID + '%' and c.USER_ID = ? and c.R > 0 and a.FOLDER_ID = c.FOLDER_ID"
                   oParams.SetInt(1, "USER_ID", userId)
               Else
                   ' Without subfolders the query binds only FOLDER_ID at index 0, so no USER_ID
                   ' parameter is added and no permission join is made.
                   sWhere = "select a.* from ES_V_DMDOC a where a.FOLDER_ID = ? "
               End If
               Dim sOrderBy As String = ""
               '排序条件
               If Not String.IsNullOrEmpty(orderBy) Then
                   ' An explicit orderBy wins; only when it is empty are the user's saved column
                   ' sort settings used, and if those give nothing the query has no order by.
                   sOrderBy = showPageData.GetOrderBy(orderBy, sortMode)
               Else
                   sOrderBy = GetOrderBy()
               End If
               If Not String.IsNullOrEmpty(sOrderBy) Then
                   sWhere += " order by " & sOrderBy
               End If
               ' pageSize, pageIndex and rowCount are handed to getPageData together with the full
               ' SQL and its parameters; rowCount is passed ByRef.
               Dim oRs As IESRecordset = showPageData.getPageData(sWhere, oParams, pageSize, pageIndex, rowCount, m_oDba)
               If Not m_err.CheckExecIsOk(m_oDba, ToString()) Then
                   Return False
               End If
               ' An empty result is a success and skips the local-info step, because there are no
               ' documents to process.
               If oRs.eof Then
                   Return True
               End If
               Dim oT As DmDoc = Nothing
               ' Each row becomes a new DmDoc bound to this collection's connection state, so
               ' later calls on a document use the same connection.
               While ((Not oRs.eof))
                   oT = New DmDoc(m_oConnState)
                   oT.SetPropFromRs(oRs)
                   Add(oT)
                   oRs.MoveNext()
               End While
               ' When local info is requested, a failure on any document makes the whole call
               ' return False even though the rows are already in the collection.
               If getDocLocalInfo AndAlso Not Me.GetDocLocalInfo() Then
                   Return False
               End If
               Return True
           Catch oEx As System.Runtime.InteropServices.COMException
               m_err.SetError(oEx)
           Catch oEx As Exception
               m_err.SetError(kCesErrDmDocsFnGetAll, oEx.Message)
           End Try
           Return False
       End Function
       ''' <summary>
       ''' Builds the query from m_oFilters: plain filters become parameters for SelectTable, while
       ''' the others produce a custom WHERE clause run with ExecQuery.
       ''' </summary>
       Public Function GetAll(Optional ByVal getDocLocalInfo As Boolean = False) As Boolean
           Try
               m_err.Reset()
               Clear()
               Dim oParams As New cESParams
               Dim oRs As IESRecordset
               Dim sPageWhere As String = ""
               Dim sOrderBy As String
               ' iPP is the parameter index; it starts at -1 and is raised to 0 once before the
               ' loop, so the first filter binds position 0.
               Dim iPP As Integer = -1
               Dim i As Integer
               '处理查询条件
               If m_oFilters.count > 0 Then
                   iPP += 1
                   For i = 0 To m_oFilters.count - 1
                       With m_oFilters(i)
                           Select Case .filterType
                               Case CESENUM_DMDOCS_FILTER.kFilterRepositoryId
                                   ' Repository and folder filters add only a named parameter and
                                   ' no SQL text, so they go down the SelectTable branch below.
                                   oParams.SetInt(iPP, "REPOSITORY_ID", CInt(.v))
                               Case CESENUM_DMDOCS_FILTER.kFilterFolderId
                                   oParams.SetInt(iPP, "FOLDER_ID", CInt(.v))
                               Case CESENUM_DMDOCS_FILTER.kFilterFolderIdIncludeSubDir
                                   ' Matches any document whose PATH_ID contains the value between
                                   ' dots; for folder 12 the pattern becomes '%.12.%', which also
                                   ' takes documents in folders below 12.
                                   sPageWhere = "PATH_ID like '%.'+?+'.%'"
                                   oParams.SetText(iPP, "PATH_ID", CStr(.v))
                               Case CESENUM_DMDOCS_FILTER.kFilterRcIdBeLinked
                                   ' Keeps documents that have a row in ES_DMDOC_RC for the given
                                   ' RC_ID.
                                   sPageWhere = " exists (select * from ES_DMDOC_RC b " & _
                                   " where RC_ID=? and b.DOC_ID=a.DOC_ID)"
                                   oParams.SetText(iPP, "RC_ID", CStr(.v))
                               Case CESENUM_DMDOCS_FILTER.kFilterDocIds
                                   ' The id list is wrapped in commas and each row's DOC_ID is
                                   ' tested as ",id,": with "3,7,9" the text ",3,7,9," matches
                                   ' '%,7,%' for DOC_ID 7 but not '%,70,%'.
                                   sPageWhere = " ','+?+',' like '%,'+cast(DOC_ID as nvarchar(20))+',%'"
                                   oParams.SetText(iPP, "DOC_ID", CStr(.v))
                               Case CESENUM_DMDOCS_FILTER.kFilterDocIdGetLinkDocs
                                   ' Finds links in either direction with DEPENDON = 0, so the
                                   ' same document id fills two placeholders.
                                   sPageWhere = " exists (select * from ES_DMDOC_LINK b " & _
                                   " where ((DOC_ID=? and b.LINKTO_DOC_ID=a.DOC_ID) or (LINKTO_DOC_ID=? and b.DOC_ID=a.DOC_ID)) " & _
                                   " and 0 = DEPENDON)"
                                   oParams.SetInt(iPP, "DOC_ID", CInt(.v))
                                   ' The second placeholder needs its own index, so iPP moves on
                                   ' before LINKTO_DOC_ID is bound with the same value.
                                   iPP += 1
                                   oParams.SetInt(iPP, "LINKTO_DOC_ID", CInt(.v))
                               Case CESENUM_DMDOCS_FILTER.kFilterDocIdGetDependDocs
                                   ' Keeps documents that the given document points to through a
                                   ' link row with DEPENDON = 1.
                                   sPageWhere = " exists (select * from ES_DMDOC_LINK b " & _
                                   " where DOC_ID=? and b.LINKTO_DOC_ID=a.DOC_ID and 1 = DEPENDON)"
                                   oParams.SetInt(iPP, "DOC_ID", CInt(.v))
                               Case CESENUM_DMDOCS_FILTER.kFilterDocIdGetBeDependDocs
                                   ' The reverse direction: keeps documents whose link rows point
                                   ' at the given document with DEPENDON = 1.
                                   sPageWhere = " exists (select * from ES_DMDOC_LINK b " & _
                                    " where LINKTO_DOC_ID=? and b.DOC_ID=a.DOC_ID and 1 = DEPENDON)"
                                   oParams.SetInt(iPP, "DOC_ID", CInt(.v))
                           End Select
                       End With
                   Next
               End If
               ' The order by comes only from the user's column settings here; GetAll takes no
               ' orderBy argument.
               sOrderBy = GetOrderBy()
               If String.IsNullOrEmpty(sPageWhere) Then
                   ' With no custom clause, the view name, column list, parameters and order are
                   ' passed to SelectTable, which builds the statement itself.
                   oRs = m_oDba.SelectTable("ES_V_DMDOC", "*", oParams, sOrderBy)
               Else
                   ' The alias "a" is required because the EXISTS subqueries refer to a.DOC_ID.
                   Dim sWhere As String = "select * from ES_V_DMDOC a where " & sPageWhere
                   If Not String.IsNullOrEmpty(sOrderBy) Then
                       sWhere += " order by " & sOrderBy
                   End If
                   oRs = m_oDba.ExecQuery(sWhere, oParams)
               End If
               If Not m_err.CheckExecIsOk(m_oDba, ToString()) Then
                   Return False
               End If
               ' No rows is a success; the collection is left empty.
               If oRs.eof Then
                   Return True
               End If
               Dim oT As DmDoc = Nothing
               While ((Not oRs.eof))
                   oT = New DmDoc(m_oConnState)
                   oT.SetPropFromRs(oRs)
                   Add(oT)
                   oRs.MoveNext()
               End While
               ' Local info is off by default in GetAll, unlike the paged loaders, where it is on
               ' by default.
               If getDocLocalInfo AndAlso Not Me.GetDocLocalInfo() Then
                   Return False
               End If
               Return True
           Catch oEx As System.Runtime.InteropServices.COMException
               m_err.SetError(oEx)
           Catch oEx As Exception
               m_err.SetError(kCesErrDmDocsFnGetAll, oEx.Message)
           End Try
           Return False
       End Function
#End Region


       ''' <summary>
       ''' 查询
       ''' </summary>
       ''' <param name="pageSize"></param>
       ''' <param name="pageIndex"></param>
       ''' <param name="orderBy">排序字段，逗号分隔</param>
       ''' <param name="sortMode">排序方式</param>
       ''' <param name="rowCount">行数</param>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Function FindAll(Optional ByVal pageSize As Integer = 0, Optional ByVal pageIndex As Integer = 1, Optional ByRef orderBy As String = "",
                               Optional ByVal sortMode As SortOrder = SortOrder.None, Optional ByRef rowCount As Integer = 0,
                               Optional ByVal getDocLocalInfo As Boolean = True) As Boolean
           Try
               m_err.Reset()
               Clear()

               ' All criteria are bound positionally, so parameters must be added in the same
               ' order as their "?" appear in the final SQL.
               Dim oParams As New cESParams
               Dim sWhere As String = ""
               Dim dtWhere As String = ""
               Dim logWhere As String = ""
               Dim i As Integer = -1

               Dim sql As String
               '查询条件
               dtWhere = "a.FOLDER_ID in (select b.FOLDER_ID from ES_V_DMFOLDER_WITHAUTH b where b.User_Id = ? and b.REPOSITORY_ID = a.REPOSITORY_ID)"
               i += 1
               ' i starts at -1 and is raised before each Set call, so the first parameter gets
               ' index 0 and each later one takes the next index.
               oParams.SetInt(i, "USER_ID", findCond.UserId)

               '类型
               If findCond.DMId <> 0 Then
                   sWhere += " and REPOSITORY_ID = ?"
                   i = i + 1
                   oParams.SetInt(i, "REPOSITORY_ID", findCond.DMId)
               Else
                   ' With no repository chosen, "REPOSITORY_ID > 0" is used instead, so the clause
                   ' and its parameter are always present and the indexes after it do not change.
                   sWhere += " and REPOSITORY_ID > ?"
                   i = i + 1
                   oParams.SetInt(i, "REPOSITORY_ID", 0)
               End If

               '文件夹
               If findCond.Folder <> "" Then
                   sWhere += " and PATH_NAME like ?"
                   ' A value that already starts or ends with % is used as the caller's own
                   ' pattern; otherwise it is wrapped, so "abc" becomes "%abc%" and matches
                   ' anywhere.
                   If findCond.Folder.StartsWith("%") Or findCond.Folder.EndsWith("%") Then
                       i += 1
                       oParams.SetText(i, "PATH_NAME", findCond.Folder)
                   Else
                       i += 1
                       ' The same wrap-or-keep rule is repeated below for document name, original
                       ' file name and check-in operator.
                       oParams.SetText(i, "PATH_NAME", "%" & findCond.Folder & "%")
                   End If
               End If

               '文件名称
               If findCond.DocName <> "" Then
                   sWhere += " and DOC_NAME like ?"
                   If findCond.DocName.StartsWith("%") Or findCond.DocName.EndsWith("%") Then
                       i += 1
                       oParams.SetText(i, "DOC_NAME", findCond.DocName)
                   Else
                       i += 1
                       oParams.SetText(i, "DOC_NAME", "%" & findCond.DocName & "%")
                   End If
               End If

               '原始文件名
               If findCond.FileName <> "" Then
                   sWhere += " and FILENAME_USER like ?"
                   If findCond.FileName.StartsWith("%") Or findCond.FileName.EndsWith("%") Then
                       i += 1
                       oParams.SetText(i, "FILENAME_USER", findCond.FileName)
                   Else
                       i += 1
                       oParams.SetText(i, "FILENAME_USER", "%" & findCond.FileName & "%")
                   End If
               End If

               '签入人
               If findCond.CheckInName <> "" Then
                   sWhere += " and OPERATOR_NAME like ?"
                   If findCond.CheckInName.StartsWith("%") Or findCond.CheckInName.EndsWith("%") Then
                       i += 1
                       oParams.SetText(i, "OPERATOR_NAME", findCond.CheckInName)
                   Else
                       i += 1
                       oParams.SetText(i, "OPERATOR_NAME", "%" & findCond.CheckInName & "%")
                   End If
               End If

               '签入时间
               If findCond.BeginTime <> findCond.EndTime Then
                   ' The date range applies only when the two times differ; equal times, including
                   ' both left at their default, mean no date filter, and both ends are inclusive
                   ' under BETWEEN.
                   sWhere += " and OPERATE_TIME between ? and ?"
                   i += 1
                   oParams.SetDate(i, "OPERATE_TIME", findCond.BeginTime)
                   i += 1
                   oParams.SetDate(i, "OPERATE_TIME", findCond.EndTime)
               End If

               '签入说明
               If findCond.CheckInMes <> "" Then
                   ' The log clause is added to logWhere, which is appended after sWhere; its
                   ' parameter is added last, so the placeholder order still matches.
                   logWhere += " and exists(select 1 from  ES_V_DMLOG where OBJECT_TYPE = 3 and LOG_DESC like  ? and OBJECT_ID = DOC_ID)"
                   If findCond.CheckInMes.StartsWith("%") Or findCond.CheckInMes.EndsWith("%") Then
                       i += 1
                       oParams.SetText(i, "OP_SPEC", findCond.CheckInMes)
                   Else
                       i += 1
                       oParams.SetText(i, "OP_SPEC", "%" & findCond.CheckInMes & "%")
                   End If
               End If

               ' The concatenation order dtWhere, sWhere, logWhere is the same order in which the
               ' parameters were added.
               sql = "select a.* from ES_V_DMDOC a where " & dtWhere & sWhere & logWhere

               Dim orderBySql As String = ""
               '排序条件
               If Not String.IsNullOrEmpty(orderBy) Then
                   orderBySql = showPageData.GetOrderBy(orderBy, sortMode)
               Else
                   orderBySql = GetOrderBy()
               End If
               If Not String.IsNullOrEmpty(orderBySql) Then
                   sql += " order by " & orderBySql
               End If
               ' The full filtered SQL is paged by showPageData, and rowCount is handed on ByRef.
               Dim oRs As IESRecordset = showPageData.getPageData(sql, oParams, pageSize, pageIndex, rowCount, m_oDba)
               If Not m_err.CheckExecIsOk(m_oDba, ToString()) Then
                   Return False
               End If
               If oRs.eof Then
                   Return True
               End If
               Dim oT As DmDoc = Nothing
               While ((Not oRs.eof))
                   oT = New DmDoc(m_oConnState)
                   oT.SetPropFromRs(oRs)
                   Add(oT)
                   oRs.MoveNext()
               End While
               If getDocLocalInfo AndAlso Not Me.GetDocLocalInfo() Then
                   Return False
               End If
               Return True
           Catch oEx As System.Runtime.InteropServices.COMException
               m_err.SetError(oEx)
           Catch oEx As Exception
               m_err.SetError(20420, oEx.Message)
           End Try
           Return False
       End Function

       ''' <summary>
       ''' Each single-purpose loader below replaces any filters the caller set with exactly one
       ''' filter, then delegates to GetAll; the filter stays in m_oFilters after the call.
       ''' </summary>
       Public Function GetAllInFolder(ByVal folderId As Integer, Optional ByVal getDocLocalInfo As Boolean = False) As Boolean

           Try
               m_err.Reset()

               m_oFilters.Clear()
               m_oFilters.Add(CESENUM_DMDOCS_FILTER.kFilterFolderId, folderId)

               ' GetAll does its own clear, query and error handling; this Try only catches
               ' failures in setting up the filter.
               Return GetAll(getDocLocalInfo)
           Catch oEx As System.Runtime.InteropServices.COMException
               m_err.SetError(oEx)
           Catch oEx As Exception
               m_err.SetError(kCesErrDmDocsFnGetAll, oEx.Message)
           End Try
           Return False
       End Function

       Public Function GetAllInRepository(ByVal repositoryId As Integer, Optional ByVal getDocLocalInfo As Boolean = False) As Boolean
           Try
               m_err.Reset()
               m_oFilters.Clear()
               m_oFilters.Add(CESENUM_DMDOCS_FILTER.kFilterRepositoryId, repositoryId)
               Return GetAll(getDocLocalInfo)
           Catch oEx As System.Runtime.InteropServices.COMException
               m_err.SetError(oEx)
           Catch oEx As Exception
               m_err.SetError(kCesErrDmDocsFnGetAll, oEx.Message)
           End Try
           Return False
       End Function
       ''' <summary>
       ''' This overload takes no user and no paging; it uses the PATH_ID pattern filter in GetAll
       ''' rather than the permission-checked join of the longer overload.
       ''' </summary>
       Public Function GetAllInFolderIncludeSubDir(ByVal folderId As Integer, Optional ByVal getDocLocalInfo As Boolean = False) As Boolean
           Try
               m_err.Reset()
               m_oFilters.Clear()
               m_oFilters.Add(CESENUM_DMDOCS_FILTER.kFilterFolderIdIncludeSubDir, folderId)
               Return GetAll(getDocLocalInfo)
           Catch oEx As System.Runtime.InteropServices.COMException
               m_err.SetError(oEx)
           Catch oEx As Exception
               m_err.SetError(kCesErrDmDocsFnGetAll, oEx.Message)
           End Try
           Return False
       End Function
       Public Function GetAllLinkToRc(ByVal rcId As String, Optional ByVal getDocLocalInfo As Boolean = False) As Boolean
           Try
               m_err.Reset()
               m_oFilters.Clear()
               m_oFilters.Add(CESENUM_DMDOCS_FILTER.kFilterRcIdBeLinked, rcId)
               Return GetAll(getDocLocalInfo)
           Catch oEx As System.Runtime.InteropServices.COMException
               m_err.SetError(oEx)
           Catch oEx As Exception
               m_err.SetError(kCesErrDmDocsFnGetAll, oEx.Message)
           End Try
           Return False
       End Function
       '根据文档ID串来获取文档列表
       Public Function GetAllByDocIds(ByVal docIds As String, Optional ByVal getDocLocalInfo As Boolean = False) As Boolean
           Try
               m_err.Reset()
               m_oFilters.Clear()
               m_oFilters.Add(CESENUM_DMDOCS_FILTER.kFilterDocIds, docIds)
               Return GetAll(getDocLocalInfo)
           Catch oEx As System.Runtime.InteropServices.COMException
               m_err.SetError(oEx)
           Catch oEx As Exception
               m_err.SetError(kCesErrDmDocsFnGetAll, oEx.Message)
           End Try
           Return False
       End Function
       '获取所有文档的本地信息
       Public Function GetDocLocalInfo() As Boolean
           Try
               m_err.Reset()
               ' An empty collection counts as success.
               If Count = 0 Then
                   Return True
               End If
               ' Documents are processed in list order, and the loop stops at the first failure,
               ' so earlier documents keep the local info they loaded.
               For Each oDoc As DmDoc In m_oList
                   If Not oDoc.GetLocalInfo Then
                       ' Copies the failing document's error into this collection's m_err so the
                       ' caller sees the reason.
                       m_err.CheckExecIsOk(oDoc)
                       Return False
                   End If
               Next
               Return True
           Catch oEx As System.Runtime.InteropServices.COMException
               m_err.SetError(oEx)
           Catch oEx As Exception
               m_err.SetError(kCesErrDmDocsFnGetDocLocalInfo, oEx.Message)
           End Try
           Return False
       End Function
       ''获取被link的文档列表
       Public Function GetAllBeLinked(ByVal docId As Integer, Optional ByVal getDocLocalInfo As Boolean = False) As Boolean
           Try
               m_err.Reset()
               m_oFilters.Clear()
               m_oFilters.Add(CESENUM_DMDOCS_FILTER.kFilterDocIdGetLinkDocs, docId)
               Return GetAll(getDocLocalInfo)
           Catch oEx As System.Runtime.InteropServices.COMException
               m_err.SetError(oEx)
           Catch oEx As Exception
               m_err.SetError(kCesErrDmDocsFnGetAll, oEx.Message)
           End Try
           Return False
       End Function
       ''获取被依赖的文档列表
       Public Function GetAllBeDepended(ByVal docId As Integer, Optional ByVal getDocLocalInfo As Boolean = False) As Boolean
           Try
               m_err.Reset()
               m_oFilters.Clear()
               m_oFilters.Add(CESENUM_DMDOCS_FILTER.kFilterDocIdGetDependDocs, docId)
               Return GetAll(getDocLocalInfo)
           Catch oEx As System.Runtime.InteropServices.COMException
               m_err.SetError(oEx)
           Catch oEx As Exception
               m_err.SetError(kCesErrDmDocsFnGetAll, oEx.Message)
           End Try
           Return False
       End Function
       ''获取依赖的文档列表
       Public Function GetAllDepend(ByVal docId As Integer, Optional ByVal getDocLocalInfo As Boolean = False) As Boolean
           Try
               m_err.Reset()
               m_oFilters.Clear()
               m_oFilters.Add(CESENUM_DMDOCS_FILTER.kFilterDocIdGetBeDependDocs, docId)
               Return GetAll(getDocLocalInfo)
           Catch oEx As System.Runtime.InteropServices.COMException
               m_err.SetError(oEx)
           Catch oEx As Exception
               m_err.SetError(kCesErrDmDocsFnGetAll, oEx.Message)
           End Try
           Return False
       End Function


       '获取根据id列表
       Public Function GetDocsByIds(ByVal ids As String) As Boolean
           ' Unlike the other loaders, this does not clear the collection or reset m_err, so found
           ' documents are added to any already held.
           Try
               Dim idList As New List(Of String)
               ' Every comma-separated piece must parse as an integer after trimming; an empty
               ' string splits into one empty piece, fails to parse and returns False.
               For Each sId As String In ids.Split(","c)
                   Dim iId As Integer
                   If Not Integer.TryParse(sId.Trim(), iId) Then
                       m_err.SetError("Invalid document id: " & sId)
                       Return False
                   End If
                   ' Only re-formatted integers go into the list, so " 5" becomes "5" and no other
                   ' text from ids reaches the SQL.
                   idList.Add(iId.ToString())
               Next

               ' The ids are put into the IN list directly as text, so the parameter list passed
               ' below is empty.
               Dim sSql As String = "select * from ES_V_DMDOC where DOC_ID in ( " & String.Join(",", idList) & ")"

               Dim oParams As cESParams = New cESParams
               oParams.Clear()
               Dim oRs As IESRecordset


               ' No CheckExecIsOk step follows here; the result is judged only by the recordset
               ' and by exceptions.
               oRs = m_oDba.ExecQuery(sSql, oParams)
               If oRs.eof Then
                   Return True
               End If
               Dim oT As DmDoc = Nothing
               While ((Not oRs.eof))
                   oT = New DmDoc(m_oConnState)
                   oT.SetPropFromRs(oRs)
                   Add(oT)
                   oRs.MoveNext()
               End While
               Return True
           Catch oEx As System.Runtime.InteropServices.COMException
               m_err.SetError(oEx)
           Catch ex As Exception
               m_err.SetError(ex.Message)
               Return False
           End Try
           Return False
       End Function


       '返回排序sql
       Private Function GetOrderBy() As String
           ' Settings are loaded fresh on each call for the logged-in user, so a change to column
           ' settings takes effect on the next query.
           Dim oColSettings As New DmColSettings(m_oConnState)
           '获取所有列
           oColSettings.GetAll(m_oConnState.loginInfo.userId)
           Dim oColSetting As DmColSetting

           Dim sql As String = ""

           For i As Integer = 0 To oColSettings.Count - 1
               oColSetting = oColSettings.Item(i)
               ' Sorting 1 means ascending and 2 descending; any other value leaves the column out
               ' of the order.
               If oColSetting.Sorting = 1 Then
                   ' AppItemToList adds each column's "key Asc"/"key Desc" term to sql with a
                   ' comma as the separator, keeping the settings' order as sort priority.
                   PubFunc.AppItemToList(oColSetting.ColKey & " Asc  ", sql, ",", False)
               ElseIf oColSetting.Sorting = 2 Then
                   PubFunc.AppItemToList(oColSetting.ColKey & " Desc ", sql, ",", False)
               End If
           Next

           ' Returns an empty string when no column is sorted, and callers then omit the order by
           ' clause.
           Return sql
       End Function

End Class
