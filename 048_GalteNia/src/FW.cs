using System;

/// <summary>
/// Fw消息队列类。
/// </summary>
public class FW
{
    ///<summary>
    /// 通知ID
    ///</summary>
    public int NotifyId;

    /// <summary>
    /// 发送时间
    /// </summary>
    public DateTime SendTime;

    public CESEnum_FWSendState SendState;

    /// <summary>
    /// Strings start empty rather than null, so unset fields compare and concatenate without null
    /// checks.
    /// </summary>
    public string DB = "";
     
    public string TodoWis = "";

    public string DoneWis = "";


    public string DeleteWis = "";

    public string SendResult="";


} //CLASS END
