/*
 * Stores cell formulas by key and keeps a reverse map from each cell a formula's parameters cover,
 * written as sheet-row-column, to the keys of those formulas. Add stores a formula and spreads
 * each parameter's inclusive row and column span into map entries. GetFsByParam reads that map,
 * while GetFsByRng tests a rectangle against the formula keys themselves. The other classes only
 * hold fields for formulas, their parameters, and entries for validation and conditional formats
 * that refer to formulas.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Script.Serialization;
using Newtonsoft.Json;
using ESBasic.Helpers;
using System.Web;
using ICSharpCode.SharpZipLib.Zip;
using ESBasic;
using ESBasic.Security;
using EsWeb.Models;


namespace EsWeb.Utility.ESWebCore
{
    #region AllFormula

    public class ESWebAllFormula : Dictionary<string, ESWebFormula>
    {
        /// <summary>
        /// Cell key such as "1-3-4" mapped to the keys of every formula with a parameter range that
        /// includes that cell; each formula key appears at most once per cell.
        /// </summary>
        Dictionary<string, List<string>> maps = new Dictionary<string, List<string>>();

        public ESWebAllFormula()
        { }

        /// <summary>
        /// This hides Dictionary.Add, so only calls made through an ESWebAllFormula reference also
        /// fill maps. base.Add throws on a duplicate key before any map entry is made.
        /// </summary>
        public void Add(string key, ESWebFormula value)
        {
            base.Add(key, value);
            this.AddMapItem(key, value);
        }

        private void AddMapItem(string key, ESWebFormula it)
        {

            if (it.HasPa)
            {
                foreach (ESWebFormulaPa pa in it.pas)
                {
                    // Both bounds are inclusive. For example, sh=1, rows 2..3, column 4 adds
                    // "1-2-4" and "1-3-4". If r1_pc is greater than r2_pc, nothing is mapped.
                    for (int i = pa.r1_pc; i <= pa.r2_pc; i++)
                    {
                        for (int j = pa.c1_pc; j <= pa.c2_pc; j++)
                        {
                            string rngKey = string.Format("{0}-{1}-{2}", pa.sh, i, j);
                            if (!maps.ContainsKey(rngKey))
                            {
                                maps.Add(rngKey, new List<string>() { key });
                            }
                            else if (!maps[rngKey].Contains(key))
                            {
                                maps[rngKey].Add(key);
                            }
                        }
                    }

                }
            }

        }

        /// <summary>
        /// Each entry goes through Add, which already maps its parameters. The second pass below
        /// changes nothing because of the Contains checks.
        /// </summary>
        public ESWebAllFormula(Dictionary<string, ESWebFormula> dic)
        {
            foreach (string key in dic.Keys)
            {
                ESWebFormula it = dic[key];
                this.Add(key, it);
                if (it.HasPa)
                {
                    foreach (ESWebFormulaPa pa in it.pas)
                    {
                        for (int i = pa.r1_pc; i <= pa.r2_pc; i++)
                        {
                            for (int j = pa.c1_pc; j <= pa.c2_pc; j++)
                            {
                                string rngKey = string.Format("{0}-{1}-{2}", pa.sh, i, j);

                                if (!maps.ContainsKey(rngKey))
                                {
                                    maps.Add(rngKey, new List<string>() { key });
                                }
                                else if (!maps[rngKey].Contains(key))
                                {
                                    maps[rngKey].Add(key);
                                }
                            }
                        }

                    }
                }
            }
        }

        /// <summary>
        /// Returns the formulas whose parameters read the given cell, in the order their keys were
        /// mapped. It returns an empty list when nothing is stored or the cell is unmapped.
        /// </summary>
        internal List<ESWebFormula> GetFsByParam(int sh, int r, int c)
        {
            List<ESWebFormula> lst = new List<ESWebFormula>();
            if (Count == 0)
            {
                return lst;
            }

            string key = string.Format("{0}-{1}-{2}", sh, r, c);
            if (maps.ContainsKey(key))
            {
                foreach (string k in maps[key])
                {
                    // The indexer is safe here because every key in maps was added alongside its
                    // formula.
                    lst.Add(this[k]);
                }
            }
            return lst;
        }

        /// <summary>
        /// Unlike GetFsByParam, this tests each cell key in the inclusive rectangle directly
        /// against the formula keys. For example, sh=1, rows 1..2, column 1 checks "1-1-1" and
        /// "1-2-1". An inverted range yields nothing.
        /// </summary>
        internal List<string> GetFsByRng(int sh, int r1, int c1, int r2, int c2)
        {
            List<string> lst = new List<string>();
            if (Count == 0)
            {
                return lst;
            }
            for (int i = r1; i <= r2; i++)
            {
                for (int j = c1; j <= c2; j++)
                {
                    string key = string.Format("{0}-{1}-{2}", sh, i, j);
                    if (this.ContainsKey(key))
                    {
                        lst.Add(key);
                    }
                }
            }
            return lst;
        }
    }

    public class ESWebFormula
    {
        public string id = "";
        public int t, i, sh, r, c;
        public string txt = "";
        public string txt1 = "";
        public int deep;
        public List<ESWebFormulaPa> pas = new List<ESWebFormulaPa>();
        public ESWebFormula()
        {

        }

        /// <summary>
        /// Only formulas with at least one parameter add entries to the reverse map.
        /// </summary>
        public bool HasPa { get { return pas.Count > 0; } }
    }

    public class ESWebFormulaPa
    {
        public string id = "";
        /// <summary>
        /// The _pc fields are the numeric bounds that AddMapItem expands. The _pa strings are not
        /// read in this code.
        /// </summary>
        public int t, sh, r1_pc, c1_pc, r2_pc, c2_pc, i;
        public string r1_pa = "";
        public string c1_pa = "";
        public string r2_pa = "";
        public string c2_pa = "";
        public string txt = "";
        public ESWebFormulaPa()
        { }
    }
    #endregion

    #region CheckSel&FmtCondition
    public class ESWebDv
    {
        public string id = "", it = "", im = "", et = "", em = "", ib = "", si = "", se = "", ime = "";
        public int sh, r, c, t, op, as_;
        public ESWebFormula fm1, fm2;
        public ESWebDv()
        { }
    }

    public class ESWebFmtCond
    {
        public string id = "", xl = "";
        public int sh, r, c;
        public List<ESWebFmtCondItem> fcs = new List<ESWebFmtCondItem>();

        public ESWebFmtCond()
        { }
    }

    public class ESWebFmtCondItem
    {
        public string id = "", xl = "", t = "", top = "";
        public int i, type, op, stopIfTrue;
        public ESWebFormula fm1, fm2;

        public ESWebFmtCondItem()
        { }
    }

    #endregion
}
