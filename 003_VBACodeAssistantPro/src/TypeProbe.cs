using System;

internal static class TypeProbe
{
    private static readonly bool typeFound;

    static TypeProbe()
    {
        try
        {
            TypeProbe.typeFound = Type.GetType(StringTable.GetString(523254461)) != null;
        }
        catch
        {
            TypeProbe.typeFound = false;
        }
    }

    public static bool IsTypeFound()
    {
        return TypeProbe.typeFound;
    }
}
