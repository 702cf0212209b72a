Imports System.IO

' Short example of UserFormDesigner on the stand-in Excel and VBA editor (stubs/): builds a UserForm
' from the laid-out range of Layout.xls, exports the workbook's modules and imports them into
' another workbook. Click OK on the import's message box.
Module Example
    Sub Main()
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        Dim xls = CreateObject("Excel.Application")
        Dim wb = xls.Workbooks.Open(Path.Combine(here, "Layout.xls"))
        wb.Sheets("Layout").Range("A1:D2").Select()
        Dim designer As New UserFormDesigner.UserFormDesigner(here)
        designer.生成新窗体(wb.VBProject)
        For Each label In wb.VBProject.VBComponents.Item("UserForm1").Designer.Controls
            Console.WriteLine("{0}: caption ""{1}"" left {2} top {3} width {4} height {5} tab {6}",
                              label.Name, label.Caption, label.Left, label.Top, label.Width, label.Height, label.TabIndex)
        Next
        wb.VBProject.VBComponents.Add(1).CodeModule.AddFromString("Sub Hello()" & vbCrLf & "    MsgBox ""Hello""" & vbCrLf & "End Sub")
        Dim folder As String = UserFormDesigner.mVBABuild.导出所有模块(wb, wb.VBProject)
        Console.WriteLine("Exported to " & folder & ": " & String.Join(", ", Directory.GetFiles(folder).Select(AddressOf Path.GetFileName)))
        Dim other = xls.Workbooks.Add()
        xls.FolderDialogAnswer = folder
        Console.WriteLine("Imported into " & other.Name & ": " & UserFormDesigner.mVBABuild.从文件夹导入(other, xls.VBE) & " modules")
        For Each component In other.VBProject.VBComponents
            Console.WriteLine("  " & component.Name & " (" & component.CodeModule.CountOfLines & " lines)")
        Next
        designer.Quit()
    End Sub
End Module
