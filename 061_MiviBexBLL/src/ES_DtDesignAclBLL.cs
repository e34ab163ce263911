/*
 * Manages per-user table rights. It batch-adds new entries, checks the query and rewrite rights,
 * and forwards reads and writes to ES_DtDesignAclDAL with the application database name. Both
 * checks grant access at once to administrators. For anyone else they look up the user's stored
 * entry for that table.
 */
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
            // Only entries with a null Acl_ID count as new and are added; entries that already
            // have an id are left as they are, not updated.
            List<ES_DtDesignAclModel> listAdd = listAcl.Where(theAcl => theAcl.Acl_ID == null).ToList();
            foreach (ES_DtDesignAclModel acl in listAdd)
            {
                Add(acl);
            }
           
            return "成功添加";
        }

        // The rights as ES_DtDesignAclDAL stores them: query (Qry), which analysis needs, and rewrite
        // (Rewrite), which design needs; an administrator has them all.
        public static bool IsAdmin(ES_SesLogModel user)
        {
            // A null user, or a user id with no stored user, counts as not an administrator.
            var model = user == null ? null : ES_UserBLL.GetUserById(user.UserId);
            return model != null && model.IsAdmin == 1;
        }

        public static bool AclOfAnalysis(int tableId, ES_SesLogModel user)
        {
            if (IsAdmin(user)) return true;
            // For a non-administrator, user must not be null here: IsAdmin accepts null, but
            // user.UserId would then throw NullReferenceException.
            var acl = Get(new ES_DtDesignAclModel { UserId = user.UserId, TableId = tableId });
            // No stored entry means no right, and only a Qry value of exactly 1 grants it.
            return acl != null && acl.Qry == 1;
        }

        public static bool AclOfDgn(int tableId, ES_SesLogModel user)
        {
            if (IsAdmin(user)) return true;
            var acl = Get(new ES_DtDesignAclModel { UserId = user.UserId, TableId = tableId });
            // Uses the same lookup as the analysis check, but the right depends on Rewrite being
            // exactly 1.
            return acl != null && acl.Rewrite == 1;
        }

        public static int Add(ES_DtDesignAclModel model)
        {
            return ES_DtDesignAclDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        public static int Update(ES_DtDesignAclModel model)
        {
            return ES_DtDesignAclDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }

        public static ES_DtDesignAclModel Get(ES_DtDesignAclModel model)
        {
            return ES_DtDesignAclDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

        public static List<ES_DtDesignAclModel> GetList(ES_DtDesignAclModel model)
        {
            return ES_DtDesignAclDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }
    }
}
