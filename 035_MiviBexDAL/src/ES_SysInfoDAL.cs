/*
 * Reads the ES_SysInfo system-settings table, either as one model or as a filtered list. GetList
 * turns each set property of a query model into a WHERE condition and then passes that same model
 * to DBWrapper as the parameter source, so each @Name binds to the property it came from. A
 * failure in either method is logged and returned as null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Common;
using MiviBex.Model;
using Newtonsoft.Json;

namespace MiviBex.DAL
{
    /// <summary>
	/// ES_SysInfo数据访问类
	/// </summary>
    public class ES_SysInfoDAL
    {

        /// <summary>
        /// 获取数据.
        /// </summary>
        public static ES_SysInfoModel Get()
        {
            // The query has no WHERE clause; which row becomes the single model is left to
            // DBWrapper.GetModel.
            StringBuilder strSql = new StringBuilder(@"	 SELECT	[Id],	[Version],[UseSmtp],[SmtpServer]		,[SmtpPort],[SmtpAuth],[SmtpUseSsl],[SmtpMaxNum]		,[EmailSender],[EmailAddress],[EmailPassword],[UseSms]		,[UseIm],[Spec],[SysPwd],[TimeOut]		,[LoginNewsUrl],[LoginTitle],[UseOtpAuth],[OtpConfName]		,[SavePwd],[UseNfs],[LoginWindowCaption],[RegUserEnabled]		,[ResetPwd],[HasLoginTitle]	  FROM [ES_SysInfo]");

            try
            {
                return DBWrapper.GetModel<ES_SysInfoModel>(strSql.ToString(), "", null);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_SysInfoDAL.Get", ex);
            }
            return null;
        }
        /// <summary>
        /// 获取数据列表.
        /// </summary>
        public static List<ES_SysInfoModel> GetList(ES_SysInfoModel model)
        {
            StringBuilder strSql = new StringBuilder(@"	 SELECT	[Id],	[Version],[UseSmtp],[SmtpServer]		,[SmtpPort],[SmtpAuth],[SmtpUseSsl],[SmtpMaxNum]		,[EmailSender],[EmailAddress],[EmailPassword],[UseSms]		,[UseIm],[Spec],[SysPwd],[TimeOut]		,[LoginNewsUrl],[LoginTitle],[UseOtpAuth],[OtpConfName]		,[SavePwd],[UseNfs],[LoginWindowCaption],[RegUserEnabled]		,[ResetPwd],[HasLoginTitle]	  FROM [ES_SysInfo]");

            // "1=1" lets every optional condition below start with "and", whether or not an
            // earlier one was added.
            strSql.Append(" WHERE 1=1 ");
            // With a null model no conditions are added, so all rows are selected.
            if (model != null)
            {
                // Numeric filters are added only for values above zero, so zero or a negative
                // value in the model means "do not filter", and a column can never be searched for
                // 0.
                if (model.Id > 0)
                {
                    strSql.Append(" and [Id]=@Id ");
                }
                // Version, SmtpServer and LoginNewsUrl are matched exactly, while the other text
                // columns below use a prefix LIKE.
                if (!string.IsNullOrWhiteSpace(model.Version))
                {
                    strSql.Append(" and [Version]=@Version ");
                }
                if (model.UseSmtp > 0)
                {
                    strSql.Append(" and [UseSmtp]=@UseSmtp ");
                }
                if (!string.IsNullOrWhiteSpace(model.SmtpServer))
                {
                    strSql.Append(" and [SmtpServer]=@SmtpServer ");
                }
                if (model.SmtpPort > 0)
                {
                    strSql.Append(" and [SmtpPort]=@SmtpPort ");
                }
                if (model.SmtpAuth > 0)
                {
                    strSql.Append(" and [SmtpAuth]=@SmtpAuth ");
                }
                if (model.SmtpUseSsl > 0)
                {
                    strSql.Append(" and [SmtpUseSsl]=@SmtpUseSsl ");
                }
                if (model.SmtpMaxNum > 0)
                {
                    strSql.Append(" and [SmtpMaxNum]=@SmtpMaxNum ");
                }
                if (!string.IsNullOrWhiteSpace(model.EmailSender))
                {
                    // The pattern is built from the parameter value with a trailing wildcard. Change these
                    // LIKE clauses together with the matching parameter values.
                    strSql.Append(" and [EmailSender] like RTRIM(@EmailSender)+'%' ");
                }
                if (!string.IsNullOrWhiteSpace(model.EmailAddress))
                {
                    // As with EmailSender, "abc " is trimmed to "abc", so the pattern "abc%"
                    // matches "abc" and "abcdef". A % or _ inside the value also acts as a LIKE
                    // wildcard.
                    strSql.Append(" and [EmailAddress] like RTRIM(@EmailAddress)+'%' ");
                }
                if (!string.IsNullOrWhiteSpace(model.EmailPassword))
                {
                    strSql.Append(" and [EmailPassword] like RTRIM(@EmailPassword)+'%' ");
                }
                if (model.UseSms > 0)
                {
                    strSql.Append(" and [UseSms]=@UseSms ");
                }
                if (model.UseIm > 0)
                {
                    strSql.Append(" and [UseIm]=@UseIm ");
                }
                if (!string.IsNullOrWhiteSpace(model.Spec))
                {
                    strSql.Append(" and [Spec] like RTRIM(@Spec)+'%' ");
                }
                if (!string.IsNullOrWhiteSpace(model.SysPwd))
                {
                    strSql.Append(" and [SysPwd] like RTRIM(@SysPwd)+'%' ");
                }
                if (model.TimeOut > 0)
                {
                    strSql.Append(" and [TimeOut]=@TimeOut ");
                }
                // Blank or whitespace-only strings add no condition, the same rule used for every
                // text filter here.
                if (!string.IsNullOrWhiteSpace(model.LoginNewsUrl))
                {
                    strSql.Append(" and [LoginNewsUrl]=@LoginNewsUrl ");
                }
                if (!string.IsNullOrWhiteSpace(model.LoginTitle))
                {
                    strSql.Append(" and [LoginTitle] like RTRIM(@LoginTitle)+'%' ");
                }
                if (model.UseOtpAuth > 0)
                {
                    strSql.Append(" and [UseOtpAuth]=@UseOtpAuth ");
                }
                if (!string.IsNullOrWhiteSpace(model.OtpConfName))
                {
                    strSql.Append(" and [OtpConfName] like RTRIM(@OtpConfName)+'%' ");
                }
                if (model.SavePwd > 0)
                {
                    strSql.Append(" and [SavePwd]=@SavePwd ");
                }
                if (model.UseNfs > 0)
                {
                    strSql.Append(" and [UseNfs]=@UseNfs ");
                }
                if (!string.IsNullOrWhiteSpace(model.LoginWindowCaption))
                {
                    strSql.Append(" and [LoginWindowCaption] like RTRIM(@LoginWindowCaption)+'%' ");
                }
                if (model.RegUserEnabled > 0)
                {
                    strSql.Append(" and [RegUserEnabled]=@RegUserEnabled ");
                }
                if (model.ResetPwd > 0)
                {
                    strSql.Append(" and [ResetPwd]=@ResetPwd ");
                }
                if (model.HasLoginTitle > 0)
                {
                    strSql.Append(" and [HasLoginTitle]=@HasLoginTitle ");
                }
            }
           

            try
            {
                
                // The model that chose the conditions is also the parameter source, so each @Name
                // added above binds to the property of the same name. Properties whose conditions
                // were skipped are simply not referenced.
                return DBWrapper.GetList<ES_SysInfoModel>(strSql.ToString(), "", model);

            }
            catch (Exception ex)
            {
                // model?.Id and JsonConvert.SerializeObject accept a null model, so building this
                // log message does not throw when no filter was given.
                LogHelper.Error("ES_SysInfoDAL.GetList(model.Id=" + model?.Id + ",model=" + JsonConvert.SerializeObject(model) , ex);
            }
            return null;
        }

     
    }
}
