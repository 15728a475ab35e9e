' Sets up the Windows Forms application and, at startup, records in Code.IsElevated whether the
' current Windows user holds the Administrator role. Runs that are not elevated and have no
' attached debugger call Code.ReLaunchMe to start an elevated copy and exit this one.
Namespace My

Partial Friend Class MyApplication
    <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
    Public Sub New()
        MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
        Me.IsSingleInstance = False
        Me.EnableVisualStyles = True
        Me.SaveMySettingsOnExit = True
        Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
    End Sub

    <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
    Protected Overrides Sub OnCreateMainForm()
        Me.MainForm = Global.Update_Config.MainWin
    End Sub

    Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
        Dim identity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent
        Dim principal As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(identity)
        Code.IsElevated = principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
        ' Debug sessions skip the relaunch so the debugger stays attached to this process, while
        ' IsElevated is still set beforehand.
        If Debugger.IsAttached = True Then
            Exit Sub
        End If
        If Code.IsElevated = False Then
            Code.ReLaunchMe()
            Exit Sub
        End If
    End Sub
End Class


End Namespace
