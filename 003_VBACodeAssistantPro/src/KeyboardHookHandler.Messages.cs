/*
 * Intercepts window messages for the VBA editor's code window and acts on them before the editor
 * does. For typed characters, HandleKeyHook can rewrite full-width punctuation to ASCII and
 * auto-close brackets and quotes. It also swallows a closing character typed soon after one was
 * auto-inserted, and pads a typed '&' with a line-continuation underscore. Key presses drive the
 * space panel, smart Tab and whole-line copy/cut. When line numbers are on and a LineNumberForm
 * exists, it also keeps the code window shifted beside that form and in sync with it.
 * AttachToEditorWindow creates that form, and the shared HookActive flag makes messages produced
 * by the handler's own sends pass straight through.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Vbe.Interop;
using VBACodeAssistantPro;
using WIN32;

internal static partial class KeyboardHookHandler
{
    /// <summary>
    /// Returns true once a character has been replaced or swallowed and false to let the message go
    /// on; wParam is rewritten in place so that a mapped punctuation character continues as its
    /// ASCII form.
    /// </summary>
    private static bool HandleKeyHook(IntPtr hWnd, int msg, ref IntPtr wParam, ref IntPtr lParam)
    {
        if (msg == WIN32API.WM_CLOSE)//窗口关闭
        {
            // A closing window is unhooked and the handler returns at once, before the handle is
            // recorded as MainWindowHandle.
            UnhookAll();
            return false;
        }
        MainWindowHandle = hWnd;
        // Re-entry guard: HookActive is raised around SendText and ShowWindow calls below, so the
        // messages they generate pass through untouched instead of triggering auto-insert again.
        if (HookActive) return false;
        bool index;
        // Settings are read once per message; index later records whether the cursor sits in a
        // comment or string.
        bool convertPunctuation = activeWindowInfo.ConvertChinesePunctuation().IsEnabled();
        bool autoQuotes = activeWindowInfo.AutoCloseQuotes().IsEnabled();
        bool autoContinuation = activeWindowInfo.AutoLineContinuation().IsEnabled();
        bool lineNumbers = activeWindowInfo.ShowLineNumbers().IsEnabled();
        index = false;
        DateTime dateTime = DateTime.Now;
        dateTime.ToString("yyyy-MM-dd HH:mm:ss");
        switch (msg)
        {
            case WIN32API.WM_CHAR:
                char mapped = '\0';
                // keyBuffer holds the previous and current raw characters, recorded before any
                // punctuation mapping, so the ')' and '"' checks below can see what was typed just
                // before.
                keyBuffer[0] = keyBuffer[1];
                keyBuffer[1] = (char)(int)wParam;

                if (convertPunctuation)
                {
                    VBEHelper.SelectionContext code = new VBEHelper.SelectionContext(true);
                    index = code.IsInCommentOrString();

                    // Each listed full-width code point maps to its ASCII counterpart; any other
                    // character leaves mapped at '\0' and wParam unchanged.
                    switch ((int)wParam)
                    {
                        case 12290:
                            mapped = '.';
                            break;//句号
                        case 8220:
                        case 8221:
                            mapped = '"';//中文双引号
                            if (!autoQuotes) break;
                            dateTime = DateTime.Now;
                            TimeSpan timeSpan = dateTime.Subtract(startTime);
                            // A full-width double quote typed within 800 ms of the last
                            // auto-insert is swallowed, because the auto-inserted closing quote is
                            // already there.
                            if (timeSpan.TotalMilliseconds < 800)
                            {
                                return true;
                            }
                            break;
                        case 8216:
                        case 8217:
                            mapped = '\'';//中文单引号
                            break;
                        case 12304:
                            mapped = '[';
                            break;//中文方括号
                        case 12305:
                            mapped = ']';
                            break;//中文方括号
                        case 65281:
                            mapped = '!';
                            break;//中文感叹号
                        case 65288:
                            mapped = '(';
                            break;//中文圆括号
                        case 65289:
                            mapped = ')';
                            break;//中文圆括号
                        case 65292:
                            mapped = ',';
                            break;//中文逗号
                        case 65306:
                            mapped = ':';
                            break;//中文冒号
                        case 65307:
                            mapped = ';';
                            break;//中文分号
                    }
                    if (mapped > 0)
                    {
                        // Inside a comment or string the full-width character is kept as typed and
                        // no further processing runs.
                        if (index) return false;
                        wParam = (IntPtr)mapped;
                    }
                }
                char typed;
                typed = (char)(int)wParam;
                switch (typed)
                {
                    case '(':
                        if (!activeWindowInfo.AutoCloseParentheses().IsEnabled()) return false;
                        VBEHelper.SelectionContext context = new VBEHelper.SelectionContext(true);
                        // Auto-closing happens only at the end of the line: any non-blank text
                        // after the cursor leaves '(' alone.
                        if (!context.TextAfterCursor.Trim().Equals(string.Empty))
                        {
                            return false;
                        }
                        // Also skipped when the text before the cursor already ends with the same
                        // string that is sent as the second insert below.
                        if (context.TextBeforeCursor.EndsWith(StringTable.GetString(523246889)))
                        {
                            return false;
                        }
                        // The opening and closing texts are sent with the cursor moved back one
                        // place between them, and startTime marks the insert for the swallow
                        // windows below.
                        HookActive = true;
                        SendText(StringTable.GetString(523246958), hWnd);
                        VBEHelper.SelectionState.MoveCursor(-1);
                        SendText(StringTable.GetString(523246889), hWnd);
                        startTime = DateTime.Now;
                        HookActive = false;
                        return true;
                    case ')':
                        if (!activeWindowInfo.AutoCloseParentheses().IsEnabled()) return false;
                        //检查是否已有
                        if (keyBuffer[0] != ')')
                        {
                            // Unless the previous character was also ')', a ')' within 1000 ms of
                            // an auto-insert is swallowed. Example: '(' at 0 ms then ')' at 400 ms
                            // leaves one ')'; at 1200 ms the typed ')' passes through next to the
                            // inserted one.
                            dateTime = DateTime.Now;
                            TimeSpan timeSpan = dateTime.Subtract(startTime);
                            if (timeSpan.TotalMilliseconds < 1000)
                            {
                                return true;
                            }
                        }
                        break;
                    case '"':
                        if (!activeWindowInfo.AutoCloseQuotes().IsEnabled()) return false;
                        // The quote is swallowed only when the previous character was a quote and
                        // it comes within 1000 ms of an insert, so typing over the auto-inserted
                        // closing quote adds nothing.
                        if (keyBuffer[0] == '"')
                        {
                            dateTime = DateTime.Now;
                            TimeSpan timeSpan = dateTime.Subtract(startTime);
                            if (timeSpan.TotalMilliseconds < 1000)
                            {
                                return true;
                            }
                        }
                        // index may already be set by the punctuation check; otherwise the cursor
                        // position is tested afresh, and inside a comment or string the quote is
                        // typed normally.
                        if (index || new VBEHelper.SelectionContext(true).IsInCommentOrString()) return false;
                        HookActive = true;
                        SendText(StringTable.GetString(523241923), hWnd);
                        VBEHelper.SelectionState.MoveCursor(-1);
                        SendText(StringTable.GetString(523241923), hWnd);
                        startTime = DateTime.Now;
                        HookActive = false;
                        return true;
                    case '[':
                        // Same insert pattern as '(' but without any check of the surrounding
                        // text.
                        if (!activeWindowInfo.AutoCloseBrackets().IsEnabled()) return false;
                        HookActive = true;
                        SendText(StringTable.GetString(523271920), hWnd);
                        VBEHelper.SelectionState.MoveCursor(-1);
                        SendText(StringTable.GetString(523271928), hWnd);
                        startTime = DateTime.Now;
                        HookActive = false;
                        return true;
                    case ']':
                        if (!activeWindowInfo.AutoCloseBrackets().IsEnabled()) return false;
                        dateTime = DateTime.Now;
                        TimeSpan timeSpan1 = dateTime.Subtract(startTime);
                        // startTime is shared by every auto-insert, so a ']' within 1000 ms of any
                        // insert is swallowed, whichever bracket was inserted.
                        if (timeSpan1.TotalMilliseconds < 1000)
                        {
                            return true;
                        }
                        break;
                    case '{':
                        // '{' auto-closes with no setting or context check.
                        HookActive = true;
                        SendText(StringTable.GetString(523241971), hWnd);
                        VBEHelper.SelectionState.MoveCursor(-1);
                        SendText(StringTable.GetString(523241979), hWnd);
                        startTime = DateTime.Now;
                        HookActive = false;
                        return true;
                    case '}':
                        dateTime = DateTime.Now;
                        TimeSpan timeSpan2 = dateTime.Subtract(startTime);
                        // '}' uses the shorter 800 ms window.
                        if (timeSpan2.TotalMilliseconds < 800)
                        {
                            return true;
                        }
                        break;
                }
                // With auto line continuation on, an '&' outside comments, strings and Dim lines
                // is consumed and a padded underscore is sent.
                if (autoContinuation && typed == '&')
                {
                    VBEHelper.SelectionContext code = new VBEHelper.SelectionContext(true);
                    index = code.IsInCommentOrString();
                    if (index) return false;
                    if (code.TextBeforeCursor.Trim().ToLower().StartsWith("dim "))
                    {
                        return false;
                    }
                    String words = code.TextBeforeCursor;
                    string toInsert = "_";
                    // Padding follows the neighbours: text before "x = a" and text after "b" give
                    // " _ ", while text before ending in a space and text after starting with one
                    // give just "_".
                    if (!words.EndsWith(" "))
                    {
                        toInsert = " _";
                    }
                    if (!code.TextAfterCursor.StartsWith(" "))
                    {
                        toInsert = toInsert + " ";
                    }
                    HookActive = true;
                    SendText(toInsert, hWnd);
                    HookActive = false;
                    return true;
                }
                // Characters not consumed above fall through to the line-number handling below.
                break;
            case WIN32API.WM_KEYDOWN:
                if (wParam == (IntPtr)32)//Keys.Space空格键
                {
                    // The space key itself always passes through; ProcessKey runs between
                    // SetRedraw calls and, when it returns true, shows the main panel if it is
                    // hidden.
                    if (AppContext.GetInstance().Settings.SpaceTriggersPanel().IsEnabled())
                    {
                        HookActive = true;
                        SetRedraw(true);
                        bool index2 = WindowHelper.ProcessKey((Keys)(int)wParam);
                        SetRedraw(false);
                        if (index2 && !WindowHelper.GetMainPanel().Visible)
                        {
                            WindowHelper.ShowPanelForKey(Keys.Space);
                        }
                        HookActive = false;
                    }
                    return false;
                }
                if (AppContext.GetInstance().Settings.SmartTab().IsEnabled())
                {
                    // While IsVbeWindowVisible is true the rest of the handler is skipped,
                    // including the Ctrl shortcuts and line-number handling.
                    if (WindowHelper.IsVbeWindowVisible()) return false;
                    if ((int)wParam == (int)Keys.Tab)
                    {
                        VBEHelper.SelectionContext code = new VBEHelper.SelectionContext(true);
                        // Tab with non-blank text on both sides of the cursor is replaced by an
                        // Escape keystroke and swallowed.
                        if (code.TextBeforeCursor.Trim() != string.Empty && code.TextAfterCursor.Trim() != string.Empty)
                        {
                            SendKeys.SendWait("{ESC}");
                            return true;
                        }
                    }
                }

                // Only Ctrl combinations reach the copy/cut switch.
                if (!E8Hook.KeyboardInfo.GetKeyState(Keys.ControlKey).IsPressed) break;
                Keys key;
                key = (Keys)(int)wParam;
                switch (key)
                {
                    case Keys.C:
                        //复制整行
                        if (!AppContext.GetInstance().Settings.WholeLineCopyCut().IsEnabled() || !VBEHelper.SelectionState.IsSelectionEmpty()) break;
                        // With the setting on and nothing selected the whole line is copied;
                        // returning false still lets Ctrl+C reach the editor afterwards, and
                        // Ctrl+X is handled the same way.
                        VBEHelper.GetInstance(null).复制整行();
                        return false;
                    case Keys.X:
                        if (!AppContext.GetInstance().Settings.WholeLineCopyCut().IsEnabled() || !VBEHelper.SelectionState.IsSelectionEmpty()) break;
                        VBEHelper.GetInstance(null).剪切整行();
                        return false;
                }
                break;
        }

        // The window-management cases below run only with line numbers enabled and a form
        // attached.
        if (!lineNumbers || CurrentForm == null) return false;
        switch (msg)
        {
            case WIN32API.WM_MDIACTIVATE:
                // A code window at or left of x=0 is restored and then maximized again.
                if (WIN32API.GetWindowPosition(hWnd).x <= 0)
                {
                    WIN32API.ShowWindow(hWnd, WIN32API.SW_RESTORE);
                    // HookActive is cleared before maximizing so that the position messages this
                    // produces are processed here rather than skipped.
                    HookActive = false;
                    WIN32API.ShowWindow(hWnd, WIN32API.SW_SHOWMAXIMIZED);
                    SetRedraw(false);
                }
                break;
            case WIN32API.WM_WINDOWPOSCHANGING:
                try
                {
                    if (CurrentForm == null) return false;
                    // lParam points to the pending position; writing back with StructureToPtr
                    // changes where the window actually goes.
                    var windowpos = (EditorWindowRect)Marshal.PtrToStructure(lParam, typeof(EditorWindowRect));
                    // A change that neither moves nor sizes (SWP_NOSIZE | SWP_NOMOVE), such as an
                    // activation, is left as it is.
                    if ((windowpos.Flags & 3) == 3) break;
                    int cx1 = windowpos.X;
                    // The window is pushed right by the form width minus 2 and narrowed by the
                    // same amount, so its right edge stays put. Example: X=0, Width=800,
                    // FormWidth=40 gives X=38, Width=762.
                    windowpos.X = LineNumberForm.FormWidth + windowpos.X - 2;
                    windowpos.Width = windowpos.Width - windowpos.X + cx1;
                    // The no-size and no-move bits are cleared so that the adjusted position and
                    // size take effect, and bit 4 is set.
                    windowpos.Flags = windowpos.Flags & ~3u | 4;
                    Marshal.StructureToPtr(windowpos, lParam, true);
                    CurrentForm.Activate();
                }
                catch (Exception ex)
                {
                    FastLogAsync.Log.InfoDebug(ex.ToString());
                }
                break;
            case WIN32API.WM_KEYUP:
            case WIN32API.WM_LBUTTONUP:
                try
                {
                    // After a key release or mouse click, line numbers are redrawn and the
                    // selection synced; failures are ignored so that the message still passes.
                    CurrentForm.RefreshLineNumbers();
                    CurrentForm.SyncSelectionToEditor();
                }
                catch (Exception)
                {
                }
                break;
            case WIN32API.WM_CTLCOLORSCROLLBAR:
                try
                {
                    // Line numbers are resynced with the editor whenever the scroll bar is
                    // repainted.
                    CurrentForm.SyncLineNumbersToEditor();
                }
                catch (Exception)
                {
                }
                break;
        }
        return false;
    }
    /// <summary>
    /// Creates the LineNumberForm for the active code pane, then maximizes the code window beside
    /// it.
    /// </summary>
    internal static void AttachToEditorWindow()//初始化
    {
        IntPtr codeWindow;
        // When GetLicenseInfo returns 0, each call increments a counter; once it passes 50, line
        // numbers are switched off, a message shows for 3500 ms and nothing is attached.
        if (LicenseManager.GetInstance().GetLicenseInfo() == 0)
        {
            if (LicenseManager.GetInstance().GetDelay() > 50)
            {
                AppContext.GetInstance().Settings.ShowLineNumbers().SetEnabled(false);
                SystemHelper.ShowTimedMessage(IntPtr.Zero, "提示", "UI插件正在运行中...", 0, 0, 3500);
                CodeAssistantForm.ClearLog();
                return;
            }
            LicenseManager.GetInstance().SetDelay(LicenseManager.GetInstance().GetDelay() + 1);
        }
        try
        {
            // The MDI client is found by class as a child of the VBE main window, and the code
            // window is then looked up inside it.
            IntPtr mdiClient = WIN32API.FindWindowEx(VBEHelper.GetInstance(null).HWnd, IntPtr.Zero, StringTable.GetString(523288197), string.Empty);
            // A locked project gets no line-number form.
            if (VBEHelper.GetInstance(null).GetActiveVBProject().Protection == vbext_ProjectProtection.vbext_pp_locked)
            {
                return;
            }
            string vbeCaption = string.Empty;
            try
            {
                vbeCaption = VBEHelper.GetInstance(null).GetActiveCodePane().Window.Caption;
            }
            catch (Exception)
            {
                // If reading the active pane's caption fails, the first component's code pane is
                // shown so that the read below can succeed.
                VBEHelper.GetInstance(null).GetActiveVBProject().VBComponents.Item(1).CodeModule.CodePane.Show();
            }
            vbeCaption = VBEHelper.GetInstance(null).GetActiveCodePane().Window.Caption;
            // The code window is matched by both class and pane caption.
            codeWindow = WIN32API.FindWindowEx(mdiClient, IntPtr.Zero, StringTable.GetString(523288076), vbeCaption);

            Thread.Sleep(1);

            CurrentForm = new LineNumberForm(codeWindow);

            Thread.Sleep(1);
            // The form is placed at the top-left, then focus goes back to the code window before
            // it is maximized.
            WIN32API.MoveWindow(CurrentForm.Handle, 0, 0, CurrentForm.Width, CurrentForm.Height, true);
            CurrentForm.Activate();
            Thread.Sleep(1);
            WIN32API.SetFocus(codeWindow);
            WIN32API.ShowWindow(codeWindow, WIN32API.SW_SHOWMAXIMIZED);
        }
        catch (Exception e)
        {
            // Failures are logged and not rethrown.
            FastLogAsync.Log.Info(e.ToString());
        }
    }
}
