/*
 * Manages data source registrations and Excel source uploads. Add and Update first probe the
 * connection with TestConn. Only then do they build or load a cESDataSource, copy the model's
 * fields into it and hand it to an ESDataSourceRepo connected through the cached session's
 * connection; Delete uses the same repository. Reads go through ES_DataSourceDAL against the
 * current application's database, and GetZNode reshapes that list into flat tree-node JSON.
 * UploadFile stores an accepted spreadsheet under the configured resource root and records its
 * path in the model's DataSrc.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.DAL;
using MiviBex.Model;
using MiviBex.Common;
using System.IO;
using System.Web;
using CLDBCommon;

namespace MiviBex.BLL
{
    public class ES_DataSourceBLL
    {
        public static bool TestConn(ES_DataSourceModel model, ref string errMsg)
        {
            var dbAgent = new CLDBCommon.DBAgent();
            var bRet = true;
            // Only DbmsType 0 is probed; any other type skips the check and reports success with
            // errMsg untouched.
            if(model.DbmsType == 0) //SQL
            {
                bRet = dbAgent.CanConnect((CESEnum_DBMSType)model.DbmsType, model.DataSrc, model.Port, model.Db, model.UId, model.Pwd, null);
                if (!bRet)
                    errMsg = dbAgent.ErrDesc ?? "";
            }          
            return bRet;
        }

        /// <summary>
        /// 添加数据源
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        public static RetInfo Add(ES_DataSourceModel model, ES_SesLogModel user)
        {
            var errMsg = "";
            // A failed probe skips the repository entirely and returns ERR_UNKNOWN carrying the
            // connection error text from TestConn.
            if (TestConn(model, ref errMsg))
            {
                model.CreTime = DateTime.Now;
                ESDataSourceRepo dsRepo = new ESDataSourceRepo();
                dsRepo.Connect(ES_SesLogBLL.GetByCache().Conn);

                var ds = new cESDataSource();
                ds.Name = model.DsName;
                // SqlHomeInst is true only when SubType is 1; SubType itself is also copied
                // unchanged below.
                ds.SqlHomeInst = model.SubType == 1;
                ds.DsType =(CESEnum_DsType)model.DsType;
                ds.DbmsType =(CESEnum_DBMSType)model.DbmsType;
                ds.DataSrc = model.DataSrc;
                ds.Port = model.Port;
                ds.UId = model.UId;
                ds.Pwd = model.Pwd;
                ds.Db = model.Db;
                ds.Pwd = model.Pwd;
                ds.LnkServerName = model.LnkServerName;
                ds.SubType = model.SubType;
                ds.TransType = (CESEnum_DBTransType)model.SupportTrans;
                ds.CreTime = DateTime.Now;
                ds.CreUid = user.UserId;
                ds.CreUName = user.UserName;
                ds.State = model.State;
                
                //数据源名称不允许重复
                if (!dsRepo.CheckUnique(ds, ref errMsg))
                    return new RetInfo() { status = (int)ErrCode.ERR_NAME_ALREADY_HAS, msg = LangHelper.GetString("数据源名称已存在") };

                // This point is reached only after CheckUnique has passed; a false result from
                // registration maps to ERR_UNKNOWN with a localized message.
                if (!dsRepo.RegisterFDS(ds))
                    return new RetInfo() { status = (int)ErrCode.ERR_UNKNOWN, msg = LangHelper.GetString("注册数据源未知异常") };

                //里面是修改了注册码的
                model.DsId = ds.Id;

                // At this point model.DsId holds the id that ds received, so the caller can read
                // the new record's id from its own model.
                return new RetInfo() { status = (int)ErrCode.SUCCESS };
            }
           
            return new RetInfo() { status = (int)ErrCode.ERR_UNKNOWN, msg = errMsg};
        }




        /// <summary>
        /// 修改数据源
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        public static RetInfo Update(ES_DataSourceModel model, ES_SesLogModel user)
        {
            var errMsg = "";

            if (TestConn(model, ref errMsg))
            {
                ESDataSourceRepo dsRepo = new ESDataSourceRepo();
                dsRepo.Connect(ES_SesLogBLL.GetByCache().Conn);

                // The stored record is loaded by DsId and overwritten field by field; DsName,
                // CreTime and the creator fields are not copied, so Update leaves the name and
                // creation data as they were.
                var ds = dsRepo.GetOne(model.DsId);
                ds.SqlHomeInst = model.SubType == 1;
                ds.DsType = (CESEnum_DsType)model.DsType;
                ds.DataSrc = model.DataSrc;
                ds.Port = model.Port;
                ds.UId = model.UId;
                ds.Pwd = model.Pwd;
                ds.Db = model.Db;
                ds.Pwd = model.Pwd;
                ds.LnkServerName = model.LnkServerName;
                ds.SubType = model.SubType;
                ds.TransType = (CESEnum_DBTransType)model.SupportTrans;
                ds.State = model.State;
                ds.UpdUid = user.UserId;
                ds.UpdUName = user.UserName;
                ds.UpdTime = DateTime.Now;

                //注册不成功
                if (!dsRepo.RegisterFDS(ds))
                    return new RetInfo() { status = (int)ErrCode.ERR_UNKNOWN, msg = LangHelper.GetString("修改数据源未知异常")};


                return new RetInfo() { status = (int)ErrCode.SUCCESS};
            }
            
           
            return new RetInfo() { status = (int)ErrCode.ERR_UNKNOWN, msg = errMsg};
        }

 

        /// <summary>
        /// 删除数据源
        /// </summary>
        /// <param name="dsId"></param>
        /// <returns></returns>
        public static bool Delete(int dsId)
        {
            ESDataSourceRepo dsRepo = new ESDataSourceRepo();
            // Delete does not probe any connection; the repository result is returned directly as
            // the success flag.
            dsRepo.Connect(ES_SesLogBLL.GetByCache().Conn);

            return dsRepo.Delete(dsId);          
        }

        /// <summary>
        ///  获取数据源
        /// </summary>
        /// <returns></returns>
        public static ES_DataSourceModel Get(ES_DataSourceModel model)
        {
            // Both reads use the database of the current session's application, resolved by
            // ES_ApplicationBLL.GetDBName.
            return ES_DataSourceDAL.Get(model, ES_ApplicationBLL.GetDBName());           
        }


        /// <summary>
        ///  获取数据源
        /// </summary>
        /// <returns></returns>
        public static List<ES_DataSourceModel> GetList()
        {
           
            return ES_DataSourceDAL.GetList(ES_ApplicationBLL.GetDBName()).ToList();

         
        }


        public static string GetZNode()
        {
            var source = GetList();

            // Every source becomes a root node (pId 0, level 0, not a parent) whose id is DsId and
            // whose name and t both carry DsName; for example, DsId 5 named Sales gives id 5, pId
            // 0, name Sales and t Sales.
            var list = source.Select(o =>
            new
            {
                id = o.DsId,
                pId = 0, 
                name = o.DsName,
                isParent = false,
                open = false,
                accessMode = "",
                level = 0,
                sort = 0,
                t = o.DsName,
                state = 0
            });
              
            return list.ToJson();
        }


        /// <summary>
        /// 上传Excel数据源文件
        /// </summary>
        /// <param name="file"></param>
        /// <param name="fileFormName"></param>
        /// <param name="ds"></param>
        /// <returns></returns>
        public static RetInfo UploadFile(HttpPostedFile file, string fileFormName, ES_DataSourceModel ds)
        {
            // An empty upload is treated as success and leaves ds.DataSrc unchanged.
            if (file.ContentLength == 0)
            {
                return new RetInfo(ErrCode.SUCCESS);
            }
            //文件扩展名
            var expectExt = new List<string> { ".xls", ".xlsx" };
            // The extension is lowercased before the check, so Book.XLSX is accepted as .xlsx.
            string ext = Path.GetExtension(file.FileName).ToLower();
            if (!expectExt.Contains(ext))
            {
                LogHelper.Error($"上传文件格式不正确,当前扩展名:{ext} ,期望扩展名{expectExt.ToArray().ToArrayString()}");
                return new RetInfo(ErrCode.ERR_TYPE_INCORRECT, LangHelper.GetString("上传文件格式不正确,期望格式") + expectExt.ToArray().ToArrayString().Replace("[",""));
            }


            //获取唯一的文件token
            CommonHelper.GenToken();

            string fileName = Path.GetFileName(file.FileName);
            // The stored name gets a prefix, has the extension inside the original name replaced
            // with an underscore, and gets an 8-character random code; for example, report.xls
            // becomes Sys_DS_Excel_report_ plus the code plus .xls.
            string filePath = "Sys_DS_Excel_" + fileName.Replace(ext, "_") + RandomHelper.RandCode(8) + ext;
            //如果文件目录不存在
            if (!Directory.Exists(ConfigHelper.GetValue("ResourceRoot") + "/Resource/原始数据/Excel"))
            {
                //创建文件目录
                Directory.CreateDirectory(ConfigHelper.GetValue("ResourceRoot") + "/Resource/原始数据/Excel");
            }


            // The path is the Excel folder created above joined to the file name, and the full
            // path is stored as the DataSrc.
            string fileFullPath = ConfigHelper.GetValue("ResourceRoot") + "/Resource/原始数据/Excel/" + filePath;
            // The file is written before DataSrc is set, so the model points at the file only
            // after it has been saved.
            file.SaveAs(fileFullPath);

            ds.DataSrc = fileFullPath;
            return new RetInfo(ErrCode.SUCCESS);
        }
    }
}
