/*
 * Stamps a watermark onto an image file, either another image or a line of text, and makes
 * fixed-size thumbnails, all with System.Drawing. The two watermark methods follow the same path:
 * check the inputs, load the source, copy it onto a new bitmap that Graphics can draw on, and work
 * out the mark's position from an ImagePosition. They then release the source file, draw the mark,
 * and save a JPEG in the source's directory, returning its path. The thumbnail method scales the
 * source to fit inside a given box and centres it on a grey canvas of exactly that size. The
 * static padding and picFormat are shared by the two watermark methods.
 */
using System;
using System.IO;
using System.Linq;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;

namespace MiviBex.Common
{
    /// <summary>
    /// 水印帮助类
    /// </summary>
    public class WaterImageHelper
    {
        /// <summary>
        /// Private so the class cannot be instantiated; every member is static.
        /// </summary>
        private WaterImageHelper() { }

        /// <summary>
        /// Gap in pixels kept between a mark and the image edge by both watermark methods; at 0,
        /// edge-placed marks sit flush against the border.
        /// </summary>
        private static int padding = 0;
        /// <summary>
        /// Output format for both watermark methods; its lowercased name, "jpeg", also becomes the
        /// extension of the files they save.
        /// </summary>
        private static ImageFormat picFormat = ImageFormat.Jpeg;
        /// <summary>
        /// 图片水印
        /// </summary>
        /// <param name="sourceName">要加水印的源文件;值为空时，返回原图名称</param>
        /// <param name="waterName">水印图片;值为空时，返回原图名称</param>
        /// <param name="alpha">水印的透明通道(0-1);值为0时，代表透明，返回原图名称</param>
        /// <param name="position">水印的位置，默认为右下角</param>
        /// <returns>Jpg格式的文件,返回：源文件目录下随机生成的文件名+"."+jpeg</returns>
        /// <exception cref="FileNotFoundException">指定的源文件或水印文件的扩展名不存在</exception>
        /// <example>
        /// DrawImage(Server.MapPath("1.jpg"), Server.MapPath("logo.gif"), 0.3F, MiviBex.Common.ImagePosition.Center);
        /// </example>
        public static string DrawImage(string sourceName, string waterName, float alpha = 0.5f, ImagePosition position = ImagePosition.RightBottom)
        {
            //如果没有图片或透明度为0，则直接返回原图名称
            if (sourceName == string.Empty || waterName == string.Empty || alpha == 0)
            {
                // No file is checked or written on this path: "." plus the format name is
                // appended, so "a/1.jpg" comes back as "a/1.jpg.jpeg".
                return sourceName + "." + picFormat.ToString().ToLower();
            }
            else if (!File.Exists(sourceName)) //文件找不着
            {
                // A null path also lands here, since File.Exists returns false for null.
                throw new FileNotFoundException(sourceName + " file not found!");
            }
            else if (!File.Exists(waterName))
            {
                throw new FileNotFoundException(waterName + " file not found!");
            }

            //限制扩展名范围
            string[] extList = new string[] { ".gif", ".jpg", ".png" };
            // Extensions are compared in lower case, so ".PNG" passes, while ".jpeg" or ".bmp" are
            // rejected.
            if (!extList.Contains(Path.GetExtension(sourceName).ToLower()) || 
                !extList.Contains(Path.GetExtension(waterName).ToLower()))
            {
                throw new FileNotFoundException(sourceName + " ext-name not found!");
            }

            Image image = Image.FromFile(sourceName);
            int img_width = image.Width;
            int img_height = image.Height;

            // The source is copied onto a new bitmap with the same pixel format and DPI.
            // Graphics.FromImage cannot draw on indexed pixel formats, so indexed sources such as
            // palette GIFs are copied as 32bpp ARGB.
            Bitmap img = new Bitmap(img_width, img_height, (image.PixelFormat & PixelFormat.Indexed) != 0 ? PixelFormat.Format32bppArgb : image.PixelFormat);
            // Copying the DPI keeps the output at the same physical size as the source when it is
            // displayed or printed by DPI.
            img.SetResolution(image.HorizontalResolution, image.VerticalResolution);
            Graphics g1 = Graphics.FromImage(img);

            // The logo is later drawn at its own pixel size, so a logo larger than the source is
            // clipped, not scaled.
            Image wLogo = new Bitmap(waterName);
            int w_width = wLogo.Width;
            int w_height = wLogo.Height;

            g1.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
            Rectangle destRect = new Rectangle(0, 0, img_width, img_height);
            // Draws the source pixel for pixel into the writable copy; after this the source
            // object is only needed for its resolution.
            g1.DrawImage(image, destRect, 0, 0, img_width, img_height, GraphicsUnit.Pixel);

            // A second copy of the composed bitmap receives the logo through g2, and this copy,
            // not img, is what gets saved.
            Bitmap LogoMap = new Bitmap(img);
            LogoMap.SetResolution(image.HorizontalResolution, image.VerticalResolution);
            Graphics g2 = Graphics.FromImage(LogoMap);

            ImageAttributes imgAttributes = new ImageAttributes();

            ColorMap colorMap = new ColorMap();
            // The remap table turns opaque pure green in the logo into fully transparent pixels,
            // so a logo can use that colour as a cut-out background.
            colorMap.OldColor = Color.FromArgb(255, 0, 255, 0);
            colorMap.NewColor = Color.FromArgb(0, 0, 0, 0);
            ColorMap[] remapTable = { colorMap };
            imgAttributes.SetRemapTable(remapTable, ColorAdjustType.Bitmap);

            //透明处理
            float[][] colorMatrixElements = {
                                            new float[] {1f, 0, 0, 0, 0},
                                            new float[] {0, 1f, 0, 0, 0},
                                            new float[] {0, 0, 1f, 0, 0},
                                            new float[] {0, 0, 0, alpha, 0},
                                            new float[] {0, 0, 0, 0, 1f}
                                           };

            // Identity matrix except for the alpha row, which multiplies each logo pixel's alpha
            // by the alpha argument; with alpha 0.3 an opaque pixel is drawn at 30% opacity over
            // the photo.
            ColorMatrix wmMatrix = new ColorMatrix(colorMatrixElements);
            // ColorAdjustType.Bitmap applies both the remap and the matrix when a bitmap is drawn
            // with these attributes, which is how the logo is drawn below.
            imgAttributes.SetColorMatrix(wmMatrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);

            int xpos = 0, ypos = 0;
            // Positions are the logo's top-left corner. For example, an 800x600 photo with a
            // 200x100 logo gives RightBottom (600, 500), Center (300, 250) and BottomMiddle (300,
            // 500). A logo wider or taller than the photo gives negative coordinates, and the part
            // outside the photo is cut off.
            switch (position)
            {
                case ImagePosition.BottomMiddle:
                    xpos = (img_width - w_width) / 2;
                    ypos = (img_height - w_height) - padding;
                    break;
                case ImagePosition.Center:
                    xpos = (img_width - w_width) / 2;
                    ypos = (img_height - w_height) / 2;
                    break;
                case ImagePosition.LeftBottom:
                    xpos = padding;
                    ypos = img_height - w_height - padding;
                    break;
                case ImagePosition.LeftTop:
                    xpos = padding;
                    ypos = padding;
                    break;
                case ImagePosition.RightTop:
                    xpos = img_width - w_width - padding;
                    ypos = padding;
                    break;
                case ImagePosition.RightBottom:
                    xpos = img_width - w_width - padding;
                    ypos = img_height - w_height - padding;
                    break;
                case ImagePosition.TopMiddle:
                    xpos = (img_width - w_width) / 2;
                    ypos = padding;
                    break;
                // Any other ImagePosition value is placed like LeftBottom.
                default:
                    xpos = padding;
                    ypos = img_height - w_height - padding;
                    break;
            }

            image.Dispose();   //必须释放源文件，否则无法保存

            destRect = new Rectangle(xpos, ypos, w_width, w_height);//确定覆盖水印的位置
            g2.DrawImage(wLogo, destRect, 0, 0, w_width, w_height, GraphicsUnit.Pixel, imgAttributes);

            // image now refers to the watermarked copy, so the save and cleanup below act on it.
            image = LogoMap;
            g1.Dispose(); g2.Dispose();

            // The output goes into the source's directory, named with CommonHelper.GenToken plus
            // ".jpeg".
            string retUrl = System.IO.Directory.GetParent(sourceName) + System.IO.Path.DirectorySeparatorChar.ToString()
                + CommonHelper.GenToken() + "." + picFormat.ToString().ToLower();
            // If saving fails, the error is logged, the image and logo are released, and the
            // original exception is rethrown with its stack trace.
            try { image.Save(retUrl, picFormat); }
            catch (Exception err)
            {
                LogHelper.Error("MiviBex.DrawWords=>sourceName:" + sourceName + ", waterName:" + waterName, err);
                image.Dispose();
                wLogo.Dispose();
                throw;
            }
            image.Dispose();
            wLogo.Dispose();

            return retUrl;
        }

