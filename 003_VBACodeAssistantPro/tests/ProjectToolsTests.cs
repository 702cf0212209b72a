using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using E8Hook;
using Microsoft.Vbe.Interop;
using VBACodeAssistantPro;
using Xunit;

[Collection("editor")]
public sealed class ProjectToolsTests
{
    private readonly EditorHost host;

    public ProjectToolsTests(EditorHost host)
    {
        this.host = host;
        host.Module.Activate();
        host.Vbe.MainWindow.SetFocus();
    }

    private static T Field<T>(object owner, string name) => (T)owner.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(owner);

    [Fact]
    public void ToolWindowListsFiltersAndJumpsToProcedures()
    {
        var tool = new ToolWindowHost();
        var form = new Form();
        form.Controls.Add(tool);
        form.Show();
        var list = Field<ListBox>(tool, "listBox1");
        EditorHost.Pump(() => list.Items.Count == 3);
        Assert.Equal(new[] { "汇总数据A", "AddTax", "AddRow" }, list.Items.Cast<string>());
        var filter = Field<TextBox>(tool, "textBox1");
        filter.Text = "hz";
        Assert.Equal(new[] { "汇总数据A" }, list.Items.Cast<string>());
        filter.Text = "sja";
        Assert.Equal(new[] { "汇总数据A" }, list.Items.Cast<string>());
        filter.Text = "tax";
        Assert.Equal(new[] { "AddTax" }, list.Items.Cast<string>());
        list.SelectedIndex = 0;
        host.Module.CodeModule.CodePane.GetSelection(out int line, out _, out _, out _);
        Assert.Equal(7, line);
        var code = host.Module.CodeModule;
        code.InsertLines(2, "Dim g As Long");
        var tick = DateTime.Now.AddSeconds(1.5);
        EditorHost.Pump(() => DateTime.Now > tick);
        list.SelectedIndex = -1;
        list.SelectedIndex = 0;
        code.CodePane.GetSelection(out line, out _, out _, out _);
        Assert.Equal(8, line);
        code.CodePane.SetSelection(2, 5, 2, 5);
        code.InsertLines(code.CountOfLines + 1, "Sub Added()\r\nEnd Sub");
        EditorHost.Pump(() => list.Items.Count == 4);
        code.CodePane.GetSelection(out line, out _, out _, out _);
        Assert.Equal(2, line);
        code.DeleteLines(code.CountOfLines - 1, 2);
        code.DeleteLines(2);
        form.Close();
    }

    [Fact]
    public void CompressorLoadsAProcedureAndWritesItBack()
    {
        host.Module.CodeModule.CodePane.SetSelection(8, 1, 8, 1);
        Assert.True(HookManager.Instance.Deliver(Keys.D, Keys.Alt));
        var compressor = Application.OpenForms.OfType<CodeCompressorForm>().Single();
        int end = host.Module.CodeModule.CountOfLines + 1;
        host.Module.CodeModule.InsertLines(end, "Property Get Rate() As Double\r\n    Rate = 1.13\r\nEnd Property");
        host.Module.CodeModule.CodePane.SetSelection(end + 1, 1, end + 1, 1);
        Dialogs.Answer(() => Field<Button>(compressor, "btnInfo").PerformClick());
        Assert.StartsWith("Property Get Rate", Field<Control>(compressor, "txtSource").Text.TrimStart());
        host.Module.CodeModule.DeleteLines(end, 3);
        host.Module.CodeModule.CodePane.SetSelection(8, 1, 8, 1);
        // The renaming patterns are hidden strings: the analyzer reports that it cannot rename.
        Assert.NotEmpty(Dialogs.Answer(() => Field<Button>(compressor, "btnInfo").PerformClick()));
        Assert.StartsWith("Function AddTax", Field<Control>(compressor, "txtSource").Text.TrimStart());
        Assert.Empty(Dialogs.Answer(() => Field<Button>(compressor, "button6").PerformClick()));
        Assert.Equal("    AddTax = price * 1.13", host.Module.CodeModule[8, 1]);
        Field<Control>(compressor, "txtDestination").Text = "\r\nFunction AddTax(ByVal p As Double) As Double\r\n    AddTax = p * 1.13\r\nEnd Function";
        var shown = Dialogs.Answer(() => Field<Button>(compressor, "button6").PerformClick());
        Assert.Contains(StringsConst.msgWriteBackDone, shown);
        Assert.Equal("    AddTax = p * 1.13", host.Module.CodeModule[8, 1]);
        host.Module.CodeModule.ReplaceLine(7, "Function AddTax(ByVal price As Double) As Double");
        host.Module.CodeModule.ReplaceLine(8, "    AddTax = price * 1.13");
        compressor.Close();
    }

    [Fact]
    public void EditorEventsReachTheAddInAndTheSnapshotFollowsTheProject()
    {
        typeof(Connect).GetMethod("ConnectEventsMonitor", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(host.Connect, null);
        var shown = Dialogs.Answer(() => host.Module.Activate());
        VbeEventsMonitor.GetInstance().Dispose();
        Assert.EndsWith(host.Module.Name, Assert.Single(shown));
        Assert.Contains(host.Module.Name, ProjectState.GetSnapshot().ModulesByName.Keys);
        var book = host.Excel.Workbooks.Add();
        book.VBProject.Name = "Other";
        book.VBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_ClassModule).CodeModule.AddFromString("Sub Hello()\r\nEnd Sub");
        var snapshot = ProjectState.GetSnapshot();
        Assert.Equal("Other", snapshot.ProjectName);
        Assert.Equal(new[] { "Hello" }, snapshot.InputItems.Select(i => i.GetName()));
        book.Close();
        host.Module.Collection.Parent.VBE.ActiveVBProject = host.Module.Collection.Parent;
        Assert.Equal(host.Module.Collection.Parent.Name, ProjectState.GetSnapshot().ProjectName);
    }
}
