' Runs a named executable from a given folder on a BackgroundWorker thread and records whether it
' exited with code zero. A caller fills an ExtractFilesArgumentType, passes it to RunWorkerAsync,
' and reads Result once the worker completes.
Option Strict On
Option Explicit On

Public Class ExtractFilesClass
    Public Class ExtractFilesArgumentType
        Public SourcePath As String
        Public DestinationPath As String
        Public ExtractionType As Integer
    End Class

    ''' <summary>
    ''' Written on the worker thread, so read it only after RunWorkerCompleted fires.
    ''' </summary>
    Public Result As Boolean = False
    Public WithEvents AsyncExtractFiles As New System.ComponentModel.BackgroundWorker

    Private Sub AsyncExtractFiles_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles AsyncExtractFiles.DoWork
        Dim Arg = CType(e.Argument, ExtractFilesArgumentType)

        Result = ExtractFiles(Arg.SourcePath, Arg.DestinationPath, Arg.ExtractionType)
    End Sub

    Private Sub AsyncExtractFiles_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles AsyncExtractFiles.RunWorkerCompleted
    End Sub

    Private Function ExtractFiles(ByVal Pathname As String, ByVal CurrentFolder As String, ByVal ExtractionForce As Integer) As Boolean
        Dim ECSproc As System.Diagnostics.Process
        Dim Prog As New ProcessStartInfo
        Dim ECSexitcode As Long

        ' Pathname must not be Nothing, since And evaluates both sides. Example: "setup.EXE" with
        ' force 0 runs; "data.zip" or force 1 returns False.
        If ExtractionForce = 0 And Pathname.ToLower.EndsWith(".exe") Then
            Prog.FileName = IO.Path.Combine(CurrentFolder, Pathname)
            Prog.WorkingDirectory = CurrentFolder

            ECSproc = Process.Start(Prog)

            ' Blocks the worker thread until the program ends, so ExitCode can be read.
            ECSproc.WaitForExit()

            ECSexitcode = ECSproc.ExitCode

            ECSproc.Close()

            If ECSexitcode.Equals(0) Then
                Return True
            End If
        End If

        Return False
    End Function
End Class
