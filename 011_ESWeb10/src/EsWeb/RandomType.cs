using System;
using System.ComponentModel;

namespace EsWeb
{
    /// <summary>
    /// Flags values are powers of two and can be combined, e.g. Numbers|Letters is 3.
    /// </summary>
    [Flags]
    public enum RandomType
    {
        [Description("数字")]
        Numbers = 1,

        [Description("字母")]
        Letters = 2,

        [Description("汉字")]
        Chinese = 4
    }
}
