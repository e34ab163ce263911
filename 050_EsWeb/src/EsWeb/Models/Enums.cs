namespace EsWeb.Models
{
    /// <summary>The kind of a workbook posted to the open API (NewCaseByXl): .xls or .xlsx.</summary>
    public enum ExcelType
    {
        xls = 0,
        xlsx = 1
    }

    /// <summary>What the client is to do with a field's lock (none leaves it as it is).</summary>
    public enum LockOp
    {
        none = 0,
        doLock = 1,
        unLock = 2
    }

    /// <summary>Excel's data label positions (the values of its XlDataLabelPosition), read from a chart's XML.</summary>
    public enum XlDataLabelPosition
    {
        xlLabelPositionAbove = 0,
        xlLabelPositionBelow = 1,
        xlLabelPositionBestFit = 5,
        xlLabelPositionCenter = -4108,
        xlLabelPositionCustom = 7,
        xlLabelPositionInsideBase = 4,
        xlLabelPositionInsideEnd = 3,
        xlLabelPositionLeft = -4131,
        xlLabelPositionMixed = 6,
        xlLabelPositionOutsideEnd = 2,
        xlLabelPositionRight = -4152,
        xlLabelPositionInBase = xlLabelPositionInsideBase,
        xlLabelPositionInEnd = xlLabelPositionInsideEnd
    }

    /// <summary>Excel's conditional-format operators (the values of its XlFormatConditionOperator).</summary>
    public enum XlFormatConditionOperator
    {
        xlBetween = 1,
        xlNotBetween = 2,
        xlEqual = 3,
        xlNotEqual = 4,
        xlGreater = 5,
        xlLess = 6,
        xlGreaterEqual = 7,
        xlLessEqual = 8
    }

    /// <summary>Excel's marker styles (the values of its XlMarkerStyle), read from a chart's XML.</summary>
    public enum XlMarkerStyle
    {
        xlMarkerStyleAutomatic = -4105,
        xlMarkerStyleCircle = 8,
        xlMarkerStyleDash = -4115,
        xlMarkerStyleDiamond = 2,
        xlMarkerStyleDot = -4118,
        xlMarkerStyleNone = -4142,
        xlMarkerStylePicture = -4147,
        xlMarkerStylePlus = 9,
        xlMarkerStyleSquare = 1,
        xlMarkerStyleStar = 5,
        xlMarkerStyleTriangle = 3,
        xlMarkerStyleX = -4168
    }

    /// <summary>Excel's line styles (the values of its XlLineStyle), read from a chart's XML.</summary>
    public enum XlLineStyle
    {
        xlDash = -4115,
        xlDashDot = 4,
        xlDashDotDot = 5,
        xlDot = -4118,
        xlSlantDashDot = 13
    }
}
