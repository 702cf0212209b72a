''' <summary>
''' What this part's files call in place of the My namespace: the one application, its forms and
''' its assembly information.
''' </summary>
Friend NotInheritable Class AppHost
    Private Shared ReadOnly application As New StartupApplication

    Friend Shared Function GetApplication() As StartupApplication
        Return application
    End Function

    Friend Shared Function Instance() As StartupApplication
        Return application
    End Function

    Friend Shared Function GetForms() As AppHost
        Return New AppHost
    End Function

    Friend Function GetMainForm() As Form
        Return New MainForm
    End Function

    Friend Function GetSplashForm() As Form
        Return New AboutForm
    End Function
End Class
