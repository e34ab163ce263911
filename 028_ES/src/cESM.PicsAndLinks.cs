/*
 * Methods of the ESM API covering report pictures and linked files, template data deletion, union
 * saves and sheet import. A union save loads and saves each listed report through a temporary
 * local repo under its mapped operator. Deleting template data clears the data tables, recycles
 * IDs and resets auto IDs in one transaction, and deletes picture and link files only after the
 * commit succeeds. Export reads picture and link numbers from the chosen fields, fetches the files
 * to a folder, and renames or unzips them. Import writes sheet arrays into the template tables,
 * then creates one report per business ID, all in one transaction.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CLDBCommon;
using ICSharpCode.SharpZipLib.Zip;

/**
 *ESM层API.
 */
public partial class cESM : BaseDBOperator {

	/// <summary>
	/// For each report ID in the comma list rcIdsCompare, loads the case with the union template's
	/// preset values and saves it under its operator. IDs that SaveCase reports as re-saved are
	/// gathered into delRc_. The template's local tables are emptied at the end.
	/// </summary>
	private void SaveUnionCases(string sUnionId_, string rcIdsCompare, cRcOperators sciOpUsers, ref string delRc_) {
		//新建一个临时库
		cTmpRepo dbTmp1 = new cTmpRepo();
		// The temporary repo prepares localDB with the union template before case state is reset
		// and the case tables are cleared, so each later load starts from empty local tables.
		dbTmp1.Connect(m_oConnState, "", "");
		dbTmp1.PrepareLocalTemplate(localDB, sUnionId_);
		ResetCaseState();
		EnsureRuleAgent();
		localDB.ClearCaseTables();
		// The lock and hidden info is keyed to the union template before it is saved, and its
		// FldsHasAuth then limits the fields GetFldStds returns.
		lockAndHiddenInf.RtId = sUnionId_;
		SaveLockAndHiddenInf();
		//取得联增数据所属的模板
		curRtTables = GetRtTables(sUnionId_);

		//取得要合并的模板
		List<AutoValueFld> tRts = GetFldStds(sUnionId_, lockAndHiddenInf.FldsHasAuth, false);
		//为每条报告添加联增数据
		string sRcIdsCompare = rcIdsCompare;
		// An empty rcIdsCompare splits into one empty ID, so the loop still runs once.
		string[] aRcIdsCompare = sRcIdsCompare.Split(',');
		string sCurRcid = "";
		string sCurRcid1 = "";

		int iId = 0;
		cSaveResult oRs = new cSaveResult();
		for (int i = 0; i < aRcIdsCompare.Length; i++) {
			sCurRcid = aRcIdsCompare[i];
			sCurRcid1 = sCurRcid;

			// If sciOpUsers holds an entry for "R1", that entry's user fills R1; any report
			// without an entry uses curOperator.UserId.
			if ((sciOpUsers.Count > 0) && sciOpUsers.ContainsKey(sCurRcid)) {
				iId = sciOpUsers.Item(sCurRcid).opUser.UserId;
			} else {
				iId = curOperator.UserId;
			}

			//添加记录到临时表
			LoadCaseAndPreset(sCurRcid1, sUnionId_, sCurRcid, "", iId, "", tRts);

			//提交联增操作
			SaveCase(sCurRcid1, sUnionId_, sCurRcid, ref oRs, false, "", 0, "", false, iId, "", false, false, false, false, false, "", "", Enum_AutoCommitType.None);

			// oRs is one object shared by every iteration, and each save's ReSaveRcIds is appended
			// to delRc_ as a comma-separated list.
			Pubfunc.f_appItemToList(oRs.ReSaveRcIds, ref delRc_, ",", false);
		}

		//清除引用单元格中的规则
		PackDeletedRules(rulesCache);

		BOTable btbs = null;
		// Every row of each local table of the template is deleted once all reports are saved.
		foreach (ESRtTable rtt in curRtTables) {
			btbs = rtt.GetBOTable();
			btbs.Connect(localDba);
			btbs.Delete(true, 0, -1);
		}
	}

