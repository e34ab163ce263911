/*
 * Serves the mobile screens for a saved query: a paged list of result rows, its totals, its layout
 * settings, the detail view of one row, and the opening of a link field in that row.
 * GetQryInventory turns the posted filters into condition XML through GetCondFilter and runs the
 * query. AppendInfo then renames the result columns to "F"+field id and adds picture, attachment
 * and location lookups. ShowQry takes a row's values and builds a scenario made of ranges from a
 * stored layout or from the query's own fields. One ESQryData object is shared through Cache under
 * the key "QryData": GetQryInventory always sets it, ShowQry reuses or creates it, and QryOpenLink
 * works only once one of them has stored it.
 */
namespace EsWeb.Controllers
{
	using CLDBCommon;
	using ESCal3;
	using ESCore3;
	using EsWeb.Models;
	using EsWeb.Utility;
	using Newtonsoft.Json;
	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.Data;
	using System.IO;
	using System.Linq;
	using System.Web.Mvc;
	using System.Xml;

    /// <summary>
    /// The [Auth] attribute covers the whole controller; actions that also carry [Visitor] make
    /// their own check of IsLogin against a visitor flag before doing any work.
    /// </summary>
    [Auth]
	public class MbQryController : MbFormBaseController
	{
        /// <summary>
        /// 控件设置样式
        /// </summary>
        protected string GetQrySty(MbRangeItem ri, cESQryFld rtf)
        {
            // Chooses the front-end control style for a main-table field in ShowQry; with no range
            // item it returns "text". The checks run in order and the first match wins, so a pic
            // field gets "filebox".
            if (ri != null)
            {
                if (rtf.SpecialBaseType == CESEnum_SpecialBaseType.pic) return "filebox";
                if (rtf.SpecialBaseType == CESEnum_SpecialBaseType.pic) return "img";
                if (rtf.SpecialBaseType == CESEnum_SpecialBaseType.location) return "addr";
                if (rtf.SpecialBaseType == CESEnum_SpecialBaseType.qrcode) return "qrEncode";
                if (rtf.SpecialBaseType == CESEnum_SpecialBaseType.signature) return "sign";
                if (rtf.SpecialBaseType == CESEnum_SpecialBaseType.url) return "url";
                if (rtf.SpecialBaseType == CESEnum_SpecialBaseType.pic) return "file";
                // A field whose special type is num is styled by its base type: "img" for pictures
                // and "file" for links. Any other num field falls through to the item's own style.
                if (rtf.SpecialBaseType == CESEnum_SpecialBaseType.num)
                {
                    if (rtf.BaseType == CESEnum_BaseType.esBaseTypePic) return "img";
                    if (rtf.BaseType == CESEnum_BaseType.esBaseTypeLink) return "file";
                }
                // The item's configured InputStyle is returned as is; for items made by
                // InitRangeItem this is the empty string.
                return ri.InputStyle;
            }
            return "text";
        }
        /// <summary>
        /// Makes a default range item for one query field, used when no stored scenario exists.
        /// FldId goes into both ItemId and RtfId, and DtId goes into both RangeId and RttId.
        /// ShowQry can therefore match the item to the query field by RtfId and to the table by
        /// RttId.
        /// </summary>
        private MbRangeItem InitRangeItem(cESQryFld ri)
        {
            MbRangeItem rri = new MbRangeItem();
            rri.BaseType = (int)ri.BaseType;
            rri.ItemId = ri.FldId;
            rri.RangeId = ri.DtId;
            rri.RtfId = ri.FldId;
            rri.Title = ri.FldName;
            rri.RttId = ri.DtId;
            rri.ColSpan = 1;
            // An empty InputStyle lets the sub-table branch of ShowQry fill it in later through
            // Util.GetItemSty.
            rri.InputStyle = "";
            rri.DynamicLayout = "";
            rri.HideLabel = 0;
            rri.HeadMark = 0;
            rri.NotNull = false;
            rri.StdId = ri.StdId;
            rri.fldAliasOrName = ri.FldName;
            rri.ShowType = 0;
            return rri;
        }
        /// <summary>
        /// Builds the detail view of one query record. allFlds is a JSON object of main-table
        /// values keyed "F"+field id, the form that AppendInfo writes into each list row's allFlds
        /// column. rcId names the record whose sub-table rows are loaded. The response holds the
        /// layout under scenario1 plus icon, watermark and field-format data.
        /// </summary>
        [Visitor]
        public ApiResult ShowQry(int qryId, string allFlds, string rcId)
        {
            // Reports a missing-link error when the caller is neither logged in nor given visitor
            // access to this query id.
            if (!IsLogin && !VisitorAuth(qryId.ToString()))
                EchoError(-1, Util.GetString(mRm, "R83186", "连接不存在"));

            // The stored mobile scenario is looked up by the query id.
            MbScenarioRepository repo = new MbScenarioRepository(st);
            MbScenario s = repo.GetOne(qryId.ToString(), 0);

            List<MbRange> ranges = new List<MbRange>();
            // With no stored ranges, a default scenario is built from the query definition: one
            // range for the main table plus one range for each sub-table, each holding every field
            // of that table.
            if (s.RangeList == null || s.RangeList.Count == 0)
            {
                s = new MbScenario();

                ESQryRepo repoQry = new ESQryRepo();
                repoQry.Connect(st, "", "");
                cESQry oneQry = repoQry.GetOne(qryId, true, 0);
                // A query that cannot be loaded is reported with the repository's own error text.
                if (oneQry == null)
                {
                    EchoError(-1, repoQry.ErrInfo.ErrDescription);
                }

                List<MbRangeItem> RangeItems = new List<MbRangeItem>();
                foreach (var rtf in oneQry.Flds)
                {
                    RangeItems.Add(InitRangeItem(rtf));
                }
                // The main range uses the query id as its RangeId but the main table's DtId as
                // TabId. That TabId is not a sub-table key, so the render loop below treats this
                // range as main-record fields.
                ranges.Add(new MbRange() { RangeId = qryId, RangeShowTitle = 0, RangeTitle = oneQry.Name, TabId = oneQry.Ds.DtId, Items = RangeItems, ColNumEachNum = 1 });
                if (oneQry.SubTabs.Count > 0)
                {
                    foreach (var rtt in oneQry.SubTabs)
                    {
                        List<MbRangeItem> RangeItems1 = new List<MbRangeItem>();
                        foreach (var rtf in rtt.Flds)
                        {
                            RangeItems1.Add(InitRangeItem(rtf));
                        }
                        // Each sub-table range gets the sub-table's DtId as TabId. This is what
                        // lets the render loop find that sub-table's rows in QryData.SubTables.
                        ranges.Add(new MbRange() { RangeId = rtt.DtId, RangeShowTitle = 0, RangeTitle = rtt.DtName, TabId = rtt.DtId, Items = RangeItems1, ColNumEachNum = 1 });
                    }
                }
                s.ShowType = Enum_ScenarioShowType.normal;
                s.RangeList = ranges;
                s.LinkId = qryId.ToString();
            }
            else
            {
                // For a stored scenario the ranges are reloaded from their own repository by
                // ScenarioId; s.RangeList only served to test whether any ranges exist.
                MbRangeRepository MbRangeRepo = new MbRangeRepository(st);
                ranges = MbRangeRepo.GetAll(s.ScenarioId);
            }

            // Each key loses its first character and the rest becomes the field id, so
            // {"F12":"abc"} becomes {12:"abc"}. A key whose remainder is not an integer throws. So
            // do two keys that end in the same id.
            Dictionary<string, string> args = JsonConvert.DeserializeObject<Dictionary<string, string>>(allFlds);
            Dictionary<int, string> allFlds2 = args.ToDictionary(it=>int.Parse(it.Key.Substring(1)), it=>it.Value);

            //获取数据
            ESQryData oQryData = Cache.Get<ESQryData>("QryData");
            // The ESQryData cached by the last list request is reused. If none is cached, a new
            // one is initialised for this query and the current user.
            if (oQryData == null)
            {
                oQryData = new ESQryData(thisConn);
                if (!oQryData.Init(qryId, st.loginInfo.userId, false))
                {
                    return Api(-1, oQryData.ErrInfo.ErrDescription);
                }
            }
            // Loads the sub-table rows of record rcId and stores the posted values as the
            // main-table data. The object is cached again afterwards so QryOpenLink can resolve
            // links against this record.
            oQryData.GetSubTabData(qryId, allFlds2, rcId);
            oQryData.MainTabData = allFlds2;
            // 保存QryData到缓存
            Cache.Set<ESQryData>("QryData", oQryData);

            // 添加到最近查询
            var oCES3 = new cESM();
            oCES3.Connect(thisConn.m_stateForEsCore3, "", "");
            // Adds this query to the user's recently opened items.
            oCES3.SaveURecent(thisConn.m_stateForEsCore3.loginInfo.userId, Enum_URecType.eRecQryOpen, qryId.ToString(), 10);

            MbFuncInfoRepository funcInfoRepo = new MbFuncInfoRepository(st);
            var oFuncInfo = funcInfoRepo.GetFuncInfoByLinkId(qryId.ToString());

            MbQryViewModel model = new MbQryViewModel(oQryData, s, oFuncInfo);
            if (model.ErrInfo.ErrNumber != 0) return Api(-1, model.ErrInfo.ErrDescription);
            // Watermark text is built from the current record values.
            model.MakeWaterMarkingWord(thisConn.m_stateForEsCore3, allFlds2);

            // Script configuration uses the barcode-search-form setting of the current database.
            var jsConfig = AddJsConfgOnForm(st, AppSetting.Current[st.db].BarcodeSearchForm);

            var scenario = new List<object>();
            int userScenario = 0;
            var currentRanges = new List<object>();

            // Each range becomes one payload object. A range whose Items is null is skipped
            // entirely.
            foreach (var item in ranges)
            {
                if (item.Items != null)
                {
                    var rtss = new List<object>();
                    var rvalues = new List<object>();
                    var rnames = new List<object>();
                    var rict = new List<object>();
                    var imgValues = new List<object>();
                    string TableFixLayout = "";
                    // A non-null table means the range shows sub-table rows. A null table means it
                    // shows single fields of the main record, with values taken from allFlds2.
                    var table = model.QryData.SubTables.ContainsKey(item.TabId) ? model.QryData.SubTables[item.TabId] : null;
                    foreach (var ri in item.Items)
                    {
                        // A range item with no matching query field falls back to an empty
                        // cESQryFld, so the property reads below still work. TableFixLayout keeps
                        // the name of the last field found and is not reset for each item.
                        cESQryFld OldRtf = new cESQryFld();
                        if (ri.RtfId > 0 && table == null)
                        {
                            OldRtf = model.QryData.Qry20.Flds.FirstOrDefault(o => { return o.FldId == ri.RtfId; }) ?? new cESQryFld();
                            TableFixLayout = OldRtf.FldName;
                        }
                        if (table == null)
                        {
                            // The control type starts as the field's base type and is replaced by
                            // the special type for picture, QR-code and signature fields.
                            int iType = ri.BaseType;
                            if (OldRtf != null)
                            {
                                if (OldRtf.SpecialBaseType == CESEnum_SpecialBaseType.pic) iType = (int)CESEnum_SpecialBaseType.pic;
                                else if (OldRtf.SpecialBaseType == CESEnum_SpecialBaseType.qrcode) iType = (int)CESEnum_SpecialBaseType.qrcode;
                                else if (OldRtf.SpecialBaseType == CESEnum_SpecialBaseType.signature) iType = (int)CESEnum_SpecialBaseType.signature;
                            }
                            // The value comes from the posted record by the item's RtfId; a field
                            // the client did not send shows as an empty string.
                            var deta = model.QryData != null && allFlds2.ContainsKey(ri.RtfId) ? allFlds2[ri.RtfId] : "";
                            var val = deta;
                            var thumb = val;
                            var picName = "";
                            // File paths are only resolved once a field name has been found for
                            // the range.
                            if (model.QryData != null && !string.IsNullOrWhiteSpace(TableFixLayout))
                            {
                                if (ri.BaseType == (int)CESEnum_BaseType.esBaseTypePic)
                                {
                                    // A picture value is turned into a stored path by QryData. It
                                    // is then prefixed with Redirect_Host, mapped and made
                                    // relative for the client.
                                    picName = model.QryData.GetPicFldPath(deta);
                                    if (!string.IsNullOrEmpty(picName))
                                    {
                                        picName = Util.MakeRelative(Util.MapPath(Redirect_Host + picName));
                                    }
                                }
                                else if (ri.BaseType == (int)CESEnum_BaseType.esBaseTypeLink || iType == (int)CESEnum_SpecialBaseType.pic)
                                {
                                    // Link fields, and fields whose special type is pic, resolve
                                    // through the link path instead of the picture path.
                                    picName = model.QryData.GetLinkFldPath(deta);
                                    if (!string.IsNullOrEmpty(picName))
                                    {
                                        picName = Util.MakeRelative(Util.MapPath(Redirect_Host + picName));
                                    }
                                    if (!string.IsNullOrEmpty(picName))
                                    {
                                        // The thumbnail label is the file name after its first
                                        // underscore, so "123_report.pdf" gives "report.pdf". A
                                        // name with no underscore is kept whole, because IndexOf
                                        // returns -1 and -1 + 1 is 0.
                                        thumb = Path.GetFileName(picName).Substring(Path.GetFileName(picName).IndexOf("_") + 1);
                                    }
                                }
                            }
                            // ict is empty when no query field matched or when the field's link
                            // type is enolink. Otherwise it is the main table id and the field id
                            // joined by a colon, for example "5:12".
                            var ict = OldRtf.FldId <= 0 ? "" : (model.QryData.Qry20.Fld(OldRtf.FldName).LinkType == Enum_LinkType.enolink ? "" : model.QryData.Qry20.Ds.DtId + ":" + model.QryData.Qry20.Fld(OldRtf.FldName).FldId);
                            // One control descriptor per main-record field. Its id is
                            // "ItemId.ItemId" for items that are not plain fields, or
                            // "RttId.RtfId" for fields.
                            rict.Add(new
                            {
                                type = iType,
                                colspan = ri.ColSpan,
                                newline = false,
                                group = "",
                                hidden = (ri.Hidden == 1 || OldRtf.Hidden) ? true : false,
                                label = ri.HideLabel == 1 ? true : false,
                                id = (ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? ri.ItemId + "." + ri.ItemId : ri.RttId + "." + ri.RtfId),
                                name = string.IsNullOrWhiteSpace(ri.Title) ? ri.fldAliasOrName : ri.Title,
                                headMark = ri.HeadMark,
                                help = false,
                                list = new { },
                                required = 0,
                                stdType = ri.StdType,
                                StyleFld = GetQrySty(ri, OldRtf),
                                showType = ri.ShowType,
                                value = val,
                                thumb = thumb,
                                picName = picName,
                                embedded = true,
                                open = true,
                                help2dFld = false,
                                disableDeleteItem = false,
                                hideDeleteItem = false,
                                rows = 0,
                                cols = 0,
                                chartId = ri.ChartId,
                                ict = ict,
                                ict2 = ri.Style
                            });
                        }
                    }
                    // FldsInGrid and FldsInList hold JSON FldIdNames settings. They choose which
                    // fields appear in the grid cards and in the carousel cards of a sub-table
                    // range.
                    FldIdNames showFldIds = new FldIdNames();
                    if (!string.IsNullOrEmpty(item.FldsInGrid)) showFldIds = ConvertHelper.ToJsonObj<FldIdNames>(item.FldsInGrid);
                    FldIdNames carouselFldIds = new FldIdNames();
                    if (!string.IsNullOrEmpty(item.FldsInList)) carouselFldIds = ConvertHelper.ToJsonObj<FldIdNames>(item.FldsInList);
                    // FldIds is a comma list with optional edge commas, so ",3.7,3.9," becomes
                    // ["3.7","3.9"]. An empty or blank value gives an empty list.
                    var carouselFldList = (!string.IsNullOrWhiteSpace(carouselFldIds.FldIds)) ? carouselFldIds.FldIds.Trim(',').Split(',').ToList() : new List<string>();
                    var showFldList = (!string.IsNullOrWhiteSpace(showFldIds.FldIds)) ? showFldIds.FldIds.Trim(',').Split(',').ToList() : new List<string>();

                    var titleValue = "";
                    // For a sub-table, one list of control descriptors is built per record. The
                    // card lists below also get one entry per record.
                    if (table != null)
                    {
                        for (int i2 = 0; i2 < table.RecordNum; i2++)
                        {
                            var rts = new List<object>();
                            // Items are emitted in FldOrder here, whereas the main-record branch
                            // keeps their stored order.
                            foreach (var ri in item.Items.OrderBy(o => o.FldOrder))
                            {
                                RtFld oRtf = new RtFld();
                                if (ri.RtfId > 0)
                                {
                                    // The item's field is found among the sub-table's fields by
                                    // RtfId, and its name becomes the key used to read each row's
                                    // value.
                                    oRtf = table.Flds().FirstOrDefault(o => { return o.RtfId == ri.RtfId; }) ?? new RtFld();
                                    TableFixLayout = oRtf.FldName;
                                }
                                int iType = ri.BaseType;
                                if (oRtf != null)
                                {
                                    // A QR-code field maps to the qrcode type whatever its 2D
                                    // barcode use type is.
                                    if (oRtf.SpecialBaseType == CESEnum_SpecialBaseType.pic) iType = (int)CESEnum_SpecialBaseType.pic;
                                    else if (oRtf.SpecialBaseType == CESEnum_SpecialBaseType.qrcode) iType = (oRtf.UseTypeOf2dBarcode == CesEnum_UseTypeOf2dBarcode.kUseTypeUnknow ? (int)CESEnum_SpecialBaseType.qrcode : (int)CESEnum_SpecialBaseType.qrcode);
                                    else if (oRtf.SpecialBaseType == CESEnum_SpecialBaseType.signature) iType = (int)CESEnum_SpecialBaseType.signature;
                                }
                                // The value is read from row i2 by the field name held in
                                // TableFixLayout.
                                var val = table != null ? table.FldValue(TableFixLayout, i2) : "";
                                var deta = val;
                                var thumb = deta;
                                var picName = "";
                                if (table != null && !string.IsNullOrWhiteSpace(TableFixLayout))
                                {
                                    if (ri.BaseType == (int)CESEnum_BaseType.esBaseTypePic)
                                    {
                                        picName = model.QryData.GetPicFldPath(val);
                                        if (!string.IsNullOrEmpty(picName))
                                        {
                                            picName = Util.MakeRelative(Util.MapPath(Redirect_Host + picName));
                                        }
                                    }
                                    else if (ri.BaseType == (int)CESEnum_BaseType.esBaseTypeLink || iType == (int)CESEnum_SpecialBaseType.pic)
                                    {
                                        // Link and attachment paths are only resolved for
                                        // non-empty values.
                                        if (!string.IsNullOrEmpty(val))
                                        {
                                            picName = model.QryData.GetLinkFldPath(val);
                                            if (!string.IsNullOrEmpty(picName))
                                            {
                                                picName = Util.MakeRelative(Util.MapPath(Redirect_Host + picName));
                                            }
                                            if (!string.IsNullOrEmpty(picName))
                                            {
                                                thumb = Path.GetFileName(picName).Substring(Path.GetFileName(picName).IndexOf("_") + 1);
                                            }
                                        }
                                    }
                                }
                                // The computed style is written back to the range item itself. The
                                // first record's result is therefore reused for every later record
                                // and for any later use of that item object.
                                if (string.IsNullOrEmpty(ri.InputStyle))
                                {
                                    ri.InputStyle = Util.GetItemSty(oRtf.SpecialBaseType, iType, ri.StdType, ri.StdId);
                                }

                                // ict here is the per-row link from the sub-table's UI properties
                                // rather than a table:field pair.
                                rts.Add(new
                                {
                                    type = iType,
                                    colspan = ri.ColSpan,
                                    newline = false,
                                    group = "",
                                    hidden = (ri.Hidden == 1 || oRtf.UiProp.Hidden) ? true : false,
                                    label = ri.HideLabel == 1 ? true : false,
                                    id = (ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? ri.ItemId + "." + ri.ItemId : ri.RttId + "." + ri.RtfId),
                                    name = string.IsNullOrWhiteSpace(ri.Title) ? ri.fldAliasOrName : ri.Title,
                                    headMark = ri.HeadMark,
                                    help = false,
                                    list = new { },
                                    required = 0,
                                    stdType = ri.StdType,
                                    StyleFld = ri.InputStyle,
                                    showType = ri.ShowType,
                                    value = val,
                                    thumb = thumb,
                                    picName = picName,
                                    embedded = true,
                                    open = true,
                                    help2dFld = false,
                                    disableDeleteItem = false,
                                    hideDeleteItem = false,
                                    rows = 0,
                                    cols = 0,
                                    chartId = ri.ChartId,
                                    ict = (oRtf.RtfId <= 0 ? "" : (table == null ? "" : table.GetFldUiProp(oRtf.RtfId, i2).Link)),
                                    ict2 = ri.Style
                                });
                            }
                            // Each record contributes one list, so items for a sub-table range is
                            // a list of lists.
                            rtss.Add(rts);
                        }

                        // The list-title field is appended as ".id", for example ".15", so the
                        // parsing below that takes the part after the dot reads 15. The entry also
                        // appears in imageIds.
                        if (item.ListTitleFldId > 0)
                        {
                            carouselFldList.Add("." + item.ListTitleFldId);
                        }

                        // Carousel cards hold, per record, the id, name, raw value and display
                        // text of each configured field. The display text is the UI text, or the
                        // raw value when that is empty. Each entry must contain a dot, and entries
                        // whose id is not positive or not a table field are skipped.
                        for (int i2 = 0; i2 < table.RecordNum; i2++)
                        {
                            var rvs = new List<object>();
                            foreach (var fldId in carouselFldList)
                            {
                                int fldIdInt = ConvertHelper.ToInt32(fldId.Split('.')[1]);
                                RtFld oRtf = new RtFld();
                                if (fldIdInt > 0)
                                {
                                    oRtf = table.Flds().FirstOrDefault(o => { return o.RtfId == fldIdInt; });
                                    if (oRtf != null)
                                    {
                                        // When the title field is met, its field name, not its
                                        // value, is kept as titleValue for the range payload.
                                        if (item.ListTitleFldId == fldIdInt) titleValue = oRtf.FldName;
                                        string val2 = table.FldValue(oRtf.FldName, i2);
                                        string txt = table.GetFldUiProp(oRtf.FldName, i2).Txt;
                                        if (string.IsNullOrEmpty(txt)) txt = val2;
                                        rvs.Add(new { id = fldId, name = oRtf.FldName, value = val2, title = txt });
                                    }
                                }
                            }
                            rnames.Add(rvs);
                        }

                        // Grid cards are built the same way as carousel cards but from the
                        // FldsInGrid field list.
                        for (int i2 = 0; i2 < table.RecordNum; i2++)
                        {
                            var rns = new List<object>();
                            foreach (string fldId in showFldList)
                            {
                                int fldIdInt = ConvertHelper.ToInt32(fldId.Split('.')[1]);
                                RtFld oRtf = new RtFld();
                                if (fldIdInt > 0)
                                {
                                    oRtf = table.Flds().FirstOrDefault(o => { return o.RtfId == fldIdInt; });
                                    if (oRtf != null)
                                    {
                                        string val2 = table.FldValue(oRtf.FldName, i2);
                                        string txt = table.GetFldUiProp(oRtf.FldName, i2).Txt;
                                        if (string.IsNullOrEmpty(txt)) txt = val2;
                                        rns.Add(new { id = fldId, name = oRtf.FldName, value = val2, title = txt });
                                    }
                                }
                            }
                            rvalues.Add(rns);
                        }
                    }
                    // The range payload carries layout settings and the parsed field lists. items
                    // is rict for main-record ranges and the per-record lists for sub-tables.
                    // tabId is read from the first item, so Items is expected to hold at least one
                    // entry.
                    currentRanges.Add(new
                    {
                        columns = item.ColNumEachNum,
                        defaultState = item.DftState,
                        fields = (!string.IsNullOrWhiteSpace(showFldIds.FldNames)) ? showFldIds.FldNames.Trim(',').Split(',') : new string[] { },
                        displayFields = showFldList,
                        columnWidths = (!string.IsNullOrWhiteSpace(showFldIds.Widths)) ? showFldIds.Widths.Trim(',').Split(',') : new string[] { },
                        columnTotals = (!string.IsNullOrWhiteSpace(showFldIds.Totals)) ? showFldIds.Totals.Trim(',').Split(',') : new string[] { },
                        imageFields = (!string.IsNullOrWhiteSpace(carouselFldIds.FldNames)) ? carouselFldIds.FldNames.Trim(',').Split(',') : new string[] { },
                        imageIds = carouselFldList,
                        fstRowLabel = item.FstRowLabel,
                        hideLabel = item.HideLabel == 1 ? true : false,
                        showTitle = item.RangeShowTitle == 1 ? true : false,
                        group = "p_" + item.RangeId,
                        rows = new List<object>(),
                        titleFld = item.ListTitleFldId.ToString(),
                        titleValue = titleValue,
                        tabName = string.IsNullOrWhiteSpace(item.RangeTitle) ? (table == null ? "" : table.TableName) : item.RangeTitle,
                        partLayout = FromLayoutUtils.GetPartLayout(item.FldTitlePos),
                        recLayout = item.RecLayout,
                        tabId = item.Items[0].RttId,
                        layoutStyle = table == null ? 1 : table.LayoutStyle,
                        items = (table == null ? rict : rtss),
                        cards = rvalues,
                        carouselCards = rnames,
                        images = imgValues,
                        showType = (int)item.ShowType,
                        tabId2 = item.TabId,
                        LeftFixColNum = item.LeftFixColNum,
                        style = item.Style
                    });
                }
            }


            // All ranges are wrapped in a single scenario entry. Its key is "_prt" for print-style
            // scenarios and the scenario's TId otherwise.
            scenario.Insert(0,
                                new
                                {
                                    borderStyle = "solid",
                                    borderDirection = "top",
                                    buttons = new List<object>(),
                                    hasRefresh = false,
                                    items = currentRanges,
                                    key = (s.ScenarioType == Enum_ScenarioType.PrintStyle) ? "_prt" : s.TId.ToString(),
                                    scenarioType = s.ShowType,
                                    showByFilter = ""
                                });
            userScenario = (int)s.ShowType;
            var oFuncInfo2 = new IconProp();
            // IconProp is stored as JSON; when it is blank the default IconProp supplies empty
            // icon values.
            if (!string.IsNullOrWhiteSpace(oFuncInfo.IconProp)) oFuncInfo2 = ConvertHelper.ToJsonObj<IconProp>(oFuncInfo.IconProp);
            MakeWaterMarkingWrapper(oFuncInfo);
            var fieldsDesc = new List<cESQryFld>();
            // Date, numeric and explicitly formatted fields of the main table and every sub-table
            // are collected so the client can format their values.
            fieldsDesc.AddRange(model.QryData.Qry20.Flds.Where(fld => fld.BaseType == CESEnum_BaseType.esBaseTypeDate || fld.BaseType == CESEnum_BaseType.esBaseTypeNum || !string.IsNullOrEmpty(fld.DataFormat)));
            foreach (var subt in model.QryData.Qry20.SubTabs)
                fieldsDesc.AddRange(subt.Flds.Where(fld => fld.BaseType == CESEnum_BaseType.esBaseTypeDate || fld.BaseType == CESEnum_BaseType.esBaseTypeNum || !string.IsNullOrEmpty(fld.DataFormat)));

            var fieldsInfo = fieldsDesc
                    .Select(fld => new { fid = fld.FldId, name = string.IsNullOrEmpty(fld.Alias) ? fld.FldName : fld.Alias, bType = fld.BaseType, spBType = fld.SpecialBaseType, fmt = string.IsNullOrEmpty(fld.DataFormat) ? null : DataFmtParam.FromXmlString(fld.DataFormat, false) });

            // scenario and scenario2 are always sent empty; the built layout goes out as
            // scenario1.
            var scenario2 = new List<object>();
            var scenario3 = new List<object>();
            // scenarioType is 1 when the function is set to DirectFill and 2 otherwise.
            return Api(new
            {
                scenario = scenario2,
                scenario2 = scenario3,
                scenarioType = (!oFuncInfo.DirectFill) ? 2 : 1,
                message = "",
                icon = oFuncInfo2.icon,
                iconProp = oFuncInfo2.iconProp,
                linkId = oFuncInfo.LinkId,
                linkName = oFuncInfo.FuncName,
                showType = userScenario,
                scenario1 = scenario,
                userdata = new { },
                linkName2 = oFuncInfo.LinkName,
                filterFields1 = new List<object>(),
                filterFields = new List<object>(),
                detailFields = new List<object>(),
                filterViews = new List<object>(),

                mode = "",
                isOuterLink2 = oFuncInfo.IsOuterLink,
                linkUserId = oFuncInfo.LinkUserId,
                linkUserName = oFuncInfo.LinkUserName,
                disableNewAction = false,
                alertDelete = false,
                jsConfig = jsConfig,
                refreshRows = new List<object>(),
                espwm=oFuncInfo.ESWaterMarking,
                wuse=oFuncInfo.WaterMarkingUseRange,
                wut=oFuncInfo.WaterMarkingUseType,

                fieldsInfo = fieldsInfo
            });
        }

