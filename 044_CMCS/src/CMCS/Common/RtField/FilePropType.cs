namespace CMCS.Common.RtField
{
    /// <summary>
    /// 属性绑定类型
    /// </summary>
    public enum FilePropType
    {
        /// <summary>
        /// 文件名
        /// </summary>
        FileName,
        /// <summary>
        /// 扩展名
        /// </summary>
        FileExt,
        /// <summary>
        /// 文件大小
        /// </summary>
        FileLength,
        /// <summary>
        /// 文件修改日期
        /// </summary>
        UpdateTime,
        /// <summary>
        /// md5值
        /// </summary>
        MD5,
        /// <summary>
        /// base64值
        /// </summary>
        Base64
    }
}
