''' <summary>The main form: shown in the colour theme of the program's settings file.</summary>
Public Class MainForm
    Inherits Form

    Sub New()
        Dim config = New JsonConfig().ReadJsonFile(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.json"))
        ForeColor = config.ColorTheme.GetFontColor()
        BackColor = config.ColorTheme.GetBackgroundColor()
    End Sub
End Class
