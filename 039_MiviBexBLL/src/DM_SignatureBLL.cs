using System.Collections.Generic;
using System.Data;
using System.Linq;
using MiviBex.Model;

namespace MiviBex.BLL
{
    /// <summary>
    /// The signatures of a standard (written from ES_DataFieldBLL.Get_BIStdFld): the template fields that sign
    /// with it (ES_SignFld), whose data fields a standard's mapping leaves alone.
    /// </summary>
    public class DM_SignatureBLL
    {
        private static readonly DM_SignatureBLL instance = new DM_SignatureBLL();

        public static DM_SignatureBLL Instance()
        {
            return instance;
        }

        public List<ES_RtfStdModel> GetRtfStdOfStd(string Std_Cd)
        {
            return CDAL.QueryBy<ES_RtfStdModel>(CSql_SERIA.SignFld_get_sel_bystd, Std_Cd);
        }

        /// <summary>Leaves the signatures' fields out of a standard's dictionary.</summary>
        public void LoadStdInjectData(DataSet dsStdFld, List<ES_RtfStdModel> listRtfStdOfStd)
        {
            if (dsStdFld.Tables.Count == 0) return;
            foreach (DataRow dr in dsStdFld.Tables[0].Rows.Cast<DataRow>().ToList())
            {
                if (IsSignFld(int.Parse(dr["Std_Fld_ID"].ToString()), listRtfStdOfStd)) dsStdFld.Tables[0].Rows.Remove(dr);
            }
        }

        public bool StdFldIsRtfStdFld(ES_StdFldModel stdFld, List<ES_RtfStdModel> listRtfStdOfStd)
        {
            return IsSignFld(stdFld.Std_Fld_ID, listRtfStdOfStd);
        }

        private static bool IsSignFld(int fldId, List<ES_RtfStdModel> listRtfStdOfStd)
        {
            return listRtfStdOfStd.Any(rtf => CDAL.QueryBy<int>(CSql_SERIA.Rtfs_get_sel_fld, rtf.RtfId.ToString()).Contains(fldId));
        }
    }
}
