' Manages one document record in a document store, from its database row, through its file on a
' remote file store reached through NfsWrapper, to its copy in a per-user local store. Add,
' CheckOut, CheckIn, CancelCheckOut, Rename, Delete and ChangeFolder each run in a fixed order:
' validate state against the database, move or copy the file, write rows through m_oDba, commit,
' then update the in-memory fields and write a log entry. Check-out links three places through one
' generated check-out key (kk): the server row, the local store and the in-memory object. Check-in
' compares the server copy of the key with the local copy. Errors are reported through m_err, and
' public methods return False rather than throw.
Option Strict Off
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports CLDBCommon
Imports System.Collections.Generic

Imports ESCore.DB
Imports ESCore.DB.File

''' <summary>
''' One document row plus its file, keyed by doc id through IBoHasKey; the shared database accessor
''' m_oDba, connection state m_oConnState, m_err and m_bExistsDb come from the base class Bo.
''' </summary>
Public Class DmDoc
    Inherits Bo
    Implements IBoHasKey

    ''' <summary>
    ''' Zero marks a document that has no database row yet: Init derives m_bExistsDb from it, and
    ''' InitVarBeforeAdd allocates a new id only while it is still zero.
    ''' </summary>
    Private m_iDocId As Integer = 0 '文档ID
    ''' <summary>
    ''' Starts at 1 for a fresh object, but the parameterised constructor and Init default it to 0;
    ''' the check-in and rename paths raise it by one after each committed version.
    ''' </summary>
    Private m_iRevision As Integer = 1 '文档版本号
    Private m_iRepositoryId As Integer = 0 '所属资料库ID
    Private m_iFolderId As Integer = 0 '所属目录ID
    Private m_sDocName As String = "" '文档名称
    Private m_sFilenameUser As String = "" '全名
    Private m_sRelativePhyPath As String = "" '实际存储位置
    Private m_sVersion As String = "" '文档版本
    Private m_iCaxDocType As Integer = 0 '文档类型
    Private m_iOperatorId As Integer = 0 '最后操作者Id
    Private m_sOperatorName As String = "" '最后操作者名称
    ''' <summary>
    ''' This fixed tick value is the unset date used by every date field and by InsertIntoDmDoc for
    ''' CHECKOUT_TIME.
    ''' </summary>
    Private m_dOperateTime As DateTime = New DateTime(599266080000000000) '最后操作时间
    ''' <summary>
    ''' The three size parts are stored in SIZE_G, SIZE_M and SIZE_B and are folded into
    ''' m_sFileSizeSpec only when Init runs.
    ''' </summary>
    Private m_iSizeG As Integer = 0 'G
    Private m_iSizeM As Integer = 0 'M
    Private m_iSizeKB As Integer = 0 'KB
    Private m_sCRC As String = "" '校验码
    Private m_iState As Integer = 0 '状态
    Private m_sExt As String = "" '扩展名
    Private m_iCheckoutById As Integer = 0 '签出的操作者Id
    Private m_sCheckoutByName As String = "" '签出的操作者名称
    Private m_dCheckoutTime As DateTime = New DateTime(599266080000000000) '签出时间
    Private m_iCreatorId As Integer = 0 '创建者Id
    Private m_sCreatorName As String = "" '创建者名称
    Private m_dCreateTime As DateTime = New DateTime(599266080000000000) '创建时间
    Private m_sPathId As String = "" '路径ID
    Private m_sPathName As String = "" '路径名称
    Private m_sFolderName As String = "" '文件夹名称
    Private m_sRepositoryName As String = "" '资料库名称
    ''' <summary>
    ''' File id of the history row; AddDmDocHistory allocates one when it is zero and reuses any
    ''' non-zero value.
    ''' </summary>
    Private m_iFileId As Integer = 0
    Private m_sDependOnDocs As String = "" '依赖文档：当作为参数输入由add函数使用
    Private m_sLocalPath As String = "" '磁盘路径：不为空时可供DmDocs.GetAllBeDepended使用
    Private m_sLocalCRC As String = "" 'CRC校验码：不为空时可供DmDocs.GetAllBeDepended使用
    Private m_sFileSizeSpec As String = "" '文件大小：显示使用
    Private m_sCheckOutComputerName As String = "" '签出时的计算机名称
    Private m_sCheckOutComputerIp As String = "" '签出时的计算机IP
    ''' <summary>
    ''' Created lazily by GetDocLocal and reused for every local-store call on this object.
    ''' </summary>
    Private m_oDocLocal As DmDocLocal
    ''' <summary>
    ''' Written to the server row by SetState and to the local store by DownLoad, so the two copies
    ''' of the key match after a check-out.
    ''' </summary>
    Private m_sCheckOut_kk As String '签出KK：不为空时，使用此KK签出；否则重新生成KK，并签出
    ''' <summary>
    ''' Filled from the local store by GetLocalInfo and compared with m_sCheckOut_kk before a
    ''' check-in is allowed.
    ''' </summary>
    Private m_sLocalCheckOut_kk As String 'local签出kk
    Private m_iLocalRevision As Integer

    ''' <summary>
    ''' 文档对象
    ''' </summary>
    ''' <param name="connState"></param>
    ''' <param name="otherDb">
    ''' <para>缺省值：主数据库</para>
    ''' </param>
    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        ' Leaves every field at its declared initializer, so revision stays 1 and the id stays 0
        ' until GetOne, SetPropFromRs or Init fills them.
        MyBase.New(connState, otherDb)
    End Sub

    ''' <summary>
    ''' DmDoc构造函数
    ''' </summary>
    ''' <param name="doc_id">文档ID</param>
    ''' <param name="revision">版本号</param>
    ''' <param name="repository_id">所属资料库ID</param>
    ''' <param name="folder_id">所属目录ID</param>
    ''' <param name="doc_name">文档名称</param>
    ''' <param name="filename_user">全名</param>
    ''' <param name="phyurl">实际存储位置</param>
    ''' <param name="version">版本</param>
    ''' <param name="caxdoctype">文档类型</param>
    ''' <param name="operator_id">最后操作者Id</param>
    ''' <param name="operator_name">最后操作者名称</param>
    ''' <param name="operate_time">最后操作时间</param>
    ''' <param name="size_g">G</param>
    ''' <param name="size_m">M</param>
    ''' <param name="size_kb">KB</param>
    ''' <param name="crc">校验码</param>
    ''' <param name="state">状态</param>
    ''' <param name="ext">扩展名</param>
    ''' <param name="checkout_by_id">签出者Id</param>
    ''' <param name="checkout_by_name">签出者名称</param>
    ''' <param name="checkout_time">签出时间</param>
    ''' <param name="creator_id">创建者Id</param>
    ''' <param name="creator_name">创建者名称</param>
    ''' <param name="create_time">创建时间</param>
    ''' <param name="path_id">路径ID</param>
    ''' <param name="path_name">路径名称</param>
    ''' <param name="folder_name">目录名称</param>
    ''' <param name="repository_name">资料库名称</param>
    ''' <param name="file_id">文件ID</param>
    ''' <remarks></remarks>
    Public Sub New(Optional ByVal doc_id As Integer = 0, Optional ByVal revision As Integer = 0, Optional ByVal repository_id As Integer = 0, Optional ByVal folder_id As Integer = 0,
                   Optional ByVal doc_name As String = "", Optional ByVal filename_user As String = "", Optional ByVal phyurl As String = "", Optional ByVal version As String = "",
                   Optional ByVal caxdoctype As Integer = 0, Optional ByVal operator_id As Integer = 0, Optional ByVal operator_name As String = "", Optional ByVal operate_time As DateTime = #1/1/1900#,
                   Optional ByVal size_g As Integer = 0, Optional ByVal size_m As Integer = 0, Optional ByVal size_kb As Integer = 0, Optional ByVal crc As String = "",
                   Optional ByVal state As Integer = 0, Optional ByVal ext As String = "",
                   Optional ByVal checkout_by_id As Integer = 0, Optional ByVal checkout_by_name As String = "", Optional ByVal checkout_time As DateTime = #1/1/1900#,
                   Optional ByVal creator_id As Integer = 0, Optional ByVal creator_name As String = "", Optional ByVal create_time As DateTime = #1/1/1900#,
                   Optional ByVal path_id As String = "", Optional ByVal path_name As String = "", Optional ByVal folder_name As String = "", Optional ByVal repository_name As String = "",
                   Optional ByVal file_id As Integer = 0)

        ' Passes empty strings for the check-out computer name, IP and key, so an object built
        ' this way has no check-out key until CheckOut or SetPropFromRs sets one.
        Init(doc_id, revision, repository_id, folder_id, doc_name, filename_user, phyurl, version,
                caxdoctype, operator_id, operator_name, operate_time, size_g, size_m, size_kb, crc, state, ext,
                checkout_by_id, checkout_by_name, checkout_time, creator_id, creator_name, create_time,
                path_id, path_name, folder_name, repository_name, file_id, "", "", "")
    End Sub
    ''' <summary>
    ''' Central assignment point for every persisted field; both the constructor and SetPropFromRs
    ''' go through here, so a field added to the table needs a parameter here and a mapping in
    ''' SetPropFromRs.
    ''' </summary>
    Public Sub Init(Optional ByVal doc_id As Integer = 0, Optional ByVal revision As Integer = 0, Optional ByVal repository_id As Integer = 0, Optional ByVal folder_id As Integer = 0,
                                      Optional ByVal doc_name As String = "", Optional ByVal filename_user As String = "", Optional ByVal phyurl As String = "", Optional ByVal version As String = "",
                                      Optional ByVal caxdoctype As Integer = 0, Optional ByVal operator_id As Integer = 0, Optional ByVal operator_name As String = "", Optional ByVal operate_time As DateTime = #1/1/1900#,
                                      Optional ByVal size_g As Integer = 0, Optional ByVal size_m As Integer = 0, Optional ByVal size_kb As Integer = 0, Optional ByVal crc As String = "",
                                      Optional ByVal state As Integer = 0, Optional ByVal ext As String = "",
                                      Optional ByVal checkout_by_id As Integer = 0, Optional ByVal checkout_by_name As String = "", Optional ByVal checkout_time As DateTime = #1/1/1900#,
                                      Optional ByVal creator_id As Integer = 0, Optional ByVal creator_name As String = "", Optional ByVal create_time As DateTime = #1/1/1900#,
                                      Optional ByVal path_id As String = "", Optional ByVal path_name As String = "", Optional ByVal folder_name As String = "", Optional ByVal repository_name As String = "",
                                      Optional ByVal file_id As Integer = 0,
                                      Optional checkOut_computer_name As String = "",
                                      Optional checkOut_computer_id As String = "",
                                      Optional checkout_kk As String = "")

        m_iDocId = doc_id
        m_iRevision = revision
        m_iRepositoryId = repository_id
        m_iFolderId = folder_id
        m_sDocName = doc_name
        m_sFilenameUser = filename_user
        m_sRelativePhyPath = phyurl
        m_sVersion = version
        m_iCaxDocType = caxdoctype
        m_iOperatorId = operator_id
        m_sOperatorName = operator_name
        m_dOperateTime = operate_time
        m_iSizeG = size_g
        m_iSizeM = size_m
        m_iSizeKB = size_kb
        m_sCRC = crc
        m_iState = state
        m_sExt = ext
        m_iCheckoutById = checkout_by_id
        m_sCheckoutByName = checkout_by_name
        m_dCheckoutTime = checkout_time
        m_iCreatorId = creator_id
        m_sCreatorName = creator_name
        m_dCreateTime = create_time
        m_sPathId = path_id
        m_sPathName = path_name
        m_sFolderName = folder_name
        m_sRepositoryName = repository_name
        m_iFileId = file_id
        ' Dependency list and local path and CRC are always cleared, so reloading a row discards
        ' any local info fetched earlier; call GetLocalInfo again after Init.
        m_sDependOnDocs = ""
        m_sLocalPath = ""
        m_sLocalCRC = ""
        m_sCheckOutComputerName = checkOut_computer_name
        m_sCheckOutComputerIp = checkOut_computer_id
        m_sCheckOut_kk = checkout_kk
        ' An object built with a non-zero id is treated as already stored, which changes
        ' CheckFileUserNameIsUnique to exclude its own row.
        m_bExistsDb = Not (m_iDocId = 0)
        ' Computed once here; changing sizeG, sizeM or sizeKB later does not refresh fileSizeSpec
        ' until Init runs again.
        m_sFileSizeSpec = PubFunc.GetFileSizeSpec(m_iSizeG, m_iSizeM, m_iSizeKB)
    End Sub

