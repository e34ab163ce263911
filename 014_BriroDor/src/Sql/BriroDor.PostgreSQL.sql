-- BriroDor's WeChat official-account tables, run in an application database (on PostgreSQL here each ES
-- database is a schema of ESMasterDB; the SQL Server schema esWx is the schema eswx). Columns as the managers
-- and value objects name them.
create schema if not exists eswx;

create table if not exists eswx.es_WxQry (
    Id serial primary key, WxMpId int, MpId int, QryName varchar(100), MainRetCol varchar(100), Instr varchar(500),
    Spec text, Filter text, DtId int, DtName varchar(100), RuleName varchar(100), Remark varchar(500),
    CreUId int, CreUName varchar(50), CreTime timestamp, UpdUId int, UpdUName varchar(50), UpdTime timestamp,
    OtherCanUpd boolean default true, UseIsNull int default 0);

create table if not exists eswx.es_WxQryFld (
    Id serial primary key, WxQryId int, WxQryName varchar(100), FldId int, FldName varchar(100), DispName varchar(100),
    RealName varchar(100), OrdNum int, IsHidden boolean default false, IsFilter boolean default false, OrdType int,
    BaseType int, ColWidth int, InWrModel int, Remark varchar(500));

create or replace view View_WxQry as select * from eswx.es_WxQry;

create table if not exists WxReplyRule (
    Id serial primary key, No varchar(50), Name varchar(100), Note varchar(500), MpId int, ReplyType int,
    UseDesc varchar(500), NeedInputKey boolean default true, RuleKey varchar(200), Spec text, Filter text, Dts varchar(500),
    EndStrTemplate text, EndStrMatchRule varchar(200), EndStrFrom varchar(200), EndStrOrder varchar(200),
    InputWxAttri varchar(200) default '', InputParams varchar(500), TopN int, SingleExpr text, SingleRelaFilter text,
    AtLogin boolean default false, Enabled boolean default true, UsePersonalRegInfo boolean default false,
    OtherCanUpd boolean default true, UseIsNull boolean default true,
    CreUId int, CreUName varchar(50), CreTime timestamp, UpdUId int, UpdUName varchar(50), UpdTime timestamp);

create table if not exists WxReplyFill (
    Id serial primary key, RuleId int, RuleName varchar(100), Name varchar(100), Expr text, OrdType int, OrdNo int,
    ColNo int, DataType int, AllowHtmlCode boolean default false);

create or replace view ViewWxReplyRule as select * from WxReplyRule;

-- The official accounts: EsWxMpManager reads them from ESSystem, where this script is run as well.
create table if not exists WxMp (
    Id serial primary key, Name varchar(100), EsAppId int, MpType int default 1, WxAccount varchar(100),
    WxAppId varchar(100), WxAppSecret varchar(200), Token varchar(100), EncodingAESKey varchar(100), Url varchar(500),
    DefaultReply text, Db varchar(100));

create or replace view ViewWxMp as select * from WxMp;

-- An account's default reply (ExWxReplyConfigManager, in ESSystem), keyed by the account's Id.
create or replace view ViewWxReplyConfig as select Id, DefaultReply from WxMp;

create table if not exists WxMenu (
    Id serial primary key, WxMpId int, Name varchar(100), SuperId int default 0, MenuType int, LinkObjId int,
    LinkObjName varchar(100), LinkUrl varchar(500), OrderNo int, Level int);

create or replace view ViewWxMenu as select * from WxMenu;

create table if not exists WxFan (
    Id serial primary key, Name varchar(100), OpenId varchar(100), WxAccount varchar(100), Mobile varchar(50),
    Region varchar(100), Tags varchar(200), Remark varchar(500), FollowTime timestamp default localtimestamp,
    MobileOS varchar(50));

create or replace view ViewWxFan as select * from WxFan;
