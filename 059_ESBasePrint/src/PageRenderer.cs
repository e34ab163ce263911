/// <summary>
/// Rasterises a range of print pages into bitmaps, using data read from database tables. A caller
/// sets MaxPage, then PageRange, which clamps a start and end page into layout fields, then
/// ResetPage to put layout.Pages at the start, then RenderAll, which calls RenderPage once per page
/// while advancing layout.Pages. RenderPage reads the sheet's paper size, then draws cells, shapes
/// and any watermark onto one bitmap that it appends to Pages. Each cell gets its style, font and
/// four borders through LoadStyle, LoadFont and LoadBorder, each a separate query on the accessor
/// passed to SetDatabase, which must be set before rendering.
/// </summary>
internal class PageRenderer
{

    private bool skipEmpty;

    private bool printAll;

    private PrintSettings settings;

    /// <summary>
    /// Accessor used for every query in this class; it stays null until SetDatabase is called.
    /// </summary>
    private CLDBCommon.IDBAccessor database;

    private PrintSettings Settings
    {
        get
        {
            return settings;
        }
        set
        {
            settings = value;
        }
    }

    private CLDBCommon.IDBAccessor Database
    {
        get
        {
            return database;
        }
        set
        {
            database = value;
        }
    }

    internal System.Collections.Generic.List<System.Drawing.Bitmap> Pages
    {
        get
        {
            return pages;
        }
    }

    internal bool SkipEmpty
    {
        get
        {
            return skipEmpty;
        }
        set
        {
            skipEmpty = value;
        }
    }

    internal bool PrintAll
    {
        get
        {
            return printAll;
        }
        set
        {
            printAll = value;
        }
    }

    /// <summary>
    /// Stores the highest page number in layout.FirstRow; PageRange clamps against it, so set this
    /// first.
    /// </summary>
    internal int MaxPage
    {
        set
        {
            layout.FirstRow = value;
        }
    }

    /// <summary>
    /// Page number that the next RenderPage call will draw; RenderAll advances it by one per page.
    /// </summary>
    internal int CurrentPage
    {
        get
        {
            return layout.Pages;
        }
    }

    /// <summary>
    /// Parses text of the form "n,range", where range is "0" for all pages or "first-last". The
    /// leading part, when StringListHelper.IsNumeric accepts it, goes to layout.LastColumn as its
    /// absolute value, with 0 raised to 1. A comma is expected, and so is a hyphen unless range is
    /// "0", because parts[1] and the second split element are indexed directly.
    /// </summary>
    internal string PageRange
    {
        set
        {
            pageRange = value;
            string[] parts = value.Split(',');
            if ((StringListHelper.IsNumeric(parts[0])))
            {
                layout.LastColumn = System.Math.Abs(int.Parse(parts[0]));
            }
            if ((layout.LastColumn == 0))
            {
                layout.LastColumn = 1;
            }
            string range = parts[1];
            // All pages: start at 1 and end at the value given to MaxPage.
            if ((range == "0"))
            {
                layout.LastRow = 1;
                layout.FirstColumn = layout.FirstRow;
                return;
            }
            string first = range.Split('-')[0];
            string last = range.Split('-')[1];
            // An empty side of the hyphen means 1, so "-" alone gives pages 1 to 1; non-numeric
            // text makes int.Parse throw.
            layout.LastRow = (string.IsNullOrEmpty(first) ? 1 : int.Parse(first));
            layout.FirstColumn = (string.IsNullOrEmpty(last) ? 1 : int.Parse(last));
            // A start below 1 or past MaxPage falls back to 1; an end before the start is raised
            // to the start, and an end past MaxPage is cut to it. With MaxPage 10, "1,3-20" gives
            // 3 to 10 and "1,5-2" gives 5 to 5.
            if (((layout.LastRow < 1) || (layout.LastRow > layout.FirstRow)))
            {
                layout.LastRow = 1;
            }
            if ((layout.FirstColumn < layout.LastRow))
            {
                layout.FirstColumn = layout.LastRow;
                return;
            }
            if ((layout.FirstColumn > layout.FirstRow))
            {
                layout.FirstColumn = layout.FirstRow;
            }
        }
    }

