/*
 * Carries one department's fields, with property names matching the JSON keys. DingDepts binds
 * department-list entries into it by name, and DingHelper copies its values into create and update
 * request bodies.
 */
namespace EsWeb.Models
{
    using System.Web;

    public class DingDept
    {
        public string name { get; set; }     /*
部门名称。长度限制为1~64个字符，第一个字符不能是数字，不允许包含icon表情特殊字符（进制符号#、逗号,、中括号[]、省略号…等；必须和钉钉后台通讯录规则一致），否则会导致钉钉新建部门失败”
部门名称。长度限制为1~64个字符，第一个字符不能是数字，不执 行包含icon表情特殊字符（进制符号#、逗号,、中括号[]、省略号…等；必须和钉钉后台通讯录规则一致），否则会导致钉钉新建部门失败 */ 
        public int parentid { get; set; }    //父部门id。根部门的id为1
        public int order { get; set; }       //在父部门中的排序值，order值小的排序靠前。
        public int id { get; set; }          //部门Id
        public bool createDeptGroup { get; set; } //是否同时创建一个关联此部门的企业群, true表示创建, false表示不创建, 默认为false
        public bool deptHiding { get; set; } 
        public string deptPerimits{ get; set; }    //允许本部门看的本部门
        public string userPerimits { get; set; }   //允许本部门看的人员
        public bool outerDept { get; set; }        //标记外部单位
        public string outerPermitDepts { get; set; } //外包部门列表
        public string outerPermitUsers { get; set; } //外包人员列表
        /// <summary>
        /// Only filled from deserialized data; DingHelper.UpdateDept does not send it.
        /// </summary>
        public bool autoAddUser { get; set; }        //当部门群已经创建后，有新人加入部门是否会自动加入该群, true表示是, false表示不是。
    }
}
