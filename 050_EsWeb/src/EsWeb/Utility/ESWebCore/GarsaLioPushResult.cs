/*
 * Records cell updates in the nested dictionary h. Each method passes the sheet, row and column to
 * WebBookRepo.PushIn to get a per-cell property dictionary, then writes values into it with
 * Util.AppendProp under short keys.
 */
using System.Collections.Generic;

namespace EsWeb.Utility.ESWebCore
{
	public class GarsaLioPushResult : IPushResult
	{
        public void PushFmtCond(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c, string v, string txt, string src, string xlcss, int fId)
		{
			var d = WebBookRepo.PushIn(ref h, sh, r, c);
			Util.AppendProp(d, "css", xlcss);
            Util.AppendProp(d, "v", v);
            Util.AppendProp(d, "txt", txt);
			// src is added only when it is non-empty, which is a stricter test than PushCell's
			// null-only check.
			if (!string.IsNullOrEmpty(src))
			{
				Util.AppendProp(d, "src", src);
			}
		}
        public void PushV(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c, string v, string txt, int fId, int trigger = 0)
		{
			Dictionary<string, object> d = WebBookRepo.PushIn(ref h, sh, r, c);
            Util.AppendProp(d, "v", v);
            Util.AppendProp(d, "txt", txt);
			// trigger is always written, as 0 when the caller leaves it out.
			Util.AppendProp(d, "trigger", trigger);
		}
        public void PushCell(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c, int bt, int f, string v, string txt, bool createdropdown, string s, string sn, int mia, string src, string auto = "", bool appendUpdStack = false)
        {
            Dictionary<string, object> d = WebBookRepo.PushIn(ref h, sh, r, c);
			Util.AppendProp(d, "bt", bt);
            Util.AppendProp(d, "f", f);
			if (!string.IsNullOrEmpty(auto))
			{
				Util.AppendProp(d, "auto", auto);
			}
			if (appendUpdStack)
			{
				Util.AppendProp(d, "aus", true);
			}
			// A dropdown cell always gets s, sn and mia and never src; a plain cell gets s only
			// when it is non-empty and src whenever it is non-null, even if empty.
			if (createdropdown)
			{
                Util.AppendProp(d, "v", v);
                Util.AppendProp(d, "txt", txt);
				Util.AppendProp(d, "s", s);
				Util.AppendProp(d, "sn", sn);
				Util.AppendProp(d, "mia", mia);
			}
			else
			{
				// s must not be null on this path, because its Length is read.
				if (s.Length > 0)
				{
					Util.AppendProp(d, "s", s);
				}
                Util.AppendProp(d, "v", v);
                Util.AppendProp(d, "txt", txt);
				if (src != null)
				{
					Util.AppendProp(d, "src", src);
				}
			}
		}
	}
}