#Region "属性"
    ''' <summary>
    ''' Returns the doc id boxed as Object so collections keyed through IBoHasKey can look the
    ''' document up by id.
    ''' </summary>
    ReadOnly Property Key() As Object Implements IBoHasKey.Key
        Get
            Return m_iDocId
        End Get
    End Property

    '文件大小
    Public ReadOnly Property fileSizeSpec() As String
        Get
            ' Reflects the sizes as of the last Init call, not the current size properties.
            Return m_sFileSizeSpec
        End Get
    End Property

    '文档ID
    Public Property docId() As Integer
        Get
            Return m_iDocId
        End Get
        Set(ByVal value As Integer)
            m_iDocId = value
        End Set
    End Property

    '版本号
    Public Property revision() As Integer
        Get
            Return m_iRevision
        End Get
        Set(ByVal value As Integer)
            m_iRevision = value
        End Set
    End Property

    '所属资料库ID
    Public Property repositoryId() As Integer
        Get
            Return m_iRepositoryId
        End Get
        Set(ByVal value As Integer)
            m_iRepositoryId = value
        End Set
    End Property

    '所属目录ID
    Public Property folderId() As Integer
        Get
            Return m_iFolderId
        End Get
        Set(ByVal value As Integer)
            m_iFolderId = value
        End Set
    End Property

    '文档名称
    Public Property docName() As String
        Get
            Return m_sDocName
        End Get
        Set(ByVal value As String)
            m_sDocName = value
        End Set
    End Property

    '全名
    Public Property filenameUser() As String
        Get
            Return m_sFilenameUser
        End Get
        Set(ByVal value As String)
            m_sFilenameUser = value
        End Set
    End Property

    '实际存储位置
    Public Property phyurl() As String
        Get
            ' Path relative to the repository root on the file store, built by MakeRelativeUrl; it
            ' is not a local disk path.
            Return m_sRelativePhyPath
        End Get
        Set(ByVal value As String)
            m_sRelativePhyPath = value
        End Set
    End Property

    '版本
    Public Property version() As String
        Get
            Return m_sVersion
        End Get
        Set(ByVal value As String)
            m_sVersion = value
        End Set
    End Property

    'CRC码
    Public Property crc() As String
        Get
            Return m_sCRC
        End Get
        Set(ByVal value As String)
            m_sCRC = value
        End Set
    End Property

    '状态
    Public Property state() As Integer
        Get
            Return m_iState
        End Get
        Set(ByVal value As Integer)
            m_iState = value
        End Set
    End Property

    '文档类型
    Public Property caxDocType() As Integer
        Get
            Return m_iCaxDocType
        End Get
        Set(ByVal value As Integer)
            m_iCaxDocType = value
        End Set
    End Property

    '扩展名
    Public Property ext() As String
        Get
            Return m_sExt
        End Get
        Set(ByVal value As String)
            m_sExt = value
        End Set
    End Property

    '签出者ID
    Public Property checkoutById() As Integer
        Get
            Return m_iCheckoutById
        End Get
        Set(ByVal value As Integer)
            m_iCheckoutById = value
        End Set
    End Property

    '签出者名称
    Public Property checkoutByName() As String
        Get
            Return m_sCheckoutByName
        End Get
        Set(ByVal value As String)
            m_sCheckoutByName = value
        End Set
    End Property

    '签出时间
    Public Property checkoutTime() As DateTime
        Get
            Return m_dCheckoutTime
        End Get
        Set(ByVal value As DateTime)
            m_dCheckoutTime = value
        End Set
    End Property

    '创建者ID
    Public Property creatorId() As Integer
        Get
            Return m_iCreatorId
        End Get
        Set(ByVal value As Integer)
            m_iCreatorId = value
        End Set
    End Property

    '创建者名称
    Public Property creatorName() As String
        Get
            Return m_sCreatorName
        End Get
        Set(ByVal value As String)
            m_sCreatorName = value
        End Set
    End Property

    '创建时间
    Public Property createTime() As DateTime
        Get
            Return m_dCreateTime
        End Get
        Set(ByVal value As DateTime)
            m_dCreateTime = value
        End Set
    End Property

    '最后操作者Id
    Public Property lastOperatorId() As Integer
        Get
            Return m_iOperatorId
        End Get
        Set(ByVal value As Integer)
            m_iOperatorId = value
        End Set
    End Property

    '最后操作者名称
    Public Property lastOperatorName() As String
        Get
            Return m_sOperatorName
        End Get
        Set(ByVal value As String)
            m_sOperatorName = value
        End Set
    End Property

    '最后操作时间
    Public Property lastOperateTime() As DateTime
        Get
            Return m_dOperateTime
        End Get
        Set(ByVal value As DateTime)
            m_dOperateTime = value
        End Set
    End Property

    'G
    Public Property sizeG() As Integer
        Get
            ' Setting a size part here does not update fileSizeSpec; CheckIn and UpdateDmDoc write
            ' these fields to SIZE_G, SIZE_M and SIZE_B.
            Return m_iSizeG
        End Get
        Set(ByVal value As Integer)
            m_iSizeG = value
        End Set
    End Property

    'M
    Public Property sizeM() As Integer
        Get
            Return m_iSizeM
        End Get
        Set(ByVal value As Integer)
            m_iSizeM = value
        End Set
    End Property

    'KB
    Public Property sizeKB() As Integer
        Get
            Return m_iSizeKB
        End Get
        Set(ByVal value As Integer)
            m_iSizeKB = value
        End Set
    End Property

    '路径ID
    Public Property pathId() As String
        Get
            Return m_sPathId
        End Get
        Set(ByVal value As String)
            m_sPathId = value
        End Set
    End Property

    '路径名称
    Public Property pathName() As String
        Get
            Return m_sPathName
        End Get
        Set(ByVal value As String)
            m_sPathName = value
        End Set
    End Property

    '目录名称
    Public Property folderName() As String
        Get
            Return m_sFolderName
        End Get
        Set(ByVal value As String)
            m_sFolderName = value
        End Set
    End Property

    '资料库名称
    Public Property repositoryName() As String
        Get
            Return m_sRepositoryName
        End Get
        Set(ByVal value As String)
            m_sRepositoryName = value
        End Set
    End Property

    '文件ID
    Public Property fileId() As Integer
        Get
            Return m_iFileId
        End Get
        Set(ByVal value As Integer)
            m_iFileId = value
        End Set
    End Property

    '磁盘路径
    Public Property localPath() As String
        Get
            Return m_sLocalPath
        End Get
        Set(ByVal value As String)
            m_sLocalPath = value
        End Set
    End Property

    'CRC校验码
    Public Property localCRC() As String
        Get
            Return m_sLocalCRC
        End Get
        Set(ByVal value As String)
            m_sLocalCRC = value
        End Set
    End Property

    Public Property CheckOutComputerName() As String
        Get
            Return m_sCheckOutComputerName
        End Get
        Set(ByVal value As String)
            m_sCheckOutComputerName = value
        End Set
    End Property

    Public Property CheckOutComputerIp() As String
        Get
            Return m_sCheckOutComputerIp
        End Get
        Set(ByVal value As String)
            m_sCheckOutComputerIp = value
        End Set
    End Property

    'CheckOutKk
    Public Property CheckOut_kk() As String
        Get
            ' Setting this before CheckOut has no effect, because CheckOut always generates a
            ' fresh key first.
            Return m_sCheckOut_kk
        End Get
        Set(ByVal value As String)
            m_sCheckOut_kk = value
        End Set
    End Property
    'local CheckOutKk
    Public Property LocalCheckOut_kk() As String
        Get
            ' Normally filled by GetLocalInfo; a mismatch with CheckOut_kk makes a check-in fail.
            Return m_sLocalCheckOut_kk
        End Get
        Set(ByVal value As String)
            m_sLocalCheckOut_kk = value
        End Set
    End Property

    'local revision 本地库
    Public Property LocalRevision() As Integer
        Get
            ' Revision recorded in the local store for this document, filled by GetLocalInfo.
            Return m_iLocalRevision
        End Get
        Set(ByVal value As Integer)
            m_iLocalRevision = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Connects the database through the base class first, then the shared file-store wrapper; a
    ''' failed file-store connect still returns True when m_err.CheckExecIsOk judges the wrapper's
    ''' state acceptable.
    ''' </summary>
    Public Overrides Function Connect(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "") As Boolean
        If Not MyBase.Connect(connState, otherDb) Then
            Return False
        End If

        ' NfsWrapper.Instance() is shared by every document, so this connect affects all later
        ' file operations.
        Dim nfsWp As NfsWrapper = NfsWrapper.Instance()
        If Not nfsWp.Connect(connState) Then
            If Not m_err.CheckExecIsOk(nfsWp) Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Loads the full row for docId from the ES_V_DMDOC view, which also carries joined names such
    ''' as path, folder and repository, and optionally the local-store info for the loaded revision.
    ''' </summary>
    Public Function GetOne(ByVal docId As Integer, Optional ByVal getDocLocalInfo As Boolean = False) As Boolean
        Try
            m_err.Reset()

            Dim params As New cESParams()
            params.SetInt(0, "DOC_ID", docId)

            Dim rs As IESRecordset
            ' SelectTable builds a DOC_ID equality filter from params and returns every view
            ' column for SetPropFromRs.
            rs = m_oDba.SelectTable("ES_V_DMDOC", "*", params)
            If Not m_err.CheckExecIsOk(m_oDba, ToString) Then
                Return False
            End If

            ' An empty result is reported as a not-found error, with the requested id inserted
            ' into the message.
            If rs.eof = True Then
                m_err.SetError(CESErr.kNotFoundDocInDb, m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1007), docId))
                Return False
            End If

            ' Overwrites every field through Init, including the revision used by the optional
            ' local lookup below.
            SetPropFromRs(rs)

            ' The local lookup runs only after the row is loaded, because it is keyed by the
            ' freshly read doc id and revision.
            If getDocLocalInfo AndAlso Not GetLocalInfo() Then
                Return False
            End If

            Return True
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(kCesErrDmDocFnGetOne, excp.Message)
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Maps view columns onto Init by name; SIZE_B feeds the KB part, and the three CHECKOUT_*
    ''' columns restore the server-side check-out key and computer.
    ''' </summary>
    Public Sub SetPropFromRs(ByVal rs As IESRecordset)
        ' The argument order must match Init's parameter list exactly, because every argument is
        ' positional.
        Init(rs.fieldsInt("DOC_ID"), rs.fieldsInt("REVISION"), rs.fieldsInt("REPOSITORY_ID"), rs.fieldsInt("FOLDER_ID"), _
               rs.fieldsText("DOC_NAME"), rs.fieldsText("FILENAME_USER"), rs.fieldsText("PHYURL"), rs.fieldsText("VERSION"), _
                rs.fieldsInt("CAXDOCTYPE"), rs.fieldsInt("OPERATOR_ID"), rs.fieldsText("OPERATOR_NAME"), rs.fieldsDate("OPERATE_TIME"), _
                rs.fieldsInt("SIZE_G"), rs.fieldsInt("SIZE_M"), rs.fieldsInt("SIZE_B"), rs.fieldsText("CRC"), rs.fieldsInt("STATE"), rs.fieldsText("EXT"), _
                rs.fieldsInt("CHECKOUT_BY_ID"), rs.fieldsText("CHECKOUT_BY_NAME"), rs.fieldsDate("CHECKOUT_TIME"), rs.fieldsInt("CREATOR_ID"), rs.fieldsText("CREATOR_NAME"), rs.fieldsDate("CREATE_TIME"), _
                rs.fieldsText("PATH_ID"), rs.fieldsText("PATH_NAME"), rs.fieldsText("FOLDER_NAME"), rs.fieldsText("REPOSITORY_NAME"), rs.fieldsInt("FILE_ID"), _
                rs.fieldsText("CHECKOUT_COMPUTER_NAME"), rs.fieldsText("CHECKOUT_COMPUTER_IP"), rs.fieldsText("CHECKOUT_KK"))

    End Sub

    ''' <summary>
    ''' 检查文件全名是否唯一
    ''' </summary>
    ''' <param name="fileUserName"></param>
    ''' <returns>返回是否不存在同名文件</returns>
    Public Function CheckFileUserNameIsUnique(Optional ByVal fileUserName As String = "") As Boolean
        ' Returns True only when no other row in the same folder has the file name, and False on a
        ' clash or on a query error; a clash also sets a kFileExists error with the name in it.
        Try
            Dim params As New cESParams()
            Dim idx As Integer = -1
            Dim oluFileName As String
            ' An empty argument falls back to the object's own file name, so the check can run
            ' before or after the name is assigned.
            If fileUserName = "" Then
                oluFileName = m_sFilenameUser
            Else
                oluFileName = fileUserName
            End If

            Dim sql As String
            Dim rs As IESRecordset = Nothing

            ' Parameters are added in the same order as the placeholders: file name, folder id,
            ' then doc id when that is needed.
            sql = "select 1 from ES_DMDOC where FILENAME_USER= ?"
            idx += 1 : params.SetText(idx, "FILENAME_USER", oluFileName)

            sql += " and FOLDER_ID= ?"
            idx += 1 : params.SetInt(idx, "FOLDER_ID", m_iFolderId)

            ' A new document compares against every row in the folder; a stored one leaves out its
            ' own DOC_ID so it does not clash with itself.
            If Not m_bExistsDb Then
                rs = m_oDba.ExecQuery(sql, params)
            Else
                sql += " and DOC_ID<> ? "
                idx += 1 : params.SetInt(idx, "DOC_ID", m_iDocId)
                rs = m_oDba.ExecQuery(sql, params)
            End If
            If Not m_err.CheckExecIsOk(m_oDba) Then
                Return False
            End If

            ' Any returned row counts as a clash; the selected constant 1 is never read.
            If rs.rowCount = 0 Then
                Return True
            End If

            m_err.SetError(CESErr.kFileExists, m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1008), oluFileName), ToString())
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(CESErr.kVersionUpExp, excp.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' 添加文档
    ''' </summary>
    ''' <param name="localPath">本地文件全路径</param>
    ''' <param name="keepCheckedOut">加入文档的时候是否保持签出状态(注意文档数据库中是否仍需要保持签出状态)</param>
    ''' <returns></returns>
    Public Function Add(ByVal localPath As String, _
                        Optional ByVal keepCheckedOut As Boolean = False, _
                        Optional ByVal CheckOutPath As String = "", _
                        Optional ByVal dependOnDocs As String = "", _
                        Optional rcId As String = "", _
                        Optional ByVal rtId As String = "", _
                        Optional ByVal docMatch As CesEnum_DocMatch = CesEnum_DocMatch.EveryDocHasOneRc) As Boolean
        ' Order matters: the file is uploaded before the row insert so PHYURL is known, and links,
        ' dependencies and the commit follow in the same transaction; log and optional check-out
        ' come after the commit.
        Try
            m_err.Reset()

            ' Replaces the shared accessor with a new one, and every following write in this
            ' method goes through it.
            m_oDba = NewDBAForRPC()

            ' Assigns the id, revision 1, creator and operator before the upload, because the
            ' stored file name embeds the id and revision.
            If Not InitVarBeforeAdd() Then
                Return False
            End If

            ' UploadFile writes the generated relative path back into m_sRelativePhyPath, which
            ' InsertIntoDmDoc then stores as PHYURL.
            If Not UploadFile(m_iRepositoryId, localPath, m_iDocId, m_iRevision, m_sFilenameUser, m_sRelativePhyPath) Then
                Return False
            End If

            If Not InsertIntoDmDoc() Then
                Return False
            End If

            ' SaveCaxFormLink records m_iRevision+1 for per-revision RCs, so it is lowered by one
            ' for the call and the new document's revision is recorded.
            m_iRevision -= 1
            ' Worked case: after InitVarBeforeAdd the revision is 1; it is briefly 0, so an
            ' EveryRevisionHasOneRc link is stored with REVISION 0+1 = 1 and the field returns to
            ' 1. An empty rcId skips the link entirely.
            Dim rcOk As Boolean = String.IsNullOrEmpty(rcId) OrElse SaveCaxFormLink(m_oDba, rcId, rtId, docMatch)
            m_iRevision += 1
            If Not rcOk Then
                Return False
            End If

            If Not SaveDependonDocs(dependOnDocs, m_oDba) Then
                Return False
            End If

            ' Nothing is written permanently before this point; on failure the uploaded file stays
            ' on the file store under its generated path.
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba)
                Return False
            End If


            ' Logging runs after the commit, so a logging problem cannot undo the insert.
            NewLogAdd()

            ' The check-out's own result is ignored, so Add reports success even if keeping the
            ' document checked out fails.
            If (keepCheckedOut) Then CheckOut(CheckOutPath)

            Return True
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(CESErr.kAddDocExp, excp.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Downloads the current revision into localFolder, either under the document's path name or,
    ''' with saveAs, straight into the folder, then records the copy in the local store.
    ''' </summary>
    Public Function DownLoad(ByVal localFolder As String, Optional ByVal IsReadOnly As Boolean = False, Optional ByVal saveAs As Boolean = False) As Boolean
        Try
            m_err.Reset()

            Dim folderpath As String = localFolder
            ' Ensures a trailing backslash before the document's path name is appended.
            PubFunc.AppendPathSplitChar(folderpath, "\")

            ' saveAs skips the repository sub-path, so the file lands directly in the chosen
            ' folder.
            If Not saveAs Then
                folderpath += m_sPathName
            End If

            Dim fileName As String
            ' PubFunc.RealFileName works out the on-disk name from the document type, folder and
            ' user file name; that name is used for both the download and the local-store record.
            fileName = PubFunc.RealFileName(m_iCaxDocType, folderpath, m_sFilenameUser)


            ' Set before the download so later steps, such as the read-only flag and the
            ' local-store record, use the same path.
            m_sLocalPath = folderpath & "\" & fileName
            If Not DownloadFile(m_iRepositoryId, folderpath, fileName, m_sRelativePhyPath) Then
                Return False
            End If

            ' Used for dependent documents during CheckOut, so only the checked-out document stays
            ' writable.
            If IsReadOnly Then
                Dim fi As New FileInfo(m_sLocalPath)
                If fi.Exists Then
                    fi.IsReadOnly = True
                End If
            End If

            ' Records doc id, revision, user, path, server CRC and check-out key; CheckIn later
            ' compares this stored key with the server's.
            If Not GetDocLocal().Add(m_iDocId, m_iRevision, m_oConnState.loginInfo.userId, m_sLocalPath, m_sCRC, m_sCheckOut_kk) Then
                m_err.CheckExecIsOk(GetDocLocal())
                Return False
            End If

            ' After a successful download the local file is assumed to match the server copy, so
            ' the local CRC takes the server value.
            m_sLocalCRC = m_sCRC

            Return True
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(CESErr.kDwonDocExp, excp.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Requires the document not to be checked out, generates a new check-out key, downloads the
    ''' file, marks the row checked out, then downloads every document it depends on read-only.
    ''' </summary>
    Public Function CheckOut(ByVal localFolder As String) As Boolean
        Try
            m_err.Reset()
            ' In check-out mode this also refreshes revision, state and checkout holder from the
            ' database, so the download below uses the stored revision.
            If Not CanCheckOutOrCancel(m_iDocId) Then
                Return False
            End If

            ' 首先生成一个唯一码
            m_sCheckOut_kk = PubFunc.GetRandDocCheckOut()
            ' Computer name and IP must be set before DownLoad and SetState, which write them with
            ' the key to the local and server records.
            m_sCheckOutComputerName = m_oConnState.clientInfo.computerName
            m_sCheckOutComputerIp = m_oConnState.clientInfo.ip
            ' The download runs before the state change, so a failed download leaves the server
            ' row not checked out.
            If Not DownLoad(localFolder) Then
                Return False
            End If

            ' SetState commits on its own, separately from any other transaction.
            If Not SetState(m_iDocId, CESENUM_DMDOC_STATE.kDmDocStateCheckedout) Then
                Return False
            End If

            ' Mirrors the server change in memory: current user, current time, checked-out state.
            SetCheckOutProp()

            NewLogCheckOut()

            '获取被依赖文档信息，把被依赖文档也下载到本地
            Dim dmDocs As New DmDocs(m_oConnState)
            ' GetAllBeDepended fills dmDocs.List with the documents this one depends on.
            If Not dmDocs.GetAllBeDepended(m_iDocId) Then
                m_err.CheckExecIsOk(dmDocs)
                Return False
            End If

            ' Each dependent download failure is recorded in m_err but does not stop the loop or
            ' change the True result.
            For Each oDoc As DmDoc In dmDocs.List
                If Not oDoc.DownLoad(localFolder, True) Then
                    m_err.CheckExecIsOk(oDoc)
                    ' 不回滚
                End If
            Next

            Return True
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(CESErr.kCheckoutExp, excp.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns the document to read-only and clears the server-side check-out holder, key and
    ''' computer through SetState.
    ''' </summary>
    Public Function CancelCheckOut() As Boolean
        Try
            m_err.Reset()

            ' Cancel mode only requires the stored state to be checked out.
            If Not CanCheckOutOrCancel(m_iDocId, True) Then
                Return False
            End If

            ' Clears CHECKOUT_BY_ID, name, time, key, computer name and IP on the server row and
            ' commits.
            If Not SetState(m_iDocId, CESENUM_DMDOC_STATE.kDmDocStateReadonly) Then
                Return False
            End If

            SetCheckOutProp(True)

            NewLogCancelCheckout()

            Return True
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(CESErr.kCancelCheckoutExp, excp.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Uploads the local file as revision+1, records history, bumps REVISION in one transaction,
    ''' and deletes the previous server file only after the commit succeeds.
    ''' </summary>
    Public Function CheckIn(ByVal localPath As String, ByVal keepCheckedOut As Boolean, _
                            Optional ByVal desc As String = "", _
                            Optional ByVal rcId As String = "", Optional ByVal rtId As String = "", _
                            Optional ByVal docMatch As CesEnum_DocMatch = CesEnum_DocMatch.EveryDocHasOneRc) As Boolean
        Try
            m_err.Reset()

            ' A new accessor is used for the history insert, row update, form link and commit.
            m_oDba = NewDBAForRPC()

            ' Check-in mode needs state checked out, the current user as holder, and matching
            ' server and local check-out keys; it also reloads m_iRevision from the database.
            If Not CanCheckOutOrCancel(m_iDocId, False, True) Then
                Return False
            End If

            ' Archives the current revision before the upload, inside the same transaction as the
            ' row update.
            If Not AddHistory(m_oDba) Then
                Return False
            End If

            Dim oldPath As String, newPath As String
            Dim fileDir As String, fileName As String
            ' Kept so the superseded server file can be deleted once the new revision is
            ' committed.
            oldPath = m_sRelativePhyPath
            newPath = ""

            '获取本地文件的文件名
            fileDir = localPath.Substring(0, localPath.LastIndexOf("\"))
            ' Only the folder of localPath is used, and the file name is recomputed; a path
            ' without a backslash makes Substring throw, and the exception is caught below.
            ' Example: revision 3 uploads as revision 4, and newPath receives the generated
            ' relative path.
            fileName = PubFunc.RealFileName(m_iCaxDocType, fileDir, m_sFilenameUser)

            '上传版本文件到服务器上
            If Not UploadFile(m_iRepositoryId, fileDir + "\" + fileName, m_iDocId, m_iRevision + 1, fileName, newPath) Then
                Return False
            End If

            Dim g As Int64 = 0, m As Int64 = 0, kb As Int64 = 0
            ' Size fields change only when the local file size can be read; otherwise the previous
            ' sizes are written back.
            If PubFunc.GetFileSpace(fileDir + "\" + fileName, g, m, kb) Then
                m_iSizeG = CInt(g)
                m_iSizeM = CInt(m)
                m_iSizeKB = CInt(kb)
            End If

            '如果不是保持签出状态，则把本地文件设置为只读
            If Not keepCheckedOut Then
                ' Making the file read-only is best effort, and any exception is swallowed so it
                ' cannot block the check-in.
                Try
                    Dim fi As New FileInfo(fileDir + "\" + fileName)
                    If fi.Exists Then
                        fi.IsReadOnly = True
                    End If
                Catch ex As Exception
                End Try
            End If

            '更新数据表
            If Not UpdateDmDoc(m_oDba, newPath, keepCheckedOut) Then
                Return False
            End If

            '更新CAX表单-文档连接表
            If Not String.IsNullOrEmpty(rcId) AndAlso Not SaveCaxFormLink(m_oDba, rcId, rtId, docMatch) Then
                ' With EveryRevisionHasOneRc the link is stored under m_iRevision+1, the same
                ' revision the update above writes.
                Return False
            End If

            '提交事务
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba)
                Return False
            End If

            '提交事务后，更新当前文档对象
            If Not keepCheckedOut Then
                ' In-memory fields are changed only after the commit, so a failed check-in leaves
                ' the object describing the old state.
                SetCheckOutProp(True)
            End If
            ' Raises the in-memory revision to match the database REVISION+1, and points PHYURL at
            ' the new file.
            SetPropAfterVersionUp(newPath)

            '删除oldPath保存的file
            DeleteFile(m_iRepositoryId, oldPath)

            ' Logged after SetPropAfterVersionUp, so the entry carries the new version number.
            NewLogCheckIn(desc)

            Return True
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(CESErr.kCheckInExp, excp.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Decides from the repository settings whether the current revision is archived, then copies
    ''' its file under history and inserts the history row through dba.
    ''' </summary>
    Friend Function AddHistory(ByVal dba As IDBAccessor) As Boolean
        '检查是否需要添加到历史库
        Dim oRepo As New DmRepository(m_oConnState)
        ' Reads historyPart and historyRecords for this document's repository; a failed lookup
        ' stops the whole operation.
        If Not oRepo.GetOne(repositoryId) Then
            Return False
        End If

        ' With historyPart zero, every revision is archived and no pruning happens.
        If oRepo.historyPart <> 0 Then
            ' Prunes older unpinned history down to historyRecords-1 so the entry added below
            ' stays within the limit; for example, a limit of 3 keeps the 2 newest before adding
            ' one.
            If oRepo.historyPart <> 0 Then ClearInvalidDmHistory(dba, oRepo.historyRecords - 1)

            ' With a limit of zero, a revision is archived only if a baseline references it;
            ' otherwise True is returned with nothing archived.
            If oRepo.historyRecords = 0 Then
                Dim rs As IESRecordset
                Dim sql As String
                Dim params As cESParams

                sql = "select 1 from ES_DMBASELINE_DOCS where DOC_ID=? and REVISION=?"
                params = New cESParams
                params.SetInt(0, "DOC_ID", docId)
                params.SetInt(1, "REVISION", revision)

                rs = dba.ExecQuery(sql, params)
                ' No baseline row means nothing needs preserving, so the history step succeeds
                ' without copying.
                If rs.rowCount = 0 Then
                    Return True
                End If
            End If
        End If


        '备份旧的资料到历史库目录，记录新的(原ES_V_DMDOC记录，有参数文件ID)到历史库目录表，修改ES_V_DMDOC记录
        Dim historyPath As String = ""
        ' A copy failure that leaves error number -1 is tolerated, and the history row is still
        ' inserted with the generated path.
        If Not CopyToHistory(m_iDocId, m_iRevision, m_sFilenameUser, m_sRelativePhyPath, historyPath) Then
            If m_err.ErrNumber <> -1 Then
                Return False
            End If
        End If

        If Not AddDmDocHistory(dba, historyPath) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Deletes history rows and their files for this document beyond the newest historyRecords
    ''' entries, never touching revisions referenced by a baseline.
    ''' </summary>
    Private Sub ClearInvalidDmHistory(ByVal dba As IDBAccessor, ByVal historyRecords As Integer)
        Dim params As New cESParams
        params.SetInt(0, "DOC_ID", docId)

        '查询此Doc的历史库纪录
        Dim sql As String
        sql = "SELECT "
        sql &= Join(New String() {"FILE_ID", "DOC_ID", "REVISION", "PHYURL"}, ",")
        sql &= " FROM ES_DMDOC_HISTORY"
        ' Baseline-referenced revisions are left out of the query, so they are never counted or
        ' deleted; newest revisions come first.
        sql &= " WHERE DOC_ID=? AND NOT EXISTS (SELECT 1 FROM ES_DMBASELINE_DOCS WHERE DOC_ID=ES_DMDOC_HISTORY.DOC_ID AND REVISION=ES_DMDOC_HISTORY.REVISION) ORDER BY REVISION DESC"

        Dim rs As IESRecordset = dba.ExecQuery(sql, params)
        ' Nothing is deleted while the row count is within the limit. Example: limit 2 with 5 rows
        ' skips the 2 newest and deletes the other 3.
        If rs.rowCount > historyRecords Then
            Dim idx As Integer
            ' Advances past the rows to keep; a limit of 0 or less skips none, so every unpinned
            ' row is removed.
            idx = historyRecords
            While idx > 0
                idx -= 1
                rs.MoveNext()
            End While

            Dim fileId As Integer
            Dim phyurl As String
            ' Each remaining row is deleted by FILE_ID, and its file is removed from the file
            ' store.
            While Not rs.eof
                fileId = rs.fieldsInt("FILE_ID")
                phyurl = rs.fieldsText("PHYURL")
                '从历史文档库中删除记录
                sql = "DELETE FROM ES_DMDOC_HISTORY WHERE FILE_ID=?"
                ' The same params object is reused, with slot 0 now holding FILE_ID for the
                ' DELETE.
                params.SetInt(0, "FILE_ID", fileId)

                dba.ExecSql(sql, params)

                ' File deletion results are not checked, so a missing file does not stop the loop.
                NfsWrapper.Instance.DeleteFile(repositoryId, phyurl)

                rs.MoveNext()
            End While
        End If

    End Sub

    ''' <summary>
    '''  检查是否可以签出文档
    ''' </summary>
    ''' <param name="docId">文档ID</param>
    ''' <returns></returns>
    ''' <remarks>根据ES_DMDOC表中的State和CHECKOUT_BY_ID检查是否可以签出</remarks>
    Public Function CanCheckOutOrCancel(ByVal docId As Integer, Optional ByVal cancelCheckOut As Boolean = False, Optional ByVal isCheckIn As Boolean = False, Optional ByVal errMsg As String = "", Optional ByRef checkOutByName As String = "") As Boolean
        ' Checks the server row against one of three operations: cancel (must be checked out),
        ' check-in (checked out by this user with the matching key), or check-out (must not be
        ' checked out). It also refreshes revision, state and checkout holder on this object.
        Try
            m_err.Reset()

            Dim params As New cESParams()
            params.SetInt(0, "DOC_ID", docId)

            Dim rs As IESRecordset
            ' Reads directly from the base table, not the view, so the state is current for the
            ' decision.
            rs = m_oDba.SelectTable("ES_DMDOC", "STATE,CHECKOUT_BY_ID,CHECKOUT_BY_NAME,REVISION", params)

            If Not m_err.CheckExecIsOk(m_oDba) Then
                Return False
            End If

            If rs.eof = True Then
                m_err.SetError(CESErr.kNotFoundDocInDb, m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1007), docId))
                Return False
            End If

            ' These assignments happen before any rule is tested, so even a refused operation
            ' leaves the object holding the database values.
            m_iRevision = rs.fieldsInt("REVISION")
            m_iState = rs.fieldsInt("STATE")
            m_iCheckoutById = rs.fieldsInt("CHECKOUT_BY_ID")
            m_sCheckoutByName = rs.fieldsText("CHECKOUT_BY_NAME")
            ' The holder's name is returned through the ByRef argument, so Rename and Delete can
            ' name who holds the document.
            checkOutByName = m_sCheckoutByName

            ' errMsg is passed by value, so a caller-supplied message replaces the default text in
            ' whichever rule fails.
            If cancelCheckOut Then
                '取消签出
                If rs.fieldsInt("STATE") <> CESENUM_DMDOC_STATE.kDmDocStateCheckedout Then
                    If String.IsNullOrEmpty(errMsg) Then
                        errMsg = m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1009), m_sDocName)
                    End If
                    m_err.SetError(CESErr.kCommonErr, errMsg)
                    Return False
                End If

            ElseIf isCheckIn Then
                ' The same state rule as cancel, followed by the holder and key rules below.
                If rs.fieldsInt("STATE") <> CESENUM_DMDOC_STATE.kDmDocStateCheckedout Then
                    If String.IsNullOrEmpty(errMsg) Then
                        errMsg = m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1010), m_sDocName)
                    End If

                    m_err.SetError(CESErr.kCommonErr, errMsg)

                    Return False
                End If

                ' The holder check uses the login user id, not the computer name or IP.
                If rs.fieldsInt("CHECKOUT_BY_ID") <> m_oConnState.loginInfo.userId Then
                    If String.IsNullOrEmpty(errMsg) Then
                        errMsg = m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1011), checkOutByName)
                    End If
                    m_err.SetError(CESErr.kCommonErr, errMsg)
                    Return False
                End If

                ' The local key must be loaded first (GetLocalInfo); a mismatch means this copy
                ' did not come from the recorded check-out.
                If m_sCheckOut_kk <> m_sLocalCheckOut_kk Then
                    If String.IsNullOrEmpty(errMsg) Then
                        errMsg = m_err.GetErrMsg(ResourceExternal.LoadResString("R1065", "文档 @ 不是同一台机器上的同一次签出，不能签入。"), docName)
                    End If
                    m_err.SetError(CESErr.kCommonErr, errMsg)
                    Return False
                End If
            Else
                '签出
                If rs.fieldsInt("STATE") = CESENUM_DMDOC_STATE.kDmDocStateCheckedout Then
                    ' A document already checked out refuses a new check-out even by the same
                    ' user; Rename and Delete rely on this branch to require a document that is
                    ' not checked out.
                    If String.IsNullOrEmpty(errMsg) Then
                        errMsg = m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1012), checkOutByName)
                    End If
                    m_err.SetError(CESErr.kCommonErr, errMsg)
                    Return False
                End If
            End If

            Return True
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(CESErr.kCheckCanExp, excp.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    '''  检查是否可以签入
    ''' </summary>
    ''' <param name="localPath">文档本地路径</param>
    ''' <returns></returns>
    ''' <remarks>根据State检查是否已经签出</remarks>
    Public Function CanCheckIn(Optional ByVal localPath As String = "") As Boolean
        ' Unlike CanCheckOutOrCancel, this checks the in-memory state and holder, so the object
        ' must already be loaded.
        If m_iState <> CESENUM_DMDOC_STATE.kDmDocStateCheckedout Then
            m_err.SetError(kCesErrDmDocNotCheckedOut, m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1010), m_sDocName))

            Return False
        End If

        If m_iCheckoutById <> m_oConnState.loginInfo.userId Then
            m_err.SetError(kCesErrDmDocCheckedOutByNotValid, m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1011), m_sCheckoutByName))
            Return False
        End If

        ' Loads the local path, CRC, key and revision for this doc id, revision and user from the
        ' local store.
        If Not GetLocalInfo() Then
            Return False
        End If
        ' No local path recorded means this user has no downloaded copy to check in.
        If String.IsNullOrEmpty(m_sLocalPath) Then
            m_err.SetError(kCesErrDmDocNotCheckedOut, m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1013), m_sDocName))
            Return False
        End If

        Return True
    End Function

    '从本地数据库进行查询
    Friend Function GetLocalInfo() As Boolean
        ' The lookup is keyed by doc id, current revision and login user, and writes into the
        ' local path, CRC, check-out key and local revision fields.
        If Not GetDocLocal().GetDocLocalInfo(m_iDocId, m_iRevision, m_oConnState.loginInfo.userId, m_sLocalPath, m_sLocalCRC, m_sLocalCheckOut_kk, m_iLocalRevision) Then
            m_err.CheckExecIsOk(GetDocLocal())
            Return False
        End If
        Return True
    End Function

    '从本地数据库进行查询
    Public Function getInfoLocal(ByVal filePath As String) As Boolean
        ' Reverse lookup: finds the doc id that the local store recorded for a given local file
        ' path.
        If Not GetDocLocal().getFileDocId(filePath, m_iDocId) Then
            m_err.CheckExecIsOk(GetDocLocal())
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Renames by creating a new revision: archive the current one, copy the file under the new
    ''' name if that name changed, bump REVISION with the new names, commit, then drop the old file.
    ''' </summary>
    Public Function Rename(ByVal newDocName As String, ByVal newFileName As String) As Boolean
        '新增文档版本，修改根资料库的documents,folders,repositories表，修改文件系统中的文件
        '服务器上的备份原文档版本先不做

        Dim newPath As String = ""
        ' Stays True until the commit succeeds, so the Finally block removes the copied file on
        ' any earlier exit.
        Dim removeNewPath As Boolean = True

        Try
            m_err.Reset()
            If String.IsNullOrEmpty(newDocName) Then
                m_err.SetError(CESErr.kRenameDocEmptyDocName, ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1015))
                Return False
            End If
            If String.IsNullOrEmpty(newFileName) Then
                m_err.SetError(CESErr.kRenameDocEmptyFileName, ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1016))
                Return False
            End If
            ' Both names unchanged is rejected, but changing only the display name still creates a
            ' revision.
            If newDocName = m_sDocName AndAlso newFileName = m_sFilenameUser Then
                m_err.SetError(CESErr.kRenameDocNoChange, ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1017))
                Return False
            End If

            '检查签出状态
            Dim tmp As String = ""
            ' Check-out mode is used to require that the document is not checked out; tmp receives
            ' the holder's name for the message.
            If Not CanCheckOutOrCancel(m_iDocId, False, False, "", tmp) Then
                m_err.SetError(CESErr.kCantRenameWhenCheckOut, m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1018), tmp))
                Return False
            End If

            '7. 备份旧的资料到历史库目录，记录新的(原ES_V_DMDOC记录，有参数文件ID)到历史库目录表，修改ES_V_DMDOC记录
            If Not AddHistory(m_oDba) Then
                ' AddHistory runs on the shared accessor, inside the same transaction as the row
                ' update.
                Return False
            End If

            Dim oldPath As String
            oldPath = m_sRelativePhyPath

            '1. 在FS服务器上的同目录拷贝新的文档版本
            If newFileName <> m_sFilenameUser Then
                ' The file is copied on the file store under revision+1 and the new name; newPath
                ' stays empty when only the display name changes, so PHYURL is left alone.
                If Not CopyFile(m_iRepositoryId, m_iDocId, m_iRevision + 1, newFileName, oldPath, newPath) Then
                    Return False
                End If
            End If

            '3. 更新ES_V_DMDOC(文档名，文档全名，检出状态(维持检出状态，检出者不变)，size， 物理文件路径，版本号增加，版本描述，创建时间等更新)，
            If Not UpdateDmDoc(m_oDba, newPath, True, newDocName, newFileName) Then
                ' keepCheckedOut=True means the update leaves the checkout columns untouched.
                Return False
            End If

            '提交事务
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba)
                Return False
            End If

            ' From here on the new file belongs to the committed row, so Finally must not delete
            ' it.
            removeNewPath = False 'm_oDba.CommitTrans() 成功了，不删除newPath

            NewLogRename(newDocName, newFileName)

            '事务提交后，删除旧文件
            If newFileName <> m_sFilenameUser Then
                ' The old file is removed only when a copy was made; otherwise the row still
                ' points to it.
                DeleteFile(m_iRepositoryId, oldPath)
            End If

            ' The names are updated in memory only after the log call above, so the log text has
            ' the old and new names side by side.
            SetPropAfterVersionUp(newPath, newDocName, newFileName)

            Return True
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(CESErr.kRenameDocExp, excp.Message)
        Finally
            ' Runs on every path, including early returns and caught exceptions.
            If (removeNewPath = True) AndAlso Not String.IsNullOrEmpty(newPath) Then
                '事务回滚, 尝试删除newPath
                DeleteFile(m_iRepositoryId, newPath)
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Archives the current file and row to history, deletes the ES_DMDOC row in the same
    ''' transaction, commits, logs, then removes the live file.
    ''' </summary>
    Public Function Delete() As Boolean
        '删除文档记录，移动文件到历史库目录，记录旧的(原ES_V_DMDOC记录，没有参数文件ID)到历史库目录表
        Try
            m_err.Reset()

            Dim tmp As String = ""
            ' A document that is checked out cannot be deleted; the error names the current
            ' holder.
            If Not CanCheckOutOrCancel(m_iDocId, False, False, "", tmp) Then
                m_err.SetError(-1, m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1019), tmp))
                Return False
            End If

            '备份旧的资料到历史库目录，记录新的(原ES_V_DMDOC记录，有参数文件ID)到历史库目录表
            Dim historyPath As String = ""
            ' As in AddHistory, a copy failure with error number -1 still goes on to insert the
            ' history row.
            If Not CopyToHistory(m_iDocId, m_iRevision, m_sFilenameUser, m_sRelativePhyPath, historyPath) Then
                If m_err.ErrNumber <> -1 Then
                    Return False
                End If
            End If
            If Not AddDmDocHistory(m_oDba, historyPath) Then
                Return False
            End If

            '从数据库中删除文档记录
            If Not DeleteDmDoc(m_oDba) Then
                Return False
            End If

            ' The live file is deleted only after this commit, so a failed delete keeps the file
            ' the row points to.
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba)
                Return False
            End If

            NewLogDelete()

            '事务提交后，删除旧文件
            DeleteFile(m_iRepositoryId, m_sRelativePhyPath)

            Return True
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(CESErr.kDeleteExp, excp.Message)
        End Try

        Return False
    End Function
    '添加关联图纸
    Public Function addDependDoc(ByVal dependOnDocs As String) As Boolean
        ' An empty argument reuses any list stored earlier; with neither, it returns True without
        ' touching the database.
        If Not String.IsNullOrEmpty(dependOnDocs) Then
            m_sDependOnDocs = dependOnDocs
        End If

        If String.IsNullOrEmpty(m_sDependOnDocs) Then
            Return True
        End If

        Dim arrDependOnDoc As String()
        Dim idx As Integer = -1
        Dim params As New cESParams

        ' The list is comma-separated doc ids; each element is passed to SetInt as text and
        ' converted implicitly under Option Strict Off, with the slot index reset to 0 for each
        ' element.
        arrDependOnDoc = Split(m_sDependOnDocs, ",")
        For i As Integer = 0 To arrDependOnDoc.Length - 1
            idx = -1

            idx += 1
            params.SetInt(idx, "DOC_ID", m_iDocId)

            idx += 1
            params.SetInt(idx, "LINKTO_DOC_ID", arrDependOnDoc(i))

            idx += 1
            params.SetInt(idx, "DEPENDON", 1)
        Next

        ' Insert and commit run on the shared accessor, with no other work in the same
        ' transaction.
        If Not m_oDba.InsertTable("ES_DMDOC_LINK", params) Then
            m_err.CheckExecIsOk(m_oDba)
            Return False
        End If

        If Not m_oDba.CommitTrans() Then
            m_err.CheckExecIsOk(m_oDba)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Moves the document to another folder by updating FOLDER_ID, commits, reloads the row so
    ''' folder name and path are current, then logs the move.
    ''' </summary>
    Public Function ChangeFolder(ByVal FolderId As Integer) As Boolean
        Try
            Dim params As New cESParams
            params.SetInt(0, "FOLDER_ID", FolderId)

            Dim whereParam As New cESParams
            whereParam.SetInt(0, "DOC_ID", m_iDocId)

            ' Only FOLDER_ID changes; the revision and the stored file stay as they are.
            If Not m_oDba.UpdateTable("ES_DMDOC", params, whereParam) Then
                m_err.CheckExecIsOk(m_oDba)
                Return False
            End If

            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba)
                Return False
            End If

            ' The reload's result is ignored; it refreshes m_sFolderName, which the move log
            ' reads.
            GetOne(m_iDocId)

            NewLogChangeDoc(0)

            Return True
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(20411, excp.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' One local-store object per document object, created on first use.
    ''' </summary>
    Private Function GetDocLocal() As DmDocLocal
        If m_oDocLocal Is Nothing Then
            m_oDocLocal = New DmDocLocal()
        End If

        Return m_oDocLocal
    End Function

    ''' <summary>
    ''' Prepares a new document: allocates an id only when none is set, resets revision to 1 and
    ''' stamps creator and operator with the login user and current time.
    ''' </summary>
    Private Function InitVarBeforeAdd() As Boolean
        If m_iDocId = 0 Then
            ' GetSysId reserves the next document id through m_oDba; its error state is read from
            ' DBPub.err.
            m_iDocId = DBPub.GetSysId(m_oDba, CESENUM_SYSID.SysIdDmDocId, 1)
            If Not m_err.CheckExecIsOk(DBPub.err) Then
                Return False
            End If
        End If

        ' Always 1 for a new document, even when a caller preset the id.
        m_iRevision = 1
        m_iCreatorId = m_oConnState.loginInfo.userId
        m_sCreatorName = m_oConnState.loginInfo.userName
        m_dCreateTime = Now()
        SetOperator()
        m_sVersion = m_iRevision.ToString()

        Return True
    End Function

    ''' <summary>
    ''' Builds the insert parameters in order, leaves the checkout columns empty and lets the
    ''' database supply both timestamps.
    ''' </summary>
    Private Function InsertIntoDmDoc() As Boolean
        Dim idx As Integer = -1
        Dim params As New cESParams

        idx += 1 : params.SetInt(idx, "DOC_ID", m_iDocId)
        idx += 1 : params.SetInt(idx, "REVISION", m_iRevision)
        idx += 1 : params.SetInt(idx, "REPOSITORY_ID", m_iRepositoryId)
        idx += 1 : params.SetInt(idx, "FOLDER_ID", m_iFolderId)
        idx += 1 : params.SetText(idx, "DOC_NAME", m_sDocName)
        idx += 1 : params.SetText(idx, "FILENAME_USER", m_sFilenameUser)
        idx += 1 : params.SetText(idx, "PHYURL", m_sRelativePhyPath)
        idx += 1 : params.SetText(idx, "VERSION", m_sVersion)
        idx += 1 : params.SetInt(idx, "CAXDOCTYPE", m_iCaxDocType)
        idx += 1 : params.SetInt(idx, "OPERATOR_ID", m_iOperatorId)
        idx += 1 : params.SetText(idx, "OPERATOR_NAME", m_sOperatorName)
        ' The True flag passes the text as a database expression, so the server's own clock sets
        ' OPERATE_TIME and CREATE_TIME, not Now().
        idx += 1 : params.SetText(idx, "OPERATE_TIME", DBPub.SqlFuncDateTime(m_oDba.DBMSType), True)
        idx += 1 : params.SetInt(idx, "SIZE_G", m_iSizeG)
        idx += 1 : params.SetInt(idx, "SIZE_M", m_iSizeM)
        idx += 1 : params.SetInt(idx, "SIZE_B", m_iSizeKB)
        idx += 1 : params.SetText(idx, "CRC", m_sCRC)
        idx += 1 : params.SetInt(idx, "STATE", m_iState)
        idx += 1 : params.SetText(idx, "EXT", m_sExt)
        ' New rows start not checked out; a later CheckOut fills these through SetState.
        idx += 1 : params.SetInt(idx, "CHECKOUT_BY_ID", 0)
        idx += 1 : params.SetText(idx, "CHECKOUT_BY_NAME", "")
        idx += 1 : params.SetDate(idx, "CHECKOUT_TIME", New DateTime(599266080000000000), True)
        idx += 1 : params.SetInt(idx, "CREATOR_ID", m_iCreatorId)
        idx += 1 : params.SetText(idx, "CREATOR_NAME", m_sCreatorName)
        idx += 1 : params.SetText(idx, "CREATE_TIME", DBPub.SqlFuncDateTime(m_oDba.DBMSType), True)

        ' Runs in the open transaction; Add commits after the links are saved.
        If Not m_oDba.InsertTable("ES_DMDOC", params) Then
            m_err.CheckExecIsOk(m_oDba)
            Return False
        End If

        Return True
    End Function

    '文件名称由用户指定
    Private Function UploadFile(ByVal repositoryId As Integer, ByVal localPath As String, ByVal docId As Integer, ByVal revision As Integer, ByVal fileName As String, ByRef relativePhyPath As String) As Boolean
        ' Generates the trunk path for this doc id and revision, then uploads; relativePhyPath
        ' receives the path whether or not the upload succeeds.
        If Not MakeRelativeUrl(docId, revision, fileName, relativePhyPath) Then
            Return False
        End If

        Dim nfsWp As NfsWrapper = NfsWrapper.Instance()
        ' The repository id picks the storage root on the file store, and the relative path places
        ' the file under it.
        If Not nfsWp.UploadFile(repositoryId, localPath, relativePhyPath) Then
            m_err.CheckExecIsOk(nfsWp)
            Return False
        End If

        Return True
    End Function

    '新增档案的全名（未改变文件类型），所以NFS中也称为newFileName
    'file全名（newFileName）不变
    Private Function CopyFile(ByVal repositoryId As Integer, ByVal docId As Integer, ByVal revision As Integer, ByVal newFileName As String, ByVal oldRelativePhyPath As String, ByRef relativePhyPath As String) As Boolean
        ' Generates a trunk path for the new revision and name, then copies the existing server
        ' file to it on the file store, with no local transfer.
        If Not MakeRelativeUrl(docId, revision, newFileName, relativePhyPath) Then
            Return False
        End If

        Dim nfsWp As NfsWrapper = NfsWrapper.Instance()
        If Not nfsWp.CopyFileTo(repositoryId, oldRelativePhyPath, relativePhyPath) Then
            m_err.CheckExecIsOk(nfsWp)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns False on failure, but every caller shown ignores the result because the database
    ''' change is already committed.
    ''' </summary>
    Friend Function DeleteFile(ByVal repositoryId As Integer, ByVal relativePhyPath As String) As Boolean
        Dim nfsWp As NfsWrapper = NfsWrapper.Instance()
        If Not nfsWp.DeleteFile(repositoryId, relativePhyPath) Then
            m_err.CheckExecIsOk(nfsWp)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds a path like \trunk\year\month\day\1\docId_revision_name, using the database server's
    ''' date rather than the client's; isHistory switches the root to \history\.
    ''' </summary>
    Private Function MakeRelativeUrl(ByVal docId As Integer, ByVal revision As Integer, ByVal fileName As String, ByRef path As String, Optional ByVal isHistory As Boolean = False) As Boolean
        Dim observed As DateTime

        ' Database time keeps paths consistent across clients with different clocks.
        If Not DBPub.GetSysTime(m_oDba, observed) Then
            m_err.CheckExecIsOk(DBPub)
            Return False
        End If

        If isHistory Then
            path = "\history\"
        Else
            path = "\trunk\"
        End If

        ' Month and day are padded to two digits, so month 3 becomes 03. Example name part: doc
        ' 12, revision 4, file a.dwg gives 12_4_a.dwg.
        path &= observed.Year.ToString() + "\" + Format(observed.Month, "00") + "\" + Format(observed.Day, "00") + "\1\" + MakeFileName(docId, revision, fileName)
        Return True
    End Function

    ''' <summary>
    ''' The id and revision prefix keeps files for different documents and revisions apart; for the
    ''' ctdmProe document type the name first goes through PubFunc.ProFileNameNoVer.
    ''' </summary>
    Private Function MakeFileName(ByVal docId As Integer, ByVal revision As Integer, ByVal fileName As String) As String
        Return docId.ToString() & "_" & revision.ToString() & "_" & IIf(m_iCaxDocType = CaxDocTypeDm.ctdmProe, PubFunc.ProFileNameNoVer(fileName), fileName)
    End Function

    ''' <summary>
    ''' Thin wrapper that copies errors from the shared file-store wrapper into m_err.
    ''' </summary>
    Private Function DownloadFile(ByVal repositoryId As Integer, ByVal localFolder As String, ByVal localFileName As String, ByVal relativePhyPath As String) As Boolean
        Dim nfsWp As NfsWrapper = NfsWrapper.Instance()
        If Not nfsWp.DownFile(repositoryId, localFolder, localFileName, relativePhyPath) Then
            m_err.CheckExecIsOk(nfsWp)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 根据DocId下载一般文档。
    ''' </summary>
    ''' <param name="docId">文档Id</param>
    ''' <param name="localFolder">本地路径</param>
    ''' <returns></returns>
    Public Function DownloadFile(ByVal docId As Integer, ByVal revision As Integer, ByVal localFolder As String) As Boolean
        ' Downloads a given revision by doc id without loading the object, reading server, port,
        ' account and storage root from the ES_V_DMDOC_ALL view.
        Try
            Dim params As New cESParams

            params.SetInt(0, "DOC_ID", docId)
            params.SetInt(1, "REVISION", revision)

            Dim rs As IESRecordset
            ' The filter on DOC_ID and REVISION selects one specific revision, not just the
            ' current one.
            rs = m_oDba.SelectTable("ES_V_DMDOC_ALL", Join(New String() {"SERVER", "PORT", "WinUser", "WinUserPWd", "REPOSITORY_PHYPATH", "FILENAME_USER", "PHYURL"}, ","), params)
            If Not m_err.CheckExecIsOk(m_oDba, ToString) Then
                Return False
            End If

            If rs.eof = True Then
                m_err.SetError(CESErr.kNotFoundDocInDb, m_err.GetErrMsg("文档 @ 不存在。", docId))
                Return False
            End If

            Dim Server As String
            Dim PORT As Int16
            Dim FileName As String
            Dim path As String
            Dim WinUser As String
            Dim WinUserPWd As String


            Server = rs.fieldsText("SERVER")
            ' PORT is an Int16; a stored port above 32767 overflows in this assignment and ends up
            ' in the generic exception handler.
            PORT = rs.fieldsInt("PORT")
            FileName = rs.fieldsText("FILENAME_USER")
            WinUser = rs.fieldsText("WinUser")
            WinUserPWd = rs.fieldsText("WinUserPWd")
            ' Full server-side path is the repository's physical root followed by the relative
            ' PHYURL.
            path = rs.fieldsText("REPOSITORY_PHYPATH") + rs.fieldsText("PHYURL")

            ' The file is saved under FILENAME_USER in localFolder, not under the name
            ' RealFileName would produce.
            If Not NfsWrapper.Instance.DownFile(Server, PORT, WinUser, WinUserPWd, path, localFolder, FileName) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return False
            End If

            Return True
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(CESErr.kDwonDocExp, excp.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Same list handling as addDependDoc, but on the caller's accessor and without committing, so
    ''' Add can commit it with the document row.
    ''' </summary>
    Private Function SaveDependonDocs(ByVal dependOnDocs As String, ByVal dba As IDBAccessor) As Boolean
        If Not String.IsNullOrEmpty(dependOnDocs) Then
            m_sDependOnDocs = dependOnDocs
        End If
        If String.IsNullOrEmpty(m_sDependOnDocs) Then
            Return True
        End If

        Dim arrDependOnDoc As String()
        Dim idx As Integer = -1
        Dim params As New cESParams
        ' Elements are doc ids as text, converted by SetInt under Option Strict Off; a non-numeric
        ' element throws and is caught by Add.
        arrDependOnDoc = Split(m_sDependOnDocs, ",")
        For i As Integer = 0 To arrDependOnDoc.Length - 1
            idx = -1
            idx += 1
            params.SetInt(idx, "DOC_ID", m_iDocId)
            idx += 1
            params.SetInt(idx, "LINKTO_DOC_ID", arrDependOnDoc(i))
            idx += 1
            params.SetInt(idx, "DEPENDON", 1)
        Next
        If Not dba.InsertTable("ES_DMDOC_LINK", params) Then
            m_err.CheckExecIsOk(m_oDba)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes the new state and either stamps or clears the checkout holder, time, key and
    ''' computer, limited to a row whose state differs from the target, then commits immediately.
    ''' </summary>
    Private Function SetState(ByVal docId As Integer, ByVal state As CESENUM_DMDOC_STATE) As Boolean
        Dim params As New cESParams
        Dim idx As Integer = -1

        idx += 1 : params.SetInt(idx, "STATE", state)
        ' On check-out the key and computer must already be in the fields, which CheckOut sets
        ' before calling.
        If state = CESENUM_DMDOC_STATE.kDmDocStateCheckedout Then
            idx += 1 : params.SetInt(idx, "CHECKOUT_BY_ID", m_oConnState.loginInfo.userId)
            idx += 1 : params.SetText(idx, "CHECKOUT_BY_NAME", m_oConnState.loginInfo.userName)
            idx += 1 : params.SetText(idx, "CHECKOUT_TIME", DBPub.SqlFuncDateTime(m_oDba.DBMSType), True)
            '  写入签出kk
            idx += 1 : params.SetText(idx, "CHECKOUT_KK", m_sCheckOut_kk)
            ' 计算机和IP
            idx += 1 : params.SetText(idx, "CHECKOUT_COMPUTER_NAME", m_sCheckOutComputerName)
            idx += 1 : params.SetText(idx, "CHECKOUT_COMPUTER_IP", m_sCheckOutComputerIp)
        Else
            ' Every other target state clears all checkout columns, so cancel and plain read-only
            ' look the same afterwards.
            idx += 1 : params.SetInt(idx, "CHECKOUT_BY_ID", 0)
            idx += 1 : params.SetText(idx, "CHECKOUT_BY_NAME", "")
            idx += 1 : params.SetText(idx, "CHECKOUT_TIME", "", False, True)
            '  清空签出kk
            idx += 1 : params.SetText(idx, "CHECKOUT_KK", "")

            ' 计算机和IP 清空
            idx += 1 : params.SetText(idx, "CHECKOUT_COMPUTER_NAME", "")
            idx += 1 : params.SetText(idx, "CHECKOUT_COMPUTER_IP", "")
        End If

        Dim whereParam As New cESParams
        idx = -1
        idx += 1 : whereParam.SetInt(idx, "DOC_ID", docId)
        ' The "<>" operator adds STATE <> target to the WHERE clause, so a row already in the
        ' target state is not updated again.
        idx += 1 : whereParam.SetInt(idx, "STATE", state, , "<>")

        If Not m_oDba.UpdateTable("ES_DMDOC", params, whereParam) Then
            m_err.CheckExecIsOk(m_oDba)
            Return False
        End If

        ' Committing here means SetState cannot be combined with another pending write in one
        ' transaction.
        If Not m_oDba.CommitTrans() Then
            m_err.CheckExecIsOk(m_oDba)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Copies the current ES_V_DMDOC row into ES_DMDOC_HISTORY through INSERT ... SELECT, replacing
    ''' PHYURL with the history path and stamping the committing user and the database time.
    ''' </summary>
    Private Function AddDmDocHistory(ByVal dba As IDBAccessor, ByVal historyURL As String) As Boolean
        ' Once allocated, the file id stays on the object, so repeated calls on it reuse the same
        ' FILE_ID.
        If m_iFileId = 0 Then
            m_iFileId = DBPub.GetSysId(m_oDba, CESENUM_SYSID.SysIdDmFileId, 1)
            If Not m_err.CheckExecIsOk(DBPub.err) Then
                Return False
            End If
        End If

        Dim sql As String = ""
        sql = "insert into ES_DMDOC_HISTORY"
        sql &= " ("
        sql &= Join(New String() {"FILE_ID", "DOC_ID", "REVISION", "REPOSITORY_ID", "FOLDER_ID", "DOC_NAME", "FILENAME_USER", "PHYURL",
                                  "VERSION", "CAXDOCTYPE", "COMMITBY_ID", "COMMITBY_NAME", "COMMIT_TIME", "SIZE_G", "SIZE_M", "SIZE_B", "CRC", "PATH_NAME", "REPOSITORY_NAME", "REPOSITORY_PHYPATH", "SERVER", "PORT"}, ",")
        sql &= ") "
        sql &= " select  "
        ' The file id is joined into the SQL as a literal; the three ? slots line up with PHYURL,
        ' COMMITBY_ID and COMMITBY_NAME, and the WHERE slot with DOC_ID.
        sql &= Join(New String() {m_iFileId, "DOC_ID", "REVISION", "REPOSITORY_ID", "FOLDER_ID", "DOC_NAME", "FILENAME_USER", "?",
                                  "VERSION", "CAXDOCTYPE", "?", "?", DBPub.SqlFuncDateTime(dba.DBMSType), "SIZE_G", "SIZE_M", "SIZE_B", "CRC", "PATH_NAME", "REPOSITORY_NAME", "REPOSITORY_PHYPATH", "SERVER", "PORT"}, ",")
        sql &= " from ES_V_DMDOC"
        sql &= " where DOC_ID=?"

        Dim params As New cESParams
        Dim idx As Integer = -1
        ' Parameter order must follow the placeholder order in the SQL text: path, user id, user
        ' name, doc id.
        idx += 1 : params.SetText(idx, "PHYURL", historyURL)
        idx += 1 : params.SetInt(idx, "COMMITBY_ID", m_oConnState.loginInfo.userId)
        idx += 1 : params.SetText(idx, "COMMITBY_NAME", m_oConnState.loginInfo.userName)
        idx += 1 : params.SetInt(idx, "DOC_ID", m_iDocId)
        ' Failure is read from dba after ExecSql; the statement joins whatever transaction dba
        ' holds.
        dba.ExecSql(sql, params)
        If Not m_err.CheckExecIsOk(dba) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Stamps the login user and client time on the operator fields; the database row gets the
    ''' server time separately.
    ''' </summary>
    Private Sub SetOperator()
        m_iOperatorId = m_oConnState.loginInfo.userId
        m_sOperatorName = m_oConnState.loginInfo.userName
        m_dOperateTime = Now()
    End Sub


    ''' <summary>
    ''' Writes a new revision to the row: REVISION and VERSION become REVISION+1 on the database
    ''' side, sizes and type are rewritten, and the path, names and checkout columns are written
    ''' only as the arguments ask.
    ''' </summary>
    Private Function UpdateDmDoc(ByVal dba As IDBAccessor, ByVal newRelativePhyPath As String, Optional ByVal keepCheckedOut As Boolean = True, Optional ByVal newDocName As String = "", Optional ByVal newFileName As String = "") As Boolean
        SetOperator()

        Dim params As New cESParams
        Dim idx As Integer = -1
        With params
            ' Both expressions use the stored value, so with REVISION 3 both columns become 4 even
            ' if the object's revision is stale.
            idx += 1 : .SetText(idx, "REVISION", "REVISION+1", True)
            idx += 1 : .SetText(idx, "VERSION", "REVISION+1", True)
            idx += 1 : .SetInt(idx, "CAXDOCTYPE", m_iCaxDocType)
            idx += 1 : .SetInt(idx, "SIZE_G", m_iSizeG)
            idx += 1 : .SetInt(idx, "SIZE_M", m_iSizeM)
            idx += 1 : .SetInt(idx, "SIZE_B", m_iSizeKB)
            ' An empty path leaves PHYURL unchanged, which Rename relies on when only the display
            ' name changes.
            If Not String.IsNullOrEmpty(newRelativePhyPath) Then
                '可能只修改DocName
                idx += 1 : .SetText(idx, "PHYURL", newRelativePhyPath)
            End If

            idx += 1 : .SetInt(idx, "OPERATOR_ID", m_iOperatorId)
            idx += 1 : .SetText(idx, "OPERATOR_NAME", m_sOperatorName)
            idx += 1 : .SetText(idx, "OPERATE_TIME", DBPub.SqlFuncDateTime(dba.DBMSType), True)

            ' Check-in without keeping the document clears all checkout columns and sets it
            ' read-only in the same update.
            If Not keepCheckedOut Then
                idx += 1 : .SetInt(idx, "CHECKOUT_BY_ID", 0)
                idx += 1 : .SetText(idx, "CHECKOUT_BY_NAME", "")
                idx += 1 : .SetText(idx, "CHECKOUT_TIME", "", False, True)
                idx += 1 : .SetInt(idx, "STATE", CESENUM_DMDOC_STATE.kDmDocStateReadonly)
                idx += 1 : .SetText(idx, "CHECKOUT_KK", "")
                ' 清空签出时的计算机和IP
                idx += 1 : .SetText(idx, "CHECKOUT_COMPUTER_NAME", "")
                idx += 1 : .SetText(idx, "CHECKOUT_COMPUTER_IP", "")
            End If

            '修改文件全名保留签出状态
            If Not String.IsNullOrEmpty(newDocName) Then
                ' Empty names leave DOC_NAME and FILENAME_USER as they are.
                idx += 1 : .SetText(idx, "DOC_NAME", newDocName)
            End If
            If Not String.IsNullOrEmpty(newFileName) Then
                idx += 1 : .SetText(idx, "FILENAME_USER", newFileName)
            End If
            ' EXT is always written from the object, so it must be correct before any update.
            idx += 1 : .SetText(idx, "EXT", m_sExt)
        End With

        Dim whereParams As New cESParams
        whereParams.SetInt(0, "DOC_ID", m_iDocId)

        ' Runs inside the caller's transaction; the caller commits.
        If Not dba.UpdateTable("ES_DMDOC", params, whereParams) Then
            m_err.CheckExecIsOk(dba)
            Return False
        End If

        Return True
    End Function

    Private Function UpdateDmDocForKeepCheckOut(ByVal dba As IDBAccessor, Optional ByVal keepCheckedOut As Boolean = False) As Boolean
        If keepCheckedOut Then
            Dim params As New cESParams
            Dim idx As Integer
            With params
                If Not keepCheckedOut Then
                    idx += 1 : .SetInt(idx, "CHECKOUT_BY_ID", 0)
                    idx += 1 : .SetText(idx, "CHECKOUT_BY_NAME", "")
                    idx += 1 : .SetText(idx, "CHECKOUT_TIME", "", False, True)
                    idx += 1 : .SetInt(idx, "STATE", CESENUM_DMDOC_STATE.kDmDocStateReadonly)
                    idx += 1 : .SetText(idx, "CHECKOUT_KK", "")
                    ' 清空签出时的计算机和IP
                    idx += 1 : .SetText(idx, "CHECKOUT_COMPUTER_NAME", "")
                    idx += 1 : .SetText(idx, "CHECKOUT_COMPUTER_IP", "")
                End If
            End With
            Dim whereParams As New cESParams
            whereParams.SetInt(0, "DOC_ID", m_iDocId)
            If Not dba.UpdateTable("ES_DMDOC", params, whereParams) Then
                m_err.CheckExecIsOk(dba)
                Return False
            End If
            Return True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Stores the form link for this document in ES_DMDOC_RC; per-document mode first removes the
    ''' earlier link for the same RT_ID, per-revision mode adds a new row each time.
    ''' </summary>
    Private Function SaveCaxFormLink(ByVal dba As IDBAccessor, ByVal rcId As String, ByVal rtId As String, ByVal docMatch As CesEnum_DocMatch) As Boolean
        Dim idx As Integer = -1
        Dim param As cESParams
        ' Deleting first keeps at most one link per document and RT_ID in per-document mode.
        If docMatch = CesEnum_DocMatch.EveryDocHasOneRc Then
            Dim delParam As cESParams

            delParam = New cESParams
            With delParam
                idx += 1 : .SetInt(idx, "CAXFORM", CesEnumCaxForm.isCaxForm)
                idx += 1 : .SetInt(idx, "DOC_ID", m_iDocId)
                idx += 1 : .SetText(idx, "RT_ID", rtId)
            End With
            ' The delete filter includes CAXFORM, DOC_ID and RT_ID, so links with other RT_ID
            ' values stay.
            If Not dba.DeleteTable("ES_DMDOC_RC", delParam) Then
                m_err.CheckExecIsOk(dba, ToString())
                Return False
            End If
        End If

        '获取版本号:
        '1: EveryDocHasOneRc, 版本号始终为默认0
        '2: EveryRevisionHasOneRc, 版本号为当前版本+1
        idx = -1
        param = New cESParams
        With param
            Dim revision As Integer = 0

            idx += 1 : .SetText(idx, "RC_ID", rcId)
            idx += 1 : .SetInt(idx, "DOC_ID", m_iDocId)
            idx += 1 : .SetInt(idx, "CAXFORM", CesEnumCaxForm.isCaxForm)
            idx += 1 : .SetText(idx, "RT_ID", rtId)
            ' In per-revision mode the row gets m_iRevision+1, so callers must call this before
            ' raising m_iRevision; in per-document mode REVISION stays 0.
            If docMatch = CesEnum_DocMatch.EveryRevisionHasOneRc Then
                revision = m_iRevision + 1
                '至此：m_iRevision+1，代表新签入文档的revision
            End If
            idx += 1 : .SetInt(idx, "REVISION", revision)
        End With

        ' Runs in the caller's transaction and is committed together with the document row.
        If Not dba.InsertTable("ES_DMDOC_RC", param) Then
            m_err.CheckExecIsOk(dba, ToString())
            Return False
        End If

        Return True
    End Function

    '删除Doc记录
    Private Function DeleteDmDoc(ByVal dba As IDBAccessor) As Boolean
        ' Deletes by DOC_ID only, in the caller's transaction; history rows are left in place.
        Dim params As New cESParams
        params.SetInt(0, "DOC_ID", m_iDocId)
        If Not dba.DeleteTable("ES_DMDOC", params) Then
            m_err.CheckExecIsOk(dba)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Copies the current server file into a \history\ path built for the current revision;
    ''' historyPath is set even if the copy then fails, and AddDmDocHistory stores it.
    ''' </summary>
    Private Function CopyToHistory(ByVal docId As Integer, ByVal revision As Integer, ByVal filename As String, ByVal relativePhyPath As String, ByRef historyPath As String) As Boolean
        If Not MakeRelativeUrl(docId, revision, filename, historyPath, True) Then
            Return False
        End If

        Dim nfsWp As NfsWrapper = NfsWrapper.Instance()
        If Not nfsWp.CopyFileTo(repositoryId, relativePhyPath, historyPath) Then
            m_err.CheckExecIsOk(nfsWp)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Mirrors a server check-out or its clearing in memory; the time is set to Now() in both
    ''' branches, so it does not hold an unset value after clearing.
    ''' </summary>
    Private Sub SetCheckOutProp(Optional ByVal clear As Boolean = False)
        If clear = False Then
            m_iCheckoutById = m_oConnState.loginInfo.userId
            m_sCheckoutByName = m_oConnState.loginInfo.userName
            m_dCheckoutTime = Now()
            m_iState = CESENUM_DMDOC_STATE.kDmDocStateCheckedout
        Else
            m_iCheckoutById = 0
            m_sCheckoutByName = ""
            ' Clearing sets the read-only state; CheckIn and CancelCheckOut both reach it only
            ' after their server update succeeds.
            m_dCheckoutTime = Now()
            m_iState = CESENUM_DMDOC_STATE.kDmDocStateReadonly
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the database REVISION+1 in memory; for example revision 3 becomes 4 and version "4".
    ''' An empty path or name leaves the field unchanged.
    ''' </summary>
    Private Sub SetPropAfterVersionUp(ByVal newPath As String, Optional ByVal newDocName As String = "", Optional ByVal newFileName As String = "")
        m_iRevision = m_iRevision + 1
        m_sVersion = m_iRevision.ToString()
        If Not String.IsNullOrEmpty(newPath) Then m_sRelativePhyPath = newPath
        If Not String.IsNullOrEmpty(newDocName) Then m_sDocName = newDocName
        If Not String.IsNullOrEmpty(newFileName) Then m_sFilenameUser = newFileName
    End Sub

#Region "数据库日志"
    '添加 {document} {document_name}
    Private Sub NewLogAdd(Optional ByVal desc As String = "")
        ' Each log method builds a DmLog and saves one entry with resource texts, this document's
        ' id, repository, path id and revision.
        Dim log As New DmLog(m_oConnState)

        ' The detail text takes the doc name, file name and path name, in the order the resource
        ' string expects.
        log.SaveNewLog(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1020), desc, m_iDocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc,
                    CESENUM_DMLOG_OPTYPE.kDmLogOpAdd, m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1021), m_sDocName, m_sFilenameUser, m_sPathName),
                    m_iRepositoryId, m_sPathId, , m_iRevision)
    End Sub

    '重命名 {document}[{filename_user}] 为 {new_document_name}[{new_filename_user}]({version})
    Private Sub NewLogRename(ByVal newName As String, ByVal newFileName As String, Optional ByVal desc As String = "")
        ' Called before the in-memory names change, so old and new names both appear in the detail
        ' text.
        Dim log As New DmLog(m_oConnState)

        log.SaveNewLog(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1022), desc, m_iDocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc,
            CESENUM_DMLOG_OPTYPE.kDmLogOpUpdate, m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1023), m_sDocName, m_sFilenameUser, newName, newFileName, m_sVersion, m_sPathName),
            m_iRepositoryId, m_sPathId, , m_iRevision)
    End Sub

    '检出 {document} {file_name}({version})
    Private Sub NewLogCheckOut(Optional ByVal desc As String = "")
        ' Called after the state change but before dependent documents download, so the entry
        ' exists even if they fail.
        Dim log As New DmLog(m_oConnState)

        log.SaveNewLog(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1024), desc, m_iDocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc,
            CESENUM_DMLOG_OPTYPE.kDmLogOpCheckOut, m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1025), m_sDocName, m_sFilenameUser, m_sVersion, m_sPathName),
            m_iRepositoryId, m_sPathId, , m_iRevision)
    End Sub

    '提交 {document} {file_name}({version})
    Private Sub NewLogCheckIn(Optional ByVal desc As String = "")
        ' Runs after the version bump, so the version in the text is the new one.
        Dim log As New DmLog(m_oConnState)

        log.SaveNewLog(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1026), desc, m_iDocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc,
            CESENUM_DMLOG_OPTYPE.kDmLogOpCheckIn, m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1027), m_sDocName, m_sFilenameUser, m_sVersion, m_sPathName),
            m_iRepositoryId, m_sPathId, , m_iRevision)
    End Sub

    '撤消检出 {document} {file_name}({version})
    Private Sub NewLogCancelCheckout(Optional ByVal desc As String = "")
        ' Records the cancel with the document's current version.
        Dim log As New DmLog(m_oConnState)

        log.SaveNewLog(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1028), desc, m_iDocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc,
            CESENUM_DMLOG_OPTYPE.kDmLogOpCancelCheckOut, m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1029), m_sDocName, m_sFilenameUser, m_sVersion, m_sPathName),
            m_iRepositoryId, m_sPathId, , m_iRevision)
    End Sub

    '删除 {document} {file_name}({version})
    Private Sub NewLogDelete(Optional ByVal desc As String = "")
        ' Uses Init, Add and Save instead of SaveNewLog so the detail row comes from
        ' PushLogDelete, which other callers can use to batch deletes into one log.
        Dim log As New DmLog(m_oConnState)
        log.Init(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1030), desc)
        PushLogDelete(log)
        log.Save()
    End Sub

    ''' <summary>
    ''' Adds a delete detail to a log the caller owns and saves; nothing is written here.
    ''' </summary>
    Friend Sub PushLogDelete(ByVal log As DmLog)
        log.Add(New DmLogDetail("", 0, m_iDocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, CESENUM_DMLOG_OPTYPE.kDmLogOpDelete,
                                m_err.GetErrMsg(ResourceExternal.LoadResString(ResourceExternal.gcResStr_R1030), m_sDocName, m_sFilenameUser, m_sVersion, m_sPathName),
                                m_iRepositoryId, m_sPathId, "", m_iRevision))
    End Sub

    ''' <summary>
    ''' Same pattern as the delete log: initialise, add the folder-change detail, save.
    ''' </summary>
    Private Sub NewLogChangeDoc(Optional ByVal FolderId As Integer = 0)
        Dim log As New DmLog(m_oConnState)
        log.Init(ResourceExternal.LoadResString("R1064", "文档 - 转移"), "")
        PushLogChangeFolder(log)
        log.Save()
    End Sub

    Friend Sub PushLogChangeFolder(ByVal log As DmLog)
        ' Reads m_sFolderName, which ChangeFolder refreshed through GetOne before calling, so the
        ' target folder name is used.
        log.Add(New DmLogDetail("", 0, m_iDocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, CESENUM_DMLOG_OPTYPE.kDmLogOpChangeFolder,
                                m_err.GetErrMsg(ResourceExternal.LoadResString("R0", "转移文档 @ 到目录 @"), m_sDocName, m_sFolderName),
                                m_iRepositoryId, m_sPathId, "", m_iRevision))
    End Sub
