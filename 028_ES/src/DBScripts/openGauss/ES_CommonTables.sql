-- ES_CommonTables: run by IDBM20.ExecScriptFile (IDBMOpenGauss splits batches at lines holding only ";").
-- Tables and columns as the core repositories declare them (BOSet field lists) and the tools' SQL uses them;
-- names unquoted, so PostgreSQL keeps them in lower case. Safe to run again (PackSysDB.ini/PackAppDB.ini).
create table if not exists ES_GlobalSafe (
    Id int,
    PwdMinLen int,
    PwdMaxDay int,
    PwdCharSet varchar(20),
    SpecialChars varchar(200),
    PwdCycle int,
    PwdErrTimes int,
    AwakeLoginA int,
    LoginSleepMn int,
    AwakeLoginM int,
    TmpProtectPwd varchar(500),
    AssRWScope int,
    AssRWDeptSet int,
    AssRWRoleSet int,
    AssDgnScope int,
    AssDgnDeptSet int,
    AssDgnRoleSet int,
    AssExcludeAdmin int,
    DirectSql int,
    ChgPwdAtFstLogin int,
    ResetPwdBySMS int,
    PwdExpNotLogin int,
    AssRWHasDesignAuth int,
    DesignAllUserIds varchar(500),
    DesignAllViewUserIds varchar(500),
    DesignAllApiUserIds varchar(500),
    DelTmpNeedPwd int,
    DelTmpDataNeedPwd int,
    AllowUnprotect int,
    DelAppNeedPwd int,
    DelPwd varchar(500),
    PwdType int,
    primary key (Id)
)
;
create table if not exists ES_HomeInfo (
    Id int,
    UpdTime timestamp,
    CompanyName varchar(100),
    Address varchar(200),
    Zip varchar(10),
    Tel varchar(40),
    Fax varchar(20),
    Email varchar(50),
    WebUrl varchar(100),
    BankName varchar(100),
    BankAccount varchar(50),
    TaxNo varchar(50),
    JPerson varchar(20),
    AcctMonth_Type int,
    AcctMonth int,
    AcctDay int,
    AcctTime int,
    CaseDesc varchar(500),
    DBName varchar(500),
    DomainUser int,
    RoleGrp int,
    AllowOuter int,
    LdEnable int,
    LdHost varchar(100),
    LdPort int,
    LdBaseDn varchar(255),
    LdBindDn varchar(255),
    LdPasswd varchar(255),
    LDUidFirst int,
    LDLoginNameProp varchar(200),
    LDFilter varchar(500),
    AttLimit varchar(20),
    MenuStyle int,
    HideHead int,
    HideGridline int,
    HideEditbox int,
    WorkSectionPromptStyle varchar(4000),
    FillCaseOpenPrompt int,
    ExecRulePrompt int,
    FillSecurity int,
    WfConExec int,
    ShowAppTitle int,
    AppTitle varchar(200),
    AppWindowCaption varchar(200),
    UseFingerPrint int,
    UseNfs int,
    SaveFileInNfs int,
    NfsMenuEnable int,
    NfsFixedLeastFreeSpace int,
    SmsVerify int,
    SmsValidPeriod int,
    EmailVerify int,
    EmailValidPeriod int,
    PrimaryTitle varchar(100),
    PrimaryContentType int,
    PrimaryContent int,
    DisplayAssistant int,
    AssistantTitle varchar(100),
    AssistantContentType int,
    AssistantContent int,
    CustomAppTitle int,
    AppBackgroundImage bytea,
    TodoOrderBy int,
    TodoOrd int,
    MultiPage int,
    PageSize int,
    ShowDoneWi int,
    WiDateUnit int,
    WiDateNum int,
    ShowRecentUse int,
    RecentUseNum int,
    ShowTodo int,
    ShowDoing int,
    ShowOffLineFillIn int,
    MbFirstPage int,
    UseDateObj int,
    UseTreeObj int,
    UsePicObj int,
    GridStyle varchar(500),
    DirLogoImgData bytea,
    CloseBookAutoRefresh int,
    DftBanner int,
    DftRtId varchar(20),
    EnableUserAutoTask int,
    TmpFirst int,
    TodoShowTmpClass int,
    UseBI int,
    BIUrl varchar(1500),
    WebSetting varchar,
    UseNotice int,
    TencentCloudSecretId varchar(100),
    TencentCloudSecretKey varchar(100),
    WaterMarkingUseforWeb int,
    SynLogin int,
    ExitOnNewLogin int,
    ESWebUrl varchar(500),
    Version varchar,
    AppId int,
    ShowErrorOnUpgradeDB int,
    primary key (Id)
)
;
create table if not exists ES_LoginLog (
    LogId varchar,
    OpTime timestamp,
    UserId int,
    UserLogin varchar(50),
    Computer varchar(50),
    Ip varchar(100),
    LoginType int,
    State int,
    ErrMsg varchar(500),
    primary key (LogId)
)
;
create table if not exists ES_SesLog (
    Ip varchar(200),
    AppId bigint,
    UserLogin varchar(50),
    SesId int,
    Computer varchar(50),
    BeginTime timestamp,
    UserId int,
    UserName varchar(300),
    AgentId int,
    AgentName varchar(300),
    LastActTime timestamp,
    ModublName varchar(50),
    LoginType int,
    ModuName varchar(50),
    ServerName varchar(50),
    AuthToken varchar,
    AuthTokenExpire timestamp,
    primary key (SesId)
)
;
create table if not exists ES_SysId (
    idName int,
    maxId int,
    maxDate timestamp,
    primary key (idName)
)
;
create table if not exists ES_User (
    UserId int,
    UType int,
    BuiltIn int,
    DeptId int,
    FirstName varchar(50),
    LastName varchar(50),
    UserName varchar(300),
    DispName varchar(300),
    UserLogin varchar(50),
    UserPwd varchar(200),
    MobilePhone varchar(200),
    Email varchar(50),
    PwdDate timestamp,
    AccState int,
    RegState int,
    LockDate timestamp,
    Domain varchar(200),
    LdDn varchar(256),
    IpList varchar(500),
    MacList varchar(500),
    SynLogin int,
    ExitOnNewLogin int,
    IsOuter int,
    OCompany varchar(256),
    OAddress varchar(256),
    OZipcode varchar(20),
    OTelephone varchar(50),
    PwdNoChange int,
    UseOtpAuth int,
    OtpTokenId varchar(20),
    NoAgent int,
    ImId varchar(50),
    ImSignature varchar(200),
    AddPwd varchar(200),
    RoleNames varchar(2000),
    LoginCheckType varchar(10),
    FpGathered int,
    SmsVerify int,
    SmsVCode varchar(50),
    SmsVCodeTime timestamp,
    EmailVerify int,
    EmailVCode varchar(50),
    EmailVCodeTime timestamp,
    WxAccount varchar(100),
    LstLoginTime timestamp,
    OrdNum int,
    WxUserId varchar(30),
    DingUserId varchar(30),
    FsUserId varchar(30),
    OpenId varchar(50),
    UpdTime timestamp,
    LinkId int,
    AddPwdType int,
    PwdType int,
    P2 varchar,
    MailAccount varchar(50),
    MailAccountPwd varchar(50),
    AccessToken varchar(1024),
    primary key (UserId)
)
;
create table if not exists ES_UserPwdHis (
    UserId int,
    CreTime timestamp,
    Pwd varchar,
    PwdType int,
    UpdTime timestamp
)
;
-- The tools update the one ES_HomeInfo row (version) and ES_GlobalSafe Id 1 without inserting them.
insert into ES_HomeInfo (Id) select 1 where not exists (select 1 from ES_HomeInfo)
;
insert into ES_GlobalSafe (Id, PwdCharSet) select 1, '000' where not exists (select 1 from ES_GlobalSafe)
;
-- DBHelper.GetSysId runs "GetNewId idName, n": the first of n new ids of the counter idName (ES_SysId),
-- whose row is made at 0 when missing.
create or replace function GetNewId(p_idName int, p_n int) returns table (newId int) as $$
begin
    insert into ES_SysId (idName, maxId) select p_idName, 0 where not exists (select 1 from ES_SysId where idName = p_idName);
    return query update ES_SysId set maxId = maxId + greatest(p_n, 1) where idName = p_idName returning maxId - greatest(p_n, 1) + 1;
