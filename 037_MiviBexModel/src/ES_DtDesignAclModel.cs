/*
 * Holds one user's rights on a data table as ints (Qry, Rewrite, Map, Dgn, Analysis), by UserId,
 * with both a DtId and a TableId.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
namespace MiviBex.Model
{
    public class ES_DtDesignAclModel
    {
        public int UserId { get; set; }
        public int DtId { get; set; }
        /// <summary>
        /// Each right is an int with no range check and reads 0 on a new instance.
        /// </summary>
        public int Qry { get; set; }
        public int Rewrite { get; set; }
        public int Map { get; set; }
        public int Dgn { get; set; }
        public int Analysis { get; set; }
        public int TableId { get; set; }
        // The row's id (ES_DtDesignAcl.Id); null for a right not stored yet.
        public int? Acl_ID { get; set; }
    }
}
