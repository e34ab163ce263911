/*
 * Turns a delimited string into a small table of rows and cells that carry row and column spans,
 * then flattens that table into a DataTable grid. String2HtmlTable builds the table and
 * HtmlTable2DataTable places each cell's text at the top-left of the area it spans, writing
 * nullFlag into every other position that span covers. HtmlTable, HtmlTableRow and HtmlTableCell
 * are the classes declared below, not the imported System.Web types, because names declared in the
 * enclosing namespace take precedence over using directives.
 */
using System.Collections.Generic;
using System.Data;
using System.Web.UI.HtmlControls;

namespace MiviBex.Common
{
    public static class HtmlTableHelper
    {
        /// <summary>
        /// 行分隔符
        /// </summary>
        public static readonly string rowSeparater = "|||||";
        /// <summary>
        /// 列分隔符
        /// </summary>
        public static readonly string columnSeparater = "#####";
        /// <summary>
        /// 每列的信息分隔符
        /// </summary>
        public static readonly string valueSeparater = "$$$$$";

        /// <summary>
        /// Marks grid positions that a spanned cell covers but does not start in; the placement
        /// scan in HtmlTable2DataTable skips positions that begin with it.
        /// </summary>
        public static readonly string nullFlag = "HtmlTableUtil_NULL_FLAG";

        /// <summary>
        /// Expects rows joined by rowSeparater, cells by columnSeparater, and each cell written as
        /// text, row span and column span joined by valueSeparater. For example,
        /// "A$$$$$1$$$$$2#####B$$$$$1$$$$$1" gives one row in which A spans two columns and B spans
        /// one.
        /// </summary>
        public static HtmlTable String2HtmlTable(this string data)
        {
            HtmlTable table = new HtmlTable();

            string[] rowCollection = data.Split(new string[] { rowSeparater }, System.StringSplitOptions.RemoveEmptyEntries);
            foreach (string rowStr in rowCollection)
            {
                HtmlTableRow row = new HtmlTableRow();
                string[] cellCollection = rowStr.Split(new string[] { columnSeparater }, System.StringSplitOptions.RemoveEmptyEntries);
                foreach (string cellStr in cellCollection)
                {
                    HtmlTableCell cell = new HtmlTableCell();
                    // Empty rows and cells are dropped above, but here empty parts are kept so an
                    // empty text still sits at index 0; a cell with fewer than three parts throws
                    // at the span lookups.
                    string[] infoCollection = cellStr.Split(new string[] { valueSeparater }, System.StringSplitOptions.None);
                    string content = infoCollection[0];
                    int row_span = ConvertHelper.ToInt32(infoCollection[1]);
                    int col_span = ConvertHelper.ToInt32(infoCollection[2]);
                    cell.InnerText = content;
                    cell.RowSpan = row_span;
                    cell.ColSpan = col_span;
                    row.Cells.Add(cell);
                }
                table.Rows.Add(row);
            }
            return table;
        }

        /// <summary>
        /// The column count is the sum of the first row's column spans, so the first row has to
        /// cover the full width; the row count is taken directly from the source rows.
        /// </summary>
        public static DataTable HtmlTable2DataTable(this HtmlTable htmlTable)
        {
            DataTable table = new DataTable();

            int cols = 0;
            if (htmlTable.Rows.Count > 0)
            {
                foreach (HtmlTableCell cell in htmlTable.Rows[0].Cells)
                {
                    cols += cell.ColSpan;
                }
            }

            int rows = htmlTable.Rows.Count;

            //构造表头
            for (int i = 0; i < cols; i++)
            {
                table.Columns.Add();
            }
            //构造DataTable
            for (int i = 0; i < rows; i++)
            {
                DataRow datarow = table.NewRow();
                for (int j = 0; j < cols; j++)
                {
                    datarow[j] = null;
                }
                table.Rows.Add(datarow);
            }


            for (int i = 0; i < htmlTable.Rows.Count; i++)
            {
                HtmlTableRow row = htmlTable.Rows[i];

                // temp_step accumulates across the whole row, so once a cell is pushed right,
                // every later cell in that row keeps the shift.
                int temp_step = 0;
                for (int j = 0; j < row.Cells.Count; j++)
                {
                    HtmlTableCell cell = row.Cells[j];

                    // Walks right from the cell's natural column past positions that an earlier
                    // span already claimed. For example, if A in row 0 has RowSpan 2, then for row
                    // 1's first cell position 0 holds nullFlag, temp_step becomes 1, and the cell
                    // lands in column 1.
                    for (int k = j + temp_step; k < cols; k++)
                    {
                        string content = table.Rows[i][k].ToString();
                        if (content == null || content.IndexOf(nullFlag) != 0)
                        {
                            break;
                        }
                        else
                        {
                            temp_step++;
                        }
                    }

                    table.Rows[i][j + temp_step] = cell.InnerText;

                    // Cells with span 1 on both axes claim nothing beyond their own position.
                    if (cell.RowSpan > 1 || cell.ColSpan > 1)
                    {
                        for (int y = 0; y < cell.RowSpan; y++)
                        {
                            for (int z = 0; z < cell.ColSpan; z++)
                            {
                                if (y == 0 && z == 0)
                                {
                                    continue;
                                }
                                int row_i = i + y;
                                int col_i = j + temp_step + z;
                                // Every covered position except the top-left one gets the marker,
                                // so the scan for later rows and cells steps over it.
                                table.Rows[row_i][col_i] = nullFlag;
                            }
                        }

                    }
                }
            }

            return table;
        }
    }
    public class HtmlTable
    {
        private List<HtmlTableRow> rows;
        /// <summary>
        /// Created on first access, so Rows is never null.
        /// </summary>
        public List<HtmlTableRow> Rows
        {
            get
            {
                if (rows == null)
                {
                    rows = new List<HtmlTableRow>();
                }
                return rows;
            }
        }
    }

    public class HtmlTableRow
    {
        private List<HtmlTableCell> cells;
        public List<HtmlTableCell> Cells
        {
            get
            {
                if (cells == null)
                {
                    cells = new List<HtmlTableCell>();
                }
                return cells;
            }
        }
    }

    public class HtmlTableCell
    {
        public int ColSpan { get; set; }

        /// <summary>
        /// InnerText and RowSpan can only be set from inside this assembly, while ColSpan is
        /// settable from anywhere.
        /// </summary>
        public string InnerText { get; internal set; }

        public int RowSpan { get; internal set; }
    }
}
