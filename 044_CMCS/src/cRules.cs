/*
 * Holds rules in a keyed list, finds one by key or by rule name, reports whether any rule sets an
 * execution condition or parameter, and merges in new rules by RuleId.
 */
using System;
using System.Collections.Generic;


public class cRules:BOList<cRuleBase>
{
    public cRuleBase Item(string key)
    {
        if (ContainsKey(key))
        {
            return base.Item(key);
        }
        else
        {
            // When the key is absent, a linear scan returns the first rule whose RuleName equals
            // it, or null if none matches.
            cRuleBase o = null;
            foreach (cRuleBase item in this)
            {
                if (item.RuleName == key)
                {
                    o = item;
                    break;
                }
            }
            return o;
        }
    }

    public bool HasExecCondSpec()
    {
        foreach (cRuleBase item in this)
        {
            if (!(String.IsNullOrEmpty(item.ExecCondSpec)))
            {
                return true;
            }
        }
        return false;
    }

    public bool HasSpecParam()
    {
        foreach (cRuleBase item in this)
        {
            if (!(String.IsNullOrEmpty(item.SpecParam)))
            {
                return true;
            }
        }
        return false;
    }

    public void AddRange(IEnumerable<cRuleBase> collection)
    {
        foreach (cRuleBase item in collection)
        {
            // A rule whose RuleId is already present is skipped, so existing entries and the first
            // of any duplicates are kept.
            if (!(this.ContainsKey(item.RuleId)))
            {
                this.Add(item.RuleId, item, 0);
            }
        }
    }
}
