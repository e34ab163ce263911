/*
 * Holds the plain data classes that describe a mobile form's layout: action bars and buttons,
 * parts and their items, ranges, list specs, triggers, task and table field lists, and KPI
 * definitions. Most of them are bags of public fields with defaults, filled from runtime table and
 * field metadata or from query fields. Alongside them sits a static helper that works on a form
 * stored in session state. `_GetCurrentFm` looks the form up by key and binds it to the request.
 * `_SetFldValueWithFormValue` copies posted values keyed "F"+field id into the form's tables.
 * `_UpdateMultiFileFld` zips a posted file list into one file field, using `_IsInsideDir` to keep
 * every read inside the allowed directories.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.IO;
using System.Linq;
using System.Web;
using EsWeb.Utility;
using ICSharpCode.SharpZipLib.Zip;
using Newtonsoft.Json;

namespace EsWeb.Models
{
	public class ActBtn
	{
		public List<ActTrigger> triggers = new List<ActTrigger>();
		public string color = "";
		public string fill = "";
		public string icon = "";
		public string id = "";
		public string label = "";

		public class ActTrigger
		{
			public string fid = "";
			public string fname = "";
			public string v = "";
		}

		/// <summary>
		/// Starts as null, unlike `triggers`, so code that reads `assigns` must handle null.
		/// </summary>
		public List<object> assigns = null;

		public bool autoAssign;

		public bool builtIn;

		public string typ = "";
	}

	public class ActionBar
	{
		/// <summary>
		/// Has no initializer, so it stays null until a caller assigns a list.
		/// </summary>
		public List<ActBtn> btns;

		public string btnShape = "";

		public bool dft = true;
		public string iconPos = "";

		public string wftid = "";
	}

	public class BasePartItem
	{
		public string align = "";

		public int auto = 0;

		public int bt;

		public int chartId = 0;

		public int colSpan = 1;

		public bool dynamicHidden = false;

		public string dynamicLayout = "";

		public double fontSize = 1;

		public bool hidden = false;

		public bool hideLabel = false;

		public string id = "";

		public string label = "";
		public int mark = 0;
		public object options = null;

		public ListSpec listSpec = null;

		public bool multi = false;

		/// <summary>
		/// Nullable but starts at 0 rather than null, so "no standard" is 0 unless a caller assigns
		/// null explicitly.
		/// </summary>
		public int? stdId = 0;

		public string attrs;
		public int onlyCamera;

		public bool autoCompress = false;

		/// <summary>
		/// Each item gets its own `MbChart` instance, so charts are never shared between items
		/// through this default.
		/// </summary>
		public MbChart chart = new MbChart();

		public Enum_MbInventoryItemAdvShowType typ = Enum_MbInventoryItemAdvShowType.isTextTile;

		public SwitchOpt switchOpt = null;

		public TAOpt taOpt = null;

		public int? stdType = 0;
		public string sty = "text";
		public int sizeLimit = 0;
		public StyleFactor styleFactor = null;
	}

	public class SwitchOpt
	{
		public string openV = "true";
		public string closeV = "false";
	}

	/// <summary>
	/// The only constructor sets both bounds, so the initial values 2 and 10 are always replaced by
	/// whatever the caller passes.
	/// </summary>
	public class TAOpt
	{
		public int min = 2;
		public int max = 10;

		public TAOpt(int min, int max)
		{
			this.min = min;
			this.max = max;
		}
	}

	/// <summary>
	/// As with `TAOpt`, the constructor overwrites both fields, so `st` ends up as the passed
	/// value, which may be null.
	/// </summary>
	public class StyleFactor
	{
		public int bt;

		public int? st = 0;

		public StyleFactor(int bt, int? st)
		{
			this.bt = bt;
			this.st = st;
		}
	}

	public class PartItem : BasePartItem
	{
		/// <summary>
		/// Defaults to required; the query-field constructor sets it to false and the table-field
		/// constructor copies `rtf.NotNull`.
		/// </summary>
		public bool notNull = true;
		public string sysVar = "";

		public string style = "";

		public string txt = "";

		public string v = "";

		public string fldAliasOrName = "";

		public PartItem()
		{
		}

		/// <summary>
		/// Builds an item from a runtime table and field. Most assignments restate the base
		/// defaults; the derived values are `id`, `mark`, `options`, `multi` and `taOpt`.
		/// </summary>
		public PartItem(int _bt, ESRtTable rtt, ESRtField rtf, string label, int _stdId,
			Dictionary<int, ArrayList> stdOps, string _sty, Dictionary<int, bool> stdCheckType, string optTxt,
			string fldAliasOrName)
		{
			this.align = "";
			this.bt = _bt;
			this.colSpan = 1;
			this.dynamicHidden = false;
			this.dynamicLayout = "";
			this.fontSize = 1;
			this.hidden = false;
			this.hideLabel = false;
			// The id joins table and field ids with a dot, so table 12 and field 345 give
			// "12.345".
			this.id = rtt.Id + "." + rtf.Id;
			this.label = label;
			// In a byRow table an `EnGreetLead` head mark is replaced by `EnSelectLead`; every
			// other case keeps the field's own `HeadMark`.
			this.mark = rtt.Style == CESEnum_TabStyle.byRow &&
			            rtf.HeadMark == (int) CESEnum_FldHeadMark.EnGreetLead
				? (int) CESEnum_FldHeadMark.EnSelectLead
				: rtf.HeadMark;
			this.notNull = rtf.NotNull;
			// Standard options are used only when `_stdId` is positive and `stdOps` holds a
			// non-empty list for it. Otherwise two placeholders are built, e.g. optTxt "Opt" gives
			// "Opt1" and "Opt2".
			this.options = _stdId > 0 && stdOps.ContainsKey(_stdId) && stdOps[_stdId].Count > 0
				? stdOps[_stdId]
				: new ArrayList {optTxt + 1, optTxt + 2};
			this.stdId = _stdId;
			this.stdType = (int) rtf.StdType;
			this.sty = _sty;
            this.typ = Enum_MbInventoryItemAdvShowType.isTextTile;
			this.v = "";
			this.txt = "";
			this.chartId = 0;
			this.chart = new MbChart();
			this.attrs = "";
			// Looks up the multi-select flag by field id. It is false when the id is not positive
			// or is missing from `stdCheckType`.
			this.multi = rtf.Id > 0 && stdCheckType.ContainsKey(rtf.Id) ? stdCheckType[rtf.Id] : false;
			// Replaces the base default of null with bounds 1 to 10.
			this.taOpt = new TAOpt(1, 10);
			this.onlyCamera = 0;
			this.style = "";
			this.fldAliasOrName = fldAliasOrName;
		}

		/// <summary>
		/// Builds an item from a query field. The label and `fldAliasOrName` both take `FldName`,
		/// the mark is fixed to `EnCheck` and `options` is an empty list. `multi`, `taOpt` and
		/// `attrs` keep their field defaults, so `taOpt` and `attrs` stay null here.
		/// </summary>
		public PartItem(cESQryFld ri)
		{
			this.align = "";
			this.bt = (int) ri.BaseType;
			this.colSpan = 1;
			this.dynamicHidden = false;
			this.dynamicLayout = "";
			this.fontSize = 1;
			this.hidden = false;
			this.hideLabel = false;
			this.id = ri.DtId + "." + ri.FldId;
			this.label = ri.FldName;
			this.mark = (int) CESEnum_FldHeadMark.EnCheck;
			this.notNull = false;
			this.options = new List<object>();
			this.stdId = ri.StdId;
			this.stdType = (int) CESEnum_StdType.stdFormControl;
			this.sty = "";
			this.typ = Enum_MbInventoryItemAdvShowType.isTextTile;
			this.v = "";
			this.chartId = 0;
			this.chart = new MbChart();
			this.txt = "";
			this.fldAliasOrName = ri.FldName;
		}
	}

	public class BaseRange
	{
		/// <summary>
		/// The array and list fields start empty rather than null, so they can be iterated without
		/// checks. `totalFlds` has no initializer and starts as null.
		/// </summary>
		public string[] colWidthsInGrid = new string[0];

		public int coln = 1;

		public int dftState = 0;

		public string[] fldNamesInGrid = new string[0];

		public string[] fldNamesInList = new string[0];

		public string[] fldsInGrid = new string[0];

		public string[] fldsInList = new string[0];

		public bool fstRowLabel = false;

		public string id = "";
		public bool hideLabel;
		public bool hideFldLabel;
		public List<List<LabelV>> itemsInGrid = new List<List<LabelV>>();

		public List<List<LabelV>> itemsInList = new List<List<LabelV>>();

		public List<string> listIconFld = new List<string>();

		public string listTitleFld = "";

		public string listTitleFldName = "";

		public int mark = 0;

		public string name = "";

		public string partLayout = "";

		public int recLayout = 0;

		public int rttId = 0;

		public int sty = 0;

		public string style = "";

		public bool title = false;
		public int showType;
		public int leftFixColNum;
		public int fldTitlePos;
		public int tabId;
		public string[] totalFlds;
		public int multiFldArrange;
		public bool containTitle;
		public int pageId;
	}

	/// <summary>
	/// `btns`, `parts` and `pages` have no initializers, so a new `Layout` carries null lists until
	/// they are filled.
	/// </summary>
	public class Layout
	{
		public string abBtnStyle = "solid";
		public string abIconPosition = "top";

		public List<object> btns;

		public bool customActionBar;
		public List<Part> parts;

		public string wftid = "";
		public int ShowType;
		public bool chg = false;
		public bool isDefault = false;
		public List<Page> pages;//分页信息

		public class Part : BaseRange
		{
			public List<PartItem> items;
			public int order;
		}
		public class Page
		{
			public int id;
			public string title;
			public List<string> parts;
		}
	}

	/// <summary>
	/// Every list field starts empty and `typ` is the string "0", not a number.
	/// </summary>
	public class ListSpec
	{
		public bool containTitle;
		public List<string> descFlds = new List<string>();

		public string iconFld = "";

		public string locFld = "";

		public string id = "";

		public List<PartItem> items = new List<PartItem>();

		public string name = "";

		public string partLayout = "";

		public string titleFld = "";

		public string typ = "0";

		public int multiFldArrange;

		public int coln = 1;
		public bool hideLabel;

		/// <summary>
		/// 列表过滤字段
		/// </summary>
		public List<FilterFld> filterFlds = new List<FilterFld>();
		/// <summary>
		/// 列表汇总字段
		/// </summary>
		public List<string> totalFlds = new List<string>();
    }

    public class FilterFld
    {
        public string FldId { get; set; }
        public bool UseText { get; set; }

    }

	public class Rtts
	{
		public List<Fld> flds;
		public int id;
		public string name;
		public int sty;

		public class Fld
		{
			public int bt = 0;
			public int headMark = 0;

			public int id = 0;

			public string fullName = "";

			public string longId = "";

			public string name = "";

			public bool notNull = true;

			public List<object> options;

			public int stdId = 0;

			public int stdType = 0;

			public int tSty = 0;

			public int tid = 0;
		}
	}

	public class Task
	{
		public List<Fld> flds;
		public int id;
		public string name;

		public class Fld
		{
			public bool editable = true;
			public int fid = 2289;
			public string fname = "";
			public int tid;
			public string tname;
		}
	}

	public class LabelV
	{
		public string id = "";

		public string label = "";

		public string v = "";

		public string txt = "";
	}

	public class Trigger : LabelV
	{
		public string scenarioType = "";
		public string fid = ""; //被监控的字段。如v为空则从该字段拷贝。

		public string hiddenFldNames = "";
		public string hiddenFlds = "";
		public string op = "=";
		public string wftid = ""; //触发后走转向的地方。
	}

	public class IconProp
	{
		public string icon = "";
		public IconColorProp iconProp { get; set; }
	}

	/// <summary>
	/// `dftAct` defaults to the Save button; `actionBars`, `layouts`, `rtts`, `tasks`, `triggers`
	/// and `waterMarking` all start as null.
	/// </summary>
	public class MbFormLayout : IconProp
	{
		public string autoActiveFld = "";

		public List<ActionBar> actionBars;

		public List<object> asTriggerFld;
		public bool autoNext = false;
		public bool autoSave;
		public int dftAct = (int) Enum_MbFormActBtn.Save;

		public string grp = "";
		public string id = "";

		public List<Layout> layouts;
		public ListSpec listSpec = null;
		public string name = "";
		public bool outerFill;

		public List<Rtts> rtts;

		public List<Task> tasks;

		public string title;

		public List<Trigger> triggers;
		public ESWaterMarking waterMarking;
		public string waterMarkingUseRange;
		public int waterMarkingUseType;

		public string prtCfg;


	}

	public class IconColorProp
	{
		public string color = "";
		public string theme = "";
		public bool useThemeColor = true;
	}

	public class TmpProp : IconProp
	{
		public string autoActiveFld;

		public List<string> asTriggerFld;
		public bool outerFill;
		public bool visitor;
		public bool autoNext;
		public int dftAct = (int) Enum_MbFormActBtn.Save;

		public string id = "";
		public string title = "";
		/// <summary>
		/// Unlike `MbFormLayout`, where `waterMarking` starts null, each `TmpProp` creates its own
		/// watermark object.
		/// </summary>
		public ESWaterMarking waterMarking = new ESWaterMarking();
		public int LinkUserId;
		public bool enable;
		public string waterMarkingUseRange;
		public int waterMarkingUseType;
		public bool applyConditionFormat;

		public bool PromptNextSilent;
	}

	public class PostKpi
	{
		public string chart = "";

		public List<GrpFld> grpFlds = new List<GrpFld>();
		public int id;
		public string icon = "";
		public string name = "";
		public string rtId = "";
		public string rtName = "";
		public List<Target> targets = new List<Target>();

		public string dataScope = "";
		public string filterDesc = "";
		public string filterSpec = "";

		public string dts = "";
		public List<LinkCondParam> joinCond = new List<LinkCondParam>();

		public class GrpFld
		{
			public int ordType;
			public string fldLongId = "";
			public string desc = "";
			public string dtName = "";
			public string fldName = "";
			public string fullName = "";
			public string spec = "";
			public string tmCycle = "";
		}

		public class Target
		{
            public int ordType;
            public string fldLongId = "";
			public string desc = "";
			public string dtName = "";
			public string fldName = "";
			public string fullName = "";
            public string op = "";
            public string spec = "";
        }
	}

	public static class FromLayoutUtils
	{
		/// <summary>
		/// Maps a layout string to a title position. Any other value, including null or "", falls
		/// to `sys`.
		/// </summary>
		public static Enum_RangeFldTitlePos SetPartLayout(this string partLayout)
		{
			switch (partLayout)
			{
				case "vertical":
					return Enum_RangeFldTitlePos.top;
				case "horizontal":
					return Enum_RangeFldTitlePos.left;
				case "hide":
					return Enum_RangeFldTitlePos.hide;
				default:
					return Enum_RangeFldTitlePos.sys;
			}
		}

		/// <summary>
		/// Inverse of `SetPartLayout`. `sys` and any other value give "", and "" maps back to
		/// `sys`, so all four positions round-trip.
		/// </summary>
		public static string GetPartLayout(this Enum_RangeFldTitlePos fldTitlePos)
		{
			switch (fldTitlePos)
			{
				case Enum_RangeFldTitlePos.top:
					return "vertical";
				case Enum_RangeFldTitlePos.left:
					return "horizontal";
				case Enum_RangeFldTitlePos.hide:
					return "hide";
				default:
					return "";
			}
		}
	}

    internal class MbFormHelper
    {
		/// <summary>
		/// Null or empty ids return false before a repository is created. Otherwise the repository
		/// reports whether the logged-in user has the function linked to `rtId`.
		/// </summary>
		public static bool HasFunc(string rtId, CESTypeConnState st)
        {
            if (rtId == null || rtId == "")
            {
                return false;
            }

            MbFuncInfoRepository repository = new MbFuncInfoRepository(st);

            return repository.UserHasHunc(rtId, st.loginInfo.userId);
        }

        /// <summary>
        /// Same id guard as `HasFunc`, but it only checks that function info exists for the link
        /// id, whatever the current user.
        /// </summary>
        public static bool HasFuncNotWithUser(string rtId, CESTypeConnState st)
        {
            if (rtId == null || rtId == "")
            {
                return false;
            }

            MbFuncInfoRepository repository = new MbFuncInfoRepository(st);

            var mbFuncInfo = repository.GetFuncInfoByLinkId(rtId, false);

            return mbFuncInfo != null;
        }
        /// <summary>
        /// Fetches the form stored under key `kk` in session state. With `throwErr` false a missing
        /// form returns null. Otherwise the failure is logged with the session id and an
        /// `ESProgException` is thrown.
        /// </summary>
        public static MbForm _GetCurrentFm(string kk, HttpContextBase ctx, HttpSessionStateBase ses,
			bool throwErr = true)
		{
			MbForm fm = StateManager.Forms(kk, ses);
			if (fm == null && !throwErr)
			{
				return null;
			}

			if (fm == null)
			{
				StateManager.log.log("_GetCurentFm Error: 标识为" + kk + "的表单不存在。SesId: " + ses.Id());
				throw new ESProgException($"标识为 {kk} 的表单不存在。");
			}

            // Each successful lookup rebinds the form and its inner book to the current context,
            // and clears the book's error state before the form is returned.
            fm.BindContext(ctx);

            fm.innerBook.BindCtx(ctx);
            fm.innerBook.err().Reset();
			return fm;
		}

		/// <summary>
		/// Copies posted values into the form, skipping file fields, string fields and
		/// `excepRtfId`. Keys absent from the post leave field values unchanged.
		/// </summary>
		public static void _SetFldValueWithFormValue(NameValueCollection form, MbForm fm, int rttId = 0,
			int rowIndex = -1, int excepRtfId = 0)
		{
			var fieldName = "";
			var fieldValue = "";
            // With no table id, only single-record tables are filled, always at row 0.
            if (rttId == 0)
            {
                foreach (IESFormTable ft in fm.Tables.Values.Where(x => !x.MultiRecords))
                {
                    foreach (var rtf in ft.Flds().Where(x => x.RtfId != excepRtfId))
                    {
                        // The post key is "F" plus the field id, e.g. field 57 reads "F57".
                        fieldName = "F" + rtf.RtfId;
                        if (rtf.SpecialBaseType != CESEnum_SpecialBaseType.file && rtf.BaseType != CESEnum_BaseType.esBaseTypeString)
                        {
                            if (form.AllKeys.Contains(fieldName))
                            {
                                fieldValue = form[fieldName];
                                ft.SetFldValue(fieldValue, rtf.RtfId, 0, "");
                            }
                        }
                    }
                }
            }
            else
            {
                int rInd = rowIndex;
                foreach (IESFormTable ft in fm.Tables.Values.Where(x => x.RttId == rttId))
                {
                    // A `rowIndex` of -1 appends a new row to each matching table and writes into
                    // that row.
                    if (rowIndex == -1)
                    {
                        rInd = ft.AddRow();
                    }

                    foreach (var rtf in ft.Flds().Where(x => x.RtfId != excepRtfId))
                    {
                        fieldName = "F" + rtf.RtfId;

                        if (rtf.SpecialBaseType != CESEnum_SpecialBaseType.file && rtf.BaseType != CESEnum_BaseType.esBaseTypeString)
                        {
                            if (!form.AllKeys.Contains(fieldName))
                            {
                                // When the plain key is missing, the row-suffixed key is tried,
                                // e.g. "F57-3" for row 3.
                                fieldName = fieldName + "-" + rInd;
                            }

                            if (form.AllKeys.Contains(fieldName))
                            {
                                fieldValue = form[fieldName];

                                ft.SetFldValue(fieldValue, rtf.RtfId, rInd, "");
                            }
                        }
                    }
                }
            }
		}

		/// <summary>
		/// Does nothing for empty JSON or when `changed` is false. An empty list clears the field.
		/// Otherwise the listed files are zipped and the field is pointed at the zip, whose path is
		/// returned through `sPath`.
		/// </summary>
		public static void _UpdateMultiFileFld(MbForm fm, int rtfId, int index, string json, string kk, ref string sPath)
		{
			if (string.IsNullOrEmpty(json))
			{
				return;
			}

			var res = JsonConvert.DeserializeAnonymousType(json,
				new {changed = false, list = new List<string>(), path = "", name = ""});
			if (res.changed)
			{
				if (res.list.Count == 0)
				{
					//先清空
					fm.SetFldValue("", rtfId, index);
				}
				else
				{
					//工作目录
					var workDir = fm.WorkDir + "/" + kk + "_" + rtfId + "_" + index + "/";
					if (!Directory.Exists(workDir))
					{
						Directory.CreateDirectory(workDir);
					}

					// The posted path is app-relative; a trailing separator is added so file names
					// can be appended directly.
					var settingPath = Util.MapPath("~/" + res.path) + Path.DirectorySeparatorChar;
					// Files are read from the posted path only when that path lies inside the
					// user's work directory (where GetMultiFiles unpacks a field's files); otherwise
					// only the form's work directory is searched.
					var settingPathInApp = _IsInsideDir(fm.WorkDir, settingPath);
					var fileName = "";
					foreach (var file in res.list)
					{
						// Builds the display name from each file's name without its extension.
						Pubfunc.f_appItemToList(Path.GetFileNameWithoutExtension(file), ref fileName);
					}

					// The suffix carries the file count, e.g. 3 files give " (3).zip".
					var nameSuffix = $" ({res.list.Count}).zip";
					if (fileName.Length > 100)
					{
						// Long names are cut so that name plus suffix is exactly 100 characters.
						// With " (3).zip" (8 chars), 89 characters are kept and "..." is added,
						// making 92 + 8.
						fileName = fileName.Substring(0, 100 - nameSuffix.Length - 3) + "...";
					}

					// The tick count names the zip and is also handed to `SetFile2Fld` with the
					// path.
					var curTime = DateTime.Now.Ticks.ToString();
					sPath = workDir + curTime + ".zip";
					ZipFile zf = ZipFile.Create(sPath);
					zf.BeginUpdate();
					for (var i = 0; i < res.list.Count; i++)
					{
						// Each entry is looked up first in the field's work directory, then in the
						// posted path if that path is allowed. Names that escape their directory
						// or do not exist are skipped without error.
						if (_IsInsideDir(workDir, workDir + res.list[i]) && File.Exists(workDir + res.list[i]))
						{
							zf.Add(new StaticDiskDataSource(workDir + res.list[i]), res.list[i],
								CompressionMethod.Deflated, true);
						}
						else if (settingPathInApp && _IsInsideDir(settingPath, settingPath + res.list[i]) &&
						         File.Exists(settingPath + res.list[i]))
						{
							zf.Add(new StaticDiskDataSource(settingPath + res.list[i]), res.list[i],
								CompressionMethod.Deflated, true);
						}
					}

					// The update is committed before closing so the added entries are written to
					// the zip.
					zf.CommitUpdate();
					zf.Close();

					fm.SetFile2Fld(sPath, rtfId, index, curTime, fileName + nameSuffix);
				}
			}
		}

		/// <summary>
		/// Reports whether `path` resolves inside `baseDir`, comparing full paths without regard to
		/// case.
		/// </summary>
		private static bool _IsInsideDir(string baseDir, string path)
		{
			try
			{
				var fullBase = Path.GetFullPath(baseDir);
				if (!fullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) &&
				    !fullBase.EndsWith(Path.AltDirectorySeparatorChar.ToString()))
				{
					// The trailing separator keeps a base such as "C:\work" from matching
					// "C:\workshop\x".
					fullBase += Path.DirectorySeparatorChar;
				}

				var fullPath = Path.GetFullPath(path);
				// The second test accepts the base directory itself, e.g. "C:\work" against base
				// "C:\work\".
				return fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase) ||
				       string.Equals(fullPath + Path.DirectorySeparatorChar, fullBase, StringComparison.OrdinalIgnoreCase);
			}
			catch (Exception)
			{
				// Paths that cannot be resolved, such as those with invalid characters, count as
				// outside.
				return false;
			}
		}

		/// <summary>
		/// Reads an integer parameter from the post, so "12-txt" becomes 12. A missing or
		/// non-numeric value throws rather than returning the -1 default.
		/// </summary>
		public static int _GetIntParaFromPost(NameValueCollection requestForm, string paraName)
		{
			var val = requestForm[paraName];
			if (val != null && val.EndsWith("-txt"))
			{
				val = val.Replace("-txt", "");
			}

			int res = -1;
			if (!int.TryParse(val, out res))
			{
				throw new ESProgException(string.Format("The parameter {0} is not provided", paraName));
			}

			return res;
		}
	}

	public class Range : BaseRange
	{
		public int countCn;
		public int countRn;
		/// <summary>
		/// Starts as null, and `items` is typed as object, so callers must know its shape.
		/// </summary>
		public List<RangeItem> emptyDetailItem = null;

		public object items;

		public int maxRn = 0;
		public int rowCount;

		public bool showDelete = false;

		public int tabExt;
	}

	public class Position
	{
		public double lat;
		public double lng;

		public Position(double lat, double lng)
		{
			this.lat = lat;
			this.lng = lng;
		}
	}

	public class RangeItem : BasePartItem
	{
		public bool locked = false;

		public string fillPrompt;

		public bool readOnly = false;

		public string ignoreChar;

		public int multiSel;

		public string link;

		public string multiChar = ",";

		public string name = "";

		public bool mia = false;

		/// <summary>
		/// Unlike `PartItem.notNull`, this is an int rather than a bool.
		/// </summary>
		public int notNull;

		public int notNullCondSpec;

		public Position position = null;

		public string requiredPrompt;

		public bool scanmulti;

		public bool scanprompt;

		public string src = "";

		public string style = "";

		public string txt = "";
		/// <summary>
		/// Starts as null, while `txt` starts as "".
		/// </summary>
		public string v;

		public string xlcss = "";
		public bool fpb;
		public bool dv;
		public string swiper;
	}

	public class TmpClassProp : IconProp
	{
		public int classId = 0;

		public string folderName;
	}

	public class FldV
	{
		public object val;
		public string source;

		/// <summary>
		/// A null value prints as "" instead of throwing.
		/// </summary>
		public override string ToString()
		{
			if (val == null)
			{
				return "";
			}

			return val.ToString();
		}
	}
}
