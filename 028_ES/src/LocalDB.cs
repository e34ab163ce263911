using CLDBCommon;

/// <summary>
/// The local database (SQLite, one file per local key) that cESM, cRuleAgent, cTmpRepo and cProcInstRepo
/// work on: the definition of the templates in use, copied from the application database by RtId and
/// kept per template version, and the work tables of the open case (case_dd, case_dd_rf, case_pic …).
/// </summary>
public class LocalDB : BaseDBOperator
{
    /// <summary>The template definitions the local repositories read (cTmpRepo.GetOne_Local, ESRtTableRepo.GetAll_Local, ESRtFieldRepo …).</summary>
    static readonly string[] TemplateTables = { "ES_Tmp", "ES_TmpProp", "ES_Rtts", "ES_v_Rtts", "ES_Rtfs", "ES_v_Rtfs", "ES_RtfLink", "ES_v_RtfLink",
        "ES_RTF_STD", "ES_v_RtfStd", "ES_v_RtfMatchOnSameFld", "ES_WorkFlow", "ES_WfTask", "ES_AttchFld", "ES_RuleQry",
        "ES_RuleWebApiReader", "ES_DataTable", "ES_v_Rtf_PropBind", "ES_v_RtfIdBind", "ES_SignFld" };
    /// <summary>The work tables of a case (the columns cESM and cRuleAgent write), emptied before the next case's data is written.</summary>
    static readonly string[] CaseTables = { "case_dd", "case_dd_rf", "case_dd_v", "case_pic", "case_link", "case_formcontrol", "case_format" };
    static readonly string[] CaseTableColumns = {
        "kk varchar(50), cboName varchar(100), colOnSheet int, ddType int, canEdit int, baseType int, waiting int, SpecialBaseType int",
        "kk varchar(50), cboName varchar(100), rtfId int, rttId int, rn int, cn int, locked int",
        "kk varchar(50), cboName varchar(100), v varchar(4000)",
        "kk varchar(50), no varchar(50), state int, name varchar(500), type varchar(20), path varchar(1000), rtfId int, sh int, r int, c int, w int, h int",
        "kk varchar(50), no varchar(50), state int, name varchar(500), type varchar(20), path varchar(1000), rtfId int, sh int, r int, c int, display varchar(1000), fileName varchar(500), rn int, cn int",
        "kk varchar(50), rtfId int, stdId int",
        "kk varchar(50), rtfId int, r int, c int, sh int, data text" };

    IDBAccessor m_oLocal;
    /// <summary>RtId → the template version (ES_Tmp.Ver) whose definition stands in the local database.</summary>
    readonly Dictionary<string, int> m_dCached = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

    public LocalDB() { }

    /// <summary>The local accessor.</summary>
    public IDBAccessor Dba { get { return m_oLocal; } }

    /// <summary>The local key, from which DBHelper.CreateDba2Local reaches the same file.</summary>
    public string LocalDbKey { get { return m_sLocalDbKey; } }

    /// <summary>Attaches the local database of key to the connection st and creates the case work tables it lacks.</summary>
    public void AttachLocalDB(CESTypeConnState st, string key)
    {
        Connect(st, "", key);
        m_oLocal = DBHelper.CreateDba2Local(key, "");
        for (int i = 0; i < CaseTables.Length; i++)
        {
            string sql = "create table if not exists " + CaseTables[i] + " (" + CaseTableColumns[i] + ")";
            if (!m_oLocal.ExecSql(ref sql)) throw new ESProgException(m_oLocal.errDescription);
        }
    }

    /// <summary>Opens the local database of key (OpenLocalDB).</summary>
    public void OpenLocalDB(CESTypeConnState st, string key)
    {
        AttachLocalDB(st, key);
    }

    /// <summary>Empties the case work tables, so that SQL across tables reads only the data written next.</summary>
    public void ClearCaseTables()
    {
        foreach (string t in CaseTables)
        {
            if (Exists(t))
            {
                string sql = "delete from " + t;
                m_oLocal.ExecSql(ref sql);
            }
        }
    }

    /// <summary>Whether the definition of template rtId stands in the local database.</summary>
    public bool IsTmpCached(string rtId)
    {
        return m_dCached.ContainsKey(rtId);
    }

    /// <summary>
    /// Compares the cached version of template rtId with the application database's: recache is set when
    /// the template is not cached, its version changed, or force; ver gets the current version.
    /// </summary>
    public void CheckTmpVersion(string rtId, ref bool recache, ref int ver, bool force)
    {
        ver = TmpVer(rtId);
        int cached;
        recache = force || !m_dCached.TryGetValue(rtId, out cached) || cached != ver;
    }

    /// <summary>Copies the definition of template rtId when recache or not cached yet, and keeps version ver (-1: the current one).</summary>
    public void CacheTemplate(string rtId, int ver, bool recache)
    {
        if (!recache && IsTmpCached(rtId)) return;
        if (ver == -1) ver = TmpVer(rtId);
        CopyTemplates(rtId);
        m_dCached[rtId] = ver;
    }

