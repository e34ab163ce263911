using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Newtonsoft.Json;

namespace EsWeb.Models
{
    /// <summary>
    /// A form (web book) as the browser shows it: its sheets, the cells of each sheet (cells[sheet][row][col]), the
    /// styles the cells name, the sign fields and auto filters. Kept in the session (SessionCaseBook) and sent to the
    /// client as JSON.
    /// </summary>
    public class XlBookData
    {
        public string kk;
        public string tmpName;
        public string caption;
        public List<List<List<cell>>> cells = new List<List<List<cell>>>();
        public List<sheet> sheets = new List<sheet>();
        public Dictionary<string, cssXl> cssLst = new Dictionary<string, cssXl>();
        public Dictionary<string, cssfont> cssFonts = new Dictionary<string, cssfont>();
        public Dictionary<string, cssborder> cssBorders = new Dictionary<string, cssborder>();
        public Dictionary<string, List<string>> cboDatas;
        public Dictionary<string, FormControlInfo> formControlDatas;
        public List<SignInfo> signs;
        public List<AutoFilterInfo> autoFilterInfo;
    }

    /// <summary>
    /// One cell of a web book. The fields are text as the client reads them: v the value, txt the shown text, s the edit
    /// style (editStyle; sOld the style before a lock), css the style id, rowSpan/colSpan a merged area's size and
    /// mergedR/mergedC ("mr"/"mc") a covered cell's offset from the area's first cell, fid the field, bt/sbt/st the base,
    /// special base and time types, mia/sn/src the data source, dv* the validation, e the expansion of a table cell.
    /// </summary>
    public class cell
    {
        public string v;
        public string txt;
        public string s;
        public string sOld;
        public string css;
        public string width;
        public string rowSpan;
        public string colSpan;
        [JsonProperty("mr")] public string mergedR;
        [JsonProperty("mc")] public string mergedC;
        public string sn;
        public string mia;
        public string fid;
        public string e;
        public string bt;
        public string sbt;
        public string st;
        public string ts;
        public string link;
        public string src;
        public string tk;
        public string auto;
        public string autos;
        public string dvt;
        public string dvsi;
        public string dvit;
        public string dvim;
        public string ddm;
        public string dyns;
        public string ime;
        public string barcodeMia;
        public string fld2dBarCodeType;
        public string multi;
        public string fp;
        public string fpb;
        public string igc;

        /// <summary>A copy of the cell, for a cell that takes another's place (rows moved up or down).</summary>
        public cell Clone()
        {
            return (cell)MemberwiseClone();
        }
    }

    /// <summary>A sheet of a web book: its size, the sizes of rows and columns, the merged and print areas, and how it
    /// is shown.</summary>
    public class sheet
    {
        public string name;
        public int no;
        public int index;
        public bool isHide;
        public bool protect;
        public int rows;
        public int cols;
        public int rowsLoaded;
        public double rowHeight;
        public double colWidth;
        public List<RowHeight> rowsHeight;
        public List<ColWidth> colsWidth;
        public List<string> useStandardHeight;
        public bool displayHeader;
        public bool displayGridline;
        public string bg;
        public string fontname;
        public string fontsize;
        public int zero;
        public int splitHorizontal;
        public int splitVertical;
        public int rngMergedColMinR1;
        public int rngMergedColMaxR2;
        public int rngMergedRowMinC1;
        public int rngMergedRowMaxC2;
        public int rngPramsR1;
        public int rngPramsC1;
        public int rngPramsR2;
        public int rngPramsC2;
    }

    /// <summary>The height (px) of rows r1..r2 (0-based).</summary>
    public class RowHeight
    {
        public int r1;
        public int r2;
        public double height;
    }

    /// <summary>The width (px) of columns c1..c2 (0-based).</summary>
    public class ColWidth
    {
        public int c1;
        public int c2;
        public double width;
    }

    /// <summary>A cell style: alignment, colour, font and border ids, wrapping.</summary>
    public class cssXl
    {
        public string align;
        public string color;
        public string color_RGB;
        public string fontid;
        public string border;
        public int wrapText;
        public int shrinkToFit;
    }

    public class cssfont
    {
        public string name;
        public string size;
        public string color;
        public string color_RGB;
        public string style;
    }

    public class cssborder
    {
        public int style;
        public int weight;
        public string color;
        public string color_RGB;
    }

    /// <summary>A sign field of the form and the signature stored for it.</summary>
    public class SignInfo
    {
        public int rtfId;
        public string rtId;
        public int rttId;
        public int signId;
    }

    /// <summary>The header cell of a sheet's auto filter.</summary>
    public class AutoFilterInfo
    {
        public int sh;
        public int r;
        public int c;
    }

    /// <summary>
    /// Base of the objects kept in the session: they go through binary serialization (an out-of-process session) as
    /// one JSON string with the shared settings.
    /// </summary>
    [Serializable]
    public class JsonSerializeObj : ISerializable
    {
        public static readonly JsonSerializerSettings JsonSetting = new JsonSerializerSettings
        {
            TypeNameHandling = TypeNameHandling.Auto,
            ReferenceLoopHandling = ReferenceLoopHandling.Ignore
        };

        public JsonSerializeObj() { }

        public JsonSerializeObj(SerializationInfo info, StreamingContext context)
        {
            JsonConvert.PopulateObject(info.GetString("json"), this, JsonSetting);
        }

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("json", JsonConvert.SerializeObject(this, JsonSetting));
        }
    }
}
