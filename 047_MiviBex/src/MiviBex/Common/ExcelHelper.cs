/*
 * Turns a DataSet into a legacy .xls workbook with NPOI and saves it to disk. WriteExcel builds
 * the workbook in memory through da2Wb and then streams it to a newly created file. Each DataTable
 * becomes one sheet, with an optional header row of column names and one text cell per value. An
 * optional JPEG is placed on its own extra sheet ahead of the data sheets. Markers in each table
 * name change how that table is written.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using NPOI.HSSF.UserModel;
using NPOI.SS.Formula.Functions;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;

namespace MiviBex.Common
{
    public class ExcelHelper
    {

        /// <summary>
        /// 将DataSet转换成HSSFWorkbook
        /// </summary>
        /// <param name="ds"></param>
        /// <param name="picArr"></param>
        /// <returns></returns>
        private static HSSFWorkbook da2Wb(DataSet ds, byte[] picArr)
        {
            HSSFWorkbook wb = null;
            ISheet sheet = null;
            HSSFRow row = null;
            try
            {
                wb = new HSSFWorkbook();
                if (picArr != null)
                {
                    int pictureIdx = wb.AddPicture(picArr, PictureType.JPEG);
                    sheet = wb.CreateSheet("票签模版");
                    IDrawing patriarch = sheet.CreateDrawingPatriarch();
                    // The anchor spans columns 2 to 12 and rows 2 to 24 when the set holds exactly
                    // one table. With any other table count it spans columns 2 to 20 and rows 2 to
                    // 60.
                    IClientAnchor anchor = patriarch.CreateAnchor(0, 0, 0, 0, 2, 2, ds.Tables.Count == 1 ? 12 : 20, ds.Tables.Count == 1 ? 24 : 60);
                    patriarch.CreatePicture(anchor, pictureIdx);
                }

                foreach (DataTable dt in ds.Tables)
                {
                    // The sheet name is the table name with the "[票签]" marker removed and then
                    // passed through FilterInvalidChar.
                    sheet = wb.CreateSheet(
                      dt.TableName.Replace("[票签]", "").FilterInvalidChar());
                    //生成sheet表头
                    
                    row = (HSSFRow)sheet.CreateRow(0);//创建第一行
                    if (!dt.TableName.Contains("[不要表头]"))
                    {
                        foreach (DataColumn column in dt.Columns)
                        {
                            row.CreateCell(column.Ordinal).SetCellValue(column.ColumnName);
                        }
                    }


                    // Data rows are numbered from 1 upwards. A table with three rows fills rows 1
                    // to 3 below the header row.
                    int j = 1;//注意：第一行已经创建
                    foreach (DataRow row1 in dt.Rows)
                    {

                        row = (HSSFRow)sheet.CreateRow(j);//创建之后的行
                        foreach (DataColumn column in dt.Columns)
                        {
                            // For tables marked "[RTF]", the verbatim string matches two backslash
                            // characters followed by "line", and each such sequence becomes a
                            // newline inside the cell.
                            if (dt.TableName.Contains("[RTF]"))
                            {
                                row.CreateCell(column.Ordinal).SetCellValue(row1[column].ToString().Replace(@"\\line", "\n"));
                            }
                            else
                            {
                                // Every value is written through ToString, so numbers and dates
                                // end up as text cells, and DBNull becomes an empty string.
                                row.CreateCell(column.Ordinal).SetCellValue(row1[column].ToString());
                            }
                        }
                        j++;
                    }
                    for (int i = 0; i <= dt.Columns.Count; i++)
                    {
                        sheet.AutoSizeColumn(i);
                    }
                }
            }
            catch (Exception ex)
            {

                throw ex;
            }
            finally { sheet = null; row = null; }

            return wb;
        }
        /// <summary>
        /// 将dataset数据写入excel的文件
        /// </summary>
        /// <param name="ds"></param>
        /// <param name="file"></param>
        /// <param name="picArr"></param>
        /// <returns></returns>
        public static bool WriteExcel(DataSet ds,string file,byte[] picArr)
        {
            // The workbook is fully built before the file is touched, so an exception in da2Wb
            // leaves any existing file as it was. File.Create overwrites an existing file, uses a
            // 10000-byte buffer and asks for write-through. The method returns true whenever it
            // does not throw.
            HSSFWorkbook book = da2Wb(ds,picArr);
            using (FileStream fs = File.Create(file, 10000, FileOptions.WriteThrough))
            {
                book.Write(fs);
            }
            book = null;
            return true;
        }
    }
}
