/*
 * Holds a standard definition and turns one XML filter node into a parameterised SQL condition.
 * GetXmlCondSql reads the node's attributes and hands date filters with a dynamic period to
 * TransDateType2RealDate; for other filters it picks a clause by comparison operator. Each value
 * is registered in cfgParam under a "<@COND_n>" placeholder numbered from cfgParam.count. The
 * symbol-character pair converts between control characters and resource labels in both
 * directions. ESStd2dBarCode adds an ordered list of code parts, a part-name summary and an XML
 * export that can copy the logo file beside it.
 */
using System;
using System.Text;
using System.Data.Common;
using System.Xml;
using System.Collections.Generic;

using CLDBCommon;


//---------------------------------------
// 标准Base(隐藏)
//---------------------------------------
/// <summary>
/// 标准Base
///  标准类
/// </summary>
public class StdBase : BOItem
{
    public int Id { get; internal set; }

    /// <summary>
    /// Id_0 and Name_0 hold the Id and Name as last loaded from the database; RefreshByDB_ resets
    /// them, so they differ from Id and Name only after a later edit.
    /// </summary>
    public int Id_0 { get; internal set; }

    public string Name { get; set; }

    public string Name_0 { get; internal set; }

    /// <summary>
    /// Set on the base type; ESStd2dBarCode hides it with a getter that always reports
    /// std2dBarcode.
    /// </summary>
    public CESEnum_StdType StdType { get; set; }
    /// <summary>The base type of the values it gives (a dropdown's are text).</summary>
    public CESEnum_BaseType BaseType { get; set; } = CESEnum_BaseType.esBaseTypeString;

    public int ClassId { get; set; }

    public string Path { get; internal set; }

    public string ClassFullName { get; set; }

    public bool BuiltIn { get; internal set; }

    public int BuiltInId { get; internal set; }

    public bool OtherCanDesign { get; set; }

    public string DtName { get; set; }

    public int RefByFldNum { get; internal set; }

    /// <summary>The names the designer's lists read: BuiltIn, ClassFullName, and the creator as the designer.</summary>
    public bool IsBuildIn { get { return BuiltIn; } }
    public string ClassFullPath { get { return ClassFullName; } }
    public int DesignerId { get { return CreUid; } }
    public string DesignerName { get { return CreUName; } }
    public string DesignerCode { get; set; }
    public string Remark { get; set; }

    /// <summary>
    /// Runs after a load from the database: marks the object as stored and copies Id and Name into
    /// their _0 snapshots.
    /// </summary>
    internal override void RefreshByDB_()
    {
        // 存在标志
        this.ExistsInDB = true;

        // 复制旧信息

        this.Id_0 = this.Id;

        this.Name_0 = this.Name;
    }

