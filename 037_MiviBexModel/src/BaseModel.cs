/*
 * Plain data holders with no logic: a caller's UID and Token, pieces of query text, grid sizes and
 * positions, and filter values keyed by CId.
 */
using System.Collections.Generic;
namespace MiviBex.Model
{
    public class BaseModel
    {
        public int UID { get; set; }
        public string Token { get; set; }
        public int Platform { get; set; }
        public ES_SesLogModel UserModel { get; set; }
        public ES_BIThemeModel Theme { get; set; }
    }

    public class FastCalModel
    {
        /// <summary>
        /// All three start as empty strings rather than null, so callers can append to them without
        /// a null check.
        /// </summary>
        public string Fields = "";
        public string Groupbys = "";
        public string Joins = "";

    }

    public class AutoCreateFld
    {
        public int fld;
        public string fldname;
        public int sum;
        public int fldtype;
        public bool IsIndex;
    }

    public class MarginModel
    { 
        public int sizex;
        public int sizey;
        public int col;
        public int row;
    }
    public class FilterWhere
    {
        public int CId;
        public string Value;
    }

    public class LinkageFilterModel
    {
        public int SrcCId;
        public string SrcCTitle;
        /// <summary>
        /// Both lists are created with the object, but as public fields they can still be replaced,
        /// including with null.
        /// </summary>
        public List<string> SpecWhere = new List<string>();
        public List<string> CondWhere = new List<string>();
    }
}
