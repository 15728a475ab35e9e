Imports System.ComponentModel
Imports System.IO
Imports System.Net

''' <summary>
''' Copies one file, from an http address or a file path, on a BackgroundWorker. Result, MBRead and
''' ResponseHTML are set on the worker thread, so read them once AsyncGetFile is no longer busy.
''' </summary>
Public Class GetWebFileClass
    Public Enum GetWebFileType
        MainList = 1
        AlternateList = 2
        Binary = 3
        SilentBinary = 4
    End Enum

    Public Class WebFileArgumentType
        Public SourcePath As String
        Public DestinationPath As String
        Public FileIndex As Integer
        Public CompletedEvent As RunWorkerCompletedEventHandler
    End Class

    ''' <summary>
    ''' True only when the whole file arrived.
    ''' </summary>
    Public Result As Boolean = False
    Public MBRead As Double = 0
    ''' <summary>
    ''' The HTML page that a server or a proxy answered instead of the file; empty otherwise.
    ''' </summary>
    Public ResponseHTML As String = ""
    Public WithEvents AsyncGetFile As New BackgroundWorker
    Private CompletedEvent As RunWorkerCompletedEventHandler

    ''' <summary>
    ''' The type names what is fetched; every type is copied the same way.
    ''' </summary>
    Public Sub New(ByVal FileType As GetWebFileType)
    End Sub

    Private Sub AsyncGetFile_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles AsyncGetFile.DoWork
        Dim Arg = CType(e.Argument, WebFileArgumentType)
        Dim Count As Long = 0
        Dim Buffer(65535) As Byte
        Dim Read As Integer
        CompletedEvent = Arg.CompletedEvent
        Result = False
        MBRead = 0
        ResponseHTML = ""
        Try
            Using Response As WebResponse = WebRequest.Create(Arg.SourcePath).GetResponse
                Using Source As Stream = Response.GetResponseStream, Destination As New FileStream(Arg.DestinationPath, FileMode.Create)
                    Read = Source.Read(Buffer, 0, Buffer.Length)
                    While Read > 0
                        Destination.Write(Buffer, 0, Read)
                        Count += Read
                        MBRead = Count / 1048576
                        Read = Source.Read(Buffer, 0, Buffer.Length)
                    End While
                End Using
                ' A length of -1 means the server did not give one.
                Result = Response.ContentLength < 0 Or Count = Response.ContentLength
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing AndAlso ex.Response.ContentType.ToLower.Contains("text/html")
            Using Reader As New StreamReader(ex.Response.GetResponseStream)
                ResponseHTML = Reader.ReadToEnd
            End Using
        Catch
        End Try
    End Sub

    Private Sub AsyncGetFile_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles AsyncGetFile.RunWorkerCompleted
        If CompletedEvent IsNot Nothing Then CompletedEvent(sender, e)
    End Sub
End Class