        /// <summary>
        /// 文字水印
        /// </summary>
        /// <param name="sourceName">要加水印的源文件;值为空时，返回原图名称</param>
        /// <param name="color">水印文字颜色</param> 
        /// <param name="phWidth">输出：原图宽</param>
        /// <param name="phHeight">输出：原图高</param>
        /// <param name="waterWord">水印文字;值为空时，返回原图名称</param>
        /// <param name="fontFamily">文字水印字体</param>
        /// <param name="style">字的风格,<seealso cref="System.Drawing.FontStyle"/></param>
        /// <param name="position">水印的位置，默认为右下角</param>
        /// <param name="fontSize">字体大小(单位磅)</param>
        /// <returns>Jpg格式的文件,返回：sourceName_MIVIBEX.jpeg</returns>
        /// <exception cref="FileNotFoundException">指定的源文件或水印文件的扩展名不存在</exception>
        /// <example>
        /// int width = 0, height = 0;
        /// string fileUrl = DrawWords(Server.MapPath("1.gif"), Color.White, ref width, ref height, "水印示例", FontFamilys.微软雅黑, FontStyle.Bold, ImagePosition.RightTop);
        /// </example>
        /// <remarks>
        /// 注意：由于GDI+的原因，生成的图片只支持JPG,不能生成指定的文件格式
        /// </remarks>
        public static string DrawWords(string sourceName, Color color, ref int phWidth, ref int phHeight, 
            string waterWord = "水印示例", FontFamilys fontFamily = FontFamilys.微软雅黑, 
            FontStyle style = FontStyle.Regular, 
            ImagePosition position = ImagePosition.RightBottom, int fontSize = 0)
        {
            // Only empty strings are checked here; on this path the source path comes back
            // unchanged and phWidth and phHeight keep the values passed in.
            if (sourceName == string.Empty || waterWord == string.Empty)
            {
                return sourceName;
            }

            string[] extList = new string[] { ".gif", ".jpg", ".png" };
            // Existence is checked before the extension, so a missing file reports "file not
            // found" whatever its extension.
            if (!File.Exists(sourceName))//文件找不着
            {
                throw new FileNotFoundException(sourceName + " file not found!");
            }
            else if (!extList.Contains(Path.GetExtension(sourceName).ToLower()))
            {
                throw new FileNotFoundException(sourceName + " ext-name not found!");
            }

            Image image = Image.FromFile(sourceName);
            // The ref outputs are filled with the source dimensions before any drawing, so callers
            // get them even if a later step throws.
            phWidth = image.Width;
            phHeight = image.Height;

            //创建一个Bitmap副本 
            Bitmap b = new Bitmap(phWidth, phHeight, (image.PixelFormat & PixelFormat.Indexed) != 0 ? PixelFormat.Format32bppArgb : image.PixelFormat);
            // The line above switches indexed formats to 32bpp ARGB as in DrawImage; copying the
            // DPI keeps the physical size.
            b.SetResolution(image.HorizontalResolution, image.VerticalResolution);
            Graphics g = Graphics.FromImage(b);
            // These settings apply to both the copy of the source and the text drawn afterwards.
            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.High;
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;

            Rectangle destRect = new Rectangle(0, 0, phWidth, phHeight);
            g.DrawImage(image, destRect, 0, 0, phWidth, phHeight, GraphicsUnit.Pixel);

            //文字水印
            int[] sizes = new int[] { 14, 12, 10, 8, 6, 4 };
            Font crFont = null;
            SizeF crSize = new SizeF();
            // With fontSize 0 the size is chosen automatically: 14, 12, 10, 8, 6 and 4 points are
            // tried in turn, and the first whose measured width is below the image width is kept.
            // If none fits, the 4-point font from the last try remains. For example, text
            // measuring 300px at 14pt and 260px at 12pt on a 280px-wide image ends at 12pt.
            if (fontSize == 0) 
            {
                for (int i = 0; i < 6; i++)
                {
                    crFont = new Font(fontFamily.ToString(), sizes[i], style);
                    crSize = g.MeasureString(waterWord, crFont);

                    // Both widths are cast to ushort before comparing, so fractional parts are
                    // dropped.
                    if ((ushort)crSize.Width < (ushort)phWidth)
                    {
                        break;
                    }
                }
            }
            else
            {
                // An explicit fontSize is used as given, with no check that the text fits the
                // image.
                crFont = new Font(fontFamily.ToString(), fontSize, style);
                crSize = g.MeasureString(waterWord, crFont);
            }
            
            // The measured text box drives the placement below.
            float imgHeight = crSize.Height;
            float imgWidth = crSize.Width;

            float xpos = 0, ypos = 0;
            // The centred StringFormat used for drawing makes xpos the horizontal centre of the
            // text and ypos its top edge. For a 400x300 image and text measuring 120x20,
            // RightBottom gives (340, 280), so the text ends at the right border and rests on the
            // bottom one; Center gives (200, 150).
            switch (position)
            {
                case ImagePosition.BottomMiddle:
                    xpos = phWidth / 2; //x位置居中
                    ypos = phHeight - imgHeight - padding;
                    break;
                case ImagePosition.Center:
                    xpos = phWidth / 2; //x位置居中
                    ypos = phHeight / 2;//y位置居中
                    break;
                case ImagePosition.RightBottom:
                    xpos = phWidth - (imgWidth / 2);
                    ypos = phHeight - imgHeight - padding;
                    break;
                case ImagePosition.RightTop:
                    xpos = phWidth - (imgWidth / 2) - padding;
                    ypos = imgHeight / 2 + padding;
                    break;
                case ImagePosition.LeftTop:
                    xpos = imgWidth / 2 + padding;
                    ypos = imgHeight / 2 + padding;
                    break;
                case ImagePosition.LeftBottom:
                    xpos = imgWidth / 2 + padding;
                    ypos = phHeight - imgHeight - padding;
                    break;
                case ImagePosition.TopMiddle:
                    xpos = phWidth / 2;
                    ypos = imgHeight / 2 + padding;
                    break;
                // Other values put the text's centre one text-width in from the left edge, at the
                // bottom.
                default:    //左下
                    xpos = imgWidth;
                    ypos = phHeight - imgHeight - padding;
                    break;
            }

            image.Dispose(); //必须释放文件，否则无法写入

            StringFormat StrFormat = new StringFormat();
            StrFormat.Alignment = StringAlignment.Center;

            //阴影，行数字符，颜色，X，Y，字符串样式
            SolidBrush semiTransBrush2 = new SolidBrush(color);
            // The text is drawn twice with brushes of the same colour, first one pixel right and
            // down, then at the computed point, which thickens the strokes.
            g.DrawString(waterWord, crFont, semiTransBrush2, new PointF(xpos + 1, ypos + 1), StrFormat);
            SolidBrush semiTransBrush = new SolidBrush(color);
            g.DrawString(waterWord, crFont, semiTransBrush, new PointF(xpos, ypos), StrFormat);

            image = b;
            // Only the Graphics is released here; b is kept so that it can be saved.
            g.Dispose();

            // The output is <name>_MIVIBEX.jpeg in the source folder, e.g. photo.png gives
            // photo_MIVIBEX.jpeg. The same source always maps to the same path.
            string retUrl = System.IO.Directory.GetParent(sourceName) 
                + System.IO.Path.DirectorySeparatorChar.ToString()
                + System.IO.Path.GetFileNameWithoutExtension(sourceName) 
                + "_MIVIBEX." + picFormat.ToString().ToLower();

            // Any earlier output for the same source is deleted first, so running again replaces
            // it.
            if (File.Exists(retUrl))
            {
                File.Delete(retUrl);
            }
            try
            {
                // On failure the error is logged, the bitmap is released and the exception is
                // rethrown unchanged.
                image.Save(retUrl, picFormat);
            }
            catch (Exception err)
            {
                LogHelper.Error("MiviBex.DrawWords=>sourceName:" + sourceName, err);
                image.Dispose();
                throw;
            }
            image.Dispose();

            return retUrl;
        }