    /// <summary>
    /// 解析配置树
    /// </summary>
    /// <param name="selectedNode"></param>
    /// <param name="cfgParam"></param>
    /// <param name="grpOp"></param>
    /// <param name="sysDate"></param>
    /// <returns></returns>
    internal string GetXmlCondSql(XmlElement selectedNode, ref cESParams cfgParam, string grpOp, DateTime sysDate, DBMSTypes dbType)
    {
        // Every attribute value is read into one of these strings; strCond stays empty for
        // operators the switch below does not handle, so such a node yields "".
        string strTableName = "";
        string strFldName = "";
        string strOpCode = "";
        string strBaseType = "";
        string strOp = "";
        string strV1 = "";
        string strV2 = "";
        string item_date = "";
        string strCond = "";

        // rtTName and rtfName give the table and the field; both default to "" when the attribute
        // is absent.
        strTableName = Pubfunc.getNodeAttr(selectedNode, "rtTName", "");
        strFldName = Pubfunc.getNodeAttr(selectedNode, "rtfName", "");

        // Each name is bracketed separately for the target DBMS and then joined as table.field.
        strFldName = SqlHelper.AddSquareBrackets(strTableName, dbType) + "." + SqlHelper.AddSquareBrackets(strFldName, dbType);

        // type, op and itemData are kept as strings and converted with Pubfunc.ToInt wherever they
        // are used; their defaults are "0".
        strBaseType = Pubfunc.getNodeAttr(selectedNode, "type", "0");
        strOp = Pubfunc.getNodeAttr(selectedNode, "op", "0");
        strOpCode = Pubfunc.getNodeAttr(selectedNode, "op1", "");

        item_date = Pubfunc.getNodeAttr(selectedNode, "itemData", "0");
        strV1 = Pubfunc.getNodeAttr(selectedNode, "v1", "");
        strV2 = Pubfunc.getNodeAttr(selectedNode, "v2", "");

        // 如果是日期型 并且 是动态日期
        if ((CESEnum_BaseType)Pubfunc.ToInt(strBaseType) == CESEnum_BaseType.esBaseTypeDate && Pubfunc.ToInt(item_date) != (int)CesEnum_FilterDateType.CesUserDefined)
        {
            // A date filter whose itemData is any period except user-defined is resolved against
            // sysDate and returned at once; v1 and v2 are not read on this path.
            TransDateType2RealDate(strFldName, strOpCode, (CesEnum_FilterDateType)Pubfunc.ToInt(item_date), ref cfgParam, ref strCond, sysDate);

            return strCond;
        }

        // Placeholders are numbered from cfgParam.count + 1; with a count of 3, a between filter
        // uses <@COND_4> for v1 and <@COND_5> for v2.
        int myPos = cfgParam.count;
        string myParam = "";
        string myValue = "";

        switch ((CESEnum_CompOp)Pubfunc.ToInt(strOp))
        {
            case CESEnum_CompOp.opBetween:

                // Wrapping the field in the DBMS null-substitute function lets the range test
                // treat null numbers as 0 and null strings as ''.
                strFldName = p3180_TransDataFmt(((CESEnum_BaseType)Pubfunc.ToInt(strBaseType)), strFldName, dbType);


                myPos = myPos + 2;

                myParam = "<@COND_" + (myPos - 1) + ">";
                myValue = "<@COND_" + myPos + ">";

                // Both bounds are inclusive, unlike the half-open ranges used for dynamic dates.
                strCond = " (" + strFldName + " >= " + myParam + " and " + strFldName + " <= " + myValue + ")";

                DBHelper.SetCol(ref cfgParam, myParam, strV1, DBHelper.BaseType2DataType((CESEnum_BaseType)Pubfunc.ToInt(strBaseType), 0, 0),
                    false, null, false, -1);

                DBHelper.SetCol(ref cfgParam, myValue, strV2, DBHelper.BaseType2DataType((CESEnum_BaseType)Pubfunc.ToInt(strBaseType), 0, 0),
                    false, null, false, -1);

                break;
            // For string fields, an empty string counts as a value being absent, so "not null"
            // also excludes ''.
            case CESEnum_CompOp.opNotNull:
                //select * from tablename where fieldname is not null
                if ((CESEnum_BaseType)Pubfunc.ToInt(strBaseType) == CESEnum_BaseType.esBaseTypeString)
                {
                    strCond = " (" + strFldName + " is not null and " + strFldName + " <> '')";
                }
                else
                {
                    strCond = " " + strFldName + " is not null";
                }

                break;
            // The mirror of opNotNull: a string field that is null or equal to '' matches.
            case CESEnum_CompOp.opNull:
                //select * from tablename where fieldname is null 
                if ((CESEnum_BaseType)Pubfunc.ToInt(strBaseType) == CESEnum_BaseType.esBaseTypeString)
                {
                    strCond = " (" + strFldName + " is null or " + strFldName + " = '')";
                }
                else
                {
                    strCond = " " + strFldName + " is null";
                }

                break;
            case CESEnum_CompOp.opEqual:
            case CESEnum_CompOp.opNotEqual:
            case CESEnum_CompOp.opGT:
            case CESEnum_CompOp.opGE:
            case CESEnum_CompOp.opLT:
            case CESEnum_CompOp.opLE:
            case CESEnum_CompOp.opLike:

                // The field is wrapped in the null-substitute function first, so a null never
                // drops out of a comparison such as <>.
                strFldName = p3180_TransDataFmt(((CESEnum_BaseType)Pubfunc.ToInt(strBaseType)), strFldName, dbType);

                // The op1 text from the node is used only when it agrees with op; otherwise the
                // operator that op implies is used.
                strOpCode = p5C21_CompOpCode((CESEnum_CompOp)Pubfunc.ToInt(strOp), strOpCode);

                // Only the first placeholder number is reserved here; the loop below derives one
                // number per value from it.
                myPos = myPos + 1;

                myParam = "<@COND_" + myPos + ">";
                // Check for special case -- Name = "'value'" 
                if (strV1.Substring(0, 1) == "\"" && strV1.Substring(strV1.Length - 1) == "\"")
                {
                    // A value in double quotes loses its quotes; for like, it is wrapped as
                    // %value% only when neither end already holds %.
                    strV1 = strV1.Substring(1, strV1.Length - 2);

                    if ((CESEnum_CompOp)Pubfunc.ToInt(strOp) == CESEnum_CompOp.opLike && strV1.Substring(0, 1) != "%" && strV1.Substring(strV1.Length - 1) != "%")
                    {
                        strV1 = "%" + strV1 + "%";
                    }

                    strCond = " (" + strFldName + " " + strOpCode + " " + myParam + ")";

                    DBHelper.SetCol(ref cfgParam, myParam, strV1, DBHelper.ConvertExpType2DataType((CESEnum_BaseType)Pubfunc.ToInt(strBaseType)),
                                false, strOpCode, false, -1);
                }

                string[] iQueryValue;
                // Values are split on the multi-character separator when it occurs, or else on
                // single spaces; "a b" therefore becomes two values.
                if (strV1.IndexOf("|*1+|-0|") >= 0)
                {
                    iQueryValue = strV1.Split(new string[] { "|*1+|-0|" }, StringSplitOptions.None);
                }
                else
                {
                    iQueryValue = strV1.Split(' ');
                }
                string tmp = "";
                strCond = strCond + "(";
                // Each value gets its own clause and placeholder, joined by grpOp and grouped in
                // parentheses; with myPos 3 and values a and b, the placeholders are <@COND_3> and
                // <@COND_4>.
                for (int cnt = 0; cnt < iQueryValue.Length; cnt++)
                {
                    tmp = iQueryValue[cnt];
                    myParam = "<@COND_" + (myPos + cnt) + ">";
                    if (cnt > 0)
                    {
                        strCond = strCond + grpOp;
                    }
                    strCond = strCond + " (" + strFldName + " " + strOpCode + " " + myParam + ") ";

                    DBHelper.SetCol(ref cfgParam, myParam, tmp, DBHelper.ConvertExpType2DataType((CESEnum_BaseType)Pubfunc.ToInt(strBaseType)),
                                false, strOpCode, false, -1);
                }
                strCond = strCond + ")";
                break;
        }

        return strCond;
    }
    /// <summary>
    /// Maps a comparison enum to its SQL operator; opEqual and any unlisted value fall back to "=".
    /// </summary>
    private static string p5C21_CompOpCode(CESEnum_CompOp op, string opCode)
    {
        string code;
        switch (op)
        {
            case CESEnum_CompOp.opNotEqual: code = "<>"; break;
            case CESEnum_CompOp.opGT: code = ">"; break;
            case CESEnum_CompOp.opGE: code = ">="; break;
            case CESEnum_CompOp.opLT: code = "<"; break;
            case CESEnum_CompOp.opLE: code = "<="; break;
            case CESEnum_CompOp.opLike: code = "like"; break;
            default: code = "="; break;
        }

        // A null opCode cannot be compared, so the mapped operator is returned as it is.
        if (opCode == null) return code;

        string given = opCode.Trim();
        // The caller's text wins only when it names the same operator, ignoring case and
        // surrounding spaces; for opGT, " > " returns ">", but "<" still returns ">".
        if (string.Equals(given, code, StringComparison.OrdinalIgnoreCase)) return given;
        // "!=" is accepted as the spelling of not-equal; any other mismatch returns the mapped
        // code.
        if (op == CESEnum_CompOp.opNotEqual && given == "!=") return given;

        return code;
    }

