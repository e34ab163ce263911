/*
 * Registers and unregisters physical data-source tables as metadata tables, and forwards plain
 * ES_DataTableModel CRUD to ES_DataTableDAL with the database name from
 * ES_ApplicationBLL.GetDBName(). Registration reads the native table list and column definitions
 * through ESDataSourceRepo and loads any existing registration through ESDBTableRepo. It then
 * merges native column info with the registered fields, keyed by real name with square brackets
 * trimmed, attaches an ACL built from the designer entries and saves through cESM.
 * ES_BITableBLL.Sync(user) runs only after a successful save or unregister; a failure returns an
 * error RetInfo carrying the repository's ErrNumber and ErrDescription.
 */
using System;
using MiviBex.DAL;
using MiviBex.Model;
using System.Collections.Generic;
using System.Linq;

namespace MiviBex.BLL
{
    public class ES_DataTableBLL
    {
        /// <summary>
        /// Each null string becomes an empty string, and each date earlier than 1970-01-01 becomes
        /// the current time before inserting. For example, a model whose CreDate is left at
        /// DateTime.MinValue is saved with the insert time. The caller's model is changed in place.
        /// </summary>
        public static int Add(ES_DataTableModel model)
        {
            model.DtName = model.DtName == null ? string.Empty : model.DtName;
            model.DsName = model.DsName == null ? string.Empty : model.DsName;
            model.CreDate = model.CreDate < new DateTime(1970, 1, 1) ? DateTime.Now : model.CreDate;
            model.RealName = model.RealName == null ? string.Empty : model.RealName;
            model.Schem = model.Schem == null ? string.Empty : model.Schem;
            model.Catalog = model.Catalog == null ? string.Empty : model.Catalog;
            model.RefName = model.RefName == null ? string.Empty : model.RefName;
            model.RefNameBak = model.RefNameBak == null ? string.Empty : model.RefNameBak;
            model.creUname = model.creUname == null ? string.Empty : model.creUname;
            model.updUname = model.updUname == null ? string.Empty : model.updUname;
            model.updTime = model.updTime < new DateTime(1970, 1, 1) ? DateTime.Now : model.updTime;
            return MiviBex.DAL.ES_DataTableDAL.Add(model,ES_ApplicationBLL.GetDBName());
        }

        public static int Update(ES_DataTableModel model)
        {
            return MiviBex.DAL.ES_DataTableDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }

        public static int Delete(int id)
        {
            return MiviBex.DAL.ES_DataTableDAL.Delete(id, ES_ApplicationBLL.GetDBName());
        }
 
