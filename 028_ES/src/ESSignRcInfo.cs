/*
 * Records which stored signature was applied to which form of a record, together with a hash of
 * the content that was signed. A row is identified by the pair RcId and RtfId, and Save, Delete
 * and GetOne all filter on both. Save is an upsert: it looks the pair up, then inserts or updates
 * inside a transaction. GetListByRcId returns all forms of one record in an ESSignRcInfos keyed
 * "F" plus RtfId. Compare hashes new content with MD5 and checks it against the stored
 * ProtectContent.
 */
using System;
using System.DirectoryServices;
using System.DirectoryServices.Protocols;
using System.Web.Services.Protocols;
using System.Xml.Serialization;
using System.Net.Security;
using System.IO.Compression;
using CLDBCommon;
using NPOI.HSSF.UserModel;
using NPOI.XSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.HSSF.Util;
using NPOI.DDF;
using NPOI.Util;
using NPOI.HSSF.Record;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;


public class ESSignRcInfo : BOItem
{
    public string RcId;
    public int RtfId;
    public string RtId;
    public int RttId;
    public int SignId;
    /// <summary>
    /// 数据变更时设置为真，该标志用于软件不用每次保存之前都去判断该数据是否和数据库中数据保持一致
    /// </summary>
    public bool changed;
    private string protectContent;
    public string ProtectContent { get { return protectContent; } set { protectContent = value; } }

    /// <summary>
    /// BindRtfIds is not set in the constructor, so it stays null until it is assigned or loaded.
    /// </summary>
    public string BindRtfIds;
    
    public ESSignRcInfo()
    {
        RcId = "";
        RtfId = 0;
        RtId = "";
        RttId = 0;
        SignId = 0;
        ProtectContent = "";
        changed = false;
    }

    internal override void RefreshByDB_()
    {
        ExistsInDB = true;
    }
}

/// <summary>
/// Items can be keyed either by the plain RtfId (through Add) or by "F" plus RtfId (as
/// GetListByRcId adds them).
/// </summary>
public class ESSignRcInfos : BOList<ESSignRcInfo> 
{ 
    /// <summary>
    /// 表单数据以RtfId为键加入列表
    /// </summary>
    /// <param name="item"></param>
    new public void Add(ESSignRcInfo item)
    {
        // Because Add and Item hide the base members with new, callers holding a BOList reference
        // get the base behaviour instead.
        base.Add(item.RtfId.ToString(), item);
    }

    /// <summary>
    /// 此处key为表单数据集合时的别名，即string.Format("F{0}",RtfId)
    /// </summary>
    /// <param name="key"></param>
    /// <returns></returns>
    new public ESSignRcInfo Item(string key)
    {
        if (ContainsKey(key))
            return base.Item(key);
        else
        {
            // When the key is missing, a key shaped like "F12" falls back to ItemById(12); any
            // other shape returns null.
            if (key.Substring(0, 1) != "F")
                return null;
            int nRtfId = 0;
            if (!Int32.TryParse(key.Substring(1), out nRtfId))
                return null;
            return ItemById(nRtfId);
        }
    }
}

/// <summary>
/// ES_SignRc 表对应仓库类
/// </summary>
public class ESSignRcRepo : BOSet
{
    /// <summary>
    /// Refreshed from row 0 of MainTable through GetBO_.
    /// </summary>
    private ESSignRcInfo _BO = new ESSignRcInfo();

    public ESSignRcRepo()
    {
        Init_();
    }

    protected override void GetBO_()
    {
        _BO = getER(0);
    }

