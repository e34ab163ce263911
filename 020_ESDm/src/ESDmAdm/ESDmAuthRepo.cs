/*
 * Loads and saves folder authorization records and repository manager lists through a table-mapped
 * repository whose main table and three sub tables are declared in Init_. Each read or save first
 * clears errors, values and filters, so no state carries over between calls. Both save methods run
 * inside a transaction opened with BeginTrans and closed in finally by EndTrans. A save replaces a
 * folder's or repository's rows as a whole: a filtered delete, then rows staged by index through
 * the SaveToMemory helpers and written with one Add2DB. Reads parse rows back into ESDmAuth
 * objects and add department names through the department repository, while a user's effective
 * rights are read directly from a database view.
 */
using System;
using System.Collections.Generic;
using ESBasic;
using ESBasic.Security;
using ESSecurity;
using ESDevComm;
using ESDmAdm;
using System.Reflection;
using System.Windows.Forms;
using ESDevRes;
using ESConfig;
using System.Linq;
using System.Security.Cryptography;
using CLDBCommon;
using ESNas.NasSystemData;

namespace ESDmAdm
{
    /// <summary>
    /// 权限仓储
    /// </summary>
		class ESDmAuthRepo : BOSet
		{
			/// <summary>
			/// Department repository that GetList_ uses to turn the ids in DeptIds into names.
			/// </summary>
			private ESDeptRepo depts = new ESDeptRepo();

			/// <summary>
			/// Joins the given operator's transaction, then connects the department repository
			/// using this repository's st object.
			/// </summary>
			internal new void JoinTrans(BaseDBOperator dba)
			{
				base.JoinTrans(dba);

				depts.Connect(this.st, "", "");
			}

		/// <summary>
		/// Declares the table layout in the constructor, before any method touches MainTable or
		/// SubTable.
		/// </summary>
		internal ESDmAuthRepo()
		{
			this.Init_();
		}

