/*
 * Holds field and table definitions for a web API, addressed by path strings. Each ESWebApiTab
 * owns an ESWebApiFlds list, and ESWebApiTabs and ESWebApiFlds offer lookups that compare FldPath
 * and TabPath exactly and return the first match in list order. ToBOTable turns a tab into a
 * BOTable named after its ApiTId, with one column per field and four trailing columns, and the
 * JSON-name helpers turn paths or column names back into names. CESType_FilterWebApi is a plain
 * record of ids and strings.
 */
using System;
using CLDBCommon;

public class ESWebApiFld
{

    public int ApiTId;

    public int ApiFId;
    

    public int ApiFId_0;
    

    public string FldName = "";
    

    public string FldName_0 = "";
    

    public string FldPath = "";
    

    public string DefaultVal = "";

    public bool IsShow;
    

    public string SuccCode = "";
    

    public string DataType = "";
    

    public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeNum;
    

    public string InnerType = "";

    private string innerType0;
    public string InnerType_0
    {
        get { return innerType0; }
        internal set { innerType0 = value; }
    }

    /// <summary>
    /// True when FldName or InnerType differs from its _0 copy; ApiFId and the other fields are not
    /// compared.
    /// </summary>
    internal bool IsChanged
    {
        get
        {
            bool expr_0D = this.FldName != this.FldName_0 || this.InnerType != this.InnerType_0;
            return expr_0D;
        }
    }

    public int L;
    

    public int D;
    

    /// <summary>
    /// String and date base types wrap DefaultVal in single quotes, others use it as is: "abc" with
    /// esBaseTypeString gives 'abc', "5" with esBaseTypeNum gives 5, and an empty DefaultVal gives
    /// "" for every type.
    /// </summary>
    public string ExpV
    {
        get
        {
            bool flag = string.IsNullOrEmpty(this.DefaultVal);
            string result;
            if (flag)
            {
                result = "";
            }
            else
            {
                string format = "";
                switch (this.BaseType)
                {
                case CESEnum_BaseType.esBaseTypeString:
                case CESEnum_BaseType.esBaseTypeDate:
                    format = string.Format("'{0}'", this.DefaultVal);
                    break;
                default:
                    format = this.DefaultVal;
                    break;
                }
                result = format;
            }
            return result;
        }
    }

    public int FldId;
    public bool IgnoreQuotation;

    public ESWebApiFld()
    {
    }

    public ESWebApiFld(string path)
    {
        this.FldPath = path;
    }
}
public class ESWebApiFlds : BOList<ESWebApiFld>
{
    /// <summary>
    /// Returns the first field whose FldPath equals path exactly, or null.
    /// </summary>
    public ESWebApiFld GetFldByPath(string path)
    {
        foreach (ESWebApiFld current in this)
        {
            bool flag = current.FldPath == path;
            if (flag)
            {
                return current;
            }
        }
        return null;
    }
}
public class ESWebApiTab
{
    public int WebApiId;

    public int ApiTId;
    public int ApiTId_0;

    public string TabName = "";
    public string TabName_0 = "";
    public CESEnum_WebApiTabType TabType;
    public bool IsRequest;

    public string TabPath = "";

    public string TabTypeName
    {
        get
        {
            string result = "";
            switch (this.TabType)
            {
            case CESEnum_WebApiTabType.Simple:
                result = ResourceExternal.LoadResString("85816", "单一项");
                break;
            case CESEnum_WebApiTabType.NonObjectArr:
                result = ResourceExternal.LoadResString("85817", "非对象数组");
                break;
            case CESEnum_WebApiTabType.ObjectArr:
                result = ResourceExternal.LoadResString("85818", "对象数组");
                break;
            // Unknown types get fixed fallback text that is not loaded from resources.
            default:
                result = "未知";
                break;
            }
            return result;
        }
    }

