/*
 * Writes the tables of a DataSet, or a single DataTable, to an Excel file through NPOI. Each
 * public Export first builds a new workbook chosen by file extension, then adds one sheet per
 * table, then saves. The private Export writes a header row of column names, then one row per data
 * row, and sizes the columns to fit. Table names become sheet names; a table whose name already
 * exists as a sheet is skipped.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using NPOI.HSSF.UserModel;
using NPOI.HSSF.Util;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using NPOI;
namespace CLESCore
{
    public class ExcelOperator
    {
        /// <summary>
        /// Set by LoadExcelType at the start of every public Export, so nothing carries over from
        /// one export to the next.
        /// </summary>
        private IWorkbook _workBook;
        public ExcelOperator()
        {

        }
        public void Export(DataSet ds, string filePath)
        {
            try
            {
                LoadExcelType(Path.GetExtension(filePath));//根据路径通过后缀名判断抛出什么类型文件
                for (int i = 0; i < ds.Tables.Count; i++)
                {
                    Export(ds.Tables[i]);
                }
                SaveFile(filePath);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// 导出单张到Excel
        /// </summary>
        /// <param name="dt">dt数据集</param>
        /// <param name="filePath">文件路径</param>
        public void Export(DataTable dt, string filePath)
        {
            try
            {
                LoadExcelType(Path.GetExtension(filePath));
                Export(dt);
                SaveFile(filePath);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// 导出单张expand
        /// </summary>
        /// <param name="dt"></param>
        private void Export(DataTable dt)
        {
            ISheet sheet = _workBook.GetSheet(dt.TableName);
            // A second table with the same name adds no sheet and no rows.
            if (sheet != null) return;
            sheet = CreateSheet(dt.TableName);
            int iCols = dt.Columns.Count;
            int iRows = dt.Rows.Count;
            //生成 表头
            IRow row = sheet.CreateRow(0);
            for (int i = 0; i < iCols; i++)
            {
                ICell cell = row.CreateCell(i);
                cell.SetCellValue(dt.Columns[i].ColumnName);
            }
            //数据内容转换
            ICellStyle cs = null;
            for (int i = 0; i < iRows; i++)
            {
                row = sheet.CreateRow(i + 1);
                for (int j = 0; j < iCols; j++)
                {
                    ICell cell = row.CreateCell(j);
                    // DBNull values leave the created cell empty.
                    if (dt.Rows[i][j] != System.DBNull.Value)
                    {
                        // Only strings and DateTime are handled separately; numbers, booleans and
                        // other types are written as their ToString text, so Excel sees them as
                        // text.
                        switch (dt.Columns[j].DataType.ToString())
                        {
                            case "System.String":
                                cell.SetCellValue(dt.Rows[i][j].ToString());
                                break;
                            case "System.DateTime":
                                // One date style is created per sheet and shared by all its date
                                // cells, as HSSF limits a workbook to about 4000 styles.
                                if (cs == null)
                                {
                                    cs = _workBook.CreateCellStyle();
                                    IDataFormat format = _workBook.CreateDataFormat();
                                    // In Excel format codes, "mm" placed between "yyyy" and "dd"
                                    // means month.
                                    cs.DataFormat = format.GetFormat("yyyy/mm/dd");
                                }
                                cell.SetCellValue(Convert.ToDateTime(dt.Rows[i][j]));
                                cell.CellStyle = cs;
                                break;
                            default:
                                cell.SetCellValue(dt.Rows[i][j].ToString());
                                break;

                        }
                    }

                }
            }
            for (int i = 0; i < iCols; i++)
            {
                // Runs after all rows are written, so each width fits the longest content in its
                // column.
                sheet.AutoSizeColumn(i);
            }
        }
        /// <summary>
        /// 创建表单
        /// </summary>
        /// <param name="sheetName"></param>
        /// <returns></returns>
        private ISheet CreateSheet(string sheetName)
        {
            ISheet sheet = _workBook.CreateSheet(sheetName);
            return sheet;
        }
        /// <summary>
        /// 加载Excel类型
        /// </summary>
        /// <param name="excelType"></param>
        private void LoadExcelType(string excelType)
        {
            // The comparison is exact, so only the lowercase ".xlsx" selects XSSF; every other
            // extension, including ".XLSX", gets the older HSSF format.
            if (excelType == ".xlsx")
            {
                _workBook = new XSSFWorkbook();
            }
            else
            {
                _workBook = new HSSFWorkbook();
            }
        }

        private bool SaveFile(string filePath)
        {
            try
            {
                // The workbook is serialized fully in memory before the file is opened.
                // FileMode.Create overwrites an existing file, and FileShare.None blocks other
                // access while writing.
                MemoryStream ms = new MemoryStream();
                _workBook.Write(ms);
                byte[] buffer = ms.ToArray();
                using (FileStream fs = new FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.None))
                {
                    fs.Write(buffer, 0, buffer.Length);
                    fs.Flush();
                }
                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

    }
}
