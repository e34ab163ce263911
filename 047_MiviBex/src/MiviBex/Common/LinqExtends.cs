/*
 * Filters a sequence to the first item seen for each key and keeps the source order.
 */
using System;
using System.Collections.Generic;

namespace MiviBex.Common
{
    public static class LinqExtends
    {
        /// <summary>
        /// 去掉重复
        /// </summary>
        /// <typeparam name="TSource"></typeparam>
        /// <typeparam name="TKey"></typeparam>
        /// <param name="source"></param>
        /// <param name="keySelector"></param>
        /// <returns></returns>
        public static IEnumerable<TSource> DistinctBy<TSource, TKey>(this IEnumerable<TSource> source,
            Func<TSource,TKey> keySelector)
        {
            // Execution is deferred, so a fresh set is built on each enumeration, and keys are
            // compared with TKey's default equality comparer.
            HashSet<TKey> hashSet = new HashSet<TKey>();
            foreach (var item in source)
            {
                TKey key= keySelector(item);
                if (hashSet.Add(key))
                {
                    yield return item;
                }
            }
        }
    }
}
