namespace EsWeb.Models
{
    /// <summary>
    /// Same 1, 2, 4 values as CESEnum_DingUserStatus, and 0 has no member.
    /// </summary>
    public enum  CESEnum_WxUserStatus
    {
        subscribe =  1,//已关注

        froze = 2,//已冻结

        unsubscribe = 4//已退出
    }

    
}
