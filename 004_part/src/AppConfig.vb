''' <summary>The program's settings, as JsonConfig.ReadJsonFile reads them from config.json.</summary>
Public NotInheritable Class AppConfig
    Public Property ColorTheme As ColorTheme
End Class