#End Region
    '读取依赖文档结构
    Public Function readDependStru(ByRef DependTree As DTreeNode, ByRef DependDBStr As String) As Boolean
        ' Builds a dependency tree rooted at this document from the ES_p_GetDocDependOn procedure
        ' and returns the same links as a flat "id,linkId,..." string that updateDepend can take
        ' back.
        Try
            m_err.Reset()
            Dim Treedic As System.Collections.Generic.Dictionary(Of Integer, DTreeNode)
            Dim paramCmd As New cESParams
            Dim rs As IESRecordset
            ' Each result row is parent id, linked id and linked name, read by column position
            ' below.
            rs = m_oDba.ExecQuery("ES_p_GetDocDependOn " & m_iDocId, paramCmd)
            If Not m_err.CheckExecIsOk(m_oDba, ToString) Then
                Return False
            End If
            ' A caller-supplied root is reused and relabelled with this document's id and name;
            ' its existing children stay.
            If DependTree Is Nothing Then DependTree = New DTreeNode
            DependTree.id = docId
            DependTree.name = docName
            DependDBStr = ""
            Treedic = New System.Collections.Generic.Dictionary(Of Integer, DTreeNode)
            Dim Linktodoc_id As Integer
            Dim tmp As String = ""
            Dim id As Integer
            Dim depend_doc As DTreeNode
            Dim oDTreeNode As DTreeNode
            Dim i As Integer = 0
            Dim tmpstr As String = ""
            ' The dictionary makes every id map to a single node, so a document reached along two
            ' paths is shared, not duplicated.
            Treedic.Add(DependTree.id, DependTree)
            While Not rs.eof
                id = rs.fieldsInt(0)
                Linktodoc_id = rs.fieldsInt(1)
                tmp = rs.fieldsText(2)
                ' A parent seen for the first time gets a node with no name; its name is set only
                ' if it later appears as a linked document.
                If Not Treedic.ContainsKey(id) Then
                    depend_doc = New DTreeNode
                    depend_doc.id = id
                    Treedic.Add(id, depend_doc)
                Else
                    depend_doc = Treedic(id)
                End If
                ' A linked node that already exists is renamed from this row and attached again,
                ' so the last row for an id sets its name.
                If Treedic.ContainsKey(Linktodoc_id) Then
                    Treedic(Linktodoc_id).name = tmp
                    depend_doc.Children.Add(Treedic(Linktodoc_id))
                Else
                    oDTreeNode = New DTreeNode
                    oDTreeNode.id = Linktodoc_id
                    oDTreeNode.name = tmp
                    depend_doc.Children.Add(oDTreeNode)
                    Treedic.Add(Linktodoc_id, oDTreeNode)
                End If
                ' Example: rows (5,7) and (7,9) give "5,7,7,9," here and "5,7,7,9" after the trim
                ' below.
                DependDBStr = DependDBStr & rs.fieldsInt(0) & "," & rs.fieldsInt(1) & ","
                rs.MoveNext()
            End While
            If DependDBStr <> "" Then
                ' Removes only the trailing comma; an empty result stays empty.
                DependDBStr = DependDBStr.Substring(0, DependDBStr.Length - 1)
            End If

            Return True
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(CESErr.kGetDocsExp, excp.Message)
        End Try
        Return False
    End Function

    'Helper函数 整理linkstr为树形结构  实现方式 查找依赖树的FirstTarget,递归打包 
    Private Sub BuildTree(ByRef tree As DTreeNode, ByRef source As Dictionary(Of Integer, String), ByVal key As Integer, ByRef docs As Dictionary(Of Integer, String))
        ' Adds a node for key only when source lists it, then recurses into each comma-separated
        ' child id; docs must hold a name for every added id or the lookup throws.
        If source.ContainsKey(key) Then
            Dim node As New DTreeNode
            node.id = System.Convert.ToInt32(key)
            node.name = docs(node.id)
            tree.Children.Add(node)
            ' Each source value is a comma-separated list of child ids, converted one by one for
            ' the recursive calls.
            Dim keyStr As String() = source.Item(key).Split(",")
            For i As Integer = 0 To keyStr.Length - 1
                BuildTree(node, source, System.Convert.ToInt32(keyStr(i)), docs)
            Next
        End If
    End Sub

    '删除old依赖，增加new依赖
    Public Function updateDepend(ByVal SDependStr As String, ByVal TDependStr As String) As Boolean
        ' Removes each link pair in SDependStr, inserts each pair in TDependStr, and commits once
        ' so both happen together; the strings use readDependStru's "id,linkId,..." format.
        Try
            m_err.Reset()
            If SDependStr <> "" Then
                Dim arrDependDoc As String() = Split(SDependStr, ",")
                Dim idx As Integer = -1
                Dim params As cESParams
                Dim i As Integer
                ' Steps two at a time: "5,7,7,9" gives the pairs (5,7) and (7,9); an odd count
                ' makes i+1 run past the array, and that exception is caught below.
                For i = 0 To UBound(arrDependDoc) Step 2
                    params = New cESParams
                    idx = -1
                    idx += 1 : params.SetInt(idx, "DOC_ID", arrDependDoc(i))
                    idx += 1 : params.SetInt(idx, "LINKTO_DOC_ID", arrDependDoc(i + 1))
                    idx += 1 : params.SetInt(idx, "DEPENDON", 1)
                    If Not m_oDba.DeleteTable("ES_DMDOC_LINK", params) Then
                        m_err.CheckExecIsOk(m_oDba, ToString)
                        Return False
                    End If
                Next
            End If
            If TDependStr <> "" Then
                Dim arrDependDoc As String() = Split(TDependStr, ",")
                Dim idx As Integer = -1
                Dim params As cESParams
                Dim i As Integer
                ' Inserts run after all deletes, so a pair present in both lists is removed and
                ' then added back.
                For i = 0 To UBound(arrDependDoc) Step 2
                    params = New cESParams
                    idx = -1
                    idx += 1 : params.SetInt(idx, "DOC_ID", arrDependDoc(i))
                    idx += 1 : params.SetInt(idx, "LINKTO_DOC_ID", arrDependDoc(i + 1))
                    idx += 1 : params.SetInt(idx, "DEPENDON", 1)
                    If Not m_oDba.InsertTable("ES_DMDOC_LINK", params) Then
                        m_err.CheckExecIsOk(m_oDba, ToString)
                        Return False
                    End If
                Next
            End If
            ' Nothing commits before this point, so a failed delete or insert stops before any
            ' link change is committed.
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba)
                Return False
            End If
            Return True
        Catch excp As COMException
            m_err.SetError(excp)
        Catch excp As Exception
            m_err.SetError(20402, excp.Message)
        End Try
        Return False
    End Function
End Class
