/*
 * Holds the settings of one dashboard component as plain data: its title and layout, static text,
 * picture and button options, filter and chart options, and the table, analysis fields, filters,
 * drill entries and jump targets it uses. The class has no behavior of its own; callers fill and
 * read the members directly.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace MiviBex.Model
{
    public class ES_BIComponentModel
    {
        public int CId { get; set; }
        public int TableId { get; set; }
        public int ObjId { get; set; }
        public string Title { get; set; }
        public string TitleHtml { get; set; }
        public bool ShowTitle { get; set; }
        public int ParentCId { get; set; }
        public string BGColor { get; set; }
        public string HintStyle { get; set; }
        public int Interval { get; set; }        
        /// <summary>
        /// IgnoreDataMember keeps SQLTxt out of data-contract serialization, so a copy produced by
        /// such a serializer comes back with it null.
        /// </summary>
        [IgnoreDataMember]
        public string SQLTxt { get; set; }
        public int Type { get; set; }
        public int StaticType { get; set; }
        public string StaticTxt { get; set; }
        public string StaticPic { get; set; }
        public string StaticPicJump { get; set; }
        public string StaticPageURL { get; set; }
        public int StaticButtonType { get; set; }
        public string StaticButtonPic { get; set; }
        public int StaticButtonTheme { get; set; }
        public int StaticButtonClick { get; set; }
        public string StaticButtonJumpUrl { get; set; }
        public bool StaticButtonJumpWin { get; set; }
        public bool StaticButtonJumpParam { get; set; }
        public int FilterType { get; set; }
        public int FilterTableId { get; set; }       
        public string FilterTableFldIds { get; set; }
        public bool FillterMultiSelect { get; set; }
        public string FilterCond { get; set; }
        public int ChartType { get; set; }
        public int ChartStyle { get; set; }
        public string ChartColor { get; set; }
        public string ChartSize { get; set; }
        public string ChartFontColor { get; set; }
        public string Margin { get; set; }
        public bool DTFullData { get; set; }
        public ES_BITableModel Table { get; set; }       
        /// <summary>
        /// AnalyseFldList and UserDrillData are public fields created empty with each instance, so
        /// they are not null on a new object. DynamicFilter, AnalyseDrillList, DrillFilter,
        /// LinkageFilter and JumpList have no initializer and stay null until assigned.
        /// </summary>
        public List<ES_BIAnalyseFldModel> AnalyseFldList = new List<ES_BIAnalyseFldModel>();
        public ES_BIAnalyseFilterModel AnalyseFilter { get; set; }
        public List<ES_BIAnalyseFilterModel> DynamicFilter { get; set; }
        public List<ES_BIAnalyseDrillModel> AnalyseDrillList { get; set; }
        public List<ES_BIAnalyseFilterModel> DrillFilter { get; set; }        
        public List<ES_BIAnalyseFilterModel> LinkageFilter { get; set; }
        public List<ES_BIComponentJumpModel> JumpList { get; set; }

        public List<ES_BIAnalyseUserDrillDataModel> UserDrillData = new List<ES_BIAnalyseUserDrillDataModel>();
        public string RemoteStaticButtonPic { get; set; }
        public string RemoteStaticPic { get; set; }

    }
}