        /// <summary>
        /// Opens the link in one field of one row through the cached ESQryData. It therefore needs
        /// a prior ShowQry or GetQryInventory call that stored that object.
        /// </summary>
        [System.Web.Mvc.HttpPost]
        public ApiResult QryOpenLink()
        {
            int dtId = ConvertHelper.ToInt32(Request["dtId"]);
            int fldId = ConvertHelper.ToInt32(Request["fldId"]);
            int rowIndex = ConvertHelper.ToInt32(Request["rowIndex"]);
            string funcId = "";
            ESQryData oQryData = Cache.Get<ESQryData>("QryData");
            if (oQryData == null) return Api(-1, Util.GetString(mRm, "R83186", "连接不存在"));
            // OpenLink fills funcId with the target function. An empty or "0" funcId skips the
            // module check below.
            var rst = oQryData.OpenLink(HttpContext, dtId, fldId, rowIndex, Session, ref funcId);
            // A link to a function that is not set up as a mobile module is refused with an error
            // instead of its result.
            if (!funcId.Equals("") && !funcId.Equals("0") && !MbFormHelper.HasFuncNotWithUser(funcId, st)) return Api(-1, Util.GetString(mRm, "R212", "链接模板未设置为手机应用模块"));
            return Api(rst);
        }

        /// <summary>
        /// Returns the list layout for a query: field groups per table, the list specification,
        /// watermark settings and script configuration. qryId takes priority over the function id
        /// when both are given.
        /// </summary>
        [Visitor]
        public ApiResult GetQryInventoryStyle()
        {

            int id = ConvertHelper.ToInt32(Request["id"]);
            string qryId = Request["qryId"];
            string url = Request["url"];

            MbFuncInfoRepository funcInfoRepo = new MbFuncInfoRepository();
            funcInfoRepo.Connect(st, "", "");
            var oFuncInfo = (!string.IsNullOrWhiteSpace(qryId)) ? funcInfoRepo.GetFuncInfoByLinkId(qryId) : funcInfoRepo.GetOne(id);
            // A FuncId of 0 means no function record exists for the query yet. One is created
            // through InitFormOrQryFunc and then read back.
            if (oFuncInfo.FuncId == 0)
            {
                InitFormOrQryFunc(qryId, true, true);
                oFuncInfo = funcInfoRepo.GetFuncInfoByLinkId(qryId);
            }
            if (!IsLogin && !oFuncInfo.Visitor)
                EchoError(-1, Util.GetString(mRm, "R83186", "连接不存在"));


            ESQryRepo repoQry = new ESQryRepo();
            repoQry.Connect(st, "", "");
            // LinkId must hold the numeric query id, since it is passed through int.Parse.
            cESQry qry = repoQry.GetOne(int.Parse(oFuncInfo.LinkId), true, 0);

            var result = new List<object>();
            var rtfList = new List<object>();

            // The main table forms group tabId2 = 1 and each sub-table a group with tabId2 = 2.
            // The main group's tabId comes from its first field's DtId, or 0 when the query has no
            // fields.
            foreach (var rtf in qry.Flds)
            {
                rtfList.Add(new { baseType = rtf.BaseType, name = rtf.FldName, required = 0, rtfId = rtf.FldId, id = rtf.DtId + "." + rtf.FldId, title = rtf.FldName, group = 0, items = new List<object>(), stdId = rtf.StdId, statis = 0, tabId = 1, tabId2 = rtf.DtId });
            }
            result.Add(new { tabId = qry.Flds.Count <= 0 ? 0 : qry.Flds[0].DtId, tabName = qry.Name, tabId2 = 1, items = rtfList });
            foreach (var rtt in qry.SubTabs)
            {
                rtfList = new List<object>();
                foreach (var rtf in rtt.Flds)
                {
                    rtfList.Add(new { baseType = rtf.BaseType, name = rtf.FldName, required = 0, rtfId = rtf.FldId, id = rtf.DtId + "." + rtf.FldId, title = rtf.FldName, group = 0, items = new List<object>(), stdId = rtf.StdId, statis = 0, tabId = 2, tabId2 = rtf.DtId });
                }
                result.Add(new { tabId = rtt.DtId, tabName = rtt.DtName, tabId2 = 2, items = rtfList });
            }
            MakeWaterMarkingWrapper(oFuncInfo);
            // The watermark word is converted through Desc2Spec_ for this link before it is
            // returned.
            oFuncInfo.ESWaterMarking.WaterMarking.Word = Desc2Spec_(oFuncInfo.LinkType, oFuncInfo.LinkId, oFuncInfo.ESWaterMarking.WaterMarking.Word, false);

            //获取数据库依赖数据
            MbInventoryListRepository reposSysList = new MbInventoryListRepository(st, true);
            // The stored list settings are read by the function's FormList id; when none exist, an
            // empty list with default values is used.
            MbInventoryList il = reposSysList.GetOne(oFuncInfo.FormList, null);

            //没有则将查询前三个字段给存回
            if (il == null) il = new MbInventoryList();
            // Field ids of 0 in the list settings are sent as empty strings, meaning no icon,
            // location or title field.
            ListSpec spec = new ListSpec()
            {
                coln = il.ColNumEachRow,
                hideLabel = false,
                iconFld = (il.IconFldId == 0 ? "" : il.IconFldId.ToString()),
                locFld = (il.LocFldId == 0 ? "" : il.LocFldId.ToString()),
                id = "",
                name = "",
                partLayout = FromLayoutUtils.GetPartLayout((il.FldTitlePos)),
                titleFld = (il.TitleFldId == 0 ? "" : il.TitleFldId.ToString()),
                typ = ((int)il.ShowType).ToString(),
                multiFldArrange = (int)il.MultiFldArrange,
                containTitle = il.ContainTitle
            };
            // A list with no items gets the query's first three fields. The result is only cached
            // here; it is not saved to the database, unlike in GetQryInventory.
            if(il.Items.Count==0 && qry.Flds.Count > 0)
            {
                foreach (var rtf in qry.Flds.Take(3))
                {
                    il.Items.Add(new MbInventoryItem() { ListId = oFuncInfo.FormList, FldId = rtf.FldId, FldName = rtf.FldName, TabId = rtf.DtId });
                }
                WebCache.Set<MbInventoryList>("MbQryList-" + st.db + "-" + qryId, il, 5);
            }
            // This makes sure the list is cached under the same key that GetQryInventory reads
            // from in designer mode.
            if (WebCache.Get<MbInventoryList>("MbQryList-" + st.db + "-" + qryId) == null)
            {
                WebCache.Set<MbInventoryList>("MbQryList-" + st.db + "-" + qryId, il, 5);
            }
            // Items with a filter use type become filter fields, and text filters are flagged with
            // UseText. Total items become total fields, and every other item becomes a description
            // field.
            foreach (var item in il.Items)
            {
                if (item.UseType == Enum_MbFldUseType.ListFilter)
                {
                    spec.filterFlds.Add(new FilterFld
                    {
                        FldId = item.FldId.ToString()
                    });
                }
                else if (item.UseType == Enum_MbFldUseType.ListFilterText)
                {
                    spec.filterFlds.Add(new FilterFld
                    {
                        FldId = item.FldId.ToString(),
                        UseText=true
                    });
                }
                else if (item.UseType == Enum_MbFldUseType.Total)
                {
                    spec.totalFlds.Add(item.FldId.ToString());
                }
                else spec.descFlds.Add(item.FldId.ToString());
            }
            if (il.ItemAdvs != null)
            {
                foreach (var item in il.ItemAdvs)
                {
                    // An advanced item's label is the part of its title after the first dot, so
                    // "Orders.Amount" gives "Amount". A title with no dot is used as is.
                    spec.items.Add(new PartItem
                    {
                        colSpan = item.ColSpan,
                        label = item.Title.Contains(".") ? item.Title.Split('.')[1] : item.Title,
                        id = item.TabId + "." + item.FldId,
                        hideLabel = item.HideLabel == 1 ? true : false,
                        typ = item.ShowType,
                        sysVar = item.SysVar,
                        style = item.Style
                    });
                }
            }

            var jsConfig = AddJsConfgOnForm(st, true, false, url);

            // visitor is true only when the login type is logWxMp.
            return Api(new
            {
                linkId = oFuncInfo.LinkId,
                linkName = oFuncInfo.FuncName,
                spec = spec,
                linkName2 = oFuncInfo.LinkName,
                groups = result,
                espwm=oFuncInfo.ESWaterMarking,
                wuse=oFuncInfo.WaterMarkingUseRange,
                wut=oFuncInfo.WaterMarkingUseType,
                jsConfig = jsConfig,
                visitor = st.loginInfo.loginType == CESEnum_LoginType.logWxMp
            });
        }


