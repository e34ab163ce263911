' Gives names to the database objects and column names that the document-management code uses, so
' queries and record lookups refer to one constant instead of repeating string literals. The first
' region names tables and other database objects, each with a value equal to its identifier. The
' second region names columns for authority, documents, check-out, links, downloads, folders,
' logs, baselines and repositories. Later constants name design-parameter keys and result-set
' column settings. Several identifiers share a value, so the same column text can be reached under
' more than one name, and renaming a column means updating every constant that holds it.
Option Compare Text

Imports VB = Microsoft.VisualBasic
Module CESConst_dm_fldDefine
#Region "表名定义"
    ''' <summary>
    ''' Each value repeats its identifier exactly, and code that builds SQL from these names depends
    ''' on that text, so renaming an object needs the string changed, not just the identifier.
    ''' </summary>
    Public Const ES_DMAUTH As String = "ES_DMAUTH" '权限
    Public Const ES_DMDOC As String = "ES_DMDOC"
    Public Const ES_DMDOC_DEPEND As String = "ES_DMDOC_DEPEND"
    Public Const ES_DMDOC_HISTORY As String = "ES_DMDOC_HISTORY" '被取代
    Public Const ES_DMDOC_LINK As String = "ES_DMDOC_LINK"
    Public Const ES_DMDOC_LOCAL As String = "ES_DMDOC_LOCAL"
    Public Const ES_DMDOC_RC As String = "ES_DMDOC_RC"
    Public Const ES_DMFOLDER As String = "ES_DMFOLDER"
    Public Const ES_DMLOG As String = "ES_DMLOG"
    Public Const ES_DMLOG_DETAIL As String = "ES_DMLOG_DETAIL"
    Public Const ES_DMMANAGE As String = "ES_DMMANAGE"
    Public Const ES_DMREPOSITORY As String = "ES_DMREPOSITORY"
    Public Const ES_DMBASELINE As String = "ES_DMBASELINE"
    Public Const ES_DMBASELINE_FOLDER As String = "ES_DMBASELINE_FOLDER"
    Public Const ES_DMBASELINE_DOCS As String = "ES_DMBASELINE_DOCS"
    Public Const ES_DMBASELINE_DOC_LINK As String = "ES_DMBASELINE_DOC_LINK"
    Public Const ES_DMBASELINE_DOC_DEPEND As String = "ES_DMBASELINE_DOC_DEPEND"
    Public Const ES_DMCOL_SETTING As String = "ES_DMCOL_SETTING"
    Public Const ES_SesLog As String = "ES_SesLog"
    Public Const ES_V_DMAUTH As String = "ES_V_DMAUTH"
    Public Const ES_V_DMAUTH_ALL As String = "ES_V_DMAUTH_ALL"
    Public Const ES_V_DMDOC As String = "ES_V_DMDOC"
    Public Const ES_V_DMDOC_ALL As String = "ES_V_DMDOC_ALL"
    Public Const ES_V_DMFOLDER As String = "ES_V_DMFOLDER"
    Public Const ES_V_DMFOLDER_WITHAUTH As String = "ES_V_DMFOLDER_WITHAUTH"
    Public Const ES_V_DMAUTH_USER_1 As String = "ES_V_DMAUTH_USER_1"
    Public Const ES_V_DMMANAGE As String = "ES_V_DMMANAGE"
    Public Const ES_V_DMREPOSITORY As String = "ES_V_DMREPOSITORY"
    Public Const ES_V_DMMANAGE_FOLDER_RW As String = "ES_V_DMMANAGE_FOLDER_RW"
    Public Const ES_V_DMDOC_RC As String = "ES_V_DMDOC_RC"
    Public Const ES_p_GetDmFolderWithUserAuth As String = "ES_p_GetDmFolderWithUserAuth"
#End Region

