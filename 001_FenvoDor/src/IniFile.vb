Imports System.IO

''' <summary>
''' A Windows INI file read and written in managed code. Section and key names match in any case,
''' values come back trimmed, and a missing file, section or key gives the default.
''' </summary>
Public Class IniFile
    Private ReadOnly sFileName As String

    Public Sub New(ByVal FileName As String)
        sFileName = FileName
    End Sub

    Public ReadOnly Property FileName As String
        Get
            Return sFileName
        End Get
    End Property

    Public Function GetString(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        Dim Lines As List(Of String) = ReadLines()
        Dim Index As Integer = FindKey(Lines, Section, Key, Nothing)
        If Index < 0 Then Return DefaultValue
        Return Lines(Index).Substring(Lines(Index).IndexOf("=") + 1).Trim
    End Function

    ''' <summary>
    ''' The leading number of the value, e.g. "3 parts" gives 3 and "none" gives 0.
    ''' </summary>
    Public Function GetInteger(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Integer) As Integer
        Dim Value As String = GetString(Section, Key, Nothing)
        If Value Is Nothing Then Return DefaultValue
        Return CInt(Val(Value))
    End Function

    ''' <summary>
    ''' Replaces the key's value, or adds the key at the end of its section, creating the file and
    ''' the section as needed.
    ''' </summary>
    Public Sub WriteString(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        Dim Lines As List(Of String) = ReadLines()
        Dim SectionEnd As Integer
        Dim Index As Integer = FindKey(Lines, Section, Key, SectionEnd)
        If Index >= 0 Then
            Lines(Index) = Key & "=" & Value
        ElseIf SectionEnd >= 0 Then
            Lines.Insert(SectionEnd + 1, Key & "=" & Value)
        Else
            Lines.Add("[" & Section & "]")
            Lines.Add(Key & "=" & Value)
        End If
        File.WriteAllLines(sFileName, Lines)
    End Sub

    Private Function ReadLines() As List(Of String)
        If File.Exists(sFileName) Then Return New List(Of String)(File.ReadAllLines(sFileName))
        Return New List(Of String)
    End Function

    ''' <summary>
    ''' Returns the line of Key in the first section named Section, or -1. SectionEnd is set to the
    ''' last non-blank line of that section, or -1 when there is no such section.
    ''' </summary>
    Private Function FindKey(ByVal Lines As List(Of String), ByVal Section As String, ByVal Key As String, ByRef SectionEnd As Integer) As Integer
        Dim InSection As Boolean = False
        SectionEnd = -1
        For i As Integer = 0 To Lines.Count - 1
            Dim Line As String = Lines(i).Trim
            If Line.StartsWith("[") And Line.Contains("]") Then
                If InSection Then Exit For
                InSection = String.Compare(Line.Substring(1, Line.IndexOf("]") - 1).Trim, Section, True) = 0
                If InSection Then SectionEnd = i
            ElseIf InSection And Line <> "" Then
                SectionEnd = i
                If Line.Contains("=") AndAlso String.Compare(Line.Substring(0, Line.IndexOf("=")).Trim, Key, True) = 0 Then Return i
            End If
        Next
        Return -1
    End Function
End Class
