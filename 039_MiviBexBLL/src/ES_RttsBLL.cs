using System.Collections.Generic;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    /// <summary>
    /// 模板表 (ES_Rtts): the template tables of an object.
    /// </summary>
    public class ES_RttsBLL
    {
        public static List<ES_RttsModel> GetList(int objId)
        {
            return ES_RttsDAL.GetList(objId, ES_ApplicationBLL.GetDBName());
        }
    }
}
