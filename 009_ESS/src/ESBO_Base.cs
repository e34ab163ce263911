using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Xml.Serialization;
using System.Xml.Schema;

using CoreExternal;
using CLDBCommon;
using ESCross.FileSys;

public class BOFld
{
    public string Collate;

    public bool NoRead;  //2018-06-16。 有的字段存在，不读取。例如 delver DownloadTime,UploadTime。数据库中是有的，但不读。
    public bool IsIdentity;
    public bool UseDefaultWhenNull;



    public BOFld()
    {
        Collate = "";
        UseDefaultWhenNull = true;
        
        m_vals = new List<object>();
        m_origVals = new List<object>();
        m_srcRef = new List<object>();
        m_valStates = new List<Enum_FldValueState>();
        m_filter = new BOFilter();
    }

    static BOFld()
    {
        Dictionary<ESDataTypes, string> dfV = new Dictionary<ESDataTypes, string>() {
            { ESDataTypes.String, "" },
            { ESDataTypes.Blob, "" },
            { ESDataTypes.Int, (0).ToString() },
            { ESDataTypes.Decimal, (0m).ToString() },
            { ESDataTypes.DateTime, DateTime.MinValue.ToString() }
        };

        // Default display text per data type, kept as strings because Text() returns text. Types
        // missing here fall back to an empty string in DefaultValue().
        m_dfVByDt = dfV;
    }


    #region 基本属性

    //表名
    private string m_tableName;
    public string TableName
    {
        get
        {
            return m_tableName;
        }
        set
        {
            m_tableName = value;
        }
    }

    //--1
    //字段--Identifier(with default)
    private string m_fldName;
    public string FldName
    {
        get
        {
            return m_fldName;
        }
        set
        {
            m_fldName = value;
        }
    }

    //--2
    //字段显示名称
    private string m_fldNameDisp;
    public string FldNameDisp
    {
        get
        {
            return m_fldNameDisp;
        }
        set
        {
            m_fldNameDisp = value;
        }
    }

    //--3
    //字段标签
    private string m_fldAlias;
    public string FldAlias
    {
        get
        {
            return m_fldAlias;
        }
        set
        {
            m_fldAlias = value;
        }
    }

    //--4
    //字段表达式
    private string m_fldExpr;
    public string FldExpr
    {
        get
        {
            return m_fldExpr;
        }
        set
        {
            m_fldExpr = value;
        }
    }
    //--5
    //字段数据类型
    private ESDataTypes m_dataType;
    public ESDataTypes DataType
    {
        get
        {
            return m_dataType;
        }
        set
        {
            m_dataType = value;
        }
    }

    //--6
    //字段是否以文件形式保存
    private bool m_blobIsFile;
    public bool BlobIsFile
    {
        get
        {
            return m_blobIsFile;
        }
        set
        {
            m_blobIsFile = value;
        }
    }

    //--6
    //字段是否以文件形式保存的情况下，默认文件名
    private string m_dftBlobFileName;
    public string DftBlobFileName
    {
        get
        {
            return m_dftBlobFileName;
        }
        set
        {
            m_dftBlobFileName = value;
        }
    }

    //--7
    //字段长度
    private int m_len;
    public int Len
    {
        get
        {
            return m_len;
        }
        set
        {
            m_len = value;
        }
    }

    //--8
    //字段只读
    private bool m_readOnly;
    public bool ReadOnly
    {
        get
        {
            return m_readOnly;
        }
        set
        {
            m_readOnly = value;
        }
    }

    //--11
    //字段系统标识名称    
    private CESEnum_SysId m_sysIdName;
    public CESEnum_SysId SysIdName
    {
        get
        {
            return m_sysIdName;
        }
        set
        {
            m_sysIdName = value;
        }
    }

    //--15
    //字段是主键
    private bool m_isPk;
    public bool IsPk
    {
        get
        {
            return m_isPk;
        }
        set
        {
            m_isPk = value;
        }
    }

    //--16 
    //字段的akId 49-65534
    private short m_akId;
    public short AkId
    {
        get
        {
            return m_akId;
        }
        set
        {
            m_akId = value;
        }
    }

    //--17  
    //字段摘要，2006-07-03(由于UDI产生的字段，可能和参考BO表的摘要字段相同。所以增加此摘要字段，解决以下问题：两个摘要字段同名的情况下，使用了相同的字段值之需要加下面的判断 m_items[i].IsAbstractFld == isAbs)
    private bool m_isAbstractFld;
    public bool IsAbstractFld
    {
        get
        {
            return m_isAbstractFld;
        }
        set
        {
            m_isAbstractFld = value;
        }
    }

