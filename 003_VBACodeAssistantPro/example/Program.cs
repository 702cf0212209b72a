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

        var window = (Form)Control.FromHandle(new IntPtr(vbe.MainWindow.HWnd));
        window.FormClosing += (s, e) =>
        {
            connect.OnBeginShutdown(ref custom);
            connect.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
        };
        Application.Run(window);
    }
}
