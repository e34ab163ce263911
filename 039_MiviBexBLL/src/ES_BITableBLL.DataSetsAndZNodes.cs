using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    public partial class ES_BITableBLL
    {
        /// <summary>
        /// Start Sync BITable and DS Table.
        /// [Warn: bitableList's FieldList property must not be null, but it can be cleared]
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void SyncDsTable(List<ES_BITableModel> bitableList, ES_SesLogModel user)
        {
            List<ES_DataSourceModel> srcList = ES_DataSourceBLL.GetList();
            foreach (ES_DataSourceModel src in srcList)
            {
                int dsId = src.DsId;
                List<ES_DataTableModel> tableList = ES_DataTableBLL.GetList(new ES_DataTableModel() { DsId = dsId});
                foreach (ES_DataTableModel dstTable in tableList)
                {
                    string fullName = GetQualifiedTableName((CESEnum_DBMSType) src.DbmsType, src.LnkServerName, dstTable.RealName, dstTable.Schem, dstTable.Catalog);
                    // Datasets built from a source table sit in class 2000000 + DsId, the same id
                    // GetZNode gives that data source's folder node. A DsId of 7 gives class
                    // 2000007. The DtId check keeps a table from matching a dataset of another
                    // source.
                    ES_BITableModel table = bitableList.FirstOrDefault(m => m.ClassId == 2000000 + dstTable.DsId && m.DtId == dstTable.DtId);
                    if (table == null)
                    {
                        // A table with no dataset yet gets a new one, with its fields numbered
                        // from 1 in source order.
                        string listStrAdd = ES_DataFieldBLL.GetFieldStr(dstTable);
                        int tableIdAdd = Add(new ES_BITableModel
                        {
                            BuiltIn = dstTable.IsView == 0 ? (int) CESEnum_BITableBI.DsTable : (int) CESEnum_BITableBI.DsView,
                            ClassId = 2000000 + dsId,
                            CreateUser = user.UserName,
                            CreateUserId = user.UserId,
                            DataView = "SELECT " + listStrAdd + " FROM " + fullName + "." + dstTable.DtName,
                            DtId = dstTable.DtId,
                            ObjId = 0,
                            TableName = dstTable.DtName
                        });
                        List<ES_DataFieldModel> fieldListAdd = ES_DataFieldBLL.GetFieldList(dstTable);
                        int orderAdd = 1;
                        foreach (ES_DataFieldModel dstFld in fieldListAdd)
                        {
                            ES_BITableFieldBLL.Add(new ES_BITableFieldModel
                            {
                                FldId = dstFld.FldId,
                                TableId = tableIdAdd,
                                OrderNum = orderAdd++
                            });
                        }
                        // A new dataset already has every field, so the update path below is
                        // skipped.
                        continue;
                    }
                    // An existing dataset is rebuilt from the current source table. Its class,
                    // owner and view are overwritten, so edits to these fields are lost on every
                    // sync.
                    string listStr = ES_DataFieldBLL.GetFieldStr(dstTable);
                    table.ClassId = 2000000 + dsId;
                    table.CreateUser = user.UserName;
                    table.CreateUserId = user.UserId;
                    table.DataView = "SELECT " + listStr + " FROM " + fullName + "." + dstTable.DtName;
                    table.DtId = dstTable.DtId;
                    table.ObjId = 0;
                    table.TableName = dstTable.DtName;
                    Update(table);
                    List<ES_DataFieldModel> fieldList = ES_DataFieldBLL.GetFieldList(dstTable);
                    int order = 1;
                    foreach (ES_DataFieldModel fld in fieldList)
                    {
                        // The summary above requires FieldList to be non-null. Fields that are in
                        // the dataset but no longer in the source table are neither removed nor
                        // renumbered here.
                        ES_BITableFieldModel fldFind = table.FieldList.FirstOrDefault(m => m.FldId == fld.FldId);
                        if (fldFind == null)
                        {
                            ES_BITableFieldBLL.Add(new ES_BITableFieldModel()
                            {
                                FldId = fld.FldId,
                                TableId = table.TableId,
                                OrderNum = order++
                            });
                            continue;
                        }
                        // Matched and new fields share one counter, so OrderNum always follows the
                        // source table's current field order, starting at 1.
                        fldFind.OrderNum = order++;
                        ES_BITableFieldBLL.Update(fldFind);
                    }
                }
            }
        }



        /// <summary>
        /// Builds the flat JSON node list for the tree. The id ranges keep node kinds apart: class
        /// folders use their ClassId, 1000000 is the dataset root, 2000000 + DsId are source
        /// folders, and datasets count up from 4000001.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetZNode(ES_SesLogModel user, List<ES_BITableLogicModel> logicTable = null)
        {
            List<ES_TmpClassModel> classList = ES_TmpClassBLL.GetList();
            var zNodes =
                classList.Select(m => new { id = m.ClassId, pId = m.SuperId, name = m.ClassName, open = false, isLeaf = false, iconOpen = IconDict[(int) CESEnum_ZTreeIcon.TreeFolder], ObjId = 0, TableId = 0, BuiltIn = 0, TableName = (string) null }).ToList();
            zNodes.Add(new { id = 1000000, pId = 0, name = LangHelper.GetString("bisys_DataSet"), open = false, isLeaf = false, iconOpen = IconDict[(int) CESEnum_ZTreeIcon.TreeFolder], ObjId = 0, TableId = 0, BuiltIn = 0, TableName = LangHelper.GetString("bisys_DataSet") });
            List<ES_DataSourceModel> srcList = ES_DataSourceBLL.GetList();
            foreach (ES_DataSourceModel model in srcList)
            {
                zNodes.Add(new { id = 2000000 + model.DsId, pId = 0, name = model.DsName, open = false, isLeaf = false, iconOpen = IconDict[(int) CESEnum_ZTreeIcon.TreeDataSrc], ObjId = 0, TableId = 0, BuiltIn = 0, TableName = model.DsName });
            }
            var result = zNodes.ToList();
            List<ES_BITableModel> analysisTableList = GetAnalysisTableList(GetList(), user);
            int treeId = 4000000;
            // Datasets with ClassId 0 have no folder and hang at the top level.
            foreach (ES_BITableModel table in analysisTableList.Where(m => m.ClassId == 0))
            {
                treeId++;
                result.Add(new { id = treeId, pId = 0, name = table.TableName, open = true, isLeaf = false, iconOpen = IconDict.Keys.Contains(table.BuiltIn) ? IconDict[table.BuiltIn] : IconDict[(int) CESEnum_ZTreeIcon.TreeTable], ObjId = table.ObjId, TableId = table.TableId, BuiltIn = table.BuiltIn, TableName = table.TableName });
            }
            // Only zNodes is walked, not result, so datasets are attached only to class, root or
            // source folders, never under another dataset.
            foreach (var pZ in zNodes)
            {
                foreach (ES_BITableModel table in analysisTableList.Where(m => m.ClassId == pZ.id))
                {
                    treeId++;
                    result.Add(new { id = treeId, pId = pZ.id, name = table.TableName, open = true, isLeaf = false, iconOpen = IconDict.Keys.Contains(table.BuiltIn) ? IconDict[table.BuiltIn] : IconDict[(int) CESEnum_ZTreeIcon.TreeTable], ObjId = table.ObjId, TableId = table.TableId, BuiltIn = table.BuiltIn, TableName = table.TableName });
                    if (logicTable != null)
                    {
                        // A dataset that is the target of a logic link is added a second time,
                        // with the same id and pId 0, so it also shows at the top level.
                        if (logicTable.FirstOrDefault(m => m.DesTableId == table.TableId) != null)
                        {
                            result.Add(new { id = treeId, pId = 0, name = table.TableName, open = true, isLeaf = false, iconOpen = IconDict.Keys.Contains(table.BuiltIn) ? IconDict[table.BuiltIn] : IconDict[(int) CESEnum_ZTreeIcon.TreeTable], ObjId = table.ObjId, TableId = table.TableId, BuiltIn = table.BuiltIn, TableName = table.TableName });
                        }
                    }
                }
            }
            // Sorting by id puts folders before datasets in the output, because their id ranges
            // are lower.
            result = result.OrderBy(m => m.id).ToList();
            return result.ToJson();
        }

        /// <summary>
        /// Builds a table-and-field tree for the given table ids. Table nodes count up from
        /// 3000001. Field ids count up from 10000001, but the count goes up once per table, not per
        /// field. So every field of the first table gets 10000001.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static string ConvertZNodeToStr(List<int> tableIdList)
        {
            List<object> zNodes = new List<object>();
            List<ES_BITableModel> allTableList = GetList();
            int treeTableId = 3000000;
            int treeFldId = 10000000;
            foreach (ES_BITableModel table in allTableList.Where(m => tableIdList.Contains(m.TableId)))
            {
                treeTableId++;
                treeFldId++;
                // Table names are cut to 20 characters for display. TableName keeps the full name
                // for lookups.
                zNodes.Add(new { id = treeTableId, pId = 0, name = table.TableName.ToSubString(20, true), open = false, isLeaf = false, iconOpen = IconDict.Keys.Contains(table.BuiltIn) ? IconDict[table.BuiltIn] : IconDict[(int) CESEnum_ZTreeIcon.TreeTable], ObjId = table.ObjId, TableId = table.TableId, BuiltIn = "", FullFldName = "" });
                foreach (ES_BITableFieldModel fld in table.FieldList)
                {
                    string fldName = GetFldName(fld);
                    // FullFldName is the table name, "[" and the field name, with no closing
                    // bracket. Sales and Amount give "Sales[Amount".
                    zNodes.Add(new { id = treeFldId, pId = treeTableId, name = fldName, open = false, isLeaf = false, iconOpen = IconDict[(int) CESEnum_ZTreeIcon.TreeField], ObjId = table.ObjId, TableId = table.TableId, BuiltIn = fld.DataField == null ? "" : fld.DataField.DataType, FullFldName = table.TableName + "[" + fldName });
                }
            }
            return zNodes.ToJson();
        }

        /// <summary>
        /// Get ZNode Containing Table&Field
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetZNodeWithFldByTableId(int tableId)
        {
            List<ES_BITableReNodeModel> reModelList = ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel() { TableId = tableId });
            List<int> tableIdList = new List<int>();
            // When the dataset is built from relation nodes, the tree shows each node's table.
            // Otherwise it shows the dataset's own table.
            if (reModelList == null || reModelList.Count > 0)
            {
                tableIdList = reModelList.Select(m => m.NodeTableId).ToList();
            }
            else
            {
                tableIdList.Add(tableId);
            }
            return ConvertZNodeToStr(tableIdList);
        }

        /// <summary>
        /// Same tree as the overload above, except that for a non-built-in dataset only the fields
        /// the dataset itself selects are listed.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetZNodeWithFldByTableId(int tableId,bool onlyRtnFld)
        {
            List<ES_BITableModel> allTableList = GetList();
            ES_BITableModel cTable = allTableList.FirstOrDefault(m => m.TableId == tableId);
            // Built-in datasets (BuiltIn > 0) mirror a whole source table, so all their fields are
            // shown. A missing table counts as not built-in.
            bool isBi = cTable != null && cTable.BuiltIn > 0;
            List<int> tableIdList = new List<int>();
            List<ES_BITableReNodeModel> reModelList = ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel() { TableId = tableId });
            if (reModelList == null || reModelList.Count > 0)
            {
                tableIdList = reModelList.Select(m => m.NodeTableId).ToList();
            }
            else
            {
                tableIdList.Add(tableId);
            }
            List<ES_BITableFieldModel> mainFieldList = ES_BITableFieldBLL.GetList(new ES_BITableFieldModel()
            {
                TableId = tableId
            });
            List<object> zNodes = new List<object>();
            int treeTableId = 3000000;
            int treeFldId = 10000000;
            foreach (ES_BITableModel table in allTableList.Where(m => tableIdList.Contains(m.TableId)))
            {
                treeTableId++;
                treeFldId++;
                zNodes.Add(new { id = treeTableId, pId = 0, name = table.TableName.ToSubString(20, true), open = false, isLeaf = false, iconOpen = IconDict.Keys.Contains(table.BuiltIn) ? IconDict[table.BuiltIn] : IconDict[(int) CESEnum_ZTreeIcon.TreeTable], ObjId = table.ObjId, TableId = table.TableId, BuiltIn = "", FullFldName = "" });
                foreach (ES_BITableFieldModel fld in table.FieldList)
                {
                    // The match is by FldId against the main dataset's fields, so a field of a
                    // node table shows only if the dataset also selected it.
                    if (!isBi && mainFieldList.FirstOrDefault(m => m.FldId == fld.FldId) == null)
                    {
                        continue;
                    }
                    string fldName = GetFldName(fld);
                    zNodes.Add(new { id = treeFldId, pId = treeTableId, name = fldName, open = false, isLeaf = false, iconOpen = IconDict[(int) CESEnum_ZTreeIcon.TreeField], ObjId = table.ObjId, TableId = table.TableId, BuiltIn = fld.DataField == null ? "" : fld.DataField.DataType, FullFldName = table.TableName + "[" + fldName });
                }
            }
            return zNodes.ToJson();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetZNodeWithFldByGroupId(int groupId)
        {
            List<ES_BITableReNodeModel> reModelList = ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel() { GroupId = groupId });
            List<int> tableIdList = new List<int>();
            // This path has no fallback to a single table, so a group without nodes yields a tree
            // with no nodes.
            if (reModelList == null || reModelList.Count > 0)
            {
                tableIdList = reModelList.Select(m => m.NodeTableId).ToList();
            }
            return ConvertZNodeToStr(tableIdList);
        }


        /// <summary>
        /// Copies a dataset as a new dataset that reads from the source through one relation node.
        /// tableName returns the new name.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int CopyDataSet(int tableId, ES_SesLogModel user, ref string tableName)
        {
            ES_BITableModel srcTable = Get(new ES_BITableModel() { TableId = tableId });
            int nodeArgId = 0;
            // The suffix is the current time as 14 digits. Copies made within the same second get
            // the same name.
            tableName = srcTable.TableName + "_" + DateTime.Now.ToString("yyyyMMddhhmmss");
            int newTableId = Add(new ES_BITableModel()
            {
               BuiltIn = 0,ClassId = srcTable.ClassId,CreateUser = user.UserName,CreateUserId = user.UserId,
               DataView = srcTable.DataView,DtId = 0,ObjId = srcTable.ObjId,TableName = tableName
            });
            // The single node points at the source table. Its Margin is the node's position on the
            // canvas.
            nodeArgId = ES_BITableReNodeBLL.Add(new ES_BITableReNodeModel
            {
                GroupId = 0,
                NodeTableId = tableId,
                TableId = newTableId,
                Margin = "75,55"
            });
            List<ES_BITableFieldModel> srcFields = ES_BITableFieldBLL.GetList(new ES_BITableFieldModel()
            {
                TableId = srcTable.TableId
            });
            // Maps each source TableFldId to the new field's id, so the logic fields below can be
            // pointed at the copy.
            var mapFldId = new Dictionary<int, int>();
            foreach (ES_BITableFieldModel fld in srcFields.Where(m => !m.FldId.Equals(null)))
            {
                // SrcTableFldId and SrcReNodeId tie each new field back to the source field
                // through the node just added.
                mapFldId[fld.TableFldId] = ES_BITableFieldBLL.Add(new ES_BITableFieldModel()
                {
                    FldId = fld.FldId,
                    TableId = newTableId,
                    OrderNum = fld.OrderNum,
                    SrcTableFldId = fld.TableFldId,
                    SrcReNodeId = nodeArgId,
                    Rename = fld.Rename
                });
            }
            List<ES_BITableLogicModel> logList = ES_BITableLogicBLL.GetList(new ES_BITableLogicModel() { TableId = tableId});
            foreach (ES_BITableLogicModel log in logList)
            {
                // Logic links are re-created with the copy as their source. The target table and
                // its field ids are kept.
                int newLogId = ES_BITableLogicBLL.Add(new ES_BITableLogicModel()
                {
                    TableId = newTableId,
                    SrcTableId = newTableId,
                    DesTableId = log.DesTableId
                });
                List<ES_BITableLogicFldModel> logFlds = ES_BITableLogicFldBLL.GetList(new ES_BITableLogicFldModel() { LogicId = log.LogicId });
                foreach (ES_BITableLogicFldModel fld in logFlds)
                {
                    ES_BITableLogicFldBLL.Add(new ES_BITableLogicFldModel()
                    {
                        LogicId = newLogId,
                        SrcTableFldId = mapFldId[fld.SrcTableFldId],
                        DesTableFldId = fld.DesTableFldId
                    });
                }
            }
            return newTableId;
        }

        /// <summary>
        /// 复制表定义
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void CopyAs(ES_BITableModel srcTable, int addTableId)
        {
            List<ES_BITableReNodeModel> nodeList = ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel() { TableId = srcTable.TableId });
            List<ES_BITableReGroupModel> groupList = ES_BITableReGroupBLL.GetList(new ES_BITableReGroupModel() { TableId = srcTable.TableId });
            List<ES_BITableRelationModel> relationList = ES_BITableRelationBLL.GetList(new ES_BITableRelationModel() { TableId = srcTable.TableId });
            var mapGroupId = new Dictionary<int, int>();
            foreach (ES_BITableReGroupModel g in groupList)
            {
                // The loaded models are changed in place and added again as new rows.
                g.TableId = addTableId;
                mapGroupId[g.GroupId] = ES_BITableReGroupBLL.Add(g);
            }

            var mapNodeId = new Dictionary<int, int>();
            foreach (ES_BITableReNodeModel node in nodeList)
            {
                node.TableId = addTableId;
                if (node.GroupId > 0)
                {
                    // A node whose group was not copied loses its group (0) rather than keeping an
                    // id from the source table.
                    node.GroupId = mapGroupId.ContainsKey(node.GroupId) ? mapGroupId[node.GroupId] : 0;
                }
                mapNodeId[node.NodeId] = ES_BITableReNodeBLL.Add(node);
            }
            foreach (ES_BITableRelationModel re in relationList)
            {
                // Each side of a relation is a group or a node. The group id is checked first, and
                // an id with no copy becomes 0.
                if (re.LGroupId > 0)
                {
                    re.LGroupId = mapGroupId.ContainsKey(re.LGroupId) ? mapGroupId[re.LGroupId] : 0;
                }
                else
                {
                    re.LNodeId = mapNodeId.ContainsKey(re.LNodeId) ? mapNodeId[re.LNodeId] : 0;
                }
                if (re.RGroupId > 0)
                {
                    re.RGroupId = mapGroupId.ContainsKey(re.RGroupId) ? mapGroupId[re.RGroupId] : 0;
                }
                else
                {
                    re.RNodeId = mapNodeId.ContainsKey(re.RNodeId) ? mapNodeId[re.RNodeId] : 0;
                }
                re.TableId = addTableId;
                int relationId = ES_BITableRelationBLL.Add(re);
                foreach (ES_BITableReFldModel fld in re.ReFldList)
                {
                    // Relation fields keep their field ids and are only moved to the new relation.
                    fld.ReId = relationId;
                    ES_BITableReFldBLL.Add(fld);
                }
            }
            //copy Fld
            List<ES_BITableFieldModel> srcFields = ES_BITableFieldBLL.GetList(new ES_BITableFieldModel() { TableId = srcTable.TableId });
            var mapFldId = new Dictionary<int, int>();
            foreach (ES_BITableFieldModel fld in srcFields)
            {
                // Only fields taken from a copied node are carried over. Other fields are dropped,
                // and so is any logic field that refers to them.
                if (!mapNodeId.ContainsKey(fld.SrcReNodeId))
                {
                    continue;
                }
                mapFldId[fld.TableFldId] = ES_BITableFieldBLL.Add(new ES_BITableFieldModel()
                {
                    FldId = fld.FldId,
                    TableId = addTableId,
                    OrderNum = fld.OrderNum,
                    SrcTableFldId = fld.SrcTableFldId,
                    Rename = fld.Rename,
                    SrcReNodeId = mapNodeId[fld.SrcReNodeId]
                });
            }
            //CopyLog
            List<ES_BITableLogicModel> logList = ES_BITableLogicBLL.GetList(new ES_BITableLogicModel() { TableId = srcTable.TableId });
            foreach (ES_BITableLogicModel log in logList)
            {
                int newLogId = ES_BITableLogicBLL.Add(new ES_BITableLogicModel()
                {
                    TableId = addTableId,
                    SrcTableId = addTableId,
                    DesTableId = log.DesTableId
                });
                List<ES_BITableLogicFldModel> logFlds = ES_BITableLogicFldBLL.GetList(new ES_BITableLogicFldModel() { LogicId = log.LogicId });
                foreach (ES_BITableLogicFldModel fld in logFlds)
                {
                    if (!mapFldId.ContainsKey(fld.SrcTableFldId))
                    {
                        continue;
                    }
                    ES_BITableLogicFldBLL.Add(new ES_BITableLogicFldModel()
                    {
                        LogicId = newLogId,
                        SrcTableFldId = mapFldId[fld.SrcTableFldId],
                        DesTableFldId = fld.DesTableFldId
                    });
                }
            }
        }

        /// <summary>
        /// A rename wins over the source field's name. With no DataField, the blank or null rename
        /// is returned unchanged. A null field gives "".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetFldName(ES_BITableFieldModel fld)
        {
            if (fld == null)
            {
                return "";
            }
            string fldName = fld.Rename;
            if (string.IsNullOrWhiteSpace(fldName))
            {
                fldName = fld.DataField == null ? fldName : fld.DataField.FldName;
            }
            return fldName;
        }

        /// <summary>
        /// Values hold ids wrapped in "$", so the search for 12 matches "$12$" but not "$112$".
        /// Returns the first matching key, or 0 if none matches.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static int GetTableIdByNodeId(Dictionary<int, string> dict, int b)
        {
            foreach (int a in dict.Keys)
            {
                if (dict[a].Contains("$" + b + "$"))
                    return a;
            }
            return 0;
        }
    }
}
