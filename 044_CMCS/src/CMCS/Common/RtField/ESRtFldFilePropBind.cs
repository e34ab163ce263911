using System;
using System.Drawing.Design;

namespace CMCS.Common.RtField
{
    /// <summary>
    /// 存储绑定信息的值类型
    /// </summary>
    [Serializable]
    public class ESRtFldFilePropBind
    {
        /// <summary>
        /// 绑定类型
        /// </summary>
        private FilePropType _type;

        /// <summary>
        /// 绑定的富文本域ID
        /// </summary>
        private int _bindRtfId;

        /// <summary>
        /// 绑定的富文本域完整名名称（需要显示时用）
        /// </summary>
        private string _bindRtfName;

        /// <summary>
        /// 绑定类型
        /// </summary>
        public FilePropType Type
        {
            // Until set, this is FileName, the enum's first member (value 0); the enum members'
            // order fixes the stored values, so reordering them changes what saved links mean.
            get { return _type; }
            set { _type = value; } 
        }

        /// <summary>
        /// 绑定的富文本域ID
        /// </summary>
        public int BindRtfId
        {
            // Defaults to 0 until assigned; nothing here checks that the ID exists.
            get { return _bindRtfId; }
            set { _bindRtfId = value; }
        }

        /// <summary>
        /// 绑定的富文本域名称（需要显示时用）
        /// </summary>
        public string BindRtfName
        {
            // Stays null until assigned; used only for display, while the link is identified by
            // BindRtfId.
            get { return _bindRtfName; }
            set { _bindRtfName = value; }
        }
    }
}
