Imports System.IO
Imports System.Net

' Streams a file from the web to disk, reporting its size and the bytes received so far, and
' stops after the current block once CancelDownload is set.
Public Class WebFileDownloader
    Public Event FileDownloadSizeObtained(ByVal iFileSize As Long)
    Public Event AmountDownloadedChanged(ByVal iNewProgress As Long)
    Public CancelDownload As Boolean = False

    ' An HTTP failure throws, so the caller can report it and go on.
    Public Sub DownloadFileWithProgress(ByVal url As String, ByVal localPath As String)
        Directory.CreateDirectory(Path.GetDirectoryName(localPath))
        Using response = WebRequest.Create(url).GetResponse(), input = response.GetResponseStream(), output As New FileStream(localPath, FileMode.Create)
            RaiseEvent FileDownloadSizeObtained(response.ContentLength)
            Dim buffer(8191) As Byte
            Dim received As Long = 0
            Do
                Dim count = input.Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                output.Write(buffer, 0, count)
                received += count
                RaiseEvent AmountDownloadedChanged(received)
            Loop Until CancelDownload
        End Using
    End Sub
End Class
