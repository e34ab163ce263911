/*
 * Holds message templates keyed by notice type, supplies a built-in default for each type and
 * round-trips templates through XML. Templates are saved in their raw form. On load, a copy is
 * made in which <Table.Field> placeholders of simple tables are rewritten to <T{id}.F{id}>.
 * GetNotice returns that copy, or falls back to DefaultNotice when the stored body is empty.
 */
using System;
using CLDBCommon;
using System.Xml;

/// <summary>
///业务定义-消息模版 -- 不区分业务授权模版和定版模版
/// </summary>
/// 
 [Serializable]
 public class CESType_wftNotice
 {
     public CESEnum_wftNoticeType NoticeType;
     public string NoticeTitle = "";
     public string NoticeSpec = "";
     /// <summary>
     /// The _P1 fields keep the raw saved text; NoticeTitle and NoticeSpec hold the id-based copies
     /// built by NoticeLoad.
     /// </summary>
     internal string	NoticeSpec_P1 = "";
     internal string NoticeDisp = "";
     internal string NoticeTitle_P1 = "";
 }   // class CESType_wftnotice

 /// <summary>
 ///  cWftNotices - 是一个数组
 ///  
 ///  if 新建中存储区 && 发布的适宜 -- 形成方案、
 ///  if 发布中是定版
 ///  if 发布中某个方框内是授权后
 /// </summary>
[Serializable]
 public class cWftNotices:BOList<CESType_wftNotice >
{
    public void Add(CESType_wftNotice item)
    {
        // Both the key and the id are the numeric notice type, which GetNotice relies on through
        // ContainsId and ItemById.
        Add(((int)item.NoticeType).ToString(), item, (int)item.NoticeType);
    }

    public void DefaultNotice(CESEnum_wftNoticeType noticeType, ref string title, ref string spec)
    {
        // 默认的模版和暗喜
        title = "";
        spec = "";
        switch  (noticeType)
        {
            case CESEnum_wftNoticeType.Todo:
            case CESEnum_wftNoticeType.deadLine:
                title = String.Format("{0}<{1}>(<{2}>)", GetErrMsg(35538), RulePubFunc.cst_SysVar_tmpName, RulePubFunc.cst_SysVar_currentTask);
                spec = String.Format("{0}<{1}>",GetErrMsg(35539) , RulePubFunc.cst_SysVar_CreBy);
                spec += String.Format("\r\n{0}<{1}>",GetErrMsg(35540) , RulePubFunc.cst_SysVar_currentDateTime);
                spec += String.Format("\r\n{0}<{1}>",GetErrMsg(35541) , RulePubFunc.cst_SysVar_DlDate);
                spec += String.Format("\r\n{0}<{1}>",GetErrMsg(35542) , RulePubFunc.cst_SysVar_caseDesc);
                break;
            case CESEnum_wftNoticeType.done:
                title = String.Format("{0}<{1}>(<{2}>){3}",GetErrMsg(35538) , RulePubFunc.cst_SysVar_tmpName, RulePubFunc.cst_SysVar_currentTask, GetErrMsg(35546) );
                spec = GetErrMsg(35547) .Replace(" @ ", String.Format("<{0}>", RulePubFunc.cst_SysVar_ComBy));
                spec += String.Format("\r\n{0}<{1}>",GetErrMsg(35542) , RulePubFunc.cst_SysVar_caseDesc);
                break;

            case CESEnum_wftNoticeType.sms:
            case CESEnum_wftNoticeType.news:
            case CESEnum_wftNoticeType.wxAndding:
                spec = String.Format("<{0}>,<{1}>", RulePubFunc.cst_SysVar_CreBy , RulePubFunc.cst_SysVar_caseDesc );
                break;

            default:
                break;
        }
    }   // function Default


    internal void GetNotice(CESEnum_wftNoticeType noticeType, ref string title, ref string spec)
    {
        title = "";
        spec = "";

        // A type with no stored template yields an empty title and body, not the default.
        if (!this.ContainsId((int)noticeType))
            return;
        CESType_wftNotice job = this.ItemById ((int )noticeType );
        // An empty body triggers the default for both title and body, even if a title was stored.
        if (job.NoticeSpec == "")
        {
            DefaultNotice(noticeType, ref title, ref spec);             // 获取默认的值
            return;
        }
        title = job.NoticeTitle;
        spec = job.NoticeSpec;

    }   // function

    /// <summary>
    ///   支持更换编号
    /// </summary>
    /// <param name="doc"></param>
    /// <returns></returns>
    internal XmlElement Notices(XmlDocument doc)
    {
        // <Notices>
        //      <Notice noticeType= noticeTitle="" noticeSpec=""   DtName="" />   
        // </Notices>
        try
        {
            XmlElement nNotices = doc.CreateElement("Notices");

            // 输出格式：
            XmlElement nOne = null;
            foreach (CESType_wftNotice all in this)
            {
                nOne = doc.CreateElement("Notice");
                nNotices.AppendChild(nOne);
                // The raw text is written back, NoticeSpec_P1 to noticeTitle and NoticeTitle_P1 to
                // noticeSpec. This matches how NoticeLoad reads them, so the saved text survives a
                // round trip unchanged.
                nOne.SetAttribute("noticeType", ((int)all.NoticeType).ToString());
                nOne.SetAttribute("noticeTitle", all.NoticeSpec_P1);
                nOne.SetAttribute("noticeSpec", all.NoticeTitle_P1);
                nOne.SetAttribute("DTName", all.NoticeDisp);
            }

            return nNotices;
        }
        catch (Exception ex)
        {
            throw (ex);
        }
    }   // function saveToXml

    internal void NoticeLoad(XmlElement nRoot, ESRtTables vcRts)
    {
        this.Clear();

        CESType_wftNotice notice = null;

        foreach (XmlElement nLevel in nRoot.ChildNodes)
        {
            notice = new CESType_wftNotice();
            notice.NoticeType = (CESEnum_wftNoticeType)Pubfunc.getNodeAttr(nLevel, "noticeType", 0);

            notice.NoticeSpec_P1 = Pubfunc.getNodeAttr(nLevel, "noticeTitle", "");  // 注意与下面颠倒
            notice.NoticeTitle = getDispNTitle(notice.NoticeSpec_P1, vcRts);

            notice.NoticeTitle_P1 = Pubfunc.getNodeAttr(nLevel, "noticeSpec", "");
            notice.NoticeSpec = getDispNTitle(notice.NoticeTitle_P1, vcRts);

            Add(notice);

        }   // for each  AuthScope
    }   // function loadFromXml

    private string getDispNTitle(string strSaveSrc, ESRtTables vcRts)
    {
        // Example: a simple table named Order with id 3 and a field Qty with id 12 turns
        // <Order.Qty> into <T3.F12>. Only simple-style tables are scanned, so placeholders for
        // other tables stay in name form. Matching uses string.Replace, so it is exact and
        // case-sensitive.
        string strRetSrc = strSaveSrc;

        foreach (ESRtTable vcRt in vcRts)
        {
            if (vcRt.Style  != CESEnum_TabStyle.simple)
                continue;

                foreach (ESRtField vcFld in vcRt.Fields )
                {
                         strRetSrc = strRetSrc.Replace(String.Format("<{0}.{1}>", vcRt.Name , vcFld.Name), String.Format("<T{0}.F{1}>", vcRt.Id, vcFld.Id));
                }
            }
        return strRetSrc;
    }   // function
}   // class cWftNotices
