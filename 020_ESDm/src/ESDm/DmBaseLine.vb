' Represents one baseline row in ES_DMBASELINE, a named snapshot of a document repository, and
' manages its lifecycle. GetOne or SetPropFromRs load the fields. CreateBaseLine takes the
' repositoryId, baseLineName and description set by the caller, allocates a new id, and copies the
' repository's current folders, document revisions, links and dependencies into the
' ES_DMBASELINE_* tables before committing. GetAllDocs reads back the documents at the revisions
' captured in the snapshot, and DownLoad writes each of them to a local folder. Failures are
' reported through m_err with a False or Nothing result, and a successful create or delete is
' logged after its commit.
Option Strict Off
Option Explicit On

Imports ESCommonClass.xlsAddInClass
Imports System.Runtime.InteropServices
Imports ESMessage.MSComctlLib
Imports System.Windows.Forms
Imports ESSystemDesign.OrgClass
Imports System.Diagnostics.Debug
Imports CLDBCommon
Imports CLDBCommon.CDBAUDRUN
Imports CLDBCommon.CadPlugin
Imports ESCore
Imports ESCore.ADODB
Imports CLDBCommon.cadHelper
Imports CLDBCommon.cadBomExport
Imports ESExtendFunctionClass.dxClass
Imports CLDBCommon.CadPlugin.ESCADFILEINFO
Imports ESCore.CESEnum
Imports System.Windows.Forms.ListBox
Imports CLDBCommon.CESEnum_DBCallType
Imports CLDBCommon.CUtility
Imports ESCore.CCocCreatorClass

Namespace ESDm

''' <summary>
''' Business object for a single baseline; it uses m_oDba, m_err, m_oConnState and DBPub inherited
''' from Bo and exposes the baseline id as its key.
''' </summary>
Public Class DmBaseLine
    'ES_DMBaseLine表的相关
    Inherits Bo
    Implements IBoHasKey

#Region "0.0、定义该业务对象用到的私有数据变量"
    ''' <summary>
    ''' Stays 0 until the object is loaded or CreateBaseLine succeeds; Delete(), GetAllDocs() and
    ''' DownLoad() with no id argument use this value.
    ''' </summary>
    Private ma_iBaseLineId As Integer = 0               'ES_DMBaseLine.BaseLineId
    Private ma_iRepositoryId As Integer = 0             'ES_DMBaseLine.RepositoryId
    Private ma_sBaseLineName As String = ""             'ES_DMBaseLine.BaseLineName
    ''' <summary>
    ''' The 1900-01-01 default marks a time not read from the database; CreateBaseLine lets the
    ''' database fill CREATE_TIME and does not update this field.
    ''' </summary>
    Private ma_dCreateTime As Date = #1/1/1900#         'ES_DMBaseLine.CreateTime
    Private ma_sDescription As String = ""              'ES_DMBaseLine.Description

#End Region

#Region "0.1.1、类构造和初始化函数"
    Public Sub New(ByVal conn As CESTypeConnState)
        Me.New(conn, "")
    End Sub
    Public Sub New(ByVal conn As CESTypeConnState, ByVal sDbUserName As String)
        MyBase.New(conn, sDbUserName)
    End Sub

    ''' <summary>
    ''' Overwrites all five fields at once; omitted arguments reset fields to their defaults, so
    ''' Init() with no arguments clears the object.
    ''' </summary>
    Public Sub Init(Optional ByVal baseLineId As Integer = 0, Optional ByVal repositoryId As Integer = 0, _
       Optional ByVal baseLineName As String = "", Optional ByVal createTime As Date = #1/1/1900#, _
       Optional ByVal description As String = "")
        ma_iBaseLineId = baseLineId
        ma_iRepositoryId = repositoryId
        ma_sBaseLineName = baseLineName
        ma_dCreateTime = createTime
        ma_sDescription = description

    End Sub
#End Region

