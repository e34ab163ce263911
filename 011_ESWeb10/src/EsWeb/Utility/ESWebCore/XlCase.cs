/*
 * Copies cell values from an in-memory workbook grid (m_oXlBookData.cells, indexed sheet, row,
 * column from 0) into local database tables keyed by the book's kk. xl_2_localDb opens one
 * transaction and walks m_oTabs: simple tables update a single row through xl_2_localDb_1, and
 * other tables go through xl_2_localDb_nx, which deletes the kk rows, gathers records with
 * xl_2_localDb_n or xl_2_localDb_x, inserts them and raises the table's MaxRn. Every value passes
 * through xl_getV, which normalizes it and decides whether it counts as empty. XlField, XlRng and
 * XlTable describe the template, with 1-based rows and columns. m_oDba, m_oTabs, m_oXlBookData and
 * thisBook must be set before any copy method runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Resources;
using CLDBCommon;
using System.Text.RegularExpressions;

namespace EsWeb.Utility.ESWebCore
{
    /********************************************
     * Class:     XlCaseBook
     *            包  XlTable 类的 excel案卷对象
     *            派生自 ESBaseObj
     * CrDate:    2011/12  转VB.Net, From VF
     * Memo:     
     *   没有完全保证和 XlCase.prg 逐行对应, 实质是V4, 不是V3了.
     *********************************************/
    public class XlCaseBook : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// Used only to look up the localized message thrown when a requested field name cannot be
        /// resolved.
        /// </summary>
        ResourceManager mRm = Resources.res.ResourceManager;
        /// <summary>
        /// Supplies kk, which every where clause and every inserted record uses, and RtId, which
        /// case_clearObject queries by.
        /// </summary>
        public CaseBookInfo thisBook;
        /// <summary>
        /// Cells are read as cells[sheet][row][col] with 0-based indexes, so the 1-based template
        /// coordinates are reduced by one before lookup.
        /// </summary>
        public EsWeb.Models.XlBookData m_oXlBookData;
        /// <summary>
        /// Asked by xl_2_localDb_n whether a zero-valued numeric cell holds a formula.
        /// </summary>
        public ESCalculator moCalculator;

        /// <summary>
        /// Iterated in index order by xl_2_localDb; case_clearObject also resolves field ids
        /// through its GetFld.
        /// </summary>
        public XlTables m_oTabs;

        /// <summary>
        /// 一个 这个类对象的 DBA, 一般这个类对象在维护中间表, 需要 DBA
        /// </summary>
        public IDBAccessor m_oDba;

        /// <summary>
        /// Leaves m_oDba null, so it must be assigned before any method that touches the database.
        /// </summary>
        public XlCaseBook()
        {
        }

        public XlCaseBook(IDBAccessor localDba)
        {
            // Shares the caller's accessor, so transactions opened here run on that same
            // connection object.
            m_oDba = localDba;
        }

        /// <summary>
        /// 创建这个类对象时, 你可以指定本地库的dbkey
        /// </summary>
        /// <param name="localDbkey"></param>
        public XlCaseBook(string localDbkey)
        {
            // Builds an accessor for the local database named by the key.
            m_oDba = DBHelper.CreateDba2Local(localDbkey, "");
        }

        /// <summary>
        /// 把excel数据入本地库
        /// </summary>
        /// <param name="rngLimit"></param>
        /// <param name="detailTabs"></param>
        /// <param name="hasMatchRng"></param>
        /// <returns></returns>
        public bool xl_2_localDb(XlRng rngLimit = null, String detailTabs = "", bool hasMatchRng = false)
        {
            // Stays false until every table is written, so each early return reports failure.
            bool xl_2_localDb_bak = false;
            int j, tabCount = 0;
            XlTable t = null;
            try
            {
                // With no tables the method succeeds at once without opening a transaction.
                tabCount = m_oTabs.Count;
                if (tabCount == 0)
                {
                    // 没有表
                    return true;
                }

                // One transaction covers all tables, so a failed detail table or any exception
                // leaves none of this book's tables changed.
                m_oDba.BeginTrans();
                for (j = 0; j < tabCount; j++)
                {
                    t = m_oTabs.Item(j);
                    if (t.Style == CESEnum_TabStyle.simple)
                    {
                        // xl_2_localDb_1 only returns true or throws, so a failing simple table
                        // reaches the catch block below, which rolls back.
                        if (!xl_2_localDb_1(t))
                        {
                            return xl_2_localDb_bak;
                        }
                    }
                    else
                    {
                        // Simple tables are always written; detail tables are filtered by
                        // detailTabs only when it is non-empty, matching each table's LocalName
                        // with Util.ItemExists.
                        if (string.IsNullOrEmpty(detailTabs) || Util.ItemExists(detailTabs, t.LocalName))
                        {

                            // Empty fldIds writes every field, and ruleExecCon false means a table
                            // with no data gets no placeholder record.
                            if (!xl_2_localDb_nx(t, "", hasMatchRng, rngLimit, false))
                            {
                                // xl_2_localDb_nx catches its own exceptions and returns false, so
                                // the rollback has to happen here.
                                m_oDba.RollbackTrans();
                                return xl_2_localDb_bak;
                            }
                        }
                    }
                }

                m_oDba.CommitTrans();

                // Orphan picture and link rows are cleared only after a full write, with no range
                // match and no table filter; this runs after the commit, so its deletes are not
                // part of the transaction.
                if (!hasMatchRng && string.IsNullOrEmpty(detailTabs))
                {
                    case_clearObject();
                }

                xl_2_localDb_bak = true;
                return xl_2_localDb_bak;
            }
            catch (Exception ex)
            {
                // The check avoids a rollback when the exception came before BeginTrans, for
                // example when m_oTabs is null.
                if (m_oDba.inTrans)
                {
                    m_oDba.RollbackTrans();
                }
                // Callers only see false; the message is kept through SetErr.
                SetErr("Error in xl_2_localDb: " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 清除本地库对象
        /// </summary>
        void case_clearObject()
        {
            string sql = "";
            cESParams oPa = new cESParams();
            int rtfId;
            XlField f;
            XlTable t;
            string tabName;

            // Picks this book's field ids whose base type is picture or string, with the two enum
            // values written into the SQL as integers.
            sql = "select rtfid from es_v_rtfs where rtid=? and (basetype=" + (int)CESEnum_BaseType.esBaseTypePic + " or baseType=" + (int)CESEnum_BaseType.esBaseTypeString + " )";
            oPa.SetText(0, "rtid", Convert.ToString(thisBook.RtId), false, false);
            using (IESRecordset oRs = m_oDba.ExecQuery(sql, oPa))
            {
                while (!oRs.eof)
                {
                    rtfId = Convert.ToInt32(oRs.get_fields(0));
                    // The field found for the id gives both the column name and, through Parent,
                    // the table whose current values are still in use.
                    f = m_oTabs.GetFld(rtfId);
                    t = f.Parent;
                    // Picture fields are cleaned in case_pic, string fields in case_link.
                    tabName = f.BaseType == CESEnum_BaseType.esBaseTypePic ? "case_pic" : "case_link";

                    // Deletes the field's rows for this kk whose name no longer appears in that
                    // field's column of the table; for example, names a and b stored but only a
                    // left in the column removes b's row.
                    sql = "delete from " + tabName + " where kk=?"
                        + " and rtfId=?"
                        + " and name not in (select " + f.LocalName + " from " + t.LocalName
                        + " where kk=?) ";
                    // kk is bound twice because the outer delete and the subquery each have a
                    // placeholder, in the order of the three question marks.
                    cESParams oPaDel = new cESParams();
                    oPaDel.SetText(0, "kk", thisBook.kk, false, false);
                    oPaDel.SetText(1, "rtfid", Convert.ToString(f.fldId), false, false);
                    oPaDel.SetText(2, "kk2", thisBook.kk, false, false);
                    m_oDba.ExecSql(ref sql, oPaDel);
                    // The deletes run on the same accessor while this recordset is still being
                    // read.
                    oRs.MoveNext();

                }
            }
        }

        /// <summary>
        /// 第一种表, 单条记录的表, (基本表(人员,卷内目录)/界别简表,被借阅证照信息,其它案件当事人发生关系..)
        /// (被借信息／判决结果等其它案件当事人发生关系的, 是EnumBase_T23的)
        /// </summary>
        /// <param name="t"></param>
        /// <param name="fldIds"></param>
        /// <returns></returns>
        internal bool xl_2_localDb_1(XlTable t, string fldIds = "")
        {
            // All fields are written by index unless fldIds lists names, in which case the count
            // is the number of comma-separated names and each is looked up case-insensitively.
            int i;
            int lngFldNum = t.FieldNum;
            bool isSaveAll = true;
            String[] sObjFlds = null;

            if (!string.IsNullOrEmpty(fldIds))
            {
                isSaveAll = false;
                sObjFlds = fldIds.Split(',');
                lngFldNum = sObjFlds.GetLength(0);
            }

            Object v = null;
            cESParams oCols = new cESParams();

            // SheetId is 1-based while the cell list is 0-based.
            int sheetId = t.SheetId - 1;
            
            XlField itm;
            bool bIsNull;

            for (i = 0; i < lngFldNum; i++)
            {
                if (isSaveAll)
                {
                    itm = t.Fld(i);
                }
                else
                {
                    itm = t.Fld(sObjFlds[i]);
                }

                // Only the top-left cell of each field's range is read; a field at r1=3, c1=2
                // reads cells[sheet][2][1].
                v = m_oXlBookData.cells[sheetId][itm.Rng.r1-1][itm.Rng.c1-1].v;
                // xl_getV only classifies a value when bIsNull comes in true.
                bIsNull = true;
                // zeroIsNull is false here, so a numeric 0 is stored as 0 rather than as null.
                xl_getV(ref v, itm.BaseType, ref bIsNull, false, itm.TimeFmt);

                DBHelper.SetColObject(ref oCols, itm.LocalName, v, dbType_(itm.BaseType), bIsNull);
            }


            // Builds the name from TabId, the same "T"+id form XlTable sets, rather than reading
            // LocalName.
            string sTabName = "T" + t.TabId;

            cESParams oPaWh = new cESParams();
            oPaWh.SetText(0, "kk", thisBook.kk, false, false);
            // Changes the rows matching kk; nothing here inserts a row when none exists.
            m_oDba.UpdateTable(sTabName, oCols, oPaWh);

            return true;
        }

        /// <summary>
        ///  第二种表, n条记录的表
        /// </summary>
        /// <param name="t"></param>
        /// <param name="fldIds"></param>
        /// <param name="hasMatchRng"></param>
        /// <param name="rngLimit"></param>
        /// <param name="ruleExecCon">为真时，即使表格为空，也写入数据</param>
        /// <returns></returns>
        internal bool xl_2_localDb_nx(XlTable t, string fldIds = "", bool hasMatchRng = false, XlRng rngLimit = null, bool ruleExecCon = false)
        {
            try
            {
                String[] objFlds = null;
                int j;

                bool isSaveAll = true;
                int lngFldNum = t.FieldNum;
                XlField itm;

                if (!string.IsNullOrEmpty(fldIds))
                {
                    isSaveAll = false;
                    objFlds = fldIds.Split(',');
                    lngFldNum = objFlds.GetLength(0);
                }

                // Every requested name is resolved before anything is deleted, so an unknown name
                // throws and the table is left untouched.
                for (j = 0; j < lngFldNum; j++)
                {
                    if (isSaveAll)
                    {
                        itm = t.Fld(j);
                    }
                    else
                    {
                        itm = t.Fld(objFlds[j]);
                    }
                    if (itm == null)
                    {
                        // 字段[+itm.LocalName+]不存在
                        throw new Exception(VBFuncs.GetString(mRm, "R82803", "字段不存在。"));
                    }
                }

                // 总的记录条数
                int recNum;
                string sTabName = t.LocalName;
                cESParams oCols;
                cESParams oPaWh;

                oPaWh = new cESParams();
                oPaWh.SetText(0, "kk", thisBook.kk, false, false);
                // All existing records of this kk are removed and then rewritten; the delete is
                // undone only through the caller's transaction.
                m_oDba.DeleteTable(sTabName, oPaWh);

                // The collector method creates and fills oCols and reports the record count
                // through recNum.
                oCols = null;
                recNum = 0;

                // oCols 内容 在过程中 被 添充

                if (t.Style != CESEnum_TabStyle.simple)
                {
                    // Non-simple tables go through xl_2_localDb_n; the simple branch scans only
                    // the first field's range, and xl_2_localDb itself never sends simple tables
                    // here.
                    xl_2_localDb_n(t, fldIds, ref oCols, ref recNum, hasMatchRng, rngLimit, ruleExecCon);
                }
                else
                {
                    xl_2_localDb_x(ref oCols, t, t.Fld(0), ref recNum, ruleExecCon);
                }

                if (recNum > 0)
                {
                    // Skipped when no record was collected, so an empty table is simply left with
                    // its kk rows deleted.
                    m_oDba.InsertTable(sTabName, oCols);
                }

                // 计算并且设置  表的最大 <rn> 段 
                string sql = "select ifnull(max(rn),0) as maxRn from " + sTabName + " where kk=? ";
                // ifnull turns an empty table into 0, and MaxRn only grows: a stored 5 with a
                // queried 3 stays 5.
                cESParams oPaRn = new cESParams();
                oPaRn.SetText(0, "kk", thisBook.kk, false, false);
                using (IESRecordset oRs = m_oDba.ExecQuery(sql, oPaRn))
                {
                    if (oRs.get_fieldsInt(0) > t.MaxRn)
                        t.MaxRn = oRs.get_fieldsInt(0);
                }

                return true;
            }
            catch (Exception ex)
            {
                // The error is recorded and false returned, which xl_2_localDb answers with a
                // rollback.
                SetErr("Error in xl_2_localdb_nx: " + ex.Message);
                return false;
            }

        }

        /// <summary>
        ///  单栏, 指纹相关
        /// </summary>
        /// <param name="oCols"></param>
        /// <param name="t"></param>
        /// <param name="f"></param>
        /// <param name="recNum"></param>
        /// <param name="ruleExecCon">为真时，即使表格为空，也写入数据</param>
        private void xl_2_localDb_x(ref cESParams oCols, XlTable t, XlField f, ref int recNum, bool ruleExecCon=false)
        {
            // Builds a record for each non-empty cell in the field's whole range, with rn and cn
            // giving the cell's place in that range.
            oCols = new cESParams();

            // Cloned so nothing here can change the field's own range.
            XlRng rng = f.Rng.Clone();

            int r, c, Rows, RCols;
            CESEnum_BaseType fBaseType = f.BaseType;
            ESDataTypes oDbType = dbType_(f.BaseType);

            // For rows 4 to 6 and columns 2 to 3 this gives Rows 3 and RCols 2, so six cells are
            // scanned.
            Rows = rng.r2 - rng.r1 + 1;
            RCols = rng.c2 - rng.c1 + 1;

            // recNum starts at 1 as an offset, each non-empty cell adds one, and the final
            // subtraction gives the count: two non-empty cells end at 3 and report 2.
            recNum = 1;
            // Uses the field's sheet, not the table's.
            int sheetId = f.sheetId - 1;

            object v;
            bool bIsNull;

            List<List<EsWeb.Models.cell>> sht = m_oXlBookData.cells[sheetId];
            List<EsWeb.Models.cell> sht1 = null;
            for (r = 1; r <= Rows; r++)
            {
                // r and c are 1-based offsets in the range; rng.r1+r-1 and rng.c1+c-1 are the
                // sheet row and column handed to the Util helpers.
                sht1 = Util.GetRow(sht, rng.r1+r-1);
                for (c = 1; c <= RCols; c++)
                {

                    bIsNull = true;
                    v = Util.GetCell(sht1, rng.c1+c-1).v;
                    xl_getV(ref v, fBaseType, ref bIsNull, false, f.TimeFmt);

                    // Empty cells are skipped, so rn and cn keep their range position; a cell at
                    // sheet row 5, column 2 in a range starting at 4, 2 gets rn 2 and cn 1.
                    if (!bIsNull)
                    {
                        oCols.SetText(0, "kk", thisBook.kk, false, false);


                        oCols.SetInt(1, "rn", r, false);
                        oCols.SetInt(2, "cn", c, false);

                        // The value column follows kk, rn and cn at index 3.
                        DBHelper.SetColObject(ref oCols, f.LocalName, v, oDbType, false, null, false, 3);


                        recNum = recNum + 1;
                    }
                }
            }
            // VB.Net 版本 增加和 vf 不一致的处理：
            //      一般的表格处理，如果全部都是空才不写. 而有时候, 我们需要产生一个表格条目时, 即使数据为空写也要写.
            //      比如重名人无表格数据, 和 无重名 等处理.
            if (recNum == 1 && ruleExecCon)
            {
                // 需要产生一条数据
                oCols.SetText(0, "kk", thisBook.kk, false, false);

                // The forced placeholder has rn 1 and cn 1 and no value column.
                oCols.SetInt(1, "rn", 1, false);
                oCols.SetInt(2, "cn", 1, false);

                recNum = recNum + 1;
            }

            // Removes the starting offset so recNum is the number of records.
            recNum = recNum - 1;
        }

        /// <summary>
        /// 从表中获取字段值. 传入单元格对象
        /// </summary>
        /// <param name="v">引用参数, 内存的值对象</param>
        /// <param name="bt">值类型</param>
        /// <param name="bIsNull">给出参数, 是否是空值</param>
        /// <param name="zeroIsNull">是否把0值当作空值</param>
        /// <param name="timeFmt">
        /// 21.11.01 xl.timeFmt传值，为保证兼容，默认值为0，
        /// 如果为1,是指时间值保存时可省略时间部分；
        /// 如果为2,是指时间值保存时可省略日期部分；
        /// </param>
        internal void xl_getV(ref object v, CESEnum_BaseType bt, ref bool bIsNull, bool zeroIsNull = true, CESEnum_TimeFmt timeFmt = CESEnum_TimeFmt.DateOrTime)
        {

            // A null value is turned into an empty string so the later ToString calls work; it is
            // then classified as empty.
            if (v == null)
            {
                v = "";
            }

            try
            {
                // 第一步, 对内容自动纠错
                if (v.ToString() == ((char)9).ToString())
                {
                    // A value that is only a tab character counts as empty.
                    v = "";
                }
                if (v.ToString() == 'ꆡ'.ToString())
                {
                    // A value made of just the single character compared above is cleared the same
                    // way.
                    v = "";
                }

                // For numeric fields, percent signs are removed and a numeric rest is divided by
                // 100: "12.5%" becomes 0.125; a non-numeric rest stays as the stripped text.
                if ((bt == CESEnum_BaseType.esBaseTypeNum) && v != null && v.ToString().EndsWith("%"))
                {
                    v = v.ToString().Replace("%", "");
                    if (Util.IsNumeric(v.ToString()))
                    {
                        double dbv;
                        double.TryParse(v.ToString(), out dbv);
                        v = dbv / 100;
                    }
                }

            }
            catch (Exception ex)
            {

            }


            // Classification happens only when the caller passes bIsNull true; every caller in
            // this document does so.
            if (!(bIsNull & v != null))
            {
                return;
            }

            if (bt == CESEnum_BaseType.esBaseTypeNum)
            {

                // Non-numeric text leaves bIsNull true and v unchanged.
                if (!Util.IsNumeric(v.ToString()))
                {
                    return;
                }

                double dblTest;
                double.TryParse(v.ToString(), out dblTest);
                // Any nonzero number is a value; zero is empty only when zeroIsNull is set, e.g.
                // "0" with zeroIsNull true stays flagged empty.
                if (dblTest != 0)
                {
                    bIsNull = false;
                    return;
                }

                if (zeroIsNull)
                {
                    return;
                }
                else
                {
                    bIsNull = false;
                    return;
                }



            }
            else if (bt == CESEnum_BaseType.esBaseTypeDate)
            {
                bool bIsDate = false;
                // Blank or "0" text is never taken as a date.
                if (v.ToString().Trim() == "" || v.ToString().Trim() == "0")
                {
                    // 假设该字段如果被赋值为可读的'', '和0', 就一定不是日期值了.
                    bIsDate = false;
                }
                else if (Util.IsDate(v.ToString()))
                {
                    DateTime dt;
                    DateTime.TryParse(v.ToString(), out dt);
                    // Dates at or before 1899-12-30 midnight give an OLE value of 0 or less and
                    // are rejected.
                    if (dt.ToOADate() <= 0)
                    {
                        bIsDate = false;
                    }
                    else
                    {
                        bIsDate = true;
                    }


                    // 只有时间的值, 日期部分取 1899-12-30
                    if (bIsDate && (
                        timeFmt == CESEnum_TimeFmt.pureTime ||
                        (timeFmt == CESEnum_TimeFmt.DateOrTime && Regex.IsMatch(v.ToString(), @"^\d+:\d+:\d+$"))))
                    {
                        // Time-only values get the fixed date: always with pureTime, and with
                        // DateOrTime when the text is h:m:s, so "8:30:00" becomes "1899-12-30
                        // 08:30:00".
                        v = "1899-12-30 " + string.Format("{0:HH:mm:ss}", dt);
                    }

                }
                else if (Util.IsNumeric(v.ToString()))
                {
                    // Numbers are read as OLE dates: 2.5 gives "1900-01-01 12:00:00 ", which is
                    // then checked with Util.IsDate; negative numbers give an empty string and
                    // fail.
                    v = F_NumToDate(Convert.ToDouble(v), 0, timeFmt);
                    if (v != null && ((string)v).Length > 0)
                    {
                        bIsDate = Util.IsDate(v.ToString());
                    }
                    else
                    {
                        bIsDate = false;
                    }
                }
                else
                {
                    bIsDate = false;
                }

                if (bIsDate)
                {
                    bIsNull = false;
                    return;
                }

                // A value that fails as a date becomes null, so bad dates are stored as null
                // rather than as text.
                v = null;
                bIsNull = true;

                return;
            }
            else
            {
                // Other types count as present when their text is non-empty; whitespace counts as
                // present.
                if (v != null)
                {
                    if (!String.IsNullOrEmpty(v.ToString()))
                    {
                        bIsNull = false;
                    }
                }

            }
        }
        /// <summary>
        /// 把数值(OLE 日期)转为日期字符串, 负数返回空串.
        /// 21.11.01 xl.timeFmt传值，为保证兼容，默认值为0，
        /// 如果为1,是指时间值保存时可省略时间部分；
        /// 如果为2,是指时间值保存时可省略日期部分, 日期取 1899-12-30；
        /// </summary>
        /// <param name="x"></param>
        /// <param name="fmt"></param>
        /// <returns></returns>
        public static string F_NumToDate(double x, int fmt = 0, CESEnum_TimeFmt timeFmt = CESEnum_TimeFmt.DateOrTime)
        {
            // Negative serials give an empty string.
            if (x < 0)
            {
                return "";
            }

            DateTime dt;
            string str;
            string tm;
            string tStr;


            try
            {
                // DateTime.FromOADate throws for serials outside its range, which the catch turns
                // into an empty string.
                dt = DateTime.FromOADate(x);
                // With DateOrTime tm stays empty, so the result ends in a space: 2.5 gives
                // "1900-01-01 12:00:00 ".
                str = dt.ToString("yyyy-MM-dd HH:mm:ss");

                tm = "";
                // pureDate turns 2.5 into "1900-01-01 0:0:0"; pureTime turns it into "1899-12-30
                // 12:00:00".
                if (timeFmt == CESEnum_TimeFmt.pureDate)
                {
                    str = dt.ToString("yyyy-MM-dd");
                    tm = "0:0:0";
                }
                if (timeFmt == CESEnum_TimeFmt.pureTime)
                {
                    str = "1899-12-30";
                    tm = dt.ToString("HH:mm:ss");
                }


                tStr = str + " " + tm;


            }
            catch
            {
                tStr = "";
            }

            return tStr;
        }

        /// <summary>
        /// 第二种表格的数据转储, 普通栏目卡片
        /// </summary>
        /// <param name="t">表格对象</param>
        /// <param name="fldIds">要转储的栏目名</param>
        /// <param name="oCols">输出参数, 下面的方法需要的参数</param>
        /// <param name="recNum">记录数</param>
        /// <param name="hasMatchRng">表格数据范围是否已经确定</param>
        /// <param name="rngLimit">数据范围限制: 如果数据范围已经确定, 需要再次限制</param>
        /// <param name="ruleExecCon">为真时，即使表格为空，也写入数据</param>
        private void xl_2_localDb_n(XlTable t, String fldIds, ref cESParams oCols, ref int recNum, bool hasMatchRng = false, XlRng rngLimit = null, bool ruleExecCon=false)
        {

            // Each record is one row (byCol) or one column (other styles) of the table; a record
            // is written only when at least one of its fields is non-empty.
            oCols = new cESParams();
            // The first field's range, clipped only when hasMatchRng is set, decides how many
            // records are scanned.
            XlRng rng = getFinalRng(t, t.Fld(0), hasMatchRng, rngLimit);

            int j, r, Rows;
            int byRow;
            int byCol;
            int pos;
            int startCol;
            bool isNullTmp;
            bool bIsNull;
            char[] delimiters = new char[] { ',' };

            int eachFldBaseType;
            int eachFldDbType;
            object v;
            bool zIsZero;
            string txt;

            string[] flds;
            if (!string.IsNullOrEmpty(fldIds))
            {
                // Without fldIds the table's FldsList is used, not the full field collection.
                flds = fldIds.Split(delimiters);
            }
            else
            {
                flds = t.FldsList.Split(delimiters);
            }

            int fldNum = flds.GetLength(0);

            // F 各种类型列表
            string fbaseType = "";
            string frow = "";
            string fcol = "";
            string flocstr = "";
            string fdbType = "";
            string fTimeFmt = "";
            XlField xF;
            // Builds comma-joined lists of each field's base type, top row, left column, local
            // name, db type and time format, then splits them back into arrays that stay
            // index-aligned with flds.
            for (j = 0; j < fldNum; j++)
            {
                xF = t.Fld(flds[j]);
                if (j > 0)
                {
                    fbaseType = fbaseType + ",";
                    frow = frow + ",";
                    fcol = fcol + ",";
                    flocstr = flocstr + ",";
                    fdbType = fdbType + ",";
                    fTimeFmt = fTimeFmt + ",";
                }

                fbaseType = fbaseType + (int)xF.BaseType;
                frow = frow + xF.Rng.r1;
                fcol = fcol + xF.Rng.c1;
                flocstr = flocstr + xF.LocalName;
                fdbType = fdbType + (int)dbType_(xF.BaseType);
                fTimeFmt = fTimeFmt + (int)xF.TimeFmt;
            }


            string[] eachFldBaseTypes = fbaseType.Split(delimiters);
            string[] eachFldRows = frow.Split(delimiters);
            string[] eachFldCols = fcol.Split(delimiters);
            string[] eachFldLocalNames = flocstr.Split(delimiters);
            string[] eachFldDbTypes = fdbType.Split(delimiters);
            string[] eachFldTimeFmts = fTimeFmt.Split(delimiters);

            // F is the first field by index, which need not be flds[0].
            XlField F = t.Fld(0);
            if (hasMatchRng)
            {
                // When the range was clipped, rn is shifted so records keep their template
                // position: a byRow table with F starting at column 3 and a limit starting at
                // column 5 gives startCol 2, so the first scanned column gets rn 3.
                startCol =
                    t.Style != CESEnum_TabStyle.byCol ? rng.c1 - F.Rng.c1 : rng.r1 - F.Rng.r1;
            }
            else
            {
                startCol = 0;
            }

            // r 循环参数
            Rows = t.Style != CESEnum_TabStyle.byCol ? rng.c2 - rng.c1 + 1 : rng.r2 - rng.r1 + 1;
            int sheetId = t.SheetId - 1;

            List<List<EsWeb.Models.cell>> sht = m_oXlBookData.cells[sheetId];
            List<EsWeb.Models.cell> sht1 = null;

            // 竖栏式按行推进, 其它按列推进
            pos = (t.Style != CESEnum_TabStyle.byCol ? rng.c1 : rng.r1) - 1;
            // pos starts one before the first row (byCol) or column (others) and is raised at the
            // top of each pass, so it is the 1-based sheet position; byRow and byCol hold the
            // current cell's 1-based coordinates.
            byRow = 0;
            byCol = 0;
            object[] vals = new object[fldNum];
            txt = "";
            // Same starting-offset count as in xl_2_localDb_x.
            recNum = 1;

            for (r = 1; r <= Rows; r++)
            {

                // 1 判断本行是否空值了
                isNullTmp = true;
                // For byCol with rng.r1=5, the first pass gives pos 5 and reads row list sht[4].
                pos = pos + 1;
                if (t.Style == CESEnum_TabStyle.byCol)
                {
                    sht1 = sht[pos - 1];
                    byRow = pos;
                }
                else
                {
                    byCol = pos;
                }

                for (j = 0; j < fldNum; j++)
                {
                    int.TryParse(eachFldBaseTypes[j], out eachFldBaseType);
                    // byCol fixes the row by pos and takes each field's column from its c1; other
                    // styles fix the column by pos and take each field's row from its r1.
                    if (t.Style == CESEnum_TabStyle.byCol)
                    {
                        int.TryParse(eachFldCols[j], out byCol);
                    }
                    else
                    {
                        int.TryParse(eachFldRows[j], out byRow);
                        sht1 = sht[byRow - 1];
                    }

                    // Indexes are converted to 0-based; txt is overwritten on every call.
                    v = getValFmArrv(ref txt, sht1, sht, byRow - 1, byCol - 1);

                    zIsZero = false;
                    double dbTest;
                    // A numeric zero counts as empty only when the cell at this 1-based sheet
                    // position holds a formula, so computed zeros are dropped while typed zeros
                    // are kept.
                    if (v != null && eachFldBaseType == (int)CESEnum_BaseType.esBaseTypeNum &&
                        Util.IsNumeric(v.ToString()) && double.TryParse(v.ToString(), out dbTest) && dbTest == 0 && moCalculator.cellHasFormula(t.SheetId, byRow, byCol))
                    {
                        zIsZero = true;
                    }

                    bIsNull = true;
                    // int.Parse cannot fail here because the list was built from enum integers.
                    xl_getV(ref v, (CESEnum_BaseType)eachFldBaseType, ref bIsNull, zIsZero, (CESEnum_TimeFmt)int.Parse(eachFldTimeFmts[j]));
                    // The record is empty only if every field is empty; vals keeps the normalized
                    // value either way.
                    isNullTmp = isNullTmp && bIsNull;
                    vals[j] = v;
                }

                if (!isNullTmp)
                {
                    // kk goes at index 0, rn at 1 and the fields from index 2 onward.
                    oCols.SetText(0, "kk", thisBook.kk, false, false);
                    // fldIds开头处理


                    oCols.SetInt(1, "rn", r + startCol, false);

                    // fldIds中间处理
                    for (j = 0; j < fldNum; j++)
                    {
                        int.TryParse(eachFldDbTypes[j], out eachFldDbType);
                        DBHelper.SetColObject(ref oCols, eachFldLocalNames[j], vals[j], (ESDataTypes)eachFldDbType, false, null, false, 2 + j);
                    }

                    recNum = recNum + 1;
                }
            }
            // VB.Net 版本 增加和 vf 不一致的处理：
            //      一般的表格处理，如果全部都是空才不写. 而有时候, 我们需要产生一个表格条目时, 即使数据为空写也要写.
            //      比如重名人无表格数据, 和 无重名 等处理.
            if (recNum == 1 && ruleExecCon)
            {
                // 需要产生一条数据
                oCols.SetText(0, "kk", thisBook.kk, false, false);

                // The forced placeholder carries only kk; unlike xl_2_localDb_x it sets no rn.
                recNum = recNum + 1;
            }

            // Removes the starting offset so recNum is the number of records.
            recNum = recNum - 1;
        }

        /// <summary>
        /// Reads the cell at 0-based (r, c) of arrTr; when the cell has mergedR or mergedC, the
        /// value comes from the cell that many rows up (r - r0) and columns left (c - c0), e.g. r=6
        /// with mergedR "2" reads row 4. txt receives that cell's txt or an empty string.
        /// </summary>
        public static object getValFmArrv(ref string txt, List<EsWeb.Models.cell> arrTr, List<List<EsWeb.Models.cell>> arrTab, int r, int c)
        {
            // t 是mergedSpan的处理
            EsWeb.Models.cell sett = arrTr[c];
            String v = sett.v;
            bool gotsett = false;

            if(!string.IsNullOrEmpty(sett.mergedR))
            {
                gotsett = true;
                int r0;
                int.TryParse(sett.mergedR, out r0);

                // arrTab must be indexed with the 0-based row; the passed row list is replaced by
                // the row found there.
                arrTr = arrTab[r - r0];
            }
            if(!string.IsNullOrEmpty(sett.mergedC))
            {
                gotsett = true;
                int c0;
                int.TryParse(sett.mergedC, out c0);

                c -= c0;
            }
            if (gotsett)
            {
                sett = arrTr[c];
            }
            v = sett.v;

            if (!String.IsNullOrEmpty(sett.txt))
            {
                txt = sett.txt;
            }
            else
            { 
                txt = "";
            }

            // Only a cell whose bt parses to 1 and whose text ends in "%" is converted: "50%"
            // returns 0.5, and unparseable text returns 0. All other values come back as strings.
            if (!String.IsNullOrEmpty(v) && !String.IsNullOrEmpty(sett.bt))
            {
                int bt;
                int.TryParse(sett.bt, out bt);

                if (bt == 1 && v.EndsWith("%"))
                {
                    v = v.ToString().Substring(0, v.Length - 1);
                    double vd;
                    double.TryParse(v, out vd);
                    return vd / 100;
                }
            }
            return v;
        }

        private ESDataTypes dbType_(CESEnum_BaseType bt)
        {
            // Numbers map to ES_DOUBLE, dates to ES_DATETIME, and every other base type, including
            // pictures and strings, to ES_TEXT.
            if (bt == CESEnum_BaseType.esBaseTypeNum)
            {
                return ESDataTypes.ES_DOUBLE;
            }
            else if (bt == CESEnum_BaseType.esBaseTypeDate)
            {
                return ESDataTypes.ES_DATETIME;
            }
            else
            {
                return ESDataTypes.ES_TEXT;
            }

        }

        public static XlRng getFinalRng(XlTable t, XlField f, bool hasMatchRng, XlRng rngLimit)
        {
            // Returns a copy of the field's range, unchanged when hasMatchRng is false; rngLimit
            // must be non-null otherwise for byCol, byRow and simple styles.
            XlRng rng = f.Rng.Clone();
            CESEnum_TabStyle tStyle = t.Style;

            // ' 如果rng已确定, 则一定取在确定的rng范围内
            if (!hasMatchRng)
            {
                return rng;
            }

            // 下面是有数据范围的情况, 要对数据范围进行修正

            // ' 竖栏式时, 行范围被限制, 并且列要重新指定
            if (tStyle == CESEnum_TabStyle.byCol)
            {
                // byCol clips only the rows: field rows 5 to 20 with limit rows 8 to 12 give 8 to
                // 12. With no overlap, e.g. 5 to 7 against 10 to 12, r1 becomes 10 and r2 7, so
                // the scan in xl_2_localDb_n runs zero times.
                rng.r1 = Math.Max(rng.r1, rngLimit.r1);
                rng.r2 = Math.Min(rng.r2, rngLimit.r2);

            }
            // ' 横栏式时, 列范围被限制, 并且行要重新指定
            else if (tStyle == CESEnum_TabStyle.byRow)
            {
                // byRow clips only the columns, by the same rule.
                rng.c1 = Math.Max(rng.c1, rngLimit.c1);
                rng.c2 = Math.Min(rng.c2, rngLimit.c2);

            }
            else if (tStyle == CESEnum_TabStyle.simple)
            {
                // simple clips both rows and columns.
                rng.r1 = Math.Max(rng.r1, rngLimit.r1);
                rng.r2 = Math.Min(rng.r2, rngLimit.r2);
                rng.c1 = Math.Max(rng.c1, rngLimit.c1);
                rng.c2 = Math.Min(rng.c2, rngLimit.c2);
            }

            return rng;
        }

    }

    /// <summary>
    /// 表格字段索引对象, 主要对象之一, 建立xl模板对象时自动建立的
    /// </summary>
    public class XlField
    {
        /// <summary>
        /// Bound as rtfId when case_clearObject removes this field's picture or link rows.
        /// </summary>
        public Int32 fldId;
        public string FldName;
        /// <summary>
        /// Key in XlTable's name index and the column name written to the database.
        /// </summary>
        public string LocalName;
        /// <summary>
        /// Drives how xl_getV classifies values and which db type dbType_ picks.
        /// </summary>
        public CESEnum_BaseType BaseType;   // '基本类型
        public CESEnum_TimeFmt TimeFmt;
        public int LocType;         // xl模板中自动给出, 是内容定位方式, 缺省从右开始
        /// <summary>
        /// 1-based sheet number read by xl_2_localDb_x.
        /// </summary>
        public int sheetId;
        public int headMark;        // 从表头    (1)(从表头第二行开始)表格的竖栏定位方式初值用到 , 字段整栏等
        public string stdName;
        public bool hasFormula;

        // 基本属性, 填报模板设计时给定: 公式
        // ' 非空属性
        public bool NotNull;
        public String notNullPrompt;
        public string notNullCondSpec;
        public bool notNullCondDistinct;

        // 宽度
        public int l;
        // 锁定
        public bool isLock;
        public bool isHidden;

        public Enum_LinkType linkType;
        public String linkRtId;
        public String linkRtName;
        public String linkUrl;
        public String linkPara;
        public int linkEditMode;
        public string triggerRule;

        public String linkRtSql;

        // 一个超链接的特殊高级功能, 可以由擦护选择的活动名称决定被链接的活动
        //     0 相当于用 linkRtId
        //     1 仍然需要打开目标超链接活动的编辑窗口        
        public int linkRtAciU;

        public object stdObject;
        public bool TreeSeparateFill;
        public int StdId;
        public CESEnum_StdType StdType;
        public string StdFilter;
        public string StdFilterSpec;
        public int StdMia;
        public string ListFill;

        public bool NoClear; // 以此标识的栏目从不主动清空,如办案领导
        public bool IsMerge;
        public int MergeDependFld;
        public bool multiSelList;
        /// <summary>
        /// Excluded from JSON so serializing a table and its fields does not loop back through the
        /// parent.
        /// </summary>
        [Newtonsoft.Json.JsonIgnore]
        public XlTable Parent;
        // 非数据库结构

        // 内部使用的 Rng0, Rng 一定是 { r1<=r2 and c1<=c2, 1<= r1 and 1 <= c1 }
        private XlRng m_rng0 = new XlRng();
        public XlRng Rng0
        {
            get { return m_rng0; }
            set { m_rng0 = value; }
        }
        private XlRng m_rng = new XlRng();
        /// <summary>
        /// The copy methods read this range; r1 and c1 give the 1-based top-left cell.
        /// </summary>
        public XlRng Rng
        {
            get { return m_rng; }
            set { m_rng = value; }
        }
        public EsWeb.Models.editStyle EditStyle;
        /// <summary>Whether the field is edited, locked, hidden, or hidden and not sent, by its edit style.</summary>
        public CESEnum_CanEditType canEdit
        {
            get
            {
                // EditStyle values of 0 or more are editable; DisplayNone is tested before the
                // hiddenV comparison, so it maps to hideAndNtsend even if it also lies at or below
                // hiddenV; anything else is not editable.
                return EditStyle >= 0 ? CESEnum_CanEditType.edit : EditStyle == EsWeb.Models.editStyle.DisplayNone ? CESEnum_CanEditType.hideAndNtsend
                    : EditStyle <= EsWeb.Models.editStyle.hiddenV ? CESEnum_CanEditType.hidden : CESEnum_CanEditType.notEdit;
            }
        }
        public ESRtFldStds m_oFldStdList;
        public string opCondSpec;
        public ESRtFldStdBindList m_oFldIdBinds;
        public bool ShowFillDate = true;
        public bool isUrl;
        public bool Is2dBarcode;
        public bool IsSignature;            // 签名域
        public bool InputFingerPrint;
        public CESEnum_RtnTypeOnFpMatched RtnTypeOnFpMatched;
        public String RtnOnFpMatched;
        public String RtnOnFpMatchFail;
        public CESEnum_ScopeOfFpMatch ScopeOfFpMatch;
        public Int32 RtfIdForFpMatch;
        public CESEnum_FldMeanForFpMatch FldMeanForFpMatch;
        public string TriggerAutoId;
        public string TriggerEncode;
        public Int32 SpecialBaseType;
        public string IgnoreChar;
        public ESRtFldPropBinds PropBinds;
        public string FillPrompt; // 仅是填写中的提示，不是强制
        /// <summary>
        /// Field 12 gets "F12".
        /// </summary>
        public static string MakeLocalName(int rtfId)
        {
            return "F" + rtfId;
        }

        public bool DropdownMode;// 栏目值可否多选, 上级文件指派时使用
        public CESxlEnum_ctlType CtlType;
        public bool HasDD;
    }

    // XlRng.cls 精减为一个表示区域的类
    /// <summary>
    /// ESWeb 区域对象, 代表excel区域范围, 数据移动范围等
    /// </summary>
    [Serializable]
    public class XlRng
    {
        /// <summary>
        /// Rows and columns here are 1-based.
        /// </summary>
        public Int32 r1;
        public Int32 c1;
        public Int32 r2;
        public Int32 c2;
        public Int32 sheetIdx;

        /// <summary>
        /// r1, c1 and sheetIdx change only for positive arguments; a negative r2 or c2 collapses to
        /// r1 or c1 after that update, so SetRng(3, 4) gives 3,4 to 3,4, while an explicit 0 is
        /// stored as is.
        /// </summary>
        public void SetRng(int r1_, int c1_, int r2_ = -1, int c2_ = -1, int sheetIdx_ = -1)
        {
            if (r1_ > 0)
                r1 = r1_;
            if (c1_ > 0)
                c1 = c1_;
            if (r2_ < 0)
                r2 = r1;
            else
                r2 = r2_;
            if (c2_ < 0)
                c2 = c1;
            else
                c2 = c2_;
            if (sheetIdx_ > 0)
                sheetIdx = sheetIdx_;
        }
        public void GetRngInfo(ref int r1_, ref int c1_, ref int r2_, ref int c2_)
        {
            r1_ = r1;
            c1_ = c1;
            r2_ = r2;
            c2_ = c2;
        }
        public void GetRngInfo(ref int r1_, ref int c1_, ref int r2_, ref int c2_, ref int sheetIdx_)
        {
            r1_ = r1;
            c1_ = c1;
            r2_ = r2;
            c2_ = c2;
            sheetIdx_ = sheetIdx;
        }
        public string Address(bool onlyLeftTopCell = false)
        {
            if (onlyLeftTopCell)
            {
                // One flag picks the single top-left address; otherwise the whole range's address
                // is built.
                return xlFunc.CellCombiner(r1, c1);
            }
            else
            {
                return xlFunc.RngAddress(r1, c1, r2, c2);
            }
        }
        public XlRng Clone()
        {
            XlRng ret = new XlRng();
            // Gives a separate object so later clipping cannot change the source; values go
            // through SetRng, so its rules apply.
            ret.SetRng(r1, c1, r2, c2, sheetIdx);
            return ret;
        }
    }
    /// <summary>
    /// Describes one template table: style, sheet, ranges and its fields, which can be found by
    /// index, case-insensitive local name or position.
    /// </summary>
    public class XlTable
    {
        public bool Required
        {
            get { return m_bRequired; }
            set { m_bRequired = value; }
        }
        public bool Created
        {
            get { return m_bCreated; }
            set { m_bCreated = value; }
        }
        public int TabId
        {
            get { return m_iTabId; }
            // Setting TabId also resets LocalName to "T"+id, so a custom LocalName must be
            // assigned after TabId.
            set { m_iTabId = value; m_sLocalName = "T" + value; }
        }
        public string TabName
        {
            get { return m_sTabName; }
            set { m_sTabName = value; }
        }
        public string LocalName
        {
            get { return m_sLocalName; }
            set { m_sLocalName = value; }
        }
        public CESEnum_TabStyle Style
        {
            get { return m_iStyle; }
            set { m_iStyle = value; }
        }

        /// <summary>
        /// 1-based sheet number; xl_2_localDb_1 and xl_2_localDb_n subtract one to index the cell
        /// list.
        /// </summary>
        public int SheetId
        {
            get { return m_iSheetId; }
            set { m_iSheetId = value; }
        }

        public XlRng Rng0
        {
            get { return m_oRng0; }
            set { m_oRng0 = value; }
        }

        public XlRng Rng
        {
            get { return m_oRng; }
            set { m_oRng = value; }
        }

        private int m_iTabId;
        private string m_sTabName;
        private string m_sLocalName;
        private CESEnum_TabStyle m_iStyle;
        private int m_iRecNum0;
        private int m_iRecNum;
        private int m_iStep;
        private int m_iSheetId;

        /// <summary>
        /// 交叉表格
        /// </summary>
        private bool m_bIsCross;

        /// <summary>
        /// 竖栏而外的栏目可否向下扩充
        /// </summary>
        private int m_iExtendable;
        /// <summary>
        /// 横栏而外的栏目可否向右扩充
        /// </summary>
        private int m_iExtendable1;
        /// <summary>
        /// 竖栏以外的栏目全部列表
        /// </summary>
        private string m_sFlds;
        /// <summary>
        /// 表的最大记录号
        /// </summary>
        private int m_iMaxRn;
        /// <summary>
        /// 运行中, 表对象的自动创建标记
        /// </summary>
        private bool m_bCreated;

        private int m_iFldCount;
        private bool m_bRequired;
        // 内部使用的结构, 运行时设置的
        // <rngOn> 是 表显示的范围,
        // <rng0>, <rng> 和 <rngOn>
        private XlRng m_oRng0 = new XlRng();
        private XlRng m_oRng = new XlRng();
        private List<XlField> m_oCFlds = new List<XlField>();
        // 字段名 命中过程 (VF转换),以小写检索
        private Dictionary<string, int> m_hFldIdx = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        private bool m_bStatus = true;
        public int RecNum0
        {
            get { return m_iRecNum0; }
            set { m_iRecNum0 = value; }
        }

        public int RecNum
        {
            get { return m_iRecNum; }
            set { m_iRecNum = value; }
        }
        internal int Step
        {
            get { return m_iStep; }
            set { m_iStep = value; }
        }

        public int FieldNum
        {
            // Always the live number of fields.
            get { return m_oCFlds.Count(); }
        }
        public int FieldCount
        {
            get
            {
                // Returns the stored count unless it is 0 while Status is true, in which case the
                // live count is used.
                if (m_iFldCount == 0 & m_bStatus)
                {
                    // 可以动态计算
                    return m_oCFlds.Count();
                }
                else
                {
                    return m_iFldCount;
                }
            }
            set
            {
                m_iFldCount = value;
            }
        }

        public XlField Fld(int index)
        {
            // A bad index throws from the List indexer.
            return m_oCFlds[index];
        }

        public List<XlField> Flds
        {
            get { return m_oCFlds; }
        }

        /// <summary>
        /// 根据对象名字(局部名)获取栏目, (名称大小写不敏感)
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public XlField Fld(string name)
        {
            // Lookup ignores case; an unknown name returns null.
            if (!m_hFldIdx.ContainsKey(name))
                return null;
            int argIndex1 = m_hFldIdx[name];
            return m_oCFlds[argIndex1];
        }
        // From VF Revise source code 2011/12
        public bool IsCross
        {
            get { return m_bIsCross; }
            set { m_bIsCross = value; }
        }
        public bool ExtDownward
        {
            // Stored as an int flag, where only 1 means true.
            get { return m_iExtendable == 1; }
            set { m_iExtendable = value ? 1 : 0; }
        }
        public bool ExtRightward
        {
            get { return m_iExtendable1 == 1; }
            set { m_iExtendable1 = value ? 1 : 0; }
        }
        public int MaxRn
        {
            get { return m_iMaxRn; }
            // Raised by xl_2_localDb_nx to the largest rn stored for the current kk.
            set { m_iMaxRn = value; }
        }
        public string FldsList
        {
            // Comma-separated local names used by xl_2_localDb_n when no field list is passed.
            get { return m_sFlds; }
            set { m_sFlds = value; }
        }

        public bool Status
        {
            get { return m_bStatus; }
            set { m_bStatus = value; }
        }

        public void AddFld(XlField itm)
        {
            // The index keeps the field's list position; a LocalName equal to an existing one
            // ignoring case makes Dictionary.Add throw after the field was already appended.
            m_oCFlds.Add(itm);
            m_hFldIdx.Add(itm.LocalName, m_oCFlds.Count() - 1);
        }

        /// <summary>
        /// 初始化 rngOn
        /// </summary>
        /// <param name="r1_"></param>
        /// <param name="c1_"></param>
        /// <param name="r2_"></param>
        /// <param name="c2_"></param>
        public void InitRng(int r1_, int c1_, int r2_, int c2_)
        {
            // Both ranges take the sheet from m_iSheetId, so SheetId should be set first; RecNum0
            // is 1 for simple, the row count for byCol and the column count for byRow, e.g.
            // columns 3 to 7 give 5; other styles leave it unchanged.
            m_oRng0.SetRng(r1_, c1_, r2_, c2_, m_iSheetId);
            m_oRng.SetRng(r1_, c1_, r2_, c2_, m_iSheetId);

            if (m_iStyle == CESEnum_TabStyle.simple)
            {
                m_iRecNum0 = 1;
            }
            else if (m_iStyle == CESEnum_TabStyle.byCol)
            {
                m_iRecNum0 = r2_ - r1_ + 1;
            }
            else if (m_iStyle == CESEnum_TabStyle.byRow)
            {
                m_iRecNum0 = c2_ - c1_ + 1;
            }
            m_iRecNum = m_iRecNum0;
        }

        /// <summary>
        /// 表格对象按内部格式要求拼的局部名
        /// </summary>
        /// <param name="rttId"></param>
        /// <returns></returns>
        internal static string MakeLocalName(int rttId)
        {
            // Table 7 gets "T7", matching what the TabId setter assigns.
            return "T" + rttId;
        }

        /// <summary>
        /// 按位置找字段, 包括附加的栏外字段
        /// </summary>
        /// <param name="r"></param>
        /// <param name="c"></param>
        /// <returns></returns>
        public XlField FindFldByPos(int r, int c)
        {
            // Returns the first field, in insertion order, whose range contains the 1-based (r,
            // c), or null when none does.
            foreach (var f in m_oCFlds)
            { // 被检查时，1开始的索引
                if (f.Rng.r1 <= r && r <= f.Rng.r2)
                {
                    if (f.Rng.c1 <= c && c <= f.Rng.c2)
                    {
                        return f;
                    }
                }
            }
            return null;
        }
    }
}
