/*
 * Builds the case payload. DataRepCaseToMb holds the title, a read-only flag, the tables and
 * optional operation, tree, rule and form-control settings. ToJson turns these into a Hashtable:
 * each table is converted through its own ToJson, while the other collections are placed as they
 * are. RuleItem is a plain record of id, name, menu flag and type, used by the rule lists.
 */
using System.Collections;
using System.Collections.Generic;
using System.Web;
using EsWeb.Models;

namespace ESWeb10
{
    public class RuleItem
    {
        public string id;
        public string name;
		public bool menu;
        public int type;
    }

    /// <summary>
    /// 返回案卷数据结构：单位表：成员：{int编号,{string(描述全名)：string标题，int样式，int行数，int列数，[]列对象，[][][]行数据（含序号，点击类型，值，显示），}}，
    /// 						  主表：[关联单位编号]
    ///     注：描述全名=字段标题描述limit描述limit描述
    ///         点击类型 =0无效 1=列表 2=处室30chars默认userid3=处室全称4=手写签名5=文件附件
    ///         值和显示是发送前确定String类型
    /// </summary>
    public class DataRepCaseToMb:IClassSendToMb
    {
        public string kk;
        public string title;
        /// <summary>
        /// 显示：true为只读
        /// </summary>
        public bool qryOnly;
        /// <summary>
        /// 数据表：DataTable
        /// </summary>
        public ArrayList tables;
        /// 工作簿ID：{ 操作项名: {参数名: 值,...}...} 
        public Dictionary<string, ArrayList> ops;
        /// <summary>
        /// 库表树参数：
        /// </summary>
        public Hashtable treeSpec;

        /// <summary>
        /// 手动回盘类规则项
        /// </summary>
        public List<RuleItem> rulesManual;

        /// <summary>
        /// 前提校验类规则项
        /// </summary>
        public List<RuleItem> rulesPreSave;
        /// <summary>
        /// 是否允许修改明细表数据（仅限前台，后台始终允许修改）
        /// </summary>
        public bool canDeleteDetails;
        /// <summary>
        /// string:sn（api:fmt::UserId）tableArray:fIds(字段id：0:userid 1:ulr)
        /// </summary>
        public Dictionary<string, EsWeb.Models.FormControlInfo> fcops;

        /// <summary>
        /// The defaults are editable (qryOnly false), detail deletion allowed, and an empty tables
        /// list. The other collections stay null until set.
        /// </summary>
        public DataRepCaseToMb()
        {
            qryOnly = false;
            tables = new ArrayList();
            canDeleteDetails = true;
        }
        /// <summary>
        /// kk, title, qryOnly, tables and canDeleteDetails are always written. ops, treeSpec and
        /// fcops are written only when not null. rulesManual is written only when it holds at least
        /// one item, so an empty list is left out just like null.
        /// </summary>
        public System.Collections.Hashtable ToJson()
        {
            System.Collections.Hashtable hs = new System.Collections.Hashtable();
            hs.Add("kk", kk);
            hs.Add("title", title);
            hs.Add("qryOnly", qryOnly);
            System.Collections.ArrayList tables1 = new System.Collections.ArrayList();
            foreach (IClassSendToMb t in tables)
            {
                tables1.Add(t.ToJson());
            }
            hs.Add("tables", tables1);
            hs.Add("canDeleteDetails", canDeleteDetails);
            if (ops != null)
                hs.Add("ops", ops);
            if (treeSpec != null)
                hs.Add("treeSpec", treeSpec);
            if (rulesManual != null && rulesManual.Count > 0)
                hs.Add("rulesManual", rulesManual);
            if (fcops != null)
                hs.Add("fcops", fcops);
            return hs;
        }
    }
}
