/*
 * Holds a sheet's watermark settings and converts them to and from a single XML element, with the
 * image carried as base64 text. FromXml reads back the attributes that ToXml writes into the
 * WaterMarking object. The static helpers encode a Bitmap as PNG or JPEG base64, decode it again,
 * or write a base64 image to a file. RefreshByDB_ marks the item as stored.
 */
using System;
using ESBasic;
using System.Xml;
using System.Drawing;
using System.IO;
using System.Drawing.Imaging;

public class ESWaterMarking : BOItem
{
    /// <summary>The watermark a sheet prints with (its print properties' Watermarking): none, its own, the company's.</summary>
    public const string CONST_NO_WATER_MARKING = "0";
    public const string CONST_CUSTOM_WATER_MARKING = "1";
    public const string CONST_SYSCOMPANY_WATER_MARKING = "2";

    #region 属性

    public string RtId = "";//关联文档ID
    internal string _RtId = "";

    public int SheetId; //工作表ID
    internal int _SheetId;

    public CESEnum_WaterMarkingUseFor UseFor;

    public WaterMarking WaterMarking = new WaterMarking();

    #endregion

    /// <summary>
    /// RtId and SheetId are copied into their underscore fields.
    /// </summary>
    internal override void RefreshByDB_()
    {
        this.ExistsInDB = true;
        this._RtId = this.RtId;
        this._SheetId = this.SheetId;
    }

    /// <summary>
    /// Attributes read with int.Parse must be present and numeric, because a missing one reads as
    /// an empty string and throws. wordDesc, imgWidth and imgHeight go through getNodeAttr with
    /// defaults, and imagePath is read only when withImagePath is set.
    /// </summary>
    public void FromXml(XmlElement x, bool withImagePath = false)
    {
        // Only "0" gives type 0; any other value, including a missing attribute, gives 1.
        this.WaterMarking.Type = x.GetAttribute("type") == "0" ? 0 : 1;
        this.WaterMarking.Word = x.GetAttribute("word");
        this.WaterMarking.WordDesc = Pubfunc.getNodeAttr(x, "wordDesc", "");
        this.WaterMarking.FontName = x.GetAttribute("fontName");
        this.WaterMarking.FontSize = int.Parse(x.GetAttribute("fontSize"));
        // fontColor is the signed ARGB integer that ToXml writes; for example, -16777216 is opaque
        // black.
        this.WaterMarking.FontColor = Color.FromArgb(int.Parse(x.GetAttribute("fontColor")));
        this.WaterMarking.Angle = int.Parse(x.GetAttribute("angle"));

        // A missing or undecodable image gives a null Image instead of an exception.
        this.WaterMarking.Image = Base64ToBitmap(x.GetAttribute("image"));

        this.WaterMarking.ImageFormat = x.GetAttribute("imageFormat");
        this.WaterMarking.Opacity = int.Parse(x.GetAttribute("opacity"));
        this.WaterMarking.Position = int.Parse(x.GetAttribute("position"));
        this.WaterMarking.ImgWidth = Pubfunc.getNodeAttr(x, "imgWidth", 0);
        this.WaterMarking.ImgHeight = Pubfunc.getNodeAttr(x, "imgHeight", 0);
        if (withImagePath)
        {
            this.WaterMarking.ImagePath = Pubfunc.getNodeAttr(x, "imagePath", "");
        }
    }

    /// <summary>
    /// Builds a detached WaterMarking element and returns its text. With no image, the image
    /// attribute is omitted, and FromXml reads that back as a null Image.
    /// </summary>
    public string ToXml(bool withImagePath = false)
    {
        XmlDocument doc = new XmlDocument();
        XmlElement x = doc.CreateElement("WaterMarking");
        x.SetAttribute("type", this.WaterMarking.Type.ToString());	  //类型（文字，图片）
        x.SetAttribute("word", this.WaterMarking.Word);                   //水印字符内容
        x.SetAttribute("wordDesc", this.WaterMarking.WordDesc);          //描述
        x.SetAttribute("fontName", this.WaterMarking.FontName);        //字体名称
        x.SetAttribute("fontSize", this.WaterMarking.FontSize.ToString());        //字号
        x.SetAttribute("fontColor", this.WaterMarking.FontColor.ToArgb().ToString());       //颜色
        x.SetAttribute("angle", this.WaterMarking.Angle.ToString());       //倾斜角度
        x.SetAttribute("position", this.WaterMarking.Position.ToString());       //位置
        if (this.WaterMarking.Image != null)
        {
            // The image is copied into a fresh Bitmap, which is disposed after encoding, and
            // ImageFormat chooses between PNG and JPEG.
            using (Bitmap f = new Bitmap(this.WaterMarking.Image))
            {
                x.SetAttribute("image", BitmapToBase64(f, this.WaterMarking.ImageFormat));   //图片
            }
        }
        x.SetAttribute("imageFormat", this.WaterMarking.ImageFormat);        //图片扩展名
        x.SetAttribute("opacity", this.WaterMarking.Opacity.ToString());          //透明度
        x.SetAttribute("imgWidth", this.WaterMarking.ImgWidth.ToString());          //图片显示宽度
        x.SetAttribute("imgHeight", this.WaterMarking.ImgHeight.ToString());        //图片显示高度
        if (withImagePath) 
        {
            x.SetAttribute("imagePath", this.WaterMarking.ImagePath);        //文件服务器路径
        }

        return x.OuterXml;
    }

    /// <summary>
    /// 图片转换成base64编码
    /// </summary>
    internal static string BitmapToBase64(Bitmap bmp, string ext)
    {
        string result = "";

        if (bmp == null)
        {
            return null;
        }
        using (MemoryStream ms = new MemoryStream())
        {
            using (Bitmap ibmp = new Bitmap(bmp))
            {
                if (ext == ".png")
                {
                    ibmp.Save(ms, ImageFormat.Png);
                }
                else
                {
                    ibmp.Save(ms, ImageFormat.Jpeg);
                }
                ibmp.Dispose();
            }
            byte[] arr = new byte[ms.Length];
            ms.Seek(0, SeekOrigin.Begin);
            ms.Read(arr, 0, (int)ms.Length);
            result = Convert.ToBase64String(arr);
            return result;
        }
    }

    /// <summary>
    /// 将base64编码的图片还原
    /// </summary>
    internal static Bitmap Base64ToBitmap(string str)
    {
        try
        {
            if (string.IsNullOrEmpty(str))
            {
                return null;
            }
            byte[] arr = Convert.FromBase64String(str);
            using (MemoryStream ms = new MemoryStream(arr))
            {
                using (Bitmap src = new Bitmap(ms))
                {
                    Bitmap bmp = new Bitmap(src);
                    return bmp;
                }
            }
        }
        catch
        {
            return null;
        }
    }

    /// <summary>
    /// Writes PNG when savePath's extension lowercases to ".png" and JPEG otherwise; empty input
    /// does nothing, and any failure is silently dropped.
    /// </summary>
    internal static void SaveBase64Image(string base64Encode, string savePath)
    {
        try
        {
            if (string.IsNullOrEmpty(base64Encode))
            {
                return;
            }
            byte[] arr = Convert.FromBase64String(base64Encode);
            using (MemoryStream ms = new MemoryStream(arr))
            {
                using (Bitmap bmp = new Bitmap(ms))
                {
                    if (bmp != null)
                    {
                        string ext = Pubfunc.GetFileExtend(savePath, true, "");
                        bmp.Save(savePath, ext.ToLower() == ".png" ? ImageFormat.Png : ImageFormat.Jpeg);
                    }
                }
            }
        }
        catch
        {
        }
    }
    
}
