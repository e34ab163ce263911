using System.Collections.Generic;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    /// <summary>
    /// 模板字段 (ES_Rtfs): the template fields of an object.
    /// </summary>
    public class ES_RtfsBLL
    {
        public static List<ES_RtfsModel> GetListByObjId(int objId)
        {
            return ES_RtfsDAL.GetListByObjId(objId, ES_ApplicationBLL.GetDBName()) ?? new List<ES_RtfsModel>();
        }
    }
}