	//删除模板数据
	//Requirements:
	//  rtId   - 模板ID
	//  writeLog    - 是否写日志
	//返回：是否成功
	public bool DelTmpData(string rtId, bool writeLog = false, string rtName = "") {
		this.ClearErr();
		var ert = new ESRtTableRepo();
		ert.JoinTrans(this);
		// The table list is read before any transaction starts, so a null result only copies the
		// error and returns false.
		ESRtTables tbz = ert.GetAll(rtId, true, true, false, false);
		if (tbz == null) {
			this.SetErr(ert.ErrInfo);
			return false;
		}
		bool result = false;
		try {
			// The data deletes, ID recycling, auto ID reset and case state update below all run in
			// this one transaction.
			BeginTrans(ref result);

			//先删除表中数据
			cESParams pa = new cESParams();
			// This single parameter serves every statement below that has one "?" placeholder.
			DBHelper.SetCol(ref pa, "rtId", rtId, ESDataTypes.esString, false, null, false, -1);
			string sql = "";
			// For each template table, rows with this rtId go from the main table, then from its
			// "_wi" and "_bak" companions when those tables exist.
			foreach (ESRtTable rtt in tbz) {
				sql = "delete from {0} where ExcelServerRtId=?";
				sql = string.Format(sql, rtt.RefName);
				m_oDba.ExecSql(ref sql, pa, null, false, null);

				//类型删除：7.删除多行多列的过程数据;包含:类型3汇报单删除过程数据、
				if (DBHelper.CheckTableExists(m_oDba, rtt.Name + "_wi")) {
					sql = "delete from {0} where ExcelServerRtId=?";
					sql = string.Format(sql, SqlHelper.AddSquareBrackets(rtt.Name + "_wi", m_oDba.DBMSType));
					m_oDba.ExecSql(ref sql, pa, null, false, null);
				}
				//类型删除：8.删除多行多列的备份数据;包含:类型3汇报单删除过程数据、
				if (DBHelper.CheckTableExists(m_oDba, rtt.Name + "_bak")) {
					sql = "delete from {0} where ExcelServerRtId=?";
					sql = string.Format(sql, SqlHelper.AddSquareBrackets(rtt.Name + "_bak", m_oDba.DBMSType));
					m_oDba.ExecSql(ref sql, pa, null, false, null);
				}
			}

			//清除需要回收的系统ID
			sql = "insert into ES_IdDel(theId,stdId,prefix,prefix_1,ymd,yy,mm,dd) select theId,stdId,prefix,prefix_1,ymd,yy,mm,dd from ES_IdUsed a where exists(select 1 from ES_RepCase where rcId=a.rcId and rtId=?)";
			// The used IDs of this template's cases are copied into ES_IdDel first, because the
			// next delete removes the ES_IdUsed rows this insert reads.
			m_oDba.ExecSql(ref sql, pa, null, false, null);
			sql = "delete from ES_IdUsed where rcId in (select rcId from ES_RepCase b where b.rtId=?) ";
			m_oDba.ExecSql(ref sql, pa, null, false, null);

			//重置
			IESRecordset rs = null;
			cESParams pa2 = new cESParams();
			DBHelper.SetCol(ref pa2, "rtId", rtId, ESDataTypes.esString, false, null, false, -1);
			// The query below has two "?" placeholders, so rtId is bound twice, once for each.
			DBHelper.SetCol(ref pa2, "rtId", rtId, ESDataTypes.esString, false, null, false, -1);
			// Finds stdType 2 standards used by this template and by no other template, so
			// resetting them cannot affect other templates.
			sql = "SELECT distinct StdId FROM ES_v_RtfStd  where stdType = 2 and rtId = ? and StdId not in ( SELECT StdId FROM ES_v_RtfStd where stdType = 2 and rtId <> ?)";
			rs = m_oDba.ExecQuery(sql, pa2, null);
			string ids = "";
			while (!rs.eof) {
				// Builds a comma list of standard IDs, e.g. "3,7", for ResetAutoId.
				Pubfunc.f_appItemToList(rs.get_fieldsInt("StdId", 0).ToString(), ref ids, ",", false);
				rs.MoveNext();
			}
			if (!string.IsNullOrEmpty(ids)) {
				//重置自动ID
				var asiDB = new ESStdAutoIdRepo();
				asiDB.JoinTrans(this);
				// On failure the method returns false without committing; the finally block still
				// runs EndTrans and ClearBatch.
				if (!asiDB.ResetAutoId(ids)) {
					this.SetErr(asiDB.ErrInfo);
					return false;
				}
			}

			//更新状态
			cRepCaseRepo oRepCase = new cRepCaseRepo();
			oRepCase.JoinTrans(this);
			oRepCase.CloseTmpCases(rtId);

			//日志
			if (writeLog) {
				DBHelper.LogAction(m_oDba, m_oConnState, ResourceExternal.LoadResString("R53122", "删除模板数据"),
					ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R53177", "删除模板 @ 的数据 - @"), new string[] { rtName, ResourceExternal.LoadResString("R53161", "执行完毕") }),
					rtId, "", "", CESEnum_LogType.UserOperation);
			}

			// Report IDs are read inside the transaction and queued for picture and link deletion
			// in a batch.
			string rcIds = oRepCase.GetRcIds(rtId);
			casePicRepo.BeginBatch();
			casePicRepo.AddDelCases(rcIds, false, "", CESEnum_PicOrLink.none);

			// The queued files are deleted only when the commit succeeds; otherwise ClearBatch in
			// finally discards the queue and the files stay.
			bool committrans = CommitTrans(ref result);
			//提交事务成功
			if (committrans) {
				casePicRepo.ApplyDelete();
				casePicRepo.EndBatch();
			}
			return committrans;
		} catch (Exception e) {
			this.SetErr("Error in cESM.BackWorkItem: " + e.Message, CESEnum_ErrType.Customed, "");
			RollbackTrans(ref result);
			return false;
		} finally {
			this.EndTrans(result);
			casePicRepo.ClearBatch();
		}
	}

