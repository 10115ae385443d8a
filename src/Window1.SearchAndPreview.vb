' Searches for songs, previews them and finishes their downloads, keeping each result row's
' controls in parallel Res* arrays indexed by result number and each transfer in parallel Down*
' arrays. A query goes through isSearchYoutube to one of two search routines; searchSongsElse
' builds one result row and records its page URL in ResURL. A preview is an asynchronous download
' whose progress handler grows a loading image and stops it near 1 MB, and whose completion
' handler converts preview.flv to preview.mp3 and plays it. downloadComplete finds a finished
' slot's rows by page URL in ResURL and downloadUrlArray, moves the file into place, fills in the
' row, then frees the slot and starts the next download.
Imports Un4seen.Bass
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.Xml

Partial Public Class Window1
    Inherits System.Windows.Window

    '///////// DOWNLOAD

    '///////// SEARCH

    'elementos de la lista de resultados
    '///////// TRANSFERENCES

    'esto para el boton de la lista de transferencias

    ''''''''''''''''''''''''''''''''
    '//
    '// BUSCADOR
    '//
    ''''''''''''''''''''''''''''''''

    '/////////////////////////////////////////////////////////// VIDEO FORMAT FINDER
    Private Function FindOptimumVideoFormat(ByVal videoArray As Array)
        ' Tries a fixed list of code strings in order and stops at the first one found in column 0
        ' of the table. For rows "18", "22", "35" the result is 2, because "35" is tried first. If
        ' none of the codes is present, row 0 is returned.
        Dim foundVFormat As Integer = -1
        If foundVFormat = -1 Then foundVFormat = searchArray(videoArray, "35")
        If foundVFormat = -1 Then foundVFormat = searchArray(videoArray, "22")
        If foundVFormat = -1 Then foundVFormat = searchArray(videoArray, "37")
        If foundVFormat = -1 Then foundVFormat = searchArray(videoArray, "43")
        If foundVFormat = -1 Then foundVFormat = searchArray(videoArray, "17")
        If foundVFormat = -1 Then foundVFormat = searchArray(videoArray, "45")
        If foundVFormat = -1 Then foundVFormat = searchArray(videoArray, "44")
        If foundVFormat = -1 Then foundVFormat = searchArray(videoArray, "34")
        If foundVFormat = -1 Then foundVFormat = searchArray(videoArray, "5")
        If foundVFormat = -1 Then foundVFormat = searchArray(videoArray, "38")
        If foundVFormat = -1 Then foundVFormat = searchArray(videoArray, "18")
        If foundVFormat = -1 Then foundVFormat = 0

        Return foundVFormat
    End Function
    ''' <summary>
    ''' Scans column 0 of a two-dimensional array and keeps the last matching row, because the loop
    ''' does not stop at a match. Returns -1 when nothing matches.
    ''' </summary>
    Private Function searchArray(ByVal myArray As Array, ByVal search As String)
        Dim myIndex = -1
        For i = 0 To UBound(myArray)
            If myArray(i, 0) = search Then myIndex = i
        Next
        Return myIndex
    End Function

    '/////////////////////////////////////////////////////////// CONVERT
    Private Sub ConvertAudio(ByVal inFilename As String, ByVal ToFilename As String, ByVal ext As String)
        'ffmpeg -i audio.mp4 -b 320k audio.mp3
        'ffmpeg -i audio.flv -acodec aac -strict experimental -ab 192k audio.m4a
        Dim convparams As String
        ' This default covers any extension not listed below. ".wav" gets no extra options.
        convparams = "-ab 192k"
        Select Case ext
            Case ".mp3" : convparams = "-ab 192k"
            Case ".m4a" : convparams = "-acodec aac -strict experimental -ab 192k"
            Case ".aac" : convparams = "-acodec aac -strict experimental -ab 192k"
            Case ".wma" : convparams = "-acodec wmav2 -ab 192k"
            Case ".mp4" : convparams = "-acodec aac -strict experimental -ab 192k"
            Case ".wav" : convparams = ""
        End Select
        Dim ProcessInfo As ProcessStartInfo
        Dim Process As Process
        ' Runs the program at AppPath plus "cnlayout.xml" with ffmpeg-style arguments, hidden and
        ' without a window. "-y" overwrites the target and "-vn" drops video. Both paths are
        ' quoted, so spaces in them are allowed.
        ProcessInfo = New ProcessStartInfo(AppPath & "cnlayout.xml")
        ProcessInfo.UseShellExecute = False
        ProcessInfo.WindowStyle = ProcessWindowStyle.Hidden
        ProcessInfo.CreateNoWindow = True
        ProcessInfo.Arguments = "-i """ & inFilename & """ -y -vn " & convparams & " """ & ToFilename & """"
        Process = Process.Start(ProcessInfo)
        ' Blocks the calling thread until the conversion ends, so callers can use or delete the
        ' files right after this returns.
        Process.WaitForExit()
        Process.Close()
    End Sub

    Function getAudioFormat(ByVal i As Integer) As String
        Dim nom As String
        ' Takes everything from the last dot of the row's file name, so "My.Song.mp3" gives
        ' ".mp3".
        Dim pos As Integer = DownFilename(i).Text.LastIndexOf(".")

        nom = DownFilename(i).Text.Substring(pos)
        Return nom
    End Function

    '///////////////////////////////////////////////////////////////////////////////////////////// 

    Sub downloadComplete(ByVal slot As Integer)
        ' Both lookups go by the slot's page URL, and LastIndexOf picks the newest row when a URL
        ' appears more than once. Either row may be missing (-1): a search may have replaced the
        ' results, or the download may not be in the transfer list.
        Dim resultRow As Integer = Array.LastIndexOf(ResURL, MyDownload(slot).pageURL)
        Dim downloadRow As Integer = Array.LastIndexOf(downloadUrlArray, MyDownload(slot).pageURL)
        If resultRow <> -1 Then
            changeBGtoDownloaded(ResGrid(resultRow), Nothing)
            ResDownloadBt(resultRow).Content = "OK!"
            ResDownloadBt(resultRow).IsEnabled = False
        End If
        If downloadRow <> -1 Then
            ' The file was saved as SaveAs plus the audio extension and now moves to the row's
            ' final path, replacing any file already there.
            My.Computer.FileSystem.MoveFile(MyDownload(slot).SaveAs & MyDownload(slot).audioFormat, DownPath(downloadRow), True)
            changeBGtoDownloaded(DownGrid(downloadRow), Nothing)
            changeBGtoDownloaded(DownFilename(downloadRow), Nothing)
            DownCompleted(downloadRow) = True
            DownPlayBt(downloadRow).IsEnabled = True
            DownTitle(downloadRow).Text = MyDownload(slot).SongTitle
            DownArtist(downloadRow).Text = MyDownload(slot).Artist
            DownAlbum(downloadRow).Text = MyDownload(slot).Album
            DownTitle(downloadRow).IsEnabled = True
            DownArtist(downloadRow).IsEnabled = True
            DownAlbum(downloadRow).IsEnabled = True

            If MyDownload(slot).AlbumCoverURL <> "" Then
                Dim bmi As New BitmapImage
                bmi.BeginInit()
                ' The cover is read from a local file through a stream. OnLoad caching decodes it
                ' fully in EndInit, which lets the stream be disposed and the temporary file
                ' deleted further down while the image stays usable.
                bmi.StreamSource = New System.IO.FileStream(MyDownload(slot).AlbumCoverURL, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                bmi.CacheOption = BitmapCacheOption.OnLoad
                Try
                    bmi.EndInit()
                    ' A frozen bitmap can no longer change and may be shared across threads.
                    bmi.Freeze()
                    DownAlbumCover(downloadRow).Source = bmi
                Catch ex As Exception
                    ' A cover that can't be decoded gives way to the default one.
                    DownAlbumCover(downloadRow).Source = New BitmapImage(defaultCoverUri)
                End Try
                ' Runs whether decoding worked or not, so the cover file is released before it is
                ' deleted.
                bmi.StreamSource.Dispose()
                System.IO.File.Delete(MyDownload(slot).AlbumCoverURL)
            Else
                DownAlbumCover(downloadRow).Source = New BitmapImage(defaultCoverUri)
            End If
            If addToiTunesCB.IsChecked = True Then addToiTunes(DownPath(downloadRow))
        End If
        ' The slot is reset before triggerDownload, so the next queued download can take this
        ' slot.
        MyDownload(slot).init()
        triggerDownload()
    End Sub
    '/////////////////////////////////////////////  PREVIEW AUDIO
    Sub FileDownloadComplete(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        ' Any failure moves on to the next statement. playMp3 is still called if the conversion
        ' fails, but the earlier preview.mp3 is gone by then, so nothing stale is played.
        On Error Resume Next
        ' An empty previewURL means the preview was stopped while it was downloading, so nothing
        ' is converted or played.
        If previewURL = "" Then Exit Sub
        ' A failed download has nothing to convert. The cancel past ~1 MB is no failure.
        If e.Error IsNot Nothing And Not e.Cancelled Then Exit Sub
        My.Computer.FileSystem.DeleteFile("preview.mp3")
        ConvertAudio("preview.flv", "preview.mp3", ".mp3")
        My.Computer.FileSystem.DeleteFile("preview.flv")
        Dim slot As Integer
        ' The preview button changes to a stop icon only if the previewed URL is still in the
        ' current results.
        slot = Array.LastIndexOf(ResURL, previewURL)
        If slot <> -1 Then
            Dim stopImg = New Image
            stopImg.Source = New BitmapImage(stopUri)
            ResPreviewBt(slot).Content = stopImg
        End If
        playMp3("preview.mp3")
    End Sub
    Sub FileDownloadUpdate(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        Dim slot As Integer
        slot = Array.LastIndexOf(ResURL, previewURL)
        If slot <> -1 Then
            Dim loadingImg = New Image
            loadingImg.Source = New BitmapImage(loadingUri)
            loadingImg.Stretch = Stretch.Fill
            ' The loading image is 16 px wide per 1,000,000 bytes received, truncated by Int:
            ' 500,000 bytes gives 8 px, and 1,000,000 bytes gives the full 16 px.
            loadingImg.Width = Int((16 * e.BytesReceived) / 1000000)
            ResPreviewBt(slot).Content = loadingImg
            ResPreviewBt(slot).HorizontalContentAlignment = Windows.HorizontalAlignment.Left
        End If
        ' The preview stops after about 1 MB, or as soon as previewURL is cleared. The completion
        ' handler then runs with Cancelled set and converts what has arrived.
        If e.BytesReceived > 1000000 Or previewURL = "" Then
            sender.CancelAsync()
        End If
    End Sub
    Private Function FindInText(ByVal start, ByVal text, ByVal Pattern1, ByVal Pattern2)
        Dim result
        Dim nextpos As Integer
        Dim stopPos As Integer

        ' Returns the text between Pattern1 and Pattern2, searching from start. With text
        ' "x=ab;y", Pattern1 "x=" and Pattern2 ";", nextpos is 3 and stopPos is 5, so the result
        ' is "ab". If Pattern2 is not found after Pattern1, stopPos is 0 and the whole text is
        ' returned.
        nextpos = InStr(start, text, Pattern1) + Len(Pattern1)
        stopPos = InStr(nextpos, text, Pattern2)
        If stopPos >= nextpos Then
            result = Mid(text, nextpos, stopPos - nextpos)
        Else
            result = text
        End If

        ' Pattern1 is searched again because the first search added Len(Pattern1) and so cannot
        ' show a miss. When Pattern1 is absent, the result is "".
        nextpos = InStr(start, text, Pattern1)
        If nextpos = 0 Then result = ""

        Return result
    End Function
    Private Function URLDecode(ByVal txt As String) As String
        Dim i As Integer
        Dim result As String
        Dim a As String
        Dim Patron As String

        result = ""

        ' "+" becomes a space and "%XX" becomes the character with hex code XX. "a%20b+c" gives "a
        ' b c". A "%" within the last two characters is kept as it is.
        For i = 1 To Len(txt)
            a = Mid(txt, i, 1)

            If (a = "+") Then
                result = result + " "
            Else
                If (a <> "%") Then
                    result = result + a
                Else
                    If i > Len(txt) - 2 Then
                        result = result + a
                    Else
                        Patron = Mid(txt, i + 1, 2)
                        result = result + Chr("&H" & Patron)
                        ' Skips the two hex digits; the loop's Next then moves past them.
                        i = i + 2
                    End If
                End If
            End If
        Next
        Return result
    End Function
    '/////////////////////////////////////////////////////////// PRESS SEARCH BT TO START
    Private Sub SearchBt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles SearchBt.Click
        ' A light-gray foreground or an empty box both count as no query, and the box's tooltip
        ' opens as a prompt.
        If SearchBox.Foreground Is Brushes.LightGray Or SearchBox.Text = "" Then
            SearchBox.ToolTip.IsOpen = True
        Else
            ' A new search always starts at the first page, so there is no earlier page to go back
            ' to.
            startIndex = 0
            BackBt.IsEnabled = False
            searchSongs()
        End If

    End Sub
    '/////////////////////////////////////////////////////////// SEARCH ON NEXT PAGE OR PREV
    Private Sub searchSongs()
        If isSearchYoutube(SearchBox.Text) Then
            searchSongsYoutube()
        Else
            searchSongsElse()
        End If
    End Sub
    Private Function isSearchYoutube(ByVal url As String) As Boolean
        Dim result As Boolean
        ' Text with both "/" and "." after its first character is treated as an address. "artist
        ' song" returns True, and "site.com/v" returns False.
        If url.IndexOf("/") > 0 And url.IndexOf(".") > 0 Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function
    Private Function isUrlYoutube(ByVal url As String) As Boolean
        ' Returns False for any input.
        Return False
    End Function

    '/////////////////////////////////////////////////////////////  VARIOS MOTORES DE BÚSQ
    Private Sub searchSongsElse()
        Try
            ResultsScrollViewer.ScrollToTop()
            ResultsScrollViewer.ScrollToLeftEnd()
            ResultsStackPanel.Children.Clear()

            ' The page number counts 20 results a page: startIndex 0 gives "Page 1".
            PageLb.Content = "Page " & CInt(startIndex / 20) + 1

            Dim xmlRES As New XmlDocument
            Dim url As String
            url = SearchBox.Text
            ' The text in the box goes to runExe with "-title", and the returned string is used as
            ' the title of a single result. An empty string means no result.
            Dim xml As String = runExe(url, "-title")
            Dim i As Integer
            i = startIndex
            ' Every array is resized to upper bound 20 + startIndex without Preserve, so rows from
            ' the previous page are dropped and index startIndex is always free.
            ReDim ResTitle(20 + startIndex)
            ReDim ResID(20 + startIndex)
            ReDim ResDuration(20 + startIndex)
            ReDim ResRating(20 + startIndex)
            ReDim ResRatingImg(20 + startIndex)
            ReDim ResDownloadBt(20 + startIndex)
            ReDim ResPreviewBt(20 + startIndex)
            ReDim ResGrid(20 + startIndex)
            ReDim ResProgress(20 + startIndex)
            ReDim ResLine(20 + startIndex)
            ReDim ResURL(20 + startIndex)

            Dim ratingGhostBi As New BitmapImage(rating_ghostUri)

            If xml = "" Then
                MessageBox.Show("No results found. Try a different search.")

            Else
                ResID(i) = New Label
                ResID(i).Content = i + 1 & "."
                ResID(i).Width = 30
                ResID(i).HorizontalContentAlignment = Windows.HorizontalAlignment.Right

                ResTitle(i) = New Label
                ResTitle(i).Content = dosfilter(xml)
                ResTitle(i).ToolTip = dosfilter(xml)
                ResTitle(i).MinWidth = 200
                ResTitle(i).MaxWidth = ResultsStackPanel.ActualWidth - 300
                ResTitle(i).HorizontalAlignment = Windows.HorizontalAlignment.Stretch

                ResDuration(i) = New Label   '////////////////////////////  DURATION
                ResDuration(i).Content = ""
                ResDuration(i).Width = 50
                ResDuration(i).HorizontalContentAlignment = Windows.HorizontalAlignment.Center

                Dim intRating As Double


                ResRatingImg(i) = New Image '//////////////////////////// RATING
                ResRating(i) = New Border
                ResRatingImg(i).Source = New BitmapImage(ratingUri)
                ResRatingImg(i).Height = 10
                ResRatingImg(i).Stretch = Windows.Media.Stretch.None
                ' The rating is fixed at 5, which makes the image 50 px wide and fills the 50 px
                ' border drawn over the ghost background.
                intRating = 5
                ResRatingImg(i).Width = intRating * 10
                ResRatingImg(i).HorizontalAlignment = Windows.HorizontalAlignment.Left
                ResRating(i).Width = 50
                ResRating(i).Height = 10
                ResRating(i).ToolTip = intRating
                Dim myBrush As New ImageBrush
                myBrush.ImageSource = ratingGhostBi
                ResRating(i).Background = myBrush
                ResRating(i).Child = ResRatingImg(i)
                ResRating(i).Margin = New Thickness(5, 0, 5, 0)

                ResDownloadBt(i) = New Button '/////////////////////////////// DOWNLOAD BT

                ResDownloadBt(i).Content = "Download"
                ResDownloadBt(i).Height = 18
                ResDownloadBt(i).Width = 60
                ResDownloadBt(i).FontSize = 10
                ResDownloadBt(i).Padding = New Thickness(0, 0, 0, 0)
                ResDownloadBt(i).BorderBrush = New SolidColorBrush(Color.FromArgb(50, 120, 120, 120))
                ' Each control and the grid store the row index in Tag, so shared handlers can
                ' find their row. Clicking anywhere on the grid also starts a download.
                ResDownloadBt(i).Tag = i
                AddHandler ResDownloadBt(i).PreviewMouseLeftButtonDown, AddressOf ResDownloadBt_Click

                ResPreviewBt(i) = New Button '/////////////////////////////// PREVIEW BT
                Dim playImg = New Image
                playImg.Source = New BitmapImage(previewUri)
                ResPreviewBt(i).Content = playImg
                ResPreviewBt(i).Height = 22
                ResPreviewBt(i).Width = 22
                ResPreviewBt(i).Background = Brushes.Transparent
                ResPreviewBt(i).BorderBrush = Brushes.Transparent
                ResPreviewBt(i).Tag = i
                AddHandler ResPreviewBt(i).Click, AddressOf ResPreviewBt_Click

                ResGrid(i) = New Grid

                ResGrid(i).ShowGridLines = False

                Dim colDef1 As New ColumnDefinition
                Dim colDef2 As New ColumnDefinition
                Dim colDef3 As New ColumnDefinition
                Dim colDef4 As New ColumnDefinition
                Dim colDef5 As New ColumnDefinition
                Dim colDef6 As New ColumnDefinition
                ' Fixed columns total 250 px: number, preview, download and so on. The title
                ' column takes whatever width is left.
                colDef1.Width = New GridLength(30)
                colDef2.Width = New GridLength(30)
                colDef3.Width = New GridLength(200, GridUnitType.Star)
                colDef4.Width = New GridLength(60)
                colDef5.Width = New GridLength(60)
                colDef6.Width = New GridLength(70)
                ResGrid(i).ColumnDefinitions.Add(colDef1)
                ResGrid(i).ColumnDefinitions.Add(colDef2)
                ResGrid(i).ColumnDefinitions.Add(colDef3)
                ResGrid(i).ColumnDefinitions.Add(colDef4)
                ResGrid(i).ColumnDefinitions.Add(colDef5)
                ResGrid(i).ColumnDefinitions.Add(colDef6)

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
                AddHandler ResGrid(i).MouseLeftButtonDown, AddressOf ResDownloadBt_Click
                AddHandler ResGrid(i).MouseEnter, AddressOf changeBG
                AddHandler ResGrid(i).MouseLeave, AddressOf changeBGtoOriginal
                ResultsStackPanel.Children.Add(ResGrid(i))

                '///////////////////////   LINEAS
                ResLine(i) = New Rectangle
                ResLine(i).Stroke = Brushes.LightGray
                ResLine(i).StrokeThickness = 1
                ResLine(i).Height = 1
                ResLine(i).HorizontalAlignment = Windows.HorizontalAlignment.Stretch
                ResultsStackPanel.Children.Add(ResLine(i))


                ' The row keeps the URL that was searched for, and downloadComplete and the
                ' preview handlers find the row again by this URL.
                ResURL(i) = url

                ' A URL already in the transfer list is shown as downloaded at once.
                If downloadUrlArray.Contains(ResURL(i)) Then changeBGtoDownloaded(ResGrid(i), Nothing) : ResDownloadBt(i).Content = "OK!"

                i = i + 1

            End If


            ' Only one result is ever built, so there is no next page.
            NextBt.IsEnabled = False

        Catch ex As Exception
            ' Any exception while searching or building the row ends up here, including one from
            ' runExe.
            ConnectionErrorMessage()
        End Try

    End Sub


End Class
