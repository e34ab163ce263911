using System;
using System.Collections.Generic;
using System.IO;
using System.Web;
using System.Xml.Serialization;
using MiviBex.Common;
using MiviBex.Model;

namespace MiviBex.BLL
{
    /// <summary>
    /// 系统设置: the site's title, its style and its icon, kept in App_Data/BISetting.xml of the
    /// site; until the first save the defaults of ES_BISettingModel.Init stand.
    /// </summary>
    public class ES_BISettingBLL
    {
        static string FilePath
        {
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data", "BISetting.xml"); }
        }

        public static ES_BISettingModel Get()
        {
            bool init;
            return Get(out init);
        }

        /// <summary>The setting; init tells that none is saved yet.</summary>
        public static ES_BISettingModel Get(out bool init)
        {
            init = !File.Exists(FilePath);
            if (init) return ES_BISettingModel.Init();
            using (var fs = File.OpenRead(FilePath))
                return (ES_BISettingModel)new XmlSerializer(typeof(ES_BISettingModel)).Deserialize(fs);
        }

        public static void Add(ES_BISettingModel model)
        {
            Update(model);
        }

        public static void Update(ES_BISettingModel model)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath));
            using (var fs = File.Create(FilePath))
                new XmlSerializer(typeof(ES_BISettingModel)).Serialize(fs, model);
        }

        /// <summary>Takes an uploaded image as the site's icon.</summary>
        public static RetInfo UploadFile(HttpPostedFile file, string fileFormName, ES_BISettingModel setting)
        {
            if (file.ContentLength == 0)
            {
                return new RetInfo(ErrCode.SUCCESS);
            }
            var expectExt = new List<string> { ".png", ".jpg", ".jpeg", ".gif", ".ico", ".bmp" };
            string ext = Path.GetExtension(file.FileName).ToLower();
            if (!expectExt.Contains(ext))
            {
                return new RetInfo(ErrCode.ERR_TYPE_INCORRECT, LangHelper.GetString("上传文件格式不正确,期望格式") + expectExt.ToArray().ToArrayString().Replace("[", ""));
            }
            var data = new byte[file.ContentLength];
            file.InputStream.Read(data, 0, data.Length);
            setting.Icon = data;
            setting.IconPath = fileFormName + ext;
            return new RetInfo(ErrCode.SUCCESS);
        }
    }
}
