// Stand-in for Spire.Xls's cell style classes (not served): read from the NPOI cell style.
using System.Drawing;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using NPOI.HSSF.UserModel;
using Spire.Xls.Collections;
using Spire.Xls.Core;

namespace Spire.Xls
{
    public class CellStyle
    {
        internal readonly CellRange Range;
        internal CellStyle(CellRange range) { Range = range; }
        internal ICellStyle S { get { var c = Range.Cell(false); return c != null ? c.CellStyle : Range.Worksheet.Sheet.Workbook.GetCellStyleAt(0); } }

        public BordersCollection Borders { get { return new BordersCollection(this); } }
        public ExcelInterior Interior { get { return new ExcelInterior(this); } }
        public ExcelFont Font { get { return new ExcelFont(S.GetFont(Range.Worksheet.Sheet.Workbook), Range.Worksheet.Sheet.Workbook); } }
        public int Rotation { get { return S.Rotation; } }
        public bool ShrinkToFit { get { return S.ShrinkToFit; } }
        public bool WrapText { get { return S.WrapText; } }

        internal static Color ToColor(IWorkbook book, IColor color, short index)
        {
            byte[] rgb = null;
            if (color is XSSFColor x) rgb = x.RGB;
            else if (book is HSSFWorkbook hb) rgb = hb.GetCustomPalette().GetColor(index)?.RGB;
            return rgb == null ? Color.Empty : Color.FromArgb(rgb[0], rgb[1], rgb[2]);
        }
    }

    public class ExcelInterior
    {
        readonly CellStyle style;
        internal ExcelInterior(CellStyle style) { this.style = style; }

        public Color Color { get { var s = style.S; return CellStyle.ToColor(style.Range.Worksheet.Sheet.Workbook, s.FillForegroundColorColor, s.FillForegroundColor); } }
        public Color PatternColor { get { var s = style.S; return CellStyle.ToColor(style.Range.Worksheet.Sheet.Workbook, s.FillBackgroundColorColor, s.FillBackgroundColor); } }
        public ExcelGradient Gradient { get { return null; } }

        public ExcelPatternType FillPattern
        {
            get
            {
                switch (style.S.FillPattern)
                {
                    case NPOI.SS.UserModel.FillPattern.NoFill: return ExcelPatternType.None;
                    case NPOI.SS.UserModel.FillPattern.SolidForeground: return ExcelPatternType.Solid;
                    case NPOI.SS.UserModel.FillPattern.FineDots: return ExcelPatternType.Percent50;
                    case NPOI.SS.UserModel.FillPattern.AltBars: return ExcelPatternType.Percent25;
                    case NPOI.SS.UserModel.FillPattern.SparseDots: return ExcelPatternType.Percent70;
                    case NPOI.SS.UserModel.FillPattern.ThickHorizontalBands: return ExcelPatternType.DarkHorizontal;
                    case NPOI.SS.UserModel.FillPattern.ThickVerticalBands: return ExcelPatternType.DarkVertical;
                    case NPOI.SS.UserModel.FillPattern.ThickBackwardDiagonals: return ExcelPatternType.DarkDownwardDiagonal;
                    case NPOI.SS.UserModel.FillPattern.ThickForwardDiagonals: return ExcelPatternType.DarkUpwardDiagonal;
                    default: return ExcelPatternType.Solid;
                }
            }
        }
    }

    /// <summary>A gradient fill; NPOI does not read gradients, so interiors report none.</summary>
    public class ExcelGradient
    {
        public Color BackColor { get; set; }
        public Color ForeColor { get; set; }
        public GradientStyleType GradientStyle { get; set; }
        public GradientVariantsType GradientVariant { get; set; }
    }

    public class ExcelFont : Core.IFont
    {
        readonly NPOI.SS.UserModel.IFont f;
        readonly IWorkbook book;
        internal ExcelFont(NPOI.SS.UserModel.IFont font, IWorkbook book) { f = font; this.book = book; }

