using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using VBACodeAssistantPro;
using Xunit;
using CodeType = VBACodeAssistantPro.DBEnum.CodeType;
using NodeType = VBACodeAssistantPro.DBEnum.NodeType;

[Collection("editor")]
public sealed class MenuTests
{
    private const string Root = "ROOT8888-8888-8888-8888-888888888888";
    private readonly EditorHost host;
    private readonly TreeNodeInfo greeting;

    public MenuTests(EditorHost host)
    {
        this.host = host;
        host.EmptyLibrary();
        var folder = new TreeNodeInfo { NodeName = "工具", NodeType = NodeType.RootNode, ParentID = Root, ParentNodePath = string.Empty };
        Assert.True(TreeNodeHelper.Instance.AddOrUpdateNode(folder, out _));
        greeting = new TreeNodeInfo { NodeName = "问候", NodeType = NodeType.Leaf, ParentID = folder.NodeID, ParentNodePath = folder.ToString(), CodeType = CodeType.statement, CodeContentCache = "MsgBox \"你好\"" };
        Assert.True(TreeNodeHelper.Instance.AddOrUpdateNode(greeting, out _));
        CodeLibraryMenu.LoadResources().Wb_Open();
        host.Module.CodeModule.CodePane.SetSelection(4, 5, 4, 5);
        host.Vbe.MainWindow.SetFocus();
    }

    private string Line(int n) => host.Module.CodeModule[n, 1];

    [Fact]
    public void MiddleClickMenuInsertsTheChosenSnippet()
    {
        typeof(Connect).GetMethod("OnMouseHookEvent", BindingFlags.Instance | BindingFlags.NonPublic)
            .Invoke(host.Connect, new object[] { this, new MouseEventArgs(MouseButtons.Middle, 1, 10, 10, 0) });
        var folder = CodeLibraryMenu.ContextMenu.Items.OfType<ToolStripMenuItem>().Single(i => i.Text.Trim() == "工具");
        folder.ShowDropDown();
        folder.DropDownItems.OfType<ToolStripMenuItem>().Single(i => i.Text.Trim() == "问候").PerformClick();
        Assert.Equal("    MsgBox \"你好\"", Line(4));
        host.Module.CodeModule.DeleteLines(4);
        CodeLibraryMenu.ContextMenu.Close();
    }

    [Fact]
    public void CaretSearchFindsSnippetsByPinyinInitials()
    {
        host.Connect.RefreshCodeManager();
        var popup = CodeLibraryMenu.PopupForm;
        popup.Search("wh");
        popup.Choose();
        Assert.Equal("    MsgBox \"你好\"", Line(4));
        host.Module.CodeModule.DeleteLines(4);
        popup.Search("zz");
        Assert.Empty(popup.Controls.OfType<ListBox>().Single().Items);
    }

    [Fact]
    public void InsertsByCodeTypeAndRefusesModulesUnlicensed()
    {
        var procedure = new TreeNodeInfo { NodeName = "新过程", CodeType = CodeType.FunctionOrSub, CodeContentCache = "Sub 新过程()\r\nEnd Sub" };
        CodeLibraryMenu.InsertCodeIntoModule(procedure);
        Assert.Equal("Sub 新过程()", Line(6));
        host.Module.CodeModule.DeleteLines(6, 2);
        var module = new TreeNodeInfo { NodeName = "工具模块", CodeType = CodeType.StandardModule, CodeContentCache = "Sub A()\r\nEnd Sub" };
        var count = host.Module.Collection.Count;
        Assert.Single(Dialogs.Answer(() => CodeLibraryMenu.InsertCodeIntoModule(module)));
        Assert.Equal(count, host.Module.Collection.Count);
        var text = new TreeNodeInfo { NodeName = "说明", CodeType = CodeType.text, CodeContentCache = "只是文字" };
        CodeLibraryMenu.InsertCodeIntoModule(text);
        Assert.DoesNotContain("只是文字", host.Module.CodeModule[1, host.Module.CodeModule.CountOfLines]);
    }
}
