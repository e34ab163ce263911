/*
 * Rebuilds the catalogue of built-in report tables and their fields from the current business
 * objects, data tables and views, recording the given user as creator. It first deletes built-in
 * report tables whose data table or business object is gone. Then, between SyncInit and SyncEnd,
 * it creates or refreshes a report table for each business object, one per data table that object
 * uses, and a continuation table with one computed column per workflow task. Standalone views come
 * next, and SyncDsTable finishes with the shared tableList, which grows as tables are created so
 * later objects reuse them. The DEBUG symbol is defined for this file only.
 */
#define DEBUG
using System;
using System.Xml;
using System.Text;
using System.Data;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;

namespace MiviBex.BLL
{
    /// <summary>
    /// 逻辑层 ES_BITableBLL 的摘要说明
    /// </summary>
    public partial class ES_BITableBLL
    {
        /// <summary>
        /// Runs the whole sync in one call. Created or changed tables and fields are written
        /// through Add and Update as soon as each is built, so a failure partway leaves the earlier
        /// writes in place.
        /// </summary>
        public static void Sync(ES_SesLogModel user)
        {
            //将不存在的业务对象或数据表对应的报表删除
            var tableList = ES_BITableBLL.GetList(null).Where(x => x.BuiltIn > 0).ToList();
            // Only objects with ClassId above zero count. The filter is deferred, so it is
            // re-applied each time boList is enumerated, both in the delete check and in the main
            // loop.
            var boList = ES_BoBLL.GetList(null).Where(x => x.ClassId > 0);
            // All data tables, used only to test below whether a report table's DtId still points
            // at one.
            var dtList = ES_DataTableBLL.GetList();
            // Records whether anything was deleted, so the reload after the loop happens only when
            // needed.
            var del = false;
            foreach (var table in tableList)
            {
                // A table is dropped when it names a DtId that has no data table, or an ObjId that
                // has no object in boList. Because boList skips objects with ClassId zero, a table
                // tied to such an object is also dropped. A table with both DtId and ObjId at zero
                // is always kept.
                if ((table.DtId > 0 && (dtList.FirstOrDefault(x => x.DtId == table.DtId) == null)) || ((table.ObjId > 0) && boList.FirstOrDefault(x => x.ObjId == table.ObjId) == null))
                {
                    // The table row is deleted before its field rows, which are removed by table
                    // id.
                    ES_BITableBLL.Delete(table);
                    ES_BITableFieldBLL.DeleteByTableId(table.TableId);
                    del = true;
                }
            }

            //防止busi类中删除了
            if (del)
            {
                // Reloads the list so later lookups by ObjId or DtId cannot match a table deleted
                // above. Only built-in tables, BuiltIn above zero, are reloaded.
                tableList = ES_BITableBLL.GetList(null).Where(x => x.BuiltIn > 0).ToList();
            }

            // Paired with SyncEnd at the end of the method. Every field Add and Update below
            // happens between the two calls.
            ES_BITableFieldBLL.SyncInit();

            // BuiltIn records each table's kind as set in this method: the object's ObjType for
            // its own table, 3 for a continuation table, 10 for a per-data-table entry built from
            // a plain table, and 11 for one built from a view.
            foreach (var bo in boList)
            {
                //根据boId得到biTable
                var biTable = tableList.FirstOrDefault(x => x.ObjId == bo.ObjId && x.BuiltIn != 3);

                //将业务对象更新到presentationtable表中
                if (biTable == null)
                {
                    // No report table exists for this object yet. A new model is filled in here,
                    // but it is only passed to Add inside the branches below.
                    biTable = new ES_BITableModel();
                    biTable.BuiltIn = bo.ObjType;
                    biTable.ClassId = bo.ClassId;
                    biTable.CreateUser = user.UserName;
                    biTable.CreateUserId = user.UserId;
                    biTable.ObjId = bo.ObjId;
                    biTable.TableName = bo.ObjName;

                    // The combined query starts with the database's TOP prefix. Each data table's
                    // field list is then appended, followed by ", ".
                    var dataView = "SELECT " + DBWrapper.Top;
                    //如果是busi，那么需要关联task表来
                    if (bo.ObjType == 1)
                    {
                        //1.1 根据boid得到所有的datatable
                        var boDtList = ES_DataTableBLL.GetList(bo.ObjId);
                        // When the object has no data tables, this block is skipped and no report
                        // table is added for the object at all.
                        if (boDtList.Count != 0)
                        {
                            // Collects every data table's fields in visiting order, so the object
                            // table's field order follows the data tables one after another.
                            var fldList = new List<ES_DataFieldModel>();
                            var tableId = 0;
                            // Counts how often each field name has been seen across all data
                            // tables of this object, so repeated names can be given distinct
                            // aliases.
                            var dupFldDic = new Dictionary<string, int>();
                            //1.2==========================================================
                            foreach (var dt in boDtList)
                            {
                                // fieldStr is the column list for this data table. It may be
                                // rewritten below with AS aliases before it is added to the
                                // combined query.
                                var fieldStr = ES_DataFieldBLL.GetFieldStr(dt);
                                tableId = 0;
                                // Looks the data table up by DtId in tableList, which also holds
                                // entries created for earlier objects in this run. A data table
                                // shared by two objects therefore gets only one per-table entry.
                                var table = tableList.FirstOrDefault(x => x.DtId == dt.DtId);
                                var isNewTable = table == null;

                                //如果不存在,则新增  ，如果存在不需要更改
                                if (isNewTable)
                                {
                                    table = new ES_BITableModel();
                                    // A data table with IsView 0 is stored as kind 10, and any
                                    // other value as kind 11.
                                    table.BuiltIn = dt.IsView == 0 ? 10 : 11;
                                    table.ClassId = bo.ClassId;
                                    table.CreateUser = user.UserName;
                                    table.CreateUserId = user.UserId;
                                    // The per-table query uses fieldStr before any alias is
                                    // applied below, so it keeps the plain column names.
                                    table.DataView = "SELECT " + DBWrapper.Top + fieldStr + "\nFROM " + dt.DtName + " WHERE " + "";//后面拼接
                                    table.DtId = dt.DtId;
                                    table.ObjId = 0;
                                    table.TableName = dt.DtName;
                                    // Add returns the new table's id. The id is stored on the
                                    // model so that later lookups through tableList can use it.
                                    table.TableId = Add(table); //得到表头

                                    tableId = table.TableId;
                                    // Added to the in-memory list so that later objects and the
                                    // views loop find this table instead of creating it again.
                                    tableList.Add(table);
                                }
                                else
                                {
                                    tableId = table.TableId;
                                }

                                // This data table's fields, in the same order used for OrderNum
                                // below.
                                var fList = ES_DataFieldBLL.GetFieldList(dt);

                                for (int i = 0; i < fList.Count; i++)
                                {
                                    // On a repeat, the name's count goes up and becomes the alias
                                    // suffix. For example, if CODE appeared in an earlier data
                                    // table, the second CODE gets RealName CODE1 and a third gets
                                    // CODE2.
                                    if (dupFldDic.ContainsKey(fList[i].FldName))
                                    {
                                        dupFldDic[fList[i].FldName] += 1;
                                        fList[i].RealName = fList[i].FldName + dupFldDic[fList[i].FldName];
                                        // A comma is appended first so that the last column also
                                        // matches the "name," pattern, and it is trimmed off again
                                        // afterwards. For example, fieldStr CODE,QTY becomes CODE
                                        // AS CODE1,QTY.
                                        fieldStr = (fieldStr + ",").Replace(fList[i].FldName + ",", fList[i].FldName + " AS " + fList[i].RealName + ",").TrimEnd(',');
                                    }
                                    else
                                    {
                                        // The first time a name is seen, it is recorded with count
                                        // 0 and gets an empty RealName, meaning no alias.
                                        dupFldDic[fList[i].FldName] = 0;
                                        fList[i].RealName = "";
                                    }


                                    // Field rows go to the per-table entry only when that entry
                                    // was created just now. An existing entry keeps its fields
                                    // unchanged on this path.
                                    if (isNewTable)
                                        ES_BITableFieldBLL.Add(
                                            new ES_BITableFieldModel() { FldId = fList[i].FldId, TableId = tableId, OrderNum = i + 1 });
                                }

                                fldList.AddRange(fList);

                                dataView = dataView + fieldStr + ", ";
                            }

                            //从标准化表的linkexpr中得到link字段
                            var joinExpr = GetJoinExpr(boDtList);

                            //1.4 将该对象的所有任务更新到字段表中
                            biTable.DataView = dataView.TrimEnd(',', ' ') + " FROM " + joinExpr;
                            // tableId now holds the object table's id, and the per-table ids are
                            // no longer needed.
                            tableId = ES_BITableBLL.Add(biTable);

                            // Fields are numbered 1..n in the collected order. Rename carries the
                            // alias, so repeated names match their AS names in the query.
                            for (int i = 0; i < fldList.Count; i++)
                            {
                                ES_BITableFieldBLL.Add(
                                new ES_BITableFieldModel()
                                {
                                    FldId = fldList[i].FldId,
                                    TableId = tableId,
                                    OrderNum = (i + 1),
                                    Rename = fldList[i].RealName
                                });
                            }

                            // Workflow tasks of the object. Each task becomes an extra computed
                            // column in a second, continuation table.
                            var taskList = ES_WfTaskBLL.GetList(biTable.ObjId);
                            //第二张view
                            if (taskList != null && taskList.Count > 0)
                            {
                                // The same model instance is modified, renamed with the localized
                                // suffix and marked as kind 3, and passed to Add again. The
                                // returned id is used for the continuation's fields.
                                biTable.TableName = biTable.TableName + "[" + LangHelper.GetString("remain_extend")/*"续表"*/;
                                biTable.BuiltIn = 3;
                                // The first data table's name qualifies each task column.
                                // FirstOrDefault cannot return null here because boDtList is
                                // non-empty.
                                string dt = boDtList.FirstOrDefault().DtName;

                                foreach (var tmptask in taskList)
                                {
                                    // dataView still ends with the last table's ", ", so the task
                                    // columns follow it directly. For example, table ORD with
                                    // tasks 7 and 9 adds "ORD.TID7='f7',ORD.TID9='f9',".
                                    dataView = dataView + dt + ".TID" + tmptask.TId + "='" + GetFormulaByFlowId(tmptask) + "',";
                                }
                                biTable.DataView = dataView.TrimEnd(',') + " FROM " + joinExpr;
                                tableId = ES_BITableBLL.Add(biTable);

                                // The continuation repeats the data fields in the same order but
                                // without Rename.
                                for (int i = 0; i < fldList.Count; i++)
                                {
                                    ES_BITableFieldBLL.Add(
                                new ES_BITableFieldModel()
                                {
                                    FldId = fldList[i].FldId,
                                    TableId = tableId,
                                    OrderNum = (i + 1)
                                });
                                }

                                // Task columns are numbered after the data fields. With 5 data
                                // fields, tasks get OrderNum 6, 7 and so on.
                                int tmpIndex = fldList.Count + 1;
                                foreach (var task in taskList)
                                {
                                    ES_BITableFieldBLL.Add(
                                    new ES_BITableFieldModel()
                                    {
                                        FldId = 0,
                                        TableId = tableId,
                                        OrderNum = tmpIndex++,
                                        CalFormula = "'" + dt + ".TID" + task.TId + "='+CDbl(" + GetFormulaByFlowId(task) + ").ToString()",
                                        Rename = GetFormulaByFlowId(task)
                                    });
                                }
                            }

                        }

                        //2.6如果该bobject是标准化表
                    }
                    else if (bo.ObjType == 2)
                    {
                        // For a standard-fill object, the query comes from the fill definition
                        // instead of from data tables.
                        ES_FillStdModel std = ES_FillStdBLL.Get(bo.ObjId);
                        if (std != null)
                        {
                            // An expression containing "<ITEMVIEW" produces a plain select over
                            // the data table named by the definition's DtId.
                            if (std.Expr.Contains("<ITEMVIEW"))
                            {
                                var dtName = ES_DataTableBLL.GetList().FirstOrDefault(x => x.DtId == std.DtId).DtName;
                                biTable.DataView = dataView + ES_DataFieldBLL.GetFieldStr(std.StdId, dtName) + " FROM " + dtName + " WHERE ";
                            }
                            else
                            {
                                // Any other expression is parsed as XML. Clearing XmlResolver
                                // stops the parser from fetching external resources.
                                XmlDocument xmldoc = new XmlDocument();
                                xmldoc.XmlResolver = null;
                                xmldoc.LoadXml(std.Expr);
                                var root = xmldoc.DocumentElement;
                                // The root name is compared in lower case. Only a link_table root
                                // supplies the query, taken from its expr attribute. Any other
                                // root leaves DataView unset.
                                if (root.Name.ToLower() == "link_table")
                                    biTable.DataView = root.GetAttribute("expr");
                            }
                            biTable.DtId = std.DtId;
                        }
                        // The object table is added even when std is null. It then has no DataView
                        // or DtId set here and gets no fields.
                        var tableId = ES_BITableBLL.Add(biTable);

                        // k numbers the fields 1, 2, 3 and so on in the order GetFieldList returns
                        // them.
                        var k = 1;
                        if (std != null)
                        foreach (var fld in ES_DataFieldBLL.GetFieldList(std.StdId))
                        {
                            ES_BITableFieldBLL.Add(
                            new ES_BITableFieldModel()
                            {
                                FldId = fld.FldId,
                                TableId = tableId,
                                OrderNum = (k++)
                            });
                        }
                    }

                }
                else
                {
                    // An existing object table has its kind, class, creator and name overwritten
                    // from the current object. It is written back only in the branches below, so
                    // an object with no data tables keeps its stored values.
                    biTable.BuiltIn = bo.ObjType;
                    biTable.ClassId = bo.ClassId;
                    biTable.CreateUser = user.UserName;
                    biTable.CreateUserId = user.UserId;
                    biTable.TableName = bo.ObjName;

                    // Same query start as the create path. The trailing separators are handled the
                    // same way.
                    var dataView = "SELECT " + DBWrapper.Top;
                    //如果是busi，那么需要关联task表来
                    if (bo.ObjType == 1)
                    {
                        //1.1 根据boid得到所有的datatable
                        var boDtList = ES_DataTableBLL.GetList(bo.ObjId);
                        // No data tables means nothing is written for this object here.
                        if (boDtList.Count != 0)
                        {
                            // Every data table's fields in visiting order, later matched against
                            // the object table's existing fields.
                            var tmpfldList = new List<ES_DataFieldModel>();

                            // Alias counting across this object's data tables works the same as on
                            // the create path.
                            var dupFldDic = new Dictionary<string, int>();
                            //1.2==========================================================
                            foreach (var dt in boDtList)
                            {
                                var tableId = 0;

                                var fieldStr = ES_DataFieldBLL.GetFieldStr(dt);

                                var table = tableList.FirstOrDefault(x => x.DtId == dt.DtId);

                                // The same creation as on the create path. tableId becomes
                                // non-zero only here.
                                if (table == null)
                                {
                                    table = new ES_BITableModel();
                                    table.BuiltIn = dt.IsView == 0 ? 10 : 11;
                                    table.ClassId = bo.ClassId;
                                    table.CreateUser = user.UserName;
                                    table.CreateUserId = user.UserId;
                                    table.DataView = "SELECT " + DBWrapper.Top + fieldStr + "\nFROM " + dt.DtName + " WHERE " + "";//后面拼接
                                    table.DtId = dt.DtId;
                                    table.ObjId = 0;
                                    table.TableName = dt.DtName;
                                    table.TableId = Add(table); //得到表头

                                    tableId = table.TableId;

                                    tableList.Add(table);
                                }
                                else
                                {
                                    //update table
                                    table.BuiltIn = dt.IsView == 0 ? 10 : 11;
                                    // An existing per-table entry is rebuilt from the current data
                                    // table and written back, so a changed field list reaches its
                                    // query.
                                    table.ClassId = bo.ClassId;
                                    table.CreateUser = user.UserName;
                                    table.CreateUserId = user.UserId;
                                    table.DataView = "SELECT " + DBWrapper.Top + fieldStr + "\nFROM " + dt.DtName + " WHERE " + "";//后面拼接
                                    table.DtId = dt.DtId;
                                    table.ObjId = 0;
                                    table.TableName = dt.DtName;

                                    // Written before its fields are matched below.
                                    Update(table);
                                }

                                //得到该数据表里的异名字段判断
                                var fldList = ES_DataFieldBLL.GetFieldList(dt);

                                //判断异名
                                for (int i = 0; i < fldList.Count; i++)
                                {
                                    if (dupFldDic.ContainsKey(fldList[i].FldName))
                                    {
                                        dupFldDic[fldList[i].FldName] += 1;
                                        fldList[i].RealName = fldList[i].FldName + dupFldDic[fldList[i].FldName];
                                        fieldStr = (fieldStr + ",").Replace(fldList[i].FldName + ",", fldList[i].FldName + " AS " + fldList[i].RealName + ",").TrimEnd(',');
                                    }
                                    else
                                    {
                                        dupFldDic[fldList[i].FldName] = 0;
                                        fldList[i].RealName = "";
                                    }

                                    //插入字段表
                                    if (tableId > 0)
                                    {
                                        ES_BITableFieldBLL.Add(
                                            new ES_BITableFieldModel()
                                            {
                                                FldId = fldList[i].FldId,
                                                TableId = tableId,
                                                OrderNum = i + 1
                                            });
                                    }
                                    else
                                    {
                                        // Fields are matched on TableFldCode against the entry's
                                        // loaded FieldList.
                                        var tableField = table.FieldList.FirstOrDefault(
                                            x => x.TableFldCode == fldList[i].TableFldCode);

                                        if (tableField == null)
                                        {
                                            ES_BITableFieldBLL.Add(
                                            new ES_BITableFieldModel()
                                            {
                                                FldId = fldList[i].FldId,
                                                TableId = table.TableId,
                                                OrderNum = i + 1
                                            });

                                        }
                                        else
                                        {
                                            // A matched field only has its position refreshed. Its
                                            // Rename is left as it is.
                                            tableField.OrderNum = (i + 1);

                                            ES_BITableFieldBLL.Update(
                                                tableField);
                                        }
                                    }
                                }

                                // Collected after aliasing, so each RealName carries its suffix
                                // for the object table.
                                tmpfldList.AddRange(fldList);
                                dataView = dataView + fieldStr + ", ";
                            }
                            //从标准化表的linkexpr中得到link字段
                            var joinExpr = GetJoinExpr(boDtList);

                            //1.4 将该对象的所有任务更新到字段表中
                            biTable.DataView = dataView.TrimEnd(',', ' ') + " FROM " + joinExpr;
                            // The object table's query is written before its fields are matched.
                            Update(biTable);

                            for (int i = 0; i < tmpfldList.Count; i++)
                            {
                                // Object table fields are matched by TableFldCode. Each field is
                                // either added or has its order and alias refreshed, so a field
                                // that changed its duplicate status gets the new alias.
                                var tableFld = biTable.FieldList.FirstOrDefault(
                                    x => x.TableFldCode == tmpfldList[i].TableFldCode);

                                if (tableFld == null)
                                {
                                    ES_BITableFieldBLL.Add(
                                        new ES_BITableFieldModel()
                                        {
                                            FldId = tmpfldList[i].FldId,
                                            TableId = biTable.TableId,
                                            OrderNum = (i + 1),
                                            Rename = tmpfldList[i].RealName
                                        });
                                }
                                else
                                {
                                    tableFld.OrderNum = (i + 1);
                                    tableFld.Rename = tmpfldList[i].RealName;

                                    ES_BITableFieldBLL.Update(
                                        tableFld);
                                }
                            }

                            // Tasks are read again to build or refresh the continuation table.
                            var taskList = ES_WfTaskBLL.GetList(biTable.ObjId);
                            //第二张view
                            if (taskList != null && taskList.Count > 0)
                            {
                                // Qualifies task columns with the first data table's name, as on
                                // the create path.
                                string dt = boDtList.FirstOrDefault().DtName;

                                foreach (var tmptask in taskList)
                                {
                                    dataView = dataView + dt + ".TID" + tmptask.TId + "='" + GetFormulaByFlowId(tmptask) + "',";
                                }

                                var continuationTable = tableList.FirstOrDefault(x => x.ObjId == biTable.ObjId && x.BuiltIn == 3);

                                //根据boid得到biTable
                                if (continuationTable == null)
                                {
                                    biTable.DataView = dataView.TrimEnd(',') + " FROM " + joinExpr;
                                    biTable.TableName = biTable.TableName + "[" + LangHelper.GetString("remain_extend")/*"续表"*/;
                                    biTable.BuiltIn = 3;

                                    var tableId = Add(biTable);

                                    // Data fields come first, numbered 1..n, without Rename.
                                    for (int i = 0; i < tmpfldList.Count; i++)
                                    {
                                        ES_BITableFieldBLL.Add(
                                    new ES_BITableFieldModel()
                                    {
                                        FldId = tmpfldList[i].FldId,
                                        TableId = tableId,
                                        OrderNum = (i + 1)
                                    });
                                    }

                                    // Task columns continue the numbering after the data fields.
                                    int tmpIndex = tmpfldList.Count + 1;
                                    foreach (var task in taskList)
                                    {
                                        ES_BITableFieldBLL.Add(
                                         new ES_BITableFieldModel()
                                         {
                                             FldId = 0,
                                             TableId = tableId,
                                             OrderNum = tmpIndex++,
                                             CalFormula = "'" + dt + ".TID" + task.TId + "='+CDbl(" + GetFormulaByFlowId(task) + ").ToString()",
                                             Rename = GetFormulaByFlowId(task)
                                         });
                                    }
                                }
                                else
                                {
                                    // The stored continuation gets the rebuilt task query.
                                    continuationTable.DataView = dataView.TrimEnd(',') + " FROM " + joinExpr;
                                    Update(continuationTable);
                                    // Data fields of the continuation are matched by TableFldCode.
                                    // Only OrderNum is refreshed.
                                    for (int i = 0; i < tmpfldList.Count; i++)
                                    {
                                        var continuationFld = continuationTable.FieldList.FirstOrDefault(
                                            x => x.TableFldCode == tmpfldList[i].TableFldCode);

                                        if (continuationFld == null)
                                        {
                                            ES_BITableFieldBLL.Add(
                                        new ES_BITableFieldModel()
                                        {
                                            FldId = tmpfldList[i].FldId,
                                            TableId = continuationTable.TableId,
                                            OrderNum = (i + 1)
                                        });
                                        }
                                        else
                                        {
                                            continuationFld.OrderNum = (i + 1);

                                            ES_BITableFieldBLL.Update(
                                                continuationFld);
                                        }
                                    }

                                    // Every task, whether matched or not, takes the next number,
                                    // so the order follows taskList.
                                    int tmpIndex = tmpfldList.Count + 1;
                                    foreach (var task in taskList)
                                    {
                                        // A task column is matched by TableFldCode equal to the
                                        // task id as text. For example, TId 7 matches "7".
                                        var continuationFld = continuationTable.FieldList.FirstOrDefault(
                                            x => x.TableFldCode == task.TId.ToString());

                                        if (continuationFld == null)
                                        {
                                            ES_BITableFieldBLL.Add(
                                             new ES_BITableFieldModel()
                                             {
                                                 FldId = 0,
                                                 TableId = continuationTable.TableId,
                                                 OrderNum = tmpIndex++,
                                                 CalFormula = "'" + dt + ".TID" + task.TId + "='+CDbl(" + GetFormulaByFlowId(task) + ").ToString()",
                                                 Rename = GetFormulaByFlowId(task)
                                             });
                                        }
                                        else
                                        {
                                            // An existing task column gets its position and
                                            // displayed name refreshed. Its CalFormula is not
                                            // rewritten.
                                            continuationFld.OrderNum = tmpIndex++;
                                            continuationFld.Rename = GetFormulaByFlowId(task);

                                            ES_BITableFieldBLL.Update(
                                                continuationFld);
                                        }
                                    }
                                }
                            }

                        }
                        //2.6如果该bobject是标准化表
                    }
                    else if (bo.ObjType == 2)
                    {
                        // For an existing standard-fill object, the query is rebuilt the same way
                        // as on the create path.
                        ES_FillStdModel std = ES_FillStdBLL.Get(bo.ObjId);

                        if (std != null)
                        {
                            if (std.Expr.Contains("<ITEMVIEW"))
                            {
                                // The object's data table is looked up by the definition's DtId to
                                // name it in the query.
                                var dtName = ES_DataTableBLL.GetList().FirstOrDefault(x => x.DtId == std.DtId).DtName;
                                biTable.DataView = dataView + ES_DataFieldBLL.GetFieldStr(std.StdId, dtName) + " FROM " + dtName + " WHERE ";
                            }
                            else
                            {
                                // External resources are not resolved while the expression is
                                // parsed, as on the create path.
                                XmlDocument xmldoc = new XmlDocument();
                                xmldoc.XmlResolver = null;
                                xmldoc.LoadXml(std.Expr);
                                var root = xmldoc.DocumentElement;
                                // Only a link_table root, compared in lower case, replaces the
                                // query.
                                if (root.Name.ToLower() == "link_table")
                                    biTable.DataView = root.GetAttribute("expr");
                            }
                            biTable.DtId = std.DtId;
                        }
                        // Written even when std is null. The kind, class and name set above are
                        // still saved.
                        Update(biTable);

                        // Fields are matched by code against the stored field list. Both added and
                        // matched fields take the next number, so the order follows GetFieldList.
                        var k = 1;
                        if (std != null)
                        foreach (var fld in ES_DataFieldBLL.GetFieldList(std.StdId))
                        {
                            // Here the data field's FldCode is compared with TableFldCode.
                            var fieldModel = biTable.FieldList.FirstOrDefault(
                                x => x.TableFldCode == fld.FldCode);

                            if (fieldModel == null)
                            {
                                ES_BITableFieldBLL.Add(
                                new ES_BITableFieldModel()
                                {
                                    FldId = fld.FldId,
                                    TableId = biTable.TableId,
                                    OrderNum = (k++)
                                });
                            }
                            else
                            {
                                // A matched field only has its position refreshed.
                                fieldModel.OrderNum = (k++);
                                ES_BITableFieldBLL.Update(
                                    fieldModel);
                            }


                        }
                    }
                }
            }

            //将视图更新到presentationtable表中
            var views = ES_DataTableBLL.GetList(new ES_DataTableModel() { IsView = 1, DsId = 0 });
            // Covers views with DsId 0. Views already reached through a business object were added
            // to tableList and take the update branch.
            foreach (var view in views)
            {
                // Looked up by DtId in tableList. Tables created in this loop are not added to
                // that list.
                var table = tableList.FirstOrDefault(x => x.DtId == view.DtId);

                if (table == null)
                {
                    var fieldStr = ES_DataFieldBLL.GetFieldStr(view);

                    table = new ES_BITableModel();
                    // Created as kind 11, like a per-table entry for a view, under the fixed
                    // ClassId given on the next line.
                    table.BuiltIn = 11;
                    table.ClassId = 1000000;
                    table.CreateUser = user.UserName;
                    table.CreateUserId = user.UserId;
                    table.DataView = "SELECT " + DBWrapper.Top + fieldStr + "\nFROM " + view.DtName + " WHERE " + "";//后面拼接
                    table.DtId = view.DtId;
                    table.ObjId = 0;
                    table.TableName = view.DtName;
                    // The returned id is used only for this view's field rows.
                    var pTableId = Add(table); //得到表头

                    var fldList = ES_DataFieldBLL.GetFieldList(view);

                    // Fields are numbered 1, 2, 3 and so on in GetFieldList order.
                    int k = 1;
                    foreach (var fld in fldList)
                    {
                        ES_BITableFieldBLL.Add(
                        new ES_BITableFieldModel()
                        {
                            FldId = fld.FldId,
                            TableId = pTableId,
                            OrderNum = (k++)
                        });

                    }
                }
                else
                {
                    var fieldStr = ES_DataFieldBLL.GetFieldStr(view);

                    // An existing view entry keeps its BuiltIn value. Its class, creator, query
                    // and name are overwritten.
                    table.ClassId = 1000000;
                    table.CreateUser = user.UserName;
                    table.CreateUserId = user.UserId;
                    table.DataView = "SELECT " + DBWrapper.Top + fieldStr + "\nFROM " + view.DtName + " WHERE " + "";//后面拼接
                    table.DtId = view.DtId;
                    table.ObjId = 0;
                    table.TableName = view.DtName;

                    // Written before its fields are matched below.
                    Update(table);

                    var fldList = ES_DataFieldBLL.GetFieldList(view);

                    int k = 1;
                    // Fields are matched on FldCode. Both branches take the next number, so the
                    // order follows GetFieldList.
                    foreach (var fld in fldList)
                    {
                        var fieldModel = table.FieldList.FirstOrDefault(
                                x => x.TableFldCode == fld.FldCode);

                        if (fieldModel == null)
                        {
                            ES_BITableFieldBLL.Add(
                            new ES_BITableFieldModel()
                            {
                                FldId = fld.FldId,
                                TableId = table.TableId,
                                OrderNum = (k++)
                            });
                        }
                        else
                        {
                            // A matched field only has its position refreshed.
                            fieldModel.OrderNum = (k++);

                            ES_BITableFieldBLL.Update(
                                fieldModel);
                        }


                    }
                }
            }


            // 处理原始表
            SyncDsTable(tableList, user);


            // Closes the bracket opened by SyncInit after all field rows have been written.
            ES_BITableFieldBLL.SyncEnd();
        }



    }
}
