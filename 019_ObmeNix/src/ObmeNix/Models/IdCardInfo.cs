namespace ObmeNix.Models
{
	/// <summary>
	/// 二代证基本信息
	/// </summary>
	public class IdCardInfo
    {
        /// <summary>
        /// 姓名
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// 性别
        /// </summary>
        public string Sex { get; set; }

        /// <summary>
        /// 民族
        /// </summary>
        public string Nation { get; set; }

        /// <summary>
        /// 地址
        /// </summary>
        public string Address { get; set; }

        /// <summary>
        /// 签发机关
        /// </summary>
        public string Authority { get; set; }

        /// <summary>
        /// 生日
        /// </summary>
        public string Birth { get; set; }

        /// <summary>
        /// 照片路径(文件)
        /// </summary>
        public string PhotoPath { get; set; }

		/// <summary>
		/// 照片路径(url)
		/// </summary>
		public string PhotoUrl { get; set; }

		/// <summary>
		/// 照片是否有
		/// </summary>
		public string PhotoNo { get; set; }

        /// <summary>
        /// 身份证号
        /// </summary>
        public string IdNum { get; set; }

        /// <summary>
        /// 有效期
        /// </summary>
        public string ValidDate { get; set; }

		/// <summary>
		/// 警告信息,如果是客户端识别的时候，会使用这个警告信息处理采集头像照片部分的url
		/// </summary>
		public string WarnInfos { get; set; }

        /// <summary>
        /// 错误
        /// </summary>
        public string Error { get; set; }
    }
}
