/*
 * Holds shared helpers for mobile form and query pages, all working through the inherited
 * connection state st. One group builds JS-API signature strings for WeChat, DingTalk and Feishu
 * clients. AddJsConfgOnForm combines those signatures with client-type flags into a single object
 * for the page. Other helpers set up a function entry together with its inventory list, copy
 * custom-content items into inventory column definitions, give query objects their runtime ids,
 * and resolve picture files in WorkDir. The rest work out a field's base type and input style, and
 * check access through WeChat official-account menus.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Threading;
using ESBasic;
using ESBasic.ObjectManagement;


using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using EsWeb.Models;

namespace EsWeb.Controllers
{
    /// <summary>
    /// Has no public actions of its own; derived API controllers call these protected helpers,
    /// which read and write data through the inherited st.
    /// </summary>
    public class MbFormBaseController : BaseApiController
    {
        #region script
        /// <summary>
        /// Returns an empty string when agentId is 0 or no WeChat helper is found for it; otherwise
        /// returns the helper's signature for the given url. The ref string filled by the lookup is
        /// not used.
        /// </summary>
        protected string _GetWxConfigInfo(int agentId, string url)
        {
            string configInfo = "";
            if (agentId != 0)
            {
                string s = "";
                IWxHelper wx = StateManager.GetWxHelper(agentId, ref s);
                if (wx != null)
                {
                    configInfo = wx.GetJsApiSignature(url);
                }
            }

            return configInfo;
        }
        /// <summary>
        /// Same pattern as _GetWxConfigInfo, but uses a long DingTalk agent id and the DingTalk
        /// helper.
        /// </summary>
        protected string _GetDingConfigInfo(long agentId, string url)
        {
            string configInfo = "";
            if (agentId != 0)
            {
                string s = "";
                IDingHelper oDing = StateManager.GetDingHelper(agentId, ref s);
                if (oDing != null)
                {
                    configInfo = oDing.GetJsApiSignature(url);
                }
            }

            return configInfo;
        }
        /// <summary>
        /// Same pattern again, keyed by a Feishu app id instead of a number; an empty appId yields
        /// an empty result.
        /// </summary>
        protected string _GetFsConfigInfo(string appId, string url)
        {
            string configInfo = "";
            if (appId != "")
            {
                string s = "";
                IFsHelper oFs = StateManager.GetFsHelperByAppId(appId,ref s);
                if (oFs != null)
                {
                    configInfo = oFs.GetJsApiSignature(url);
                }
            }

            return configInfo;
        }


        #endregion
        
        #region Wi or Function
        protected void MakeWaterMarkingWrapper(MbFuncInfo func)
        {
            // Creates a default watermark holder when none is set, so the lines below can read
            // WaterMarking without a null check.
            func.ESWaterMarking = func.ESWaterMarking ?? new ESWaterMarking();
            string path = func.ESWaterMarking.WaterMarking.ImagePath;
            if (!string.IsNullOrWhiteSpace(path))
            {
                // If no ".png" copy exists yet, the file is renamed to carry that extension. If
                // one already exists, the original is left in place and the stored path still
                // points to the ".png" copy.
                if(!System.IO.File.Exists(path+".png"))
                {
                    System.IO.File.Move(path, path + ".png");
                    System.IO.File.Delete(path);
                }

                path = path + ".png";
                // Only a relative form of the path is kept, so the stored value does not depend on
                // the server's absolute directory.
                func.ESWaterMarking.WaterMarking.ImagePath = Util.MakeRelative(path);
            }
            else
            {
                // A blank or whitespace path is normalised to an empty string.
                func.ESWaterMarking.WaterMarking.ImagePath = "";
            }

        }

        /// <summary>
        /// Converts list items that carry CustomContentInnerSpec into inventory column definitions
        /// (ItemAdvs). It only does this when the inventory has no plain Items and no ItemAdvs yet,
        /// and then saves the inventory.
        /// </summary>
        protected void SyncCustomContentTable(MbInventoryList inventory, ESRtTables tableList)
        {
            MbListItemRepository repo = new MbListItemRepository(st);
            List<MbListItem> lstAll = repo.GetAll(inventory.ListId); //有可能查不到MbListItem
            var lst = from o in lstAll where !string.IsNullOrWhiteSpace(o.CustomContentInnerSpec) select o;
            if (lst.Count() > 0 && inventory.Items.Count == 0 )
            {
                // This only proceeds when ItemAdvs is null or empty. When it is null, a new list
                // is created first so the loop below can fill it.
                bool dbColum = inventory.ItemAdvs == null || inventory.ItemAdvs.Count == 0;
                if (dbColum)
                {
                    if (inventory.ItemAdvs == null)
                    {
                        inventory.ItemAdvs = new List<MbInventoryItemAdv>();
                    }
                    //一个rtId由一个fieldId组成
                    Dictionary<int, int> dicForQueryOneFld = new Dictionary<int, int>();
                    foreach (ESRtTable rt in tableList)
                    {
                        foreach (ESRtField fld in rt.Fields)
                        {
                            // Maps each field's BaseFldId to its runtime field Id. Two fields
                            // sharing a BaseFldId make Add throw.
                            dicForQueryOneFld.Add(fld.BaseFldId, fld.Id);
                        }
                    }

                    //构造ItemAdv
                    foreach (MbListItem item in lst)
                    {
                        // The spec and the content are parallel comma lists, and entry i of one
                        // goes with entry i of the other. The content list therefore needs at
                        // least as many entries as the spec list.
                        string[] rtIdFldId = item.CustomContentInnerSpec.Split(',');
                        string[] contents = item.CustomContent.Split(',');
                        for (int i = 0; i < rtIdFldId.Length; i++)
                        {
                            // Takes the part after the first dot inside the braces, for example
                            // "{12.34}" becomes "12.34" and then 34. That number is looked up as a
                            // BaseFldId. An entry with no dot makes index 1 out of range.
                            int rtIdOffld = ConvertHelper.ToInt32(rtIdFldId[i].TrimStart('{').TrimEnd('}').Split('.')[1]);
                            string sysVarOtitle = contents[i].TrimStart('{').TrimEnd('}');
                            // Spec entries whose base field is not in the given tables are
                            // skipped, so OrdNum can have gaps.
                            if (dicForQueryOneFld.ContainsKey(rtIdOffld))
                            {
                                // A mapped field id of 0 or less is treated as a system variable.
                                // SysVar is filled only when the content text starts with
                                // "sysVar.".
                                inventory.ItemAdvs.Add(new MbInventoryItemAdv()
                                {
                                    FldId = dicForQueryOneFld[rtIdOffld],
                                    ListId = inventory.ListId,
                                    OrdNum = i + 1,
                                    SysVar = (sysVarOtitle.StartsWith("sysVar.")) ? sysVarOtitle : "",
                                    Title = sysVarOtitle,
                                    ShowType = ((dicForQueryOneFld[rtIdOffld] <= 0)) ? Enum_MbInventoryItemAdvShowType.isSysVar : Enum_MbInventoryItemAdvShowType.isField,
                                    HideLabel = 0,
                                    FontSize = 10,
                                    Align = "left",
                                    ColSpan = 1,
                                });
                            }

                        }
                    }
                    if (inventory.ItemAdvs.Count > 0)
                    {
                        // Sets one column per generated ItemAdv so every entry fits in a single
                        // row, with titles above the values.
                        inventory.ColNumEachRow = inventory.ItemAdvs.Count;
                        inventory.ShowType = Enum_MbInventoryShowType.Normal;
                        inventory.FldTitlePos = Enum_RangeFldTitlePos.top;

                        MbInventoryListRepository invRepo = new MbInventoryListRepository(st,false);
                        invRepo.Save(inventory);
                    }
                }
            }
            //把自定义内容 字段对应到 fldId上
        }

        /// <summary>
        /// Sets RtId on every query-type BO to the Id of the query whose ObjId matches. Non-query
        /// BOs, and queries with no match, keep their RtId.
        /// </summary>
        protected void FillQryId2RtId(cBOs bos)
        {
            ESQryRepo repo = new ESQryRepo();
            repo.Connect(st, "", "");
            // All queries are loaded once before the loop, so the per-BO lookup runs in memory and
            // does not query again.
            cESQrys all = repo.GetAll(false, "");
            cESQrys lst = null;
            foreach (cBO t in bos)
            {
                if (t.ObjType == CESEnum_objType.objQry)
                {
                    if(lst == null)
                    {
                        lst = all;
                    }
                    if (lst != null)
                    {
                        var qry = (from it
                                    in lst
                                    where it.ObjId == t.ObjId
                                    select it).FirstOrDefault();
                        if (qry != null)
                        {
                            t.RtId = qry.Id.ToString();
                        }
                    }
                }
            }
            

        }

        /// <summary>
        /// bizfunc 与 qry都初始化
        /// 表单参数设置
        /// </summary>
        protected void InitFormOrQryFunc(string linkId, bool isQry = false, bool enable = false)
        {
            cUserTmpAcl acl = null;
            // DirectFill is only true for business functions whose current user may create a new
            // case. For queries it is always false, and queries also get a fixed search icon as
            // JSON.
            MbFuncInfo func = new MbFuncInfo()
            {
                DirectFill = !isQry && Models.IESWebCore.GetInstance().UserCanNewCase(st, linkId, st.loginInfo.userId, ref acl),
                IsOuterLink = false,
                LinkUserId = 0,
                Enable = enable,
                LinkType = isQry ? 1 : 0,
                IconProp = isQry ? ConvertHelper.ToJson(new Models.IconProp() { icon= "FileSearchTwo" }) : "",
            };

            if (isQry)
            {
                //QryList
                ESQryRepo qryRepo = new ESQryRepo();
                qryRepo.Connect(st, "", "");
                cESQry qry = qryRepo.GetOne(ConvertHelper.ToInt32(linkId));
                // On a failed lookup the repository's error is passed to EchoError before the
                // query's fields are read.
                if (qry == null)
                {
                    EchoError(qryRepo);
                }
                func.LinkId = qry.Id.ToString();
                func.FuncName = qry.Name;
                func.FuncNo = qry.No;
                func.ClassId = qry.ClassId;
                func.ClassName = qry.ClassName;
                func.Path = qry.ClassPath;
                func.Icon = qry.LogoPath;
            }
            else
            {
                //BizFunclist
                cBORepo bizRepo = new cBORepo();
                bizRepo.Connect(st, "", "");
                // Business functions are looked up by their runtime id string, whereas queries are
                // looked up by linkId parsed as an integer.
                cBO biz = bizRepo.GetOneByRtId(linkId, false);
                if (biz == null)
                {
                    EchoError(bizRepo);
                }
                func.LinkId = biz.RtId;
                func.FuncName = biz.Name;
                func.FuncNo = biz.No;
                func.ClassId = biz.ClassId;
                func.ClassName = biz.ClassName;
                func.Path = biz.ClassPath;
                func.Icon = biz.LogoPath;
            }


            // The inventory is saved before the function record so that its generated ListId can
            // be stored in func.FormList.
            MbInventoryListRepository inventoryRepo = new MbInventoryListRepository(st, func.LinkType == 1);
            MbInventoryList inventory = new MbInventoryList()
            {
                ColNumEachRow = 1,
                ShowType = Enum_MbInventoryShowType.Normal,
                FldTitlePos = Enum_RangeFldTitlePos.left,
            };
            //表单清单准备
            inventoryRepo.Save(inventory);
            func.FormList = inventory.ListId;


            MbFuncInfoRepository repo = new MbFuncInfoRepository();
            repo.Connect(st,"","");
            // Saving with the second argument true and func passed by ref; a failure is reported
            // through EchoError.
            if (!repo.Save(ref func, true))
            {
                EchoError(repo);
            }
           


        }
        #endregion


        #region wx function
        /// <summary>
        /// Rewrites each function's watermark Word with the per-item Desc2Spec_ overload, passing
        /// LinkType and LinkId; desc2Spec chooses the direction. Each item must already have
        /// ESWaterMarking set.
        /// </summary>
        protected void Desc2Spec_(List<MbFuncInfo> infos, bool desc2Spec)
        {
            if (infos.Count == 0)
            {
                return;
            }
            foreach (var a in infos)
            {
                a.ESWaterMarking.WaterMarking.Word = Desc2Spec_(a.LinkType, a.LinkId, a.ESWaterMarking.WaterMarking.Word, desc2Spec);
            }
        }
        /// <summary>
        /// The st parameter hides the controller's own st field inside this method. The method may
        /// also write wxAgentId back into st.clientInfo.
        /// </summary>
        protected object AddJsConfgOnForm(CESTypeConnState st, bool bNeedDeviceAccess, bool CanSaveTempWi = false, string url = "")
        {
            Models.StateManager.TLoginFrom from = Models.StateManager.CheckLoginType(Request.UserAgent);
            if (from.bFromWX)
            {
                // A WeChat client without an agent id gets one looked up from the database; -1
                // means none was found, and the id is then left at 0.
                if (st.clientInfo.wxAgentId == 0)
                {
                    int wxAgentId = Models.StateManager.AllWxApps.GetAgentId(st.db);
                    if (wxAgentId != -1)
                    {
                        st.clientInfo.wxAgentId = wxAgentId;
                    }
                }
            }
            
            string wxConfigInfo = "";
            // Signatures are only made when device access is requested. An explicit url is
            // URL-decoded and signed; otherwise the current request's absolute URI is signed.
            if (st.clientInfo.wxAgentId != 0 && bNeedDeviceAccess)
            {
                string sUrl = "";
                if (!String.IsNullOrWhiteSpace(url))
                {
                    sUrl = System.Web.HttpUtility.UrlDecode(url);
                }
                else
                {
                    sUrl = Request.Url.AbsoluteUri;
                }
                // Logs both the request URI and the decoded url argument, whichever of them was
                // used.
                Models.StateManager.log.log("AddJsConfgOnForm sUrl:" + Request.Url.AbsoluteUri + "|" + System.Web.HttpUtility.UrlDecode(url));
                wxConfigInfo = _GetWxConfigInfo(st.clientInfo.wxAgentId, sUrl);
            }

            string dingConfigInfo = "";
            string fsConfigInfo = "";
            // DingTalk and Feishu signatures are only made when the login feature level is 4 or
            // higher. Otherwise both stay empty strings even if the client has ids for them.
            if (st.loginInfo.feature >= 4)
            {
                if (st.clientInfo.dingAgentId != 0 && bNeedDeviceAccess)
                {
                    string sUrl = "";
                    if (!String.IsNullOrWhiteSpace(url))
                    {
                        sUrl = System.Web.HttpUtility.UrlDecode(url);
                    }
                    else
                    {
                        sUrl = Request.Url.AbsoluteUri;
                    }
                    dingConfigInfo = _GetDingConfigInfo(st.clientInfo.dingAgentId, sUrl);
                }

                if (!String.IsNullOrEmpty(st.clientInfo.fsAppId) && bNeedDeviceAccess)
                {
                    string sUrl = "";
                    if (!String.IsNullOrWhiteSpace(url))
                    {
                        sUrl = System.Web.HttpUtility.UrlDecode(url);
                    }
                    else
                    {
                        sUrl = Request.Url.AbsoluteUri;
                    }
                    fsConfigInfo = _GetFsConfigInfo(st.clientInfo.fsAppId, sUrl);
                }
            } 
            
            // Lng is the lower-cased UI culture name, for example "zh-CN" becomes "zh-cn". The
            // from.* flags report which client kind the user agent was detected as.
            return new { wxConfigInfo, dingConfigInfo, fsConfigInfo, WebAppRoot = Models.WebUtility.GetAppRoot(Request), CanDeviceAccess = bNeedDeviceAccess, from.bFromPc, from.bFromAndroid, from.bFromIOS, from.bFromWX, from.bFromWXmini,from.bFromDing ,from.bFromFs, AllowTempWi = CanSaveTempWi,Lng = Thread.CurrentThread.CurrentUICulture.Name.ToLower() };
        }
        #endregion


        #region inventory pic
        /// <summary>
        /// Maps each picture number to a relative path in WorkDir and returns null for a null or
        /// empty input. Numbers already on disk are resolved locally; the rest are downloaded in
        /// one batch call.
        /// </summary>
        protected Dictionary<string, string> GetPicFldPath(List<string> picNos)
        {
            if (picNos == null || picNos.Count == 0) { return null; }
            // Duplicates are removed so that the dictionary Add calls below cannot fail on a
            // repeated number.
            picNos = picNos.Distinct().ToList();
            Dictionary<string, string> exists = new Dictionary<string, string>();
            foreach (string no in picNos)
            {
                try
                {
                    string[] files = Directory.GetFiles(WorkDir, no + ".*");
                    if (files.Length > 0)
                    {
                        // The path returned is the derived name with "_1" before the extension,
                        // not the file that was found. For example, a found "7.jpg" is returned as
                        // "7_1.jpg".
                        string file = no + "_1" + Path.GetExtension(files[0]);
                        exists.Add(no, Util.MakeRelative(WorkDir + Path.DirectorySeparatorChar + file));
                    }
                }
                catch
                { }
            }
            picNos = picNos.Where(it => !exists.ContainsKey(it)).ToList();
            if (picNos.Count > 0)
            {
                ESCasePic picManager = new ESCasePic();
                picManager.Connect(st, "", "");
                Dictionary<string, string> dic = picManager.GetPicsToLocal(String.Join(",", picNos), WorkDir, true);
                foreach (string n in dic.Keys.ToArray())
                {
                    // Applies the same "_1" naming to downloaded files, for example "abc.png"
                    // becomes "abc_1.png".
                    dic[n] = Path.GetFileNameWithoutExtension(dic[n]) + "_1" + Path.GetExtension(dic[n]);
                    exists.Add(n, Util.MakeRelative(WorkDir + Path.DirectorySeparatorChar + dic[n]));
                }
            }

            return exists;
        }
        #endregion


        #region  vConfig
        /// <summary>
        /// The three system-variable names listed in GetInventorySysVarArr map to 0. Any other
        /// value is converted with ConvertHelper.ToInt32.
        /// </summary>
        protected int GetInventoryFld(string rtfId)
        {
            switch (rtfId)
            {
                case "sysVar.RcId": return 0;
                case "sysVar.SysFillUser": return 0; ;
                case "sysVar.SysFillTime": return 0; ;
                default: ;
                    break;

            }
            return ConvertHelper.ToInt32(rtfId);

        }

        protected string[] GetInventorySysVarArr()
        {
            return new string[] { "sysVar.RcId", "sysVar.SysFillUser", "sysVar.SysFillTime" };
        }

        /// <summary>
        /// Fills bt from the field's special base type, then stdId and the display name (alias if
        /// set, else name), then sty. Special types not tested here leave bt as the caller passed
        /// it.
        /// </summary>
        protected void GetFldBaseTypeAndStyle(ref int bt, ref string sty, ref string fldAliasOrName, ref int stdId, string inputStyle, ESRtField f, string styleFactor = "" )
        {
            sty = inputStyle;
            CesEnum_UseTypeOf2dBarcode use = CesEnum_UseTypeOf2dBarcode.kUseTypeIsDecode;
            if (f != null)
            {
                if (f.SpecialBaseType == CESEnum_SpecialBaseType.qrcode)
                {
                    var barcodeStd = f.FldStdList;
                    // For QR-code fields the barcode use type is read from the first standard
                    // entry, or the default value when the list is empty.
                    use = (from m in barcodeStd select m.UseTypeOf2dBarcode).FirstOrDefault();
                }
                if (f.SpecialBaseType == CESEnum_SpecialBaseType.str)
                {
                    bt = (int)CESEnum_SpecialBaseType.str;
                }
                else if (f.SpecialBaseType == CESEnum_SpecialBaseType.qrcode)
                {
                    bt = use != CesEnum_UseTypeOf2dBarcode.kUseTypeIsEncode ? (int)CESEnum_SpecialBaseType.qrcode : (int)CESEnum_SpecialBaseType.qrcode;
                }
                else if (f.SpecialBaseType == CESEnum_SpecialBaseType.location)
                {
                    bt = (int)CESEnum_SpecialBaseType.location;
                }
                else if (f.SpecialBaseType == CESEnum_SpecialBaseType.str)
                {
                    bt = 16;
                }
                else if (f.SpecialBaseType == CESEnum_SpecialBaseType.file)
                {
                    bt = 17;
                }
                else if (f.SpecialBaseType == CESEnum_SpecialBaseType.pic)
                {
                    bt = (int)CESEnum_SpecialBaseType.pic;
                }
                else if (f.SpecialBaseType == CESEnum_SpecialBaseType.pic)
                {
                    bt = (int)CESEnum_SpecialBaseType.pic;
                }
                else if (f.SpecialBaseType == CESEnum_SpecialBaseType.str)
                {
                    bt = (int)CESEnum_SpecialBaseType.str;
                }
                else if (f.SpecialBaseType == CESEnum_SpecialBaseType.pic)
                {
                    bt = (int)CESEnum_SpecialBaseType.pic;
                }
                else if (f.SpecialBaseType == CESEnum_SpecialBaseType.signature)
                {
                    bt = (int)CESEnum_SpecialBaseType.signature;
                }
                stdId = f.StdId;
                // Uses the alias when it is non-empty, otherwise the field name.
                fldAliasOrName = string.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias;
                if (!string.IsNullOrEmpty(styleFactor))
                {
                    var factor = ConvertHelper.ToJsonObj<StyleFactor>(styleFactor);
                    // styleFactor holds the bt and standard type the input style was saved with.
                    // If it has a nonzero bt and either value differs from the field now, the
                    // saved style is dropped so a fresh one is worked out below.
                    if ((factor.bt != 0) && (bt != factor.bt || (int)f.StdType != factor.st))
                    {
                        inputStyle = "";
                        sty = inputStyle;
                    }
                }
            }
            if (String.IsNullOrWhiteSpace(sty))
            {
                if (f == null)
                {
                    // With no field given, the style is worked out from file and signature
                    // defaults together with the current bt.
                    sty= Util.GetItemSty(CESEnum_SpecialBaseType.file, bt, CESEnum_StdType.stdSignature, 0, false);
                }
                else
                {
                    sty = Util.GetItemSty(f.SpecialBaseType, bt, f.StdType, stdId, f.StdMia);
                }
            }

            // Both of these styles are shown as a picker.
            if (sty == "autoComplete" || sty == "selectFilter")
            {
                sty = "picker";
            }
        }

        /// <summary>
        /// Returns "tableId.fieldId" for the auto-fill field, for example table 5 and field 12 give
        /// "5.12". Returns an empty string when AutoFillRtfId is 0 or less or the field is not in
        /// rtts.
        /// </summary>
        protected string GetAutoActiveFld( cTmpProp tmpProp,ESRtTables rtts)
        {
            string autoActiveFld = "";
            if (tmpProp.AutoFillRtfId > 0)
            {
                ESRtField f = rtts.FindFld(tmpProp.AutoFillRtfId);
                if (f != null)
                {
                    autoActiveFld = f.RttId + "." + f.Id;
                }
            }

            return autoActiveFld;
        }
        #endregion


        /// <summary>
        /// Returns true only when the client's official account exists, linkId resolves to a
        /// function with a nonzero FuncId, and at least one of that account's menus links to that
        /// FuncId.
        /// </summary>
        protected bool HasAuthByWxMpMenu(string linkId)
        {
            var wx = Models.StateManager.GetWxMpById(st.clientInfo.wxMpAppId);
            if (wx == null) { return false; }
            WxMpMenuRepository repo = new WxMpMenuRepository();
            repo.Connect(st);
            var menus = repo.GetAll(wx.Id);
            MbFuncInfoRepository repoFunc = new MbFuncInfoRepository();
            repoFunc.Connect(st, "", "");
            var oFunc = repoFunc.GetFuncInfoByLinkId(linkId);
            if (oFunc == null || oFunc.FuncId == 0) { return false; }

            return menus.Exists(t => t.LinkObjId == oFunc.FuncId);
        }
    }

}
