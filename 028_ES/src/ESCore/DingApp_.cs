namespace ESCore
{
    using CLDBCommon;

    /// <summary>
    /// 钉钉应用
    /// </summary>
    public class DingApp_
    {
        #region 字段属性
        /// <summary>
        /// 钉钉应用编号
        /// </summary>
        private int keyValue = 0;
        /// <summary>
        /// 编号
        /// </summary>
	    public int Id { get; set; }
        /// <summary>
        /// 关联应用Id
        /// </summary>
	    public int AppId { get; set; }
        /// <summary>
        /// 数据库
        /// </summary>
	    public string Db { get; set; }
        /// <summary>
        /// 授权方企业的CorpId
        /// </summary>
	    public string CorpId { get; set; }
        /// <summary>
        /// 钉钉中的应用号
        /// </summary>
	    public long AgentId { get; set; }
        /// <summary>
        /// 钉钉中的应用名称
        /// </summary>
	    public string DingAppName { get; set; }
        /// <summary>
        /// 企业内部应用AppSecret
        /// </summary>
	    public string Secret { get; set; }
        /// <summary>
        /// 企业自建应用AppKey
        /// </summary>
	    public string AppKey { get; set; }
        /// <summary>
        /// 企业token
        /// </summary>
	    public string Token { get; set; }
        /// <summary>
        /// 企业EncodingAESKey
        /// </summary>
	    public string EncodingAESKey { get; set; }
        /// <summary>
        /// 自定义角标菜单id
        /// </summary>
	    public int CustomMenu { get; set; }
        /// <summary>
        /// 回调地址
        /// </summary>
	    public string Url { get; set; }
        /// <summary>
        /// 扫码登录
        /// </summary>
	    public bool ScanLogin { get; set; }
        /// <summary>
        /// 是否存在
        /// </summary>
	    public bool Existing { get { return Id != 0; } }
        /// <summary>
        /// Key as last read from or inserted into the table. Id is freely settable, so the
        /// repository writes Id together with this value.
        /// </summary>
        public int Id0 { get { return keyValue; } }
        /// <summary>
        /// Called by the repository after a load and after an insert, so it matches the stored Id.
        /// </summary>
        public void SetKeyValue(int id)
        {
            keyValue = id;
        }
        /// <summary>
        /// String form of the record, set by the repository on load and after an update; empty
        /// until then.
        /// </summary>
        public string Text { get { return text; } }
        private string text = "";
        public void SetText(string s)
        {
            this.text = s;
        }
        #endregion
    }
}
