/*
 * Turns key combinations into editor actions through one keyboard hook. InstallHook registers
 * KeyboardProc with the shared HookManager unless isDisabled is set, and UninstallHook removes it.
 * For each key, KeyboardProc clears HookManager.Instance.bKillKey, reads the modifier states and
 * walks an ordered chain of checks. A matching branch sets bKillKey when it consumes the key, then
 * calls a VBEHelper, WindowHelper, Connect or settings action. Most combinations act only while
 * the editor's main window is active, and several depend on switches in AppContext settings.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using E8Hook;
using VBACodeAssistantPro;

internal sealed class ShortcutHandler
{
    private bool enterToggle = true;

    private bool tabPressed;

    internal static bool isDisabled = false;

    /// <summary>
    /// Set by other code to skip the next keystroke entirely; KeyboardProc clears it, and the
    /// editor's LastToken, on that keystroke.
    /// </summary>
    public bool suppressNextKey;

    internal static long tabInterval;

    internal static long lastTabTick;

    private Timer timer = new Timer();

    /// <summary>
    /// The single instance, created by the static constructor; the private constructor stops other
    /// code from making a second one.
    /// </summary>
    private readonly static ShortcutHandler instance;

    static ShortcutHandler()
    {
        ShortcutHandler.instance = new ShortcutHandler();
    }

    private ShortcutHandler()
    {
    }

    internal static ShortcutHandler GetInstance()
    {
        return ShortcutHandler.instance;
    }

    internal void InstallHook()
    {
        if (ShortcutHandler.isDisabled)
        {
            return;
        }
        HookManager.Instance.RegisterHook(HookType.WH_KEYBOARD, new CustomHookProc.HookProcHandler(this.KeyboardProc));
    }

    internal void UninstallHook()
    {
        try
        {
            // Any failure while unregistering is ignored, so the caller carries on.
            HookManager.Instance.Unregister(HookType.WH_KEYBOARD);
        }
        catch (Exception)
        {
        }
    }

    [DllImport("user32.dll", EntryPoint = "SendMessage")]
    public static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

    private void KeyboardProc(int code, IntPtr wParam, IntPtr lParam)
    {
        // Only code 0 is handled; keys reported with any other code are left alone.
        if (code == 0)
        {
            // Cleared first, so a key counts as consumed only when a branch below sets the flag
            // again.
            HookManager.Instance.bKillKey = false;
            if ((int)wParam == 122)
            {
                return;
            }
            if (this.suppressNextKey)
            {
                this.suppressNextKey = false;
                VBEHelper.EditorState.LastToken = string.Empty;
                return;
            }
            KeyStateInfo keyState;
            KeyStateInfo ctrl = KeyboardInfo.GetKeyState(Keys.ControlKey);
            KeyStateInfo keyUp = KeyboardInfo.GetKeyState(Keys.ShiftKey);
            KeyStateInfo alt = KeyboardInfo.GetKeyState(Keys.Alt);
            // Bit 30 of lParam is set when the key was already down, as in auto-repeat. Such
            // repeats stop here whether or not the editor is active.
            if ((lParam.ToInt64() & 1073741824L) > 0L)
            {
                if (WindowNative.GetActiveWindow() != (IntPtr)VBEHelper.GetInstance(null).MainWindow.HWnd)
                {
                    return;
                }
                return;
            }
            Keys keys = (Keys)(int)wParam;
            keyState = KeyboardInfo.GetKeyState(keys);
            if (!keyState.IsPressed)
            {
                return;
            }
            // Ctrl is checked first, so a Ctrl+Alt combination takes the Ctrl branch and skips the
            // Alt+0 and Alt+F6 actions below.
            if (ctrl.IsPressed)
            {
                if ((int)wParam == 187)
                {
                    return;
                }
            }
            else if (alt.IsPressed)
            {
                Keys key1 = (Keys)(int)wParam;
                if (key1 == Keys.D0 || key1 == Keys.NumPad0)
                {
                    HookManager.Instance.bKillKey = true;
                    ExcelHost.ActivateMainWindow();
                    return;
                }
                if (key1 == Keys.F6)
                {
                    // Alt+F6 acts only when the TopMostShortcut setting is on; with it off,
                    // nothing happens and the key is not consumed.
                    if (AppContext.GetInstance().Settings.TopMostShortcut().IsEnabled())
                    {
                        HookManager.Instance.bKillKey = true;
                        VBEHelper.GetInstance(null).VBE设置置顶(true, true);
                    }
                    return;
                }
            }
            else if (keys == Keys.F6 && AppContext.GetInstance().Settings.TopMostShortcut().IsEnabled())
            {
                // Plain F6 calls VBE取消置顶 and then sends two key strings from the string table.
                // Unlike Alt+F6, it does not return, so the checks below still run for F6.
                HookManager.Instance.bKillKey = true;
                VBEHelper.GetInstance(null).VBE取消置顶();
                SendKeys.SendWait(StringTable.bir(523243889));
                SendKeys.SendWait(StringTable.bir(523243877));
            }
            // Everything below acts only while the editor's main window is active, so the same
            // keys typed in any other window are left alone.
            if (WindowNative.GetActiveWindow() != (IntPtr)VBEHelper.GetInstance(null).MainWindow.HWnd)
            {
                return;
            }
            KeyboardInfo.GetKeyState(Keys.Tab);
            KeyStateInfo keyState2 = KeyboardInfo.GetKeyState(Keys.Return);
            if (alt.IsPressed && keys == Keys.D1)
            {
                this.ReloadManager();
                HookManager.Instance.bKillKey = true;
                return;
            }
            if (alt.IsPressed && keys == Keys.D2)
            {
                HookManager.Instance.bKillKey = true;
                this.ShowManager();
                return;
            }
            // Alt+D opens the code compressor on the procedure at the caret.
            if (alt.IsPressed && keys == Keys.D)
            {
                HookManager.Instance.bKillKey = true;
                WindowHelper.ShowCompressorForm();
                return;
            }
            // Tilde handling runs in this order. With Shift held, nothing happens. With Ctrl, it
            // flips the CtrlTildeSwitch setting. With Alt, it refreshes the code manager if
            // RefreshManagerShortcut is on. Otherwise, if TildeShowsPanel is on, it hides a shown
            // main panel, or shows it and toggles its pinned state.
            if (keys == Keys.Oemtilde)
            {
                if (keyUp.IsPressed)
                {
                    return;
                }
                keyState = KeyboardInfo.GetKeyState(Keys.ControlKey);
                if (keyState.IsPressed)
                {
                    HookManager.Instance.bKillKey = true;
                    // Each press flips the setting: off becomes on with one tooltip message, and
                    // on becomes off with the other.
                    if (!AppContext.GetInstance().Settings.CtrlTildeSwitch().IsEnabled())
                    {
                        AppContext.GetInstance().Settings.CtrlTildeSwitch().SetEnabled(true);
                        FrmToolTip.ShowMsg(StringTable.bir(523243674));
                        return;
                    }
                    AppContext.GetInstance().Settings.CtrlTildeSwitch().SetEnabled(false);
                    FrmToolTip.ShowMsg(StringTable.bir(523243707));
                    return;
                }
                keyState = KeyboardInfo.GetKeyState(Keys.Oemtilde);
                if (!keyState.IsPressed)
                {
                    return;
                }
                if (alt.IsPressed)
                {
                    if (AppContext.GetInstance().Settings.RefreshManagerShortcut().IsEnabled())
                    {
                        HookManager.Instance.bKillKey = true;
                        Connect.instance.RefreshCodeManager();
                        return;
                    }
                    return;
                }
                if (!AppContext.GetInstance().Settings.TildeShowsPanel().IsEnabled())
                {
                    HookManager.Instance.bKillKey = false;
                    return;
                }
                if (WindowHelper.GetMainPanel().Visible)
                {
                    HookManager.Instance.bKillKey = true;
                    WindowHelper.GetMainPanel().Hide();
                    return;
                }
                HookManager.Instance.bKillKey = true;
                // The panel is hidden at this point, because the visible case returned above, so
                // it is always shown before its pinned state is toggled.
                if (!WindowHelper.GetMainPanel().Visible)
                {
                    WindowHelper.ShowPanelForKey(keys);
                }
                WindowHelper.GetMainPanel().TogglePinned();
                return;
            }
            // Shift+Enter flips enterToggle and calls 回车换行; the Enter key is not marked as
            // consumed here.
            if (keyUp.IsPressed && keys == Keys.Return)
            {
                keyState = KeyboardInfo.GetKeyState(Keys.Return);
                if (!keyState.IsPressed)
                {
                    return;
                }
                this.enterToggle = !this.enterToggle;
                VBEHelper.GetInstance(null).回车换行();
                return;
            }
            if (alt.IsPressed && keys == Keys.L)
            {
                keyState = KeyboardInfo.GetKeyState(Keys.L);
                if (!keyState.IsPressed)
                {
                    return;
                }
                HookManager.Instance.bKillKey = true;
                try
                {
                    VBEHelper.GetInstance(null).字符串拼接();
                }
                catch (Exception)
                {
                }
                return;
            }
            // For other keys, the Ctrl and Alt actions run first and do not return. Any Alt or
            // Shift then ends handling, while Ctrl-only keys fall through to the panel and Enter
            // checks. Example: Ctrl+minus runs 整行删除 and is then also passed to a shown panel's
            // HandlePanelKey.
            if (keys != Keys.Tab)
            {
                keyState = KeyboardInfo.GetKeyState(keys);
                if (keyState.IsPressed)
                {
                    if (ctrl.IsPressed)
                    {
                        switch (keys)
                        {
                            case Keys.Subtract:
                            case Keys.OemMinus:
                                {
                                    HookManager.Instance.bKillKey = true;
                                    VBEHelper.GetInstance(null).整行删除();
                                    break;
                                }
                            default:
                                {
                                    if (keys == Keys.OemPipe)
                                    {
                                        HookManager.Instance.bKillKey = true;
                                        VBEHelper.GetInstance(null).整行注释();
                                    }
                                    break;
                                }
                        }
                    }
                    else if (alt.IsPressed)
                    {
                        switch (keys)
                        {
                            case Keys.Subtract:
                            case Keys.OemMinus:
                                {
                                    HookManager.Instance.bKillKey = true;
                                    VBEHelper.GetInstance(null).删除空行();
                                    break;
                                }
                            case Keys.X:
                                {
                                    HookManager.Instance.bKillKey = true;
                                    VBEHelper.GetInstance(null).剪切整行();
                                    break;
                                }
                            case Keys.C:
                                {
                                    HookManager.Instance.bKillKey = true;
                                    VBEHelper.GetInstance(null).复制整行();
                                    break;
                                }
                        }
                    }
                    if (alt.IsPressed || keyUp.IsPressed)
                    {
                        return;
                    }
                    if (WindowHelper.GetMainPanel().Visible)
                    {
                        WindowHelper.GetMainPanel().HandlePanelKey(keys);
                        return;
                    }
                    // keyState2 is the Return state read earlier, so with EnterShowsPanel on, this
                    // runs only while Return is also held.
                    if (AppContext.GetInstance().Settings.EnterShowsPanel().IsEnabled() && keyState2.IsPressed)
                    {
                        WindowHelper.ProcessKey(keys);
                    }
                    // Reset after any plain key that gets this far, so the next Shift+Enter flips
                    // it from true.
                    this.enterToggle = true;
                }
            }
            else
            {
                if (!AppContext.GetInstance().Settings.TabShortcuts().IsEnabled())
                {
                    return;
                }
                if (WindowHelper.GetMainPanel().Visible)
                {
                    WindowHelper.GetMainPanel().HandlePanelKey(keys);
                    return;
                }
                // Double-Tab timing: the first Tab records the tick and sets tabPressed, with an
                // interval of 0, and a later Tab measures the gap. Presses at ticks 1000 and 1200
                // give 200 ms, which is under 300, so they trigger 函数过程排版 and clear tabPressed,
                // and the next Tab starts a new pair. A gap of 300 ms or more does nothing but
                // becomes the new starting tick.
                if (this.tabPressed)
                {
                    ShortcutHandler.tabInterval = Environment.TickCount - ShortcutHandler.lastTabTick;
                    ShortcutHandler.lastTabTick = Environment.TickCount;
                }
                else
                {
                    this.tabPressed = true;
                    ShortcutHandler.tabInterval = 0L;
                    ShortcutHandler.lastTabTick = Environment.TickCount;
                }
                if (ShortcutHandler.tabInterval > 0L && ShortcutHandler.tabInterval < 300L)
                {
                    // With ReformatAfterReplace off, tabPressed stays set, so each Tab is timed
                    // from the one before.
                    if (!AppContext.GetInstance().Settings.ReformatAfterReplace())
                    {
                        return;
                    }
                    HookManager.Instance.bKillKey = true;
                    this.tabPressed = false;
                    VBEHelper.GetInstance(null).函数过程排版();
                    return;
                }
            }
        }
    }

    private void ReloadManager()
    {
        Connect.instance.ReloadCodeManager();
    }

    private void ShowManager()
    {
        Connect.instance.ShowCodeManager();
    }

    /// <summary>
    /// Passes arg as the single element of an argument array, along with the resource stream and an
    /// empty string, to the editor object's aqp. The returned object is then unboxed to Edition.
    /// </summary>
    internal static Edition InvokeLicenseCheck(string arg)
    {
        object[] obj = new object[1];
        obj[0] = arg;
        return (Edition)AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "", obj);
    }

    public struct Bounds
    {
        public int Left;

        public int Top;

        public int Right;

        public int Bottom;

        public int Reserved;
    }

    /// <summary>
    /// Each edition from Professional up is its own bit, so editions combine with |; for example,
    /// Finance | Education is 12. None and Free are both 0, so they are the same value and name no
    /// bit.
    /// </summary>
    [Flags]
    internal enum Edition
    {
        None = 0,
        Free = 0,
        Professional = 1,
        Ultimate = 2,
        Finance = 4,
        Education = 8,
        Engineering = 16,
        Manufacturing = 32,
        Commerce = 64,
        HumanResources = 128,
        Other = 32768,
        Standard = 65536,
        FrHGLyTmee = 131072
    }
}
