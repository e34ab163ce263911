-- MiviBex BI tables for the PostgreSQL family (PostgreSQL, Kingbase), in the schema of one
-- application database: DBWrapper runs "set schema '<dbName>'" before each command.
create table if not exists ES_BITheme (
    ThemeId serial primary key,
    ThemeName varchar(100),
    PreviewPic varchar(200),
    TopStyle varchar(50),
    LeftNavStyle varchar(50),
    PanelStyle varchar(50),
    WorkZoneStyle varchar(50),
    BGPic varchar(200),
    ComponentTitleStyle varchar(50),
    ComponentContentStyle varchar(50),
    ComponentBGPic varchar(200),
    IsSys boolean not null default false,
    IsDefault int not null default 0
);

create table if not exists ES_BITable (
    TableId serial primary key,
    ClassId int,
    DtId int,
    TableName varchar(200),
    BuiltIn int default 0,
    ObjId int,
    TabDtType int default 0,
    DBType int,
    CreateUserId int,
    CreateUser varchar(100),
    CreateTime timestamp,
    ModUserId int,
    ModUser varchar(100),
    ModTime timestamp
);

create table if not exists ES_BITableField (
    TableFldId serial primary key,
    TableId int,
    FldId int,
    Rename varchar(200),
    CalFormula varchar(4000),
    SumMode int default 0,
    OrderNum int default 0,
    GeoType int default 0,
    SrcTableFldId int default 0,
    SrcReNodeId int default 0,
    OrderType int default 0
);

create table if not exists ES_BITableLogic (
    LogicId serial primary key,
    TableId int,
    SrcTableId int,
    DesTableId int
);

create table if not exists ES_BITableLogicFld (
    LogicFldId serial primary key,
    LogicId int,
    SrcTableFldId int,
    DesTableFldId int
);

create table if not exists ES_BIGeo (
    GeoId serial primary key,
    GeoName varchar(100),
    ParentGeoId int default 0,
    GeoType int default 0,
    Lat numeric(12,6),
    Lng numeric(12,6),
    MapName varchar(100),
    ShortName varchar(100)
);

create table if not exists ES_BITableGeoMatch (
    TableFldId int,
    UserGeoName varchar(100),
    GeoId int
);

create table if not exists ES_DataSource (
    DsId serial primary key,
    DsName varchar(100),
    DsType int,
    DbmsType int,
    DataSrc varchar(200),
    Port int,
    UId varchar(100),
    Pwd varchar(200),
    Db varchar(100),
    LnkServerName varchar(100),
    SubType int default 0,
    SupportTrans int default 0,
    Remark varchar(500),
    State int default 1,
    JoinType int default 0
);

create table if not exists T_BI_ANALYSE_FILTER (
    CId int primary key,
    Title varchar(200),
    FilterCond text,
    RuleSpec text
);

create table if not exists ES_BIDashBoard (
    ObjId int primary key,
    BoardName varchar(200),
    ClassId int default 0,
    Status boolean not null default true,
    SharePublish boolean not null default false,
    SharePublishUrl varchar(500),
    SharePwd varchar(200),
    ShareExpDate timestamp not null default '1900-01-01',
    OnlinePublish boolean not null default false,
    OnlineRefreshSpan int default 0,
    ReportPublish boolean not null default false,
    CreateUser varchar(100),
    CreateTime timestamp,
    CreateUserId int,
    ThemeId int default 0,
    BoOrdNum int default 0
);

create table if not exists ES_BIComponent (
    Id serial,
    CId int primary key,
    TableId int default 0,
    ObjId int,
    Title varchar(200),
    TitleHtml text,
    ParentCId int default 0,
    BGColor varchar(50),
    HintStyle varchar(200),
    Interval int default 0,
    SQLTxt text,
    Type int default 0,
    StaticType int default 0,
    StaticTxt text,
    StaticPic varchar(500),
    StaticPicJump varchar(500),
    StaticPageURL varchar(500),
    StaticButtonType int default 0,
    StaticButtonPic varchar(500),
    StaticButtonTheme varchar(100),
    StaticButtonClick int default 0,
    StaticButtonJumpUrl varchar(500),
    FilterType int default 0,
    FilterTableId int default 0,
    FilterTableFldIds varchar(500),
    CreateTime timestamp,
    ChartType int default 0,
    ChartStyle int default 0,
    ChartColor varchar(200),
    ChartSize varchar(50),
    ChartFontColor varchar(50),
    Margin varchar(100)
);

create table if not exists ES_BILinkage (
    CId int,
    DesCId int,
    Auto boolean not null default false,
    DesRelationPath int
);

create table if not exists ES_BIWaterMark (
    F_Id serial primary key,
    F_AppId int,
    F_AppName varchar(100),
    F_WaterMarkContent varchar(500),
    F_Enable boolean not null default false,
    F_LastModifyTime timestamp,
    F_LastModifyUserId int,
    F_CreateTime timestamp
);
