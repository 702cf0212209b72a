Imports ExcelAppToos

' Short example of ExcelAppToos: wraps the stand-in Excel (stubs/Excel.cs) and runs each job.
Module Example
    Sub Main()
        Dim xls = CreateObject("Excel.Application")
        Dim wb = xls.Workbooks.Add()
        Dim hidden = wb.Sheets.Add()
        hidden.Name = "Hidden"
        hidden.Visible = 0
        Dim app As New ExcelApplication(xls, Process.GetCurrentProcess().Id)
        Console.WriteLine("IsEnable: " & app.IsEnable)
        app.Caption = "Example workbook"
        Console.WriteLine("Caption: " & app.Caption & ", Hwnd: " & app.Hwnd & ", Path: " & app.Path & ", PID: " & app.PID)
        Console.WriteLine("非编辑模式: " & app.非编辑模式)
        app.切换RC样式()
        Console.WriteLine("切换RC样式 -> ReferenceStyle " & xls.ReferenceStyle)
        app.切换A1样式()
        Console.WriteLine("切换A1样式 -> ReferenceStyle " & xls.ReferenceStyle)
        For Each sheet As List(Of String) In app.获取sheets列表(wb.Name)
            Console.WriteLine("获取sheets列表: " & String.Join(", ", sheet))
        Next
        Dim target = IO.Path.Combine(IO.Path.GetTempPath(), "ExcelAppToosExample.xls")
        app.SaveAs(wb.Name, target)
        Console.WriteLine("SaveAs: " & target & " exists: " & IO.File.Exists(target))
        app.Dispose()
        Console.WriteLine("Dispose: done")
    End Sub
End Module
