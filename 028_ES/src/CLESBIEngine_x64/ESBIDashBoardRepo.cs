using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using CLDBCommon;
using System.Xml;
using System.Data;
using System.IO;
using System.Net;
using System.Runtime.ConstrainedExecution;
using NPOI.HSSF.UserModel;
using Newtonsoft.Json;

namespace CLESBIEngine_x64
{
	/// <summary>
	/// Repository for dashboard objects built on cBORepo; it uses the base class's MainTable,
	/// SubTable, m_oDba, GetOne/GetList/Add and the error members, and keeps per-import state in
	/// the private fields below.
	/// </summary>
	public class ESBIDashBoardRepo : cBORepo
	{
		/// <summary>
		/// Local database table structures, loaded by CompareSqlVersionAndDotNetVersion with
		/// simpleInfo set; getTableFldList uses them to turn a DtName/FldName pair from the file
		/// into a field id of this database.
		/// </summary>
		private ESDBTables tables;
		/// <summary>
		/// Existing BI tables loaded at the start of an import plus every static table inserted
		/// during it. It is the search space of getTableIdFromTableId, getTableFldFromTableFldId,
		/// getReGroupIdFromReGroupId and getReNodeIdFromReNodeId, which all return 0 while it is
		/// still null.
		/// </summary>
		private ESBITables biTables;
		/// <summary>
		/// Dashboards created by the current FromXml call, in the order they were inserted; FromXml
		/// replaces it with an empty collection before importing, and the component, board, drill
		/// and analysis-field lookups plus the replaceBI* updates walk it.
		/// </summary>
		private ESBIDashBoards biDashBoards;
		/// <summary>
		/// All fill standards returned by stdRepo.GetAll with an empty dropdown filter, loaded once
		/// per FromXml; getDictIdFromDict matches drill dictionaries from the file against it by
		/// type and name.
		/// </summary>
		private ESFillStds stds;
		/// <summary>
		/// Folder of the import package with any trailing directory separator removed; copyImage
		/// appends image paths from the file to it, so the file paths are expected to start with a
		/// separator.
		/// </summary>
		private string path;

		/// <summary>
		/// Helper repositories created with the instance; Connect gives each of them the same
		/// m_oDba, so they run on this repository's connection rather than opening their own.
		/// </summary>
		private ESTmpClassRepo classRepo = new ESTmpClassRepo();
		private ESDBViewRepo viewRepo = new ESDBViewRepo();
		private ESDBTableRepo tableRepo = new ESDBTableRepo();
		private ESFillStdRepo stdRepo = new ESFillStdRepo();
		/// <summary>
		/// Used by replaceBIStaticTableOrGeoTableInfo0 to save the database views that static BI
		/// tables generate from their DataView SQL.
		/// </summary>
		private cESM tmpHelper = new cESM();
		/// <summary>
		/// 连接数据源
		/// </summary>
		/// <param name="st"></param>
		/// <param name="otherDB"></param>
		public void Connect(CESTypeConnState st,String otherDB="",String localDbKey = "")
		{
			// Works on newSt so that a non-empty otherDB replaces only the database name used for
			// the connection below.
			CESTypeConnState newSt = st;
			if (otherDB != "")
			{
				newSt.db = otherDB;
			}
			// All sub-tables and helper repositories below are connected to this single access
			// object, so they share one connection and any transaction opened on it.
			m_oDba = DBHelper.CreateDba(newSt);
			m_bInTransTriggerByOther = false;
			m_oConnState = newSt;
			// When no explicit local key is given, the database name from the caller's st is used,
			// e.g. st.db "ES" with localDbKey "" gives "ES".
			m_sLocalDbKey = string.IsNullOrEmpty(localDbKey) ? st.db : localDbKey;
			// MainTable and every sub-table that Init_ registered must be connected before
			// SubTable(...) rows can be read or written; skipping this leaves them without a
			// database access object.
			MainTable.Connect(m_oDba);
			
			foreach (BOTable t in m_SubTables.Values)
			{
				t.Connect(m_oDba);
			}
			// The helper repositories are connected last; classRepo, viewRepo, tableRepo, stdRepo
			// and tmpHelper are only used during import, where they resolve classes, save views
			// and load table and dictionary lists.
			classRepo.Connect(m_oDba);
			tmpHelper.Connect(m_oDba);
			viewRepo.Connect(m_oDba);
			tableRepo.Connect(m_oDba);
			stdRepo.Connect(m_oDba);
		}


