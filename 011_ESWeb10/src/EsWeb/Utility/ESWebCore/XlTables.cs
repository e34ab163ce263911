/*
 * Keeps an ordered list of XlTable objects beside a case-insensitive name index and answers
 * lookups across all tables. Add and Clear change both collections together, but tables appended
 * through the Tables list skip the index that Exists reads. Field searches walk tables in
 * insertion order and return the first hit.
 */
namespace EsWeb.Utility.ESWebCore
{
    using EsWeb.Utility;
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Linq;

    public class XlTables : IEnumerable
    {
        private List<XlTable> m_oSet = new List<XlTable>();
        /// <summary>
        /// Maps LocalName to the table's 1-based position, which is Count after the append; names
        /// that differ only in letter case share one key.
        /// </summary>
        private Dictionary<string, int> m_hTabIndex = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

        public void Add(XlTable itm)
        {
            this.m_oSet.Add(itm);
            // A name already indexed, in any letter case, makes Dictionary.Add throw after the
            // list has grown.
            this.m_hTabIndex.Add(itm.LocalName, this.m_oSet.Count);
        }

        public void Clear()
        {
            this.m_oSet.Clear();
            this.m_hTabIndex.Clear();
        }

        public bool Exists(string index) => 
            this.m_hTabIndex.ContainsKey(index);

        /// <summary>
        /// Only tables on the requested sheet are asked; the earliest such table that returns a
        /// field wins.
        /// </summary>
        public XlField FindFldByPos(int sheet, int r, int c)
        {
            foreach (XlTable table in this.m_oSet)
            {
                if (table.SheetId == sheet)
                {
                    XlField field = table.FindFldByPos(r, c);
                    if (field != null)
                    {
                        return field;
                    }
                }
            }
            return null;
        }

        IEnumerator IEnumerable.GetEnumerator() => 
            this.m_oSet.GetEnumerator();

        /// <summary>
        /// Field ids map to names with an "F" prefix, e.g. rtfId 12 searches every table for "F12".
        /// </summary>
        public XlField GetFld(int rtfId)
        {
            XlTable localTable = null;
            XlField field2 = null;
            for (int i = 0; i < this.m_oSet.Count<XlTable>(); i++)
            {
                localTable = this.m_oSet[i];
                field2 = localTable.Fld("F" + rtfId);
                if (field2 != null)
                {
                    return field2;
                }
            }
            return null;
        }

        public XlField GetFld(string localName)
        {
            // A string that Pubfunc.IsNumeric accepts goes to the id overload, so "12" looks for
            // "F12".
            if (Pubfunc.IsNumeric(localName))
            {
                return this.GetFld(Convert.ToInt32(localName));
            }
            for (int i = 0; i < this.m_oSet.Count<XlTable>(); i++)
            {
                XlTable localTable = this.m_oSet[i];
                XlField field = localTable.Fld(localName);
                if (field != null)
                {
                    return field;
                }
            }
            return null;
        }

        /// <summary>
        /// Unlike Exists, this compares names with ordinal, case-sensitive equality.
        /// </summary>
        public XlTable GetByName(string localName) => 
            this.m_oSet.FirstOrDefault<XlTable>(t => t.LocalName == localName);

        public XlTable Item(int index) => 
            this.m_oSet[index];

        public XlTable ItemById(int tabId)
        {
            foreach (XlTable table in this.m_oSet)
            {
                if (table.TabId == tabId)
                {
                    return table;
                }
            }
            return null;
        }

        public XlTable ItemById(string localTName)
        {
            // Drops the first character and converts the rest, e.g. "T7" asks for TabId 7; an
            // empty string makes Substring throw.
            string str = localTName.Substring(1);
            return this.ItemById(ConvertHelper.ToInt32(str));
        }

        /// <summary>
        /// Flag "r" scans byCol tables against row ranges, flag "c" scans byRow tables against
        /// column ranges, and any other flag returns "". Example: flag "r", ROrC 5, a merged field
        /// with r1 3 and r2 6 is appended, comma-separated.
        /// </summary>
        public string GetIsMergeFldsOnRC(string flag, int ROrC)
        {
            string lstIn = "";
            bool flag2 = false;
            foreach (XlTable table in this.m_oSet)
            {
                if (((table.Style == CESEnum_TabStyle.byCol) && (flag == "r")) || ((table.Style == CESEnum_TabStyle.byRow) && (flag == "c")))
                {
                    for (int i = 0; i < table.FieldNum; i++)
                    {
                        XlField field = table.Fld(i);
                        if (!field.IsMerge)
                        {
                            continue;
                        }
                        if (flag == "r")
                        {
                            flag2 = (field.Rng.r1 <= ROrC) && (field.Rng.r2 >= ROrC);
                        }
                        else
                        {
                            flag2 = (field.Rng.c1 <= ROrC) && (field.Rng.c2 >= ROrC);
                        }
                        if (flag2)
                        {
                            Pubfunc.f_appItemToList(field.LocalName, ref lstIn, ",", false);
                        }
                    }
                }
            }
            return lstIn;
        }

        public int Count =>
            this.m_oSet.Count<XlTable>();

        /// <summary>
        /// Returns the live list rather than a copy, so additions here bypass the name index.
        /// </summary>
        public List<XlTable> Tables =>
            this.m_oSet;

        public bool HasNoClearFlds { get; set; }
    }
}
