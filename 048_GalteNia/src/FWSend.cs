using CLDBCommon;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Text;

public static class FWSend
{
    /// <summary>
    /// Returns "" when the query finds no rows. Otherwise it returns a log made of a timestamp, a
    /// label, the wis input and the service reply, followed by the url and the posted JSON. The
    /// POST happens even when every row is skipped, and then the body is {"msgs":[ ] }.
    /// </summary>
    public static string TodoWis(string db, IDBAccessor dba, Dictionary<int, string> users, string FWSyscode,string FWUrl,string wis)
    {
        string url = null;
        IESRecordset rs = null;
        string formatdate = null;
        System.Globalization.DateTimeFormatInfo mi = null;
        string user = "";
        string sender = "";
        try
        {
            if (FWUrl.EndsWith("/") == false) url = FWUrl;
            else
                url = FWUrl.Substring(0, FWUrl.Length - 1);
            string sql = "";
            sql += "select distinct jsmc, psmc, zsr, yhid, sj, jzsj, szkh, lcid, lclc, blnr from @.gx_cldb..t_qynb (rowlock,nolock)";
            sql += " where lclc in ({0})";
            // Turns the list into SQL string literals, so a,b becomes 'a','b'. Quotes are doubled
            // first, so O'x becomes 'O''x'. Spaces next to commas stay inside the literals.
            sql = string.Format(sql, "'" + wis.Replace("'", "''").Replace(",", "','") + "'");
            rs = dba.ExecQuery(sql);
            if (!rs.eof)
            {
                // The url is only extended when rows exist; with no rows nothing is posted.
                url += "/api/v1/Terminal/CommitBacklog";
                // {0} takes the user name and {1} the lclc value. For example, user "li", db "d1"
                // and lclc "W1" give wis.aspx?user=li&db=d1&lclc=W1.
                formatdate = "wis.aspx?user={0}&db=" + db + "&lclc={1}";
                // Fixes the separator that ":" in the "HH:mm:ss" pattern stands for, so ctime and
                // etime do not depend on the current culture.
                mi = new System.Globalization.DateTimeFormatInfo();
                mi.TimeSeparator = ":";
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                int i = 0;

                sb.Append(" {\"msgs\":[");
                // The using block disposes the recordset after the loop, including when an
                // exception is thrown inside it.
                using (IESRecordset ndr = rs)
                {
                    while (!ndr.eof)
                    {
                        // Rows whose yhid is not a key in users are skipped before anything is
                        // appended, and i is not incremented, so the comma logic stays correct. A
                        // missing yhid reads as 0.
                        if (!users.ContainsKey(ndr.get_fieldsInt("yhid", 0)))
                        {
                            ndr.MoveNext();
                            continue;
                        }
                        // The sender falls back to "" when zsr is not a key in users.
                        if (users.ContainsKey(ndr.get_fieldsInt("zsr", 0)))
                            sender = users[ndr.get_fieldsInt("zsr", 0)];
                        else
                            sender = "";
                        // i counts the entries already written, so a comma goes before every entry
                        // except the first.
                        if (i != 0) sb.Append(",");
                        sb.Append(" {");
                        sb.Append(" \"msgType\": \"todoItem\"");
                        sb.Append(" ,\"appid\": \"" + FWSyscode + "\"");
                        sb.Append(" ,\"bizid\": \"" + ndr.get_fieldsText("blnr", "") + "\"");
                        // title, msg and remark go through JsonConvert.SerializeObject, which
                        // emits a quoted and escaped JSON string. The other fields are
                        // concatenated between literal quotes.
                        sb.Append(" ,\"title\": " + JsonConvert.SerializeObject(ndr.get_fieldsText("jsmc", "")));
                        sb.Append(" ,\"msg\": " + JsonConvert.SerializeObject(ndr.get_fieldsText("psmc", "")));
                        sb.Append(" ,\"remark\": " + JsonConvert.SerializeObject(ndr.get_fieldsText("szkh", "")));
                        sb.Append(" ,\"linkUrl\": \"" + string.Format(formatdate, users[ndr.get_fieldsInt("yhid", 0)], ndr.get_fieldsText("lclc", "")) + "\"");
                        sb.Append(" ,\"isleader\": \"0\"");
                        sb.Append(" ,\"sender\": \"" + sender + "\"");
                        // A missing sj yields default(DateTime), written as "0001-01-01 00:00:00".
                        sb.Append(" ,\"ctime\":\"" + ndr.get_fieldsDate("sj", default(DateTime)).ToString("yyyy-MM-dd HH:mm:ss", mi) + "\"");
                        sb.Append(" ,\"user\": \"" + users[ndr.get_fieldsInt("yhid", 0)] + "\"");
                        sb.Append(" ,\"etime\":\"" + ndr.get_fieldsDate("jzsj", default(DateTime)).ToString("yyyy-MM-dd HH:mm:ss", mi) + "\"");
                        sb.Append(" ,\"atts\": [");
                        sb.Append(" ]");
                        sb.Append(" ,\"lcid\": \"" + ndr.get_fieldsInt("lcid", 0).ToString() + "\"");
                        // stime is the current local time, formatted without mi and so with the
                        // current culture's separator.
                        sb.Append(" ,\"stime\":\"" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "\"");
                        // The id is lclc lowercased with every space removed: "WIS 001" becomes
                        // "wis001".
                        sb.Append(" ,\"id\": \"" + ndr.get_fieldsText("lclc", "").ToLower().Replace(" ", "") + "\"");

                        sb.Append(" }");
                        i++;

                        ndr.MoveNext();
                    }
                }

                sb.Append(" ]");
                sb.Append(" }");
                // All rows go in a single POST, and the reply text is kept for the log.
                string re = Call(url, sb.ToString(), "post");
                string[] ss = new string[5];

                ss[0] = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                ss[1] = " 待办 ";
                ss[2] = wis;
                ss[3] = ":";
                ss[4] = re;
                re = string.Concat(ss);
                string[] log = new string[6];
                log[0] = re;
                log[1] = "\r\nurl:";
                log[2] = url;
                log[3] = "\r\njson:";
                log[4] = sb.ToString();
                log[5] = "\r\n";
                user = string.Concat(log);
            }

        }
        catch (Exception e)
        {
            // Any failure, including one from Call, is rethrown with only the inner message
            // appended; the original exception is not attached.
            throw new Exception("FW提交待办失败:" + e.Message);
        }
        return user;
    }

