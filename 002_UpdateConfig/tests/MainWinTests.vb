Imports System.IO
Imports System.Xml
Imports Xunit

Public Class MainWinTests
    ''' <summary>
    ''' XPath for a loadFromRemoteSources element with enabled='true' under runtime in a
    ''' configuration root.
    ''' </summary>
    Private Const Enabled As String = "configuration/runtime/loadFromRemoteSources[@enabled='true']"

    ''' <summary>
    ''' Two acad.exe.config files at different depths, one beside startup and one beside runtime,
    ''' plus other.config, which the scan must not list.
    ''' </summary>
    Private Shared Function NewConfigTree() As String
        Dim root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(root, "A"))
        Directory.CreateDirectory(Path.Combine(root, "B", "C"))
        File.WriteAllText(Path.Combine(root, "A", "acad.exe.config"), "<configuration><startup /></configuration>")
        File.WriteAllText(Path.Combine(root, "B", "C", "acad.exe.config"), "<configuration><runtime /></configuration>")
        File.WriteAllText(Path.Combine(root, "B", "other.config"), "<configuration />")
        Return root
    End Function

    <Fact>
    Public Sub ScanFindsNestedConfigFilesAndSelectsThemAll()
        Dim root As String = NewConfigTree()
        Using form As New Update_Config.MainWin
            ' The scan is expected to list only the two acad.exe.config files, the one in A first,
            ' and SelectAll must select both.
            form.FindMyFiles_Recursive(form.lstFound, root)
            form.SelectAll()
            Assert.Equal({Path.Combine(root, "A", "acad.exe.config"), Path.Combine(root, "B", "C", "acad.exe.config")},
                         form.lstFound.Items.Cast(Of String)())
            Assert.Equal(2, form.lstFound.SelectedItems.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ModifyEnablesRemoteSourcesInTheSelectedFiles()
        Dim root As String = NewConfigTree()
        Using form As New Update_Config.MainWin
            form.FindMyFiles_Recursive(form.lstFound, root)
            form.SelectAll()
            ' Each selected file is rewritten, then reloaded to confirm that the enabled element
            ' is present.
            For Each selected As String In form.lstFound.SelectedItems
                Assert.True(form.ModifyXMLFile(selected))
                Dim doc As New XmlDocument
                doc.Load(selected)
                Assert.NotNull(doc.SelectSingleNode(Enabled))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ViewInNotepadOpensTheSelectedFile()
        Dim root As String = NewConfigTree()
        Dim viewed As String = Path.Combine(root, "viewed.txt")
        ' A shell script named Notepad.Exe, first on PATH, writes its arguments into viewed.txt,
        ' so the test sees which file the View item opened.
        Dim notepad As String = Path.Combine(root, "Notepad.Exe")
        File.WriteAllText(notepad, "#!/bin/sh" & vbLf & "echo ""$*"" > '" & viewed & "'" & vbLf)
        Process.Start("chmod", "+x '" & notepad & "'").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", root & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Using form As New Update_Config.MainWin
            form.FindMyFiles_Recursive(form.lstFound, root)
            ' Index 1 is B\C\acad.exe.config, following the scan order checked in the first test.
            form.lstFound.SetSelected(1, True)
            form.tsmiView.PerformClick()
        End Using
        ' Waits up to 5 seconds, 50 tries 100 ms apart, because the script runs in its own
        ' process.
        For wait As Integer = 1 To 50
            If File.Exists(viewed) AndAlso File.ReadAllText(viewed) <> "" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(Path.Combine(root, "B", "C", "acad.exe.config"), File.ReadAllText(viewed).Trim())
    End Sub

    ''' <summary>
    ''' A configuration root gets one enabled='true' element whether runtime, the element or the
    ''' attribute is missing or false; another root element or text that is not XML returns False.
    ''' </summary>
    <Theory>
    <InlineData("<configuration><startup /></configuration>", True)>
    <InlineData("<configuration><runtime><generatePublisherEvidence enabled=""false"" /></runtime></configuration>", True)>
    <InlineData("<configuration><runtime><loadFromRemoteSources /></runtime></configuration>", True)>
    <InlineData("<configuration><runtime><loadFromRemoteSources enabled=""false"" /></runtime></configuration>", True)>
    <InlineData("<settings />", False)>
    <InlineData("not xml", False)>
    Public Sub ModifyXMLFileSetsEnabledTrueOnlyInConfigurations(content As String, expected As Boolean)
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, content)
        Using form As New Update_Config.MainWin
            Assert.Equal(expected, form.ModifyXMLFile(file))
        End Using
        If expected Then
            Dim doc As New XmlDocument
            doc.Load(file)
            ' Exactly one element must remain, so an existing one is updated rather than added
            ' again.
            Assert.Equal(1, doc.SelectNodes("configuration/runtime/loadFromRemoteSources").Count)
            Assert.NotNull(doc.SelectSingleNode(Enabled))
        Else
            ' A failed call must leave the file byte for byte as it was.
            Assert.Equal(content, IO.File.ReadAllText(file))
        End If
    End Sub
End Class
