' Manages one stored document. It loads a row from the ES_V_DMDOC view into private fields, and it
' moves the document's file between a local folder and repository storage through
' NfsWrapper.Instance. Add, CheckIn, Rename and Delete follow one order: they stage row changes on
' m_oDba, commit once, and only then update the in-memory fields, write a DmLog entry and handle
' the storage files left over. Check-in and rename first archive the current revision into
' ES_DMDOC_HISTORY and prune older history, then raise REVISION in SQL and mirror that in memory
' with ReChangeDocInfo. A DmDocLocal object records, per user, which revision sits at which local
' path with which CRC and kk. Check-in compares that kk with the one loaded from the row.
' Dependency links are DOC_ID/LINKTO_DOC_ID pairs in ES_DMDOC_LINK.
Imports System.IO
Imports ESCore
Imports ClESNFsLib
Imports CLDBCommon


Namespace ESDm
    ''' <summary>
    ''' DOC_ID is the IBoHasKey key. Most public operations report failure by returning False (or
    ''' exiting a Sub) and leaving the reason in m_err rather than throwing; COMException and other
    ''' exceptions are caught and turned into m_err entries. Callers should therefore check the
    ''' return value and then read m_err instead of relying on exceptions.
    ''' </summary>
    Public Class DmDoc
        Inherits Bo
        Implements IBoHasKey

        ''' <summary>
        ''' 构造函数
        ''' </summary>
        ''' <param name="connState">连接状态对象</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal connState As cESTypeConnState, Optional ByVal otherDb As String = "")
            ' Only connects; Init is not called, so the field initialisers stand: DocId 0,
            ' revision 1 and empty strings, until GetOne or SetPropFromRs loads a row.
            MyBase.New(connState, otherDb)
        End Sub

        ''' <summary>
        ''' Builds an object from values already in hand and forwards them all to Init in the same
        ''' order. The three extra arguments Init accepts (checkout computer name, computer IP and
        ''' kk) are always passed as empty strings here.
        ''' </summary>
        Public Sub New(Optional ByVal doc_id As Integer = 0, _
                       Optional ByVal revision As Integer = 0, _
                       Optional ByVal repository_id As Integer = 0, _
                       Optional ByVal folder_id As Integer = 0, _
                       Optional ByVal doc_name As String = "", _
                       Optional ByVal filename_user As String = "", _
                       Optional ByVal phyurl As String = "", _
                       Optional ByVal version As String = "", _
                       Optional ByVal caxdoctype As Integer = 0, _
                       Optional ByVal operator_id As Integer = 0, _
                       Optional ByVal operator_name As String = "", _
                       Optional ByVal operate_time As Date = #1/1/1900#, _
                       Optional ByVal size_g As Integer = 0, _
                       Optional ByVal size_m As Integer = 0, _
                       Optional ByVal size_kb As Integer = 0, _
                       Optional ByVal crc As String = "", _
                       Optional ByVal state As Integer = 0, _
                       Optional ByVal ext As String = "", _
                       Optional ByVal checkout_by_id As Integer = 0, _
                       Optional ByVal checkout_by_name As String = "", _
                       Optional ByVal checkout_time As Date = #1/1/1900#, _
                       Optional ByVal creator_id As Integer = 0, _
                       Optional ByVal creator_name As String = "", _
                       Optional ByVal create_time As Date = #1/1/1900#, _
                       Optional ByVal path_id As String = "", _
                       Optional ByVal path_name As String = "", _
                       Optional ByVal folder_name As String = "", _
                       Optional ByVal repository_name As String = "", _
                       Optional ByVal file_id As Integer = 0)

            Init(doc_id, revision, repository_id, folder_id, doc_name, _
                filename_user, phyurl, version, caxdoctype, operator_id, _
                operator_name, operate_time, size_g, size_m, size_kb, _
                crc, state, ext, checkout_by_id, checkout_by_name, _
                checkout_time, creator_id, creator_name, create_time, _
                 path_id, path_name, folder_name, repository_name, file_id, "", "", "")

        End Sub

        ''' <summary>
        ''' Overwrites every persisted field and recomputes the derived state, so it also serves to
        ''' reload the object from a record through SetPropFromRs. m_sLocalCheckOut_kk,
        ''' m_nLocalRevision, m_oDmDocLocal and m_oRepository are not touched, so they keep whatever
        ''' earlier calls left in them.
        ''' </summary>
        Public Sub Init(Optional ByVal doc_id As Integer = 0, _
                        Optional ByVal revision As Integer = 0, _
                        Optional ByVal repository_id As Integer = 0, _
                        Optional ByVal folder_id As Integer = 0, _
                        Optional ByVal doc_name As String = "", _
                        Optional ByVal filename_user As String = "", _
                        Optional ByVal phyurl As String = "", _
                        Optional ByVal version As String = "", _
                        Optional ByVal caxdoctype As Integer = 0, _
                        Optional ByVal operator_id As Integer = 0, _
                        Optional ByVal operator_name As String = "", _
                        Optional ByVal operate_time As Date = #1/1/1900#, _
                        Optional ByVal size_g As Integer = 0, _
                        Optional ByVal size_m As Integer = 0, _
                        Optional ByVal size_kb As Integer = 0, _
                        Optional ByVal crc As String = "", _
                        Optional ByVal state As Integer = 0, _
                        Optional ByVal ext As String = "", _
                        Optional ByVal checkout_by_id As Integer = 0, _
                        Optional ByVal checkout_by_name As String = "", _
                        Optional ByVal checkout_time As Date = #1/1/1900#, _
                        Optional ByVal creator_id As Integer = 0, _
                        Optional ByVal creator_name As String = "", _
                        Optional ByVal create_time As Date = #1/1/1900#, _
                        Optional ByVal path_id As String = "", _
                        Optional ByVal path_name As String = "", _
                        Optional ByVal folder_name As String = "", _
                        Optional ByVal repository_name As String = "", _
                        Optional ByVal file_id As Integer = 0, _
                        Optional ByVal checkOut_computer_name As String = "", _
                        Optional ByVal checkOut_computer_id As String = "", _
                        Optional ByVal checkout_kk As String = "")

            m_nDocId = doc_id
            m_iRevision = revision
            m_nRepositoryId = repository_id
            m_nFolderId = folder_id
            m_sDocName = doc_name
            m_sFilenameUser = filename_user
            m_sPhyurl = phyurl
            m_sVersion = version
            m_nCaxdoctype = caxdoctype
            m_nLastOperatorId = operator_id

            m_sLastOperatorName = operator_name
            m_dtLastOperateTime = operate_time
            m_nSizeG = size_g
            m_nSizeM = size_m
            m_nSizeKb = size_kb
            m_sCrc = crc
            m_nState = state
            m_sExt = ext
            m_nCheckoutById = checkout_by_id
            m_sCheckoutByName = checkout_by_name

            m_dtCheckoutTime = checkout_time
            m_nCreatorId = creator_id
            m_sCreatorName = creator_name
            m_dtCreateTime = create_time
            m_sPathId = path_id
            m_sPathName = path_name
            m_sFolderName = folder_name
            m_sRepositoryName = repository_name
            m_nFileId = file_id
            ' The dependency list, local path and local CRC belong to an earlier load or download,
            ' so every Init forgets them. GetOne refills the local values only when called with
            ' getDocLocalInfo True.
            m_sDependDocIds = ""
            m_sLocalPath = ""

            m_sLocalCrc = ""
            m_sCheckOutComputerName = checkOut_computer_name
            m_sCheckOutComputerIp = checkOut_computer_id
            m_sCheckOut_kk = checkout_kk

            ' A non-zero ID is taken to mean the row already exists. CheckFileUserNameIsUnique
            ' uses this flag to decide whether to exclude the document's own row from its
            ' duplicate search.
            m_bExistsDb = (m_nDocId <> 0)
            ' The size text is derived here from the three size parts. Later changes to sizeG,
            ' sizeM or sizeKB, including those made by SaveFile2Nfs during Add or CheckIn, do not
            ' reach fileSizeSpec until Init runs again.
            m_sFileSizeSpec = PubFunc.GetFileSizeSpec(m_nSizeG, m_nSizeM, m_nSizeKb)

        End Sub
        ''' <summary>
        ''' 文档Id。属性返回主键实现。
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>该属性用于实现主键。DmDoc类的主键为DocId.</remarks>
        Public ReadOnly Property Key As Object Implements IBoHasKey.Key
            Get
                ' Returns the Integer DOC_ID boxed as Object. An object not yet stored reports 0
                ' here until SetProps2Addnew allocates an ID.
                Return m_nDocId
            End Get
        End Property

        ''' <summary>
        ''' 系统生成，标识一个文档。在获取该文档时，如该草图之下有属于它的文件则它们被获取。
        ''' </summary>
        ''' <remarks></remarks>
        Private m_nDocId As Integer = 0

        ''' <summary>
        ''' 文档历史版本(修订次数)
        ''' </summary>
        ''' <remarks></remarks>
        Private m_iRevision As Integer = 1

        Public ReadOnly Property fileSizeSpec As String
            Get
                Return m_sFileSizeSpec
            End Get
        End Property

        Private m_sFileSizeSpec As String = ""


        ''' <summary>
        ''' Setting docId changes the key and the row that every later database call targets. It
        ''' does not update m_bExistsDb, which only Init and CheckFileUserNameIsUnique maintain.
        ''' </summary>
        Public Property docId As Integer
            Get
                Return m_nDocId
            End Get
            Set(ByVal value As Integer)
                m_nDocId = value
            End Set
        End Property

        ''' <summary>
        ''' Revision as last read or written. CanCheckOutOrCancel overwrites it from ES_DMDOC before
        ''' each operation it guards, and ReChangeDocInfo raises it by one after a committed
        ''' check-in or rename.
        ''' </summary>
        Public Property revision As Integer
            Get
                Return m_iRevision
            End Get
            Set(ByVal value As Integer)
                m_iRevision = value
            End Set
        End Property

        ''' <summary>
        ''' 存储地ID,草图库/文档库标志
        ''' </summary>
        ''' <remarks></remarks>
        Private m_nRepositoryId As Integer = 0

        ''' <summary>
        ''' Chooses which repository's storage NfsWrapper reads, writes and deletes in. It is also
        ''' the repository that DownLoad and CheckForCheckIn load to read the read-only and history
        ''' settings.
        ''' </summary>
        Public Property repositoryId As Integer
            Get
                Return m_nRepositoryId
            End Get
            Set(ByVal value As Integer)
                m_nRepositoryId = value
            End Set
        End Property

        ''' <summary>
        ''' 所属文件夹ID
        ''' </summary>
        ''' <remarks></remarks>
        Private m_nFolderId As Integer = 0

        ''' <summary>
        ''' CheckFileUserNameIsUnique and AddLinkWithPrtFile limit their FILENAME_USER lookups to
        ''' this folder. ChangeFolder writes a new value to the row and then reloads the whole
        ''' object.
        ''' </summary>
        Public Property folderId As Integer
            Get
                Return m_nFolderId
            End Get
            Set(ByVal value As Integer)
                m_nFolderId = value
            End Set
        End Property

        ''' <summary>
        ''' 草图名称
        ''' </summary>
        ''' <remarks></remarks>
        Private m_sDocName As String = ""


        Public Property docName As String
            Get
                Return m_sDocName
            End Get
            Set(ByVal value As String)
                m_sDocName = value
            End Set
        End Property

        ''' <summary>
        ''' 自定义属性，由用户输入。用户命名
        ''' </summary>
        ''' <remarks></remarks>
        Private m_sFilenameUser As String = ""

        ''' <summary>
        ''' The file name users see. Storage file names are built from it by TrunckDocFileName, and
        ''' local names are built from it by PubFunc.RealFileName together with caxDocType.
        ''' </summary>
        Public Property filenameUser As String
            Get
                Return m_sFilenameUser
            End Get
            Set(ByVal value As String)
                m_sFilenameUser = value
            End Set
        End Property

        ''' <summary>
        ''' Storage path of the current revision's file, relative to the repository root.
        ''' GetDocLocalFilePath produces it under the trunk folder. DownLoad fetches this path, and
        ''' check-in or a renaming copy replaces it, after which the old file is deleted.
        ''' </summary>
        Private m_sPhyurl As String = ""

        Public Property phyurl As String
            Get
                Return m_sPhyurl
            End Get
            Set(ByVal value As String)
                m_sPhyurl = value
            End Set
        End Property

        Private m_sVersion As String = ""

        ''' <summary>
        ''' Text form of the revision. SetProps2Addnew sets "1", InsertDoNewRevision4Update stores
        ''' REVISION+1 in the VERSION column, and ReChangeDocInfo keeps the field equal to
        ''' m_iRevision.ToString.
        ''' </summary>
        Public Property version As String
            Get
                Return m_sVersion
            End Get
            Set(ByVal value As String)
                m_sVersion = value
            End Set
        End Property

        ''' <summary>
        ''' CRC as stored on the row. DownLoad records it in the local store and copies it into
        ''' m_sLocalCrc, treating the downloaded file as identical to the server copy without
        ''' recomputing it.
        ''' </summary>
        Private m_sCrc As String = ""

        Public Property crc As String
            Get
                Return m_sCrc
            End Get
            Set(ByVal value As String)
                m_sCrc = value
            End Set
        End Property

        ''' <summary>
        ''' Compared against CESENUM_DMDOC_STATE values. It is kDmDocStateCheckedout while a user
        ''' holds the document, and kDmDocStateReadonly after a cancel or after a check-in that
        ''' releases the checkout.
        ''' </summary>
        Private m_nState As Integer = 0

        Public Property state As Integer
            Get
                Return m_nState
            End Get
            Set(ByVal value As Integer)
                m_nState = value
            End Set
        End Property

        ''' <summary>
        ''' 文档所属草图类别
        ''' </summary>
        ''' <remarks></remarks>
        Private m_nCaxdoctype As Integer = 0

        ''' <summary>
        ''' Document type. PubFunc.RealFileName uses it to shape local names. TrunckDocFileName
        ''' passes the user file name through PubFunc.ProFileNameNoVer when this equals
        ''' CaxDocTypeDm.ctdmProe.
        ''' </summary>
        Public Property caxDocType As Integer
            Get
                Return m_nCaxdoctype
            End Get
            Set(ByVal value As Integer)
                m_nCaxdoctype = value
            End Set
        End Property

        Private m_sExt As String = ""

        Public Property ext As String
            Get
                Return m_sExt
            End Get
            Set(ByVal value As String)
                m_sExt = value
            End Set
        End Property

        ''' <summary>
        ''' User holding the checkout, 0 when none. DownLoad skips the read-only marking when this
        ''' equals the logged-in user, and check-in mode in CanCheckOutOrCancel requires that match.
        ''' </summary>
        Private m_nCheckoutById As Integer = 0

        Public Property checkoutById As Integer
            Get
                Return m_nCheckoutById
            End Get
            Set(ByVal value As Integer)
                m_nCheckoutById = value
            End Set
        End Property

        Private m_sCheckoutByName As String = ""

        Public Property checkoutByName As String
            Get
                Return m_sCheckoutByName
            End Get
            Set(ByVal value As String)
                m_sCheckoutByName = value
            End Set
        End Property

        Private m_dtCheckoutTime As Date = #1/1/1900#

        Public Property checkoutTime As Date
            Get
                Return m_dtCheckoutTime
            End Get
            Set(ByVal value As Date)
                m_dtCheckoutTime = value
            End Set
        End Property

        Private m_nCreatorId As Integer = 0

        Public Property creatorId As Integer
            Get
                Return m_nCreatorId
            End Get
            Set(ByVal value As Integer)
                m_nCreatorId = value
            End Set
        End Property

        Private m_sCreatorName As String = ""

        Public Property creatorName As String
            Get
                Return m_sCreatorName
            End Get
            Set(ByVal value As String)
                m_sCreatorName = value
            End Set
        End Property

        Private m_dtCreateTime As Date = #1/1/1900#

        Public Property createTime As Date
            Get
                Return m_dtCreateTime
            End Get
            Set(ByVal value As Date)
                m_dtCreateTime = value
            End Set
        End Property

        Private m_nLastOperatorId As Integer = 0

        Public Property lastOperatorId As Integer
            Get
                Return m_nLastOperatorId
            End Get
            Set(ByVal value As Integer)
                m_nLastOperatorId = value
            End Set
        End Property

        Private m_sLastOperatorName As String = ""

        Public Property lastOperatorName As String
            Get
                Return m_sLastOperatorName
            End Get
            Set(ByVal value As String)
                m_sLastOperatorName = value
            End Set
        End Property

        ''' <summary>
        ''' Set locally to Now by LastModifiedInfoHasChanged. The row instead takes the value from
        ''' DBPub.SqlFuncDateTime, so this field is not read back from the database after a write.
        ''' </summary>
        Private m_dtLastOperateTime As Date = #1/1/1900#

        Public Property lastOperateTime As Date
            Get
                Return m_dtLastOperateTime
            End Get
            Set(ByVal value As Date)
                m_dtLastOperateTime = value
            End Set
        End Property

        Private m_nSizeG As Integer = 0

        Public Property sizeG As Integer
            Get
                Return m_nSizeG
            End Get
            Set(ByVal value As Integer)
                m_nSizeG = value
            End Set
        End Property

        Private m_nSizeM As Integer = 0

        Public Property sizeM As Integer
            Get
                Return m_nSizeM
            End Get
            Set(ByVal value As Integer)
                m_nSizeM = value
            End Set
        End Property

        ''' <summary>
        ''' sizeKB is kept in the SIZE_B column: InsertDb and InsertDoNewRevision4Update write it
        ''' there, and SetPropFromRs reads it back from there into size_kb.
        ''' </summary>
        Private m_nSizeKb As Integer = 0

        Public Property sizeKB As Integer
            Get
                Return m_nSizeKb
            End Get
            Set(ByVal value As Integer)
                m_nSizeKb = value
            End Set
        End Property

        ''' <summary>
        ''' Passed to every DmLog entry written by this class, together with the repository ID and
        ''' the current revision.
        ''' </summary>
        Private m_sPathId As String = ""

        Public Property pathId As String
            Get
                Return m_sPathId
            End Get
            Set(ByVal value As String)
                m_sPathId = value
            End Set
        End Property

        Private m_sPathName As String = ""

        ''' <summary>
        ''' Repository folder path of the document. DownLoad appends it to the local root unless
        ''' saveAs is set, so downloads land in a local copy of the repository folder tree. Download
        ''' and operation log texts also include it.
        ''' </summary>
        Public Property pathName As String
            Get
                Return m_sPathName
            End Get
            Set(ByVal value As String)
                m_sPathName = value
            End Set
        End Property

        Private m_sFolderName As String = ""

        Public Property folderName As String
            Get
                Return m_sFolderName
            End Get
            Set(ByVal value As String)
                m_sFolderName = value
            End Set
        End Property

        Private m_sRepositoryName As String = ""

        Public Property repositoryName As String
            Get
                Return m_sRepositoryName
            End Get
            Set(ByVal value As String)
                m_sRepositoryName = value
            End Set
        End Property

        ''' <summary>
        ''' History row ID. InsertDocHistory allocates one from kSysIdDmFileId only while this is 0
        ''' and keeps the stored value afterwards.
        ''' </summary>
        Private m_nFileId As Integer = 0

        Public Property fileId As Integer
            Get
                Return m_nFileId
            End Get
            Set(ByVal value As Integer)
                m_nFileId = value
            End Set
        End Property


        ''' <summary>
        ''' 本地完全文件名。
        ''' </summary>
        ''' <remarks></remarks>
        Private m_sLocalPath As String = ""
        ''' <summary>
        ''' Full local file name. DownLoad sets it before fetching the file and LoadDocLocalInfo
        ''' refills it from the local store. SetLocalFileReadonly, CanCheckIn and
        ''' InsertDoNewRevision4Update read it.
        ''' </summary>
        Public Property localPath As String
            Get
                Return m_sLocalPath
            End Get
            Set(ByVal value As String)
                m_sLocalPath = value
            End Set
        End Property


        ''' <summary>
        ''' 本地文件的CRC。
        ''' </summary>
        ''' <remarks></remarks>
        Private m_sLocalCrc As String = ""
        Public Property localCRC As String
            Get
                Return m_sLocalCrc
            End Get
            Set(ByVal value As String)
                m_sLocalCrc = value
            End Set
        End Property

        ''' <summary>
        ''' 本次检出时的计算机名
        ''' </summary>
        ''' <remarks></remarks>
        Private m_sCheckOutComputerName As String = ""
        ''' <summary>
        ''' CheckOut fills this and the IP from m_oConnState.clientInfo just before DmOpByDocTool
        ''' writes them to the row. Clearing the checkout columns on the row leaves these fields as
        ''' they are.
        ''' </summary>
        Public Property CheckOutComputerName As String
            Get
                Return m_sCheckOutComputerName
            End Get
            Set(ByVal value As String)
                m_sCheckOutComputerName = value
            End Set
        End Property

        ''' <summary>
        ''' 本次检出时的计算机的IP
        ''' </summary>
        ''' <remarks></remarks>
        Private m_sCheckOutComputerIp As String = ""
        Public Property CheckOutComputerIp As String
            Get
                Return m_sCheckOutComputerIp
            End Get
            Set(ByVal value As String)
                m_sCheckOutComputerIp = value
            End Set
        End Property

        ''' <summary>
        ''' 本地化对象
        ''' </summary>
        ''' <remarks></remarks>
        Private m_oDmDocLocal As DmDocLocal

        ''' <summary>
        ''' 实际签出时有一个随机码
        ''' </summary>
        ''' <remarks></remarks>
        Private m_sCheckOut_kk As String
        ''' <summary>
        ''' Value from PubFunc.GetRandDocCheckOut, made fresh for each CheckOut. It goes both to the
        ''' row (CHECKOUT_KK) and to the local record. Check-in mode compares it with
        ''' LocalCheckOut_kk, which ties a check-in to the checkout that produced the local file.
        ''' </summary>
        Public Property CheckOut_kk As String
            Get
                Return m_sCheckOut_kk
            End Get
            Set(ByVal value As String)
                m_sCheckOut_kk = value
            End Set
        End Property

        ''' <summary>
        ''' 本地信息中读入的checkout_kk
        ''' </summary>
        ''' <remarks></remarks>
        Private m_sLocalCheckOut_kk As String
        ''' <summary>
        ''' Filled only by LoadDocLocalInfo, and Init leaves it alone. It must be loaded (for
        ''' example by GetOne with getDocLocalInfo True) before CheckIn, or the kk comparison sees
        ''' whatever value it last held.
        ''' </summary>
        Public Property LocalCheckOut_kk As String
            Get
                Return m_sLocalCheckOut_kk
            End Get
            Set(ByVal value As String)
                m_sLocalCheckOut_kk = value
            End Set
        End Property

        ''' <summary>
        ''' Revision recorded in the local store for this user, filled by LoadDocLocalInfo.
        ''' </summary>
        Private m_nLocalRevision As Integer
        Public Property LocalRevision As Integer
            Get
                Return m_nLocalRevision
            End Get
            Set(ByVal value As Integer)
                m_nLocalRevision = value
            End Set
        End Property

        ''' <summary>
        ''' 文档所属的存储库
        ''' </summary>
        ''' <remarks></remarks>
        Private m_oRepository As DmRepository


        ''' <summary>
        ''' 连接到指定的数据库。
        ''' </summary>
        ''' <param name="connState">连接状态对象。</param>
        ''' <param name="otherDb">如果为空则按缺省的数据库连接。</param>
        ''' <returns>返回真表示成功否则表示失败。</returns>
        ''' <remarks>
        ''' Connect：成功则返回True。<br></br>
        ''' </remarks>
        Public Overrides Function Connect(ByVal connState As cESTypeConnState, Optional ByVal otherDb As String = "") As Boolean
            ' The base connection is opened first. If the storage connection then reports failure,
            ' the method still returns True when m_err.CheckExecIsOk finds no error recorded on
            ' NfsWrapper.Instance, so a failure fails the call only when an error is actually
            ' recorded.
            If Not MyBase.Connect(connState, otherDb) Then
                Return False
            End If

            If Not NfsWrapper.Instance.Connect(connState) Then
                If Not m_err.CheckExecIsOk(NfsWrapper.Instance) Then
                    Return False
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' 获取指定文档的信息。一个草图有多个文档则只获取这个草图的头文件。
        ''' 如果以后需要获取其它的文件则可以为这个草图加指定的文件名，利用带filename的
        ''' get_one。如果获取的文档是草图文档但它在nfs中没有找到原素文件则返回成功，但
        ''' 调用DownLoad操作时会报错。
        ''' </summary>
        ''' <param name="docId">文档ID。</param>
        ''' <returns>知否获取成功。</returns>
        ''' <remarks>
        ''' </remarks>
        Public Function GetOne(ByVal docId As Integer, Optional ByVal getDocLocalInfo As Boolean = False) As Boolean
            ' Reads the full row from the ES_V_DMDOC view, which also supplies names such as
            ' PATH_NAME, FOLDER_NAME and REPOSITORY_NAME that ES_DMDOC itself is not read for
            ' here. The row is then loaded through SetPropFromRs.
            Dim rs As IESRecordset
            Dim PPaSet As cESParams
            Try
                m_err.Reset()

                PPaSet = New cESParams()
                PPaSet.SetInt(0, "DOC_ID", docId)

                rs = m_oDba.SelectTable("ES_V_DMDOC", "*", PPaSet)
                If Me.m_err.CheckExecIsOk(Me.m_oDba, Me.ToString()) = False Then
                    GetOne = False
                    Exit Function
                End If

                ' An empty result becomes kCesErrDmDocNotExists naming the requested ID. The
                ' object keeps its previous field values, because SetPropFromRs is never reached.
                If rs.eof Then
                    m_err.SetError(kCesErrDmDocNotExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1007"), docId))
                    Return False
                End If

                SetPropFromRs(rs)
                ' Local info is loaded after SetPropFromRs because Init clears m_sLocalPath and
                ' m_sLocalCrc. The reverse order would wipe what LoadDocLocalInfo had just read.
                If (getDocLocalInfo = True) Then
                    If LoadDocLocalInfo() = False Then
                        Return False
                    End If
                End If

            Catch ex As System.Runtime.InteropServices.COMException
                m_err.SetError(ex)
                Return False
            Catch ex As Exception
                m_err.SetError(kCesErrDmDocFnGetOne, ex.Message)
                Return False
            End Try

            Return True

        End Function

        ''' <summary>
        ''' 读取数据集中的当前记录来设定对象的属性值。
        ''' </summary>
        ''' <param name="rs">数据集对象。</param>
        ''' <remarks></remarks>
        Public Sub SetPropFromRs(ByVal rs As IESRecordset)

            ' Maps each column by name with the given typed default, then runs Init. A record
            ' lacking DOC_ID therefore yields DocId 0 and m_bExistsDb False. The three
            ' CHECKOUT_COMPUTER and CHECKOUT_KK columns fill the fields the other constructor
            ' leaves empty.
            Init(rs.fieldsInt("DOC_ID", 0), _
                rs.fieldsInt("REVISION", 0), _
                rs.fieldsInt("REPOSITORY_ID", 0), _
                rs.fieldsInt("FOLDER_ID", 0), _
                rs.fieldsText("DOC_NAME", ""), _
                rs.fieldsText("FILENAME_USER", ""), _
                rs.fieldsText("PHYURL", ""), _
                rs.fieldsText("VERSION", ""), _
                rs.fieldsInt("CAXDOCTYPE", 0), _
                rs.fieldsInt("OPERATOR_ID", 0), _
                rs.fieldsText("OPERATOR_NAME", ""), _
                rs.fieldsDate("OPERATE_TIME", #1/1/1900#), _
                rs.fieldsInt("SIZE_G", 0), _
                rs.fieldsInt("SIZE_M", 0), _
                rs.fieldsInt("SIZE_B", 0), _
                rs.fieldsText("CRC", ""), _
                rs.fieldsInt("STATE", 0), _
                rs.fieldsText("EXT", ""), _
                rs.fieldsInt("CHECKOUT_BY_ID", 0), _
                rs.fieldsText("CHECKOUT_BY_NAME", ""), _
                rs.fieldsDate("CHECKOUT_TIME", #1/1/1900#), _
                rs.fieldsInt("CREATOR_ID", 0), _
                rs.fieldsText("CREATOR_NAME", ""), _
                rs.fieldsDate("CREATE_TIME", #1/1/1900#), _
                rs.fieldsText("PATH_ID", ""), _
                rs.fieldsText("PATH_NAME", ""), _
                rs.fieldsText("FOLDER_NAME", ""), _
                rs.fieldsText("REPOSITORY_NAME", ""), _
                rs.fieldsInt("FILE_ID", 0), _
                rs.fieldsText("CHECKOUT_COMPUTER_NAME", ""), _
                rs.fieldsText("CHECKOUT_COMPUTER_IP", ""), _
                rs.fieldsText("CHECKOUT_KK", ""))

        End Sub


        ''' <summary>
        ''' 检查文档的FileUserName在本文件夹下的唯一性。
        ''' </summary>
        ''' <param name="fileUserName">文件名，为空则用m_sfilenameUser，否则用本值
        ''' 校验。</param>
        ''' <param name="forAddDependDoc">文件为自动增加的依附文档时为True,
        ''' 不为则传入False。</param>
        ''' <returns>唯一性检验通过则返回true，否则返回false，一般是同名文档
        ''' 已经存在了。</returns>
        ''' <remarks>如果未通过则返回False，错误描述说同名文件不能增加。</remarks>
        Public Function CheckFileUserNameIsUnique(Optional ByVal fileUserName As String = "", Optional ByVal forAddDependDoc As Boolean = False) As Boolean
            Dim sSql As String
            Dim rs As IESRecordset
            Dim PPaSet As cESParams
            Dim arg1 As Integer


            Try

                Me.m_err.Reset()

                PPaSet = New cESParams()
                arg1 = -1

                '文件名检验时，一定是自己的文件
                Dim sCheckFilename As String
                ' An empty argument falls back to filenameUser, so callers can test either the
                ' current name or a proposed new one without changing the object first.
                If (fileUserName = "") Then
                    sCheckFilename = m_sFilenameUser
                Else
                    sCheckFilename = fileUserName
                End If

                rs = Nothing

                '找是否有文档的fileusername和本文档重名
                '不能增加同名文件。
                sSql = "select DOC_ID from ES_DMDOC where FILENAME_USER= ?"

                ' Parameters are added in the same order as the ? markers are appended to sSql.
                ' arg1 tracks that position and becomes 0 on its first increment, then 1 and 2.
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "FILENAME_USER", sCheckFilename)

                '暂时只考虑一个文件夹不允许存在两个同名文件,而不考虑是否在不同的草图下
                sSql = sSql & " and FOLDER_ID= ?"

                arg1 = arg1 + 1
                PPaSet.SetInt(arg1, "FOLDER_ID", m_nFolderId)

                ' A new object matches any row with the name. A stored one excludes its own
                ' DOC_ID, so checking an unchanged name does not find itself. Example: doc 12 in
                ' folder 7 named a.dwg binds ('a.dwg', 7, 12) in that order.
                If m_bExistsDb = False Then
                    rs = Me.m_oDba.ExecQuery(sSql, PPaSet)
                Else
                    sSql = sSql & " and DOC_ID<> ? "

                    arg1 = arg1 + 1
                    PPaSet.SetInt(arg1, "DOC_ID", m_nDocId)

                    rs = Me.m_oDba.ExecQuery(sSql, PPaSet)
                End If
                If Me.m_err.CheckExecIsOk(Me.m_oDba) = False Then
                    CheckFileUserNameIsUnique = False
                    Exit Function
                End If

                If rs.rowCount = 0 Then
                    CheckFileUserNameIsUnique = True
                    Exit Function
                Else
                    ' In dependent-document mode a match is not an error. The object adopts the
                    ' first matching DOC_ID and marks itself as existing, and the False return
                    ' tells the caller the document is already stored rather than that the check
                    ' failed.
                    If forAddDependDoc Then
                        '就是这个文件
                        m_nDocId = rs.fieldsInt(0, 0)
                        m_bExistsDb = (m_nDocId <> 0)
                        CheckFileUserNameIsUnique = False
                        Exit Function
                    End If


                    ' In normal mode the duplicate becomes a kCesErrDmDocNameExists error naming
                    ' the checked file. Control then falls through to the final Return False.
                    Me.m_err.SetError(kCesErrDmDocNameExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1008"), sCheckFilename), Me.ToString())
                End If

            Catch ex As System.Runtime.InteropServices.COMException
                Me.m_err.SetError(ex)
            Catch ex As Exception
                Me.m_err.SetError(20404, ex.Message)
            End Try

            ' Reached after a duplicate or after any caught exception. Only an empty result set
            ' returns True.
            Return False
        End Function

        ''' <summary>
        ''' 增加Doc但并不为它增加草图。
        ''' </summary>
        ''' <param name="localPath">本地文件全路径名，它是实体，
        ''' 不是连接。</param>
        ''' <param name="dependOnDocs">缺省为空，多个依附文档id用逗号隔开。</param>
        ''' <param name="rcId"></param>
        ''' <param name="rtId"></param>
        ''' <param name="docMatch">缺省每个文档只有一个rc,</param>
        ''' <returns>是否增加成功。</returns>
        ''' <remarks></remarks>
        Public Function Add(ByVal localPath As String, _
                            Optional ByVal keepCheckedOut As Boolean = False, _
                            Optional ByVal CheckOutPath As String = "", _
                            Optional ByVal dependOnDocs As String = "", _
                            Optional ByVal rcId As String = "", _
                            Optional ByVal rtId As String = "", _
                            Optional ByVal docMatch As CesEnum_DocMatch = CesEnum_DocMatch.EveryDocHasOneRc _
                            ) As Boolean
            Try
                m_err.Reset()
                ' A fresh accessor from NewDBAForRPC carries the ES_DMDOC insert, RC rows and
                ' dependency links. None of those helpers commits, so the one CommitTrans call
                ' below applies them.
                m_oDba = NewDBAForRPC()


                ' Must run first: it assigns the DocId and revision 1 that both the storage file
                ' name and the inserted row use.
                If (Not Me.SetProps2Addnew()) Then
                    Return False
                End If

                ' Uploading before InsertDb matters because SaveFile2Nfs fills m_sPhyurl (passed
                ' ByRef) and the size fields that the insert then writes to the row.
                If (Not SaveFile2Nfs(m_nRepositoryId, localPath, m_nDocId, m_iRevision, m_sFilenameUser, m_sPhyurl)) Then
                    Return False
                End If

                If (Not InsertDb()) Then
                    Return False
                End If

                If Not String.IsNullOrEmpty(rcId) Then
                    ' InsertRCs records m_iRevision+1 for per-revision RCs, so it is lowered by one
                    ' for the call and the new document's revision is recorded.
                    m_iRevision = m_iRevision - 1
                    Dim rcOk As Boolean
                    Try
                        rcOk = InsertRCs(m_oDba, rcId, rtId, docMatch)
                    Finally
                        m_iRevision = m_iRevision + 1
                    End Try
                    If (Not rcOk) Then
                        Return False
                    End If
                End If

                ' An empty dependOnDocs keeps any list already held in m_sDependDocIds. With no
                ' list at all, nothing is inserted and the call succeeds.
                If (Not InsertDependDocLinks(dependOnDocs, m_oDba)) Then
                    Return False
                End If

                '更新数据库
                If Not m_oDba.CommitTrans() Then

                    Me.m_err.CheckExecIsOk(Me.m_oDba)
                    Return False
                End If

                '记录日志
                AddLog()

                ' Checkout runs only after the add is committed and logged, as a separate
                ' operation with its own state checks, download and immediate commit.
                If (keepCheckedOut) Then    'add之后checkout
                    Me.CheckOut(CheckOutPath)

                End If

                Return True


            Catch ex As System.Runtime.InteropServices.COMException
                Me.m_err.SetError(ex)
            Catch ex As Exception
                Me.m_err.SetError(kCesErrDmDocFnAdd, ex.Message)
            End Try

            Return False
        End Function


        ''' <summary>
        ''' 下载doc的头文件到本地目录的子目录中。
        ''' </summary>
        ''' <param name="localFolder">本地文件夹。</param>
        ''' <param name="needCheckReadOnly">为true表示要检查只读属性。</param>
        ''' <param name="saveAs">为true时不在本地文件夹后追加文档的路径名。</param>
        ''' <returns>返回true表示成功否则表示失败。</returns>
        ''' <remarks>不要两次download，否则第二次报错说已经有这个文件了</remarks>
        Public Function DownLoad(ByVal localFolder As String, _
                                 Optional ByVal needCheckReadOnly As Boolean = True, _
                                 Optional ByVal saveAs As Boolean = False) As Boolean
            Dim realFileName As String

            Try
                m_err.Reset()


                Dim localFolderFull As String = localFolder
                PubFunc.AppendPathSplitChar(localFolderFull, "\")

                ' Without saveAs, the document's pathName is appended to the root, so each file
                ' goes under its repository folder path. With saveAs, the caller's folder is the
                ' target as given.
                If Not saveAs Then
                    localFolderFull = localFolderFull + m_sPathName   '一个草图下的所有的doc有相同的路径
                End If


                ' The on-disk name comes from PubFunc.RealFileName, which also receives the
                ' document type and the target folder, so it can differ from filenameUser.
                realFileName = PubFunc.RealFileName(m_nCaxdoctype, localFolderFull, m_sFilenameUser)

                ' Set before the transfer, so localPath holds the intended path even when GetFile
                ' fails.
                m_sLocalPath = localFolderFull & "\" & realFileName

                If Not GetFile(m_nRepositoryId, localFolderFull, realFileName, m_sPhyurl) Then

                    Return False
                End If

                ' CheckOut passes False for the document being checked out, which leaves it
                ' writable. Its dependents and ordinary downloads use the default True.
                If (needCheckReadOnly) Then

                    '任何时候没有checkout时，我们自己的系统应该帮助用户进行check

                    If (checkoutById <> m_oConnState.loginInfo.userId) Then
                        '要检查的文件是所属草图的下面的文件
                        If m_oRepository Is Nothing OrElse m_oRepository.repositoryId <> repositoryId Then
                            ' The repository is loaded once and cached in m_oRepository. It is
                            ' reloaded only when this document's repository ID differs from the
                            ' cached one. If it cannot be loaded, the file is still made read-only
                            ' before False is returned.
                            m_oRepository = New DmRepository(m_oConnState)
                            If Not m_oRepository.GetOne(repositoryId) Then
                                SetLocalFileReadonly(m_sLocalPath)
                                Me.m_err.CheckExecIsOk(m_oRepository)
                                Return False
                            End If
                        End If
                        ' Whether a non-holder's copy becomes read-only is a repository setting.
                        ' The holder's own copy is skipped by the enclosing test.
                        If (m_oRepository.SetFileReadonly) Then
                            SetLocalFileReadonly(m_sLocalPath)
                        End If

                    End If

                End If

                ' Records the download with the current revision, user, local path, server CRC and
                ' kk. CheckOut sets the kk before calling DownLoad, so this record and the row
                ' update that follows carry the same value.
                If Not FgetDmDocLocalObj().Add(m_nDocId, m_iRevision, m_oConnState.loginInfo.userId, m_sLocalPath, m_sCrc, Me.m_sCheckOut_kk) Then
                    Me.m_err.CheckExecIsOk(FgetDmDocLocalObj())
                    Return False
                End If

                m_sLocalCrc = m_sCrc

                Return True

            Catch ex As System.Runtime.InteropServices.COMException
                Me.m_err.SetError(ex)
            Catch ex As Exception
                Me.m_err.SetError(kCesErrDmDocFnDownLoad, ex.Message)
            End Try

            Return False

        End Function


        ''' <summary>
        ''' Checkout草图文档。同时为它的依附文档进行下载。
        ''' </summary>
        ''' <param name="localFolder">本地文件夹，和服务器文件夹完全一样。
        ''' checkout即把最新的版本的文档拷到本地。</param>
        ''' <returns>知否签出成功。</returns>
        ''' <remarks></remarks>
        Public Function CheckOut(ByVal localFolder As String) As Boolean
            Dim depDocs As DmDocs

            Try
                m_err.Reset()


                ' With default flags the check fails only when the row is already checked out. It
                ' also refreshes revision, state and holder from ES_DMDOC, so the download uses
                ' the stored revision.
                If (Not CanCheckOutOrCancel(m_nDocId)) Then
                    Return False
                End If
                ' The kk and client details are set before DownLoad so that the local record and
                ' the later row update by DmOpByDocTool carry identical values.
                m_sCheckOut_kk = PubFunc.GetRandDocCheckOut()
                m_sCheckOutComputerName = Me.m_oConnState.clientInfo.computerName
                m_sCheckOutComputerIp = Me.m_oConnState.clientInfo.ip

                If Not DownLoad(localFolder, False) Then
                    Return False
                End If

                ' Writes the checkout columns and commits at once, so the checkout is in the
                ' database even if dependent downloads fail afterwards.
                If Not DmOpByDocTool(m_nDocId, CESENUM_DMDOC_STATE.kDmDocStateCheckedout) Then
                    Return False
                End If


                ' In-memory state changes only after the row update succeeded, and the log entry
                ' follows it.
                ChangeDocByCheckOut()
                LogAddLogOnCheckout()


                '依附文件
                depDocs = New DmDocs(m_oConnState)

                ' Documents returned by GetAllBeDepended for this ID are fetched into the same
                ' local root as read-only candidates. A failed dependent download is recorded in
                ' m_err, but the loop continues and CheckOut still returns True.
                If (Not depDocs.GetAllBeDepended(m_nDocId)) Then
                    Me.m_err.CheckExecIsOk(depDocs)
                    Return False
                End If

                For Each depDoc As DmDoc In depDocs.List
                    If Not depDoc.DownLoad(localFolder, True) Then
                        Me.m_err.CheckExecIsOk(depDoc)
                    End If
                Next

                Return True

            Catch ex As System.Runtime.InteropServices.COMException
                Me.m_err.SetError(ex)
            Catch ex As Exception
                Me.m_err.SetError(kCesErrDmDocFnCheckOut, ex.Message)
            End Try

            Return False

        End Function


        ''' <summary>
        ''' 撒消草图文档的check_out。
        ''' </summary>
        ''' <returns>知否成功。</returns>
        ''' <remarks></remarks>
        Public Function CancelCheckOut() As Boolean

            Try
                m_err.Reset()

                ' Cancel mode only requires the row to be checked out. It does not compare the
                ' holder with the current user.
                If (Not CanCheckOutOrCancel(m_nDocId, True)) Then
                    Return False
                End If

                ' Sets the read-only state and clears the holder, time, kk and computer columns,
                ' then commits immediately.
                If Not DmOpByDocTool(m_nDocId, CESENUM_DMDOC_STATE.kDmDocStateReadonly) Then
                    Return False
                End If

                ' Uses localPath. If it is empty or the file is missing, nothing changes, because
                ' SetLocalFileReadonly ignores both cases.
                SetLocalFileReadonly()
                ChangeDocByCheckOut(True)
                LogAddLogOnCancelCheckout()


                Return True

            Catch ex As System.Runtime.InteropServices.COMException
                Me.m_err.SetError(ex)
            Catch ex As Exception
                Me.m_err.SetError(kCesErrDmDocFnCancelCheckOut, ex.Message)
            End Try


            Return False

        End Function

        ''' <summary>
        ''' An empty argument means use localPath. The file is marked read-only only if it exists,
        ''' and any exception from the path or the attribute change is swallowed, so this Sub never
        ''' reports a failure.
        ''' </summary>
        Private Sub SetLocalFileReadonly(Optional ByVal mLocalPath As String = "")
            Dim currentLocalPath As String = ""
            If String.IsNullOrEmpty(mLocalPath) Then
                currentLocalPath = Me.localPath

            Else
                currentLocalPath = mLocalPath
            End If
            Try
                Dim myFileInfo = New System.IO.FileInfo(currentLocalPath)

                If myFileInfo.Exists Then
                    myFileInfo.IsReadOnly = True
                End If


            Catch ex As Exception

            End Try
        End Sub


        ''' <summary>
        ''' 检入草图文档。
        ''' </summary>
        ''' <param name="localPath">本地文件的名称，它不能为连接，必须为实体。</param>
        ''' <param name="keepCheckedOut">checkin时，如为true则不解锁，即保持签出状态，
        ''' 否则解除签出。Checkin时拷入nfs文件系统的文件名中的版本号自动加1,以保证唯一性.</param>
        ''' <param name="desc">描述，记入日志。</param>
        ''' <param name="rcId"></param>
        ''' <param name="rtId"></param>
        ''' <param name="docMatch">缺省每个文档只有一个rc,</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CheckIn(ByVal localPath As String, _
                                ByVal keepCheckedOut As Boolean, _
                                Optional ByVal desc As String = "", _
                                Optional ByVal rcId As String = "", _
                                Optional ByVal rtId As String = "", _
                                Optional ByVal docMatch As CesEnum_DocMatch = CesEnum_DocMatch.EveryDocHasOneRc _
                                ) As Boolean
            Dim preCheckOutPhyUrl As String
            Dim currentPhypath As String
            Dim currentLocalPath As String
            Dim currentFilename As String
            Try
                m_err.Reset()
                ' A fresh accessor holds the history insert, history pruning, revision update and
                ' RC rows until the single CommitTrans further down.
                m_oDba = NewDBAForRPC()

                '检测签出信息
                If Not CanCheckOutOrCancel(m_nDocId, False, True) Then
                    Return False
                End If

                '检查是否容量超了
                If (Not CheckForCheckIn(m_oDba)) Then
                    Return False
                End If

                ' The old storage path is kept so that the trunk file of the superseded revision
                ' can be deleted after the commit.
                preCheckOutPhyUrl = m_sPhyurl
                currentPhypath = ""

                ' Only the folder of localPath is used. The file name is rebuilt with
                ' RealFileName, so the uploaded file is the one DownLoad would have named in that
                ' folder. A path without a backslash makes Substring throw, which ends as a
                ' kCesErrDmDocFnCheckIn error.
                Dim pathPrefix = localPath.Substring(0, localPath.LastIndexOf("\"))
                currentFilename = PubFunc.RealFileName(m_nCaxdoctype, pathPrefix, m_sFilenameUser)
                currentLocalPath = pathPrefix & "\" & currentFilename

                ' The upload puts revision+1 in its storage name, matching the REVISION+1 the
                ' update below writes, and returns the new path in currentPhypath. Sizes are then
                ' refreshed from the local file.
                If Not SaveFile2Nfs(m_nRepositoryId, currentLocalPath, m_nDocId, m_iRevision + 1, currentFilename, currentPhypath) Then

                    Return False
                End If
                If (Not keepCheckedOut) Then
                    SetLocalFileReadonly(currentLocalPath)
                End If

                ' Empty docName and fileNameUser leave those columns unchanged. keepCheckedOut
                ' decides whether the checkout columns are cleared and the state set to read-only.
                If (Not InsertDoNewRevision4Update(m_oDba, currentPhypath, keepCheckedOut, "", "")) Then
                    Return False
                End If



                ' RCs are inserted while m_iRevision still holds the old value, so per-revision
                ' RCs record m_iRevision+1, the revision this check-in creates.
                If (Not String.IsNullOrEmpty(rcId)) Then
                    If Not InsertRCs(m_oDba, rcId, rtId, docMatch) Then
                        Return False
                    End If
                End If


                If Not m_oDba.CommitTrans() Then

                    Me.m_err.CheckExecIsOk(Me.m_oDba)
                    Return False
                End If
                '更改doc的状态
                If Not keepCheckedOut Then
                    ' After the commit the object mirrors the row in this order: release fields,
                    ' then revision+1 and the new path, then removal of the old storage file, then
                    ' a log entry that already carries the new revision.
                    ChangeDocByCheckOut(True)
                End If

                '更改本地信息
                ReChangeDocInfo(currentPhypath, "", "")
                '删除原文件
                DeletePsp(m_nRepositoryId, preCheckOutPhyUrl)


                '记录日志
                LogAddLogCheckIn(desc)


                Return True

            Catch ex As System.Runtime.InteropServices.COMException
                Me.m_err.SetError(ex)
            Catch ex As Exception
                Me.m_err.SetError(kCesErrDmDocFnCheckIn, ex.Message)
            End Try


            Return False

        End Function

        ''' <summary>
        ''' 检入前处理历史记录：清理超出保留数量的历史版本，并把当前版本存入历史。
        ''' </summary>
        ''' <param name="dba"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function CheckForCheckIn(ByVal dba As CLDBCommon.IDBAccessor) As Boolean
            ' The repository's history settings decide what is kept. With historyPart 0, pruning
            ' is skipped and the current revision is always archived.
            Dim rp As New DmRepository(m_oConnState)

            If Not rp.GetOne(repositoryId) Then
                Return False
            End If
            Dim currentLocalPath As String
            If rp.historyPart <> 0 Then
                If rp.historyPart <> 0 Then
                    ' Keeps one fewer than historyRecords because the current revision is about to
                    ' be added. Example: historyRecords 3 and unbaselined history revisions 5 down
                    ' to 1 keeps 5 and 4 and deletes 3, 2 and 1. Archiving the current revision
                    ' brings the count back to three.
                    DeleteOverRepoHistory(dba, rp.historyRecords - 1)
                End If
                '保留0个历史记录时，当前版本不在基线中则不存历史
                If rp.historyRecords = 0 Then
                    Dim sSql As String
                    Dim rs As IESRecordset
                    Dim PPaSet As cESParams
                    ' With historyRecords 0 the prune call above received -1, which removes every
                    ' history row not held by a baseline. This query then decides whether the
                    ' current revision is archived at all.
                    sSql = "select 1 from ES_DMBASELINE_DOCS where DOC_ID=? and REVISION=?"
                    PPaSet = New cESParams()
                    PPaSet.SetInt(0, "DOC_ID", docId)
                    PPaSet.SetInt(1, "REVISION", revision)
                    rs = dba.ExecQuery(sSql, PPaSet)
                    If rs.rowCount = 0 Then
                        Return True
                    End If
                End If
            End If


            currentLocalPath = ""

            ' A copy failure whose m_err number is -1 is tolerated, and the history row is still
            ' inserted with the computed path. Any other copy failure stops the operation.
            If Not CopyHistoryFile(m_nDocId, m_iRevision, m_sFilenameUser, m_sPhyurl, currentLocalPath) AndAlso m_err.ErrNumber <> -1 Then
                Return False
            End If

            If (Not InsertDocHistory(dba, currentLocalPath)) Then
                Return False
            End If


            Return True
        End Function
        ''' <summary>
        ''' 删除超出保留数量的历史版本。
        ''' </summary>
        ''' <param name="dba"></param>
        ''' <param name="keepHistoryRecords"></param>
        ''' <remarks></remarks>
        Private Sub DeleteOverRepoHistory(ByVal dba As CLDBCommon.IDBAccessor, ByVal keepHistoryRecords As Integer)
            Dim sSql As String
            Dim rs As CLDBCommon.IESRecordset
            Dim PPaSet As cESParams

            PPaSet = New cESParams()
            PPaSet.SetInt(0, "DOC_ID", docId)

            sSql = "SELECT "
            sSql = sSql & Join(New String() {"FILE_ID", "DOC_ID", "REVISION", "PHYURL"}, ",")
            sSql = sSql & " FROM ES_DMDOC_HISTORY"
            ' Rows belonging to a baseline are never selected, so they are neither counted nor
            ' deleted. The rest are ordered newest revision first.
            sSql = sSql & " WHERE DOC_ID=? AND NOT EXISTS (SELECT 1 FROM ES_DMBASELINE_DOCS WHERE DOC_ID=ES_DMDOC_HISTORY.DOC_ID AND REVISION=ES_DMDOC_HISTORY.REVISION) ORDER BY REVISION DESC"


            rs = dba.ExecQuery(sSql, PPaSet)
            ' The first keepHistoryRecords rows are skipped, and every remaining row is deleted
            ' from the table with its storage file removed. A zero or negative keep skips nothing,
            ' so all selected rows go.
            If rs.rowCount > keepHistoryRecords Then
                Dim i As Integer
                Dim theFileId As Integer
                Dim toDelFilePhyUrl As String
                i = keepHistoryRecords
                While i > 0
                    i = i - 1
                    rs.MoveNext()
                End While

                While Not rs.eof  ' 准备删除这些数据
                    theFileId = rs.fieldsInt("FILE_ID", 0)
                    toDelFilePhyUrl = rs.fieldsText("PHYURL", "")
                    sSql = "DELETE FROM ES_DMDOC_HISTORY WHERE FILE_ID=?"
                    ' Index 0 of the parameter set built for the select is overwritten with each
                    ' FILE_ID in turn.
                    PPaSet.SetInt(0, "FILE_ID", theFileId)
                    dba.ExecSql(sSql, PPaSet)
                    ' The storage file is removed at once, while the row deletion waits for the
                    ' caller's commit.
                    NfsWrapper.Instance.DeleteFile(Me.repositoryId, toDelFilePhyUrl)

                    rs.MoveNext()
                End While
            End If

        End Sub

        ''' <summary>
        ''' 检查文档能否签出、撤消签出或签入。
        ''' </summary>
        ''' <param name="docId">文档ID。</param>
        ''' <param name="cancelCheckOut">默认为False。如果为True则检查
        ''' 文档是否处于签出状态。</param>
        ''' <param name="isCheckIn">默认为False。如果为True则检查
        ''' 文档的签出状态、签出人和签出随机码。</param>
        ''' <param name="errMsg">如出错则使用输入的错误信息，
        ''' 如为空则使用缺省错误信息。</param>
        ''' <param name="checkOutByName">传出检出人的名称。</param>
        ''' <returns>知否能进行检入检出。</returns>
        ''' <remarks>业务：任何一个签出者可撒消自己的签出。检入的人必须是自己，状态为已经签出</remarks>
        Public Function CanCheckOutOrCancel(ByVal docId As Integer, _
                            Optional ByVal cancelCheckOut As Boolean = False, _
                            Optional ByVal isCheckIn As Boolean = False, _
                            Optional ByVal errMsg As String = "", _
                            Optional ByRef checkOutByName As String = "") As Boolean
            Dim rs As IESRecordset
            Dim PPaSet As cESParams


            Try
                m_err.Reset()

                PPaSet = New cESParams()

                PPaSet.SetInt(0, "DOC_ID", docId)
                rs = m_oDba.SelectTable("ES_DMDOC", Join(New String() {"STATE", "CHECKOUT_BY_ID", "CHECKOUT_BY_NAME", "REVISION"}, ","), PPaSet)

                If Not Me.m_err.CheckExecIsOk(Me.m_oDba) Then
                    Return False
                End If

                If rs.eof Then
                    Me.m_err.SetError(kCesErrDmDocNotExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1007"), docId))
                    Return False
                End If

                ' The refreshed fields are stored before any decision, so callers see the current
                ' revision, state and holder even when the check fails.
                m_iRevision = rs.fieldsInt("REVISION", 0)
                m_nState = rs.fieldsInt("STATE", 0)
                m_nCheckoutById = rs.fieldsInt("CHECKOUT_BY_ID", 0)
                m_sCheckoutByName = rs.fieldsText("CHECKOUT_BY_NAME", "")

                ' Receives the holder's name. Rename and Delete pass this ByRef variable to put
                ' the name into their own error messages.
                checkOutByName = m_sCheckoutByName

                ' Three modes. Cancel needs a checked-out row. Check-in needs a checked-out row,
                ' the holder equal to the logged-in user, and matching kk values. The default
                ' refuses a row that is already checked out.
                If cancelCheckOut Then
                    If rs.fieldsInt("STATE", 0) <> CESENUM_DMDOC_STATE.kDmDocStateCheckedout Then
                        If String.IsNullOrEmpty(errMsg) Then
                            errMsg = m_err.GetErrMsg(ResourceExternal.LoadResString("R1009"), m_sDocName)
                        End If

                        Me.m_err.SetError(kCesErrDmDocNotCheckedOut, errMsg)

                        Return False
                    End If
                Else
                    If isCheckIn Then
                        If rs.fieldsInt("STATE", 0) <> CESENUM_DMDOC_STATE.kDmDocStateCheckedout Then
                            If String.IsNullOrEmpty(errMsg) Then
                                errMsg = m_err.GetErrMsg(ResourceExternal.LoadResString("R1010"), m_sDocName)
                            End If

                            Me.m_err.SetError(kCesErrDmDocNotCheckedOut, errMsg)

                            Return False
                        End If

                        If rs.fieldsInt("CHECKOUT_BY_ID", 0) <> Me.m_oConnState.loginInfo.userId Then
                            If String.IsNullOrEmpty(errMsg) Then
                                errMsg = m_err.GetErrMsg(ResourceExternal.LoadResString("R1011"), checkOutByName)
                            End If
                            Me.m_err.SetError(kCesErrDmDocCheckedOutByNotValid, errMsg)

                            Return False
                        End If

                        ' m_sCheckOut_kk is not refreshed by this query. It holds whatever
                        ' SetPropFromRs or CheckOut last set, and m_sLocalCheckOut_kk holds what
                        ' LoadDocLocalInfo last read.
                        If m_sCheckOut_kk <> m_sLocalCheckOut_kk Then
                            If String.IsNullOrEmpty(errMsg) Then
                                errMsg = m_err.GetErrMsg(ResourceExternal.LoadResString("R1065", "文档 @ 不是同一台机器上的同一次签出，不能签入。"), docName)
                            End If
                            Me.m_err.SetError(kCesErrDmDocsCheckOut_kk, errMsg)

                            Return False
                        End If

                    Else
                        '企图签出一个已签出的文档，这是不允许的
                        If rs.fieldsInt("STATE", 0) = CESENUM_DMDOC_STATE.kDmDocStateCheckedout Then
                            If String.IsNullOrEmpty(errMsg) Then
                                errMsg = m_err.GetErrMsg(ResourceExternal.LoadResString("R1012"), checkOutByName)
                            End If
                            Me.m_err.SetError(kCesErrDmDocCheckedOut, errMsg)

                            Return False
                        End If
                    End If
                End If

                Return True

            Catch ex As System.Runtime.InteropServices.COMException
                Me.m_err.SetError(ex)
            Catch ex As Exception
                Me.m_err.SetError(kCesErrDmDocFnCanCheckOutOrCancel, ex.Message)
            End Try

            Return False

        End Function

        ''' <summary>
        ''' 检测是否可以检入，checkin到server.
        ''' </summary>
        ''' <param name="localPath"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CanCheckIn(Optional ByVal localPath As String = "") As Boolean

            '该doc为已签出状态
            If Me.m_nState <> CESENUM_DMDOC_STATE.kDmDocStateCheckedout Then
                ' Unlike CanCheckOutOrCancel, this reads no database row. State and holder come
                ' from the fields as last loaded.
                Me.m_err.SetError(kCesErrDmDocNotCheckedOut, m_err.GetErrMsg(ResourceExternal.LoadResString("R1010"), m_sDocName))

                Return False
            End If

            '只能是原签出人
            If m_nCheckoutById <> Me.m_oConnState.loginInfo.userId Then
                Me.m_err.SetError(kCesErrDmDocCheckedOutByNotValid, m_err.GetErrMsg(ResourceExternal.LoadResString("R1011"), m_sCheckoutByName))
                Return False
            End If


            '获得本地信息
            If (Not LoadDocLocalInfo()) Then
                ' The local store must name a local path for this user. An empty one is reported
                ' as not checked out, with message R1013.
                Return False
            End If

            If String.IsNullOrEmpty(m_sLocalPath) Then
                Me.m_err.SetError(kCesErrDmDocNotCheckedOut, m_err.GetErrMsg(ResourceExternal.LoadResString("R1013"), m_sDocName))
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' 获取指定文档，最新版本的本地文件信息 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function LoadDocLocalInfo() As Boolean
            ' Looks up this user's local record for the current DocId and revision. It passes the
            ' local path, CRC, kk and local revision fields, which CanCheckIn and the check-in kk
            ' comparison read afterwards.
            If (Not FgetDmDocLocalObj().GetOne(m_nDocId, m_iRevision, m_oConnState.loginInfo.userId, m_sLocalPath, m_sLocalCrc, m_sLocalCheckOut_kk, m_nLocalRevision)) Then
                Me.m_err.CheckExecIsOk(FgetDmDocLocalObj())
                Return False
            End If
            Return True
        End Function




        Public Function getInfoLocal(ByVal filePath As String) As Boolean
            ' Reverse lookup: asks the local store which document is recorded at filePath, passing
            ' m_nDocId to receive it.
            If Not FgetDmDocLocalObj().GetDocInfoByPath(filePath, m_nDocId) Then
                Me.m_err.CheckExecIsOk(FgetDmDocLocalObj())
                Return False
            End If
            Return True
        End Function

        Public Function Rename(ByVal newDocName As String, ByVal newFileName As String) As Boolean
            Dim flagForDelCopyNewFile As Boolean
            Dim currentPhypath As String = ""
            flagForDelCopyNewFile = True
            Try
                m_err.Reset()

                ' Both new names must be non-empty, and at least one must differ from the stored
                ' values. Each failing case has its own error code and message.
                If (String.IsNullOrEmpty(newDocName)) Then
                    Me.m_err.SetError(kCesErrDmDocNameIsEmpty, ResourceExternal.LoadResString("R1015"))
                    Return False
                End If

                If (String.IsNullOrEmpty(newFileName)) Then
                    Me.m_err.SetError(kCesErrDmDocFileNameIsEmpty, ResourceExternal.LoadResString("R1016"))
                    Return False
                End If

                If (newDocName = m_sDocName AndAlso newFileName = m_sFilenameUser) Then
                    Me.m_err.SetError(kCesErrDmDocNameNotChange, ResourceExternal.LoadResString("R1017"))
                    Return False
                End If

                '只有未检出状态的文档才能rename
                Dim state As String = ""
                ' Default mode fails if the row is checked out. The ByRef variable named state
                ' receives the holder's name for the message.
                If (Not CanCheckOutOrCancel(m_nDocId, False, False, "", state)) Then
                    Me.m_err.SetError(kCesErrDmDocCheckedOut, m_err.GetErrMsg(ResourceExternal.LoadResString("R1018"), state))
                    Return False
                End If

                ' Rename creates a new revision, so the current one is archived and history is
                ' pruned just as for a check-in.
                If (Not CheckForCheckIn(m_oDba)) Then
                    Return False
                End If

                Dim preCheckOutPhyUrl As String = m_sPhyurl

                ' Only a file-name change copies the storage file to a new revision+1 path.
                ' Otherwise currentPhypath stays empty, PHYURL is left unchanged and the same
                ' storage file serves the new revision.
                If (newFileName <> m_sFilenameUser) Then    '文件名发生变化，需要拷贝文件
                    If (Not SaveNewFile2Nfs(m_nRepositoryId, m_nDocId, m_iRevision + 1, newFileName, preCheckOutPhyUrl, currentPhypath)) Then
                        Return False
                    End If
                End If

                ' Passing True leaves the checkout columns untouched. It also makes
                ' InsertDoNewRevision4Update add a local record for revision+1.
                If (Not InsertDoNewRevision4Update(m_oDba, currentPhypath, True, newDocName, newFileName)) Then
                    Return False
                End If

                '更新数据库
                If Not m_oDba.CommitTrans() Then
                    Me.m_err.CheckExecIsOk(Me.m_oDba)
                    Return False
                End If

                ' Cleared right after the commit so that the Finally block no longer deletes the
                ' new copy.
                flagForDelCopyNewFile = False
                ' This comparison must run before ReChangeDocInfo, which overwrites
                ' m_sFilenameUser with the new name.
                If (newFileName <> m_sFilenameUser) Then
                    '删除原文件
                    DeletePsp(m_nRepositoryId, preCheckOutPhyUrl)
                End If

                '更改本地信息
                ReChangeDocInfo(currentPhypath, newDocName, newFileName)

                LogAddLogOnRename(newDocName, newFileName, "")

                Return True
            Catch ex As System.Runtime.InteropServices.COMException
                Me.m_err.SetError(ex)
            Catch ex As Exception
                Me.m_err.SetError(kCesErrDmDocFnRename, ex.Message)
            Finally
                ' On any return or exception before the commit succeeded, a new storage copy made
                ' above is removed, so a failed rename leaves no extra file behind.
                If (flagForDelCopyNewFile AndAlso Not String.IsNullOrEmpty(currentPhypath)) Then
                    DeletePsp(m_nRepositoryId, currentPhypath)
                End If
            End Try
            Return False
        End Function
        ''' <summary>
        ''' 删除草图文档，当前版本先存入历史。
        ''' 暂时不删除它旳依附文档
        ''' </summary>
        ''' <returns>知否成功删除</returns>
        ''' <remarks></remarks>
        Public Function Delete() As Boolean

            Try
                m_err.Reset()

                Dim state As String = ""
                ' Refuses a checked-out document. The holder name returned through state feeds the
                ' message.
                If (Not CanCheckOutOrCancel(m_nDocId, , , , state)) Then
                    Me.m_err.SetError(-1, m_err.GetErrMsg(ResourceExternal.LoadResString("R1019"), state))
                    Return False
                End If

                Dim toDeleteHistoryFilePhyUrl As String = ""
                ' The current file is copied into the history area and a history row is added
                ' before the ES_DMDOC row goes, so the final revision survives in
                ' ES_DMDOC_HISTORY. A copy failure with error number -1 is tolerated, as in
                ' CheckForCheckIn.
                If (Not CopyHistoryFile(m_nDocId, m_iRevision, m_sFilenameUser, m_sPhyurl, toDeleteHistoryFilePhyUrl) AndAlso m_err.ErrNumber <> -1) Then
                    Return False
                End If

                If (Not InsertDocHistory(Me.m_oDba, toDeleteHistoryFilePhyUrl)) Then
                    Return False
                End If

                If (Not DeleteDocRecord(Me.m_oDba)) Then
                    Return False
                End If

                If Not m_oDba.CommitTrans() Then
                    Me.m_err.CheckExecIsOk(Me.m_oDba)
                    Return False
                End If

                ' Logging comes before removal of the trunk file. Both use field values that still
                ' describe the deleted document.
                LogAddLogOnDeleteDoc("")
                DeletePsp(m_nRepositoryId, m_sPhyurl)
                Return True

            Catch ex As System.Runtime.InteropServices.COMException
                Me.m_err.SetError(ex)
            Catch ex As Exception
                Me.m_err.SetError(kCesErrDmDocFnDelete, ex.Message)
            End Try

            Return False

        End Function
        ''' <summary>
        ''' Comma-separated DOC_IDs such as "5,8". Init clears it, and addDependDoc or
        ''' InsertDependDocLinks replace it only when given a non-empty list.
        ''' </summary>
        Private m_sDependDocIds As String = ""    '依附文档, 用逗号分隔
        ''' <summary>
        ''' 新增依附文档
        ''' </summary>
        ''' <param name="dependOnDocs"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function addDependDoc(ByVal dependOnDocs As String) As Boolean

            ' An empty argument reuses the stored list, so a list kept from an earlier call is
            ' written again.
            If Not String.IsNullOrEmpty(dependOnDocs) Then
                m_sDependDocIds = dependOnDocs
            End If

            If String.IsNullOrEmpty(m_sDependDocIds) Then  '无依附关系
                Return True
            End If
            Dim arg1 As Integer = -1
            Dim PPaSet As New cESParams()

            ' Each entry is converted with CInt, so a non-numeric entry throws. This method has no
            ' Try, so the exception reaches the caller.
            Dim arr() As String = Split(m_sDependDocIds, ",", , vbBinaryCompare)
            Dim i As Integer

            For i = 0 To arr.Length - 1
                arg1 = -1
                arg1 = arg1 + 1
                PPaSet.SetInt(arg1, "DOC_ID", m_nDocId)
                arg1 = arg1 + 1
                PPaSet.SetInt(arg1, "LINKTO_DOC_ID", CInt(arr(i)))
                arg1 = arg1 + 1
                PPaSet.SetInt(arg1, "DEPENDON", 1)
            Next

            ' Unlike InsertDependDocLinks, which leaves committing to Add, this method commits
            ' immediately.
            If Not m_oDba.InsertTable("ES_DMDOC_LINK", PPaSet) Then
                Me.m_err.CheckExecIsOk(Me.m_oDba)
                Return False
            End If

            If Not m_oDba.CommitTrans() Then
                Me.m_err.CheckExecIsOk(Me.m_oDba)
                Return False
            End If
            Return True

        End Function

        Public Sub AddLinkWithPrtFile()
            Try
                Me.m_err.Reset()

                Dim prtFilenameUser As String
                ' Looks for a document in the same folder whose name is this one's with .SLDDRW
                ' replaced by .SLDPRT. String.Replace is case-sensitive, so any other spelling of
                ' the extension leaves the name unchanged. Exceptions are dropped by the empty
                ' Catch without setting m_err.
                prtFilenameUser = Me.filenameUser.Replace(".SLDDRW", ".SLDPRT")

                Dim PPaSet As New cESParams()
                PPaSet.SetInt(0, "FOLDER_ID", m_nFolderId)
                PPaSet.SetText(1, "FILENAME_USER", prtFilenameUser)

                Dim rs As IESRecordset = Me.m_oDba.SelectTable("ES_DMDOC", "DOC_ID", PPaSet)
                If Not Me.m_err.CheckExecIsOk(Me.m_oDba, ToString()) Then
                    Exit Sub
                End If

                '如果资料库不存在对应的零件文件，则不产生引用关系记录
                If rs.eof Then
                    Exit Sub
                End If

                Dim prtDocId As Integer = rs.fieldsInt(0, 0)

                Dim arg1 As Integer = -1

                Dim PPaSet2 As New cESParams()
                Dim arr() As String = Split(m_sDependDocIds, ",", , vbBinaryCompare)

                arg1 = -1
                arg1 = arg1 + 1
                PPaSet2.SetInt(arg1, "DOC_ID", prtDocId)
                arg1 = arg1 + 1
                ' Direction: DOC_ID is the found document and LINKTO_DOC_ID is this one, the
                ' reverse of the rows InsertDependDocLinks writes. The insert is committed at
                ' once.
                PPaSet2.SetInt(arg1, "LINKTO_DOC_ID", m_nDocId)
                arg1 = arg1 + 1
                PPaSet2.SetInt(arg1, "DEPENDON", 1)

                If Not m_oDba.InsertTable("ES_DMDOC_LINK", PPaSet2) Then
                    Me.m_err.CheckExecIsOk(Me.m_oDba)
                    Exit Sub
                End If

                If Not m_oDba.CommitTrans() Then
                    Me.m_err.CheckExecIsOk(Me.m_oDba)
                    Exit Sub
                End If

            Catch

            End Try
        End Sub

        Public Sub AddLinkBetweenPrtAndDrw(ByVal filsSldPrt As Dictionary(Of String, Integer), ByVal filsSldDrw As Dictionary(Of String, Integer))
            Try
                Me.m_err.Reset()

                Dim beginDocId As New List(Of Integer)
                Dim endDocId As New List(Of Integer)

                Dim i As Integer
                Dim itBeginId As Integer
                Dim fileName As String
                Dim prtEnumerator As IDictionaryEnumerator = filsSldPrt.GetEnumerator()
                While prtEnumerator.MoveNext()
                    Dim prtFileName As String = prtEnumerator.Key.ToString
                    i = CInt(prtEnumerator.Value)

                    ' For each entry of the first dictionary, its base name plus .SLDDRW is looked
                    ' up in filsSldDrw using that dictionary's own key comparer. A key without a
                    ' dot makes Substring throw, and the empty Catch then ends the method with
                    ' nothing inserted.
                    fileName = prtFileName.Substring(0, prtFileName.LastIndexOf(".")) & ".SLDDRW"
                    If filsSldDrw.TryGetValue(fileName, itBeginId) Then
                        ' Each match adds two link rows, one in each direction. Example: A.SLDPRT
                        ' mapped to 5 and A.SLDDRW mapped to 9 give (5,9) and (9,5).
                        beginDocId.Add(i)
                        endDocId.Add(itBeginId)
                        beginDocId.Add(itBeginId)
                        endDocId.Add(i)
                    End If
                End While

                If beginDocId.Count = 0 Then
                    Exit Sub
                End If

                Dim arg1 As Integer = -1
                Dim PPaSet As New cESParams()
                For j As Integer = 0 To beginDocId.Count - 1
                    arg1 = -1
                    arg1 = arg1 + 1
                    PPaSet.SetInt(arg1, "DOC_ID", beginDocId.Item(j))
                    arg1 = arg1 + 1
                    PPaSet.SetInt(arg1, "LINKTO_DOC_ID", endDocId.Item(j))
                    arg1 = arg1 + 1
                    PPaSet.SetInt(arg1, "DEPENDON", 1)
                Next

                If Not m_oDba.InsertTable("ES_DMDOC_LINK", PPaSet) Then
                    Me.m_err.CheckExecIsOk(Me.m_oDba)
                    Exit Sub
                End If

                If Not m_oDba.CommitTrans() Then
                    Me.m_err.CheckExecIsOk(Me.m_oDba)
                    Exit Sub
                End If

            Catch

            End Try
        End Sub

        Public Function ChangeFolder(ByVal FolderId As Integer) As Boolean
            Try
                Dim PPaSet As New cESParams()
                PPaSet.SetInt(0, "FOLDER_ID", FolderId)

                Dim PPaWhereSet As New cESParams()
                PPaWhereSet.SetInt(0, "DOC_ID", m_nDocId)

                ' Writes FOLDER_ID and commits before reloading. AddLogOnMove receives 0 as its
                ' origin folder argument.
                If Not m_oDba.UpdateTable("ES_DMDOC", PPaSet, PPaWhereSet) Then
                    Me.m_err.CheckExecIsOk(Me.m_oDba)
                    Return False
                End If

                If Not m_oDba.CommitTrans() Then
                    Me.m_err.CheckExecIsOk(Me.m_oDba)
                    Return False
                End If

                ' The reload comes before logging because AddDetailLogOnMove uses m_sFolderName,
                ' which must already name the new folder.
                Me.GetOne(Me.m_nDocId)
                AddLogOnMove(0)

                Return True
            Catch ex As System.Runtime.InteropServices.COMException
                Me.m_err.SetError(ex)
            Catch ex As Exception
                Me.m_err.SetError(20411, ex.Message)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' 获取本地化对象
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function FgetDmDocLocalObj() As DmDocLocal
            ' Creates the DmDocLocal on first use and returns that same instance afterwards, so
            ' every local-store call from this object goes through one instance.
            If Me.m_oDmDocLocal Is Nothing Then
                Me.m_oDmDocLocal = New DmDocLocal()
            End If
            Return Me.m_oDmDocLocal
        End Function

        ''' <summary>
        ''' 设置文档的基本信息
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function SetProps2Addnew() As Boolean
            ' A preset DocId is kept. Only 0 triggers allocation of the next kSysIdDmDocId value,
            ' and a failed allocation stops Add before any upload.
            If (m_nDocId = 0) Then
                m_nDocId = Me.DBPub.GetSysId(Me.m_oDba, CESENUM_SYSID.kSysIdDmDocId, 1)
                If Me.m_err.CheckExecIsOk(Me.DBPub.err) = False Then
                    Return False
                End If
            End If

            ' New documents start at revision 1 with version "1". Creator and last operator are
            ' both set to the logged-in user.
            m_iRevision = 1

            m_nCreatorId = Me.m_oConnState.loginInfo.userId
            m_sCreatorName = Me.m_oConnState.loginInfo.userName
            m_dtCreateTime = Now


            LastModifiedInfoHasChanged()
            m_sVersion = m_iRevision.ToString()


            Return True
        End Function

        ''' <summary>
        ''' Column values come from the fields prepared by SetProps2Addnew and SaveFile2Nfs. Operate
        ''' and create times use DBPub.SqlFuncDateTime for the accessor's DBMS type with the True
        ''' flag rather than the Now values held in memory. The checkout columns are always written
        ''' empty.
        ''' </summary>
        Private Function InsertDb() As Boolean

            Dim arg1 As Integer = -1
            Dim PPaSet As New cESParams()
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "DOC_ID", m_nDocId)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "REVISION", m_iRevision)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "REPOSITORY_ID", m_nRepositoryId)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "FOLDER_ID", m_nFolderId)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "DOC_NAME", m_sDocName)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "FILENAME_USER", m_sFilenameUser)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "PHYURL", m_sPhyurl)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "VERSION", m_sVersion)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "CAXDOCTYPE", m_nCaxdoctype)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "OPERATOR_ID", m_nLastOperatorId)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "OPERATOR_NAME", m_sLastOperatorName)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "OPERATE_TIME", Me.DBPub.SqlFuncDateTime(Me.m_oDba.DBMSType), True)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "SIZE_G", m_nSizeG)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "SIZE_M", m_nSizeM)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "SIZE_B", m_nSizeKb)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "CRC", m_sCrc)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "STATE", m_nState)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "EXT", m_sExt)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "CHECKOUT_BY_ID", 0)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "CHECKOUT_BY_NAME", "")
            arg1 = arg1 + 1
            PPaSet.SetDate(arg1, "CHECKOUT_TIME", #1/1/1900#, True)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "CREATOR_ID", m_nCreatorId)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "CREATOR_NAME", m_sCreatorName)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "CREATE_TIME", Me.DBPub.SqlFuncDateTime(Me.m_oDba.DBMSType), True)

            If Not m_oDba.InsertTable("ES_DMDOC", PPaSet) Then
                Me.m_err.CheckExecIsOk(Me.m_oDba)
                Return False
            End If

            Return True

        End Function
        Private Function SaveFile2Nfs(ByVal repositoryId As Integer, ByVal localPath As String, ByVal docId As Integer, ByVal revision As Integer, ByVal fileNameUser As String, ByRef currentPhypath As String) As Boolean
            ' Builds a trunk path for docId and revision, uploads localPath there and returns the
            ' path through currentPhypath. The ByVal revision lets CheckIn name the file for the
            ' next revision without changing m_iRevision.
            If (Not GetDocLocalFilePath(docId, revision, fileNameUser, currentPhypath, False)) Then
                Return False
            End If

            If Not NfsWrapper.Instance.UploadFile(repositoryId, localPath, currentPhypath) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return False
            End If
            Dim LSize As Long
            Dim KSize As Long
            Dim PSize As Long

            LSize = 0
            PSize = 0
            KSize = 0
            ' Sizes are read from the local file after the upload. If PubFunc.GetFileSpace fails,
            ' the previous size fields stay in place.
            If PubFunc.GetFileSpace(localPath, LSize, PSize, KSize) Then

                m_nSizeG = LSize
                m_nSizeM = PSize
                m_nSizeKb = KSize
            End If

            Return True
        End Function
        Private Function SaveNewFile2Nfs(ByVal repositoryId As Integer, ByVal docId As Integer, ByVal revision As Integer, ByVal newFileNameUser As String, ByVal originPhyPath As String, ByRef currentPhypath As String) As Boolean
            ' Server-side copy: the file already stored at originPhyPath is copied to a new trunk
            ' path for the given revision and name, with no local file involved.
            If (Not GetDocLocalFilePath(docId, revision, newFileNameUser, currentPhypath, False)) Then
                Return False
            End If

            If Not NfsWrapper.Instance.CopyFileTo(repositoryId, originPhyPath, currentPhypath) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return False
            End If
            Return True
        End Function
        Friend Function DeletePsp(ByVal repositoryId As Integer, ByVal phyUrl As String) As Boolean
            ' Removes one storage file. Failure is recorded in m_err and returned as False.
            If Not NfsWrapper.Instance.DeleteFile(repositoryId, phyUrl) Then
                Me.m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return False
            End If

            Return True
        End Function

        Private Function GetDocLocalFilePath(ByVal docId As Integer, ByVal revision As Integer, ByVal fileNameUser As String, ByRef currentPhypath As String, Optional ByVal isHistory As Boolean = False) As Boolean

            Dim theDate As DateTime
            ' The path is built from the database's current time, so every client files uploads
            ' under the same calendar folders.
            If Not Me.DBPub.GetSysTime(m_oDba, theDate) Then
                Me.m_err.CheckExecIsOk(Me.DBPub)
                Return False
            End If


            ''路径结构,history/年/月/日


            If (isHistory) Then
                currentPhypath = "\history\"
            Else
                currentPhypath = "\trunk\"
            End If


            ' Layout: \trunk\ or \history\, then the year, two-digit month and day, the fixed
            ' segment 1, and TrunckDocFileName. Example: doc 42, revision 3, name a.dwg, month 3,
            ' day 7 gives \trunk\<year>\03\07\1\42_3_a.dwg.
            currentPhypath = currentPhypath & theDate.Year.ToString() & "\" & Format(theDate.Month, "00") & "\" & Format(theDate.Day, "00") & "\1\" & TrunckDocFileName(docId, revision, fileNameUser)

            Return True
        End Function

        Private Function TrunckDocFileName(ByVal docId As Integer, ByVal revision As Integer, ByVal fileNameUser As String) As String

            ' docId_revision_name keeps storage names distinct per document and revision. IIf
            ' evaluates both branches, so PubFunc.ProFileNameNoVer runs for every document type
            ' even when its result is discarded.
            Return docId.ToString() & "_" & revision.ToString() & "_" & CStr(IIf(m_nCaxdoctype = CaxDocTypeDm.ctdmProe, PubFunc.ProFileNameNoVer(fileNameUser), fileNameUser))
        End Function

        ''' <summary>
        ''' 下载Nfs上的文件到本地目录。
        ''' </summary>
        ''' <param name="repositoryId"></param>
        ''' <param name="localFolder"></param>
        ''' <param name="realFileName"></param>
        ''' <param name="phyUrl"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetFile(ByVal repositoryId As Integer, ByVal localFolder As String, ByVal realFileName As String, ByVal phyUrl As String) As Boolean

            ' Downloads the storage file at phyUrl into localFolder under realFileName. A download
            ' log entry is written only when the transfer succeeds.
            If Not NfsWrapper.Instance.DownFile(repositoryId, localFolder, realFileName, phyUrl) Then
                Me.m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return False
            End If
            LogDoAndAddMessage()
            Return True
        End Function

        ''' <summary>
        ''' 记录下载文档的日志
        ''' </summary>
        ''' <param name="logMsg">操作信息。如为空则记录路径\文件名,版本号.</param>
        ''' <remarks></remarks>
        Private Sub LogDoAndAddMessage(Optional ByVal logMsg As String = "")

            Dim logRepo As ESLogRepo
            Dim sLogTypeName As String = ResourceExternal.LoadResString("R1068", "下载文档")
            Dim sLogContent As String
            If (String.IsNullOrEmpty(logMsg)) Then
                ' The default message is path\file,version. For example, path A\B, file x.dwg and
                ' version 3 give A\B\x.dwg,3, which is then prefixed with the log type text.
                logMsg = Me.m_sPathName & "\" & Me.m_sFilenameUser & "," & Me.m_sVersion

            End If

            sLogContent = sLogTypeName & " " & logMsg

            ' A new ESLogRepo is created and connected for each entry, and the entry is filed as
            ' an admin log for the kESM application.
            logRepo = New ESLogRepo()
            logRepo.Connect(Me.m_oConnState)

            logRepo.Add(New ESLogItem(sLogTypeName, sLogContent, CESEnum_AppNo.kESM, CESEnum_LogType.kESLogAdmin), Nothing)

        End Sub

        Public Function DownloadFile(ByVal docId As Integer, ByVal revision As Integer, ByVal localFolder As String) As Boolean
            Dim repoServer As String
            Dim repoPort As Short
            Dim repoWinuser As String
            Dim repoWinuserPwd As String
            Dim repoPhyPath As String
            Dim ffilename_user As String
            Dim path_name As String
            Dim rs As CLDBCommon.IESRecordset
            Dim PPaSet As cESParams

            Try

                PPaSet = New cESParams()
                PPaSet.SetInt(0, "DOC_ID", docId)
                PPaSet.SetInt(1, "REVISION", revision)
                ' Works from database values only. It selects one docId and revision from
                ' ES_V_DMDOC_ALL, which supplies the server, port, Windows account and repository
                ' root, and it changes none of this object's fields.
                rs = Me.m_oDba.SelectTable("ES_V_DMDOC_ALL", Join(New String() {"SERVER", "PORT", "WinUser", "WinUserPWd", _
                                                                     "REPOSITORY_PHYPATH", "FILENAME_USER", "PHYURL", "PATH_NAME"}, ","), PPaSet)
                If Me.m_err.CheckExecIsOk(Me.m_oDba, Me.ToString()) = False Then
                    DownloadFile = False
                    Exit Function
                End If

                If rs.eof Then
                    Me.m_err.SetError(kCesErrDmDocNotExists, m_err.GetErrMsg("文档 @ 不存在。", docId))
                    Return False
                End If
                repoServer = rs.fieldsText("SERVER", "")
                repoPort = rs.fieldsInt("PORT", 0)
                ffilename_user = rs.fieldsText("FILENAME_USER", "")
                repoWinuser = rs.fieldsText("WinUser", "")
                repoWinuserPwd = rs.fieldsText("WinUserPWd", "")
                ' The full storage path is the repository root followed by PHYURL, which shows
                ' that PHYURL is relative to that root.
                repoPhyPath = rs.fieldsText("REPOSITORY_PHYPATH", "") & rs.fieldsText("PHYURL", "")
                path_name = rs.fieldsText("PATH_NAME", "")


                If Not NfsWrapper.Instance.DownFile(repoServer, repoPort, repoWinuser, repoWinuserPwd, repoPhyPath, localFolder, ffilename_user) Then
                    Me.m_err.CheckExecIsOk(NfsWrapper.Instance)
                    Return False
                End If
                ' The logged version is the requested revision, not m_sVersion.
                Me.LogDoAndAddMessage(path_name & "\" & ffilename_user & "," & revision.ToString())
                Return True

            Catch ex As System.Runtime.InteropServices.COMException
                Me.m_err.SetError(ex)
            Catch ex As Exception
                Me.m_err.SetError(20406, ex.Message)
            End Try

            Return False

        End Function

        ''' <summary>
        ''' 加入依附文档
        ''' </summary>
        ''' <param name="dependOnDocs"></param>
        ''' <param name="dba"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function InsertDependDocLinks(ByVal dependOnDocs As String, _
                                      ByVal dba As CLDBCommon.IDBAccessor) As Boolean

            ' Same list handling as addDependDoc, but on the caller's accessor and without
            ' committing, so Add commits the links together with its other statements.
            If Not String.IsNullOrEmpty(dependOnDocs) Then
                m_sDependDocIds = dependOnDocs
            End If

            If String.IsNullOrEmpty(m_sDependDocIds) Then  '无依附关系
                Return True
            End If
            Dim arg1 As Integer = -1
            Dim PPaSet As New cESParams()

            Dim arr() As String = Split(m_sDependDocIds, ",", , vbBinaryCompare)
            Dim i As Integer

            For i = 0 To arr.Length - 1
                arg1 = -1
                arg1 = arg1 + 1
                PPaSet.SetInt(arg1, "DOC_ID", m_nDocId)
                arg1 = arg1 + 1
                PPaSet.SetInt(arg1, "LINKTO_DOC_ID", CInt(arr(i)))
                arg1 = arg1 + 1
                PPaSet.SetInt(arg1, "DEPENDON", 1)
            Next

            If Not dba.InsertTable("ES_DMDOC_LINK", PPaSet) Then
                Me.m_err.CheckExecIsOk(Me.m_oDba)
                Return False
            End If

            Return True
        End Function

        Private Function DmOpByDocTool(ByVal docId As Integer, ByVal state As CESENUM_DMDOC_STATE) As Boolean
            Dim arg1 As Integer
            Dim PPaSet As New cESParams()
            arg1 = -1

            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "STATE", state)
            ' Checking out writes the holder, time, kk and computer details. Any other state
            ' writes empty values for all of them.
            If state = CESENUM_DMDOC_STATE.kDmDocStateCheckedout Then
                arg1 = arg1 + 1
                PPaSet.SetInt(arg1, "CHECKOUT_BY_ID", m_oConnState.loginInfo.userId)
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_BY_NAME", m_oConnState.loginInfo.userName)
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_TIME", Me.DBPub.SqlFuncDateTime(Me.m_oDba.DBMSType), True)
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_KK", m_sCheckOut_kk)
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_COMPUTER_NAME", m_sCheckOutComputerName)
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_COMPUTER_IP", m_sCheckOutComputerIp)
            Else
                arg1 = arg1 + 1
                PPaSet.SetInt(arg1, "CHECKOUT_BY_ID", 0)
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_BY_NAME", "")
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_TIME", "", False, True)
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_KK", "")
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_COMPUTER_NAME", "")
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_COMPUTER_IP", "")
            End If


            Dim PPaSetWhere As New cESParams()
            arg1 = -1

            arg1 = arg1 + 1
            PPaSetWhere.SetInt(arg1, "DOC_ID", docId)
            arg1 = arg1 + 1
            ' The WHERE clause adds STATE <> state, so a row already in the target state is left
            ' out of the update.
            PPaSetWhere.SetInt(arg1, "STATE", state, False, "<>")

            If Not m_oDba.UpdateTable("ES_DMDOC", PPaSet, PPaSetWhere) Then
                Me.m_err.CheckExecIsOk(Me.m_oDba)
                Return False
            End If

            ' Commits immediately, independent of any transaction an enclosing operation may have
            ' open.
            If Not m_oDba.CommitTrans() Then
                Me.m_err.CheckExecIsOk(Me.m_oDba)
                Return False
            End If

            Return True
        End Function
        ''' <summary>
        ''' 更新旧修订版本的文档记录
        ''' </summary>
        ''' <param name="dba"></param>
        ''' <param name="unChangeState"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function DmOpWithPreRevision(ByVal dba As CLDBCommon.IDBAccessor, Optional ByVal unChangeState As Boolean = False) As Boolean
            Dim PPaSet As cESParams
            Dim PPaSetWhere As cESParams
            If (unChangeState) Then
                PPaSet = New cESParams()

                PPaSetWhere = New cESParams()
                PPaSetWhere.SetInt(0, "DOC_ID", m_nDocId)
                If Not dba.UpdateTable("ES_DMDOC", PPaSet, PPaSetWhere) Then
                    Me.m_err.CheckExecIsOk(dba)
                    Return False
                End If

                Return True
            End If

            Return True

        End Function

        ''' <summary>
        ''' 将文档与指定的rc关联并写入数据库
        ''' </summary>
        ''' <param name="dba"></param>
        ''' <param name="rcId"></param>
        ''' <param name="rtId"></param>
        ''' <param name="docMatch"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function InsertRCs(ByVal dba As CLDBCommon.IDBAccessor, _
                                    ByVal rcId As String, _
                                    ByVal rtId As String, _
                                    ByVal docMatch As CesEnum_DocMatch _
            ) As Boolean
            Dim arg1 As Integer = -1
            Dim PPaSet As cESParams
            Dim PPaSetWhere As cESParams

            '一个docid只能存在一个rc上
            If (docMatch = CesEnum_DocMatch.EveryDocHasOneRc) Then
                ' In one-RC-per-document mode, existing rows for this DOC_ID and RT_ID with
                ' CAXFORM isCaxForm are deleted first, so only the new RC remains for that RT.
                PPaSetWhere = New cESParams()
                arg1 = arg1 + 1
                PPaSetWhere.SetInt(arg1, "CAXFORM", CesEnumCaxForm.isCaxForm)
                arg1 = arg1 + 1
                PPaSetWhere.SetInt(arg1, "DOC_ID", m_nDocId)
                arg1 = arg1 + 1
                PPaSetWhere.SetText(arg1, "RT_ID", rtId)
                If Not dba.DeleteTable("ES_DMDOC_RC", PPaSetWhere) Then
                    Me.m_err.CheckExecIsOk(dba, ToString())
                    Return False
                End If
            End If


            '写数据库
            arg1 = -1
            PPaSet = New cESParams()
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "RC_ID", rcId)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "DOC_ID", m_nDocId)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "CAXFORM", CesEnumCaxForm.isCaxForm)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "RT_ID", rtId)
            Dim iRealRevision As Integer = 0
            ' REVISION is 0 unless each revision has its own RC. In that case it is m_iRevision+1,
            ' which during CheckIn is the revision being created. Example: checking in over
            ' revision 4 records 5.
            If (docMatch = CesEnum_DocMatch.EveryRevisionHasOneRc) Then   '每个版本一个rc时记录新版本号
                iRealRevision = m_iRevision + 1
            End If
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "REVISION", iRealRevision)

            If Not dba.InsertTable("ES_DMDOC_RC", PPaSet) Then
                Me.m_err.CheckExecIsOk(dba, ToString())
                Return False
            End If

            Return True

        End Function

        Private Function DeleteDocRecord(ByVal dba As CLDBCommon.IDBAccessor) As Boolean
            ' Deletes the ES_DMDOC row on the given accessor; the caller commits.
            Dim PPaSet As New cESParams()
            PPaSet.SetInt(0, "DOC_ID", m_nDocId)

            If Not dba.DeleteTable("ES_DMDOC", PPaSet) Then
                Me.m_err.CheckExecIsOk(dba)
                Return False
            End If

            Return True

        End Function

        Private Sub LastModifiedInfoHasChanged()
            ' Stamps the in-memory last-operator fields with the logged-in user and the local Now.
            ' InsertDb and InsertDoNewRevision4Update write the ID and name from these fields.
            m_nLastOperatorId = m_oConnState.loginInfo.userId
            m_sLastOperatorName = m_oConnState.loginInfo.userName
            m_dtLastOperateTime = Now
        End Sub

        ''' <summary>
        ''' 更新数据库中的文档记录，版本号加1
        ''' </summary>
        ''' <param name="dba"></param>
        ''' <param name="phyUrl"></param>
        ''' <param name="keepCheckedOut"></param>
        ''' <param name="docName"></param>
        ''' <param name="fileNameUser"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function InsertDoNewRevision4Update(ByVal dba As CLDBCommon.IDBAccessor, ByVal phyUrl As String, Optional ByVal keepCheckedOut As Boolean = True, Optional ByVal docName As String = "", Optional ByVal fileNameUser As String = "") As Boolean

            LastModifiedInfoHasChanged()

            Dim PPaSet As New cESParams()
            Dim arg1 = -1

            arg1 = arg1 + 1
            ' REVISION and VERSION are both set from the text REVISION+1 with the True flag, so
            ' the increment is based on the stored row rather than on m_iRevision.
            PPaSet.SetText(arg1, "REVISION", "REVISION+1", True)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "VERSION", "REVISION+1", True)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "CAXDOCTYPE", m_nCaxdoctype)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "SIZE_G", m_nSizeG)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "SIZE_M", m_nSizeM)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "SIZE_B", m_nSizeKb)

            ' An empty phyUrl leaves PHYURL unchanged, which Rename relies on when the file name
            ' stays the same.
            If (Not String.IsNullOrEmpty(phyUrl)) Then
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "PHYURL", phyUrl)
            End If

            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "OPERATOR_ID", m_nLastOperatorId)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "OPERATOR_NAME", m_sLastOperatorName)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "OPERATE_TIME", Me.DBPub.SqlFuncDateTime(dba.DBMSType), True)


            ' 不保持签出时，清除签出信息
            If Not keepCheckedOut Then
                arg1 = arg1 + 1
                PPaSet.SetInt(arg1, "CHECKOUT_BY_ID", 0)
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_BY_NAME", "")

                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_TIME", "", False, True)
                arg1 = arg1 + 1
                PPaSet.SetInt(arg1, "STATE", CESENUM_DMDOC_STATE.kDmDocStateReadonly)

                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_KK", "")
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_COMPUTER_NAME", "")
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "CHECKOUT_COMPUTER_IP", "")

            End If
            'Update Rename
            If Not String.IsNullOrEmpty(docName) Then
                ' Empty names leave DOC_NAME and FILENAME_USER unchanged, which is why CheckIn
                ' passes empty strings.
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "DOC_NAME", docName)
            End If
            If Not String.IsNullOrEmpty(fileNameUser) Then
                arg1 = arg1 + 1
                PPaSet.SetText(arg1, "FILENAME_USER", fileNameUser)
            End If
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "EXT", m_sExt)

            Dim PPaSetWhere As New cESParams()
            PPaSetWhere.SetInt(0, "DOC_ID", m_nDocId)

            If Not dba.UpdateTable("ES_DMDOC", PPaSet, PPaSetWhere) Then
                Me.m_err.CheckExecIsOk(dba)
                Return False
            End If

            ' While the checkout continues, the local store gets a record for revision+1 with the
            ' same path, CRC and kk. A later check-in therefore still finds a matching local kk
            ' for the new revision.
            If keepCheckedOut Then
                If Not FgetDmDocLocalObj().Add(m_nDocId, m_iRevision + 1, m_oConnState.loginInfo.userId, m_sLocalPath, m_sCrc, Me.m_sCheckOut_kk) Then
                    Me.m_err.CheckExecIsOk(FgetDmDocLocalObj())
                    Return False
                End If
            End If

            Return True
        End Function

        Private Function InsertDocHistory(ByVal dba As CLDBCommon.IDBAccessor, ByVal phUrl As String) As Boolean

            ' Allocation uses m_oDba even though the insert runs on the dba argument.
            If m_nFileId = 0 Then
                m_nFileId = Me.DBPub.GetSysId(Me.m_oDba, CESENUM_SYSID.kSysIdDmFileId, 1)
                If Me.m_err.CheckExecIsOk(Me.DBPub.err) = False Then
                    Return False
                End If

            End If


            Dim sSql As String
            Dim PPaSet As cESParams
            Dim arg1 As Integer ''History 表跟doc表相比多了commitby_id,commitby_name,commit_time．
            sSql = ""

            sSql = "insert into ES_DMDOC_HISTORY"
            sSql = sSql & " ("
            sSql = sSql & Join(New String() { _
                "FILE_ID", _
                "DOC_ID", _
                "REVISION", _
                "REPOSITORY_ID", _
                "FOLDER_ID", _
                "DOC_NAME", _
                "FILENAME_USER", _
                "PHYURL", _
                "VERSION", _
                "CAXDOCTYPE", _
                "COMMITBY_ID", _
                "COMMITBY_NAME", _
                "COMMIT_TIME", _
                "SIZE_G", _
                "SIZE_M", _
                "SIZE_B", _
                "CRC", _
                "PATH_NAME", _
                "REPOSITORY_NAME", _
                "REPOSITORY_PHYPATH", _
                "SERVER", _
                "PORT" _
                }, ",")
            sSql = sSql & ") "
            sSql = sSql & " select  "
            ' INSERT ... SELECT copies most values from this document's ES_V_DMDOC row. FILE_ID is
            ' embedded as a literal, and the commit time comes from DBPub.SqlFuncDateTime. The
            ' three ? markers take PHYURL, COMMITBY_ID and COMMITBY_NAME, and DOC_ID comes last
            ' for the WHERE clause, which is the order the parameters are added below.
            sSql = sSql & Join(New String() { _
                m_nFileId, "DOC_ID", "REVISION", "REPOSITORY_ID", _
                "FOLDER_ID", "DOC_NAME", "FILENAME_USER", "?", "VERSION", "CAXDOCTYPE", _
                "?", "?", Me.DBPub.SqlFuncDateTime(dba.DBMSType), "SIZE_G", "SIZE_M", "SIZE_B", "CRC", "PATH_NAME", "REPOSITORY_NAME", "REPOSITORY_PHYPATH", _
                "SERVER", "PORT"}, ",")
            sSql = sSql & " from ES_V_DMDOC"
            sSql = sSql & " where DOC_ID=?"

            PPaSet = New cESParams()
            arg1 = -1
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "PHYURL", phUrl)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "COMMITBY_ID", m_oConnState.loginInfo.userId)
            arg1 = arg1 + 1
            PPaSet.SetText(arg1, "COMMITBY_NAME", m_oConnState.loginInfo.userName)
            arg1 = arg1 + 1
            PPaSet.SetInt(arg1, "DOC_ID", m_nDocId)

            dba.ExecSql(sSql, PPaSet)
            If Not Me.m_err.CheckExecIsOk(dba) Then
                Return False
            End If

            Return True

        End Function


        Private Function CopyHistoryFile(ByVal docId As Integer, ByVal revision As Integer, ByVal fileNameUser As String, ByVal currentPhypath As String, ByRef historyFilePhyUrl As String) As Boolean

            ' Server-side copy of currentPhypath to a new history path for docId and revision.
            ' Once GetDocLocalFilePath succeeds, the path is returned through historyFilePhyUrl
            ' even if the copy fails, which lets callers still record the history row for error
            ' -1.
            If (Not GetDocLocalFilePath(docId, revision, fileNameUser, historyFilePhyUrl, True)) Then
                Return False
            End If

            If Not NfsWrapper.Instance.CopyFileTo(Me.repositoryId, currentPhypath, historyFilePhyUrl) Then
                Me.m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return False
            End If

            Return True

        End Function

        Private Sub ChangeDocByCheckOut(Optional ByVal cancelCheckOut As Boolean = False)

            ' Mirrors in memory what DmOpByDocTool writes to the row. The kk and computer fields
            ' are not touched.
            If Not cancelCheckOut Then
                m_nCheckoutById = m_oConnState.loginInfo.userId
                m_sCheckoutByName = m_oConnState.loginInfo.userName
                m_dtCheckoutTime = Now
                m_nState = CESENUM_DMDOC_STATE.kDmDocStateCheckedout
            Else
                m_nCheckoutById = 0
                m_sCheckoutByName = ""
                m_dtCheckoutTime = Now
                m_nState = CESENUM_DMDOC_STATE.kDmDocStateReadonly
            End If

        End Sub

        Private Sub ReChangeDocInfo(ByVal newPhyUrl As String, Optional ByVal newDocName As String = "", Optional ByVal newFileNameUser As String = "")
            '更新版本号
            m_iRevision = m_iRevision + 1
            m_sVersion = m_iRevision.ToString
            If Not String.IsNullOrEmpty(newPhyUrl) Then
                m_sPhyurl = newPhyUrl
            End If
            If Not String.IsNullOrEmpty(newDocName) Then
                m_sDocName = newDocName
            End If

            If Not String.IsNullOrEmpty(newFileNameUser) Then
                m_sFilenameUser = newFileNameUser
            End If
        End Sub

        ''' <summary>
        ''' 记录新建草图文档的历史
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub AddLog(Optional ByVal desc As String = "")


            ' The logged revision is m_iRevision, which is 1 for a newly added document.
            Dim oDmLog As New DmLog(Me.m_oConnState)
            oDmLog.SaveNewLog(ResourceExternal.LoadResString("R1020"), _
                           desc, _
                           Me.m_nDocId, _
                           CESENUM_DMLOG_OBJTYPE.kDmLogObjDoc, _
                           CESENUM_DMLOG_OPTYPE.kDmLogOpAdd, _
                           m_err.GetErrMsg(ResourceExternal.LoadResString("R1021"), Me.m_sDocName, Me.m_sFilenameUser, Me.m_sPathName), _
                           Me.m_nRepositoryId, _
                           Me.m_sPathId, _
                           "", _
                           Me.m_iRevision)

        End Sub

        Private Sub LogAddLogOnRename(ByVal newDocName As String, ByVal newFileName As String, Optional ByVal desc As String = "")

            ' Runs after ReChangeDocInfo, so the revision and version passed are those of the
            ' revision the rename created.
            Dim oDmLog As New DmLog(Me.m_oConnState)
            oDmLog.SaveNewLog(ResourceExternal.LoadResString("R1022"), _
                           desc, _
                           Me.m_nDocId, _
                           CESENUM_DMLOG_OBJTYPE.kDmLogObjDoc, _
                           CESENUM_DMLOG_OPTYPE.kDmLogOpRename, _
                           m_err.GetErrMsg(ResourceExternal.LoadResString("R1023"), Me.m_sDocName, Me.m_sFilenameUser, newDocName, newFileName, Me.m_sVersion, Me.m_sPathName), _
                           Me.m_nRepositoryId, _
                           Me.m_sPathId, _
                           "", _
                           Me.m_iRevision)

        End Sub

        Private Sub LogAddLogOnCheckout(Optional ByVal desc As String = "")

            ' Runs after the row update, and before any revision change, so it logs the revision
            ' that was checked out.
            Dim oDmLog As New DmLog(Me.m_oConnState)
            oDmLog.SaveNewLog(ResourceExternal.LoadResString("R1024"), _
                           desc, _
                           Me.m_nDocId, _
                           CESENUM_DMLOG_OBJTYPE.kDmLogObjDoc, _
                           CESENUM_DMLOG_OPTYPE.kDmLogOpCheckout, _
                           m_err.GetErrMsg(ResourceExternal.LoadResString("R1025"), Me.m_sDocName, Me.m_sFilenameUser, Me.m_sVersion, Me.m_sPathName), _
                           Me.m_nRepositoryId, _
                           Me.m_sPathId, _
                           "", _
                           Me.m_iRevision)

        End Sub

        Private Sub LogAddLogCheckIn(Optional ByVal desc As String = "")

            ' CheckIn calls this after ReChangeDocInfo, so the logged revision and version are the
            ' new ones, and CheckIn's desc argument is stored here.
            Dim oDmLog As New DmLog(Me.m_oConnState)
            oDmLog.SaveNewLog(ResourceExternal.LoadResString("R1026"), _
                           desc, _
                           Me.m_nDocId, _
                           CESENUM_DMLOG_OBJTYPE.kDmLogObjDoc, _
                           CESENUM_DMLOG_OPTYPE.kDmLogOpCheckin, _
                           m_err.GetErrMsg(ResourceExternal.LoadResString("R1027"), Me.m_sDocName, Me.m_sFilenameUser, Me.m_sVersion, Me.m_sPathName), _
                           Me.m_nRepositoryId, _
                           Me.m_sPathId, _
                           "", _
                           Me.m_iRevision)

        End Sub

        Private Sub LogAddLogOnCancelCheckout(Optional ByVal desc As String = "")

            ' Written after the row was released; the revision logged is unchanged by a cancel.
            Dim oDmLog As New DmLog(Me.m_oConnState)
            oDmLog.SaveNewLog(ResourceExternal.LoadResString("R1028"), _
                           desc, _
                           Me.m_nDocId, _
                           CESENUM_DMLOG_OBJTYPE.kDmLogObjDoc, _
                           CESENUM_DMLOG_OPTYPE.kDmLogOpCancelCheckout, _
                           m_err.GetErrMsg(ResourceExternal.LoadResString("R1029"), Me.m_sDocName, Me.m_sFilenameUser, Me.m_sVersion, Me.m_sPathName), _
                           Me.m_nRepositoryId, _
                           Me.m_sPathId, _
                           "", _
                           Me.m_iRevision)

        End Sub

        ''' <summary>
        ''' 删除草图文档时记录操作日志
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub LogAddLogOnDeleteDoc(Optional ByVal desc As String = "")

            ' The log header carries only the type text and desc, and the document details go in
            ' the single DmLogDetail attached before Save.
            Dim oDmLog As New DmLog(Me.m_oConnState)
            oDmLog.Init(ResourceExternal.LoadResString("R1030"), _
                        desc, "", "", 0, "", "", _
                        #1/1/1900#, "", "", 0)

            AddDetailLogOnDeleteDoc(oDmLog)
            oDmLog.Save()

        End Sub

        ''' <summary>
        ''' 记录删除文档时的日志明细
        ''' </summary>
        ''' <param name="dmLog">日志对象</param>
        ''' <remarks></remarks>
        Friend Sub AddDetailLogOnDeleteDoc(ByVal dmLog As DmLog)

            ' Friend, so other code in the assembly can attach this document's delete detail to a
            ' DmLog that it saves itself.
            dmLog.Add(New DmLogDetail("", 0, _
                                   Me.m_nDocId, _
                                   CESENUM_DMLOG_OBJTYPE.kDmLogObjDoc, _
                                   CESENUM_DMLOG_OPTYPE.kDmLogOpDelete, _
                                   m_err.GetErrMsg(ResourceExternal.LoadResString("R1031"), Me.m_sDocName, Me.m_sFilenameUser, Me.m_sVersion, Me.m_sPathName), _
                                   Me.m_nRepositoryId, _
                                   Me.m_sPathId, _
                                   "", _
                                   Me.m_iRevision))

        End Sub

        ''' <summary>
        ''' 移动草图文档时记录操作日志
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub AddLogOnMove(Optional ByVal originFolderId As Integer = 0)

            ' Header with the move type text only; the detail added next carries the document and
            ' the new folder name.
            Dim oDmLog As New DmLog(Me.m_oConnState)
            oDmLog.Init(ResourceExternal.LoadResString("R1064", "文档 - 转移"), _
                        "", "", "", 0, "", "", _
                        #1/1/1900#, "", "", 0)

            AddDetailLogOnMove(oDmLog)
            oDmLog.Save()

        End Sub

        ''' <summary>
        ''' 向DmLog中添加日志明细
        ''' </summary>
        ''' <param name="dmLog">日志对象</param>
        ''' <remarks></remarks>
        Friend Sub AddDetailLogOnMove(ByVal dmLog As DmLog)

            ' Uses m_sFolderName, which ChangeFolder refreshed through GetOne just before, so the
            ' text names the destination folder.
            dmLog.Add(New DmLogDetail("", 0, _
                                   Me.m_nDocId, _
                                   CESENUM_DMLOG_OBJTYPE.kDmLogObjDoc, _
                                   CESENUM_DMLOG_OPTYPE.kDmLogOpMove, _
                                   m_err.GetErrMsg(ResourceExternal.LoadResString("R0", "转移文档 @ 到目录 @"), Me.m_sDocName, m_sFolderName), _
                                   Me.m_nRepositoryId, _
                                   Me.m_sPathId, _
                                   "", _
                                   Me.m_iRevision))

        End Sub

        ''' <summary>
        ''' 读取草图的依附文档信息。
        ''' 返回一个树节点及节点之间的[,]分隔符字符串
        ''' </summary>
        ''' <param name="DependTree"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function readDependStru(ByRef DependTree As DTreeNode, ByRef DependDBStr As String) As Boolean
            Try
                Me.m_err.Reset()

                Dim SID As Integer              'StartNodeID
                Dim EID As Integer              'EndNodeID
                Dim objNewTN As DTreeNode       'TempDTreeNode
                Dim ppaset As cESParams


                '取结果集
                ppaset = New CLDBCommon.cESParams
                Dim rs As CLDBCommon.IESRecordset
                ' The stored procedure ES_p_GetDocDependOn is called with the syntax each DBMS
                ' type expects. DocId is an Integer concatenated into the text, so only digits are
                ' added to it.
                If m_oDba.DBMSType = DBMSTypes.kDBMSOracle8 Then
                    rs = m_oDba.ExecQuery("ES_p_GetDocDependOn (" & m_nDocId & ")", ppaset)
                ElseIf m_oDba.DBMSType = DBMSTypes.kDBMSSqlServer Then
                    rs = m_oDba.ExecQuery("{call ES_p_GetDocDependOn (" & m_nDocId & ")}", ppaset)
                ElseIf m_oDba.DBMSType = DBMSTypes.kDBMSDB2 Then
                    rs = m_oDba.ExecQuery("call ES_p_GetDocDependOn (" & m_nDocId & ")", ppaset)
                Else
                    rs = m_oDba.ExecQuery("ES_p_GetDocDependOn " & m_nDocId, ppaset)
                End If

                If m_err.CheckExecIsOk(m_oDba, ToString()) = False Then
                    Return False
                End If

                '生树
                If DependTree Is Nothing Then
                    ' A Nothing argument gets a new node. An existing node is reused with its id
                    ' and name overwritten, and any children it already has are kept.
                    DependTree = New DTreeNode
                End If
                DependTree.id = Me.docId
                DependTree.name = Me.docName

                '数据库使用的节点字符序列，用逗号分隔 99,100,100,101
                DependDBStr = ""

                Dim mDic As New Dictionary(Of Integer, DTreeNode)       '存放所有节点，为生成树使用
                Dim sName As String             'EndDocName


                'BeginDoc是第一个节点，要加入
                mDic.Add(DependTree.id, DependTree)

                ' Each row gives a start ID, end ID and end name. Nodes are kept in mDic by ID, so
                ' an ID seen again reuses its node, and a node with several parents appears under
                ' each. Example: rows (7,8) and (9,8) put node 8 under both 7 and 9.
                Do While rs.eof = False
                    SID = rs.fieldsInt(0, 0)            'StartDocID
                    EID = rs.fieldsInt(1, 0)            'EndDocID
                    sName = rs.fieldsText(2, Nothing)   'EndDocName

                    '查找或新增开始节点
                    If mDic.ContainsKey(SID) = False Then
                        ' A start ID seen for the first time gets an unnamed node that hangs from
                        ' nothing until it shows up as some row's end ID.
                        objNewTN = New DTreeNode
                        objNewTN.id = SID
                        mDic.Add(SID, objNewTN)
                    Else
                        objNewTN = mDic.Item(SID)
                    End If

                    '查找或新增结束节点
                    If mDic.ContainsKey(EID) = True Then
                        '存在节点，说明是其它节点的父节点
                        mDic.Item(EID).name = sName
                        objNewTN.Children.Add(mDic.Item(EID))
                    Else
                        '不存在节点，增加
                        Dim objNewTN2 As New DTreeNode
                        objNewTN2.id = EID
                        objNewTN2.name = sName
                        objNewTN.Children.Add(objNewTN2)

                        mDic.Add(EID, objNewTN2)
                    End If

                    ' DependDBStr collects start,end pairs in row order, e.g. rows (3,4) and (4,6)
                    ' give "3,4,4,6". This is the pair format updateDepend takes for both its
                    ' arguments.
                    DependDBStr = DependDBStr & rs.fieldsInt(0, 0) & "," & rs.fieldsInt(1, 0) & ","

                    rs.MoveNext()
                Loop

                '去掉DBString最右面的一个,
                If DependDBStr <> "" Then
                    DependDBStr = DependDBStr.Substring(0, DependDBStr.Length - 1)
                End If



                Return True

            Catch ex As System.Runtime.InteropServices.COMException
                Me.m_err.SetError(ex)
            Catch ex As Exception
                Me.m_err.SetError(20402, ex.Message)
            End Try

            Return False

        End Function

        ''' <summary>
        ''' 生分支树
        ''' </summary>
        ''' <param name="pTN">父节点</param>
        ''' <param name="mTNStr">包括所有节点信息的字符串</param>
        ''' <param name="pId">子节点ID</param>
        ''' <remarks></remarks>
        Private Sub createTreeNode(ByRef pTN As DTreeNode, ByRef mTNStr As Dictionary(Of Integer, String), ByVal pId As Integer, ByRef mTNAll As Dictionary(Of Integer, String))

            ' Recursive builder. If pId has an entry in mTNStr, a node named from mTNAll is added
            ' under pTN, and each comma-separated child ID is expanded the same way. An ID without
            ' an entry adds nothing, which ends that branch.
            If mTNStr.ContainsKey(pId) = True Then
                Dim Larr() As String
                Dim tempDTN As New DTreeNode
                tempDTN.id = Convert.ToInt32(pId)
                tempDTN.name = mTNAll.Item(tempDTN.id)
                pTN.Children.Add(tempDTN)


                Dim Lstr As String = mTNStr.Item(pId)
                Larr = Lstr.Split(","c)
                Dim l As Integer
                For l = 0 To Larr.Length - 1
                    createTreeNode(tempDTN, mTNStr, Convert.ToInt32(Larr(l)), mTNAll)
                Next
            End If

        End Sub
        ''' <summary>
        ''' 依附关系用逗号隔开 SDependStr永远是原始状态
        ''' TDependStr是修改后的状态，对于新加载的doc可能没有依附关系，所以会为空
        ''' </summary>
        ''' <param name="SDependStr"></param>
        ''' <param name="TDependStr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function updateDepend(ByVal SDependStr As String, ByVal TDependStr As String) As Boolean

            '先删除，再插入
            '删除数据库中的依附关系节点（节点1，节点2，关系类型）
            Dim SDArray() As String
            Dim i As Integer
            Dim ppaset As cESParams


            Try
                m_err.Reset()
                ' Deletes every pair from the original string, then inserts every pair from the
                ' new one, and commits once at the end. Example: "5,6,6,7" means links (5,6) and
                ' (6,7), each with DEPENDON 1.
                If SDependStr <> "" Then
                    SDArray = Split(SDependStr, ",")
                    ' Step 2 walks the pairs. An odd number of entries makes index i + 1 go out of
                    ' range, which surfaces as error 20402.
                    For i = 0 To UBound(SDArray) Step 2
                        ppaset = New cESParams
                        Dim Pos As Integer = -1
                        Pos = Pos + 1
                        ppaset.SetInt(Pos, "DOC_ID", CInt(SDArray(i)), False)
                        Pos = Pos + 1
                        ppaset.SetInt(Pos, "LINKTO_DOC_ID", CInt(SDArray(i + 1)), False)
                        Pos = Pos + 1
                        ppaset.SetInt(Pos, "DEPENDON", 1, False)
                        If Not m_oDba.DeleteTable("ES_DMDOC_LINK", ppaset) Then
                            Me.m_err.CheckExecIsOk(m_oDba, ToString())
                            Return False
                        End If
                    Next
                End If

                '插入数据库中的依附关系节点（节点1，节点2，关系类型）
                If TDependStr <> "" Then
                    Dim TDArray() As String = Split(TDependStr, ",")
                    ' An empty target string inserts nothing, so passing the original pairs with
                    ' an empty target removes every listed link.
                    For i = 0 To UBound(TDArray) Step 2
                        ppaset = New cESParams
                        Dim Pos As Integer = -1
                        Pos = Pos + 1
                        ppaset.SetInt(Pos, "DOC_ID", CInt(TDArray(i)), False)
                        Pos = Pos + 1
                        ppaset.SetInt(Pos, "LINKTO_DOC_ID", CInt(TDArray(i + 1)), False)
                        Pos = Pos + 1
                        ppaset.SetInt(Pos, "DEPENDON", 1, False)
                        If Not m_oDba.InsertTable("ES_DMDOC_LINK", ppaset) Then
                            Me.m_err.CheckExecIsOk(m_oDba, ToString())
                            Return False
                        End If
                    Next
                End If

                If Not m_oDba.CommitTrans() Then
                    Me.m_err.CheckExecIsOk(Me.m_oDba)
                    Return False
                End If

                Return True


            Catch ex As System.Runtime.InteropServices.COMException
                Me.m_err.SetError(ex)
            Catch ex As Exception
                Me.m_err.SetError(20402, ex.Message)
            End Try

            Return False

        End Function
    End Class


End Namespace