    /// <summary>
    /// Rewinds layout.Pages to the range start; call it after PageRange and before RenderAll so
    /// rendering begins at the first requested page.
    /// </summary>
    internal void ResetPage()
    {
        layout.Pages = layout.LastRow;
    }
    private string pageRange = "";

    /// <summary>
    /// Sheet info keyed by page number and filled by RenderPage; when a page is rendered again, the
    /// first entry is kept.
    /// </summary>
    private System.Collections.Generic.Dictionary<int, SheetInfo> sheets = new System.Collections.Generic.Dictionary<int, SheetInfo>();

    private PrintLayout layout = new PrintLayout();

    /// <summary>
    /// Bitmaps produced by RenderPage in render order; each call appends one.
    /// </summary>
    private System.Collections.Generic.List<global::System.Drawing.Bitmap> pages = new System.Collections.Generic.List<global::System.Drawing.Bitmap>();

    /// <summary>
    /// Output resolution, which scales both the bitmap size and the drawing zoom in RenderPage; at
    /// 96 the dpi part of the zoom is exactly 1.
    /// </summary>
    internal int dpi = 96;

    internal PageRenderer(PrintSettings printSettings)
    {
        Settings = printSettings;
    }

    internal void SetDatabase(CLDBCommon.IDBAccessor accessor)
    {
        Database = accessor;
    }

    /// <summary>
    /// Renders pages layout.LastRow through layout.FirstColumn inclusive. The loop counter only
    /// counts, while RenderPage reads layout.Pages, which must already equal the start (see
    /// ResetPage). For 3 to 5 it draws pages 3, 4 and 5 and leaves layout.Pages at 6. Exceptions
    /// from RenderPage propagate; otherwise it returns true.
    /// </summary>
    internal bool RenderAll()
    {
        for (int page = layout.LastRow; (page <= layout.FirstColumn); page++)
        {
            RenderPage();
            layout.Pages = (layout.Pages + 1);
        }
        return true;
    }

    /// <summary>
    /// Builds a font from the font row with the given id, scaled by scale. A missing row gives
    /// Settings.FontName at 10 times scale. Otherwise each style flag equal to 1 is OR-ed in, an
    /// empty name falls back to Settings.FontName and a size of 0 to PrintSettings.DefaultFontSize.
    /// Both branches return true.
    /// </summary>
    internal bool LoadFont(int fontId, out global::System.Drawing.Font font, float scale)
    {
        bool result;
        using (CLDBCommon.IESRecordset ies_RS = Database.ExecQuery(" select * from font where fontId = " + fontId, null, null))
        {
            if (ies_RS.eof)
            {
                font = new global::System.Drawing.Font(Settings.FontName, 10f * scale);
                result = true;
            }
            else
            {
                string family;
                int emSize;
                System.Drawing.FontStyle fontStyle = System.Drawing.FontStyle.Regular;
                if ((ies_RS.get_fieldsInt("bold", 0) == 1))
                {
                    fontStyle |= System.Drawing.FontStyle.Bold;
                }
                if ((ies_RS.get_fieldsInt("italic", 0) == 1))
                {
                    fontStyle |= System.Drawing.FontStyle.Italic;
                }
                if ((ies_RS.get_fieldsInt("strikeout", 0) == 1))
                {
                    fontStyle |= System.Drawing.FontStyle.Strikeout;
                }
                if ((ies_RS.get_fieldsInt("underline", 0) == 1))
                {
                    fontStyle |= System.Drawing.FontStyle.Underline;
                }
                if ((!string.IsNullOrEmpty(ies_RS.get_fieldsText("name"))))
                {
                    family = ies_RS.get_fieldsText("name");
                }
                else
                {
                    family = Settings.FontName;
                }
                if ((ies_RS.get_fieldsInt("size", 0) == 0))
                {
                    emSize = PrintSettings.DefaultFontSize;
                }
                else
                {
                    emSize = ies_RS.get_fieldsInt("size", 0);
                }
                // The scaled size is truncated to a whole number: size 11 at scale 1.5 gives 16.5,
                // which is stored as 16.
                emSize = ((int)(emSize * scale));
                font = new global::System.Drawing.Font(family, emSize, fontStyle);
                result = true;
            }
        }
        return result;
    }

