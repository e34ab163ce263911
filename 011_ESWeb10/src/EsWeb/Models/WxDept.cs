/*
 * Department record read from WeChat JSON, with ChangeToServer producing a copy in which every
 * value is a string, for sending back.
 */
namespace EsWeb.Models
{
    public class WxDept
    {
        public int id { get; set; }
        public string name { get; set; }
        public int parentid { get; set; }
        public long order { get; set; }

        /// <summary>
        /// 没有值的字段不传
        /// </summary>
        /// <returns></returns>
        public WxDeptToServer ChangeToServer()
        {
            WxDeptToServer ret = new WxDeptToServer();
            // Example: id 0 and order 0 become null, while parentid always becomes a string, so a
            // parentid of 0 gives "0".
            ret.id = this.id == 0 ? null : this.id.ToString();
            ret.name = this.name;
            ret.parentid = this.parentid.ToString();
            ret.order = this.order == 0 ? null : this.order.ToString();
            return ret;
        }
    } 


    public class WxDeptToServer 
    {        
        public string id { get; set; }
        public string name { get; set; }
        public string parentid { get; set; }
        public string order { get; set; }
    } 
}
