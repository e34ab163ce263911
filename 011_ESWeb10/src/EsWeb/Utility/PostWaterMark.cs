/*
 * Carries watermark settings as a mix of public fields and auto-properties, with text defaults for
 * the word and font name.
 */
using EsWeb.Utility;
using System;

namespace EsWeb.Utility
{
public class PostWaterMark
    {
        public string Image { get; set; }
        /// <summary>
        /// 水印类型
        /// </summary>
        public int Type;
        public string Word = "水印";
        public string WordDesc = "";
        public string FontName = "宋体";
        public float FontSize;
        public string FontColor = "";
        /// <summary>
        /// Starts at 255, while FontSize, Angle, Position and every size member start at zero.
        /// </summary>
        public int Opacity = 255;
        public int Angle; //倾斜角度
        public string ImageFormat { get; set; }
        public string ImagePath { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
        public int Position; //水印位置
        public int ImgWidth;
        public int ImgHeight;
    }


}
