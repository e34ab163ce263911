/*
 * Lists the public types of one assembly, or of a sequence of assemblies, and narrows them to
 * concrete classes. A null assembly or null sequence yields an empty result instead of throwing.
 * When some types fail to load, the ones that did load are still returned. The sequence overloads
 * flatten the per-assembly results through SelectMany, so assemblies are scanned only as the
 * result is enumerated.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;

public static class TypeExtensions
{
    [DebuggerStepThrough()] 
    public static IEnumerable<Type> PublicTypes(this Assembly instance)
    {
        IEnumerable<Type> types = null;
        if (instance != null)
        {
            try
            {
                // Type.IsPublic is true only for top-level public types, so nested types are
                // excluded here. ToList fixes the result at call time.
                types = instance.GetTypes().Where(type => type != null && type.IsPublic && type.IsVisible).ToList();
            }
            catch (ReflectionTypeLoadException e)
            {
                // On a partial load failure, e.Types holds null where a type failed to load; the
                // loaded types are filtered the same way.
                types = e.Types.Where(type => type != null && type.IsPublic && type.IsVisible).ToList();
            }
        }

        return types ?? Enumerable.Empty<Type>();
    }

    [DebuggerStepThrough()]
    public static IEnumerable<Type> PublicTypes(this IEnumerable<Assembly> instance)
    {
        if (instance != null)
        {
            // A null entry in the sequence is passed to the single-assembly overload, which
            // returns an empty list for it.
            return instance.SelectMany(assembly => assembly.PublicTypes());
        }
        else
        {
            return Enumerable.Empty<Type>();
        }
    }
    [DebuggerStepThrough()]
    public static IEnumerable<Type> ConcreteTypes(this Assembly instance)
    {
        if (instance != null)
        {
            // Keeps only classes that can be constructed directly: abstract classes, interfaces
            // and generic types are dropped.
            return instance.PublicTypes().Where(type => type != null && type.IsClass && !type.IsAbstract && !type.IsInterface && !type.IsGenericType).ToList();
        }
        else
        {
            return Enumerable.Empty<Type>();
        }
    }

    [DebuggerStepThrough()]
    public static IEnumerable<Type> ConcreteTypes(this IEnumerable<Assembly> instance)
    {
        if (instance != null)
        {
            return instance.SelectMany(assembly => assembly.ConcreteTypes());
        }
        else
        {
            return Enumerable.Empty<Type>();
        }
    }
}
