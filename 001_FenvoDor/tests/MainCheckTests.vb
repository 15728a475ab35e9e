Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the updater as MainForm does, against site folders and an INI that each test writes.
''' </summary>
Public Class MainCheckTests
    Implements IDisposable
    ''' <summary>
    ''' Each test gets its own random folder, used as TEMP, LocalFolder and the home of the site
    ''' folders.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        ' TEMP and USERNAME are set per test so MainCheck sees the same values on every machine.
        Environment.SetEnvironmentVariable("TEMP", Root)
        Environment.SetEnvironmentVariable("USERNAME", "Tester")
        ' Creates the Internet Settings key under the current user so it exists before MainCheck
        ' runs.
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings").Close()
        ' lstRemoteFiles is a private Shared list in FenvoDor.MainCode, reached by reflection and
        ' cleared so entries from an earlier test do not carry over.
        CType(GetType(IniFile).Assembly.GetType("FenvoDor.MainCode").GetField("lstRemoteFiles", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), IList).Clear()
        Directory.CreateDirectory(Root)
        ' LocalFolder and UniqueName are shared; UniqueName names the INI, the log, each site's
        ' list and the settings key, and its suffix from Root keeps tests apart.
        LocalFolder = Root
        UniqueName = "FenvoDorTest" & Path.GetFileNameWithoutExtension(Root)
        ' Mono's forms context sends the workers' completions to the first thread that made one,
        ' which need not be the test's; without it they come on the thread pool.
        WindowsFormsSynchronizationContext.AutoInstall = False
    End Sub

    ''' <summary>
    ''' SaveSetting stores values under "Software\VB and VBA Program Settings", so deleting that key
    ''' for UniqueName, with no error when absent, and deleting Root clears what a test left.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree("Software\VB and VBA Program Settings\" & UniqueName, False)
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>
    ''' Site("main") without lines gives a folder with no list; the returned path ends in a
    ''' separator so file names can be appended.
    ''' </summary>
    Private Function Site(ByVal Name As String, ByVal ParamArray List() As String) As String
        Dim Folder As String = Path.Combine(Root, Name) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Folder)
        If List.Length > 0 Then File.WriteAllLines(Path.Combine(Folder, UniqueName & ".txt"), List)
        Return Folder
    End Function

    ''' <summary>
    ''' Writes the INI with Main and Secondary locations, adds Force Updates.ini when forced, resets
    ''' the force state with an empty argument list, then runs MainCheck.
    ''' </summary>
    Private Sub Check(ByVal Main As String, ByVal Secondary As String, Optional ByVal Force As Boolean = False)
        File.WriteAllLines(Path.Combine(Root, UniqueName & ".ini"), {"[Update Locations]", "Main=" & Main, "Secondary=" & Secondary})
        If Force Then File.WriteAllText(Path.Combine(Root, "Force Updates.ini"), "")
        InitForce(New ReadOnlyCollection(Of String)(New List(Of String)))
        MainCheck()
    End Sub

    <Fact>
    Public Sub PendingUpdateIsChosenPastRestrictedAndAppliedOnes()
        ' The log already marks Tools_2 as applied, so with Tools_1 restricted, Tools_3 is the
        ' expected pick.
        File.WriteAllLines(Path.Combine(Root, UniqueName & ".log"), {"[Updates Applied]", "Tools_2=Installed"})
        Dim Main As String = Site("main", "[Updates Enabled]", "Allow User Updates=TRUE", "Check Running Process=demo",
                                  "[Updates Available]", "1_Name=Tools_1", "1_Restricted=TESTERS,OTHER",
                                  "2_Name=Tools_2", "3_Name=Tools_3", "3_Info=Tools_3.pdf", "3_Count=2")
        Check(Main, "")
        Assert.True(DisplayForm)
        Assert.Equal("Tools_3", FileToDownload)
        Assert.Equal("Tools_3.pdf", DownloadInfo)
        Assert.Equal(2, FileDownloadCount)
        ' Part 1 formatted with FileDownloadPartFormat must give ".part01", the suffix of the
        ' first part file.
        Assert.Equal(".part01", Format(1, FileDownloadPartFormat))
        ' Check Running Process=demo is expected to come back uppercased as AppName.
        Assert.Equal("DEMO", AppName)

        ' Once Tools_3 is recorded as applied nothing remains, so GetNextUpdate must give ALLDONE.
        UpdatesCompleted.WriteString("Updates Applied", FileToDownload, "Installed")
        GetNextUpdate()
        Assert.Equal("ALLDONE", FileToDownload)
    End Sub

    <Fact>
    Public Sub AlternateSiteIsUsedWhenTheMainHasNoList()
        ' The main site folder has no list, and 1_Parts=none is expected to give a single download
        ' with FileDownloadNoPart set.
        Dim Alternate As String = Site("alternate", "[Updates Enabled]", "Allow User Updates=TRUE", "[Updates Available]", "1_Name=Tools_1", "1_Parts=none")
        Check(Site("main"), Alternate)
        Assert.True(DisplayForm)
        Assert.Equal(Alternate, WebSite)
        Assert.Equal("Tools_1", FileToDownload)
        Assert.True(FileDownloadNoPart)
        Assert.Equal(1, FileDownloadCount)
    End Sub

    ''' <summary>
    ''' One site answers at once with a list that lacks Allow User Updates, the other a second later
    ''' with a valid one.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ValidListIsWaitedForWhenTheOtherSiteAnswersFirstWithoutOne(ByVal MainIsValid As Boolean)
        SaveSetting(UniqueName, "Check", "Last Warning", Date.Today)
        Dim Invalid As String = Site("invalid", "[Updates Available]", "1_Name=Tools_0")
        ' The valid list is served over HTTP a second after it is requested, while the invalid one
        ' is a local folder read at once, so in both orders the later valid site must become
        ' WebSite.
        Dim Valid As String = GetWebFileClassTests.Serve(Text.Encoding.UTF8.GetBytes("[Updates Enabled]" & vbCrLf & "Allow User Updates=TRUE" & vbCrLf & "[Updates Available]" & vbCrLf & "1_Name=Tools_1"), "/" & UniqueName & ".txt", 1000)
        Check(If(MainIsValid, Valid, Invalid), If(MainIsValid, Invalid, Valid))
        Assert.True(DisplayForm)
        Assert.Equal(Valid, WebSite)
        Assert.Equal("Tools_1", FileToDownload)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub DisabledListOffersNothingUnlessForced(ByVal Force As Boolean)
        ' With Allow User Updates=FALSE, nothing is shown unless forced, and without force the
        ' last log line ends with " - updates disabled".
        Check(Site("main", "[Updates Enabled]", "Allow User Updates=FALSE", "[Updates Available]", "1_Name=Tools_1"), "", Force)
        Assert.Equal(Force, DisplayForm)
        Assert.Equal(Not Force, LogEntries.Last.EndsWith(" - updates disabled"))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub RemindDateStopsOnlyASilentCheck(ByVal Force As Boolean)
        ' A next check date a week ahead must stop the display only when the check is not forced.
        SaveSetting(UniqueName, "Wait Until", "Next Date to Check", Date.Today.AddDays(7))
        Check(Site("main", "[Updates Enabled]", "Allow User Updates=TRUE", "[Updates Available]", "1_Name=Tools_1"), "", Force)
        Assert.Equal(Force, DisplayForm)
    End Sub

    ''' <summary>
    ''' Step 1 as btnDownload_Click runs it once confirmed, waiting until the download chain ends.
    ''' </summary>
    Private Shared Sub Download(ByVal Form As MainForm)
        ' Looks up a private instance field of MainForm by name.
        Dim Field = Function(Name As String) GetType(MainForm).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance)
        Form.btnInstall.Enabled = False
        ' The status enum type is read from the field, and the value 2 is converted to it through
        ' Enum.ToObject.
        Field("m_DownloadStatus").SetValue(Form, [Enum].ToObject(Field("m_DownloadStatus").FieldType, 2))
        Field("m_DownloadLastIndex").SetValue(Form, FileDownloadCount)
        Field("CurrentDownload").SetValue(Form, New GetWebFileClass(GetWebFileClass.GetWebFileType.SilentBinary))
        ' Calling the completion handler directly starts the download chain; the wait below ends
        ' when the status returns to 0.
        Form.CurrentDownload_RunWorkerCompleted(Nothing, Nothing)
        ' The workers' completions arrive on the thread pool here, so the test only sleeps rather
        ' than pumping messages.
        PumpUntil(Function() CInt(Field("m_DownloadStatus").GetValue(Form)) = 0, Pump:=False)
    End Sub

    ''' <summary>
    ''' Runs the form's messages until Done is true, for at most 10 seconds. Without Pump it only
    ''' waits: completions that start the form's timer on the thread pool must not race a pump
    ''' reading the timer list.
    ''' </summary>
    Private Shared Sub PumpUntil(ByVal Done As Func(Of Boolean), Optional ByVal Pump As Boolean = True)
        ' A chain that never finishes ends the wait after 10 seconds, and the asserts after it
        ' then fail.
        Dim Deadline As Date = Now.AddSeconds(10)
        While Not Done() And Now < Deadline
            If Pump Then Application.DoEvents() Else Threading.Thread.Sleep(10)
        End While
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("Tools_1.part02.rar")>
    Public Sub DownloadFetchesEveryPartInTurnUntilOneFails(ByVal Missing As String)
        ' When Missing names part02, only part01 may arrive, btnInstall stays disabled and the
        ' failure text shows.
        Dim Parts() As String = {"Tools_1.part01.exe", "Tools_1.part02.rar", "Tools_1.part03.rar"}
        Dim Main As String = Site("main", "[Updates Enabled]", "Allow User Updates=TRUE", "[Updates Available]", "1_Name=Tools_1", "1_Count=3")
        For Each Part As String In Parts.Except({Missing})
            File.WriteAllText(Path.Combine(Main, Part), Part)
        Next
        Check(Main, "")
        ' The parts are cleared from TempFolder first, so the final check sees only files this
        ' download wrote.
        For Each Part As String In Parts
            File.Delete(Path.Combine(TempFolder, Part))
        Next
        Using Form As New MainForm
            Download(Form)
            Assert.Equal(Missing = "", Form.btnInstall.Enabled)
            Assert.Equal(If(Missing = "", "Close Application and click the 'Step 2 - Install Files' button", "Unable to download all files ..."), Form.lblSecondary.Text)
        End Using
        Assert.Equal(If(Missing = "", Parts, {Parts(0)}), Parts.Where(Function(Part) File.Exists(Path.Combine(TempFolder, Part))))
    End Sub

    <Fact>
    Public Sub ManualDownloadCanBeStartedAgain()
        Dim Main As String = Site("main", "[Updates Enabled]", "Allow User Updates=TRUE", "[Updates Available]", "1_Name=Tools_1", "1_Count=2")
        Check(Main, "")
        Dim Confirmed As Integer = 0
        ' Runs when the application is idle: visible " Please Confirm" boxes are counted and
        ' answered Yes, any other visible form OK, which closes each one.
        Dim Answer As EventHandler = Sub()
                                         For Each Box As Form In Application.OpenForms.Cast(Of Form).Where(Function(Open) Open.Visible).ToList
                                             If Box.Text = " Please Confirm" Then Confirmed += 1
                                             Box.DialogResult = If(Box.Text = " Please Confirm", DialogResult.Yes, DialogResult.OK)
                                         Next
                                     End Sub
        AddHandler Application.Idle, Answer
        Using Form As New MainForm
            ' In manual mode each of the two clicks must ask for confirmation once, and
            ' ManualDownload.html must end up linking the second part.
            Form.cbManual.Checked = True
            For Each Time As Integer In {1, 2}
                ' OnClick is protected on Control, so it is called by reflection to raise Click on
                ' a form that is never shown.
                GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form.btnDownload, {EventArgs.Empty})
            Next
            Assert.True(Form.btnInstall.Enabled)
        End Using
        RemoveHandler Application.Idle, Answer
        Assert.Equal(2, Confirmed)
        Assert.Contains(Main & "Tools_1.part02.rar", File.ReadAllText(Path.Combine(TempFolder, "ManualDownload.html")))
    End Sub

    <Fact>
    Public Sub ManualDownloadPageLinksEveryFileUnderTheSite()
        ' Every file must be linked under the site with target _blank, and neither the placeholder
        ' filename.ext nor an empty style element may remain.
        Dim Page As String = CreateHTMLDownload("http://127.0.0.1:8731/", {"Tools_1.part01.exe", "Tools_1.part02.rar"})
        Assert.Contains("<a href=""http://127.0.0.1:8731/Tools_1.part01.exe"" target=""_blank"">Tools_1.part01.exe</a>", Page)
        Assert.Contains("<a href=""http://127.0.0.1:8731/Tools_1.part02.rar"" target=""_blank"">Tools_1.part02.rar</a>", Page)
        Assert.DoesNotContain("filename.ext", Page)
        Assert.DoesNotContain("<style />", Page)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub CloseStoresTheChosenRemindDateOrClearsIt(ByVal DelayShown As Boolean)
        Dim Name As String = UniqueName
        Check(Site("main", "[Updates Enabled]", "Allow User Updates=TRUE", "[Updates Available]", "1_Name=Tools_1"), "")
        Using Form As New MainForm
            ' Load puts this test's LocalFolder and UniqueName back before the form works with
            ' them.
            AddHandler Form.Load, Sub()
                                      LocalFolder = Root
                                      UniqueName = Name
                                  End Sub
            Form.Show()
            ' Pumps messages until the form reports the update it found.
            PumpUntil(Function() Form.lblPrimary.Text = "Tools_1 is available")
            ' With index 1 chosen, closing while cboDelay is visible must store today plus 7 days;
            ' with it hidden the setting must be removed, so GetSetting returns "none".
            SaveSetting(Name, "Wait Until", "Next Date to Check", Date.Today.AddDays(1))
            Form.cboDelay.SelectedIndex = 1
            Form.cboDelay.Visible = DelayShown
            GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form.btnClose, {EventArgs.Empty})
        End Using
        Assert.Equal(If(DelayShown, CStr(Date.Today.AddDays(7)), "none"), GetSetting(Name, "Wait Until", "Next Date to Check", "none"))
    End Sub

    <Fact>
    Public Sub ErrorLogListsEveryLoggedLine()
        LogEntries.Add("0.1 - logged line")
        Dim Shown() As String = Nothing
        ' Reads the lines of the visible ResultForm when the application goes idle, then closes
        ' that form.
        Dim Reader As EventHandler = Sub()
                                         Dim Log As ResultForm = Application.OpenForms.OfType(Of ResultForm).FirstOrDefault
                                         If Log Is Nothing OrElse Not Log.Visible Then Exit Sub
                                         Shown = Log.txtLog.Lines
                                         Log.Close()
                                     End Sub
        AddHandler Application.Idle, Reader
        ShowErrorLog()
        RemoveHandler Application.Idle, Reader
        Assert.Equal(LogEntries, Shown)
    End Sub

    <Fact>
    Public Sub CopyInEngTools19FolderEndsAtOnceAndLogsIt()
        ' Copies the built assembly into a folder named ENGTools19, puts "earlier" in its exit
        ' log, runs it under mono, prints the log and removes the folder, so the output shows the
        ' refusal line added after the earlier one.
        Dim Run As New ProcessStartInfo("sh", "-c 'mkdir ""$D"" && cp ""$E"" ""$D"" && echo earlier > ""$D/FenvoDor.exit.log"" && mono ""$D/FenvoDor.exe"" && cat ""$D/FenvoDor.exit.log""; rm -r ""$D""'") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Run.EnvironmentVariables.Remove("MONO_IOMAP")
        ' On Unix a backslash is not a separator, so this folder is named "\ENGTools19\" literally
        ' and the program's path contains that text.
        Run.EnvironmentVariables("D") = Path.Combine(Root, "\ENGTools19\")
        Run.EnvironmentVariables("E") = GetType(MainForm).Assembly.Location
        Using Program As Process = Process.Start(Run)
            ' 20 seconds covers starting mono and the program's exit.
            Assert.True(Program.WaitForExit(20000))
            Assert.Equal({"earlier", "This is a newer version of the update application that will not run under the \ENGTools19\ folder."},
                         Program.StandardOutput.ReadToEnd.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        End Using
    End Sub
End Class
