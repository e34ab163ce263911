/*
 * Holds the query data, the menu scenario and the form settings for a query view, and fills in the
 * print watermark text for it. HasWaterMarking decides whether any of the work applies.
 * MakeWaterMarkingWord then rewrites the watermark's Word in place in three steps. It first
 * replaces placeholders with the current user's details, then with the given field values, and
 * finally strips any remaining tag that starts with "<T".
 */
using ESWeb10;
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
namespace EsWeb.Models
{
    public class MbQryViewModel : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        private ESQryData m_oData;
        private MbScenario m_oScenario;

        /// <summary>
        /// 表单信息
        /// </summary>
        private MbFuncInfo m_oFuncInfo;

        public MbQryViewModel(ESQryData data, MbScenario scenario, MbFuncInfo funcInfo)
        {
            m_oData = data;
            m_oScenario = scenario;
            m_oFuncInfo = funcInfo;
            _Init();
        }

        /// <summary>
        /// 菜单数据
        /// </summary>
        public MbScenario Scenario
        {
            get { return m_oScenario; }
        }

        /// <summary>
        /// 查询数据
        /// </summary>
        public ESQryData QryData
        {
            get { return m_oData; }
        }
      /// <summary>
      /// 判断是否有设置打印水印字 
      /// </summary>
      /// <returns></returns>
      public bool HasWaterMarking()
        {
            if (m_oFuncInfo == null) return false;
            if (m_oFuncInfo.WaterMarkingUseType == CESEnum_WaterMarkingUseType.noUse) return false;
            // The watermark counts as set for this view only when the use range string contains
            // "2" anywhere in it.
            if (m_oFuncInfo.WaterMarkingUseRange.IndexOf("2") < 0) return false;
            if (m_oFuncInfo.ESWaterMarking == null) return false;
            return true;
        }


        void _Init()
        {
        }
        /// <summary>
        /// 制作打印水印字
        /// </summary>
        /// <param name="st"></param>
        /// <param name="allFlds"></param>
        public void MakeWaterMarkingWord(CESTypeConnState st, Dictionary<int, string> allFlds)
        {
            // Word is overwritten in place, so after one call its placeholders are gone and a
            // later call has nothing left to fill.
            if (HasWaterMarking())
            {
                // The user-info keys are looked up case-insensitively here, but the Replace below
                // matches "<key>" ordinally and case-sensitively.
                Dictionary<String, object> ht = new Dictionary<String, object>(StringComparer.OrdinalIgnoreCase);
                //处理当前用户的自定义字段标签内容
                cESM workFlow = new cESM();
                workFlow.Connect(st, "", "");
                workFlow.getUserInfo(ref ht, st.loginInfo.userId, true);

                foreach (string key in ht.Keys)
                {
                    m_oFuncInfo.ESWaterMarking.WaterMarking.Word = m_oFuncInfo.ESWaterMarking.WaterMarking.Word.Replace("<" + key + ">", ht[key].ToString());
                }

                //处理当前信息内容
                foreach (int i in allFlds.Keys)
                {
                    cESQryFld fld = m_oData.Qry20.Flds.ItemById(i);
                    // Field placeholders are built from the query field's table id and field id,
                    // so a field with DtId 3 and FldId 7 fills every "<T3.F7>".
                    string key = "T" + fld.DtId + ".F" + fld.FldId;
                    key = "<" + key + ">";
                    m_oFuncInfo.ESWaterMarking.WaterMarking.Word = m_oFuncInfo.ESWaterMarking.WaterMarking.Word.Replace(key, allFlds[i]);
                }
                // The lazy pattern removes text from "<T" up to the nearest ">", so unfilled tags
                // such as "<T9.F1>" are not printed. Any other tag beginning with "<T" is removed
                // as well.
                Regex r = new Regex(@"\<T.*?\>", RegexOptions.Multiline);
                m_oFuncInfo.ESWaterMarking.WaterMarking.Word = r.Replace(m_oFuncInfo.ESWaterMarking.WaterMarking.Word, "");
            }
        }
    }
}
