/*
 * Looks up UI strings in this assembly's embedded resources for the current thread's UI culture,
 * and caches each result per culture and key. The integer-based methods build a key from a
 * looked-up prefix plus the number and fetch its text through the same cached lookup. They then
 * fill '@' placeholders from left to right with the given arguments, and one variant wraps each
 * argument in looked-up strings. The static constructor sets up the resource manager and cache
 * before any lookup runs.
 */
namespace Localization
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Reflection;
    using System.Resources;
    using System.Runtime.CompilerServices;
    using System.Threading;

    internal static class LocalizedText
    {
        private static ResourceManager resourceManager;
        private static Dictionary<string, string> cache;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetLocalizedString(string e)
        {
            try
            {
                string i = "";
                CultureInfo k = Thread.CurrentThread.CurrentUICulture;
                // The culture name and key are joined into one cache key, so each culture keeps
                // its own entry; a missing resource's fallback text is also cached and reused.
                if (!cache.TryGetValue(k.Name + e, out i))
                {
                    i = resourceManager.GetString(e, k);
                    if (i == null)
                    {
                        i = (StringLookup.rOB5xc19N7(28196) + e);
                    }
                    cache.Add(k.Name + e, i);
                }
                return i;
            }
            catch
            {
                // Any exception during lookup yields a looked-up prefix plus the key instead of
                // propagating.
                return (StringLookup.rOB5xc19N7(28238) + e);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetLocalizedStringById(int e)
        {
            string text = StringLookup.rOB5xc19N7(28280) + e;
            return GetLocalizedString(text);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string FormatQuotedTemplate(int e, params string[] paras)
        {
            string text = StringLookup.rOB5xc19N7(28286) + e;
            string text2 = GetLocalizedString(text);
            int num = 0;
            // Each argument replaces the first remaining '@', so the template "@ to @" with "a"
            // and "b" gives "a to b"; surplus arguments are ignored and unfilled '@' remain.
            for (int i = 0; i < paras.Length; i++)
            {
                num = text2.IndexOf('@');
                if (num >= 0)
                {
                    text2 = text2.Substring(0, num) + StringLookup.rOB5xc19N7(28292) + paras[i] + StringLookup.rOB5xc19N7(28298) + text2.Substring(num + 1);
                }
            }
            return text2;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string FormatTemplate(int e, params string[] paras)
        {
            string text = StringLookup.rOB5xc19N7(28304) + e;
            string text2 = GetLocalizedString(text);
            int num = 0;
            for (int i = 0; i < paras.Length; i++)
            {
                num = text2.IndexOf('@');
                if (num >= 0)
                {
                    text2 = (text2.Substring(0, num) + paras[i]) + text2.Substring(num + 1);
                }
            }
            return text2;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetQuotedTemplate(int e)
        {
            // With no arguments, the template comes back with its '@' markers intact.
            return FormatQuotedTemplate(e, new string[0]);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static LocalizedText()
        {
            string fullName = Assembly.GetExecutingAssembly().FullName;
            // The base name is the assembly's simple name (text before the first comma), with two
            // looked-up substrings removed and a looked-up suffix appended.
            resourceManager = new ResourceManager(fullName.Split(new char[] { ',' })[0].Replace(StringLookup.rOB5xc19N7(28310), "").Replace(StringLookup.rOB5xc19N7(28322), "") + StringLookup.rOB5xc19N7(28334), Assembly.GetExecutingAssembly());
            cache = new Dictionary<string, string>();
        }
    }
}
