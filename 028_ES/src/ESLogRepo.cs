/// <summary>
/// Stores and reads log entries in the ES_Log table through the BOSet base, whose MainTable values
/// and filters are shared state that each public method resets before use. The constructor
/// registers the columns. Add fills one row from a log item plus the connection's login and client
/// info, draws a new id and inserts it in a transaction. GetAll turns a CESType_FilterLog into
/// filters and returns one sorted page, which SaveSearchLogResult writes as tab-separated text.
/// SaveLog and SaveAllLog dump the whole table, and ClearLog deletes every row, optionally after
/// SaveLog.
/// </summary>
public class CESType_FilterLog
{
    public int LogType;
    /// <summary>
    /// 1900-01-01 marks an unset bound: GetAll applies a date condition only when startDate or
    /// endDate is later than this.
    /// </summary>
    public System.DateTime startDate = new System.DateTime(1900,1,1);
    public System.DateTime endDate = new System.DateTime(1900,1,1);
    /// <summary>
    /// Comma-separated lists, each applied by GetAll as an IN filter on its own column; an empty
    /// string adds no condition.
    /// </summary>
    public string userIds = "";
    public string userNames = "";
    public string rtIds = "";
    public string rtNames = "";
    /// <summary>
    /// When not empty, Desc and computer are matched with a like filter on OpDesc and Computer.
    /// </summary>
    public string Desc = "";
    public string computer = "";
    /// <summary>
    /// Comma-separated RcId values for an IN filter.
    /// </summary>
    public string rcIds = "";
    /// <summary>
    /// Ignored when rcIds is given; otherwise true restricts the result to rows whose RcId is null
    /// or empty.
    /// </summary>
    public bool emptyRcId;
}

