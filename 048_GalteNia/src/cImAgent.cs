/// <summary>
/// Holds one cMsgAgent: each Start call creates a new one and replaces any earlier instance, and
/// Dispose releases the current one only if Start has run.
/// </summary>
public class cImAgent 
{
    #region Public Methods (2) 

    /// <summary> 
    /// 测试开始
    /// </summary> 

    public void Start()
    {
        oMsgAgent = new cMsgAgent();

    }

    /// <summary> 
    /// 释放资源
    /// </summary> 
    public void Dispose()
    {
        if (oMsgAgent != null)
        {
            oMsgAgent.Dispose();
        }
    }


    #endregion

    #region Private Attributes (1) 
    private cMsgAgent oMsgAgent;

    #endregion
}
