/*
 * Holds two static helpers: one picks which of a table's fields take effect, the other sets a
 * sum-mode flag from a condition string.
 */
using MiviBex.DAL;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Web;

namespace MiviBex.BLL
{
    public partial class ES_BITableBLL
    {
        /// <summary>
        /// 获取最终生效的字段列表。
        /// </summary>
        public static List<ES_BITableFieldModel> GetFinalFldList(ES_BITableModel table)
        {
            // Built-in tables get back the model's own list instance, not a copy.
            List<ES_BITableFieldModel> flds = table.FieldList;
            if (table.BuiltIn == 0)  //非内置表
            {
                // Keeps fields whose SendOutFld is null or 0.
                flds = flds.Where(p => !p.SendOutFld.HasValue || p.SendOutFld == 0).ToList();
            }
            return flds;
        }

        public static int CondHasSumMode(string where, int hasSumMode)
        {
            // A nonzero flag comes back unchanged. With 0 and "Income > 0", the case-sensitive
            // substring match returns 1.
            if (hasSumMode == 0)//hasSumModel为1的的情况,如果有其他的合计方式,就不再判断了
            {
                //有分组条件或4个聚合字段中的任何一个的时候
                if (where.Contains("StoreLoss") || where.Contains("ConsumeQuantity") || where.Contains("Income") || where.Contains("Lost") || where.Contains("Surplus"))
                {
                    hasSumMode = 1;
                }
            }
            return hasSumMode;
        }
    }
}
