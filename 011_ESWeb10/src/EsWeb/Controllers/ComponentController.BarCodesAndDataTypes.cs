/*
 * Serves the editing screens for reusable standards: tree standards, 2D barcode standards and data
 * domains. It also copies a standard under a new name and lists what references what. The save and
 * preview actions for trees and barcodes first call a private Fill helper. That helper loads the
 * stored record by id, or creates a fresh one when the id is 0, and overwrites its settings from
 * the request. The public action then either persists the record through its repository or, for
 * the tree preview, materializes it into a local table and reads it back. Each action connects its
 * own repository, reports failures through EchoError and wraps its result with Api. A barcode's
 * text style is held as a small root/font XML fragment. FillStdBarCode and EncodeBarCode build it
 * the same way, and GetStdBarCode reads it back.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Text;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Xml;
using CLDBCommon;
using EsBarcode;
using EsWeb.Models;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
    /// <summary>
    /// 公共：数据域
    /// 公共：公共数据
    /// 公共：SQL
    /// </summary>
    public partial class ComponentController : ModuleController 
    {
        #region 公用SQL与数据集
        /// <summary>
        /// Builds an ESStdTree from request parameters without saving it. A non-zero id loads the
        /// stored tree so that unchanged properties survive, and id 0 starts from a new object. The
        /// item list and grade levels are always rebuilt from the request. An Apphisdb data source
        /// takes its nodes from the nested items. Any other source copies the data-table settings
        /// plus only the fields that belong to the chosen style. SaveStdTree and ExecStdTree both
        /// use it, so saving and previewing see the same tree.
        /// </summary>
        private ESStdTree FillStdTree(int id, DsParam ds, string codeLen, int codeFldId, int dispFldId,
            CESEnum_OrdType ordType, CESEnum_TreeOrderBy ordBy, int keyFldId, int fKeyFldId,
            CESEnum_TreeStyle style, bool leafOnly, bool distinct, bool otherCanUpd, string splitChar,
            List<StdTreeGradeFldParam> gradeFlds, List<StdTreeItemParam> items,
            string codeFldName, string dispFldName, string keyFldName, string fKeyFldName, List<SortFldParam> sortFlds)
        {
            ESStdTreeRepo ss = new ESStdTreeRepo();
            ss.Connect(st, "", "");
            ESStdTree std = id != 0 ? ss.GetOne(id) : new ESStdTree();
            if (std == null) EchoError(ss);
            std.LeafOnly = leafOnly;
            std.Distinct = distinct;
            std.OtherCanDesign = otherCanUpd;
            std.SplitChar = splitChar;
            std.Style = style;
            // Both collections are emptied before refilling, so items or grade levels from the
            // stored record cannot mix with the ones sent in this request.
            std.ValSet.Clear();
            std.ClearGradeFlds();
            // The request value is cast to the enum and back to int, the type the data source
            // field stores.
            std.Ds.DsType = (int)(CESEnum_DsType)ds.DsType;
            if (std.Ds.DsType == (int)CESEnum_DsType.Apphisdb)
            {
                // Flattens the nested item tree into ValSet with an explicit stack instead of
                // recursion. Siblings are pushed in reverse so they pop in their original order.
                // Each node is added only after its children are pushed, which still gives
                // parent-before-child order. For example, roots [A with children B and C, D] come
                // out as A, B, C, D, with B and C given A's Id as parent.
                Stack<StdTreeItemParam> stack = new Stack<StdTreeItemParam>();
                //从根item开始循环压栈
                if (items != null) 
                {
                    foreach (StdTreeItemParam item in Enumerable.Reverse(items))
                    {
                        // Root items get an empty parent, which marks them as top level in ValSet.
                        item.Parent = "";
                        stack.Push(item);
                    }
                }
                while (stack.Count > 0)
                {
                    var current = stack.Pop();
                    if (current.Children != null && current.Children.Count > 0)
                    {
                        foreach (var child in Enumerable.Reverse(current.Children))
                        {
                            // The parent id is written onto the child object before it is pushed,
                            // so the child carries it when popped and added. This mutates the
                            // request's item objects.
                            child.Parent = current.Id;
                            stack.Push(child);
                        }
                    }
                    std.ValSet.Add(current.Name, current.Id, current.Parent);
                }
            }
            else 
            {
                std.Ds.DtId = ds.DtId;
                std.Ds.DtName = ds.DtName;
                std.Ds.DtFilter = ds.DtFilter;
                std.Ds.UseIsNull = ds.UseIsNull;
                std.OtherCanDesign = otherCanUpd;
                std.SortFlds = SortFldParam.ToXml(sortFlds);
                // Only the fields of the selected style are assigned. Fields belonging to the
                // other styles keep whatever the loaded record held.
                if (std.Style == CESEnum_TreeStyle.multiflds)
                {
                    // With the multiflds style, gradeFlds must be non-null because it is
                    // enumerated directly. Each entry adds one grade level, in list order.
                    foreach (var item in gradeFlds)
                    {
                        std.AddGradeFld(0, item.FldId, item.FldName, item.OrdType);
                    }
                }
                else if (std.Style == CESEnum_TreeStyle.keylens)
                {
                    std.CodeLen = codeLen;
                    std.CodeFldId = codeFldId;
                    std.CodeFldName = codeFldName;
                    std.DispFldId = dispFldId;
                    std.DispFldName = dispFldName;
                    std.OrdType = ordType;
                    std.OrdBy = ordBy;
                }
                else if (std.Style == CESEnum_TreeStyle.selfprop)
                {
                    std.KeyFldId = keyFldId;
                    std.KeyFldName = keyFldName;
                    std.FKeyFldId = fKeyFldId;
                    std.FKeyFldName = fKeyFldName;
                    std.DispFldId = dispFldId;
                    std.DispFldName = dispFldName;
                    std.OrdType = ordType;
                    std.OrdBy = ordBy;
                }
            }
            return std;
        }

        /// <summary>
        /// Saves a tree standard. FillStdTree builds the content, then the name and parent class
        /// are set here. An id of 0 goes to Add and any other id to Update. Both calls take the
        /// tree by ref, so the repository may hand back a different instance.
        /// </summary>
        public ApiResult SaveStdTree(int id, string name, int parent, DsParam ds, string codeLen, int codeFldId, string codeFldName, int dispFldId, string dispFldName,
            CESEnum_OrdType ordType, CESEnum_TreeOrderBy ordBy, int keyFldId, string keyFldName, int fKeyFldId, string fKeyFldName,
            CESEnum_TreeStyle style, bool leafOnly, bool distinct, bool otherCanUpd, string splitChar,
            List<StdTreeGradeFldParam> gradeFlds, List<StdTreeItemParam> items, List<SortFldParam> sortFlds)
        {
            ESStdTreeRepo ss = new ESStdTreeRepo();
            ss.Connect(st, "", "");
            ESStdTree std = FillStdTree(id, ds, codeLen, codeFldId, dispFldId, ordType, ordBy, keyFldId, fKeyFldId,
                style, leafOnly, distinct, otherCanUpd, splitChar, gradeFlds, items, codeFldName, dispFldName, keyFldName, fKeyFldName, sortFlds);
            std.Name = name;
            std.ClassId = parent;
            if (id == 0)
            {
                if (!ss.Add(ref std)) EchoError(ss);
            }
            else
            {
                if (!ss.Update(ref std)) EchoError(ss);
            }
            return Api();
        }

        /// <summary>
        /// Previews a tree without saving it. Id 0 is passed, so the stored definition is never
        /// read. The tree is written into a local table through CreateLocalData and then returned
        /// as nested nodes.
        /// </summary>
        public ApiResult ExecStdTree(DsParam ds, string codeLen, int codeFldId, string codeFldName, int dispFldId, string dispFldName, 
            CESEnum_OrdType ordType, CESEnum_TreeOrderBy ordBy, int keyFldId, string keyFldName, int fKeyFldId, string fKeyFldName, 
            CESEnum_TreeStyle style, bool leafOnly, bool distinct, bool otherCanUpd, string splitChar, 
            List<StdTreeGradeFldParam> gradeFlds, List<StdTreeItemParam> items, List<SortFldParam> sortFlds)
        {
            ESStdTree std = FillStdTree(0, ds, codeLen, codeFldId, dispFldId, ordType, ordBy, keyFldId, fKeyFldId, style, leafOnly, distinct, otherCanUpd, splitChar, gradeFlds, items, codeFldName, dispFldName, keyFldName, fKeyFldName, sortFlds);
            // Only an AppDb source builds its SQL before the local data is created. Other source
            // types go to CreateLocalData as filled.
            if (std.Ds.DsType == (int)CESEnum_DsType.AppDb) std.GetSql(st);
            ESStdTreeRepo ss = new ESStdTreeRepo();
            ss.Connect(st, "", "");
            int bn = 0;
            if (!ss.CreateLocalData(thisConn.localDBKey, std, ref bn, "", "", thisConn.localDba)) EchoError(ss);
            IDBAccessor dba = thisConn.localDba;
            // The local table name is built from std.Id after CreateLocalData has run, so it uses
            // whatever id that call left on the tree.
            string sqlstr = "Tree_" + std.Id;
            // Column k holds the node key, v the display text and fk the parent key. MakeTree is
            // given the same three names to link each row under its parent.
            string sqlstrr = "k,v,fk";
            IESRecordset rs = dba.SelectTable(sqlstr, sqlstrr, null, null, null, null, null);
            System.Data.DataTable dt = Util.ToDataTable(rs);
            var treetable = Util.MakeTree(dt, "k", "v", "fk");
            return Api(treetable);
        }
        #endregion

        #region 公用二维码
        /// <summary>
        /// Returns everything the barcode editor needs: the barcode's settings (defaults when id is
        /// 0), the barcode class tree, the installed font families and the configured WebUrl
        /// setting.
        /// </summary>
        public ApiResult GetStdBarCode(int id = 0)
        {
            List<MenuItem> TypeSource = GetClassTree(CESEnum_StdType.std2dBarcode).Children;

            ESStd2dBarCodeRepo ss = new ESStd2dBarCodeRepo();
            ss.Connect(st, "", "");
            ESStd2dBarCode std = id != 0 ? ss.GetOne(id) : new ESStd2dBarCode();
            if (std == null) EchoError(ss);
            // Arial at size 9 is used unless the stored text style supplies other values. This
            // matches the defaults FillStdBarCode writes.
            string fontName = "Arial";
            float fontSize = 9f;
            // TextStyle is empty for pure barcodes and for code types numbered 3 or less, because
            // FillStdBarCode only writes it otherwise. In that case the defaults above are kept.
            if (!String.IsNullOrEmpty(std.TextStyle)) 
            {
                XmlDocument root = new XmlDocument();
                root.LoadXml(std.TextStyle);
                XmlElement fNode = (XmlElement)root.SelectSingleNode("root/font");
                fontName = Pubfunc.getNodeAttr(fNode, "fontName", "Arial");
                fontSize = float.Parse(Pubfunc.getNodeAttr(fNode, "fontSize", "9"));
            }

            var json = new
            {
                Id = std.Id,
                Name = std.Name,
                ClassId = std.ClassId,
                CodeType = std.CodeType,
                HasLogo = std.HasLogo,
                LogoName = std.LogoName,
                LogoPath = Util.DynamicImgPath(std.LogoPath),
                OtherCanUpd = std.Id != 0 ? std.OtherCanDesign : true,
                SplitChars = std.SplitChars,
                Parts = new List<ValSetParam>(),
                PureBarcode = std.PureBarcode,
                FontName = fontName,
                FontSize = fontSize,
                ErrorCorrectionLevel = std.ErrorCorrectionLevel,
                ProtectiveStrip = std.ProtectiveStrip,
                BuiltIn = std.BuiltIn,
                WebUrl = std.WebUrl
            };
            // Reads parts by index from 0 to PartNum minus 1 and maps each to Val/Id. This is the
            // reverse of the mapping FillStdBarCode applies on save.
            for (int i = 0; i < std.PartNum; i++)
            {
                json.Parts.Add(new ValSetParam { Val = std.Getpart(i).PartName, Id = std.Getpart(i).PartId });
            }

            // InstalledFontCollection lists the fonts installed on the machine running this code,
            // not on the client. Only those names can be offered for the text style.
            InstalledFontCollection fc = new InstalledFontCollection();

            return Api(new
            {
                result = json,
                types = TypeSource,
                textFonts = fc.Families,
                DevUrl = Util.GetSetting("WebUrl", "")
            });
        }

        /// <summary>
        /// Builds a barcode standard from request parameters, loading the stored one when id is
        /// non-zero so that unchanged properties survive. It sets the text-style XML, the logo path
        /// and name, and the ordered part list. SaveStdBarCode then names, classifies and persists
        /// the result.
        /// </summary>
        private ESStd2dBarCode FillStdBarCode(int id, string splitChars, CESEnum_CodeType codeType, bool hasLogo, string logoPath,
            bool otherCanUpd, string splitChar, List<ValSetParam> parts, bool pureBarcode, string fontName, float fontSize,
            int errorCorrectionLevel, bool protectiveStrip, string webUrl)
        {
            ESStd2dBarCodeRepo ss = new ESStd2dBarCodeRepo();
            ss.Connect(st, "", "");
            ESStd2dBarCode std = id != 0 ? ss.GetOne(id) : new ESStd2dBarCode();
            if (std == null) EchoError(ss);

            std.SplitChars = splitChars;
            std.OtherCanDesign = otherCanUpd;
            std.CodeType = codeType;
            std.PureBarcode = pureBarcode;
            std.ErrorCorrectionLevel = (CESEnum_ErrorCorrectionLevel)errorCorrectionLevel;
            std.ProtectiveStrip = protectiveStrip;
            std.WebUrl = webUrl;
            string TextStyle = "";
            // A text style is written only for non-pure barcodes whose code type value is above 3.
            // For example, with fontName "" and fontSize 0 it produces <root><font
            // fontName="Arial" fontSize="9" /></root>. In every other case TextStyle is stored as
            // an empty string.
            if (!pureBarcode && (int)codeType > 3)
            {
                XmlDocument root = new XmlDocument();
                XmlElement rootElement = root.CreateElement("root");
                root.AppendChild(rootElement);
                XmlElement font = root.CreateElement("font");
                rootElement.AppendChild(font);
                font.SetAttribute("fontName", !String.IsNullOrEmpty(fontName) ? fontName : "Arial");
                font.SetAttribute("fontSize", fontSize != 0 ? fontSize.ToString() : "9");
                TextStyle = root.OuterXml;
            }
            std.TextStyle = TextStyle;

            // An empty logo path turns the logo off, so the StartsWith call below only ever runs
            // on a non-empty path.
            if (String.IsNullOrEmpty(logoPath)) hasLogo = false;
            // Without a logo, the path and name are cleared. A logo outside imgs/dynamic/ is
            // mapped to a physical path: for example, "upload/a.png" becomes the mapped
            // "~/upload/a.png" with name "a.png". A logo already under imgs/dynamic/ leaves the
            // path and name as loaded.
            if (!hasLogo || !logoPath.StartsWith("imgs/dynamic/"))
            {
                std.LogoPath = !hasLogo ? "" : Util.MapPath("~/" + logoPath);
                std.LogoName = !hasLogo ? "" : Path.GetFileName(logoPath);
            }

            // The part count is set before the parts are assigned by index. No is the 1-based
            // position, so parts [x, y] get No 1 and 2.
            std.SetPartNumber(parts.Count);
            for (int i = 0; i < parts.Count; i++)
            {
                std.SetPart(new CESType_2dBarCodePart
                {
                    PartName = parts[i].Val,
                    No = i + 1,
                    PartId = parts[i].Id
                }, i);
            }
            return std;
        }
        /// <summary>
        /// Saves a barcode standard under a name with CR/LF removed. Save covers both new and
        /// existing records.
        /// </summary>
        public ApiResult SaveStdBarCode(int id, string name, int parent, string splitChars,
            CESEnum_CodeType codeType, bool hasLogo, string logoPath,
            bool otherCanUpd, string splitChar, List<ValSetParam> parts,
            bool pureBarcode, string fontName, float fontSize, int errorCorrectionLevel, bool protectiveStrip, string webUrl)
        {
            name = Util.ClearCrLf(name);
            ESStd2dBarCodeRepo ss = new ESStd2dBarCodeRepo();
            ss.Connect(st, "", "");
            ESStd2dBarCode std = FillStdBarCode(id, splitChars, codeType, hasLogo, logoPath, otherCanUpd, splitChar, parts, pureBarcode, fontName, fontSize, errorCorrectionLevel, protectiveStrip, webUrl);
            std.ClassId = parent;

            // The name is checked only for a new record or a rename, so re-saving an existing
            // barcode under its own name does not clash with itself. A false result from
            // CheckExists is reported with the message it filled into err.
            if (std.Id == 0 || std.Name != name)
            {
                string err = "";
                if (!ss.CheckExists(name, ref err)) EchoError(-1, err);
            }
            std.Name = name;

            if (!ss.Save(ref std)) EchoError(ss);
            return Api();
        }
        /// <summary>
        /// Renders a preview image without storing anything. The text style is built exactly as
        /// FillStdBarCode builds it, so the preview matches what would be saved. The bitmap is
        /// returned as base64 image data. A logo is drawn only when a non-empty logo path was
        /// given.
        /// </summary>
        public ApiResult EncodeBarCode(CESEnum_CodeType type, string val, string logo = "", int w = 120, int h = 120, bool pureBarcode = false, string fontName = "", float fontSize = 0, int errorCorrectionLevel = 1, bool protectiveStrip = false)
        {
            BarcodeHelper barCodeHelper = new BarcodeHelper();
            if (!String.IsNullOrEmpty(logo))
            {
                // Paths under imgs/dynamic/ are converted by DeDynamicImgPath. Any other relative
                // path is mapped under the site root, as FillStdBarCode does for stored logos.
                logo = !logo.StartsWith("imgs/dynamic/") ? Util.MapPath("~/" + logo) : Util.DeDynamicImgPath(logo);
            }
            string TextStyle = "";
            if (!pureBarcode && (int)type > 3)
            {
                XmlDocument root = new XmlDocument();
                XmlElement rootElement = root.CreateElement("root");
                root.AppendChild(rootElement);
                XmlElement font = root.CreateElement("font");
                rootElement.AppendChild(font);
                font.SetAttribute("fontName", !String.IsNullOrEmpty(fontName) ? fontName : "Arial");
                font.SetAttribute("fontSize", fontSize != 0 ? fontSize.ToString() : "9");
                TextStyle = root.OuterXml;
            }

            System.Drawing.Bitmap b = barCodeHelper.Encode(val, type, w, h, !String.IsNullOrEmpty(logo), logo, pureBarcode, TextStyle, errorCorrectionLevel, protectiveStrip);
            return Api(new { data = Util.ToBase64ImgData(b) });
        }
        /// <summary>
        /// Decodes an uploaded image. A missing file returns an empty result rather than an error.
        /// </summary>
        public ApiResult DecodeBarCode(HttpPostedFileBase file)
        {
            if (file == null) return Api();
            BarcodeHelper barCodeHelper = new BarcodeHelper();
            System.Drawing.Bitmap bmp = new System.Drawing.Bitmap(file.OpenReadStream());
            string cc = barCodeHelper.Decode(bmp);
            // The bitmap is disposed as soon as decoding has returned, before the text is
            // post-processed.
            bmp.Dispose();
            // Trailing NUL characters are stripped from the decoded text. For example, "ABC\0\0"
            // becomes "ABC".
            if (cc.EndsWith("\0")) cc = cc.TrimEnd('\0');
            return Api(new {data = cc});
        }
        #endregion

        /// <summary>
        /// Copies an existing standard (sourceId) under a new name and parent class. Most types
        /// follow the same steps: check the cleaned name for uniqueness, load the source, set the
        /// new name and class, and then Add it. When the repository itself reports an error number,
        /// its description replaces the uniqueness message.
        /// </summary>
        public ApiResult SaveAsStd(int sourceId, int stdType, string name, int parent = 0)
        {
            string err = "";
            CESEnum_StdType std = (CESEnum_StdType)stdType;
            // stdQry and any type without a case copy nothing, and the action still returns
            // success.
            switch (std)
            {
                case CESEnum_StdType.stdAutoId:
                    ESStdAutoIdRepo sai = new ESStdAutoIdRepo();
                    sai.Connect(st, "", "");
                    ESStdAutoId saitable = new ESStdAutoId();
                    saitable.Name = Util.ClearCrLf(name);
                    // The uniqueness check runs on a throwaway object holding only the name,
                    // before the source is loaded. A duplicate name therefore stops the copy
                    // before any read.
                    if (!sai.CheckUnique(saitable, ref err))
                    {
                        if (sai.ErrNumber != 0) err = sai.ErrDescription;
                        EchoError(-1, err);
                    }
                    // The loaded source replaces the check object. Only its name and class are
                    // changed before it is passed to Add.
                    saitable = sai.GetOne(sourceId);
                    if (saitable == null) EchoError(sai);
                    saitable.Name = Util.ClearCrLf(name);
                    saitable.ClassId = parent;
                    if (!sai.Add(ref saitable)) EchoError(sai);
                    break;
                case CESEnum_StdType.stdDropdown:
                    ESStdDropdownRepo drp = new ESStdDropdownRepo();
                    drp.Connect(st, "", "");
                    ESStdDropdown drpTable = new ESStdDropdown();
                    drpTable.Name = Util.ClearCrLf(name);
                    if (!drp.CheckUnique(drpTable, ref err))
                    {
                        if (drp.ErrNumber != 0) err = drp.ErrDescription;
                        EchoError(-1, err);
                    }
                    drpTable = drp.GetOne(sourceId);
                    if (drpTable == null) EchoError(drp);
                    drpTable.Name = Util.ClearCrLf(name);
                    drpTable.ClassId = parent;
                    if (!drp.Add(ref drpTable)) EchoError(drp);
                    break;
                case CESEnum_StdType.stdTree:
                    ESStdTreeRepo ete = new ESStdTreeRepo();
                    ete.Connect(st, "", "");
                    ESStdTree eteTable = new ESStdTree();
                    eteTable.Name = Util.ClearCrLf(name);
                    if (!ete.CheckUnique(eteTable, ref err))
                    {
                        if (ete.ErrNumber != 0) err = ete.ErrDescription;
                        EchoError(-1, err);
                    }
                    eteTable = ete.GetOne(sourceId);
                    if (eteTable == null) EchoError(ete);
                    eteTable.Name = Util.ClearCrLf(name);
                    eteTable.ClassId = parent;
                    if (!ete.Add(ref eteTable)) EchoError(ete);
                    break;
                case CESEnum_StdType.stdList:
                    ESStdListRepo elt = new ESStdListRepo();
                    elt.Connect(st, "", "");
                    ESStdList eltTable = new ESStdList();
                    eltTable.Name = Util.ClearCrLf(name);
                    if (!elt.CheckUnique(eltTable, ref err))
                    {
                        if (elt.ErrNumber != 0) err = elt.ErrDescription;
                        EchoError(-1, err);
                    }
                    eltTable = elt.GetOne(sourceId);
                    if (eltTable == null) EchoError(elt);
                    eltTable.Name = Util.ClearCrLf(name);
                    eltTable.ClassId = parent;
                    if (!elt.Add(ref eltTable)) EchoError(elt);
                    break;
                    break;
                    break;
                // Barcodes use their own repository's CheckExists and SaveAs in place of
                // CheckUnique and Add, matching how SaveStdBarCode checks names.
                case CESEnum_StdType.std2dBarcode:
                    ESStd2dBarCodeRepo bcc = new ESStd2dBarCodeRepo();
                    bcc.Connect(st, "", "");
                    if (!bcc.CheckExists(Util.ClearCrLf(name), ref err))
                    {
                        if (bcc.ErrNumber != 0) err = bcc.ErrDescription;
                        EchoError(-1, err);
                    }
                    ESStd2dBarCode bccTable = bcc.GetOne(sourceId);
                    if (bccTable == null) EchoError(bcc);
                    bccTable.Name = Util.ClearCrLf(name);
                    bccTable.ClassId = parent;
                    if (!bcc.SaveAs(bccTable)) EchoError(bcc);
                    break;
                case CESEnum_StdType.stdQry:
                    break;
                    break;
                    break;
                case CESEnum_StdType.stdFormControl:
                    ESStdFormControlRepo fcr = new ESStdFormControlRepo();
                    fcr.Connect(st, "", "");
                    ESStdFormControl fcs = new ESStdFormControl();
                    fcs.Name = Util.ClearCrLf(name);
                    if (!fcr.CheckUnique(fcs, ref err))
                    {
                        if (fcr.ErrNumber != 0) err = fcr.ErrDescription;
                        EchoError(-1, err);
                    }
                    fcs = fcr.GetOne(sourceId);
                    if (fcs == null) EchoError(fcr);
                    fcs.Name = Util.ClearCrLf(name);
                    fcs.ClassId = parent;
                    if (!fcr.Add(ref fcs)) EchoError(fcr);
                    break;
                default:
                    break;
            }
            return Api();
        }

        #region 数据域
        /// <summary>
        /// Lists every data domain, since an empty filter is passed to GetAll. Each domain is
        /// projected to the fields shown in the domain grid.
        /// </summary>
        public ApiResult GetDataTypeAll()
        {
            ESDataDomainRepo ss = new ESDataDomainRepo();
            ss.Connect(st, "", "");
            ESDataDomains sss = ss.GetAll("");
            if (sss == null) EchoError(ss);
            var json = sss.Select(item => new
            {
                Id = item.Id,
                Name = item.Name,
                BaseType = (CESEnum_BaseType)Enum.Parse(typeof(CESEnum_BaseType), item.BaseType.ToString()),
                DataLen = item.DataLen,
                DataDec = item.DataDec,
                MatchPattern = item.MatchPattern,
                PreDefined = item.PreDefined,
                FileSizeLimit = item.FileSizeLimit,
                FileExt = item.FileExt,
                TimeFmt = item.TimeFmt,
                Description = item.Description,
                OtherCanDesign = item.OtherCanDesign,
                IgnoreChar = item.IgnoreChar,
                AutoCompress = item.AutoCompress
            });
            return Api(json);
        }

        /// <summary>
        /// Loads one domain for editing. Id 0 returns the defaults of a new ESDataDomain.
        /// </summary>
        public ApiResult GetDataType(int id)
        {
            ESDataDomainRepo ss = new ESDataDomainRepo();
            ss.Connect(st, "", "");
            ESDataDomain std = id == 0 ? new ESDataDomain() : ss.GetOne(id);
            if (std == null) EchoError(ss);
            var json = new
            {
                Id = std.Id,
                Name = std.Name,
                BaseType = (std.BaseType == CESEnum_BaseType.esBaseTypeLink && std.IsMulti) ? CESEnum_BaseType.esBaseTypeLink : std.BaseType,
                DataLen = std.DataLen,
                DataDec = std.DataDec,
                MatchPattern = std.MatchPattern,
                PreDefined = std.PreDefined,
                FileSizeLimit = std.FileSizeLimit,
                FileExt = std.FileExt,
                TimeFmt = std.TimeFmt,
                Description = std.Description,
                OtherCanDesign = std.OtherCanDesign,
                IgnoreChar = std.IgnoreChar,
                AutoCompress = std.AutoCompress
            };
            return Api(json);
        }

        /// <summary>
        /// Saves a data domain. Name, type, size and file settings are written only when the domain
        /// is not predefined. Match pattern and description are always written. IgnoreChar is
        /// written only for string domains.
        /// </summary>
        public ApiResult SaveDataType(int id, string name, CESEnum_BaseType baseType, int dataLen, string ignoreChar, int dataDec,
            string matchPattern, string fileSizeLimit, string fileExt, CESEnum_TimeFmt timeFmt, string description, bool otherCanDesign, bool autoCompress)
        {
            //保存域

            ESDataDomainRepo ss = new ESDataDomainRepo();
            ss.Connect(st, "", "");
            ESDataDomain std = id == 0 ? new ESDataDomain() : ss.GetOne(id);
            if (std == null) EchoError(ss);
            // The uniqueness check runs only when the name changes. For a new domain, Name is the
            // new object's default, so the requested name is checked unless it equals that
            // default.
            if (std.Name != name && !ss.CheckUnique(name))
            {
                EchoError(-1, string.Format("[{0}] 已存在，请重新输入", name));
            }
            if (!std.PreDefined)
            {
                std.Name = name;
                std.OtherCanDesign = otherCanDesign;
                // Auto-compression applies only to picture and link types. Every other type has it
                // reset to false.
                if (baseType == CESEnum_BaseType.esBaseTypePic || baseType == CESEnum_BaseType.esBaseTypeLink) std.AutoCompress = autoCompress;
                else std.AutoCompress = false;
                if (baseType == CESEnum_BaseType.esBaseTypeLink)
                {
                    baseType = CESEnum_BaseType.esBaseTypeLink;
                    // A link domain is always marked as multi-valued.
                    std.IsMulti = true;
                }
                std.BaseType = baseType;
                // Each base type keeps only its own size settings. Number takes length and
                // decimals. String takes length. Date takes the time format with a fixed length of
                // 8. Picture and link take the file size limit and extensions with a fixed length
                // of 256. Other types keep the lengths they had.
                switch (std.BaseType)
                {
                    case CESEnum_BaseType.esBaseTypeNum:
                        std.DataLen = dataLen;
                        std.DataDec = dataDec;
                        break;
                    case CESEnum_BaseType.esBaseTypeString:
                        std.DataLen = dataLen;
                        break;
                    case CESEnum_BaseType.esBaseTypeDate:
                        std.TimeFmt = timeFmt;
                        std.DataLen = 8;
                        break;
                        break;
                        break;
                    case CESEnum_BaseType.esBaseTypePic:
                    case CESEnum_BaseType.esBaseTypeLink:
                        std.FileSizeLimit = fileSizeLimit;
                        std.FileExt = fileExt;
                        std.DataLen = 256;
                        break;
                    default:
                        break;
                }
            }

            // This tests the domain's effective type, so for a predefined domain the stored type
            // decides whether IgnoreChar is written.
            if (std.BaseType == CESEnum_BaseType.esBaseTypeString)
                std.IgnoreChar = ignoreChar;

            std.MatchPattern = matchPattern;
            std.Description = description;
            if (!ss.Save(ref std)) EchoError(ss);
            return Api();
        }

        /// <summary>
        /// Deletes domains by name, one repository call per name in list order. Deletions made
        /// before a failing name have already been carried out.
        /// </summary>
        public ApiResult DeleteDataType(List<string> names)
        {
            ESDataDomainRepo ss = new ESDataDomainRepo();
            ss.Connect(st, "", "");
            foreach (string name in names)
            {
                if (!ss.Delete(name)) EchoError(ss);
            }
            return Api();
        }

        /// <summary>
        /// Returns the reference information the repository reports for the named domain, converted
        /// to a DataTable for the client.
        /// </summary>
        public ApiResult UdtRef(string name)
        {
            ESDataDomainRepo ss = new ESDataDomainRepo();
            ss.Connect(st, "", "");
            IESRecordset rs = ss.GetRefInfo(name);
            if (rs == null) EchoError(ss);
            System.Data.DataTable dt = Util.ToDataTable(rs);
            return Api(dt);
        }

        /// <summary>
        /// With noref set, id is ignored and the result lists standards of every type (unknown is
        /// passed as the type) in four columns: Name, StdType as an int, ClassFullName and Id.
        /// Otherwise it returns the references to the standard with the given id.
        /// </summary>
        public ApiResult StdRef(int id, bool noref)
        {
            ESFillStdRepo ss = new ESFillStdRepo();
            ss.Connect(st, "", "");
            System.Data.DataTable result;
            if (noref)//没有引用的数据域
            {
                ESFillStds stds = ss.GetNoRefInfo(CESEnum_StdType.unknown);
                result = new System.Data.DataTable();
                result.Columns.Add("Name");
                result.Columns.Add("StdType");
                result.Columns.Add("ClassFullName");
                result.Columns.Add("Id");
                for (int i = 0; i < stds.Count; i++)
                {
                    System.Data.DataRow newrow = result.NewRow();
                    newrow[0] = stds[i].Name;
                    newrow[1] = (int)stds[i].StdType;
                    newrow[2] = stds[i].ClassFullName;
                    newrow[3] = stds[i].Id;
                    result.Rows.Add(newrow);
                }
            }
            else//引用数据域的标准
            {
                IESRecordset rs = ss.GetRefInfo(id);
                if (rs == null) EchoError(ss);
                result = Util.ToDataTable(rs);
                // The empty using block disposes the recordset immediately, after ToDataTable has
                // copied its rows.
                using (rs)
                {
                }
            }
            return Api(result);
        }

        #endregion
    }
}
