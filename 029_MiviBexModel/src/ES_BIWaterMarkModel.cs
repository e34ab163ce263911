/*
 * Holds one watermark setting per app. The seven style values are exposed as properties and are
 * also packed into the single WaterMarkContent JSON string. The F_* read-only aliases repeat the
 * row values under their column names. WaterMarkContent and the aliases carry JsonIgnore, so
 * serializing the whole model with Json.NET leaves them out.
 */
using System;
using MiviBex.Common;
using Newtonsoft.Json;

namespace MiviBex.Model
{
    /// <summary>
    /// 报表水印
    /// </summary>
    public class ES_BIWaterMarkModel  
    {
        public int Id { get; set; }

        public string WaterWord { get; set; }

        public int FontFamily { get; set; }

        public int FontStyle { get; set; }

        public int FontSize { get; set; }

        public float Alpha { get; set; }

        public int Position { get; set; }

        public string Color { get; set; }

        // The watermark row as ES_BIWaterMarkDAL reads it (F_* columns, read under these names):
        // WaterMarkContent holds the style above (WaterWord … Color) as JSON.
        public int AppId { get; set; }
        public string AppName { get; set; }
        public int Enable { get; set; }
        public DateTime? LastModifyTime { get; set; }
        public int LastModifyUserId { get; set; }
        public DateTime? CreateTime { get; set; }

        [JsonIgnore]
        public string WaterMarkContent
        {
            // WaterMarkContent builds its JSON fresh from the current values on each read; for
            // example, with FontSize 20 the text contains "FontSize":20.
            get { return JsonConvert.SerializeObject(new { WaterWord, FontFamily, FontStyle, FontSize, Alpha, Position, Color }); }
            // A null or empty value is ignored. Otherwise PopulateObject writes each matching JSON
            // property onto this object and leaves absent ones unchanged, so "{\"FontSize\":20}"
            // changes only FontSize. The same call would also set Id or AppId if the JSON held
            // them.
            set { if (!string.IsNullOrEmpty(value)) JsonConvert.PopulateObject(value, this); }
        }

        // The parameters of ES_BIWaterMarkDAL.Update.
        [JsonIgnore] public int F_Id => Id;
        [JsonIgnore] public int F_AppId => AppId;
        [JsonIgnore] public string F_AppName => AppName;
        [JsonIgnore] public string F_WaterMarkContent => WaterMarkContent;
        [JsonIgnore] public int F_Enable => Enable;
        [JsonIgnore] public DateTime? F_LastModifyTime => LastModifyTime;
        [JsonIgnore] public int F_LastModifyUserId => LastModifyUserId;
    }
}
