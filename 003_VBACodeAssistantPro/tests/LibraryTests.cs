using System.IO;
using System.Linq;
using VBACodeAssistantPro;
using Xunit;
using CodeType = VBACodeAssistantPro.DBEnum.CodeType;
using NodeType = VBACodeAssistantPro.DBEnum.NodeType;

[Collection("editor")]
public sealed class LibraryTests
{
    private const string Root = "ROOT8888-8888-8888-8888-888888888888";
    private readonly EditorHost host;
    private readonly TreeNodeHelper tree = TreeNodeHelper.Instance;

    public LibraryTests(EditorHost host)
    {
        this.host = host;
    }

    private TreeNodeInfo Add(string name, NodeType type, TreeNodeInfo parent, string code = null)
    {
        var node = new TreeNodeInfo { NodeName = name, NodeType = type, ParentID = parent?.NodeID ?? Root, ParentNodePath = parent?.ToString() ?? string.Empty, CodeType = CodeType.statement, CodeContentCache = code };
        Assert.True(tree.AddOrUpdateNode(node, out string msg), msg);
        return node;
    }

    private static string Shape(TreeNodeInfo node) => node.NodeName + (node.NodeType == NodeType.Leaf ? "=" + node.CodeContentCache : "(" + string.Join(",", node.ChildTreeNodes.Select(Shape)) + ")");

    private string Reloaded()
    {
        tree.BindingNodeTable2DList();
        return string.Join(";", tree.DlistAllTreeNodes.Select(Shape));
    }

    [Fact]
    public void TreeEditsAreKeptInTheDatabase()
    {
        var folder = Add("工具", NodeType.RootNode, null);
        var message = Add("消息", NodeType.Leaf, folder, "MsgBox 1");
        var exit = Add("退出", NodeType.Leaf, folder, "Exit Sub");
        Assert.False(tree.AddOrUpdateNode(new TreeNodeInfo { NodeName = "消息", NodeType = NodeType.Leaf, ParentID = folder.NodeID, ParentNodePath = folder.ToString() }, out string clash));
        Assert.Contains("消息", clash);
        Assert.True(tree.RenameNode(folder, "常用", out string msg), msg);
        Assert.Same(message, tree.DicNodePath[@"\常用\消息"]);
        Assert.True(tree.UpdateNode(message, "消息", CodeType.statement, "", "MsgBox 2", false, out msg), msg);
        tree.MoveNode(exit, message);
        Assert.Equal("常用(退出=Exit Sub,消息=MsgBox 2)", Reloaded());
        Assert.True(tree.DeleteNode(tree.DicNodePath[@"\常用\退出"], out msg), msg);
        Assert.Equal("常用(消息=MsgBox 2)", Reloaded());
        Add("另一个", NodeType.Leaf, tree.DlistAllTreeNodes.First(), "Beep");
        tree.DeleteAll();
        Assert.Equal("常用(消息=MsgBox 2)", Reloaded());
        Assert.True(tree.DeleteNode(tree.DicNodePath[@"\常用\消息"], out msg) && tree.DeleteNode(tree.DicNodePath[@"\常用"], out msg), msg);
        Assert.Equal("", Reloaded());
    }
}
