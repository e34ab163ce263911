/*
 * Gives the rest of the program its database access through two accessors: a local store for
 * online-session tables and a main database reached with settings from scinquiry.ini.
 * CreateDba(key) must run first, because the online-user methods use the local accessor and the
 * message, IM-setting and push methods use the main one. Online users are saved, looked up,
 * deleted and grouped by session id or by client ip and port. On the main database the code reads
 * queued chat messages and moves them into a backup table, inserts message batches in one
 * transaction, reads IM and push settings, and fetches pending push rows grouped by FDB before
 * archiving them or updating their status. Most methods catch exceptions, write them to
 * modLogFile, and return null, an empty or partial list, or false instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;
using System.IO;
using System.Threading;

/// <summary>
/// Its only state is the two accessors, and every query in the class runs through one of them.
/// </summary>
public class DBAgent
{
    /// <summary>
    /// Local accessor set by CreateDba2Local; CreateInnerDB and all online-user methods use it, so
    /// it is null until CreateDba has run.
    /// </summary>
    private IDBAccessor m_oLocalDba;
    //获取数据库访问对象
    private IDBAccessor m_oDba = null;
    public IDBAccessor Dba
    {
        get
        {
            return this.m_oDba;
        }
    }

    // 获取数据访问对象的DBMS类型
    public DBMSTypes DBMSType 
    {
        get
        { 
            // Throws NullReferenceException if read before CreateDba has created the main
            // accessor.
            return m_oDba.DBMSType; 
        }
    }

    /// <summary>
    /// 创建本地及远程数据库访问对象
    /// </summary>
    /// <param name="key"></param>
    public void CreateDba(string key, string fileName = "")
    {
        // The local accessor is created first, so an empty key throws before any attempt to create
        // the main accessor.
        CreateDba2Local(key, fileName);
        CreateDba();
    }

    /// <summary>
    /// Rejects a null or empty key; fileName is passed unchanged to CreateAccessor_Local, and its
    /// default is empty.
    /// </summary>
    private void CreateDba2Local(string key, string fileName = "")
    {
        if (string.IsNullOrEmpty(key))
        {
            throw new Exception("json数据库连接字符串不能为空");
        }

        cDBAccessorCreator DatabaseCreator = new cDBAccessorCreator();
        m_oLocalDba = DatabaseCreator.CreateAccessor_Local(key, fileName);
    }

    private void CreateDba()
    {
        cDBAccessorCreator DatabaseCreator;
        ServerIni rdbProfile = new ServerIni();

        // The settings file is resolved against the application base directory rather than the
        // current working directory, so the lookup does not depend on where the process was
        // started.
        rdbProfile.Read(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scinquiry.ini"));
        DatabaseCreator = new cDBAccessorCreator();

        // Host, port 7777 and an empty database name are fixed; only the DBMS type and driver type
        // come from the ini file.
        m_oDba = DatabaseCreator.CreateAccessor("127.0.0.1", 7777, null, "", "", rdbProfile.dbmsType, rdbProfile.driverType, true, false, "", null);
    }

    /// <summary>
    /// Builds the same connection as CreateDba but with database name db, and re-reads the ini file
    /// on every call. The returned accessor is not stored in a field, so the caller owns it, for
    /// example when passing it to GetESUser.
    /// </summary>
    public IDBAccessor CreateAppDba(string db)
    {
        ServerIni rdbProfile = new ServerIni();
        rdbProfile.Read(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scinquiry.ini"));
        cDBAccessorCreator DatabaseCreator = new cDBAccessorCreator();
        return DatabaseCreator.CreateAccessor("127.0.0.1", 7777, null, db, "", rdbProfile.dbmsType, rdbProfile.driverType, true, false, "", null);
    }

    /// <summary>
    /// 创建内嵌数据库
    /// </summary>
    public void CreateInnerDB()
    {
        // Both statements use IF NOT EXISTS, so repeated calls leave existing tables and their
        // rows in place. Requires the local accessor, so call it after CreateDba.
        string sql = "";

        sql = @"CREATE TABLE IF NOT EXISTS `tbl_onlineuser` ";
        sql = sql + @"( ";
        sql = sql + @"`SESSIONID` VARCHAR (32), ";
        sql = sql + @"`Uid` INTEGER ,";
        sql = sql + @"`userlogin` VARCHAR (64), ";
        sql = sql + @"`username` VARCHAR (64), ";
        sql = sql + @"`LOGIN_IP` VARCHAR (16), ";
        sql = sql + @"`LOGIN_PORT` INTEGER, ";
        sql = sql + @"`Server` VARCHAR (64), ";
        sql = sql + @"`appdb` VARCHAR (64), ";
        sql = sql + @"`inService` INTEGER ";
        sql = sql + @")";

        m_oLocalDba.ExecSql(ref sql, null, null, false, null);

        // No method in this class reads or writes tbl_onlineapp after it is created.
        sql = @"CREATE TABLE IF NOT EXISTS `tbl_onlineapp` ";
        sql = sql + @"( ";
        sql = sql + @"`SESSIONID` VARCHAR (32), ";
        sql = sql + @"`appdb` VARCHAR (64), ";
        sql = sql + @"`appsvr` VARCHAR (64), ";
        sql = sql + @"`apppath` VARCHAR (128), ";
        sql = sql + @"`LOGIN_IP` VARCHAR (16), ";
        sql = sql + @"`LOGIN_PORT` INTEGER, ";
        sql = sql + @"`LOGIN_TIME` datetime, ";
        sql = sql + @"`LAST_ACTIVE` datetime ";
        sql = sql + @")";

        m_oLocalDba.ExecSql(ref sql, null, null, false, null);
    }

    #region 在线人员表对应更改接口函数
    /// <summary>
    /// 保存用户信息（已存在则不处理）
    /// </summary>
    /// <param name="info"></param>
    public void SaveUserInfo(UserInfo info)
    {
        cESParams para;

        // Deduplicates by session id: a second save with the same SessionId is ignored even if its
        // ip, port or other fields differ.
        if (CheckUserExist(info.SessionId))
        {
            return;
        }

        para = new cESParams();

        para.SetText(0, "SESSIONID", info.SessionId);
        para.SetText(1, "Uid", info.Uid);
        para.SetText(2, "userlogin", info.UserLogin);
        para.SetText(3, "username", info.UserName);
        para.SetText(4, "Server", info.Server);
        para.SetText(5, "appdb", info.Db);
        para.SetText(6, "LOGIN_IP", info.ClientIp);
        para.SetInt(7, "LOGIN_PORT", info.ClientPort);
        // IsIm is stored as 1 or 0, and GetBO_User maps only the value 1 back to true.
        para.SetInt(8, "inService", info.IsIm ? 1 : 0);

        this.m_oLocalDba.InsertTable("tbl_onlineuser", para);
    }

    /// <summary>
    /// 删除用户信息
    /// </summary>
    /// <param name="clientKey"></param>
    public void DeleteUserInfo(string clientKey)
    {
        cESParams para;

        // clientKey is split on ':' into ip and port, and the port is matched as text. For
        // example, "a:6001" deletes every row with LOGIN_IP "a" and LOGIN_PORT 6001, whatever its
        // session id. A key with no colon makes keys[1] throw IndexOutOfRangeException, which is
        // not caught here.
        string[] keys = clientKey.Split(':');
        para = new cESParams();

        para.SetText(0, "LOGIN_IP", keys[0]);
        para.SetText(1, "LOGIN_PORT", keys[1]);

        this.m_oLocalDba.DeleteTable("tbl_onlineuser", para);
    }

    /// <summary>
    /// 获得在线用户
    /// </summary>
    /// <returns></returns>
    public List<UserInfo> GetOnlineUser()
    {
        List<UserInfo> list = new List<UserInfo>();

        try
        {
            // Reads the whole table. Because list is declared outside the try, an error part-way
            // through logs the message and returns the users collected so far.
            using (IESRecordset rs = m_oLocalDba.SelectTable("tbl_onlineuser"))
            {
                while (!rs.eof)
                {
                    UserInfo info = GetBO_User(rs);

                    if (info != null)
                    {
                        list.Add(info);
                    }

                    rs.MoveNext();
                }
            }
        }
        catch (Exception err)
        {
            modLogFile.WriteLog_("获得在线用户 error :" + err.Message);
        }

        return list;
    }

    /// <summary>
    /// sesIds is comma-separated and each id gets its own query. For example, "s1,s2" runs two
    /// selects, and a repeated id adds its rows twice. On error the list built so far is returned.
    /// </summary>
    public List<UserInfo> GetOnlineUser_BySesIds(string sesIds)
    {
        List<UserInfo> list = new List<UserInfo>();

        try
        {
            string[] sesArr = sesIds.Split(',');
            for (int i = 0; i < sesArr.Length; i++)
            {
                cESParams para = new cESParams();
                para.SetText(0, "SESSIONID", sesArr[i]);

                using (IESRecordset rs = m_oLocalDba.SelectTable("tbl_onlineuser", "", para))
                {
                    while (!rs.eof)
                    {
                        UserInfo info = GetBO_User(rs);

                        if (info != null)
                        {
                            list.Add(info);
                        }

                        rs.MoveNext();
                    }
                }
            }
        }
        catch (Exception err)
        {
            modLogFile.WriteLog_("获得在线用户 error :" + err.Message);
        }

        return list;
    }

    /// <summary>
    /// 获得在线用户组
    /// </summary>
    /// <returns></returns>
    public Dictionary<string, List<string>> GetOnlineUser_Group()
    {
        // Each distinct UserKey() maps to the Addr() of every session row for it. A user with two
        // session rows therefore gets one key with two entries, in table order.
        List<UserInfo> olUsers = GetOnlineUser();

        Dictionary<string, List<string>> olUserDict = new Dictionary<string, List<string>>();

        foreach (UserInfo info in olUsers)
        {
            string key = info.UserKey();

            List<string> addrs;

            if (!olUserDict.ContainsKey(key))
            {
                addrs = new List<string>();

                olUserDict.Add(key, addrs);
            }
            else
            {
                addrs = olUserDict[key];
            }

            addrs.Add(info.Addr());
        }

        return olUserDict;
    }

    /// <summary>
    /// 检查用户是否已经存在
    /// </summary>
    /// <param name="sesId"></param>
    /// <returns></returns>
    public bool CheckUserExist(string sesId)
    {
        // Existence is decided by fetching the full row through GetOne and testing it for null.
        return GetOne(sesId) != null;
    }

    /// <summary>
    /// 通过sessionId获得用户信息
    /// </summary>
    /// <param name="sesId"></param>
    /// <returns></returns>
    public UserInfo GetOne(string sesId)
    {
        cESParams para = new cESParams();
        para.SetText(0, "SESSIONID", sesId);

        // Only the first matching row is converted; any further rows with the same session id are
        // ignored.
        using (IESRecordset rs = m_oLocalDba.SelectTable("tbl_onlineuser", "", para))
        {
            UserInfo info = null;

            // An empty result is reported either as eof or as rowCount 0, and both give null.
            // GetBO_User repeats the same checks.
            if (!rs.eof)
            {
                if (rs.rowCount != 0)
                {
                    info = GetBO_User(rs);
                }
                else
                {
                    return null;
                }
            }
            else
            {
                return null;
            }

            return info;
        }
    }

    /// <summary>
    /// 通过ip和port获取用户信息
    /// </summary>
    /// <param name="ip"></param>
    /// <param name="port"></param>
    /// <returns></returns>
    public UserInfo GetOne(string ip, int port)
    {
        UserInfo info = null;

        cESParams para = new cESParams();

        para.SetText(0, "LOGIN_IP", ip);
        para.SetInt(1, "LOGIN_PORT", port);

        using (IESRecordset rs = m_oLocalDba.SelectTable("tbl_onlineuser", "", para))
        {
            if (!rs.eof)
            {
                if (rs.rowCount != 0)
                {
                    info = GetBO_User(rs);
                }
                else
                {
                    return null;
                }
            }
            else
            {
                return null;
            }

            return info;
        }
    }

    /// <summary>
    /// 获取用户信息BO
    /// </summary>
    /// <param name="rs">记录集</param>
    /// <returns></returns>
    private UserInfo GetBO_User(IESRecordset rs)
    {
        // Converts the current row without advancing the recordset, so looping callers must call
        // MoveNext themselves. Missing text fields become "" and missing ints become 0.
        UserInfo info = null;

        if (!rs.eof)
        {
            if (rs.rowCount != 0)
            {
                info = new UserInfo(rs.get_fieldsText("SESSIONID", ""), rs.get_fieldsText("Uid", "")
                    , rs.get_fieldsText("Server", ""), rs.get_fieldsText("appdb", ""), rs.get_fieldsText("LOGIN_IP", ""), rs.get_fieldsInt("LOGIN_PORT", 0)
                    , rs.get_fieldsText("userlogin", ""), rs.get_fieldsText("username", ""), rs.get_fieldsInt("inService", 0) == 1);
            }
            else
            {
                return null;
            }
        }
        else
        {
            return null;
        }

        return info;
    }
    #endregion


    #region 活动聊天Imq转储备份功能函数

    // 根据发送状态获取消息列表
    public List<cImq> GetSengMsg(bool atonce)
    {
        try
        {
            // c1 lists the columns read back by GetBO_Imq, and c6 becomes the time condition.
            string c1 = "ImId,CreTime,UserId,TaskId,AppId,ImBody,SendTime,SourceType,SourceId,appdb,username,userlogin,FState,FErrDesc,FTarget,FromDisp";
            string c3 = "tbl_imq";
            string c6 = "";

            if (atonce)
            {
                // With atonce set, "1=1" drops the time filter, so every message except
                // FlowTask-sourced ones is returned.
                c6 = c6 + "1=1";
            }
            else
            {
                // Otherwise c6 computes the message age in minutes from CreTime: datediff for
                // SQLServer or ORACLE, and julianday arithmetic (days × 24 × 60) for any other
                // DBMS. With the threshold of 0, a row created 5 minutes ago gives 5 >= 0 and is
                // selected.
                if (m_oDba.DBMSType == DBMSTypes.SQLServer || m_oDba.DBMSType == DBMSTypes.ORACLE)
                {
                    c6 = "datediff(mi, CreTime, getdate())";
                }
                else
                {
                    c6 = "(julianday('now') - julianday(CreTime)) * 24 * 60";
                }

                c6 = c6 + " >= ";
                c6 = c6 + "0";
            }

            string[] c_stConvertHint = new string[6];
            c_stConvertHint[0] = "select ";
            c_stConvertHint[1] = c1;
            c_stConvertHint[2] = " from ";
            c_stConvertHint[3] = c3;
            // Both branches exclude FlowTask messages. The joined text reads "select … from
            // tbl_imq where SourceType!=N and <c6>".
            c_stConvertHint[4] = " where SourceType!=" + (int)CESEnum_ImQSourceType.FlowTask + " and ";
            c_stConvertHint[5] = c6;

            string sql = string.Concat(c_stConvertHint);

            using (IESRecordset rs = this.m_oDba.ExecQuery(sql, null, null))
            {
                List<cImq> list = new List<cImq>();

                while (!rs.eof)
                {
                    cImq imq = GetBO_Imq(rs);

                    if (imq != null)
                    {
                        list.Add(imq);
                    }

                    rs.MoveNext();
                }

                return list;
            }
        }
        catch (Exception err)
        {
            modLogFile.WriteLog_("获取消息列表  error : " + err.Message);
        }

        // Returns null on error but an empty list when no rows match, so callers must handle both
        // results.
        return null;
    }

    //Imq转储备份
    public void MoveImq2Bak(List<cImq> list, string imIds)
    {
        // A null or empty list, or an empty id string, returns at once without touching the
        // database.
        if (list == null || list.Count == 0 || string.IsNullOrEmpty(imIds))
        {
            return;
        }

        cESParams para1;
        cESParams para2;

        DateTime sendTime;
        IDBAccessor m_Dba = null;
        try
        {
            imIds.Split(',');

            para2 = new cESParams();
            para1 = new cESParams();
            sendTime = System.DateTime.Now;

            foreach (cImq imq in list)
            {
                // Only messages whose ImId f_itemExists finds in imIds, with "|" as the separator
                // argument, are moved; the rest are skipped.
                if (Pubfunc.f_itemExists(imq.ImId.ToString(), imIds, "|"))
                {
                    try
                    {
                        bool lockTaken = false;

                        try
                        {
                            // Locks the main accessor object so this delete-insert transaction is
                            // serialized with other code that locks the same object. m_Dba keeps
                            // the object that was locked so Exit releases it, and lockTaken
                            // ensures Exit runs only if Enter succeeded.
                            Monitor.Enter(m_Dba = m_oDba, ref lockTaken);

                            // Each message gets its own transaction: a delete from tbl_imq, then
                            // an insert into tbl_imq_bak, then a commit. A failure rolls back only
                            // that message, and the loop continues.
                            m_oDba.BeginTrans();

                            para1 = new cESParams();

                            string sqlId = "delete from tbl_imq where ImId=" + imq.ImId;
                            m_oDba.ExecSql(ref sqlId, para2, null, false, null);

                            para1.SetInt(0, "ImId", imq.ImId);
                            para1.SetDate(1, "CreTime", imq.CreTime);
                            para1.SetInt(2, "UserId", imq.UserId);
                            para1.SetInt(3, "TaskId", imq.TaskId);
                            para1.SetInt(4, "AppId", imq.AppId);
                            para1.SetText(5, "ImBody", imq.ImBody);
                            // The backup row's SendTime is the single timestamp taken before the
                            // loop, shared by every message in this call, not imq.SendTime.
                            para1.SetDate(6, "SendTime", sendTime);
                            para1.SetInt(7, "SourceType", (int)imq.SourceType);
                            para1.SetText(8, "SourceId", imq.SourceId);
                            para1.SetText(9, "username", imq.UserName);
                            para1.SetText(10, "userlogin", imq.UserLogin);
                            para1.SetInt(11, "FState", (int)imq.State);
                            para1.SetText(12, "FErrDesc", imq.ErrDesc);
                            para1.SetInt(13, "FTarget", (int)imq.Target);
                            para1.SetText(14, "FromDisp", imq.FromDisp);

                            m_oDba.InsertTable("tbl_imq_bak", para1);
                            m_oDba.CommitTrans();
                        }
                        finally
                        {
                            if (lockTaken)
                            {
                                Monitor.Exit(m_Dba);
                            }
                        }
                    }
                    catch (Exception err)
                    {
                        // By the time this catch runs, the finally block has already released the
                        // lock. The error is logged and the loop goes on to the next message.
                        modLogFile.WriteLog_("Imq转储备份   error :" + err.Message);
                        // 异常回滚
                        m_oDba.RollbackTrans();
                    }
                }
            }
        }
        catch (Exception err)
        {
            modLogFile.WriteLog_("Imq转储备份   error :" + err.Message);
            // 异常回滚
            m_oDba.RollbackTrans();
        }
    }

    /// <summary>
    /// 插入Imq单笔
    /// </summary>
    /// <param name="imq"></param>
    private void InsertImq(cImq imq)
    {
        // ImId is not bound, so the inserted row receives whatever ImId the table assigns. This
        // catch handles insert errors itself, so they never reach InsertImqList, which still
        // commits the rows that did insert.
        cESParams para = new cESParams();

        try
        {
            para.SetDate(0, "CreTime", imq.CreTime);
            para.SetInt(1, "UserId", imq.UserId);
            para.SetInt(2, "TaskId", imq.TaskId);
            para.SetInt(3, "AppId", imq.AppId);
            para.SetText(4, "ImBody", imq.ImBody);
            para.SetDate(5, "SendTime", imq.SendTime);
            para.SetInt(6, "SourceType", (int)imq.SourceType);
            para.SetText(7, "SourceId", imq.SourceId);
            para.SetText(8, "username", imq.UserName);
            para.SetText(9, "userlogin", imq.UserLogin);
            para.SetInt(10, "FState", (int)imq.State);
            para.SetText(11, "FErrDesc", imq.ErrDesc);
            para.SetInt(12, "FTarget", (int)imq.Target);
            para.SetText(13, "FromDisp", imq.FromDisp);

            m_oDba.InsertTable("tbl_imq", para);
        }
        catch (Exception err)
        {
            modLogFile.WriteLog_("插入imq消息   error :" + err.Message);
        }
    }

    /// <summary>
    /// Wraps every insert in one transaction. It rolls back only when BeginTrans, CommitTrans or
    /// the loop itself throws, for example a NullReferenceException from a null list.
    /// </summary>
    public void InsertImqList(List<cImq> list)
    {
        try
        {
            m_oDba.BeginTrans();

            foreach (cImq imq in list)
            {
                InsertImq(imq);
            }

            m_oDba.CommitTrans();
        }
        catch (Exception err)
        {
            modLogFile.WriteLog_("插入imq消息   error :" + err.Message);
            m_oDba.RollbackTrans();
        }
    }

    /// <summary>
    /// 获得Imq对象
    /// </summary>
    /// <param name="rs"></param>
    /// <returns></returns>
    private cImq GetBO_Imq(IESRecordset rs)
    {
        // Maps the current row into a cImq. Missing fields default to 0, "" or default(DateTime),
        // and the enum fields are cast from their stored ints without a range check.
        cImq info = null;

        if (!rs.eof)
        {
            if (rs.rowCount != 0)
            {
                info = new cImq();
                info.ImId = rs.get_fieldsInt("ImId", 0);
                info.CreTime = rs.get_fieldsDate("CreTime", default(DateTime));
                info.UserId = rs.get_fieldsInt("UserId", 0);
                info.TaskId = rs.get_fieldsInt("TaskId", 0);
                info.AppId = rs.get_fieldsInt("AppId", 0);
                info.ImBody = rs.get_fieldsText("ImBody", "");
                info.SendTime = rs.get_fieldsDate("SendTime", default(DateTime));
                info.SourceType = (CESEnum_ImQSourceType)rs.get_fieldsInt("SourceType", 0);
                info.SourceId = rs.get_fieldsText("SourceId", "");

                // The appdb column is stored in Db.
                info.Db = rs.get_fieldsText("appdb", "");

                info.UserName = rs.get_fieldsText("username", "");
                info.UserLogin = rs.get_fieldsText("userlogin", "");
                info.State = (CESEnum_ImQSendState)rs.get_fieldsInt("FState", 0);
                info.ErrDesc = rs.get_fieldsText("FErrDesc", "");

                info.Target = (CESEnum_ImQTarget)rs.get_fieldsInt("FTarget", 0);
                info.FromDisp = rs.get_fieldsText("FromDisp", "");
            }
            else
            {
                return null;
            }
        }
        else
        {
            return null;
        }

        return info;
    }
    #endregion


    #region im端获取配置信息（是否启用消息提醒及聊天功能的配置）
    /// <summary>
    /// Returns its results through useIm and imPort. It returns true whenever a settings row was
    /// read or found missing, and false if the query never succeeded or a later step threw.
    /// </summary>
    public bool GetImSetting(ref bool useIm, ref int imPort)
    {
        try
        {
            string sql, sc1, sc2, sc3;

            sc1 = " FENABLE, FPROVIDER, FPORT";
            sc2 = "tbl_imserver";
            // Selects rows whose FPROVIDER equals 7777.
            sc3 = "FPROVIDER = 7777";
            sql = string.Concat(new string[] { "select", sc1, " from ", sc2, " where ", sc3 });

            IESRecordset rs = null;

            int i = 0;
            // Tries at most 30 times and sleeps 3000 ms after each failure, so it waits about 90
            // seconds in total before rs stays null and the method returns false.
            while (i < 30)
            {
                try
                {
                    rs = m_oDba.ExecQuery(sql, null, null);
                    modLogFile.WriteLog_(@"读取配置信息失败!该数据库可能没启动或网络不通");
                    break;
                }
                catch (Exception err)
                {
                    i++;
                    modLogFile.WriteLog_("读取配置信息失败!该数据库可能没启动或网络不通," + err.Message + "...... " + "进入尝试重新连接阶段");
                    Thread.Sleep(3000);
                }
            }

            if (rs == null)
            {
                return false;
            }

            using (rs)
            {
                // With no settings row, imPort is set to 5222, useIm keeps the caller's value, and
                // the method returns true.
                if (rs.eof)
                {
                    imPort = 5222;
                    return true;
                }

                // Only the first row is read.
                useIm = rs.get_fieldsInt("FENABLE", 0) == 1;
                imPort = rs.get_fieldsInt("FPORT", 0);

                // An FPORT of -1 makes the ini file the source: its values are written to
                // tbl_imserver rows with FENABLE = 1 and then returned. For example, ini imPort
                // "5223" with enablePrompt 1 gives useIm true and imPort 5223. A non-numeric
                // imPort makes int.Parse throw, which the outer catch turns into false.
                if (imPort == -1)
                {
                    // 获取配置信息
                    ServerIni rdbProfile = new ServerIni();
                    rdbProfile.Read(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scinquiry.ini"));

                    cESParams para = new cESParams();
                    para.SetInt(0, "FENABLE", rdbProfile.enablePrompt);
                    para.SetInt(1, "FPORT", int.Parse(rdbProfile.imPort));

                    cESParams paraWhere = new cESParams();
                    paraWhere.SetInt(0, "FENABLE", 1);

                    // 更新im配置表
                    m_oDba.UpdateTable("tbl_imserver", para, paraWhere);
                    m_oDba.CommitTrans();

                    useIm = rdbProfile.enablePrompt == 1;
                    imPort = int.Parse(rdbProfile.imPort);
                }
            }

            return true;
        }
        catch (Exception err)
        {
            modLogFile.WriteLog_("获取配置信息失败,没获取到im配置信息 error : " + err.Message);
        }

        return false;
    }
    #endregion


    #region 流程对外业务推送功能
    /// <summary>
    /// 从阻塞表（FW）获取阻塞的业务数据，按appid取TOP N
    /// </summary>
    public Dictionary<string, List<FW>> GetFWWait()
    {
        try
        {
            string str, c1, c2, c3, c4;
            c1 = " FNOTIFYID, FDB, FTODOWIS, FDONEWIS, FDELETEWIS";
            c2 = FwTables.W_TABLE;
            // A row counts as pending when FSENDSTATE is NULL or Ready.
            c3 = string.Format("(FSENDSTATE IS NULL OR FSENDSTATE = {0})", (int)CESEnum_FWSendState.Ready);
            // The subquery multiplies the number of distinct FDB values by 20, and only rows with
            // FNOTIFYID at or above that value qualify. For example, 3 databases give 60.
            c4 = "(select count(DISTINCT FDB) * 20 FCOUNT from " + FwTables.W_TABLE + ")";

            str = string.Concat(new string[] { "select", c1, " from ", c2, " where ", c3, " and FNOTIFYID >= ", c4 });

            // On ORACLE the filter becomes ROW_NUMBER partitioned by FDB and ordered by FTODOWIS,
            // FDELETEWIS, FSENDTIME, keeping at most 20 rows per FDB among rows that pass the
            // FNOTIFYID threshold.
            if (m_oDba.DBMSType == DBMSTypes.ORACLE)
            {
                str = string.Concat(new string[] { "select", c1, " from ", c2, " where ", c3
                    , " and FNOTIFYID IN (SELECT FNOTIFYID FROM (SELECT FNOTIFYID, ROW_NUMBER () OVER (PARTITION BY FDB ORDER BY FTODOWIS, FDELETEWIS, FSENDTIME) RN FROM " + FwTables.W_TABLE + " WHERE FNOTIFYID >= "
                    , c4, ") WHERE RN <= 20)" });
            }

            // The " FCOUNT" alias in the subquery is removed for LinkBase, SQLServer and ORACLE
            // and kept for any other DBMS. LinkBase also gets ordering by FNOTIFYID.
            if (m_oDba.DBMSType == DBMSTypes.LinkBase)
            {
                str = str.Replace(" FCOUNT", "");
                str = str + " order by FNOTIFYID";
            }
            else if (m_oDba.DBMSType == DBMSTypes.SQLServer || m_oDba.DBMSType == DBMSTypes.ORACLE)
            {
                str = str.Replace(" FCOUNT", "");
            }

            using (IESRecordset rs = this.m_oDba.ExecQuery(str, null, null))
            {
                // Rows are grouped by FDB, and each list keeps the order in which the recordset
                // returned its rows.
                Dictionary<string, List<FW>> dicFW = new Dictionary<string, List<FW>>();

                while (!rs.eof)
                {
                    FW fw = GetBO_FW(rs);

                    if (fw != null)
                    {
                        // 如果应用编码未在Dictionary里面，用应用编码做key，value取一个List<FW>实例化的Add进去
                        if (!dicFW.ContainsKey(fw.DB))
                        {
                            dicFW.Add(fw.DB, new List<FW>());
                        }
                        dicFW[fw.DB].Add(fw);
                    }

                    rs.MoveNext();
                }

                return dicFW;
            }
        }
        catch (Exception err)
        {
            modLogFile.WriteLog_("获取阻塞表里的业务数据   error :" + err.Message);
        }

        // Returns null on error, which callers must tell apart from an empty dictionary.
        return null;
    }


    /// <summary>
    /// 对外推送的各应用推送数据至阻塞数据表(FW)的数据转存到备份表(FWBAK)
    /// </summary>
    /// <param name="list"></param>
    public void MoveFW2Bak(List<FW> list)
    {
        // A null list returns here and an empty list returns inside the try, so neither touches
        // the database.
        if (list == null)
        {
            return;
        }

        cESParams para1;
        cESParams para2;
        cESParams para3;
        cESParams para4;

        try
        {
            if (list.Count == 0)
            {
                return;
            }

            // All status updates for rows that were not sent successfully run in one transaction,
            // committed after the loop.
            m_oDba.BeginTrans();

            para1 = new cESParams();
            para2 = new cESParams();
            para3 = new cESParams();
            para4 = new cESParams();

            foreach (FW fw in list)
            {
                if (fw.SendState == CESEnum_FWSendState.Succ)
                {
                    // 推送成功：数据转存
                    para1.SetInt(0, "FNOTIFYID", fw.NotifyId);
                    para1.SetText(1, "FDB", fw.DB);
                    para1.SetText(2, "FTODOWIS", fw.TodoWis);
                    para1.SetText(3, "FDONEWIS", fw.DoneWis);
                    para1.SetText(4, "FDELETEWIS", fw.DeleteWis);
                    para1.SetDate(5, "FSENDTIME", fw.SendTime);
                    para1.SetText(6, "FSENDRESULT", fw.SendResult);
                    para1.SetInt(7, "FSENDSTATE", (int)fw.SendState);

                    para4.SetInt(0, "FNOTIFYID", fw.NotifyId);
                }
                else
                {
                    // The two parameter sets are cleared before each failed row so that only that
                    // row's status fields and its FNOTIFYID condition are sent.
                    para2.Clear();
                    para3.Clear();

                    para2.SetDate(0, "FSENDTIME", fw.SendTime);
                    para2.SetText(1, "FSENDRESULT", fw.SendResult);
                    para2.SetInt(2, "FSENDSTATE", (int)fw.SendState);

                    para3.SetInt(0, "FNOTIFYID", fw.NotifyId);

                    // 推送未成功：更新推送状态
                    m_oDba.UpdateTable(FwTables.W_TABLE, para2, para3);
                }
            }

            // Status updates are committed before archiving, and the delete and the insert below
            // are each committed separately. An error in the archive step therefore cannot undo
            // the committed status updates.
            m_oDba.CommitTrans();

            // para1 has entries only if at least one row in the list had SendState Succ.
            if (para1.count > 0)
            {
                // 删除通知提醒
                m_oDba.DeleteTable(FwTables.NW_TABLE, para4);
                m_oDba.CommitTrans();

                // The backup table name is the pending table name with "BAK" appended.
                m_oDba.InsertTable(FwTables.W_TABLE + "BAK", para1);
                m_oDba.CommitTrans();
            }
        }
        catch (Exception err)
        {
            modLogFile.WriteLog_("对外推送的各应用推送数据转存   error :" + err.Message);
            // Rolls back only work not yet committed when the error occurred.
            m_oDba.RollbackTrans();
        }
    }


    /// <summary>
    /// 获取阻塞数据对象
    /// </summary>
    /// <param name="rs"></param>
    /// <returns></returns>
    private FW GetBO_FW(IESRecordset rs)
    {
        // NotifyId and DB are read without a default argument. The send-time, result and state
        // fields are not read from the row.
        FW msg = null;

        if (!rs.eof)
        {
            if (rs.rowCount != 0)
            {
                msg = new FW();
                msg.NotifyId = rs.get_fieldsInt(FwTables.C_NOTIFY_ID);
                msg.DB = rs.get_fieldsText(FwTables.C_DB);
                msg.TodoWis = rs.get_fieldsText(FwTables.C_TODO_WIS, "");
                msg.DoneWis = rs.get_fieldsText(FwTables.C_DONE_WIS, "");
                msg.DeleteWis = rs.get_fieldsText(FwTables.C_DELETE_WIS, "");
            }
            else
            {
                return null;
            }
        }
        else
        {
            return null;
        }

        return msg;
    }

    /// <summary>
    /// 获取对外推送配置（系统编码及推送地址）
    /// </summary>
    public bool GetFWSetting(ref string sFWSyscode, ref string sFWUrl)
    {
        // Reads only the first row with FENABLE = 1. With no such row both outputs become "" and
        // the method still returns true; only an exception gives false.
        try
        {
            string sql, c1, c2, c3;
            c1 = " FSYSCODE, FURL";
            c2 = "tbl_fwsetting";
            c3 = "FENABLE = 1";
            sql = string.Concat(new string[] { "select", c1, " from ", c2, " where ", c3 });

            using (IESRecordset rs = this.m_oDba.ExecQuery(sql, null, null))
            {
                if (rs.eof)
                {
                    sFWSyscode = "";
                    sFWUrl = "";
                    return true;
                }

                sFWSyscode = rs.get_fieldsText("FSYSCODE", "");
                sFWUrl = rs.get_fieldsText("FURL", "");
            }

            return true;
        }
        catch (Exception err)
        {
            modLogFile.WriteLog_("获取对外推送配置信息失败   error :" + err.Message);
        }

        return false;
    }
    #endregion

    /// <summary>
    /// 获取用户编号与登录名的对应表
    /// </summary>
    public Dictionary<int, string> GetESUser(IDBAccessor dba)
    {
        // Queries whatever accessor the caller passes, for example one from CreateAppDba. When
        // UserId repeats, the first login seen is kept, and a missing UserId is stored under key
        // 0. Returns null on error.
        try
        {
            Dictionary<int, string> dict = new Dictionary<int, string>();

            string c1, c2, sql;
            c1 = "UserId, userlogin";
            c2 = "tbl_user";
            sql = "select " + c1 + " from " + c2;

            using (IESRecordset rs = dba.ExecQuery(sql, null, null))
            {
                while (!rs.eof)
                {
                    if (!dict.ContainsKey(rs.get_fieldsInt("UserId", 0)))
                    {
                        dict.Add(rs.get_fieldsInt("UserId", 0), rs.get_fieldsText("userlogin", ""));
                    }

                    rs.MoveNext();
                }
            }

            return dict;
        }
        catch (Exception err)
        {
            modLogFile.WriteLog_("获取用户列表   error :" + err.Message);
        }

        return null;
    }

    /// <summary>
    /// 获取微信/钉钉应用编号列表
    /// </summary>
    public List<int> GetWxDDApp()
    {
        // On error the ids read so far are returned, and a row with no AppId adds 0.
        List<int> list = new List<int>();

        try
        {
            string sql = "select AppId from tbl_wxddapp";

            using (IESRecordset rs = this.m_oDba.ExecQuery(sql, null, null))
            {
                while (!rs.eof)
                {
                    list.Add(rs.get_fieldsInt("AppId", 0));
                    rs.MoveNext();
                }
            }
        }
        catch (Exception err)
        {
            modLogFile.WriteLog_("获取微信钉钉应用   error :" + err.Message);
        }

        return list;
    }
}
