/*
 * Produces report export files and packs in-memory streams into zip archives, using NPOI for
 * workbooks and SharpZipLib for archives. Export opens a case and builds its cell XML, with an
 * optional watermark image. It writes the Excel output through ESWebCln, then either converts that
 * output to PDF or records the Excel and PDF pair for the caller. It then deletes P<n>_1 files
 * from the output directory and applies manual rules. MSDataSource lets ZipFile read a stream that
 * is already open, and Zip relies on it for every dictionary entry. The two import info classes
 * hold plain data only.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web.UI;
using ICSharpCode.SharpZipLib.Zip;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using EsWeb;
using CLDBCommon;
using EsWeb.Utility.ESWebCore;

using ESCal3;
using DataRow = System.Data.DataRow;
using DataTable = System.Data.DataTable;
using DataSet = System.Data.DataSet;
using ESCalCln10;
using System.Xml;

namespace EsWeb.Utility
{
    /// <summary>
    /// MSDataSource
    /// </summary>
    public class MSDataSource : IStaticDataSource
    {
        /// <summary>
        /// Stream
        /// </summary>
        private Stream Stream { get; set; }
        /// <summary>
        /// MSDataSource
        /// </summary>
        /// <param name="ms"></param>
        public MSDataSource(Stream ms)
        {
            // The stream is kept as given, and GetSource hands back that same instance.
            Stream = ms;
        }
        /// <summary>
        /// GetSource
        /// </summary>
        /// <returns></returns>
        public Stream GetSource()
        {
            return Stream;
        }
    }

    /// <summary>
    /// ExportUtil
    /// </summary>
    public class ExportUtil
    {
        /// <summary>
        /// Export
        /// </summary>
        /// <param name="st">对象链接状态</param>
        /// <param name="path">dm所在目录</param>
        /// <param name="rtId"></param>
        /// <param name="rcId"></param>
        /// <param name="name"></param>
        /// <param name="tmpFile"></param>
        public static void Export(CESTypeConnState st, IDBAccessor localDba, string rtId, string rcId, string path, string name,
            string tmpFile, CESEnum_ExportFileType type, string pwd, bool selLockedCell, bool attach = false,
            ESWaterMarking waterMark = null, ESRtTables rtts = null, Dictionary<string, string> pdfFiles = null)
        {

            //打开报告
            WebBookRepo web = new WebBookRepo(st);

            // When attach is set, the output directory is also passed to CaseOpen, and otherwise
            // an empty string is passed.
            web.CaseOpen(rcId, "", false, "", null, true, false, false, attach, attach ? path : "", false, true, null, false, false);

            //获取单元格xml
            string rcXml = web.makeRcXml(null, true, false);
            string topXml = web.TpXml_old;

            string imagesPath = "";
            if (waterMark != null)
            {
                // Type 1 uses a ready-made image path. Any other type renders text into a new PNG
                // in the login work directory, named with a 10-character random code.
                if (waterMark.WaterMarking.Type == 1)
                {
                    imagesPath = waterMark.WaterMarking.ImagePath;
                }
                else
                {
                    imagesPath = st.loginInfo.workDir + Path.DirectorySeparatorChar + RandomHelper.RandCode(10) + ".png";
                    var dic = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                    var man = new cESM();
                    man.Connect(st);
                    man.getUserInfo(ref dic, st.loginInfo.userId);

                    var txt = waterMark.WaterMarking.Word;
                    var doc = new XmlDocument();
                    doc.LoadXml(rcXml);
                    foreach (var s in dic.Keys)
                    {
                        // Each user info key is replaced where it appears as "<key>". The
                        // dictionary ignores case when looking up keys, but Replace matches the
                        // key text exactly.
                        txt = txt.Replace("<" + s + ">", dic[s].ToString());
                    }
                    // Only tables styled byCol are scanned, so this branch needs rtts to be set.
                    for (var i = 0; i < rtts.Count; i++)
                    {
                        var tab = rtts[i];
                        if (tab.Style == CESEnum_TabStyle.byCol)
                        {
                            for (int j = 0; j < tab.Fields.Count; j++)
                            {
                                var fld = tab.Fields[j];
                                string temp = "T" + tab.Id + ".F" + fld.Id;
                                temp = '<' + temp + '>';
                                // For tab Id 3 and field Id 5, the placeholder "<T3.F5>" is
                                // replaced by the v attribute of d/t[@i='3']/r/f[@i='5'] in the
                                // cell XML. A placeholder with no matching node is left as
                                // written.
                                XmlElement e = (XmlElement)doc.DocumentElement.SelectSingleNode("d/t[@i='" + tab.Id + "']/r/f[@i='" + fld.Id + "']");
                                if (e != null)
                                {
                                    txt = txt.Replace(temp, Pubfunc.getNodeAttr(e, "v", ""));
                                }
                            }
                        }

                    }
                    waterMark.WaterMarking.Word = txt;
                    // The path is passed by ref, so CreatePic may change the image path that is
                    // then passed to ExcelOption.
                    waterMark.WaterMarking.CreatePic(ref imagesPath, false);
                }
            }


            ESWebCln eswebcaln = new ESWebCln();

            eswebcaln.ExcelOption(tmpFile, path, name, topXml, rcXml, pwd, selLockedCell, imagesPath);

            // A non-zero ErrNumber stops the export before any PDF step or file cleanup runs.
            if (eswebcaln.ErrNumber != 0)
            {
                throw new Exception(eswebcaln.ErrDesc);
            }


            if (pdfFiles != null)
            {
                // The pair is only recorded here and no conversion runs. Adding an Excel path that
                // is already a key makes Dictionary.Add throw.
                if (type == CESEnum_ExportFileType.PdfOnly || type == CESEnum_ExportFileType.All)
                {
                    // With name "Report" and tmpFile "t.xlsx", the Excel file is path/Report.xlsx
                    // and the PDF is path/Report.pdf.
                    string absFile = path + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(name) + ".pdf";
                    pdfFiles.Add(path + Path.DirectorySeparatorChar + name + Path.GetExtension(tmpFile), absFile);
                }
            }
            else
            {
                if (type == CESEnum_ExportFileType.PdfOnly || type == CESEnum_ExportFileType.All)
                {
                    string absFile = path + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(name) + ".pdf";

                    PdfOperator.Excel2PDF(path + Path.DirectorySeparatorChar + name + Path.GetExtension(tmpFile), absFile);
                }
                if (type == CESEnum_ExportFileType.All)
                {
                    // With type All, only the PDF remains in the directory once the Excel file is
                    // deleted.
                    File.Delete(path + Path.DirectorySeparatorChar + name + Path.GetExtension(tmpFile));
                }
            }

            string[] fList = Directory.GetFiles(path);
            for (int i = 0; i < fList.Length; i++)
            {
                string file = fList[i];
                string file1 = Path.GetFileNameWithoutExtension(file);
                // Matches names such as "P12_1.png", whose name without extension is P, then
                // digits, then _1. Names like "P12_2" are kept.
                if (Regex.IsMatch(file1, @"^P\d+_1$"))
                {
                    File.Delete(file);
                }
            }
            if (web.thisBook.RulesAll != null && web.thisBook.RulesAll.Count > 0)
            {
                string ops = ",";
                // Manual rules are those whose Op passes f_itemExists with item "6" and a comma
                // separator.
                List<CaseBookRule> manualRules = web.thisBook.RulesAll.FindAll(o => Pubfunc.f_itemExists(6.ToString(), o.Op, ","));
                string maunalRulesId = String.Join(ops, manualRules.Select(o => o.Id));
                if (!string.IsNullOrEmpty(maunalRulesId))
                {
                    Rules rule = new Rules(web, st);
                    String ruleMsg = "";

                    bool hasError = false;
                    // The same hasError and ruleMsg variables are passed for both pairs of ref
                    // outputs. Their values are not read afterwards.
                    rule.Rule_Apply("manualApply", maunalRulesId.ToList(','), null, ref hasError, ref hasError, ref ruleMsg, ref ruleMsg, false, -1, -1, -1, -1, -1, true);
                }
            }

        }


        /// <summary>
        /// 数据导出到EXCEL
        /// </summary>
        /// <param name="ds"></param>
        /// <returns></returns>
        public static MemoryStream Export2Excel(DataSet ds)
        {
            var hssfworkbook = new XSSFWorkbook();

            // Each table becomes its own sheet, so two tables with the same TableName make
            // CreateSheet fail.
            foreach (DataTable dt in ds.Tables)
            {
                ISheet sheet1 = hssfworkbook.CreateSheet(dt.TableName);
                sheet1.Fill(0, 0, true, dt);
            }

            var ms = new MemoryStream();

            var zipstream = new ZipOutputStream(ms);
            // Because the zip stream does not own ms, ms stays open after writing. It is returned
            // with its position where the writing stopped.
            zipstream.IsStreamOwner = false;
            hssfworkbook.Write(zipstream);
            hssfworkbook.Close();
            return ms;
        }
        /// <summary>
        /// 压缩字典内所有文件
        /// </summary>
        /// <param name="files"></param>
        /// <returns></returns>
        public static MemoryStream Zip(Dictionary<string, MemoryStream> files)
        {
            var outputStream = new MemoryStream();
            // Entries are gathered between BeginUpdate and CommitUpdate and are written to
            // outputStream only when the update is committed.
            var zipFile = ZipFile.Create(outputStream).UseUnicodeText();
            zipFile.BeginUpdate();
            foreach (var file in files.Keys)
            {
                if (files[file] != null)
                {
                    // Each source stream is rewound first, so a stream whose position sits at its
                    // end, as GetMemoryStream leaves it, is still zipped in full.
                    files[file].Position = 0;
                    // The dictionary key becomes the entry name inside the archive, and entries
                    // whose stream is null are skipped.
                    zipFile.Add(new MSDataSource(files[file]), file, CompressionMethod.Deflated, true);
                }
            }

            zipFile.CommitUpdate();
            zipFile.Close();
            // The archive is rewound so the caller can read it from the first byte.
            outputStream.Position = 0;
            return outputStream;
        }
        /// <summary>
        /// GetMemoryStream
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static MemoryStream GetMemoryStream
            (string path)
        {
            using (FileStream fs = new FileStream(path, FileMode.Open))
            {
                MemoryStream ms = new MemoryStream();
                byte[] buffer = new byte[10240];
                int tmpBufferSize;
                // The file is copied in chunks of up to 10240 bytes until Read returns 0.
                while ((tmpBufferSize = fs.Read(buffer, 0, buffer.Length)) > 0)
                {
                    ms.Write(buffer, 0, tmpBufferSize);
                }

                fs.Close();
                // The returned stream's position is at its end, so callers reading it directly
                // must set Position to 0 first.
                return ms;
            }
        }
    }
    /// <summary>
    /// ImportItemInfo
    /// </summary>
    public class ImportItemInfo
    {
        /// <summary>
        /// RtNo
        /// </summary>
        public string RtNo;
        /// <summary>
        /// RtName
        /// </summary>
        public string RtName;
        /// <summary>
        /// Type
        /// </summary>
        public CESEnum_objType Type;
    }

    /// <summary>
    /// ImportInfo
    /// </summary>
    public class ImportInfo
    {
        /// <summary>
        /// FileId
        /// </summary>
        public string FileId;

        /// <summary>
        /// RtNo
        /// </summary>
        public string RtNo;

        /// <summary>
        /// RtName
        /// </summary>
        public string RtName;
        /// <summary>
        /// Type
        /// </summary>
        public CESEnum_objType Type;
        /// <summary>
        /// WithData
        /// </summary>
        public bool WithData;
        /// <summary>
        /// Depends
        /// </summary>
        public List<ImportItemInfo> Depends = new List<ImportItemInfo>();
    }
}
