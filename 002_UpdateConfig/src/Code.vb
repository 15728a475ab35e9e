''' <summary>
''' Holds the startup elevation flag and restarts this executable through the runas verb, ending the
''' current instance.
''' </summary>
Module Code
    Public IsElevated As Boolean
    Public Sub ReLaunchMe(Optional Arguments As String = "")
        Dim info As New ProcessStartInfo
        info.UseShellExecute = True
        info.WorkingDirectory = Environment.CurrentDirectory
        info.FileName = Application.ExecutablePath
        info.Verb = "runas"
        info.Arguments = Arguments
        info.WindowStyle = ProcessWindowStyle.Normal
        Try
            Process.Start(info)
        Catch
        End Try
        ' Runs even if the start failed or was declined, so the unelevated instance always ends.
        Application.Exit()
    End Sub
End Module
