/*
 * Holds field-to-field copy mappings between forms and turns them into SQL text and XML. Each
 * CESType_wftDataTran pairs a source table and field (by ids, or by a reference name and real
 * column for complex sources) with a destination table and field. cWftDataTrans keeps the mappings
 * in list order. The GenSql methods and the field queries read that list, GetXML writes it by
 * name, and TransLoad rebuilds it by resolving source names to ids through ESRtTables. TransLoad
 * clears the list first, so a load replaces the contents rather than merging into them.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Xml;


/// <summary>
/// 拷贝数据的方式
/// </summary>  
[Serializable]
public class CESType_wftDataTran
 {
     /// <summary>
     /// Written and read back as the ifIndex attribute; none of the SQL builders here use it.
     /// </summary>
     public int IfIndex;

     public string DtNameFrom = "";        // 表单
     public string DtName = "";        // 表单

     public int  RttIdFrom;
     public int RtfIdFrom;
     public string RtfNameFrom = "";        // 表单
     /// <summary>
     /// RefName_From and FldRealName_From are used only by GenSqlToGetCopyData_Complex, as the
     /// table reference and the column in "{RefName}.{Column}".
     /// </summary>
     public string RefName_From = "";
     public string FldRealName_From = "";
	 
     public int  RttIdTo;
     public int RtfIdTo;
     public string RtfNameTo = "";        // 表单

     public string FldRealName_To = "";
     public string RefName_To = "";
     
	 
	 /// <summary>
	 /// Style_To decides whether GenSqlToApplyTranData takes a mapping; Style_From is not read
	 /// anywhere in this class.
	 /// </summary>
	 public CESEnum_TabStyle Style_From= CESEnum_TabStyle.simple;
	 
	 public  CESEnum_TabStyle  Style_To= CESEnum_TabStyle.simple;

 }   // class CESType_wftDataTran

/// <summary>
///  业务流  -  信息采集和授权 - 权限表单的字段
/// </summary>
[Serializable]
public class cWftDataTrans : BOList<CESType_wftDataTran>
{
    public void Add(CESType_wftDataTran item)
    {
        // Keys the entry by the destination field id as text, so the key follows RtfIdTo rather
        // than the source field.
        Add(item.RtfIdTo.ToString(), item, item.RtfIdTo);
    }

    /// <summary>
    /// 复制简单表单的SQL
    /// </summary>
    /// <param name="mRCId"></param>
    /// <returns></returns>
    internal string GenSqlToGetCopyData_Simple(string mRCId)
    {
        //格局表字段映射关系获取的值的描述

        string F7 = ""
            , sT = ""
            , sWhe = "";
        // Single quotes are doubled so the record id can sit inside the quoted SQL literal, and a
        // null id becomes an empty string.
        string sRcId = (mRCId ?? "").Replace("'", "''");

        // Example: one mapping with RttIdFrom 3, RtfIdFrom 5 and RtfIdTo 9, with id "a'b", gives
        // select distinct F5 as F9 from T3 where T3.kk='a''b'. Columns are aliased to the
        // destination field id so result columns line up with the target form.
        foreach (CESType_wftDataTran tran in this)
            {
                Pubfunc.f_appItemToList(string.Format("F{0} as F{1}", tran.RtfIdFrom, tran.RtfIdTo), ref F7);
                Pubfunc.f_appItemToList(string.Format("T{0}", tran.RttIdFrom), ref sT);       // 为来源表单
                Pubfunc.f_appItemToList(string.Format("T{0}.kk='{1}'", tran.RttIdFrom, sRcId), ref sWhe, " and ");

            }
            // With no mappings there is no select list, so an empty string is returned instead of
            // incomplete SQL.
            if (F7 == "")
                return "";

            string sSql = "select distinct {0} from {1} where {2}";
            sSql = string.Format(sSql, F7, sT, sWhe);
            return sSql;
    }
    /// <summary>
    /// 复制复杂表单
    /// </summary>
    /// <param name="mRCId"></param>
    /// <returns></returns>
    internal string GenSqlToGetCopyData_Complex(string mRCId)
    {
        //格局表字段映射关系获取的值的描述
        string F7 = "", sT = "", sWhe = "";
        string sRcId = (mRCId ?? "").Replace("'", "''");
            // Columns come from RefName_From and FldRealName_From instead of T/F ids, and rows are
            // matched on ExcelServerRcId rather than kk; unlike the simple query, this one has no
            // distinct.
            foreach (CESType_wftDataTran tran in this)
            {
                //相对_from_excel_to_dtname 和 相对_from_excel_to_rt
                Pubfunc.f_appItemToList(string.Format("{0}.{1} as F{2}", tran.RefName_From, tran.FldRealName_From, tran.RtfIdTo), ref F7, ",", false);
                Pubfunc.f_appItemToList(String.Format("{0}", tran.RefName_From), ref sT, ",", false);
                Pubfunc.f_appItemToList(String.Format("{0}.ExcelServerRcId='{1}'", tran.RefName_From, sRcId), ref sWhe, " and ", false);
            }

            if (F7 == "")
                return "";
            string sSql = "select {0} from {1} where {2}";
            sSql = string.Format(sSql, F7, sT, sWhe);

            return sSql;
    }
    /// <summary>
    /// 查询出需要拷贝数据的表单
    /// </summary>
    /// <param name="rttTo"></param>
    /// <returns></returns>
    internal string GenSqlToApplyTranData(ref int rttTo)
    {
        string
            F7 = "";
        int RttIdTo = 0;
            // Only simple-style destinations count, and the first one met fixes the target table;
            // later mappings to other tables are skipped. Example: (table 4, field 10), (table 7,
            // field 11), (table 4, field 12) yields rttTo 4 and the columns F10 and F12. If there
            // is no simple mapping, rttTo becomes 0 and an empty string is returned.
            foreach (CESType_wftDataTran tran in this)
            {
                if (tran.Style_To != CESEnum_TabStyle.simple)
                    continue;
                if (RttIdTo == 0)
                    RttIdTo = tran.RttIdTo;
                if (tran.RttIdTo != RttIdTo)
                    continue;
                Pubfunc.f_appItemToList(String.Format("F{0}", tran.RtfIdTo), ref F7, ",", false);
            }
            rttTo = RttIdTo;
            return F7;
    }
    /// <summary>
    /// //相对_from_excel_to_rt
    /// </summary>
    /// <param name="curRid"></param>
    /// <returns></returns>
    internal List<int> getFlds_rt_for_CurForm(int curRid)
    {
        List<int> vcs = new List<int>();
        //相对_from_excel_to_rt
        foreach (CESType_wftDataTran tran in this)
        {
            
            // Duplicates are kept and the order follows the list.
            if (tran.RttIdTo != curRid)
                continue;
            vcs.Add(tran.RtfIdTo);
        }
        return vcs;
    }

    internal List<int> GetAllDistinctRttIdTos
    {
        get
        {
            List<int> vcs = new List<int>();
           
            foreach (CESType_wftDataTran tran in this)
            {
                // The Contains check keeps first-seen order with no repeats; each read of the
                // property builds a new list.
                if (!vcs.Contains(tran.RttIdTo))
                   vcs.Add( tran.RttIdTo);
            }
            return vcs;
        }
    }

    /// <summary>
    /// 把作者信息导出到xml
    /// </summary>
    /// <param name="doc"></param>
    /// <returns></returns>
    internal XmlElement GetXML(XmlDocument doc)
    {
        //<DataTrans>
        //    <DataTran rtfIdFromName=”PAR1.针对的问题” ToRttName="当时采取的措施" rtfIdToName="母表的字段名称"    rtfIdTo=N087"/> 
        //</DataTrans>
        try
        {
            XmlElement nDataTrans = doc.CreateElement("DataTrans");

            // 输出格式：
            XmlElement nOne = null;

            foreach (CESType_wftDataTran all in this)
            {
                nOne = doc.CreateElement("DataTran");
                nDataTrans.AppendChild(nOne);
                nOne.SetAttribute("ifIndex", all.IfIndex.ToString());
                // When DtNameFrom is empty, the stored name is RtfNameFrom alone. TransLoad keeps
                // the whole attribute in RtfNameFrom and splits it only for the lookup, so a
                // loaded entry saves again with the same text.
                nOne.SetAttribute("rtfIdFromName", String.IsNullOrEmpty(all.DtNameFrom) ? all.RtfNameFrom : String.Format("{0}.{1}", all.DtNameFrom, all.RtfNameFrom));
                nOne.SetAttribute("ToDTName", all.DtName);
                nOne.SetAttribute("rtfIdToName", all.RtfNameTo);
                // rtfIdTo is written as a number; TransLoad reads it back only when bSaveToXml is
                // true.
                nOne.SetAttribute("rtfIdTo", all.RtfIdTo.ToString());

            }

            return nDataTrans;
        }
        catch (Exception ex)
        {
            throw (ex);
        }
    }   // function saveToXml

    internal void TransLoad(XmlElement nRoot, string strFld, ESRtTables vcRts, bool bSaveToXml=false)
    {
        // The list is cleared before reading, so afterwards it holds only entries taken from
        // nRoot.
        this.Clear();

        CESType_wftDataTran dataT = null;
        string sTable = "", sFld = "";
        ESRtField vcFld = null;
        foreach (XmlElement nLevel in nRoot.ChildNodes)
        {
            dataT = new CESType_wftDataTran();
            dataT.IfIndex = Pubfunc.getNodeAttr(nLevel, "ifIndex", 0);
            dataT.RtfNameFrom = Pubfunc.getNodeAttr(nLevel, "rtfIdFromName", "");
            dataT.RtfNameTo = Pubfunc.getNodeAttr(nLevel, "rtfIdToName", "");
            dataT.DtName = Pubfunc.getNodeAttr(nLevel, "ToDTName", "");

            if (bSaveToXml)
            {
                dataT.RtfIdTo = Pubfunc.getNodeAttr(nLevel, "rtfIdTo", 0);
            }

            // The source name is split at the dot into table and field names for FindFld. Mappings
            // whose source no longer resolves are dropped, and RtfIdFrom always comes from the
            // current table definitions rather than from the XML.
            Pubfunc.SplitStr(dataT.RtfNameFrom, ".", ref sTable, ref sFld);

            vcFld = vcRts.FindFld(sTable, sFld);
            if (vcFld == null)
                continue;

            dataT.RtfIdFrom = vcFld.Id;
            // Added through the base list's Add, not through the keyed Add defined above.
            base.Add(dataT);
        }   // for each  AuthScope
    }   // function loadFromXml
}   // class cWftDataTrans
