-- Document management (ESDm): repositories, their folder trees and folder rights, documents with their history,
-- baselines and the audit log, in the columns the ESDm objects read and write.
create table if not exists ES_DMREPOSITORY (
    REPOSITORY_ID int,
    FOLDER_ID int,
    NAME varchar(100),
    SERVER varchar(100),
    PORT int,
    WinUser varchar(100),
    WinUserPWd varchar(200),
    PHYPATH varchar(500),
    REPOSITORY_DESC varchar(500),
    CREATOR_ID int,
    CREATOR_NAME varchar(100),
    CREATE_TIME timestamp,
    HistoryPart int,
    HistoryRecords int,
    ClearTempFile int,
    SetFileReadOnly int,
    primary key (REPOSITORY_ID)
)
;
create table if not exists ES_DMFOLDER (
    FOLDER_ID int,
    FOLDER_NAME varchar(200),
    PARENT_FOLDER_ID int,
    PATH_ID varchar(1000),
    PATH_NAME varchar(2000),
    FOLDER_LEVEL int,
    INHERIT_SUPER int default 0,
    primary key (FOLDER_ID)
)
;
create table if not exists ES_DMAUTH (
    AUTH_ID int,
    FOLDER_ID int,
    USER_OR_ROLE int,
    USER_ID int,
    ROLE_ID int,
    DEPT_SCOPE int,
    DEPT_IDS varchar(1000),
    R int,
    W int,
    C int,
    U int,
    D int,
    SaveAs int,
    OnlineR int,
    primary key (AUTH_ID)
)
;
create table if not exists ES_DMMANAGE (
    REPOSITORY_ID int,
    USER_ID int,
    primary key (REPOSITORY_ID, USER_ID)
)
;
create table if not exists ES_DMDOC (
    DOC_ID int,
    REVISION int,
    REPOSITORY_ID int,
    FOLDER_ID int,
    DOC_NAME varchar(200),
    FILENAME_USER varchar(200),
    PHYURL varchar(500),
    VERSION varchar(50),
    CAXDOCTYPE int,
    OPERATOR_ID int,
    OPERATOR_NAME varchar(100),
    OPERATE_TIME timestamp,
    SIZE_G int,
    SIZE_M int,
    SIZE_B int,
    CRC varchar(100),
    STATE int,
    EXT varchar(50),
    CHECKOUT_BY_ID int,
    CHECKOUT_BY_NAME varchar(100),
    CHECKOUT_TIME timestamp,
    CHECKOUT_COMPUTER_NAME varchar(100),
    CHECKOUT_COMPUTER_IP varchar(100),
    CHECKOUT_KK varchar(100),
    CREATOR_ID int,
    CREATOR_NAME varchar(100),
    CREATE_TIME timestamp,
    FILE_ID int,
    primary key (DOC_ID)
)
;
-- Links between documents (DEPENDON 1: DOC_ID depends on LINKTO_DOC_ID), a document's records (RC_ID) and each
-- user's document-list columns.
create table if not exists ES_DMDOC_LINK (
    DOC_ID int,
    LINKTO_DOC_ID int,
    DEPENDON int,
    primary key (DOC_ID, LINKTO_DOC_ID)
)
;
create table if not exists ES_DMDOC_RC (
    RC_ID varchar(20),
    DOC_ID int,
    CAXFORM int,
    REVISION int,
    RT_ID varchar(20),
    primary key (RC_ID, DOC_ID)
)
;
create table if not exists ES_DMCOL_SETTING (
    COL_KEY varchar(50),
    USER_ID int,
    ORDER_NO int,
    SHOW_COL int,
    Sorting int,
    primary key (COL_KEY, USER_ID)
)
;
-- The online-document platform (ESDmOnlineRepo): the enabled one opens documents through the ESWeb site.
create table if not exists ES_DMOnline (
    PlatformId int,
    Url varchar(256),
    AppKey varchar(256),
    AppSecret varchar(256),
    Account varchar(256),
    AccessToken varchar(256),
    TokenExpDate timestamp,
    Enable int,
    primary key (PlatformId)
)
;
create table if not exists ES_DMDOC_HISTORY (
    FILE_ID int,
    DOC_ID int,
    REVISION int,
    REPOSITORY_ID int,
    FOLDER_ID int,
    DOC_NAME varchar(200),
    FILENAME_USER varchar(200),
    PHYURL varchar(500),
    VERSION varchar(50),
    CAXDOCTYPE int,
    COMMITBY_ID int,
    COMMITBY_NAME varchar(100),
    COMMIT_TIME timestamp,
    SIZE_G int,
    SIZE_M int,
    SIZE_B int,
    CRC varchar(100),
    PATH_NAME varchar(2000),
    REPOSITORY_NAME varchar(100),
    REPOSITORY_PHYPATH varchar(500),
    SERVER varchar(100),
    PORT int,
    WinUser varchar(100),
    WinUserPwd varchar(200),
    primary key (FILE_ID)
)
;
create table if not exists ES_DMBASELINE (
    BASELINE_ID int,
    REPOSITORY_ID int,
    BASELINE_NAME varchar(200),
    CREATE_TIME timestamp,
    DESCRIPTION varchar(1000),
    primary key (BASELINE_ID)
)
;
create table if not exists ES_DMBASELINE_FOLDER (
    BASELINE_ID int,
    FOLDER_ID int,
    FOLDER_NAME varchar(200),
    PARENT_FOLDER_ID int,
    PATH_ID varchar(1000),
    PATH_NAME varchar(2000),
    FOLDER_LEVEL int
)
;
create table if not exists ES_DMBASELINE_DOCS (
    BASELINE_ID int,
    DOC_ID int,
    REVISION int
)
;
create table if not exists ES_DMBASELINE_DOC_LINK (
    BASELINE_ID int,
    DOC_ID int,
    LINKTO_DOC_ID int,
    LINKTO_REVISION int
)
;
create table if not exists ES_DMBASELINE_DOC_DEPEND (
    BASELINE_ID int,
    DOC_ID int,
    DEPENDON_DOC_ID int,
    DEPENDON_REVISION int
)
;
create table if not exists ES_DMLOG (
    LOG_ID varchar(50),
    SES_ID varchar(100),
    LOG_DESC varchar(1000),
    USER_ID int,
    USER_NAME varchar(100),
    USER_LOGIN varchar(100),
    OP_TIME timestamp,
    COMPUTER varchar(100),
    IP varchar(100),
    APP_NO int,
    FUNC_NAME varchar(200),
    primary key (LOG_ID)
)
;
create table if not exists ES_DMLOG_DETAIL (
    LOG_ID varchar(50),
    LOG_NO int,
    OBJECT_ID int,
    OBJECT_TYPE int,
    OP_TYPE int,
    OP_SPEC varchar(200),
    REPOSITORY_ID int,
    PATH_ID varchar(1000),
    CONTENT varchar(2000),
    DOC_REVISION int
)
;
-- A folder with its parent and its repository (the one whose root folder starts its PATH_ID ".root.….").
create or replace view ES_V_DMFOLDER as
select f.*, p.FOLDER_NAME as PARENT_FOLDER_NAME, p.PATH_ID as PARENT_PATH_ID, p.PATH_NAME as PARENT_PATH_NAME,
    r.REPOSITORY_ID, r.NAME as REPOSITORY_NAME
