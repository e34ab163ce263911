using System;
using System.Collections.Generic;
using System.Text;

using CLDBCommon;
using Newtonsoft.Json;

public static class FWSend
{
    public static string TodoWis(string db, IDBAccessor dba, Dictionary<int, string> users, string FWSyscode, string FWUrl, string wis)
    {
        try
        {
            string realUrl = FWUrl.EndsWith("/") ? FWUrl.Substring(0, FWUrl.Length - 1) : FWUrl;
            realUrl = realUrl + "/rest/ofs/batchReceiveRequestInfoByJson";

            string sql = "select wi.wiId,wi.wiDesc,wt.tName,wi.CreBy,wi.CreDate,todo.userId,todo.HaveRead,t.RtName";
            sql += " from ES_WorkItem wi, ES_WfTask wt, ES_Witodo todo, ES_Tmp t";
            sql += " where wi.tId = wt.tId and wi.wiId = todo.wiId and wt.tType in (0,1) and wi.wiId in ({0})";
            sql += " and t.RtId = wt.RtId";
            // Turns the id list into a quoted SQL list with embedded quotes doubled: "WI1,WI2"
            // becomes 'WI1','WI2'.
            sql = string.Format(sql, "'" + wis.Replace("'", "''").Replace(",", "','") + "'");
            var rst = dba.ExecQuery(sql);
            // If no rows match, the method returns an empty string without calling the service.
            if (rst.eof) { return ""; }

            string pcurl = FWUrl + "/external?Login={0}&DB=" + db + "&op=doWi&wiId={1}";
            // A new DateTimeFormatInfo is culture-independent, and ':' is set as its time
            // separator, so the ':' in "HH:mm:ss" always comes out as a colon.
            var informationOfDate = new System.Globalization.DateTimeFormatInfo();
            informationOfDate.TimeSeparator = ":";
            string creator = "";

            StringBuilder param = new StringBuilder();
            using (rst)
            {
                int i = 0;
                param.Append("[");
                while (!rst.eof)
                {
                    // Rows whose to-do user is not in the users map are skipped, so that user gets
                    // no entry. If every row is skipped, "[]" is still posted.
                    if (!users.ContainsKey(rst.get_fieldsInt("userId"))) { rst.MoveNext(); continue; }

                    if (!users.ContainsKey(rst.get_fieldsInt("CreBy"))) { creator = ""; }
                    else { creator = users[rst.get_fieldsInt("CreBy")]; }

                    // i counts only the objects actually written, so commas go between entries and
                    // never before the first one.
                    if (i != 0) { param.Append(","); }
                    param.Append("{");
                    param.Append("\"syscode\":\"" + FWSyscode + "\",");
                    param.Append("\"flowid\":\"" + rst.get_fieldsText("wiId") + "\",");
                    // Free-text columns go through JsonConvert.SerializeObject, which quotes and
                    // escapes them; the other values are concatenated into quotes as they are.
                    param.Append("\"requestname\":" + JsonConvert.SerializeObject(rst.get_fieldsText("wiDesc")) + ",");
                    param.Append("\"workflowname\":" + JsonConvert.SerializeObject(rst.get_fieldsText("RtName")) + ",");
                    param.Append("\"nodename\":" + JsonConvert.SerializeObject(rst.get_fieldsText("tName")) + ",");
                    param.Append("\"pcurl\":\"" + string.Format(pcurl, users[rst.get_fieldsInt("userId")], rst.get_fieldsText("wiId")) + "\",");
                    param.Append("\"appurl\":\"" + "APP地址" + "\",");
                    param.Append("\"creator\":\"" + creator + "\",");
                    param.Append("\"createdatetime\":\"" + rst.get_fieldsDate("CreDate").ToString("yyyy-MM-dd HH:mm:ss", informationOfDate) + "\",");
                    param.Append("\"receiver\":\"" + users[rst.get_fieldsInt("userId")] + "\",");
                    param.Append("\"receivedatetime\":\"" + rst.get_fieldsDate("CreDate").ToString("yyyy-MM-dd HH:mm:ss", informationOfDate) + "\",");
                    param.Append("\"isremark\":\"" + "0" + "\",");
                    param.Append("\"viewtype\":\"" + rst.get_fieldsInt("HaveRead").ToString() + "\",");
                    param.Append("\"receivets\":\"" + DateTime.Now.ToString("yyyyMMddHHmmss") + "\",");
                    // Lower-cases the id and replaces "wi" with "ES": "WI123" becomes "wi123" and
                    // then "ES123".
                    param.Append("\"workflownumber\":\"" + rst.get_fieldsText("wiId").ToLower().Replace("wi", "ES") + "\"");
                    param.Append("}");

                    i++;
                    rst.MoveNext();
                }
                param.Append("]");
            }

            string rtn = Call(realUrl, param.ToString());
            // The return value is a log line built from the time, a fixed label, the id list, the
            // reply, the URL and the full body.
            rtn = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " 待办任务," + wis + ":" + rtn;
            rtn = rtn + "(url:" + realUrl + ",param:" + param.ToString() + ")";
            return rtn;
        }
        catch (Exception ex) { throw new Exception("FW.TodoWis error:" + ex.Message); }
    }

