/*
 * Opens the add-in's dialogs and forms, and drives the code suggestion panel shown at the VBA
 * editor's caret. Dialogs are owned by the VBE main window through WindowHandleWrapper. The
 * compressor form and the suggestion panel are kept in static fields and reused, while other forms
 * are created on each call. The panel paths first call VBE设置置顶(false, true) when VBEHelper.已置顶 is
 * set, store the triggering key, then place the panel under the caret, moving it above when it
 * would leave the screen. ApplyFontToForm sets the configured editor font on a form and all nested
 * controls.
 */
using E8Hook;
using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using VBACodeAssistantPro;
using VBACodeAssistantPro.窗体设计器;
using WIN32;

/// <summary>
/// 公用部分
///  主要用途：
///  主要用于转移响应过程中对象打开特定窗体时特殊处理
/// </summary>
internal static class WindowHelper
{
    #region 定义变量
    internal static bool IsActive;
    private static CodeCompressorForm compressorForm;
    /// <summary>
    /// Handle of the XLMAIN window last looked up by IsVbeWindowVisible; zero if none was found.
    /// </summary>
    internal static IntPtr foundWindow;
    /// <summary>
    /// Created lazily by GetMainPanel; every panel operation below goes through that method.
    /// </summary>
    internal static CodeSuggestForm mainPanel;
    #endregion

    [DllImport("user32.dll")]
    private static extern bool SetWindowPos(int hWnd, int hWndInsertAfter, int X, int Y, int cx, int cy, uint uFlags);