        /// <summary>
        /// Returns totals for a query as a DataTable, using the same filter handling as
        /// GetQryInventory. Most failures, such as a zero id, no access, unbalanced brackets or a
        /// missing required filter, return an empty result instead of an error.
        /// </summary>
        [Visitor]
        public ApiResult GetQryInventoryTotal(int id, List<int> flds, string filter, string filterList, List<MbListFilter> filters = null, int dgn = 0)
        {
            // Only designers may keep the dgn flag; everyone else has it reset to 0.
            if (!st.loginInfo.isDesigner)
            {
                dgn = 0;
            }

            if (id == 0)
            {
                return Api();
            }

            MbFuncInfoRepository funcInfoRepo = new MbFuncInfoRepository();
            funcInfoRepo.Connect(st, "", "");
            var oFuncInfo = funcInfoRepo.GetFuncInfoByLinkId(id + "");

            if (!IsLogin && !oFuncInfo.Visitor) return Api();

            // For logWxMp logins, access also requires the query to be reachable from that login's
            // menu.
            if (st.loginInfo.loginType == CESEnum_LoginType.logWxMp)
            {
                if (!HasAuthByWxMpMenu(oFuncInfo.LinkId))
                {
                    return Api();
                }
            }

            ESQryRepo repoQry = new ESQryRepo();
            repoQry.Connect(st, "", "");
            cESQry qry = repoQry.GetOne(id, true, 0);
            if (qry == null)
            {
                EchoError(repoQry);
            }
            if (qry.Id == 0)
                return Api();
            // filterList is JSON turned into condition XML, and the structured filters are then
            // merged into the same condition string.
            FiltersModel fms = ConvertHelper.ToJsonObj<FiltersModel>(filterList);
            string conFilter = GetCondFilter(qry, fms);
            EsWeb.Models.EsFuncBook.ToFilterCond(qry, filters, ref conFilter);

            // Unbalanced brackets yield an empty result here, whereas GetQryInventory returns an
            // error message.
            if (!Pubfunc.AreBracketMatched(conFilter))
            {
                return Api();
            }

            // A query that only shows data once filtered returns nothing when neither a keyword
            // filter nor a condition is supplied.
            if (qry.ShowByFilter && string.IsNullOrEmpty(filter) && string.IsNullOrEmpty(conFilter))
            {
                return Api();
            }

            int totalCount = 0;
            string errText = "";
            // 查询记录
            CLDBCommon.IESRecordset rset = repoQry.GetData(qry, ref totalCount, ref errText, 0, 1, conFilter, "", false, "", CESEnum_OrdType.eOrderByNone, Util.ToKeywordFilter(filter), 0, 0, "", "", flds, true);

            if (rset == null)
            {
                EchoError(repoQry);
            }
            DataTable dt = Util.ToDataTable(rset);
            return Api(dt);
        }

