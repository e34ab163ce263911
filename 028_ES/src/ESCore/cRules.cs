/*
 * Holds rules keyed by rule ID, offers lookup by ID or rule name, reports whether any rule has an
 * execution condition or strategy parameter, and adds rules in bulk while skipping IDs already
 * present.
 */
using System.Collections.Generic;

namespace ESCore
{
    /// <summary>
    /// 规则集合.
    /// </summary>
    public class cRules : BOList<cRuleBase>
    {
        /// <summary>
        /// 根据ID或规则名称取规则对象.
        /// </summary>
        /// <param name="key">ID或规则名称.</param>
        /// <returns>匹配的规则对象，不存在返回null.</returns>
        public cRuleBase Item(string key)
        {
            // An ID match takes priority, so a rule whose name equals another rule's ID is never
            // returned here.
            if (ContainsKey(key))
            {
                return base.Item(key);
            }
            else
            {
                cRuleBase rl = null;
                // Linear scan returning the first rule whose name matches exactly
                // (case-sensitive); null when nothing matches or the collection is empty.
                foreach (cRuleBase item in this)
                {
                    if (item.RuleName == key)
                    {
                        rl = item;
                        break;
                    }
                }
                return rl;
            }
        }

        /// <summary>
        /// 确定当前规则集合中是否存在执行条件，如果有，则设置为真（true）；否则为假（false）。.
        /// </summary>
        /// <returns>如果当前集合存在执行条件，则为真（true）；否则为假（false）。</returns>
        public bool HasExecCondSpec()
        {
            foreach (cRuleBase item in this)
            {
                // Null and empty strings both count as absent; the scan stops at the first rule
                // with a value.
                if (!string.IsNullOrEmpty(item.ExecCondSpec))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// 确定当前规则集合中是否存在执行策略参数，如果有，则设置为真（true）；否则为假（false）。.
        /// </summary>
        /// <returns>如果当前集合存在执行策略参数，则为真（true）；否则为假（false）。</returns>
        public bool HasSpecParam()
        {
            foreach (cRuleBase item in this)
            {
                if (!string.IsNullOrEmpty(item.m_oRuleSpec_Pro))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// 将指定集合的元素添加到规则集合中.
        /// </summary>
        /// <param name="collection">应将其元素添加到 规则集合 中的集合。</param>
        public void AddRange(IEnumerable<cRuleBase> collection)
        {
            foreach (cRuleBase item in collection)
            {
                // Checked per item, so a repeated ID later in the same input is also skipped
                // silently.
                if (!base.ContainsKey(item.RuleId))
                {
                    Add(item.RuleId, item, 0);
                }
            }
        }
    }
}
