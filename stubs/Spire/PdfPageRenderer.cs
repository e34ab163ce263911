// Part of the Spire stand-in: renders a PDF page as a bitmap, drawing the images the page places
// (JPEG and 8-bit RGB/grey images, as PDF writers embed them); text and vector paths are not drawn.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using PdfSharp.Pdf;
using PdfSharp.Pdf.Advanced;
using PdfSharp.Pdf.Content;
using PdfSharp.Pdf.Content.Objects;

namespace Spire.Pdf
{
    internal static class PdfPageRenderer
    {
        internal static Image Render(PdfPage page, int dpiX, int dpiY)
        {
            double pw = page.Width.Point, ph = page.Height.Point;
            var bmp = new Bitmap((int)(pw * dpiX / 72), (int)(ph * dpiY / 72));
            using (var g = System.Drawing.Graphics.FromImage(bmp))
            {
                g.Clear(Color.White);
                var stack = new Stack<Matrix>();
                var ctm = new Matrix();
                foreach (var op in Operators(ContentReader.ReadContent(page)))
                {
                    switch (op.Name)
                    {
                        case "q": stack.Push(ctm.Clone()); break;
                        case "Q": if (stack.Count > 0) ctm = stack.Pop(); break;
                        case "cm":
                            var m = new Matrix(Num(op, 0), Num(op, 1), Num(op, 2), Num(op, 3), Num(op, 4), Num(op, 5));
                            m.Multiply(ctm, MatrixOrder.Append);
                            ctm = m;
                            break;
                        case "Do":
                            using (var img = LoadImage(page, ((CName)op.Operands[0]).Name))
                                if (img != null) Draw(g, img, ctm, ph, dpiX / 72f, dpiY / 72f);
                            break;
                    }
                }
            }
            return bmp;
        }

        static IEnumerable<COperator> Operators(CSequence seq)
        {
            foreach (var o in seq)
            {
                if (o is COperator op) yield return op;
                else if (o is CSequence inner) foreach (var x in Operators(inner)) yield return x;
            }
        }

        static float Num(COperator op, int i)
        {
            var o = op.Operands[i];
            return o is CInteger n ? n.Value : (float)((CReal)o).Value;
        }

        /// <summary>Maps the unit square through the matrix onto the bitmap, flipping the image as the matrix does.</summary>
        static void Draw(System.Drawing.Graphics g, Image img, Matrix ctm, double pageHeight, float sx, float sy)
        {
            var pts = new[] { new PointF(0, 1), new PointF(1, 1), new PointF(0, 0) };
            ctm.TransformPoints(pts);
            // PDF space is bottom-up; the bitmap is top-down. Row 0 of the image lies at the unit square's top edge.
            for (int i = 0; i < pts.Length; i++) pts[i] = new PointF(pts[i].X * sx, (float)(pageHeight - pts[i].Y) * sy);
            g.DrawImage(img, pts);
        }

        static Image LoadImage(PdfPage page, string name)
        {
            var xobjects = page.Resources.Elements.GetDictionary("/XObject");
            var dict = xobjects?.Elements.GetDictionary(name);
            if (dict == null || dict.Elements.GetName("/Subtype") != "/Image") return null;
            var filter = dict.Elements["/Filter"];
            string f = filter is PdfArray a && a.Elements.Count > 0 ? a.Elements[0].ToString() : filter?.ToString();
            if (f == "/DCTDecode") return Image.FromStream(new MemoryStream(dict.Stream.Value));
            int w = dict.Elements.GetInteger("/Width"), h = dict.Elements.GetInteger("/Height");
            if (dict.Elements.GetInteger("/BitsPerComponent") != 8) return null;
            byte[] data = dict.Stream.UnfilteredValue;
            int comps = data.Length / (w * h);
            if (comps != 1 && comps != 3) return null;
            var bmp = new Bitmap(w, h);
            for (int y = 0; y < h; y++)
                for (int x = 0; x < w; x++)
                {
                    int i = (y * w + x) * comps;
                    bmp.SetPixel(x, y, comps == 3 ? Color.FromArgb(data[i], data[i + 1], data[i + 2]) : Color.FromArgb(data[i], data[i], data[i]));
                }
            return bmp;
        }
    }
}