        /// <summary>
        /// Returns one page of list data for a query, reshaped by AppendInfo. Paging, filters and
        /// the designer flag come from request values, and structured filters come from the bound
        /// parameter.
        /// </summary>
        [Visitor]
        public ApiResult GetQryInventory(List<MbListFilter> filters = null)
        {

            int id = ConvertHelper.ToInt32(Request["id"]);
            int pageId = ConvertHelper.ToInt32(Request["pageId"]);
            string filter = Request["filter"];
            string filterList = Request["filterList"];
            int pageSize = ConvertHelper.ToInt32(Request["pageSize"]);
            int dgn = ConvertHelper.ToInt32(Request["dgn"]);
            if (!st.loginInfo.isDesigner)
            {
                dgn = 0;
            }

            if (id == 0)
            {
                return Api();
            }

            MbFuncInfoRepository funcInfoRepo = new MbFuncInfoRepository();
            funcInfoRepo.Connect(st, "", "");
            var oFuncInfo = funcInfoRepo.GetFuncInfoByLinkId(id + "");
            if (!IsLogin && !oFuncInfo.Visitor)
                EchoError(-1, Util.GetString(mRm, "R83186", "连接不存在"));
            // Designer requests load the query without a user id; others load it for the current
            // user.
            int uId = (dgn == 1) ? 0 : UserId;
            // For logWxMp logins, menu access clears the user id; without it an error is reported.
            if (st.loginInfo.loginType == CESEnum_LoginType.logWxMp)
            {
                if (HasAuthByWxMpMenu(oFuncInfo.LinkId))
                {
                    uId = 0;
                }
                else
                {
                    EchoError(-1, Util.GetString(mRm, "R84061", "您没有此操作权限"));
                }

            }

            MbInventoryList il = null;
            ESQryRepo repoQry = new ESQryRepo();
            repoQry.Connect(st, "", "");
            cESQry qry = repoQry.GetOne(int.Parse(oFuncInfo.LinkId), true, uId);

            if (qry == null)
            {
                EchoError(repoQry);
            }
            if (qry.Id == 0)
                return Api();

            //dgn检查是否为设计器的请求
            if (dgn == 1)
            {
                // Designer mode uses the list cached by GetQryInventoryStyle under the same key.
                // It may be null, in which case AppendInfo falls back to the first three fields.
                il = CacheHelper.Get<MbInventoryList>("MbQryList-" + st.db + "-" + id);
            }
            else
            {
                MbInventoryListRepository reposSysList = new MbInventoryListRepository(st, true);
                il = reposSysList.GetOne(oFuncInfo.FormList, null);
                if (qry == null)
                {
                    EchoError(repoQry);
                }
                // A stored list with no items is given the query's first three field ids, cleared
                // of advanced items and saved. Later requests then find it populated.
                if (il != null && il.Items.Count == 0)
                {
                    if (qry != null && qry.Flds.Count > 0)
                    {
                        foreach (var rtf in qry.Flds.Select(o => o.FldId).Take(3))
                        {
                            il.Items.Add(new MbInventoryItem() { ListId = oFuncInfo.FormList, FldId = rtf });
                        }
                        if (il.ItemAdvs != null) il.ItemAdvs.Clear();
                        if (!reposSysList.Save(il))
                        {
                            EchoError(reposSysList);
                        }
                    }
                    else
                    {
                        // A query with no fields gives an empty table and a zero count.
                        return Api(new { dataTable = new ArrayList(), totalCount = 0 });
                    }
                }

            }


            // A fresh ESQryData is built on every list request and cached. ShowQry and QryOpenLink
            // then work against this query's data. Designer mode initialises it with user id 0.
            ESQryData oQryData = new ESQryData(thisConn);
            if (!oQryData.Init(id, (dgn != 0) ? 0 : st.loginInfo.userId, dgn == 1))
            {
                return Api(-1, oQryData.ErrInfo.ErrDescription);
            }
            Cache.Set<ESQryData>("QryData", oQryData);

            /* 筛选条件 */
            FiltersModel fms = ConvertHelper.ToJsonObj<FiltersModel>(filterList);
            var conFilter = GetCondFilter(qry, fms);
            EsWeb.Models.EsFuncBook.ToFilterCond(qry, filters, ref conFilter);
            // Unbalanced brackets in the combined condition are rejected with an error message.
            if (!Pubfunc.AreBracketMatched(conFilter))
            {
                return Api(-1, Util.GetString(mRm, "R84730", "查找条件中的括号不匹配"));
            }

            var totalCount = 0;
            string errText = "";

            //返回默认空表
            DataTable dt = new DataTable();
            // Data is fetched unless the query only shows data once filtered and no filter of
            // either kind was given. In that case the empty table is returned with a total of 0.
            if ((!qry.ShowByFilter) || !(string.IsNullOrEmpty(filter) && string.IsNullOrEmpty(conFilter)))
            {
                dt = Util.ToDataTable(repoQry.GetData(qry, ref totalCount, ref errText, pageSize, pageId, conFilter, "", false, "", CESEnum_OrdType.eOrderByNone, Util.ToKeywordFilter(filter), 0, 0, "", ""));
            }

            var rt = AppendInfo(dt, il, qry, totalCount);

            // The ids returned by GetTelRtfIds for this function are added to the result together
            // with the script configuration.
            var authIds = funcInfoRepo.GetTelRtfIds(oFuncInfo.FuncId);

            var rtr = new { authIds = authIds };
            rt = Util.Mixin(rt, rtr);
            var jsConfig = AddJsConfgOnForm(st, true, false, "");
            rt = Util.Mixin(rt, new { authIds = authIds, jsConfig = jsConfig });
            return Api(rt);
        }

