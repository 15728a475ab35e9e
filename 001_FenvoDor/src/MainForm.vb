Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Public Class MainForm

    Const SampleHTML As String = "<html> <head> <meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8""> <META HTTP-EQUIV=""PRAGMA"" CONTENT=""NO-CACHE""> <meta name=""viewport"" content=""initial-scale=1.0""> <title>File Transfer Blocked</title> <style> body {" & _
                                 "  background-color: #FFFFFF;  color: #323232;  font-family: Century Gothic, AvantGarde-Book, sans-serif;  font-weight: 400;  margin: 0 0 25px;  text-align: justify;  font-size: 1em} table {  border: 5px s" & _
                                 "olid #FF9B26;  border-collapse: collapse;  table-layout: fixed;  width: 80%} td {  border-bottom: 1px solid #FF9B26;  padding: 20px;  vertical-align: center} b,strong {  font-weight: 700; " & _
                                 " color: #FF9B26} big {  font-size: 1.5em} img {  border: 0;  -ms-interpolation-mode: bicubic} itsc {  color: #FF9B26;  font-weight: 500} a {  text-decoration: none;  color: #00a8ff} a:hover {  col" & _
                                 "or: #0184c8}</style> </head> <body bgcolor=""#e7e8e9""> <br><img src=""http://www.company.example/static/img/logos/header.png"" WIDTH=""150""> <blockquote> <table> <tr> <td> <big><b>File Transfer" & _
                                 " Blocked</b></big> <p>Transfer of the file you were trying to download or upload has been blocked in accordance with company policy. Please contact the <itsc><a href=""http://intranet.example:8090/portal/page/" & _
                                 "portal/ITSC/SERVICE_PAGE?item_id=1000"" target=""_blank"">IT Service Center</a></itsc> if you believe this is in error.</p> <p><b>File name:</b> Civil3D" & _
                                 "Update_2017-03-27.part02.rar </p><td> <!--- Enter French Translation Here ---> </td> </tr> <tr> <td> <itsc><a href=""http://intranet.example:8090/portal/page/portal/ITSC/SERVICE_PAGE?item_id=1000"" target=""_blank"">IT Service Center</a><br> Phone: (555) 010-0100<br>Toll-Free: (800) 555-0100</itsc> </td> <td><itsc><a href=""http://commun" & _
                                 "ities.example/sites/QuebecFR/Pages/TI.aspx"" target=""_blank"">Centre de service TI</a><br> Téléphone: (555) 010-0100<br>Sans frais: (800) 555-0100</itsc> </td> </tr> </table><br><d" & _
                                 "iag><b>SupportID:</b> PA<br><b>User/IP:</b> corp\user01<br><b>URL:</b> 203.0.113.10<br><b>Category:</b> </diag></body> </html>"

    ''' <summary>
    ''' Number of days to postpone the next check. btnClose_Click sets it to 0, 1 or 7, and
    ''' MainForm_FormClosed reads it: 0 clears the stored date, and any other value stores today
    ''' plus that many days.
    ''' </summary>
    Private DelayTime As Integer = 1
    ''' <summary>
    ''' Running request counter shared by the update downloads and the information document
    ''' download. It is incremented before each request and passed as FileIndex, so every request in
    ''' a session gets a new number.
    ''' </summary>
    Private dlNum As Integer = 0
    ''' <summary>
    ''' Lets MainForm_Shown run the update check only on the first Shown event. It moves from
    ''' CheckNotInitiated to CheckInProgress to CheckComplete.
    ''' </summary>
    Private CheckedForUpdate As CheckedState = CheckedState.CheckNotInitiated
    Private IconRotation As IconState = IconState.Rot0
    ''' <summary>
    ''' Whether cbExtraction reappears after a finished download or a failed install step.
    ''' MainForm_Load sets it.
    ''' </summary>
    Private AltExtractShowDefault As Boolean
    ''' <summary>
    ''' Visibility given to cbManual when the form offers another update after an install or a
    ''' document download.
    ''' </summary>
    Private ManualDownloadShowDefault As Boolean

    ''' <summary>
    ''' Downloader created anew on each accepted download click and reused for every part of that
    ''' update. TimerProgress_Tick reads its MBRead, and the completion handler reads its Result and
    ''' ResponseHTML.
    ''' </summary>
    Private CurrentDownload As GetWebFileClass

    Private m_DownloadStatus As DownloadStatusType
    Private m_DownloadCurrentIndex As Integer
    Private m_DownloadLastIndex As Integer

    ''' <summary>
    ''' True when the Windows foreground window is this form, one of its owned forms or one of its
    ''' MDI children. The extraction wait loop in btnInstall_Click uses it to decide whether to pull
    ''' focus back.
    ''' </summary>
    Private ReadOnly Property IsForegroundWindow() As Boolean
        Get
            Dim fgw As IntPtr = GetForegroundWindow()
            If Me.Handle = fgw Then Return True
            For Each form1 As Form In Me.OwnedForms
                If form1.Handle = fgw Then Return True
            Next
            For Each form2 As Form In Me.MdiChildren
                If form2.Handle = fgw Then Return True
            Next

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Win32 call that returns the handle of the window now in the foreground. It is compared
    ''' against form handles in IsForegroundWindow.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function
    ''' <summary>
    ''' Fallback for when the automatic download can't be used. It writes an HTML page of download
    ''' links into TempFolder and opens it, and the user downloads the parts in a browser. The file
    ''' names here use a fixed ".partNN" pattern, the same one btnInstall_Click checks for. For
    ''' example, FileToDownload "X" with 3 parts gives X.part01.exe, X.part02.rar and X.part03.rar,
    ''' while FileDownloadNoPart with one file gives X.exe.
    ''' </summary>
    Private Sub ManualDownload()
        ' Upper bound DownloadLastIndex - 1 gives exactly DownloadLastIndex slots, indexed from 0
        ' while parts are numbered from 1.
        Dim DownloadFiles(DownloadLastIndex - 1) As String
        For f As Integer = 1 To DownloadLastIndex
            DownloadFiles(f - 1) = FileToDownload & If(FileDownloadNoPart, "", ".part" & Format(f, "00")) & If(f = 1, ".exe", ".rar")
        Next

        Dim outfile As New StreamWriter(Path.Combine(TempFolder, "ManualDownload.html"))
        outfile.Write(CreateHTMLDownload(WebSite, DownloadFiles))
        outfile.Close()

        OpenDocument(Path.Combine(TempFolder, "ManualDownload.html"))

        ' Only OK marks the download as done and enables Install. After Cancel, btnInstall stays
        ' disabled, but the status still ends at Off below.
        If (MsgBoxResult.Ok = MsgBox("A web page with download links should open momentarily. After all files are downloaded, click OK and then proceed to the next step.", MsgBoxStyle.OkCancel + MsgBoxStyle.Information, "Manual Download")) Then
            Me.Activate()

            lblPrimary.Text = FileToDownload & " has been downloaded"
            lblSecondary.Text = "Close " & CurrentProcessFriendlyName & " and click the 'Step 2 - Install Update' button"

            btnDownload.ImageKey = "medium_checkmark.ico"
            btnInstall.Enabled = True

            cbExtraction.Visible = AltExtractShowDefault
        End If

        ' The status passes through AllDone and ends at Off, the only state in which
        ' btnDownload_Click accepts a new download.
        DownloadStatus = DownloadStatusType.AllDone
        SetFormForDownload(False)
        DownloadStatus = DownloadStatusType.Off
    End Sub

    ''' <summary>
    ''' True locks the download controls and starts the marquee. False stops the marquee and
    ''' re-enables only cboDelay, so callers decide on their own whether btnDownload, btnInstall or
    ''' the checkboxes come back.
    ''' </summary>
    Private Sub SetFormForDownload(Download As Boolean)
        If (Download = True) Then
            btnDownload.Enabled = False
            cbManual.Visible = False
            cboDelay.Enabled = False
            ' Turning TopMost off lets other windows, such as the opened download page or the
            ' blocked-transfer viewer, come in front of the form.
            Me.TopMost = False
            ' The controls are repainted at once, because the work that follows can hold the UI
            ' thread before the next normal paint.
            btnDownload.Refresh()
            cboDelay.Refresh()
            cbManual.Refresh()

            pbDownload.Visible = True
            pbDownload.MarqueeAnimationSpeed = 10
            pbDownload.Refresh()
        Else
            pbDownload.MarqueeAnimationSpeed = 0
            pbDownload.Visible = False
            cboDelay.Enabled = True
            GetFocus()
        End If
    End Sub





#Region "Do Updates Code"
    ''' <summary>
    ''' Progress of the multi-part download chain. Off is idle, ReadyForNext means the next part may
    ''' start, Downloading means a part is in flight, and AllDone and Failed are the end states that
    ''' reset to Off.
    ''' </summary>
    Private Enum DownloadStatusType
        Off = 0
        Downloading = 1
        ReadyForNext = 2
        AllDone = 3
        Failed = 999
    End Enum
    Private Property DownloadStatus As DownloadStatusType
        Get
            Return m_DownloadStatus
        End Get
        Set(ByVal value As DownloadStatusType)
            m_DownloadStatus = value
        End Set
    End Property

    Private Property DownloadCurrentIndex As Integer
        Get
            Return m_DownloadCurrentIndex
        End Get
        Set(ByVal value As Integer)
            m_DownloadCurrentIndex = value
        End Set
    End Property

    Private Property DownloadLastIndex As Integer
        Get
            Return m_DownloadLastIndex
        End Get
        Set(ByVal value As Integer)
            m_DownloadLastIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Acts both as the starter and as the completion callback of the download chain, and it
    ''' ignores sender and e. btnDownload_Click calls it first with index 0 and status ReadyForNext,
    ''' which starts part 1. Each part's CompletedEvent routes back here, so when part N succeeds,
    ''' part N+1 starts, until the last part sets AllDone. A failed part ends the chain as Failed.
    ''' </summary>
    Public Sub CurrentDownload_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Dim NewArgs As New GetWebFileClass.WebFileArgumentType
        Dim DLFileName As String
        ' Index 0 means no part has been requested yet, so there is no Result to check and no
        ' timer to stop.
        If (DownloadCurrentIndex > 0) Then
            TimerProgress.Stop()
            If CurrentDownload.Result Then
                If (DownloadCurrentIndex = DownloadLastIndex) Then
                    DownloadStatus = DownloadStatusType.AllDone
                Else
                    DownloadStatus = DownloadStatusType.ReadyForNext
                End If
            Else
                DownloadStatus = DownloadStatusType.Failed
                LogEntries.Add(GetElapsedTime(0) & " - download failed")

                ' A non-empty ResponseHTML is shown as a page in a new HTMLViewer, fed from a
                ' UTF-8 memory stream instead of a URL.
                If CurrentDownload.ResponseHTML <> "" Then
                    'File transfer blocked
                    Dim formHTMLViewer As New HTMLViewer
                    formHTMLViewer.WebBrowser1.DocumentStream = New MemoryStream(Encoding.UTF8.GetBytes(CurrentDownload.ResponseHTML))
                    formHTMLViewer.Show()
                End If

                lblSecondary.Text = "Unable to download all files ..."
                Me.Activate()
            End If
        End If

        ' Example: with DownloadLastIndex 3, when part 2 succeeds the index becomes 3 and the
        ' label reads "Downloading file 3 of 3 ...".
        If (DownloadStatus = DownloadStatusType.ReadyForNext) Then
            DownloadCurrentIndex += 1
            lblSecondary.Text = "Downloading file " & Format(DownloadCurrentIndex, "") & " of " & Format(DownloadLastIndex, "") & " ..."
            ' The base text is kept in Tag so that TimerProgress_Tick can append the current size
            ' each tick without the suffix piling up.
            lblSecondary.Tag = lblSecondary.Text
            lblSecondary.Refresh()

            ' Part 1 is the .exe and every later part is a .rar. The part suffix comes from
            ' FileDownloadPartFormat, or is left out when FileDownloadNoPart is set.
            DLFileName = FileToDownload & If(FileDownloadNoPart, "", Format(DownloadCurrentIndex, FileDownloadPartFormat)) & If(DownloadCurrentIndex = 1, ".exe", ".rar")
            dlNum += 1
            LogEntries.Add(GetElapsedTime(0) & " - downloading file: " & DLFileName)

            NewArgs.SourcePath = WebSite & DLFileName
            NewArgs.DestinationPath = Path.Combine(TempFolder, DLFileName)
            NewArgs.FileIndex = dlNum
            ' Points completion back at this method, which is what continues the chain to the next
            ' part.
            NewArgs.CompletedEvent = AddressOf Me.CurrentDownload_RunWorkerCompleted

            ' The progress label is refreshed every 500 ms while this part downloads.
            TimerProgress.Interval = 500
            TimerProgress.Start()

            ' Set before the worker starts, so the chain is marked busy for the whole transfer.
            DownloadStatus = DownloadStatusType.Downloading
            CurrentDownload.AsyncGetFile.RunWorkerAsync(NewArgs)
        End If

        If (DownloadStatus = DownloadStatusType.AllDone) Then

            '/// Download(s) finished

            Me.Activate()
            lblPrimary.Text = FileToDownload & " has been downloaded"
            lblSecondary.Text = "Close " & CurrentProcessFriendlyName & " and click the 'Step 2 - Install Files' button"

            btnDownload.ImageKey = "medium_checkmark.ico"
            btnInstall.Enabled = True
            cbExtraction.Visible = AltExtractShowDefault
        End If

        ' Both end states restore the form and return to Off. After a failure btnInstall stays
        ' disabled, since only the AllDone branch above enables it.
        If (DownloadStatus = DownloadStatusType.AllDone) Or (DownloadStatus = DownloadStatusType.Failed) Then

            '/// Bail out
            SetFormForDownload(False)
            DownloadStatus = DownloadStatusType.Off
        End If
    End Sub

    ''' <summary>
    ''' MouseDown and MouseUp on each button switch its back color for pressed feedback.
    ''' </summary>
    Private Sub btnDownload_MouseDown(sender As Object, e As MouseEventArgs) Handles btnDownload.MouseDown
        btnDownload.BackColor = SystemColors.InactiveCaption
    End Sub

    Private Sub btnDownload_MouseUp(sender As Object, e As MouseEventArgs) Handles btnDownload.MouseUp
        btnDownload.BackColor = SystemColors.Control
    End Sub

    ''' <summary>
    ''' Entry point of step 1. The Off check rejects clicks while a download chain is active or this
    ''' dialog is still pending.
    ''' </summary>
    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        If (DownloadStatus <> DownloadStatusType.Off) Then
            Exit Sub
        End If

        ' Marked busy before the confirmation box, so a repeat click while the box is open exits
        ' at the check above. Answering No puts it back to Off.
        DownloadStatus = DownloadStatusType.ReadyForNext

        If MsgBox("Please confirm that you have read the information document." & vbLf &
            "Some updates require additional steps to complete." & vbLf &
            vbLf &
            "Details of important changes to the application configuration" & vbLf &
            "may also be included in the update document.",
            MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.DefaultButton2, " Please Confirm") = MsgBoxResult.No Then
            DownloadStatus = DownloadStatusType.Off
            Exit Sub
        End If

        ' FileDownloadCount sets how many parts the chain fetches. Index 0 makes the first handler
        ' call request part 1.
        DownloadLastIndex = FileDownloadCount
        DownloadCurrentIndex = 0

        SetFormForDownload(True)

        If cbManual.Checked Then
            ManualDownload()
        Else
            ' A new SilentBinary downloader is made for this click. Calling the completion handler
            ' directly with Nothing arguments starts the first part.
            CurrentDownload = New GetWebFileClass(GetWebFileClass.GetWebFileType.SilentBinary)
            CurrentDownload_RunWorkerCompleted(Nothing, Nothing)
        End If
    End Sub

    Private Sub btnClose_MouseDown(sender As Object, e As MouseEventArgs) Handles btnClose.MouseDown
        btnClose.BackColor = SystemColors.InactiveCaption
    End Sub

    Private Sub btnClose_MouseUp(sender As Object, e As MouseEventArgs) Handles btnClose.MouseUp
        btnClose.BackColor = SystemColors.Control
    End Sub

    ''' <summary>
    ''' Example: a hidden cboDelay (no more updates) gives 0, which clears the stored wait date on
    ''' close. Selected index 0 gives 1 day, and any other choice gives 7 days.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        If (cboDelay.Visible = False) Then
            DelayTime = 0
        ElseIf (cboDelay.SelectedIndex = 0) Then
            DelayTime = 1
        Else
            DelayTime = 7
        End If
        Me.Close()
    End Sub
    Private Sub btnInstall_MouseDown(sender As Object, e As MouseEventArgs) Handles btnInstall.MouseDown
        btnInstall.BackColor = SystemColors.InactiveCaption
    End Sub

    Private Sub btnInstall_MouseUp(sender As Object, e As MouseEventArgs) Handles btnInstall.MouseUp
        btnInstall.BackColor = SystemColors.Control
    End Sub

    ''' <summary>
    ''' Step 2 of the update. It refuses while the target application runs, checks the manually
    ''' downloaded parts if manual mode is on, extracts and then installs on background workers,
    ''' deletes temporary files, records the installed version, looks for a further update and may
    ''' swap in a new copy of this program. The Static Installing flag blocks re-entry, since the
    ''' wait loops call DoEvents and could otherwise run a second click.
    ''' </summary>
    Private Sub btnInstall_Click(sender As Object, e As EventArgs) Handles btnInstall.Click
        Static Installing As Boolean
        If (Installing = True) Then Exit Sub
        Installing = True

        Dim FocusTaken As Boolean
        Dim NewFileExtract As New ExtractFilesClass
        Dim NewArgs As New ExtractFilesClass.ExtractFilesArgumentType
        Dim NewFileInstall As New InstallFilesClass
        Dim NewInstallArgs As New InstallFilesClass.InstallFilesArgumentType

        btnInstall.Enabled = False
        cbExtraction.Visible = False
        cboDelay.Enabled = False
        btnInstall.Refresh()
        cboDelay.Refresh()

        Dim GoodToGo As Boolean = False
        Dim ManualDownloadPath As String = ""

        ' If the target application is still running, nothing is installed. The user is told to
        ' close it, and Install is offered again.
        If AppRunning(AppName) Then

            ' The log wording depends on which marker the upper-cased AppName contains. The
            ' warning for the first marker also says that shutdown can take time.
            If AppName.ToUpper.Contains("ACAD") Then
                LogEntries.Add(GetElapsedTime(0) & " - detected AutoCAD / Civil 3D running")
            ElseIf AppName.ToUpper.Contains("CAICE") Then
                LogEntries.Add(GetElapsedTime(0) & " - detected CAiCE running")
            Else
                LogEntries.Add(GetElapsedTime(0) & " - detected " & AppName & " running")
            End If


            If AppName.ToUpper.Contains("ACAD") Then
                MsgBox("   " & CurrentProcessFriendlyName & " is still running     " & vbLf & vbLf & "   (" & CurrentProcessFriendlyName & " may take some time to fully shut down)", MsgBoxStyle.Exclamation, "Please Close " & CurrentProcessFriendlyName)
            Else
                MsgBox("   " & CurrentProcessFriendlyName & " is still running     ", MsgBoxStyle.Exclamation, "Please Close " & CurrentProcessFriendlyName)
            End If
            btnInstall.Enabled = True
            cbExtraction.Visible = AltExtractShowDefault
        ElseIf cbManual.Checked Then
            MsgBox("Please locate the first file downloaded using the next dialog. Click OK to continue.", MsgBoxStyle.Information, "Instructions")

            Dim open = New OpenFileDialog()

            ' The dialog starts in the user's Downloads known folder, and the expected first file
            ' name is suggested.
            open.InitialDirectory = KnownFolders.GetPath(KnownFolder.Downloads)
            open.Filter = "exe files (*.exe)|*.exe"
            open.FilterIndex = 1
            open.Multiselect = False
            If FileDownloadNoPart = True Then
                open.FileName = FileToDownload & ".exe"
            Else
                open.FileName = FileToDownload & ".part01.exe"
            End If
            open.RestoreDirectory = True

            If open.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ManualDownloadPath = Path.GetDirectoryName(open.FileName)
                Dim dlLast As Integer = FileDownloadCount
                Dim f As Integer
                Dim ExtFile As String = FileToDownload
                GoodToGo = True
                For f = 1 To dlLast
                    ' Same name pattern as ManualDownload. The first missing part stops the check
                    ' and enables Install again.
                    If File.Exists(Path.Combine(ManualDownloadPath, ExtFile & If(FileDownloadNoPart, "", ".part" & Format(f, "00")) & If(f = 1, ".exe", ".rar"))) = False Then
                        MsgBox("Not all files were found in that location.", MsgBoxStyle.Information, "Cannot Continue")
                        GoodToGo = False
                        btnInstall.Enabled = True
                        cbExtraction.Visible = AltExtractShowDefault
                        Exit For
                    End If
                Next

            Else
                btnInstall.Enabled = True
                cbExtraction.Visible = AltExtractShowDefault
            End If
        Else
            ' Automatic mode has already put the parts in TempFolder, so installation can go
            ' ahead.
            GoodToGo = True
        End If

        If GoodToGo = True Then
            Dim TempFile As String
            Dim ExtFile As String
            Dim f As Integer
            LogEntries.Add(GetElapsedTime(0) & " - extracting files")

            pbDownload.Visible = True
            pbDownload.MarqueeAnimationSpeed = 10
            ' DoEvents lets the marquee appear before the long extraction starts.
            Application.DoEvents()

            ' Name of the first part, with no folder. The folder travels separately in
            ' DestinationPath: TempFolder, or the folder the user picked.
            ExtFile = FileToDownload & If(FileDownloadNoPart, ".exe", ".part01.exe")
            lblPrimary.Text = "Installing: " & FileToDownload
            lblPrimary.Refresh()
            lblSecondary.Text = "Extracting files ..."
            lblSecondary.Refresh()

            FocusTaken = False

            NewArgs.SourcePath = ExtFile
            NewArgs.DestinationPath = If(ManualDownloadPath = "", TempFolder, ManualDownloadPath)
            ' ExtractionType is 1 when cbExtraction is checked and 0 otherwise.
            NewArgs.ExtractionType = If(cbExtraction.Checked, 1, 0)
            NewFileExtract.AsyncExtractFiles.RunWorkerAsync(NewArgs)
            '' Wait for thread to complete
            While NewFileExtract.AsyncExtractFiles.IsBusy
                ' While extraction runs, focus is reclaimed at most once, the first time the form
                ' is found outside the foreground, so later window switches by the user are left
                ' alone. DoEvents keeps the UI responsive during the busy wait.
                If Not IsForegroundWindow And FocusTaken = False Then
                    GetFocus()
                    FocusTaken = True
                End If
                Application.DoEvents()
            End While

            If NewFileExtract.Result Then

                'If copy is successful
                LogEntries.Add(GetElapsedTime(0) & " - copying files to final destination")
                lblSecondary.Text = "Installing update ..."
                lblSecondary.Refresh()
                GetFocus()


                ' The install worker reads from the same folder the extraction used, plus the
                ' update's base name.
                NewInstallArgs.SourcePath = If(ManualDownloadPath = "", TempFolder, ManualDownloadPath)
                NewInstallArgs.SourceFile = FileToDownload
                NewFileInstall.AsyncInstallFiles.RunWorkerAsync(NewInstallArgs)

                '' Wait for thread to complete
                While NewFileInstall.AsyncInstallFiles.IsBusy
                    Application.DoEvents()
                End While

                If NewFileInstall.Result Then
                    LogEntries.Add(GetElapsedTime(0) & " - copying complete, deleting temporary files")

                    ' The extracted folder is removed recursively, then each part file. A single
                    ' Try covers both, so an exception from the folder delete skips the part
                    ' deletes.
                    Dim delFolder As New DirectoryInfo(Path.Combine(TempFolder, FileToDownload))
                    Dim dlLast As Integer = FileDownloadCount
                    ExtFile = FileToDownload
                    Try
                        delFolder.Delete(True)
                        For f = 1 To dlLast
                            TempFile = Path.Combine(TempFolder, ExtFile & If(FileDownloadNoPart, "", ".part" & Format(f, "00")) & If(f = 1, ".exe", ".rar"))
                            If (File.Exists(TempFile)) Then
                                File.Delete(TempFile)
                            End If
                        Next
                    Catch

                    End Try

                    lblPrimary.Text = FileToDownload & " has been applied"
                    ' Records the install in UpdatesCompleted. The version is the text after the
                    ' first underscore of the name, for example "Pkg_4.2" gives "4.2", and a name
                    ' with no underscore is stored whole.
                    UpdatesCompleted.WriteString("Updates Applied", FileToDownload, "Installed")
                    TempFile = FileToDownload
                    If InStr(TempFile, "_") > 0 Then TempFile = Mid(TempFile, InStr(TempFile, "_") + 1)
                    UpdatesCompleted.WriteString("Current Version", "Version", TempFile)


                    btnInstall.ImageKey = "medium_checkmark.ico"

                    ' After GetNextUpdate, while the name is still NONE or ALLDONE,
                    ' NextUpdateChannel is called repeatedly. The loop stops when a real update
                    ' name appears or when NextUpdateChannel returns False.
                    GetNextUpdate()
                    While (FileToDownload = "NONE" Or FileToDownload = "ALLDONE")
                        If NextUpdateChannel = False Then
                            Exit While
                        End If
                    End While

                    If (FileToDownload = "NONE" Or FileToDownload = "ALLDONE") Then
                        Try
                            ' Self-replacement when a UniqueName.new file sits beside this
                            ' program: a stale .old is removed, deleting the .exe is attempted,
                            ' the .exe is moved to .old, and the .new is copied over as the .exe.
                            ' Leftover .old and .new files are removed here if possible, and
                            ' otherwise on the next start in MainForm_Shown. Every error is
                            ' swallowed.
                            Dim sp = Path.Combine(LocalFolder, UniqueName)
                            If File.Exists(sp & ".new") Then
                                If File.Exists(sp & ".old") Then File.Delete(sp & ".old")
                                Try
                                    File.Delete(sp & ".exe")
                                Catch ex2 As Exception

                                End Try
                                File.Move(sp & ".exe", sp & ".old")
                                File.Copy(sp & ".new", sp & ".exe", True)
                                Application.DoEvents()
                                Application.DoEvents() ' Does some delay seem to help?
                                Try
                                    File.Delete(sp & ".old")
                                    File.Delete(sp & ".new")
                                Catch
                                End Try

                            End If
                        Catch ex As Exception
                        End Try

                        LogEntries.Add(GetElapsedTime(0) & " - updates complete, no more updates")
                        lblSecondary.Text = "Update complete - no more updates found"
                        ' Hiding cboDelay makes btnClose_Click choose a delay of 0, which clears
                        ' the stored wait date on close.
                        cboDelay.Visible = False
                    Else
                        LogEntries.Add(GetElapsedTime(0) & " - updates complete, another update is available")
                        MsgBox("   Update was successful, another update is available     ", MsgBoxStyle.Information, "Update Complete")
                        lblSecondary.Text = "Update complete - " & FileToDownload & " is available"

                        ' Another update is waiting, so the form is reset for a fresh step 1.
                        btnDownload.Enabled = True
                        cbExtraction.Visible = False
                        cbManual.Visible = ManualDownloadShowDefault
                        btnDownload.ImageKey = "medium_refresh.ico"
                        btnInstall.ImageKey = "medium_plus.ico"

                    End If
                Else
                    LogEntries.Add(GetElapsedTime(0) & " - copying failed")
                    lblPrimary.Text = FileToDownload & " has not been fully applied"
                    lblSecondary.Text = "Error - not all files were properly installed"
                    btnInstall.Enabled = True
                    cbExtraction.Visible = AltExtractShowDefault
                End If

            Else
                LogEntries.Add(GetElapsedTime(0) & " - extraction failed")
                lblSecondary.Text = "Extraction failed!"
                btnInstall.Enabled = True
                cbExtraction.Visible = AltExtractShowDefault
            End If

            '/// We're done installing, one way or another...get rid of that pesky marquee progress bar
            pbDownload.MarqueeAnimationSpeed = 0
            pbDownload.Visible = False
            Application.DoEvents()

        End If

        ' Reached on every path, including refusals, so the delay choice and the re-entry flag
        ' always come back.
        cboDelay.Enabled = True
        Installing = False
        GetFocus()

    End Sub

    ''' <summary>
    ''' Brings this process to the front with AppActivate by process id, then focuses the form. Any
    ''' exception is ignored.
    ''' </summary>
    Private Sub GetFocus()
        Try
            AppActivate(Process.GetCurrentProcess.Id)
            Me.Focus()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub btnInfo_MouseDown(sender As Object, e As MouseEventArgs) Handles btnInfo.MouseDown
        btnInfo.BackColor = SystemColors.InactiveCaption
    End Sub

    Private Sub btnInfo_MouseUp(sender As Object, e As MouseEventArgs) Handles btnInfo.MouseUp
        btnInfo.BackColor = SystemColors.Control
    End Sub

    ''' <summary>
    ''' Downloads the information document into TempFolder and opens it, waiting synchronously with
    ''' a DoEvents loop. CompletedEvent is Nothing, so the update download chain is not triggered.
    ''' The status label text is restored afterward.
    ''' </summary>
    Private Sub btnInfo_Click(sender As Object, e As EventArgs) Handles btnInfo.Click
        Dim RestoreText As String = lblSecondary.Text
        dlNum += 1
        Dim CurrentDocument As New GetWebFileClass(GetWebFileClass.GetWebFileType.Binary)
        Dim NewArgs As New GetWebFileClass.WebFileArgumentType
        lblSecondary.Text = "Downloading document ..."
        lblSecondary.Refresh()

        pbDownload.Visible = True
        pbDownload.MarqueeAnimationSpeed = 10
        Application.DoEvents()

        '/// Fill out the neccessary elements for the Async function
        NewArgs.SourcePath = WebSite & DownloadInfo
        NewArgs.DestinationPath = Path.Combine(TempFolder, DownloadInfo)
        NewArgs.FileIndex = dlNum
        NewArgs.CompletedEvent = Nothing

        '/// Start the async download
        CurrentDocument.AsyncGetFile.RunWorkerAsync(NewArgs)

        '/// This following line keeps the UI responsive while the download is progressing
        While CurrentDocument.AsyncGetFile.IsBusy
            Application.DoEvents()
        End While

        If CurrentDocument.Result Then
            lblSecondary.Text = "Opening document ..."
            lblSecondary.Refresh()

            If (OpenDocument(Path.Combine(TempFolder, DownloadInfo)) = False) Then
                MsgBox("Unabled to open document:     " & vbLf & vbLf & DownloadInfo, MsgBoxStyle.Critical, "Failed")
            End If
        Else
            MsgBox("Unabled to download document (may already be open):     " & vbLf & vbLf & DownloadInfo, MsgBoxStyle.Critical, "Failed")
        End If

        lblSecondary.Text = RestoreText
        GetFocus()

        '/// Only reset the download button if the current download is not an update
        If FileToDownload <> "NONE" And FileToDownload <> "ALLDONE" Then
            btnDownload.Enabled = True
            cbExtraction.Visible = False
            cbManual.Visible = ManualDownloadShowDefault
        End If

        btnInfo.ImageKey = "medium_checkmark.ico"
        pbDownload.MarqueeAnimationSpeed = 0
        pbDownload.Visible = False
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Double-clicking the form background shows the error log.
    ''' </summary>
    Private Sub MainForm_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ShowErrorLogGeneric()
    End Sub
#End Region

    ''' <summary>
    ''' Acts only when the form was meant to be displayed. With DelayTime 7, today plus 7 days is
    ''' saved under UniqueName with VB SaveSetting, and a failure is reported. With DelayTime 0 the
    ''' saved date is deleted, and errors are ignored.
    ''' </summary>
    Private Sub MainForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Dim today = Date.Today
        If DisplayForm Then
            If DelayTime > 0 Then

                '/// Only want to do something if messagebox displayed
                Try
                    SaveSetting(UniqueName, "Wait Until", "Next Date to Check", today.AddDays(DelayTime))
                Catch
                    MsgBox("Unable to store delay value", MsgBoxStyle.Critical, "Message")
                End Try

            Else

                '/// Only want to do something if messagebox displayed
                Try
                    DeleteSetting(UniqueName, "Wait Until", "Next Date to Check")
                Catch
                End Try

            End If
        End If

    End Sub
    ''' <summary>
    ''' Sets the UI defaults and publishes this form through objMainForm. It takes LocalFolder and
    ''' UniqueName from the executable's path: a program at "D:\Apps\Upd.exe" gives "D:\Apps" and
    ''' "Upd".
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        AltExtractShowDefault = False
        '20180211 turn off manual downloads by default
        '20200825 Turn back on for those pesky proxy issues
        ManualDownloadShowDefault = True

        objMainForm = Me
        LocalFolder = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
        UniqueName = Path.GetFileNameWithoutExtension(Reflection.Assembly.GetExecutingAssembly.Location)

        '/// Two-step process to remove non-UC files
        If UniqueName.ToUpper().Equals("ENGTOOLS22_FENTEVEX_UC") Then
            If File.Exists(Path.Combine(LocalFolder, "FenteVex2019ACDC3DPluginUpdater.exe")) Then File.Delete(Path.Combine(LocalFolder, "FenteVex2019ACDC3DPluginUpdater.exe"))
            If File.Exists(Path.Combine(LocalFolder, "FenteVex2019ACDC3DPluginUpdater.ini")) Then File.Delete(Path.Combine(LocalFolder, "FenteVex2019ACDC3DPluginUpdater.ini"))
            If File.Exists(Path.Combine(LocalFolder, "FenteVex2019ACDC3DPluginUpdater.log")) Then File.Delete(Path.Combine(LocalFolder, "FenteVex2019ACDC3DPluginUpdater.log"))

            If File.Exists(Path.Combine(LocalFolder, "FenteVex2022ACDC3DPluginUpdater.exe")) Then File.Delete(Path.Combine(LocalFolder, "FenteVex2022ACDC3DPluginUpdater.exe"))
            If File.Exists(Path.Combine(LocalFolder, "FenteVex2022ACDC3DPluginUpdater.ini")) Then File.Delete(Path.Combine(LocalFolder, "FenteVex2022ACDC3DPluginUpdater.ini"))
            If File.Exists(Path.Combine(LocalFolder, "FenteVex2022ACDC3DPluginUpdater.log")) Then File.Delete(Path.Combine(LocalFolder, "FenteVex2022ACDC3DPluginUpdater.log"))
        End If

        LogEntries.Add(GetElapsedTime(0) & " - checking for " & UniqueName & " updates")
        ' Command-line arguments go to InitForce. ForceWindow then decides whether this form gets
        ' a taskbar button.
        InitForce(My.Application.CommandLineArgs)

        '/// If we want a particular form looking in the taskbarm then this is the one
        Me.Text = " BC FenteVex DORDANOR Updates"
        If ForceWindow Then
            Me.ShowInTaskbar = True
        End If

    End Sub

    ''' <summary>
    ''' Quarter-turn steps held in IconRotation.
    ''' </summary>
    Private Enum IconState
        Rot0 = 0
        Rot90 = 1
        Rot180 = 2
        Rot270 = 3
    End Enum

    ''' <summary>
    ''' Values used by CheckedForUpdate.
    ''' </summary>
    Private Enum CheckedState
        CheckNotInitiated = 0
        CheckInProgress = 1
        CheckComplete = 2
    End Enum

    ''' <summary>
    ''' Runs the update check once. It first removes .new and .old files left by an earlier
    ''' self-replacement, then calls MainCheck. If DisplayForm is False, the form hides and closes
    ''' without saving a delay. Otherwise it becomes visible, topmost, and ready for step 1.
    ''' </summary>
    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If CheckedForUpdate = CheckedState.CheckNotInitiated Then
            Try
                Dim sp = Path.Combine(LocalFolder, UniqueName)
                If File.Exists(sp & ".new") Then File.Delete(sp & ".new")
                If File.Exists(sp & ".old") Then File.Delete(sp & ".old")
            Catch ex As Exception
            End Try
            CheckedForUpdate = CheckedState.CheckInProgress
            MainCheck()
            CheckedForUpdate = CheckedState.CheckComplete
            If DisplayForm = False Then
                Me.Visible = False
                Me.Close()
            Else
                Me.WindowState = FormWindowState.Normal
                With Me
                    .Opacity = 1
                    .TopMost = True
                End With
                ' Index 0 is the 1-day delay choice in btnClose_Click.
                cboDelay.SelectedIndex = 0

                lblPrimary.Text = FileToDownload & " is available"
                lblSecondary.Text = ""
                cbExtraction.Visible = False
                ' cbExtraction takes cbManual's position, since the two are shown in different
                ' phases.
                cbExtraction.Top = cbManual.Top
                btnInstall.Enabled = False
                pbDownload.Visible = False
                ttHelp.SetToolTip(cbExtraction, " check this box if self-extracting archives are not allowed to run ")
                GetFocus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends the downloaded size to the base text kept in Tag. The custom format "0.00 MB" shows
    ''' 12.345 as "12.35 MB", giving "Downloading file 2 of 3 ... (12.35 MB)".
    ''' </summary>
    Private Sub TimerProgress_Tick(sender As Object, e As EventArgs) Handles TimerProgress.Tick
        lblSecondary.Text = lblSecondary.Tag.ToString & " (" & CurrentDownload.MBRead.ToString("0.00 MB") & ")"
        lblSecondary.Refresh()
    End Sub
End Class
