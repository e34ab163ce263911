namespace MiviBex.Common
{
    /// <summary>
    /// 正则表达式
    /// </summary>
    public class RegularExpression
    {
        /// <summary>
        /// 固定电话
        /// </summary>
        public static string TelephoneNumber = @"^(([0\+]\d{2,3}-)?(0\d{2,3})-)?(\d{7,8})(-(\d{3,}))?$";

        /// <summary>
        /// 移动电话
        /// </summary>
        public static string MobilePhoneNumber = @"^(13|15|17|18|14)\d{9}$";

        /// <summary>
        /// 身份证
        /// </summary>
        public static string IDCard = @"(^[1-9]\d{5}(18|19|([23]\d))\d{2}((0[1-9])|(10|11|12))(([0-2][1-9])|10|20|30|31)\d{3}[0-9Xx]$)|(^[1-9]\d{5}\d{2}((0[1-9])|(10|11|12))(([0-2][1-9])|10|20|30|31)\d{2}$)";

        /// <summary>
        /// 邮政编码
        /// </summary>
        public static string PostCode = @"\d{6}";

        /// <summary>
        /// 电子邮箱
        /// </summary>
        public static string Email = @"^[A-Za-z0-9-_.]+@([A-Za-z0-9-_]+[.])+[A-Za-z]{2,4}$";
    }
}
