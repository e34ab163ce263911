/*
 * Holds the field values of a workbook that are exchanged with the web page, and edits them in
 * place. Each FldVal is keyed by a field id plus two indices. JsBookData keeps all of them in one
 * flat list, finds entries by a linear search on that key, and marks changed entries with _upd.
 * The row/column lookups turn sheet coordinates into those indices using the owning table's Style
 * and range. ExpandRowCol inserts or removes rows or columns in a table and in overlapping tables
 * by shifting indices and by adding or dropping entries in the same list.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization.Json;

namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// One cell value of a field: id is matched against XlField.fldId, and ind and ind2 are
    /// zero-based offsets within the field's range, derived as in GetFldByRC.
    /// </summary>
    public class FldVal
    {
        public string v { get; set; }
        public string src { get; set; }
        public string txt { get; set; }
        public int id { get; set; }
        public int ind { get; set; }
        public int ind2 { get; set; }
        /// <summary>
        /// lock, clrDD, formula, sn and mia are written only by SetFld; clrDD and formula are flags
        /// stored as the string "1".
        /// </summary>
        public LockOp @lock;
        public string clrDD;
        public string formula;
        public string sn;
        public string mia;
        /// <summary>
        /// Set true by every SetFld call; entries created by _ExpandRowCol start as false.
        /// </summary>
        public bool _upd;
        public override string ToString()
        {
            // Example: id 3, ind 1, ind2 0 and v "abc" give "F3,ind:1,0,val:abc".
            string s = "F{0},ind:{1},{2},val:{3}";
            return string.Format(s, id, ind, ind2, v);
        }
    }
    public class JsBookData
    {
        /// <summary>
        /// All field values live in this one list; lookups scan it linearly, and _ExpandRowCol adds
        /// and removes entries in it directly.
        /// </summary>
        public List<FldVal> vals = new List<FldVal>();
        public object ops;
        public object openIds;

        public List<EsWeb.Models.CellValue> prtVals = new List<EsWeb.Models.CellValue>();
        /// <summary>
        /// A null argument is ignored and the current list is kept; otherwise the passed list
        /// object itself becomes prtVals, so later changes the caller makes to it show up here.
        /// </summary>
        public void SetPrtVals(List<EsWeb.Models.CellValue> vals)
        {
            if (vals == null) return;
            prtVals = vals;
        }

        /// <summary>
        /// Same rule as SetPrtVals: null keeps the current list, and any other list replaces it by
        /// reference.
        /// </summary>
        public void SetVals(List<FldVal> vals)
        {
            if (vals == null) return;
            this.vals = vals;
        }

        /// <summary>
        /// Returns the first entry whose id, ind and ind2 all match, or null if none does; with
        /// duplicate keys the earliest entry in list order wins.
        /// </summary>
        public FldVal GetFld(XlField fld, int ind = 0, int ind2 = 0)
        {
            var list = vals.Where(f => f.id == fld.fldId && f.ind == ind && f.ind2 == ind2);
            return list.FirstOrDefault();
        }
        /// <summary>
        /// Converts sheet coordinates into indices. For a byRow table, ind is 0 and ind2 is c minus
        /// Rng.c1; for any other style, ind is r minus Rng.r1 and ind2 is 0. Example: a non-byRow
        /// field with Rng.r1 = 5 and r = 7 looks up ind 2, ind2 0.
        /// </summary>
        public FldVal GetFldByRC(XlField fld, int r = 0, int c = 0)
        {
            int ind = (fld.Parent.Style == CESEnum_TabStyle.byRow) ?
                0 : ((fld.Parent.Style == CESEnum_TabStyle.byRow) ? (c - fld.Rng.c1) : (r - fld.Rng.r1));
            int ind2 = fld.Parent.Style != CESEnum_TabStyle.byRow ? 0 : c - fld.Rng.c1;
            return GetFld(fld, ind, ind2);
        }
        public string GetFldVal(XlField fld, int ind = 0, int ind2 = 0)
        {
            var it = GetFld(fld, ind, ind2);
            if (it == null) return null;
            return it.v;
        }
        /// <summary>
        /// Uses the same index translation as GetFldByRC, but returns the entry's v, or null when
        /// no entry matches.
        /// </summary>
        public string GetFldValByRC(XlField fld, int r = 0, int c = 0)
        {
            int ind = (fld.Parent.Style == CESEnum_TabStyle.byRow) ?
                0 : ((fld.Parent.Style == CESEnum_TabStyle.byRow) ? (c - fld.Rng.c1) : (r - fld.Rng.r1));
            int ind2 = fld.Parent.Style != CESEnum_TabStyle.byRow ? 0 : c - fld.Rng.c1;
            return GetFldVal(fld, ind, ind2);
        }
        /// <summary>
        /// Applies only the changes that were asked for: a null v or sn leaves that member as it
        /// is, and false flags leave lock, clrDD and formula unchanged. If dolock and unlock are
        /// both true, unlock wins because it is applied last. fld must not be null.
        /// </summary>
        public void SetFld(FldVal fld, string v = null, bool dolock = false, bool unlock = false, bool clrDD = false, bool formula = false, string sn = null, bool mia = false)
        {
            if (v != null)
            {
                fld.v = v;
            }
            if (dolock)
            {
                fld.@lock = LockOp.doLock;
            }
            if (unlock)
            {
                fld.@lock = LockOp.unLock;
            }
            if (clrDD)
            {
                fld.clrDD = "1";
            }
            if (formula)
            {
                fld.formula = "1";
            }
            if (sn != null)
            {
                fld.sn = sn;
            }
            if (sn != null)
            {
                fld.mia = mia ? "1" : "0";
            }
            // The entry is marked as changed even when no option altered any value.
            fld._upd = true;
        }
        /// <summary>
        /// Looks up the entry at ind 0, ind2 0, which must already exist, since no entry is created
        /// and a null result would be dereferenced. These overloads never pass sn or mia.
        /// </summary>
        public void SetFld(XlField fld, string v, bool dolock = false, bool unlock = false, bool clrDD = false, bool formula = false)
        {
            FldVal fv = GetFld(fld);
            SetFld(fv, v, dolock, unlock, clrDD, formula);
        }

        public void SetFld(XlField fld, int ind, string v, bool dolock = false, bool unlock = false, bool clrDD = false, bool formula = false)
        {
            FldVal fv = GetFld(fld, ind);
            SetFld(fv, v, dolock, unlock, clrDD, formula);
        }

        public void SetFld(XlField fld, int ind, int ind2, string v, bool dolock = false, bool unlock = false, bool clrDD = false, bool formula = false)
        {
            FldVal fv = GetFld(fld, ind, ind2);
            SetFld(fv, v, dolock, unlock, clrDD, formula);
        }

        public void ExpandRowCol(XlTable tab, XlTables tabs, int @base, int num, bool insertBlankRow = true)
        {
            _ExpandRowCol(tab, @base, num, insertBlankRow);
            List<XlTable> tabs2 = null;
            if (tab.Style == CESEnum_TabStyle.byCol)
            {
                tabs2 = tabs.Cast<XlTable>().Where(t => t.Style != CESEnum_TabStyle.byRow && t.Rng.r1 < @base && t.Rng.r2 >= @base && t.LocalName != tab.LocalName).ToList();
            }
            if (tab.Style == CESEnum_TabStyle.byRow)
            {
                tabs2 = tabs.Cast<XlTable>().Where(t => t.Style != CESEnum_TabStyle.byRow && t.Rng.c1 < @base && t.Rng.c2 >= @base && t.LocalName != tab.LocalName).ToList();
            }
            if (tabs2 != null && tabs2.Count > 0)
            {
                foreach (XlTable t in tabs2)
                {
                    _ExpandRowCol(t, @base, num, insertBlankRow, tab.Style);
                }
            }
        }

        public void _ExpandRowCol(XlTable tab, int @base, int num, bool insertBlankRow = true, CESEnum_TabStyle sty = default(CESEnum_TabStyle))
        {
            if (tab.Style == CESEnum_TabStyle.byRow && sty == default(CESEnum_TabStyle))
                return;
            if (sty == default(CESEnum_TabStyle))
            {
                sty = tab.Style;
            }
            int base0 = @base - (sty == CESEnum_TabStyle.byCol ? tab.Rng.r1 : tab.Rng.c1);
            if (tab.Style != CESEnum_TabStyle.byRow)
            {
                foreach (XlField f in tab.Flds)
                {
                    // flds is a snapshot copy, so entries can be removed from vals while looping
                    // over it.
                    List<FldVal> flds = vals.Where(it => it.id == f.fldId).ToList();
                    if (num > 0)
                    {
                        // New entries copy the value found at base0 when insertBlankRow is false
                        // (null if no entry has ind base0), and get an empty string otherwise.
                        string vTmp = insertBlankRow ? "" : flds.Where(it => it.ind == base0).Select(it => it.v).FirstOrDefault();
                        // Example: with base0 = 2 and num = 3, every ind of 3 or more moves up by
                        // three, leaving ind 3, 4 and 5 free for the entries added below.
                        foreach (var fld in flds)
                        {
                            if (fld.ind > base0)
                            {
                                fld.ind += num;
                            }
                        }
                        for (int i = 0; i < num; i++)
                        {
                            // New entries keep ind2 at 0 and carry no lock, formula or other
                            // flags.
                            vals.Add(new FldVal { id = f.fldId, v = vTmp, ind = base0 + i + 1 });
                        }
                    }
                    else if (num < 0)
                    {
                        int cnt = -num;
                        foreach (var fld in flds)
                        {
                            // Example: with base0 = 2 and num = -2, entries at ind 2 and 3 are
                            // removed and every ind of 4 or more moves down by two.
                            if (fld.ind >= base0 && fld.ind < base0 + cnt)
                            {
                                vals.Remove(fld);
                            }
                            else if (fld.ind >= base0 + cnt)
                            {
                                fld.ind -= cnt;
                            }
                        }
                    }
                }
            }
            else
            {
                foreach (XlField f in tab.Flds)
                {
                    List<FldVal> flds = vals.Where(it => it.id == f.fldId).ToList();
                    if (num > 0)
                    {
                        if (sty == CESEnum_TabStyle.byCol)
                        {
                            // Each column index from 0 to maxCol gets num new entries, so the
                            // inserted rows are filled across the whole field; Max throws if the
                            // field has no entries.
                            int maxCol = flds.Max(t => t.ind2);
                            foreach (var fld in flds)
                            {
                                if (fld.ind > base0)
                                {
                                    fld.ind += num;
                                }
                            }
                            for (int j = 0; j <= maxCol; j++)
                            {
                                var vTmp2 = insertBlankRow ? "" : flds.Where(it => it.ind == base0 && it.ind2 == j).Select(it => it.v).FirstOrDefault();
                                for (int i = 0; i < num; i++)
                                {
                                    vals.Add(new FldVal { id = f.fldId, v = vTmp2, ind = base0 + i + 1, ind2 = j });
                                }
                            }
                        }
                        else
                        {
                            // Mirrors the row case: ind2 is shifted, and the new columns are
                            // filled for each ind from 0 to maxRow.
                            int maxRow = flds.Max(t => t.ind);
                            foreach (var fld in flds)
                            {
                                if (fld.ind2 > base0)
                                {
                                    fld.ind2 += num;
                                }
                            }
                            for (int j = 0; j <= maxRow; j++)
                            {
                                var vTmp2 = insertBlankRow ? "" : flds.Where(it => it.ind2 == base0 && it.ind == j).Select(it => it.v).FirstOrDefault();
                                for (int i = 0; i < num; i++)
                                {
                                    vals.Add(new FldVal { id = f.fldId, v = vTmp2, ind2 = base0 + i + 1, ind = j });
                                }
                            }

                        }
                    }
                    else if (num < 0)
                    {
                        int cnt = -num;
                        foreach (var fld in flds)
                        {
                            // Deletion works on ind when rows are removed and on ind2 when columns
                            // are removed.
                            if (sty == CESEnum_TabStyle.byCol)
                            {
                                if (fld.ind >= base0 && fld.ind < base0 + cnt)
                                {
                                    vals.Remove(fld);
                                }
                                else if (fld.ind >= base0 + cnt)
                                {
                                    fld.ind -= cnt;
                                }
                            }
                            else
                            {
                                if (fld.ind2 >= base0 && fld.ind2 < base0 + cnt)
                                {
                                    vals.Remove(fld);
                                }
                                else if (fld.ind2 >= base0 + cnt)
                                {
                                    fld.ind2 -= cnt;
                                }
                            }
                        }
                    }
                }
            }
        }
    }
}