        /// <summary>
        /// The optional filter model goes to the DAL as given, null included.
        /// </summary>
        public static List<ES_DataTableModel> GetList(ES_DataTableModel model = null)
        {
            return MiviBex.DAL.ES_DataTableDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// Only records whose State equals 1 are kept from the DAL result for objId.
        /// </summary>
        public static List<ES_DataTableModel> GetList(int objId)
        {
            return MiviBex.DAL.ES_DataTableDAL.GetList(objId, ES_ApplicationBLL.GetDBName())
                .Where(b => b.State == 1).ToList();
        }


        /// <summary>
        /// Only the first native table whose name matches a requested RealName is processed,
        /// because the loop breaks after it. The field list is built from cols rather than from the
        /// native definition. Each col is first updated in place with the length, type and
        /// nullability of the native column of the same real name.
        /// </summary>
        public static Common.RetInfo SaveRegFldsTable(int dsId, List<TsRegModel> tables, List<ES_DtDesignAclModel> aclList, List<ES_DataFieldModel> cols, ES_SesLogModel user)
        {
            //获取数据源的物理表
            CESEnum_DBMSType mode = CESEnum_DBMSType.DBMS_ORACLE;
            string backmessage = "";
            var ESDataSourceRepo = new ESDataSourceRepo();
            ESDataSourceRepo.Connect(ES_SesLogBLL.GetByCache().Conn);
            var dataSource = ES_DataSourceBLL.Get(new ES_DataSourceModel { DsId = dsId });
            var mpTable = ESDataSourceRepo.GetNativeTables(dataSource.DsName, ref mode, ref backmessage);

            //登记的表和元数据对应表
            var dt = GetList(new ES_DataTableModel { DsId = dsId });

            var esm = new ESDBTableRepo();

            esm.Connect(ES_SesLogBLL.GetByCache().Conn);

            var dbTable = new ESDBTable();
            string LinkName = "";
            bool isSameDB = false;;
            foreach (var ddt in mpTable)
            {
                var table = tables.FirstOrDefault(o => o.RealName == ddt.Name);

                if (table != null)
                {
                    // LinkName and isSameDB are filled by this call and copied onto dbTable below
                    // as LinkName and CanMap.
                    var nativeTab = ESDataSourceRepo.GetNativeTabDef(dataSource.LnkServerName, (CESEnum_DBMSType)dataSource.DbmsType
                        ,dataSource.Db, table.RealName, ddt.schem, ref LinkName, ref isSameDB);
                    //赋值长度和数据类型                    
                    foreach (var col in cols)
                    {
                        var natabF = nativeTab.FirstOrDefault(o => o.columnName == col.RealName);
                        if (natabF != null)
                        {
                            col.L = natabF.Length;
                            col.InnerType = natabF.mapType;
                            // The native base type replaces the column's own only when the column
                            // is not already string, date or float, so a col with BT_DATE keeps
                            // it. NotNull becomes 1 when the native column is not nullable.
                            if (col.BaseType != (int)CESEnum_BaseType.BT_STRING && col.BaseType != (int)CESEnum_BaseType.BT_DATE 
                                 && col.BaseType != ((int)CESEnum_BaseType.BT_FLOAT))
                                col.BaseType = (int)natabF.baseType;
                            col.NotNull = natabF.nullable ? 0 : 1;
                        }
                    }

                    var theDt = dt.FirstOrDefault(o => o.RealName == ddt.Name);
                    if (theDt != null)
                    {
                        // An already registered table is loaded with its stored fields; otherwise
                        // dbTable stays the blank ESDBTable created above.
                        dbTable = esm.GetOne(theDt.DtName, true, false, false);
                    }
                    // Name and RealName come from the first entry of tables, not from the matched
                    // entry.
                    dbTable.Name = tables[0].DtName;
                    dbTable.RealName = tables[0].RealName;
                    dbTable.FdsName = dataSource.DsName;
                    dbTable.DsId = dataSource.DsId;
                    dbTable.LinkName = dataSource.LnkServerName;
                    dbTable.CanMap = isSameDB;
                    dbTable.IsView = ddt.type == "V";
                    dbTable.Schem = ddt.schem;
                    dbTable.Catalog = dataSource.Db;
                    dbTable.FdsDbmsType = (CESEnum_DBMSType)dataSource.DbmsType;

                    dbTable.Created = true;
                    dbTable.CanMap = isSameDB;
                    dbTable.LinkName = LinkName;

                    break;
                }
            }

            // Each registered field's real name, with square brackets trimmed, is mapped to its
            // registered name, so "[Amount]" and "Amount" match the same column. Dictionary.Add
            // throws if two fields reduce to the same key.
            var dict = new Dictionary<string, string>();

            foreach (var item in dbTable.Fields)
            {
                var key = item.RealName;
                if (key.StartsWith("[") && key.EndsWith("]"))
                {
                    key = key.TrimStart(new char[] {'['}).TrimEnd(new char[] {']'});
                }
                dict.Add(key, item.Name);
            }

            ESDBField field = new ESDBField();

            // An empty DtName on the first table means a new registration. In that case every col
            // becomes a new field and dict is not consulted.
            bool isNewTab = tables[0].DtName == "";

            foreach (var col in cols)
            {
                string colRealName = col.RealName;
                if (colRealName.StartsWith("[") && colRealName.EndsWith("]"))
                {
                    colRealName = colRealName.TrimStart(new char[] { '[' }).TrimEnd(new char[] { ']' });
                }

                bool needAddToDic = isNewTab;
                bool needRemove = false;
                if (!isNewTab)
                {
                    // A col matched to an existing field is taken out of dict, so what remains
                    // there at the end are registered fields with no matching col. If the
                    // registered name differs from col.FldName, the old entry is removed from
                    // Fields and the same object, renamed, is added back below.
                    if (dict.ContainsKey(colRealName) && dbTable.Fields.ContainsKey(dict[colRealName]))
                    {
                        field = dbTable.Fields.Item(dict[colRealName]);
                        dict.Remove(colRealName);
                        //如果元数据表中字段名和已有对应物理表的字段名不同，表示已经修改字段名，需要从列表中删掉老字段
                        if (field.Name != col.FldName)
                        {
                            needRemove = true;
                            dbTable.Fields.Remove(field.Name);
                        }
                    }
                    else
                    {
                        needAddToDic = true;
                    }
                }

                if (needAddToDic)
                {
                    field = new ESDBField();
                }

                field.Name = col.FldName;

                field.RealName = col.RealName;
                field.InnerType = col.InnerType;
                field.NotNull = col.NotNull == 1;
                field.BaseType = (CESEnum_BaseType)col.BaseType;
                field.PicType = col.PicType;
                field.DataType = col.DataType;
                field.BaseType = (CESEnum_BaseType)col.BaseType;


                // For strings, the length is copied only when it is at most 32767; otherwise L is
                // left as it was. An inner type containing "text" in any case makes the field
                // BT_TEXT regardless of its length.
                if (field.BaseType == CESEnum_BaseType.BT_STRING)
                {
                    if (col.L <= 32767)
                    {
                        field.L = col.L;
                    }
                    if (field.InnerType.ToLower().Contains("text"))
                    {
                        field.BaseType = CESEnum_BaseType.BT_TEXT;
                    }
                }
                // A reused field that was not renamed is still in Fields and was changed in place,
                // so only new or renamed fields are added.
                if (needAddToDic || needRemove)
                {
                    dbTable.Fields.Add(field);
                }
            }

            if (dict.Count > 0)
            {
                //把没有在待修正列表中但原本存在的字段从物理表中删除，这些一般为非安全登记的字段
                foreach(var pk in dict.Values) 
                {
                    dbTable.Fields.Remove(pk);
                }
            }

            var esmd = new cESM();
            esmd.Connect(ES_SesLogBLL.GetByCache().Conn);
            var acl = new ESDtDesignerAcl();

            // Only users with query or rewrite rights get an ACL entry. For example, Qry 0,
            // Rewrite 0, Map 1 is dropped, while Qry 1, Map 1 yields an entry with Qry and Map
            // true.
            foreach (var item in aclList)
            {
                if (item.Qry == 1 || item.Rewrite == 1)
                {
                    acl.Add(new CESType_DtDesignerACI
                    {
                        UserId = item.UserId,
                        Qry = item.Qry == 1,
                        Rewrite = item.Rewrite == 1,
                        Map = item.Map == 1
                    });
                }
            }

            // These are set again after the merge, so they hold even when no native table matched
            // and dbTable is still the blank instance.
            dbTable.FdsName = dataSource.DsName;
            dbTable.DsId = dataSource.DsId;
            dbTable.Created = true;
            dbTable.Acl = acl;

            // dbTable is passed by ref together with the first table's DtName.
            if (!esmd.saveRegFldsTable(ref dbTable, tables[0].DtName))
            {
                return new Common.RetInfo(Common.ErrCode.失败, "保存更改失败" + esmd.ErrNumber + @"(" + esmd.ErrDescription);
            }

            ES_BITableBLL.Sync(user);

            return new Common.RetInfo(Common.ErrCode.成功);
        }


        //一次性登记表字段
        public static Common.RetInfo SaveRegFldsTablesInBatch(int dsId, List<TsRegModel> tables, List<ES_DtDesignAclModel> aclList, ES_SesLogModel user)
        {

            // Every requested table that exists natively is handled, not just the first. Each
            // field list is built from that table's native column definitions rather than from
            // caller-supplied columns. Registered tables are loaded from the repository; the
            // others start as new ESDBTable instances named after the request's DtName.
            var dBTables = new ESDBTables();

            //获取数据源的物理表
            CESEnum_DBMSType mode = CESEnum_DBMSType.DBMS_ORACLE;
            string backmessage = "";
            var ESDataSourceRepo = new ESDataSourceRepo();
            ESDataSourceRepo.Connect(ES_SesLogBLL.GetByCache().Conn);
            var dataSource = ES_DataSourceBLL.Get(new ES_DataSourceModel { DsId = dsId });
            var mpTable = ESDataSourceRepo.GetNativeTables(dataSource.DsName, ref mode, ref backmessage);

            //登记的表和元数据对应表
            var dt = GetList(new ES_DataTableModel { DsId = dsId });

            var esm = new ESDBTableRepo();

            esm.Connect(ES_SesLogBLL.GetByCache().Conn);

            foreach (var ddt in mpTable)
            {
                var table = tables.FirstOrDefault(o => o.RealName == ddt.Name);

                if (table != null)
                {
                    var theDt = dt.FirstOrDefault(o => o.RealName == ddt.Name);
                    if(theDt != null) 
                    {
                        dBTables.Add(esm.GetOne(theDt.DtName, true, false, false));
                    }
                    else 
                    {
                        dBTables.Add(new ESDBTable
                        {
                            RealName = table.RealName,
                            Name = table.DtName,
                            IsView = ddt.type == "V",
                            Schem = ddt.schem,
                            Catalog = dataSource.Db,
                            FdsDbmsType = (CESEnum_DBMSType)dataSource.DbmsType,
                        });
                    }
                }
            }

            string LinkName = "";
            bool isSameDB = false;

            ESDBField field = null;

            foreach(var dbTable in dBTables) 
            {
                
                // LinkName and isSameDB are shared across iterations and overwritten by each call,
                // so each table gets the values from its own lookup.
                var nativeTab = ESDataSourceRepo.GetNativeTabDef(dataSource.LnkServerName, (CESEnum_DBMSType)dataSource.DbmsType,
                    dataSource.Db, dbTable.RealName, dbTable.Schem, ref LinkName, ref isSameDB);

                dbTable.CanMap = isSameDB;
                dbTable.LinkName = LinkName;
                // dict is filled only for a table whose Id is nonzero. With Id 0 it stays empty,
                // and every native column becomes a new field.
                var dict = new Dictionary<string, string>();

                //提取原来已经登记的字段，重新登记加入条件，避免把之前未在加入设计器的字段从物理表中删掉
                if(dbTable.Id != 0)
                {
                    foreach (var item in dbTable.Fields)
                    {
                        var key = item.RealName;
                        if (key.StartsWith("[") && key.EndsWith("]"))
                        {
                            key = key.TrimStart(new char[] { '[' }).TrimEnd(new char[] { ']' });
                        }
                        dict.Add(key, item.Name);
                    }
                }
       

                //赋值长度和数据类型                    
                foreach (var natabF in nativeTab)
                {
                    var colRealName = natabF.columnName;

                    if (colRealName.StartsWith("[") && colRealName.EndsWith("]"))
                    {
                        colRealName = colRealName.TrimStart(new char[] { '[' }).TrimEnd(new char[] { ']' });
                    
                    }

                    // A native column reuses the registered field only when its trimmed name is in
                    // dict and that registered name is still in Fields; otherwise a new field is
                    // created.
                    bool isNewFld = true;
                    if (dict.ContainsKey(colRealName))
                    {
                        isNewFld = !dbTable.Fields.ContainsKey(dict[colRealName]);
                    }

                    if (isNewFld)
                    {
                        field = new ESDBField();
                    }
                    else 
                    {
                        field = dbTable.Fields.Item(dict[colRealName]);
                    }

                    // The registered Name and PicType are kept aside because the native values
                    // overwrite them below, and they are restored only for reused fields. A new
                    // field ends up named after the raw column name, brackets included.
                    var regName = field.Name;
                    var regPicType = field.PicType;
                    field.Name = natabF.columnName;

                    field.RealName = natabF.columnName;
                    field.InnerType = natabF.mapType;
                    field.NotNull = !natabF.nullable;
                    field.BaseType = natabF.baseType;
                    field.PicType = "";
                    field.DataType = "";

                    // Here a text inner type becomes BT_TEXT only when the length exceeds 32767.
                    // For example, length 40000 with "ntext" gives BT_TEXT with L unchanged, while
                    // length 100 stays BT_STRING with L 100.
                    if (field.BaseType == CESEnum_BaseType.BT_STRING)
                    {
                        if (natabF.Length <= 32767)
                        {
                            field.L = natabF.Length;
                        }
                        else
                        {
                            if (field.InnerType.ToLower().Contains("text"))
                            {
                                field.BaseType = CESEnum_BaseType.BT_TEXT;
                            }
                        }
                    }

                    if (!isNewFld)
                    { 
                        field.Name = regName;
                        field.PicType = regPicType;
                        //从剩下加载出来的字段表中移除此字段
                        dict.Remove(colRealName);
                    }
                    else
                    {
                        dbTable.Fields.Add(field);
                    }
                }

                if (dict.Count > 0)
                {
                    //把没有在待修正列表中但原本存在的字段从物理表中删除，这些一般为非安全登记的字段
                    foreach (var pk in dict.Values)
                    {
                        dbTable.Fields.Remove(pk);
                    }
                }
            }

            var esmd = new cESM();
            esmd.Connect(ES_SesLogBLL.GetByCache().Conn);
            var acl = new ESDtDesignerAcl();

            foreach (var item in aclList)
            {
                if (item.Qry == 1 || item.Rewrite == 1)
                {
                    acl.Add(new CESType_DtDesignerACI
                    {
                        UserId = item.UserId,
                        Qry = item.Qry == 1,
                        Rewrite = item.Rewrite == 1,
                        Map = item.Map == 1
                    });
                }
            }

            // All tables share the one ACL instance built from aclList.
            foreach (var item in dBTables)
            {
                item.FdsName = dataSource.DsName;
                item.DsId = dataSource.DsId;
                item.Created = true;
                item.Acl = acl;
            }

            // dBTables is passed by ref and is handed over even when no requested name matched a
            // native table.
            if (!esmd.SaveRegFldsTablesInBatch(ref dBTables))
            {
                return new Common.RetInfo(Common.ErrCode.失败, "保存更改失败" + esmd.ErrNumber + @"(" + esmd.ErrDescription);
            }

            ES_BITableBLL.Sync(user);

            return new Common.RetInfo(Common.ErrCode.成功);
        }

        /// <summary>
        /// Names without a registration under dsId are skipped, and each match is deleted by its
        /// DtId. The first failed delete returns at once, which leaves the later names unprocessed
        /// and skips Sync. Deletions made before that failure stand.
        /// </summary>
        public static Common.RetInfo UnRegTable(int dsId, List<string> tables, ES_SesLogModel user)
        {
           
            //登记的表和元数据对应表
            var dt = GetList(new ES_DataTableModel { DsId = dsId });

            var esm = new ESDBTableRepo();

            esm.Connect(ES_SesLogBLL.GetByCache().Conn);


            foreach (var tab in tables)
            {
                var theDt = dt.FirstOrDefault(o => o.RealName == tab);
                if (theDt != null)
                {
                    if (!esm.Delete(theDt.DtId))
                    {
                        return new Common.RetInfo(Common.ErrCode.失败, "保存更改失败" + esm.ErrNumber + @"(" + esm.ErrDescription);
                    }

                }
            }

            ES_BITableBLL.Sync(user);

            return new Common.RetInfo(Common.ErrCode.成功);
        }
    }
}
