/*
 * Backs a spreadsheet template designer. It saves and loads template CSS, sheet property XML and
 * check-in state through repository objects connected with the shared `st` state. It also exports
 * embedded workbook pictures as .bmp files in the user's work directory, and reports the default
 * printer's paper forms and the installed font families. The picture methods load a workbook with
 * Spire.Xls, save each picture-type shape as an image, then save the workbook back over its file.
 * `_WpsSaveTmpPic` also renames each picture to a newly issued number and records it in ES_TmpPic.
 * `_IsInWorkDir` confines the names passed to `WpsSaveTmpPic` to the work directory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Text;
using System.Security.Cryptography;
using System.Data;
using System.Drawing;


using ES;
using Newtonsoft.Json.Linq;
using CLDBCommon;

using EsWeb.Controllers;
using EsWeb.Models;

using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.Security.Principal;
using System.Runtime.InteropServices;
using ICSharpCode.SharpZipLib.Zip;


using System.ComponentModel;
using System.Xml.Serialization;
using SpireHelper;

namespace EsWeb.Controllers{
	public partial class TmpDesignController : BaseApiController{
		/// <summary>
		/// Returns a map from "sheet number_original picture name" to the issued picture number;
		/// for example, a picture "Picture 1" on the first sheet gives the key "1_Picture 1". Two
		/// pictures with the same name on one sheet make Dictionary.Add throw.
		/// </summary>
		private Dictionary<string, string> _WpsSaveTmpPic(string rtId,string path)
        {
            Dictionary<string, string> dic = new Dictionary<string, string>();

            Spire.Xls.Workbook workbook = new Spire.Xls.Workbook();
            workbook.LoadFromFile(path);

            CLDBCommon.IDBAccessor dbs = DBHelper.CreateDba2Local(Util.localDbKey(st));
            cESParams p = new cESParams();

            // All rows for this rtId are deleted first, so each call replaces the recorded set
            // instead of adding to it; p is cleared so the delete parameter does not carry into
            // the inserts.
            DBHelper.SetCol(ref p, "RtId", rtId);
            string sql = "delete from ES_TmpPic where RtId=?";
            dbs.ExecSql(ref sql, p,null, false);
            p.Clear();

            IDBAccessor dba2 = null;
            foreach (Spire.Xls.Worksheet sheet in workbook.Worksheets)
            {
                Spire.Xls.Collections.PicturesCollection pictures = sheet.Pictures;
                if (pictures.Count > 0)
                {
                    foreach (Spire.Xls.ExcelPicture pic in pictures)
                    {
                        if (pic.ShapeType == Spire.Xls.ExcelShapeType.Picture)
                        {

                            // The second accessor is opened lazily, only once a picture is found,
                            // and serves only to issue picture numbers.
                            if (dba2 == null)
                            {
                                dba2 = DBHelper.CreateDba(st);
                            }

                            string no = DBHelper.GetSysId_s(dba2, CESEnum_SysId.SysIdPicNo);
                            string key = (sheet.Index + 1) + "_" + pic.Name;
                            string file = st.loginInfo.workDir + System.IO.Path.DirectorySeparatorChar + no + ".bmp";
                            dic.Add(key, no);
                            // Renaming the shape before saving makes the stored workbook, the .bmp
                            // file name and the PicNo column share one value.
                            pic.Name = no;
                            pic.SaveToImage(file);

                            DBHelper.SetCol(ref p, "PicNo", no);
                            DBHelper.SetCol(ref p, "RtId", rtId);
                            DBHelper.SetCol(ref p, "filetype", ".bmp");
                            // Geometry is converted from pixels to points with Util.Px2Pt, while
                            // the sheet number is 1-based because Worksheet.Index starts at 0.
                            DBHelper.SetCol(ref p, "h", Util.Px2Pt(pic.Height));
                            DBHelper.SetCol(ref p, "w", Util.Px2Pt(pic.Width));
                            DBHelper.SetCol(ref p, "l", Util.Px2Pt(pic.Left));
                            DBHelper.SetCol(ref p, "t", Util.Px2Pt(pic.Top));
                            DBHelper.SetCol(ref p, "sh", sheet.Index + 1);
                            DBHelper.SetCol(ref p, "r", pic.TopRow);
                            DBHelper.SetCol(ref p, "c", pic.LeftColumn);
                            DBHelper.SetCol(ref p, "isNew", 0);
                            DBHelper.SetCol(ref p, "useType", 1);
                            dbs.InsertTable("ES_TmpPic", p);
                            p.Clear();
                        }
                    }
                }
            }

            // Save writes back to the loaded path, so the renamed pictures persist in the workbook
            // file.
            workbook.Save();
            workbook.Dispose();

            return dic;
        }
		/// <summary>
		/// Request validation is turned off so the CSS text may contain markup characters; a failed
		/// save records the repository error via EchoError and still returns Api().
		/// </summary>
		[ValidateInput(false)]
		public ApiResult WpsSaveTmpCss(string rtId, string css){
			cTmpRepo bo = new cTmpRepo();
			bo.Connect(st);
			if (!bo.SaveCss(rtId, css)) EchoError(bo);
			return Api();
		}
		
		public ApiResult WpsCheckInTmp(string rtId){
			cTmpRepo bo = new cTmpRepo();
			bo.Connect(st);
			if (!bo.CheckIn(rtId)) EchoError(bo);
			return Api();
		}


		public ApiResult WpsGetSheetProp(string rtId){
			ESSheetPropRepo bo = new ESSheetPropRepo ();
			bo.Connect(st);
			bo.Init(rtId, 0);
			bo.Load( false);
			// The sheet properties are returned as the XML string produced by Prop() after
			// loading.
			return Api(new {xml = bo.Prop() });
		}

		/// <summary>
		/// Unlike the helper above, pictures keep their current names and nothing is written to the
		/// database; file is taken relative to the work directory and rejected if it resolves
		/// outside it.
		/// </summary>
		public ApiResult WpsSaveTmpPic(string rtId, string file){
			
            
			string path = st.loginInfo.workDir + System.IO.Path.DirectorySeparatorChar + file;
            if (!_IsInWorkDir(path))
            {
                throw new ArgumentException("Invalid file name.", "file");
            }

            Spire.Xls.Workbook workbook = new Spire.Xls.Workbook();
            workbook.LoadFromFile(path);
            foreach (Spire.Xls.Worksheet sheet in workbook.Worksheets)
            {
                Spire.Xls.Collections.PicturesCollection pictures = sheet.Pictures;
                if (pictures.Count > 0)
                {
                    foreach (Spire.Xls.ExcelPicture pic in pictures)
                    {
                        if (pic.ShapeType == Spire.Xls.ExcelShapeType.Picture)
                        {

                            // A picture name containing separators or ".." could point outside the
                            // work directory, so each target path is checked before writing.
                            string file2 = st.loginInfo.workDir + System.IO.Path.DirectorySeparatorChar + pic.Name + ".bmp";
                            if (!_IsInWorkDir(file2))
                            {
                                throw new ArgumentException("Invalid picture name.", "file");
                            }
                            pic.SaveToImage(file2);
                        }
                    }
                }
            }



            workbook.Save();
            workbook.Dispose();

			return Api();
		}

		private bool _IsInWorkDir(string path)
		{
			// Example: workDir "C:\w" gives root "C:\w\"; "C:\w\a.xls" passes, "C:\w\..\b.xls"
			// resolves to "C:\b.xls" and fails, and "C:\w\" itself fails the length test. The
			// trailing separator stops "C:\wx\a" from matching.
			string root = System.IO.Path.GetFullPath(st.loginInfo.workDir + System.IO.Path.DirectorySeparatorChar);
			if (!root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
			{
				root += System.IO.Path.DirectorySeparatorChar;
			}
			string full = System.IO.Path.GetFullPath(path);
			return full.StartsWith(root, StringComparison.OrdinalIgnoreCase) && full.Length > root.Length;
		}

		[ValidateInput(false)]
		public ApiResult WpsSaveSheetProp(string rtId ,string xml){
			ESSheetPropRepo bo = new ESSheetPropRepo ();
			bo.Connect(st);
			bo.Init(rtId, 0);
			bo.Save( xml, true);
			return Api();
		}

		/// <summary>
		/// Mirrors the Win32 level-1 form record; pName points to an ANSI name because the A
		/// variants of the calls are used.
		/// </summary>
		struct FORM_INFO_1
		{
			public int flags;
			public IntPtr pName;
			public SIZEL Size;
			public RECTL ImageableArea;
		}

		// The Windows printer spooler calls that list a printer's paper forms (winspool.drv, kernel32).
		[DllImport("winspool.drv")]
		static extern int OpenPrinterA(string pPrinterName, ref IntPtr phPrinter, int pDefault);
		[DllImport("winspool.drv")]
		static extern int EnumFormsA(IntPtr hPrinter, int level, ref FORM_INFO_1 pForm, int cbBuf, ref int pcbNeeded, ref int pcReturned);
		[DllImport("winspool.drv")]
		static extern int ClosePrinter(IntPtr hPrinter);
		[DllImport("kernel32")]
		static extern int lstrcpyA(StringBuilder lpString1, IntPtr lpString2);

		/// <summary>
		/// Lists the forms of the default printer of a new PrintDocument. Form sizes come in
		/// thousandths of a millimetre, so dividing by 100 gives tenths; A4 at 210000 by 297000
		/// becomes 2100 by 2970.
		/// </summary>
		public ApiResult WpsGetPapers(){
			PrintDocument pd = new PrintDocument();

			// Copies the ANSI string at the pointer into a managed string.
			Func<IntPtr, string> getStr = ptr => {
				StringBuilder sb = new StringBuilder(100);
				lstrcpyA(sb, ptr);
				return sb.ToString();
			};

			IntPtr   hPrinter = IntPtr.Zero;
			int   bReturn = OpenPrinterA(pd.PrinterSettings.PrinterName, ref hPrinter, 0);
			if (bReturn != 0) {
				int _pcbNeeded = 0;
				int _pcReturned = 0;
				FORM_INFO_1[] _pforms = new FORM_INFO_1[1];
				//first find out how many printer forms there are      
				EnumFormsA(hPrinter, 1,  ref _pforms[0], 0, ref _pcbNeeded, ref _pcReturned);
				//get the form names  
				int _pcbNeeded2 = _pcbNeeded;       
				// Rounds the needed byte count up to whole records, so the buffer is at least as
				// large as the first call asked for; for example, 90 bytes with 40-byte records
				// gives 3 elements.
				_pforms = new FORM_INFO_1[(_pcbNeeded2 + Marshal.SizeOf(new FORM_INFO_1()) - 1) / Marshal.SizeOf(new FORM_INFO_1())];


				if (EnumFormsA(hPrinter, 1, ref _pforms[0], _pcbNeeded, ref _pcbNeeded,ref _pcReturned)!=0) {

					// Only the first _pcReturned entries are real forms; any further array slots
					// hold the string data the name pointers refer to.
					var data =  _pforms.Take(_pcReturned).ToList().Select(t =>new {
						Name = getStr(t.pName) , 
						Width = t.Size.cx/100 , 
						Height =t.Size.cy/100 }
					);

					ClosePrinter(hPrinter);
					return Api(new{papers = data});

				} else {
					ClosePrinter(hPrinter);
				}
			}

			// When the printer cannot be opened or enumeration fails, an empty result is returned.
			return Api();
		}


		/// <summary>
		/// Reports the family names of the fonts installed on the machine running this code.
		/// </summary>
		public ApiResult WpsGetFonts(){
			System.Drawing.Text.InstalledFontCollection ifc =new System.Drawing.Text.InstalledFontCollection();
			var arr = ifc.Families;
			var names = arr.Select(t=> t.Name);
			 
			return Api(new{fonts = names});
		}
		

		/// <summary>
		/// Adds an Id and a mapped field name, empty by default, to the runtime field type.
		/// </summary>
		public class DefFld : ESRtField{
			public int Id;
			public string MapFld  = "";
		}


		/// <summary>
		/// Options for a field-style request; members without initialisers default to 0, false or
		/// null, so defFlds is null unless it is set.
		/// </summary>
		public class PostStyleFlds{
			 
			public int style = 1;
			public bool simple = true;

			public string tableName = "";
			public string newTableName = "";
			public string mapTableName = "";
			public int mapTableId ;

			public int optType = 1;
			public int optCreate =1;

			public int fldsOverlap = -1;

			public List<DefFld> defFlds ;
			public string rtId ;
			public bool extDownward = false;
			public bool extRightward = false;
			public bool extDownward2 = false;
			public bool extRightward2 = false;
			public int sheetId ;
		}
		}
		 
}
