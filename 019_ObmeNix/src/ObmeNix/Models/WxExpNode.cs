/*
 * An expression tree node with four public string fields and a data list of child nodes of the
 * same type.
 */
using System.Collections.Generic;

namespace ObmeNix.Models
{
    /// <summary>
    /// 表达式节点
    /// </summary>
    public class WxExpNode
    {
        public string name;
        public string key;
        public string type;
        public string desc;
        // 子节点
        public List<WxExpNode> data;
    }
}
