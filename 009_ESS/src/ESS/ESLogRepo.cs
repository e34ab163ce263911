/*
 * Stores and reads log records in one main table, declared through the BOSet base class, which
 * maps named fields to columns. Add fills a row from a log item plus the login and client details
 * of the current connection, gives it a new system id and inserts it inside a transaction, which
 * can be joined to one the caller already holds. GetAll turns a log filter into field filters and
 * a sort order and reads one page of rows, and SaveSearchLogResult writes those rows to a
 * comma-separated text file. SaveLog writes selected columns of every row to a text file, and
 * ClearLog can call it before deleting rows. The values and filters on the main table are shared
 * state, so the methods reset them before building their own.
 */
using System;
using System.Linq;
using System.Text;
using CLDBCommon;
using System.Data.OleDb;

namespace ESS
{
    /// <summary>
    /// 日志记录。
    /// </summary>
    public class ESLogRepo : BOSet
    {
        /// <summary>
        /// Default log item built in the constructor; the parameterless SetBO_ override writes it
        /// when the base class asks for the row.
        /// </summary>
        private ESLogItem _item;

        /// <summary>
        /// 主表数据初始化
        /// </summary>
        public ESLogRepo()
        {
            // An item with empty texts, the ExcelClient app number and the UserOperation type
            // gives the parameterless SetBO_ something to write; Add writes the item it is given
            // instead.
            _item = new ESLogItem("", "", CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");

            // Init_ must run here so the table and its fields are declared before any method reads
            // MainTable.
            Init_();
        }

        /// <summary>
        /// 数据表初始化，供基类调用。
        /// </summary>
        protected override void Init_()
        {
            
            // Registers the main table and its key field, using a display name taken from the
            // shared display-name lookup.
            SetMainTable("ES_HomeInfo", "ES_HomeInfo_Id", GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", "", "");

            // Id is the only field declared with a system-id kind (SysIdLogId), the same kind Add
            // uses to draw a new id for each inserted row.
            AddFldInMain("Id", ESDataTypes.ESDT_String, "", "", 0, true, CESEnum_SysId.SysIdLogId, false, "", "", 0, false, true, "", false);
            AddFldInMain("BatchId", ESDataTypes.ESDT_Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("OpTime", ESDataTypes.ESDT_DateTime, GetDisplayName(Enum_DispName.ES_Log_OpTime), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("SessionId", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("UserId", ESDataTypes.ESDT_Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("UserLogin", ESDataTypes.ESDT_String, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("UserName", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_Log_UserName), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("Computer", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_Log_Computer), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("AppName", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_Log_AppName), "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false);
            AddFldInMain("Ip", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_Log_Ip), "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("FuncName", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_Log_FuncName), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("OpDesc", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_Log_OpDesc), "", 500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("LogType", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("RtName", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_Log_RtName), "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false);
            AddFldInMain("RtId", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("RcId", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("OpId", ESDataTypes.ESDT_Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("RcRevId", ESDataTypes.ESDT_Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("ItfName", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_Log_ItfName), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("AgentName", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_Log_AgentName), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("OpBeginTime", ESDataTypes.ESDT_Time, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
            AddFldInMain("OpElaspe", ESDataTypes.ESDT_Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false);
            AddFldInMain("TransElaspe", ESDataTypes.ESDT_Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false);
            AddFldInMain("UserCommandElaspe", ESDataTypes.ESDT_Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false);
        }

        /// <summary>
        /// 设置所有数据表属性。（部分无）
        /// </summary>
        protected override void GetBO_()
        {
        }

        /// <summary>
        /// 将当前日志项写入主表。
        /// </summary>
        protected override void SetBO_(){
            // Writes the stored default item into row 0.
            SetBO_(_item, 0);
        }

        /// <summary>
        /// 将日志项及当前登录信息写入主表。
        /// </summary>
        /// <param name="e"></param>
        /// <param name="i"></param>
        private void SetBO_(ESLogItem e, int i = 0)
        {
            // Clearing values first stops values from an earlier call carrying over into this row;
            // filters are left as they are.
            ClearValues();
            // Session, user, computer and agent values come from the connection state, not from
            // the item, so every record carries the details of whoever is logged in on this
            // connection.
            MainTable.SetFldValue("SessionId", m_oConnState.loginInfo.sesId, i);
            MainTable.SetFldValue("UserId", m_oConnState.loginInfo.userId, i);
            MainTable.SetFldValue("UserLogin", m_oConnState.loginInfo.userLogin, i);
            MainTable.SetFldValue("UserName", m_oConnState.loginInfo.userName, i);
            MainTable.SetFldValue("Computer", m_oConnState.clientInfo.computerName, i);
            MainTable.SetFldValue("Ip", m_oConnState.clientInfo.ip, i);
            MainTable.SetFldValue("AgentId", m_oConnState.loginInfo.agentId, i);
            MainTable.SetFldValue("AgentName", m_oConnState.loginInfo.agentLogin, i);
            MainTable.SetFldValue("AppName", m_oConnState.loginInfo.agentName, i);
            MainTable.SetFldValue("ItfName", m_oConnState.loginInfo.appNo, i);
            // OpTime is the local clock time at the moment of this call, not a time carried by the
            // item.
            MainTable.SetFldValue("OpTime", DateTime.Now, i);
            // From here on the values come from the log item.
            MainTable.SetFldValue("LogType", e.LogType, i);
            MainTable.SetFldValue("FuncName", e.FuncName, i);
            MainTable.SetFldValue("OpDesc", e.OpDesc, i);
            MainTable.SetFldValue("RtId", e.RtId, i);
            MainTable.SetFldValue("RcId", e.RcId, i);
            MainTable.SetFldValue("WiId", e.WiId, i);
            MainTable.SetFldValue("SqlStmt", e.SqlStmt, i);
        }
 
        /// <summary>
        /// 添加日志记录。
        /// </summary>
        /// <param name="x"></param>
        /// <param name="dba"></param>
        /// <returns></returns>
        public bool Add(ESLogItem x, IDBAccessor dba = null)
        {
            // Passed by ref to BeginTrans, CommitTrans and EndTrans, which use it to track whether
            // this call opened a transaction.
            bool vBeginedTrans = false;
            try
            {
                // The row is filled before any transaction work, so a failure here reaches the
                // catch before BeginTrans has run.
                SetBO_(x, 0);
                if (dba != null)
                {
                    // With a caller's accessor, the repo joins its transaction before BeginTrans
                    // is called.
                    this.JoinTrans(dba);
                }
                BeginTrans(ref vBeginedTrans);

                // The id is drawn through m_oDba after BeginTrans, and it overwrites any Id value
                // already in row 0; the key field name comes from MainTable.m_FN_Id rather than a
                // literal.
                string sLogId = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdLogId);
                MainTable.SetFldValue(MainTable.m_FN_Id, sLogId, 0);
                // A failed base insert returns false at once; the finally block still runs
                // EndTrans.
                if (!Add(true, "", true))
                {
                    return false;
                }

                if (!CommitTrans(ref vBeginedTrans))
                {
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                // Any exception is recorded in the error state and reported as false rather than
                // thrown.
                SetErr(e);
                return false;
            }
            finally
            {
                // Runs on every path, including the early returns and the catch.
                EndTrans(vBeginedTrans);
            }
        }

        /// <summary>
        /// 按过滤条件分页查询日志记录。
        /// </summary>
        /// <param name="filter"></param>
        /// <param name="rowCount"></param>
        /// <param name="pageSize"></param>
        /// <param name="pageNo"></param>
        /// <param name="sortName"></param>
        /// <param name="sortType"></param>
        /// <returns></returns>
        public IESRecordset GetAll(CESType_FilterLog filter, ref int rowCount,
            int pageSize = 0, int pageNo = 0, string sortName = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone)
        {
            // Only a starting value; it is replaced by the result of GetRsOnePage.
            IESRecordset rs = new IESRecordset();

            string sFlds = "";
            sFlds = MainTable.FldNames(EnumFldPrefix.efpNone, true, false, false, false, sFlds);

            // A date at or before this value counts as unset, so it adds no time filter.
            DateTime vDateTime = new DateTime(1900, 1, 1);

            //过滤器组件
            MainTable.ClearValuesAndFilter();
            if (filter.startDate > vDateTime)
            {
                if (filter.endDate >= filter.startDate)
                {
                    // Adding one day and taking away one millisecond makes the range cover the
                    // whole end day: an end date of day D at midnight becomes D at 23:59:59.999.
                    MainTable.SetFilter("OpTime", filter.startDate, "OpTime", filter.endDate.AddDays(1).AddMilliseconds(-1));
                }
                else
                {
                    // When the end date is before the start date, or unset, only the start date is
                    // passed.
                    MainTable.SetFilter("OpTime", filter.startDate, "OpTime");
                }
            }
            else if (filter.endDate > vDateTime)
            {
                // With only an end date, the range runs from the unset date through the end of the end date.
                MainTable.SetFilter("OpTime", vDateTime, "OpTime", filter.endDate.AddDays(1).AddMilliseconds(-1));
            }

            //用户ID
            if (!string.IsNullOrEmpty(filter.userIds))
            {
                // The user id list is handed unchanged to SetFilterIn as a set-membership filter;
                // the name, schedule and change-request lists below are handled the same way.
                MainTable.SetFilterIn("UserId", filter.userIds);
            }

            //用户名
            if (!string.IsNullOrEmpty(filter.userNames))
            {
                MainTable.SetFilterIn("UserName", filter.userNames);
            }

            //排程ID
            if (!string.IsNullOrEmpty(filter.rtIds))
            {
                MainTable.SetFilterIn("RtId", filter.rtIds);
            }

            //排程名
            if (!string.IsNullOrEmpty(filter.rtNames))
            {
                MainTable.SetFilterIn("RtName", filter.rtNames);
            }
            //主机名
            if (filter.computer != "")
            {
                // Computer and OpDesc use the single-value SetFilter form rather than a list.
                MainTable.SetFilter("Computer", filter.computer, "Computer");
            }
            //活动详情
            if (filter.Desc != "")
            {
                MainTable.SetFilter("OpDesc", filter.Desc, "OpDesc");
            }
            //变更请求ID
            if (filter.rcIds != "")
            {
                MainTable.SetFilterIn("RcId", filter.rcIds);
            }

            // The default order is newest first by OpTime, using the field's display name.
            string sOrderBy = MainTable.Flds["optime"].FldNameDisp + " desc";
            // A sort chosen by the caller applies only when the name is found among the fields; it
            // is ascending unless sortType is eOrderByDesc.
            if (!string.IsNullOrEmpty(sortName) && MainTable.Flds.ContainsKey(sortName))
            {
                sOrderBy = MainTable.Flds[sortName.ToLower()].FldNameDisp;
                if(sortType == CESEnum_OrdType.eOrderByDesc)
                {
                    sOrderBy += " desc";
                }
            }

            int iFromRecord = 0;
            // pageNo and rowCount go by ref, so the total row count set by GetRsOnePage reaches
            // the caller through rowCount.
            rs = MainTable.GetRsOnePage(pageSize, ref pageNo, ref iFromRecord, ref rowCount, sFlds, sOrderBy);
            if (rs == null)
            {
                // A null result records the table's error, and null is still returned to the
                // caller.
                SetErr(MainTable.ErrInfo);
            }

            return rs;
        }

        /// <summary>
        /// 将全部日志记录保存到备份文件。
        /// </summary>
        /// <param name="vBakFile"></param>
        /// <returns></returns>
        public bool SaveLog(string vBakFile)
        {
            // Clearing values and filters makes the read below cover every row.
            ClearValuesAndFilter();

            IESRecordset rs = null;
            try
            {
                rs = MainTable.GetRs();
                if (rs == null)
                {
                    // ThrowError sends control to the catch, which reports error 53702 with the
                    // message.
                    ThrowError(MainTable.ErrInfo);
                }

                if (rs.eof == true)
                {
                    // An empty table returns true without creating the backup file.
                    return true;
                }

                // CreateText creates the file, or overwrites it if it already exists.
                System.IO.FileInfo fi = new System.IO.FileInfo(vBakFile);
                System.IO.StreamWriter sw = fi.CreateText();
                string sValue = "";
                while (!rs.eof)
                {
                    // Each line holds Id, SessionId, UserId, OpTime, LogType, OpDesc, RtName and
                    // RcId, separated by commas; Id and OPTIME are read with get_fields and a null
                    // check, the others with get_fieldsText.
                    sValue = (rs.get_fields("Id") == null ? "" : rs.get_fields("Id").ToString()) + ",";
                    sValue = sValue + rs.get_fieldsText("SessionId") + ",";
                    sValue = sValue + rs.get_fieldsText("UserId") + ",";
                    sValue = sValue + (rs.get_fields("OPTIME") == null ? "" : rs.get_fields("OPTIME").ToString()) + ",";
                    sValue = sValue + rs.get_fieldsText("LogType") + ",";
                    sValue = sValue + rs.get_fieldsText("OpDesc") + ",";
                    sValue = sValue + rs.get_fieldsText("RtName") + ",";
                    sValue = sValue + rs.get_fieldsText("RcId");

                    sw.WriteLine(sValue);
                    rs.MoveNext();
                }

                sw.Close();
                return true;
            }
            catch (Exception e)
            {
                SetErr(53702, new string[] { e.Message });
                return false;
            }
            finally
            {
                if (rs != null)
                {
                    // The recordset is disposed on every path, including the empty-table return.
                    rs.Dispose();
                }
            }
        }

        /// <summary>
        /// 清除日志记录，可先保存备份。
        /// </summary>
        /// <param name="vSaveBackup"></param>
        /// <param name="vBakFile"></param>
        /// <returns></returns>
        public bool ClearLog(bool vSaveBackup = false, string vBakFile = "")
        {
            // When saving the backup fails, nothing is deleted.
            if (vSaveBackup && !string.IsNullOrEmpty(vBakFile))
            {
                if (!SaveLog(vBakFile))
                {
                    return false;
                }
            }

            // Earlier values and filters are cleared so that Delete acts only on the rows matched
            // by the SessionId filter set next.
            ClearValuesAndFilter();
            MainTable.SetFilter("SessionId", "", "SessionId");
            return Delete();
        }

        /// <summary>
        /// Writes the rows GetAll finds for a filter to a comma-separated file: a header line of
        /// field names, then one line per row.
        /// </summary>
        public bool SaveSearchLogResult(CESType_FilterLog filter, string fileName)
        {
            // The file is opened before the try, so a failure to open it is thrown to the caller
            // instead of being recorded with SetErr.
            System.IO.FileStream fs = System.IO.File.Open(fileName, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None);
            System.IO.StreamWriter sw = new System.IO.StreamWriter(fs);

            try
            {
                int nRows = 0;
                int i, j;
                StringBuilder sb = new StringBuilder();
                // No paging arguments are passed, so GetAll runs with its defaults; nRows receives
                // the row count and bounds the row loop.
                IESRecordset rs = GetAll(filter, ref nRows);

                for (i = 0; i < rs.fieldCount; i++)
                {
                    // Each name is followed by a comma, and data values below are written the same
                    // way, so the columns line up.
                    sb.Append(rs.get_fieldName(i) + ",");
                }
                sw.WriteLine(sb.ToString());

                // The loop runs nRows times rather than checking rs.eof.
                for (i = 0; i < nRows; i++)
                {
                    // Empties the builder so each row starts a new line.
                    sb.Length = 0;
                    for (j = 0; j < rs.fieldCount; j++)
                    {
                        // Every field is written, so data lines match the header columns.
                        if (rs.get_fieldType(j) == ESDataTypes.ESDT_String)
                        {
                            sb.Append(rs.get_fieldsText(j, "") + ",");
                        }
                        else if ((rs.get_fieldType(j) == ESDataTypes.ESDT_DateTime))
                        {
                            // Date-time values are written with the value's own ToString rather
                            // than with get_fieldsText.
                            sb.Append(rs.get_fields(j).ToString() + ",");
                        }
                        else
                        {
                            sb.Append(rs.get_fieldsText(j, "") + ",");
                        }
                    }

                    sw.WriteLine(sb.ToString());
                    rs.MoveNext();
                }
                // Flushes buffered text before returning; the writer and stream are closed in the
                // finally block.
                sw.Flush();

                return true;
            }
            catch (Exception e)
            {
                // The exception message is recorded as a custom error, and false is returned.
                this.SetErr(e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                // The writer is closed before the stream it wraps; this runs on every path once
                // the file has been opened.
                sw.Close();
                fs.Close();
                sw.Dispose();
                fs.Dispose();
            }
        }
    }
}
