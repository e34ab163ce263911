using System.Collections.Generic;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    /// <summary>
    /// 业务对象 (ES_BO): the objects the BI tables and boards are registered as.
    /// </summary>
    public class ES_BoBLL
    {
        public static int Add(ES_BOModel model)
        {
            return ES_BODAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        public static int Update(ES_BOModel model)
        {
            return ES_BODAL.Update(model, ES_ApplicationBLL.GetDBName());
        }

        public static int Delete(int objId)
        {
            return ES_BODAL.Delete(objId, ES_ApplicationBLL.GetDBName());
        }

        public static ES_BOModel Get(ES_BOModel model)
        {
            return ES_BODAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

        public static List<ES_BOModel> GetList(ES_BOModel model)
        {
            return ES_BODAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }
    }
}
