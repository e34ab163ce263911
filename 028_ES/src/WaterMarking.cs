/*
 * Renders a watermark, either a text string (Type 0) or a bitmap (Type 1), onto a GDI+ Graphics
 * surface, and can also produce a standalone watermark picture file. CreatePic sizes a white
 * canvas, stores that size in Width and Height, then calls Create, which dispatches to the text or
 * image drawer. Both drawers share one pattern: GetPosition turns Position and Angle into the
 * point where the watermark's center goes, then the Graphics origin is moved there and rotated by
 * Angle before drawing. Position 7 instead tiles copies across the whole canvas. Width and Height
 * must hold the canvas size before Create runs, because every position and tile count is computed
 * from them.
 */
using System.Drawing;
using System.Drawing.Imaging;
using System;

public class WaterMarking
{
    //主要字段
    public string Word = "水印";
    public string WordDesc = "";
    public string FontName = "宋体";
    public Color FontColor = Color.Black;
    /// <summary>
    /// Alpha from 0 to 255. Text uses it directly as the brush alpha. Images scale their alpha by
    /// Opacity/256.
    /// </summary>
    public int Opacity = 255;
    /// <summary>
    /// 0 draws text, 1 draws Image; Create and CreatePic throw ArgumentException for any other
    /// value.
    /// </summary>
    public int Type;

    public float FontSize;
    /// <summary>
    /// Rotation in degrees, applied with RotateTransform, so positive values turn clockwise on
    /// screen. The anchor helpers only handle 0 to 359; outside that range their size terms stay
    /// zero.
    /// </summary>
    public int Angle;
    /// <summary>
    /// 0 center, 1 to 3 top left/center/right, 4 to 6 bottom left/center/right, 7 tiles; any other
    /// value is centered.
    /// </summary>
    public int Position;

    /// <summary>
    /// When both ImgWidth and ImgHeight are above zero, they replace the bitmap's own size for the
    /// drawn image and for CreatePic's canvas.
    /// </summary>
    public int ImgWidth;
    public int ImgHeight;

    private Bitmap _image;


    private string _imageFormat;

    private string _imagePath;
    public Bitmap Image
    {
        get { return _image; }
        set { _image = value; }
    }

    public string ImageFormat
    {
        get { return _imageFormat; }
        set { _imageFormat = value; }
    }

    public string ImagePath
    {
        get { return _imagePath; }
        set { _imagePath = value; }
    }
    private int _width;

    /// <summary>
    /// Canvas width used by every anchor and tiling calculation; CreatePic overwrites it unless
    /// useExternalSize is true.
    /// </summary>
    public int Width
    {
        get { return _width; }
        set { _width = value; }
    }
    private int _height;

    public int Height
    {
        get { return _height; }
        set { _height = value; }
    }

    /// <summary>
    /// Drops the alpha byte from the ARGB hex. Red gives ToArgb -65536, hex "ffff0000", so the
    /// result is "#ff0000". Fully transparent black gives 0, padded to "00000000", so the result is
    /// "#000000".
    /// </summary>
    public string FontColor16()
    {
        return "#" + Convert.ToString(FontColor.ToArgb(), 16).PadLeft(8, '0').Substring(2, 6);
    }

    /// <summary>
    /// Maps 0 to 255 onto 0.0 to 1.0; for example 128 gives about 0.502.
    /// </summary>
    public double TransOpacity()
    {
        return Opacity / 255.0;
    }

    /// <summary>
    /// Adds translations and a rotation to g's existing transform and leaves them in place, so a
    /// second call on the same Graphics builds on the first.
    /// </summary>
    public void Create(Graphics g)
    {
        if (Type == 0)
        {
            DrawTextWatermark(g);
        }
        else if (Type == 1)
        {
            DrawImageWatermark(g);
        }
        else
        {
            throw new ArgumentException("watermarking type not defined");
        }
    }

