/*
 * Keeps the formula, data-validation, conditional-format and ifsts content of a WebContent XML
 * document in wc_ tables reached through one IDBAccessor, and keeps the XML and those tables in
 * step when a table grows or shrinks by rows or columns. CreateTab makes the tables.
 * LoadWebContent2DB splits XML whose ver is at most 1 into one-cell nodes, then inserts every part
 * inside one transaction. Most Get methods read the rows back into ESWebFormula, ESWebDv and
 * ESWebFmtCond objects keyed by the "sh-r-c" id that joinId builds. ExpandTableForWeb parses the
 * XML strings and lets ExpandTable0 shift frames, lock cells, sizes, cell and print properties and
 * charts; it then deletes, moves and copies the database rows in that order, all in one
 * transaction. Other helpers copy the wc_ and T tables into a new local database file, pick the
 * conditional formats that touch given cells, and compute each formula's dependency depth.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using CLDBCommon;
using System.Xml;

namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// Every database call goes through the single accessor m_oDba. Only LoadWebContent2DB and
    /// ExpandTableForWeb open and close a transaction, and the private insert, move and delete
    /// helpers run inside it when called from them. InsertFormula opens none of its own.
    /// CopyDbToFile and CopyDB_ work on the accessors passed to them instead of m_oDba.
    /// </summary>
    class WebContentHelper
    {
        #region 全局

        /// <summary>
        /// The accessor is stored as given, with no null check, so a null dba only fails at the
        /// first database call.
        /// </summary>
        internal WebContentHelper(IDBAccessor dba)
        {
            m_oDba = dba;
        }

        IDBAccessor m_oDba;

        /// <summary>
        /// Runs a string holding several statements one at a time by splitting it at every ';',
        /// because the CreateTab methods put each table and its index into one string. Null or
        /// empty input does nothing. The blank piece after the final ';' is still passed to
        /// ExecSql.
        /// </summary>
        void ExcelMultiSql(string sql)
        {
            if (string.IsNullOrEmpty(sql)) return;
            foreach (string item in sql.Split(';'))
            {
                // ExecSql takes the statement by ref, and a foreach iteration variable cannot be
                // passed by ref, so each piece is first copied into a local.
                string s = item;
                m_oDba.ExecSql(ref s);
            }
        }

        /// <summary>
        /// Every table and index is created with 'if not exists', so calling this on a database
        /// that already has them leaves existing rows untouched. No table refers to another by
        /// constraint, so the three calls could run in any order. All of them must have run before
        /// LoadWebContent2DB or any query in this class.
        /// </summary>
        internal void CreateTab()
        {
            CreateTab_fs();
            CreateTab_fcs();
            CreateTab_dvs();
        }

        /// <summary>
        /// wc_fm holds one row per formula and wc_fm_pa one row per formula parameter. The two are
        /// joined on kk, id and t, never through a foreign key. The index on (kk,id,t) is not
        /// unique, so the schema allows two rows with the same key; the dictionary readers below
        /// keep the first one they meet.
        /// </summary>
        private void CreateTab_fs()
        {//fm fm_detail
            StringBuilder sql = new StringBuilder();

            sql.Append(" create table if not exists wc_fm ( ");
            sql.Append(" kk varchar(50) not null ");
            sql.Append(" ,id varchar(50) not null "); //sh-r-c
            sql.Append(" ,t integer null "); //公式类型1公式2数据验证3条件格式
            sql.Append(" ,sh integer null "); //sh
            sql.Append(" ,i integer null "); // 公式序号
            sql.Append(" ,txt text null "); //匹配到的参数1
            sql.Append(" ,txt1 text null "); //匹配到的参数2
            sql.Append(" ,r integer null "); //原来所在r
            sql.Append(" ,c integer null "); //原来所在c
            sql.Append(" ,deep integer null "); //层级深度
            sql.Append(");");
            sql.Append(" create index if not exists IE1_wc_fm ");
            sql.Append(" on wc_fm ");
            sql.Append(" ( ");
            sql.Append(" kk ");
            sql.Append(" ,id ");
            sql.Append(" ,t ");
            sql.Append(" ); ");

            // In wc_fm_pa the _pc columns are integer positions that the move and copy methods
            // shift, while the _pa columns are text. A _pa value starting with '0', '+' or '-' is
            // kept by the final step of MoveFsByRow and MoveFsByCol and makes CopyFs shift the
            // matching _pc. Any other value is overwritten with the _pc number after a move.
            sql.Append(" create table if not exists wc_fm_pa ( ");
            sql.Append(" kk varchar(50) not null ");
            sql.Append(" ,id varchar(50) not null "); //sh-r-c
            sql.Append(" ,t integer null "); //公式类型1公式2数据验证3条件格式
            sql.Append(" ,sh_pc integer null "); //pc sh
            sql.Append(" ,r1_pc integer null "); //pc r1
            sql.Append(" ,c1_pc integer null "); //pc c1
            sql.Append(" ,r2_pc integer null "); //pc r2
            sql.Append(" ,c2_pc integer null "); //pc c2
            sql.Append(" ,r1_pa varchar(20) null "); //pa r1
            sql.Append(" ,c1_pa varchar(20) null "); //pa c1
            sql.Append(" ,r2_pa varchar(20) null "); //pa r2
            sql.Append(" ,c2_pa varchar(20) null "); //pa c2
            sql.Append(" ,i integer null "); // 参数序号
            sql.Append(" ,txt_pa text null "); //原始参数 
            // flag is a scratch marker for the move methods. A statement sets it to 1 on the rows
            // it changed, and later statements that require it to be null or 0 then skip those
            // rows. The method finally sets every flag of the kk back to 0. The inserts in this
            // class never write it, so new rows start with null.
            sql.Append(" ,flag integer null "); //标志
            sql.Append(" ); ");
            sql.Append(" create index if not exists IE1_wc_fm_pa ");
            sql.Append(" on wc_fm_pa ");
            sql.Append(" ( ");
            sql.Append(" kk ");
            sql.Append(" ,id ");
            sql.Append(" ,t ");
            sql.Append(" ); ");

            ExcelMultiSql(sql.ToString());
        }

        /// <summary>
        /// wc_fcs has one row per conditional-format anchor cell and wc_fcs_fc one row per rule of
        /// that anchor, ordered by i. The formulas of those rules live in wc_fm with t 3 or 4.
        /// </summary>
        private void CreateTab_fcs()
        {
            StringBuilder sql = new StringBuilder();

            sql.Append(" create table if not exists wc_fcs ( ");
            sql.Append(" kk varchar(50) not null ");
            sql.Append(" ,id varchar(50) not null "); //sh-r-c
            sql.Append(" ,sh integer null "); //sh
            sql.Append(" ,r integer null "); //原来所在r
            sql.Append(" ,c integer null "); //原来所在c
            sql.Append(" ,xl varchar(10) null "); //xl字符串
            sql.Append(");");
            sql.Append(" create index if not exists IE1_wc_fcs ");
            sql.Append(" on wc_fcs ");
            sql.Append(" ( ");
            sql.Append(" kk ");
            sql.Append(" ,id ");
            sql.Append(" ); ");

            sql.Append(" create table if not exists wc_fcs_fc ( ");
            sql.Append(" kk varchar(50) not null ");
            sql.Append(" ,id varchar(50) not null "); //sh-r-c
            sql.Append(" ,i integer null "); //序号
            sql.Append(" ,type integer null ");
            sql.Append(" ,op integer null ");
            sql.Append(" ,xl varchar(10) null ");
            sql.Append(" ,stopIfTrue integer null ");
            sql.Append(" ,t text null ");
            sql.Append(" ,top text null ");
            // flag does the same scratch job for MoveFcs that wc_fm_pa.flag does for the formula
            // moves.
            sql.Append(" ,flag integer null ");
            sql.Append(");");
            sql.Append(" create index if not exists IE1_wc_fcs_fc ");
            sql.Append(" on wc_fcs_fc ");
            sql.Append(" ( ");
            sql.Append(" kk ");
            sql.Append(" ,id ");
            sql.Append(" ); ");

            // wc_ifsts is the only table with a primary key, (kk,id), so the database rejects a
            // second row with the same id for one kk.
            sql.Append(" create table if not exists wc_ifsts ( ");
            sql.Append(" kk varchar(50) not null ");
            sql.Append(" ,id integer null "); //xml中的id属性，真实id
            sql.Append(" ,nf text null ");
            sql.Append(" ,nfl text null ");
            sql.Append(" ,t integer null ");
            sql.Append(" ,flds text null ");
            sql.Append(" ,d integer null ");
            sql.Append(" ,c integer null ");
            sql.Append(" ,m text null ");
            sql.Append(" ,s text null ");
            sql.Append(" ,primary key (kk,id) ");
            sql.Append(");");

            ExcelMultiSql(sql.ToString());
        }

        /// <summary>
        /// Creates wc_dvs, one row per validated cell keyed by kk and the "sh-r-c" id. The
        /// validation formulas themselves are stored in wc_fm as t 1 and t 2.
        /// </summary>
        private void CreateTab_dvs()
        {//dv
            StringBuilder sql = new StringBuilder();

            sql.Append(" create table if not exists wc_dvs ( ");
            sql.Append(" kk varchar(50) not null ");
            sql.Append(" ,id varchar(50) not null "); //sh-r-c
            sql.Append(" ,sh integer null "); //sh
            sql.Append(" ,r integer null "); //原来所在r
            sql.Append(" ,c integer null "); //原来所在c
            sql.Append(" ,t integer null "); //--type
            sql.Append(" ,op integer null "); //--1输入2选择--[Validation Criteria]--[Validataion Method]
            sql.Append(" ,it varchar(10) null "); //--输入提示标题--[Input Message]--[Input Title]
            sql.Append(" ,im varchar(10) null "); //--输入提示--[Input Message]--[Input Text]
            // as is an SQL keyword, so the column is written in brackets here and in every
            // statement that names it. Rs2ESWebDv reads it back under the plain name "as".
            sql.Append(" ,[as] integer null "); //--是否启用《忽略空白值》
            sql.Append(" ,et varchar(10) null "); //--错误标题--[Error Alert]--[Error Title]
            sql.Append(" ,em varchar(10) null "); //--错误信息--[Error Alert]--[Error Message]
            sql.Append(" ,ib varchar(10) null "); //--1警告2信息 3停止--[Error Alert]@[Style]
            sql.Append(" ,si varchar(10) null "); //--是否显示《显示下箭头》
            sql.Append(" ,se varchar(10) null "); //-是否显示《显示错误提示》
            sql.Append(" ,ime varchar(10) null "); //--是否显示《显示输入信息》
            sql.Append(");");
            sql.Append(" create index if not exists IE1_wc_dvs ");
            sql.Append(" on wc_dvs ");
            sql.Append(" ( ");
            sql.Append(" kk ");
            sql.Append(" ,id ");
            sql.Append(" ); ");

            ExcelMultiSql(sql.ToString());
        }

        /// <summary>
        /// 拆分公式节点
        ///     拆分掉多个区域的公式,拆分掉对整行整列的公式
        /// </summary>
        /// <param name="fs"></param>
        private void SplitFm(ref XmlNode fs)
        {
            // Rebuilds fs in place so that each fm child carries one rc covering one cell, with an
            // i attribute on the rc in output order. The deep clone keeps the source. RemoveAll
            // clears both the children and the attributes of fs before the new fm nodes are
            // appended, so the loop never walks nodes it is adding. A null or childless node is
            // returned unchanged. An fm with no rcs/rc produces no output.
            if (fs == null || fs.HasChildNodes == false) return;
            XmlDocument doc = fs.OwnerDocument;
            XmlNode node1 = fs.CloneNode(true);
            fs.RemoveAll();
            int i = 1;
            //单个公式节点
            XmlNodeList fm_list = node1.SelectNodes("fm/rcs/rc");
            // i keeps counting across all rc nodes of all fm nodes, so the numbers run 1, 2, 3
            // through the rebuilt fs without gaps.
            foreach (XmlNode fm in fm_list)
            {
                int sh = Pubfunc.getNodeAttr(fm, "sh", 0);
                int r1 = Pubfunc.getNodeAttr(fm, "r1", 0);
                int c1 = Pubfunc.getNodeAttr(fm, "c1", 0);
                int r2 = Pubfunc.getNodeAttr(fm, "r2", 0);
                int c2 = Pubfunc.getNodeAttr(fm, "c2", 0);
                int deep = Pubfunc.getNodeAttr(fm, "deep", 0);
                // An fm whose rcs holds one rc naming one cell is copied whole. Any other rc, even
                // a one-cell rc that has siblings, goes through the split loop, so it ends up in
                // an fm of its own.
                if (fm.ParentNode.ChildNodes.Count == 1 && r1 == r2 && c1 == c2)
                {
                    //不用拆分的公式
                    Util.SetAttribute(fm, "i", i);
                    // The i attribute was set on the rc in the clone before
                    // fm.ParentNode.ParentNode is copied, so the copy appended to fs carries it.
                    fs.AppendChild(fm.ParentNode.ParentNode.CloneNode(true));
                    i++;
                    continue;
                }
                //需要拆分的公式
                int j = 0;
                for (int r = r1; r <= r2; r++)
                    for (int c = c1; c <= c2; c++)
                    {
                        // Each cell gets a deep copy of the source rc with r1=r2 and c1=c2 set to
                        // that cell. The adjustments below change only the copy, so the source rc
                        // keeps its original children for the next cell.
                        XmlNode fm_det_clone = fm.CloneNode(true);
                        Util.SetAttribute(fm_det_clone, "i", i);
                        Util.SetAttribute(fm_det_clone, "r1", r);
                        Util.SetAttribute(fm_det_clone, "c1", c);
                        Util.SetAttribute(fm_det_clone, "r2", r);
                        Util.SetAttribute(fm_det_clone, "c2", c);
                        ((XmlElement)fm_det_clone).RemoveAttribute("step");
                        foreach (XmlElement n in fm_det_clone.ChildNodes)
                        {
                            //公式浮动处理
                            if (n.HasAttribute("r1_n") && int.Parse(n.GetAttribute("r1_n")) >= r)
                                Util.SetAttribute(n, "r1", int.Parse(n.GetAttribute("r1")) + j);
                            if (n.HasAttribute("r2_n") && int.Parse(n.GetAttribute("r2_n")) >= r)
                                Util.SetAttribute(n, "r2", int.Parse(n.GetAttribute("r2")) + j);
                            if (n.HasAttribute("c1_n") && int.Parse(n.GetAttribute("c1_n")) >= c)
                                Util.SetAttribute(n, "c1", int.Parse(n.GetAttribute("c1")) + j);
                            if (n.HasAttribute("c2_n") && int.Parse(n.GetAttribute("c2_n")) >= c)
                                Util.SetAttribute(n, "c2", int.Parse(n.GetAttribute("c2")) + j);
                            n.RemoveAttribute("r1_n");
                            n.RemoveAttribute("r2_n");
                            n.RemoveAttribute("c1_n");
                            n.RemoveAttribute("c2_n");
                        }
                        j++;
                        // The new fm is a deep copy of the source fm, so txt, pas and its
                        // attributes come along. Its rcs is emptied and given only the adjusted
                        // rc, then appended to the emptied fs.
                        XmlNode fm_node_new = fm.ParentNode.ParentNode.CloneNode(true);
                        XmlNode rcs_node = fm_node_new.SelectSingleNode("rcs");
                        rcs_node.RemoveAll();
                        rcs_node.AppendChild(fm_det_clone);
                        fs.AppendChild(fm_node_new);
                        i++;
                    }
            }
        }

        /// <summary>
        /// 拆分DVS节点
        ///     拆分掉多个区域的公式
        /// </summary>
        /// <param name="dvsallNode"></param>
        private void SplitDvs(ref XmlNode dvsallNode)
        {
            // Rebuilds dvsallNode with one output dvs per input dvs, each carrying its own t=1 and
            // t=2 validation formulas anchored at its rng cell. As in SplitFm, the deep copy is
            // taken before RemoveAll, so the lookups below still see the original content.
            if (dvsallNode == null || dvsallNode.HasChildNodes == false) return;
            XmlDocument doc = dvsallNode.OwnerDocument;
            XmlNode node1 = dvsallNode.CloneNode(true);
            dvsallNode.RemoveAll();
            //单个公式节点
            XmlNodeList dvs_list = node1.SelectNodes("dvs");
            foreach (XmlNode dvs in dvs_list)
            {
                // Each dvs is cloned before it is changed, so the source tree in node1 stays
                // intact for the lookups other dvs make against it.
                XmlNode _dvs = dvs.CloneNode(true);
                XmlNode rng = _dvs.SelectSingleNode("rng");
                string shId = Util.GetAttribute(rng, "sh");
                string rIdStr = Util.GetAttribute(rng, "r1");
                string cIdStr = Util.GetAttribute(rng, "c1");
                XmlNode dv_fm1 = _dvs.SelectSingleNode("dv/fm[@t=1]");
                // When a dvs has no t=1 formula of its own, it borrows a copy of the first t=1 fm,
                // in document order from any dvs in the source, whose rc on the same sh contains
                // the rng cell (r1<=r<=r2 and c1<=c<=c2). shId, rIdStr and cIdStr are pasted into
                // the XPath text, so they must be numeric for the expression to parse and compare
                // as numbers.
                if (dv_fm1 == null)
                {
                    //dvs没有数据验证的公式
                    XmlNode findNode = node1.SelectSingleNode("dvs/dv/fm[@t=1]/rcs/rc[@sh=" + shId + " and @r1<=" + rIdStr + " and @r2>=" + rIdStr + " and @c1<=" + cIdStr + " and @c2>=" + cIdStr + "]");
                    if (findNode != null)
                    {
                        dv_fm1 = findNode.ParentNode.ParentNode.CloneNode(true);
                        _dvs.SelectSingleNode("dv").AppendChild(dv_fm1);//数据验证的公式 
                    }
                }
                // This step uses only the first pc of the formula's first rc. If the rc's r2
                // exceeds its r1 and the pc has r1_n, each r bound of the pc that is below its _n
                // value moves by the distance from the rc's r1 to this dvs's r1. With rc r1=3,
                // r2=6, rng r1=5, pc r1=10 and r1_n=12: 10 < 12, so r1 becomes 10+5-3 = 12. r2_n
                // must then exist too, because Convert.ToInt64 throws on the empty string that
                // GetAttribute returns for a missing attribute.
                if (dv_fm1 != null && dv_fm1.SelectSingleNode("rcs/rc/pc") != null)
                {
                    XmlElement rc = (XmlElement)dv_fm1.SelectSingleNode("rcs/rc");
                    XmlElement rc_pc = (XmlElement)rc.SelectSingleNode("pc");
                    int r1 = Pubfunc.getNodeAttr(rc_pc, "r1", 0);
                    int c1 = Pubfunc.getNodeAttr(rc_pc, "c1", 0);
                    int r2 = Pubfunc.getNodeAttr(rc_pc, "r2", 0);
                    int c2 = Pubfunc.getNodeAttr(rc_pc, "c2", 0);
                    if (Convert.ToInt64(rc.HasAttribute("r2") ? rc.GetAttribute("r2") : "0") > Convert.ToInt64(rc.GetAttribute("r1")) && rc_pc.Attributes.GetNamedItem("r1_n") != null)
                    {
                        if (r1 < Convert.ToInt64(rc_pc.GetAttribute("r1_n")))
                            r1 = r1 + Convert.ToInt32(rIdStr) - Convert.ToInt32(rc.GetAttribute("r1"));
                        if (r2 < Convert.ToInt64(rc_pc.GetAttribute("r2_n")))
                            r2 = r2 + Convert.ToInt32(rIdStr) - Convert.ToInt32(rc.GetAttribute("r1"));
                    }
                    // The c bounds follow the same rule, using c1_n, c2_n and the distance from
                    // the rc's c1 to the rng c1.
                    if (Convert.ToInt64(rc.HasAttribute("c2") ? rc.GetAttribute("c2") : "0") > Convert.ToInt64(rc.GetAttribute("c1"))
                        && rc_pc.Attributes.GetNamedItem("c1_n") != null)
                    {
                        if (c1 < Convert.ToInt64(rc_pc.GetAttribute("c1_n")))
                            c1 = c1 + Convert.ToInt32(cIdStr) - Convert.ToInt32(rc.GetAttribute("c1"));
                        if (c2 < Convert.ToInt64(rc_pc.GetAttribute("c2_n")))
                            c2 = c2 + Convert.ToInt32(cIdStr) - Convert.ToInt32(rc.GetAttribute("c1"));
                    }
                    // After shifting, an end that fell below its start is raised to it, so r2>=r1
                    // and c2>=c1 hold when the values are written back.
                    if (r2 < r1) r2 = r1;
                    if (c2 < c1) c2 = c1;
                    Util.SetAttribute(rc_pc, "r1", r1);
                    Util.SetAttribute(rc_pc, "c1", c1);
                    Util.SetAttribute(rc_pc, "r2", r2);
                    Util.SetAttribute(rc_pc, "c2", c2);
                }
                // The t=2 formula goes through the same borrow-and-shift steps as the t=1 one
                // above. The two blocks are identical apart from the t value.
                XmlNode dv_fm2 = _dvs.SelectSingleNode("dv/fm[@t=2]");
                if (dv_fm2 == null)
                {
                    XmlNode findNode = node1.SelectSingleNode("dvs/dv/fm[@t=2]/rcs/rc[@sh=" + shId + " and @r1<=" + rIdStr + " and @r2>=" + rIdStr + " and @c1<=" + cIdStr + " and @c2>=" + cIdStr + "]");
                    if (findNode != null)
                    {
                        dv_fm2 = findNode.ParentNode.ParentNode.CloneNode(true);
                        _dvs.SelectSingleNode("dv").AppendChild(dv_fm2);//数据验证的公式 
                    }
                }
                if (dv_fm2 != null && dv_fm2.SelectSingleNode("rcs/rc/pc") != null)
                {
                    XmlElement rc = (XmlElement)dv_fm2.SelectSingleNode("rcs/rc");
                    XmlElement rc_pc = (XmlElement)rc.SelectSingleNode("pc");
                    int r1 = Pubfunc.getNodeAttr(rc_pc, "r1", 0);
                    int c1 = Pubfunc.getNodeAttr(rc_pc, "c1", 0);
                    int r2 = Pubfunc.getNodeAttr(rc_pc, "r2", 0);
                    int c2 = Pubfunc.getNodeAttr(rc_pc, "c2", 0);
                    if (Convert.ToInt64(rc.HasAttribute("r2") ? rc.GetAttribute("r2") : "0") > Convert.ToInt64(rc.GetAttribute("r1")) && rc_pc.Attributes.GetNamedItem("r1_n") != null)
                    {
                        if (r1 < Convert.ToInt64(rc_pc.GetAttribute("r1_n")))
                            r1 = r1 + Convert.ToInt32(rIdStr) - Convert.ToInt32(rc.GetAttribute("r1"));
                        if (r2 < Convert.ToInt64(rc_pc.GetAttribute("r2_n")))
                            r2 = r2 + Convert.ToInt32(rIdStr) - Convert.ToInt32(rc.GetAttribute("r1"));
                    }
                    if (Convert.ToInt64(rc.HasAttribute("c2") ? rc.GetAttribute("c2") : "0") > Convert.ToInt64(rc.GetAttribute("c1"))
                         && rc_pc.Attributes.GetNamedItem("c1_n") != null)
                    {
                        if (c1 < Convert.ToInt64(rc_pc.GetAttribute("c1_n")))
                            c1 = c1 + Convert.ToInt32(cIdStr) - Convert.ToInt32(rc.GetAttribute("c1"));
                        if (c2 < Convert.ToInt64(rc_pc.GetAttribute("c2_n")))
                            c2 = c2 + Convert.ToInt32(cIdStr) - Convert.ToInt32(rc.GetAttribute("c1"));
                    }
                    if (r2 < r1) r2 = r1;
                    if (c2 < c1) c2 = c1;
                    Util.SetAttribute(rc_pc, "r1", r1);
                    Util.SetAttribute(rc_pc, "c1", c1);
                    Util.SetAttribute(rc_pc, "r2", r2);
                    Util.SetAttribute(rc_pc, "c2", c2);
                }
                // The finished copy is appended to the emptied original, so output order follows
                // input order.
                dvsallNode.AppendChild(_dvs);
            }

            // Finally, each dvs's t=1 and t=2 rc is collapsed onto that dvs's own rng r1/c1; the
            // rc's sh attribute is kept as it is. LoadWebContent_fs builds a formula id from its
            // rc's sh, r1 and c1. This collapse therefore gives a borrowed formula the same id as
            // the wc_dvs row, which is how GetAllDvs and GetOneDvs find it.
            foreach (XmlNode dvs in dvsallNode.ChildNodes)
            {
                XmlNode range = dvs.SelectSingleNode("rng");
                string rIdStr = Util.GetAttribute(range, "r1");
                string cIdStr = Util.GetAttribute(range, "c1");
                XmlNode xn = dvs.SelectSingleNode("dv/fm[@t=1]/rcs/rc");
                if (xn != null)
                {
                    Util.SetAttribute(xn, "r1", rIdStr);
                    Util.SetAttribute(xn, "c1", cIdStr);
                    Util.SetAttribute(xn, "r2", rIdStr);
                    Util.SetAttribute(xn, "c2", cIdStr);
                }
                xn = dvs.SelectSingleNode("dv/fm[@t=2]/rcs/rc");
                if (xn != null)
                {
                    Util.SetAttribute(xn, "r1", rIdStr);
                    Util.SetAttribute(xn, "c1", cIdStr);
                    Util.SetAttribute(xn, "r2", rIdStr);
                    Util.SetAttribute(xn, "c2", cIdStr);
                }
            }
        }

        /// <summary>
        /// Loads one WebContent element into the wc_ tables for key kk inside one transaction. If
        /// any step fails, the transaction is rolled back and the exception is rethrown. change
        /// tells the caller whether tp itself was rewritten and so needs storing again. No existing
        /// rows for kk are removed first, so loading the same kk twice adds a second copy of every
        /// row, and wc_ifsts's primary key rejects repeated st ids.
        /// </summary>
        internal void LoadWebContent2DB(ref XmlElement tp, string kk, ref bool change)
        {
            try
            {
                m_oDba.BeginTrans();

                //5.0的版本保存wc的时候，需要拆公式宏保存
                float ver = 1f;
                // A missing ver attribute reads as "1.0". A value that does not parse makes
                // TryParse leave ver at 0. In both cases the split below runs; only a parsed value
                // above 1 skips it.
                float.TryParse(Pubfunc.getNodeAttr(tp.SelectSingleNode("WebContent"), "ver", "1.0"), out ver);
                change = false;
                if (ver <= 1f)
                {
                    change = true;
                    //修改之前生成的公式类型wc文件-分解单列的拆分成多行，把类似B1:C3公式分解成了B1 C1 B2 C2 B3，又原来的一个变多个保存
                    XmlNode nFs = tp.SelectSingleNode("WebContent/fs");
                    // The splits must run before the loads, because the loaders take each
                    // formula's id from its first rc and assume it covers one cell.
                    SplitFm(ref nFs);
                    //修改之前生成的数据验证类型wc文件--分解多单元格的拆分成每个单元格，--进度条和下拉列表不需要，而且数据验证不存在只需单个单元格的情况
                    XmlNode nDvs = tp.SelectSingleNode("WebContent/dvsall");
                    SplitDvs(ref nDvs);
                    // ver is then set to "1.1" on tp's own WebContent node, so a later load of the
                    // same tp does not split it again.
                    Util.SetAttribute(tp.SelectSingleNode("WebContent"), "ver", "1.1");
                }

                //加载WebContent到数据库
                XmlNodeList flist1 = tp.SelectNodes(@"WebContent/fs/fm");
                LoadWebContent_fs(flist1, kk);

                XmlNodeList flist2 = tp.SelectNodes(@"WebContent/fcsall/fcs");
                LoadWebContent_fcs(flist2, kk);

                XmlNodeList flist3 = tp.SelectNodes(@"WebContent/ifsts/st");
                LoadWebContent_ifsts(flist3, kk);

                XmlNodeList flist4 = tp.SelectNodes(@"WebContent/dvsall/dvs");
                LoadWebContent_dvs(flist4, kk);

                flist1 = tp.SelectNodes(@"WebContent/dvsall/dvs/dv/fm");
                LoadWebContent_fs(flist1, kk);//把数据有效性节点的公式给添上，放这里统一添加，公式只有fs，dv，fc节点下有 

                m_oDba.CommitTrans();
            }
            catch (Exception ex)
            {
                m_oDba.RollbackTrans();
                throw ex;
            }
        }

        /// <summary>
        /// 将公式加载到数据库
        /// </summary>
        /// <param name="fms"></param>
        /// <param name="kk"></param>
        private void LoadWebContent_fs(XmlNodeList fms, string kk)
        {
            // Inserts each fm element as a wc_fm row and each pc child of its rc as a wc_fm_pa
            // row. The id comes from the first rcs/rc's sh, r1 and c1, which is why the XML must
            // already be split. The i column is written as 0 for every row, and deep comes from
            // the rc. An fm without txt or txt1 child elements throws NullReferenceException when
            // InnerText is read.
            if (fms == null || fms.Count == 0) return;
            cESParams p1 = new cESParams();
            cESParams p2 = new cESParams();
            for (int i = 0; i < fms.Count; i++)
            {
                XmlElement fm = (XmlElement)fms.Item(i);
                XmlNode rc = fm.SelectSingleNode("rcs/rc");
                XmlNode txtNode = fm.SelectSingleNode("txt");
                XmlNode txt1Node = fm.SelectSingleNode("txt1");
                string fmId = joinId(Pubfunc.getNodeAttr(rc, "sh", 0), Pubfunc.getNodeAttr(rc, "r1", 0), Pubfunc.getNodeAttr(rc, "c1", 0));
                p1.SetText(0, "", kk);
                p1.SetText(1, "", fmId);
                p1.SetInt(2, "", Pubfunc.getNodeAttr(fm, "t", 0));
                p1.SetInt(3, "", Pubfunc.getNodeAttr(rc, "sh", 0));
                p1.SetInt(4, "", 0);
                p1.SetText(5, "", txtNode.InnerText);
                p1.SetText(6, "", txt1Node.InnerText);
                p1.SetInt(7, "", Pubfunc.getNodeAttr(rc, "r1", 0));
                p1.SetInt(8, "", Pubfunc.getNodeAttr(rc, "c1", 0));
                p1.SetInt(9, "", Pubfunc.getNodeAttr(rc, "deep", 0));
                // Parameters are paired by position: the j-th pc of the rc goes with the j-th
                // pas/pa of the fm, so the fm must hold at least as many pa as the rc holds pc.
                // The pc supplies the numeric bounds, sh and i; the pa supplies the text bounds
                // and the raw parameter text.
                if (rc.HasChildNodes)
                {
                    XmlNodeList pcs = rc.SelectNodes("pc");
                    XmlNodeList pas = fm.SelectNodes("pas/pa");
                    for (int j = 0; j < pcs.Count; j++)
                    {
                        XmlElement pc = (XmlElement)pcs.Item(j);
                        XmlElement pa = (XmlElement)pas.Item(j);
                        p2.SetText(0, "", kk);
                        p2.SetText(1, "", fmId);
                        p2.SetInt(2, "", Pubfunc.getNodeAttr(fm, "t", 0));
                        p2.SetInt(3, "", Pubfunc.getNodeAttr(pc, "sh", 0));
                        p2.SetInt(4, "", Pubfunc.getNodeAttr(pc, "r1", 0));
                        p2.SetInt(5, "", Pubfunc.getNodeAttr(pc, "c1", 0));
                        p2.SetInt(6, "", Pubfunc.getNodeAttr(pc, "r2", 0));
                        p2.SetInt(7, "", Pubfunc.getNodeAttr(pc, "c2", 0));
                        p2.SetText(8, "", Pubfunc.getNodeAttr(pa, "r1", ""));
                        p2.SetText(9, "", Pubfunc.getNodeAttr(pa, "c1", ""));
                        p2.SetText(10, "", Pubfunc.getNodeAttr(pa, "r2", ""));
                        p2.SetText(11, "", Pubfunc.getNodeAttr(pa, "c2", ""));
                        p2.SetInt(12, "", Pubfunc.getNodeAttr(pc, "i", 0));
                        p2.SetText(13, "", pa.InnerText);
                    }
                }
            }
            // Each insert runs once after the loop with what p1 or p2 gathered. It is skipped when
            // that parameter set has a count of 0.
            string sql;
            sql = "insert into wc_fm(kk,id,t,sh,i,txt,txt1,r,c,deep)values(?,?,?,?,?,?,?,?,?,?)";
            if (p1.count > 0) m_oDba.ExecSql(ref sql, p1);
            sql = "insert into wc_fm_pa(kk,id,t,sh_pc,r1_pc,c1_pc,r2_pc,c2_pc,r1_pa,c1_pa,r2_pa,c2_pa,i,txt_pa)" +
                "values(?,?,?,?,?,?,?,?,?,?,?,?,?,?)";
            if (p2.count > 0) m_oDba.ExecSql(ref sql, p2);
        }

        /// <summary>
        /// Replaces formulas by id: first deletes the existing wc_fm_pa and wc_fm rows for these
        /// ids, then inserts new rows from the ESWebFormula objects. The deletes bind t to 0
        /// through p9, so only t=0 rows are removed, whatever each formula's t is. The inserted
        /// wc_fm.i is always 0, and each wc_fm_pa row takes the formula's t, not the parameter's.
        /// </summary>
        private void LoadWebContent_fm(List<ESWebFormula> fms, string kk)
        {
            if (fms == null || fms.Count == 0) return;

            cESParams p1 = new cESParams();
            cESParams p2 = new cESParams();

            //批量删除
            cESParams p9 = new cESParams();
            p9.SetText(0, "", kk);
            p9.SetInt(1, "", 0);
            string sql;
            string strDelFmLoop = "delete from wc_fm_pa where kk=? and id in ({0}) and t=?";
            string strDelFm = "delete from wc_fm where kk=? and id in ({0}) and t=?";
            // deleteIds collects the current batch as ",'id1','id2'…"; j counts the ids in that
            // batch.
            string deleteIds = "";
            string id;
            int j = 0;
            foreach (ESWebFormula fm in fms)
            {
                j++;
                id = fm.id;
                p1.SetText(0, "", kk);
                p1.SetText(1, "", id);
                p1.SetInt(2, "", fm.t);
                p1.SetInt(3, "", fm.sh);
                p1.SetInt(4, "", 0);
                p1.SetText(5, "", fm.txt);
                p1.SetText(6, "", fm.txt1);
                p1.SetInt(7, "", fm.r);
                p1.SetInt(8, "", fm.c);
                p1.SetInt(9, "", fm.deep);
                if (fm.pas.Count > 0)
                {
                    foreach (ESWebFormulaPa pa in fm.pas)
                    {
                        p2.SetText(0, "", kk);
                        p2.SetText(1, "", id);
                        p2.SetInt(2, "", fm.t);
                        p2.SetInt(3, "", pa.sh);
                        p2.SetInt(4, "", pa.r1_pc);
                        p2.SetInt(5, "", pa.c1_pc);
                        p2.SetInt(6, "", pa.r2_pc);
                        p2.SetInt(7, "", pa.c2_pc);
                        p2.SetText(8, "", pa.r1_pa);
                        p2.SetText(9, "", pa.c1_pa);
                        p2.SetText(10, "", pa.r2_pa);
                        p2.SetText(11, "", pa.c2_pa);
                        p2.SetInt(12, "", pa.i);
                        p2.SetText(13, "", pa.txt);

                    }
                }
                // Ids are not bound as parameters. They are inlined as quoted literals, with each
                // ' doubled so an id that contains a quote stays one literal; a null id becomes
                // ''. Each id adds a leading comma, which Substring(1) strips before the list is
                // used.
                deleteIds = deleteIds + string.Format(",'{0}'", (id ?? "").Replace("'", "''"));
                // The deletes run every 2000 ids to keep the IN list short. With 4500 formulas
                // they run for ids 1-2000 and 2001-4000 inside the loop, and for the remaining 500
                // after it. wc_fm_pa is cleared before wc_fm in each batch.
                if (j >= 2000)//切分批量删除，避免语句超长
                {
                    deleteIds = deleteIds.Substring(1);
                    sql = string.Format(strDelFmLoop, deleteIds);
                    m_oDba.ExecSql(ref sql, p9);

                    sql = string.Format(strDelFm, deleteIds);
                    m_oDba.ExecSql(ref sql, p9);
                    deleteIds = "";
                    j = 0;
                }
            }
            // j is above 0 only when a partial batch is left; after an exact multiple of 2000 ids,
            // no extra delete runs.
            if (j > 0)
            {
                deleteIds = deleteIds.Substring(1);
                sql = string.Format(strDelFmLoop, deleteIds);
                m_oDba.ExecSql(ref sql, p9);

                sql = string.Format(strDelFm, deleteIds);
                m_oDba.ExecSql(ref sql, p9);
            }


            sql = "insert into wc_fm(kk,id,t,sh,i,txt,txt1,r,c,deep)values(?,?,?,?,?,?,?,?,?,?)";
            if (p1.count > 0) m_oDba.ExecSql(ref sql, p1);
            sql = "insert into wc_fm_pa(kk,id,t,sh_pc,r1_pc,c1_pc,r2_pc,c2_pc,r1_pa,c1_pa,r2_pa,c2_pa,i,txt_pa)" +
                "values(?,?,?,?,?,?,?,?,?,?,?,?,?,?)";
            if (p2.count > 0) m_oDba.ExecSql(ref sql, p2);
        }

        /// <summary>
        /// 将条件格式加载到数据库
        /// </summary>
        /// <param name="fcsList"></param>
        /// <param name="kk"></param>
        private void LoadWebContent_fcs(XmlNodeList fcsList, string kk)
        {
            // Inserts conditional formats: one wc_fcs row per fcs, anchored at its rng sh/r1/c1,
            // and one wc_fcs_fc row per fc rule. Each fm under a rule becomes a wc_fm row whose t
            // is 3 when the fm's i is 1 and 4 otherwise. That row stores the rule's i in its i
            // column, which GetAllFcs later uses to attach the formula to its rule. Unlike
            // LoadWebContent_fs, txt and txt1 are attributes of fm here, and deep is written as 0.
            if (fcsList == null || fcsList.Count == 0) return;
            cESParams p_fcs = new cESParams();
            cESParams p_fcs_fc = new cESParams();
            cESParams p_fm = new cESParams();
            cESParams p_pc_pa = new cESParams();
            cESParams p_step = new cESParams();
            for (int i = 0; i < fcsList.Count; i++)
            {
                XmlElement fcs = (XmlElement)fcsList.Item(i);
                XmlNode rng = fcs.SelectSingleNode("rng");
                string id = joinId(Pubfunc.getNodeAttr(rng, "sh", 0), Pubfunc.getNodeAttr(rng, "r1", 0), Pubfunc.getNodeAttr(rng, "c1", 0));
                p_fcs.SetText(0, "", kk);
                p_fcs.SetText(1, "", id);
                p_fcs.SetInt(2, "", Pubfunc.getNodeAttr(rng, "sh", 0));
                p_fcs.SetInt(3, "", Pubfunc.getNodeAttr(rng, "r1", 0));
                p_fcs.SetInt(4, "", Pubfunc.getNodeAttr(rng, "c1", 0));
                p_fcs.SetText(5, "", Pubfunc.getNodeAttr(rng, "xl", ""));
                // Every rule and formula row of this fcs reuses the anchor's id, so they are
                // joined back to the anchor by kk and id alone.
                XmlNodeList fcs_fc_list = fcs.SelectNodes("fc");
                for (int j = 0; j < fcs_fc_list.Count; j++)
                {
                    XmlElement fcs_fc = (XmlElement)fcs_fc_list.Item(j);
                    p_fcs_fc.SetText(0, "", kk);
                    p_fcs_fc.SetText(1, "", id);
                    p_fcs_fc.SetInt(2, "", Pubfunc.getNodeAttr(fcs_fc, "i", 0));
                    p_fcs_fc.SetInt(3, "", Pubfunc.getNodeAttr(fcs_fc, "type", 0));
                    p_fcs_fc.SetInt(4, "", Pubfunc.getNodeAttr(fcs_fc, "op", 0));
                    p_fcs_fc.SetText(5, "", Pubfunc.getNodeAttr(fcs_fc, "xl", ""));
                    p_fcs_fc.SetInt(6, "", Pubfunc.getNodeAttr(fcs_fc, "stopIfTrue", 0));
                    p_fcs_fc.SetText(7, "", Pubfunc.getNodeAttr(fcs_fc, "t", ""));
                    p_fcs_fc.SetText(8, "", Pubfunc.getNodeAttr(fcs_fc, "top", ""));
                    XmlNodeList fm_list = fcs_fc.SelectNodes("fm");
                    for (int k = 0; k < fm_list.Count; k++)
                    {
                        XmlElement fm = (XmlElement)fm_list.Item(k);
                        p_fm.SetText(0, "", kk);
                        p_fm.SetText(1, "", id);
                        p_fm.SetInt(2, "", Pubfunc.getNodeAttr(fm, "i", 0) == 1 ? 3 : 4); //t
                        p_fm.SetInt(3, "", Pubfunc.getNodeAttr(rng, "sh", 0));
                        p_fm.SetInt(4, "", Pubfunc.getNodeAttr(fcs_fc, "i", 0));
                        p_fm.SetText(5, "", Pubfunc.getNodeAttr(fm, "txt", ""));
                        p_fm.SetText(6, "", Pubfunc.getNodeAttr(fm, "txt1", ""));
                        p_fm.SetInt(7, "", Pubfunc.getNodeAttr(rng, "r1", 0));
                        p_fm.SetInt(8, "", Pubfunc.getNodeAttr(rng, "c1", 0));
                        p_fm.SetInt(9, "", 0);
                        // Here pc and pa are matched by their i attribute, not by position. A pc
                        // with no pa of the same i gives a null fm_pa, and reading its InnerText
                        // then throws.
                        if (fm.HasChildNodes)
                        {
                            XmlNodeList fm_pcs = fm.SelectNodes("pc");
                            for (int pc_i = 0; pc_i < fm_pcs.Count; pc_i++)
                            {
                                XmlElement fm_pc = (XmlElement)fm_pcs.Item(pc_i);
                                XmlElement fm_pa = (XmlElement)fm.SelectSingleNode("pa[@i='" + fm_pc.GetAttribute("i") + "']");
                                p_pc_pa.SetText(0, "", kk);
                                p_pc_pa.SetText(1, "", id);
                                p_pc_pa.SetInt(2, "", Pubfunc.getNodeAttr(fm, "i", 0) == 1 ? 3 : 4);//t
                                p_pc_pa.SetInt(3, "", Pubfunc.getNodeAttr(fm_pc, "sh", 0));
                                p_pc_pa.SetInt(4, "", Pubfunc.getNodeAttr(fm_pc, "r1", 0));
                                p_pc_pa.SetInt(5, "", Pubfunc.getNodeAttr(fm_pc, "c1", 0));
                                p_pc_pa.SetInt(6, "", Pubfunc.getNodeAttr(fm_pc, "r2", 0));
                                p_pc_pa.SetInt(7, "", Pubfunc.getNodeAttr(fm_pc, "c2", 0));
                                p_pc_pa.SetText(8, "", Pubfunc.getNodeAttr(fm_pa, "r1", ""));
                                p_pc_pa.SetText(9, "", Pubfunc.getNodeAttr(fm_pa, "c1", ""));
                                p_pc_pa.SetText(10, "", Pubfunc.getNodeAttr(fm_pa, "r2", ""));
                                p_pc_pa.SetText(11, "", Pubfunc.getNodeAttr(fm_pa, "c2", ""));
                                p_pc_pa.SetInt(12, "", Pubfunc.getNodeAttr(fm_pc, "i", 0));
                                p_pc_pa.SetText(13, "", fm_pa.InnerText);
                            }
                        }
                    }
                }
            }
            string sql;
            sql = "insert into wc_fcs(kk,id,sh,r,c,xl)values(?,?,?,?,?,?)";
            if (p_fcs.count > 0) m_oDba.ExecSql(ref sql, p_fcs);
            sql = "insert into wc_fcs_fc(kk,id,i,type,op,xl,stopIfTrue,t,top)values(?,?,?,?,?,?,?,?,?)";
            if (p_fcs_fc.count > 0) m_oDba.ExecSql(ref sql, p_fcs_fc);
            sql = "insert into wc_fm(kk,id,t,sh,i,txt,txt1,r,c,deep)values(?,?,?,?,?,?,?,?,?,?)";
            if (p_fm.count > 0) m_oDba.ExecSql(ref sql, p_fm);
            sql = "insert into wc_fm_pa(kk,id,t,sh_pc,r1_pc,c1_pc,r2_pc,c2_pc,r1_pa,c1_pa,r2_pa,c2_pa,i,txt_pa)" +
                "values(?,?,?,?,?,?,?,?,?,?,?,?,?,?)";
            if (p_pc_pa.count > 0) m_oDba.ExecSql(ref sql, p_pc_pa);
        }

        /// <summary>
        /// 将迷你图加载到数据库
        /// </summary>
        /// <param name="ifsts"></param>
        /// <param name="kk"></param>
        private void LoadWebContent_ifsts(XmlNodeList ifsts, string kk)
        {
            // Stores each st element as one wc_ifsts row. Together with kk, the st's integer id is
            // the table's primary key, so two st elements with the same id for one kk are rejected
            // by the database.
            if (ifsts == null || ifsts.Count == 0) return;
            cESParams p_ifsts = new cESParams();
            for (int i = 0; i < ifsts.Count; i++)
            {
                XmlElement st = (XmlElement)ifsts.Item(i);
                p_ifsts.SetText(0, "", kk);
                p_ifsts.SetInt(1, "", Pubfunc.getNodeAttr(st, "id", 0));
                p_ifsts.SetText(2, "", Pubfunc.getNodeAttr(st, "nf", ""));
                p_ifsts.SetText(3, "", Pubfunc.getNodeAttr(st, "nfl", ""));
                p_ifsts.SetInt(4, "", Pubfunc.getNodeAttr(st, "t", 0));
                p_ifsts.SetText(5, "", Pubfunc.getNodeAttr(st, "flds", ""));
                p_ifsts.SetInt(6, "", Pubfunc.getNodeAttr(st, "d", 0));
                p_ifsts.SetInt(7, "", Pubfunc.getNodeAttr(st, "c", 0));
                p_ifsts.SetText(8, "", Pubfunc.getNodeAttr(st, "m", ""));
                p_ifsts.SetText(9, "", Pubfunc.getNodeAttr(st, "s", ""));
            }
            string sql;
            sql = "insert into wc_ifsts(kk,id,nf,nfl,t,flds,d,c,m,s)values(?,?,?,?,?,?,?,?,?,?)";
            if (p_ifsts.count > 0) m_oDba.ExecSql(ref sql, p_ifsts);
        }

        /// <summary>
        /// 将数据验证加载到数据库
        /// </summary>
        /// <param name="dvsList"></param>
        /// <param name="kk"></param>
        private void LoadWebContent_dvs(XmlNodeList dvsList, string kk)
        {
            // Stores one wc_dvs row per dvs, keyed by its rng sh/r1/c1 and filled from the dv
            // element's attributes. The validation formulas are stored separately by
            // LoadWebContent2DB's last step.
            if (dvsList == null || dvsList.Count == 0) return;
            cESParams p_dvs = new cESParams();
            for (int i = 0; i < dvsList.Count; i++)
            {
                XmlElement dvs = (XmlElement)dvsList.Item(i);
                XmlNode dv = dvs.SelectSingleNode("dv");
                XmlNode rng = dvs.SelectSingleNode("rng");
                string id = joinId(Pubfunc.getNodeAttr(rng, "sh", 0), Pubfunc.getNodeAttr(rng, "r1", 0), Pubfunc.getNodeAttr(rng, "c1", 0));
                p_dvs.SetText(0, "", kk);
                p_dvs.SetText(1, "", id);
                p_dvs.SetInt(2, "", Pubfunc.getNodeAttr(rng, "sh", 0));
                p_dvs.SetInt(3, "", Pubfunc.getNodeAttr(rng, "r1", 0));
                p_dvs.SetInt(4, "", Pubfunc.getNodeAttr(rng, "c1", 0));
                p_dvs.SetInt(5, "", Pubfunc.getNodeAttr(dv, "t", 0));
                p_dvs.SetInt(6, "", Pubfunc.getNodeAttr(dv, "op", 0));
                p_dvs.SetText(7, "", Pubfunc.getNodeAttr(dv, "it", ""));
                p_dvs.SetText(8, "", Pubfunc.getNodeAttr(dv, "im", ""));
                p_dvs.SetInt(9, "", Pubfunc.getNodeAttr(dv, "as", 0));
                p_dvs.SetText(10, "", Pubfunc.getNodeAttr(dv, "et", ""));
                p_dvs.SetText(11, "", Pubfunc.getNodeAttr(dv, "em", ""));
                p_dvs.SetText(12, "", Pubfunc.getNodeAttr(dv, "ib", ""));
                p_dvs.SetText(13, "", Pubfunc.getNodeAttr(dv, "si", ""));
                p_dvs.SetText(14, "", Pubfunc.getNodeAttr(dv, "se", ""));
                p_dvs.SetText(15, "", Pubfunc.getNodeAttr(dv, "ime", ""));
            }
            string sql;
            sql = "insert into wc_dvs(kk,id,sh,r,c,t,op,it,im,[as],et,em,ib,si,se,ime)values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)";
            if (p_dvs.count > 0) m_oDba.ExecSql(ref sql, p_dvs);
        }

        /// <summary>
        /// Builds the "sh-r-c" key used as id in every wc_ table; for example sh 2, r 15, c 4 gives
        /// "2-15-4". The move methods build the same text in SQL with sh || '-' || r || '-' || c,
        /// so both forms must stay identical for ids to match.
        /// </summary>
        private string joinId(int sh, int r, int c)
        {
            return sh + "-" + r + "-" + c;
        }
        #endregion

        #region 公式类型

        /// <summary>
        /// Returns, through the refs, the box around every parameter range of t=0 formulas whose
        /// sh_pc equals sh: the smallest r1_pc and c1_pc and the largest r2_pc and c2_pc. All four
        /// are reset to 0 first, so a recordset at eof leaves zeros. 0 is also passed to
        /// get_fieldsInt as the fallback for each field.
        /// </summary>
        internal void GetParmasRng_fs(string kk, int sh, ref int r1, ref int c1, ref int r2, ref int c2)
        {
            r1 = 0;
            c1 = 0;
            r2 = 0;
            c2 = 0;
            string sql = "select min(r1_pc),min(c1_pc),max(r2_pc),max(c2_pc) from wc_fm_pa where kk=? and sh_pc=? and t=0";
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            p1.SetInt(1, "", sh);
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                if (!rs.eof)
                {
                    r1 = rs.get_fieldsInt(0, 0);
                    c1 = rs.get_fieldsInt(1, 0);
                    r2 = rs.get_fieldsInt(2, 0);
                    c2 = rs.get_fieldsInt(3, 0);
                }
            }

        }

        /// <summary>
        /// Works like GetParmasRng_fs but for conditional-format formulas (t 3 and 4). It returns
        /// only the largest r2_pc and c2_pc, and both outputs start at 0.
        /// </summary>
        internal void GetParmasRng_fcs(string kk, int sh, ref int rn, ref int cn)
        {
            rn = 0;
            cn = 0;
            string sql = "select max(r2_pc),max(c2_pc) from wc_fm_pa where kk=? and sh_pc=? and t in (3,4)";
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            p1.SetInt(1, "", sh);
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                if (!rs.eof)
                {
                    rn = rs.get_fieldsInt(0, 0);
                    cn = rs.get_fieldsInt(1, 0);
                }
            }
        }

        /// <summary>
        /// Returns the t=0 formulas of kk that have no wc_fm_pa row with the same kk, id and t,
        /// that is, formulas without parameters. Their pas lists stay empty.
        /// </summary>
        internal Dictionary<string, ESWebFormula> GetFs_NotExistsPc(string kk)
        {
            string sql = "select id,t,sh,r,c,deep,txt,txt1,i from wc_fm where kk=? and t=0";
            sql = sql + " and not exists (select 1 from wc_fm_pa where wc_fm_pa.id = wc_fm.id and wc_fm_pa.kk = wc_fm.kk and wc_fm_pa.t = wc_fm.t)";
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                return Rs2ESWebFormulas(rs);
            }
        }

        /// <summary>
        /// Loads every t=0 formula of kk with its parameters and wraps them in an ESWebAllFormula.
        /// The parameters come ordered by id and i, so each formula's pas list ends up in i order.
        /// Parameter rows whose id has no formula are skipped.
        /// </summary>
        internal ESWebAllFormula GetAllFormula(string kk)
        {
            Dictionary<string, ESWebFormula> formulas = new Dictionary<string, ESWebFormula>();
            string sql = "select id,t,sh,txt,txt1,r,c,deep,i";
            sql = sql + " from wc_fm";
            sql = sql + " where kk=? and t=0";
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                formulas = Rs2ESWebFormulas(rs);
            }
            sql = "select id,t,sh_pc,r1_pc,c1_pc,r2_pc,c2_pc,r1_pa,c1_pa,r2_pa,c2_pa,i,txt_pa";
            sql = sql + " from wc_fm_pa";
            sql = sql + " where kk=? and t=0";
            sql = sql + " order by id,i";
            p1 = new cESParams();
            p1.SetText(0, "", kk);
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                Rs2ESWebFormulaPa(rs, ref formulas);
            }
            return new ESWebAllFormula(formulas);
        }

        /// <summary>
        /// Returns the formula of type t anchored at (sh,r,c), or null when there is none. If
        /// several rows match, only the first becomes the formula, while the parameters of all rows
        /// with that id and t are attached to it in i order.
        /// </summary>
        internal ESWebFormula GetOneFormula(string kk, int sh, int r, int c, int t)
        {
            ESWebFormula formula = new ESWebFormula();
            string sql = "select id,t,sh,i,txt,txt1,r,c,deep";
            sql = sql + " from wc_fm";
            sql = sql + " where kk=? and id=? and t=?";
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            p1.SetText(1, "", joinId(sh, r, c));
            p1.SetInt(2, "", t);
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                formula = Rs2ESWebFormula(rs);
            }
            if (formula == null) return null;
            sql = "select id,t,sh_pc,r1_pc,c1_pc,r2_pc,c2_pc,r1_pa,c1_pa,r2_pa,c2_pa,i,txt_pa";
            sql = sql + " from wc_fm_pa";
            sql = sql + " where kk=? and id=? and t=?";
            sql = sql + " order by id,i";
            p1 = new cESParams();
            p1.SetText(0, "", kk);
            p1.SetText(1, "", joinId(sh, r, c));
            p1.SetInt(2, "", t);
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                Rs2ESWebFormulaPa(rs, ref formula);
            }
            return formula;
        }

        /// <summary>
        /// 条件参数
        /// </summary>
        /// <param name="t">3或者4，不传为不限制，2或者3,4，为不限制</param>
        /// <param name="sh">0为不限制</param>
        /// <param name="r">0为不限制</param>
        /// <param name="c">0为不限制</param>
        /// <returns></returns>
        private List<ESWebFormula> GetAllFs(string kk, string t = "", int sh = 0, int r = 0, int c = 0)
        {
            List<ESWebFormula> fms = new List<ESWebFormula>();
            string sql = "select id,t,sh,i,txt,txt1,r,c,deep";
            sql = sql + " from wc_fm";
            sql = sql + " where kk=?";
            if (!string.IsNullOrEmpty(t))
                sql = sql + " and t in (" + t + ")";

            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            int n = 1;
            if (sh != 0)
            {
                sql = sql + " and sh=?";
                p1.SetInt(n, "", sh);
                n++;
            }
            if (r != 0)
            {
                sql = sql + " and r=?";
                p1.SetInt(n, "", r);
                n++;
            }
            if (c != 0)
            {
                sql = sql + " and c=?";
                p1.SetInt(n, "", c);
                n++;
            }
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                fms = Rs2Fs(rs);
            }
            sql = "select id,t,sh_pc,r1_pc,c1_pc,r2_pc,c2_pc,r1_pa,c1_pa,r2_pa,c2_pa,i,txt_pa";
            sql = sql + " from wc_fm_pa";
            sql = sql + " where kk=?";
            if (!string.IsNullOrEmpty(t))
                sql = sql + " and t in (" + t + ")";
            sql = sql + " order by id,i";
            p1 = new cESParams();
            p1.SetText(0, "", kk);
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                Rs2FsPa(rs, ref fms);
            }
            return fms;
        }

        /// <summary>
        /// Finds t=0 formulas whose txt contains func anywhere. func goes into a LIKE pattern
        /// between % signs, so any % or _ inside it also acts as a wildcard.
        /// </summary>
        internal Dictionary<string, ESWebFormula> GetFsByFunc(string kk, string func)
        {
            string sql = "select id,t,sh,r,c,deep,txt,txt1,i from wc_fm where kk=? and t=0 and txt like ?";
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            p1.SetText(1, "", "%" + func + "%");
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                return Rs2ESWebFormulas(rs);
            }
        }

        /// <summary>
        /// Entry point for replacing formulas by id through LoadWebContent_fm. It opens no
        /// transaction of its own.
        /// </summary>
        internal void InsertFormula(string kk, List<ESWebFormula> fms)
        {
            LoadWebContent_fm(fms, kk);
        }

        #endregion

        #region 数据验证

        /// <summary>
        /// Returns the open recordset of all wc_dvs rows of kk. The caller owns it and must dispose
        /// it, as the other methods here do with using.
        /// </summary>
        internal IESRecordset GetAllDvsRs(string kk)
        {
            string sql = " select id,t,si,it,im,ime from wc_dvs where kk=?";
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            IESRecordset rs = m_oDba.ExecQuery(sql, p1);
            return rs;
        }

        /// <summary>
        /// Reads the wc_dvs rows of kk into a dictionary keyed by id, optionally narrowed by sh, r
        /// and c (0 means no filter; the filters are bound in that order, as in GetAllFs). With
        /// getFs it then loads the t=1 and t=2 formulas of the whole kk and attaches each one whose
        /// id is a key: t=1 to fm1, t=2 to fm2. An empty result returns before any formula query
        /// runs.
        /// </summary>
        internal Dictionary<string, ESWebDv> GetAllDvs(string kk, int sh = 0, int r = 0, int c = 0, bool getFs = true)
        {
            string sql = "select id,sh,r,c,t,si,it,im,ime,[as],et,em,ib,si,se,op from wc_dvs where kk=?";
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            int n = 1;
            if (sh != 0)
            {
                sql = sql + " and sh=?";
                p1.SetInt(n, "", sh);
                n++;
            }
            if (r != 0)
            {
                sql = sql + " and r=?";
                p1.SetInt(n, "", r);
                n++;
            }
            if (c != 0)
            {
                sql = sql + " and c=?";
                p1.SetInt(n, "", c);
                n++;
            }
            Dictionary<string, ESWebDv> dvs;
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                dvs = Rs2ESWebDvs(rs);
            }
            if (dvs.Count == 0) return dvs;
            if (getFs)
            {
                List<ESWebFormula> fs = GetAllFs(kk, "1,2", 0, 0, 0);
                foreach (var fm in fs)
                {
                    if (!dvs.ContainsKey(fm.id)) continue;
                    var dv = dvs[fm.id];
                    if (fm.t == 1)
                        dv.fm1 = fm;
                    else
                        dv.fm2 = fm;
                }
            }
            return dvs;
        }

        /// <summary>
        /// Reads one wc_dvs row by its "sh-r-c" id and attaches its t=1 and t=2 formulas through
        /// GetOneFormula. Returns null when no row exists; fm1 or fm2 stays null when that formula
        /// is absent.
        /// </summary>
        internal ESWebDv GetOneDvs(string kk, int sh, int r, int c)
        {
            string sql = "select id,sh,r,c,t,si,it,im,ime,[as],et,em,ib,si,se,op from wc_dvs where kk=? and id=?";
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            p1.SetText(1, "", joinId(sh, r, c));
            ESWebDv dv;
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                dv = Rs2ESWebDv(rs);
            }
            if (dv == null) return null;
            dv.fm1 = GetOneFormula(kk, sh, r, c, 1);
            dv.fm2 = GetOneFormula(kk, sh, r, c, 2);
            return dv;
        }

        #endregion

        #region 条件格式

        /// <summary>
        /// Reads the wc_fcs anchors of kk (filtered like GetAllDvs), then every wc_fcs_fc rule of
        /// kk in i order, adding each rule to the anchor with the same id. With getFs it loads the
        /// t 3 and 4 formulas and gives each one to the first rule of its anchor whose i equals the
        /// formula's i, which LoadWebContent_fcs copied from the rule: t=3 becomes fm1, anything
        /// else fm2.
        /// </summary>
        internal Dictionary<string, ESWebFmtCond> GetAllFcs(string kk, int sh = 0, int r = 0, int c = 0, bool getFs = true)
        {
            string sql = "select id,sh,r,c,xl from wc_fcs where kk=?";
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            int n = 1;
            if (sh != 0)
            {
                sql = sql + " and sh=?";
                p1.SetInt(n, "", sh);
                n++;
            }
            if (r != 0)
            {
                sql = sql + " and r=?";
                p1.SetInt(n, "", r);
                n++;
            }
            if (c != 0)
            {
                sql = sql + " and c=?";
                p1.SetInt(n, "", c);
                n++;
            }
            Dictionary<string, ESWebFmtCond> fcs;
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                fcs = Rs2ESWebFcs(rs);
            }
            if (fcs.Count == 0) return fcs;

            // The rule query is not narrowed by sh, r or c; rules whose id is not among the
            // selected anchors are skipped in the loop.
            sql = "select id,i,type,op,xl,stopIfTrue,t,top from wc_fcs_fc where kk=? order by i";
            p1 = new cESParams();
            p1.SetText(0, "", kk);
            using (IESRecordset rs = m_oDba.ExecQuery(sql, p1))
            {
                while (!rs.eof)
                {
                    ESWebFmtCondItem i = Rs2ESWebFcsItem(rs);
                    if (i != null && fcs.ContainsKey(i.id))
                        fcs[i.id].fcs.Add(i);
                    rs.MoveNext();
                }
            }
            if (getFs)
            {
                List<ESWebFormula> fs = GetAllFs(kk, "3,4", 0, 0, 0);
                foreach (var fm in fs)
                {
                    if (!fcs.ContainsKey(fm.id)) continue;
                    var fc = fcs[fm.id];
                    if (fc.fcs.Count == 0) continue;
                    foreach (var item in fc.fcs)
                    {
                        if (item.i == fm.i)
                        {
                            if (fm.t == 3)
                                item.fm1 = fm;
                            else
                                item.fm2 = fm;
                            break;
                        }
                    }
                }
            }
            return fcs;
        }

        #endregion

        #region 迷你图

        /// <summary>
        /// Returns the open recordset of all wc_ifsts rows of kk; disposing it is left to the
        /// caller.
        /// </summary>
        internal IESRecordset GetIfsts(string kk)
        {
            string sql = "select id,nf,nfl,t,flds,d,c,m,s from wc_ifsts where kk=?";
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            IESRecordset rs = m_oDba.ExecQuery(sql, p1);
            return rs;
        }

        #endregion

        #region 表格扩展处理

        /// <summary>
        /// Shifts the formulas on sh that lie after r by n (a negative n pulls them back) and
        /// adjusts every parameter range with sh_pc = sh for kk. It first re-keys the parameter
        /// rows to their formula's new id, then moves the wc_fm ids and r values, then changes the
        /// _pc bounds, and finally refreshes plain _pa values from _pc. n, r and sh are formatted
        /// into the SQL text; only kk is bound.
        /// </summary>
        private void MoveFsByRow(string kk, int sh, int r, int n)
        {
            cESParams pKk = new cESParams();
            pKk.SetText(0, "", kk);
            // Computes each affected formula's new id in SQL, in the same "sh-r-c" form that
            // joinId builds, paired with its current id.
            string sql = "select sh || '-' || (r+{0}) || '-' || c as newId,id as oldId from wc_fm where r>{1} and sh={2} and kk=?";
            sql = string.Format(sql, n, r, sh);
            using (IESRecordset rs = m_oDba.ExecQuery(sql, pKk))
            {
                if (!rs.eof)
                {
                    sql = "update wc_fm_pa set id=?,flag=1 where id=? and kk=? and (flag is null or flag=0)";
                    while (!rs.eof)
                    {
                        // New and old ids can collide: with n=1, "1-5-2" becomes "1-6-2" while
                        // "1-6-2" is itself due to become "1-7-2". Rows already re-keyed get
                        // flag=1, and the flag test stops a later update from moving them a second
                        // time. All flags are cleared after the loop.
                        string sql2 = sql;//可能重复
                        cESParams p2 = new cESParams();
                        p2.SetText(0, "", rs.get_fieldsText("newId"));
                        p2.SetText(1, "", rs.get_fieldsText("oldId"));
                        p2.SetText(2, "", kk);
                        m_oDba.ExecSql(ref sql2, p2);
                        rs.MoveNext();
                    }
                    sql = "update wc_fm_pa set flag=0 where kk=? and flag=1";
                    m_oDba.ExecSql(ref sql, pKk);
                }
            }
            // Changes id and r of wc_fm in one statement, after wc_fm_pa has been re-keyed from
            // the old ids.
            sql = "update wc_fm set id=sh || '-' || (r+{0}) || '-' || c,r=r+{0} where r>{1} and sh={2} and kk=?";
            sql = string.Format(sql, n, r, sh);
            m_oDba.ExecSql(ref sql, pKk);

            string strSql = "";
            // Insertion (n>0): parameter ranges that start after r move down. Range ends after r
            // move too, and so does an end exactly at r when the range spans several r values and
            // the parameter does not belong to a formula at r itself (id not like 'sh-r-%'). A
            // multi-r range ending on the base therefore grows over the new rows.
            if (n > 0)
            {
                strSql = "update wc_fm_pa set r1_pc=r1_pc+{0} where sh_pc={1} and kk=? and r1_pc>{3}";
                sql = string.Format(strSql, n, sh, kk, r);
                m_oDba.ExecSql(ref sql, pKk);

                strSql = "update wc_fm_pa set r2_pc=r2_pc+{0} where sh_pc={1} and kk=? and (r2_pc>{3} or (r1_pc<>r2_pc and r2_pc={3} and id not like '{1}-{3}-%'))";
                sql = string.Format(strSql, n, sh, kk, r);
                m_oDba.ExecSql(ref sql, pKk);

                //引用处理，不扩展
                strSql = "update wc_fm_pa set r1_pc=r1_pc+{0},r2_pc=r2_pc+{0} where sh_pc={1} and kk=? and r1_pc<={3} and r1_pc = r2_pc and r1_pc - r1_pa >{3} and r1_pa ='-1'";
                sql = string.Format(strSql, n, sh, kk, r);
                m_oDba.ExecSql(ref sql, pKk);
            }
            else
            {
                // Deletion (n<0) removes insertLen = -n rows after r, the band r+1 to r+insertLen.
                // Each statement below sets flag=1 and skips rows already flagged, so a range
                // changed by one case is not changed again by a later one. With r=10 and n=-3
                // (band 11-13), a range 14-20 becomes 11-17, and a single reference at 13 whose
                // r1_pa starts with '-' becomes 10.
                int insertLen = -n;
                strSql = "update wc_fm_pa set r1_pc=r1_pc+{0},r2_pc=r2_pc+{0},flag=1 where sh_pc={1} and kk=? and r1_pc>{3} and (flag is null or flag=0)";
                sql = string.Format(strSql, n, sh, kk, r + insertLen);
                m_oDba.ExecSql(ref sql, pKk);

                strSql = "update wc_fm_pa set r1_pc=r1_pc+{0},r2_pc=r2_pc+{0},flag=1 where sh_pc={1} and kk=? and r1_pc=r2_pc and r1_pc={3} and (r1_pa like '-%') and (flag is null or flag=0)";
                sql = string.Format(strSql, n, sh, kk, r + insertLen);
                m_oDba.ExecSql(ref sql, pKk);
                //如果r:r+n
                strSql = "update wc_fm_pa set r1_pc=r1_pc-(r1_pc-{0}),r2_pc=r2_pc+{1},flag=1 where sh_pc={2} and kk=? and r1_pc>{4} and r1_pc<={5} and r2_pc>{5} and (flag is null or flag=0)";
                sql = string.Format(strSql, r + 1, n, sh, kk, r, r + insertLen);
                m_oDba.ExecSql(ref sql, pKk);
                //如果r去掉区域以下
                strSql = "update wc_fm_pa set r2_pc=r2_pc+{0},flag=1 where sh_pc={1} and kk=? and r1_pc<={3} and r2_pc>{3} and r2_pc>={4} and (flag is null or flag=0)";
                sql = string.Format(strSql, n, sh, kk, r, r + insertLen);
                m_oDba.ExecSql(ref sql, pKk);
                //如果n在r去掉区域内
                strSql = "update wc_fm_pa set r2_pc=r2_pc-(r2_pc-{0}),flag=1 where sh_pc={1} and kk=? and r1_pc<={3} and r2_pc>{3} and r2_pc<{4} and (flag is null or flag=0)";
                sql = string.Format(strSql, r, sh, kk, r, r + insertLen);
                m_oDba.ExecSql(ref sql, pKk);

                sql = "update wc_fm_pa set flag=0 where kk=? and flag=1";
                m_oDba.ExecSql(ref sql, pKk);
            }
            // Finally, every _pa text that does not start with '0', '+' or '-' is replaced by the
            // current _pc number, for all of kk and not only sh. A null r1_pa makes the NOT(… like
            // …) test null, so null values stay; r2_pa also keeps empty strings.
            strSql = "update wc_fm_pa set r1_pa=r1_pc where kk=? and not (r1_pa like '0%' or r1_pa like '+%' or r1_pa like '-%')";
            sql = strSql;
            m_oDba.ExecSql(ref sql, pKk);
            strSql = "update wc_fm_pa set r2_pa=r2_pc where kk=? and not (r2_pa like '0%' or r2_pa like '+%' or r2_pa like '-%' or r2_pa is null or r2_pa = '')";
            sql = strSql;
            m_oDba.ExecSql(ref sql, pKk);
        }

        /// <summary>
        /// Column counterpart of MoveFsByRow, shifting c instead of r, with the same re-keying,
        /// flag clearing and final _pa refresh. It differs in two ways. On insertion, a multi-c
        /// range whose end equals c is extended whatever the owning formula's id. There is no step
        /// for '-1' references, nor, on deletion, for single references at the band's end.
        /// </summary>
        private void MoveFsByCol(string kk, int sh, int c, int n)
        {
            cESParams pKk = new cESParams();
            pKk.SetText(0, "", kk);
            string sql = @"select sh || '-' || r || '-' || (c+{0}) as newId,id as oldId from wc_fm where c>{1} and sh={2} and kk=?";
            sql = string.Format(sql, n, c, sh);
            using (IESRecordset rs = m_oDba.ExecQuery(sql, pKk))
            {
                if (!rs.eof)
                {
                    sql = "update wc_fm_pa set id=?,flag=1 where id=? and kk=? and (flag is null or flag=0)";
                    while (!rs.eof)
                    {
                        string sql2 = sql;//可能重复
                        cESParams p2 = new cESParams();
                        p2.SetText(0, "", rs.get_fieldsText("newId"));
                        p2.SetText(1, "", rs.get_fieldsText("oldId"));
                        p2.SetText(2, "", kk);
                        m_oDba.ExecSql(ref sql2, p2);
                        rs.MoveNext();
                    }
                    sql = "update wc_fm_pa set flag=0 where kk=? and flag=1";
                    m_oDba.ExecSql(ref sql, pKk);
                }
            }

            sql = "update wc_fm set id=sh || '-' || r || '-' || (c+{0}),c=c+{0} where c>{1} and sh={2} and kk=?";
            sql = string.Format(sql, n, c, sh);
            m_oDba.ExecSql(ref sql, pKk);

            string strSql = "";

            if (n > 0)
            {
                strSql = "update wc_fm_pa set c1_pc=c1_pc+{0} where sh_pc={1} and kk=? and c1_pc>{3}";
                sql = string.Format(strSql, n, sh, kk, c);
                m_oDba.ExecSql(ref sql, pKk);

                // With c=4 and n=2, a range 2-4 becomes 2-6 because its end sits on the base, and
                // 5-8 becomes 7-10 through both statements.
                strSql = "update wc_fm_pa set c2_pc=c2_pc+{0} where sh_pc={1} and kk=? and (c2_pc>{3} or (c1_pc<>c2_pc and c2_pc={3}))";
                sql = string.Format(strSql, n, sh, kk, c);
                m_oDba.ExecSql(ref sql, pKk);
            }
            else
            {
                int insertLen = -n;
                // Only the first column delete update sets the flag, so the later statements
                // see the results of the ones before it. The order of the statements below
                // therefore matters.
                strSql = "update wc_fm_pa set c1_pc=c1_pc+{0},c2_pc=c2_pc+{0},flag=1 where sh_pc={1} and kk=? and c1_pc>{3} and (flag is null or flag=0)";
                sql = string.Format(strSql, n, sh, kk, c + insertLen);
                m_oDba.ExecSql(ref sql, pKk);

                //如果r:r+n
                strSql = "update wc_fm_pa set c1_pc=c1_pc-(c1_pc-{0}),c2_pc=c2_pc+{1} where sh_pc={2} and kk=? and c1_pc>{4} and c1_pc<={5} and c2_pc>{5} and (flag is null or flag=0)";
                sql = string.Format(strSql, c + 1, n, sh, kk, c, c + insertLen);
                m_oDba.ExecSql(ref sql, pKk);
                //如果r去掉区域以下
                strSql = "update wc_fm_pa set c2_pc=c2_pc+{0} where sh_pc={1} and kk=? and c1_pc<={3} and c2_pc>{3} and c2_pc>={4}";
                sql = string.Format(strSql, n, sh, kk, c, c + insertLen);
                m_oDba.ExecSql(ref sql, pKk);
                //如果n在r去掉区域内
                strSql = "update wc_fm_pa set c2_pc=c2_pc-(c2_pc-{0}) where sh_pc={1} and kk=? and c1_pc<={3} and c2_pc>{3} and c2_pc<{4}";
                sql = string.Format(strSql, c, sh, kk, c, c + insertLen);
                m_oDba.ExecSql(ref sql, pKk);

                sql = "update wc_fm_pa set flag=0 where kk=? and flag=1";
                m_oDba.ExecSql(ref sql, pKk);
            }
            strSql = "update wc_fm_pa set c1_pa=c1_pc where kk=? and not (c1_pa like '0%' or c1_pa like '+%' or c1_pa like '-%')";
            sql = strSql;
            m_oDba.ExecSql(ref sql, pKk);
            strSql = "update wc_fm_pa set c2_pa=c2_pc where kk=? and not (c2_pa like '0%' or c2_pa like '+%' or c2_pa like '-%' or c2_pa is null or c2_pa = '')";
            sql = strSql;
            m_oDba.ExecSql(ref sql, pKk);
        }

        /// <summary>
        /// Fills the n new rows (or columns) after baserc with copies of every formula on sh that
        /// sits at baserc. Copy number i+1 of each formula goes to baserc+i+1 with a fresh id. When
        /// baserc is 0, GetAllFs applies no r or c filter, so every formula on sh is copied. Within
        /// a copy, parameters on the same sh whose _pa text is "0" or starts with '+' or '-' move
        /// with the formula; the others keep pointing at the same cells.
        /// </summary>
        private void CopyFs(string kk, int sh, int baserc, int n, string insertAt)
        {
            int r = 0;
            int c = 0;
            if (insertAt == "r")
                r = baserc;
            else
                c = baserc;

            List<ESWebFormula> fs = GetAllFs(kk, "", sh, r, c);
            if (fs == null || fs.Count == 0) return;
            List<ESWebFormula> fsNew = new List<ESWebFormula>();
            for (int i = 0; i < n; i++)
            {
                foreach (var fm in fs)
                {
                    var fmNew = Util.Clone(fm);
                    if (insertAt == "r")
                        fmNew.r = fmNew.r + (i + 1);
                    else
                        fmNew.c = fmNew.c + (i + 1);
                    fmNew.id = joinId(fmNew.sh, fmNew.r, fmNew.c);
                    foreach (var pa in fmNew.pas)
                    {
                        pa.id = fmNew.id;
                        if (pa.sh == sh)
                        {//同sh才扩展
                            if (insertAt == "r")
                            {
                                // Example: baserc=10, n=2, and a formula at 1-10-3 with a
                                // parameter whose r1_pa is "0", r1_pc=10, r2_pa is "5" and
                                // r2_pc=12. The copies are 1-11-3 with r 11 to 12 and 1-12-3 with
                                // r 12 to 12: r2 stays 12 because "5" is fixed, and an end below
                                // the start would be raised to it. A null _pa makes StartsWith
                                // throw.
                                if (pa.r1_pa == "0" || pa.r1_pa.StartsWith("+") || pa.r1_pa.StartsWith("-"))
                                    pa.r1_pc = pa.r1_pc + (i + 1);
                                if (pa.r2_pa == "0" || pa.r2_pa.StartsWith("+") || pa.r2_pa.StartsWith("-"))
                                    pa.r2_pc = pa.r2_pc + (i + 1);
                                if (pa.r2_pc < pa.r1_pc)
                                    pa.r2_pc = pa.r1_pc;
                            }
                            else
                            {
                                if (pa.c1_pa == "0" || pa.c1_pa.StartsWith("+") || pa.c1_pa.StartsWith("-"))
                                    pa.c1_pc = pa.c1_pc + (i + 1);
                                if (pa.c2_pa == "0" || pa.c2_pa.StartsWith("+") || pa.c2_pa.StartsWith("-"))
                                    pa.c2_pc = pa.c2_pc + (i + 1);
                                if (pa.c2_pc < pa.c1_pc)
                                    pa.c2_pc = pa.c1_pc;
                            }
                        }

                    }
                    fsNew.Add(fmNew);
                }
            }
            // The copies are stored by Formula2Db, which keeps each formula's i and each
            // parameter's own t. This runs after the move, so positions baserc+1 to baserc+n no
            // longer hold the shifted formulas.
            Formula2Db(kk, fsNew);
        }

        /// <summary>
        /// Removes the formulas on sh in the band baserc+1 to baserc+n, together with their
        /// parameters. The parameter rows go first because their delete finds them through an
        /// EXISTS on the wc_fm rows that the second statement removes. p1 binds kk, sh and both
        /// bounds for both statements.
        /// </summary>
        private void DeleteFs(string kk, int sh, string insertAt, int baserc, int n)
        {
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            p1.SetInt(1, "", sh);
            p1.SetInt(2, "", baserc);
            p1.SetInt(3, "", baserc + n);
            string sql = "delete from wc_fm_pa where kk=?";
            sql = sql + " and exists (select 1 from wc_fm where wc_fm_pa.id = wc_fm.id and wc_fm_pa.kk = wc_fm.kk and wc_fm_pa.t = wc_fm.t and wc_fm.sh=?";
            if (insertAt == "r")
                sql = sql + " and wc_fm.r>? and wc_fm.r<=?";
            else
                sql = sql + " and wc_fm.c>? and wc_fm.c<=?";
            sql = sql + ")";

            m_oDba.ExecSql(ref sql, p1);

            sql = "delete from wc_fm where kk=? and sh=?";
            if (insertAt == "r")
                sql = sql + " and r>? and r<=?";
            else
                sql = sql + " and c>? and c<=?";
            m_oDba.ExecSql(ref sql, p1);
        }

        /// <summary>
        /// Moves every wc_dvs row on sh that lies past baserc by n in r or in c, rebuilding its id
        /// in SQL; the other coordinate gets +0. With insertAt "c", baserc 4 and n 2, the filter is
        /// c&gt;4 and c becomes c+2. The validation formulas are rows in wc_fm and are moved by
        /// MoveFsByRow or MoveFsByCol.
        /// </summary>
        private void MoveDv(string kk, int sh, int baserc, int n, string insertAt)
        {
            string sql = "update wc_dvs set id=sh || '-' || (r+{0}) || '-' || (c+{1}),r=r+{0},c=c+{1} where {2}>{3} and sh={4} and kk=?";
            int r = 0;
            int c = 0;
            if (insertAt == "r")
                r = n;
            else
                c = n;
            sql = string.Format(sql, r, c, insertAt == "r" ? "r" : "c", baserc, sh);
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            m_oDba.ExecSql(ref sql, p1);
        }

        /// <summary>
        /// Copies each validation at baserc on sh into the n following positions, as CopyFs does,
        /// but without formulas because getFs is false. As there, a baserc of 0 means no position
        /// filter.
        /// </summary>
        private void CopyDv(string kk, int sh, int baserc, int n, string insertAt)
        {
            int r = 0;
            int c = 0;
            if (insertAt == "r")
                r = baserc;
            else
                c = baserc;
            Dictionary<string, ESWebDv> dvs = GetAllDvs(kk, sh, r, c, false);
            if (dvs == null || dvs.Count == 0) return;
            List<ESWebDv> dvNews = new List<ESWebDv>();
            for (int i = 0; i < n; i++)
            {
                foreach (string oId in dvs.Keys)
                {
                    var dvNew = Util.Clone(dvs[oId]);
                    if (insertAt == "r")
                        dvNew.r = dvNew.r + (i + 1);
                    else
                        dvNew.c = dvNew.c + (i + 1);
                    dvNew.id = joinId(dvNew.sh, dvNew.r, dvNew.c);
                    dvNews.Add(dvNew);
                }
            }
            Dv2Db(kk, dvNews);
        }

        /// <summary>
        /// Removes the validations on sh in the band baserc+1 to baserc+n; the bounds are bound as
        /// parameters together with kk and sh.
        /// </summary>
        private void DeleteDv(string kk, int sh, string insertAt, int baserc, int n)
        {
            string sql = "delete from wc_dvs where kk=? and sh=?";
            if (insertAt == "r")
                sql = sql + " and r>? and r<=?";
            else
                sql = sql + " and c>? and c<=?";
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            p1.SetInt(1, "", sh);
            p1.SetInt(2, "", baserc);
            p1.SetInt(3, "", baserc + n);
            m_oDba.ExecSql(ref sql, p1);
        }

        /// <summary>
        /// Applies the three steps of the formula moves to conditional formats. It computes each
        /// affected anchor's new id, re-keys that anchor's wc_fcs_fc rules with the flag guard
        /// against chains of colliding ids, clears the flags, and then moves wc_fcs itself. Their
        /// formulas are stored in wc_fm as t 3 and 4 and are moved by the formula move methods.
        /// </summary>
        private void MoveFcs(string kk, int sh, int baserc, int n, string insertAt)
        {
            int r = 0;
            int c = 0;
            if (insertAt == "r")
                r = n;
            else
                c = n;
            string col = insertAt == "r" ? "r" : "c";
            cESParams pKk = new cESParams();
            pKk.SetText(0, "", kk);
            string sql = "select sh || '-' || (r+{0}) || '-' || (c+{1}) as newId,id as oldId from wc_fcs where {2}>{3} and sh={4} and kk=?";
            sql = string.Format(sql, r, c, col, baserc, sh);
            using (IESRecordset rs = m_oDba.ExecQuery(sql, pKk))
            {
                if (!rs.eof)
                {
                    sql = "update wc_fcs_fc set id=?,flag=1 where id=? and kk=? and (flag is null or flag=0)";
                    while (!rs.eof)
                    {
                        string sql2 = sql;//可能重复
                        cESParams p2 = new cESParams();
                        p2.SetText(0, "", rs.get_fieldsText("newId"));
                        p2.SetText(1, "", rs.get_fieldsText("oldId"));
                        p2.SetText(2, "", kk);
                        m_oDba.ExecSql(ref sql2, p2);
                        rs.MoveNext();
                    }
                    sql = "update wc_fcs_fc set flag=0 where kk=? and flag=1";
                    m_oDba.ExecSql(ref sql, pKk);
                }
            }
            sql = "update wc_fcs set id=sh || '-' || (r+{0}) || '-' || (c+{1}),r=r+{0},c=c+{1} where {2}>{3} and sh={4} and kk=?";
            sql = string.Format(sql, r, c, col, baserc, sh);
            m_oDba.ExecSql(ref sql, pKk);
        }

        /// <summary>
        /// Copies each conditional format anchored at baserc into the n following positions and
        /// gives every rule the new id. Formulas are neither loaded nor copied here.
        /// </summary>
        private void CopyFcs(string kk, int sh, int baserc, int n, string insertAt)
        {
            int r = 0;
            int c = 0;
            if (insertAt == "r")
                r = baserc;
            else
                c = baserc;
            Dictionary<string, ESWebFmtCond> fcs = GetAllFcs(kk, sh, r, c, false);
            if (fcs == null || fcs.Count == 0) return;
            List<ESWebFmtCond> fcsNews = new List<ESWebFmtCond>();
            for (int i = 0; i < n; i++)
            {
                foreach (string oId in fcs.Keys)
                {
                    var fcsNew = Util.Clone(fcs[oId]);
                    if (insertAt == "r")
                        fcsNew.r = fcsNew.r + (i + 1);
                    else
                        fcsNew.c = fcsNew.c + (i + 1);
                    fcsNew.id = joinId(fcsNew.sh, fcsNew.r, fcsNew.c);
                    foreach (var item in fcsNew.fcs)
                    {
                        item.id = fcsNew.id;
                    }
                    fcsNews.Add(fcsNew);
                }
            }
            Fcs2Db(kk, fcsNews);
        }

        /// <summary>
        /// Deletes rules before anchors, because the rule delete finds its rows through an EXISTS
        /// on wc_fcs.
        /// </summary>
        private void DeleteFcs(string kk, int sh, string insertAt, int baserc, int n)
        {
            cESParams p1 = new cESParams();
            p1.SetText(0, "", kk);
            p1.SetInt(1, "", sh);
            p1.SetInt(2, "", baserc);
            p1.SetInt(3, "", baserc + n);
            string sql = "delete from wc_fcs_fc where kk=?";
            sql = sql + " and exists (select 1 from wc_fcs where wc_fcs_fc.id = wc_fcs.id and wc_fcs_fc.kk = wc_fcs.kk and wc_fcs.sh=?";
            if (insertAt == "r")
                sql = sql + " and wc_fcs.r>? and wc_fcs.r<=?";
            else
                sql = sql + " and wc_fcs.c>? and wc_fcs.c<=?";
            sql = sql + ")";

            m_oDba.ExecSql(ref sql, p1);

            sql = "delete from wc_fcs where kk=? and sh=?";
            if (insertAt == "r")
                sql = sql + " and r>? and r<=?";
            else
                sql = sql + " and c>? and c<=?";
            m_oDba.ExecSql(ref sql, p1);
        }

        #endregion

        #region 插入数据库

        /// <summary>
        /// Inserts formula objects without deleting anything first. Unlike LoadWebContent_fm it
        /// keeps the formula's i and each parameter's own t, and it treats a null pas list as
        /// empty.
        /// </summary>
        private void Formula2Db(string kk, List<ESWebFormula> fs)
        {
            if (fs == null || fs.Count == 0) return;
            cESParams p1 = new cESParams();
            cESParams p2 = new cESParams();
            foreach (var fm in fs)
            {
                p1.SetText(0, "", kk);
                p1.SetText(1, "", fm.id);
                p1.SetInt(2, "", fm.t);
                p1.SetInt(3, "", fm.sh);
                p1.SetInt(4, "", fm.i);
                p1.SetText(5, "", fm.txt);
                p1.SetText(6, "", fm.txt1);
                p1.SetInt(7, "", fm.r);
                p1.SetInt(8, "", fm.c);
                p1.SetInt(9, "", fm.deep);
                if (fm.pas != null && fm.pas.Count > 0)
                    foreach (var pa in fm.pas)
                    {
                        p2.SetText(0, "", kk);
                        p2.SetText(1, "", fm.id);
                        p2.SetInt(2, "", pa.t);
                        p2.SetInt(3, "", pa.sh);
                        p2.SetInt(4, "", pa.r1_pc);
                        p2.SetInt(5, "", pa.c1_pc);
                        p2.SetInt(6, "", pa.r2_pc);
                        p2.SetInt(7, "", pa.c2_pc);
                        p2.SetText(8, "", pa.r1_pa);
                        p2.SetText(9, "", pa.c1_pa);
                        p2.SetText(10, "", pa.r2_pa);
                        p2.SetText(11, "", pa.c2_pa);
                        p2.SetInt(12, "", pa.i);
                        p2.SetText(13, "", pa.txt);
                    }
            }
            string sql;
            sql = "insert into wc_fm(kk,id,t,sh,i,txt,txt1,r,c,deep)values(?,?,?,?,?,?,?,?,?,?)";
            if (p1.count > 0) m_oDba.ExecSql(ref sql, p1);
            sql = "insert into wc_fm_pa(kk,id,t,sh_pc,r1_pc,c1_pc,r2_pc,c2_pc,r1_pa,c1_pa,r2_pa,c2_pa,i,txt_pa)" +
                "values(?,?,?,?,?,?,?,?,?,?,?,?,?,?)";
            if (p2.count > 0) m_oDba.ExecSql(ref sql, p2);
        }

        /// <summary>
        /// Inserts validation rows from objects; as_ goes into the bracketed [as] column.
        /// </summary>
        private void Dv2Db(string kk, List<ESWebDv> dvs)
        {
            if (dvs == null || dvs.Count == 0) return;
            cESParams p_dvs = new cESParams();
            foreach (var dv in dvs)
            {
                p_dvs.SetText(0, "", kk);
                p_dvs.SetText(1, "", dv.id);
                p_dvs.SetInt(2, "", dv.sh);
                p_dvs.SetInt(3, "", dv.r);
                p_dvs.SetInt(4, "", dv.c);
                p_dvs.SetInt(5, "", dv.t);
                p_dvs.SetInt(6, "", dv.op);
                p_dvs.SetText(7, "", dv.it);
                p_dvs.SetText(8, "", dv.im);
                p_dvs.SetInt(9, "", dv.as_);
                p_dvs.SetText(10, "", dv.et);
                p_dvs.SetText(11, "", dv.em);
                p_dvs.SetText(12, "", dv.ib);
                p_dvs.SetText(13, "", dv.si);
                p_dvs.SetText(14, "", dv.se);
                p_dvs.SetText(15, "", dv.ime);
            }
            string sql;
            sql = "insert into wc_dvs(kk,id,sh,r,c,t,op,it,im,[as],et,em,ib,si,se,ime)values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)";
            if (p_dvs.count > 0) m_oDba.ExecSql(ref sql, p_dvs);
        }

        /// <summary>
        /// Inserts conditional-format anchors and their rules. Every rule row takes the anchor's
        /// id, not the rule's own id field.
        /// </summary>
        private void Fcs2Db(string kk, List<ESWebFmtCond> fcs)
        {
            if (fcs == null || fcs.Count == 0) return;
            cESParams p_fcs = new cESParams();
            cESParams p_fcs_fc = new cESParams();
            foreach (var fc in fcs)
            {
                p_fcs.SetText(0, "", kk);
                p_fcs.SetText(1, "", fc.id);
                p_fcs.SetInt(2, "", fc.sh);
                p_fcs.SetInt(3, "", fc.r);
                p_fcs.SetInt(4, "", fc.c);
                p_fcs.SetText(5, "", fc.xl);
                foreach (var fcsFc in fc.fcs)
                {
                    p_fcs_fc.SetText(0, "", kk);
                    p_fcs_fc.SetText(1, "", fc.id);
                    p_fcs_fc.SetInt(2, "", fcsFc.i);
                    p_fcs_fc.SetInt(3, "", fcsFc.type);
                    p_fcs_fc.SetInt(4, "", fcsFc.op);
                    p_fcs_fc.SetText(5, "", fcsFc.xl);
                    p_fcs_fc.SetInt(6, "", fcsFc.stopIfTrue);
                    p_fcs_fc.SetText(7, "", fcsFc.t);
                    p_fcs_fc.SetText(8, "", fcsFc.top);
                }
            }
            string sql;
            sql = "insert into wc_fcs(kk,id,sh,r,c,xl)values(?,?,?,?,?,?)";
            if (p_fcs.count > 0) m_oDba.ExecSql(ref sql, p_fcs);
            sql = "insert into wc_fcs_fc(kk,id,i,type,op,xl,stopIfTrue,t,top)values(?,?,?,?,?,?,?,?,?)";
            if (p_fcs_fc.count > 0) m_oDba.ExecSql(ref sql, p_fcs_fc);
        }

        #endregion

        #region 数据库到对象

        /// <summary>
        /// Reads every row into a list in recordset order, keeping duplicate ids. The recordset
        /// must contain all nine named columns.
        /// </summary>
        private List<ESWebFormula> Rs2Fs(IESRecordset rs)
        {
            List<ESWebFormula> list = new List<ESWebFormula>();
            while (!rs.eof)
            {
                ESWebFormula fm = new ESWebFormula();
                fm.id = rs.get_fieldsText("id");
                fm.t = rs.get_fieldsInt("t");
                fm.i = rs.get_fieldsInt("i");
                fm.txt = rs.get_fieldsText("txt");
                fm.txt1 = rs.get_fieldsText("txt1");
                fm.sh = rs.get_fieldsInt("sh");
                fm.r = rs.get_fieldsInt("r");
                fm.c = rs.get_fieldsInt("c");
                fm.deep = rs.get_fieldsInt("deep");
                list.Add(fm);
                rs.MoveNext();
            }
            return list;
        }

        /// <summary>
        /// Attaches each parameter row to every formula in the list that has the same id. Matching
        /// is by id alone, not t, and rows with no matching id are skipped. Each row scans the
        /// whole list.
        /// </summary>
        private void Rs2FsPa(IESRecordset rs, ref List<ESWebFormula> list)
        {
            while (!rs.eof)
            {
                string id = rs.get_fieldsText("id");
                foreach (var fm in list)
                {
                    if (fm.id == id)
                    {
                        ESWebFormulaPa pa = new ESWebFormulaPa();
                        pa.id = rs.get_fieldsText("id");
                        pa.t = rs.get_fieldsInt("t");
                        pa.sh = rs.get_fieldsInt("sh_pc");
                        pa.r1_pc = rs.get_fieldsInt("r1_pc");
                        pa.c1_pc = rs.get_fieldsInt("c1_pc");
                        pa.r2_pc = rs.get_fieldsInt("r2_pc");
                        pa.c2_pc = rs.get_fieldsInt("c2_pc");
                        pa.r1_pa = rs.get_fieldsText("r1_pa");
                        pa.c1_pa = rs.get_fieldsText("c1_pa");
                        pa.r2_pa = rs.get_fieldsText("r2_pa");
                        pa.c2_pa = rs.get_fieldsText("c2_pa");
                        pa.i = rs.get_fieldsInt("i");
                        pa.txt = rs.get_fieldsText("txt_pa");
                        fm.pas.Add(pa);
                    }
                }
                rs.MoveNext();
            }
            return;
        }

        /// <summary>
        /// Maps only the current row. Returns null at eof, which GetOneFormula treats as no
        /// formula.
        /// </summary>
        private ESWebFormula Rs2ESWebFormula(IESRecordset rs)
        {
            if (rs.eof) return null;

            ESWebFormula fm = new ESWebFormula();
            fm.id = rs.get_fieldsText("id");
            fm.t = rs.get_fieldsInt("t");
            fm.i = rs.get_fieldsInt("i");
            fm.txt = rs.get_fieldsText("txt");
            fm.txt1 = rs.get_fieldsText("txt1");
            fm.sh = rs.get_fieldsInt("sh");
            fm.r = rs.get_fieldsInt("r");
            fm.c = rs.get_fieldsInt("c");
            fm.deep = rs.get_fieldsInt("deep");
            return fm;
        }

        /// <summary>
        /// Appends every remaining row to fm.pas in order; fm must not be null.
        /// </summary>
        private void Rs2ESWebFormulaPa(IESRecordset rs, ref ESWebFormula fm)
        {
            while (!rs.eof)
            {
                string id = rs.get_fieldsText("id");

                ESWebFormulaPa pa = new ESWebFormulaPa();
                pa.id = rs.get_fieldsText("id");
                pa.t = rs.get_fieldsInt("t");
                pa.sh = rs.get_fieldsInt("sh_pc");
                pa.r1_pc = rs.get_fieldsInt("r1_pc");
                pa.c1_pc = rs.get_fieldsInt("c1_pc");
                pa.r2_pc = rs.get_fieldsInt("r2_pc");
                pa.c2_pc = rs.get_fieldsInt("c2_pc");
                pa.r1_pa = rs.get_fieldsText("r1_pa");
                pa.c1_pa = rs.get_fieldsText("c1_pa");
                pa.r2_pa = rs.get_fieldsText("r2_pa");
                pa.c2_pa = rs.get_fieldsText("c2_pa");
                pa.i = rs.get_fieldsInt("i");
                pa.txt = rs.get_fieldsText("txt_pa");
                fm.pas.Add(pa);
                rs.MoveNext();
            }
            return;
        }

        /// <summary>
        /// Builds a dictionary keyed by id. When several rows share an id, the first row wins and
        /// later ones are skipped.
        /// </summary>
        private Dictionary<string, ESWebFormula> Rs2ESWebFormulas(IESRecordset rs)
        {
            Dictionary<string, ESWebFormula> formula = new Dictionary<string, ESWebFormula>();
            if (rs.eof) return formula;
            ESWebFormula fm = null;
            while (!rs.eof)
            {
                string id = rs.get_fieldsText("id");
                if (!formula.ContainsKey(id))
                {
                    fm = new ESWebFormula();
                    fm.id = rs.get_fieldsText("id");
                    fm.t = rs.get_fieldsInt("t");
                    fm.txt = rs.get_fieldsText("txt");
                    fm.txt1 = rs.get_fieldsText("txt1");
                    fm.i = rs.get_fieldsInt("i");
                    fm.sh = rs.get_fieldsInt("sh");
                    fm.r = rs.get_fieldsInt("r");
                    fm.c = rs.get_fieldsInt("c");
                    fm.deep = rs.get_fieldsInt("deep");
                    formula.Add(id, fm);
                }
                rs.MoveNext();
            }
            return formula;
        }

        /// <summary>
        /// Attaches parameter rows to the formula with their id and skips ids missing from the
        /// dictionary. Called after Rs2ESWebFormulas, so the keys already exist.
        /// </summary>
        private void Rs2ESWebFormulaPa(IESRecordset rs, ref Dictionary<string, ESWebFormula> formulas)
        {
            while (!rs.eof)
            {
                string id = rs.get_fieldsText("id");
                if (!formulas.ContainsKey(id))
                {
                    rs.MoveNext();
                    continue;
                }
                ESWebFormula fm = formulas[id];
                ESWebFormulaPa pa = new ESWebFormulaPa();
                pa.id = rs.get_fieldsText("id");
                pa.t = rs.get_fieldsInt("t");
                pa.sh = rs.get_fieldsInt("sh_pc");
                pa.r1_pc = rs.get_fieldsInt("r1_pc");
                pa.c1_pc = rs.get_fieldsInt("c1_pc");
                pa.r2_pc = rs.get_fieldsInt("r2_pc");
                pa.c2_pc = rs.get_fieldsInt("c2_pc");
                pa.r1_pa = rs.get_fieldsText("r1_pa");
                pa.c1_pa = rs.get_fieldsText("c1_pa");
                pa.r2_pa = rs.get_fieldsText("r2_pa");
                pa.c2_pa = rs.get_fieldsText("c2_pa");
                pa.i = rs.get_fieldsInt("i");
                pa.txt = rs.get_fieldsText("txt_pa");
                fm.pas.Add(pa);
                rs.MoveNext();
            }
            return;
        }

        /// <summary>
        /// Builds one ESWebDv per distinct id; the first row for an id wins.
        /// </summary>
        private Dictionary<string, ESWebDv> Rs2ESWebDvs(IESRecordset rs)
        {
            Dictionary<string, ESWebDv> dvs = new Dictionary<string, ESWebDv>();
            while (!rs.eof)
            {
                string id = rs.get_fieldsText("id");
                if (!dvs.ContainsKey(id))
                {
                    ESWebDv dv = new ESWebDv();
                    dv.id = id;
                    dv.sh = rs.get_fieldsInt("sh");
                    dv.r = rs.get_fieldsInt("r");
                    dv.c = rs.get_fieldsInt("c");
                    dv.t = rs.get_fieldsInt("t");
                    dv.op = rs.get_fieldsInt("op");
                    dv.it = rs.get_fieldsText("it");
                    dv.im = rs.get_fieldsText("im");
                    dv.as_ = rs.get_fieldsInt("as");
                    dv.et = rs.get_fieldsText("et");
                    dv.em = rs.get_fieldsText("em");
                    dv.ib = rs.get_fieldsText("ib");
                    dv.si = rs.get_fieldsText("si");
                    dv.se = rs.get_fieldsText("se");
                    dv.ime = rs.get_fieldsText("ime");
                    dvs.Add(id, dv);
                }
                rs.MoveNext();
            }
            return dvs;
        }

        private ESWebDv Rs2ESWebDv(IESRecordset rs)
        {
            if (rs.eof) return null;
            ESWebDv dv = new ESWebDv();
            dv.id = rs.get_fieldsText("id");
            dv.sh = rs.get_fieldsInt("sh");
            dv.r = rs.get_fieldsInt("r");
            dv.c = rs.get_fieldsInt("c");
            dv.t = rs.get_fieldsInt("t");
            dv.op = rs.get_fieldsInt("op");
            dv.it = rs.get_fieldsText("it");
            dv.im = rs.get_fieldsText("im");
            dv.as_ = rs.get_fieldsInt("as");
            dv.et = rs.get_fieldsText("et");
            dv.em = rs.get_fieldsText("em");
            dv.ib = rs.get_fieldsText("ib");
            dv.si = rs.get_fieldsText("si");
            dv.se = rs.get_fieldsText("se");
            dv.ime = rs.get_fieldsText("ime");
            return dv;
        }

        /// <summary>
        /// Builds one anchor per distinct id with an empty rule list, which GetAllFcs fills
        /// afterwards.
        /// </summary>
        private Dictionary<string, ESWebFmtCond> Rs2ESWebFcs(IESRecordset rs)
        {
            Dictionary<string, ESWebFmtCond> fcs = new Dictionary<string, ESWebFmtCond>();
            while (!rs.eof)
            {
                string id = rs.get_fieldsText("id");
                if (!fcs.ContainsKey(id))
                {
                    ESWebFmtCond f = new ESWebFmtCond();
                    f.id = id;
                    f.sh = rs.get_fieldsInt("sh");
                    f.r = rs.get_fieldsInt("r");
                    f.c = rs.get_fieldsInt("c");
                    f.xl = rs.get_fieldsText("xl");
                    fcs.Add(id, f);
                }
                rs.MoveNext();
            }
            return fcs;
        }

        /// <summary>
        /// Maps the current row only and returns null at eof. GetAllFcs calls it inside its own
        /// loop and moves the recordset itself.
        /// </summary>
        private ESWebFmtCondItem Rs2ESWebFcsItem(IESRecordset rs)
        {
            if (rs.eof) return null;
            ESWebFmtCondItem item = new ESWebFmtCondItem();
            item.id = rs.get_fieldsText("id");
            item.i = rs.get_fieldsInt("i");
            item.type = rs.get_fieldsInt("type");
            item.op = rs.get_fieldsInt("op");
            item.xl = rs.get_fieldsText("xl");
            item.stopIfTrue = rs.get_fieldsInt("stopIfTrue");
            item.t = rs.get_fieldsText("t");
            item.top = rs.get_fieldsText("top");
            return item;
        }

        #endregion

        #region 扩展row(col),有dom到数据库

        /// <summary>
        /// 利用tp和数据库中的数据，扩展行或列，并更新tp和数据库中的数据，
        /// </summary>
        /// <param name="tpXml">tp的xml文件，传入前xml必须已经拆分</param>
        /// <param name="tId">表格编号</param>
        /// <param name="lockAreaXml">锁定区域的dom</param>
        /// <param name="insertRowNum">正数为插入行，负数删除行</param>
        /// <param name="insertAt">r插入行，c插入列</param>
        /// <param name="insertBase"></param>
        /// <param name="deleteAt">扩展到这一行(列)，-1为全部，删除的情况有用，下移的情况，
        /// 下移前第一行的位置，也就是deleteAt的位置，一般情况就是insertBase+1，就是下面第一行的位置</param>
        /// <param name="belowLastRow">是不是显示在最下一行之下。客户端传来，为了兼容，没用这个参数</param>
        public bool ExpandTableForWeb(string kk, ref string tpXml, int tId, ref string lockAreaXml, ref string printProp, int insertRowNum,
            string insertAt, ref int insertBase, int deleteAt, bool belowLastRow = false, string sD = "")
        {
            // Public entry for expanding a table from client XML strings, run in one transaction
            // that is rolled back on any exception. tpXml, and lockAreaXml and printProp when
            // present, come back rewritten; insertBase returns the base position that ExpandTable0
            // computed. An empty lockAreaXml or one equal to "*", and an empty printProp, mean
            // that part is skipped and returned unchanged.
            try
            {
                m_oDba.BeginTrans();

                XmlDocument webContentDoc = new XmlDocument();
                XmlElement webContentRoot;
                XmlElement lockAreaRoot = null;
                XmlElement printPropRoot = null;
                XmlElement SdocDRoot;

                // The same XmlDocument loads each string in turn. LoadXml replaces the document's
                // content, so each earlier root is detached but keeps its whole subtree;
                // ExpandTable0 edits those detached trees, and OuterXml serialises them
                // afterwards.
                webContentDoc.LoadXml(tpXml);
                webContentRoot = webContentDoc.DocumentElement;
                // The ts/t node with the given i must exist, because ExpandTable0 reads its
                // attributes at once and a null node throws.
                XmlElement oTableNode = (XmlElement)webContentRoot.SelectSingleNode("ts/t[@i=" + tId + "]");//得到表格节点

                if (!string.IsNullOrEmpty(lockAreaXml) && lockAreaXml != "*")
                {
                    webContentDoc.LoadXml(lockAreaXml);
                    lockAreaRoot = webContentDoc.DocumentElement;//锁定区域节点
                }

                if (!string.IsNullOrEmpty(printProp))
                {
                    webContentDoc.LoadXml(printProp);
                    printPropRoot = webContentDoc.DocumentElement;
                }

                if (!string.IsNullOrEmpty(sD))
                {
                    webContentDoc.LoadXml(sD);
                    SdocDRoot = webContentDoc.DocumentElement;
                }
                else
                {
                    //构造一个
                    SdocDRoot = webContentDoc.CreateElement("d");
                }

                // useForPrint is false here, so ExpandTable0 always goes on to charts and the
                // database.
                bool useForPrint = false;
                bool bol = ExpandTable0(kk, ref webContentRoot, ref oTableNode, ref lockAreaRoot,
                    ref printPropRoot, insertRowNum, insertAt, ref insertBase, deleteAt, belowLastRow, useForPrint, SdocDRoot);

                tpXml = webContentRoot.OuterXml;
                if (lockAreaRoot != null) lockAreaXml = lockAreaRoot.OuterXml;
                if (printPropRoot != null) printProp = printPropRoot.OuterXml;

                m_oDba.CommitTrans();
                return bol;
            }
            catch (Exception ex)
            {
                m_oDba.RollbackTrans();
                throw ex;
            }
        }

        /// <summary>
        /// 利用tp，扩展行或列
        /// </summary>
        /// <param name="tpRoot">tp的xml文件，传入前xml必须已经拆分</param>
        /// <param name="tNode">表格节点</param>
        /// <param name="lockAreaRoot">锁定区域的dom</param>
        /// <param name="insertRowNum">正数为插入行，负数删除行</param>
        /// <param name="insertAt">r插入行，c插入列</param>
        /// <param name="insertBase"></param>
        /// <param name="deleteAt">扩展到这一行(列)，-1为全部，删除的情况有用，下移的情况，
        /// 下移前第一行的位置，也就是deleteAt的位置，一般情况就是insertBase+1，就是下面第一行的位置</param>
        /// <param name="belowLastRow">是不是显示在最下一行之下。客户端没传，为了兼容，TP使用，把最后一行复制到下一行</param>
        /// <param name="useForPrint">仅打印属性用到，传入为true，数据属性直接复制一份，</param>
        /// <returns>为true表示扩展成功，为false表示扩展不成功，主要出现在，拆解根本原因是TableExpand方法，在表格（扩展方向）之后插入行或列（扩展到）时，可能出现扩展不成功的情况</returns>
        private bool ExpandTable0(string kk, ref XmlElement tpRoot, ref XmlElement tNode, ref XmlElement lockAreaRoot
            , ref XmlElement printProp, int insertRowNum, string insertAt, ref int insertBase, int deleteAt
            , bool belowLastRow = false, bool useForPrint = false, XmlElement DNode = null)
        {
            // Applies one insertion (insertRowNum > 0) or deletion (insertRowNum < 0) of rows
            // (insertAt "r") or columns ("c") to the table tNode and everything after it in the
            // XML, then to the wc_ tables. It never returns false: every completed path returns
            // true, and any exception is rethrown.
            try
            {
                // Frames whose hm equals this value ("2" for r, "1" for c) are not stretched in
                // the loop below; every other frame gets its end moved by insertRowNum.
                string point_right_left = insertAt == "r" ? "2" : "1";

                int tableInRng_r1 = -1, tableInRng_r2 = -1;
                // For an s="3" table the expand range comes from its f child with hm=0; for any
                // other table it comes from the table's own r1/r2 (or c1/c2). For s="3" that f
                // must exist, or the call throws.
                if (tNode.GetAttribute("s") == "3")
                {
                    //主副表结合报表
                    tableInRng_r1 = int.Parse(tNode.SelectSingleNode("f[@hm=0]").Attributes.GetNamedItem(insertAt + "1").InnerText);  //主表扩展区域的起始外行/列
                    tableInRng_r2 = int.Parse(tNode.SelectSingleNode("f[@hm=0]").Attributes.GetNamedItem(insertAt + "2").InnerText);  //主表扩展区域的结束外行/列
                }
                else
                {
                    tableInRng_r1 = int.Parse(tNode.GetAttribute(insertAt + "1"));  //插入的行/列之前的行/列
                    tableInRng_r2 = int.Parse(tNode.GetAttribute(insertAt + "2"));  //插入的行/列之后的行/列
                }
                int tId = int.Parse(tNode.GetAttribute("i"));  //表格id

                #region 设置关键位置的参数
                int rcBase;
                // rcBase is the position after which rows are inserted or removed. Without
                // insertBase it is the table's start+1 for a deletion or its end-1 for an
                // insertion; otherwise it is insertBase-1. It is raised to tableInRng_r1+1 only
                // when it falls below tableInRng_r1. For a table with r1=3 and r2=10: insertBase 0
                // with an insertion gives 9, insertBase 5 gives 4, insertBase 4 gives 3, and
                // insertBase 2 gives 1, which is raised to 4.
                if (insertBase <= 0)
                {
                    if (insertRowNum < 0)//删除
                    {
                        rcBase = int.Parse(tNode.GetAttribute(insertAt + "1")) + 1;
                    }
                    else
                    {
                        rcBase = int.Parse(tNode.GetAttribute(insertAt + "2")) - 1;
                    }
                }
                else
                {
                    rcBase = insertBase - 1;
                }
                if (tableInRng_r1 > rcBase)
                {
                    rcBase = tableInRng_r1 + 1;
                }
                string shId = tNode.GetAttribute("sh");
                #endregion

                // Only the table's end moves by insertRowNum; its start stays.
                tNode.SetAttribute(insertAt + "2", (int.Parse(tNode.GetAttribute(insertAt + "2")) + insertRowNum).ToString());//移动表格节点的扩展边界

                int i;
                //1.移动当前表格外部的锁定区域
                for (i = 0; i < tNode.ChildNodes.Count; i++)
                {
                    XmlElement oFrame = (XmlElement)tNode.ChildNodes[i];
                    if (oFrame.GetAttribute("hm") != point_right_left)
                        oFrame.SetAttribute(insertAt + "2", (int.Parse(oFrame.GetAttribute(insertAt + "2")) + insertRowNum).ToString());
                    else
                    {
                        // Frames with that hm are moved whole only in s="4" tables, and only when
                        // they start after insertBase.
                        if (tNode.GetAttribute("s") == "4" //用于并列表格，并列表格需要修改上下左右框的区域
                            && int.Parse(oFrame.GetAttribute(insertAt + "1")) > insertBase)//在表格内部往下移的情况，同修改点3
                        {
                            oFrame.SetAttribute(insertAt + "1", (int.Parse(oFrame.GetAttribute(insertAt + "1")) + insertRowNum).ToString());
                            oFrame.SetAttribute(insertAt + "2", (int.Parse(oFrame.GetAttribute(insertAt + "2")) + insertRowNum).ToString());
                        }
                    }
                }

                //2.移动表格下方或右方的表格节点里面的数据
                XmlNodeList nl;
                // Tables other than tId on the same sh that start after rcBase are moved whole.
                // Those that start at or before rcBase and end after it are only lengthened, and
                // the frames of other tables get the same two treatments below. The XPath compares
                // attributes as numbers, so they must be numeric.
                nl = tpRoot.SelectNodes("ts/t[@i!='" + tId + "' and @sh = '" + shId + "' and @" + insertAt + "1 > " + rcBase + "]");
                for (i = 0; i < nl.Count; i++)
                {
                    XmlElement nxt = (XmlElement)nl.Item(i);
                    nxt.SetAttribute(insertAt + "1", (int.Parse(nxt.GetAttribute(insertAt + "1")) + insertRowNum).ToString());
                    nxt.SetAttribute(insertAt + "2", (int.Parse(nxt.GetAttribute(insertAt + "2")) + insertRowNum).ToString());
                }

                nl = tpRoot.SelectNodes("ts/t[@i!='" + tId + "' and @sh = '" + shId + "' and (@" + insertAt + "1<=" + rcBase + " and @" + insertAt + "2>" + rcBase + ")]");
                for (i = 0; i < nl.Count; i++)
                {
                    XmlElement oTable = (XmlElement)nl.Item(i);
                    oTable.SetAttribute(insertAt + "2", (int.Parse(oTable.GetAttribute(insertAt + "2")) + insertRowNum).ToString());
                }


                nl = tpRoot.SelectNodes("ts/t/f[../@i!='" + tId + "'  and @sh='" + shId + "' and @" + insertAt + "1>" + rcBase + "]");
                for (i = 0; i < nl.Count; i++)
                {
                    XmlElement oFrame = (XmlElement)nl.Item(i);
                    oFrame.SetAttribute(insertAt + "1", (int.Parse(oFrame.GetAttribute(insertAt + "1")) + insertRowNum).ToString());
                    oFrame.SetAttribute(insertAt + "2", (int.Parse(oFrame.GetAttribute(insertAt + "2")) + insertRowNum).ToString());
                }


                nl = tpRoot.SelectNodes("ts/t/f[../@i!='" + tId + "'  and @sh='" + shId + "' and (@" + insertAt + "1<=" + rcBase + " and @" + insertAt + "2>" + rcBase + ")]");
                for (i = 0; i < nl.Count; i++)
                {
                    XmlElement oFrame = (XmlElement)nl.Item(i);
                    oFrame.SetAttribute(insertAt + "2", (int.Parse(oFrame.GetAttribute(insertAt + "2")) + insertRowNum).ToString());
                }
                //3.移动锁定区域里面的数据
                if (lockAreaRoot != null)
                {
                    int jg;
                    // jg is the lock-area position to shift after: normally rcBase, but the
                    // table's old end when belowLastRow is set and insertBase equals that end.
                    if (belowLastRow && insertBase == tableInRng_r2)
                    {
                        jg = tableInRng_r2;
                    }
                    else
                    {
                        jg = rcBase;
                    }

                    XmlElement line;

                    // Lock cells starting after jg move, ends at or after jg move, and a cell
                    // exactly at jg with no end gets an end of start+insertRowNum. With jg 9 and 2
                    // inserted, a cell with r1=9 and no r2 gets r2=11, while its r1 stays 9
                    // because the first selection needs r1 > 9.
                    nl = lockAreaRoot.SelectNodes("sh/cell[../@i=" + shId + " and @" + insertAt + "1>" + jg + "]");
                    for (i = 0; i < nl.Count; i++)
                    {
                        line = (XmlElement)nl.Item(i);
                        line.SetAttribute(insertAt + "1", (int.Parse(line.GetAttribute(insertAt + "1")) + insertRowNum).ToString());
                    }

                    nl = lockAreaRoot.SelectNodes("sh/cell[../@i=" + shId + " and @" + insertAt + "2>=" + jg + "]");
                    for (i = 0; i < nl.Count; i++)
                    {
                        line = (XmlElement)nl.Item(i);
                        line.SetAttribute(insertAt + "2", (int.Parse(line.GetAttribute(insertAt + "2")) + insertRowNum).ToString());
                    }

                    nl = lockAreaRoot.SelectNodes("sh/cell[../@i=" + shId + " and @" + insertAt + "1=" + jg + " and not(@" + insertAt + "2)]");
                    for (i = 0; i < nl.Count; i++)
                    {
                        line = (XmlElement)nl.Item(i);
                        line.SetAttribute(insertAt + "2", (int.Parse(line.GetAttribute(insertAt + "1")) + insertRowNum).ToString());
                    }
                }

                //4.移动表格属性
                XmlElement oPropNode = (XmlElement)tpRoot.SelectSingleNode("WebContent/bk/sh[@i='" + shId + "']");
                // The WebContent/bk/sh node for this sh must exist, or the call throws. Its count
                // attribute for r or c changes by insertRowNum.
                oPropNode.SetAttribute(insertAt + "n", (int.Parse(oPropNode.GetAttribute(insertAt + "n")) + insertRowNum).ToString());
                if (insertAt == "r")
                {
                    // Row-height entries move their start and their end independently, so an entry
                    // spanning rcBase is only lengthened.
                    nl = oPropNode.SelectNodes("att/rows/rowheight/row[@r1>" + rcBase + "]");
                    for (i = 0; i < nl.Count; i++)
                    {
                        XmlElement row = (XmlElement)nl.Item(i);
                        row.SetAttribute("r1", (int.Parse(row.GetAttribute("r1")) + insertRowNum).ToString());
                    }

                    nl = oPropNode.SelectNodes("att/rows/rowheight/row[@r2>" + rcBase + "]");
                    for (i = 0; i < nl.Count; i++)
                    {
                        XmlElement row = (XmlElement)nl.Item(i);
                        row.SetAttribute("r2", (int.Parse(row.GetAttribute("r2")) + insertRowNum).ToString());
                    }

                    XmlElement rows = (XmlElement)oPropNode.SelectSingleNode("att/rows[@useStandardHeight]");
                    if (rows != null && !string.IsNullOrEmpty(rows.GetAttribute("useStandardHeight")))
                    {
                        // useStandardHeight is a comma list of r values rebuilt around rcBase.
                        // With "2,9,12", rcBase 9 and 2 inserted, 2 stays, 9 becomes 9,10,11 and
                        // 12 becomes 14, giving "2,9,10,11,14". With 3 removed, 9 is dropped, 12
                        // becomes 9 and is kept, and 11 would become 8 and be dropped because it
                        // falls below rcBase. A non-numeric entry makes int.Parse throw.
                        List<int> newRows = new List<int>();
                        string[] tmpRows = rows.GetAttribute("useStandardHeight").Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                        foreach (int rn in tmpRows.Select(_t => int.Parse(_t)))
                        {
                            if (rn < rcBase)
                                newRows.Add(rn);
                            else if (rn == rcBase)
                            {
                                if (insertRowNum >= 0)
                                    for (int k = 0; k <= insertRowNum; k++)
                                        newRows.Add(rn + k);
                            }
                            else if (rn > rcBase && rn + insertRowNum >= rcBase) { newRows.Add(rn + insertRowNum); }
                        }
                        rows.SetAttribute("useStandardHeight", string.Join(",", newRows));
                    }
                }
                if (insertAt == "c")
                {
                    // Column widths move the same way as row heights, but there is no
                    // standard-width list to rebuild.
                    nl = oPropNode.SelectNodes("att/cols/colwidth/col[@c1>" + rcBase + "]");
                    for (i = 0; i < nl.Count; i++)
                    {
                        XmlElement row = (XmlElement)nl.Item(i);
                        row.SetAttribute("c1", (int.Parse(row.GetAttribute("c1")) + insertRowNum).ToString());
                    }
                    nl = oPropNode.SelectNodes("att/cols/colwidth/col[@c2>" + rcBase + "]");
                    for (i = 0; i < nl.Count; i++)
                    {
                        XmlElement row = (XmlElement)nl.Item(i);
                        row.SetAttribute("c2", (int.Parse(row.GetAttribute("c2")) + insertRowNum).ToString());
                    }
                }

                //5.公式，数据有效性，条件格式  先分离参数，计算偏移值，再设置到数据中，改成直接修改数据库中的数据，
                //formula,DataValidation,因为文件保存后重新loadxml到dom对象中。某些公式不需要重新loadxml。

                // 5.1单元格内的公式
                // formula,DataValidation

                XmlElement oCsNode = (XmlElement)tpRoot.SelectSingleNode("WebContent/cs/cssh[@i=" + shId + "]");
                // Cell properties of this sh are handled in the XML by ExpandTable0_cs, which also
                // receives DNode for merged ranges; a missing cssh node skips the step.
                if (oCsNode != null)
                {
                    ExpandTable0_cs(oCsNode, insertAt, shId, rcBase, insertRowNum, ref tpRoot, ref DNode);
                }

                // 5.2打印属性
                if (printProp != null)
                {
                    XmlNode propNode = printProp.SelectSingleNode("RT/Sheet[@sh=" + shId + "]");
                    if (propNode != null)
                    {
                        // Print properties are adjusted only when a Sheet node for this sh exists
                        // under RT.
                        ExpandTable0_print(propNode, insertAt, shId, rcBase, insertRowNum);
                    }
                }
                // Print-only calls stop here, before charts and the database are touched, and
                // leave insertBase unchanged.
                if (useForPrint) return true;

                // WebContent/charts must exist. Captions after rcBase move their start, items
                // after it move both ends, and items spanning rcBase are lengthened.
                oCsNode = (XmlElement)tpRoot.SelectSingleNode("WebContent/charts");
                nl = oCsNode.SelectNodes(".//caption[@sheet=" + shId + " and @" + insertAt + "1>" + rcBase + "]");
                for (i = 0; i < nl.Count; i++)
                {
                    XmlElement e = (XmlElement)nl.Item(i);
                    e.SetAttribute(insertAt + "1", (int.Parse(e.GetAttribute(insertAt + "1")) + insertRowNum).ToString());
                }
                nl = oCsNode.SelectNodes(".//item[@sheet=" + shId + " and @" + insertAt + "1>" + rcBase + "]");
                for (i = 0; i < nl.Count; i++)
                {
                    XmlElement e = (XmlElement)nl.Item(i);
                    e.SetAttribute(insertAt + "1", (int.Parse(e.GetAttribute(insertAt + "1")) + insertRowNum).ToString());
                    e.SetAttribute(insertAt + "2", (int.Parse(e.GetAttribute(insertAt + "2")) + insertRowNum).ToString());
                }
                nl = oCsNode.SelectNodes(".//item[@sheet=" + shId + " and (@" + insertAt + "1<=" + rcBase + " and @" + insertAt + "2>" + rcBase + ")]");
                if (nl.Count > 0)
                {
                    XmlElement e = (XmlElement)nl.Item(0);
                    // The first spanning item sets an ins ratio on its fourth ancestor: 1 plus
                    // insertRowNum divided by the item's old span. An item from 2 to 10 with 2
                    // inserted gives 1 + 2/8 = 1.25. The span cannot be 0, because a spanning item
                    // has r2 > rcBase >= r1.
                    double ratioPlus = 1 + (double)insertRowNum / (int.Parse(e.GetAttribute(insertAt + "2")) - int.Parse(e.GetAttribute(insertAt + "1")));
                    e = (XmlElement)e.ParentNode.ParentNode.ParentNode.ParentNode;//ChartSettings节点的
                    e.SetAttribute("ins", ratioPlus.ToString());
                }
                for (i = 0; i < nl.Count; i++)
                {
                    XmlElement e = (XmlElement)nl.Item(i);
                    e.SetAttribute(insertAt + "2", (int.Parse(e.GetAttribute(insertAt + "2")) + insertRowNum).ToString());
                }

                // The database steps use deleteAt-1 as the base for deletions and rcBase for
                // insertions, while the XML steps above always used rcBase.
                int deepthPos = insertRowNum < 0 ? deleteAt - 1 : rcBase;
                // Formulas, then conditional formats, then validations; each of the three runs its
                // own delete, move and copy sequence.
                ExpandTable0_formula(kk, insertAt, int.Parse(shId), deepthPos, insertRowNum);
                ExpandTable0_formatCon(kk, insertAt, int.Parse(shId), deepthPos, insertRowNum);
                ExpandTable0_formulaDataValidation(kk, insertAt, int.Parse(shId), deepthPos, insertRowNum);

                // insertBase returns rcBase to the caller through the ref.
                insertBase = rcBase;  //赋值返回
                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// 扩展公式的数据验证
        /// </summary>
        private void ExpandTable0_formulaDataValidation(string kk, string insertAt, int sh, int baserc, int insertRowNum)
        {
            // The band is deleted first, then what follows it is moved, then copies are written
            // into the freed positions. With baserc 10 and -3, rows 11-13 are deleted and row 14
            // moves to 11. Copying after the move keeps the new rows from being shifted again.
            if (insertRowNum < 0)
            {
                DeleteDv(kk, sh, insertAt, baserc, -insertRowNum);
            }
            MoveDv(kk, sh, baserc, insertRowNum, insertAt);
            if (insertRowNum > 0)
            {
                CopyDv(kk, sh, baserc, insertRowNum, insertAt);
            }
        }

        /// <summary>
        /// 扩展表格的条件格式
        /// </summary>
        private void ExpandTable0_formatCon(string kk, string insertAt, int sh, int baserc, int insertRowNum)
        {
            // Same delete, move, copy order as the validations, applied to wc_fcs and wc_fcs_fc.
            if (insertRowNum < 0)
            {
                DeleteFcs(kk, sh, insertAt, baserc, -insertRowNum);
            }
            MoveFcs(kk, sh, baserc, insertRowNum, insertAt);
            if (insertRowNum > 0)
            {
                CopyFcs(kk, sh, baserc, insertRowNum, insertAt);
            }
        }

        /// <summary>
        /// 修改表格单元格里面的数据,formula
        /// </summary>
        private void ExpandTable0_formula(string kk, string insertAt, int sh, int baserc, int insertRowNum)
        {
            // Same order again, with the move chosen by direction because rows and columns need
            // different range rules.
            if (insertRowNum < 0)
            {
                DeleteFs(kk, sh, insertAt, baserc, -insertRowNum);
            }
            if (insertAt == "r")
            {
                MoveFsByRow(kk, sh, baserc, insertRowNum);
            }
            else
            {
                MoveFsByCol(kk, sh, baserc, insertRowNum);
            }
            if (insertRowNum > 0)
            {
                CopyFs(kk, sh, baserc, insertRowNum, insertAt);
            }
            return;
        }

        /// <summary>
        /// 打印属性设置
        /// </summary>
        /// <param name="propNode"></param>
        /// <param name="insertAt"></param>
        /// <param name="sh"></param>
        /// <param name="iOldR2"></param>
        /// <param name="insertRowNum"></param>
        private void ExpandTable0_print(XmlNode propNode, string insertAt, string sh, int iOldR2, int insertRowNum)
        {
            // On insertion, Prop elements starting at or after iOldR2 move; this test is >=, where
            // ExpandTable0_cs uses >. Props that span iOldR2 and have distinct start and end are
            // lengthened. On removal, the size is made positive and delRc_procNode shortens,
            // re-anchors or moves the matching Prop and c children.
            XmlNodeList nl;
            int i;
            XmlElement Prop;

            if (insertRowNum > 0)
            {
                //1.移动表格下方的属性
                nl = propNode.SelectNodes("Prop[@" + insertAt + "1>=" + iOldR2 + "]");
                for (i = 0; i < nl.Count; i++)
                {
                    Prop = (XmlElement)nl.Item(i);
                    Prop.SetAttribute(insertAt + "1", (int.Parse(Prop.GetAttribute(insertAt + "1")) + insertRowNum).ToString());
                    if (Prop.Attributes.GetNamedItem(insertAt + "2") != null)
                        Prop.SetAttribute(insertAt + "2", (int.Parse(Prop.GetAttribute(insertAt + "2")) + insertRowNum).ToString());
                }
                nl = propNode.SelectNodes("Prop[(@" + insertAt + "1<=" + iOldR2 + " and @" + insertAt + "2>=" + iOldR2 + ") and @" + insertAt + "1!=@" + insertAt + "2]");
                for (i = 0; i < nl.Count; i++)
                {
                    Prop = (XmlElement)nl.Item(i);
                    Prop.SetAttribute(insertAt + "2", (int.Parse(Prop.GetAttribute(insertAt + "2")) + insertRowNum).ToString());
                }
                return;
            }

            /*****下移****/
            insertRowNum = System.Math.Abs(insertRowNum);
            //1.表格区域内部的属性
            nl = propNode.SelectNodes("Prop[@" + insertAt + "1>=" + iOldR2 + " and @" + insertAt + "1<" + (iOldR2 + insertRowNum) + " and (not(@" + insertAt + "2) or @" + insertAt + "2>=" + iOldR2 + " and @" + insertAt + "2<" + (iOldR2 + insertRowNum) + " ) ]");

            //2.把表格下移，上方不在扩展区域的属性扩长就行
            nl = propNode.SelectNodes("Prop[@" + insertAt + "1<" + iOldR2 + " and @" + insertAt + "2>=" + iOldR2 + "]");
            if (nl.Count > 0)
            {
                delRc_procNode(nl, insertAt, iOldR2, insertRowNum, "up");
            }


            //3.移动表格内部单元格属性--单行的有单元格属性，【删除】
            nl = propNode.SelectNodes("c[@" + insertAt + "1>=" + iOldR2 + "and @" + insertAt + "1<" + (iOldR2 + insertRowNum) + " and @" + insertAt + "2>=" + (iOldR2 + insertRowNum) + "]");
            if (nl.Count > 0)
            {
                delRc_procNode(nl, insertAt, iOldR2, insertRowNum, "middle");
            }


            //4.移动表格后方属性
            nl = propNode.SelectNodes("Prop[@" + insertAt + "1>=" + (iOldR2 + insertRowNum) + "]");
            if (nl.Count > 0)
            {
                delRc_procNode(nl, insertAt, iOldR2, insertRowNum, "down");
            }



        }

        /// <summary>
        /// cs单元格属性
        /// </summary>
        /// <param name="oCsNode"></param>
        /// <param name="insertAt"></param>
        /// <param name="sh"></param>
        /// <param name="oldR2"></param>
        /// <param name="insertRowNum"></param>
        /// <param name="tpNode"></param>
        /// <param name="DNode"></param>
        private void ExpandTable0_cs(XmlNode oCsNode, string insertAt, string sh, int oldR2, int insertRowNum, ref XmlElement tpNode, ref XmlElement DNode)
        {
            // On insertion, c elements after oldR2 move. Each c exactly at oldR2 with no end is
            // cloned once per inserted position, at oldR2+1 to oldR2+n, and the clones are
            // appended to oCsNode; c elements spanning oldR2 are lengthened. The clones were made
            // after the first selection ran and start past oldR2, so no later selection here picks
            // them up.
            XmlNodeList nl;
            int i, j;
            XmlElement e;
            if (insertRowNum > 0)//插入新行
            {
                //1.移动表格下方的属性
                nl = oCsNode.SelectNodes("c[@" + insertAt + "1>" + oldR2 + "]");
                for (i = 0; i < nl.Count; i++)
                {
                    e = (XmlElement)nl.Item(i);
                    e.SetAttribute(insertAt + "1", (int.Parse(e.GetAttribute(insertAt + "1")) + insertRowNum).ToString());
                    if (nl.Item(i).Attributes.GetNamedItem(insertAt + "2") != null)
                        e.SetAttribute(insertAt + "2", (int.Parse(e.GetAttribute(insertAt + "2")) + insertRowNum).ToString());
                }

                //2.给表格原始行加属性
                nl = oCsNode.SelectNodes("c[@" + insertAt + "1=" + oldR2 + " and not(@" + insertAt + "2) ]");
                // With oldR2 9 and 2 inserted, a c at r1=9 gets copies at r1=10 and r1=11.
                for (i = 0; i < nl.Count; i++)
                {
                    for (j = 1; j <= insertRowNum; j++)
                    {
                        e = (XmlElement)nl.Item(i).CloneNode(true);
                        oCsNode.AppendChild(e);
                        e.SetAttribute(insertAt + "1", (int.Parse(e.GetAttribute(insertAt + "1")) + j).ToString());
                        if (e.Attributes.GetNamedItem(insertAt + "2") != null)
                            e.SetAttribute(insertAt + "2", (int.Parse(e.GetAttribute(insertAt + "2")) + j).ToString());
                    }
                }

                //2.加属性--双值的
                nl = oCsNode.SelectNodes("c[(@" + insertAt + "1<=" + oldR2 + " and @" + insertAt + "2>=" + oldR2 + ") and @" + insertAt + "1!=@" + insertAt + "2]");
                for (i = 0; i < nl.Count; i++)
                {
                    e = (XmlElement)nl.Item(i);
                    e.SetAttribute(insertAt + "2", (int.Parse(e.GetAttribute(insertAt + "2")) + insertRowNum).ToString());

                    //需要扩展合并区域
                    if (nl.Item(i).Attributes.GetNamedItem("inf") != null && DNode != null)
                    {
                        ExpandTable0_mergeRng(nl.Item(i), tpNode, DNode, insertAt);
                    }
                }
                return;
            }

            /*****下移****/
            insertRowNum = System.Math.Abs(insertRowNum);
            //1.删除表格区域内部的属性
            nl = oCsNode.SelectNodes("c[@" + insertAt + "1>=" + oldR2 + " and @" + insertAt + "1<" + (oldR2 + insertRowNum) + " and (not(@" + insertAt + "2) or @" + insertAt + "2>=" + oldR2 + " and @" + insertAt + "2<" + (oldR2 + insertRowNum) + " ) ]");

            if (nl.Count > 0)
                for (i = 0; i < nl.Count; i++)
                    oCsNode.RemoveChild(nl.Item(i));

            //2.把表格下移，上方不在扩展区域的属性扩长就行
            nl = oCsNode.SelectNodes("c[@" + insertAt + "1<" + oldR2 + " and @" + insertAt + "2>=" + oldR2 + "]");
            if (nl.Count > 0)
            {
                delRc_procNode(nl, insertAt, oldR2, insertRowNum, "up");
            }

            //3.移动表格内部单元格属性--单行的有单元格属性，【删除】
            nl = oCsNode.SelectNodes("c[@" + insertAt + "1>=" + oldR2 + "and @" + insertAt + "1<" + (oldR2 + insertRowNum) + " and @" + insertAt + "2>=" + (oldR2 + insertRowNum) + "]");

            if (nl.Count > 0)
            {
                delRc_procNode(nl, insertAt, oldR2, insertRowNum, "middle");
            }

            //4.移动表格后方属性
            nl = oCsNode.SelectNodes("c[@" + insertAt + "1>=" + (oldR2 + insertRowNum) + "]");
            if (nl.Count > 0)
            {
                delRc_procNode(nl, insertAt, oldR2, insertRowNum, "down");
            }
        }

        /// <summary>
        /// The up case covers ranges that start before oldR2 and reach it. An end at or past
        /// oldR2+n-1 is pulled back by n; a shorter end is cut to oldR2, and the end attribute is
        /// dropped once it no longer exceeds the start. With oldR2 10 and n 3, 5-20 becomes 5-17,
        /// 5-12 becomes 5-9, and 5-11 becomes 5-10.
        /// </summary>
        private void delRc_procNode(XmlNodeList oNl, string insertAt, int oldR2, int insertRowNum, string flag)
        {
            if (oNl.Count <= 0) return;
            XmlElement e;
            int i;
            if (flag == "up")
            {
                for (i = 0; i < oNl.Count; i++)
                {
                    e = (XmlElement)oNl.Item(i);
                    if (int.Parse(e.GetAttribute(insertAt + "2")) >= oldR2 + insertRowNum - 1)
                    {
                        e.SetAttribute(insertAt + "2", (int.Parse(e.GetAttribute(insertAt + "2")) - insertRowNum).ToString());

                    }
                    else
                    {
                        e.SetAttribute(insertAt + "2", oldR2.ToString());
                        if (int.Parse(e.GetAttribute(insertAt + "2")) <= int.Parse(e.GetAttribute(insertAt + "1")))
                        {
                            e.RemoveAttribute(insertAt + "2");
                        }
                    }
                }
            }
            else if (flag == "middle")
            {
                // With oldR2 10 and n 3, a middle range 11-20 becomes 11-17. A range 12-13 becomes
                // a single 11, because its new end 10 is not above the new start and the end
                // attribute is removed.
                for (i = 0; i < oNl.Count; i++)
                {
                    e = (XmlElement)oNl.Item(i);
                    if (int.Parse(e.GetAttribute(insertAt + "2")) < oldR2 + insertRowNum)
                    {
                        e.ParentNode.RemoveChild(e);
                    }
                    else
                    {
                        // The surviving part is re-anchored at oldR2+1, and its end is then
                        // moved back by n from its old end.
                        e.SetAttribute(insertAt + "1", (oldR2 + 1).ToString());
                        e.SetAttribute(insertAt + "2", (int.Parse(e.GetAttribute(insertAt + "2")) - insertRowNum).ToString());
                        if (int.Parse(e.GetAttribute(insertAt + "2")) <= int.Parse(e.GetAttribute(insertAt + "1")))
                        {
                            e.RemoveAttribute(insertAt + "2");
                        }
                    }
                }
            }
            else if (flag == "down")
            {
                // Elements at or after oldR2+n move back by n, including their end when they have
                // one.
                for (i = 0; i < oNl.Count; i++)
                {
                    e = (XmlElement)oNl.Item(i);
                    e.SetAttribute(insertAt + "1", (int.Parse(e.GetAttribute(insertAt + "1")) - insertRowNum).ToString());
                    if (oNl.Item(i).Attributes.GetNamedItem(insertAt + "2") != null)
                        e.SetAttribute(insertAt + "2", (int.Parse(e.GetAttribute(insertAt + "2")) - insertRowNum).ToString());
                }
            }
        }

        /// <summary>
        /// 扩展并列表格的属性
        /// </summary>
        /// <param name="node"> 修改的节点</param>
        /// <param name="tpNode">审批表节点</param>
        /// <param name="DNode">点位节点</param>
        private void ExpandTable0_mergeRng(XmlNode node, XmlNode tpNode, XmlNode DNode, string insertAt)
        {
            // Splits a lengthened c range that belongs to a non-main frame (hm not 0) of an s="3"
            // table into runs sharing the same v value read from DNode. A range whose inf frame is
            // missing, whose table is not s="3", or whose frame has hm 0 is left as it is.
            if (node.Attributes.GetNamedItem("inf") == null) return;
            int infId = int.Parse(((XmlElement)node).GetAttribute("inf"));

            //2.找到该单元格所属的主副表，并比较其是主副表还是副表，主副表结合不需要修改属性
            XmlNode pNode = tpNode.SelectSingleNode("ts/t/f[@i=" + infId + "]");

            if (pNode == null) return;

            XmlNodeList nl;
            XmlNode ofNode;
            //找到点位对应的父节点
            XmlNode rgeNode = pNode.ParentNode;           //f对应的父节点

            int s = int.Parse(((XmlElement)rgeNode).GetAttribute("s"));
            if (s != 3) return;

            int hm = int.Parse(((XmlElement)pNode).GetAttribute("hm"));
            if (hm == 0) return;

            //并列表格公式扩展
            XmlNode newChildNode = node.CloneNode(true);//用于新节点
            XmlNode oldParentNode = node.ParentNode;

            int eventrange_r1 = int.Parse(((XmlElement)node).GetAttribute(insertAt + "1"));
            int eventrange_r2 = int.Parse(((XmlElement)node).GetAttribute(insertAt + "2"));
            int nNewR2 = int.Parse(((XmlElement)pNode).GetAttribute(insertAt + "1"));

            //得到主表信息
            XmlNode oTableDNode = rgeNode.SelectSingleNode("f[@hm=0]");
            int iCs;

            int position;
            string point_right_left, point_left;
            #region 方向区分
            if (insertAt == "r")
            {
                point_right_left = "y";
                point_left = "x";
                iCs = int.Parse(((XmlElement)oTableDNode).GetAttribute("c1"));   //主表扩展区域的起始处
            }
            else
            {
                point_right_left = "x";
                point_left = "y";
                iCs = int.Parse(((XmlElement)oTableDNode).GetAttribute("r1"));   //主表扩展区域的起始处
            }
            #endregion

            string[] aErrCell;
            string errv;
            XmlNode dNode;
            int enterN;

            // The f elements of DNode with this inf whose parent's x (for r) or y (for c) lies
            // inside the range are read. Only those whose parent's other coordinate equals the
            // main frame's start iCs count, and a v other than empty or "0" is stored at its
            // offset in aErrCell. The scan stops after as many counted cells as the range holds.
            nl = DNode.SelectNodes(".//f[@i=" + infId + " and (../@" + point_left + ">=" + eventrange_r1 + " and ../@" + point_left + "<=" + eventrange_r2 + ")]");
            aErrCell = new string[eventrange_r2 - eventrange_r1 + 1];
            enterN = -1;
            for (int j = 0; j < nl.Count; j++)
            {
                dNode = nl.Item(j);
                if (dNode.ParentNode.Attributes.GetNamedItem(point_right_left).InnerText == iCs.ToString())//判断是否同行
                {
                    enterN = enterN + 1;
                    position = int.Parse(dNode.ParentNode.Attributes.GetNamedItem(point_left).InnerText) - eventrange_r1;//空出cell的位置
                    errv = ((XmlElement)dNode).GetAttribute("v");
                    if (errv != "" && errv != "0")
                    {
                        aErrCell[position] = errv;
                    }
                    if (enterN == eventrange_r2 - eventrange_r1)
                    {
                        break;
                    }
                }
            }

            //比较错误区域
            string preErrv = aErrCell[0];//要比较的错误，看和之前是不是一样
            int preC1 = eventrange_r1;//提前的起始点
            for (int i = 1; i < aErrCell.Length; i++)
            {
                string errV = aErrCell[i];
                int curC1 = eventrange_r1 + i;

                if (errV != preErrv || curC1 == eventrange_r2)
                {//删除原来的公式
                    if (node != null) { oldParentNode.RemoveChild(node); node = null; }

                    //添加新公式
                    if (curC1 != preC1 && curC1 == eventrange_r2)
                    {//这里判断其实过剩了，因为只有curC==r2才能执行
                        ofNode = newChildNode.CloneNode(true);
                        ((XmlElement)ofNode).SetAttribute(insertAt + "1", preC1.ToString());
                        ((XmlElement)ofNode).SetAttribute(insertAt + "2", curC1.ToString());
                        oldParentNode.AppendChild(ofNode);
                    }
                    else if (curC1 - 1 != preC1)
                    {
                        ofNode = newChildNode.CloneNode(true);
                        ((XmlElement)ofNode).SetAttribute(insertAt + "1", preC1.ToString());
                        ((XmlElement)ofNode).SetAttribute(insertAt + "2", (curC1 - 1).ToString());
                        oldParentNode.AppendChild(ofNode);
                    }
                    preC1 = curC1;
                    preErrv = errV;
                }
            }

        }
        #endregion

        #region 数据库文件添加删除
        /// <summary>
        /// Writes a fresh local database file. An existing file at the path is deleted, a local
        /// accessor is created on it, CopyDB_ fills it, and the accessor's connection is closed in
        /// finally even when copying fails.
        /// </summary>
        private void CopyDbToFile(IDBAccessor sourceDba, string fileName)
        {
            IDBAccessor t = null;
            try
            {
                if (System.IO.File.Exists(fileName))
                    System.IO.File.Delete(fileName);
                cDBAccessorCreator cc = new cDBAccessorCreator();
                t = cc.CreateAccessor_Local("dump1", fileName);
                CopyDB_(sourceDba, t);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (t != null) t.CloseConn();
            }
        }

        /// <summary>
        /// Copies the tables and views listed in sqlite_master, except sqlite_sequence, whose names
        /// start with "wc_" or "T". Each one is recreated from its stored CREATE text and its rows
        /// are written with InsertTable, all in one target transaction that is committed only if
        /// BeginTrans reported starting one. Nothing happens when the source lists no tables.
        /// </summary>
        private void CopyDB_(IDBAccessor sourceDba, IDBAccessor targetDba)
        {
            string sql;
            sql = "select type,name,sql from sqlite_master";
            sql = sql + " where (type='table' or type='view') and name<>'sqlite_sequence'";
            bool transStart = false;
            using (IESRecordset rsTable = sourceDba.ExecQuery(sql))
            {
                if (!rsTable.eof)
                    try
                    {
                        transStart = targetDba.BeginTrans();
                        cESParams _p = null;
                        string tableName;
                        int i, n;
                        while (!rsTable.eof)
                        {
                            _p = new cESParams();
                            tableName = rsTable.get_fieldsText("name");
                            sql = rsTable.get_fieldsText("sql", "");//创建表
                            if (!tableName.StartsWith("wc_") && !tableName.StartsWith("T"))
                            {
                                rsTable.MoveNext();
                                continue;
                            }
                            targetDba.ExecSql(ref sql, null);

                            sql = " SELECT * from " + tableName;//复制数据
                            using (IESRecordset rsRow = sourceDba.ExecQuery(sql))
                            {
                                if (rsRow != null && !rsRow.eof)
                                {
                                    // The values of every row are written into the same parameter
                                    // indexes of _p, which goes to one InsertTable call per table.
                                    // A null value, or one whose text is empty, is stored as null,
                                    // so empty strings do not survive the copy. A type other than
                                    // text, integer, double or date is also written as null.
                                    n = rsRow.fieldCount;
                                    while (!rsRow.eof)
                                    {
                                        for (i = 0; i < n; i++)
                                        {
                                            if (rsRow.get_fields(i) == null || string.IsNullOrEmpty(rsRow.get_fields(i).ToString()))
                                                _p.SetNull(i, rsRow.get_fieldName(i), rsRow.get_fieldType(i));
                                            else if (rsRow.get_fieldType(i) == ESDataTypes.ES_DT_TEXT)
                                                _p.SetText(i, rsRow.get_fieldName(i), rsRow.get_fieldsText(i));
                                            else if (rsRow.get_fieldType(i) == ESDataTypes.ES_DT_INTEGER)
                                                _p.SetInt(i, rsRow.get_fieldName(i), rsRow.get_fieldsInt(i));
                                            else if (rsRow.get_fieldType(i) == ESDataTypes.ES_DT_DOUBLE)
                                                _p.SetDouble(i, rsRow.get_fieldName(i), rsRow.get_fieldsDouble(i));
                                            else if (rsRow.get_fieldType(i) == ESDataTypes.ES_DT_DATE)
                                                _p.SetDate(i, rsRow.get_fieldName(i), rsRow.get_fieldsDate(i));
                                            else
                                                _p.SetNull(i, rsRow.get_fieldName(i), rsRow.get_fieldType(i));
                                        }
                                        rsRow.MoveNext();
                                    }//end while
                                    targetDba.InsertTable(tableName, _p);
                                }
                            }//end using
                            rsTable.MoveNext();
                        }//end while

                        if (transStart)
                            targetDba.CommitTrans();
                    }
                    catch (Exception ex)
                    {
                        // On failure the target transaction is rolled back only if this method
                        // started it, and the exception is rethrown to CopyDbToFile.
                        if (transStart) targetDba.RollbackTrans();
                        throw ex;
                    }
            }//end using
        }





        #endregion

        #region 条件样式

        /// <summary>
        /// Picks the conditional formats that concern the given "sh-r-c" cells: those anchored at a
        /// cell, and those whose rule formulas take a parameter range containing it. It first maps
        /// every cell of every fm1 and fm2 parameter range to the anchors using it, so fcs must
        /// have been loaded with getFs true for formula references to count. Anchor "1-2-2" with an
        /// fm1 parameter on sh 1 over r 5-6 and c 3 maps "1-5-3" and "1-6-3" to it, so asking for
        /// "1-6-3" returns it. Every cell of each range is visited.
        /// </summary>
        internal Dictionary<string, ESWebFmtCond> getFmtConditionByParam(Dictionary<string, ESWebFmtCond> fcs, IEnumerable<string> cells)
        {
            Dictionary<string, ESWebFmtCond> condsByModelCells = new Dictionary<string, ESWebFmtCond>();// 返回
            if (fcs == null || fcs.Count == 0)
                return condsByModelCells;
            Dictionary<string, List<string>> cellsToModelCell = new Dictionary<string, List<string>>(); //公式中包含的单元格set和obj.model设置条件格式的单元格set映射关系 
            string ky;
            ESWebFmtCond cond;
            foreach (string key in fcs.Keys)
            {
                cond = fcs[key];
                foreach (ESWebFmtCondItem item in cond.fcs)
                {
                    foreach (ESWebFormula _fm in new ESWebFormula[] { item.fm1, item.fm2 })
                    {
                        if (_fm != null)
                            foreach (ESWebFormulaPa pa in _fm.pas)
                            {
                                for (int r_i = pa.r1_pc; r_i <= pa.r2_pc; r_i++)
                                {
                                    for (int c_j = pa.c1_pc; c_j <= pa.c2_pc; c_j++)
                                    {
                                        ky = string.Format("{0}-{1}-{2}", pa.sh, r_i, c_j);
                                        if (!cellsToModelCell.ContainsKey(ky))
                                        {
                                            // An anchor can be listed twice for one cell when two
                                            // of its parameters cover it; the ContainsKey test
                                            // below adds it to the result only once.
                                            cellsToModelCell.Add(ky, new List<string> { key }); continue;
                                        }
                                        cellsToModelCell[ky].Add(key);
                                    }
                                }
                            }
                    }
                }
            }

            foreach (string cell in cells)
            {
                if (fcs.ContainsKey(cell) && !condsByModelCells.ContainsKey(cell))
                    condsByModelCells.Add(cell, fcs[cell]);
                if (!cellsToModelCell.ContainsKey(cell)) continue;
                foreach (string str2 in cellsToModelCell[cell])
                {
                    if (!condsByModelCells.ContainsKey(str2))
                        condsByModelCells.Add(str2, fcs[str2]);
                }
            }

            return condsByModelCells;
        }


        #endregion

        #region 公式计算用到的
        /// <summary>
        /// Computes the depths of all formulas, then writes them as deep in wc_fm by id and kk. The
        /// values for each key go into p1, and one ExecSql runs after the loop.
        /// </summary>
        internal void UpdFsDeepth(string kk, ESWebAllFormula allFormula)
        {
            Dictionary<string, int> deeps = new Dictionary<string, int>();
            CalculateFsDeepth(allFormula, deeps);

            string sql = "update wc_fm set deep=? where id=? and kk=?";
            cESParams p1 = new cESParams();
            foreach (var key in deeps.Keys)
            {
                p1.SetInt(0, "deep", deeps[key]);
                p1.SetText(1, "key", key);
                p1.SetText(2, "kk", kk);
            }
            m_oDba.ExecSql(ref sql, p1);
        }

        /// <summary>
        /// Starts the depth calculation from each key. Results gathered in deeps are reused, so
        /// each formula is computed once per call.
        /// </summary>
        public void CalculateFsDeepth(ESWebAllFormula allFormula, Dictionary<string, int> deeps)
        {
            foreach (string key in allFormula.Keys)
            {
                CalculateFsDeepth(key, allFormula, deeps);
            }
        }

        /// <summary>
        /// 公式如果深度不一致，公式向上引用依赖的结果。
        /// </summary>
        /// <param name="key"></param>
        /// <param name="allFormula"></param>
        /// <param name="deeps"></param>
        /// <param name="ids">去重</param>
        /// <returns></returns>
        private int CalculateFsDeepth(string key, ESWebAllFormula allFormula, Dictionary<string, int> deeps, List<string> ids = null)
        {
            // A formula's depth is 1, plus the largest depth among the formulas inside any range
            // its parameters reference, plus one for each reference that closes a cycle. ids holds
            // every formula entered during the current top-level call, and meeting one that has no
            // depth yet counts as a cycle and contributes 0. If A references B's cell and B
            // references nothing, B=1 and A=2. If B referenced A back, B would be 0+1+1=2 and A
            // would be 3.
            if (deeps.ContainsKey(key))
            {
                return deeps[key];
            }
            int loopCount = 0;
            int deth = 0;
            int dethMax = 0;
            ESWebFormula fm = allFormula[key];
            if (ids == null)
            {
                ids = new List<string>();
            }
            ids.Add(fm.id);
            foreach (ESWebFormulaPa pa in fm.pas)
            {
                int r1 = pa.r1_pc;
                int c1 = pa.c1_pc;
                int r2 = pa.r2_pc;
                int c2 = pa.c2_pc;
                int sh = pa.sh;
                dethMax = 0;

                // The keys come from allFormula.GetFsByRng for the referenced range. If they
                // include this formula itself, it is already in ids and counts as a cycle.
                var oldFs = allFormula.GetFsByRng(sh, r1, c1, r2, c2);
                if (oldFs.Count() == 0)
                {
                    dethMax = 0;
                }
                else
                {
                    foreach (string key1 in oldFs)
                    {
                        if (!deeps.ContainsKey(key1))
                        {
                            if (ids.Contains(allFormula[key1].id))//造成公式循环(循环引用)。
                            {
                                dethMax = 0;
                                loopCount++;
                            }
                            else
                            {
                                dethMax = CalculateFsDeepth(key1, allFormula, deeps, ids);
                            }
                        }
                        else
                        {
                            dethMax = deeps[key1];
                        }

                        if (dethMax > deth)
                        {
                            deth = dethMax;
                        }
                    }
                }
            }
            // deep is stored both in deeps and on the formula object, so the ESWebAllFormula
            // reflects it before UpdFsDeepth writes anything.
            deth = deth + loopCount + 1;

            if (!deeps.ContainsKey(key))
            {
                deeps.Add(key, deth);
            }
            deeps[key] = deth;
            allFormula[key].deep = deth;
            return deth;
        }
        #endregion
    }
}
