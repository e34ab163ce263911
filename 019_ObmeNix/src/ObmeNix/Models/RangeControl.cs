/*
 * Describes one range on a page, with its display flags, its fields as RtfControl lists and a data
 * table in Data. GetCustomContent fills bracketed placeholders in a template from row r of that
 * table, so Data must be set before it is called.
 */
using System;
using System.Collections.Generic;
using System.Web;
using ESCore3;
using System.Web.Mvc;
using System.IO;
namespace ObmeNix.Models
{
    //建立一个范围控制对象
    public class RangeControl
    {
        public int RangeId { get; set; }
        public bool Hidden { get; set; }
        public bool RangeShowTitle { get; set; }
        public string RangeTitle { get; set; }
        public Enum_RangeShowType ShowType { get; set; }

        public int TabId { get; set; }
        public System.Collections.Generic.List<RtfControl> RtfList;
        public System.Collections.Generic.List<RtfControl>[] ArrRtfList;
        public IESFormTable Data { get; set; }
        public MbList DtList { get; set; }
        public bool ShowDelete { get; set; }
        public int AutoExpend { get; set; }
        public string TitleStyle { get; set; }

        public RangeControl()
        {
            RtfList = new List<RtfControl>();
        }

        /// <summary>
        /// Placeholders look like [x.3] or [x.Name], where the part after the first dot picks a
        /// field by index or by name. For "Total: [x.3]" the split gives "Total: ", "x.3" and "",
        /// so k=1 reads field 3 of row r and every "[x.3]" is replaced by that value.
        /// </summary>
        public string GetCustomContent(string contentInnerSpec, int r)
        {
            if (string.IsNullOrEmpty(contentInnerSpec))
            {
                return "";
            }
            string sVal = contentInnerSpec;
            string s1 = contentInnerSpec.Replace(@"\.", @".").Replace(@"\[", "[");
            string[] arr = s1.Split(new string[] { "[", "]" }, StringSplitOptions.None);
            string c_value, c_source;
            int iAttrIx;
            string sAttrName;
            string fileName = "";
            string c_new_value = "";
            // Odd indexes hold the text between brackets, and bracket content without a dot is
            // left untouched.
            for (int k = 1; k <= arr.Length - 2; k += 2)
            {
                c_value = arr[k];
                if (c_value.IndexOf('.') < 0)
                {
                    continue;
                }
                //检查开始是否为数字
                if (IsNumeric(c_value.Split('.')[1]))
                {
                    iAttrIx = int.Parse(c_value.Split('.')[1]);
                    c_new_value = Data.FldValue(iAttrIx, r);
                    c_source = Data.FldSource(iAttrIx, r);
                }
                else
                {
                    sAttrName = c_value.Split('.')[1];
                    c_new_value = Data.FldValue(sAttrName, r);
                    c_source = Data.FldSource(sAttrName, r);
                }
                //检查是否为附件
                if (!string.IsNullOrEmpty(c_source))
                {
                    fileName = Path.GetFileName(c_source);
                    fileName = fileName.Substring(fileName.IndexOf(".") + 1);
                    c_new_value = fileName;
                }
                sVal = sVal.Replace(@"[" + c_value + @"]", c_new_value);
            }
            return sVal;
        }

        bool IsNumeric(string value)
        {
            double output;
            return double.TryParse(value, out output);
        }


    }
}
