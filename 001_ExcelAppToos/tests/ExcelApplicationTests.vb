Imports ExcelAppToos
Imports Xunit

Public Class ExcelApplicationTests
    Private ReadOnly xls As Object = CreateObject("Excel.Application")
    Private ReadOnly app As ExcelApplication

    Public Sub New()
        xls.Workbooks.Add()
        app = New ExcelApplication(xls, 42)
    End Sub

    <Fact>
    Public Sub WrapsTheApplication()
        Assert.True(app.IsEnable)
        app.Caption = "Mine"
        Assert.Equal("Mine", xls.Caption)
        Assert.Equal(xls.Path, app.Path)
        Assert.Equal(xls.Hwnd, app.Hwnd)
        Assert.Equal(42L, app.PID)
    End Sub

    <Fact>
    Public Sub IsEnableIsFalseWhenTheObjectFails()
        Assert.False(New ExcelApplication(New Object, 1).IsEnable)
        xls.Workbooks(1).Close()
        Assert.False(app.IsEnable)
    End Sub

    <Fact>
    Public Sub EditModeFollowsTheCellEditor()
        Assert.True(app.非编辑模式)
        xls.Editing = True
        Assert.False(app.非编辑模式)
    End Sub

    <Fact>
    Public Sub SwitchesReferenceStyle()
        app.切换RC样式()
        Assert.Equal(-4150, xls.ReferenceStyle)
        app.切换A1样式()
        Assert.Equal(1, xls.ReferenceStyle)
        app.切换RC样式()
        app.切换RC样式()
        Assert.Equal(1, xls.ReferenceStyle)
    End Sub

    <Fact>
    Public Sub A1OnAFirstCallOnlyRecordsTheStyle()
        xls.ReferenceStyle = -4150
        app.切换A1样式()
        Assert.Equal(-4150, xls.ReferenceStyle)
        app.切换A1样式()
        Assert.Equal(1, xls.ReferenceStyle)
    End Sub

    <Fact>
    Public Sub ListsSheetsWithTheirVisibility()
        Dim wb = xls.Workbooks(1)
        wb.Sheets.Add().Visible = 0
        Dim sheets = app.获取sheets列表(wb.Name)
        Assert.Equal({"Sheet1", "-1"}, sheets(0))
        Assert.Equal({"Sheet2", "0"}, sheets(1))
        Assert.Empty(app.获取sheets列表("NoSuchBook"))
    End Sub

    <Fact>
    Public Sub SaveAsWritesTheWorkbook()
        Dim wb = xls.Workbooks(1)
        wb.Sheets(1).Range("A1").Value = "kept"
        Dim target = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xls")
        app.SaveAs(wb.Name, target)
        Dim other = CreateObject("Excel.Application")
        Assert.Equal("kept", other.Workbooks.Open(target).Sheets("Sheet1").Range("A1").Value)
        IO.File.Delete(target)
    End Sub

    <Fact>
    Public Sub CheckAppEnableBeforeAnyAppWasFoundSearchesAgain()
        Assert.Null(ModuleGetExcelAPP.CheckAppEnable())
    End Sub

    <Fact>
    Public Sub DisposeReleasesOnce()
        app.Dispose()
        app.Dispose()
        Assert.Equal("Microsoft Excel", xls.Caption)
    End Sub
End Class