    /// <summary>
    /// Turns a named period into a half-open range [d1, d2) around sysDate, then writes a condition
    /// for the field into strCond and the dates into cfgParam.
    /// </summary>
    private void TransDateType2RealDate(string strFldName, string strOpCode, CesEnum_FilterDateType iDayType, ref cESParams cfgParam, ref string strCond, DateTime sysDate)
    {
        // All three start at sysDate, so an unhandled period type leaves d1 equal to d2.
        DateTime d1 = sysDate;
        DateTime d2 = sysDate;
        DateTime this_date = sysDate;

        #region 获取时间
        switch (iDayType)
        {
            case CesEnum_FilterDateType.CesToday:
                d1 = this_date;
                // Today runs from sysDate to one day later, so any time of day in sysDate carries
                // into both bounds.
                d2 = d1.AddDays(1);

                break;
            case CesEnum_FilterDateType.CesYesterday:
                d2 = this_date;
                d1 = d2.AddDays(-1);

                break;
            case CesEnum_FilterDateType.CesWeek:
                // DayOfWeek counts Sunday as 0, so a Wednesday (3) moves back two days to Monday,
                // while a Sunday moves forward one day.
                d1 = this_date.AddDays(1 - (int)this_date.DayOfWeek);
                d2 = d1.AddDays(7);

                break;
            case CesEnum_FilterDateType.CesMonth:
                // Month, quarter and year bounds are built from a day number and so begin at
                // midnight.
                d1 = new DateTime(this_date.Year, this_date.Month, 1);
                d2 = d1.AddMonths(1);

                break;
            case CesEnum_FilterDateType.CesQuarter:
                // Integer division gives the quarter index: month 5 gives (5-1)/3 = 1, so the
                // range begins in month 4 and runs three months to month 7.
                int DAY_3 = ((this_date.Month - 1) / 3);
                d1 = new DateTime(this_date.Year, DAY_3 * 3 + 1, 1);
                d2 = d1.AddMonths(3);

                break;
            case CesEnum_FilterDateType.CesYear:
                d1 = new DateTime(this_date.Year, 1, 1);
                d2 = new DateTime(this_date.Year + 1, 1, 1);

                break;
            default:
                break;
        }
        #endregion

        // 开始动态生成条件语句
        int myPos = cfgParam.count;
        string myParam = "";
        string myValue = "";

        // The operator chooses which bound to test; an operator not listed leaves strCond
        // unchanged.
        switch (strOpCode)
        {
            case "=":
                myPos = myPos + 2;

                myParam = "<@COND_" + (myPos - 1) + ">";
                myValue = "<@COND_" + myPos + ">";

                // "=" means inside the period: at or after d1 and before d2.
                strCond = "(" + strFldName + " >= " + myParam + " and " + strFldName + " < " + myValue + ")";

                DBHelper.SetCol(ref cfgParam, myParam, d1, DBHelper.BaseType2DataType(CESEnum_BaseType.esBaseTypeDate, 0, 0),
                    false, ">=", false, -1);

                DBHelper.SetCol(ref cfgParam, myValue, d2, DBHelper.BaseType2DataType(CESEnum_BaseType.esBaseTypeDate, 0, 0),
                    false, "<", false, -1);


                break;
            case ">=":
                myPos = myPos + 1;

                myParam = "<@COND_" + myPos + ">";

                strCond = "(" + strFldName + " >= " + myParam + ")";

                DBHelper.SetCol(ref cfgParam, myParam, d1, DBHelper.BaseType2DataType(CESEnum_BaseType.esBaseTypeDate, 0, 0),
                    false, ">=", false, -1);

                break;
            // ">" means after the whole period, so it tests ">= d2"; ">=" includes the period and
            // tests ">= d1".
            case ">":
                myPos = myPos + 1;

                myParam = "<@COND_" + myPos + ">";

                strCond = "(" + strFldName + " >= " + myParam + ")";

                DBHelper.SetCol(ref cfgParam, myParam, d2, DBHelper.BaseType2DataType(CESEnum_BaseType.esBaseTypeDate, 0, 0),
                    false, ">=", false, -1);

                break;
            // "<=" includes the whole period, so it tests "< d2"; "<" ends before the period and
            // tests "< d1".
            case "<=":
                myPos = myPos + 1;

                myParam = "<@COND_" + myPos + ">";

                strCond = "(" + strFldName + " < " + myParam + ")";

                DBHelper.SetCol(ref cfgParam, myParam, d2, DBHelper.BaseType2DataType(CESEnum_BaseType.esBaseTypeDate, 0, 0),
                    false, "<", false, -1);

                break;
            case "<":
                myPos = myPos + 1;

                myParam = "<@COND_" + myPos + ">";

                strCond = "(" + strFldName + " < " + myParam + ")";

                DBHelper.SetCol(ref cfgParam, myParam, d1, DBHelper.BaseType2DataType(CESEnum_BaseType.esBaseTypeDate, 0, 0),
                    false, "<", false, -1);

                break;
            case "<>":
                myPos = myPos + 2;

                myParam = "<@COND_" + (myPos - 1) + ">";
                myValue = "<@COND_" + myPos + ">";

                strCond = "(" + strFldName + " < " + myParam + " and " + strFldName + " >= " + myValue + ")";

                DBHelper.SetCol(ref cfgParam, myParam, d1, DBHelper.BaseType2DataType(CESEnum_BaseType.esBaseTypeDate, 0, 0),
                    false, "<", false, -1);

                DBHelper.SetCol(ref cfgParam, myValue, d2, DBHelper.BaseType2DataType(CESEnum_BaseType.esBaseTypeDate, 0, 0),
                    false, ">=", false, -1);

                break;
            default:
                break;
        }
    }

