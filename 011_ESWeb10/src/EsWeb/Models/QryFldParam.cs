/*
 * Maps one query field between the form-facing QryFldParam and cESQryFld. ToQryFld builds a
 * cESQryFld for a given table id, stores the format as XML text and converts each link. FromQryFld
 * reads a field back and parses its format XML with colors as hex text.
 */
using System.Collections.Generic;
using System.Linq;
using System.Web;

namespace EsWeb.Models
{
    public class QryFldParam
    {
        public int FldId { get; set; }
        public string FldName { get; set; }
        public CESEnum_OrdType OrdType { get; set; }
        public bool IsGrp { get; set; }
        public bool IsFilter { get; set; }
        public bool Hidden { get; set; }
        public string Alias { get; set; }
        public int StdId { get; set; }
        public List<QryFldLinkParam> Links { get; set; }
        public DataFmtParam Fmt { get; set; }
        public Enum_LinkType LinkType { get; set; }
        public bool DispTotal { get; set; }
        public CESEnum_BaseType BaseType { get; set; }

        /// <summary>
        /// With isSub true the result is never marked as grouped, whatever IsGrp says. A null Fmt
        /// stores an empty DataFormat string. A null Links list is skipped, and so is each null
        /// entry in it, while the remaining links are appended to ret.FldLinks in order.
        /// </summary>
        public cESQryFld ToQryFld(int dtId, bool isSub = false)
        {
            var ret = new cESQryFld() { DtId = dtId, FldId = this.FldId, FldName = this.FldName, OrdType = this.OrdType, IsFilter = this.IsFilter, Hidden = this.Hidden, Alias = this.Alias, StdId = this.StdId, IsGrp = isSub ? false : this.IsGrp, DataFormat = Fmt == null ? "" : Fmt.ToXmlString(), LinkType = LinkType, DispTotal = DispTotal };
            if (Links!=null)
            {
                foreach (var link in Links)
                {
                    if (link!=null)
                    {
                        ret.FldLinks.Add(link.ToQryFldLink());
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Colors come back as #RRGGBB because FromXmlString is called with rgbColor true, and an
        /// empty DataFormat gives a null Fmt. LinkType is read from the FldLinks collection rather
        /// than from the field.
        /// </summary>
        public static QryFldParam FromQryFld(cESQryFld f)
        {
            return new QryFldParam()
            {
                Alias = f.Alias,
                FldId = f.FldId,
                FldName = f.FldName,
                Fmt = DataFmtParam.FromXmlString(f.DataFormat,true),
                Hidden = f.Hidden,
                IsFilter = f.IsFilter,
                IsGrp = f.IsGrp,
                Links = ((IEnumerable<cQryFldLink>)f.FldLinks).Select(x => QryFldLinkParam.FromQryFldLink(x)).ToList(),
                OrdType = f.OrdType,
                StdId = f.StdId,
                LinkType = f.FldLinks.LinkType,
                DispTotal = f.DispTotal,
                BaseType = f.BaseType
            };
        }
    }
}
