/*
 * Keeps a chat message log in the table 消息记录 through a database accessor, backed by the file
 * Data\\im.db under the application's base directory. The constructor first makes sure the Data
 * folder exists and builds the working accessor. It then drops and recreates the table on that
 * accessor, and passes a second, file-based accessor together with the working one to
 * LocalDB.CopyLocalDB before closing the file accessor. InsertMessage, GetMessages and
 * ClearMessages all run SQL on the working accessor. CloseLog writes that accessor to the file
 * through CopyDBToFile and then closes the LocalDB, so it belongs after the last write that should
 * be kept.
 */
using System;
using System.IO;
using System.Text;
using System.Collections.Generic;

using CLDBCommon;

public class MessageLog {
    /// <summary>
    /// 数据库中的一条记录。
    /// </summary>
    public struct LogEntry {
        /// <summary>
        /// Holds the display header built by GetMessages, not only the time: the date, time and
        /// nickname joined by spaces, with a trailing colon.
        /// </summary>
        public string Time;
        /// <summary>
        /// The message text read from the 内容 column.
        /// </summary>
        public string Content;
    }

    /// <summary>
    /// Fixed path of the log file; the constructor creates its folder, and CloseLog copies the
    /// working database to it.
    /// </summary>
    private string _dbpath = AppDomain.CurrentDomain.BaseDirectory + "Data\\im.db";
    /// <summary>
    /// Set to null by CloseLog, which is how a second CloseLog call knows to do nothing.
    /// </summary>
    private LocalDB _dbLocal = new LocalDB();
    /// <summary>
    /// The working accessor that every query in the class uses; the constructor replaces this
    /// instance through CreateAccessor.
    /// </summary>
    private IDBAccessor _Dba = new IDBAccessor();

    /// <summary>
    /// Any failure in these steps is reported with code -44 and swallowed, so the object can still
    /// be created with a partly set-up accessor.
    /// </summary>
    public MessageLog(string databasename = "im") {
        try {
            string dir = Path.GetDirectoryName(_dbpath);
            if (!Directory.Exists(dir)) {
                Directory.CreateDirectory(dir);
            }

            CreateAccessor(databasename);

            _createTable_Local();

            // Both arguments are the same file path; this accessor lives only for the copy and is
            // closed right after it.
            IDBAccessor Dba = DBHelper.CreateDba2Local(_dbpath, _dbpath);
            _dbLocal.CopyLocalDB(Dba, _Dba);
            Dba.CloseConn();
        } catch (Exception ex) {
            MessageHelper.ReportError(null, -44, ex.Message, "");
        }
    }

    /// <summary>
    /// Public, so the accessor can be swapped after construction; every later query in the class
    /// then goes through the new one.
    /// </summary>
    public void CreateAccessor(string databasename) {
        cDBAccessorCreator creator;
        creator = new cDBAccessorCreator();
        _Dba = creator.CreateAccessor_Local(databasename, null);
    }

    private void _createTable_Local() {
        string _strsql;
        // Dropping first discards any rows already on this accessor, so the table is always
        // created fresh at construction.
        _strsql = "drop table if exists 消息记录;";
        _Dba.ExecSql(ref _strsql, null);

        StringBuilder _sb = new StringBuilder();
        _sb.Append(" create table 消息记录 ( ");
        _sb.Append(" 当前用户 TEXT ");
        _sb.Append(" ,昵称 TEXT ");
        _sb.Append(" ,发送 TEXT ");
        _sb.Append(" ,接收 TEXT ");
        _sb.Append(" ,日期 TEXT ");
        _sb.Append(" ,时间 TEXT ");
        // The column is typed BLOB, but InsertMessage binds the content as text and GetMessages
        // reads it back with ToString.
        _sb.Append(" ,内容 BLOB ");
        _sb.Append(");");
        _strsql = _sb.ToString();
        _Dba.ExecSql(ref _strsql, null);
    }

    /// <summary>
    /// 保存并关闭本地记录
    /// </summary>
    public void CloseLog() {
        // Guards against a repeated call, since _dbLocal is cleared below.
        if (_dbLocal == null) {
            return;
        }
        // The copy to _dbpath has to run before CloseLocalDB closes the LocalDB.
        _CopyDBFromTemp2File();
        _dbLocal.CloseLocalDB();
        _dbLocal = null;
    }