    /// <summary>Makes sure template rtId is cached; loaded tells whether it was copied now. False on an error.</summary>
    public bool PrepareTemplate(string rtId, ref bool loaded)
    {
        return PrepareTemplates(rtId, ref loaded);
    }

    /// <summary>Caches the templates rtIds (comma separated) that are not cached yet; loaded tells whether any was copied now.</summary>
    public bool PrepareTemplates(string rtIds, ref bool loaded)
    {
        ClearErr();
        try
        {
            loaded = false;
            foreach (string rtId in (rtIds ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (IsTmpCached(rtId)) continue;
                CacheTemplate(rtId, -1, true);
                loaded = true;
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in LocalDB.PrepareTemplate: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>Whether a field of template rtId has a standard (ES_Rtfs.StdId) in the local copy; false on an error.</summary>
    public bool GetTmpHasConfiguredStds(string rtId, ref bool has)
    {
        bool loaded = false;
        if (!PrepareTemplates(rtId, ref loaded)) return false;
        IESRecordset rs = m_oLocal.ExecQuery("select count(*) from ES_Rtfs where RtId=? and StdId<>0", Param("RtId", rtId));
        if (rs == null)
        {
            SetErr(m_oLocal.errDescription, CESEnum_ErrType.Customed);
            return false;
        }
        has = Convert.ToInt32(rs.get_fields(0, 0)) > 0;
        return true;
    }

    static cESParams Param(string name, string value)
    {
        cESParams p = new cESParams();
        p.SetText(0, name, value);
        return p;
    }

    /// <summary>A local table: name with the columns that stand in the local database, its values and filters cleared when clear.</summary>
    public BOTable GetLocalTable(string name, bool clear)
    {
        BOTable t = GetLocalTable(name);
        if (clear) t.ClearValuesAndFilter();
        return t;
    }

    /// <summary>The local table name, its fields read from the local database.</summary>
    public BOTable GetLocalTable(string name)
    {
        BOTable t = new BOTable();
        t.Connect(m_oLocal);
        t.SetTableName(name);
        if (!string.IsNullOrEmpty(name) && Exists(name))
        {
            IESRecordset rs = m_oLocal.ExecQuery("select * from " + name + " where 1=0");
            if (rs != null) AddFields(t, rs);
        }
        return t;
    }

    /// <summary>A local table tableName with the fields of rs, not created yet.</summary>
    public BOTable NewLocalTable(string tableName, IESRecordset rs)
    {
        BOTable t = new BOTable();
        t.Connect(m_oLocal);
        t.SetTableName(tableName);
        AddFields(t, rs);
        return t;
    }

    /// <summary>Writes the case row kk of the local table name: the rows of rs, or one empty row when rs is null.</summary>
    public void WriteCaseRow(string name, string kk, IESRecordset rs)
    {
        if (!Exists(name))
        {
            string create = "create table " + name + " (kk varchar(50))";
            m_oLocal.ExecSql(ref create);
        }
        cESParams where = new cESParams();
        where.SetText(0, "kk", kk);
        m_oLocal.DeleteTable(name, where);
        if (rs != null)
        {
            m_oLocal.SaveIntoLocalDB(rs, name, kk, "");
            return;
        }
        cESParams row = new cESParams();
        row.SetText(0, "kk", kk);
        m_oLocal.InsertTable(name, row);
    }

    /// <summary>Inserts every row of rs into the existing table tableName of dba, which has a column kk (left empty).</summary>
    public static void RsToLocalDB(IESRecordset rs, string tableName, IDBAccessor dba)
    {
        if (!dba.SaveIntoLocalDB(rs, tableName, null, ""))
            throw new ESProgException(dba.errDescription);
    }

    /// <summary>Copies the local database into the file fileName.</summary>
    public void CopyDBToFile(string fileName)
    {
        if (File.Exists(fileName)) File.Delete(fileName);
        string sql = "vacuum into '" + fileName.Replace("'", "''") + "'";
        if (!m_oLocal.ExecSql(ref sql, null, null, true))
            throw new ESProgException(m_oLocal.errDescription);
    }

    /// <summary>Copies the local database dba (the IM client's message log) into the file fileName.</summary>
    public void CopyDBToFile(string fileName, IDBAccessor dba)
    {
        fileName = fileName.Replace('\\', Path.DirectorySeparatorChar);
        if (File.Exists(fileName)) File.Delete(fileName);
        string sql = "vacuum into '" + fileName.Replace("'", "''") + "'";
        if (!dba.ExecSql(ref sql, null, null, true))
            throw new ESProgException(dba.errDescription);
    }

    /// <summary>Copies the rows of each table of the local database src into the same-named table of dest.</summary>
    public void CopyLocalDB(IDBAccessor src, IDBAccessor dest)
    {
        IESRecordset tables = src.ExecQuery("select name from sqlite_master where type = 'table'");
        for (; tables != null && !tables.eof; tables.MoveNext())
        {
            string name = tables.get_fieldsText("name");
            cESParams where = new cESParams();
            where.SetText(0, "name", name);
            if (dest.ExecQuery("select name from sqlite_master where type = 'table' and name = ?", where).rowCount == 0) continue;
            IESRecordset rs = src.ExecQuery("select * from \"" + name + "\"");
            cESParams ps = new cESParams();
            for (; !rs.eof; rs.MoveNext())
                for (int i = 0; i < rs.fieldCount; i++) ps.SetText(i, rs.get_fieldName(i), rs.get_fieldsText(i));
            if (ps.rowCount > 0 && !dest.InsertTable(name, ps))
                throw new ESProgException(dest.errDescription);
        }
    }

    /// <summary>Closes the local connection; the cached definitions stay in the file.</summary>
    public void Close()
    {
        if (m_oLocal != null) m_oLocal.CloseConn();
    }

    /// <summary>Closes the local database and forgets what it cached.</summary>
    public void CloseLocalDB()
    {
        Close();
        m_dCached.Clear();
    }

    int TmpVer(string rtId)
    {
        cESParams where = new cESParams();
        where.SetText(0, "RtId", rtId);
        IESRecordset rs = m_oDba.SelectTable("ES_Tmp", "Ver", where);
        if (rs == null) throw new ESProgException(m_oDba.errDescription);
        return rs.eof ? 0 : Convert.ToInt32(rs.get_fields(0, 0) is DBNull ? 0 : rs.get_fields(0, 0));
    }

    /// <summary>
    /// Replaces the local rows of template rtId by the application database's: its rows of TemplateTables,
    /// the routes of its process (ES_WfLink), the field settings (ES_WftFld) and the sender scopes (ES_WftAuthScope) of its tasks.
    /// </summary>
    void CopyTemplates(string rtId)
    {
        foreach (string t in TemplateTables) CopyRows(t, "RtId", "?", rtId);
        CopyRows("ES_WfLink", "PId", "select PId from ES_WorkFlow where RtId=?", rtId);
        CopyRows("ES_WftFld", "TId", "select TId from ES_WfTask where RtId=?", rtId);
        CopyRows("ES_WftAuthScope", "TId", "select TId from ES_WfTask where RtId=?", rtId);
    }

    /// <summary>
    /// Copies the rows of t whose key is in keys (SQL that takes rtId) into the local t, replacing the local
    /// ones; a table without the key column is copied whole, and one the application database lacks is left out.
    /// </summary>
    void CopyRows(string t, string key, string keys, string rtId)
    {
        IESRecordset cols = m_oDba.ExecQuery("select * from " + t + " where 1=0");
        if (cols == null) return;
        bool byKey = false;
        for (int i = 0; i < cols.fieldCount; i++) byKey |= string.Equals(cols.get_fieldName(i), key, StringComparison.OrdinalIgnoreCase);
        string where = byKey ? " where " + key + " in (" + keys + ")" : "";
        IESRecordset rs = m_oDba.ExecQuery("select * from " + t + where, byKey ? Param("RtId", rtId) : null);
        if (rs == null) throw new ESProgException(m_oDba.errDescription);
        string sql;
        if (!Exists(t))
        {
            StringBuilder cs = new StringBuilder("kk varchar(50)");
            for (int i = 0; i < rs.fieldCount; i++) cs.Append(", \"").Append(rs.get_fieldName(i)).Append("\" ").Append(SqliteType(rs.get_fieldType(i)));
            sql = "create table " + t + " (" + cs + ")";
        }
        else
        {
            sql = "delete from " + t + where;
        }
        if (!m_oLocal.ExecSql(ref sql, byKey && sql.StartsWith("delete") ? Param("RtId", rtId) : null))
            throw new ESProgException(m_oLocal.errDescription);
        RsToLocalDB(rs, t, m_oLocal);
    }

    /// <summary>Whether the local database holds the table name.</summary>
    bool Exists(string name)
    {
        IESRecordset rs = m_oLocal.ExecQuery("select name from sqlite_master where type='table' and name=? collate nocase", Param("name", name));
        if (rs == null) throw new ESProgException(m_oLocal.errDescription);
        return !rs.eof;
    }

    /// <summary>The column type that gives SQLite the affinity of t, so that keys compare as the server's do.</summary>
    static string SqliteType(ESDataTypes t)
    {
        switch (t)
        {
            case ESDataTypes.Int: case ESDataTypes.BIGINT: case ESDataTypes.Long: case ESDataTypes.Boolean: return "int";
            case ESDataTypes.Double: return "real";
            case ESDataTypes.Blob: return "blob";
            default: return "text";
        }
    }

    static void AddFields(BOTable t, IESRecordset rs)
    {
        for (int i = 0; i < rs.fieldCount; i++)
        {
            t.AddField(rs.get_fieldName(i), rs.get_fieldType(i));
        }
    }
}
