Imports System.IO
Imports Xunit

''' <summary>
''' Step 2 as MainForm runs it: the first part extracted on a worker, then CopyFolders.ini carried out.
''' </summary>
Public Class InstallTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own random folder.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Root)
    End Sub

    ''' <summary>
    ''' Writes a shell script and marks it executable, so a part file here runs as a program on a
    ''' Unix-like system.
    ''' </summary>
    Private Sub Script(ByVal Name As String, ByVal Body As String)
        File.WriteAllText(Path.Combine(Root, Name), "#!/bin/sh" & vbLf & Body & vbLf)
        Process.Start("chmod", "+x '" & Path.Combine(Root, Name) & "'").WaitForExit()
    End Sub

    ''' <summary>
    ''' Only a first part (part01.exe) with exit code 0 and ExtractionType 0 is expected to succeed;
    ''' a nonzero exit, type 1 or a part02 file each fail.
    ''' </summary>
    <Theory>
    <InlineData("Tools_1.part01.exe", 0, 0, True)>
    <InlineData("Tools_1.part01.exe", 3, 0, False)>
    <InlineData("Tools_1.part01.exe", 0, 1, False)>
    <InlineData("Tools_1.part02.rar", 0, 0, False)>
    Public Sub ExtractionRunsTheFirstPartFromItsFolder(ByVal Part As String, ByVal ExitCode As Integer, ByVal ExtractionType As Integer, ByVal Expected As Boolean)
        Script(Part, "touch ran; exit " & ExitCode)
        Dim Extract As New ExtractFilesClass
        Extract.AsyncExtractFiles.RunWorkerAsync(New ExtractFilesClass.ExtractFilesArgumentType With {.SourcePath = Part, .DestinationPath = Root, .ExtractionType = ExtractionType})
        ' IsBusy is polled until the worker stops, and only then is Result read.
        While Extract.AsyncExtractFiles.IsBusy
            Threading.Thread.Sleep(10)
        End While
        Assert.Equal(Expected, Extract.Result)
        ' The script leaves a file named ran; it must have run whenever extraction succeeds or
        ' fails only on its exit code, so type 1 and part02 are expected to fail without running
        ' it.
        Assert.Equal(Expected Or ExitCode <> 0, File.Exists(Path.Combine(Root, "ran")))
    End Sub

    ''' <summary>
    ''' Builds Tools_1 holding Tools and Templates folders plus the given CopyFolders.ini lines,
    ''' runs InstallFilesClass over it and returns its Result.
    ''' </summary>
    Private Function Install(ByVal ParamArray CopyFolders() As String) As Boolean
        Directory.CreateDirectory(Path.Combine(Root, "Tools_1", "Tools"))
        Directory.CreateDirectory(Path.Combine(Root, "Tools_1", "Templates"))
        File.WriteAllText(Path.Combine(Root, "Tools_1", "Templates", "template.txt"), "")
        File.WriteAllLines(Path.Combine(Root, "Tools_1", "CopyFolders.ini"), CopyFolders)
        File.WriteAllText(Path.Combine(Root, "Tools_1", "Tools", "tools.txt"), "new")
        ' The INI paths use %FENVODOR_TEST%, and the checks below expect them to resolve inside
        ' Root.
        Environment.SetEnvironmentVariable("FENVODOR_TEST", Root)
        Dim Installer As New InstallFilesClass
        Installer.AsyncInstallFiles.RunWorkerAsync(New InstallFilesClass.InstallFilesArgumentType With {.SourcePath = Root, .SourceFile = "Tools_1"})
        While Installer.AsyncInstallFiles.IsBusy
            Threading.Thread.Sleep(10)
            ' Each poll closes every open form through Invoke on that form's own thread, so a
            ' warning shown during the install does not stay open.
            For Each Warning As Form In Application.OpenForms.Cast(Of Form).ToList
                Warning.Invoke(Sub() Warning.Close())
            Next
        End While
        Return Installer.Result
    End Function

    <Fact>
    Public Sub InstallCarriesOutCopyFolders()
        ' The check on tools.txt below expects the <UPDATEPROGRAM.LOCATION>\Tools destination to
        ' land under LocalFolder.
        LocalFolder = Path.Combine(Root, "App")
        Directory.CreateDirectory(Path.Combine(Root, "Old"))
        Directory.CreateDirectory(Path.Combine(Root, "Templates"))
        Directory.CreateDirectory(Path.Combine(LocalFolder, "Tools"))
        File.WriteAllText(Path.Combine(Root, "old.txt"), "")
        File.WriteAllText(Path.Combine(Root, "Templates", "stale.txt"), "")
        File.WriteAllText(Path.Combine(LocalFolder, "Tools", "tools.txt"), "old")
        ' tools.txt is marked read-only, so the install has to overwrite a read-only file.
        Dim ReadOnlyFile As New FileInfo(Path.Combine(LocalFolder, "Tools", "tools.txt")) With {.IsReadOnly = True}
        ' The script writes its first argument beside itself, so ran.txt shows that the text after
        ' the "|" in the Wait1 entry reaches it as that argument.
        Script("setup.sh", "echo ""$1"" > ""$(dirname ""$0"")/ran.txt""")

        ' Folder2_Clean=yes is expected to empty Templates first so stale.txt goes, and Folder4,
        ' which names Tools again, must not create Skipped.
        Assert.True(Install("[Folders To Copy]",
                            "Folder1_Folder=Tools", "Folder1_Destination=<UPDATEPROGRAM.LOCATION>\Tools",
                            "Folder2_Folder=Templates", "Folder2_Destination=%FENVODOR_TEST%\Templates", "Folder2_Clean=yes",
                            "Folder4_Folder=Tools", "Folder4_Destination=%FENVODOR_TEST%\Skipped",
                            "[Files To Delete]", "File1=%FENVODOR_TEST%\old.txt",
                            "[Folders To Delete]", "Dir1=%FENVODOR_TEST%\Old",
                            "[Files To Run]", "Wait1=%FENVODOR_TEST%\setup.sh|Tools_1"))
        Assert.Equal("new", File.ReadAllText(Path.Combine(LocalFolder, "Tools", "tools.txt")))
        ' The source Tools folder is expected to be gone once it has been copied.
        Assert.False(Directory.Exists(Path.Combine(Root, "Tools_1", "Tools")))
        Assert.Equal({Path.Combine(Root, "Templates", "template.txt")}, Directory.GetFiles(Path.Combine(Root, "Templates")))
        Assert.False(Directory.Exists(Path.Combine(Root, "Skipped")))
        Assert.False(File.Exists(Path.Combine(Root, "old.txt")))
        Assert.False(Directory.Exists(Path.Combine(Root, "Old")))
        Assert.Equal("Tools_1", File.ReadAllText(Path.Combine(Root, "ran.txt")).Trim)
    End Sub

    ''' <summary>
    ''' Two failures: a destination that is an existing file, and a destination folder whose
    ''' tools.txt is a broken symbolic link.
    ''' </summary>
    <Fact>
    Public Sub InstallFailsWhenAFolderCannotBeCopied()
        File.WriteAllText(Path.Combine(Root, "NotAFolder"), "")
        Assert.False(Install("[Folders To Copy]", "Folder1_Folder=Tools", "Folder1_Destination=%FENVODOR_TEST%\NotAFolder"))

        Directory.CreateDirectory(Path.Combine(Root, "Dest"))
        Process.Start("ln", "-s /nonexistent/tools.txt '" & Path.Combine(Root, "Dest", "tools.txt") & "'").WaitForExit()
        Assert.False(Install("[Folders To Copy]", "Folder1_Folder=Tools", "Folder1_Destination=%FENVODOR_TEST%\Dest"))
        ' After the failed copy, the source file must still be in Tools_1.
        Assert.True(File.Exists(Path.Combine(Root, "Tools_1", "Tools", "tools.txt")))
    End Sub
End Class
