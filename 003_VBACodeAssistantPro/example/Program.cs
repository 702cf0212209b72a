using System;
using System.Windows.Forms;
using Extensibility;
using Microsoft.Vbe.Interop;

/// <summary>
/// Starts the stand-in VBA editor with a workbook whose project holds a few modules, loads the
/// add-in into it as the editor does (OnConnection, then OnStartupComplete) and runs the editor's
/// window until it is closed, then unloads the add-in.
/// </summary>
internal static class Program
{
    [STAThread]
    private static void Main()
    {
        var excel = new Microsoft.Office.Interop.Excel.Application();
        var book = excel.Workbooks.Add();
        var vbe = excel.VBE;
        var module = book.VBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_StdModule);
        module.CodeModule.AddFromString("Option Explicit\r\n\r\nSub 汇总数据()\r\n    Dim total As Long\r\n    total = 1\r\nEnd Sub\r\n\r\nFunction AddTax(ByVal price As Double) As Double\r\n    AddTax = price * 1.13\r\nEnd Function");
        book.VBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_ClassModule).CodeModule.AddFromString("Public Name As String\r\n\r\nPublic Sub Greet()\r\n    Debug.Print \"Hello \" & Name\r\nEnd Sub");
        module.Activate();

        var addIn = vbe.Addins.Add("VBACodeAssistantPro.Connect", "VBA Code Assistant");
        var connect = new VBACodeAssistantPro.Connect();
        addIn.Object = connect;
        addIn.Connect = true;
        Array custom = new object[0];
        connect.OnConnection(vbe, ext_ConnectMode.ext_cm_Startup, addIn, ref custom);
        connect.OnStartupComplete(ref custom);
        ImportLibrary();

        var window = (Form)Control.FromHandle(new IntPtr(vbe.MainWindow.HWnd));
        window.FormClosing += (s, e) =>
        {
            connect.OnBeginShutdown(ref custom);
            connect.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
        };
        Application.Run(window);
    }

    /// <summary>
    /// Gives the code library some content made for the run, through the add-in's own Excel import:
    /// a folder with two snippets, which the middle-click menu and the caret search then offer.
    /// </summary>
    private static void ImportLibrary()
    {
        while (!VBACodeAssistantPro.TreeNodeHelper.Instance.IsCompleted) Application.DoEvents();
        if (VBACodeAssistantPro.TreeNodeHelper.Instance.DicNodePath.ContainsKey(@"\示例")) return;
        var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "示例代码库.xlsx");
        System.IO.File.Delete(file);
        using (var package = new OfficeOpenXml.ExcelPackage(new System.IO.FileInfo(file)))
        {
            var sheet = package.Workbook.Worksheets.Add("代码库_示例");
            string[][] rows =
            {
                new[] { "nodetype", "parentnodepath", "nodename", "codeownership", "codetype", "codecontent", "industrycategory", "codeapplications", "permissiongroup", "description", "tagstring", "demopathorurl", "supportx64", "valid" },
                new[] { "RootNode", @"\", "示例", "Private", "text", "", "None", "All", "", "", "", "", "是", "是" },
                new[] { "LeafNode", @"\示例", "问候", "Private", "statement", "MsgBox \"你好\"", "None", "All", "", "", "", "", "是", "是" },
                new[] { "LeafNode", @"\示例", "遍历单元格", "Private", "FunctionOrSub", "Sub 遍历单元格()\r\n    Dim c As Range\r\n    For Each c In Selection\r\n        Debug.Print c.Value\r\n    Next\r\nEnd Sub", "None", "All", "", "", "", "", "是", "是" },
            };
            for (int r = 0; r < rows.Length; r++)
                for (int c = 0; c < rows[r].Length; c++) sheet.Cells[r + 1, c + 1].Value = rows[r][c];
            package.Save();
        }
        var models = VBACodeAssistantPro.ExcelHelper.GetInstance().LoadModelsFromFile(file, out _, out _, out _, out _, false);
        VBACodeAssistantPro.TreeNodeHelper.Instance.AddExcelRows(models, out int added, out _, out _);
        VBACodeAssistantPro.TreeNodeHelper.Instance.BindingNodeTable2DList();
        Console.WriteLine("Library: imported " + added + " rows from " + file);
    }
}