    /// <summary>
    /// Wraps a field expression in the DBMS null-substitute function with a default of 0 for
    /// numbers and '' for text; other base types pass through unchanged.
    /// </summary>
    private string p3180_TransDataFmt(CESEnum_BaseType byval_valType, string strFmt, DBMSTypes dbType, bool blnIsTrim = true)
    {
        // With blnIsTrim false the field is returned untouched; every caller here uses the default
        // of true.
        if (!blnIsTrim) return strFmt;

        string strRetFld;

        // The last five characters are compared case-insensitively with ".rcid"; such text fields
        // are not wrapped.
        bool blnIsFile = (strFmt.Substring(strFmt.Length - 5).ToLower() == ".rcid");

        strRetFld = strFmt;

        switch (byval_valType)
        {
            case CESEnum_BaseType.esBaseTypeNum:
                // For numbers, the result has the form <IsNullFunc>(table.field,0).
                strRetFld = SqlHelper.IsNullFunc(dbType) + string.Format(@"({0},0)", strFmt);

                break;
            case CESEnum_BaseType.esBaseTypeString:
            case CESEnum_BaseType.esBaseTypeNText:
                if (!blnIsFile) strRetFld = SqlHelper.IsNullFunc(dbType) + string.Format(@"({0},'')", strFmt);

                break;
        }

        return strRetFld;
    }

