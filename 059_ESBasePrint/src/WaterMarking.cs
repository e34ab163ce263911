/*
 * Renders a text or image watermark, chosen by Type, onto a Graphics, and can save it as a
 * standalone PNG or JPEG file. Create dispatches to WordWaterMark or PicWatherMark. Both measure
 * the content and ask GetRotatePoint for an anchor computed from Position, Angle and the canvas
 * Width and Height. They then translate and rotate the Graphics about that anchor, or for Position
 * 7 tile copies across the canvas. Width and Height must describe the target canvas before Create
 * runs; CreatePic sets them from the measured content unless useExternalSize is true. The
 * transforms stay on the Graphics after drawing.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;

public class WaterMarking
{
    private Bitmap _mImage;

	/// <summary>
	/// 类型 0 是文字水印 1 是图片水印
	/// </summary>
	public int Type;

	/// <summary>
	/// 1.文字类型
	/// </summary>
	/// <summary>
	/// 水印文字
	/// </summary>
	public string Word = "水印";

	/// <summary>
	/// 水印文字说明
	/// </summary>
	public string WordDesc = "";

	/// <summary>
	/// 水印字体名称
	/// </summary>
	public string FontName = "宋体";

	/// <summary>
	/// Font对象的大小
	/// </summary>
	public float FontSize;

	/// <summary>
	/// 水印字体颜色
	/// </summary>
	public Color FontColor = Color.Black;

	/// <summary>
	/// 2.图片类型
	/// </summary>
	public int ImgWidth;
	/// <summary>
	/// ImgWidth and ImgHeight replace the image's own size only when both are above zero, in
	/// CreatePic and PicWatherMark alike.
	/// </summary>
	public int ImgHeight;
	/// <summary>
	/// Only the exact string ".png" selects PNG in CreatePic; any other value, including null,
	/// saves as JPEG.
	/// </summary>
	public string ImageFormat { get; set; }
	public string ImagePath { get; set; }
    /// <summary>
    /// 水印文件
    /// </summary> 
    public Bitmap Image{get{return _mImage;} set{_mImage=value;}}

    /// <summary>
    /// Canvas width used by every position helper and by tiling; WordWaterMark rejects zero or
    /// less, and so does the Height below.
    /// </summary>
    private int _mWidth;
    /// <summary>
    /// 水印宽度
    /// </summary>
    public int Width
    {
        get { return _mWidth; }
        set { _mWidth = value; }
    }
    //高度
    private int _mHeight;
    public int Height
    {
        get { return _mHeight; }
        set { _mHeight = value; }
    }
    /// <summary>
    /// 水印角度
    /// </summary>
    public int Angle;

    /// <summary>
    /// 水印位置
    /// </summary>
    public int Position;

    /// <summary>
    /// 水印不透明度
    /// </summary>
    public int Opacity = 255;

    /// <summary>
    /// 颜色
    /// </summary>
    /// <returns></returns>
    public string FontColor16()
    {
        // Formats the colour as #RRGGBB: the ARGB value in lowercase hex, left-padded to eight
        // digits, with the two alpha digits dropped. Color.Red (FFFF0000) gives "#ff0000", and an
        // alpha-zero 0x00123456 gives "#123456".
        return "#" + Convert.ToString(FontColor.ToArgb(), 16).PadLeft(8, '0').Substring(2, 6);
    }
    /// <summary>
    /// 透明度
    /// </summary>
    /// <returns></returns>
    public double TransOpacity()
    {
        // Maps Opacity 0–255 onto 0–1, so 255 gives 1.0 and 51 gives 0.2.
        return Opacity / 255d;
    }
   
    /// <summary>
    /// 创建watermark
    /// </summary>
    /// <param name="g"></param>
    public void Create(Graphics g)
    {
        // Type 0 draws text and 1 draws the image; any other value throws before anything is
        // drawn.
        if (Type == 0)
        {
            //文字类型
            WordWaterMark(g);
        }
        else if (Type == 1)
        {
            //图片类型
            PicWatherMark(g);
        }
        else
        {
            throw (new ArgumentException("watermarking type not defined"));
        }
    }
    /// <summary>
    /// 生成带水印的图片
    /// </summary>
    /// <param name="picPath"></param>
    public void CreatePic(ref string picPath, bool useExternalSize = false)
    {

        try
        {
            Graphics g;
            int w = 0, h = 0;

            SizeF ft = new SizeF();
            if (Type == 0)
            {
                // The large scratch bitmap only supplies a Graphics for MeasureString. It uses the
                // same bold font WordWaterMark draws with, at size 12 when FontSize is 0.
                Bitmap measureBmp = new Bitmap(9999, 9999);
                g = Graphics.FromImage(measureBmp);

                Font drawFont = new Font(this.FontName, this.FontSize == 0 ? 12 : this.FontSize, FontStyle.Bold);

                //开始测量
                ft = g.MeasureString(this.Word, drawFont);
                g.Dispose();
                measureBmp.Dispose();
                w = (int)ft.Width;

                double ang = w * System.Math.Sin(Angle * System.Math.PI / 180);
                ang = System.Math.Abs(ang);
                // Height adds the rise of the rotated text to its own height, and both sides get a
                // 1.5 margin. Width 100, height 20 and Angle 30 give |100·sin 30°| = 50, so height
                // is ceil((50+20)·1.5) = 105 and width is ceil(100·1.5) = 150.
                h = int.Parse(System.Math.Ceiling((ang + ft.Height) * 1.5).ToString());
                w = int.Parse(System.Math.Ceiling(w * 1.5).ToString());
            }
            else if (Type == 1)
            {
                if (null != Image)
                {
                    w = Image.Width;
                    h = Image.Height;
                }
                if (ImgWidth > 0 && ImgHeight > 0)
                {
                    w = ImgWidth;
                    h = ImgHeight;
                }

                double ang = w * System.Math.Sin(Angle * System.Math.PI / 180);
                ang = System.Math.Abs(ang);

                // Same sizing as the text branch, with the image height in place of the text
                // height. With no Image and no ImgWidth/ImgHeight, both stay 0.
                h = int.Parse(System.Math.Ceiling((ang + h) * 1.5).ToString());
                w = int.Parse(System.Math.Ceiling(w * 1.5).ToString());
            }
            else
            {
                throw (new ArgumentException("watermarking type not defined"));
            }

            // With useExternalSize the existing Width and Height are kept and the measured size is
            // discarded.
            if (!useExternalSize)
            {
                this.Width = w;
                this.Height = h;
            }
            Bitmap b = new Bitmap(this.Width, this.Height);
            g = Graphics.FromImage(b);
            // The canvas is filled with white, so the saved file has an opaque background even as
            // PNG.
            g.Clear(Color.White);
            this.Create(g);
            b.Save(picPath, (ImageFormat == ".png" ? System.Drawing.Imaging.ImageFormat.Png : System.Drawing.Imaging.ImageFormat.Jpeg));
            g.Dispose();
            b.Dispose();
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }

    /// <summary>
    /// 水印字体水印
    /// </summary>
    /// <param name="g"></param>
    private void WordWaterMark(Graphics g)
    {
        // All checks run before any drawing, so a failed one leaves g untouched.
        if (string.IsNullOrEmpty(Word))
        {
            throw (new ArgumentException("水印文字不能为空"));
        }
        if (Width <= 0)
        {
            throw (new ArgumentException("水印宽度应大于零"));
        }
        if (Height <= 0)
        {
            throw (new ArgumentException("水印高度应大于零"));
        }
        if (string.IsNullOrEmpty(FontName))
        {
            throw (new ArgumentException("水印字体不能为空"));
        }
        Font drawFont = new Font(this.FontName, this.FontSize == 0?12:this.FontSize, FontStyle.Bold);
        // Opacity becomes the alpha of the text colour; Color.FromArgb throws for values outside 0
        // to 255.
        Color color = Color.FromArgb(Opacity, FontColor);
        SolidBrush drawBrush = new SolidBrush(color);
        SizeF tsize = g.MeasureString(Word, drawFont);

        // 旋转角度所用的坐标
        float rotateX = 0, rotateY = 0;
        PointF rotatePosition = this.GetRotatePoint(tsize);
        rotateX = rotatePosition.X;
        rotateY = rotatePosition.Y;

        // Centred alignment makes DrawString treat the given point as the text's centre, which
        // both the GetRotatePoint anchor and the tiling offsets assume.
        StringFormat sf = new StringFormat();
        sf.Alignment = StringAlignment.Center;
        sf.LineAlignment = StringAlignment.Center;

        // 文字铺满模式，初步实现大概的满铺效果
        if (Position == 7)
        {
            float tw = Width, th = Height;
            // The canvas diagonal bounds the area to fill at any angle. Columns step 1.5 text
            // widths and rows step 3 text heights. A 300×400 canvas gives distance 500; with text
            // 100×20 that means countX = ceil(500/150) = 4 and countY = ceil(500/60) = 9.
            float distance = (float)Math.Sqrt(tw * tw + th * th);
            int countX = (int)Math.Ceiling(distance / (tsize.Width + tsize.Width / 2));
            int countY = (int)Math.Ceiling(distance / (tsize.Height * 3));
            // Rotation is about the canvas centre, and the grid starts at (-distance/2,
            // -distance/2) from it, so the tiles span a square as wide as the diagonal.
            g.TranslateTransform(tw / 2, th / 2);
            g.RotateTransform(this.Angle);

            for (int y = 0; y < countY; y++)
            {
                for (int x = 0; x < countX; x++)
                {
                    rotateX = (tsize.Width + tsize.Width / 2) * x;
                    rotateY = tsize.Height * 3 * y;
                    g.DrawString(this.Word, drawFont, drawBrush, new PointF(rotateX - distance / 2, rotateY - distance / 2), sf);
                }
            }

        }
        else
        {
            // The origin moves to the anchor and rotates there, so the text turns about its own
            // centre.
            g.TranslateTransform(rotateX, rotateY);
            g.RotateTransform(Angle);
            g.DrawString(Word, drawFont, drawBrush, new PointF(0, 0), sf);
        }
    }
    /// <summary>
    /// 图片水印
    /// </summary>
    /// <param name="g"></param>
    private void PicWatherMark(Graphics g)
    {
        if (Image == null)
        {
            throw (new ArgumentException("水印图片不能为空"));
        }
        //指明那个色作为透明色      
        ImageAttributes imageAttributes = new ImageAttributes();
        ColorMap colorMap = new ColorMap();

        colorMap.OldColor = Color.FromArgb(255, 0, 255, 0);
        colorMap.NewColor = Color.FromArgb(0, 0, 0, 0);
        ColorMap[] remapTable = { colorMap };
        imageAttributes.SetRemapTable(remapTable, ColorAdjustType.Bitmap);

        // An identity matrix whose alpha entry is Opacity/256 fades the image; even 255 leaves
        // alpha slightly below full (about 0.996).
        float[][] colorMatrixElements = {
						new float[] {1, 0, 0, 0, 0},
						new float[] {0, 1, 0, 0, 0},
						new float[] {0, 0, 1, 0, 0},
						new float[] {0, 0, 0, (float) (Opacity/256d), 0},
						new float[] {0, 0, 0, 0, 1}
					};

        ColorMatrix colorMatrix = new ColorMatrix(colorMatrixElements);
        imageAttributes.SetColorMatrix(colorMatrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);

        //alpha水印图片
        float tw = Image.Width, th = Image.Height;
        if (ImgWidth > 0 && ImgHeight > 0)
        {
            tw = ImgWidth;
            th = ImgHeight;
        }
        SizeF tsize = new SizeF(tw, th);

        // 旋转角度所用的坐标
        float rotateX = 0, rotateY = 0;
        PointF rotatePosition = this.GetRotatePoint(tsize);
        rotateX = rotatePosition.X;
        rotateY = rotatePosition.Y;

        // 图片铺满模式，初步实现大概的满铺效果
        if (Position == 7)
        {
            float tw1 = Width, th1 = Height;
            float distance = (float)Math.Sqrt(tw1 * tw1 + th1 * th1);
            // Image tiles step 1.5 widths across and 2 heights down, using tw and th (which
            // ImgWidth/ImgHeight may have replaced), over the same diagonal square as the text
            // mode.
            int countX = (int)Math.Ceiling(distance / (tw + tw / 2));
            int countY = (int)Math.Ceiling(distance / (th * 2));
            g.TranslateTransform(tw1 / 2, th1 / 2);
            g.RotateTransform(this.Angle);
            for (int y = 0; y < countY; y++)
            {
                for (int x = 0; x < countX; x++)
                {
                    rotateX = (tw + tw / 2) * x;
                    rotateY = th * 2 * y;
                    // The destination rectangle scales the whole source image to tw by th.
                    g.DrawImage(Image, new Rectangle((int)(rotateX - distance / 2), (int)(rotateY - distance / 2), (int)tw, (int)th),
                                0, 0, Image.Width, Image.Height, GraphicsUnit.Pixel, imageAttributes);
                }
            }
        }
        else
        {
            //旋转指定角度之后的x,y坐标位置指定坐标
            g.TranslateTransform(rotateX, rotateY);
            // 使图片呈水平状态
            g.RotateTransform(this.Angle);
            // The shift by half the size puts the image's centre on the rotated anchor, matching
            // the centred text.
            g.TranslateTransform(-tw / 2, -th / 2);
            g.DrawImage(Image, new Rectangle(0, 0, (int)tw, (int)th), 0, 0, Image.Width, Image.Height, GraphicsUnit.Pixel, imageAttributes);
        }
    }
    /// <summary>
    /// 依据图片的传入位置水印放在的位置
    /// </summary>
    /// <param name="tsize"></param>
    /// <returns></returns>
    private PointF GetRotatePoint(SizeF tsize)
    {
        PointF poit = new PointF();

        // Position 0 is the centre, 1 GetLeftTop, 2 GetCenterAlongLeft, 3 GetRight, 4
        // GetLeftBottom, 5 GetCenterAlongBottom and 6 GetCenterAlongTop. Any other value,
        // including 7, falls back to the centre, which tiling then overwrites.
        if (Position == 1)
        {
            poit = GetLeftTop(tsize);
        }
        else if (Position == 2)
        {
            poit = GetCenterAlongLeft(tsize);
        }
        else if (Position == 3)
        {
            poit = GetRight(tsize);
        }
        else if (Position == 0)
        {
            poit = GetCenter(tsize);
        }
        else if (Position == 4)
        {
            poit = GetLeftBottom(tsize);
        }
        else if (Position == 5)
        {
            poit = GetCenterAlongBottom(tsize);
        }
        else if (Position == 6)
        {
            poit = GetCenterAlongTop(tsize);
        }
        else
        {
            poit = GetCenter(tsize);
        }
        return poit;
    }
    #region 水印的位置
    //居中
    private PointF GetCenter(SizeF tsize)
    {
        // tsize is not used; a 300×200 canvas gives (150, 100).
        PointF poit = new PointF()
            {
                X = Width / 2f,
                Y = Height / 2f
            };
        return poit;
    }
    //左上
    private PointF GetLeftTop(SizeF tsize)
    {
        float w = 0, h = 0, ang = 0;
        PointF pa = new PointF();
        // Angle is reduced to 0–90 within its quadrant, with width and height swapped in alternate
        // quadrants. An Angle outside 0–359 matches no branch and yields (0, 0).
        if (Angle >= 0 && Angle < 90)
        {
            w = tsize.Height;
            h = tsize.Width;
            ang = Angle;
        }
        else if (Angle >= 90 && Angle < 180)
        {
            w = tsize.Width;
            h = tsize.Height;
            ang = Angle - 90;
        }
        else if (Angle >= 180 && Angle < 270)
        {
            w = tsize.Height;
            h = tsize.Width;
            ang = Angle - 180;
        }
        else if (Angle >= 270 && Angle < 360)
        {
            w = tsize.Width;
            h = tsize.Height;
            ang = Angle - 270;
        }
        ang = (float)(ang / 180d * Math.PI);
        // The point lies half the rotated box's extent in from the top-left corner. At Angle 0
        // with size 100×20, w is 20 and h is 100, giving (50, 10).
        pa.X = (float)Math.Abs(Math.Sin(ang) * (w / 2) + Math.Cos(ang) * (h / 2));
        pa.Y = (float)Math.Abs(Math.Cos(ang) * (w / 2) + Math.Sin(ang) * (h / 2));

        return pa;
    }
    //沿左
    private PointF GetCenterAlongLeft(SizeF tsize)
    {
        float w = 0, h = 0, ang = 0;
        PointF pa = new PointF();
        pa.X = Width / 2f;

        if (Angle >= 0 && Angle < 90)
        {
            w = tsize.Width;
            h = tsize.Height;
            ang = Angle;
        }
        else if (Angle >= 90 && Angle < 180)
        {
            w = tsize.Height;
            h = tsize.Width;
            ang = Angle - 90;
        }
        else if (Angle >= 180 && Angle < 270)
        {
            w = tsize.Width;
            h = tsize.Height;
            ang = Angle - 180;
        }
        else if (Angle >= 270 && Angle < 360)
        {
            w = tsize.Height;
            h = tsize.Width;
            ang = Angle - 270;
        }
        ang = (float)(ang / 180d * Math.PI);
        pa.X = Width / 2f;

        // X is always the canvas centre. At Angle 0, Y reduces to half the content height, so
        // 100×20 on a 300-wide canvas gives (150, 10).
        pa.Y = (float)Math.Abs(Math.Sin(ang) * ((w / 2 - h / 2 * Math.Tan(ang))) + (h / 2 / Math.Cos(ang)));
        return pa;
    }
    //右边
    private PointF GetRight(SizeF tsize)
    {
        float w = 0, h = 0, ang = 0;
        PointF pa = new PointF();

        if (Angle >= 0 && Angle < 90)
        {
            w = tsize.Width;
            h = tsize.Height;
            ang = Angle;
        }
        else if (Angle >= 90 && Angle < 180)
        {
            w = tsize.Height;
            h = tsize.Width;
            ang = Angle - 90;
        }
        else if (Angle >= 180 && Angle < 270)
        {
            w = tsize.Width;
            h = tsize.Height;
            ang = Angle - 180;
        }
        else if (Angle >= 270 && Angle < 360)
        {
            w = tsize.Height;
            h = tsize.Width;
            ang = Angle - 270;
        }
        ang = (float)(ang / 180 * Math.PI);

        // The point keeps the rotated box's half extents from the right and top edges. At Angle 0,
        // size 100×20 on a 300-wide canvas gives (250, 10).
        pa.X = (float)(Width - w / 2 * Math.Abs(Math.Cos(ang)) - h / 2 * Math.Abs(Math.Sin(ang)));
        pa.Y = (float)(w / 2 * Math.Abs(Math.Sin(ang)) + h / 2 * Math.Abs(Math.Cos(ang)));
        return pa;
    }
    //左下
    private PointF GetLeftBottom(SizeF tsize)
    {
        float w = 0, h = 0, ang = 0;
        PointF pa = new PointF();

        if (Angle >= 0 && Angle < 90)
        {
            w = tsize.Width;
            h = tsize.Height;
            ang = Angle;
        }
        else if (Angle >= 90 && Angle < 180)
        {
            w = tsize.Height;
            h = tsize.Width;
            ang = Angle - 90;
        }
        else if (Angle >= 180 && Angle < 270)
        {
            w = tsize.Width;
            h = tsize.Height;
            ang = Angle - 180;
        }
        else if (Angle >= 270 && Angle < 360)
        {
            w = tsize.Height;
            h = tsize.Width;
            ang = Angle - 270;
        }
        // Unlike GetLeftTop, width and height keep their order in the first quadrant.
        ang = (float)(ang / 180 * Math.PI);

        // At Angle 0 with size 100×20 on a canvas 200 high, the point is (50,190).
        pa.X = (float)(w / 2 * Math.Cos(ang) + h / 2 * Math.Sin(ang));
        pa.Y = (float)(Height - w / 2 * Math.Sin(ang) - h / 2 * Math.Cos(ang));
        return pa;
    }
    //横向中间
    private PointF GetCenterAlongTop(SizeF tsize)
    {
        float w = 0, h = 0, ang = 0;
        PointF pa = new PointF();

        if (Angle >= 0 && Angle < 90)
        {
            w = tsize.Height;
            h = tsize.Width;
            ang = Angle;
        }
        else if (Angle >= 90 && Angle < 180)
        {
            w = tsize.Width;
            h = tsize.Height;
            ang = Angle - 90;
        }
        else if (Angle >= 180 && Angle < 270)
        {
            w = tsize.Height;
            h = tsize.Width;
            ang = Angle - 180;
        }
        else if (Angle >= 270 && Angle < 360)
        {
            w = tsize.Width;
            h = tsize.Height;
            ang = Angle - 270;
        }
        ang = (float)(ang / 180 * Math.PI);

        // At Angle 0, w is the content height and h its width, so the point is (Width − width/2,
        // Height − height/2). 100×20 on 300×200 gives (250, 190).
        pa.X = (float)(Width - w / 2 * Math.Sin(ang) - h / 2 * Math.Cos(ang));
        pa.Y = (float)(Height - w / 2 * Math.Cos(ang) - h / 2 * Math.Sin(ang));
        return pa;
    }
    //横向中间
    private PointF GetCenterAlongBottom(SizeF tsize)
    {
        float w = 0, h = 0, ang = 0;
        PointF pa = new PointF();

        if (Angle >= 0 && Angle < 90)
        {
            w = tsize.Width;
            h = tsize.Height;
            ang = Angle;
        }
        else if (Angle >= 90 && Angle < 180)
        {
            w = tsize.Height;
            h = tsize.Width;
            ang = Angle - 90;
        }
        else if (Angle >= 180 && Angle < 270)
        {
            w = tsize.Width;
            h = tsize.Height;
            ang = Angle - 180;
        }
        else if (Angle >= 270 && Angle < 360)
        {
            w = tsize.Height;
            h = tsize.Width;
            ang = Angle - 270;
        }
        ang = (float)(ang / 180d * Math.PI);

        // Width is an int, so Width / 2 is integer division: 301 gives 150.
        pa.X = Width / 2;
        // At Angle 0 this is Height minus the full content height. 100×20 on a 200-high canvas
        // gives Y = 180.
        pa.Y = (float)(Height - h / Math.Cos(ang) - (w / 2 - h * Math.Tan(ang)) * Math.Sin(ang));
        return pa;
    }

    #endregion
}
