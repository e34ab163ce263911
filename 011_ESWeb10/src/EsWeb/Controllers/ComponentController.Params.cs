/*
 * Defines the parameter shapes the component controller uses for data source fields, data source
 * designer permissions and navigation maps. MapNodeParam converts a cESMapNode to and from a flat
 * form, and copies only the target fields that fit the node's operation type. MapParam builds a
 * graphic XML string from lists of node and line attribute dictionaries. On the way it rewrites
 * colours as ARGB integers and moves node positions from top-left corners to centres.
 */
using EsWeb.Models;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Web;
using System.Xml;
using System.Globalization;
namespace EsWeb.Controllers
{
    #region 组件中心
    public partial class ComponentController : ModuleController
    {

        #region 数据源标签
        /// <summary>
        /// 数据源字段参数
        /// </summary>
        public class DsFldParam
        {
            public string ColumnName { get; set; }
            public string MapType { get; set; }
            public bool Nullable { get; set; }
            public CESEnum_BaseType BaseType { get; set; }
            public int Length { get; set; }
            public string DispName { get; set; }
            public CESEnum_BaseType FldBaseType { get; set; }
            public string FldPicType { get; set; }
        }

        /// <summary>
        /// 数据源设计者权限参数
        /// </summary>
        public class DsDesignerAuthParam
        {
            public int Id { get; set; }
            public string Name { get; set; }
            public bool Qry { get; set; }
            public bool Rewrite { get; set; }
            public bool Map { get; set; }
        }
        #endregion

        #region 导航图
        /// <summary>
        /// 导航图节点参数
        /// </summary>
        public class MapNodeParam
        {
            public int Id { get; set; }
            public string Name { get; set; }
            public string Img { get; set; }
            public int Align { get; set; }
            public int Op { get; set; }
            public int ObjId { get; set; }
            public string ObjName { get; set; }
            public int BannerObjId { get; set; }
            public string Url { get; set; }
            public string Path { get; set; }
            public string Key { get; set; }
            public string Params { get; set; }

            /// <summary>
            /// Copies every field across whatever the operation type. An empty or null PicPath is
            /// passed through unchanged, and only a non-empty path goes through
            /// Util.DynamicImgPath.
            /// </summary>
            public static MapNodeParam FromESMapNode(cESMapNode node)
            {
                return new MapNodeParam
                {
                    Id = node.NodeId,
                    Name = node.NodeName,
                    Img = string.IsNullOrEmpty(node.PicPath) ? node.PicPath : Util.DynamicImgPath(node.PicPath),
                    Align = (int)node.TextAlign,
                    Op = (int)node.Op,
                    ObjId = node.ObjId,
                    ObjName = node.ObjName,
                    BannerObjId = node.BannerObjId,
                    Url = node.ToUrl,
                    Path = node.RunProg,
                    Key = node.GraNodeKey,
                    Params = node.Params
                };
            }

            /// <summary>
            /// Only Id, Name, Align, Img, Op and Key are always copied back. The remaining fields
            /// depend on Op, so values sent for a different operation type are dropped.
            /// </summary>
            public cESMapNode ToESMapNode()
            {
                cESMapNode node = new cESMapNode
                {
                    NodeId = Id,
                    NodeName = Name,
                    TextAlign = (CESEnum_TextAlign)Align,
                    PicPath = !string.IsNullOrEmpty(Img) ? Util.DeDynamicImgPath(Img) : "",
                    Op = (CESEnum_NodeOpType)Op,
                    GraNodeKey = Key
                };
                // Every operation other than none, web and run-app is treated as pointing at an
                // object, so it keeps ObjId and ObjName.
                if (node.Op != CESEnum_NodeOpType.opNone && node.Op != CESEnum_NodeOpType.opToWeb && node.Op != CESEnum_NodeOpType.opRunApp)
                {
                    node.ObjId = ObjId;
                    node.ObjName = ObjName;
                    // BannerObjId is kept only for banner-item targets, not for other object
                    // operations.
                    if (node.Op == CESEnum_NodeOpType.opToBannerItem)
                        node.BannerObjId = BannerObjId;
                }
                else if (node.Op == CESEnum_NodeOpType.opToWeb)
                {
                    node.ToUrl = Url;
                    node.Params = Params;
                }
                else if (node.Op == CESEnum_NodeOpType.opRunApp)
                {
                    node.RunProg = Path;
                    node.Params = Params;
                }
                return node;
            }
        }

