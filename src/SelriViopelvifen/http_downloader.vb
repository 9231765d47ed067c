Imports System
Imports System.Net
Imports System.IO
Imports System.Threading
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class http_downloader
    Inherits System.ComponentModel.Component

    Private queue As New http_collection()
    Public WithEvents ProgressBar As ProgressBar
    Private bStopped As Boolean = False
    Public Event DownloadFailed(sender As Object, item As http_downloaderItem, ex As Exception)
    Public Event StartedFileDownload(sender As Object, item As http_downloaderItem)
    Public Event EndFileDownload(sender As Object, item As http_downloaderItem)
    Public Event BytesReceived(sender As Object, item As http_downloaderItem, Bytes As Integer, TotalBytes As Long)
    Public Event DownloadComplete(sender As Object, item As http_downloaderItem)
    Public Event OnCanel(sender As Object)

#Region " Component Designer generated code "
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.   Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region

    ' <summary> Contains a list of files to download
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property DownloadURLitems() As http_collection
        Get
            Return queue
        End Get
    End Property

    ''' <summary>
    ''' Sets a flag that Download checks between reads. OnCanel is raised at once, before the
    ''' transfer has actually stopped.
    ''' </summary>
    Public Sub Cancel()
        bStopped = True
        RaiseEvent OnCanel(Me)
    End Sub

    ''' <summary>
    ''' Works on the head of the queue only and recurses after removing each finished item, so one
    ''' call drains the whole list. It returns True on every path, and failures arrive only through
    ''' DownloadFailed.
    ''' </summary>
    Public Function Download() As Boolean
        ' An empty queue, including the one left after the last file, raises DownloadComplete with
        ' no item.
        If queue.Count = 0 Then
            RaiseEvent DownloadComplete(Me, Nothing)
            Return True
        End If
        Dim Item = queue(0)
        Dim fs As Stream = Nothing
        Dim resp As HttpWebResponse = Nothing
        Dim req As HttpWebRequest
        req = DirectCast(WebRequest.Create(Item.DownloadURL), HttpWebRequest)
        Dim cFile = Item.Filename()
        Dim dLocation As String = Item.Folder()
        Dim fileReq As FileWebRequest
        Dim fileResp As FileWebResponse
        ' Compares the local file's length with the server's ContentLength. A file at least as
        ' long counts as done and gets EndFileDownload without StartedFileDownload. Any error
        ' here, such as a missing file, is swallowed and the download goes ahead.
        Try
            ' Folder and file name are joined without a separator, so Folder must end with one.
            fileReq = DirectCast(WebRequest.Create(dLocation + cFile), FileWebRequest)
            fileResp = DirectCast(fileReq.GetResponse(), FileWebResponse)
            Dim clength As Long = fileResp.ContentLength
            fileResp.Close()
            ' The server's response is closed at once, so that it holds no connection.
            Dim slength As Long
            Using check = req.GetResponse()
                slength = check.ContentLength
            End Using
            If clength >= slength Then
                RaiseEvent EndFileDownload(Me, Item)
                queue.Remove(Item)
                Thread.Sleep(100)
                Return Download()
            End If
            fileReq = Nothing
            fileResp = Nothing
        Catch
        End Try
        Try
            ' Each read fills at most 10485 bytes, so progress is reported about every 10 KB.
            Dim sBufferSize As Integer = 10485
            fs = New FileStream(dLocation + cFile, FileMode.OpenOrCreate, [FileAccess].Write, FileShare.Write)
            Dim cBuffer = New Byte(sBufferSize - 1) {}
            Dim streamLength As Long
            Dim iStartPos As Integer = 0
            Try
                ' Writing continues after the bytes already on disk, and only the rest is asked for.
                If System.IO.File.Exists(dLocation + cFile) Then
                    fs.Close()
                    iStartPos = New FileInfo(dLocation + cFile).Length
                    fs = New FileStream(dLocation + cFile, FileMode.Open, [FileAccess].Write, FileShare.Write)
                    fs.Seek(iStartPos, System.IO.SeekOrigin.Current)
                Else
                    iStartPos = 0
                End If
            Catch
            End Try
            ' A new request, since the length check above may have sent the first one.
            req = DirectCast(WebRequest.Create(Item.DownloadURL), HttpWebRequest)
            If iStartPos > 0 Then req.AddRange(iStartPos)
            resp = DirectCast(req.GetResponse(), HttpWebResponse)
            Dim sChunks As Stream = resp.GetResponseStream()
            streamLength = resp.ContentLength
            RaiseEvent StartedFileDownload(Me, Item)
            Dim iByteSize As Integer
            Dim fread As Integer = sChunks.Read(cBuffer, 0, cBuffer.Length)
            ' Cancel is only seen between reads, so a stopped download ends after the current
            ' chunk.
            While fread > 0 AndAlso Not bStopped
                iStartPos += fread
                iByteSize += fread
                fs.Write(cBuffer, 0, fread)
                ' Bytes is the running total for this file, e.g. 31455 after three full reads.
                ' TotalBytes is the server's ContentLength.
                RaiseEvent BytesReceived(Me, Item, iByteSize, streamLength)
                fread = sChunks.Read(cBuffer, 0, cBuffer.Length)
            End While
            fs.Close()
            sChunks.Close()
            resp.Close()
            req = Nothing
            resp = Nothing
            If Not bStopped Then
                RaiseEvent EndFileDownload(Me, Item)
            Else
                ' A cancelled item stays at the head of the queue and no end event is raised. The
                ' flag is cleared, so a later Download resumes the item.
                bStopped = False
                Return True
            End If
            queue.Remove(Item)
            ' Pauses 100 ms before the next file.
            Thread.Sleep(100)
            Download()
        Catch ex As Exception
            ' The failed item stays in the queue, and the items after it are not attempted in this
            ' call. The file and the response are closed, so neither stays locked or held.
            If fs IsNot Nothing Then fs.Close()
            If resp IsNot Nothing Then resp.Close()
            If TypeOf ex Is WebException AndAlso DirectCast(ex, WebException).Response IsNot Nothing Then DirectCast(ex, WebException).Response.Close()
            RaiseEvent DownloadFailed(Me, Item, ex)
        End Try
        Return True
    End Function

    Public Function AcceptAllCertifications(sender As Object, certification As X509Certificate, chain As X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return True
    End Function

    Private Function Convert(e As String) As String
        Dim [exit] = ""
        Dim split = e.Split("asdfgh".ToCharArray())
        For Each s In split
            [exit] &= System.Convert.ToChar(System.Convert.ToInt32(s))
        Next
        Return [exit]
    End Function
End Class
