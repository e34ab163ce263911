using MiviBex.Common;

namespace MiviBex.Model
{
    /// <summary>
    /// 报表模板对象类
    /// </summary>
    public class ES_BITemplateModel
    {
        /// <summary>
        /// 获取下载文件链接
        /// </summary>
        public string ExcelServerRCID { get; set; }
        /// <summary>
        /// 获取报表工作簿编号
        /// </summary>
        public string ExcelServerWIID { get; set; }
        /// <summary>
        /// 获取报表工作簿类型
        /// </summary>
        public string ExcelServerRTID { get; set; }

        /// <summary>
        /// The three ExcelServer ids are carried as strings together with the template they belong
        /// to.
        /// </summary>
        public ES_TmpModel Template { get; set; }
    }
}
