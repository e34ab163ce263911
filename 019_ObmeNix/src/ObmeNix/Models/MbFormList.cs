/*
 * Loads one page of case rows for a function (rtId) into an in-memory BOTable and serves them
 * through per-row accessors indexed from 0. GetPage clears the table and re-adds seven fixed
 * system columns. It resolves the function info, the user's template tables and access list, then
 * fetches a recordset. It appends that recordset's data columns and copies each row, mapping
 * system columns to fixed names and building a comma-joined Rc_Desc. Paging figures are filled
 * during the fetch. Only the two-argument constructor sets the connection and state that GetPage,
 * GetLayout, CanNew and GetPicFldPath pass on.
 */
using System;
using System.Runtime.CompilerServices;
using System.Collections.Generic;
using System.Collections;
using System.Web;
using CLDBCommon;
using BriroDor;
using System.Xml;
using System.IO;

/******************
* 顧客－ListQuery
******************/
namespace ObmeNix.Models
{
    /// <summary>
    /// 客戶－ListQuery
    /// </summary>    
    public class MbFormList : ESBaseObj, IESFormList
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// 明細
        /// </summary>
        BOTable m_oDt;
        /// <summary>
        /// 結果筆數
        /// </summary>
        int m_iTotalCount;
        /// <summary>
        /// 總頁數
        /// </summary>
        int m_iPageCount;
        /// <summary>
        /// 每頁筆數
        /// </summary>
        int m_iPageSize;
        /// <summary>
        /// 所在頁
        /// </summary>
        int m_iPageNo;
        /// <summary>
        /// 功能的連結代號
        /// </summary>
        string m_sRtId;
        /// <summary>
        /// 功能標題
        /// </summary>
        string m_sTitle;
        /// <summary>
        /// 清單樣式
        /// </summary>
        MbList m_oLayout;

        /// <summary>
        /// 欄位格式
        /// </summary>
        Hashtable m_hFldFormat;

        /// <summary>
        /// 連線資料
        /// </summary>
        ESWeb10.ESWeb10.connInfo thisConn;

        /// <summary>
        /// Connection state, taken from connInfo.m_stateForEsCore3 in the two-argument constructor
        /// and passed to every repository and core object used here.
        /// </summary>
        CESTypeConnState m_st;

