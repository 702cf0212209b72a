Public NotInheritable Class AboutForm
    Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    Private Sub AboutForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' An empty title falls back to the assembly name minus its extension, so the dialog never
        ' shows a blank heading.
        If AppHost.Instance().Info.Title <> String.Empty Then
            TitleLabel.Text = AppHost.Instance().Info.Title
        Else
            TitleLabel.Text = System.IO.Path.GetFileNameWithoutExtension(AppHost.Instance().Info.AssemblyName)
        End If
        作者.Text = "By John Smith. " & AppHost.Instance().Info.Version.ToString
        CopyrightLabel.Text = AppHost.Instance().Info.Copyright
    End Sub

End Class
