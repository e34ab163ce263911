/*
 * Reads department records through ES_DeptDAL and turns the full list into JSON nodes for a
 * checkbox tree.
 */
using System;
using MiviBex.DAL;
using MiviBex.Model;
using System.Collections.Generic;
using System.Linq;
using MiviBex.Common;

namespace MiviBex.BLL
{
    public class ES_DeptBLL
    {
        public static ES_DeptModel Get(ES_DeptModel model)
        {
            return MiviBex.DAL.ES_DeptDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

        public static List<ES_DeptModel> GetList(ES_DeptModel model)
        {
            return MiviBex.DAL.ES_DeptDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }

        public static string GetZNode(int[] selDeptIds)
        {
            var list = GetList(null);
            var LstTempNodes = list.Select(c => new
            {
                id = c.DeptId,
                pId = c.SuperId,
                name = c.DeptName,
                open = false,
                nocheck = false,
                @checked = selDeptIds == null ? false : selDeptIds.Contains(c.DeptId),
            });
            return LstTempNodes.ToList().ToJson();
        }
    }
}
