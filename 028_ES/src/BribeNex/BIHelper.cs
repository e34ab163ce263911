#region 程序说明
// ==================================================================================
//
// BI 相关的逻辑函数
//
// ==================================================================================
#endregion

using System;
using System.Data.Odbc;
using System.Collections.Generic;

namespace BribeNex
{
    /// <summary>
	/// BI 平台的函数
	/// </summary>
	public static class BIHelper
	{
        /// <summary>
        /// 返回报表中心所有可以发布的表格列表
        /// </summary>
        /// <param name="st"></param> 连接参数
        /// <returns></returns> ID1|ID2|ID3
        public static string GetDashBoardIdList(CESTypeConnState st)
        {
            CLDBCommon.IESRecordset rs = null;
            CLDBCommon.IDBAccessor dba = DBHelper.CreateDba(st);

            List<string> idList = new List<string>();
            try
            {
                // Only dashboards whose Status equals the normal enum value and whose
                // OnlinePublish equals ESConst_Constant.i1 are selected; both values are
                // concatenated into the SQL text.
                rs = dba.ExecQuery("select ObjId from ES_BIDashBoard where Status=" + ((int)CESEnum_BIConfigStatus.normal).ToString() + " and OnlinePublish = " + ESConst_Constant.i1, null);
                if (rs != null && rs.rowCount > 0)
                {
                    while (!rs.eof)
                    {
                        idList.Add(rs.get_fieldsInt("ObjId").ToString());
                        rs.MoveNext();
                    }
                    // The IDs are wrapped in leading and trailing bars, so IDs 3 and 7 give
                    // "|3|7|", and a search for "|3|" cannot match 13 or 31.
                    return "|" + string.Join("|", idList.ToArray()) + "|";
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // The recordset is declared before the try so that this block can close it whether
                // the query returned rows, returned none or threw.
                if (rs != null)
                {
                    rs.Close();
                }
            }
            // Reached when the recordset is null or has no rows, so an empty result gives null
            // rather than an empty string.
            return null;
        }
        /// <summary>
        /// 返回报表中心所有可以发布的表格列表
        /// </summary>
        /// <param name="st"></param> 连接参数
        /// <returns></returns> dic<ID1, someTitle1>
        public static Dictionary<int, string> GetDashBoardList(CESTypeConnState st)
        {
            CLDBCommon.IESRecordset rs = null;
            CLDBCommon.IDBAccessor dba = DBHelper.CreateDba(st);

            Dictionary<int, string> dic = new Dictionary<int, string>();
            try
            {
                rs = dba.ExecQuery("select ObjId, BoardName from ES_BIDashBoard where Status=" + ((int)CESEnum_BIConfigStatus.normal).ToString() + " and OnlinePublish = " + ESConst_Constant.i1, null);
                if (rs != null && rs.rowCount > 0)
                {
                    while (!rs.eof)
                    {
                        // ObjId is the key, so a repeated ObjId in the result makes Dictionary.Add
                        // throw; the exception is rethrown after the recordset is closed.
                        dic.Add(rs.get_fieldsInt("ObjId"), rs.get_fieldsText("BoardName"));
                        rs.MoveNext();
                    }
                }
                // With no rows the empty dictionary is returned, unlike GetDashBoardIdList, which
                // returns null.
                return dic;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (rs != null)
                {
                    rs.Close();
                }
            }
        }
    }
}