    //向本地记录文件中写入消息记录
    public void InsertMessage(string strCurrentUser, string fromDispName, string strFromUser, string strToUser, string date, string time, string content) {
        // Values bind by position to the seven placeholders, so SetText indexes 0 to 6 must follow
        // the column order; there is no try block here, so errors reach the caller.
        string _strsql = " insert into 消息记录(当前用户,昵称,发送,接收,日期,时间,内容)values(?,?,?,?,?,?,?) ";
        cESParams _param = new cESParams();
        _param.SetText(0, "", strCurrentUser);
        _param.SetText(1, "", fromDispName);
        _param.SetText(2, "", strFromUser);
        _param.SetText(3, "", strToUser);
        _param.SetText(4, "", date);
        _param.SetText(5, "", time);
        _param.SetText(6, "", content);
        _Dba.ExecSql(ref _strsql, _param);
    }

    //数据库拷贝
    void _CopyDBFromTemp2File() {
        _dbLocal.CopyDBToFile(_dbpath, _Dba);
    }

    //获取与指定用户之间的消息记录，可按日期筛选
    public List<LogEntry> GetMessages(string clienttalking, string date) {
        // Rows are matched against the logged-in user held in AppState, not a parameter.
        string currImid = AppState.CurrentImUser.ImId;

        List<LogEntry> lstData = new List<LogEntry>();
        LogEntry _abetrow;
        string _strsql;
        cESParams _param = new cESParams();

        _strsql = " select 日期,时间,昵称,内容";
        _strsql += " from 消息记录";
        _strsql += " where 当前用户 = ?";
        // Sender and receiver must each be either the current user or clienttalking, which returns
        // messages in both directions, and also rows with the current user on both sides.
        _strsql += " and (发送 = ? or 发送 = ?) and (接收 = ? or 接收 = ?)";
        _param.SetText(0, "当前用户", currImid);
        _param.SetText(1, "发送", currImid);
        _param.SetText(2, "发送", clienttalking);
        _param.SetText(3, "接收", currImid);
        _param.SetText(4, "接收", clienttalking);

        // A null or empty date leaves the date filter off and returns every day; otherwise the
        // sixth parameter is bound together with its placeholder.
        if (!string.IsNullOrEmpty(date)) {
            _strsql += " and 日期 = ?";
            _param.SetText(5, "日期", date);
        }

        IESRecordset _rs = _Dba.ExecQuery(_strsql, _param);
        // The recordset is disposed when the loop ends or throws; no matching rows give an empty
        // list.
        using (_rs) {
            while (!_rs.eof) {
                _abetrow = new LogEntry();
                // For field values d, t and nick the header reads "d t nick:".
                _abetrow.Time = _rs.get_fields(0).ToString() + " " + _rs.get_fields(1).ToString() + " " + _rs.get_fields(2).ToString() + ":";
                _abetrow.Content = _rs.get_fields(3).ToString();
                lstData.Add(_abetrow);
                _rs.MoveNext();
            }
        }
        return lstData;
    }

    /// <summary>
    /// 清除记录
    /// </summary>
    public void ClearMessages(string strFromUser = "", string strTargetUser = "") {
        try {
            string _strsql = "delete from 消息记录";
            cESParams _param = new cESParams();

            string _strchatWith = "";
            // The filter applies only when both names are given; if either is empty, every row is
            // deleted. It is one-directional: it removes messages from strFromUser to
            // strTargetUser, not the replies.
            if (!string.IsNullOrEmpty(strFromUser) && !string.IsNullOrEmpty(strTargetUser)) {
                _strchatWith = " where 发送=? and 接收=?";
                _param.SetText(0, "", strFromUser);
                _param.SetText(1, "", strTargetUser);
            }
            _strsql += _strchatWith;
            _Dba.ExecSql(ref _strsql, _param);
        } catch (Exception ex) {
            // Failures are reported with code -1 and not rethrown.
            MessageHelper.ReportError(null, -1, "error in ClearLog():" + ex.Message, "");
        }
    }
}
