/*
 * Shows and edits the shared application settings. Index renders the current AppSetting instance,
 * and Save copies each recognised "cfg-" form field onto that same instance, then persists it. A
 * field missing from the post, or a number that fails to parse, leaves its stored value unchanged.
 */
using ESCore;
using ObmeNix.Models;
using System;
using System.Linq;
using System.Web;
using System.Web.Mvc;

namespace ObmeNix.Controllers
{
    /// <summary>
    /// 系统设置
    /// </summary>
    public class AppSettingController : _BaseController
    {
        public AppSettingController() : base(true) { }

        public ActionResult Index()
        {
            var model = AppSetting.Current;
            return View(model);
        }


        [HttpPost]
        public JsonResult Save(FormCollection form)
        {
            int num = 0;
            // The same num is reused for every numeric field, but each assignment runs only when
            // its own parse succeeded.
            if (form.AllKeys.Contains("cfg-FillInReturnPage") && int.TryParse(form["cfg-FillInReturnPage"], out num))
            {
                AppSetting.Current.Setting.FillInReturnPage = num;
            }
            if (form.AllKeys.Contains("cfg-ShowAllClass") && int.TryParse(form["cfg-ShowAllClass"], out num))
            {
                AppSetting.Current.Setting.ShowAllClass = num;
            }
            // Text fields are stored exactly as posted, including an empty string.
            if (form.AllKeys.Contains("cfg-WorkItemPrompt"))
            {
                AppSetting.Current.Setting.WorkItemPrompt = form["cfg-WorkItemPrompt"];
            }
            if (form.AllKeys.Contains("cfg-BarcodeSearchForm") && int.TryParse(form["cfg-BarcodeSearchForm"], out num))
            {
                // Only "1" turns the flag on; any other integer, such as "0" or "2", stores false.
                AppSetting.Current.Setting.BarcodeSearchForm = num == 1;
            }
            if (form.AllKeys.Contains("cfg-AppTitle"))
            {
                AppSetting.Current.Setting.AppTitle = form["cfg-AppTitle"];
            }
            if (form.AllKeys.Contains("cfg-ScenarioLayout") && int.TryParse(form["cfg-ScenarioLayout"], out num))
            {
                // The integer is cast without a range check, so a number with no matching enum
                // member is stored as it is.
                AppSetting.Current.Setting.ScenarioLayout = (Enum_ScenarioLayout)num;
            }

            // This runs even when no field matched, and the reply reports success without checking
            // the outcome.
            AppSetting.Current.Save();
            return Json(new { success = true });
        }
    }
}
