/*
 * Fetches a CAX data dictionary as XML from a COM entry object created by ProgID, and maps the
 * dictionary's column type codes to SQL Server column types, internal data types and base types.
 * GetCaxDD creates the entry object on first use and keeps it in a static field, so every later
 * call reuses it. getFieldInfo and GetCaxTables both start from that XML, except when getFieldInfo
 * is given an already parsed root. GetCAXData calls RefreshTable by reflection on an object the
 * caller supplies and hands back the local database file name it returns.
 */
using System;
using System.Xml;


/// <summary>
/// CAX 功能函数区（泛函，不依赖于Dpc）
/// </summary>
public static class CaxFunc
{

    #region 获取CAX DD

    #region 变量声明
    /// <summary>
    /// Created lazily by the first GetCaxDD call, then shared by all callers for as long as the
    /// static class lives.
    /// </summary>
    private static object ccce = null;
    #endregion

    public static string GetCaxDD(int caxType)
    {
        if (ccce == null)
        {
            Type cLoginType = Type.GetTypeFromProgID("CoCesCaxInterface.cCesCaxEntry");
            ccce = Activator.CreateInstance(cLoginType);
        }

        if (ccce == null)
        {
            throw new ESProgException("GetCaxDD() error, 'CoCesCaxInterface.cCesCaxEntry' 对象创建失败");
        }

        // Late-bound call of the COM method GetDD with the CAX type; its result is cast to string
        // and holds the dictionary XML.
        string caxDD = (string)ccce.GetType().InvokeMember("GetDD",
            System.Reflection.BindingFlags.InvokeMethod, null, ccce,
            new object[] { caxType }
        );

        // 客户端XmlDoc.LoadXml不能处理utf-16，需要转为utf-8才能解析
        return caxDD.Replace("utf-16", "utf-8");
    }

    #endregion

    #region 取CAX名物理表/逻辑表名称
    /// <summary>
    /// The '#' prefix is SQL Server's local temporary table naming, e.g. "PART" gives
    /// "#t_CAX_PART".
    /// </summary>
    public static string getCaxTabName_DB(string caxName) { return string.Format("#t_CAX_{0}", caxName); }

    /// <summary>
    /// Type goes before name, e.g. caxName "PART", CaxType "3" gives "CAXS_3_PART".
    /// </summary>
    public static string getLocCaxTabName(string caxName, string CaxType) { return string.Format("CAXS_{0}_{1}", CaxType, caxName); }

    /// <summary>
    /// Uses the enum's numeric value, so it builds the same name as the string overload given that
    /// number.
    /// </summary>
    public static string getLocCaxTabName(string caxName, CESEnum_CaxDocType caxDocType) { return string.Format("CAXS_{0}_{1}", ((int)caxDocType).ToString(), caxName); }
    #endregion

    #region 查CAX DD表中列对应的类型
    /// <summary>
    /// Returns the SQL column type and sets fldType to match. strLen matters only in the default
    /// branch, which covers CHAR, VARCHAR and any code not listed: 300 gives "nvarchar(300)", 9000
    /// gives "ntext".
    /// </summary>
    private static string GetFieldDataType(int fldDataType, ref CLDBCommon.ESDataTypes fldType, int strLen = 256)
    {
        string ret = "";

        switch ((CESEnum_CAXDataType)fldDataType)
        {
            case CESEnum_CAXDataType.CAXDD_DATATYPE_BOOL:
            case CESEnum_CAXDataType.CAXDD_DATATYPE_INTEGER:
            case CESEnum_CAXDataType.CAXDD_DATATYPE_ENUM:
            case CESEnum_CAXDataType.CAXDD_DATATYPE_REFINT:
                ret = "int";
                fldType = CLDBCommon.ESDataTypes.CESDataInt;
                break;
            case CESEnum_CAXDataType.CAXDD_DATATYPE_REAL:
                ret = "numeric(18,6)";
                fldType = CLDBCommon.ESDataTypes.CESDataReal;
                break;
            case CESEnum_CAXDataType.CAXDD_DATATYPE_DATE:
                ret = "datetime";
                fldType = CLDBCommon.ESDataTypes.CESDataDate;
                break;
            default:
                ret = strLen > 8000 ? "ntext" : string.Format("nvarchar({0})", strLen);
                fldType = CLDBCommon.ESDataTypes.CESDataString;
                break;
        }

        return ret;
    }
    #endregion