#Region "0.1.2.1、IBoHasKey之实现--Key属性"

    ''' <summary>
    ''' The key is the baseline id, so it is 0 for an object that has not been loaded or created.
    ''' </summary>
    Public ReadOnly Property Key() As Object Implements IBoHasKey.Key
        Get
            Return ma_iBaseLineId
        End Get
    End Property
#End Region

#Region "0.1.3、基本属性："
    '-------------------------------------------------------------
    '基本属性方法
    '''<summary>
    '''基准ID
    '''<para>Integer</para>
    ''' </summary>
    Public ReadOnly Property baseLineId() As Integer
        Get
            ' Read-only because the id comes only from the database, through SetPropFromRs or a
            ' successful CreateBaseLine.
            baseLineId = ma_iBaseLineId
        End Get
    End Property
    '''<summary>
    '''文档库ID
    '''<para>Integer</para>
    ''' </summary>
    Public Property repositoryId() As Integer
        Get
            repositoryId = ma_iRepositoryId
        End Get
        Set(ByVal Value As Integer)
            ma_iRepositoryId = Value
        End Set
    End Property
    '''<summary>
    '''基准名称
    '''<para>String</para>
    ''' </summary>
    Public Property baseLineName() As String
        Get
            baseLineName = ma_sBaseLineName
        End Get
        Set(ByVal Value As String)
            ma_sBaseLineName = Value
        End Set
    End Property
    '''<summary>
    '''创建时间
    '''<para>Date</para>
    ''' </summary>
    Public ReadOnly Property createTime() As Date
        Get
            ' No setter: the creation time is only taken from a database row.
            createTime = ma_dCreateTime
        End Get
    End Property
    '''<summary>
    '''描述
    '''<para>String</para>
    ''' </summary>
    Public Property description() As String
        Get
            description = ma_sDescription
        End Get
        Set(ByVal Value As String)
            ma_sDescription = Value
        End Set
    End Property

    '---------------------------------------------------
#End Region

#Region "1.1、DmBaseLine.GetOne获取一个实例"
    '%----------------------------------------------------------------------------

    '%功能描述：根据基准id获取一个DmBaseLine

    '%输出参数：0  成功；非0：失败。

    '%         即：Err.Number和Err.Description

    '%输入参数：
    '           baseLineId:基准id
    '%----------------------------------------------------------------------------
    Public Function GetOne(ByVal baseLineId As Integer) As Boolean
        ' Returns True only when a row with the given id exists; on success every field is
        ' replaced from that row, otherwise the fields are left unchanged and m_err holds the
        ' reason.
        Try
            m_err.Reset()
            Dim rs As IESRecordset
            Dim params As cESParams
            params = New cESParams
            params.SetInt(0, "BASELINE_ID", baseLineId)

            rs = m_oDba.SelectTable("ES_DMBASELINE", "*", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then GetOne = False : Exit Function      '出错
            ' An empty result becomes the not-exists error, so callers can tell a missing baseline
            ' from a database failure by the error number.
            If rs.eof Then                                                        '必须非空
                m_err.SetError(kCesErrDmBaseLineNotExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1001"), baseLineId))
                GetOne = False
                Exit Function
            End If

            '记录到本对象的属性中
            Me.SetPropFromRs(rs)
            GetOne = True                                               '成功
            Exit Function
        Catch oEx As COMException
            m_err.SetError(oEx)
        Catch ex As Exception
            m_err.SetError(kCesErrDmBaseLineFnGetOne, ex.Message)
        End Try
        GetOne = False
    End Function

#End Region

#Region "1.1.2、DmBaseLine.SetPropFromRs从记录集中设置属性"

    '%----------------------------------------------------------------------------
    '%功能描述：从记录集属性中设置本对象的属性。
    '%输出参数：0  成功；非0：失败。
    '%         即：Err.Number和Err.Description
    '%输入参数：
    '           rs：基准记录集。
    '%----------------------------------------------------------------------------
    Public Sub SetPropFromRs(ByVal rs As IESRecordset)
        ' Reads the recordset's current row without moving it; GetOne and DmBaseLines.GetAll both
        ' call this inside their loops, and the column names must match ES_DMBASELINE.
        Init(rs.fieldsInt("BASELINE_ID"), rs.fieldsInt("REPOSITORY_ID"), _
        rs.fieldsText("BASELINE_NAME"), rs.fieldsDate("CREATE_TIME"), rs.fieldsText("DESCRIPTION"))
    End Sub

#End Region

#Region "2.1_1、CreateBaseLine新建一个DmBaseLine(用于修订批次动作处理)"
    '%----------------------------------------------------------------------------

    '%功能描述：新建一个DmBaseLine(用于修订批次动作处理)

    '%输出参数：0  成功；非0：失败。

    '%         即：Err.Number和Err.Description
    '%----------------------------------------------------------------------------
    Public Function CreateBaseLine() As Boolean
        ' Expects repositoryId, baseLineName and description to be set beforehand; the name is not
        ' checked for uniqueness here, CheckNameIsUnique does that separately.
        m_err.Reset()
        Try
            Dim baseLineId As Integer
            ' The new id is drawn before any insert and kept in a local; it is copied to
            ' ma_iBaseLineId only after the commit, so a failed create leaves the object's id
            ' unchanged.
            baseLineId = Me.DBPub.GetSysId(m_oDba, CESENUM_SYSID.kSysIdDmBaseLineId)
            Dim i As Integer = -1
            Dim params As cESParams
            params = New cESParams
            ' i counts parameter slots from 0, and each SetInt or SetText call takes the next
            ' index.
            i = i + 1
            params.SetInt(i, "BASELINE_ID", baseLineId)
            i = i + 1
            params.SetInt(i, "REPOSITORY_ID", Me.repositoryId)
            i = i + 1
            params.SetText(i, "BASELINE_NAME", Me.baseLineName)
            i = i + 1
            ' CREATE_TIME is given as the DBMS-specific current date-time function text chosen by
            ' DBMSType, so the database server's clock sets the time.
            params.SetText(i, "CREATE_TIME", Me.DBPub.SqlFuncDateTime(m_oDba.DBMSType), True)
            i = i + 1
            params.SetText(i, "DESCRIPTION", Me.description)

            If Not m_oDba.InsertTable("ES_DMBASELINE", params) Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                CreateBaseLine = False
                Exit Function
            End If

            '插入baseline_folder
            Dim params1 As cESParams
            ' params1 is shared by all four copy statements; each has two ? placeholders in the
            ' same order, new baseline id first and repository id second, so the parameter order
            ' must match that placeholder order.
            params1 = New cESParams
            i = -1
            i = i + 1
            params1.SetInt(i, "BASELINE_ID", baseLineId)
            i = i + 1
            params1.SetInt(i, "REPOSITORY_ID", Me.repositoryId)
            Dim sSql As String
            ' Copies every folder of the repository as it is now, prefixing each row with the new
            ' baseline id, so later folder changes do not alter the snapshot.
            sSql = "insert into ES_DMBASELINE_FOLDER(" & _
                Join(New String() {"BASELINE_ID", "FOLDER_ID", "FOLDER_NAME", "PARENT_FOLDER_ID", "PATH_ID", "PATH_NAME", "FOLDER_LEVEL"}, ",") & _
                ") select " & _
                Join(New String() {"?", "FOLDER_ID", "FOLDER_NAME", "PARENT_FOLDER_ID", "PATH_ID", "PATH_NAME", "FOLDER_LEVEL"}, ",") & _
                " from ES_V_DMFOLDER where REPOSITORY_ID = ?"

            If Not m_oDba.ExecSql(sSql, params1) Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                CreateBaseLine = False
                Exit Function
            End If
            'Insert baseline_docs

            sSql = "insert into ES_DMBASELINE_DOCS(" & _
                    Join(New String() {"BASELINE_ID", "DOC_ID", "REVISION"}, ",") & _
                    ") select " & _
                    Join(New String() {"?", "DOC_ID", "REVISION"}, ",") & _
                    " from ES_DMDOC where REPOSITORY_ID = ?"


            ' Records each document's current REVISION under the new id; for example, documents 11
            ' at revision 3 and 12 at revision 5 yield rows (id, 11, 3) and (id, 12, 5), which
            ' GetAllDocs later joins on both columns.
            If Not m_oDba.ExecSql(sSql, params1) Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                CreateBaseLine = False
                Exit Function
            End If

            '复制文档连接关系
            sSql = "insert into ES_DMBASELINE_DOC_LINK(" & _
                    Join(New String() {"BASELINE_ID", "DOC_ID", "LINKTO_DOC_ID", "LINKTO_REVISION"}, ",") & _
                    ") select " & _
                    Join(New String() {"?", "b.DOC_ID", "b.LINKTO_DOC_ID", "c.REVISION"}, ",") & _
                    " from ES_DMDOC a,ES_DMDOC_LINK b,ES_DMDOC c where a.REPOSITORY_ID = ? and b.DOC_ID = a.DOC_ID and c.DOC_ID = b.LINKTO_DOC_ID"

            ' Each link row stores the revision its target document has now, read by joining
            ' ES_DMDOC a second time as c on the link target; because of the inner join, a link
            ' whose target has no ES_DMDOC row is not copied.
            If Not m_oDba.ExecSql(sSql, params1) Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                CreateBaseLine = False
                Exit Function
            End If

            '复制文档依赖关系
            sSql = "insert into ES_DMBASELINE_DOC_DEPEND(" & _
                    Join(New String() {"BASELINE_ID", "DOC_ID", "DEPENDON_DOC_ID", "DEPENDON_REVISION"}, ",") & _
                    ") select " & _
                    Join(New String() {"?", "b.DOC_ID", "b.LINKTO_DOC_ID", "c.REVISION"}, ",") & _
                    " from ES_DMDOC a,ES_DMDOC_LINK b,ES_DMDOC c where a.REPOSITORY_ID = ? and b.DOC_ID = a.DOC_ID and c.DOC_ID = b.LINKTO_DOC_ID and b.DEPENDON = 1"

            ' The same join restricted to links flagged DEPENDON = 1, so every copied dependency
            ' also appears among the copied links.
            If Not m_oDba.ExecSql(sSql, params1) Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                CreateBaseLine = False
                Exit Function
            End If
            ' The commit is reached only after all five inserts succeed; any earlier failure
            ' returns False before it.
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString())
                CreateBaseLine = False
                Exit Function
            End If

            ma_iBaseLineId = baseLineId
            ' Logged after the commit, with this object's baseLineName and repositoryId in the log
            ' text.
            logDmBaseLineAction(baseLineId, CESENUM_DMLOG_OPTYPE.kDmLogOpAdd)
            CreateBaseLine = True
            Exit Function
        Catch oEx As COMException
            m_err.SetError(oEx)
        Catch ex As Exception
            m_err.SetError(20505, ex.Message)
        End Try
        Return False
    End Function

#End Region

#Region "3.1_4.1、GetAllDocs文档基准中获取所有DmDocs"
    '%----------------------------------------------------------------------------

    '%功能描述：GetAllDocs文档基准中获取所有DmDocs

    '%输出参数：DmDocs

    '%输入参数：baseline_id
    '%----------------------------------------------------------------------------
    Public Function GetAllDocs() As DmDocs
        ' Uses the loaded id; for an object not loaded or created this queries baseline 0.
        Return GetAllDocs(ma_iBaseLineId)
    End Function
    '%----------------------------------------------------------------------------

    '%功能描述：GetAllDocs文档基准中获取所有DmDocs

    '%输出参数：DmDocs

    '%输入参数：baseline_id
    '%----------------------------------------------------------------------------
    Public Function GetAllDocs(ByVal baseLineId As Integer) As DmDocs
        ' Returns Nothing both when the baseline has no documents and on error; m_err is not reset
        ' here, so callers such as DownLoad reset it first and check HasError to tell the two
        ' cases apart.
        Try
            Dim olDocs As DmDocs
            olDocs = New DmDocs(m_oConnState, "", True)
            Dim params As cESParams
            params = New cESParams
            params.SetInt(0, "BASELINE_ID", baseLineId)
            Dim rs As IESRecordset
            Dim sSql As String = ""
            ' Joining on both DOC_ID and REVISION returns the revisions captured when the baseline
            ' was created, not the documents' current revisions.
            sSql = "select a.* from ES_V_DMDOC_ALL a,ES_DMBASELINE_DOCS b where " & _
                "b.BASELINE_ID = ? and a.DOC_ID = b.DOC_ID and a.REVISION = b.REVISION"

            rs = m_oDba.ExecQuery(sSql, params)
            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString()) Then
                GetAllDocs = Nothing
                Exit Function
            End If
            If rs.eof Then
                GetAllDocs = Nothing
                Exit Function
            End If
            Dim olDoc As DmDoc
            olDoc = Nothing
            Do While Not rs.eof
                ' A new DmDoc is filled from the current row before the cursor advances.
                olDoc = New DmDoc(m_oConnState, "")
                olDoc.SetPropFromRs(rs)
                olDocs.Add(olDoc)
                rs.MoveNext()
            Loop
            GetAllDocs = olDocs
            Exit Function
        Catch oEx As COMException
            m_err.SetError(oEx)
        Catch ex As Exception
            m_err.SetError(kCesErrDmBaseLineFnGetAllDocs, ex.Message)
        End Try
        Return Nothing
    End Function

#End Region

#Region "5.1_6.1、删除一个DmBaseLine"
    '%----------------------------------------------------------------------------

    '%功能描述：删除一个DmBaseLine

    '%输出参数：0  成功；非0：失败。

    '%         即：Err.Number和Err.Description

    '%输入参数：baseLineId：基准Id
    '%----------------------------------------------------------------------------
    Public Function Delete() As Boolean
        ' Uses the loaded id, whose name and repository are already in the fields for the log
        ' entry.
        Return Delete(ma_iBaseLineId)
    End Function

    Public Function Delete(ByVal baseLineId As Integer) As Boolean

        m_err.Reset()
        ' Saved so the Finally block can restore the name and repository on every exit path,
        ' including success.
        Dim ownName As String = ma_sBaseLineName
        Dim ownRepositoryId As Integer = ma_iRepositoryId
        Try

            Dim params As cESParams
            params = New cESParams

            params.SetInt(0, "BASELINE_ID", baseLineId)
            ' For an id other than the loaded one, the name is read first so the delete log shows
            ' the right baseline. This object's baseLineName and repositoryId are set back at the end.
            If baseLineId <> ma_iBaseLineId Then
                Dim rs As IESRecordset
                rs = m_oDba.SelectTable("ES_DMBASELINE", "BASELINE_NAME,REPOSITORY_ID", params)
                If Not m_err.CheckExecIsOk(m_oDba) Then Delete = False : Exit Function
                If rs.eof Then
                    m_err.SetError(kCesErrDmBaseLineNotExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1001"), baseLineId))        '记录不存在
                    Delete = False
                    Exit Function
                End If
                baseLineName = rs.fieldsText("BASELINE_NAME")
                repositoryId = rs.fieldsInt("REPOSITORY_ID")
            End If
            ' The header row is removed first, then the four snapshot tables, all with the same
            ' BASELINE_ID parameter; each step stops at the first error, before the commit.
            m_oDba.DeleteTable("ES_DMBASELINE", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Delete = False : Exit Function
            m_oDba.DeleteTable("ES_DMBASELINE_FOLDER", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Delete = False : Exit Function
            m_oDba.DeleteTable("ES_DMBASELINE_DOCS", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Delete = False : Exit Function
            m_oDba.DeleteTable("ES_DMBASELINE_DOC_LINK", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Delete = False : Exit Function
            m_oDba.DeleteTable("ES_DMBASELINE_DOC_DEPEND", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Delete = False : Exit Function
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba)
                Delete = False
                Exit Function
            End If
            ' Logged before the Finally block restores the fields, so the entry carries the
            ' deleted baseline's name and repository.
            logDmBaseLineAction(baseLineId, CESENUM_DMLOG_OPTYPE.kDmLogOpDelete)
            Delete = True
            Exit Function
        Catch oEx As COMException
            m_err.SetError(oEx)
        Catch ex As Exception
            m_err.SetError(kCesErrDmBaseLineFnDelete, ex.Message)
        Finally
            ma_sBaseLineName = ownName
            ma_iRepositoryId = ownRepositoryId
        End Try
        Return False
    End Function

#End Region
    ''' <summary>
    ''' Any opType other than kDmLogOpAdd gets the delete wording; both texts are formatted with the
    ''' current baseLineName, and the log is saved against the baseline id and this object's
    ''' repositoryId.
    ''' </summary>
    Private Sub logDmBaseLineAction(ByVal baseLineId As Integer, ByVal opType As CESENUM_DMLOG_OPTYPE)
        Dim olLog As DmLog
        olLog = New DmLog(Me.m_oConnState, "")
        Dim sOperate As String = ""
        Dim sDescription As String = ""
        If opType = CESENUM_DMLOG_OPTYPE.kDmLogOpAdd Then
            sOperate = ResourceExternal.LoadResString("R1002")
            sDescription = m_err.GetErrMsg(ResourceExternal.LoadResString("R1003"), Me.baseLineName)
        Else
            sOperate = ResourceExternal.LoadResString("R1004")
            sDescription = m_err.GetErrMsg(ResourceExternal.LoadResString("R1005"), Me.baseLineName)
        End If
        olLog.SaveNewLog(sOperate, "", baseLineId, CESENUM_DMLOG_OBJTYPE.kObjIsBaseLine, opType, _
                        sDescription, Me.repositoryId, "", "", 0)
    End Sub
