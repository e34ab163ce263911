using System;
using System.Drawing;
using System.Drawing.Printing;
using System.Drawing.Text;
using System.Windows.Forms;
using System.IO;
using CLDBCommon;

internal class EmbeddedImage
{
    float _y;
    float _x;
    float _w;
    float _h;
    string _base64;
    internal float Top
    {
        get { return this._y; }
        set { this._y = value; }
    }
    internal float Left
    {
        get { return this._x; }
        set { this._x = value; }
    }
    internal float Width
    {
        get { return this._w; }
        set { this._w = value; }
    }
    internal float Height
    {
        get { return this._h; }
        set { this._h = value; }
    }
    internal string ImageData
    {
        get { return this._base64; }
        set { this._base64 = value; }
    }
    internal void DrawImage(Graphics g)
    {
        RectangleF rect = new RectangleF(new PointF(Left, Top), new SizeF(Width, Height));
        using (MemoryStream ms = new MemoryStream())
        {
            // FromBase64String throws if ImageData is null or not valid base64.
            Byte[] b_data = Convert.FromBase64String(ImageData);
            ms.Write(b_data, 0, b_data.Length);
            // Write leaves the position at the end, and the Bitmap constructor reads from the
            // current position, so the stream is rewound first.
            ms.Seek(0, SeekOrigin.Begin);
            using (Bitmap bmp = new Bitmap(ms))
            {
                // The image is stretched to the rectangle. For example, Left 10, Top 20, Width 100
                // and Height 50 cover x 10 to 110 and y 20 to 70.
                g.DrawImage(bmp, rect);
            }
        }
    }
}
