/*
 * Implements IPushResult by writing cell values and attributes into the nested dictionary h. Each
 * method passes h together with sh, r and c to WebBookRepo.PushIn, then adds named entries to the
 * dictionary it returns through Util.AppendProp. The short keys ("v", "txt", "css", "src" and
 * others) are the property names written, so renaming one changes the output.
 */
using System.Collections.Generic;

namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// Writes cell results to the web book
    /// </summary>
    public class EsWebPushResult : IPushResult
    {
        public void PushFmtCond(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c, string v, string txt, string src, string xlcss,int fId )
        {
            Dictionary<string, object> a = WebBookRepo.PushIn(ref h, sh, r, c);
            Util.AppendProp(a, "css", xlcss);
            Util.AppendProp(a, "v", v);
            Util.AppendProp(a, "txt", txt);
            // src is added only when it is non-null and non-empty, whereas PushCell adds any
            // non-null src, including an empty string.
            if (!string.IsNullOrEmpty(src))
            {
                Util.AppendProp(a, "src", src);
            }
        }


        public void PushV(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c, string v, string txt, int fId, int trigger = 0)
        {
            var a = WebBookRepo.PushIn(ref h, sh, r, c);
            Util.AppendProp(a, "v", v);
            Util.AppendProp(a, "txt", txt);
            // trigger is always written, as 0 when the caller leaves it out.
            Util.AppendProp(a, "trigger", trigger);
        }

        public void PushCell(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c,
            int bt, int f, string v, string txt, bool createdropdown, string s, string sn, int mia, string src, string auto = "", bool appendUpdStack = false)
        {
            Dictionary<string, object> a = WebBookRepo.PushIn(ref h, sh, r, c);
            Util.AppendProp(a, "bt", bt);
            Util.AppendProp(a, "f", f);
            if (!string.IsNullOrEmpty(auto))
            {
                Util.AppendProp(a, "auto", auto);
            }

            if (appendUpdStack)
            {
                Util.AppendProp(a, "aus", true);
            }

            // With a dropdown, s, sn and mia are always written, together with v and txt.
            if (createdropdown)
            {
                Util.AppendProp(a, "v", v);
                Util.AppendProp(a, "txt", txt);
                Util.AppendProp(a, "s", s);
                Util.AppendProp(a, "sn", sn);
                Util.AppendProp(a, "mia", mia);
            }
            else
            {
                // s must not be null here because its Length is read; an empty s is left out.
                if (s.Length > 0)
                {
                    Util.AppendProp(a, "s", s);
                }
                Util.AppendProp(a, "v", v);
                Util.AppendProp(a, "txt", txt);
                if (src != null)
                {
                    Util.AppendProp(a, "src", src);
                }
            }
        }
    }
}