	//获取是否存在外链图片,外链文件(仅检查NFS)
	//Requirements:
	//  rtId  - 模板ID
	//  rcIds - 返回报告ID
	//返回：是否成功
	//备注：此函数主要用于“模板另存为|发布|插入|协作”等非常重要的操作前，确认是否要存储图片或文件到本地
	public bool GetRcIdsExsitsLinkAndPic(string rtId, ref string rcIds) {
		try {
			this.ClearErr();
			// If the lookup throws, rcIds keeps the value the caller passed in and false is
			// returned.
			rcIds = this.casePicRepo.CasesWithPicsOrLinks(rtId);
		} catch (Exception e) {
			this.SetErr("Error in cESM.GetRcIdsExsitsLinkAndPic: " + e.Message, CESEnum_ErrType.Customed, "");
			return false;
		}

		return true;
	}

	//获取是否存在外链图片,外链文件(NFS不检查)
	//Requirements:
	//  rtId  - 模板ID
	//  rcIds - 返回报告ID
	//返回：是否成功
	//备注：由于NFS数量极大，此函数专用于“模板管理|数据备份”等数量不限的操作前，确认是否要存储图片或文件到本地
	public bool GetRcIdsExsitsLinkAndPicInNFS(string rtId, ref string rcIds) {
		try {
			this.ClearErr();
			// Makes the same CasesWithPicsOrLinks call with the same error handling.
			rcIds = this.casePicRepo.CasesWithPicsOrLinks(rtId);
		} catch (Exception e) {
			this.SetErr("Error in cESM.GetRcIdsExsitsLinkAndPicInNFS: " + e.Message, CESEnum_ErrType.Customed, "");
			return false;
		}
		return true;
	}

