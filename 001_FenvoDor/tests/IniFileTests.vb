Imports System.IO
Imports Xunit

Public Class IniFileTests
    ''' <summary>
    ''' Writes the given lines to a new temp file and returns an IniFile over it.
    ''' </summary>
    Private Shared Function NewIni(ByVal ParamArray Lines() As String) As IniFile
        Dim FileName As String = Path.GetTempFileName()
        File.WriteAllLines(FileName, Lines)
        Return New IniFile(FileName)
    End Function

    <Fact>
    Public Sub ReadsInAnyCaseTrimmedWithDefaultsForWhatIsMissing()
        ' Name under [Other] and 2_Name under [Next] lie outside the searched section and must not
        ' match, while the padded header and key check trimming and case.
        Dim Ini As IniFile = NewIni("[Other]", "Name=wrong", "[ Updates Available ]", "  1_name = Tools_1  ", "1_Count=3 parts", "1_Info=", "[Next]", "2_Name=x")
        Assert.Equal("Tools_1", Ini.GetString("updates available", "1_NAME", "***"))
        Assert.Equal("", Ini.GetString("Updates Available", "1_Info", "***"))
        Assert.Equal("***", Ini.GetString("Updates Available", "2_Name", "***"))
        Assert.Equal("***", Ini.GetString("Missing", "1_Name", "***"))
        Assert.Equal(3, Ini.GetInteger("Updates Available", "1_Count", 0))
        ' An empty value still counts as found, so Val("") gives 0 and not the default 7.
        Assert.Equal(0, Ini.GetInteger("Updates Available", "1_Info", 7))
        Assert.Equal(7, Ini.GetInteger("Updates Available", "9_Count", 7))
        ' A file that does not exist gives the default without being created.
        Assert.Equal("x", New IniFile(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).GetString("Next", "2_Name", "x"))
    End Sub

    <Fact>
    Public Sub WriteStringCreatesTheFileAndSectionAndReplacesValues()
        Dim Ini As New IniFile(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
        Ini.WriteString("Updates Applied", "Tools_1", "Installed")
        Ini.WriteString("Current Version", "Version", "1")
        Ini.WriteString("updates applied", "Tools_2", "Installed")
        Ini.WriteString("Current Version", "VERSION", "2")
        ' The later writes land inside their sections: Tools_2 goes after Tools_1 although the
        ' section name differs in case, and VERSION=2 replaces Version=1, taking the key's new
        ' spelling.
        Assert.Equal({"[Updates Applied]", "Tools_1=Installed", "Tools_2=Installed", "[Current Version]", "VERSION=2"}, File.ReadAllLines(Ini.FileName))
    End Sub
End Class
