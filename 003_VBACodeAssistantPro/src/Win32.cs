using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace WIN32
{
    /// <summary>The Windows API entry points and messages the add-in uses on the editor's windows.</summary>
    internal static class WIN32API
    {
        internal const int SW_SHOWMAXIMIZED = 3;
        internal const int SW_RESTORE = 9;
        internal const int GWL_WNDPROC = -4;
        internal const int WM_CLOSE = 0x0010;
        internal const int WM_WINDOWPOSCHANGING = 0x0046;
        internal const int WM_KEYDOWN = 0x0100;
        internal const int WM_KEYUP = 0x0101;
        internal const int WM_CHAR = 0x0102;
        internal const int WM_CTLCOLORSCROLLBAR = 0x0137;
        internal const int WM_LBUTTONUP = 0x0202;
        internal const int WM_MDIACTIVATE = 0x0222;
        internal static readonly IntPtr HWND_TOPMOST = new IntPtr(-1);
        internal static readonly IntPtr HWND_NOTOPMOST = new IntPtr(-2);
        internal const uint SWP_NOSIZE = 0x0001;
        internal const uint SWP_NOMOVE = 0x0002;

        [StructLayout(LayoutKind.Sequential)]
        internal struct POINT
        {
            internal int x;
            internal int y;
        }

        [StructLayout(LayoutKind.Sequential)]
        internal struct RECT
        {
            internal int left, top, right, bottom;
        }

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        internal static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);

        [DllImport("user32.dll")]
        internal static extern bool IsWindowVisible(IntPtr hWnd);

        [DllImport("user32.dll")]
        internal static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);

        [DllImport("user32.dll")]
        internal static extern bool MoveWindow(IntPtr hWnd, int x, int y, int nWidth, int nHeight, bool bRepaint);

        [DllImport("user32.dll")]
        internal static extern IntPtr SetFocus(IntPtr hWnd);

        [DllImport("user32.dll")]
        internal static extern bool SetWindowPos(IntPtr hWnd, IntPtr hWndInsertAfter, int x, int y, int cx, int cy, uint uFlags);

        [DllImport("user32.dll")]
        private static extern bool GetWindowRect(IntPtr hWnd, out RECT rect);

        /// <summary>The window's top-left corner on the screen.</summary>
        internal static POINT GetWindowPosition(IntPtr hWnd)
        {
            GetWindowRect(hWnd, out RECT rect);
            return new POINT { x = rect.left, y = rect.top };
        }
    }
}

/// <summary>A WH_CALLWNDPROCRET hook procedure.</summary>
internal delegate IntPtr CallWndRetProc(int code, IntPtr wParam, IntPtr lParam);

/// <summary>What a WH_CALLWNDPROCRET hook is handed: a message and its result (CWPRETSTRUCT).</summary>
[StructLayout(LayoutKind.Sequential)]
internal struct CWPRETSTRUCT
{
}

/// <summary>The hook entry points of LowLevelHook.</summary>
internal static class HookNativeMethods
{
    [DllImport("user32.dll")]
    internal static extern IntPtr SetWindowsHookEx(int idHook, CallWndRetProc lpfn, IntPtr hMod, uint dwThreadId);

    [DllImport("kernel32.dll")]
    internal static extern uint GetCurrentThreadId();

    [DllImport("user32.dll")]
    internal static extern IntPtr CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);

    [DllImport("user32.dll")]
    internal static extern bool UnhookWindowsHookEx(IntPtr hhk);
}

internal sealed partial class WindowNative
{
    [Flags]
    public enum RedrawFlags : uint
    {
        Invalidate = 0x0001,
        AllChildren = 0x0080,
        UpdateNow = 0x0100
    }

    public enum BinaryType : uint
    {
    }
}

/// <summary>The COM dispatch interface, as AccessibleObjectFromWindow hands it out.</summary>
[ComImport, Guid("00020400-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
internal interface IDispatch
{
}

/// <summary>Excel's window object, as AccessibleObjectFromWindow hands it out.</summary>
[ComImport, Guid("00020893-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
internal interface ExcelWindow
{
}

/// <summary>
/// Subclasses one window: its messages pass through the before-handlers first, and go on to the
/// window's own procedure unless a handler takes them.
/// </summary>
internal sealed partial class WindowRestorer
{
    internal delegate bool MessageHandler(IntPtr hWnd, int msg, ref IntPtr wParam, ref IntPtr lParam);

    private delegate IntPtr WndProc(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

    private IntPtr windowHandle = IntPtr.Zero;

    private IntPtr originalWndProc = IntPtr.Zero;

    private readonly WndProc wndProcCallback;

    private readonly List<MessageHandler> beforeHandlers = new List<MessageHandler>();

    internal WindowRestorer()
    {
        wndProcCallback = Callback;
    }

    [DllImport("user32.dll", EntryPoint = "SetWindowLongPtr")]
    private static extern IntPtr SetWindowLong(IntPtr hWnd, int nIndex, WndProc newProc);

    [DllImport("user32.dll", EntryPoint = "SetWindowLongPtr")]
    private static extern IntPtr SetWindowLong(IntPtr hWnd, int nIndex, IntPtr newProc);

    [DllImport("user32.dll")]
    private static extern IntPtr CallWindowProc(IntPtr previous, IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

    internal void AddBeforeHandler(MessageHandler handler) => beforeHandlers.Add(handler);

    /// <summary>Gives the window back its own procedure.</summary>
    internal void Detach()
    {
        if (windowHandle != IntPtr.Zero && originalWndProc != IntPtr.Zero) SetWindowLong(windowHandle, WIN32.WIN32API.GWL_WNDPROC, originalWndProc);
        windowHandle = IntPtr.Zero;
        originalWndProc = IntPtr.Zero;
    }

    /// <summary>Runs a message through the before-handlers; true when one of them took it.</summary>
    internal bool Dispatch(IntPtr hWnd, int msg, ref IntPtr wParam, ref IntPtr lParam)
    {
        foreach (var handler in beforeHandlers)
        {
            if (handler(hWnd, msg, ref wParam, ref lParam)) return true;
        }
        return false;
    }

    private IntPtr Callback(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam)
    {
        if (Dispatch(hWnd, msg, ref wParam, ref lParam)) return IntPtr.Zero;
        return CallWindowProc(originalWndProc, hWnd, msg, wParam, lParam);
    }
}

/// <summary>The licence provider slot of LicenseManager; what fills it is in the hidden payload.</summary>
internal static class eq
{
    internal sealed class er
    {
    }
}