    public static string DoneWis(string db, IDBAccessor dba, Dictionary<int, string> users, string FWSyscode, string FWUrl, string wis)
    {
        try
        {
            string realUrl = FWUrl.EndsWith("/") ? FWUrl.Substring(0, FWUrl.Length - 1) : FWUrl;
            realUrl = realUrl + "/rest/ofs/batchReceiveRequestInfoByJson";

            string sql = "select wi.wiId,wi.wiDesc,wt.tName,wi.CreBy,wi.CreDate,wi.ComBy,wi.ComDate,t.RtName";
            sql += " from ES_WorkItem wi, ES_WfTask wt, ES_Tmp t";
            sql += " where wi.tId = wt.tId and wt.tType in (0,1) and wi.wiId in ({0})";
            sql += " and t.RtId = wt.RtId";
            sql = string.Format(sql, "'" + wis.Replace("'", "''").Replace(",", "','") + "'");
            var rst = dba.ExecQuery(sql);
            if (rst.eof) { return ""; }

            string pcurl = FWUrl + "/external?Login={0}&DB=" + db + "&op=readWi&wiId={1}";
            var informationOfDate = new System.Globalization.DateTimeFormatInfo();
            informationOfDate.TimeSeparator = ":";
            string creator = "";

            StringBuilder param = new StringBuilder();
            using (rst)
            {
                int i = 0;
                param.Append("[");
                while (!rst.eof)
                {
                    if (!users.ContainsKey(rst.get_fieldsInt("ComBy"))) { rst.MoveNext(); continue; }

                    if (!users.ContainsKey(rst.get_fieldsInt("CreBy"))) { creator = ""; }
                    else { creator = users[rst.get_fieldsInt("CreBy")]; }

                    if (i != 0) { param.Append(","); }
                    param.Append("{");
                    param.Append("\"syscode\":\"" + FWSyscode + "\",");
                    param.Append("\"flowid\":\"" + rst.get_fieldsText("wiId") + "\",");
                    param.Append("\"requestname\":" + JsonConvert.SerializeObject(rst.get_fieldsText("wiDesc")) + ",");
                    param.Append("\"workflowname\":" + JsonConvert.SerializeObject(rst.get_fieldsText("RtName")) + ",");
                    param.Append("\"nodename\":" + JsonConvert.SerializeObject(rst.get_fieldsText("tName")) + ",");
                    param.Append("\"pcurl\":\"" + string.Format(pcurl, users[rst.get_fieldsInt("ComBy")], rst.get_fieldsText("wiId")) + "\",");
                    param.Append("\"appurl\":\"" + "APP地址" + "\",");
                    param.Append("\"creator\":\"" + creator + "\",");
                    param.Append("\"createdatetime\":\"" + rst.get_fieldsDate("CreDate").ToString("yyyy-MM-dd HH:mm:ss", informationOfDate) + "\",");
                    param.Append("\"receiver\":\"" + (rst.get_fieldsInt("ComBy") == 0 ? "" : users[rst.get_fieldsInt("ComBy")]) + "\",");
                    param.Append("\"receivedatetime\":\"" + rst.get_fieldsDate("ComDate").ToString("yyyy-MM-dd HH:mm:ss", informationOfDate) + "\",");
                    param.Append("\"isremark\":\"" + "2" + "\",");
                    param.Append("\"viewtype\":\"" + "1" + "\",");
                    param.Append("\"receivets\":\"" + DateTime.Now.ToString("yyyyMMddHHmmss") + "\",");
                    param.Append("\"workflownumber\":\"" + rst.get_fieldsText("wiId").ToLower().Replace("wi", "ES") + "\"");
                    param.Append("}");

                    i++;
                    rst.MoveNext();
                }
                param.Append("]");
            }

            string rtn = Call(realUrl, param.ToString());
            rtn = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " 已办任务," + wis + ":" + rtn;
            rtn = rtn + "(url:" + realUrl + ",param:" + param.ToString() + ")";
            return rtn;
        }
        catch (Exception ex) { throw new Exception("FW.DoneWis error:" + ex.Message); }
    }

    /// <summary>
    /// Sends one request per comma-separated id, each with a body holding only syscode and flowid,
    /// and joins the per-id log lines with "|".
    /// </summary>
    public static string DeleteWis(string FWSyscode, string FWUrl, string wis)
    {
        try
        {
            string realUrl = FWUrl.EndsWith("/") ? FWUrl.Substring(0, FWUrl.Length - 1) : FWUrl;
            realUrl = realUrl + "/rest/ofs/deleteRequestInfoByJson";

            string rtn = "", msg = "";
            StringBuilder param = new StringBuilder();
            foreach (string wi in wis.Split(','))
            {
                // The builder is cleared on each pass so that every request carries only the
                // current id.
                param.Clear();
                param.Append("{");
                param.Append("\"syscode\":\"" + FWSyscode + "\",");
                param.Append("\"flowid\":\"" + wi + "\"");
                param.Append("}");

                msg = Call(realUrl, param.ToString(), "POST");
                msg = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " 删除任务," + wi + ":" + msg;
                msg = msg + "(url:" + realUrl + ",param:" + param.ToString() + ")";
                Pubfunc.f_appItemToList(msg, ref rtn, "|", true);
            }

            return rtn;
        }
        catch (Exception ex) { throw new Exception("FW.DeleteWis error:" + ex.Message); }
    }

    /// <summary>
    /// Every request is sent with a JSON content-type header through ESHttpHelper.Call; any
    /// exception is rethrown keeping only its message.
    /// </summary>
    private static string Call(string url, string jsonPara, string method = "post")
    {
        try
        {
            var headers = new Dictionary<string, string>();
            headers.Add("content-type", "application/json");
            return ESHttpHelper.Call(url, "", jsonPara, headers, method, true);
        } catch (Exception ex) { throw new Exception("FW.Call error:" + ex.Message); }
    }
}
