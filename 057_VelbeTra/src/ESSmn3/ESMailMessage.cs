/*
 * Holds the parts of one outgoing mail: sender address and nickname, recipients, subject, body and
 * a map of attachments. Every member is a plain stored value except Attachments, which creates its
 * dictionary the first time it is read.
 */
using System.Collections.Generic;

namespace ESSmn3
{
    /// <summary>
    /// 要发送的邮件
    /// </summary>
    public class ESMailMessage
    {
        private string from;
        public string From
        {
            get { return from; }
            set { from = value; }
        }
        private string nickName;
        /// <summary>
        /// 发件人昵称
        /// </summary>
        public string NickName
        {
            get { return nickName; }
            set { nickName = value; }
        }
        private string to;
        /// <summary>
        /// 收件人地址，多个以;隔开
        /// </summary>
        public string To
        {
            get { return to; }
            set { to = value; }
        }
        private string subject;
        public string Subject
        {
            get { return subject; }
            set { subject = value; }
        }
        private string body;
        /// <summary>
        /// 邮件正文（支持Html）
        /// </summary>
        public string Body
        {
            get { return body; }
            set { body = value; }
        }
        /// <summary>
        /// 附件键值对：文件路径，文件名
        /// </summary>
        private Dictionary<string, string> attachments;
        /// <summary>
        /// The getter creates an empty dictionary on its first read, so callers can add to it at
        /// once and never get null. The setter is private, so only this class can replace the
        /// instance. Because it is a Dictionary keyed by path, calling Add twice with the same file
        /// path throws ArgumentException, while the indexer overwrites the earlier file name.
        /// </summary>
        public Dictionary<string, string> Attachments
        {
            get 
            {
                if (attachments == null) 
                {
                    attachments=new Dictionary<string,string>();
                }
                return attachments; 
            }
            private set { attachments = value; }
        }

    }
}
