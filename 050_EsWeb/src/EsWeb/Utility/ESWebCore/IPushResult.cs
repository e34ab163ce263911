/*
 * Contract for writing cell results into a nested string-keyed dictionary. Each method takes the
 * outer dictionary by ref, so an implementation may replace it and the caller then sees the new
 * instance.
 */
using System.Collections.Generic;

namespace EsWeb.Utility.ESWebCore {
    public interface IPushResult
    {
        /// <summary>
        /// trigger defaults to 0 when the caller omits it.
        /// </summary>
        void PushV(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c, string v, string txt, int fId, int trigger = 0);


        /// <summary>
        /// Takes bt and fId together with dropdown data; auto defaults to an empty string and
        /// appendUpdStack to false.
        /// </summary>
        void PushCell(ref Dictionary<string, Dictionary<string, object>> h,
                               int sh,
                               int r,
                               int c, int bt,
                               int fId,
                               string v,
                               string txt,
                               bool createdropdown,
                               string s,
                               string sn,
                               int mia,
                               string src,
                               string auto = "",
                               bool appendUpdStack = false);

        /// <summary>
        /// Carries an xlcss string alongside the value and text.
        /// </summary>
        void PushFmtCond(ref Dictionary<string, Dictionary<string, object>> h,
                                  int sh,
                                  int r,
                                  int c,
                                  string v,
                                  string txt,
                                  string src,
                                  string xlcss,
                                  int fId);
    }
}
