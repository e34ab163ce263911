using System;
using Newtonsoft.Json;

/// <summary>
/// Im发送队列类
/// </summary>
public class cImq
{
    ///<summary>
    /// 消息ID
    ///</summary>
    public int ImId;

    ///<summary>
    /// 创建时间
    ///</summary>
    public DateTime CreTime;

    ///<summary>
    /// 用户ID
    ///</summary>
    public int UserId;

    ///<summary>
    /// 任务ID
    ///</summary>
    public int TaskId;

    ///<summary>
    /// 应用ID
    ///</summary>
    public int AppId;

    ///<summary>
    /// 消息内容
    ///</summary>
    public string ImBody;

    ///<summary>
    /// 发送时间
    ///</summary>
    public DateTime SendTime;

    ///<summary>
    /// 来源类型(CESEnum_ImQSourceType.Flow表示流程,CESEnum_ImQSourceType.Extend表示扩展)
    ///</summary>
    public CESEnum_ImQSourceType SourceType;

    ///<summary>
    /// 当前来源ID
    ///</summary>
    public string SourceId;

    ///<summary>
    /// 用户Name
    ///</summary>
    public string UserName;

    ///<summary>
    /// 用户login
    ///</summary>
    public string UserLogin;

    ///<summary>
    /// 发送状态
    ///</summary>
    public CESEnum_ImQSendState State;

    ///<summary>
    /// 错误描述
    ///</summary>
    public string ErrDesc;

    ///<summary>
    /// 目标
    ///</summary>
    public CESEnum_ImQTarget Target;

    ///<summary>
    /// 来源显示名称
    ///</summary>
    public string FromDisp;

    ///<summary>
    /// 来源数据库
    ///</summary>
    public string Db;

    public int TargetEnable;


    /// <summary>
    /// 克隆
    /// </summary>
    /// <returns></returns>
    public cImq Clone()
    {
        // Every field is a value type, enum or string, so this field-by-field copy shares no
        // mutable state. A new field must also be added here, or clones lose it.
        var oMsg = new cImq();

        oMsg.ImId = this.ImId;

        oMsg.CreTime = this.CreTime;

        oMsg.UserId = this.UserId;

        oMsg.TaskId = this.TaskId;

        oMsg.AppId = this.AppId;

        oMsg.ImBody = this.ImBody;

        oMsg.SendTime = this.SendTime;

        oMsg.SourceType = this.SourceType;

        oMsg.SourceId = this.SourceId;

        oMsg.UserName = this.UserName;

        oMsg.UserLogin = this.UserLogin;

        oMsg.State = this.State;

        oMsg.ErrDesc = this.ErrDesc;

        oMsg.Target = this.Target;

        oMsg.FromDisp = this.FromDisp;

        oMsg.Db = this.Db;

        oMsg.TargetEnable = this.TargetEnable;

        return oMsg;
    }


    /// <summary>
    /// 转化成字符串
    /// </summary>
    /// <returns></returns>
    public string ToMsgInfo()
    {
        var oMsgInfo = new cMsgInfoNew();
        oMsgInfo.MsgInfo.Body = this.ImBody;
        oMsgInfo.MsgInfo.SourceType = this.SourceType;
        // Flow messages use the task ID as their source, e.g. TaskId 42 becomes "42"; other
        // sources pass SourceId unchanged.
        oMsgInfo.MsgInfo.SourceId = (int)this.SourceType == (int)CESEnum_ImQSourceType.Flow ?
                                        this.TaskId.ToString() : this.SourceId;
        oMsgInfo.MsgInfo.FromDisp = this.FromDisp;
        return oMsgInfo.ToXml();
    }

    /// <summary>
    /// 转化成字符串
    /// </summary>
    /// <returns></returns>
    public string ToJson()
    {
        // These property names become the JSON keys, the fields of CESType_Im that the mobile open
        // interface reads. SourceType is written as its number by default. Unlike ToMsgInfo,
        // SourceId is always SourceId, even for flow messages.
        var oMsgInfo = new
        {
            SourceId = SourceId,
            Db = Db,
            UserLogin = UserLogin,
            SourceType = SourceType,
            ImBody = ImBody,
            TargetEnable = TargetEnable
        };
        return JsonConvert.SerializeObject(oMsgInfo);
    }
} //CLASS END