	//获取引用类型对象的信息
	//Requirements:
	//  objIds  - 要取的对象内容,用逗号隔开
	//  bTab    - 是否返回表
	//返回：数据集
	public IESRecordset getRefInfo(string objIds, bool bTab = false) {
		try {
			this.ClearErr();
			ESDataRef oCz = new ESDataRef();
			// Any exception is recorded as the error and the method returns null.
			return oCz.getRefInfo_(m_oDba, objIds, bTab);
		} catch (Exception e) {
			this.SetErr("Error in cESM.getRefInfo: " + e.Message, CESEnum_ErrType.Customed, "");
			return null;
		}
	}

	//获取引用类型对象的信息
	//Requirements:
	//	getNoRef - getNoRef=true：①获取没有引用的记录
	//		 getNoRef=False：①获取有引用的记录
	//返回：数据集
	public IESRecordset getRefInfo2(bool getNoRef = false) {
		try {
			this.ClearErr();
			ESDataRef oCz = new ESDataRef();
			// getNoRef true queries the view of records without references; false queries records
			// that have them.
			if (getNoRef) {
				return oCz.getRefInfo2_ViewNotRef(m_oDba);
			}
			return oCz.getRefInfo2_(m_oDba);
		} catch (Exception e) {
			this.SetErr("Error in cESM.getRefInfo2_: " + e.Message, CESEnum_ErrType.Customed, "");
			return null;
		}
	}

	/**
	 *获取用户信息.
	 */
	public void getUserInfo(ref Dictionary<string, object> hUserInfo, int userId, bool getCurrentDate = false) {
		// Passes the session ID from the login info along with the user ID.
		RulePubFunc.f_getUserInfo(ref hUserInfo, m_oDba, userId, getCurrentDate, this.m_oConnState.loginInfo.sesId);
	}

	//获取内置ID对应的关键字
	//Requirements:
	//  BuildInID  - 要取的内部ID
	//返回：关键字
	public string getUserInfoKey(int buildInId) {
		return RulePubFunc.getUserInfoKey(buildInId);
	}

	public string picToLocal(string no, int picOrLink = 1) {
		this.ClearErr();
		string gs = "";
		// picOrLink is cast to CESEnum_PicOrLink and gs receives the written file's result; on
		// failure the repo's error is copied and "" is returned.
		if (!this.casePicRepo.WritePicOrLinkFile((CESEnum_PicOrLink)picOrLink, no, ref gs)) {
			this.SetErr(this.casePicRepo.ErrInfo);
			return "";
		}

		return gs;
	}

	public string linkToLocal(string kk, string rcId, string no, bool fromNo = false) {
		ClearErr();
		try {
			string gs2 = "";
			// The write result comes back through gs2; an exception sets the error and gives "".
			casePicRepo.WriteLinkFile(kk, rcId, no, ref gs2, fromNo);

			return gs2;
		} catch (Exception e) {
			SetErr("Error in cESM.linkToLocal: " + e.Message, CESEnum_ErrType.Customed, "");
			return "";
		}
	}

	public bool SavePicOrLinkToNFS(string rtId, string rcId) {
		this.ClearErr();
		// Runs two passes, with flag true and then false; a failing first pass returns before the
		// second is tried.
		if (!this.casePicRepo.MoveFilesToFileServer(rtId, rcId, true)) {
			this.SetErr(this.casePicRepo.ErrInfo);
			return false;
		}

		if (!this.casePicRepo.MoveFilesToFileServer(rtId, rcId, false)) {
			this.SetErr(this.casePicRepo.ErrInfo);
			return false;
		}

		return true;
	}

	/// <summary>
	/// BeginBatch and EndBatch bracket both passes, and EndBatch runs even when a pass fails or throws.
	/// </summary>
	public bool SavePicOrLinkToDB(string rtId, string rcId) {
		this.casePicRepo.BeginBatch();
		this.ClearErr();
		try {
			// The two passes run with flag true, then false, and the first failure ends the method
			// with the repo's error.
			if (!this.casePicRepo.TakeFilesFromFileServer(rtId, rcId, true)) {
				this.SetErr(this.casePicRepo.ErrInfo);
				return false;
			}

			if (!this.casePicRepo.TakeFilesFromFileServer(rtId, rcId, false)) {
				this.SetErr(this.casePicRepo.ErrInfo);
				return false;
			}
		} catch (Exception e) {
			this.SetErr(e);
			return false;
		} finally {
			this.casePicRepo.EndBatch();
		}
		return true;
	}