        /// <summary>
        /// Converts posted filters into a &lt;filter&gt; element with one &lt;cond&gt; child per
        /// entry and returns its XML text, or an empty string when there are no filters. Each fid
        /// has the form "tableId.fieldId", for example "3.12". It must name an existing field of
        /// the main table or of a sub-table, because fld is used without a null check.
        /// </summary>
        private string GetCondFilter(cESQry qry, FiltersModel filters)
        {
            if (filters == null || filters.list.Count == 0)
            {
                return string.Empty;
            }
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("filter");
            foreach (var fm in filters.list)
            {
                string[] ids = fm.fid.Split('.');
                int dtId = int.Parse(ids[0]);
                string tabName = "";
                if (qry.Ds.DtId == dtId)
                {
                    tabName = qry.Ds.DtName;
                }
                else
                {
                    // A table id that is neither the main table nor a sub-table leaves the table
                    // name null.
                    tabName = qry.SubTabs.Where(t => t.DtId == dtId).Select(t => t.DtName).FirstOrDefault();
                }
                int fldId = int.Parse(ids[1]);
                cESQryFld fld = null;
                if (qry.Ds.DtId == dtId)
                {
                    fld = qry.Flds.Where(f => f.FldId == fldId).FirstOrDefault();
                }
                else
                {
                    fld = qry.SubTabs.Where(t => t.DtId == dtId).Select(t => t.Flds.Where(f => f.FldId == fldId).FirstOrDefault()).FirstOrDefault();
                }
                XmlElement cond = doc.CreateElement("cond");
                Util.SetAttribute(cond, "rttId", dtId);
                cond.SetAttribute("rtTName", tabName);
                Util.SetAttribute(cond, "rtfId", fld.FldId);
                cond.SetAttribute("rtfName", fld.FldName);
                cond.SetAttribute("op1", fm.op);
                cond.SetAttribute("type", "0");
                cond.SetAttribute("itemData", "0");
                Util.SetAttribute(cond, "dataType", (int)fld.BaseType);
                cond.SetAttribute("v1", fm.v);
                cond.SetAttribute("v2", "");
                cond.SetAttribute("leftBracket", fm.leftBracket);
                cond.SetAttribute("rightBracket", fm.rightBracket);
                cond.SetAttribute("logic", fm.logic);
                // For date fields with =, >, <, >= or <=, v2 is set to the same value as v1, so
                // the condition carries both bounds.
                if (fld.BaseType == CESEnum_BaseType.esBaseTypeDate)
                {
                    if (fm.op == "=" || fm.op == ">" || fm.op == "<" || fm.op == ">=" || fm.op == "<=")
                    {
                        cond.SetAttribute("v2", fm.v);
                    }
                }
                root.AppendChild(cond);
            }
            // The root element is never attached to the document; only its serialised XML is
            // returned.
            return root.OuterXml;
        }

