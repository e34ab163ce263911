using System.Configuration;

namespace ObmeNix.Models
{
    /// <summary>The to-do list's filter operator and the column names of its user view.</summary>
    public static class myConst
    {
        public const string OP_EQUAL = "=";
        public const string FLD_USERID_REAL_NAME = "userId";
        public const string FLD_USERNAME_REAL_NAME = "userName";
    }

    /// <summary>
    /// The work item states that the WeChat user's task list words for the phone, and the resource keys of their phone
    /// wording. The keys are their own names; res holds none of them, so the callers' default words are shown.
    /// </summary>
    public static class WxConstDic
    {
        public const string wi_state0 = "wi_state0", wi_state1 = "wi_state1", wi_state2 = "wi_state2";
        public const string wi_state0_mobile = "wi_state0_mobile", wi_state1_mobile = "wi_state1_mobile", wi_state2_mobile = "wi_state2_mobile";
        public const string wi_state0mobile = "wi_state0mobile", wi_state1mobile = "wi_state1mobile", wi_state2mobile = "wi_state2mobile";
    }

    /// <summary>The user import's messages.</summary>
    public static class CESMsg
    {
        public const string msg_operationSucceed = "操作成功";
    }

    /// <summary>The site's temporary upload folder (FormController keeps the uploaded files there).</summary>
    public static class CSTUploadFilePath
    {
        public const string VTempPath = "/FileSpace/_temp/";
    }

    /// <summary>The site's settings: the WeChat to-do page (appSettings TaskWxWeb, by default the to-do list's action).</summary>
    public static class App
    {
        public static class ConfigInfo
        {
            public static string TaskWxWeb { get { return ConfigurationManager.AppSettings["TaskWxWeb"] ?? "M/Todolist"; } }
        }
    }
}

namespace ObmeNix.Models
{
    /// <summary>A mobile list's kind (MbListRepository.GetOne's type): the form's list, as FormLayoutInfo reads it.</summary>
    public enum CESEnum_MbListType { Forms = 0 }

    /// <summary>A mobile function's link (MbFuncInfo.LinkType): a template, with its workflow (1 is a query).</summary>
    public enum CESEnum_LinkType { WorkFlow = 0 }

    /// <summary>A task field's kind in the work item dealer's query, whose column is read through the hidden look-up, so
    /// the comparison is never reached; no caller or schema shows a button field's number (-1 matches no field).</summary>
    public enum ESEnum_RtFldType { btnFld = -1 }

    /// <summary>A list item's font size: 1 is the normal size, above it larger, below it smaller (CustomHelpers).</summary>
    public enum Enum_ListItemFontSize { 小 = 0, 大 = 2 }
}

namespace EIC
{
    /// <summary>The column name of a field in a query's chart data: F + rtfId, as the core names runtime fields.</summary>
    public static class SystemInfo
    {
        public const string RtfPrefix = "F";
    }
}

namespace ESCore3
{
    /// <summary>Resource keys of the user assignment's results (their own names; the callers give the default text).</summary>
    public static class ESConstDic
    {
        public const string NoMatchField = "NoMatchField";
    }
}
