using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Extensibility;
using Microsoft.Vbe.Interop;
using VBACodeAssistantPro;
using Xunit;

/// <summary>
/// The editor's part, once for every test (the add-in keeps one editor for its life): the
/// stand-in Excel with a workbook whose project holds a module, the add-in loaded into its editor
/// as the editor loads it. The add-in's data folder is a fresh temporary one.
/// </summary>
public sealed class EditorHost
{
    internal readonly Microsoft.Office.Interop.Excel.Application Excel;
    internal readonly VBE Vbe;
    internal readonly VBComponent Module;
    internal readonly Connect Connect = new Connect();
    private Array custom = new object[0];

    public EditorHost()
    {
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), "vbaca-tests-" + Guid.NewGuid()));
        Excel = new Microsoft.Office.Interop.Excel.Application();
        Vbe = Excel.VBE;
        var book = Excel.Workbooks.Add();
        Module = book.VBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_StdModule);
        Module.CodeModule.AddFromString("Option Explicit\r\n\r\nSub 汇总数据A()\r\n    Dim total As Long\r\nEnd Sub\r\n\r\nFunction AddTax(ByVal price As Double) As Double\r\n    AddTax = price * 1.13\r\nEnd Function\r\n\r\nSub AddRow()\r\nEnd Sub");
        Module.Activate();
        Load();
    }

    /// <summary>OnConnection then OnStartupComplete, and the deferred start run through the message loop.</summary>
    internal void Load()
    {
        Connect.OnConnection(Vbe, ext_ConnectMode.ext_cm_Startup, Vbe.Addins.Add("VBACodeAssistantPro.Connect", "add-in"), ref custom);
        Connect.OnStartupComplete(ref custom);
        Pump(() => TreeNodeHelper.Instance.IsCompleted && ExcelHelper.InputList != null);
    }

    /// <summary>A library with no rows, whose row ids start at 1 again, loaded into the tree.</summary>
    internal void EmptyLibrary()
    {
        TreeNodeHelper.Instance.NodeDB.ExecuteCommand("DELETE FROM NodeTable; DELETE FROM sqlite_sequence");
        TreeNodeHelper.Instance.BindingNodeTable2DList();
    }

    internal void Unload() => Connect.OnDisconnection(ext_DisconnectMode.ext_dm_UserClosed, ref custom);

    /// <summary>Runs the message loop until the condition holds, or five seconds pass.</summary>
    internal static void Pump(Func<bool> until)
    {
        var end = DateTime.Now.AddSeconds(5);
        do
        {
            Application.DoEvents();
        } while (!until() && DateTime.Now < end);
    }

    internal object Call(string method) => typeof(Connect).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).Invoke(Connect, null);
}

[CollectionDefinition("editor")]
public sealed class EditorCollection : ICollectionFixture<EditorHost>
{
}

/// <summary>The user at the screen: answers each dialog the code opens and keeps what it said.</summary>
internal static class Dialogs
{
    internal static List<string> Answer(Action action, string typed = null)
    {
        var shown = new List<string>();
        var timer = new Timer { Interval = 50 };
        timer.Tick += (s, e) =>
        {
            foreach (var form in Application.OpenForms.Cast<Form>().ToList())
            {
                if (form.GetType().Name == "MessageBoxForm")
                {
                    shown.Add((string)form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form));
                    form.Close();
                }
                else if (form.GetType().Name == "DialogForm")
                {
                    shown.Add(form.Text);
                    Descendants(form).OfType<ComboBox>().Last(c => c.GetType() == typeof(ComboBox)).Text = typed;
                    Descendants(form).OfType<Button>().Single(b => b.Text == "Open").PerformClick();
                }
                else if (form.GetType() == typeof(Form) && form.AcceptButton != null)
                {
                    shown.Add(form.Text);
                    var box = form.Controls.OfType<TextBox>().First();
                    box.Text = typed ?? string.Empty;
                    form.AcceptButton.PerformClick();
                }
            }
        };
        timer.Start();
        try
        {
            action();
        }
        finally
        {
            timer.Dispose();
        }
        return shown;
    }

    private static IEnumerable<Control> Descendants(Control control) => control.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(Descendants(c)));
}
