using System;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;
using ESCore3;
using System.Data;
using Newtonsoft.Json;
namespace MiviBex.BLL
{
    public class ES_DtDesignAclBLL
    {
        public static String Add_ByBatch(List<ES_DtDesignAclModel> listAcl)
        {  
            List<ES_DtDesignAclModel> listAdd = listAcl.Where(theAcl => theAcl.Acl_ID == null).ToList();
            string fetchStr = BaseHelper.GetSqlValues<ES_DtDesignAclModel>(listAdd);
            if (!string.IsNullOrEmpty(fetchStr))
            {
                string fieldNameStr = BaseHelper.SqlField<ES_DtDesignAclModel>();
                string sql = string.Format(CSql_SERIA.DtDesignAcl_add_all, fieldNameStr, fetchStr);
                CDAL.ExecuteSql(sql);
            }
           
            return "成功添加";
        }
    }
}