    private static Dictionary<ESDataTypes, string> m_dfVByDt;

    //子属性-小数位数
    private int m_dec;
    public int Dec
    {
        get
        {
            return m_dec;
        }
        set
        {
            m_dec = value;
        }
    }

    //inner type

    //OAK external db data type
    //DB_T_DATETIME2 to oa datetime, change when send to db
    private string m_innerType;
    public string InnerType
    {
        get
        {
            return m_innerType;
        }
        set
        {
            m_innerType = value;
        }
    }

    //列在查询结果集中的顺序,从0开始。
    //2013-03-08,例如：select count(UsrId) from Table。UsrId对应的列顺序为0。未对power空间进行处理。
    //2013-03-08,例如：select UsrId + "hello" from Table。UsrId对应的列顺序为0。对power空间进行了处理。
    //2013-03-08,例如：select Usr.Session from Usr join Session. UsrId对应的列顺序为1。对power空间进行了处理。
    //                因为配置了ShowFieldExpr,应该以expr方式为准，正常情况下应该用BOFld.FieldName在结果集中定位对应的列。
    private int m_colIndexInRs;
    public int ColIndexInRs
    {
        get
        {
            return m_colIndexInRs;
        }
        set
        {
            m_colIndexInRs = value;
        }
    }

    //2007-05-17
    //内部检查参数不能为null
    public void SetFilter(object v, string op = "=", object v1 = null)
    {
        m_filter.op = op;
        m_filter.val1 = v;
        m_filter.val2 = v1;
        m_filter.vals.Clear();
    }

    //2016-08-28
    public void AddValue2Filter(object v)
    {
        m_filter.vals.Add(v);
    }

    //2016-04-21
    public void ClearFilter()
    {
        // Only the operator is reset, and val1, val2 and vals keep their contents. An empty op is
        // what marks the filter as cleared.
        m_filter.op = "";
    }

    //m_filter对应的是程序内部自定义的filter
    private BOFilter m_filter;

    //用户自定义filter对应到ESBO_View中的m_Filter
    //m_filter只用在程序内部使用
    public BOFilter Filter
    {
        get
        {
            return m_filter;
        }
    }

    #endregion

    #region value state
    //2008-04-06,增加变量m_valStates。
    //将Text函数和value函数综合，按照状态的方式进行处理
    private List<object> m_vals;
    /// <summary>
    /// m_vals, m_origVals, m_srcRef and m_valStates are parallel lists: every add, insert, remove
    /// and clear touches all four, so index i names the same value slot in each.
    /// </summary>
    private List<object> m_origVals;
    //source reference, source to oa
    private List<object> m_srcRef;
    private List<Enum_FldValueState> m_valStates;

    private string DefaultValue()
    {
        string st = "";
        if (!BOFld.m_dfVByDt.TryGetValue(DataType, out st))
        {
            st = "";
        }
        return st;
    }

    /// <summary>
    /// Numeric types are returned bare and other types are quoted when withQuotes is set. For
    /// example, a String default becomes ''.
    /// </summary>
    public object DftValue(bool withQuotes = false)
    {
        object res = new object();
        res = DftValue();

        if (!(DataType == ESDataTypes.Int || DataType == ESDataTypes.Decimal))
        {
            if (withQuotes)
            {
                res = '\'' + res.ToString() + '\'';
            }
        }
        return res;
    }

    // return default text if it does not exist
    public string Text(int i = 0)
    {
        string v = DefaultValue();
        if (i < m_vals.Count)
        {

            v = (m_valStates[i] == Enum_FldValueState.isNull) ? string.Empty : m_vals[i].ToString();
        }
        return v;
    }

    //~2008-04-06

    public object Value(int i, bool oldValue = false)
    {
        // Out of range gives the type default. oldValue returns the stored original, which is null
        // for values not read from the database unless Refresh ran.
        if (i > m_vals.Count - 1) return DftValue();

        if (oldValue) return m_origVals[i];
        return m_vals[i];
    }

    public object Source(int i)
    {
        if (i > m_srcRef.Count - 1) return null;
        return m_srcRef[i];
    }

    private object DftValue()
    {
        return DBHelper.DftValue(m_dataType);
    }

    /// <summary>
    /// Index must exist, because the list indexer throws otherwise.
    /// </summary>
    public bool IsNull(int i)
    {
        return m_valStates[i] == Enum_FldValueState.isNull;
    }

