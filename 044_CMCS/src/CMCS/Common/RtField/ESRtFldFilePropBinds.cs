using System;
using System.Drawing.Design;

namespace CMCS.Common.RtField
{
    /// <summary>
    /// 存储富文本域属性绑定信息（用于序列化保存）
    /// </summary>
    [Serializable]
    public class ESRtFldFilePropBinds : BOList<ESRtFldFilePropBind>
    {

    }
}
