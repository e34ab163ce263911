/*
 * Serves the form-editing HTTP endpoints for an MbForm that is looked up by the posted key "kk":
 * saving a form and working out the next form to open, loading tree and popup list data, deleting
 * and undoing records, and uploading or unpacking attached files. The read endpoints first call
 * BindFormFldVals to copy the posted field values into the form. They then call
 * _SetFldValueWithFormValue for the target table and row before asking the form for data. An
 * upload passes through CheckFileLimit and is written under WorkDir, where it may be compressed
 * and watermarked before SetFile2Fld binds it to its field. Replies are wrapped with Api, using
 * code -1 and a message on failure.
 */
using System;
using System.IO;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Linq;
using System.Web;
using EsWeb.Models;
using EsWeb.Utility;
using System.Collections.Generic;
using System.Web.Mvc;
using System.Collections;
using System.Text;

namespace EsWeb.Controllers
{
	public partial class MbFormController : MbFormBaseController
	{
		/// <summary>
		/// Hands the save to _SaveForm and turns its out strings into the JSON reply. On failure, a
		/// message longer than 200 characters is replaced by a localized prefix followed by its
		/// first 50 characters.
		/// </summary>
		[HttpPost][Visitor]
		[ValidateInput(false)]
		public ApiResult SaveForm()
		{
			StateManager.log.log("call saveform");
			string errInfo = "";
			string fm2rccSavedIds = "";
			string arrTids = "";
			string subTaskRcIds = "";

			string subCaseInfos = "";

			string actionLogDesc = "";
			string isXmlmBase64 = "";
			string wiId = "";
			string subTaskJson = "";
			bool isFromOfflineFlow = false;
			int autoContinueMode = 0;
			bool fromGridSave = false;
			bool flowOperated = false;

			bool isOk = _SaveForm(out errInfo, out fm2rccSavedIds, out arrTids,
				 out actionLogDesc, out subTaskRcIds, out subCaseInfos, out isXmlmBase64, out wiId,
				 out isFromOfflineFlow, out autoContinueMode, out fromGridSave, out flowOperated);
			if (isOk)
			{
				if (!string.IsNullOrEmpty(subTaskRcIds))
				{
					List<object> tasks = new List<object>();
					// subTaskRcIds holds alternating rtId/rcId values split on '#' or '@'. For
					// example, "5#12@6#13" becomes [{rtId:5,rcId:12},{rtId:6,rcId:13}], which is
					// why the loop steps by two.
					string[] bf = subTaskRcIds.Split(new char[] { '#', '@' });
					for (int i = 0; i < bf.Length; i += 2)
					{
						var task = new { rtId = bf[i], rcId = bf[i + 1] };
						tasks.Add(task);
					}
					subTaskJson = Newtonsoft.Json.JsonConvert.SerializeObject(tasks);
				}

				// next form url
				string url = "";
				// Only the first comma-separated entry of wiId is used, read as "rcId:workItemId".
				if (wiId.Length > 0)
				{
					string taskId;
					string[] a = wiId.Split(',');
					string[] b = a[0].Split(':');
					if (b.Length > 0)
					{
						// With a work item id, the next URL opens that work item's task table for
						// record b[0], in a mode that lets the user send it back.
						if (b[1].Length > 0)
						{
							taskId = b[1];
							WxWorkItemsRepository r2 = new WxWorkItemsRepository(this.st);
							var r2i = r2.GetOneByWiId(taskId);
							var taskRep = new WfTaskRepository(this.st);
							var rt = taskRep.GetOne(r2i.TId);
							url = "/form-fill?rtId=" + rt.RtId + "&rcId=" + b[0] + "&op=1&wiId=" + b[1] + "&canUntreadWi=0";
						}
						else
						{
							// With an empty work item part, such as "12:", record 12 is looked up
							// as a case and reopened through its own rtId with u=1&d=1.
							taskId = b[0];
							var cRep = new cRepCaseRepo();
							cRep.Connect(this.st);
							var c = cRep.GetOne(taskId);
							url = "/form-fill?rtId=" + c.RtId + "&rcId=" + b[0] + "&op=1&u=1&d=1&undo=0";
						}
					}
				}
				return Api(new
				{
					subTask = ConvertHelper.ToJsonObj<object>(subTaskJson),
					subCaseInfos = subCaseInfos,
					m_open = isFromOfflineFlow ? 1 : 0,
					nextFormUrl = url,
					isXmlm = isXmlmBase64,
					result = fromGridSave ? 1 : 0,
					flowOperated = flowOperated
				});
			}
			else
			{
				return Api(-1, errInfo.Length <= 200? errInfo : (Util.GetString(mRm, "R80702", "操作失败") + " " + errInfo.Substring(0,50)));
			}
		}

