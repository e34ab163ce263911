/*
 * Moves case data between a spreadsheet-style form and per-case database tables, with every query
 * keyed by thisBook.kk. On the display path, ShowData first queues row or column insertions so
 * repeating areas can hold every stored record, and shifts field ranges to match. It then turns
 * simple tables into single cell values, repeating tables into 2-D arrays, and picture and link
 * rows into file entries, all collected in m_oDataToCln. On the save path, xl_2_localDb reads
 * cells from JsBookData, normalises each value with xl_getV and rewrites the tables inside one
 * transaction on m_oDba, then prunes orphaned picture and link rows. Client values arrive through
 * SetVals, and MakeResult packs operations, changed values and queued insertions into the reply.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.IO;
using System.Data;
using System.Resources;

using CLDBCommon;

using EsWeb.Models;

namespace EsWeb.Utility.ESWebCore
{
   /// <summary>
   /// One instance works on one case. m_oDataToCln collects the output of every Show and insert
   /// call, and its lists only grow, except files, which AppendPicLink resets.
   /// </summary>
   public class JsCaseBook : ESBaseObj
   {
       public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
      #region Vars

      /// <summary>
      /// Case being worked on. kk keys every table query, IsNew selects the display path in
      /// ShowData, and RtId selects the template fields in case_clearObject.
      /// </summary>
      public CaseBookInfo thisBook;
      private JsBookData m_oJsBookData;
      /// <summary>
      /// Table layouts used by display, row insertion, ClearRngVal callers and SavePicLink2LocalDb.
      /// AdjustRng_ edits the ranges of its fields in place, so later lookups see the shifted
      /// positions.
      /// </summary>
      public XlTables m_oXlTabs;
      /// <summary>
      /// Source of case rows, picture rows and link rows on the display and insert paths, and
      /// target of SavePicLink2LocalDb.
      /// </summary>
      public IDBAccessor m_oDbaLocal; // 本地库

      internal CESTypeConnState_LoginInfo m_oLogin;

      /// <summary>
      /// Table layouts read by the save path xl_2_localDb and by case_clearObject.
      /// </summary>
      public XlTables m_oTabs;
      /// <summary>
      /// Accessor whose transaction wraps every table write made by xl_2_localDb.
      /// </summary>
      public IDBAccessor m_oDba;

      //对应于jsCaseBook的属性
      public EsWeb.Models.JsCaseBookDataToCln m_oDataToCln = new EsWeb.Models.JsCaseBookDataToCln();
      /// <summary>
      /// Supplies localized message text, such as the missing-field error in xl_2_localDb_nx.
      /// </summary>
      System.Resources.ResourceManager mRm = Resources.res.ResourceManager;

      private XlOperator m_oOperator = new XlOperator();

      #endregion

      #region Props

      /// <summary>
      /// Created on first access and then reused, so values set through SetVals stay available to
      /// later save and result calls.
      /// </summary>
      public JsBookData JsBookData
      {
         get
         {
            if (m_oJsBookData == null) { 
               m_oJsBookData = new JsBookData();         
            }
            return m_oJsBookData;
         }
      }

      #endregion

      #region ShowData...

      /// <summary>
      /// Stores the lock and hide field lists for the client, then picks what to send. A new case
      /// not opened from a record id gets only its changed fields. An existing case, or any call
      /// with fromRcId, gets a full load.
      /// </summary>
      internal bool ShowData(string lockFlds, string hideFlds, string changedFlds,bool fromRcId = false)
      {
         m_oDataToCln.lockFlds = lockFlds;
         m_oDataToCln.hideFlds = hideFlds;

         // Example: a new case with changedFlds "T3:qty" and fromRcId false sends only T3's qty.
         // The second branch is skipped because IsNew is true.
         if (!string.IsNullOrEmpty(changedFlds) && thisBook.IsNew && !fromRcId)
         {
            ShowDataOnFlds(changedFlds, true);
         }
         if (!thisBook.IsNew || fromRcId)
         {
            ShowDataOnOpenCase_();
         }
         return true;
      }

      //打开案件  《事务》
      private void ShowDataOnOpenCase_()
      {
         InsRCOnOpenCase_(); // 借阅信息 气点信息写入临时表

         int i;
         int tabsCnt = m_oXlTabs.Count;
         // Simple tables become individual cell values. byRow tables are skipped here. Tables of
         // any other style are sent as whole arrays through ShowData_n_.
         for (i = 0; i < tabsCnt; i++)
         {
            XlTable t = m_oXlTabs.Item(i);
            if (t.Style == CESEnum_TabStyle.simple)
            {
               ShowData_1_(t, true);
            }
            else if (t.Style == CESEnum_TabStyle.byRow)
            { }
            else
            {
               ShowData_n_(t, true);
            }
         }

         // Attachments are listed last, after InsRCOnOpenCase_ has already shifted the field
         // ranges they rely on.
         AppendPicLink();
      }

      /// <summary>
      /// Rebuilds m_oDataToCln.files from the case_pic and case_link rows of this case. Pictures
      /// carry an optional content hash, and links carry a display text and sometimes a token.
      /// </summary>
      private void AppendPicLink()
      {
         // Cleared first so that repeated opens do not add the same entries twice.
         m_oDataToCln.files.Clear();

         cESParams prms = new cESParams();
         prms.SetText(0, "kk", thisBook.kk);

         IESRecordset picRs = m_oDbaLocal.SelectTable("case_pic", "rtfid,path,name", prms);
         using (picRs)
         {
            while (!picRs.eof)
            {
               var picPath = picRs.get_fields("path", "").ToString();
               
               var rtfId = picRs.get_fieldsInt("rtfid");
               // The picture's field is found by its stored rtfid, so the hash below depends on
               // that field's IsMerge flag.
               var fld = m_oXlTabs.GetFld(rtfId);
               // The hash is taken from the stored absolute path before it is made relative.
               // Pictures of non-merged fields get a null hash.
               var hash = fld.IsMerge ? Util.ComputeMd5(picPath) : null;
               if (!string.IsNullOrEmpty(picPath))
               {
                  picPath = Util.MakeRelative(picPath);
               }
               var picNo = picRs.get_fields("name", "").ToString();

               m_oDataToCln.files.Add(new CellFile
               {
                  src = picPath,
                  no = picNo,
                  type = "pic",
                  hash = hash
               });
               picRs.MoveNext();
            }
         }

         //附件
         var lnkRs = m_oDbaLocal.SelectTable("case_link", "rtfid,path,name,type,display", prms);
         using (lnkRs)
         {
            while (!lnkRs.eof)
            {
               var lnkPath = lnkRs.get_fields("path", "").ToString();
               var lnkNo = lnkRs.get_fields("name", "").ToString();
               // A path is kept as stored when it contains "http:" (compared in lower case), when
               // the row type is "@URL", or when it is empty. Any other path is made relative.
               if (!lnkPath.ToLower().Contains("http:") && lnkRs.get_fields("type", "").ToString() != "@URL"
                  && !string.IsNullOrEmpty(lnkPath))
               {
                  lnkPath = Util.MakeRelative(lnkPath);
               }

               var lnkDisplay = lnkRs.get_fields("display", "").ToString();
               // An empty display text falls back to the path, which may already be relative.
               if (string.IsNullOrEmpty(lnkDisplay))
               {
                  lnkDisplay = lnkPath;
               }
               // Only links without a path get a token, computed from the link name plus the login
               // session id. The same link therefore yields a different token in each session.
               var lnkTk = string.IsNullOrEmpty(lnkPath) ? Util.Md5(lnkNo + m_oLogin.sesId) : "";
               m_oDataToCln.files.Add(new CellFile
               {
                  src = lnkPath,
                  no = lnkNo,
                  disp = lnkDisplay,
                  type = "link",
                  tk = lnkTk
               });
               lnkRs.MoveNext();
            }
         }
      }

      /// <summary>
      /// Counts the stored records of each repeating table for this case and compares the count
      /// with the table's RecNum. Any surplus is inserted after the table's last row or column, so
      /// the grid has a slot for every record.
      /// </summary>
      private void InsRCOnOpenCase_()
      {
         int i;
         int tabsCnt = m_oXlTabs.Count;
         XlTable t;
         cESParams prms = new cESParams();
         prms.SetText(0, "kk", thisBook.kk);
         int curNum;
         string sql;
         IESRecordset rs = null;

         for (i = 0; i < tabsCnt; i++)
         {
            t = m_oXlTabs.Item(i);
            if (t.Style == CESEnum_TabStyle.byRow || t.Style == CESEnum_TabStyle.byCol)
            {
               //1.查出实际数据数据
               sql = "select count(*) as num from " + t.LocalName + " where kk=? ";
               // The count runs against the table's LocalName, filtered by kk.
               rs = m_oDbaLocal.ExecQuery(sql, prms);
               using (rs)
               {
                  curNum = rs.get_fieldsInt(0);
               }

               //2.根据实际数据数据和recNum数据（初始数据）做比较，如果少于初始数据，则插入相应数量行
               int insNum = curNum - t.RecNum;
               if (insNum > 0)
               {
                  int base_ = 0;
                  if (t.Style == CESEnum_TabStyle.byRow)
                  {
                     base_ = t.Rng.r2;
                  }
                  else
                  {
                     base_ = t.Rng.c2;
                  }
                  // callOnOpenCase true keeps baseStick false and stops AdjustRng_ from moving
                  // stored picture and link positions. A false result ends the whole loop.
                  if (!InsertRow(t.Style, t.SheetId, base_, insNum, t, 0, true))
                     return;
               }
            }
         }
      }

      // instype1.r1 instype2.c1 startflags.NO=1 YES=2(行) 
      public bool InsertRow(CESEnum_TabStyle rcFlag, int sheetId, int @base, int num, XlTable t, int baseCopyToInsRng = 0, bool callOnOpenCase = false, bool isInBatch = false, bool manualOp = false)
      {
         int rc1 = 0; // 最低起始行
         int rc2 = 0; //最后行
         // Computes rc1 and rc2 from the tables on the sheet that contain @base.
         RcInfo(rcFlag, t.SheetId, @base, ref rc1, ref rc2);

         // A base on the table's first row or column moves one step forward. Example: table rows
         // 4–6 with base 4 records base 5.
         if ((rcFlag == CESEnum_TabStyle.byRow && @base == t.Rng.r1) || //客户端计算肯定是到这一步
             (rcFlag == CESEnum_TabStyle.byCol && @base == t.Rng.c1))
         {
            @base = @base + 1;
         }
         bool baseStick = false;
         // baseStick is true only for a user-driven insert whose base equals the table's last row
         // or column. An insert made while opening a case never sets it.
         if (!callOnOpenCase)
         {
            if (rcFlag == CESEnum_TabStyle.byRow)
            {
               baseStick = (@base == t.Rng.r2);
            }
            else if (rcFlag == CESEnum_TabStyle.byCol)
            {
               baseStick = (@base == t.Rng.c2);
            }
         }
         // MakeResult later returns this queued list as inserts.
         m_oDataToCln.insertRows.Add(new InsertRowInfo { rcFlag = (int)rcFlag, sheetId = sheetId, @base = @base, num = num, baseStick = baseStick, baseCopyToInsRng = baseCopyToInsRng, isInBatch = isInBatch });
         // Ranges are updated after queuing, using the adjusted @base.
         AdjustDtRng(rcFlag, sheetId, @base, num, callOnOpenCase);
         return true;
      }

      // / 调整数据范围

      private void AdjustDtRng(CESEnum_TabStyle rcFlag, int sheetId, int @base, int num, bool callOnOpenCase)
      {
         int i;
         int tabsCnt = m_oXlTabs.Count;
         // Every table on the same sheet is shifted, not only the one that was inserted into,
         // because all of their field ranges share the sheet's coordinates.
         for (i = 0; i < tabsCnt; i++)
         {
            XlTable table = m_oXlTabs.Item(i);
            if (table.SheetId == sheetId)
            {
                  AdjustRng_(table, rcFlag, @base, num, callOnOpenCase);
            }
         }
      }

      /// <summary>
      /// Shifts the ranges of every field of t by shift at startRc, then recomputes the table range
      /// and RecNum from the first field. For user inserts, it also moves stored picture and link
      /// positions.
      /// </summary>
      private void AdjustRng_(XlTable t, CESEnum_TabStyle flag, int startRc, int shift, bool callOnOpenCase)
      {
         int i;
         int fldCount = t.FieldNum;
         string sql = "";
         string sql2 = "";
         string sql3 = "";
         bool baseIsLast;
         bool bRc2 = false;
         // Stored attachment positions move only for user inserts that add lines. Open-case
         // inserts and non-positive shifts leave case_pic and case_link alone.
         if (!callOnOpenCase && shift > 0)
         {
            bRc2 = true;
         }
         // When the base is the table's last line, attachments exactly on that line stay put.
         // Otherwise attachments on the base line move too.
         if (flag == CESEnum_TabStyle.byRow)
         {
            baseIsLast = (t.Rng.r2 == startRc);
         }
         else
         {
            baseIsLast = (t.Rng.c2 == startRc);
         }
         for (i = 0; i < fldCount; i++)
         {
            XlField f = t.Fld(i);
            if (flag == CESEnum_TabStyle.byRow)
            {
               // A start strictly after startRc shifts, and an end at or after startRc shifts, so
               // a field containing the base grows. Example: rows 5–7, insert 2 at 7: r1 stays 5
               // and r2 becomes 9. A field at rows 8–8 becomes 10–10.
               if (f.Rng.r1 > startRc)
               {
                  f.Rng.r1 = f.Rng.r1 + shift;
               }
               if (f.Rng.r2 >= startRc)
               {
                  f.Rng.r2 = f.Rng.r2 + shift;
               }
               if (bRc2)
               {
                  if (f.BaseType == CESEnum_BaseType.esBaseTypeLink || f.BaseType == CESEnum_BaseType.esBaseTypePic)
                  {
                     sql = "r = r + " + shift;
                     sql3 = "rtfId = " + f.fldId;
                     // With base 7 not last and shift 2, this yields the condition "rtfId = 12 and
                     // r >= 7".
                     sql3 = sql3 + " and r >" + (baseIsLast ? " " : "= ") + startRc;
                  }
               }
            }
            else if (flag == CESEnum_TabStyle.byCol)
            {
               if (f.Rng.c1 > startRc)
               {
                  f.Rng.c1 = f.Rng.c1 + shift;
               }
               if (f.Rng.c2 >= startRc)
               {
                  f.Rng.c2 = f.Rng.c2 + shift;
               }
               // The column statement is assembled for every link or picture field, but it runs
               // only under the bRc2 check below.
               if (f.BaseType == CESEnum_BaseType.esBaseTypeLink || f.BaseType == CESEnum_BaseType.esBaseTypePic)
               {
                  sql = "c = c + " + shift;
                  sql3 = "rtfId = " + f.fldId;
                  sql3 = sql3 + " and c >" + (baseIsLast ? " " : "= ") + startRc;
               }
            }

            if (bRc2)
            {
               if (f.BaseType == CESEnum_BaseType.esBaseTypeLink || f.BaseType == CESEnum_BaseType.esBaseTypePic)
               {
                  sql2 = "";
                  if (f.BaseType == CESEnum_BaseType.esBaseTypePic)
                  {
                     sql2 = "update case_pic";
                  }
                  else if (f.BaseType == CESEnum_BaseType.esBaseTypeLink)
                  {
                     sql2 = "update case_link";
                  }

                  cESParams prms = new cESParams();
                  prms.SetText(0, "kk", thisBook.kk);
                  // Example result: "update case_pic set r = r + 2 where kk = ? and rtfId = 12 and
                  // r >= 7", with kk bound as the only parameter.
                  sql2 = sql2 + " set " + sql + " where kk = ? and " + sql3;
                  m_oDbaLocal.ExecSql(ref sql2, prms);
               }
            }
         }

         // The table range is copied from its first field, which assumes that field spans the
         // whole table.
         if (flag == CESEnum_TabStyle.byRow && (t.Style == CESEnum_TabStyle.byRow || t.Style == CESEnum_TabStyle.byRow))
         {
            t.Rng.r1 = t.Fld(0).Rng.r1;
            t.Rng.r2 = t.Fld(0).Rng.r2;
         }
         else if (flag == CESEnum_TabStyle.byCol && (t.Style == CESEnum_TabStyle.byCol || t.Style == CESEnum_TabStyle.byRow))
         {
            t.Rng.c1 = t.Fld(0).Rng.c1;
            t.Rng.c2 = t.Fld(0).Rng.c2;
         }

         // Example: byRow range rows 5–9 gives RecNum 5. That is the value InsRCOnOpenCase_
         // compares against stored counts.
         if (t.Style == CESEnum_TabStyle.byRow)
         {
            t.RecNum = t.Rng.r2 - t.Rng.r1 + 1;
         }
         else if (t.Style == CESEnum_TabStyle.byCol)
         {
            t.RecNum = t.Rng.c2 - t.Rng.c1 + 1;
         }
      }

      private void RcInfo(CESEnum_TabStyle rcFlag, int sheetId, int @base, ref int rc1, ref int rc2)
      {
         int i;
         int tabsCnt;
         bool inIns;
         int xlt1 = 0;
         int xlt2 = 0;

         tabsCnt = m_oXlTabs.Count;
         for (i = 0; i < tabsCnt; i++)
         {
            inIns = false;
            XlTable t = m_oXlTabs.Item(i);
            if (t.SheetId == sheetId)
            {
               // Tables of the requested style, and byRow tables in either direction, are checked
               // against @base.
               if (t.Style == rcFlag || t.Style == CESEnum_TabStyle.byRow)
               {
                  if (rcFlag == CESEnum_TabStyle.byRow) //代码错（多选性质不一样）
                  {
                     if (t.Rng.r1 <= @base && t.Rng.r2 >= @base)
                     {
                        inIns = true;
                     }
                  }
                  else
                  {
                     if (t.Rng.c1 <= @base && t.Rng.c2 >= @base)
                     {
                        inIns = true;
                     }
                  }
               }
            }

            if (inIns)
            {
               if (t.Style == CESEnum_TabStyle.byRow)
               {
                  xlt1 = t.Rng.r1;
                  xlt2 = t.Rng.r2;
               }
               else if (t.Style == CESEnum_TabStyle.byCol)
               {
                  xlt1 = t.Rng.c1;
                  xlt2 = t.Rng.c2;
               }
               else if (rcFlag == CESEnum_TabStyle.byRow)
               {
                  xlt1 = t.Rng.r1;
                  xlt2 = t.Rng.r2;
               }
               else
               {
                  xlt1 = t.Rng.c1;
                  xlt2 = t.Rng.c2;
               }
            }
            // rc1 keeps the largest start seen and rc2 the smallest end. xlt1 and xlt2 keep their
            // last matching values across iterations, so non-matching tables reuse them.
            if (rc1 == 0 || rc1 < xlt1)
            { 
               rc1 = xlt1;
            }

            if (rc2 == 0 || rc2 > xlt2)
            {
               rc2 = xlt2;
            }
         }
      }

      /// <summary>
      /// Shows only the listed fields. flds has the form "TABID:FLDNAME;TABID:FLDNAME", each pair
      /// naming one table and one field. Every pair must contain a colon.
      /// </summary>
      private void ShowDataOnFlds(string flds, bool callByOpenCase = true, bool withmark = false)
      {
         //变动格式：TABID:FLDNAME{;TABID:FLDNAME}
         var tfs = flds.Split(';');
         XlTable t;
         t = null;
         string val, tId = "";
         int i;
         for (i = 0; i < tfs.Length; i++)
         {
            tId = tfs[i].Split(':')[0];
            t = m_oXlTabs.ItemById(tId);
            val = tfs[i].Split(':')[1];

            // When the plain id is unknown, the table is looked for as the split parts id_0, id_1
            // and id_2, picking the first part whose FldsList contains the field. If none does,
            // id_2 is used.
            if (t == null)
            {
               t = m_oXlTabs.ItemById(tId + "_0");
               if (!Pubfunc.f_itemExists(val, t.FldsList, ","))
               {
                  t = m_oXlTabs.ItemById(tId + "_1");
                  if (!Pubfunc.f_itemExists(val, t.FldsList, ","))
                  {
                     t = m_oXlTabs.ItemById(tId + "_2");
                  }
               }
            }
            if (t.Style == CESEnum_TabStyle.simple)
            {
               ShowData_1_(t, callByOpenCase, val);
            }
            else
            {
               // withmark suppresses repeating tables, so only simple-table fields are sent.
               if (!withmark)
               {
                  if (t.Style == CESEnum_TabStyle.byCol || t.Style == CESEnum_TabStyle.byRow)
                  {
                     ShowData_n_(t, callByOpenCase, val);
                  }
               }
            }
         }
      }

      //字段值对应表对应，采用WriteBackFldValToXl
      //字段值联动，采用DisplayTables(1)
      //单行1列，采用DisplayTables(1)
      //采用 Rn=1+cn=1
      private void ShowData_1_(XlTable t, bool callOnOpenCase = false, string flds = "", string formulaFlds = "", string lockFlds = "", bool fillFldsIsAllSetFormula = false, bool isNullLock = false, bool isUnLock = false)
      {
         // Reads the case's row from table "T"+TabId and sends each matching field's value to the
         // field's top-left cell.
         int i;
         cESParams prms = new cESParams();
         prms.SetText(0, "kk", thisBook.kk);

         // An empty flds selects every field in FldsList. Otherwise only the named columns are
         // selected.
         IESRecordset rs = m_oDbaLocal.SelectTable("T" + t.TabId, string.IsNullOrEmpty(flds) ? t.FldsList : flds, prms);
         using (rs)
         {
            // Only the first record is read, since a simple table holds one row per case.
            if (!rs.eof)
            {
               for (i = 0; i <= rs.fieldCount - 1; i++)
               {
                  // Column names are mapped to system field names regardless of case before the
                  // field lookup. Columns without a field are skipped.
                  var fName = SqlHelper.GetSysFldNameIgnoreCase(rs.get_fieldName(i));
                  bool isNull;
                  var f = t.Fld(fName);
                  bool b_inFormulaFlds;
                  string v;
                  bool isSetLock;
                  if (f != null)
                  {
                     b_inFormulaFlds = Pubfunc.f_itemExists(fName, formulaFlds);
                     // When fillFldsIsAllSetFormula is set, only fields named in formulaFlds are
                     // sent.
                     if (!b_inFormulaFlds && fillFldsIsAllSetFormula)
                     {
                        continue;
                     }

                     isSetLock = false;
                     if (!string.IsNullOrEmpty(lockFlds))
                     {
                        isSetLock = Pubfunc.f_itemExists(fName, lockFlds);
                     }
                     isNull = rs.get_fieldIsNull(i);
                     // Null becomes an empty string.
                     v = !isNull ? rs.get_fields(i).ToString() : "";
                     if (!isNull || !callOnOpenCase) // 由空改变成空，则不做显示
                     {
                        if ((!callOnOpenCase && f.linkType != Enum_LinkType.enolink) || !isSetLock)
                        {
                           //如果是检出/检入，则直接锁定，但对于联动属性，如果没有设置锁定，则不锁定
                           isSetLock = f.LocType != (int)CESEnum_LocType.other; // disableLock
                        }

                        // 值赋值3
                        m_oDataToCln.cellValues.Add(new CellValue { sh = t.SheetId, r = f.Rng.r1, c = f.Rng.c1, v = v });
                     }
                  }
               }
            }
         }
      }

      /// <summary>
      /// Sends a repeating table as one block: the comma list of field names, the field count and
      /// the full 2-D array of rows from the recordset. An empty result sends nothing.
      /// </summary>
      private void ShowData_n_(XlTable t, bool callOnOpenCase = false, string flds = "", string formulaFlds = "", string lockFlds = "", string orderBy = "", bool delBlankRows = false, bool clearFlds = false, bool isNullLock = false, bool isUnLock = false, bool baseIsLast = false, bool setFormulaVal = false)
      {
         int cnt = 1;
         int rowCount = 0;
         IESRecordset rs = null;

         try
         {
            // Rows come back ordered by rn, or by rn,cn for byRow tables, unless orderBy is given.
            rs = ShowData_getRs(t, flds, orderBy : orderBy);
            if (rs.eof)
            {
               return;
            }
            rowCount = rs.rowCount;
            int fldCnt = rs.fieldCount;
            object[,] data;
            string fldsName = "";
            // All rows are taken at once as a 2-D array. The field names below match its column
            // order.
            data = (object[,])rs.GetRows(0, 0, false);
            for (int i = 0; i <= fldCnt - 1; i++)
            {
               Pubfunc.f_appItemToList(SqlHelper.GetSysFldNameIgnoreCase(rs.get_fieldName(i)),ref fldsName);
            }
            m_oDataToCln.tableValues.Add(new TableValue { tId = t.TabId, rsFldNames = fldsName, rsFldCount = rs.fieldCount, arrVals = data });
            cnt += rowCount;
         }
         catch (Exception)
         {
            return;
         }
         finally
         {
            if (rs != null)
            {
               rs.Dispose();
            }
         }
      }

      /// <summary>
      /// Builds the query for a repeating table's records of this case. It can filter on mark = 1
      /// and can prepend position columns, and it sets the row order.
      /// </summary>
      private IESRecordset ShowData_getRs(XlTable t, string flds = "", bool withmark = false, bool getRn = false, string orderBy = "")
      {
         IESRecordset rs;
         cESParams prms = new cESParams();
         prms.SetText(0, "kk", thisBook.kk);

         if (withmark)
         {
            prms.SetInt(1, "mark", 1);
         }

         //2.0 增加指定字段功能
         var fs = string.IsNullOrEmpty(flds) ? t.FldsList : flds;

         string ordr;
         // Non-byRow tables are ordered by rn. byRow tables are ordered by rn then cn, and with
         // getRn both position columns come first.
         if (t.Style != CESEnum_TabStyle.byRow)
         {
            if (getRn)
            {
               fs = "rn," + fs;
            }
            ordr = "rn";
         }
         else
         {
            if (getRn)
            {
               fs = "rn,cn," + fs;
            }
            ordr = "rn,cn";
         }
         //重新排会引发SelectTable函数的错误
         if (!string.IsNullOrEmpty(orderBy))
         {
            // An explicit orderBy replaces the default order completely.
            ordr = orderBy;
         }

         rs = m_oDbaLocal.SelectTable(t.LocalName, fs, prms, ordr);
         if (getRn && t.Style == CESEnum_TabStyle.byRow && !rs.eof)
         {
            string sql = "select min(cn) as c1,max(cn) as c2 from " + t.LocalName + " where kk=? ";
            if (withmark)
            {
               sql = sql + " and mark=? ";
            }

            IESRecordset rx = m_oDbaLocal.ExecQuery(sql, prms);
            using (rx)
            {
               if (!rx.eof)
               {
               }
            }
         }
         return rs;
      }
      #endregion

      #region xl_2_localDb

      /// <summary>
      /// Saves the form back to the database in one transaction. Simple tables are updated in
      /// place, and repeating tables are deleted and reinserted. On full success, attachment rows
      /// no longer referenced are removed. Returns false and rolls back at the first failing table.
      /// </summary>
      public bool xl_2_localDb(XlRng rngLimit = null, string detailTabs = "", bool hasMatchRng = false)
      {
         int tabCount;
         XlTable t;
         int i;

         try
         {
            tabCount = m_oTabs.Count;
            // With no tables, nothing is written and the call counts as success.
            if (tabCount == 0)
            {
               return true;
            }

            m_oDba.BeginTrans();
            for (i = 0; i < tabCount; i++)
            {
               t = m_oTabs.Item(i);
               if (t.Style == CESEnum_TabStyle.simple)
               {
                  if (!xl_2_localDb_1(t))
                  {
                     m_oDba.RollbackTrans();
                     return false;
                  }
               }
               else
               {
                  // An empty detailTabs saves every repeating table. Otherwise only tables whose
                  // LocalName appears in that list are saved.
                  if (string.IsNullOrEmpty(detailTabs) || Util.ItemExists(detailTabs, t.LocalName))
                  {
                     if (!xl_2_localDb_nx(t, "", hasMatchRng, rngLimit, false))
                     {
                        m_oDba.RollbackTrans();
                        return false;
                     }
                  }
               }
            }
            m_oDba.CommitTrans();
            // Cleanup runs only for a full save, meaning no range limit and no table subset, and
            // only after the commit.
            if (!hasMatchRng && string.IsNullOrEmpty(detailTabs))
            {
               case_clearObject();
            }
            return true;
         }
         catch (Exception ex)
         {
            // The rollback happens only if the transaction is still open. The message goes to
            // SetErr instead of being thrown.
            if (m_oDba.inTrans)
            {
               m_oDba.RollbackTrans();
            }
            SetErr("Error in xl_2_localDb: " + ex.Message);
            return false;
         }
      }

      /// <summary>
      /// For each picture or link field of the case's template RtId, deletes attachment rows of
      /// this case whose name no longer appears in that field's column of its table.
      /// </summary>
      private void case_clearObject()
      {
         var sql = "select rtfid from es_v_rtfs where rtid=? and (basetype=" + (int)CESEnum_BaseType.esBaseTypePic + " or baseType=" + (int)CESEnum_BaseType.esBaseTypeLink + " )";
         cESParams p = new cESParams();
         p.SetText(0, "rtid", Convert.ToString(thisBook.RtId));
         using (IESRecordset rs = m_oDba.ExecQuery(sql, p))
         {
            while(!rs.eof)
            {
               var rtfId = Convert.ToInt32(rs.get_fields(0));
               var fld = m_oTabs.GetFld(rtfId);
               var tab = fld.Parent;
               var tableName = fld.BaseType == CESEnum_BaseType.esBaseTypePic ? "case_pic" : "case_link";
               // The same kk is bound twice: once for the attachment table and once for the
               // subquery on the field's own table.
               sql = "delete from " + tableName + " where kk=? and rtfId='"
                     + fld.fldId + "' "
                     + "and name not in (select " + fld.LocalName + " from " + tab.LocalName + " where kk=?) ";
               cESParams delPrms = new cESParams();
               delPrms.SetText(0, "kk", thisBook.kk);
               delPrms.SetText(1, "kk2", thisBook.kk);
               m_oDba.ExecSql(ref sql, delPrms);
               rs.MoveNext();
            }
         }
      }

      /// <summary>
      /// Updates the case's single row in "T"+TabId from the form. fldIds restricts the update to a
      /// comma list of field names; otherwise every field is written.
      /// </summary>
      internal bool xl_2_localDb_1(XlTable t, string fldIds = "")
      {
         int fldCount;
         int i;

         bool isAllFlds = true;
         string[] flds = null;

         if (!string.IsNullOrEmpty(fldIds))
         {
            isAllFlds = false;
            flds = fldIds.Split(',');
            fldCount = flds.Length;
         }
         else
         {
            fldCount = t.FieldNum;
         }

         object Val = null;
         CLDBCommon.cESParams oCols = new CLDBCommon.cESParams();

         XlField f;
         for (i = 0; i < fldCount; i++)
         {
            if (isAllFlds)
            {
               f = t.Fld(i);
            }
            else
            {
               f = t.Fld(flds[i]);
            }

            // Simple fields are read at offset 0,0, their first cell.
            Val = m_oJsBookData.GetFldVal(f, 0, 0);

            bool bkk = true;
            // zeroIsNull is false here, so a numeric 0 is stored as a value rather than as null.
            xl_getV(ref Val, f.BaseType, ref bkk, false, f.TimeFmt);
            DBHelper.SetColObject(ref oCols, f.LocalName, Val, dbType_(f.BaseType), bkk);
         }

         string tabName = "T" + t.TabId;
         CLDBCommon.cESParams prms = new cESParams();
         prms.SetText(0, "kk", thisBook.kk);
         // Updates the existing row by kk. If no row for kk exists, the shown code does not insert
         // one.
         m_oDba.UpdateTable(tabName, oCols, prms);
         
         return true;
      }

      /// <summary>
      /// Rewrites all records of a repeating table for this case: it validates the fields, deletes
      /// the old rows, builds new rows from the grid and raises MaxRn when needed. Any error is
      /// reported through SetErr and returns false.
      /// </summary>
      internal bool xl_2_localDb_nx(XlTable t, string fldIds = "", bool hasMatchRng = false, XlRng rngLimit = null, bool ruleExecCon = false)
      {
         try
         {
            bool isAllFlds = true;
            int fldCount;
            string[] flds = null;
            int i;

            if (!String.IsNullOrEmpty(fldIds))
            {
               isAllFlds = false;
               flds = fldIds.Split(',');
               fldCount = flds.Length;
            }
            else
            {
               fldCount = t.FieldNum;
            }

            // Every requested field is checked before anything is deleted, so an unknown name
            // fails without touching the table.
            for (i = 0; i < fldCount; i++)
            {
               XlField f;
               if (isAllFlds)
               {
                  f = t.Fld(i);
               }
               else
               {
                  f = t.Fld(flds[i]);
               }

               if (f == null)
               {
                  throw new Exception(VBFuncs.GetString(mRm, "R82803", "字段不存在。"));
               }
            }

            string tName = t.LocalName;
            CLDBCommon.cESParams p = new CLDBCommon.cESParams();
            p.SetText(0, "kk", thisBook.kk);
            // Deleting first means an empty grid leaves the case with no rows in this table.
            m_oDba.DeleteTable(tName, p);

            CLDBCommon.cESParams oCols = null;
            int recNum = 0;
            // byRow tables are stored cell by cell with rn and cn from the first field's grid.
            // Other styles are stored one record per line.
            if (t.Style != CESEnum_TabStyle.byRow)
            {
               xl_2_localDb_n(t, fldIds, ref oCols, ref recNum, hasMatchRng, rngLimit, ruleExecCon);
            }
            else
            {
               xl_2_localDb_x(ref oCols, t, t.Fld(0), ref recNum, ruleExecCon);
            }

            // Insert is skipped when no line held a value.
            if (recNum > 0)
            {
               m_oDba.InsertTable(tName, oCols);
            }

            // 根据当前选择Rn或cn的最大值，以维护MaxRn的值  2.0增加
            string sql = "select ifnull(max(rn),0) as maxRn from " + tName + " where kk=? ";
            // MaxRn only grows. Example: stored max rn 7 with MaxRn 5 sets 7, but a max of 3
            // leaves 5.
            using (IESRecordset rsx = m_oDba.ExecQuery(sql, p))
            {
               if (rsx.get_fieldsInt(0) > t.MaxRn)
               {
                  t.MaxRn = rsx.get_fieldsInt(0);
               }
            }
            return true;
         }
         catch (Exception ex)
         {
            SetErr("Error in xl_2_localdb_nx: " + ex.Message);
            return false;
         }
      }

      /// <summary>
      /// Stores each non-empty cell of field f's grid as a record with rn set to its 1-based row
      /// and cn set to its 1-based column. recNum returns the number of cells stored.
      /// </summary>
      private void xl_2_localDb_x(ref cESParams oCols, XlTable t, XlField f, ref int recNum, bool ruleExecCon = false)
      {
         oCols = new cESParams();
         XlRng rng = f.Rng.Clone();

         int m, n, nRecNum, nRowCnt, nColCnt;
         CESEnum_BaseType btp = f.BaseType;
         ESDataTypes dbType = dbType_(f.BaseType);

         nRowCnt = rng.r2 - rng.r1 + 1;
         nColCnt = rng.c2 - rng.c1 + 1;
         nRecNum = 1;

         object val;
         for (m = 1; m <= nRowCnt; m++)
         {
            for (n = 1; n <= nColCnt; n++)
            {
               bool bkk = true;
               val = m_oJsBookData.GetFldVal(f, m - 1, n - 1);
               xl_getV(ref val, btp, ref bkk, false, f.TimeFmt);
               // bkk is reset per cell, so each cell is judged alone. Only cells with a value
               // produce a record.
               if (!bkk)
               {
                  oCols.SetText(0, "kk", thisBook.kk);
                  oCols.SetInt(1, "rn", m);
                  oCols.SetInt(2, "cn", n);
                  DBHelper.SetColObject(ref oCols, f.LocalName, val, dbType, false, null, false, 3);
                  nRecNum += 1;
               }
            }
         }
         // When ruleExecCon is set and no cell held a value, one placeholder record at rn 1, cn 1
         // is still produced.
         if (nRecNum == 1 && ruleExecCon)
         {
            oCols.SetText(0, "kk", thisBook.kk);
            oCols.SetInt(1, "rn", 1);
            oCols.SetInt(2, "cn", 1);
            nRecNum += 1;
         }
         // nRecNum starts at 1, so subtracting 1 gives the count. Example: 3 filled cells end with
         // nRecNum 4 and recNum 3.
         recNum = nRecNum - 1;
      }

      /// <summary>
      /// Normalises a cell value in place for storage and clears bIsNull once the value counts as
      /// present. bIsNull is only ever cleared, except for date values that fail to convert.
      /// Callers pass it in as true.
      /// </summary>
      internal void xl_getV(ref object v, CESEnum_BaseType bt, ref bool bIsNull, bool zeroIsNull = true, CESEnum_TimeFmt timeFmt = CESEnum_TimeFmt.DateTime)
      {
         if (v == null)
            v = "";
         try { 
            // A single tab, or the one other single-character value checked next, is treated as
            // empty.
            if (v.ToString() == '\t'.ToString())
               v = "";
            if (v.ToString()  == '\uA1A1'.ToString())
               v = "";
            // Percent text on numeric fields becomes a fraction. Example: "12.5%" becomes 0.125.
            // Non-numeric text only loses its "%".
            if (bt == CESEnum_BaseType.esBaseTypeNum && v != null && v.ToString().EndsWith("%"))
            {
               v = v.ToString().Replace("%", "");//不包含“%”
               if (Util.IsNumeric(v.ToString()))
               {
                  double temp;
                  double.TryParse(v.ToString(), out temp);
                  v = temp / 100;//换算为分数
               }
            }
         }
         catch (Exception) { }
         //10000 日期转成文本了

         if (bIsNull == true && v != null)
         {
            // A number counts as present when non-zero. Zero counts only when zeroIsNull is false.
            // Non-numeric text leaves bIsNull unchanged.
            if (bt == CESEnum_BaseType.esBaseTypeNum)
            {
               if (Util.IsNumeric(v.ToString()))
               {
                  double temp;
                  double.TryParse(v.ToString(), out temp);
                  if (temp != 0)
                  {
                     bIsNull = false;
                  }
                  else if (!zeroIsNull)
                  {
                     bIsNull = false;
                  }
               }
            }
            else if (bt == CESEnum_BaseType.esBaseTypeDate)
            {
               bool canConvert;
               // Empty text and "0" are not dates. A parsed date at or before the OLE automation
               // base also counts as no date.
               if (v.ToString().Trim() == "" || v.ToString().Trim() == "0")
               {
                  canConvert = false;
               }
               else if (Util.IsDate(v.ToString()))
               {
                  DateTime temp;
                  DateTime.TryParse(v.ToString(), out temp);
                  if ((temp.ToOADate()) <= 0)
                  {
                     canConvert = false;
                  }
                  else
                  {
                     canConvert = true;
                  }

                  // Pure-time fields, and text shaped like "h:m:s" in DateTime fields, are pinned
                  // to day 1899-12-30. Example: "8:30:00" becomes "1899-12-30 08:30:00".
                  if (canConvert && (timeFmt == CESEnum_TimeFmt.pureTime || (timeFmt == CESEnum_TimeFmt.DateTime && System.Text.RegularExpressions.Regex.IsMatch(v.ToString(), @"^\d+:\d+:\d+$"))))
                  {
                     v = "1899-12-30 " + String.Format("{0:HH:mm:ss}", temp);
                  }
               }
               else if (Util.IsNumeric(v.ToString()))
               {
                  // A number is read as a spreadsheet day serial through F_NumToDate.
                  v = F_NumToDate(Convert.ToDouble(v),0,timeFmt);
               
                  if (v != null && ((string)v).Length > 0 && Util.IsDate(v.ToString()))
                  {
                     canConvert = true;
                  }
                  else
                  {
                     canConvert = false;
                  }
               }
               else
               {
                  canConvert = false;
               }
               // An unconvertible date is stored as null and still counts as empty.
               if (canConvert == false)
               {
                  v = null;
                  bIsNull = true;
               }
               else
               {
                  bIsNull = false;
               }
            }
            else if (v != null && !string.IsNullOrEmpty(v.ToString()))
            {
               // Any other type counts as present when its text is non-empty.
               bIsNull = false;
            }
         }
      }

      /// <summary>
      /// Converts a spreadsheet day serial to "yyyy-MM-dd h:m:s" text, with time parts not
      /// zero-padded. Negative input returns an empty string.
      /// </summary>
      public static string F_NumToDate(double x, int fmt=0, CESEnum_TimeFmt timeFmt = CESEnum_TimeFmt.DateTime)
      {
         if (x < 0)
            return "";

         int plus_day, plus_hour, plus_min;
         const  int MILLSECONDS = 1000;
         const  int MILLSECONDS_PER_SECOND = MILLSECONDS;
         const  int MILLSECONDS_PER_MINUTE = 60 * MILLSECONDS_PER_SECOND;
         const int MILLSECONDS_PER_HOUR = 60 * MILLSECONDS_PER_MINUTE;
         const int MILLSECONDS_PER_DAY = 24 * MILLSECONDS_PER_HOUR;

         int i_life_day = (int)x;
         var i_life_time = x - i_life_day;

         // Serial 0 maps to day -1, which the AddDays below turns into two days before the start
         // date.
         if (i_life_day == 0)
         {
            i_life_day = -1;
         }
         // Serials above 59 drop one day to skip the spreadsheet's nonexistent 29th of February
         // 1900. Example: 61.5 becomes day 60, so 59 days are added to the start date.
         if (i_life_day > 59)
         {
            i_life_day = i_life_day - 1;
         }

         string y;
         DateTime LifeStart = new DateTime(1900, 1, 1, 0, 0,0);
         LifeStart = LifeStart.AddDays(i_life_day - 1);

         y = LifeStart.ToString("yyyy-MM-dd");
         // The fraction becomes milliseconds, then whole hours, minutes and the leftover seconds.
         // Example: fraction 0.5 gives 43200000 ms, so 12:0:0.
         plus_hour = (int)(((i_life_time)) * MILLSECONDS_PER_DAY / MILLSECONDS_PER_HOUR);
         plus_min = (int)(((i_life_time) * MILLSECONDS_PER_DAY - (plus_hour * MILLSECONDS_PER_HOUR)) / MILLSECONDS_PER_MINUTE);
         plus_day = (int)(((i_life_time) * MILLSECONDS_PER_DAY - plus_hour * MILLSECONDS_PER_HOUR - plus_min * MILLSECONDS_PER_MINUTE) /
             MILLSECONDS_PER_SECOND);
         // An hour of 24 is rounded to 0, but the date part is not advanced.
         if (plus_hour == 24)
         {
            plus_hour = 0;
         }

         var strTime = string.Concat(plus_hour, ":", plus_min, ":", plus_day);
         // pureDate zeroes the time part, and pureTime replaces the date part with 1899-12-30.
         if (timeFmt == CESEnum_TimeFmt.pureDate)
         {
            strTime = "0:0:0";
         }
         if (timeFmt == CESEnum_TimeFmt.pureTime)
         {
            y = "1899-12-30";
         }
         return y + " " + strTime;
      }

      //可以编辑的内容
      private void xl_2_localDb_n(XlTable t, string fldIds, ref CLDBCommon.cESParams oCols, ref int recNum, bool hasMatchRng = false, XlRng rngLimit = null, bool ruleExecCon = false)
      {
         //hasMatchRng在插行过程中放入的值恒为false
         oCols = new cESParams();

         string[] flds;
         string sFldBt = "";
         string sFldRow = "";
         string sFldCol = "";
         string sFldName = "";
         string sDBCol = "";
         string[] sFldBts, sFldRows, sFldCols;
         
         int fldCount;
         int i, j, m, n, minRc, maxRc;
         int recNum2;

         // The record range comes from the first field, clipped to rngLimit when hasMatchRng is
         // set.
         XlRng rng = getFinalRng(t, t.Fld(0), hasMatchRng, rngLimit);

         if (!String.IsNullOrEmpty(fldIds))
         {
            flds = fldIds.Split(',');
         }
         else
         {
            flds = t.FldsList.Split(',');
         }
         fldCount = flds.Length;

         //1.生成sql语句

         sFldBt = "";
         sFldRow = "";
         sFldCol = "";
         sFldName = "";
         //field type,name,rng
         XlField fld;
         // Builds parallel comma lists of base type, start row, start column, column name and
         // storage type per field, then splits them. Index j refers to the same field in each
         // array.
         for (i = 0; i < fldCount; i++)
         {
            fld = t.Fld(flds[i]);
            if (i > 0)
            {
               sFldBt = sFldBt + ",";
               sFldRow = sFldRow + ",";
               sFldCol = sFldCol + ",";
               sFldName = sFldName + ",";
               sDBCol = sDBCol + ",";
            }
            sFldBt = sFldBt + (int)fld.BaseType;
            sFldRow = sFldRow + fld.Rng.r1;
            sFldCol = sFldCol + fld.Rng.c1;
            sFldName = sFldName + fld.LocalName;
            sDBCol = sDBCol + (int)dbType_(fld.BaseType);
         }
         sFldBts = sFldBt.Split(',');
         sFldRows = sFldRow.Split(',');
         sFldCols = sFldCol.Split(',');
         var fldNames = sFldName.Split(',');
         var dbCols = sDBCol.Split(',');

         fld = t.Fld(0);
         // minRc is the offset of the clipped range within the field. Example: byRow field
         // starting at row 5 clipped to rows 8–12 gives minRc 3, so records are read from offset 3
         // and stored as rn 4 to 8.
         if (hasMatchRng)
         {
            minRc = t.Style == CESEnum_TabStyle.byCol ? rng.c1 - fld.Rng.c1 : rng.r1 - fld.Rng.r1;
         }
         else
         {
            minRc = 0;
         }

         // maxRc is the number of lines in the clipped range, in the table's direction.
         maxRc = t.Style == CESEnum_TabStyle.byCol ? rng.c2 - rng.c1 + 1 : rng.r2 - rng.r1 + 1;

         object[] val = new object[fldCount];

         recNum2 = 1;

         for (m = 1; m <= maxRc; m++)
         {
            // One flag per line is shared across its fields, so a line is stored if any field
            // holds a value.
            bool bkk = true;

            //fieldValues
            for (j = 0; j < fldCount; j++)
            {             
               int.TryParse(sFldBts[j], out n);
               fld = t.Fld(flds[j]);
               val[j] = m_oJsBookData.GetFldVal(fld, minRc + m - 1);
               xl_getV(ref val[j], (CESEnum_BaseType)n, ref bkk);
            }

            if(!bkk)
            {
               oCols.SetText(0, "kk", thisBook.kk);
               // rn is the position within the whole field, not within the clipped range.
               oCols.SetInt(1, "rn", minRc + m);
               for (j = 0; j < fldCount; j++)
               {
                  int.TryParse(dbCols[j], out n);
                  // Field values take parameter positions 2 upward, after kk at 0 and rn at 1.
                  DBHelper.SetColObject(ref oCols, fldNames[j], val[j], (ESDataTypes)n, false, null, false, (2 + j));
               }

               recNum2 += 1;
            }
         }
         // With ruleExecCon and no filled line, one record carrying only kk is still produced.
         if (recNum2 == 1 && ruleExecCon)
         {
            oCols.SetText(0, "kk", thisBook.kk);
            recNum2 += 1;
         }
         recNum = recNum2 - 1;
      }
      #endregion

      #region 其他函数

      /// <summary>
      /// Maps a field base type to its storage type: numbers become doubles, dates become
      /// date-times, and every other type is stored as text.
      /// </summary>
      private ESDataTypes dbType_(CESEnum_BaseType bt)
      {
         if (bt == CESEnum_BaseType.esBaseTypeNum)
         {
            return ESDataTypes.ESDT_Double;
         }
         else if (bt == CESEnum_BaseType.esBaseTypeDate)
         {
            return ESDataTypes.ESDT_DateTime;
         }
         else
         {
            return ESDataTypes.ESDT_String;
         }
      }

      //获得字段最终xl范围，t的style下关联字段值
      //xl_2_localDb_n用到坐标范围参数
      public static XlRng getFinalRng(XlTable t, XlField f, bool hasMatchRng, XlRng rngLimit)
      {
         // Works on a copy, so the field's own range is never changed. Example: byRow field rows
         // 5–20 with limit rows 8–12 gives rows 8–12. Without hasMatchRng, the copy is returned
         // unchanged.
         XlRng rng = f.Rng.Clone();
         var ts = t.Style;
         if (hasMatchRng)
         {
            if (ts == CESEnum_TabStyle.byRow)
            {
               rng.r1 = Math.Max(rng.r1, rngLimit.r1);
               rng.r2 = Math.Min(rng.r2, rngLimit.r2);
            }
            else if (ts == CESEnum_TabStyle.byCol)
            {
               rng.c1 = Math.Max(rng.c1, rngLimit.c1);
               rng.c2 = Math.Min(rng.c2, rngLimit.c2);
            }
            else if (ts == CESEnum_TabStyle.byRow)
            {
               rng.r1 = Math.Max(rng.r1, rngLimit.r1);
               rng.r2 = Math.Min(rng.r2, rngLimit.r2);
               rng.c1 = Math.Max(rng.c1, rngLimit.c1);
               rng.c2 = Math.Min(rng.c2, rngLimit.c2);
            }
         }

         return rng;
      }

      /// <summary>
      /// Walks every cell of xlRng for field f. It empties the non-empty cells when clearVal is
      /// set, and applies unlock or dropdown clearing when asked. Picture and link values removed
      /// this way also lose their attachment rows. Returns true if any value was cleared.
      /// </summary>
      public bool ClearRngVal(XlField f, XlRng xlRng, bool unlockRng = false, bool clearVal = true, bool clearDD = false)
      {
         bool cleared = false;
         int rowBegin;
         int rowEnd;
         int colBegin;
         int colEnd;
         rowBegin = xlRng.r1;
         rowEnd = xlRng.r2;
         colBegin = xlRng.c1;
         colEnd = xlRng.c2;
         var bt = f.BaseType;
         List<Tuple<string, int, int>> toDel = new List<Tuple<string, int, int>>();
         FldVal cfld;

         for (int row = rowBegin; row <= rowEnd; row++)
         {
            for (int col = colBegin; col <= colEnd; col++)
            {
               string v;
               cfld = m_oJsBookData.GetFldByRC(f, row, col);
               v = cfld == null ? "" : cfld.v;
               // Cells are touched when they hold a value to clear, or when unlocking or dropdown
               // clearing is requested even for empty cells.
               if (clearVal && !string.IsNullOrEmpty(v) || unlockRng || clearDD)
               {
                  if (clearVal && !string.IsNullOrEmpty(v))
                  {
                     cleared = true;
                     if (bt == CESEnum_BaseType.esBaseTypePic || bt == CESEnum_BaseType.esBaseTypeLink)
                     {
                        // The old value, row and column are kept before clearing so the attachment
                        // row can be matched by name and position.
                        toDel.Add(new Tuple<string, int, int>(v, row, col));
                     }
                     v = "";
                     m_oJsBookData.SetFld(cfld, "", unlock: unlockRng, clrDD: clearDD);
                  }
                  else if (unlockRng || clearDD)
                  {
                     m_oJsBookData.SetFld(cfld, unlock: unlockRng, clrDD: clearDD);
                  }  

               }
            }
         }
         if (bt == CESEnum_BaseType.esBaseTypePic || bt == CESEnum_BaseType.esBaseTypeLink)
         {
            if (toDel.Count > 0)
            {
               var tableName = bt == CESEnum_BaseType.esBaseTypePic ? "case_pic" : "case_link";
               cESParams p = new cESParams();
               foreach(var it in toDel)
               {
                  p.SetText(0, "kk", thisBook.kk);
                  p.SetText(1, "name", it.Item1);
                  p.SetInt(2, "r", it.Item2);
                  p.SetInt(3, "c", it.Item3);
                  m_oDbaLocal.DeleteTable(tableName, p);
                  // The parameters are reset after each delete so the next entry starts from an
                  // empty set.
                  p.Clear();
               }
            }         
         }
         return cleared;
      }
      #endregion

      #region extensions of WPS for eSSurfaceCl/PHP/c#
      //wps set values in c#
      public void SetVals(string json)
      {
         // An empty string changes nothing. Otherwise the text must be a JSON array of FldVal
         // objects.
         if (string.IsNullOrEmpty(json)) return;
         List<FldVal> vals = Newtonsoft.Json.JsonConvert.DeserializeObject<List<FldVal>>(json);
         SetVals(vals);
      }

      public void SetPrtVals(List<CellValue> vals)
      {
         this.JsBookData.SetPrtVals(vals);
      }

      public void SetVals(List<FldVal> vals)
      {
         this.JsBookData.SetVals(vals);
      }

      /// <summary>
      /// Replaces the stored picture and link rows of every attachment field with the current form
      /// values that have a src. Each path's previous no is carried over so an unchanged file keeps
      /// its number.
      /// </summary>
      public void SavePicLink2LocalDb()
      {
         var picAndFileFlds = m_oXlTabs.Tables.SelectMany(o => o.Flds).Where(o => o.BaseType == CESEnum_BaseType.esBaseTypeLink || o.BaseType == CESEnum_BaseType.esBaseTypePic);
         foreach (var f in picAndFileFlds)
         {
            var tableName = f.BaseType == CESEnum_BaseType.esBaseTypePic ? "case_pic" : "case_link";
            cESParams prms = new cESParams();
            prms.SetText(0, "kk", thisBook.kk);
            prms.SetInt(1, "rtfId", f.fldId);

            // Maps stored path to no, read before the delete. Rows with an empty no are skipped,
            // and the first entry wins when paths repeat.
            var noPath = new Dictionary<string, string>();
            var rs = m_oDbaLocal.SelectTable(tableName, "no,path", prms);

            while (!rs.eof)
            {
               var tmpNo = rs.get_fieldsText("no", null);
               if (!String.IsNullOrEmpty(tmpNo))
               {
                  var tmpPath = rs.get_fieldsText("path", null);
                  if (!noPath.ContainsKey(tmpPath))
                  {
                     noPath.Add(tmpPath, tmpNo);
                  }
               }
               rs.MoveNext();
            }

            // All rows for this case and field are removed and then rebuilt from JsBookData.vals.
            m_oDbaLocal.DeleteTable(tableName, prms);
           
            foreach (var item in this.JsBookData.vals.Where(v => v.id == f.fldId && !string.IsNullOrEmpty(v.src)))
            {
               // src is turned back into an absolute path under the site root, which matches the
               // absolute paths stored in the table.
               var absPath = string.IsNullOrEmpty(item.src) ? "" : Util.MapPath("~/" + item.src);
               var no = "";
               if (!String.IsNullOrEmpty(absPath))
               {
                  if (noPath.ContainsKey(absPath))
                  {
                     no = noPath[absPath];
                  }
               }
               else
               {
                  no = item.v;
               }       
               var name = item.v;
               var display = name;

               // The extension is taken from the value's name. One longer than 10 characters is
               // dropped, and the path's extension is used instead.
               var ext = System.IO.Path.GetExtension(item.v);
               if (ext.Length > 10) ext = "";
               if (String.IsNullOrEmpty(ext))
               {
                  ext = System.IO.Path.GetExtension(absPath);
               }
               prms.Clear();
               prms.SetText(0, "kk", thisBook.kk);
               prms.SetInt(1, "rtfId", f.fldId);
               prms.SetText(2, "no", no);
               prms.SetInt(3, "state", 1);
               prms.SetText(4, "name", name);
               prms.SetText(5, "type", ext);
               prms.SetText(6, "path", absPath);
               prms.SetInt(7, "sh", f.sheetId);
               // The cell position is the field origin plus the value's offsets. Example: field at
               // row 4, column 2 with ind 3 and ind2 0 gives r 7, c 2.
               prms.SetInt(8, "r", f.Rng.r1 + item.ind);
               prms.SetInt(9, "c", f.Rng.c1 + item.ind2);
               if (tableName == "case_link")
               {
                  prms.SetText(10, "display", display);
                  prms.SetText(11, "fileName", name);
               }
               m_oDbaLocal.InsertTable(tableName, prms);
            }
         }               
      }

      /// <summary>
      /// Builds the reply object with ops and openIds. It adds dirties only when some values carry
      /// _upd, and inserts only when row insertions were queued, combining them through Util.Mixin.
      /// </summary>
      public object MakeResult()
      {
         var jsData = this.JsBookData;
         
         object ret = new { ops = jsData.ops, openIds = jsData.openIds };

         //to make sure dirty records exits.
         List<FldVal> dirty = null;
         dirty = jsData.vals.Where((it) => it._upd).ToList();
         if (dirty.Count > 0)
         {
            ret = Util.Mixin(ret, new { dirties = dirty });
         }
         if (this.m_oDataToCln.insertRows.Count > 0)
         {
            ret = Util.Mixin(ret, new { inserts = this.m_oDataToCln.insertRows });
         }

         return ret;
      }

      #endregion
   }
}
