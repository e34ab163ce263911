/*
 * Deletes the node relation rows tied to one drill field id, by passing that id as a string to a
 * delete template.
 */
using System;
using CLDBCommon;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;
using ESCore3;
using Newtonsoft.Json;
namespace MiviBex.BLL
{
    public class ES_BIAnalyseDrillBLL
    {
        #region AnalyseDrillToNode_Del
        public static String AnalyseDrillToNode_Del(int FldID)
        {
            return CDAL.ExecuteDeleteBy<ES_BITableReNodeModel>(CSql_SERIA.ReNode_del_DrillFldID, FldID.ToString());
        }
        #endregion
    }
}
