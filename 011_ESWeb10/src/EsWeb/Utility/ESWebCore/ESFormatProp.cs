/*
 * Holds a set of public fields: three integers default to zero and four strings start empty, never
 * null.
 */
namespace EsWeb.Utility.ESWebCore
{
    using EsWeb.Utility;
    using System.Web;

    internal class ESFormatProp
    {
        public int d;
        public string m = "";
        public string nf = "";
        public string nfl = "";
        public string s = "";
        public int c;
        public int t;
    }
}
