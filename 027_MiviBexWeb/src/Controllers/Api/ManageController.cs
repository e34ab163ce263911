/*
 * Serves POST actions for folders, watermark, data sources, table registration, themes and system
 * settings. Each action reads the form through GetRequest, converts fields with ToInt32, ToStr or
 * ToJsonObj, and hands the work to a matching BLL class. Results go back through ToResMsg, as a
 * plain true, an error RetInfo, or a RetModel carrying a new id. BaseInfo supplies the current
 * user for audit fields and for calls that need the user model. Several actions return true even
 * when they did nothing, such as when an id is zero or the JSON is missing.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;

namespace MiviBex.Web.Controllers.Api
{
    [Area("api")]
    public class ManageController : BaseApiController
    {
        #region 文件夹、主题接口

        /// <summary>
        /// 新建或编辑文件夹
        /// （出错：101 ，左右文件夹名称为空）
        /// </summary>
        [HttpPost]
        public object Folder()
        {
            var form = GetRequest();
            // A ClassId of 0 or less means a new folder; PId is the parent folder's id.
            var folderId = form["ClassId"].ToInt32();
            var parentId = form["PId"].ToInt32();
            var name = form["ClassName"].ToStr();
            var isDel = form["del"].ToInt32() == 1;
            if (isDel)
            {
                if (folderId > 0)
                {
                    // The probe sets SuperId rather than ClassId, so the lookup finds a child
                    // folder of the one being deleted.
                    var record = new ES_TmpClassModel();
                    record.SuperId = folderId;
                    var model = ES_TmpClassBLL.Get(record);
                    if (model != null)
                    {
                        // A folder with any subfolder is refused with error 101 and left in place.
                        return new RetInfo((ErrCode)101, L.R("R65219")).ToResMsg();
                    }
                    ES_TmpClassBLL.Delete(folderId);
                    // 如果有关联成功，只有必要更新了
                    ES_BIDashBoardBLL.FixInvalidClassId();
                    ES_BITableBLL.FixInvalidClassId();
                }
                // Deletion with no folder id still reports success without touching anything.
                return true.ToResMsg();
            }
            // The name check runs only on create or edit, because the delete branch has already
            // returned.
            if (string.IsNullOrWhiteSpace(name))
            {
                return new RetInfo((ErrCode)101, L.R("R65215") + L.R("R65153")).ToResMsg();
            }
            if (folderId > 0)
            {
                var model = ES_TmpClassBLL.Get(new ES_TmpClassModel
                {
                    ClassId = folderId
                });
                model.ClassName = name;
                // Moving to a different parent takes a new OrdNum under that parent. It is
                // computed before SuperId changes. Renaming in place keeps the current order.
                if (parentId != model.SuperId)
                {
                    model.OrdNum = ES_TmpClassBLL.GetOrdNum(parentId);
                    model.SuperId = parentId;
                }
                model.UpdUid = BaseInfo.UID;
                model.UpdUName = BaseInfo.UserModel.UserName;
                ES_TmpClassBLL.Update(model);
                return true.ToResMsg();
            }
            else
            {
                var model = new ES_TmpClassModel();
                model.ClassName = name;
                model.SuperId = parentId;
                model.OrdNum = ES_TmpClassBLL.GetOrdNum(parentId);
                model.CreUid = BaseInfo.UID;
                model.CreUName = BaseInfo.UserModel.UserName;
                ES_TmpClassBLL.Add(model);
                // The id comes from model.ClassId after Add, so the client receives whatever value
                // Add leaves there.
                return new RetModel<object>((int)ErrCode.successCode, null, new { id = model.ClassId }).ToResMsg();
            }
        }

        /// <summary>
        /// 更新水印
        /// </summary>
        [HttpPost]
        public object UpdateWaterMark()
        {
            var form = GetRequest();
            var waterMark = form["WaterMark"].ToJsonObj<ES_BIWaterMarkModel>();
            // A missing or unparsable WaterMark field saves nothing, yet the caller still gets
            // success.
            if (waterMark != null)
            {
                ES_BIWaterMarkBLL.Update(waterMark);
            }
            return true.ToResMsg();
        }

        /// <summary>
        /// 修改或添加数据库连接源
        /// 出错：
        /// 删除数据源出错 ： - "55020"
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public object DSource()
        {
            var form = GetRequest();
            var dsId = form["dsId"].ToInt32();  // 更新数据集时才有值
            if (form["del"].ToInt32() == 1)
            {
                // A delete with dsId 0 skips the BLL and falls through to the success reply. A
                // failed delete reports the posted dsName in the message.
                if ((dsId > 0) && !ES_DataSourceBLL.Delete(dsId))
                {
                    return new RetInfo
                    {
                        status = (int)ErrCode.errCodeFailToDelDataSource,
                        msg = string.Format(L.R("R65572"), form["dsName"])
                    }.ToResMsg();
                }
            }
            else
            {
                var dataSource = form["dataSource"].ToJsonObj<ES_DataSourceModel>();
                // A null dataSource skips every branch below and ends at the final success reply.
                if(dataSource != null && string.IsNullOrWhiteSpace(dataSource.DsName))
                {
                    return new RetInfo((ErrCode)101, L.R("R65166") + L.R("R65153")).ToResMsg();
                }
                if (dataSource != null)
                {
                    // Type 13 is refused when the session's login feature level is below 7.
                    if (dataSource.DbmsType == 13 && (ES_SesLogBLL.GetByCache().Conn.loginInfo.feature < 7))
                    {
                        return new RetInfo(ErrCode.errCodeUpgradeSQLite, ErrCode.errCodeUpgradeSQLite.GetDescription())
                            .ToResMsg();
                    }
                    if (dataSource.DbmsType == 1)
                    {
                        // A new source of type 1 needs at least one uploaded file. An update may
                        // go without one and keep its existing file.
                        if ((dsId == 0) && form.Files.Count == 0)
                        {
                            return new RetInfo((ErrCode)101, L.R("R65122") + L.R("R65182")).ToResMsg();
                        }
                        // 表示上传了文件
                        string[] files = form.Files.GetNames();
                        // Only the first file decides the result: success stops the loop and
                        // failure returns its error. No later file is tried in either case.
                        foreach (var file in files)
                        {
                            var retFileInfo = ES_DataSourceBLL.UploadFile(form.Files[file], file, dataSource);
                            if (retFileInfo.status == (int)ErrCode.successCode)
                            {
                                break;
                            }
                            return retFileInfo.ToResMsg();
                        }
                    }
                    if (dsId > 0)  //  更新
                    {
                        var retInfo = ES_DataSourceBLL.Update(dataSource, BaseInfo.UserModel);
                        // Update failures are replaced by the generic save error, dropping the
                        // BLL's own status. Add failures below are returned as-is.
                        if (retInfo.status != (int)ErrCode.successCode)
                        {
                            return new RetInfo(ErrCode.errCodeFailToSaveDataSource).ToResMsg();
                        }
                        return true.ToResMsg();
                    }
                    var ret = ES_DataSourceBLL.Add(dataSource, BaseInfo.UserModel);  //  新建
                    if (ret.status != (int)ErrCode.successCode)
                    {
                        return ret.ToResMsg();
                    }
                    // DsId is read after Add, so the id sent back is whatever Add set on the
                    // model.
                    return new RetModel<object>((int)ErrCode.successCode, null, new { id = dataSource.DsId }).ToResMsg();
                }
            }

            return true.ToResMsg();
        }

        /// <summary>
        /// 登记单表数据模型
        /// 出错：
        /// "3", "数据连接编号不正确"
        /// "201", "部分数据表未登记" 有多少表就返回多少的数组
        /// """11024"": ""字段COLUM共N处登记的字段类型与原类型存在出入。"""
        /// """11026"": ""字段COLUM共N处登记的字段数据长度与原类型存在出入。"""
        /// """11025"": ""字段COLUM共N处登记的字段数据类型与原类型存在出入。"""
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public object RegOneTab()
        {
            var form = GetRequest();
            var dsId = form["dsId"].ToInt32();
            var tables = form["tables"].ToJsonObj<List<TsRegModel>>();
            var aclList = form["aclList"].ToJsonObj<List<ES_DtDesignAclModel>>();
            var cols = form["cols"].ToJsonObj<List<ES_DataFieldModel>>();

            // Validation and the listed error codes come from SaveRegFldsTable. This action only
            // decodes the four JSON fields.
            return
                ES_DataTableBLL.SaveRegFldsTable(dsId, tables, aclList, cols, BaseInfo.UserModel).ToResMsg();
        }

        /// <summary>
        /// 登记多张表数据模型
        /// 出错： 
        /// "3", "数据连接编号不正确"
        /// "3", "参数[tables]为空"
        /// "3", "登记表列表数量不匹配"
        /// """11012"": ""表,TABLE,登记的字段数据类型与原类型存在出入。"""
        /// """11013"": ""表,TABLE,登记的字段类型与原类型存在出入。"""
        /// """11014"": ""表,TABLE,登记的字段数据长度小于原类型存在出入。"""
        /// """11015"": ""表,TABLE,登记的字段数据长度大于原类型存在出入。"""
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public object RegBatchTab()
        {
            var form = GetRequest();
            var dsId = form["dsId"].ToInt32();
            var tables = form["tables"].ToJsonObj<List<TsRegModel>>();
            var aclList = form["aclList"].ToJsonObj<List<ES_DtDesignAclModel>>();
            // Unlike RegOneTab, no column list is posted; the batch call works from the tables and
            // ACL list alone.
            return ES_DataTableBLL.SaveRegFldsTablesInBatch(dsId, tables, aclList, BaseInfo.UserModel)
                .ToResMsg();
        }

        /// <summary>
        /// 撤销登记数据模型
        /// 出错：
        /// "3", "数据连接编号不正确"
        /// "3", "参数[tables]格式类型错误"
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public object UnRegTab()
        {
            var form = GetRequest();
            var dsId = form["dsId"].ToInt32();
            var tables = form["tables"].ToJsonObj<List<string>>();

            // Here tables is a plain list of table names, not registration models.
            return ES_DataTableBLL.UnRegTable(dsId, tables, BaseInfo.UserModel).ToResMsg();
        }

        /// <summary>
        /// 保存主题样式
        /// </summary>
        [HttpPost]
        public object SaveTheme()
        {
            var form = GetRequest();
            var themeId = form["themeId"].ToInt32();
            var theme = new ES_BIThemeModel { ThemeId = themeId };
            // An unknown themeId falls back to an empty model whose ThemeId is 0, so the save
            // below adds a new theme instead of updating.
            if (themeId > 0)
            {
                theme = ES_BIThemeBLL.Get(new ES_BIThemeModel
                {
                    ThemeId = themeId
                }) ?? new ES_BIThemeModel();
            }
            // BGPic is set before the uploads run, and UploadFile receives the theme after this
            // assignment.
            theme.BGPic = form["BGPicVal"].ToStr();
            if (theme != null)
            {
                if (form.Files.Count > 0)
                {
                    string[] files = form.Files.GetNames();
                    // The first failed upload returns at once, before any field is assigned and
                    // before the theme is saved.
                    foreach (var file in files)
                    {
                        var ret = ES_BIThemeBLL.UploadFile(form.Files[file], file, theme);
                        if (ret.status != (int)ErrCode.successCode)
                        {
                            return ret.ToResMsg();
                        }
                    }
                }
                theme.ThemeName = form["ThemeName"].ToStr();
                theme.TopStyle = form["TopStyle"].ToStr();
                theme.LeftNavStyle = form["LeftNavStyle"].ToStr();
                theme.PanelStyle = form["PanelStyle"].ToStr();
                theme.WorkZoneStyle = form["WorkZoneStyle"].ToStr();
                theme.ComponentTitleStyle = form["ComponentTitleStyle"].ToStr();
                theme.ComponentContentStyle = form["ComponentContentStyle"].ToStr();
                // Border width and color are stored as a JSON string in Styles, not as separate
                // columns.
                theme.Styles = new ES_ThemeStyle()
                {
                    ComponentBorderWidth = form["ComponentBorderWidth"].ToInt32(),
                    ComponentBorderColor = form["ComponentBorderColor"].ToStr()
                }.ToJson();
            }
            // This default applies only if the serialized styles string comes out blank.
            if (string.IsNullOrWhiteSpace(theme.Styles))
            {
                theme.Styles = new ES_ThemeStyle().ToJson();
            }
            // ThemeId picks the operation: positive updates, otherwise adds.
            if (theme.ThemeId > 0)
            {
                ES_BIThemeBLL.Update(theme);
            }
            else
            {
                ES_BIThemeBLL.Add(theme);
            }
            return true.ToResMsg();
        }

        /// <summary>
        /// 删除主题
        /// </summary>
        [HttpPost]
        public object DelTheme()
        {
            var form = GetRequest();
            var themeId = form["themeId"].ToInt32();
            // Non-positive ids are ignored but still answered with success.
            if (themeId > 0)
            {
                ES_BIThemeBLL.Delete(themeId);
            }
            return true.ToResMsg();
        }

        /// <summary>
        /// 复制主题
        /// </summary>
        [HttpPost]
        public object CloneTheme()
        {
            var form = GetRequest();
            var themeId = form["themeId"].ToInt32();
            if (themeId > 0)
            {
                var theme = ES_BIThemeBLL.Get(new ES_BIThemeModel
                {
                    ThemeId = themeId
                });
                if (theme != null)
                {
                    theme.IsDefault = 0;
                    theme.IsSys = false;
                    // A name such as "Blue" becomes "Blue" plus an underscore and four random
                    // digits, which tells the copy apart from its source.
                    theme.ThemeName += "_" + RandomHelper.RandCode(4, RandomType.Number);
                    // The copy is added with IsDefault 0 and IsSys false, so it is neither default
                    // nor a system theme.
                    ES_BIThemeBLL.Add(theme);
                }
            }
            return true.ToResMsg();
        }

        /// <summary>
        /// 应用主题
        /// </summary>
        [HttpPost]
        public object ApplyTheme()
        {
            var form = GetRequest();
            var themeId = form["themeId"].ToInt32();
            if (themeId > 0)
            {
                // Only positive ids reach ApplyTheme; anything else returns success with no
                // change.
                ES_BIThemeBLL.ApplyTheme(themeId);
            }
            return true.ToResMsg();
        }

        /// <summary>
        /// 更新系统设置
        /// </summary>
        [HttpPost]
        public object UpdateSetting()
        {
            var form = GetRequest();
            var fontStyle = new ES_SettingStyle();
            fontStyle.FontFamily = form["FontFamily"].ToStr();
            fontStyle.FontSize = form["FontSize"].ToStr();
            fontStyle.FontStyle = form["FontStyle"].ToStr();
            fontStyle.Color = form["FontColor"].ToStr();

            bool init = false;
            // init comes back true when no stored setting exists yet. It later chooses Add over
            // Update.
            var setting = ES_BISettingBLL.Get(out init);
            setting.Title = form["Title"].ToStr();
            // Font fields are kept together as one JSON string in Styles.
            setting.Styles = fontStyle.ToJson();

            if (form.Files.Count > 0)
            {
                string[] files = form.Files.GetNames();
                foreach (var file in files)
                {
                    // Any failed upload returns its error before the setting is saved, so nothing
                    // posted in this request is stored.
                    var ret = ES_BISettingBLL.UploadFile(form.Files[file], file, setting);
                    if (ret.status != (int)ErrCode.successCode)
                    {
                        return ret.ToResMsg();
                    }
                }
            }
            else
            {
                // A request with no files clears the icon, so saving without re-uploading removes
                // an existing icon.
                setting.Icon = null;
                setting.IconPath = "";
            }

            if (init)
            {
                ES_BISettingBLL.Add(setting);
            }
            else
            {
                ES_BISettingBLL.Update(setting);
            }
            return true.ToResMsg();
        }
        #endregion
    }
}
