/*
 * Holds an automatic numbering rule as an ordered list of parts (fixed text, a date, system
 * variables, one running number, thisCaseVar parts) and turns it into id strings. Parts go in
 * through AddPart, which asks CanAddPart to allow at most one Num part and one dateVar part with
 * only fixed text after the Num, and keeps numLen and sysVarNum in step. RemovePart and ClearParts
 * undo those counters, and CheckValid re-checks the same rules over the whole list. GetIdVal,
 * GetIdPrefix and GetIdYmd read the parts together with a CESType_SysVar host for date and
 * organization values, and ToExportDesc writes the rule out as XML.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace ESBasic.ObjectManagement.ESCBO
{
    /// <summary>
    /// Besides the part list, it carries the rule's settings (pattern text, reuse mode, sample,
    /// class) and the Id_0 and Name_0 copies that RefreshByDB_ takes from Id and Name.
    /// </summary>
    public class ESStdAutoId : BOItem
    {
        /// <summary>
        /// Digit count of the running number. AddPart takes it from the Num part, and it goes back
        /// to 0 when that part is removed or the list is cleared.
        /// </summary>
        private int numLen;
        /// <summary>
        /// Counts dateVar and sysVar parts together. AddPart raises it, RemovePart lowers it and
        /// ClearParts zeroes it.
        /// </summary>
        private int sysVarNum;
        private int id;
        private int originalId;
        private string name;
        private string originalName;
        private int classId;
        private string classFullName;
        private string pattern;
        private CESEnum_IdReuse reuse;
        private bool genAtSave;
        private string sample;
        private bool otherCanUpd;

        public int Id
        {
            get { return this.id; }
            internal set { this.id = value; }
        }


        /// <summary>
        /// Set from Id by RefreshByDB_, so it keeps the id as of the last refresh while Id may
        /// change afterwards.
        /// </summary>
        public int Id_0
        {
            get { return this.originalId; }
            internal set { this.originalId = value; }
        }

        public string Name 
        {
            get { return this.name; }
            set { this.name= value; }
        } 

        /// <summary>
        /// Set from Name by RefreshByDB_, in the same way as Id_0.
        /// </summary>
        public string Name_0
        {
            get { return this.originalName; }
            internal set { this.originalName = value; }
        } 

        public int ClassId
        {
            get { return this.classId; }
            set { this.classId = value; }
        }

        public string ClassFullName
        {
            get { return this.classFullName; }
            set { this.classFullName = value; }
        }

        public string Pattern
        {
            get { return this.pattern; }
            set { this.pattern = value; }
        }

        public CESEnum_IdReuse Reuse
        {
            get { return this.reuse; }
            set { this.reuse = value; }
        }


        public bool GenAtSave
        {
            get { return this.genAtSave; }
            set { this.genAtSave = value; }
        }

        public string Sample
        {
            get { return this.sample; }
            set { this.sample = value; }
        }


        public bool OtherCanUpd
        {
            get { return this.otherCanUpd; }
            set { this.otherCanUpd = value; }
        }

        /// <summary>The names the designer's lists read, as StdBase has them.</summary>
        public CESEnum_StdType StdType { get { return CESEnum_StdType.stdAutoId; } }
        public bool IsBuildIn { get; set; }
        public int DesignerId { get { return CreUid; } }
        public string DesignerName { get { return CreUName; } }
        public string Remark { get; set; }


        /// <summary>
        /// Counts parts of every type, so a rule with only fixed text still gives a nonzero value.
        /// GetIdVal throws only when this is 0.
        /// </summary>
        public int PartNum
        {
            get { return parts.Count; }
        }


        public int NumLen
        {
            get { return numLen; }
        }

        /// <summary>
        /// The list itself is returned, so parts added through it skip CanAddPart and leave numLen
        /// and sysVarNum unchanged. CheckValid is what catches such changes.
        /// </summary>
        public List<CESType_IdPart> Parts
        {
            get { return parts; }
        }


        internal List<CESType_IdRec> idRecs = new List<CESType_IdRec>();

        public List<CESType_IdRec> IdRecs
        {
            get { return idRecs; }
            internal set { idRecs = value; }
        }


        private List<CESType_IdPart> parts = new List<CESType_IdPart>();
        internal List<CESType_IdUsed> UsedIds = new List<CESType_IdUsed>(); 

        /// <summary>
        /// Scans the list on each read. CanAddPart uses it to allow only one Num part and to refuse
        /// non-text parts after it.
        /// </summary>
        private int NumPartCount
        {
            get
            {
                int num = 0;
                for (int i = 0; i < parts.Count; i++)
                {
                    if (parts[i].PartType == CESEnum_IdPartType.Num)
                    {
                        num++;
                    }
                }
                return num;
            }
        }

        /// <summary>
        /// Scans the list for dateVar parts. CanAddPart lets a new one in only while this is 0.
        /// </summary>
        private int DatePartCount
        {
            get
            {
                int num = 0;
                for (int i = 0; i < parts.Count; i++)
                {
                    if (parts[i].PartType == CESEnum_IdPartType.dateVar)
                    {
                        num++;
                    }
                }
                return num;
            }
        }

        public int SysVarNum
        {
            get { return sysVarNum; }
        }



        #region 持久化

        /// <summary>
        /// Marks the item as stored and copies the current Id and Name into Id_0 and Name_0.
        /// </summary>
        internal override void RefreshByDB_()
        {
            this.ExistsInDB = true;
            Id_0 = Id;
            Name_0 = Name;
        }

        #endregion

        #region 构建模板

        /// <summary>
        /// Empties the rule and zeroes both counters, so AddPart starts again with no number or
        /// variable parts.
        /// </summary>
        public void ClearParts()
        {
            parts.Clear();
            this.numLen = 0;
            this.sysVarNum = 0;
        }


        /// <summary>
        /// 向模板Pattern中添加一个构建部分。
        /// </summary>
        public bool AddPart(CESType_IdPart part)
        {
            // A refused part leaves the list and the counters untouched. CanAddPart has already
            // set the error code, and false tells the caller the part was not added.
            if (!CanAddPart(part))
            {
                return false;
            }
            parts.Add(part);

            // Only Num, dateVar and sysVar parts change the counters. Example: adding FixText
            // "PO", a yyyymm date and a 4-digit Num leaves numLen 4 and sysVarNum 1.
            switch (part.PartType)
            {
                case CESEnum_IdPartType.Num: numLen = part.NumLen; break;
                case CESEnum_IdPartType.dateVar: sysVarNum++; break;
                case CESEnum_IdPartType.sysVar: sysVarNum++; break;
            }
            return true;
        }


        /// <summary>
        /// Out-of-range indexes are clamped instead of throwing. With 3 parts, RemovePart(7)
        /// removes index 2 and RemovePart(-1) removes index 0. An empty list is left alone.
        /// </summary>
        public void RemovePart(int i)
        {
            if (parts.Count == 0)
            {
                return;
            }
            if (i > parts.Count - 1)
            {
                i = parts.Count - 1;
            }
            if (i < 0)
            {
                i = 0;
            }
            // The counters are adjusted from the part before it is removed. Removing the Num part
            // sets numLen to 0.
            switch (parts[i].PartType)
            {
                case CESEnum_IdPartType.Num: numLen = 0; break;
                case CESEnum_IdPartType.dateVar: sysVarNum--; break;
                case CESEnum_IdPartType.sysVar: sysVarNum--; break;
            }
            parts.RemoveAt(i);
        }

        /// <summary>
        /// Uses the same clamping as RemovePart and returns null only for an empty list.
        /// </summary>
        public CESType_IdPart GetPart(int i)
        {
            if (parts.Count == 0)
            {
                return null;
            }
            if (i > parts.Count - 1)
            {
                i = parts.Count - 1;
            }
            if (i < 0)
            {
                i = 0;
            }
            return parts[i];
        }

        /// <summary>
        /// Checks the whole list, which may have been changed through Parts without AddPart. The
        /// list must be non-empty, hold exactly one Num part and at most one dateVar part, and have
        /// only FixText after the Num. The first broken rule sets its code and returns false.
        /// Example: FixText, Num, dateVar fails at the dateVar with 1528.
        /// </summary>
        public bool CheckValid()
        {
            if (parts.Count == 0) { SetErr(1524); return false; }

            int ymdNum = 0;
            int numNum = 0;
            int numPos = -1;
            CESType_IdPart part = null;
            for (int i = 0; i < parts.Count; i++)
            {
                part = parts[i];
                switch (part.PartType)
                {

                    case CESEnum_IdPartType.Num:
                        numNum++;
                        // Parts before the Num have i below numPos and the Num itself has i equal
                        // to it, so only later parts can trip the position check below. While
                        // numPos is still -1, that check never fires.
                        if (i > numPos) { numPos = i; }
                        break;

                    case CESEnum_IdPartType.dateVar:
                        ymdNum++;
                        break;
                }


                if (part.PartType != CESEnum_IdPartType.FixText)
                {
                    if (i > numPos && numPos >= 0) { SetErr(1528); return false; }
                }


                //sysvar可以任意数量
                if (ymdNum > 1) { SetErr(1525); return false; }
                // sysVar parts are not counted, so any number of them may come before the Num.
                if (numNum > 1) { SetErr(1526); return false; }
            }

            // numPos stays -1 only when no Num part was found.
            if (numPos == -1) { SetErr(1527); return false; }

            return true;
        }


        /// <summary>
        /// Checks the new part against the parts already present, because it will be appended at
        /// the end. Once a Num exists, every non-FixText part is refused. A second Num is caught
        /// first by the count check with 1526.
        /// </summary>
        private bool CanAddPart(CESType_IdPart part)
        {
            switch (part.PartType)
            {
                case CESEnum_IdPartType.Num:
                    if (NumPartCount >= 1) { this.SetErr (1526);return false; }
                    break;

                case CESEnum_IdPartType.dateVar:
                    if (DatePartCount >= 1) { this.SetErr(1525); return false; }
                    break;
            }

            //检查位置
            if (part.PartType != CESEnum_IdPartType.FixText)
            {
                // Example: after FixText and Num, adding a sysVar fails here with 1528, while
                // another FixText passes.
                if (NumPartCount >= 1) { this.SetErr(1528); return false; }
            }


            return true;
        }

        #endregion

        #region Build id

        /// <summary>
        /// Pads dt with leading zeros to numLen digits by adding it to 10^numLen and dropping the
        /// leading 1. Example: numLen 4 and dt 7 give 10007, then "0007". dt must stay below
        /// 10^numLen, because numLen 2 and dt 100 give 200 and then "00". Up to 14 digits the
        /// double sum has at most 15 digits. Longer lengths use a fixed 10^20 in decimal, so they
        /// always yield 20 digits.
        /// </summary>
        internal string IntToStr(int dt = 1)
        {
            string str = "";
            if (numLen <= 14)
            {
                str = (Math.Pow(10, numLen) + dt).ToString().Substring(1);
            }
            else
            {
                str = ((decimal)Math.Pow(10, 20) + dt).ToString().Substring(1);
            }
            return str;
        }

        internal int MaxNum
        {
            // Largest value that fits numLen digits: numLen 4 gives 9999 and numLen 0 gives 0. The
            // result stays within int only up to numLen 9.
            get { return (int)Math.Pow(10, numLen) - 1; }
        }

        /// <summary>
        /// Builds the complete id by walking every part in order and appending its text, with dt as
        /// the running number to print. Example: FixText "PO" followed by a Num part with NumLen 3
        /// and dt 12 gives "PO012".
        /// </summary>
        internal string GetIdVal(CESType_SysVar host, int dt = 1)
        {
            string str = "";

            if (this.PartNum == 0)
            {
                // With an empty rule this throws instead of returning an empty string, unlike GetIdPrefix
                // and GetIdYmd.
                throw new ESUserInputException(1524);
            }


            for (int i = 0; i < parts.Count; i++)
            {
                CESType_IdPart part = parts[i];
                switch (part.PartType)
                {
                    case CESEnum_IdPartType.FixText:
                        str += part.FixText;
                        break;

                    case CESEnum_IdPartType.dateVar:
                        // Styles not listed add nothing. Every format reads the host's
                        // CurrentDate, so the id follows the date the host supplies.
                        switch (part.YmdStyle)
                        {
                            case CESEnum_YmdStyle.yy:
                                str += host.CurrentDate.ToString("yy");
                                break;
                            case CESEnum_YmdStyle.yyyy:
                                str += host.CurrentDate.ToString("yyyy");
                                break;
                            case CESEnum_YmdStyle.yymm:
                                str += host.CurrentDate.ToString("yyMM");
                                break;
                            case CESEnum_YmdStyle.yyyymm:
                                str += host.CurrentDate.ToString("yyyyMM");
                                break;
                            case CESEnum_YmdStyle.yymmdd:
                                str += host.CurrentDate.ToString("yyMMdd");
                                break;
                            case CESEnum_YmdStyle.yyyymmdd:
                                str += host.CurrentDate.ToString("yyyyMMdd");
                                break;
                            case CESEnum_YmdStyle.mmdd:
                                str += host.CurrentDate.ToString("MMdd");
                                break;
                        }
                        break;

                    case CESEnum_IdPartType.sysVar:
                        // Each system variable is copied from the matching host property. A null
                        // property adds nothing to the string.
                        switch (part.SysVar)
                        {
                            case CESEnum_IdSysVar.DeptDispName:
                                str += host.DeptDispName;
                                break;
                            case CESEnum_IdSysVar.DeptFullName:
                                str += host.DeptFullName;
                                break;
                            case CESEnum_IdSysVar.deptName:
                                str += host.DeptName;
                                break;
                            case CESEnum_IdSysVar.DeptNo:
                                str += host.DeptNo;
                                break;
                            case CESEnum_IdSysVar.OrgDispName:
                                str += host.OrgDispName;
                                break;
                            case CESEnum_IdSysVar.OrgFullName:
                                str += host.OrgFullName;
                                break;
                            case CESEnum_IdSysVar.OrgName:
                                str += host.OrgName;
                                break;
                            case CESEnum_IdSysVar.OrgNo:
                                str += host.OrgNo;
                                break;
                            case CESEnum_IdSysVar.userLogin:
                                str += host.UserLogin;
                                break;
                            case CESEnum_IdSysVar.userName:
                                str += host.UserName;
                                break;
                        }
                        break;

                    case CESEnum_IdPartType.Num:
                        // Uses the part's own length rather than numLen. The double is used
                        // without the decimal branch of IntToStr, so very long lengths are not handled
                        // the same way.
                        str += (Math.Pow(10, part.NumLen) + dt).ToString().Substring(1);
                        break;

                    case CESEnum_IdPartType.thisCaseVar:
                        str += "?"; //无法置入
                        break;
                }
            }
            return str;
        }

        /// <summary>
        /// 只是前面部分
        /// </summary>
        /// <param name="host"></param>
        /// <param name="skipYmd"></param>
        /// <returns></returns>
        internal string GetIdPrefix(CESType_SysVar host, bool skipYmd = false)
        {
            // Returns the id text before the running number. Parts are appended until the Num part
            // is met, which adds nothing and ends the loop. With skipYmd true the date parts are
            // left out, so the result does not depend on CurrentDate. An empty rule gives an empty
            // string.
            string str = "";

            CESType_IdPart part = null;
            bool hasNum = false;
            for (int i = 0; i < parts.Count; i++)
            {
                part = parts[i];
                switch (part.PartType)
                {
                    case CESEnum_IdPartType.FixText:
                        str += part.FixText;
                        break;

                    case CESEnum_IdPartType.dateVar:
                        if (!skipYmd)
                        {
                            switch (part.YmdStyle)
                            {
                                case CESEnum_YmdStyle.yy:
                                    str += host.CurrentDate.ToString("yy");
                                    break;
                                case CESEnum_YmdStyle.yyyy:
                                    str += host.CurrentDate.ToString("yyyy");
                                    break;
                                case CESEnum_YmdStyle.yymm:
                                    str += host.CurrentDate.ToString("yyMM");
                                    break;
                                case CESEnum_YmdStyle.yyyymm:
                                    str += host.CurrentDate.ToString("yyyyMM");
                                    break;
                                case CESEnum_YmdStyle.yymmdd:
                                    str += host.CurrentDate.ToString("yyMMdd");
                                    break;
                                case CESEnum_YmdStyle.yyyymmdd:
                                    str += host.CurrentDate.ToString("yyyyMMdd");
                                    break;
                                case CESEnum_YmdStyle.mmdd:
                                    str += host.CurrentDate.ToString("MMdd");
                                    break;
                            }
                        }
                        break;

                    case CESEnum_IdPartType.sysVar:
                        switch (part.SysVar)
                        {
                            case CESEnum_IdSysVar.DeptDispName:
                                str += host.DeptDispName;
                                break;
                            case CESEnum_IdSysVar.DeptFullName:
                                str += host.DeptFullName;
                                break;
                            case CESEnum_IdSysVar.deptName:
                                str += host.DeptName;
                                break;
                            case CESEnum_IdSysVar.DeptNo:
                                str += host.DeptNo;
                                break;
                            case CESEnum_IdSysVar.OrgDispName:
                                str += host.OrgDispName;
                                break;
                            case CESEnum_IdSysVar.OrgFullName:
                                str += host.OrgFullName;
                                break;
                            case CESEnum_IdSysVar.OrgName:
                                str += host.OrgName;
                                break;
                            case CESEnum_IdSysVar.OrgNo:
                                str += host.OrgNo;
                                break;
                            case CESEnum_IdSysVar.userLogin:
                                str += host.UserLogin;
                                break;
                            case CESEnum_IdSysVar.userName:
                                str += host.UserName;
                                break;
                        }
                        break;

                    case CESEnum_IdPartType.Num:
                        hasNum = true;
                        break;

                    case CESEnum_IdPartType.thisCaseVar:
                        // A case-specific part uses its FixText when one is set. When it is empty,
                        // "?" is written, as in GetIdVal.
                        if (string.IsNullOrEmpty(part.FixText))
                        {
                            str += "?";
                        }
                        else
                        {
                            str += part.FixText;
                        }
                        break;
                }

                // Checked after the switch, so the Num part is handled first and no part after it
                // is read.
                if (hasNum)
                {
                    break;
                }
            }
            return str;
        }

        /// <summary>
        /// Joins the FixText of every part after the first Num part and ignores the parts before
        /// it. With no Num part it returns an empty string. Since only FixText may follow the Num,
        /// this is the text after the running number. Example: FixText "A", Num, FixText "-X" gives
        /// "-X".
        /// </summary>
        internal string GetIdYmd()
        {
            string str = "";

            CESType_IdPart part = null;
            bool isStarted = false;
            for (int i = 0; i < parts.Count; i++)
            {
                part = parts[i];
                if (isStarted)
                {
                    str += part.FixText;
                    continue;
                }

                if (part.PartType == CESEnum_IdPartType.Num)
                {
                    isStarted = true;
                }
            }
            return str;
        }






        #endregion

        /// <summary>
        /// Writes the rule as one std element with its settings as attributes and a StdVals child
        /// holding one StdVal per part, in list order. StdType is always written as 2. The
        /// XmlDocument only creates the nodes: the element is never added to it, and its OuterXml
        /// string is returned.
        /// </summary>
        internal string ToExportDesc()
        {
            XmlDocument doc = new XmlDocument();
            XmlElement x_module = doc.CreateElement("std");
            x_module.SetAttribute("StdType", 2.ToString());
            x_module.SetAttribute("Name", this.Name);
            // The flag is written as "1" or "0", and Reuse is written as its integer value.
            x_module.SetAttribute("otherCanDesign", this.OtherCanUpd ? "1" : "0");
            x_module.SetAttribute("Pattern", this.Pattern);
            x_module.SetAttribute("Reuse", ((int)this.Reuse).ToString());
            x_module.SetAttribute("Sample", this.Sample);
            x_module.SetAttribute("classFullName", this.ClassFullName);

            XmlElement x_fields = doc.CreateElement("StdVals");
            x_module.AppendChild(x_fields);

            XmlElement x_tmp = null;
            foreach (CESType_IdPart part in this.Parts)
            {
                x_tmp = doc.CreateElement("StdVal");
                x_fields.AppendChild(x_tmp);

                x_tmp.SetAttribute("partType", ((int)part.PartType).ToString());
                x_tmp.SetAttribute("partId", part.PartId.ToString());

                // Val holds the fixed text, or the enum value or length as an integer, depending
                // on the part type. thisCaseVar parts get no Val attribute.
                switch (part.PartType)
                {
                    case CESEnum_IdPartType.FixText: x_tmp.SetAttribute("Val", part.FixText); break;
                    case CESEnum_IdPartType.sysVar: x_tmp.SetAttribute("Val", ((int)part.SysVar).ToString()); break;
                    case CESEnum_IdPartType.dateVar: x_tmp.SetAttribute("Val", ((int)part.YmdStyle).ToString()); break;
                    case CESEnum_IdPartType.Num: x_tmp.SetAttribute("Val", part.NumLen.ToString()); break;
                }

            }

            return x_module.OuterXml;
        }
    }

    /// <summary>
    /// ESStdAutoId的集合。
    /// </summary>
    public class ESStdAutoIds : BOList<ESStdAutoId>
    {
    }



}
