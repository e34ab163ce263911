/*
 * Business-layer operations on table logic records, each linking a source BI table to a
 * destination BI table through pairs of fields. The basic create, update, delete and read methods
 * pass straight through to the DAL with the database name from ES_ApplicationBLL.GetDBName(), and
 * Get also attaches the stored field pairs. GetLogicList returns the stored logic for a table;
 * when there is none, it first builds candidates from standard fill sources and rules, saves them,
 * and then fills in the display names of the field pairs. GetWaitLogicFld proposes field pairs
 * between two tables from standard return fields, join-condition XML and filter conditions, and
 * stops as soon as a pair touches a primary key. GetListByReNode and GetListByTableId collect
 * stored logic, keeping one record per destination table.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Model;
using System.Xml;
using MiviBex.Common;
using System.Runtime.CompilerServices;

namespace MiviBex.BLL
{
    public partial class ES_BITableLogicBLL
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Add(ES_BITableLogicModel model)
        {
            // Inserts the model into the current application database; the result is whatever the
            // DAL returns.
            return MiviBex.DAL.ES_BITableLogicDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Update(ES_BITableLogicModel model)
        {
            return MiviBex.DAL.ES_BITableLogicDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Delete(int id)
        {
            return MiviBex.DAL.ES_BITableLogicDAL.Delete(id, ES_ApplicationBLL.GetDBName());
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int DeleteALL()
        {
            return MiviBex.DAL.ES_BITableLogicDAL.DeleteALL(ES_ApplicationBLL.GetDBName());
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int DeleteByTableId(int TableId)
        {
            // Removes every logic record whose TableId matches, in one DAL call.
            return MiviBex.DAL.ES_BITableLogicDAL.DeleteByTableId(TableId, ES_ApplicationBLL.GetDBName());
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BITableLogicModel Get(ES_BITableLogicModel model)
        {
            // The DAL uses the model's filled properties as lookup criteria and may return null.
            ES_BITableLogicModel biLogic= MiviBex.DAL.ES_BITableLogicDAL.Get(model, ES_ApplicationBLL.GetDBName());
            if (biLogic != null)
            {
                // Field pairs are attached only when a record was found, so a null result passes
                // through unchanged.
                biLogic.FldList = ES_BITableLogicFldBLL.GetList(new ES_BITableLogicFldModel() { LogicId=biLogic.LogicId });
            }
            return biLogic;
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BITableLogicModel> GetList(ES_BITableLogicModel model)
        {
            // This method does not attach field pairs itself, unlike Get.
            return MiviBex.DAL.ES_BITableLogicDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BITableLogicModel> GetLogicList(ES_BITableModel biTable)
        {
            // Ordered by LogicId so that stored records come back in id order.
            List<ES_BITableLogicModel> lstLogic = GetList(new ES_BITableLogicModel() { TableId = biTable.TableId }).OrderBy(b=>b.LogicId).ToList();
            // All BI tables are loaded once so that data table ids can be mapped to BI tables
            // without a lookup per entry.
            List<ES_BITableModel> lstTable = ES_BITableBLL.GetList();
            // Candidates are generated and saved only when the table has no stored logic at all,
            // so after the first save this branch no longer runs for that table.
            if (lstLogic.Count == 0)
            {
                //标准填充源表
                List<ES_FillStdModel> lstStdFill = ES_FillStdBLL.GetListByObjId(biTable.ObjId);
                // Standard fill entries with a DtId of zero or less have no data table and are
                // skipped.
                var q = from std in lstStdFill where std.DtId > 0 select std;
                foreach (var std in q)
                {
                    ES_BITableModel table = lstTable.FirstOrDefault(o => o.DtId == std.DtId);
                    // A destination is added only if no candidate already uses that table on
                    // either side. For example, two fill entries with the same DtId yield a single
                    // link.
                    if (table != null && lstLogic.FirstOrDefault(o=>o.SrcTableId==table.TableId||o.DesTableId==table.TableId)==null)
                        lstLogic.Add(new ES_BITableLogicModel() { TableId = biTable.TableId, SrcTableId = biTable.TableId, SrcTableName=biTable.TableName, DesTableId = table.TableId, DesTableName = table.TableName });
                }

                //派生
                List<ES_RulesModel> lstRules = ES_RulesBLL.GetListByObjId(biTable.ObjId);
                foreach (ES_RulesModel rules in lstRules)
                {
                    // The rule's SDts value is looked up as a data table name, and only the first
                    // match is used.
                    List<ES_DataTableModel> sdts = ES_DataTableBLL.GetList(new ES_DataTableModel() { DtName = rules.SDts });
                    if (sdts != null && sdts.Count > 0)
                    {
                        ES_BITableModel table = lstTable.FirstOrDefault(o => o.DtId == sdts[0].DtId);
                        if (table != null && lstLogic.FirstOrDefault(o => o.SrcTableId == table.TableId || o.DesTableId == table.TableId) == null)
                            lstLogic.Add(new ES_BITableLogicModel() { TableId = biTable.TableId, SrcTableId = biTable.TableId, SrcTableName = biTable.TableName, DesTableId = table.TableId, DesTableName = table.TableName });
                    }
                }

                // Every generated candidate is persisted; the value returned by Add is not used
                // here.
                foreach (ES_BITableLogicModel logic in lstLogic)
                {
                    Add(logic);
                }
            }
            //fill fldname
            foreach (ES_BITableLogicModel logic in lstLogic)
            {
                // The destination table is loaded by id on each pass so that its FieldList is
                // available for name lookup.
                ES_BITableModel table = ES_BITableBLL.Get(new ES_BITableModel()
                {
                    TableId = logic.DesTableId
                });
                foreach (ES_BITableLogicFldModel lf in logic.FldList)
                {
                    // Source fields are matched in biTable's field list and destination fields in
                    // the destination table's list, both by TableFldId.
                    ES_BITableFieldModel fldSrc = biTable.FieldList.FirstOrDefault((o) => o.TableFldId == lf.SrcTableFldId);
                    ES_BITableFieldModel fldDesc = table.FieldList.FirstOrDefault((o) => o.TableFldId == lf.DesTableFldId);
                    if (fldDesc != null && fldSrc != null)
                    {
                        // The display name is Rename when it has non-whitespace text, otherwise
                        // the data field's FldName; for example, a blank Rename and an FldName of
                        // "Code" give "Code". Names are set only when both fields are found.
                        lf.SrcTableFldName = string.IsNullOrWhiteSpace(fldSrc.Rename) ? fldSrc.DataField.FldName : fldSrc.Rename;
                        lf.DesTableFldName = string.IsNullOrWhiteSpace(fldDesc.Rename) ? fldDesc.DataField.FldName : fldDesc.Rename;
                    }
                }
            }
            return lstLogic;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BITableLogicModel GetWaitLogicFld(ES_BITableModel srcTable, ES_BITableModel desTable)
        {
            // If desTable is null, this empty model is returned as is.
            ES_BITableLogicModel logic = new ES_BITableLogicModel();
            if (desTable != null)
            {
                // An existing stored logic (with its pairs, through Get) is extended; otherwise a
                // new one with an empty FldList is started. New pairs take this model's LogicId.
                logic = Get(new ES_BITableLogicModel() { TableId=srcTable.TableId, SrcTableId = srcTable.TableId, DesTableId = desTable.TableId })
                    ?? new ES_BITableLogicModel() { TableId = srcTable.TableId, SrcTableId = srcTable.TableId, DesTableId = desTable.TableId, FldList = new List<ES_BITableLogicFldModel>() };
                // For BuiltIn values other than 1 or 3, nothing below runs and the logic is
                // returned as loaded.
                List<ES_BITableModel> lstTable = ES_BITableBLL.GetList();

                //标准
                if (srcTable.BuiltIn == 1 || srcTable.BuiltIn == 3)
                {
                    var q = from std in ES_RtfStdBLL.GetListByObjId(srcTable.ObjId) where std.StdId > 0 select std;
                    List<ES_RtfsModel> lstRtfs = ES_RtfsBLL.GetListByObjId(srcTable.ObjId);
                    // Standard fields are limited to those on the destination table's data table,
                    // and DistinctBy keeps the first entry per FldId.
                    var q2 = from f in ES_StdFldBLL.GetListByObjId(srcTable.ObjId) where f.DtId == desTable.DtId select f;
                    IEnumerable<ES_StdFldModel> srcStds = q2.DistinctBy(b=>b.FldId);

                    foreach (var rtf in q)
                    {
                        // Each standard entry is paired with its rtfs record by RtfId and is
                        // skipped when there is none.
                        ES_RtfsModel rtfs = lstRtfs.FirstOrDefault((o) => o.RtfId == rtf.RtfId);
                        if (rtfs != null)
                        {
                            foreach (ES_StdFldModel std in srcStds.Where((o) => o.StdId == rtf.StdId))
                            {
                                // A non-empty ListFill holds several comma-separated items, and
                                // each item is handled as its own pair.
                                if (!string.IsNullOrWhiteSpace(rtf.ListFill))
                                {
                                    //多值
                                    foreach (string ret in rtf.ListFill.Split(','))
                                    {
                                        // From the following lookups, arrRet[0] is read as a
                                        // destination FldId and arrRet[1] as an RtfId.
                                        string[] arrRet = ret.Split(new string[] { ZhCN("0JpP1cPE0KLL1ZrT0w==") }, StringSplitOptions.RemoveEmptyEntries);

                                        // The rtfs variable is reassigned here, so later
                                        // iterations of the enclosing std loop see this value.
                                        rtfs = lstRtfs.FirstOrDefault((o) => o.RtfId == ConvertHelper.ToInt32(arrRet[1]));
                                        ES_BITableFieldModel stdRet = desTable.FieldList.FirstOrDefault(o => o.FldId == ConvertHelper.ToInt32(arrRet[0]));
                                        if (rtfs == null || stdRet == null)
                                            continue;
                                        ES_BITableFieldModel srcFld = srcTable.FieldList.FirstOrDefault((o) => o.FldId == rtfs.FldId);
                                        ES_BITableFieldModel desFld = desTable.FieldList.FirstOrDefault((o) => o.FldId == stdRet.FldId);
                                        // A pair already present with the same source and
                                        // destination TableFldId is not added again.
                                        if (srcFld != null && desFld != null && logic.FldList.FirstOrDefault((o) => o.SrcTableFldId == srcFld.TableFldId && o.DesTableFldId == desFld.TableFldId) == null)
                                        {
                                            ES_BITableLogicFldModel lf = new ES_BITableLogicFldModel()
                                            {
                                                LogicId = logic.LogicId,
                                                SrcTableFldId = srcFld.TableFldId,
                                                SrcTableFldName = std.DispName,
                                                DesTableFldId = desFld.TableFldId,
                                                DesTableFldName = std.DispName
                                            };
                                            // A pair where either side is a primary key replaces
                                            // all pairs collected so far and ends the method. For
                                            // example, if pairs A and B exist and pair C involves
                                            // a key, the result holds only C.
                                            if (srcFld.DataField.IfPk == 1 || desFld.DataField.IfPk == 1)
                                            {
                                                logic.FldList.Clear();
                                                logic.FldList.Add(lf);
                                                return logic;
                                            }
                                            logic.FldList.Add(lf);
                                        }

                                    }
                                }
                                else
                                {
                                    // In the single-value case, the source is the rtfs field and
                                    // the destination is the standard field itself, unless a
                                    // return field overrides it.
                                    ES_BITableFieldModel srcFld = srcTable.FieldList.FirstOrDefault((o) => o.FldId == rtfs.FldId);
                                    ES_BITableFieldModel desFld = desTable.FieldList.FirstOrDefault((o) => o.FldId == std.FldId);
                                    // This is the first standard field with a non-zero IsReturn
                                    // among all of srcStds, not only those of the current
                                    // standard.
                                    ES_StdFldModel stdRet = srcStds.FirstOrDefault((o) => o.IsReturn != 0);
                                    if (stdRet != null)
                                        desFld = desTable.FieldList.FirstOrDefault((o) => o.FldId == stdRet.FldId);

                                    // Both outcomes break out of the std loop, so each standard
                                    // entry tries only its first standard field.
                                    if (srcFld == null || desFld == null || logic.FldList.FirstOrDefault((o) => o.SrcTableFldId == srcFld.TableFldId && o.DesTableFldId == desFld.TableFldId) != null)
                                        break;
                                    else
                                    {
                                        ES_BITableLogicFldModel lf = new ES_BITableLogicFldModel()
                                        {
                                            LogicId = logic.LogicId,
                                            SrcTableFldId = srcFld.TableFldId,
                                            SrcTableFldName = std.DispName,
                                            DesTableFldId = desFld.TableFldId,
                                            DesTableFldName = std.DispName
                                        };
                                        if (srcFld.DataField.IfPk == 1 || desFld.DataField.IfPk == 1)
                                        {
                                            logic.FldList.Clear();
                                            logic.FldList.Add(lf);
                                            return logic;
                                        }
                                        logic.FldList.Add(lf);
                                        // This exits after one pair is added, in line with the
                                        // break above.
                                        break;
                                    }

                                }
                            }
                        }
                    }

                    // Rules are matched by substring: SDts contains the destination name, or
                    // DtName contains it and a join condition is present.
                    var qRules = from r in ES_RulesBLL.GetListByObjId(srcTable.ObjId) where r.SDts.Contains(desTable.TableName) || (r.DtName.Contains(desTable.TableName) && !string.IsNullOrWhiteSpace(r.JoinCond)) select r;
                    foreach (var r in qRules)
                    {
                        if (!string.IsNullOrWhiteSpace(r.JoinCond))
                        {
                            //派生关系中的连接关系
                            XmlDocument xmlDoc = new XmlDocument();
                            // With no resolver, LoadXml does not fetch external entities or DTDs.
                            xmlDoc.XmlResolver = null;
                            xmlDoc.LoadXml(r.JoinCond);
                            XmlElement root = xmlDoc.DocumentElement;
                            // Only a root element whose lowercased name equals the expected name
                            // is read; other XML is ignored.
                            if (root.Name.ToLower() == ZhCN("1IuAxoOBxJaio+OE4JOa"))
                            {
                                foreach (XmlNode xn in root.ChildNodes)
                                {
                                    string srcFldName = "";
                                    string desFldName = "";
                                    // Which pair of attributes gives the source and destination
                                    // depends on whether one attribute's value contains the source
                                    // table name. Each value is "table.field", and the part after
                                    // the first '.' is taken, so "T1.Code" gives "Code".
                                    if (xn.Attributes[ZhCN("1rO04qWCxZPCpd+Gx4OK1sGe")].Value.Contains(srcTable.TableName))
                                    {
                                        srcFldName = xn.Attributes[ZhCN("16r9xd7H1ZudnuKi3rqd1KCU")].Value.Split('.')[1];
                                        desFldName = xn.Attributes[ZhCN("1pbW3a7ExIaioqKih6+BpbGb")].Value.Split('.')[1];
                                    }
                                    else
                                    {
                                        srcFldName = xn.Attributes[ZhCN("1ouk2qSBwpzMlOWz")].Value.Split('.')[1];
                                        desFldName = xn.Attributes[ZhCN("17DO1Kyf1+empO257/ql8g==")].Value.Split('.')[1];
                                    }
                                    // A field matches by its Rename or by its underlying data
                                    // field name.
                                    ES_BITableFieldModel srcFld = srcTable.FieldList.FirstOrDefault((o) => o.Rename == srcFldName || o.DataField.FldName == srcFldName);
                                    ES_BITableFieldModel desFld = desTable.FieldList.FirstOrDefault((o) => o.Rename == desFldName || o.DataField.FldName == desFldName);
                                    if (srcFld != null && desFld != null && logic.FldList.FirstOrDefault((o) => o.SrcTableFldId == srcFld.TableFldId && o.DesTableFldId == desFld.TableFldId) == null)
                                    {
                                        ES_BITableLogicFldModel lf = new ES_BITableLogicFldModel()
                                        {
                                            LogicId = logic.LogicId,
                                            SrcTableFldId = srcFld.TableFldId,
                                            SrcTableFldName = srcFldName,
                                            DesTableFldId = desFld.TableFldId,
                                            DesTableFldName = desFldName
                                        };
                                        // The same primary-key rule applies: this pair alone is
                                        // returned.
                                        if (srcFld.DataField.IfPk == 1 || desFld.DataField.IfPk == 1)
                                        {
                                            logic.FldList.Clear();
                                            logic.FldList.Add(lf);
                                            return logic;
                                        }
                                        logic.FldList.Add(lf);
                                    }
                                }
                            }
                        }

                        // Filter conditions are read for every matched rule, whether or not it has
                        // a join condition. The <% and %> markers are removed before the text is
                        // split on the two localized separators.
                        string cond = r.FilterCond.Replace("<%", "").Replace("%>", "");
                        string[] arrCond = cond.Split(new string[] { LangHelper.GetString(ZhCN("15Tu3sLH1IedyNzG")), LangHelper.GetString(ZhCN("15KO16o="))  }, StringSplitOptions.RemoveEmptyEntries);
                        // Only parts containing the first token and not the second are treated as
                        // field comparisons.
                        foreach (string item in arrCond.Where((b)=>b.Contains(ZhCN("1KCc2rO4")) && !b.Contains(ZhCN("1YHQtdeD"))))
                        {
                            // Each part is split into a left and a right expression.
                            string[] arrT = item.Split(new string[] { ZhCN("1Y6b0NmA") }, StringSplitOptions.RemoveEmptyEntries);
                            string[] srcT; string[] desT;
                            string srcE = arrT[0].Trim();
                            string desE = arrT[1].Trim();
                            // The expressions are oriented so that the source side is the one
                            // naming the source table. For example, a left "Dest.Id" and right
                            // "Src.DestId" with source table "Src" give srcT ["Src","DestId"] and
                            // desT ["Dest","Id"].
                            if (srcE.Contains(srcTable.TableName))
                            {
                                srcT = srcE.Split('.');
                                desT = desE.Split('.');
                            }
                            else
                            {
                                srcT = desE.Split('.');
                                desT = srcE.Split('.');
                            }
                            // Both table prefixes must contain the expected table names (substring
                            // match) before the fields are resolved.
                            if (srcT[0].Contains(srcTable.TableName) && desT[0].Contains(desTable.TableName))
                            {
                                ES_BITableFieldModel srcFld = srcTable.FieldList.FirstOrDefault((o) => o.Rename == srcT[1] || o.DataField.FldName == srcT[1]);
                                ES_BITableFieldModel desFld = desTable.FieldList.FirstOrDefault((o) => o.Rename == desT[1] || o.DataField.FldName == desT[1]);
                                if (srcFld != null && desFld != null && logic.FldList.FirstOrDefault((o) => o.SrcTableFldId == srcFld.TableFldId && o.DesTableFldId == desFld.TableFldId) == null)
                                {
                                    ES_BITableLogicFldModel lf = new ES_BITableLogicFldModel()
                                    {
                                        LogicId = logic.LogicId,
                                        SrcTableFldId = srcFld.TableFldId,
                                        SrcTableFldName = srcT[1],
                                        DesTableFldId = desFld.TableFldId,
                                        DesTableFldName = desT[1]
                                    };
                                    // The same primary-key rule applies.
                                    if (srcFld.DataField.IfPk == 1 || desFld.DataField.IfPk == 1)
                                    {
                                        logic.FldList.Clear();
                                        logic.FldList.Add(lf);
                                        return logic;
                                    }
                                    logic.FldList.Add(lf);
                                }
                            }
                        }
                    }
                }
            }
            // This returns the loaded or new logic with any non-key pairs appended.
            return logic;
        }
        
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BITableLogicModel> GetListByReNode(int tableId)
        {
            List<ES_BITableLogicModel> lstLogic = new List<ES_BITableLogicModel>();
            // The node rows for the table give the node tables whose logic is collected.
            List<ES_BITableReNodeModel> lstReNode = ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel() { TableId = tableId });
            // Duplicate node rows for the same NodeTableId are collapsed, keeping the first.
            var q = lstReNode.DistinctBy(b=>b.NodeTableId);
            foreach (ES_BITableReNodeModel model in q)
            {
                //内节点
                List<ES_BITableLogicModel> lstBtLogic = GetList(new ES_BITableLogicModel() { TableId = model.NodeTableId });
                foreach (ES_BITableLogicModel logic in lstBtLogic)
                {
                    // The first logic found for a destination table wins, across all node tables
                    // in node order.
                    if (lstLogic.FirstOrDefault(o=>o.DesTableId== logic.DesTableId) == null)
                    {
                        // A logic is kept only when ES_BITableLogicFldBLL.Get returns a field
                        // record for its LogicId.
                        if (ES_BITableLogicFldBLL.Get(new ES_BITableLogicFldModel() { LogicId = logic.LogicId }) != null)
                            lstLogic.Add(logic);
                    }
                }
            }
            // Returned records come from GetList and carry no attached FldList from this method.
            return lstLogic;
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BITableLogicModel> GetListByTableId(int tableId)
        {
            // This is the same filtering as GetListByReNode, applied to the table's own logic
            // only.
            List<ES_BITableLogicModel> lstLogic = new List<ES_BITableLogicModel>();
            //内节点
            List<ES_BITableLogicModel> lstBtLogic = GetList(new ES_BITableLogicModel() { TableId = tableId });
            foreach (ES_BITableLogicModel logic in lstBtLogic)
            {
                // Only the first logic per destination table is kept.
                if (lstLogic.FirstOrDefault(o => o.DesTableId == logic.DesTableId) == null)
                {
                    // A logic without a field record for its LogicId is dropped.
                    if (ES_BITableLogicFldBLL.Get(new ES_BITableLogicFldModel() { LogicId = logic.LogicId }) != null)
                        lstLogic.Add(logic);
                }
            }
            return lstLogic;
        }
    }
}
