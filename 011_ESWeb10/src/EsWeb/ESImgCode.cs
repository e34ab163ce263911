/*
 * Creates a short random verification code and renders it as a small GIF image. Callers set the
 * optional write-only properties, call CreateImg, and then read Code to store the expected answer;
 * Code stays null until CreateImg has run. Each CreateImg call gets a new code from GetRandomCode
 * and returns a new stream positioned at its start, which the caller then owns.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace EsWeb
{
    /// <summary>
    /// 验证码类
    /// </summary>
    public class ESImgCode
    {
        #region "Private variants"

        private const int miFontSize = 12;
        /// <summary>
        /// The default image width is the character count times this value, so 4 characters give 48
        /// pixels.
        /// </summary>
        private const int miConstWidthDegree = 12;  //这是验证码位数乘数为每位宽度
        private const int miConstHeight = 20;           //验证码的高度
        private int miWidth;
        private int miHeight = ESImgCode.miConstHeight;
        private string msCode;                //验证码

        private int miCharNum = 4;          //生成验证码个数
        private int miCharMode = 1;         //验证码模式
        private string msFont = "Arial";     //字体

        #endregion

        #region "Public properties"

        /// <summary>
        /// 字符个数，范围2-8
        /// </summary>
        public int CharNum
        {
            set { miCharNum = value; }
        }

        /// <summary>
        ///  1：数字模式 2：字符模式 其它：数字加字符模式
        /// </summary>
        public int CharMode
        {
            set { miCharMode = value; }
        }

        /// <summary>
        /// 设置 字符字体
        /// </summary>
        public string Font
        {
            set { msFont = value; }
        }

        /// <summary>
        /// 图片宽度， 如果不设，则用默认宽度判断 为 字符数*每个字符宽度
        /// </summary>
        public int ImgWidth
        {
            set { miWidth = value; }
        }

        /// <summary>
        /// 图片高度，默认20
        /// </summary>
        public int ImgHeight
        {
            set { miHeight = value; }
        }

        /// <summary>
        /// 返回随机字符串 将它存在 session 或 cookie 中
        /// </summary>
        public string Code
        {
            get
            {
                return msCode;
            }
        }

        #endregion

        #region "Methods"

        /// <summary>
        /// 生成验证码图片 Returns: 图片对象 MemoryStream
        /// </summary>
        public MemoryStream CreateImg()
        {
            // A count outside 2..8 is reset to 4 and stored back, so later CreateImg calls keep 4
            // even if CharNum is never set again.
            if (miCharNum < 2 || miCharNum > 8) { miCharNum = 4; }
            msCode = GetRandomCode();
            // The computed width is written back into miWidth, so after the first call the width
            // no longer follows CharNum. Setting CharNum to 6 later still draws 48 pixels unless
            // ImgWidth is set.
            if (miWidth <= 0) { miWidth = miCharNum * miConstWidthDegree; }
            if (miHeight <= 0) { miHeight = miConstHeight; }
            Bitmap Img = new Bitmap(miWidth, miHeight);
            Graphics g = Graphics.FromImage(Img);
            g.Clear(Color.White);
            Font codeFont = new Font(msFont, miFontSize);
            Rectangle baseRec = new Rectangle(0, 0, Img.Width, Img.Width);
            LinearGradientBrush baseBrush = new LinearGradientBrush(baseRec, Color.Blue, Color.Purple, 1.2f, true);
            g.DrawString(msCode, codeFont, baseBrush, 2, 2);
            g.DrawRectangle(new Pen(Color.SaddleBrown), 0, 0, Img.Width - 1, Img.Height - 1);
            MemoryStream MemS = new MemoryStream();
            Img.Save(MemS, ImageFormat.Gif);
            g.Dispose();
            Img.Dispose();
            // Rewinds the stream so the caller can copy or send it from the first byte without
            // seeking.
            MemS.Position = 0;
            return MemS;
        }

        /// <summary>
        /// 返回随机字符串
        /// </summary>
        internal string GetRandomCode() //取随机码
        {
            string RandomStr = "";

            //判断取数范围
            string Str = "";
            // CharMode 1 draws from the 10 digits and 2 from 46 letters; any other value draws
            // from all 56 characters. The letter sets leave out l, o, x, I, O and X.
            switch (miCharMode)
            {
                case 1:     //数字模式
                    Str = "0123456789";
                    break;
                case 2:
                    Str = "abcdefghijkmnpqrstuvwyzABCDEFGHJKLMNPQRSTUVWYZ";
                    break;
                default:
                    Str = "0123456789abcdefghijkmnpqrstuvwyzABCDEFGHJKLMNPQRSTUVWYZ";
                    break;
            }
            //根据要生成的验证码位数随机生成验证码               
            using (RandomNumberGenerator RandomNum = RandomNumberGenerator.Create())
            {
                byte[] buffer = new byte[4];
                for (int i = 0; i < miCharNum; i++)
                {
                    RandomNum.GetBytes(buffer);
                    // Four cryptographically random bytes form an unsigned integer that is reduced
                    // modulo the set length. For example, 123 modulo 10 gives index 3, which is
                    // the character "3" in digit mode.
                    int index = (int)(BitConverter.ToUInt32(buffer, 0) % (uint)Str.Length);
                    RandomStr = RandomStr + Str.Substring(index, 1);
                }
            }
            return RandomStr;
        }

        #endregion
    }
}
