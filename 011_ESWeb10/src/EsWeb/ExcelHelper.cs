/*
 * Converts between DataTable contents and Excel workbooks using NPOI. The write path builds an
 * XSSF workbook in memory from one table, puts the column names in the first row and stores every
 * value as text, then saves it to a file. The read path opens a workbook from a file or a stream
 * and turns the first sheet, or every sheet, into a DataTable whose column names come from the
 * sheet's first row. The file-path reader retries with the other format value when the stream
 * reader returns null, and it returns an empty DataSet rather than null.
 */
using System;
using ESCalCln10;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using System.Data;
using System.IO;
using System.Linq;

namespace EsWeb
{
    public class ExcelHelper
    {
        /// <summary>
        /// Builds one sheet named from the table name after FilterInvalidChar. Row 0 holds the
        /// column names and each DataRow follows from row 1, so table row n lands in sheet row n +
        /// 1.
        /// </summary>
        private static XSSFWorkbook GetXSSFWorkbook(DataTable dt, byte[] picArr)
        {
            XSSFWorkbook hssfworkbook = null;
            ISheet sheet = null;
            XSSFRow dataRow = null;
            try
            {
                hssfworkbook = new XSSFWorkbook();
                sheet = hssfworkbook.CreateSheet(dt.TableName.FilterInvalidChar());
                dataRow = (XSSFRow)sheet.CreateRow(0);

                //列名
                foreach (DataColumn column in dt.Columns)
                {
                    // Each cell goes at the column's Ordinal, so sheet columns keep the table's
                    // column order.
                    dataRow.CreateCell(column.Ordinal).SetCellValue(column.ColumnName);
                }

                int rowIndex = 1;

                foreach (DataRow row in dt.Rows)
                {
                    dataRow = (XSSFRow)sheet.CreateRow(rowIndex);

                    foreach (DataColumn column in dt.Columns)
                    {
                        // Every value is written as a string cell, so numbers and dates are stored
                        // as text; a DBNull value gives an empty string.
                        dataRow.CreateCell(column.Ordinal).SetCellValue(row[column].ToString());
                        
                    }
                    rowIndex++;
                }

                // Column widths are sized only after all rows exist, so they fit the longest value
                // in each column.
                for (int i = 0; i <= dt.Columns.Count; i++)
                {
                    sheet.AutoSizeColumn(i);
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                sheet = null;
                dataRow = null;
            }
            return hssfworkbook;
        }



        public static bool WriteExcel(DataTable dt, string file, byte[] picArr)
        {
            XSSFWorkbook hssfworkbook = GetXSSFWorkbook(dt, picArr);

            // File.Create replaces any existing file, and WriteThrough makes the writes go through
            // to the disk.
            using (var fs = File.Create(file, 10000, FileOptions.WriteThrough))
            {
                hssfworkbook.Write(fs);
            }
            hssfworkbook = null;

            // The method returns true unless a step before this throws, and any such exception
            // reaches the caller.
            return true;
        }

        /// <summary> 
        /// 将excel中的数据导入到DataSet中 （兼容08或者07） 
        /// </summary> 
        /// <param name="path">excel文件路径</param> 
        /// <param name="allSheets">是否导入所有sheet</param>
        /// <param name="fmt"></param>
        /// <returns>返回的DataSet</returns> 
        public static DataSet ReadExcel(string path, bool allSheets = false, CESEnum_fileFormat fmt = CESEnum_fileFormat.xls)
        {
            // Each attempt opens its own stream and closes it once the read is done.
            FileStream fileStream = new FileStream(path, FileMode.Open, FileAccess.Read);
            // The allSheets argument is passed on to the stream overload.
            DataSet ds = ReadExcel(fileStream, allSheets, fmt);
            fileStream.Dispose();
            // A null result means WorkbookFactory could not open the stream, so the file is opened
            // again for a second attempt.
            if (ds == null)
            {
                fileStream = new FileStream(path, FileMode.Open, FileAccess.Read);
                // The format value is flipped: xlsx becomes xls, and any other value becomes xlsx.
                // With the default xls, the retry passes xlsx.
                fmt = fmt == CESEnum_fileFormat.xlsx ? CESEnum_fileFormat.xls : CESEnum_fileFormat.xlsx;
                ds = ReadExcel(fileStream, allSheets, fmt);
                fileStream.Dispose();
                // If both attempts fail, the caller gets an empty DataSet with no tables.
                if (ds == null)
                    return new DataSet();
            }
            return ds;
        }
        /// <summary>
        /// 导入excel 
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="allSheets">是否导入所有sheet</param>
        /// <param name="fmt"></param>
        /// <returns></returns>
        public static DataSet ReadExcel(Stream stream, bool allSheets = false, CESEnum_fileFormat fmt = CESEnum_fileFormat.xlsx)
        {
            DataSet ds = new DataSet();
            IWorkbook workbook;
            try
            {
                try
                {
                    // WorkbookFactory reads the stream's content to choose between the xls and
                    // xlsx readers.
                    workbook = WorkbookFactory.Create(stream);
                }
                catch
                {
                    // This is the only null return. Errors after the workbook opens are handled by
                    // the outer catch instead.
                    return null;
                }

                // Without allSheets only sheet 0 is read. With it, every sheet is read in index
                // order.
                for (int i = 0; i < (allSheets == true ? workbook.NumberOfSheets : 1); i++)
                {
                    ISheet sheet = workbook.GetSheetAt(i);  //读取当前表数据 
                    // A sheet with no rows is skipped, so it adds no table to the DataSet.
                    if (sheet.PhysicalNumberOfRows == 0)
                        continue;
                    IRow row = sheet.GetRow(0);  //读取当前行数据 
                    DataTable dt = new DataTable(sheet.SheetName);

                    foreach (ICell cell in row.Cells)
                    {
                        // The header cell is read as text whatever its type, so a numeric header
                        // becomes its displayed value.
                        if (string.IsNullOrEmpty(cell.ToString()))
                        {
                            //excel可能存在中间列 列头为空冲突导致列重复列名重复问题 故直接break
                            break;
                        }
                        else
                        {
                            // A header text that repeats makes Columns.Add throw. The outer catch
                            // swallows that, so the DataSet keeps only the tables that were added
                            // before it.
                            dt.Columns.Add(cell.ToString());
                        }
                    }
                    // A missing row ends the sheet, as a fully empty row does below.
                    for (int j = 1; j < sheet.PhysicalNumberOfRows; j++)
                    {
                        IRow objRow = sheet.GetRow(j);
                        if (objRow == null)
                            break;
                        // There is one slot per header column, and cells beyond the header width
                        // are ignored. A slot stays null when its cell is missing.
                        string[] str = new string[dt.Columns.Count];
                        for (var k = 0; k < dt.Columns.Count; k++)
                        {
                            ICell objCell = objRow.GetCell(k);
                            if (objCell != null)
                            {
                                if (objCell.CellType == CellType.Numeric)
                                {
                                    // A numeric cell gives its raw double as text, for example 3.0
                                    // gives "3". A date-formatted cell gives its serial number.
                                    str[k] = objCell.NumericCellValue.ToString();
                                    continue;
                                }
                                if (objCell.CellType == CellType.String)
                                {
                                    str[k] = objCell.StringCellValue;
                                    continue;
                                }
                                if (objCell.CellType == CellType.Boolean)
                                {
                                    str[k] = objCell.BooleanCellValue.ToString();
                                    continue;
                                }
                                // Formula, blank and error cells all become empty strings.
                                str[k] = string.Empty;
                            }
                        }
                        // A row whose slots are all null or empty ends the sheet, and no later
                        // rows are read.
                        if (!str.Any(t => !string.IsNullOrEmpty(t)))
                        {
                            break;
                        }
                        // The string array fills the row's columns in order.
                        dt.Rows.Add(str);
                    }
                    ds.Tables.Add(dt);
                }
                workbook.Close();
            }
            catch
            {
            }
            // After an exception that the catch swallowed, the DataSet may hold fewer tables than
            // the workbook has sheets.
            return ds;
        }
    }
}
