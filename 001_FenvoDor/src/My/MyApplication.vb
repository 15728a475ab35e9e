Imports System.Threading
Imports System.IO
Imports System.Reflection

Namespace My
Partial Friend Class MyApplication

    Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
        ' Static keeps the mutex referenced for the program's life, so it is not collected and
        ' released while this copy runs.
        Static AppMutex As New Mutex(False, "BCMoTHEISUpdates")
        ' WaitOne(0) returns at once; if another copy owns the named mutex, this copy ends.
        If Not AppMutex.WaitOne(0, False) Then
            AppMutex.Close()
            AppMutex = Nothing
            End
        End If

        ' ToUpper makes the folder match case-insensitive.
        If Assembly.GetExecutingAssembly.Location.ToUpper.Contains("\ENGTOOLS19\") Then
            'If at any time something attempts to launch the current version from the \ENGTools19\ folder (particularly the updater though -- or updater copied on-the-fly by a user) then log it to the exit log
            Dim exitlog As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(Path.ChangeExtension(Assembly.GetExecutingAssembly.Location, "exit.log"), True)
            ' Appends to a log beside the executable, e.g. Update.exe gives Update.exit.log.
            exitlog.WriteLine("This is a newer version of the update application that will not run under the \ENGTools19\ folder.")

            exitlog.Close()

            End

        End If
    End Sub
End Class
End Namespace
