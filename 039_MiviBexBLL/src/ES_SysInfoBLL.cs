/*
 * Returns the system information record straight from ES_SysInfoDAL.Get(); unlike the other BLL
 * classes, it passes no database name.
 */
using System.Web;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;
using System.Data.SqlClient;
namespace MiviBex.BLL{
    /// <summary>
    /// 系统信息
    /// </summary>
	public class ES_SysInfoBLL 
	{
		#region  成员方法
        /// <summary>
        /// 获取系统信息对象
        /// </summary>
        /// <returns>系统信息对象</returns>
        public static ES_SysInfoModel Get()
        {
            return MiviBex.DAL.ES_SysInfoDAL.Get();
        }
		#endregion  成员方法
    }
}
