/*
 * Configures the base manager for WxReplyConfig rows, read through ViewWxReplyConfig, with only
 * Name, Value and Note written on insert or update.
 */
#region

using BriroDor.Public;
using BriroDor.ValueObject;

#endregion

namespace BriroDor.Models
{
    /// <summary>
    ///     系统配置管理类
    /// </summary>
    public class ExWxReplyConfigManager : EsBOManager<ExWxReplyConfig>
    {
        public ExWxReplyConfigManager()
            : base("", true)
        {
            TableName = "WxReplyConfig";
            ViewName = "ViewWxReplyConfig";

            InsOrUpdFieldNames = "Name,Value,Note";
        }
    }
}
