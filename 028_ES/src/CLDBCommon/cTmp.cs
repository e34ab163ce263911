/*
 * Holds one template's settings: its identity, protection, lock, hide and delete-lock expressions,
 * index and CAX fields, and ordering. It also owns sheet, property and CAM property objects.
 * Several members are views over base-class fields (No, Name, ClassPath, CheckOut) or over Prop
 * rather than separate storage. RefreshByDB_ first refreshes the base, then copies the current
 * identifier and expression texts into internal snapshot fields so later code can compare against
 * them. ToXml flattens the name, number, lock settings and most Prop flags into attributes of one
 * TmpProp element, and can copy the logo file into a work directory.
 */
using System;
using System.Xml;
using System.IO;
using ESBasic.ObjectManagement;

namespace CLDBCommon
{
    /// <summary>
    /// 模版信息
    /// </summary>
    [Serializable]
    public class cTmp : cBO
    {
        /// <summary>
        /// Stored as a plain integer; ToXml does not write State, and it does not write Version
        /// either.
        /// </summary>
        public int State;
        /// <summary>
        /// 模版版本
        /// </summary>
        public int Version;

        /// <summary>
        /// 模版ID(ID  不是ObjId)
        /// </summary>
        public string RtId
        {
            get { return this.rtId; }
            set { this.rtId = value; }
        }
        /// <summary>
        /// Backing field for RtId; ToXml also uses this value as the file name of the copied logo.
        /// </summary>
        private string rtId;
        /// <summary>
        /// Snapshot of RtId taken in RefreshByDB_; the setter is internal, so only this assembly
        /// can change it.
        /// </summary>
        private string rtId_0;
        public string RtId_0
        {
            get { return this.rtId_0; }
            internal set { this.rtId_0 = value; }
        }


        /// <summary>
        /// 模版编号(No  不是CODE)
        /// </summary>
        public string RtNo
        {
            // RtNo is an alias for the base No field, so setting either one changes the rtNo
            // attribute that ToXml writes.
            get { return this.No; }
            set { this.No = value; }
        }

        /// <summary>RtNo as loaded, to see whether it changed before a save.</summary>
        internal string RtNo_0 = "";

        /// <summary>
        /// 模版名称(Name  不是TEXT)
        /// </summary>
        public string RtName
        {
            // Alias for the base Name field, which ToXml writes as rtName.
            get { return this.Name; }
            set { this.Name = value; }
        }

        public bool QryOnly;

        /// <summary>
        /// MbEnable is not written by ToXml.
        /// </summary>
        public bool MbEnable;

        /// <summary>
        /// 工作表集合
        /// </summary>
        public cTmpSheets Sheets
        {
            get { return this.sheets; }
        }
        /// <summary>
        /// Created along with the template and exposed without a setter, so callers change this
        /// same cTmpSheets instance instead of replacing it.
        /// </summary>
        private cTmpSheets sheets = new cTmpSheets();

        /// <summary>
        /// 模版属性
        /// </summary>
        public cTmpProp Prop
        {
            get { return this.prop; }
        }
        /// <summary>
        /// One cTmpProp per template behind a read-only reference; most attributes in ToXml are
        /// read from it.
        /// </summary>
        private cTmpProp prop = new cTmpProp();


        /// <summary>
        /// CAM专用属性
        /// </summary>
        public cTmpCaxProp CaxProp
        {
            get { return this.caxProp; }
        }
        /// <summary>
        /// Of this object, ToXml writes only BindDocType and DocMatch.
        /// </summary>
        private cTmpCaxProp caxProp = new cTmpCaxProp();

        /// <summary>
        /// 是否签出
        /// </summary>
        public bool CheckOuted
        {
            // Read-only view of the base CheckOut flag; this class gives it no setter.
            get { return this.CheckOut; }
        }
        /// <summary>
        /// 签出该表的用户
        /// </summary>
        public string CheckOutBy = "";


        /// <summary>
        /// 模版文件地址
        /// </summary>
        public string Path
        {
            // Path reads and writes the base ClassPath field and keeps no separate value.
            get { return this.ClassPath; }
            set { this.ClassPath = value; }
        }


        /// <summary>
        /// 被保护方式
        /// </summary>
        public CESEnum_ProtectType PrtType
        {
            get
            {
                // Delegates to Prop, so PrtType and Prop.ProtectType are one value; ToXml writes
                // it as the integer protectType.
                return this.prop.ProtectType;
            }
            set
            {
                this.prop.ProtectType = value;
            }
        }

        /// <summary>
        /// 锁定表达式
        /// </summary>
        public bool IfLockByExp;
        /// <summary>
        /// The public text is the working value, and lockExpText below holds the value seen at the
        /// last RefreshByDB_. The spec, hide and delete-lock expressions use the same pairing.
        /// </summary>
        public string LockExpText = "";

