using System;
using System.Drawing;
using System.Drawing.Imaging;

namespace CLESCore
{
    public static class ESThumbnail
    {
        /// <summary>
        /// 生成缩略图
        /// </summary>
        /// <param name="localImagePath">本地路径</param>
        /// <param name="thumbnailImagePath">缩略图存放位置</param>
        /// <param name="width">缩略图宽度</param>
        /// <param name="height">缩略图高度</param>
        public static void MakeThnumbnail(string localImagePath, string thumbnailImagePath, int width, int height)
        {
            if (!System.IO.File.Exists(localImagePath)) return;
            System.Drawing.Image img = System.Drawing.Image.FromFile(localImagePath);
            //华为H30-U01手机
            //横照 4569776 bytes     Width:4128 Height:3096 
            //竖照 4781892 bytes     Width:3096 Height:4128
            int IEcxWidth = width;
            int IEcyHeight = height;
            int imgWidth = img.Width;
            int imgHeight = img.Height;
            /*
             *--input--                          --output--
             *宽长|缩略比较                        修正缩略图显示大小
             *横向  横向小于横向                    IEcxWidth=img.Width*ImgH/img.Height
             *      横向小于纵向
             *纵向  纵向小于纵向  此种情况不存在   IEcyHeight=img.Height*ImgW/img.Width
             *      纵向小于横向
             */
            //修正缩略图宽度较小﹙主要是针对向上传得图片高度较小）图片来自手机默认摄像头横向拍摄﹙width>height）
            if ((long)imgWidth * height > (long)imgHeight * width)
            {
                // For images wider than the box's ratio the width fills the box and the height follows the ratio.
                // The multiplication happens before the division, which keeps the integer
                // precision.
                IEcyHeight = img.Height * width / img.Width;
            }
            //修正缩略图高度较小﹙主要是针对向上传得图片宽度较小）图片来自手机默认摄像头纵向拍摄，但不存在高度较小情况
            else
            {
                // Images whose ratio matches the box take this path too, so their height fills the box.
                IEcxWidth = img.Width * height / img.Height;
            }
            Image newImage = new System.Drawing.Bitmap(width, height);
            Graphics g = Graphics.FromImage(newImage);
            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.High;
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
            g.Clear(System.Drawing.Color.White);
            g.DrawImage(
            img, new System.Drawing.Rectangle(
            (width - IEcxWidth) / 2,  //新生成的图的左边(right)的偏移量           xLeft
             (height - IEcyHeight) / 2,   //新生成的图的上边(top)的偏移量           yTop 
             IEcxWidth,                   //新图的宽度width=cxWidth
             IEcyHeight                   //新图的高度height=cyHeight
             ), 0, 0, imgWidth, imgHeight,
            System.Drawing.GraphicsUnit.Pixel);
            // Objects are disposed only on the save path; an exception thrown before this try
            // leaves img, newImage and g undisposed.
            try
            {
                newImage.Save(thumbnailImagePath, System.Drawing.Imaging.ImageFormat.Jpeg);
            }
            catch (System.Exception e)
            {
                throw e;
            }
            finally
            {
                img.Dispose();
                newImage.Dispose();
                g.Dispose();
            }
        }
    }
}