from ES_DMFOLDER f
left join ES_DMFOLDER p on p.FOLDER_ID = f.PARENT_FOLDER_ID
left join ES_DMREPOSITORY r on f.PATH_ID like '.' || r.FOLDER_ID || '.%'
;
create or replace view ES_V_DMAUTH as
select a.*, u.UserName as USER_NAME, ro.RoleName as ROLE_NAME
from ES_DMAUTH a
left join ES_User u on u.UserId = a.USER_ID
left join ES_Role ro on ro.RoleId = a.ROLE_ID
;
-- The rights that apply to each folder: its own, and while it inherits (INHERIT_SUPER 1) those of the folders above it.
create or replace view ES_V_DMAUTH_ALL as
select a.AUTH_ID, f.FOLDER_ID, a.USER_OR_ROLE, a.USER_ID, a.ROLE_ID, a.DEPT_SCOPE, a.DEPT_IDS, a.R, a.W, a.C, a.U, a.D,
    a.SaveAs, a.OnlineR, a.USER_NAME, a.ROLE_NAME
from ES_DMFOLDER f
join ES_V_DMAUTH a on a.FOLDER_ID = f.FOLDER_ID or (f.INHERIT_SUPER = 1 and f.PATH_ID like '%.' || a.FOLDER_ID || '.%')
;
create or replace view ES_V_DMMANAGE as
select m.*, u.UserName as USER_NAME
from ES_DMMANAGE m
left join ES_User u on u.UserId = m.USER_ID
;
-- The managers of a folder's repository, as rights (R, W; C, U, D) on the folder.
create or replace view ES_V_DMMANAGE_FOLDER_RW as
select 0 as AUTH_ID, f.FOLDER_ID, 1 as USER_OR_ROLE, m.USER_ID, 0 as ROLE_ID, 0 as DEPT_SCOPE, '' as DEPT_IDS, 1 as R, 1 as W,
    m.USER_NAME, '' as ROLE_NAME, 1 as C, 1 as U, 1 as D, 1 as SaveAs, 1 as OnlineR
