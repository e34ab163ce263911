/*
 * Opens a local SQLite store for a connection, builds its table structure, checks whether it holds
 * data, reads lookup rows from it and imports XML data sets into it. NewDB and InitLocalDB both
 * take their key from Util.localDbKey and run WebContentHelper.CreateTab when the connection is
 * assigned and names a database; InitLocalDB does this only when no table exists yet. GetCboDatas,
 * GetOpsHash and GetFormControlDatas read rows for one kk and group them into dictionaries.
 * RcXml2LocalDB runs inside one transaction and loads table definitions for an rtId. It sends each
 * "t" element to RcXml2LocalDB_1, RcXml2LocalDB_n or three RcXml2LocalDB_x passes by table style,
 * then can replace link and picture rows. dbType_ maps base types to column types for every
 * importer.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using CLDBCommon;
using EsWeb.Models;
using System.Xml;

namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// 本地数据库访问器
    /// 创建本地库访问器并生成本地库结构
    /// </summary>
    public class localDB
    {

        /// <summary>
        /// Whenever the connection is assigned and names a database, this runs CreateTab on every
        /// call, even if tables already exist; InitLocalDB is the variant that checks first.
        /// </summary>
        public static IDBAccessor NewDB(CESTypeConnState st)
        {
            try
            {
                // The same key opens the accessor returned to the caller and is also passed to
                // cESM.Connect below.
                string key = Util.localDbKey(st);
                IDBAccessor dba1 = DBHelper.CreateDba2Local(key, "");

                //是否需要生成本地结构
                if (st.assigned != 0 && !string.IsNullOrEmpty(st.db))
                {
                    //现场生成结构
                    cESM mdb = new cESM();
                    // Connect and OpenLocalDB on the cESM object are called before the helper
                    // builds tables through dba1.
                    mdb.Connect(st, "", key);
                    mdb.OpenLocalDB();
                    var helper = new WebContentHelper(dba1);
                    helper.CreateTab();
                }


                return dba1;
            }
            catch (Exception ex)
            {
                // Any failure, including one during structure generation, is turned into a null
                // result, so callers must test for null instead of catching an exception.
                return null;
            }
        }

        /// <summary>
        /// 本地数据库初始化：当本地数据库无表层,则新建指定服务器的字段结构与本地数据库中
        /// </summary>
        /// <param name="st">连接</param>
        /// <returns>本地连接</returns>
        public static IDBAccessor InitLocalDB(CESTypeConnState st)
        {
            // Unlike NewDB, structure is generated only when the local database has no table at
            // all, so repeated calls leave an existing store as it is.
            try
            {
                string key = Util.localDbKey(st);
                IDBAccessor dba1 = DBHelper.CreateDba2Local(key, "");


                //是否需要初始化本地结构
                if (st.assigned != 0 && !string.IsNullOrEmpty(st.db))
                {
                    // The query yields one row per table in sqlite_master, so a row count of zero
                    // means the database is still empty.
                    var tabs = dba1.ExecQuery("select 1 from sqlite_master where type = 'table'");
                    //缺表层
                    if (tabs.rowCount == 0)
                    {
                        //现场生成结构
                        cESM mdb = new cESM();
                        mdb.Connect(st, "", key);
                        mdb.OpenLocalDB();
                        var helper = new WebContentHelper(dba1);
                        helper.CreateTab();
                    }
                    // The result set exists only inside this branch; when the connection is
                    // unassigned no query runs and the accessor is returned as opened.
                    tabs.Dispose();
                }


                return dba1;
            }
            catch (Exception ex)
            {
                return null;
            }
        }

        /// <summary>
        /// 初始化是否完成（只要存在>=1条数据就为已初始化）
        /// 初始化是否完成，可指定数据表进行验证是否有数据
        /// </summary>
        /// <param name="dba">本地连接</param>
        /// <param name="tabs">验证数据的表名</param>
        /// <param name="kk">验证数据的KKey</param>
        /// <returns></returns>
        public static bool LocalDBIsInit(IDBAccessor dba, List<string> tabs = null, string kk = "")
        {
            // A database with no tables is never initialised, whatever tables or kk are passed.
            var tabCnt = dba.ExecQuery("select 1 from sqlite_master where type = 'table'");
            using (tabCnt)
            {
                if (tabCnt.rowCount == 0)
                {
                    return false;
                }
            }

            //指定验证表
            if (tabs != null && tabs.Count > 0 && !string.IsNullOrEmpty(kk))
            {
                // Only reached when a table list and a kk are both given; the first listed table
                // holding a row with that kk gives true. Example: tabs {"T1","T2"} with T1 empty
                // and T2 holding the kk gives true on the second pass, and false if both are
                // empty.
                foreach (var tname in tabs)
                {
                    // A new BOTable is built for each table and filtered on the kk column, so only
                    // that key's rows count toward RecordNum.
                    BOTable b1 = new BOTable();
                    b1.Connect(dba);
                    b1.SetTableName(tname);
                    b1.AddField("kk", ESDataTypes.dtString);
                    b1.SetFilter("kk", kk);
                    b1.GetOne();
                    if (b1.RecordNum >= 1)
                    {
                        return true;
                    }
                }
                // No listed table had a row for kk.
                return false;
            }

            // With no table list or an empty kk, the existence of any table counts as initialised.
            return true;
        }

        /// <summary>
        /// 获取case_dd_v下拉框数据到dictionary中
        /// </summary>
        /// <param name="conn">连接</param>
        /// <param name="kk">kk</param>
        /// <returns></returns>
        internal static Dictionary<string, List<string>> GetCboDatas(IDBAccessor conn, string kk)
        {
            // Groups case_dd_v rows by cboName into lists. Example: rows (A,x), (A,y), (B,z) give
            // {A: ["", "x", "y"], B: ["", "z"]}.
            var cboHash = new Dictionary<string, List<string>>();
            cESParams ps = new cESParams();

            //下拉表连接查询模式处理
            //富文本下拉框不能生效：下拉数据匹配不上
            string sql = $"select cboName,v from case_dd_v where kk='{kk?.Replace("'", "''")}' order by cboName ";
            // Single quotes in kk are doubled so the value stays inside the SQL literal; a null kk
            // yields kk=''.
            using (var rs = conn.ExecQuery(sql, ps))
            {
                // No rows for kk gives an empty dictionary.
                if (rs.eof) return cboHash;

                string oldcboName = "";
                List<string> ls = new List<string>();

                // The grouping depends on the order by cboName: a new list is opened only when the
                // name changes, so an unsorted name seen twice would make Add throw on the
                // duplicate key.
                while (!rs.eof)
                {
                    var cboName = rs.get_fieldsText(0);
                    // Null values are stored as empty strings.
                    var v = rs.get_fieldsText(1); v = v ?? "";
                    if (cboName != oldcboName)
                    {
                        ls = new List<string>();
                        // Each list starts with an empty string ahead of the real values.
                        ls.Add("");
                        cboHash.Add(cboName, ls);
                        oldcboName = cboName;
                    }
                    ls.Add(v);

                    rs.MoveNext();
                }
            }
            return cboHash;
        }

        /// <summary>
        /// 匹配运算符处理
        /// </summary>
        /// <param name="conn">连接</param>
        /// <param name="kk">kk</param>
        /// <returns>字段对应的匹配对应运算符下拉框数据集合（k:字段；info：对应运算符下拉数据）</returns>
        public static Dictionary<string, ArrayList> GetOpsHash(IDBAccessor conn, string kk)
        {
            // Same query and grouping as GetCboDatas, but values stay as the raw field objects in
            // an ArrayList and the key is the field's ToString text.
            var opsHash = new Dictionary<string, ArrayList>();
            cESParams ps = new cESParams();

            //下拉表连接查询模式处理
            //富文本下拉框不能生效：下拉数据匹配不上
            string sql = $"select cboName,v from case_dd_v where kk='{kk?.Replace("'", "''")}' order by cboName ";
            using (var rs = conn.ExecQuery(sql, ps))
            {
                if (rs.eof) return opsHash;

                string oldcboName = "";
                ArrayList ls = new ArrayList();

                while (!rs.eof)
                {
                    var cboName = rs.get_fields(0);
                    // Only a null value is replaced by ""; other values keep their database type.
                    var v = rs.get_fields(1); v = v ?? "";
                    if (cboName.ToString() != oldcboName)
                    {
                        ls = new ArrayList();
                        ls.Add("");
                        opsHash.Add(cboName.ToString(), ls);
                        oldcboName = cboName.ToString();
                    }
                    ls.Add(v);

                    rs.MoveNext();
                }
            }
            return opsHash;
        }

        /// <summary>
        /// 创建富文本区域时,表单控件数据集
        /// </summary>
        /// <param name="conn">连接</param>
        /// <param name="kk">kk</param>
        internal static Dictionary<string, FormControlInfo> GetFormControlDatas(IDBAccessor conn, string kk)
        {
            // Builds one FormControlInfo per case_formcontrol row for kk, keyed by the rtfId
            // column as text. Two rows with the same rtfId make Add throw ArgumentException.
            var formControlHash = new Dictionary<string, FormControlInfo>();
            cESParams ps = new cESParams();

            //创建工作表时，调用优化(重复调用sql优化)
            string sql = $"select stdId,ct,maxOfRow,splitChar,rtfId,data from case_formcontrol where kk='{kk?.Replace("'", "''")}'";
            using (var rs = conn.ExecQuery(sql, ps))
            {
                if (rs.eof) return formControlHash;

                while (!rs.eof)
                {
                    // The dictionary key is read from the rtfId column, not from the stdId column.
                    int stdId = rs.get_fieldsInt("rtfId");
                    string data = rs.get_fieldsText("data");
                    // The control type goes through the enum cast and is stored back as an int in
                    // fc.ct.
                    var ct = (CESEnum_StdFormControlType)rs.get_fieldsInt("ct");
                    int maxOfRow = rs.get_fieldsInt("maxOfRow");
                    String splitChar = rs.get_fieldsText("splitChar");

                    FormControlInfo fc = new FormControlInfo();
                    fc.ct = (int)ct;
                    fc.data = data;
                    fc.maxOfRow = maxOfRow;
                    fc.splitChar = splitChar;

                    formControlHash.Add(stdId.ToString(), fc);

                    rs.MoveNext();
                }
            }
            return formControlHash;
        }

        /// <summary>
        /// xml数据集导入本地库
        /// </summary>
        /// <param name="root">xml根节点</param>
        /// <param name="rtId">富文本ID</param>
        /// <param name="kk">KK</param>
        /// <param name="conn">连接</param>
        /// <param name="localDBKey">本地key</param>
        /// <param name="saveLinkAndPic">是否需要保存链接和图片</param>
        /// <param name="onSaveByXl">是否仅对xl1.0能处理的文件进行转换</param>
        public static void RcXml2LocalDB(XmlElement root, string rtId, string kk, IDBAccessor conn, string localDBKey, bool saveLinkAndPic = false,
            bool onSaveByXl = false, Dictionary<string, string> attrs = null)
        {
            //xml实体转换为本地数据实体
            conn.BeginTrans();
            // The transaction opened just above covers every table, link and picture write; any
            // exception rolls it back and is rethrown, so an import is written in full or not at
            // all.
            try
            {
                ESRtTables rts = new ESRtTables();
                ESRtTableRepo rTableR = new ESRtTableRepo();
                rTableR.ConnectLocal(localDBKey);
                // Table definitions for rtId are loaded once and then looked up by "T" plus each
                // element's i attribute.
                rts = rTableR.GetAll_Local(rtId, conn);
                var odata = root;
                // The data root may be the "d" element itself or its parent; root["d"] gives the
                // first child element named d, or null.
                if (root.Name != "d")
                {
                    odata = root["d"];
                }

                var oDataRNode = odata;
                // With no "d" element nothing is imported; the open transaction is committed
                // before returning.
                if (oDataRNode == null) { conn.CommitTrans(); return; }
                foreach (XmlElement node in oDataRNode.ChildNodes)
                {

                    // Only "t" elements with children are imported; other elements and empty
                    // tables are skipped.
                    if (node.Name != "t" || node.ChildNodes.Count == 0) continue;
                    var id = node.GetAttribute("i");
                    var t = rts.Item("T" + id);
                    // A table id with no definition for this rtId is skipped without error.
                    if (t == null) continue;
                    // For by-row tables only the first child element is passed on, and
                    // RcXml2LocalDB_1 writes it as one record keyed by kk.
                    if (t.Style == CESEnum_TabStyle.byRow)
                    {
                        // An empty first child skips only this table; the remaining tables are
                        // still imported.
                        if (node.FirstChild.ChildNodes.Count == 0) continue;

                        RcXml2LocalDB_1(conn, t, (XmlElement)node.FirstChild, kk, onSaveByXl, attrs);
                    }
                    //交叉表xml数据存储到本地
                    else if (t.Style == CESEnum_TabStyle.cross)
                    {
                        // Cross tables are stored in three passes, for HeadMark 1, 2 and 0, each
                        // writing its own T{id}_{headmark} table.
                        RcXml2LocalDB_x(conn, t, node, kk, 1);
                        RcXml2LocalDB_x(conn, t, node, kk, 2);
                        RcXml2LocalDB_x(conn, t, node, kk);
                    }
                    else
                    {
                        // Any other style is stored as a list with one row per r element.
                        RcXml2LocalDB_n(conn, t, node, kk, attrs);
                    }
                }

                //部分富文本必须在这里执行
                if (saveLinkAndPic)
                {
                    // links and pics are looked up as direct children of root, not of the "d"
                    // element.
                    var linksNode = (XmlElement)root.SelectSingleNode("links");
                    // A missing node is passed as null, and the callee then only deletes the
                    // existing rows for kk.
                    Link2LocalDB(conn, linksNode, kk);
                    var picsNode = (XmlElement)root.SelectSingleNode("pics");
                    Pic2LocalDB(conn, picsNode, kk);
                }

                conn.CommitTrans();
                return;
            }
            catch (Exception ex)
            {
                conn.RollbackTrans();
                throw ex;
            }
        }

        /// <summary>
        /// 链接元素入本地数据库
        /// </summary>
        /// <param name="dba">获取到的数据库连接对象|1</param>
        /// <param name="root">链接节点</param>
        /// <param name="kk">数据表kk</param>
        private static void Link2LocalDB(IDBAccessor dba, XmlElement root, string kk)
        {
            // Replaces the case_link rows for kk: rows matching the kk filter are deleted first,
            // then one row per child of root is buffered by index i and inserted by Add2DB.
            var b1 = new BOTable();
            b1.SetTableName("case_link");
            b1.AddField("kk", ESDataTypes.dtString);
            b1.AddField("no", ESDataTypes.dtString); //fromno
            b1.AddField("state", ESDataTypes.dtFloat);//META_STD_ST_NEW
            b1.AddField("name", ESDataTypes.dtString);//name
            b1.AddField("type", ESDataTypes.dtString);//Type
            b1.AddField("path", ESDataTypes.dtString); //Path
            b1.AddField("rtfId", ESDataTypes.dtString); //stdId
            b1.AddField("sh", ESDataTypes.dtString); //Sheet
            b1.AddField("r", ESDataTypes.dtString); //Row
            b1.AddField("c", ESDataTypes.dtString);//Cell
            b1.AddField("display", ESDataTypes.dtString);
            b1.AddField("fileName", ESDataTypes.dtString);
            b1.Connect(dba);

            b1.SetFilter("kk", kk);
            b1.Delete(true, 0);

            // A null or empty links node leaves kk with no link rows after the delete.
            if (root == null || root.ChildNodes.Count == 0) return;

            // The delete filter and any values are cleared so the inserted rows carry neither.
            b1.ClearValuesAndFilter();
            int i = 0;
            int r = 0, c = 0;
            foreach (XmlElement node in root.ChildNodes)
            {
                b1.SetFldValue("kk", kk, i);
                b1.SetFldValue("no", node.GetAttribute("i"), i);
                b1.SetFldValue("state", 1, i);
                b1.SetFldValue("name", node.GetAttribute("name"), i);
                b1.SetFldValue("type", node.GetAttribute("type"), i);
                b1.SetFldValue("path", node.GetAttribute("path"), i);
                b1.SetFldValue("rtfId", node.GetAttribute("fId"), i);
                b1.SetFldValue("sh", node.GetAttribute("sh"), i);

                var rng = node.GetAttribute("rng");
                // The rng cell reference is turned into numeric row and column through the ref
                // arguments.
                VBFuncs.CellInterpreter(rng, ref r, ref c);
                b1.SetFldValue("r", r, i);
                b1.SetFldValue("c", c, i);

                b1.SetFldValue("display", node.GetAttribute("display"), i);
                // fileName receives the display attribute as well.
                b1.SetFldValue("fileName", node.GetAttribute("display"), i);
                i++;
            }

            b1.Add2DB();
        }

        /// <summary>
        /// 图片元素入本地数据库
        /// </summary>
        /// <param name="dba">获取到的数据库连接对象|1</param>
        /// <param name="root">图片节点</param>
        /// <param name="kk">数据表kk</param>
        private static void Pic2LocalDB(IDBAccessor dba, XmlElement root, string kk)
        {
            // Same delete-then-insert replacement as Link2LocalDB, for case_pic; rtfId comes from
            // the node's rtfId attribute, and no display or fileName columns are written.
            var b1 = new BOTable();
            b1.SetTableName("case_pic");
            b1.AddField("kk", ESDataTypes.dtString);
            b1.AddField("no", ESDataTypes.dtString);
            b1.AddField("state", ESDataTypes.dtString);
            b1.AddField("name", ESDataTypes.dtString);
            b1.AddField("type", ESDataTypes.dtString);
            b1.AddField("path", ESDataTypes.dtString);
            b1.AddField("rtfId", ESDataTypes.dtString);
            b1.AddField("sh", ESDataTypes.dtString);
            b1.AddField("r", ESDataTypes.dtString);
            b1.AddField("c", ESDataTypes.dtString);
            b1.Connect(dba);

            b1.SetFilter("kk", kk);
            b1.Delete(true, 0);

            // A null or empty pics node leaves kk with no picture rows.
            if (root == null || root.ChildNodes.Count == 0) return;

            b1.ClearValuesAndFilter();
            int i = 0;
            int r = 0, c = 0;
            foreach (XmlElement node in root.ChildNodes)
            {
                b1.SetFldValue("kk", kk, i);
                b1.SetFldValue("no", node.GetAttribute("i"), i);
                b1.SetFldValue("state", 1, i);
                b1.SetFldValue("name", node.GetAttribute("name"), i);
                b1.SetFldValue("type", node.GetAttribute("type"), i);
                b1.SetFldValue("path", node.GetAttribute("path"), i);
                b1.SetFldValue("rtfId", node.GetAttribute("rtfId"), i);
                b1.SetFldValue("sh", node.GetAttribute("sh"), i);

                var rng = node.GetAttribute("rng");
                VBFuncs.CellInterpreter(rng, ref r, ref c);
                b1.SetFldValue("r", r, i);
                b1.SetFldValue("c", c, i);
                i++;
            }

            b1.Add2DB();

        }

        /// <summary>
        /// 按xl1.0模式保存：数据集保存到本地库中
        /// </summary>
        /// <param name="t">数据表</param>
        /// <param name="oRNode">XML实体节点</param>
        /// <param name="kk">数据KK</param>
        /// <param name="onSaveByXl"></param>
        ///增量保存时候的，保存到本地库中：保存类型为仅xl1.0处理模式 
        private static void RcXml2LocalDB_1(IDBAccessor conn, ESRtTable t, XmlElement oRNode, string kk, bool onSaveByXl = false,
            Dictionary<string, string> attrs = null)
        {
            // Writes a single record into T{id}, updated by the kk key field. Each child gives a
            // field id (i), base type (bt) and value (v), and only fields whose value is kept
            // become columns of the update.
            if (oRNode.ChildNodes.Count == 0) return;

            var b1 = new BOTable();
            string tabName = "T" + t.Id;

            b1.SetTableName(tabName);
            b1.JoinTrans(conn);
            int l = oRNode.ChildNodes.Count;


            foreach (XmlElement node in oRNode.ChildNodes)
            {

                string bm = node.GetAttribute("i");
                // A missing or non-numeric bt makes int.Parse throw, which rolls back the whole
                // import in RcXml2LocalDB.
                int bt = int.Parse(node.GetAttribute("bt"));
                string vv = node.GetAttribute("v");

                //查询字段未保存问题：attrs键，attrs中为固定第二个字符1。如此才能取到值
                string key = string.Format("{0}-{1}", bm, "1");
                // For this single-record form the attrs key always uses 1 as its second part.
                // Example: i="7" looks up "7-1", and a match replaces the XML value.
                if (attrs != null && attrs.ContainsKey(key))
                {
                    vv = attrs[key];
                }

                // With onSaveByXl, empty values are skipped, so their fields are left out of the
                // update.
                if (onSaveByXl && string.IsNullOrEmpty(vv))
                {
                    continue;
                }

                b1.AddField("F" + bm, dbType_((CESEnum_BaseType)bt));

                // For a date field, numeric text is converted with numToDate; anything else is
                // stored as given.
                if (dbType_((CESEnum_BaseType)bt) == CLDBCommon.ESDataTypes.dtDateTime && VBFuncs.IsNumeric(vv))
                {
                    b1.SetFldValue("F" + bm, VBFuncs.numToDate(vv), 0);
                }
                else
                {
                    b1.SetFldValue("F" + bm, vv, 0);
                }
            }

            b1.AddField("kk", ESDataTypes.dtString);
            // kk is added last and named as the key field, so Update2DB matches the existing row
            // by kk.
            b1.SetFldValue("kk", kk, kk);
            b1.Update2DB(keyFlds: "kk");
        }

        /// <summary>
        /// N类型数据集保存到本地库中
        /// </summary>
        /// <param name="conn">连接</param>
        /// <param name="t">表格ES规范实体</param>
        /// <param name="oTNode">表格数据源</param>
        /// <param name="kk">关键字</param>
        /// <param name="attrs">行对应的字段key集合</param>
        private static void RcXml2LocalDB_n(IDBAccessor conn, ESRtTable t, XmlElement oTNode, string kk, Dictionary<string, string> attrs = null)
        {
            // Rebuilds the T{id} rows for kk. Columns come from the first child (kk, rn, then F{i}
            // per f element), existing kk rows are deleted, and each remaining r element becomes
            // one inserted row.
            var b1 = new BOTable();
            string tabName = "T" + t.Id;

            //系统表层缺表头问题
            b1.SetTableName(tabName);
            XmlElement nd;
            // The caller passes only "t" elements with children, so the first child exists here.
            nd = (XmlElement)oTNode.FirstChild;
            int l = nd.ChildNodes.Count;

            //创建表结构
            b1.AddField("kk", ESDataTypes.dtString);
            b1.AddField("rn", ESDataTypes.dtString);
            foreach (XmlElement node in nd.ChildNodes)
            {
                b1.AddField("F" + node.GetAttribute("i"), dbType_(node.GetAttribute("bt")));
            }

            b1.JoinTrans(conn);
            b1.SetFilter("kk", kk);
            b1.Delete(true, 0);
            // The filter is cleared after the delete so it does not apply to the inserts.
            b1.ClearValuesAndFilter();

            if (oTNode.ChildNodes.Count == 0) return;


            //数据批量插入sqlite数据库操作优化&优化-N类型
            int rn = 0;
            foreach (XmlElement node in oTNode.ChildNodes)
            {
                // Rows marked nu="1" are skipped without taking a row index, so buffered rows stay
                // numbered 0, 1, 2 and so on.
                if (node.HasAttribute("nu") && node.GetAttribute("nu") == "1") continue;
                // The rn column stores the XML n attribute, not the position among the inserted
                // rows.
                int n = int.Parse(node.GetAttribute("n"));

                rn++;
                // rn counts rows written so far; rn - 1 is the 0-based buffer index for this row.
                b1.SetFldValue("kk", kk, kk, rn - 1);
                b1.SetFldValue("rn", n, n, rn - 1);

                n = int.Parse(node.GetAttribute("n"));
                //N类型子节点循环优化
                foreach (XmlElement r in node.ChildNodes)
                {
                    string vv = r.GetAttribute("v");
                    //查询字段未保存问题：attrs键
                    //保存时添加行字段保存
                    string key = string.Format("{0}-{1}", r.GetAttribute("i"), n);
                    if (attrs != null && attrs.ContainsKey(key))
                    {
                        vv = attrs[key];
                    }
                    if (dbType_((CESEnum_BaseType)int.Parse(r.GetAttribute("bt"))) == CLDBCommon.ESDataTypes.dtDateTime && VBFuncs.IsNumeric(vv))
                    {
                        b1.SetFldValue("F" + r.GetAttribute("i"), VBFuncs.numToDate(vv), rn - 1, getOldV: false);
                    }
                    else
                    {
                        b1.SetFldValue("F" + r.GetAttribute("i"), vv, rn - 1, getOldV: false);
                    }
                }

            }

            // Add2DB is called only when at least one row was buffered.
            if (rn != 0)
            {
                b1.Add2DB();
            }
        }

        /// <summary>
        /// 交叉表类型数据集保存到本地库中
        /// </summary>
        /// <param name="conn">连接</param>
        /// <param name="t">表格ES规范实体</param>
        /// <param name="oTNode">表格数据源</param>
        /// <param name="kk">关键字</param>
        ///交叉表xml数据存储到本地
        private static void RcXml2LocalDB_x(IDBAccessor conn, ESRtTable t, XmlElement oTNode, string kk, int headmark = 0)
        {
            // fieldHash collects the ids of fields whose HeadMark equals this pass's headmark.
            // iPkId and iPkType end up as the last field with HeadMark 0, whose values the
            // headmark 0 pass stores.
            Dictionary<string, int> fieldHash = new Dictionary<string, int>();
            Int64 iPkId = 0;
            CESEnum_BaseType iPkType = 0;
            foreach (var f in t.Fields)
            {
                if (f.HeadMark == 0)
                {
                    iPkId = f.Id;
                    iPkType = f.BaseType;
                }

                if (f.HeadMark == headmark)
                {
                    fieldHash.Add(f.Id.ToString(), 0);
                }
            }

            var b1 = new BOTable();
            string tabName = "T" + t.Id;

            // Each pass writes its own table, for example T12_1, T12_2 and T12_0 for table 12.
            tabName = tabName + "_" + headmark;

            b1.SetTableName(tabName);
            //创建表结构
            b1.AddField("kk", ESDataTypes.dtString);
            b1.AddField("rn", ESDataTypes.dtString);
            // Only the headmark 0 table has a cn column, because its values are located by both x
            // and y.
            if (headmark == 0)
            {
                b1.AddField("cn", ESDataTypes.dtString);
            }
            XmlElement nd;
            nd = (XmlElement)oTNode.FirstChild;
            // Columns come from the first child's f elements whose ids belong to this pass's
            // HeadMark.
            foreach (XmlElement node in nd.ChildNodes)
            {
                if (fieldHash.ContainsKey(node.GetAttribute("i")))
                {
                    b1.AddField("F" + node.GetAttribute("i"), dbType_(node.GetAttribute("bt")));
                }
            }



            b1.JoinTrans(conn);
            b1.SetFilter("kk", kk);
            b1.Delete(true, 0);
            // Existing kk rows are deleted before each pass and the filter is cleared before
            // inserting.
            b1.ClearValuesAndFilter();


            //绝对位置。交叉表xml数据存储到本地
            if (oTNode.ChildNodes.Count == 0) return;
            int rn = 1;
            XmlNodeList rs = null;
            // x0 and y0 are the first child's position, defaulting to 1, and serve as the origin
            // for the relative numbers stored in rn and cn.
            int x0 = Util.GetAttributeInt(nd, "x", 1);
            int y0 = Util.GetAttributeInt(nd, "y", 1);
            if (headmark == 1)
            {
                // Pass 1 takes non-null r elements in row y0, and rn = x - x0 + 1. Example: x0 = 3
                // and an r at x = 5 give rn = 3.
                rs = oTNode.SelectNodes("r[@y=" + y0 + " and @nu=0]");
            }
            else if (headmark == 2)
            {
                // Pass 2 takes non-null r elements in column x0, and rn = y - y0 + 1.
                rs = oTNode.SelectNodes("r[@x=" + x0 + " and @nu=0]");
            }
            else if (headmark == 0)
            {
                // Pass 0 takes every f element holding the HeadMark 0 field, and the position
                // comes from its parent r. Example: x0 = 2, y0 = 4 and a parent at x = 3, y = 6
                // give rn = 2, cn = 3.
                rs = oTNode.SelectNodes("r/f[@i=" + iPkId + "]");
            }

            bool bIsRecordNull;
            foreach (XmlElement node in rs)
            {
                // A record counts as empty until xl_getV finds a present value; empty records are
                // not written and take no row index.
                bIsRecordNull = true;
                if (headmark == 0)
                {
                    string v = node.GetAttribute("v");
                    xl_getV(ref v, iPkType, ref bIsRecordNull);
                    if (!bIsRecordNull)
                    {
                        if (dbType_(iPkType) == CLDBCommon.ESDataTypes.dtDateTime && VBFuncs.IsNumeric(v))
                        {
                            b1.SetFldValue("F" + iPkId, VBFuncs.numToDate(v), rn - 1, getOldV: false);
                        }
                        else
                        {
                            b1.SetFldValue("F" + iPkId, v, rn - 1, getOldV: false);
                        }
                    }
                }
                else
                {
                    foreach (XmlElement r in node.ChildNodes)
                    {
                        // bTest starts true for each field, so xl_getV judges each value
                        // separately; only present values are written.
                        var bTest = true;
                        if (fieldHash.ContainsKey(r.GetAttribute("i")))
                        {
                            string bt = r.GetAttribute("bt");
                            string vv = r.GetAttribute("v");
                            xl_getV(ref vv, (CESEnum_BaseType)int.Parse(bt), ref bTest);
                            if (!bTest) bIsRecordNull = false;

                            if (!bTest)
                            {
                                if (dbType_(bt) == CLDBCommon.ESDataTypes.dtDateTime && VBFuncs.IsNumeric(vv))
                                {
                                    b1.SetFldValue("F" + r.GetAttribute("i"), VBFuncs.numToDate(vv), rn - 1, getOldV: false);
                                }
                                else
                                {
                                    b1.SetFldValue("F" + r.GetAttribute("i"), vv, rn - 1, getOldV: false);
                                }
                            }
                        }
                    }
                }

                if (!bIsRecordNull)
                {
                    int xt = 0;
                    int yt = 0;
                    b1.SetFldValue("kk", kk, kk, rn - 1);
                    if (headmark == 1)
                    {
                        xt = Util.GetAttributeInt(node, "x", 1) - x0 + 1;
                    }
                    else if (headmark == 2)
                    {
                        xt = Util.GetAttributeInt(node, "y", 1) - y0 + 1;
                    }
                    else
                    {
                        xt = Util.GetAttributeInt(node.ParentNode, "x", 1) - x0 + 1;
                        yt = Util.GetAttributeInt(node.ParentNode, "y", 1) - y0 + 1;
                    }


                    b1.SetFldValue("rn", xt, rn - 1, getOldV: false);
                    if (headmark == 0)
                    {
                        b1.SetFldValue("cn", yt, rn - 1, getOldV: false);
                    }
                    rn++;
                }
            }
            // rn starts at 1 and points one past the last written row, so subtracting one gives
            // the count written.
            rn = rn - 1;
            if (rn != 0)
            {
                b1.Add2DB();
            }
        }
        
        /// <summary>
        /// Normalises a value in place and clears bIsNull once a value counts as present. bIsNull
        /// is only ever set to false, so a record stays non-empty after any present field.
        /// </summary>
        private static void xl_getV(ref string v, CESEnum_BaseType bt, ref bool bIsNull)
        {
            // A lone tab and the marker string on the next line are both treated as empty values.
            if (v == "\t") v = "";
            if (v == "ꆡ") v = "";

            if (bIsNull)
            {
                if (bt == CESEnum_BaseType.esBaseTypeNum)
                {
                    // Numeric fields need numeric text other than exactly "0". Example: "0" leaves
                    // the record empty, "12" marks it present, and for a string field "0" is
                    // present.
                    if (VBFuncs.IsNumeric(v) && v != "0")
                    {
                        bIsNull = false;
                    }
                }
                else
                {
                    if (v.Length > 0) bIsNull = false;
                }
            }
        }

        /// <summary>
        /// Parses the base type number from the XML bt attribute; non-numeric text makes int.Parse
        /// throw.
        /// </summary>
        private static ESDataTypes dbType_(string bt)
        {
            return dbType_((CESEnum_BaseType)int.Parse(bt));
        }

        /// <summary>
        /// 类型转换
        /// </summary>
        /// <param name="bt"></param>
        /// <returns></returns>
        private static ESDataTypes dbType_(CESEnum_BaseType bt)
        {
            ESDataTypes t = ESDataTypes.dtString;
            // TryGetValue overwrites the initial value; base types missing from the table fall
            // back to dtString.
            if (!dataTypeDic.TryGetValue(bt, out t))
            {
                return ESDataTypes.dtString;
            }
            return t;
        }

        /// <summary>
        /// Only esBaseTypeDate maps to dtDateTime, so the numToDate conversions in the importers
        /// apply only to date fields.
        /// </summary>
        private static Dictionary<CESEnum_BaseType, ESDataTypes> dataTypeDic = new Dictionary<CESEnum_BaseType, ESDataTypes>()
        {
            // A number (integer or decimal: one base type here) is kept as text, as the decimals were.
            { CESEnum_BaseType.esBaseTypeDate , ESDataTypes.dtDateTime },
            { CESEnum_BaseType.esBaseTypeNText, ESDataTypes.dtString },
            { CESEnum_BaseType.esBaseTypeNum, ESDataTypes.dtString },
            { CESEnum_BaseType.esBaseTypeString, ESDataTypes.dtString },
        };
    }
}
