/*
 * Maps the report theme table ES_BITheme to insert, update, delete, lookup and theme-switching
 * operations, each run through DBWrapper against the database the caller names. Update and the two
 * lookups build their SQL from whichever model fields are filled in, and use the model itself as
 * the parameter source, so each @name must match a model property name. ApplyTheme keeps IsDefault
 * as a single flag by clearing it on every row before setting it on the chosen theme. Database
 * errors are logged and returned as 0 or null; only Update throws, and only for a null model.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;

namespace MiviBex.DAL
{
    /// <summary>
    /// 报表主题配置 数据访问类ThemeId
    /// </summary>
    public class ES_BIThemeDAL
    {
        /// <summary>
        /// 添加 报表主题配置
        /// </summary>
        /// <param name="model"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Add(MiviBex.Model.ES_BIThemeModel model,string dbName)
        {
            // Stays 0 if AddModel throws.
            int result = 0;
            StringBuilder strSql = new StringBuilder();
            // ThemeId is not in the column list, so the database assigns it; unlike
            // ES_BITableReNodeDAL.Add, no select @@IDENTITY follows the insert.
            strSql.Append("insert into ES_BITheme(ThemeName, PreviewPic,TopStyle,LeftNavStyle,PanelStyle,WorkZoneStyle,BGPic,ComponentTitleStyle,ComponentContentStyle,ComponentBGPic,IsSys,IsDefault)");
            strSql.Append(" values ( ");
            strSql.Append(" @ThemeName, @PreviewPic, @TopStyle, @LeftNavStyle, @PanelStyle, @WorkZoneStyle, @BGPic, @ComponentTitleStyle, @ComponentContentStyle, @ComponentBGPic, @IsSys, @IsDefault)");

            try
            {
                result = MiviBex.Common.DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The whole model is serialised into the log entry to show what was being
                // inserted.
                MiviBex.Common.LogHelper.Error("Add model is faild! model:" + JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }

        /// <summary>
        /// 更新 报表主题配置
        /// </summary>
        /// <param name="model"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Update(MiviBex.Model.ES_BIThemeModel model, string dbName)
        {
            int result = 0;

            // Checked first, so the field tests below never see a null model; this case throws
            // rather than being logged.
            if (null == model)
            {
                throw new ArgumentNullException("model", "更新的对象不能为null");
            }

            StringBuilder strSql = new StringBuilder();
            strSql.Append("update ES_BITheme set ");
            // Blank or whitespace-only text fields are skipped, so this update never clears
            // ThemeName, PreviewPic or the style columns; IsSys is never written here.
            if (!string.IsNullOrWhiteSpace(model.ThemeName))
            {
                strSql.Append(" ThemeName = @ThemeName,");
            }
            if (!string.IsNullOrWhiteSpace(model.PreviewPic))
            {
                strSql.Append(" PreviewPic = @PreviewPic,");
            }
            if (!string.IsNullOrWhiteSpace(model.TopStyle))
            {
                strSql.Append(" TopStyle = @TopStyle,");
            }
            if (!string.IsNullOrWhiteSpace(model.LeftNavStyle))
            {
                strSql.Append(" LeftNavStyle = @LeftNavStyle,");
            }
            if (!string.IsNullOrWhiteSpace(model.PanelStyle))
            {
                strSql.Append(" PanelStyle = @PanelStyle,");
            }
            if (!string.IsNullOrWhiteSpace(model.WorkZoneStyle))
            {
                strSql.Append(" WorkZoneStyle = @WorkZoneStyle,");
            }
            
            // Unlike the other text columns, BGPic is always included, so whatever the model
            // holds, blank included, replaces the stored background picture.
            strSql.Append(" BGPic = @BGPic,");
            if (!string.IsNullOrWhiteSpace(model.ComponentTitleStyle))
            {
                strSql.Append(" ComponentTitleStyle = @ComponentTitleStyle,");
            }
            if (!string.IsNullOrWhiteSpace(model.ComponentContentStyle))
            {
                strSql.Append(" ComponentContentStyle = @ComponentContentStyle,");
            }
            if (!string.IsNullOrWhiteSpace(model.ComponentBGPic))
            {
                strSql.Append(" ComponentBGPic = @ComponentBGPic,");
            }
            
            // IsDefault is always written and always last, so the comma removal below always trims
            // its comma and the SET list is never empty. Because the value is stored as given, a
            // caller changing only other fields must pass the theme's current IsDefault value.
            strSql.Append(" IsDefault = @IsDefault,");
            // For example, with only ThemeName filled the statement ends as "update ES_BITheme set
            // ThemeName = @ThemeName, BGPic = @BGPic, IsDefault = @IsDefault where ThemeId =
            // @ThemeId".
            strSql.Remove(strSql.Length - 1, 1);
            // ThemeId only selects the row and is never itself changed.
            strSql.Append(" where ThemeId = @ThemeId ");
            
            try
            {
                result = MiviBex.Common.DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("Update model is faild!ThemeId:" + model.ThemeId + " model:" + JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }

        /// <summary>
        /// 删除 报表主题配置
        /// </summary>
        /// <param name="ThemeId"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Delete(int ThemeId, string dbName)
        {
            string sql = @"delete from ES_BITheme where ThemeId=@ThemeId";
            try
            {
				// The delete goes by ThemeId alone; IsSys and IsDefault are not checked.
				return MiviBex.Common.DBWrapper.DeleteModel(sql, dbName, new { ThemeId = ThemeId });
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("Delete model is faild!ThemeId:" + ThemeId, ex);
            }
            return 0;
        }


        /// <summary>
        /// 获取model
        /// </summary>
        /// <param name="ThemeId"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static MiviBex.Model.ES_BIThemeModel Get(int ThemeId, string dbName)
        {
            // An id of 0 or less adds no ThemeId filter, and every other field of this new model
            // is empty, so no filter is applied at all.
            return Get(new MiviBex.Model.ES_BIThemeModel { ThemeId = ThemeId }, dbName);
        }
        /// <summary>
        /// 获取model
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static MiviBex.Model.ES_BIThemeModel Get(MiviBex.Model.ES_BIThemeModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder(@"select
ThemeId,ThemeName,PreviewPic,TopStyle,LeftNavStyle,PanelStyle,WorkZoneStyle,BGPic,ComponentTitleStyle,ComponentContentStyle,ComponentBGPic,IsSys,IsDefault
from ES_BITheme where 1=1");

            // "where 1=1" lets every optional condition begin with " and". Only positive ids,
            // non-blank text and an IsDefault above 0 become filters; with a null model nothing is
            // added and the whole table is queried.
            if (null != model)
            {
                if (model.ThemeId > 0)
                {
                    strSql.Append(" and ThemeId = @ThemeId ");
                }
                if (!string.IsNullOrWhiteSpace(model.ThemeName))
                {
                    strSql.Append(" and ThemeName = @ThemeName ");
                }
                if (!string.IsNullOrWhiteSpace(model.PreviewPic))
                {
                    strSql.Append(" and PreviewPic = @PreviewPic ");
                }
                if (!string.IsNullOrWhiteSpace(model.TopStyle))
                {
                    strSql.Append(" and TopStyle = @TopStyle ");
                }
                if (!string.IsNullOrWhiteSpace(model.LeftNavStyle))
                {
                    strSql.Append(" and LeftNavStyle = @LeftNavStyle ");
                }
                if (!string.IsNullOrWhiteSpace(model.PanelStyle))
                {
                    strSql.Append(" and PanelStyle = @PanelStyle ");
                }
                if (!string.IsNullOrWhiteSpace(model.WorkZoneStyle))
                {
                    strSql.Append(" and WorkZoneStyle = @WorkZoneStyle ");
                }
                if (!string.IsNullOrWhiteSpace(model.BGPic))
                {
                    strSql.Append(" and BGPic = @BGPic ");
                }
                if (!string.IsNullOrWhiteSpace(model.ComponentTitleStyle))
                {
                    strSql.Append(" and ComponentTitleStyle = @ComponentTitleStyle ");
                }
                if (!string.IsNullOrWhiteSpace(model.ComponentContentStyle))
                {
                    strSql.Append(" and ComponentContentStyle = @ComponentContentStyle ");
                }
                if (!string.IsNullOrWhiteSpace(model.ComponentBGPic))
                {
                    strSql.Append(" and ComponentBGPic = @ComponentBGPic ");
                }
                // An IsDefault of 0 counts as "not set", so a lookup can ask for the default theme
                // (IsDefault = 1) but cannot ask for non-default themes only.
                if (model.IsDefault > 0)
                {
                    strSql.Append(" and IsDefault = @IsDefault ");
                }
            }

            try
            {
                // The model supplies the values for every @ parameter appended above.
                return MiviBex.Common.DBWrapper.GetModel<MiviBex.Model.ES_BIThemeModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("GetModel is faild!ThemeId:" + model.ThemeId + " model:" + JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }
        /// <summary>
        /// 获取List
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<MiviBex.Model.ES_BIThemeModel> GetList(MiviBex.Model.ES_BIThemeModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder(@"select
ThemeId,ThemeName,PreviewPic,TopStyle,LeftNavStyle,PanelStyle,WorkZoneStyle,BGPic,ComponentTitleStyle,ComponentContentStyle,ComponentBGPic,IsSys,IsDefault
from ES_BITheme where 1=1");

            // Builds the same conditions as the single-row Get, so a model with only IsDefault = 1
            // returns the themes currently flagged as default.
            if (null != model)
            {
                if (model.ThemeId > 0)
                {
                    strSql.Append(" and ThemeId = @ThemeId ");
                }
                if (!string.IsNullOrWhiteSpace(model.ThemeName))
                {
                    strSql.Append(" and ThemeName = @ThemeName ");
                }
                if (!string.IsNullOrWhiteSpace(model.PreviewPic))
                {
                    strSql.Append(" and PreviewPic = @PreviewPic ");
                }
                if (!string.IsNullOrWhiteSpace(model.TopStyle))
                {
                    strSql.Append(" and TopStyle = @TopStyle ");
                }
                if (!string.IsNullOrWhiteSpace(model.LeftNavStyle))
                {
                    strSql.Append(" and LeftNavStyle = @LeftNavStyle ");
                }
                if (!string.IsNullOrWhiteSpace(model.PanelStyle))
                {
                    strSql.Append(" and PanelStyle = @PanelStyle ");
                }
                if (!string.IsNullOrWhiteSpace(model.WorkZoneStyle))
                {
                    strSql.Append(" and WorkZoneStyle = @WorkZoneStyle ");
                }
                if (!string.IsNullOrWhiteSpace(model.BGPic))
                {
                    strSql.Append(" and BGPic = @BGPic ");
                }
                if (!string.IsNullOrWhiteSpace(model.ComponentTitleStyle))
                {
                    strSql.Append(" and ComponentTitleStyle = @ComponentTitleStyle ");
                }
                if (!string.IsNullOrWhiteSpace(model.ComponentContentStyle))
                {
                    strSql.Append(" and ComponentContentStyle = @ComponentContentStyle ");
                }
                if (!string.IsNullOrWhiteSpace(model.ComponentBGPic))
                {
                    strSql.Append(" and ComponentBGPic = @ComponentBGPic ");
                }
                if (model.IsDefault > 0)
                {
                    strSql.Append(" and IsDefault = @IsDefault ");
                }
            }

            try
            {
                return MiviBex.Common.DBWrapper.GetList<MiviBex.Model.ES_BIThemeModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("GetList is faild!ThemeId:" + model.ThemeId + " model:" + JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }

        /// <summary>
        /// 启用主题
        /// </summary>
        /// <param name="themeId"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int ApplyTheme(int themeId, string dbName)
        {
            // After a successful run this holds the count from the second update, not from the
            // reset.
            int result = 0;
            string sqlReset = "update ES_BITheme set IsDefault=0";
            string sql = "update ES_BITheme set IsDefault=1 where ThemeId=@ThemeId";
            try
            {
                // Order matters: clearing IsDefault on every row first leaves at most one theme
                // flagged after the second statement runs. The two statements are separate calls,
                // so if the second one throws, the reset still stands and no theme is left as
                // default.
                result = MiviBex.Common.DBWrapper.UpdateModel(sqlReset, dbName, null);
                // If themeId matches no row, the reset still stands and this returns 0, which also
                // leaves no default theme.
                result = MiviBex.Common.DBWrapper.UpdateModel(sql, dbName, new { ThemeId = themeId });
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("ApplyTheme model is faild!	ThemeId:" + themeId, ex);
            }
            return result;
        }
    }
}
