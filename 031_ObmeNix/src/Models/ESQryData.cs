/*
 * Loads a query view by its standard id, reads its rows one page at a time into an in-memory
 * table, and serves formatted values, picture paths, filled-in text templates, sub-table grids and
 * their JSON to the MVC layer. Build it with a connection and state, then call Init before
 * GetPage, FldValue or GetCustomContent, because Init creates the repository, query and columns
 * they use. GetPage fills m_oDt from a recordset and turns case-type link values into display text
 * through GetLinkRealName. GetSubTabData builds one MbFormTable per sub-table of the second query
 * object into SubTables, which JsonStrDtData then serializes. GetPage and GetSubTabData catch
 * exceptions, record them with SetErr and return false.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web.Mvc;
using System.Security.Cryptography;
using ESWeb10;
using ESWeb10.ESWeb10;
using CLDBCommon;
using ESBaseCore;
using ESCore3;
using Newtonsoft.Json;
using System.Drawing.Imaging;
using System.Xml;


namespace ObmeNix.Models
{
    public class ESQryData : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// Connection state for the picture, layout and second-query repositories; the public
        /// constructor replaces this default instance.
        /// </summary>
        private CESTypeConnState m_oSt = new CESTypeConnState();
        /// <summary>
        /// Its m_stateForEsCore3 drives the main query repository and every case-link repository,
        /// and the whole object is passed to GetQrySubTabData.
        /// </summary>
        private ESWeb10.ESWeb10.connInfo thisConn = new ESWeb10.ESWeb10.connInfo();

        private BOTable m_oDt = new BOTable();  //  主表内容
        /// <summary>
        /// Set only in _Init; GetPage reads both this repository and m_oQry, so it fails if Init
        /// has not succeeded.
        /// </summary>
        private ESQryRepo m_oESQryRepo;
        private cESQry m_oQry;

        /// <summary>
        /// These paging values are written only by GetPage and stay 0 until it succeeds.
        /// </summary>
        private int m_iTotalCount;
        private int m_iPageCount;
        /// <summary>
        /// Used as the divisor in the page count, so it must be positive.
        /// </summary>
        private int m_iPageSize=20;
        private int m_iPageNo;
        private List<string> m_listIndexDescFlds = new List<string>();
        public cESQry Qry20 { get { return m_oQry20; } } // 用新接口取出的查询数据
        private ESQryRepo m_oESQry20Rep;
        private MbList m_oListLayout;
        public MbList ListLayout { get { return m_oListLayout; } }  //  列表窗口的布局，从mb202内容取出

        public bool HasListLayout { get { return m_oListLayout != null; } }  // 是否存在列表布局
        /// <summary>
        /// Starts as an empty query so that Qry20 is never null before Init; _Init replaces it with
        /// the view loaded for user id 0.
        /// </summary>
        private cESQry m_oQry20 = new cESQry(); // 查询视图

        /// <summary>
        /// Maps field id to field name and is filled by _Init through Add, so running Init twice on
        /// one instance throws on the first repeated id.
        /// </summary>
        public Dictionary<int, string> QryFlds = new Dictionary<int, string>();
        /// <summary>
        /// Keyed by sub-table DtId and rebuilt by each call to GetSubTabData.
        /// </summary>
        public Dictionary<int, IESFormTable> SubTables = new Dictionary<int, IESFormTable>();

        public int ObjId { get; set; }
        public string Name { get; set; }
        public int Id { get; set; }    // 查询视图的标准Id

        public int TotalCount { get { return m_iTotalCount; } }
        /// <summary>
        /// Counts the records on the current page, not the total across all pages.
        /// </summary>
        public int ItemCount { get { return m_oDt.RecordNum; } }
        public int PageCount { get { return m_iPageCount; } }
        public int PageNo { get { return m_iPageNo; } }
        public int PageSize { get {return m_iPageSize;}set{m_iPageSize=value;} }
        public List<string> IndexDescList { get { return m_listIndexDescFlds; } }
        public string Filter { get; set; }

        /// <summary>
        /// 取出值，如果是日期型，显示短日期。这一特殊处理是因为表格窗体中，如果显示日期时间，格子会太宽
        /// </summary>
        /// <param name="fldName">字段名称</param>
        /// <param name="i">取出第几个表格记录对应的值</param>
        /// <returns></returns>
        public string FldValue(string fldName,int i)
        {
            // The column is looked up by its lowercased name, the same form _Init and GetPage use.
            // Only datetime columns are reshaped: a value whose time is exactly 00:00:00 comes
            // back as the current culture's short date. A value with any non-zero time, or text
            // that does not parse, falls through to the raw text.
            if (m_oDt.Flds[fldName.ToLower()].DataType == ESDataTypes.esDT_DateTime)
            {
                DateTime d;
                string s = m_oDt.GetFldText(fldName, i);
                if (DateTime.TryParse(s, out d))
                {
                   if(d.Hour==0 && d.Minute==0 && d.Second==0)
                   {
                        return d.ToShortDateString();
                   }
                }
            }
            return m_oDt.GetFldText(fldName, i);
        }

        /// <summary>
        /// 如果有值变化，就会记录值变化的原值。
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="i"></param>
        /// <returns></returns>
        public string FldSource(string fldName, int i)
        {
            // GetCustomContent prefers this recorded original over the current value whenever it
            // is non-empty.
            return m_oDt.GetFldSource(fldName, i);
        }
        /// <summary>
        /// 调用公共代码库  EsPublicWeb的内容，取出图片字段的web相对路径
        /// </summary>
        /// <param name="picNo"></param>
        /// <returns></returns>
        public string GetPicFldPath(string picNo)
        {
            // An empty picture number returns before any connection is made.
            if(string.IsNullOrEmpty(picNo))
                return "";
            // Each call connects a new ESCasePic with the shared state. The returned dictionary
            // maps picture numbers to web paths.
            ESCasePic pic = new ESCasePic();
            pic.Connect(m_oSt, "", "");
            Dictionary<string,string> path_table = pic.GetPicsToLocal(picNo,"pwfile");

            // A number missing from the result gives an empty path.
            if (path_table.ContainsKey(picNo))
            {
                return path_table[picNo];
            }
            return "";
        }

        /// <summary>
        /// 构造函数
        /// </summary>
        private ESQryData()
        {

        }

        /// <summary>
        /// Only stores the connection and state; nothing is loaded until Init.
        /// </summary>
        public ESQryData(connInfo conn, CESTypeConnState st)
        {
            thisConn = conn;
            m_oSt = st;
        }
        /// <summary>
        /// 初始化，要求输入合法的查询视图的 stdId。成功取得
        /// </summary>
        /// <param name="stdId"></param>
        /// <returns></returns>
        private bool _Init(int stdId)
        {
            m_oESQryRepo = new ESQryRepo();
            m_oESQryRepo.Connect( thisConn.m_stateForEsCore3, "", "");
            // Loads the view for the logged-in user's id, whereas the second load below uses user
            // id 0.
            m_oQry = m_oESQryRepo.GetOne(stdId, true, thisConn.m_stateForEsCore3.loginInfo.userId, false);

            // Failure shows up through ErrNumber, not an exception. On failure Id, Name and the
            // columns stay unset.
            if (m_oESQryRepo.ErrNumber != 0)
            {
                this.SetErr(m_oESQryRepo.ErrDescription,m_oESQryRepo.ErrNumber, CESEnum_ErrType.erDps_Sys);
                return false;
            }
            this.Id= stdId;
            this.Name = m_oQry.Name;
            m_oDt.SetTableName(this.Name, "", "", "", "");

            //  加载默认的查询内容
            for (int i = 0; i < m_oQry.FldCount();i++ )
            {
                // Each query field becomes a master-table column typed from its database base
                // type; GetPage fills only columns registered here.
                cESQryFld f=m_oQry.Fld(i);

                // 添加到字段表中
                m_oDt.AddField(f.FldName, DBHelper.GetBaseTypeFromBaseTypeInDB((int)f.BaseType, 1),
                    "", "", 0, false, CESEnum_SysId.cse_Master, false, "", "", 0, false, true, "",
                    0, "", "", false, false, true, true);
                this.QryFlds.Add(f.FldId, f.FldName);
            }
            // The view is loaded a second time through m_oSt, and its sub-tables are what
            // GetSubTabData walks.
            m_oESQry20Rep = new ESQryRepo();
            m_oESQry20Rep.Connect(m_oSt, "", "");
            m_oQry20 = m_oESQry20Rep.GetOne(stdId,true,0,false);
            // Runs last, so a failed layout lookup happens after the main query is already in
            // place.
            GetListLayout(stdId);
            return true;
        }

        /// <summary>
        /// 从fmMbList取出列表结构对象
        /// </summary>
        /// <param name="qryId"></param>
        private void GetListLayout(int qryId)
        {
            MbFuncInfoRepository ri = new MbFuncInfoRepository(m_oSt);
            MbFuncInfo func = ri.GetFuncInfoByLinkId(qryId.ToString());
            MbListRepository r = new MbListRepository(m_oSt);
            // When no function info is linked to the query id, the layout stays null and
            // HasListLayout reports false.
            m_oListLayout = (func == null) ? null : r.GetOne(func.FormList,0);
        }

        /// <summary>
        /// 外部调用
        /// </summary>
        /// <param name="stdId"></param>
        /// <returns></returns>
        public bool Init(int stdId)
        {
            return _Init(stdId);
        }
        /// <summary>
        /// 取出记录。pageNo为从1开始的页码值。暂时未实现排序。
        /// </summary>
        /// <param name="pageNo"></param>
        /// <param name="filter"></param>
        /// <returns></returns>
        public bool GetPage(int pageNo=1,string filter="")
        {
            try
            {
                string errstr = "";
                int iCount = 0;
                // Requests one page by page size and 1-based page number, with no sort and the
                // given filter; iCount receives the row count across all pages.
                IESRecordset oRs = m_oESQryRepo.GetData(m_oQry, ref iCount, ref errstr, m_iPageSize, pageNo, "", "", false, "",
                CESEnum_OrdType.cesNone, filter, 0, 0, "");
                if (m_oESQryRepo.ErrNumber != 0)
                {
                    this.SetErr(m_oESQryRepo.ErrDescription, m_oESQryRepo.ErrNumber, CESEnum_ErrType.erDps_Sys);
                    return false;
                }
                this.m_iTotalCount = iCount;
                // For example, 45 rows at page size 20 give 45/20 = 2.25, rounded up to 3 pages; 0
                // rows give 0 pages.
                this.m_iPageCount = (int)Math.Ceiling((double)m_iTotalCount / (double)m_iPageSize);
                this.m_iPageNo = pageNo;
                // Old values are cleared so rows from a previous page do not linger; the columns
                // themselves stay.
                m_oDt.ClearValues();

                // One case-link repository is opened per page and shared by every cell on it.
                cRepCaseRepo repo = new cRepCaseRepo();
                repo.Connect(thisConn.m_stateForEsCore3, "", "");

                int i = 0;
                // The using block disposes the recordset even when a cell throws.
                using (oRs)
                { 
                    while (!oRs.eof)
                    {
                        for (int j = 0; j < oRs.fieldCount;j++ )
                        {

                            string fldName = oRs.get_fieldName(j);
                            // Recordset columns with no matching lowercase column in m_oDt are
                            // skipped, and a null cell becomes "".
                            if (m_oDt.Flds.ContainsKey(fldName.ToLower()))
                            {
                                string fldValue = (oRs.get_fields(j) == null) ? "" : oRs.get_fields(j).ToString();
                                // The last argument is the link display text, which is empty for
                                // fields that are not case-type.
                                m_oDt.SetFldValue(oRs.get_fieldName(j),
                                    fldValue,
                                    i, false,
                                    GetLinkRealName(repo, m_oQry.Flds, oRs.get_fieldName(j), fldValue));
                            }
                        }
                        // i is the row index within this page and starts at 0.
                        i++;
                        oRs.MoveNext();
                    }
                }
            }
            catch (Exception err)
            {
                this.SetErr(err);
                return false;
            }
            return true;
        }
        /// <summary>
        /// When flds is given, only case-type fields are resolved and all others return empty. With
        /// flds null, as in GetSubTabData, every value is looked up. An unknown link returns the
        /// value itself, a found one returns "案件：" plus its par_lnk text, and any exception returns
        /// the value.
        /// </summary>
        private string GetLinkRealName(cRepCaseRepo repo,cESQryFlds flds, string fldId, string v)
        {
            try
            {
                if (flds != null)
                {
                    cESQryFld cfld=flds.Item(fldId);
                    if (cfld.BaseType != CESEnum_BaseType.cse_CaseType)
                    {
                        return string.Empty;
                    }
                }

                IESRecordset r = repo.GetCaseLinkByLinkNos(v);
                if (r.eof)
                {
                    return v;
                }
                return "案件：" + r.get_fieldsText("par_lnk", v);
            }
            catch (Exception)
            {
                return v;
            }

        }
        /// <summary>
        /// 返回客户自定义的一段内容，将其中的字段值自动替换成实际值。
        /// 字段值是简单的替换，不替换链接案件类型。
        /// </summary>
        /// <param name="contentInnerSpec">格式如：{p1.bdjglx}提示，真的要进行{p1.p13lx}吗？</param>
        /// <param name="r"></param>
        /// <returns></returns>
        public string GetCustomContent(string contentInnerSpec, int r)
        {
            if (string.IsNullOrEmpty(contentInnerSpec))
                return "";
            string s = contentInnerSpec;
            // Both "{p1." and "{p2." collapse to "{p", and the text is split on "{p" and "}".
            // Example: "{p1.a}x" becomes "{pa}x" and splits to "", "a", "x".
            string n = contentInnerSpec.Replace("{p1.", "{p").Replace("{p2.", "{p");
            // For example, "a{p1.x}b{p2.y}c" becomes "a{px}b{py}c", which splits to
            // "a","x","b","y","c"; the field names sit at the odd indexes.
            string[] nArr = n.Split(new string[] { "{p", "}" }, System.StringSplitOptions.None);  // 现在每2个内容表示一个字段值的替换
            // With 5 parts, i takes the values 1 and 3, so trailing literal text is never used as
            // a field name.
            for (int i = 1; i <= nArr.Length - 2; i += 2) // 开始替换
            {
                string fldid = nArr[i];
                string v = this.FldValue(fldid, r);

                string src = this.FldSource(fldid, r);
                if (!string.IsNullOrEmpty(src))
                {
                    v = src;
                    // Only the text after the first '#' is kept; without a '#', IndexOf returns -1
                    // and the whole string stays.
                    v = v.Substring(v.IndexOf("#") + 1);
                }
                // Placeholders are replaced in the original text in both the "{p1." and "{p2." forms.
                s = s.Replace("{p1." + fldid + "}", v).Replace("{p2." + fldid + "}", v);
            }
            return s;
        }

        /// <summary>
        /// 取出指定的查询视图中的指定的关联表的关联字段。
        /// </summary>
        /// <param name="joinCond"></param>
        /// <param name="mainTab"></param>
        /// <returns></returns>
        public List<cESQryFld> GetMainTabConfFld(string joinCond,cESQry mainTab)
        {
            // joinCond is XML whose child elements carry lkFld and mtFld attributes written as
            // "table.field". Either side that names the main table's DtName adds that field, so
            // one element can add two fields, or the same field twice. An empty condition gives an
            // empty list.
            List<cESQryFld> r = new List<cESQryFld>();
            if (!string.IsNullOrEmpty(joinCond))
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(joinCond);
                XmlElement ele;
                string fld = "";
                for (int i = 0; i < doc.DocumentElement.ChildNodes.Count; i++)
                {
                    ele = (XmlElement)doc.DocumentElement.ChildNodes[i];
                    
                    fld = ele.GetAttribute("lkFld");
                    string[] fldArr = fld.Split(new char[] { '.' });
                    if (fldArr[0] == mainTab.Ds.DtName)
                    {
                        cESQryFld cfld = mainTab.Fld(fldArr[1]);
                        if (cfld != null)
                        {
                            r.Add(cfld);
                        }
                    }
                    fld = ele.GetAttribute("mtFld");
                    fldArr = fld.Split(new char[] { '.' });
                    if (fldArr[0] == mainTab.Ds.DtName)
                    {
                        cESQryFld cfld = mainTab.Fld(fldArr[1]);
                        if (cfld != null)
                        {
                            r.Add(cfld);
                        }
                    }

                }

            }
            return r;
        }
        /// <summary>
        /// 先只考虑一个关联表，暂时未考虑多个关联表同时显示的情形。
        /// </summary>
        /// <param name="qryId"></param>
        /// <param name="allFlds">选中的行，表示需要取出的字段id 列表，
        /// 格式为：fldId1︴fldName1|fldId2︴fldName2....，其中︴为特殊的字符
        /// </param>
        /// <returns></returns>
        public bool GetSubTabData(int qryId,string allFlds)
        {

            try
            {
                // paraXml is created once, so fld elements added for earlier sub-tables are still
                // present in the parameter sent for later ones.
                XmlDocument doc = new XmlDocument();
                XmlElement paraXml = doc.CreateElement("selectedFlds");
                paraXml.SetAttribute("ver", "1.0");
                Dictionary<int, string> qryFlds = new Dictionary<int, string>();
                List<cESQryFld> mainTabConfFlds = new List<cESQryFld>();
                // For example, "12︴Amount|15︴Date" gives {12:"Amount", 15:"Date"}. A non-numeric
                // id, a part without ︴, or a repeated id throws and is caught below, so the method
                // returns false.
                foreach (string s in allFlds.Split('|'))
                {
                    int id = int.Parse(s.Split('︴')[0]);
                    qryFlds.Add(id, s.Split('︴')[1]);
                }
                // 取数据
                cRepCaseRepo repo = new cRepCaseRepo();
                repo.Connect(thisConn.m_stateForEsCore3, "", "");
                // Grids from any earlier call are dropped before rebuilding.
                SubTables.Clear();
                for (int i = 0; i < m_oQry20.SubTabs.Count; i++)
                {
                    cESQrySubTab qryTab = m_oQry20.SubTabs[i];

                    // 定义表结构
                    MbFormTable t = new MbFormTable();

                    t.SetTable(qryTab.DtId, qryTab.DtName, true);
                    // Join fields are taken from the second query object, m_oQry20, not from
                    // m_oQry.
                    mainTabConfFlds = GetMainTabConfFld(qryTab.JoinCond, this.m_oQry20);
                    for (int j = 0; j < qryTab.Flds.Count; j++)
                    {
                        cESQryFld f = qryTab.Fld(j);
                        RtFld rtf = new RtFld();
                        rtf.RtfId = f.FldId;
                        // The alias wins over the stored field name when it is set.
                        rtf.FldName = string.IsNullOrEmpty(f.Alias) ? f.FldName : f.Alias;
                        rtf.BaseType = f.BaseType;

                        if (f.BaseType == CESEnum_BaseType.cse_PictureType || f.BaseType == CESEnum_BaseType.cse_CaseType)
                        {
                            rtf.UiProp.InputDsType = CESEnum_InputDsType.locked;
                        }
                        // Set after the lock, so a hidden picture or case field ends up hidden,
                        // not locked.
                        if (f.Hidden)
                        {
                            rtf.UiProp.InputDsType = CESEnum_InputDsType.hidden;
                        }

                        t.AddField(rtf);

                        
                    }
                    // Only join fields whose id was selected in allFlds become fld elements,
                    // carrying the caller's name for them.
                    for (int j = 0; j < mainTabConfFlds.Count(); j++)
                    {
                        if (qryFlds.ContainsKey(mainTabConfFlds[j].FldId))
                        {
                            XmlElement ele = doc.CreateElement("fld");
                            ele.SetAttribute("id", mainTabConfFlds[j].FldId.ToString());
                            ele.SetAttribute("name", qryFlds[mainTabConfFlds[j].FldId]);
                            paraXml.AppendChild(ele);
                        }
                    }
                    // 取出该关联表的数据，再填充到表格ui 中
                    IESRecordset r = ESWeb10.ESWeb10.SimpleQry.GetQrySubTabData(this.thisConn, qryId, qryTab.DtId, paraXml.OuterXml);
                    int rowNo = 0;
                    while (!r.eof)
                    {
                        rowNo = t.AddRow();
                        // Recordset columns are matched to the table's fields by position j, so
                        // the order returned must follow the order fields were added.
                        for (int j = 0; j < r.fieldCount; j++)
                        {
                            string path = "";
                            t.Flds(j).UiProp.Readonly = true;
                            if (t.Flds(j).BaseType == CESEnum_BaseType.cse_PictureType)
                            {
                                // A null picture value is looked up as empty and gives an empty path.
                                path = GetPicFldPath((r.get_fields(j) == null) ? "" : r.get_fields(j).ToString());
                            }
                            string val = (r.get_fields(j) == null) ? "" : r.get_fields(j).ToString();
                            if (t.Flds(j).BaseType == CESEnum_BaseType.cse_CaseType)
                            {
                                path = GetLinkRealName(repo, null, r.get_fieldName(i), val);
                            }
                            // path holds the picture web path or the link display text, and stays
                            // empty for other types.
                            t.SetFldValue(val,
                                r.get_fieldName(j),
                                rowNo,
                                  path);
                        }
                        r.MoveNext();
                    }

                    // A repeated DtId makes Add throw, and the catch turns that into a false
                    // return.
                    SubTables.Add(qryTab.DtId, t);
                }
            }
            catch (Exception err)
            {
                this.SetErr(err);
                return false;
            }
            return true;
        }
        /// <summary>
        /// 将手工添加的关联表内容转成 json 字符串。
        /// </summary>
        /// <returns></returns>
        public string JsonStrDtData()
        {
            Dictionary<string, object> r = new Dictionary<string, object>();
            // Only multi-record tables are serialized, each under the key "grid_" plus its RttId,
            // for example "grid_7".
            foreach(IESFormTable ft in from x in this.SubTables.Values where x.MultiRecords==true select x)
            {
                 Dictionary<string, object> o = new Dictionary<string, object>();
                 // Despite the key name, this value is the record count.
                 o.Add("fldCount", ft.RecordNum);
                 o.Add("summaryFldIds",ft.SummaryFldIds);
                 List<object> arrRcds = new List<object>();
                 for (int i = 0; i < ft.RecordNum; i++)
                 {
                     arrRcds.Add(ft.Record2JsonObj(i,""));
                 }

                 o.Add("records", arrRcds);
                 r.Add("grid_"+ft.RttId.ToString(), o);
            }
            return JsonConvert.SerializeObject(r);
        }

		
    }

}
