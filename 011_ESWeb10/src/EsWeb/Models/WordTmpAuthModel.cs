/*
 * Extends AuthModel's entry with the CreateWord flag and a D flag.
 */
using System.Web;

namespace EsWeb.Models
{
    public class WordTmpAuthModel:AuthModel
    {
        /// <summary>
        /// 是否拥有生成文档权限,true为创建权限,false为只读
        /// </summary>
        public bool CreateWord { get; set; }
        public bool D { get; set; }
    }
}