        /// <summary>
        /// Reshapes a query result for the list client. Used columns are renamed to "F"+field id
        /// and the rest are dropped. Each row gets an allFlds JSON column with every mapped value,
        /// which ShowQry later accepts as its allFlds argument. Picture paths, attachment links and
        /// map locations are collected for the rows. A null list falls back to the query's first
        /// three fields.
        /// </summary>
        public object AppendInfo(DataTable dt, MbInventoryList inventoryList, cESQry qry, int totalCount)
        {
            if (inventoryList == null)
            {
                inventoryList = new MbInventoryList();
                if (qry != null && qry.Flds.Count > 0)
                {
                    foreach (var rtf in qry.Flds.Take(3))
                    {
                        inventoryList.Items.Add(new MbInventoryItem() { ListId = 0, FldId = rtf.FldId, FldName = rtf.FldName, TabId = rtf.DtId });
                    }
                }
            }
            /* 判断返回的rs是否包含所有要求字段 */
            List<int> fldList = new List<int>();
            // In Normal show type the needed fields come from the advanced items that are plain
            // fields; in other show types they come from every list item. Title, icon, location
            // and total fields are added in both cases.
            if (inventoryList.ShowType == Enum_MbInventoryShowType.Normal)
            {
                foreach (var itemAdv in inventoryList.ItemAdvs)
                {
                    if (itemAdv.ShowType == Enum_MbInventoryItemAdvShowType.isField && itemAdv.FldId > 0) fldList.Add(itemAdv.FldId);
                }
            }
            else
            {
                foreach (var item in inventoryList.Items)
                {
                    if (item.FldId > 0) fldList.Add(item.FldId);
                }
            }
            //判断是否有标题字段
            if (inventoryList.TitleFldId > 0)
            {
                fldList.Add(inventoryList.TitleFldId);
            }