        CESTypeConnState theSt
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.m_st;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.m_st = value;
            }
        }

        /// <summary>
        /// Page size defaults to 20 rows. The function code passed in is the only required value.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public MbFormList(string rtId)
        {
            this.m_oDt = new BOTable();
            m_iPageSize = 20;
            m_sRtId = "";
            m_sTitle = "";
            this.m_hFldFormat = new Hashtable();
            this.thisConn = default(ESWeb10.ESWeb10.connInfo);
            this.m_st = default(CESTypeConnState);
            m_sRtId = rtId;
        }

        /// <summary>
        /// Chains to the one-argument constructor for defaults, then stores the connection and its
        /// state.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public MbFormList(string rtId, ESWeb10.ESWeb10.connInfo conn) : this(rtId)
        {
            this.thisConn = conn;
            this.theSt = this.thisConn.m_stateForEsCore3;
        }

        #region "屬性"
        /// <summary>
        /// 代號
        /// </summary>
        public string RtId
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return m_sRtId;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                m_sRtId = value;
            }
        }
        /// <summary>
        /// 名稱
        /// </summary>
        public string Title
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.m_sTitle;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.m_sTitle = value;
            }
        }
        /// <summary>
        /// 查詢條件代號 foo=條件或foo=條件與foo=條件
        /// </summary>
        string m_sFilter;

        /// <summary>
        /// Also set by GetPage, so after a page load it returns the filter that page used.
        /// </summary>
        public string filter
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.m_sFilter;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.m_sFilter = value;
            }
        }

        /// <summary>
        /// TotalCount, PageCount and PageNo change only inside GetPage, where the fetch fills them
        /// through ref arguments.
        /// </summary>
        public int TotalCount
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.m_iTotalCount;
            }
        }

        /// <summary>
        /// Counts rows in the loaded page only, not the whole result.
        /// </summary>
        public int ItemCount
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.m_oDt.RecordNum;
            }
        }

        public int PageCount
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.m_iPageCount;
            }
        }

        public int PageNo
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.m_iPageNo;
            }
        }

        /// <summary>
        /// Read by GetPage when it fetches, so a new size takes effect on the next GetPage call.
        /// </summary>
        public int PageSize
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.m_iPageSize;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.m_iPageSize = value;
            }
        }
        #endregion
        /// <summary>
        /// 案別編號
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string RcId(int i)
        {
            // The check lets the method return "" rather than fail when the column is absent.
            // After GetPage, _Reset has always added Rc_Id.
            if (this.m_oDt.Flds.ContainsKey("Rc_Id"))
            {
                return this.m_oDt.GetFldText("Rc_Id", i);
            }
            return "";
        }
        /// <summary>
        /// 工作代號
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string WiId(int i)
        {
            if (this.m_oDt.Flds.ContainsKey("Wi_Id"))
            {
                return this.m_oDt.GetFldText("Wi_Id", i);
            }
            return "";
        }

        /// <summary>
        /// Rc_Desc holds the comma-joined data values that GetPage builds for each row.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string RcDesc(int i)
        {
            if (this.m_oDt.Flds.ContainsKey("Rc_Desc"))
            {
                return this.m_oDt.GetFldText("Rc_Desc", i);
            }
            return "";
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool CanUpdate(int i)
        {
            // True only when the column exists and the row's value reads as the integer 1; 0 or
            // any other number gives false.
            return this.m_oDt.Flds.ContainsKey("Rc_CanUpdate") && this.m_oDt.GetFldValue<int>("Rc_CanUpdate", i, false) == 1;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool CanDelete(int i)
        {
            return this.m_oDt.Flds.ContainsKey("Rc_CanDelete") && this.m_oDt.GetFldValue<int>("Rc_CanDelete", i, false) == 1;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool CanUndo(int i)
        {
            return this.m_oDt.Flds.ContainsKey("Wi_CanUndo") && this.m_oDt.GetFldValue<int>("Wi_CanUndo", i, false) == 1;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool CanWatchWfProc(int i)
        {
            return this.m_oDt.Flds.ContainsKey("Wi_CanWatchWfProc") && this.m_oDt.GetFldValue<int>("Wi_CanWatchWfProc", i, false) == 1;
        }

        /// <summary>
        /// 可否作業
        /// </summary>
        public bool CanNew
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Queried live each time through the web core instance, for this function code and
                // the logged-in user id from the connection state.
                return ESWeb10.ESWeb10.IESWebCore.GetInstance().UserCanNewCase(m_st, this.m_sRtId, m_st.loginInfo.userId);
            }
        }
        /// <summary>
        /// 欄位 raw資料
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="i"></param>
        /// <returns>欄位值</returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string FldValue(string fldName, int i)
        {
            // Returns the stored text without the formatting FldFormat applies.
            return this.m_oDt.GetFldText(fldName, i);
        }
        /// <summary>
        /// 欄位 格式化
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="value"></param>
        /// <returns>欄位值</returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string FldFormat(string fldName, string value)
        {
            // Applies a per-field format only when m_hFldFormat holds an XML definition for the
            // field and the value is non-empty. It then removes a preview-link prefix from link
            // fields.
            Hashtable hashtable = new Hashtable();
            string formatted = value;
            string msg = "";
            XmlDocument xmlDocument = new XmlDocument();
            // With no resolver, the format XML is parsed without fetching any external resources
            // it references.
            xmlDocument.XmlResolver = null;
            if (this.m_hFldFormat.ContainsKey(fldName) && !string.IsNullOrEmpty(formatted))
            {
                hashtable.Clear();
                msg = "";
                xmlDocument.LoadXml(this.m_hFldFormat[fldName].ToString());
                // Looks for a direct "colStyle" child of the root. Formatting runs only when its
                // type attribute is "format" and formatStr is non-empty.
                XmlNode xmlNode = xmlDocument.DocumentElement.SelectSingleNode("colStyle");
                if (xmlNode != null && ((XmlElement)xmlNode).GetAttribute("type") == "format" && !string.IsNullOrEmpty(((XmlElement)xmlNode).GetAttribute("formatStr")))
                {
                    CellCustomStyle cellCustomStyle = new CellCustomStyle();
                    formatted = cellCustomStyle.TransForm(formatted, ((XmlElement)xmlNode).GetAttribute("formatStr"), hashtable, ref msg);
                    // TransForm reports problems through msg, and any message is turned into an
                    // exception here, so a bad format never returns silently.
                    if (!string.IsNullOrEmpty(msg))
                    {
                        throw new Exception(msg);
                    }
                }
            }
            // For an ESLink field whose value holds the preview URL, only the leading anchor text
            // up to "key=" is removed. "<a href='./RC8PreView32.aspx?key=K1'>x</a>" becomes
            // "K1'>x</a>".
            if (!string.IsNullOrWhiteSpace(formatted))
            {
                foreach (BOFld fld in this.m_oDt.Flds.Values)
                {
                    if (fld.FldName == fldName && fld.DataType == ESDataTypes.ESLink && formatted.Contains("./RC8PreView32.aspx?key="))
                    {
                        formatted = formatted.Replace("<a href='./RC8PreView32.aspx?key=", "");
                        break;
                    }
                }
            }
            return formatted;
        }
        /// <summary>
        /// 欄位 換載資料
        /// 
        /// 為何要在此，因不須對case主工作項進行update，又要能看到ˋASSIGN欄位的更新結果，即「以分號做為動態的分隔符號」
        /// fldName+rcId => unique FldSource 
        /// 目前只有ASSIGN 欄位；若有ASSIGN以外的欄位，則第一組分號內容即是FldSource值，取代 顯示值
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="i"></param>
        /// <returns>欄位值</returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string FldSource(string fldName, int i)
        {
            return this.m_oDt.GetFldSource(fldName, i);
        }
        /// <summary>
        /// 依池區代號＋工作id取得附件檔位置並複制到路徑上
        /// </summary>
        /// <param name="picNo">池區編號</param>
        /// <returns>Url路徑</returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetPicFldPath(string picNo)
        {
            // An empty number returns "" before HttpContext or the picture store is touched.
            if (string.IsNullOrEmpty(picNo))
            {
                return "";
            }
            string tmpFolder = "";
            // MapPath needs a live HTTP request. Copied files land in the application's Images/tmp
            // folder, and the returned URL points there.
            tmpFolder = HttpContext.Current.Server.MapPath("\\Images\\tmp\\");
            ESCasePic casePic = new ESCasePic();
            // The picture store is connected with the list's state and two empty strings.
            casePic.Connect(this.m_st, "", "");
            Dictionary<string, string> picsToLocal = casePic.GetPicsToLocal(picNo, tmpFolder);
            if (picsToLocal.ContainsKey(picNo))
            {
                // The extension also goes into the query string; for "a1b2.jpg" the result is
                // "/Images/tmp/a1b2.jpg?v=.jpg".
                return "/Images/tmp/" + Path.GetFileName(picsToLocal[picNo]) + "?v=" + Path.GetExtension(picsToLocal[picNo]);
            }
            else
            {
                return "";
            }
        }
        /// <summary>
        /// 自訂欄位內容，目前尚未支援自訂欄位表，但可於app端裝置計算，app支援串連案件；格式 content.Rc_id, content.ASSIGN  【自訂內容比對】
        /// </summary>
        /// /// <param name="contentInnerSpec">要轉換的字串[custom欄位的content]</param>
        /// /// <param name="r">案件編號</param>
        /// <returns>Rc_id from db , Assign 案號</returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetCustomContent(string contentInnerSpec, int r)
        {
            // Replaces each "@fieldBegin@...@fieldEnd@" placeholder with the current row's value.
            // "content.X" reads field X, and any other "prefix.X" reads "rt_X".
            if (string.IsNullOrEmpty(contentInnerSpec))
            {
                return "";
            }
            string content = contentInnerSpec;
            // Both shorthand forms are reduced to bare names in spec, while splitting and
            // replacements below run on the original text.
            string spec = contentInnerSpec.Replace("content.Rc_id", "Rc_id").Replace("content.ASSIGN", "ASSIGN");
            string[] parts = contentInnerSpec.Split(new string[]
            {
                "@fieldBegin@",
                "@fieldEnd@"
            }, StringSplitOptions.None);
            // Splitting on the begin and end markers gives placeholder names at odd positions;
            // "x@fieldBegin@A@fieldEnd@y" style text yields names at index 1, 3 and so on.
            for (int i = 1; i <= parts.Length - 2; i += 2)
            {
                string placeholder = parts[i];
                string fldName;
                if (placeholder.StartsWith("content."))
                {
                    // Only the text between the first and second dot becomes the field name. A
                    // placeholder with no dot makes index [1] throw IndexOutOfRangeException.
                    fldName = placeholder.Split(new char[]
                    {
                        '.'
                    })[1];
                }
                else
                {
                    fldName = "rt_" + placeholder.Split(new char[]
                    {
                        '.'
                    })[1];
                }
                string fldText = this.m_oDt.GetFldText(fldName, r);
                string fldSource = this.m_oDt.GetFldSource(fldName, r);
                // A non-empty field source wins over the text, and only the part after its first
                // ";" is kept: "12;A-001" gives "A-001". A source with no ";" has IndexOf -1, so
                // Substring(0) keeps it whole.
                if (!string.IsNullOrEmpty(fldSource))
                {
                    fldText = fldSource;
                    fldText = fldText.Substring(fldText.IndexOf(";") + 1);
                }
                // Replace handles every occurrence at once, so a placeholder repeated in the text
                // is fully substituted on its first visit.
                content = content.Replace("@fieldBegin@" + placeholder + "@fieldEnd@", fldText);
            }
            return content;
        }
        
        /// <summary>
        /// Strips the first character of fldId and parses the rest as a field number. Non-link
        /// fields, and links with no matching case row, return v unchanged. A match returns v, a
        /// space and "case_label". Any exception, such as a non-numeric id, also falls back to v.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private string GetLinkRealName(cRepCaseRepo repo, ESRtTables rtTbls, string fldId, string v)
        {
            try
            {
                ESRtField rtField = rtTbls.FindFld(int.Parse(fldId.Substring(1)));
                if (rtField.BaseType != CESEnum_BaseType.ftLink)
                {
                    return v;
                }
                IESRecordset caseLinkByLinkNos = repo.GetCaseLinkByLinkNos(v);
                if (caseLinkByLinkNos.eof)
                {
                    return v;
                }
                return v + " " + caseLinkByLinkNos.get_fieldsText("case_label", v);
            }
            catch (Exception)
            {
            }
            return v;
        }
        /// <summary>
        /// 取得一頁清單：表單的清單定義下，滿足條件的案例（每頁 PageSize 筆）
        /// </summary>
        public bool GetPage(int pageNo = 0, string filter = "")
        {
            // Resetting first means a failed call leaves an empty page with only system columns,
            // never rows from an earlier page.
            this._Reset();
            m_sFilter = filter;
            IESRecordset rs = null;
            try
            {
                MbFuncInfo f = new MbFuncInfoRepository(m_st).GetFuncInfoByLinkId(m_sRtId, true);
                // The form's tables with what the user may read of them, as a form opens them.
                cESM esm = new cESM();
                esm.Connect(m_st);
                ESRtTables rtts = null;
                cUserTmpAcl acl = new cUserTmpAcl();
                // The || short-circuits, so GetBenchTmpTable runs only once the function info
                // exists. A missing function reports its code with error number -1.
                if (f == null || !esm.GetBenchTmpTable(ref rtts, ref acl, m_sRtId, m_st.loginInfo.userId, thisConn.m_oUserOption))
                {
                    this.SetErr("MbFormList.GetPage: " + (f == null ? m_sRtId : esm.ErrDescription), -1);
                    return false;
                }
                // The form list definition is read from one of two sources, chosen by whether the
                // function's LinkType is 1.
                MbInventoryList oFormList = new MbInventoryListRepository(m_st, f.LinkType == 1).GetOne(f.FormList, rtts);
                ESMbCore20 mb = new ESMbCore20(m_st, thisConn.localDBKey);
                int sysCols = 0;
                // pageNo, sysCols, m_iPageCount and m_iTotalCount are all passed by ref. The page
                // number stored next is whatever the fetch returned, not necessarily what was
                // asked for.
                rs = mb.GetRepcases(oFormList, m_st, m_sRtId, rtts, ref pageNo, filter, false, ref sysCols, ref m_iPageCount, ref m_iTotalCount, m_iPageSize);
                m_iPageNo = pageNo;
                if (rs == null)
                {
                    // A null recordset with ErrNumber 0 counts as success with an empty page. Only
                    // a nonzero error number makes the call fail.
                    if (mb.ErrInfo.ErrNumber == 0) return true;
                    this.SetErr("MbFormList.GetPage: " + mb.ErrInfo.ErrDescription, mb.ErrInfo.ErrNumber);
                    return false;
                }
                // The recordset's system columns, under the names this list's row accessors read.
                // (Named in any case: the database may hand the names back in lower case.)
                var sys = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) { { "_rcId", "Rc_Id" }, { "_wiId", "Wi_Id" }, { "_upd", "Rc_CanUpdate" },
                    { "_del", "Rc_CanDelete" }, { "_undo", "Rc_CanUndo" }, { "_canWatchWfProc", "Wi_CanWatchWfProc" } };
                // Adds each data column once. "_rowNum", the mapped system names and columns
                // already defined (the fixed ones from _Reset) are skipped.
                for (int i = 0; i < rs.fieldCount; i++)
                {
                    string name = rs.get_fieldName(i);
                    if (!name.Equals("_rowNum", StringComparison.OrdinalIgnoreCase) && !sys.ContainsKey(name) && !m_oDt.Flds.ContainsKey(name))
                        m_oDt.AddField(name, rs.get_fieldType(i));
                }
                // Rows are copied in recordset order, with row indexes from 0 matching the
                // accessors' i.
                for (int row = 0; !rs.eof; row++, rs.MoveNext())
                {
                    string desc = "";
                    for (int i = 0; i < rs.fieldCount; i++)
                    {
                        string name = rs.get_fieldName(i);
                        if (name.Equals("_rowNum", StringComparison.OrdinalIgnoreCase)) continue;
                        object v = rs.get_fields(i);
                        // System values are stored under the fixed names the accessors read and
                        // never go into Rc_Desc.
                        if (sys.ContainsKey(name)) { m_oDt.SetFldValue(sys[name], v, row); continue; }
                        m_oDt.SetFldValue(name, v, row, true);
                        // Only the first fieldCount - sysCols columns feed the description, and
                        // empty values are skipped. Values "A01", "", "Open" give "A01,Open".
                        if (i < rs.fieldCount - sysCols && v != null && v.ToString() != "")
                            desc += (desc == "" ? "" : ",") + v;
                    }
                    m_oDt.SetFldValue("Rc_Desc", desc, row);
                }
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr(ex);
                return false;
            }
            finally
            {
                // Runs on every exit, including the early returns and the catch path, so the
                // recordset is always disposed once fetched.
                if (rs != null) rs.Dispose();
            }
        }
        /// <summary>
        /// Reset
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        void _Reset()
        {
            // Clearing Flds as well as values drops data columns from an earlier query. The seven
            // fixed columns below are re-added so row accessors always find them.
            this.m_oDt.ClearValues();
            this.m_oDt.Flds.Clear();
            this.m_oDt.AddField("Rc_Id", ESDataTypes.ESText, "", "", 0, false, 0, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
            this.m_oDt.AddField("Rc_Desc", ESDataTypes.ESText, "", "", 0, false, 0, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
            this.m_oDt.AddField("Rc_CanUpdate", ESDataTypes.ESNumber, "", "", 0, false, 0, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
            this.m_oDt.AddField("Rc_CanDelete", ESDataTypes.ESNumber, "", "", 0, false, 0, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
            this.m_oDt.AddField("Rc_CanUndo", ESDataTypes.ESNumber, "", "", 0, false, 0, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
            this.m_oDt.AddField("Wi_Id", ESDataTypes.ESText, "", "", 0, false, 0, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
            this.m_oDt.AddField("Wi_CanWatchWfProc", ESDataTypes.ESNumber, "", "", 0, false, 0, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        }
        /// <summary>
        /// 清單樣式
        /// </summary>
        public MbList Layout
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.m_oLayout;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.m_oLayout = value;
            }
        }

        /// <summary>
        /// True only after GetLayout has run or Layout has been set to a non-null value.
        /// </summary>
        public bool HasLayout
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.m_oLayout != null;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void GetLayout()
        {
            // Resolves the function by its code, then loads its FormList entry as a Forms-type
            // list layout.
            MbFuncInfoRepository mbFuncInfoRepository = new MbFuncInfoRepository(this.m_st);
            MbFuncInfo funcInfoByLinkId = mbFuncInfoRepository.GetFuncInfoByLinkId(this.m_sRtId);
            MbListRepository mbListRepository = new MbListRepository(this.m_st);
            this.m_oLayout = mbListRepository.GetOne(funcInfoByLinkId.FormList, (int)CESEnum_MbListType.Forms);
        }

        /// <summary>
        /// Explicit interface implementation that exposes the error state set by SetErr through
        /// IESFormList.
        /// </summary>
        CESError IESFormList.ErrInfo
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return base.ErrInfo;
            }
        }
    }
}
