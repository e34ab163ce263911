namespace PELLEVIA
{
    /// <summary>
    /// Names of the strings the forms load through ResourceControl.LoadResString: each is looked up in the
    /// program's string table by its own name.
    /// </summary>
    public static class ResourceID
    {
        public const string IDS_CE20_ERROR_DESC = "IDS_CE20_ERROR_DESC";
        public const string IDS_CE20_ERROR_INFO_CLRVER = "IDS_CE20_ERROR_INFO_CLRVER";
        public const string IDS_CE20_ERROR_INFO_CONN = "IDS_CE20_ERROR_INFO_CONN";
        public const string IDS_CE20_ERROR_INFO_CONN_DOMAIN = "IDS_CE20_ERROR_INFO_CONN_DOMAIN";
        public const string IDS_CE20_ERROR_INFO_CONN_LOCAL = "IDS_CE20_ERROR_INFO_CONN_LOCAL";
        public const string IDS_CE20_ERROR_INFO_DATE = "IDS_CE20_ERROR_INFO_DATE";
        public const string IDS_CE20_ERROR_INFO_ENG = "IDS_CE20_ERROR_INFO_ENG";
        public const string IDS_CE20_ERROR_INFO_OS = "IDS_CE20_ERROR_INFO_OS";
        public const string IDS_CE20_ERROR_INFO_OSVER = "IDS_CE20_ERROR_INFO_OSVER";
        public const string IDS_CE20_ERROR_INFO_REGION = "IDS_CE20_ERROR_INFO_REGION";
        public const string IDS_CE20_ERROR_INFO_TITLE = "IDS_CE20_ERROR_INFO_TITLE";
        public const string IDS_CE20_ERROR_INFO_USRNAME = "IDS_CE20_ERROR_INFO_USRNAME";
        public const string IDS_CE20_ERROR_NUMBER = "IDS_CE20_ERROR_NUMBER";
        public const string IDS_HIDE_DETAIL_ERROR_BTN = "IDS_HIDE_DETAIL_ERROR_BTN";
        public const string IDS_INVALID_INPUT_GROUP_NAME = "IDS_INVALID_INPUT_GROUP_NAME";
        public const string IDS_SHOW_DETAIL_ERROR_BTN = "IDS_SHOW_DETAIL_ERROR_BTN";
    }
}