        /// <summary>
        /// The snapshot fields are internal, so only code in this assembly can compare them with
        /// the public values.
        /// </summary>
        internal string lockExpText = "";
        public string LockExpSpec = "";

        internal string lockExpSpec = "";

        /// <summary>
        /// 表达式中是否包含时间
        /// </summary>
        public bool LockExpDependDate = false;

        /// <summary>
        /// LockDts and LockJoinCond are written to XML unchanged; LockExpSpec and LockExpDependDate
        /// are not written.
        /// </summary>
        public string LockDts = "";

        public string LockJoinCond = "";

        /// <summary>
        /// 是否隐藏模版的表达式
        /// </summary>
        public bool IfHidByExp;
        /// <summary>
        /// The hide-expression fields mirror the lock fields. HidExpText, HidDts and HidJoinCond
        /// reach ToXml; the spec, the date flag and the snapshots do not.
        /// </summary>
        public string HidExpText = "";
        internal string hidExpText = "";
        public string HidExpSpec = "";
        internal string hidExpSpec = "";
        public bool HidExpDependDate = false;
        public string HidDts = "";
        public string HidJoinCond = "";

        /// <summary>
        /// 是否通知有效期
        /// </summary>
        public bool HasNoticeExp;

        /// <summary>
        /// 文件格式
        /// </summary>
        public int FileFormat;
        /// <summary>
        /// 索引类型
        /// </summary>
        public int IndexType;
        /// <summary>
        /// 索引描述
        /// </summary>
        public string IndexDesc = "";
        /// <summary>
        /// 索引规范
        /// </summary>
        public string IndexSpec = "";

        /// <summary>
        /// 是否为CAX工况
        /// </summary>
        public bool IsCaxForm = false;

        /// <summary>
        /// 锁定表达式有效时是否锁定删除
        /// </summary>
        public bool IfLockDeleteByExp;
        /// <summary>
        /// The delete-lock fields follow the same pattern. Only LockDeleteExpText, LockDeleteDts
        /// and LockDeleteJoinCond are serialized.
        /// </summary>
        public string LockDeleteExpText = "";
        internal string lockDeleteExpText = "";
        public string LockDeleteExpSpec = "";
        internal string lockDeleteExpSpec = "";
        public string LockDeleteDts = "";
        public string LockDeleteJoinCond = "";

        public bool LockDeleteExpDependDate = false;

        /// <summary>
        /// 同文件夹顺序号
        /// </summary>
        public int OrdNum;

        /// <summary>
        /// Every new template starts with the objRt object type and the opOperator operation type;
        /// all other fields take their initializers.
        /// </summary>
        public cTmp()
        {
            this.ObjType = CESEnum_objType.objRt;
            this.OpType = CESEnum_opType.opOperator;
        }

        /// <summary>
        /// The base refresh runs first, so base fields are current before the snapshots are taken.
        /// Then RtId and the six expression strings are copied into their snapshot fields.
        /// </summary>
        internal override void RefreshByDB_()
        {
            base.RefreshByDB_();

            // RtId_0 records the identifier as it is now, so a later change to RtId makes the two
            // differ.
            this.RtId_0 = this.RtId;

            this.lockExpText = this.LockExpText;
            this.lockExpSpec = this.LockExpSpec;

            this.lockDeleteExpText = this.LockDeleteExpText;
            this.lockDeleteExpSpec = this.LockDeleteExpSpec;

            this.hidExpText = this.HidExpText;
            this.hidExpSpec = this.HidExpSpec;
        }

