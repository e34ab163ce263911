/*
 * Static wrapper over ES_BIWaterMarkDAL that only updates and reads watermark records. Both
 * methods pass their model unchanged, together with the database name from
 * ES_ApplicationBLL.GetDBName().
 */
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    /// <summary>
    /// ES_BIWaterMark业务逻辑类
    /// </summary>
    public class ES_BIWaterMarkBLL
    {
        /// <summary>
        /// 更新记录
        /// </summary>
        /// <param name="model">待更新的记录</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Update(ES_BIWaterMarkModel model)
        {
            return ES_BIWaterMarkDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 获取水印记录
        /// </summary>
        /// <returns>请求的记录</returns>
        public static ES_BIWaterMarkModel Get(ES_BIWaterMarkModel model)
        {
            // The DAL decides which fields of the model select the record.
            return ES_BIWaterMarkDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }
    }
}