    /// <summary>
    /// 根据水印信息生成水印图片
    /// </summary>
    /// <param name="picPath">输出图像路径</param>
    /// <param name="useExternalSize">使用外部设定好的图像宽高，由于拼图需要实现多图片对齐，只能统一宽高</param>
    public void CreatePic(ref string picPath, bool useExternalSize = false)
    {
        try
        {
            Graphics imggfx;
            int MaxWidth = 0;
            int MaxHeight = 0;

            // Canvas size is the content extent plus the rise a width-long edge gets when rotated,
            // enlarged by 1.5. For text 100×20 at Angle 30: rise 50, height ceil(70×1.5)=105,
            // width ceil(100×1.5)=150.
            if (Type == 0)
            {
                //主意对于文字类型是根据水印文字和大小的来确定图片大小
                Bitmap measureBitmap = new Bitmap(9999, 9999);
                // The large scratch bitmap exists only so MeasureString has a Graphics to measure
                // with; it is disposed before the real canvas is made.
                imggfx = Graphics.FromImage(measureBitmap);
                Font font = new Font(FontName, FontSize == 0 ? 12 : FontSize, FontStyle.Bold);
                SizeF size = imggfx.MeasureString(Word, font);
                imggfx.Dispose();
                measureBitmap.Dispose();
                MaxWidth = (int)size.Width;
                double high = MaxWidth * Math.Sin(Angle * Math.PI / 180);
                high = Math.Abs(high);
                MaxHeight = int.Parse(Math.Ceiling((high + size.Height) * 1.5).ToString());
                MaxWidth = int.Parse(Math.Ceiling((MaxWidth * 1.5)).ToString());
            }
            else if (Type == 1)
            {
                if (Image != null)
                {
                    MaxWidth = Image.Width;
                    MaxHeight = Image.Height;
                }
                // The ImgWidth/ImgHeight pair wins over Image's size only when both are positive.
                // With neither an Image nor that pair, both stay 0.
                if (ImgWidth > 0 && ImgHeight > 0)
                {
                    MaxWidth = ImgWidth;
                    MaxHeight = ImgHeight;
                }
                double high = MaxWidth * Math.Sin(Angle * Math.PI / 180);
                high = Math.Abs(high);
                MaxHeight = int.Parse(Math.Ceiling((high + MaxHeight) * 1.5).ToString());
                MaxWidth = int.Parse(Math.Ceiling((MaxWidth * 1.5)).ToString());
            }
            else
            {
                throw new ArgumentException("watermarking type not defined");
            }
            // With useExternalSize the caller must already have set Width and Height, which the
            // next line uses either way.
            if (!useExternalSize)
            {
                Width = MaxWidth;
                Height = MaxHeight;
            }
            // The white fill is the background that the JPEG or PNG file keeps.
            Bitmap bitmap = new Bitmap(Width, Height);
            imggfx = Graphics.FromImage(bitmap);
            imggfx.Clear(Color.White);


            Create(imggfx);
            // Only the exact string ".png" selects PNG; any other value, null included, saves as
            // JPEG.
            bitmap.Save(picPath, ImageFormat == ".png" ? System.Drawing.Imaging.ImageFormat.Png : System.Drawing.Imaging.ImageFormat.Jpeg);
            imggfx.Dispose();
            bitmap.Dispose();
        }
        catch (Exception ex)
        {
            throw ex;
        }

    }

    /// <summary>
    /// Text is drawn Bold; a FontSize of 0 falls back to 12.
    /// </summary>
    private void DrawTextWatermark(Graphics g)
    {
        if (string.IsNullOrEmpty(Word))
        {
            throw new ArgumentException("水印文字不能为空");
        }
        if (Width <= 0)
        {
            throw new ArgumentException("水印宽度应大于零");
        }
        if (Height <= 0)
        {
            throw new ArgumentException("水印高度应大于零");
        }

        if (string.IsNullOrEmpty(FontName))
        {
            throw new ArgumentException("水印字体不能为空");
        }
        Font font = new Font(FontName, FontSize == 0 ? 12 : FontSize, FontStyle.Bold);


        // Color.FromArgb throws if Opacity is outside 0 to 255.
        Color color = Color.FromArgb(Opacity, FontColor);
        SolidBrush brush = new SolidBrush(color);

        SizeF size = g.MeasureString(Word, font);

        float x = 0;
        float y = 0;

        // The returned point is where the text's center will sit; it relies on the centered
        // StringFormat below.
        PointF posPoint = GetPosition(size);

        x = posPoint.X;
        y = posPoint.Y;

        // Centering on both axes makes the point given to DrawString the middle of the text, which
        // the anchor math assumes.
        StringFormat style = new StringFormat();
        style.Alignment = StringAlignment.Center;
        style.LineAlignment = StringAlignment.Center;

        // Tiling: origin moved to the canvas center and rotated, then a grid as wide as the
        // diagonal z is drawn from -z/2, so the rotated grid still covers every corner.
        if (Position == 7)
        {
            float tW = Width;
            float tH = Height;
            // Canvas 300×400 gives z=500. Text 100×20 has a column step of 150, so 4 columns, and
            // a row step of 60, so 9 rows.
            float z = (float)Math.Sqrt(tW * tW + tH * tH);
            int w = (int)(Math.Ceiling(z / (size.Width + size.Width / 2)));
            int h = (int)(Math.Ceiling(z / (size.Height * 3)));

            g.TranslateTransform((float)(tW / 2), (float)(tH / 2));
            g.RotateTransform((float)Angle);
            for (int i = 0; i < h; i++)
            {
                for (int j = 0; j < w; j++)
                {
                    x = (size.Width + size.Width / 2) * j;
                    y = (size.Height * 3) * i;
                    g.DrawString(Word, font, brush, new PointF(x - z / 2, y - z / 2), style);
                }
            }
            return;
        }

        // 必须先平移图形位置，然后在旋转  
        g.TranslateTransform(x, y);

        //图像旋转矩阵
        //| cosα -sinα |
        //|sinα cos α|
        g.RotateTransform(Angle);
        // After translate and rotate, (0,0) is the anchor point, so the text rotates about its own
        // center.
        g.DrawString(Word, font, brush, new PointF(0, 0), style);
    }

