' Fills a list with sessions from a local SQL Server Compact database and, when one is picked,
' shows its description, speaker bios and speaker blog links as flow documents converted from
' HTML. It then plays a video from the Videos folder when the session row's column 9 is True. The
' list item's Content is the key that the selection handler queries on by Topic. GenerateBlogLinks
' runs its own query by Id and builds HTML anchors. The buttons and slider drive the media
' element.
Imports System.Data.SqlServerCe
Imports System.Data
Imports System.Windows.Markup
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports HTMLConverter.HtmlToXamlConverter


Class PdcViewerWindow

#Region "Events"
  'Loads videos data from database and populate videos summary
  Private Sub MainWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
    ' The data adapter opens and closes this connection itself during Fill.
    Dim Con As New SqlCeConnection("Data Source=SessionsData.sdf")
    Dim StrIQ As String = "Select * from Session"
    Dim DaIQ As New SqlCeDataAdapter(StrIQ, Con)
    Dim Row As DataRow
    Dim DsIQ As New DataSet
    Try
      DaIQ.Fill(DsIQ)
    Catch ex As Exception
      ' On failure the list stays empty and the About document is never loaded.
      MsgBox(ex.Message)
      Exit Sub
    End Try
    For Each Row In DsIQ.Tables(0).Rows
      Dim lstItem As New ListViewItem()
      lstItem.Height = Double.NaN ' auto fit height
      ' Column 1 becomes the match value for the Topic lookup when the selection changes; column 9
      ' goes into Tag.
      lstItem.Content = Row(1)
      lstItem.Tag = Row(9)
      Me.lstVideos.Items.Add(lstItem)
    Next
    ' The path is relative to the current directory, and FileMode.Open throws if the file is
    ' absent.
    Dim FileStream As New FileStream("About PDC Viewer.xaml", FileMode.Open)
    Me.flwAboutPDC.Document = DirectCast(XamlReader.Load(FileStream), FlowDocument)
    FileStream.Close()
   
  End Sub
  'Occur when user selects a different session
  Private Sub lstVideos_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstVideos.SelectionChanged

    Dim Con As New SqlCeConnection("Data Source=SessionsData.sdf")
    ' Clearing the source first means a session whose column 9 is not True does not keep the
    ' previous video loaded.
    medVideo.Source = Nothing
    Dim ds As DataSet = New DataSet()
    Dim da As New SqlCeDataAdapter("Select * from Session where Topic=@Topic", Con)
    da.SelectCommand.Parameters.AddWithValue("@Topic", lstVideos.SelectedItem.Content)
    Dim Row As DataRow
    Try
      da.Fill(ds)
    Catch ex As Exception
      MsgBox(ex.Message)
      Exit Sub
    End Try
    ' Only the first row matching the topic is used, so with duplicate topics the first one wins.
    Row = ds.Tables(0).Rows(0)

    Me.flwDescription.Document = DirectCast(XamlReader.Parse(ConvertHtmlToXaml(Row(8), True)), FlowDocument)
    Me.flwSpeakerBios.Document = DirectCast(XamlReader.Parse(ConvertHtmlToXaml(Row(3), True)), FlowDocument)
    ' Column 0 is passed as the Id that GenerateBlogLinks looks up.
    Me.flwSpeakerBlogs.Document = DirectCast(XamlReader.Parse(ConvertHtmlToXaml(GenerateBlogLinks(Row(0)), True)), FlowDocument)

    If Row(9) = True Then
      Dim da2 As New SqlCeDataAdapter("Select * from DownloadTrack where id=@id", Con)
      da2.SelectCommand.Parameters.AddWithValue("@id", Row(0))
      Dim ds2 As New DataSet
      Dim Row2 As DataRow
      Try
        da2.Fill(ds2)
      Catch ex As Exception
        MsgBox(ex.Message)
        Exit Sub
      End Try
      Row2 = ds2.Tables(0).Rows(0)
      ' Column 3 of DownloadTrack is a file name joined to the Videos folder, e.g. "a.wmv" gives
      ' "<current dir>\Videos\a.wmv".
      medVideo.Source = New Uri(Environment.CurrentDirectory + "\Videos\" & Row2(3))
    End If
    ' Play is called even when no source was set.
    medVideo.Play()


  End Sub
  'Plays video
  Private Sub btnPlay_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

    medVideo.Play()
    ' The slider value is copied to the volume each time Play is pressed.
    medVideo.Volume = sliderVolume.Value
  End Sub
  Private Sub btnPause_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    medVideo.Pause()
  End Sub
  Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    medVideo.Stop()
  End Sub
  'change video volume according to user input
  Private Sub ChangeMediaVolume(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double))
    medVideo.Volume = sliderVolume.Value
  End Sub
#End Region

#Region "Functions"
  Private Sub btnDownload_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDownload.Click
    Dim downloadWindow As New DownloadVideosWindow()
    downloadWindow.Owner = Me
    ' Show is non-modal, and setting Owner keeps the window above this one and closes it along
    ' with this one.
    downloadWindow.Show()

  End Sub

  Private Function GenerateBlogLinks(ByVal Id As String) As String

    Dim SpeakerBlogUrl As String
    Dim objMyConnection As New SqlCeConnection("Data Source=SessionsData.sdf")
    Dim strSql As String = "SELECT SpeakerBlog from Session where Session.Id = @Id"
    Dim objSqlCommand As New SqlCeCommand
    Dim SpeakerBlogs() As String
    If (objMyConnection.State = ConnectionState.Closed) Then
      objMyConnection.Open()
    End If
    objSqlCommand.Connection = objMyConnection
    objSqlCommand.CommandText = strSql
    objSqlCommand.Parameters.AddWithValue("@Id", Id)
    ' ExecuteScalar returns the first column of the first matching row.
    SpeakerBlogUrl = objSqlCommand.ExecuteScalar()
    objSqlCommand.Dispose()
    objMyConnection.Close()
    ' An empty value returns Nothing, which is what the caller then hands to the HTML converter.
    If SpeakerBlogUrl.Length = 0 Then Return Nothing

    ' Splitting "a|b|" gives "a", "b" and "", and the empty part is skipped, so two anchors each
    ' followed by a line break are produced.
    SpeakerBlogs = SpeakerBlogUrl.Split("|")
    Dim blogLinks As String = String.Empty
    For Each SpeakerBlog As String In SpeakerBlogs
      If Not SpeakerBlog.Length = 0 Then
        blogLinks = blogLinks & "<a href='" & SpeakerBlog & "'" & ">" & SpeakerBlog & "</a> <br/>"
      End If

    Next
    Return blogLinks
  End Function
#End Region

End Class
