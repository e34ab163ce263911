/*
 * Turns a range's item definitions into the RangeItem objects a form page renders, one per item in
 * input order, skipping field items whose field can't be found. A field item is matched to its
 * runtime field and table definition. Its special field type is mapped to a display base-type
 * code, the row's value, text, file link and coordinates are read, and its input style is settled.
 * A chart item loads its chart and option data, and a standard-list item gathers its list layout.
 * Along the way the method rewrites each item's InputStyle and each field's UseTypeOf2dBarcode,
 * and appends dynamic-layout triggers to the caller's list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using EsWeb.Models;
using System.IO;
using System.Web.Http;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;
using System.Data;
using Fleck;
using Newtonsoft.Json;
using SpireHelper;

namespace EsWeb.Controllers
{
    public partial class MbFormController : MbFormBaseController
    {
        //构造分区
        private List<RangeItem> InitRangeItems(List<MbRangeItem> items, MbFormTable dt, ESRtTable rtt, MbForm fm, List<Trigger> triggers, MbChartRepository chartRepo, bool newCase = false, int idx = 0, bool emptyRow = false, ESRtTables tableList = null, List<ESLocation> locations = null)
        {
            // Collects the built items; skipped items add nothing here.
            var rts = new List<RangeItem>();
            foreach (var ri in items)
            {
                RtFld rt = null;
                // Starts from the item's own base type; the special-type chain below may replace
                // it with a display code.
                var bt = ri.BaseType;
                var v = ""; //字段值
                var txt = "";
                var src = "";
                MbChart chart = null;
                bool hideLabel = false;
                Position position = null;
                ESRtField SrtFld = null;
                FldUiProp fuiProp = null;

                // Stays empty for chart and other non-field items.
                var xlcss = "";
                if (ri.ShowType == Enum_MbInventoryItemAdvShowType.isField)
                {
                    // For a simple-style table whose item belongs to another table, dt and rtt are
                    // switched to that table; tableList must be given here, and because they are
                    // parameters the switch also holds for the items that follow.
                    if (rtt.Style == CESEnum_TabStyle.simple && ri.RttId != rtt.Id)
                    {
                        var outTableName = fm.MbFormData.GetTableNameByRttId(ri.RttId);
                        dt = fm.MbFormData.FormTables[outTableName];
                        rtt = tableList.FirstOrDefault(x=>x.Id == ri.RttId);
                    }
                    // The runtime field is found by field id; an item with no such field is
                    // skipped without producing a RangeItem.
                    rt = dt.Flds().FirstOrDefault(t => t.RtfId == ri.RtfId);
                    if (rt == null) continue;
                    // UI properties are read for row idx, so the same item can differ per row.
                    fuiProp = dt.GetFldUiProp(ri.RtfId, idx);
                    SrtFld = rtt.Fields.FirstOrDefault(t => t.Id == ri.RtfId);
                    // Also skipped when the table definition lacks the field, so SrtFld and
                    // fuiProp are non-null for every field item that goes on.
                    if (SrtFld == null) continue;
                    // hideLabel later decides the picker style and fills the mia flag.
                    hideLabel = SrtFld.StdMia;
                    // Takes the first standard entry's barcode use type; an empty list gives the
                    // enum's default value.
                    rt.UseTypeOf2dBarcode =
                        SrtFld.FldStdList.Select(x => x.UseTypeOf2dBarcode).FirstOrDefault();

                    // The first matching branch sets bt; for example a url field with InputStyle
                    // "qrEncode", or one whose barcode use is encode, gets 61, any other url field
                    // 62.
                    if (rt.SpecialBaseType == CESEnum_SpecialBaseType.str) bt = 71;
                    //如果控件显示为二维码方式
                    else if (rt.SpecialBaseType == CESEnum_SpecialBaseType.url) bt = (ri.InputStyle == "qrEncode" || rt.UseTypeOf2dBarcode == CesEnum_UseTypeOf2dBarcode.kUseTypeIsEncode) ? 61 : 62;
                    else if (rt.SpecialBaseType == CESEnum_SpecialBaseType.qrcode) bt = 65;
                    else if (rt.SpecialBaseType == CESEnum_SpecialBaseType.location) bt = 16;
                    else if (rt.SpecialBaseType == CESEnum_SpecialBaseType.addr) bt = 17;
                    else if (rt.SpecialBaseType == CESEnum_SpecialBaseType.qrcode) bt = 20;
                    else if (rt.SpecialBaseType == CESEnum_SpecialBaseType.file) bt = 30;
                    else if (rt.SpecialBaseType == CESEnum_SpecialBaseType.str) bt = 31;
                    else if (rt.SpecialBaseType == CESEnum_SpecialBaseType.str) bt = 32;
                    else if (rt.SpecialBaseType == CESEnum_SpecialBaseType.files) bt = 33;

                    // For an empty row, v and txt stay empty strings.
                    if (!emptyRow)
                    {
                        v = dt.FldValue(ri.RtfId, idx);
                        //默认显示文字要用界面指定默认值，没取到则取字段值
                        txt = fuiProp.Txt;
                        // The UI default text wins; the raw value is the fallback when it is
                        // blank.
                        if (string.IsNullOrWhiteSpace(txt)) txt = v;

                        // Items with base type 6 or 7, or a str field mapped to 71, resolve a file
                        // link, except url fields shown as 62.
                        if ((ri.BaseType == 6 || ri.BaseType == 7 || bt == 71) && bt != 62)
                        {
                            var paths = GetLinkFldPath(v);
                            // Base type 6 uses the field's stored source; the others look the
                            // value up in the link path map and get an empty path when it is
                            // missing.
                            var path = ri.BaseType == 6 ? dt.FldSource(ri.RtfId, idx) : (paths.ContainsKey(v)) ? paths[v] : "";
                            if (!string.IsNullOrWhiteSpace(path))
                            {
                                path = Path.GetFileName(path);
                                // Only the file name is kept and joined to the login's work
                                // directory; the displayed text becomes that file name.
                                src = Util.MakeRelative(Pubfunc.FileSpec(st.loginInfo.workDir, path));
                                txt = path;
                            }
                        }
                        else if (!newCase) v = dt.FldValue(ri.RtfId, idx);
                    }

                    //GPS属于坐标，要表达为一个经纬度Json对象
                    if (!newCase && locations != null && !string.IsNullOrWhiteSpace(v))
                    {
                        // Only address and location fields carry coordinates, and only for an
                        // existing case with a non-blank value.
                        if (rt.SpecialBaseType == CESEnum_SpecialBaseType.addr || rt.SpecialBaseType == CESEnum_SpecialBaseType.location)
                        {
                            // The location recorded for this field in this row of the case.
                            var loc = locations.FirstOrDefault(x => x.RtfId == ri.RtfId && x.RowIndex == idx);
                            if (loc != null)
                            {
                                // With no location recorded for this field and row, position stays
                                // null.
                                position = new Position(loc.Latitude, loc.Longitude);
                            }
                        }
                    }

                    // autoComplete and selectFilter are folded into picker and resolved again
                    // further down.
                    ri.InputStyle = ri.InputStyle == "autoComplete" || ri.InputStyle == "selectFilter" ? "picker" : ri.InputStyle;
                    if (!string.IsNullOrEmpty(ri.StyleFactor))
                    {
                        // The StyleFactor JSON records the bt and std type the style was picked
                        // for; if either differs now, the style is recomputed, and a bt of 0 skips
                        // the check.
                        var styleFactor = ConvertHelper.ToJsonObj<StyleFactor>(ri.StyleFactor);
                        if (styleFactor.bt != 0)
                        {
                            if (bt != styleFactor.bt || ((int)ri.StdType != styleFactor.st))
                            {
                                ri.InputStyle = Util.GetItemSty(rt.SpecialBaseType, bt, ri.StdType, ri.StdId, !fuiProp.Readonly);
                            }
                        }
                    }

                    // A dropdown data source with no style or plain text gets a list style:
                    // read-only fields use the computed style, with text turned into selectFilter,
                    // and editable fields use autoComplete.
                    if (fuiProp.InputDsType == Models.CESEnum_InputDsType.dropdown)
                    {
                        if (ri.InputStyle == "" || ri.InputStyle == "text")
                        {
                            if (fuiProp.Readonly)
                            {
                                ri.InputStyle = Util.GetItemSty(rt.SpecialBaseType, bt, ri.StdType, ri.StdId, !fuiProp.Readonly);
                                ri.InputStyle = ri.InputStyle == "text" ? "selectFilter" : ri.InputStyle;
                            }
                            else ri.InputStyle = "autoComplete";
                        }
                    }
                    // A picker becomes selectFilter when the label is shown and autoComplete when
                    // it is hidden.
                    if (ri.InputStyle == "picker") ri.InputStyle = (!hideLabel) ? "selectFilter" : "autoComplete";
                    xlcss = fuiProp.Xlcss;
                }
                else if (ri.ChartId > 0)
                {
                    chart = new MbChart();
                    chart = chartRepo.GetOne(ri.ChartId);
                    // For a chart, v holds the option data built from the form table mapped from
                    // the chart's TabId.
                    v = GetChartOption(fm.MbFormData.FormTables[fm.MbFormData.GetTableNameByRttId(chart.TabId)], chart);
                }
                // This default passes hideLabel as the last argument, where the earlier calls pass
                // the editable flag.
                if (ri.ShowType == Enum_MbInventoryItemAdvShowType.isField && string.IsNullOrEmpty(ri.InputStyle)) { ri.InputStyle = Util.GetItemSty(rt.SpecialBaseType, bt, ri.StdType, ri.StdId, hideLabel); }

                ListSpec listSpec = null;
                // A list spec is built only for standard-list items with a list id, and stays null
                // if the list is not found.
                if (ri.StdType == CESEnum_StdType.stdList && ri.ListId != 0)
                {
                    var rPInvLis = new MbInventoryListRepository(st, true);
                    var mno = rPInvLis.GetOne(ri.ListId);

                    if (mno != null)
                    {
                        listSpec = new ListSpec
                        {
                            titleFld = mno.TitleFldId > 0 ? mno.TitleFldId.ToString() : mno.SysVar,
                            multiFldArrange = (int)mno.MultiFldArrange,
                            containTitle = mno.ContainTitle
                        };

                        // ListFilter items become value filters and ListFilterText items text
                        // filters; every other use type becomes a description field.
                        foreach (var item in mno.Items)
                        {
                            if (item.UseType == Enum_MbFldUseType.ListFilter)
                            {
                                listSpec.filterFlds.Add(new FilterFld { FldId = item.FldId.ToString() });
                            }
                            else if (item.UseType == Enum_MbFldUseType.ListFilterText)
                            {
                                listSpec.filterFlds.Add(new FilterFld { FldId = item.FldId.ToString(), UseText = true });
                            }
                            else
                            {
                                listSpec.descFlds.Add(item.FldId.ToString());
                            }
                        }
                    }
                }

                // Non-field items get neutral values (empty strings, 0, false, an empty options
                // object) because rt, SrtFld and fuiProp are null for them. The id is
                // "RttId.RtfId" for fields, for example "3.12", and "ItemId.ItemId" otherwise.
                // notNull is 1 only for required fields that are not auto-numbered on save. hidden
                // follows the item's flag first, then the field's UI setting. swiper keeps the
                // first "swiper:" token, so "swiper:3 scan-multi" gives "swiper:3". dv is true
                // unless Dvt is 0 or 3.
                rts.Add(new RangeItem
                {
                    bt = bt,
                    colSpan = ri.ColSpan,
                    dynamicHidden = false,
                    dynamicLayout = "",
                    hidden = ri.Hidden == 1 ? true : ri.ShowType == Enum_MbInventoryItemAdvShowType.isField ? fuiProp.Hidden : false,
                    hideLabel = ri.HideLabel == 1,
                    id = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? ri.ItemId + "." + ri.ItemId : ri.RttId + "." + ri.RtfId,
                    label = string.IsNullOrWhiteSpace(ri.Title) ? ri.fldAliasOrName : ri.Title,
                    name = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? "" : rt.FldName,
                    mark = ri.HeadMark,
                    options = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? new object() : GetOptions(fm, rt),
                    multi = fm.MbFormData.FormControlMulti(ri.RtfId),
                    multiChar = fm.MbFormData.FormControlMultiChar(ri.RtfId),
                    stdId = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? 0 : ConvertHelper.ToInt32(Util.GetInputDsName(rt)),
                    stdType = (int)ri.StdType,
                    sty = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? "" : ri.InputStyle,
                    typ = ri.ShowType,
                    v = v,
                    txt = txt,
                    position = position,
                    src = src,
                    readOnly = false,
                    locked = ri.ShowType == Enum_MbInventoryItemAdvShowType.isField ? fuiProp.Locked : false,
                    notNull = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField
                        ? 0
                        : rt.Required && !(SrtFld.StdType == CESEnum_StdType.stdFormControl && SrtFld.FldStdList[0].AutoIdGen == CesEnum_AutoIdGen.Save)
                            ? 1
                            : 0,
                    requiredPrompt = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? "" : rt.RequiredPrompt,
                    fillPrompt = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? "" : rt.FillPrompt,
                    ignoreChar = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? "" : rt.IgnoreChar,
                    multiSel = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? 0 : (rt.MultiSelList ? 1 : 0),
                    chartId = ri.ChartId,
                    chart = chart,
                    link = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField?"":dt.GetFldUiProp(rt.RtfId, idx).Link,
                    scanmulti = string.IsNullOrWhiteSpace(ri.Attrs) ? false : ri.Attrs.Contains("scan-multi"),
                    scanprompt = string.IsNullOrWhiteSpace(ri.Attrs) ? false : ri.Attrs.Contains("scan-prompt"),
                    auto=  ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? 0 : fuiProp.Trigger,
                    mia = hideLabel,
                    switchOpt = !string.IsNullOrEmpty(ri.SwitchOpt)
                        ? ConvertHelper.ToJsonObj<SwitchOpt>(ri.SwitchOpt)
                        : new SwitchOpt(),
                    taOpt = !string.IsNullOrEmpty(ri.TAOpt)
                        ? ConvertHelper.ToJsonObj<TAOpt>(ri.TAOpt)
                        : new TAOpt(1, 10),
                    notNullCondSpec = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField || !(rt.Required && !string.IsNullOrWhiteSpace(SrtFld.NotNullCond.Cond))
                        ? 0
                        : 1,
                    onlyCamera = ri.OnlyCamera,
                    style = ri.Style,
                    autoCompress = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? false : SrtFld.AutoCompress,
                    sizeLimit = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? 0 : Util.GetFileSizeLimit(!string.IsNullOrEmpty(SrtFld.FileSizeLimit) ? SrtFld.FileSizeLimit : fm.AttLimit),
                    fpb = ri.ShowType != Enum_MbInventoryItemAdvShowType.isField ? false : rt.UiProp.Fpb,
                    dv = ri.ShowType == Enum_MbInventoryItemAdvShowType.isField && rt.UiProp.Dvt != 0 && rt.UiProp.Dvt != 3,
                    swiper = !string.IsNullOrEmpty(ri.Attrs) ? Regex.Match(ri.Attrs, @"swiper:[^ ]*").Value : "",
                    listSpec = listSpec,
                    xlcss = xlcss
                });

                if (!string.IsNullOrWhiteSpace(ri.DynamicLayout))
                {
                    // Triggers build up in the caller's list across every item, and across every
                    // call that shares the list.
                    triggers.AddRange(ConvertHelper.ToJsonObj<List<Trigger>>(ri.DynamicLayout));
                }
            }

            // Items come back in the order of the input definitions.
            return rts;
        }
    }
}
