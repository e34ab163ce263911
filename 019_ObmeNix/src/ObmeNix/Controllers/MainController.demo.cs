/*
 * A test action that appends 50 generated fans to the current connection's fan table and then
 * returns to the fan list of the given account.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using ESCore;
using BriroDor.Models;
using BriroDor.ValueObject;
using BriroDor.Public;
using ClESRule;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ObmeNix.Models;
using CLDBCommon;
using wxCrypt;

namespace ObmeNix.Controllers
{
    public partial class MainController : _BaseController
    {
        //测试工具用，测试设置一定数量的粉丝信息
        public ActionResult TestBatchInsertFans(int mpId)
        {
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return RedirectToAction("ShowWxFansList", new { mpId=mpId});
            }
            EsWxFanManager fanMan = new EsWxFanManager(connState.db);
            //获取当前数据量
            int curCount = fanMan.GetAll().Count();
            List<EsWxFan> fanList = new List<EsWxFan>();
            for (int i = curCount ; i < 50+curCount; i++)
            {
                // Every text field of a generated fan gets the same prefix followed by the running
                // number.
                fanList.Add(new EsWxFan() { Name = "测试批量" + i,
                                            Mobile = "测试批量" + i,
                                            OpenId = "测试批量" + i,
                                            Region = "测试批量" + i,
                                            WxAccount = "测试批量" + i,
                                            Tags = "测试批量" + i,
                                            Remark ="测试批量" + i,
                                            MobileOS = "测试批量" + i
                                            });
            }
            fanMan.BatchInsert(fanList);
            return RedirectToAction("ShowWxFansList", new { mpId=mpId});
        }
    }
}