    /// <summary>
    /// Reads one border row into style. A missing row gives an empty colour, a solid dash and width
    /// 0. The colour goes through PrintSettings.IntToColor, the style integer is cast straight to
    /// DashStyle, and the width is read as an integer. Both branches return true.
    /// </summary>
    internal bool LoadBorder(int borderId, out LineStyle style)
    {
        style = new LineStyle();
        bool result;
        using (CLDBCommon.IESRecordset iESRecordset = Database.ExecQuery(string.Format("select * from border where borderId = '{0}'", borderId.ToString()), null, null))
        {
            if (iESRecordset.eof)
            {
                style.Color = global::System.Drawing.Color.Empty;
                style.Dash = System.Drawing.Drawing2D.DashStyle.Solid;
                style.Width = 0f;
                result = true;
            }
            else
            {
                style.Color = PrintSettings.IntToColor(iESRecordset.get_fieldsInt("color", 0));
                style.Dash = (System.Drawing.Drawing2D.DashStyle)iESRecordset.get_fieldsInt("style", 0);
                string[] compoundParts;
                // compoundarray is space-separated and needs at least four numbers, each parsed
                // with float.Parse; when it is empty, Pattern keeps the value the new LineStyle
                // was given.
                if ((!string.IsNullOrEmpty(iESRecordset.get_fieldsText("compoundarray"))))
                {
                    compoundParts = iESRecordset.get_fieldsText("compoundarray").Split(' ');
                    style.Pattern = new float[]
                    {
                            float.Parse(compoundParts[0]), 
                            float.Parse(compoundParts[1]), 
                            float.Parse(compoundParts[2]), 
                            float.Parse(compoundParts[3])
                    };
                }
                style.Width = (float)iESRecordset.get_fieldsInt("width", 0);
                result = true;
            }
        }
        return result;
    }

