using CLDBCommon;

// cESDataSource : Class for a datasource.

public class cESDataSource : BOItem
{

    /// <summary>
    /// Public field with no property around it, unlike the other settings; it is left false on
    /// construction.
    /// </summary>
    public bool InDoubt = false;
    private int id;
    private int dbId;
    private string name;
    private string dbName;
    private CESEnum_DsType dsType;
    private CLDBCommon.DBMSTypes dbmsType;
    private string dataSrc;
    private int port;
    private string uId;
    private string pwd;
    private string db;
    private string lnkServerName;
    private int subType;
    private CESEnum_DBTransType transType;
    private int state;
    private CESEnum_JoinType joinType;
    private int baseAppId;
    private int fromYear;
    private int toYear;
    private string provider;

    // Id of the datasource
    public int Id
    {
        get
        {
            return this.id;
        }
        set
        {
            this.id = value;
        }
    }

    // Id of the datasource in database.
    internal int DbId
    {
        get
        {
            return this.dbId;
        }
        set
        {
            this.dbId = value;
        }
    }

    // Name of the datasource
    public string Name
    {
        get
        {
            return this.name;
        }
        set
        {
            this.name = value;
        }
    }

    // Name of the datasource in database
    internal string DbName
    {
        get
        {
            return this.dbName;
        }
        set
        {
            this.dbName = value;
        }
    }

    // Datasource type
    public CESEnum_DsType DsType
    {
        get
        {
            return this.dsType;
        }
        set
        {
            this.dsType = value;
        }
    }

    //DBMS type of the datasource
    public CLDBCommon.DBMSTypes DbmsType
    {
        get
        {
            return this.dbmsType;
        }
        set
        {
            this.dbmsType = value;
        }
    }

    // Name or alias of datasource
    public string DataSrc
    {
        get
        {
            return this.dataSrc;
        }
        set
        {
            this.dataSrc = value;
        }
    }

    // Port of the datasource if available
    public int Port
    {
        get
        {
            return this.port;
        }
        set
        {
            this.port = value;
        }
    }

    // User id of the datasource
    public string UId
    {
        get
        {
            return this.uId;
        }
        set
        {
            this.uId = value;
        }
    }

    // Password of the datasource
    public string Pwd
    {
        get
        {
            return this.pwd;
        }
        set
        {
            this.pwd = value;
        }
    }

    // Database (catalog/schema) name if available
    public string Db
    {
        get
        {
            return this.db;
        }
        set
        {
            this.db = value;
        }
    }

    // Linked server name (for SQL Server only)
    public string LnkServerName
    {
        get
        {
            return this.lnkServerName;
        }
        set
        {
            this.lnkServerName = value;
        }
    }

    // Sub type of the datasource
    public int SubType
    {
        get
        {
            return this.subType;
        }
        set
        {
            this.subType = value;
        }
    }

    // Transaction type of the datasource
    public CESEnum_DBTransType TransType
    {
        get
        {
            return this.transType;
        }
        set
        {
            this.transType = value;
        }
    }

    // State of the datasource
    public int State
    {
        get
        {
            return this.state;
        }
        set
        {
            this.state = value;
        }
    }

    // join type for the datasource (auto or manual)
    public CESEnum_JoinType JoinType
    {
        get
        {
            return this.joinType;
        }
        set
        {
            this.joinType = value;
        }
    }

    // Base app id for fact datasource
    public int BaseAppId
    {
        get
        {
            return this.baseAppId;
        }
        set
        {
            this.baseAppId = value;
        }
    }

    // From year of the datasource
    public int FromYear
    {
        get
        {
            return this.fromYear;
        }
        set
        {
            this.fromYear = value;
        }
    }

    // To year of the datasource
    public int ToYear
    {
        get
        {
            return this.toYear;
        }
        set
        {
            this.toYear = value;
        }
    }

    // OLEDB provider
    public string Provider
    {
        get
        {
            return this.provider;
        }
        set
        {
            this.provider = value;
        }
    }

    // Constructor
    public cESDataSource()
    {
        // Id and DbId both start at 0, so a new object has no database identity of its own yet.
        this.Id = 0;
        // DbId is internal, so only this assembly can set the stored identity directly.
        this.DbId = 0;
        // Strings start empty rather than null, so callers can read them before anything is
        // assigned.
        this.Name = "";
        this.DbName = "";
        // A new datasource is an application database, uses no transactions and joins
        // automatically until set otherwise.
        this.DsType = CESEnum_DsType.AppDb;
        // DbmsType starts as the zero value of DBMSTypes, whatever member that maps to.
        this.DbmsType = 0;
        this.DataSrc = "";
        this.Port = 0;
        this.UId = "";
        this.Pwd = "";
        this.Db = "";
        this.LnkServerName = "";
        this.SubType = 0;
        this.TransType = CESEnum_DBTransType.NotUseTrans;
        this.State = 0;
        // JoinType picks automatic or manual joining for this datasource.
        this.JoinType = CESEnum_JoinType.autoJoin;
        // BaseAppId is only meaningful for a fact datasource.
        this.BaseAppId = 0;
        // A year range of 0 to 0 means no years have been set yet.
        this.FromYear = 0;
        this.ToYear = 0;
        this.Provider = "";
    }

    // Whether the datasource is SQLAtHome instance
    public bool SqlHomeInst
    {
        get
        {
            // SubType holds the raw value of CESEnum_DSSubType, so any subtype other than
            // SQLAtHome reads as false here.
            return (this.SubType == (int)CESEnum_DSSubType.SQLAtHome);
        }
        set
        {
            // Setting false always writes NormalDB, replacing any other subtype that was stored
            // before.
            if (value == true)
                this.SubType = (int)CESEnum_DSSubType.SQLAtHome;
            else
                this.SubType = (int)CESEnum_DSSubType.NormalDB;
        }
    }

    /// <summary>
    /// Copies the current Id and Name into the database-side DbId and DbName and sets ExistsInDB,
    /// so afterwards the object counts as already stored under those values.
    /// </summary>
    internal override void RefreshByDB_()
    {
        // Set the database id
        this.DbId = this.Id;
        // DbName keeps the name last saved, so comparing it with Name shows whether the name has
        // changed since.
        this.DbName = this.Name;
        // Set last, only after the database-side copies match the current values.
        this.ExistsInDB = true;
    }

};
/// <summary>
/// Class for datasource collection.
/// </summary>
public class cESDataSources : BOList<cESDataSource>
{

    /// <summary>
    /// An empty collection; items are added through the BOList base.
    /// </summary>
    public cESDataSources()
    {
    }

};

/// <summary>
/// Kind of a data source: SQLAtHome is a database on the ES server's own SQL instance, reached
/// without a linked server.
/// </summary>
public enum CESEnum_DSSubType : int
{
    NormalDB = 0,
    SQLAtHome = 1,
}
