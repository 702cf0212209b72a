// Stand-in for the VBA editor's windows: the main window with its menu bar drawn from the command
// bars (a click on a button item is the user's click on that button) and the active code pane's
// code; each code window as the Windows API sees it (the user32 stand-in, native/user32.c), whose
// procedure applies typed characters and keys to its code module. Keys typed in the main window go
// first to the keyboard hook (E8Hook), then as messages to the code window, as on Windows.
using System;
using System.Collections.Generic;
using System.Linq;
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
        static readonly System.Reflection.PropertyInfo noActivation = typeof(Form).GetProperty("ShowWithoutActivation", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);
        readonly VBE vbe;
        readonly MenuStrip menu = new MenuStrip();
        readonly TextBox code = new TextBox { Multiline = true, Dock = DockStyle.Fill, ScrollBars = ScrollBars.Both, WordWrap = false, AcceptsTab = true, Font = new System.Drawing.Font("Monospace", 10), HideSelection = false };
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
            // Windows leaves the keyboard with the code when a window shows without activation; Mono's Form.Show takes it.
            code.LostFocus += (s, e) => BeginInvoke(new Action(() =>
            {
                if (Application.OpenForms.Cast<Form>().Any(f => f.ContainsFocus && (bool)noActivation.GetValue(f, null))) code.Focus();
            }));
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
            using (E8Hook.KeyboardInfo.Press(e.KeyCode, e.Modifiers))
            {
                e.SuppressKeyPress = E8Hook.HookManager.Instance.Deliver(e.KeyCode, e.Modifiers);
                if (!e.SuppressKeyPress) Send(User32.WM_KEYDOWN, (int)e.KeyCode);
            }
            e.Handled = true;
        }

        /// <summary>The character the keyboard typed (through an input method too), as Windows sends it in WM_CHAR.</summary>
        void OnKeyPress(object sender, KeyPressEventArgs e)
        {
            e.Handled = true;
            // With Alt, Windows sends WM_SYSCHAR; Ctrl's control characters type nothing in the code.
            if ((ModifierKeys & Keys.Alt) != 0 || char.IsControl(e.KeyChar) && "\r\b\t".IndexOf(e.KeyChar) < 0) return;
            Send(User32.WM_CHAR, e.KeyChar);
        }

        void Send(int message, int wParam)
        {
            var pane = vbe.ActiveCodePane;
            if (pane == null) return;
            User32.stub_send_message(new IntPtr(pane.Window.HWnd), message, new IntPtr(wParam), IntPtr.Zero);
            ShowActive();
        }

        /// <summary>A click in the code puts the code pane's caret where it landed.</summary>
        void PlaceCaret()
        {
            var pane = vbe.ActiveCodePane;
            if (pane == null) return;
            // Lines are counted in the text: Mono's GetLineFromCharIndex answers one line too many.
            var before = code.Text.Substring(0, code.SelectionStart);
            int line = before.Split('\n').Length, column = before.Length - before.LastIndexOf('\n');
            pane.SetSelection(line, column, line, column);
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
