/*
 * Maps WxMp objects to account rows through the BOSet base, connecting with "ESSystem". GetAll
 * optionally narrows rows by EsAppId, GetOne fetches by Id, and Save inserts or updates depending
 * on whether Id is 0. Each call first clears MainTable's values and filters, so calls on one
 * instance do not leak filters into each other. Writes are wrapped in a transaction that is always
 * ended in finally. Errors come back as false or null, with exception text recorded through
 * SetErr.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;

public class WxMpRepository : BOSet
{
    #region 构造与初始化
    public WxMpRepository()
        : base()
    {
        Init_();
    }

    public WxMpRepository(CESTypeConnState b)
        : this()
    {
        this.Connect(b);
    }

    public void Connect(CESTypeConnState st)
    {
        // Passes "ESSystem" as the second argument, matching the last argument given to
        // SetTableName in Init_.
        this.Connect(st, "ESSystem");
    }



    protected override void Init_()
    {
        // Registers ES_WxMp together with the second name ES_v_WxMp and "ESSystem".
        MainTable.SetTableName("ES_WxMp", "ES_v_WxMp", "", "", "ESSystem");
        #region 字段
        MainTable.AddField("Id", ESDataTypes.INT, "", "", 0, true, CESEnum_SysId.SysIdWxMp);

        MainTable.AddField("Name", ESDataTypes.CHAR, "", "", 50, false);

        MainTable.AddField("EsAppId", ESDataTypes.INT, "", "", 0, false);

        MainTable.AddField("MpType", ESDataTypes.INT, "", "", 0, false);

        MainTable.AddField("WxAccount", ESDataTypes.CHAR, "", "", 256, false);

        MainTable.AddField("WxAppId", ESDataTypes.CHAR, "", "", 256, false);

        MainTable.AddField("WxAppSecret", ESDataTypes.CHAR, "", "", 256, false);

        MainTable.AddField("Token", ESDataTypes.CHAR, "", "", 200, false);

        MainTable.AddField("EncodingAESKey", ESDataTypes.CHAR, "", "", 500, false);

        MainTable.AddField("Url", ESDataTypes.CHAR, "", "", 256, false);

        MainTable.AddField("DefaultReply", ESDataTypes.CHAR, "", "", 256, false);

        // Db is added with a size of 0, CESEnum_SysId.none and an extra true. GetOne_ reads it,
        // but SetValues_ never writes it, so Save leaves it unchanged.
        MainTable.AddField("Db", ESDataTypes.CHAR, "", "", 0, false, CESEnum_SysId.none, true);

        #endregion
    }
    #endregion

    #region ORM

    WxMp GetOne_(int dsIdx = 0)
    {
        WxMp x = new WxMp();

        x.Id = MainTable.GetFldValue<int>("Id", dsIdx);
        // Records the loaded key so that SetValues_ can send it next to Id in the four-argument
        // SetFldValue call.
        x.Id_0 = x.Id;

        x.Name = MainTable.GetFldValue<string>("Name", dsIdx);

        x.EsAppId = MainTable.GetFldValue<int>("EsAppId", dsIdx);

        x.MpType = MainTable.GetFldValue<int>("MpType", dsIdx);

        x.WxAccount = MainTable.GetFldValue<string>("WxAccount", dsIdx);

        x.WxAppId = MainTable.GetFldValue<string>("WxAppId", dsIdx);

        x.WxAppSecret = MainTable.GetFldValue<string>("WxAppSecret", dsIdx);

        x.Token = MainTable.GetFldValue<string>("Token", dsIdx);

        x.EncodingAESKey = MainTable.GetFldValue<string>("EncodingAESKey", dsIdx);

        x.Url = MainTable.GetFldValue<string>("Url", dsIdx);

        x.DefaultReply = MainTable.GetFldValue<string>("DefaultReply", dsIdx);

        x.Db = MainTable.GetFldValue<string>("Db", dsIdx);

        return x;

    }


    void SetValues_(WxMp x, int valueIndex = 0)
    {
        #region 赋值语句

        MainTable.SetFldValue("Id", x.Id, x.Id_0, valueIndex);

        MainTable.SetFldValue("Name", x.Name, valueIndex, false);

        MainTable.SetFldValue("EsAppId", x.EsAppId, valueIndex, false);

        MainTable.SetFldValue("MpType", x.MpType, valueIndex, false);

        MainTable.SetFldValue("WxAccount", x.WxAccount, valueIndex, false);

        MainTable.SetFldValue("WxAppId", x.WxAppId, valueIndex, false);

        MainTable.SetFldValue("WxAppSecret", x.WxAppSecret, valueIndex, false);

        MainTable.SetFldValue("Token", x.Token, valueIndex, false);

        MainTable.SetFldValue("EncodingAESKey", x.EncodingAESKey, valueIndex, false);

        MainTable.SetFldValue("Url", x.Url, valueIndex, false);

        // Db is deliberately absent from this list of writes.
        MainTable.SetFldValue("DefaultReply", x.DefaultReply, valueIndex, false);


        #endregion
    }
    public List<WxMp> GetAll(int appId = -1)
    {
        var xs = new List<WxMp>();
        this.ClearValuesAndFilter();

        // The default -1 skips the filter, so GetAll() returns every account, while any other
        // value keeps only rows with that EsAppId.
        if(appId != -1)
        {
            this.MainTable.SetFilter("EsAppId", appId, "=");
        }

        // Returns an empty list both when the query fails and when nothing matches.
        if (!this.GetList(true, false))
        {
            return xs;
        }

        for (int i = 0; i < this.MainTable.RecordNum; i++)
        {
            xs.Add(this.GetOne_(i));
        }

        return xs;
    }

    public WxMp GetOne(int id)
    {
        this.ClearValuesAndFilter();

        this.MainTable.SetFilter("Id", id, "=");

        // Null means no row was found or the read failed. Only the first result row is mapped.
        if (!this.GetOne())
        {
            return null;
        }

        var x = GetOne_();

        return x;
    }


    public bool Delete(int id)
    {
        bool bTransOpened = false;
        try
        {
            this.BeginTrans(ref bTransOpened);

            this.ClearValuesAndFilter();

            this.MainTable.SetFilter("Id", id, "=");

            // Only rows whose Id matches are removed. A false result from Delete returns before
            // commit, and EndTrans still runs.
            if (!this.Delete())
            {
                return false;
            }
            return this.CommitTrans(ref bTransOpened);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in WxMpRepository.Delete: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTransOpened);
        }
    }

    /// <summary>
    /// 保存
    /// </summary>
    public bool Save(WxMp x)
    {
        bool bTransOpened = false;
        try
        {
            this.BeginTrans(ref bTransOpened);

            // Clearing and filling values happen inside the try, so exceptions from SetValues_ are
            // recorded with SetErr.
            this.ClearValuesAndFilter();


            SetValues_(x);
            if (x.Id == 0)
            {
                if (!this.Add())
                {
                    return false;
                }
                // After Add, the generated key is read back and copied into Id_0 as well, so a
                // second Save on the same object updates that row.
                x.Id = this.MainTable.GetFldValue<int>("Id");
                x.Id_0 = x.Id;
            }
            else
            {
                if (!this.Update())
                {
                    return false;
                }
            }

            // The result of the commit becomes the result of Save. A false commit still reaches
            // EndTrans in finally.
            return this.CommitTrans(ref bTransOpened);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in WxMpRepository.Save: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTransOpened);
        }
    }


    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }

   

    #endregion
}
