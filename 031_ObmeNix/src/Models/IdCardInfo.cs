namespace ObmeNix.Models
{
    /// <summary>
    /// Text lengths such as C10 or C18 are the sizes given in the field comments; nothing here
    /// checks them.
    /// </summary>
    public class IdCardInfo
    {
        /// <summary>
        /// 姓名	C10
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// 性别	C2
        /// </summary>
        public string Sex { get; set; }
        /// <summary>
        /// 民族	C8
        /// </summary>
        public string Nation { get; set; }
        /// <summary>
        /// 住址	C50
        /// </summary>
        public string Address { get; set; }
        /// <summary>
        /// 发证机关	C50
        /// </summary>
        public string Authority { get; set; }
        /// <summary>
        /// 出生	C10
        /// </summary>
        public string Birth { get; set; }
        /// <summary>
        /// 照片路径	C255
        /// </summary>
        public string PhotoPath { get; set; }
        /// <summary>
        /// 照片URL	C255
        /// </summary>
        public string PhotoUrl { get; set; }
        /// <summary>
        /// 照片编号	C255
        /// </summary>
        public string PhotoNo { get; set; }
        /// <summary>
        /// 身份证号	C18
        /// </summary>
        public string IdNum { get; set; }
        /// <summary>
        /// 身份证有限期
        /// </summary>
        public string ValidDate { get; set; }
        /// <summary>
        /// 温馨提示
        /// </summary>
        public string WarnInfos { get; set; }
        /// <summary>
        /// 错误信息
        /// </summary>
        public string Error { get; set; }
    }
}
