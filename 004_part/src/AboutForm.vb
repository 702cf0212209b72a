Public NotInheritable Class AboutForm
    Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    Private Sub AboutForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' An empty title falls back to the assembly name minus its extension, so the dialog never
        ' shows a blank heading.
        If My.Application.Info.Title <> String.Empty Then
            TitleLabel.Text = My.Application.Info.Title
        Else
            TitleLabel.Text = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        作者.Text = "By John Smith. " & My.Application.Info.Version.ToString
        CopyrightLabel.Text = My.Application.Info.Copyright
    End Sub

End Class