        /// <summary>
        /// 将CTmp对象串行化为XML
        /// </summary>
        /// <param name="workDir">用到logo时用来将logo复制到工作目录</param>
        /// <returns></returns>
        public string ToXml(string workDir)
        {
            // The element is created by xmlDoc but never appended to it. Only the element's own
            // OuterXml is returned: a single TmpProp element with no XML declaration.
            XmlDocument xmlDoc = new XmlDocument();
            XmlElement node = xmlDoc.CreateElement("TmpProp");
            node.SetAttribute("rtName", this.Name);
            node.SetAttribute("rtNo", this.No);
            // Throughout this method, booleans are written as "1" for true and "0" for false.
            node.SetAttribute("QryOnly", this.QryOnly ? "1" : "0");
            node.SetAttribute("IfLockByExp", this.IfLockByExp ? "1" : "0");
            node.SetAttribute("LockExpText", this.LockExpText);
            node.SetAttribute("fileFormat", this.FileFormat.ToString());
            node.SetAttribute("IfLockDeleteByExp", this.IfLockDeleteByExp ? "1" : "0");
            node.SetAttribute("LockDeleteExpText", this.LockDeleteExpText);

            node.SetAttribute("LockDts", this.LockDts);
            node.SetAttribute("LockJoinCond", this.LockJoinCond);

            node.SetAttribute("LockDeleteDts", this.LockDeleteDts);
            node.SetAttribute("LockDeleteJoinCond", this.LockDeleteJoinCond);


            node.SetAttribute("SelLockedCell", this.Prop.SelLockedCell ? "1" : "0");
            node.SetAttribute("LockFormula", this.Prop.LockFormula ? "1" : "0");
            node.SetAttribute("ProtectOnOpen", this.Prop.ProtectOnOpen ? "1" : "0");
            node.SetAttribute("NoPaste", this.Prop.NoPaste ? "1" : "0");
            node.SetAttribute("PasteVOnly", this.Prop.PasteVOnly ? "1" : "0");
            node.SetAttribute("CheckValid", this.Prop.CheckValid ? "1" : "0");
            node.SetAttribute("CheckDataType", this.Prop.CheckDataType ? "1" : "0");
            node.SetAttribute("saveFile", this.Prop.SaveFile ? "1" : "0");
            node.SetAttribute("ignoreFile", this.Prop.IgnoreFile ? "1" : "0");
            node.SetAttribute("PopWinOnSave", this.Prop.PopWinOnSave ? "1" : "0");
            node.SetAttribute("PromptNext", this.Prop.PromptNext ? "1" : "0");
            node.SetAttribute("PromptNextSilent", this.Prop.PromptNextSilent ? "1" : "0");
            // Enum values such as PromptPrint are cast to int, so their numbers are written rather
            // than their names.
            node.SetAttribute("PromptPrint", (((int)this.Prop.PromptPrint)).ToString());
            node.SetAttribute("WebFillable", this.Prop.WebFillable ? "1" : "0");

            node.SetAttribute("canDownLoad", this.Prop.CanDownload ? "1" : "0");

            // These three values go through ToString directly, without the int cast used for the
            // enum attributes around them.
            node.SetAttribute("RepType", this.Prop.RepType.ToString());
            node.SetAttribute("RepCycle", this.Prop.RepCycle.ToString());
            node.SetAttribute("cycleType", this.Prop.CycleType.ToString());

            node.SetAttribute("makeWeb", this.Prop.MakeWeb ? "1" : "0");
            node.SetAttribute("protectType", (((int)this.Prop.ProtectType)).ToString());
            node.SetAttribute("protectPwd", this.Prop.ProtectPwd);
            node.SetAttribute("noSaveNoPrint", this.Prop.NoSaveNoPrint ? "1" : "0");
            node.SetAttribute("qrySaveLocal", this.Prop.QrySaveLocal ? "1" : "0");
            node.SetAttribute("qryClosePromptSave", this.Prop.QryClosePromptSave ? "1" : "0");
            node.SetAttribute("localUnprotect", this.Prop.LocalUnprotect ? "1" : "0");
            node.SetAttribute("setFormat", this.Prop.SetFormat ? "1" : "0");
            node.SetAttribute("makeThumbnail", this.Prop.MakeThumbnail ? "1" : "0");
            node.SetAttribute("PopMsgBoxOnClose", this.Prop.PopMsgBoxOnClose ? "1" : "0");
            node.SetAttribute("DisableExlEventWhenGetFinger", this.Prop.DisableExlEventWhenGetFinger ? "1" : "0");
            node.SetAttribute("DisableExlEventWhenStdListFill", this.Prop.DisableExlEventWhenStdListFill ? "1" : "0");
            
            // ClassFullName comes from the base class, not from Prop.
            node.SetAttribute("ClassFullName", this.ClassFullName);
            node.SetAttribute("CalculationFormula", this.Prop.CalculationFormula ? "1" : "0");
            node.SetAttribute("CalculationFormulaUpd", this.Prop.CalculationFormulaUpd ? "1" : "0");

            node.SetAttribute("ExportFileType", (((int)this.Prop.ExportFileType)).ToString());
            node.SetAttribute("TimingSave", this.Prop.TimingSave ? "1" : "0");
            node.SetAttribute("TimingSaveInterval", this.Prop.TimingSaveInterval.ToString());
            node.SetAttribute("TimingSaveIntervalUnit", (((int)this.Prop.TimingSaveIntervalUnit)).ToString());

            node.SetAttribute("SaveFileInNFS", this.Prop.SaveFileInNFS ? "1" : "0");
            node.SetAttribute("InheritNFS", this.Prop.InheritNFS ? "1" : "0");
            node.SetAttribute("UseWfPrintRead", this.Prop.UseWfPrintRead ? "1" : "0");

            node.SetAttribute("PrintTimes", this.Prop.PrintTimes.ToString());
            node.SetAttribute("ProtectOnExport", this.Prop.ProtectOnExport ? "1" : "0");
            node.SetAttribute("ProtectOnExportChg", this.Prop.ProtectOnExportChg ? "1" : "0");

            node.SetAttribute("IsCaxForm", this.IsCaxForm ? "1" : "0");
            node.SetAttribute("BindDocType", this.CaxProp.BindDocType);
            node.SetAttribute("DocMatch", this.CaxProp.DocMatch.ToString());

            node.SetAttribute("IfHidByExp", this.IfHidByExp ? "1" : "0");
            node.SetAttribute("HidExpText", this.HidExpText);

            node.SetAttribute("HidDts", this.HidDts);
            node.SetAttribute("HidJoinCond", this.HidJoinCond);


            node.SetAttribute("AllowSysCol", this.Prop.AllowSysCol ? "1" : "0");
            node.SetAttribute("MergeLink", this.Prop.MergeLink ? "1" : "0");
            node.SetAttribute("RuleCycle", this.Prop.RuleCycle ? "1" : "0");
            node.SetAttribute("ForbiddenCopyNew", this.Prop.ForbiddenCopyNew ? "1" : "0");
            node.SetAttribute("ExportSysCol", this.Prop.ExportSysCol ? "1" : "0");
            node.SetAttribute("EnableShareDoc", this.Prop.EnableShareDoc ? "1" : "0");

            node.SetAttribute("LockSyncData", this.Prop.LockSyncData ? "1" : "0");

            node.SetAttribute("ThumbShowInGrid", this.Prop.ThumbShowInGrid ? "1" : "0");
            node.SetAttribute("MouseEnterShowPic", this.Prop.MouseEnterShowPic ? "1" : "0");
            node.SetAttribute("RelDocSelfDel", this.Prop.RelDocSelfDel ? "1" : "0");
            node.SetAttribute("RelDocAdminDel", this.Prop.RelDocAdminDel ? "1" : "0");
            node.SetAttribute("PasteKeepFormula", this.Prop.PasteKeepFormula ? "1" : "0");
            node.SetAttribute("ShowRelDocMark", this.Prop.ShowRelDocMark ? "1" : "0");
            node.SetAttribute("ForbiddenSearch", this.Prop.ForbiddenSearch ? "1" : "0");
            node.SetAttribute("UsePicObj", this.Prop.UsePicObj ? "1" : "0");
            node.SetAttribute("RestoreAutoFilter", this.Prop.RestoreAutoFilter ? "1" : "0");
            node.SetAttribute("noSaveNoExport", this.Prop.NoSaveNoExport ? "1" : "0");
            node.SetAttribute("WebFormCenter", this.Prop.WebFormCenter ? "1" : "0");
            node.SetAttribute("CustomOrd", this.Prop.CustomOrd ? "1" : "0");
            node.SetAttribute("WorkSectionPromptUseType", ((int)this.Prop.WorkSectionPromptUseType).ToString());
            node.SetAttribute("WorkSectionPromptStyle", this.Prop.WorkSectionPromptStyle);

            //LogoPath
            if (!string.IsNullOrEmpty(this.LogoPath) && File.Exists(this.LogoPath))
            {
                //将Logo文件copy到工作目录下
                string dir = workDir;
                // The logo folder is workDir plus a separator and extmp; for example, workDir C:\w
                // gives C:\w\extmp on Windows.
                dir += System.IO.Path.DirectorySeparatorChar + "extmp";
                // The folder is created only when it is missing, so repeated exports reuse it.
                if (!Directory.Exists(dir))
                {
                    Directory.CreateDirectory(dir);
                }
                // The overwrite flag is true, so exporting the same RtId again replaces the
                // earlier logo. For example, RtId R1 gives C:\w\extmp\R1.png.
                File.Copy(this.LogoPath, dir + System.IO.Path.DirectorySeparatorChar + this.RtId + ".png", true);

                // The stored path is relative to workDir and starts with the separator, for
                // example \extmp\R1.png. The attribute is absent when LogoPath is empty or the
                // file does not exist.
                node.SetAttribute("LogoExportPath", System.IO.Path.DirectorySeparatorChar + "extmp" + System.IO.Path.DirectorySeparatorChar + this.RtId + ".png");
            }




            // The use type is always written, but the WaterMarking child is added only when
            // ESWaterMarking is not null.
            node.SetAttribute("WaterMarkingUseType", ((int)this.Prop.WaterMarkingUseType).ToString());
            if (this.Prop.ESWaterMarking != null)
            {
                XmlElement wmNode = xmlDoc.CreateElement("WaterMarking");
                node.AppendChild(wmNode);
                // Assigning to InnerText escapes the XML string returned by ToXml(false). The
                // child therefore holds it as text, and a reader must parse that text again rather
                // than walk child elements.
                wmNode.InnerText = this.Prop.ESWaterMarking.ToXml(false);
            }

            return node.OuterXml;
        }
    }
}
