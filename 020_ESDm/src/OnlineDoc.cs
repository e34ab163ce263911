/*
 * Stores the settings of the online document platform as rows of ES_DMOnline and calls the ESWeb
 * service to open a document online. CallOnlineDoc reads the ESWeb address from the home settings
 * and loads the enabled platform row through GetEnableOne, checking that each required setting is
 * filled. It then sends an SM4-encrypted ESOnlineDocReq in the "Sign" header and deserializes an
 * ESOnlineDocResp. It logs the attempt against the document and returns true only when Errcode is
 * 0. UpdateToken stores a new access token and its expiry for one platform.
 */
using System;
using System.Collections.Generic;

using ESBasic;
using ESBasic.ObjectManagement;
using CLDBCommon;





public class ESDmOnline : ESDmBase
{
    public int PlatformId;
    public string Url;
    public string AppKey;
    public string AppSecret;
    public string Account;
    public string AccessToken;
    public DateTime TokenExpDate;
    public bool Enable;


    /// <summary>
    /// Only marks the object as stored; GetLog_ has already set the same flag.
    /// </summary>
    internal override void InitializeState()
    {
        this.ExistsInDB = true;
    }

    public ESDmOnline(){}

    /// <summary>
    /// Compares against local time with a strict less-than, so a token whose expiry equals the
    /// current instant still counts as valid.
    /// </summary>
    public bool TokenIsExpired()
    {
        return this.TokenExpDate < DateTime.Now;
    }

   
}

public class ESDmOnlines : BOList<ESDmOnline>
{
    public ESDmOnlines() 
    { 
    
    }
}

/// <summary>
/// Its schema has no DBMS-specific columns, so unlike the baseline repository its constructors take
/// no DBMS type.
/// </summary>
public class ESDmOnlineRepo : BOSet
{
    public void Connect(CESTypeConnState st)
    {
        base.Connect(st, "", "");

    }
    /// <summary>
    /// Builds the schema only; Connect must be called before any query or update.
    /// </summary>
    public ESDmOnlineRepo()
    {
        this.Init_();
    }

    public ESDmOnlineRepo(CESTypeConnState st)
    {
        this.Init_();
        this.Connect(st);
    }

