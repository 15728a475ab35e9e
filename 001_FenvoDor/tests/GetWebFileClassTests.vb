Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>
''' Tests GetWebFileClass against a one-shot local HTTP server, and against a local file path that
''' does not exist.
''' </summary>
Public Class GetWebFileClassTests
    ''' <summary>
    ''' The body the server sends for any path other than the expected one; a test compares
    ''' ResponseHTML with it character for character.
    ''' </summary>
    Private Const Page As String = "<html><body>File Transfer Blocked</body></html>"

    ''' <summary>
    ''' Serves one request on loopback, Delay milliseconds after it comes, on a connection that then
    ''' closes: Content for File, an HTML page with 403 otherwise.
    ''' </summary>
    Friend Shared Function Serve(ByVal Content() As Byte, Optional ByVal File As String = "/part01.exe", Optional ByVal Delay As Integer = 0) As String
        ' Binding a TcpListener to port 0 makes the system pick a free loopback port, which is
        ' released again so HttpListener can claim that number under its prefix.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Site As String = "http://127.0.0.1:" & CType(Probe.LocalEndpoint, IPEndPoint).Port & "/"
        Probe.Stop()
        Dim Listener As New HttpListener
        Listener.Prefixes.Add(Site)
        Listener.Start()
        ' The single request is handled on a pool thread, so Serve returns the address at once and
        ' the caller can start its download against it.
        ThreadPool.QueueUserWorkItem(Sub()
                                         Dim Context As HttpListenerContext = Listener.GetContext()
                                         Dim Body() As Byte = Content
                                         Thread.Sleep(Delay)
                                         ' The connection closes after this one response and the
                                         ' listener stops afterwards, so each Serve call answers
                                         ' exactly one request.
                                         Context.Response.KeepAlive = False
                                         ' A path other than File gets 403 with an HTML content
                                         ' type, which GetWebFileClass catches as a WebException
                                         ' and keeps as ResponseHTML.
                                         If Context.Request.Url.AbsolutePath <> File Then
                                             Context.Response.StatusCode = 403
                                             Context.Response.ContentType = "text/html; charset=utf-8"
                                             Body = Encoding.UTF8.GetBytes(Page)
                                         End If
                                         ' A declared length lets GetWebFileClass compare the
                                         ' bytes it read with ContentLength before it sets Result.
                                         Context.Response.ContentLength64 = Body.Length
                                         Context.Response.OutputStream.Write(Body, 0, Body.Length)
                                         Context.Response.Close()
                                         Listener.Stop()
                                     End Sub)
        Return Site
    End Function

    ''' <summary>
    ''' Starts one download with SilentBinary and waits up to 10 seconds for its CompletedEvent;
    ''' Completed tells whether it fired in time, and the returned object's fields are read
    ''' afterwards.
    ''' </summary>
    Private Shared Function Fetch(ByVal Source As String, ByVal Destination As String, ByRef Completed As Boolean) As GetWebFileClass
        Dim Download As New GetWebFileClass(GetWebFileClass.GetWebFileType.SilentBinary)
        Dim Done As New ManualResetEvent(False)
        Download.AsyncGetFile.RunWorkerAsync(New GetWebFileClass.WebFileArgumentType With {
            .SourcePath = Source, .DestinationPath = Destination, .FileIndex = 1,
            .CompletedEvent = Sub(s, e) Done.Set()})
        ' Without this wait the test would read Result, MBRead and ResponseHTML before the worker
        ' thread had set them.
        Completed = Done.WaitOne(10000)
        Return Download
    End Function

    <Fact>
    Public Sub FileArrivesWhole()
        ' 3 MiB is 3145728 bytes, so MBRead must come out as exactly 3.0, and the copy needs many
        ' 64 KiB reads; the nonzero last byte shows the tail was written.
        Dim Content(3 * 1048576 - 1) As Byte
        Content(Content.Length - 1) = 7
        Dim Destination As String = Path.GetTempFileName()
        Dim Completed As Boolean
        Dim Download As GetWebFileClass = Fetch(Serve(Content) & "part01.exe", Destination, Completed)
        Assert.True(Completed)
        Assert.True(Download.Result)
        Assert.Equal(3.0, Download.MBRead)
        Assert.Equal("", Download.ResponseHTML)
        Assert.Equal(Content, File.ReadAllBytes(Destination))
    End Sub

    <Fact>
    Public Sub FailedDownloadKeepsThePageTheServerAnswered()
        Dim Completed As Boolean
        ' The server expects part01.exe, so asking for part02.rar gets the 403 page.
        Dim Download As GetWebFileClass = Fetch(Serve({}) & "part02.rar", Path.GetTempFileName(), Completed)
        Assert.True(Completed)
        Assert.False(Download.Result)
        Assert.Equal(Page, Download.ResponseHTML)

        ' A random name in the temp folder is a missing file path; its failure carries no HTML
        ' response, so only the bare Catch runs and ResponseHTML stays empty.
        Download = Fetch(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()), Path.GetTempFileName(), Completed)
        Assert.True(Completed)
        Assert.False(Download.Result)
        Assert.Equal("", Download.ResponseHTML)
    End Sub
End Class
