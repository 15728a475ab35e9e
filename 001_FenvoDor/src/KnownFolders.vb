Imports System.IO

Public Enum KnownFolder
    Downloads
End Enum

Public Class KnownFolders
    ''' <summary>
    ''' The folder of that name in the user's profile, where Windows keeps it by default.
    ''' </summary>
    Public Shared Function GetPath(ByVal Folder As KnownFolder) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), Folder.ToString)
    End Function
End Class
