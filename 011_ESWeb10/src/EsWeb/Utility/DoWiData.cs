/*
 * Plain data holder of ids and integer flags, with no logic.
 */
using EsWeb.Utility;
using EsWeb.Utility.Im;

namespace EsWeb.Utility
{
    public class DoWiData
    {
        public string rtId;
        public string rcId;
        public int op;
        public string wiId;
        public int canUntreadWi;
    }

}
