Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the update check as MainForm does, against site folders and an INI that each test writes.
''' </summary>
Public Class MainCheckTests
    Implements IDisposable
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Environment.SetEnvironmentVariable("TEMP", Path.GetTempPath())
        Environment.SetEnvironmentVariable("USERNAME", "Tester")
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings").Close()
        CType(GetType(IniFile).Assembly.GetType("FenvoDor.MainCode").GetField("lstRemoteFiles", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), IList).Clear()
        Directory.CreateDirectory(Root)
        LocalFolder = Root
        UniqueName = "FenvoDorTest" & Path.GetFileNameWithoutExtension(Root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree("Software\VB and VBA Program Settings\" & UniqueName, False)
        Directory.Delete(Root, True)
    End Sub

    Private Function Site(ByVal Name As String, ByVal ParamArray List() As String) As String
        Dim Folder As String = Path.Combine(Root, Name) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Folder)
        If List.Length > 0 Then File.WriteAllLines(Path.Combine(Folder, UniqueName & ".txt"), List)
        Return Folder
    End Function

    Private Sub Check(ByVal Main As String, ByVal Secondary As String, Optional ByVal Force As Boolean = False)
        File.WriteAllLines(Path.Combine(Root, UniqueName & ".ini"), {"[Update Locations]", "Main=" & Main, "Secondary=" & Secondary})
        If Force Then File.WriteAllText(Path.Combine(Root, "Force Updates.ini"), "")
        InitForce(New ReadOnlyCollection(Of String)(New List(Of String)))
        MainCheck()
    End Sub

    <Fact>
    Public Sub PendingUpdateIsChosenPastRestrictedAndAppliedOnes()
        File.WriteAllLines(Path.Combine(Root, UniqueName & ".log"), {"[Updates Applied]", "Tools_2=Installed"})
        Dim Main As String = Site("main", "[Updates Enabled]", "Allow User Updates=TRUE", "Check Running Process=demo",
                                  "[Updates Available]", "1_Name=Tools_1", "1_Restricted=TESTERS,OTHER",
                                  "2_Name=Tools_2", "3_Name=Tools_3", "3_Info=Tools_3.pdf", "3_Count=2")
        Check(Main, "")
        Assert.True(DisplayForm)
        Assert.Equal("Tools_3", FileToDownload)
        Assert.Equal("Tools_3.pdf", DownloadInfo)
        Assert.Equal(2, FileDownloadCount)
        Assert.Equal(".part01", Format(1, FileDownloadPartFormat))
        Assert.Equal("DEMO", AppName)

        UpdatesCompleted.WriteString("Updates Applied", FileToDownload, "Installed")
        GetNextUpdate()
        Assert.Equal("ALLDONE", FileToDownload)
    End Sub

    <Fact>
    Public Sub AlternateSiteIsUsedWhenTheMainHasNoList()
        Dim Alternate As String = Site("alternate", "[Updates Enabled]", "Allow User Updates=TRUE", "[Updates Available]", "1_Name=Tools_1", "1_Parts=none")
        Check(Site("main"), Alternate)
        Assert.True(DisplayForm)
        Assert.Equal(Alternate, WebSite)
        Assert.Equal("Tools_1", FileToDownload)
        Assert.True(FileDownloadNoPart)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub DisabledListOffersNothingUnlessForced(ByVal Force As Boolean)
        Check(Site("main", "[Updates Enabled]", "Allow User Updates=FALSE", "[Updates Available]", "1_Name=Tools_1"), "", Force)
        Assert.Equal(Force, DisplayForm)
        Assert.Equal(Not Force, LogEntries.Last.EndsWith(" - updates disabled"))
    End Sub
End Class
