/*
 * Enums for prompt and watermark use types, watermark use places and token states; every member
 * has an explicit value, so stored numbers stay fixed.
 */
using CommonLib;
using CLDBCommon;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace CommonLib
{
    public enum CESEnum_WorkSectionPromptUseType
    {
        noUse = 0,
        custom = 1,// 自定义提示
        system = 2 // 系统自动提示
    }

    public enum CESEnum_WaterMarkingUseType
    {
        noUse = 0,
        custom = 1,// 用户自定义设置
        system = 2//系统提示
    }

    // 这个类型记录水印使用的场合
    public enum CESEnum_WaterMarkingUseFor
    {
        customPrint = 0, // 自定义打印
        App = 1,// 主要用于另外的App应用
        Export = 2,// 导出相关的
    }

    /// <summary>
    /// Negative values mark expired (-2) and absent (-1) tokens, so a default-initialised field
    /// reads as Waiting (0).
    /// </summary>
    public enum ESEnum_TokenState
    {
        Expired = -2,
        None = -1,
        Waiting = 0,
        Confirm = 1,
        Success = 2
    }
}
