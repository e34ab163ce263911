/*
 * Two small helpers for any sequence: one runs an action on each item, and one tests whether any
 * item satisfies a predicate. Both treat a null sequence as having nothing to visit.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using MiviBex.Common;

public static class EnumerableExtensions
{
    [DebuggerStepThrough()]
    public static void Each<T>(this IEnumerable<T> instance, System.Action<T> action)
    {
        if (instance != null)
        {
            // A null action with a non-empty sequence throws NullReferenceException on the first
            // item.
            foreach (var item in instance) action.Invoke(item);
        }
    }
    public static bool Contains<T>(this IEnumerable<T> collection, System.Func<T, bool> existCheck)
    {

        // Returns false when the IsNullOrEmpty check on the collection passes or no predicate is
        // given. Otherwise the loop stops at the first match.
        if (collection.IsNullOrEmpty() || existCheck == null) return false;
        foreach (var entity in collection)
        {
            if (existCheck.Invoke(entity)) return true;
        }
        return false;

    }

   
}
