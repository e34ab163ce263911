namespace EsWeb.Models
{
    //此枚举类仅供参考，具体使用请直接用Int
    
    public enum CESEnum_WxUserGender // 1： 男性， 2： 女性，Undefined：未定义
    {
        /// <summary>
        /// Same numbers as CESEnum_DingUserGender, and 0 is Undefined.
        /// </summary>
        Undefined = 0,//未定义
        male = 1,//男
        female = 2//女
    }

    
}
