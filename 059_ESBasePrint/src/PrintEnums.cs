/// <summary>
/// How the equal values of a merged field join, named by the style of its table (the flag that
/// PageExporter reads): a table repeated by rows (2) merges down a column, one repeated by
/// columns (3) along a row.
/// </summary>
internal enum TableMergeMode
{
    MergeColumns = 2,
    MergeRows = 3,
}

/// <summary>
/// The sections of SectionKind under the names PageExporter gives them: the rows above the
/// title range (TOP), the title range repeated on each page (BODY), the detail (NORMAL), the
/// footer range repeated on each page (FOOTER) and the rows below it (BOTTOM).
/// </summary>
internal enum track_type
{
    TOP = SectionKind.ReportHeader,
    BODY = SectionKind.PageHeader,
    NORMAL = SectionKind.Detail,
    FOOTER = SectionKind.PageFooter,
    BOTTOM = SectionKind.ReportFooter,
}
