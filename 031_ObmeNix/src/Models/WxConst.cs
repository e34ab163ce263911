namespace ObmeNix.Models
{
    /// <summary>The field names of a member in WeChat Work's user list (the JSON that WxUsers.GetAll reads).</summary>
    public static class WxConst
    {
        public const string m_StrWxUser_userid = "userid";
        public const string m_StrWxUser_name = "name";
        public const string m_StrWxUser_department = "department";
        public const string m_StrWxUser_mobile = "mobile";
        public const string m_StrWxUser_email = "email";
    }
}
