' Finds every acad.exe.config under a chosen folder tree, lists the matches, and rewrites the
' selected files so that their runtime section holds a loadFromRemoteSources element with
' enabled="true". Load closes the form unless IsElevated is true or a debugger is attached. Shown
' then sets the scan path from the Program Files folder, scans it recursively and selects every
' match. btnModify passes each selected entry to ModifyXMLFile and counts the results. The
' right-click handler and the View menu share ViewFile to open an entry in Notepad.
Imports System.Xml
Imports System.Text
Imports System.IO
Public Class MainWin
    ''' <summary>
    ''' Guards Shown so that the first scan and the information box run only once.
    ''' </summary>
    Dim IsVisble As Boolean = False
    ''' <summary>
    ''' Holds the path under the mouse at the last right-click, or an empty string when that click
    ''' missed every item.
    ''' </summary>
    Dim ViewFile As String = ""
    ''' <summary>
    ''' Set by Load when the form is closing, so that Shown skips its information box.
    ''' </summary>
    Dim Exiting As Boolean = False


    Private Sub MainWin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The form closes before it is shown unless IsElevated is true or a debugger is attached.
        If Not IsElevated And Not Debugger.IsAttached Then
            Me.Hide()
            Me.Close()
            Exiting = True
            Exit Sub
        End If
        ' The form stays disabled with a wait cursor until Shown finishes the first scan.
        Me.Enabled = False
        Me.Cursor = Cursors.WaitCursor
    End Sub

    Private Sub MainWin_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        If IsVisble Then Exit Sub

        ' ProgramW6432 gives the 64-bit Program Files folder even to a 32-bit process. The If
        ' turns a missing variable into an empty string before Trim, and an empty or nonexistent
        ' folder falls back to ProgramFiles.
        Dim TheRoot As String = If(Environment.GetEnvironmentVariable("ProgramW6432"), "").Trim
        If TheRoot = "" Or Not IO.Directory.Exists(TheRoot) Then
            TheRoot = Environment.GetEnvironmentVariable("ProgramFiles")
        End If
        txtScan.Text = IO.Path.Combine(TheRoot, "Autodesk")
        txtScan.ReadOnly = False
        FindMyFiles_Recursive(Me.lstFound, txtScan.Text)
        SelectAll()

        txtScan.Select(0, 0)
        Me.Enabled = True
        Me.Cursor = Cursors.Default
        IsVisble = True
        ' Lets the re-enabled form repaint before the modal message box blocks the thread.
        Application.DoEvents()
        If Not Exiting Then
            MsgBox("This utility is only needed if the Contoso AutoCAD support files are stored in a network location. If the Contoso files are stored on the C: drive then the modification is not required." _
            & vbLf & vbLf _
            & "This utility will automatically scan for all applicable acad.exe.config files. Click the 'Modify Selected Config Files' button to perform the update and then click 'Close'.", _
               MsgBoxStyle.Information, "Information")

        End If
    End Sub
    ''' <summary>
    ''' Selects every entry, so a plain click on Modify acts on all files found.
    ''' </summary>
    Public Sub SelectAll()
        For i As Integer = 0 To lstFound.Items.Count - 1
            lstFound.SetSelected(i, True)
        Next

    End Sub
    ''' <summary>
    ''' Searches depth-first: the matches in currentdir are added to lstFound before any subfolder
    ''' is searched. An exception, such as denied access, silently ends the scan of that folder and
    ''' its remaining subfolders, while folders higher up carry on. The DoEvents calls keep the
    ''' disabled window painting during long scans.
    ''' </summary>
    Public Sub FindMyFiles_Recursive(ByRef thelist As ListBox, ByVal currentdir As String)
        Dim foundfile, foundsubfolder As String
        Try
            For Each foundfile In My.Computer.FileSystem.GetFiles(currentdir, FileIO.SearchOption.SearchTopLevelOnly, "acad.exe.config")

                Application.DoEvents()
                lstFound.Items.Add(foundfile)
            Next
            For Each foundsubfolder In My.Computer.FileSystem.GetDirectories(currentdir, FileIO.SearchOption.SearchTopLevelOnly)
                Application.DoEvents()
                FindMyFiles_Recursive(thelist, foundsubfolder)

            Next
        Catch Exception As Exception
        End Try
        Application.DoEvents()
    End Sub

    Private Sub btnScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnScan.Click
        Me.Cursor = Cursors.WaitCursor
        Me.Enabled = False
        ' Old results are cleared first. A path that does not exist gives an empty list, because
        ' the scan swallows the exception.
        lstFound.Items.Clear()
        Application.DoEvents()
        FindMyFiles_Recursive(lstFound, txtScan.Text)
        SelectAll()
        Me.Cursor = Cursors.Default
        Me.Enabled = True
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Dim fileDialog As New FolderBrowserDialog
        fileDialog.ShowNewFolderButton = False
        fileDialog.RootFolder = Environment.SpecialFolder.MyComputer
        Try
            Try
                ' The preset has its own Try, so text that is not a valid path still opens the
                ' dialog at the computer root.
                fileDialog.SelectedPath = txtScan.Text
            Catch

            End Try
            If fileDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                txtScan.Text = fileDialog.SelectedPath
            End If
        Catch

        End Try
    End Sub

    Private Sub btnNetwork_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNetwork.Click
        Try
            Dim fileDialog As New FolderBrowserDialog
            Dim t As Type = fileDialog.GetType
            ' Finds the private rootFolder field so that it can be written directly instead of
            ' through the RootFolder property. If the lookup returns Nothing, SetValue throws, the
            ' Catch swallows the error, and the button does nothing.
            Dim f As System.Reflection.FieldInfo = t.GetField("rootFolder", Reflection.BindingFlags.NonPublic _
            Or Reflection.BindingFlags.Instance)
            fileDialog.ShowNewFolderButton = False
            f.SetValue(fileDialog, Environment.SpecialFolder.NetworkShortcuts)
            If fileDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                txtScan.Text = fileDialog.SelectedPath
            End If
        Catch

        End Try
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnModify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnModify.Click
        Dim Success As Integer = 0
        Dim Failure As Integer = 0
        Dim theMessage As String
        ' Without this guard the run below would modify nothing and report zero successes.
        If lstFound.SelectedItems.Count = 0 Then
            MsgBox("No files selected for modification", MsgBoxStyle.Information, "Warning")
            Exit Sub
        End If
        Me.Cursor = Cursors.WaitCursor
        Me.Enabled = False
        Application.DoEvents()
        ' Walks the list by index with GetSelected, so that each tally matches an entry in Items.
        For i As Integer = 0 To lstFound.Items.Count - 1
            Application.DoEvents()
            If lstFound.GetSelected(i) Then
                If ModifyXMLFile(CStr(lstFound.Items(i))) Then Success += 1 Else Failure += 1
            End If
        Next
        ' Clearing the selection means a second click reports that no files are selected instead
        ' of rewriting the same files.
        lstFound.ClearSelected()
        Me.Cursor = Cursors.Default
        Me.Enabled = True

        ' For example, 3 successes and 0 failures give the one-line message, while 2 successes and
        ' 1 failure show both counts.
        If (Success > 0 And Failure = 0) Then
            MsgBox("Successfully updated " & Success.ToString & " file(s)", MsgBoxStyle.Information, "Finished")
        Else
            theMessage = "Successfully updated " & Success.ToString & " file(s)" _
                        & vbLf & vbLf _
                        & "Failed to update " & Failure.ToString & " file(s)"
            MsgBox(theMessage, MsgBoxStyle.Information, "Finished")
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when the file loads, its root is named configuration, and Save completes.
    ''' Any load, parse or write error returns False. An existing enabled value other than "true" is
    ''' overwritten, and a loadFromRemoteSources element without enabled gets the attribute added as
    ''' its first attribute.
    ''' </summary>
    Function ModifyXMLFile(ByVal fileName As String) As Boolean
        Dim HadRuntime As Boolean = False
        Dim HadEnabled As Boolean = False
        Dim HadLoadFromRemoteSources As Boolean = False
        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim xCo As XmlNode
        Dim xRt As XmlNode
        Dim xLF As XmlNode
        Dim xAt As XmlAttribute
        Dim sb As StringBuilder
        Dim sw As StringWriter
        Dim xtw As XmlTextWriter = Nothing
        Dim changed As Boolean = False
        Try
            ' With no resolver, Load fetches no external DTDs or entities.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(fileName)
            ' Matches only a root element named exactly "configuration". Otherwise the result is
            ' Nothing, xCo.Name throws, and the outer Catch makes the function return False.
            xCo = xmlDoc.SelectSingleNode("configuration")
            If xCo.Name.ToLower = "configuration" Then
                'Check runtime, if exists:
                For Each xRt In xCo.ChildNodes
                    ' Element names are compared in lower case here, so "Runtime" also matches.
                    If xRt.Name.ToLower = "runtime" Then
                        HadRuntime = True
                        For Each xLF In xRt.ChildNodes
                            If xLF.Name.ToLower = "loadfromremotesources" Then
                                HadLoadFromRemoteSources = True
                                For Each xAt In xLF.Attributes
                                    If xAt.Name.ToLower = "enabled" Then
                                        HadEnabled = True
                                        If xAt.Value.ToLower = "true" Then
                                            Exit For
                                        Else
                                            xAt.Value = "true"
                                            Exit For
                                        End If
                                    End If
                                Next
                                'Finished this loop, exit it.
                                If HadEnabled Then Exit For
                                ' Reached when the element has no enabled attribute; Prepend puts
                                ' the new attribute first.
                                xAt = xmlDoc.CreateAttribute("enabled")
                                xAt.Value = "true"
                                xLF.Attributes.Prepend(xAt)
                                HadEnabled = True
                                Exit For
                            End If
                        Next
                    End If
                Next

                ' Handles a runtime element that has no loadFromRemoteSources child, and a file
                ' that has no runtime element at all.
                If Not HadEnabled Then
                    If HadRuntime Then
                        xRt = xmlDoc.SelectSingleNode("configuration/runtime")
                        If HadLoadFromRemoteSources Then
                            xLF = xmlDoc.SelectSingleNode("configuration/runtime/loadFromRemoteSources")
                        Else
                            ' The new element has no namespace and becomes the first child of
                            ' runtime.
                            xLF = xmlDoc.CreateNode("element", "loadFromRemoteSources", "")
                        End If
                        xAt = xmlDoc.CreateAttribute("enabled")
                        xAt.Value = "true"
                        xLF.Attributes.Prepend(xAt)
                        xRt.PrependChild(xLF)
                        HadEnabled = True
                    Else
                        ' Builds a runtime element that contains loadFromRemoteSources
                        ' enabled="true" and appends it as the last child of configuration.
                        xAt = xmlDoc.CreateAttribute("enabled")
                        xAt.Value = "true"
                        xLF = xmlDoc.CreateNode("element", "loadFromRemoteSources", "")
                        xLF.Attributes.Prepend(xAt)
                        xRt = xmlDoc.CreateNode("element", "runtime", "")
                        xRt.PrependChild(xLF)
                        xCo.AppendChild(xRt)
                        HadEnabled = True
                    End If
                End If
            End If

            Try
                sb = New StringBuilder
                sw = New StringWriter(sb)
                xtw = New XmlTextWriter(sw)
                xtw.Formatting = Formatting.Indented
                xmlDoc.WriteTo(xtw)
                ' Save overwrites the original path. changed is set only after Save returns, so a
                ' write failure leaves it False.
                xmlDoc.Save(fileName)
                changed = HadEnabled
            Catch
            Finally
                ' The writer is closed even when WriteTo or Save throws.
                If xtw IsNot Nothing Then
                    xtw.Close()
                End If
                sw = Nothing
                sb = Nothing
            End Try

        Catch
        Finally
            xmlDoc = Nothing
        End Try
        Return changed
    End Function

    Private Sub lstFound_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstFound.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' IndexFromPoint returns -1 when the click falls outside every item, so the range
            ' check leaves ViewFile empty.
            Dim p As Integer = lstFound.IndexFromPoint(e.X, e.Y)
            If p >= 0 And p < lstFound.Items.Count Then
                ViewFile = lstFound.Items.Item(p).ToString
            Else
                ViewFile = ""
            End If

        End If
    End Sub

    Private Sub tsmiView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmiView.Click
        ' The right-clicked path comes first. Otherwise the code falls back to SelectedItem, which
        ' is the first selected entry when several are selected.
        If ViewFile <> "" Then
            Process.Start("Notepad.Exe", ViewFile)
        ElseIf lstFound.SelectedItem IsNot Nothing Then
            Dim theFile As String = lstFound.SelectedItem.ToString
            Process.Start("Notepad.Exe", theFile)
        Else
            MsgBox("No file is selected              ", MsgBoxStyle.Exclamation, "View in Notepad")
        End If


    End Sub
End Class