    /// <summary>
    /// Pixels of pure opaque green in Image become fully transparent. The remaining alpha is
    /// multiplied by Opacity/256, so Opacity 128 halves it.
    /// </summary>
    private void DrawImageWatermark(Graphics g)
    {
        if (Image == null)
        {
            throw new ArgumentException("水印图片不能为空");
        }

        ImageAttributes imageAttributes = new ImageAttributes();
        ColorMap colorMap = new ColorMap();

        colorMap.OldColor = Color.FromArgb(255, 0, 255, 0);

        //透明区域  
        colorMap.NewColor = Color.FromArgb(0, 0, 0, 0);


        ColorMap[] remapTable = { colorMap };
        imageAttributes.SetRemapTable(remapTable, ColorAdjustType.Bitmap);

        // Identity matrix apart from the alpha scale in the fourth row.
        float[][] colorMatrixElements ={     
                new float[] {1.0f,  0.0f,  0.0f,  0.0f, 0.0f},         
                new float[] {0.0f,  1.0f,  0.0f,  0.0f, 0.0f},    
                new float[] {0.0f,  0.0f,  1.0f,  0.0f, 0.0f},       
                new float[] {0.0f,  0.0f,  0.0f,  (float)(Opacity / 256.0), 0.0f},//可以通过改这个的值来实现调整透明度
                new float[] {0.0f,  0.0f,  0.0f,  0.0f, 1.0f}    };

        var colorMatrix = new ColorMatrix(colorMatrixElements);
        imageAttributes.SetColorMatrix(colorMatrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);

        float imgwidth = Image.Width;
        float imgheigh = Image.Height;
        if (ImgWidth > 0 && ImgHeight > 0)
        {
            imgwidth = ImgWidth;
            imgheigh = ImgHeight;
        }
        SizeF size = new SizeF(imgwidth, imgheigh);

        float x = 0;
        float y = 0;

        PointF posPoint = GetPosition(size);
        x = posPoint.X;
        y = posPoint.Y;

        // Same tiling scheme as for text, but the column step is 1.5 image widths and the row step
        // is 2 image heights.
        if (Position == 7)
        {
            float tW = Width;
            float tH = Height;
            float z = (float)Math.Sqrt(tW * tW + tH * tH);
            int w = (int)(Math.Ceiling(z / (imgwidth + imgwidth / 2)));
            int h = (int)(Math.Ceiling(z / (imgheigh * 2)));

            g.TranslateTransform((float)(tW / 2), (float)(tH / 2));
            g.RotateTransform((float)Angle);
            for (int i = 0; i < h; i++)
            {
                for (int j = 0; j < w; j++)
                {
                    x = (imgwidth + imgwidth / 2) * j;
                    y = (imgheigh * 2) * i;
                    // The whole source bitmap is scaled into an imgwidth×imgheigh cell, whose
                    // top-left sits at the grid point.
                    g.DrawImage(Image, new Rectangle((int)(x - z / 2), (int)(y - z / 2), (int)imgwidth, (int)imgheigh), 0, 0, Image.Width, Image.Height, GraphicsUnit.Pixel, imageAttributes);
                }
            }
            return;
        }

        g.TranslateTransform(x, y);
        g.RotateTransform(Angle);
        // Moves back by half the drawn size so the image's center, not its corner, lands on the
        // anchor and is the pivot of the rotation.
        g.TranslateTransform(-imgwidth / 2, -imgheigh / 2);
        g.DrawImage(Image, new Rectangle(0, 0, (int)imgwidth, (int)imgheigh), 0, 0, Image.Width, Image.Height, GraphicsUnit.Pixel, imageAttributes);
    }

