Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Vbe.Interop
Imports Xunit

Public Class UserFormDesignerTests
    Implements IDisposable

    Private ReadOnly xls As New Excel.Application
    Private ReadOnly here As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
    Private ReadOnly book As Excel.Workbook = xls.Workbooks.Add()
    Private ReadOnly layout As Excel.Worksheet = book.Sheets(1)

    Public Sub New()
        layout.Range("A1").Value = "姓名"
        layout.Range("B1").Value = 2.0
        layout.Range("A2").Value = "地址"
        layout.Range("B2").Value = 1.0
        layout.Range("B2:C3").Merge()
        layout.Range("A1:C3").Select()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        xls.Quit()
    End Sub

    Private Function Labels() As List(Of MSForms.Control)
        Return CType(book.VBProject.VBComponents.Item("UserForm1").Designer, MSForms.UserForm).Controls.Cast(Of MSForms.Control).ToList()
    End Function

    <Fact>
    Public Sub NewOpensTheSettingsWorkbookOfTheRunningExcel()
        Dim designer As UserFormDesigner = Nothing
        Assert.Empty(Dialogs.Answer(Sub() designer = New UserFormDesigner(here)))
        Assert.Same(xls, designer.ExcelApp)
        Assert.Equal("Border", xls.Workbooks("Database.xls").Sheets("List").Range("B1").Value)
    End Sub

    <Fact>
    Public Sub NewReportsWhenNoExcelRuns()
        xls.Quit()
        Dim shown = Dialogs.Answer(Sub() Assert.Null(New UserFormDesigner(here).ExcelApp))
        Assert.Equal({"Cannot create ActiveX component."}, shown)
    End Sub

    <Fact>
    Public Sub BuildsAFormFromTheSelection()
        Dim designer As New UserFormDesigner(here)
        designer.生成新窗体(book.VBProject)
        Dim form = book.VBProject.VBComponents.Item("UserForm1")
        Assert.Equal(vbext_ComponentType.vbext_ct_MSForm, form.Type)
        Assert.Equal(48 * 3 * 1.5, form.Properties("Width").Value)
        Assert.Equal(15 * 3 + 3 * 6 + 50.0, form.Properties("Height").Value)
        Dim ids = Labels().Where(Function(l) l.Name.StartsWith("Lbl_")).ToList()
        Assert.Equal({"Lbl_2", "Lbl_1"}, ids.Select(Function(l) l.Name))
        Assert.Equal({2, 1}, ids.Select(Function(l) l.TabIndex))
        Dim merged = ids(1)
        Assert.Equal(48 + 20.0, merged.Left)
        Assert.Equal(15 + 6 + 20 - 10.0, merged.Top)
        Assert.Equal(30 + 6.0, merged.Height)
        Assert.Equal(96.0, merged.Width)
        Assert.Equal(1, merged.BorderStyle)
        Dim text = Labels().Single(Function(l) l.Caption = "地址")
        Assert.Equal(15 + 6 + 20.0, text.Top)
        Assert.Equal(48 - 4.0, text.Width)
        Assert.Equal(3, text.TextAlign)
        Assert.Same(form.CodeModule.CodePane, book.VBProject.VBE.ActiveCodePane)
    End Sub

    <Fact>
    Public Sub ReportsARepeatedNumber()
        layout.Range("A3").Value = 2.0
        Dim designer As New UserFormDesigner(here)
        Dim shown = Dialogs.Answer(Sub() designer.生成新窗体(book.VBProject))
        Assert.StartsWith("生成新窗体错误", Assert.Single(shown))
    End Sub

    <Fact>
    Public Sub QuitAndClosingTheSettingsWorkbookRelease()
        Dim designer As New UserFormDesigner(here)
        designer.Quit()
        Assert.Throws(Of System.Runtime.InteropServices.COMException)(Function() xls.Workbooks("Database.xls"))
        designer = New UserFormDesigner(here)
        xls.Workbooks("Database.xls").Close()
        Assert.Null(designer.ExcelApp)
        Assert.Equal(1, xls.Workbooks.Count)
    End Sub

    Private Function Export() As String
        Dim code = book.VBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_StdModule)
        code.CodeModule.AddFromString("Sub Hello()" & vbCrLf & "End Sub")
        book.VBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_ClassModule).CodeModule.AddFromString("Option Explicit")
        book.VBProject.VBComponents.Item("Sheet1").CodeModule.AddFromString("'sheet" & vbCrLf & "'code" & vbCrLf & "'here")
        Return mVBABuild.导出所有模块(book, book.VBProject)
    End Function

    <Fact>
    Public Sub ExportsEveryModuleWithCode()
        Dim folder = Export()
        Assert.Contains("ExportedCode", folder)
        Assert.Equal({"Module1.bas", "Sheet1.cls"}, Directory.GetFiles(folder).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f))
        Assert.Equal({"Attribute VB_Name = ""Module1""", "Sub Hello()", "End Sub"}, File.ReadAllLines(Path.Combine(folder, "Module1.bas")))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub ImportsAPickedFolder()
        Dim folder = Export()
        Dim other = xls.Workbooks.Add()
        other.VBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_ClassModule)
        File.WriteAllText(Path.Combine(folder, "Class1.Designer.cls"), "")
        xls.FolderDialogAnswer = folder
        Dim count As Integer
        Dim shown = Dialogs.Answer(Sub() count = mVBABuild.从文件夹导入(other, xls.VBE))
        Assert.Equal(3, count)
        Assert.Equal({"模块 3."}, shown)
        Assert.Throws(Of IndexOutOfRangeException)(Function() other.VBProject.VBComponents.Item("Class1"))
        Assert.Equal("Sub Hello()" & vbCrLf & "End Sub", other.VBProject.VBComponents.Item("Module1").CodeModule.Lines(1, 2))
        Assert.Equal(vbext_ComponentType.vbext_ct_ClassModule, other.VBProject.VBComponents.Item("Sheet11").Type)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub ImportStopsWhenTheDialogIsCancelled()
        Dim count = -1
        Dim shown = Dialogs.Answer(Sub() count = mVBABuild.从文件夹导入(book, xls.VBE))
        Assert.Equal(0, count)
        Assert.Equal({"导入代码时出现问题,请使用导出代码同文件夹名"}, shown)
    End Sub

    <Fact>
    Public Sub DelayCallsBackOnceOnTheUiThread()
        Dim calls = 0
        Dim thread = Threading.Thread.CurrentThread
        延迟.init(50, Sub()
                          calls += 1
                          Assert.Same(thread, Threading.Thread.CurrentThread)
                      End Sub)
        mVBABuild.延迟导入(book, book.VBProject)
        Dim until = Now.AddMilliseconds(2500)
        While Now < until
            System.Windows.Forms.Application.DoEvents()
        End While
        Assert.Equal(1, calls)
        Assert.Equal(2, book.VBProject.VBComponents.Count)
    End Sub

    <Fact>
    Public Sub FindsProjectsByFileName()
        mVBABuild.VbeInstance = xls.VBE
        Assert.Same(book.VBProject, mVBABuild.GetVBEprojByName(book.FullName))
        Assert.Null(mVBABuild.GetVBEprojByName("none.xlsm"))
    End Sub
End Class
