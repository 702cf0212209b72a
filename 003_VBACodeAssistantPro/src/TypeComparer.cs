/*
 * Tests whether two types have the same shape while ignoring generic type arguments. By-ref,
 * pointer and array wrappers must match on both sides and are compared through their element types
 * recursively, and arrays must also match in rank. Constructed generic types are reduced to their
 * open definitions before the final identity check. So ref List<int>[] and ref List<string>[]
 * compare equal, while int[] and int[,] do not.
 */
using System;

internal static class TypeComparer
{
    public static bool AreTypesEquivalent(Type first, Type second)
    {
        if (first == second)
        {
            return true;
        }
        // Two nulls already returned true above, so a single null is never equivalent.
        if (first == null || second == null)
        {
            return false;
        }
        if (first.IsByRef)
        {
            if (!second.IsByRef)
            {
                return false;
            }
            return AreTypesEquivalent(first.GetElementType(), second.GetElementType());
        }
        if (second.IsByRef)
        {
            return false;
        }
        if (first.IsPointer)
        {
            if (!second.IsPointer)
            {
                return false;
            }
            return AreTypesEquivalent(first.GetElementType(), second.GetElementType());
        }
        if (second.IsPointer)
        {
            return false;
        }
        if (first.IsArray)
        {
            if (!second.IsArray)
            {
                return false;
            }
            if (first.GetArrayRank() != second.GetArrayRank())
            {
                return false;
            }
            return AreTypesEquivalent(first.GetElementType(), second.GetElementType());
        }
        if (second.IsArray)
        {
            return false;
        }
        if (first.IsGenericType && !first.IsGenericTypeDefinition)
        {
            first = first.GetGenericTypeDefinition();
        }
        if (second.IsGenericType && !second.IsGenericTypeDefinition)
        {
            second = second.GetGenericTypeDefinition();
        }
        if (first == second)
        {
            return true;
        }
        return false;
    }
}
