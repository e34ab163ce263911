/*
 * Holds one reply rule of an account as a mutable data object, with one backing field per table
 * column plus auto-properties for further columns. Some properties alias the same storage: MpId
 * reads and writes WxMpId, and EndStrTemplate reads and writes ReplyContent, so either name
 * changes one value. KeyAndInputParams is derived on each read from InputParams and RuleKey. The
 * constructor starts with an empty fill list and turns on OtherCanUpd, UseIsNull and NeedInputKey;
 * every other member keeps its language default.
 */
using BriroDor.Public;
using System;
using System.Collections.Generic;

namespace BriroDor.ValueObject
{
    /// <summary>实体类ESWxReplyRule 。(属性说明自动提取数据库字段的描述信息)</summary>
    public class EsWxReplyRule
    {
        #region 字段 Id

        /// <summary>
        /// Zero until assigned, as is every int field in this class.
        /// </summary>
        private int _id;

        /// <summary>主键(自动创建)</summary>
        public int Id
        {
            get { return _id; }
            set { _id = value; }
        }

        #endregion

        #region 字段 WxMpId

        /// <summary>
        /// Shares its storage with MpId, so setting either property changes this one field.
        /// </summary>
        private int _wxMpId;

        /// <summary>微信公众号 关联ESWxMp</summary>
        public int WxMpId
        {
            get { return _wxMpId; }
            set { _wxMpId = value; }
        }

        #endregion

        #region 字段 Name

        private string _name;

        /// <summary>规则名称</summary>
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        #endregion

        #region 字段 ReplyType

        /// <summary>
        /// A plain int with no range check; this class does not define what each value means.
        /// </summary>
        private int _replyType;

        /// <summary>回复方式</summary>
        public int ReplyType
        {
            get { return _replyType; }
            set { _replyType = value; }
        }

        #endregion

        #region 字段 UseDesc

        private string _useDesc;

        /// <summary>说明</summary>
        public string UseDesc
        {
            get { return _useDesc; }
            set { _useDesc = value; }
        }

        #endregion

        #region 字段 NeedInputKey

        /// <summary>
        /// Starts true through the constructor, whereas UsePersonalRegInfo, AtLogin and Enabled
        /// start false.
        /// </summary>
        private bool _needInputKey;

        /// <summary>需输入关键字</summary>
        public bool NeedInputKey
        {
            get { return _needInputKey; }
            set { _needInputKey = value; }
        }

        #endregion

        #region 字段 RuleKey

        /// <summary>
        /// Feeds KeyAndInputParams, so changing it changes that property's next read.
        /// </summary>
        private string _ruleKey;

        /// <summary>规则关键字 关联ESWxRuleKey</summary>
        public string RuleKey
        {
            get { return _ruleKey; }
            set { _ruleKey = value; }
        }

        #endregion

        #region 字段 InputParams

        /// <summary>
        /// Stored as a single string; nothing in this class splits the comma list or checks it.
        /// </summary>
        private string _inputParams;

        /// <summary>关键字 多个以,分隔</summary>
        public string InputParams
        {
            get { return _inputParams; }
            set { _inputParams = value; }
        }

        #endregion

        #region 字段 Dts

        private string _dts;

        /// <summary>数据表</summary>
        public string Dts
        {
            get { return _dts; }
            set { _dts = value; }
        }

        #endregion

        #region 字段 Filter

        private string _filter;

        /// <summary>数据过滤条件</summary>
        public string Filter
        {
            get { return _filter; }
            set { _filter = value; }
        }

        #endregion

        #region 字段 CreUId

        private int _creUId;

        /// <summary>创建者 关联ESCMOp</summary>
        public int CreUId
        {
            get { return _creUId; }
            set { _creUId = value; }
        }

        #endregion

        #region 字段 CreUName

        private string _creUName;

        /// <summary>创建人</summary>
        public string CreUName
        {
            get { return _creUName; }
            set { _creUName = value; }
        }

        #endregion

        #region 字段 CreTime

        /// <summary>
        /// Holds DateTime.MinValue until assigned; UpdTime behaves the same way.
        /// </summary>
        private DateTime _creTime;

        /// <summary>创建时间</summary>
        public DateTime CreTime
        {
            get { return _creTime; }
            set { _creTime = value; }
        }

        #endregion

        #region 字段 UpdUId

        private int _updUId;