    /// <summary>
    /// Draws the page numbered layout.Pages. It looks up the page's sheet, sizes a white bitmap
    /// from that sheet, then paints cells in ID order, shapes in Zorder order and finally the
    /// watermark, so later layers cover earlier ones.
    /// </summary>
    private void RenderPage()
    {
        SheetInfo sheet = LoadSheetInfo();
        if ((!sheets.ContainsKey(layout.Pages)))
        {
            sheets.Add(layout.Pages, sheet);
        }
        // Sheet sizes come from paper sizes in hundredths of an inch, so width times dpi over 100
        // gives pixels under integer division: 827 at 96 dpi gives 79392 / 100 = 793.
        global::System.Drawing.Bitmap bitmap = new global::System.Drawing.Bitmap((sheet.Width * dpi / 100), (sheet.Height * dpi / 100));
        using (System.Drawing.Graphics graphics = global::System.Drawing.Graphics.FromImage(bitmap))
        {
            // Zoom is the sheet's Zoom setting taken as a percentage, times dpi/96: "100" at 96
            // dpi gives 1.0, and at 192 dpi gives 2.0. With PageUnit set to Point it scales all
            // drawing, and it is also passed on to scale fonts.
            float zoom = ((float.Parse(Settings.PageSettingsTable[sheet.SheetId]["Zoom"]) / 100f) * (1f * ((float)dpi) / 96f));
            graphics.Clear(System.Drawing.Color.White);
            graphics.PageScale = zoom;
            graphics.PageUnit = System.Drawing.GraphicsUnit.Point;
            graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
            graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
            graphics.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;
            graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
            graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality;
            string sQLText = string.Format("select * from __CELL WHERE p= '{0}' ORDER BY ID ", layout.Pages);
            using (CLDBCommon.IESRecordset ies_RS = Database.ExecQuery(sQLText, null, null))
            {
                while ((!ies_RS.eof))
                {
                    TableCell cell = new TableCell();
                    // Cells that LoadCell rejects are skipped without drawing; MoveNext still
                    // runs, so the loop advances.
                    if ((LoadCell(ies_RS, ref cell, zoom)))
                    {
                        cell.DrawCell(graphics, -1f, -1f);
                    }
                    ies_RS.MoveNext();
                }
            }
            sQLText = string.Format("select * from __Shape where Page = '{0}' order by Zorder", layout.Pages);
            using (CLDBCommon.IESRecordset ies_RS = Database.ExecQuery(sQLText, null, null))
            {
                while ((!ies_RS.eof))
                {
                    EmbeddedImage image = new EmbeddedImage();
                    image.Top = (float)ies_RS.get_fieldsDouble("Top", 0);
                    image.Left = (float)ies_RS.get_fieldsDouble("Left", 0);
                    image.Height = (float)ies_RS.get_fieldsDouble("Height", 0);
                    image.Width = (float)ies_RS.get_fieldsDouble("Width", 0);
                    image.ImageData = ies_RS.get_fieldsText("src");
                    image.DrawImage(graphics);
                    ies_RS.MoveNext();
                }
            }
            //水印水印////
            sQLText = string.Format("select * from waterMarking where SheetId = '{0}' ", sheet.SheetId);
            using (CLDBCommon.IESRecordset ies_RS = Database.ExecQuery(sQLText, null, null))
            {
                // Only the first watermark row for the sheet is read.
                if (ies_RS.rowCount > 0)
                {
                    WaterMarking waterMarking = new WaterMarking();
                    waterMarking.Word = ies_RS.get_fieldsText("content", "");
                    waterMarking.Type = ies_RS.get_fieldsInt("type", 0);
                    waterMarking.FontName = ies_RS.get_fieldsText("fontName", "");
                    // The font size is scaled by the same zoom as the cell fonts.
                    waterMarking.FontSize = ies_RS.get_fieldsInt("fontSize", 0) * zoom;
                    waterMarking.FontColor = System.Drawing.Color.FromArgb(ies_RS.get_fieldsInt("fontColor", 0));
                    waterMarking.Angle = ies_RS.get_fieldsInt("angle", 0);
                    waterMarking.Position = ies_RS.get_fieldsInt("position", 0);
                    string base64String = ies_RS.get_fieldsText("image", "");
                    if ((!string.IsNullOrEmpty(base64String)))
                    {
                        byte[] bytes = System.Convert.FromBase64String(base64String);
                        System.IO.Stream stream = new System.IO.MemoryStream(bytes);
                        waterMarking.Image = new System.Drawing.Bitmap(stream);
                    }
                    waterMarking.Opacity = ies_RS.get_fieldsInt("opacity", 0);
                    // Sheet size in hundredths of an inch times 0.72 gives points (1/72 inch): 827
                    // becomes 595.44, which is cast to 595.
                    waterMarking.Height = (int)(sheet.Height * 0.72);
                    waterMarking.Width = (int)(sheet.Width * 0.72);
                    waterMarking.ImgWidth = ies_RS.get_fieldsInt("ImgWidth", 0);
                    waterMarking.ImgHeight = ies_RS.get_fieldsInt("ImgHeight", 0);
                    waterMarking.Create(graphics);
                }
            }
        }
        // The bitmap is added after its Graphics has been disposed, so it holds the finished
        // drawing.
        pages.Add(bitmap);
    }