    #region 查CAX DD表中列的类型（MS SQL类型、长度）
    /// <summary>
    /// Without caxDDRoot, the dictionary is fetched from COM and parsed again on every call. The
    /// table is found by its name attribute anywhere under the root, then the column by any
    /// descendant element carrying that name. Results come back through the ref parameters.
    /// </summary>
    public static void getFieldInfo(string tName, string fName, ref CLDBCommon.ESDataTypes dataType,
        ref string innerType, ref int strLen, XmlElement caxDDRoot = null, int caxType = 0)
    {
        if (caxDDRoot == null)
        {
            string xmlStr_DD = CaxFunc.GetCaxDD(caxType);
            if (String.IsNullOrEmpty(xmlStr_DD)) throw new ESProgException("CaxDD is Empty.");
            XmlDocument XmlDoc = new XmlDocument();
            XmlDoc.LoadXml(xmlStr_DD);
            caxDDRoot = XmlDoc.DocumentElement;
        }

        // tName and fName are placed inside single-quoted XPath literals.
        XmlElement tab = (XmlElement)caxDDRoot.SelectSingleNode(string.Format(".//tab[@name='{0}']", tName));
        XmlElement col = (XmlElement)tab.SelectSingleNode(string.Format(".//*[@name='{0}']", fName));

        // A missing "dt" attribute reads as 0.
        int dt = Pubfunc.getNodeAttr(col, "dt", (int)0);
        // 256 is the length used for string-mapped codes other than CHAR and VARCHAR; for those
        // two, a missing strLen reads as 0 and gives "nvarchar(0)".
        int sl = 256;
        if (dt == (int)CESEnum_CAXDataType.CAXDD_DATATYPE_CHAR || dt == (int)CESEnum_CAXDataType.CAXDD_DATATYPE_VARCHAR)
            sl = Pubfunc.getNodeAttr(col, "strLen", (int)0);

        innerType = CaxFunc.GetFieldDataType(dt, ref dataType, sl);
    }
    #endregion

    #region 按CAX DD取表结构
    // 目前：CAX表结构只需获取对应的TABLE名称、列名称、类型和长度
    public static ESDBTables GetCaxTables(int caxType, string tabNames = "")
    {
        // The raw XML, the table-name filter and a true flag go to ESDBTableRepo.GetAllFromXml,
        // which builds the returned table set.
        string ddXml = GetCaxDD(caxType);

        ESDBTableRepo dbt = new ESDBTableRepo();
        ESDBTables tables = dbt.GetAllFromXml(ddXml, tabNames, true);
        return tables;
    }
    #endregion

    #region CAX数据类型转基础类型

    /// <summary>
    /// REAL counts as numeric here, DATE as date, and every other code, including unknown ones, as
    /// string.
    /// </summary>
    public static CESEnum_BaseType TransCaxDataTypeToBaseType(int dt)
    {
        CESEnum_BaseType t = CESEnum_BaseType.esBaseTypeNum;

        switch (dt)
        {
            case (int)CESEnum_CAXDataType.CAXDD_DATATYPE_BOOL:
            case (int)CESEnum_CAXDataType.CAXDD_DATATYPE_INTEGER:
            case (int)CESEnum_CAXDataType.CAXDD_DATATYPE_REAL:
            case (int)CESEnum_CAXDataType.CAXDD_DATATYPE_ENUM:
            case (int)CESEnum_CAXDataType.CAXDD_DATATYPE_REFINT:
                t = CESEnum_BaseType.esBaseTypeNum;
                break;
            case (int)CESEnum_CAXDataType.CAXDD_DATATYPE_DATE:
                t = CESEnum_BaseType.esBaseTypeDate;
                break;
            default:
                t = CESEnum_BaseType.esBaseTypeString;
                break;
        }
        return t;
    }
    #endregion

    #region 获取工艺数据（若本地工艺数据库有记录，则取之）
    /// <summary>
    /// Returns false without any call when tableNames is empty, and throws 35628 for a null caller.
    /// RefreshTable is looked up as a public method on the caller's runtime type and invoked with
    /// three arguments. A false result throws 35629, so the only return values are false for empty
    /// names and true on success.
    /// </summary>
    public static bool GetCAXData(object caxCaller, int docType, string tableNames, ref string localDbFileName)
    {
        if (string.IsNullOrEmpty(tableNames)) return false;

        if (caxCaller == null) throw new ESCustomedException(35628);

        Type cAxEntryType = caxCaller.GetType();
        System.Reflection.MethodInfo miOfRefreshTable = cAxEntryType.GetMethod("RefreshTable");

        string reason = "";
        // reason is passed by value inside the array, so whatever the callee writes to it is not
        // copied back into the local variable. localDbFileName is read back from the array after the call.
        var args = new object[] { tableNames, localDbFileName, reason };
        var ret = (bool)miOfRefreshTable.Invoke(caxCaller, args);
        // Reflection writes ref and out results back into the argument array, so the callee's file
        // name is read from slot 1.
        localDbFileName = (string)args[1];
        if (!ret) throw new ESCustomedException(35629, reason);
        return true;
    }
    #endregion

    #region 获取CAX某列SQL列类型
    /// <summary>
    /// Same mapping as GetFieldDataType, except that integer-like codes give "numeric" instead of
    /// "int" and no internal type is set.
    /// </summary>
    public static string GetSqlDataType_(int dataType, int l = 256)
    {
        string ret = "";

        switch (dataType)
        {
            case (int)CESEnum_CAXDataType.CAXDD_DATATYPE_BOOL:
            case (int)CESEnum_CAXDataType.CAXDD_DATATYPE_INTEGER:
            case (int)CESEnum_CAXDataType.CAXDD_DATATYPE_ENUM:
            case (int)CESEnum_CAXDataType.CAXDD_DATATYPE_REFINT:
                ret = "numeric";
                break;
            case (int)CESEnum_CAXDataType.CAXDD_DATATYPE_REAL:
                ret = "numeric(18,6)";
                break;
            case (int)CESEnum_CAXDataType.CAXDD_DATATYPE_DATE:
                ret = "datetime";
                break;
            default:
                ret = l > 8000 ? "ntext" : string.Format("nvarchar({0})", l);
                break;
        }

        return ret;
    }
    #endregion
}
