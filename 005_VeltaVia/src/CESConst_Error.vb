' Holds the integer error codes the program reports, grouped so that each area owns a block of a
' hundred: 10000 for the connection and database layer, 10100 for shared lookups, then 20000
' upward for folders, repositories, the NfsWrapper file operations, authority lists, documents,
' baselines, settings and the EsMb areas. The first two groups are written as offsets from the
' group's first constant, so changing that base moves the whole group, while every later group
' uses literal numbers. Because these are Const, each value is compiled into the code that uses
' it, so renumbering a code also means rebuilding its callers.
Option Compare Text

Module CESConst_Error
#Region "10000库的设置"

    '开放100过10999为核心层用
    Public Const kCesErrBoConnNotExists As Integer = 10000
    ''' <summary>
    ''' Offsets start at 3, so this is 10003 and the group runs from 10003 to 10009, ending at
    ''' kCesErrBoFnChangeIndex; changing kCesErrBoConnNotExists shifts all of them together.
    ''' </summary>
    Public Const kCesErrBoAKExists As Integer = kCesErrBoConnNotExists + 3
    Public Const kCesErrBoFnCheckAKIsUnique As Integer = kCesErrBoConnNotExists + 4
    Public Const kCesErrBoFnConnect As Integer = kCesErrBoConnNotExists + 5
    Public Const kCesErrBoCreateDbaError As Integer = kCesErrBoConnNotExists + 6
    Public Const kCesErrBoFnConnectLocal As Integer = kCesErrBoConnNotExists + 7
    Public Const kCesErrBoCreateLocalDbaError As Integer = kCesErrBoConnNotExists + 8
    Public Const kCesErrBoFnChangeIndex As Integer = kCesErrBoConnNotExists + 9
#End Region
#Region "10100DB_Pub"
    '公共类
    Public Const kCesErrDBPubSysIdNotDefine As Integer = 10100
    ''' <summary>
    ''' Offsets in this group are 2, 6, 8 and 7, giving 10102, 10106, 10108 and 10107; line order is
    ''' not numeric order, so check values, not position, before adding a code.
    ''' </summary>
    Public Const kCesErrDBPubFnGetSysId As Integer = kCesErrDBPubSysIdNotDefine + 2
    Public Const kCesErrDBPubUserNotExists As Integer = kCesErrDBPubSysIdNotDefine + 6
    Public Const kCesErrDBPubSesNotExists As Integer = kCesErrDBPubSysIdNotDefine + 8
    Public Const kCesErrDBPubFnGetSysVar As Integer = kCesErrDBPubSysIdNotDefine + 7


