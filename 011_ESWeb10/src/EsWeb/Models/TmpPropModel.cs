
/*
 * Extends cTmpProp with the form-property page's web flags: web fill, download and print, form
 * center, and two mobile-registration booleans.
 */
namespace EsWeb.Models
{
    /// <summary>
    /// 表单属性页面model
    /// </summary>
    public class TmpPropModel : cTmpProp
    {
        public bool WebFillableEnable { get; set; }

        /// <summary>
        /// 详单可以下载打印
        /// </summary>
        public bool CanDownloadEnable { get; set; }

        public bool WebFormCenterEnable { get; set; }

        /// <summary>
        /// 手机端登记
        /// </summary>
        public bool MbEnableChecked { get; set; }
        public bool MbEnable { get; set; }
    }
}
