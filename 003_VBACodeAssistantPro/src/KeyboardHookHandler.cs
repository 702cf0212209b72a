using System;
using System.Windows.Forms;
using VBACodeAssistantPro;
using WIN32;

internal static partial class KeyboardHookHandler
{
    internal struct EditorWindowRect
    {
        internal IntPtr Hwnd;
        internal IntPtr HwndOwner;
        internal int X;
        internal int Y;
        internal int Width;
        internal int Height;
        internal uint Flags;
    }

    private static readonly int gwlStyle;

    private static WindowRestorer hookManager;

    internal static bool HookActive;

    private static DateTime startTime;

    private static char[] keyBuffer;

    private static AppSettings activeWindowInfo;

    internal static LineNumberForm CurrentForm;

    private static int pendingCount;

    internal static IntPtr MainWindowHandle;

    internal static IntPtr EditorWindowHandle;

    private static bool keysSent;

    static KeyboardHookHandler()
    {
        KeyboardHookHandler.gwlStyle = -16;
        KeyboardHookHandler.hookManager = new WindowRestorer();
        KeyboardHookHandler.startTime = DateTime.Now;
        KeyboardHookHandler.keyBuffer = new char[2];
        KeyboardHookHandler.activeWindowInfo = AppContext.GetInstance().Settings;
        KeyboardHookHandler.CurrentForm = null;
        KeyboardHookHandler.pendingCount = 0;
        KeyboardHookHandler.keysSent = false;
        KeyboardHookHandler.EditorWindowHandle = WIN32API.FindWindowEx(VBEHelper.GetInstance(null).HWnd, IntPtr.Zero, StringTable.GetString(523288197), string.Empty);
        KeyboardHookHandler.hookManager.AddBeforeHandler(new WindowRestorer.MessageHandler(KeyboardHookHandler.HandleKeyHook));
    }

    private static void SendText(string text, IntPtr hwnd)
    {
        char[] array = text.ToCharArray();
        foreach (char c in array)
        {
            WindowNative.SendMessage(hwnd, 258, (int)c, 0);
        }
    }

    internal static void UnhookAll()
    {
        try
        {
            KeyboardHookHandler.hookManager.Detach();
        }
        catch (Exception)
        {
        }
    }

    internal static void Unhook(IntPtr hwnd)
    {
        KeyboardHookHandler.hookManager.RestoreWindow(hwnd);
        KeyboardHookHandler.HookActive = false;
    }

    internal static void OpenDocument()
    {
        if (KeyboardHookHandler.keysSent)
        {
            return;
        }
        VBEHelper.SelectionState.Refresh();
        if (VBEHelper.SelectionState.StartLine != 1)
        {
            VBEHelper.SelectionState.SetStartLine(1);
        }
        WindowNative.Rect caretRect = WindowNative.GetGuiCaretRect();
        KeyboardHookHandler.CurrentForm.SetListTop(caretRect.Top);
        KeyboardHookHandler.keysSent = true;
    }

    internal static void CloseOrRestore()
    {
        if (AppContext.GetInstance().Settings.GetLineNumbers().IsEnabled())
        {
            if (KeyboardHookHandler.CurrentForm != null)
            {
                return;
            }
            try
            {
                KeyboardHookHandler.CurrentForm.Close();
                KeyboardHookHandler.CurrentForm = null;
            }
            catch (Exception)
            {
            }
            VBEHelper.GetInstance(null).GetActiveVBProject();
            WIN32API.ShowWindow(KeyboardHookHandler.MainWindowHandle, 9);
            KeyboardHookHandler.AttachToEditorWindow();
            return;
        }
        if (KeyboardHookHandler.CurrentForm == null)
        {
            return;
        }
        try
        {
            KeyboardHookHandler.CurrentForm.Close();
            KeyboardHookHandler.CurrentForm = null;
        }
        catch (Exception)
        {
        }
        finally
        {
            KeyboardHookHandler.SetRedraw(true);
            try
            {
                VBEHelper.GetInstance(null).GetActiveVBProject();
                WIN32API.ShowWindow(KeyboardHookHandler.MainWindowHandle, 9);
                WIN32API.ShowWindow(KeyboardHookHandler.MainWindowHandle, 3);
            }
            catch (Exception)
            {
            }
            KeyboardHookHandler.SetRedraw(false);
        }
    }

    internal static void SetRedraw(bool suspend)
    {
        try
        {
            if (suspend)
            {
                WindowNative.SendMessage(KeyboardHookHandler.EditorWindowHandle, 11, 0, 0);
            }
            else
            {
                WindowNative.SendMessage(KeyboardHookHandler.EditorWindowHandle, 11, 1, 0);
                WindowNative.RedrawWindow(KeyboardHookHandler.EditorWindowHandle, IntPtr.Zero, IntPtr.Zero, WindowNative.RedrawFlags.Invalidate | WindowNative.RedrawFlags.AllChildren | WindowNative.RedrawFlags.UpdateNow);
            }
        }
        catch (Exception)
        {
        }
    }

    internal static ushort LowWord(uint value)
    {
        return (ushort)(value & 65535u);
    }

    internal static ushort HighWord(uint value)
    {
        return (ushort)(value >> 16);
    }

    internal static byte LowByte(ushort value)
    {
        return (byte)(value & 255);
    }

    internal static byte HighByte(ushort value)
    {
        return (byte)(value >> 8);
    }
}
