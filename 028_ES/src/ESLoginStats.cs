/*
 * Maps login statistics rows (application id, log time, log date, session count) between the
 * ES_LoginStats table and typed objects. The repository registers the table and its four fields on
 * construction. GetList then filters by application and date, loads the rows and turns each one
 * into an item through ReadItem. GetLoginNumber works apart from that table and counts rows of
 * ES_SesLog directly.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using CLDBCommon;

public class ESLoginStats : BOItem {
    int appId;
    DateTime logTime;
    DateTime logDate;
    int sesNumber;

    public int AppId { get { return appId; } set { appId = value; } }
    public DateTime LogTime { get { return logTime; } set { logTime = value; } }
    public DateTime LogDate { get { return logDate; } set { logDate = value; } }
    public int SesNumber { get { return sesNumber; } set { sesNumber = value; } }

    /// <summary>
    /// New items start with zero id and count and the current time in both date fields.
    /// </summary>
    public ESLoginStats() {
        AppId = 0;
        LogTime = DateTime.Now;
        LogDate = DateTime.Now;
        SesNumber = 0;
    }
    override internal void RefreshByDB_() { }
}

public class ESLoginStatses : BOList<ESLoginStats> {
}

public class ESLoginStatsRepo : BOSet {
    public ESLoginStatsRepo() {
        Init_();
    }

    protected override void GetBO_() { }

    protected override void SetBO_() { }

    protected override void Init_() {
        SetMainTable("ES_LoginStats", "ES_LoginStats", GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", "", "ESSystem");
        AddFldInMain("AppId", ESDataTypes.esDigit);
        AddFldInMain("LogTime", ESDataTypes.esDate);
        AddFldInMain("LogDate", ESDataTypes.esDate);
        AddFldInMain("SesNumber", ESDataTypes.esDigit);
    }

    public ESLoginStatses GetList(int appId, DateTime logDate) {
        // Clearing first keeps values and filters from an earlier query out of this one.
        ClearValuesAndFilter();
        MainTable.SetFilter("AppId", appId, "=");
        MainTable.SetFilter("LogDate", logDate, "=");
        GetList(true, false, "LogTime", false);
        return ReadList();
    }

    public int GetLoginNumber(int appId) {
        cESParams cp = new cESParams();
        // An appId of zero or less adds no condition, so the count then covers all applications.
        if (appId > 0) cp.SetInt(0, "AppId", appId);
        IESRecordset rs = dba.SelectTable("ES_SesLog", "Count(*)", cp, null, "ESSystem");
        // A null recordset yields 0; otherwise the using block disposes rs after the single count
        // value is read.
        if (rs != null) { using (rs) { return rs.get_fieldsInt(0, 0); } }
        return 0;
    }
    #region ESMethods {...}
    ESLoginStatses ReadList() {
        ESLoginStatses r = new ESLoginStatses();
        try {
            ESLoginStats aBO = new ESLoginStats();
            for (int i = 0; i < MainTable.RecordNum; i++) {
                aBO = ReadItem(i);
                // Items are keyed by their row position as a string, such as "0" and "1".
                r.Add(i.ToString(), aBO);
            }
            return r;
        } catch (Exception ex) {
            SetErr(ex);
            return null;
        }
    }

    ESLoginStats ReadItem(int p = 0) {
        ESLoginStats r = new ESLoginStats();
        r.ExistsInDB = true;
        r.AppId = MainTable.GetFldValue<int>("AppId", p);
        r.LogTime = MainTable.GetFldValue<DateTime>("LogTime", p);
        r.LogDate = MainTable.GetFldValue<DateTime>("LogDate", p);
        r.SesNumber = MainTable.GetFldValue<int>("SesNumber", p);
        return r;
    }
    #endregion ESMethods
}