    /// <summary>
    /// 制作符号字符串描述
    /// </summary>
    /// <param name="symbolChars"></param>
    /// <returns></returns>
    public string MakeSymbolCharsDesc(string symbolChars)
    {
        // Replaces tab, line feed, carriage return and the ASCII separator codes 28, 29 and 30
        // with readable resource labels; other characters are copied as they are.
        if (string.IsNullOrEmpty(symbolChars))
        {
            return "";
        }
        else
        {
            string result = "";
            byte[] bytes;
            string tmp;
            for (int i = 0; i < symbolChars.Length; i++)
            {
                tmp = symbolChars[i].ToString();
                // Each character is encoded alone; a character whose ASCII encoding is not exactly
                // one byte is copied unchanged.
                bytes = System.Text.Encoding.ASCII.GetBytes(tmp);
                if (bytes.Length != 1)
                {
                    result = result + tmp;

                    continue;
                }

                if (bytes[0] == 9) //制表
                {
                    result = result + ResourceExternal.LoadResString(70100, "");
                }
                else if (bytes[0] == 10) //换行
                {
                    result = result + ResourceExternal.LoadResString(70101, "");
                }
                else if (bytes[0] == 13) //回车
                {
                    result = result + ResourceExternal.LoadResString(70102, "");
                }
                else if (bytes[0] == 28) //分隔符1
                {
                    result = result + ResourceExternal.LoadResString(70103, "");
                }
                else if (bytes[0] == 29) //分隔符2
                {
                    result = result + ResourceExternal.LoadResString(70104, "");
                }
                else if (bytes[0] == 30) //分隔符3
                {
                    result = result + ResourceExternal.LoadResString(70105, "");
                }
                else
                {
                    result = result + tmp;
                }
            }

            return result;
        }
    }

    /// <summary>
    /// 制作符号字符串标记
    /// </summary>
    /// <param name="desc"></param>
    /// <returns></returns>
    public string MakeSymbolCharsSpec(string desc)
    {
        // The reverse of MakeSymbolCharsDesc: each resource label in the text is replaced by its
        // control character, in the fixed order tab, line feed, carriage return, then separators 1
        // to 3.
        if (string.IsNullOrEmpty(desc))
        {
            return "";
        }
        else
        {
            //制表
            MakeSymbolCharsSpecStep(ref desc, ResourceExternal.LoadResString(70100, ""));
            //换行
            MakeSymbolCharsSpecStep(ref desc, ResourceExternal.LoadResString(70101, ""));
            //回车
            MakeSymbolCharsSpecStep(ref desc, ResourceExternal.LoadResString(70102, ""));
            //分隔符1
            MakeSymbolCharsSpecStep(ref desc, ResourceExternal.LoadResString(70103, ""));
            //分隔符2
            MakeSymbolCharsSpecStep(ref desc, ResourceExternal.LoadResString(70104, ""));
            //分隔符3
            MakeSymbolCharsSpecStep(ref desc, ResourceExternal.LoadResString(70105, ""));

            return desc;
        }
    }

