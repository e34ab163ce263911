/*
 * Writes raw bytes to a file and builds fixed-size JPEG thumbnails. CreateThumbImage loads the
 * source, CompressImageBySize shrinks it to fit inside width by height while keeping its aspect
 * ratio, and AddBackGround centres the result on a light-gray canvas of exactly that size before
 * it is saved at JPEG quality 90. Each step swaps in a new Bitmap through its ref parameter and
 * disposes the one it replaces, so only the final bitmap is left for CreateThumbImage's finally
 * block to dispose. CutImage is a separate centre-crop helper that this pipeline does not call.
 */
using System;
using System.Text;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
namespace MiviBex.Common
{
    /// <summary>
    /// 图片操作类
    /// </summary>
    public class ImageHelper
    {
        /// <summary>
        /// 把byte[]保存成图片
        /// </summary>
        /// <param name="picArr">图片的流</param>
        /// <param name="fileName">mapPath+文件名.后缀名</param>
        /// <returns></returns>
        public static bool SaveFile(byte[] picArr, string fileName)
        {
            bool isTrue = true;
            try
            {
                // An existing file is deleted first, and any exception from deleting, creating or
                // writing is reported as false.
                if (File.Exists(fileName))
                {//如果文件存在则删除
                    File.Delete(fileName);
                }

                FileStream fs = File.Create(fileName);
                fs.Write(picArr, 0, picArr.Length);
                fs.Close();

            }
            catch
            {
                isTrue = false;
            }
            return isTrue;
        }

        /// <summary> 
        /// 缩放图片 如果多余的部分留下来 根据size生成一个新的图片
        /// </summary> 
        /// <param name="srcName">原始图片名称</param> 
        /// <param name="thumbName">需要创建的新图片名称</param> 
        /// <param name="width">新图片宽度</param> 
        /// <param name="height">新图片高度</param> 
        /// <returns>是否创建成功</returns> 
        public static bool CreateThumbImage(string srcName, string thumbName, int width, int height, ref string msg)
        {
            System.Drawing.Image imgsrc = null;
            System.Drawing.Bitmap bmpnew = null;
            bool isok = true;

            try
            {
                //设置jpg的质量
                EncoderParameters ep = new EncoderParameters();
                long[] qy = new long[1];
                qy[0] = 90;
                EncoderParameter eParam = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, qy);
                ep.Param[0] = eParam;
                ImageCodecInfo[] arrayici = ImageCodecInfo.GetImageEncoders();

                //获得包含有关内置图像编码解码器的信息的ImageCodecInfo 对象.
                ImageCodecInfo jpegiC = null;
                // The JPEG encoder is found by its FormatDescription, and the loop stops at the
                // first match.
                for (int x = 0; x < arrayici.Length; x++)
                {
                    if (arrayici[x].FormatDescription.Equals("JPEG"))
                    {
                        jpegiC = arrayici[x];
                        break;
                    }
                }
                //读取原图 
                imgsrc = System.Drawing.Image.FromFile(srcName);
                // The pixels are copied into a new Bitmap so it can be resized and replaced
                // independently. The source image keeps its file locked until it is disposed in
                // finally.
                bmpnew = new Bitmap(imgsrc);

                //指定大小的值为0 时 按原图大小缩放
                if (width == 0 && height == 0)
                {
                    width = bmpnew.Width;
                    height = bmpnew.Height;
                }
                CompressImageBySize(ref bmpnew, width, height);
                AddBackGround(ref bmpnew, width, height);

                //先创建文件存储夹 后删除旧文件
                string dir = thumbName.Substring(0, thumbName.LastIndexOf(Path.DirectorySeparatorChar) + 1);
                FileHelper.CreateDirectory(dir);
                FileHelper.DeleteFile(thumbName);
                bmpnew.Save(thumbName, jpegiC, ep);
            }
            catch (Exception ex)
            {
                isok = false;
                // msg is written only on failure and keeps the caller's value on success.
                msg = ex.Message;
            }
            finally
            {
                if (bmpnew != null)
                    bmpnew.Dispose();
                if (imgsrc != null)
                    imgsrc.Dispose();
            }
            return isok;
        }

