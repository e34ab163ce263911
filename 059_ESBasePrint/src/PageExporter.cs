/*
 * Turns a template held as XML strings into page-by-page print data in database tables. Generate
 * drives the whole run inside one transaction. First the XML is parsed and written into work
 * tables through a SheetWriter. Then each sheet's print options are applied, hidden and empty
 * cells are dropped, and rows are assigned to sections. Finally rows, cells and shapes are laid
 * out onto numbered pages in __row, __cell and __shape, placeholders are filled, and the cells are
 * copied into cell_all. SetDatabase and the XML properties must be set before Generate.
 * GetPageCount and IsComplete read the page count and finished flag that the run leaves in the
 * layout object.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Drawing.Imaging;
using System.Drawing;
using System.IO;
using System.Xml;
using CLDBCommon;

internal class PageExporter
{
    private int pageIndex = 0;
    private string pageText = "";
    private int sheetIndex;
    private string templateXml;
    private string stylesXml;
    private string contentXml;
    private string sheetXml;
    private string fontXml;
    private string layoutXml;
    /// <summary>
    /// One XmlDocument is reused for all four XML strings. Each LoadXml replaces its content, so
    /// the element fields below are captured right after the load that produced them.
    /// </summary>
    private System.Xml.XmlDocument xmlDocument = new System.Xml.XmlDocument();
    private System.Xml.XmlElement shapesRoot;
    private System.Xml.XmlElement templateRoot;
    private System.Xml.XmlElement tablesElement;
    private System.Xml.XmlElement sheetsElement;
    private System.Xml.XmlElement cssElement;
    private System.Xml.XmlElement valuesRoot;
    private System.Xml.XmlElement cellsElement;
    private System.Xml.XmlElement propertiesRoot;
    private IDBAccessor database;
    private PrintSettings settings;
    private SheetWriter sheetWriter;
    /// <summary>
    /// FirstRow holds the total page count once Paginate has run, and Collate turns true only when
    /// BuildPages reaches its end. GetPageCount and IsComplete read these two values.
    /// </summary>
    private PrintLayout layout = new PrintLayout();
    /// <summary>
    /// Only stores the settings and clears the page state; the database accessor arrives later
    /// through SetDatabase and must be in place before Generate.
    /// </summary>
    internal PageExporter(PrintSettings printSettings)
    {
        settings = printSettings;
        Reset();
    }
    /// <summary>
    /// Clears the page counters and the finished flag, so IsComplete is false and GetPageCount is 0
    /// until a run completes.
    /// </summary>
    private void Reset()
    {
        pageIndex = 0;
        pageText = "";
        layout.FirstRow = 0;
        layout.Collate = false;
    }
    internal void SetDatabase(IDBAccessor accessor)
    {
        Accessor = accessor;
    }
    /// <summary>
    /// Builds a fresh SheetWriter on the current accessor and recreates the work schema before the
    /// transaction starts. It then runs three stages in a fixed order: sheet data, then sheet
    /// options, then pagination. Later stages read tables that earlier ones fill. Any exception
    /// rolls the transaction back and is rethrown as an ArgumentException whose message is resource
    /// text 22616 followed by the original message. The sheet argument is passed to BuildSheets.
    /// </summary>
    internal bool Generate(int sheet)
    {
        try
        {
            Writer = new SheetWriter(Settings);
            Writer.SetAccessor(Accessor);
            Writer.RecreateSchema();
            Accessor.BeginTrans();
            if (!BuildSheets(sheet))
            {
                return false;
            }
            if (!ApplySheetOptions())
            {
                return false;
            }
            if (!BuildPages())
            {
                return false;
            }
            Accessor.CommitTrans();
            return true;
        }
        catch (Exception ex)
        {
            Accessor.RollbackTrans();
            throw new System.ArgumentException(ResourceHelper.GetResourceText(22616) + ex.Message);
        }
    }
    /// <summary>
    /// Copies the parsed XML into work tables through the writer. The order matters: properties
    /// must be inserted before LoadProperties reads _prop back, and excludedIds must be set on the
    /// writer before MergeDependentCells uses it. Cells must exist before values, merges and shapes
    /// refer to them.
    /// </summary>
    private bool BuildSheets(int sheet)
    {
        string excludedIds;
        XmlElement element;
        bool gridOption;
        Dictionary<string, string> props;
        if (!LoadDocuments())
        {
            return false;
        }
        Writer.InsertProperties(propertiesRoot);
        Writer.InsertWatermarks(propertiesRoot);
        if (!LoadProperties())
        {
            return false;
        }
        excludedIds = "";
        // Collects field ids to leave out of merging. A sheet contributes only when its setting
        // key 18 is not "1", key 20 is "0", and key 21 exists. Key 21's value is merged into one
        // comma-separated list across all sheets, for example "3,5" plus "5,8".
        foreach (var pair in Settings.PageSettingsTable)
        {
            props = pair.Value;
            if (props.ContainsKey(PrintSettings.SettingKeys[18]))
            {
                gridOption = props[PrintSettings.SettingKeys[18]] == "1";
            }
            else
            {
                gridOption = false;
            }
            if (gridOption == false)
            {
                if (props.ContainsKey(PrintSettings.SettingKeys[20]))
                {
                    if (props[PrintSettings.SettingKeys[20]] == 0.ToString() && props.ContainsKey(PrintSettings.SettingKeys[21]))
                    {
                        StringListHelper.MergeItems(props[PrintSettings.SettingKeys[21]], ref excludedIds, ',');
                    }
                }
            }
        }
        Writer.excludedIds = excludedIds;
        Writer.InsertSheets(sheetsElement);
        Writer.InsertTables(tablesElement);
        Writer.InsertFields(tablesElement);
        Writer.DeleteOrphanTables();
        Writer.InsertRowColumnSizes(sheetsElement);
        // Borders and fonts are passed on only when their element exists and has at least one
        // child. Styles are always inserted, even when the css element has no style children.
        if (cssElement.SelectSingleNode("borders") != null)
        {
            element = (XmlElement)cssElement.SelectSingleNode("borders");
            if (element.ChildNodes.Count > 0)
            {
                Writer.InsertBorders(element);
            }
        }
        if (cssElement.SelectSingleNode("fonts") != null)
        {
            element = (XmlElement)cssElement.SelectSingleNode("fonts");
            if (element.ChildNodes.Count > 0)
            {
                Writer.InsertFonts(element);
            }
        }
        Writer.InsertStyles(cssElement);
        Writer.BuildCells();
        Writer.UpdateCellValues(valuesRoot);
        Writer.InsertCells(cellsElement);
        MergeDependentCells();
        Writer.InsertShapes(shapesRoot);
        return true;
    }

    /// <summary>
    /// Parses the template, styles, content and layout strings in that order. The template yields
    /// the table, sheet, css and cell elements. The other three yield only their document roots,
    /// stored as valuesRoot, propertiesRoot and shapesRoot. Any failure, such as a missing element
    /// or malformed XML, is rethrown and reaches Generate's rollback.
    /// </summary>
    private bool LoadDocuments()
    {
        try
        {
            // With no resolver, external DTDs and entities referenced by the XML are not fetched
            // during parsing.
            xmlDocument.XmlResolver = null;
            xmlDocument.LoadXml(templateXml);
            templateRoot = xmlDocument.DocumentElement;
            tablesElement = (XmlElement)templateRoot.SelectSingleNode("ts");
            sheetsElement = (XmlElement)templateRoot.SelectSingleNode("WebContent/bk");
            cssElement = (XmlElement)templateRoot.SelectSingleNode("WebContent/css");
            // The leading "//" makes this search the whole template document, not just the sheets
            // element. If no standard element exists, GetAttribute throws on null, and the run
            // fails.
            XmlElement standard = (XmlElement)sheetsElement.SelectSingleNode("//att/standard");
            Settings.FontName = standard.GetAttribute("fontname");

            cellsElement = (XmlElement)templateRoot.SelectSingleNode("WebContent/cs");

            // Later loads overwrite the document, so the template elements read above must be
            // taken before this line.
            xmlDocument.LoadXml(stylesXml);
            valuesRoot = xmlDocument.DocumentElement;

            xmlDocument.LoadXml(contentXml);
            propertiesRoot = xmlDocument.DocumentElement;

            xmlDocument.LoadXml(layoutXml);
            shapesRoot = xmlDocument.DocumentElement;
            return true;
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }

    /// <summary>
    /// Rebuilds Settings.PageSettingsTable from _prop as one dictionary of propName to propValue1
    /// per sheet, skipping propType 1 rows. Those rows are print expressions, which
    /// InsertPrintExpressions handles. It throws resource text 22603 when no rows remain. Rows come
    /// sorted by sh, so a sheet's rows arrive together; for example (1,a),(1,b),(2,a) gives
    /// {1:{a,b}, 2:{a}}.
    /// </summary>
    internal bool LoadProperties()
    {
        string sql = "select * from _prop where propType <> 1 order by sh,propName";
        Settings.PageSettingsTable.Clear();

        using (IESRecordset records = Accessor.ExecQuery(sql, null, null))
        {
            if (records.eof)
            {
                throw new Exception(ResourceHelper.GetResourceText(22603));
            }
            int sheet = 0;
            int previousSheet = 0;
            Dictionary<string, string> props = null;
            while (!records.eof)
            {
                sheet = records.get_fieldsInt("sh", 0);
                // A new dictionary starts only when sh changes from the previous row.
                // previousSheet starts at 0, so a first row with sh 0 would find props still null.
                if (sheet != previousSheet)
                {
                    props = new Dictionary<string, string>();
                    Settings.PageSettingsTable.Add(sheet, props);
                }
                // Dictionary.Add throws on a duplicate propName within one sheet, so each property
                // name may appear only once per sheet.
                props.Add(records.get_fieldsText("propName", null), records.get_fieldsText("propValue1", null));

                previousSheet = sheet;
                records.MoveNext();
            }
            return true;
        }
    }
    /// <summary>
    /// Finds every field flagged merge = 1, along with its table's style, which is read as the
    /// merge mode. It passes each field's range and dependent field to MergeCells. Fields listed in
    /// the writer's excludedIds are filtered out with one bound parameter per id.
    /// </summary>
    private void MergeDependentCells()
    {

        IESRecordset records;

        string sql = " select *,(select style from _t where _t.id = _f.tId) as flag from _f where merge = 1 ";
        cESParams sqlParams = new cESParams();
        if (string.IsNullOrEmpty(Writer.excludedIds) == false)
        {
            string[] ids = Writer.excludedIds.Split(',');
            string[] marks = new string[ids.Length];
            // Each id gets its own "?" placeholder and a trimmed text parameter, so "3, 5" becomes
            // "not in (?,?)" bound to "3" and "5".
            for (int i = 0; i < ids.Length; i++)
            {
                marks[i] = "?";
                sqlParams.SetText(i, "", ids[i].Trim());
            }
            sql += " and id not in (" + string.Join(",", marks) + ") ";
        }

        using (records = Accessor.ExecQuery(sql, sqlParams))
        {
            if (records.eof)
            {
                return;
            }
            while (records.eof == false)
            {
                MergeCells(records.get_fieldsInt("flag", 0), records.get_fieldsInt("id", 0), records.get_fieldsInt("r1", 0), records.get_fieldsInt("c1", 0), records.get_fieldsInt("r2", 0), records.get_fieldsInt("c2", 0), records.get_fieldsInt("mergeDependFld", 0));
                records.MoveNext();
            }
        }
    }
    /// <summary>
    /// Merges runs of equal neighbouring cells within one field. MergeColumns walks down the rows
    /// of the range; MergeRows walks across its columns. A run merges only when both the field's
    /// value and the value of the dependent field at the same step stay equal. Merging is recorded
    /// by widening the first cell of the run and setting its merged flag. RemoveHiddenCells later
    /// deletes the cells it covers.
    /// </summary>
    private void MergeCells(int mergeMode, int fieldId, int top, int left, int bottom, int right, int dependFieldId)
    {
        // Continues only when the mode is MergeColumns and the range spans at least two rows, or
        // the mode is MergeRows and it spans at least two columns. A single-row range in
        // MergeColumns mode returns here.
        if ((bottom - top < 1)
            || (mergeMode != (int)TableMergeMode.MergeColumns))
        {
            if ((right - left < 1)
                || (mergeMode != (int)TableMergeMode.MergeRows))
            {
                return;
            }
        }
        string cellFormat = " select * from _cell where fId = '{0}' and r1>= '{1}' and c1>= '{2}' and r2 <= '{3}' and c2 <= '{4}' ";
        string sql;
        sql = string.Format(cellFormat,
            fieldId, top, left, bottom, right);
        string dependSql = "";

        // Reads the dependent field's own range to select its cells. When no dependent field is
        // set, the query still runs with the default id 0.
        using (IESRecordset dependField = Accessor.ExecQuery(string.Format(" select * from _f where Id = '{0}' ", dependFieldId), null))
        {
            string dependFormat = " select * from _cell where fId = '{0}' and r1 >= '{1}' and c1 >= '{2}' and r2 <= '{3}' and c2 <='{4}' ";
            dependSql = string.Format(dependFormat, dependFieldId,
                dependField.get_fieldsInt("r1", 0),
                dependField.get_fieldsInt("c1", 0),
                dependField.get_fieldsInt("r2", 0),
                dependField.get_fieldsInt("c2", 0));
        }
        using (IESRecordset cells = Accessor.ExecQuery(sql, null))
        {
            if (cells.eof)
            {
                return;
            }
            using (IESRecordset dependCells = Accessor.ExecQuery(dependSql, null))
            {
                string value = "";
                string previousValue = "";
                string dependValue = "";
                string previousDependValue = "";

                int groupEnd = top;
                int groupStart = top;
                int mergeFrom = 0;
                int mergeTo = 0;

                string startColumn;
                string endColumn;
                string fixedColumn;
                int fixedIndex;
                int row;
                bool merge;
                // Chooses which cell columns move and which stays fixed. Rows move in MergeColumns
                // mode, and columns move in MergeRows mode.
                if (mergeMode == ((int)TableMergeMode.MergeColumns))
                {
                    startColumn = "r1";
                    endColumn = "r2";
                    fixedColumn = "c1";
                    fixedIndex = left;
                }
                else
                {
                    startColumn = "c1";
                    endColumn = "c2";
                    fixedColumn = "r1";
                    // fixedIndex takes the original top row before top and bottom are replaced by
                    // the column bounds, so this order must not change.
                    fixedIndex = top;
                    top = left;
                    bottom = right;
                }
                // Each step reads the current record of cells and then advances one record. The
                // nth record is therefore treated as the cell at position top + n, so the query
                // must return exactly one cell per position, in order.
                for (row = top; row <= bottom; row++)
                {
                    merge = false;
                    value = cells.get_fieldsText("v", null);
                    // With no dependent cells, dependValue stays "" throughout, so only the
                    // field's own values decide the runs.
                    if (dependCells.rowCount == 0)
                    {
                        dependValue = "";
                    }
                    else
                    {
                        dependValue = dependCells.get_fieldsText("v", null);
                    }
                    if (string.IsNullOrEmpty(value))
                    {
                        value = "";
                    }
                    if (string.IsNullOrEmpty(dependValue))
                    {
                        dependValue = "";
                    }
                    // Worked example for values A,A,B,B,B over positions 1 to 5. Position 3 closes
                    // run 1-2 for A. Position 5 is the last one and closes run 3-5 for B, so two
                    // updates run. Empty values never merge, because previousValue must be
                    // non-empty.
                    if ((value == previousValue) && (dependValue == previousDependValue))
                    {
                        groupEnd = row;
                        if ((row == bottom) && (groupEnd > groupStart) && (previousValue.Length > 0))
                        {
                            merge = true;
                            mergeFrom = groupStart;
                            mergeTo = groupEnd;
                        }
                    }
                    else
                    {
                        // A changed value closes the previous run, but only if it covered at least
                        // two positions. The current position then starts a new run.
                        if ((groupEnd > groupStart) && (previousValue.Length > 0))
                        {
                            merge = true;
                            mergeFrom = groupStart;
                            mergeTo = groupEnd;
                        }
                        previousValue = value;
                        previousDependValue = dependValue;
                        groupStart = row;
                        groupEnd = row;
                    }
                    if (merge)
                    {
                        // Sets the end column (r2 or c2) of the run's first cell to the run's last
                        // position and marks it merged. The first cell is found by field, start
                        // position and the fixed row or column.
                        string updateFormat = " update _cell set merged = 1,{0}='{1}' where fId = '{2}' and {3} = '{4}' and {5} = '{6}'";
                        if (mergeMode == ((int)TableMergeMode.MergeColumns))
                        {
                            sql = string.Format(updateFormat, endColumn, mergeTo, fieldId, startColumn, mergeFrom, fixedColumn, fixedIndex);
                        }
                        else
                        {
                            sql = string.Format(updateFormat, endColumn, mergeTo, fieldId, startColumn, mergeFrom, fixedColumn, fixedIndex);
                        }

                        Accessor.ExecSql(ref sql, null, null);
                    }
                    cells.MoveNext();
                    if (dependCells.rowCount > 0)
                    {
                        dependCells.MoveNext();
                    }
                }
            }
        }
    }
    /// <summary>
    /// Applies each sheet's print options in the database before layout. Option key 7 sets colours,
    /// key 18 clears borders, and key 9 deletes cells and shapes outside the print area. The option
    /// is tested by the exact string "1". Nothing is returned but true.
    /// </summary>
    private bool ApplySheetOptions()
    {
        int sheet;
        Dictionary<string, string> props;
        string sql;

        cESParams sqlParams = new cESParams();
        string printAreas;
        IESRecordset records;
        int index;
        foreach (var pair in Settings.PageSettingsTable)
        {
            sheet = pair.Key;
            props = pair.Value;
            if (props.ContainsKey(PrintSettings.SettingKeys[7]))
            {
                //背景
                if (props[PrintSettings.SettingKeys[7]] == "1")
                {
                    // These three statements have no sheet filter. They clear every style's
                    // background to 0 and turn every non-black text and border colour black, for
                    // all sheets.
                    sqlParams.Clear();
                    sql = "update style set bgColor = ? ";
                    sqlParams.SetInt(0, "", 0);
                    Accessor.ExecSql(ref sql, sqlParams);

                    sqlParams.Clear();
                    sql = "update style set txtColor = ? where txtColor <> ? ";
                    sqlParams.SetInt(0, "", PrintSettings.ColorToInt(Color.Black));
                    sqlParams.SetInt(1, "", PrintSettings.ColorToInt(Color.Black));
                    Accessor.ExecSql(ref sql, sqlParams);

                    sqlParams.Clear();
                    sql = " update border set Color = ? where Color <> ? ";
                    sqlParams.SetInt(0, "", PrintSettings.ColorToInt(Color.Black));
                    sqlParams.SetInt(1, "", PrintSettings.ColorToInt(Color.Black));
                    Accessor.ExecSql(ref sql, sqlParams);
                }
            }

            if (props.ContainsKey(PrintSettings.SettingKeys[18]))
            {
                //格子線
                if (props[PrintSettings.SettingKeys[18]] == "1")
                {
                    sqlParams.Clear();
                    // Only styles used by cells of this sheet lose their borders. A style shared
                    // with another sheet's cells loses them there too.
                    sql = "update style set borders = '' where id in (select styleId from _cell c where c.sh = ?) ";
                    sqlParams.SetInt(0, "", sheet);
                    Accessor.ExecSql(ref sql, sqlParams);
                }
            }
            // propValue2 of the key 9 property may hold a list of areas. When it is empty, the
            // property's own r1, c1, r2 and c2 columns define a single area.
            printAreas = "";
            string areaSql = string.Format("select ifnull(propValue2,'') from _prop where sh = '{0}' and propName='{1}'", sheet, PrintSettings.SettingKeys[9]);
            records = Accessor.ExecQuery(areaSql, null);
            if (records.rowCount > 0)
            {
                printAreas = records.get_fieldsText(0);
            }

            if (props.ContainsKey(PrintSettings.SettingKeys[9]))
            {
                sqlParams.Clear();
                sqlParams.SetInt(0, "", sheet);
                sqlParams.SetInt(1, "", sheet);
                sqlParams.SetText(2, "", PrintSettings.SettingKeys[9]);
                // The open parenthesis of the exists subquery is closed by whichever branch
                // follows. Only cells on this sheet are deleted, and each cell is tested by its
                // top-left corner, r1 and c1.
                sql = " delete from _cell where sh = ? and exists (select * from _prop p where p.sh = ? and p.propName = ? and _cell.sh = p.sh  ";
                if (string.IsNullOrEmpty(printAreas))
                {
                    sql = sql + " and (_cell.r1 <p.r1 or _cell.r1 > p.r2 or _cell.c1 < p.c1 or _cell.c1 > p.c2)) ";
                }
                else
                {
                    index = 3;
                    // Areas are separated by ";" and each one is read as "r1,c1,r2,c2". The
                    // conditions for the areas are joined with AND, so a cell is deleted only when
                    // it lies outside every area. With "1,1,10,5;20,1,30,5", a cell at row 15 is
                    // deleted and one at row 25 is kept.
                    foreach (string area in printAreas.Split(';'))
                    {
                        string[] r = area.Split(',');
                        sql = sql + " and (_cell.r1 < ? or _cell.r1 > ? or _cell.c1 < ? or _cell.c1 > ?) ";
                        // Parameters 0 to 2 are already taken by the sheet and property name, so
                        // area parameters start at index 3 and advance by four per area.
                        sqlParams.SetText(index, "", r[0]);
                        sqlParams.SetText(index + 1, "", r[2]);
                        sqlParams.SetText(index + 2, "", r[1]);
                        sqlParams.SetText(index + 3, "", r[3]);
                        index += 4;
                    }
                    sql = sql + ")";
                }
                Accessor.ExecSql(ref sql, sqlParams);
            }

            if (props.ContainsKey(PrintSettings.SettingKeys[9]))
            {
                sqlParams.Clear();
                sqlParams.SetInt(0, "", sheet);
                sqlParams.SetInt(1, "", sheet);
                sqlParams.SetText(2, "", PrintSettings.SettingKeys[9]);
                // Shapes on this sheet are kept or deleted by the same area rules as cells, tested
                // on their top-left cell row and column.
                sql = " delete from _shape where sheet = ? and exists ";
                sql = sql + " ( select * from _prop p where p.sh = ? and p.propName = ? and _shape.sheet = p.sh  ";
                if (string.IsNullOrEmpty(printAreas))
                {
                    sql = sql + " and ( _shape.topleftcellrow <p.r1 or _shape.topleftcellrow > p.r2 or _shape.topleftcellcol < p.c1 or _shape.topleftcellcol > p.c2 ) )";
                }
                else
                {
                    index = 3;
                    foreach (var area in printAreas.Split(';'))
                    {
                        string[] r = area.Split(',');
                        sql = sql + " and ( _shape.topleftcellrow < ? or _shape.topleftcellrow > ? or _shape.topleftcellcol < ? or _shape.topleftcellcol > ? ) ";
                        sqlParams.SetText(index, "", r[0]);
                        sqlParams.SetText(index + 1, "", r[2]);
                        sqlParams.SetText(index + 2, "", r[1]);
                        sqlParams.SetText(index + 3, "", r[3]);
                        index += 4;
                    }
                    sql = sql + ")";
                }
                Accessor.ExecSql(ref sql, sqlParams);
            }
        }
        return true;
    }
    /// <summary>
    /// Runs the layout stages in order; each one reads tables the previous one fills. Pagination
    /// writes __row and __cell, and placeholders are then replaced in __cell. The final copy moves
    /// every laid-out cell into cell_all, using its row position within the page as r. Collate is
    /// set only after all of this succeeds.
    /// </summary>
    private bool BuildPages()
    {
        string sql = "";
        if (!RemoveHiddenCells())
        {
            return false;
        }
        if (!InsertPrintExpressions())
        {
            return false;
        }
        if (!UpdateSheetRanges())
        {
            return false;
        }
        if (!BuildRowsAndColumns())
        {
            return false;
        }
        if (!Paginate())
        {
            return false;
        }
        if (!ReplacePlaceholders())
        {
            return false;
        }
        sql = "insert into cell_all (p,sh,r,c,top,left,height,width,txt,styleId)" +
                    "select p,sh,rInPage,c,top,left,height,width,txt,styleId from __cell";
        Accessor.ExecSql(ref sql);
        layout.Collate = true;
        return true;
    }
    /// <summary>
    /// Prunes _cell before layout. It drops cells inside zero-height rows or zero-width columns and
    /// cells covered by a merged cell. It also drops cells with nothing to draw, and then sheets
    /// left without cells. Each statement depends on the earlier ones; for example, the emptiness
    /// test needs the borders and bgColor copied from style first.
    /// </summary>
    private bool RemoveHiddenCells()
    {

        StringBuilder builder = new StringBuilder();
        builder.Append("delete from _cell where exists (");
        // A cell is removed only if its whole row span lies inside one zero-height range; a merged
        // cell that only partly overlaps is kept.
        builder.Append(" select * from _rowheight as r where r.height = 0 and r.r1 <= _cell.r1 and _cell.r2 <= r.r2 and _cell.sh=r.sh )");

        string sql = builder.ToString();
        Accessor.ExecSql(ref sql);

        builder.Length = 0;
        builder.Append("delete from _cell where exists ( ");
        builder.Append(" select * from _colwidth as c where c.width =0 and c.c1 <=_cell.c1 and _cell.c2 <= c.c2 and _cell.sh = c.sh )");
        sql = builder.ToString();
        Accessor.ExecSql(ref sql);

        builder.Length = 0;
        // Drops every cell inside a merged cell's range except the one sharing both its r1 and c1.
        // The first condition catches cells to the right of that corner, the second catches cells
        // below it. Cells are matched by a text key such as "2_5_3" for sheet 2, row 5, column 3.
        builder.Append(" delete from _cell where sh || '_' || r1 || '_' || c1 in ( ");
        builder.Append(" select sh || '_' || r1 || '_' || c1 from ( ");
        builder.Append(" select cell2.* from _cell as cell1,_cell as cell2 where cell1.merged =1 and cell1.sh = cell2.sh and ");
        builder.Append(" ((cell1.r1<=cell2.r1 and cell2.r2<=cell1.r2 and cell1.c1< cell2.c1 and cell2.c2<=cell1.c2) ");
        builder.Append(" or (cell1.r1< cell2.r1 and cell2.r2<=cell1.r2 and cell1.c1<=cell2.c1 and cell2.c2<=cell1.c2)) ");
        builder.Append("  ) as del ");
        builder.Append(" ) ");
        sql = builder.ToString();
        Accessor.ExecSql(ref sql);

        builder.Length = 0;
        builder.Append(" update _cell set ");
        // Copies borders and background from the cell's style onto the cell, so the emptiness test
        // below can look at the cell alone.
        builder.Append(" borders =(select borders from style as x1 where _cell.styleId = x1.Id) ");
        builder.Append(" ,bgColor = (select bgColor from style as x1 where _cell.styleId = x1.Id) ");
        builder.Append(" where styleId not null ");
        sql = builder.ToString();
        Accessor.ExecSql(ref sql);

        builder.Length = 0;
        // On sheets whose zero flag is 0, a stored value of "0" is blanked unless its text is
        // literally "0". A cell that ends up with nothing else to draw is then deleted by the next
        // statement.
        builder.Append(" update _cell set v = null,txt =null ");
        builder.Append(" where v = '0' and txt <> '0'");
        builder.Append(" and exists (select * from _sheet as sh where sh.zero = 0 and sh.sh = _cell.sh) ");
        sql = builder.ToString();
        Accessor.ExecSql(ref sql);

        builder.Length = 0;
        // A cell with no text, no border, no background colour other than 0 and no print
        // expression produces nothing on paper.
        builder.Append(" delete from _cell where txt is null and borders is null and (bgColor is null or bgColor = 0) and printExp is null ");
        sql = builder.ToString();
        Accessor.ExecSql(ref sql);

        builder.Length = 0;
        // Sheets emptied by the deletions above are removed, so later stages lay out only sheets
        // that still have cells.
        builder.Append(" delete from _sheet where sh not in (select sh from _cell) ");
        sql = builder.ToString();
        Accessor.ExecSql(ref sql);
        return true;
    }
    /// <summary>
    /// Places each print expression (propType 1) on its own one-cell _cell at the property's r1 and
    /// c1. It also adds an empty cell at column 1 of the footer property's last row on sheets whose
    /// cells end above that row. UpdateSheetRanges then extends the sheet down to that row.
    /// </summary>
    private bool InsertPrintExpressions()
    {
        string expression;
        int sheet;
        int row;
        int column;
        string sql;
        cESParams sqlParams = new cESParams();

        using (IESRecordset records = Accessor.ExecQuery("select * from _prop where propType = 1", null))
        {
            while (!records.eof)
            {
                expression = records.get_fieldsText("propValue1");
                sheet = records.get_fieldsInt("sh", 0);
                row = records.get_fieldsInt("r1", 0);
                column = records.get_fieldsInt("c1", 0);
                // "insert or ignore" adds nothing when a conflicting row already exists. An
                // affectedRows of 0 is read as "cell already there", and the existing cell only
                // gets its printExp set.
                sql = "insert or ignore into _cell(sh,r1,c1,r2,c2,printExp)values(?,?,?,?,?,?)";
                sqlParams.Clear();
                sqlParams.SetInt(0, "", sheet);
                sqlParams.SetInt(1, "", row);
                sqlParams.SetInt(2, "", column);
                sqlParams.SetInt(3, "", row);
                sqlParams.SetInt(4, "", column);
                sqlParams.SetText(5, "", expression);
                Accessor.ExecSql(ref sql, sqlParams);
                if (Accessor.affectedRows == 0)
                {
                    sql = "update _cell set printExp = ? where sh = ? and r1 = ? and c1 = ? ";
                    sqlParams.Clear();
                    sqlParams.SetText(0, "", expression);
                    sqlParams.SetInt(1, "", sheet);
                    sqlParams.SetInt(2, "", row);
                    sqlParams.SetInt(3, "", column);
                    Accessor.ExecSql(ref sql, sqlParams);
                }
                records.MoveNext();
            }
            // Returns one row for each sheet whose footer property (setting key 1) ends below the
            // sheet's lowest cell, giving the sheet and that footer end row.
            sql = " select p.sh,p.r2 from _prop p,_cell c where p.propName = ? and p.sh=c.sh group by p.sh,p.r2,c.sh having p.r2 > max(c.r2) ";
            sqlParams.Clear();
            sqlParams.SetText(0, "", PrintSettings.SettingKeys[1]);
            using (IESRecordset footerRows = Accessor.ExecQuery(sql, sqlParams))
            {
                while (!footerRows.eof)
                {
                    sheet = footerRows.get_fieldsInt(0, 0);
                    row = footerRows.get_fieldsInt(1, 0);
                    column = 1;
                    sql = "insert or ignore into _cell(sh,r1,c1,r2,c2)values(?,?,?,?,?)";
                    sqlParams.Clear();
                    sqlParams.SetInt(0, "", sheet);
                    sqlParams.SetInt(1, "", row);
                    sqlParams.SetInt(2, "", column);
                    sqlParams.SetInt(3, "", row);
                    sqlParams.SetInt(4, "", column);
                    Accessor.ExecSql(ref sql, sqlParams);
                    footerRows.MoveNext();
                }
            }
        }
        return true;
    }
    /// <summary>
    /// Sets each sheet's last row and column from its cells, then widens them to reach its shapes.
    /// This range decides how many _row and _col entries BuildRowsAndColumns creates. It throws
    /// resource text 22610 when no sheet is left.
    /// </summary>
    private bool UpdateSheetRanges()
    {

        string sql = " select sh from _sheet ";
        using (IESRecordset records = Accessor.ExecQuery(sql, null))
        {
            if (records.eof)
            {
                throw new Exception(ResourceHelper.GetResourceText(22610));
            }
        }
        // Every remaining sheet has at least one cell after RemoveHiddenCells, so both maxima are
        // set here.
        sql = " update _sheet set r2 = (select max(_cell.r2) from _cell where _cell.sh = _sheet.sh group by _cell.sh), ";
        sql = sql + " c2=  (select max(_cell.c2) from _cell where _cell.sh=  _sheet.sh group by _cell.sh) ";
        Accessor.ExecSql(ref sql, null);
        // Raises r2 to the largest bottom-right row of the sheet's shapes, and c2 to the largest
        // top-left column. These updates only ever increase the range. A sheet without shapes
        // compares against null and is left unchanged.
        sql = " update _sheet set r2 = (select max(_shape.bottomrightcellrow) from _shape where _shape.sheet = _sheet.sh group by _shape.sheet) ";
        sql = sql + " where r2 < (select max(_shape.bottomrightcellrow) from _shape where _shape.sheet = _sheet.sh group by _shape.sheet) ";
        Accessor.ExecSql(ref sql, null);
        sql = " update _sheet set c2 = (select max(_shape.topleftcellcol) from _shape where _shape.sheet = _sheet.sh group by _shape.sheet) ";
        sql = sql + " where c2 < (select max(_shape.topleftcellcol) from _shape where _shape.sheet = _sheet.sh group by _shape.sheet) ";
        Accessor.ExecSql(ref sql, null);
        return true;
    }
    /// <summary>
    /// Creates one _row per row and one _col per column for each sheet, starting at standard sizes.
    /// It then overrides them with explicit sizes and computes each column's left edge. Finally it
    /// tags rows with the sections that LayoutPage uses to decide which rows repeat on every page.
    /// </summary>
    private bool BuildRowsAndColumns()
    {

        int sheet, lastRow, lastColumn, areaColumn, index;
        double stdHeight;
        double stdWidth;
        string sql;

        cESParams sqlParams = new cESParams();
        using (IESRecordset sheets = Accessor.ExecQuery("select * from _sheet ", null))
        {
            while (!sheets.eof)
            {
                sheet = sheets.get_fieldsInt("sh", 0);
                lastRow = sheets.get_fieldsInt("r2", 0);
                lastColumn = sheets.get_fieldsInt("c2", 0);
                stdHeight = sheets.get_fieldsDouble("stdHeight", 0);
                stdWidth = sheets.get_fieldsDouble("stdWidth", 0);

                sql = "select * from _prop where sh = ? and propName = ? ";
                sqlParams.Clear();
                sqlParams.SetInt(0, "", sheet);
                sqlParams.SetText(1, "", PrintSettings.SettingKeys[9]);
                using (IESRecordset area = Accessor.ExecQuery(sql, sqlParams))
                {
                    if (!area.eof)
                    {
                        areaColumn = area.get_fieldsInt("c1", 0);
                    }
                    else
                    {
                        areaColumn = 0;
                    }

                }
                for (index = 1; index <= lastRow; index++)
                {
                    sql = " insert into _row (r,sh,height)values(?,?,?)";
                    sqlParams.Clear();
                    sqlParams.SetInt(0, "", index);
                    sqlParams.SetInt(1, "", sheet);
                    sqlParams.SetDouble(2, "", stdHeight);
                    Accessor.ExecSql(ref sql, sqlParams);
                }
                for (index = 1; index <= lastColumn; index++)
                {

                    double width;
                    // Columns before the print area's first column get width 0. With c1 = 3,
                    // columns 1 and 2 are 0 wide. A sheet without a print area uses 0 here, so no
                    // column is hidden.
                    if (index < areaColumn)
                    {
                        width = 0;
                    }
                    else
                    {
                        width = stdWidth;
                    }
                    sql = " insert into _col(c,sh,width)values(?,?,?) ";
                    sqlParams.Clear();
                    sqlParams.SetInt(0, "", index);
                    sqlParams.SetInt(1, "", sheet);
                    sqlParams.SetDouble(2, "", width);
                    Accessor.ExecSql(ref sql, sqlParams);
                }
                sheets.MoveNext();
            }
        }
        // Explicit heights and widths replace the standard size only where the current size is
        // above 0, so columns hidden by the print area stay at 0.
        sql = " update _row set height=(select r.height from _RowHeight as r where _row.sh=r.sh and r.r1<=_row.r and _row.r<=r.r2) ";
        sql = sql + " where height>0 and exists ( select * from _RowHeight as r where _row.sh=r.sh and r.r1<=_row.r and _row.r<=r.r2) ";
        Accessor.ExecSql(ref sql, null);

        sql = "update _col ";
        sql = sql + " set width=(select c.width from _ColWidth as c where _col.sh=c.sh and c.c1<=_col.c and _col.c<=c.c2)";
        sql = sql + "   where width>0 and exists ( select * from _ColWidth as c where _col.sh=c.sh and c.c1<=_col.c and _col.c<=c.c2)";
        Accessor.ExecSql(ref sql, null);

        // A column's left edge is the left margin (propValue1 of setting key 10) plus the widths
        // of all earlier columns. With margin 36 and widths 50 and 60, the lefts are 36, 86 and
        // 146. Column 1 has no earlier columns, so the join finds no rows and this yields null;
        // the next statement sets it.
        sql = "update _col set left = (select p.propValue1+ifnull(sum(width), 0) from _col c,_prop p" +
        " where c.sh=p.sh and p.propName='" + PrintSettings.SettingKeys[10] + "' and c.sh = _col.sh and c.c < _col.c)";
        Accessor.ExecSql(ref sql, null);

        sql = "update _col set left = (select p.propValue1 from _prop p" +
                    " where _col.sh=p.sh and p.propName='" + PrintSettings.SettingKeys[10] + "' and _col.c=1)";
        sql = sql + " where c=1 ";
        Accessor.ExecSql(ref sql, null);

        // Rows before the setting key 0 range become TOP and rows inside it become BODY. Rows
        // inside the setting key 1 range become FOOTER and rows after it become BOTTOM. Rows
        // matched by none keep their existing section; LayoutPage flows section 0 rows across
        // pages.
        sql = "update _row set section=" + ((int)track_type.TOP).ToString() +
                    " where r<(select r1 from _prop p where p.propName='" + PrintSettings.SettingKeys[0] + "' and p.sh=_row.sh)";
        Accessor.ExecSql(ref sql, null);

        sql = "update _row set section= " + ((int)track_type.BODY).ToString() +
                    " where r>=(select r1 from _prop p where p.propName='" + PrintSettings.SettingKeys[0] + "' and p.sh=_row.sh) ";
        sql = sql + "   and r<=(select r2 from _prop p where p.propName='" + PrintSettings.SettingKeys[0] + "' and p.sh=_row.sh) ";
        Accessor.ExecSql(ref sql, null);

        sql = "update _row set section=" + ((int)track_type.BOTTOM).ToString() +
                    " where r>(select r2 from _prop p where p.propName='" + PrintSettings.SettingKeys[1] + "' and p.sh=_row.sh) ";
        Accessor.ExecSql(ref sql, null);

        sql = "update _row set section=" + ((int)track_type.FOOTER).ToString() +
                    " where r>=(select r1 from _prop p where p.propName='" + PrintSettings.SettingKeys[1] + "' and p.sh=_row.sh) ";
        sql = sql + "   and r<=(select r2 from _prop p where p.propName='" + PrintSettings.SettingKeys[1] + "' and p.sh=_row.sh) ";
        Accessor.ExecSql(ref sql, null);
        return true;
    }
    /// <summary>
    /// Lays out every remaining sheet in turn. Page numbers run on from one sheet to the next,
    /// because page is passed by reference to LayoutPage. Margins for keys 10 to 13 are parsed with
    /// double.Parse and must be present and numeric. Split shapes are placed once all rows have
    /// pages, and the final page number becomes the total count.
    /// </summary>
    private bool Paginate()
    {
        int page = 0;
        int sheet;
        bool printBody = false;
        double topMargin = 0;
        double bottomMargin = 0;
        double leftMargin = 0;
        double rightMargin = 0;
        Dictionary<string, string> props;
        bool fillPageFooter;
        bool fillReportFooter;
        int zoom = 0;
        string fitHeight = "";
        string fitWidth = "";

        string sql = " select sh from _sheet ";
        using (IESRecordset records = Accessor.ExecQuery(sql))
        {
            if (records.eof)
            {
                throw new Exception(ResourceHelper.GetResourceText(22610));
            }
            while (!records.eof)
            {
                printBody = true;
                zoom = 0;
                fitHeight = "";
                fitWidth = "";
                sheet = records.get_fieldsInt(0, 0);
                props = Settings.PageSettingsTable[sheet];
                topMargin = double.Parse(props[PrintSettings.SettingKeys[11]]);
                bottomMargin = double.Parse(props[PrintSettings.SettingKeys[13]]);
                fillPageFooter = false;
                if (props.ContainsKey(PrintSettings.SettingKeys[24]) && props[PrintSettings.SettingKeys[24]] == "1")
                {
                    fillPageFooter = true;
                }

                fillReportFooter = false;
                if (props.ContainsKey(PrintSettings.SettingKeys[25]) && props[PrintSettings.SettingKeys[25]] == "1")
                {
                    fillReportFooter = true;
                }

                bool hasFooterRows = false;
                // Footer rows exist when key 1 is present and not empty.
                if (props.ContainsKey(PrintSettings.SettingKeys[1]) && props[PrintSettings.SettingKeys[1]] != "")
                {
                    hasFooterRows = true;
                }

                if (props.ContainsKey(PrintSettings.SettingKeys[4]))
                {
                    zoom = int.Parse(props[PrintSettings.SettingKeys[4]]);
                }
                leftMargin = double.Parse(props[PrintSettings.SettingKeys[10]]);
                rightMargin = double.Parse(props[PrintSettings.SettingKeys[12]]);

                // With no zoom set, the zoom is fitted to the requested number of pages across
                // (key 27) and down (key 28). A missing or non-numeric count becomes 0, which
                // leaves that direction at 100. The result is written back into the sheet's
                // properties.
                if (zoom == 0)
                {
                    if (props.ContainsKey(PrintSettings.SettingKeys[28]))
                    {
                        fitHeight = props[PrintSettings.SettingKeys[28]];
                    }
                    if (props.ContainsKey(PrintSettings.SettingKeys[27]))
                    {
                        fitWidth = props[PrintSettings.SettingKeys[27]];
                    }
                    if (!StringListHelper.IsNumeric(fitWidth))
                    {
                        fitWidth = "0";
                    }
                    if (!StringListHelper.IsNumeric(fitHeight))
                    {
                        fitHeight = "0";
                    }
                    zoom = CalculateZoom(sheet, int.Parse(fitWidth), int.Parse(fitHeight), topMargin, bottomMargin, leftMargin, rightMargin);
                    props[PrintSettings.SettingKeys[4]] = zoom.ToString();
                }

                // Each call fills one page and returns true while rows of this sheet remain to
                // place.
                do
                {
                } while (LayoutPage(sheet, ref page, printBody, topMargin, bottomMargin, hasFooterRows, fillPageFooter, fillReportFooter, zoom));
                records.MoveNext();
            }
        }

        SplitShapes();

        //page count
        layout.FirstRow = page;
        return true;
    }
    /// <summary>
    /// Fills in print expression text on laid-out cells. It replaces [PageNumber] with the cell's
    /// page, [TotalPage] with the page count and [PrintTime] with the current local time as text. A
    /// second pass then fills [SumInPage(n)] with the sum of field n's values on the same page and
    /// sheet. Nothing happens when no propType 1 property exists.
    /// </summary>
    private bool ReplacePlaceholders()
    {
        IESRecordset records;
        string sql = " select count(*) from _prop where propType = 1 ";
        string displayValue;
        int position;
        int fieldId;
        Dictionary<int, string> handled;
        using (records = Accessor.ExecQuery(sql, null))
        {
            if (records.get_fieldsInt(0, 0) == 0)
            {
                return true;
            }
        }
        // The cell text is rebuilt from the property's displayValue, not from its current text.
        // The SumInPage pass below therefore repeats the other three replacements.
        sql = "update __cell set txt = ( select ";
        sql += " replace(replace(replace(displayValue,'[PageNumber]',__cell.p),'[TotalPage]',";
        sql += layout.FirstRow;
        sql += "),'[PrintTime]','";
        sql += System.DateTime.Now;
        sql += "')";
        sql += " from _prop p where p.propType = 1 and p.sh = __cell.sh and p.r1 = __cell.r and p.c1 = __cell.c) ";
        sql += " where exists(select * from _prop p where p.propType = 1 and p.sh = __cell.sh and p.r1 = __cell.r and p.c1 = __cell.c) ";
        Accessor.ExecSql(ref sql, null);
        sql = "select displayValue from _prop p where p.propType = 1 and displayValue like '%SumInPage(%' group by displayValue";

        using (records = Accessor.ExecQuery(sql, null))
        {
            handled = new Dictionary<int, string>();
            while (!records.eof)
            {
                displayValue = records.get_fieldsText(0);
                // The LIKE filter matches "SumInPage(" without a bracket, but only values
                // containing "[SumInPage(" are handled. Only the first such token in a
                // displayValue is used. For "Total [SumInPage(12)]", fieldId is 12; text between
                // the bracket and ")" that is not an integer makes int.Parse throw.
                position = displayValue.IndexOf("[SumInPage(");
                if (position != -1)
                {
                    displayValue = displayValue.Substring(position + "[SumInPage(".Length);
                    position = displayValue.IndexOf(")");
                    fieldId = int.Parse(displayValue.Substring(0, position));
                    // Each field id is summed only once, even if several display values use it.
                    // Those display values are still all rewritten, because the update matches any
                    // displayValue containing the token.
                    if (handled.ContainsKey(fieldId) == false)
                    {
                        handled.Add(fieldId, "");
                        string token = "SumInPage" + "(" + fieldId.ToString() + ")";

                        sql = " update __cell set txt = (select ";
                        sql = sql + " replace(replace(replace(replace(displayValue,'[PageNumber]',__cell.p),'[TotalPage]', ";
                        sql = sql + layout.FirstRow;
                        sql = sql + "),'[PrintTime]','";
                        sql = sql + System.DateTime.Now;
                        sql = sql + "'),'[";
                        sql = sql + token;
                        // Null values count as 0. The sum covers cells of field n on the same
                        // sheet and page as the cell being updated.
                        sql = sql + "]', sum(ifnull(c.v,0)) )";
                        sql = sql + "      from _prop p,__cell c where p.propType=1 and displayValue like '%";
                        sql = sql + token + "%' and p.sh=__cell.sh and p.r1=__cell.r and p.c1=__cell.c and c.fId='";
                        sql = sql + fieldId;
                        sql = sql + "' and c.sh=__cell.sh and c.p=__cell.p )";
                        sql = sql + " where exists (select * from _prop p where p.propType=1 and displayValue like '%" + token + "%' and p.sh=__cell.sh and p.r1=__cell.r and p.c1=__cell.c )";
                        Accessor.ExecSql(ref sql, null);
                    }
                }
                records.MoveNext();
            }
            return true;
        }
    }
    /// <summary>
    /// Returns the largest zoom percent, up to 100, that fits the sheet into the requested pages.
    /// It works out the width and height limits separately and returns the smaller. A count of 0
    /// leaves that direction at 100, and a fitted limit never drops below 10.
    /// </summary>
    private int CalculateZoom(int sheet, int pagesWide, int pagesTall, double topMargin, double bottomMargin, double leftMargin, double rightMargin)
    {
        IESRecordset records;
        int widthZoom = 100;
        int heightZoom = 100;
        double printableHeight;
        double printableWidth;
        double totalWidth;
        double totalHeight = 0;
        printableHeight = GetPageHeight(sheet) - topMargin - bottomMargin;
        printableWidth = GetPageWidth(sheet) - leftMargin - rightMargin;
        if (pagesWide != 0)
        {
            string sql = "select sum(width) from _col where sh = " + sheet;
            using (records = Accessor.ExecQuery(sql, null))
            {
                totalWidth = records.get_fieldsDouble(0, 0);
            }
            if (totalWidth != 0)
            {
                // With printable width 500, one page across and a total column width of 800, the
                // zoom is (int)(500 * 1 / 800 * 100) = 62. Content that already fits stays at 100.
                if (printableWidth * pagesWide > totalWidth)
                {
                    widthZoom = 100;
                }
                else
                {
                    widthZoom = (int)(printableWidth * pagesWide / totalWidth * 100);
                    if (widthZoom < 10)
                    {
                        widthZoom = 10;
                    }
                }
            }
        }
        if (pagesTall != 0)
        {
            // TOP, NORMAL and BOTTOM rows are counted once for the whole sheet.
            string sql = "select sum(height) from _row where sh = '{0}' and (section in ('{1}','{2}','{3}'))";
            sql = string.Format(sql, sheet,
                (int)track_type.TOP,
                (int)track_type.NORMAL,
                (int)track_type.BOTTOM);
            using (records = Accessor.ExecQuery(sql, null))
            {
                totalHeight = records.get_fieldsDouble(0, 0);
            }

            // BODY and FOOTER rows are counted once per page, because LayoutPage repeats them on
            // every page.
            sql = "select sum(height) from _row where sh=" + sheet.ToString() + " and (section in(" + ((int)track_type.BODY).ToString() + "," + ((int)track_type.FOOTER).ToString() + "))";
            using (records = Accessor.ExecQuery(sql, null))
            {
                totalHeight += records.get_fieldsDouble(0, 0) * pagesTall;
            }
            if (totalHeight != 0)
            {
                if (printableHeight * pagesTall > totalHeight)
                {
                    heightZoom = 100;
                }
                else
                {
                    heightZoom = (int)(printableHeight * pagesTall / totalHeight * 100);
                    if (heightZoom < 10)
                    {
                        heightZoom = 10;
                    }
                }
            }
        }
        if (heightZoom <= widthZoom)
        {
            return heightZoom;
        }
        else
        {
            return widthZoom;
        }
    }

    /// <summary>
    /// Fills one page of a sheet with rows in __row and cells in __cell. TOP rows go on the sheet's
    /// first page only. BODY and FOOTER rows are copied on every page, with no placed filter.
    /// Detail rows (section 0) and BOTTOM rows are copied only while unplaced (_p null) and only as
    /// far as the space allows. Returns true when another page is needed for this sheet.
    /// </summary>
    private bool LayoutPage(int sheet, ref int page, bool printBody, double topMargin, double bottomMargin, bool hasFooterRows, bool fillPageFooter, bool fillReportFooter, int zoom)
    {
        string sql = "";
        double available = 0;
        int rowOffset;
        int overflowRow = 0;
        int firstRow = 0;
        IESRecordset records;
        cESParams sqlParams = new cESParams();
        page = page + 1;
        // rowOffset is the number of rows already laid out on all earlier pages. It is stored
        // temporarily in rInPage and turned into positions by UpdateRowPositions.
        using (records = Accessor.ExecQuery("select count(*) from __row", null))
        {
            rowOffset = records.get_fieldsInt(0, 0);
        }
        bool firstPage;
        sqlParams.SetInt(0, "", sheet);
        using (records = Accessor.ExecQuery("select count(*) from __row where sh = ?", sqlParams))
        {
            firstPage = records.get_fieldsInt(0, 0) == 0;
        }
        // Zoom scales the page, not the rows. At zoom 50, a page height of 842 becomes 1684, and
        // subtracting 36 and 36 for margins leaves 1612 for content.
        available = GetPageHeight(sheet) * 100 / zoom - topMargin - bottomMargin;
        if (available < 0)
        {
            return false;
        }
        if (printBody)
        {
            sqlParams.Clear();
            // Only the sheet's first page reserves room for the top rows. Later pages reserve room for the
            // repeated body-header and footer sections only.
            if (firstPage)
            {
                sql = "select sum(height) from _row where sh = ? and (section in (?,?,?))";
                sqlParams.SetInt(0, "", sheet);
                sqlParams.SetInt(1, "", (int)track_type.TOP);
                sqlParams.SetInt(2, "", (int)track_type.BODY);
                sqlParams.SetInt(3, "", (int)track_type.FOOTER);
            }
            else
            {
                sql = "select sum(height) from _row where sh = ? and (section in (?,?))";
                sqlParams.SetInt(0, "", sheet);
                sqlParams.SetInt(1, "", (int)track_type.BODY);
                sqlParams.SetInt(2, "", (int)track_type.FOOTER);
            }
            using (records = Accessor.ExecQuery(sql, sqlParams))
            {
                // The sum is read as an integer, so fractional heights of the reserved sections
                // are truncated.
                available = available - records.get_fieldsInt(0, 0);
            }
        }
        if (firstPage)
        {
            sqlParams.Clear();
            sql = "insert into __row (p,r,sh,height,rInPage)" +
                "select ?,r,sh,height,? from _row where sh = ? and section = ?";
            sqlParams.SetInt(0, "", page);
            sqlParams.SetInt(1, "", rowOffset);
            sqlParams.SetInt(2, "", sheet);
            sqlParams.SetInt(3, "", (int)track_type.TOP);
            Accessor.ExecSql(ref sql, sqlParams);
        }
        if (printBody)
        {
            sqlParams.Clear();
            sql = " insert into __row(p,r,sh,height,rInPage)" +
                "select ?,r,sh,height,? from _row where sh= ? and section = ? ";
            sqlParams.SetInt(0, "", page);
            sqlParams.SetInt(1, "", rowOffset);
            sqlParams.SetInt(2, "", sheet);
            sqlParams.SetInt(3, "", (int)track_type.BODY);
            Accessor.ExecSql(ref sql, sqlParams);

            // _height becomes the running total of unplaced detail heights up to and including
            // each row. With heights 40, 40 and 40 it is 40, 80 and 120; with 100 available, the
            // third row overflows and only the first two are copied.
            sqlParams.Clear();
            sql = "update _row set _height =(select ifnull(sum(height),0) from _row r where r._p is null and r.sh = _row.sh and r.r <= _row.r and r.section = ?)";
            sql = sql + " where _p is null and sh = ? and section = ? ";
            sqlParams.SetInt(0, "", 0);
            sqlParams.SetInt(1, "", sheet);
            sqlParams.SetInt(2, "", 0);
            Accessor.ExecSql(ref sql, sqlParams);

            sqlParams.Clear();
            sql = " insert into __row(p,r,sh,height,rInPage)" +
                "select ?,r,sh,height,? from _row where _p is null and sh = ? and section = ? ";
            sqlParams.SetInt(0, "", page);
            sqlParams.SetInt(1, "", rowOffset);
            sqlParams.SetInt(2, "", sheet);
            sqlParams.SetInt(3, "", 0);

            // The first unplaced detail row after the first one whose running height exceeds the
            // available space starts the next page. Only rows before it are copied onto this page.
            using (records = Accessor.ExecQuery("select * from _row where sh = '" + sheet + "' and _p is null and section = " + 0 + " and _height > " + available + " and _height > height limit 1 ", null))
            {
                if (records.eof == false)
                {
                    overflowRow = records.get_fieldsInt("r", 0);
                    sql += " and r < ? ";
                    sqlParams.SetInt(4, "", overflowRow);
                }

                Accessor.ExecSql(ref sql, sqlParams);
            }
            // The page footer spacer also reserves room for the report footer, but only when every
            // detail row fit on this page, that is when no overflow row was found.
            if (hasFooterRows)
            {
                if (fillPageFooter)
                {
                    InsertFooterSpacer(sheet, page, available, rowOffset, fillReportFooter && overflowRow == 0, SectionKind.PageFooter);
                }
            }
            sqlParams.Clear();
            sql = " insert into __row(p,r,sh,height,rInPage)" +
                "select ?,r,sh,height,? from _row where sh = ? and section = ? ";
            sqlParams.SetInt(0, "", page);
            sqlParams.SetInt(1, "", rowOffset);
            sqlParams.SetInt(2, "", sheet);
            sqlParams.SetInt(3, "", (int)track_type.FOOTER);
            Accessor.ExecSql(ref sql, sqlParams);
        }

        // With no overflow, all remaining detail rows are on this page. The bottom rows may follow
        // in whatever space is left.
        if (overflowRow == 0)
        {
            if (printBody)
            {
                // Unplaced detail rows still include those just copied to this page, since _p is
                // set only further down, so their heights are deducted here.
                sqlParams.Clear();
                sql = " select sum(height) from _row where sh = ? and section = ? and _p is null ";
                sqlParams.SetInt(0, "", sheet);
                sqlParams.SetInt(1, "", 0);
                using (records = Accessor.ExecQuery(sql, sqlParams))
                {
                    available = available - records.get_fieldsDouble(0, 0);
                }
            }
            if (hasFooterRows)
            {
                if (fillReportFooter)
                {
                    // When the page footer spacer already ran on this page, the report footer
                    // space was reserved there and is not added again.
                    if (!fillPageFooter || !printBody)
                    {
                        InsertFooterSpacer(sheet, page, available, rowOffset, fillReportFooter, SectionKind.ReportFooter);
                    }
                }
            }
            // Unplaced rows of section -2 get running heights, so the query below can cut the
            // bottom rows that do not fit.
            sqlParams.Clear();
            sql = "update _row set _height = ( select ifnull(sum(height),0) from _row r where r._p is null and r.sh = ? and r.r <= _row.r and r.section = ?)";
            sql = sql + " where _p is null and sh = ? and section = ? ";
            sqlParams.SetInt(0, "", sheet);
            sqlParams.SetInt(1, "", -2);
            sqlParams.SetInt(2, "", sheet);
            sqlParams.SetInt(3, "", -2);
            Accessor.ExecSql(ref sql, sqlParams);

            sqlParams.Clear();
            sql = " insert into __row(p,r,sh,height,rInPage)" +
                "select ?,r,sh,height,? from _row where _p is null and sh = ? and section = ?";
            sqlParams.SetInt(0, "", page);
            sqlParams.SetInt(1, "", rowOffset);
            sqlParams.SetInt(2, "", sheet);
            sqlParams.SetInt(3, "", (int)track_type.BOTTOM);

            using (records = Accessor.ExecQuery("select * from _row where _p is null" + " and sh = '" + sheet +
                "' and section = '" + (int)track_type.BOTTOM + "'" +
                " and _height > '" + available + "' and _height > height limit 1", null))
            {
                if (records.eof != true)
                {
                    overflowRow = records.get_fieldsInt("r", 0);
                    sql = sql + " and r < " + overflowRow;
                }
                Accessor.ExecSql(ref sql, sqlParams);
            }
        }

        // Positions are computed before _p is set, so only this page's __row rows are renumbered.
        if (!UpdateRowPositions(page, topMargin, sheet))
        {
            return false;
        }

        // Marks every still unplaced _row of the sheet that now appears in __row with this page.
        // Repeated sections were already marked on their first page, so they keep their first page
        // number.
        sqlParams.Clear();
        sql = " update _row set _p = ? where _p is null and exists(select * from __row r where r.sh = _row.sh and r.r = _row.r) ";
        sqlParams.SetInt(0, "", page);
        Accessor.ExecSql(ref sql, sqlParams);
        sqlParams.Clear();
        // firstRow is the lowest row newly placed on this page, which is where a merged cell
        // carried over from the previous page is redrawn.
        sql = "select min(r.r),max(r.r) from _row r where r._p = ? and r.sh = ?";
        sqlParams.SetInt(0, "", page);
        sqlParams.SetInt(1, "", sheet);
        using (records = Accessor.ExecQuery(sql, sqlParams))
        {
            if (records.eof != true)
            {
                firstRow = records.get_fieldsInt(0, 0);
            }
        }
        // Each cell whose first row is on this page is drawn at that row's top and its column's
        // left. Its height sums only the rows of its span on this page, and its width sums all the
        // columns of its span.
        sqlParams.Clear();
        sql = "insert into __cell(p,sh,r,c,rInPage,v,txt,fId,merged,styleId,printExp,top,left,height,width)" +
        "select ?,?,r.r,col.c,r.rInPage,c.v, ";
        sql = sql + " c.txt,c.fId,c.merged,c.styleId,c.printExp,r.top,col.left,(select sum(height) from __row h where h.p = ? and c.sh=h.sh and c.r1 <= h.r and h.r <= c.r2) ";
        sql = sql + " ,(select sum(width) from _col w where w.sh = ? and c.sh = w.sh and c.c1 <= w.c and w.c <= c.c2) ";
        sql = sql + " from _cell c ,__row r,_col col where c.sh = r.sh and c.r1 = r.r and r.p = ? and c.sh = col.sh and c.c1 = col.c and col.sh = ? ";
        sqlParams.SetInt(0, "", page);
        sqlParams.SetInt(1, "", sheet);
        sqlParams.SetInt(2, "", page);
        sqlParams.SetInt(3, "", sheet);
        sqlParams.SetInt(4, "", page);
        sqlParams.SetInt(5, "", sheet);
        Accessor.ExecSql(ref sql, sqlParams);

        // A cell that starts above firstRow but reaches into it is copied onto this page at
        // firstRow with isCopy 1. heightAll holds its height summed over all pages of the sheet,
        // alongside the part that falls on this page. "or ignore" skips a cell already written at
        // that position.
        sqlParams.Clear();
        sql = "insert or ignore into __cell (p,sh,r,c,rInPage,v,txt,fId,merged,styleId,printExp,top,left,height,width,isCopy,heightAll)" +
        "select ?,?,r1.r,col.c,r1.rInPage,c.v,c.txt,";
        sql = sql + "c.fId,c.merged,c.styleId,c.printExp,r1.top,col.left,(select sum(height) from __row h where h.p = ? and c.sh = h.sh and c.r1 <= h.r and h.r<=c.r2),";
        sql = sql + " (select sum(width) from _col w where w.sh = ? and c.sh = w.sh and c.c1 <= w.c and w.c <= c.c2 ),";
        sql = sql + "1,(select sum(height) from __row h where h.sh = ? and c.sh = h.sh and c.r1 <= h.r and h.r <= c.r2) ";
        sql = sql + " from _cell c,__row r1,_col col where c.sh = r1.sh and c.r1 < ? and ? <=c.r2 and r1.r = ? ";
        sql = sql + " and c.sh = col.sh and c.c1 = col.c and col.sh = ? ";
        sqlParams.SetInt(0, "", page);
        sqlParams.SetInt(1, "", sheet);
        sqlParams.SetInt(2, "", page);
        sqlParams.SetInt(3, "", sheet);
        sqlParams.SetInt(4, "", sheet);
        sqlParams.SetInt(5, "", firstRow);
        sqlParams.SetInt(6, "", firstRow);
        sqlParams.SetInt(7, "", firstRow);
        sqlParams.SetInt(8, "", sheet);
        Accessor.ExecSql(ref sql, sqlParams);
        int remainingRows = 0;
        sqlParams.Clear();
        sql = "select count(*) from _row where sh = ? and _p is null and section in (?,?)";
        sqlParams.SetInt(0, "", sheet);
        sqlParams.SetInt(1, "", 0);
        sqlParams.SetInt(2, "", (int)track_type.BOTTOM);
        using (records = Accessor.ExecQuery(sql, sqlParams))
        {
            remainingRows = records.get_fieldsInt(0, 0);

        }

        // When no detail or bottom rows remain unplaced, the sheet is finished whatever the
        // overflow value is.
        if (remainingRows == 0)
        {

            return false;
        }
        if (overflowRow > 0)
        {
            return true;
        }
        else
        {
            return false;
        }
    }
    /// <summary>
    /// Inserts one empty row that fills the leftover height, so the following footer section is
    /// pushed toward the bottom of the page. Starting from available, it deducts the detail rows
    /// placed on this page for a page footer. It also deducts the report footer rows when
    /// reserveReportFooter is set; if those rows have no height, no spacer is inserted. Nothing is
    /// inserted when the remaining height is 0 or less.
    /// </summary>
    private void InsertFooterSpacer(int sheet, int page, double available, int rowOffset, bool reserveReportFooter, SectionKind section)
    {
        string sql = "";
        double height = 0;
        cESParams sqlParams = new cESParams();
        height = available;
        if (section == SectionKind.PageFooter)
        {
            sql = " select sum(r1.height) from __row r1,_row r0 where r1.sh = ? and r1.p = ? and r1.sh=r0.sh and r1.r = r0.r and r0.section = ? ";
            sqlParams.SetInt(0, "", sheet);
            sqlParams.SetInt(1, "", page);
            sqlParams.SetInt(2, "", 0);
            using (IESRecordset records = Accessor.ExecQuery(sql, sqlParams))
            {
                height = height - records.get_fieldsDouble(0, 0);
            }
        }
        if (reserveReportFooter)
        {
            sqlParams.Clear();
            sql = "select ifnull(sum(r0.height),0) from _row r0 where r0.sh = ? and section = ? ";
            sqlParams.SetInt(0, "", sheet);
            sqlParams.SetInt(1, "", -2);
            using (IESRecordset records = Accessor.ExecQuery(sql, sqlParams))
            {
                if (records.get_fieldsInt(0, 0) == 0)
                {
                    return;
                }
                height = height - records.get_fieldsInt(0, 0);
            }
        }
        if (height <= 0)
        {
            return;
        }
        sqlParams.Clear();
        // The spacer's row number sits just below the first row of the target section, offset by
        // the page, so spacers on different pages do not share a number. If that section starts at
        // row 40, the spacer on page 3 is row 39.97.
        sql = " select r - 0.01 * ? from _row where sh = ? and section = ? limit 1 ";
        sqlParams.SetInt(0, "", page);
        sqlParams.SetInt(1, "", sheet);
        sqlParams.SetInt(2, "", (int)section);

        double row;
        using (IESRecordset records = Accessor.ExecQuery(sql, sqlParams))
        {
            row = records.get_fieldsDouble(0, 0);
        }

        sqlParams.Clear();
        // The spacer goes into both _row and __row for this page. rInPage carries rowOffset, like
        // the other rows, so UpdateRowPositions numbers it in insertion order between the rows
        // copied before and after it.
        sql = " insert into _row(r,sh,height)values(?,?,?) ";
        sqlParams.SetDouble(0, "", row);
        sqlParams.SetInt(1, "", sheet);
        sqlParams.SetDouble(2, "", height);
        Accessor.ExecSql(ref sql, sqlParams);

        sqlParams.Clear();
        sql = "insert into __row ( p,r,sh,height,rInPage)values(?,?,?,?,?)";
        sqlParams.SetInt(0, "", page);
        sqlParams.SetDouble(1, "", row);
        sqlParams.SetInt(2, "", sheet);
        sqlParams.SetDouble(3, "", height);
        sqlParams.SetInt(4, "", rowOffset);
        Accessor.ExecSql(ref sql, sqlParams);
    }

    /// <summary>
    /// Turns the page's temporary rInPage values into positions and then stacks the rows from the
    /// top margin down. Later stages, SplitShapes and the final copy into cell_all, rely on these
    /// tops and positions.
    /// </summary>
    private bool UpdateRowPositions(int page, double top, int sheet)
    {

        cESParams sqlParams = new cESParams();
        // Every row of this page stored rowOffset in rInPage, and subtracting it from id gives its
        // position. With rowOffset 30, a row whose id is 33 gets 3.
        string sql = "update __row set rInPage = id - rInPage where p = ? and sh = ? ";
        sqlParams.SetInt(0, "", page);
        sqlParams.SetInt(1, "", sheet);
        Accessor.ExecSql(ref sql, sqlParams);
        // Each row's top is the top margin plus the heights of the rows before it on the page.
        // With margin 36 and heights 20 and 15, the tops are 36, 56 and 71.
        sql = "update __row set top = (select ? + ifnull(sum(height),0) from __row r where r.sh = ? and r.p = ? and r.rInPage <__row.rInPage)";
        sql = sql + " where __row.p = ? and __row.sh = ? ";
        sqlParams.Clear();
        sqlParams.SetDouble(0, "", top);
        sqlParams.SetInt(1, "", sheet);
        sqlParams.SetInt(2, "", page);
        sqlParams.SetInt(3, "", page);
        sqlParams.SetInt(4, "", sheet);
        Accessor.ExecSql(ref sql, sqlParams);
        return true;
    }
    /// <summary>
    /// Places shapes on pages after all rows are laid out. A shape whose top-left and bottom-right
    /// rows share a page is positioned relative to its top row and left column. A shape that spans
    /// exactly two consecutive pages is cut into two images, one for each page. Shapes spanning
    /// more pages, or not matching these rules, are not inserted into __shape.
    /// </summary>
    private void SplitShapes()
    {
        string sql = "";
        int topPage, bottomPage, lastRow;
        double width = 0;
        double height = 0;
        double upperHeight = 0;
        double lowerHeight = 0;
        double lowerTop = 0;

        cESParams sqlParams = new cESParams();
        StringBuilder buf = new StringBuilder();
        buf.Append(" insert into __shape(page,top,left,width,height,zorder,src) ");
        buf.Append(" select r1.p,r1.top + _shape.Top,_col.left + _shape.left,_shape.width,_shape.height,_shape.zorder,_shape.src ");
        buf.Append(" from _shape,__row r1,__row r2,_col where ");
        buf.Append(" _shape.sheet = r1.sh and _shape.topleftcellrow = r1.r and ");
        buf.Append(" _shape.sheet = r2.sh and _shape.bottomrightcellrow = r2.r and ");
        buf.Append(" r1.p = r2.p and ");
        buf.Append(" _shape.sheet = _col.sh and _shape.topleftcellcol = _col.c ");
        sql = buf.ToString();
        Accessor.ExecSql(ref sql, null);

        buf.Length = 0;
        buf.Append(" SELECT _Shape.Sheet,_Shape.TopLeftCellRow,_Shape.TopLeftCellCol,_Shape.BottomRightCellRow,_Shape.Top as sTop,_Shape.Left as sLeft,_Shape.Width,_Shape.Height,_Shape.Zorder ,_Shape.src, ");
        buf.Append(" r1.Top as rTop ,r1.p as pTop,r2.p as pBottom , ");
        buf.Append(" _col.left as cleft ");
        buf.Append(" FROM _Shape,__row r1,__row r2 ,_col WHERE  ");
        buf.Append(" _Shape.Sheet = r1.sh and _Shape.TopLeftCellRow = r1.r and ");
        buf.Append(" _Shape.Sheet = r2.sh and _Shape.BottomRightCellRow = r2.r and ");
        buf.Append(" r1.p <> r2.p and  ");
        buf.Append(" _Shape.Sheet = _col.sh and _Shape.TopLeftCellCol= _col.c ");
        sql = buf.ToString();
        using (IESRecordset shapes = Accessor.ExecQuery(sql, null))
        {
            while (!shapes.eof)
            {
                topPage = shapes.get_fieldsInt("pTop", 0);
                bottomPage = shapes.get_fieldsInt("pBottom", 0);
                // Only a shape continuing onto the very next page is split.
                if (topPage + 1 == bottomPage)
                {
                    sql = " select * from __row  where sh = ? and p = ? order by rInpage desc limit 1 ";
                    sqlParams.Clear();
                    sqlParams.SetInt(0, "", shapes.get_fieldsInt("sheet", 0));
                    sqlParams.SetInt(1, "", topPage);
                    using (IESRecordset lastRowRecord = Accessor.ExecQuery(sql, sqlParams))
                    {
                        lastRow = lastRowRecord.get_fieldsInt("r", 0);
                        // The split is made only when the first page's last row lies strictly
                        // between the shape's top and bottom rows.
                        if (shapes.get_fieldsInt("topleftcellrow", 0) < lastRow && lastRow < shapes.get_fieldsInt("bottomrightcellrow", 0))
                        {
                            width = shapes.get_fieldsDouble("Width", 0);
                            height = shapes.get_fieldsDouble("Height", 0);
                            // upperHeight runs from the shape's absolute top to the bottom of the
                            // page's last row, and the rest goes to the next page. With a shape
                            // top of 690 + 10 = 700 and a last row at 760 with height 30, the
                            // upper part is 90. A height of 150 leaves 60 for the lower part.
                            upperHeight = lastRowRecord.get_fieldsDouble("top", 0) + lastRowRecord.get_fieldsDouble("height", 0) - (shapes.get_fieldsDouble("sTop", 0) + shapes.get_fieldsDouble("rTop", 0));
                            lowerHeight = height - upperHeight;
                            // The lower part is placed at the top of the first row after that
                            // last row on the next page.
                            sql = " select * from __row where sh = ? and p = ? and r > ? order by rInPage limit 1 ";
                            sqlParams.Clear();
                            sqlParams.SetInt(0, "", shapes.get_fieldsInt("sheet", 0));
                            sqlParams.SetInt(1, "", bottomPage);
                            sqlParams.SetInt(2, "", lastRow);
                            using (IESRecordset nextRowRecord = Accessor.ExecQuery(sql, sqlParams))
                            {
                                lowerTop = nextRowRecord.get_fieldsDouble("top", 0);
                            }
                        }
                        else
                        {
                            shapes.MoveNext();
                            continue;
                        }
                    }
                    string upperImage = "";
                    string lowerImage = "";
                    using (System.IO.MemoryStream ms = new System.IO.MemoryStream())
                    {
                        string src = shapes.get_fieldsText("src");

                        // A shape with no image data is still inserted with both parts, each
                        // carrying empty src text.
                        if (!string.IsNullOrEmpty(src))
                        {

                            byte[] bytes = System.Convert.FromBase64String(src);

                            ms.Write(bytes, 0, bytes.Length);
                            using (System.Drawing.Bitmap map = new System.Drawing.Bitmap(ms))
                            {
                                if (upperHeight > 0)
                                {
                                    upperImage = CropImage(map, 0, 0, width, upperHeight, width, height);
                                }
                                if (lowerHeight > 0)
                                {
                                    lowerImage = CropImage(map, 0, upperHeight, width, lowerHeight, width, height);
                                }
                            }
                        }
                    }

                    // Both parts keep the shape's width, left position and z-order. Only the page,
                    // top, height and image differ between them.
                    sql = " insert into __Shape(Page,Top,Left,Height,Width,Zorder,src)values(?,?,?,?,?,?,?) ";
                    if (upperHeight > 0)

                    {
                        sqlParams.Clear();
                        sqlParams.SetInt(0, "", topPage);
                        sqlParams.SetDouble(1, "", shapes.get_fieldsDouble("sTop", 0) + shapes.get_fieldsDouble("rTop", 0));
                        sqlParams.SetDouble(2, "", shapes.get_fieldsDouble("sLeft", 0) + shapes.get_fieldsDouble("cLeft", 0));
                        sqlParams.SetDouble(3, "", upperHeight);
                        sqlParams.SetDouble(4, "", width);
                        sqlParams.SetInt(5, "", shapes.get_fieldsInt("Zorder", 0));
                        sqlParams.SetText(6, "", upperImage);
                        Accessor.ExecSql(ref sql, sqlParams);
                    }

                    if (lowerHeight > 0)
                    {
                        sqlParams.Clear();
                        sqlParams.SetInt(0, "", bottomPage);
                        sqlParams.SetDouble(1, "", lowerTop);
                        sqlParams.SetDouble(2, "", shapes.get_fieldsDouble("sLeft", 0) + shapes.get_fieldsDouble("cLeft", 0));
                        sqlParams.SetDouble(3, "", lowerHeight);
                        sqlParams.SetDouble(4, "", width);
                        sqlParams.SetInt(5, "", shapes.get_fieldsInt("Zorder", 0));
                        sqlParams.SetText(6, "", lowerImage);
                        Accessor.ExecSql(ref sql, sqlParams);
                    }
                    shapes.MoveNext();
                }
                else
                {
                    shapes.MoveNext();
                }
            }
        }
    }
    /// <summary>
    /// Cuts a region out of a bitmap, scaling by the ratio between the shape's size and the
    /// bitmap's pixel size. It returns the region as base64 PNG text. For a shape 150 high in a
    /// 300-pixel image, top 90 and height 60 give a 120-pixel-tall result drawn from pixel row 180.
    /// </summary>
    private string CropImage(Bitmap image, double left, double top, double width, double height, double fullWidth, double fullHeight)
    {
        double heightRatio = height / fullHeight;
        double topRatio = top / fullHeight;
        double widthRatio = width / fullWidth;
        double leftRatio = left / fullWidth;

        Bitmap bitmap = new Bitmap((int)(widthRatio * image.Width), (int)(heightRatio * image.Height));
        using (Graphics graphics = Graphics.FromImage(bitmap))
        {
            // Drawing the source at a negative offset moves the wanted region to the new bitmap's
            // origin, and everything outside it is clipped.
            graphics.DrawImage(image, new PointF((float)(-leftRatio * image.Width), (float)(-topRatio * image.Height)));

            using (System.IO.MemoryStream ms = new System.IO.MemoryStream())
            {
                bitmap.Save(ms, ImageFormat.Png);

                return System.Convert.ToBase64String(ms.ToArray());
            }
        }

    }

    private SheetWriter Writer
    {
        get
        {
            return sheetWriter;
        }
        set
        {
            sheetWriter = value;
        }
    }

    private IDBAccessor Accessor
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


    internal int PageIndex
    {
        get
        {
            return pageIndex;
        }
    }

    internal string PageText
    {
        get
        {
            return pageText;
        }
    }

    internal int SheetIndex
    {
        get
        {
            return sheetIndex;
        }
        set
        {
            sheetIndex = value;
        }
    }

    internal string TemplateXml
    {
        get
        {
            return templateXml;
        }
        set
        {
            templateXml = value;
        }
    }

    internal string StylesXml
    {
        get
        {
            return stylesXml;
        }
        set
        {
            stylesXml = value;
        }
    }

    internal string ContentXml
    {
        get
        {
            return contentXml;
        }
        set
        {
            contentXml = value;
        }
    }

    internal string SheetXml
    {
        get
        {
            return sheetXml;
        }
        set
        {
            sheetXml = value;
        }
    }

    internal string FontXml
    {
        get
        {
            return fontXml;
        }
        set
        {
            fontXml = value;
        }
    }

    internal string LayoutXml
    {
        get
        {
            return layoutXml;
        }
        set
        {
            layoutXml = value;
        }
    }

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

    /// <summary>
    /// True only after a Generate call has run BuildPages to its end.
    /// </summary>
    internal bool IsComplete
    {
        get
        {
            return layout.Collate;
        }
    }

    /// <summary>
    /// The total number of pages across all sheets from the last Generate, or 0 after construction.
    /// </summary>
    internal int GetPageCount()
    {
        return layout.FirstRow;
    }


    /// <summary>
    /// PaperSize reports dimensions in hundredths of an inch, so 1100 becomes 11.0 inches before
    /// conversion. Landscape swaps width and height. The result is compared directly with margins
    /// and row heights, so those must be in the unit InchesToPoints returns.
    /// </summary>
    private double GetPageHeight(int sheet)
    {
        int height = 0;
        System.Drawing.Printing.PaperSize paperSize;
        paperSize = Settings.GetPaperSize(sheet);
        bool landscape = Settings.IsLandscape(sheet);
        if (landscape)
        {
            height = paperSize.Width;
        }
        else
        {
            height = paperSize.Height;
        }

        return PrintSettings.InchesToPoints(height / 100.0);

    }
    /// <summary>
    /// The same conversion as GetPageHeight, taking the other paper dimension in each orientation.
    /// </summary>
    private double GetPageWidth(int sheet)
    {
        int width = 0;
        System.Drawing.Printing.PaperSize paperSize;
        paperSize = Settings.GetPaperSize(sheet);
        bool landscape = Settings.IsLandscape(sheet);
        if (landscape)
        {
            width = paperSize.Height;
        }
        else
        {
            width = paperSize.Width;
        }
        return PrintSettings.InchesToPoints(width / 100.0);

    }
}
