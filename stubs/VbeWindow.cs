// Stand-in for the VBA editor's windows: the main window with its menu bar drawn from the command
// bars (a click on a button item is the user's click on that button) and the active code pane's
// code; each code window as the Windows API sees it (the user32 stand-in, native/user32.c), whose
// procedure applies typed characters and keys to its code module. Keys typed in the main window go
// first to the keyboard hook (E8Hook), then as messages to the code window, as on Windows.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Microsoft.Office.Core;

namespace Microsoft.Vbe.Interop
{
    /// <summary>The host's side of the user32 stand-in.</summary>
    internal static class User32
    {
        internal delegate IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam);

        [DllImport("user32")] internal static extern void stub_register_window(IntPtr hwnd, IntPtr parent, string cls, string title, int x, int y, int w, int h);
        [DllImport("user32")] internal static extern void stub_set_foreground(IntPtr hwnd);
        [DllImport("user32")] internal static extern void stub_set_cursor(int x, int y);
        [DllImport("user32")] internal static extern void stub_set_caret(IntPtr hwnd, int x, int y, int height);
        [DllImport("user32")] internal static extern IntPtr stub_send_message(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam);
        [DllImport("user32", EntryPoint = "SetWindowLongPtr")] internal static extern IntPtr SetWindowProc(IntPtr hwnd, int index, WndProc proc);