#Region "字段名定义"
    ''' <summary>
    ''' Authority columns: a grant names its subject through USER_OR_ROLE together with USER_ID or
    ''' ROLE_ID, and R, W and M hold the flags described beside them.
    ''' </summary>
    Public Const FLD_DM_AUTH_ID As String = "AUTH_ID" '自动编号
    Public Const FLD_DM_USER_OR_ROLE As String = "USER_OR_ROLE" '授权对象的标识  
    Public Const FLD_DM_USER_ID As String = "USER_ID" '授权对象的标识  值为 user,role
    Public Const FLD_DM_ROLE_ID As String = "ROLE_ID" '授权对象的标识  值为user,role
    Public Const FLD_DM_DEPT_SCOPE As String = "DEPT_SCOPE" '授权时，权限将授予当前部门及其 价格范围
    Public Const FLD_DM_DEPT_IDS As String = "DEPT_IDS" '授权时，权限将授予当前部门及其 价格范围
    Public Const FLD_DM_R As String = "R" '是否为读授权对象
    Public Const FLD_DM_W As String = "W" '是否为写授权对象
    Public Const FLD_DM_USER_NAME As String = "USER_NAME" '所有者姓名
    Public Const FLD_DM_ROLE_NAME As String = "ROLE_NAME" '所有者角色名
    Public Const FLD_DM_M As String = "M" '用于标记管理员账号，s = 1 为管理员账号，0为普通用户
    '文档信息
    Public Const FLD_DM_DOC_ID As String = "DOC_ID"
    Public Const FLD_DM_REVISION As String = "REVISION" '文档版本
    Public Const FLD_DM_DOC_NAME As String = "DOC_NAME"
    Public Const FLD_DM_FILENAME_USER As String = "FILENAME_USER" '增加用户设定的文件的名称
    Public Const FLD_DM_PHYURL As String = "PHYURL" '文档放在仓库中的地址
    Public Const FLD_DM_VERSION As String = "VERSION" '文档当前的版本 
    Public Const FLD_DM_CAXDOCTYPE As String = "CAXDOCTYPE" '文档
    Public Const FLD_DM_OPERATOR_ID As String = "OPERATOR_ID" '文档的操作者ID
    Public Const FLD_DM_OPERATOR_NAME As String = "OPERATOR_NAME" '操作者姓名
    Public Const FLD_DM_OPERATE_TIME As String = "OPERATE_TIME" '入库时间
    Public Const FLD_DM_SIZE_G As String = "SIZE_G" '文档大小。文档大小以g,m,b表示，只有一个为数值，其余为0
    Public Const FLD_DM_SIZE_M As String = "SIZE_M" '文档大小。文档大小以g,m,b表示，只有一个为数值，其余为0
    Public Const FLD_DM_SIZE_B As String = "SIZE_B" '文档大小。文档大小以g,m,b表示，只有一个为数值，其余为0
    Public Const FLD_DM_CRC As String = "CRC" '检验码。在上架时，计算机本文的校验码
    Public Const FLD_DM_STATE As String = "STATE" '文档的状态信息。0=非工作，1=检出、2=检入
    Public Const FLD_DM_EXT As String = "EXT" '文档的后缀名，只有在入库时才设置，其他只读
    '检出者相关信息
    Public Const FLD_DM_CHECKOUT_BY_ID As String = "CHECKOUT_BY_ID" '检出者的ID
    Public Const FLD_DM_CHECKOUT_BY_NAME As String = "CHECKOUT_BY_NAME" '检出者姓名
    Public Const FLD_DM_CHECKOUT_TIME As String = "CHECKOUT_TIME" '检出时间
    ''' <summary>
    ''' CHECKOUT_KK is also the value of FLD_DM_LOCAL_CHECKOUT_KK in the download section, so both
    ''' identifiers address the same column name.
    ''' </summary>
    Public Const FLD_DM_CHECKOUT_KK As String = "CHECKOUT_KK" '检出取查看密钥
    ''' <summary>
    ''' The identifier drops an underscore that the column text keeps, giving
    ''' CHECKOUT_COMPUTER_NAME, and the same holds for CHECKOUT_COMPUTER_IP.
    ''' </summary>
    Public Const FLD_DM_CHECKOUTCOMPUTERNAME As String = "CHECKOUT_COMPUTER_NAME" '检出计算机名
    Public Const FLD_DM_CHECKOUTCOMPUTERIP As String = "CHECKOUT_COMPUTER_IP" '检出计算机IP
    Public Const FLD_DM_REPOSITORY_NAME As String = "REPOSITORY_NAME"
    Public Const FLD_DM_FILE_ID As String = "FILE_ID"
    ''' <summary>
    ''' LINKTO_DOC_ID and DEPENDON_DOC_ID each appear twice: here without the DM prefix, and below
    ''' as FLD_DM_LINKTO_DOC_ID and FLD_DM_DEPENDON_DOC_ID. Either identifier gives the same column.
    ''' </summary>
    Public Const FLD_LINKTO_DOC_ID As String = "LINKTO_DOC_ID"
    Public Const FLD_DEPENDON_DOC_ID As String = "DEPENDON_DOC_ID"
    '依赖与依赖于DEPENDON_DOC_ID
    Public Const FLD_DM_DEPENDON_DOC_ID As String = "DEPENDON_DOC_ID" '依赖于，保存DOC_ID
    Public Const FLD_DM_COMMITBY_ID As String = "COMMITBY_ID" '提交者的id值
    Public Const FLD_DM_COMMITBY_NAME As String = "COMMITBY_NAME" '检入者姓名
    Public Const FLD_DM_COMMIT_TIME As String = "COMMIT_TIME" '检入时间
    Public Const FLD_DM_REPOSITORY_PHYPATH As String = "REPOSITORY_PHYPATH"
    '链接配置
    Public Const FLD_DM_LINKTO_DOC_ID As String = "LINKTO_DOC_ID" '文档链向目标的id
    ''' <summary>
    ''' DEPENDON has no _DOC_ID suffix, so it is a different column name from
    ''' FLD_DM_DEPENDON_DOC_ID, even though both descriptions mention the target's id.
    ''' </summary>
    Public Const FLD_DM_DEPENDON As String = "DEPENDON" '文档依赖于目标的id

    '文档下载
    Public Const FLD_DM_FILENAME As String = "FILENAME" ' 下载文件的文件名
    Public Const FLD_DM_LOCAL_PATH As String = "LOCAL_PATH" ' 下载文件的本地存放路径
    Public Const FLD_DM_DOWNLOAD_TIME As String = "DOWNLOAD_TIME" '最后一次下载时间
    Public Const FLD_DM_LOCAL_CHECKOUT_KK As String = "CHECKOUT_KK" '最后一次下载时检出密匙
    '文档查看
    Public Const FLD_DM_RC_ID As String = "RC_ID" ' 查看器的id值
    Public Const FLD_DM_CAXFORM As String = "CAXFORM" ' 查看器可查看的类型
    '用户单位
    Public Const FLD_DM_RT_ID As String = "RT_ID" '用户单位
    '文件夹
    Public Const FLD_DM_FOLDER_ID As String = "FOLDER_ID"
    Public Const FLD_DM_FOLDER_NAME As String = "FOLDER_NAME" ' 文件夹名称
    ''' <summary>
    ''' Folder hierarchy columns: PARENT_FOLDER_ID points to the parent folder, while PATH_ID,
    ''' PATH_NAME and FOLDER_LEVEL carry the path and depth described beside them.
    ''' </summary>
    Public Const FLD_DM_PARENT_FOLDER_ID As String = "PARENT_FOLDER_ID" '父目录ID值
    Public Const FLD_DM_PATH_ID As String = "PATH_ID" '文件夹路径
    Public Const FLD_DM_PATH_NAME As String = "PATH_NAME" '文件夹路径名称
    Public Const FLD_DM_FOLDER_LEVEL As String = "FOLDER_LEVEL" '文件夹层数
    Public Const FLD_DM_INHERIT_SUPER As String = "INHERIT_SUPER" '是否继承父目录的权限设置
    '文件夹视图
    Public Const FLD_DM_PARENT_FOLDER_NAME As String = "PARENT_FOLDER_NAME"
    Public Const FLD_DM_PARENT_PATH_ID As String = "PARENT_PATH_ID" '父目录ID值
    Public Const FLD_DM_PARENT_PATH_NAME As String = "PARENT_PATH_NAME" '文件夹路径
    '文档日志
    Public Const FLD_DM_LOG_ID As String = "LOG_ID"
    Public Const FLD_DM_SES_ID As String = "SES_ID"
    Public Const FLD_DM_LOG_DESC As String = "LOG_DESC"
    Public Const FLD_DM_USER_LOGIN As String = "USER_LOGIN"
    Public Const FLD_DM_OP_TIME As String = "OP_TIME"
    Public Const FLD_DM_COMPUTER As String = "COMPUTER"
    ''' <summary>
    ''' IP is also the value of FLD_ES_IP in the design-parameter group, so one string serves as
    ''' both a log column and a parameter key.
    ''' </summary>
    Public Const FLD_DM_IP As String = "IP"
    Public Const FLD_DM_APP_NO As String = "APP_NO"
    Public Const FLD_DM_FUNC_NAME As String = "FUNC_NAME"
    Public Const FLD_DM_LOG_NO As String = "LOG_NO"
    Public Const FLD_DM_OBJECT_ID As String = "OBJECT_ID"
    Public Const FLD_DM_OBJECT_TYPE As String = "OBJECT_TYPE"
    Public Const FLD_DM_OP_TYPE As String = "OP_TYPE"
    Public Const FLD_DM_OP_SPEC As String = "OP_SPEC"
    Public Const FLD_DM_CONTENT As String = "CONTENT"
    '基线
    Public Const FLD_DM_DOC_REVISION As String = "DOC_REVISION"
    Public Const FLD_DM_BASELINE_ID As String = "BASELINE_ID"
    Public Const FLD_DM_BASELINE_NAME As String = "BASELINE_NAME"
    Public Const FLD_DM_DESCRIPTION As String = "DESCRIPTION"
    Public Const FLD_DM_LINKTO_REVISION As String = "LINKTO_REVISION"
    Public Const FLD_DM_DEPENDON_REVISION As String = "DEPENDON_REVISION"
    '仓库
    Public Const FLD_DM_REPOSITORY_ID As String = "REPOSITORY_ID"
    ''' <summary>
    ''' NAME is a generic column text, so a lookup by it matches any result set that has a NAME
    ''' column, not only repositories.
    ''' </summary>
    Public Const FLD_DM_NAME As String = "NAME"
    Public Const FLD_DM_SERVER As String = "SERVER"
    Public Const FLD_DM_PORT As String = "PORT"
    ''' <summary>
    ''' WinUser and WinUserPWd are mixed case, unlike the upper-case repository columns around them;
    ''' keep the case as written wherever names are compared case-sensitively.
    ''' </summary>
    Public Const FLD_DM_WIN_USER As String = "WinUser"
    Public Const FLD_DM_WIN_USERPWD As String = "WinUserPWd"
    Public Const FLD_DM_PHYPATH As String = "PHYPATH"
    Public Const FLD_DM_REPOSITORY_DESC As String = "REPOSITORY_DESC"
    Public Const FLD_DM_CREATOR_ID As String = "CREATOR_ID"
    Public Const FLD_DM_CREATOR_NAME As String = "CREATOR_NAME"
    Public Const FLD_DM_CREATE_TIME As String = "CREATE_TIME"
    '基于操作历史记录内容文档的问题
    Public Const FLD_DM_HISTORY_PART As String = "HistoryPart"
    Public Const FLD_DM_HISTORY_RECORDS As String = "HistoryRecords"
    '判断是否需要清除本地的临时文件
    Public Const FLD_DM_CLEAR_TEMPFILE As String = "ClearTempFile"
#End Region


    '与设计参数有关
    Public Const FLD_ES_USER_ID As String = "UserId"
    Public Const FLD_ES_USER_NAME As String = "UserName"
    Public Const FLD_ES_USER_LOGIN As String = "UserLogin"
    Public Const FLD_ES_COMPUTER As String = "Computer"
    Public Const FLD_ES_IP As String = "IP"
    Public Const FLD_ES_SESID As String = "sesId"

    '文件夹路径
    Public Const ES_p_AdjustDmFolderPath As String = "ES_p_AdjustDmFolderPath"


#Region "结果集列定义"
    '列设置
    '字段名     
    Public Const FLD_DM_COL_KEY As String = "COL_KEY"
    'USER_ID在前面已经定义过
    Public Const FLD_DM_USER_ID_1 As String = "USER_ID"
    '序号
    Public Const FLD_DM_ORDER_NO As String = "ORDER_NO"
    '是否显示
    Public Const FLD_DM_SHOW_COL As String = "SHOW_COL"

    '排序
    Public Const Fld_DM_Sorting As String = "Sorting"
#End Region

End Module
