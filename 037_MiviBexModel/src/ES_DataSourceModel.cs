/*
 * Holds one data source's settings by DsId: DsType and DbmsType, the DataSrc, Port, UId, Pwd and
 * Db values, a link server name and state flags. UId is a string here, unlike BaseModel's int UID,
 * and Port reads 0 until set.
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
	public class ES_DataSourceModel
    {

        public int DsId { get; set; }
		public string DsName { get; set; }
		public int DsType { get; set; }
		public int DbmsType { get; set; }
		public string DataSrc { get; set; }
		public int Port { get; set; }
		public string UId { get; set; }
		public string Pwd { get; set; }
		public string Db { get; set; }
		public string LnkServerName { get; set; }
		public int SubType { get; set; }
		public int SupportTrans { get; set; }
		public DateTime CreTime { get; set; }
		public int State { get; set; }
		public int JoinType { get; set; }
        }
}
