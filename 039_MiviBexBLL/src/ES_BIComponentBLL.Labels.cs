/*
 * Builds two static lookup tables, once per type, that turn integer codes into display labels
 * localized through LangHelper.GetString.
 */
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Web;

using CLDBCommon;

using ESCore3;
using System.Data.SqlClient;



using MiviBex.Model;
using MiviBex.Common;
using MiviBex.DAL;
using System.Transactions;

namespace MiviBex.BLL
{
    /// <summary>
    /// 组件业务层
    /// </summary>
    public partial class ES_BIComponentBLL
    {
        /// <summary>
        /// Shared by all instances; the labels are fixed in whatever language LangHelper resolves
        /// when the static constructor runs.
        /// </summary>
        static Dictionary<int, string> CompareOperatorDict, SumModeComputeDict;
        static ES_BIComponentBLL()
        {
            // Codes 1 to 10 label comparison operators, from greater than through does not
            // contain.
            CompareOperatorDict = new Dictionary<int, string>() { { 1, LangHelper.GetString("大于") }, { 2, LangHelper.GetString("小于") },{ 3, LangHelper.GetString("大于等于")},{ 4, LangHelper.GetString("小于等于") },{ 5, LangHelper.GetString("等于") },{ 6, LangHelper.GetString("不等于") },{ 7, LangHelper.GetString("包含") },{ 8, LangHelper.GetString("开始于")},{ 9, LangHelper.GetString("结束于")},{ 10, LangHelper.GetString("不包含")} };
            // Codes 1 to 8 label ways of combining conditions, such as and, or and not.
            SumModeComputeDict = new Dictionary<int, string>() { { 1, LangHelper.GetString("并且")}, { 2, LangHelper.GetString("或者")}, { 3, LangHelper.GetString("并非")}, { 4, LangHelper.GetString("异或") }, { 5, LangHelper.GetString("以及") }, { 6, LangHelper.GetString("不为") }, { 7, LangHelper.GetString("与"  ) }, { 8, LangHelper.GetString("一些") } };
        }
    }
}
