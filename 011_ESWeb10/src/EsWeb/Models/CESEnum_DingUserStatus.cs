namespace EsWeb.Models
{
    /// <summary>
    /// Values are 1, 2 and 4. No member is 0, so a default value matches no status.
    /// </summary>
    public enum  CESEnum_DingUserStatus
    {
        subscribe =  1,//已关注

        froze = 2,//已冻结

        unsubscribe = 4 //已退出
    }

    
}