    #region 坐标计算
    /// <summary>
    /// Returns the center point for the watermark, given its unrotated size.
    /// </summary>
    private PointF GetPosition(SizeF size)
    {
        PointF posPoint = new PointF();
        if (Position == 1)
        {
            posPoint = GetTopLeftPoint(size);
        }
        else if (Position == 2)
        {
            posPoint = GetTopCenterPoint(size);
        }
        else if (Position == 3)
        {
            posPoint = GetTopRightPoint(size);
        }
        else if (Position == 0)
        {
            posPoint = GetCenterPoint(size);
        }
        else if (Position == 4)
        {
            posPoint = GetBottomLeftPoint(size);
        }
        else if (Position == 5)
        {
            posPoint = GetBottomCenterPoint(size);
        }
        else if (Position == 6)
        {
            posPoint = GetBottomRightPoint(size);
        }

        else
        {
            posPoint = GetCenterPoint(size);
        }
        return posPoint;
    }

    /// <summary>
    /// Ignores size: the canvas center.
    /// </summary>
    private PointF GetCenterPoint(SizeF size)
    {
        return new PointF
        {
            X = Width / 2f,
            Y = Height / 2f
        };
    }

    /// <summary>
    /// Folds Angle into 0 to 89 and swaps c and d in odd quadrants, then returns the half extents
    /// of the rotated box, so the box touches the top-left corner. For 100×20 at 0 this gives
    /// (50,10); at 90 it gives (10,50).
    /// </summary>
    private PointF GetTopLeftPoint(SizeF size)
    {
        float c = 0;
        float d = 0;
        float angle = 0;
        PointF posPoint = new PointF();
        if (Angle >= 0 && Angle < 90)
        {
            c = size.Height;
            d = size.Width;
            angle = Angle;
        }
        else if (Angle >= 90 && Angle < 180)
        {
            c = size.Width;
            d = size.Height;
            angle = Angle - 90;
        }
        else if (Angle >= 180 && Angle < 270)
        {
            c = size.Height;
            d = size.Width;
            angle = Angle - 180;
        }
        else if (Angle >= 270 && Angle < 360)
        {
            c = size.Width;
            d = size.Height;
            angle = Angle - 270;
        }
        // Degrees to radians; the folded angle stays below 90, so the cosine never reaches zero in
        // the helpers that divide by it.
        angle = (float)(angle / 180d * Math.PI);
        posPoint.X = (float)(Math.Abs(Math.Sin(angle) * (c / 2) + Math.Cos(angle) * (d / 2)));
        posPoint.Y = (float)(Math.Abs(Math.Cos(angle) * (c / 2) + Math.Sin(angle) * (d / 2)));

        return posPoint;
    }

    /// <summary>
    /// Centered horizontally; Y is the rotated box's half height.
    /// </summary>
    private PointF GetTopCenterPoint(SizeF size)
    {
        float c = 0;
        float d = 0;
        float angle = 0;
        PointF posPoint = new PointF();
        posPoint.X = Width / 2f;
        if (Angle >= 0 && Angle < 90)
        {
            c = size.Width;
            d = size.Height;
            angle = Angle;
        }
        else if (Angle >= 90 && Angle < 180)
        {
            c = size.Height;
            d = size.Width;
            angle = Angle - 90;
        }
        else if (Angle >= 180 && Angle < 270)
        {
            c = size.Width;
            d = size.Height;
            angle = Angle - 180;
        }
        else if (Angle >= 270 && Angle < 360)
        {
            c = size.Height;
            d = size.Width;
            angle = Angle - 270;
        }
        angle = (float)(angle / 180d * Math.PI);
        posPoint.X = Width / 2f;
        // For 100×20 at 30 degrees: (50−10×tan30)×sin30 ≈ 22.11, plus 10/cos30 ≈ 11.55, gives Y ≈
        // 33.66. That equals 50·sin30 + 10·cos30.
        posPoint.Y = (float)(Math.Abs(Math.Sin(angle) * (c / 2 - d / 2 * Math.Tan(angle)) + d / 2 / Math.Cos(angle)));

        return posPoint;
    }