    protected override void Init_()
    {
        this.SetMainTable("ES_SignRc", "", "", "", "", "");

        this.AddFldInMain("RcId", ESDataTypes.ESVarChar, "", "", 50, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("RtfId", ESDataTypes.ESInt, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("RtId", ESDataTypes.ESVarChar, "", "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("RttId", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("SignId", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("ProtectContent", ESDataTypes.ESVarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("BindRtfIds", ESDataTypes.ESVarChar, "", "", 1000, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
    }

    /// <summary>
    /// Writes one item into the given row of MainTable after clearing the previous values.
    /// </summary>
    private void SetProperty(ESSignRcInfo er, int row = 0)
    {
        ClearValues();

        MainTable.SetFldValue("SignId", er.SignId, row);
        MainTable.SetFldValue("RcId", er.RcId, er.RcId, row);
        MainTable.SetFldValue("RtfId", er.RtfId, er.RtfId, row);
        MainTable.SetFldValue("RtId", er.RtId, row);
        MainTable.SetFldValue("RttId", er.RttId, row);
        MainTable.SetFldValue("ProtectContent", er.ProtectContent, row);
        MainTable.SetFldValue("BindRtfIds", er.BindRtfIds, row);
    }

    /// <summary>
    /// Builds a new item from a MainTable row and marks it as existing in the database.
    /// </summary>
    private ESSignRcInfo getER(int row = 0)
    {
        ESSignRcInfo r = new ESSignRcInfo();
        r.ExistsInDB = true;

        r.SignId = MainTable.GetFldValue<int>("SignId", row);
        r.RcId = MainTable.GetFldValue<string>("RcId", row);
        r.RtfId = MainTable.GetFldValue<int>("RtfId", row);
        r.RtId = MainTable.GetFldValue<string>("RtId", row);
        r.RttId = MainTable.GetFldValue<int>("RttId", row);
        r.ProtectContent = MainTable.GetFldValue<string>("ProtectContent", row);
        r.BindRtfIds = MainTable.GetFldValue<string>("BindRtfIds", row);

        return r;
    }

    /// <summary>
    /// Upserts on the pair RcId and RtfId; the lookup and the write share one transaction.
    /// </summary>
    public bool Save(ESSignRcInfo x)
    {
        bool bBeginTran = false;
        try
        {
            BeginTrans(ref bBeginTran);

            bool bNewAdd = false;

            //先判断唯一标识对应的记录是否存在，如果存在则执行update，如果不存在则执行insert
            ClearValuesAndFilter();
            MainTable.SetFilter("RcId", x.RcId);
            MainTable.SetFilter("RtfId", x.RtfId);
            // Only SignId is fetched, because this lookup only needs RecordNum to choose between
            // insert and update.
            MainTable.GetOne("SignId", false);
            //如果没有找到记录，则需要插入。反之直接update
            bNewAdd = (MainTable.RecordNum == 0);

            // The lookup's filter and values must be cleared before SetProperty, or they would
            // leak into the insert or update.
            ClearValuesAndFilter();
            SetProperty(x);

            if (bNewAdd)
            {
                if (!Add(false, "", true)) return false;
            }
            else
            {
                if (!Update(false, "", false)) return false;
            }

            bool bRetVal = CommitTrans(ref bBeginTran);
            return bRetVal;
        }
        finally
        {
            EndTrans(bBeginTran);
        }
    }

    /// <summary>
    /// Deletes directly through MainTable without opening a transaction here, and returns
    /// MainTable's result.
    /// </summary>
    public bool Delete(string rcId, int rtfId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RcId", rcId);
        MainTable.SetFilter("RtfId", rtfId);
        return MainTable.Delete(true, 0, -1);
    }

    public ESSignRcInfos GetListByRcId(string rcId)
    {
        ESSignRcInfos retSet = new ESSignRcInfos();

        ClearValuesAndFilter();
        MainTable.SetFilter("RcId", rcId);
        // A query failure goes to ThrowError; an empty result returns an empty collection.
        if (!MainTable.GetList(false, "", "", false, 0, false))
            ThrowError(MainTable.ErrInfo);
        if (MainTable.RecordNum == 0)
            return retSet;

        ESSignRcInfo tmpRec;

        for (int i = 0; i < MainTable.RecordNum; i++ )
        {
            tmpRec = new ESSignRcInfo();
            tmpRec = getER(i);
            // The key is "F" plus RtfId, which ESSignRcInfos.Item looks up directly.
            retSet.Add("F" + tmpRec.RtfId.ToString(), tmpRec);
        }

        return retSet;
    }

    /// <summary>
    /// Reads the row for the pair and maps row 0 of the result.
    /// </summary>
    public ESSignRcInfo GetOne(string rcId, int rtfId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RcId", rcId);
        MainTable.SetFilter("RtfId", rtfId);
        if (!MainTable.GetList(false, "", "", false, 0, false))
            ThrowError(MainTable.ErrInfo);

        ESSignRcInfo retSet = getER(0);

        return retSet;
    }
 
    /// <summary>
    /// Compares by value with String.Equals, so the MD5 text from Pubfunc.MD5_Str must match the
    /// stored hash character for character, including case.
    /// </summary>
    public bool Compare(string rcId, int rtfId, string content)
    {
        ESSignRcInfo retSet = GetOne(rcId, rtfId);

        return retSet.ProtectContent.Equals(Pubfunc.MD5_Str(content));
    }
}
