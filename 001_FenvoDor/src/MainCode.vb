Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Threading.Timer
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Management
Imports System.Collections.ObjectModel
Imports System.Reflection


Module MainCode


    ''' <summary>
    ''' One update channel. Its list name and sites come from the local INI, INIFile and the process
    ''' names from GetWebINI, and the Next* values from GetNextUpdate.
    ''' </summary>
    Public Class WebFileClass
        Public Property Name As String
            Get
                Return sName
            End Get
            Set(ByVal value As String)
                sName = value
            End Set
        End Property
        Public Property WebSite As String
            Get
                Return sWeb
            End Get
            Set(ByVal value As String)
                sWeb = value
            End Set
        End Property
        Public Property AltSite As String
            Get
                Return sAlt
            End Get
            Set(ByVal value As String)
                sAlt = value
            End Set
        End Property
        Public Property INIFile As String
            Get
                Return sFile
            End Get
            Set(ByVal value As String)
                sFile = value
            End Set
        End Property
        Public Property ProcessName As String
            Get
                Return sProcess
            End Get
            Set(ByVal value As String)
                sProcess = value
            End Set
        End Property
        Public Property ProcessFriendlyName As String
            Get
                Return sProcessFriendlyName
            End Get
            Set(ByVal value As String)
                sProcessFriendlyName = value
            End Set
        End Property
        Public Property NextUpdateName As String
            Get
                Return sNextName
            End Get
            Set(ByVal value As String)
                sNextName = value
            End Set
        End Property
        Public Property NextUpdateInfo As String
            Get
                Return sNextInfo
            End Get
            Set(ByVal value As String)
                sNextInfo = value
            End Set
        End Property
        Public Property NextUpdateCount As Integer
            Get
                Return iNextCount
            End Get
            Set(ByVal value As Integer)
                iNextCount = value
            End Set
        End Property
        Public Property NextUpdateNoPart As Boolean
            Get
                Return bNoPart
            End Get
            Set(ByVal value As Boolean)
                bNoPart = value
            End Set
        End Property
        Public Property NextUpdatePartFormat As String
            Get
                Return sPartFormat
            End Get
            Set(ByVal value As String)
                sPartFormat = value
            End Set
        End Property

        Private sName As String
        Private sWeb As String
        Private sAlt As String
        Private sFile As String
        Private sProcess As String
        Private sProcessFriendlyName As String
        Private sNextName As String
        Private sNextInfo As String
        Private sPartFormat As String
        Private bNoPart As Boolean
        Private iNextCount As Integer

    End Class

    'Declare global variables & routines for directory, file and folder functions
    Private strTempFolder As String                 'root of temp folder
    Private iTempNameIndex As Integer               'local count for temp file names

    Private IPChecked As Boolean = False
    Private IPResult As Boolean = False
    ''' <summary>
    ''' One entry per channel. After MainCheck it holds only channels with a pending update.
    ''' </summary>
    Private lstRemoteFiles As New List(Of WebFileClass)
    Public LogEntries As New List(Of String)
    Private strUserName As String                   'user's windows login name
    Private strLocalFolder As String                'network folder with _FenvoDor.INI file
    Private bDisplayForm As Boolean             ' need to display a list of updates
    Private bIsCAiCE As Boolean                 ' as opposed to (e)CS (force no shortcuts)
    Private bMainCheckComplete As Boolean
    Private strUniqueName As String
    Private bForceUpdate As Boolean             ' change SHIFT key to be silent update
    Private bForceWindow As Boolean            ' change CTRL key to be non-silent update
    Private Start_Time As Date                 ' for event tracking
    Private intCurrentFile As Integer
    Public UpdatesCompleted As IniFile              ' list of updates completed on this PC, so far
    Public UpdateLocations As IniFile               ' unique name _FenvoDor.ini

    Public objMainForm As MainForm

    ''' <summary>
    ''' Example: 3.5 seconds after Start_Time with PrefixId 2 gives "(2.0) 003.50". Values over a
    ''' day are reset to "000.00".
    ''' </summary>
    Public Function GetElapsedTime(Optional ByVal PrefixId As Single = 0) As String
        ' This function is used to record the time it takes this process to reach
        ' certain points, while debugging.  The argument can be used to pass along
        ' what point in the procedure this function was called. The text returned 
        ' is elapsed seconds, not beyond midnight.
        Dim strSeconds As String = DateAndTime.Now.Subtract(Start_Time).TotalSeconds.ToString("000.00")
        If Val(strSeconds) > 86400 Then
            strSeconds = "000.00"
        End If
        GetElapsedTime = "(" & PrefixId.ToString("0.0").Trim & ") " & strSeconds
    End Function

    Public Function FirstUpdateChannel() As Boolean
        intCurrentFile = 0
        ' With an empty list Count - 1 is -1, so this returns False.
        FirstUpdateChannel = intCurrentFile <= lstRemoteFiles.Count - 1
    End Function

    ''' <summary>
    ''' Advances to the next channel and recomputes its pending update. At the last channel it
    ''' returns False and leaves the index unchanged.
    ''' </summary>
    Public Function NextUpdateChannel() As Boolean
        If intCurrentFile < lstRemoteFiles.Count - 1 Then
            intCurrentFile += 1
            GetNextUpdate()
            NextUpdateChannel = True
        Else
            NextUpdateChannel = False
        End If
    End Function

    ''' <summary>
    ''' These read the channel at intCurrentFile, so they fail when lstRemoteFiles is empty or the
    ''' index is past its end.
    ''' </summary>
    Public ReadOnly Property AltWebSite As String
        Get
            Return lstRemoteFiles(intCurrentFile).AltSite
        End Get
    End Property

    Public ReadOnly Property WebSite As String
        Get
            Return lstRemoteFiles(intCurrentFile).WebSite
        End Get
    End Property

    Public ReadOnly Property AppName As String
        Get
            Return lstRemoteFiles(intCurrentFile).ProcessName
        End Get
    End Property

    Public ReadOnly Property CurrentProcessFriendlyName As String
        Get
            Return lstRemoteFiles(intCurrentFile).ProcessFriendlyName
        End Get
    End Property

    Public ReadOnly Property FileToDownload As String
        Get
            Return lstRemoteFiles(intCurrentFile).NextUpdateName
        End Get
    End Property

    Public ReadOnly Property FileDownloadCount As Integer
        Get
            Return lstRemoteFiles(intCurrentFile).NextUpdateCount
        End Get
    End Property

    Public ReadOnly Property FileDownloadNoPart As Boolean
        Get
            Return lstRemoteFiles(intCurrentFile).NextUpdateNoPart
        End Get
    End Property

    Public ReadOnly Property FileDownloadPartFormat As String
        Get
            Return lstRemoteFiles(intCurrentFile).NextUpdatePartFormat
        End Get
    End Property

    Public ReadOnly Property DownloadInfo As String
        Get
            Return lstRemoteFiles(intCurrentFile).NextUpdateInfo
        End Get
    End Property

    Public ReadOnly Property TempFolder As String
        Get
            Return strTempFolder
        End Get
    End Property

    Public ReadOnly Property TempFileName As String
        Get
            ' Every read consumes a number. MainCheck resets it to 0, so each run reuses the same
            ' names starting at Temp0001.ini.
            iTempNameIndex += 1
            Return "Temp" & iTempNameIndex.ToString("D4") & ".ini"
        End Get
    End Property

    Public Property UniqueName As String
        Get
            Return strUniqueName
        End Get
        Set(ByVal value As String)
            strUniqueName = value
        End Set
    End Property

    Public ReadOnly Property DisplayForm As Boolean
        Get
            Return bDisplayForm
        End Get
    End Property

    Public ReadOnly Property MainCheckComplete As Boolean
        Get
            Return bMainCheckComplete
        End Get
    End Property

    Public ReadOnly Property IsCAiCE As Boolean
        Get
            Return bIsCAiCE
        End Get
    End Property

    Public ReadOnly Property UserName As String
        Get
            Return strUserName
        End Get
    End Property

    Public Property LocalFolder As String
        Get
            Return strLocalFolder
        End Get
        Set(ByVal value As String)
            strLocalFolder = value
        End Set
    End Property

    Public ReadOnly Property ForceUpdate As Boolean
        Get
            Return bForceUpdate
        End Get
    End Property

    Public ReadOnly Property ForceWindow As Boolean
        Get
            Return bForceWindow
        End Get
    End Property

    Private Function CheckLaunchMethod() As String
        ' Verify whether launched from Windows Explorer.
        ' Return the parent process name in upper case, or "unknown" on
        ' error.
        Dim myParentProcesssName As String

        Try
            Dim myPid As Integer
            Dim myParentPid As Integer

            myPid = Process.GetCurrentProcess.Id
            ' WMI is used because Process exposes no parent id. Any failure, such as the parent
            ' having exited, yields "unknown".
            With New System.Management.ManagementObject("Win32_Process.Handle='" & myPid & "'")
                myParentPid = CInt(.Item("ParentProcessID"))
            End With
            myParentProcesssName = Process.GetProcessById(myParentPid).ProcessName.ToUpper
        Catch
            myParentProcesssName = "unknown"
        End Try
        Return myParentProcesssName
    End Function

    ''' <summary>
    ''' Sets the force flags and creates the temp folder. Call it after UniqueName and LocalFolder
    ''' are set and before MainCheck. A first argument containing FORCE in any case, such as
    ''' "/force", turns on window mode. The launching process is only checked when there are no
    ''' arguments.
    ''' </summary>
    Public Sub InitForce(ByVal CommandLine As ReadOnlyCollection(Of String))
        Dim f As FileInfo

        bForceWindow = False
        bForceUpdate = False
        If CommandLine.Count > 0 Then
            ' look for "force" parameter as 1st parameter
            If CommandLine(0).Trim.ToUpper.Contains("FORCE") Then
                bForceWindow = True
                LogEntries.Add(GetElapsedTime & " - force (non silent) mode is on via command line")
            End If
        Else            'no command line - check for launched from Explorer 
            ' A launch from Explorer has no arguments and Explorer as parent, and is treated as a
            ' manual, visible check.
            If CheckLaunchMethod() = "EXPLORER" Then
                bForceWindow = True
                LogEntries.Add(GetElapsedTime & " - force (non silent) mode is on, running from Explorer")
            End If
        End If

        'set up temp folder

        If MakeTempFolder() = False Then
            If MsgBoxResult.Ok = MsgBox("Error creating temp folder for updates.     " + vbLf + vbLf + _
                                    "Click OK to view detailed information.", _
                                    vbOKCancel Or MsgBoxStyle.Information, "Exiting") Then
                ShowErrorLog()
                Exit Sub
            End If
        Else
            ' Only checked when the temp folder exists. A "Force Updates.ini" in the local folder
            ' lets checks run inside the remind and wait periods and accepts lists that disable
            ' updates.
            f = New FileInfo(IO.Path.Combine(LocalFolder, "Force Updates.ini"))
            If f.Exists Then
                bForceUpdate = True
                LogEntries.Add(GetElapsedTime & " - force (non silent) mode is on via INI file")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the local INI, applies the registry delays, fetches each channel's list, and leaves
    ''' lstRemoteFiles holding only channels with a pending update. UniqueName and LocalFolder must
    ''' be set and InitForce run first, since the temp folder and force flags come from there.
    ''' </summary>
    Public Sub MainCheck()
        ' main function

        Dim bDoWarning As Boolean = False

        ' Set first, because every log line times itself against Start_Time.
        Start_Time = Now

        ' Raises the per-host connection cap so parallel downloads from the same site are not
        ' queued.
        ServicePointManager.DefaultConnectionLimit = 20

        TestInternetProxy()
        bDisplayForm = False
        'set up temp folder space defaults & create physical temp folder
        iTempNameIndex = 0
        strUserName = Environ("USERNAME").Trim.ToUpper
        ' look for _FenvoDor.INI file or _CAiCEUpdate.INI
        Dim f As New FileInfo(IO.Path.Combine(LocalFolder, UniqueName & ".ini"))
        Dim alternateURL As String
        Dim mainURL As String
        Dim reminderTimeStamp As String
        Dim updateFile As String
        ' "xx" stands for a missing or blank value throughout. An alternate of "xx" means only the
        ' main site is tried.
        If f.Exists Then
            UpdateLocations = New IniFile(f.FullName)
            mainURL = UpdateLocations.GetString("Update Locations", "Main", "xx")
            alternateURL = UpdateLocations.GetString("Update Locations", "Secondary", "xx")
            updateFile = UniqueName & ".txt"
            If mainURL = "" Then mainURL = "xx"
            If alternateURL = "" Then alternateURL = "xx"
            If updateFile = "" Then updateFile = "xx"

            If updateFile <> "xx" And mainURL <> "xx" Then
                ' valid main update name & url
                lstRemoteFiles.Add(New WebFileClass With {.Name = updateFile, .WebSite = mainURL, .AltSite = alternateURL})
                ' note main update
                LogEntries.Add(GetElapsedTime & " - main update " & updateFile & " uses main website (" & If(mainURL = "xx", "none specified", mainURL) & ")")
                LogEntries.Add(GetElapsedTime & " - main update " & updateFile & " uses alternate website (" & If(alternateURL = "xx", "none specified", alternateURL) & ")")
            Else
                LogEntries.Add(GetElapsedTime & " - main update file not found")
            End If

            For i As Integer = 0 To lstRemoteFiles.Count - 1
                Dim w = lstRemoteFiles(i)
                LogEntries.Add(GetElapsedTime & " - remote file: " & w.Name & " " & w.WebSite)
                If w.AltSite <> "xx" Then
                    LogEntries.Add(GetElapsedTime & " - remote file: " & w.Name & " " & w.AltSite)
                End If
            Next

            ' Either button leaves here; OK only shows the log first.
            If lstRemoteFiles.Count = 0 Then
                LogEntries.Add(GetElapsedTime & " - data is missing from update locations INI file - no remote files specified")
                If MsgBoxResult.Ok = MsgBox("Update Locations INI file, data is missing." + vbLf + vbLf + _
                                        "Click OK to view detailed information.", _
                                        vbOKCancel Or MsgBoxStyle.Information, "Exiting") Then

                    ShowErrorLog()
                    Exit Sub
                End If
                Exit Sub
            End If
        Else
            LogEntries.Add(GetElapsedTime & " - update locations INI file is missing (" & f.Name & ")")
            If MsgBoxResult.Ok = MsgBox("Update Locations INI file is missing." + vbLf + vbLf + _
                                        "Click OK to view detailed information.", _
                                        vbOKCancel Or MsgBoxStyle.Information, "Exiting") Then
                ShowErrorLog()
                Exit Sub
            End If
            Exit Sub
        End If

        '
        ' if a reminder time stamp is present in the registry, and it hasn't expired, exit
        Dim currentDate As Date = Date.Today
        reminderTimeStamp = GetSetting(UniqueName, "Wait Until", "Next Date to Check", "xx")
        ' An unreadable date is parsed as yesterday and so counts as expired. A stored date of
        ' today or later stops a silent check, while forced runs carry on. E.g. a date of tomorrow
        ' gives a difference of 1, so the check waits.
        If reminderTimeStamp = "xx" Then
            LogEntries.Add(GetElapsedTime & " - remind period has passed")
        Else
            ' check to see if remind period (usually one day) is expired
            ' if there is NO reminder timestamp or if it has expired, allow user to see "All Done" update
            If 0 > DateDiff(DateInterval.Day, currentDate, ParseDate(reminderTimeStamp, currentDate.AddDays(-1))) Then
                ' remind period expired
                DeleteSetting(UniqueName, "Wait Until", "Next Date to Check")
                LogEntries.Add(GetElapsedTime & " - ignore reminders period has passed, as requested by user")
            Else
                ' remind vbAbort
                If ForceUpdate.Equals(False) And ForceWindow.Equals(False) Then
                    'even though there may be updates, they've asked to wait
                    LogEntries.Add(GetElapsedTime & " - silent check aborted per user request to ignore update reminders for 1 day or 1 week")
                    Exit Sub
                End If

            End If
        End If
        'next, do a test to see if we were canceled in the last 12 hours
        reminderTimeStamp = GetSetting(UniqueName, "Check", "Last Check", "xx")
        ' Last Check is written only after a site answered. An unparsable value defaults to one
        ' day back (24 hours) and expires. Silent runs need more than 12 hours since the stored
        ' time.
        If reminderTimeStamp = "xx" Then
            LogEntries.Add(GetElapsedTime & " - no previous silent check with no updates")
        Else
            ' check to see if minimum amount of time has passed before trying again
            ' if there is NO reminder timestamp or if it has expired, allow user to see "All Done" update
            If DateDiff(DateInterval.Hour, ParseDate(reminderTimeStamp, Date.Now.AddDays(-1)), Date.Now) > 12 Then
                ' more than 12 hours have expired
                LogEntries.Add(GetElapsedTime & " - at least 12 hours have passed since last silent check with no updates")
                DeleteSetting(UniqueName, "Check", "Last Check")
            Else
                ' remind vbAbort
                If ForceUpdate.Equals(False) And ForceWindow.Equals(False) Then
                    'even though there may be updates, they've asked to wait
                    LogEntries.Add(GetElapsedTime & " - wait longer to do another silent check")
                    Exit Sub
                End If

            End If
        End If
        ' Must exist before GetNextUpdate runs, because it reads this file's "Updates Applied"
        ' section.
        UpdatesCompleted = New IniFile(System.IO.Path.Combine(LocalFolder, strUniqueName & ".log"))

        Dim bHasUpdatesDisabled As Boolean = False
        Dim bHasUpdates As Boolean = False
        Dim bHasNoUpdates As Boolean = False

        intCurrentFile = 0
        ' intCurrentFile only advances when a channel is kept. RemoveAt shifts the next channel
        ' into the same index, so the loop ends with only channels that have a pending update.
        While intCurrentFile < lstRemoteFiles.Count

            Dim w = lstRemoteFiles(intCurrentFile)
            ' GetWebINI takes WebSite, INIFile, ProcessName and ProcessFriendlyName ByRef, so
            ' Visual Basic copies its changes back into these properties on return. AltSite is
            ' passed ByVal and keeps its configured value.
            GetWebINI(w.Name, w.WebSite, w.AltSite, w.INIFile, w.ProcessName, w.ProcessFriendlyName)

            ' ini file is empty - web site is messed up
            ' ini file has data but file specified does not exist
            ' ini file has data but it says CONTROL PANEL RULES
            If w.INIFile.Length > 0 And Not (w.INIFile.Equals("DISABLED")) Then
                GetNextUpdate()
                If w.NextUpdateName = "ALLDONE" Then
                    ' end point 
                    bHasNoUpdates = True
                    LogEntries.Add(GetElapsedTime & " - valid remote file: " & w.Name & " " & w.WebSite & " - successfully downloaded")
                    LogEntries.Add(GetElapsedTime & " - no new updates")
                    lstRemoteFiles.RemoveAt(intCurrentFile)
                ElseIf w.NextUpdateName = "NONE" Then
                    ' This flag marks a list with no entries at all; its message below reads "No
                    ' updates".
                    bHasUpdates = True
                    LogEntries.Add(GetElapsedTime & " - valid remote file: " & w.Name & " " & w.WebSite & " - successfully downloaded")
                    LogEntries.Add(GetElapsedTime & " - no updates")
                    lstRemoteFiles.RemoveAt(intCurrentFile)
                Else
                    LogEntries.Add(GetElapsedTime & " - valid remote file: " & w.Name & " " & w.WebSite & " - successfully downloaded")
                    LogEntries.Add(GetElapsedTime & " - updates available")
                    intCurrentFile += 1
                End If

            ElseIf w.INIFile.Length = 0 Then
                LogEntries.Add(GetElapsedTime & " - invalid remote file: " & w.Name & " " & w.WebSite & " - not able to download")
                lstRemoteFiles.RemoveAt(intCurrentFile)
            ElseIf w.INIFile = "DISABLED" Then
                ' if we're not forcing the download, then don't check for updates
                bHasUpdatesDisabled = True
                LogEntries.Add(GetElapsedTime & " - valid remote file: " & w.Name & " " & w.WebSite & " - successfully downloaded")
                LogEntries.Add(GetElapsedTime & " - updates disabled")
                lstRemoteFiles.RemoveAt(intCurrentFile)

            End If

        End While

        ' Any value containing Y, such as "Yes", opens the log.
        If UpdatesCompleted.GetString("User Configuration", "ShowLog", "NO").ToUpper.Contains("Y") Then
            ShowErrorLog()
        End If

        ' FirstUpdateChannel resets the index to 0. Each remaining channel's pending update was
        ' already found in the loop above.
        If FirstUpdateChannel() Then
            bDisplayForm = True
            Exit Sub
        Else
            If ForceUpdate OrElse ForceWindow Then

                If bHasUpdatesDisabled Then
                    MsgBox("Connection to web site was successful. Updates are" + vbLf + "currently disabled - website maintenance.", MsgBoxStyle.Information, "Check Complete")
                    If My.Computer.Keyboard.ShiftKeyDown OrElse My.Computer.Keyboard.AltKeyDown OrElse My.Computer.Keyboard.CtrlKeyDown Then ShowErrorLog()
                ElseIf bHasNoUpdates Then
                    MsgBox("Update check was successful. No new updates" + vbLf + "are available at this time.", MsgBoxStyle.Information, "Check Complete")
                    If My.Computer.Keyboard.ShiftKeyDown OrElse My.Computer.Keyboard.AltKeyDown OrElse My.Computer.Keyboard.CtrlKeyDown Then ShowErrorLog()
                ElseIf bHasUpdates Then
                    MsgBox("Update check was successful. No updates" + vbLf + "are available at this time.", MsgBoxStyle.Information, "Check Complete")
                    If My.Computer.Keyboard.ShiftKeyDown OrElse My.Computer.Keyboard.AltKeyDown OrElse My.Computer.Keyboard.CtrlKeyDown Then ShowErrorLog()
                End If

            End If
        End If


        ' Reaching any site records the check time, so silent runs skip the next 12 hours even
        ' when nothing was found.
        If (bHasUpdatesDisabled Or bHasNoUpdates Or bHasUpdates) Then
            SaveSetting(UniqueName, "Check", "Last Check", Date.Now.ToString)
            If ForceUpdate OrElse ForceWindow Then
                If My.Computer.Keyboard.CtrlKeyDown AndAlso My.Computer.Keyboard.ShiftKeyDown Then
                    ShowErrorLog()
                End If
            End If
            Exit Sub
        End If

        '
        ' if we can't access the website, then display warning
        ' if forced manually from system tray, display every time
        ' if forced silently from system startup, display no more than once a week	       

        'get previous warning date
        Dim currentDate2 As Date = Date.Today
        reminderTimeStamp = GetSetting(UniqueName, "Check", "Last Warning", "xx")
        ' With no previous warning, warn now. An unparsable date defaults to eight days back so
        ' the warning shows. Otherwise silent runs warn at most once per 7 days.
        If reminderTimeStamp = "xx" Then
            bDoWarning = True
        Else
            ' check to see if remind period is expired (more than 7 days ago)
            ' if there is NO reminder timestamp or if it has expired, allow user to see "All Done" update
            If DateDiff(DateInterval.Day, ParseDate(reminderTimeStamp, currentDate2.AddDays(-8)), currentDate2) >= 7 Then
                'remind period expired
                bDoWarning = True
                LogEntries.Add(GetElapsedTime & " - seven days since last web connection warning")
            End If
        End If
        If ForceUpdate Or ForceWindow Or bDoWarning Then
            ' if unable to connect due to firewall or internet connection down
            ' show warning
            LogEntries.Add(GetElapsedTime & " - unable to check for updates, display warning and set new delay")
            ' Stores today's date, so the 7-day count runs in whole days.
            SaveSetting(UniqueName, "Check", "Last Warning", currentDate2)
            If MsgBoxResult.Ok = MsgBox("Unable to check for updates. This requires an internet connection and access to a Fabrikam website." & vbLf & vbLf & _
                                            "Click OK for detailed information.", vbOKCancel Or MsgBoxStyle.Information, "Warning") Then
                ShowErrorLog()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Tries CDate, then Date.Parse, both culture dependent. On failure it returns defaultDate,
    ''' which callers choose so that a bad value counts as expired.
    ''' </summary>
    Private Function ParseDate(ByVal strDate As String, ByVal defaultDate As Date) As Date
        Try
            ParseDate = CDate(strDate)
        Catch
            Try
                ParseDate = Date.Parse(strDate)
            Catch
                ParseDate = defaultDate
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Downloads the update list from the main site and, unless sAltSite is "xx", from the
    ''' alternate site at the same time, into two temp INI files. On return sFilename is "" when
    ''' neither file was usable, "DISABLED" when the file used turns updates off, or else the temp
    ''' file name of the site that supplied it.
    ''' </summary>
    Private Sub GetWebINI(ByVal sWebTxtName As String, ByRef sWebSite As String, ByVal sAltSite As String, ByRef sFilename As String, ByRef sProcess As String, ByRef sFriendly As String)
        'this can result in a blank webIni file, yet the download returns true
        'make temp file copy - primary
        Dim GetWebFile As New GetWebFileClass(GetWebFileClass.GetWebFileType.MainList)
        Dim GetFileArguments As New GetWebFileClass.WebFileArgumentType
        'make temp file copy - alternate 
        Dim GetWebFile2 As New GetWebFileClass(GetWebFileClass.GetWebFileType.AlternateList)
        Dim GetFileArguments2 As New GetWebFileClass.WebFileArgumentType
        'make temp file 
        Dim WebIniCopy As IniFile
        Dim WebOK As Boolean = False
        Dim WebIniCopy2 As IniFile
        Dim bUseAlternate As Boolean = False
        Dim strAllowUpdate As String
        sFilename = ""

        ' Each read of TempFileName takes a new name, so one call uses two consecutive temp files,
        ' e.g. Temp0001.ini for the main site and Temp0002.ini for the alternate.
        Dim TempWebIniFile As String = TempFileName
        'copy temp webini file from primary web site
        WebIniCopy = New IniFile(IO.Path.Combine(TempFolder, TempWebIniFile))
        Dim TempWebIni2 As String = TempFileName
        'copy temp webini file from alternate web site
        WebIniCopy2 = New IniFile(IO.Path.Combine(TempFolder, TempWebIni2))


        LogEntries.Add(GetElapsedTime & " - attempting to retrieve " & sWebTxtName & " from " & sWebSite)
        ' Site and list name are joined with no separator, so each website value must end with the
        ' path delimiter.
        GetFileArguments.SourcePath = sWebSite & sWebTxtName
        GetFileArguments.DestinationPath = WebIniCopy.FileName
        GetFileArguments.CompletedEvent = Nothing
        GetWebFile.AsyncGetFile.RunWorkerAsync(GetFileArguments)

        If sAltSite.Equals("xx") Then
            'skip this step

        Else
            ' start up the second process file
            LogEntries.Add(GetElapsedTime & " - attempting to retrieve " & sWebTxtName & " from " & sAltSite)
            GetFileArguments2.SourcePath = sAltSite & sWebTxtName
            GetFileArguments2.DestinationPath = WebIniCopy2.FileName
            GetFileArguments2.CompletedEvent = Nothing
            GetWebFile2.AsyncGetFile.RunWorkerAsync(GetFileArguments2)
        End If
        'check if web ini is complete
        While GetWebFile.AsyncGetFile.IsBusy
            ' DoEvents keeps the message loop running while this loop polls until a download ends.
            System.Windows.Forms.Application.DoEvents()
            ' if the alternate site has returned, then break out of this loop
            If Not (sAltSite.Equals("xx")) Then
                If Not (GetWebFile2.AsyncGetFile.IsBusy) Then
                    LogEntries.Add(GetElapsedTime & " - alternate site returned first")
                    bUseAlternate = True
                    Exit While
                End If
                System.Windows.Forms.Application.DoEvents()
            End If
        End While
        ' The loop above also ends when the alternate finishes first, so the main download may
        ' still be running here. In that case WebOK stays False until the main download is waited
        ' for below.
        WebOK = Not (GetWebFile.AsyncGetFile.IsBusy)  ' isBusy=false, is complete

        If WebOK Then
            ' this is an unreliable indicator when a file is not found. We really don't know
            WebOK = GetWebFile.Result
            LogEntries.Add(GetElapsedTime & " - retrieve " & sWebTxtName & " from " & sWebSite & " returned " & If(WebOK, "success", "failure"))
        Else
            If bUseAlternate = True Then
                LogEntries.Add(GetElapsedTime & " - retrieve " & sWebTxtName & " from " & sWebSite & " DID NOT return before alternate site")
            Else
                LogEntries.Add(GetElapsedTime & " - retrieve " & sWebTxtName & " from " & sWebSite & " DID NOT return")
            End If

            ' if the alternate site is also done, then return failure
            ' leave WebOK set to false, see if the alternate is true
            '
        End If

        If Not (sAltSite.Equals("xx")) Then

            ' It is only worth blocking until the alternate finishes when the main site has not
            ' already given a good result: a file that lacks "Allow User Updates" is not one.
            If Not (WebOK) OrElse WebIniCopy.GetString("Updates Enabled", "Allow User Updates", "xxx").ToUpper.Equals("XXX") Then
                While GetWebFile2.AsyncGetFile.IsBusy
                    System.Windows.Forms.Application.DoEvents()
                End While
            End If

            ' If the main site succeeded, the alternate may still be busy here. That counts as not
            ' returned, and the main result is used.
            bUseAlternate = Not (GetWebFile2.AsyncGetFile.IsBusy)  ' isBusy=false, is complete

            If bUseAlternate Then
                ' this is an unreliable indicator when a file is not found. We really don't know
                bUseAlternate = GetWebFile2.Result
                LogEntries.Add(GetElapsedTime & " - retrieve " & sWebTxtName & " from " & sAltSite & " returned " & If(bUseAlternate, "success", "failure"))
            Else
                LogEntries.Add(GetElapsedTime & " - retrieve " & sWebTxtName & " from " & sAltSite & " DID NOT return")
            End If

            ' The alternate failed, is still running or lacks "Allow User Updates", so fall back to
            ' waiting for the main download. This loop blocks until it completes, however long that
            ' takes.
            If Not (bUseAlternate) OrElse WebIniCopy2.GetString("Updates Enabled", "Allow User Updates", "xxx").ToUpper.Equals("XXX") Then
                While GetWebFile.AsyncGetFile.IsBusy
                    System.Windows.Forms.Application.DoEvents()
                End While
                WebOK = GetWebFile.Result
                LogEntries.Add(GetElapsedTime & " - retrieve " & sWebTxtName & " from " & sWebSite & " returned " & If(WebOK, "success", "failure"))
            End If
        End If

        ' A missing "Allow User Updates" value means the file is treated as invalid. Any value
        ' without TRUE disables updates unless ForceUpdate is set, in which case the file is used
        ' anyway.
        If WebOK Then
            ' we're OK on the main site
            strAllowUpdate = WebIniCopy.GetString("Updates Enabled", "Allow User Updates", "xxx")
            If strAllowUpdate.ToUpper.Equals("XXX") Then
                LogEntries.Add(GetElapsedTime & " - file is not valid")
            ElseIf strAllowUpdate.ToUpper.Contains("TRUE") = False And ForceUpdate = False Then
                LogEntries.Add(GetElapsedTime & " - updates are disabled temporarily for website maintenance")
                sFilename = "DISABLED"
            Else
                ' allowupdate is either TRUE or FALSE
                LogEntries.Add(GetElapsedTime & " - main site file is valid")
                ' sAltSite is ByVal, so this only stops the alternate block below from replacing a
                ' valid main file. The caller's AltSite is untouched.
                sAltSite = "xx"                                     ' force to override bUseAlternate because we've completed the first site
                bUseAlternate = False
                sFilename = TempWebIniFile
                sProcess = WebIniCopy.GetString("Updates Enabled", "Check Running Process", "NULL").ToUpper
                sFriendly = WebIniCopy.GetString("Updates Enabled", "Application Friendly Name", "Application")
            End If
        End If

        If bUseAlternate Then
            strAllowUpdate = WebIniCopy2.GetString("Updates Enabled", "Allow User Updates", "xxx")
            If strAllowUpdate.ToUpper.Equals("XXX") Then
                ' The main file has already set DISABLED, so an invalid alternate leaves that
                ' result in place instead of logging a second failure.
                If sFilename = "DISABLED" Then
                    'since we disabled the alternate
                    sAltSite = "xx"
                Else
                    LogEntries.Add(GetElapsedTime & " - alternate site file is not valid")
                End If

            ElseIf strAllowUpdate.ToUpper.Contains("TRUE") = False And ForceUpdate = False Then
                LogEntries.Add(GetElapsedTime & " - updates are disabled temporarily for website maintenance")
                ' A disabled alternate overrides an earlier outcome, including a main file that
                ' was invalid.
                sFilename = "DISABLED"
            Else
                ' allowupdate is either TRUE or FALSE
                LogEntries.Add(GetElapsedTime & " - alternate site file is valid")
                sFilename = TempWebIni2
                ' Copied back to the caller's WebSite, so later log lines and downloads name the
                ' alternate site as the source.
                sWebSite = sAltSite           ' this is done so that other site references show correct source
                sAltSite = "xx"
                sProcess = WebIniCopy2.GetString("Updates Enabled", "Check Running Process", "NULL").ToUpper
                sFriendly = WebIniCopy2.GetString("Updates Enabled", "Application Friendly Name", "Application")
            End If

        End If

    End Sub

    Public Sub ShowErrorLogGeneric()
        ' generic version that allows user to copy custom text first
        Dim errDisplay As New ResultForm()

        errDisplay.lblMain.Text = "This is a list of logged messages for diagnostic purposes:"
        errDisplay.ShowDialog()
        errDisplay.Dispose()
    End Sub

    Public Sub ShowErrorLog()
        Dim errDisplay As New ResultForm()
        errDisplay.ShowDialog()
        errDisplay.Dispose()
    End Sub

    ''' <summary>
    ''' Scans "Updates Available" in the current channel's list from 1_Name upward and stores the
    ''' first update this user is allowed and has not yet applied. UpdatesCompleted and the
    ''' channel's INIFile must be set first, which MainCheck does before calling it.
    ''' </summary>
    Public Sub GetNextUpdate()
        ' determine which update is needed
        ' key counter=300
        ' key update_#_name (can contain paths)
        ' key download_info is short sentence about the update, and are comma delimited
        ' key update_#_count defaults to 1 if key is not present
        Dim DownloadCount As Integer
        Dim strDownloadName As String
        Dim strInfo As String
        Dim strRestricted As String
        Dim strParts As String
        Dim bIsRestricted As Boolean
        Dim bNoParts As Boolean
        Dim w As WebFileClass
        Dim UpdateList As IniFile

        w = lstRemoteFiles(intCurrentFile)

        UpdateList = New IniFile(IO.Path.Combine(TempFolder, w.INIFile))
        Dim Index As Integer = 0

        While True
            Index += 1
            ' The format "0'_Name'" builds the key, e.g. index 3 reads "3_Name". The default "***"
            ' marks a missing key and ends the scan.
            strDownloadName = UpdateList.GetString("Updates Available", Index.ToString("0'_Name'"), "***").Trim
            strInfo = UpdateList.GetString("Updates Available", Index.ToString("0'_Info'"), "").Trim
            ' A missing _Count key comes back as 1 here.
            DownloadCount = UpdateList.GetInteger("Updates Available", Index.ToString("0'_Count'"), 1)
            ' Example parts formats: ".part00" becomes "'.part'00", so part 1 formats as
            ' ".part01". "00" has its zero first and is kept as is. A value with no zero, or one
            ' containing "none" in any case, becomes "" and sets the no-parts flag.
            strParts = UpdateList.GetString("Updates Available", Index.ToString("0'_Parts'"), ".part00").Trim

            ' add quotes around the prefix b4 where the first zero shows up
            ' if removal of the zeros results in no format, then prefix will be "NONE". 
            ' ".part00" will return prefix as nothing
            If strParts.IndexOf("0") < 0 Then
                strParts = "None"
            ElseIf strParts.IndexOf("0") > 0 Then
                'quote the left side of the string
                strParts = "'" & strParts.Substring(0, strParts.IndexOf("0")) & "'" & strParts.Substring(strParts.IndexOf("0"))
            End If
            If strParts.ToUpper.Contains("NONE") Then
                strParts = ""
            End If
            bNoParts = strParts.Equals("")
            ' A missing or blank _Restricted key makes the update apply to every user.
            strRestricted = UpdateList.GetString("Updates Available", Index.ToString("0'_Restricted'"), UserName)
            If strRestricted = "" Then
                strRestricted = UserName
            End If
            ' Commas are added on both sides so only whole names match, e.g. "ABC,DEF" matches
            ' user DEF but not DE. Entries must have no spaces after the commas, since ", DEF"
            ' would not match.
            bIsRestricted = ("," & strRestricted & ",").ToUpper.Contains("," & UserName & ",")

            ' a valid update ini file is needed & path
            If strDownloadName = "***" Then
                ' A missing 1_Name means the list has no updates at all (NONE). A missing later
                ' key means every listed update was already applied or is not for this user
                ' (ALLDONE).
                If Index = 1 Then
                    ' this is the 1st item
                    LogEntries.Add(GetElapsedTime & " - no updates found")
                    w.NextUpdateName = "NONE"
                Else
                    ' somewhere in the middle
                    LogEntries.Add(GetElapsedTime & " - all updates are done")
                    w.NextUpdateName = "ALLDONE"
                End If
                Exit While
            End If

            LogEntries.Add(GetElapsedTime & " - possible update found - " & strDownloadName)
            ' An update counts as applied when the local log file's "Updates Applied" section
            ' holds a non-blank value under its name.
            If bIsRestricted Then
                ' check registry to see if we've already got it
                If Trim(UpdatesCompleted.GetString("Updates Applied", strDownloadName, "")) = "" Then
                    ' we is to copy new files
                    LogEntries.Add(GetElapsedTime & " - possible update found - " & strDownloadName & " - validated")
                    w.NextUpdateName = strDownloadName
                    w.NextUpdateInfo = strInfo
                    w.NextUpdateCount = DownloadCount
                    w.NextUpdateNoPart = bNoParts
                    w.NextUpdatePartFormat = strParts
                    Exit While
                End If
                LogEntries.Add(GetElapsedTime & " - possible update found - " & strDownloadName & " - already applied")

            Else
                LogEntries.Add(GetElapsedTime & " - possible update found - " & strDownloadName & " - restricted (" & UserName & ")")
            End If

        End While

    End Sub

    Private Sub TestInternetProxy()
        'from http://www.pcmag.com/article2/0,4149,12319,00.asp
        Dim InternetSettings As RegistryKey
        InternetSettings = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings")
        ' A missing ProxyEnable value reads as 0, meaning no proxy. The result is kept in IPResult
        ' until tested again.
        IPResult = (CInt(InternetSettings.GetValue("ProxyEnable", 0)) <> 0)
        IPChecked = True
        InternetSettings.Close()
    End Sub

    Public Function InternetProxyEnabled() As Boolean
        If Not (IPChecked) Then TestInternetProxy()
        InternetProxyEnabled = IPResult
    End Function
    '
    Private Function MakeTempFolder() As Boolean
        ' comes here AFTER _FenvoDor.ini has been created in folder above

        ' create a temp folder for copied zip files & extracted files
        Dim tfolder As New DirectoryInfo(IO.Path.Combine(Environ$("TEMP"), UniqueName))

        Try
            If Not (tfolder.Exists) Then
                tfolder.Create()
            End If
        Catch ex As Exception
            'ignore errors 
        Finally
            ' DirectoryInfo caches whether the folder exists, so it is refreshed after Create
            ' before being tested.
            tfolder.Refresh()
        End Try
        If tfolder.Exists Then
            strTempFolder = tfolder.FullName
        Else
            strTempFolder = ""
        End If
        ' Creation errors are swallowed. The result only reports whether the folder under %TEMP%
        ' named after the unique name exists.
        MakeTempFolder = tfolder.Exists
    End Function
    '
    Public Function AppRunning(ByVal strProcessName As String) As Boolean
        AppRunning = False

        ' "NULL" is GetWebINI's default when the list names no process, so no process check is
        ' made.
        If strProcessName = "NULL" Then
            ' not checking application, return FALSE for process running
        Else
            ' The match is a substring test against upper-cased names, so strProcessName must
            ' already be upper case. "CAICE" also matches "CAICE16", and an empty name matches any
            ' process.
            Dim Processes() As Process = System.Diagnostics.Process.GetProcesses()
            For Each p As Process In Processes
                ' look for ANY version of CAiCE          CAICE16 
                If p.ProcessName.ToUpper.Contains(strProcessName) Then
                    AppRunning = True
                    Exit For
                End If
            Next
        End If
    End Function

    Public Function OpenDocument(ByVal DocName As String) As Boolean
        Try

            ' Started through the shell, so a document opens in its associated program. Any
            ' exception gives False.
            System.Diagnostics.Process.Start(DocName)
            OpenDocument = True

        Catch
            OpenDocument = False
        End Try

    End Function

    ''' <summary>
    ''' Builds a page linking each file under Sitename. Sitename must end with a slash, because
    ''' names are appended directly.
    ''' </summary>
    Public Function CreateHTMLDownload(ByVal Sitename As String, ByVal arrFiles() As String) As String
        Dim sHead As String = _
            "<head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"">" & _
            "<META HTTP-EQUIV=""PRAGMA"" CONTENT=""NO-CACHE"">" & _
            "<meta name=""viewport"" content=""initial-scale=1.0"">" & _
            "<title>Update Files</title>" & _
            "<style /></head>"
        Dim sStyle As String
        Dim sBodyHead As String = "<body bgcolor=""#e7e8e9"">" & _
                        "<br>" & _
                        "<blockquote>" & _
                        "<table>" & _
                            "<tr><td>" & _
                                    "<big><b>Update Files - Manual Download</b></big><files />" & _
                                "</td></tr>" & _
                            "<tr><td>" & _
                                    "<itsc>Please download all files to a single folder</itsc>" & _
                                "</td></tr>" & _
                        "</table></body>"
        Dim sLink As String = _
                    "<p><a href=""" & Sitename & "filename.ext"" target=""_blank"">filename.ext</a></p>"
        Dim sFiles As String = ""

        sStyle = "<style>" & _
                    "body{" & _
                        "background-color:#FFFFFF;" & _
                        "color:#323232;" & _
                        "font-family:Century Gothic,AvantGarde-Book,sans-serif;" & _
                        "font-weight:400;" & _
                        "margin:0 0 25px;" & _
                        "text-align:justify;" & _
                        "font-size:1em" & _
                    "}" & _
                    "table{" & _
                        "border:5px solid #FF9B26;" & _
                        "border-collapse:collapse;" & _
                        "table-layout:fixed;" & _
                        "width:40%" & _
                    "}" & _
                    "td{" & _
                        "border-bottom:1px solid #FF9B26;" & _
                        "padding:20px;" & _
                        "vertical-align:center" & _
                    "}" & _
                    "b,strong{" & _
                        "font-weight:700;" & _
                        "color:#FF9B26" & _
                    "}" & _
                    "big{" & _
                        "font-size:1.5em" & _
                    "}" & _
                    "img{" & _
                        "border:0;-ms-interpolation-mode:bicubic" & _
                    "}" & _
                    "itsc{" & _
                        "color:#FF9B26;" & _
                        "font-weight:500" & _
                    "}" & _
                    "a{" & _
                        "text-decoration:none;" & _
                        "color:#00a8ff" & _
                    "}" & _
                    "a:hover{" & _
                        "color:#0184c8" & _
                    "}" & _
                "</style>"
        For Each myFile As String In arrFiles
            ' Each file name replaces the "filename.ext" placeholder in both the link target and
            ' its text.
            sFiles = sFiles & sLink.Replace("filename.ext", myFile)
        Next
        ' "<style />" and "<files />" are placeholders swapped for the style sheet and the link
        ' list.
        CreateHTMLDownload = "<html>" & sHead.Replace("<style />", sStyle) & sBodyHead.Replace("<files />", sFiles) & "</html>"
    End Function

End Module
