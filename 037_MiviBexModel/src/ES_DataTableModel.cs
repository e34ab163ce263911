/*
 * Describes one table or view (IsView) by DtId, linked to a data source through DsId and DsName,
 * with real, reference, Schem and catalog names and who created and updated it. TsRegModel is a
 * two-member shape carrying just DtName and RealName.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
namespace MiviBex.Model
{
	public class ES_DataTableModel
	{
        public int DtId { get; set; }
        public int DsId { get; set; }
        public string DtName { get; set; }
        public string DsName { get; set; }
        public int State { get; set; }
        public DateTime CreDate { get; set; }
        public string RealName { get; set; }
        public string Schem { get; set; }
        public string Catalog { get; set; }
        public string RefName { get; set; }
        public int IsView { get; set; }
        public string RefNameBak { get; set; }
        public int IfReadOnly { get; set; }
        public int IfCanMap { get; set; }
        public int BuiltIn { get; set; }
        /// <summary>
        /// These audit members are spelled creUid, creUname, updUid, updUname and updTime; C# names
        /// are case-sensitive, so code written against CreUId on the other models won't compile
        /// against them.
        /// </summary>
        public int creUid { get; set; }
        public string creUname { get; set; }
        public int updUid { get; set; }
        public string updUname { get; set; }
        public DateTime updTime { get; set; }
        public Boolean IsReg { get; set; }
    }

    public class TsRegModel
    {
        public string DtName { get; set; }
        public string RealName { get; set; }
    }
}