    public bool IsPlainText(int i)
    {
        return m_valStates[i] == Enum_FldValueState.plainText;
    }

    /// <summary>
    /// Appends num slots. A null v becomes the type default only while UseDefaultWhenNull is set;
    /// otherwise the slot is stored as null and marked isNull.
    /// </summary>
    public void AddValues(object v = null, bool fromDB = false, int num = 1)
    {
        object vv = null;
        if (v == null && this.UseDefaultWhenNull)
        {
            vv = DftValue();
        }
        else
        {
            vv = v;
        }
        for (int i = 0; i < num; i++)
        {
            // Non-blob values go to m_vals. The original value is recorded only for database
            // reads, so a later compare can tell loaded values from new ones.
            if (this.DataType != ESDataTypes.Blob)
            {
                m_vals.Add(vv);
                m_origVals.Add(fromDB ? vv : null);
                m_srcRef.Add(null);
            }
            else
            {
                // Blob content is held in m_srcRef, and the value and original stay null. Value()
                // for a blob slot therefore returns null while Source() returns the content.
                m_vals.Add(null);
                m_origVals.Add(null);
                m_srcRef.Add(vv);
            }
            m_valStates.Add(vv == null ? Enum_FldValueState.isNull : Enum_FldValueState.normal);
        }
    }

    /// <summary>
    /// Inserts num copies at the same position, so they end up contiguous. Inserted slots never
    /// carry an original value and are always marked normal.
    /// </summary>
    public void InsertValues(int at, object v = null, bool before = true, int num = 1)
    {
        object vv;
        if (v == null)
        {
            vv = DftValue();
        }
        else
        {
            vv = v;
        }
        int start = before ? at : at + 1;
        // Past the end this becomes an append. The raw v is passed on, so there a null follows
        // UseDefaultWhenNull and the blob rules, unlike the insert path below.
        if (start >= m_vals.Count)
        {
            AddValues(v, false, num);
            return;
        }
        for (int i = 0; i < num; i++)
        {
            m_vals.Insert(start, vv);
            m_origVals.Insert(start, null);
            m_srcRef.Insert(start, null);
            m_valStates.Insert(start, Enum_FldValueState.normal);
        }
    }

    /// <summary>
    /// Either the whole range at..at+num-1 exists and is removed, or nothing changes. An
    /// out-of-range request is ignored without an error.
    /// </summary>
    public void RemoveValues(int at, int num = 1)
    {
        int ct = m_vals.Count;
        if (at >= 0 && at + num <= ct)
        {
            // Removing from the highest index down keeps the lower indexes of the range valid
            // while items shift.
            for (int i = num - 1; i >= 0; i--)
            {
                m_vals.RemoveAt(at + i);
                m_origVals.RemoveAt(at + i);
                if (at + i < m_srcRef.Count)
                    m_srcRef.RemoveAt(at + i);
                m_valStates.RemoveAt(at + i);
            }
        }
    }

    public void ClearValues()
    {
        m_vals.Clear();
        m_origVals.Clear();
        m_valStates.Clear();
        m_srcRef.Clear();
    }

    public void SetValue(object v, int index = 0, bool fromDB = false, object source = null, Enum_FldValueState valueState = Enum_FldValueState.normal)
    {
        object oldV = fromDB ? v : null;
        SetValue(v, oldV, index, source, valueState);
    }

    /// <summary>
    /// Null and empty text pass without a check. Any conversion failure is rethrown as
    /// ESProgException naming the display name and the offending value.
    /// </summary>
    private void ChkDataTypeWhenSetValue(object e)
    {
        if (e == null)
            return;
        if (String.IsNullOrEmpty(e.ToString()))
            return;
        try
        {
            switch (DataType)
            {
                case ESDataTypes.Int:
                    Convert.ToInt32(e);
                    break;
                case ESDataTypes.Decimal:
                    // Convert.ToDecimal rejects exponent notation, so text with E is parsed with
                    // NumberStyles.Float instead. For example, "1.5E3" gives 1500.
                    if (e.ToString().Contains("E") || e.ToString().Contains("e"))
                        Decimal.Parse(e.ToString(), System.Globalization.NumberStyles.Float);
                    else
                        Convert.ToDecimal(e);
                    break;
                case ESDataTypes.DateTime:
                    Convert.ToDateTime(e);
                    break;
            }
        }
        catch
        {
            throw new ESProgException(string.Format("更新的数据{0}类型错误:{1}", FldNameDisp, e.ToString()));
        }
    }