		/// <summary>
		/// Declares the sub-table schema this repository reads and writes: each AddSubTable is
		/// followed by its columns and by an AddFk that ties it to its parent sub-table. The base
		/// Init_ runs first so the base object tables exist before these are added. The
		/// One2One/One2Many argument matches how the readers treat a table: One2One readers stop at
		/// the first matching row, One2Many readers collect every match.
		/// </summary>
		protected override void Init_()
		{
			base.Init_();

			///---表(ES_BIDashBoard)
			AddSubTable("ES_BIDashBoard", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One, "", "");
			// The first flag after the length is true only for key columns; ObjId is the single
			// key of the dashboard row.
			AddFldInSub("ES_BIDashBoard", "ObjId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIDashBoard", "BoardName", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIDashBoard", "ClassId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIDashBoard", "Status", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIDashBoard", "SharePublish", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIDashBoard", "SharePublishUrl", ESDataTypes.String, "", "", 1000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIDashBoard", "OnlinePublish", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIDashBoard", "OnlineRefreshSpan", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIDashBoard", "ReportPublish", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIDashBoard", "CreateUser", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIDashBoard", "CreateTime", ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIDashBoard", "CreateUserId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIDashBoard", "ThemeId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			// This AddFk names only one sub-table, unlike the later calls that name a parent and a
			// child, and joins ObjId to ObjId.
			AddFk("ES_BIDashBoard", "ObjId", "ObjId");

			///---表(ES_BITheme)
			AddSubTable("ES_BITheme", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One, "", "");
			// ThemeId is the first column whose fifteenth argument is true; every column with that
			// flag (ThemeId, CId, ManualId, DrillId, AFId, TableId, TableFldId, LogicId, GroupId,
			// NodeId, ReId) is one whose value the setters do not pass as a plain field and that
			// getIdForInsert reads back after an insert.
			AddFldInSub("ES_BITheme", "ThemeId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, true, false);
			AddFldInSub("ES_BITheme", "BuiltIn", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITheme", "ThemeName", ESDataTypes.String, "", "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITheme", "PreviewPic", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITheme", "TopStyle", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITheme", "LeftNavStyle", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITheme", "PanelStyle", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITheme", "WorkZoneStyle", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITheme", "BGPic", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITheme", "ComponentTitleStyle", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITheme", "ComponentContentStyle", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITheme", "ComponentBGPic", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITheme", "IsDefault", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			// Styles is declared with length 1500 here and in ES_BIComponent and ES_BIAnalyseFld.
			AddFldInSub("ES_BITheme", "Styles", ESDataTypes.String, "", "", 1500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			// A dashboard points at one theme through ThemeId; getBIThemeFldValuesFromTable uses
			// this same column to pick the theme row.
			AddFk("ES_BIDashBoard", "ES_BITheme", "ThemeId", "ThemeId");

			///---表(ES_BIComponent)
			AddSubTable("ES_BIComponent", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			// Components hang off a dashboard through ObjId and carry their own generated CId,
			// which every component child table below uses as its link.
			AddFldInSub("ES_BIComponent", "CId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, true, false);
			AddFldInSub("ES_BIComponent", "TableId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "ObjId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "Title", ESDataTypes.String, "", "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "TitleHtml", ESDataTypes.String, "", "", 3000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "ShowTitle", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "ParentCId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "BGColor", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "HintStyle", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "Interval", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			// SQLTxt is declared with length 0, as are DataView, StdName and FullName further
			// down.
			AddFldInSub("ES_BIComponent", "SQLTxt", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "Type", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "StaticType", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "StaticTxt", ESDataTypes.String, "", "", 2000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "StaticPic", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "StaticPicJump", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "StaticPageURL", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "StaticButtonType", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "StaticButtonPic", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "StaticButtonTheme", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "StaticButtonClick", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "StaticButtonJumpUrl", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "StaticButtonJumpWin", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "StaticButtonJumpParam", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "FilterType", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "FilterTableId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "FilterTableFldIds", ESDataTypes.String, "", "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "FilterOrderByFlds", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "FillterMultiSelect", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "FilterCond", ESDataTypes.String, "", "", 4000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "ChartType", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "ChartStyle", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "ChartColor", ESDataTypes.String, "", "", 4000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "ChartSize", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "ChartFontColor", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "Margin", ESDataTypes.String, "", "", 1000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "DTFullData", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "Styles", ESDataTypes.String, "", "", 1500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponent", "DefaultVal", ESDataTypes.String, "", "", 4000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			// Links components to the dashboard by ObjId; getComponentFldValuesFromTable filters
			// rows on the same column.
			AddFk("ES_BIDashBoard", "ES_BIComponent", "ObjId", "ObjId");

			///---表(ES_BIComponentJump)
			AddSubTable("ES_BIComponentJump", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			// Jump rows have the two-column key CId plus FilterCId, which
			// replaceBIComponentJumpData passes to Update2DB as its key.
			AddFldInSub("ES_BIComponentJump", "CId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponentJump", "FilterCId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponentJump", "DesCId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIComponentJump", "DesBoardId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			// Jumps belong to a component through CId.
			AddFk("ES_BIComponent", "ES_BIComponentJump", "CId", "CId");

			///---表(ES_BILinkage)
			AddSubTable("ES_BILinkage", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			// A linkage is keyed by source component CId plus target DesCId; the manual linkage
			// rows below join on both columns.
			AddFldInSub("ES_BILinkage", "CId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BILinkage", "DesCId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BILinkage", "Auto", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			AddFk("ES_BIComponent", "ES_BILinkage", "CId", "CId");

			///---表(ES_BILinkAgeManual)
			AddSubTable("ES_BILinkAgeManual", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			AddFldInSub("ES_BILinkAgeManual", "ManualId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, true, false);
			AddFldInSub("ES_BILinkAgeManual", "ManualName", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BILinkAgeManual", "ActionType", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BILinkAgeManual", "ActionAFId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BILinkAgeManual", "DesCId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BILinkAgeManual", "DesChildCId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BILinkAgeManual", "CId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			// The two-column link means a manual linkage belongs to exactly one source/target
			// pair, which getManualFldValuesFromTable reproduces by comparing both CId and DesCId.
			AddFk("ES_BILinkage", "ES_BILinkAgeManual", "CId,DesCId", "CId,DesCId");

			///---表(ES_BILinkAgeManualFld)
			AddSubTable("ES_BILinkAgeManualFld", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			// Manual linkage field rows declare no key column and are matched to their manual
			// linkage only through ManualId.
			AddFldInSub("ES_BILinkAgeManualFld", "ManualId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BILinkAgeManualFld", "TableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BILinkAgeManualFld", "DesTableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			AddFk("ES_BILinkAgeManual", "ES_BILinkAgeManualFld", "ManualId", "ManualId");

			///---表(ES_BIAnalyseFilter)
			AddSubTable("ES_BIAnalyseFilter", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One, "", "");
			// One analysis filter per component, keyed by CId; the reader keeps the first matching
			// row.
			AddFldInSub("ES_BIAnalyseFilter", "CId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFilter", "FilterCond", ESDataTypes.String, "", "", 4000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFilter", "RuleSpec", ESDataTypes.String, "", "", 4000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			AddFk("ES_BIComponent", "ES_BIAnalyseFilter", "CId", "CId");

			///---表(ES_BIAnalyseDrill)
			AddSubTable("ES_BIAnalyseDrill", "ES_v_BIAnalyseDrill", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			AddFldInSub("ES_BIAnalyseDrill", "DrillId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, true, false);
			AddFldInSub("ES_BIAnalyseDrill", "CId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "Name", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "Type", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "Level1TableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "Level2TableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "Level3TableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "Level4TableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "CodeTableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "CodeRange", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "CodeShowTableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "KeyTableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "KeyParentTableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "KeyShowTableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "Auto", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "StdId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			// StdName and StdType are read back by getAnalyseDrillFldValuesFromTable but
			// setBIAnalyseDrillFldValues never writes them.
			AddFldInSub("ES_BIAnalyseDrill", "StdName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseDrill", "StdType", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);

			AddFk("ES_BIComponent", "ES_BIAnalyseDrill", "CId", "CId");

			///---表(ES_BIAnalyseFld)
			AddSubTable("ES_BIAnalyseFld", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			// AFId is flagged like the other generated ids but not as a key column.
			AddFldInSub("ES_BIAnalyseFld", "AFId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, true, false);
			AddFldInSub("ES_BIAnalyseFld", "DrillId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "TableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "CId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "OrderType", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "Rename", ESDataTypes.String, "", "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "DateGroupType", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "SumMode", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "FastCalMode", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "Axis", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "FormatType", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "FormatNum", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "FormatUnit", ESDataTypes.String, "", "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "FormatPrefix", ESDataTypes.String, "", "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "FormatSuffix", ESDataTypes.String, "", "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "ThousandSymbol", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "OrderNum", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "Status", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BIAnalyseFld", "Styles", ESDataTypes.String, "", "", 1500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			AddFk("ES_BIComponent", "ES_BIAnalyseFld", "CId", "CId");

			///---表(ES_BITable)
			AddSubTable("ES_BITable", "ES_v_BITable", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One, "", "");
			AddFldInSub("ES_BITable", "TableId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, true, false);
			AddFldInSub("ES_BITable", "TableName", ESDataTypes.String, "", "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITable", "ClassId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITable", "BuiltIn", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITable", "DtId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITable", "ObjId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITable", "GenDataView", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITable", "DataView", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITable", "FilterCond", ESDataTypes.String, "", "", 4000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITable", "RuleSpec", ESDataTypes.String, "", "", 4000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITable", "DBType", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITable", "CreateTime", ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITable", "CreateUserId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITable", "CreateUser", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITable", "FullName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);

			// A component references one BI table through TableId; getTablesFldValuesFromTable
			// follows this link and skips components whose TableId is 0.
			AddFk("ES_BIComponent", "ES_BITable", "TableId", "TableId");

			///---表(ES_BITableField)
			AddSubTable("ES_BITableField", "ES_v_BITableField", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			AddFldInSub("ES_BITableField", "TableFldId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, true, false);
			AddFldInSub("ES_BITableField", "TableId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableField", "FldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableField", "Rename", ESDataTypes.String, "", "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableField", "CalFormula", ESDataTypes.String, "", "", 2000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableField", "SumMode", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableField", "OrderNum", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableField", "GeoType", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableField", "SrcTableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableField", "SrcReNodeId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableField", "DtName", ESDataTypes.String, "", "", 200, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableField", "FldName", ESDataTypes.String, "", "", 100, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);

			// Fields belong to a BI table by TableId.
			AddFk("ES_BITable", "ES_BITableField", "TableId", "TableId");

			///---表(ES_BITableGeoMatch)
			AddSubTable("ES_BITableGeoMatch", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			// Geo matches have the two-column key TableFldId plus UserGeoName; getGeoMatchList
			// calls CheckUnique before each insert.
			AddFldInSub("ES_BITableGeoMatch", "TableFldId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableGeoMatch", "UserGeoName", ESDataTypes.String, "", "", 200, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableGeoMatch", "GeoId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			AddFk("ES_BITableField", "ES_BITableGeoMatch", "TableFldId", "TableFldId");

			///---表(ES_BITableLogic)
			AddSubTable("ES_BITableLogic", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			AddFldInSub("ES_BITableLogic", "LogicId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, true, false);
			AddFldInSub("ES_BITableLogic", "TableId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableLogic", "SrcTableId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableLogic", "DesTableId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			AddFk("ES_BITable", "ES_BITableLogic", "TableId", "TableId");

			///---表(ES_BITableLogicFld)
			AddSubTable("ES_BITableLogicFld", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			// Logic field rows are keyed by LogicId plus SrcTableFldId, the same pair
			// replaceTableLogicFldData passes to Update2DB.
			AddFldInSub("ES_BITableLogicFld", "LogicId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableLogicFld", "SrcTableFldId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableLogicFld", "DesTableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			AddFk("ES_BITableLogic", "ES_BITableLogicFld", "LogicId", "LogicId");

			///---表(ES_BITableReGroup)
			AddSubTable("ES_BITableReGroup", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			// Regroups, nodes and relations all belong directly to a BI table by TableId; nodes
			// and relations also refer to groups and nodes of the same table through their own
			// ids.
			AddFldInSub("ES_BITableReGroup", "GroupId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, true, false);
			AddFldInSub("ES_BITableReGroup", "TableId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableReGroup", "FilterCond", ESDataTypes.String, "", "", 4000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableReGroup", "RuleSpec", ESDataTypes.String, "", "", 4000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableReGroup", "Margin", ESDataTypes.String, "", "", 1000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			AddFk("ES_BITable", "ES_BITableReGroup", "TableId", "TableId");

			///---表(ES_BITableReNode)
			AddSubTable("ES_BITableReNode", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			AddFldInSub("ES_BITableReNode", "NodeId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, true, false);
			AddFldInSub("ES_BITableReNode", "GroupId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableReNode", "TableId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableReNode", "NodeTableId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableReNode", "Margin", ESDataTypes.String, "", "", 1000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			AddFk("ES_BITable", "ES_BITableReNode", "TableId", "TableId");

			///---表(ES_BITableRelation)
			AddSubTable("ES_BITableRelation", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			AddFldInSub("ES_BITableRelation", "ReId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, true, false);
			AddFldInSub("ES_BITableRelation", "TableId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableRelation", "LGroupId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableRelation", "LNodeId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableRelation", "ReType", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableRelation", "RGroupId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableRelation", "RNodeId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			AddFk("ES_BITable", "ES_BITableRelation", "TableId", "TableId");

			///---表(ES_BITableReFld)
			AddSubTable("ES_BITableReFld", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
			// Relation field rows are keyed by ReId plus LTableFldId, the key
			// replaceTableReFldData uses when it rewrites them.
			AddFldInSub("ES_BITableReFld", "ReId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableReFld", "LTableFldId", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
			AddFldInSub("ES_BITableReFld", "RTableFldId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

			AddFk("ES_BITableRelation", "ES_BITableReFld", "ReId", "ReId");
		}



		/// <summary>
		/// 设置BIDashBoards字段
		/// </summary>
		/// <param name="dashBoard"></param>
		private void setBIDashboardFldValues(ESBIDashBoard dashBoard)
		{
			// Copies the base object state into the base tables through _SetBO0 before the
			// dashboard row is filled; everything goes into row 0 because a dashboard has one
			// ES_BIDashBoard row.
			cBO bo = dashBoard;
			_SetBO0(ref bo, true, false);
			int rowIndex = 0;

			BOTable t = SubTable("ES_BIDashBoard");
			t.SetFldValue("ObjId", dashBoard.ObjId, rowIndex, false);

			t.SetFldValue("BoardName", dashBoard.BoardName, rowIndex, false);
			t.SetFldValue("ClassId", dashBoard.ClassId, rowIndex, false);
			// Booleans are stored as 1 or 0; the readers turn any non-zero value back into true,
			// so 2 would read as true.
			t.SetFldValue("Status", dashBoard.Status ? 1 : 0, rowIndex, false);
			t.SetFldValue("SharePublish", dashBoard.SharePublish ? 1 : 0, rowIndex, false);
			t.SetFldValue("SharePublishUrl", dashBoard.SharePublishUrl, rowIndex, false);
			t.SetFldValue("OnlinePublish", dashBoard.OnlinePublish ? 1 : 0, rowIndex, false);
			t.SetFldValue("OnlineRefreshSpan", dashBoard.OnlineRefreshSpan, rowIndex, false);
			t.SetFldValue("ReportPublish", dashBoard.ReportPublish ? 1 : 0, rowIndex, false);
			t.SetFldValue("CreateUser", dashBoard.CreateUser, rowIndex, false);
			t.SetFldValue("CreateTime", dashBoard.CreateTime, rowIndex, false);
			t.SetFldValue("CreateUserId", dashBoard.CreateUserId, rowIndex, false);
			t.SetFldValue("ThemeId", dashBoard.ThemeId, rowIndex, false);
		}

		/// <summary>
		/// 设置BITheme字段
		/// </summary>
		/// <param name="dataBoard"></param>
		private void setBIThemeFldValues(ESBITheme dataBoard)
		{
			// Writes row 0 of the theme sub-table and leaves ThemeId out, so an insert gets its id
			// from the database and getBIThemeInfoFromXmlElement reads it back with
			// getIdForInsert.
			BOTable t = SubTable("ES_BITheme");
			t.SetFldValue("BuiltIn", dataBoard.BuiltIn ? 1 : 0, 0, false);
			t.SetFldValue("ThemeName", dataBoard.ThemeName, 0, false);
			t.SetFldValue("PreviewPic", dataBoard.PreviewPic, 0, false);
			t.SetFldValue("TopStyle", dataBoard.TopStyle, 0, false);
			t.SetFldValue("LeftNavStyle", dataBoard.LeftNavStyle, 0, false);
			t.SetFldValue("PanelStyle", dataBoard.PanelStyle, 0, false);
			t.SetFldValue("WorkZoneStyle", dataBoard.WorkZoneStyle, 0, false);
			t.SetFldValue("BGPic", dataBoard.BGPic, 0, false);
			t.SetFldValue("ComponentTitleStyle", dataBoard.ComponentTitleStyle, 0, false);
			t.SetFldValue("ComponentContentStyle", dataBoard.ComponentContentStyle, 0, false);
			t.SetFldValue("ComponentBGPic", dataBoard.ComponentBGPic, 0, false);
			// IsDefault is stored as the integer given, not as a 1/0 boolean.
			t.SetFldValue("IsDefault", dataBoard.IsDefault, 0, false);
			t.SetFldValue("Styles", dataBoard.Styles, 0, false);
		}

		/// <summary>
		/// 设置ComponentList字段
		/// </summary>
		/// <param name="component"></param>
		/// <param name="rowIndex"></param>
		private void setComponentFldValues(ESBIComponent component, int rowIndex = 0)
		{
			// Fills one component row at rowIndex; inserts use row 0, while replaceBIComponentData
			// passes 0, 1, 2... to stage many rows for one Update2DB call.
			BOTable t = SubTable("ES_BIComponent");
			t.SetFldValue("BGColor", component.BGColor, rowIndex, false);
			t.SetFldValue("ChartColor", component.ChartColor, rowIndex, false);
			t.SetFldValue("ChartFontColor", component.ChartFontColor, rowIndex, false);
			t.SetFldValue("ChartSize", component.ChartSize, rowIndex, false);
			t.SetFldValue("ChartStyle", component.ChartStyle, rowIndex, false);
			t.SetFldValue("ChartType", component.ChartType, rowIndex, false);
			// CId goes through the four-argument SetFldValue overload with CId given for both
			// values, unlike the other columns that use (value, rowIndex, false).
			t.SetFldValue("CId", component.CId, component.CId, rowIndex);
			t.SetFldValue("DTFullData", component.DTFullData ? 1 : 0, rowIndex, false);
			t.SetFldValue("FillterMultiSelect", component.FillterMultiSelect ? 1 : 0, rowIndex, false);

			t.SetFldValue("FilterCond", component.FilterCond, rowIndex, false);
			t.SetFldValue("FilterTableFldIds", component.FilterTableFldIds, rowIndex, false);
			t.SetFldValue("FilterOrderByFlds", component.FilterOrderByFlds, rowIndex, false);
			t.SetFldValue("FilterTableId", component.FilterTableId, rowIndex, false);
			t.SetFldValue("FilterType", component.FilterType, rowIndex, false);
			t.SetFldValue("HintStyle", component.HintStyle, rowIndex, false);
			t.SetFldValue("Interval", component.Interval, rowIndex, false);
			t.SetFldValue("Margin", component.Margin, rowIndex, false);
			t.SetFldValue("ObjId", component.ObjId, rowIndex, false);
			t.SetFldValue("ParentCId", component.ParentCId, rowIndex, false);
			t.SetFldValue("ShowTitle", component.ShowTitle ? 1 : 0, rowIndex, false);
			t.SetFldValue("SQLTxt", component.SQLTxt, rowIndex, false);
			t.SetFldValue("StaticButtonClick", component.StaticButtonClick, rowIndex, false);
			// StaticButtonJumpParam and StaticButtonJumpWin are declared Int32 and stored as 1/0
			// here from booleans.
			t.SetFldValue("StaticButtonJumpParam", component.StaticButtonJumpParam ? 1 : 0, rowIndex, false);
			t.SetFldValue("StaticButtonJumpUrl", component.StaticButtonJumpUrl, rowIndex, false);
			t.SetFldValue("StaticButtonJumpWin", component.StaticButtonJumpWin ? 1 : 0, rowIndex, false);

			t.SetFldValue("StaticButtonPic", component.StaticButtonPic, rowIndex, false);
			t.SetFldValue("StaticButtonTheme", component.StaticButtonTheme, rowIndex, false);
			t.SetFldValue("StaticButtonType", component.StaticButtonType, rowIndex, false);
			t.SetFldValue("StaticPageURL", component.StaticPageURL, rowIndex, false);
			t.SetFldValue("StaticPic", component.StaticPic, rowIndex, false);
			t.SetFldValue("StaticPicJump", component.StaticPicJump, rowIndex, false);
			t.SetFldValue("StaticTxt", component.StaticTxt, rowIndex, false);
			t.SetFldValue("StaticType", component.StaticType, rowIndex, false);
			t.SetFldValue("Styles", component.Styles, rowIndex, false);
			t.SetFldValue("TableId", component.TableId, rowIndex, false);

			t.SetFldValue("Title", component.Title, rowIndex, false);
			t.SetFldValue("TitleHtml", component.TitleHtml, rowIndex, false);
			t.SetFldValue("Type", component.Type, rowIndex, false);
			t.SetFldValue("DefaultVal", component.DefaultVal, rowIndex, false);
		}

		/// <summary>
		/// 设置ComponentJumpList字段
		/// </summary>
		/// <param name="jump"></param>
		/// <param name="rowIndex"></param>
		private void setComponentJumpFldValues(ESBIComponentJump jump, int rowIndex = 0)
		{
			// Both key columns use the four-argument overload; FilterCId gets FilterCId_0 as its
			// second value, and FilterCId is both a key and an updated column in
			// replaceBIComponentJumpData's Update2DB call.
			BOTable t = SubTable("ES_BIComponentJump");
			t.SetFldValue("CId", jump.CId, jump.CId, rowIndex);
			t.SetFldValue("FilterCId", jump.FilterCId, jump.FilterCId_0, rowIndex);
			t.SetFldValue("DesCId", jump.DesCId, rowIndex, false);
			t.SetFldValue("DesBoardId", jump.DesBoardId, rowIndex, false);
		}

		/// <summary>
		/// 设置ComponentLinkageList字段
		/// </summary>
		/// <param name="linkage"></param>
		/// <param name="rowIndex"></param>
		private void setComponentLinkageFldValues(ESBILinkage linkage, int rowIndex = 0)
		{
			// DesCId gets DesCId_0 as its second value; replaceBILinkageData keys on CId,DesCId
			// while also rewriting DesCId.
			BOTable t = SubTable("ES_BILinkage");
			t.SetFldValue("CId", linkage.CId, linkage.CId, rowIndex);
			t.SetFldValue("DesCId", linkage.DesCId, linkage.DesCId_0, rowIndex);
			t.SetFldValue("Auto", linkage.Auto ? 1 : 0, rowIndex, false);
		}

		/// <summary>
		/// 设置ManualList字段
		/// </summary>
		/// <param name="manual"></param>
		/// <param name="rowIndex"></param>
		private void SetComponentManualFldValues(ESBILinkAgeManual manual, int rowIndex = 0)
		{
			// ManualId uses the four-argument overload with the same value twice; the other
			// columns are plain writes.
			BOTable t = SubTable("ES_BILinkAgeManual");
			t.SetFldValue("ManualId", manual.ManualId, manual.ManualId, rowIndex);
			t.SetFldValue("ManualName", manual.ManualName, rowIndex, false);
			t.SetFldValue("ActionType", manual.ActionType, rowIndex, false);
			t.SetFldValue("ActionAFId", manual.ActionAFId, rowIndex, false);
			t.SetFldValue("DesCId", manual.DesCId, rowIndex, false);
			t.SetFldValue("DesChildCId", manual.DesChildCId, rowIndex, false);
			t.SetFldValue("CId", manual.CId, rowIndex, false);
		}

		/// <summary>
		/// 设置FldList字段
		/// </summary>
		/// <param name="fld"></param>
		/// <param name="rowIndex"></param>
		private void SetComponentManualFldFldValues(ESBILinkAgeManualFld fld, int rowIndex = 0)
		{
			// All three columns use the four-argument overload with the _0 file value as the
			// second value.
			BOTable t = SubTable("ES_BILinkAgeManualFld");
			t.SetFldValue("ManualId", fld.ManualId, fld.ManualId_0, rowIndex);
			t.SetFldValue("TableFldId", fld.TableFldId, fld.TableFldId_0, rowIndex);
			t.SetFldValue("DesTableFldId", fld.DesTableFldId, fld.DesTableFldId_0, rowIndex);
		}

		/// <summary>
		/// 设置comAnalyseFilter字段
		/// </summary>
		/// <param name="filter"></param>
		/// <param name="rowIndex"></param>
		private void setBIAnalyseFilterValues(ESBIAnalyseFilter filter, int rowIndex = 0)
		{
			// Plain writes of the three filter columns, all at the given row.
			BOTable t = SubTable("ES_BIAnalyseFilter");
			t.SetFldValue("CId", filter.CId, rowIndex, false);
			t.SetFldValue("FilterCond", filter.FilterCond, rowIndex, false);
			t.SetFldValue("RuleSpec", filter.RuleSpec, rowIndex, false);
		}

		/// <summary>
		/// 设置drillList字段
		/// </summary>
		/// <param name="drill"></param>
		/// <param name="rowIndex"></param>
		private void setBIAnalyseDrillFldValues(ESBIAnalyseDrill drill, int rowIndex = 0)
		{
			// StdName and StdType are not written, since the table declares them as flagged
			// columns that only the reader uses.
			BOTable t = SubTable("ES_BIAnalyseDrill");
			t.SetFldValue("DrillId", drill.DrillId, drill.DrillId, rowIndex);
			t.SetFldValue("CId", drill.CId, rowIndex, false);
			t.SetFldValue("Name", drill.Name, rowIndex, false);
			t.SetFldValue("Type", drill.Type, rowIndex, false);
			t.SetFldValue("Level1TableFldId", drill.Level1TableFldId, rowIndex, false);
			t.SetFldValue("Level2TableFldId", drill.Level2TableFldId, rowIndex, false);
			t.SetFldValue("Level3TableFldId", drill.Level3TableFldId, rowIndex, false);
			t.SetFldValue("Level4TableFldId", drill.Level4TableFldId, rowIndex, false);
			t.SetFldValue("CodeTableFldId", drill.CodeTableFldId, rowIndex, false);
			t.SetFldValue("CodeRange", drill.CodeRange, rowIndex, false);
			t.SetFldValue("CodeShowTableFldId", drill.CodeShowTableFldId, rowIndex, false);
			t.SetFldValue("KeyTableFldId", drill.KeyTableFldId, rowIndex, false);
			t.SetFldValue("KeyParentTableFldId", drill.KeyParentTableFldId, rowIndex, false);
			t.SetFldValue("KeyShowTableFldId", drill.KeyShowTableFldId, rowIndex, false);
			t.SetFldValue("Auto", drill.Auto ? 1 : 0, rowIndex, false);
			t.SetFldValue("StdId", drill.StdId, rowIndex, false);
		}

		/// <summary>
		/// 设置fldList字段
		/// </summary>
		/// <param name="fld"></param>
		/// <param name="rowIndex"></param>
		private void setBIAnalyseFldFldValues(ESBIAnalyseFld fld, int rowIndex = 0)
		{
			// AFId uses the four-argument overload; ThousandSymbol is stored as 1/0.
			BOTable t = SubTable("ES_BIAnalyseFld");
			t.SetFldValue("AFId", fld.AFId, fld.AFId, rowIndex);
			t.SetFldValue("DrillId", fld.DrillId, rowIndex, false);
			t.SetFldValue("TableFldId", fld.TableFldId, rowIndex, false);
			t.SetFldValue("CId", fld.CId, rowIndex, false);
			t.SetFldValue("OrderType", fld.OrderType, rowIndex, false);
			t.SetFldValue("Rename", fld.Rename, rowIndex, false);
			t.SetFldValue("DateGroupType", fld.DateGroupType, rowIndex, false);
			t.SetFldValue("SumMode", fld.SumMode, rowIndex, false);
			t.SetFldValue("FastCalMode", fld.FastCalMode, rowIndex, false);
			t.SetFldValue("Axis", fld.Axis, rowIndex, false);
			t.SetFldValue("FormatType", fld.FormatType, rowIndex, false);
			t.SetFldValue("FormatNum", fld.FormatNum, rowIndex, false);
			t.SetFldValue("FormatUnit", fld.FormatUnit, rowIndex, false);
			t.SetFldValue("FormatPrefix", fld.FormatPrefix, rowIndex, false);
			t.SetFldValue("FormatSuffix", fld.FormatSuffix, rowIndex, false);
			t.SetFldValue("ThousandSymbol", fld.ThousandSymbol ? 1 : 0, rowIndex, false);
			t.SetFldValue("OrderNum", fld.OrderNum, rowIndex, false);
			t.SetFldValue("Status", fld.Status, rowIndex, false);
			t.SetFldValue("Styles", fld.Styles, rowIndex, false);
		}

		/// <summary>
		/// 设置tables字段
		/// </summary>
		/// <param name="item"></param>
		/// <param name="rowIndex"></param>
		private void setBITableFldValues(ESBITable item, int rowIndex = 0)
		{
			// TableId is not written here, so inserts take a generated id that
			// replaceBIStaticTableOrGeoTableInfo0 reads back with getIdForInsert.
			BOTable t = SubTable("ES_BITable");
			t.SetFldValue("TableName", item.TableName, rowIndex, false);
			t.SetFldValue("ClassId", item.ClassId, rowIndex, false);
			// BuiltIn is written as an integer kind; the readers and importers compare it with
			// values such as 0, 1, 3, 10 and 11.
			t.SetFldValue("BuiltIn", item.BuiltIn, rowIndex, false);
			t.SetFldValue("DtId", item.DtId, rowIndex, false);
			t.SetFldValue("ObjId", item.ObjId, rowIndex, false);
			t.SetFldValue("GenDataView", item.GenDataView ? 1 : 0, rowIndex, false);
			t.SetFldValue("DataView", item.DataView, rowIndex, false);
			t.SetFldValue("FilterCond", item.FilterCond, rowIndex, false);
			t.SetFldValue("RuleSpec", item.RuleSpec, rowIndex, false);
			t.SetFldValue("DBType", item.DBType, rowIndex, false);
			t.SetFldValue("CreateTime", item.CreateTime, rowIndex, false);
			t.SetFldValue("CreateUserId", item.CreateUserId, rowIndex, false);
			t.SetFldValue("CreateUser", item.CreateUser, rowIndex, false);
		}

		/// <summary>
		/// 设置tableFldList字段
		/// </summary>
		/// <param name="fld"></param>
		/// <param name="rowIndex"></param>
		private void setBITableFldFldValues(ESBITableField fld, int rowIndex = 0)
		{
			BOTable t = SubTable("ES_BITableField");
			// TableFldId uses the four-argument overload with the same value twice;
			// replaceTableFldData keys its update on this column.
			t.SetFldValue("TableFldId", fld.TableFldId, fld.TableFldId, rowIndex);
			t.SetFldValue("TableId", fld.TableId, rowIndex, false);
			t.SetFldValue("FldId", fld.FldId, rowIndex, false);
			t.SetFldValue("Rename", fld.Rename, rowIndex, false);
			t.SetFldValue("CalFormula", fld.CalFormula, rowIndex, false);
			t.SetFldValue("SumMode", fld.SumMode, rowIndex, false);
			t.SetFldValue("OrderNum", fld.OrderNum, rowIndex, false);
			t.SetFldValue("GeoType", fld.GeoType, rowIndex, false);
			t.SetFldValue("SrcTableFldId", fld.SrcTableFldId, rowIndex, false);
			t.SetFldValue("SrcReNodeId", fld.SrcReNodeId, rowIndex, false);
		}

		/// <summary>
		/// 设置GeoMatchList
		/// </summary>
		/// <param name="geoMatch"></param>
		/// <param name="rowIndex"></param>
		private void setBITableGeoMatchFldValues(ESBITableGeoMatch geoMatch, int rowIndex = 0)
		{
			BOTable t = SubTable("ES_BITableGeoMatch");
			// Geo match columns are written as plain values, including the TableFldId that
			// getGeoMatchList sets to the new field id.
			t.SetFldValue("TableFldId", geoMatch.TableFldId, rowIndex, false);
			t.SetFldValue("UserGeoName", geoMatch.UserGeoName, rowIndex, false);
			t.SetFldValue("GeoId", geoMatch.GeoId, rowIndex, false);
		}

		/// <summary>
		/// 设置LogicsList
		/// </summary>
		/// <param name="logic"></param>
		/// <param name="rowIndex"></param>
		private void setBITableLogicFldValues(ESBITableLogic logic, int rowIndex = 0)
		{
			BOTable t = SubTable("ES_BITableLogic");
			// LogicId uses the four-argument overload with the same value twice;
			// replaceTableLogicData keys its update on this column.
			t.SetFldValue("LogicId", logic.LogicId, logic.LogicId, rowIndex);
			t.SetFldValue("TableId", logic.TableId, rowIndex, false);
			t.SetFldValue("SrcTableId", logic.SrcTableId, rowIndex, false);
			t.SetFldValue("DesTableId", logic.DesTableId, rowIndex, false);
		}

		/// <summary>
		/// 设置fldList
		/// </summary>
		/// <param name="fld"></param>
		/// <param name="rowIndex"></param>
		private void setBITableLogicFldFldValues(ESBITableLogicFld fld, int rowIndex = 0)
		{
			BOTable t = SubTable("ES_BITableLogicFld");
			// SrcTableFldId gets SrcTableFldId_0 as its second value, matching the key
			// LogicId,SrcTableFldId used by replaceTableLogicFldData.
			t.SetFldValue("LogicId", fld.LogicId, fld.LogicId, rowIndex);
			t.SetFldValue("SrcTableFldId", fld.SrcTableFldId, fld.SrcTableFldId_0, rowIndex);
			t.SetFldValue("DesTableFldId", fld.DesTableFldId, rowIndex, false);
		}
		/// <summary>
		/// 设置ReGroupsList
		/// </summary>
		/// <param name="group"></param>
		/// <param name="rowIndex"></param>
		private void setBITableReGroupFldValues(ESBITableReGroup group, int rowIndex = 0)
		{
			BOTable t = SubTable("ES_BITableReGroup");
			// GroupId uses the four-argument overload with the same value twice; the rest are
			// plain writes.
			t.SetFldValue("GroupId", group.GroupId, group.GroupId, rowIndex);
			t.SetFldValue("FilterCond", group.FilterCond, rowIndex, false);
			t.SetFldValue("Margin", group.Margin, rowIndex, false);
			t.SetFldValue("RuleSpec", group.RuleSpec, rowIndex, false);
			t.SetFldValue("TableId", group.TableId, rowIndex, false);
		}
		/// <summary>
		/// 设置ReNodesList
		/// </summary>
		/// <param name="node"></param>
		/// <param name="rowIndex"></param>
		private void setBITableReNodeFldValues(ESBITableReNode node, int rowIndex = 0)
		{
			BOTable t = SubTable("ES_BITableReNode");
			// NodeId uses the four-argument overload with the same value twice;
			// replaceTableReNodeData keys its update on this column.
			t.SetFldValue("NodeId", node.NodeId, node.NodeId, rowIndex);
			t.SetFldValue("GroupId", node.GroupId, rowIndex, false);
			t.SetFldValue("TableId", node.TableId, rowIndex, false);
			t.SetFldValue("NodeTableId", node.NodeTableId, rowIndex, false);
			t.SetFldValue("Margin", node.Margin, rowIndex, false);
		}
		/// <summary>
		/// 设置RelationsList
		/// </summary>
		/// <param name="relation"></param>
		/// <param name="rowIndex"></param>
		private void setBITableRelationFldValues(ESBITableRelation relation, int rowIndex = 0)
		{
			BOTable t = SubTable("ES_BITableRelation");
			// ReId uses the four-argument overload with the same value twice;
			// replaceTableRelationData keys its update on this column.
			t.SetFldValue("ReId", relation.ReId, relation.ReId, rowIndex);
			t.SetFldValue("TableId", relation.TableId, rowIndex, false);
			t.SetFldValue("LGroupId", relation.LGroupId, rowIndex, false);
			t.SetFldValue("LNodeId", relation.LNodeId, rowIndex, false);
			t.SetFldValue("ReType", relation.ReType, rowIndex, false);
			t.SetFldValue("RGroupId", relation.RGroupId, rowIndex, false);
			t.SetFldValue("RNodeId", relation.RNodeId, rowIndex, false);
		}
		/// <summary>
		/// 设置ReFldList
		/// </summary>
		/// <param name="fld"></param>
		/// <param name="rowIndex"></param>
		private void setBITableReFldFldValues(ESBITableReFld fld, int rowIndex = 0)
		{
			BOTable t = SubTable("ES_BITableReFld");
			// LTableFldId gets LTableFldId_0 as its second value, matching the key
			// ReId,LTableFldId used by replaceTableReFldData.
			t.SetFldValue("ReId", fld.ReId, fld.ReId, rowIndex);
			t.SetFldValue("LTableFldId", fld.LTableFldId, fld.LTableFldId_0, rowIndex);
			t.SetFldValue("RTableFldId", fld.RTableFldId, rowIndex, false);
		}

		/// <summary>
		/// 从表里面创建一个表实例
		/// </summary>
		/// <param name="rowIndex"></param>
		/// <returns></returns>
		private ESBIDashBoard createBIDashboardFromTable(int rowIndex = 0, bool fileExport = false)
		{
			// Builds a dashboard from the loaded row at rowIndex: _GetBO0 fills the base object
			// fields first, which sets ObjId, and the sub-table readers then match their rows
			// against that ObjId.
			ESBIDashBoard dataBoard = new ESBIDashBoard();
			cBO bo = dataBoard;
			_GetBO0(ref bo, rowIndex, false, false);

			// The dashboard row is found by ObjId rather than by rowIndex, so it works whether the
			// dashboard sub-table holds one row or many.
			getBIDashboardFldValuesFromTable(ref dataBoard);
			//非文件导入，会导出全部字段
			if (fileExport)
			{
				getBIThemeFldValuesFromTable(ref dataBoard);
				getComponentFldValuesFromTable(ref dataBoard);
			}

			// With fileExport false, BITheme and ComponentList are left as the new object has
			// them, which is how GetAll and a plain GetOne return boards.
			return dataBoard;
		}

		/// <summary>
		/// 从表里面获取"ES_BIDashBoard"的字段
		/// </summary>
		/// <param name="dataBoard"></param>
		private void getBIDashboardFldValuesFromTable(ref ESBIDashBoard dataBoard)
		{
			// Scans every loaded dashboard row and copies the first whose ObjId matches; if none
			// matches, the board keeps its default field values.
			BOTable t = null;
			t = SubTable("ES_BIDashBoard");

			for (int i = 0; i < t.RecordNum; i++)
			{
				if (dataBoard.ObjId == t.GetFldValue<int>("ObjId", i))
				{
					dataBoard.BoardName = t.GetFldValue<string>("BoardName", i);
					dataBoard.ClassId = t.GetFldValue<int>("ClassId", i);
					dataBoard.CreateTime = t.GetFldValue<DateTime>("CreateTime", i);
					dataBoard.CreateUser = t.GetFldValue<string>("CreateUser", i);
					dataBoard.CreateUserId = t.GetFldValue<int>("CreateUserId", i);
					// Zero maps to false and every other value to true, e.g. 1 or 2 gives true.
					dataBoard.OnlinePublish = t.GetFldValue<int>("OnlinePublish", i) == 0 ? false : true;
					dataBoard.OnlineRefreshSpan = t.GetFldValue<int>("OnlineRefreshSpan", i);
					dataBoard.ReportPublish = t.GetFldValue<int>("ReportPublish", i) == 0 ? false : true;
					dataBoard.SharePublish = t.GetFldValue<int>("SharePublish", i) == 0 ? false : true;
					dataBoard.SharePublishUrl = t.GetFldValue<string>("SharePublishUrl", i);
					dataBoard.Status = t.GetFldValue<int>("Status", i) == 0 ? false : true;
					dataBoard.ThemeId = t.GetFldValue<int>("ThemeId", i);
					break;
				}

			}
		}

		/// <summary>
		/// 从表里面获取"ES_BITheme"的字段
		/// </summary>
		/// <param name="dataBoard"></param>
		private void getBIThemeFldValuesFromTable(ref ESBIDashBoard dataBoard)
		{
			// BITheme is always replaced with a new object, so a board whose ThemeId has no loaded
			// theme row still gets an empty theme rather than null.
			BOTable t = null;
			t = SubTable("ES_BITheme");

			dataBoard.BITheme = new ESBITheme();

			for (int i = 0; i < t.RecordNum; i++)
			{
				if (dataBoard.ThemeId == t.GetFldValue<int>("ThemeId", i))
				{
					dataBoard.BITheme.BGPic = t.GetFldValue<string>("BGPic", i);
					dataBoard.BITheme.BuiltIn = t.GetFldValue<int>("BuiltIn", i) == 0 ? false : true;
					dataBoard.BITheme.ComponentBGPic = t.GetFldValue<string>("ComponentBGPic", i);
					dataBoard.BITheme.ComponentContentStyle = t.GetFldValue<string>("ComponentContentStyle", i);
					dataBoard.BITheme.ComponentTitleStyle = t.GetFldValue<string>("ComponentTitleStyle", i);
					// Only the first theme row with the board's ThemeId is copied; the loop stops
					// at the break below.
					dataBoard.BITheme.IsDefault = t.GetFldValue<int>("IsDefault", i);
					dataBoard.BITheme.LeftNavStyle = t.GetFldValue<string>("LeftNavStyle", i);
					dataBoard.BITheme.PanelStyle = t.GetFldValue<string>("PanelStyle", i);
					dataBoard.BITheme.PreviewPic = t.GetFldValue<string>("PreviewPic", i);
					dataBoard.BITheme.Styles = t.GetFldValue<string>("Styles", i);
					dataBoard.BITheme.ThemeId = t.GetFldValue<int>("ThemeId", i);
					dataBoard.BITheme.ThemeName = t.GetFldValue<string>("ThemeName", i);
					dataBoard.BITheme.TopStyle = t.GetFldValue<string>("TopStyle", i);
					dataBoard.BITheme.WorkZoneStyle = t.GetFldValue<string>("WorkZoneStyle", i);

					break;
				}
			}
		}

		/// <summary>
		/// 从表里面获取componentList的字段
		/// </summary>
		/// <param name="dataBoard"></param>
		private void getComponentFldValuesFromTable(ref ESBIDashBoard dataBoard)
		{
			// Collects every loaded component row whose ObjId matches the board, copies its
			// columns, then attaches its children. The collection is keyed by the CId text and id,
			// e.g. CId 42 is added under "42" and 42.
			BOTable t = null;
			t = SubTable("ES_BIComponent");

			dataBoard.ComponentList = new ESBIComponents();
			ESBIComponent component = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (dataBoard.ObjId == t.GetFldValue<int>("ObjId", i))
				{
					component = new ESBIComponent();
					component.BGColor = t.GetFldValue<string>("BGColor", i);
					component.ChartColor = t.GetFldValue<string>("ChartColor", i);
					component.ChartFontColor = t.GetFldValue<string>("ChartFontColor", i);
					component.ChartSize = t.GetFldValue<string>("ChartSize", i);
					component.ChartStyle = t.GetFldValue<int>("ChartStyle", i);
					component.ChartType = t.GetFldValue<int>("ChartType", i);
					component.CId = t.GetFldValue<int>("CId", i);
					component.DTFullData = t.GetFldValue<int>("DTFullData", i) == 0 ? false : true;
					component.FillterMultiSelect = t.GetFldValue<int>("FillterMultiSelect", i) == 0 ? false : true;
					component.FilterCond = t.GetFldValue<string>("FilterCond", i);
					component.FilterTableFldIds = t.GetFldValue<string>("FilterTableFldIds", i);
					component.FilterOrderByFlds = t.GetFldValue<string>("FilterOrderByFlds", i);
					component.FilterTableId = t.GetFldValue<int>("FilterTableId", i);
					component.FilterType = t.GetFldValue<int>("FilterType", i);
					component.HintStyle = t.GetFldValue<string>("HintStyle", i);
					component.Interval = t.GetFldValue<int>("Interval", i);
					component.Margin = t.GetFldValue<string>("Margin", i);
					component.ObjId = t.GetFldValue<int>("ObjId", i);
					component.ParentCId = t.GetFldValue<int>("ParentCId", i);
					component.ShowTitle = t.GetFldValue<int>("ShowTitle", i) == 0 ? false : true;
					component.SQLTxt = t.GetFldValue<string>("SQLTxt", i);
					component.StaticButtonClick = t.GetFldValue<int>("StaticButtonClick", i);
					component.StaticButtonJumpParam = t.GetFldValue<int>("StaticButtonJumpParam", i) == 0 ? false : true;
					component.StaticButtonJumpUrl = t.GetFldValue<string>("StaticButtonJumpUrl", i);
					component.StaticButtonJumpWin = t.GetFldValue<int>("StaticButtonJumpWin", i) == 0 ? false : true;
					component.StaticButtonPic = t.GetFldValue<string>("StaticButtonPic", i);
					component.StaticButtonTheme = t.GetFldValue<int>("StaticButtonTheme", i);
					component.StaticButtonType = t.GetFldValue<int>("StaticButtonType", i);
					component.StaticPageURL = t.GetFldValue<string>("StaticPageURL", i);
					component.StaticPic = t.GetFldValue<string>("StaticPic", i);
					component.StaticPicJump = t.GetFldValue<string>("StaticPicJump", i);
					component.StaticTxt = t.GetFldValue<string>("StaticTxt", i);
					component.StaticType = t.GetFldValue<int>("StaticType", i);
					component.Styles = t.GetFldValue<string>("Styles", i);
					component.TableId = t.GetFldValue<int>("TableId", i);
					component.Title = t.GetFldValue<string>("Title", i);
					component.TitleHtml = t.GetFldValue<string>("TitleHtml", i);
					component.Type = t.GetFldValue<int>("Type", i);
					component.DefaultVal = t.GetFldValue<string>("DefaultVal", i);

					// Jumps and linkages are read before the analysis parts; each child reader
					// scans its own sub-table for rows with this component's CId.
					getComponentJumpFldValuesFromTable(ref component);
					getComponentLinkageFldValuesFromTable(ref component);

					getAnalyseFilerFldValuesFromTable(ref component);
					getAnalyseDrillFldValuesFromTable(ref component);

					getAnalyseFldFldValuesFromTable(ref component);
					// The BI table is read last and only when TableId is non-zero; it pulls in the
					// table's fields, logic, regroups, nodes and relations.
					getTablesFldValuesFromTable(ref component);

					dataBoard.ComponentList.Add(component.CId.ToString(), component, component.CId);
				}
			}
		}

		/// <summary>
		/// Gives the component a fresh jump list and adds every loaded jump row with the same CId,
		/// so a component without jumps ends with an empty list, not null.
		/// </summary>
		private void getComponentJumpFldValuesFromTable(ref ESBIComponent component)
		{
			BOTable t = null;
			t = SubTable("ES_BIComponentJump");

			component.JumpList = new ESBIComponentJumps();
			ESBIComponentJump jump = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (component.CId == t.GetFldValue<int>("CId", i))
				{
					jump = new ESBIComponentJump();
					jump.CId = t.GetFldValue<int>("CId", i);
					jump.DesBoardId = t.GetFldValue<int>("DesBoardId", i);
					jump.DesCId = t.GetFldValue<int>("DesCId", i);
					jump.FilterCId = t.GetFldValue<int>("FilterCId", i);
					component.JumpList.Add(jump);
				}
			}

		}

		/// <summary>
		/// Adds every loaded linkage row with this component's CId to a fresh list.
		/// </summary>
		private void getComponentLinkageFldValuesFromTable(ref ESBIComponent component)
		{
			BOTable t = null;
			t = SubTable("ES_BILinkage");

			component.LinkageList = new ESBILinkages();
			ESBILinkage linkage = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (component.CId == t.GetFldValue<int>("CId", i))
				{
					linkage = new ESBILinkage();
					linkage.CId = t.GetFldValue<int>("CId", i);
					linkage.DesCId = t.GetFldValue<int>("DesCId", i);
					linkage.Auto = t.GetFldValue<int>("Auto", i) == 0 ? false : true;
					// Manual linkage rows are only read for linkages with Auto false; an automatic
					// linkage keeps whatever ManualList the new object has.
					if (!linkage.Auto)
					{
						getManualFldValuesFromTable(ref linkage);
					}

					component.LinkageList.Add(linkage);
				}
			}
		}

		/// <summary>
		/// Matches on both CId and DesCId: for a linkage CId 5 to DesCId 9, a row with CId 5 and
		/// DesCId 7 belongs to another linkage and is skipped.
		/// </summary>
		private void getManualFldValuesFromTable(ref ESBILinkage linkage)
		{
			BOTable t = null;
			t = SubTable("ES_BILinkAgeManual");

			linkage.ManualList = new ESBILinkAgeManuals();
			ESBILinkAgeManual manual = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (linkage.CId == t.GetFldValue<int>("CId", i) && linkage.DesCId == t.GetFldValue<int>("DesCId", i))
				{
					manual = new ESBILinkAgeManual();
					manual.CId = t.GetFldValue<int>("CId", i);
					manual.DesCId = t.GetFldValue<int>("DesCId", i);
					manual.ActionAFId = t.GetFldValue<int>("ActionAFId", i);
					manual.ActionType = t.GetFldValue<int>("ActionType", i);
					manual.DesChildCId = t.GetFldValue<int>("DesChildCId", i);
					manual.ManualId = t.GetFldValue<int>("ManualId", i);
					manual.ManualName = t.GetFldValue<string>("ManualName", i);

					getManualFldFldValuesFromTable(ref manual);

					// Manual linkages are keyed by their ManualId text and id, after their field
					// rows are attached.
					linkage.ManualList.Add(manual.ManualId.ToString(), manual, manual.ManualId);
				}
			}
		}

		/// <summary>
		/// Collects every loaded manual linkage field row whose ManualId matches into a fresh list;
		/// rows have no own id, so the list is unkeyed.
		/// </summary>
		private void getManualFldFldValuesFromTable(ref ESBILinkAgeManual manual)
		{
			BOTable t = null;
			t = SubTable("ES_BILinkAgeManualFld");

			manual.FldList = new ESBILinkAgeManualFlds();
			ESBILinkAgeManualFld fld = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (manual.ManualId == t.GetFldValue<int>("ManualId", i))
				{
					fld = new ESBILinkAgeManualFld();
					fld.ManualId = t.GetFldValue<int>("ManualId", i);
					fld.DesTableFldId = t.GetFldValue<int>("DesTableFldId", i);
					fld.TableFldId = t.GetFldValue<int>("TableFldId", i);
					manual.FldList.Add(fld);
				}
			}
		}

		/// <summary>
		/// Takes the first filter row with this CId and stops; with no match, AnalyseFilter is left
		/// unchanged.
		/// </summary>
		private void getAnalyseFilerFldValuesFromTable(ref ESBIComponent component)
		{
			BOTable t = null;
			t = SubTable("ES_BIAnalyseFilter");

			for (int i = 0; i < t.RecordNum; i++)
			{
				if (component.CId == t.GetFldValue<int>("CId", i))
				{
					component.AnalyseFilter = new ESBIAnalyseFilter();
					component.AnalyseFilter.CId = t.GetFldValue<int>("CId", i);
					component.AnalyseFilter.FilterCond = t.GetFldValue<string>("FilterCond", i);
					component.AnalyseFilter.RuleSpec = t.GetFldValue<string>("RuleSpec", i);
					break;
				}
			}
		}

		/// <summary>
		/// Builds a fresh drill list from all rows with this CId; StdType is cast from the stored
		/// integer to CESEnum_StdType.
		/// </summary>
		private void getAnalyseDrillFldValuesFromTable(ref ESBIComponent component)
		{
			BOTable t = null;
			t = SubTable("ES_BIAnalyseDrill");

			component.AnalyseDrillList = new ESBIAnalyseDrills();
			ESBIAnalyseDrill drill = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (component.CId == t.GetFldValue<int>("CId", i))
				{
					drill = new ESBIAnalyseDrill();
					drill.Auto = t.GetFldValue<int>("Auto", i) == 0 ? false : true;
					drill.CId = t.GetFldValue<int>("CId", i);
					drill.CodeRange = t.GetFldValue<string>("CodeRange", i);
					drill.CodeShowTableFldId = t.GetFldValue<int>("CodeShowTableFldId", i);
					drill.CodeTableFldId = t.GetFldValue<int>("CodeTableFldId", i);
					drill.DrillId = t.GetFldValue<int>("DrillId", i);
					drill.KeyParentTableFldId = t.GetFldValue<int>("KeyParentTableFldId", i);
					drill.KeyShowTableFldId = t.GetFldValue<int>("KeyShowTableFldId", i);
					drill.KeyTableFldId = t.GetFldValue<int>("KeyTableFldId", i);
					drill.Level1TableFldId = t.GetFldValue<int>("Level1TableFldId", i);
					drill.Level2TableFldId = t.GetFldValue<int>("Level2TableFldId", i);
					drill.Level3TableFldId = t.GetFldValue<int>("Level3TableFldId", i);
					drill.Level4TableFldId = t.GetFldValue<int>("Level4TableFldId", i);
					drill.Name = t.GetFldValue<string>("Name", i);
					drill.StdId = t.GetFldValue<int>("StdId", i);
					drill.StdName = t.GetFldValue<string>("StdName", i);
					drill.StdType = (CESEnum_StdType)t.GetFldValue<int>("StdType", i);
					drill.Type = t.GetFldValue<int>("Type", i);

					component.AnalyseDrillList.Add(drill.DrillId.ToString(), drill, drill.DrillId);
				}
			}
		}

		/// <summary>
		/// Builds a fresh analysis field list from all rows with this CId, keyed by AFId text and
		/// id.
		/// </summary>
		private void getAnalyseFldFldValuesFromTable(ref ESBIComponent component)
		{
			BOTable t = null;
			t = SubTable("ES_BIAnalyseFld");

			component.AnalyseFldList = new ESBIAnalyseFlds();
			ESBIAnalyseFld fld = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (component.CId == t.GetFldValue<int>("CId", i))
				{
					fld = new ESBIAnalyseFld();
					fld.AFId = t.GetFldValue<int>("AFId", i);
					fld.Axis = t.GetFldValue<int>("Axis", i);
					fld.CId = t.GetFldValue<int>("CId", i);
					fld.DateGroupType = t.GetFldValue<int>("DateGroupType", i);
					fld.DrillId = t.GetFldValue<int>("DrillId", i);
					fld.FastCalMode = t.GetFldValue<int>("FastCalMode", i);
					fld.FormatNum = t.GetFldValue<int>("FormatNum", i);
					fld.FormatPrefix = t.GetFldValue<string>("FormatPrefix", i);
					fld.FormatSuffix = t.GetFldValue<string>("FormatSuffix", i);
					fld.FormatType = t.GetFldValue<int>("FormatType", i);
					fld.FormatUnit = t.GetFldValue<string>("FormatUnit", i);
					fld.OrderNum = t.GetFldValue<int>("OrderNum", i);
					fld.OrderType = t.GetFldValue<int>("OrderType", i);
					fld.Rename = t.GetFldValue<string>("Rename", i);
					fld.Status = t.GetFldValue<int>("Status", i);
					fld.Styles = t.GetFldValue<string>("Styles", i);
					fld.SumMode = t.GetFldValue<int>("SumMode", i);
					fld.TableFldId = t.GetFldValue<int>("TableFldId", i);
					fld.ThousandSymbol = t.GetFldValue<int>("ThousandSymbol", i) == 0 ? false : true;

					component.AnalyseFldList.Add(fld.AFId.ToString(), fld, fld.AFId);
				}
			}
		}

		/// <summary>
		/// A component with TableId 0 gets no BI table and keeps its current Table value.
		/// </summary>
		private void getTablesFldValuesFromTable(ref ESBIComponent component)
		{
			if (component.TableId == 0)
			{
				return;
			}
			BOTable t = null;
			t = SubTable("ES_BITable");

			// The table object is created before the loop but only assigned to the component when
			// a row with the component's TableId is found.
			ESBITable table = new ESBITable();
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (component.TableId == t.GetFldValue<int>("TableId", i))
				{
					table.BuiltIn = t.GetFldValue<int>("BuiltIn", i);
					table.ClassId = t.GetFldValue<int>("ClassId", i);
					table.CreateTime = t.GetFldValue<DateTime>("CreateTime", i);
					table.CreateUser = t.GetFldValue<string>("CreateUser", i);
					table.CreateUserId = t.GetFldValue<int>("CreateUserId", i);
					table.DataView = t.GetFldValue<string>("DataView", i);
					table.DBType = t.GetFldValue<int>("DBType", i);
					table.DtId = t.GetFldValue<int>("DtId", i);
					table.FilterCond = t.GetFldValue<string>("FilterCond", i);
					table.GenDataView = t.GetFldValue<int>("GenDataView", i) == 0 ? false : true;
					table.ObjId = t.GetFldValue<int>("ObjId", i);
					table.RuleSpec = t.GetFldValue<string>("RuleSpec", i);
					table.TableId = t.GetFldValue<int>("TableId", i);
					table.TableName = t.GetFldValue<string>("TableName", i);
					table.ClassFullName = t.GetFldValue<string>("FullName", i);
					// Marks the table as loaded from the database; the import's
					// replaceTableReNodeData, replaceTableRelationData and replaceTableReFldData
					// skip tables with this flag.
					table.ExistsInDB = true;

					getTableFldFldValuesFromTable(ref table);
					getTableLogicFldValuesFromTable(ref table);
					getReGroupFldValuesFromTable(ref table);
					getReNodeFldValuesFromTable(ref table);
					getTableRelationFldValuesFromTable(ref table);

					component.Table = table;
					break;
				}
			}
		}

		/// <summary>
		/// Same column mapping as the component version, but fills the passed table, which already
		/// carries its TableId; GetTables uses it. With no matching row the table keeps only its
		/// TableId and gets no child lists.
		/// </summary>
		private void getTablesFldValuesFromTable(ref ESBITable table)
		{
			BOTable t = null;
			t = SubTable("ES_BITable");

			for (int i = 0; i < t.RecordNum; i++)
			{
				if (table.TableId == t.GetFldValue<int>("TableId", i))
				{
					table.BuiltIn = t.GetFldValue<int>("BuiltIn", i);
					table.ClassId = t.GetFldValue<int>("ClassId", i);
					table.CreateTime = t.GetFldValue<DateTime>("CreateTime", i);
					table.CreateUser = t.GetFldValue<string>("CreateUser", i);
					table.CreateUserId = t.GetFldValue<int>("CreateUserId", i);
					table.DataView = t.GetFldValue<string>("DataView", i);
					table.DBType = t.GetFldValue<int>("DBType", i);
					table.DtId = t.GetFldValue<int>("DtId", i);
					table.FilterCond = t.GetFldValue<string>("FilterCond", i);
					table.GenDataView = t.GetFldValue<int>("GenDataView", i) == 0 ? false : true;
					table.ObjId = t.GetFldValue<int>("ObjId", i);
					table.RuleSpec = t.GetFldValue<string>("RuleSpec", i);
					table.TableId = t.GetFldValue<int>("TableId", i);
					table.TableName = t.GetFldValue<string>("TableName", i);
					table.ClassFullName = t.GetFldValue<string>("FullName", i);
					table.ExistsInDB = true;

					getTableFldFldValuesFromTable(ref table);
					getTableLogicFldValuesFromTable(ref table);
					getReGroupFldValuesFromTable(ref table);
					getReNodeFldValuesFromTable(ref table);
					getTableRelationFldValuesFromTable(ref table);

					break;
				}
			}
		}

		/// <summary>
		/// Builds a fresh FieldList from every loaded field row with this TableId and attaches each
		/// field's geo matches before adding it.
		/// </summary>
		private void getTableFldFldValuesFromTable(ref ESBITable table)
		{
			BOTable t = null;
			t = SubTable("ES_BITableField");

			table.FieldList = new ESBITableFields();
			ESBITableField tableField = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (table.TableId == t.GetFldValue<int>("TableId", i))
				{
					tableField = new ESBITableField();
					tableField.CalFormula = t.GetFldValue<string>("CalFormula", i);
					tableField.FldId = t.GetFldValue<int>("FldId", i);
					tableField.GeoType = t.GetFldValue<int>("GeoType", i);
					tableField.OrderNum = t.GetFldValue<int>("OrderNum", i);
					tableField.Rename = t.GetFldValue<string>("Rename", i);
					tableField.SrcReNodeId = t.GetFldValue<int>("SrcReNodeId", i);
					tableField.SrcTableFldId = t.GetFldValue<int>("SrcTableFldId", i);
					tableField.SumMode = t.GetFldValue<int>("SumMode", i);
					tableField.TableFldId = t.GetFldValue<int>("TableFldId", i);
					tableField.TableId = t.GetFldValue<int>("TableId", i);
					tableField.DtName = t.GetFldValue<string>("DtName", i);
					tableField.FldName = t.GetFldValue<string>("FldName", i);

					getGeoMatchFldValuesFromTable(ref tableField);

					// Picks the list key: a BuiltIn 3 table field with FldId 0 is keyed by its
					// Rename; all others by "DtName.FldName", e.g. DtName "Orders" and FldName
					// "Amount" give "Orders.Amount".
					if (table.BuiltIn == 3 && tableField.FldId == 0)
					{
						table.FieldList.Add(tableField.Rename, tableField, tableField.TableFldId);

					}
					else
					{
						table.FieldList.Add(tableField.DtName + "." + tableField.FldName, tableField, tableField.TableFldId);
					}

				}
			}
		}

		/// <summary>
		/// Builds a fresh regroup list from all rows with this TableId, keyed by GroupId.
		/// </summary>
		private void getReGroupFldValuesFromTable(ref ESBITable table)
		{
			BOTable t = null;
			t = SubTable("ES_BITableReGroup");

			table.ReGroupsList = new ESBITableReGroups();
			ESBITableReGroup reGroup = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (table.TableId == t.GetFldValue<int>("TableId", i))
				{
					reGroup = new ESBITableReGroup();
					reGroup.FilterCond = t.GetFldValue<string>("FilterCond", i);
					reGroup.GroupId = t.GetFldValue<int>("GroupId", i);
					reGroup.Margin = t.GetFldValue<string>("Margin", i);
					reGroup.RuleSpec = t.GetFldValue<string>("RuleSpec", i);
					reGroup.TableId = t.GetFldValue<int>("TableId", i);

					table.ReGroupsList.Add(reGroup.GroupId.ToString(), reGroup, reGroup.GroupId);
				}
			}
		}

		/// <summary>
		/// Builds a fresh node list from all rows with this TableId, keyed by NodeId.
		/// </summary>
		private void getReNodeFldValuesFromTable(ref ESBITable table)
		{
			BOTable t = null;
			t = SubTable("ES_BITableReNode");

			table.ReNodesList = new ESBITableReNodes();
			ESBITableReNode reNode = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (table.TableId == t.GetFldValue<int>("TableId", i))
				{
					reNode = new ESBITableReNode();
					reNode.GroupId = t.GetFldValue<int>("GroupId", i);
					reNode.Margin = t.GetFldValue<string>("Margin", i);
					reNode.NodeId = t.GetFldValue<int>("NodeId", i);
					reNode.NodeTableId = t.GetFldValue<int>("NodeTableId", i);
					reNode.TableId = t.GetFldValue<int>("TableId", i);

					table.ReNodesList.Add(reNode.NodeId.ToString(), reNode, reNode.NodeId);
				}
			}
		}

		/// <summary>
		/// Builds a fresh relation list from all rows with this TableId, attaching each relation's
		/// field pairs before adding it under its ReId.
		/// </summary>
		private void getTableRelationFldValuesFromTable(ref ESBITable table)
		{
			BOTable t = null;
			t = SubTable("ES_BITableRelation");

			table.RelationsList = new ESBITableRelations();
			ESBITableRelation relation = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (table.TableId == t.GetFldValue<int>("TableId", i))
				{
					relation = new ESBITableRelation();
					relation.LGroupId = t.GetFldValue<int>("LGroupId", i);
					relation.LNodeId = t.GetFldValue<int>("LNodeId", i);
					relation.ReId = t.GetFldValue<int>("ReId", i);
					relation.ReType = t.GetFldValue<int>("ReType", i);
					relation.RGroupId = t.GetFldValue<int>("RGroupId", i);
					relation.RNodeId = t.GetFldValue<int>("RNodeId", i);
					relation.TableId = t.GetFldValue<int>("TableId", i);

					getReFldFldValuesFromTable(ref relation);

					table.RelationsList.Add(relation.ReId.ToString(), relation, relation.ReId);
				}
			}
		}

		/// <summary>
		/// Collects every loaded relation field row with this ReId; rows have no own id, so the
		/// list is unkeyed.
		/// </summary>
		private void getReFldFldValuesFromTable(ref ESBITableRelation relation)
		{
			BOTable t = null;
			t = SubTable("ES_BITableReFld");

			relation.ReFldList = new ESBITableReFlds();
			ESBITableReFld reFld = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (relation.ReId == t.GetFldValue<int>("ReId", i))
				{
					reFld = new ESBITableReFld();
					reFld.LTableFldId = t.GetFldValue<int>("LTableFldId", i);
					reFld.ReId = t.GetFldValue<int>("ReId", i);
					reFld.RTableFldId = t.GetFldValue<int>("RTableFldId", i);
					relation.ReFldList.Add(reFld);
				}
			}
		}

		/// <summary>
		/// Builds a fresh logic list from all rows with this TableId, attaching each logic's field
		/// pairs before keying it by LogicId.
		/// </summary>
		private void getTableLogicFldValuesFromTable(ref ESBITable table)
		{
			BOTable t = null;
			t = SubTable("ES_BITableLogic");

			table.LogicsList = new ESBITableLogics();
			ESBITableLogic logic = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (table.TableId == t.GetFldValue<int>("TableId", i))
				{
					logic = new ESBITableLogic();
					logic.DesTableId = t.GetFldValue<int>("DesTableId", i);
					logic.LogicId = t.GetFldValue<int>("LogicId", i);
					logic.SrcTableId = t.GetFldValue<int>("SrcTableId", i);
					logic.TableId = t.GetFldValue<int>("TableId", i);

					getTableLogicFldFldValuesFromTable(ref logic);

					table.LogicsList.Add(logic.LogicId.ToString(), logic, logic.LogicId);
				}
			}
		}

		/// <summary>
		/// Collects every loaded logic field row with this LogicId into a fresh, unkeyed list.
		/// </summary>
		private void getTableLogicFldFldValuesFromTable(ref ESBITableLogic logic)
		{
			BOTable t = null;
			t = SubTable("ES_BITableLogicFld");

			logic.FldList = new ESBITableLogicFlds();
			ESBITableLogicFld logicFld = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (logic.LogicId == t.GetFldValue<int>("LogicId", i))
				{
					logicFld = new ESBITableLogicFld();
					logicFld.DesTableFldId = t.GetFldValue<int>("DesTableFldId", i);
					logicFld.LogicId = t.GetFldValue<int>("LogicId", i);
					logicFld.SrcTableFldId = t.GetFldValue<int>("SrcTableFldId", i);
					logic.FldList.Add(logicFld);
				}
			}
		}

		/// <summary>
		/// Collects every loaded geo match row with this field's TableFldId into a fresh list.
		/// </summary>
		private void getGeoMatchFldValuesFromTable(ref ESBITableField tableField)
		{
			BOTable t = null;
			t = SubTable("ES_BITableGeoMatch");

			tableField.BITableGeoMatchList = new ESBITableGeoMatchs();
			ESBITableGeoMatch geoMatch = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				if (tableField.TableFldId == t.GetFldValue<int>("TableFldId", i))
				{
					geoMatch = new ESBITableGeoMatch();
					geoMatch.GeoId = t.GetFldValue<int>("GeoId", i);
					geoMatch.TableFldId = t.GetFldValue<int>("TableFldId", i);
					geoMatch.UserGeoName = t.GetFldValue<string>("UserGeoName", i);
					tableField.BITableGeoMatchList.Add(geoMatch);
				}
			}
		}

		/// <summary>
		/// 外部根据Id找实体
		/// </summary>
		/// <param name="objId"></param>
		/// <returns></returns>
		public ESBIDashBoard GetOne(int objId, bool getMoreInfo2Export = false, bool withDependTables = false)
		{
			// Clears values and filters left by earlier calls, because the readers scan every
			// loaded row of a sub-table and would otherwise pick up stale rows.
			ClearValuesAndFilter();
			MainTable.SetFilter("ObjId", objId);
			// By default only the dashboard sub-table is loaded; getMoreInfo2Export loads the
			// sub-tables from SubTablesToGet_ so that createBIDashboardFromTable can also read the
			// theme and components.
			string subTables = "ES_BIDashBoard";
			if (getMoreInfo2Export)
			{
				subTables = SubTablesToGet_();
			}
			// Returns null both when loading fails and when no object with this ObjId exists.
			if (!GetOne(false, subTables, "", true))
			{
				return null;
			}
			if (MainTable.RecordNum == 0)
			{
				return null;
			}
			// getMoreInfo2Export doubles as the fileExport switch, so theme and components are
			// only read when their sub-tables were loaded above.
			ESBIDashBoard dataBoard = createBIDashboardFromTable(0, getMoreInfo2Export);
			// The board is built before this step because GetTables, reached through
			// getDependsTable, clears and reloads the sub-tables. Any failure returns null rather
			// than a board without its dependent tables.
			if (withDependTables)
			{
				ESBITables dependTables = null;
				if (!getDependsTable(dataBoard.ObjId, ref dependTables))
				{
					return null;
				}
				dataBoard.DependTables = dependTables;
			}
			return dataBoard;
		}

		/// <summary>
		/// 获取看板依赖的原对象
		/// </summary>
		/// <param name="objId"></param>
		private bool getDependsTable(int objId, ref ESBITables dependTables)
		{
			// dependTables is replaced first, so a true result with no dependencies still hands
			// back an empty collection.
			dependTables = new ESBITables();
			try
			{
				// Finds tables the board reaches only indirectly: logic targets (DesTableId) and
				// node tables (NodeTableId) of tables used by the board's components, minus tables
				// those components use directly; UNION drops duplicates across both parts.
				string sql = "";
				sql += "select DesTableId as DependTableId from ES_BITableLogic ";
				sql += "where TableId in (select TableId from ES_BIComponent where ObjId=?) and DesTableId not in (select TableId from ES_BIComponent where ObjId=?) ";
				sql += "union ";
				sql += "select NodeTableId as DependTableId from ES_BITableReNode ";
				sql += "where TableId in (select TableId from ES_BIComponent where ObjId=?) and NodeTableId not in (select TableId from ES_BIComponent where ObjId=?)";

				// One parameter per ? placeholder, all set to objId, added in the order the
				// placeholders appear.
				cESParams sqlParam = new cESParams();
				DBHelper.SetCol(ref sqlParam, "ObjId1", objId, ESDataTypes.Int32);
				DBHelper.SetCol(ref sqlParam, "ObjId2", objId, ESDataTypes.Int32);
				DBHelper.SetCol(ref sqlParam, "ObjId3", objId, ESDataTypes.Int32);
				DBHelper.SetCol(ref sqlParam, "ObjId4", objId, ESDataTypes.Int32);

				string tableIds = "";
				using (IESRecordset rs = m_oDba.ExecQuery(sql, sqlParam))
				{
					while (!rs.eof)
					{
						// Collects the ids as one comma-separated list, e.g. rows 12 and 15 give
						// "12,15".
						Pubfunc.f_appItemToList(rs.get_fieldsInt((object)"DependTableId").ToString(), ref tableIds);
						rs.MoveNext();
					}
				}

				// No dependency rows means success with the empty collection created above.
				if (string.IsNullOrEmpty(tableIds))
				{
					return true;
				}

				// GetTables has already recorded the error when it returns null.
				dependTables = GetTables(tableIds);
				if (dependTables == null)
				{
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				// Any exception, e.g. from the query, is recorded as a custom error and the method
				// returns false.
				SetErr("Error in ESBI.GetDependTables: " + ex.Message, CESEnum_ErrType.Customed);
			}
			return false;
		}

		/// <summary>
		/// 获取表
		/// </summary>
		/// <param name="tableIds"></param>
		/// <returns></returns>
		private ESBITables GetTables(string tableIds)
		{
			// An empty id list returns an empty collection, not null; null only signals a load
			// error.
			ESBITables tables = new ESBITables();
			if (string.IsNullOrEmpty(tableIds))
			{
				return tables;
			}
			// Resets the repository's values and filters, so rows loaded by an earlier GetOne are
			// gone after this call.
			ClearValuesAndFilter();
			// The ids must be numeric; int.Parse throws on anything else, which the callers' catch
			// blocks turn into an error.
			string[] tableIdArr = tableIds.Split(',');

			//表
			BOTable t = SubTable("ES_BITable");
			// The first id starts an "in" filter and the rest are appended, e.g. "12,15" loads
			// tables with TableId in (12, 15).
			t.SetFilter("TableId", int.Parse(tableIdArr[0]), "in");
			for (int i = 1; i < tableIdArr.Length; i++)
			{
				t.AddValue2Filter("TableId", int.Parse(tableIdArr[i]));
			}
			if (!t.GetList(false, "", "", false))
			{
				SetErr(t.ErrInfo);
				return null;
			}

			//表字段
			BOTable tField = SubTable("ES_BITableField");
			// Fields, logic, regroups, nodes and relations are all loaded with the same TableId
			// filter so the in-memory readers below find every child row.
			tField.SetFilter("TableId", int.Parse(tableIdArr[0]), "in");
			for (int i = 1; i < tableIdArr.Length; i++)
			{
				tField.AddValue2Filter("TableId", int.Parse(tableIdArr[i]));
			}
			if (!tField.GetList(false, "", "", false))
			{
				SetErr(tField.ErrInfo);
				return null;
			}


			//表逻辑
			BOTable tLogic = SubTable("ES_BITableLogic");
			tLogic.SetFilter("TableId", int.Parse(tableIdArr[0]), "in");
			for (int i = 1; i < tableIdArr.Length; i++)
			{
				tLogic.AddValue2Filter("TableId", int.Parse(tableIdArr[i]));
			}
			if (!tLogic.GetList(false, "", "", false))
			{
				SetErr(tLogic.ErrInfo);
				return null;
			}

			//表逻辑字段
			string logicIds = tLogic.LinkFldValue("LogicId");
			string[] logicIdArr = logicIds.Split(',');
			if (logicIdArr.Length > 0 && logicIdArr[0] != "")
			{
				BOTable tLogicField = SubTable("ES_BITableLogicFld");
				tLogicField.SetFilter("LogicId", int.Parse(logicIdArr[0]), "in");
				for (int i = 1; i < logicIdArr.Length; i++)
				{
					tLogicField.AddValue2Filter("LogicId", int.Parse(logicIdArr[i]));
				}
				if (!tLogicField.GetList(false, "", "", false))
				{
					SetErr(tLogicField.ErrInfo);
					return null;
				}
			}

			//表聚合(层次汇总)
			BOTable tRegroup = SubTable("ES_BITableReGroup");
			tRegroup.SetFilter("TableId", int.Parse(tableIdArr[0]), "in");
			for (int i = 1; i < tableIdArr.Length; i++)
			{
				tRegroup.AddValue2Filter("TableId", int.Parse(tableIdArr[i]));
			}
			if (!tRegroup.GetList(false, "", "", false))
			{
				SetErr(tRegroup.ErrInfo);
				return null;
			}

			//表节点(层次汇总)
			BOTable tRenode = SubTable("ES_BITableReNode");
			tRenode.SetFilter("TableId", int.Parse(tableIdArr[0]), "in");
			for (int i = 1; i < tableIdArr.Length; i++)
			{
				tRenode.AddValue2Filter("TableId", int.Parse(tableIdArr[i]));
			}
			if (!tRenode.GetList(false, "", "", false))
			{
				SetErr(tRenode.ErrInfo);
				return null;
			}

			//表连接(层次汇总)
			BOTable tRelation = SubTable("ES_BITableRelation");
			tRelation.SetFilter("TableId", int.Parse(tableIdArr[0]), "in");
			for (int i = 1; i < tableIdArr.Length; i++)
			{
				tRelation.AddValue2Filter("TableId", int.Parse(tableIdArr[i]));
			}
			if (!tRelation.GetList(false, "", "", false))
			{
				SetErr(tRelation.ErrInfo);
				return null;
			}

			//表连接字段(层次汇总)
			string reIds = tRelation.LinkFldValue("ReId");
			string[] reIdArr = reIds.Split(',');
			if (reIdArr.Length > 0 && reIdArr[0] != "")
			{
				BOTable tReField = SubTable("ES_BITableReFld");
				tReField.SetFilter("ReId", int.Parse(reIdArr[0]), "in");
				for (int i = 1; i < reIdArr.Length; i++)
				{
					tReField.AddValue2Filter("ReId", int.Parse(reIdArr[i]));
				}
				if (!tReField.GetList(false, "", "", false))
				{
					SetErr(tReField.ErrInfo);
					return null;
				}
			}

			// Objects are assembled only after every sub-table is loaded, because
			// getTablesFldValuesFromTable reads the in-memory rows without querying again.
			ESBITable table = null;
			for (int i = 0; i < t.RecordNum; i++)
			{
				table = new ESBITable();
				table.TableId = t.GetFldValue<int>("TableId", i);

				getTablesFldValuesFromTable(ref table);
				// Each table is keyed by its TableId text and id.
				tables.Add(table.TableId.ToString(), table, table.TableId);
			}
			return tables;
		}

		/// <summary>
		/// 外部获得Grid表列表
		/// </summary>
		/// <returns></returns>
		public ESBIDashBoards GetAll()
		{
			// Loads every object of the dashboard type; the ObjType filter goes on the main table,
			// not on ES_BIDashBoard.
			ClearValuesAndFilter();
			MainTable.SetFilter("ObjType", (int)CESEnum_objType.objDashBoard);
			if (!GetList(true, false, ""))
			{
				return null;
			}
			ESBIDashBoards dataBoards = new ESBIDashBoards();
			ESBIDashBoard dataBoard = null;
			for (int i = 0; i < MainTable.RecordNum; i++)
			{
				// fileExport is left false, so boards in the list carry only the dashboard row
				// fields, without theme or components.
				dataBoard = createBIDashboardFromTable(i);
				dataBoards.Add(dataBoard.ObjId.ToString(), dataBoard, dataBoard.ObjId);
			}

			return dataBoards;
		}


		/// <summary>
		/// 获得依赖此看板的看板
		/// </summary>
		/// <returns></returns>
		public bool GetDependDashBoard(int objId, ref string dashBoardIds, ref string dashBoardNames)
		{
			// Lists the distinct dashboards that components of the board objId jump to, appending
			// their ids and names to the caller's strings without clearing them first.
			try
			{
				string sql = "";
				sql += "select distinct b.DesBoardId, c.BoardName from ES_BIComponent a, ES_BIComponentJump b, ES_BIDashBoard c ";
				sql += "where a.CId = b.CId and b.DesBoardId = c.ObjId and a.ObjId = ? ";
				cESParams sqlParam = new cESParams();
				DBHelper.SetCol(ref sqlParam, "ObjId", objId, ESDataTypes.Int32);
				using (IESRecordset rs = m_oDba.ExecQuery(sql, sqlParam))
				{
					while (!rs.eof)
					{
						Pubfunc.f_appItemToList(rs.get_fieldsInt((object)"DesBoardId").ToString(), ref dashBoardIds);
						Pubfunc.f_appItemToList(rs.get_fieldsText((object)"BoardName", ""), ref dashBoardNames);
						rs.MoveNext();
					}
				}
				return true;
			}
			catch (Exception ex)
			{
				// Returns false with a custom error when the query throws; rows appended before
				// the exception stay in the strings.
				SetErr("Error in ESBI.GetDependTables: " + ex.Message, CESEnum_ErrType.Customed);
			}
			return false;
		}

		/// <summary>
		/// 获取看板依赖的原对象
		/// </summary>
		/// <param name="dashBoard"></param>
		public bool GetDependTmps(ESBIDashBoard dashBoard, ref string rtIds, ref string rtNames)
		{
			try
			{
				// The {0} placeholders are filled by string.Format below with the board's ObjId,
				// including those inside this sub-query once it is embedded in sqlWithRegroup.
				string sql = "select DesTableId as DependTableId from ES_BITableLogic ";
				sql += "where TableId in (select TableId from ES_BIComponent where ObjId={0}) and DesTableId not in (select TableId from ES_BIComponent where ObjId={0}) ";
				sql += "union ";
				sql += "select NodeTableId as DependTableId from ES_BITableReNode ";
				sql += "where TableId in (select TableId from ES_BIComponent where ObjId={0}) and NodeTableId not in (select TableId from ES_BIComponent where ObjId={0})";

				//表聚合
				string sqlWithRegroup = "";
				// First branch: tables of kind 1 or 3 are traced through ES_BO to ES_Tmp by ObjId;
				// tables used directly by components and those reached through the sub-query both
				// count.
				sqlWithRegroup = "select tmp.RtId, tmp.RtName from ES_BITable t, ES_BO bo, ES_Tmp tmp";
				sqlWithRegroup += " where (t.BuiltIn=1 or t.BuiltIn=3) and t.ObjId=bo.objId and bo.objId=tmp.objId and (t.TableId in (select tableId from ES_BIComponent where ObjId={0}) or t.TableId in (" + sql + "))";
				//数据字典表
				sqlWithRegroup += " union ";
				// Second branch: tables of kind 10 are traced through ES_Rtts by DtId to ES_Tmp;
				// UNION merges and de-duplicates the rows of both branches.
				sqlWithRegroup += "select tmp.RtId, tmp.RtName from ES_BITable t, ES_Rtts rtt, ES_Tmp tmp";
				sqlWithRegroup += " where t.BuiltIn=10 and t.DtId=rtt.DtId and rtt.RtId=tmp.RtId and (t.TableId in (select tableId from ES_BIComponent where ObjId={0}) or t.TableId in (" + sql + "))";

				// The parameter list stays empty because the id is formatted into the SQL text.
				cESParams sqlParam = new cESParams();
				sqlWithRegroup = string.Format(sqlWithRegroup, dashBoard.ObjId);
				using (IESRecordset rs = m_oDba.ExecQuery(sqlWithRegroup, sqlParam))
				{
					while (!rs.eof)
					{
						// Ids and names are appended to the caller's lists, which are not cleared
						// first.
						Pubfunc.f_appItemToList(rs.get_fieldsText((object)"rtId", ""), ref rtIds);
						Pubfunc.f_appItemToList(rs.get_fieldsText((object)"rtName", ""), ref rtNames);
						rs.MoveNext();
					}
				}

				//视图
				string viewIds = GetDependViews(dashBoard);
				if (!string.IsNullOrEmpty(viewIds))
				{
					string[] viewIdArr = viewIds.Split(',');
					// This repository is connected with st rather than m_oDba, unlike the helper
					// repositories set up in Connect.
					ESDBViewRepo repo = new ESDBViewRepo();
					repo.Connect(st);
					for (int i = 0; i < viewIdArr.Length; i++)
					{
						repo.GetDependTmps(int.Parse(viewIdArr[i]), ref rtIds, ref rtNames);
					}
				}
				return true;
			}
			catch (Exception ex)
			{
				SetErr("Error in ESBI.GetDependTmps: " + ex.Message, CESEnum_ErrType.Customed);
			}
			return false;
		}

		/// <summary>
		/// 获取看板依赖的视图
		/// </summary>
		/// <param name="dashBoard"></param>
		/// <returns></returns>
		public string GetDependViews(ESBIDashBoard dashBoard)
		{
			// Collects the DtId of every kind-11 table, first from the components' loaded tables,
			// then from DependTables. Components only carry Table when the board was loaded with
			// getMoreInfo2Export, and DependTables only with withDependTables.
			string dtIds = "";
			if (dashBoard.ComponentList != null)
			{
				foreach (ESBIComponent component in dashBoard.ComponentList)
				{
					if (component.TableId != 0 && component.Table != null && component.Table.BuiltIn == 11)
					{
						int dtId = component.Table.DtId;
						Pubfunc.f_appItemToList(dtId.ToString(), ref dtIds);
					}
				}
			}
			if (dashBoard.DependTables != null)
			{
				foreach (ESBITable table in dashBoard.DependTables)
				{
					if (table != null && table.BuiltIn == 11)
					{
						int dtId = table.DtId;
						Pubfunc.f_appItemToList(dtId.ToString(), ref dtIds);
					}
				}
			}
			if (string.IsNullOrEmpty(dtIds))
			{
				return "";
			}

			string[] dtIdsArr = dtIds.Split(',');

			//获取依赖的其他视图
			string viewIds = "";
			// Each view is pushed, then the views it is built on are pushed recursively. Popping
			// reverses that order: a board using view 5, which is based on view 8, which is based
			// on view 9, pushes 5, 8, 9 and returns "9,8,5".
			Stack<int> stackDtIds = new Stack<int>();
			for (int i = 0; i < dtIdsArr.Length; i++)
			{
				stackDtIds.Push(int.Parse(dtIdsArr[i]));
				getViewsFromView(int.Parse(dtIdsArr[i]), stackDtIds);
			}

			while (stackDtIds.Count > 0)
			{
				// The pops build the result list, so the order follows the stack rather than the
				// order in which DtIds were collected.
				Pubfunc.f_appItemToList(stackDtIds.Pop().ToString(), ref viewIds);
			}
			return viewIds;
		}

		private void getViewsFromView(int dtId, Stack<int> stackDtIds)
		{
			// Finds views whose name appears as a whole item in the BaseTables list of view dtId:
			// both sides are wrapped in commas, so BaseTables "orders,v_sales" becomes
			// ",orders,v_sales," and matches ",v_sales," but not ",sales,". Names containing
			// "sys_" are left out.
			string sql = string.Format(@"select DtId from ES_DataTable  dt where IsView = 1 and CharIndex( ',' {1} DtName {1} ',',(select ',' {1} BaseTables {1} ',' from ES_ViewTable where DtId = '{0}')) > 0 and CharIndex('sys_',dtName) = 0", dtId, m_oDba.DBMSType == DBMSTypes.SQLServer ? "+" : "||");

			// The concatenation operator is chosen above by DBMS ("+" for SQL Server, "||"
			// otherwise), and here CharIndex is swapped for position on MySQL and fcharindex on
			// PostgreSQL.
			if (m_oDba.DBMSType == DBMSTypes.MySQL)
			{
				sql = sql.Replace("CharIndex", "position");
			}
			else if (m_oDba.DBMSType == DBMSTypes.PostreSQL)
			{
				sql = sql.Replace("CharIndex", "fcharindex");
			}
			cESParams p = new cESParams();
			IESRecordset rs = m_oDba.ExecQuery(sql, p);
			while (!rs.eof)
			{
				// Each found view is pushed before its own base views are searched, which gives
				// the depth-first order GetDependViews relies on.
				stackDtIds.Push(rs.get_fieldsInt(0));
				getViewsFromView(rs.get_fieldsInt(0), stackDtIds);
				rs.MoveNext();
			}
		}

		/// <summary>
		/// 掉XML转成表结构
		/// </summary>
		/// <param name="rootNode"></param> 
		/// <param name="dashBoardNames"></param>
		/// <returns></returns>
		public bool FromXml(XmlElement rootNode, ref string dashBoardNames, string path)
		{
			// ClearErr first, so the error text after a failure comes from this import only.
			ClearErr();
			try
			{
				// Strips one trailing separator, e.g. "C:\pkg\" becomes "C:\pkg", so copyImage can
				// append image paths that start with a separator.
				this.path = path.EndsWith(Path.DirectorySeparatorChar.ToString()) ? path.Substring(0, path.Length - 1) : path;
				// A root element without child nodes is rejected before any database work.
				int nodCount = rootNode.ChildNodes.Count; //获取根节点的所有子节点
				if (nodCount == 0)
				{
					SetErr("not found dashBoard", CESEnum_ErrType.Customed);
					return false;
				}

				//判断Sql和.net版本
				if (!CompareSqlVersionAndDotNetVersion(rootNode))
				{
					// The error is already set. By this point the check may have inserted static
					// tables and rewritten their ids, and those rows stay when it fails after that
					// work.
					return false;
				}

				//获取角色
				ESRoleRepo roleRepo = new ESRoleRepo();
				roleRepo.Connect(st);
				// Every imported board gets read access for the role "DataAnalysis"; the role must
				// exist, otherwise the repository's error is raised.
				ESRole role = roleRepo.GetOne("DataAnalysis");
				if (role == null)
				{
					ThrowError(roleRepo.ErrInfo);
				}

				//或所有可用的字典：用来接收文件中对字典新增时寻找对应的字典
				CESType_FilterDropdown ft = new CESType_FilterDropdown();
				// Loads the dictionaries once so each drill's StdName and StdType can be matched
				// to a local dictionary id.
				stds = stdRepo.GetAll(ft);

				// Starts a fresh list for this import; the component, board, drill and
				// analysis-field lookups only see boards added here.
				biDashBoards = new ESBIDashBoards();
				// Children are processed from last to first, so biDashBoards and dashBoardNames
				// receive boards in reverse document order.
				for (int nodIndex = nodCount - 1; nodIndex >= 0; nodIndex--)
				{
					XmlNode subNode = rootNode.ChildNodes.Item(nodIndex);
					// Only child nodes whose dashBoard attribute is "1" are imported; other
					// children are skipped.
					if (Pubfunc.getNodeAttr(subNode, "dashBoard") != "1")
					{
						continue;
					}
					ESBIDashBoard dashBoard = getDashBoardFromXmlElement((XmlElement)subNode, role);
					biDashBoards.Add(dashBoard);

					// Names are appended after the ObjId suffix added in
					// getDashBoardFromXmlElement, so they are the stored names.
					Pubfunc.f_appItemToList(dashBoard.BoardName, ref dashBoardNames);
				}

				// Cross references between components are rewritten only after all boards are
				// inserted, since a jump or linkage can point at a component of any board in the
				// package.
				replaceTableFldCondition();
				return true;
			}
			catch (Exception ex)
			{
				// Exceptions from any step end here as a custom error and a false result.
				SetErr("Error in ESBIDashBoardRepo.FromXml: " + ex.Message, CESEnum_ErrType.Customed);
			}
			return false;
		}

		//从一个节点创建表实例
		private ESBIDashBoard getDashBoardFromXmlElement(XmlElement node, ESRole role)
		{
			// The theme is resolved first because the board row needs the local ThemeId.
			XmlElement themeNode = (XmlElement)node.SelectSingleNode("TmpProp/Theme");

			int themeId = getBIThemeInfoFromXmlElement(themeNode);

			ESBIDashBoard dataBoard = new ESBIDashBoard();

			XmlElement tmpProp = (XmlElement)node.SelectSingleNode("TmpProp");

			// BoardName uses the getNodeAttr overload without a default; the flags below treat
			// only the value 1 as true.
			dataBoard.BoardName = Pubfunc.getNodeAttr(tmpProp, "BoardName");
			dataBoard.OnlinePublish = Pubfunc.getNodeAttr(tmpProp, "OnlinePublish", 0) == 1 ? true : false;
			dataBoard.OnlineRefreshSpan = Pubfunc.getNodeAttr(tmpProp, "OnlineRefreshSpan", 0);
			dataBoard.ReportPublish = Pubfunc.getNodeAttr(tmpProp, "ReportPublish", 0) == 1 ? true : false;
			dataBoard.SharePublish = Pubfunc.getNodeAttr(tmpProp, "SharePublish", 0) == 1 ? true : false;
			dataBoard.SharePublishUrl = Pubfunc.getNodeAttr(tmpProp, "SharePublishUrl", "");
			dataBoard.Status = Pubfunc.getNodeAttr(tmpProp, "Status", 0) == 1 ? true : false;
			dataBoard.ClassFullName = Pubfunc.getNodeAttr(tmpProp, "ClassFullName", "");

			// A new ObjId is taken from the system id sequence, so the board never reuses the id
			// it had in the file.
			dataBoard.ObjId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdObjId);
			dataBoard.CreateUserId = st.loginInfo.userId;
			dataBoard.CreateUser = st.loginInfo.userLogin;
			// Creator and creation time come from the importing login and the current time, not
			// from the file.
			dataBoard.CreateTime = System.DateTime.Now;
			dataBoard.ThemeId = themeId;

			//ESObj表
			dataBoard.ObjType = CESEnum_objType.objDashBoard;
			// Name, No and BoardName all get the new ObjId appended, e.g. "Sales" with ObjId 1042
			// becomes "Sales1042" in all three.
			dataBoard.Name = dataBoard.BoardName + dataBoard.ObjId;
			dataBoard.No = dataBoard.BoardName + dataBoard.ObjId;
			dataBoard.BoardName = dataBoard.BoardName + dataBoard.ObjId;
			dataBoard.OpType = CESEnum_opType.opOperator;
			// A single ACL entry grants read rights to the DataAnalysis role found in FromXml.
			cBOAci acl = new cBOAci();
			acl.AuthBy = 1;
			acl.UserId = 1;
			acl.RoleId = role.Id;
			acl.R = true;
			dataBoard.Acl.Add(acl);

			//如果使用了类序列，则写进去类序列
			int classId = 0;
			// ClassId is only looked up when the file names a class path; otherwise it keeps its
			// default.
			if (!string.IsNullOrEmpty(dataBoard.ClassFullName))
			{
				classId = classRepo.GetClassIdByFullName(dataBoard.ClassFullName);
				dataBoard.ClassId = classId;
			}

			//写看板
			setBIDashboardFldValues(dataBoard);
			// setBIDashboardFldValues, called just before, copies the base object and the
			// dashboard row, and Add writes both; on failure the repository error is raised.
			if (!Add(true, "ES_BIDashBoard", true))
			{
				ThrowError(ErrInfo);
			}

			// The file's ObjId is kept only in memory after the save, for getBoardIdFromBoardId to
			// map jump targets later.
			dataBoard.ObjId_0 = Pubfunc.getNodeAttr(tmpProp, "ObjId_0", 0);

			//组件表
			dataBoard.ComponentList = new ESBIComponents();
			//掉组件
			XmlNodeList componentNodeList = node.SelectNodes("TmpProp/Components/Component"); //会在当前根节点下查找
			// Components are inserted after the board row so they can store its new ObjId.
			foreach (XmlElement componentNode in componentNodeList)
			{
				getComponentInfoFromXmlElement(componentNode, ref dataBoard);
			}

			return dataBoard;
		}

		//从一个节点获取主题，已存在同名主题时直接使用
		private int getBIThemeInfoFromXmlElement(XmlElement node)
		{
			// A built-in theme is not imported; the method returns theme id 1.
			bool builtIn = Pubfunc.getNodeAttr(node, "BuiltIn", 0) == 1;
			if (builtIn)
			{
				return 1;
			}
			ESBITheme theme = new ESBITheme();
			theme.BGPic = Pubfunc.getNodeAttr(node, "BGPic", "");
			theme.BuiltIn = Pubfunc.getNodeAttr(node, "BuiltIn", 0) == 1;
			theme.ComponentBGPic = Pubfunc.getNodeAttr(node, "ComponentBGPic", "");
			theme.ComponentContentStyle = Pubfunc.getNodeAttr(node, "ComponentContentStyle", "");
			theme.ComponentTitleStyle = Pubfunc.getNodeAttr(node, "ComponentTitleStyle", "");
			theme.IsDefault = Pubfunc.getNodeAttr(node, "IsDefault", 0);
			theme.LeftNavStyle = Pubfunc.getNodeAttr(node, "LeftNavStyle", "");
			theme.PanelStyle = Pubfunc.getNodeAttr(node, "PanelStyle", "");
			theme.PreviewPic = Pubfunc.getNodeAttr(node, "PreviewPic", "");
			theme.Styles = Pubfunc.getNodeAttr(node, "Styles", "");
			theme.ThemeName = Pubfunc.getNodeAttr(node, "ThemeName", "");
			theme.TopStyle = Pubfunc.getNodeAttr(node, "TopStyle", "");
			theme.WorkZoneStyle = Pubfunc.getNodeAttr(node, "WorkZoneStyle", "");

			// Looks for an existing theme with the same ThemeName and reuses its id instead of
			// inserting a duplicate.
			BOTable t = SubTable("ES_BITheme");
			t.ClearValuesAndFilter();
			t.SetFilter("ThemeName", theme.ThemeName, "=");
			if (!t.GetOne("ThemeId", false))
			{
				ThrowError(t.ErrInfo);
			}
			// GetOne succeeded; a row means a theme of that name already exists.
			if (t.RecordNum != 0)
			{
				return t.GetFldValue<int>("ThemeId", 0);
			}

			// Clears the lookup filter and row before staging the new theme in row 0.
			t.ClearValuesAndFilter();
			setBIThemeFldValues(theme);
			if (!t.Add2DB())
			{
				ThrowError(t.ErrInfo);
			}
			// Images are copied only for newly inserted themes; reused themes keep their own
			// files.
			copyImage(theme.ComponentBGPic);
			copyImage(theme.PreviewPic);
			copyImage(theme.BGPic);
			// The new id is read as the highest ThemeId in the table right after the insert.
			theme.ThemeId = getIdForInsert("ES_BITheme", "ThemeId");
			return theme.ThemeId;
		}

		//将导入包中的图片复制到BI目录
		private void copyImage(string fileName)
		{
			// Empty or null names copy nothing.
			if (string.IsNullOrEmpty(fileName))
			{
				return;
			}
			// Paths in the package use "/", converted here to the platform separator.
			fileName = fileName.Replace('/', Path.DirectorySeparatorChar);
			string biPath = Pubfunc.FileSpec(Pubfunc.GetESAppPath(), "ESBI");
			// Both paths are plain concatenations, e.g. path "C:\pkg" with "\img\a.png" gives
			// "C:\pkg\img\a.png", and the same suffix is appended to the ESBI folder of the
			// application.
			string srcFile = path + fileName;
			string desFile = biPath + fileName;
			// The copy is skipped silently when either resolved path falls outside its base
			// folder, e.g. a name like "\..\..\x.png".
			if (!isInsideFolder(path, srcFile) || !isInsideFolder(biPath, desFile))
			{
				return;
			}
			string desDir = "";
			// GetPureFileName returns the directory part through desDir, which is created when
			// missing.
			Pubfunc.GetPureFileName(desFile, ref desDir);
			if (!Directory.Exists(desDir))
			{
				Directory.CreateDirectory(desDir);
			}
			// A missing source file is skipped; an existing target file is overwritten.
			if (File.Exists(srcFile))
			{
				File.Copy(srcFile, desFile, true);
			}
		}

		//判断文件是否位于指定目录之内
		private static bool isInsideFolder(string baseDir, string file)
		{
			// Resolves both paths to absolute form and gives the base exactly one trailing
			// separator, so "C:\pkg" does not accept "C:\pkg2\a.png". An empty base stands for the
			// current folder.
			string fullBase = Path.GetFullPath(string.IsNullOrEmpty(baseDir) ? "." : baseDir)
				.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
			string fullFile = Path.GetFullPath(file);
			// The prefix test ignores case, e.g. "C:\PKG\img\a.png" counts as inside "c:\pkg\".
			return fullFile.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase);
		}

		//从一个节点创建组件实例
		private void getComponentInfoFromXmlElement(XmlElement node, ref ESBIDashBoard board)
		{
			// Builds a component from its XML node, inserts it, reads back its new CId and then
			// imports its child rows under that id.
			ESBIComponent component = new ESBIComponent();
			component.BGColor = Pubfunc.getNodeAttr(node, "BGColor");
			component.ChartColor = Pubfunc.getNodeAttr(node, "ChartColor");
			component.ChartFontColor = Pubfunc.getNodeAttr(node, "ChartFontColor");
			component.ChartSize = Pubfunc.getNodeAttr(node, "ChartSize");
			component.ChartStyle = Pubfunc.getNodeAttr(node, "ChartStyle", 0);
			component.ChartType = Pubfunc.getNodeAttr(node, "ChartType", 0);
			// CId_0 is the file's component id; getComponentIdFromComponentId uses it to map
			// references from other components to the new CId.
			component.CId_0 = Pubfunc.getNodeAttr(node, "CId_0", 0);
			component.DTFullData = Pubfunc.getNodeAttr(node, "DTFullData", 0) == 1 ? true : false;
			component.FillterMultiSelect = Pubfunc.getNodeAttr(node, "FillterMultiSelect", 0) == 1 ? true : false;
			component.FilterCond = Pubfunc.getNodeAttr(node, "FilterCond");
			// Field id lists are translated into local TableFldIds through biTables, while the _0
			// property keeps the raw list from the file.
			component.FilterTableFldIds = getTableFldIdStrFromTableId(Pubfunc.getNodeAttr(node, "FilterTableFldIds"));
			component.FilterTableFldIds_0 = Pubfunc.getNodeAttr(node, "FilterTableFldIds_0");
			component.FilterOrderByFlds = getTableFldIdStrFromTableId(Pubfunc.getNodeAttr(node, "FilterOrderByFlds"));
			component.FilterOrderByFlds_0 = Pubfunc.getNodeAttr(node, "FilterOrderByFlds_0");
			// The local FilterTableId is derived from the FilterTableId_0 attribute; an unknown
			// file id maps to 0.
			component.FilterTableId = getTableIdFromTableId(Pubfunc.getNodeAttr(node, "FilterTableId_0", 0));
			component.FilterTableId_0 = Pubfunc.getNodeAttr(node, "FilterTableId_0", 0);
			component.FilterType = Pubfunc.getNodeAttr(node, "FilterType", 0);
			component.HintStyle = Pubfunc.getNodeAttr(node, "HintStyle");
			component.Interval = Pubfunc.getNodeAttr(node, "Interval", 0);
			component.Margin = Pubfunc.getNodeAttr(node, "Margin");
			component.ObjId = board.ObjId;
			// ParentCId still holds the file value here; replaceBIComponentData rewrites it once
			// all components exist.
			component.ParentCId = Pubfunc.getNodeAttr(node, "ParentCId", 0);
			component.ParentCId_0 = Pubfunc.getNodeAttr(node, "ParentCId_0", 0);
			component.ShowTitle = Pubfunc.getNodeAttr(node, "ShowTitle", 0) == 1 ? true : false;
			component.SQLTxt = Pubfunc.getNodeAttr(node, "SQLTxt");
			component.StaticButtonClick = Pubfunc.getNodeAttr(node, "StaticButtonClick", 0);
			component.StaticButtonJumpParam = Pubfunc.getNodeAttr(node, "StaticButtonJumpParam", 0) == 1 ? true : false;
			component.StaticButtonJumpUrl = Pubfunc.getNodeAttr(node, "StaticButtonJumpUrl");
			component.StaticButtonJumpWin = Pubfunc.getNodeAttr(node, "StaticButtonJumpWin", 0) == 1 ? true : false;
			component.StaticButtonPic = Pubfunc.getNodeAttr(node, "StaticButtonPic");
			component.StaticButtonTheme = Pubfunc.getNodeAttr(node, "StaticButtonTheme", 0);
			component.StaticButtonType = Pubfunc.getNodeAttr(node, "StaticButtonType", 0);
			component.StaticPageURL = Pubfunc.getNodeAttr(node, "StaticPageURL");
			component.StaticPic = Pubfunc.getNodeAttr(node, "StaticPic");
			component.StaticPicJump = Pubfunc.getNodeAttr(node, "StaticPicJump");
			component.StaticTxt = Pubfunc.getNodeAttr(node, "StaticTxt");
			component.StaticType = Pubfunc.getNodeAttr(node, "StaticType", 0);
			component.Styles = Pubfunc.getNodeAttr(node, "Styles");
			// The table reference is mapped from TableId_0 through biTables, which
			// CompareSqlVersionAndDotNetVersion filled with existing and newly inserted tables.
			component.TableId = getTableIdFromTableId(Pubfunc.getNodeAttr(node, "TableId_0", 0));
			component.TableId_0 = Pubfunc.getNodeAttr(node, "TableId_0", 0);
			component.Title = Pubfunc.getNodeAttr(node, "Title");
			component.TitleHtml = Pubfunc.getNodeAttr(node, "TitleHtml");
			component.Type = Pubfunc.getNodeAttr(node, "Type", 0);
			component.DefaultVal = Pubfunc.getNodeAttr(node, "DefaultVal");

			// Clears the component sub-table so the insert writes only this one staged row.
			BOTable t = SubTable("ES_BIComponent");
			t.ClearValuesAndFilter();
			setComponentFldValues(component);

			if (!t.Add2DB())
			{
				ThrowError(t.ErrInfo);
			}

			// Reads back the new CId as the highest CId in the table, so every child row below can
			// use it.
			component.CId = getIdForInsert("ES_BIComponent", "CId");

			// Button and static images are copied from the package into the BI folder.
			copyImage(component.StaticButtonPic);
			copyImage(component.StaticPic);

			// The component is added to the board before its children are read, keyed by the new
			// CId.
			board.ComponentList.Add(component.CId.ToString(), component, component.CId);

			// Children are inserted in this order: jumps, linkages with their manual linkages,
			// analysis filter, drills, analysis fields.
			getComponentJumList(node.SelectNodes("ComponentJumps/ComponentJump"), ref component);
			getComponentLinkageList(node.SelectNodes("Linkages/Linkage"), ref component);
			getComponentAnalyseFilterInfo((XmlElement)node.SelectSingleNode("AnalyseFilter"), ref component);
			getComponentAnalyseDrillList(node.SelectNodes("AnalyseDrills/AnalyseDrill"), ref component);
			getComponentAnalyseFldList(node.SelectNodes("AnalyseFlds/AnalyseFld"), ref component);
		}

		//从一个节点创建组件跳转实例
		private void getComponentJumList(XmlNodeList nodes, ref ESBIComponent component)
		{
			// No jump nodes leaves JumpList as the new object has it.
			if (nodes == null || nodes.Count == 0)
			{
				return;
			}
			component.JumpList = new ESBIComponentJumps();

			int rowIndex = 0;
			ESBIComponentJump component_jump;

			// The table is cleared once and every jump is staged at its own row index, so a single
			// Add2DB inserts all jumps of this component.
			BOTable t = SubTable("ES_BIComponentJump");
			t.ClearValuesAndFilter();
			foreach (XmlElement node in nodes)
			{
				component_jump = new ESBIComponentJump();
				// CId is already the new component id; FilterCId, DesCId and DesBoardId still hold
				// file values until replaceBIComponentJumpData maps them.
				component_jump.CId = component.CId;
				component_jump.CId_0 = Pubfunc.getNodeAttr(node, "CId_0", 0);
				component_jump.FilterCId = Pubfunc.getNodeAttr(node, "FilterCId", 0);
				component_jump.FilterCId_0 = Pubfunc.getNodeAttr(node, "FilterCId_0", 0);
				component_jump.DesCId = Pubfunc.getNodeAttr(node, "DesCId", 0);
				component_jump.DesCId_0 = Pubfunc.getNodeAttr(node, "DesCId_0", 0);
				component_jump.DesBoardId = Pubfunc.getNodeAttr(node, "DesBoardId", 0);
				component_jump.DesBoardId_0 = Pubfunc.getNodeAttr(node, "DesBoardId_0", 0);
				setComponentJumpFldValues(component_jump, rowIndex);
				component.JumpList.Add(component_jump);
				rowIndex++;
			}
			// Inserts every staged jump row in one call; the repository error is raised on
			// failure.
			if (!t.Add2DB())
			{
				ThrowError(t.ErrInfo);
			}
		}

		//从一个节点创建组件联动实例
		private void getComponentLinkageList(XmlNodeList nodes, ref ESBIComponent component)
		{
			if (nodes == null || nodes.Count == 0)
			{
				return;
			}
			// Linkages are inserted one at a time because each may bring manual linkage rows whose
			// insert reads back a new id.
			component.LinkageList = new ESBILinkages();

			ESBILinkage component_linkage;

			BOTable t = SubTable("ES_BILinkage");
			foreach (XmlElement node in nodes)
			{
				component_linkage = new ESBILinkage();
				component_linkage.CId = component.CId;
				component_linkage.CId_0 = Pubfunc.getNodeAttr(node, "CId_0", 0);
				component_linkage.DesCId = Pubfunc.getNodeAttr(node, "DesCId", 0);
				component_linkage.DesCId_0 = Pubfunc.getNodeAttr(node, "DesCId_0", 0);
				component_linkage.Auto = Pubfunc.getNodeAttr(node, "Auto", 0) == 1 ? true : false;
				// Each linkage is staged alone in row 0 of a freshly cleared sub-table.
				t.ClearValuesAndFilter();
				setComponentLinkageFldValues(component_linkage);
				if (!t.Add2DB())
				{
					ThrowError(t.ErrInfo);
				}

				// Manual linkage rows are only imported for linkages with Auto false, matching how
				// getComponentLinkageFldValuesFromTable reads them.
				if (!component_linkage.Auto)
				{
					getLinkAgeManualList(node.SelectNodes("LinkAgeManuals/LinkAgeManual"), ref component_linkage);
				}
				component.LinkageList.Add(component_linkage);
			}
		}

		//从一个节点创建关联实例
		private void getLinkAgeManualList(XmlNodeList nodes, ref ESBILinkage linkage)
		{
			if (nodes == null || nodes.Count == 0)
			{
				return;
			}
			linkage.ManualList = new ESBILinkAgeManuals();

			ESBILinkAgeManual linkage_manual;

			BOTable t = SubTable("ES_BILinkAgeManual");
			foreach (XmlElement node in nodes)
			{
				linkage_manual = new ESBILinkAgeManual();
				// Target component and analysis field ids stay as file values here;
				// replaceBILinkAgeManualData maps them after all boards are inserted.
				linkage_manual.ManualName = Pubfunc.getNodeAttr(node, "ManualName");
				linkage_manual.ActionType = Pubfunc.getNodeAttr(node, "ActionType", 0);
				linkage_manual.ActionAFId = Pubfunc.getNodeAttr(node, "ActionAFId", 0);
				linkage_manual.ActionAFId_0 = Pubfunc.getNodeAttr(node, "ActionAFId_0", 0);
				linkage_manual.DesCId = Pubfunc.getNodeAttr(node, "DesCId", 0);
				linkage_manual.DesCId_0 = Pubfunc.getNodeAttr(node, "DesCId_0", 0);
				linkage_manual.DesChildCId = Pubfunc.getNodeAttr(node, "DesChildCId", 0);
				linkage_manual.DesChildCId_0 = Pubfunc.getNodeAttr(node, "DesChildCId_0", 0);
				// The manual linkage takes the source component's new CId from its linkage.
				linkage_manual.CId = linkage.CId;
				linkage_manual.ManualId_0 = Pubfunc.getNodeAttr(node, "ManualId_0", 0);
				t.ClearValuesAndFilter();
				SetComponentManualFldValues(linkage_manual);
				if (!t.Add2DB())
				{
					ThrowError(t.ErrInfo);
				}
				// Reads back the new ManualId, which the manual linkage field rows below need.
				linkage_manual.ManualId = getIdForInsert("ES_BILinkAgeManual", "ManualId");
				getLinkAgeManualFldList(node.SelectNodes("LinkAgeManualFlds/LinkAgeManualFld"), ref linkage_manual);
				linkage.ManualList.Add(linkage_manual);
			}
		}

		//从一个节点创建从关联字段实例
		private void getLinkAgeManualFldList(XmlNodeList nodes, ref ESBILinkAgeManual linkage_Manual)
		{
			if (nodes == null || nodes.Count == 0)
			{
				return;
			}
			linkage_Manual.FldList = new ESBILinkAgeManualFlds();

			ESBILinkAgeManualFld linkage_manual_fld;
			BOTable t = SubTable("ES_BILinkAgeManualFld");
			foreach (XmlElement node in nodes)
			{
				linkage_manual_fld = new ESBILinkAgeManualFld();
				// Field rows get the new ManualId from their parent manual linkage.
				linkage_manual_fld.ManualId = linkage_Manual.ManualId;
				linkage_manual_fld.ManualId_0 = Pubfunc.getNodeAttr(node, "ManualId_0", 0);
				// Both field ids are mapped from their _0 attributes through biTables; an unknown
				// id becomes 0, while a negative one is kept.
				linkage_manual_fld.TableFldId = getTableFldFromTableFldId(Pubfunc.getNodeAttr(node, "TableFldId_0", 0));
				linkage_manual_fld.TableFldId_0 = Pubfunc.getNodeAttr(node, "TableFldId_0", 0);
				linkage_manual_fld.DesTableFldId = getTableFldFromTableFldId(Pubfunc.getNodeAttr(node, "DesTableFldId_0", 0));
				linkage_manual_fld.DesTableFldId_0 = Pubfunc.getNodeAttr(node, "DesTableFldId_0", 0);
				t.ClearValuesAndFilter();
				SetComponentManualFldFldValues(linkage_manual_fld);
				if (!t.Add2DB())
				{
					ThrowError(t.ErrInfo);
				}
				linkage_Manual.FldList.Add(linkage_manual_fld);
			}
		}

		//从一个节点创建组件特色化实例
		private void getComponentAnalyseFilterInfo(XmlElement node, ref ESBIComponent component)
		{
			// A component without an AnalyseFilter node gets no filter row.
			if (node == null)
			{
				return;
			}
			ESBIAnalyseFilter component_filter;
			BOTable t = SubTable("ES_BIAnalyseFilter");
			component_filter = new ESBIAnalyseFilter();
			component_filter.CId = component.CId;
			component_filter.CId_0 = Pubfunc.getNodeAttr(node, "CId_0", 0);
			component_filter.FilterCond = Pubfunc.getNodeAttr(node, "FilterCond", "");
			component_filter.RuleSpec = Pubfunc.getNodeAttr(node, "RuleSpec", "");
			t.ClearValuesAndFilter();
			setBIAnalyseFilterValues(component_filter);
			if (!t.Add2DB())
			{
				ThrowError(t.ErrInfo);
			}
			component.AnalyseFilter = component_filter;
		}

		//从一个节点创建组件透视实例
		private void getComponentAnalyseDrillList(XmlNodeList nodes, ref ESBIComponent component)
		{
			if (nodes == null || nodes.Count == 0)
			{
				return;
			}
			component.AnalyseDrillList = new ESBIAnalyseDrills();

			ESBIAnalyseDrill component_drill;
			BOTable t = SubTable("ES_BIAnalyseDrill");
			foreach (XmlElement node in nodes)
			{
				component_drill = new ESBIAnalyseDrill();
				// The file's DrillId is kept in DrillId_0 so analysis fields of later boards can
				// map their drill through getAnalyseDrillIdFormAnalyseDrillId.
				component_drill.DrillId_0 = Pubfunc.getNodeAttr(node, "DrillId_0", 0);
				component_drill.CId = component.CId;
				component_drill.CId_0 = Pubfunc.getNodeAttr(node, "CId_0", 0);
				component_drill.Name = Pubfunc.getNodeAttr(node, "Name");
				component_drill.Type = Pubfunc.getNodeAttr(node, "Type", 0);
				// Each level and key field takes its plain attribute value through
				// getTableFldFromTableFldId, and the _0 attribute is stored next to it.
				component_drill.Level1TableFldId = getTableFldFromTableFldId(Pubfunc.getNodeAttr(node, "Level1TableFldId", 0));
				component_drill.Level1TableFldId_0 = Pubfunc.getNodeAttr(node, "Level1TableFldId_0", 0);
				component_drill.Level2TableFldId = getTableFldFromTableFldId(Pubfunc.getNodeAttr(node, "Level2TableFldId", 0));
				component_drill.Level2TableFldId_0 = Pubfunc.getNodeAttr(node, "Level2TableFldId_0", 0);
				component_drill.Level3TableFldId = getTableFldFromTableFldId(Pubfunc.getNodeAttr(node, "Level3TableFldId", 0));
				component_drill.Level3TableFldId_0 = Pubfunc.getNodeAttr(node, "Level3TableFldId_0", 0);
				component_drill.Level4TableFldId = getTableFldFromTableFldId(Pubfunc.getNodeAttr(node, "Level4TableFldId", 0));
				component_drill.Level4TableFldId_0 = Pubfunc.getNodeAttr(node, "Level4TableFldId_0", 0);
				component_drill.CodeTableFldId = getTableFldFromTableFldId(Pubfunc.getNodeAttr(node, "CodeTableFldId", 0));
				component_drill.CodeTableFldId_0 = Pubfunc.getNodeAttr(node, "CodeTableFldId_0", 0);
				component_drill.CodeRange = Pubfunc.getNodeAttr(node, "CodeRange");
				component_drill.CodeShowTableFldId = getTableFldFromTableFldId(Pubfunc.getNodeAttr(node, "CodeShowTableFldId", 0));
				component_drill.CodeShowTableFldId_0 = Pubfunc.getNodeAttr(node, "CodeShowTableFldId_0", 0);
				component_drill.KeyTableFldId = getTableFldFromTableFldId(Pubfunc.getNodeAttr(node, "KeyTableFldId", 0));
				component_drill.KeyTableFldId_0 = Pubfunc.getNodeAttr(node, "KeyTableFldId_0", 0);
				component_drill.KeyParentTableFldId = getTableFldFromTableFldId(Pubfunc.getNodeAttr(node, "KeyParentTableFldId", 0));
				component_drill.KeyParentTableFldId_0 = Pubfunc.getNodeAttr(node, "KeyParentTableFldId_0", 0);
				component_drill.KeyShowTableFldId = getTableFldFromTableFldId(Pubfunc.getNodeAttr(node, "KeyShowTableFldId", 0));
				component_drill.KeyShowTableFldId_0 = Pubfunc.getNodeAttr(node, "KeyShowTableFldId_0", 0);
				component_drill.Auto = Pubfunc.getNodeAttr(node, "Auto", 0) == 1 ? true : false;
				component_drill.StdName = Pubfunc.getNodeAttr(node, "StdName", "");
				component_drill.StdType = (CESEnum_StdType)Pubfunc.getNodeAttr(node, "StdType", 0);
				// The local dictionary is found by name and type in stds; no match stores StdId 0.
				component_drill.StdId = getDictIdFromDict(component_drill.StdName, component_drill.StdType);
				component_drill.StdId_0 = Pubfunc.getNodeAttr(node, "StdId_0", 0);

				t.ClearValuesAndFilter();
				setBIAnalyseDrillFldValues(component_drill);
				if (!t.Add2DB())
				{
					ThrowError(t.ErrInfo);
				}
				// Reads back the new DrillId as the highest DrillId in the table.
				component_drill.DrillId = getIdForInsert("ES_BIAnalyseDrill", "DrillId");
				component.AnalyseDrillList.Add(component_drill);
			}
		}

		//从一个节点创建组件聚合实例
		private void getComponentAnalyseFldList(XmlNodeList nodes, ref ESBIComponent component)
		{
			if (nodes == null || nodes.Count == 0)
			{
				return;
			}
			component.AnalyseFldList = new ESBIAnalyseFlds();

			ESBIAnalyseFld component_fld;
			BOTable t = SubTable("ES_BIAnalyseFld");
			foreach (XmlElement node in nodes)
			{
				component_fld = new ESBIAnalyseFld();
				component_fld.AFId_0 = Pubfunc.getNodeAttr(node, "AFId_0", 0);
				// DrillId is looked up among drills of boards already in biDashBoards; the lookup
				// returns 0 when the file id is 0 or no drill matches.
				component_fld.DrillId = getAnalyseDrillIdFormAnalyseDrillId(Pubfunc.getNodeAttr(node, "DrillId_0", 0));
				component_fld.DrillId_0 = Pubfunc.getNodeAttr(node, "DrillId_0", 0);
				// The source table field is mapped from the TableFldId_0 attribute through
				// biTables.
				component_fld.TableFldId = getTableFldFromTableFldId(Pubfunc.getNodeAttr(node, "TableFldId_0", 0));
				component_fld.TableFldId_0 = Pubfunc.getNodeAttr(node, "TableFldId_0", 0);
				component_fld.CId = component.CId;
				component_fld.CId_0 = Pubfunc.getNodeAttr(node, "CId_0", 0);
				component_fld.OrderType = Pubfunc.getNodeAttr(node, "OrderType", 0);
				component_fld.Rename = Pubfunc.getNodeAttr(node, "Rename");
				component_fld.DateGroupType = Pubfunc.getNodeAttr(node, "DateGroupType", 0);
				component_fld.SumMode = Pubfunc.getNodeAttr(node, "SumMode", 0);
				component_fld.FastCalMode = Pubfunc.getNodeAttr(node, "FastCalMode", 0);
				component_fld.Axis = Pubfunc.getNodeAttr(node, "Axis", 0);
				component_fld.FormatType = Pubfunc.getNodeAttr(node, "FormatType", 0);
				component_fld.FormatNum = Pubfunc.getNodeAttr(node, "FormatNum", 0);
				component_fld.FormatUnit = Pubfunc.getNodeAttr(node, "FormatUnit");
				component_fld.FormatPrefix = Pubfunc.getNodeAttr(node, "FormatPrefix");
				component_fld.FormatSuffix = Pubfunc.getNodeAttr(node, "FormatSuffix");
				component_fld.ThousandSymbol = Pubfunc.getNodeAttr(node, "ThousandSymbol", 0) == 1 ? true : false;
				component_fld.OrderNum = Pubfunc.getNodeAttr(node, "OrderNum", 0);
				component_fld.Status = Pubfunc.getNodeAttr(node, "Status", 0);
				component_fld.Styles = Pubfunc.getNodeAttr(node, "Styles");
				t.ClearValuesAndFilter();
				setBIAnalyseFldFldValues(component_fld);
				if (!t.Add2DB())
				{
					ThrowError(t.ErrInfo);
				}
				// Reads back the new AFId, which replaceBIComponentData and
				// replaceBILinkAgeManualData later match through AFId_0.
				component_fld.AFId = getIdForInsert("ES_BIAnalyseFld", "AFId");
				component.AnalyseFldList.Add(component_fld);
			}
		}

		//从一个节点判断sql和.net的版本
		private bool CompareSqlVersionAndDotNetVersion(XmlElement rootNode)
		{
			try
			{
				// Before anything is imported, the system settings must show BI in use; otherwise
				// the R70501 resource text becomes the error.
				ESHomeRepo eHomeRepo = new ESHomeRepo();
				eHomeRepo.Connect(st);
				ESHome eHome = eHomeRepo.GetOne(true);
				if (!eHome.UseBI)
				{
					SetErr(ResourceExternal.LoadResString("R70501"), CESEnum_ErrType.Customed);
					return false;
				}
				string recieve = "";
				// The sync call goes to the BI server's Prepare/Sync endpoint with the login's
				// auth token as query value and an empty POST body.
				string url = eHome.GetBIUrl(st.server) + "/api/Prepare/Sync?QZToken=" + st.loginInfo.authToken;
				// On failure Request leaves the exception message in recieve, which becomes the
				// error text.
				bool result = Request(url, "", ref recieve);
				if (!result)
				{
					SetErr(recieve, CESEnum_ErrType.Customed);
					return false;
				}
				// The reply is JSON; a status of 100 counts as success and any other status
				// reports its msg as the error.
				BIMSG bmsg = JsonConvert.DeserializeObject<BIMSG>(recieve);


				//获取新的sql数据结构
				if (bmsg.status != 100)
				{
					SetErr(bmsg.msg, CESEnum_ErrType.Customed);
					return false;
				}

				// Loads only the TableId column of every BI table, so GetTables can load all
				// existing tables in full.
				BOTable t = SubTable("ES_BITable");
				t.ClearValuesAndFilter();
				if (!t.GetList(false, "TableId", "", false))
				{
					SetErr(t.ErrInfo);
					return false;
				}

				// biTables holds every existing BI table with its children; GetTables clears and
				// reloads the sub-tables, and returns null only after recording an error.
				biTables = GetTables(t.LinkFldValue("TableId"));
				if (biTables == null)
				{
					return false;
				}

				//获取数据结构
				getDataStructFromXmlElement(rootNode);

				//获取数据库表结构
				CESType_FilterTable filterTable = new CESType_FilterTable();
				// Loads the local database table structures with simple info, used by
				// getTableFldList to resolve field ids; getDataStructFromXmlElement, just above,
				// has already matched the file's geo and overview tables to existing ones.
				filterTable.simpleInfo = true;
				tables = tableRepo.GetAll(filterTable, true, false);

				//替换一些数据
				string tableIds = "";

				//静态表
				XmlNodeList nodes = rootNode.SelectNodes("Tmp/TmpProp/Components/Component/BITable[@BuiltIn=0]");
				// Static tables (BuiltIn 0) are taken from component nodes and from the BITables
				// list; both calls share tableIds, so a TableId_0 that appears in both places is
				// inserted once.
				replaceBIStaticTableOrGeoTableInfo0(nodes, ref tableIds);  //组件中静态表

				nodes = rootNode.SelectNodes("Tmp/TmpProp/Components/BITables/BITable[@BuiltIn=0]");
				replaceBIStaticTableOrGeoTableInfo0(nodes, ref tableIds);  //有依赖关系的抽取表

				// The list is reset so the non-static pass below skips its own duplicates without
				// being blocked by the static pass.
				tableIds = "";

				// 地图、概览
				nodes = rootNode.SelectNodes("Tmp/TmpProp/Components/Component/BITable[@BuiltIn!=0]");
				// Non-static tables are not inserted again; this pass only adds geo matches and
				// logic rows to the existing tables they were matched to.
				replaceBIStaticTableOrGeoTableInfo1(nodes, ref tableIds);  //组件中地图表

				nodes = rootNode.SelectNodes("Tmp/TmpProp/Components/BITables/BITable[@BuiltIn!=0]");
				replaceBIStaticTableOrGeoTableInfo1(nodes, ref tableIds);  //有依赖关系的抽取表

				//更新表相关的Id引用
				replaceForLast();
				// Internal table references are rewritten only after every static table is
				// inserted, so ids pointing at tables later in the file can be found.
				return true;
			}
			catch (Exception ex)
			{
				// Any exception, including errors raised by the helpers, is recorded and the check
				// fails.
				SetErr(ex);
			}
			return false;
		}

		//静态表用xml替换数据库
		private void replaceBIStaticTableOrGeoTableInfo0(XmlNodeList nodes, ref string tableIds)
		{
			// Inserts each static table from the file once and records it in biTables with its new
			// id and its file id in TableId_0.
			ESDBView tmpView;
			int dtId = 0;
			BOTable t = SubTable("ES_BITable");
			foreach (XmlElement node in nodes)
			{

				// Skips a table whose file id was already imported in this pass.
				if (Pubfunc.f_itemExists(Pubfunc.getNodeAttr(node, "TableId_0"), tableIds))
				{
					continue;
				}

				ESBITable item = new ESBITable();
				item.BuiltIn = Pubfunc.getNodeAttr(node, "BuiltIn", 0);
				item.DataView = Pubfunc.getNodeAttr(node, "DataView");
				item.DBType = Pubfunc.getNodeAttr(node, "DBType", 0);
				item.FilterCond = Pubfunc.getNodeAttr(node, "FilterCond");
				item.GenDataView = Pubfunc.getNodeAttr(node, "GenDataView", 0) == 1 ? true : false;
				item.RuleSpec = Pubfunc.getNodeAttr(node, "RuleSpec");
				item.TableName = Pubfunc.getNodeAttr(node, "TableName");
				item.ClassFullName = Pubfunc.getNodeAttr(node, "ClassFullName");
				item.TableId_0 = Pubfunc.getNodeAttr(node, "TableId_0", 0);
				// Imported tables get ObjId 0, and ExistsInDB false marks them for the later node,
				// relation and relation-field rewrites.
				item.ObjId = 0;
				item.CreateUserId = st.loginInfo.userId;
				item.CreateUser = st.loginInfo.userLogin;
				item.CreateTime = System.DateTime.Now;
				item.ExistsInDB = false;

				//如果使用了类序列，则写进去类序列
				int classId = 0;
				if (!string.IsNullOrEmpty(item.ClassFullName))
				{
					classId = classRepo.GetClassIdByFullName(item.ClassFullName);
					item.ClassId = classId;
				}

				// A table with GenDataView creates or replaces a database view named after
				// TableName whose SELECT is the DataView text, and stores that view's id as DtId;
				// other tables get DtId 0.
				if (item.GenDataView)
				{
					// CREATE VIEW text built from the file's TableName and DataView; it is saved
					// on the view object together with the bare SELECT.
					string createStmt = "create view  " + item.TableName + " AS " + item.DataView;
					tmpView = viewRepo.GetOne(item.TableName);
					if (tmpView == null)
					{
						tmpView = new ESDBView();
					}
					tmpView.DefineType = CESEnum_ViewDefineType.DirectSql;
					tmpView.Remark = "Contoso BI生成的静态视图";
					tmpView.SelectStmt = item.DataView;
					tmpView.CreateStmt = createStmt;
					tmpView.Name = item.TableName;
					tmpView.ClassId = classId;
					tmpView.AuthDesigners = st.loginInfo.userId.ToString();
					if (!tmpHelper.SaveView(ref tmpView))
					{
						ThrowError(tmpHelper.ErrInfo);
					}
					// The saved view's id links the BI table to its view.
					dtId = tmpView.Id;
					item.DtId = dtId;
				}
				else
				{
					item.DtId = 0;
				}

				//添加进数据库
				t.ClearValuesAndFilter();
				// Stages the table in row 0 of the freshly cleared sub-table and inserts it;
				// TableId comes from the database.
				setBITableFldValues(item);
				if (!t.Add2DB())
				{
					ThrowError(t.ErrInfo);
				}
				// The new TableId is the highest TableId after the insert, and the table is added
				// to biTables before its children, which need that id.
				item.TableId = getIdForInsert("ES_BITable", "TableId");
				biTables.Add(item.TableId.ToString(), item, item.TableId);

				// The file id is recorded so the same table elsewhere in the file is skipped.
				Pubfunc.f_appItemToList(item.TableId_0.ToString(), ref tableIds);

				// Children are inserted in this order: fields (with geo matches), logic, regroups,
				// nodes, relations; ids inside them are fixed later by replaceForLast.
				getTableFldList(node.SelectNodes("BITableFields/BITableField"), ref item);
				getTableLogicList(node.SelectNodes("BITableLogics/BITableLogic"), ref item);
				getTableReGroupList(node.SelectNodes("BITableReGroups/BITableReGroup"), ref item);
				getTableReNodeList(node.SelectNodes("BITableReNodes/BITableReNode"), ref item);
				getTableRelationList(node.SelectNodes("BITableRelations/BITableRelation"), ref item);

			}
		}
		private void replaceBIStaticTableOrGeoTableInfo1(XmlNodeList nodes, ref string tableIds)
		{
			// Handles non-static tables that ReplaceGeoTable matched to existing tables; tables
			// without a match are skipped and their geo matches and logic rows are not imported.
			BOTable t = SubTable("ES_BITable");

			foreach (XmlElement node in nodes)
			{
				// Skips a file id already handled in this pass; the id is added to the list before
				// the lookup.
				if (Pubfunc.f_itemExists(Pubfunc.getNodeAttr(node, "TableId_0"), tableIds))
				{
					continue;
				}
				int tableId_0 = Pubfunc.getNodeAttr(node, "TableId_0", 0);
				Pubfunc.f_appItemToList(tableId_0.ToString(), ref tableIds);
				// Maps the file id to the existing table through the TableId_0 set by
				// ReplaceGeoTable; an unknown id gives 0, which biTables does not contain.
				int tableId = getTableIdFromTableId(tableId_0);
				ESBITable table = biTables.ContainsId(tableId) ? biTables.ItemById(tableId) : null;
				if (table == null)
				{
					continue;
				}
				Pubfunc.f_appItemToList(table.TableId_0.ToString(), ref tableIds);
				//地图表地理化
				for (int i = 0; i < table.FieldList.Count; i++)
				{
					// Field TableFldId_0 values were also set by ReplaceGeoTable, and the XPath
					// below picks the file's geo match nodes of that one field.
					ESBITableField field = table.FieldList.Item(i);
					getGeoMatchList(node.SelectNodes("BITableFields/BITableField/BITableGeoMatchs/BITableGeoMatch[@TableFldId_0=" + field.TableFldId_0 + "]"), field.TableFldId);
				}
				// Logic rows from the file are added to the existing table, replacing its
				// in-memory LogicsList when nodes are present.
				getTableLogicList(node.SelectNodes("BITableLogics/BITableLogic"), ref table);
			}
		}

		//从一个节点创建表字段实例
		private void getTableFldList(XmlNodeList nodes, ref ESBITable table)
		{
			int fldId;
			string DtName, FldName;

			// FieldList is always replaced, even by an empty list, so imported static tables have
			// a non-null FieldList for replaceTableFldData.
			ESBITableFields tableFields = new ESBITableFields();


			ESBITableField tableField;

			BOTable t = SubTable("ES_BITableField");

			foreach (XmlElement node in nodes)
			{
				DtName = Pubfunc.getNodeAttr(node, "DtName");
				FldName = Pubfunc.getNodeAttr(node, "FldName");
				fldId = Pubfunc.getNodeAttr(node, "FldId", 0);
				// A non-zero FldId from the file is replaced by the local field id found by table
				// and field name; FldId 0 stays 0.
				if (fldId != 0)
				{
					ESDBField dBField = tables.FindFld(DtName, FldName);
					if (dBField == null)
					{
						// A field whose table or column is missing locally is not imported, so
						// references to its TableFldId_0 later map to 0.
						continue;
					}
					fldId = dBField.Id;
				}
				tableField = new ESBITableField();
				tableField.CalFormula = Pubfunc.getNodeAttr(node, "CalFormula");
				tableField.FldId = fldId;
				// The source field and node ids keep their file values, with the _0 copies that
				// replaceTableFldData maps later.
				tableField.FldId_0 = Pubfunc.getNodeAttr(node, "FldId_0", 0);
				tableField.GeoType = Pubfunc.getNodeAttr(node, "GeoType", 0);
				tableField.OrderNum = Pubfunc.getNodeAttr(node, "OrderNum", 0);
				tableField.Rename = Pubfunc.getNodeAttr(node, "Rename");
				tableField.SrcReNodeId = Pubfunc.getNodeAttr(node, "SrcReNodeId", 0);
				tableField.SrcReNodeId_0 = Pubfunc.getNodeAttr(node, "SrcReNodeId_0", 0);
				tableField.SrcTableFldId = Pubfunc.getNodeAttr(node, "SrcTableFldId", 0);
				tableField.SrcTableFldId_0 = Pubfunc.getNodeAttr(node, "SrcTableFldId_0", 0);
				tableField.SumMode = Pubfunc.getNodeAttr(node, "SumMode", 0);
				tableField.TableFldId_0 = Pubfunc.getNodeAttr(node, "TableFldId_0", 0);
				// The field takes the new TableId of the table just inserted.
				tableField.TableId = table.TableId;
				tableField.TableId_0 = Pubfunc.getNodeAttr(node, "TableId_0", 0);
				tableField.DtName = DtName;
				tableField.FldName = FldName;
				t.ClearValuesAndFilter();
				setBITableFldFldValues(tableField);
				if (!t.Add2DB())
				{
					ThrowError(t.ErrInfo);
				}
				// Reads back the new TableFldId as the highest TableFldId after the insert.
				tableField.TableFldId = getIdForInsert("ES_BITableField", "TableFldId");
				tableFields.Add(DtName + "." + FldName, tableField, tableField.TableFldId);
				// Geo matches are inserted with the new field id, keyed in FieldList by
				// "DtName.FldName".
				getGeoMatchList(node.SelectNodes("BITableGeoMatchs/BITableGeoMatch"), tableField.TableFldId);
			}

			table.FieldList = tableFields;
		}

		//从一个节点创建表字段地理化实例
		private void getGeoMatchList(XmlNodeList nodes, int bIField)
		{
			if (nodes == null || nodes.Count == 0)
			{
				return;
			}

			ESBITableGeoMatch tableGeoMatch;

			BOTable t = SubTable("ES_BITableGeoMatch");
			foreach (XmlElement node in nodes)
			{
				tableGeoMatch = new ESBITableGeoMatch();
				// Every geo match gets the passed local field id; the file's field id goes to
				// TableFldId_0.
				tableGeoMatch.TableFldId = bIField;
				tableGeoMatch.TableFldId_0 = Pubfunc.getNodeAttr(node, "TableFldId_0", 0);
				tableGeoMatch.UserGeoName = Pubfunc.getNodeAttr(node, "UserGeoName");
				tableGeoMatch.GeoId = Pubfunc.getNodeAttr(node, "GeoId", 0);
				t.ClearValuesAndFilter();
				setBITableGeoMatchFldValues(tableGeoMatch);
				// A row is inserted only when CheckUnique returns true; when it returns false the
				// row is skipped without an error.
				if (t.CheckUnique() && !t.Add2DB(-1, "", false))
				{
					ThrowError(t.ErrInfo);
				}
			}
		}

		//从一个节点创建表逻辑实例
		private void getTableLogicList(XmlNodeList nodes, ref ESBITable table)
		{
			if (nodes == null || nodes.Count == 0)
			{
				return;
			}
			ESBITableLogics tableLogics = new ESBITableLogics();


			ESBITableLogic tableLogic;

			BOTable t = SubTable("ES_BITableLogic");
			foreach (XmlElement node in nodes)
			{
				tableLogic = new ESBITableLogic();
				// Source and target table ids keep their file values here and are mapped by
				// replaceTableLogicData.
				tableLogic.DesTableId = Pubfunc.getNodeAttr(node, "DesTableId", 0);
				tableLogic.DesTableId_0 = Pubfunc.getNodeAttr(node, "DesTableId_0", 0);
				tableLogic.LogicId_0 = Pubfunc.getNodeAttr(node, "LogicId_0", 0);
				tableLogic.SrcTableId = Pubfunc.getNodeAttr(node, "SrcTableId", 0);
				tableLogic.SrcTableId_0 = Pubfunc.getNodeAttr(node, "SrcTableId_0", 0);
				tableLogic.TableId = table.TableId;
				tableLogic.TableId_0 = Pubfunc.getNodeAttr(node, "TableId_0", 0);
				t.ClearValuesAndFilter();
				setBITableLogicFldValues(tableLogic);
				if (!t.Add2DB())
				{
					ThrowError(t.ErrInfo);
				}
				// Reads back the new LogicId, which the logic field rows below store.
				tableLogic.LogicId = getIdForInsert("ES_BITableLogic", "LogicId");
				getTableLogicFldList(node.SelectNodes("BITableLogicFlds/BITableLogicFld"), ref tableLogic); ;
				tableLogics.Add(tableLogic.LogicId.ToString(), tableLogic, tableLogic.LogicId);
			}

			table.LogicsList = tableLogics;
		}

		//从一个节点创建表逻辑字段实例
		private void getTableLogicFldList(XmlNodeList nodes, ref ESBITableLogic tableLogic)
		{
			if (nodes == null || nodes.Count == 0)
			{
				return;
			}
			int rowIndex = 0;
			ESBITableLogicFlds tableLogicFlds = new ESBITableLogicFlds();

			ESBITableLogicFld tableLogicFld;

			BOTable t = SubTable("ES_BITableLogicFld");
			// Cleared once, then all logic field rows are staged at increasing row indexes and
			// inserted with one Add2DB.
			t.ClearValuesAndFilter();
			foreach (XmlElement node in nodes)
			{
				tableLogicFld = new ESBITableLogicFld();
				tableLogicFld.LogicId = tableLogic.LogicId;
				tableLogicFld.LogicId_0 = Pubfunc.getNodeAttr(node, "LogicId_0", 0);
				// Source and target field ids keep their file values until
				// replaceTableLogicFldData maps them.
				tableLogicFld.SrcTableFldId = Pubfunc.getNodeAttr(node, "SrcTableFldId", 0);
				tableLogicFld.SrcTableFldId_0 = Pubfunc.getNodeAttr(node, "SrcTableFldId_0", 0);
				tableLogicFld.DesTableFldId = Pubfunc.getNodeAttr(node, "DesTableFldId", 0);
				tableLogicFld.DesTableFldId_0 = Pubfunc.getNodeAttr(node, "DesTableFldId_0", 0);
				setBITableLogicFldFldValues(tableLogicFld, rowIndex);
				tableLogicFlds.Add(tableLogicFld);
				rowIndex++;
			}
			// One insert for all staged rows; the repository error is raised on failure.
			if (!t.Add2DB())
			{
				ThrowError(t.ErrInfo);
			}

			tableLogic.FldList = tableLogicFlds;
		}
		//从一个节点创建表聚合实例
		private void getTableReGroupList(XmlNodeList nodes, ref ESBITable table)
		{
			if (nodes == null || nodes.Count == 0)
			{
				return;
			}

			ESBITableReGroups tableReGroups = new ESBITableReGroups();


			ESBITableReGroup tableReGroup;

			BOTable t = SubTable("ES_BITableReGroup");
			foreach (XmlElement node in nodes)
			{
				tableReGroup = new ESBITableReGroup();
				tableReGroup.FilterCond = Pubfunc.getNodeAttr(node, "FilterCond");
				tableReGroup.GroupId_0 = Pubfunc.getNodeAttr(node, "GroupId_0", 0);
				tableReGroup.Margin = Pubfunc.getNodeAttr(node, "Margin");
				tableReGroup.RuleSpec = Pubfunc.getNodeAttr(node, "RuleSpec");
				// Regroups take the new TableId; their new GroupId is read back after each insert
				// for the nodes and relations that point at them.
				tableReGroup.TableId = table.TableId;
				tableReGroup.TableId_0 = Pubfunc.getNodeAttr(node, "TableId_0", 0);
				t.ClearValuesAndFilter();
				setBITableReGroupFldValues(tableReGroup);
				if (!t.Add2DB())
				{
					ThrowError(t.ErrInfo);
				}
				tableReGroup.GroupId = getIdForInsert("ES_BITableReGroup", "GroupId");
				tableReGroups.Add(tableReGroup.GroupId.ToString(), tableReGroup, tableReGroup.GroupId);
			}

			table.ReGroupsList = tableReGroups;
		}

		//从一个节点创建表节点实例
		private void getTableReNodeList(XmlNodeList nodes, ref ESBITable table)
		{
			if (nodes == null || nodes.Count == 0)
			{
				return;
			}

			ESBITableReNodes tableReNodes = new ESBITableReNodes();


			ESBITableReNode tableReNode;

			BOTable t = SubTable("ES_BITableReNode");
			foreach (XmlElement node in nodes)
			{
				tableReNode = new ESBITableReNode();
				tableReNode.NodeId_0 = Pubfunc.getNodeAttr(node, "NodeId_0", 0);
				// GroupId and NodeTableId keep their file values until replaceTableReNodeData maps
				// them.
				tableReNode.GroupId = Pubfunc.getNodeAttr(node, "GroupId", 0);
				tableReNode.GroupId_0 = Pubfunc.getNodeAttr(node, "GroupId_0", 0);
				tableReNode.TableId = table.TableId;
				tableReNode.TableId_0 = Pubfunc.getNodeAttr(node, "TableId_0", 0);
				tableReNode.NodeTableId = Pubfunc.getNodeAttr(node, "NodeTableId", 0);
				tableReNode.NodeTableId_0 = Pubfunc.getNodeAttr(node, "NodeTableId_0", 0);
				tableReNode.Margin = Pubfunc.getNodeAttr(node, "Margin");
				t.ClearValuesAndFilter();
				setBITableReNodeFldValues(tableReNode);
				if (!t.Add2DB())
				{
					ThrowError(t.ErrInfo);
				}
				tableReNode.NodeId = getIdForInsert("ES_BITableReNode", "NodeId");
				tableReNodes.Add(tableReNode.NodeId.ToString(), tableReNode, tableReNode.NodeId);
			}

			table.ReNodesList = tableReNodes;
		}

		//从一个节点创建表连接实例
		private void getTableRelationList(XmlNodeList nodes, ref ESBITable table)
		{
			if (nodes == null || nodes.Count == 0)
			{
				return;
			}

			ESBITableRelations relations = new ESBITableRelations();


			ESBITableRelation relation;

			BOTable t = SubTable("ES_BITableRelation");
			foreach (XmlElement node in nodes)
			{
				relation = new ESBITableRelation();
				// Group and node ids on both sides keep their file values until
				// replaceTableRelationData maps them.
				relation.LGroupId = Pubfunc.getNodeAttr(node, "LGroupId", 0);
				relation.LGroupId_0 = Pubfunc.getNodeAttr(node, "LGroupId_0", 0);
				relation.LNodeId = Pubfunc.getNodeAttr(node, "LNodeId", 0);
				relation.LNodeId_0 = Pubfunc.getNodeAttr(node, "LNodeId_0", 0);
				relation.ReId_0 = Pubfunc.getNodeAttr(node, "ReId_0", 0);
				relation.ReType = Pubfunc.getNodeAttr(node, "ReType", 0);
				relation.RGroupId = Pubfunc.getNodeAttr(node, "RGroupId", 0);
				relation.RGroupId_0 = Pubfunc.getNodeAttr(node, "RGroupId_0", 0);
				relation.RNodeId = Pubfunc.getNodeAttr(node, "RNodeId", 0);
				relation.RNodeId_0 = Pubfunc.getNodeAttr(node, "RNodeId_0", 0);
				relation.TableId = table.TableId;
				relation.TableId_0 = Pubfunc.getNodeAttr(node, "TableId_0", 0);

				t.ClearValuesAndFilter();
				setBITableRelationFldValues(relation);
				if (!t.Add2DB())
				{
					ThrowError(t.ErrInfo);
				}
				// Reads back the new ReId, which the relation field rows below store.
				relation.ReId = getIdForInsert("ES_BITableRelation", "ReId");
				//创建表连接字段实例
				getTableRelationFldList(node.SelectNodes("BITableReFlds/BITableReFld"), ref relation);
				relations.Add(relation.ReId.ToString(), relation, relation.ReId);
			}

			table.RelationsList = relations;
		}

		//从一个节点创建表连接字段实例
		private void getTableRelationFldList(XmlNodeList nodes, ref ESBITableRelation relation)
		{
			if (nodes == null || nodes.Count == 0)
			{
				return;
			}
			int rowIndex = 0;
			ESBITableReFlds tableReFlds = new ESBITableReFlds();

			ESBITableReFld tableReFld;

			BOTable t = SubTable("ES_BITableReFld");
			t.ClearValuesAndFilter();
			foreach (XmlElement node in nodes)
			{
				tableReFld = new ESBITableReFld();
				tableReFld.ReId = relation.ReId;
				tableReFld.ReId_0 = Pubfunc.getNodeAttr(node, "ReId_0", 0);
				// Left and right field ids keep their file values until replaceTableReFldData maps
				// them; all rows go in with one Add2DB.
				tableReFld.LTableFldId = Pubfunc.getNodeAttr(node, "LTableFldId", 0);
				tableReFld.LTableFldId_0 = Pubfunc.getNodeAttr(node, "LTableFldId_0", 0);
				tableReFld.RTableFldId = Pubfunc.getNodeAttr(node, "RTableFldId", 0);
				tableReFld.RTableFldId_0 = Pubfunc.getNodeAttr(node, "RTableFldId_0", 0);
				setBITableReFldFldValues(tableReFld, rowIndex);
				tableReFlds.Add(tableReFld);
				rowIndex++;
			}
			if (!t.Add2DB())
			{
				ThrowError(t.ErrInfo);
			}

			relation.ReFldList = tableReFlds;
		}

		/// <summary>
		/// 最后的数据更新
		/// </summary>
		private void replaceForLast()
		{
			// Runs the rewrites in a set order: fields, logic, logic fields, nodes, relations,
			// relation fields. Each one stages changed rows in its sub-table and sends them in one
			// Update2DB.
			replaceTableFldData();
			replaceTableLogicData();
			replaceTableLogicFldData();
			replaceTableReNodeData();
			replaceTableRelationData();
			replaceTableReFldData();
		}

		/// <summary>
		/// 更新表字段
		/// </summary>
		private void replaceTableFldData()
		{
			// Maps the source field and source node of fields in BuiltIn 0 tables; each changed
			// field is staged at the next row index.
			BOTable t = SubTable("ES_BITableField");
			t.ClearValuesAndFilter();
			int rowIndex = 0;
			foreach (ESBITable table in biTables)
			{
				// Only static tables are checked; geo and other kinds keep their fields as loaded.
				if (table.BuiltIn != 0)
				{
					continue;
				}
				for (int i = 0; i < table.FieldList.Count; i++)
				{
					ESBITableField field = table.FieldList.Item(i);
					// Fields whose source ids from the file are both 0 are left alone, which
					// includes fields loaded from the database, whose _0 values are unset.
					if (field.SrcReNodeId_0 == 0 && field.SrcTableFldId_0 == 0)
					{
						continue;
					}
					// Both ids are mapped from the file values, e.g. SrcTableFldId_0 57 becomes
					// the new id of the field whose TableFldId_0 is 57, or 0 if none matches.
					field.SrcReNodeId = getReNodeIdFromReNodeId(field.SrcReNodeId_0);
					field.SrcTableFldId = getTableFldFromTableFldId(field.SrcTableFldId_0);
					setBITableFldFldValues(field, rowIndex);
					rowIndex++;
				}
			}
			if (rowIndex == 0)
			{
				return;
			}
			// Updates the staged rows keyed by TableFldId, writing only SrcTableFldId and
			// SrcReNodeId; nothing is sent when no row was staged.
			if (!t.Update2DB(-1, "TableFldId", "SrcTableFldId,SrcReNodeId"))
			{
				ThrowError(t.ErrInfo);
			}
		}

		/// <summary>
		/// 更新表逻辑
		/// </summary>
		private void replaceTableLogicData()
		{
			// Every table in biTables that has a LogicsList contributes each of its logic rows,
			// with source and target table ids mapped from their _0 values.
			BOTable t = SubTable("ES_BITableLogic");
			t.ClearValuesAndFilter();
			int rowIndex = 0;
			foreach (ESBITable table in biTables)
			{
				if (table.LogicsList != null)
				{
					for (int i = 0; i < table.LogicsList.Count; i++)
					{
						ESBITableLogic logic = table.LogicsList.Item(i);
						logic.SrcTableId = getTableIdFromTableId(logic.SrcTableId_0);
						logic.DesTableId = getTableIdFromTableId(logic.DesTableId_0);
						setBITableLogicFldValues(logic, rowIndex);
						rowIndex++;
					}
				}
			}
			if (rowIndex == 0)
			{
				return;
			}
			// Keyed by LogicId, rewriting only SrcTableId and DesTableId.
			if (!t.Update2DB(-1, "LogicId", "SrcTableId,DesTableId"))
			{
				ThrowError(t.ErrInfo);
			}
		}

		/// <summary>
		/// 更新表逻辑字段
		/// </summary>
		private void replaceTableLogicFldData()
		{
			BOTable t = SubTable("ES_BITableLogicFld");
			t.ClearValuesAndFilter();
			int rowIndex = 0;
			foreach (ESBITable table in biTables)
			{
				if (table.LogicsList != null)
				{
					foreach (ESBITableLogic logic in table.LogicsList)
					{
						if (logic.FldList != null)
						{
							for (int i = 0; i < logic.FldList.Count; i++)
							{
								ESBITableLogicFld logicFld = logic.FldList.Item(i);
								// Both field ids are mapped from their _0 values; an unknown file
								// id becomes 0.
								logicFld.SrcTableFldId = getTableFldFromTableFldId(logicFld.SrcTableFldId_0);
								logicFld.DesTableFldId = getTableFldFromTableFldId(logicFld.DesTableFldId_0);
								setBITableLogicFldFldValues(logicFld, rowIndex);
								rowIndex++;
							}
						}
					}
				}


			}
			if (rowIndex == 0)
			{
				return;
			}
			// SrcTableFldId is both a key and an updated column; the staged rows carry
			// SrcTableFldId_0 as the second value for that column.
			if (!t.Update2DB(-1, "LogicId,SrcTableFldId", "SrcTableFldId,DesTableFldId"))
			{
				ThrowError(t.ErrInfo);
			}
		}

		/// <summary>
		/// 更新表节点
		/// </summary>
		private void replaceTableReNodeData()
		{
			BOTable t = SubTable("ES_BITableReNode");
			t.ClearValuesAndFilter();
			int rowIndex = 0;
			foreach (ESBITable table in biTables)
			{
				// Only imported static tables are rewritten: BuiltIn 0 and not loaded from the
				// database.
				if (table.BuiltIn == 0 && table.ExistsInDB == false && table.ReNodesList != null)
				{
					for (int i = 0; i < table.ReNodesList.Count; i++)
					{
						ESBITableReNode reNode = table.ReNodesList.Item(i);

						// Group and node table references are mapped from the file ids; 0 stays 0.
						reNode.GroupId = getReGroupIdFromReGroupId(reNode.GroupId_0);
						reNode.NodeTableId = getTableIdFromTableId(reNode.NodeTableId_0);

						setBITableReNodeFldValues(reNode, rowIndex);
						rowIndex++;
					}
				}
			}
			if (rowIndex == 0)
			{
				return;
			}
			// Keyed by NodeId, rewriting only GroupId and NodeTableId.
			if (!t.Update2DB(-1, "NodeId", "GroupId,NodeTableId"))
			{
				ThrowError(t.ErrInfo);
			}
		}

		/// <summary>
		/// 更新表连接
		/// </summary>
		private void replaceTableRelationData()
		{
			BOTable t = SubTable("ES_BITableRelation");
			t.ClearValuesAndFilter();
			int rowIndex = 0;
			foreach (ESBITable table in biTables)
			{
				// Same selection as the node rewrite: only imported static tables with relations.
				if (table.BuiltIn != 0 || table.ExistsInDB == true || table.RelationsList == null)
				{
					continue;
				}
				for (int i = 0; i < table.RelationsList.Count; i++)
				{
					ESBITableRelation relation = table.RelationsList.Item(i);

					// Each side's group and node ids are mapped from file ids; a 0 file id stays
					// 0.
					relation.LGroupId = getReGroupIdFromReGroupId(relation.LGroupId_0);
					relation.LNodeId = getReNodeIdFromReNodeId(relation.LNodeId_0);
					relation.RGroupId = getReGroupIdFromReGroupId(relation.RGroupId_0);
					relation.RNodeId = getReNodeIdFromReNodeId(relation.RNodeId_0);

					setBITableRelationFldValues(relation, rowIndex);
					rowIndex++;
				}

			}
			if (rowIndex == 0)
			{
				return;
			}
			if (!t.Update2DB(-1, "ReId", "LGroupId,LNodeId,RGroupId,RNodeId"))
			{
				ThrowError(t.ErrInfo);
			}
		}

		/// <summary>
		/// 更新表连接字段
		/// </summary>
		private void replaceTableReFldData()
		{
			BOTable t = SubTable("ES_BITableReFld");
			t.ClearValuesAndFilter();
			int rowIndex = 0;
			foreach (ESBITable table in biTables)
			{
				// Relation fields of imported static tables only; relations without field rows are
				// skipped.
				if (table.BuiltIn != 0 || table.ExistsInDB == true || table.RelationsList == null)
				{
					continue;
				}
				foreach (ESBITableRelation relation in table.RelationsList)
				{
					if (relation.ReFldList == null)
					{
						continue;
					}
					for (int i = 0; i < relation.ReFldList.Count; i++)
					{
						ESBITableReFld reFld = relation.ReFldList.Item(i);

						reFld.LTableFldId = getTableFldFromTableFldId(reFld.LTableFldId_0);
						reFld.RTableFldId = getTableFldFromTableFldId(reFld.RTableFldId_0);

						setBITableReFldFldValues(reFld, rowIndex);
						rowIndex++;
					}
				}
			}
			if (rowIndex == 0)
			{
				return;
			}
			// LTableFldId is both a key and an updated column; the staged rows carry LTableFldId_0
			// as the second value for that column.
			if (!t.Update2DB(-1, "ReId,LTableFldId", "LTableFldId,RTableFldId"))
			{
				ThrowError(t.ErrInfo);
			}
		}

		/// <summary>
		/// 替换数据
		/// </summary>
		private void replaceTableFldCondition()
		{
			// Rewrites component references after all boards are inserted: jumps first, then
			// parent ids and chart colors, linkages, manual linkages.
			replaceBIComponentJumpData();
			replaceBIComponentData();
			replaceBILinkageData();
			replaceBILinkAgeManualData();

		}

		/// <summary>
		/// 更新组件跳转
		/// </summary>
		private void replaceBIComponentJumpData()
		{
			BOTable t = SubTable("ES_BIComponentJump");
			t.ClearValuesAndFilter();
			int rowIndex = 0;
			foreach (ESBIDashBoard board in biDashBoards)
			{
				if (board.ComponentList == null)
				{
					continue;
				}
				foreach (ESBIComponent component in board.ComponentList)
				{
					if (component.JumpList == null)
					{
						continue;
					}
					for (int i = 0; i < component.JumpList.Count; i++)
					{
						ESBIComponentJump jump = component.JumpList.Item(i);
						// A jump is rewritten when any of its file targets is set; a jump with
						// FilterCId_0 0, DesCId_0 -1 and DesBoardId_0 0 is left unchanged.
						if (jump.FilterCId_0 != 0 || jump.DesCId_0 != -1 || jump.DesBoardId_0 != 0)
						{
							jump.FilterCId = getComponentIdFromComponentId(jump.FilterCId_0);
							// A DesCId_0 of -1 leaves DesCId at the value read from the file
							// instead of mapping it.
							if (jump.DesCId_0 != -1)
							{
								jump.DesCId = getComponentIdFromComponentId(jump.DesCId_0);
							}
							// Boards are mapped through ObjId_0, so a jump into a board that was
							// not in this package gets DesBoardId 0.
							jump.DesBoardId = getBoardIdFromBoardId(jump.DesBoardId_0);
							setComponentJumpFldValues(jump, rowIndex);
							rowIndex++;
						}

					}
				}
			}
			if (rowIndex == 0)
			{
				return;
			}
			// Keyed by CId and FilterCId, rewriting FilterCId, DesCId and DesBoardId.
			if (!t.Update2DB(-1, "CId,FilterCId", "FilterCId,DesCId,DesBoardId"))
			{
				ThrowError(t.ErrInfo);
			}
		}

		/// <summary>
		/// 更新组件
		/// </summary>
		private void replaceBIComponentData()
		{
			BOTable t = SubTable("ES_BIComponent");
			t.ClearValuesAndFilter();
			ESBIChartColors colors;
			ESBIChartColor color;
			bool isNeedUpdate;
			int rowIndex = 0;
			foreach (ESBIDashBoard board in biDashBoards)
			{
				if (board.ComponentList == null)
				{
					continue;
				}
				foreach (ESBIComponent component in board.ComponentList)
				{
					isNeedUpdate = false;
					// A parent reference is mapped only when the file gave one; 0 means no parent.
					if (component.ParentCId_0 != 0)
					{
						component.ParentCId = getComponentIdFromComponentId(component.ParentCId_0);
						isNeedUpdate = true;

					}

					// ChartColor holds a JSON list of colors tied to analysis field ids; each
					// entry whose AFId equals a field's AFId_0 takes that field's new AFId, e.g.
					// 31 becomes 880.
					if (!string.IsNullOrEmpty(component.ChartColor) && component.AnalyseFldList != null)
					{
						// Entries without a matching field keep their file AFId, and the list is
						// serialized back even when nothing changed.
						colors = JsonConvert.DeserializeObject<ESBIChartColors>(component.ChartColor);
						for (int i = 0; i < colors.Count; i++)
						{
							color = colors.Item(i);
							foreach (ESBIAnalyseFld fld in component.AnalyseFldList)
							{
								if (fld.AFId_0 == color.AFId)
								{
									color.AFId = fld.AFId;
									break;
								}
							}
						}
						component.ChartColor = JsonConvert.SerializeObject(colors);
						isNeedUpdate = true;
					}
					if (isNeedUpdate)
					{
						setComponentFldValues(component, rowIndex);
						rowIndex++;
					}
				}
			}
			if (rowIndex == 0)
			{
				return;
			}
			// Keyed by CId, rewriting only ParentCId and ChartColor of the staged components.
			if (!t.Update2DB(-1, "CId", "ParentCId,ChartColor"))
			{
				ThrowError(t.ErrInfo);
			}
		}

		/// <summary>
		/// 更新关联
		/// </summary>
		private void replaceBILinkageData()
		{
			BOTable t = SubTable("ES_BILinkage");
			t.ClearValuesAndFilter();
			int rowIndex = 0;
			foreach (ESBIDashBoard board in biDashBoards)
			{
				if (board.ComponentList == null)
				{
					continue;
				}
				foreach (ESBIComponent component in board.ComponentList)
				{
					if (component.LinkageList == null)
					{
						continue;
					}
					for (int i = 0; i < component.LinkageList.Count; i++)
					{
						ESBILinkage linkage = component.LinkageList.Item(i);
						// Linkages with a target file id are mapped to the new target component;
						// the row stores DesCId_0 as the second value for DesCId.
						if (linkage.DesCId_0 != 0)
						{
							linkage.DesCId = getComponentIdFromComponentId(linkage.DesCId_0);

							setComponentLinkageFldValues(linkage, rowIndex);
							rowIndex++;
						}

					}
				}
			}
			if (rowIndex == 0)
			{
				return;
			}
			// DesCId is both key and updated column, so the update finds the row by its file
			// target and writes the new one.
			if (!t.Update2DB(-1, "CId,DesCId", "DesCId"))
			{
				ThrowError(t.ErrInfo);
			}
		}

		/// <summary>
		/// 更新组件关联
		/// </summary>
		private void replaceBILinkAgeManualData()
		{
			BOTable t = SubTable("ES_BILinkAgeManual");
			t.ClearValuesAndFilter();
			int rowIndex = 0;
			foreach (ESBIDashBoard board in biDashBoards)
			{
				if (board.ComponentList == null)
				{
					continue;
				}
				foreach (ESBIComponent component in board.ComponentList)
				{
					if (component.LinkageList == null)
					{
						continue;
					}
					foreach (ESBILinkage linkage in component.LinkageList)
					{
						if (linkage.ManualList == null)
						{
							continue;
						}
						foreach (ESBILinkAgeManual manual in linkage.ManualList)
						{
							// A manual linkage is rewritten when any of its three file references
							// is set; each id is then mapped, and unset ones become 0.
							if (manual.ActionAFId_0 != 0 || manual.DesCId_0 != 0 || manual.DesChildCId_0 != 0)
							{
								manual.ActionAFId = getComponentAnalyseFldIdFromAFId(manual.ActionAFId_0);
								manual.DesCId = getComponentIdFromComponentId(manual.DesCId_0);
								manual.DesChildCId = getComponentIdFromComponentId(manual.DesChildCId_0);
								SetComponentManualFldValues(manual, rowIndex);
								rowIndex++;
							}

						}
					}

				}
			}
			if (rowIndex == 0)
			{
				return;
			}
			// Keyed by ManualId, rewriting the analysis field and the two target component ids.
			if (!t.Update2DB(-1, "ManualId", "ActionAFId,DesCId,DesChildCId"))
			{
				ThrowError(t.ErrInfo);
			}
		}

		#region "替换方法"

		/// <summary>
		/// 从Xml中获取地图表（包括概览图）的数据结构
		/// </summary>
		/// <param name="rootNode"></param>
		private void getDataStructFromXmlElement(XmlElement rootNode)
		{
			// Matches the file's non-static tables (geo and overview) to existing tables before
			// anything is inserted, so their file ids can be resolved later; both node sets share
			// tableIds to skip duplicates.
			string tableIds = "";
			XmlNodeList nodes = rootNode.SelectNodes("Tmp/TmpProp/Components/Component/BITable[@BuiltIn!=0]");
			ReplaceGeoTable(nodes, ref tableIds);
			nodes = rootNode.SelectNodes("Tmp/TmpProp/Components/BITables/BITable[@BuiltIn!=0]");
			ReplaceGeoTable(nodes, ref tableIds);
		}

		/// <summary>
		/// 将Xml中地图表（包括概览图）的原Id对应到已有的表上
		/// </summary>
		/// <param name="nodes"></param>
		/// <param name="tableIds"></param>
		private void ReplaceGeoTable(XmlNodeList nodes, ref string tableIds)
		{
			string dtName, fldName, rename;
			int bIAId;
			foreach (XmlElement node in nodes)
			{
				// A table file id already handled in an earlier call is skipped.
				int tableId_0 = Pubfunc.getNodeAttr(node, "TableId_0", 0);
				if (Pubfunc.f_itemExists(tableId_0.ToString(), tableIds))
				{
					continue;
				}
				dtName = Pubfunc.getNodeAttr(node, "TableName");
				int builtIn = Pubfunc.getNodeAttr(node, "BuiltIn", 0);
				foreach (ESBITable item in biTables)
				{

					// An existing table matches when its BuiltIn kind and TableName equal the
					// file's.
					if (item.BuiltIn != builtIn || item.TableName != dtName)
					{
						continue;
					}
					// Records the file id on the existing table so getTableIdFromTableId can map
					// it.
					item.TableId_0 = tableId_0;
					XmlNodeList bITableFieldnodes = node.SelectNodes("BITableFields/BITableField");
					foreach (XmlElement bITableFieldNode in bITableFieldnodes)
					{
						dtName = Pubfunc.getNodeAttr(bITableFieldNode, "DtName");
						fldName = Pubfunc.getNodeAttr(bITableFieldNode, "FldName");
						rename = Pubfunc.getNodeAttr(bITableFieldNode, "Rename");
						bIAId = Pubfunc.getNodeAttr(bITableFieldNode, "TableFldId_0", 0);

						int fldId = Pubfunc.getNodeAttr(bITableFieldNode, "FldId", 0);
						foreach (ESBITableField bITableField in item.FieldList)
						{
							// A calculated field (FldId 0) is matched by Rename; any other by
							// table and field name.
							if (fldId == 0)
							{
								if (bITableField.Rename != rename)
								{
									continue;
								}
							}
							else
							{
								if (bITableField.DtName != dtName || bITableField.FldName != fldName)
								{
									continue;
								}
							}
							// Records the file's field id on the existing field, which
							// getTableFldFromTableFldId then maps to the existing TableFldId.
							bITableField.TableFldId_0 = bIAId;
						}
					}

				}
				// The file id is recorded after its table is handled, whether or not a match was
				// found.
				Pubfunc.f_appItemToList(tableId_0.ToString(), ref tableIds);
			}

		}

		/// <summary>
		/// 通过已经创建BITables，获取TableId获取实际Id
		/// </summary>
		/// <param name="tableId0"></param>
		/// <returns></returns>
		private int getTableIdFromTableId(int tableId0)
		{
			// Returns the first table in biTables whose file id matches, or 0 when none does or
			// nothing is loaded.
			if (biTables == null)
			{
				return 0;
			}
			foreach (ESBITable item in biTables)
			{
				if (item.TableId_0 == tableId0)
				{
					return item.TableId;
				}
			}
			return 0;
		}


		/// <summary>
		/// 通过已经创建实体，Id获取实际Id
		/// </summary>
		/// <param name="fldId0"></param>
		/// <returns></returns>
		private int getTableFldFromTableFldId(int fldId0)
		{
			if (biTables == null)
			{
				return 0;
			}
			// Ids of 0 or below are returned unchanged, e.g. -1 stays -1, before any search.
			if (fldId0 <= 0)
			{
				return fldId0;
			}
			// Searches the fields of every table for the file id, e.g. 57 returns the TableFldId
			// of the field whose TableFldId_0 is 57, and 0 when no field matches.
			foreach (ESBITable item in biTables)
			{
				if (item.FieldList != null)
				{
					foreach (ESBITableField fld in item.FieldList)
					{
						if (fld.TableFldId_0 == fldId0)
						{
							return fld.TableFldId;
						}
					}
				}
			}
			return 0;
		}

		/// <summary>
		/// 通过已经创建的TableFldId,将指定的Xml的Id0变为正式的Id
		/// </summary>
		/// <param name="bitableFldIdsStr0"></param>
		/// <returns></returns>
		private string getTableFldIdStrFromTableId(string bitableFldIdsStr0)
		{
			// Maps a comma-separated list of file field ids; an empty input gives "".
			if (string.IsNullOrEmpty(bitableFldIdsStr0))
			{
				return "";
			}
			string bitableFldIdsStr = "";
			string[] bitableFldIdsArray = bitableFldIdsStr0.Split(',');


			int bitableFldId;

			for (int i = 0; i < bitableFldIdsArray.Length; i++)
			{
				// Entries that map to 0 are dropped, e.g. "57,58,99" where 99 is unknown gives the
				// two mapped ids; every entry must be an integer or int.Parse throws.
				bitableFldId = getTableFldFromTableFldId(int.Parse(bitableFldIdsArray[i]));
				if (bitableFldId != 0)
				{
					Pubfunc.f_appItemToList(bitableFldId.ToString(), ref bitableFldIdsStr);
				}
			}
			return bitableFldIdsStr;
		}

		/// <summary>
		/// 通过已经创建实体，Id获取实际Id
		/// </summary>
		/// <param name="groupId0"></param>
		/// <returns></returns>
		private int getReGroupIdFromReGroupId(int groupId0)
		{
			// A file group id of 0 maps to 0; otherwise the first regroup in biTables with that
			// GroupId_0 gives its GroupId.
			if (groupId0 == 0)
			{
				return 0;
			}
			if (biTables == null)
			{
				return 0;
			}
			foreach (ESBITable item in biTables)
			{
				if (item.ReGroupsList != null)
				{
					foreach (ESBITableReGroup node in item.ReGroupsList)
					{
						if (node.GroupId_0 == groupId0)
						{
							return node.GroupId;
						}
					}
				}
			}
			return 0;
		}

		/// <summary>
		/// 通过已经创建实体，Id获取实际Id
		/// </summary>
		/// <param name="nodeId0"></param>
		/// <returns></returns>
		private int getReNodeIdFromReNodeId(int nodeId0)
		{
			// Same pattern for nodes: 0 stays 0, else the first node with that NodeId_0 gives its
			// NodeId.
			if (nodeId0 == 0)
			{
				return 0;
			}
			if (biTables == null)
			{
				return 0;
			}
			foreach (ESBITable item in biTables)
			{
				if (item.ReNodesList != null)
				{
					foreach (ESBITableReNode node in item.ReNodesList)
					{
						if (node.NodeId_0 == nodeId0)
						{
							return node.NodeId;
						}
					}
				}
			}
			return 0;
		}

		/// <summary>
		/// 通过已经创建实体，Id获取实际Id
		/// </summary>
		/// <param name="cId0"></param>
		/// <returns></returns>
		private int getComponentIdFromComponentId(int cId0)
		{
			// Searches the components of every board imported in this call; 0 or an unknown file
			// id gives 0.
			if (cId0 == 0)
			{
				return 0;
			}
			if (biDashBoards == null)
			{
				return 0;
			}
			foreach (ESBIDashBoard item in biDashBoards)
			{
				if (item.ComponentList != null)
				{
					foreach (ESBIComponent node in item.ComponentList)
					{
						if (node.CId_0 == cId0)
						{
							return node.CId;
						}
					}
				}
			}
			return 0;
		}

		/// <summary>
		/// 通过已经创建实体，Id获取实际Id
		/// </summary>
		/// <param name="objId0"></param>
		/// <returns></returns>
		private int getBoardIdFromBoardId(int objId0)
		{
			// Maps a file board id to the ObjId of the board imported in this call that had it; 0
			// or unknown gives 0.
			if (objId0 == 0)
			{
				return 0;
			}
			if (biDashBoards == null)
			{
				return 0;
			}
			foreach (ESBIDashBoard item in biDashBoards)
			{
				if (item.ObjId_0 == objId0)
				{
					return item.ObjId;
				}
			}
			return 0;
		}

		/// <summary>
		/// 通过已经创建实体，Id获取实际Id
		/// </summary>
		/// <param name="drillId0"></param>
		/// <returns></returns>
		private int getAnalyseDrillIdFormAnalyseDrillId(int drillId0)
		{
			// Searches drills of the boards in biDashBoards for the file id; 0 or no match gives
			// 0.
			if (drillId0 == 0)
			{
				return 0;
			}
			if (biDashBoards == null)
			{
				return 0;
			}
			foreach (ESBIDashBoard board in biDashBoards)
			{
				if (board.ComponentList != null)
				{
					foreach (ESBIComponent com in board.ComponentList)
					{
						if (com.AnalyseDrillList != null)
						{
							foreach (ESBIAnalyseDrill drill in com.AnalyseDrillList)
							{
								if (drill.DrillId_0 == drillId0)
								{
									return drill.DrillId;
								}
							}
						}


					}
				}

			}
			return 0;
		}

		/// <summary>
		/// Maps an analysis field file id to its new AFId by searching every component of the
		/// imported boards; 0 or no match gives 0.
		/// </summary>
		private int getComponentAnalyseFldIdFromAFId(int aFId0)
		{
			if (aFId0 == 0)
			{
				return 0;
			}
			if (biDashBoards == null)
			{
				return 0;
			}
			foreach (ESBIDashBoard item in biDashBoards)
			{
				if (item.ComponentList != null)
				{
					foreach (ESBIComponent node in item.ComponentList)
					{
						if (node.AnalyseFldList == null)
						{
							continue;
						}
						foreach (ESBIAnalyseFld fld in node.AnalyseFldList)
						{
							if (fld.AFId_0 == aFId0)
							{
								return fld.AFId;
							}
						}
					}
				}

			}
			return 0;
		}

		/// <summary>
		/// 根据字典名称和字典类型找字典Id
		/// </summary>
		/// <param name="name"></param>
		/// <param name="type"></param>
		/// <returns></returns>
		private int getDictIdFromDict(string name, CESEnum_StdType type)
		{
			// Returns the first loaded dictionary with the same type and name, or 0 when none
			// matches or none were loaded.
			if (stds == null)
			{
				return 0;
			}
			foreach (StdBase item in stds)
			{
				if (item.StdType == type && item.Name == name)
				{
					return item.Id;
				}
			}
			return 0;
		}

		/// <summary>
		/// 找最新插进去的Id
		/// </summary>
		/// <param name="tableName"></param>
		/// <param name="idName"></param>
		/// <returns></returns>
		private int getIdForInsert(string tableName, string idName)
		{
			// Returns the highest value of idName in the whole table, which callers use as the id
			// of the row they have just inserted.
			BOTable t = SubTable(tableName);
			t.ClearValuesAndFilter();
			// Loads one row of the idName column sorted descending, e.g. ThemeIds 1, 2 and 7 give
			// 7.
			if (!t.GetList(false, idName, idName + " desc", false, 1))
			{
				ThrowError(t.ErrInfo);
			}
			// An empty table gives 0.
			if (t.RecordNum == 0)
			{
				return 0;
			}
			return t.GetFldValue<int>(idName, 0);
		}

		private bool Request(string url, string msg, ref string recieve, string method = "post")
		{
			try
			{
				// Sends msg as a UTF-8 JSON body and returns the body of the reply through
				// recieve; the method name is upper-cased before use.
				Encoding encoding = Encoding.UTF8;
				HttpWebRequest request = WebRequest.Create(url) as HttpWebRequest;
				request.Accept = "text/html,application/xhtml+xml,*/*";
				request.ContentType = "application/json";
				request.Method = method.ToUpper().ToString();
				byte[] buffer = encoding.GetBytes(msg);
				// Only non-GET requests write a body; an empty msg still sends Content-Length 0.
				if (method.ToUpper() != "GET")
				{
					request.ContentLength = buffer.Length;
					request.GetRequestStream().Write(buffer, 0, buffer.Length);
				}
				// GetResponse throws on error HTTP statuses as well as on connection failures, and
				// both end in the catch below.
				HttpWebResponse httpWebResponse = (HttpWebResponse)request.GetResponse();
				using (StreamReader stream = new StreamReader(httpWebResponse.GetResponseStream(), Encoding.UTF8))
				{
					recieve = stream.ReadToEnd();
				}
				return true;
			}
			catch (Exception e)
			{
				// On any exception recieve holds the exception message and the result is false,
				// which callers show as the error.
				recieve = e.Message;
				return false;
			}
		}
		#endregion

	}
}