    [DllImport("user32.dll")]
    private static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);

    internal static bool IsVbeWindowVisible()
    {
        // Finds the first top-level window whose class is XLMAIN and reports whether it is
        // visible; a zero handle gives false.
        foundWindow = WIN32API.FindWindowEx(IntPtr.Zero, IntPtr.Zero, "XLMAIN", null);
        return WIN32API.IsWindowVisible(foundWindow);
    
    }

    #region 显示窗口
    internal static void ShowResourceDialog()
    {
        AssemblyMarker editor = AppResources.GetEditor();
        Stream stream = AppResources.GetResourceStream();
        string password = "RESOURCE_PASSWORD";
        editor.Open(stream, password, null);
    }

    internal static void ShowStartupDialog()
    {
        ReferenceSelectorForm adfrm = new ReferenceSelectorForm();
        // openCount is read on the newly created form, so this branch depends on that form's
        // starting value. When it runs, the form is shown modelessly under the VBE window to load
        // references, hidden, and counted before the modal display below.
        if (adfrm.openCount == 1)
        {
            adfrm.TopLevel = true;
            adfrm.Show(new WindowHandleWrapper(VBEHelper.GetInstance(null).MainWindow.HWnd));
            adfrm.LoadReferences();
            adfrm.Refresh();
            adfrm.Visible = false;
            adfrm.openCount = adfrm.openCount + 1;
        }
        adfrm.ShowDialog();
        
    }

    internal static void ShowOptionsDialog()
    {
        OptionsForm frmOptions = new OptionsForm();
        frmOptions.InitializeLayout();
        DialogResult dialogResult = frmOptions.ShowDialog(new WindowHandleWrapper(VBEHelper.GetInstance(null).MainWindow.HWnd));
    }

    /// <summary>
    /// 窗体设计窗口
    /// </summary>
    internal static void ShowFormDesigner()
    {
        // A new designer window is created on every call and made topmost after it is shown.
        Frm窗体生成器 f11 = new Frm窗体生成器();
        f11.Show();
        f11.TopMost = true;
    }

    /// <summary>
    /// 代码压缩窗口: made once and shown again.
    /// </summary>
    internal static void ShowCompressorForm()
    {
        // Recreated when the previous instance is disposed, which happens when a modeless form is
        // closed.
        if (compressorForm == null || compressorForm.IsDisposed)
        {
            compressorForm = new CodeCompressorForm();
        }
        compressorForm.Show(WindowHandleWrapper.GetVbeOwner());
        compressorForm.Activate();
    }

    internal static void ShowConfiguredOptions(bool b)
    {

        OptionsForm frm = new OptionsForm();
        frm.InitializeLayout();
        // Same as ShowOptionsDialog, but switches to the list tab before the modal display.
        frm.SelectListTab();
        DialogResult dialogResult = frm.ShowDialog(new WindowHandleWrapper(VBEHelper.GetInstance(null).MainWindow.HWnd));
    }
    #endregion
    internal static CodeSuggestForm GetMainPanel()
    {
        // Creation is unlocked: the first call creates the panel and later calls return the same
        // one.
        if (mainPanel == null)
        {
            mainPanel = InstanceFactory<CodeSuggestForm>.Create();
        }

        return mainPanel;
    }
    internal static void TryGetMainPanel()
    {
        try
        {
            // Forces creation early. If creation throws, mainPanel stays null and the next
            // GetMainPanel call tries again.
            CodeSuggestForm tempPanel = GetMainPanel();
        }
        catch (Exception ex)
        {
            return;
        }
    }

    internal static void ShowPanelForKey(Keys triggerKey)
    {
        if (VBEHelper.已置顶)
        {
            VBEHelper.GetInstance(null).VBE设置置顶(false, true);
        }
        try
        {
            Microsoft.Vbe.Interop.VBProject vBProject = null;

            // GetVBProject is called with null and any exception is ignored, so the panel is still
            // shown if that call fails.
            VbeProjectWatcher.ExcelState.GetVBProject(vBProject);
        }
        catch (Exception ex)
        {
        }
        GetMainPanel().SetLastKey(triggerKey);
        ShowMainPanel();
    }

    internal static void ShowMainPanel()
    {
        // Unlike in ShowPanelForKey, an exception here is not caught and stops the panel from
        // showing.
        VbeProjectWatcher.ExcelState.GetVBProject((Microsoft.Vbe.Interop.VBProject)null);

        if (VBEHelper.已置顶)
        {
            VBEHelper.GetInstance(null).VBE设置置顶(false, true);
        }

        GetMainPanel().Show(WindowHandleWrapper.GetVbeOwner());
        Point caret = WindowNative.GetCaretBottomLeft();
        // The panel is shown first, then moved to the caret's bottom-left corner as corrected by
        // FitToScreen, and only then does the search run on the current input.
        GetMainPanel().Location = FitToScreen(caret);
        GetMainPanel().SearchFromInput();
    }

    private static Point FitToScreen(Point location)
    {
        Screen screen = Screen.FromHandle((IntPtr)VBEHelper.GetInstance(null).MainWindow.HWnd);
        int bottom = screen.Bounds.Top + screen.Bounds.Height;
        // Only Y changes. If the panel would run past the bottom of the screen holding the VBE
        // window, it is placed 2 pixels above the caret's top. Example: with screen bottom 1080,
        // caret bottom 1000 and panel height 200, 1200 > 1080, so with caret top 982 Y becomes
        // 780.
        if (location.Y + GetMainPanel().Height > bottom)
        {
            location.Y = WindowNative.GetCaretTopLeft().Y - GetMainPanel().Height - 2;
        }
        return location;
    }

    internal static bool ProcessKey(Keys key)
    {
        GetMainPanel().SetLastKey(key);
        // Returns whether the panel ended up visible.
        return TryShowPanel();
    }

    internal static bool TryShowPanel()
    {
        if (VBEHelper.已置顶)
        {
            VBEHelper.GetInstance(null).VBE设置置顶(false, true);
        }
        // UpdateCandidates with an empty string decides whether there is anything to show; false
        // hides the panel and returns false.
        if (GetMainPanel().UpdateCandidates(string.Empty))
        {
            GetMainPanel().MoveOffscreen();
            GetMainPanel().HidePending = false;
            // If Return is held down at this moment, HookManager.Instance.bKillKey is set.
            if (KeyboardInfo.GetKeyState(System.Windows.Forms.Keys.Return).IsPressed)
            {
                HookManager.Instance.bKillKey = true;
            }
            Point caret = WindowNative.GetCaretBottomLeft();
            GetMainPanel().Location = FitToScreen(caret);
            GetMainPanel().Show();
            GetMainPanel().Visible = true;
            // The detail view is refreshed only when the ShowDetail setting is on.
            if (AppContext.GetInstance().Settings.ShowDetail().GetValue())
            {
                GetMainPanel().UpdateDetail();
            }
            GetMainPanel().TopLevel = true;
            return true;
        }
        GetMainPanel().Visible = false;
        return false;
    }

    #region 设置窗体的显示与置顶
    private static void SetFormForInput(System.Windows.Forms.Form aForm)
    {
        // The form's current bounds are passed to SetWindowPos, so its position and size stay as
        // they are.
        ShowWindow(aForm.Handle, 4);
        SetWindowPos(aForm.Handle.ToInt32(), -1, aForm.Left, aForm.Top, aForm.Width, aForm.Height, 16u);
    }
    #endregion
    #region VBA样式窗体
    //生成VBA样式窗体
    public static void ApplyFontToForm(System.Windows.Forms.Form iForm)
    {
        // With auto-scaling off, the form does not resize itself when its font changes below.
        iForm.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;

        // Only the font family comes from the EditorFont setting; the form keeps its own font
        // size.
        iForm.Font = new Font(AppContext.GetInstance().Settings.EditorFont().GetValue(), iForm.Font.Size);

        foreach (System.Windows.Forms.Control tControl in iForm.Controls)
        {
            SetSubStyle(tControl);
        }
    }

    /// <summary>
    /// 窗体生成方法
    /// </summary>
    /// <param name="iControl"></param>
    private static void SetSubStyle(System.Windows.Forms.Control iControl)
    {
        // Each control gets a new Font with the configured family and its own size, in regular
        // style because no style is passed. Children are handled recursively, depth first.
        iControl.Font = new Font(AppContext.GetInstance().Settings.EditorFont().GetValue(), iControl.Font.Size);

        if (iControl.Controls.Count > 0)
        {
            foreach (System.Windows.Forms.Control tControl in iControl.Controls)
            {
                SetSubStyle(tControl);
            }
        }
    }
    #endregion
}
