using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web;
using System.Web.Services;


/// <summary>
///BIMSG 的摘要说明
/// </summary>

public class BIMSG
{
    //返回标识
    public int status;
    //返回消息
    public string msg;

    /// <summary>
    /// Empty constructor so callers can fill status and msg after creating the object.
    /// </summary>
    public BIMSG() { }
}