            //显示图像
            if (inventoryList.IconFldId > 0)
            {
                fldList.Add(inventoryList.IconFldId);
            }

            //位置字段
            if (inventoryList.LocFldId > 0)
            {
                fldList.Add(inventoryList.LocFldId);
            }
            foreach (var item in inventoryList.Items)
            {
                if (item.UseType == Enum_MbFldUseType.Total)
                {
                    fldList.Add(item.FldId);
                }
            }
            // Hidden query fields that the list uses are collected here so their column values can
            // be blanked below.
            var picFlds = qry.Flds.Where(f => { if (f.Hidden) return fldList.Contains(f.FldId); return false; }).Select(f => "F" + f.FldId).ToList();

            // Maps each used field's alias, or its name when there is no alias, to "F"+id,
            // case-insensitively. Two used fields with the same display name would make
            // ToDictionary throw.
            var usedFlds = qry.Flds.Where(f => { return fldList.Contains(f.FldId); });
            var allFlds = usedFlds
                .ToDictionary(o => { if (!string.IsNullOrEmpty(o.Alias)) return o.Alias; return o.FldName; }, o => "F" + o.FldId.ToString(), StringComparer.OrdinalIgnoreCase);
            // The original column names are captured before allFlds is added. The cleanup loop
            // therefore only touches query columns, and the new column survives.
            var oriCols = dt.Columns.Cast<DataColumn>().Select(c => c.ColumnName).ToList();
            dt.Columns.Add("allFlds");
            allFlds.Add("allFlds", "allFlds");
            // The record id column "_rcId" is kept and renamed "rc", which the location lookup
            // reads.
            if (dt.Columns.Contains("_rcId")) allFlds.Add("_rcId", "rc");
            // Unlike allFlds, this mapping covers every query field, so each row's JSON carries
            // all returned fields and not just the displayed ones.
            var mapping = qry.Flds.ToDictionary(o => { if (!string.IsNullOrEmpty(o.Alias)) return o.Alias; return o.FldName; }, o => "F" + o.FldId.ToString(), StringComparer.OrdinalIgnoreCase);
            for (var i = 0; i < dt.Rows.Count; i++)
            {
                DataRow r = dt.Rows[i];
                var val = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                foreach (DataColumn c in dt.Columns)
                {
                    if (mapping.ContainsKey(c.ColumnName))
                    {
                        val.Add(mapping[c.ColumnName], r[c.ColumnName]);
                    }
                }
                // Each row's JSON is built before any column is renamed or blanked, so it reads
                // the original column names and values.
                r["allFlds"] = JsonConvert.SerializeObject(val, Util._jsonSerializerSettings);
            }
            foreach (var c in oriCols)
            {
                // A column for field 12 with display name "Amount" becomes "F12"; columns with no
                // used field behind them are removed.
                if (!allFlds.ContainsKey(c)) dt.Columns.Remove(c); else dt.Columns[c].ColumnName = allFlds[c];
            }
            var fieldTypes = usedFlds.Select(f => new { fid = f.FldId, name = string.IsNullOrEmpty(f.Alias) ? f.FldName : f.Alias, bType = f.BaseType, spBType = f.SpecialBaseType, fmt = string.IsNullOrEmpty(f.DataFormat) ? null : DataFmtParam.FromXmlString(f.DataFormat, false) }).ToList();
            // Values of hidden used fields are set to DBNull in every row after renaming, so the
            // "F"+id names address the renamed columns.
            foreach (DataRow r in dt.Rows)
            {
                foreach (string rtf in picFlds)
                {
                    r[rtf.ToString()] = DBNull.Value;
                }
            }