        public string FontName { get { return f.FontName; } }
        public double Size { get { return f.FontHeightInPoints; } }
        public bool IsBold { get { return f.IsBold; } }
        public bool IsItalic { get { return f.IsItalic; } }
        public bool IsStrikethrough { get { return f.IsStrikeout; } }
        public FontUnderlineType Underline { get { return f.Underline == FontUnderlineType_None ? FontUnderlineType.None : FontUnderlineType.Single; } }
        public Color Color { get { return CellStyle.ToColor(book, (f as XSSFFont)?.GetXSSFColor(), f.Color); } }
        const NPOI.SS.UserModel.FontUnderlineType FontUnderlineType_None = NPOI.SS.UserModel.FontUnderlineType.None;
    }
}

namespace Spire.Xls.Core
{
    public interface IBorder
    {
        LineStyleType LineStyle { get; set; }
        Color Color { get; }
    }

    public interface IFont
    {
        string FontName { get; }
        double Size { get; }
        bool IsBold { get; }
        bool IsItalic { get; }
        bool IsStrikethrough { get; }
        FontUnderlineType Underline { get; }
        Color Color { get; }
    }
}

namespace Spire.Xls.Collections
{
    public class BordersCollection
    {
        readonly CellStyle style;
        internal BordersCollection(CellStyle style) { this.style = style; }

        public IBorder this[BordersLineType type] { get { return new CellBorder(style, type); } }

        class CellBorder : IBorder
        {
            readonly CellStyle style;
            readonly BordersLineType type;
            public CellBorder(CellStyle style, BordersLineType type) { this.style = style; this.type = type; }

            BorderStyle Npoi
            {
                get
                {
                    var s = style.S;
                    switch (type)
                    {
                        case BordersLineType.EdgeTop: return s.BorderTop;
                        case BordersLineType.EdgeBottom: return s.BorderBottom;
                        case BordersLineType.EdgeLeft: return s.BorderLeft;
                        case BordersLineType.EdgeRight: return s.BorderRight;
                        default:
                            bool down = s.BorderDiagonal == BorderDiagonal.Backward || s.BorderDiagonal == BorderDiagonal.Both;
                            bool up = s.BorderDiagonal == BorderDiagonal.Forward || s.BorderDiagonal == BorderDiagonal.Both;
                            return (type == BordersLineType.DiagonalDown ? down : up) ? s.BorderDiagonalLineStyle : BorderStyle.None;
                    }
                }
            }

            // A style set on the border holds for this border object (the workbook is read, not saved).
            LineStyleType? setStyle;

            public LineStyleType LineStyle
            {
                set { setStyle = value; }
                get
                {
                    if (setStyle.HasValue) return setStyle.Value;
                    switch (Npoi)
                    {
                        case BorderStyle.None: return LineStyleType.None;
                        case BorderStyle.Thin: return LineStyleType.Thin;
                        case BorderStyle.Medium: return LineStyleType.Medium;
                        case BorderStyle.Dashed: return LineStyleType.Dashed;
                        case BorderStyle.Dotted: return LineStyleType.Dotted;
                        case BorderStyle.Thick: return LineStyleType.Thick;
                        case BorderStyle.Double: return LineStyleType.Double;
                        case BorderStyle.Hair: return LineStyleType.Hair;
                        case BorderStyle.MediumDashed: return LineStyleType.MediumDashed;
                        case BorderStyle.DashDot: return LineStyleType.DashDot;
                        case BorderStyle.MediumDashDot: return LineStyleType.MediumDashDot;
                        case BorderStyle.DashDotDot: return LineStyleType.DashDotDot;
                        case BorderStyle.MediumDashDotDot: return LineStyleType.MediumDashDotDot;
                        default: return LineStyleType.SlantedDashDot;
                    }
                }
            }

            public Color Color
            {
                get
                {
                    var s = style.S;
                    short idx = type == BordersLineType.EdgeTop ? s.TopBorderColor : type == BordersLineType.EdgeBottom ? s.BottomBorderColor
                        : type == BordersLineType.EdgeLeft ? s.LeftBorderColor : type == BordersLineType.EdgeRight ? s.RightBorderColor : s.BorderDiagonalColor;
                    return CellStyle.ToColor(style.Range.Worksheet.Sheet.Workbook, null, idx);
                }
            }
        }
    }
}
