<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
Friend NotInheritable Class StartupApplication
    Inherits Global.Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

    <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
    Public Sub New()
        MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
        Me.IsSingleInstance = False
        Me.EnableVisualStyles = True
        Me.SaveMySettingsOnExit = True
        Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
    End Sub

    <Global.System.STAThread()> _
    Friend Shared Sub Main(ByVal Args As String())
        Global.System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(UseCompatibleTextRendering)
        AppHost.GetApplication().Run(Args)
    End Sub

    <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
    Protected Overrides Sub OnCreateMainForm()
        Me.MainForm = My.Forms.MainForm
    End Sub

    <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
    Protected Overrides Sub OnCreateSplashScreen()
        Me.SplashScreen = My.Forms.AboutForm
    End Sub
End Class
