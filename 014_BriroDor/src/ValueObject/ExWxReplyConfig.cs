/*
 * Holds one account's reply configuration: an Id that its comment says shares key space with
 * ESWxMp, and the default reply text. Until assigned, Id stays zero and DefaultReply stays null.
 */
namespace BriroDor.ValueObject
{
    /// <summary>实体类ESWxReplyConfig 。(属性说明自动提取数据库字段的描述信息)</summary>
    public class ExWxReplyConfig
    {
        #region 字段 Id

        private int _id;
        ///<summary>主键(微信公众号。与ESWxMp共用主键空间)</summary>
        public int Id
        {
            get { return _id; }
            set { _id = value; }
        } 

        #endregion

        #region 字段 DefaultReply

        private string _defaultReply;
        /// <summary>默认回复</summary>
        public string DefaultReply
        {
            get { return _defaultReply; }
            set { _defaultReply = value; }
        } 

        #endregion

        /// <summary>实体类ESWxReplyConfig构造函数</summary>
        public ExWxReplyConfig()
        {
        }
    }//End Class

}//End Namespace
