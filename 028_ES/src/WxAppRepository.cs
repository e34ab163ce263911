/*
 * Stores and loads registered Wx app settings in ES_WxApp. Init_ registers the columns and the
 * AgentId and WxAppName alternate keys on MainTable. Lookups set filters and go through GetOne_ or
 * a GetList loop, with GetBo turning each loaded row into a WxApp_. Save2DB and both Delete
 * overloads wrap their work in BeginTrans and CommitTrans, with EndTrans in finally, and Save2DB
 * uses SetBo to copy a WxApp_ into MainTable before inserting or updating. MainTable errors are
 * passed on through SetErr, and exceptions become Customed errors with a false result.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;

/// <summary>    
/// 数据库表ES_WxApp对应的扩展类。    
/// </summary> 
public class WxAppRepository : BOSet
{
    //注册本表相关信息。
    protected override void Init_()
    {
        // Both constructors call Init_ before anything else, so every method finds these
        // registrations in place.
        MainTable.SetTableName("ES_WxApp", "ES_v_WxApp", "微信应用");

        MainTable.AddField("Id", ESDataTypes.Int, "", "编号", 0, true, CESEnum_SysId.SysIdWxApp); // 相当于标识列，下面无需重复定义主键AK
        //系统内部编号类（先注册了应用，然后才知道这个内部编号）
        MainTable.AddField("AppId", ESDataTypes.Int);
        MainTable.AddField("Db", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);
        MainTable.AddField("CorpId", ESDataTypes.String, "", "", 100);
        MainTable.AddField("AgentId", ESDataTypes.Int, "", "微信中的应用号");
        MainTable.AddField("WxAppName", ESDataTypes.String, "", "微信中的应用名称", 100);
        MainTable.AddField("Secret", ESDataTypes.String, "", "", 100);
        MainTable.AddField("AdminSecret", ESDataTypes.String, "", "", 100);
        MainTable.AddField("Token", ESDataTypes.String, "", "", 100);
        MainTable.AddField("EncodingAESKey", ESDataTypes.String, "", "", 100);
        MainTable.AddField("CustomMenu", ESDataTypes.Int);
        MainTable.AddField("RedirectDomain", ESDataTypes.String);
        MainTable.AddField("Url", ESDataTypes.String);
        MainTable.AddField("ScanLogin", ESDataTypes.Int);//扫码登录

        MainTable.AddField("AppType", ESDataTypes.Int);//应用类型

        //操作人字段不用加，因为是给应用自身用的，收集的接入应用后续使用
        //更新时间
        MainTable.AddField("UpdTime", ESDataTypes.DateTime);

        //外部可用的AK，仅仅给一个应用的agentid 唯一性约束，防止重复存储记录。
        MainTable.AddAk("AgentId", 0);
        // The second alternate key; WxAppName is also the column GetOne(string) looks up by.
        MainTable.AddAk("WxAppName", 0);
    }

    //类的构造,没有From参数
    public WxAppRepository()
    {
        Init_();
    }

    /// <summary>
    /// this() registers the fields first. Connect is then called with the ESSystem argument, unlike
    /// the work-item repositories, which call Connect(fromType) alone.
    /// </summary>
    public WxAppRepository(CESTypeConnState fromType)
        : this()
    {
        Connect(fromType, "ESSystem", "");
    }

    #region 拆分函数

    /// <summary>
    /// 获取一个应用
    /// </summary>
    private WxApp_ GetOne_()
    {
        // Runs whatever filters the caller set and maps row 0. It returns null when GetOne returns
        // false, with the error recorded, so callers of the GetOne variants must handle null.
        WxApp_ determResult = null;
        if (MainTable.GetOne("", false))
        {
            determResult = GetBo(0);  //单条记录返回
        }
        else
        {
            SetErr(MainTable.ErrInfo);
        }

        return determResult;
    }

    #endregion


    #region 获取函数

    /// <summary>
    /// 根据AppId获取一个应用信息
    /// </summary>
    /// <param name="appId"></param>
    /// <returns></returns>
    public WxApp_ GetOneByAppId(int appId,int appType = 0,int agentId = 0)
    {
        // ClearErr runs first, so ErrInfo afterwards reflects this lookup only.
        ClearErr();
        ClearValuesAndFilter();

        MainTable.SetFilter("AppId", appId); //自动判断值的类型
        // AppType is always filtered, so the default 0 matches only type-0 apps; e.g.
        // GetOneByAppId(5) looks for AppId 5 and AppType 0 with any AgentId.
        MainTable.SetFilter("AppType", appType);//应用类型
        // An agentId of 0 adds no AgentId filter, so any agent under the app can match.
        if (agentId != 0)
        {
            MainTable.SetFilter("AgentId", agentId);
        }

        return GetOne_();
    }

    /// <summary>
    /// 根据ID获取一个微信应用信息
    /// </summary>
    /// <param name="id"></param>
    /// <returns></returns>
    public WxApp_ GetOne(int id)
    {
        ClearErr();
        ClearValuesAndFilter();

        MainTable.SetFilter("Id", id); //自动判断值的类型

        return GetOne_();
    }

    /// <summary>
    /// 根据应用名称获取一个微信应用信息
    /// </summary>
    /// <param name="name"></param>
    /// <returns></returns>
    public WxApp_ GetOne(string name)
    {
        ClearErr();
        ClearValuesAndFilter();

        MainTable.SetFilter("WxAppName", name); //自动判断值的类型

        return GetOne_();
    }

    /// <summary>
    /// 获取全部微信应用信息
    /// </summary>
    /// <returns></returns>
    public List<WxApp_> GetAll()
    {
        List<WxApp_> wxappList = new List<WxApp_>();
        // With no filter set after clearing, the list covers every row; a failure leaves an empty
        // list and a recorded error.
        ClearValuesAndFilter();

        if (MainTable.GetList())
        {
            for (Int32 i = 0; i < MainTable.RecordNum; i++)
            {
                wxappList.Add(GetBo(i));
            }
        }
        else
        {
            SetErr(MainTable.ErrInfo);
        }

        return wxappList;
    }

    /// <summary>
    /// 根据AppId获取全部微信应用信息
    /// </summary>
    /// <param name="appId"></param>
    /// <returns></returns>
    public List<WxApp_> GetAll(int appId)
    {
        List<WxApp_> wxappList = new List<WxApp_>();
        ClearValuesAndFilter();

        // Unlike GetOneByAppId, this adds no AppType filter, so apps of every type under appId are
        // returned.
        MainTable.SetFilter("AppId", appId);

        if (MainTable.GetList())
        {
            for (Int32 i = 0; i < MainTable.RecordNum; i++)
            {
                wxappList.Add(GetBo(i));
            }
        }
        else
        {
            SetErr(MainTable.ErrInfo);
        }

        return wxappList;
    }

    #endregion

    #region 保存数据

    /// <summary>
    /// 存储一个应用的信息。
    /// 存储前没有调用 GetOneXXX函数来获取原来的值。
    /// </summary>
    /// <param name="wxapp"></param>
    /// <returns></returns>
    public bool Save2DB(WxApp_ wxapp)
    {
        // BeginTrans sets isInTrans_, and EndTrans in finally receives it on every exit: the early
        // false returns, the commit return and the catch.
        bool isInTrans_ = false;
        try
        {
            BeginTrans(ref isInTrans_);

            ClearValuesAndFilter();
            // SetBo loads every column from wxapp, including Id together with its Id0 value,
            // before the insert or update reads them.
            SetBo(wxapp);

            // Existing chooses between insert and update. The record is not re-read first, so
            // wxapp must carry every value to be stored.
            if (!wxapp.Existing)
            {
                //这里没有处理唯一性验证的存储错误，唯一性破坏是能够识别为MainTable.ErrInfo.TypeErr是CESEnum_ErrType.DBUKError
                // 更新前检查唯一性约束，AddiOpsUKs_参数input写死为""了，静态程序UK不能包含所有录入的Input系统Id.

                // 存储前不调用GetOne函数获取原来的值，因此这里不设置原值为空值

                if (!MainTable.Add2DB(-1, "", true))
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }

                //32位整形Id类字段设置为自增字段时，应该使用下面的语句来获取自增字段值
                wxapp.Id = MainTable.GetFldValue<Int32>("Id");
                // After the insert, MainTable holds the generated Id. It is copied into both Id
                // and the key value so that a later Delete(wxapp), which filters on Id, finds this
                // row.
                wxapp.SetKeyValue(MainTable.GetFldValue<Int32>("Id"));
            }
            else
            {
                // The update writes only these columns. Id, AppId, Db, WxAppName and AppType keep
                // their stored values, so changing them on an existing WxApp_ has no effect
                // through Save2DB.
                string fldNameList_ = "CorpId,AgentId,Secret,AdminSecret,Token,EncodingAESKey,CustomMenu,RedirectDomain,Url,UpdTime,ScanLogin";

                // 更新前检查唯一性约束，AddiOpsUKs_参数input写死为""了，静态程序UK不能包含所有录入的Input系统Id.
                if (!MainTable.Update2DB(-1, "", fldNameList_))
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }

                
            }
            

            // The result of CommitTrans is returned directly, so a failed commit also yields
            // false.
            return CommitTrans(ref isInTrans_);

        }
        catch (System.Exception ex)
        {
            // 可能存在唯一性约束的数据错误，这里应该结构化方式获取错误原因
            SetErr("Error in WxAppRepository.Save2DB: " + ex.Message, CESEnum_ErrType.Customed);
            // This path reports only the exception message typed as Customed, not a structured
            // MainTable error type.
            return false;

        }
        finally
        {
            EndTrans(isInTrans_);
        }

    }

    /// <summary>
    /// 删除一个应用的信息。
    /// </summary>
    /// <param name="wxapp"></param>
    /// <returns></returns>
    public bool Delete(WxApp_ wxapp)
    {
        bool isInTrans_ = false;
        try
        {
            BeginTrans(ref isInTrans_);

            ClearValuesAndFilter();
            // Only Id is used; a null wxapp throws here inside the try and ends as a Customed
            // error with false.
            MainTable.SetFilter("Id", wxapp.Id);

            if (!MainTable.Delete(true, 0, -1))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }

            return CommitTrans(ref isInTrans_);
        }
        catch (System.Exception ex)
        {
            SetErr("Error in WxAppRepository.Delete: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(isInTrans_);
        }
    }

    /// <summary>
    /// 根据编号删除一个应用的信息。
    /// </summary>
    /// <param name="id"></param>
    /// <returns></returns>
    public bool Delete(int id)
    {
        bool isInTrans_ = false;
        try
        {
            BeginTrans(ref isInTrans_);

            ClearValuesAndFilter();
            // Same steps as Delete(WxApp_), keyed directly on id.
            MainTable.SetFilter("Id", id);

            if (!MainTable.Delete(true, 0, -1))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }

            return CommitTrans(ref isInTrans_);
        }
        catch (System.Exception ex)
        {
            SetErr("Error in WxAppRepository.Delete: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(isInTrans_);
        }
    }

    /// <summary>
    /// 将一个BO的属性设置给MainTable.
    /// </summary>
    /// <param name="wxapp"></param>
    private void SetBo(WxApp_ wxapp)
    {
        // Id is the only column given a second value, Id0, along with its current value.
        MainTable.SetFldValue("Id", wxapp.Id, wxapp.Id0);
        MainTable.SetFldValue("AppId", wxapp.AppId);
        MainTable.SetFldValue("Db", wxapp.Db);
        MainTable.SetFldValue("CorpId", wxapp.CorpId);
        MainTable.SetFldValue("AgentId", wxapp.AgentId);
        MainTable.SetFldValue("WxAppName", wxapp.WxAppName);
        MainTable.SetFldValue("Token", wxapp.Token);
        MainTable.SetFldValue("EncodingAESKey", wxapp.EncodingAESKey);
        MainTable.SetFldValue("Secret", wxapp.Secret);
        MainTable.SetFldValue("AdminSecret", wxapp.AdminSecret);
        MainTable.SetFldValue("CustomMenu", wxapp.CustomMenu);
        MainTable.SetFldValue("RedirectDomain", wxapp.RedirectDomain);
        MainTable.SetFldValue("Url", wxapp.Url);
        // Stored as 1 or 0; GetBo reads only 1 back as true.
        MainTable.SetFldValue("ScanLogin", wxapp.ScanLogin ? 1 : 0);//扫码登录
        MainTable.SetFldValue("AppType", wxapp.AppType);//应用类型
        MainTable.SetFldValue("UpdTime", wxapp.UpdTime);
    }

    /// <summary>
    /// 将一条业务记录创建为一个BO， index代表记录索引。
    /// </summary>
    /// <param name="index"></param>
    private WxApp_ GetBo(Int32 index = 0)
    {
        WxApp_ wxapp = new WxApp_();
        // The key value and Id both come from the Id column, matching what Save2DB sets after an
        // insert.
        wxapp.SetKeyValue(MainTable.GetFldValue<Int32>("Id", index));
        wxapp.Id = MainTable.GetFldValue<Int32>("Id", index);
        wxapp.AppId = MainTable.GetFldValue<Int32>("AppId", index);
        wxapp.Db = MainTable.GetFldValue<string>("Db", index);
        wxapp.CorpId = MainTable.GetFldValue<string>("CorpId", index);
        wxapp.AgentId = MainTable.GetFldValue<Int32>("AgentId", index);
        wxapp.WxAppName = MainTable.GetFldValue<string>("WxAppName", index);
        wxapp.Token = MainTable.GetFldValue<string>("Token", index);
        wxapp.EncodingAESKey = MainTable.GetFldValue<string>("EncodingAESKey", index);
        wxapp.Secret = MainTable.GetFldValue<string>("Secret", index);
        wxapp.AdminSecret = MainTable.GetFldValue<string>("AdminSecret", index);
        wxapp.CustomMenu = MainTable.GetFldValue<Int32>("CustomMenu", index);
        wxapp.RedirectDomain = MainTable.GetFldValue<string>("RedirectDomain", index);
        wxapp.Url = MainTable.GetFldValue<string>("Url", index);
        // Any stored value other than 1, for example 0 or 2, becomes false.
        wxapp.ScanLogin = MainTable.GetFldValue<Int32>("ScanLogin", index) == 1;
        wxapp.AppType = MainTable.GetFldValue<Int32>("AppType", index);
        wxapp.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", index);

        // SetText receives MainTable.ToString for this row, called with "," as the third argument.
        wxapp.SetText(MainTable.ToString(index, "", ","));

        return wxapp;
    }
    #endregion
}
