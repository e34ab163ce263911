/*
 * Copies a stored query definition into serializable list-based types and uses it to load the sub
 * table data shown with a query record and to resolve links from its fields. Qry20, QrySubTab20
 * and QryFlds20 mirror the main fields, the data source and the sub tables, with lookup helpers.
 * The ESQryData calls depend on each other in order: Init loads the definition into m_oQry20,
 * GetSubTabData builds one MbFormTable per sub table filtered by the main record's join values,
 * and OpenLink reads values from MainTabData or a built sub table row to run the link script and
 * return a result table.
 */
namespace EsWeb.Models
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Text;
    using System.Web;
    using System.Web.SessionState;
    using System.Xml;

    using CLDBCommon;

    using EsWeb.Utility.ESWebCore;

    using ESWeb10;

    using Newtonsoft.Json;

    // 查询配置包含的字段：不包括要过滤什么
    public class QryFlds20 : List<cESQryFld>
    {
        public QryFlds20()
        {
        }
        
        public QryFlds20(IEnumerable<cESQryFld> collection)
        : base(collection)
        {
        }
        
        /// <summary>
        /// First field with this id, or null when none matches.
        /// </summary>
        public cESQryFld ItemById(int fldId)
        {
            return this.FirstOrDefault(t => t.FldId == fldId);
        }
        
        /// <summary>
        /// Exact, case-sensitive match on FldName; aliases are not searched.
        /// </summary>
        public cESQryFld Item(string fldName)
        {
            return this.FirstOrDefault(t => t.FldName == fldName);
        }
    }

    // 查询子表信息
    public class QrySubTab20
    {
        public QrySubTab20()
        {
        }
        
        /// <summary>
        /// Fields are copied into a new list, so adding or removing here leaves tab.Flds unchanged.
        /// </summary>
        public QrySubTab20(cESQrySubTab tab)
        {
            this.Flds = new QryFlds20(tab.Flds);
            this.DtId = tab.DtId;
            this.DtName = tab.DtName;
            this.JoinCond = tab.JoinCond;
        }
        
        public QryFlds20 Flds { get; set; }
        
        public int DtId { get; set; }
        
        public string DtName { get; set; }
        
        public string JoinCond { get; set; }

        public cESQryFld Fld(string fldName)
        {
            return this.Flds.FirstOrDefault(t => t.FldName == fldName);
        }
    }

    // 查询：不包括过滤条件
    public class Qry20
    {
        public Qry20()
        {
        }
        
        /// <summary>
        /// Sub tables keep the order of qry.SubTabs, one wrapper each.
        /// </summary>
        public Qry20(cESQry qry)
        {
            this.Ds = qry.Ds;
            this.Flds = new QryFlds20(qry.Flds);
            cESQrySubTabs tabs = qry.SubTabs;
            this.SubTabs = new List<QrySubTab20>(tabs.Select(t => new QrySubTab20(t)));
        }
        
        public CESType_StdDt Ds { get; set; }
        public QryFlds20 Flds { get; set; }

        public List<QrySubTab20> SubTabs { get; set; }

        /// <summary>
        /// Returns null when no sub table has this id.
        /// </summary>
        public QrySubTab20 SubTabById(int dtId)
        {
            return this.SubTabs.FirstOrDefault(t => t.DtId == dtId);
        }

        public cESQryFld Fld(string fldName)
        {
            return this.Flds.FirstOrDefault(t => t.FldName == fldName);
        }
    }

    public class ESQryData : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// Main record values by field id, set by callers; OpenLink reads it when the link comes
        /// from the main data source.
        /// </summary>
        public Dictionary<int, string> MainTabData;

        /// <summary>
        /// JsonProperty makes Newtonsoft include this private definition when the object is
        /// serialized; until Init succeeds it is an empty Qry20 whose lists are null.
        /// </summary>
        [JsonProperty]
        private Qry20 m_oQry20 = new Qry20();

        /// <summary>
        /// Built tables keyed by sub table DtId, cleared and rebuilt by GetSubTabData and read by
        /// OpenLink.
        /// </summary>
        public Dictionary<int, MbFormTable> SubTables = new Dictionary<int, MbFormTable>();

        private ESQryData()
        {
        }

        public ESQryData(ConnInfo conn) : this()
        {
            this.thisConn = conn;
        }

        /// <summary>
        /// Reads through thisConn on each use, so thisConn must be set before any repository call.
        /// </summary>
        private CESTypeConnState m_oSt
        {
            get
            {
                return this.thisConn.m_stateForEsCore3;
            }
        }

        public ConnInfo thisConn { get; set; }

        public Qry20 Qry20
        {
            get
            {
                return this.m_oQry20;
            }
        }

        /// <summary>
        /// Copies the picture for this number into the session work directory and returns its path
        /// made relative; an empty number or a number missing from the result gives an empty
        /// string.
        /// </summary>
        public string GetPicFldPath(string picNo)
        {
            if (string.IsNullOrEmpty(picNo))
            {
                return "";
            }

            var picRepo = new ESCasePic();
            picRepo.Connect(this.m_oSt, "");
            var picsPath = picRepo.GetPicsToLocal(picNo, Util.SesWorkDir(this.m_oSt), true);
            if (picsPath.ContainsKey(picNo))
            {
                return Util.MakeRelative(picsPath[picNo]);
            }

            return "";
        }

        /// <summary>
        /// Same as GetPicFldPath but for links, with an empty link dictionary passed to the
        /// repository.
        /// </summary>
        public string GetLinkFldPath(string linkNo)
        {
            var links = new Dictionary<string, string>();
            if (string.IsNullOrEmpty(linkNo))
            {
                return "";
            }

            var picRepo = new ESCasePic();
            picRepo.Connect(this.m_oSt, "");
            var picsPath = picRepo.GetLinksToLocal(linkNo, Util.SesWorkDir(this.m_oSt), links);
            if (picsPath.ContainsKey(linkNo))
            {
                return Util.MakeRelative(picsPath[linkNo]);
            }

            return "";
        }

        public bool Init(int stdId, int userId, bool dgn=false)
        {
            ESQryRepo r = new ESQryRepo();
            r.Connect(this.m_oSt, "");
            // On a repository error the previous definition stays in place and the error is
            // recorded through SetErr.
            cESQry qry = r.GetOne(stdId, true, userId, false);
            if (r.ErrNumber != 0)
            {
                this.SetErr(r.ErrDescription, r.ErrNumber);
                return false;
            }

            this.m_oQry20 = new Qry20(qry);
            return true;
        }

        /// <summary>
        /// joinCond is XML whose root children carry left and right attributes of the form
        /// table.field; each side naming the main data source table is looked up among the main
        /// query fields. For left "Main.Code", right "Sub.Code" and main table "Main", field Code
        /// is returned if configured; an empty joinCond returns an empty list.
        /// </summary>
        public List<cESQryFld> GetMainTabConfFld(string joinCond, Qry20 mainTab)
        {
            List<cESQryFld> confFld = new List<cESQryFld>();
           
            if (!string.IsNullOrEmpty(joinCond))
            {
                // 连接条件中关联的字段要改为使用查询定义中重命名之后的字段名字
                XmlDocument cond = new XmlDocument();

                cond.LoadXml(joinCond);

                XmlElement e;
                string fldName = "";
                
                for (int i = 0; i < cond.DocumentElement.ChildNodes.Count; i++)
                {
                    e = (XmlElement)cond.DocumentElement.ChildNodes[i];
                    fldName = e.GetAttribute("left");
                    string[] tmp;
                    tmp = fldName.Split('.');
                    
                    if (tmp[0] == mainTab.Ds.DtName)
                    {
                        // 在主子表设置属性中是否包含该字段
                        var fld = mainTab.Fld(tmp[1]);
                        if (fld != null)
                        {
                            confFld.Add(fld);
                        }
                    }

                    fldName = e.GetAttribute("right");
                    tmp = fldName.Split('.');
                    
                    if (tmp[0] == mainTab.Ds.DtName)
                    {
                        // 在主子表设置属性中是否包含该字段
                        var fld = mainTab.Fld(tmp[1]);
                        if (fld != null)
                        {
                            confFld.Add(fld);
                        }
                    }
                }
            }

            return confFld;
        }
        private IESRecordset GetQrySubTabData(CESTypeConnState st, int qryId, int dtId, string dataFilter, string rcId)
        {
            string msg = "";
            int cnt = 0;
            var repo = new ESQryRepo();
            repo.Connect(st, "");
            var qry = repo.GetOne(qryId);
            // Fetches the definition again by id and reads the rows of one sub table, passing the
            // filter XML and the record id.
            IESRecordset rs = repo.GetData(qry, ref cnt, ref msg, 0, 1, dataFilter, "", false, "", CESEnum_OrdType.eOrderByAsc, "", 0, dtId, "", rcId);
            return rs;
        }

        /// <summary>
        /// map holds main record values by field id. Any exception is recorded with SetErr and
        /// returns false, leaving SubTables with only the tables built so far.
        /// </summary>
        public bool GetSubTabData(int qryId, Dictionary<int, string> map, string rcId)
        {
            try
            {
                XmlDocument condDoc = new XmlDocument();

                XmlElement cond = condDoc.CreateElement("filter");

                cond.SetAttribute("op", "and");
                List<cESQryFld> confFld = new List<cESQryFld>();
                var cRepo = new cRepCaseRepo();
                cRepo.Connect(this.m_oSt, "");
                this.SubTables.Clear();

                // 在前台动态生成子表数据表格控件
                // 定义各个子表
                for (int i = 0; i < this.m_oQry20.SubTabs.Count; i++)
                {
                    var subTab = this.m_oQry20.SubTabs[i];

                    var t = new MbFormTable();
                    t.SetTable(subTab.DtId, subTab.DtName, true);
                    confFld = this.GetMainTabConfFld(subTab.JoinCond, this.m_oQry20);
                    // A fresh filter element per sub table, so conditions from one sub table do
                    // not carry into the next.
                    cond = condDoc.CreateElement("filter");
                    cond.SetAttribute("op", "and");
                    
                    // 定义子表各个字段
                    for (int j = 0; j < subTab.Flds.Count; j++)
                    {
                        var f = subTab.Flds[j];
                        RtFld dataFld = new RtFld();

                        dataFld.RtfId = f.FldId;
                        dataFld.FldName = !string.IsNullOrEmpty(f.Alias) ? f.Alias : f.FldName;
                        dataFld.BaseType = f.BaseType;
                        dataFld.SpecialBaseType = f.SpecialBaseType;
                        if (f.BaseType == CESEnum_BaseType.esBaseTypePic || f.BaseType == CESEnum_BaseType.esBaseTypeLink)
                        {
                            dataFld.UiProp.InputDsType = CESEnum_InputDsType.locked;
                        }

                        // Hidden is applied after the picture and link lock, so a hidden picture
                        // or link field ends up hidden.
                        if (f.Hidden)
                        {
                            dataFld.UiProp.InputDsType = CESEnum_InputDsType.hidden;
                        }
                        
                        // Linked fields get "dtId:fldId", e.g. sub table 12, field 5 gives "12:5";
                        // others get an empty string.
                        dataFld.UiProp.Link = f.LinkType == Enum_LinkType.enolink ? "" : (new StringBuilder(subTab.DtId.ToString())).Append(':').Append(f.FldId).ToString();
                        t.AddField(dataFld);
                    }

                    // 增加条件：主子表关联涉及的字段
                    for (int j = 0; j < confFld.Count(); j++)
                    {
                        if (map.ContainsKey(confFld[j].FldId))
                        {
                            XmlElement c = condDoc.CreateElement("cond");
                            c.SetAttribute("rtfId", confFld[j].FldId.ToString());
                            c.SetAttribute("v1", map[confFld[j].FldId]);
                            cond.AppendChild(c);
                        }
                    }

                    IESRecordset rs = this.GetQrySubTabData(this.m_oSt, qryId, subTab.DtId, cond.OuterXml, rcId);
                    int row = 0;
                    while (!rs.eof)
                    {
                        row = t.AddRow();
                        // Recordset columns are matched to table fields by position, so the query
                        // must return columns in the sub table's field order; every cell is made
                        // read-only.
                        for (int ii = 0; ii < rs.fieldCount; ii++)
                        {
                            string urlPath = "";
                            t.Flds(ii).UiProp.Readonly = true;
                            if (t.Flds(ii).BaseType == CESEnum_BaseType.esBaseTypePic)
                            {
                                // Convert.ToString turns a null cell into an empty string, which
                                // GetPicFldPath maps to an empty path.
                                urlPath = this.GetPicFldPath(Convert.ToString(rs.get_fields(ii)));
                            }

                            string val = rs.get_fields(ii) == null ? "" : rs.get_fields(ii).ToString();
                            if (t.Flds(ii).BaseType == CESEnum_BaseType.esBaseTypeLink)
                            {
                                if (!string.IsNullOrEmpty(val))
                                {
                                    urlPath = this.GetLinkFldPath(val);
                                }
                            }

                            // The value is stored under the recordset's column name together with
                            // any picture or link path found.
                            t.SetFldValue(val, rs.get_fieldName(ii), row, urlPath);
                        }

                        rs.MoveNext();
                    }

                    // Dictionary.Add throws on a repeated DtId, which the catch turns into a false
                    // result.
                    this.SubTables.Add(subTab.DtId, t);
                }
            }
            catch (Exception ex)
            {
                this.SetErr(ex);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns a Hashtable that always holds err and msg; on success it also carries the link's
        /// own JSON, and linkRtId is set from the result.
        /// </summary>
        public object OpenLink(HttpContextBase ctx, int dtId, int fldId, int rowIndex, HttpSessionStateBase session, ref string linkRtId)
        {
            DataOpenLinkToMb open = null;
            EsFuncBook ef3Funcs = null;
            try
            {
                ef3Funcs = new EsFuncBook(this.thisConn, ctx);
                Dictionary<int, string> data = null;

                if (this.m_oQry20.Ds.DtId == dtId)
                {
                    data = this.MainTabData;
                }
                else
                {
                    data = new Dictionary<int, string>();
                    // Throws KeyNotFoundException when GetSubTabData has not built this sub table,
                    // which the catch reports as error -1.
                    IESFormTable subTable = this.SubTables[dtId];
                    foreach (var f in this.m_oQry20.SubTabById(dtId).Flds)
                    {
                        // Values are read by field id from the requested row.
                        string d = subTable.FldValue(f.FldId, rowIndex);
                        data.Add(f.FldId, d);
                    }
                }

                // 执行OpenLinkMB 脚本函数
                open = ef3Funcs.QryOpenLink(dtId, fldId, data, this.m_oQry20);

                // On a script error linkRtId is left as passed in and the error is recorded
                // through SetErr.
                if (ef3Funcs.err().ErrNumber != 0)
                {
                    this.SetErr("ESQry.OpenLink: " + ef3Funcs.err().ErrDescription, ef3Funcs.err().ErrNumber);
                }
                else if (open.iLinkType != Enum_LinkType.eLinkToURL)
                {
                    linkRtId = open.sRtId;
                }
                else
                {
                    linkRtId = "0"; // 在控件中，如果linkRtId为“0”是一个专门的缩略图表单rtId。
                }
            }
            catch (Exception e)
            {
                this.SetErr("ESQry.OpenLink: " + e.Message, -1);
                Hashtable errJson = new Hashtable();
                errJson.Add("err", -1);
                errJson.Add("msg", "ESQry.OpenLink: " + e.Message);
                return errJson;
            }

            Hashtable json;
            // With no link result only err and msg are returned.
            if (open == null)
            {
                json = new Hashtable();
            }
            else
            {
                json = open.ToJson();
            }

            json.Add("err", ef3Funcs.err().ErrNumber);
            json.Add("msg", ef3Funcs.err().ErrDescription);
            return json;
        }
    }

}
