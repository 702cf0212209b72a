// Stand-in for System.Runtime.InteropServices.Marshal: the real ReleaseComObject throws for the
// managed stand-ins of COM objects here. This class, in the global namespace (and as
// Runtime.InteropServices.Marshal), is found before the imported one, forwards real COM objects
// and every other member to the real Marshal, and releases nothing for a managed object.
using System;
using Real = System.Runtime.InteropServices.Marshal;

public static class Marshal
{
    public static int ReleaseComObject(object o) => Real.IsComObject(o) ? Real.ReleaseComObject(o) : 0;
    public static int FinalReleaseComObject(object o) => Real.IsComObject(o) ? Real.FinalReleaseComObject(o) : 0;
    public static int SizeOf(object o) => Real.SizeOf(o);
    public static object PtrToStructure(IntPtr p, Type t) => Real.PtrToStructure(p, t);
    public static void StructureToPtr(object o, IntPtr p, bool deleteOld) => Real.StructureToPtr(o, p, deleteOld);
    public static IntPtr StringToHGlobalUni(string s) => Real.StringToHGlobalUni(s);
}

namespace Runtime.InteropServices
{
    public static class Marshal
    {
        public static int ReleaseComObject(object o) => global::Marshal.ReleaseComObject(o);
    }
}
