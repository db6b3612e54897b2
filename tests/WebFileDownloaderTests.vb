Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Class WebFileDownloaderTests
    Implements IDisposable

    ''' <summary>
    ''' Values cycle through 0 to 250, and 40000 bytes is more than one 8192-byte read buffer, so a
    ''' cancel after the first reported block must leave a partial file.
    ''' </summary>
    Private ReadOnly video As Byte() = Enumerable.Range(0, 40000).Select(Function(i) CByte(i Mod 251)).ToArray()
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly baseUrl As String
    ''' <summary>
    ''' A fresh GUID folder per test instance means the Videos subfolder does not exist yet, so the
    ''' downloader has to create it; Dispose goes two levels up from this path to delete that GUID
    ''' folder.
    ''' </summary>
    Private ReadOnly localPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "Videos", "ABC1 - Topic.wmv")

    ' Serves the video at /ABC1.wmv and 404 for anything else, on a free port of this machine.
    Public Sub New()
        ' Binding to port 0 makes the OS pick a free port; the probe is stopped so HttpListener
        ' can take the same port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        baseUrl = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        listener.Prefixes.Add(baseUrl)
        listener.Start()
        Task.Run(Sub()
                     ' Once Dispose closes the listener, GetContext throws, the Catch swallows it
                     ' and IsListening ends the loop.
                     While listener.IsListening
                         Try
                             Dim context = listener.GetContext()
                             If context.Request.Url.AbsolutePath = "/ABC1.wmv" Then
                                 ' Setting the length here is what the downloader reads as
                                 ' ContentLength and reports through FileDownloadSizeObtained.
                                 context.Response.ContentLength64 = video.Length
                                 context.Response.OutputStream.Write(video, 0, video.Length)
                             Else
                                 ' A 404 status makes GetResponse throw a WebException, which
                                 ' MissingFileThrows expects.
                                 context.Response.StatusCode = 404
                             End If
                             context.Response.Close()
                         Catch ex As Exception
                         End Try
                     End While
                 End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
        Directory.Delete(Path.GetDirectoryName(Path.GetDirectoryName(localPath)), True)
    End Sub

    <Fact>
    Public Sub WritesTheServedFileAndReportsSizeAndProgress()
        Dim downloader As New WebFileDownloader()
        Dim size As Long = -1
        Dim progress As Long = -1
        AddHandler downloader.FileDownloadSizeObtained, Sub(s) size = s
        AddHandler downloader.AmountDownloadedChanged, Sub(p) progress = p

        downloader.DownloadFileWithProgress(baseUrl & "ABC1.wmv", localPath)

        Assert.Equal(video, File.ReadAllBytes(localPath))
        Assert.Equal(CLng(video.Length), size)
        ' The last progress event carries the running total of all reads, so it must equal the
        ' full length.
        Assert.Equal(CLng(video.Length), progress)
    End Sub

    <Fact>
    Public Sub CancelSetDuringProgressStopsBeforeTheEnd()
        Dim downloader As New WebFileDownloader()
        ' Cancelling on the first progress event ends the loop after one block, so the file holds
        ' at least one byte but fewer than all 40000.
        AddHandler downloader.AmountDownloadedChanged, Sub(p) downloader.CancelDownload = True

        downloader.DownloadFileWithProgress(baseUrl & "ABC1.wmv", localPath)

        Assert.InRange(New FileInfo(localPath).Length, 1, video.Length - 1)
    End Sub

    <Fact>
    Public Sub MissingFileThrows()
        Dim downloader As New WebFileDownloader()

        Assert.Throws(Of WebException)(Sub() downloader.DownloadFileWithProgress(baseUrl & "none.wmv", localPath))
    End Sub
End Class
