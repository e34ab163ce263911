/*
 * Stores KPI chart definitions in the ES_MbKpi table, reading them through the ES_v_MbKpi view,
 * together with their item rows, which an MbKpiItemRepository handles on the same connection
 * state. Reads set MainTable filters and pass each record through GetMbKpiAndItems, which copies
 * the columns and then fetches that KPI's items. Save and Delete put the main row, the items and
 * the data-reference record inside one BeginTrans/EndTrans pair. InitEChartData turns a query
 * result table into chart strings by pairing its columns with the items, dimensions first, and
 * naming them through GetFinalFldName and the lookup dictionaries. FromXml and _FromXml import
 * definitions by calling Save in import mode, and GetString with AddNodeXML exports them as XML.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using CLDBCommon;
using System.Data;
using System.Collections.Concurrent;
using Newtonsoft.Json;
using System.Web;

public class MbKpiRepository : BOSet
{
    /// <summary>
    /// Assigned only by the constructor that takes a connection state, so use that constructor
    /// before any call that loads, saves or deletes items.
    /// </summary>
    private MbKpiItemRepository itemDao;

    public class Cond
    {
        public string fid = "";
        public string fname = "";
        public string v = "";
        public string op = "";
    }

    /// <summary>
    /// Result of InitEChartData. AsixName is the dimension names, each followed by '/'. Series is a
    /// bracketed list with one {'type':...} entry per measure column. Data is a bracketed list
    /// holding a header row and then one entry per data row.
    /// </summary>
    public class EChartModel
    {
        public string AsixName = "";
        public string Series = "";
        public string Data = "";
    }


    /// <summary>
    /// Registers the table and view names, then the twelve columns in order; KPId is the one column
    /// tied to the SysIdMbKpi id sequence. RtName and IconProp differ from the rest in the eighth
    /// argument, and SetMyValues reads them back but never writes them.
    /// </summary>
    protected override void Init_()
    {
        MainTable.SetTableName("ES_MbKpi", "ES_v_MbKpi");
        MainTable.AddField("KPId", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.SysIdMbKpi, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("RtId", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("Title", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("ChartType", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("DataScope", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("FilterDesc", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("FilterSpec", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("RtName", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("IconProp", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("Spec", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("Dts", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("JoinCond", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
    }
    /// <summary>
    /// Joined to m_oDba in the state constructor, so the SetDataRef calls in Save and Delete share
    /// this repository's transaction.
    /// </summary>
    ESDataRef cx1 = new ESDataRef();
    public MbKpiRepository( ) : base()
    {
        
        // Column registration must happen before any MainTable use; the state constructor reaches
        // this through this() before it calls Connect.
        Init_();
    }


    /// <summary>
    /// Connect must run first, because JoinTrans needs m_oDba and the item repository is built from
    /// the same state.
    /// </summary>
    public MbKpiRepository(CESTypeConnState state) : this()
    {
        Connect(state);
        cx1.JoinTrans(m_oDba);
        itemDao = new MbKpiItemRepository(state);
    }

    /// <summary>
    /// Copies the record at index from MainTable's current result. KPId_0 gets the same value as
    /// KPId, and ExistsInDB is set true, so a later Save takes the update path. Items come from a
    /// separate itemDao query for each KPI.
    /// </summary>
    private MbKpi GetMbKpiAndItems(ref MbKpi data, int index = 0)
    {
        data.KPId = MainTable.GetFldValue<int>("KPId", index);
        data.KPId_0 = data.KPId;
        data.ExistsInDB = true;
        data.RtId = MainTable.GetFldValue<string>("RtId", index);
        data.Title = MainTable.GetFldValue<string>("Title", index);
        data.ChartType = MainTable.GetFldValue<string>("ChartType", index);
        data.DataScope = MainTable.GetFldValue<string>("DataScope", index);
        data.FilterDesc = MainTable.GetFldValue<string>("FilterDesc", index);
        data.FilterSpec = MainTable.GetFldValue<string>("FilterSpec", index);
        data.RtName = MainTable.GetFldValue<string>("RtName", index);
        data.Spec = MainTable.GetFldValue<string>("Spec", index);
        data.IconProp = MainTable.GetFldValue<string>("IconProp", index);
        data.Dts = MainTable.GetFldValue<string>("Dts", index);
        data.JoinCond = MainTable.GetFldValue<string>("JoinCond", index);
        data.Items = itemDao.GetAll(data.KPId);
        return data;
    }


    /// <summary>
    /// Writes the editable columns into MainTable's current values. KPId is passed along with
    /// KPId_0 as a second value. The index parameter is not read.
    /// </summary>
    private void SetMyValues(ref MbKpi data, int index = 0)
    {
        MainTable.SetFldValue("KPId", data.KPId, data.KPId_0);
        MainTable.SetFldValue("RtId", data.RtId);
        MainTable.SetFldValue("Title", data.Title);
        MainTable.SetFldValue("ChartType", data.ChartType);
        MainTable.SetFldValue("DataScope", data.DataScope);
        MainTable.SetFldValue("FilterDesc", data.FilterDesc);
        MainTable.SetFldValue("FilterSpec", data.FilterSpec);
        MainTable.SetFldValue("Spec", data.Spec);
        MainTable.SetFldValue("Dts", data.Dts);
        MainTable.SetFldValue("JoinCond", data.JoinCond);
    }

    /// <summary>
    /// A null or whitespace rtId loads every KPI; otherwise only that RtId is loaded. A failed
    /// query sets the error and returns null, not an empty list. Each record then triggers its own
    /// item query, so 10 KPIs make 11 queries.
    /// </summary>
    public List<MbKpi> GetAll(string rtId = "")
    {
        List<MbKpi> list = new List<MbKpi>();
        ClearValuesAndFilter();
        if (!string.IsNullOrWhiteSpace(rtId))
        {
            MainTable.SetFilter("RtId", rtId);
        }
        if (!MainTable.GetList())
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            MbKpi kpi = new MbKpi();
            list.Add(this.GetMbKpiAndItems(ref kpi, i));
        }
        return list;
    }

    /// <summary>
    /// Filters on the key and loads one record. When GetOne fails, the error is set and the method
    /// returns null.
    /// </summary>
    public MbKpi GetOne(int kpId)
    {
        MbKpi data = new MbKpi();
        ClearValuesAndFilter();
        MainTable.SetFilter("KPId", kpId);
        if (!MainTable.GetOne())
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }
        data = GetMbKpiAndItems(ref data, 0);
        return data;
    }

    /// <summary>
    /// Takes a new id from the SysIdMbKpi sequence before it writes the row and appends that id to
    /// the title: a title of "Sales" with id 57 is stored as "Sales57". A failed Add throws, and
    /// Save's catch turns that into a false result.
    /// </summary>
    private void AddOneDataRow(MbKpi data)
    {
        data.KPId = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdMbKpi);
        data.Title = data.Title + data.KPId;
        SetMyValues(ref data);
        if (!Add())
        {
            ThrowError(ErrInfo);
        }
        data.RefreshByDB_();
    }

    /// <summary>
    /// Updates the existing row from the object's values and throws on failure, so callers must
    /// catch.
    /// </summary>
    private void SaveDataRow(MbKpi data)
    {
        SetMyValues(ref data);
        if (!this.Update(true, "", false, ""))
        {
            ThrowError(data.ErrInfo);
        }
    }

    /// <summary>
    /// 保存
    /// </summary>
    public bool Save(ref MbKpi x, bool forImport = false)
    {
        ClearErr();

        // Records whether this call opened the outermost transaction. EndTrans in finally receives
        // it on every exit, including the early return on an item failure and any exception.
        bool isTopTrans = false;
        try
        {
            BeginTrans(ref isTopTrans);
            if (!x.ExistsInDB)
                //add mode
            {
                // In add mode the spec is rebuilt only for imports; in update mode it is always
                // rebuilt before the row is written.
                if (forImport)
                {
                    x.GetSpec_(st);
                }
                AddOneDataRow(x);
            }
            else
                //update mode
            {
                x.GetSpec_(st);
                SaveDataRow(x);
            }

            // At this point x.KPId is final, because add mode assigned it in AddOneDataRow.
            // ResetOrdNum runs before the items are saved and Clear runs after them.
            itemDao.ResetOrdNum(x.KPId);
            foreach (var rbo in x.Items)
            {
                //在这里设置子表的ID因为新增的时候无法找到对应的ID
                rbo.KPId = x.KPId;
                if (!itemDao.Save(rbo))
                {
                    // Returning here skips CommitTrans, so finally ends the transaction without
                    // committing it.
                    SetErr(itemDao.ErrInfo);
                    return false;
                }
            }
            //删除已经被删除的从表数据
            itemDao.Clear(x.KPId);
            // Records the tables and fields this KPI refers to, taken from x.hnu and keyed by the
            // KPI id as a string.
            cx1.SetDataRef(Enum_DataRef_RefType.eRefInMbKpi, x.KPId.ToString(), x.hnu.RelaRtts, x.hnu.RelaRtfs, x.hnu.RelaDataTables, x.hnu.RelaDataFields);

            return CommitTrans(ref isTopTrans);
        }
        catch (System.Exception ex)
        {
            SetErr("Error in MbKpiRepository.Save: " + ex.Message);
            return false;
        }
        finally
        {
            EndTrans(isTopTrans);
        }
    }

    /// <summary>
    /// Deletes the main row by key first, then deletes only the items present in x.Items, one at a
    /// time. When Items is null, the item step is skipped but the data references are still cleared
    /// with empty strings.
    /// </summary>
    public bool Delete(MbKpi x)
    {
        bool isTopTrans = false;
        try
        {
            BeginTrans(ref isTopTrans);

            ClearValuesAndFilter();
            MainTable.SetFilter("KPId", x.KPId);

            if (!MainTable.Delete(true))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            if (x.Items == null)
            {
                cx1.SetDataRef(Enum_DataRef_RefType.eRefInMbKpi, x.KPId.ToString(), "", "", "", "", "");
                return CommitTrans(ref isTopTrans);
            }
            foreach (var rbo in x.Items)
            {
                if (!itemDao.Delete(rbo))
                {
                    SetErr(itemDao.ErrInfo);
                    return false;
                }
            }
            cx1.SetDataRef(Enum_DataRef_RefType.eRefInMbKpi, x.KPId.ToString(), "", "", "", "", "");
            return CommitTrans(ref isTopTrans);
        }
        catch (System.Exception ex)
        {
            SetErr("Error in MbKpiRepository.Delete: " + ex.Message);
            return false;
        }
        finally
        {
            EndTrans(isTopTrans);
        }
    }

    /// <summary>
    /// No extra mapping here; GetMbKpiAndItems and SetMyValues do the conversion.
    /// </summary>
    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }


    /// <summary>
    /// Returns "" for a null item; otherwise returns FullName unchanged, which may itself be null.
    /// </summary>
    public static string GetFldName(MbKpiItem fld)
    {
        if (fld == null)
            return "";
        string fldName = fld.FullName;

        return fldName;
    }


    /// <summary>
    /// Takes the item's base name and then adds the date-group or aggregate suffix that the
    /// overload below decides on.
    /// </summary>
    public string GetFinalFldName(MbKpiItem fld)
    {
        string ret = GetFldName(fld);
        ret = GetFinalFldName(ret, fld);
        return ret;
    }

    /// <summary>
    /// Aggregate labels keyed by StaticType 1 to 8, loaded once when the type initialises, with the
    /// inline text as fallback. StaticType 19 has no entry here.
    /// </summary>
    static Dictionary<int, string> SumDic = new Dictionary<int, string>
    {
        { 1, ResourceExternal.LoadResString("R65039", "总和")},
        { 2, ResourceExternal.LoadResString("R65040", "平均值")},
        { 3, ResourceExternal.LoadResString("R65041", "最大值")},
        { 4, ResourceExternal.LoadResString("R65042", "最大值")},
        { 5, ResourceExternal.LoadResString("R65043", "中位数")},
        { 6, ResourceExternal.LoadResString("R65044", "方差")},
        { 7, ResourceExternal.LoadResString("R65045", "标准差")},
        { 8, ResourceExternal.LoadResString("R65046", "记录数")},
    };

    /// <summary>
    /// Suffix for date grouping, with values 1 to 4 each mapped to a parenthesised label. Any other
    /// value gives "".
    /// </summary>
    public string GetDateGroupTypeRazorName(int dateGroupType)
    {
        switch (dateGroupType)
        {
            case 1:
                return "(" + ResourceExternal.LoadResString("R65406", "年月") + ")";
            case 2:
                return "(" + ResourceExternal.LoadResString("R65459", "年月日") + ")";
            case 3:
                return "(" + ResourceExternal.LoadResString("R65417", "年") + ")";
            case 4:
                return "(" + ResourceExternal.LoadResString("R65460", "年季度") + ")";
            default:
                return "";
        }
    }

    /// <summary>
    /// Operation name to code. The inverse table below maps 19 back to "count", so
    /// OpDicInt["recCount"] is 19 but OpDicStr[19] is "count", not "recCount".
    /// </summary>
    public static Dictionary<string, int> OpDicInt = new Dictionary<string, int>()
    {
        {"sum", 1 },
        {"avg", 2 },
        {"max", 3 },
        {"min", 4 },
        {"count", 5 },
        {"recCount", 19 },
    };

    public static Dictionary<int, string> OpDicStr = new Dictionary<int, string>()
    {
        {1, "sum" },
        {2, "avg" },
        {3, "max" },
        {4, "min" },
        {5, "count" },
        {19, "count" },
    };

    public static Dictionary<int, string> OpDicStrCh = new Dictionary<int, string>()
    {
        {1, "合计" },
        {2, "平均" },
        {3, "最大值" },
        {4, "最小值" },
        {5, "计数" },
        {19, "_记录数_" },
    };

    /// <summary>
    /// Date grouping letters and codes: d=1, m=2, y=3, q=4. GrpDicStr is the exact inverse.
    /// </summary>
    public static Dictionary<string, int> GrpDicInt = new Dictionary<string, int>()
    {
        {"d", 1 },
        {"m", 2 },
        {"y", 3 },
        {"q", 4 },
    };

    public static Dictionary<int, string> GrpDicStr = new Dictionary<int, string>()
    {
        {1, "d" },
        {2, "m" },
        {3, "y" },
        {4, "q" },
    };

    public static Dictionary<int, string> GrpDicStrCh = new Dictionary<int, string>()
    {
        {1, "年月日" },
        {2, "年月" },
        {3, "年" },
        {4, "季度" },
    };

    /// <summary>
    /// fld must be non-null, because StaticType is read before GetFldName's null check. For
    /// StaticType 19, or a code missing from SumDic, the result is "(name)". For StaticType 1 with
    /// FullName "T.Amount", the result is "(" + label 1 + "T.Amount)".
    /// </summary>
    public static string GetSumModeRazorName(MbKpiItem fld)
    {
        if (fld.StaticType == 19)
        {
            return "(" + GetFldName(fld) + ")";
        }
        else if (SumDic.ContainsKey(fld.StaticType))
        {
            return "(" + SumDic[fld.StaticType] + GetFldName(fld) + ")";
        }
        return "(" + GetFldName(fld) + ")";
    }

    /// <summary>
    /// A suffix is added only when the item's FullName is null or whitespace. For a dimension
    /// (ItemType 2), the date-group suffix is added when GrpType &gt; 0. For a measure (ItemType
    /// 1), the aggregate suffix is added. Example: ItemType 1, StaticType 2 and empty FullName give
    /// "(" + label 2 + ")". Any other ItemType returns fldName unchanged.
    /// </summary>
    public string GetFinalFldName(string fldName, MbKpiItem fld)
    {
        if (fld.ItemType == 2)//维度
        {
            if (fld.GrpType > 0)
            {
                fldName += string.IsNullOrWhiteSpace(fld.FullName) ? GetDateGroupTypeRazorName(fld.GrpType) : "";
            }
        }
        else if (fld.ItemType == 1)//度量
        {
            fldName += string.IsNullOrWhiteSpace(fld.FullName) ? GetSumModeRazorName(fld) : "";
        }
        return fldName;
    }

    /// <summary>
    /// Makes a cell value fit into the quoted, comma-separated text built by InitEChartData. It
    /// removes line breaks and ASCII and ideographic spaces, swaps ASCII commas and double quotes
    /// for full-width ones, and turns full-width digits into ASCII. Example: "１,２ 3" becomes
    /// "1，23".
    /// </summary>
    public string ReplaceString(string inputString)
    {
        if (string.IsNullOrWhiteSpace(inputString))
        {
            return string.Empty;
        }
        string retString = "";
        retString = inputString.Replace("\r", "").Replace("\n", "").Replace("\r\n", "")
            .Replace(" ", "").Replace("　", "").Replace(",", "，")
            .Replace("\"", "＂").Replace(",", "，")
            .Replace("１", "1").Replace("２", "2").Replace("３", "3").Replace("４", "4").Replace("５", "5").Replace("６", "6")
            .Replace("７", "7").Replace("８", "8").Replace("９", "9").Replace("０", "0");
        return retString;
    }

    /// <summary>
    /// With no format, this returns obj.ToString(), or "" for null. With a format, it returns ""
    /// when obj is null or prints as whitespace (DBNull prints as ""); otherwise it applies
    /// string.Format.
    /// </summary>
    public string ToString(object obj, string format)
    {
        if (string.IsNullOrWhiteSpace(format))
        {
            if (obj != null)
            {
                return obj.ToString();
            }
            else
            {
                return string.Empty;
            }
        }
        else
        {
            if (obj != null && !string.IsNullOrWhiteSpace(obj.ToString()))
            {
                return string.Format(format, obj);
            }
            else
            {
                return string.Empty;
            }
        }
    }

    public MbKpiRepository.EChartModel InitEChartData(MbKpi kpi, System.Data.DataTable table)
    {
        EChartModel retModel = new EChartModel();
        StringBuilder jsonStr = new StringBuilder();
        if (table != null)
        {
            // Columns 0 to dimsCount-1 are treated as dimension columns and the rest as measures.
            int dimsCount = kpi.Items.Where(e => e.ItemType == 2).Count();
            // Sort key is -OrdNum for dimensions and +OrdNum for others. Dimensions with OrdNum 1
            // and 2 and measures with OrdNum 1 and 2 get keys -1, -2, 1, 2. They sort to:
            // dimension 2, dimension 1, measure 1, measure 2. Item j is then paired with column j.
            var items = kpi.Items.OrderBy(e => (e.ItemType == 2 ? -1 : 1) * e.OrdNum).ToList();
            // When the counts differ, no rows are processed: Data becomes "[]", Series becomes
            // "[]" and AsixName stays "".
            if (items.Count == table.Columns.Count)
            {
                for (int i = 0; i < table.Rows.Count; i++)
                {
                    // The header is built while handling the first data row, so an empty table
                    // produces no header and Data becomes "[]". The header starts with 'xData' and
                    // is followed by each measure name.
                    if (i == 0)
                    {
                        string head = "'xData'";
                        for (int j = 0; j < table.Columns.Count; j++)
                        {
                            var fldName = GetFinalFldName(items[j]);
                            if (j < dimsCount)
                            {
                                retModel.AsixName += fldName + "/";
                            }
                            else
                            {
                                head += ",'" + fldName + "'";
                                retModel.Series += "{ 'type':'" + kpi.ChartType + "'},";
                            }
                        }
                        jsonStr.AppendFormat("[{0}],", head);
                    }
                    string xData = "";
                    string yData = "";

                    for (int j = 0; j < table.Columns.Count; j++)
                    {
                        // DateTime columns print as yyyy-MM-dd; other columns use their plain
                        // string form.
                        var isDateTime = table.Columns[j].DataType == typeof(System.DateTime);

                        var str = ReplaceString(ToString(table.Rows[i][j], isDateTime ? "{0:yyyy-MM-dd}" : ""));
                        // Values sit inside single-quoted text, so a straight single quote is
                        // turned into a typographic one.
                        str = str.Replace("'", "’");
                        // Dimension values are joined with "--" for pie charts and "###" for
                        // others; the trailing separator is trimmed when the row is written.
                        if (j < dimsCount)//Dim
                        {
                            if (kpi.ChartType == "pie")//一个维度加一个值
                            {
                                xData += str + "--";
                            }
                            else//两个维度加一个值
                            {
                                xData += str + "###";
                            }
                        }
                        else
                        {
                            // For pie charts only the first measure column (j == dimsCount) is
                            // kept. With one dimension and two measures, column 1 is used and
                            // column 2 is dropped. Other chart types keep every measure.
                            if (kpi.ChartType != "pie" || j <= dimsCount)//多系列图
                            {
                                yData += "," + str;
                            }
                        }
                    }
                    if (kpi.ChartType == "pie")//一个维度加一个值
                    {
                        // Example: dimensions "East" and "Q1" with value 12 give
                        // {'name':'East--Q1', 'value':12,}. A blank measure becomes 0.
                        jsonStr.Append("{" + string.Format("'name':'{0}', 'value':{1},", xData.TrimEnd('-').TrimEnd('-'), yData.Trim(',') == "" ? "0" : yData.Trim(',')) + "},");
                    }
                    else//两个维度加一个值
                    {
                        // Example: dimensions "East" and "Q1" with measures 12 and 7 give
                        // ['East###Q1',12,7].
                        jsonStr.AppendFormat("['{0}'{1}],", xData.TrimEnd('#').TrimEnd('#').TrimEnd('#'), yData);
                    }
                }
            }

        }
        retModel.Data = "[" + jsonStr.ToString().TrimEnd(',') + "]";
        retModel.Series = "[" + retModel.Series.TrimEnd(',') + "]";
        return retModel;
    }

    /// <summary>
    /// Builds a rule agent on the current connection state for the logged-in user and returns the
    /// recordset produced by applying the KPI's stored Spec.
    /// </summary>
    public CLDBCommon.IESRecordset GetData(MbKpi kpi)
    {
        cRuleAgent ruleAgent = new cRuleAgent();
        ruleAgent.Connect(st);
        ruleAgent.InitForApp("", st.loginInfo.userId, "", "", "", null, null, true);
        return ruleAgent.ApplySimple(kpi.Spec, 0, 1);
    }
    /// <summary>
    /// kpIds is a comma-separated list. Entries that are not numbers, and ids that GetOne cannot
    /// load, are skipped: "3,x,7" processes 3 and 7. No transaction is opened, and a failed update
    /// throws out of the loop.
    /// </summary>
    internal void OneClickAddKpiFromMbKpis(string kpIds, string specParam1, string specParam2)
    {
        int id = 0;
        var arr = kpIds.Split(',');
        foreach (var str in arr)
        {
            if (int.TryParse(str, out id))
            {
                var kpi = GetOne(id);
                if (kpi != null)
                    OneClickAddKpiFromMbKpis(kpi, specParam1, specParam2);
            }
        }
    }

    /// <summary>
    /// Rebuilds the spec with the two parameters and updates only the main row; the items are not
    /// touched.
    /// </summary>
    private void OneClickAddKpiFromMbKpis(MbKpi kpi, string specParam1, string specParam2)
    {
        kpi.GetSpec_(st, specParam1, specParam2);
        SaveDataRow(kpi);
    }
    /// <summary>
    /// A null node counts as success. Only child elements named MbKpi are imported. The first
    /// failure returns false, and KPIs saved before it stay saved.
    /// </summary>
    public bool FromXml(XmlElement node, ESRtTables rtts, string rtId)
    {
        if (node == null)
        {
            return true;
        }
        foreach (XmlElement xn in node.ChildNodes)
        {
            if (xn.Name != "MbKpi")
                continue;

            if (!this._FromXml(xn, rtts, rtId))
            {
                return false;
            }
        }
        return true;
    }

    /// <summary>
    /// KPId is left at 0, and RtId comes from the parameter rather than from the XML, so imported
    /// KPIs attach to the target rtId. Save is called with forImport true.
    /// </summary>
    public bool _FromXml(XmlElement node, ESRtTables rtts, string rtId)
    {
        if (node == null)
        {
            return true;
        }
        var item = new MbKpi();
        item.KPId = 0;
        item.RtId = rtId;
        item.Title = node.GetAttribute("Title");
        item.ChartType = node.GetAttribute("ChartType");
        item.DataScope = node.GetAttribute("DataScope");
        item.FilterDesc = node.GetAttribute("FilterDesc");
        item.FilterSpec = node.GetAttribute("FilterSpec");
        item.Spec = node.GetAttribute("Spec");
        item.Dts = node.GetAttribute("Dts");
        item.JoinCond = node.GetAttribute("JoinCond");
        int rtIndex = 0, fldIndex = 0;
        string fullName = "";
        XmlElement childNodes = (XmlElement)node.SelectSingleNode("MbKpiItems");
        if (childNodes != null)
        {
            foreach (XmlElement xn in childNodes.ChildNodes)
            {
                if (xn.Name != "MbKpiItem")
                    continue;

                // FullName must read table.field: the text before the first dot names the table
                // and the text after it names the field.
                fullName = xn.GetAttribute("FullName");
                // Reset before each lookup so an index from the previous item cannot carry over.
                rtIndex = 0;
                fldIndex = 0;
                rtts.FindFldByFullName(fullName.Split('.')[0], fullName.Split('.')[1], ref rtIndex, ref fldIndex);
                var dtls = new MbKpiItem();
                item.Items.Add(dtls);
                dtls.FullName = fullName;
                dtls.ItemId = 0;
                dtls.KPId = 0;
                dtls.FldId = fldIndex;
                // int.Parse throws on a missing or non-numeric attribute, and the exception is not
                // caught in this method.
                dtls.ItemType = int.Parse(xn.GetAttribute("ItemType"));
                dtls.StaticType = int.Parse(xn.GetAttribute("StaticType"));
                dtls.GrpType = int.Parse(xn.GetAttribute("GrpType"));
                dtls.OrdNum = int.Parse(xn.GetAttribute("OrdNum"));
                dtls.OrdType = (CESEnum_OrdType)int.Parse(xn.GetAttribute("OrdType"));
            }
        }
        
        return Save(ref item, true);
    }

    /// <summary>
    /// Returns "" when rtId has no KPIs. Otherwise it returns the InnerXml of the wrapper, i.e. one
    /// MbKpis element holding one MbKpi element per KPI, the child shape FromXml reads.
    /// </summary>
    internal string GetString(string rtId)
    {
        try
        {
            List<MbKpi> items = GetAll(rtId);
            if (items.Count == 0)
            {
                return "";
            }
            XmlDocument doc = new XmlDocument();
            System.Xml.XmlElement root = null;
            XmlElement node = doc.CreateElement("MbKpi");
            XmlNode childNodes = doc.CreateElement("MbKpis");
            node.AppendChild(childNodes);

            foreach (var item in items)
            {
                // Reusing doc means the parsed element belongs to the same document as childNodes
                // and can be appended without ImportNode; AppendChild moves it out of doc before
                // the next LoadXml.
                doc.LoadXml(AddNodeXML(item));
                root = doc.DocumentElement;
                childNodes.AppendChild(root);
            }
            return node.InnerXml;
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }

    /// <summary>
    /// Writes the attributes that _FromXml reads, plus RtId, which import ignores. KPId is not
    /// written, so an import always gets new ids. Item XML comes from a new MbKpiItemRepository on
    /// the same state.
    /// </summary>
    private string AddNodeXML(MbKpi item)
    {
        XmlDocument doc = new XmlDocument();
        XmlElement node = doc.CreateElement("MbKpi");

        node.SetAttribute("RtId", item.RtId);
        node.SetAttribute("Title", item.Title);
        node.SetAttribute("ChartType", item.ChartType);
        node.SetAttribute("DataScope", item.DataScope);
        node.SetAttribute("FilterDesc", item.FilterDesc);
        node.SetAttribute("FilterSpec", item.FilterSpec);
        node.SetAttribute("Spec", item.Spec);
        node.SetAttribute("Dts", item.Dts);
        node.SetAttribute("JoinCond", item.JoinCond);

        MbKpiItemRepository itemDao = new MbKpiItemRepository(st);
        node.InnerXml = itemDao.GetKpItemsState(item);

        return node.OuterXml;
    }
}
public class MbKpiItem
{
    private int m_ItemId;
    private int m_KPId;
    private int m_FldId;
    private int m_ItemType;
    private int m_StaticType;
    private int m_GrpType;
    private int m_OrdNum;
    private string m_FullName;
    private CESEnum_OrdType m_OrdType;

    public int ItemId
    {
        get
        {
            return m_ItemId;
        }

        set
        {
            m_ItemId = value;
        }
    }

    /// <summary>
    /// Save sets this to the parent's id before each item is saved.
    /// </summary>
    public int KPId
    {
        get
        {
            return m_KPId;
        }

        set
        {
            m_KPId = value;
        }
    }

    /// <summary>
    /// On import this is the field index that FindFldByFullName finds, or 0 when the lookup leaves
    /// it unchanged.
    /// </summary>
    public int FldId
    {
        get
        {
            return m_FldId;
        }

        set
        {
            m_FldId = value;
        }
    }

    /// <summary>
    /// 2 marks a dimension and 1 a measure in GetFinalFldName and InitEChartData; other values get
    /// no suffix and sort with the measures.
    /// </summary>
    public int ItemType
    {
        get
        {
            return m_ItemType;
        }

        set
        {
            m_ItemType = value;
        }
    }

    /// <summary>
    /// Aggregate code used as the SumDic key; 19 shows the plain name.
    /// </summary>
    public int StaticType
    {
        get
        {
            return m_StaticType;
        }

        set
        {
            m_StaticType = value;
        }
    }

    /// <summary>
    /// A value above 0 selects the date-group suffix for a dimension.
    /// </summary>
    public int GrpType
    {
        get
        {
            return m_GrpType;
        }

        set
        {
            m_GrpType = value;
        }
    }

    /// <summary>
    /// Column order key used by InitEChartData's sort.
    /// </summary>
    public int OrdNum
    {
        get
        {
            return m_OrdNum;
        }

        set
        {
            m_OrdNum = value;
        }
    }

    /// <summary>
    /// Expected as table.field; _FromXml splits it on '.'.
    /// </summary>
    public string FullName
    {
        get
        {
            return m_FullName;
        }

        set
        {
            m_FullName = value;
        }
    }

    public CESEnum_OrdType OrdType
    {
        get
        {
            return m_OrdType;
        }

        set
        {
            m_OrdType = value;
        }
    }

    private int m_BaseType;
    public int BaseType
    {
        get
        {
            return m_BaseType;
        }

        set
        {
            m_BaseType = value;
        }
    }

    /// <summary>A dimension (ItemType 2) groups the data; a measure (1) is aggregated.</summary>
    public bool IsGrp { get { return ItemType == 2; } }

    private int m_DtId;
    public int DtId
    {
        get
        {
            return m_DtId;
        }

        set
        {
            m_DtId = value;
        }
    }

}
