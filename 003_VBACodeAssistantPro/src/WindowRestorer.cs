/*
 * Moves the window-procedure subclass onto a new window and then lays out the line-number form
 * beside it.
 */
using System;
using WIN32;

internal sealed partial class WindowRestorer
{
    internal bool RestoreWindow(IntPtr hWnd)
    {
        // Re-attaching to the current window does nothing and returns false; any other handle
        // returns true even if setup fails.
        if (hWnd == windowHandle) return false;
        Detach();
        windowHandle = hWnd;
        try
        {
            // The previous window procedure is stored in originalWndProc.
            originalWndProc = SetWindowLong(windowHandle, WIN32.WIN32API.GWL_WNDPROC, wndProcCallback);
            if (AppContext.GetInstance().Settings.ShowLineNumbers().IsEnabled())
            {
                if (KeyboardHookHandler.CurrentForm == null)
                {
                    KeyboardHookHandler.AttachToEditorWindow();
                }
                KeyboardHookHandler.SetRedraw(true);
                // HookActive is raised only around the restore, so the hook processes the maximize
                // that follows.
                KeyboardHookHandler.HookActive = true;
                WIN32.WIN32API.ShowWindow(hWnd, WIN32.WIN32API.SW_RESTORE);
                KeyboardHookHandler.HookActive = false;
                WIN32.WIN32API.ShowWindow(hWnd, WIN32.WIN32API.SW_SHOWMAXIMIZED);
                KeyboardHookHandler.SetRedraw(false);
            }
            else
            {
                // With line numbers off, CloseOrRestore is called instead.
                KeyboardHookHandler.CloseOrRestore();
            }
        }
        catch (Exception e)
        {
            FastLogAsync.Log.Info(e.ToString());
        }
        return true;
    }
}