        /// <summary>
        /// 导航图参数
        /// </summary>
        public class MapParam
        {
            /// <summary>
            /// Scratch values shared by the loop in ToXml. They hold one node's parsed box while
            /// its centre is computed.
            /// </summary>
            private double x;
            private double y;
            private double w;
            private double h;

            public string BgImg { get; set; }
            public string BgImgLayout { get; set; }
            public int BgColor { get; set; }
            /// <summary>
            /// Each dictionary's keys become XML attributes of one shape. Each node must contain x,
            /// y, w and h keys, or the indexer throws.
            /// </summary>
            public List<Dictionary<string, string>> Nodes { get; set; }
            public List<Dictionary<string, string>> Lines { get; set; }

            /// <summary>
            /// Rewrites the caller's node dictionaries in place, converting colours and centring
            /// positions, before it copies them into the XML.
            /// </summary>
            public string ToXml()
            {
                // With no nodes the result is an empty string, even when Lines holds entries.
                if (Nodes == null || Nodes.Count == 0)
                    return string.Empty;

                XmlDocument doc = new XmlDocument();
                XmlNode root = doc.AppendChild(doc.CreateElement("graphic"));
                Util.SetAttribute(root, "w", "0");
                Util.SetAttribute(root, "h", "0");
                XmlNode shapes = root.AppendChild(doc.CreateElement("shapes"));
                foreach (Dictionary<string, string> node in Nodes)
                {
                    if (node.ContainsKey("color"))
                        node["color"] = FromRgbString(node["color"]).ToString();
                    if (node.ContainsKey("bgcolor"))
                        node["bgcolor"] = FromRgbString(node["bgcolor"]).ToString();
                    // A value that cannot be parsed falls back to 0 instead of failing.
                    x = Util.ParseDftDouble(node["x"], 0d);
                    y = Util.ParseDftDouble(node["y"], 0d);
                    w = Util.ParseDftDouble(node["w"], 0d);
                    h = Util.ParseDftDouble(node["h"], 0d);
                    // 坐标转为中心点
                    node["x"] = Util.DftDoubleString(x + w / 2d);
                    node["y"] = Util.DftDoubleString(y + h / 2d);
                    XmlElement shape = (XmlElement)shapes.AppendChild(doc.CreateElement("shape"));
                    // The imgPath key is left out of the shape attributes. Every other key is
                    // written as it stands.
                    foreach (string key in node.Keys.Except(new[] { "imgPath" }))
                        shape.SetAttribute(key, node[key]);
                }
                // A null Lines list simply produces no lines element.
                if (Lines != null)
                {
                    XmlNode lines = root.AppendChild(doc.CreateElement("lines"));
                    foreach (Dictionary<string, string> line in Lines)
                    {
                        XmlElement lineElem = (XmlElement)lines.AppendChild(doc.CreateElement("line"));
                        foreach (string key in line.Keys)
                            lineElem.SetAttribute(key, line[key]);
                    }
                }
                return doc.OuterXml;
            }

            /// <summary>
            /// Accepts "#RRGGBB" or "rgba(r,g,b,a)" and returns the ARGB integer. Empty or any
            /// other format gives 0.
            /// </summary>
            private int FromRgbString(string val)
            {
                if (string.IsNullOrEmpty(val))
                    return 0;
                if (val.StartsWith("#"))
                {
                    // Reads the three two-digit hex pairs after '#'. Example: "#FF8000" gives
                    // R=255, G=128, B=0, and full alpha 255 comes from the three-argument
                    // FromArgb.
                    Color color = Color.FromArgb(
                        int.Parse(val.Substring(1, 2), NumberStyles.HexNumber),
                        int.Parse(val.Substring(3, 2), NumberStyles.HexNumber),
                        int.Parse(val.Substring(5, 2), NumberStyles.HexNumber));
                    return color.ToArgb();
                }
                if (val.StartsWith("rgba("))
                {
                    // Removes "rgba(" here, and the next line drops the closing ')'. Example:
                    // "rgba(10,20,30,0.5)" becomes the parts "10", "20", "30" and "0.5".
                    val = val.Trim().Substring(5);
                    string[] parts = val.Substring(0, val.Length - 1).Split(',');
                    // Alpha is scaled from 0–1 to 0–255 and truncated. Example: 0.5 × 255 = 127.5,
                    // which becomes 127.
                    Color color = Color.FromArgb((int)(float.Parse(parts[3]) * 255f), int.Parse(parts[0]), int.Parse(parts[1]), int.Parse(parts[2]));
                    return color.ToArgb();
                }
                return 0;
            }
        }
        #endregion
    }
    #endregion

}
