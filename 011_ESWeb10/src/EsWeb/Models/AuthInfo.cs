/*
 * Holds the access requirements of one controller action: its names, and whether it needs
 * authentication, admin rights or designer rights.
 */
using System;

namespace EsWeb.Models
{
    /// <summary>
    /// 鉴权结果
    /// </summary>
    public class AuthInfo
    {
        /// <summary>
        /// Leaves the names null and every flag false.
        /// </summary>
        public AuthInfo() { }
        /// <summary>
        /// Copies each argument into the property of the same meaning, in parameter order.
        /// </summary>
        public AuthInfo(string controller, string action, bool needAuth, bool auth_isAdmin, bool auth_isDesigner)
        {
            Controller = controller;
            Action = action;
            NeedAuth = needAuth;
            Auth_IsAdmin = auth_isAdmin;
            Auth_IsDesigner = auth_isDesigner;
        }
        /// <summary>
        /// 接口名
        /// </summary>
        public string Controller { get; set; }
        /// <summary>
        /// 动作名
        /// </summary>
        public string Action { get; set; }
        /// <summary>
        /// 是否需要鉴权: 匿名用户可以建立案卷，可以无需登录长期存在，已登录用户已通过了验证。答辩文章不需要鉴权。
        /// </summary>
        public bool NeedAuth { get; set; }
        /// <summary>
        /// 是否需要系统管理权限：此处不区分实例。
        /// </summary>
        public bool Auth_IsAdmin { get; set; }
        /// <summary>
        /// 是否需要表样编辑权限：同上。业务人员编辑登录接口和页面时，需要选择ibd文件，这两个地方检验认证用户是否具备表样编辑权限。
        /// </summary>
        public bool Auth_IsDesigner { get; set; }
    }
}
