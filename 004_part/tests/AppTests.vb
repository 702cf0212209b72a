Imports System.IO
Imports Xunit

Public Class AppTests
    <Fact>
    Public Sub StartShowsTheSplashThenTheMainFormInTheSettingsColours()
        Using splash = New AboutForm()
            splash.Show()
            Dim about = DirectCast(splash, AboutForm)
            Assert.Equal("Excel VBA Tools", about.TitleLabel.Text)
            Assert.Equal("By John Smith. 1.2.0.0", about.作者.Text)
            Assert.Equal("Copyright © John Smith 2026", about.CopyrightLabel.Text)
        End Using
        Using main = New MainForm()
            Assert.Equal(ColorTranslator.FromHtml("#1E1E1E"), main.ForeColor)
            Assert.Equal(Color.LightSteelBlue, main.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub JsonConfigReadsAndWritesSettings()
        Dim file = Path.GetTempFileName()
        Dim theme As New ColorTheme With {.字体颜色 = "Red", .背景颜色 = "#000000"}
        Dim config As New JsonConfig
        config.WriteJsonFile(file, New AppConfig With {.ColorTheme = theme})
        Assert.Equal("Red", config.ReadJsonFile(file).ColorTheme.字体颜色)
        config.LoadJson(file)
        Assert.Equal("#000000", config("ColorTheme.背景颜色"))
        Assert.DoesNotContain(vbLf, config.GetTokenText("ColorTheme"))
        Assert.Equal("Red", config.GetValue(Of ColorTheme)("ColorTheme").字体颜色)
        Assert.ThrowsAny(Of Exception)(Function() config.GetTokenText("NoSuchKey"))
        System.IO.File.WriteAllText(file, "not json")
        Assert.ThrowsAny(Of Exception)(Sub() config.LoadJson(file))
        Assert.Equal(file, config.FilePath)
        Assert.Equal("{}", config.GetTokenText("$"))
        System.IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub ColorThemeParsesHtmlColours()
        Dim theme As New ColorTheme With {.字体颜色 = "#1E1E1E", .背景颜色 = "White"}
        Assert.Equal(Color.FromArgb(30, 30, 30), theme.GetFontColor())
        Assert.Equal(Color.White, theme.GetBackgroundColor())
        theme.背景颜色 = "no colour"
        Assert.ThrowsAny(Of Exception)(Function() theme.GetBackgroundColor())
    End Sub
End Class
