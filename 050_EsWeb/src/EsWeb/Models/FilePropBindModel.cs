using System;
using System.Web;

namespace EsWeb.Models
{
    /// <summary>
    /// 文件属性绑定Model
    /// </summary>
    public class FilePropBindModel
    {
        /// <summary>
        /// 绑定类型
        /// </summary>
        // 文件属性绑定类型
        public FilePropType Type { get; set; }

        /// <summary>
        /// 存放rtfid
        /// </summary>
        // 文件属性存放rtfId
        public int BindRtfId { get; set; }
    }
}
