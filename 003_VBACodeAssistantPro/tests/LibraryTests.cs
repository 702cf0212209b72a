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
        host.EmptyLibrary();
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
        Assert.True(tree.UpdateNode(message, "提示", CodeType.statement, "", "MsgBox 2", false, out msg), msg);
        Assert.Same(message, tree.DicNodePath[@"\常用\提示"]);
        tree.MoveNode(exit, message);
        Assert.Equal("常用(退出=Exit Sub,提示=MsgBox 2)", Reloaded());
        Assert.True(tree.DeleteNode(tree.DicNodePath[@"\常用\退出"], out msg), msg);
        Assert.Equal("常用(提示=MsgBox 2)", Reloaded());
        var temporary = Add("临时", NodeType.RootNode, null);
        Add("项", NodeType.Leaf, temporary, "Beep");
        Assert.True(tree.DeleteNode(temporary, out msg), msg);
        Assert.False(tree.DicNodePath.ContainsKey(@"\临时\项"));
        Assert.Empty(tree.NodeDB.Queryable<NodeTable>().Where(t => t.NodeName == "项").ToList());
        Add("另一个", NodeType.Leaf, tree.DlistAllTreeNodes.First(), "Beep");
        tree.DeleteAll();
        Assert.Equal("常用(提示=MsgBox 2)", Reloaded());
    }
}

[Collection("editor")]
public sealed class ExcelAndBackupTests
{
    private readonly EditorHost host;

    public ExcelAndBackupTests(EditorHost host)
    {
        this.host = host;
        host.EmptyLibrary();
    }

    private static readonly string[] Headers = { "nodetype", "parentnodepath", "nodename", "codeownership", "codetype", "codecontent", "industrycategory", "codeapplications", "permissiongroup", "description", "tagstring", "demopathorurl", "supportx64", "valid" };

