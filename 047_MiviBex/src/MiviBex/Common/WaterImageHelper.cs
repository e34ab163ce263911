/*
 * Writes new image files derived from JPEG or PNG files on disk: an image watermark blended at a
 * chosen opacity, a text watermark, or a thumbnail fitted inside a fixed-size gray canvas. Both
 * watermark methods check their inputs and copy the source into a fresh bitmap. They then place
 * the mark by ImagePosition with the shared ImageBorder margin and save the result beside the
 * source in the class-wide ImageFormat. In those two methods, save errors are passed to
 * LogHelper.Error and the output path is returned regardless. GetPicThumbnail saves to a
 * caller-given path and reports success as a bool.
 */
using System;
using System.Linq;
using System.Text;
using System.Drawing;
using System.IO;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace MiviBex.Common
{
    /// <summary>
    /// 合并图片水印的类
    /// </summary>
    public class WaterImageHelper
    {
        //距边框的距离
        private static int ImageBorder = 0;
        /// <summary>
        /// Shared output format for both watermark methods; its lowercased name also becomes the
        /// extension of the saved file.
        /// </summary>
        private static System.Drawing.Imaging.ImageFormat ImageFormat = System.Drawing.Imaging.ImageFormat.Jpeg;
        /// <summary>
        /// Private, so the class is used only through its static methods.
        /// </summary>
        private WaterImageHelper()
        {
        }
        /// <summary>
        /// 往图片上画图
        /// </summary>
        /// <param name="sourceName">源图片地址</param>
        /// <param name="waterName">水印图片地址</param>
        /// <param name="alpha">点位图透明度0.0~1.0</param>
        /// <param name="position">水印位置</param>
        /// <returns>返回新的图片地址</returns>
        public static string DrawImage(string sourceName, string waterName, float alpha = 0.5f, ImagePosition position = ImagePosition.RightBottom)
        {
            // Empty paths or zero opacity return the source path unchanged and write nothing. A
            // null path is not caught here and ends in FileNotFoundException, because File.Exists
            // returns false for null.
            if (sourceName == string.Empty || waterName == string.Empty || alpha == 0)
            {
                return sourceName;
            }
            if (!File.Exists(sourceName))
            {
                throw new FileNotFoundException(sourceName + "找不到");
            }
            if (!File.Exists(waterName))
            {
                throw new FileNotFoundException(waterName + "找不到");
            }
            string[] Extension = new string[] { ".jpeg", ".jpg", ".png" };
            // Extensions are compared lowercased, so .JPG passes; any other type throws
            // FileNotFoundException.
            if (!Extension.Contains(Path.GetExtension(sourceName).ToLower()) || !Extension.Contains(Path.GetExtension(waterName).ToLower()))
            {
                throw new FileNotFoundException(sourceName + "不是图片");
            }
            // 把临摹图片画到原图上，产生新图片
            Image sourcebmp = Image.FromFile(sourceName);
            int sWidth = sourcebmp.Width;
            int sHeight = sourcebmp.Height;

            // The copy keeps the source's size, pixel format and resolution, so the saved result
            // matches the original's dimensions.
            Bitmap newBitmap = new Bitmap(sWidth, sHeight, sourcebmp.PixelFormat);
            newBitmap.SetResolution(sourcebmp.HorizontalResolution, sourcebmp.VerticalResolution);
            Graphics newGraphic = Graphics.FromImage(newBitmap);

            Bitmap waterImgTmp = new Bitmap(waterName);
            int wWidth = waterImgTmp.Width;
            int wHeight = waterImgTmp.Height;

            newGraphic.SmoothingMode = SmoothingMode.AntiAlias;
            Rectangle r = new Rectangle(0, 0, sWidth, sHeight);
            newGraphic.DrawImage(sourcebmp, r, 0, 0, sWidth, sHeight, GraphicsUnit.Pixel);

            // The watermark goes onto this second bitmap, copied from the composed one, and this
            // copy is the one that gets saved.
            Bitmap newImage = new Bitmap(newBitmap);
            newImage.SetResolution(sourcebmp.HorizontalResolution, sourcebmp.VerticalResolution);
            Graphics imageGraph = Graphics.FromImage(newImage);

            ImageAttributes imageAttributes = new ImageAttributes();
            ColorMap colorMap = new ColorMap();
            // Pure opaque green pixels in the watermark are remapped to fully transparent, so that
            // color serves as a cut-out key.
            colorMap.OldColor = Color.FromArgb(255, 0, 255, 0);
            colorMap.NewColor = Color.FromArgb(0, 0, 0, 0);
            ColorMap[] remapTable = { colorMap };
            imageAttributes.SetRemapTable(remapTable, ColorAdjustType.Bitmap);

            // This is the identity matrix except for the alpha scale: with alpha 0.5 an opaque
            // watermark pixel is drawn at half opacity.
            float[][] colorMatrixElements = { 
                                                new float[]{1.0f,  0.0f,  0.0f,  0.0f, 0.0f},
                                                new float[]{0.0f,  1.0f,  0.0f,  0.0f, 0.0f},
                                                new float[]{0.0f,  0.0f,  1.0f,  0.0f, 0.0f},
                                                new float[]{0.0f,  0.0f,  0.0f,  alpha, 0.0f},//注意此处，那个是矩阵的下标为[3][3]的参数 设置白色透明度  
                                                new float[]{0.0f,  0.0f,  0.0f,  0.0f, 1.0f}
                                            };

            ColorMatrix colorMatrix = new ColorMatrix(colorMatrixElements);
            imageAttributes.SetColorMatrix(colorMatrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);
            // 计算位置
            int xPosOfWm;
            int yPosOfWm;
            // The coordinates are the watermark's top-left corner. For an 800x600 source, a
            // 200x100 mark and ImageBorder 0, RightBottom gives (600,500), Center gives (300,250)
            // and BottomMiddle gives (300,500). Any other value falls back to bottom-left.
            switch (position)
            {
                case ImagePosition.BottomMiddle:
                    xPosOfWm = (sWidth - wWidth) / 2;
                    yPosOfWm = sHeight - wHeight - ImageBorder;
                    break;
                case ImagePosition.Center:
                    xPosOfWm = (sWidth - wWidth) / 2;
                    yPosOfWm = (sHeight - wHeight) / 2;
                    break;
                case ImagePosition.LeftBottom:
                    xPosOfWm = ImageBorder;
                    yPosOfWm = sHeight - wHeight - ImageBorder;
                    break;
                case ImagePosition.LeftTop:
                    xPosOfWm = ImageBorder;
                    yPosOfWm = ImageBorder;
                    break;
                case ImagePosition.RightTop:
                    xPosOfWm = sWidth - wWidth - ImageBorder;
                    yPosOfWm = ImageBorder;
                    break;
                case ImagePosition.RightBottom:
                    xPosOfWm = sWidth - wWidth - ImageBorder;
                    yPosOfWm = sHeight - wHeight - ImageBorder;
                    break;
                case ImagePosition.TopMiddle:
                    xPosOfWm = (sWidth - wWidth) / 2;
                    yPosOfWm = ImageBorder;
                    break;
                default:
                    xPosOfWm = ImageBorder;
                    yPosOfWm = sHeight - wHeight - ImageBorder;
                    break;
            }
            // The source is no longer needed once its size and pixels are copied; disposing it
            // releases the file lock that Image.FromFile holds.
            sourcebmp.Dispose();
            r = new Rectangle(xPosOfWm, yPosOfWm, wWidth, wHeight);
            imageGraph.DrawImage(waterImgTmp, r, 0, 0, wWidth, wHeight, GraphicsUnit.Pixel, imageAttributes);

            sourcebmp = newImage;
            newGraphic.Dispose();
            imageGraph.Dispose();

            // The file is saved in the source's directory under a name from
            // CommonHelper.GenToken(), so the original file is left untouched.
            string filePath = System.IO.Directory.GetParent(sourceName) + @"/" + CommonHelper.GenToken() + "." + ImageFormat.ToString().ToLower();

            try
            {
                // A failed save is only handed to LogHelper.Error. The path is still returned, so
                // callers cannot tell from the result whether the file exists.
                sourcebmp.Save(filePath, ImageFormat);
            }
            catch (Exception ex)
            {
                LogHelper.Error("合并图片水印时异常，sourceName:\"" + sourceName + "\"，waterName:\"" + waterName + "\"", ex);
            }
            sourcebmp.Dispose();
            waterImgTmp.Dispose();
            return filePath;
        }
        /// <summary>
        /// 在图片上生成文字水印
        /// </summary>
        /// <param name="sourceName">源图片全名</param>
        /// <param name="color">水印文字颜色</param>
        /// <param name="phWidth">图片的实际宽度</param>
        /// <param name="phHeight">图片的实际高度</param>
        /// <param name="waterWord">水印文字</param>
        /// <param name="fontFamily">字体系列</param>
        /// <param name="style">文字样式</param>
        /// <param name="position">水印位置</param>
        /// <returns>返回带水印的文件名</returns>
        public static string DrawWords(string sourceName, Color color, ref int phWidth, ref int phHeight, string waterWord = "示例水印", FontFamilys fontFamily = FontFamilys.微软雅黑, FontStyle style = FontStyle.Regular, ImagePosition position = ImagePosition.RightBottom, int fontSize = 0)
        {
            // An empty path or empty text returns the source path and leaves phWidth and phHeight
            // as the caller passed them.
            if (sourceName == string.Empty || waterWord == string.Empty)
            {
                return sourceName;
            }
            string[] Extension = new string[] { ".jpeg", ".jpg", ".png" };
            if (!File.Exists(sourceName))
            {
                throw new FileNotFoundException(sourceName + "找不到");
            }
            if (!Extension.Contains(Path.GetExtension(sourceName).ToLower()))
            {
                throw new FileNotFoundException(sourceName + "不是图片");
            }

            // 把临摹图片画到原图上，产生新图片
            Image sourcebmp = Image.FromFile(sourceName);
            // The ref parameters act as outputs: their incoming values are overwritten with the
            // source's pixel size.
            phWidth = sourcebmp.Width;
            phHeight = sourcebmp.Height;

            // Graphics.FromImage cannot draw on indexed-color bitmaps, so such sources are copied
            // into 32-bit ARGB instead of keeping their format.
            Bitmap newBitmap = new Bitmap(phWidth, phHeight, (sourcebmp.PixelFormat & PixelFormat.Indexed) != 0 ? PixelFormat.Format32bppArgb : sourcebmp.PixelFormat);
            newBitmap.SetResolution(sourcebmp.HorizontalResolution, sourcebmp.VerticalResolution);
            Graphics newGraphic = Graphics.FromImage(newBitmap);

            newGraphic.SmoothingMode = SmoothingMode.AntiAlias;
            Rectangle r = new Rectangle(0, 0, phWidth, phHeight);
            newGraphic.DrawImage(sourcebmp, r, 0, 0, phWidth, phHeight, GraphicsUnit.Pixel);

            // 设置文字大小
            int[] sizes = new int[] { 14, 12, 10, 8, 6, 4 };
            Font crFont = null;
            SizeF crSize = new SizeF();
            // With fontSize 0 the sizes are tried from 14 down to 4, keeping the first whose
            // measured width is under the image width; if none fits, the loop ends on 4. For a 100
            // px image where the text measures 120 at size 14 and 95 at size 12, size 12 is used.
            if (fontSize == 0)
            {
                for (int i = 0; i < 6; i++)
                {
                    // 创建字体对象
                    crFont = new Font(fontFamily.ToString(), sizes[i], style);

                    // 为字符串生成图形表示形式
                    crSize = newGraphic.MeasureString(waterWord, crFont);

                    if ((ushort)crSize.Width < (ushort)phWidth)
                        break;
                }
            }
            else
            {
                crFont = new Font(fontFamily.ToString(), fontSize, style);
                crSize = newGraphic.MeasureString(waterWord, crFont);
            }

            // Despite their names, these hold the measured text height and the measured text
            // width.
            float yPixlesFromBottom = crSize.Height;
            float xCenterOfImg = crSize.Width;
            //定文字水印位置
            float xPosOfWm;
            float yPosOfWm;
            // The text is drawn center-aligned, so x is the horizontal middle of the string and y
            // is its top. With phWidth 800 and a text width of 200, RightBottom gives x 700, so
            // the text spans 600 to 800. phWidth / 2 is integer division, so 801 becomes 400.
            switch (position)
            {
                case ImagePosition.BottomMiddle:
                    xPosOfWm = phWidth / 2;
                    yPosOfWm = phHeight - yPixlesFromBottom - ImageBorder;
                    break;
                case ImagePosition.Center:
                    xPosOfWm = phWidth / 2;
                    yPosOfWm = phHeight / 2;
                    break;
                case ImagePosition.RightBottom:
                    xPosOfWm = phWidth - xCenterOfImg / 2;
                    yPosOfWm = phHeight - yPixlesFromBottom - ImageBorder;
                    break;
                case ImagePosition.RightTop:
                    xPosOfWm = phWidth - xCenterOfImg / 2 - ImageBorder;
                    yPosOfWm = yPixlesFromBottom / 2 + ImageBorder;
                    break;
                case ImagePosition.LeftTop:
                    xPosOfWm = xCenterOfImg / 2 + ImageBorder;
                    yPosOfWm = yPixlesFromBottom / 2 + ImageBorder;
                    break;
                case ImagePosition.LeftBottom:
                    xPosOfWm = xCenterOfImg / 2 + ImageBorder;
                    yPosOfWm = phHeight - yPixlesFromBottom - ImageBorder;
                    break;
                case ImagePosition.TopMiddle:
                    xPosOfWm = phWidth / 2;
                    yPosOfWm = yPixlesFromBottom / 2 + ImageBorder;
                    break;
                default:
                    xPosOfWm = xCenterOfImg;
                    yPosOfWm = phHeight - yPixlesFromBottom - ImageBorder;
                    break;
            }
            sourcebmp.Dispose();

            StringFormat strFormat = new StringFormat();
            // 定义了居中对齐
            strFormat.Alignment = StringAlignment.Center;

            //后影
            SolidBrush semiTransBrush2 = new SolidBrush(color);
            // The first pass is offset one pixel right and down, and the second is drawn at the
            // exact point on top of it; both use the same color.
            newGraphic.DrawString(waterWord,
                          crFont,
                          semiTransBrush2,
                          new PointF(xPosOfWm + 1, yPosOfWm + 1), strFormat);

            //前影
            SolidBrush semiTransBrush = new SolidBrush(color);
            newGraphic.DrawString(waterWord,
                          crFont,
                          semiTransBrush,
                          new PointF(xPosOfWm, yPosOfWm), strFormat);

            sourcebmp = newBitmap;
            newGraphic.Dispose();

            // The output name is the source name prefixed with temp, in the same folder:
            // photos/cat.png becomes photos/tempcat with the format's extension. Any earlier
            // output is deleted first, so repeated calls overwrite one file.
            string filePath = System.IO.Directory.GetParent(sourceName) + @"/temp" + Path.GetFileNameWithoutExtension(sourceName) + "." + ImageFormat.ToString().ToLower();
            if (File.Exists(filePath))
            {
                File.Delete(filePath);
            }
            try
            {
                sourcebmp.Save(filePath, ImageFormat);
            }
            catch (Exception ex)
            {
                LogHelper.Error("文字合并图片水印时异常，sourceName:\"" + sourceName + "\"", ex);
            }
            sourcebmp.Dispose();
            return filePath;
        }

        /// <summary>
        /// 生成缩略图
        /// </summary>
        /// <param name="sourceFile">源图路径（绝对路径）</param>
        /// <param name="desFile">缩略图路径（绝对路径）</param>
        /// <param name="dHeight">缩略图高度</param>
        /// <param name="dWidth">缩略图宽度</param>
        /// <param name="flag">压缩质量 范围（0-100）</param>
        /// <returns>生成缩略图是否成功</returns>
        public static bool GetPicThumbnail(string sourceFile, string desFile, int dHeight, int dWidth, int flag = 100)
        {
            // The source is loaded outside the try, so a missing or unreadable file throws instead
            // of returning false.
            System.Drawing.Image img = System.Drawing.Image.FromFile(sourceFile);
            ImageFormat format = img.RawFormat;
            int destWidth = 0;
            int destHeight = 0;
            System.Drawing.Size desSize = new System.Drawing.Size(img.Width, img.Height);
            // Only images larger than the box are scaled, and the aspect ratio is kept by
            // cross-multiplying. For a 1000x500 source in a 200x200 box, 1000*200 > 500*200, so
            // the width becomes 200 and the height 200*500/1000 = 100. Smaller images keep their
            // own size.
            if (desSize.Width > dWidth || desSize.Height > dHeight)//宽或高大于模版
            {
                if ((desSize.Width * dHeight) > (desSize.Height * dWidth))
                {
                    destWidth = dWidth;
                    destHeight = (dWidth * desSize.Height) / desSize.Width;
                }
                else
                {
                    destHeight = dHeight;
                    destWidth = (desSize.Width * dHeight) / desSize.Height;
                }
            }
            else//否则显示原图
            {
                destWidth = desSize.Width;
                destHeight = desSize.Height;
            }
            // The canvas is always dWidth x dHeight, filled with light gray, and the image is
            // centered on it; in the 1000x500 example it is drawn at (0,50).
            Bitmap newImg = new Bitmap(dWidth, dHeight);
            Graphics g = Graphics.FromImage(newImg);
            g.Clear(Color.FromArgb(238, 238, 238));
            g.CompositingQuality = CompositingQuality.HighQuality;

            g.SmoothingMode = SmoothingMode.HighQuality;
            g.InterpolationMode = InterpolationMode.HighQualityBicubic;

            g.DrawImage(img, new Rectangle((dWidth - destWidth) / 2, (dHeight - destHeight) / 2, destWidth, destHeight), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel);

            g.Dispose();
            //以下代码为保存图片时，设置压缩质量
            EncoderParameters encoderParams = new EncoderParameters();
            long[] quality = new long[1];
            quality[0] = flag;
            EncoderParameter encoderParam = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, quality);
            encoderParams.Param[0] = encoderParam;
            try
            {
                //获得包含有关内置图像编码解码器的信息的ImageCodecInfo 对象。
                ImageCodecInfo[] arrayICI = ImageCodecInfo.GetImageEncoders();
                ImageCodecInfo jpegICIinfo = null;
                for (int x = 0; x < arrayICI.Length; x++)
                {
                    // Picks the first encoder whose description is JPEG. If there is none, the
                    // image is saved in the source's raw format and the quality setting is not
                    // applied.
                    if (arrayICI[x].FormatDescription.Equals("JPEG"))
                    {
                        jpegICIinfo = arrayICI[x];
                        break;
                    }
                }
                if (jpegICIinfo != null)
                {
                    newImg.Save(desFile, jpegICIinfo, encoderParams);
                }
                else
                {
                    newImg.Save(desFile, format);
                }
                return true;
            }
            catch (System.Exception ex)
            {
                // Save errors are handed to LogHelper.Error and reported as false; the finally
                // block disposes both images on every path through the try.
                LogHelper.Error("图片生成缩略图失败.sourceFile:\"" + sourceFile + "\",desFile:\"" + desFile + "\"", ex); 
                return false;
            }
            finally
            {
                img.Dispose();
                newImg.Dispose();
            }

        }
    }
}
