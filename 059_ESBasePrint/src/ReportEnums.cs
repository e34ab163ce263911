/*
 * Enumerations for a report printer: field data types, border line styles and weights, field
 * targets, print options, print scope, measurement units, report sections, vertical alignment,
 * report layouts, text orientation and dash kinds. Many members carry explicit values, so their
 * integer form does not depend on the order in which they are declared.
 */
using CLDBCommon;

internal enum FieldType
{
    esPrtTypeIn = -1,
    esPrtTypeNum = 1,
    esPrtTypeString = 2,
    esPrtTypeDate = 3,
    esPrtTypeLogic = 4,
    esPrtTypeVar = 5,
    /// <summary>
    /// esPrtTypeNone is listed after esPrtTypeVar, but its value is 0, which makes it the default
    /// value of any FieldType field.
    /// </summary>
    esPrtTypeNone = 0,
    esPrtTypePic = 6,
    esPrtTypeLink = 7,
    esPrtTypeNText = 8,
    esPrtTypeComplex = 9
}

internal enum BorderLineStyle
{
    xlContinuous = 1,
    xlDash = -4115,
    xlDashDot = 4,
    xlDashDotDot = 5,
    xlDot = -4118,
    xlDouble = -4119,
    xlSlantDashDot = 13,
    xlLineStyleNone = -4112
}

internal enum BorderWeight
{
    xlHairLine = 1,
    xlMedium = -4138,
    xlThick = 4,
    xlThin = 2
}

internal enum FieldTarget
{
    esFTData,
    esFTRow,
    esTColumn
}

/// <summary>
/// There are no explicit values here, so each member's number is its position counted from 0, and
/// inserting a member shifts every later value.
/// </summary>
internal enum PrintOption
{
    ePageHeader,
    ePageFooter,
    eMargin,
    eOrientation,
    eZoom,
    eWebPageHeader,
    eWebPageFooter,
    eIgnoreColor,
    eIgnoreLine,
    ePrintArea,
    LMargin,
    TMargin,
    RMargin,
    BMargin,
    ePagerNo,
    ePagerWidth,
    ePagerHeight,
    ePagerSizeUnit,
    eOverprint,
    ePrintFlds,
    eNoPrint_rngType,
    eFldsNotPrint,
    eComputerName,
    ePaperName,
    eFooterFixed,
    eRptFooterFixed,
    eRefreshHeight,
    eFitToPagesWide,
    eFitToPagesTall
}

internal enum PrintScope
{
    specific,
    all,
    none
}

internal enum MeasureUnit
{
    esCM,
    esInch,
    esPound,
    esTenthsOfMM
}

internal enum SectionKind
{
    /// <summary>
    /// Values run from 2 down to -2 in order from report header to report footer, with Detail at 0.
    /// </summary>
    ReportHeader = 2,
    PageHeader = 1,
    Detail = 0,
    PageFooter = -1,
    ReportFooter = -2
}

internal enum VerticalAlignment
{
    Top,
    Middle,
    Bottom
}

internal enum ReportLayout
{
    /// <summary>
    /// Numbering starts at 1, so a zeroed ReportLayout matches no named member.
    /// </summary>
    esSimple = 1,
    esByRow = 2,
    esByCol = 3,
    esCross = 4
}

internal enum TextOrientation
{
    xlDownward = -4170,
    xlHorizontal = -4128,
    xlUpward = -4171,
    xlVertical = -4166
}

internal enum LineDash
{
    IsSolid,
    IsDash,
    IsDot,
    IsDashDot,
    IsDashDotDot,
    IsNull
}
