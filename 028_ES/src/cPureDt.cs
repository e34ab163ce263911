/*
 * Describes one data table definition: its id and name, its field set, whether it comes from a
 * data source, and how to reference it in SQL for the current DBMS. RefreshByDB_ copies the
 * current id, name and fields into the _0 properties and OrgFields as the last synced state.
 * GetDeletedFieldIds compares the current fields against that snapshot to find removed fields.
 * RefName, RefName_UpdDS_DM and DsName build the table reference from DsId, RealName, LinkName,
 * FdsName and Schem.
 */
using CLDBCommon;

public class cPureDt : BOItem
{
  public int Id
  {
    get
    {
      return m_id;
    }
    set
    {
      m_id = value;
    }
  }

  /// <summary>
  /// Id_0 and Name_0 can only be set inside the assembly; RefreshByDB_ sets them to Id and Name.
  /// </summary>
  public int Id_0
  {
    get
    {
      return m_id0;
    }
    internal set
    {
      m_id0 = value;
    }
  }

  public string Name
  {
    get
    {
      return m_name;
    }
    set
    {
      m_name = value;
    }
  }

  public string Name_0
  {
    get
    {
      return m_name0;
    }
    internal set
    {
      m_name0 = value;
    }
  }

  public bool ReadOnly
  {
    get
    {
      return m_readOnly;
    }
    internal set
    {
      m_readOnly = value;
    }
  }

  public bool BuiltIn
  {
    get
    {
      return m_builtIn;
    }
    internal set
    {
      m_builtIn = value;
    }
  }

  public bool Created = false;
  public bool IsView = false;
  public bool IsWebApi = false;
  public string ViewClassPath = "";
  public string WebApiClassPath = "";
  public bool CanMap = true;
  public int DsId = 0;


  public string FdsName = "";
  public string RealName = "";
  public string LinkName = "";
  private int m_id = 0;
  private int m_id0 = 0;
  private string m_name;
  private string m_name0;
  private bool m_readOnly;
  private bool m_builtIn = false;
  private string m_schem;
  private string m_catalog;
  private string m_dataSrc;
  /// <summary>
  /// A nonzero DsId means the table comes from a data source rather than being a self-built table.
  /// </summary>
  public bool InLinkServer
  {
    get
    {
      return DsId == 0 ? false : true;
    }
  }
  public string Schem
  {
    get
    {
      return m_schem;
    }
    set
    {
      m_schem = value;
    }
  }

  public string Catalog
  {
    get
    {
      return m_catalog;
    }
    set
    {
      m_catalog = value;
    }
  }

  public string DataSrc
  {
    get
    {
      return m_dataSrc;
    }
    set
    {
      m_dataSrc = value;
    }
  }


  public CLDBCommon.DBMSTypes FdsDbmsType;

  /// <summary>
  /// 返回数据结构对象内的字段集（对象化的字段集合，很强大）
  /// </summary>
  public ESDBFields Fields
  {
    get
    {
      return m_lFields;
    }
    set
    {
      m_lFields = value;
    }
  }

  /// <summary>
  /// 返回最近一次同步时的原字段集，用于比较被删除的字段
  /// </summary>
  internal ESDBFields OrgFields
  {
    get
    {
      return m_lFields_0;
    }
    set
    {
      m_lFields_0 = value;
    }
  }


  protected ESDBFields m_lFields = new ESDBFields();
  protected ESDBFields m_lFields_0 = new ESDBFields();
  private ESDtDesignerAcl m_acl = new ESDtDesignerAcl();


  /// <summary>
  /// BuiltIn is passed as needWithBrackets, so for built-in tables without a data source the real
  /// name is returned without brackets being added.
  /// </summary>
  public string RefName(bool viaLinkSvr = true)
  {
    return GetRefName(this.DsId, this.RealName, this.LinkName, this.FdsDbmsType, this.BuiltIn, viaLinkSvr);
  }