		/// <summary>
		/// Rebuilds the form state from the post, then resolves the table owning rtfId. A result of
		/// 0 means the field is unknown, and the form's ErrInfo is returned. The row's own values
		/// are applied before GetTree, so the tree nodes reflect that row.
		/// </summary>
		[HttpPost][Visitor]
		public ApiResult GetTree()
		{
			ApiResult res;
			try
			{
				string kk = Request.Form["kk"];
				int rtfId = ConvertHelper.ToInt32(Request["rtfId"]);
				int rowIndex = ConvertHelper.ToInt32(Request["rowIndex"]);
				int treeId = MbFormHelper._GetIntParaFromPost(Request.Form, "treeId");
				var fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session);
				BindFormFldVals(fm);

				int rtId = fm.RttIdOf(rtfId);
				if (rtId == 0)
				{
					res = Api(-1, fm.ErrInfo.ToString());
					return res;
				}
				MbFormHelper._SetFldValueWithFormValue(Request.Form, fm, rtId, rowIndex, rtfId);

				var nodes = fm.GetTree(treeId, rtfId, rowIndex);
				res = Api(nodes);
			}
			catch (Exception e)
			{
				res = Api(-1, e.Message);
			}
			return res;
		}

		/// <summary>
		/// Applies main-table values first (table 0, row -1). For each detail table (RttId &gt; 0)
		/// whose "rowIndex-&lt;RttId&gt;" is posted, that value is the highest row index, and rows
		/// 0..len inclusive are read from keys "F&lt;rtfId&gt;-&lt;row&gt;". For example,
		/// rowIndex-7=2 reads rows 0, 1 and 2. int.Parse throws on a non-numeric count, which the
		/// calling endpoints turn into Api(-1).
		/// </summary>
		private void BindFormFldVals(MbForm fm)
		{
			MbFormHelper._SetFldValueWithFormValue(Request.Form, fm, 0, -1, 0);
			var rttList = fm.Tables.Values.Where(t => (t.RttId > 0));
			foreach (IESFormTable t in rttList)
			{
				if (Request.Form.ContainsKey("rowIndex-" + t.RttId))
				{
					var len = int.Parse(Request.Form["rowIndex-" + t.RttId]);
					if (t.LayoutStyle == 4)//LaySL_Date=4 日期横排布局
					{
						// The cross layout's row count is set from the posted count before the row
						// values are written.
						fm.UpdCrossRowNum(t.RttId, len);
					}
					for (int i = 0; i <= len; i++)
					{
						foreach (RtFld fld in t.Flds())
						{
							// Picture fields are skipped here; their values come from uploads
							// rather than form posts.
							if (fld.SpecialBaseType != CESEnum_SpecialBaseType.pic && fld.BaseType != CESEnum_BaseType.esBaseTypePic)
							{
								string k = "F" + fld.RtfId + "-" + i;
								if (Request.Form.ContainsKey(k))
								{
									var v = Request.Form[k];
									t.SetFldValue(v, fld.RtfId, i);
									// MaxRn grows to one past the highest row that received a
									// value, e.g. writing row 2 makes it at least 3.
									if (t.MaxRn < i + 1)
										t.MaxRn = i + 1;
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Returns one page of the popup selection list for field rtfId at rowIndex, filtered by
		/// search text, tree name and the optional filters.
		/// </summary>
		[HttpPost][Visitor]
		[ValidateInput(false)]
		public ApiResult PopList(bool first = false, List<MbListFilter> filters = null)
		{
			ApiResult res;
			try
			{
				string kk = Request["kk"];
				int rtfId = ConvertHelper.ToInt32(Request["rtfId"]);
				var rowIndex = ConvertHelper.ToInt32(Request["rowIndex"]);
				int stdId = MbFormHelper._GetIntParaFromPost(Request.Form, "stdId");
				int page = ConvertHelper.ToInt32(Request["page"]);
				string search = Request.Form["search"];
				string treeName = Request.Form["treeName"];
				var fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session);
				BindFormFldVals(fm);

				int rtId = fm.RttIdOf(rtfId);
				if (rtId == 0)
				{
					res = Api(-1, fm.ErrInfo.ToString());
					return res;
				}
				// When "expend" is "true", the main-table values are also applied for this row
				// before the detail-table values.
				if (Request.Form["expend"] == "true")
				{
					MbFormHelper._SetFldValueWithFormValue(Request.Form, fm, 0, rowIndex, rtfId);
				}
				MbFormHelper._SetFldValueWithFormValue(Request.Form, fm, rtId, rowIndex, rtfId);

				var picFlds = new List<string>();
				var objs = fm.GetList(stdId, rtfId, rowIndex, page, search, treeName, Request.Form["imgflds"], first, picFlds, filters);
				// GetList fills picFlds with any picture fields in the list, and their paths are
				// merged into the reply as extPicPaths.
				if (picFlds.Count > 0)
				{
					var extPicPaths = GetPicFldPath(picFlds);
					objs = objs.Mixin(new { extPicPaths = extPicPaths });
				}

				res = Api(objs);
			}
			catch (Exception e)
			{
				res = Api(-1, e.Message);
			}
			return res;
		}


		/// <summary>
		/// Loads the form definition for rtId on the current connection. If Delete fails, the
		/// form's own error number is passed through instead of -1.
		/// </summary>
		[HttpPost]
		public ApiResult DeleteForm(string rtId, string rcId)
		{
			ApiResult res = null;
			try
			{
				MbForm form = new MbForm(rtId, thisConn, HttpContext);

				if (!form.Delete(rcId))
				{
					res = Api(form.ErrInfo.ErrNumber, form.ErrInfo.ToString());
				}
				else
				{
					res = Api();
				}
			}
			catch (Exception e)
			{
				res = Api(-1, e.Message);

			}
			return res;
		}

		[HttpPost]
		public ApiResult UndoForm(string wiId, string rcId)
		{
			ApiResult res = null;
			try
			{
				MbForm form = new MbForm("", thisConn, HttpContext);
				if (!form.Undo(wiId, rcId))
				{
					res = Api(-1, form.ErrInfo.ToString());
				}
				else
				{
					res = Api();
				}
			}
			catch (Exception e)
			{
				res = Api(-1, e.Message);

			}
			return res;
		}
		/// <summary>
		/// Pairs wiIds and rcIds by position, e.g. "a,b" with "1,2" undoes (a,1) then (b,2). It
		/// stops at the first failed undo and returns that error. If the two lists differ in
		/// length, no undo runs and Api() is returned.
		/// </summary>
		public ApiResult UndoFormBatch(string wiIds, string rcIds)
		{
			ApiResult res = null;
			try
			{
				string[] wiIdArr = wiIds.Split(',');
				string[] rcIdArr = rcIds.Split(',');
				if (wiIdArr.Length == rcIdArr.Length)
				{
					MbForm form = new MbForm("", thisConn, HttpContext);
					for (int i = 0; i < wiIdArr.Length; i++)
					{
						if (!form.Undo(wiIdArr[i], rcIdArr[i]))
						{
							res = Api(-1, form.ErrInfo.ToString());
							return res;
						}
					}

				}
				res = Api();
			}
			catch (Exception e)
			{
				res = Api(-1, e.Message);

			}
			return res;
		}
		/// <summary>
		/// Returns false with msg set when the upload is too large or has a disallowed extension.
		/// Link fields are checked against the "Link" limit and all other fields against "pic".
		/// </summary>
		private bool CheckFileLimit(int rtfId, HttpPostedFileBase file, ref string msg, ref int fileSize)
		{
			var rtfRep = new ESRtFieldRepo();
			rtfRep.Connect(st);
			var fld = rtfRep.GetOne(rtfId);
			//此参数一般是RtField属性中的属性上传文件大小
			string sizeLimit = fld.FileSizeLimit;
			string ext = fld.FileExt;
			var repo = new ESHomeRepo();
			repo.Connect(st);
			var hm = repo.GetOne(true);
			string compressLimitStr = "";
			var fileName = file.FileName;
			var r = hm.CheckFileLimit((int)file.Length(), fld.BaseType != CESEnum_BaseType.esBaseTypeLink ? "pic" : "Link", fld.FileSizeLimit);
			if (r == false)
			{
				// Error 55604 on an image whose field allows auto-compress does not reject the
				// upload. Instead, fileSize is set to the compression target, so UploadFile
				// shrinks the saved image.
				if (hm.ErrNumber == 55604 && fld.AutoCompress && Regex.IsMatch(file.FileName, "(bmp|jpg|jpeg|png|gif)$", RegexOptions.IgnoreCase))
				{
					// The compression target is the field's own limit, except for a link field
					// with no limit, which falls back to the home setting AttLimit.
					compressLimitStr = fld.BaseType != CESEnum_BaseType.esBaseTypeLink || !string.IsNullOrEmpty(sizeLimit) ? sizeLimit : hm.AttLimit;
					fileSize = Util.GetFileSizeLimit(compressLimitStr);
					msg = hm.ErrDescription;
				}
				else
				{
					msg = hm.ErrDescription;
					return false;
				}
			}
			if (!string.IsNullOrEmpty(ext))
			{
				// FileExt "jpg, PNG" becomes ".jpg" and ".png", which are compared with the
				// upload's lower-cased extension.
				var arrExt = ext.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(e => "." + e.Trim().ToLower());
				if (!arrExt.Contains(Path.GetExtension(file.FileName).ToLower()))
				{
					msg = string.Format(Util.GetString(mRm, "R586", "请选择文件类型为\u00A0{0}\u00A0的文件"), ext);
					return false;
				}
			}
			return true;
		}
		[Visitor]
		public ApiResult UploadFile(HttpPostedFileBase file, string kk, int rtfId, int rowIndex = 0)
		{
			if (file == null)
				return Api(-1, mRm.GetString("R84273"));
			var ret = new ApiResult();
			string url = "";
			var fname = "";
			string fid = "";
			string filePath = "";
			string filePath2 = "";
			try
			{
				var fileSize = 0;
				var msg = "";
				// If the limit check throws, fileSize stays 0, so the upload continues without
				// compression.
				try {
					if (!CheckFileLimit(rtfId, file, ref msg, ref fileSize))
					{
						ret = Api(-1, msg);
						return ret;
					}
				}
				catch { }
				CESEnum_BaseType kind = CESEnum_BaseType.esBaseTypeString;
				CESEnum_SpecialBaseType skind = CESEnum_SpecialBaseType.num;
				MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session);


				var fo = new MbFuncInfoRepository();
				fo.Connect(this.st);
				var funcInfo = fo.GetFuncInfoByLinkId(fm.MbFormProp.RtId);

				// Applies only to text watermarks (Type 0) whose use range contains "3". Each
				// <key> is replaced with the user's info, and each <T{RttId}.F{RtfId}> with that
				// field's current value.
				if (funcInfo.WaterMarkingUseType > 0 && funcInfo.WaterMarkingUseRange.IndexOf("3") != -1 && funcInfo.ESWaterMarking != null && funcInfo.ESWaterMarking.WaterMarking.Type == 0)//水印种类不为图片
				{
					var userInfo = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
					var user = new cESM();
					user.Connect(this.st);
					user.getUserInfo(ref userInfo, this.st.loginInfo.userId, true);//获取用户信息
					foreach (var item in userInfo.Keys)
					{
						funcInfo.ESWaterMarking.WaterMarking.Word = funcInfo.ESWaterMarking.WaterMarking.Word.Replace("<" + item + ">", userInfo[item].ToString());
					}
					foreach (IESFormTable t in fm.MbFormData.FormTables.Values)
					{
						for (var fldIndex = 0; fldIndex < t.FldNum; fldIndex++)
						{
							RtFld fld = t.Flds(fldIndex);
							string str = "T" + t.RttId + ".F" + fld.RtfId;
							str = "<" + str + ">";
							funcInfo.ESWaterMarking.WaterMarking.Word = funcInfo.ESWaterMarking.WaterMarking.Word.Replace(str, t.FldValue(fld.RtfId));
						}
					}
					// Any <T...> placeholder left unmatched is removed from the watermark text.
					var reg = new Regex("\\<T.*?\\>", RegexOptions.Multiline);
					funcInfo.ESWaterMarking.WaterMarking.Word = reg.Replace(funcInfo.ESWaterMarking.WaterMarking.Word, "");
				}

				try
				{
					if (Util.IsForbiddonUploadFile(file.FileName))
					{
						ret = Api(-1, "forbidden 403", null, 403);
                        return ret;
					}
					// Takes the base and special type of the field being uploaded to. These stay
					// string/num if no table has rtfId.
					foreach (IESFormTable t in fm.Tables.Values)
					{
						foreach (RtFld fld in t.Flds().Where(f => (f.RtfId == rtfId)))
						{
							kind = fld.BaseType;
							skind = fld.SpecialBaseType;
							bool multiRec = t.MultiRecords;
						}
					}
					// The random prefix keeps uploads with the same file name from overwriting
					// each other in WorkDir.
					fid = Pubfunc.RandomNo();
					fname = file.FileName;
					if (kind == CESEnum_BaseType.esBaseTypePic)
					{
						filePath = fid + "_" + Path.GetFileName(file.FileName);
					}
					else if (kind == CESEnum_BaseType.esBaseTypeLink)
					{
						filePath = fid + "_" + Path.GetFileName(file.FileName);
					}
					//PopupImage
					if (skind == CESEnum_SpecialBaseType.pic)
					{
						var tmp = kk + "_" + rtfId + "_" + rowIndex;
						filePath2 = WorkDir + Path.DirectorySeparatorChar + tmp + Path.DirectorySeparatorChar + Path.GetFileName(file.FileName);
						if (!Directory.Exists(Path.GetDirectoryName(filePath2)))
						{
							Directory.CreateDirectory(Path.GetDirectoryName(filePath2));
						}
						file.SaveAs(filePath2);
						// fileSize is above 0 only when CheckFileLimit accepted an oversize image
						// for compression.
						if (fileSize > 0 
							&& !Util.CompressImage(filePath2, fileSize))
						{
							ret = Api(-1, msg);
							return ret;
						}

						url = Util.MakeRelative(filePath2);
						return ret = Api(new
						{
							zx = true,
							url = url,
							fname = Path.GetFileName(file.FileName)
						});
					}

					filePath2 = WorkDir + Path.DirectorySeparatorChar + filePath;
					file.SaveAs(filePath2);
					if (fileSize > 0
						&& !Util.CompressImage(filePath2, fileSize))
					{
						ret = Api(-1, msg);
						return ret;
					}
					
					// Picture fields get the watermark drawn over the saved image at its full
					// width and height, and the result is written back to filePath2. For an image
					// watermark (Type 1), the overlay is loaded from w.ImagePath.
					if (kind == CESEnum_BaseType.esBaseTypePic && funcInfo.WaterMarkingUseType > 0 && funcInfo.WaterMarkingUseRange.IndexOf("3") != -1 && funcInfo.ESWaterMarking != null)
					{
						using (var imageMem = EsWeb.Utility.ExportUtil.GetMemoryStream(filePath2))
						using (Bitmap bgImage = new Bitmap(imageMem))
						{
							using (Graphics g = Graphics.FromImage(bgImage))
							{
								var w = funcInfo.ESWaterMarking.WaterMarking;
								string imgFileName = w.ImagePath;
								if (w.Type == 1 && !string.IsNullOrEmpty(imgFileName))
								{
									using (var imageMem2 = EsWeb.Utility.ExportUtil.GetMemoryStream(imgFileName))
									{
										w.Image = new Bitmap(imageMem2);
									}
								}
								w.Height = bgImage.Height;
								w.Width = bgImage.Width;
								w.Create(g);
							}
							bgImage.Save(filePath2);
						}
					}
					// lastModified is taken as milliseconds after the Unix epoch in local time;
					// 86400000 gives 1970-01-02. It sets the saved file's write time.
					if (!string.IsNullOrEmpty(Request["lastModified"]) && long.TryParse(Request["lastModified"], out long lastModified))
					{
						DateTime startTime = TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1));
						DateTime lastModifiedTime = startTime.AddMilliseconds(lastModified);
                        var fInfo = new FileInfo(filePath2);
                        fInfo.LastWriteTime = lastModifiedTime;
                    }
                    // Picture fields reply with the web-relative path, while link fields reply
                    // with only the original file name.
                    if (kind == CESEnum_BaseType.esBaseTypePic)
					{
						url = Util.MakeRelative(filePath2);
					}
					else if (kind == CESEnum_BaseType.esBaseTypeLink)
					{
						url = Path.GetFileName(file.FileName);
					}
					// Binds the saved file to the field at rowIndex. If binding fails, the form's
					// error description is returned.
					if (!fm.SetFile2Fld(filePath2, rtfId, rowIndex, "", fname))
					{
						ret = Api(-1, fm.ErrInfo.ErrDescription);
						return ret;
					}
				}
				catch (Exception e)
				{
					ret = Api(-1, e.Message);
					return ret;
				}
				ret = Api(new
				{
					url = url,
					fid = fid
				});
			}
			catch (Exception e)
			{
				ret = Api(-1, e.Message);
			}
			return ret;
		}
		/// <summary>
		/// _UpdateMultiFileFld applies the posted json to the field and sets filePath. An empty
		/// path gives a reply of empty strings. Otherwise url and path both hold the relative path.
		/// </summary>
		[HttpPost][Visitor]
		public ApiResult SaveMultiFile()
		{
			var kk = Request["kk"];
			var rtfId = ConvertHelper.ToInt32(Request["rtfId"]);
			var rowIndex = ConvertHelper.ToInt32(Request["rowIndex"]);
			var json = Request["json"];
			var apiHelper = new ESWeb10.DataRequestCalToMb();
			var fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session);

			var filePath = "";
			MbFormHelper._UpdateMultiFileFld(fm, rtfId, rowIndex, json, kk, ref filePath);
			string displayPath = "";
			if (string.IsNullOrWhiteSpace(filePath))
			{
				return Api(new
				{
					url = "",
					fname = "",
					path = ""
				});
			}
			displayPath = Util.MakeRelative(filePath);
			return Api(new
			{
				url = Util.MakeRelative(filePath),
				fname = Path.GetFileName(filePath),
				path = displayPath
			});
		}

		/// <summary>
		/// Both paths are made absolute, and the root gets a trailing separator so that "C:\work"
		/// does not match "C:\work2\x". An empty folder means the current directory, and the
		/// comparison ignores case.
		/// </summary>
		private static bool IsInsideFolder(string folder, string path)
		{
			var root = Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
			return Path.GetFullPath(path).StartsWith(root, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// Creates the parent folder, then copies the entry in 12040-byte chunks. OpenOrCreate does
		/// not truncate, so the caller only uses it when the file does not exist yet.
		/// </summary>
		private void SaveEntry(ICSharpCode.SharpZipLib.Zip.ZipFile zip, ICSharpCode.SharpZipLib.Zip.ZipEntry ze, string path)
		{
			if (!Directory.Exists(Path.GetDirectoryName(path)))
			{
				Directory.CreateDirectory(Path.GetDirectoryName(path));
			}
			using (FileStream fs = new FileStream(path, FileMode.OpenOrCreate))
			{
				byte[] buffer = new byte[12040];
				var stream = zip.GetInputStream(ze);
				int i = 0;
				while ((i = stream.Read(buffer, 0, buffer.Length)) > 0)
				{
					fs.Write(buffer, 0, i);
				}
			
				stream.Close();
				fs.Close();
			}
		}
		[Visitor]
		public ApiResult GetMultiFiles(string linkno, string kk="", string src="")
		{

			// Files are extracted into a folder named by linkno, or by "t" plus the current ticks
			// when no linkno is given. curPath is the work folder from "chart" onward plus that
			// folder.
			string path = string.IsNullOrEmpty(linkno) ? ("t" + DateTime.Now.Ticks) : linkno;
			var ret = new ApiResult();
			var attArr = new List<object>();
			var destPath = Path.Combine(st.loginInfo.workDir.Substring(st.loginInfo.workDir.IndexOf("chart")), path);
			try
			{
				var sPath = "";
				// The archive comes from linkno through picToLocal when given; otherwise it comes
				// from the src URL, which gets a leading "/" if it starts with "chart/".
				if (!string.IsNullOrWhiteSpace(linkno))
				{
					var pRepo = new cESM();
					pRepo.Connect(thisConn.m_stateForEsCore3);
					sPath = pRepo.picToLocal(linkno, 2);
					if (string.IsNullOrEmpty(sPath))
					{
						EchoError(pRepo);
					}


				}
				else if (!string.IsNullOrWhiteSpace(src))
				{
					if (src.StartsWith("chart/"))
					{
						src = "/" + src;
					}
					sPath = UrlToServerFilePath(src);
				}

				if (string.IsNullOrEmpty(sPath))
				{
					ret = Api(new
					{
						files = attArr,
						curPath = destPath
					});
					return ret;
				}
				if (!System.IO.File.Exists(sPath))
				{
					throw new FileNotFoundException();
				}
				var zip = new ICSharpCode.SharpZipLib.Zip.ZipFile(sPath);
				foreach (ICSharpCode.SharpZipLib.Zip.ZipEntry ze in zip)
				{
					if (ze.IsFile)
					{
						var path2 = Path.Combine(st.loginInfo.workDir, path, ze.Name);
						// Entries whose path resolves outside the work folder or the target
						// folder, such as "../x", are skipped and not listed.
						if (!IsInsideFolder(st.loginInfo.workDir, path2) || !IsInsideFolder(Path.Combine(st.loginInfo.workDir, path), path2))
						{
							continue;
						}
						attArr.Add(new
						{
							fname = ze.Name,
							fsize = ze.Size,
							fpath = Util.MakeRelative(Pubfunc.FileSpec(st.loginInfo.workDir + Path.DirectorySeparatorChar + path, ze.Name))
						});
						// Files already extracted by an earlier call are listed but not written
						// again.
						if (!System.IO.File.Exists(path2))
						{//保存文件
							SaveEntry(zip, ze, path2);
						}
					}
				}
				zip.Close();
			}
			catch (Exception)
			{
			}
			ret = Api(new
			{
				files = attArr,
				curPath = destPath
			});

			return ret;
		}
		[HttpPost][Visitor]

		public ApiResult DownloadLinkFile(string linkno, string c="", string src="")
		{
			try
			{
				// An id that does not start with "P" or "L" is first matched against local files
				// named "<id>_*", the same "<id>_name" pattern UploadFile uses for saved files.
				if (!linkno.StartsWith("P") && !linkno.StartsWith("L"))
				{//当前可能是数据库里的id,从本地查找文件
					var fs = Directory.GetFiles(st.loginInfo.workDir, linkno + "_*");
					if (fs.Length > 0)
					{
						return Api(new { fpath = Util.MakeRelative(fs[0]) });
					}
				}
				cESM pRepo = new cESM();
				pRepo.Connect(this.st);

				var sp = pRepo.picToLocal(linkno, 2);
				// An empty local path is passed to EchoError with the repository.
				if (string.IsNullOrEmpty(sp))
				{
					EchoError(pRepo);
				}
				var url = Util.MakeRelative(sp);
				return Api(new { fpath = url });

			}
			catch (Exception e)
			{
				return Api(-1, e.Message);
			}
		}

		/// <summary>
		/// Prepares the form and row as GetTree does, then has the form fill the standard list id,
		/// name and auto-search settings for the field.
		/// </summary>
		[HttpPost][Visitor]
		public ApiResult GetDynamicStdName()
		{
			try
			{
				var kk = Request["kk"];
				var rtfId = ConvertHelper.ToInt32(Request["rtfId"]);
				var rowIndex = ConvertHelper.ToInt32(Request["rowIndex"]);
				var fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session);
				BindFormFldVals(fm);

				int rtId = fm.RttIdOf(rtfId);
				if (rtId == 0)
				{
					return Api(-1, fm.ErrInfo.ToString());
					
				}
				MbFormHelper._SetFldValueWithFormValue(Request.Form, fm, rtId, rowIndex, rtfId);

				string stdName = "";
				int stdId = 0;
				int autoSearchConds = 0;
				int autoSearchCondsNum = 0;
				if (!fm.GetDynamicStdName(rtfId, rowIndex, ref stdId, ref stdName, ref autoSearchConds, ref autoSearchCondsNum))
				{
					return Api(-1, fm.ErrInfo.ErrDescription);
				}
				return Api(new
				{
					stdId,
					stdName,
					autoSearchConds,
					autoSearchCondsNum
				});
			}
			catch (Exception e)
			{
				return Api(-1, e.Message);
			}
		}

		/// <summary>
		/// Makes two GetUserList calls. "Dept" supplies userInfos and the department classInfos,
		/// and "Role" supplies the role classInfos. On an exception, errMsg ends up as the full
		/// exception text, which is also logged.
		/// </summary>
		private bool _GetAllUsersInfo(int position, ref string userInfos, ref string deptInfos, ref string roleInfos, ref string errMsg)
		{
			Hashtable h = new Hashtable();
			try
			{
				string kk = Request.Form["kk"];
				var fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session);
				h = fm.GetUserList("Dept", "", position);
				userInfos = h["userInfos"].ToString();
				deptInfos = h["classInfos"].ToString();


				h = fm.GetUserList("Role", "", position);
				roleInfos = h["classInfos"].ToString();
				return true;
			}
			catch (Exception e)
			{
				errMsg = e.Message;
				errMsg = e.ToString();
				StateManager.log.log("_saveform failed: " + errMsg);
				return false;
			}
		}
	}
}
