using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Http;
using System.Web.Script.Serialization;
using System.Data;
using System.IO;
using System.Xml;
using System.Linq;
using System.Threading;
using System.ServiceProcess;
using NPOI.HSSF.Util;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using EsWeb.Models;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
	public partial class FormController : BaseApiController
	{
		/// <summary>
		/// Builds a filter XML document from the posted conditions. A name saves it as a user
		/// filter; otherwise it is cached under the Md5 of the XML. Either way the key is returned.
		/// </summary>
		public ApiResult SetCondFilter(string filter, string rtId, bool isQry, List<Dictionary<string, string>> data, string name = "", string desc = "", bool isRenct = false, bool isWord = false, bool isStdList = false, int stdId = 0)
		{
			if (data == null || data.Count == 0)
				return Api();

			var tabs = GetTabDefs(rtId, isQry, isWord, isStdList, stdId);

			XmlDocument doc = new XmlDocument();
			var root = doc.CreateElement("filter");
			foreach (var it in data)
			{
				// An unknown tid or fid leaves tab or fld null, and the next lines then throw.
				var tab = tabs.Where(t => t.Id == ConvertHelper.ToInt32(it["tid"])).FirstOrDefault();
				var fld = tab.Flds.Where(f => f.Id == int.Parse(it["fid"])).FirstOrDefault();
				var node = doc.CreateElement("cond");
				node.SetAttribute("rttId", it["tid"]);
				node.SetAttribute("rtTName", tab.Name);
				node.SetAttribute("rtfId", it["fid"]);
				node.SetAttribute("rtfName", fld.Name);
				node.SetAttribute("op", ((int)Util.GetOp(it["op"])).ToString());
				node.SetAttribute("op1", it["op"]);
				node.SetAttribute("type", "0");
                CESEnum_CompOp dataOp = Util.GetOp(it["op"]);
                // itemData is kept only for operators numbered 6 or below; for all other operators
                // it is forced to "0".
                string itemData = it.ContainsKey("itemData") && (int)dataOp <= 6 ? it["itemData"] : "0";
                node.SetAttribute("itemData", itemData);
				Util.SetAttribute(node, "dataType", fld.Type);

				var v1 = it["val"];
				var v2 = it["val2"];
				// Date bounds are normalised to short dates. Between extends v2 to 23:59:59 so the
				// end day is included, and an invalid date falls back to today.
				if (fld.Type == (int)ESEnum_DataType.Tm)
					if (dataOp == CESEnum_CompOp.opBetween || (int)dataOp <= 6 && (itemData == "" || itemData == "0"))
					{
						if (dataOp == CESEnum_CompOp.opBetween)
						{
							v1 = Pubfunc.IsDate(v1) ? ConvertHelper.ToDateTime(v1).ToShortDateString() : DateTime.Now.ToShortDateString();
						}

						v2 = (Pubfunc.IsDate(v2) ? ConvertHelper.ToDateTime(v2) : DateTime.Now).ToShortDateString() + (dataOp == CESEnum_CompOp.opBetween ? " 23:59:59" : "");
					}

				node.SetAttribute("v1", v1);
				node.SetAttribute("v2", v2);
				node.SetAttribute("leftBracket", it["leftBracket"]);
				node.SetAttribute("rightBracket", it["rightBracket"]);
				node.SetAttribute("logic", it["logic"] == "" ? "and" : it["logic"]);
				root.AppendChild(node);
			}

			//增加括号条件判断,添加条件的时候还是出现括号和逻辑的问题
			if (!Pubfunc.AreBracketMatched(root.OuterXml))
			{
				return Api(-1,Util.GetString(mRm, "R84730", "查找条件中的括号不匹配"));
			}

			var tid = "";
			if (!string.IsNullOrEmpty(name))
			{
				cDataFilterRepo f = new cDataFilterRepo(); f.Connect(st);

				var fid = 0;
				// An id is taken only from keys of the exact form filter:<digits>; md5-keyed
				// filters are saved as new rows.
				if (!string.IsNullOrEmpty(filter) && System.Text.RegularExpressions.Regex.IsMatch(filter, @"^filter:\d+$"))
				{
					fid = int.Parse(System.Text.RegularExpressions.Regex.Match(filter, @"^filter:(?<id>\d+)$").Result("${id}"));
				}

				CESType_DataFilter df = fid == 0 ? new CESType_DataFilter() : f.GetDataFilter(fid);
				df.FilterName = name;
				df.DataFilter = root.OuterXml;
				df.FilterDesc = desc;
				df.RtId = rtId;
				df.TvType = isQry ? 3 : 0;
				df.UserId = UserId;
				df.TId = 0;
				df.DataType = isRenct ? 1 : 0;

				f.SetDataFilter(ref df);
				tid = "filter:" + df.DfId;
			}

			if (string.IsNullOrEmpty(tid))
			{
				tid = "filter:" + Util.Md5(root.OuterXml);
			}

			Cache.Set(tid, root.OuterXml);
			return Api(new { filter = tid });
		}

		private ESDataFilters GetUserFilter()
		{
			cDataFilterRepo f = new cDataFilterRepo(); f.Connect(st);
			ESDataFilters fs = f.GetAll(UserId, "", -1, 0, 0, true);
			return fs;
		}

		protected string GetFilter(string key)
		{
			string filterStr = null;
			// A cache miss for a numeric key falls back to the database and refills the cache.
			// Unknown keys return an empty string.
			if(key.StartsWith("filter:"))
			{
				filterStr = Cache.Get<string>(key);
			}
			
			if(!string.IsNullOrEmpty(filterStr)) 
				return filterStr;

			var m = Regex.Match(key, @"^filter:(?<fid>\d+)$");
			if (m.Success)
			{
				var fid = int.Parse(m.Result("${fid}"));
				cDataFilterRepo f = new cDataFilterRepo(); f.Connect(st);
				filterStr = f.GetFilters(fid);
				if (!string.IsNullOrEmpty(filterStr))
				{
					Cache.Set(key, filterStr);
					return filterStr;
				}
			}

			return string.Empty;
		}


		public ApiResult GetDataList(string id, CESEnum_objType type, int page = 1, int size = 0)
		{
			if (type == CESEnum_objType.objRt)
				return GetData(id, false, 0, page, size);
			else if (type == CESEnum_objType.objQry)
				return QryData(int.Parse(id), page, 0);
			else
				return Api();
		}

		public ApiResult GetExportNameFlds(string rtId)
		{
			var tabs = GetRtTables(rtId);
			var tab = tabs.Find(t => t.Id == ConvertHelper.ToInt32(rtId));
			if (tab != null)
			{
				var flds = tab.Fields.Where(f => f.Type == (int)ESEnum_DataType.Txt).Select(f => new
				{
					Name = f.Name,
					Id = f.Id,
					Type = f.Type.ToString("G")
				});
				return Api(new
				{
					Flds = flds,
					Tabs = tabs
				});
			}
			else
				return Api(new
				{
					Tabs = tabs
				});
		}

		//导出数据清单(异步)
		[System.Web.Mvc.ActionName("ExportAsync")]
		public ApiResult ExportAsync(string rtId, int type = 1, bool isAll = false, List<string> names = null, List<string> ids = null, string sort = "", int order = 0, string grp = "", string filter = "", string kw = "", bool protect = false, bool subdir = false, bool attach = false, string picLinkFlds = "", bool sysCol = false, bool isTodo = false, bool isDone = false, int wftId = 0, CESEnum_ExportFileType exportFileType = CESEnum_ExportFileType.WordOrExcelOnly, bool unzip = false, string globalFilter = "")
		{
			// The download token combines the session id, the current tick count and a random
			// number below 1000; it keys both the placeholder entry and the finished file in
			// Cache.
			var token = string.Concat(st.loginInfo.sesId, "_", DateTime.Now.Ticks.ToString(), new System.Random().Next(1000));
			if (ids == null) ids = new List<string>();
			var resetEvent = new ManualResetEvent(false);

			// Only type 1 with an Excel file type builds a stream here. Any other combination
			// leaves ms null, and that null is what gets passed to SaveFile.
			Action<object> Export = (object obj) =>
			{
				Pubfunc.HttpContext = (HttpContext)obj;
				try
				{
					MemoryStream ms = null;

					switch (type)
					{
						case 1:
							if (exportFileType == CESEnum_ExportFileType.WordOrExcelOnly)
							{
								ms = CreateListFileForExport(rtId, Util.Md5(token), isAll, sort, order, grp, filter, kw, ids, attach, sysCol, isTodo: isTodo, isDone: isDone, wftId: wftId, globalFilter: globalFilter);
							}
							
							break;
					}

					// The HTML path only runs when the export produced content. If UnSignFile
					// returns a path, the stream is replaced by that file's contents and the file
					// is deleted.
					if (exportFileType == CESEnum_ExportFileType.WordOrExcelOnly && ms != null && ms.Length > 0)
					{
						var tmpDir = Path.GetFullPath(Util.SesWorkDir(st) + Path.DirectorySeparatorChar + "temp" +
													  DateTime.Now.Ticks);
						if (!Directory.Exists(tmpDir))
							Directory.CreateDirectory(tmpDir);
						ms.Position = 0;

						string unSignZip = CTFunctions.UnSignFile(ms, tmpDir);
						if (!string.IsNullOrEmpty(unSignZip))
						{
							ms.Close();
							ms = CTFunctions.MemoryStreamFromFile(unSignZip);
							System.IO.File.Delete(unSignZip);
						}

						// With unzip, the HTML preview is written to a fixed htmlExport.zip under
						// the site root and saved by path, and the method returns before the
						// common SaveFile below. The temp directory is removed only on this
						// branch.
						if (unzip)
						{
							HtmlPreview hp = new HtmlPreview();

							System.IO.MemoryStream mss = new System.IO.MemoryStream();
							hp.Export(ms, mss);
							ms.Close();

							byte[] file = mss.ToArray();
							var fileExt = ".zip";

							string dit = System.IO.Path.Combine(System.Web.HttpContext.Current.Server.MapPath(@"\"), "htmlExport");
							if (!System.IO.Directory.Exists(dit))
								System.IO.Directory.CreateDirectory(dit);
							string realName = "htmlExport" + fileExt;
							ESBasic.Helpers.FileHelper.CreateFile(dit + @"\" + realName, file);
							Util.SaveFile(Cache, null, realName, "application/zip", token, (int)CESEnum_UploadFileStatus.Success, "", "", dit + @"\" + realName);

							//删除
							if (System.IO.Directory.Exists(tmpDir))
							{
								System.IO.Directory.Delete(tmpDir, true);
							}

							return;
						}
					}

					if(exportFileType == CESEnum_ExportFileType.WordOrExcelOnly || exportFileType == CESEnum_ExportFileType.WordOrExcelOnly)
					{
						string realName = "temp" + (exportFileType == CESEnum_ExportFileType.WordOrExcelOnly ? ".xlsx" : ".zip");
						Util.SaveFile(Cache, ms, realName, "", token, (int)CESEnum_UploadFileStatus.Success, "", "", "");
					}
					else
					{
						string realName = "temp.zip";
						Util.SaveFile(Cache, ms, realName, "", token, (int)CESEnum_UploadFileStatus.Success, "", "", "");
					}
					
				}
				finally
				{
					// The event is set in finally so the waiting request is released even if the
					// export throws.
					resetEvent.Set();
				}
			};

			// The empty entry under the token is saved before the worker thread starts so that
			// FileResult can report a pending file if the export is still running when the request
			// returns.
			Util.SaveFile(Cache, null, "", "", token);
			// The export runs on its own thread, and the current HttpContext is passed in because
			// the thread has no request context of its own; the worker stores it in
			// Pubfunc.HttpContext before doing any work.
			var t = new Thread(new ParameterizedThreadStart(Export.Invoke));
			t.Start(System.Web.HttpContext.Current);

			// Waits at most two seconds. A short export is reported as finished in this response;
			// otherwise the client collects it later with the token.
			resetEvent.WaitOne(2000, false);
			return Api(Util.FileResult(Cache, token));
		}

		[System.Web.Mvc.ActionName("ExportQryAsync")]
		public ApiResult ExportQryAsync(int id, int page = 0, int size = 0, bool isAll = false, bool withFile = false, string sort = "", int order = 0, string grp = "", string filter = "", string kw = "", bool withSub = false, string globalFilter = "")
		{
			// Built the same way as the token in ExportAsync. This thread is started without an
			// HttpContext argument.
			string token = string.Concat(st.loginInfo.sesId, "_", DateTime.Now.Ticks.ToString(), new System.Random().Next(1000));
			var resetEvent = new ManualResetEvent(false);
			Action<object> ExportQry = (object obj) =>
			{
				try
				{
#if false // another version's body: its query table esqry, cDbManagerRepo, cESQryRepo and ExportAllPage stand nowhere in this version
					string qryType = "";

					using (cDbManagerRepo d = new cDbManagerRepo())
					{
						d.Connect(st);
						// The query type string doubles as a Cache key whose cached text may carry
						// a DOWNOTHERFILE[...] section.
						qryType = string.Format("{0}", d.GetOne(string.Format("select QryType from esqry where QryId={0}", id)));
					}
					
					string downOtherFile = "";
					if (!string.IsNullOrEmpty(qryType)) { 
						var query = Cache.Get<string>(qryType);
						if(query != null)
						{
							// Takes the text between the first "[" and the next "]" after
							// DOWNOTHERFILE. For example, DOWNOTHERFILE["a","b"] gives "a","b";
							// the quotes are stripped later and the result is split on commas.
							int postion = query.IndexOf("DOWNOTHERFILE");
							if (postion >= 0)
							{
								downOtherFile = query.Substring(postion);
								if (!string.IsNullOrEmpty(downOtherFile))
								{
									downOtherFile = downOtherFile.Substring(downOtherFile.IndexOf("[") + 1);
									downOtherFile = downOtherFile.Substring(0, downOtherFile.IndexOf("]"));
								}
							}
						}
					}
						
					object obl;
					DataTable dt = null, dt1;
					using (cESQryRepo q = new cESQryRepo())
					{
						q.Connect(st);
						if (withFile)
						{
							var qry = q.GetOne(string.Format("select * from esqry where qryid={0}", id));
							// Query types 4 and 15 take their rows from ExportAllPage instead of
							// GetListData.
							if (Convert.ToInt32(qry["QryType"]) == 4 || Convert.ToInt32(qry["QryType"]) == 15)
							{
								//opa单独处理
								obl = ExportAllPage(id, sort, order, grp, isRelateFilter: true);
								dt = obl == null ? null : ((ArrayList)obl)[0] as DataTable;
							}
							else
							{
								obl = q.GetListData(id, 1, 0, sort, order, grp, filter);
								dt = obl == null ? null : ((ArrayList)obl)[0] as DataTable;
								if (string.IsNullOrEmpty(globalFilter) == false && dt != null && dt.Rows.Count > 0)
								{
									// Surrounding full-width or ASCII double quotes are trimmed,
									// then the text is split on whitespace. A row is kept if any
									// cell contains any term, ignoring case.
									var gfArrays = Regex.Split(globalFilter.Trim("＂\"".ToCharArray()), @"\s+");
									
									for (int j = 0; j < dt.Rows.Count; j++)
									{
										bool containExtFilter = false;
										for (int k = 0; k < dt.Columns.Count; k++)
										{
											foreach (var gf in gfArrays)
											{
												if (dt.Rows[j][k].ToString().IndexOf(gf, StringComparison.OrdinalIgnoreCase) >= 0)
												{
													containExtFilter = true;
												}
											}
											if (containExtFilter == true)
											{
												break;
											}
										}

										if (containExtFilter == false)
										{
											dt.Rows.RemoveAt(j);
											// Steps the index back after a removal so the row that
											// moves into slot j is still checked.
											j--;
										}
									}
								}
							}
						}
						// The second fetch has no filter argument. Its table, dt1, is passed to
						// Export2Excel together with the filtered dt.
						obl = q.GetListData(id, 1, 0, sort, order, grp);
					}
					dt1 = obl == null ? null : ((ArrayList)obl)[0] as DataTable;
					string realName = string.Empty;
					if (dt1 != null) { realName = dt1.TableName; }
					MemoryStream ms = EsWeb.Utility.ExportUtil.Export2Excel(dt1, dt, out bool isImage, realName);

					// With attached files but no images, a folder holding the sheet and the files
					// is zipped in place of the plain workbook.
					if (!isImage && withFile)
					{
						var tmpDir = Path.GetFullPath(Util.SesWorkDir(st) + Path.DirectorySeparatorChar + "qryTemp" + DateTime.Now.Ticks);
						if (!Directory.Exists(tmpDir)){
							Directory.CreateDirectory(tmpDir);
						}
						var sDir = Path.GetFullPath(Util.SesWorkDir(st) + Path.DirectorySeparatorChar + "file" + DateTime.Now.Ticks);
						if (!Directory.Exists(sDir))
							Directory.CreateDirectory(sDir);

						DataTableToExcelFile(dt, Path.Combine(tmpDir, "查看记录.xlsx"));

						Dictionary<string, MemoryStream> fs = null;
						if (!string.IsNullOrEmpty(downOtherFile))
						{
							downOtherFile = downOtherFile.Replace("\"", "");
							string[] downFileArray = downOtherFile.Split(',');
							DataTable valueTable = GetOppsType(ref dt, downFileArray, true);

							using (ESCasePic cp = new ESCasePic())
							{
								cp.Connect(st);

								int pk = FindPk(dt.Columns);
								for (int k = 0; k < valueTable.Rows.Count; k++)
								{
									var rtType = ConvertHelper.ToInt(valueTable.Rows[k]["FromType"]);
									var dic = new Dictionary<string, string>();
									// An empty ids string is passed when dt has no rows.
									var ids = dt != null && dt.Rows.Count > 0 ? valueTable.Rows[k]["fids"] + "" : "";
									if (rtType == 0)
									{
										var ss = cp.GetValuesByPics(ids);
										foreach (var i in ss.Values)
										{
											dic[i.ID] = i.FileName;
										}
									}
									else {
										if (dt != null)
										{
											cESReg.GetValuesByLinks(ids, "", sDir, dic, false, dt);
										}
										else
										{
											cESReg.GetValuesByLinks(ids, "", sDir, dic, false);
										}
									}

									fs = GetDocumentDic(dic, sDir, downOtherFile);

									// Runs once per file column listed in valueTable. ColIndex is
									// passed on as read from that table.
									AddDocumentToZip(fs, dic, dt, Convert.ToInt32(valueTable.Rows[k]["ColIndex"]), tmpDir);
								}
								
								if (Directory.Exists(sDir))
								{
									Directory.Delete(sDir, true);
								}
							}
						}

						ms = EsWeb.Utility.ExportUtil.ZipFilesWithStructPlus(tmpDir, "");
						if (Directory.Exists(tmpDir))
						{
							Directory.Delete(tmpDir, true);
						}

					}
					else if(isImage)
					{
						var tmpDir = Path.GetFullPath(Util.SesWorkDir(st) + Path.DirectorySeparatorChar + "qryTemp" + DateTime.Now.Ticks);
						if (!Directory.Exists(tmpDir)) { 
							Directory.CreateDirectory(tmpDir);
						}
						
						var sDir = Path.GetFullPath(Util.SesWorkDir(st) + Path.DirectorySeparatorChar + "file" + DateTime.Now.Ticks);
						if (!Directory.Exists(sDir))
							Directory.CreateDirectory(sDir);
												
						DataTableToExcelFile(dt, Path.Combine(tmpDir, "查看记录.xlsx"));
						
						if (dt != null)
						{
							if (!string.IsNullOrEmpty(downOtherFile))
							{
								downOtherFile = downOtherFile.Replace("\"", "");
								string[] downFileArray = downOtherFile.Split(',');
								DataTable valueTable = GetOppsType(ref dt, downFileArray, true);

								using (ESCasePic cp = new ESCasePic())
								{
									cp.Connect(st);

									int Pk = FindPk(dt.Columns);
									for (int k = 0; k < valueTable.Rows.Count; k++)
									{
										var rtType = ConvertHelper.ToInt(valueTable.Rows[k]["FromType"]);
										var dic = new Dictionary<string, string>();
										var ids = dt != null && dt.Rows.Count > 0 ? valueTable.Rows[k]["fids"] + "" : "";
										if (rtType == 0)
										{
											var ss = cp.GetValuesByPics(ids);
											foreach (var i in ss.Values)
											{
												dic[i.ID] = i.FileName;
											}
										}
										else
										{
											cESReg.GetValuesByLinks(ids, "", sDir, dic, false, dt);
										}

										for (int i = 0; i < dt.Rows.Count; i++)
										{
											// Pk and ColIndex are used as 1-based column
											// positions, which is why one is subtracted. dic must
											// hold every row id, or the indexer throws
											// KeyNotFoundException.
											var rowId = dt.Rows[i][Pk - 1].ToString();
											dt.Rows[i][Convert.ToInt32(valueTable.Rows[k]["ColIndex"]) - 1] = dic[rowId];
										}
									}

									// Rebuilds the workbook after the file columns have been
									// replaced by the names from dic.
									ms = EsWeb.Utility.ExportUtil.Export2Excel(dt1, dt, out bool isImage1);
									DataTableToExcelFile(dt, Path.Combine(tmpDir, "查看记录.xlsx"));
									//删除
									if (Directory.Exists(sDir))
									{
										Directory.Delete(sDir, true);
									}

									if (Directory.Exists(tmpDir))
									{
										Directory.Delete(tmpDir, true);
									}
								}
							}
							else
							{
								Util.CopyImage(sDir, dt);
								ms = ExportUtil.ZipFilesWithStructPlus(sDir, "");
								//删除
								if (Directory.Exists(sDir))
								{
									Directory.Delete(sDir, true);
								}

								if (Directory.Exists(tmpDir))
								{
									Directory.Delete(tmpDir, true);
								}
							}
						}
						else {
							// With no detail table, the generated workbook is converted into the
							// temp folder and that folder is zipped.
							var fs = Util.ConvertNPOI(ms, tmpDir);

							ms = ExportUtil.ZipFilesWithStructPlus(tmpDir, "");
							//删除
							if (Directory.Exists(tmpDir))
							{
								Directory.Delete(tmpDir, true);
							}
						}
					}

					// Status 2 marks the token's file as ready. This runs whichever branch
					// produced ms.
					Util.SaveFile(Cache, ms, "temp", token, 2);
#else
					var ms = CreateListFileForExportQry(id, isAll, withFile, Util.Md5(token), sort, order, grp, filter, kw, page, size, withSub, globalFilter);
					Util.SaveFile(Cache, ms, withFile ? "temp.zip" : "temp.xlsx", "", token, (int)CESEnum_UploadFileStatus.Success, "", "", "");
#endif
				}
				finally
				{
					resetEvent.Set();
				}
			};
			Util.SaveFile(Cache, null, "", "", token);
			var t = new Thread(new ParameterizedThreadStart(ExportQry.Invoke));
			t.Start();

			resetEvent.WaitOne(2000, false);
			return Api(Util.FileResult(Cache, token));
		}

		private MemoryStream CreateListFileForExport(string rtId, string name, bool isAll = false, string sort = "", int order = 0, string grp = "", string filter = "", string kw = "", List<string> ids = null, bool attach = false, bool sysCol = false, bool isTodo = false, bool isDone = false, int wftId = 0, string globalFilter = "")
		{
			// The tick count keeps each export's picture and link folder separate. It is created
			// only when files are copied, and deleted after zipping.
			var dir = Path.GetFullPath(Util.SesWorkDir(st) + Path.DirectorySeparatorChar + "t" + DateTime.Now.Ticks);

			DataSet ds = new DataSet();

			//单据,四个表分别取
			var tabts = GetTmpTables(rtId);

			//取附加条件
			if (!string.IsNullOrEmpty(filter))
				filter = GetFilter(filter);

			//表间关联条件
			if (!string.IsNullOrEmpty(globalFilter))
			{
				// The first table returned by GetTmpTables is the main record table; the rest are
				// exported as sub tables keyed by the same record ids.
				var globalFilterDictionary = GetGlobalFilter(tabts[0].RtName, globalFilter);

				filter = tabts.AppendFilterConds(filter, globalFilterDictionary);
			}

			var hiddencols = "";
			ESRtTable rt = tabts[0];
			var dt = isAll ? GetRcForExport(rtId, ref hiddencols, sort, order, grp, filter, kw, "", attach ? Util.GetLinkFldNames(rt.Fields) : null, isTodo: isTodo, isDone: isDone, wftId: wftId, globalFilter: globalFilter) :
				GetRcForExport(rtId, ref hiddencols, sort, order, grp, filter, kw, string.Join(",", ids), attach ? Util.GetLinkFldNames(rt.Fields) : null, isTodo: isTodo, isDone: isDone, wftId: wftId, globalFilter: globalFilter);
			// When exporting everything, the ids are collected from the exported rows so the sub
			// tables match the main table.
			if (isAll)
				ids = dt.Rows.Cast<DataRow>().Select(r => r["_rcid"].ToString()).ToList();

			var exportSysCol = new List<string>();
			if (sysCol)
			{
				exportSysCol.Add("_rcid");
				if (rt.Style != CESEnum_TabStyle.unknown) exportSysCol.Add("_rn");
				if (rt.Style == CESEnum_TabStyle.byRow) exportSysCol.Add("_cn");
			}

			var impSetHidden = hiddencols.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
			// Columns starting with an underscore are dropped unless they are the requested system
			// columns or are listed in hiddencols.
			var removeCols = dt.Columns.Cast<DataColumn>().Where(c => c.ColumnName.StartsWith("_") && !exportSysCol.Contains(c.ColumnName) && !(impSetHidden.Contains(c.ColumnName) && !exportSysCol.Contains(c.ColumnName))).Select(c => c.ColumnName).ToList();
			foreach (var cName in removeCols)
			{
				dt.Columns.Remove(cName);
			}

			// Picture and link values are replaced after the column pruning, so only columns that
			// remain are resolved.
			DealPicLinkFldForExport(dt, rt.Fields, dir, !attach);
			dt.TableName = string.IsNullOrEmpty(rt.Alias) ? rt.Name : rt.Alias;
			ds.Tables.Add(dt);

			for (int i = 1; i < tabts.Count; i++)
			{
				rt = tabts[i];
				dt = GetSubForExport(rt, ids, sysCol, attach);
				DealPicLinkFldForExport(dt, rt.Fields, dir, !attach);
				dt.TableName = string.IsNullOrEmpty(rt.Alias) ? rt.Name : rt.Alias;
				ds.Tables.Add(dt);
			}

			DBHelper.LogAction(st, Util.GetString(mRm, "R83281", "导出数据清单"), Util.GetString(mRm, "R83281", "导出数据清单"), rtId, "", "", CESEnum_LogType.UserOperation);

			MemoryStream f = EsWeb.Utility.ExportUtil.Export2Excel(ds);
			if (attach)
			{
				Dictionary<string, MemoryStream> fs = new Dictionary<string, MemoryStream>();
				if (Directory.Exists(dir))
				{
					var fullPaths = Directory.GetFiles(dir, "*", SearchOption.AllDirectories);
					foreach (var fullPath in fullPaths)
					{
						// Zip entry names are the paths relative to dir, so subfolders are kept
						// inside the archive.
						fs.Add(fullPath.Substring(dir.Length), EsWeb.Utility.ExportUtil.GetMemoryStream(fullPath));
					}
				}

				// The workbook sits at the root of the zip, named by the Md5 of the token.
				fs.Add(name + ".xlsx", f);
				f = EsWeb.Utility.ExportUtil.Zip(fs);

				if (Directory.Exists(dir))
				{
					Directory.Delete(dir, true);
				}
			}

			return f;
		}

		private void DealPicLinkFldForExport(DataTable dt, ESRtFields flds, string dir, bool fileNameOnly)
		{
			// Columns whose names parse as field ids of picture-style fields. Names that are not
			// numbers give 0 and normally match no field.
			var picFlds = dt.Columns.Cast<DataColumn>().Where(c => flds.ItemById(ConvertHelper.ToInt32(c.ColumnName)) != null && new[] { CESEnum_SpecialBaseType.pic, CESEnum_SpecialBaseType.signature }.Contains(flds.ItemById(ConvertHelper.ToInt32(c.ColumnName)).SpecialBaseType)).Select(c => c.ColumnName);
			List<string> picIds = new List<string>();
			if (picFlds.Count() > 0)
			{
				foreach (DataRow r in dt.Rows)
				{
					foreach (var f in picFlds)
					{
						if (!string.IsNullOrEmpty(r[f].ToString()))
						{
							picIds.Add(r[f].ToString());
						}
					}
				}
			}

			//连接字段
			var laFlds = dt.Columns.Cast<DataColumn>().Where(c => flds.ItemById(ConvertHelper.ToInt32(c.ColumnName)) != null && new[] { CESEnum_SpecialBaseType.file, CESEnum_SpecialBaseType.files }.Contains(flds.ItemById(ConvertHelper.ToInt32(c.ColumnName)).SpecialBaseType)).Select(c => c.ColumnName);
			List<string> laIds = new List<string>();
			if (laFlds.Count() > 0)
			{
				foreach (DataRow r in dt.Rows)
				{
					foreach (var f in laFlds)
					{
						if (!string.IsNullOrEmpty(r[f].ToString()))
						{
							laIds.Add(r[f].ToString());
						}
					}
				}
			}

			// Each distinct id is looked up once. With fileNameOnly, cells get just the file name;
			// otherwise the files are copied into dir and cells get a LinkVal pointing at the
			// copied file.
			if (picIds.Count > 0 || laIds.Count > 0)
			{
				if (!fileNameOnly)
				{
					if (!Directory.Exists(dir))
						Directory.CreateDirectory(dir);
				}

				ESCasePic c = new ESCasePic(); c.Connect(st);
				if (picIds.Count > 0)
				{
					Dictionary<string, string> pics;
					if (fileNameOnly)
						pics = c.GetPicLinkFileName(CESEnum_PicOrLink.ePic, string.Join(",", picIds.Distinct()));
					else
						pics = c.GetPicsToLocal(string.Join(",", picIds.Distinct()), dir, false);

					foreach (DataRow r in dt.Rows)
					{
						foreach (var f in picFlds)
						{
							var tmp = r[f].ToString();
							if (!string.IsNullOrEmpty(tmp) && pics.ContainsKey(tmp))
							{
								if (fileNameOnly)
								{
									r[f] = pics[tmp];
								}
								else
								{
									r[f] = new EsWeb.Utility.ESWebCore.LinkVal()
									{
										No = tmp,
										Disp = tmp,
										Path = Path.GetFileName(pics[tmp])
									};
								}
							}
						}
					}
				}

				if (laIds.Count > 0)
				{
					var pts = new Dictionary<string, string>();
					Dictionary<string, string> laks;
					if (fileNameOnly)
						laks = c.GetPicLinkFileName(CESEnum_PicOrLink.eLink, string.Join(",", laIds.Distinct()));
					else
						laks = c.GetLinksToLocal(string.Join(",", laIds.Distinct()), dir, pts);

					foreach (DataRow r in dt.Rows)
					{
						foreach (var f in laFlds)
						{
							var tmp = r[f].ToString();
							if (fileNameOnly)
							{
								if (!string.IsNullOrEmpty(tmp) && laks.ContainsKey(tmp))
								{
									r[f] = laks[tmp];
								}
							}
							else
							{
								// A link cell is rewritten only if pts holds a display value for
								// it. laks is then indexed without a check, so it is expected to
								// hold the same key.
								if (!string.IsNullOrEmpty(tmp) && pts.ContainsKey(tmp))
								{
									r[f] = new EsWeb.Utility.ESWebCore.LinkVal()
									{
										No = tmp,
										Disp = pts[tmp],
										Path = Path.GetFileName(laks[tmp])
									};
								}
							}
						}
					}
				}
			}
		}
	}
}