        /// <summary>
        /// 固定大小的截图,截完居中
        /// </summary>
        /// <param name="image"></param>
        /// <param name="width"></param>
        /// <param name="height"></param>
        public static void CutImage(ref Image image, int width, int height)
        {
            // When the image is smaller than the target in either dimension, it is returned
            // unchanged.
            if (image.Width < width || image.Height < height)
            {
                return;
            }
            Bitmap bitmap = new Bitmap(width, height);
            using (Graphics gra = Graphics.FromImage(bitmap))
            {

                gra.Clear(Color.Transparent);
                gra.SmoothingMode = SmoothingMode.HighQuality;
                gra.InterpolationMode = InterpolationMode.HighQualityBicubic;
                gra.CompositingQuality = CompositingQuality.HighQuality;
                // Offsets are zero or negative here, so drawing at half of them keeps the centre.
                // For example, 300x200 into 200x200 gives xd=-100, draws at (-50,0), and keeps the
                // middle 200 columns.
                int xd = width - image.Width;
                int yd = height - image.Height;
                gra.DrawImage(image, new Rectangle(xd / 2, yd / 2, image.Width, image.Height));//把bit绘到b 指定的坐标
            }
            image = bitmap;
        }
        /// <summary>
        /// 按比例缩放
        /// </summary>
        /// <param name="image"></param>
        /// <param name="width">最大宽度限制</param>
        /// <param name="height">最大高度限制</param>
        private static void CompressImageBySize(ref Bitmap image, int width, int height)
        {
            // Only shrinks: an image already inside the box passes through unchanged.
            if (image.Width > width || image.Height > height)
            {
                int tempWidth = 0;
                int tempHeight = 0;

                // Compares aspect ratios to pick the limiting side. For example, 800x400 into
                // 200x200 gives 0.5 < 1, so the width is limited to 200 and the height becomes
                // 400*200/800 = 100; the integer division truncates.
                if ((double)image.Height / (double)image.Width < (double)height / (double)width)
                {//靠宽度缩小
                    tempWidth = image.Width > width ? width : image.Width;
                    tempHeight = image.Height * tempWidth / image.Width;
                }
                else
                {//靠高度缩小
                    tempHeight = image.Height > height ? height : image.Height;
                    tempWidth = image.Width * tempHeight / image.Height;
                }

                Size imgSize = new Size(tempWidth, tempHeight);

                // The Bitmap constructor already scales the image, and the image is then redrawn
                // onto it with high-quality bicubic settings.
                Bitmap smallImg = new Bitmap(image, imgSize);//新的Bitmap
                //操作新图片
                Graphics gra = Graphics.FromImage(smallImg);

                gra.Clear(Color.Transparent);
                gra.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;  //设置高质量插值法 
                gra.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;       //设置高质量,低速度呈现平滑程度  
                gra.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;

                gra.DrawImage(image, new Rectangle(0, 0, imgSize.Width, imgSize.Height), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel);
                //释放资源
                gra.Dispose();

                image.Dispose();
                image = smallImg;
            }
        }

        /// <summary>
        /// 加背景色 因为image的尺寸没有需要的尺寸大
        /// </summary>
        /// <param name="image"></param>
        /// <param name="width">需要达到的宽度</param>
        /// <param name="height">需要达到的高度</param>
        private static void AddBackGround(ref Bitmap image, int width, int height)
        {
            // Only an exact size match skips the padding, so any smaller image is enlarged to the
            // full canvas.
            if (image.Width == width && image.Height == height)
            {
                return;
            }
            Bitmap bitmap = new Bitmap(width, height);
            Graphics graphics = Graphics.FromImage(bitmap);
            graphics.Clear(Color.Transparent);
            graphics.SmoothingMode = SmoothingMode.HighQuality;
            graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
            graphics.CompositingQuality = CompositingQuality.HighQuality;
            int xd = width - image.Width;
            int yd = height - image.Height;
            // The gray fill replaces the transparent clear, so the padding shows as light gray in
            // the saved JPEG.
            graphics.FillRectangle(Brushes.LightGray, new Rectangle(0, 0, width, height));
            // Centres the image inside the canvas. For example, 200x100 on 200x200 gives yd=100
            // and draws at (0,50); for an odd difference, the extra pixel of padding falls on the
            // bottom or right.
            graphics.DrawImage(image, new Rectangle(xd / 2, yd / 2, image.Width, image.Height));//把bit绘到b 指定的坐标
            graphics.Dispose();
            image.Dispose();
            image = bitmap;
        }
    }

}