    /// <summary>
    /// Finds which control character h stands for by comparing it with each resource label, then
    /// replaces every occurrence of h in desc.
    /// </summary>
    private void MakeSymbolCharsSpecStep(ref string desc, string h)
    {
        // A single byte holds the code; decoding it as ASCII gives a one-character string.
        byte[] ascii = new byte[1];
        if (h == ResourceExternal.LoadResString(70100, ""))
        {
            ascii[0] = 9; //制表
        }
        else if (h == ResourceExternal.LoadResString(70101, ""))
        {
            ascii[0] = 10; //换行
        }
        else if (h == ResourceExternal.LoadResString(70102, ""))
        {
            ascii[0] = 13; //回车
        }
        else if (h == ResourceExternal.LoadResString(70103, ""))
        {
            ascii[0] = 28; //分隔符1
        }
        else if (h == ResourceExternal.LoadResString(70104, ""))
        {
            ascii[0] = 29; //分隔符2
        }
        else if (h == ResourceExternal.LoadResString(70105, ""))
        {
            ascii[0] = 30; //分隔符3
        }
        else
        {
            // A label that matches none of the resource strings leaves desc unchanged.
            return;
        }

        desc = desc.Replace(h, System.Text.Encoding.ASCII.GetString(ascii));
    }
}
//---------------------------------------
// 2d条码标准
//---------------------------------------
/// <summary>
/// 2d条码
/// </summary>
public class ESStd2dBarCode : StdBase
{
    /// <summary>
    /// Folder names for the export tree; ToExportDesc spells out the same names as literals.
    /// </summary>
    private const string ExportTmpDir = "extmp";
    private const string ExportImgDir = "img";
    private const string ExportStdDir = "std";

    internal int PartIdSeed;

    /// <summary>
    /// Always reports std2dBarcode; the setter writes only to its own value parameter, so setting
    /// it has no effect.
    /// </summary>
    public new CESEnum_StdType StdType
    {
        get
        {
            return CESEnum_StdType.std2dBarcode;
        }
        set { value = CESEnum_StdType.std2dBarcode; }
    }

    /// <summary>
    /// The ordered parts of the code; PartNum, the index and id lookups, the summary and the XML
    /// export all read this list.
    /// </summary>
    [NonSerialized]
    private List<CESType_2dBarCodePart> m_Parts = new List<CESType_2dBarCodePart>();

    /// <summary>
    /// 分割符列表
    /// </summary>
    public string SplitChars = "";
    /// <summary>
    /// 编码类型
    /// </summary>
    public CESEnum_CodeType CodeType = CESEnum_CodeType.kQRCode;
    /// <summary>
    /// logo文件名
    /// </summary>
    public string LogoName = "";
    /// <summary>
    /// logo文件位置
    /// </summary>
    public string LogoPath = "";
    /// <summary>
    /// 二维码样式(用16进制的颜色代码,起始2位表示颜色(RGB顺序)；
    /// 后面2位是不透明度，00-E6，（结束2位用于表示LOGO背景）)
    /// </summary>
    public string TextStyle = "";
    /// <summary>
    /// 容错率
    /// </summary>
    public CESEnum_ErrorCorrectionLevel ErrorCorrectionLevel = CESEnum_ErrorCorrectionLevel.H;

    public string WebUrl = "";

    /// <summary>The auto id the code's text takes and how many codes were applied for; OtherCanUpd is OtherCanDesign.</summary>
    public string AutoIdText = "";
    public int ApplyNum;
    public bool OtherCanUpd { get { return OtherCanDesign; } }

    /// <summary>
    /// 包段
    /// </summary>
    public int PartNum
    {
        get
        {
            // The part count is the list size, and setting PartNum resizes the list through
            // SetPartNumber.
            return m_Parts.Count;
        }
        set
        {
            SetPartNumber(value);
        }
    }

    /// <summary>
    /// 纯条码，不含产品信息
    /// </summary>
    public bool PureBarcode;

    /// <summary>
    /// 是否有防伪条
    /// </summary>
    public bool ProtectiveStrip;

    /// <summary>
    /// 包段描述
    /// </summary>
    string m_PartsDesc;
    /// <summary>
    /// Filled by p23470_makeDesc and written to the export as PartsDesc.
    /// </summary>
    public string PartsDesc
    {
        get
        {
            return m_PartsDesc;
        }
        internal set { m_PartsDesc = value; }
    }

