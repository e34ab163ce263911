-- ES_UpgTables: run by IDBM20.ExecScriptFile (IDBMOpenGauss splits batches at lines holding only ";").
-- Tables and columns as the core repositories declare them (BOSet field lists) and the tools' SQL uses them;
-- names unquoted, so PostgreSQL keeps them in lower case. Safe to run again (PackSysDB.ini/PackAppDB.ini).
create table if not exists sysfile (
    fileId int,
    fileName varchar(260),
    ifNeedReg int,
    folder int,
    coverExists int,
    tmpDel text,
    tmpAdd text,
    tmpSpec text,
    tmpDesc text,
    tmpEnt text,
    content bytea,
    primary key (fileId)
)
;
create table if not exists updateInfo (
    version varchar(20)
)
;
-- The tools update the one updateInfo row with the installed version.
insert into updateInfo (version) select null where not exists (select 1 from updateInfo)
;
