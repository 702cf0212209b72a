using System;
using System.Collections.Generic;

[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Auto, CharSet = System.Runtime.InteropServices.CharSet.Auto)]
internal static class CollectionUtils
{
    internal static bool HasElements<T>(List<T> list)
    {
        if (list == null)
        {
            throw new ArgumentNullException();
        }
        return list.Count != 0;
    }

    internal static T GetFirstElement<T>(T[] array)
    {
        if (array == null)
        {
            throw new ArgumentNullException();
        }
        if (array.Length == 0)
        {
            return default(T);
        }
        return array[0];
    }
}
