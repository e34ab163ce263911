/*
 * Turns an incoming text message into a reply string by matching it against stored reply rules for
 * a database. The word before the first space picks a rule by number, and the rest is the
 * parameter.
 */
using System;
using System.Web;
using System.Net.NetworkInformation;
using System.Web.Mvc;
using System.ComponentModel.DataAnnotations;



using ESBasic;


using BriroDor.ValueObject;
using System.Web.SessionState;
using BriroDor.Models;

using ClESRule;

using CLDBCommon;

namespace ObmeNix.Models
{
    public class ReplyRuleAgent
    {
        public static String ApplyQuery(string db, String message, int mpId)
        {
            int n = message.IndexOf(' ');
            string no = "";
            string param = "";
            // For example, "C009 abc" gives no "C009" and param "abc". A message starting with a
            // space has n == 0, so the whole message becomes the number.
            if (n > 0)
            {
                no = message.Substring(0, n);
                param = message.Substring(n + 1).Trim();
            }
            else
            {
                no = message;
            }

            EsWxReplyRuleManager m = new EsWxReplyRuleManager(db);
            EsWxReplyRule rule = m.GetOneByNo(no);
            if (rule == null)//尝试取出一个没有参数定义的规则
            {
                // If no rule has this number, a rule with no input number is used instead, and it
                // still gets the parsed parameter.
                rule = m.GetOneWithoutInputNo();
                if(rule == null)
                {
                    //查找默认回复
                   
                    ExWxReplyConfigManager m2 = new ExWxReplyConfigManager();
                    ExWxReplyConfig config = m2.GetOne(mpId);
                    if (config != null && !string.IsNullOrEmpty(config.DefaultReply))
                    {
                        return config.DefaultReply;
                    }
                    return "请准确填写条码方式！\r\n例如：\r\n PS000232\r\n C009393\r\n 星河条码搜索链接（输入货号左右各2位模糊查询）：http://203.0.113.9/searchcode.html";
                }
            }

            string result = m.Execute(rule, param);
            // An execution error takes precedence over any result, and its description is returned
            // as the reply.
            if (m.Err.HasError())
            {
                return m.Err.ErrDescription;
            }

            if (string.IsNullOrEmpty(result))
            {
                result = "没有相关内容！";
            }

            return result;
        }
    }
}
