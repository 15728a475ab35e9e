' Installs an update from a folder by following the CopyFolders.ini file inside it, on a
' BackgroundWorker. The worker's DoWork handler passes the source location to InstallFiles, which
' copies folders, deletes listed files and folders, then starts listed programs, in that order.
' Every phase reads numbered keys and stops at the first missing index. Paths in the ini are
' expanded by ExpandEnvironmentStrings, copying goes through the recursive CopyDirectory, and
' programs are started by ShellOptWaitParams. The outcome is left in Result for the caller to read
' once the worker finishes.
Imports System.IO
Imports System.ComponentModel

Public Class InstallFilesClass
    ''' <summary>
    ''' Written on the worker thread when DoWork ends, so it is only meaningful after
    ''' RunWorkerCompleted. It reflects only the copy phase, because failed deletes or programs do
    ''' not change the value InstallFiles returns.
    ''' </summary>
    Public Result As Boolean = False

    Public Sub New()
        ' Assigning the WithEvents field here attaches the DoWork and RunWorkerCompleted handlers
        ' below.
        AsyncInstallFiles = New BackgroundWorker
    End Sub
    Public WithEvents AsyncInstallFiles As BackgroundWorker
    Private Sub AsyncInstallFiles_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles AsyncInstallFiles.DoWork
        ' RunWorkerAsync must be given an InstallFilesArgumentType, and the install root is
        ' SourcePath combined with SourceFile.
        Dim A As InstallFilesArgumentType = e.Argument
        Result = InstallFiles(A.SourcePath, A.SourceFile)
    End Sub

    Public Class InstallFilesArgumentType
        Public SourcePath As String
        Public SourceFile As String
    End Class

    Private Sub AsyncInstallFiles_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles AsyncInstallFiles.RunWorkerCompleted

    End Sub
    ''' <summary>
    ''' Copy results are collected in Cont. Delete and run failures are swallowed or ignored, so
    ''' they never affect the return value.
    ''' </summary>
    Private Function InstallFiles(ByVal SourcePath As String, ByVal SourceFile As String) As Boolean

        Dim Cont As Boolean = True

        Dim ftc As IniFile = New IniFile(Path.Combine(Path.Combine(SourcePath, SourceFile), "CopyFolders.ini"))
        Dim InN As Integer = 0
        Dim CurIn As String
        Dim Fold As String
        Dim Dest As String
        Dim Clean As String
        ' Keys are Folder1_Folder, Folder1_Destination, Folder1_Clean, then Folder2 and so on. A
        ' missing folder or destination ends the loop, so a gap in the numbering hides every later
        ' entry.
        Do
            InN = InN + 1
            CurIn = "Folder" & Format(InN, "0")
            Fold = ftc.GetString("Folders To Copy", CurIn & "_Folder", "")
            Dest = ftc.GetString("Folders To Copy", CurIn & "_Destination", "")
            ' UCase makes the test case-insensitive, so "yes" or "Yes" clears the destination
            ' first, and any other value leaves it.
            Clean = UCase(ftc.GetString("Folders To Copy", CurIn & "_Clean", "No"))
            If Fold = "" Or Dest = "" Then Exit Do
            Dest = ExpandEnvironmentStrings(Dest)
            Fold = ExpandEnvironmentStrings(Fold)
            ' Source folders are relative to the install root, but Path.Combine keeps an expanded
            ' absolute path unchanged.
            Fold = Path.Combine(Path.Combine(SourcePath, SourceFile), Fold)
            ' Each source folder is copied with overwrite on, and the source is then removed unless
            ' a file failed to copy.
            If CopyDirectory(Fold, Dest, True, (Clean = "YES"), True) = False Then Cont = False
        Loop
        '//-------------------------------------------------------------------------
        '//------------------------Delete Files-------------------------------------
        '//-------------------------------------------------------------------------
        Dim FTD As IO.FileInfo
        Dim DTD As IO.DirectoryInfo
        InN = 0
        Do
            Application.DoEvents()
            InN = InN + 1
            CurIn = "File" & Format(InN, "0")
            ' Entries File1, File2 and so on are deleted if present, and a delete that throws is
            ' ignored.
            Fold = Trim(ftc.GetString("Files To Delete", CurIn, ""))
            If Fold = "" Then Exit Do
            Fold = ExpandEnvironmentStrings(Fold)
            FTD = New FileInfo(Fold)
            If FTD.Exists = True Then
                Try
                    FTD.Delete()
                Catch
                End Try
            End If
        Loop
        ' For each index the key prefixes File, Folder, Dir and Directory are tried in that order,
        ' and the first non-empty one is used. For example, with only Dir2 set, index 2 deletes
        ' that path. The loop ends at the first index with none of the four.
        InN = 0
        Do
            Application.DoEvents()
            InN = InN + 1
            CurIn = "File" & Format(InN, "0")
            Fold = Trim(ftc.GetString("Folders To Delete", CurIn, ""))
            If Fold = "" Then
                CurIn = "Folder" & Format(InN, "0")
                Fold = Trim(ftc.GetString("Folders To Delete", CurIn, ""))
            End If
            If Fold = "" Then
                CurIn = "Dir" & Format(InN, "0")
                Fold = Trim(ftc.GetString("Folders To Delete", CurIn, ""))
            End If
            If Fold = "" Then
                CurIn = "Directory" & Format(InN, "0")
                Fold = Trim(ftc.GetString("Folders To Delete", CurIn, ""))
            End If
            If Fold = "" Then Exit Do
            Fold = ExpandEnvironmentStrings(Fold)
            DTD = New DirectoryInfo(Fold)
            If DTD.Exists = True Then
                Try
                    ' True deletes the folder with all of its contents.
                    DTD.Delete(True)
                Catch
                End Try
            End If
        Loop
        '//-------------------------------------------------------------------------
        '//-----------------------Wait----------------------------------------------
        '//-------------------------------------------------------------------------
        InN = 0
        Dim PR As String
        ' Wait entries run one at a time, each finishing before the next starts, and all run
        ' before any Run entry. The value is "path|arguments", split at the first bar, so
        ' "a.exe|/q /x" starts a.exe with "/q /x". The exit code is ignored, and a missing file is
        ' skipped silently.
        Do
            Application.DoEvents()
            InN = InN + 1
            CurIn = "Wait" & Format(InN, "0")
            Fold = Trim(ftc.GetString("Files To Run", CurIn, ""))
            If Fold = "" Then Exit Do
            If InStr(Fold, "|") > 0 Then
                PR = Mid(Fold, InStr(Fold, "|") + 1)
                Fold = Left(Fold, InStr(Fold, "|") - 1)
                PR = ExpandEnvironmentStrings(PR)
            Else
                PR = ""
            End If
            Fold = ExpandEnvironmentStrings(Fold)
            FTD = New FileInfo(Fold)
            If FTD.Exists = True Then
                ShellOptWaitParams(Fold, PR, IO.Path.GetDirectoryName(Fold))
            End If
        Loop
        '//-------------------------------------------------------------------------
        '//-----------------------NO Wait-------------------------------------------
        '//-------------------------------------------------------------------------
        InN = 0
        ' Run entries use the same format but are started without waiting.
        Do
            Application.DoEvents()
            InN = InN + 1
            CurIn = "Run" & Format(InN, "0")
            Fold = Trim(ftc.GetString("Files To Run", CurIn, ""))
            If Fold = "" Then Exit Do
            If InStr(Fold, "|") > 0 Then
                PR = Mid(Fold, InStr(Fold, "|") + 1)
                Fold = Left(Fold, InStr(Fold, "|") - 1)
                PR = ExpandEnvironmentStrings(PR)
            Else
                PR = ""
            End If
            Fold = ExpandEnvironmentStrings(Fold)
            FTD = New FileInfo(Fold)
            If FTD.Exists = True Then ShellOptWaitParams(Fold, PR, IO.Path.GetDirectoryName(Fold), False)
        Loop
        Return Cont
    End Function

    ''' <summary>
    ''' First replaces the program-location token with LocalFolder, then expands %NAME% variables.
    ''' If any variable is empty or undefined, the original input is returned untouched, token
    ''' included.
    ''' </summary>
    Private Function ExpandEnvironmentStrings(ByVal sInput As String) As String

        Dim Token As String = "<UPDATEPROGRAM.LOCATION>"

        Dim Remaining As String = sInput
        Dim Location As String = LocalFolder
        ' The location is forced to end in a backslash so that "token\" maps to exactly one
        ' separator. With LocalFolder "C:\App", "<token>\bin" gives "C:\App\bin", and a bare token
        ' gives "C:\App".
        If Location.EndsWith("\") = False Then Location = Location & "\"
        Do While Remaining.Contains(Token & "\")
            Remaining = Remaining.Replace(Token & "\", Location)
        Loop
        Location = Left(Location, Location.Length - 1)
        Do While Remaining.Contains(Token)
            Remaining = Remaining.Replace(Token, Location)
        Loop

        Dim VarStart, VarEnd As Integer
        Dim VarName As String
        Dim Value As String = Nothing
        Dim Result As String = ""
        VarStart = InStr(Remaining, "%")
        VarEnd = InStr(VarStart + 1, Remaining, "%")

        ' The loop needs both an opening and a closing percent sign, so a lone % is copied through
        ' literally.
        Do While VarStart > 0 And VarEnd > VarStart
            If VarStart > 1 Then Result = Result & Left(Remaining, VarStart - 1)
            Remaining = Mid(Remaining, VarStart + 1)
            ' Remaining now starts just after the opening %, so this finds the closing one.
            VarEnd = InStr(Remaining, "%")
            VarName = Left(Remaining, VarEnd - 1)
            Remaining = Mid(Remaining, VarEnd + 1)
            Value = Trim(Environ(VarName))
            If Value = "" Then
                Remaining = sInput
                Result = ""
                Exit Do
            End If
            Result = Result & Value
            ' Each value is given a trailing backslash and the rest loses its leading one. With
            ' TEMP = "C:\Tmp", both "%TEMP%\x" and "%TEMP%x" become "C:\Tmp\x".
            If Right(Result, 1) <> "\" Then Result = Result & "\"
            If Left(Remaining, 1) = "\" Then Remaining = Mid(Remaining, 2)
            VarStart = InStr(Remaining, "%")
            VarEnd = InStr(VarStart + 1, Remaining, "%")

        Loop
        Result = Result & Remaining
        Return Result
    End Function

    ''' <summary>
    ''' Returns True when the started process exits with code 0, or, when not waiting, whenever the
    ''' start does not throw. Any exception maps to -1 and returns False.
    ''' </summary>
    Private Function ShellOptWaitParams(ByVal Pathname As String, ByVal Parameters As String, ByVal WorkingPath As String, Optional ByVal Wait As Boolean = True) As Boolean

        Dim Proc As Process
        Dim RetCode As Long
        Dim info As New ProcessStartInfo


        info.FileName = Pathname
        info.Arguments = Parameters
        info.WorkingDirectory = WorkingPath


        Try
            Proc = Process.Start(info)

            If Wait Then
                Proc.WaitForExit()
                RetCode = Proc.ExitCode
                Proc.Close()
            Else
                RetCode = 0
                If Proc IsNot Nothing Then Proc.Close()
            End If
        Catch
            RetCode = -1
        End Try
        Return RetCode = 0
    End Function
    ''' <summary>
    ''' Only the top call applies Clean and DelSource. Failures to copy are reported in a message
    ''' box and make the result False without stopping the remaining files.
    ''' </summary>
    Private Function CopyDirectory(ByVal SourcePath As String, ByVal DestPath As String, ByVal Overwrite As Boolean, ByVal Clean As Boolean, ByVal DelSource As Boolean) As Boolean

        Dim Cont As Boolean = True
        Dim SourceDir As DirectoryInfo = New DirectoryInfo(SourcePath)
        Dim DestDir As DirectoryInfo = New DirectoryInfo(DestPath)

        If SourceDir.Exists And DestDir.Parent.Exists = True Then

            If DestDir.Exists = False Then
                DestDir.Create()
            End If

            If Clean Then
                Try
                    DestDir.Delete(True)
                Catch
                End Try
                ' DirectoryInfo caches Exists, so without Refresh the check below would still see
                ' the deleted folder and skip recreating it.
                DestDir.Refresh()
            End If

            If DestDir.Exists = False Then
                DestDir.Create()
            End If
            '// copy all the files of the current directory

            For Each ChildFile As FileInfo In SourceDir.GetFiles
                Application.DoEvents()
                If Overwrite Then

                    Try

                        If File.Exists(Path.Combine(DestDir.FullName, ChildFile.Name)) Then
                            Dim DestFI As New FileInfo(Path.Combine(DestDir.FullName, ChildFile.Name))
                            ' Copying over a read-only file throws, so the attribute is cleared
                            ' first. Failing to clear it is reported, but the copy is still
                            ' attempted.
                            If DestFI.IsReadOnly Then
                                Try
                                    DestFI.IsReadOnly = False
                                Catch
                                    MsgBox("Could not remove read-only attribute for file:" & vbLf & vbLf & Path.Combine(DestDir.FullName, ChildFile.Name), MsgBoxStyle.Critical, "Warning")
                                    Cont = False
                                End Try
                            End If
                        End If

                        ChildFile.CopyTo(Path.Combine(DestDir.FullName, ChildFile.Name), True)
                    Catch
                        MsgBox("Could not update file:" & vbLf & vbLf & Path.Combine(DestDir.FullName, ChildFile.Name), MsgBoxStyle.Critical, "Warning")
                        Cont = False
                    End Try
                Else
                    ' Without overwrite, existing targets are skipped and not counted as failures.
                    If File.Exists(Path.Combine(DestDir.FullName, ChildFile.Name)) Then Continue For
                    Try
                        ChildFile.CopyTo(Path.Combine(DestDir.FullName, ChildFile.Name), False)
                    Catch
                        MsgBox("Could not update file:" & vbLf & vbLf & Path.Combine(DestDir.FullName, ChildFile.Name), MsgBoxStyle.Critical, "Warning")
                        Cont = False
                    End Try
                End If
            Next

            '// copy all the sub-directories by recursively calling this same routine

            For Each SubDir As DirectoryInfo In SourceDir.GetDirectories
                Application.DoEvents()
                ' Subfolders get Clean and DelSource False because the top call already emptied
                ' the destination tree and deletes the whole source once at the end. Any failure
                ' below sets Cont here.
                If CopyDirectory(SubDir.FullName, Path.Combine(DestDir.FullName, SubDir.Name), Overwrite, False, False) = False Then Cont = False
            Next
        End If

        ' The source tree is removed only if every file at every depth copied, and a failed delete
        ' is ignored.
        If DelSource And Cont Then
            Try
                SourceDir.Delete(True)
            Catch
            End Try
        End If

        Return Cont

    End Function

End Class
