' Runs a YouTube video search, turns each hit into a clickable row in the results panel, and lets
' rows be previewed or queued for download. searchSongsYoutube rebuilds the shared per-row arrays
' (ResURL, ResGrid, ResDownloadBt and the rest) on every page, indexed by absolute result number.
' Each handler finds its row through the Tag it was given. Preview and download state are matched
' to rows by URL: previewURL against ResURL, and ResURL against downloadUrlArray.
' removeFromResList undoes a queued or running download and returns the row to its plain look.
Imports System.Net
Imports System.Xml
Imports Un4seen.Bass
Imports HundredMilesSoftware.UltraID3Lib
Imports System.Windows
Imports System.Web
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Web.Script.Serialization


Partial Public Class Window1
    Inherits Window

    ''' <summary>
    ''' Fetches one page of up to 50 hits starting at startIndex and replaces the panel's contents
    ''' with them. Any exception, network or a missing field in the reply, ends in
    ''' ConnectionErrorMessage after the panel has already been cleared.
    ''' </summary>
    Private Sub searchSongsYoutube()
        Try
            Dim defaultMaxResults As Integer = 50
            ResultsScrollViewer.ScrollToTop()
            ResultsScrollViewer.ScrollToLeftEnd()
            ResultsStackPanel.Children.Clear()
            ' The page number comes from startIndex; for example, startIndex 100 gives 100/50 + 1
            ' = page 3.
            PageLb.Content = "Page " & (CInt(startIndex / defaultMaxResults) + 1)
            Dim myXmlDocument As New XmlDocument()
            ' The query is lower-cased, then URL-encoded so it can sit inside the request string.
            Dim query As String = HttpUtility.UrlEncode(SearchBox.Text.ToLower())
            Dim youtubeApiKey As String = "YOUR_YOUTUBE_API_KEY"
            Dim youtubeApiUrl As String = "https://www.googleapis.com/youtube/v3/search?part=snippet&q=" & query & "&maxResults=" & defaultMaxResults & "&type=video&key=" & youtubeApiKey
            ' Next and Back ask for the page by the token that the page before it gave.
            If pageTokens.ContainsKey(startIndex) Then youtubeApiUrl &= "&pageToken=" & HttpUtility.UrlEncode(pageTokens(startIndex))
            Dim myWebClient As New WebClient
            Dim jsonString As String = myWebClient.DownloadString(youtubeApiUrl)
            Dim myJavaScriptSerializer As New JavaScriptSerializer
            ' The reply is parsed into loose dictionaries and object arrays, so the field lookups
            ' below are late-bound and a missing field throws into the Catch.
            Dim jsonObject As Dictionary(Of String, Object) = myJavaScriptSerializer.DeserializeObject(jsonString)

            Dim itemsArray As Object = jsonObject("items")
            ' The next page's token is stored under that page's startIndex, which is the key the
            ' pageTokens lookup above reads when that page is requested.
            If jsonObject.ContainsKey("nextPageToken") Then pageTokens(startIndex + defaultMaxResults) = jsonObject("nextPageToken")
            Dim i As Integer = startIndex
            Dim itemsArrayMax As Object
            itemsArrayMax = defaultMaxResults + startIndex
            ' Arrays are sized to startIndex + 50 so rows keep their absolute numbers; with
            ' startIndex 100 the upper bound is 150, slots 100 to 149 get filled and lower slots
            ' stay Nothing.
            ReDim ResTitle(itemsArrayMax)
            ReDim ResID(itemsArrayMax)
            ReDim ResDuration(itemsArrayMax)
            ReDim ResRating(itemsArrayMax)
            ReDim ResRatingImg(itemsArrayMax)
            ReDim ResDownloadBt(itemsArrayMax)
            ReDim ResPreviewBt(itemsArrayMax)
            ReDim ResGrid(itemsArrayMax)
            ReDim ResProgress(itemsArrayMax)
            ReDim ResLine(itemsArrayMax)
            ReDim ResURL(itemsArrayMax)
            Dim ratingBrush As New BitmapImage(rating_ghostUri)

            For j = 0 To itemsArray.Length - 1
                Dim item As Object = itemsArray(j)
                Dim snippet As Object = item("snippet")
                Dim itemId As Object = item("id")
                ' This URL, kept in ResURL, is the key that ties a row to previews, the download
                ' queue and downloadUrlArray.
                Dim videoURL As Object = "https://www.youtube.com/watch?v=" & itemId("videoId")
                Dim title As Object = dosfilter(snippet("title"))

                ResID(i) = New Label
                ResID(i).Content = i + 1 & "."
                ResID(i).Width = 30
                ResID(i).HorizontalContentAlignment = HorizontalAlignment.Right

                ResTitle(i) = New Label
                ResTitle(i).Content = title
                ResTitle(i).ToolTip = title
                ResTitle(i).MinWidth = 200
                ' About 300 pixels of the panel's width at build time are left for the fixed
                ' columns; the cap is a fixed number and does not follow later resizes.
                ResTitle(i).MaxWidth = ResultsStackPanel.ActualWidth - 300
                ResTitle(i).HorizontalAlignment = HorizontalAlignment.Stretch

                ResDuration(i) = New Label
                ResDuration(i).Content = ""
                ResDuration(i).Width = 50
                ResDuration(i).HorizontalContentAlignment = HorizontalAlignment.Center

                ResRatingImg(i) = New Image
                ResRating(i) = New Border
                ResRatingImg(i).Source = New BitmapImage(ratingUri)
                ResRatingImg(i).Height = 10
                ResRatingImg(i).Stretch = Stretch.None
                ' Every row shows a rating of 5, drawn as a 50-pixel image over the 50-pixel ghost
                ' background.
                Dim rating As Double = 5
                ResRatingImg(i).Width = rating * 10
                ResRatingImg(i).HorizontalAlignment = HorizontalAlignment.Left
                ResRating(i).Width = 50
                ResRating(i).Height = 10
                ResRating(i).ToolTip = rating
                Dim ratingBackgroundBrush As New ImageBrush
                ratingBackgroundBrush.ImageSource = ratingBrush
                ResRating(i).Background = ratingBackgroundBrush
                ResRating(i).Child = ResRatingImg(i)
                ResRating(i).Margin = New Thickness(5, 0, 5, 0)

                ResDownloadBt(i) = New Button
                ResDownloadBt(i).Content = "Download"
                ResDownloadBt(i).Height = 18
                ResDownloadBt(i).Width = 60
                ResDownloadBt(i).FontSize = 10
                ResDownloadBt(i).Padding = New Thickness(0, 0, 0, 0)
                ResDownloadBt(i).BorderBrush = New SolidColorBrush(Color.FromArgb(50, 120, 120, 120))
                ' The Tag holds the absolute row number that the click handlers use to index the
                ' Res arrays.
                ResDownloadBt(i).Tag = i
                ' The tunnelling preview event is used so the handler can mark the click handled
                ' before the row's own MouseLeftButtonDown sees it.
                AddHandler ResDownloadBt(i).PreviewMouseLeftButtonDown, AddressOf ResDownloadBt_Click

                ResPreviewBt(i) = New Button
                Dim PreviewImage As New Image
                PreviewImage.Source = New BitmapImage(previewUri)
                ResPreviewBt(i).Content = PreviewImage
                ResPreviewBt(i).Height = 22
                ResPreviewBt(i).Width = 22
                ResPreviewBt(i).Background = Brushes.Transparent
                ResPreviewBt(i).BorderBrush = Brushes.Transparent
                ResPreviewBt(i).Tag = i
                AddHandler ResPreviewBt(i).Click, AddressOf ResPreviewBt_Click

                ResGrid(i) = New Grid
                ResGrid(i).ShowGridLines = False
                Dim ResColumn1 As New ColumnDefinition
                Dim ResColumn2 As New ColumnDefinition
                Dim ResColumn3 As New ColumnDefinition
                Dim ResColumn4 As New ColumnDefinition
                Dim ResColumn5 As New ColumnDefinition
                Dim ResColumn6 As New ColumnDefinition
                ResColumn1.Width = New GridLength(30)
                ResColumn2.Width = New GridLength(30)
                ResColumn3.Width = New GridLength(200, GridUnitType.Star)
                ResColumn4.Width = New GridLength(60)
                ResColumn5.Width = New GridLength(60)
                ResColumn6.Width = New GridLength(70)
                ResGrid(i).ColumnDefinitions.Add(ResColumn1)
                ResGrid(i).ColumnDefinitions.Add(ResColumn2)
                ResGrid(i).ColumnDefinitions.Add(ResColumn3)
                ResGrid(i).ColumnDefinitions.Add(ResColumn4)
                ResGrid(i).ColumnDefinitions.Add(ResColumn5)
                ResGrid(i).ColumnDefinitions.Add(ResColumn6)
                Grid.SetColumn(ResID(i), 0)
                Grid.SetColumn(ResPreviewBt(i), 1)
                Grid.SetColumn(ResTitle(i), 2)
                Grid.SetColumn(ResDuration(i), 3)
                Grid.SetColumn(ResRating(i), 4)
                Grid.SetColumn(ResDownloadBt(i), 5)
                ResGrid(i).Children.Add(ResID(i))
                ResGrid(i).Children.Add(ResPreviewBt(i))
                ResGrid(i).Children.Add(ResTitle(i))
                ResGrid(i).Children.Add(ResDuration(i))
                ResGrid(i).Children.Add(ResRating(i))
                ResGrid(i).Children.Add(ResDownloadBt(i))
                ResGrid(i).Tag = i
                ' Clicking anywhere on the row toggles it the same way as its Download button.
                AddHandler ResGrid(i).MouseLeftButtonDown, AddressOf ResDownloadBt_Click
                AddHandler ResGrid(i).MouseEnter, AddressOf changeBG
                AddHandler ResGrid(i).MouseLeave, AddressOf changeBGtoOriginal

                ResultsStackPanel.Children.Add(ResGrid(i))

                ResLine(i) = New Rectangle
                ResLine(i).Stroke = Brushes.LightGray
                ResLine(i).StrokeThickness = 1
                ResLine(i).Height = 1
                ResLine(i).HorizontalAlignment = HorizontalAlignment.Stretch
                ResultsStackPanel.Children.Add(ResLine(i))

                ResURL(i) = videoURL

                ' Rows whose video is already in the download list are drawn as downloaded when
                ' the page is built, for example after paging back.
                If downloadUrlArray.Contains(ResURL(i)) Then
                    changeBGtoDownloaded(ResGrid(i), Nothing)
                    ResDownloadBt(i).Content = "OK!"
                End If

                i += 1
            Next

            ' With zero items the loop added nothing, so the panel stays empty and only this
            ' message appears.
            If itemsArray.Length = 0 Then
                MessageBox.Show("No results found. Try a different search.")
            End If

            ' A page with fewer than 50 items, or with no token for a next page, is treated as the
            ' last, so Next is disabled.
            If itemsArray.Length < defaultMaxResults Or Not jsonObject.ContainsKey("nextPageToken") Then
                NextBt.IsEnabled = False
            Else

                NextBt.IsEnabled = True
            End If

        Catch ex As Exception
            ConnectionErrorMessage()
        End Try
    End Sub




    ''' <summary>
    ''' Toggles the audio preview for a row. Clicking the row that is already playing stops it;
    ''' clicking any other row takes over the preview and gives the previous row's button its icon
    ''' back.
    ''' </summary>
    Private Sub ResPreviewBt_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        stopMp3()
        ' The row now previewing is found by its URL; -1 means there is no preview, or the preview
        ' belongs to a row that is not on this page.
        Dim CurrentPreviewCounter As Integer = Array.LastIndexOf(ResURL, previewURL)
        Dim LoadingImage As New Image
        If CurrentPreviewCounter = -1 Then
            LoadingImage.Source = New BitmapImage(loadingUri)
            LoadingImage.Width = 0
            previewURL = ResURL(sender.Tag)
            downloadVideo(ResURL(sender.Tag), 0, True)
        Else
            ' Clicking the same row again stops playback and clears previewURL, so the next click
            ' starts a new preview.
            If sender.Tag = CurrentPreviewCounter Then
                LoadingImage.Source = New BitmapImage(previewUri)
                stopMp3()
                previewURL = ""
            Else
                stopMp3()
                Dim SourceImage As New Image
                SourceImage.Source = New BitmapImage(previewUri)
                ' Only the previous row's button is reset here; the clicked button gets its new
                ' content after the branches.
                ResPreviewBt(CurrentPreviewCounter).Content = SourceImage

                LoadingImage.Source = New BitmapImage(loadingUri)
                LoadingImage.Width = 0

                previewURL = ResURL(sender.Tag)
                downloadVideo(ResURL(sender.Tag), 0, True)
            End If
        End If

        sender.Content = LoadingImage

    End Sub

    ''' <summary>
    ''' Handles a click on either the Download button or its row, and toggles that row between
    ''' queued and not queued.
    ''' </summary>
    Private Sub ResDownloadBt_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' A double click is ignored so its second click cannot undo the first. If e is not a
            ' MouseButtonEventArgs, the failed cast is swallowed and the click goes on.
            If CType(e, MouseButtonEventArgs).ClickCount > 1 Then Exit Sub
        Catch ex As Exception

        End Try

        Dim temp As Object = sender.Tag
        ' A URL already in downloadUrlArray means the row is queued or downloaded, so the click
        ' removes it instead.
        If Not downloadUrlArray.Contains(ResURL(temp)) Then 'url is not in downloadUrlArray
            addToDownload(temp)
            ResGrid(temp).Background = New SolidColorBrush(Color.FromArgb(128, 255, 255, 150))
            ResTitle(temp).FontWeight = FontWeights.Bold
            ResDuration(temp).FontWeight = FontWeights.Bold
            ResDownloadBt(temp).Content = "Pending..."
            ' Pending window messages are pumped so the pending look can be drawn before
            ' triggerDownload runs.
            System.Windows.Forms.Application.DoEvents()
            triggerDownload()

            ' When einaiEnergo is False, a modal Nag dialog follows every newly queued download.
            If einaiEnergo = False Then
                Dim nagscreen As New Nag
                nagscreen.ShowDialog()
            End If
        Else
            removeFromResList(ResURL(temp))
        End If
        ' Marking the button's preview event handled keeps the row's MouseLeftButtonDown from
        ' running this toggle a second time for the same click.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Takes a URL out of downloading. A running download with that URL has its flags cleared;
    ''' otherwise the URL is taken from downloadUrlQueue. Then its row, if on this page, and its
    ''' download-list entry are reset.
    ''' </summary>
    Private Sub removeFromResList(url As String)
        Dim isDuringDownload As Boolean = False
        For i = 0 To numdownloads - 1
            If MyDownload(i).pageURL = url Then
                isDuringDownload = True
                MyDownload(i).Success = False
                MyDownload(i).isDownloading = False
            End If
        Next
        ' A URL with a running download is not removed from downloadUrlQueue here; only its flags
        ' above change.
        If Not isDuringDownload Then
            downloadUrlQueue.Remove(url)
        End If
        ' -1 means the URL is not among this page's rows, and then no row is touched.
        Dim row As Integer = Array.LastIndexOf(ResURL, url)
        If Not row = -1 Then
            changeBGtoOriginal(ResGrid(row), Nothing)
            ResDownloadBt(row).IsEnabled = True
            ResDownloadBt(row).Content = "Download"
        End If

        ' Entries in downloadUrlArray are removed by their index there, not by URL.
        row = Array.LastIndexOf(downloadUrlArray, url)
        If Not row = -1 Then removeFromDownList(row)

    End Sub

End Class
