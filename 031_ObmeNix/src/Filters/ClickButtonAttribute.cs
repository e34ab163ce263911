/*
 * Selects an MVC action by which submit button was pressed: the action matches only when the
 * posted form contains a key equal to Name, whatever action name was requested.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Web.Mvc;

namespace ObmeNix.Filters
{
    public class ClickButtonAttribute : ActionNameSelectorAttribute
    {
        public string Name { get; set; }
        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="name">与View中按钮的value相对应</param>
        public ClickButtonAttribute(string name)
        {
            this.Name = name;
        }

        public override bool IsValidName(ControllerContext controllerContext, string actionName, MethodInfo methodInfo)
        {
            if (string.IsNullOrEmpty(Name))
            {
                // A null or empty Name never matches any request.
                return false;
            }
            return controllerContext.HttpContext.Request.Form.AllKeys.Contains(Name);
        }
    }
}