/// <summary>
/// Repository for log rows; the field names registered in Init_ are the keys that SetBO_, GetAll
/// and the export methods use.
/// </summary>
public class ESLogRepo : BOSet
{
    /// <summary>
    /// Default item for the parameterless SetBO_ override: empty function name and description,
    /// ExcelClient, user operation, no SQL.
    /// </summary>
    private ESLogItem currentItem = new ESLogItem("", "", CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
    
    public ESLogRepo() : 
            base()
    {
        // Registers the table and fields at construction, so MainTable.Flds holds them before any
        // Add or query.
        Init_();
    }
    
    protected override void Init_()
    {
        // Binds ES_Log with ES_v_Log as its second name. AppName, RtName, LoginTypeDesc, Yy, Mm
        // and Dd are registered with a final true argument, and SetBO_ assigns none of them.
        SetMainTable("ES_Log", "ES_v_Log", GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", "", "");
        // LogId is tied to CESEnum_SysId.SysIdLogId, the same id kind that Add requests from
        // DBHelper.GetSysId_s.
        AddFldInMain("LogId", CLDBCommon.ESDataTypes.Text, "", "", 0, true, CESEnum_SysId.SysIdLogId);
        AddFldInMain("LogType", CLDBCommon.ESDataTypes.Int);
        AddFldInMain("OpTime", CLDBCommon.ESDataTypes.Date, GetDisplayName(Enum_DispName.ES_Log_OpTime));
        AddFldInMain("SesId", CLDBCommon.ESDataTypes.Text);
        AddFldInMain("UserId", CLDBCommon.ESDataTypes.Int);
        AddFldInMain("UserLogin", CLDBCommon.ESDataTypes.Text, "", "", 50);
        AddFldInMain("UserName", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_Log_UserName), "", 300);
        AddFldInMain("Computer", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_Log_Computer), "", 50);
        AddFldInMain("AppName", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_Log_AppName), "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("Ip", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_Log_Ip), "", 2000);
        AddFldInMain("FuncName", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_Log_FuncName), "", 50);
        AddFldInMain("OpDesc", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_Log_OpDesc), "", 500);
        AddFldInMain("RtId", CLDBCommon.ESDataTypes.Text);
        AddFldInMain("RtName", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_Log_RtName), "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("RcId", CLDBCommon.ESDataTypes.Text);
        AddFldInMain("WiId", CLDBCommon.ESDataTypes.Text);
        AddFldInMain("AppNo", CLDBCommon.ESDataTypes.Int);
        // LoginType is an int column filled from the login info in SetBO_; no property on
        // ESLogItem carries it.
        AddFldInMain("LoginType", CLDBCommon.ESDataTypes.Int);
        AddFldInMain("LoginTypeDesc", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_Log_LoginTypeDesc), "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("AgentId", CLDBCommon.ESDataTypes.Int);
        AddFldInMain("AgentLogin", CLDBCommon.ESDataTypes.Text, "", "", 50);
        AddFldInMain("AgentName", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_Log_AgentName), "", 300);
        // SqlStmt uses the MultText type, unlike the other text columns.
        AddFldInMain("SqlStmt", CLDBCommon.ESDataTypes.MultText);
        AddFldInMain("Yy", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("Mm", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("Dd", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
    }
    
    protected override void GetBO_()
    {
    }
    
    /// <summary>
    /// Fills the row from currentItem, the fixed default entry.
    /// </summary>
    protected override void SetBO_()
    {
        SetBO_(currentItem);
    }
    
    /// <summary>
    /// Builds row iRow (0 by default) in MainTable. ClearValues runs first so no value from an
    /// earlier row remains. The session, user, agent, machine and application columns come from
    /// m_oConnState, the rest from x, and OpTime is set to the current time rather than taken from
    /// x.
    /// </summary>
    private void SetBO_(ESLogItem x, int iRow = 0)
    {
        // 登录及客户端信息
        ClearValues();
        MainTable.SetFldValue("SesId", m_oConnState.loginInfo.sesId, iRow);
        MainTable.SetFldValue("UserId", m_oConnState.loginInfo.userId, iRow);
        MainTable.SetFldValue("UserLogin", m_oConnState.loginInfo.userLogin, iRow);
        MainTable.SetFldValue("UserName", m_oConnState.loginInfo.userName, iRow);
        MainTable.SetFldValue("Computer", m_oConnState.clientInfo.computerName, iRow);
        MainTable.SetFldValue("Ip", m_oConnState.clientInfo.ip, iRow);
        MainTable.SetFldValue("AgentId", m_oConnState.loginInfo.agentId, iRow);
        MainTable.SetFldValue("AgentLogin", m_oConnState.loginInfo.agentLogin, iRow);
        MainTable.SetFldValue("AgentName", m_oConnState.loginInfo.agentName, iRow);
        MainTable.SetFldValue("AppNo", m_oConnState.loginInfo.appNo, iRow);
        MainTable.SetFldValue("LoginType", m_oConnState.loginInfo.loginType, iRow);
        
        // 日志部分
        MainTable.SetFldValueCurrentTime("OpTime", iRow);
        MainTable.SetFldValue("LogType", x.LogType, iRow);
        MainTable.SetFldValue("FuncName", x.FuncName, iRow);
        // Descriptions over 2000 characters are cut to the first 2000. A 2500-character text is
        // stored as characters 0 to 1999, and the caller's item keeps the shortened text because
        // the property is reassigned.
        if (x.OpDesc.Length > 2000)
        {
            x.OpDesc = x.OpDesc.Substring(0, 2000);
        }
        MainTable.SetFldValue("OpDesc", x.OpDesc, iRow);
        MainTable.SetFldValue("RtId", x.RtId, iRow);
        MainTable.SetFldValue("RcId", x.RcId, iRow);
        MainTable.SetFldValue("WiId", x.WiId, iRow);
        // Null or empty SQL text is marked isNull, so the column holds a database null instead of
        // an empty string.
        if (string.IsNullOrEmpty(x.SqlStmt))
        {
            MainTable.SetFldValue("SqlStmt", "", iRow, false, null,
                Enum_FldValueState.isNull);
        }
        else
        {
            MainTable.SetFldValue("SqlStmt", x.SqlStmt, iRow);
        }
    }
    
    /// <summary>
    /// Inserts one entry and returns true only after commit. Passing dba joins that accessor's
    /// transaction before BeginTrans. BeginTrans reports through isBeginTraned whether this call
    /// opened a transaction, and the finally block passes that flag to EndTrans on every path. Any
    /// exception, including one from a null OpDesc in SetBO_, is recorded by SetErr and gives
    /// false.
    /// </summary>
    public bool Add(ESLogItem x, CLDBCommon.IDBAccessor dba = null)
    {
        bool isBeginTraned = false;
        try
        {
            SetBO_(x);
            if (dba != null)
            {
                JoinTrans(dba);
            }
            BeginTrans(ref isBeginTraned);
            
            // The id is drawn from m_oDba after the transaction starts, and only LogId is set
            // afterwards, so the values from SetBO_ stay in place.
            string logId = DBHelper.GetSysId_s(this.m_oDba, CESEnum_SysId.SysIdLogId, 1);
            MainTable.SetFldValue("LogId", logId);
            
            bool bOK = Add(true, "", false);
            // A failed insert returns false without committing; EndTrans in finally still runs
            // with the flag.
            if (!bOK)
            {
                return false;
            }
            
            bOK = CommitTrans(ref isBeginTraned);
            return bOK;
        }
        catch (System.Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            EndTrans(isBeginTraned);
        }
    }
    
    /// <summary>
    /// Returns one page of log rows matching filter, or null with the error recorded. rowCount is
    /// passed by reference through to GetRsOnePage, and pageSize 0 is the default passed on to it.
    /// useDisp selects display names instead of aliases for both the column list and the sort.
    /// </summary>
    public CLDBCommon.IESRecordset GetAll(CESType_FilterLog filter, ref int rowCount,
                                    int pageSize = 0, int pageNo = 0, string sortName = "",
                                    CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone,
                                    bool useDisp = true)
    {
        CLDBCommon.IESRecordset rst = new CLDBCommon.IESRecordset();
        // Fixed export columns; FldNames turns them into the select list, using display names when
        // useDisp is true.
        string fldNames = "OpTime,UserName,AppName,FuncName,OpDesc,RtName,AgentName,LoginTypeDesc,Computer,Ip";
        fldNames = MainTable.FldNames((EnumFldPrefix)0, true, false, false, false, fldNames, useDisp, false,
                                      false, false, false, true);
        
        #region "使用手工叠合过滤器"
        System.DateTime min = new System.DateTime(1900,1,1);
        // Drops values and filters left by an earlier call before building this one.
        MainTable.ClearValuesAndFilter();
        // With start day D1 and end day D3, OpTime must fall from D1 up to one millisecond before
        // D4, so D3 is included whole when it has no time part. An end before the start leaves
        // only OpTime >= start. With only an end day D3, the condition is OpTime < D4.
        if (filter.startDate > min)
        {
            if (filter.endDate >= filter.startDate)
            {
                MainTable.SetFilter("OpTime", filter.startDate, "between", filter.endDate.AddDays(1).AddMilliseconds(-1));
            }
            else
            {
                MainTable.SetFilter("OpTime", filter.startDate, ">=");
            }
        }
        else if (filter.endDate > min)
        {
            MainTable.SetFilter("OpTime", filter.endDate.AddDays(1), "<");
        }
        
        if (!string.IsNullOrEmpty(filter.userIds))
        {
            MainTable.SetFilterIn("UserId", filter.userIds, false, ',');
        }
        if (!string.IsNullOrEmpty(filter.userNames))
        {
            MainTable.SetFilterIn("UserName", filter.userNames, false, ',');
        }
        if (!string.IsNullOrEmpty(filter.rtIds))
        {
            MainTable.SetFilterIn("RtId", filter.rtIds, false, ',');
        }
        if (!string.IsNullOrEmpty(filter.rtNames))
        {
            MainTable.SetFilterIn("RtName", filter.rtNames, false, ',');
        }
        if (filter.computer != "")
        {
            MainTable.SetFilter("Computer", filter.computer, "like");
        }
        if (filter.Desc != "")
        {
            MainTable.SetFilter("OpDesc", filter.Desc, "like");
        }
        if (filter.rcIds != "")
        {
            MainTable.SetFilterIn("RcId", filter.rcIds, false, ',');
        }
        // rcIds takes precedence: the empty-RcId condition applies only when no RcId list is
        // given.
        if (filter.emptyRcId && string.IsNullOrEmpty(filter.rcIds))
        {
            MainTable.SetFilterNullOrEmpty("RcId");
        }
        
        // Default order is newest first by OpTime, written with the display name or the alias so
        // it matches the names in the select list.
        string orderBy = SqlHelper.AddSquareBrackets(
            MainTable.Flds["OpTime".ToLower()].FldNameDisp, this.st.dbmsType)
            + " desc";
        if (!useDisp)
        {
            orderBy = SqlHelper.AddSquareBrackets(
                MainTable.Flds["OpTime".ToLower()].FldAlias, this.st.dbmsType)
                + " desc";
        }
        
        // Flds keys are lower case, so sortName is lowered before lookup, and an unknown name
        // keeps the OpTime default. The chosen column sorts ascending unless sortType is
        // eOrderByDesc.
        if (!string.IsNullOrEmpty(sortName) && MainTable.Flds.ContainsKey(sortName.ToLower()))
        {
            orderBy = SqlHelper.AddSquareBrackets(
                MainTable.Flds[sortName.ToLower()].FldNameDisp, this.st.dbmsType);
            if (!useDisp)
            {
                orderBy = SqlHelper.AddSquareBrackets(
                    MainTable.Flds[sortName.ToLower()].FldAlias, this.st.dbmsType);
            }
            
            if (sortType == CESEnum_OrdType.eOrderByDesc)
            {
                orderBy = orderBy + " desc";
            }
        }
        
        int rowRetCount = 0;
        // rowRetCount stays local, while rowCount goes back to the caller by reference.
        rst = MainTable.GetRsOnePage(pageSize, ref pageNo, ref rowRetCount,
                                     ref rowCount, fldNames, orderBy, false);
        #endregion
        // A null recordset carries MainTable's error into this object's error state.
        if (rst == null)
        {
            SetErr(MainTable.ErrInfo);
        }
        
        return rst;
    }
    
    /// <summary>
    /// 保存日志
    /// </summary>
    public bool SaveLog(string vBakFile)
    {
        // Writes the whole table, without filters, to vBakFile as UTF-8 tab-separated text: a
        // header of nine display names, then one line per row in the same column order. An empty
        // table returns true without creating the file. Errors are recorded with SetErr and give
        // false, and the recordset is disposed in finally.
        ClearValuesAndFilter();
        CLDBCommon.IESRecordset rst_ = null;
        try
        {
            rst_ = MainTable.GetRs(select: "", orderBy: "");
            if (rst_ == null)
            {
                ThrowError(MainTable.ErrInfo);
            }
            if (rst_.eof == true)
            {
                return true;
            }
            // Passing append false replaces any existing file.
            System.IO.StreamWriter fs = new System.IO.StreamWriter(vBakFile, false, System.Text.Encoding.UTF8);
            System.Text.StringBuilder fldInfo = new System.Text.StringBuilder();
            fldInfo.Append(GetDisplayName(Enum_DispName.ES_Log_OpTime) + "\t");
            fldInfo.Append(GetDisplayName(Enum_DispName.ES_Log_UserName) + "\t");
            fldInfo.Append(GetDisplayName(Enum_DispName.ES_Log_Computer) + "\t");
            fldInfo.Append(GetDisplayName(Enum_DispName.ES_Log_AppName) + "\t");
            fldInfo.Append(GetDisplayName(Enum_DispName.ES_Log_FuncName) + "\t");
            fldInfo.Append(GetDisplayName(Enum_DispName.ES_Log_OpDesc) + "\t");
            fldInfo.Append(GetDisplayName(Enum_DispName.ES_Log_RtName) + "\t");
            fldInfo.Append(GetDisplayName(Enum_DispName.ES_Log_AgentName) + "\t");
            fldInfo.Append(GetDisplayName(Enum_DispName.ES_Log_Ip) + "\t");
            fs.WriteLine(fldInfo.ToString());
            
            string sText = "";
            while (rst_.eof == false)
            {
                // A null OpTime becomes an empty cell; the other columns use get_fieldsText with
                // an empty default.
                sText = (rst_.get_fields("OpTime") == null 
                        ? "" : rst_.get_fields("OpTime").ToString());
                sText += "\t";
                sText += rst_.get_fieldsText("UserName", "");
                sText += "\t";
                sText += rst_.get_fieldsText("Computer", "");
                sText += "\t";
                sText += rst_.get_fieldsText("AppName", "");
                sText += "\t";
                sText += rst_.get_fieldsText("FuncName", "");
                sText += "\t";
                sText += rst_.get_fieldsText("OpDesc", "");
                sText += "\t";
                sText += rst_.get_fieldsText("RtName", "");
                sText += "\t";
                sText += rst_.get_fieldsText("AgentName", "");
                sText += "\t";
                sText += rst_.get_fieldsText("Ip", "");
                fs.WriteLine(sText);
                rst_.MoveNext();
            }
            fs.Close();
            return true;
        }
        catch (System.Exception e)
        {
            SetErr("保存应用特定日志文件时出错：" + e.Message);
            return false;
        }
        finally
        {
            if (rst_ != null)
            {
                rst_.Dispose();
            }
        }
    }
    
    /// <summary>
    /// 清空当前数据库应用程序的日志(把日志备份后清空)
    /// </summary>
    public bool ClearLog(bool vSaveBackup = false, string vBakFile = "")
    {
        // A backup runs only when vSaveBackup is true and a path is given. If saving fails,
        // nothing is deleted and false is returned.
        if (vSaveBackup && !string.IsNullOrEmpty(vBakFile))
        {
            if (!SaveLog(vBakFile))
            {
                return false;
            }
        }
        
        ClearValuesAndFilter();
        // This condition on LogId gives Delete a filter that matches every row with a non-empty
        // id.
        MainTable.SetFilter("LogId", "", "<>");
        
        bool bOK = Delete(true, true, true);
        if (bOK)
        {
            // After a successful delete, DBHelper.LogAction writes a new entry naming the clear
            // action.
            DBHelper.LogAction(st, ResourceExternal.LoadResString("R26703", "清除日志"),
                               ResourceExternal.LoadResString("R26703", "清除日志"), "", "", "");
        }
        return bOK;
    }
    
    /// <summary>
    /// 保存操作日志
    /// </summary>
    public bool SaveSearchLogResult(CESType_FilterLog filter, string fileName)
    {
        // FileMode.Create replaces an existing file, and FileShare.None locks it while writing. No
        // exception is caught here, so a failure in opening or writing reaches the caller;
        // otherwise the method returns true.
        using (System.IO.FileStream fs = System.IO.File.Open(fileName, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None))
        {
            using (System.IO.StreamWriter sw = new System.IO.StreamWriter(fs))
            {
                int rowCount = 0;
                int rowRetCount = 0;
                int i = 0;
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                
                // No page size is passed; every column is written, so the data rows match the
                // header.
                CLDBCommon.IESRecordset rst = GetAll(filter, ref rowRetCount);
                
                // The header uses the recordset's own field names, in the order GetAll selected
                // them.
                for (i = 0; i<= rst.fieldCount - 1; i++)
                {
                    sb.Append(rst.get_fieldName(i) + "\t");
                }
                sw.WriteLine(sb.ToString());
                // rowRetCount holds the count that GetAll returned through its rowCount parameter,
                // and that many rows are read. rowCount is reused below as the column index.
                for (i = 0; i<= rowRetCount - 1; i++)
                {
                    sb.Length = 0;
                    for (rowCount = 0; rowCount<= rst.fieldCount - 1; rowCount++)
                    {
                        // Date columns are written with ToString of the raw value; text and every
                        // other type use get_fieldsText with an empty default.
                        if (rst.get_fieldType(rowCount) == CLDBCommon.ESDataTypes.Text)
                        {
                            sb.Append(rst.get_fieldsText(rowCount, "") + "\t");
                        }
                        else if (rst.get_fieldType(rowCount) == CLDBCommon.ESDataTypes.Date)
                        {
                            sb.Append(((object)(rst.get_fields(rowCount))).ToString()
                                                      + "\t");
                        }
                        else
                        {
                            sb.Append(rst.get_fieldsText(rowCount, "") + "\t");
                        }
                    }
                    sw.WriteLine(sb.ToString());
                    rst.MoveNext();
                }
            }
        }
        
        return true;
    }
    
    /// <summary>
    /// 保存当前数据库应用程序的日志
    /// </summary>
    public bool SaveAllLog(string vBakFile, string appDb)
    {
        // Appends the whole table to vBakFile instead of replacing it, with no header line. Each
        // line starts with appDb, then OpTime, UserName, UserLogin, LogType, Computer, FuncName,
        // OpDesc and Ip, separated by tabs, so rows from several calls in one file keep their
        // source. An empty table returns true without touching the file.
        ClearValuesAndFilter();
        CLDBCommon.IESRecordset rst_ = null;
        try
        {
            rst_ = MainTable.GetRs(select: "", orderBy: "", topN: 0);
            if (rst_ == null)
            {
                ThrowError(MainTable.ErrInfo);
            }
            if (rst_.eof == true)
            {
                return true;
            }
            System.IO.FileInfo fzCurrFileInfo = new System.IO.FileInfo(vBakFile);
            System.IO.StreamWriter fs = fzCurrFileInfo.AppendText();
            string sText = "";
            while (rst_.eof == false)
            {
                sText = appDb;
                sText += "\t";
                sText += (rst_.get_fields("OpTime") == null 
                        ? "" : rst_.get_fields("OpTime").ToString());
                sText += "\t";
                sText += rst_.get_fieldsText("UserName", "");
                sText += "\t";
                sText += rst_.get_fieldsText("UserLogin", "");
                sText += "\t";
                // LogType is written as its number; a null value gives an empty cell.
                sText += rst_.get_fields("LogType")==null?"":rst_.get_fields("LogType").ToString();
                sText += "\t";
                sText += rst_.get_fieldsText("Computer", "");
                sText += "\t";
                sText += rst_.get_fieldsText("FuncName", "");
                sText += "\t";
                sText += rst_.get_fieldsText("OpDesc", "");
                sText += "\t";
                sText += rst_.get_fieldsText("Ip", "");
                fs.WriteLine(sText);
                rst_.MoveNext();
            }
            fs.Close();
            return true;
        }
        catch (System.Exception e)
        {
            // Errors are recorded with SetErr and return false; the recordset is disposed in
            // finally.
            SetErr("保存特定日志文件时出错：" + e.Message);
            return false;
        }
        finally
        {
            if (rst_ != null)
            {
                rst_.Dispose();
            }
        }
    }
}
