' Stand-in for the self-extracting archive that an update ships as its first part, outside code
' that can't be had here. Run as <Name>.part01.exe (or <Name>.exe with no parts), it extracts the
' zip archive carried after its own program and in <Name>.part02.rar, ... beside it into its
' working folder, keeping the files' Unix permissions, and exits 0; a missing part gives 2 and a
' broken archive 1. "/make <folder> <site folder> <count>" makes those parts from the folder, under
' the folder's name; a count of 0 makes one <Name>.exe with no parts.
Imports System.IO
Imports System.IO.Compression
Imports Mono.Unix

Module SelfExtractor
    ' The last 12 bytes of the first part: where the archive starts (Int64), and the part count.
    Private Const TrailerSize As Integer = 12

    Function Main(ByVal Args() As String) As Integer
        If Args.Length = 4 AndAlso Args(0) = "/make" Then
            Make(Args(1), Args(2), CInt(Args(3)))
            Return 0
        End If
        Try
            Return Extract(Reflection.Assembly.GetEntryAssembly.Location)
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    Private Function Extract(ByVal Own As String) As Integer
        Dim Part1() As Byte = File.ReadAllBytes(Own)
        Dim Start As Long = BitConverter.ToInt64(Part1, Part1.Length - TrailerSize)
        Dim Count As Integer = BitConverter.ToInt32(Part1, Part1.Length - 4)
        Dim Name As String = Path.GetFileName(Own)
        Name = Name.Substring(0, Name.Length - If(Count > 1, ".part01.exe", ".exe").Length)
        Dim Archive As New MemoryStream
        Archive.Write(Part1, CInt(Start), Part1.Length - TrailerSize - CInt(Start))
        For Part As Integer = 2 To Count
            Dim PartFile As String = Path.Combine(Path.GetDirectoryName(Own), Name & ".part" & Part.ToString("00") & ".rar")
            If Not File.Exists(PartFile) Then
                Console.Error.WriteLine("Missing part: " & PartFile)
                Return 2
            End If
            Dim Bytes() As Byte = File.ReadAllBytes(PartFile)
            Archive.Write(Bytes, 0, Bytes.Length)
        Next
        Archive.Position = 0
        Using Zip As New ZipArchive(Archive)
            For Each Entry As ZipArchiveEntry In Zip.Entries
                Dim Target As String = Path.Combine(Environment.CurrentDirectory, Entry.FullName)
                Directory.CreateDirectory(Path.GetDirectoryName(Target))
                Entry.ExtractToFile(Target, True)
                If Entry.ExternalAttributes >> 16 <> 0 Then
                    Dim Info As New UnixFileInfo(Target)
                    Info.FileAccessPermissions = CType(Entry.ExternalAttributes >> 16, FileAccessPermissions)
                End If
            Next
        End Using
        Return 0
    End Function

    Private Sub Make(ByVal Folder As String, ByVal Site As String, ByVal Count As Integer)
        Dim Name As String = Path.GetFileName(Path.GetFullPath(Folder).TrimEnd(Path.DirectorySeparatorChar))
        Dim Archive As New MemoryStream
        Using Zip As New ZipArchive(Archive, ZipArchiveMode.Create, True)
            For Each FileName As String In Directory.GetFiles(Folder, "*", SearchOption.AllDirectories)
                Dim Entry As ZipArchiveEntry = Zip.CreateEntryFromFile(FileName, Name & "/" & FileName.Substring(Folder.Length).TrimStart("/"c))
                Entry.ExternalAttributes = CInt(New UnixFileInfo(FileName).FileAccessPermissions) << 16
            Next
        End Using
        Dim Bytes() As Byte = Archive.ToArray
        Dim Parts As Integer = Math.Max(Count, 1)
        Dim Size As Integer = (Bytes.Length + Parts - 1) \ Parts
        Dim Program() As Byte = File.ReadAllBytes(Reflection.Assembly.GetEntryAssembly.Location)
        For Part As Integer = 1 To Parts
            Dim Piece() As Byte = Bytes.Skip((Part - 1) * Size).Take(Size).ToArray
            If Part = 1 Then
                Piece = Program.Concat(Piece).Concat(BitConverter.GetBytes(CLng(Program.Length))).Concat(BitConverter.GetBytes(Parts)).ToArray
            End If
            File.WriteAllBytes(Path.Combine(Site, Name & If(Count = 0, "", ".part" & Part.ToString("00")) & If(Part = 1, ".exe", ".rar")), Piece)
        Next
    End Sub
End Module
