using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Xml;
using System.Data;
using CLDBCommon;
using System.Net.Mail;
using EsWeb.Utility.ESWebCore;
using System.IO;
using System.Resources;
using Newtonsoft.Json;
using System.Drawing;
using VD = System.Web.UI.DataVisualization.Charting;

namespace EsWeb.Utility.ESWebCore
{
  public partial class WebBookRepo : ESBaseObj
  {
#if false // copy: the built one stands in 011_ESWeb10
    /// <summary>
    /// Writes recognised (OCR) values into the tables bound to field rtfId, then refreshes the
    /// sheet, recalculates and runs rules. Part type 0 binds update one row chosen by the clicked
    /// cell; part type 1 binds insert one row per item in oInfo.Items. Returns false only when rule
    /// application fails.
    /// </summary>
    internal bool SetOCRInfo(int rtfId, int r, int c, OCRInfo oInfo, ref bool bHasOps, ref bool bExpanded)
    {
      XlField fld = m_oTabs.GetFld(rtfId);
      string ocr_str = "";

      // Maps each bound table's local name to a comma list of its bound field names. It serves as
      // the column list for SelectTable and later builds ocr_str as "tab:f1,f2;tab2:f3".
      var dic = new Dictionary<string, string>();
      var searchParam = new cESParams();
      string tableKeys = "";

      // Slot 0 (kk) stays fixed; slot 1 (rn or cn) is overwritten for each bind below, so the
      // update filter always targets the current table's row or column.
      searchParam.SetText(0, "kk", thisBook.kk, false);

      ESStdOCRRepo ocrRepo = new ESStdOCRRepo();
      ESStdOCR stdOCR = new ESStdOCR();

      ocrRepo.Connect(m_conn, "", "");

      stdOCR = ocrRepo.GetOne(fld.stdName);

      var otherTargetTabs = new List<XlTable>();

      for (int bi = 0; bi <= fld.m_oFldIdBinds.Count - 1; bi++)
      {
        ESRtFldStd_BindTo oBindToFld = fld.m_oFldIdBinds[bi];
        int bindFldId = oBindToFld.BindRtfId;
        if (bindFldId == 0) continue;

        XlField bindFld = m_oTabs.GetFld(bindFldId);
        XlTable tableBindField = bindFld.Parent;
        string tName = tableBindField.LocalName;

        #region
        if (dic.ContainsKey(tName))
        {
          dic[tName] = dic[tName] + "," + bindFld.LocalName;
        }
        else
        {
          dic.Add(tName, bindFld.LocalName);
        }
        #endregion

      

        #region 再走查询，读取一行，若没有，则补足一行
        // Only single-row binds (part type 0) on non-Cs tables need a target row. Cross tables are
        // rejected before any database work.
        if (oBindToFld.OCRPartType == 0 && tableBindField.Style != CESEnum_TabStyle.emTabStyleCs)
        {
          if (tableBindField.Style == CESEnum_TabStyle.emTabStyle2Ds)
            throw new Exception("交叉表暂未实现。");
          // Converts the sheet position into a 1-based row (array style) or column number within
          // the table. For example r = 7 with the field starting at r1 = 5 gives rn = 3.
          var num = tableBindField.Style == CESEnum_TabStyle.emTabStyleArray ? r - bindFld.Rng.r1 + 1 : c - bindFld.Rng.c1 + 1;
        
          searchParam.SetInt(1, tableBindField.Style == CESEnum_TabStyle.emTabStyleArray ? "rn" : "cn", num, false);
          
          var recordset = localDba.SelectTable(tName, dic[tName], searchParam);
          // The UpdateTable below needs an existing row to match kk plus rn/cn, so a missing one
          // is created first with mark = 1.
          if (recordset.rowCount == 0)
          {
            var _inserParam = new CLDBCommon.cESParams();
            _inserParam.SetText(0, "kk", thisBook.kk, false);
            _inserParam.SetInt(1, "mark", 1, false);
            if (tableBindField.Style == CESEnum_TabStyle.emTabStyleArray)
            {
              _inserParam.SetInt(_inserParam.count, "rn", num, false);
            }
            else if (tableBindField.Style == CESEnum_TabStyle.emTabStyleCol)
            {
              _inserParam.SetInt(_inserParam.count, "cn", num, false);
            }
            else
            {
              throw new Exception("交叉表暂未实现。");
            }
            localDba.InsertTable(tName, _inserParam);
          }
        }
        #endregion

        #region 保存绑定的字段

        // For type 0 the value is parsed strictly. Text that is not a valid date or number throws
        // here and stops the whole fill partway.
        if (oBindToFld.BindRtfId != 0)
        {

          if (oBindToFld.OCRPartType == 0)
          {
            var p = new CLDBCommon.cESParams();
            switch (dbType_(bindFld.BaseType))
            {
              case CLDBCommon.ESDataTypes.emESTypeDate:
                p.SetDate(0, bindFld.LocalName, DateTime.Parse(oInfo.Infos[oBindToFld.Content]), false);
                break;
              case CLDBCommon.ESDataTypes.emESTypeReal:
                p.SetDouble(0, bindFld.LocalName, double.Parse(oInfo.Infos[oBindToFld.Content]), false);
                break;
              case CLDBCommon.ESDataTypes.emESTypeText:
                p.SetText(0, bindFld.LocalName, oInfo.Infos[oBindToFld.Content], false, false);
                break;
              default:
                break;
            }
            localDba.UpdateTable(tName, p, searchParam);
          }
          else if (oBindToFld.OCRPartType == 1)
          {
            // Each list-target table is recorded once, however many of its fields are bound, so
            // its rows are inserted only once per item.
            if (otherTargetTabs.FirstOrDefault(o => o.TabId == tableBindField.TabId) == null)
            {
              otherTargetTabs.Add(tableBindField);
            }
          }

        }

        #endregion


      }

      // One new row per OCR item, numbered 1..Count through rn or cn. Nothing clears existing rows
      // first, so repeated calls add more rows.
      foreach (XlTable tables in otherTargetTabs)
      {
        for (int i = 0; i < oInfo.Items.Count; i++)
        {
          object o = oInfo.Items[i];
          var _inserParam = new CLDBCommon.cESParams();

          _inserParam.SetText(0, "kk", thisBook.kk, false);
          _inserParam.SetInt(1, "mark", 1, false);
          if (tables.Style == CESEnum_TabStyle.emTabStyleArray)
          {
            _inserParam.SetInt(_inserParam.count, "rn", i + 1, false);
          }
          else if (tables.Style == CESEnum_TabStyle.emTabStyleCol)
          {
            _inserParam.SetInt(_inserParam.count, "cn", i + 1, false);
          }
          else
          {
            throw new Exception("交叉表暂未实现。");
          }

          for (int bi = 0; bi <= fld.m_oFldIdBinds.Count - 1; bi++)
          {
            ESRtFldStd_BindTo oBindToFld = fld.m_oFldIdBinds[bi];
            int bindFldId = oBindToFld.BindRtfId;
            if (bindFldId == 0) continue;

            XlField bindFld = m_oTabs.GetFld(bindFldId);
            XlTable tableBindField = bindFld.Parent;



            if (tables.TabId != tableBindField.TabId) continue;
            var tName = bindFld.LocalName;
            {//不能合并这两个if，因为绑定字段到一个报表里面时，会生成多行数据时，只会更新第一行数据

              if (oBindToFld.BindRtfId != 0 && oBindToFld.OCRPartType == 1)//要填的字段
              {
                // ResultParts is indexed by the bind index bi, so the standard's result parts must
                // stay in the same order as fld.m_oFldIdBinds. The part name must be a property of
                // the item object, or the reflection call throws.
                var p = stdOCR.ResultParts[bi].PartName;

                string str = o.GetType().GetProperty(p).GetValue(o, null).ToString();
                switch (dbType_(bindFld.BaseType))
                {
                  case CLDBCommon.ESDataTypes.emESTypeDate:
                    // TryParse is used here so one bad item does not abort the batch. The last
                    // argument is true exactly when parsing failed.
                    var ro = DateTime.TryParse(str, out DateTime d);
                    _inserParam.SetDate(_inserParam.count, bindFld.LocalName, d, !ro);
                    break;
                  case CLDBCommon.ESDataTypes.emESTypeReal:
                    var ro2 = double.TryParse(str, out double v);
                    _inserParam.SetDouble(_inserParam.count, bindFld.LocalName, v, !ro2);
                    break;
                  case CLDBCommon.ESDataTypes.emESTypeText:
                    _inserParam.SetText(_inserParam.count, bindFld.LocalName, str, false, false);
                    break;
                  default:
                    break;
                }

              }
            }
          }

          localDba.InsertTable(tables.LocalName, _inserParam);
        }
      }



      foreach (string key in dic.Keys)
      {
        if (ocr_str == "")
        {
          ocr_str = key + ":" + dic[key];
        }
        else
        {
          ocr_str = ocr_str + ";" + key + ":" + dic[key];
        }
      }
      // The bound tables are re-shown after all writes, so both the updated and the inserted rows
      // appear. Formulas and rules then run on the refreshed data.
      showDataOnFlds(ocr_str, false, true, false, false, true);

      if (NeedCalFormulas)
        CalFormulas();

      //4、触发规则。
      XmlElement root = (XmlElement)moTpRoot.SelectSingleNode("ts");
      // Collects the rule query keys triggered by the touched tables and fields. An empty result
      // skips rule application.
      Rules.GetRules(ref tableKeys, ocr_str, root);

      if (!string.IsNullOrEmpty(tableKeys))
      {
        var rule = new Rules(this, m_conn);
        var ruleKey = "";
        var ruleErrInfo = "";
        var _qrys = tableKeys.Split(',').ToList();

        if (!rule.Rule_Apply("first", _qrys, null, ref bHasOps, ref bExpanded, ref ruleKey, ref ruleErrInfo, false, fld.sheetId, r, c, -1, -1, true))
        {
          return false;
        }
      }



      return true;
    }
#endif

#if false // copy: the built one stands in 011_ESWeb10
    /// <summary>
    /// Records that signature SignId was applied to field fId in the book data. It also flags an
    /// already-loaded signature record for that field as changed so it gets saved.
    /// </summary>
    public bool SetSignContent(int fId, int SignId)
    {      
      int rttId = rtTables.FindFld(fId).RttId;

      // signs can be null on a freshly loaded book, so it is created before the first add.
      if(m_oXlBookData.signs == null)
      {
        m_oXlBookData.signs = new List<Models.SignInfo>();
      }
      m_oXlBookData.signs.Add(new Models.SignInfo()
      {
        rtfId = fId,
        rtId = thisBook.RtId,
        rttId = rttId,
        signId = SignId,
      });


      if(m_oSignRcs != null)
      {
        var p = m_oSignRcs.FirstOrDefault(o => o.RtfId == fId);
        if (p != null)
        {
          p.changed = true;
        }        
      }

      return true;
    }
#endif
#if false // copy: the built one stands in 011_ESWeb10
    /// <summary>
    /// Opens and deletes each case in order. It stops at the first failure and reports the error;
    /// cases already deleted earlier in the list stay deleted.
    /// </summary>
    public bool Delete(List<string> rcIds, string rtId)
    {
      var cm = new cESM();
      cm.Connect(m_conn, "", "");
      bool mHasBlocked = false;
      var saveResult = new cSaveResult();
      foreach (string rc in rcIds)
      {
        if (!cm.MarkOpen(rc, "", false, ref  mHasBlocked))
        {
          SetErr(cm.ErrInfo);
          return false;
        }
        if (!cm.CaseDelete(rc, rtId, ref saveResult, false))
        {
          SetErr(cm.ErrInfo);
          return false;
        }
      }
      return true;
    }
#endif
#if false // copy: the built one stands in 011_ESWeb10
    /// <summary>
    /// 批量处理工作项目
    /// </summary>
    /// <param name="isBack">是否是批量返回</param>
    public bool DealWis(string rtId, string rcIds, string wiIds, string xml, bool isBack = false)
    {
      var cm = new cESM();
      cm.Connect(m_conn, "", "");
      // isBack selects batch return of the work items instead of normal batch processing; both
      // take the same id lists and xml.
      if (isBack)
      {        
        var nextSteps = "";
        var saveResult = new cSaveResult();
        if (!cm.BatchBackWorkItem(rtId, wiIds, xml, rcIds, ref nextSteps, ref saveResult))
        {
          SetErr(cm.ErrInfo);
          return false;
        }
      }
      else if (!cm.DealWis(rtId, wiIds, xml, rcIds))
      {
        SetErr(cm.ErrInfo);
        return false;
      }

      return true;
    }
#endif

#if false // copy: the built one stands in 011_ESWeb10
    public bool Undo(string rcId, string wiId)
    {
      var cm = new cESM();
      cm.Connect(m_conn, "", "");
      bool bCanUndo = false;
      // Only process administrators and administrators get the check for whether the next steps
      // are complete; everyone else calls Undo with bCanUndo = false.
      if (m_conn.loginInfo.isProcessAdmin || m_conn.loginInfo.isAdmin)
      {
        bCanUndo = cm.NextStepsHasCom(wiId);
      }

      string RcId = "";
      string refuesMsg = "";
      var saveResult = new cSaveResult();
      var ok = cm.Undo(wiId, out RcId, out refuesMsg, ref saveResult, bCanUndo, null);
      if (!ok)
      {
        // ErrNumber 0 with a failed Undo means a refusal rather than an error, so the fixed "next
        // step already handled" message is shown.
        if (cm.ErrNumber != 0)
        {
          SetErr(cm.ErrInfo);
        }
        else
        {
          SetErr(-1, VBFuncs.GetString(this.mRm, "R84281", "本工作项目下一步已处理，不能撤回。"));
        }
        return false;
      }

      // A refusal message is still sent to the internal message system when Undo succeeds.
      if (!string.IsNullOrWhiteSpace(refuesMsg))
      {
        Util.SendESMsg(m_conn, CESEnum_IMesop.emIMesInterSys, refuesMsg, "");
      }
      return true;
    }
#endif
#if false // copy: the built one stands in 011_ESWeb10
    /// <summary>
    /// Renders one sheet of a template to an image. Empty trailing rows and columns are trimmed,
    /// and the result is cropped to the drawn area plus a 20-pixel white margin. sheet = -1 means
    /// the book's active sheet, which is stored 1-based. An out-of-range index falls back to sheet
    /// 0.
    /// </summary>
    public Image GetSheetImage(string rtId, int sheet = -1)
    {
      if (!NewBookForPreview(rtId))
        return null;
      if (sheet == -1)
        sheet = Pubfunc.getNodeAttr(BkRoot, "activeSh", 1) - 1;      
      if (sheet < 0 || sheet >= m_oXlBookData.sheets.Count)      
        sheet = 0;
      var sheetInfo = m_oXlBookData.sheets[sheet < m_oXlBookData.sheets.Count ? sheet : 0];
      var cells = m_oXlBookData.cells[sheet];
      var rows = sheetInfo.rows;
      var cols = sheetInfo.cols;

      #region 计算实际需要显示的区域

      bool hasData = false;
      // Scans from the last row upward. Row 0 is never tested, so at least one row is always kept.
      // One extra empty row is kept below the last used row while the sheet has one.
      for (int r = sheetInfo.rows - 1; r > 0; r--)
      {
        rows = r + 1;
        for (int c = 0; c < cols; c++)
        {
          var cell = cells[r][c];
          if (!string.IsNullOrEmpty(cell.txt) || !string.IsNullOrEmpty(cell.css))
          {
            hasData = true;
            break;
          }
        }
        if (hasData)
        {
          if (rows < sheetInfo.rows) rows++;
          break;
        }
      }

      hasData = false;
      // Same trim for columns, checking only the rows kept above.
      for (int c = sheetInfo.cols - 1; c > 0; c--)
      {
        cols = c + 1;
        for (int r = 0; r < rows; r++)
        {
          var cell = cells[r][c];
          if (!string.IsNullOrEmpty(cell.txt) || !string.IsNullOrEmpty(cell.css))
          {
            hasData = true;
            break;
          }
        }
        if (hasData)
        {
          if (cols < sheetInfo.cols) cols++;
          break;
        }
      }

      #endregion

      #region 计算每一行/列的最终高/宽度
      var rowHeights = new Dictionary<int, int>();
      var colWidths = new Dictionary<int, int>();

      for (int r = 0; r < rows; r++)
      {
        var rowHeight = sheetInfo.rowsHeight.Find(o => o.r == r);
        // Heights and widths are rounded up to whole pixels. Rows or columns without their own
        // size use the sheet default.
        rowHeights.Add(r, rowHeight == null ? (int)Math.Ceiling(sheetInfo.rowHeight) : (int)Math.Ceiling(rowHeight.height));
      }
      for (int c = 0; c < cols; c++)
      {
        var colWidth = sheetInfo.colsWidth.Find(o => o.c == c);
        colWidths.Add(c, colWidth == null ? (int)Math.Ceiling(sheetInfo.colWidth) : (int)Math.Ceiling(colWidth.width));
      }

      #endregion

      int width = colWidths.Values.Sum();
      int height = rowHeights.Values.Sum();
      var image = new Bitmap(width, height);

      // The bounds start inverted (left = width, right = 0) so the first updSize call sets them.
      // Every text call passes 0 as left and top, so the crop always starts at the sheet origin.
      int left = width;
      int right = 0;
      int top = height;
      int bottom = 0;
      Graphics g = Graphics.FromImage(image);
      g.FillRectangle(Brushes.White, 0, 0, width, height);
      var exceptIcludeId = -1;

      #region 计算实际数据的左上角/右下角坐标
      Action<int, int, int, int> updSize = (l, t, rt, b) =>
      {
        left = Math.Min(left, l);
        right = Math.Max(right, rt);
        top = Math.Min(top, t);
        bottom = Math.Max(bottom, b);
      };
      #endregion

      #region 绘制方法，在计算实际数据的左上角/右下角坐标会被使用
      Action<string, int, int, int, int, string, string, bool, bool> drawTxt = (txt, x, y, cellWidth, cellHeight, align, fontId, shrinkToFit, wrapText) =>
      {
        var length = g.MeasureString(txt, new Font((fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? "微软雅黑" : m_oXlBookData.cssFonts[fontId].fontName, (fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? 8 : m_oXlBookData.cssFonts[fontId].size)).Width;
        if (length > cellWidth)
        {//文字坐标
          if (wrapText)
          {
            // Estimated wrapped height equals the number of lines times one line height. For
            // example, text 250 wide in a 100-wide cell gives 3 lines.
            var txtHeight = (int)Math.Ceiling(length / cellWidth) * (g.MeasureString(Pubfunc.GetAlphaTest() + "中国", new Font((fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? "微软雅黑" : m_oXlBookData.cssFonts[fontId].fontName, (fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? 8 : m_oXlBookData.cssFonts[fontId].size)).Height);
            g.DrawString(txt, new Font((fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? "微软雅黑" : m_oXlBookData.cssFonts[fontId].fontName, (fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? 8 : m_oXlBookData.cssFonts[fontId].size), new SolidBrush(Color.Black), new RectangleF(x, y, cellWidth, cellHeight));
            updSize(0, 0, x + cellWidth, y + (int)Math.Ceiling(txtHeight));
          }
          else if (shrinkToFit)
          {
            var scale = 1f * (cellWidth - 10) / length;

          }
          else
          {
            g.DrawString(txt, new Font((fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? "微软雅黑" : m_oXlBookData.cssFonts[fontId].fontName, (fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? 8 : m_oXlBookData.cssFonts[fontId].size), new SolidBrush(Color.Black), new PointF(x, y));
            updSize(0, 0, x + (int)Math.Ceiling(length), height);
          }
        }
        else//文字坐标
        {
          //文字坐标
          if (string.IsNullOrEmpty(align))
          {
            g.DrawString(txt, new Font((fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? "微软雅黑" : m_oXlBookData.cssFonts[fontId].fontName, (fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? 8 : m_oXlBookData.cssFonts[fontId].size), new SolidBrush(Color.Black), new PointF(x, y));
            updSize(0, 0, x + (int)Math.Ceiling(length), height);
          }
          else if (align != "center")
          {//水平居中
            g.DrawString(txt, new Font((fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? "微软雅黑" : m_oXlBookData.cssFonts[fontId].fontName, (fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? 8 : m_oXlBookData.cssFonts[fontId].size), new SolidBrush(Color.Black), new PointF(x, y));
            updSize(0, 0, x + (int)Math.Ceiling(length), height);
            updSize(x + (cellWidth - (int)Math.Ceiling(length)) / 2, 0, x + (cellWidth + (int)Math.Ceiling(length)) / 2, 0);
          }
          else
          {//水平左对齐
            g.DrawString(txt, new Font((fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? "微软雅黑" : m_oXlBookData.cssFonts[fontId].fontName, (fontId == null || !m_oXlBookData.cssFonts.ContainsKey(fontId)) ? 8 : m_oXlBookData.cssFonts[fontId].size), new SolidBrush(Color.Black), new PointF(x, y));
            updSize(0, 0, x + (int)Math.Ceiling(length), height);
            updSize(x + cellWidth - (int)Math.Ceiling(length), 0, x + cellWidth, 0);
          }
        }
      };
      Action<string, int, int, int, int> drawLine = (color, x, y, w, h) =>
      {
        // Colours come from "COLOR_" entries as "#RRGGBB", read in two-digit hex pairs. An unknown
        // colour fills white.
        var brush = m_oXlBookData.cssLst.ContainsKey("COLOR_" + color) ? new Pen(Color.FromArgb(Convert.ToInt32(m_oXlBookData.cssLst["COLOR_" + color].color.Substring(1, 2), 16), Convert.ToInt32(m_oXlBookData.cssLst["COLOR_" + color].color.Substring(3, 2), 16), Convert.ToInt32(m_oXlBookData.cssLst["COLOR_" + color].color.Substring(5, 2), 16))) : Pens.White;
        g.FillRectangle(brush.Brush, x, y, w, h);
      };
      Action<string, int, int, int, int> drawBorders = (color, x1, y1, x2, y2) =>
      {
        if (string.IsNullOrEmpty(color)) return;
        var border = m_oXlBookData.cssLst.ContainsKey("COLOR_" + color) ? new Pen(Color.FromArgb(Convert.ToInt32(m_oXlBookData.cssLst["COLOR_" + color].color.Substring(1, 2), 16), Convert.ToInt32(m_oXlBookData.cssLst["COLOR_" + color].color.Substring(3, 2), 16), Convert.ToInt32(m_oXlBookData.cssLst["COLOR_" + color].color.Substring(5, 2), 16)), 1) : new Pen(Color.White);
        g.DrawLine(border, x1, y1, x2, y2);
      };

      // Returns the drawn size of a cell including its merge span. A zero size makes the caller
      // skip the cell. A merge value of -5 marks a cell covered by another cell's merge, and spans
      // are clipped at the trimmed row and column counts.
      Func<Models.cell, int, int, Size> jointCellSize = (cell, r, c) =>
      {
        var result = new Size(0, 0);
        if (!string.IsNullOrWhiteSpace(cell.mergedR))
        {
          var mergedR = int.Parse(cell.mergedR);
          if (mergedR == -5 || r + mergedR < exceptIcludeId || r >= rows) return result;
          if (mergedR == 0)
          {
            result.Height = rowHeights[r];
          }
          else
          {
            var h = mergedR + 1;
            for (int i = 0; i < h; i++)
            {
              if (r + i < exceptIcludeId) continue;
              if (r + i >= rows) break;
              result.Height += rowHeights[r + i];
            }
          }
        }
        else
        {
          if (r < exceptIcludeId || r >= rows) return result;
          result.Height = rowHeights[r];
        }
        //横向合并单元格
        if (!string.IsNullOrWhiteSpace(cell.mergedC))
        {
          var mergedC = int.Parse(cell.mergedC);
          if (mergedC == -5 || c + mergedC >= cols) return result;
          if (mergedC == 0)
          {
            result.Width = colWidths[c];
          }
          else
          {
            var w = mergedC + 1;
            for (int i = 0; i < w; i++)
            {
              if (c + i >= cols) break;
              result.Width += colWidths[c + i];
            }
          }
        }
        else
        {
          result.Width = colWidths[c];
        }
        return result;
      };
      #endregion

      int useHeight = 0;
      for (int r = 0; r < rows; r++)
      {
        // Offsets add up the sizes of the rows and columns before the current cell. Merged spans
        // do not advance them, because covered cells are still visited and skipped.
        if (r != 0) useHeight += rowHeights[r - 1];
        int useWidth = 0;
        for (int c = 0; c < cols; c++)
        {
          if (c != 0) useWidth += colWidths[c - 1];
          var cell = cells[r][c];
          if (cell.s == "-5") continue;
          var size = jointCellSize(cell, r, c);
          if (size.Height == 0 || size.Width == 0) continue;
          var txt = cell.txt;
          var css = cell.css;
          var align = "";
          var fontFamilyId = "";
          var shrinkToFit = false;
          var wrapText = false;

          if (!string.IsNullOrEmpty(css) && m_oXlBookData.cssLst.ContainsKey(css))
          {
            var pCss = m_oXlBookData.cssLst[css];
            if (!string.IsNullOrEmpty(pCss.color))
            {
              drawLine(pCss.color, useWidth, useHeight, size.Width, size.Height);
            }

            if (!string.IsNullOrEmpty(pCss.border))
            {
              var border = pCss.border.Split(' ');
              // Border tokens are ordered top, bottom, left, right, then optionally the two
              // diagonals. Any other count draws no border.
              if (border.Length == 4 || border.Length == 6)
              {
                drawBorders(border[0], useWidth, useHeight, useWidth + size.Width, useHeight); //上边线
                drawBorders(border[1], useWidth, useHeight + size.Height, useWidth + size.Width, useHeight + size.Height); //下边线
                drawBorders(border[2], useWidth, useHeight, useWidth, useHeight + size.Height); //左边线
                drawBorders(border[3], useWidth + size.Width, useHeight, useWidth + size.Width, useHeight + size.Height); //右边线
                if (border.Length == 6)
                {
                  drawBorders(border[4], useWidth, useHeight, useWidth + size.Width, useHeight + size.Height); //左上右下
                  drawBorders(border[5], useWidth, useHeight + size.Height, useWidth + size.Width, useHeight); //左下右上
                }
              }
            }
            if (!string.IsNullOrEmpty(txt))
            {
              align = pCss.align;
              fontFamilyId = pCss.fontid;
              shrinkToFit = pCss.shrinkToFit == 1;
              wrapText = pCss.wrapText == 1;
            }
          }

          if (!string.IsNullOrEmpty(txt))
          {
            // Text is inset 3 pixels on each side of the cell, which is why 6 is taken off the
            // width.
            drawTxt(txt, useWidth + 3, useHeight, size.Width - 6, size.Height, align, fontFamilyId, shrinkToFit, wrapText);
          }
        }
      }

      g.Flush();
      g.Dispose();

      if (right < left || bottom < top)
      {
        left = 0; right = width - 1; top = 0; bottom = height - 1;
      }
      width = right - left + 1;
      height = bottom - top + 1;
      // Adds 20 pixels of white on every side of the cropped area.
      var target = new Bitmap(width + 40, height + 40);
      g = Graphics.FromImage(target);
      g.FillRectangle(Brushes.White, 0, 0, target.Width, target.Height);
      g.DrawImage(image, new Rectangle(20, 20, width, height), left, top, width, height, GraphicsUnit.Pixel);
      g.Flush();
      g.Dispose();
      image.Dispose();
      return target;
    }
#endif

#if false // copy: the built one stands in 011_ESWeb10
    /// <summary>
    /// Loads a template into this object as a read-only book under a new random kk so that it can
    /// be previewed. It returns false when the template css is empty or "a", or is not valid XML.
    /// </summary>
    public bool NewBookForPreview(string rtId)
    {
      #region 1、初始化

      string kk = Pubfunc.GetRndName();
      this.thisBook = new CaseBookInfo()
      {
        RtId = rtId,
        IsReadOnly = true,
        kk = kk
      };
      ESRtTableRepo repo = new ESRtTableRepo();
      repo.Connect(m_conn, "", "");
      //获得该工作簿的所有表对象
      this.m_oESTabs = repo.GetAll(rtId, true, false, false, false);
      m_oXlBookData = new Models.XlBookData()
      {
        kk = kk,
        cells = new List<List<List<Models.cell>>>(),
        sheets = new List<Models.sheet>(),
        cssLst = new Dictionary<string, Models.cssXl>(),
        cssFonts = new Dictionary<string, Models.cssfont>(),
        cssBorders = new Dictionary<string, Models.cssborder>()
      };

      Dictionary<int, string> Merge = new Dictionary<int, string>();
      cTmp TmpInfo = new cTmp();
      cTmpRepo TmpRepo = new cTmpRepo();
      TmpRepo.Connect(m_conn, "", "");
      string TpCss = TmpRepo.GetCss(thisBook.RtId, false);
      if (string.IsNullOrEmpty(TpCss))
      {
        m_err.SetError(-1, mRm.GetString("R84216"), "", CESEnum_ErrType.emErrModal);
        return false;
      }
      if (TpCss == "a")
      {
        m_err.SetError(-1, mRm.GetString("R84217"), "", CESEnum_ErrType.emErrModal);
        return false;
      }

      XmlDocument xmlDoc = new XmlDocument();
      try
      {
        xmlDoc.LoadXml(TpCss);
      }
      catch (Exception e)
      {
        m_err.SetError(-1, mRm.GetString("R84218") + e.Message, "", CESEnum_ErrType.emErrModal);
        return false;
      }
      XmlElement webContentRoot = xmlDoc.DocumentElement;
      //WEB模板根节点
      moTpRoot = xmlDoc.CreateElement("tp");
      // The template root is put under a new "tp" element, and the generated table XML is added
      // beside it as its sibling below.
      moTpRoot.AppendChild(webContentRoot);
      moWebContentRoot = webContentRoot;
      moCsRoot = (XmlElement)webContentRoot.SelectSingleNode("cs");
      moBkRoot = (XmlElement)webContentRoot.SelectSingleNode("bk");
      moCssRoot = (XmlElement)webContentRoot.SelectSingleNode("css");
      moOptions = (XmlElement)webContentRoot.SelectSingleNode("options");
      moChartsRoot = (XmlElement)webContentRoot.SelectSingleNode("charts");
      moStsRoot = (XmlElement)webContentRoot.SelectSingleNode("sts");

      moFormat = new ESFormat(moStsRoot);

      var tsStr = m_oESTabs.GenerateXML(WithBlankRow: true,
          FilterCls: "",
          LocalScriptPath: "",
          dictRttIdAndAttachment: new Dictionary<string, string>());

      xmlDoc.LoadXml(tsStr);
      XmlElement takeOnRoot = xmlDoc.DocumentElement;
      moTpRoot.AppendChild(takeOnRoot);
      moTsNode = takeOnRoot;

      bool needRePutCellContents = false;
      m_oWebContentHelper.LoadWebContent2DB(ref moTpRoot, thisBook.kk, ref needRePutCellContents);

      var ifstsr = m_oWebContentHelper.GetIfsts(thisBook.kk);
      try
      {
        moIfFormat = new ESFormat(ifstsr);
      }
      finally
      {
        if (ifstsr != null)
          ifstsr.Dispose();
      }

      m_hAllFormula = m_oWebContentHelper.GetAllFormula(thisBook.kk);

      MakeSheetInfo();

      moCalculator = new ESCalculator(ref moTpRoot, ref m_oXlBookData.cells, Format: ref moFormat, IfFormat: ref moIfFormat, Sheets: m_oXlBookData.sheets, pr: m_oPushResult, hAllFormula: m_hAllFormula, 是否事件录入员:m_conn.loginInfo.loginType == CESEnum_LoginType.emLoginEventRecorder || m_conn.loginInfo.loginType == CESEnum_LoginType.emLoginEventRecorderAndChecker || m_conn.loginInfo.loginType == CESEnum_LoginType.emLoginProvider);

      MakeCssInfo(Merge);

      // 初始化规则查询缓存表
      this.m_oRuleQrys = new cRuleQrys();

      #endregion

      //根据WEB模板节点构建页面元素对象
      XmlElement pXERoot_ByCalcUnit = null;
      ProcView_(ref pXERoot_ByCalcUnit, false, "");
      moTpRoot_old = moTpRoot;

      thisBook.TpXml = TpXml;
      thisBook.TpXml_old = TpXml_old;
      thisBook.StsXmlToJson = Newtonsoft.Json.JsonConvert.SerializeXmlNode(moStsRoot).Replace("\"@", "\"");

      m_oTabs = new XlTables();
      for (int i = 0; i < this.m_oESTabs.Count; i++)
      {
        ESRtTable pESTab = this.m_oESTabs[i];
        if (pESTab.Style != CESEnum_TabStyle.emTabStyle2Ds)
        {
          var oTab = new XlTable();
          initTables_1Tab_(ref oTab, ref pESTab, "", -1, "");
          m_oTabs.Add(oTab);
        }
        else
        {
          // Cross tables become three XlTable parts, built in the order 1, 2, 0.
          string crossParts = "1,2,0";
          string[] parts = crossParts.Split(',');
          for (int v = 0; v < parts.Length; v++)
          {
            var oTab = new XlTable();
            initTables_1Tab_(ref oTab, ref pESTab, "", Convert.ToInt32(parts[v]), "");
            m_oTabs.Add(oTab);
          }
        }
      }
      AdjustXlDtRngFromXml();
      this.moCalculator.SetXlTables(this.m_oTabs);
      this.MakeArrv(Merge);
      return true;

    }
#endif
#if false // copy: the built one stands in 011_ESWeb10
    /// <summary>
    /// 工作簿页面生成完成就合并单元格
    /// </summary>
    internal void mergeAll()
    {
      // Applies merges for visible fields marked IsMerge. When a dependency field is set, its
      // range is passed in and the merge is closed against it.
      foreach (XlTable tab in this.Tabs.Tables)
      {
        foreach (XlField tabField in tab.Flds)
        {
          if (!tabField.isHidden)
          {
            if (!tabField.IsMerge)
            {
              continue;
            }

            //执行合并单元格处理
            XlRng rngWidthOrHeight = null;
            XlField depFld = null;
            bool closeMerge = false;
            if (tabField != null && tabField.IsMerge)
            {
              int depFldId = tabField.MergeDependFld;
              if (depFldId != 0)
              {
                depFld = tab.Fld("F" + depFldId);
              }
              if (depFld != null)
              {
                closeMerge = true;
                rngWidthOrHeight = this.GetXlRngOnFld_(ref depFld, tab.Style, 0, 1, 0, 1);
              }

              xl_setMerge(tabField.Rng, tab.Style, closeMerge, rngWidthOrHeight);
            }
          }
        }
      }
    }
#endif

#if false // copy: the built one stands in 011_ESWeb10
    private string GetPicOrLinkFile(string no, CESEnum_PicOrLink type)
    {

      // A file in the work directory whose name starts with no is reused before fetching it again.
      // For links, the text up to the first "_" is dropped from the name.
      var file = Directory.GetFiles(m_conn.loginInfo.workDir).Where(t => Path.GetFileName(t).StartsWith(no)).FirstOrDefault();

      if (string.IsNullOrEmpty(file))
      {
        var mcm = new cESM();
        mcm.Connect(m_conn, "", "");
        file = mcm.picToLocal(no, (int)type);
        if (string.IsNullOrEmpty(file))
        {
          return "";
        }
      }
      var fileName = Path.GetFileName(file);
      if (type == CESEnum_PicOrLink.emLinkFile)
      {
        fileName = fileName.Substring(fileName.IndexOf("_") + 1);
      }

      // The copy gets a tick-count prefix so repeated fetches of one file get distinct names.
      // File.Copy throws if the target already exists.
      string path = m_conn.loginInfo.workDir + Path.DirectorySeparatorChar + DateTime.Now.Ticks + "_" + fileName;
      File.Copy(file, path);
      return path;
    }
#endif

#if false // copy: the built one stands in 011_ESWeb10
    /// <summary>
    /// Stores a picture or link attachment row for cell (sh, r, c) of field fldId. Links go to
    /// case_link and also get display and fileName; everything else goes to case_pic.
    /// </summary>
    private void CopyFile(CESEnum_PicOrLink type, string path, string kk, string name, int fldId, int sh, int r, int c, string disp = "")
    {
      var parm = new CLDBCommon.cESParams();
      parm.SetText(0, "kk", kk);
      parm.SetText(1, "no", "");
      parm.SetInt(2, "state", 1);//版本控制标识先暂传1,后期优化
      parm.SetText(3, "name", name);
      parm.SetText(4, "type", Path.GetExtension(path));
      parm.SetText(5, "path", path);
      parm.SetInt(6, "rtfId", fldId);
      parm.SetInt(7, "sh", sh);
      parm.SetInt(8, "r", r);
      parm.SetInt(9, "c", c);
      if (type == CESEnum_PicOrLink.emPic)
      {
        m_oLocalDba.InsertTable("case_pic", parm);
      }
      else
      {
        parm.SetText(10, "display", disp);
        parm.SetText(11, "fileName", Path.GetFileName(path));
        m_oLocalDba.InsertTable("case_link", parm);
      }
    }
#endif
#if false // copy: the built one stands in 011_ESWeb10
    /// <summary>
    /// 当单元格为被合并单元格时获取合并的主单元格
    /// </summary>
    /// <param name="cell">被合并单元格</param>
    private Models.cell GetMergeCell(Models.cell cell, List<List<Models.cell>> tab, int r, int c)
    {
      // r and c are 1-based, and the merge offsets are taken away from them. For example r = 5, c
      // = 3, mergedR = 2, mergedC = 1 reads tab[2][1]. Empty offsets count as 0.
      int cr = string.IsNullOrEmpty(cell.mergedR) ? 0 : int.Parse(cell.mergedR);
      int cc = string.IsNullOrEmpty(cell.mergedC) ? 0 : int.Parse(cell.mergedC);
      var _cell = tab[r - 1 - cr][c - 1 - cc];
      return _cell;
    }
#endif

  }
}
