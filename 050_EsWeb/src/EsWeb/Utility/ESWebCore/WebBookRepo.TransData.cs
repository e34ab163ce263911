using System;
using System.Linq;
using System.Web;
using System.Collections;
using System.Xml;
using CLDBCommon;
using System.Collections.Generic;
using EsWeb;
using EsWeb.Models;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo : ESBaseObj
    {
        #region  properties
#if false // copy: the built one stands in 011_ESWeb10
        public CaseBookInfo thisBook;//当前case上下文关联的书簿信息
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public XlBookData m_oXlBookData;//当前簿Json导出数据
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private cTmp m_oTmp;//表模板对象
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private ESRtTables m_oESTabs;//数据表对象集
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private cRuleQrys m_oRuleQrys;//规则明细查询对象集
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private cRules m_oRuleUpds;//规则明细刷新对象集
#endif
#if false // copy: the built one stands in 011_ESWeb10
        internal CESTypeConnState m_conn;//数据库连接信息
#endif
#if false // copy: the built one stands in 011_ESWeb10
        internal XmlElement moTpRoot;//taskData xml对象根节点
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private IDBAccessor m_oLocalDba;//当前操作的本地以文件形式存储的数据库DBA对象
#endif
        #endregion
        public override DBMSTypes DBMSType2 { get; set; }
#if false // copy: the built one stands in 011_ESWeb10
        public XlTables Tabs
        {
            get { return m_oXlBookData.tabs; }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Refills fields that have value-binding rules; an empty list means all fields, otherwise
        /// only the comma-separated local names given. Read-only books are left unchanged.
        /// </summary>
        public void SetBindFldVal(string fillFlds = "")
        {
            try
            {
                if (thisBook.IsReadOnly)
                    return;

                // For these admin, signer and service logins an empty list is passed into the bind
                // call instead of null.
                bool readOnlyFld = (m_conn.loginInfo.loginType == CESEnum_LoginType.svcAdvSigner || m_conn.loginInfo.loginType == CESEnum_LoginType.svcKeyuserSigner || m_conn.loginInfo.loginType == CESEnum_LoginType.svcMgr || m_conn.loginInfo.loginType == CESEnum_LoginType.svcExternal
                || m_conn.loginInfo.loginType == CESEnum_LoginType.svcAdmin || m_conn.loginInfo.loginType == CESEnum_LoginType.svcDesigner || m_conn.loginInfo.loginType == CESEnum_LoginType.esManager);

                int sheetIndex, row, col;
                //设置绑定字段的来源值
                foreach (XlTable tab in Tabs)
                {
                    foreach (XlField fld in tab.Flds)
                    {
                        if ((string.IsNullOrEmpty(fillFlds) || Pubfunc.ItemExists(fld.LocalName, fillFlds, ",")))
                        {
                            if (fld.PropBinds != null && fld.PropBinds.Count > 0)
                            {
                                // Sheet ids and ranges are 1-based, while the cell array is
                                // 0-based.
                                sheetIndex = fld.sheetId - 1;
                                row = fld.Rng.r1 - 1;
                                col = fld.Rng.c1 - 1;

                                foreach (ESRtFldPropBind bind in fld.PropBinds)
                                {
                                    if (bind.Type == FldPropType.设置值)
                                    {
                                        if (tab.Style == CESEnum_TabStyle.common)
                                        {
                                            cell cell = m_oXlBookData.cells[sheetIndex][row][col];
                                            string oldValFromHash = cell.v;
                                            FldPropBind(sheetIndex, row, col, readOnlyFld ? new List<string>() : null, 0, 0, !string.IsNullOrEmpty(fillFlds));
                                        }
                                        else if (tab.Style == CESEnum_TabStyle.vertList)
                                        {
                                            // List tables bind every cell of the field's range:
                                            // vertical lists walk rows r1..r2, horizontal lists
                                            // walk columns c1..c2.
                                            for (int r = fld.Rng.r1; r <= fld.Rng.r2; r++)
                                            {
                                                cell cell = m_oXlBookData.cells[sheetIndex][r - 1][col];
                                                string oldValFromHash = cell.v;

                                                FldPropBind(sheetIndex, r - 1, col, readOnlyFld ? new List<string>() : null, 0, 0, !string.IsNullOrEmpty(fillFlds));
                                            }
                                        }
                                        else if (tab.Style == CESEnum_TabStyle.horzList)
                                        {
                                            for (int c = fld.Rng.c1; c <= fld.Rng.c2; c++)
                                            {
                                                cell cell = m_oXlBookData.cells[sheetIndex][row][c - 1];
                                                string oldValFromHash = cell.v;

                                                FldPropBind(sheetIndex, row, c - 1, readOnlyFld ? new List<string>() : null, 0, 0, !string.IsNullOrEmpty(fillFlds));
                                            }
                                        }

                                    }
                                }
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void ProcTransData_(ref string sChangedFlds, string lastRepref, string lastKK, ref bool bNoClearDetail, Dictionary<string, ArrayList> TransPara)
        {
            // Kept fields are copied only for a new, non-linked book saved from a record of the
            // same template, with both the previous template id and the previous kk set.
            if ((!thisBook.IsLink && thisBook.IsNew) && (!string.IsNullOrWhiteSpace(lastRepref) && !string.IsNullOrWhiteSpace(lastKK)) && lastRepref == thisBook.RtId && lastKK.Length > 0)  //复制时另存为时保持不变字段的取值
            {
                noClear(lastKK, thisBook.kk, ref bNoClearDetail, ref sChangedFlds);
            }
            // Passed-in values are applied after the kept-field copy, so they take priority over
            // copied values on common tables.
            if (thisBook.hasTransData || thisBook.IsLink)  //加载传入参数
            {
                if (TransPara != null)
                    TransData(TransPara, ref sChangedFlds, thisBook.kk);
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private bool noClear(string sLastKK, string kk, ref bool bNoClearDetail, ref string changedFlds)
        {
            Dictionary<string, string> hsChgFlds = new Dictionary<string, string>();//报表对应修改字段
            string[] sChgFlds;//明细子表对应修改字段
            string sqlFmtNoClear = "";
            cESParams sqlParam = new cESParams();
            string strChgFlds;//修改的字段列表，逗号分隔
            string sChgFldsJZ;//修改的字段列表，逗号为分隔符
            string fldName;
            ESRtField fld;
            string selFlds, tabName, sql, chgFlds;//新增数据时，指向新汇总记录的字段
            IESRecordset rs = null;
            int headMarkEnd;
            int headMarkIndex;

            if (changedFlds.Length > 0)  //将修改的字段转换为hash表结构
            {
                foreach (string s in changedFlds.Split(';'))
                {
                    // Each entry must be "table:fields"; an entry with no colon throws, and a
                    // repeated table name throws on Add.
                    hsChgFlds.Add(s.Split(':')[0], s.Split(':')[1]);
                }
            }

            try
            {
                m_oLocalDba.BeginTrans();
                // Three empty slots, indexed by a field's HeadMark: 0 head rules, 1 detail head
                // rules, 2 detail body rules; a HeadMark outside 0..2 throws.
                sChgFldsJZ = ",,";//0:表头规则对应修改的字段 1：明细表头规则对应修改的字段 2：明细表正文规则对应修改的字段
                sChgFlds = sChgFldsJZ.Split(',');
                for (int idx = 0; idx < m_oESTabs.Count; idx++)//循环所有数据表，准备拆分要复制的字段
                {
                    ESRtTable tab = m_oESTabs[idx];
                    sChgFlds = sChgFldsJZ.Split(',');
                    selFlds = "";
                    strChgFlds = "";
                    tabName = "T" + tab.Id;
                    //需要在数据模版中设置需要不变的字段，复制KK时，数据不变；增加字段报表属性：noClear
                    for (int idx1 = 0; idx1 < tab.Fields.Count; idx1++)
                    {
                        fld = tab.Fields[idx1];
                        if (fld.NoClear)
                        {
                            fldName = "F" + fld.Id;
                            if (tab.Style == CESEnum_TabStyle.common)
                            {
                                sqlFmtNoClear = "select " + fldName + " from " + tabName + " where kk='" + sLastKK.Replace("'", "''") + "'";
                                rs = m_oLocalDba.ExecQuery(sqlFmtNoClear, sqlParam);
                                using (rs)
                                {
                                    // The value is copied only when the previous record holds a
                                    // non-empty value, so an empty kept field does not blank the
                                    // new one.
                                    if (rs.get_fields(0) != "")
                                    {
                                        sql = "update @t set @f=(select @f from @t where kk='@kk0') where kk='@kk1' ";
                                        sql = sql.Replace("@t", tabName);
                                        sql = sql.Replace("@f", fldName);
                                        sql = sql.Replace("@kk0", sLastKK.Replace("'", "''"));
                                        sql = sql.Replace("@kk1", kk.Replace("'", "''"));
                                        m_oLocalDba.ExecSql(ref sql, sqlParam);
                                    }
                                }
                            }
                            Pubfunc.f_appItemToList(fldName, ref selFlds, ",", false);
                            Pubfunc.f_appItemToList(fldName, ref strChgFlds, ",", false);
                            if (tab.Style == CESEnum_TabStyle.stable)
                            {
                                Pubfunc.f_appItemToList(fldName, ref sChgFlds[fld.HeadMark], ",", false);
                            }
                        }
                    }
                    //增加处理，当为明细表时，只要有一个字段需要处理，需要复制整条记录
                    if (tab.Style != CESEnum_TabStyle.common && selFlds.Length > 0)
                    {
                        bNoClearDetail = true;
                        // Stable tables are stored as three sub-tables T{id}_0.._2, so the loop
                        // covers all three; other detail tables use one pass over T{id}.
                        headMarkEnd = tab.Style == CESEnum_TabStyle.stable ? 2 : 0;
                        for (headMarkIndex = 0; headMarkIndex <= headMarkEnd; headMarkIndex++)
                        {
                            if (tab.Style == CESEnum_TabStyle.stable)
                            {
                                // For stable tables the field list is replaced by the list
                                // gathered for that sub-table, so an empty slot is skipped.
                                selFlds = sChgFlds[headMarkIndex];
                                tabName = "T" + tab.Id + "_" + headMarkIndex;
                            }
                            if (!string.IsNullOrEmpty(selFlds))
                            {
                                selFlds = "rn," + selFlds;
                                if (tab.Style == CESEnum_TabStyle.stable && headMarkIndex == 0)
                                {
                                    selFlds = "cn," + selFlds;
                                }
                                sqlFmtNoClear = "insert into @t (kk,@f) select '@kk1',@f from @t where kk='@kk0' ";
                                sqlFmtNoClear = sqlFmtNoClear.Replace("@t", tabName);
                                sqlFmtNoClear = sqlFmtNoClear.Replace("@f", selFlds);
                                sqlFmtNoClear = sqlFmtNoClear.Replace("@kk0", sLastKK.Replace("'", "''"));
                                sqlFmtNoClear = sqlFmtNoClear.Replace("@kk1", kk.Replace("'", "''"));
                                m_oLocalDba.ExecSql(ref sqlFmtNoClear, sqlParam);
                            }
                        }
                    }
                    if (strChgFlds.Length > 0)
                    {
                        if (hsChgFlds.ContainsKey(tabName))
                        {
                            chgFlds = hsChgFlds[tabName];
                            Pubfunc.f_mergeSet(chgFlds, ref strChgFlds, ',');
                            hsChgFlds[tabName] = strChgFlds;
                        }
                        else
                        {
                            hsChgFlds.Add(tabName, strChgFlds);
                        }
                    }
                }
                // Any failure rolls back every copy, and the exception is not passed on; the
                // changed-field list is still rebuilt and true is still returned.
                m_oLocalDba.CommitTrans();
            }
            catch (Exception ex)
            {
                m_oLocalDba.RollbackTrans();
            }
            // The merged per-table field lists are written back as "table:f1,f2;..." for the
            // caller.
            if (hsChgFlds.Count > 0)  //将修改的字段的hash表结构转换为字符串
                changedFlds = joinHash(ref hsChgFlds, ";", ":", true);
            return true;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Looks a field up by numeric id or by name across all tables and returns the first match;
        /// any group prefix before the dot is not used in the match. The out table is only set when
        /// a field is found, so on null it keeps its old value.
        /// </summary>
        public ESRtField GetFldObj(string FldName, ESRtTables tabs, ref ESRtTable tab)
        {
            string tabGroup = "";
            string fldName = "";
            if (FldName.IndexOf('.') > 0)
            {
                tabGroup = FldName.Split('.')[0];
                fldName = FldName.Split('.')[1];
            }
            else
            {
                fldName = FldName;
            }
            ESRtTable tabOut = null;
            ESRtField fldOut = null;

            for (int i = 0; i < tabs.Count; i++)
            {
                for (int j = 0; j < ((List<ESRtField>)((List<ESRtTable>)tabs)[i].Fields).Count; j++)
                {
                    if (Pubfunc.IsNumeric(fldName))
                    {
                        if (((List<ESRtField>)((List<ESRtTable>)tabs)[i].Fields)[j].Id.ToString() == fldName)
                        {
                            tabOut = ((List<ESRtTable>)tabs)[i];
                            fldOut = ((List<ESRtField>)((List<ESRtTable>)tabs)[i].Fields)[j];
                            break;
                        }
                    }
                    else
                    {
                        if (((List<ESRtField>)((List<ESRtTable>)tabs)[i].Fields)[j].Name == fldName)
                        {
                            tabOut = ((List<ESRtTable>)tabs)[i];
                            fldOut = ((List<ESRtField>)((List<ESRtTable>)tabs)[i].Fields)[j];
                            break;
                        }
                    }
                }
                if (tabOut != null)
                    break;
            }

            if (fldOut == null)
            {
                return null;
            }
            else
            {
                tab = tabOut;
                return fldOut;
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Writes passed-in values into the local tables in one transaction: common-table fields
        /// are updated in the current row, detail-table fields are grouped per table and inserted
        /// as new rows. Each key is a field name or id, optionally prefixed by a group and a dot;
        /// each list holds one value per line.
        /// </summary>
        private void TransData(Dictionary<string, ArrayList> TransPara, ref string changedFlds, string kk)
        {
            Dictionary<string, string> hsChgFlds = new Dictionary<string, string>();//报表对应修改字段
            Dictionary<string, string> hsTransFlds = new Dictionary<string, string>();//外部传入修改的字段
            string strChgFlds, key, sTransFlds, sTabName, fldName, sqlFmt;
            string[] params2;
            object pramValue;
            string insertFlds, fldsValue;
            int lineCount;
            int iDis;
            int iLine;
            int serRow, serColumn;
            ESRtField fld;
            ESRtTable tab = new ESRtTable();


            if (changedFlds.Length > 0)  //将修改的字段转换为hash表结构
            {
                foreach (string s in changedFlds.Split(';'))
                {
                    hsChgFlds.Add(s.Split(':')[0], s.Split(':')[1]);
                }
            }

            bool bBegin = false;
            try
            {
                bBegin = m_oLocalDba.BeginTrans();
                cESParams pPms = new cESParams();
                foreach (string fldName2 in TransPara.Keys)
                {
                    if (fldName2 == "")
                        continue;
                    // An unknown field name returns null, and the later dereference throws and
                    // rolls back everything.
                    fld = GetFldObj(fldName2, m_oESTabs, ref tab);
                    pramValue = TransPara[fldName2][0];

                    sTabName = "T" + tab.Id;
                    sTransFlds = "F" + fld.Id;
                    if (tab.Style == CESEnum_TabStyle.stable)
                    {
                        sTabName = sTabName + "_" + fld.HeadMark;
                    }
                    if (tab.Style == CESEnum_TabStyle.common)
                    {
                        // Empty or null values are not written, so they never clear an existing
                        // common-table value, but the field is still reported as changed.
                        if (pramValue != null && pramValue.ToString() != "")
                        {
                            //传入参数
                            sqlFmt = "update " + sTabName + " set " + sTransFlds + "='" + pramValue.ToString().Replace("'", "''") + "' where kk='" + kk.Replace("'", "''") + "' ";
                            m_oLocalDba.ExecSql(ref sqlFmt, pPms);
                        }
                    }
                    else
                    {
                        if (hsTransFlds.ContainsKey(sTabName))
                        {
                            hsTransFlds[sTabName] = hsTransFlds[sTabName] + "," + fldName2;

                        }
                        else
                        {
                            hsTransFlds.Add(sTabName, fldName2);
                        }
                    }
                    key = sTabName;
                    if (hsChgFlds.ContainsKey(key))
                    {
                        strChgFlds = hsChgFlds[key];
                        Pubfunc.f_appItemToList(sTransFlds, ref strChgFlds, ",", false);
                        hsChgFlds[key] = strChgFlds;
                    }
                    else
                    {
                        hsChgFlds.Add(key, sTransFlds);
                    }
                }
                if (hsChgFlds.Count > 0)  //将修改的字段的hash表结构转换为字符串
                    changedFlds = joinHash(ref hsChgFlds, ";", ":", true);

                // When only common-table fields were passed there is nothing to insert, so the
                // work is committed here.
                if (hsTransFlds.Count == 0)
                {
                    if (bBegin) m_oLocalDba.CommitTrans();
                    return;
                }

                foreach (string key2 in hsTransFlds.Keys)
                {
                    ESRtField fldGrp;
                    insertFlds = "";
                    fldsValue = "";
                    sTabName = key2;
                    tab = m_oESTabs.Item(key2);
                    params2 = hsTransFlds[key2].Split(',');

                    // Every field sent to one table is written for as many lines as the first
                    // field of that table has values; a later field with fewer values makes the
                    // index at the value lookup go out of range.
                    lineCount = TransPara[params2[0]].Count;
                    for (iDis = 0; iDis < params2.Length; iDis++)
                    {
                        fldName = params2[iDis];
                        fldGrp = GetFldObj(fldName, m_oESTabs, ref tab);
                        if (iDis == 0)
                        {
                            insertFlds = "kk,rn";
                            if (tab.Style == CESEnum_TabStyle.stable && fldGrp.HeadMark == 0)
                            {
                                insertFlds = insertFlds + ",cn";
                            }
                        }
                        insertFlds = insertFlds + ",F" + fldGrp.Id;
                    }

                    int Arrangement; // 若定义了一个矩阵明细表的多个字段，这里是比第一个字段子表之后的子表的行数多多少倍，比如1列的明细子表之后的2列子表的行数
                    Arrangement = 1;
                    // For a sub-table key ending in "_0", the column count is taken from the value
                    // count of the first field passed for the matching "_2" sub-table; if no field
                    // of that "_2" sub-table was passed, the lookup throws and the whole
                    // transaction rolls back.
                    if (key2.EndsWith("_0"))
                        Arrangement = TransPara[hsTransFlds[key2.Substring(0, key2.Length - 2) + "_2"].Split(',')[0]].Count;

                    for (iLine = 1; iLine <= lineCount; iLine++)
                    {
                        for (iDis = 0; iDis < params2.Length; iDis++)
                        {
                            fldName = params2[iDis];
                            fldGrp = GetFldObj(fldName, m_oESTabs, ref tab);
                            serRow = iLine;
                            serColumn = 1;
                            if (tab.Style == CESEnum_TabStyle.stable && fldGrp.HeadMark == 0)
                            {
                                // A matrix detail sub-table spreads the flat value list over rows
                                // of Arrangement columns; with Arrangement 3, item 5 (iLine 5)
                                // lands at row 2, column 2.
                                serRow = (iLine - 1) / Arrangement + 1;
                                serColumn = (iLine - 1) % Arrangement + 1;
                            }
                            if (iDis == 0)
                            {
                                fldsValue = "'" + kk.Replace("'", "''") + "', " + serRow;
                                if (tab.Style == CESEnum_TabStyle.stable && fldGrp.HeadMark == 0)
                                {
                                    fldsValue = fldsValue + ", " + serColumn;
                                }
                            }
                            pramValue = TransPara[fldName][iLine - 1];
                            fldsValue = fldsValue + ", '" + Convert.ToString(pramValue).Replace("'", "''") + "'";
                        }
                        sqlFmt = "insert into @t1(@f1) values( @f0 )";
                        sqlFmt = sqlFmt.Replace("@t1", sTabName);
                        sqlFmt = sqlFmt.Replace("@f1", insertFlds);
                        sqlFmt = sqlFmt.Replace("@f0", fldsValue);
                        m_oLocalDba.ExecSql(ref sqlFmt, pPms);
                    }
                }
                if (bBegin) m_oLocalDba.CommitTrans();
            }
            catch (Exception ex)
            {
                // Errors are swallowed after rollback; the caller does not see that passed-in
                // values were lost.
                if (bBegin) m_oLocalDba.RollbackTrans();
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Sets up the page view: works out print permission, marks locked and hidden fields,
        /// attaches css and format styles, gathers rule input variables and the linked fields. Any
        /// error is rethrown with only its message.
        /// </summary>
        public void ProcView_(ref XmlElement inputsRoot, bool bNoClearDetail, string sLockFlds, string sHideFlds)
        {
            try
            {
                if (thisBook.canPrintCase)  //打印权限
                {
                    cWorkflowRepo wfRepo = new cWorkflowRepo();
                    wfRepo.Connect(m_oLocalDba);
                    // With a work item, printing follows the current task's setting for read-only
                    // or edit mode; without one, it follows the last completed task, and stays
                    // unchanged if there is none.
                    if (!string.IsNullOrWhiteSpace(thisBook.WiId))
                    {
                        cWfTask wfTask = wfRepo.GetOneTask(thisBook.wftId);
                        if (wfRepo.ErrNumber != 0) this.EchoErr(wfRepo);
                        if (thisBook.IsReadOnly)
                            thisBook.canPrintCase = wfTask.PrtReadEnabled;
                        else
                            thisBook.canPrintCase = wfTask.PrtEnabled;
                    }
                    else
                    {
                        wfRepo.Connect(m_conn);
                        cWfTask lastDoneTask = wfRepo.GetLastCompleteTask(thisBook.RcId);
                        if (wfRepo.ErrNumber != 0) this.EchoErr(wfRepo);
                        if (lastDoneTask != null)
                            thisBook.canPrintCase = lastDoneTask.PrtReadEnabled;
                    }

                }
                // Print properties are loaded only when printing is still allowed after the task
                // check.
                if (thisBook.canPrintCase)  //打印权限
                {
                    ESSheetPropRepo sProRepo = new ESSheetPropRepo();
                    sProRepo.Connect(m_conn);
                    sProRepo.Init(thisBook.RtId);
                    sProRepo.Load();
                    if (!string.IsNullOrEmpty(sProRepo.Prop()))
                    {
                        thisBook.PrintProp = sProRepo.Prop();
                    }
                }

                XmlElement tsNode = moTpRoot.SelectSingleNode("ts") as XmlElement;
                case_setArea(ref tsNode, sLockFlds, sHideFlds, thisBook.IsReadOnly, thisBook.bWiIsReadOnly);

                XmlElement cssNode = moTpRoot.SelectSingleNode("WebContent/css") as XmlElement;
                if (cssNode != null)
                {
                    setFldCss(ref tsNode, ref cssNode);
                }

                XmlNode chartsNode = moTpRoot.SelectSingleNode("WebContent/charts");
                XmlNode bkgNode = moTpRoot.SelectSingleNode("WebContent/bk");

                XmlElement stsNode = moTpRoot.SelectSingleNode("WebContent/sts") as XmlElement;

                setFldFormat(ref stsNode, ref tsNode);

                GetInputParaInRules(ref inputsRoot);
                thisBook.LinkFlds = GetLinkFlds();

            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }

        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private string GetLinkFlds()
        {
            string sOut = "";
            for (int i = 0; i < m_oESTabs.Count; i++)
            {
                ESRtTable tab = m_oESTabs.Item(i);
                for (int j = 0; j < ((List<ESRtField>)tab.Fields).Count; j++)
                {
                    ESRtField fld = tab.Fields.Item(j);
                    if (fld.LinkType != Enum_LinkType.NoExecLink)
                    {
                        Pubfunc.f_appItemToList(fld.Id.ToString(), ref sOut, ",", false);
                    }
                }
            }
            return sOut;
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private void setFldCss(ref XmlElement tsNode, ref XmlElement cssNode)
        {
            if (cssNode == null)
                return;
            // Only style groups with a non-empty flds list are used; ids with no field node are
            // skipped.
            XmlNodeList xlParentNodes = cssNode.SelectNodes("xl[@flds!='']");
            string xlCssId = "";
            string flds = "";
            string[] fldStyles;
            foreach (XmlElement xlParentNode in xlParentNodes)
            {
                xlCssId = xlParentNode.Attributes["id"].Value;
                flds = xlParentNode.GetAttribute("flds");
                fldStyles = flds.Split(',');
                for (int i = 0; i < fldStyles.Length; i++)
                {
                    XmlNode fldNode = tsNode.SelectSingleNode("t/f[@i='" + fldStyles[i] + "']");
                    if (fldNode != null)
                    {
                        Util.SetAttribute(fldNode, "xl", xlCssId);
                    }
                }
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private void setFldFormat(ref XmlElement stsRoot, ref XmlElement tsNode)
        {
            if (stsRoot == null)
                return;
            string styId;
            string flds;
            string[] fldStyles;
            foreach (XmlElement stsNode in stsRoot.SelectNodes("st[@flds!='']"))
            {
                styId = stsNode.Attributes["id"].Value;
                flds = stsNode.GetAttribute("flds");
                fldStyles = flds.Split(',');
                for (int i = 0; i < fldStyles.Length; i++)
                {
                    XmlNode fldNode = tsNode.SelectSingleNode("t/f[@i='" + fldStyles[i] + "']");
                    // Unlike css, a format group naming a field absent from the tree passes a null
                    // node on.
                    Util.SetAttribute(fldNode, "st", styId);
                }
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Replaces inputsRoot with a new element holding one InputVars node per query rule that
        /// has inputs, each input given as "name:type".
        /// </summary>
        private void GetInputParaInRules(ref XmlElement inputsRoot)
        {
            XmlDocument doc = new XmlDocument();
            inputsRoot = doc.CreateElement("allInputVars");
            cRuleAgent ruleAgent = new cRuleAgent();
            for (int i = 0; i < m_oRuleQrys.Count; i++)
            {
                cRuleQry ruleQry = m_oRuleQrys[i];
                string sInput = ruleAgent.getInputVar(ruleQry.RuleSpec, null);
                if (!string.IsNullOrWhiteSpace(sInput))
                {
                    XmlElement inputsNode = doc.CreateElement("InputVars");
                    inputsRoot.AppendChild(inputsNode);
                    inputsNode.SetAttribute("id", ruleQry.RuleId);
                    inputsNode.SetAttribute("rulename", ruleQry.RuleName);
                    string[] inputStrs = sInput.Split(',');
                    for (int j = 0; j < inputStrs.Length; j++)
                    {
                        XmlElement inputNode = doc.CreateElement("InputVar");
                        int dotIndex = inputStrs[j].IndexOf(":");
                        // An input without a colon makes IndexOf return -1 and Substring throw.
                        string sInputName = inputStrs[j].Substring(0, dotIndex);
                        string sbt = inputStrs[j].Substring(dotIndex + 1);
                        inputNode.SetAttribute("name", sInputName);
                        inputNode.SetAttribute("bt", sbt);
                        inputsNode.AppendChild(inputNode);
                    }
                }
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private void case_setArea(ref XmlElement tsNode, string sLockFlds, string sHiddenFlds, bool isReadOnly, bool wiReadOnly = false)
        {
            string sLockFldIds = ",";
            // A read-only work item locks every field, whatever the lock list holds.
            if (wiReadOnly)
            {
                XmlNodeList fldNodes = tsNode.SelectNodes("t/f");
                foreach (XmlElement fldNode in fldNodes)
                {
                    fldNode.SetAttribute("s", "-1");
                }
            }
            // Explicit lock fields are applied only when the book itself is not read-only.
            if (!isReadOnly && !string.IsNullOrWhiteSpace(sLockFlds) && sLockFlds.Length > 0)
            {
                //xpath的contains第一个参数必须是确定节点值，第二个位置则可变
                XmlNodeList fldNodes = tsNode.SelectNodes("t/f[contains('," + sLockFlds + ",',concat(',',@i,','))]");
                foreach (XmlElement fldNode in fldNodes)
                {
                    fldNode.SetAttribute("s", "-1");
                }
            }
            if (sHiddenFlds != null && sHiddenFlds.Length > 0)
            {
                string[] sFldGrp = sHiddenFlds.Split(';');
                if (sFldGrp.Length > 0)
                {
                    for (int i = 0; i < sFldGrp.Length; i++)
                    {
                        if (sFldGrp[i].Length > 0)
                        {
                            // Each hidden group is "name:ids"; only the part after the first colon
                            // is kept. A group with no colon keeps the whole text, since IndexOf
                            // returns -1 and the substring then starts at 0.
                            sLockFldIds = sLockFldIds + sFldGrp[i].Substring(sFldGrp[i].IndexOf(":") + 1) + ",";
                        }
                    }
                }
                //xpath的contains第一个参数必须是确定节点值，第二个位置则可变
                XmlNodeList fldNodes = tsNode.SelectNodes("t/f[contains('" + sLockFldIds + "',concat(',',@i,','))]");
                foreach (XmlElement fldNode in fldNodes)
                {
                    fldNode.SetAttribute("s", "-3");
                }
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private void GetProtectSheetInfo(string rtId, cTmpProp prop)
        {
            string sProtectSheetIds = "";

            // "*" means every sheet is protected; for partial protection the protected sheet ids
            // are read as a comma list.
            if (prop.ProtectType == CESEnum_ProtectType.allSheet)
                sProtectSheetIds = "*";
            else if (prop.ProtectType == CESEnum_ProtectType.none)
                sProtectSheetIds = "";
            else
            {
                sProtectSheetIds = "";
                cESParams p = new cESParams();
                p.SetText(0, "RtId", rtId);
                p.SetInt(1, "ifProtect", 1);
                IESRecordset rs = m_oLocalDba.SelectTable("es_tmpsheet", "sheetId", p);
                using (rs)
                {
                    while (!rs.eof)
                    {
                        Pubfunc.f_appItemToList(rs.get_fieldsInt(0, 1).ToString(), ref sProtectSheetIds, ",", false);
                        rs.MoveNext();
                    }
                }
            }

            // Formula locking is turned off when the template protects no sheets.
            if (prop.ProtectType == CESEnum_ProtectType.none && prop.LockFormula)
            {
                this.thisBook.LockFormula = false;
            }
            string protectPwd = "";
            if (!string.IsNullOrEmpty(sProtectSheetIds))
            {
                protectPwd = prop.ProtectPwd;
                // With no template password, the session password from the safety store is used;
                // failure to read it throws.
                if (string.IsNullOrEmpty(protectPwd))
                {
                    string pwd = "";
                    ESTmpSafeRepo tmpSafeRepo = new ESTmpSafeRepo();
                    if (this.m_conn.loginInfo.userLinkId > 0)
                    {
                        tmpSafeRepo.Connect(this.m_conn, "ESSystem");
                    }
                    else
                    {
                        tmpSafeRepo.Connect(this.m_conn);
                    }
                    if (!tmpSafeRepo.GetPwd(this.m_conn.loginInfo.sesId, ref pwd))
                    {
                        throw new Exception(tmpSafeRepo.ErrDescription);
                    }
                    protectPwd = pwd;
                }
                this.thisBook.ProtectPwd = protectPwd;
            }
            this.thisBook.ProtectSheetIds = sProtectSheetIds;
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Loads the template, its tables, query and update rules and the user's template rights
        /// into the book settings. Returns false with m_err set when a load fails.
        /// </summary>
        private bool GetTmpDesignInfo(bool onCaseNew, cUserTmpAcl userTmpAcl = null)
        {
            //get rttable & advanced rules & userTmpAcl
            m_oTmp = new cTmp();
            cTmpRepo tmpRepo = new cTmpRepo();
            tmpRepo.Connect(m_conn, "", Util.localDbKey(this.m_conn));
            this.m_oTmp = tmpRepo.GetOne_Local(this.thisBook.RtId, Util.localDbKey(this.m_conn));
            if (tmpRepo.ErrNumber != 0)
            {
                this.m_err = tmpRepo.ErrInfo;
                return false;
            }
            if (!tmpRepo.GetProp_Local(Util.localDbKey(this.m_conn), ref m_oTmp))
            {
                m_err = tmpRepo.ErrInfo;
                return false;
            }
            this.m_oESTabs = new ESRtTables();
            ESRtTableRepo rtRepo = new ESRtTableRepo();
            rtRepo.Connect(m_conn, "", Util.localDbKey(m_conn));
            this.m_oESTabs = rtRepo.GetAll_Local(this.thisBook.RtId, DBHelper.CreateDba2Local(Util.localDbKey(this.m_conn)));

            thisBook.QryOnly = m_oTmp.QryOnly;

            this.thisBook.LockFormula = m_oTmp.Prop.LockFormula;

            if (thisBook.isWps)
            {
                GetProtectSheetInfo(thisBook.RtId, this.m_oTmp.Prop);
            }

            // Attachment fields are turned into rules before the query rules are read, so those
            // rules can be included in the list loaded next.
            AppendAttchFldRule(m_oESTabs);//将附件字段生成成advRule规则

            cRuleQryRepo ruleQryRepo = new cRuleQryRepo();
            ruleQryRepo.Connect(this.m_oLocalDba);
            CESType_FilterRule param = new CESType_FilterRule();
            param.rtIds = thisBook.RtId;
            param.RuleType = ((int)cRuleBase.RULETYPE.RULEQUERY).ToString();
            param.RuleType += "," + ((int)cRuleBase.RULETYPE.RULESELECT).ToString();
            param.RuleType += "," + ((int)cRuleBase.RULETYPE.RULENEWTASK).ToString();
            if (thisBook.wftId > 0) { param.wftId = thisBook.wftId; }
            this.m_oRuleQrys = ruleQryRepo.GetAll(param);
            if (ruleQryRepo.ErrNumber != 0)
            {
                this.m_err = ruleQryRepo.ErrInfo;
                return false;
            }

            this.m_oRuleUpds = new cRules();
            cRuleUpdRepo ruleRepo = new cRuleUpdRepo();
            ruleRepo.Connect(this.m_oLocalDba);
            param = new CESType_FilterRule();
            param.rtIds = thisBook.RtId;
            param.RuleType = "";
            param.SuperRuleType = (byte)cRuleBase.RULETYPE.RULEUPDATE;
            if (this.thisBook.wftId > 0) { param.wftId = this.thisBook.wftId; }

            this.m_oRuleUpds = ruleRepo.GetAll(param);
            if (ruleRepo.ErrNumber != 0)
            {
                this.m_err = ruleRepo.ErrInfo;
                return false;
            }

            cTmp tmp_ = this.m_oTmp;
            // user mytmp privings
            if (userTmpAcl == null)
            {
                cACMgr aclMgr = new cACMgr();
                aclMgr.Connect(this.m_conn, "", "", "");
                // A failed rights lookup is reported but not stopped, so a null userTmpAcl makes
                // the next line throw.
                if (!aclMgr.UserTmpAcl(this.m_conn.loginInfo.userId, this.thisBook.RtId, ref userTmpAcl))
                {
                    this.EchoErr(aclMgr);
                }
            }
            this.thisBook.canPrintCase = userTmpAcl.print;
            this.thisBook.CanDeleteDetails = userTmpAcl.deleteDetail;
            this.thisBook.PopWinOnSave = tmp_.Prop.PopWinOnSave;
            this.thisBook.NoSaveNoPrint = tmp_.Prop.NoSaveNoPrint;
            this.thisBook.PromptPrint = this.thisBook.canPrintCase && (tmp_.Prop.PromptPrint != CESEnum_PromptPrint.none);
            this.thisBook.PromptNext = tmp_.Prop.PromptNext;
            this.thisBook.PromptNextSilent = tmp_.Prop.PromptNextSilent;
            this.thisBook.CheckValid = tmp_.Prop.CheckValid;
            this.thisBook.CheckDataType = tmp_.Prop.CheckDataType;
            this.thisBook.CloseAfterSave = tmp_.Prop.CloseAfterSave;
            this.thisBook.NoPromptAfterSave = tmp_.Prop.NoPromptAfterSave;
            this.thisBook.TimingSave = tmp_.Prop.TimingSave;
            this.thisBook.TimingSaveInterval = tmp_.Prop.TimingSaveInterval;
            this.thisBook.TimingSaveIntervalUnit = (int)tmp_.Prop.TimingSaveIntervalUnit;
            this.thisBook.SelLockedCell = tmp_.Prop.SelLockedCell;
            this.thisBook.SetFormat = tmp_.Prop.SetFormat;
            this.thisBook.SaveFile = tmp_.Prop.SaveFile;

            this.thisBook.LocalUnprotect = tmp_.Prop.LocalUnprotect;
            this.thisBook.NoPaste = tmp_.Prop.NoPaste;
            this.thisBook.PasteVOnly = tmp_.Prop.PasteVOnly;

            this.thisBook.CalculationFormula = tmp_.Prop.CalculationFormula;
            this.thisBook.CalculationFormulaUpd = tmp_.Prop.CalculationFormulaUpd;
            this.thisBook.ProtectType = tmp_.Prop.ProtectType;
            this.thisBook.ForbiddenCopyNew = tmp_.Prop.ForbiddenCopyNew;
            this.thisBook.ForbiddenSearch = tmp_.Prop.ForbiddenSearch;
            thisBook.AutoSaveFillRtfIds = tmp_.Prop.AutoSaveFillRtfIds;


            thisBook.EnableShareDoc = tmp_.Prop.EnableShareDoc;

            thisBook.LockSyncData = tmp_.Prop.LockSyncData;
            thisBook.ExportFileType = tmp_.Prop.ExportFileType;
            thisBook.NoSaveNoExport = tmp_.Prop.NoSaveNoExport;
            thisBook.WebFormCenter = tmp_.Prop.WebFormCenter;
            thisBook.WorkSectionPromptUseType = tmp_.Prop.WorkSectionPromptUseType;
            thisBook.WorkSectionPromptStyle = tmp_.Prop.WorkSectionPromptStyle;

            // Query-only templates never allow export, and protection on export follows the
            // protect type unless local unprotect is allowed.
            if (tmp_.QryOnly)
            {
                this.thisBook.ProtectOnExport = (tmp_.Prop.ProtectType != CESEnum_ProtectType.none);
                if (tmp_.Prop.LocalUnprotect)
                {
                    thisBook.ProtectOnExport = false;
                }
                this.thisBook.ProtectOnExportChg = false;
                this.thisBook.SaveLocal = tmp_.QryOnly && tmp_.Prop.QrySaveLocal;
                this.thisBook.Export = false;
            }
            else
            {
                this.thisBook.ProtectOnExport = tmp_.Prop.ProtectOnExport;
                this.thisBook.ProtectOnExportChg = tmp_.Prop.ProtectOnExportChg;
                this.thisBook.SaveLocal = userTmpAcl.saveLocal;
                this.thisBook.Export = userTmpAcl.export;
                thisBook.WebFillable = m_oTmp.Prop.WebFillable && userTmpAcl.create; //  只有新增权限者
            }

            if (!onCaseNew && this.thisBook.IsReadOnly) { this.thisBook.CanUnLock = userTmpAcl.canUnLock; }
            // Only admins or designers may unprotect, and only when the safety store allows it and
            // the user is one of the template's designers.
            if (this.m_oTmp.Prop.ProtectType != CESEnum_ProtectType.none)
            {
                if (this.m_conn.loginInfo.isAdmin || this.m_conn.loginInfo.isDesigner)
                {
                    ESTmpSafeRepo tmpSafeRepo = new ESTmpSafeRepo();
                    if (this.m_conn.loginInfo.userLinkId > 0)
                    {
                        tmpSafeRepo.Connect(this.m_conn, "ESSystem");
                    }
                    else
                    {
                        tmpSafeRepo.Connect(this.m_conn);
                    }
                    ESTmpSafe q = tmpSafeRepo.GetOne();
                    if (q == null)
                    {
                        throw new Exception(tmpSafeRepo.ErrDescription);
                    }
                    bool allowUnProtect = q.AllowUnprotect;
                    if (allowUnProtect)
                    {
                        tmpRepo.GetDesigners(ref tmp_, tmp_.Name);
                        thisBook.CanUnprotect = Pubfunc.ItemExists(this.m_conn.loginInfo.userId.ToString(), tmp_.DesignerIds, ",");
                    }

                }
            }
            return true;
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private void AppendAttchFldRule(ESRtTables tabs)
        {
            cRuleQryRepo ruleQryRepo = new cRuleQryRepo();
            ruleQryRepo.ConnectLocal(Util.localDbKey(this.m_conn), "");
            ruleQryRepo.ConvertAttchFldToRule(tabs, thisBook.wftId, true, this.DBMSType2);
        }
#endif
    }
}