    public static string DoneWis(string db, IDBAccessor dba, Dictionary<int, string> users, string FWSyscode, string FWUrl,string wis)
    {
        string url = null;
        IESRecordset rs = null;
        string formatdate = null;
        System.Globalization.DateTimeFormatInfo mi = null;
        string user = "";
        string sender = "";
        try
        {
            if (FWUrl.EndsWith("/") == false) url = FWUrl;
            else
            {
                url = FWUrl.Substring(0, FWUrl.Length - 1);
            }

            url += "/api/v1/Terminal/CommitBacklog";
            string sql = "";
            sql += "select distinct a.jsmc,a.psmc,a.zsr,a.yhid,a.sj, a.jzsj, szkh, lcid, a.lclc, blnr ";
            sql += " from @.gx_cldb..t_qynb a with (rowlock,nolock)";
            sql += "  where lclc in ({0})";
            sql = string.Format(sql, "'" + wis.Replace("'", "''").Replace(",", "','") + "'");
            rs = dba.ExecQuery(sql);
            if (!rs.eof)
            {
                formatdate = "wis.aspx?user={0}&db=" + db + "&lclc={1}";
                mi = new System.Globalization.DateTimeFormatInfo();
                mi.TimeSeparator = ":";
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                int i = 0;
                sb.Append(" {\"msgs\":[");
                using (IESRecordset ndr = rs)
                {
                    while (!ndr.eof)
                    {
                        if (!users.ContainsKey(ndr.get_fieldsInt("yhid", 0)))
                        {
                            ndr.MoveNext();
                            continue;
                        }
                        if (users.ContainsKey(ndr.get_fieldsInt("zsr", 0)))
                            sender = users[ndr.get_fieldsInt("zsr", 0)];
                        else
                            sender = "";
                        if (i > 0) sb.Append(",");
                        sb.Append(" { \"msgType\": \"todoItem\"");
                        sb.Append(" ,\"appid\":\"" + FWSyscode + "\"");
                        sb.Append(" ,\"bizid\": \"" + ndr.get_fieldsText("blnr", "") + "\"");
                        sb.Append(" ,\"title\": " + JsonConvert.SerializeObject(ndr.get_fieldsText("jsmc", "")));
                        sb.Append(" ,\"msg\": " + JsonConvert.SerializeObject(ndr.get_fieldsText("psmc", "")));
                        sb.Append(" ,\"remark\": " + JsonConvert.SerializeObject(ndr.get_fieldsText("szkh", "")));
                        sb.Append(" ,\"linkUrl\": \"" + string.Format(formatdate, users[ndr.get_fieldsInt("yhid", 0)], ndr.get_fieldsText("lclc", "")) + "\"");
                        sb.Append(" ,\"isleader\": \"1\"");
                        sb.Append(" ,\"sender\": \"" + sender + "\"");
                        sb.Append(" ,\"ctime\":\"" + ndr.get_fieldsDate("sj", default(DateTime)).ToString("yyyy-MM-dd HH:mm:ss", mi) + "\"");
                        // Because of the earlier skip, any yhid other than 0 reaching this line is
                        // a key in users, so the lookup succeeds.
                        sb.Append(" ,\"user\": \"" + (ndr.get_fieldsInt("yhid", 0) == 0 ? ""  : users[ndr.get_fieldsInt("yhid", 0)])+ "\"");
                        sb.Append(" ,\"etime\":\"" + ndr.get_fieldsDate("jzsj", default(DateTime)).ToString("yyyy-MM-dd HH:mm:ss", mi) + "\"");
                        sb.Append(" ,\"atts\": [ ]");
                        sb.Append(" ,\"lcid\": \"\"");
                        sb.Append(" ,\"stime\":\"" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "\"");
                        sb.Append(" ,\"id\": \"" + ndr.get_fieldsText("lclc", "").ToLower().Replace(" ", "") + "\"");
                        sb.Append(" }");
                        i++;

                        ndr.MoveNext();
                    }
                }

                sb.Append(" ]");
                sb.Append(" }");
                string re = Call(url, sb.ToString(), "post");
                string[] ss = new string[5];
                ss[0] = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                ss[1] = " 已办 ";
                ss[2] = wis;
                ss[3] = ":";
                ss[4] = re;
                re = string.Concat(ss);
                string[] log = new string[6];
                log[0] = re;
                log[1] = "\r\nurl:";
                log[2] = url;
                log[3] = "\r\njson:";
                log[4] = sb.ToString();
                log[5] = "\r\n";
                user = string.Concat(log);
            }

        }
        catch (Exception e)
        {
            throw new Exception("FW已办入库失败:" + e.Message);
        }
        return user;
    }
    /// <summary>
    /// Sends one delete request per comma-separated id and returns the accumulated log text in
    /// wiscode. The ids are sent exactly as given, without trimming or lowercasing.
    /// </summary>
    public static string DeleteWis(string FWSyscode, string FWUrl, string wis)
    {
        string url = null;

        string wisid = null;
        string[] wiss = null;
        string wiscode = "";
        try
        {
            if (FWUrl.EndsWith("/") == false) url = FWUrl;
            else
            {
                url = FWUrl.Substring(0, FWUrl.Length - 1);
            }
            url += "/api/v1/Terminal/DeleteBacklogBySyscode";
            wiscode = "";
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            wisid = wis;
            // "a,b" produces two requests. An empty wis still splits into one empty element, so
            // one request is sent.
            wiss = wisid.Split(',');
            for (int i = 0; i < wiss.Length;i++)
            {
                wis = wiss[i];
                // The builder is cleared on each pass so every body, and the log built from it,
                // holds only the current id.
                sb.Clear();
                sb.Append(" {");
                sb.Append(" \"msgType\": \"todoItem\"");
                sb.Append(" ,\"appid\":\"" + FWSyscode + "\"");
                sb.Append(" ,\"id\":\"" + wis + "\"");
                sb.Append(" }");
                string re = Call(url, sb.ToString(), "post");
                string[] ss = new string[5];
                ss[0] = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                ss[1] = " 删除待办 ";
                ss[2] = wis;
                ss[3] = ":";
                ss[4] = re;
                re = string.Concat(ss);
                string[] log = new string[6];
                log[0] = re;
                log[1] = "\r\nurl:";
                log[2] = url;
                log[3] = "\r\njson:";
                log[4] = sb.ToString();
                log[5] = "\r\n";
                re = string.Concat(log);
                // wiscode is passed by reference with a "\r\n" separator, and its final value is
                // what the method returns.
                Pubfunc.f_appItemToList(re, ref wiscode, "\r\n", true);
            }
        }
        catch (Exception e)
        {
            // A failure ends the loop, so ids after the failing one are not posted and only the
            // exception leaves the method.
            throw new Exception("FW删除待办失败:" + e.Message);
        }
        return wiscode;
    }
    /// <summary>
    /// Sends json to url with an Authorization header through ESHttpHelper.Call and returns the
    /// reply text unchanged.
    /// </summary>
    private static string Call(string url, string json, string type = "post" )
    {
        string re = null;
        try
        {
            Dictionary<string, string> headTicket = new Dictionary<string, string>();
            headTicket.Add("Authorization", "Basic <BASE64_CREDENTIALS>");
            re = ESHttpHelper.Call(url, "", json, headTicket, type, true);
        }
        catch (Exception e)
        {
            // When this is raised inside the other methods, it is wrapped again, so the final
            // message carries both prefixes.
            throw new Exception("FW服务推送失败:" + e.Message);
        }
        return re;
    }
}