            // Only visible picture and link fields feed the path lookups; empty values are skipped
            // row by row.
            var picRelateFlds = usedFlds.Where(f => !f.Hidden && f.BaseType == CESEnum_BaseType.esBaseTypePic).Select(f => "F" + f.FldId.ToString()).ToList();
            var picValues = new List<string>();
            var attRelateFlds = usedFlds.Where(f => !f.Hidden && f.BaseType == CESEnum_BaseType.esBaseTypeLink).Select(f => "F" + f.FldId.ToString()).ToList();
            var attValues = new List<string>();

            // Locations are fetched only for Map lists with a location field. They are keyed by
            // the record ids read from the "rc" column.
            bool hasLocFld = inventoryList.ShowType == Enum_MbInventoryShowType.Map && inventoryList.LocFldId > 0;
            var locValues = new List<string>();
            for (var i = 0; i < dt.Rows.Count; i++)
            {
                DataRow r = dt.Rows[i];
                foreach (var rtf in picRelateFlds)
                {
                    if (!string.IsNullOrEmpty(r[rtf].ToString()))
                    {
                        picValues.Add(r[rtf].ToString());
                    }
                }
                foreach (var rtf in attRelateFlds)
                {
                    if (!string.IsNullOrEmpty(r[rtf].ToString()))
                    {
                        attValues.Add(r[rtf].ToString());
                    }
                }

                if (hasLocFld)
                {
                    locValues.Add(r["rc"].ToString());
                }
            }

            object picPaths = null;
            if (picValues.Count > 0)
            {
                // Picture paths are resolved in one call for all collected values, and only when
                // there is at least one.
                picPaths = GetPicFldPath(picValues);
            }
            object attPaths = null;
            if (attValues.Count > 0)
            {
                var links = CacheHelper.GetLinks(st, attValues);
                // Each attachment is returned with its id, its file name and an MD5 of the id
                // joined with the session id.
                attPaths = links.Keys.Select(t => new { fileId = t, md5 = Util.Md5(t + st.loginInfo.sesId), fileName = links[t] });
            }

            object loc = null;
            if (hasLocFld)
            {
                var loca = new ESLocationRepo();
                loca.Connect(st, "", "");
                var result = loca.GetLocations(string.Join(",", locValues), inventoryList.LocFldId);
                // Locations are returned keyed by record as latitude and longitude pairs.
                loc = result.ToDictionary(t => t.Key, v => new { latitude = v.Value.Latitude, longitude = v.Value.Longitude });
            }

            return new { dataTable = dt, fieldTypes = fieldTypes, picPath = picPaths, attPath = attPaths, loc = loc, totalCount = totalCount };
        }
    }
}
