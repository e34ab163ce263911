namespace EsWeb.Models
{
    /// <summary>
    /// 用户
    /// </summary>
    public class JwtUser
    {
        /// <summary>
        /// 用户唯一标识
        /// </summary>
        public int jti;
        /// <summary>
        /// 会话唯一标识
        /// </summary>
        public string ses;
    }
}