    /// <summary>
    /// Type checks run only for the normal state, so isNull or plainText values may hold text that
    /// does not parse as the field type.
    /// </summary>
    public void SetValue(object v, object oldV, int index = 0, object source = null, Enum_FldValueState valueState = Enum_FldValueState.normal)
    {
        if (valueState == Enum_FldValueState.normal)
        {
            ChkDataTypeWhenSetValue(v);
            ChkDataTypeWhenSetValue(oldV);
        }

        // Grows the lists so index exists. For example, with 2 slots and index 4, 4-(2-1)=3 slots
        // are added, giving 5.
        if (m_vals.Count < index + 1)
        {
            AddValues(null, false, index - (m_vals.Count - 1));
        }
        m_vals[index] = v;
        m_origVals[index] = oldV;
        // A null source keeps the previous source, except for an isNull value, where it is reset
        // to an empty string.
        if (source != null)
            m_srcRef[index] = source;
        else
        {
            if (valueState == Enum_FldValueState.isNull)
                m_srcRef[index] = "";
        }
        m_valStates[index] = valueState;

    }

    //为非数据库读取获取的数据设置原始值【原...是没有存储到数据库中的】。
    public void Refresh(int index = 0)
    {
        if (m_vals.Count > index && m_origVals.Count > index)
        {
            m_origVals[index] = m_vals[index];
        }
    }

    //2009-01-08
    public void CheckLen()
    {
        if (DataType != ESDataTypes.String)
            return;
        // Len 0 means no length limit. Only String fields are checked, and the first value over
        // Len throws.
        if (Len == 0)
            return;
        int ct = m_vals.Count;
        for (int i = 0; i < ct; i++)
        {
            if (m_vals[i].ToString().Length > Len)
            {
                throw new ESProgException(ResourceExternal.ErrMsg(53145, this.TableName, this.FldNameDisp, Len.ToString(), m_vals[i].ToString()));
            }
        }
    }

    #endregion
}

public abstract class BOItem : ESBaseObj
{
    /// <summary>
    /// 此对象是否已经存在于数据库中
    /// </summary>
    private bool m_existsInDB;
    public bool ExistsInDB
    {
        get
        {
            return m_existsInDB;
        }
        set
        {
            m_existsInDB = value;
        }
    }

    /// <summary>
    /// 创建人编号
    /// </summary>
    private int m_creUid;
    public int CreUid
    {
        get
        {
            return m_creUid;
        }
        set
        {
            m_creUid = value;
        }
    }

    /// <summary>
    /// 创建人名称
    /// </summary>
    private string m_creUName;
    public string CreUName
    {
        get
        {
            return m_creUName;
        }
        set
        {
            m_creUName = value;
        }
    }

    /// <summary>
    /// 创建时间
    /// </summary>
    private DateTime m_creTime;
    public DateTime CreTime
    {
        get
        {
            return m_creTime;
        }
        set
        {
            m_creTime = value;
        }
    }

    /// <summary>
    /// 最后更新人编号
    /// </summary>
    private int m_updUid;
    public int UpdUid
    {
        get
        {
            return m_updUid;
        }
        set
        {
            m_updUid = value;
        }
    }

    /// <summary>
    /// 最后更新人名称
    /// </summary>
    private string m_updUName;
    public string UpdUName
    {
        get
        {
            return m_updUName;
        }
        set
        {
            m_updUName = value;
        }
    }

    /// <summary>
    /// 最后更新时间
    /// </summary>
    private DateTime m_updTime;
    public DateTime UpdTime
    {
        get
        {
            return m_updTime;
        }
        set
        {
            m_updTime = value;
        }
    }


    public void RefreshDesigner_(CESTypeConnState st)
    {
        // User id 0 means no logged-in user, so neither the creator nor the updater fields are
        // touched.
        if (st.loginInfo.userId == 0)
            return;

        // Creator fields are set only before the first save. The updater fields are refreshed on
        // every call.
        if (m_existsInDB == false)
        {
            this.CreUid = st.loginInfo.userId;
            this.CreUName = st.loginInfo.userName;
            this.CreTime = DateTime.Now;
        }

        this.UpdUid = st.loginInfo.userId;
        this.UpdUName = st.loginInfo.userName;
        this.UpdTime = DateTime.Now;


    }

    abstract internal void RefreshByDB_();
}
