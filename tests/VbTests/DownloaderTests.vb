Imports SelriVio.pelvifen

''' <summary>
''' Debian's nginx on a free 127.0.0.1 port, serving Root; it honours Range requests.
''' </summary>
Public Class HttpServer
    Implements IDisposable
    Public ReadOnly Root As String
    Public ReadOnly Url As String
    Private ReadOnly Nginx As Process

    Sub New()
        ' The random directory holds nginx's config, pid file and error log, and the served Root
        ' sits inside it.
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Root = IO.Path.Combine(dir, "www")
        Directory.CreateDirectory(Root)
        ' Binding port 0 makes the OS choose a free port, and stopping the listener releases it
        ' for nginx to take.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Url = $"http://127.0.0.1:{port}/"
        ' Doubled braces are literal braces in the interpolated string. Daemon and master process
        ' are both off, so the started process is nginx itself, which is what Dispose kills.
        File.WriteAllText(IO.Path.Combine(dir, "nginx.conf"), $"daemon off; master_process off; pid {dir}/nginx.pid; error_log {dir}/error.log; events {{}} http {{ access_log off; server {{ listen 127.0.0.1:{port}; root {Root}; }} }}")
        Nginx = Process.Start(New ProcessStartInfo("/usr/sbin/nginx", $"-p {dir} -c {dir}/nginx.conf") With {.UseShellExecute = False})
        ' Polls up to 50 times, 100 ms apart, until nginx accepts a connection. If it never does,
        ' the loop just ends and the tests fail later.
        For i = 1 To 50
            Try
                Using client As New Net.Sockets.TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Function Serve(name As String, length As Integer) As Byte()
        Dim data(length - 1) As Byte
        ' Seeding Random with the length makes the content the same for a given size, and the
        ' returned bytes let tests compare them with the downloaded file.
        Call New Random(length).NextBytes(data)
        File.WriteAllBytes(IO.Path.Combine(Root, name), data)
        Return data
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Nginx.Kill()
    End Sub
End Class

Public Class DownloaderTests
    Implements IClassFixture(Of HttpServer)
    Private ReadOnly Server As HttpServer
    ''' <summary>
    ''' The trailing separator lets tests build paths as Folder &amp; name.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N")) & IO.Path.DirectorySeparatorChar
    ''' <summary>
    ''' There is a new downloader and event list per test, while the HttpServer fixture is shared by
    ''' every test in the class.
    ''' </summary>
    Private ReadOnly Downloader As New http_downloader()
    Private ReadOnly Events As New List(Of String)

    Sub New(server As HttpServer)
        Me.Server = server
        Directory.CreateDirectory(Folder)
        AddHandler Downloader.StartedFileDownload, Sub(s, item) Events.Add("started " & item.Filename)
        ' The running totals of one file collapse into its latest.
        AddHandler Downloader.BytesReceived, Sub(s, item, bytes, total)
                                                 ' "started first.bin" does not begin with the file
                                                 ' name, so the first progress entry is appended and
                                                 ' later ones replace it. Last throws on an empty
                                                 ' list, so progress must follow some earlier event.
                                                 If Events.Last().StartsWith(item.Filename) Then Events.RemoveAt(Events.Count - 1)
                                                 Events.Add($"{item.Filename} {bytes}/{total}")
                                             End Sub
        AddHandler Downloader.EndFileDownload, Sub(s, item) Events.Add("end " & item.Filename)
        ' These tests pass Nothing as the item, so this entry always reads "complete True".
        AddHandler Downloader.DownloadComplete, Sub(s, item) Events.Add("complete " & (item Is Nothing))
        AddHandler Downloader.DownloadFailed, Sub(s, item, ex) Events.Add($"failed {item.Filename} {ex.GetType().Name}")
        AddHandler Downloader.OnCanel, Sub(s) Events.Add("cancelled")
    End Sub

    Private Sub Queue(name As String)
        Downloader.DownloadURLitems.Add(New http_downloaderItem With {.DownloadURL = Server.Url & name, .Folder = Folder})
    End Sub

    <Fact>
    Public Sub AQueueDownloadsInOrder()
        Dim first = Server.Serve("first.bin", 5000)
        Dim second = Server.Serve("second.bin", 25000)
        Queue("first.bin")
        Downloader.DownloadURLitems.Add(Server.Url & "second.bin")
        Directory.SetCurrentDirectory(Folder)
        ' Download runs the whole queue before it returns, so Events is complete when the asserts
        ' run.
        Downloader.Download()
        Assert.Equal({"started first.bin", "first.bin 5000/5000", "end first.bin", "started second.bin",
                      "second.bin 25000/25000", "end second.bin", "complete True"}, Events)
        Assert.Equal(first, File.ReadAllBytes(Folder & "first.bin"))
        Assert.Equal(second, File.ReadAllBytes(Folder & "second.bin"))
        ' Each finished item is removed from the queue.
        Assert.Equal(0, Downloader.DownloadURLitems.Count)
    End Sub

    <Fact>
    Public Sub AWholeFileIsSkipped()
        File.WriteAllBytes(Folder & "whole.bin", Server.Serve("whole.bin", 3000))
        ' Three in a row: a length check that kept its response open would leave the third waiting
        ' for a free connection.
        Queue("whole.bin") : Queue("whole.bin") : Queue("whole.bin")
        Downloader.Download()
        ' When the file on disk already has the full length, there is no start or progress event,
        ' only end.
        Assert.Equal({"end whole.bin", "end whole.bin", "end whole.bin", "complete True"}, Events)
    End Sub

    <Fact>
    Public Sub APartialFileIsCompletedWithTheRest()
        Dim data = Server.Serve("partial.bin", 5000)
        File.WriteAllBytes(Folder & "partial.bin", data.Take(1000).ToArray())
        Queue("partial.bin")
        Downloader.Download()
        Assert.Equal(data, File.ReadAllBytes(Folder & "partial.bin"))
        ' Only the missing 4000 bytes are requested and reported, so the totals count the
        ' remaining range and not the whole file.
        Assert.Equal({"started partial.bin", "partial.bin 4000/4000", "end partial.bin", "complete True"}, Events)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub AFailingUrlRaisesDownloadFailedAndStopsTheQueue(refused As Boolean)
        Server.Serve("after.bin", 100)
        ' Port 1 refuses the connection, while the server answers missing.bin with an error
        ' status, and both cases surface as WebException.
        Dim url = If(refused, "http://127.0.0.1:1/missing.bin", Server.Url & "missing.bin")
        Downloader.DownloadURLitems.Add(New http_downloaderItem With {.DownloadURL = url, .Folder = Folder})
        Queue("after.bin")
        Downloader.Download()
        Assert.Equal({"failed missing.bin WebException"}, Events)
        ' The failed item and after.bin both stay queued, and nothing after the failure is
        ' downloaded.
        Assert.Equal(2, Downloader.DownloadURLitems.Count)
        Assert.False(File.Exists(Folder & "after.bin"))
    End Sub

    <Fact>
    Public Sub CancelStopsAfterTheCurrentChunkAndDownloadResumes()
        Dim data = Server.Serve("big.bin", 50000)
        Queue("big.bin")
        ' Cancelling inside the first progress callback ends the download after that one chunk,
        ' leaving a partial file on disk.
        Dim cancel As http_downloader.BytesReceivedEventHandler = Sub(s, item, bytes, total) Downloader.Cancel()
        AddHandler Downloader.BytesReceived, cancel
        Downloader.Download()
        Dim length = New FileInfo(Folder & "big.bin").Length
        Assert.Equal({"started big.bin", $"big.bin {length}/50000", "cancelled"}, Events)
        Assert.InRange(length, 1, 10485)
        Assert.Equal(1, Downloader.DownloadURLitems.Count)

        RemoveHandler Downloader.BytesReceived, cancel
        ' The second run picks up the partial file the way the partial test does and fetches the
        ' rest.
        Downloader.Download()
        Assert.Equal(data, File.ReadAllBytes(Folder & "big.bin"))
        Assert.Equal("complete True", Events.Last())
    End Sub

    <Fact>
    Public Sub ACertificateWithPolicyErrorsIsAccepted()
        Assert.True(Downloader.AcceptAllCertifications(Nothing, Nothing, Nothing, Net.Security.SslPolicyErrors.RemoteCertificateChainErrors))
    End Sub
End Class
