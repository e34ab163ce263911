using System.Collections.Generic;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    /// <summary>
    /// 标准字段 (ES_StdFld): the fields of the standardised tables.
    /// </summary>
    public class ES_StdFldBLL
    {
        public static List<ES_StdFldModel> GetListByObjId(int objId)
        {
            return ES_StdFldDAL.GetListByObjId(objId, ES_ApplicationBLL.GetDBName()) ?? new List<ES_StdFldModel>();
        }

        public static List<ES_StdFldModel> GetListByStdId(int stdId)
        {
            return ES_StdFldDAL.GetListByStdId(stdId, ES_ApplicationBLL.GetDBName()) ?? new List<ES_StdFldModel>();
        }
    }
}
