/*
 * Adds two null-tolerant helpers over any sequence. Each runs a callback on every item in order,
 * and Contains reports whether any item satisfies a predicate, stopping at the first match.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using MiviBex.Common;

/// <summary>
/// 可枚举类型扩展
/// </summary>
public static class EnumerableExtensions
{
    /// <summary>
    /// 遍历集合中的每一个对象并进行指定操作
    /// </summary>
    /// <typeparam name="T">集合类型参数</typeparam>
    /// <param name="instance">待操作集合</param>
    /// <param name="action">用于对集合进行操作的Action委托</param>
    [DebuggerStepThrough]
    public static void Each<T>(this IEnumerable<T> instance, Action<T> action)
    {
        // A null sequence is simply skipped, so callers need no guard; the action itself is not
        // checked.
        if (instance != null)
        {
            foreach (var item in instance)
            {
                action(item);
            }
        }
    }

    /// <summary>
    /// 检查指定项是否存在于当前集合
    /// </summary>
    /// <typeparam name="T">指定的类型参数</typeparam>
    /// <param name="collection">待检查的当前集合</param>
    /// <param name="existCheck">用于检查相等性的委托</param>
    /// <returns>如果存在返回true；否则返回false</returns>
    public static bool Contains<T>(this IEnumerable<T> collection, Func<T, bool> existCheck)
    {
        // Returns false at once when the predicate is null or when IsNullOrEmpty holds for the
        // collection.
        if (collection.IsNullOrEmpty() || existCheck == null) return false;
        foreach (var item in collection)
        {
            if (existCheck(item)) return true;
        }
        return false;
    }
}