    /// <summary>
    /// For 100×20 at 0 on a 300-wide canvas this gives (250,10): half extents measured in from the
    /// right edge and down from the top.
    /// </summary>
    private PointF GetTopRightPoint(SizeF size)
    {
        float c = 0;
        float d = 0;
        float angle = 0;
        PointF posPoint = new PointF();
        if (Angle >= 0 && Angle < 90)
        {
            c = size.Width;
            d = size.Height;
            angle = Angle;
        }
        else if (Angle >= 90 && Angle < 180)
        {
            c = size.Height;
            d = size.Width;
            angle = Angle - 90;
        }
        else if (Angle >= 180 && Angle < 270)
        {
            c = size.Width;
            d = size.Height;
            angle = Angle - 180;
        }
        else if (Angle >= 270 && Angle < 360)
        {
            c = size.Height;
            d = size.Width;
            angle = Angle - 270;
        }
        angle = (float)(angle / 180f * Math.PI);
        posPoint.X = (float)(Width - (c / 2) * Math.Abs(Math.Cos(angle)) - (d / 2) * Math.Abs(Math.Sin(angle)));
        posPoint.Y = (float)((c / 2) * Math.Abs(Math.Sin(angle)) + (d / 2) * Math.Abs(Math.Cos(angle)));
        return posPoint;
    }

    /// <summary>
    /// X is the rotated half width from the left edge; Y is the rotated half height up from Height.
    /// For 100×20 at 0 with Height 200 this gives (50,190).
    /// </summary>
    private PointF GetBottomLeftPoint(SizeF size)
    {
        float c = 0;
        float d = 0;
        float angle = 0;
        PointF posPoint = new PointF();
        if (Angle >= 0 && Angle < 90)
        {
            c = size.Width;
            d = size.Height;
            angle = Angle;
        }
        else if (Angle >= 90 && Angle < 180)
        {
            c = size.Height;
            d = size.Width;
            angle = Angle - 90;
        }
        else if (Angle >= 180 && Angle < 270)
        {
            c = size.Width;
            d = size.Height;
            angle = Angle - 180;
        }
        else if (Angle >= 270 && Angle < 360)
        {
            c = size.Height;
            d = size.Width;
            angle = Angle - 270;
        }
        angle = (float)(angle / 180f * Math.PI);
        posPoint.X = (float)((c / 2) * Math.Cos(angle) + (d / 2) * Math.Sin(angle));
        posPoint.Y = (float)(Height - (c / 2) * Math.Sin(angle) - (d / 2) * Math.Cos(angle));
        return posPoint;
    }

    /// <summary>
    /// X is the canvas center. Y subtracts d/cos plus a sine term from Height, so at 0 degrees a
    /// 20-high text on a 200-high canvas gets Y = 180.
    /// </summary>
    private PointF GetBottomCenterPoint(SizeF size)
    {
        float c = 0;
        float d = 0;
        float angle = 0;
        PointF posPoint = new PointF();
        if (Angle >= 0 && Angle < 90)
        {
            c = size.Width;
            d = size.Height;
            angle = Angle;
        }
        else if (Angle >= 90 && Angle < 180)
        {
            c = size.Height;
            d = size.Width;
            angle = Angle - 90;
        }
        else if (Angle >= 180 && Angle < 270)
        {
            c = size.Width;
            d = size.Height;
            angle = Angle - 180;
        }
        else if (Angle >= 270 && Angle < 360)
        {
            c = size.Height;
            d = size.Width;
            angle = Angle - 270;
        }
        angle = (float)(angle / 180d * Math.PI);
        posPoint.X = (float)(Width / 2);
        posPoint.Y = (float)(Height - d / Math.Cos(angle) - (c / 2 - d * Math.Tan(angle)) * Math.Sin(angle));
        return posPoint;
    }

    /// <summary>
    /// Unlike the top-right case, the first quadrant takes c from height and d from width, which
    /// matches the sin/cos order in the formulas below.
    /// </summary>
    private PointF GetBottomRightPoint(SizeF size)
    {
        float c = 0;
        float d = 0;
        float angle = 0;

        PointF posPoint = new PointF();


        if (Angle >= 0 && Angle < 90)
        {
            c = size.Height;
            d = size.Width;
            angle = Angle;
        }
        else if (Angle >= 90 && Angle < 180)
        {
            c = size.Width;
            d = size.Height;
            angle = Angle - 90;
        }
        else if (Angle >= 180 && Angle < 270)
        {
            c = size.Height;
            d = size.Width;
            angle = Angle - 180;
        }
        else if (Angle >= 270 && Angle < 360)
        {
            c = size.Width;
            d = size.Height;
            angle = Angle - 270;
        }
        angle = (float)(angle / 180f * Math.PI);

        // For 100×20 at 0 this gives (Width−50, Height−10), the box touching the bottom-right
        // corner.
        posPoint.X = (float)(Width - (c / 2) * Math.Sin(angle) - (d / 2) * Math.Cos(angle));
        posPoint.Y = (float)(Height - (c / 2) * Math.Cos(angle) - (d / 2) * Math.Sin(angle));
        return posPoint;
    }
    #endregion
}
