/*
 * Controller actions that store mobile-function settings sent by the client as request values and
 * JSON. SaveInventorySet builds an inventory list from a posted spec and matches each field
 * reference to the function's runtime tables. It caches the list and can save it and link it back
 * to the function record. SaveTmpProp updates a function record and its template's properties, and
 * first creates an empty inventory list when the function has none linked. UserDeskSet stores the
 * current user's desk layout as JSON, GetUsers returns a flat user list, and every action uses the
 * shared connection state this.st and returns through Api().
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
#region 
using ESBasic;
using ESBasic.ObjectManagement;



























using System.Data;
using System.Data.SqlClient;






















using ESBasic.ObjectManagement;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.Mvc;
using System.Web.SessionState;
using ESBasic;








#endregion
using EsWeb.Models;
#region  ¡ı≤„∆˜«·…œœ¬








using NPOI.SS.UserModel;














#endregion

using EsWeb.Models;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
    public partial class MbFuncController : MbFormBaseController
    {
        /// <summary>
        /// Reads rtId, saveToDb and the PostStr JSON, loads the function and its runtime tables,
        /// then fills either the existing inventory list or a new one from the spec.
        /// </summary>
        public ApiResult SaveInventorySet()
        {
            string funcId = Request["rtId"];
            // Only the value 1 turns on the database save at the end; any other value leaves the
            // result in cache only.
            int saveToDb = ConvertHelper.ToInt32(Request["saveToDb"]);
            ListSpec spec = ConvertHelper.ToJsonObj<ListSpec>(Request["PostStr"]);

            //inv
            MbFuncInfoRepository infoRepo = new MbFuncInfoRepository();
            infoRepo.Connect(this.st, "", "");
            // The function is found by treating rtId as a link id; its LinkId, LinkType and
            // FormList drive the table and list lookups that follow.
            MbFuncInfo info = infoRepo.GetFuncInfoByLinkId(funcId);

            ESRtTableRepo rtRepo = new ESRtTableRepo();
            rtRepo.Connect(this.st, "", "");
            // The loops below search this loaded table collection to find which table owns a
            // resolved field id.
            ESRtTables rts = rtRepo.GetAll(info.LinkId, true, false, false, true);
            var inputTb = rts.FirstOrDefault(p => p.Alias == "MbSaveBlankInput");

            // The repository mode depends on whether LinkType is 1, and the function's FormList is
            // the id of the list to edit.
            MbInventoryListRepository invRepo = new MbInventoryListRepository(this.st, (info.LinkType == 1));
            MbInventoryList inv = invRepo.GetOne(info.FormList);
            // A missing list, or one with ListId 0, is replaced by a new list, so the items built
            // below carry that list's ListId, which is 0 for a new list.
            if (inv == null || inv.ListId == 0)
                inv = new MbInventoryList();

            #region fi
            //titlBox
            inv.TitleFldId = string.IsNullOrWhiteSpace(spec.titleFld) ? 0 : GetInventoryFld(spec.titleFld);
            // When the title resolves to a non-zero field id, SysVar is cleared; otherwise the raw
            // title text is kept in SysVar.
            inv.SysVar = inv.TitleFldId != 0 ? "" : spec.titleFld;

            //iconBox
            inv.IconFldId = string.IsNullOrWhiteSpace(spec.iconFld) ? 0 : ConvertHelper.ToInt32(spec.iconFld);

            //locBox
            inv.LocFldId = string.IsNullOrWhiteSpace(spec.locFld) ? 0 : ConvertHelper.ToInt32(spec.locFld);

            //detail props

            inv.ColNumEachRow = spec.coln;

            inv.FldTitlePos = FromLayoutUtils.SetPartLayout(spec.partLayout);

            inv.ShowType = (Enum_MbInventoryShowType)ConvertHelper.ToInt32(spec.typ);

            inv.MultiFldArrange = (Enum_MbInventoryMultiFldArrange)spec.multiFldArrange;

            // ContainTitle is forced to false when the arrangement value is 0, whatever the spec
            // says.
            inv.ContainTitle = inv.MultiFldArrange == 0 ? false : spec.containTitle;
            #endregion

            #region detail
            // Items is emptied and then refilled from three lists in turn: description fields,
            // then filter fields, then total fields, all added to the same collection.
            inv.Items.Clear();
            foreach (string descFld in spec.descFlds)
            {
                // A positive id stores the id of the table whose Fields contain it; any other
                // result stores 0 for both FldId and TabId. SysVar keeps the raw text only when
                // the id is exactly 0, so a negative id leaves SysVar empty.
                int fldId = GetInventoryFld(descFld);
                inv.Items.Add(new MbInventoryItem()
                {
                    ListId = inv.ListId,
                    FldId = fldId <= 0 ? 0 : fldId,
                    TabId = fldId <= 0 ? 0 : rts.Find(p => p.Fields.Find(q => q.Id == fldId) != null).Id,
                    SysVar = fldId == 0 ? descFld : ""
                });
            }
            #endregion

            #region filter
            foreach (var filter in spec.filterFlds)
            {
                // Filter entries follow the same rule as description fields, but the owning table
                // is found with rts.FindFld.
                int fldId = GetInventoryFld(filter.FldId);
                inv.Items.Add(new MbInventoryItem()
                {
                    ListId = inv.ListId,
                    FldId = fldId <= 0 ? 0 : fldId,
                    TabId = fldId <= 0 ? 0 : rts.FindFld(fldId).Id,
                    SysVar = fldId == 0 ? filter.FldId : "",
                    UseType = filter.UseText ? Enum_MbFldUseType.Default : Enum_MbFldUseType.Default
                });
            }
            #endregion

            #region total
            foreach (string totalFld in spec.totalFlds)
            {
                // Total entries resolve their field and table the same way the filter entries do.
                int fldId = GetInventoryFld(totalFld);
                inv.Items.Add(new MbInventoryItem()
                {
                    ListId = inv.ListId,
                    FldId = fldId <= 0 ? 0 : fldId,
                    TabId = fldId <= 0 ? 0 : rts.FindFld(fldId).Id,
                    SysVar = fldId == 0 ? totalFld : "",
                    UseType = Enum_MbFldUseType.Default
                });
            }

            #endregion

            #region itemAdv
            List<PartItem> drps = new List<PartItem>();//«∞∂À◊¿√Ê∞Â–Ë“™“˛≤ÿµƒ◊÷∂Œ

            // ItemAdvs is rebuilt from spec.items; for field-type entries, sysVar is parsed as an
            // integer field id.
            inv.ItemAdvs.Clear();
            foreach (var item in spec.items)
            {
                if (item.typ == Enum_MbInventoryItemAdvShowType.isField)
                {
                    // Each table's Fields is checked first and then its AttchFields, so an id
                    // found in several tables adds one entry per table, each with that table's
                    // TabId.
                    foreach (ESRtTable rt in rts)
                    {
                        var fld = rt.Fields.Select(p => new { Id = p.Id }).FirstOrDefault(p => p.Id == ConvertHelper.ToInt32(item.sysVar));
                        if (fld == null)//“≤ø…ƒ‹ «∏Ωº˛◊÷∂Œ..
                        {
                            fld = rt.AttchFields.Select(p => new { Id = p.Id }).FirstOrDefault(p => p.Id == ConvertHelper.ToInt32(item.sysVar));
                        }
                        if (fld != null)
                        {
                            inv.ItemAdvs.Add(new MbInventoryItemAdv()
                            {
                                HideLabel = item.hideLabel == true ? 1 : 0,
                                ColSpan = item.colSpan,
                                ListId = inv.ListId,
                                FldId = fld.Id,
                                Title = item.label,
                                ShowType = item.typ,
                                SysVar = item.sysVar,
                                TabId = rt.Id,
                                Style = item.style,
                            });
                        }
                    }
                }
                else
                {
                    // Entries that are not fields are added once, with FldId 0, no table id and
                    // sysVar as given.
                    inv.ItemAdvs.Add(new MbInventoryItemAdv()
                    {
                        HideLabel = item.hideLabel == true ? 1 : 0,
                        ColSpan = item.colSpan,
                        ListId = inv.ListId,
                        FldId = 0,
                        Title = item.label,
                        ShowType = item.typ,
                        SysVar = item.sysVar,
                        Style = item.style
                    });
                }
            }
            #endregion

            //setcache
            WebCache.Set("MbInventoryList-" + this.st.db + "-" + funcId, inv, 5d);

            // The list is cached before this check, so the cached copy is updated even when
            // saveToDb is not 1.
            if (saveToDb == 1)
            {
                if (!invRepo.Save(inv))
                    EchoError(invRepo);
                // inv.ListId is read after Save; if it differs from the function's FormList, the
                // function record is changed to point at this list and saved too.
                if (info.FormList != inv.ListId)
                {
                    info.FormList = inv.ListId;
                    if (!infoRepo.Save(ref info, true, true))
                        EchoError(infoRepo);
                }
            }
            return Api();
        }

        /// <summary>
        /// Applies a posted TmpProp JSON to the function found by tmp.id and to the template behind
        /// that function's LinkId.
        /// </summary>
        public ApiResult SaveTmpProp()
        {

            TmpProp tmp = ConvertHelper.ToJsonObj<TmpProp>(Request["PostStr"]);

            //inv
            MbFuncInfoRepository infoRepo = new MbFuncInfoRepository();
            infoRepo.Connect(this.st, "", "");
            MbFuncInfo info = infoRepo.GetFuncInfoByLinkId(tmp.id,true);

            if (info == null) EchoError(infoRepo);

            // An icon value containing "chart/" is treated as a path: everything before "chart/"
            // is dropped, so "/img/chart/a.png" becomes "chart/a.png", which is then mapped. Any
            // other value is stored as a color inside IconProp JSON along with iconProp.
            if (tmp.icon.Contains("chart/"))
            {
                tmp.icon = tmp.icon.Substring(tmp.icon.IndexOf("chart/"));
                info.Icon = Util.MapPath(tmp.icon);
                info.IconProp = "";
            }
            else
            {
                info.Icon = "";
                info.IconProp = ConvertHelper.ToJson(new
                {
                    color = tmp.icon,
                    prop = tmp.iconProp
                });
            }

            cTmpRepo agRepo = new cTmpRepo();
            agRepo.Connect(this.st, "", "");
            cTmp tmp2 = agRepo.GetOne(info.LinkId);
            if (tmp2 == null) EchoError(agRepo);
            // DirectFill is true only when dftAct is 1, but a template with QryOnly set forces it
            // to true.
            info.DirectFill = (tmp.dftAct == 1) ? true : false;
            if (tmp2.QryOnly)
                info.DirectFill = true;//ø…≤È‘Ò ±º∆À„˙∞¥£∫false¡ÔÕ‚◊‘∂¡∑¢
            info.IsOuterLink = tmp.outerFill;//∏ƒ¡À…˙≤ªøÒ¡ÔÕ‚
            info.LinkUserId = tmp.LinkUserId;
            info.Visitor = tmp.visitor;
            info.LinkId = tmp.id;
            info.FuncName = tmp.title;
            info.FuncNo = tmp.title;
            info.Enable = tmp.enable;
            info.ApplyConditionFormat = tmp.applyConditionFormat;// ERAPCF «“ª◊È◊÷∑˚¥Æ£¨11001:”¶”√1¥¶∏Ú»  ±‡∫≈∏Ò Ω£¨10001:‘›≤ªø¥µ€µ◊£ª00001:≤ª”¶”√£ª
            // Because LinkType is set to 0 here, the repository created below is built with its
            // LinkType condition false.
            info.LinkType = 0;
            BindWaterMark(tmp, info);

            MbInventoryListRepository invRepo = null;
            MbInventoryList inv = null;
            // A function with no linked list (FormList 0) first gets a new empty list saved, and
            // that list's ListId is put in FormList before the function itself is saved.
            if (info.FormList == 0)
            {
                invRepo = new MbInventoryListRepository(this.st, info.LinkType == 1);
                inv = new MbInventoryList();
                invRepo.Save(inv);
                info.FormList = inv.ListId;
            }
            if (!infoRepo.Save(ref info, true, true)) EchoError(infoRepo);
            // Visitor cache data and the "outlink" cache entry are cleared after the function is
            // saved.
            ClrVisitorCache();//«Â≥˝»®œﬁª·ª∞cache£¨
            WebCache.Remove("outlink");;//Õ‚¡¥¥Ê¬€£¬

            #region  œ¬√Êinterrupt–°Ω¯≥Ã
            ESRtTableRepo rtRepo = new ESRtTableRepo();
            rtRepo.Connect(this.st, "", "");
            ESRtTables rts = rtRepo.GetAll(info.LinkId, true, false, false, false);
            ESRtTable rt = rts.FirstOrDefault(p => p.Alias == "MbSaveBlankInput");
            #endregion

            cTmpProp promp = tmp2.Prop;
            // The trigger field ids are joined with commas; a null list is stored as an empty
            // string.
            promp.AutoSaveFillRtfIds = tmp.asTriggerFld != null ? string.Join(",", tmp.asTriggerFld) : "";
            // The part after the first dot is parsed as the field id, so "3.45" gives 45; a blank
            // value gives 0.
            promp.AutoFillRtfId = !string.IsNullOrWhiteSpace(tmp.autoActiveFld) ? ConvertHelper.ToInt32((tmp.autoActiveFld.Split('.'))[1]) : 0;
            tmp2.Prop.PromptNext = tmp.autoNext;
            tmp2.Prop.PromptNextSilent = tmp.PromptNextSilent;
            // The changed Prop, now holding the trigger fields, auto-fill id and prompt flags, is
            // written back through UpdateProp.
            if (!agRepo.UpdateProp(ref tmp2, false, false, true,false)) EchoError(agRepo);

            return Api();
        }

        /// <summary>
        /// ”√ªß◊¿√Ê…Ë÷√
        /// </summary>
        public ApiResult UserDeskSet()
        {
            // The posted blocks are parsed and serialized again into DeskSet. A user with no
            // settings row, meaning null or UserId 0, gets a new record keyed to the logged-in
            // user's id.
            List<Blk> groups = ConvertHelper.ToJsonObj<List<Blk>>(Request["blksStr"]);
            MbUserSetRepository setRepo = new MbUserSetRepository();
            setRepo.Connect(this.st, "", "");
            MbUserSet set = setRepo.GetOne(this.st.loginInfo.userId);
            if (set == null || set.UserId == 0)
            {
                set = new MbUserSet() { UserId = this.st.loginInfo.userId };
            }
            set.DeskSet = ConvertHelper.ToJson(groups);

            if (!setRepo.Save(set)) EchoError(setRepo);

            return Api();
        }

        /// <summary>
        /// for Œ¢–≈¿©’π:tplinkList.html
        /// </summary>
        /// <returns></returns>
        public ApiResult GetUsers()
        {
            ESUserRepo repo = new ESUserRepo();
            repo.Connect(this.st, "", "");
            // Each user is turned into its id, login and a "login-name" text, so login "u1" and
            // name "Admin" give "u1-Admin".
            ESUsers users = repo.GetList("", 0, -1, "", false, "", false, 0);
            var data = from p in users
                       select new
                       {
                           userId = p.Id,
                           logId = p.Login,
                           desc = p.Login + "-" + p.Name
                       };

            return Api(data);
        }
    }
}