#Region "_7.1、DmBaseLine.CheckNameIsUnique检查基准的名称是否在文档库中唯一"
    '%----------------------------------------------------------------------------

    '%功能描述：检查基准的名称是否在文档库中唯一

    '%输出参数：0  成功；非0：失败。

    '%         即：Err.Number和Err.Description

    '%输入参数：baseLineName:基准名称。
    '%----------------------------------------------------------------------------
    Public Function CheckNameIsUnique(ByVal baseLineName As String) As Boolean
        ' Looks for another baseline in the same repository with the given name; the BASELINE_ID
        ' <> condition excludes this object's own row, so renaming a baseline to its current name
        ' passes, and for an object not yet created the excluded id is 0.
        m_err.Reset()
        Try
            Dim rs As IESRecordset
            Dim params As cESParams
            params = New cESParams
            Dim i As Integer = -1
            i = i + 1
            params.SetInt(i, "REPOSITORY_ID", Me.repositoryId)                           'REPOSITORY_ID
            i = i + 1
            params.SetInt(i, "BASELINE_ID", Me.baseLineId, False, "<>")                  'BASELINE_ID
            i = i + 1
            params.SetText(i, "BASELINE_NAME", baseLineName)                   'BASELINE_NAME

            rs = m_oDba.SelectTable("ES_DMBASELINE", "1", params)

            If Not m_err.CheckExecIsOk(m_oDba) Then CheckNameIsUnique = False : Exit Function    '出错
            ' Zero rows means unique; otherwise the name-exists error is set and False returned,
            ' the same result as a database error, so only m_err tells them apart.
            If rs.rowCount = 0 Then
                CheckNameIsUnique = True
            Else
                m_err.SetError(kCesErrDmBaseLineNameExists, _
                m_err.GetErrMsg(ResourceExternal.LoadResString("R1006"), baseLineName), ToString())
                CheckNameIsUnique = False
            End If
            Exit Function
        Catch oEx As COMException
            m_err.SetError(oEx)
        Catch ex As Exception
            m_err.SetError(20503, ex.Message)
        End Try
        Return False
    End Function