        /// <summary>修改者 关联ESCMOp</summary>
        public int UpdUId
        {
            get { return _updUId; }
            set { _updUId = value; }
        }

        #endregion

        #region 字段 UpdUName

        private string _updUName;

        /// <summary>修改人</summary>
        public string UpdUName
        {
            get { return _updUName; }
            set { _updUName = value; }
        }

        #endregion

        #region 字段 UpdTime

        private DateTime _updTime;

        /// <summary>修改时间</summary>
        public DateTime UpdTime
        {
            get { return _updTime; }
            set { _updTime = value; }
        }

        #endregion

        #region 字段 OtherCanUpd

        private bool _otherCanUpd;

        /// <summary>其他人可修改</summary>
        public bool OtherCanUpd
        {
            get { return _otherCanUpd; }
            set { _otherCanUpd = value; }
        } 

        #endregion

        #region 字段 UseIsNull

        /// <summary>
        /// Starts true through the constructor, as does OtherCanUpd.
        /// </summary>
        private bool _useIsNull;

        /// <summary>当查询结果为空时使用</summary>
        public bool UseIsNull
        {
            get { return _useIsNull; }
            set { _useIsNull = value; }
        } 

        #endregion

        #region 附加回复

        /// <summary>
        /// Also read and written through EndStrTemplate, so both names address this one value.
        /// </summary>
        private string _replyContent;
        /// <summary>附加回复</summary>
        public string ReplyContent
        {
            get { return _replyContent; }
            set { _replyContent = value; }
        }

        #endregion

        #region 回复使用个人注册信息

        private bool _usePersonalRegInfo;
        /// <summary>回复使用个人注册信息</summary>
        public bool UsePersonalRegInfo
        {
            get { return _usePersonalRegInfo; }
            set { _usePersonalRegInfo = value; }
        }

        #endregion

        #region 字段 Spec

        private string _spec;
        /// <summary>扩展sql</summary>
        public string Spec
        {
            get { return _spec; }
            set { _spec = value; }
        }
        #endregion

        #region 字段 TopN

        /// <summary>
        /// Zero until assigned, and no range check is applied.
        /// </summary>
        private int _topN;
        /// <summary>Top N</summary>
        public int TopN
        {
            get { return _topN; }
            set { _topN = value; }
        } 

        #endregion

        /// <summary> 关键字(和选项) </summary>
        public string KeyAndInputParams
        {
            get
            {
                // Computed fresh on every read by passing the current InputParams and RuleKey to
                // PubSet.AppItemToList with a "|" argument and a true flag. Nothing is cached, and
                // a null in either property is passed straight through.
                return PubSet.AppItemToList(InputParams, RuleKey, "|", true);
            }
        }

        /// <summary>
        /// The columns EsWxReplyRuleManager saves (InsOrUpdFieldNames): the account and the reply template are
        /// stored as MpId and EndStrTemplate.
        /// </summary>
        public int MpId { get { return WxMpId; } set { WxMpId = value; } }
        /// <summary>
        /// Aliases ReplyContent in the same way MpId aliases WxMpId.
        /// </summary>
        public string EndStrTemplate { get { return ReplyContent; } set { ReplyContent = value; } }
        /// <summary>
        /// These auto-properties have no separate backing field and the constructor does not set
        /// them, so the strings start null.
        /// </summary>
        public string No { get; set; }
        public string Note { get; set; }
        public string EndStrMatchRule { get; set; }
        public string EndStrFrom { get; set; }
        public string EndStrOrder { get; set; }
        public string InputWxAttri { get; set; }
        public string SingleExpr { get; set; }
        public string SingleRelaFilter { get; set; }
        public bool AtLogin { get; set; }
        public bool Enabled { get; set; }

        //附加填充字段
        private IEnumerable<EsWxReplyFill> _FillList;
        /// <summary>附加填充字段</summary>
        public IEnumerable<EsWxReplyFill> FillList
        {
            get { return _FillList; }
            set { _FillList = value; }
        }

        /// <summary>实体类EsWxReplyRule构造函数</summary>
        public EsWxReplyRule()
        {
            // An empty list instead of null lets callers enumerate FillList right away, though the
            // setter still accepts null or any other sequence.
            this.FillList = new List<EsWxReplyFill>();
            this.OtherCanUpd = true;
            this.UseIsNull = true;
            this.NeedInputKey = true;
        }

    }//End Class

}//End Namespace
