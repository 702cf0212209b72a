/*
 * Finds running COM objects, mainly an Excel Application, either by listing the Running Object
 * Table or by walking window handles. InternalEnumRunningObjectTable maps each display name in the
 * table to its object. FindRunningInstance filters that map by a ProgId fragment or a display-name
 * fragment and checks the object's version through late-bound ProgID and CurVer properties.
 * GetObjectFromWindow and GetActiveWindowObject use EnumChildWindows with the WindowEnum or
 * WindowEnumChild callbacks to find a window of class _Application. They then ask oleacc for its
 * IDispatch and read its Application property.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Text;
using VBACodeAssistantPro;

internal sealed class WindowLocator
{
    #region Delegates

    #region 委托

    /// <summary>
    /// 根据窗口Handle对窗口进行枚举的委托
    /// </summary>
    /// <param name="hwnd">被枚举窗体的Handle</param>
    /// <param name="lParam">包含在WIN32API的EnumChildWindows函数中的值，通过引用弄好返回给方法</param>
    /// <returns>返回true将继续枚举，false则中断并退出</returns>
    private delegate bool EnumChildProc(int hwnd, ref int lParam);

    #endregion
    #region 导入API函数
    /// <summary>
    /// EnumChildWindows visits every descendant of the parent, not only direct children, until the
    /// callback returns false.
    /// </summary>
    [DllImport("User32.dll")] //UI窗口操作
    private static extern bool EnumChildWindows(int hWndParent, EnumChildProc lpEnumFunc, ref int lParam);

    [DllImport("User32.dll")] //UI窗口操作
    private static extern int GetClassName(int hwnd, StringBuilder lpClassName, int nMaxCount);

    [DllImport("User32.dll")] //UI窗口操作
    private static extern IntPtr GetWindow(IntPtr hwnd, uint wCmd);

    [System.Runtime.InteropServices.DllImportAttribute("ole32.dll")]
    public static extern int GetRunningObjectTable(int reserved, out IRunningObjectTable prot);
    [System.Runtime.InteropServices.DllImportAttribute("ole32.dll")]
    public static extern int CreateBindCtx(int reserved, out IBindCtx ppbc);

    /// <summary>
    /// AccessibleObjectFromWindow函数COM组件、内部属性和方法的通用接口
    /// </summary>
    [DllImport("Oleacc.dll")]
    private static extern int AccessibleObjectFromWindow(int hwnd, uint dwObjectID, byte[] riid, ref ExcelWindow ptr);

    /// <summary>
    /// This IDispatch overload is the one used below; the IID is passed as the 16 bytes of
    /// IID_IDispatch.
    /// </summary>
    [DllImport("Oleacc.dll")]
    private static extern int AccessibleObjectFromWindow(int hwnd, uint dwObjectID, byte[] riid, ref IDispatch ptr);

    #endregion
    #region GetRunningObjectTable
    /// <summary>
    /// 双倍IID量属性的指定接口
    /// </summary>
    /// <param name="hwnd">窗口的Handle</param>
    /// <param name="dwObjectID">窗口的对象ID</param>
    /// <param name="iid">窗口所实现的接口</param>
    /// <param name="ppvObject">接收窗口的操作接口</param>   
    /// <returns>若非0则失败</returns>
    [DllImport("oleacc.dll")]
    internal static extern int AccessibleObjectFromWindow(IntPtr hwnd, uint dwObjectID, ref Guid iid, [In][Out][MarshalAs(UnmanagedType.IUnknown)] ref Object ppvObject);
    /// <summary>
    /// IID of IDispatch, used to request that interface from oleacc.
    /// </summary>
    private static Guid IID_IDispatch = new Guid("{00020400-0000-0000-C000-000000000046}");
    /// <summary>
    /// 将双倍量的GetRunningObjectTable中的显示名称转换为显示对象
    /// </summary>
    /// <returns>返回由本独立EnumRunning函数获得的显示名/显示对象组成的键值对</returns>
    private Dictionary<string, object> InternalEnumRunningObjectTable()
    {
        // One-element arrays act as the buffers that IEnumMoniker.Next and the out parameters
        // fill; the fetched-count pointer is passed as zero.
        var moniker = new IMoniker[1];
        var result = new Dictionary<string, object>();
        var intPtr = IntPtr.Zero;
        var runningObjectTable = new IRunningObjectTable[1];
        GetRunningObjectTable(0, out runningObjectTable[0]);
        IEnumMoniker enumMoniker;
        runningObjectTable[0].EnumRunning(out enumMoniker);
        enumMoniker.Reset();
        // Next returns 0 while it fetched a moniker, so the loop ends when the table is exhausted.
        while (enumMoniker.Next(1, moniker, intPtr) == 0)
        {
            var ctx = new IBindCtx[1];
            // Each moniker gets its own bind context for GetDisplayName.
            CreateBindCtx(0, out ctx[0]);
            string runningObjectName;
            moniker[0].GetDisplayName(ctx[0], null, out runningObjectName);

            object runningObjectVal;
            runningObjectTable[0].GetObject(moniker[0], out runningObjectVal);
            // Because this is an indexer assignment, two entries with the same display name leave
            // only the later one.
            result[runningObjectName] = runningObjectVal;
            
        }
        return result;
    }
    /// <summary>
    /// 用相关条件对Running Object Table进行过滤搜索 并返回对象
    /// </summary>
    /// <param name="ProgId">可被搜索到的ProgId的一部分</param>
    /// <param name="DisplayName">未使用</param>
    /// <param name="Version">版本</param>
    /// <param name="ROTAdvise">GetRunningObjectTable函数获得的显示名的一部分</param>
    /// <param name="obj">检索并过滤生成的对象</param>
    /// <returns>是否存在目的COM实例</returns>
    public bool FindRunningInstance(string ProgId, string DisplayName, string Version, string ROTAdvise, out object obj)
    {
        var x = InternalEnumRunningObjectTable();
        const string currentVersionKeyName = "CurVer";
        const string windowHandleKeyName = "WindowHandleProperty";
        const string windowHandleMethodName = "WindowHandleMethod";

        var foundCorrectVersion = false;
        const string progIdKeyName = "ProgID";
        string versionIndependentProgIdKey = null;

        obj = null;

        // Keys are walked in reverse of the dictionary's enumeration order. When ProgId is given,
        // keys that don't contain it are skipped, so the ROTAdvise branch runs only when ProgId is
        // null or empty.
        foreach (var key in x.Keys.Reverse())
        {
            string x2 = key;
            if (!string.IsNullOrEmpty(ProgId))
            {
                if (!x2.Contains(ProgId))
                {
                    continue;
                }
                obj = x[x2];
                // ProgID and CurVer are read by late binding outside any try, so a failing member
                // call throws out of the method.
                var progId = Convert.ToString(obj.GetType().InvokeMember(progIdKeyName, BindingFlags.GetProperty, null, obj, null));
                var currentVersion = Convert.ToString(obj.GetType().InvokeMember(currentVersionKeyName, BindingFlags.GetProperty, null, obj, null));
                // 检查对比版本
                // A version needs at least major.minor. A bare "16" or non-numeric text does not
                // match. "16.0" and "16.1" match, since only Major is compared.
                if (System.Version.TryParse(Version, out var selectedVersion)
                    && System.Version.TryParse(currentVersion, out var obtainedVersion)
                    && selectedVersion.Major == obtainedVersion.Major)
                {
                    foundCorrectVersion = true;
                }
                // The loop ends at this first matching key whether or not the version matched, and
                // obj keeps that object either way.
                break;
            }
            // Names that parse as a GUID after removing '!' and braces are skipped, and this
            // branch needs a non-empty ROTAdvise.
            if (!IsGuid(x2) && string.IsNullOrEmpty(ROTAdvise) == false)
            {
                if (x2.Contains(ROTAdvise))
                {
                    dynamic dd = x[x2];
                    try
                    {
                        // The table entry is read dynamically for its Application, and that
                        // object's CurVer is compared with Version by major number. new Version
                        // throws on text without major.minor; the catch below absorbs that and the
                        // loop moves on.
                        obj = dd.Application;
                        versionIndependentProgIdKey = Convert.ToString(obj.GetType().InvokeMember(progIdKeyName, BindingFlags.GetProperty, null, obj, null));
                        String currentVersion = Convert.ToString(obj.GetType().InvokeMember(currentVersionKeyName, BindingFlags.GetProperty, null, obj, null));
                        Version selectedVersion = new Version(Version);
                        Version obtainedVersion = new Version(currentVersion);
                        if (selectedVersion.Major == obtainedVersion.Major)
                        {
                            foundCorrectVersion = true;
                            break;
                        }
                        IntPtr hwnd = IntPtr.Zero;

                        // For an Excel.Application whose major version differs, the
                        // WindowHandleProperty value is taken as a window handle. A nonzero handle
                        // is resolved through GetObjectFromWindow and counted as found.
                        if (versionIndependentProgIdKey == "Excel.Application")
                        {
                            hwnd = (IntPtr)Convert.ToInt32(obj.GetType().InvokeMember(windowHandleKeyName, BindingFlags.GetProperty, null, obj, null));
                            if (hwnd != IntPtr.Zero)
                            {
                                obj = GetObjectFromWindow(hwnd);
                                foundCorrectVersion = true;
                                break;
                            }
                        }
                        if (versionIndependentProgIdKey == "Excel.Application")
                        {
                            hwnd = (IntPtr)Convert.ToInt32(obj.GetType().InvokeMember(windowHandleMethodName, BindingFlags.InvokeMethod, null, obj, null));
                        }
                    }
                    catch (Exception e)
                    {
                        string exception = e.Message;
                    }
                }
            }
        }

        // obj can be non-null even when false is returned, because it holds the last object
        // examined.
        return foundCorrectVersion;
    }

    private bool IsGuid(string stringValue)
    {
        // Every '!', '{' and '}' is removed before parsing, so
        // "!{00020400-0000-0000-C000-000000000046}" counts as a GUID.
        stringValue = stringValue.Replace("!", string.Empty);
        stringValue = stringValue.Replace("{", string.Empty);
        stringValue = stringValue.Replace("}", string.Empty);
        var realGuid = Guid.Empty;
        return (Guid.TryParse(stringValue, out realGuid));
    }
    /// <summary>
    /// 获取IDispatch接口指针 IDispatch是对COM组件、内部属性和方法的通用接口
    /// </summary>
    /// <param name="obj">上一条操作所获得的对象</param>
    /// <returns></returns>
    public static object GetObjectFromWindow(IntPtr obj)
    {
        int hwnd = 0;
        // hwnd stays 0 when no descendant has class _Application, and the accessibility call then
        // receives handle 0.
        EnumChildWindows((int)obj, WindowEnumChild, ref hwnd);
        IDispatch ptr = null;
        AccessibleObjectFromWindow(hwnd, 4294967280u, IID_IDispatch.ToByteArray(), ref ptr);
        // If no IDispatch came back, ptr stays null and null is returned; otherwise its
        // Application property is read by late binding.
        return ptr?.GetType().InvokeMember("Application", BindingFlags.GetProperty, null, ptr, null);
    }
    #endregion
    #region 辅助方法
    /// <summary>
    /// 获取当前进程主窗口下的Application对象
    /// </summary>
    public static object GetActiveWindowObject()
    {
        // First finds a descendant of the process main window whose class is _Application,
        // CabinetWClass or XLMAIN, then searches that window's descendants for _Application.
        IntPtr mainHandle = (IntPtr)GetChildWindowHandle((int)Process.GetCurrentProcess().MainWindowHandle);
        int hwnd = 0;
        EnumChildWindows((int)mainHandle, WindowEnumChild, ref hwnd);
        IDispatch ptr = null;
        AccessibleObjectFromWindow(hwnd, 4294967280u, IID_IDispatch.ToByteArray(), ref ptr);
        return ptr?.GetType().InvokeMember("Application", BindingFlags.GetProperty, null, ptr, null);
    }

    public static int GetChildWindowHandle(int obj)
    {
        // Returns 0 when no descendant matches.
        int hwnd = 0;
        EnumChildWindows(obj, WindowEnum, ref hwnd);
        return hwnd;
    }

    /// <summary>
    /// 根据窗口Handle寻找符合相应窗口类名的函数
    /// </summary>
    /// <param name="hwnd">窗口Handle</param>
    /// <param name="lParam">Handle上一级返回值</param>
    /// <returns>可继续枚举为TRUE</returns>
    private static bool WindowEnum(int hwnd, ref int lParam)
    {
        // Class names are read into a 128-character buffer. Returning false stops the enumeration
        // after the match is stored in lParam.
        StringBuilder sb = new StringBuilder(128);
        GetClassName(hwnd, sb, 128);
        if (sb.ToString() == "_Application" || sb.ToString() == "CabinetWClass" || sb.ToString() == "XLMAIN")
        {
            lParam = hwnd;
            return false;
        }
        return true;
    }

    private static bool WindowEnumChild(int hwnd, ref int lParam)
    {
        // Same search as WindowEnum, but matching only the _Application class.
        StringBuilder sb = new StringBuilder(128);
        GetClassName(hwnd, sb, 128);
        if (sb.ToString() == "_Application")
        {
            lParam = hwnd;
            return false;
        }
        return true;
    }
    #endregion
    #endregion
}