#End Region
#Region "20000DmFolder"
    '文件夹
    Public Const kCesErrDmFolderFnSave As Integer = 20001
    Public Const kCesErrDmFolderFnGetOne As Integer = 20002
    Public Const kCesErrDmFolderFnDelete As Integer = 20003
    Public Const kCesErrDmFolderDeleteHasCheckedOut As Integer = 20004 '文件夹下存在已经检出的文档

    Public Const kCesErrDmFolderNameExists As Integer = 20005 ' 文件夹名称已经存在

    Public Const kCesErrDmFolderFnCheckNameIsUnique As Integer = 20006
    Public Const kCesErrDmFolderFnGetAuthOnDesign As Integer = 20007
    Public Const kCesErrDmFolderFnGetUseAuth As Integer = 20008
    Public Const kCesErrDmFolderFnSaveAuth As Integer = 20009
    Public Const kCesErrDmFolderNoWriteAuth As Integer = 20010 'Do not have 'Write' authority
    Public Const kCesErrDmFolderNotExists As Integer = 20011 'Folder was deleted
    Public Const kCesErrDmFolderFnHasCheckedOutDoc As Integer = 20012
    Public Const kCesErrDmFolderFnNewRoot As Integer = 20013
    ''' <summary>
    ''' The plural DmFolders codes share the folder range as 20014 and 20015.
    ''' </summary>
    Public Const kCesErrDmFoldersFnGetAll As Integer = 20014
    Public Const kCesErrDmFoldersFnGetAllWithAuth As Integer = 20015
    Public Const kCesErrDmForlderCheckHasCheckOut As Integer = 20016

#End Region
#Region "20100DM Repository"
    '仓库
    Public Const kCesErrDmRepositoryFnSave As Integer = 20101 '仓库FnSave保存时保存失败
    Public Const kCesErrDmRepositoryGetOneNotExists As Integer = 20102 ' 仓库不存在
    Public Const kCesErrDmRepositoryFnGetOne As Integer = 20103
    Public Const kCesErrDmRepositoryFnSaveManager As Integer = 20104
    Public Const kCesErrDmRepositoryFnGetManager As Integer = 20105
    Public Const kCesErrDmRepositoryFnDelete As Integer = 20106
    Public Const kCesErrDmRepositoryFnCheckPhypathIsValid As Integer = 20107
    Public Const kCesErrDmRepositoryPhypathExists As Integer = 20108
    Public Const kCesErrDmRepositoryFnGetFilesInfo As Integer = 20109
    Public Const kCesErrDmRepositorysFnGetAll As Integer = 20110
    Public Const kCesErrDmRepositorysFnGetAllCanManage As Integer = 20111
    Public Const kCesErrDmRepositoryLessSpace As Integer = 20112


#End Region
#Region "20200NfsWrapper"
    '以下是NfsWrapper Online经过整理取消不必要的部分（只有成功与否）
    Public Const kCesErrNfsWrapperFnConnect As Integer = 20201
    Public Const kCesErrNfsWrapperFnMk As Integer = 20202
    Public Const kCesErrNfsWrapperFnUploadFile As Integer = 20203
    Public Const kCesErrNfsWrapperFnRenameFile As Integer = 20204
    Public Const kCesErrNfsWrapperFnDownFile As Integer = 20205
    Public Const kCesErrNfsWrapperFnCopyFileTo As Integer = 20206
    Public Const kCesErrNfsWrapperFnDeleteFile As Integer = 20207
    Public Const kCesErrNfsWrapperFnRenameFolder As Integer = 20208
    Public Const kCesErrNfsWrapperServerPort As Integer = 20209
    Public Const kCesErrNfsWrapperDownLoad As Integer = 20210

#End Region '20200NfsWrapper
#Region "20300DmAuthList"
    ''' <summary>
    ''' This group starts at its round hundred, 20300, whereas the folder, repository and document
    ''' groups start at the hundred plus one.
    ''' </summary>
    Public Const kCesErrDmAuthListFnGetAllOnDesign As Integer = 20300
    Public Const kCesErrDmAuthListFnFnGetFolderUseAuth As Integer = 20301
    Public Const kCesErrDmAuthListFnSave As Integer = 20302
    Public Const kCesErrDmAuthListFnSaveManager As Integer = 20303
    Public Const kCesErrDmAuthListFnGetManager As Integer = 20304

#End Region
#Region "20400DmDoc"
    'DmDoc设计保存时保存失败
    Public Const kCesErrDmDocNotExists As Integer = 20401 'Doc was deleted
    Public Const kCesErrDmDocFnGetOne As Integer = 20402
    Public Const kCesErrDmDocNameExists As Integer = 20403 ' 文件已经存在
    Public Const kCesErrDmDocFnCheckNameIsUnique As Integer = 20404
    Public Const kCesErrDmDocFnAdd As Integer = 20405
    Public Const kCesErrDmDocFnDownLoad As Integer = 20406
    Public Const kCesErrDmDocFnCheckOut As Integer = 20407
    Public Const kCesErrDmDocFnCheckIn As Integer = 20408
    Public Const kCesErrDmDocFnCanCheckOutOrCancel As Integer = 20409
    Public Const kCesErrDmDocFnCanCheckOutOrCancelNoAuth As Integer = 20410
    Public Const kCesErrDmDocFnDelete As Integer = 20411
    Public Const kCesErrDmDocFnCancelCheckOut As Integer = 20412
    Public Const kCesErrDmDocFnRename As Integer = 20413
    Public Const kCesErrDmDocNameIsEmpty As Integer = 20414
    Public Const kCesErrDmDocFileNameIsEmpty As Integer = 20415
    Public Const kCesErrDmDocNameNotChange As Integer = 20416
    Public Const kCesErrDmDocCheckedOut As Integer = 20417
    Public Const kCesErrDmDocNotCheckedOut As Integer = 20418
    Public Const kCesErrDmDocCheckedOutByNotValid As Integer = 20419 'Do not have check-out authority
    Public Const kCesErrDmDocsFnGetAll As Integer = 20420
    Public Const kCesErrDmDocsFnGetDocLocalInfo As Integer = 20421
    Public Const kCesErrDmDocsCheckOut_kk As Integer = 20422

#End Region
#Region "20500DmBaseLine"
    ''' <summary>
    ''' Baseline codes start at 20500, and the column-setting codes 20509 to 20511 sit in the same
    ''' range, so a new baseline code must skip those values.
    ''' </summary>
    Public Const kCesErrDmBaseLineFnGetOne As Integer = 20500
    Public Const kCesErrDmBaseLineNotExists As Integer = 20501
    Public Const kCesErrDmBaseLineNameExists As Integer = 20502
    Public Const kCesErrDmBaseLineFnCheckAKIsUnique As Integer = 20503
    Public Const kCesErrDmBaseLineFnDelete As Integer = 20504
    Public Const kCesErrDmBaseLineFnSave As Integer = 20505
    Public Const kCesErrDmBaseLineFnGetAllDocs As Integer = 20506
    Public Const kCesErrDmBaseLineFnDownLoad As Integer = 20507
    Public Const kCesErrDmBaseLinesFnGetAll As Integer = 20508
    Public Const kCesErrDmColSettingsFnGetAll As Integer = 20509
    Public Const kCesErrDmColSettingsFnSave As Integer = 20510
    Public Const kCesErrDmColSettingsFnDelete As Integer = 20511

#End Region
#Region "20600DmValue"
    Public Const kCesErrDmSettingFnLoad As Integer = 20601
    '文档设置
    Public Const kCesErrDmSettingFnSave As Integer = 20602 'DmDocDefine设计保存时保存失败


#End Region
#Region "20700EsMbCore"
    ''' <summary>
    ''' Each EsMb group from here starts at its round hundred: 20700, 20800, 20900, 21000 and 21100.
    ''' </summary>
    Public Const kCesErrEsMbCoreFnGetMenuMbTmpsWiTodo As Integer = 20700
    Public Const kCesErrEsMbCoreFnGetRepcases As Integer = 20701

