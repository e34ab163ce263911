/*
 * Imports rows loaded into a template's main table and its detail tables, where ExcelServerRcId is
 * still null, and turns them into report cases. initData reserves rcIds and, optionally, work item
 * and process ids. It writes them through a scratch table keyed by the template's primary-key
 * fields. It tags main and detail rows with those ids, creates ES_RepCase rows, and, when the
 * workflow option is set, creates work items before handing each new case to InitWorkflowCases.
 * Otherwise the new cases go to SaveUnionCases. Scratch tables named with random suffixes are
 * dropped in the finally block; "#" tables are used for the zero DBMS type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Data.Common;
using Microsoft.Win32;
using Newtonsoft.Json;
using CLDBCommon;
using System.Reflection;
using ESCore;
	public partial class cESM : BaseDBOperator
	{
		/// <summary>
		/// Returns true when there is nothing pending or when the final commit succeeds, and false
		/// after any error, which is recorded through SetErr. pageSize 0 means every pending row is
		/// taken in one call. The ref parameter rcIds is extended only on the non-workflow path,
		/// and the ref parameter wiIds is not read or written here.
		/// </summary>
		public bool initData(string para, ESRtTables rtts, ref string wiIds, ref string rcIds, ref string ruleNewCaseRcIds, int pageSize = 0, int userId = 0)
		{
			bool flag = false;
			this.ClearErr();
			this.ResetMsgOp();
			// The caller's userId is used only when the current operator has none, so an operator
			// that is already set is never overwritten.
			bool flag2 = this.curOperator.UserId == 0;
			if (flag2)
			{
				this.curOperator.UserId = userId;
			}
			// Collects names of scratch tables created with random suffixes, so that the finally
			// block can drop them; "#" tables are not added.
			List<string> list = new List<string>();
			bool result;
			try
			{
				XmlDocument xmlDocument = new XmlDocument();
				xmlDocument.LoadXml(para);
				XmlElement documentElement = xmlDocument.DocumentElement;
				string nodeAttr = Pubfunc.getNodeAttr(documentElement, "mt", "");
				ESRtTable eSRtTable = rtts.Item(nodeAttr);
				string refName = eSRtTable.RefName;
				// For a nonzero DBMS type the scratch table is a real table with a 6-digit random
				// suffix. For the zero type it is a "#" table named after the main table.
				bool flag3 = this.dba.DBMSType > 0;
				string text;
				if (flag3)
				{
					text = eSRtTable.Name + Pubfunc.RandomNumber(6);
					list.Add(text);
				}
				else
				{
					text = "#" + eSRtTable.Name;
				}
				string text2 = "";
				cESParams cESParams = new cESParams();
				// Counts main-table rows that do not yet belong to a case; this count, capped by
				// pageSize, is how many rcIds are reserved below.
				text2 = "select count(1) as count1 from {0} where ExcelServerRcId is null";
				text2 = string.Format(text2, refName);
				IESRecordset a_rs = this.m_oDba.ExecQuery(text2, cESParams, null);
				int i = a_rs.get_fieldsInt(0, 0);
				bool flag4 = i == 0;
				if (flag4)
				{
					result = true;
				}
				else
				{
					// @bool ends up true when this call takes every pending row: pageSize is 0, or
					// the count does not exceed it. For example, with 250 pending rows and
					// pageSize 100, i becomes 100 and @bool stays false, so leftover detail rows
					// are not deleted and the insert is limited to 100 rows.
					bool flag5 = pageSize == 0;
					bool @bool = flag5;
					bool flag6 = !flag5;
					if (flag6)
					{
						bool flag7 = i > pageSize;
						if (flag7)
						{
							i = pageSize;
						}
						else
						{
							@bool = true;
						}
					}
					// Everything from the scratch table through the ES_RepCase, detail and
					// workflow inserts runs in this one transaction, committed at the check
					// further down.
					this.BeginTrans(ref flag);
					// "pk" lists the main-table field names, comma separated, that identify a row;
					// each one must exist in the main table and in every detail table's "jion"
					// mapping.
					string[] array = documentElement.GetAttribute("pk").Split(new char[]
					{
						','
					});
					string attribute = documentElement.GetAttribute("rtid");
					string text26 = attribute.Replace("'", "''");
					// Scratch columns: an identity starting at 1, which yields each row's sequence
					// offset, and rcId, filled in later. DM and MySQL use AUTO_INCREMENT and their
					// own collation.
					string text3 = "ExcelServerId int identity(1,1) not null,rcId nvarchar(20) collate database_default null";
					bool flag8 = this.dba.DBMSType == DBMSTypes.DM;
					if (flag8)
					{
						text3 = "ExcelServerId int AUTO_INCREMENT not null PRIMARY KEY,rcId nvarchar(20)";
					}
					else
					{
						bool flag9 = this.dba.DBMSType == DBMSTypes.MySQL;
						if (flag9)
						{
							text3 = "ExcelServerId int AUTO_INCREMENT not null PRIMARY KEY,rcId nvarchar(20) collate utf8_general_ci null";
						}
					}
					// When wfOption is positive the scratch table also gets wiId and piId columns,
					// and wftId is read as the workflow template id passed on to
					// InitWorkflowCases.
					int nodeAttr2 = Pubfunc.getNodeAttr(documentElement, "wfOption", 0);
					bool flag10 = nodeAttr2 > 0;
					int num = 0;
					bool flag11 = flag10;
					if (flag11)
					{
						bool flag12 = this.dba.DBMSType == DBMSTypes.DM;
						if (flag12)
						{
							text3 = text3 + ",wiId nvarchar(20) null,piId nvarchar(20) null";
						}
						else
						{
							bool flag13 = this.dba.DBMSType == DBMSTypes.MySQL;
							if (flag13)
							{
								text3 = text3 + ",wiId nvarchar(20) collate utf8_general_ci null,piId nvarchar(20) collate utf8_general_ci null";
							}
							else
							{
								text3 = text3 + ",wiId nvarchar(20) collate database_default null,piId nvarchar(20) collate database_default null";
							}
						}
						num = Pubfunc.getNodeAttr(documentElement, "wftId", 0);
					}
					string text4 = "";
					string text5 = "";
					string text6 = "";
					string text7 = SqlHelper.AddSquareBrackets(text, this.dba.DBMSType);
					ESRtField eSRtField = null;
					int j;
					// Builds three strings from the key fields: column definitions with a
					// collation for string and ntext types, a plain column list for the insert,
					// and the join "a.F=b.F" used to match main rows back to scratch rows. An
					// unknown field name raises an error.
					for (j = 0; j < array.Length; j++)
					{
						eSRtField = eSRtTable.Fields.Item(array[j]);
						bool flag14 = eSRtField == null;
						if (flag14)
						{
							this.ThrowError(string.Format("No field named {0} in table {1}", array[j], eSRtTable.Name));
						}
						text5 = "";
						bool flag15 = eSRtField.BaseType == CESEnum_BaseType.esBaseTypeString || eSRtField.BaseType == CESEnum_BaseType.esBaseTypeNText;
						if (flag15)
						{
							bool flag16 = this.dba.DBMSType == DBMSTypes.DM;
							if (flag16)
							{
								text5 = "";
							}
							else
							{
								bool flag17 = this.dba.DBMSType == DBMSTypes.MySQL;
								if (flag17)
								{
									text5 = "collate utf8_general_ci";
								}
								else
								{
									text5 = "collate database_default";
								}
							}
						}
						Pubfunc.f_appItemToList(string.Concat(new string[]
						{
							eSRtField.RealName,
							" ",
							eSRtField.InnerType,
							" ",
							text5
						}), ref text3, ",", false);
						Pubfunc.f_appItemToList(eSRtField.RealName, ref text4, ",", false);
						Pubfunc.f_appItemToList(string.Format("a.{0}=b.{0}", eSRtField.RealName), ref text6, " and ", false);
					}
					// fillerOption defaults to 1. In that case each row's filler user is taken
					// from the named fillerField column instead of the single "filler" attribute.
					bool flag18 = Pubfunc.getNodeAttr(documentElement, "fillerOption", 1) == 1;
					string text8 = "";
					bool flag19 = flag18;
					if (flag19)
					{
						string nodeAttr3 = Pubfunc.getNodeAttr(documentElement, "fillerField", "");
						eSRtField = eSRtTable.Fields.Item(nodeAttr3);
						bool flag20 = eSRtField == null;
						if (flag20)
						{
							this.ThrowError(string.Format("No field named {0} in table {1}", nodeAttr3, eSRtTable.Name));
						}
						text8 = eSRtField.RealName;
						// Looks for pending rows whose filler value matches no user name in
						// ES_v_User; any such row aborts the whole import.
						text2 = "select b.{1} from {0} b where not exists (select 1 from ES_v_User u where b.{1} = u.userName) and b.ExcelServerRcId is null";
						text2 = string.Format(text2, refName, text8);
						IESRecordset iESRecordset = this.m_oDba.ExecQuery(text2, cESParams, null);
						bool flag21 = !iESRecordset.eof;
						if (flag21)
						{
							string text9 = "";
							while (!iESRecordset.eof)
							{
								Pubfunc.f_appItemToList(iESRecordset.get_fieldsText(0, ""), ref text9, ",", false);
								iESRecordset.MoveNext();
							}
							// All pending main rows are deleted and committed before the error is
							// raised, so they are gone even though the method then fails.
							text2 = "delete from {0} where ExcelServerRcId is null";
							text2 = string.Format(text2, refName);
							this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
							this.CommitTrans(ref flag);
							string fid = ResourceExternal.LoadResString(53172, "主表此字段表示填报人姓名 @ 对应的用户不存在");
							this.ThrowError(ResourceExternal.ErrMsg(fid, new string[]
							{
								eSRtField.Name
							}));
						}
						// The filler column is added to the scratch table with the same collation
						// rules as the key columns, so that it can later be joined to
						// ES_v_User.userName.
						text5 = "";
						bool flag22 = eSRtField.BaseType == CESEnum_BaseType.esBaseTypeString || eSRtField.BaseType == CESEnum_BaseType.esBaseTypeNText;
						if (flag22)
						{
							bool flag23 = this.dba.DBMSType == DBMSTypes.DM;
							if (flag23)
							{
								text5 = "";
							}
							else
							{
								bool flag24 = this.dba.DBMSType == DBMSTypes.MySQL;
								if (flag24)
								{
									text5 = "collate utf8_general_ci";
								}
								else
								{
									text5 = "collate database_default";
								}
							}
						}
						Pubfunc.f_appItemToList(string.Concat(new string[]
						{
							text8,
							" ",
							eSRtField.InnerType,
							" ",
							text5
						}), ref text3, ",", false);
						Pubfunc.f_appItemToList(text8, ref text4, ",", false);
					}
					// Creates the scratch table and copies in the key (and filler) values of
					// pending rows. Only the first pageSize rows are copied when @bool is false:
					// "top" for every type except MySQL, which uses "limit".
					text2 = string.Format("create table {0}({1})", text7, text3);
					this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
					text2 = "insert into {0} ({1}) select {2}{1} from {3} where ExcelServerRcId is null {4}";
					text2 = string.Format(text2, new object[]
					{
						text7,
						text4,
						(@bool || this.m_oDba.DBMSType == DBMSTypes.MySQL) ? "" : (" top " + pageSize.ToString()),
						refName,
						(!@bool && this.m_oDba.DBMSType == DBMSTypes.MySQL) ? (" limit " + pageSize.ToString()) : ""
					});
					this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
					string text10 = "";
					string text11 = "";
					string text12 = "";
					int num2 = 0;
					int num3 = 0;
					int num4 = 0;
					int num5 = 0;
					int num6 = 0;
					// Reserves i consecutive rcIds, returning the start number in num7, the prefix
					// in text10 and the digit width in num2.
					int num7 = DBHelper.GetSysId_ns(this.m_oDba, CESEnum_SysId.SysIdRcId, i, ref text10, ref num2);
					// Each row's rcId is the prefix plus ExcelServerId+start-1, zero padded to the
					// width. For example, with prefix "R", width 6 and start 120, row 3 gets
					// "R000122". This relies on the fresh identity numbering rows 1..i.
					text2 = "update {0} set rcId='{1}'+replicate('0',{2}-len(ExcelServerId+{3}-1))+cast((ExcelServerId+{3}-1) as nvarchar)";
					bool flag25 = this.dba.DBMSType == DBMSTypes.DM;
					if (flag25)
					{
						text2 = "update {0} set rcId=fCONCAT('{1}',repeat('0',{2}-length(ExcelServerId+{3}-1)),cast((ExcelServerId+{3}-1) as nvarchar))";
					}
					else
					{
						bool flag26 = this.dba.DBMSType == DBMSTypes.MySQL;
						if (flag26)
						{
							text2 = "update {0} set rcId=CONCAT('{1}',repeat('0',{2}-length(ExcelServerId+{3}-1)),cast((ExcelServerId+{3}-1) as nvarchar))";
						}
					}
					text2 = string.Format(text2, text7, text10, num2, num7);
					// wiId and piId fragments are appended to the same update. Each append is
					// formatted straight away because its {0}..{3} placeholders would otherwise
					// clash with the ones already used.
					bool flag27 = nodeAttr2 > 0;
					if (flag27)
					{
						num5 = DBHelper.GetSysId_ns(this.m_oDba, CESEnum_SysId.SysIdWiId, i, ref text11, ref num3);
						num6 = DBHelper.GetSysId_ns(this.m_oDba, CESEnum_SysId.SysIdPiId, i, ref text12, ref num4);
						bool flag28 = this.dba.DBMSType == DBMSTypes.DM;
						if (flag28)
						{
							text2 += ",{0}=fCONCAT('{1}',repeat('0',{2}-length(ExcelServerId+{3}-1)),cast((ExcelServerId+{3}-1) as nvarchar))";
						}
						else
						{
							bool flag29 = this.dba.DBMSType == DBMSTypes.MySQL;
							if (flag29)
							{
								text2 += ",{0}=CONCAT('{1}',repeat('0',{2}-length(ExcelServerId+{3}-1)),cast((ExcelServerId+{3}-1) as nvarchar))";
							}
							else
							{
								text2 += ",{0}='{1}'+replicate('0',{2}-len(ExcelServerId+{3}-1))+cast((ExcelServerId+{3}-1) as nvarchar)";
							}
						}
						text2 = string.Format(text2, new object[]
						{
							"wiId",
							text11,
							num3,
							num5
						});
						bool flag30 = this.dba.DBMSType == DBMSTypes.DM;
						if (flag30)
						{
							text2 += ",{0}=fCONCAT('{1}',repeat('0',{2}-length(ExcelServerId+{3}-1)),cast((ExcelServerId+{3}-1) as nvarchar))";
						}
						else
						{
							bool flag31 = this.dba.DBMSType == DBMSTypes.MySQL;
							if (flag31)
							{
								text2 += ",{0}=CONCAT('{1}',repeat('0',{2}-length(ExcelServerId+{3}-1)),cast((ExcelServerId+{3}-1) as nvarchar))";
							}
							else
							{
								text2 += ",{0}='{1}'+replicate('0',{2}-len(ExcelServerId+{3}-1))+cast((ExcelServerId+{3}-1) as nvarchar)";
							}
						}
						text2 = string.Format(text2, new object[]
						{
							"piId",
							text12,
							num4,
							num6
						});
					}
					this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
					// Stamps the main rows that match scratch rows on the key join with their new
					// rcId and the template id. Only these rows leave the pending state.
					text2 = "update a set a.ExcelServerRcId=b.rcId,a.ExcelServerRtId='{0}' from {1} a,{2} b where a.ExcelServerRcId is null and " + text6;
					// Nonzero DBMS types use the "update table alias ... from" form, while the
					// zero type uses "update alias ... from table alias".
					bool flag32 = this.dba.DBMSType > 0;
					if (flag32)
					{
						text2 = "update {1} a set a.ExcelServerRcId=b.rcId,a.ExcelServerRtId='{0}' from {2} b where a.ExcelServerRcId is null and " + text6;
					}
					text2 = string.Format(text2, text26, refName, text7);
					this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
					cTmpRepo cTmpRepo = new cTmpRepo();
					cTmpRepo.Connect(this.m_oConnState, "", "");
					// Lock, delete-lock and hide flags on the new cases are 2 when the template
					// applies them by expression, and 0 otherwise.
					cTmp one = cTmpRepo.GetOne(attribute, CESEnum_KeyName.esById, false, false);
					int num8 = 0;
					int num9 = 0;
					bool ifLockByExp = one.IfLockByExp;
					if (ifLockByExp)
					{
						num8 = 2;
					}
					bool ifLockDeleteByExp = one.IfLockDeleteByExp;
					if (ifLockDeleteByExp)
					{
						num9 = 2;
					}
					int num10 = 0;
					bool ifHidByExp = one.IfHidByExp;
					if (ifHidByExp)
					{
						num10 = 2;
					}
					// With the filler option, each case gets the department and identity of the
					// ES_v_User row whose userName equals the row's filler column.
					bool flag33 = flag18;
					if (flag33)
					{
						text2 = string.Concat(new object[]
						{
							"insert into ES_RepCase(rcId,rtId,fillDept,fillDeptName,fillUser,fillUserName,fillDate,state,lstFiller,lstFillerName,lstFillDate,lockInServer,lockDeleteInServer,HidInServer) select b.rcId,'{0}',u.deptId,u.deptName,u.userId,u.userName,getdate(),1,u.userId,u.userName,getdate(),",
							num8,
							",",
							num9,
							",",
							num10,
							" from {1} b,ES_v_User u where u.userName=b.{2}"
						});
						text2 = string.Format(text2, text26, text7, text8);
						bool flag34 = this.m_oDba.DBMSType == DBMSTypes.DM || this.m_oDba.DBMSType == DBMSTypes.MySQL;
						if (flag34)
						{
							text2 = text2.Replace("getdate()", "now()");
						}
						this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
					}
					// Any case still missing from ES_RepCase (for example when fillerOption is 0)
					// is created with the single user named by the "filler" attribute. If that
					// name matches no user, no row is inserted.
					text2 = string.Concat(new object[]
					{
						"insert into ES_RepCase(rcId,rtId,fillDept,fillDeptName,fillUser,fillUserName,fillDate,state,lstFiller,lstFillerName,lstFillDate,lockInServer,lockDeleteInServer,HidInServer) select b.rcId,'{0}',u.deptId,u.deptName,u.userId,u.userName,getdate(),1,u.userId,u.userName,getdate(),",
						num8,
						",",
						num9,
						",",
						num10,
						" from {1} b,ES_v_User u where u.userName='{2}' and not exists(select 1 from ES_RepCase a where a.rcId=b.rcId)"
					});
					// getdate() is swapped for now() on DM and MySQL; the same swap is repeated
					// for each later insert.
					text2 = string.Format(text2, text26, text7, Pubfunc.getNodeAttr(documentElement, "filler", "").Replace("'", "''"));
					bool flag35 = this.m_oDba.DBMSType == DBMSTypes.DM || this.m_oDba.DBMSType == DBMSTypes.MySQL;
					if (flag35)
					{
						text2 = text2.Replace("getdate()", "now()");
					}
					this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
					XmlElement xmlElement = null;
					ESRtTable eSRtTable2 = null;
					string nodeAttr4 = "";
					string text13 = "";
					XmlElement xmlElement2 = null;
					string text14 = "";
					string text15 = "";
					string text16 = "";
					string text17 = "";
					string text18 = "";
					string text19 = "";
					string text22 = "";
					string text23 = "";
					string text24 = "";
					string text25 = "";
					int k = 0;
					// Each child element of the root names a detail table. Its rows receive the
					// rcId of the main row they match through the "jion" mappings.
					while (k < documentElement.ChildNodes.Count)
					{
						xmlElement = (XmlElement)documentElement.ChildNodes.Item(k);
						eSRtTable2 = rtts.Item(Pubfunc.getNodeAttr(xmlElement, "name", ""));
						bool flag36 = eSRtTable2 == null;
						if (flag36)
						{
							this.ThrowError("Can not find table defination: " + xmlElement.OuterXml);
						}
						text6 = "";
						int l = 0;
						// For each key field the matching "jion" element gives the detail-table
						// field ("fk"), which builds the join "a.detail=b.scratch". A missing
						// mapping raises an error.
						while (l < array.Length)
						{
							text13 = array[l];
							xmlElement2 = (XmlElement)xmlElement.SelectSingleNode(string.Format("jion[@pk='{0}']", text13));
							bool flag37 = xmlElement2 == null;
							if (flag37)
							{
								this.ThrowError(string.Format("Can not find the FK of '{0}' in table '{1}':" + xmlElement.OuterXml, text13, eSRtTable2.Name));
							}
							nodeAttr4 = xmlElement2.GetAttribute("fk");
							Pubfunc.f_appItemToList(string.Format("a.{0}=b.{1}", eSRtTable2.Fields.Item(nodeAttr4).RealName, eSRtTable.Fields.Item(text13).RealName), ref text6, " and ", false);
							l++;
						}
						// Per-table row-header (_rn) and column-header (_cn) scratch tables follow
						// the same naming rule as the main scratch table.
						bool flag38 = this.dba.DBMSType > 0;
						if (flag38)
						{
							text14 = string.Format("T{0}_rn", eSRtTable2.Id) + Pubfunc.RandomNumber(6);
							text15 = string.Format("T{0}_cn", eSRtTable2.Id) + Pubfunc.RandomNumber(6);
							list.Add(text14);
							list.Add(text15);
						}
						else
						{
							text14 = "#" + string.Format("T{0}_rn", eSRtTable2.Id);
							text15 = "#" + string.Format("T{0}_cn", eSRtTable2.Id);
						}
						// Cross tables need row and column positions: fields with HeadMark 1 form
						// the row header and fields with HeadMark 2 form the column header.
						bool flag39 = eSRtTable2.Style == CESEnum_TabStyle.cross;
						if (flag39)
						{
							text16 = "";
							text17 = "";
							text18 = "";
							text19 = "";
							text22 = "";
							text23 = "";
							text24 = "";
							text25 = "";
							// For each header kind this builds a column definition list, a plain
							// column list, an "a."-qualified select list and a "b.F=a.F" join used
							// to map detail rows to positions.
							foreach (ESRtField eSRtField2 in eSRtTable2.Fields)
							{
								bool flag40 = eSRtField2.HeadMark == 1;
								if (flag40)
								{
									Pubfunc.f_appItemToList(eSRtField2.RealName + " " + eSRtField2.InnerType, ref text16, ",", false);
									Pubfunc.f_appItemToList(eSRtField2.RealName, ref text17, ",", false);
									Pubfunc.f_appItemToList(string.Format("a.{0}", eSRtField2.RealName), ref text18, ",", false);
									Pubfunc.f_appItemToList(string.Format("b.{0}=a.{0}", eSRtField2.RealName), ref text19, " and ", false);
								}
								bool flag41 = eSRtField2.HeadMark == 2;
								if (flag41)
								{
									Pubfunc.f_appItemToList(eSRtField2.RealName + " " + eSRtField2.InnerType, ref text22, ",", false);
									Pubfunc.f_appItemToList(eSRtField2.RealName, ref text23, ",", false);
									Pubfunc.f_appItemToList(string.Format("a.{0}", eSRtField2.RealName), ref text24, ",", false);
									Pubfunc.f_appItemToList(string.Format("b.{0}=a.{0}", eSRtField2.RealName), ref text25, " and ", false);
								}
							}
							// Both header tables share a layout: identity, rcId, and
							// ExcelServerStep to hold the per-case offset, followed by the header
							// columns.
							text2 = "create table {0}(ExcelServerId int identity(1,1) not null,rcId nvarchar(20) collate database_default not null,ExcelServerStep int default 0 not null,{1})";
							bool flag42 = this.dba.DBMSType == DBMSTypes.DM;
							if (flag42)
							{
								text2 = "create table {0}(ExcelServerId int AUTO_INCREMENT not null PRIMARY KEY,rcId nvarchar(20) not null,ExcelServerStep int default 0 not null,{1})";
							}
							else
							{
								bool flag43 = this.dba.DBMSType == DBMSTypes.MySQL;
								if (flag43)
								{
									text2 = "create table {0}(ExcelServerId int AUTO_INCREMENT not null PRIMARY KEY,rcId nvarchar(20) collate utf8_general_ci not null,ExcelServerStep int default 0 not null,{1})";
								}
							}
							text2 = string.Format(text2, text14, text16);
							this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
							text2 = "create table {0}(ExcelServerId int identity(1,1) not null,rcId nvarchar(20) collate database_default not null,ExcelServerStep int default 0 not null,{1})";
							bool flag44 = this.dba.DBMSType == DBMSTypes.DM;
							if (flag44)
							{
								text2 = "create table {0}(ExcelServerId int AUTO_INCREMENT not null PRIMARY KEY,rcId nvarchar(20) not null,ExcelServerStep int default 0 not null,{1})";
							}
							else
							{
								bool flag45 = this.dba.DBMSType == DBMSTypes.MySQL;
								if (flag45)
								{
									text2 = "create table {0}(ExcelServerId int AUTO_INCREMENT not null PRIMARY KEY,rcId nvarchar(20) collate utf8_general_ci not null,ExcelServerStep int default 0 not null,{1})";
								}
							}
							text2 = string.Format(text2, text15, text22);
							this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
							// Inserts each distinct header combination once per case. Identity
							// values then number combinations in insert order.
							text2 = "insert into {0}(rcId,{1}) select distinct b.rcId,{2} from {3} a,{4} b where {5} and a.ExcelServerRcId is null";
							text2 = string.Format(text2, new object[]
							{
								text14,
								text17,
								text18,
								eSRtTable2.RefName,
								text7,
								text6
							});
							this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
							text2 = "insert into {0}(rcId,{1}) select distinct b.rcId,{2} from {3} a,{4} b where {5} and a.ExcelServerRcId is null";
							text2 = string.Format(text2, new object[]
							{
								text15,
								text23,
								text24,
								eSRtTable2.RefName,
								text7,
								text6
							});
							this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
							// ExcelServerStep becomes the lowest identity of the case minus 1, so
							// ExcelServerId-ExcelServerStep is the 1-based position within the
							// case. For example, identities 4, 5 and 6 of one case get step 3 and
							// positions 1, 2 and 3.
							bool flag46 = this.dba.DBMSType > 0;
							if (flag46)
							{
								text2 = "update {0} a set a.ExcelServerStep=(select min(b.ExcelServerId-1) from {0} b where b.rcId=a.rcId)";
							}
							else
							{
								text2 = "update a set a.ExcelServerStep=(select min(b.ExcelServerId-1) from {0} b where b.rcId=a.rcId) from {0} a";
							}
							text2 = string.Format(text2, text14);
							this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
							bool flag47 = this.dba.DBMSType > 0;
							if (flag47)
							{
								text2 = "update {0} a set a.ExcelServerStep=(select min(b.ExcelServerId-1) from {0} b where b.rcId=a.rcId)";
							}
							else
							{
								text2 = "update a set a.ExcelServerStep=(select min(b.ExcelServerId-1) from {0} b where b.rcId=a.rcId) from {0} a";
							}
							text2 = string.Format(text2, text15);
							this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
						}
						// Tags matching detail rows with the rcId and template id. This must run
						// before the cross-table update, which joins on ExcelServerRcId.
						bool flag48 = this.dba.DBMSType > 0;
						if (flag48)
						{
							text2 = "update {1} a set a.ExcelServerRcId=b.rcId,a.ExcelServerRtId='{0}' from {2} b where {3} and a.ExcelServerRcId is null";
						}
						else
						{
							text2 = "update a set a.ExcelServerRcId=b.rcId,a.ExcelServerRtId='{0}' from {1} a,{2} b where {3} and a.ExcelServerRcId is null";
						}
						text2 = string.Format(text2, new object[]
						{
							text26,
							eSRtTable2.RefName,
							text7,
							text6
						});
						this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
						// Writes each cross-table row's row and column number by matching its
						// header values to the position tables within the same case.
						bool flag49 = eSRtTable2.Style == CESEnum_TabStyle.cross;
						if (flag49)
						{
							bool flag50 = this.dba.DBMSType > 0;
							if (flag50)
							{
								text2 = "update {0} a set a.ExcelServerRn=b.ExcelServerId-b.ExcelServerStep from {1} b where a.ExcelServerRcId=b.rcId and {2}";
							}
							else
							{
								text2 = "update a set a.ExcelServerRn=b.ExcelServerId-b.ExcelServerStep from {0} a,{1} b where a.ExcelServerRcId=b.rcId and {2}";
							}
							text2 = string.Format(text2, eSRtTable2.RefName, text14, text19);
							this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
							bool flag51 = this.dba.DBMSType > 0;
							if (flag51)
							{
								text2 = "update {0} a set a.ExcelServerCn=b.ExcelServerId-b.ExcelServerStep from {1} b where a.ExcelServerRcId=b.rcId and {2}";
							}
							else
							{
								text2 = "update a set a.ExcelServerCn=b.ExcelServerId-b.ExcelServerStep from {0} a,{1} b where a.ExcelServerRcId=b.rcId and {2}";
							}
							text2 = string.Format(text2, eSRtTable2.RefName, text15, text25);
							this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
						}
						// Only when every pending row was taken are unmatched detail rows deleted;
						// in a partial page they may still belong to main rows not yet processed.
						bool flag52 = @bool;
						if (flag52)
						{
							text2 = "delete from {0} where ExcelServerRcId is null";
							text2 = string.Format(text2, eSRtTable2.RefName);
							this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
						}
						k++;
					}
					// Creates a checked-out work item for each new case, owned by the case's fill
					// user and tied to this session. A process record is created for each one from
					// ES_Workflow rows with this rtId, and a to-do entry goes to the creator.
					bool flag53 = nodeAttr2 > 0;
					if (flag53)
					{
						text2 = "insert into ES_WorkItem(wiId,rcId,tId,piId,wiType,state,creBy,creByName,creDate,CheckOutBy,CheckOutByName,CheckOutBySesId,state1,isFirst) select a.wiId,a.rcId,{0},a.piId,0,-1,b.fillUser,b.fillUserName,getDate(),b.fillUser,b.fillUserName,'{1}',0,2 from {2} a,ES_RepCase b where a.rcId=b.rcId";
						text2 = string.Format(text2, Pubfunc.getNodeAttr(documentElement, "wftId", 0), this.m_oConnState.loginInfo.sesId, text7);
						bool flag54 = this.m_oDba.DBMSType == DBMSTypes.DM || this.m_oDba.DBMSType == DBMSTypes.MySQL;
						if (flag54)
						{
							text2 = text2.Replace("getDate()", "now()");
						}
						this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
						text2 = "insert into ES_WfCase(piId,pId,initUser) select wi.piId,p.pId,wi.creBy from ES_WorkItem wi,ES_Workflow p,{0} c where wi.wiId=c.wiId and p.rtId='{1}'";
						text2 = string.Format(text2, text7, text26);
						this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
						text2 = "insert into ES_Witodo(wiId,userId) select wi.wiId,wi.creBy from ES_WorkItem wi,{0} b where wi.wiId=b.wiId";
						text2 = string.Format(text2, text7);
						this.m_oDba.ExecSql(ref text2, cESParams, null, false, null);
					}
					// When the commit fails, false is returned without building cases. The catch
					// block is not reached, so no error text is set here.
					bool flag55 = !this.CommitTrans(ref flag);
					if (flag55)
					{
						result = false;
					}
					else
					{
						string text20 = "";
						string text21 = "";
						// Rebuilds the reserved id lists as text, using the same prefix, width and
						// start as the SQL. For example, prefix "R", width 6, start 120 and i=2
						// give "R000120,R000121".
						for (int m = 0; m < i; m++)
						{
							bool flag56 = m > 0;
							if (flag56)
							{
								text21 += ",";
								text20 += ",";
							}
							text21 = text21 + text10 + string.Format("{0:D" + num2 + "}", num7 + m);
							text20 = text20 + text11 + string.Format("{0:D" + num3 + "}", num5 + m);
						}
						cRcOperators cRcOperators = new cRcOperators();
						bool flag57 = flag18;
						if (flag57)
						{
							// Loads fill users for the reserved range. This relies on all rcIds
							// sharing prefix and width, so the string range matches the numeric
							// one.
							text2 = "select rcId,fillUser,fillUserName,fillDept,fillDeptName from ES_RepCase where rcId between '{0}' and '{1}'";
							char[] separator = new char[]
							{
								','
							};
							string[] array2 = text21.Split(separator);
							text2 = string.Format(text2, array2[0], array2[array2.Length - 1]);
							a_rs = this.m_oDba.ExecQuery(text2, cESParams, null);
							while (!a_rs.eof)
							{
								CESType_RcOperator cESType_RcOperator = new CESType_RcOperator();
								cESType_RcOperator.RcId = a_rs.get_fieldsText("rcId", "");
								cESType_RcOperator.opUser.UserId = a_rs.get_fieldsInt("fillUser", 0);
								cESType_RcOperator.opUser.UserName = a_rs.get_fieldsText("fillUserName", "");
								cESType_RcOperator.opUser.DeptId = a_rs.get_fieldsInt("fillDept", 0);
								cESType_RcOperator.opUser.DeptName = a_rs.get_fieldsText("fillDeptName", "");
								cRcOperators.Add(cESType_RcOperator);
								a_rs.MoveNext();
							}
						}
						// The repositories join this object's transaction, so their work is
						// committed together with the BeginTrans that follows.
						this.InitLockAndHiddenInf(attribute, this.st.loginInfo.userId, num, false);
						this.joinedTmpRepo = new cTmpRepo();
						this.joinedTmpRepo.JoinTrans(this);
						this.localTmp = this.joinedTmpRepo.GetOne_Local(eSRtTable.RtId, this.m_sLocalDbKey);
						this.joinedCaseRepo = new cRepCaseRepo();
						this.joinedCaseRepo.JoinTrans(this);
						// Workflow path: cases are saved with their work item ids in a new
						// transaction. wfOption 1 makes InitWorkflowCases skip workflow rights
						// checks.
						bool flag58 = flag10;
						if (flag58)
						{
							this.BeginTrans(ref flag);
							bool flag59 = !string.IsNullOrEmpty(text21);
							if (flag59)
							{
								string empty = string.Empty;
								try
								{
									// empty receives the rcId being processed, so the handler can
									// report which case failed.
									this.InitWorkflowCases(attribute, text21, num, nodeAttr2 == 1, cRcOperators, ref text20, ref ruleNewCaseRcIds, ref empty);
								}
								catch (Exception ex)
								{
									// Appends the failing case's key values to the message as
									// "[name:value,...]". It reads them from the main table by
									// ExcelServerRcId and uses the pk names as column aliases.
									List<string> list2 = new List<string>();
									for (int m = 0; m < array.Length; m++)
									{
										ESRtField eSRtField3 = eSRtTable.Fields.Item(array[m]);
										bool flag60 = eSRtField3 == null;
										if (!flag60)
										{
											list2.Add(eSRtField3.RealName + " as " + array[m]);
										}
									}
									bool flag61 = list2.Count > 0;
									if (flag61)
									{
										text2 = "select {2} from {0} where ExcelServerRcId='{1}'";
										text2 = string.Format(text2, eSRtTable.RealName, empty, string.Join(",", list2));
										IESRecordset iESRecordset2 = this.m_oDba.ExecQuery(text2, null, null);
										bool flag62 = !iESRecordset2.eof;
										if (flag62)
										{
											list2.Clear();
											for (int m = 0; m < iESRecordset2.fieldCount; m++)
											{
												list2.Add(iESRecordset2.get_fieldName(m) + ":" + iESRecordset2.get_fields(m, Type.Missing));
											}
											throw new Exception(ex.Message + "[" + string.Join(",", list2) + "]");
										}
									}
									throw ex;
								}
							}
							bool flag63 = this.CommitTrans(ref flag);
							// Message notification and the queued notice run after the commit,
							// whatever the commit returned.
							if (this.msgOp != CESEnum_IMesop.esopNone)
							{
								cIMA.SendMsgNotify(this.st, this.msgOp);
							}
							bool flag64 = this.CanSendToFw();
							if (flag64)
							{
								this.QueueFwNotice(text20, "");
							}
							result = flag63;
							return result;
						}
						// Non-workflow path: the new cases are saved together through
						// SaveUnionCases, and rcIds is extended only when the commit succeeds.
						this.BeginTrans(ref flag);
						this.SaveUnionCases(attribute, text21, cRcOperators, ref ruleNewCaseRcIds);
						bool flag65 = this.CommitTrans(ref flag);
						if (flag65)
						{
							Pubfunc.f_appItemToList(text21, ref rcIds, ",", false);
						}
						result = flag65;
						return result;
					}
				}
			}
			catch (Exception ex)
			{
				// Any error, including those raised by ThrowError, ends here. The message is
				// recorded and the transaction rolled back.
				this.SetErr("Error in cESM.InitData: " + ex.Message, CESEnum_ErrType.Customed, "");
				this.RollbackTrans(ref flag);
				result = false;
			}
			finally
			{
				// For nonzero DBMS types the random-named scratch tables are dropped and
				// committed; failures while dropping are ignored.
				this.EndTrans(flag);
				try
				{
					bool flag66 = this.dba.DBMSType > 0;
					if (flag66)
					{
						foreach (string tableName in list)
						{
							DBHelper.DropTable(this.dba, tableName);
						}
						this.dba.CommitTrans();
					}
				}
				catch
				{
				}
			}
			return result;
		}

		/// <summary>
		/// Loads, presets and saves each new case in turn as a workflow case. rcIds and wiIds are
		/// paired by position, so wiIds must hold at least as many entries as rcIds. New work item
		/// ids and re-saved case ids are appended to the ref lists, and the local case tables are
		/// cleared at the end.
		/// </summary>
		private void InitWorkflowCases(string rtId, string rcIds, int wfRightsParam, bool skipCheckWorkFlowRights, cRcOperators rcOperators, ref string wiIds, ref string ruleNewCaseRcIds, ref string currentRcId)
		{
			cTmpRepo cTmpRepo = new cTmpRepo();
			cTmpRepo.Connect(this.m_oConnState, "", "");
			cTmpRepo.PrepareLocalTemplate(this.localDB, rtId);
			this.ResetCaseState();
			this.EnsureRuleAgent();
			this.localDB.ClearCaseTables();
			this.lockAndHiddenInf.RtId = rtId;
			this.SaveLockAndHiddenInf();
			this.curRtTables = this.GetRtTables(rtId);
			// The split is taken before the loop appends new ids to wiIds, so only the original
			// ids are paired with cases.
			string[] array = wiIds.Split(new char[]
			{
				','
			});
			string[] array2 = rcIds.Split(new char[]
			{
				','
			});
			string text = "";
			string oprc = "";
			string text2 = "";
			int turnoverOpUid = 0;
			cSaveResult saveResult = new cSaveResult();
			for (int i = 0; i < array2.Length; i++)
			{
				text = array2[i];
				oprc = array[i];
				text2 = oprc;
				currentRcId = text;
				// A case is run as its recorded fill user when rcOperators has it, and as the
				// current operator otherwise.
				bool flag2 = rcOperators.Count > 0 && rcOperators.ContainsKey(text);
				if (flag2)
				{
					turnoverOpUid = rcOperators.Item(text).opUser.UserId;
				}
				else
				{
					turnoverOpUid = this.curOperator.UserId;
				}
				this.LoadCaseAndPreset(text2, rtId, text, oprc, turnoverOpUid, "", null);
				// skipCheckWorkFlowRights is passed in two argument positions of SaveCase.
				this.SaveCase(text2, rtId, text, ref saveResult, skipCheckWorkFlowRights, oprc, wfRightsParam, "", skipCheckWorkFlowRights, turnoverOpUid, "", false, false, false, false, false, "", "", Enum_AutoCommitType.None);
				Pubfunc.f_appItemToList(saveResult.newNormalWiIds, ref wiIds, ",", false);
				Pubfunc.f_appItemToList(saveResult.ReSaveRcIds, ref ruleNewCaseRcIds, ",", false);
			}
			this.PackDeletedRules(this.rulesCache);
			// Work items are committed through CommitDataWriterWorkItems only when rights are
			// checked; a failure raises the stored error, which the caller's handler then extends.
			bool flag3 = !skipCheckWorkFlowRights && !this.CommitDataWriterWorkItems(ref wiIds, false, false, null);
			if (flag3)
			{
				this.ThrowError(this.ErrInfo);
			}
			BOTable bOTable = null;
			// Empties every local table of the template once all cases have been saved.
			foreach (ESRtTable current in this.curRtTables)
			{
				bOTable = current.GetBOTable();
				bOTable.Connect(this.localDba);
				bOTable.Delete(true, 0, -1);
			}
		}
	}

