/*
 * Holds an application server address, which validation requires, with optional database, user id
 * and password strings.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Web;

namespace ObmeNix.Models
{
    /// <summary>
    /// 登录连接信息
    /// </summary>
    public class AppServerInfo
    {
        [Required(ErrorMessage = "Please enter the server")]
        public String AppServer { get; set; }
        public String Db { get; set; }
        public String Uid { get; set; }
        public String Pwd { get; set; }
    }
}
