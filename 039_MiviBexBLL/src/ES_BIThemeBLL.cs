/*
 * Static service for ES_BITheme records built on ES_BIThemeDAL, with the database name from
 * ES_ApplicationBLL.GetDBName(). Add replaces null text fields with empty strings before the
 * insert. Get() without arguments returns the theme flagged as default, or a model from
 * ES_BIThemeModel.Init() if none is found. UploadFile checks an image's extension, saves the file
 * under the CLNT_BI_URL setting, and writes the relative path onto the given theme in memory only.
 * The caller must then save that theme through Add or Update.
 */
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;

namespace MiviBex.BLL
{
    /// <summary>
    /// ES_BITheme业务逻辑类
    /// </summary>
    public class ES_BIThemeBLL
    {
        /// <summary>
        /// 新增记录
        /// </summary>
        /// <param name="model">待新增的记录</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Add(ES_BIThemeModel model)
        {
            // All ten string fields are changed from null to empty on the caller's object; Update
            // does no such normalizing.
            model.ThemeName = model.ThemeName ?? string.Empty;
            model.PreviewPic =  model.PreviewPic ?? string.Empty;
            model.TopStyle = model.TopStyle ?? string.Empty;
            model.LeftNavStyle = model.LeftNavStyle ?? string.Empty;
            model.PanelStyle = model.PanelStyle ?? string.Empty;
            model.WorkZoneStyle = model.WorkZoneStyle ?? string.Empty;
            model.BGPic = model.BGPic ?? string.Empty;
            model.ComponentTitleStyle = model.ComponentTitleStyle ?? string.Empty;
            model.ComponentContentStyle = model.ComponentContentStyle ?? string.Empty;
            model.ComponentBGPic = model.ComponentBGPic ?? string.Empty;
            return ES_BIThemeDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 更新记录
        /// </summary>
        /// <param name="model">待更新的记录</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Update(ES_BIThemeModel model)
        {
            return ES_BIThemeDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据ID删除记录
        /// </summary>
        /// <param name="ThemeId">待删除的记录ID</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Delete(int ThemeId)
        {
            return ES_BIThemeDAL.Delete(ThemeId, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 获取当前记录
        /// </summary>
        /// <returns>请求的记录</returns>
        public static ES_BIThemeModel Get()
        {
            // The query passes only IsDefault = 1, so the default theme is the one requested.
            var ret = ES_BIThemeDAL.Get(new ES_BIThemeModel{IsDefault = 1}, ES_ApplicationBLL.GetDBName());
            // When no theme is marked as default, Init's model is returned instead of null.
            if (ret == null)
                ret = ES_BIThemeModel.Init();
            return ret;
        }

        /// <summary>
        /// 获取指定记录
        /// </summary>
        /// <returns>请求的记录</returns>
        public static ES_BIThemeModel Get(ES_BIThemeModel model)
        {
            return ES_BIThemeDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 获取记录列表
        /// </summary>
        /// <returns>记录列表</returns>
        public static List<ES_BIThemeModel> GetList(ES_BIThemeModel model = null)
        {
            // The model may be omitted, in which case null goes to the DAL as the filter.
            return ES_BIThemeDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 应用指定取主题
        /// </summary>
        /// <param name="themeId">待应用的主题ID</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int ApplyTheme(int themeId)
        {
            // Marking which theme is current is done entirely by the DAL.
            return ES_BIThemeDAL.ApplyTheme(themeId, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// An empty upload (ContentLength 0) returns ok without saving anything or touching the
        /// theme. Otherwise the extension must be .jpg, .jpeg, .png or .gif. The file is then saved
        /// under a name from CommonHelper.GenToken() plus the original extension.
        /// </summary>
        public static RetInfo UploadFile(HttpPostedFile file, string fileFormName, ES_BIThemeModel theme)
        {
            //客户端可能错误
            if (file.ContentLength == 0)
                return new RetInfo(ErrCode.ok);

            //文件格式校验
            var suffixs = new List<string>
                                  {
                                      ".jpg", ".jpeg", ".png", ".gif"
                                  };
            // Lowercasing makes the check case-insensitive, so "A.PNG" yields ".png" and passes. A
            // file with no extension yields "", which is rejected.
            var suffix = Path.GetExtension(file.FileName).ToLower();
            if (!suffixs.Contains(suffix))
            {
                LogHelper.Error("上传的文件后缀为【" + suffix + "】，不合法。只支持【" + ConvertHelper.ToArrayString(suffixs.ToArray()) + "】类型的文件！");
                // The rejected extension is only logged; the caller receives ThemeFileError and
                // its description text.
                return new RetInfo(ErrCode.ThemeFileError, EnumExtensions.GetDescription(ErrCode.ThemeFileError));
            }

            //随机文件名
            var randomName = CommonHelper.GenToken();
            //固定的上传路径
            var relativePath = "/" + "UploadFiles/" + randomName + suffix;

            //创建文件目录
            if (!Directory.Exists(ConfigHelper.GetValue("CLNT_BI_URL") + "/UploadFiles"))
            {
                // The folder is created on first use, so a fresh CLNT_BI_URL path needs no setup.
                Directory.CreateDirectory(ConfigHelper.GetValue("CLNT_BI_URL") + "/UploadFiles");
            }

            //写服务器本地文件
            var path = ConfigHelper.GetValue("CLNT_BI_URL") + "/" + relativePath;
            // The file is written before the theme is updated, so a failed save leaves the theme
            // unchanged.
            file.SaveAs(path);

            if (fileFormName == "preview")
            {
                // Example: relativePath "/UploadFiles/abc.png" becomes "//abc.png" after Replace
                // and "abc.png" after TrimStart, and is stored as "UploadFiles/abc.png".
                theme.PreviewPic = "UploadFiles/" + relativePath.Replace("UploadFiles", "").TrimStart('/');
            }
            // Any fileFormName other than "preview" or "bg_img" still saves the file but sets
            // neither field.
            if (fileFormName == "bg_img")
            {
                theme.BGPic = "UploadFiles/" + relativePath.Replace("UploadFiles", "").TrimStart('/');
            }
            // Returns ok after a save; the theme change still has to be persisted by the caller.
            return new RetInfo(ErrCode.ok);
        }


    }
}
