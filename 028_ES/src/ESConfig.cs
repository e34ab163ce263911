/*
 * Describes the configuration of a field's links to other routes and its standards, and turns
 * lists of conditions into spec text for queries. ESRtFldLinks and ESRtFldStds build a condition
 * list. It holds one condition-and-target pair per entry and adds the entry with no condition
 * last, as the default. GetOpCondSpec wraps that list in a simple query rule, which returns the
 * spec and its relation. The other classes hold settings for standards, binding parts, signatures
 * and property bindings.
 */
using CLDBCommon;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;
using System;
using System.Linq;

	public class ESRtFldLinks : BOList<ESRtFldLink>
	{
		/// <summary>
		/// Returns "" unless LinkType is eLinkOptionalRt and the list has entries. If several links
		/// lack a condition, the last one is the default. For example, links (x=1, R1) and (no
		/// condition, R2) give the prefix from GetErrMsg(6450) followed by (x=1,'R1','R2').
		/// </summary>
		public string OpCond()
		{
			if (LinkType != Enum_LinkType.eLinkOptionalRt || Count == 0)
			{
				return "";
			}
			string conds = "";
			string defaultRtId = "";
			foreach (ESRtFldLink esrtFldLink in this)
			{
				if (string.IsNullOrEmpty(esrtFldLink.OpCond))
				{
					defaultRtId = esrtFldLink.LinkRtId;
				}
				else
				{
					Pubfunc.f_appItemToList($"{esrtFldLink.OpCond},'{esrtFldLink.LinkRtId}'", ref conds, ",", false);
				}
			}
			if (!string.IsNullOrEmpty(defaultRtId))
			{
				Pubfunc.f_appItemToList($"'{defaultRtId}'", ref conds, ",", true);
			}
			conds = GetErrMsg(6450) + "(" + conds + ")";
			return conds;
		}

		/// <summary>
		/// Returns "" and leaves rela unchanged when OpCond gives nothing. Otherwise it makes a
		/// one-column simple query whose value for field fldNo (named "F" plus fldNo) is the
		/// condition text. An empty spec throws with the rule's ErrDescription, so rela is set only
		/// on success.
		/// </summary>
		internal string GetOpCondSpec(CESTypeConnState connType, string FillFldNames, int fldNo, ref ESType_RuleRelation rela, string tspString = "", string filterCond = "")
		{
			string text = OpCond();
			if (string.IsNullOrEmpty(text))
			{
				return "";
			}
			cRuleQry cRuleQry = new cRuleQry();
			cRuleQry.RuleType = Enum_RuleType.eRuleQrySimple;
			cRuleQry.RtId = FillFldNames;
			cRuleQry.FillManner.Clear();
			cRuleQry.FillManner.Add(fldNo, "F" + fldNo.ToString(), text, Enum_RuleFillOp.esFillOpSetVal, CESEnum_OrdType.eOrderByNone, 1, false, CESEnum_BaseType.esBaseTypeString, 0);
			string result = "";
			result = cRuleQry.GetSpec_(connType, tspString, filterCond, false);
			if (string.IsNullOrEmpty(result))
			{
				throw new Exception(cRuleQry.ErrDescription);
			}
			rela = cRuleQry.Rela;
			return result;
		}

		/// <summary>
		/// Decides whether OpCond produces anything.
		/// </summary>
		public Enum_LinkType LinkType;
	}

	internal class StdFldInfo
	{
		public int Id;

		public int StdId;

		public CESEnum_StdType StdType;

		public string Name = "";

		public int Val1;

		public int Val2;

		public int Val3;

		public int Val4;

		public int Val5;

		public int Val6;

		public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeString;
	}

	public class ESRtFldStd
	{
		public int No;

		public int StdId;

		public CESEnum_StdType StdType;

		public string StdName = "";

		public string DtName = "";

		public bool StdMia;

		public string OpCond = "";

		public string StdFilter = "";

		public string StdFilterSpec = "";

		public string ListGrpSpec = "";

		public int AutoPopup = -1;

		public string ListFill = "";

		public bool MultiSel;

		public bool TreeSeparateFill;

		public bool CheckDescendant;

		internal string ListFillSpec = "";

		public string SeparatorChar = "";

		public bool StdValRefresh;

		public string LinkRtId = "";

		public string LinkRtName = "";

		public CesEnum_AutoIdGen AutoIdGen;

		public bool NoBindNoId;

		public bool NewIdBindChg;

		public bool FilterNoMatch;

		public int TreeRtnType;

		public CesEnum_UseTypeOf2dBarcode UseTypeOf2dBarcode;

		public bool BarcodeMia;

		public bool BarcodeContainFldName;

		public ESRtFldStdBindList BindList
		{
			get
			{
				return bindList;
			}
		}

		public bool DistinctFromSelf;

		public bool LimitExpand;

		public bool MergeFill;

		public bool SortByNode;

		public bool DropdownMode;

		public CesEnum_FillDirect FillDirect;

		public CesEnum_2dBarcodeLinkType LinkType;

		public ESRtFldSign FldSign
		{
			get
			{
				return fldSign;
			}
			set
			{
				fldSign = value;
			}
		}

		/// <summary>
		/// Created with the object and exposed read-only, so callers fill this list rather than
		/// replace it.
		/// </summary>
		private ESRtFldStdBindList bindList = new ESRtFldStdBindList();

		/// <summary>
		/// Replaceable through FldSign; it starts as an empty signature with a null BindRtfIds.
		/// </summary>
		private ESRtFldSign fldSign = new ESRtFldSign();

		internal string StdSpec = "";

		/// <summary>The standard's export description (its XML), which a table's export sets and the field's XML carries.</summary>
		public string StdDesc = "";

		/// <summary>ListFill with the list's columns and the fields by name, for a table's export.</summary>
		public string ListFillDesc = "";
	}

	public class ESRtFldSign
	{
		public string BindRtfIds;

		public string BindRtfNames = "";

		public bool UseSignPad;

		public bool UseHW;

		public bool Float;

		public string Style;
	}

	public class ESRtFldStds : BOList<ESRtFldStd>
	{
		/// <summary>
		/// Keys each entry by StdName, "_" and the StdType name, and passes StdId along. Two
		/// standards with the same name but different types therefore get different keys.
		/// </summary>
		public new void Add(ESRtFldStd item)
		{
			Add(string.Concat(item.StdName, "_", item.StdType.ToString()), item, item.StdId);
		}

		/// <summary>
		/// Runs only when the collection counts as dynamic or the caller passes stdDynamic as
		/// baseStdType. Standard ids are written unquoted. A StdId of 0 counts as no default. With
		/// (a&gt;0, 5) and (no condition, 9), the text in parentheses is a&gt;0,5,9.
		/// </summary>
		public string OpCond(CESEnum_StdType baseStdType = CESEnum_StdType.unknown)
		{
			if (StdType != CESEnum_StdType.stdDynamic && baseStdType != CESEnum_StdType.stdDynamic)
			{
				return "";
			}
			if (Count == 0)
			{
				return "";
			}
			string conds = "";
			int defaultStdId = 0;
			foreach (ESRtFldStd esrtFldStd in this)
			{
				if (string.IsNullOrEmpty(esrtFldStd.OpCond))
				{
					defaultStdId = esrtFldStd.StdId;
				}
				else
				{
					Pubfunc.f_appItemToList($"{esrtFldStd.OpCond},{esrtFldStd.StdId}", ref conds, ",", false);
				}
			}
			if (defaultStdId != 0)
			{
				// The default id is appended directly after a comma, so it comes after every
				// conditional pair.
				conds = conds + "," + Conversions.ToString(defaultStdId);
			}
			conds = GetErrMsg(6450) + "(" + conds + ")";
			return conds;
		}

		/// <summary>
		/// Derived from the entries: none gives unknown, one gives that entry's type, and two or
		/// more give stdDynamic whatever their own types.
		/// </summary>
		public CESEnum_StdType StdType
		{
			get
			{
				if (Count == 0)
				{
					return CESEnum_StdType.unknown;
				}
				if (Count == 1)
				{
					return Item(0).StdType;
				}
				return CESEnum_StdType.stdDynamic;
			}
		}
	}

	public class ESRtFldStd_BindTo
	{
		public int PartId;

		public int BindRtfId;

		public string BindRtfName = "";

		public int BindRttId;

		public int OCRPartType;

		public CESEnum_IdPartType Type;

		internal string BindSpec = "";

		public string Content = "";

		/// <summary>The data table of the bound field (a table's export writes it before the field name).</summary>
		public string BindDtName = "";
	}

	public class ESRtFldStdBindList : BOList<ESRtFldStd_BindTo>
	{
		/// <summary>
		/// Content holds the value that matches the part type: the fixed text, or the number of the
		/// system variable, date style or numeric length. Other part types leave Content empty.
		/// </summary>
		public void Add(int partId, CESEnum_IdPartType partType, string fixText = "", int sysVar = 0, int ymdStyle = 0, int numLen = 0, int bindRtfId = 0, string bindRtfName = "", int bindRttId = 0, int ocrPartType = 0)
		{
			ESRtFldStd_BindTo bindTo = new ESRtFldStd_BindTo
			{
				PartId = partId,
				BindRtfId = bindRtfId,
				BindRtfName = bindRtfName,
				BindRttId = bindRttId,
				OCRPartType = ocrPartType,
				Type = partType
			};
			switch (bindTo.Type)
			{
				case CESEnum_IdPartType.FixText:
					bindTo.Content = fixText;
					break;
				case CESEnum_IdPartType.sysVar:
					bindTo.Content = Conversions.ToString(sysVar);
					break;
				case CESEnum_IdPartType.dateVar:
					bindTo.Content = Conversions.ToString(ymdStyle);
					break;
				case CESEnum_IdPartType.Num:
					bindTo.Content = Conversions.ToString(numLen);
					break;
			}
			base.Add(bindTo);
		}

		/// <summary>
		/// Adds a part identified by name only. Type stays at its default value and partName goes
		/// into Content.
		/// </summary>
		public void Add(int partId, string partName, int bindRtfId = 0, string bindRtfName = "", int bindRttId = 0, int ocrPartType = 0)
		{
			Add(new ESRtFldStd_BindTo
			{
				PartId = partId,
				BindRtfId = bindRtfId,
				BindRtfName = bindRtfName,
				BindRttId = bindRttId,
				Content = partName,
				OCRPartType = ocrPartType
			});
		}
	}

	public class ESRtFldNotNullCond
	{
		/// <summary>
		/// Cond and Spec start empty. Nothing shown here fills Spec from Cond.
		/// </summary>
		public string Cond = "";

		public bool Distinct;

		public string Spec = "";
	}

	public class ESRtFldPropBind
	{
		public FldPropType Type
		{
			get
			{
				return type;
			}
			set
			{
				type = value;
			}
		}

		public int BindRtfId
		{
			get
			{
				return bindRtfId;
			}
			set
			{
				bindRtfId = value;
			}
		}

		public string BindRtfName
		{
			get
			{
				return bindRtfName;
			}
			set
			{
				bindRtfName = value;
			}
		}

		private FldPropType type;

		private int bindRtfId;

		/// <summary>
		/// Has no initializer, so it stays null until set, unlike BindRtfName on the standard
		/// binding parts.
		/// </summary>
		private string bindRtfName;
	}

	public class ESRtFldPropBinds : BOList<ESRtFldPropBind>
	{
	}
