Imports SelriVio.pelvifen

''' <summary>
''' Queues the given URLs into a folder and prints http_downloader's events as they come.
''' </summary>
Module Download
    Sub Run(args As String())
        Dim downloader As New http_downloader()
        ' args(0) is the folder and every later argument a URL. With no arguments the loop body
        ' never runs, so args(0) is not read and the queue stays empty.
        For Each url In args.Skip(1)
            downloader.DownloadURLitems.Add(New http_downloaderItem With {.DownloadURL = url, .Folder = args(0)})
        Next
        ' Handlers are attached before Download starts so its first events are not missed.
        AddHandler downloader.StartedFileDownload, Sub(s, item) Console.WriteLine("started   " & item.DownloadURL)
        AddHandler downloader.BytesReceived, Sub(s, item, bytes, total) Console.WriteLine("received  {0} {1} of {2} bytes", item.Filename, bytes, total)
        AddHandler downloader.EndFileDownload, Sub(s, item) Console.WriteLine("ended     " & item.Folder & item.Filename)
        AddHandler downloader.DownloadFailed, Sub(s, item, ex) Console.WriteLine("failed    {0}: {1}", item.DownloadURL, ex.Message)
        ' The count is read when the event fires, not when the handler is attached.
        AddHandler downloader.DownloadComplete, Sub(s, item) Console.WriteLine("complete, {0} left in the queue", downloader.DownloadURLitems.Count)
        downloader.Download()
    End Sub
End Module