#End Region
#Region "20800EsMbFields"
    'EsMbFields     
    Public Const kCesErrEsMbFieldsFnGetAll As Integer = 20800
    Public Const kCesErrEsMbFieldsFnSave As Integer = 20801


#End Region
#Region "20900EsMbFunc"
    'EsMbFunc    
    Public Const kCesErrEsMbFuncFnSave As Integer = 20900
    Public Const kCesErrEsMbFuncFnGetOne As Integer = 20901
    Public Const kCesErrEsMbFuncFnDelete As Integer = 20902
    Public Const kCesErrEsMbFuncFnRecommandNo As Integer = 20903
    Public Const kCesErrEsMbFuncNotExists As Integer = 20904
    Public Const kCesErrEsMbFuncNameExists As Integer = 20905
    Public Const kCesErrEsMbFuncFnCheckOpAndLinkIsUnique As Integer = 20906
    Public Const kCesErrEsMbFuncsFnGetAll As Integer = 20907
    Public Const kCesErrEsMbFuncsFnGetAllOfUser As Integer = 20908
    Public Const kCesErrEsMbFuncFnGetByLink As Integer = 20909


#End Region
#Region "21000EsMbTables"

    'EsMbTables        
    Public Const kCesErrEsMbTablesFnCopyFromEsXlTables As Integer = 21000
    Public Const kCesErrEsMbTablesFnGetAll As Integer = 21001
    Public Const kCesErrEsMbTablesFnSave As Integer = 21002


#End Region
#Region "21100ESMBTMP"

    'ESMBTMP
    Public Const kCesErrEsMbTmpNotExists As Integer = 21100
    Public Const kCesErrEsMbTmpFnGetOne As Integer = 21101
    Public Const kCesErrEsMbTmpFnSave As Integer = 21102

#End Region

End Module
