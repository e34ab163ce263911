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