from ES_V_DMFOLDER f
join ES_V_DMMANAGE m on m.REPOSITORY_ID = f.REPOSITORY_ID
;
-- What each user may do in each folder: read (R), write (W; create C, update U, delete D), manage (M, the
-- repository's managers), save a copy (SaveAs) and read online (OnlineR), from the
-- rights given to the user or to one of the user's roles.
create or replace view ES_V_DMFOLDER_WITHAUTH as
select f.FOLDER_ID, f.PATH_ID, f.REPOSITORY_ID, x.USER_ID, max(x.R) as R, max(x.W) as W, max(x.M) as M,
    max(x.C) as C, max(x.U) as U, max(x.D) as D, max(x.SaveAs) as SaveAs, max(x.OnlineR) as OnlineR
from ES_V_DMFOLDER f
join (
    select a.FOLDER_ID, a.USER_ID, a.R, a.W, 0 as M, a.C, a.U, a.D, a.SaveAs, a.OnlineR from ES_V_DMAUTH_ALL a where a.USER_OR_ROLE = 1
    union all
    select a.FOLDER_ID, ur.UserId, a.R, a.W, 0, a.C, a.U, a.D, a.SaveAs, a.OnlineR from ES_V_DMAUTH_ALL a join ES_UserRole ur on ur.RoleId = a.ROLE_ID where a.USER_OR_ROLE = 0
    union all
    select f2.FOLDER_ID, m.USER_ID, 1, 1, 1, 1, 1, 1, 1, 1 from ES_V_DMFOLDER f2 join ES_DMMANAGE m on m.REPOSITORY_ID = f2.REPOSITORY_ID
) x on x.FOLDER_ID = f.FOLDER_ID
group by f.FOLDER_ID, f.PATH_ID, f.REPOSITORY_ID, x.USER_ID
;
-- Each audit-log detail with its log (who, when, the description given, e.g. a check-in's).
create or replace view ES_V_DMLOG as
select b.*, a.SES_ID, a.LOG_DESC, a.USER_ID, a.USER_NAME, a.USER_LOGIN, a.OP_TIME, a.COMPUTER, a.IP, a.APP_NO, a.FUNC_NAME
from ES_DMLOG a
join ES_DMLOG_DETAIL b on b.LOG_ID = a.LOG_ID
;
create or replace view ES_V_DMDOC as
select d.*, f.PATH_ID, f.PATH_NAME, f.FOLDER_NAME, f.REPOSITORY_NAME, r.PHYPATH as REPOSITORY_PHYPATH, r.SERVER, r.PORT,
    r.WinUser, r.WinUserPWd
from ES_DMDOC d
left join ES_V_DMFOLDER f on f.FOLDER_ID = d.FOLDER_ID
left join ES_DMREPOSITORY r on r.REPOSITORY_ID = d.REPOSITORY_ID
;
-- ES_p_AdjustDmFolderPath folderId, splitChar: the PATH_ID (".id.id."), PATH_NAME (names joined by splitChar) and
-- FOLDER_LEVEL of the folder and of every folder below it, from its parent's.
create or replace function ES_p_AdjustDmFolderPath(p_folderId int, p_splitChar varchar) returns void as $$
begin
    with recursive t as (
        select f.FOLDER_ID, coalesce(p.PATH_ID, '.') || f.FOLDER_ID || '.' as PATH_ID,
            case when p.FOLDER_ID is null then f.FOLDER_NAME else p.PATH_NAME || p_splitChar || f.FOLDER_NAME end as PATH_NAME,
            coalesce(p.FOLDER_LEVEL, 0) + 1 as FOLDER_LEVEL
        from ES_DMFOLDER f left join ES_DMFOLDER p on p.FOLDER_ID = f.PARENT_FOLDER_ID
        where f.FOLDER_ID = p_folderId
        union all
        select c.FOLDER_ID, t.PATH_ID || c.FOLDER_ID || '.', t.PATH_NAME || p_splitChar || c.FOLDER_NAME, t.FOLDER_LEVEL + 1
        from ES_DMFOLDER c join t on c.PARENT_FOLDER_ID = t.FOLDER_ID
    )
    update ES_DMFOLDER f set PATH_ID = t.PATH_ID, PATH_NAME = t.PATH_NAME, FOLDER_LEVEL = t.FOLDER_LEVEL
    from t where f.FOLDER_ID = t.FOLDER_ID;
end
$$ language plpgsql
;
-- ES_p_GetDmFolderWithUserAuth userId, onlyCanCreate, onlyOneLevel, parentPath: the folders the user may read, with his
-- rights (r, c, u, d, m, SaveAs, OnlineR); on request only those he may create in, or only the level below the folder whose PATH_ID is
-- parentPath ('' the repositories' own folders).
create or replace function ES_p_GetDmFolderWithUserAuth(p_userId int, p_onlyCanCreate int, p_onlyOneLevel int, p_parentPath varchar)
returns table (FOLDER_ID int, FOLDER_NAME varchar, PARENT_FOLDER_ID int, PATH_ID varchar, PATH_NAME varchar, FOLDER_LEVEL int,
    INHERIT_SUPER int, PARENT_FOLDER_NAME varchar, PARENT_PATH_ID varchar, PARENT_PATH_NAME varchar, REPOSITORY_ID int,
    REPOSITORY_NAME varchar, R int, C int, U int, D int, M int, SaveAs int, OnlineR int) as $$
    select f.FOLDER_ID, f.FOLDER_NAME, f.PARENT_FOLDER_ID, f.PATH_ID, f.PATH_NAME, f.FOLDER_LEVEL, f.INHERIT_SUPER,
        f.PARENT_FOLDER_NAME, f.PARENT_PATH_ID, f.PARENT_PATH_NAME, f.REPOSITORY_ID, f.REPOSITORY_NAME, a.R, a.C, a.U, a.D, a.M,
        a.SaveAs, a.OnlineR
    from ES_V_DMFOLDER f join ES_V_DMFOLDER_WITHAUTH a on a.FOLDER_ID = f.FOLDER_ID and a.USER_ID = p_userId
    where a.R = 1 and (p_onlyCanCreate = 0 or a.C = 1) and f.PATH_ID like coalesce(p_parentPath, '') || '%'
        and (p_onlyOneLevel = 0 or coalesce(f.PARENT_PATH_ID, '') = coalesce(p_parentPath, ''))
    order by f.PATH_ID
$$ language sql
;
-- Every revision of every document: the current one (ES_V_DMDOC) and those kept in the history, with the file server
-- that holds each.
create or replace view ES_V_DMDOC_ALL as
select d.DOC_ID, d.REVISION, d.REPOSITORY_ID, d.FOLDER_ID, d.DOC_NAME, d.FILENAME_USER, d.PHYURL, d.VERSION, d.CAXDOCTYPE,
    d.OPERATOR_ID, d.OPERATOR_NAME, d.OPERATE_TIME, d.SIZE_G, d.SIZE_M, d.SIZE_B, d.CRC, d.STATE, d.EXT, d.CHECKOUT_BY_ID,
    d.CHECKOUT_BY_NAME, d.CHECKOUT_TIME, d.CREATOR_ID, d.CREATOR_NAME, d.CREATE_TIME, d.PATH_ID, d.PATH_NAME, d.FOLDER_NAME,
    d.REPOSITORY_NAME, d.FILE_ID, d.CHECKOUT_COMPUTER_NAME, d.CHECKOUT_COMPUTER_IP, d.CHECKOUT_KK, d.REPOSITORY_PHYPATH,
    d.SERVER, d.PORT, d.WinUser, d.WinUserPWd
from ES_V_DMDOC d
union all
select h.DOC_ID, h.REVISION, h.REPOSITORY_ID, h.FOLDER_ID, h.DOC_NAME, h.FILENAME_USER, h.PHYURL, h.VERSION, h.CAXDOCTYPE,
    h.COMMITBY_ID, h.COMMITBY_NAME, h.COMMIT_TIME, h.SIZE_G, h.SIZE_M, h.SIZE_B, h.CRC, 0, d.EXT, 0, '', null, d.CREATOR_ID,
    d.CREATOR_NAME, d.CREATE_TIME, d.PATH_ID, h.PATH_NAME, d.FOLDER_NAME, h.REPOSITORY_NAME, h.FILE_ID, '', '', '',
    h.REPOSITORY_PHYPATH, h.SERVER, h.PORT, d.WinUser, d.WinUserPWd
from ES_DMDOC_HISTORY h
left join ES_V_DMDOC d on d.DOC_ID = h.DOC_ID
;
