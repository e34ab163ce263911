namespace EsWeb.Models
{
    public enum CESEnum_WxType
    {
        /// <summary>
        /// Qy is 0, so it is what an unset value means.
        /// </summary>
        Qy = 0,    //企业号 应用
        Mp = 1     //公众号
    }

    
}