#End Region
#Region "_8.1、Downloads下载文档基线所涉及的所有文档到本地的某个文件夹中"
    '%----------------------------------------------------------------------------

    '%功能描述：Downloads下载文档基线所涉及的所有文档到本地的某个文件夹中

    '%输出参数：true 成功；False：失败。

    '%         即：Err.Number和Err.Description

    '%输入参数： 
    '             localFolder：文件保存到localFolder目录下
    '             baseLineId：文档基线ID

    '%----------------------------------------------------------------------------
    Public Function DownLoad(ByVal localFolder As String) As Boolean
        Return DownLoad(localFolder, ma_iBaseLineId)
    End Function
    Public Function DownLoad(ByVal localFolder As String, ByVal baseLineId As Integer) As Boolean
        ' Reset here is what lets the HasError check below detect a failure inside GetAllDocs.
        m_err.Reset()
        Try
            Dim doclist As DmDocs = GetAllDocs(baseLineId)
            ' GetAllDocs returns Nothing for both an empty and a failed query; only the failure
            ' sets an error, so an empty baseline ends as success.
            If m_err.HasError Then DownLoad = False : Exit Function
            If doclist Is Nothing Then DownLoad = True : Exit Function
            If doclist.Count = 0 Then DownLoad = True : Exit Function
            Dim oDoc As DmDoc = Nothing
            ' Each document revision from the snapshot is downloaded into the same localFolder
            ' through DmDoc.DownLoad.
            For i As Integer = 0 To doclist.Count - 1
                oDoc = doclist.Item(i)
                oDoc.DownLoad(localFolder, True)
            Next
            DownLoad = True
            Exit Function
        Catch oEx As COMException
            m_err.SetError(oEx)
        Catch ex As Exception
            m_err.SetError(kCesErrDmBaseLineFnDownLoad, ex.Message)
        End Try
        Return False
    End Function


#End Region
End Class
End Namespace
