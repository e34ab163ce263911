/*
 * Holds the geometry, text, font, colours, alignment and border styles of one table cell, and
 * paints it onto a GDI+ Graphics. DrawCell fills the background and lays out the text using indent
 * padding, rotation, vertical text or shrink-to-fit. It then calls PrintBorder, which goes through
 * PrintLine and GetBorderPen for each edge that has a colour. bounds, text and angle are changed
 * during drawing and restored at the end. Changes made to format stay on the StringFormat and
 * affect later calls.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;

/// <summary>
/// 表格单元格
/// </summary>
internal class TableCell
{
    internal TableCell()
    {
        // Shared pen that GetBorderPen hands out for the common thin solid black border, so that
        // case creates no new Pen.
        mPen = new Pen(Color.FromName("black"), 1); //设定画笔大小
        mPen.DashStyle = DashStyle.Solid;
    }
    /// <summary>
    /// 单元格边框
    /// </summary>
    internal RectangleF bounds = new RectangleF();
    /// <summary>
    /// 单元格字体
    /// </summary>
    internal Font font;
    /// <summary>
    /// 单元格字符串
    /// </summary>
    internal string text = "";
    /// <summary>
    /// 字体角度
    /// </summary>
    internal int angle;
    /// <summary>
    /// 背景色
    /// </summary>
    internal Color backColor;
    /// <summary>
    /// 文字颜色
    /// </summary>
    internal Color foreColor;
    /// <summary>
    /// 是否自动换行
    /// </summary>
    internal bool wordWrap;
    /// <summary>
    /// 是否隐藏
    /// </summary>
    internal bool Hidden
    {
        get { return _mHidden; }
        set { _mHidden = value; }
    }
    /// <summary>
    /// 单元格格式，对齐方式
    /// </summary>
    internal StringFormat format = new StringFormat();
    /// <summary>
    /// 是否隐藏
    /// </summary>
    private bool _mHidden = false;
    /// <summary>
    /// 文字模式上下左右留的空白
    /// </summary>
    internal float leftMargin;
    /// <summary>
    /// 文字模式上下左右留的空白
    /// </summary>
    internal float topMargin;
    /// <summary>
    /// 文字模式上下左右留的空白
    /// </summary>
    internal float rightMargin;
    /// <summary>
    /// 单元格四个方向的边线
    /// </summary>
    internal BorderSet borders = new BorderSet();
    /// <summary>
    /// 标尺工具
    /// </summary>
    private Pen mPen;
    /// <summary>
    /// 字符偏移量
    /// </summary>
    internal int indent;
    /// <summary>
    /// 文字超出宽度时缩小字体
    /// </summary>
    internal bool shrinkToFit;
    /// <summary>
    /// 是否不绘制文字
    /// </summary>
    internal bool suppressText;

    /// <summary>
    /// 绘制单元格
    /// </summary>
    internal void DrawCell(Graphics g, float cw = -1, float dw = -1)
    {
        // A hidden cell draws nothing at all: no background, no text and no borders.
        if (Hidden)
            return;

        // These three fields are changed below (merge shift, indent padding, angle codes) and
        // restored after the borders, so every call starts from the same values.
        RectangleF savedBounds = bounds;
        string savedText = text;
        int savedAngle = angle;
        float left, right;
        //如果他是合并偏移的话
        if (cw != -1 && dw != -1)
        {
            // When a merge offset is given, the cell shifts right by half of (cw - dw) and keeps
            // its width. The original bounds are restored after drawing.
            left = bounds.Left + (cw - dw) / 2;
            // Example: Left 10, Right 60, cw 40 and dw 20 shift both edges by 10, giving Left 20
            // and width 50.
            right = bounds.Right + (cw - dw) / 2;
            bounds.Location = new PointF(left, bounds.Top);
            bounds.Width = right - left;

        }
        SolidBrush brush;
        // Color.Empty means no fill; any other colour, even White, is painted.
        if (backColor != Color.Empty)
        {
            brush = new SolidBrush(backColor);
            g.FillRectangle(brush, bounds);
        }

        bool IsVFV = false;
        bool IsV = false;
        // Empty text or suppressText skips every text step, including the angle mapping, but the
        // borders are still drawn.
        if (!string.IsNullOrEmpty(text) && !suppressText)
        {
            //重置角度
            GetAngle(ref IsVFV, ref IsV);

            //矩形
            RectangleF tmpFrame = bounds;
            SolidBrush tmpSolidBrush = new SolidBrush(foreColor);
            // Center alignment gets no padding, so indent has no effect there.
            if (indent != 0)   //偏移量
            {
                if (format.Alignment == StringAlignment.Near)  //左对齐加字符串
                {
                    // Indent pads the text with NUL characters on the aligned side, to push the
                    // text inward. The text field is restored after drawing.
                    text = new string('\x00', Math.Abs(indent)) + text;
                }
                else if (format.Alignment == StringAlignment.Far)
                {
                    text += new string('\x00', Math.Abs(indent));
                }
            }

            // Centring is written into format itself and is still there on the next call.
            if (IsVFV)
            {
                format.Alignment = StringAlignment.Center;
                format.LineAlignment = StringAlignment.Center;
            }

            // Vertical text ignores angle and is laid out in the whole frame with
            // DirectionVertical.
            if (IsV)
            {//如果需要进行垂直居中显示
                format.FormatFlags = StringFormatFlags.DirectionVertical; //设置为垂直方向

                g.DrawString(text, font, tmpSolidBrush, tmpFrame, format);
            }
            else
            {
                if (angle != 0)  //按角度逆时针旋转
                {
                    //设置原点为矩形中心
                    g.TranslateTransform(tmpFrame.Left + tmpFrame.Width / 2, tmpFrame.Top + tmpFrame.Height / 2);
                    // GDI+ turns positive degrees clockwise, so negating angle rotates the text
                    // counterclockwise about the cell centre. Drawn at a point, the text gets no
                    // wrapping and no shrinkToFit.
                    g.RotateTransform(-angle);
                    g.DrawString(text, font, tmpSolidBrush, new Point(0, 0), format);
                    // ResetTransform returns g to identity, not to any transform the caller had
                    // set before this call.
                    g.ResetTransform();
                }
                else
                {
                    // With wordWrap true the flags are left untouched, so a NoWrap or
                    // DirectionVertical set by an earlier call remains.
                    if (!wordWrap)
                    {
                        format.FormatFlags = StringFormatFlags.NoWrap;
                        format.Trimming = StringTrimming.None;
                    }

                    Font genfont = font;
                    //保证字体大小
                    if (shrinkToFit)
                    {
                        //保证字体大小
                        float pixsize = genfont.Size;
                        SizeF stringSize = g.MeasureString(text, genfont);
                        // Shrinks by 0.25 point per step until the measured width fits
                        // bounds.Width: a 10pt text measuring 120 in a 100-wide cell tries 9.75,
                        // then 9.5, and so on. At 1 point or below the loop stops and draws at
                        // that size even if the text still overflows.
                        while (stringSize.Width > bounds.Width)
                        {
                            pixsize -= 0.25f;
                            if (pixsize <= 1)
                            {

                                genfont = new Font(font.FontFamily, pixsize, font.Style);
                                break;
                            }
                            else
                            {
                                genfont = new Font(font.FontFamily, pixsize, font.Style);
                                stringSize = g.MeasureString(text, genfont);
                            }
                        }
                    }
                    g.DrawString(text, genfont, tmpSolidBrush, tmpFrame, format);
                }
            }
        }


        PrintBorder(g);
        bounds = savedBounds;
        text = savedText;
        angle = savedAngle;
    }
    /// <summary>
    /// 绘制单元格四周边线
    /// </summary>
    /// <param name="g"></param>
    private void PrintBorder(Graphics g)
    {
        // Each BorderSet entry draws a fixed segment of bounds: Top the left edge, Right the
        // bottom edge, Bottom the right edge and Left the top edge. An entry whose Color is Empty
        // is skipped.
        PointF pFrom, pTo;
        LineStyle ldElement;
        if (borders.Top.Color != Color.Empty)
        {
            pFrom = new PointF(bounds.Left, bounds.Top);
            pTo = new PointF(bounds.Left, bounds.Bottom);
            ldElement = borders.Top;
            PrintLine(g, pFrom, pTo, ldElement);
        }
        if (borders.Right.Color != Color.Empty)
        {
            pFrom = new PointF(bounds.Left, bounds.Bottom);
            pTo = new PointF(bounds.Right, bounds.Bottom);
            ldElement = borders.Right;
            PrintLine(g, pFrom, pTo, ldElement);
        }
        if (borders.Bottom.Color != Color.Empty)
        {
            pFrom = new PointF(bounds.Right, bounds.Top);
            pTo = new PointF(bounds.Right, bounds.Bottom);
            ldElement = borders.Bottom;
            PrintLine(g, pFrom, pTo, ldElement);
        }
        if (borders.Left.Color != Color.Empty)
        {
            pFrom = new PointF(bounds.Left, bounds.Top);
            pTo = new PointF(bounds.Right, bounds.Top);
            ldElement = borders.Left;
            PrintLine(g, pFrom, pTo, ldElement);
        }
    }

    /// <summary>
    /// 绘制单边
    /// </summary>
    /// <param name="g"></param>
    /// <param name="pFrom"></param>
    /// <param name="pTo"></param>
    /// <param name="ldElement"></param>
    private void PrintLine(Graphics g, PointF pFrom, PointF pTo, LineStyle ldElement)
    {
        Pen Ppen = new Pen(Color.Black);
        bool BLimit = false;
        // GetBorderPen replaces the black pen created above with either the shared mPen or a new
        // pen styled from ldElement.
        GetBorderPen(ldElement, ref Ppen, ref BLimit);
        g.DrawLine(Ppen, pFrom, pTo);
    }
    /// <summary>
    /// 线片样式改变
    /// </summary>
    /// <param name="ldElement"></param>
    /// <param name="Ppen"></param>
    /// <param name="BLimit"></param>
    internal void GetBorderPen(LineStyle ldElement, ref Pen Ppen, ref bool BLimit)
    {
        // Only an exact match of black, solid and width 1 gets the shared mPen and BLimit true.
        // Any other style gets a new Pen, and a Pattern, when present, becomes its compound array
        // with round joins.
        if (ldElement.Color == Color.Black && ldElement.Dash == DashStyle.Solid && ldElement.Width == 1)
        {
            Ppen = mPen;
            BLimit = true;
        }
        else
        {
            Ppen = new Pen(ldElement.Color, ldElement.Width);
            Ppen.DashStyle = ldElement.Dash;
            if (ldElement.Pattern != null)
            {
                Ppen.CompoundArray = ldElement.Pattern;
                Ppen.LineJoin = LineJoin.Round;
            }
            BLimit = false;
        }
    }
    /// <summary>
    /// 获得与绘制字体矩形与角度相连的角度
    /// </summary>
    /// <param name="IsVFV">重置角度与矩形的关系</param>
    /// <param name="IsV">副角度</param>
    /// <returns></returns>
    private bool GetAngle(ref bool IsVFV, ref bool IsV)
    {
        //竖排文字
        if (angle == -4166)
        {
            // The three special codes are replaced by real angles. -4166 turns on vertical text
            // and centring with angle 90, -4170 becomes 90 and -4171 becomes -90. DrawCell
            // restores angle afterwards.
            IsV = true;
            IsVFV = true;
            angle = 90;
        }
        //如果是顺时针旋转90度
        else if (angle == -4170)
        {
            angle = 90;
        }
        //如果是顺时针旋转270度
        else if (angle == -4171)
        {
            angle = -90;
        }

        //只要角度不是0 就是小于大于90 度，
        if (angle >= 180 || (angle < 0 && angle > -180))
        {
            // Centring is forced for angles of 180 or more and for negatives above -180. So -4171
            // (now -90) is centred, while a plain 90 or 45 keeps the cell's own alignment.
            IsVFV = true;
        }
        return true;
    }
}
