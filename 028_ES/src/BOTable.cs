/*
 * Keeps an in-memory, column-wise copy of one database table. Each BOFld holds one value per
 * record, and m_nRecordNum counts the records; the record-changing methods here (AddNewRecord,
 * InsertNewEmptyRecord, RemoveRecord, ClearValues, GetListFromRs) update both together. Callers
 * name the table with SetTableName before describing columns with AddField and AddAk, since
 * SetTableName empties the field set. Reads turn per-field filters into a parameterised WHERE
 * through GetWherePartByFilter and load rows with GetListFromRs. Writes turn field values into
 * cESParams through _SetParasFromFlds, run them on m_oDba between BeginTrans and EndTrans, and
 * call _MarkSaved so old values match what was stored.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using CLDBCommon;

/// <summary>
/// 功能：对数据库中的表的操作，在BOField的基础上加入表相关信息
/// </summary>
public class BOTable:BaseDBOperator
{

    #region ---成员属性---
    /// <summary>
    /// Physical table name. SetTableName also copies it into the display name, the alias and the
    /// view name whenever those arguments are empty strings, so the four names are equal unless set
    /// apart.
    /// </summary>
    private string m_sTableName = "";
    private string m_sViewName = "";
    private string m_sTableAlias = "";
    private string m_sTableNameDisp = "";
    /// <summary>
    /// Lower-case primary key field names joined by commas, in the order AddField registered them;
    /// two calls with isPk for "Id" then "Line" give "id,line". CheckUnique, _UpdateRecord2DB,
    /// Create's primary key clause and the duplicate-row check in GetListFromRs all read this list.
    /// </summary>
    private string m_sPkFlds = "";

    private const char FldSep = ',';
    private const int ErrNoBase = 10100;
    /// <summary>
    /// Number of alternate keys added so far, and also the id of the newest one. AddAk increments
    /// it before storing, so ids start at 1 and are the keys shared by m_oAks and m_oAkErrCodes.
    /// </summary>
    private short m_nAkNum = 0;
    /// <summary>
    /// Alternate key id to its lower-case, comma-separated field list, as given to AddAk after
    /// validation.
    /// </summary>
    private Dictionary<int, string> m_oAks = new Dictionary<int, string>();
    /// <summary>
    /// Alternate key id to the error code CheckKeyUnique reports when that key is duplicated; a
    /// stored 0 makes CheckKeyUnique fall back to ErrNo.duplicate_key (10104).
    /// </summary>
    private Dictionary<int, int> m_oAkErrCodes = new Dictionary<int, int>();
    /// <summary>
    /// Stored under the lower-cased field name. The OrdinalIgnoreCase comparer also lets lookups in
    /// any casing find the field, so "Name" and "name" reach the same BOFld.
    /// </summary>
    private Dictionary<string, BOFld> m_oFlds = new Dictionary<string, BOFld>(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Count of records in memory; it must match the number of values each BOFld holds, because the
    /// index-based methods read every field at the same index.
    /// </summary>
    private int m_nRecordNum = 0;
    /// <summary>
    /// Reset to false by ClearValues, ClearValuesAndFilter, GetOne, GetList and _MarkSaved.
    /// </summary>
    private bool m_bChanged = false;
    /// <summary>
    /// One entry per AddField call with a selfFk: Fk is the child column and Pk the referenced key
    /// column of the same table. Delete joins the table to itself on these pairs to refuse deleting
    /// rows that other rows still point to.
    /// </summary>
    private List<_BORela> m_oSelfRelas = new List<_BORela>();
    /// <summary>
    /// Database name. It stays null until SetTableName receives a non-empty db, and later calls
    /// with an empty db keep the earlier value.
    /// </summary>
    private string m_sDb;
    private string m_sDftOrderFlds = "";
    /// <summary>
    /// DBMS type whose delete syntax Delete follows; this can differ from the type of the
    /// connection in m_oDba.
    /// </summary>
    private DBMSTypes m_eFdsDbmsType;
    #endregion

    #region ---包含系统自动赋值规则名的字段---
    /// <summary>
    /// True for the system id rules whose generated ids are strings. _SetParasFromFlds uses this to
    /// choose DBHelper.GetSysId_s and treat "" as missing; every other rule goes through
    /// DBHelper.GetSysId and treats 0 as missing.
    /// </summary>
    private bool _IsStrSysId(CESEnum_SysId sysId)
    {
        bool isStr = false;
        switch (sysId)
        {
            case CESEnum_SysId.SysIdTmpId:
            case CESEnum_SysId.SysIdRuleId:
            case CESEnum_SysId.SysIdSesId:
            case CESEnum_SysId.SysIdLogId:
            case CESEnum_SysId.SysIdPiId:
            case CESEnum_SysId.SysIdWiId:
            case CESEnum_SysId.SysIdRcId:
            case CESEnum_SysId.SysIdPicNo:
            case CESEnum_SysId.SysIdLinkNo:
                isStr = true;
                break;
            default:
                break;
        }
        return isStr;
    }
    #endregion

    #region ---属性---

    #region ---表名---
    /// <summary>
    /// 物理表名（不带数据库名）
    /// </summary>
	public string TableName
    {
        get
        {
            return m_sTableName;
        }
    }


    /// <summary>
    /// 表名（带在别名，以便做FROM子句）
    /// </summary>
    public string TableSpec
    {
        // Both names are bracketed for the connection's DBMS first. The database part and its
        // separator are used only when m_sDb is not null, so a table with no database set yields
        // the bracketed table name alone.
        get
        {
            string db = m_sDb;
            string tb = m_sTableName;
            db = SqlHelper.AddSquareBrackets(m_sDb, dba.DBMSType);
            tb = SqlHelper.AddSquareBrackets(m_sTableName, dba.DBMSType);
            if( m_sDb != null)
            {
                return db + SqlHelper.DBNameSepTName(dba.DBMSType) + tb;
            }
            else
            {
                return tb;
            }
        }
    }
    #endregion

    #region ---视图名---
    /// <summary>
    /// 视图名
    /// </summary>
    public string ViewName
    {
        get
        {
            return m_sViewName;
        }
    }


    /// <summary>
    /// 视图名（带在别名，以便做FROM子句）
    /// </summary>
    public string ViewSpec
    {
        // Same construction as TableSpec but with the view name, which defaults to the table name;
        // reads such as GetOne and GetRs select from this spec.
        get
        {
            string db = m_sDb;
            string vw = m_sViewName;
            db = SqlHelper.AddSquareBrackets(m_sDb, dba.DBMSType);
            vw = SqlHelper.AddSquareBrackets(m_sViewName, dba.DBMSType);
            if( m_sDb != null)
            {
                return db + SqlHelper.DBNameSepTName(dba.DBMSType) + vw;
            }
            else
            {
                return vw;
            }
        }
    }
    #endregion


    #region ---其他表属性---

    /// <summary>
    /// 表的别名（若无别名，等于表名）
    /// </summary>
    public string TableAlias
    {
        get
        {
            return m_sTableAlias;
        }
    }


    /// <summary>
    /// 表的显示名称
    /// </summary>
    /// <value name=""></value>
    /// <returns></returns>
    public string TableNameDisp
    {
        get
        {
            return m_sTableNameDisp;
        }
    }


	/// <summary>
	/// 字段集，key为小写的字段名
	/// </summary>
	/// <value name=""></value>
	/// <returns></returns>
	public Dictionary<string,BOFld> Flds
    {
		// Returns the dictionary itself, keyed case-insensitively, so changes made through it are
		// seen by every method here.
		get
		{
			return m_oFlds;
		}
    }


    /// <summary>
    /// 由多个字段组成的主键，以逗号分隔
    /// </summary>
    public string PkFlds
    {
        get
        {
            return m_sPkFlds;
        }
    }


    /// <summary>
    /// 备用(Alternate)键数量
    /// </summary>
    public int AkNum
    {
        get
        {
            return m_nAkNum;
        }
    }


    /// <summary>
    /// 备用键（字符串型）备用关键字段ID为正数
    /// </summary>
    public Dictionary<int,string> Aks
    {
        get
        {
            return m_oAks;
        }
    }


    /// <summary>
    /// 当前记录数
    /// </summary>
    public int RecordNum
    {
        get
        {
            return m_nRecordNum;
        }
        // Writes the count only; the field value lists are not resized, so the methods that add or
        // remove records are the ones that keep both in step.
        set
        {
            m_nRecordNum = value;
        }
    }


    /// <summary>
    /// 判断自创建对象后或最后一次调用MarkSaved以后，对象是否发生过变化
    /// </summary>
    /// <value name=""></value>
    /// <returns></returns>
    public bool Changed
    {
        get
        {
            return m_bChanged;
        }
    }


    /// <summary>
    /// 存放表的数据库名
    /// </summary>
    /// <value name=""></value>
    /// <returns></returns>
    public string Db
    {
        get
        {
            return m_sDb;
        }
    }


    /// <summary>
    /// 缺省的排序字段，如"fld1 desc,fld2 asc"，可供GetList等方法使用
    /// </summary>
    /// <value name=""></value>
    /// <returns></returns>
    public string DftOrderFlds
    {
        get
        {
            return m_sDftOrderFlds;
        }
        set
        {
            m_sDftOrderFlds = value;
        }
    }


    /// <summary>
    /// 从.cod文件中读入的路径
    /// </summary>
    /// <value></value>
    /// <returns></returns>
    internal string SourceFilePath
    {
        get
        {
            // Directory under which _ReadFldFromRs places files for blob columns read as files.
            return m_sSourceFilePath;
        }
        set
        {
            m_sSourceFilePath = value;
        }
    }


    /// <summary>
    /// 用于创建何种类型的数据库时使用何种方式来确定字段的类型
    /// </summary>
    public CLDBCommon.DBMSTypes FdsDbmsType
    {
        get
        {
            return m_eFdsDbmsType;
        }
        set
        {
            m_eFdsDbmsType = value;
        }
    }
    #endregion
    #endregion


    #region ---私有方法---
    /// <summary>
    /// 关键字段及数据集初始化
    /// </summary>
    /// <history>
    /// 创建：2005/10/19
    /// </history> 
    private void _Init()
    {
        // Drops alternate keys, field definitions and self relations, so the table has no columns
        // until AddField is called again.
        m_oAks.Clear();
        m_oFlds.Clear();
        m_oSelfRelas.Clear();
    }
    #endregion


    #region ---对象公开方法

    /// <summary>
    /// 在调试中查看指定记录的信息
    /// </summary>
    /// <param name="flds"></param>
    /// <param name="split"></param>
    /// <history>
    /// 创建：2005/11/1
    /// </history> 
	public string ToString(int index = 0,string flds = "", string split = ",", bool valueOnly = false)
    {
        // Builds "alias=text" pairs for record index, joined by split. With fields Id=7 and
        // Name=Ann the result is "Id=7,Name=Ann", or "7,Ann" when valueOnly is true. An empty flds
        // walks every field in dictionary order.
        string s = "";
        if( flds == "" )
        {
            foreach( BOFld b in m_oFlds.Values )
            {
                if (s != "")
                {
                    s += split;
                }
                if (!valueOnly)
                {
                    s = s+ b.FldAlias + "=";
                }
                s += b.Text(index);
            }
        }
        else
        {
            // The list is lower-cased and split on commas only, without trimming; names that are
            // not defined, including ones with stray spaces, are skipped without error and keep
            // the given order otherwise.
            string[] fldArr = flds.ToLower().Split(',');
            for (int i=0; i< fldArr.Length; i++)
            {
                if (m_oFlds.ContainsKey(fldArr[i]))
                {
                    BOFld b = m_oFlds[fldArr[i]];
                    if (s != "")
                    {
                        s += split;
                    }
                    if (!valueOnly)
                    {
                        s = s + b.FldAlias + "=";
                    }
                    s += b.Text(index);
                }
            }
        }
        return s;
    }


    /// <summary>
    /// 设置表名
    /// </summary>
    /// <param name="tableName">要设置的表名</param>
    /// <param name="viewName">要设置的视图名</param>
    /// <param name="tableNameDisp">要设置的表的显示名称</param>
    /// <param name="tableAlias">要设置的表的别名</param>
    /// <param name="db">要设置的表所在的数据库名</param>
    public void SetTableName(string tableName, string viewName = "", string tableNameDisp = "", 
        string tableAlias = "", string db = "")
    {
        // Empty optional names fall back to tableName, e.g. SetTableName("orders") gives view,
        // alias and display name "orders". A non-empty db replaces m_sDb; an empty one leaves it
        // as it was. _Init runs last, so any fields defined before this call are lost.
        m_sTableName = tableName;
        m_sTableNameDisp = (tableNameDisp==""?tableName:tableNameDisp);
        m_sTableAlias = (tableAlias==""?tableName:tableAlias);
        m_sViewName = (viewName==""?tableName:viewName);
        if( db != "" )
        {
            m_sDb = db;
        }
        _Init();
    }


    /// <summary>
    /// 新增一个字段
    /// </summary>
    /// <param name="fldName">字段名</param>
    /// <param name="dataType">数据类型</param>
    /// <param name="fldNameDisp">显示出来的字段的名称</param>
    /// <param name="fldAlias">字段的别名</param>
    /// <param name="strLen">字段长度（使用于字符串型）</param>
    /// <param name="isPk">是否为主键</param>
    /// <param name="sysIdName">标识某字段名代表的系统自动赋值规则的英文名</param>
    /// <param name="isReadonly">是否只读</param>
    /// <param name="fldExpr">字段表达式</param>
    /// <param name="selfFk">用于同一个表中行之间的引用，selfFk表示引用的Pk，此字段为selfFk的上级</param>
    /// <param name="isAbstractFld">是否为记录摘要字段</param>
    /// <param name="blobIsFile"></param>
    /// <param name="dftBlobFileName">对于Blob字段，缺省写入的文件名</param>
    /// <param name="dec">小数的位数</param>
    /// <param name="innerType">数据库自身的类型</param>
    /// <param name="noRead">不读取该字段</param>
    /// <param name="isIdentity">自动增长的字段</param>
    /// <param name="dftWhenNull">当不给该字段创建值时是否在字段上设置默认值</param>
    /// <param name="noDftOfDatetime">创建值时是否在datetime型且没有传入值时，不给该字段设置默认值</param>
    /// <param name="blobFileExt">缺省情况下存放Blob字段中的文件的扩展名</param>
    public void AddField(string fldName, CLDBCommon.ESDataTypes dataType = CLDBCommon.ESDataTypes.ftText,
                         string fldNameDisp = "", string fldAlias = "", int strLen = 0, bool isPk = false,
                         CESEnum_SysId sysIdName = CESEnum_SysId.none,
                         bool isReadonly = false, string fldExpr = "", string selfFk = "", 
                         int selfFkPrompt = 0, bool isAbstractFld = false, bool blobIsFile = true, string dftBlobFileName = "",
                         int dec = 0, string innerType = "", string collate = "", bool noRead = false, 
                         bool isIdentity = false, bool dftWhenNull=true, bool noDftOfDatetime=true, string blobFileExt = "", bool asterisk = false,
                         bool encrypted = false, bool isHierarchyid = false)
    {
        // A name already present, in any casing, is ignored entirely: the first definition wins,
        // and the duplicate's isPk and selfFk are not registered.
        string lowFn = fldName.ToLower();
        if (m_oFlds.ContainsKey(lowFn))
        {
            return;
        }
        // The callers' other type names fall to the five kinds read here: Date is ftDate, Text is ftText,
        // and Long, BIGINT and Boolean are ftInt.
        if (dataType == CLDBCommon.ESDataTypes.Date) dataType = CLDBCommon.ESDataTypes.ftDate;
        else if (dataType == CLDBCommon.ESDataTypes.Text) dataType = CLDBCommon.ESDataTypes.ftText;
        else if (dataType == CLDBCommon.ESDataTypes.Long || dataType == CLDBCommon.ESDataTypes.BIGINT
            || dataType == CLDBCommon.ESDataTypes.Boolean) dataType = CLDBCommon.ESDataTypes.ftInt;
        // Default-on-null is kept for every type except dates when noDftOfDatetime is true; with
        // both flags at their defaults a date field ends with UseDefaultWhenNull false.
        bool useDft = dftWhenNull;
        if (dftWhenNull)
        {
            if (noDftOfDatetime && dataType == CLDBCommon.ESDataTypes.ftDate)
            {
                // 不对datetime型赋默认值
                useDft = false;
            }
        }
        // Empty display name, alias and expression each fall back to fldName, so FldNames with
        // useFldExpr emits the plain name unless an expression was given.
        BOFld fld = new BOFld()
        {
            FldName = fldName,
            DataType = dataType,
            FldNameDisp = (fldNameDisp == "" ? fldName : fldNameDisp),
            FldAlias = (fldAlias == "" ? fldName : fldAlias),
            ReadOnly = isReadonly,
            SysIdName = sysIdName,
            IsPk = isPk,
            Len = strLen,
            FldExpr = (fldExpr == "" ? fldName : fldExpr),
            IsAbstractFld = isAbstractFld,
            BlobIsFile = blobIsFile,
            DftBlobFileName = dftBlobFileName,
            Dec = dec,
            InnerType = innerType,
            Collate = collate,
            NoRead = noRead,
            IsIdentity = isIdentity,
            UseDefaultWhenNull = useDft, 
            BlobFileExt = blobFileExt, 
            Asterisk = asterisk,
            Encrypted = encrypted,
            IsHierarchyid = isHierarchyid
        };
        m_oFlds.Add(lowFn, fld);
        // Primary key fields are appended to m_sPkFlds in call order, which is also the column
        // order of Create's primary key clause.
        if( isPk )
        {
            if( m_sPkFlds == "" )
            {
                m_sPkFlds = lowFn;
            }
            else
            {
                m_sPkFlds = m_sPkFlds + "," + lowFn;
            }
        }
        // The referenced key name is lower-cased but not checked here; Delete later reads
        // m_oFlds[fk] for the child column's display name.
        if( selfFk != "" )
        {
            m_oSelfRelas.Add(new _BORela()
            {
                Pk = selfFk.ToLower(),
                Fk = lowFn,
                Prompt = selfFkPrompt
            });
        }
    }


    /// <summary>
    /// 增加一个备用键（用字符串代表的备用键名）
    /// </summary>
    /// <param name="fldsInKey">关键字名称，可以是多个，逗号分隔</param>
    /// <param name="errCode">当必备关键字值有重复时，返回的错误代码</param>
    /// <history>
    /// 创建：2005/11/5
    /// </history> 
    public bool AddAk( string fldsInKey , int errCode = 0)
    {
        // Every listed name is lower-cased and checked. All unknown ones are gathered into a
        // single error, so "code,xx" with xx undefined reports "xx"; the method then returns false
        // without adding the key.
        string akStr = fldsInKey.ToLower();

        // 检验关键字是否有效
        string[] fldArr = akStr.Split(',');
        string sFlds = "";
        foreach (string sf in fldArr)
        {
            if (!m_oFlds.ContainsKey(sf))
            {
                if (sFlds != "")
                {
                    sFlds += ",";
                }
                sFlds += sf;
            }
        }
        if (sFlds != "")
        {
            SetErr((int)ErrNo.fld_not_defined, CESEnum_ErrType.ParameterError, new String[1] { sFlds });
            return false;
        }
        // The new id is recorded with its error code and written into each member field's AkId; a
        // field placed in two alternate keys keeps the later id.
        m_nAkNum++;
        m_oAks.Add(m_nAkNum, akStr);
        m_oAkErrCodes.Add(m_nAkNum, errCode);
        for (int i = 0; i < fldArr.Length; i++)
        {
            m_oFlds[fldArr[i]].AkId = m_nAkNum;
        }
        return true;
    }


    /// <summary>
    /// 增加一个或几个新记录
    /// </summary>
    /// <param name="num">要新增的记录数</param>
    /// <returns>新增的最后一个记录的下标</returns>
    public int AddNewRecord(int num = 1)
    {
        // Appends num null values to every field and returns the last new index: with 3 records
        // and num 2 the records become 5 and the result is 4.
        foreach (BOFld fld in m_oFlds.Values)
        {
            fld.AddValues(null, false, num);
        }
        m_nRecordNum = m_nRecordNum + num;
        return m_nRecordNum - 1;
    }


    /// <summary>
    /// 在指定的位置插入一个或几个空的新记录
    /// </summary>
    /// <param name="at">位置</param>
    /// <param name="before">插入到指定位置之前还是之后</param>
    /// <param name="num">插入的记录数</param>
    /// <returns>插入的第1个记录的下标</returns>
    public int InsertNewEmptyRecord( int at, bool before = true, int num = 1 )
    {
        // A negative position becomes 0. An empty table appends instead and returns 0. A position
        // past the end is pulled back to the last record, so with 5 records, at 9 and before
        // false, at becomes 4 and the first new record is index 5.
        if (at < 0)
        {
            at = 0;
        }
        if (m_nRecordNum == 0)
        {
            AddNewRecord(num);
            return 0;
        }
        else if (at >= m_nRecordNum)
        {
            at = m_nRecordNum - 1;
        }
        int newi = before ? at : at + 1;
        foreach( BOFld fld in m_oFlds.Values )
        {
            fld.InsertValues(at: at, v: null, before: before, num: num);
        }
        m_nRecordNum = m_nRecordNum + num;
        return newi;
    }


    /// <summary>
    /// 删除多个记录
    /// </summary>
    /// <param name="at">要删除的记录的位置索引（起始）</param>
    /// <param name="num">删除的记录数</param>
    /// <history>创建：2005/12/2</history> 
    public void RemoveRecord(int at, int num = 1)
    {
        // Removing from an empty table does nothing. The start is clamped into 0..RecordNum-1
        // before num is capped; with 5 records, at 3 and num 10, records 3 and 4 go and 3 remain.
        if (m_nRecordNum == 0)
        {
            return;
        }
        if (at < 0)
        {
            at = 0;
        }
        if (at > m_nRecordNum - 1)
        {
            at = m_nRecordNum - 1;
        }
        // num is capped at RecordNum - at, so the range never runs past the end.
        if (num > m_nRecordNum - at)
        {
            num = m_nRecordNum - at;
        }
        foreach (BOFld fld in m_oFlds.Values)
        {
            fld.RemoveValues(at, num);
        }
        m_nRecordNum = m_nRecordNum - num;
    }


    /// <summary>
    /// 判断指定字段名是否为该表的字段
    /// </summary>
    /// <param name="fldName">字段名</param>
    /// <history>创建：2005/12/15</history> 
    private void _CheckFldName(string fldName) 
    {
        // Throws ESProgException naming the field and table when the name is not defined; callers
        // lower-case the name first.
        if (!m_oFlds.ContainsKey(fldName))
        {
            throw new ESProgException(string.Format("Field '{0}' not defined in table '{1}'", fldName , TableName));
        }
    }


    /// <summary>
    /// 返回指定字段的文本值
    /// </summary>
    /// <param name="fldName">字段名</param>
    /// <param name="i">记录序号（索引）</param>
    /// <returns>指定字段的文本值</returns>
    /// <history>创建：2005/11/11</history> 
    public string GetFldText(string fldName, int i = 0)
    {
        // Lower-cases the name, resolves it through _ValidField (which throws on unknown names)
        // and returns the field's text form for record i.
        string f = fldName.ToLower();
        BOFld fld = _ValidField(f);
        return fld.Text(i);
    }


    /// <summary>
    /// 返回指定字段的值
    /// </summary>
    /// <param name="fldName">字段名</param>
    /// <param name="i">记录序号（索引）</param>
    /// <param name="oldValue">若为true则取字段的OldValue，否则取Value</param>
    /// <returns>指定字段的值</returns>
    /// <history>创建：2005/11/11</history> 
    public T GetFldValue<T>(string fldName, int i = 0, bool oldValue = false)
    {
        // A null value becomes 1899-12-30 for date fields and default(T) for all others. Non-null
        // values are cast with (T), which unboxes, so T must match the stored runtime type
        // exactly; an int held in the field cannot be read as long.
        string f = fldName.ToLower();
        BOFld fld = _ValidField(f);
        object v = fld.Value(i, oldValue);
        if (v == null)
        {
            if (fld.DataType == CLDBCommon.ESDataTypes.ftDate)
            {
                // 为了与es3兼容，1899-12-30数据库和类里还是存null，但是传给调用方时，给默认值
                v = new DateTime(1899, 12, 30);
                return (T)v;
            }
            else
            {
                return default(T);
            }
        }
        
        return (T)v;
    }
    /// <summary>
    /// Untyped value read without the null-date substitution; SetFldValue uses it to fetch the
    /// current old value of an existing record.
    /// </summary>
    private object _GetFldValue(string fldName, int i = 0, bool oldValue = false){
        string f = fldName.ToLower();
        BOFld fld =  _ValidField( f );
        return fld.Value(i, oldValue);
    }


    /// <summary>
    /// 返回指定字段的源数据
    /// </summary>
    /// <param name="fldName">字段名</param>
    /// <param name="i">记录序号（索引）</param>
    /// <returns>指定字段的源数据</returns>
    /// <history>创建：2005/11/11</history> 
    public string GetFldSource(string fldName, int i = 0)
    {
        // A null source is returned as "" rather than null; otherwise the source object's
        // ToString.
        string f = fldName.ToLower();
        BOFld fld = _ValidField(f);
        if (fld.Source(i) == null)
        {
            return "";
        }
        else
        {
            return fld.Source(i).ToString();
        }
    }


 
    /// <summary>
    /// 设置字段值的过滤条件
    /// </summary>
    /// <param name="fldName">字段名</param>
    /// <param name="v">字段值，请注意文本类型的值无需旁加单引号</param>
    /// <param name="op">运算符</param>
    /// <param name="v1">字段值</param>
    /// <param name="plainText">字段值是否为纯文本</param>
    /// <history>创建：2005/12/16</history> 
    public void SetFilter(string fldName, object v, string op = "=", object v1 = null, bool plainText = false)
    {
        // The field's filter holds the operator and values; GetWherePartByFilter later turns every
        // field whose filter op is non-empty into one parenthesised clause.
        string f = fldName.ToLower();
        _CheckFldName(f);
        m_oFlds[f].SetFilter(v, op, v1, plainText);
    }


    public void SetFilterNullOrEmpty(string fldName)
    {
        string f = fldName.ToLower();
        _CheckFldName(f);
        // Uses the "empty" operator, which GetWherePartByFilter renders as "column is null or
        // column=''".
        m_oFlds[f].SetFilter("", "empty", null);
    }


    /// <summary>
    /// 设置字段值的过滤条件
    /// </summary>
    /// <param name="fldName">字段名</param>
    /// <param name="values">字段值（可以是多个，逗号分隔）</param>
    /// <param name="splitChar">values的分隔符</param>
    /// <param name="notIn">若为true即为not in 过滤</param>
    /// <returns></returns>
    /// <history>创建：2021/1/28</history> 
    public void SetFilterIn(string fldName, string values, bool notIn = false, char splitChar = ',')
    {
        // An empty list with notIn means nothing to exclude, so no filter is set. An empty list
        // without notIn still splits into one "" element and becomes an "=" filter on that parsed
        // value. "1,2,3" on an int field gives op "in" with 1 as the first value and 2 and 3
        // added.
        if (string.IsNullOrEmpty(values))
        {
            if (notIn)
            {
                // 没有不在当然不过滤
                return;
            }
        }
        if (values == null)
        {
            values = "";
        }
        string lowFldName = fldName.ToLower();
        string op = notIn ? "not in" : "in";
        BOFld f = _ValidField(lowFldName);
        var arr = values.Split(splitChar);

        // 值只有1个的情况
        if (arr.Length == 1)
        {
            op = notIn ? "<>" : "=";
        }

        f.SetFilter(_ParseFilterValue(arr[0], f.DataType), op);
        for (int i = 1; i < arr.Length; i++)
        {
            f.AddValue2Filter(_ParseFilterValue(arr[i], f.DataType));
        }
    }


    /// <summary>
    /// Converts one filter text to the field's type: int for ftInt, decimal for ftDouble, DateTime
    /// for ftDate, and the text itself for ftText or any other type. A failed parse yields null, so
    /// "12x" on an int field filters on null.
    /// </summary>
    private object _ParseFilterValue(string s, CLDBCommon.ESDataTypes ft)
    {
        object v = null;
        bool ok = false;
        switch (ft)
        {
            case CLDBCommon.ESDataTypes.ftText:
                // string
                v = s;
                break;
            case CLDBCommon.ESDataTypes.ftInt:
                int i = 0;
                ok = int.TryParse(s, out i);
                if (ok)
                    v = i;
                break;
            case CLDBCommon.ESDataTypes.ftDouble:
                decimal dec = 0.0M;
                ok = decimal.TryParse(s, out dec);
                if (ok)
                    v = dec;
                break;
            case CLDBCommon.ESDataTypes.ftDate:
                DateTime dt;
                ok = DateTime.TryParse(s, out dt);
                if (ok)
                    v = dt;
                break;
            default:
                v = s;
                break;
        }
        return v;
    }


	/// <summary>
	/// 为字段的过滤条件再添加一个值
	/// </summary>
	/// <param name="fldName">字段名</param>
	/// <param name="v">字段值，请注意文本类型的值无需旁加单引号，而不是sql里的值形式</param>
	/// <history>创建：2017/6/28</history> 
	public void AddValue2Filter(string fldName, object v)
    {
        // Appends one more value to the field's existing filter; GetWherePartByFilter joins extra
        // values with OR for most operators and with AND for "not like".
        string lowFn = fldName.ToLower();
        _CheckFldName(lowFn);
        m_oFlds[lowFn].AddValue2Filter(v);
    }

	#region ---字段赋值---
	/// <summary>
	/// 同时设置字段值的值与旧值
	/// </summary>
	/// <param name="fldName">字段名</param>
	/// <param name="v">字段值，注意，字符串值请不要再加先后单引号</param>
	/// <param name="index">要设置的记录的索引</param>
	/// <param name="fromDB">为true则表示该值从数据库中来</param>
	/// <param name="source">该字段的源值</param>
	/// <param name="valueState">该字段值的状态</param>
	/// <param name="checkValueType">是否检查值的合理性，检查其是否与字段类型一致</param>
	/// <param name="checkValueLength">是否检查值的长度</param>
	/// <param name="getOldV">是否在赋值的同时赋旧值；若在循环中对大量记录赋值，且不涉及旧值对比及恢复，则不看旧值效率会极大提高</param>
	public void SetFldValue(string fldName, object v, int index=0, bool fromDB=false, object source = null, 
    Enum_FldValueState valueState = Enum_FldValueState.normal,bool checkValueType = true, 
    bool checkValueLength = false, bool getOldV = true)
    {
        // With getOldV false, null is passed as the old value, which skips the extra read per call
        // for bulk assignment.
        object ov = null;
        if (getOldV)
        {
            // The old value is read only for an existing index; out-of-range index gets v as its
            // old value when fromDB, otherwise null.
            if (index >= 0 && index < RecordNum)
            {
                ov = _GetFldValue(fldName, index, true);
            }
            else
            {
                ov = fromDB ? v : null;
            }
        }
        // Continues in the overload that takes an explicit old value, which also grows the record
        // list when index is past the end.
        SetFldValue(fldName, v, ov, index, source, valueState, checkValueType, checkValueLength);
    }


    /// <summary>
    /// 设置DateTIME型的指定字段为当前时间
    /// </summary>
    /// <param name="fldName">字段名</param>
    /// <param name="index">记录索引</param>
    public void SetFldValueCurrentTime(string fldName, int index = 0)
    {
        // Only date fields are accepted; any other type throws ESUserInputException with the table
        // and field display names.
        string fNameLower = fldName.ToLower();
        BOFld fld = _ValidField(fNameLower);

        // 必须是时间类型的字段
        if (fld.DataType != ESDataTypes.ftDate)
        {
            throw new ESUserInputException((int)ErrNo.is_not_date, TableNameDisp + "." + fld.FldNameDisp);
        }

        // 使用数据库内置的时间函数
        SetFldValue(fldName, SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, dba.DBMSType), index, valueState: Enum_FldValueState.plainText);
    }


	/// <summary>
	/// 设置字段值
	/// </summary>
	/// <param name="fldName">字段名</param>
	/// <param name="v">字段值，请注意文本类型的值无需旁加单引号</param>
	/// <param name="oldV">旧值</param>
	/// <param name="index">要设置的记录的索引</param>
	/// <param name="source">文本的源文本</param>
	/// <param name="valueState">该字段值的状态</param>
	/// <param name="checkValueType">是否检查值的合理性，检查其是否与字段类型一致</param>
	/// <param name="checkValueLength">是否检查值的长度</param>
	/// <returns></returns>
	/// <history>创建：2005/11/10</history> 
	public void SetFldValue(string fldName, object v, object oldV, int index=0 ,object source = null,
        Enum_FldValueState valueState = Enum_FldValueState.normal, bool checkValueType = true, 
        bool checkValueLength = false)
    {
		// The length test runs only when checkValueLength is set and the field is text with a
		// positive Len; with Len 10 a value of 11 characters throws string_too_long before
		// anything is stored.
		string f = fldName.ToLower();
        BOFld fld = _ValidField(f);
        if( checkValueLength )
        {
            if( fld.DataType == CLDBCommon.ESDataTypes.ftText && fld.Len > 0 )
            {
                int len = fld.Len;
                if( v != null && v.ToString().Length > fld.Len )
                {
                    throw new ESUserInputException((int)ErrNo.string_too_long ,
                        TableNameDisp + "." + fld.FldNameDisp , len.ToString() , v.ToString());
                }
            }
        }
        // An index past the end grows every field first: with 2 records and index 4,
        // AddNewRecord(3) makes 5 records so index 4 exists.
        if (index >= m_nRecordNum)
        {
            AddNewRecord( index - (m_nRecordNum-1) );
        }
        fld.SetValue(v, oldV, index, source, valueState, checkValueType);
    }
    #endregion


	#region ---从文件中读取指定Blob字段的值---
	/// <summary>
	/// Only blob fields are accepted. The value is set to "" and the given path is kept as the
	/// source, which _SetBlobCol reads when the record is written.
	/// </summary>
	public void SetFldBlob(string fldName, string source, int index=0)
    {
		string f = fldName.ToLower();
		BOFld fld = _ValidField(f);
        if( fld.DataType != ESDataTypes.ftBlob )
        {
            throw new ESProgException(string.Format("Field '{0}' in table '{1}' is not a blob, cannot use 'SetFldBlob'" , fldName , TableName));
        }
		SetFldValue(f, "", index, source: source);
	}
	#endregion

    #region ---字段属性---
    /// <summary>
    /// 返回以逗号分隔的所有字段名字符串
    /// </summary>
    /// <param name="fldPrefix"></param>
    /// <param name="asAlias"></param>
    /// <param name="useFldExpr"></param>
    /// <param name="excludeReadOnly"></param>
    /// <param name="pkOnly"></param>
    /// <param name="flds"></param>
    /// <param name="dispNameAsAlias"></param>
    /// <returns></returns>
    public string FldNames(EnumFldPrefix fldPrefix = EnumFldPrefix.none, bool asAlias = false, bool useFldExpr = false, 
    bool excludeReadOnly = false, bool pkOnly = false, string flds = "", bool dispNameAsAlias = false, bool abstractOnly = false,
    bool includeNoRead = false, bool addBracket = false, bool excludeIdentity = false, bool showWithAsterisk = true)
    {
        // Builds a comma-separated select list. An explicit flds list is validated and kept in its
        // order with no filtering flags applied; otherwise every field is visited and the
        // exclusion flags apply. Fields marked Asterisk become a literal "'******' as [name]"
        // unless showWithAsterisk is false.
        System.Text.StringBuilder oFldNames = new System.Text.StringBuilder();
        bool first = true;
        // The prefix comes from the table, view or alias name; with fields id and name and prefix
        // tableName on table t, the list reads "t.id,t.name".
        string prefix = "";
        switch (fldPrefix)
        {
            case EnumFldPrefix.tableName:
                prefix = TableName + ".";
                break;
            case EnumFldPrefix.viewName:
                prefix = ViewName + ".";
                break;
            case EnumFldPrefix.tableAlias:
                prefix = TableAlias + ".";
                break;
        }
        string fn = "";
        if( flds != "" )
        {
            string[] fldArr = flds.ToLower().Split(',');
            for( int i = 0 ; i < fldArr.Length; i++)
            {
                // Unknown names in the explicit list throw through _ValidField instead of being
                // skipped.
                BOFld fld = _ValidField( fldArr[i] );
                if( i > 0 )
                {
                    oFldNames.Append(",");
                }
                // The masked column keeps its name as the alias so the result set still has that
                // column, while the real value is never selected.
                if( showWithAsterisk && fld.Asterisk)
                {
                    // 显示 "******" as XXX
                    fn = fld.FldName;
                    if( asAlias && fld.FldAlias != "" )
                    {
                        fn = dispNameAsAlias ? fld.FldNameDisp : fld.FldAlias;
                    }
                    oFldNames.Append(string.Format("'{0}' as {1}", "******", SqlHelper.AddSquareBrackets(fn, dba.DBMSType)));
                }
                else
                {
                    // 显示真实字段名
                    fn = prefix + (addBracket ? SqlHelper.AddSquareBrackets(fld.FldName, dba.DBMSType) : fld.FldName);
                    // An expression replaces the column only when it differs from the name; the
                    // prefix and brackets are not added to the expression.
                    if (useFldExpr && fld.FldExpr != fld.FldName)
                    {
                        oFldNames.Append(fld.FldExpr);
                    }
                    else
                    {
                        oFldNames.Append(fn);
                    }
                    // Aliases use the display name when dispNameAsAlias is set, otherwise
                    // FldAlias; both are bracketed for the DBMS.
                    if (asAlias && fld.FldAlias != "" )
                    {
                        oFldNames.Append(" as " + SqlHelper.AddSquareBrackets(
                            dispNameAsAlias ? fld.FldNameDisp : fld.FldAlias, dba.DBMSType));
                    }
                }
            }
        }
        else
        {
			// Each exclusion flag is checked in turn; by default fields marked NoRead are left out
			// of the list.
			foreach (BOFld fld in m_oFlds.Values)
			{
				if (excludeReadOnly && fld.ReadOnly)
				{
					continue;
				}
				if (pkOnly && !fld.IsPk)
				{
					continue;
				}
				if (abstractOnly && !fld.IsAbstractFld)
				{
					continue;
				}
				if (!includeNoRead && fld.NoRead)
				{
					continue;
				}
				if( excludeIdentity && fld.IsIdentity)
				{
					continue;
				}
				if( !first )
				{
					oFldNames.Append(",");
				}
				if( showWithAsterisk && fld.Asterisk)
				{
					// 显示 "******" as XXX
					fn = fld.FldName;
					if( asAlias && fld.FldAlias != "" )
					{
						fn = dispNameAsAlias ? fld.FldNameDisp : fld.FldAlias;
					}
					oFldNames.Append(string.Format("'{0}' as {1}", "******", SqlHelper.AddSquareBrackets(fn, dba.DBMSType)));
					first = false;
				}
				else
				{
					// 显示真实字段名
					fn = prefix + (addBracket ? SqlHelper.AddSquareBrackets(fld.FldName, dba.DBMSType) : fld.FldName);
					// Here the expression is compared after DBHelper._pureFldName, while the
					// explicit-list branch compares the raw expression text.
					if (useFldExpr && DBHelper._pureFldName(fld.FldExpr, dba.DBMSType) != fld.FldName)
					{
						oFldNames.Append(fld.FldExpr);
					}
					else
					{
						oFldNames.Append(fn);
					}
					if (asAlias && fld.FldAlias != "")
					{
						oFldNames.Append(" as " + SqlHelper.AddSquareBrackets(
							dispNameAsAlias ? fld.FldNameDisp : fld.FldAlias, dba.DBMSType));
					}
					first = false;
				}
			}
        }
        return oFldNames.ToString();
    }


    /// <summary>
    /// 清空所有字段的过滤条件
    /// </summary>
    /// <history>创建：2006/1/7</history> 
    public void ClearFilter()
    {
        // Clears every field's filter so the next read has no WHERE conditions.
        foreach( BOFld fld in m_oFlds.Values )
        {
            fld.ClearFilter();
        }
    }


    /// <summary>
    /// 清空所有的字段值，如此就成了空对象了
    /// </summary>
    public void ClearValues()
    {
        // Values go but field definitions and filters stay; the record count and change flag are
        // reset.
        foreach( BOFld fld in m_oFlds.Values )
        {
            fld.ClearValues();
        }
        m_nRecordNum = 0;
        m_bChanged = false;
    }


    /// <summary>
    /// 清空所有的字段值和过滤条件
    /// </summary>
    /// <history>创建：2006/1/7</history> 
    public void ClearValuesAndFilter()
    {
        // Does both resets in a single pass over the fields.
        foreach( KeyValuePair<string,BOFld> pair in m_oFlds )
        {
            pair.Value.ClearValues();
            pair.Value.ClearFilter();
        }
        m_nRecordNum = 0;
        m_bChanged = false;
    }
    #endregion


    #region ---数据库更新---

    #region ---创建SQL语句---


    /// <summary>
    /// （偏重于插入性能的）数据插入
    /// </summary>
    /// <param name="index">要插入的记录的索引，-1表示全部插入</param>
    /// <param name="flds">以逗号分隔的字段名</param>
    /// <param name="checkUnique">是否要检查Unique</param>
    /// <param name="useTrans">调用者将“数据库数据修改操作”放在一个事务中，BOTable的方法中不再使用事务，useTrans是前面已经创建的事务</param>
    /// <param name="checkStrLen">是否检查字符串长度</param>
    /// <param name="generateSysId">是否生产系统自动赋值的字段的值</param>
    /// <returns></returns>
    public bool Add2DB(int index = -1, string flds = "", bool checkUnique = true, int useTrans = -1, bool checkStrLen = false,
        bool generateSysId = true)
    {
        // No records means nothing to insert and counts as success. With one record and index -1
        // the single-record path is taken, which also writes blobs by primary key.
        if( m_nRecordNum <= 0)
        {
            return true;
        }
        bool sFlag = false;
        if( m_nRecordNum == 1 && index == -1 )
        {
            index = 0;
        }
        if (index == -1)
        {
            bool ok = true;
            // The default column list excludes read-only and identity fields, includes NoRead ones
            // and skips masking, so stored values are written as they are.
            string plainFlds = flds == "" ? FldNames(excludeReadOnly: true, includeNoRead: true, excludeIdentity: true, showWithAsterisk: false) : flds;
            // 如果有blob字段，只能分条插入
            bool hasBlobFld = false;
            // Any blob column in the list forces one insert per record, because blobs are written
            // after each insert using that record's key.
            string[] arr = plainFlds.ToLower().Split(',');
            foreach (var fn in arr)
            {
                BOFld f;
                if (Flds.TryGetValue(fn, out f))
                {
                    if (f.DataType == ESDataTypes.ftBlob)
                    {
                        hasBlobFld = true;
                        break;
                    }
                }
            }
            if (hasBlobFld)
            {
                // 分条插入                
                for (int i = 0; i < m_nRecordNum; i++)
                {
                    // The && short-circuits: after the first failed record, later records are not
                    // attempted.
                    ok = ok && _AddRecord2DB(i, flds, checkUnique, useTrans);
                }
            }
            else
            {
                // 不含blob, 批量插入
                cESParams wheres = new cESParams();
                cESParams blobs = new cESParams();
                bool blobChanged = false;
                try
                {
                    // Records failing the uniqueness check are skipped and make the result false,
                    // while the rest are still inserted; a parameter-building failure returns
                    // false at once with nothing inserted.
                    for (int i = 0; i < m_nRecordNum; i++)
                    {
                        if (checkUnique)
                        {
                            if (!CheckUnique(i))
                            {
                                ok = false;
                                continue;
                            }
                        }
                        // Parameters of every record accumulate in one wheres collection, with
                        // generated system ids and checkStrLen applied per record, and go to
                        // InsertTable in a single call.
                        if (!_SetParasFromFlds(plainFlds, ref wheres, ref blobs, ref blobChanged, i, generateSysId: generateSysId, checkStrLen: checkStrLen))
                        {
                            return false;
                        }
                        // Each record is marked saved as soon as its parameters are built, before
                        // InsertTable runs.
                        _MarkSaved(i);
                    }
                    // sFlag goes by ref to BeginTrans and CommitTrans, and its final value to
                    // EndTrans in finally; every write method here follows this pattern.
                    BeginTrans(ref sFlag);
                    // A useTrans other than -1 is the caller's transaction id and is handed to
                    // InsertTable.
                    if (useTrans != -1)
                    {
                        m_oDba.InsertTable(TableName, wheres, m_sDb, useTrans: useTrans);
                    }
                    else
                    {
                        m_oDba.InsertTable(TableName, wheres, m_sDb);
                    }
                    CommitTrans(ref sFlag);
                }
                catch (ESUserInputException userex)
                {
                    throw userex;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally
                {
                    EndTrans(sFlag);
                }
            }
            return ok;
        }
        return _AddRecord2DB(index, flds, checkUnique, useTrans);
    }


    /// <summary>
    /// 根据给定的第index个记录向数据库中插入一个新的记录
    /// </summary>
    /// <param name="index">第index个记录</param>
    /// <param name="flds">要写入的字段名（对应于对象的字段名）</param>
    /// <param name="checkUnique">是否检查关键字是否有重复</param>
    /// <param name="useTrans">调用者将“数据库数据修改操作”放在一个事务中，BOTable的方法中不再使用事务，useTrans是前面已经创建的事务</param>
    /// <returns></returns>
    protected bool _AddRecord2DB(int index = 0, string flds = "", bool checkUnique = true, int useTrans = -1)
    {
        // Order: uniqueness check, parameter build (which may generate system ids and updtime),
        // insert, blob write, commit, then _MarkSaved. Any exception is recorded with SetErr and
        // turned into false.
        bool sFlag = false;
        try
        {
            if (checkUnique && !CheckUnique(index))
            {
                return false;
            }

            cESParams wheres = new cESParams();
            cESParams blobs = new cESParams();
            string plainFlds = flds == "" ? FldNames(excludeReadOnly: true, includeNoRead: true, excludeIdentity: true, showWithAsterisk: false) : flds;
            bool blobChanged = false;
            if( !_SetParasFromFlds(plainFlds , ref wheres, ref blobs, ref blobChanged, index) )
            {
                return false;
            }
            cESParams whereParas;
            BeginTrans(ref sFlag);
            if( useTrans != -1 )
            {
                m_oDba.InsertTable(TableName, wheres, m_sDb, useTrans: useTrans);
            }
            else
            {
                m_oDba.InsertTable(TableName, wheres, m_sDb);
            }
            // Blobs are written after the row exists, selected by the record's current primary key
            // values; blobChanged stays false when every blob was only emptied.
            if (blobChanged && blobs.count > 0)
            {
                whereParas = new cESParams();
                GetWherePartByPk(ref whereParas, index: index);
                m_oDba.SetBlob(TableName, blobs, whereParas, Db);
            }
            CommitTrans(ref sFlag);
            _MarkSaved(index);
            return true;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            EndTrans(sFlag);
        }
    }


    /// <summary>
    /// 根据key-value组更新记录中的字段
    /// </summary>
    /// <param name="index">记录序号(索引)，-1表示更新所有记录</param>
    /// <param name="keyFlds">用于构造Where子句关键字</param>
    /// <param name="flds">要更新的字段名列表</param>
    /// <returns>是否成功</returns>
    /// <history>
    /// 创建：2005/10/28
    /// </history> 
    public bool Update2DB(int index = -1 ,  string keyFlds = "", string flds = "")
    {
        // Index -1 updates every record in turn; because of &&, records after the first failure
        // are not attempted.
        bool ok = true;
        if (index == -1)
        {
            for (int i = 0; i < m_nRecordNum; i++)
            {
                ok = ok && _UpdateRecord2DB(i, keyFlds, flds);
            }
        }
        else
        {
            ok = _UpdateRecord2DB(index, keyFlds, flds);
        }
        return ok;
    }


    /// <summary>
    /// 更新符合filter的记录的指定字段值
    /// </summary>
    /// <param name="flds">以逗号分隔的字段名</param>
    /// <returns>是否成功</returns>
    public bool UpdateByFilter(string flds = "", int useTrans = -1)
    {
        // Updates all rows matching the current filters with the values of record 0, since no
        // index is passed to _SetParasFromFlds.
        bool sFlag = false;
        try
        {
            cESParams wheres = new cESParams();
            // Passing true makes "in"/"not in" filters build one inlined text parameter instead of
            // one parameter per value.
            string updateWhere = GetWherePartByFilter(ref wheres, EnumFldPrefix.none, true);
            if(wheres == null)
            {
                return false;
            }

            // The default column list excludes read-only fields but, unlike Add2DB, keeps identity
            // columns; _SetParasFromFlds then skips them.
            string plainFlds = flds == "" ? FldNames(
                excludeReadOnly: true, includeNoRead: true, showWithAsterisk: false) : flds;
            cESParams colChanges = new cESParams();
            cESParams blobs = new cESParams();
            bool blobChanged = false;
            if (!_SetParasFromFlds(plainFlds, ref colChanges, ref blobs, ref blobChanged))
            {
                return false;
            }

            BeginTrans(ref sFlag);
            // Blob columns are written before the other columns, using the same filter parameters;
            // a failed SetBlob throws with the accessor's error text.
            if (blobs.count > 0)
            {
                if (!m_oDba.SetBlob(TableName, blobs, wheres))
                {
                    throw new ESDBException(m_oDba.errDescription);
                }
            }
            if (useTrans != -1)
            {
                m_oDba.UpdateTable(TableName, colChanges, wheres, m_sDb, useTrans: useTrans);
            }
            else
            {
                m_oDba.UpdateTable(TableName, colChanges, wheres, m_sDb);
            }
            return CommitTrans(ref sFlag);
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            EndTrans(sFlag);
        }
    }


    /// <summary>
    /// 根据key-value组更新记录中的字段
    /// </summary>
    /// <param name="index">记录序号(索引)</param>
    /// <param name="keyFlds">用于构造Where子句关键字</param>
    /// <param name="flds">要更新的字段名列表</param>
    /// <returns>是否成功</returns>
    /// <history>
    /// 创建：2005/10/28
    /// </history> 
    private bool _UpdateRecord2DB(int index = 0 ,  string keyFlds = "", string flds = "")
    {
        // Key fields default to the primary key. The WHERE values come from old values, so a
        // record whose key was edited in memory still finds its stored row. With no key fields at
        // all, the where collection stays empty.
        string kf = keyFlds == "" ? PkFlds : keyFlds;
        bool sFlag = false;
        try
        {
            cESParams wheres = new cESParams();
            if( kf != "" )
            {
                wheres = _WhereParasFromKeys(kf, ParaSource.useOldValue , index);
            }
            if( wheres == null )
            {
                return false;
            }

            string plainFlds = flds == "" ? FldNames(
                excludeReadOnly: true, includeNoRead: true, showWithAsterisk: false) : flds;
            cESParams colChanges = new cESParams();
            cESParams blobs = new cESParams();
            bool blobChanged = false;
            if(!_SetParasFromFlds(plainFlds , ref colChanges, ref blobs, ref blobChanged, index))
            {
                return false;
            }

            BeginTrans(ref sFlag);
            if( blobs.count > 0 )
            {
                if(!m_oDba.SetBlob( TableName , blobs , wheres ))
                {
                    throw new ESDBException(m_oDba.errDescription);
                }
            }
            // 只有更新字段有时才调用UpdateTable
            if( colChanges.count > 0 )
            {
                m_oDba.UpdateTable(TableName , colChanges , wheres , m_sDb);
            }
            CommitTrans(ref sFlag);
            _MarkSaved(index);
            return true;
        }
        catch( Exception e )
        {
            SetErr( e );
            return false;
        }
        finally
        {
            EndTrans(sFlag);
        }
    }
    #endregion


    #region ---从数据库中获取数据---


    /// <summary>
    /// 获取一个表的信息
    /// </summary>
    /// <param name="getFlds">指定取哪些字段的值，以逗号分隔</param>
    /// <param name="commitQueryOrNot">是否执行commitquery</param>
    /// <returns>True 表示 Sql 执行成功， False 表示失败</returns>
    /// <history>创建：2005/12/15</history> 
    public bool GetOne(string getFlds="" , bool commitQueryOrNot = false)
    {
        // Reads at most one row (the 1 is MakeSql's topN) from ViewSpec using the current filters.
        // _GetFromRs clears existing records first, so afterwards the table holds zero or one
        // record.
        m_bExisting = false;
        IESRecordset rs = null;
        try
        {
            bool ok = true;
            cESParams whereParas;
            string where;
            whereParas = new cESParams();
            where = GetWherePartByFilter( ref whereParas );
            // The default select list uses bracketed names and applies FldNames' default
            // exclusions, such as NoRead fields.
            string plainFlds = getFlds == "" ? FldNames( addBracket: true) : getFlds;
            string sql = SqlHelper.MakeSql( plainFlds, ViewSpec, where, "", false, false, 1, 0, dbms : m_oDba.DBMSType );
            if( commitQueryOrNot )
            {
                rs = dba.CommitQuery(sql, parameters: whereParas, includeFields: false);
            }
            else
            {
                rs = m_oDba.ExecQuery(sql , whereParas);
            }
            // In query-batch mode the recordset is not read here, and the method returns true
            // without loading records.
            if( !m_oDba.inQryBatch )
            {
                ok = _GetFromRs(rs);
            }
            rs.Dispose();
            m_bChanged = false;
            return ok;
        }
        catch (Exception e)
        {
            SetErr( e );
            return false;
        }
        finally
        {
            using( rs ){}
        }
    }
    #endregion


    #region ---从数据库中获取数据---


    /// <summary>
    /// 获取一页数据
    /// </summary>
    /// <param name="pageSize">每页记录数</param>
    /// <param name="pageNo">要求取的页号</param>
    /// <param name="pageCount">总页数</param>
    /// <param name="totalRecordCount">总的记录数</param>
    /// <param name="select">自定义的字段列表，为空则等于各个字段都select</param>
    /// <param name="orderBy">排序规则</param>
    /// <returns></returns>
    public IESRecordset GetRsOnePage(int pageSize, ref int pageNo, ref int pageCount, 
        ref int totalRecordCount, string select = "" , string orderBy = "" , bool distinct = false)
    {
        // Pages through the filtered rows via SqlHelper.GetOnePage. pageNo, pageCount and
        // totalRecordCount come back through ref. On error it records SetErr and returns null.
        try
        {
            IESRecordset rs;
            cESParams wheres = new cESParams();
            string where = "";
            where = GetWherePartByFilter(ref wheres);
            string plainFlds = select;
            if (select == "")
            {
                plainFlds = FldNames(addBracket: true);
            }
            // This passes ViewName without the database prefix, unlike GetOne and GetRs which use
            // ViewSpec.
            rs = SqlHelper.GetOnePage(m_oDba, pageSize, ref pageNo, ref pageCount, ref totalRecordCount,
                plainFlds, ViewName, where, orderBy, wheres, 
                st.dbMajorVersion, distinct);
            return rs;
        }
        catch (Exception e)
        {
            SetErr(e);
            return null;
        }
    }


    /// <summary>
    /// 获取符合过滤条件的记录集
    /// </summary>
    /// <param name="distinct">True 表示 Sql 语句执行Select Distinct, False 表示不执行Select Distinct</param>
    /// <param name="select">要 Select 的字段名</param>
    /// <param name="orderBy">Sql 语句 Order By 部分的传入参数</param>
	/// <param name="topN">最多返回记录数</param>
    public IESRecordset GetRs(bool distinct = false, string select = "", 
        string orderBy = "" , int topN = 0, bool asAlias = false, 
        bool useFldExpr = false, bool commitQueryOrNot = false)
    {
        // Returns the open recordset to the caller, who must close it; on error it records SetErr
        // and returns null.
        IESRecordset rs;
        cESParams whereParas;
        string where,plainFlds,sql;

        try
        {
            whereParas = new cESParams();
            where = GetWherePartByFilter( ref whereParas );
            // select goes to FldNames as an explicit list, so unknown names throw and are caught
            // below. dispNameAsAlias is true, so with asAlias the columns are labelled with
            // display names.
            plainFlds = FldNames(asAlias: asAlias, useFldExpr: useFldExpr, flds: select, dispNameAsAlias: true, 
                addBracket: true);
            sql = SqlHelper.MakeSql( plainFlds , ViewSpec, where, orderBy, false, distinct, topN, 0 ,dbms : m_oDba.DBMSType );
            if( commitQueryOrNot )
            {
                rs = dba.CommitQuery(sql, parameters: whereParas, includeFields: false);
            }
            else 
            {
                rs = m_oDba.ExecQuery(sql , whereParas);
            }
            return rs;
        }
        catch (Exception e)
        {
            SetErr(e);
            return null;
        }
    }


    /// <summary>
    /// 把获取到的所有记录放入相应的数组对象中去
    /// </summary>
    /// <param name="distinct">True 表示 Sql 语句执行Select Distinct, False 表示不执行Select Distinct</param>
    /// <param name="select">要 Select 的字段名</param>
    /// <param name="orderBy">Sql 语句 Order By 部分的传入参数</param>
	/// <param name="append">是否是在现有结果集以后增加行</param>
	/// <param name="topN">最多返回记录数</param>
    /// <returns>是否成功</returns>
    /// <history>
    /// 创建：2005/10/19
    /// </history> 
    public bool GetList(bool distinct = false, string select = "" ,
        string orderBy = "" , bool append = false, int topN = 0, bool commitQueryOrNot = false)
    {
        // An empty orderBy falls back to DftOrderFlds. With append false the current records are
        // replaced; with append true the new rows are added after them.
        IESRecordset rs = null;
        try
        {
            bool ok = true;
            string ob = string.IsNullOrEmpty(orderBy) ? DftOrderFlds : orderBy;
            rs = GetRs(distinct, select, ob, topN, commitQueryOrNot: commitQueryOrNot );
            if(rs == null)
            {
                return false;
            }
            if( !m_oDba.inQryBatch )
            {
                // useFldAlias is passed as false; rows are matched to fields by
                // DBHelper.GetFldColIndexInRs.
                ok = GetListFromRs(rs , append, useFldAlias: false);
            }
            rs.Close();
            m_bChanged = false;
            return ok;
        }
        catch( Exception e )
        {
            SetErr(e);
            return false;
        }
        finally
        {
            using( rs ){};
        }
    }


    /// <summary>
    /// 按过滤条件或主键构造where参数
    /// </summary>
    /// <param name="tableNameInFld">为true则按过滤条件，否则按主键</param>
    /// <param name="index">按主键时要使用的记录</param>
    /// <returns></returns>
    private string _GetWherePart(bool tableNameInFld = true , int index = 0)
    {
        cESParams wheres = new cESParams();
        if( tableNameInFld )
        {
            GetWherePartByFilter(ref wheres , EnumFldPrefix.tableName);
        }
        else
        {
            GetWherePartByPk( ref wheres , EnumFldPrefix.tableName , index: index);
        }
        return "";
    }


    /// <summary>
    /// 删除一个记录
    /// </summary>
    /// <param name="byFilter">是否根据Filter删除记录，如果否，则用当前对象第index个记录的主键进行删除</param>
    /// <param name="index">第index个记录</param>
    /// <param name="useTrans">一般不需要传</param>
    /// <returns>true则表示删除成功，false则表示删除失败</returns>
    public bool Delete( bool byFilter = true , int index = 0, int useTrans = -1)
    {
        // Deletes either every row matching the filters or the row whose primary key equals record
        // index's current values, with columns prefixed by the table name. A successful key delete
        // also removes that record from memory.
        IESRecordset rs = null;
        bool sFlag = false;
        try
        {
            string where = "";
            cESParams wheres = new cESParams();
            if( byFilter )
            {
                where = GetWherePartByFilter( ref wheres , EnumFldPrefix.tableName);
            }
            else
            {
                where = GetWherePartByPk( ref wheres , EnumFldPrefix.tableName , index: index);
            }
            // 如果当前对象有循环自相关，要防止删除掉上级的记录
            if( m_oSelfRelas.Count > 0 )
            {
                string sql = "";
                string flds="" , joinOns = "", pk = "" , fk = "";
                int prompt = 0;
                for(int i=0;i<m_oSelfRelas.Count;i++)
                {
                    fk = m_oSelfRelas[i].Fk;
                    pk = m_oSelfRelas[i].Pk;
                    prompt = m_oSelfRelas[i].Prompt;
                    if( i > 0 )
                    {
                        flds += ",";
                        joinOns += " and ";
                    }
                    flds += "son." + fk + " as " + m_oFlds[fk].FldNameDisp;
                    joinOns += "son." + fk + "=" + m_sTableName + "." + pk;
                }
                if(where != "")
                {
                    joinOns = joinOns + " and (" + where + ")";
                }
                // The statement is composed with cmMsSql as the dialect whatever the connection
                // type.
                sql = SqlHelper.MakeSql(flds , TableSpec + " as son," + TableSpec, joinOns,"",false,false , 0,0,DBMSTypes.cmMsSql);
                rs = m_oDba.ExecQuery(sql,wheres);
                string sRet = "";
                while(!rs.eof)
                {
                    if (sRet != "")
                    {
                        sRet += "\r\n";
                    }
                    sRet += DBHelper.RecAbstract(rs, 0, 0);
                    rs.MoveNext();
                }
                rs.Close();
                if (sRet != "")
                {
                    // prompt holds the last relation's prompt after the loop; 0 falls back to
                    // cannot_delete_selfref_exists.
                    if (prompt == 0)
                    {
                        prompt = (int)ErrNo.cannot_delete_selfref_exists; // 缺省提示信息
                    }
                    SetErr(prompt, CESEnum_ErrType.UserError, new String[1] { sRet });
                    return false;
                }
            }
            BeginTrans(ref sFlag);
            string sSql = "";
            // The DBMS type with value -1 gets a plain "delete from" with the where kept as built.
            if ((int)m_oDba.DBMSType == -1)
            {
                sSql = "delete from " + TableName;
            }
            //ACCESS、Oracle 的delete语法比mssql简单
            else if (DBHelper.IsOracle(FdsDbmsType) || DBHelper.IsACCESS(FdsDbmsType))
            {
                // For these types the table-name prefix is stripped from the where text, since the
                // statement names the table only once.
                sSql = "delete from " + TableName;
                where = where.Replace(TableName + ".", "");
            }
            else if (FdsDbmsType == DBMSTypes.cmMariaDb)
            {
                sSql = "delete from " + TableName;
                // from后面不允许带数据库名
                where = where.Replace(TableName + ".", "");
            }
            else
            {
                // 因为在多服务器管理平台中，数据库操作对象的类型可以与app的类型不同
                if (m_oDba.DBMSType == DBMSTypes.cmMsSql)
                {
                    // SQL Server form "delete [t] from <from spec>", where the from spec may carry
                    // the database and an alias.
                    sSql = "delete " + SqlHelper.AddSquareBrackets(TableName, m_oDba.DBMSType) + " from " + GetFromSpec(false);
                }
                else
                {
                    sSql = "delete from " + GetFromSpec(false);
                }
                // Called with the same from spec, where text and parameters before the delete
                // statement runs.
                DBHelper.InsertData2_d_(m_oDba, st , Db, TableName ,GetFromSpec( false),where, wheres); 
            }
            if( !string.IsNullOrEmpty(where) )
            {
                sSql = sSql + " where " + where;
            }
            if( useTrans != -1 )
            {
                m_oDba.ExecSql(ref sSql,wheres,useTrans: useTrans);
            }
            else
            {
                m_oDba.ExecSql(ref sSql,wheres);
            }

            bool result = CommitTrans(ref sFlag);
            if( result && !byFilter )            
            {
                // 尝试去掉记录
                RemoveRecord( index ,  1);
            }
            return result;
        }
        catch (Exception e)
        {
            SetErr( e );
            return false;
        }
        finally
        {
            using( rs ){};
            EndTrans(sFlag);
        }
    }
    #endregion
    


    /// <summary>
    /// 将一个字段中的记录用逗号分隔将他们组合起来
    /// </summary>
    /// <param name="fldName">要链接的字段名</param>
    /// <param name="ps">记录集的位置符的字符串表达，用逗号分隔，如"0,1,3"</param>
    /// <param name="splitChar"></param>
    /// <history>
    /// 创建：2006/3/20
    /// </history> 
    public string LinkFldValue(string fldName , string ps="" , string splitChar=",")
    {
        // Joins the text of one field across records with splitChar: values a, b, c give "a,b,c",
        // and ps "0,2" gives "a,c". An empty table gives "".
        if( RecordNum == 0)
        {
            return "";
        }
        StringBuilder sText = new StringBuilder();
        if (ps == "")
        {
            for(int i=0;i<m_nRecordNum;i++)
            {
                if( i > 0 )
                {
                    sText.Append(splitChar);
                }
                sText.Append( GetFldText(fldName , i));
            }
        }
        else 
        {
            int[] sep = Pubfunc.ToIntArray( ps , ',');
            for (int j = 0; j < sep.Length; j++)
            {
                if (j > 0)
                {
                    sText.Append(splitChar);
                }
                sText.Append(GetFldText(fldName, sep[j]));
            }
        }
        return sText.ToString();
    }


    /// <summary>
    /// 创建表
    /// </summary>
    /// <param name="dropIfExists">若存在相同名称的表是否删除再重建本表</param>
    /// <param name="useTrans">外部传入事务</param>
    public bool Create(bool dropIfExists = false, int useTrans = -1)
    {
        // Needs at least one field, otherwise it throws and reports false. With dropIfExists, Drop
        // runs first and its failure aborts. Each column becomes "name type [collate] null|not
        // null", and primary key or identity columns are not null. m_sPkFlds becomes a primary key
        // clause.
        bool sFlag = false;
        try
        {
            if( m_oFlds.Count == 0)
            {
                throw new ESProgException("No fields definded in " + TableName);
            }
            string sql = "";
            BeginTrans(ref sFlag);
            if(dropIfExists)
            {
                if( !Drop(useTrans) )
                {
                    return false;
                }
            }
            bool bTempTb = false;
            // SQLite
            if ((int)m_oDba.DBMSType == -1)
            {
                // The -1 type: "create table if not exists" with the name as given.
                sql = string.Format("create table if not exists {0}", TableName);
            }
            else if (m_oDba.DBMSType != DBMSTypes.cmMsSql)
            {
                // On non-SQL Server types a name starting with "##" (after removing brackets)
                // creates a temporary table, and " on commit preserve rows" is appended at the
                // end.
                bTempTb = SqlHelper.RemoveBrackets(TableName, m_oDba.DBMSType).StartsWith("##");
                if (bTempTb)
                {
                    sql = string.Format("create temporary table if not exists {0}", SqlHelper.AddSquareBrackets(TableName, dba.DBMSType));
                }
                else
                {
                    sql = string.Format("create table if not exists {0}", TableName);
                }
            }
            else
            {
                // SQL Server creates the table only when object_id finds no user table by that
                // name.
                sql = string.Format("if object_id(N'{0}',N'U') is null create table {0}", SqlHelper.AddSquareBrackets(TableName, dba.DBMSType));
            }
            sql = sql + "(";
            bool first = true;

            foreach (var fld in m_oFlds.Values)
            {
                if (!first)
                {
                    sql = sql + ",";
                }
                // On MySQL, text columns without their own collation get utf8_general_ci;
                // elsewhere fld.Collate is used as given, possibly empty.
                var collate = (string.IsNullOrEmpty(fld.Collate) && m_oDba.DBMSType == DBMSTypes.cmMySql && fld.DataType == CLDBCommon.ESDataTypes.ftText) ?
                    " collate utf8_general_ci " : fld.Collate;
                // An explicit InnerType wins over the type DBHelper.InnerType derives from data
                // type, length, decimals and identity. The -1 type also gives identity columns a
                // default of 'AUTOINCREMENT'.
                sql += SqlHelper.AddSquareBrackets(fld.FldName, m_oDba.DBMSType) + " " + (string.IsNullOrEmpty(fld.InnerType) ? 
                    DBHelper.InnerType(m_oDba.DBMSType, fld.DataType, fld.Len, fld.Dec, fld.IsIdentity) : 
                    fld.InnerType) + (string.IsNullOrEmpty(collate) ? "" : (" " + collate)) + (fld.IsPk || fld.IsIdentity ? " not null" : " null") +
                        (( fld.IsIdentity && (int)m_oDba.DBMSType == -1 ) ? " default ('AUTOINCREMENT')" : "");
                if (first)
                {
                    first = false;
                }
            }

            if (!string.IsNullOrEmpty(m_sPkFlds) )
            {
                sql += string.Format(",primary key({0})" , m_sPkFlds);
            }
            sql += ")";
            if (bTempTb)
            {
                sql += " on commit preserve rows";
            }
            cESParams noPara = new cESParams();
            if( useTrans != -1 )
            {
                m_oDba.ExecSql(ref sql, null,useTrans: useTrans);
            }
            else
            {
                m_oDba.ExecSql(ref sql, null);
            }
            bool result = CommitTrans(ref sFlag);
            // A false commit is reported with the accessor's error description and number.
            if(!result)
            {
                SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
            }
            return result;
        }
        catch (Exception e)
        {
            // Exceptions become a custom error prefixed "BOTable.Create: " and the method returns
            // false.
            SetErr("BOTable.Create: " + e.Message, CESEnum_ErrType.Customed, errSource: "");
            return false;

        }
        finally
        {
            EndTrans(sFlag);
        }
    }


    /// <summary>
    /// 删除表
    /// </summary>
    /// <param name="useTrans">外部传入事务</param>
    public bool Drop(int useTrans = -1)
    {
        // Sybase, PostgreSQL and MySQL use "drop table if exists". Other types check first: names
        // starting with "#" are looked up in tempdb, others through object_id. No catch here, so
        // exceptions propagate after EndTrans runs.
        bool sFlag = false;
        try
        {
            string sql = "" ;
            if ((int)m_oDba.DBMSType == -1)
            {
                sql = string.Format("drop table if exists {0}" , TableName);
            }
            else
            {
                switch( m_oDba.DBMSType )
                {
                    case DBMSTypes.cmSyAse:
                    case DBMSTypes.CmPg:
                    case DBMSTypes.cmMySql:
                        sql = string.Format("drop table if exists {0}" , SqlHelper.AddSquareBrackets( TableName, dba.DBMSType));
                        break;
                    default : 
                        if( TableName.StartsWith("#") )
                        {
                            sql = string.Format(@"if exists (select * from tempdb.dbo.sysobjects where id = object_id(N'tempdb..{0}')) drop table {0}" , TableName);
                        }
                        else
                        {
                            sql = string.Format("if object_id(N'{0}',N'U') is not null drop table {0}" , SqlHelper.AddSquareBrackets( TableName, dba.DBMSType));
                        }
                        break;
                }
            }
            cESParams noPara = new cESParams();
            BeginTrans(ref sFlag);
            if( useTrans != -1 )
            {
                m_oDba.ExecSql(ref sql, noPara,useTrans: useTrans);
            }
            else
            {
                m_oDba.ExecSql(ref sql, noPara);
            }
            bool result = CommitTrans(ref sFlag);
            if(!result)
            {
                SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
            }
            return result;
        }
        finally
        {
            EndTrans(sFlag);
        }
    }


    /// <summary>
    /// 创建索引
    /// </summary>
    public bool CreateIndex(string idxName, string idxFlds,bool isUnique = false,bool clustered = false)
    {
        // The -1 type uses "create index if not exists"; other types get "create [unique]
        // [clustered] index name on table (fields) on primary". Exceptions propagate after
        // EndTrans.
        bool sFlag = false;
        try
        {
            string sql = "";
            if( (int)m_oDba.DBMSType == -1)
            {
                sql = string.Format("create index if not exists {0} on {1} ({2})" , idxName , TableName , idxFlds);
            }
            else
            {
                sql = string.Format("create {0} {1} index {2} on {3} ({4}) on primary" , isUnique ? "unique" : "" , clustered ? "clustered" : "" , idxName , TableName , idxFlds);
            }
            cESParams noPara = new cESParams();
            BeginTrans(ref sFlag);
            m_oDba.ExecSql(ref sql, noPara);
            bool result = CommitTrans(ref sFlag);
            if(!result)
            {
                SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
            }
            return result;
        }
        finally
        {
            EndTrans(sFlag);
        }
    }
    #endregion
    #endregion


    #region ---Blob型字段的处理---
    /// <summary>
    /// 设置blob型字段的值
    /// </summary>
    /// <param name="blobs"></param>
    /// <param name="blobChanged"></param>
    /// <param name="colName"></param>
    /// <param name="source"></param>
    private void _SetBlobCol(ref cESParams blobs, ref bool blobChanged, string colName , string source, bool bAsFile = true, bool makeEmpty = false)
    {
        // The slot index is blobs.count, so each call appends a new blob entry.
        try
        {
            int i = blobs.count;
            // In file mode a non-empty source must be an existing file, or the method throws; an
            // empty source registers the column with an empty path and the extra true argument,
            // without setting blobChanged.
            if(bAsFile)
            {
                if( source != "" )
                { 
                    if( System.IO.File.Exists(source) )
                    {
                        blobs.SetBlob(i ,colName, source);
                        blobChanged = true;
                    }
                    else
                    {
                        throw new Exception(string.Format("The file {0} does not exist." ,source));
                    }
                }
                else
                {
                    blobs.SetBlob(i , colName , "" , true);
                }
            }
            else
            {
                // In string mode the source text itself is stored, and blobChanged is set unless
                // the column is being emptied.
                blobs.SetBlobStr(i ,colName, source, makeEmpty);
                if( !makeEmpty )
                {
                    blobChanged = true;
                }
            }
        }
        catch( Exception e1)
        {
            // Any failure is rethrown as a plain Exception prefixed "Error in _SetBlobCol: ".
            throw new Exception("Error in _SetBlobCol: " + e1.Message);
        }
    }


    /// <summary>
    /// 按字段设置blob型字段的值
    /// </summary>
    /// <param name="blobs"></param>
    /// <param name="blobChanged"></param>
    /// <param name="fld"></param>
    /// <param name="index"></param>
    private void _SetBlobCol(ref cESParams blobs, ref bool blobChanged, BOFld fld, int index)
    {
        // Non-blob fields are ignored. For blobs, Source(index) is expected to be non-null, and
        // the empty flag comes from the field's IsNull state.
        if (fld.DataType != ESDataTypes.ftBlob)
        {
            return;
        }
        {
            string source = fld.Source(index).ToString();
            _SetBlobCol(ref blobs, ref blobChanged, fld.FldName, source, fld.BlobIsFile, fld.IsNull(index));
        }
    }
    #endregion

    #region ---为SQL批量更新时提供参数---
    /// <summary>
    /// 从外部传入一个值给一个列对象
    /// </summary>
    /// <param name="paras"></param>
    /// <param name="colName"></param>
    /// <param name="v"></param>
    /// <param name="dataType"></param>
    /// <param name="isNull"></param>
    /// <param name="op"></param>
    /// <param name="plainText"></param>
    /// <param name="colIndex"></param>
    private void _SetColObject(ref cESParams paras, string colName, object v, CLDBCommon.ESDataTypes dataType, bool isNull = false, string op = null, bool plainText = false, int colIndex = -1)
    {
        // Thin pass-through to DBHelper.SetColObject with the raw column name.
        DBHelper.SetColObject(ref paras, colName, v, dataType, isNull, op, plainText, colIndex);
    }


    /// <summary>
    /// Picks the current value, the old value or the filter's first value and operator, according
    /// to from.
    /// </summary>
    private void _SetColObject(ref cESParams paras, BOFld fld, BOTable.ParaSource from = ParaSource.useValue, int index = 0, int colIndex = -1, bool checkStrLen = false)
    {
        object v = "";
        string op = "=";
        switch (from)
        {
            case ParaSource.useValue:
                v = fld.Value(index);
                break;
            case ParaSource.useOldValue:
                v = fld.Value(index, true);
                break;
            case ParaSource.useFilter:
                v = fld.Filter.val1;
                op = fld.Filter.op;
                break;
            default:
                break;
        }
        //如果不是在where子句中，但是值是null，则给它空串，而不是传null参数
        if (from == ParaSource.useValue && fld.DataType == ESDataTypes.ftText && !fld.IsHierarchyid && v == null)
        {
            v = "";
        }

        // For values the empty flag follows the field's IsNull state or a null value; for old
        // values and filters it is just v == null. A text field set to "" reads as non-null here
        // because of the step above.
        var emptyV = from == ParaSource.useValue ? fld.IsNull(index) || v == null : v == null;
        var setTextIsEmpty = from == ParaSource.useValue ? fld.IsPlainText(index) : false;

        // 判断数据字符串长度是否超出列定义
        if (checkStrLen && !emptyV && fld.DataType == CLDBCommon.ESDataTypes.ftText &&  fld.Len > 0 && v.ToString().Length > fld.Len)
        {
            throw new ESUserInputException(string.Format(
                ResourceExternal.LoadResString( 35633 , "[{0}] 的值 \"{1}\" 超出了长度 \"{2}\", 请检查值是否正确, 或者增加字段数据类型的长度。")
                , fld.FldNameDisp , v.ToString() ,  fld.Len));
        }

        string colName = fld.FldName;
        // The column name is bracketed for the DBMS, unlike the ByValue and ByFilter helpers
        // below, which pass the raw name.
        colName = SqlHelper.AddSquareBrackets(colName, dba.DBMSType);

        _SetColObject(ref paras, colName, v, fld.DataType, emptyV, op, setTextIsEmpty , colIndex);
    }


    /// <summary>
    /// Sends the field's current or old value with its unbracketed name and no operator;
    /// CheckKeyUnique uses it for the current key values.
    /// </summary>
    private void _SetColObjectByValue(ref cESParams paras, BOFld fld, int index = 0, bool oldValue = false)
    {
        object v = fld.Value(index, oldValue);
        _SetColObject(ref paras, fld.FldName, v, fld.DataType);
    }


    /// <summary>
    /// Sends the filter's first value only, ignoring its operator and any extra values.
    /// </summary>
    private void _SetColObjectByFilter(ref cESParams paras, BOFld fld)
    {
        _SetColObject(ref paras, fld.FldName, fld.Filter.val1, fld.DataType);
    }
    #endregion
    

    #region ---给定关键字下是否是唯一记录的判断---
    /// <summary>
    /// 判断指定关键字段的值与旧值相比是否有变化
    /// </summary>
    /// <param name="keyFlds"></param>
    /// <returns></returns>
    /// <history>创建：2007/6/29</history> 
    private bool _KeyValueChanged(string keyFlds = "", int index = 0)
    {
        // Compares current and old values of each key field, treating null as "". An empty key
        // list counts as unchanged. A new record (old null, value 5) counts as changed; a record
        // read from the database with untouched keys does not. Comparison uses object.Equals, so
        // values of different boxed types differ.
        if(keyFlds == "" )
        {
            return false;
        }
        bool bAnyCanged = false;
        string[] kvpsArr = keyFlds.ToLower().Split(',');
        foreach(string k in kvpsArr)
        {
            BOFld fld = this.Flds[k];
            object v  = fld.Value( index );
            object ov = fld.Value(index , true);
            if( v == null )
                v = "";
            if(ov == null)
                ov = "";
            if(!v.Equals(ov))
            {
                bAnyCanged = true;
                break;
            }
        }
        return bAnyCanged;

    }


    /// <summary>
    /// 判断指定关键字（可由多个字段组成，如"fld1,fld2"）下的值是否唯一
    /// </summary>
    /// <param name="keyFlds">关键字段，逗号分隔</param>
    /// <returns>当指定的key值确定后是唯一的返回为true，否则为false</returns>
    /// <history>
    /// 创建：2005/10/28
    /// </history> 
    internal bool CheckKeyUnique(string keyFlds, int index = 0, bool checkInView = false, int errCode = 0)
    {
        // Builds "k1=? and k2=? and not (k1=? and k2=?)" from current then old values and looks
        // for any other row with the same key. Parameters are added in the same order as the
        // placeholders.
        string[] fldArr;
        cESParams parameters = new cESParams();
        IESRecordset rs = null;
        BOFld fld;
        string sInfo = "";
        string sWhere = "" , sWhere1 = "" ,sql = "";

        try
        {
            // Unchanged key values skip the query entirely and count as unique.
            if( !_KeyValueChanged(keyFlds, index)) //关键字的值没有变化，不用检查之。
            {
                 return true;
            }
            fldArr = keyFlds.ToLower().Split(',');
            for(int i=0;i<fldArr.Length;i++)
            {
                if( i> 0 )
                {
                    sInfo += ", ";
                    sWhere += " and ";
                }
                fld = this.Flds[fldArr[i]];
                // A read-only key field counts the whole key as unique unless checkInView is set.
                if( fld.ReadOnly && !checkInView)
                {
                    // 只读字段是系统默认的，是不可能重复的
                    return true;
                }
                _SetColObjectByValue(ref parameters , fld , index );
                sWhere += fld.FldName + "=?";
                // sInfo collects "Display=text" pairs, e.g. "Code=A1, Name=Ann", for the duplicate
                // error.
                sInfo += fld.FldNameDisp + "=" + fld.Text(index);
            }
            // 排除当前记录（按旧值）本身
            for (int j = 0; j < fldArr.Length; j++)
            {
                if (j> 0 )
                {
                    sWhere1 += " and ";
                }
                fld = this.Flds[fldArr[j]];
                // A null old value becomes "is null" with no parameter, so the exclusion still
                // matches the record's own row.
                if (fld.Value(index, true) == null)
                {
                    sWhere1 += fld.FldName + " is null" ;
                }
                else
                {
                    // The old-value parameter gets a random suffix so its name differs from the
                    // current-value parameter of the same column.
                    this._SetColObject(ref parameters , fld.FldName + "_" + Pubfunc.RandomNo() ,fld.Value(index , true), fld.DataType);
                    sWhere1 += fld.FldName + "=?";
                }
            }

            // Selects the first key field from the view or the table, composed in the cmMsSql
            // dialect.
            sql = SqlHelper.MakeSql( fldArr[0], checkInView ? ViewSpec : TableSpec , sWhere +" and not (" + sWhere1 + ")","", false , false, 0, 0 ,dbms:DBMSTypes.cmMsSql);
            rs = m_oDba.ExecQuery(sql , parameters);
            if (!rs.eof)
            {
                // Without a supplied code, 10104 (ErrNo.duplicate_key) is reported.
                int err = errCode == 0 ? 10104 : errCode;
                SetErr( err, CESEnum_ErrType.UserError, new String[1] { sInfo } );
                return false;
            }
        }
        catch( Exception err)
        {
            SetErr(err);
            return false;
        }
        finally
        {
            using( rs ){}
        }
        return true;
   }


    /// <summary>
    /// 第index个记录是否是唯一的记录
    /// </summary>
    /// <param name="index">第index个记录</param>
    /// <param name="checkInView">是否在视图中检查主键和备用键的唯一性</param>
    /// <returns></returns>
    /// <history>创建：2007/9/16</history> 
    public bool CheckUnique(int index=0 , bool checkInView = false)
    {
        // Checks the primary key first and then each alternate key with its own error code,
        // stopping at the first duplicate. A record with no keys at all is unique.
        bool ok = true;
        if (PkFlds != "")
        {
            ok = CheckKeyUnique(PkFlds , index);
        }
        if( !ok )
        {
            return false;
        }
        if (AkNum > 0)
        {
            int errCode = 0;
            foreach (int v in Aks.Keys)
            {
                errCode = 0;
                if( m_oAkErrCodes.ContainsKey(v) )
                {
                    errCode = m_oAkErrCodes[v];    
                }
                ok = CheckKeyUnique(m_oAks[v], index, checkInView, errCode);
                if (!ok)
                {
                    break;
                }
            }
        }
        return ok;
    }


    /// <summary>
    /// 标记第index个记录已保存
    /// </summary>
    public void _MarkSaved(int index=0)
    {
        // Each field's Refresh is called for that record, and the change flag of the whole table
        // is cleared.
        foreach (BOFld fld in m_oFlds.Values)
        {
            fld.Refresh(index);
        }
        m_bChanged = false;
    }
    #endregion


    #region --- 为SQL提供参数(where 子句) ---
    /// <summary>
    /// 根据给定的关键字段构造where参数
    /// </summary>
    /// <param name="keyFlds"></param>
    /// <param name="from"></param>
    /// <param name="index"></param>
    /// <history>
    /// 创建：2005/10/28
    /// </history> 
    private cESParams _WhereParasFromKeys(string keyFlds, BOTable.ParaSource from = ParaSource.useFilter, int index = 0)
    {
        // An undefined field records an error and returns null, which callers treat as failure.
        // Blob fields are left out because SQL Server cannot compare image columns with "=".
        cESParams wheres = new cESParams();
        string[] fldArr = keyFlds.ToLower().Split(',');
        foreach (string f in fldArr)
        {
            BOFld fld;
            if (!Flds.TryGetValue(f, out fld))
            {
                SetErr(new ESProgException((int)ErrNo.fld_not_defined, f));
                return null;
            }
            // 解决mssql中的image字段报“text, ntext, or image data types cannot be compared or sorted, except when using IS NULL or LIKE operator”的问题
            if (fld.DataType != CLDBCommon.ESDataTypes.ftBlob)
            {
                _SetColObject(ref wheres, fld, from, index);
            }
        }
        return wheres;
    }


    /// <summary>
    /// 根据给定的字段名构造参数
    /// </summary>
    /// <param name="flds">以逗号分隔的字段名子符串</param>
    /// <param name="whereParas">参数对象</param>
    /// <param name="colChanges">blob字段更新对象</param>
    /// <param name="blobChanged">是否更新的东西里含有blob</param>
    /// <param name="index">要读取的对象的值的下标</param>
    /// <param name="generateSysId">是否生产系统自动赋值的字段的值</param>
    /// <param name="checkStrLen">是否检查字符串长度</param>
    /// <returns>成功返回为true，否则为false</returns>
    private bool _SetParasFromFlds(string flds, ref cESParams whereParas, ref cESParams colChanges,
        ref bool blobChanged, int index = 0, BOTable.ParaSource parasFrom = ParaSource.useValue, bool generateSysId = true, bool checkStrLen = false)
    {
        // Walks the listed fields in order. Identity columns are skipped. Blob columns go to
        // colChanges, and the rest go to whereParas with a running column index starting at 0.
        // Returns false, with an error set, on an undefined name.
        string[] fldArr = flds.ToLower().Split(',');
        object v;
        BOFld fld;
        bool bemptyV = false;
        int colParIndex = -1;
        foreach (string f in fldArr)
        {
            if (!Flds.TryGetValue(f, out fld))
            {
                SetErr(new ESProgException((int)ErrNo.fld_not_defined, f));
                return false;
            }
            if (!fld.IsIdentity)
            {
                // On any DBMS but the -1 type, an updtime field that is still null is held back
                // here so the block after the loop can fill it with the current time.
                if ((int)m_oDba.DBMSType != -1 && fld.FldName.ToLower() == "updtime" && fld.Value(index) == null)
                {
                    bemptyV = true;
                }
                else
                {
                    // System-id fields without a value get one from the database before their
                    // parameter is built; the generated id is stored back into the field so the
                    // caller sees it.
                    if ( generateSysId && (int)fld.SysIdName != (int)CESEnum_SysId.none) //-----> 系统字段自动赋值
                    {
                        v = fld.Value(index);
                        if (_IsStrSysId(fld.SysIdName))
                        {
                            // 字符串型的id
                            if (( v == null ) || (((string)v).Equals("")))
                            {
                                fld.SetValue(DBHelper.GetSysId_s(m_oDba, fld.SysIdName, 1), index, false, null, Enum_FldValueState.normal);
                            }
                        }
                        else
                        {
                            // 数字型的id
                            if ((  v == null ) || ((int)v == 0 ))
                            {
                                fld.SetValue(DBHelper.GetSysId( m_oDba, fld.SysIdName, 1), index, false, null, Enum_FldValueState.normal);
                            }
                        }
                    }
                    if ( fld.DataType == CLDBCommon.ESDataTypes.ftBlob )
                    {
                        _SetBlobCol(ref colChanges, ref blobChanged, fld, index);
                    }
                    else
                    {
                        colParIndex++;
                        _SetColObject(ref whereParas, fld, parasFrom, index, colParIndex, checkStrLen);
                    }
                }
            }
        }

        // updtime字段自动赋当前时间
        if((int)m_oDba.DBMSType != -1 && Flds.TryGetValue("updtime", out fld))
        {
            if (Pubfunc.f_itemExists("updtime",flds.ToLower(),",") && !bemptyV)
            {
                // updtime已手工指定值
                return true;
            }
            SetFldValueCurrentTime("updtime", index);
            _SetColObject(ref whereParas, fld, parasFrom, index, colParIndex + 1);
        }
        return true;
    }


    /// <summary>
    /// 形成指定key值对应的记录的where表达式
    /// </summary>
    /// <param name="whereParas">where的表达式的参数对象</param>
    /// <param name="fldPrefix">字段名前的前缀</param>
    /// <param name="index">key值对应的记录的索引，-1表示所有记录</param>
    /// <returns>where的表达式</returns>
    public string GetWherePartByPk(ref cESParams whereParas,
    EnumFldPrefix fldPrefix = EnumFldPrefix.none , bool useTableAlias = false , 
    int index = -1, bool useViewName = false , bool useOldValue = false)
    {
        // No records gives the always-false "1=2" with no parameters. Index -1 ORs every record;
        // two records with key id give "((id=?) or (id=?))" and two parameters, read from current
        // values unless useOldValue.
        if (m_nRecordNum == 0)
        {
            return "1=2";
        }
		string where = "";
        string prefix = "";
        int i0 = 0;
        int i1 = m_nRecordNum;
        switch (fldPrefix)
        {
            case EnumFldPrefix.tableName:
                prefix = m_sTableName + ".";
                break;
            case EnumFldPrefix.viewName:
                prefix = m_sViewName + ".";
                break;
            case EnumFldPrefix.tableAlias:
                prefix = m_sTableAlias + ".";
                break;
        }
        if( index != -1 )
        {
            i0 = index;
            i1 = index + 1;
        }
        string s;
        for( int i = i0 ; i < i1 ; i ++ )
        {
            if( i > i0 )
            {
                where += " or ";
            }
            s = "";
            foreach (BOFld fld in m_oFlds.Values)
            {
                if( fld.IsPk )
                {
                    if (s != "")
                    {
                        s += " and ";
                    }
                    s = s + prefix + fld.FldName + "=?";
                    _SetColObject(ref whereParas, fld, useOldValue?ParaSource.useOldValue:ParaSource.useValue, i);
                }
            }
            where = where + "(" + s + ")";
        }
        if(!string.IsNullOrEmpty(where))
        {
            where = "(" + where + ")";
        }
        return where;
    }

    /// <summary>
    /// 构造含参数的where子语句和含该参数的参数集合对象
    /// </summary>
    /// <param name="wheres">Where子句的参数</param>
    /// <param name="fldPrefix">字段名前的前缀</param>
    /// <returns>含参数的Where子语句(without the key word Where)</returns>
    public string GetWherePartByFilter(ref cESParams wheres,
    EnumFldPrefix fldPrefix = EnumFldPrefix.none, bool callByUpdateByFilter=false )
    {
        // Each field with a filter operator adds one parenthesised clause, and clauses are joined
        // with AND. Parameters are appended in field order and then value order, matching the
        // order of the placeholders.
        string where = "";
        string wherePart = "";
        string strFld = "";
        string s1 = "";
        string strFldOrg = "";
        // With "]]" removed, a name that splits into four or more parts on "].[", such as
        // [srv].[db].[dbo].[t], is treated as a remote object and gets no column prefix.
        string tn = m_sTableName.Replace("]]", "");
        if (tn.Split(new string[]{"].["},StringSplitOptions.None).Length>=4)
        {
            // 远程库对象
            fldPrefix = EnumFldPrefix.none;
        }
        foreach (BOFld fld in m_oFlds.Values)
        {
            if (!string.IsNullOrEmpty(fld.Filter.op))
            {
                //[FldPrefix]
                switch (fldPrefix)
                {
                    case EnumFldPrefix.tableName:
                        // A prefix name that already carries brackets is used as is with the raw
                        // field name; otherwise both parts are bracketed.
                        if (SqlHelper.WithBrackets(m_sTableName, dba.DBMSType))
                        {
                            strFld = m_sTableName + "." + fld.FldName;
                        }
                        else
                        {
                            strFld = SqlHelper.AddSquareBrackets(m_sTableName, dba.DBMSType) + "." + SqlHelper.AddSquareBrackets(fld.FldName, dba.DBMSType);
                        }
                        break;
                    case EnumFldPrefix.viewName:
                        if (SqlHelper.WithBrackets(m_sViewName, dba.DBMSType))
                        {
                            strFld = m_sViewName + "." + fld.FldName;
                        }
                        else
                        {
                            strFld = SqlHelper.AddSquareBrackets(m_sViewName, dba.DBMSType) + "." + SqlHelper.AddSquareBrackets(fld.FldName, dba.DBMSType);
                        }
                        break;
                    case EnumFldPrefix.tableAlias:
                        if (SqlHelper.WithBrackets(m_sTableAlias, dba.DBMSType))
                        {
                            strFld = m_sTableAlias + "." + fld.FldName;
                        }
                        else
                        {
                            strFld = SqlHelper.AddSquareBrackets(m_sTableAlias, dba.DBMSType) + "." + SqlHelper.AddSquareBrackets(fld.FldName, dba.DBMSType);
                        }
                        break;
                    default:
                        strFld = SqlHelper.AddSquareBrackets(fld.FldName, dba.DBMSType);
                        break;
                }
                strFldOrg = fld.FldName;
                switch (fld.Filter.op)
                {
                    case "like":
                        // The ESCAPE literal is a single quote character.
                        wherePart = strFld + " like ? ESCAPE '''' ";
                        // Wildcards are added only when the value has a '%' at neither end, so
                        // "abc" becomes "%abc%" while "abc%" is left alone. An empty value becomes
                        // "%%". Extra values are joined with OR.
                        s1 = fld.Filter.val1.ToString();
                        // Wildcards are added only when the value has a '%' at neither end, so
                        // "abc" becomes "%abc%" while "abc%" is left alone. An empty value
                        // becomes "%%".
                        if (s1.Length == 0 || (s1[0] != '%' && s1[s1.Length - 1] != '%'))
                        {
                            s1 = "%" + s1 + "%";
                        }
                        _SetColObject(ref wheres, strFldOrg, s1, fld.DataType, false, "like");
                        for (int i = 0; i < fld.Filter.vals.Count; i++)
                        {
                            s1 = fld.Filter.vals[i].ToString();
                            if (s1.Length == 0 || (s1[0] != '%' && s1[s1.Length - 1] != '%'))
                            {
                                s1 = "%" + s1 + "%";
                            }
                            _SetColObject(ref wheres, strFldOrg, s1, fld.DataType, false, "like");
                            wherePart += " or " + strFld + " like ? ESCAPE '''' ";
                        }
                        break;
                    case "not like":
                        // Values get the same wildcard wrapping as like, and each extra value adds
                        // an AND clause, so the row must match none of them.
                        wherePart = strFld + " not like ? ESCAPE '''' ";
                        s1 = fld.Filter.val1.ToString();
                        if (s1[0] != '%' && s1[s1.Length - 1] != '%')
                        {
                            s1 = "%" + s1 + "%";
                        }
                        _SetColObject(ref wheres, strFldOrg, s1, fld.DataType, false, "not like");
                        for (int i = 0; i < fld.Filter.vals.Count; i++)
                        {
                            s1 = fld.Filter.vals[i].ToString();
                            if (s1[0] != '%' && s1[s1.Length - 1] != '%')
                            {
                                s1 = "%" + s1 + "%";
                            }
                            _SetColObject(ref wheres, strFldOrg, s1, fld.DataType, false, "not like");
                            wherePart += " and " + strFld + " not like ? ESCAPE '''' ";
                        }
                        break;
                    case "relike":
                        // Reversed match: the parameter must contain the column's text, so a
                        // filter value "ABC-123" matches a row whose column is "123".
                        // Concatenation follows the DBMS: + on SQL Server, fCONCAT on PostgreSQL,
                        // CONCAT elsewhere.
                        if (dba.DBMSType != DBMSTypes.cmMsSql)
                        {
                            if (dba.DBMSType==DBMSTypes.CmPg)
                            {
                                wherePart = string.Format("? like fCONCAT('%',{0},'%') ESCAPE '''' ", strFld);
                            }
                            else
                            {
                                wherePart = string.Format("? like CONCAT('%',{0},'%') ESCAPE '''' ", strFld);
                            }
                        }
                        else
                        {
                            wherePart = string.Format("? like '%'+{0}+'%' ESCAPE '''' ", strFld);
                        }
                        s1 = fld.Filter.val1.ToString();
                        _SetColObject(ref wheres, strFldOrg, s1, fld.DataType, false, "relike");
                        for (int i = 0; i < fld.Filter.vals.Count; i++)
                        {
                            s1 = fld.Filter.vals[i].ToString();
                            _SetColObject(ref wheres, strFldOrg, s1, fld.DataType, false, "relike");
                            if (dba.DBMSType == DBMSTypes.cmMsSql)
                            {
                                wherePart += " or " + string.Format("? like '%'+{0}+'%' ESCAPE '''' ", strFld);
                            }
                            else if (dba.DBMSType == DBMSTypes.CmPg)
                            {
                                wherePart += " or " + string.Format("? like fCONCAT('%',{0},'%') ESCAPE '''' ", strFld);
                            }
                            else
                            {
                                wherePart += " or " + string.Format("? like CONCAT('%',{0},'%') ESCAPE '''' ", strFld);
                            }
                        }
                        break;
                    case "between":
                        // Inclusive range using val1 as the lower bound and val2 as the upper
                        // bound.
                        wherePart = strFld + ">=? and " + strFld + "<=?";
                        _SetColObject(ref wheres, strFldOrg, fld.Filter.val1, fld.DataType, false, ">=");
                        _SetColObject(ref wheres, strFldOrg, fld.Filter.val2, fld.DataType, false, "<=");
                        break;
                    case "in":
                    case "not in":
                        // For UpdateByFilter all values are joined into one inlined list passed as
                        // a plain-text parameter: text values a and b give "('a','b')" with single
                        // quotes doubled, and ints 1 and 2 give "(1,2)". No placeholder is added
                        // to the clause here.
                        if (callByUpdateByFilter)
                        {
                            wherePart = "";
                            s1 = fld.Filter.val1.ToString();
                            for (int i = 0; i < fld.Filter.vals.Count; i++)
                            {
                                Pubfunc.f_appItemToList(
                                    fld.Filter.vals[i].ToString(),ref s1, 
                                    ",", false
                                );
                            }
                            if (!(fld.DataType == CLDBCommon.ESDataTypes.ftInt || fld.DataType == CLDBCommon.ESDataTypes.ftDouble))
                            {
                                s1 = "'" + s1.Replace("'", "''").Replace(",", "','") + "'";
                            }
                            s1 = "(" + s1 + ")";
                            _SetColObject(ref wheres, strFldOrg, s1, CLDBCommon.ESDataTypes.ftText, false, fld.Filter.op,true);
                        }
                        else
                        {
                            // 值太多时使用sql字符串而非参数化
                            if (fld.Filter.vals.Count > 1980 || (fld.Filter.vals.Count > 980 && (int)dba.DBMSType == -1))
                            {
                                wherePart = strFld + " " + fld.Filter.op + " (?";
                                s1 = fld.Filter.val1.ToString();
                                for (int i = 0; i < fld.Filter.vals.Count; i++)
                                {
                                    Pubfunc.f_appItemToList(
                                        fld.Filter.vals[i].ToString(), ref s1,
                                        ",", false
                                    );
                                }
                                if (!(fld.DataType == CLDBCommon.ESDataTypes.ftInt || fld.DataType == CLDBCommon.ESDataTypes.ftDouble))
                                {
                                    s1 = "'" + s1.Replace("'", "''").Replace(",", "','") + "'";
                                }
                                wherePart += ")";
                                _SetColObject(ref wheres, strFldOrg, s1, CLDBCommon.ESDataTypes.ftText, false, fld.Filter.op, true);
                            }
                            else
                            {
                                wherePart = strFld + " " + fld.Filter.op + " (?";
                                _SetColObject(ref wheres, strFldOrg, fld.Filter.val1, fld.DataType);
                                for (int i = 0; i < fld.Filter.vals.Count; i++)
                                {
                                    wherePart += ",?";
                                    _SetColObject(ref wheres, strFldOrg, fld.Filter.vals[i], fld.DataType);
                                }

                                wherePart += ")";
                            }
                        }
                        
                        break;
                    case "is null":
                    case "is not null":
                        // Null tests take no parameter.
                        wherePart = strFld + " " + fld.Filter.op;
                        break;
                    case "empty":
                        // The plain-text parameter carries the rest of the condition as its
                        // operator text.
                        wherePart = strFld + " is null or " + strFld + "=''";
                        _SetColObject(ref wheres, strFldOrg, "", fld.DataType, false, "is null or " + strFld + "=''",true);
                        break;
                    default:
                        // The operator text goes between column and placeholder, so ">=" gives
                        // "[qty]>=?"; extra values are joined with OR.
                        wherePart = strFld + fld.Filter.op + "?";
                        _SetColObject(ref wheres, strFldOrg, fld.Filter.val1, fld.DataType,false,fld.Filter.op, fld.Filter.plainText);
                        for (int i = 0; i < fld.Filter.vals.Count; i++)
                        {
                            wherePart += " or " + strFld + fld.Filter.op + "?";
                            _SetColObject(ref wheres, strFldOrg, fld.Filter.vals[i], fld.DataType, false, fld.Filter.op, fld.Filter.plainText);
                        }
                        break;
                }
                if (where != "")
                {
                    where += " and ";
                }
                where = where + "(" + wherePart + ")";
            }
        }
        return where;
    }


    /// <summary>
    /// 判断当前对象中有无Filter
    /// </summary>
    /// <returns></returns>
    internal bool HasFilter()
    {
        // True as soon as any field has a non-empty filter operator.
        bool b = false;
        foreach (BOFld fld in m_oFlds.Values)
        {
            if (!string.IsNullOrEmpty(fld.Filter.op))
            {
                b = true;
                break;
            }
        }
        return b;
    }
    #endregion


    #region --- 数据的读取 ---
    /// <summary>
    /// 从记录集中读取指定字段的值
    /// </summary>
    /// <param name="fld"></param>
    /// <param name="rs"></param>
    /// <param name="bReal"></param>
    /// <returns></returns>
    private object _ReadFldFromRs(BOFld fld, IESRecordset rs, bool bReal = false)
    {
        // A null column yields null; other types use the typed getter for the field's column
        // position in the recordset.
        if (rs.get_fieldIsNull(fld.ColIndexInRs))
        {
            return null;
        }
        else
        {
            object v;
            switch (fld.DataType)
            {
                case CLDBCommon.ESDataTypes.ftText:
                    v = rs.get_fieldsText(fld.ColIndexInRs);
                    break;
                case CLDBCommon.ESDataTypes.ftInt:
                    v = rs.get_fieldsInt(fld.ColIndexInRs);
                    break;
                case CLDBCommon.ESDataTypes.ftDouble:
                    v = rs.get_fieldsDouble(fld.ColIndexInRs);
                    break;
                case CLDBCommon.ESDataTypes.ftDate:
                    v = rs.get_fieldsDate(fld.ColIndexInRs);
                    break;
                case CLDBCommon.ESDataTypes.ftBlob:
                    bool bBlobRead = false;
                    if( fld.BlobIsFile )
                    {
                        // The blob file name is the field's default name, or
                        // "<field>_<timestamp><ext>", placed under SourceFilePath. Except for the
                        // es_homeinfo and es_sysinfo tables, the path is first made non-repeating.
                        string s = fld.DftBlobFileName;
                        if( s == "")
                        {
                            s = fld.FldName + "_" + Pubfunc.GetTimestamp(0) + fld.BlobFileExt;
                        }
                        s = Pubfunc.FileSpec( m_sSourceFilePath , s);
                        string s1 = "";
                        if (!string.IsNullOrEmpty(TableName) && TableName.ToLower() != "es_homeinfo" && TableName.ToLower() != "es_sysinfo")
                        {
                            s = Pubfunc.GetPathNotRepeat( s , ref s1);
                        }
                        rs.ReadBlobToFile(fld.ColIndexInRs , s , ref bBlobRead);
                        // The value becomes "" when the ref flag comes back true, otherwise the
                        // file path or the text read.
                        v = bBlobRead ? "" : s;
                    }
                    else
                    {
                        string s = "";
                        rs.ReadBlobToStr(fld.ColIndexInRs, ref s, ref bBlobRead);
                        v = bBlobRead ? "" : s;
                    }
                    break;
                default:
                    v = rs.get_fieldsText(fld.ColIndexInRs);
                    break;
            }
            return v;
        }
    }


    /// <summary>
    /// 从记录集中读取记录到对象中
    /// </summary>
    /// <param name="rs"></param>
    /// <param name="append">是否是在现有结果集以后增加行</param>
    /// <param name="topN">最多读取的记录数</param>
    /// <returns></returns>
    public bool GetListFromRs(IESRecordset rs, bool append = false, int topN = 0, bool useFldAlias = false)
    {
        // Unless appending, existing records are cleared first. An empty recordset returns true
        // with nothing added.
        if (!append)
        {
           ClearValues();
        }
        if( rs.eof )
        {
            return true;
        }
        int count = 0;
        object v;
        HashSet<string> rsRecSigns = new HashSet<string>();
        string rsRecSign = "";
        bool pkInRs = false;

        // 检查关键字是否存在
        pkInRs = PkFlds != "" && DBHelper._FldsInRs(rs, PkFlds, dba.DBMSType);

        bool exists = false;
        try
        {
            // Maps each field to its recordset column; fields with a negative position are stored
            // as null.
            DBHelper.GetFldColIndexInRs(rs, m_oFlds);

            while (!rs.eof)
            {
                if( pkInRs) //-> 记录主键有效性判断
                {
                    rsRecSign = DBHelper.RecAbstract(rs , PkFlds, dba.DBMSType, true, ",");
                    // A row whose key signature was already seen in this call is skipped, so rows
                    // with keys 1, 1, 2 load as two records. The set starts empty on each call, so
                    // appended rows are not checked against earlier ones.
                    exists = !rsRecSigns.Add(rsRecSign);
                }
                if( !exists ) // -------> 防止有重复记录
                {
                    // 在记录集中读取数据，如没有此列则保存null
                    foreach( BOFld fld in m_oFlds.Values )
                    {
                        v = fld.ColIndexInRs < 0 ? null : 
                            _ReadFldFromRs(fld, rs);
                        fld.AddValues(v, true, 1);
                    }
                    m_nRecordNum ++;
                    count ++;
                    // topN counts kept rows only, so skipped duplicates do not use up the limit.
                    if( topN > 0 && count == topN )
                    {
                        break;
                    }
                }
                rs.MoveNext();
            }
            return true;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
    }


    /// <summary>
    /// 从记录集中读取第一条记录
    /// </summary>
    /// <param name="rs">指定已经填好数据的RecordSet</param>
    /// <returns>是否成功</returns>
    /// <history>创建：2005/12/13</history> 
    private bool _GetFromRs(IESRecordset rs)
    {
        // Replaces the current records with at most the first row.
        return GetListFromRs(rs, topN:1);
    }
    #endregion


    #region ---辅助方法---
    /// <summary>
    /// The view as a FROM item of a read: with its database prefix (and the view name as alias)
    /// when the table has a database, else the bracketed view name alone. Without withDbName, the
    /// table itself, as the deletes and their checks name it in their conditions.
    /// </summary>
    internal string DbViewName(bool withDbName = true, bool withAlias = true)
    {
        if (!withDbName)
            return SqlHelper.AddSquareBrackets(TableName, dba.DBMSType);
        if (string.IsNullOrEmpty(Db))
            return SqlHelper.AddSquareBrackets(ViewName, dba.DBMSType);
        return GetFromSpec(true, withAlias);
    }

    /// <summary>
    /// Puts every field back to the values it held when last read or saved.
    /// </summary>
    internal void RollbackChanges()
    {
        foreach (BOFld fld in m_oFlds.Values)
        {
            fld.Rollback();
        }
    }

    /// <summary>
    /// Without a database name the spec is just the bracketed table or view name. With one it is
    /// the db-qualified spec, followed by " as " and the bracketed name when addTbAlias is set, so
    /// the name still works as a column prefix.
    /// </summary>
    internal string GetFromSpec(bool bView = false, bool addTbAlias = true)
    {
        string sTbName = "";
        sTbName = bView ? ViewSpec : TableSpec;

        string tn;
        if( bView )
        {
            tn = SqlHelper.AddSquareBrackets(ViewName, dba.DBMSType);
            if(string.IsNullOrEmpty(Db))
            {
                sTbName = tn;
            }
            else
            {
                sTbName = ViewSpec;
                if( addTbAlias )
                {
                    sTbName = sTbName + " as " + SqlHelper.AddSquareBrackets(ViewName, dba.DBMSType);
                }
            }
        }
        else
        {
            tn = SqlHelper.AddSquareBrackets(TableName, dba.DBMSType);
            if(string.IsNullOrEmpty(Db))
            {
                sTbName = tn;
            }
            else
            {
                sTbName = TableSpec;
                if( addTbAlias )
                {
                    sTbName = sTbName + " as " + SqlHelper.AddSquareBrackets(TableName, dba.DBMSType);
                }
            }
        }
        return sTbName;
    }
    #endregion


    #region --- 属性及字段操作 ---
    /// <summary>
    /// Returns the field or throws ESProgException naming the field and table.
    /// </summary>
    private BOFld _ValidField(string fldName)
    {
        BOFld fld;
        if (!m_oFlds.TryGetValue(fldName, out fld))
        {
            throw new ESProgException(string.Format("Field '{0}' not defined in table '{1}'" , fldName ,  this.TableName));
        }
        return fld;
    }
    #endregion


    #region ---得到字段的一般信息---


    internal void LoadColumnLen ()
    {
        // Runs only for SQL Server, Sybase, PostgreSQL and MySQL; other types keep the lengths
        // from field definitions.
        if (m_oDba.DBMSType != DBMSTypes.cmMsSql && m_oDba.DBMSType != DBMSTypes.cmSyAse && m_oDba.DBMSType != DBMSTypes.CmPg && m_oDba.DBMSType != DBMSTypes.cmMySql )
        {
            // ACCESS等不支持列长的数据库采用了cod文件指定的长度，
            return;
        }
        try
        {
            IDBAccessor dba1 = null;
            // The existing connection is used when no database is set or it matches; otherwise a
            // connection to Db is created, and a null result ends the method.
            if ( string.IsNullOrEmpty(Db) || m_oDba.db == Db)
            {
                dba1 = m_oDba;
            }
            // 使用新建的连接
            else
            {
                CESTypeConnState connState = m_oConnState;
                connState.db = Db;
                dba1 = DBHelper.CreateDba(connState);
                if(dba1 == null)
                {
                    return;
                }
            }
            Dictionary<string, int> list = DBHelper.GetColumnLen(dba1, TableName);
            if (list == null)
            {
                return;
            }
            foreach (string f in list.Keys)
            {
                BOFld fld;
                // Column names are matched directly, then in bracketed form; columns with no
                // matching field are skipped.
                if (m_oFlds.ContainsKey(f))
                {
                    fld = m_oFlds[f];
                }
                else
                {
                    if (!m_oFlds.ContainsKey(SqlHelper.AddSquareBrackets(f, dba1.DBMSType)))
                    {
                        continue;
                    }
                    fld = m_oFlds[SqlHelper.AddSquareBrackets(f, dba1.DBMSType)];
                }
                // The database length replaces the defined one when it is 0 or larger: defined 20
                // with database 50 becomes 50, database 10 keeps 20, and database 0 sets 0.
                if (list[f] ==0 ||fld.Len < list[f])
                {
                    fld.Len = list[f];
                }
                fld.TableName = TableName;
                fld.CheckLen();
            }
        }
        catch (Exception e)
        {
            // Any failure is passed on through ThrowError with its message.
            ThrowError(e.Message);
        }
    }


    /// <summary>
    /// Same length rule as SetFldValue with checkValueLength, but the error names only the field's
    /// display name; undefined names throw first.
    /// </summary>
    internal void CheckFldLen(string fldName, object v)
    {

        // 检查列的长度，否则会在数据库中产生异常
        string fn = fldName.ToLower();
        _CheckFldName(fn);
        BOFld fld = m_oFlds[fn];
        if (fld.DataType == CLDBCommon.ESDataTypes.ftText && fld.Len > 0)
        {
            int fldLen = fld.Len;
            if (v != null && v.ToString().Length > fld.Len)
            {
                throw new ESUserInputException((int)ErrNo.string_too_long,
                    fld.FldNameDisp, fldLen.ToString(), v.ToString());
            }
        }
    }
    #endregion


    /// <summary>
    /// Tells _SetColObject which value to read: the current value, the old value, or the filter's
    /// first value with its operator.
    /// </summary>
    private enum ParaSource : int
    {
        useValue = 0,
        useOldValue = 1,
        useFilter = 2
    }


    /// <summary>
    /// Error numbers passed to SetErr and to the exceptions thrown here; duplicate_key is also
    /// CheckKeyUnique's default code.
    /// </summary>
    private enum ErrNo : int 
    {
        Undefined = -1,
        /// <summary>
        /// 系统自动赋值规则名不存在
        /// </summary>
        sysId_not_defined = 10100,
        /// <summary>
        /// 字段不存在
        /// </summary>
        fld_not_defined = 10101,
        /// <summary>
        /// 未找到记录
        /// </summary>
        getone_not_found = 10102,
        /// <summary>
        /// 本记录存在下级记录，不能删除本记录
        /// </summary>
        cannot_delete_selfref_exists = 10103,
        /// <summary>
        /// 可能插入了重复记录
        /// </summary>
        duplicate_key = 10104,
        /// <summary>
        /// 超出了长度
        /// </summary>
        string_too_long = 10105,
        /// <summary>
        /// 不是DateTime型
        /// </summary>
        is_not_date = 10106
    }
}
