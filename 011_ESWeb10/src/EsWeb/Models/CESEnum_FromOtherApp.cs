namespace EsWeb.Models
{
    //字段来源“引用图片库”时使用，即用户在修改用户图片时的引用来源
    public enum CESEnum_FromOtherApp
    {
        /// <summary>
        /// ESApp is 0, so it is what an unset value means.
        /// </summary>
        ESApp = 0,
        Wx = 1,
        Ding = 2,
        Fs = 3
    }

    
}