  /// <summary>
  /// 当前库为达梦库时，通过DBLink引用数据源表的名称
  /// </summary>
  public string RefName_UpdDS_DM()
  {
    string result = "";
    // Returns an empty string unless the current database is DM. The format then depends on the
    // data source DBMS: DM gives Schem.RealName@FdsName, SQL Server gives RealName@"FdsName",
    // Oracle puts Schem. in front when Schem is not empty, and unlisted types fall back to
    // LinkName.
    if (this.DBMSType2 == DBMSTypes.DM)
    {
      switch (this.FdsDbmsType)
      {
        case DBMSTypes.DM:
          result = string.Format("{0}.{1}@{2}", this.Schem, this.RealName, this.FdsName);
          break;
        case DBMSTypes.SqlServer:
          result = string.Format("{0}@\"{1}\"", this.RealName, this.FdsName);
          break;
        case DBMSTypes.OracleOci:
        case DBMSTypes.OracleOleDb:
          result = string.Format("{0}@\"{1}\"", this.RealName, this.FdsName);
          if (this.Schem != "")
          {
            result = this.Schem + "." + result;
          }
          break;
        case DBMSTypes.IbmDb2:
          result = string.Format("{0}.{1}@\"{2}\"", this.Schem, this.RealName, this.FdsName);
          break;
        default:
          result = this.LinkName;
          break;
      }
    }
    return result;
  }

  public string DsName(bool viaLinkSvr = false)
  {
    // Empty when there is no data source or when the link server is used. Otherwise it returns
    // FdsName only when DBHelper.DsOpd accepts the data source DBMS.
    if (DsId == 0)
    {
      return "";
    }
    else if (viaLinkSvr == true)
    {
      return "";
    }
    else
    {
      if (DBHelper.DsOpd(FdsDbmsType) == true)
      {
        return this.FdsName;
      }
      else
      {
        return "";
      }
    }
  }

  private string GetRefName(int dsId, 
    string realName,
    string linkName,
    CLDBCommon.DBMSTypes dsDbmsType,
    bool needWithBrackets=false,
    bool viaLinkSvr = true)
  {
    string result = "";
    if (dsId == 0)
    {
      // 自建库/非数据源
      if (string.IsNullOrEmpty(realName))
      {
        return result;
      }
      result = SqlHelper.WithBrackets(realName, this.DBMSType2) || needWithBrackets ==true? realName : SqlHelper.AddSquareBrackets(realName, this.DBMSType2);
    }
    else
    {
      if (viaLinkSvr)
      {
        // 交互sql中可以用LinkServer
        result = linkName;
        // Outside SQL Server the link name is wrapped in parentheses, e.g. X becomes (X).
        if (this.DBMSType2 != DBMSTypes.SqlServer)
        {
          result = "(" + result + ")";
        }
      }
      else
      {
        if (DBHelper.DsOpd(dsDbmsType))
        {
          // The name gets brackets only if it does not already start with [, e.g. T becomes [T].
          result = realName.Substring(0, 1) == "[" || needWithBrackets==true? realName : "[" + realName + "]";
        }
        else
        {
          result = linkName;
        }
      }
    }
    return result;
  }

  /// <summary>
  /// 把内存里的属性不断更新到原属性数据集里
  /// </summary>
  internal override void RefreshByDB_()
  {
    // Marks the item as stored and rebuilds OrgFields from the current fields. GetDeletedFieldIds
    // later compares against this snapshot.
    this.ExistsInDB = true;
    this.Id_0 = this.Id;
    this.Name_0 = this.Name;
    m_lFields_0.Clear();
    foreach (ESDBField field in this.m_lFields)
    {
      field.Id_0 = field.Id;
      field.Name_0 = field.Name;
      m_lFields_0.Add(field.Name, field, field.Id);
      // Registers the id with the current field set if it is missing, so ContainsId finds it
      // afterwards.
      if (!m_lFields.ContainsId(field.Id))
      {
        m_lFields.AddId(field.Id, field.Name);
      }
    }
  }

  /// <summary>
  /// Lists the ids in OrgFields that Fields no longer contains, comma separated, e.g. snapshot ids
  /// 3,5,7 and current ids 3,7 give "5". Nothing deleted gives an empty string.
  /// </summary>
  internal string GetDeletedFieldIds()
  {
    string result = "";
    foreach (ESDBField field in this.m_lFields_0)
    {
      if (!m_lFields.ContainsId(field.Id))
      {
        if (!string.IsNullOrEmpty(result))
        {
          result = result + ",";
        }
        result = result + field.Id;
      }
    }
    return result;
  }

  public string NameBak()
  {
    // Appends _bak inside any brackets, e.g. T becomes T_bak and [T] becomes [T_bak] with brackets
    // for the current DBMS.
    if (!SqlHelper.WithBrackets(Name, this.DBMSType2))
    {
      return Name + "_bak";
    }
    else
    {
      return SqlHelper.AddSquareBrackets(SqlHelper.RemoveBrackets(Name, this.DBMSType2) + "_bak", this.DBMSType2);
    }
  }


  public ESDtDesignerAcl Acl
  {
    get
    {
      return m_acl;
    }
    set
    {
      m_acl = value;
    }
  }

}
