using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    /// <summary>
    /// 模板 (ES_Tmp).
    /// </summary>
    public class ES_TmpBLL
    {
        public static ES_TmpModel Get(ES_TmpModel model)
        {
            return ES_TmpDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }
    }
}
