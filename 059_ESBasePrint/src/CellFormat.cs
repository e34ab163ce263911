/*
 * Plain data holders for printing a grid. LineStyle gives the width, dash style, custom dash
 * pattern and color of one line, and BorderSet groups four of them for a cell's sides. PrintLayout
 * records a row and column range with copy, page and collation settings. CellFormat carries a
 * cell's text, colors, position, size, visibility and text layout. None of these types has logic
 * beyond field access, so callers can fill them in and read them back in any order.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

/// <summary>
/// 绘制线的相关属性
/// </summary>
internal class LineStyle
{
    /// <summary>
    /// 线宽
    /// </summary>
    public float Width;
    /// <summary>
    /// 线形
    /// </summary>
    public DashStyle Dash;
    /// <summary>
    /// 用户自定义线型的样式
    /// </summary>
    public float[] Pattern;
    /// <summary>
    /// 线颜色
    /// </summary>
    public Color Color;
}
/// <summary>
/// 左上右下边框绘制属性
/// </summary>
internal class BorderSet
{
    /// <summary>
    /// Each side gets its own LineStyle instance, so changing one side's width or color leaves the
    /// other three unchanged, and no side is null after construction.
    /// </summary>
    public LineStyle Top = new LineStyle();
    public LineStyle Bottom = new LineStyle();
    public LineStyle Left = new LineStyle();
    public LineStyle Right = new LineStyle();
}
/// <summary>
/// 需要画线的方式的判断
/// </summary>
internal class PrintLayout
{
    public int FirstRow;
    public int LastRow;
    public int FirstColumn;
    public int LastColumn;
    public int Copies;
    public int Pages;
    public bool Collate;
}
/// <summary>
/// 文字内容的对齐和摆放格式规定
/// </summary>
internal class CellFormat
{
    private int index;
    /// <summary>
    /// 字体的颜色（为设定单元格的书写颜色）
    /// </summary>
    private Color foreColor;
    /// <summary>
    /// 背景色
    /// </summary>
    private Color backColor;
    private string text;
    private int x;
    private int y;
    private int width;
    private int height;
    /// <summary>
    /// Being a bool field, visible is false until Visible is set, just as text starts null and both
    /// colors start as Color.Empty.
    /// </summary>
    private bool visible;

    public int Index
    {
        get { return index; }
        set { index = value; }
    }

    public Color ForeColor
    {
        get { return foreColor; }
        set { foreColor = value; }
    }

    public Color BackColor
    {
        get { return backColor; }
        set { backColor = value; }
    }

    public string Text
    {
        get { return text; }
        set { text = value; }
    }

    public int X
    {
        get { return x; }
        set { x = value; }
    }

    public int Y
    {
        get { return y; }
        set { y = value; }
    }

    public int Width
    {
        get { return width; }
        set { width = value; }
    }

    public int Height
    {
        get { return height; }
        set { height = value; }
    }

    public bool Visible
    {
        get { return visible; }
        set { visible = value; }
    }




    /// <summary>
    /// Each cell creates its own StringFormat, so alignment changes made through one cell's Format
    /// do not reach other cells.
    /// </summary>
    public StringFormat Format = new StringFormat();

}