        /// <summary>
        /// 缩略图制作
        /// </summary>
        /// <param name="sourceFile">原图</param>
        /// <param name="desFile">输出路径</param>
        /// <param name="dHeight">高</param>
        /// <param name="dWidth">宽</param>
        /// <param name="flag">1-100 画质</param>
        /// <returns>true/false 是否成功</returns>
        public static bool GetPicThumbnail(string sourceFile, string desFile, int dHeight, int dWidth, int flag = 100)
        {
            // 获取原始图片对象
            System.Drawing.Image iSource = System.Drawing.Image.FromFile(sourceFile);
            // The source's own format is used only as a fallback when no JPEG encoder is found.
            ImageFormat tFormat = iSource.RawFormat;

            // 计算拉伸后长宽
            Int32 iWidth = 0;
            Int32 iHeight = 0;
            Size tem_size = new Size(iSource.Width, iSource.Height);

            // Only images larger than the box in either direction are shrunk; smaller ones keep
            // their size and are not enlarged.
            if (tem_size.Height > dHeight || tem_size.Width > dWidth)
            {
                // Cross-multiplying compares the aspect ratios without division. For example,
                // 1600x900 into 400x300 gives 480000 > 360000, so width is the limit: iWidth = 400
                // and iHeight = 400*900/1600 = 225. The integer division truncates.
                if ((tem_size.Width * dHeight) > (tem_size.Height * dWidth))
                {
                    iWidth = dWidth;
                    iHeight = (dWidth * tem_size.Height) / tem_size.Width;
                }
                else
                {
                    iHeight = dHeight;
                    iWidth = (tem_size.Width * dHeight) / tem_size.Height;
                }
            }
            else
            {
                iWidth = tem_size.Width;
                iHeight = tem_size.Height;
            }

            // 新建一个bmp图片
            System.Drawing.Image imgOutput = new System.Drawing.Bitmap(dWidth, dHeight);

            // 新建一个画板
            System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(imgOutput);
            // The canvas is always dWidth x dHeight, so any space the scaled image leaves is
            // filled with this light grey. In the example above, bands of (300-225)/2 = 37 px
            // remain above and below.
            g.Clear(System.Drawing.Color.FromArgb(238, 238, 238));

            // 设置高质量插值法
            g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;
            // 设置高质量，低速度呈现平滑程度
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
            // 设置高质量双三次插值法
            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;

            // 将原图缩放后居中绘制
            g.DrawImage(iSource, new Rectangle((dWidth - iWidth) / 2, (dHeight - iHeight) / 2, iWidth, iHeight),
                0, 0, iSource.Width, iSource.Height, System.Drawing.GraphicsUnit.Pixel);
            // Drawing is finished, so the Graphics is released before encoding.
            g.Dispose();

            // 以下代码为保存图片时，设置压缩质量 
            System.Drawing.Imaging.EncoderParameters ePara = new System.Drawing.Imaging.EncoderParameters();
            // flag is passed straight to the JPEG quality setting and is not clamped here.
            long[] i = { flag };
            System.Drawing.Imaging.EncoderParameter tParam = new System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, i);
            ePara.Param[0] = tParam;

            try
            {
                // Encoders are matched by FormatDescription. If none reads "JPEG", the canvas is
                // saved in the source's format and the quality setting is not applied.
                System.Drawing.Imaging.ImageCodecInfo[] arrayICI = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders();
                System.Drawing.Imaging.ImageCodecInfo tImg = null;
                for (int x = 0; x < arrayICI.Length; x++)
                {
                    if (arrayICI[x].FormatDescription.Equals("JPEG"))
                    {
                        tImg = arrayICI[x];
                        break;
                    }
                }

                if (tImg != null) { imgOutput.Save(desFile, tImg, ePara); }
                else { imgOutput.Save(desFile, tFormat); }

                // true means only that the save did not throw. A failed save is logged and
                // reported as false, while errors in loading the source happen before the try and
                // reach the caller.
                return true;
            }
            catch (Exception err)
            {
                LogHelper.Error("MiviBex.GetPicThumbnail=>sourceFile:" + sourceFile + ", desFile:" + desFile, err);
                return false;
            }
            finally
            {
                // Both images are released whether the save succeeded or not.
                iSource.Dispose();
                imgOutput.Dispose();
            }

        }
    }
}
