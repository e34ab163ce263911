/*
 * Reads every row of ES_Application through DBWrapper.GetList, using the database named by
 * SystemCommon.DbName and no parameters. On any exception, errMsg gets the message, the error is
 * logged and null is returned, so callers must test for null rather than for an empty list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;

namespace MiviBex.DAL
{
    /// <summary>
    /// 应用注册表 数据访问类AppId
    /// </summary>
    public class ES_ApplicationDAL
    {
        /// <summary>
        /// 获取 应用注册表 列表
        /// </summary>
        /// <param name="errMsg"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<MiviBex.Model.ES_ApplicationModel> GetList(ref string errMsg)
        {
            string sql = @"select * from ES_Application";

            try
            {
                return MiviBex.Common.DBWrapper.GetList<MiviBex.Model.ES_ApplicationModel>(sql, MiviBex.Common.SystemCommon.DbName, null);
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                MiviBex.Common.LogHelper.Error("获取应用系统信息错误！", ex);
            }
            return null;
        }
    }
}
