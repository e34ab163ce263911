/*
 * Adds no members to ESTmpClass, so an instance carries exactly what that base type declares.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
namespace MiviBex.Model
{
	public class ES_TmpClassModel: ESTmpClass
	{

    }
}
