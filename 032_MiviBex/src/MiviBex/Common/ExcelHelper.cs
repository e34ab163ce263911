/*
 * Builds an in-memory .xls workbook with NPOI from a DataSet and writes it to a file. WriteExcel
 * calls GetHSSFWorkbook, which may first put a JPEG on a leading "dashboard" sheet. It then writes
 * one sheet per DataTable, with a header row of column names and every field as text. The finished
 * workbook is then streamed to disk.
 */
using System;
using System.Linq;
using System.Data;
using System.IO;
using NPOI.HSSF.Extractor;
using NPOI.HSSF.UserModel;
using NPOI.HPSF;
using NPOI.SS.UserModel;
using NPOI.POIFS.FileSystem;

namespace MiviBex.Common
{
    /// <summary> 
    /// npoi
    /// </summary> 
    public class ExcelHelper
    {
        private static HSSFWorkbook GetHSSFWorkbook(DataSet ds, byte[] picArr)
        {
            HSSFWorkbook book = null;
            ISheet sheet = null;
            HSSFRow headerRow = null;
            try
            {
                book = new HSSFWorkbook();


                if (picArr != null)
                {
                    // AddPicture stores the bytes in the workbook as JPEG and returns an index,
                    // which the picture shape created below uses.
                    int pictureIdx = book.AddPicture(picArr, NPOI.SS.UserModel.PictureType.JPEG);
                    sheet = book.CreateSheet("dashboard");

                    //Create the drawing patriarch.  This is the top level container for all shapes. 
                    IDrawing patriarch = sheet.CreateDrawingPatriarch();

                    //add a picture shape
                    IClientAnchor anchor = patriarch.CreateAnchor(0, 0, 0, 0, 2, 2, ds.Tables.Count == 1 ? 12 : 20, ds.Tables.Count == 1 ? 24 : 60);

                    // The anchor above runs from column 2, row 2 to column 12, row 24 when the
                    // DataSet holds one table, and to column 20, row 60 otherwise.
                    patriarch.CreatePicture(anchor, pictureIdx);
                }

                foreach (DataTable table in ds.Tables)
                {
                    // Sheet names must be unique within a workbook. A pivot table keeps its full name
                    // when the DataSet also holds a table named without the "_pivotTable" suffix.
                    string sheetName = table.TableName.Replace("_pivotTable", "");
                    // For example, with tables "Sales" and "Sales_pivotTable", the pivot sheet
                    // would also be named "Sales", so it keeps "Sales_pivotTable". A lone
                    // "Sales_pivotTable" becomes "Sales".
                    if (sheetName != table.TableName && ds.Tables.Contains(sheetName))
                    {
                        sheetName = table.TableName;
                    }
                    sheet = book.CreateSheet(sheetName.FilterInvalidChar());

                    headerRow = (HSSFRow)sheet.CreateRow(0);

                    // Pivot tables get no header; row 0 is still created but left empty, and their
                    // data also starts at row 1.
                    if (!table.TableName.Contains("pivotTable"))
                    {
                        foreach (DataColumn column in table.Columns)
                        {
                            headerRow.CreateCell(column.Ordinal).SetCellValue(column.ColumnName);
                        }
                    }

                    int rowIndex = 1;
                    foreach (DataRow row in table.Rows)
                    {
                        HSSFRow dataRow = (HSSFRow)sheet.CreateRow(rowIndex);
                        foreach (DataColumn column in table.Columns)
                        {
                            if (table.TableName.Contains("pivotTable"))
                            {
                                // Pivot cells have the marker text removed, so a cell holding only
                                // the marker shows as blank.
                                dataRow.CreateCell(column.Ordinal).SetCellValue(row[column].ToString().Replace("HtmlTableUtil_NULL_FLAG", ""));

                            }
                            else
                            {
                                // Values go through ToString, so numbers and dates become text
                                // cells and DBNull becomes an empty string.
                                dataRow.CreateCell(column.Ordinal).SetCellValue(row[column].ToString());

                            }

                        }
                        rowIndex++;
                    }
                    for (int i = 0; i <= table.Columns.Count; i++)
                    {
                        // Columns are sized only after all rows exist, so widths fit the data as
                        // well as the header.
                        sheet.AutoSizeColumn(i);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                sheet = null;
                headerRow = null;
            }
            return book;
        }

        /// <summary> 
        /// dataset excel
        /// </summary> 
        /// <param name="ds"></param> 
        /// <param name="file"></param> 

        public static bool WriteExcel(DataSet ds, string file, byte[] picArr)
        {
            HSSFWorkbook book = GetHSSFWorkbook(ds, picArr);
            // File.Create replaces any existing file, and the using block closes the stream even
            // if Write throws.
            using (FileStream fs = File.Create(file, 10000, FileOptions.WriteThrough))
            {
                book.Write(fs);
            }
            book = null;

            // Always true: any failure surfaces as an exception from building the workbook or
            // writing the file.
            return true;
        }
    }
}
