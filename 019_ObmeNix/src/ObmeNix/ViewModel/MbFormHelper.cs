/*
 * Static helpers that controllers call to work with forms held in the session; the class has no
 * fields and keeps no state of its own. A request usually gets its form with _GetCurrentFm, which
 * looks it up by kk and binds the current HttpContext to it. It then copies posted values into the
 * form's tables with _SetFldValueWithFormValue, which hands multi-file fields to
 * _UpdateMultiFileFld to pack their files into a zip on disk. HasFunc and HasFuncNotWithUser check
 * functions through MbFuncInfoRepository, and _GetIntParaFromPost reads integer parameters from a
 * post.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.SessionState;
using ObmeNix.Models;
using System.Collections.Specialized;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using Newtonsoft.Json;

namespace ObmeNix.ViewModel
{
	/// <summary>
	/// session中保存的是spFormInfoProc，指向实际的表单。接口是IESForm
	/// modelId保存到session中的，
	/// fmId用于客户端页面上使用，不考虑安全性。是本次http请求使用的id
	/// </summary>
	/// <remarks>
	/// 设计原则：本类用于在控制器类中辅助工作，尽量写成静态的，本类不要保存任何数据(不要使用任何类的非静态成员变量)
	/// </remarks>
	internal class MbFormHelper
	{
		/// <summary>
		/// 判断当前用户，是否有创建新单据的权限
        /// 需要传递rtId
		/// </summary>
		/// <param name="rtId"></param>
		/// <returns></returns>
		public static bool HasFunc(string rtId, CESTypeConnState st)
        {
            // A null or empty rtId counts as no permission, and the repository is never queried.
            if (rtId == null || rtId == "")
            {
                return false;
            }

            // The repository is built on the same connection state, and the user id comes from
            // st.loginInfo.
            MbFuncInfoRepository pred = new MbFuncInfoRepository(st);
			return pred.UserHasHunc(rtId, st.loginInfo.userId);

        }
		/// <summary>
		/// 检查功能是否存在
		/// 需要传递rtId
		/// </summary>
		/// <param name="rtId"></param>
		/// <param name="st"></param>
		public static bool HasFuncNotWithUser(string rtId, CESTypeConnState st)
		{
			if(rtId == null || rtId == "") {
				return false;
			}

			MbFuncInfoRepository pred = new MbFuncInfoRepository(st);
			// Unlike HasFunc, this only checks that a function linked to rtId exists; the current
			// user is ignored.
			MbFuncInfo funcInfo = pred.GetFuncInfoByLinkId(rtId);
			if(funcInfo == null) {
				return false;
			}

			return true;

		}

		/// <summary>
		/// 获取当前的表单
		/// 根据fmId和session中保存的，刷新一下context，返回本次请求使用的session中的MbForm，并刷新了httpcontext
		/// </summary>
		/// <param name="kk"></param>
		/// <returns></returns>
		public static MbForm _GetCurrentFm(string kk, HttpContext ctx, HttpSessionState ses) {
			// A missing form is logged with the session id and thrown as ESProgException, so
			// callers always get a non-null form.
			MbForm fm = StateManager.Forms(kk, ses);
			if(fm == null) {
				StateManager.log.log("找不到表单数据，用于控制器Caller页面的，传入的kk=" + kk + "，当前的session:" + ses.SessionID);
				throw new ESProgException("找不到表单数据，用于控制器Caller页面的，传入的" + kk + "为:");
			}

			//每次用上都会刷新，捆绑本次web请求的httpcontext到这个类实例中
			//这样在调用值变化之类的业务逻辑类的时候，能用到本次请求的那套东西了
			fm.BindContext(ctx);

			return fm;
		}
		/// <summary>
		/// 将原生form中的值，设置到fm中，对fld结点
		/// </summary>
		/// <param name="requestForm"></param>
		/// <param name="fm"></param>
		/// <param name="rttId"></param>
		/// <param name="rowIndex"></param>
		/// <param name="excepRtfId">排除的Rtfid</param>
		public static void _SetFldValueWithFormValue(NameValueCollection requestForm, MbForm fm, int rttId = 0, int rowIndex = -1, int excepRtfId = 0) {
			string fmkey = "";
			string careValue = "";
			// rttId 0 writes only single-record tables, reading keys "fm_<RtfId>"; any other rttId
			// writes tables with that RttId, reading keys "tableRow_fm_<RtfId>", e.g. RtfId 15
			// gives "tableRow_fm_15".
			if(rttId == 0) {
				foreach(IESFormTable t in fm.Tables.Values.Where(x => !x.MultiRecords)) {
					foreach(RtFld fld in t.Flds().Where(x => x.RtfId != excepRtfId)) {
						fmkey = "fm_" + fld.RtfId;
						// An editable dropdown that posted "<key>_tx" is read from that key
						// instead, e.g. "fm_15_tx" rather than "fm_15".
						if(fld.UiProp.InputDsType == CESEnum_InputDsType.dropdown && !fld.UiProp.Readonly && requestForm.AllKeys.Contains(fmkey + "_tx")) {
							//说明选项控件变成了输入型的下拉框
							fmkey = fmkey + "_tx";
						}
						// A multi-file field is updated only when "<key>_multifile" is posted; its
						// JSON comes from the shared "tableRow" value and its folder name from
						// "<key>_kk", and single-record tables always use row 0.
						if(fld.SpecialBaseType == CESEnum_SpecialBaseType.multifile) {//多文件控件取值特殊处理
							if(requestForm.AllKeys.Contains(fmkey + "_multifile")) {
								string json = requestForm["tableRow"];
								string kk = requestForm[fmkey + "_kk"];
								_UpdateMultiFileFld(fm, fld.RtfId, 0, json, kk);
							}
						} else if(requestForm.AllKeys.Contains(fmkey)) {
							careValue = requestForm[fmkey];
							t.SetFldValue(careValue, fld.RtfId);
						}
					}

				}
			} else {
				int rowIdx = rowIndex;
				foreach(IESFormTable t in fm.Tables.Values.Where(x => x.RttId == rttId)) {
					// rowIndex -1 appends a new row to each matching table and fills it; any other
					// value overwrites that row.
					if(rowIndex == -1) {
						rowIdx = t.AddRow();
					}
					foreach(RtFld fld in t.Flds().Where(x => x.RtfId != excepRtfId)) {
						fmkey = "tableRow_fm_" + fld.RtfId;
						if(fld.UiProp.InputDsType == CESEnum_InputDsType.dropdown && !fld.UiProp.Readonly && requestForm.AllKeys.Contains(fmkey + "_tx")) {
							//说明选项控件变成了输入型的下拉框
							fmkey = fmkey + "_tx";
						}
						if(fld.SpecialBaseType == CESEnum_SpecialBaseType.multifile) {//多文件控件取值特殊处理
							if(requestForm.AllKeys.Contains(fmkey + "_multifile")) {
								string json = requestForm["tableRow"];
								string kk = requestForm[fmkey + "_kk"];
								_UpdateMultiFileFld(fm, fld.RtfId, rowIdx, json, kk);
							}
						} else if(requestForm.AllKeys.Contains(fmkey)) {
							careValue = requestForm[fmkey];
							t.SetFldValue(careValue, fld.RtfId, rowIdx);
						}
					}

				}
			}
		}

		/// <summary>
		/// 多文件控件设置值
		/// </summary>
		/// <param name="fm"></param>
		/// <param name="rtfId"></param>
		/// <param name="index"></param>
		/// <param name="json"></param>
		/// <param name="kk"></param>
		public static void _UpdateMultiFileFld(MbForm fm, int rtfId, int index, string json, string kk) {
			// Empty JSON, or JSON with changed false, leaves the field untouched.
			if(string.IsNullOrEmpty(json)) {
				return;
			}
			var definition = new { changed = false, list = new List<string>(), path = "" };
			var v = JsonConvert.DeserializeAnonymousType(json, definition);
			if(v.changed) {
				// An empty list clears the field.
				if(v.list.Count == 0) {
					fm.SetFldValue("", rtfId, index);
				} else {
					// kk becomes part of a folder path, so it must be a plain name.
					if(!string.IsNullOrEmpty(kk) && !_IsPlainFileName(kk)) {
						throw new ESProgException("参数kk不是有效的名称");
					}
					// New uploads are looked for in a temp folder per kk, field and row, which is
					// created if missing and also receives the zip.
					string path1 = HttpContext.Current.Server.MapPath(CSTUploadFilePath.VTempPath + kk + @"/rtfid" + rtfId + @"/" + index + @"/");

					if(!Directory.Exists(path1)) {
						Directory.CreateDirectory(path1);
					}

					// Existing files come from v.path only when it maps inside the temp upload
					// root; otherwise path1 is used.
					string path3 = HttpContext.Current.Server.MapPath(v.path) + @"/";
					//已有的文件只从临时上传目录（GetMultiFiles解压到的目录）取
					if(!Controllers.FormController._IsUnderFolder(path3, HttpContext.Current.Server.MapPath(CSTUploadFilePath.VTempPath))) {
						path3 = path1;
					}

					string text = string.Join(",", v.list.ToArray());
					string subtext = string.Format(",共{0}个文件", v.list.Count);
					// Example: 3 files give subtext ",共3个文件" of 6 chars, so long text is cut to 91
					// chars plus "...", making 100 with the subtext.
					if(text.Length > 100) {
						text = text.Substring(0, 100 - subtext.Length - 3) + "...";
					}

					// The tick count names the zip and is passed to SetFile2Fld with the display
					// text.
					string str = DateTime.Now.Ticks.ToString();
					string zipToPath = path1 + str + @".zip";
					ZipFile zipfile = ZipFile.Create(zipToPath);
					zipfile.BeginUpdate();
					for(int i = 0; i < v.list.Count; i++) {
						// Each name is taken from path1 first, then path3; non-plain names and
						// files found in neither folder are skipped, so the zip can hold fewer
						// files than the count shown.
						if(!_IsPlainFileName(v.list[i])) {
							continue;
						}
						if(File.Exists(path1 + v.list[i])) {
							zipfile.Add(path1 + v.list[i], v.list[i]);
						} else if(File.Exists(path3 + v.list[i])) {
							zipfile.Add(path3 + v.list[i], v.list[i]);
						}
					}
					zipfile.CommitUpdate();
					zipfile.Close();
					fm.SetFile2Fld(zipToPath, rtfId, index, str, text + subtext);
				}
			}
		}

		/// <summary>
		/// 判断是否为单纯的文件名(不含目录部分)
		/// </summary>
		/// <param name="name"></param>
		/// <returns></returns>
		private static bool _IsPlainFileName(string name) {
			// Path.GetInvalidFileNameChars includes the path separators, so a plain name cannot
			// point into another folder.
			return !string.IsNullOrEmpty(name)
				&& name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0
				&& name != "." && name != "..";
		}

		/// <summary>
		/// 提取参数的int，假定后缀为_tx
		/// </summary>
		/// <param name="paraName"></param>
		/// <returns></returns>
		public static int _GetIntParaFromPost(NameValueCollection requestForm, string paraName) {
			string v = requestForm[paraName];
			// Replace removes every "_tx", e.g. "12_tx" gives 12.
			if(v != null && v.EndsWith("_tx")) {
				//开启了输入模式
				v = v.Replace("_tx", "");
			}
			int intV = -1;
			// A missing or non-integer value throws instead of returning a default.
			if(!int.TryParse(v, out intV)) {
				throw new ESProgException("参数" + paraName + "必须是整数");
			}
			return intV;
		}

	}//end class
}//end ns