	/// <summary>
	/// sourceFlds maps a table ID to comma-joined definitions "fieldId:nameFieldIds[:1]". For
	/// "12:5_6:1", the value of field 12 names the file to export. The file is named from fields 5
	/// and 6 joined by "_", with field 12's name as a prefix.
	/// </summary>
	public bool PicLinkToLocal(ESRtTables rtts, string rcIds, Dictionary<int, string> sourceFlds, string savePath, bool unzip = false) {
		try {
			this.ClearErr();
			var g = new cGetData();
			g.Connect(this.st, "", "");
			//解析出所有图片、链接字段
			int err = 0;
			string errK = "";
			IESRecordset rs = null;
			var picLinktoLocalFlds = new Dictionary<string, string>();
			var zipNos = new List<string>();
			string no = "";
			string pr = "";
			string pLink = "";
			foreach (int tableId in sourceFlds.Keys) {
				ESRtTable rt = rtts.ItemById(tableId);
				// Only tables marked Created are queried; other entries in sourceFlds are skipped.
				if (rt.Created) {
					rs = g.GetData(rt, ref err, ref errK, rcIds, "", 0, 0, "", CESEnum_OrdType.eOrderByNone, "", "", "", null, null, 0, true);
					if (rs == null) {
						this.SetErr(g.ErrInfo);
						return false;
					}
					string[] fldDefs = sourceFlds[tableId].Split(',');
					try {
						while (!rs.eof) {
							foreach (string fldDef in fldDefs) {
								string[] parts = fldDef.Split(':');
								ESRtField fld = rt.Fields.ItemById(int.Parse(parts[0]));
								// Reads the column by alias when one is set, otherwise by field
								// name.
								no = rs.get_fields(string.IsNullOrEmpty(fld.Alias) ? fld.Name : fld.Alias, "").ToString();
								if (!string.IsNullOrEmpty(no)) {
									// Picture field numbers go to pr and other numbers go to
									// pLink, because the two kinds are fetched by separate calls
									// below.
									if (fld.BaseType == CESEnum_BaseType.esBaseTypePic) {
										Pubfunc.f_appItemToList(no, ref pr, ",", false);
									} else {
										Pubfunc.f_appItemToList(no, ref pLink, ",", false);
									}
									//取得导出的文件名
									string fileName = "";
									// A name part of "0" or "" gives no custom name, so the file
									// is not renamed later.
									if (parts[1] != "0" && parts[1] != "") {
										foreach (string nameFldId in parts[1].Split('_')) {
											ESRtField nameFld = rt.Fields.ItemById(int.Parse(nameFldId));
											string val = rs.get_fields(string.IsNullOrEmpty(nameFld.Alias) ? nameFld.Name : nameFld.Alias, "").ToString();
											fileName = fileName + (fileName.Length == 0 ? "" : "_") + val;
										}
										if (parts.Length > 2 && parts[2] == "1") {
											fileName = fld.Name + "_" + fileName;
										}
										// Characters that are not allowed in file names become
										// "_", e.g. "A/B" becomes "A_B".
										foreach (char c in Path.GetInvalidFileNameChars()) {
											fileName = fileName.Replace(c, '_');
										}
									}
									// If a number appears twice, the first name found for it is
									// kept.
									if (!string.IsNullOrEmpty(fileName) && !picLinktoLocalFlds.ContainsKey(no)) {
										picLinktoLocalFlds.Add(no, fileName);
									}
									// Only with unzip set, and only for fields of the "files"
									// special type, is a number queued for extraction, once each.
									if (unzip && fld.SpecialBaseType == CESEnum_SpecialBaseType.files && !zipNos.Contains(no)) {
										zipNos.Add(no);
									}
								}
							}
							rs.MoveNext();
						}
					} finally {
						// The recordset is disposed after reading, even when an exception leaves
						// the loop.
						if (rs != null) {
							((IDisposable)rs).Dispose();
						}
					}
				}
			}

			//提取本地文件
			var ffp = new ESCasePic();
			ffp.Connect(st, "", "");
			var rtt = new Dictionary<string, string>();
			if (!string.IsNullOrEmpty(pr)) {
				rtt = ffp.GetPicsToLocal(pr, savePath, false);
			}

			if (!string.IsNullOrEmpty(pLink)) {
				// Merges the link results into the picture results, so rtt maps each number to its
				// local file path.
				IEnumerable<KeyValuePair<string, string>> all = rtt.Union(ffp.GetLinksToLocal(pLink, savePath, null));
				rtt = Enumerable.ToDictionary<KeyValuePair<string, string>, string, string>(all, kv => kv.Key, kv => kv.Value);
			}

			if (rtt.Count > 0) {
				string fi = "";
				string folderName = "";
				string fileNewPath = "";
				string ss = "";
				string extName = "";
				int i = 0;
				//解压缩文件（ZIP）
				foreach (string at in zipNos) {
					if (rtt.ContainsKey(at)) {
						fi = rtt[at];
						if (Path.GetExtension(fi).Equals(".zip", StringComparison.CurrentCultureIgnoreCase)) {
							// The prefix is the custom name, or else the number, followed by "_".
							// With "Invoice", entry "a.pdf" becomes "Invoice_a.pdf".
							folderName = string.Format("{0}_", picLinktoLocalFlds.ContainsKey(at) ? picLinktoLocalFlds[at] : at);
							// try catch 原因：不是zip文件通不过，也不报错
							try {
								ZipFile fff = new ZipFile(fi);
								foreach (ZipEntry z in fff) {
									if (z.IsFile) {
										ss = Path.GetFileNameWithoutExtension(z.Name);
										extName = Path.GetExtension(z.Name);
										fileNewPath = Pubfunc.FileSpec(savePath, folderName + ss + extName);
										i = 1;
										// On a name clash the counter goes before the extension:
										// "Invoice_a1.pdf", then "Invoice_a2.pdf", and so on.
										while (File.Exists(fileNewPath)) {
											fileNewPath = Pubfunc.FileSpec(savePath, folderName + ss + i.ToString() + extName);
											i++;
										}

										using (FileStream filestream = new FileStream(fileNewPath, FileMode.OpenOrCreate)) {
											// Copies each entry to its new file through a buffer
											// of this size until Read returns 0.
											byte[] content = new byte[12040];
											Stream contentStream = fff.GetInputStream(z);
											int size = 0;
											while ((size = contentStream.Read(content, 0, content.Length)) > 0) {
												filestream.Write(content, 0, size);
											}
											contentStream.Close();
											filestream.Close();
										}
									}
								}
								fff.Close();
								// The archive is deleted after extraction, and its name entry is
								// removed so the rename loop below skips it.
								File.Delete(fi);
								//多余的文件导出之后删掉
								if (picLinktoLocalFlds.ContainsKey(at)) {
									picLinktoLocalFlds.Remove(at);
								}
							} catch {
							}
						}
					}
				}
				// Moves each remaining named file into savePath under its custom name and the
				// original file's extension, with the same numeric suffix on a clash.
				foreach (string k in picLinktoLocalFlds.Keys) {
					if (rtt.ContainsKey(k)) {
						fi = rtt[k];
						extName = Pubfunc.GetFileExtend(fi, true, "");
						fileNewPath = Pubfunc.FileSpec(savePath, picLinktoLocalFlds[k] + extName);
						i = 1;
						while (File.Exists(fileNewPath)) {
							fileNewPath = Pubfunc.FileSpec(savePath, picLinktoLocalFlds[k] + i.ToString() + extName);
							i++;
						}
						File.Move(fi, fileNewPath);
					}
				}
			}
		} catch (Exception e) {
			this.SetErr(e);
			return false;
		}
		return true;
	}

