''' <summary>
''' What this part's files call in place of My.Application, which is a console application where
''' the files hold their own Sub Main: the one application that starts the forms.
''' </summary>
Friend NotInheritable Class AppHost
    Private Shared ReadOnly application As New StartupApplication

    Friend Shared Function GetApplication() As StartupApplication
        Return application
    End Function
End Class