    [Fact]
    public void ImportsALibraryWorkbookIntoTheTree()
    {
        var file = Path.Combine(Path.GetTempPath(), System.Guid.NewGuid() + ".xlsx");
        using (var package = new OfficeOpenXml.ExcelPackage(new FileInfo(file)))
        {
            var sheet = package.Workbook.Worksheets.Add("代码库_测试");
            for (int c = 0; c < Headers.Length; c++) sheet.Cells[1, c + 1].Value = Headers[c];
            object[][] rows =
            {
                new object[] { "RootNode", @"\", "导入", "Private", "text", "", "None", "All", "", "", "", "", "是", "是" },
                new object[] { "LeafNode", @"\导入", "问候", "Private", "statement", "MsgBox \"你好\"", "None", "All", "", "", "", "", "是", "是", "'续" },
                new object[] { "LeafNode", @"\没有", "孤儿", "Private", "statement", "Beep", "None", "All", "", "", "", "", "是", "是" },
            };
            for (int r = 0; r < rows.Length; r++)
                for (int c = 0; c < rows[r].Length; c++) sheet.Cells[r + 2, c + 1].Value = rows[r][c];
            package.Save();
        }
        var models = ExcelHelper.GetInstance().LoadModelsFromFile(file, out int valid, out int invalid, out int total, out string error, false);
        Assert.Equal(3, valid);
        var tree = TreeNodeHelper.Instance;
        Assert.False(tree.AddExcelRows(models, out int success, out int failed, out string msg));
        Assert.Equal((2, 1), (success, failed));
        Assert.Contains("孤儿", msg);
        tree.压缩数据库取消加密保存();
        tree.BindingNodeTable2DList();
        Assert.Equal("MsgBox \"你好\"'续", tree.DicNodePath[@"\导入\问候"].CodeContentCache);
        File.Delete(file);
    }

    [Fact]
    public void ConvertsAnOldFormatWorkbookAndSkipsAnEmptySheet()
    {
        var file = Path.Combine(Path.GetTempPath(), System.Guid.NewGuid() + ".xlsx");
        using (var package = new OfficeOpenXml.ExcelPackage(new FileInfo(file)))
        {
            var sheet = package.Workbook.Worksheets.Add("旧表");
            sheet.Cells[1, 1].Value = "路径";
            sheet.Cells[1, 2].Value = "类型";
            sheet.Cells[2, 1].Value = "udt_代码库";
            sheet.Cells[3, 1].Value = @"udt_代码库\问候";
            sheet.Cells[3, 2].Value = "子程序,sub,子函数,function";
            package.Workbook.Worksheets.Add("代码库_空");
            package.Save();
        }
        var models = ExcelHelper.GetInstance().LoadModelsFromFile(file, out _, out _, out _, out string error, false);
        Assert.Equal(new[] { "非业界通用_旧版", "非业界通用_旧版-子菜单", "非业界通用_旧版", "问候" }, models.Select(m => m.NodeName));
        File.Delete(file);
    }

    [Fact]
    public void ExportIsRefusedToTheUnlicensedAddIn()
    {
        var shown = Dialogs.Answer(CodeLibraryMenu.ExportNodesToExcel);
        Assert.Single(shown);
    }

    [Fact]
    public void HintsAreReadFromTheHintWorkbook()
    {
        var file = AppConstants.DefaultDbDirectory + ExcelHelper.DefaultTableFile;
        using (var package = new OfficeOpenXml.ExcelPackage(new FileInfo(file)))
        {
            var sheet = package.Workbook.Worksheets.Add("提示");
            sheet.Cells[1, 2].Value = "名称";
            sheet.Cells[1, 3].Value = "代码";
            sheet.Cells[2, 2].Value = "ForEach";
            sheet.Cells[2, 3].Value = "For Each x In y\r\nNext";
            sheet.Cells[3, 2].Value = "Fn";
            sheet.Cells[3, 3].Value = "Function F()\r\nEnd Function";
            package.Save();
        }
        ExcelHelper.载入智能提示列表();
        Assert.Equal(new[] { "ForEach", "Fn" }, ExcelHelper.InputList.Select(i => i.GetName()));
        Assert.Equal(new[] { CodeType.statement, CodeType.FunctionOrSub }, ExcelHelper.InputList.Select(i => i.codeType).ToArray());
        File.Delete(file);
    }

    [Fact]
    public void BacksUpTheDatabaseTheAddInOpens()
    {
        // A backup is skipped when one has the database's write time to the second: the database is changed a second on.
        System.Threading.Thread.Sleep(1100);
        Assert.True(TreeNodeHelper.Instance.AddOrUpdateNode(new TreeNodeInfo { NodeName = "新", NodeType = NodeType.RootNode, ParentID = "ROOT8888-8888-8888-8888-888888888888", ParentNodePath = "" }, out _));
        var result = DatabaseBackup.BackupDatabase("测试");
        Assert.StartsWith("备份成功", result);
        var backup = Directory.GetFiles(Path.Combine(AppConstants.AppdataDirectory, "Code8", "DB备份")).Single(f => Path.GetFileName(f).StartsWith("测试"));
        Assert.Equal(new FileInfo(AppConstants.DefaultDbDirectory + "VBA.sqlite").Length, new FileInfo(backup).Length);
    }

    [Fact]
    public void RestoresTheDatabaseFromABackup()
    {
        var tree = TreeNodeHelper.Instance;
        Assert.True(tree.AddOrUpdateNode(new TreeNodeInfo { NodeName = "备份前", NodeType = NodeType.RootNode, ParentID = "ROOT8888-8888-8888-8888-888888888888", ParentNodePath = "" }, out _));
        var backup = Path.Combine(Path.GetTempPath(), System.Guid.NewGuid() + ".db");
        File.WriteAllText(backup, "older file at the chosen path");
        Assert.StartsWith("备份成功", DatabaseBackup.ExportDatabase(backup));
        Assert.True(tree.AddOrUpdateNode(new TreeNodeInfo { NodeName = "备份后", NodeType = NodeType.RootNode, ParentID = "ROOT8888-8888-8888-8888-888888888888", ParentNodePath = "" }, out _));
        var shown = Dialogs.Answer(DatabaseBackup.ImportDatabase, backup);
        Assert.Contains("导入成功", shown);
        Assert.Equal(new[] { "备份前" }, tree.DlistAllTreeNodes.Select(n => n.NodeName));
        File.Delete(backup);
    }
}