        internal const int WM_KEYDOWN = 0x100, WM_CHAR = 0x102;
    }

    internal sealed class EditorForm : Form
    {
        readonly VBE vbe;
        readonly MenuStrip menu = new MenuStrip();
        readonly TextBox code = new TextBox { Multiline = true, Dock = DockStyle.Fill, ScrollBars = ScrollBars.Both, WordWrap = false, Font = new System.Drawing.Font("Monospace", 10), HideSelection = false };
        readonly Timer refresh = new Timer { Interval = 300 };
        CodePane shownPane;
        string shownText;

        internal EditorForm(VBE vbe)
        {
            this.vbe = vbe;
            Width = 900;
            Height = 600;
            Controls.Add(code);
            Controls.Add(menu);
            MainMenuStrip = menu;
            refresh.Tick += (s, e) => ShowActive();
            Shown += (s, e) => { BuildMenu(); refresh.Start(); User32.stub_set_foreground(Handle); };
            Activated += (s, e) => User32.stub_set_foreground(Handle);
            HandleCreated += (s, e) => User32.stub_register_window(Handle, IntPtr.Zero, "wndclass_desked_gsk", vbe.MainWindow.Caption, Left, Top, Width, Height);
            foreach (Control c in new Control[] { this, code }) c.MouseDown += (s, e) => { var p = ((Control)s).PointToScreen(e.Location); User32.stub_set_cursor(p.X, p.Y); User32.stub_set_foreground(Handle); };
            code.MouseUp += (s, e) => PlaceCaret();
            code.KeyDown += OnKeyDown;
            code.KeyPress += OnKeyPress;
        }

        /// <summary>The menu strip as the menu bar now stands; popups fill as they open.</summary>
        internal void BuildMenu()
        {
            menu.Items.Clear();
            var bar = vbe.CommandBars.ActiveMenuBar;
            if (bar == null) return;
            foreach (CommandBarControl control in bar.Controls) menu.Items.Add(Item(control));
        }

        static ToolStripMenuItem Item(CommandBarControl control)
        {
            var item = new ToolStripMenuItem(control.Caption) { Tag = control, Visible = control.Visible, Enabled = control.Enabled };
            if (control is CommandBarPopup popup)
            {
                item.DropDownItems.Add(new ToolStripMenuItem("..."));
                item.DropDownOpening += (s, e) =>
                {
                    item.DropDownItems.Clear();
                    foreach (CommandBarControl child in popup.Controls) item.DropDownItems.Add(Item(child));
                };
            }
            else if (control is CommandBarButton button) item.Click += (s, e) => button.Execute();
            return item;
        }

        /// <summary>A key goes to the keyboard hook first; unless it swallows the key, the code window gets it.</summary>
        void OnKeyDown(object sender, KeyEventArgs e)
        {
            e.SuppressKeyPress = true;
            using (E8Hook.KeyboardInfo.Press(e.KeyCode, e.Modifiers))
            {
                if (E8Hook.HookManager.Instance.Deliver(e.KeyCode, e.Modifiers)) return;
                var pane = vbe.ActiveCodePane;
                if (pane == null) return;
                var window = new IntPtr(pane.Window.HWnd);
                User32.stub_send_message(window, User32.WM_KEYDOWN, new IntPtr((int)e.KeyCode), IntPtr.Zero);
                var ch = KeyChar(e);
                if (ch.HasValue) User32.stub_send_message(window, User32.WM_CHAR, new IntPtr(ch.Value), IntPtr.Zero);
            }
            ShowActive();
        }

        void OnKeyPress(object sender, KeyPressEventArgs e) => e.Handled = true;

        /// <summary>A click in the code puts the code pane's caret where it landed.</summary>
        void PlaceCaret()
        {
            var pane = vbe.ActiveCodePane;
            if (pane == null) return;
            int line = code.GetLineFromCharIndex(code.SelectionStart);
            int column = code.SelectionStart - code.GetFirstCharIndexFromLine(line);
            pane.SetSelection(line + 1, column + 1, line + 1, column + 1);
        }

        /// <summary>The character a key types, as Windows would send it in WM_CHAR.</summary>
        static int? KeyChar(KeyEventArgs e)
        {
            if (e.Control || e.Alt) return null;
            if (e.KeyCode == Keys.Return) return '\r';
            if (e.KeyCode == Keys.Back) return '\b';
            if (e.KeyCode == Keys.Tab) return '\t';
            if (e.KeyCode == Keys.Space) return ' ';
            var text = KeyText(e);
            return text == null ? (int?)null : text[0];
        }

        static string KeyText(KeyEventArgs e)
        {
            var keys = e.KeyCode;
            if (keys >= Keys.A && keys <= Keys.Z) return ((char)(e.Shift ? keys : keys + 32)).ToString();
            if (keys >= Keys.D0 && keys <= Keys.D9) return e.Shift ? ")!@#$%^&*("[(int)(keys - Keys.D0)].ToString() : ((char)keys).ToString();
            switch (keys)
            {
                case Keys.OemPeriod: return e.Shift ? ">" : ".";
                case Keys.Oemcomma: return e.Shift ? "<" : ",";
                case Keys.OemQuotes: return e.Shift ? "\"" : "'";
                case Keys.OemOpenBrackets: return e.Shift ? "{" : "[";
                case Keys.OemCloseBrackets: return e.Shift ? "}" : "]";
                case Keys.OemMinus: return e.Shift ? "_" : "-";
                case Keys.Oemplus: return e.Shift ? "+" : "=";
                case Keys.OemSemicolon: return e.Shift ? ":" : ";";
                case Keys.OemQuestion: return e.Shift ? "?" : "/";
                default: return null;
            }
        }

        void ShowActive()
        {
            var pane = vbe.ActiveCodePane;
            if (pane == null) return;
            var text = pane.CodeModule.AllText;
            if (pane == shownPane && text == shownText) return;
            shownPane = pane;
            shownText = text;
            Text = vbe.MainWindow.Caption + " - [" + pane.Window.Caption + "]";
            code.Text = text;
            pane.GetSelection(out int line, out _, out int endLine, out int endColumn);
            var lines = pane.CodeModule.AllLines;
            int at = 0;
            for (int i = 0; i < Math.Min(endLine - 1, lines.Count); i++) at += lines[i].Length + 2;
            code.SelectionStart = Math.Min(at + endColumn - 1, code.Text.Length);
            code.SelectionLength = 0;
        }
    }

    public partial class CodeModule
    {
        internal string AllText => string.Join("\r\n", AllLines);
    }

    public partial class CodePane
    {
        static readonly Dictionary<IntPtr, CodePane> byWindow = new Dictionary<IntPtr, CodePane>();
        static readonly User32.WndProc procedure = CodeWindowProc;

        /// <summary>The code window as the Windows API knows it: registered, with the procedure that edits its module.</summary>
        internal void RegisterWindow(System.Windows.Forms.Form form)
        {
            byWindow[form.Handle] = this;
            User32.stub_register_window(form.Handle, IntPtr.Zero, "VbaWindow", window.Caption, 0, 0, 600, 400);
            User32.SetWindowProc(form.Handle, -4, procedure);
        }

        /// <summary>Where the caret stands in pixels, for the Windows API's caret queries.</summary>
        void ShowCaret()
        {
            if (window?.Form == null) return;
            User32.stub_set_caret(window.Form.Handle, (endColumn - 1) * 8, (endLine - TopLine) * 16, 16);
        }

        static IntPtr CodeWindowProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam)
        {
            if (!byWindow.TryGetValue(hwnd, out var pane)) return IntPtr.Zero;
            if (msg == User32.WM_CHAR) pane.Type((char)wParam.ToInt32());
            else if (msg == User32.WM_KEYDOWN) pane.Key((Keys)wParam.ToInt32());
            return IntPtr.Zero;
        }

        /// <summary>A typed character, at the caret: a new line on Return, a deletion on Backspace.</summary>
        void Type(char c)
        {
            var lines = CodeModule.AllLines;
            if (lines.Count == 0) lines.Add(string.Empty);
            int line = Math.Min(endLine, lines.Count), column = Math.Min(endColumn, lines[line - 1].Length + 1);
            string text = lines[line - 1];
            if (c == '\r')
            {
                lines[line - 1] = text.Substring(0, column - 1);
                lines.Insert(line, text.Substring(column - 1));
                SetSelection(line + 1, 1, line + 1, 1);
            }
            else if (c == '\b')
            {
                if (column > 1)
                {
                    lines[line - 1] = text.Remove(column - 2, 1);
                    SetSelection(line, column - 1, line, column - 1);
                }
                else if (line > 1)
                {
                    int previous = lines[line - 2].Length;
                    lines[line - 2] += text;
                    lines.RemoveAt(line - 1);
                    SetSelection(line - 1, previous + 1, line - 1, previous + 1);
                }
            }
            else
            {
                string typed = c == '\t' ? "    " : c.ToString();
                lines[line - 1] = text.Insert(column - 1, typed);
                SetSelection(line, column + typed.Length, line, column + typed.Length);
            }
        }

        /// <summary>A key that moves the caret or deletes; keys that type are left to WM_CHAR.</summary>
        void Key(Keys key)
        {
            var lines = CodeModule.AllLines;
            int line = endLine, column = endColumn, length = line <= lines.Count ? lines[line - 1].Length : 0;
            switch (key)
            {
                case Keys.Left: column = Math.Max(column - 1, 1); break;
                case Keys.Right: column = Math.Min(column + 1, length + 1); break;
                case Keys.Up: line = Math.Max(line - 1, 1); break;
                case Keys.Down: line = Math.Min(line + 1, Math.Max(lines.Count, 1)); break;
                case Keys.Home: column = 1; break;
                case Keys.End: column = length + 1; break;
                case Keys.Delete:
                    if (column <= length) lines[line - 1] = lines[line - 1].Remove(column - 1, 1);
                    break;
            }
            SetSelection(line, column, line, column);
        }
    }
}
