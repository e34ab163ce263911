/*
 * Serves standard-field lookups and data-field access. Get_BIStdFld returns a standard's child
 * entries if it has any. Otherwise it loads the standard's fields and builds a per-field
 * dictionary from a second query, into which DM_SignatureBLL has injected data. It skips signature
 * fields, and for each remaining field it joins that field's mapping ids and values and rewrites
 * its ES_BITableReField record. It then returns the fields as JSON. The other methods forward to
 * ES_DataFieldDAL with the application database name, and field lists come back sorted by FldNo.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;
using Newtonsoft.Json.Linq;
using ESCore3;
using System.Data;
using Newtonsoft.Json;

namespace MiviBex.BLL
{
    public class ES_DataFieldBLL
    {
        #region 查看标准字段
        /// <summary>
        /// 查看标准字段
        /// </summary>
        public static String Get_BIStdFld(string Std_Cd)
        {
            //先看是否有子类
            List<ES_FillStdModel> listStdChild = CDAL.QueryBy<ES_FillStdModel>(
                CSql_SERIA.Std_get_sel_byparid, Std_Cd.ToString()).ToList();
            // A standard with child entries returns early with a hand-built string that wraps the
            // serialized children, and none of the mapping below runs.
            if (listStdChild.Count > 0)
            {
                return "{ showChild : 1, listStd : " + JsonConvert.SerializeObject(listStdChild) + " }";
            }

            // Loaded once and reused: it feeds the data injection and also the per-field signature
            // check in the loop below.
            List<ES_RtfStdModel> listRtfStdOfStd = DM_SignatureBLL.Instance().GetRtfStdOfStd(Std_Cd);

            //根据条件查出结果        
            QueryResult l = CDAL.QueryBy_p<ES_StdFldModel>(
                CSql_SERIA.StdFld_get_sel_bystd, Std_Cd);

            //做一个标准化字典表, 注意，签名的标准化字典表不需要
            DataSet dsStdFld = CDAL.ExecuteQuery(
                CSql_SERIA.StdFld_get_sel_fromstd.Replace("{Std_Cd}", SqlText(Std_Cd)));

            //注入加载
            DM_SignatureBLL.Instance().LoadStdInjectData(dsStdFld, listRtfStdOfStd);

            // Maps each Std_Fld_ID to that row's columns as strings, so each field in the loop can
            // read its Std_Map_Name by id.
            Dictionary<int, Dictionary<string, string>> dict1 = new Dictionary<int, Dictionary<string, string>>();

            if (dsStdFld.Tables.Count > 0)
            {
                foreach (DataRow dr in dsStdFld.Tables[0].Rows)
                {
                    Dictionary<string, string> dict = new Dictionary<string, string>();
                    foreach (DataColumn dc in dsStdFld.Tables[0].Columns)
                    {
                        dict[dc.ColumnName] = dr[dc].ToString();
                    }

                    // Add throws ArgumentException if two rows share a Std_Fld_ID, and Int32.Parse
                    // throws if the value is not an integer.
                    dict1.Add(Int32.Parse(dr["Std_Fld_ID"].ToString()), dict);
                }

            }

            //做标准化
            foreach (ES_StdFldModel stdFld in l.Rows)
            {
                //
                // 先检查当前标准字段是不是签名标准字段
                //
                if (DM_SignatureBLL.Instance().StdFldIsRtfStdFld(stdFld, listRtfStdOfStd))
                {
                    // Signature fields keep their values as loaded and write no mapping record.
                    continue;
                }

                //
                // 不是签名标准字段的话，进行标准映射
                //
                if (dict1.ContainsKey(stdFld.Std_Fld_ID))
                {
                    Dictionary<string, string> dict2 = dict1[stdFld.Std_Fld_ID];
                    // The dictionary indexer throws KeyNotFoundException if the second query
                    // returned no Std_Map_Name column.
                    stdFld.Std_Map_Name = dict2["Std_Map_Name"];

                    //标准化映射表
                    List<ES_FillStdModel> listMap = CDAL.QueryBy<ES_FillStdModel>(CSql_SERIA.Std_get_sel_mapfld, stdFld.Std_Fld_ID.ToString());
                    // Joins the mapping rows into comma-separated lists: ids 3 and 5 with values A
                    // and B give Std_Map_ID "3,5" and Std_Map_Val "A,B". With no rows, both
                    // properties keep the values they had before.
                    int i = 0;
                    foreach (ES_FillStdModel fillStd in listMap)
                    {
                        if (i == 0)
                        {
                            stdFld.Std_Map_ID = fillStd.Std_ID;
                            stdFld.Std_Map_Val = fillStd.Std_Val;
                        }
                        else
                        {
                            stdFld.Std_Map_ID += "," + fillStd.Std_ID;
                            stdFld.Std_Map_Val += "," + fillStd.Std_Val;
                        }
                        i++;
                    }

                    //保存映射记录
                    string sql = "";
                    // Finds the first dataset row whose Fld_Code matches this field, deletes that
                    // row's old derived record, and builds an insert; the break stops the search
                    // after that row.
                    if (dsStdFld != null && dsStdFld.Tables.Count > 0 && dsStdFld.Tables[0].Rows.Count > 0)
                    {
                        foreach (DataRow dr in dsStdFld.Tables[0].Rows)
                        {
                            if (dr["Fld_Code"].ToString() == stdFld.Fld_Code)
                            {
                                sql += @"delete from ES_BITableReField where Field_ID = {0} and TbID_Origin = ~1 and Fld_Code_Origin = '{1}';";
                                // sql starts empty for each field and the break ends the search,
                                // so string.Format fills only this single delete statement.
                                sql = string.Format(sql, dr["Field_ID"], SqlText(stdFld.Fld_Code));
                                if (CDAL.ExecuteSql(sql))
                                {
                                    // Reads any record still left for the field after the delete.
                                    // If one exists, its origin table and origin code carry into
                                    // the insert; otherwise the current Fld_Code and the literal
                                    // ~1 are used.
                                    List<ES_BITableReFieldModel> listRe = CDAL.QueryBy<ES_BITableReFieldModel>(@"
                                    select * from ES_BITableReField where Field_ID = ~1"
                                    , dr["Field_ID"].ToString());

                                    string Fld_Code_Origin = listRe.Count == 0 ? stdFld.Fld_Code : listRe[0].Fld_Code_Origin;
                                    string _TbID_Origin = listRe.Count == 0 ? "~1" : listRe[0].TbID_Origin.ToString();

                                    sql = @"insert into ES_BITableReField(Field_ID,Dsc_En,Dsc_Cn,DTName,TbID_Origin,Fld_Code_Origin,Fld_Code_Derived,Fld_Derived_Mode,Fld_Expression,Tb_State)
                                                    values({0},'{1}','{2}','{3}',{11},'{12}','{4}',9,'{5}',{6});";
                                    // Writes Fld_Derived_Mode 9, Tb_State 1 and an expression
                                    // naming the standard field; for example, Std_Fld_ID 42 gives
                                    // Map(~42).
                                    sql = string.Format(sql
                                        , dr["Field_ID"]
                                        , SqlText(Convert.ToString(dr["Dsc_En"]))
                                        , SqlText(Convert.ToString(dr["Dsc_Cn"]))
                                        , SqlText(Convert.ToString(dr["DTName"]))
                                        , SqlText(stdFld.Fld_Code)
                                        , "Map(~" + stdFld.Std_Fld_ID + ")"
                                        , 1
                                        , stdFld.Std_ID
                                        , stdFld.Std_Val
                                        , stdFld.Std_Map_ID
                                        , stdFld.Std_Map_Val
                                        , _TbID_Origin
                                        , SqlText(Fld_Code_Origin)
                                    );
                                }
                                break;
                            }
                        }
                    }
                    // Runs whatever sql holds: the insert when the delete succeeded, the same
                    // delete text again when it failed, and an empty string when no row matched.
                    CDAL.ExecuteSql(sql);

                }
            }
            // Serializes the whole QueryResult, so the Std_Map_* values set on its rows above
            // appear in the output.
            return JsonConvert.SerializeObject(l);
        }

        private static string SqlText(string value)
        {
            // Doubles single quotes for use inside SQL string literals and turns null into an
            // empty string; it adds no surrounding quotes.
            return (value ?? "").Replace("'", "''");
        }
        #endregion

        // The fields of a registered data table (ES_DataField) and the select list of a table's fields, as 039's
        // classes and the site call them.
        public static int Add(ES_DataFieldModel model)
        {
            return ES_DataFieldDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        public static int DeleteByDtId(int dtId)
        {
            return ES_DataFieldDAL.DeleteByDtId(dtId, ES_ApplicationBLL.GetDBName());
        }

        public static ES_DataFieldModel Get(ES_DataFieldModel model)
        {
            return ES_DataFieldDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>The fields of a data table, in their order.</summary>
        public static List<ES_DataFieldModel> GetFieldList(ES_DataTableModel dt)
        {
            // Throws NullReferenceException when dt is null.
            return GetFieldList(dt.DtId);
        }

        public static List<ES_DataFieldModel> GetFieldList(int dtId)
        {
            // A null list from the DAL becomes an empty one, and OrderBy is stable, so fields with
            // equal FldNo keep the order the DAL returned.
            return (ES_DataFieldDAL.GetList(dtId, ES_ApplicationBLL.GetDBName()) ?? new List<ES_DataFieldModel>()).OrderBy(f => f.FldNo).ToList();
        }

        /// <summary>The select list of a data table's fields: "Table.Field,Table.Field".</summary>
        public static string GetFieldStr(ES_DataTableModel dt)
        {
            return GetFieldStr(dt.DtId, dt.DtName);
        }

        public static string GetFieldStr(int dtId, string dtName)
        {
            // Table Orders with fields Id and Name gives "Orders.Id,Orders.Name"; a table with no
            // fields gives an empty string.
            return string.Join(",", GetFieldList(dtId).Select(f => dtName + "." + f.FldName));
        }
    }
}
