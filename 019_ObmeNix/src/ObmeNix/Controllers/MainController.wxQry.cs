/*
 * Supports the expression and filter editor. EditExpression gathers option XML into one options
 * element in a fixed order: first the nodes of each related data table, then an input_parameter
 * node built from space-separated parameter names, then the built-in nodes. GetExpTreeTypes reads
 * that element into the category tree, and GetExpOptionNodes reads it into the entries of each
 * category. The remaining actions answer AJAX calls with JSON that always carries ErrNumber: a
 * table's fields, query or mb_func lists, expression checks, and a trial run of reply rules
 * against a message.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Mvc;
using ESCore;
using BriroDor.Models;
using BriroDor.ValueObject;
using BriroDor.Public;
using ClESRule;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Xml;
using ObmeNix.Models;
using CLDBCommon;

namespace ObmeNix.Controllers
{
    public partial class MainController : _BaseController
    {
        public ActionResult EditExpression(string key,string dts,bool isFilter,string inputParams)
        {
            ViewBag.Key = key;
            ViewBag.Dts = dts;
            // The view title reads filter or expression depending on isFilter.
            ViewBag.IsFilter = isFilter?"过滤器":"表达式";
            CESTypeConnState connState = CurrentEsConnState();

            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View();
            }

            EsWxExpManager expMan = new EsWxExpManager(connState.db);

            // One XmlDocument owns root and is reloaded for each source. root is never its
            // document element, so LoadXml leaves root and what was already moved into it intact.
            XmlDocument doc = new XmlDocument();
            // A null XmlResolver keeps LoadXml from resolving external resources.
            doc.XmlResolver = null;
            XmlElement root = doc.CreateElement("options");

            //关联数据表
            if (!string.IsNullOrEmpty(dts))
                if (!MakeOptionNodeDts(dts, expMan,root))
                    return View();

            //输入参数过滤
            if(!string.IsNullOrEmpty(inputParams))
                MakeOptionNodeInputParams(inputParams, root);

            //内建节点
            string systemNodesXml = expMan.GetOptions();
            // An empty string from GetOptions is the failure signal.
            if (systemNodesXml == "") { SetErrorIntoViewBag(expMan.Err); return View(); }
            doc.LoadXml(systemNodesXml);
            XmlElement op;
            if (doc.DocumentElement != null)
            {
                op = doc.DocumentElement;
                // AppendChild moves each child out of the loaded document, so the loop ends when
                // the built-in root is empty.
                while (op.HasChildNodes)
                {
                    root.AppendChild(op.FirstChild); //节点移动是从源doc中删除节点
                }
            }

            // Both readers scan the same root: Op elements build the category tree, and CC
            // elements become the entries grouped by their parent's id.
            List<WxExpNode> nodeTrees = GetExpTreeTypes(root);
            Dictionary<string, List<WxExpNode>> typeNodes = GetExpOptionNodes(root);
            ViewBag.TypeNodes = typeNodes;
            return View(nodeTrees);
        }

        //获取db表列表，根据添加的db表，添加db表的节点
        private bool MakeOptionNodeDts(string dts,EsWxExpManager expManager , XmlElement root)
        {
            string strDt = "";
            XmlDocument doc = root.OwnerDocument;

            // dts is a comma-separated list of table keys, so "12,15" asks for the options of 12
            // and then 15. The first empty answer stops the loop, returning false with the error
            // in ViewBag.
            string [] strDts = dts.Split(',');
            int nCnt = strDts.Length;
            for (int i = 0; i < nCnt; i++)
            {
                strDt = expManager.GetOptions_DT(strDts[i]);
                if (strDt == "") { SetErrorIntoViewBag(expManager.Err); return false; }
                doc.LoadXml(strDt);
                if (doc.DocumentElement != null)
                {
                    // Moves the loaded table element into root. The next LoadXml then replaces
                    // whatever is left of the document.
                    root.AppendChild(doc.DocumentElement); //节点移动是从源doc中删除节点
                }
            }
            return true;
        }

        private void MakeOptionNodeInputParams(string inputParams, XmlElement root)
        {
            XmlDocument doc = root.OwnerDocument;
            XmlElement inputNode = doc.CreateElement("input_parameter");
            inputNode.SetAttribute("id", "[input_parameter]");
            inputNode.SetAttribute("name", "输入参数");
            inputNode.SetAttribute("type", "1");
            string nodeName;
            XmlElement cc;
            string inputParam;
            // Names are split on single spaces and blank pieces are skipped. "a  b" therefore
            // yields CC entries a and b with ids "[input_parameter_a]" and "[input_parameter_b]".
            string[] inputParamsArr = inputParams.Split(' ');
            for (int i = 0; i <= inputParamsArr.Length - 1; i++)
            {
                inputParam = inputParamsArr[i];
                if (!String.IsNullOrWhiteSpace(inputParam))
                {
                    nodeName = "[input_parameter_" + inputParam + "]";
                    cc = doc.CreateElement("CC");
                    cc.SetAttribute("name", inputParam);
                    cc.SetAttribute("id", nodeName);
                    cc.SetAttribute("desc", "");
                    inputNode.AppendChild(cc);
                }
            }
            // The input_parameter node is added only when at least one name was given.
            if (inputNode.ChildNodes.Count > 0)
                root.AppendChild(inputNode);
        }

        /// <summary>
        /// Turns every Op element, in document order, into a WxExpNode folder, nesting the ones
        /// placed directly under an Exp_Options element.
        /// </summary>
        private List<WxExpNode> GetExpTreeTypes(XmlElement m_oOptions)
        {
            string superId;
            string type;
            string opTag;
            string name;
            string id;
            XmlNodeList opNodes;
            XmlNode parentNode;
            WxExpNode node;
            WxExpNode wxP = null;
            List<WxExpNode> types = new List<WxExpNode>();
            Dictionary<string, WxExpNode> nodes = new Dictionary<string, WxExpNode>();

            opNodes = m_oOptions.GetElementsByTagName("Op");
            foreach (XmlNode op in opNodes)
            {
                name = op.Attributes["name"].Value;
                // Replaces the placeholders [CnVaL_oR] and [CnVaL_iF] in names with CnString and
                // Cn.
                name = name.Replace("[CnVaL_oR]", "CnString").Replace("[CnVaL_iF]", "Cn");

                id = op.Attributes["id"].Value;
                node = new WxExpNode {name = name, key = id, type="folder",desc=""};
                parentNode = op.ParentNode;
                if (parentNode.Name != "Exp_Options")//有上级Op
                {
                    opTag = "";
                    types.Add(node);
                    // Duplicate Op ids at this level make Dictionary.Add throw.
                    nodes.Add(id, node);
                }
                else
                {
                    // The Exp_Options parent's id must name an Op already read at top level, or
                    // the dictionary lookup throws. Its first child turns that node's type from
                    // folder to file.
                    superId = parentNode.Attributes["id"].Value;
                    wxP = nodes[superId];
                    if (wxP.data == null)
                    {
                        wxP.type = "file";
                        wxP.data = new List<WxExpNode>();
                    }
                    wxP.data.Add(node);
                }
            }
            return types;
        }

        /// <summary>
        /// Groups CC elements by the id of their parent element and returns the groups keyed by
        /// that id.
        /// </summary>
        private Dictionary<string, List<WxExpNode>> GetExpOptionNodes(XmlElement m_oOptions)
        {
            Dictionary<string, List<WxExpNode>> optionNodes = new Dictionary<string, List<WxExpNode>>();
            string parentOpName;
            string name;
            string id;
            string desc;
            XmlNodeList ccNodes;
            XmlNode parentNode;
            WxExpNode node;
            WxExpNode wxP = null;
            List<WxExpNode> nodes = new List<WxExpNode>();
            Dictionary<string, WxExpNode> wxNodes = new Dictionary<string, WxExpNode>();

            string exmaple = "";
            ccNodes = m_oOptions.GetElementsByTagName("CC");
            foreach (XmlNode cc in ccNodes)
            {
                name = cc.Attributes["name"].Value;
                // desc is HTML-encoded, and any &#xD;&#xA; in the result becomes <br> for display.
                exmaple = HttpUtility.HtmlEncode(cc.Attributes["desc"].Value).Replace("&#xD;&#xA;", "<br>");
                node = new WxExpNode { name = name, key = "", type = "file", desc = exmaple };
                parentNode = cc.ParentNode;
                // A CC under an Op is listed under that Op's id and also remembered by name. CC
                // names under Op elements must therefore be unique, or Add throws.
                if (parentNode.Name == "Op")//有上级Op
                {
                    parentOpName = parentNode.Attributes["id"].Value;
                    if (!optionNodes.ContainsKey(parentOpName))
                    {
                        nodes = new List<WxExpNode>();
                        optionNodes.Add(parentOpName, nodes);
                    }
                    else
                    {
                        nodes = optionNodes[parentOpName];
                    }
                    nodes.Add(node);
                    wxNodes.Add(name, node);
                }
                else if (!wxNodes.ContainsKey(parentNode.Attributes["id"].Value))
                {
                    // A parent whose id is not a remembered CC name forms a group of its own; the
                    // input parameter entries, for example, are grouped under "[input_parameter]".
                    parentOpName = parentNode.Attributes["id"].Value;
                    if (!optionNodes.TryGetValue(parentOpName, out nodes))
                    {
                        nodes = new List<WxExpNode>();
                        optionNodes.Add(parentOpName, nodes);
                    }
                    nodes.Add(node);
                }
                else
                {
                    // A parent whose id matches a remembered CC name nests this entry under that
                    // CC, whose type becomes "files".
                    id = parentNode.Attributes["id"].Value;
                    wxP = wxNodes[id];
                    if (wxP.data == null)
                    {
                        wxP.type = "files";
                        wxP.data = new List<WxExpNode>();
                    }
                    wxP.data.Add(node);
                }
            }

            return optionNodes;
        }

        [HttpPost]
        public string GetDataFields(int dtId)
        {
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return JsonConvert.SerializeObject(new { ErrNumber=m_err.ErrNumber , ErrDescription=m_err.ErrDescription});
            }

            EsWxDataFieldManager fieldMan = new EsWxDataFieldManager(connState.db);
            // A null field list leaves data null and puts the manager's error in the reply.
            IEnumerable<EsWxDataField> flds = fieldMan.GetAll(dtId);
            if (flds == null)
            {
                m_err = fieldMan.Err;
            }
            return JsonConvert.SerializeObject(new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription, data = flds });
        }

        public string GetTempClass(string type,int mpId)
        {
            CESTypeConnState connState = CurrentConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return JsonConvert.SerializeObject(new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription });
            }
            // type "mb_func" returns the account's MbFuncInfo list; any other type returns its
            // queries.
            if(type=="mb_func")
            {
                MbFuncInfoRepository mbfuncMan = new MbFuncInfoRepository(connState);
                List<MbFuncInfo> funcInfoList = mbfuncMan.GetList(mpId);
                return JsonConvert.SerializeObject(new { ErrNumber = 0, data = funcInfoList });
            }
            EsWxQryManager qryMan = new EsWxQryManager(connState.db);
            IEnumerable<EsWxQry> qrys = qryMan.GetAll(mpId);
            if (qrys == null)
            {
                // m_err takes the manager's error so the reply and ViewBag carry the same code and
                // text.
                m_err.SetError(qryMan.Err);
                SetErrorIntoViewBag(m_err);
                return JsonConvert.SerializeObject(new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription });
            }
            return JsonConvert.SerializeObject(new { ErrNumber = 0, data = qrys });
        }
        
        [HttpPost]
        public string VerifyExp(string dts,bool isFilter, string exp)
        {
            try
            {
                CESTypeConnState connState = CurrentEsConnState();
                if (connState.assigned == 0)
                {
                    return JsonConvert.SerializeObject(new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription });
                }

                CESExpresstion expRruler = new CESExpresstion();
                // The rule engine is connected with the session's server, port, database, token
                // and session id. A non-zero isLocal is passed as true.
                expRruler.Connect(connState.server, connState.port, connState.db, connState.token, connState.isLocal==0?false:true, true, connState.loginInfo.sesId);
                if (!string.IsNullOrEmpty(dts))
                {
                    // Related tables are handed to the engine only when dts is not empty.
                    expRruler.SetDts(dts);
                }
                string strOut = "";
                // isFilter selects the filter rule type; otherwise the expression is checked as a
                // custom field.
                ESRuleDataType type = isFilter ?ESRuleDataType.esrdt_Filter:ESRuleDataType.esrdt_CustomFld;
                if (!expRruler.Verify(type, exp, ref strOut))
                {
                    m_err.SetError(expRruler.ErrNumber,expRruler.ErrDescription,"");
                }
            }
            catch (Exception ex)
            {
                // Any exception becomes an error with code -1, so the caller still gets the JSON
                // reply.
                m_err.SetError(ex,-1);
            }
            return JsonConvert.SerializeObject(new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription });
        }

        [HttpPost]
        public string TestReplyRuleApply(string message,int mpId)
        {
            string strOutput = "";
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
            }
            else
            {
                // The message and account id go to ReplyRuleAgent.ApplyQuery, whose text is
                // returned as MessageOutput next to m_err's fields.
                strOutput = ReplyRuleAgent.ApplyQuery(connState.db, message, mpId);
            }
            return JsonConvert.SerializeObject(new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription, MessageOutput = strOutput });
        }
    }
}
