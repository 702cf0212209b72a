/*
 * Caches frequently used Type objects and the current assembly. IsNullableType checks the generic
 * definition, so it is true for int? and false for int or List<int>.
 */
using System;
using System.Reflection;

internal static class ReflectionTypes
{
    public static readonly Type ObjectType = typeof(object);

    public static readonly Type NullableDefinition = typeof(Nullable<>);

    public static readonly Type EnumBase = typeof(Enum);

    public static readonly Type ValueBase = typeof(ValueType);

    public static readonly Assembly CurrentAssembly = typeof(ReflectionTypes).Assembly;

    public static bool IsNullableType(Type b)
    {
        return b.IsGenericType && b.GetGenericTypeDefinition() == ReflectionTypes.NullableDefinition;
    }
}