    public int DtId;
    public ESWebApiFlds Flds = new ESWebApiFlds();
    /// <summary>The system fields written after the data fields when the tab's data table is saved.</summary>
    internal ESWebApiFlds SysFlds = new ESWebApiFlds();
    public DateTime UpdTime;

    internal ESWebApiFlds OldFlds = new ESWebApiFlds();
    public ESWebApiTab()
    {
    }
    public ESWebApiTab(string path, CESEnum_WebApiTabType type)
    {
        this.TabPath = path;
        this.TabType = type;
    }

    /// <summary>
    /// Names the table "apiT" plus ApiTId and each field column "F" plus ApiFId; ApiTId 15 and
    /// ApiFId 203 give table apiT15 with column F203. A field with InnerType "bigint" becomes a
    /// string column, the rest take the type DBHelper.BaseType2DataType derives from BaseType, L
    /// and D.
    /// </summary>
    internal BOTable ToBOTable()
    {
        string text = "apiT" + this.ApiTId.ToString();
        BOTable bOTable = new BOTable();
        bOTable.SetTableName(text, "", "", "", "");
        bool isNvarChar = false;
        foreach (ESWebApiFld current in this.Flds)
        {
            // isNvarChar is true for every base type except number and date.
            isNvarChar = (current.BaseType != CESEnum_BaseType.esBaseTypeNum && current.BaseType != CESEnum_BaseType.esBaseTypeDate);
            bool flag = current.InnerType == "bigint";
            if (flag)
            {
                bOTable.AddField("F" + current.ApiFId.ToString(), ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, isNvarChar, true, "", false, false, false);
            }
            else
            {
                bOTable.AddField("F" + current.ApiFId.ToString(), DBHelper.BaseType2DataType(current.BaseType, current.L, current.D), "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, isNvarChar, true, "", false, false, false);
            }
        }
        // Columns kk, rn, cn and mark always follow the field columns, each with the nvarchar flag
        // set.
        bOTable.AddField("kk", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        bOTable.AddField("rn", ESDataTypes.eInt32, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        bOTable.AddField("cn", ESDataTypes.eInt32, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        bOTable.AddField("mark", ESDataTypes.eInt32, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        return bOTable;
    }

    /// <summary>
    /// Takes the segment after the last dot; when it ends a quoted bracket key containing dots,
    /// earlier segments are joined back until the opening [' appears, then the bracket quotes are
    /// removed. For NonObjectArr tabs array markers are dropped: "$.codes[0][2]" gives codes2 and
    /// "$.codes[0]" gives codes.
    /// </summary>
    public string GetFldJsonNameByPath(string path)
    {
        bool flag = string.IsNullOrEmpty(path);
        string result;
        if (flag)
        {
            result = "";
        }
        else
        {
            string[] array = path.Split(new char[]
            {
                '.'
            });
            string text = array[array.Length - 1];
            bool flag2 = text.IndexOf("']") > -1;
            if (flag2)
            {
                int num = array.Length - 1;
                while (text.IndexOf("['") == -1)
                {
                    text = array[num - 1] + "." + text;
                    num--;
                }
                text = text.Replace("['", "");
                text = text.Replace("']", "");
            }
            bool flag3 = this.TabType == CESEnum_WebApiTabType.NonObjectArr;
            if (flag3)
            {
                bool flag4 = text.Contains("[0][");
                if (flag4)
                {
                    text = global::System.Text.RegularExpressions.Regex.Replace(text, "\\[0\\]\\[(\\d+)\\]", "$1");
                }
                text = text.Replace("[0]", "");
            }
            result = text;
        }
        return result;
    }

    public string GetFldJsonName(int apiFId)
    {
        // A field's JSON name is its ApiFId as text, so 203 gives "203".
        return apiFId.ToString();
    }

    public string GetFldJsonName(string fxxx)
    {
        // Drops the first character and parses the rest, so column name F203 gives "203";
        // int.Parse throws if the rest is not an integer.
        int apiFId = int.Parse(fxxx.Substring(1));
        return this.GetFldJsonName(apiFId);
    }

    /// <summary>
    /// Appends _1 until no field with a different FldPath uses the name, rescanning all fields
    /// after each change: if name and name_1 are taken the result is name_1_1. Fields sharing fld's
    /// FldPath are skipped, so fld never clashes with itself.
    /// </summary>
    public string MakeUniqueFldName(ESWebApiFld fld, string fldName)
    {
        bool flag = false;
        while (!flag)
        {
            flag = true;
            foreach (ESWebApiFld current in this.Flds)
            {
                bool flag2 = fld.FldPath != current.FldPath && current.FldName == fldName;
                if (flag2)
                {
                    fldName += "_1";
                    flag = false;
                    break;
                }
            }
        }
        return fldName;
    }
}
public class ESWebApiTabs : BOList<ESWebApiTab>
{
    /// <summary>
    /// Returns the first tab, in list order, that owns a field with this exact path, or null.
    /// </summary>
    public ESWebApiTab GetTabByFldPath(string path)
    {
        foreach (ESWebApiTab current in this)
        {
            foreach (ESWebApiFld current2 in current.Flds)
            {
                bool flag = current2.FldPath == path;
                if (flag)
                {
                    return current;
                }
            }
        }
        return null;
    }

    public ESWebApiTab GetTabByPath(string path)
    {
        foreach (ESWebApiTab current in this)
        {
            bool flag = current.TabPath == path;
            if (flag)
            {
                return current;
            }
        }
        return null;
    }
    

    /// <summary>
    /// The first field in tab and field order with a non-empty SuccCode, or null; the Count check
    /// only short-circuits an empty list.
    /// </summary>
    public ESWebApiFld GetReturnCodeFld()
    {
        bool flag = this.Count == 0;
        ESWebApiFld result;
        if (flag)
        {
            result = null;
        }
        else
        {
            foreach (ESWebApiTab current in this)
            {
                foreach (ESWebApiFld current2 in current.Flds)
                {
                    bool flag2 = !string.IsNullOrEmpty(current2.SuccCode);
                    if (flag2)
                    {
                        return current2;
                    }
                }
            }
            result = null;
        }
        return result;
    }

    public bool HasIsShowFld()
    {
        bool flag = this.Count == 0;
        bool result;
        if (flag)
        {
            result = false;
        }
        else
        {
            foreach (ESWebApiTab current in this)
            {
                foreach (ESWebApiFld current2 in current.Flds)
                {
                    bool flag2 = current2.IsShow;
                    if (flag2)
                    {
                        return true;
                    }
                }
            }
            result = false;
        }
        return result;
    }

    /// <summary>
    /// The first tab of type Simple, or null when there is none.
    /// </summary>
    public ESWebApiTab SimpleTab
    {
        get
        {
            foreach (ESWebApiTab current in this)
            {
                bool flag = current.TabType == CESEnum_WebApiTabType.Simple;
                if (flag)
                {
                    return current;
                }
            }
            return null;
        }
    }

    /// <summary>
    /// Returns the tab, not an id, whose TabPath is tabPath cut before its last [0]: "$.a[0].b[0]"
    /// looks up "$.a[0].b". A path without [0], or one with no matching tab, gives null.
    /// </summary>
    public ESWebApiTab ParentApiTId(string tabPath)
    {
        bool flag = !tabPath.Contains("[0]");
        ESWebApiTab result;
        if (flag)
        {
            result = null;
        }
        else
        {
            string tabPath2 = tabPath.Substring(0, tabPath.LastIndexOf("[0]"));
            ESWebApiTab tabByPath = this.GetTabByPath(tabPath2);
            result = tabByPath;
        }
        return result;
    }
}
public class CESType_FilterWebApi
{
    public int Id;

    public int ClassId;

    public string Name = "";

    public string DesignerId = "0";

    public string Ids = "";

    public string Names = "";

    public string IsDataSource = "";
}