end
$$ language plpgsql
;
-- DBHelper.GetSysId_s runs "GetNewId_s idName, n": the first of n numbers of the day (the counter starts again
-- each day), the day, the digit count (0: the caller's 6) and the prefix; the caller writes prefix + yyyyMMdd + number.
create or replace function GetNewId_s(p_idName int, p_n int) returns table (newId int, idDate timestamp, noNum int, prefix varchar) as $$
begin
    insert into ES_SysId (idName, maxId, maxDate) select p_idName, 0, current_date where not exists (select 1 from ES_SysId where idName = p_idName);
    update ES_SysId set maxId = 0, maxDate = current_date where idName = p_idName and (maxDate is null or maxDate < current_date);
    return query update ES_SysId set maxId = maxId + greatest(p_n, 1) where idName = p_idName
        returning maxId - greatest(p_n, 1) + 1, maxDate, 0, cast('' as varchar);
end
$$ language plpgsql
;
-- ESDataSourceRepo.GetLocalTables runs SQL Server's "sp_tables": the tables and views of the database (its schema here),
-- owned by dbo as there.
create or replace function sp_tables() returns table (TABLE_QUALIFIER varchar, TABLE_OWNER varchar, TABLE_NAME varchar,
    TABLE_TYPE varchar, REMARKS varchar) as $$
    select cast(t.table_schema as varchar), cast('dbo' as varchar), cast(t.table_name as varchar),
        cast(case when t.table_type = 'VIEW' then 'VIEW' else 'TABLE' end as varchar), cast(null as varchar)
    from information_schema.tables t
    where t.table_schema = current_schema() and t.table_type in ('BASE TABLE', 'VIEW')
$$ language sql stable
;
-- ES_Dept stands in every database: an application's departments, and ESSystem's global ones.
create table if not exists ES_Dept (
    DeptNo varchar,
    DeptName varchar(50),
    FullName varchar,
    DeptId int,
    DispName varchar,
    Path varchar,
    SuperId int,
    IsOrg int,
    IsOuter int,
    OrdNum int,
    LinkId int,
    SN varchar(50),
    Icon varchar(200),
    Mobile varchar(50),
    Loc varchar(200),
    primary key (DeptId)
)
;
-- ESUserRepo.Save puts a new user under the department numbered _root (_out for outer staff); department ids
-- continue from 2 (ES_SysId 2, SysIdDeptId); paths as ESDeptRepo.Save writes them (".1.", ".1.5.").
insert into ES_Dept (DeptId, DeptNo, DeptName, FullName, Path, SuperId, IsOuter, OrdNum) select 1, '_root', '_root', '_root', '.1.', 0, 0, 1
where not exists (select 1 from ES_Dept where DeptNo = '_root')
;
insert into ES_Dept (DeptId, DeptNo, DeptName, FullName, Path, SuperId, IsOuter, OrdNum) select 2, '_out', '_out', '_out', '.2.', 0, 1, 2
where not exists (select 1 from ES_Dept where DeptNo = '_out')
;
insert into ES_SysId (idName, maxId) select 2, 2 where not exists (select 1 from ES_SysId where idName = 2)
;