    /// <summary>
    /// Fills cell from the current record: bounds from its position columns, then style, font and
    /// four borders. It returns false, and the caller then skips the cell, when the record set is
    /// at its end, when a style, font or border lookup fails, or when the style lists fewer than
    /// four border ids. cell is replaced by a fresh CreateCell result before the lookups run.
    /// </summary>
    private bool LoadCell(CLDBCommon.IESRecordset rs, ref TableCell cell, float scale)
    {
        if (rs.eof)
        {
            return false;
        }
        float left = (float)rs.get_fieldsDouble("left", 0);
        float top = (float)rs.get_fieldsDouble("Top", 0);
        float width = (float)rs.get_fieldsDouble("Width", 0);
        float height = (float)rs.get_fieldsDouble("Height", 0);
        cell = CreateCell(left, top, width, height);
        CellFormat format;
        if ((!LoadStyle(rs.get_fieldsInt("styleID", 0), out format)))
        {
            return false;
        }
        global::System.Drawing.Font font;
        if ((!LoadFont(format.X, out font, scale)))
        {
            return false;
        }
        cell.font = font;
        char[] separator = new char[]
        {
                ' '
        };
        // Border ids are space-separated in the order left, right, top, bottom; each must parse as
        // an int, or int.Parse throws.
        string[] borderIds = format.Text.Split(separator);
        if (borderIds.Length < 4)
        {
            return false;
        }
        LineStyle topBorder;
        LineStyle leftBorder;
        LineStyle bottomBorder;
        LineStyle rightBorder;
        if ((!LoadBorder(int.Parse(borderIds[0]), out leftBorder)) || (!LoadBorder(int.Parse(borderIds[1]), out rightBorder)) || (!LoadBorder(int.Parse(borderIds[2]), out topBorder)) || (!LoadBorder(int.Parse(borderIds[3]), out bottomBorder)))
        {
            return false;
        }
        cell.text = rs.get_fieldsText("txt", "");
        // cell.backColor takes the BgColor value that LoadStyle keeps in format.ForeColor, and
        // cell.foreColor takes the txtColor value kept in format.BackColor.
        cell.backColor = format.ForeColor;
        cell.foreColor = format.BackColor;
        cell.font = font;
        cell.borders.Top = topBorder;
        cell.borders.Left = leftBorder;
        cell.borders.Bottom = bottomBorder;
        cell.borders.Right = rightBorder;
        cell.format = format.Format;
        // The other style values sit in general CellFormat fields: Width holds Orientation, Y
        // holds AutoWrap, Height holds Indent and Visible holds ShrinkToFit.
        cell.angle = format.Width;
        cell.wordWrap = (format.Y == 1);
        cell.indent = format.Height;
        cell.shrinkToFit = format.Visible;
        // For a row flagged isCopy the text is suppressed, and the cell's height, width and
        // heightAll are handed on as its left, right and top margins.
        if ((rs.get_fieldsInt("isCopy", 0) == 1))
        {
            cell.suppressText = true;
            cell.leftMargin = height;
            cell.rightMargin = width;
            cell.topMargin = (float)rs.get_fieldsDouble("heightAll", 0);
        }
        else
        {
            cell.suppressText = false;
        }
        return true;
    }

    /// <summary>
    /// Base cell at the given bounds with an empty background, black text and four zero-width solid
    /// borders, for LoadCell to overwrite.
    /// </summary>
    private TableCell CreateCell(float left, float top, float width, float height)
    {
        TableCell result = new TableCell();
        result.bounds = new global::System.Drawing.RectangleF(new global::System.Drawing.PointF(left, top), new global::System.Drawing.SizeF(width, height));
        result.backColor = global::System.Drawing.Color.Empty;
        result.foreColor = global::System.Drawing.Color.Black;
        BorderSet borders = new BorderSet();
        ResetLine(ref borders.Top);
        ResetLine(ref borders.Left);
        ResetLine(ref borders.Bottom);
        ResetLine(ref borders.Right);
        result.borders = borders;
        return result;
    }

    private void ResetLine(ref LineStyle line)
    {
        line.Color = global::System.Drawing.Color.Empty;
        line.Dash = System.Drawing.Drawing2D.DashStyle.Solid;
        line.Width = 0f;
    }