		protected override void Init_()
		{
			// Main table ES_DMAUTH is read through ES_V_DMAUTH. The field names declared here are
			// the ones SaveToMemory_ writes and ParseRow2Entity_ reads, and the flag columns are
			// declared as ints.
			this.SetMainTable("ES_DMAUTH", "ES_V_DMAUTH", "", "", "", "");
			this.AddFldInMain("AUTH_ID", ESDataTypes.ESInt, "", "", 0, true, CESEnum_SysId.ES_NONE, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("FOLDER_ID", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("USER_OR_ROLE", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("USER_ID", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("ROLE_ID", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("DEPT_SCOPE", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", "", 0, false, true, "", false, false, false);
			// DEPT_IDS holds up to 500 characters of department ids, which GetList_ splits on
			// commas.
			this.AddFldInMain("DEPT_IDS", ESDataTypes.ESText, "", "", 500, false, CESEnum_SysId.ES_NONE, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("R", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("C", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("U", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("D", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("SaveAs", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("OnlineR", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("ROLE_NAME", ESDataTypes.ESText, "", "", 0, false, CESEnum_SysId.ES_NONE, true, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("USER_NAME", ESDataTypes.ESText, "", "", 0, false, CESEnum_SysId.ES_NONE, true, "", "", 0, false, true, "", false, false, false);
			// Alternate key on folder, grantee type, user, role and department scope; DEPT_IDS is
			// not part of it.
			this.MainTable.AddAk("FOLDER_ID,USER_OR_ROLE,USER_ID,ROLE_ID,DEPT_SCOPE");

			//2012仓库管理员表
			this.AddSubTable("ES_DMMANAGE", "ES_V_DMMANAGE", "", "", false, Enum_SaveAction.None, Enum_RelaType.OneToMany, "", "");
			// ES_DMMANAGE rows pair a repository id with a user id; Save2012DMManage and
			// Load2012DMManage work only on this sub table.
			this.AddFldInSub("ES_DMMANAGE", "REPOSITORY_ID", ESDataTypes.ESInt, "", "", 0, true, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_DMMANAGE", "USER_ID", ESDataTypes.ESInt, "", "", 0, true, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_DMMANAGE", "USER_NAME", ESDataTypes.ESText, "", "", 0, false, CESEnum_SysId.ES_NONE, true, "", true, "", false, false, false, false);
			

			// Sub table with the same columns as the main table, which GetList queries by folder
			// id.
			this.AddSubTable("ES_V_DMMANAGE_FOLDER_RW", "", "", "", false, Enum_SaveAction.None, Enum_RelaType.OneToMany, "", "");
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "AUTH_ID", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "FOLDER_ID", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "USER_OR_ROLE", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "USER_ID", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "ROLE_ID", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "DEPT_SCOPE", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "DEPT_IDS", ESDataTypes.ESText, "", "", 500, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "R", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "C", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "U", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "D", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "SaveAs", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "OnlineR", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "ROLE_NAME", ESDataTypes.ESText, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "USER_NAME", ESDataTypes.ESText, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);

			//继承权限
			this.AddSubTable("ES_V_DMAUTH_ALL", "", "", "", false, Enum_SaveAction.None, Enum_RelaType.OneToMany, "", "");
			this.AddFldInSub("ES_V_DMAUTH_ALL", "AUTH_ID", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "FOLDER_ID", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "USER_OR_ROLE", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "USER_ID", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "ROLE_ID", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "DEPT_SCOPE", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "DEPT_IDS", ESDataTypes.ESText, "", "", 500, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "R", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "C", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "U", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "D", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "SaveAs", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "OnlineR", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "ROLE_NAME", ESDataTypes.ESText, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
			this.AddFldInSub("ES_V_DMAUTH_ALL", "USER_NAME", ESDataTypes.ESText, "", "", 0, false, CESEnum_SysId.ES_NONE, false, "", true, "", false, false, false, false);
		}


		/// <summary>
		/// 将权限对象存储到内存中来
		/// </summary>
		/// <param name="item"></param>
		/// <param name="tabIndex"></param>
		private void SaveToMemory_(ESDmAuth item,int tabIndex = 0)
		{
			// Writes one record into row tabIndex of the main table. ROLE_NAME, USER_NAME and
			// DeptNames are not written, and the bool flags go straight into the int columns.
			this.MainTable.SetFldValue("AUTH_ID", item.AuthId, tabIndex);
			this.MainTable.SetFldValue("FOLDER_ID", item.FolderId, tabIndex);
			this.MainTable.SetFldValue("USER_OR_ROLE", item.UserOrRole, tabIndex);
			this.MainTable.SetFldValue("USER_ID", item.UserId, tabIndex);
			this.MainTable.SetFldValue("ROLE_ID", item.RoleId, tabIndex);
			this.MainTable.SetFldValue("DEPT_SCOPE", item.DeptScope, tabIndex);
			this.MainTable.SetFldValue("DEPT_IDS", item.DeptIds, tabIndex);
			this.MainTable.SetFldValue("R", item.R, tabIndex);
			this.MainTable.SetFldValue("C", item.C, tabIndex);
			this.MainTable.SetFldValue("U", item.U, tabIndex);
			this.MainTable.SetFldValue("D", item.D, tabIndex);
			this.MainTable.SetFldValue("SaveAs", item.SaveAs, tabIndex);
			this.MainTable.SetFldValue("OnlineR", item.OnlineR, tabIndex);
		}


		/// <summary>
		/// Stages one manager row at index tabIndex in ES_DMMANAGE; Save2012DMManage calls it with
		/// increasing indexes before a single Add2DB.
		/// </summary>
		private void SaveToMemoryForDMManage(int repositoryId, int userId, int tabIndex = 0)
		{
			BOTable manageTable = this.SubTable("ES_DMMANAGE");
			manageTable.SetFldValue("REPOSITORY_ID", repositoryId,tabIndex);
			manageTable.SetFldValue("USER_ID", userId, tabIndex);
		}


		/// <summary>
		/// 将数据库记录中当前行转换为权限对象
		/// </summary>
		/// <returns></returns>
		private ESDmAuth ParseRow2Entity_(BOTable tabObj,int tabIndex = 0)
		{
			// Works on the main table or any sub table, since all of them share these field names.
			// A flag column becomes true only when it holds exactly 1, so 0, 2 or -1 all read as
			// false. DeptNames is left for GetList_ to fill.
			ESDmAuth item = new ESDmAuth();
			item.ExistsInDB = true;
			item.AuthId = tabObj.GetFldValue<int>("AUTH_ID", tabIndex);
			item.FolderId = tabObj.GetFldValue<int>("FOLDER_ID", tabIndex);
			item.UserOrRole = tabObj.GetFldValue<int>("USER_OR_ROLE", tabIndex);
			item.UserId = tabObj.GetFldValue<int>("USER_ID", tabIndex);
			item.RoleId = tabObj.GetFldValue<int>("ROLE_ID", tabIndex);
			item.DeptScope = tabObj.GetFldValue<int>("DEPT_SCOPE", tabIndex);
			item.DeptIds = tabObj.GetFldValue<string>("DEPT_IDS", tabIndex);
			item.R = tabObj.GetFldValue<int>("R", tabIndex) == 1;
			item.C =  tabObj.GetFldValue<int>("C", tabIndex) == 1;
			item.U =  tabObj.GetFldValue<int>("U", tabIndex) == 1;
			item.D = tabObj.GetFldValue<int>("D", tabIndex) == 1;
			item.SaveAs = tabObj.GetFldValue<int>("SaveAs", tabIndex) == 1;
			item.OnlineR = tabObj.GetFldValue<int>("OnlineR", tabIndex) == 1;
			item.RoleName = tabObj.GetFldValue<string>("ROLE_NAME", tabIndex);
			item.UserName = tabObj.GetFldValue<string>("USER_NAME", tabIndex);
			return item;
		}

		
		/// <summary>
		/// 保存2012仓库管理员
		/// </summary>
		/// <param name="userIds"></param>
		/// <returns></returns>
		internal bool Save2012DMManage(int repositoryId, string userIds)
		{
			// tt is passed by reference through BeginTrans, CommitTrans and RollbackTrans and
			// finally to EndTrans, so all four see the same transaction state.
			bool tt = false;
			try
			{
				this.ClearErr();
				this.ClearValuesAndFilter();

				// A null or empty list is rejected with message R1000 before any transaction
				// starts, so the existing managers are not deleted.
				if (string.IsNullOrEmpty(userIds))
				{
					this.SetErr(MsgRes.GetMsg("R1000", ""));
					return false;
				}

				this.BeginTrans(ref tt);

				BOTable manageTable = this.SubTable("ES_DMMANAGE");
				//将仓库的管理员清空
				manageTable.SetFilter("REPOSITORY_ID", repositoryId);
				// Deletes every current manager of the repository first, so the save replaces the
				// list rather than adding to it.
				if (!manageTable.Delete(true, 0, -1))
				{
					this.SetErr(manageTable.ErrInfo);
					this.RollbackTrans(ref tt);
					return false;
				}

				// Clears the delete filter and values before the new rows are staged.
				manageTable.ClearValuesAndFilter();

				//添加仓库的管理员
				string[] items = userIds.Split(',');
				for (int i = 0; i < items.Length; i++)
				{
					// Each comma-separated entry must parse as an int. "3,7" stages two rows at
					// indexes 0 and 1, while an entry such as "x", or the empty one in "3,,7",
					// makes int.Parse throw, and the catch then rolls the transaction back.
					this.SaveToMemoryForDMManage(repositoryId, int.Parse(items[i]), i);
				}
				if(!manageTable.Add2DB(-1, "", false, -1, false, true))
				{
					this.SetErr(manageTable.ErrInfo);
					this.RollbackTrans(ref tt);
					return false;
				}
				
				// The commit result is returned as the result of the call.
				return this.CommitTrans(ref tt);
			}
			catch (Exception ee)
			{
				this.SetErr(ee);
				this.RollbackTrans(ref tt);
				return false;
			}
			finally
			{
				this.EndTrans(tt);
			}
		}

		/// <summary>
		/// Appends the user id and user name of each manager row to the two ref strings through
		/// f_appItemToList. The strings are not cleared first, and when there are no rows the
		/// method returns true with both left unchanged.
		/// </summary>
		internal bool Load2012DMManage(int repositoryId, ref string userIds, ref string userNames)
		{
			try
			{
				this.ClearErr();
				this.ClearValuesAndFilter();

				BOTable manageTable = this.SubTable("ES_DMMANAGE");
				manageTable.SetFilter("REPOSITORY_ID", repositoryId);
				IESRecordset ds = manageTable.GetRs(true, "", "", 0, false);
				using (ds)
				{
					if (ds.eof)
					{
						return true;
					}

					while (!ds.eof)
					{
						Pubfunc.f_appItemToList(ds.get_fields("USER_ID", System.Reflection.Missing.Value).ToString(), ref userIds);
						Pubfunc.f_appItemToList(ds.get_fields("USER_NAME", System.Reflection.Missing.Value).ToString(), ref userNames);

						ds.MoveNext();
					}
				}
				return true;
			}
			catch (Exception ee)
			{
				this.SetErr(ee);
				return false;
			}
		}


		/// <summary>
		/// 取出指定文件夹的权限记录
		/// </summary>
		/// <param name="folderId"></param>
		/// <returns></returns>
		internal ESDmAuths GetList(int folderId)
		{
			try
			{
				this.ClearErr();
				this.ClearValuesAndFilter();

				// Reads the folder's records from the ES_V_DMMANAGE_FOLDER_RW sub table. A null
				// return signals failure, with the error already stored by SetErr.
				return this.GetList_(folderId, "ES_V_DMMANAGE_FOLDER_RW");
			}
			catch (Exception ee)
			{
				this.SetErr(ee);
				return null;
			}
		}

		/// <summary>
		/// 取出指定文件夹的权限记录
		/// </summary>
		/// <param name="folderId"></param>
		/// <returns></returns>
		internal bool GetAuths(int folderId,bool type_InheritanceFromAllParent, ref ESDmAuths auths)
		{
			try
			{
				this.ClearErr();
				this.ClearValuesAndFilter();

				// Only the name ES_V_DMAUTH makes GetList_ use the main table.
				string subTable = type_InheritanceFromAllParent ? "ES_V_DMAUTH_ALL" : "ES_V_DMAUTH";
				ESDmAuths childAuth = this.GetList_(folderId, subTable);

				// A null result means the query failed; in that case auths is left untouched.
				if (null == childAuth)
				{
					return false;
				}

				if (childAuth.Count > 0)
				{
					// Appends to whatever auths already holds, so repeated calls accumulate
					// records. auths must be non-null whenever rows are found.
					auths.AddRange(childAuth);
				}
				
				return true;
			}
			catch (Exception ee)
			{
				this.SetErr(ee);
				return false;
			}
		}

		/// <summary>
		/// 取出指定文件夹的权限记录
		/// </summary>
		/// <param name="folderId"></param>
		/// <returns></returns>
		private ESDmAuths GetList_(int folderId,string subTable)
		{
			ESDmAuths list = new ESDmAuths();

			BOTable auth;
			// Only this exact name selects the main table; any other name is looked up as a sub
			// table.
			if (subTable == "ES_V_DMAUTH")
			{
				auth = this.MainTable;
			}
			else
			{
				auth = this.SubTable(subTable);
			}
			auth.SetFilter("FOLDER_ID", folderId);
			// On query failure the table's error is copied and null is returned, which both
			// callers treat as failure.
			if (!auth.GetList(true))
			{
				this.SetErr(auth.ErrInfo);
				return null;
			}

			if (auth.RecordNum == 0)
			{
				return list;
			}

			string deptIds = "";

			for (int i = 0; i < auth.RecordNum; i++)
			{
				ESDmAuth aItem = this.ParseRow2Entity_(auth,i);

				// The ESDmAuths Add override is called here, so a row whose grantee key is already
				// in the list is dropped and only the first such row survives.
				list.Add(aItem);

				// Records with DeptScope 0 or empty DeptIds add no ids. The other id lists are
				// merged into deptIds, so a single department query later covers every record.
				if (aItem.DeptScope == 0 || string.IsNullOrEmpty(aItem.DeptIds))
				{
					//表示包括全部部门，不用解析了
					continue;
				}
				//合并部门id
				Pubfunc.f_mergeSet(aItem.DeptIds, ref deptIds,',');
			}

			//取出权限记录中的部门
			if (!string.IsNullOrEmpty(deptIds))
			{
				//设置部门名称
				ESDepts aDepts = this.depts.GetList(deptIds);
				// Every record with non-empty DeptIds gets names appended in the order of its ids,
				// and ids missing from the fetched departments are skipped. A non-numeric id makes
				// int.Parse throw, which GetList or GetAuths catches.
				foreach (ESDmAuth auItem in list)
				{
					if (string.IsNullOrEmpty(auItem.DeptIds)) continue;

					foreach(string deptId in auItem.DeptIds.Split(','))
					{
						if (aDepts.ContainsId(int.Parse(deptId)))
						{
							ESDept dp = aDepts.ItemById(int.Parse(deptId));
							Pubfunc.f_appItemToList(dp.Name,ref auItem.DeptNames);
						}
					}
				}
			}

			return list;
		}

		/// <summary>
		/// 保存指定文件夹的权限记录
		/// </summary>
		/// <param name="folderId"></param>
		/// <param name="accesses"></param>
		/// <returns></returns>
		internal bool Save(int folderId, ESDmAuths accesses)
		{
			// Replaces all records of the folder inside one transaction: delete by FOLDER_ID,
			// assign ids to new records, stage each record at its index, then write them all with
			// one Add2DB.
			bool tt = false;
			try
			{
				this.ClearErr();
				this.ClearValuesAndFilter();

				this.BeginTrans(ref tt);

				this.MainTable.SetFilter("FOLDER_ID", folderId);
				if (!this.MainTable.Delete(true,0,-1))
				{
					this.SetErr(this.MainTable.ErrInfo);
					return false;
				}

				// With an empty collection the delete still runs, so after the commit the folder
				// has no records.
				if (accesses.Count > 0)
				{
					//给新增加的权限记录准确的标识
					GenerateAuthId_(ref accesses);

					int i = 0;
					foreach (ESDmAuth aItem in accesses)
					{
						// FolderId is overwritten on every item, so all saved records belong to
						// folderId whatever value they held before.
						aItem.FolderId = folderId;
						this.SaveToMemory_(aItem, i);
						i++;
					}

					if (!this.MainTable.Add2DB(-1, "", false, -1, false, true))
					{
						this.SetErr(this.MainTable.ErrInfo);
						return false;
					}
				}

				bool ret = this.CommitTrans(ref tt);
				if (!ret)
				{
					return false;
				}
				return true;
			}
			catch (Exception ee)
			{
				this.SetErr("Error in ESDmAuthRepo.Save: " + ee.Message);
				this.RollbackTrans(ref tt);
				return false;
			}
			finally
			{
				this.EndTrans(tt);
			}
		}

		/// <summary>
		/// 给权限记录生成id
		/// </summary>
		/// <param name="accesses"></param>
		private void GenerateAuthId_(ref ESDmAuths accesses)
		{
			// Only records whose AuthId is 0 need an id. GetSysId on this.dba returns a starting
			// id for cnt ids, which are handed out in list order. For example, ids 0, 7, 0 give
			// cnt 2; if beginId is 100, the first record becomes 100, the 7 stays, and the third
			// becomes 101.
			int cnt = 0;
			foreach (ESDmAuth aItem in accesses)
			{
				if (aItem.AuthId == 0) cnt++;
			}

			// GetSysId is not called when every record already has an id.
			if (cnt == 0) return;

			int beginId = ESBasic.Security.DBHelper.GetSysId(this.dba, ESDevComm.CESEnum_SysId.ES_DM_AUTH, cnt);

			int i = 0;
			foreach (ESDmAuth aItem in accesses)
			{
				if (aItem.AuthId == 0)
				{
					aItem.AuthId = beginId + i;
					i++;
				}
			}
		}

		public bool Get_GetUseAuth(ref ESDmFolderUseAuth useAuth,int folderId)
		{
			try
			{
				this.ClearErr();
				this.ClearValuesAndFilter();

				// Starts with every flag false, so a folder with no matching row yields no rights
				// while the call still returns true.
				useAuth = new ESDmFolderUseAuth(false, false, false, false, false, false,false);

				cESParams arg = new cESParams();
				// The parameters filter the ES_V_DMFOLDER_WITHAUTH view by the logged-in user and
				// the folder; only the first returned row is read.
				arg.SetInt(0, "USER_ID", this.st.loginInfo.userId);
				arg.SetInt(1, "FOLDER_ID", folderId);

				string strsql = "ES_V_DMFOLDER_WITHAUTH";

				IESRecordset ds = this.dba.SelectTable(strsql, "r,c,u,d,m,SaveAs,OnlineR", arg);

				using (ds)
				{
					if (!ds.eof)
					{
						//1表示成功了
						useAuth.r = ds.get_fieldsInt("r") == 1;
						useAuth.c = ds.get_fieldsInt("c") == 1;
						useAuth.u = ds.get_fieldsInt("u") == 1;
						useAuth.d = ds.get_fieldsInt("d") == 1;
						useAuth.m = ds.get_fieldsInt("m") == 1;

						useAuth.saveAs = ds.get_fieldsInt("SaveAs") == 1;
						useAuth.onlineR = ds.get_fieldsInt("OnlineR") == 1;
					}
				}
				return true;
			}
			catch (Exception ee)
			{
				this.SetErr(ee);
				return false;
			}
		}

		/// <summary>
		/// 获取指定目录路径下的总的权限集
		/// </summary>
		/// <param name="pathId"></param>
		/// <returns></returns>
		public bool Get_UserAuths(ref ESDmFolders auths, string pathId)
		{
			try
			{
				this.ClearErr();
				this.ClearValuesAndFilter();
				// auths is replaced with a new collection, so any value the caller passed in is
				// discarded.
				auths = new ESDmFolders();

				ESDmFolder auth = new ESDmFolder();

				// Lists every folder the logged-in user has a row for in the view. On MSSQL2008,
				// PATH_ID is a hierarchyid and is converted with ToString() so that get_fieldsText
				// can read it.
				string strSql = string.Format("select FOLDER_ID,{0},r,c,u,d,m,SaveAs,OnlineR from ES_V_DMFOLDER_WITHAUTH where USER_ID = {1}", this.st.dbmsType == CLDBCommon.DBMSTypes.MSSQL2008 ? "PATH_ID.ToString() as PATH_ID" : "PATH_ID", this.st.loginInfo.userId);
				if (!string.IsNullOrEmpty(pathId))
				{
					// Single quotes are doubled so the path can sit inside the SQL string literal.
					string safePathId = pathId.Replace("'", "''");
					if (this.st.dbmsType == CLDBCommon.DBMSTypes.MSSQL2008)
					{
						// IsDescendantOf also returns true for the node itself, so the given
						// folder is included along with everything below it.
						strSql += " and PATH_ID.IsDescendantOf(hierarchyid::Parse('" + safePathId + "')) = 1";
					}
					else
					{
						// On other databases a prefix LIKE is used instead: pathId "ab" matches
						// "ab", "abc" and any other value starting with ab.
						strSql += " and PATH_ID like '" + safePathId + "%'";
					}
				}

				IESRecordset ds = this.dba.ExecQuery(strSql);

				using (ds)
				{
					if (!ds.eof)
					{
						while (!ds.eof)
						{
							auth = new ESDmFolder();
							auth.FolderId = ds.get_fieldsInt("FOLDER_ID");
							auth.PathId = ds.get_fieldsText("PATH_ID");
							auth.UseAuth.r = ds.get_fieldsInt("r") == 1;
							auth.UseAuth.c = ds.get_fieldsInt("c") == 1;
							auth.UseAuth.u = ds.get_fieldsInt("u") == 1;
							auth.UseAuth.d = ds.get_fieldsInt("d") == 1;
							auth.UseAuth.m = ds.get_fieldsInt("m") == 1;
							auth.UseAuth.saveAs = ds.get_fieldsInt("SaveAs") == 1;
							auth.UseAuth.onlineR = ds.get_fieldsInt("OnlineR") == 1;

							// Each folder is added under its id as a string, with the numeric id
							// passed alongside.
							auths.Add(auth.FolderId.ToString(), auth, auth.FolderId);
							ds.MoveNext();
						}
					}
				}
				return true;
			}
			catch (Exception ee)
			{
				this.SetErr(ee);
				return false;
			}
		}
	}
		}
