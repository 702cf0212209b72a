using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using E8Hook;
using VBACodeAssistantPro;
using Xunit;

/// <summary>Keys as the editor delivers them: to the keyboard hook, then as messages to the code window.</summary>
[Collection("editor")]
public sealed class EditingTests
{
    [DllImport("user32")] private static extern IntPtr stub_send_message(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam);

    private const int WM_KEYDOWN = 0x100, WM_CHAR = 0x102;
    private readonly EditorHost host;
    private readonly Microsoft.Vbe.Interop.CodeModule module;

    public EditingTests(EditorHost host)
    {
        this.host = host;
        module = host.Module.CodeModule;
        host.Vbe.MainWindow.SetFocus();
        EditorHost.Pump(() => KeyboardHookHandler.MainWindowHandle != IntPtr.Zero || Probe());
    }

    /// <summary>True once the code window's messages pass through the add-in (the watcher has hooked it).</summary>
    private bool Probe()
    {
        stub_send_message(Window, 0, IntPtr.Zero, IntPtr.Zero);
        return KeyboardHookHandler.MainWindowHandle == Window;
    }

    private IntPtr Window => new IntPtr(module.CodePane.Window.HWnd);

    /// <summary>A key as the editor delivers it: to the keyboard hook, then, unless swallowed, to the code window.</summary>
    private void Press(Keys key, Keys modifiers, char typed)
    {
        using (KeyboardInfo.Press(key, modifiers))
        {
            if (HookManager.Instance.Deliver(key, modifiers)) return;
            stub_send_message(Window, WM_KEYDOWN, new IntPtr((int)key), IntPtr.Zero);
            if (typed != '\0') stub_send_message(Window, WM_CHAR, new IntPtr(typed), IntPtr.Zero);
        }
    }

    private string Typed(string line, string keys)
    {
        module.InsertLines(4, line);
        module.CodePane.SetSelection(4, line.Length + 1, 4, line.Length + 1);
        foreach (char c in keys) stub_send_message(Window, WM_CHAR, new IntPtr(c), IntPtr.Zero);
        var result = module[4, 1];
        module.DeleteLines(4);
        return result;
    }

    [Fact]
    public void KeystrokesAreRewrittenInTheCodeWindow()
    {
        Assert.Equal("    x = a,b", Typed("    x = a", "，b"));
        Assert.Equal("    x = a _ ", Typed("    x = a", "&"));
        Assert.Equal("    s = \"a&", Typed("    s = \"a", "&"));
        Assert.Equal("    Dim s&", Typed("    Dim s", "&"));
        var setting = AppContext.GetInstance().Settings.ConvertChinesePunctuation();
        setting.SetEnabled(false);
        try
        {
            Assert.Equal("    x = a，", Typed("    x = a", "，"));
            Assert.Equal("    s = \"a\"", Typed("    s = \"a", "\""));
        }
        finally
        {
            setting.SetEnabled(true);
        }
    }

    [Fact]
    public void CtrlCWithNothingSelectedCopiesTheWholeLine()
    {
        module.CodePane.SetSelection(4, 3, 4, 3);
        VBEHelper.SelectionState.Refresh();
        using (KeyboardInfo.Press(Keys.C, Keys.Control))
            stub_send_message(Window, WM_KEYDOWN, new IntPtr((int)Keys.C), IntPtr.Zero);
        Assert.Equal(module[4, 1] + "\r\n", Clipboard.GetText());
    }

    [Fact]
    public void ShortcutsRunTheirEditorActions()
    {
        module.InsertLines(4, "    x = 1");
        module.CodePane.SetSelection(4, 1, 4, 1);
        Assert.True(HookManager.Instance.Deliver(Keys.OemPipe, Keys.Control));
        Assert.Equal("    'x = 1", module[4, 1]);
        HookManager.Instance.Deliver(Keys.OemPipe, Keys.Control);
        Assert.Equal("    x = 1", module[4, 1]);
        module.CodePane.SetSelection(4, 6, 4, 6);
        Press(Keys.Return, Keys.Shift, '\r');
        EditorHost.Pump(() => module[5, 1] != "");
        module.CodePane.GetSelection(out int line, out int column, out _, out _);
        Assert.Equal(("    x = 1", "    ", "    Dim total As Long", 5, 5), (module[4, 1], module[5, 1], module[6, 1], line, column));
        Assert.True(HookManager.Instance.Deliver(Keys.OemMinus, Keys.Alt));
        Assert.Equal(("", "    Dim total As Long"), (module[2, 1], module[5, 1]));
        module.CodePane.SetSelection(4, 1, 4, 1);
        Assert.True(HookManager.Instance.Deliver(Keys.OemMinus, Keys.Control));
        Assert.Equal("    Dim total As Long", module[4, 1]);
    }

    [Fact]
    public void SpaceShowsSuggestionsAndChoosingWritesOne()
    {
        module.InsertLines(4, "    y = Add");
        module.CodePane.SetSelection(4, 12, 4, 12);
        Press(Keys.Space, Keys.None, ' ');
        var panel = WindowHelper.GetMainPanel();
        var items = panel.Controls.OfType<ListBox>().Single().Items.Cast<ExcelHelper.InputItem>().ToList();
        Assert.Equal(new[] { "AddTax", "AddRow" }, items.Select(i => i.GetName()));
        Press(Keys.Down, Keys.None, '\0');
        Press(Keys.Tab, Keys.None, '\t');
        Assert.False(panel.Visible);
        Press(Keys.Z, Keys.None, 'z');
        Assert.Equal("    y = " + items[1].GetContent() + " z", module[4, 1]);
        module.DeleteLines(4);
    }

    [Fact]
    public void CtrlMinusDeletesTheLineClickedInTheEditor()
    {
        var code = Control.FromHandle(new IntPtr(host.Vbe.MainWindow.HWnd)).Controls.OfType<TextBox>().Single();
        EditorHost.Pump(() => code.Text == module[1, module.CountOfLines]);
        code.SelectionStart = code.Text.IndexOf(module[4, 1], StringComparison.Ordinal) + 6;
        typeof(Control).GetMethod("OnMouseUp", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(code, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0) });
        string next = module[5, 1];
        Press(Keys.OemMinus, Keys.Control, '-');
        Assert.Equal(next, module[4, 1]);
        module.InsertLines(4, "    Dim total As Long");
    }

    [Fact]
    public void LineNumberStripIsAttachedToTheCodeWindow()
    {
        EditorHost.Pump(() => KeyboardHookHandler.CurrentForm != null);
        Assert.True(KeyboardHookHandler.CurrentForm.Visible);
        Assert.Equal(99, KeyboardHookHandler.CurrentForm.Controls.OfType<FreeControls.MyListBox>().Single().Items.Count);
    }
}