	/// <summary>
	/// datas holds one 2-D array per sheet in shNames plus a last array of business IDs. The arrays
	/// are indexed from 1, and row 1 holds the headers.
	/// </summary>
	public bool ImportData15(ESRtTables rtts, string[] shNames, object[] datas, string rtId, object datas_lo) {
		bool result = false;
		ClearErr();
		try {
			int shNumber = datas.Length;

			//最后一个是业务ID
			object[,] shData = (object[,])datas[shNumber - 1];
			// A last array of 4 rows holds 3 business IDs in rows 2 to 4, so 3 new report IDs are
			// requested.
			int rowCnt = shData.GetLength(0) - 1;
			string szIds_ = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdRcId, rowCnt);
			string[] ids = szIds_.Split(',');

			var dic_id = new Dictionary<string, string>();
			for (int i = 1; i <= rowCnt; i++) {
				// Maps each business ID to a new report ID; a repeated business ID makes Add
				// throw, and the import fails.
				dic_id.Add(shData[i + 1, 1].ToString(), ids[i - 1]);
			}

			BOTable t = null;
			Dictionary<string, BOTable> bo = new Dictionary<string, BOTable>();
			// Holds one executable table per created template table, keyed by name and joined to
			// this transaction.
			foreach (ESRtTable rt in rtts) {
				if (rt.Created) {
					t = rt.GetExcuBOTable(m_oDba.DBMSType, "", false);
					t.JoinTrans(this);
					bo.Add(rt.Name, t);
				}
			}

			string sh = "";
			ESRtTable et = null;
			object[,] fldNameDefs = null;
			int rows = 0;
			int fields = 0;
			string fldName = "";
			ESRtField fld = null;
			string fldValue = "";
			string fld_ = "";
			object cell = null;
			int lastId = -1;
			bool testNull = false;
			bool hasData = false;

			BeginTrans(ref result);
			// The last element of datas is the business ID list, so the loop stops before it.
			for (int i = 0; i < shNumber - 1; i++) {
				sh = shNames[i];
				if (rtts.ContainsKey(sh)) {
					et = rtts.Item(sh);
					if (et.Created && et.Fields.Count != 0) {
						fldNameDefs = (object[,])datas[i];
						rows = fldNameDefs.GetLength(0);
						fields = fldNameDefs.GetLength(1);
						if (rows > 1) {
							hasData = true;
							t = bo[sh];
							lastId = -1;
							// Data rows 2 to rows become record indexes 0 onward, and each is
							// stamped with rtId.
							for (int r = 2; r <= rows; r++) {
								lastId++;
								t.SetFldValue("ExcelServerRtId", rtId, lastId, false, null, Enum_FldValueState.normal, true, false, true);
								for (int f = 1; f <= fields; f++) {
									fldName = fldNameDefs[1, f].ToString();
									cell = fldNameDefs[r, f];
									testNull = false;
									// Column fields-2 holds the business ID and gets the generated
									// report ID instead. It and the two columns after it are
									// written under their header names, with no field lookup.
									if (f == fields - 2) { //最后是业务ID
										fldValue = cell.ToString();
										if (!dic_id.ContainsKey(fldValue)) {
											ThrowError(string.Format("{0} is not found.", fldValue));
										}
										fld_ = dic_id[fldValue];
										cell = fld_;
									} else if (f <= fields - 2) {
										if (!et.Fields.ContainsKey(fldName)) {
											ThrowError(string.Format("Field '{0}' is not defined in table '{1}'", fldName, et.Name));
										}
										fld = et.Fields.Item(fldName);
										// Identity columns are skipped, so the database assigns
										// their values.
										if (fld.IsIdentity) continue; //自增ID,跳过！

										// Converts spreadsheet date numbers. A positive 1.5 goes
										// through FromOADate to 1899-12-31 12:00. A negative -0.5
										// counts seconds back from 1899-12-30 to 1899-12-29 12:00,
										// stored as text.
										if (fld.DBField.BaseType == CESEnum_BaseType.esBaseTypeDate && cell is double) {
											if ((double)cell < 0) {
												cell = new DateTime(1899, 12, 30, 0, 0, 0).AddSeconds((double)cell * 24 * 3600).ToString();
											} else {
												cell = DateTime.FromOADate((double)cell);
											}
										}
										fldName = fld.RealName;
										testNull = cell == null;
									}
									t.SetFldValue(fldName, cell, lastId, false, null, testNull ? Enum_FldValueState.valNull : Enum_FldValueState.normal, true, false, true);
								}
							}
							// All rows of a sheet are written in one Add2DB call; a failure
							// throws, and the catch rolls back.
							if (!t.Add2DB(-1, "", true, -1, false, true)) {
								ThrowError(t.ErrInfo);
							}
						}
					}
				}
			}
			// If no sheet had data rows, this returns true and creates no reports.
			if (!hasData) {
				return true;
			}

			ESUserRepo er = new ESUserRepo();
			er.Connect(m_oDba);
			// The logged-in user becomes the filler of every new report.
			ESUser eu = er.GetOne(m_oConnState.loginInfo.userId, null, false, false, false, false, null);

			CESType_Operator op = new CESType_Operator();
			op.DeptId = eu.DeptId;
			op.DeptName = eu.DeptName;
			op.UserId = eu.Id;
			op.UserLogin = eu.Login;
			op.UserName = eu.Name;
			//创建报告
			cRepCaseRepo rcr = new cRepCaseRepo();
			rcr.JoinTrans(this);

			cRepCase rc = null;
			List<cRepCase> rcs = new List<cRepCase>();

			// Creates one report per generated ID, with state 1.
			foreach (string id in dic_id.Values) {
				rc = new cRepCase();
				rc.Id = id;
				rc.RtId = rtId;
				rc.Filler = op;
				rc.State = 1;
				rcs.Add(rc);
			}

			if (!rcr.AddCases(rcs, false, 0, "")) {
				ThrowError(rcr.ErrInfo);
			}

			// datas_lo is an optional location sheet. An "RtfName" value "Table.Field" is looked
			// up and written as RtfId, and ExcelServerRcId business IDs are mapped to the new
			// report IDs.
			if (datas_lo != null) {
				fldNameDefs = (object[,])datas_lo;
				rows = fldNameDefs.GetLength(0);
				fields = fldNameDefs.GetLength(1);
				if (rows > 1) {
					cESParams pa = new cESParams();
					for (int r = 2; r <= rows; r++) {
						for (int c = 1; c <= fields; c++) {
							fldName = fldNameDefs[1, c].ToString();
							cell = fldNameDefs[r, c];
							if (fldName == "RtfName") {
								string RtfName = cell.ToString().Split('.')[0];
								string RtfField = cell.ToString().Split('.')[1];
								fld = rtts.FindFld(RtfName, RtfField);
								if (fld == null) {
									ThrowError(string.Format("{0} is not found.", fldName));
								}
								cell = fld.Id;
								fldName = "RtfId";
							} else if (fldName == "ExcelServerRcId") {
								fldValue = cell.ToString();
								if (!dic_id.ContainsKey(fldValue)) {
									ThrowError(string.Format("{0} is not found.", fldValue));
								}
								fld_ = dic_id[fldValue];
								cell = fld_;
							}
							// Values are set into pa by column position c-1, and InsertTable runs
							// once after the loops.
							DBHelper.SetColObject(ref pa, fldName, cell, ESDataTypes.esString, false, null, false, c - 1);
						}
					}

					dba.InsertTable("ES_Location", pa, null, null, null);
				}
			}

			// Reports, rows and locations are committed together, so any earlier throw leaves none
			// of them.
			return CommitTrans(ref result);
		} catch (Exception e) {
			SetErr("Error in cESM.ImportData15: " + e.Message, CESEnum_ErrType.Customed, "");
			RollbackTrans(ref result);
			return false;
		} finally {
			EndTrans(result);
		}
	}
}
