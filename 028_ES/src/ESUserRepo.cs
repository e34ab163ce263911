using System;

public partial class ESUserRepo : BOSet
{
    private const Int32 DefaultLimit = 1100;
    /// <summary>
    /// Starts null, so the set has no home context until one is assigned.
    /// </summary>
    private ESHome home = null;

    /// <summary>
    /// must: the user logs in for the first time (no login time yet), the login rule asks for a new password at
    /// the first login (ChgPwdAtFstLogin) and the user is not one whose password may not change.
    /// </summary>
    public bool CheckMustChgPwd(int userId, ref bool must)
    {
        ESUser u = GetOne(userId);
        if (u == null) return false;
        ESGlobalSafeRepo g = new ESGlobalSafeRepo();
        g.Connect(m_oConnState);
        CESType_LoginRule rule = g.GetLoginRule();
        if (rule == null)
        {
            SetErr(g.ErrInfo);
            return false;
        }
        must = rule.ChgPwdAtFstLogin && !u.PwdNoChange && u.LstLoginTime <= new DateTime(1899, 12, 30);
        return true;
    }

    /// <summary>Stores now as the user's last login time.</summary>
    public bool SetLoginTime(int userId)
    {
        try
        {
            string sql = "update ES_User set LstLoginTime = ? where UserId = ?";
            CLDBCommon.cESParams p = new CLDBCommon.cESParams();
            DBHelper.SetCol(ref p, "LstLoginTime", DateTime.Now, CLDBCommon.ESDataTypes.es_dtDatetime);
            DBHelper.SetCol(ref p, "UserId", userId, CLDBCommon.ESDataTypes.ES_INT);
            if (!this.m_oDba.ExecSql(ref sql, p))
            {
                SetErr(this.m_oDba.errDescription);
                return false;
            }
            this.m_oDba.CommitTrans();
            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
    }

    /// <summary>
    /// The days left before the user's password expires (its date plus the login rule's PwdMaxDay), when they are
    /// within warnDays; otherwise, and when passwords don't expire, -1.
    /// </summary>
    public int GetPwExpireDay(int userId, int warnDays)
    {
        ESUser u = GetOne(userId);
        ESGlobalSafeRepo g = new ESGlobalSafeRepo();
        g.Connect(m_oConnState);
        CESType_LoginRule rule = g.GetLoginRule();
        if (u == null || rule == null || rule.PwdMaxDay <= 0 || u.PwdNoChange) return -1;
        int left = (int)(u.PwdDate.Date.AddDays(rule.PwdMaxDay) - DateTime.Today).TotalDays;
        return left >= 0 && left <= warnDays ? left : -1;
    }

    /// <summary>hidden: the ids of the banners the user has hidden (ES_UserBanner), comma-joined.</summary>
    public bool GetHiddenBanners(int userId, ref string hidden)
    {
        BOTable t = this.SubTable("ES_UserBanner");
        t.ClearValuesAndFilter();
        t.SetFilter("UserId", userId, "=", null, false);
        if (!t.GetList(false, "BannerId", "BannerId", false, 0))
        {
            SetErr(t.ErrInfo);
            return false;
        }
        hidden = "";
        for (int i = 0; i < t.RecordNum; i++)
            hidden += (i > 0 ? "," : "") + t.GetFldValue<int>("BannerId", i);
        return true;
    }
}