    /// <summary>
    /// Reads the style row with the given id into format. A missing row gives centred, top-aligned
    /// defaults, black text, no background and borders "0 0 0 0". An empty borders value is also
    /// replaced by "0 0 0 0", so LoadCell always finds four ids. Alignment integers are cast to
    /// StringAlignment, where 0 is Near, 1 Center and 2 Far. Both branches return true.
    /// </summary>
    private bool LoadStyle(int styleId, out CellFormat format)
    {
        format = new CellFormat();
        bool result;
        using (CLDBCommon.IESRecordset iESRecordset = Database.ExecQuery("Select * from style where id = " + styleId, null, null))
        {
            if (iESRecordset.eof)
            {
                format.Format.Alignment = System.Drawing.StringAlignment.Center;
                format.Format.LineAlignment = System.Drawing.StringAlignment.Near;
                format.Width = 0;
                format.Y = 0;
                format.Text = "0 0 0 0";
                format.ForeColor = global::System.Drawing.Color.Empty;
                format.BackColor = global::System.Drawing.Color.Black;
                format.X = 0;
                format.Index = 0;
                format.Height = 0;
                format.Visible = false;
                result = true;
            }
            else
            {
                format.Format.Alignment = (System.Drawing.StringAlignment)iESRecordset.get_fieldsInt("alignment", 0);
                format.Format.LineAlignment = (System.Drawing.StringAlignment)iESRecordset.get_fieldsInt("lineAlignment", 0);
                format.Width = iESRecordset.get_fieldsInt("Orientation", 0);
                format.Text = iESRecordset.get_fieldsText("borders");
                format.Y = iESRecordset.get_fieldsInt("AutoWrap", 0);
                // A colour value of 0 means none: BgColor 0 gives Color.Empty and txtColor 0 gives
                // black, while other values go through PrintSettings.IntToColor.
                format.ForeColor = ((iESRecordset.get_fieldsInt("BgColor", 0) == 0) ? global::System.Drawing.Color.Empty : PrintSettings.IntToColor(iESRecordset.get_fieldsInt("BgColor", 0)));
                format.BackColor = ((iESRecordset.get_fieldsInt("txtColor", 0) == 0) ? global::System.Drawing.Color.Black : PrintSettings.IntToColor(iESRecordset.get_fieldsInt("txtColor", 0)));
                format.X = iESRecordset.get_fieldsInt("FontID", 0);
                format.Index = iESRecordset.get_fieldsInt("ID", 0);
                format.Height = iESRecordset.get_fieldsInt("Indent", 0);
                format.Visible = (iESRecordset.get_fieldsInt("ShrinkToFit", 0) == 1);
                if ((string.IsNullOrEmpty(format.Text)))
                {
                    format.Text = "0 0 0 0";
                }
                result = true;
            }
        }
        return result;
    }

    /// <summary>
    /// Finds the sheet of page layout.Pages in cell_all and derives the page size from that sheet's
    /// paper size. A page with no row throws ArgumentException with a resource text, which aborts
    /// RenderPage and RenderAll. Landscape swaps the sides: a paper size of 827 by 1169 becomes
    /// width 1169 and height 827.
    /// </summary>
    private SheetInfo LoadSheetInfo()
    {
        SheetInfo result = new SheetInfo();
        string sQLText = "select distinct p,sh from cell_all where p = ? ";
        CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
        cESParams.SetInt(0, "", layout.Pages, false, null);
        using (CLDBCommon.IESRecordset ies_RS = Database.ExecQuery(sQLText, cESParams, null))
        {
            if (ies_RS.eof)
            {
                throw new System.ArgumentException(ResourceHelper.GetResourceText(22610));
            }
            result.SheetId = ies_RS.get_fieldsInt("sh", 0);
        }
        System.Drawing.Printing.PaperSize paperSize = Settings.GetPaperSize(result.SheetId);
        bool isLandscape = Settings.IsLandscape(result.SheetId);
        result.Height = (isLandscape ? paperSize.Width : paperSize.Height);
        result.Width = (isLandscape ? paperSize.Height : paperSize.Width);
        return result;
    }
}