    /// <summary>
    /// logo扩展
    /// </summary>
    public bool HasLogo
    {
        // Depends only on LogoPath being non-empty; whether the file exists is checked only at
        // export time.
        get
        {
            return !(string.IsNullOrEmpty(LogoPath));
        }
    }
    /// <summary>
    /// 设置包段个数
    /// </summary>
    /// <param name="n"></param>
    /// true成功
    /// false失败
    public bool SetPartNumber(int n)
    {
        // Growing appends new default parts; shrinking removes from the end, so existing parts
        // keep their positions.
        try
        {
            int old = m_Parts.Count;
            if (n > old)
            {
                for (int i = 0; i < n - old; i++)
                {
                    m_Parts.Add(new CESType_2dBarCodePart());
                }
            }
            else
            {
                // A negative n removes every part and then fails on index -1; the catch records
                // CS_ERR_BAD_2DBARCODE and returns false.
                for (int i = old; i > n; i--)
                {
                    m_Parts.RemoveAt(i - 1);
                }
            }
            return true;
        }
        catch
        {
            SetErr((int)CESErrors.CS_ERR_BAD_2DBARCODE, new String[] { });
            return false;
        }
    }

    /// <summary>
    /// 获取第i个包段
    /// </summary>
    /// <param name="i"></param>
    /// <returns></returns>
    public CESType_2dBarCodePart Getpart(int i)
    {
        try
        {
            // An index out of range is caught, recorded as CS_ERR_INVALID_OWDID, and null is
            // returned.
            return m_Parts[i];
        }
        catch
        {
            SetErr((int)CESErrors.CS_ERR_INVALID_OWDID, new String[] { });
            return null;
        }
    }

    /// <summary>
    /// 获取包段
    /// </summary>
    /// <param name="partId"></param>
    /// <returns></returns>
    public CESType_2dBarCodePart GetPartById(int partId)
    {
        // A linear search that returns the first part with a matching PartId; when none matches,
        // the error is recorded and null is returned.
        foreach (CESType_2dBarCodePart part in m_Parts)
        {
            if (part.PartId == partId) return part;
        }

        SetErr((int)CESErrors.CS_ERR_INVALID_OWDID, new string[] { });
        return null;
    }

    /// <summary>
    /// A negative ClassId (no class chosen) is saved as 0, the root that ESStdClassRepo.GetIdByFullName
    /// gives for an empty class path.
    /// </summary>
    internal void CheckClassIdValid()
    {
        if (ClassId < 0) ClassId = 0;
    }

    /// <summary>
    /// 设置第i个包段
    /// </summary>
    /// <param name="part"></param>
    /// <param name="i"></param>
    public bool SetPart(CESType_2dBarCodePart part, int i)
    {
        try
        {
            // Replaces an existing slot only; it cannot add parts, and an index out of range
            // records error 1543 and returns false.
            m_Parts[i] = part;
            return true;
        }
        catch
        {
            SetErr(1543, new String[] { });
            return false;
        }
    }

    /// <summary>
    /// Joins the part names, placing the readable form of SplitChars between them; parts A and B
    /// with a tab as SplitChars give "A", then the tab label, then "B".
    /// </summary>
    internal void p23470_makeDesc()
    {
        string tmpChars = "";

        for (int i = 0; i < m_Parts.Count; i++)
        {
            if (i > 0)
            {
                tmpChars = tmpChars + MakeSymbolCharsDesc(this.SplitChars);
            }

            tmpChars = tmpChars + m_Parts[i].PartName;
        }

        this.PartsDesc = tmpChars;
    }

