/*
 * Keeps a list of rule references, saves them by name only and rebuilds them from the cRules
 * catalogue on load.
 */
using System;
using System.Xml;

/// <summary>
///业务定义-触发方式
/// </summary>
/// 
 [Serializable]
 public class CESType_wftRule
 {
     public Enum_RuleType RuleType;  // 规则类型
     public string RuleId = "";      // 规则编号
     public string RuleName = "";    // 规则名称
     public string RuleOp = "";      // 连接符
 }   // class CESType_wftRule

[Serializable]
 public class cWftRules : BOList<CESType_wftRule>
{
    public void Add(CESType_wftRule item)
    {
        // Entries are keyed by RuleId.
        Add(item.RuleId, item);
    }
    /// <summary>
    /// 把作者信息导出到xml
    /// </summary>
    /// <param name="doc"></param>
    /// <returns></returns>
    internal XmlElement Rule(XmlDocument doc)
    {
        //<Rules>
        //    <Rule  RuleName=""  />         
        //</Rules>

        try
        {
            XmlElement nRules = doc.CreateElement("Rules");

            // 输出格式：
            XmlElement nOne = null;
            foreach (CESType_wftRule all in this)
            {
                nOne = doc.CreateElement("Rule");
                nRules.AppendChild(nOne);
                // Only RuleName is written; RuleLoad recovers the type, id and connector from
                // vcRules.
                nOne.SetAttribute("RuleName", all.RuleName);
            }

            return nRules;
        }
        catch (Exception ex)
        {
            throw (ex);
        }
    }   // function saveToXml

    internal void RuleLoad(XmlElement nRoot, cRules vcRules)
    {
        this.Clear();
      
        CESType_wftRule rule = null;
        String strRuleName = "";
        cRuleBase ruleB = null;

        foreach (XmlElement nLevel in nRoot.ChildNodes)
        {
            strRuleName = Pubfunc.getNodeAttr(nLevel, "RuleName", "");
           // Names with no match in vcRules are dropped. The other fields, the name included, are
           // copied from the catalogue entry, so changes to the catalogue show up on the next
           // load.
           ruleB = vcRules.Item(strRuleName);
           if (ruleB != null)
               {
                    rule = new CESType_wftRule();
                    rule.RuleName = ruleB.RuleName;
                    rule.RuleOp = ruleB.Op;
                    rule.RuleType = ruleB.RuleType;
                    rule.RuleId = ruleB.RuleId;
                    Add(rule);
               }
        }
    }   // function loadFromXml
}   // calss cWftRules
