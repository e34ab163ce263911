/*
 * Keeps chat history in a MsgLog table reached through a working connection, curr_conn_l. The
 * constructor builds that connection and creates the table. It then copies the on-disk MsgLog.db
 * into the connection through LocalDB. SaveLog, GetAll and ClearLog act only on the connection.
 * Dispose copies it back to the file, so the file changes only when Dispose runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Data.Common;
using System.Windows.Forms;
using CLDBCommon;

namespace PELLEVIA
{
    public class cMsgLog
    {
        /// <summary>
        /// A display row built by GetAll. Title joins nickname, date and time; Body holds the
        /// message text.
        /// </summary>
        public struct MsgLog
        {
            public string Title;
            public string Body;
        }

        /// <summary>
        /// The file path is fixed under the application base directory. The constructor's db
        /// argument names only the accessor, not this file.
        /// </summary>
        private string dbFile = "";
        //local
        private LocalDB msgLogDB = null;
        /// <summary>
        /// This placeholder is replaced in CreateDba. If that call throws, the placeholder stays in
        /// use.
        /// </summary>
        private IDBAccessor curr_conn_l = null;

        /// <summary>
        /// 构造
        /// </summary>
        /// <param name="db">数据库名</param>
        public cMsgLog(string db = "im")
        {
            dbFile = AppDomain.CurrentDomain.BaseDirectory + @"im\User\MsgLog.db";

            msgLogDB = new LocalDB();

            curr_conn_l = new IDBAccessor();

            // Any failure in directory creation, accessor setup, table creation or copying is
            // reported with code -44 and swallowed. The object is still constructed.
            try {
                string dir = Path.GetDirectoryName( dbFile );
                if( !Directory.Exists( dir ) ) {
                    Directory.CreateDirectory( dir );
                }

                // CreateTable runs SQL on the accessor, so CreateDba must come first.
                this.CreateDba( db );
                this.CreateTable();

                // The file accessor is opened with dbFile as both arguments. It is closed right
                // after the copy, so the file is not held open.
                CLDBCommon.IDBAccessor localAccessor =
                    DBHelper.CreateDba2Local( dbFile, dbFile );

                msgLogDB.CopyLocalDB( localAccessor, curr_conn_l );
                localAccessor.CloseConn();
            } catch( Exception ex ) {
                ErrorControl.EchoError( null, -44, ex.Message );
            }
        }

        /// <summary>
        /// 创建一个DBA连接
        /// </summary>
        /// <param name="db"></param>
        public void CreateDba( string db )
        {
            CLDBCommon.cDBAccessorCreator creator = new cDBAccessorCreator();
            curr_conn_l = creator.CreateAccessor_Local( db, null );
        }

        private void CreateTable()
        {
            // In SQLite, synchronous=2 is FULL mode.
            string sql = "PRAGMA synchronous=2;";
            curr_conn_l.ExecSql(ref sql, null, null, false);

            StringBuilder builder = new StringBuilder();
            // IF NOT EXISTS lets this run on every construction without failing. All columns are
            // text, so the date filter in GetAll is an exact string match.
            builder.Append( string.Format( @"CREATE TABLE IF NOT EXISTS {0} ( ","MsgLog" ) );
            builder.Append( "  UserID VARCHAR(15),  " );
            builder.Append( "  NickName VARCHAR(64),  " );
            builder.Append( "  FromID VARCHAR(15),  " );
            builder.Append( "  ToID VARCHAR(15),  " );
            builder.Append( "  LogDate VARCHAR(10),  " );
            builder.Append( "  LogTime VARCHAR(10),  " );
            builder.Append( "  LogTxt TEXT  " );
            builder.Append( ");" );
            sql = builder.ToString();
            curr_conn_l.ExecSql(ref sql, null, null, false);
        }

        /// <summary>
        /// 释放对象
        /// </summary>
        public void Dispose()
        {
            // This is the only place the working data is written back to dbFile.
            this.CopyToLocalFile();
            if( msgLogDB == null ) {
                return;
            }

            msgLogDB.CloseLocalDB();
            msgLogDB = null;
        }

        public void SaveLog( string currUser, string nick, string send, string rec, string date, string time, string txt )
        {
            string sql = @"INSERT INTO MsgLog
                               (UserID, NickName, FromID, ToID, LogDate, LogTime, LogTxt)
                                 VALUES(@UserID, @NickName, @FromID, @ToID, @LogDate, @LogTime, @LogTxt);";

            // Values are bound by position 0 to 6, in the same order as the VALUES list; the names
            // are left empty.
            CLDBCommon.cESParams param = new CLDBCommon.cESParams();
            param.SetText( 0, "", currUser );
            param.SetText( 1, "", nick );
            param.SetText( 2, "", send );
            param.SetText( 3, "", rec );
            param.SetText( 4, "", date );
            param.SetText( 5, "", time );
            param.SetText( 6, "", txt );

			curr_conn_l.ExecSql(ref sql, param);
        }

        private void CopyToLocalFile()
        {
            msgLogDB.CopyDBToFile( dbFile, curr_conn_l );
        }

        /// <summary>
        /// 获取全部记录
        /// </summary>
        /// <returns></returns>
        public List<MsgLog> GetAll( string imId, string date )
        {
            string selfId = Global.g_imUser.ImId;
            List<MsgLog> recList = new List<MsgLog>();

            MsgLog log;
            IESRecordset rs;

            // Matches messages in both directions between the current user and imId.
            string sql = @"SELECT NickName, LogDate, LogTime, LogTxt
                             FROM MsgLog
                            WHERE ((FromID = @SelfImId AND ToID = @ImId)
                                    OR (FromID = @ImId AND ToID = @SelfImId)
                                  ) ";
            CLDBCommon.cESParams param = new CLDBCommon.cESParams();
            // Parameters are set by position, one per distinct placeholder in order of first use:
            // self, other, then optional date.
            param.SetText( 0, "Global.g_imUser.ImId", selfId );
            param.SetText( 1, "ImId", imId );

            // When a date is given, the filter is appended after the closing parenthesis, so it
            // applies to both directions.
            if( !string.IsNullOrEmpty( date ) ) {
                sql += @"AND LogDate = @LogDate ";
                param.SetText( 2, "date", date );
            }

            rs = curr_conn_l.ExecQuery(sql, param);

            // The using block disposes the recordset even if reading a row throws.
            using( rs )
            {
                while( !rs.eof ) {
                    log = new MsgLog();
                    // For nickname "Ann", date "d" and time "t", Title becomes "Ann d t " with a
                    // trailing space.
                    log.Title = rs.get_fields( 0 ) + " " + rs.get_fields( 1 ) + " " + rs.get_fields( 2 ) + " ";
                    log.Body = rs.get_fields( 3 ).ToString();
                    recList.Add( log );

                    rs.MoveNext();
                }
            }// end using

            return recList;
        }

        /// <summary>
        /// 清除聊天记录
        /// </summary>
        /// <param name="currImId"></param>
        /// <param name="targetImId"></param>
        public void ClearLog( string currImId = "", string targetImId = "" )
        {
            try {
                // If either id is empty, no WHERE clause is added and every row in MsgLog is
                // deleted.
                string sql = "DELETE FROM MsgLog ";
                string sqlWhere = "";
                CLDBCommon.cESParams param = new CLDBCommon.cESParams();

                if( !string.IsNullOrEmpty( currImId ) && !string.IsNullOrEmpty( targetImId ) ) {
                    // Removes the conversation in both directions between the two ids.
                    sqlWhere = @"WHERE (FromID = @FromID AND ToID = @ToID)
                                    OR (FromID = @ToID AND ToID = @FromID)";
                    param.SetText( 0, "", currImId );
                    param.SetText( 1, "", targetImId );
                }
                sql += sqlWhere;

				curr_conn_l.ExecSql(ref sql, param);
            } catch( Exception ex ) {
                // Errors are reported with code -1 and not rethrown.
                ErrorControl.EchoError( null, -1, "清除聊天记录失败" + ex.Message );
            }
        }
    }
}
