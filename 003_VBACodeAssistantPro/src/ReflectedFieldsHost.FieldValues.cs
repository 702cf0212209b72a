/*
 * Lazily yields the value of each public instance field declared on ReflectedFieldsHost, cast to
 * FieldValue; a field of any other type throws during enumeration.
 */
using System.Collections.Generic;
using System.Reflection;

internal sealed partial class ReflectedFieldsHost
{
    internal IEnumerable<FieldValue> GetFieldValues()
    {
        FieldInfo[] fields = typeof(ReflectedFieldsHost).GetFields(BindingFlags.DeclaredOnly | BindingFlags.Instance | BindingFlags.Public);
        foreach (FieldInfo field in fields)
        {
            yield return (FieldValue)field.GetValue(this);
        }
    }
}
