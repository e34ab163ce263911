/*
 * Loads a sheet layout described in XML into a set of working database tables, then derives
 * per-cell rows and fills them with values. The writer is built with PrintSettings, and
 * SetAccessor must be called before any SQL runs. RecreateSchema then drops, recreates and empties
 * the tables. Most Insert methods walk their XML nodes, set the slots of one cESParams object for
 * each node, and run a single parameterized statement after the loop. BuildCells expands fields
 * read from _t and _f into _cell rows according to each table's layout. InsertCells and
 * UpdateCellValues then merge, restyle and fill those rows, so they must run after BuildCells. The
 * excludedIds list and the per-sheet settings in PrintSettings are shared state that is read while
 * cell values are bound.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.Drawing;
using CLDBCommon;


class SheetWriter
{
    /// <summary>
    /// Connection used by every SQL step. Only SetAccessor assigns it, so it is null until
    /// SetAccessor is called, and RecreateSchema and every Insert, Build or Update method depends
    /// on that call having been made.
    /// </summary>
    private IDBAccessor m_idbAccessor;

    #region attribute
    /// <summary>
    /// Comma-separated list of field ids. It is tested with StringListHelper.ContainsItem in
    /// AddCellParams and insertCellValueXml2DBBindParams; when a field id is in the list, v and txt
    /// for that field are bound as NULL instead of the XML value.
    /// </summary>
    internal string excludedIds;
    private PrintSettings m_impl;
    /// <summary>
    /// Wraps m_impl. InsertFonts reads FontName from it as the fallback font name, and InsertCells
    /// reads PageSettingsTable from it to get each sheet's settings map.
    /// </summary>
    private PrintSettings m_implAD
    {
        get { return m_impl; }
        set { m_impl = value; }
    }
    #endregion

    /// <summary>
    /// Stores the accessor that all later statements go through; the caller keeps ownership of it.
    /// </summary>
    internal void SetAccessor(IDBAccessor p_idb)
    {
        this.m_idbAccessor = p_idb;
    }

    /// <summary>
    /// Runs a script of several statements by splitting on ';' and sending each piece to ExecSql in
    /// order. An empty or null script returns without touching the accessor.
    /// </summary>
    internal void ExecStatements(string p_strArr)
    {
        if (string.IsNullOrEmpty(p_strArr))
        {
            return;
        }
        // The split is a plain character split, so a semicolon inside a string literal would break
        // a statement in two. The trailing ';' that every script here ends with also produces a
        // final empty or whitespace-only piece, and that piece is passed to ExecSql as well.
        string[] sqlArr = p_strArr.Split(';');
        for (int i = 0; i < sqlArr.Length; i++)
        {
            this.m_idbAccessor.ExecSql(ref sqlArr[i]);
        }
    }

    /// <summary>
    /// Only keeps the settings object. The accessor still has to be supplied through SetAccessor
    /// before any database work.
    /// </summary>
    internal SheetWriter(PrintSettings pImpl)
    {
        this.m_implAD = pImpl;
    }
    /// <summary>
    /// Order matters: the three create steps drop and rebuild every table and index, and clearData
    /// then issues a delete for each listed table. After this call the Insert methods start from
    /// empty tables.
    /// </summary>
    internal void RecreateSchema()
    {
        createTable_0();
        createTable_1();
        createTable_2();

        clearData();
    }
    /// <summary>
    /// Empties the working tables in one script. The watermarking table is not in this list; it is
    /// emptied only by being dropped and recreated in createTable_0.
    /// </summary>
    private void clearData()
    {
        StringBuilder m_SqlBuilder = new StringBuilder();
        m_SqlBuilder.Append("delete from style;");
        m_SqlBuilder.Append("delete from font;");
        m_SqlBuilder.Append("delete from border;");
        m_SqlBuilder.Append("delete from cell_all;");
        m_SqlBuilder.Append("delete from __Shape;");
        m_SqlBuilder.Append("delete from _prop;");
        m_SqlBuilder.Append("delete from _sheet;");
        m_SqlBuilder.Append("delete from _t;");
        m_SqlBuilder.Append("delete from _f;");
        m_SqlBuilder.Append("delete from _rowheight;");
        m_SqlBuilder.Append("delete from _colwidth;");
        m_SqlBuilder.Append("delete from _cell;");
        m_SqlBuilder.Append("delete from _Shape;");
        m_SqlBuilder.Append("delete from _row;");
        m_SqlBuilder.Append("delete from _col;");
        m_SqlBuilder.Append("delete from __row;");
        m_SqlBuilder.Append("delete from __cell;");
        ExecStatements(m_SqlBuilder.ToString());
    }

    /// <summary>
    /// Builds the lookup tables (style, font, border), cell_all, __shape and watermarking as one
    /// script. Each table is dropped first, so repeated calls replace the old definition instead of
    /// failing on an existing table.
    /// </summary>
    private void createTable_0()
    {
        StringBuilder m_SqlBuilder = new StringBuilder();
        // style.flds holds a comma-separated list of field ids, which BuildCells matches with LIKE
        // to give each _cell its styleId. txtColor is later overwritten from font.color by
        // InsertStyles.
        m_SqlBuilder.Append(" drop table if exists style; ");
        m_SqlBuilder.Append(" create table style ( ");
        m_SqlBuilder.Append(" id integer not null ");
        m_SqlBuilder.Append(" ,fontId integer null ");
        m_SqlBuilder.Append(" ,borders text null ");
        m_SqlBuilder.Append(" ,bgColor integer null ");
        m_SqlBuilder.Append(" ,txtColor integer null ");
        m_SqlBuilder.Append(" ,autoWrap integer null ");
        m_SqlBuilder.Append(" ,alignment integer null ");
        m_SqlBuilder.Append(" ,lineAlignment integer null ");
        m_SqlBuilder.Append(" ,flds text null ");
        m_SqlBuilder.Append(" ,orientation integer null ");
        m_SqlBuilder.Append(" ,indent integer null");
        m_SqlBuilder.Append(" ,shrinkToFit integer null");
        m_SqlBuilder.Append(" ,primary key (id) ");
        m_SqlBuilder.Append(");");

        // fontId is the key that style.fontId points to. The update at the end of InsertStyles
        // copies font.color into style.txtColor through this key.
        m_SqlBuilder.Append(" drop table if exists font; ");
        m_SqlBuilder.Append(" create table font ( ");
        m_SqlBuilder.Append(" fontId integer not null ");
        m_SqlBuilder.Append(" ,name text null ");
        m_SqlBuilder.Append(" ,bold integer null ");
        m_SqlBuilder.Append(" ,italic integer null");
        m_SqlBuilder.Append(" ,size integer null");
        m_SqlBuilder.Append(" ,strikeout integer null");
        m_SqlBuilder.Append(" ,underline integer null");
        m_SqlBuilder.Append(" ,weight integer null");
        m_SqlBuilder.Append(" ,color integer null");
        m_SqlBuilder.Append(" ,primary key (fontId) ");
        m_SqlBuilder.Append(" ); ");
        // compoundarray receives the dash-pattern text produced by PrintSettings.ParseLineStyle in
        // InsertBorders, and width receives a converted weight.
        m_SqlBuilder.Append(" drop table if exists border; ");
        m_SqlBuilder.Append(" create table border ( ");
        m_SqlBuilder.Append(" borderId integer not null ");
        m_SqlBuilder.Append(" ,style integer null ");
        m_SqlBuilder.Append(" ,width integer null ");
        m_SqlBuilder.Append(" ,color integer null ");
        m_SqlBuilder.Append(" ,compoundarray integer null ");
        m_SqlBuilder.Append(" ,primary key (borderId) ");
        m_SqlBuilder.Append(");");

        // Autoincrement id with position fields p, sh, r, c and geometry columns that default to
        // 0. This table is only dropped, created and cleared here.
        m_SqlBuilder.Append(" drop table if exists cell_all; ");
        m_SqlBuilder.Append(" create table cell_all( ");
        m_SqlBuilder.Append(" id integer not null default 0 ");
        m_SqlBuilder.Append(" ,p integer null ");
        m_SqlBuilder.Append(" ,sh integer null ");
        m_SqlBuilder.Append(" ,r integer null ");
        m_SqlBuilder.Append(" ,c integer null ");
        m_SqlBuilder.Append(" ,top real null default 0 ");
        m_SqlBuilder.Append(" ,left real null default 0 ");
        m_SqlBuilder.Append(" ,height real null default 0 ");
        m_SqlBuilder.Append(" ,width real null default 0 ");
        m_SqlBuilder.Append(" ,txt text null ");
        m_SqlBuilder.Append(" ,styleId integer null ");
        m_SqlBuilder.Append(" ,primary key(id autoincrement) ");
        m_SqlBuilder.Append(");");

        // The drop uses __Shape and the create uses __shape. They name the same table only because
        // table names are matched without regard to case, which clearData's "__Shape" also relies
        // on.
        m_SqlBuilder.Append("drop table if exists __Shape;");

        m_SqlBuilder.Append("create table __shape(");
        m_SqlBuilder.Append("id integer not null");
        m_SqlBuilder.Append(",page integer null");
        m_SqlBuilder.Append(",top real null default 0");
        m_SqlBuilder.Append(",left real null default 0");
        m_SqlBuilder.Append(",height real null default 0");
        m_SqlBuilder.Append(",width real null default 0");
        m_SqlBuilder.Append(",zorder long null default 1");
        m_SqlBuilder.Append(",src text null");
        m_SqlBuilder.Append(",primary key(id autoincrement)");
        m_SqlBuilder.Append(");");


        // to create table for watermarking
        m_SqlBuilder.Append("drop table if exists watermarking;");

        // One row per watermark, filled by InsertWatermarks. sheetId is taken from the enclosing
        // Sheet element, and image, imgWidth and imgHeight describe an image watermark.
        m_SqlBuilder.Append("create table watermarking(");
        m_SqlBuilder.Append("id integer not null");
        m_SqlBuilder.Append(",sheetId interger not null default 0");
        m_SqlBuilder.Append(",type integer not null default 0");
        m_SqlBuilder.Append(",content varchar(10) not null default ''");
        m_SqlBuilder.Append(",fontname varchar(50) not null default ''");
        m_SqlBuilder.Append(",fontsize integer not null default 0");
        m_SqlBuilder.Append(",angle integer not null default 0");
        m_SqlBuilder.Append(",fontcolor integer not null default 0");
        m_SqlBuilder.Append(",opacity integer not null default 0");
        m_SqlBuilder.Append(",position integer not null default 0");
        m_SqlBuilder.Append(",image text null");
        m_SqlBuilder.Append(",imgWidth integer not null default 0");
        m_SqlBuilder.Append(",imgHeight integer not null default 0");
        m_SqlBuilder.Append(",primary key(id autoincrement)");
        m_SqlBuilder.Append(");");

        ExecStatements(m_SqlBuilder.ToString());
    }
    /// <summary>
    /// Builds the per-sheet and layout tables: _prop, _sheet, _t, _f, _rowHeight, _colWidth, _cell
    /// with its two indexes, and _Shape.
    /// </summary>
    private void createTable_1()
    {
        StringBuilder m_SqlBuilder = new StringBuilder();
        // The key (sh, propName) allows each property name only once per sheet. InsertProperties
        // therefore derives differently named rows (MarginL and the others) instead of repeating a
        // name.
        m_SqlBuilder.Append(" drop table if exists _prop; ");
        m_SqlBuilder.Append(" create table _prop( ");
        m_SqlBuilder.Append(" sh integer not null ");
        m_SqlBuilder.Append(" ,propName text not null ");
        m_SqlBuilder.Append(" ,propType integer not null ");
        m_SqlBuilder.Append(" ,propValue1 text not null ");
        m_SqlBuilder.Append(" ,propValue2 text null ");
        m_SqlBuilder.Append(" ,displayValue text null ");
        m_SqlBuilder.Append(" ,r1 integer null ");
        m_SqlBuilder.Append(" ,r2 integer null ");
        m_SqlBuilder.Append(" ,c1 integer null ");
        m_SqlBuilder.Append(" ,c2 integer null ");
        m_SqlBuilder.Append(" ,lmargin real null default 0 ");
        m_SqlBuilder.Append(" ,tmargin real null default 0 ");
        m_SqlBuilder.Append(" ,rmargin real null default 0 ");
        m_SqlBuilder.Append(" ,bmargin real null default 0 ");
        m_SqlBuilder.Append(" ,primary key(sh,propName) ");
        m_SqlBuilder.Append(" );");
        // One row per sheet. r2 and c2 are computed by InsertSheets from the start position and
        // the row and column counts.
        m_SqlBuilder.Append(" drop table if exists _sheet; ");
        m_SqlBuilder.Append(" create table _sheet ( ");
        m_SqlBuilder.Append(" sh integer not null ");
        m_SqlBuilder.Append(" ,sheetId text null");
        m_SqlBuilder.Append(" ,r1 integer null ");
        m_SqlBuilder.Append(" ,c1 integer null ");
        m_SqlBuilder.Append(" ,r2 integer null ");
        m_SqlBuilder.Append(" ,c2 integer null ");
        m_SqlBuilder.Append(" ,zero integer null ");
        m_SqlBuilder.Append(" ,fontName text null ");
        m_SqlBuilder.Append(" ,fontSize integer null ");
        m_SqlBuilder.Append(" ,stdHeight real null default 0 ");
        m_SqlBuilder.Append(" ,stdWidth real null default 0 ");
        m_SqlBuilder.Append(" ,primary key(sh) ");
        m_SqlBuilder.Append(" ); ");

        // One row per table block. style holds the ReportLayout value that BuildCells and
        // UpdateCellValues switch on, and r1 to c2 give the block's range.
        m_SqlBuilder.Append(" drop table if exists _t; ");
        m_SqlBuilder.Append(" create table _t( ");
        m_SqlBuilder.Append(" id integer not null ");
        m_SqlBuilder.Append(" ,name text null ");
        m_SqlBuilder.Append(" ,style integer null ");
        m_SqlBuilder.Append(" ,sh integer null ");
        m_SqlBuilder.Append(" ,r1 integer null ");
        m_SqlBuilder.Append(" ,c1 integer null ");
        m_SqlBuilder.Append(" ,r2 integer null ");
        m_SqlBuilder.Append(" ,c2 integer null ");
        m_SqlBuilder.Append(" ,primary key(id) ");
        m_SqlBuilder.Append(" ); ");

        // One row per field. tId links to _t.id, headerMark is cast to FieldTarget in BuildCells
        // and tested as 0, 1 or 2 by the cross-table value loader, and r1 to c2 give the field's
        // range.
        m_SqlBuilder.Append(" drop table if exists _f; ");
        m_SqlBuilder.Append(" create table _f( ");
        m_SqlBuilder.Append(" id integer not null ");
        m_SqlBuilder.Append(" ,tId integer null ");
        m_SqlBuilder.Append(" ,name integer null ");
        m_SqlBuilder.Append(" ,headerMark integer null ");
        m_SqlBuilder.Append(" ,r1 integer null ");
        m_SqlBuilder.Append(" ,c1 integer null ");
        m_SqlBuilder.Append(" ,r2 integer null ");
        m_SqlBuilder.Append(" ,c2 integer null ");
        m_SqlBuilder.Append(" ,baseType integer null ");
        m_SqlBuilder.Append(" ,merge integer null ");
        m_SqlBuilder.Append(" ,mergeDependFld integer null");
        m_SqlBuilder.Append(" ,primary key (id) ");
        m_SqlBuilder.Append(" ); ");
        m_SqlBuilder.Append(" drop table if exists _rowheight; ");
        // The drop names _rowheight and the create names _rowHeight; InsertRowColumnSizes inserts
        // into _RowHeight. All three depend on case-insensitive table names. The key (sh, r1, r2)
        // allows one height per row range on a sheet.
        m_SqlBuilder.Append(" create table _rowHeight( ");
        m_SqlBuilder.Append(" sh integer not null ");
        m_SqlBuilder.Append(" ,r1 integer not null ");
        m_SqlBuilder.Append(" ,r2 integer not null ");
        m_SqlBuilder.Append(" ,height real not null ");
        m_SqlBuilder.Append(" ,primary key(sh,r1,r2) ");
        m_SqlBuilder.Append(" ); ");
        m_SqlBuilder.Append("drop table if exists _colwidth;");
        // Column widths by column range, keyed per sheet like the row heights.
        // InsertRowColumnSizes fills it under the name _ColWidth.
        m_SqlBuilder.Append("create table _colWidth(");
        m_SqlBuilder.Append("sh integer not null");
        m_SqlBuilder.Append(",c1 integer not null");
        m_SqlBuilder.Append(",c2 integer not null");
        m_SqlBuilder.Append(",width real not null default 0");
        m_SqlBuilder.Append(",primary key(sh,c1,c2)");
        m_SqlBuilder.Append(");");
        m_SqlBuilder.Append(" drop table if exists _cell; ");
        // Working cell table. BuildCells creates one row per cell range with merged set to 1 when
        // the range covers more than one cell. InsertCells adds literal cells and adjusts merges
        // and styles, and UpdateCellValues writes v and txt into rows it finds by fId, sh, r1 and
        // c1.
        m_SqlBuilder.Append(" create table _cell ( ");
        m_SqlBuilder.Append(" id integer not null default 0 ");
        m_SqlBuilder.Append(" ,sh integer null ");
        m_SqlBuilder.Append(" ,r1 integer null ");
        m_SqlBuilder.Append(" ,c1 integer null ");
        m_SqlBuilder.Append(" ,r2 integer null ");
        m_SqlBuilder.Append(" ,c2 integer null ");
        m_SqlBuilder.Append(" ,v text null ");
        m_SqlBuilder.Append(" ,txt text null ");
        m_SqlBuilder.Append(" ,fid integer null ");
        m_SqlBuilder.Append(" ,merged integer not null default 0 ");
        m_SqlBuilder.Append(" ,hidden integer not null default 0 ");
        m_SqlBuilder.Append(" ,styleId integer null ");
        m_SqlBuilder.Append(" ,borders text null ");
        m_SqlBuilder.Append(" ,bgColor integer null ");
        m_SqlBuilder.Append(" ,printExp text null ");
        m_SqlBuilder.Append(" ,primary key (id autoincrement) ");
        m_SqlBuilder.Append(" ); ");

        // Unique on (sh, r1, c1): two cells cannot start at the same position on one sheet.
        // InsertCells relies on this with "insert or ignore", so a literal cell that lands on a
        // position BuildCells already filled is skipped. Dropping _cell removes this index as
        // well, which is why creating it again on every run does not collide.
        m_SqlBuilder.Append(" create unique index XAK_cell ");
        m_SqlBuilder.Append(" on _cell ");
        m_SqlBuilder.Append(" ( ");
        m_SqlBuilder.Append(" sh ");
        m_SqlBuilder.Append(" ,r1 ");
        m_SqlBuilder.Append(" ,c1 ");
        m_SqlBuilder.Append(" ); ");

        // Non-unique index covering the full range and the merged flag, next to the unique
        // start-position index.
        m_SqlBuilder.Append(" create index IE1_cell ");
        m_SqlBuilder.Append(" on _cell ");
        m_SqlBuilder.Append(" ( ");
        m_SqlBuilder.Append(" sh ");
        m_SqlBuilder.Append(" ,r1 ");
        m_SqlBuilder.Append(" ,c1 ");
        m_SqlBuilder.Append(" ,r2 ");
        m_SqlBuilder.Append(" ,c2 ");
        m_SqlBuilder.Append(" ,merged ");
        m_SqlBuilder.Append(" ); ");

        m_SqlBuilder.Append(" drop table if exists _Shape; ");
        // One row per shape, filled by InsertShapes. The anchor is given as a top-left cell plus a
        // bottom-right row, together with Top, Left, Width, Height and Zorder.
        m_SqlBuilder.Append(" create table _Shape ( ");
        m_SqlBuilder.Append(" id integer not null ");
        m_SqlBuilder.Append(" ,Sheet long null default 1 ");
        m_SqlBuilder.Append(" ,TopLeftCellRow long null default 0 ");
        m_SqlBuilder.Append(" ,TopLeftCellCol long null default 0 ");
        m_SqlBuilder.Append(" ,BottomRightCellRow long null default 0 ");
        m_SqlBuilder.Append(" ,Top real null default 0 ");
        m_SqlBuilder.Append(" ,Left real null default 0 ");
        m_SqlBuilder.Append(" ,Width real null default 0 ");
        m_SqlBuilder.Append(" ,Height real null default 0 ");
        m_SqlBuilder.Append(" ,Zorder long null default 1 ");
        m_SqlBuilder.Append(" ,src text null");
        m_SqlBuilder.Append(" ,primary key(id autoincrement) ");
        m_SqlBuilder.Append(" ); ");

        ExecStatements(m_SqlBuilder.ToString());
    }
    /// <summary>
    /// Builds the row, column and paged tables: _row, _col, __row and __cell, plus their indexes.
    /// </summary>
    private void createTable_2()
    {
        StringBuilder m_SqlBuilder = new StringBuilder();
        /*Table.3 ROW*/
        m_SqlBuilder.Append(" drop table if exists _row; ");
        // One row per sheet row, keyed (r, sh), with height, break and section, plus _p and
        // _height columns. XIE1_row indexes _p together with section.
        m_SqlBuilder.Append(" create table _row ( ");
        m_SqlBuilder.Append(" r integer not null ");
        m_SqlBuilder.Append(" ,sh integer not null ");
        m_SqlBuilder.Append(" ,height real null default 0 ");
        m_SqlBuilder.Append(" ,break integer not null default 0 ");
        m_SqlBuilder.Append(" ,section integer not null default 0 ");
        m_SqlBuilder.Append(" ,_p integer null ");
        m_SqlBuilder.Append(" ,_height real null default 0 ");
        m_SqlBuilder.Append(" ,primary key(r,sh) ");
        m_SqlBuilder.Append(" ); ");

        m_SqlBuilder.Append(" create index XIE1_row ");
        m_SqlBuilder.Append(" on _row ");
        m_SqlBuilder.Append(" ( ");
        m_SqlBuilder.Append(" _p ");
        m_SqlBuilder.Append(" ,section ");
        m_SqlBuilder.Append(" ); ");
        /*Table.4 COL*/
        m_SqlBuilder.Append(" drop table if exists _col; ");
        m_SqlBuilder.Append(" create table _col ( ");
        m_SqlBuilder.Append(" c integer not null ");
        m_SqlBuilder.Append(" ,sh integer not null ");
        m_SqlBuilder.Append(" ,left real null default 0 ");
        m_SqlBuilder.Append(" ,width real null default 0 ");
        m_SqlBuilder.Append(" ,break integer not null default 0 ");
        m_SqlBuilder.Append(" ,primary key(c,sh) ");
        m_SqlBuilder.Append(" ); ");
        /*Table.11 -2 ROW*/
        m_SqlBuilder.Append(" drop table if exists __row; ");
        // Autoincrement rows carrying a page number p, the sheet row r and its position inside the
        // page (rInPage, top, height).
        m_SqlBuilder.Append(" create table __row ( ");
        m_SqlBuilder.Append(" id integer not null default 0 ");
        m_SqlBuilder.Append(" ,p integer not null ");
        m_SqlBuilder.Append(" ,r integer null ");
        m_SqlBuilder.Append(" ,sh integer null ");
        m_SqlBuilder.Append(" ,height real null default 0 ");
        m_SqlBuilder.Append(" ,top real null default 0 ");
        m_SqlBuilder.Append(" ,rInPage integer null ");
        m_SqlBuilder.Append(" ,primary key (id autoincrement) ");
        m_SqlBuilder.Append(" ); ");
        /*Table.12 2 */
        m_SqlBuilder.Append(" drop table if exists __cell; ");
        // Cells placed on pages: p, sh, r, c and rInPage, with their value, style and geometry.
        // XAL__cell makes (p, sh, r, c) unique, so each sheet cell appears at most once per page.
        m_SqlBuilder.Append(" create table __cell( ");
        m_SqlBuilder.Append(" id integer not null default 0 ");
        m_SqlBuilder.Append(" ,p integer not null ");
        m_SqlBuilder.Append(" ,sh integer not null ");
        m_SqlBuilder.Append(" ,r integer not null ");
        m_SqlBuilder.Append(" ,c integer not null ");
        m_SqlBuilder.Append(" ,rInPage integer null ");
        m_SqlBuilder.Append(" ,v text null ");
        m_SqlBuilder.Append(" ,txt text null ");
        m_SqlBuilder.Append(" ,fId integer null ");
        m_SqlBuilder.Append(" ,merged integer not null default 0 ");
        m_SqlBuilder.Append(" ,hidden integer not null default 0 ");
        m_SqlBuilder.Append(" ,styleId integer null ");
        m_SqlBuilder.Append(" ,printExp text null ");
        m_SqlBuilder.Append(" ,top real null default 0 ");
        m_SqlBuilder.Append(" ,left real null default 0 ");
        m_SqlBuilder.Append(" ,height real null default 0 ");
        m_SqlBuilder.Append(" ,width real null default 0 ");
        m_SqlBuilder.Append(" ,isCopy integer null ");
        m_SqlBuilder.Append(" ,heightAll real null default 0 ");
        m_SqlBuilder.Append(" ,primary key(id autoincrement) ");
        m_SqlBuilder.Append(" ); ");

        m_SqlBuilder.Append(" create unique index XAL__cell ");
        m_SqlBuilder.Append(" on __cell ");
        m_SqlBuilder.Append(" ( ");
        m_SqlBuilder.Append(" p ");
        m_SqlBuilder.Append(" ,sh ");
        m_SqlBuilder.Append(" ,r ");
        m_SqlBuilder.Append(" ,c ");
        m_SqlBuilder.Append(" ); ");
        ExecStatements(m_SqlBuilder.ToString());

    }

    /// <summary>
    /// Writes one _sheet row for each "sh" element found anywhere below p_shelll
    /// (GetElementsByTagName searches all descendants). Attributes i, r1, c1, rn and cn are
    /// required, and so is an att/standard child that carries zero, fontname, fontsize, height and
    /// width.
    /// </summary>
    internal void InsertSheets(XmlElement p_shelll)
    {
        XmlNodeList nodes;
        XmlElement node, att;
        string m_sql = "insert into _sheet(sh,sheetId,r1,c1,r2,c2,zero,fontName,fontSize,stdHeight,stdWidth)values(?,?,?,?,?,?,?,?,?,?,?)";
        nodes = p_shelll.GetElementsByTagName("sh");
        cESParams m_params = new cESParams();
        for (int i = 0; i < nodes.Count; i++)
        {
            node = (XmlElement)nodes.Item(i);
            m_params.SetInt(0, "", int.Parse(node.GetAttribute("i")), false, null);

            // sheetId receives the same "i" text that slot 0 stores as an integer.
            m_params.SetText(1, "", node.GetAttribute("i"), false, false, null);
            m_params.SetInt(2, "", int.Parse(node.GetAttribute("r1")), false, null);
            m_params.SetInt(3, "", int.Parse(node.GetAttribute("c1")), false, null);
            // The end row is start plus count minus one. For example r1=3 and rn=10 give r2=12,
            // and c2 is computed from c1 and cn the same way.
            m_params.SetInt(4, "", int.Parse(node.GetAttribute("r1")) + int.Parse(node.GetAttribute("rn")) - 1, false, null);
            m_params.SetInt(5, "", int.Parse(node.GetAttribute("c1")) + int.Parse(node.GetAttribute("cn")) - 1, false, null);
            // The path is relative to the sh element, so the standard settings must sit under that
            // sheet's own att child.
            att = (XmlElement)node.SelectSingleNode("att/standard");
            m_params.SetInt(6, "", int.Parse(att.GetAttribute("zero")), false, null);
            m_params.SetText(7, "", att.GetAttribute("fontname"), false, false, null);
            m_params.SetInt(8, "", int.Parse(att.GetAttribute("fontsize")), false, null);
            m_params.SetDouble(9, "", double.Parse(att.GetAttribute("height")), false, null);
            m_params.SetDouble(10, "", double.Parse(att.GetAttribute("width")), false, null);
        }
        // Skips the accessor call when no sh element was found.
        if (m_params.count > 0)
        {
            this.m_idbAccessor.ExecSql(ref m_sql, m_params);
        }
    }

    /// <summary>
    /// Writes one _t row for each "t" element at any depth, mapping i to id, n to name, s to style,
    /// and sh plus the four bounds directly. All of these attributes are required integers except
    /// n.
    /// </summary>
    internal void InsertTables(XmlElement p_shelll)
    {
        XmlNodeList nodes;
        XmlElement node;
        string m_sql = "insert into _t(id,name,style,sh,r1,c1,r2,c2)values(?,?,?,?,?,?,?,?)";
        nodes = p_shelll.GetElementsByTagName("t");
        cESParams m_params = new cESParams();
        for (int i = 0; i < nodes.Count; i++)
        {
            node = (XmlElement)nodes.Item(i);
            m_params.SetInt(0, "", int.Parse(node.GetAttribute("i")), false, null);
            m_params.SetText(1, "", node.GetAttribute("n"), false, false, null);
            // The "s" value is later cast to ReportLayout, so it decides how BuildCells expands
            // the table's fields.
            m_params.SetInt(2, "", int.Parse(node.GetAttribute("s")), false, null);
            m_params.SetInt(3, "", int.Parse(node.GetAttribute("sh")), false, null);
            m_params.SetInt(4, "", int.Parse(node.GetAttribute("r1")), false, null);
            m_params.SetInt(5, "", int.Parse(node.GetAttribute("c1")), false, null);
            m_params.SetInt(6, "", int.Parse(node.GetAttribute("r2")), false, null);
            m_params.SetInt(7, "", int.Parse(node.GetAttribute("c2")), false, null);
        }
        if (m_params.count > 0)
        {
            this.m_idbAccessor.ExecSql(ref m_sql, m_params);
        }
    }

    /// <summary>
    /// Writes one _f row for each "f" element at any depth. Every attribute read here is required;
    /// hm goes to headerMark and bt to baseType.
    /// </summary>
    internal void InsertFields(XmlElement p_shelll)
    {
        XmlNodeList nodes;
        XmlElement node;
        string m_sql = " insert into _f(id,tId,name,headerMark,r1,c1,r2,c2,baseType,merge,mergeDependFld)values(?,?,?,?,?,?,?,?,?,?,?) ";

        nodes = p_shelll.GetElementsByTagName("f");
        cESParams m_params = new cESParams();
        for (int i = 0; i < nodes.Count; i++)
        {

            node = (XmlElement)nodes.Item(i);
            m_params.SetInt(0, "", int.Parse(node.GetAttribute("i")), false, null);
            // The owning table id comes from the parent element's "i" attribute, so each f element
            // must sit directly inside the t element it belongs to.
            m_params.SetInt(1, "", int.Parse(node.ParentNode.Attributes.GetNamedItem("i").InnerText), false, null);
            m_params.SetText(2, "", node.GetAttribute("n"), false, false, null);
            m_params.SetInt(3, "", int.Parse(node.GetAttribute("hm")), false, null);
            m_params.SetInt(4, "", int.Parse(node.GetAttribute("r1")), false, null);
            m_params.SetInt(5, "", int.Parse(node.GetAttribute("c1")), false, null);
            m_params.SetInt(6, "", int.Parse(node.GetAttribute("r2")), false, null);
            m_params.SetInt(7, "", int.Parse(node.GetAttribute("c2")), false, null);
            m_params.SetInt(8, "", int.Parse(node.GetAttribute("bt")), false, null);
            m_params.SetInt(9, "", int.Parse(node.GetAttribute("merge")), false, null);
            m_params.SetInt(10, "", int.Parse(node.GetAttribute("mergeDependFld")), false, null);
        }
        if (m_params.count > 0)
        {
            this.m_idbAccessor.ExecSql(ref m_sql, m_params);
        }
    }

    /// <summary>
    /// Removes fields of tables whose sheet has property SettingKeys[18] set to '1', keeping only
    /// those listed in a SettingKeys[19] property. It must run after InsertProperties, InsertTables
    /// and InsertFields; on empty tables it deletes nothing.
    /// </summary>
    internal void DeleteOrphanTables()
    {
        bool isUpdated = false;
        cESParams m_params = new cESParams();
        // Both the field id and the list are wrapped in commas before the LIKE so that ids match
        // exactly. With propValue1 '3,7', field 7 matches ',3,7,' against '%,7,%' and is kept,
        // while field 17 does not match and is deleted. The keep-list lookup is not limited to the
        // field's own sheet: a SettingKeys[19] row on any sheet keeps the field.
        string m_sql = " delete from _f where tId in (select t.id from _prop p,_t t where t.sh = p.sh and p.propName = ? and p.propValue1 = '1') and not exists(select * from _prop p where p.propName = ? and ',' || p.propValue1 || ',' like '%,' || _f.id || ',%') ";
        m_params.SetText(0, "", PrintSettings.SettingKeys[18], false, false, null);
        m_params.SetText(1, "", PrintSettings.SettingKeys[19], false, false, null);

        this.m_idbAccessor.ExecSql(ref m_sql, m_params);

        if (this.m_idbAccessor.affectedRows > 0)
        {
            isUpdated = true;
        }
        // Only when fields were actually deleted, _t rows that no longer have any _f row are
        // removed too. That includes tables that had no fields before this call.
        if (isUpdated)
        {
            m_sql = " delete from _t where id not in (select tId from _f) ";
            this.m_idbAccessor.ExecSql(ref m_sql);
        }
    }

    /// <summary>
    /// Fills _RowHeight and _ColWidth for every sheet. Each rowheight or colwidth element carries
    /// one size, and each of its child elements names a range (r1..r2 or c1..c2) that gets that
    /// size.
    /// </summary>
    internal void InsertRowColumnSizes(XmlElement p_shelll)
    {
        string m_sqlRowHeight = "insert into _RowHeight(sh,r1,r2,height)values(?,?,?,?)";
        string m_sqlColWitdth = "insert into _ColWidth(sh,c1,c2,width)values(?,?,?,?)";
        XmlNodeList shs = p_shelll.GetElementsByTagName("sh"), nodesSh;
        XmlElement sh, nodeColorRow, nodeColorCol;
        int m_sheet;
        double m_height;
        cESParams m_paramsRow = new cESParams();
        cESParams m_paramsCol = new cESParams();
        for (int i = 0; i < shs.Count; i++)
        {
            sh = (XmlElement)shs.Item(i);
            m_sheet = int.Parse(sh.GetAttribute("i"));

            // GetElementsByTagName searches below this sh only, so ranges are attributed to the
            // sheet that encloses them.
            nodesSh = sh.GetElementsByTagName("rowheight");
            for (int j = 0; j < nodesSh.Count; j++)
            {
                nodeColorRow = (XmlElement)nodesSh.Item(j);
                m_height = double.Parse(nodeColorRow.GetAttribute("height"));
                // Every child node is cast to XmlElement, so whitespace, text or comment nodes
                // between the range elements would fail the cast.
                for (int k = 0; k < nodeColorRow.ChildNodes.Count; k++)
                {
                    nodeColorCol = (XmlElement)nodeColorRow.ChildNodes[k];
                    m_paramsRow.SetInt(0, "", m_sheet, false, null);
                    m_paramsRow.SetInt(1, "", int.Parse(nodeColorCol.GetAttribute("r1")), false, null);
                    m_paramsRow.SetInt(2, "", int.Parse(nodeColorCol.GetAttribute("r2")), false, null);
                    m_paramsRow.SetDouble(3, "", m_height, false, null);
                }
            }
            nodesSh = sh.GetElementsByTagName("colwidth");
            for (int j = 0; j < nodesSh.Count; j++)
            {
                nodeColorRow = (XmlElement)nodesSh.Item(j);
                // The same double variable is reused here to hold the column width.
                m_height = double.Parse(nodeColorRow.GetAttribute("width"));
                for (int k = 0; k < nodeColorRow.ChildNodes.Count; k++)
                {
                    nodeColorCol = (XmlElement)nodeColorRow.ChildNodes[k];
                    m_paramsCol.SetInt(0, "", m_sheet, false, null);
                    m_paramsCol.SetInt(1, "", int.Parse(nodeColorCol.GetAttribute("c1")), false, null);
                    m_paramsCol.SetInt(2, "", int.Parse(nodeColorCol.GetAttribute("c2")), false, null);
                    m_paramsCol.SetDouble(3, "", m_height, false, null);
                }
            }
        }
        // Rows and columns go into two separate parameter sets and statements. Each statement runs
        // only when it has at least one range.
        if (m_paramsRow.count > 0)
        {
            this.m_idbAccessor.ExecSql(ref m_sqlRowHeight, m_paramsRow);
        }
        if (m_paramsCol.count > 0)
        {
            this.m_idbAccessor.ExecSql(ref m_sqlColWitdth, m_paramsCol);
        }
    }

    /// <summary>
    /// Writes one border row for each direct child of p_shelll. Attributes id, style and weight are
    /// required, and color_RGB is optional.
    /// </summary>
    internal void InsertBorders(XmlElement p_shelll)
    {
        string m_sql = " insert into border (borderId,style,width,color,compoundarray)values(?,?,?,?,?) ";

        XmlElement node;
        int m_clr = 0;
        cESParams m_params = new cESParams();
        int lineStyle;
        string dashPattern = "";
        for (int i = 0; i < p_shelll.ChildNodes.Count; i++)
        {

            node = (XmlElement)p_shelll.ChildNodes[i];
            // Every border starts as black, converted by PrintSettings.ColorToInt, and color_RGB
            // overrides it with the integer given in the XML.
            m_clr = PrintSettings.ColorToInt(Color.FromName("black"));
            if (node.HasAttribute("color_RGB"))
            {
                m_clr = int.Parse(node.GetAttribute("color_RGB"));
            }
            m_params.SetInt(0, "", int.Parse(node.GetAttribute("id")), false, null);
            lineStyle = 0;
            dashPattern = "";
            // Both outputs are reset first because they are passed by ref. Without the reset, a
            // style string that ParseLineStyle does not fill would keep the previous border's
            // values.
            PrintSettings.ParseLineStyle(node.GetAttribute("style"), ref lineStyle, ref dashPattern);
            m_params.SetInt(1, "", lineStyle, false, null);
            // The weight integer is cast to BorderWeight, and PrintSettings.BorderWeightToWidth
            // turns it into the width that is stored.
            m_params.SetDouble(2, "", PrintSettings.BorderWeightToWidth((BorderWeight)int.Parse(node.GetAttribute("weight"))), false, null);
            m_params.SetInt(3, "", m_clr, false, null);
            m_params.SetText(4, "", dashPattern, false, false, null);
        }
        if (m_params.count > 0)
        {
            this.m_idbAccessor.ExecSql(ref m_sql, m_params);
        }
    }

    /// <summary>
    /// Writes one font row for each direct child of p_shelll. Only id is required; name, style,
    /// color_RGB and size fall back to the settings' FontName, PrintSettings.DefaultFontSize and
    /// black.
    /// </summary>
    internal void InsertFonts(XmlElement p_shelll)
    {
        string m_sql = " insert into Font(fontId,name,bold,italic,size,strikeout,underLine,weight,color)values(?,?,?,?,?,?,?,?,?) ";

        string name = "";
        string style = "";
        string size = "";
        int sizei = 10;
        int clr = 0;
        XmlElement node;
        cESParams m_params = new cESParams();

        for (int i = 0; i < p_shelll.ChildNodes.Count; i++)
        {
            node = (XmlElement)p_shelll.ChildNodes[i];
            // Defaults are reset on every iteration, so one font's attributes never carry over to
            // the next.
            name = this.m_implAD.FontName;
            sizei = PrintSettings.DefaultFontSize;
            style = "";
            clr = PrintSettings.ColorToInt(Color.FromName("black"));
            if (node.HasAttribute("name"))
            {
                name = node.GetAttribute("name");
            }
            if (node.HasAttribute("style"))
            {
                style = node.GetAttribute("style");
            }
            if (node.HasAttribute("color_RGB"))
            {
                clr = int.Parse(node.GetAttribute("color_RGB"));
            }
            if (node.HasAttribute("size"))
            {
                // A size longer than two characters loses its last two characters before parsing.
                // "12pt" becomes 12 and "9pt" becomes 9, while values of one or two characters
                // such as "10" are parsed as they are.
                size = node.GetAttribute("size");
                if (size.Length > 2)
                {
                    size = size.Substring(0, size.Length - 2);
                }
                sizei = int.Parse(size);
            }
            m_params.SetInt(0, "", int.Parse(node.GetAttribute("id")), false, null);
            m_params.SetText(1, "", name, false, false, null);
            // Flags are found with case-sensitive substring tests on the style text, so "bold
            // italic" sets both bold and italic.
            m_params.SetInt(2, "", style.Contains("bold") ? 1 : 0, false, null);
            m_params.SetInt(3, "", style.Contains("italic") ? 1 : 0, false, null);
            m_params.SetInt(4, "", sizei, false, null);
            // strikeout is always written as 0 and weight as the constant 7, whatever the XML
            // says.
            m_params.SetInt(5, "", 0, false, null);
            m_params.SetInt(6, "", style.Contains("underline") ? 1 : 0, false, null);
            m_params.SetInt(7, "", 7, false, null);
            m_params.SetInt(8, "", clr, false, null);
        }
        if (m_params.count > 0)
        {
            this.m_idbAccessor.ExecSql(ref m_sql, m_params);
        }
    }

    /// <summary>
    /// Writes one style row for each "xl" element at any depth, filling each optional attribute
    /// with a default. Afterwards it copies font colors into txtColor, so InsertFonts must already
    /// have run.
    /// </summary>
    internal void InsertStyles(XmlElement p_shelll)
    {
        string m_sql = "insert into style(id,fontId,borders,bgColor,txtColor,autoWrap,alignment,linealignment,flds,orientation,Indent,shrinkToFit)values(?,?,?,?,?,?,?,?,?,?,?,?)";
        int fontid = 0;
        int aw = 0;
        int orin = 0;
        int indent = 0;
        bool shrinkToFit = false;
        string border = "";
        string color = "";
        string align = "";
        string flds = "";
        cESParams m_params = new cESParams();

        XmlNodeList xls;
        XmlElement xl;
        StringAlignment m_horAlignment = StringAlignment.Near;
        StringAlignment m_verAlignment = StringAlignment.Center;

        xls = p_shelll.GetElementsByTagName("xl");
        for (int i = 0; i < xls.Count; i++)
        {
            xl = (XmlElement)xls.Item(i);
            if (xl.HasAttribute("fontid"))
            {
                fontid = int.Parse(xl.GetAttribute("fontid"));
            }
            else
            {
                fontid = 0;
            }
            // An explicit color_RGB of "0" is replaced by black's ARGB value
            // (Color.Black.ToArgb(), -16777216), while a missing attribute stores 0.
            if (xl.HasAttribute("color_RGB"))
            {
                color = xl.GetAttribute("color_RGB");
                if (color == "0")
                {
                    color = Color.Black.ToArgb().ToString();
                }
            }
            else
            {
                color = "0";
            }
            if (xl.HasAttribute("border"))
            {
                border = xl.GetAttribute("border");
            }
            else
            {
                border = "";
            }
            if (xl.HasAttribute("align"))
            {
                align = xl.GetAttribute("align");
            }
            else
            {
                align = "";
            }
            // Alignment and orientation are passed by ref, so they are reset to Near, Center and 0
            // before each parse. Otherwise an empty align would inherit the previous style's
            // values.
            m_horAlignment = StringAlignment.Near;
            m_verAlignment = StringAlignment.Center;
            orin = 0;
            PrintSettings.ParseAlignment(align, ref m_horAlignment, ref m_verAlignment, ref orin);
            if (xl.HasAttribute("aw"))
            {
                aw = int.Parse(xl.GetAttribute("aw"));
            }
            else
            {
                aw = 0;
            }
            if (xl.HasAttribute("flds"))
            {
                flds = xl.GetAttribute("flds");
            }
            else
            {
                flds = "";
            }
            if (xl.HasAttribute("indent"))
            {
                indent = int.Parse(xl.GetAttribute("indent"));
            }
            else
            {
                indent = 0;
            }
            if (xl.HasAttribute("shrinkToFit"))
            {
                // Only the exact integer 1 enables shrink-to-fit; any other number stores 0.
                shrinkToFit = int.Parse(xl.GetAttribute("shrinkToFit")) == 1;
            }
            else
            {
                shrinkToFit = false;
            }
            // The first two characters of the id are skipped and the rest is parsed, so "ab12"
            // gives 12. InsertCells reads a cell's "xl" attribute the same way, which keeps the
            // two ids comparable.
            m_params.SetInt(0, "", int.Parse(xl.GetAttribute("id").Substring(2)), false, null);
            m_params.SetInt(1, "", fontid, false, null);
            m_params.SetText(2, "", border, false, false, null);
            m_params.SetInt(3, "", int.Parse(color), false, null);
            // txtColor starts as black for every style; the update below replaces it for styles
            // that have a font.
            m_params.SetInt(4, "", PrintSettings.ColorToInt(Color.FromName("black")), false, null);
            m_params.SetInt(5, "", aw, false, null);
            // The StringAlignment values are stored as their integers: Near 0, Center 1, Far 2.
            m_params.SetInt(6, "", (int)m_horAlignment, false, null);
            m_params.SetInt(7, "", (int)m_verAlignment, false, null);
            m_params.SetText(8, "", flds, false, false, null);
            m_params.SetInt(9, "", orin, false, null);
            m_params.SetInt(10, "", indent, false, null);
            m_params.SetInt(11, "", shrinkToFit ? 1 : 0, false, null);
        }
        if (m_params.count > 0)
        {
            this.m_idbAccessor.ExecSql(ref m_sql, m_params);
        }
        // Rewrites txtColor of every style row with fontId above 0 from the matching font's color.
        // A style whose fontId has no font row gets NULL. The update runs only when this call
        // found at least one xl element.
        if (xls.Count > 0)
        {
            m_sql = "update style set txtColor = (select fn.color from font as fn where style.fontId = fn.fontId) where fontId > 0";
            this.m_idbAccessor.ExecSql(ref m_sql);
        }
    }

    /// <summary>
    /// Expands every field of every table into _cell rows according to the table's ReportLayout. It
    /// then assigns each _cell row the style whose flds list contains the row's fId. Styles and
    /// fields must already be loaded.
    /// </summary>
    internal void BuildCells()
    {
        IESRecordset rs;
        string m_sql = "";
        cESParams m_params = new cESParams();
        // The join pairs each _f row with its table's sheet and layout. A field whose tId has no
        // _t row produces no cells.
        m_sql = " select f.*,t.sh,t.style from _t t,_f f where f.tId = t.id ";
        using (rs = this.m_idbAccessor.ExecQuery(m_sql))
        {
            int m_sh, m_Style, m_row1, m_col1, m_row2, m_col2, m_fId, m_type, row, col;
            m_sql = " insert into _cell(sh,r1,c1,r2,c2,v,txt,fId,merged,styleId)values(?,?,?,?,?,?,?,?,?,?) ";
            while (!rs.eof)
            {
                m_sh = rs.get_fieldsInt("sh", 0);
                m_Style = rs.get_fieldsInt("style", 0);
                m_row1 = rs.get_fieldsInt("r1", 0);
                m_col1 = rs.get_fieldsInt("c1", 0);
                m_row2 = rs.get_fieldsInt("r2", 0);
                m_col2 = rs.get_fieldsInt("c2", 0);
                m_fId = rs.get_fieldsInt("id", 0);
                m_type = rs.get_fieldsInt("headermark", 0);
                // Layouts other than the four handled cases add no cells. The cells added here
                // have empty v, txt and style, because AddCellParams' defaults bind NULL for them.
                switch ((ReportLayout)m_Style)
                {
                    case ReportLayout.esSimple:
                        AddCellParams(m_sh, m_row1, m_col1, m_row2, m_col2, m_fId, ref m_params, m_sql);
                        break;
                    // One cell per row, each spanning the field's columns. For r1=2, r2=4, c1=1,
                    // c2=3 this gives three cells, (2,1)-(2,3), (3,1)-(3,3) and (4,1)-(4,3), each
                    // with merged=1.
                    case ReportLayout.esByRow:
                        for (row = m_row1; row <= m_row2; row++)
                        {
                            AddCellParams(m_sh, row, m_col1, row, m_col2, m_fId, ref m_params, m_sql);
                        }
                        break;
                    // One cell per column, each spanning the field's rows; a field one row high
                    // gives single cells with merged=0.
                    case ReportLayout.esByCol:
                        for (col = m_col1; col <= m_col2; col++)
                        {
                            AddCellParams(m_sh, m_row1, col, m_row2, col, m_fId, ref m_params, m_sql);
                        }
                        break;
                    // Cross tables split by the field's headerMark, cast to FieldTarget. Data
                    // fields get one single cell per row and column position, row fields get one
                    // cell per row across their columns, and column fields get one cell per column
                    // down their rows. Other headerMark values add nothing.
                    case ReportLayout.esCross:
                        switch ((FieldTarget)m_type)
                        {
                            case FieldTarget.esFTData:
                                // The outer variable walks rows r1..r2 and the inner one walks
                                // columns c1..c2, despite their names.
                                for (int m_colAdd = m_row1; m_colAdd <= m_row2; m_colAdd++)
                                {
                                    for (row = m_col1; row <= m_col2; row++)
                                    {
                                        AddCellParams(m_sh, m_colAdd, row, m_colAdd, row, m_fId, ref m_params, m_sql);
                                    }
                                }
                                break;
                            case FieldTarget.esFTRow:
                                for (int m_colAdd = m_row1; m_colAdd <= m_row2; m_colAdd++)
                                {
                                    AddCellParams(m_sh, m_colAdd, m_col1, m_colAdd, m_col2, m_fId, ref m_params, m_sql);
                                }
                                break;
                            case FieldTarget.esTColumn:
                                for (row = m_col1; row <= m_col2; row++)
                                {
                                    AddCellParams(m_sh, m_row1, row, m_row2, row, m_fId, ref m_params, m_sql);
                                }
                                break;
                        }
                        break;
                }
                rs.MoveNext();
            }
            // The insert runs only when the query returned rows. Its text was switched to the
            // _cell insert before the loop.
            if (rs.rowCount > 0)
            {
                this.m_idbAccessor.ExecSql(ref m_sql, m_params);
            }
        }
        // Runs over all _cell rows, not only those added above. The fId is wrapped in commas to
        // match whole ids in the style's flds list. A row with no matching style gets NULL, and if
        // several styles list the same field the subquery returns just one of them.
        m_sql = "update _cell set styleId = (select x1.id from style as x1 where ','||x1.flds||',' like '%,'||_cell.fId||',%')";
        this.m_idbAccessor.ExecSql(ref m_sql);
    }

    /// <summary>
    /// Sets the ten parameters of the _cell insert for one cell. It is shared by BuildCells and
    /// InsertCells, and the optional value, text and style id default to empty, so template cells
    /// get NULLs.
    /// </summary>
    internal void AddCellParams(int p_sheetIndex, int p_row1, int p_col1, int p_row2, int p_col2, int p_fId, ref cESParams p_param, string p_sql
        , string p_v = "", string p_txt = "", int p_styleid = 0)
    {
        p_param.SetInt(0, "", p_sheetIndex, false, null);
        p_param.SetInt(1, "", p_row1, false, null);
        p_param.SetInt(2, "", p_col1, false, null);
        p_param.SetInt(3, "", p_row2, false, null);
        p_param.SetInt(4, "", p_col2, false, null);
        // v and txt are bound as NULL when the value is empty or the field id is in excludedIds;
        // otherwise both strings are bound as given.
        if (string.IsNullOrEmpty(p_v) || StringListHelper.ContainsItem(p_fId.ToString(), this.excludedIds, ","))
        {
            p_param.SetNull(5, "", ESDataTypes.esdString);
            p_param.SetNull(6, "", ESDataTypes.esdString);
        }
        else
        {
            p_param.SetText(5, "", p_v, false, false, null);
            p_param.SetText(6, "", p_txt, false, false, null);
        }
        p_param.SetInt(7, "", p_fId, false, null);
        // merged is 0 only for a single-cell range; any range wider or taller than one cell gets
        // 1.
        p_param.SetInt(8, "", p_row1 == p_row2 && p_col1 == p_col2 ? 0 : 1, false, null);
        // A style id of 0 means none and is stored as NULL, so BuildCells' later styleId update
        // can fill it.
        if (p_styleid == 0)
        {
            p_param.SetNull(9, "", ESDataTypes.esdInt);    //Id
        }
        else
        {
            p_param.SetInt(9, "", p_styleid, false, null);    //Id
        }
    }


    /// <summary>
    /// Walks sheet elements and their cell children. Literal cells with inf 0 are inserted as new
    /// _cell rows. Cells with a positive inf adjust the merge range or style of the existing row
    /// for field inf at the same start position. BuildCells must therefore run first.
    /// </summary>
    internal void InsertCells(XmlElement p_shelll)
    {
        XmlElement sheetNode, m_field, cellNode;
        int m_fId, m_r1, m_c1, m_r2, m_c2, m_inf, m_merge;
        Dictionary<string, string> m_ADOtherInfMap;
        bool m_isSameValue;
        string m_v, m_txt;
        string m_noRelateFids;
        string m_sql = "insert or ignore into _cell(sh,r1,c1,r2,c2,v,txt,fId,merged,styleId)values(?,?,?,?,?,?,?,?,?,?)";
        cESParams m_params = new cESParams();
        int xlId;
        for (int i = 0; i < p_shelll.ChildNodes.Count; i++)
        {
            sheetNode = (XmlElement)p_shelll.ChildNodes[i];//sh
            // The "i" attribute of a sheet element is the sheet index; it keys PageSettingsTable
            // and is written as each cell's sh.
            m_fId = int.Parse(sheetNode.GetAttribute("i"));
            m_ADOtherInfMap = this.m_implAD.PageSettingsTable[m_fId];
            // Only the exact string "1" under SettingKeys[18] turns this mode on; a missing key
            // leaves it off.
            if (m_ADOtherInfMap.ContainsKey(PrintSettings.SettingKeys[18]))
            {
                m_isSameValue = m_ADOtherInfMap[PrintSettings.SettingKeys[18]] == "1";
            }
            else
            {
                m_isSameValue = false;
            }
            m_noRelateFids = "";
            if (m_isSameValue)
            {
                // In that mode, the SettingKeys[19] value is a comma-separated list of field ids
                // whose positioned cells are still applied below.
                if (m_ADOtherInfMap.ContainsKey(PrintSettings.SettingKeys[19]))
                    m_noRelateFids = m_ADOtherInfMap[PrintSettings.SettingKeys[19]];
                else if (m_ADOtherInfMap.ContainsKey(PrintSettings.SettingKeys[20]))
                {
                    if (m_ADOtherInfMap[PrintSettings.SettingKeys[20]] == 0.ToString())
                    {
                        string m_shapeInf = m_ADOtherInfMap[PrintSettings.SettingKeys[21]];
                    }
                }
            }
            for (int j = 0; j < sheetNode.ChildNodes.Count; j++)
            {
                cellNode = (XmlElement)sheetNode.ChildNodes[j];//r
                m_r1 = int.Parse(cellNode.GetAttribute("r1"));
                m_c1 = int.Parse(cellNode.GetAttribute("c1"));
                // Missing r2 and c2 default to the start row and column, making a single-cell
                // range.
                if (cellNode.HasAttribute("r2"))
                {
                    m_r2 = int.Parse(cellNode.GetAttribute("r2"));
                }
                else
                {
                    m_r2 = m_r1;
                }
                if (cellNode.HasAttribute("c2"))
                {
                    m_c2 = int.Parse(cellNode.GetAttribute("c2"));
                }
                else
                {
                    m_c2 = m_c1;
                }
                if (cellNode.HasAttribute("inf"))
                {
                    m_inf = int.Parse(cellNode.GetAttribute("inf"));
                }
                else
                {
                    m_inf = 0;
                }
                if (cellNode.HasAttribute("xl"))
                {
                    // The style reference drops its first two characters like style ids in
                    // InsertStyles; a missing attribute gives 0, which means no style.
                    xlId = int.Parse(cellNode.GetAttribute("xl").Substring(2));
                }
                else
                {
                    xlId = 0;
                }
                // When SettingKeys[18] is "1" on this sheet, cells with inf 0 are skipped entirely
                // and only field-linked cells are processed.
                if (m_inf == 0 && m_isSameValue)
                {
                    continue;
                }
                // The value comes from v and txt attributes, or failing that from a "val" child's
                // v attribute and its inner text. A cell with neither keeps empty strings and is
                // inserted with NULL v and txt.
                if (m_inf == 0 && !m_isSameValue)
                {
                    m_v = "";
                    m_txt = "";
                    if (cellNode.HasAttribute("v"))
                    {
                        m_v = cellNode.GetAttribute("v");
                        m_txt = cellNode.GetAttribute("txt");
                    }
                    else if (cellNode.HasChildNodes)
                    {
                        m_field = (XmlElement)cellNode.SelectSingleNode("val");
                        m_v = m_field.GetAttribute("v");
                        m_txt = m_field.InnerText;
                    }
                    // Empty text falls back to the value unless the value is "0". For example v
                    // "15" with no txt stores txt "15", while v "0" keeps its text empty.
                    if (string.IsNullOrEmpty(m_txt) && m_v != "0")
                    {
                        m_txt = m_v;
                    }
                    // m_inf is 0 on this path, so the literal cell is stored with fId 0 on sheet
                    // m_fId.
                    this.AddCellParams(m_fId, m_r1, m_c1, m_r2, m_c2, m_inf, ref m_params, m_sql, m_v, m_txt, xlId);
                }
                else
                {
                    // A negative inf does nothing. A positive one is applied unless this sheet's
                    // SettingKeys[18] mode is on and inf is missing from the SettingKeys[19] list.
                    if (m_inf > 0)
                    {
                        if (!m_isSameValue || StringListHelper.ContainsItem(m_inf.ToString(), m_noRelateFids, ","))
                        {
                            // For a multi-cell range, the field's unmerged row at the same start
                            // is widened. For example, inf 9 at (4,2) with c2=5 marks field 9's
                            // cell at (4,2) as merged and extends it to column 5. This update
                            // matches on fId, r1, c1 and merged only, not on sh.
                            m_merge = m_r1 == m_r2 && m_c1 == m_c2 ? 0 : 1;
                            if (m_merge == 1)
                            {
                                string sql = "update _cell set merged=1,"
                                    + "r1='" + m_r1 + "',"
                                    + "c1 ='" + m_c1 + "',"
                                    + "r2='" +  m_r2 + "',"
                                    + "c2='" + m_c2 + "' where fId = '" + m_inf + "' and r1 = '" + m_r1 + "' and c1 = '" + m_c1 + "' and _cell.merged = 0";
                                this.m_idbAccessor.ExecSql(ref sql);
                            }
                            // A positive style id is written onto the field's row at this sheet
                            // and start position, unless that row already has this style.
                            if (xlId > 0)
                            {
                                string sql = "update _cell set styleId ='" + xlId + "' where fId = '" + m_inf + "' and sh = '" + m_fId + "' and r1 = '" + m_r1 + "' and c1 = '" + m_c1 + "' and (_cell.styleId is null or _cell.styleId <> '" + xlId + "')";
                                this.m_idbAccessor.ExecSql(ref sql);
                            }
                        }
                    }
                }
            }
        }
        // Unlike the other insert methods, this call has no count check, so ExecSql receives the
        // parameter object even when no literal cell was added.
        this.m_idbAccessor.ExecSql(ref m_sql, m_params);
    }

    /// <summary>
    /// Writes values into the _cell rows that BuildCells created. Non-cross tables are located
    /// through each field's start position plus a record offset, and cross tables go through
    /// insertCellValueXml2DB_Cross_Hc. All updates share one parameter set and run once at the end.
    /// </summary>
    internal void UpdateCellValues(XmlElement p_shelll)
    {
        string m_sql = "update _cell set v = ?,txt = ? where fId = ? and sh = ? and r1 = ? and c1 = ? ";
        cESParams m_params = new cESParams();

        IESRecordset rs;
        XmlNodeList ts;
        XmlElement t, r1, r2;
        int fid, sid, r1_1, c1_1, style, m_fId;
        int x_sql = 0;
        string m_r1;
        string m_v, m_txt;
        Dictionary<int, string> m_fIdMap = new Dictionary<int, string>();
        // Only direct "t" children of p_shelll are read. Each t's "i" must match an _t id, and a t
        // with no _t row is skipped.
        ts = p_shelll.SelectNodes("t");
        for (int i = 0; i < ts.Count; i++)
        {
            t = (XmlElement)ts.Item(i);
            fid = int.Parse(t.GetAttribute("i"));
            using (rs = this.m_idbAccessor.ExecQuery("select * from _t where id ='" + fid + "'"))
            {
                if (rs.eof) { continue; }
                sid = rs.get_fieldsInt("sh", 0);
                style = rs.get_fieldsInt("style", 0);
            }
            // Cross tables take their positions from x and y attributes instead of a record
            // offset. Their updates are added to the same parameter set.
            if (style == (int)ReportLayout.esCross)
            {
                insertCellValueXml2DB_Cross_Hc(ref m_params, m_sql, t, sid);
                continue;
            }
            m_fIdMap.Clear();
            // Maps each field id of this table to its start position stored as "r1_c1", for
            // example "5_3", which is split again below.
            using (rs = this.m_idbAccessor.ExecQuery("select * from _f where tId = '" + fid + "'"))
            {
                while (!rs.eof)
                {
                    m_fIdMap.Add(rs.get_fieldsInt("id", 0), rs.get_fieldsInt("r1", 0) + "_" + rs.get_fieldsInt("c1", 0));
                    rs.MoveNext();
                }
            }
            for (int j = 0; j < t.ChildNodes.Count; j++)
            {
                r1 = (XmlElement)t.ChildNodes[j];
                // "n" is the 1-based record number of this r element; it shifts the start position
                // for by-row and by-column layouts.
                x_sql = int.Parse(r1.GetAttribute("n"));

                for (int k = 0; k < r1.ChildNodes.Count; k++)
                {
                    r2 = (XmlElement)r1.ChildNodes[k];
                    FieldType m_type = (FieldType)int.Parse(r2.GetAttribute("bt"));
                    // For picture fields the txt attribute is cleared on the caller's XML element
                    // itself, so the document passed in is changed.
                    if (m_type == FieldType.esPrtTypePic) { r2.SetAttribute("txt", ""); }

                    m_fId = int.Parse(r2.GetAttribute("i"));
                    // Fields that do not belong to this table in _f are ignored.
                    if (!m_fIdMap.ContainsKey(m_fId))
                    {
                        continue;
                    }
                    m_r1 = m_fIdMap[m_fId];
                    r1_1 = int.Parse(m_r1.Split('_')[0]);

                    c1_1 = int.Parse(m_r1.Split('_')[1]);

                    // By-row layout moves down one row per record: a field starting at row 5 with
                    // n=3 writes row 7. By-column moves right the same way, and simple layout
                    // keeps the start. A record beyond the field's range matches no _cell row, so
                    // its update changes nothing.
                    switch ((ReportLayout)style)
                    {
                        case ReportLayout.esByRow:
                            r1_1 = r1_1 + x_sql - 1; break;
                        case ReportLayout.esByCol:
                            c1_1 = c1_1 + x_sql - 1; break;
                        case ReportLayout.esSimple: break;
                    }
                    // Elements without a v attribute bind nothing, leaving the cell as BuildCells
                    // left it.
                    if (r2.HasAttribute("v"))
                    {
                        m_v = r2.GetAttribute("v");
                        m_txt = r2.GetAttribute("txt");
                        this.insertCellValueXml2DBBindParams(m_v, m_txt, m_fId, sid, r1_1, c1_1, ref m_params, m_sql);
                    }
                }
            }
        }
        if (m_params.count > 0)
        {
            this.m_idbAccessor.ExecSql(ref m_sql, m_params);
        }
    }


    /// <summary>
    /// Binds value updates for one cross table. The data field (headerMark 0) is used as the
    /// anchor: header fields with headerMark 2 take the f elements in the anchor row and write them
    /// one row above, and those with headerMark 1 take the anchor column and write one column to
    /// the left.
    /// </summary>
    private void insertCellValueXml2DB_Cross_Hc(ref cESParams p_paramsHc, string p_sql, XmlElement t, int p_sh)
    {
        IESRecordset m_rstT;
        int tId = int.Parse(t.GetAttribute("i"));
        int m_fId, oldX, newX, newY;
        XmlNodeList rs1;
        XmlElement r2;

        // The anchor's r1 and c1 come from the first field with headerMark 0; the r1 value is held
        // in m_fId despite its name.
        using (m_rstT = this.m_idbAccessor.ExecQuery(@"select * from _f where tId = '" + tId + "' and headerMark = 0 "))
        {
            m_fId = m_rstT.get_fieldsInt("r1", 0);
            oldX = m_rstT.get_fieldsInt("c1", 0);
        }

        using (m_rstT = this.m_idbAccessor.ExecQuery(@"select * from _f where tId = '" + tId + "'"))
        {
            while (!m_rstT.eof)
            {
                int m_tDataType = m_rstT.get_fieldsInt("headerMark", 0);
                int fid = m_rstT.get_fieldsInt("id", 0);
                if (m_tDataType == 2)
                {
                    // Example with the anchor at row 5: an f for this field under an r with x=5,
                    // y=7 binds row 4, column 7.
                    rs1 = t.SelectNodes(string.Format("r/f[@i='{0}' and ../@x='{1}']", fid, m_fId));
                    for (int i = 0; i < rs1.Count; i++)
                    {
                        r2 = (XmlElement)rs1.Item(i);
                        newX = int.Parse(((XmlElement)r2.ParentNode).GetAttribute("x"));
                        newY = int.Parse(((XmlElement)r2.ParentNode).GetAttribute("y"));
                        string m_v = r2.GetAttribute("v");
                        string m_txt = r2.GetAttribute("txt");//取出文本属性
                        this.insertCellValueXml2DBBindParams(m_v, m_txt, fid, p_sh, newX - 1, newY, ref p_paramsHc, p_sql);
                    }
                }
                else if (m_tDataType == 1)
                {
                    // Example with the anchor at column 3: an f under an r with x=6, y=3 binds row
                    // 6, column 2.
                    rs1 = t.SelectNodes(string.Format("r/f[@i='{0}' and ../@y='{1}']", fid, oldX));
                    for (int i = 0; i < rs1.Count; i++)
                    {
                        r2 = (XmlElement)rs1.Item(i);
                        newX = int.Parse(((XmlElement)r2.ParentNode).GetAttribute("x"));
                        newY = int.Parse(((XmlElement)r2.ParentNode).GetAttribute("y"));
                        string m_v = r2.GetAttribute("v");
                        string m_txt = r2.GetAttribute("txt");//取出文本属性
                        this.insertCellValueXml2DBBindParams(m_v, m_txt, fid, p_sh, newX, newY - 1, ref p_paramsHc, p_sql);
                    }

                }
                else if (m_tDataType == 0)
                {
                    // Data fields take every matching f element and bind it at its own x and y
                    // without any offset.
                    rs1 = t.SelectNodes(string.Format("r/f[@i='{0}']", fid));
                    for (int i = 0; i < rs1.Count; i++)
                    {
                        r2 = (XmlElement)rs1.Item(i);
                        newX = int.Parse(((XmlElement)r2.ParentNode).GetAttribute("x"));
                        newY = int.Parse(((XmlElement)r2.ParentNode).GetAttribute("y"));
                        string m_v = r2.GetAttribute("v");
                        string m_txt = r2.GetAttribute("txt");//取出文本属性
                        this.insertCellValueXml2DBBindParams(m_v, m_txt, fid, p_sh, newX, newY, ref p_paramsHc, p_sql);
                    }


                }
                m_rstT.MoveNext();
            }
        }
    }

    /// <summary>
    /// Fills the six parameters of UpdateCellValues' statement in the order v, txt, fId, sh, r1,
    /// c1, which is the order of its placeholders.
    /// </summary>
    private void insertCellValueXml2DBBindParams(string p_v, string p_txt, int p_fId, int p_sh, int p_r1, int p_c1, ref cESParams p_param, string p_sql)
    {
        // NULLs are bound for an excluded field, or for field id 0 with an empty value. An empty
        // value for any other field is bound as empty text, unlike AddCellParams, which nulls
        // every empty value.
        if ((p_fId == 0 && string.IsNullOrEmpty(p_v)) || StringListHelper.ContainsItem(p_fId.ToString(), this.excludedIds, ","))
        {
            p_param.SetNull(0, "", ESDataTypes.esdString);
            p_param.SetNull(1, "", ESDataTypes.esdString);
        }
        else
        {
            p_param.SetText(0, "", p_v, false, false, null);
            p_param.SetText(1, "", p_txt, false, false, null);
        }
        p_param.SetInt(2, "", p_fId, false, null);
        p_param.SetInt(3, "", p_sh, false, null);
        p_param.SetInt(4, "", p_r1, false, null);
        p_param.SetInt(5, "", p_c1, false, null);
    }

    /// <summary>
    /// Writes a _prop row for each Prop under RT/Sheet. Certain SettingKeys names add ranges,
    /// header text or extra derived rows (margins and the lists read by DeleteOrphanTables).
    /// </summary>
    internal void InsertProperties(XmlElement p_shelll)
    {
        cESParams m_params = new cESParams();
        XmlNodeList shs = p_shelll.SelectNodes("RT/Sheet/Prop");
        // A layout without any Prop element is rejected with an ArgumentException whose text is
        // resource 22603.
        if (shs.Count == 0) { throw new ArgumentException(ResourceHelper.GetResourceText(22603)); }
        XmlElement sh;
        int sheet1, sheet2, sheet3, m_type;
        string propName, value1, value2, displayValue;
        int r1, r2, c1, c2;
        string[] strs, numStrs;
        string m_sql = "insert into _prop(sh,propType,propName,propValue1,propValue2,displayValue,r1,r2,c1,c2)values(?,?,?,?,?,?,?,?,?,?)";
        for (sheet1 = 0; sheet1 < shs.Count; sheet1++)
        {
            sh = (XmlElement)shs.Item(sheet1);
            // The sheet index comes from the parent Sheet element's "sh" attribute.
            sheet2 = int.Parse(((XmlElement)sh.ParentNode).GetAttribute("sh"));
            propName = sh.GetAttribute("PropName");
            m_type = int.Parse(sh.GetAttribute("PropType"));
            value1 = sh.GetAttribute("PropValue1");
            value2 = sh.GetAttribute("PropValue2");
            displayValue = "";
            r1 = 0; r2 = 0; c1 = 0; c2 = 0;
            m_params.SetInt(0, "", sheet2, false, null);
            m_params.SetInt(1, "", m_type, false, null);
            m_params.SetText(2, "", propName, false, false, null);
            m_params.SetText(3, "", value1, false, false, null);
            m_params.SetText(4, "", value2, false, false, null);
            // For SettingKeys[0] and [1], r1 is required and r2 defaults to it; the columns stay
            // 0.
            if (propName == PrintSettings.SettingKeys[0] || propName == PrintSettings.SettingKeys[1])
            {
                r1 = int.Parse(sh.GetAttribute("r1"));
                if (sh.HasAttribute("r2"))
                {
                    r2 = int.Parse(sh.GetAttribute("r2"));
                }
                else
                {
                    r2 = r1;
                }
            }
            else if (propName == PrintSettings.SettingKeys[9])
            {
                // SettingKeys[9] requires all four bounds.
                r1 = int.Parse(sh.GetAttribute("r1"));
                r2 = int.Parse(sh.GetAttribute("r2"));
                c1 = int.Parse(sh.GetAttribute("c1"));
                c2 = int.Parse(sh.GetAttribute("c2"));
            }
            else if (m_type == 1 && sh.HasAttribute("r1"))
            {
                // For a property of type 1 that has r1, the position is kept and displayValue is
                // built by PrintSettings.FormatHeaderText from value1, read as an integer, and the
                // DisplayValue attribute.
                r1 = int.Parse(sh.GetAttribute("r1"));
                c1 = int.Parse(sh.GetAttribute("c1"));
                displayValue = PrintSettings.FormatHeaderText(int.Parse(value1), sh.GetAttribute("DisplayValue"));
            }
            // Empty display text is stored as NULL rather than as an empty string.
            if (!string.IsNullOrEmpty(displayValue))
            {
                m_params.SetText(5, "", displayValue, false, false, null);
            }
            else
            {

                m_params.SetNull(5, "", ESDataTypes.esdString);
            }
            // Coordinates of 0 or below are stored as NULL, so a property without a range has all
            // four columns NULL.
            if (r1 > 0)
            {
                m_params.SetInt(6, "", r1, false, null);
            }
            else
            {
                m_params.SetNull(6, "", ESDataTypes.esdInt);
            }
            if (r2 > 0)
            {
                m_params.SetInt(7, "", r2, false, null);
            }
            else
            {
                m_params.SetNull(7, "", ESDataTypes.esdInt);
            }
            if (c1 > 0)
            {
                m_params.SetInt(8, "", c1, false, null);
            }
            else
            {
                m_params.SetNull(8, "", ESDataTypes.esdInt);
            }
            if (c2 > 0)
            {
                m_params.SetInt(9, "", c2, false, null);
            }
            else
            {
                m_params.SetNull(9, "", ESDataTypes.esdInt);
            }
            if (propName == PrintSettings.SettingKeys[2])
            {
                // value1 is split on '|' and must have at least four parts. For example
                // "10|20|10|20" sets the slots again with MarginL 10, MarginT 20, MarginR 10 and
                // MarginB 20, with every other column NULL.
                strs = value1.Split('|');
                numStrs = new string[] { "MarginL", "MarginT", "MarginR", "MarginB" };
                for (sheet3 = 0; sheet3 <= 3; sheet3++)
                {
                    propName = numStrs[sheet3];
                    m_params.SetInt(0, "", sheet2, false, null);
                    m_params.SetInt(1, "", m_type, false, null);
                    m_params.SetText(2, "", propName, false, false, null);
                    m_params.SetText(3, "", strs[sheet3], false, false, null);
                    m_params.SetNull(4, "", ESDataTypes.esdString);
                    m_params.SetNull(5, "", ESDataTypes.esdString);
                    m_params.SetNull(6, "", ESDataTypes.esdInt);
                    m_params.SetNull(7, "", ESDataTypes.esdInt);
                    m_params.SetNull(8, "", ESDataTypes.esdInt);
                    m_params.SetNull(9, "", ESDataTypes.esdInt);
                }
            }
            else if (propName == PrintSettings.SettingKeys[18])
            {
                // When SettingKeys[18] is "1", value2 is also stored under the name
                // SettingKeys[19]. DeleteOrphanTables reads this row as the comma-separated list
                // of fields to keep.
                if (value1 == "1")
                {
                    propName = PrintSettings.SettingKeys[19];
                    m_params.SetInt(0, "", sheet2, false, null);
                    m_params.SetInt(1, "", m_type, false, null);
                    m_params.SetText(2, "", propName, false, false, null);
                    m_params.SetText(3, "", value2, false, false, null);
                    m_params.SetNull(4, "", ESDataTypes.esdString);
                    m_params.SetNull(5, "", ESDataTypes.esdString);
                    m_params.SetNull(6, "", ESDataTypes.esdInt);
                    m_params.SetNull(7, "", ESDataTypes.esdInt);
                    m_params.SetNull(8, "", ESDataTypes.esdInt);
                    m_params.SetNull(9, "", ESDataTypes.esdInt);
                }
            }
            else if (propName == PrintSettings.SettingKeys[20])
            {
                // When SettingKeys[20] is "0", value2 is also stored under the name
                // SettingKeys[21].
                if (value1 == 0.ToString())
                {
                    propName = PrintSettings.SettingKeys[21];
                    m_params.SetInt(0, "", sheet2, false, null);
                    m_params.SetInt(1, "", m_type, false, null);
                    m_params.SetText(2, "", propName, false, false, null);
                    m_params.SetText(3, "", value2, false, false, null);
                    m_params.SetNull(4, "", ESDataTypes.esdString);
                    m_params.SetNull(5, "", ESDataTypes.esdString);
                    m_params.SetNull(6, "", ESDataTypes.esdInt);
                    m_params.SetNull(7, "", ESDataTypes.esdInt);
                    m_params.SetNull(8, "", ESDataTypes.esdInt);
                    m_params.SetNull(9, "", ESDataTypes.esdInt);
                }
            }
        }
        if (m_params.count > 0)
        {
            this.m_idbAccessor.ExecSql(ref m_sql, m_params);
        }
    }

    /// <summary>
    /// Writes one watermarking row for each WaterMarking element under RT/Sheet. The sheet comes
    /// from the parent's "sh" attribute, the text, font, angle, color, opacity, position and image
    /// attributes are required, and image width and height default to 0.
    /// </summary>
    internal void InsertWatermarks(XmlElement p_shelll)
    {
        cESParams m_params = new cESParams();
        XmlNodeList nodes = p_shelll.SelectNodes("RT/Sheet/WaterMarking");
        XmlElement node;

        int sheetId = 0,
            type = 0,
            fontSize = 0,
            fontColor = 0,
            angle = 0,
            postion = 0,
            opacity = 0,
            imgWidth = 0,
            imgHeight = 0;
        string word = "",
            fontName = "",
            image = "";

        string sql = "insert into watermarking(sheetId,type,content,fontname,fontsize,angle,fontcolor,opacity,position,image,imgWidth,imgHeight)values(?,?,?,?,?,?,?,?,?,?,?,?)";


        for (int i = 0; i < nodes.Count; i++)
        {
            node = (XmlElement)nodes.Item(i);

            sheetId = int.Parse(node.ParentNode.Attributes.GetNamedItem("sh").InnerText);
            type = int.Parse(node.GetAttribute("type"));
            word = node.GetAttribute("word");
            fontName = node.GetAttribute("fontName");
            fontSize = int.Parse(node.GetAttribute("fontSize"));
            fontColor = int.Parse(node.GetAttribute("fontColor"));
            angle = int.Parse(node.GetAttribute("angle"));
            postion = int.Parse(node.GetAttribute("position"));
            image = node.GetAttribute("image");
            opacity = int.Parse(node.GetAttribute("opacity"));
            postion = int.Parse(node.GetAttribute("position"));

            // Image sizes are optional and become 0 when absent.
            imgWidth = node.HasAttribute("imgWidth") == true ? int.Parse(node.GetAttribute("imgWidth")) : 0;
            imgHeight = node.HasAttribute("imgHeight") == true ? int.Parse(node.GetAttribute("imgHeight")) : 0;


            m_params.SetInt(0, "", sheetId, false, null);
            m_params.SetInt(1, "", type, false, null);
            m_params.SetText(2, "", word, false, false, null);
            m_params.SetText(3, "", fontName, false, false, null);
            m_params.SetInt(4, "", fontSize, false, null);
            m_params.SetInt(5, "", angle, false, null);
            m_params.SetInt(6, "", fontColor, false, null);
            m_params.SetInt(7, "", opacity, false, null);
            m_params.SetInt(8, "", postion, false, null);
            m_params.SetText(9, "", image, false, false, null);
            m_params.SetInt(10, "", imgWidth, false, null);
            m_params.SetInt(11, "", imgHeight, false, null);

        }
        if (m_params.count > 0)
        {
            this.m_idbAccessor.ExecSql(ref sql, m_params);
        }
    }

    /// <summary>
    /// Writes one _Shape row for each direct child of p_shelll. The sheet, anchor cells, geometry
    /// and Zorder attributes are all required; the column names are matched to the mixed-case ones
    /// in the table without regard to case.
    /// </summary>
    internal void InsertShapes(XmlElement p_shelll)
    {
        cESParams m_params = new cESParams();
        int i;
        XmlElement node;

        string m_sql = "insert into _Shape(sheet,topleftcellrow,topleftcellcol,bottomrightcellrow,top,left,width,height,zorder,src)values(?,?,?,?,?,?,?,?,?,?)";
        for (i = 0; i < p_shelll.ChildNodes.Count; i++)
        {

            node = (XmlElement)p_shelll.ChildNodes[i];
            m_params.SetInt(0, "", int.Parse(node.GetAttribute("Sheet")), false, null);
            m_params.SetInt(1, "", int.Parse(node.GetAttribute("TopLeftCellRow")), false, null);
            m_params.SetInt(2, "", int.Parse(node.GetAttribute("TopLeftCellCol")), false, null);
            m_params.SetInt(3, "", int.Parse(node.GetAttribute("BottomRightCellRow")), false, null);
            m_params.SetDouble(4, "", double.Parse(node.GetAttribute("Top")), false, null);
            m_params.SetDouble(5, "", double.Parse(node.GetAttribute("Left")), false, null);
            m_params.SetDouble(6, "", double.Parse(node.GetAttribute("Width")), false, null);
            m_params.SetDouble(7, "", double.Parse(node.GetAttribute("Height")), false, null);
            m_params.SetInt(8, "", int.Parse(node.GetAttribute("Zorder")), false, null);
            // A missing src is stored as an empty string rather than NULL.
            if (node.HasAttribute("src"))
            {
                m_params.SetText(9, "", node.GetAttribute("src"), false, false, null);
            }
            else
            {
                m_params.SetText(9, "", "", false, false, null);
            }
        }
        if (m_params.count > 0)
        {
            this.m_idbAccessor.ExecSql(ref m_sql, m_params);
        }
    }

}
