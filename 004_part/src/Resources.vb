''' <summary>The project's resources: Logo is a blank placeholder image (Logo.png).</summary>
Friend Module Resources
    Friend ReadOnly Property Logo As Bitmap
        Get
            Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("Logo.png"))
        End Get
    End Property
End Module
