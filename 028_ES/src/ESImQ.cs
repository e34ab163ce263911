/*
 * Stores instant messages in the ES_ImQ table and its backup table ES_ImQ_bak, and reads, exports,
 * deletes and re-queues them. Init_ runs from the constructor and declares both tables' fields
 * before Connect or any query. Push inserts one message and may insert a second copy aimed at an
 * app. Callers pick a table through a state value: 0 means ES_ImQ, any other value means
 * ES_ImQ_bak. Filters and field values are held on the object between calls, so each public method
 * clears them before setting its own, and writes run inside BeginTrans, CommitTrans and EndTrans.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using CLDBCommon;
using System.IO;

public class ESImQ : BOSet
{
    public ESImQ()
    {
        // Field definitions must exist before Connect or any filter, read or write names a column,
        // so Init_ runs at construction.
        Init_();
    }

    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        // The set is always connected with the ESSystem database key, the same key Init_ gives
        // both tables.
        base.Connect(st, "ESSystem", "");
    }

    /// <summary>
    /// Declares the main table, the backup sub table and their field lists, in matching names and
    /// lengths, so that rows can move between them in SendAgain.
    /// </summary>
    protected override void Init_()
    {
        //确保此顺序与CESEnum_ImQSourceType一致
        //descDisp在SearchFrm.cs中，phPopu的Disp中硬编码了，共享代码！！。
        string sourceTypeSelList = "case SourceType";
        // Builds a SQL CASE expression that turns the numeric SourceType into a localized label.
        // Each label passes through _insteadQuotes before it is placed inside single quotes. Codes
        // 5 to 19 and any code above 23 fall to else and give an empty string. For example,
        // SourceType 21 shows the text of resource 63017.
        sourceTypeSelList += " when 0 then '" + SqlHelper._insteadQuotes(ResourceExternal.LoadResString(63010, "")) + "'";
        sourceTypeSelList += " when 1 then '" + SqlHelper._insteadQuotes(ResourceExternal.LoadResString(63011, "")) + "'";
        sourceTypeSelList += " when 2 then '" + SqlHelper._insteadQuotes(ResourceExternal.LoadResString(63012, "")) + "'";
        sourceTypeSelList += " when 3 then '" + SqlHelper._insteadQuotes(ResourceExternal.LoadResString(63013, "")) + "'";
        sourceTypeSelList += " when 4 then '" + SqlHelper._insteadQuotes(ResourceExternal.LoadResString(63014, "")) + "'";
        sourceTypeSelList += " when 20 then '" + SqlHelper._insteadQuotes(ResourceExternal.LoadResString(63016, "")) + "'";
        sourceTypeSelList += " when 21 then '" + SqlHelper._insteadQuotes(ResourceExternal.LoadResString(63017, "")) + "'";
        sourceTypeSelList += " when 22 then '" + SqlHelper._insteadQuotes(ResourceExternal.LoadResString(63018, "")) + "'";
        sourceTypeSelList += " when 23 then '" + SqlHelper._insteadQuotes(ResourceExternal.LoadResString(53173, "")) + "'"; //公告
        sourceTypeSelList += " else '' end";

        // The same kind of CASE expression for Target, with only two codes: 0 gives resource
        // 63008, 1 gives resource 63009, and anything else gives an empty string.
        string targetSelList = "case Target when 0 then '" + SqlHelper._insteadQuotes(ResourceExternal.LoadResString(63008, "")) + "'";
        targetSelList += " when 1 then '" + SqlHelper._insteadQuotes(ResourceExternal.LoadResString(63009, "")) + "'";
        targetSelList += " else '' end";

        // The table is named ES_ImQ and the view ES_v_ImQ, and both are tied to the ESSystem key
        // that Connect uses.
        SetMainTable("ES_ImQ", "ES_v_ImQ", "", "", "", "ESSystem");

        AddFldInMain("CreTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_ImQ_CreTime), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("UserId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("TaskId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("AppId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ImBody", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_ImQ_ImBody), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        // These names and lengths are kept in constants because the ES_ImQ_bak field list below
        // reuses them, so UserName stays 300 long and UserLogin 50 long in both tables.
        const string userName = "UserName";
        const int userNameLength = 300;
        AddFldInMain(userName, ESDataTypes.String, GetDisplayName(Enum_DispName.ES_ImQ_UserName), "", userNameLength, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        const string userLogin = "UserLogin";
        const int userLoginLength = 50;
        AddFldInMain(userLogin, ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", userLoginLength, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("SendTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_ImQ_SendTime), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // The SourceType CASE expression built above is attached to this field. The bak table's
        // SourceType and both Target fields are declared the same way.
        AddFldInMain("SourceType", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_ImQ_SourceType), "", 0, false,
            CESEnum_SysId.none, false, sourceTypeSelList, "", 0, false, true, "", false, false, false);
        AddFldInMain("SourceId", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("State", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ErrDesc", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_ImQ_ErrDesc), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("Target", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_ImQ_Target), "", 0, false,
            CESEnum_SysId.none, false, targetSelList, "", 0, false, true, "", false, false, false);

        AddFldInMain("FromDisp", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 300, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("ImId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, true, false);

        AddFldInMain("AppName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_ImQ_AppName), "", 200, false,
            CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

        // ES_ImQ_bak is declared one-to-many with save action none. GetAll, ClearIm and
        // Delete(imIds, state) switch to it whenever the requested state is not 0.
        AddSubTable("ES_ImQ_bak", "ES_v_ImQ_bak", "", "", false, Enum_SaveAction.none,
            Enum_RelaType.One2Many, "ESSystem", "");

        // The field list repeats the main table's columns with the same types, lengths and CASE
        // expressions, so the same field names work on either table.
        AddFldInSub("ES_ImQ_bak", "CreTime", ESDataTypes.DateTime,
            GetDisplayName(Enum_DispName.ES_ImQ_CreTime), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_ImQ_bak", "UserId", ESDataTypes.Int,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_ImQ_bak", "TaskId", ESDataTypes.Int,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_ImQ_bak", "AppId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_ImQ_bak", "ImBody", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_ImQ_ImBody), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_ImQ_bak", userName, ESDataTypes.String,
            GetDisplayName(Enum_DispName.ES_ImQ_UserName), "", userNameLength, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_ImQ_bak", userLogin, ESDataTypes.String,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", userLoginLength, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_ImQ_bak", "SendTime", ESDataTypes.DateTime,
            GetDisplayName(Enum_DispName.ES_ImQ_SendTime), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_ImQ_bak", "SourceType", ESDataTypes.Int,
            GetDisplayName(Enum_DispName.ES_ImQ_SourceType), "", 0, false, CESEnum_SysId.none, false, sourceTypeSelList, true, "", false, false, false, false);
        AddFldInSub("ES_ImQ_bak", "SourceId", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_ImQ_bak", "State", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_ImQ_bak", "ErrDesc", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_ImQ_ErrDesc), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_ImQ_bak", "Target", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_ImQ_Target), "", 0, false,
            CESEnum_SysId.none, false, targetSelList, true, "", false, false, false, false);

        AddFldInSub("ES_ImQ_bak", "FromDisp", ESDataTypes.String,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 300, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_ImQ_bak", "AppName", ESDataTypes.String,
            GetDisplayName(Enum_DispName.ES_ImQ_AppName), "", 200, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);

        AddFldInSub("ES_ImQ_bak", "ImId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, true, false);
    }

    /// <summary>
    /// Writes im as a new ES_ImQ row. It then looks up the app configuration for im.AppId and, if
    /// any is found, writes a second row with Target set to app. Exceptions are caught here and not
    /// passed on.
    /// </summary>
    public void Push(CESType_Im im, bool withApp = true, bool commit = false)
    {
        bool bTrans = false;
        try
        {
            //写自己的消息库.
            if (commit)
            {
                // bTrans records whether this call began a transaction, and it is passed to
                // EndTrans in the finally block on every path.
                BeginTrans(ref bTrans);
            }
            BOTable p = MainTable;
            p.SetFldValue("CreTime", im.CreTime);
            p.SetFldValue("UserId", im.UserId);
            p.SetFldValue("TaskId", im.TaskId);
            p.SetFldValue("AppId", im.AppId);
            p.SetFldValue("ImBody", im.ImBody);
            p.SetFldValue("UserName", im.UserName);
            p.SetFldValue("UserLogin", im.UserLogin);
            p.SetFldValue("SendTime", im.SendTime);
            // Enum properties are stored as their int values, the same codes the CASE expressions
            // in Init_ map to labels.
            p.SetFldValue("SourceType", (int)im.SourceType);
            p.SetFldValue("SourceId", im.SourceId);
            p.SetFldValue("State", (int)im.State);
            p.SetFldValue("ErrDesc", im.ErrDesc);
            p.SetFldValue("Target", (int)im.Target);
            p.SetFldValue("FromDisp", im.FromDisp);

            // Inserts the row built from the field values set above.
            p.Add2DB(-1, "", true, -1, false, true);

            //1.写APP中心库的消息队列.
            if (withApp && st.loginInfo.feature >=3)
            {
                List<WxApp_> wxApps = null;
                List<DingApp_> dingApps = null;
                List<FsApp_> fsApps = null;
                WxAppRepository appRepo = new WxAppRepository();
                appRepo.Connect(st, "", "");
                wxApps = appRepo.GetAll(im.AppId);
                // The Ding repository is only queried when the Wx lookup returned null or an empty
                // list.
                if (wxApps == null || wxApps.Count == 0)
                {
                    DingAppRepository dingRepo = new DingAppRepository();
                    dingRepo.Connect(st, "", "");
                    dingApps = dingRepo.GetAll(im.AppId);
                }
                // At feature 7 or above, the Fs repository is queried whenever dingApps is null or
                // empty. This includes the case where Wx apps were found, because dingApps then
                // stays null.
                if (st.loginInfo.feature >= 7)
                {
                    if (dingApps == null || dingApps.Count == 0)
                    {
                        FsAppRepository fsApp = new FsAppRepository();
                        fsApp.Connect(st, "", "");
                        fsApps = fsApp.GetAll(im.AppId);
                    }
                }
                //以上为空(false),表明没有微信,钉钉.
                if ((wxApps != null && wxApps.Count > 0) || (dingApps != null && dingApps.Count > 0) || (fsApps != null && fsApps.Count > 0))
                {
                    // im is changed in place, so the caller's object leaves with Target set to
                    // app.
                    im.Target = CESEnum_ImQTarget.app;
                    Push(im, false, commit);
                }
            }

            if (commit)
            {
                CommitTrans(ref bTrans);
            }
        }
        catch (Exception)
        {

        }
        finally
        {
            EndTrans(bTrans);
        }
    }

    /// <summary>
    /// Deletes ES_ImQ rows for one app whose SourceId is in the sourceIds list string. It returns
    /// false without setting an error text if the base Delete fails.
    /// </summary>
    public bool Delete(int appId, string sourceIds)
    {
        bool bTrans = false;
        try
        {
            // Clears filters left over from earlier calls, so that only the SourceId and AppId
            // conditions below limit the delete.
            ClearFilter();
            MainTable.SetFilterIn("SourceId", sourceIds);
            MainTable.SetFilter("AppId", appId);
            BeginTrans(ref bTrans);
            // The three-argument call resolves to the inherited BOSet Delete, not to either Delete
            // overload in this class.
            if (!Delete(true, true, true))
            {
                return false;
            }
            
            return CommitTrans(ref bTrans);
        }
        catch (Exception ee)
        {
            SetErr("Error in ESImQ.Delete: " + ee.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }

    /// <summary>
    /// Builds filters from filter and the optional appId and userId, then returns one page of rows
    /// from ES_ImQ or ES_ImQ_bak. It also returns the total in rowCount. On failure it returns null
    /// and copies the table's error.
    /// </summary>
    public IESRecordset GetAll(CESType_ImFilter filter, ref int rowCount, int appId = 0, int pageSize = 0, int pageNo = 0, string sortName = "", int sortType = 0, int userId = 0)
    {
        ClearFilter();
        BOTable b;
        // State 0 reads the main queue table, and any other state reads the bak table. The State
        // filter is still applied to the table chosen.
        if ((int)filter.State == 0)
        {
            b = MainTable;
        }
        else
        {
            b = SubTable("ES_ImQ_bak");
        }

        b.SetFilter("State", (int)filter.State);
        // An appId or userId of 0 means no restriction on that column.
        if (appId != 0)
        {
            b.SetFilter("AppId", appId);
        }
        if (userId != 0)
        {
            b.SetFilter("UserId", userId);
        }
        if (filter.SourceType != CESEnum_ImQSourceType.none)
        {
            b.SetFilter("SourceType", (int)filter.SourceType);
        }
        if (filter.Target != CESEnum_ImQTarget.all)
        {
            b.SetFilter("Target", (int)filter.Target);
        }
        // Dates not later than dtHelper count as unset, so a default DateTime puts no bound on the
        // range.
        DateTime dtHelper = new DateTime(1900, 1, 1);
        if (filter.StartDate > dtHelper)
        {
            // With both dates set and end not before start, the range runs from start up to one
            // millisecond before end plus one day. For an end day E at midnight, that includes
            // every time on E up to 23:59:59.999.
            if (filter.EndDate >= filter.StartDate)
                b.SetFilter("SendTime", filter.StartDate, "between", filter.EndDate.AddDays(1).AddMilliseconds(-1));
            else
                b.SetFilter("SendTime", filter.StartDate, ">=");
        }
        else if (filter.EndDate > dtHelper)//允许界面上单独给时间下界。
        {
            // With only an end date, rows are matched when SendTime is earlier than the day after
            // that end date.
            b.SetFilter("SendTime", filter.EndDate.AddDays(1), "<");
        }
        if (!string.IsNullOrEmpty(filter.Content))
        {
            b.SetFilter("ImBody", filter.Content, "like");
        }
        // Columns are chosen by the request. For example, appId 0 with state err gives
        // "AppName,ImId,CreTime,SendTime,UserName,SourceType,Target,ErrDesc,ImBody".
        string fldsLst = "ImId,CreTime,SendTime,UserName,SourceType,Target";
        if (filter.State == CESEnum_ImQSendState.err)
        {
            fldsLst += ",ErrDesc";
        }
        if (appId == 0)
        {
            fldsLst = "AppName," + fldsLst;
        }
        fldsLst += ",ImBody";


        string fldsNoPrefix = b.FldNames(EnumFldPrefix.none, true, true, false, false, fldsLst, true);
        // With no sort given, the sort column is the localized display name from resource 63000,
        // with the default text used when the resource is missing. It is bracketed for the current
        // DBMS and sorted descending, since sortType 2 adds desc below.
        if (string.IsNullOrEmpty(sortName) && sortType == 0)
        {
            sortName = SqlHelper.AddSquareBrackets(ResourceExternal.LoadResString(63000, "发送时间"), st.dbmsType);
            sortType = 2;
        }
        string sortFldName = sortName;
        // When the sort name equals the display name from resource 63002, the sort uses ImBody
        // cast to varchar instead of the column name.
        if (sortFldName == ResourceExternal.LoadResString(63002, ""))
        {
            sortFldName = "cast(ImBody as varchar)";
        }
        if (sortType == 2)
        {
            sortFldName += " desc";
        }
        int iPageNo = 0;
        // pageNo is passed by reference and may come back changed. rowCount receives the total
        // number of matching rows.
        var rs = b.GetRsOnePage(pageSize, ref pageNo, ref iPageNo, ref rowCount, fldsNoPrefix, sortFldName);
        if (rs == null)
        {
            SetErr(b.ErrInfo);
        }
        return rs;
    }

    /// <summary>
    /// Writes every message of one app, or of all apps with AppId above 0 when appId is 0, to a
    /// tab-separated text file. ES_ImQ rows come first, then ES_ImQ_bak rows, each section under
    /// its own marker line.
    /// </summary>
    public bool SaveIm2Txt(string vBakFile, int appId = 0)
    {
        BOTable bak = SubTable("ES_ImQ_bak");
        // Both tables lose their old values and filters first, so that only the AppId condition
        // below limits the two reads.
        bak.ClearValuesAndFilter();
        MainTable.ClearValuesAndFilter();
        if (appId == 0)
        {
            bak.SetFilter("AppId", 0, ">");
            MainTable.SetFilter("AppId", 0, ">");
        }
        else
        {
            bak.SetFilter("AppId", appId);
            MainTable.SetFilter("AppId", appId);
        }

        IESRecordset rs = null;
        StreamWriter yy = null;
        try
        {
            string fieldNamesList = "AppName,SendTime,UserName,ImBody,SourceType,Target,ErrDesc";
            rs = MainTable.GetRs(false, fieldNamesList);
            if (rs == null)
            {
                ThrowError(MainTable.ErrInfo);
            }

            FileInfo oFile = new FileInfo(vBakFile);
            // CreateText creates the file or overwrites an existing one.
            yy = oFile.CreateText();
            yy.WriteLine("---ES_ImQ---");
            string line;
            StringBuilder oBuilder = new StringBuilder();
            int i = 0; //判断到了哪一个记录
            // The title line holds every field name followed by a tab. It is kept in line and
            // written again over the bak section.
            for (i = 0; i < rs.fieldCount; i++) //列标题
            {
                oBuilder.Append(rs.get_fieldName(i) + "\t");
            }
            line = oBuilder.ToString();
            yy.WriteLine(line);
            for (i = 0; i < rs.rowCount; i++) //行内容
            {
                oBuilder.Length = 0;
                for (int j = 0; j < rs.fieldCount; j++)
                {
                    // A cell is only appended for String fields, read through get_fieldsText, and
                    // for DateTime fields, read through get_fields.
                    if (rs.get_fieldType(j) == ESDataTypes.String)
                    {
                        oBuilder.Append(rs.get_fieldsText(j, "") + "\t");
                    }
                    else if (rs.get_fieldType(j) == ESDataTypes.DateTime)
                    {
                        oBuilder.Append(rs.get_fields(j) + "\t");
                    }
                }
                yy.WriteLine(oBuilder.ToString());
                rs.MoveNext();
            }
            // rs is reassigned to the bak recordset, and the same field list is read from the sub
            // table.
            rs = bak.GetRs(false, fieldNamesList);
            if (rs == null)
            {
                ThrowError(bak.ErrInfo);
            }
            yy.WriteLine("---ES_ImQ_bak---");
            yy.WriteLine(line);
            for (i = 0; i < rs.rowCount; i++) //行内容
            {
                oBuilder.Length = 0;
                for (int j = 0; j < rs.fieldCount; j++)
                {
                    if (rs.get_fieldType(j) == ESDataTypes.String)
                    {
                        oBuilder.Append(rs.get_fieldsText(j, "") + "\t");
                    }
                    else if (rs.get_fieldType(j) == ESDataTypes.DateTime)
                    {
                        oBuilder.Append(rs.get_fields(j) + "\t");
                    }
                }
                yy.WriteLine(oBuilder.ToString());
                rs.MoveNext();
            }
            //将缓冲区的数据写到底层的字符流中，而不关闭
            yy.Flush();
            return true;
        }
        catch (System.Exception ee)
        {
            // Any failure, including one raised by ThrowError, is recorded under error 63015 with
            // the exception message, and false is returned.
            SetErr(63015, ee.Message);
            return false;
        }
        finally
        {
            // The finally block closes whichever recordset rs holds last and the writer, whether
            // the export succeeded or failed.
            if (rs != null)
            {
                rs.Close();
                (rs as IDisposable).Dispose();
            }
            if (yy != null)
            {
                yy.Close();
                yy.Dispose();
            }
        }
    }

    /// <summary>
    /// Filters and deletes like GetAll but ignores SourceType and user. Here the end bound is end +
    /// 1 day inclusive, and an end date before the start date gives an open-ended "&gt;=" filter.
    /// </summary>
    public bool ClearIm(CESType_ImFilter filter, int appId = 0)
    {
        bool b = false;
        try
        {
            // Clears values as well as filters on the whole set before building the delete filter.
            ClearValuesAndFilter();

            BOTable t;
            // As in GetAll, state 0 deletes from ES_ImQ and any other state deletes from
            // ES_ImQ_bak.
            if ((int)filter.State == 0)
            {
                t = MainTable;
            }
            else
            {
                t = SubTable("ES_ImQ_bak");
            }

            t.SetFilter("State", (int)filter.State);
            if (appId != 0)
            {
                t.SetFilter("AppId", appId);
            }
            if (filter.Target != CESEnum_ImQTarget.all)
            {
                t.SetFilter("Target", (int)filter.Target);
            }
            DateTime dtHelper = new DateTime(1900, 1, 1);
            if (filter.StartDate > dtHelper || filter.EndDate > dtHelper)
            {
                if (filter.StartDate > dtHelper)
                {
                    if (filter.EndDate >= filter.StartDate)
                        t.SetFilter("SendTime", filter.StartDate, "between", filter.EndDate.AddDays(1));
                    else
                        t.SetFilter("SendTime", filter.StartDate, ">=");
                }
                else
                    t.SetFilter("SendTime", filter.EndDate.AddDays(1), "<=");
            }
            if (!string.IsNullOrEmpty(filter.Content))
            {
                t.SetFilter("ImBody", filter.Content, "like");
            }

            // The filtered delete runs in a transaction. A failed delete copies the table's error
            // and returns before the commit.
            BeginTrans(ref b);
            if (!t.Delete(true, 0, -1))
            {
                SetErr(t.ErrInfo);
                return false;
            }

            return CommitTrans(ref b);
        }
        catch (Exception ee)
        {
            SetErr("Error in ESImQ.ClearIm: " + ee.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(b);
        }

    }

    /// <summary>
    /// Runs GetAll with filter and appId, using default paging and sorting, and writes the result
    /// to fileName as tab-separated text. With no sort given, rows come in descending send-time
    /// order.
    /// </summary>
    public bool SaveSearchImResult(CESType_ImFilter filter, string fileName, int appId = 0)
    {
        // The file is created, or truncated if it exists, and opened with FileShare.None outside
        // the try block. An error while opening therefore reaches the caller as an exception
        // instead of a false return.
        FileStream FS = File.Open(fileName, FileMode.Create, FileAccess.Write, FileShare.None);
        StreamWriter sw = new StreamWriter(FS);
        try
        {
            int rowCount = 0;
            int iRow = 0, iFld = 0;
            StringBuilder sb = new StringBuilder();
            IESRecordset rs = GetAll(filter, ref rowCount, appId);
            for (iFld = 0; iFld < rs.fieldCount; iFld++)
            {
                sb.Append(rs.get_fieldName(iFld) + '\t');
            }
            sw.WriteLine(sb.ToString());
            // The loop runs to the rowCount that GetAll reported, moving the recordset forward
            // after each row.
            for (iRow = 0; iRow < rowCount; iRow++)
            {
                sb.Length = 0;
                for (iFld = 0; iFld < rs.fieldCount; iFld++)
                {
                    // As in SaveIm2Txt, cells are written only for String and DateTime fields.
                    if (rs.get_fieldType(iFld) == ESDataTypes.String)
                    {
                        sb.Append(rs.get_fieldsText(iFld, "") + '\t');
                    }
                    else if (rs.get_fieldType(iFld) == ESDataTypes.DateTime)
                    {
                        sb.Append(rs.get_fields(iFld) + "\t");
                    }
                }
                sw.WriteLine(sb.ToString());
                rs.MoveNext();
            }
            sw.Flush();
            return true;
        }
        catch (Exception ee)
        {
            SetErr(ee.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            sw.Close();
            FS.Close();
            (sw as IDisposable).Dispose();
            (FS as IDisposable).Dispose();
        }
    }

    /// <summary>
    /// Deletes the rows whose ImId is in the imIds list string, from ES_ImQ when state is 0 and
    /// from ES_ImQ_bak otherwise.
    /// </summary>
    public bool Delete(string imIds, int state)
    {
        bool b = false;
        try
        {
            ClearFilter();

            BOTable t;
            if (state == 0)
            {
                t = MainTable;
            }
            else
            {
                t = SubTable("ES_ImQ_bak");
            }

            t.SetFilterIn("ImId", imIds);

            BeginTrans(ref b);
            if (!t.Delete(true, 0, -1))
            {
                return false;
            }

            return CommitTrans(ref b);
        }
        catch (Exception ee)
        {
            SetErr("Error in ESImQ.Delete: " + ee.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }
    
    /////内部负责获取数据相关函数
    protected CESType_Im _GetBO_SendBak(int index = 0)
    {
        var t = SubTable("ES_ImQ_bak");
        CESType_Im im = new CESType_Im();
        im.ImId = t.GetFldValue<int>("ImId", index);
        im.TaskId = t.GetFldValue<int>("TaskId", index);
        im.CreTime = t.GetFldValue<DateTime>("CreTime", index);
        im.SendTime = t.GetFldValue<DateTime>("SendTime", index);
        im.AppId = t.GetFldValue<int>("AppId", index);
        im.ImBody = t.GetFldValue<string>("ImBody", index);
        im.UserId = t.GetFldValue<int>("UserId", index);
        im.UserName = t.GetFldValue<string>("UserName", index);
        im.UserLogin = t.GetFldValue<string>("UserLogin", index);
        im.SourceType = (CESEnum_ImQSourceType)t.GetFldValue<int>("SourceType", index);
        im.SourceId = t.GetFldValue<string>("SourceId", index);
        im.SendTime = t.GetFldValue<DateTime>("SendTime", index);
        im.ErrDesc = t.GetFldValue<string>("ErrDesc", index);
        im.Target = (CESEnum_ImQTarget)t.GetFldValue<int>("Target", index);
        im.FromDisp = t.GetFldValue<string>("FromDisp", index);
        return im;
    }

    /// <summary>
    /// Moves the listed ES_ImQ_bak rows back into ES_ImQ so they are sent again. The delete and all
    /// inserts share one transaction and are committed together.
    /// </summary>
    public bool SendAgain(string ids)
    {
        bool bTrans = false;
        try
        {
            ClearValuesAndFilter();

            BeginTrans(ref bTrans);

            //01.将bak数据放到队列表.
            BOTable t = SubTable("ES_ImQ_bak");
            t.SetFilterIn("ImId", ids);
            bool rc;
            // Loads the matching bak rows into the table object, so that _GetBO_SendBak can read
            // them by index.
            rc = t.GetList(false);
            if (!rc)
            {
                ThrowError(t.ErrInfo);
            }
            CESType_Im im = new CESType_Im();
            List<CESType_Im> lst = new List<CESType_Im>();
            // The rows are copied into lst before the delete below removes them from the bak
            // table.
            for(int i=0;i< t.RecordNum; i++)
            {
                im = _GetBO_SendBak(i);
                lst.Add(im);
            }
            //删除选中的ID
            rc = t.Delete(true, 0);
            if (!rc)
            {
                ThrowError(t.ErrInfo);
            }

            //这种方法替代LIST.Add2DB.  instead of list.Add2DB, use DBA directly.
            foreach (var itm in lst)
            {
                // ImId is not passed, so each re-queued message is inserted without its old id.
                // SendTime is set to now. State comes from the value _GetBO_SendBak
                // leaves unread.
                var p = new cESParams();
                p.SetDate(0, "CreTime", itm.CreTime);
                p.SetInt(1, "UserId", itm.UserId);
                p.SetInt(2, "TaskId", itm.TaskId);
                p.SetInt(3, "AppId", itm.AppId);
                p.SetText(4, "ImBody", itm.ImBody);
                p.SetDate(5, "SendTime", DateTime.Now);
                p.SetInt(6, "SourceType", (int)itm.SourceType);
                p.SetText(7, "SourceId", itm.SourceId);
                p.SetText(8, "UserName", itm.UserName);
                p.SetText(9, "UserLogin", itm.UserLogin);
                p.SetInt(10, "State", (int)itm.State);
                p.SetText(11, "ErrDesc", itm.ErrDesc);
                p.SetInt(12, "Target", (int)itm.Target);
                p.SetText(13, "FromDisp", itm.FromDisp);
                // Inserts directly into ES_ImQ with parameters in positions 0 to 13. The loop
                // stops at the first failed insert, and the check after the loop throws, so
                // nothing is committed.
                rc = m_oDba.InsertTable("ES_ImQ", p);
                if (!rc)
                {
                    break;
                }
            }

            if (!rc)
            {
                ThrowError(MainTable.ErrInfo);
            }
            
            return CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESImQ.SendAgain:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }

    /// <summary>
    /// Sets SendTime to the current time on the listed ES_ImQ rows and updates only that column,
    /// inside a transaction.
    /// </summary>
    public bool SendNow(string ids)
    {
        bool bTrans = false;
        try
        {
            ClearValuesAndFilter();

            BeginTrans(ref bTrans);
            // The ImId filter picks the rows, and the SendTime value set next is written to each
            // of them by UpdateByFilter.
            MainTable.SetFilterIn("ImId", ids);
            MainTable.SetFldValue("SendTime", DateTime.Now);
            if (!MainTable.UpdateByFilter("SendTime", -1))
            {
                ThrowError(MainTable.ErrInfo);
            }

            return CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESImQ.SendNow:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }
}
