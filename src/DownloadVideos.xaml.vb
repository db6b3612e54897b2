' Downloads session videos listed in a local SQL Server Compact database and records each
' download's state there. The download button runs DownloadAllVideos. It selects sessions without
' a finished tracking row and makes sure a DownloadTrack row exists through CheckifPresent. It
' then fetches each file with DownloadVideo and marks both tables as downloaded. Events from the
' downloader held in wc move the progress bar. The cancel button sets flags on the downloader and
' on this window. A separate button marks as downloaded every session whose tracking row reached
' '100'.
Imports System.Data.SqlServerCe

Partial Public Class DownloadVideosWindow
    ''' <summary>
    ''' Set only while DownloadVideo runs; WithEvents routes its progress events to the handlers
    ''' below, and the cancel button reaches the running download through it.
    ''' </summary>
    Private WithEvents wc As WebFileDownloader
    ''' <summary>
    ''' Set only by the cancel button; checked before each session and again after each download.
    ''' </summary>
    Private CancelDownload As Boolean = False

    Private Sub DownloadAllVideos()
        Dim dsSession As New DataSet
        Dim cn As New SqlCeConnection("Data Source=SessionsData.sdf")
        Dim da As New SqlCeDataAdapter
        Dim sFileName As String
        ' The left join keeps sessions with no tracking row, and the filter also skips those
        ' already at '100'. Positions matter below: row(0) is Id, row(1) Topic, and row(6)
        ' Session4charid, the remote file code.
        Dim sSQL As String = "SELECT Session.Id, Session.Topic, Session.Speakers, Session.SpeakerBios, " _
        & "Session.Tags, Session.FormatsAvailable, Session.Session4charid," _
        & "Session.SpeakerBlog, Session.SessionDescriptio, Session.VideoDownload, " _
        & "DownloadTrack.Id AS Expr1, DownloadTrack.DownloadState, " _
        & "DownloadTrack.FilePath, DownloadTrack.FileName " _
        & "FROM Session LEFT OUTER JOIN DownloadTrack ON Session.Id = DownloadTrack.Id" _
        & " WHERE (DownloadTrack.DownloadState IS NULL) OR (DownloadTrack.DownloadState <> '100')"
        da.SelectCommand = New SqlCeCommand
        da.SelectCommand.CommandText = sSQL
        da.SelectCommand.Connection = cn
        Try
            ' On failure the error goes to the label and nothing is downloaded.
            da.Fill(dsSession, "Session")
        Catch ex As Exception
            lblCurrentDownloadTopic.Content = "Error - " & ex.Message
            Exit Sub
        End Try

        txtDetails.Text &= "Beginning Download " & Now() & vbNewLine

        For Each row As DataRow In dsSession.Tables(0).Rows
            ' The Try sits inside the loop, so a failing session shows its error and the loop
            ' continues with the next row.
            Try
                If CancelDownload = True Then
                    txtDetails.Text &= "Download Cancelled. Exiting" & vbNewLine
                    Exit For
                End If
                txtDetails.Text += "Downloading " + row(1) + " " + Now() + vbNewLine
                Dim c As New SqlCeCommand
                If CheckifPresent(row(0)) = False Then
                    ' A new tracking row starts at state '0', so the update after the download has
                    ' a row to change.
                    c.CommandText = "insert into downloadtrack values (@Id,'0','Videos','FileName')"
                    c.Parameters.AddWithValue("@Id", CStr(row(0)))
                    If cn.State = ConnectionState.Closed Then
                        cn.Open()
                    End If
                    c.Connection = cn
                    c.ExecuteNonQuery()
                    c.Dispose()
                    cn.Close()
                End If
                ' The returned local file name is stored in the tracking row below.
                sFileName = DownloadVideo(row(6), row(1))
                ' When cancelled, the row keeps its earlier state, so the same session is selected
                ' again on the next run.
                If CancelDownload = False Then
                    c = New SqlCeCommand
                    c.CommandText = "update downloadtrack set DownloadState='100',FileName=@FileName where Id=@Id"
                    c.Parameters.AddWithValue("@FileName", If(sFileName, String.Empty))
                    c.Parameters.AddWithValue("@Id", CStr(row(0)))
                    c.Connection = cn
                    If cn.State = ConnectionState.Closed Then
                        cn.Open()
                    End If
                    c.ExecuteNonQuery()

                    c.CommandText = "update Session set VideoDownload='1' where Id=@Id"
                    ' The same command is reused; clearing drops @FileName before the second
                    ' statement binds only @Id.
                    c.Parameters.Clear()
                    c.Parameters.AddWithValue("@Id", CStr(row(0)))
                    ' No affected row leaves the session unmarked; the fix button's bulk update
                    ' can set it later from the '100' tracking rows.
                    If c.ExecuteNonQuery < 1 Then
                        txtDetails.Text &= "Error Updating Sessions. Pls click the Mark Downloaded button after all downloads are complete" & vbNewLine
                    End If
                    c.Dispose()
                    cn.Close()
                    txtDetails.Text += "Download Sucessful - " + row(1) + " " + Now() + vbNewLine
                End If
            Catch ex As Exception
                lblCurrentDownloadTopic.Content = "Error - " & ex.Message
            End Try
        Next
        txtDetails.Text &= "Download Completed"
        cn.Close()
    End Sub

    Private Function DownloadVideo(ByVal FileName As String, ByVal Topic As String) As String
        pbDownloadProgress.Value = 0
        ' Files go to a Videos folder under the current working directory.
        Dim videopath As String = Environment.CurrentDirectory & "\Videos\"
        Dim sTopic As String
        Dim sRoot As String
        lblCurrentDownloadTopic.Content = " Downloading Topic " & Topic
        lblCurrentDownloadTopic.InvalidateVisual()
        wc = New WebFileDownloader
        sTopic = Topic
        ' These characters are not allowed in Windows file names; topic "A: B/C" with code "X1"
        ' becomes "X1 - A- B-C.wmv".
        sTopic = sTopic.Replace(":", "-")
        sTopic = sTopic.Replace("/", "-")
        sTopic = sTopic.Replace("\", "-")
        sRoot = "http://mschnlnine.vo.llnwd.net/d1/pdc08/WMV-HQ/" & FileName & ".wmv"
        FileName = FileName & " - " & sTopic & ".wmv"
        wc.DownloadFileWithProgress(sRoot, videopath & FileName)
        ' Clearing wc tells the cancel button that no download is running.
        wc = Nothing
        Return FileName

    End Function

    Private Sub wc_AmountDownloadedChanged(ByVal iNewProgress As Long) Handles wc.AmountDownloadedChanged
        ' The bar is redrawn only after more than 1000 new units, limiting repaints; DoEvents lets
        ' the window handle clicks such as Cancel meanwhile. DownloadVideo resets Value to 0
        ' first, so each file starts from zero.
        If ((iNewProgress - pbDownloadProgress.Value) > 1000) Then
            pbDownloadProgress.Value = iNewProgress
            Me.InvalidateVisual()
            Windows.Forms.Application.DoEvents()
        End If
    End Sub

    Private Sub wc_FileDownloadSizeObtained(ByVal iFileSize As Long) Handles wc.FileDownloadSizeObtained
        ' The maximum uses the same unit as the progress values, so the bar fills at the file's
        ' end.
        pbDownloadProgress.Maximum = iFileSize
    End Sub

    Private Sub btnCancelDownload_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancelDownload.Click
        If wc IsNot Nothing Then
            ' Stops the current file; the window flag then stops the session loop.
            wc.CancelDownload = True
        End If
        CancelDownload = True
    End Sub

    Private Sub btnDownload_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDownload.Click
        DownloadAllVideos()
    End Sub

    ''' <summary>
    ''' Uses its own connection, which the Finally block closes even when the query throws.
    ''' </summary>
    Private Function CheckifPresent(ByVal id As String) As Boolean
        Dim cn As New SqlCeConnection("Data Source=SessionsData.sdf")
        Dim sSQL As String = "SELECT count(Id) from downloadtrack where DownloadTrack.Id = @Id"
        Dim oCmd As New SqlCeCommand
        If cn.State = ConnectionState.Closed Then
            cn.Open()
        End If
        oCmd.Connection = cn
        oCmd.CommandText = sSQL
        oCmd.Parameters.AddWithValue("@Id", If(id, String.Empty))
        Try
            If oCmd.ExecuteScalar > 0 Then
                Return True
            Else
                Return False
            End If
        Finally
            oCmd.Dispose()
            cn.Close()
        End Try
    End Function

    Private Sub btnFixDownloaded_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFixDownloaded.Click
        MsgBox("This option can be used to mark the downloaded videos, which maybe missed out due to error. So if you have the video in the \Videos directory, but the Viewer shows the Video as not available, use this option")

        Try
            Dim cn As New SqlCeConnection("Data Source=SessionsData.sdf")
            Dim oCmd = New SqlCeCommand

            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If

            oCmd.Connection = cn
            ' Marks every session whose tracking row reached '100', covering per-download updates
            ' that affected no row.
            oCmd.CommandText = "Update Session set VideoDownload=1 where Session.id in (select id from Downloadtrack where DownloadState='100')"
            oCmd.ExecuteNonQuery()
            oCmd.Dispose()
            cn.Close()
            MsgBox("Video Data Updated. Close and Reopen Application")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
