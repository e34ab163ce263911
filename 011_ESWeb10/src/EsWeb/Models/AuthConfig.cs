/*
 * Builds a fixed in-memory table of access entries, one AuthInfo for each listed name pair with
 * three boolean flags. GetAll creates a new list on every call and adds the entries in a fixed
 * order, grouped under the in-line comments by the first name. What the three flags mean is
 * decided by AuthInfo, not here. No entry is read from configuration; the whole table is written
 * in code.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Web;
using System.Web.Mvc;
using System.Web.Routing;

namespace EsWeb.Models
{
    /// <summary>
    /// This class is to get the default auth config
    /// </summary>
    public class AuthConfig
    {
        /// <summary>
        /// Returns a new list on each call, so a caller may change it without affecting later
        /// calls. Every entry passes true as the second flag. The first flag is true for the
        /// AppSetting, StyleSetting, ImportUser, Main and WxSetting entries and for
        /// FormLayout/State, and false for all others.
        /// </summary>
        public List<AuthInfo> GetAll()
        {
            // Nothing here removes duplicates, so a pair added twice would appear twice, and
            // callers see the entries in the order they are added.
            var list = new List<AuthInfo>();
            //set appsetting
            list.Add(new AuthInfo("AppSetting", "Index", true, true, true));
            list.Add(new AuthInfo("AppSetting", "Save", true, true, true));
            //stylesetting
            list.Add(new AuthInfo("StyleSetting", "Theme", true, true, true));
            // Every AppSetting and StyleSetting entry passes true for all three flags.
            list.Add(new AuthInfo("StyleSetting", "List", true, true, true));
            list.Add(new AuthInfo("StyleSetting", "Setting", true, true, true));
            list.Add(new AuthInfo("StyleSetting", "Save", true, true, true));
            list.Add(new AuthInfo("StyleSetting", "Upload", true, true, true));
            //FormLayout
            list.Add(new AuthInfo("FormLayout", "State", true, true, true));
            // FormLayout/State differs from the rest of its group only in its first flag (true);
            // the other FormLayout entries are false, true, true.
            list.Add(new AuthInfo("FormLayout", "Index", false, true, true));
            list.Add(new AuthInfo("FormLayout", "ShowMbFuncs", false, true, true));
            list.Add(new AuthInfo("FormLayout", "FormLayoutSetting", false, true, true));
            list.Add(new AuthInfo("FormLayout", "FormLayoutInfo", false, true, true));
            list.Add(new AuthInfo("FormLayout", "ListDesign", false, true, true));
            list.Add(new AuthInfo("FormLayout", "SaveListDesigner", false, true, true));
            list.Add(new AuthInfo("FormLayout", "SaveFormDesigner", false, true, true));
            list.Add(new AuthInfo("FormLayout", "GetTempClass", false, true, true));
            list.Add(new AuthInfo("FormLayout", "GetRtfs", false, true, true));
            list.Add(new AuthInfo("FormLayout", "DeleteMbFunc", false, true, true));
            list.Add(new AuthInfo("FormLayout", "SaveMbFunc", false, true, true));
            list.Add(new AuthInfo("FormLayout", "UploadFile", false, true, true));
            list.Add(new AuthInfo("FormLayout", "FormDesign", false, true, true));
            list.Add(new AuthInfo("FormLayout", "SetPreview", false, true, true));
            list.Add(new AuthInfo("FormLayout", "CopyFromDesigner", false, true, true));
            list.Add(new AuthInfo("FormLayout", "AddEmptyWfTaskScenario", false, true, true));
            list.Add(new AuthInfo("FormLayout", "DeleteWfTaskScenario", false, true, true));
            list.Add(new AuthInfo("FormLayout", "ListTemplateDesign", false, true, true));
            //Home
            list.Add(new AuthInfo("Home", "Index", false, true, true));
            // StartUp is the only Home entry whose third flag is false.
            list.Add(new AuthInfo("Home", "StartUp", false, true, false));
            list.Add(new AuthInfo("Home", "Exit", false, true, true));
            list.Add(new AuthInfo("Home", "NoPermission", false, true, true));
            //ImportUser
            list.Add(new AuthInfo("ImportUser", "Index", true, true, false));
            // The ImportUser, Main, Qry, WxLink and WxSetting groups all pass false as the third
            // flag. Of these, ImportUser, Main and WxSetting pass true as the first flag, while
            // Qry and WxLink pass false.
            list.Add(new AuthInfo("ImportUser", "ImportUser", true, true, false));
            list.Add(new AuthInfo("ImportUser", "NextStep", true, true, false));
            list.Add(new AuthInfo("ImportUser", "PrevStep", true, true, false));
            list.Add(new AuthInfo("ImportUser", "GetESDeptTree", true, true, false));
            list.Add(new AuthInfo("ImportUser", "GetESUsers", true, true, false));
            list.Add(new AuthInfo("ImportUser", "Preparation", true, true, false));
            list.Add(new AuthInfo("ImportUser", "TestImport", true, true, false));
            //Main
            list.Add(new AuthInfo("Main", "Index", true, true, false));
            list.Add(new AuthInfo("Main", "WxSetting", true, true, false));
            //MbOpenInterface
            list.Add(new AuthInfo("MbOpenInterface", "SubmitWi", false, true, true));
            // MbOpenInterface entries use false, true, true, the same flags as the M and Form
            // groups.
            list.Add(new AuthInfo("MbOpenInterface", "PostSubmitWi", false, true, true));
            list.Add(new AuthInfo("MbOpenInterface", "AutoSubmit", false, true, true));
            list.Add(new AuthInfo("MbOpenInterface", "SendReminder", false, true, true));
            list.Add(new AuthInfo("MbOpenInterface", "ValidUrl", false, true, true));
            //M
            list.Add(new AuthInfo("M", "Index", false, true, true));
            list.Add(new AuthInfo("M", "Login", false, true, true));
            list.Add(new AuthInfo("M", "TestAction", false, true, true));
            list.Add(new AuthInfo("M", "LoginFromApp", false, true, true));
            list.Add(new AuthInfo("M", "Main", false, true, true));
            list.Add(new AuthInfo("M", "GetPageOfFormList", false, true, true));
            //Form
            list.Add(new AuthInfo("Form", "FormList", false, true, true));
            list.Add(new AuthInfo("Form", "NewForm", false, true, true));
            // These lines pass "M" as the first name although they sit under the Form comment;
            // each entry stores the first argument, and the comment has no effect.
            list.Add(new AuthInfo("M", "WiProc", false, true, true));
            list.Add(new AuthInfo("M", "ShowForm", false, true, true));
            list.Add(new AuthInfo("M", "DoWi", false, true, true));
            list.Add(new AuthInfo("M", "ShowError", false, true, true));
            list.Add(new AuthInfo("M", "RemoveRow", false, true, true));
            list.Add(new AuthInfo("M", "TodoSummary", false, true, true));
            list.Add(new AuthInfo("M", "SaveCase", false, true, true));
            list.Add(new AuthInfo("M", "SaveTempWi", false, true, true));
            list.Add(new AuthInfo("M", "SaveForm", false, true, true));
            list.Add(new AuthInfo("M", "SetAppServer", false, true, true));
            list.Add(new AuthInfo("M", "GetUserList", false, true, true));
            //Form
            list.Add(new AuthInfo("Form", "GetAllUsersInfo", false, true, true));
            list.Add(new AuthInfo("Form", "AcceptDetEntry", false, true, true));
            list.Add(new AuthInfo("Form", "AddEmptyRow", false, true, true));
            list.Add(new AuthInfo("Form", "FldChanged", false, true, true));
            list.Add(new AuthInfo("Form", "ExecRules", false, true, true));
            list.Add(new AuthInfo("Form", "CloseForm", false, true, true));
            list.Add(new AuthInfo("Form", "DeleteForm", false, true, true));
            list.Add(new AuthInfo("Form", "Undo", false, true, true));
            list.Add(new AuthInfo("Form", "GetList", false, true, true));
            list.Add(new AuthInfo("Form", "GetTree", false, true, true));
            list.Add(new AuthInfo("Form", "GetPositionInfo", false, true, true));
            // ReLogin is stored under "M" although it sits among the Form lines.
            list.Add(new AuthInfo("M", "ReLogin", false, true, true));
            list.Add(new AuthInfo("Form", "PopList", false, true, true));
            list.Add(new AuthInfo("Form", "GetDynamicStdName", false, true, true));
            list.Add(new AuthInfo("Form", "DownloadFromWxServer", false, true, true));
            list.Add(new AuthInfo("Form", "InterpretQRCode", false, true, true));
            list.Add(new AuthInfo("M", "DoWis", false, true, true));
            list.Add(new AuthInfo("M", "DealWis", false, true, true));
            list.Add(new AuthInfo("M", "Todolist", false, true, true));
            list.Add(new AuthInfo("M", "GetPageOfTodoList", false, true, true));
            list.Add(new AuthInfo("M", "DoingList", false, true, true));
            list.Add(new AuthInfo("M", "Checkin", false, true, true));
            list.Add(new AuthInfo("M", "UploadFile", false, true, true));
            list.Add(new AuthInfo("M", "BackWorkItem", false, true, true));
            list.Add(new AuthInfo("M", "FormatSize", false, true, true));
            //Qry
            list.Add(new AuthInfo("Qry", "Index", false, true, false));
            list.Add(new AuthInfo("Qry", "GetPageOfQry", false, true, false));
            list.Add(new AuthInfo("Qry", "ShowQry", false, true, false));
            //WxLink
            list.Add(new AuthInfo("WxLink", "Index", false, true, false));
            list.Add(new AuthInfo("WxLink", "Todo", false, true, false));
            list.Add(new AuthInfo("WxLink", "Main", false, true, false));
            list.Add(new AuthInfo("WxLink", "DoWi", false, true, false));
            //WxSetting
            list.Add(new AuthInfo("WxSetting", "Index", true, true, false));
            list.Add(new AuthInfo("WxSetting", "AddApp", true, true, false));
            list.Add(new AuthInfo("WxSetting", "NextStep", true, true, false));
            list.Add(new AuthInfo("WxSetting", "PrevStep", true, true, false));
            list.Add(new AuthInfo("WxSetting", "Cancel", true, true, false));
            list.Add(new AuthInfo("WxSetting", "SetApp", true, true, false));
            list.Add(new AuthInfo("WxSetting", "DelApp", true, true, false));
            list.Add(new AuthInfo("WxSetting", "PreviewMenu", true, true, false));
            list.Add(new AuthInfo("WxSetting", "CreateMenu", true, true, false));
            list.Add(new AuthInfo("WxSetting", "Update", true, true, false));
            // Preview/Preview sits after the WxSetting group but uses false, true, true rather
            // than WxSetting's true, true, false.
            list.Add(new AuthInfo("Preview", "Preview", false, true, true));
            return list;
        }
    }
}