    /// <summary>
    /// Builds one std element from this object's settings, optionally copies the logo into
    /// byExportPath, appends the part list, and returns the element's XML text.
    /// </summary>
    internal string ToExportDesc(string byExportPath)
    {
        XmlDocument doc = new XmlDocument();
        XmlElement xElemCfg;

        string retxml = "";
        string exportDir = "";

        {
            // The element is created from doc but never added to it, so the LoadXml call below
            // does not discard it.
            xElemCfg = doc.CreateElement((("std")).Trim());
            //槽信息
            xElemCfg.SetAttribute("StdType", ((int)(CESEnum_StdType.std2dBarcode)).ToString());
            xElemCfg.SetAttribute("Name", this.Name);
            xElemCfg.SetAttribute("OtherCanDesign", (this.OtherCanDesign ? "1" : "0"));
            xElemCfg.SetAttribute("PartNum", this.PartNum.ToString());
            xElemCfg.SetAttribute("SplitChars", this.SplitChars);
            xElemCfg.SetAttribute("CodeType", ((int)(this.CodeType)).ToString());
            xElemCfg.SetAttribute("PartsDesc", this.PartsDesc);
            xElemCfg.SetAttribute("LogoName", this.LogoName);
            xElemCfg.SetAttribute("classFullName", this.ClassFullName);
            xElemCfg.SetAttribute("PureBarcode", (this.PureBarcode ? "1" : "0"));
            xElemCfg.SetAttribute("TextStyle", this.TextStyle);
            xElemCfg.SetAttribute("ErrorCorrectionLevel", ((int)this.ErrorCorrectionLevel).ToString());
            xElemCfg.SetAttribute("ProtectiveStrip", (this.ProtectiveStrip ? "1" : "0"));

            // The logo is copied only when LogoPath is set and the file exists; otherwise no
            // LogoExportPath attribute is written.
            if (!string.IsNullOrEmpty(this.LogoPath) && System.IO.File.Exists(this.LogoPath))
            {
                //拷贝要导出图片到临时文件夹
                exportDir = byExportPath;
                exportDir = exportDir + System.IO.Path.DirectorySeparatorChar + (("extmp").Trim());
                if (!System.IO.Directory.Exists(exportDir))
                {
                    System.IO.Directory.CreateDirectory(exportDir);
                }
                exportDir = exportDir + System.IO.Path.DirectorySeparatorChar + (("img"));
                if (!System.IO.Directory.Exists(exportDir))
                {
                    System.IO.Directory.CreateDirectory(exportDir);
                }
                exportDir = exportDir + System.IO.Path.DirectorySeparatorChar + (("std")).Trim();
                if (!System.IO.Directory.Exists(exportDir))
                {
                    System.IO.Directory.CreateDirectory(exportDir);
                }

                // The copy is named with the standard's Id and the logo name, and a file already
                // at that path is kept rather than overwritten.
                if (!((System.IO.File.Exists(exportDir + System.IO.Path.DirectorySeparatorChar + this.Id + "_" + this.LogoName))))
                {
                    System.IO.File.Copy(this.LogoPath, exportDir + System.IO.Path.DirectorySeparatorChar + this.Id + "_" + this.LogoName);
                }

                // The attribute holds the path relative to the export folder, beginning with a
                // separator.
                xElemCfg.SetAttribute("LogoExportPath", System.IO.Path.DirectorySeparatorChar + "extmp" + System.IO.Path.DirectorySeparatorChar + ("img") + System.IO.Path.DirectorySeparatorChar + "std" + System.IO.Path.DirectorySeparatorChar + this.Id + "_" + this.LogoName);
            }

            retxml = p6FBF_StdPartSelect2XML();

            if (retxml != "")
            {
                // The loaded root belongs to the same XmlDocument as xElemCfg, so it can be
                // appended directly without importing it.
                doc.LoadXml(retxml);
                XmlElement ppNode2 = doc.DocumentElement;
                xElemCfg.AppendChild(ppNode2);
            }

            return xElemCfg.OuterXml;
        }
    }

    /// <summary>
    /// Builds a StdParts element with one StdPart child per part, in list order, giving its name,
    /// id, number and base type as an integer.
    /// </summary>
    private string p6FBF_StdPartSelect2XML()
    {
        XmlDocument doc = new XmlDocument();
        {
            XmlElement xElemCfg;
            //选择的包段信息
            xElemCfg = doc.CreateElement("StdParts");
            XmlElement xElemRslt;
            for (int i = 0; i < m_Parts.Count; i++)
            {
                xElemRslt = doc.CreateElement("StdPart");
                xElemRslt.SetAttribute("PartName", m_Parts[i].PartName);
                xElemRslt.SetAttribute("PartId", m_Parts[i].PartId.ToString());
                xElemRslt.SetAttribute("No", m_Parts[i].No.ToString());
                xElemRslt.SetAttribute("BaseType", ((int)m_Parts[i].BaseType).ToString());
                xElemCfg.AppendChild(xElemRslt);
            }

            return xElemCfg.OuterXml;
        }
    }
}

/// <summary>
/// 2d条码标准数组
/// </summary>
public class ESStd2dBarCodes : BOList<ESStd2dBarCode>
{
}
