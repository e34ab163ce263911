using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;

/// <summary>
///   Type增强方法
/// </summary>
public static class TypeExtensions
{
    /// <summary>
    /// 当前程序集下所有公开的类型
    /// </summary>
    /// <param name="instance"></param>
    /// <returns></returns>
    [DebuggerStepThrough]
    public static IEnumerable<Type> PublicTypes(this Assembly instance)
    {
        IEnumerable<Type> types = null;
        if (instance != null)
            try
            {
                // Only public top-level types are kept.
                types = instance.GetTypes().Where(p => p != null && p.IsPublic && p.IsVisible).ToList();
            }
            catch (ReflectionTypeLoadException e)
            {
                // When some types fail to load, the partial array is filtered the same way.
                types = e.Types.Where(p => p != null && p.IsPublic && p.IsVisible).ToList();
            }

        // A null assembly gives an empty sequence rather than null.
        return types ?? Enumerable.Empty<Type>();
    }

    /// <summary>
    /// 所有程序集下所有公开的类型
    /// </summary>
    /// <param name="instance"></param>
    /// <returns></returns>
    [DebuggerStepThrough]
    public static IEnumerable<Type> PublicTypes(this IEnumerable<Assembly> instance)
    {
        return instance != null ? instance.SelectMany(b => b.PublicTypes()) : Enumerable.Empty<Type>();
    }

    /// <summary>
    /// 当前程序集下所有的实体类（具体类）
    /// </summary>
    /// <param name="instance"></param>
    /// <returns></returns>
    [DebuggerStepThrough]
    public static IEnumerable<Type> ConcreteTypes(this Assembly instance)
    {
        return instance == null
            ? Enumerable.Empty<Type>()
            : instance.PublicTypes().Where(b => b != null && b.IsClass && !b.IsAbstract && !b.IsInterface && !b.IsGenericType).ToList();
    }

    /// <summary>
    /// 所有程序集下所有的实体类（具体类）
    /// </summary>
    /// <param name="instance"></param>
    /// <returns></returns>
    [DebuggerStepThrough]
    public static IEnumerable<Type> ConcreteTypes(this IEnumerable<Assembly> instance)
    {
        return instance != null ? instance.SelectMany(b => b.ConcreteTypes()) : Enumerable.Empty<Type>();
    }
}
