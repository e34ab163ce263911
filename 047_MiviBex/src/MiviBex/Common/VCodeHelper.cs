/*
 * Creates random captcha strings and renders a code as an image, taking every random value from
 * Next, which reduces four bytes from a shared cryptographic generator. GenerateImage draws three
 * random arcs over the background. It then renders each character into a static 40x40 scratch
 * bitmap with a random rotation and font, and copies that onto the canvas at an advancing x
 * offset. The scratch bitmap and rotation matrix are shared across calls, so the per-character
 * step runs inside a lock on the scratch bitmap.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System;
using System.Security.Cryptography;
using System.Linq;
using System.Text;

namespace MiviBex.Common
{
    /// <summary>
    /// 验证码类
    /// 最好使用JPG的图片格式
    /// </summary>
    public class VCodeHelper
    {
        //随机数种子
        private static byte[] seedbuffer = new byte[4];
        //随机种子生成器
        private static RNGCryptoServiceProvider seed = new RNGCryptoServiceProvider();
        //矩阵
        private static Matrix matrix = new Matrix();
        //参考位图
        private static Bitmap tempbmp = new Bitmap(40, 40);
        //字体 
        private static Font[] fonts = {
			new Font(new FontFamily("Arial"), 16 + Next(3), FontStyle.Regular),
			new Font(new FontFamily("Comic Sans MS"), 16 + Next(3), FontStyle.Regular),
			new Font(new FontFamily("Gungsuh"), 16 + Next(3), FontStyle.Regular),
			new Font(new FontFamily("Times New Roman"), 16 + Next(3), FontStyle.Regular)
		};
        //验证码字符种子组
        private static string[] vcodechars = new string[]{ "a", "b", "d", "e", "f", "g", "h", "k", "m", "p", "q", "r", "s", "t", "u", "v", "x", "y", "z", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "D", "E", "F", "G", "H", "J", "K", "M", "P","Q","R","S","T","U","V","X","Y","Z"};

        //根据单个最大值计算随机数种子
        private static int Next(int max)
        {
            // Reduces a random Int32 modulo max + 1 and takes the absolute value, giving 0..max
            // inclusive, so Next(3) yields 0 to 3. The static font array calls this during type
            // initialization, which works because seedbuffer and seed are declared, and so
            // initialized, above it.
            seed.GetBytes(seedbuffer);
            int result = BitConverter.ToInt32(seedbuffer, 0);
            result %= max + 1;
            if (result < 0) result = -result;
            return result;
        }
        //根据范围计算随机数种子
        private static int Next(int min, int max)
        {
            // Shifts 0..(max - min) up by min, so Next(-100, 100) yields -100..100 inclusive.
            return Next(max - min) + min;
        }

        /// <summary>
        /// 获得验证码图片
        /// </summary>
        /// <param name="code">验证码</param>
        /// <param name="width">宽度，不小于验证码字符串长度x20像素</param>
        /// <param name="height">高度，不小于验证码字符串长度x20像素</param>
        /// <param name="bgcolor">背景色</param>
        /// <param name="textcolor">字体颜色</param>
        /// <returns>验证码图片信息</returns>
        public static VerifyImageInfo GenerateImage(string code, int width, int height, Color bgcolor, int textcolor)
        {
            VerifyImageInfo imageInfo = new VerifyImageInfo();
            imageInfo.ImageFormat = ImageFormat.Jpeg;
            imageInfo.ContentType = "image/jpeg";

            width = 120;
            height = 40;

            Bitmap bitmap = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            Graphics g = Graphics.FromImage(bitmap);
            g.SmoothingMode = SmoothingMode.HighSpeed;
            g.Clear(bgcolor);
            // With textcolor 2 each arc color channel moves from 0..50 up to 60..110; the glyphs
            // themselves are always drawn in black.
            int nTextColor = textcolor == 2 ? 60 : 0;

            //生成字体前影
            Pen pen = new Pen(Color.FromArgb(Next(50) + nTextColor, Next(50) + nTextColor, Next(50) + nTextColor), 1);
            SolidBrush brush = new SolidBrush(Color.FromArgb(Next(100), Next(100), Next(100)));
            //5,随机画弧线图形组合成背景
            int i;
            for (i = 0; i < 3; i++)
            {
                // Each arc's box starts up to 10 px either side of the origin and is 10..width+10
                // wide and 10..height+10 high, with a start angle of -100..100 and a sweep of
                // -200..200 degrees.
                g.DrawArc(pen, Next(20) - 10, Next(20) - 10, Next(width) + 10,
                    Next(height) + 10, Next(-100, 100), Next(-200, 200));
            }
            //6,生成字体图形
            lock (tempbmp)
            {
            Graphics gtemp = Graphics.FromImage(tempbmp);
            float InValue = -18;
            for (i = 0; i < code.Length; i++)
            {
                matrix.Reset();
                // The rotation is -25..25 degrees around a point between (7,7) and (10,10) of the
                // scratch bitmap; the matrix is reset first because it is reused across characters
                // and calls.
                matrix.RotateAt(Next(50) - 25, new PointF(Next(3) + 7, Next(3) + 7));
                gtemp.Clear(Color.Transparent);
                gtemp.Transform = matrix;
                brush.Color = Color.Black;
                // Starting from -18, each character moves 18 to 23 px right, so the first lands at
                // x 0..5 and the second at 18..28.
                InValue = InValue + 18 + Next(5);
                PointF PotValue = new PointF(InValue, 2);
                // Next(fonts.Length - 1) is 0..3, which covers all four fonts.
                gtemp.DrawString(code[i].ToString(), fonts[Next(fonts.Length - 1)], brush, new PointF(0, 0));
                gtemp.ResetTransform();
                g.DrawImage(tempbmp, PotValue);
            }
            brush.Dispose();
            g.Dispose();
            gtemp.Dispose();
            }

            imageInfo.Image = bitmap;
            return imageInfo;
        }

        /// <summary>
        /// 获取随即数字与随机字母组合字符串
        /// </summary>
        /// <param name="len">字符串长度</param>
        /// <returns>随机字符串</returns>
        public static string CreateAuthStr(int len, bool OnlyNum)
        {
            int rand;
            var authstr = new StringBuilder();
            for (int i = 0; i < len; i++)
            {
                if (!OnlyNum)
                {
                    // Next(46) spans every index of the 47-entry array.
                    rand = Next(vcodechars.Length - 1);
                }
                else
                {
                    // Indexes 19..26 hold the digits 2..9.
                    rand = Next(19, 26);
                }
                authstr.Append(vcodechars[rand]);
            }
            return authstr.ToString();
        }
    }
}
