namespace EsWeb.Models
{
    /// <summary>
    /// Undefined is 0, the value an unset field holds.
    /// </summary>
    public enum CESEnum_DingUserGender // 1： 男性， 2： 女性，Undefined：未定义
    {
        Undefined = 0,//未定义 
        male = 1,//男
        female = 2//女
    }

    
}
