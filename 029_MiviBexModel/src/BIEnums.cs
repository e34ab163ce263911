namespace MiviBex.Model
{
    // The codes that the BI tables store in their int columns, named as the BLL and the web
    // controllers read them. Base types follow the core's CESEnum_BaseType (1 number, 2 text,
    // 3 date); analyse axes are 1 row, 2 column, 3 value, as the board builder writes them.

    /// <summary>Aggregation of a field (ES_BITableField/ES_BIAnalyseFld.SumMode); 5 is the median.</summary>
    public enum ESumMode { EQUAL = 0, SUM = 1, AVRAGE = 2, MAX = 3, MIN = 4, MEDIAN = 5, COUNT = 6, NUM_COUNT = 7, CUSTOM = 8, CountAll = 9, Count = COUNT, Sum3 = SUM }

    /// <summary>The two sum modes the analyse field settles on a value axis.</summary>
    public enum ComponentSumMode { NoSum = ESumMode.EQUAL, CountD = ESumMode.NUM_COUNT }

    /// <summary>Sum modes of a computed field.</summary>
    public enum EnumESFldSum { ValueExchange = 0, StringConnect = 10 }

    /// <summary>The sum of a field the board builder picks (AutoCreateFld.sum); 0 is none.</summary>
    public static class SumMode
    {
        public const int DoNotStat = 0;
    }

    public enum AnalyseAxisType { Row = 1, Column = 2, Value = 3 }

    /// <summary>Axis codes compared with ES_BIAnalyseFld.Axis as ints.</summary>
    public static class AxisType
    {
        public const int METRICS_GROUP = (int)AnalyseAxisType.Row;
        public const int METRICS_STAT = (int)AnalyseAxisType.Value;
    }

    /// <summary>Date grouping of a field (the codes of ES_DictionaryBLL's GlobalDict_DateGroupType).</summary>
    public enum EDateGroupType { None = 0, Year = 1, HalfYear = 2, Quarter = 3, Month = 4, Week = 5, Day = 6, DateTime = 7 }

    public enum EDataFieldType { Number = 1, String = 2, DateTime = 3 }

    /// <summary>Component kinds of ES_BIComponent.ChartType below the charts: 2 is the pivot table.</summary>
    public enum ChartType { Table = 1, PivotTable = 2, List = 3 }

    public enum ColType { SQLNumber = 1, SQLString = 2, SQLDate = 3 }

    public static class EnumBI
    {
        public enum BaseType { BaseNumber = 1, BaseString = 2, BaseDateTime = 3 }
        public enum TableChartType { Normal = 0, Matrix = 1 }
    }

    public static class EnumBS
    {
        public enum DsType { Design = 0 }
    }

    public enum EChartType
    {
        Bar = 0, Line = 1, Circle = 2, Ring = 3, Petal = 4, LineMarker = 5, Histogram = 6, BarGradient = 7, Cylinder = 8, Pyramid = 9,
        MultiBar = 10, StackBar = 11, ProgressBar = 12, Gauge = 13, GaugeR = 14, GaugeRing = 15
    }

    public enum FilterTypeEnum { Combox = 1, Check = 2, Radio = 3, Numeric = 4, Numeric2 = 5, Numeric3 = 6, Date = 7, DateFromTo = 8 }

    public enum FormatType { Default = 0, Number = 1, Percent = 2, Currency = 3, Date = 4 }

    /// <summary>Fast calculations of an analyse field; the growth ones stand between FastGrass and Market.</summary>
    public enum BIComponentFunc { None = 0, FastGrass = 1, Grow = 2, GrowRate = 3, Market = 4 }

    /// <summary>Drill types of ES_BIAnalyseDrill.Type that keep their field: 2 a code cut by CodeRange (GenSQLTxt), 3 a map's dimension; 1, 4 and 5 step through DrillFldList.</summary>
    public enum ES_BIAnalyseDrillType { DrillDownSameFld = 2, DrillDownSameEn = 3 }

    /// <summary>Relation types of ES_BITableRelation.ReType.</summary>
    public enum ERelationType { LEFT = 0, INNER = 1, RIGHT = 2, FULL = 3, UNION_LEFT = 4 }

    /// <summary>Tree icons, keys of ES_BITableBLL.IconDict.</summary>
    public enum CESEnum_ZTreeIcon { TreeFolder = 1, TreeDataSrc = 1, TreeTable = 2, TreeField = 2 }

    /// <summary>ES_BITable.BuiltIn of a table mirrored from a data source.</summary>
    public enum CESEnum_BITableBI { DsTable = 4, DsView = 5 }

    public enum CESEnum_YN { N = 0, Y = 1 }
    public enum CESEnum_BuiltIn { No = 0, Yes = 1 }
    public enum CESEnum_DefaultRight { AllRight = 1 }
    public enum CESEnum_AuthBy { AuthTo_Role = 0, AuthTo_user = 1 }
    public enum CESEnum_BOType { BIDashBoard = 20 }

    /// <summary>Icons of the tree nodes.</summary>
    public static class NodeIcon
    {
        public const string FolderIcon = "folder";
        public const string BIDashBoardIcon = "dashboard";
        public const string BIAnaysisIcon = "analysis";
    }

    /// <summary>Markers inside ES_BITableField.CalFormula: the field part stands between two "^".</summary>
    public static class FormulaText
    {
        public const string FIELD_LD = "^";
    }
}
