/*
 * Provides two IComparer<T> implementations for sorting. Reverser<T> reads a named public instance
 * property from both objects by reflection, swaps the values for descending order, and compares
 * them with CaseInsensitiveComparer. ComparisonHelper<T>.CreateComparer instead compares keys
 * produced by a selector, using the given comparer or Comparer<V>.Default.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;

namespace MiviBex.Common
{
    /// <summary>
    /// 通用泛型排序类。
    /// </summary>
    public class Reverser<T> : IComparer<T>
    {
        private Type type;      //被处理的类型
        private ReverserInfo info;//所参考的列及升降序类别

        /// <summary>
        /// 可传入一个类型。
        /// </summary>
        public Reverser(Type type, string name, ReverserInfo.Direction direction)
        {
            this.type = type;
            this.info.name = name;

            // Unlike the other constructors, direction is stored only when it is not ASC.
            if (direction != ReverserInfo.Direction.ASC)
            {
                this.info.direction = direction;
            }
        }
        /// <summary>
        /// 可传入一个类名。
        /// </summary>
        public Reverser(string className, string name, ReverserInfo.Direction direction)
        {
            try
            {
                // An unresolvable name throws; the catch rethrows a plain Exception carrying only
                // the message.
                this.type = Type.GetType(className, true);
                this.info.name = name;
                this.info.direction = direction;
            }
            catch (Exception ex)
            {
                throw (new Exception(ex.Message));
            }
        }
        /// <summary>
        /// 可传入一实例。可以取出泛型类型。
        /// </summary>
        public Reverser(T t, string name, ReverserInfo.Direction direction)
        {
            // The runtime type of t is used, and a null t throws here.
            this.type = t.GetType();
            this.info.name = name;
            this.info.direction = direction;
        }
        int IComparer<T>.Compare(T t1, T t2)
        {
            //默认为按字母排序。传入field的类型，调用不同的方法。
            object obj1 = type.InvokeMember(info.name,
            BindingFlags.Public |
            BindingFlags.GetProperty |
            BindingFlags.Instance,
            null, t1, null);
            object obj2 = type.InvokeMember(info.name,
                   BindingFlags.Public |
                   BindingFlags.GetProperty |
                   BindingFlags.Instance,
                   null, t2, null);

            //若为DESC降序,对调位置.
            if (info.direction == ReverserInfo.Direction.DESC)
            {
                // For values 3 and 5 the comparer receives (5, 3) and returns a positive number,
                // so 5 sorts first.
                ChangeDirectionObj(ref obj1, ref obj2);
            }
            // Strings compare ignoring case; other values rely on IComparable, and null sorts
            // before any value.
            return new CaseInsensitiveComparer().Compare(obj1, obj2);
        }
        private void ChangeDirectionObj(ref object obj1, ref object obj2)
        {
            object tmp = null;
            tmp = obj1;
            obj1 = obj2;
            obj2 = tmp;
        }
    }


    public static class ComparisonHelper<T>
    {
        public static IComparer<T> CreateComparer<V>(Func<T, V> keySelector, IComparer<V> comparer)
        {
            return new MyComparer<V>(keySelector, comparer);
        }

        private class MyComparer<V> : IComparer<T>
        {
            private readonly Func<T, V> keySelector;
            private readonly IComparer<V> comparer;

            public MyComparer(Func<T, V> keySelector, IComparer<V> comparer = null)
            {
                this.keySelector = keySelector;
                this.comparer = comparer ?? Comparer<V>.Default;
            }

            public int Compare(T x, T y)
            {
                // The selector runs once per argument on every comparison; with p => p.Age and
                // ages 30 and 25 the result is positive, placing 25 first.
                return comparer.Compare(keySelector.Invoke(x), keySelector.Invoke(y));
            }
        }
    }
}
