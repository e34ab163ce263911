/*
 * Writes login records (user, login, computer, IP, login type, state and error text) to a log
 * table, then reads them back for display, filtering and export. Add fills an ESLoginLog from its
 * parameters and hands it to fillObject_, which copies it into the main table before the BOSet
 * insert runs inside a local transaction. GetAll builds a WHERE clause from a
 * CESType_FilterLoginLog, reads one page from the ES_v_LoginLog view and chooses the sort column.
 * SaveSearchLogResult reuses GetAll to write the filtered rows as tab-separated text. SaveLog
 * exports the unfiltered main table the same way, ClearLog deletes through a filter on LogId, and
 * the field names registered in Init_ are the keys the other methods use.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using CLDBCommon;
using System.IO;

namespace ES9CsV2
{
    /// <summary>
    /// 登录日志
    /// </summary>
    public class ESLoginLog
    {
        /// <summary>
        /// Plain property bag with no checks. A value here reaches the database only if fillObject_
        /// copies it into the table row.
        /// </summary>
        private string _LogId;
        public string LogId
        {
            get
            {
                return _LogId;
            }
            set
            {
                _LogId = value;
            }
        }

        private DateTime _OpTime;
        public DateTime OpTime
        {
            get
            {
                return _OpTime;
            }
            set
            {
                _OpTime = value;
            }
        }

        private int _UserId;
        public int UserId
        {
            get
            {
                return _UserId;
            }
            set
            {
                _UserId = value;
            }
        }

        private string _UserName;
        public string UserName
        {
            get
            {
                return _UserName;
            }
            set
            {
                _UserName = value;
            }
        }

        private string _UserLogin;
        public string UserLogin
        {
            get
            {
                return _UserLogin;
            }
            set
            {
                _UserLogin = value;
            }
        }

        private string _Computer;
        public string Computer
        {
            get
            {
                return _Computer;
            }
            set
            {
                _Computer = value;
            }
        }

        private string _Ip;
        public string Ip
        {
            get
            {
                return _Ip;
            }
            set
            {
                _Ip = value;
            }
        }

        /// <summary>
        /// State is copied as a raw integer. StateDesc and LoginTypeDesc are never set by Add or
        /// fillObject_.
        /// </summary>
        private int _State;
        public int State
        {
            get 
            { 
                return _State;
            }
            set
            {
                _State = value;
            }
        }

        private string _StateDesc;
        public string StateDesc
        {
            get
            {
                return _StateDesc;
            }
            set
            {
                _StateDesc = value;
            }
        }
                
        private string _ErrMsg;
        public string ErrMsg
        {
            get
            {
                return _ErrMsg;
            }
            set
            {
                _ErrMsg = value;
            }
        }

        /// <summary>
        /// Held as the enum here but written to the table as its integer value through the cast in
        /// fillObject_.
        /// </summary>
        private CESEnum_LoginType _LoginType;
        public CESEnum_LoginType LoginType
        {
            get
            {
                return _LoginType;
            }
            set
            {
                _LoginType = value;
            }
        }

        private string _LoginTypeDesc;
        public string LoginTypeDesc
        {
            get
            {
                return _LoginTypeDesc;
            }
            set
            {
                _LoginTypeDesc = value;
            }
        }
    }

    /// <summary>
    /// 筛选条件类
    /// </summary>
    public class CESType_FilterLoginLog
    {
        /// <summary>
        /// 开始日期
        /// </summary>
        public DateTime startDate = new DateTime(1900, 1, 1);

        /// <summary>
        /// 终止日期
        /// </summary>
        public DateTime endDate = new DateTime(1900, 1, 1);

        /// <summary>
        /// 关键字
        /// </summary>
        public string likeStr = "";

        /// <summary>
        /// 多个用户编号,","分割
        /// </summary>
        public string userIds = "";

        /// <summary>
        /// 部门编号列表
        /// </summary>
        public string deptIds = "";
    }

    /// <summary>
    /// 登录日志
    /// </summary>
    public class ESLoginLogRepo : BOSet
    {
        /// <summary>
        /// Calls Init_ so the main table and its fields are registered before any method looks up a
        /// field name.
        /// </summary>
        public ESLoginLogRepo()
        {
            Init_();
        }


        protected override void Init_()
        {
            // Binds the writable table ES_LoginLog and the view ES_v_LoginLog. GetAll queries the
            // view by name, so the columns it selects and filters, such as UserName and DeptId,
            // must exist there.
            SetMainTable("ES_LoginLog", "ES_v_LoginLog", GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", "", "");
            // LogId is tied to the same SysIdLogId numbering rule that Add uses to generate the id
            // before inserting.
            AddFldInMain("LogId", ESDataTypes.ESTypeString, "", "", 0, true, CESEnum_SysId.SysIdLogId);
            AddFldInMain("OpTime", ESDataTypes.ESTypeDBTimeStamp, GetDisplayName(Enum_DispName.ES_Log_OpTime), "", 0);
            AddFldInMain("UserId", ESDataTypes.ESTypeInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
            AddFldInMain("UserLogin", ESDataTypes.ESTypeString, GetDisplayName(Enum_DispName.ES_LoginLog_UserLogin), "", 50);
            AddFldInMain("Computer", ESDataTypes.ESTypeString, GetDisplayName(Enum_DispName.ES_Log_Computer), "", 50);
            AddFldInMain("Ip", ESDataTypes.ESTypeString, GetDisplayName(Enum_DispName.ES_Log_Ip), "", 100);
            AddFldInMain("LoginType", ESDataTypes.ESTypeInteger, "", "", 0);
            // LoginTypeDesc, StateDesc, DeptId and UserName are registered with a trailing true
            // and are not written by fillObject_. GetAll still selects or filters on them.
            AddFldInMain("LoginTypeDesc", ESDataTypes.ESTypeString, GetDisplayName(Enum_DispName.ES_Log_LoginTypeDesc), "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("State", ESDataTypes.ESTypeInteger, "", "", 0);
            AddFldInMain("StateDesc", ESDataTypes.ESTypeString, GetDisplayName(Enum_DispName.ES_LoginLog_StateDesc), "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("ErrMsg", ESDataTypes.ESTypeString, GetDisplayName(Enum_DispName.ES_LoginLog_ErrMsg), "", 500);

            // DeptId has to be registered so the deptIds condition in GetAll can refer to it.
            AddFldInMain("DeptId", ESDataTypes.ESTypeInteger, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("UserName", ESDataTypes.ESTypeString, GetDisplayName(Enum_DispName.ES_User_UserName), "", 500, false, CESEnum_SysId.none, true);
        }

        protected override void GetBO_()
        {
        }

        protected override void SetBO_()
        {
        }

        /// <summary>
        /// ClearValues runs first so values from an earlier call do not carry into this row. OpTime
        /// is stamped with the current time rather than read from the object.
        /// </summary>
        private void fillObject_(ESLoginLog aLogObj, int aRow = 0)
        {
            ClearValues();
            this.MainTable.SetFldValue("LogId", aLogObj.LogId);
            MainTable.SetFldValueCurrentTime("OpTime", aRow);
            this.MainTable.SetFldValue("UserId", aLogObj.UserId, aRow);
            this.MainTable.SetFldValue("UserLogin", aLogObj.UserLogin,aRow);
            this.MainTable.SetFldValue("Computer", aLogObj.Computer, aRow);
            this.MainTable.SetFldValue("Ip", aLogObj.Ip,aRow);
            this.MainTable.SetFldValue("LoginType", (int)aLogObj.LoginType, aRow);
            this.MainTable.SetFldValue("State", aLogObj.State, aRow);
            this.MainTable.SetFldValue("ErrMsg", aLogObj.ErrMsg, aRow);
        }

        /// <summary>
        /// 新增
        /// </summary>
        /// <param name="userId">用户id</param>
        /// <param name="userLogin">登录号</param>
        /// <param name="computer">电脑名</param>
        /// <param name="ip">ip</param>
        /// <param name="loginType">登录类型</param>
        /// <param name="state">是否成功</param>
        /// <returns></returns>
        public bool Add(int userId,string userLogin,string computer, string ip, CESEnum_LoginType loginType, int state,string errMsg="")
        {
            // Passed by ref to BeginTrans and CommitTrans, and then to EndTrans in finally. This
            // lets EndTrans see whether this call opened a transaction on every exit path,
            // including the early return after a failed insert and the exception path.
            bool bTransLocal = false;

            try
            {
                // 利用编号规则生成编号
                string vLogId = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdLogId);
                ESLoginLog oLogObj = new ESLoginLog();
                oLogObj.LogId = vLogId;
                oLogObj.UserId = userId;
                oLogObj.UserLogin = userLogin;
                oLogObj.Computer = computer;
                oLogObj.Ip = ip;
                oLogObj.LoginType = loginType;
                oLogObj.State = state;
                oLogObj.ErrMsg = errMsg;
                this.fillObject_(oLogObj);

                // The transaction begins only after the id is fetched and the row is filled, so it
                // spans just the insert and the commit.
                this.BeginTrans(ref bTransLocal);
                bool bSuccess = this.Add(false);
                if (!bSuccess)
                {
                    return false;
                }
                bSuccess = this.CommitTrans(ref bTransLocal);
                return bSuccess;
            }
            catch (Exception ex)
            {
                // Exceptions are stored with SetErr and turned into a false return, so callers
                // must check the result instead of catching.
                this.SetErr(ex);
                return false;
            }
            finally
            {
                this.EndTrans(bTransLocal);
            }
        }

        /// <summary>
        /// 获取数据
        /// </summary>
        /// <param name="filter">过滤条件</param>
        /// <param name="rowCount">返回记录数量</param>
        /// <param name="pageSize">pageSize</param>
        /// <param name="pageNo">pageNo</param>
        /// <param name="sortName">排序字段</param>
        /// <param name="sortType">排序顺序</param>
        /// <returns></returns>
        public IESRecordset GetAll(CESType_FilterLoginLog filter, ref int rowCount, int pageSize = 0, int pageNo = 0, string sortName = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone, bool useDisp=true)
        {
            // This empty recordset is replaced by whatever GetOnePage returns, which may be null.
            IESRecordset oRs = new IESRecordset();
            // These eight columns, in this order, form the select list; FldNames receives useDisp
            // as well.
            string vShowFldsTemp = "OpTime,UserName,UserLogin,LoginTypeDesc,Computer,Ip,StateDesc,ErrMsg";
            string vShowFlds = MainTable.FldNames(EnumFldPrefix.fldPrefixNone, true, false, false, false, vShowFldsTemp, useDisp);
            // A filter date equal to or before this sentinel counts as unset, which matches the
            // defaults in CESType_FilterLoginLog.
            DateTime vDateTimeTemp = new DateTime(1900, 1, 1);

            string vSqlTemp = "ES_v_LoginLog";

            string vWhere = "";

            // The ':' in the format pattern is replaced by this separator, so fixing it keeps
            // times as HH:mm:ss in the SQL text.
            System.Globalization.DateTimeFormatInfo dtFormat = new System.Globalization.DateTimeFormatInfo();
            dtFormat.TimeSeparator = ":";

            // There are three date cases. With start set and end on or after start, the end is
            // moved to the last millisecond of its day; because the format drops milliseconds, an
            // end at midnight becomes 23:59:59 of that day, so the whole day is included. With
            // start set and end unset or earlier, only a lower bound applies. With only end set,
            // the condition is OpTime before the next midnight, which again includes the whole end
            // day.
            if (filter.startDate > vDateTimeTemp)
            {
                if (filter.endDate >= filter.startDate)
                    Pubfunc.f_appItemToList("OpTime between '" + filter.startDate.ToString("yyyy-MM-dd HH:mm:ss", dtFormat) + "' and '" + filter.endDate.AddDays(1).AddMilliseconds(-1).ToString("yyyy-MM-dd HH:mm:ss", dtFormat) + "'"
                         , ref vWhere, " and ");
                else
                    Pubfunc.f_appItemToList("OpTime >= '" + filter.startDate.ToString("yyyy-MM-dd HH:mm:ss", dtFormat) + "'"
                        , ref vWhere, " and ");
            }
            else 
            {
                if(filter.endDate > vDateTimeTemp)
                Pubfunc.f_appItemToList("OpTime < '" + filter.endDate.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", dtFormat) + "'"
                     , ref vWhere, " and ");
            }

            // safeIdList_ reduces the list to integers before it goes into the IN clause.
            if (!string.IsNullOrEmpty(filter.userIds))
            {
                Pubfunc.f_appItemToList("UserId in (" + safeIdList_(filter.userIds) + ")", ref vWhere, " and ");
            }

            // The keyword may match any of seven text columns. Those alternatives are joined with
            // or, and the group is then ANDed to the other conditions.
            if (!string.IsNullOrEmpty(filter.likeStr))
            {
                string vTempWhere;
                vTempWhere = "";
                // 单引号在字面量中加倍,并作为 LIKE 的转义字符再加倍;花括号为 string.Format 加倍
                string vLikeStr = filter.likeStr.Replace("'", "''''").Replace("{", "{{").Replace("}", "}}");
                Pubfunc.f_appItemToList("UserName like {0}'%" + vLikeStr + "%' ESCAPE '''' ", ref vTempWhere, " or ");
                Pubfunc.f_appItemToList("UserLogin like {0}'%" + vLikeStr + "%' ESCAPE '''' ", ref vTempWhere, " or ");
                Pubfunc.f_appItemToList("LoginTypeDesc like {0}'%" + vLikeStr + "%' ESCAPE '''' ", ref vTempWhere, " or ");
                Pubfunc.f_appItemToList("Computer like {0}'%" + vLikeStr + "%' ESCAPE '''' ", ref vTempWhere, " or ");
                Pubfunc.f_appItemToList("Ip like {0}'%" + vLikeStr + "%' ESCAPE '''' ", ref vTempWhere, " or ");
                Pubfunc.f_appItemToList("StateDesc like {0}'%" + vLikeStr + "%' ESCAPE '''' ", ref vTempWhere, " or ");
                Pubfunc.f_appItemToList("ErrMsg like {0}'%" + vLikeStr + "%' ESCAPE '''' ", ref vTempWhere, " or ");
                // Fills each {0} placeholder: every literal gets an N prefix on SQL Server, which
                // marks a Unicode string there, and no prefix on other databases.
                vTempWhere = string.Format(vTempWhere, m_oDba.DBMSType != DBMSTypes.SqlServer ? "" : "N");
                // The existing conditions are parenthesized first so the or group cannot bind into
                // them. For example, "a and b" becomes "(a and b) and (x or y)".
                if (!string.IsNullOrEmpty(vWhere))
                {
                    vWhere = "(" + vWhere + ")";
                    vWhere += " and (" + vTempWhere + ")";
                }
                else
                {
                    vWhere = "(" + vTempWhere + ")";
                }
            }

            // Appended after the parenthesized block, so the department condition joins with and
            // at the top level.
            if (!string.IsNullOrEmpty(filter.deptIds))
            {
                Pubfunc.f_appItemToList("DeptId in (" + safeIdList_(filter.deptIds) + ")", ref vWhere, " and ");
            }

            // The default order is newest first by OpTime. It uses the display name when useDisp
            // is true and the field alias otherwise, matching how the select list was named.
            string vOrderBy = SqlHelper.AddSquareBrackets(MainTable.Flds["OpTime".ToLower()].FldNameDisp, m_oDba.DBMSType) + " desc";
            if (!useDisp)
            {
                vOrderBy = SqlHelper.AddSquareBrackets(MainTable.Flds["OpTime".ToLower()].FldAlias, m_oDba.DBMSType) + " desc";
            }

            // sortName is looked up lowercased among the registered fields, and an unknown name
            // keeps the OpTime default. Any sortType other than eOrderByDesc gives ascending
            // order.
            if (!string.IsNullOrEmpty(sortName) && MainTable.Flds.ContainsKey(sortName.ToLower()))
            {
                vOrderBy = SqlHelper.AddSquareBrackets(MainTable.Flds[sortName.ToLower()].FldNameDisp, m_oDba.DBMSType);
                if (!useDisp)
                {
                    vOrderBy = SqlHelper.AddSquareBrackets(MainTable.Flds[sortName.ToLower()].FldAlias, m_oDba.DBMSType);
                }
                if (sortType == CESEnum_OrdType.eOrderByDesc)
                    vOrderBy += " desc";
            }

            int vRecordCount = 0;
            // pageNo and rowCount are passed by ref, so the caller's rowCount receives the count
            // that GetOnePage reports.
            oRs = SqlHelper.GetOnePage(m_oDba, pageSize, ref pageNo, ref vRecordCount, ref rowCount, vShowFlds, vSqlTemp, vWhere, vOrderBy, null, st.dbMajorVersion, false, false);
            // A null result records the connection's error description, but the null is still
            // returned to the caller.
            if (oRs == null)
            {
                this.SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
            }
            return oRs;
        }

        /// <summary>
        /// 只保留整数编号,防止拼接SQL
        /// </summary>
        private static string safeIdList_(string ids)
        {
            // Splits on commas and spaces and keeps only entries that int.TryParse accepts,
            // rewriting each from its parsed value. For example, "3, x,12" gives "3,12" and "007"
            // becomes "7".
            List<string> vIds = new List<string>();
            foreach (string vItem in ids.Split(new char[] { ',', ' ' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int vId;
                if (int.TryParse(vItem.Trim(), out vId))
                    vIds.Add(vId.ToString());
            }
            // With no valid id it returns NULL, so the clause becomes "in (NULL)" and matches no
            // row rather than leaving an empty list.
            return vIds.Count > 0 ? string.Join(",", vIds.ToArray()) : "NULL";
        }


        public bool ClearLog()
        {
            // Earlier values and filters are cleared so the delete is driven only by the LogId
            // filter set next.
            this.ClearValuesAndFilter();
            MainTable.SetFilter("LogId", "", "<>", null, false);

            bool bSuccess = Delete(true, true, true);
            if (bSuccess)
            {
                // The clearing is recorded as a user operation only after the delete succeeds.
                DBHelper.LogAction(st, ResourceExternal.LoadResString("R26705", "清除登录日志"), ResourceExternal.LoadResString("R26705", "清除登录日志"), "", "", "", CESEnum_LogType.UserOperation);
            }
            return bSuccess;
        }

        public bool SaveLog(string vBakFile)
        {
            // Clears values and filters so GetRs reads the table unfiltered.
            this.ClearValuesAndFilter();
            IESRecordset oRs=null;
            try
            {
                oRs = MainTable.GetRs();
                if (oRs == null)
                    ThrowError(MainTable.ErrInfo);

                StreamWriter oSW = new StreamWriter(vBakFile,  false, Encoding.UTF8);
                // The header columns follow the same order as the fields written for each row
                // below, each followed by a tab.
                StringBuilder vCols = new StringBuilder();
                vCols.Append(GetDisplayName(Enum_DispName.ES_Log_OpTime) + "\t");
                vCols.Append(GetDisplayName(Enum_DispName.ES_User_UserName) + "\t");
                vCols.Append(GetDisplayName(Enum_DispName.ES_LoginLog_UserLogin) + "\t");
                vCols.Append(GetDisplayName(Enum_DispName.ES_Log_LoginTypeDesc) + "\t");
                vCols.Append(GetDisplayName(Enum_DispName.ES_Log_Computer) + "\t");
                vCols.Append(GetDisplayName(Enum_DispName.ES_Log_Ip) + "\t");
                vCols.Append(GetDisplayName(Enum_DispName.ES_LoginLog_StateDesc) + "\t");
                vCols.Append(GetDisplayName(Enum_DispName.ES_LoginLog_ErrMsg) + "\t");

                oSW.WriteLine(vCols.ToString());
                string vLine = "";
                while (!oRs.eof)
                {
                    // OpTime is read as a raw value and formatted with ToString, giving an empty
                    // cell when it is null. The other columns go through get_fieldsText with an
                    // empty default.
                    vLine = oRs.get_fields("OpTime") == null ? "" : oRs.get_fields("OpTime").ToString();
                    vLine += "\t";
                    vLine += oRs.get_fieldsText("UserName", "");
                    vLine += "\t";
                    vLine += oRs.get_fieldsText("UserLogin", "");
                    vLine += "\t";
                    vLine += oRs.get_fieldsText("LoginTypeDesc", "");
                    vLine += "\t";
                    vLine += oRs.get_fieldsText("Computer", "");
                    vLine += "\t";
                    vLine += oRs.get_fieldsText("Ip", "");
                    vLine += "\t";
                    vLine += oRs.get_fieldsText("StateDesc", "");
                    vLine += "\t";
                    vLine += oRs.get_fieldsText("ErrMsg", "");

                    oSW.WriteLine(vLine);

                    // MoveNext must run on each pass because eof is the only exit from the loop.
                    oRs.MoveNext();
                }
                oSW.Close();
                return true;
            }
            catch (Exception e)
            {
                // Any exception becomes error 53702 with its message as the argument, and finally
                // disposes the recordset whether or not writing finished.
                this.SetErr(53702, new string[] { e.Message});
                return false;
            }
            finally
            {
                if (oRs != null)
                    oRs.Dispose();
            }
        }

        public bool SaveSearchLogResult(CESType_FilterLoginLog filter, string fileName)
        {

            // FileMode.Create truncates an existing file, and FileShare.None keeps others from
            // opening it during the write. Because this open happens before the try, a failure
            // here is thrown to the caller rather than reported through SetErr.
            FileStream fs = File.Open(fileName, FileMode.Create, FileAccess.Write, FileShare.None);

            StreamWriter sw = new StreamWriter(fs);

            try
            {
                int rowCount = 0;
                int i = 0;
                int j = 0;

                StringBuilder sb = new StringBuilder();
                // Requests all rows with no explicit sort, so GetAll orders them newest first by
                // OpTime. Column names come from the recordset, which uses display names because
                // useDisp defaults to true.
                IESRecordset rs = GetAll(filter, ref rowCount, 0, 0, "", CESEnum_OrdType.eOrderByNone);
                //写表头
                for (i = 0; i < rs.fieldCount; i++)
                {
                    sb.Append(rs.get_fieldName(i) + "\t");
                }

                sw.WriteLine(sb.ToString());

                //写资料
                for (i = 0; i < rowCount; i++)
                {
                    // The row loop runs rowCount times, as reported by GetAll, rather than testing
                    // eof, and sb is reset for each row.
                    sb.Length = 0;
                    for (j = 0; j < rs.fieldCount; j++)
                    {
                        // Every column is written, so the data stays in line with the header.
                        if (rs.get_fieldType(j) == ESDataTypes.ESTypeString)
                        {
                            sb.Append(rs.get_fieldsText(j, "") + "\t");
                        }
                        else if(rs.get_fieldType(j)==ESDataTypes.ESTypeDBTimeStamp)
                        {
                            // Timestamps are written with ToString of the raw value, while strings
                            // and all other types use get_fieldsText.
                            sb.Append(rs.get_fields(j).ToString() + "\t");
                        }
                        else
                        {
                            sb.Append(rs.get_fieldsText(j, "") + "\t");
                        }
                    }
                    sw.WriteLine(sb.ToString());
                    rs.MoveNext();
                }
                sw.Flush();
                return true;
            }
            catch (Exception ex)
            {
                // Any exception, including one raised when GetAll returned a null recordset, is
                // stored as a custom error message and yields false.
                SetErr(ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                // The writer and the stream are closed and disposed here on every path; the data
                // was already flushed inside the try.
                sw.Close();
                fs.Close();

                sw.Dispose();
                fs.Dispose();
            }
        }
    }
}