    protected override void Init_()
    {
        base.SetMainTable("ES_DMOnline", "", "", "", "", "");

        // Key column, and the filter UpdateToken uses to select the platform row.
        base.AddFldInMain("PlatformId", ESDataTypes.Int32, "", "", 0, true);
        base.AddFldInMain("Url", ESDataTypes.String, "", "", 256, false);
        base.AddFldInMain("AppKey", ESDataTypes.String, "", "", 256, false);
        base.AddFldInMain("AppSecret", ESDataTypes.String, "", "", 256, false);
        base.AddFldInMain("Account", ESDataTypes.String, "", "", 256, false);
        base.AddFldInMain("AccessToken", ESDataTypes.String, "", "", 256, false);
        base.AddFldInMain("TokenExpDate", ESDataTypes.DateTime, "", "", 0, false);
        // Stored as an integer; SetValues writes 1 or 0, and GetLog_ treats only 1 as enabled, so
        // a stored 2 reads as false.
        base.AddFldInMain("Enable", ESDataTypes.Int32, "", "", 0, false);
    }

    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }

    private void SetValues(ESDmOnline bl, int row = 0)
    {
        base.MainTable.SetFldValue("PlatformId", bl.PlatformId, row);
        base.MainTable.SetFldValue("Url", bl.Url, row);
        base.MainTable.SetFldValue("AppKey", bl.AppKey, row);
        base.MainTable.SetFldValue("AppSecret", bl.AppSecret, row);
        base.MainTable.SetFldValue("Account", bl.Account, row);
        base.MainTable.SetFldValue("AccessToken", bl.AccessToken, row);
        base.MainTable.SetFldValue("TokenExpDate", bl.TokenExpDate, row);
        base.MainTable.SetFldValue("Enable",  (bl.Enable ? 1 : 0), row);
    }

    private ESDmOnline GetLog_(int row = 0)
    {
        var bl = new ESDmOnline();
        bl.ExistsInDB = true;
        bl.PlatformId = base.MainTable.GetFldValue<int>("PlatformId", row);
        bl.Url = base.MainTable.GetFldValue<string>("Url", row);
        bl.AppKey = base.MainTable.GetFldValue<string>("AppKey", row);
        bl.AppSecret = base.MainTable.GetFldValue<string>("AppSecret", row);
        bl.Account = base.MainTable.GetFldValue<string>("Account", row);
        bl.AccessToken = base.MainTable.GetFldValue<string>("AccessToken", row);
        bl.TokenExpDate = base.MainTable.GetFldValue<DateTime>("TokenExpDate", row);
        bl.Enable = base.MainTable.GetFldValue<int>("Enable", row) == 1;

        return bl;
    }

    /// <summary>
    /// Returns false both when no enabled row exists, with the R1075 message set by GetEnableOne,
    /// and when an exception is caught.
    /// </summary>
    public bool HasEnableOne()
    {
        try
        {
            base.ClearErr();
            base.ClearValuesAndFilter();

            var os = this.GetEnableOne();
            return os != null;
        }
        catch(Exception ee)
        {
            base.SetErr(ee);
            return false;
        }
    }

    public ESDmOnline GetEnableOne()
    {
        base.ClearErr();
        base.ClearValuesAndFilter();

        // Only rows with Enable = 1 match, and only row 0 of the result is mapped below.
        base.MainTable.SetFilter("Enable", 1);

        if (!base.MainTable.GetOne(""))
        {
            return null;
        }

        // An empty result sets the message asking for the interface to be configured, while a
        // failed query returns null without setting an error here.
        if (base.MainTable.RecordNum == 0)
        {
            base.SetErr(ResourceExternal.LoadResString("R1075", "请先配置云文档接口参数"));
            return null;
        }

        var ret = this.GetLog_();
        ret.InitializeState();
        
        return ret;
    }

    /// <summary>
    /// Updates only AccessToken and TokenExpDate on the rows that match PlatformId, because
    /// UpdateByFilter is given just those two columns; the other settings are left as they are.
    /// </summary>
    public bool UpdateToken(int platformId, string token, DateTime expDate)
    {
        bool isOuter = false;
        try
        {
            base.ClearErr();
            base.ClearValuesAndFilter();

            // isOuter is the transaction state shared by reference with CommitTrans, RollbackTrans
            // and EndTrans.
            base.BeginTrans(ref isOuter);

            base.MainTable.SetFilter("PlatformId", platformId);
            base.MainTable.SetFldValue("AccessToken", token);
            base.MainTable.SetFldValue("TokenExpDate", expDate);

            if(!base.MainTable.UpdateByFilter("AccessToken,TokenExpDate"))
            {
                base.SetErr(base.MainTable.ErrInfo);
                return false;
            }
            return base.CommitTrans(ref isOuter);
        }
        catch(Exception ee)
        {
            base.SetErr(ee);
            base.RollbackTrans(ref isOuter);
            return false;
        }
        finally
        {
            base.EndTrans(isOuter);
        }
    }

    public bool CallOnlineDoc(int docId,CesEnum_OnlineDocOp op, ref ESOnlineDocResp resp)
    {
        try
        {
            //首先要获取 ESWebUrl;
            var homeRepo = new ESHomeRepo();
            // The home settings are read over the same connection state as this repository.
            homeRepo.Connect(this.st, "", "");
            var home = homeRepo.GetOne(false);
            if (home == null)
            {
                base.SetErr(homeRepo.ErrInfo);
                return false;
            }

            var webUrl = home.ESWebUrl;
            if (string.IsNullOrEmpty(webUrl))
            {
                base.SetErr(ResourceExternal.LoadResString("1076", "请先到系统管理中设置ESWeb地址"));
                return false;
            }

            // Adds the trailing slash so the later format gives, for a base "x", first "x/" and
            // then "x/OnlineDoc/OnlineRead".
            if(!webUrl.EndsWith("/"))
            {
                webUrl += "/";
            }

            // GetEnableOne has already set the error text when no platform is enabled, so none is
            // added here.
            var plat = this.GetEnableOne();
            if (plat == null)
            {
                return false;
            }

            //然后验证原数据。
            if(string.IsNullOrEmpty( plat.Url))
            {
                base.SetErr(ResourceExternal.LoadResString("1077", "请先设置云文档Url"));
                return false;
            }

            if (string.IsNullOrEmpty(plat.AppKey))
            {
                base.SetErr(ResourceExternal.LoadResString("1078", "请先设置云文档AppKey"));
                return false;
            }
            if (string.IsNullOrEmpty(plat.AppSecret))
            {
                base.SetErr(ResourceExternal.LoadResString("1079", "请先设置云文档AppSecret"));
                return false;
            }

            if(string.IsNullOrEmpty(plat.Account))
            {
                base.SetErr(ResourceExternal.LoadResString("1080", "请先设置云文档Account"));
                return false;
            }

            //然后组织SM4加密文件。
            var req = new ESOnlineDocReq(base.st.db, docId, op, plat);
            var sm4 = req.ToSM4();

            //添加SM4加密后的字段
            var headers = new System.Collections.Generic.Dictionary<string, string>();
            // Carriage returns and line feeds are removed because an HTTP header value cannot
            // contain line breaks.
            headers.Add("Sign", sm4.Replace("\r","").Replace("\n",""));

            //传输这个地址，即可。
            string url;
            string response = "";
            // Only the Read operation sends a request; the response text is what gets deserialized
            // below.
            switch (op)
            {
                case CesEnum_OnlineDocOp.Read:
                    url = string.Format("{0}OnlineDoc/OnlineRead", webUrl);
                    response = ESHttpHelper.Call(url, "", "", headers, "post",true);
                    break;
            }

            // Replaces whatever the caller passed in resp with the service's answer.
            resp = Newtonsoft.Json.JsonConvert.DeserializeObject<ESOnlineDocResp>(response);

            

            //记录日志
            var docRepo = new ESDmDocRepo();
            docRepo.Connect(this.st);
            var doc = docRepo.GetOne(docId, false);
            if (doc != null)
            {
                DmLogHelper.SaveNewLog(this.st, ResourceExternal.LoadResString("R1081", ""), (resp.Errcode == 0 ? "" : resp.Errmsg), doc.DocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, CESENUM_DMLOG_OPTYPE.kDmLogOpOnlineOpen,
            ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1082", "云文档打开 @ ( @ ), 版本号:  @ , 路径:  @"),
                new string[] { doc.DocName, doc.FilenameUser, doc.Version, doc.PathName }), doc.RepositoryId, doc.PathId, "", doc.Revision);
            }


            // A service error is copied into this repository's error so the caller sees the
            // service's own message.
            if (resp.Errcode != 0)
            {
                base.SetErr(resp.Errmsg);
                return false;
            }

            return true;
        }
        catch(Exception ee)
        {
            base.SetErr(ee);
            return false;
        }
    }

    
    



}
