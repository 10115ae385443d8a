Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Animation
Imports System.Collections.Generic
Imports Un4seen.Bass
Imports HundredMilesSoftware.UltraID3Lib
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Net
Imports System.Threading
Imports Microsoft.Win32
Imports System.IO

Partial Public Class Window1
    Inherits System.Windows.Window

    'variables

    'UI elements in XAML corresponding to search results
    'UI elements in XAML corresponding to download results
    'Global variable for currently playing mp3

    Private Sub changeBGConverting(ByVal sender As Object, ByVal i As Integer, ByVal myURI As Uri)
        ' Draws the 8 by 8 tile from myURI repeated across sender, with the tiles shifted right by
        ' i pixels. onTimer passes frame, which cycles 0 to 7, so the pattern appears to scroll
        ' one pixel per tick and wraps cleanly at the tile width. For example, frame 3 starts the
        ' viewport at x = 3. sender is late-bound and must have a Background property.
        Dim b As New ImageBrush()
        b.ImageSource = New BitmapImage(myURI)
        b.TileMode = TileMode.Tile
        b.Stretch = Stretch.None
        b.ViewportUnits = BrushMappingMode.Absolute
        b.Viewport = New Rect(i, 0, 8, 8)
        sender.Background = b
    End Sub

    Private Sub changeBGtoOriginal(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A row keeps its highlight while its URL is still in downloadUrlArray. sender.Tag must be
        ' the row's integer index into ResURL, ResTitle and ResDuration.
        If Not downloadUrlArray.Contains(ResURL(sender.Tag)) Then
            sender.Background = Brushes.Transparent
            ResTitle(sender.Tag).FontWeight = FontWeights.Normal
            ResDuration(sender.Tag).FontWeight = FontWeights.Normal
        End If
    End Sub
    Private Sub changeBGtoDownloaded(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Alpha 20 out of 255 gives only a faint green tint over the row.
        Dim mybrush As New SolidColorBrush(Color.FromArgb(20, 0, 255, 55))
        sender.Background = mybrush
    End Sub

    'String function - returns time M:SS
    Function secsToTime(ByVal Seconds As Double) As String
        Dim ts As TimeSpan = TimeSpan.FromSeconds(Seconds)

        ' Int truncates TotalMinutes instead of rounding it, and minutes are not capped at 59. For
        ' example, 125.7 seconds gives "2:05", and 3700 seconds gives "61:40"; fractional seconds
        ' are dropped.
        secsToTime = String.Format("{0:D}:{1:D2}", CInt(Int(ts.TotalMinutes)), ts.Seconds)
    End Function

    'Sets progress percent in paint buttons and labels
    Private Sub setProgress(ByVal sPanel As Object, ByVal value As Integer)
        If sPanel IsNot Nothing Then
            Dim b As New LinearGradientBrush()
            b.StartPoint = New Point(0, 0.5)
            ' The gradient ends at value percent of the width. Past the end point the last stop
            ' pads out, and stops at 0.999 and 1.0 make a hard edge. With 40, the left 40% is
            ' green and the rest is Azure.
            b.EndPoint = New Point(value / 100, 0.5)
            b.GradientStops.Add(New GradientStop(Colors.LightGreen, 0.0))
            b.GradientStops.Add(New GradientStop(Colors.LimeGreen, 0.999))
            b.GradientStops.Add(New GradientStop(Colors.Azure, 1.0))
            sPanel.Background = b
        End If
    End Sub

    Private Sub playMp3(ByVal filename As String)
        'Bass.net play mp3
        Bass.BASS_Init(-1, 44100, BASSInit.BASS_DEVICE_DEFAULT, IntPtr.Zero)
        ' The handle is kept in the shared field chan, which is the only way stopMp3 can reach the
        ' stream. This line overwrites chan, so stopMp3 has to run before a new play for the old
        ' stream to stay reachable.
        chan = Bass.BASS_StreamCreateFile(filename, 0, 0, BASSFlag.BASS_DEFAULT)
        Bass.BASS_ChannelPlay(chan, False)
    End Sub
    Private Sub stopMp3()
        Bass.BASS_ChannelStop(chan)
        ' Frees the stream after stopping it, so a stopped preview cannot be resumed, only
        ' recreated by playMp3.
        Bass.BASS_StreamFree(chan)
    End Sub


    Private Sub triggerDownload()
        Dim freeSlot As Integer = -1, i
        ' Every slot is scanned, and a later idle slot overwrites an earlier one, so the highest
        ' free index wins.
        For i = 0 To numdownloads - 1
            'find a free slot
            If MyDownload(i).isDownloading = False Then
                freeSlot = i
            End If
        Next
        'If there is a free slot to download 
        If freeSlot <> -1 And downloadUrlQueue.Count > 0 Then
            MyDownload(freeSlot).isDownloading = True
            ' Success is set before the download starts because onTimer only paints progress and
            ' completes slots while it is True.
            MyDownload(freeSlot).Success = True
            ' Turns the combo item's name into an extension, so "mp3" becomes ".mp3".
            MyDownload(freeSlot).audioFormat = "." & audioFormatCB.SelectedItem.name
            downloadVideo(downloadUrlQueue.Item(0), freeSlot, False)
            'change download button state to starting
            Dim m As Integer = Array.LastIndexOf(ResURL, downloadUrlQueue.Item(0))
            If m <> -1 Then
                ResDownloadBt(m).Content = "Starting..."
            End If
            ' Removed last so that Item(0) still refers to this URL in the two calls above.
            downloadUrlQueue.RemoveAt(0)
        End If
    End Sub
    Private Sub Window1_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Settings are written before the process is ended below.
        WriteSettings()
        Dim i
        For i = 0 To numdownloads - 1
            ' Marks every slot as failed before Environment.Exit ends the process along with the
            ' download threads started by DownloadThread.
            MyDownload(i).Success = False
        Next
        Environment.Exit(0)
    End Sub


    Private Function ReadSerial()
        Dim strSerial As String = ""
        ' If serial.txt is missing or unreadable, the errors are skipped and the function returns
        ' an empty string.
        On Error Resume Next
        ' This relative path resolves against the current directory, which Window1_Initialized
        ' sets before calling ReadSerial.
        Dim path As String = "serial.txt"
        Dim sr As StreamReader = New StreamReader(path)
        ' Read the stream to a string
        strSerial = sr.ReadToEnd()
        sr.Close()
        Return (strSerial)
    End Function

    Private Sub Window1_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized

        Dim dataPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MelraRo"
        If My.Computer.FileSystem.DirectoryExists(dataPath) = False Then
            My.Computer.FileSystem.CreateDirectory(dataPath)
        End If
        ' Making the app data folder current puts serial.txt and settings.txt there, because both
        ' are opened by relative path.
        System.IO.Directory.SetCurrentDirectory(dataPath)

        'Instantiate var
        Serial = ReadSerial()
        einaiEnergo = GetURL("http://www.licensing.example/cs.asp?s=" & HttpUtility.UrlEncode(Encrypt(Serial, 22)))
        ' An empty reply is replaced with False.
        If einaiEnergo = "" Then einaiEnergo = False
        ' Only the reply "True" or a positive number calls unDemonize.
        If einaiEnergo = "True" Or Val(einaiEnergo) > 0 Then unDemonize()

        ' Pages step by 50 from here, so startIndex takes the values 1, 51, 101 and so on.
        startIndex = 1
        NextBt.IsEnabled = False
        BackBt.IsEnabled = False
        previewURL = ""
        ' Creates a one-element array. Index 0 is a placeholder, and download rows begin at 1,
        ' which is why the remove loops start at 1.
        ReDim downloadUrlArray(0)
        playMp3Id = -1

        SaveFolderTB.Text = System.Environment.GetFolderPath(Environment.SpecialFolder.MyMusic)
        If Not My.Computer.FileSystem.DirectoryExists(SaveFolderTB.Text) Then
            ' Falls back to the Documents folder when the Music folder does not exist.
            SaveFolderTB.Text = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End If

        ' Raises the per-host connection limit so several segmented downloads can keep many
        ' connections open at once.
        ServicePointManager.DefaultConnectionLimit = 30
        For i As Integer = 0 To numdownloads - 1
            ' The slots must exist before the timer started in Window1_Loaded begins reading them.
            MyDownload(i) = New DownloadSegmentedClass
        Next i


    End Sub

    'Previous-Next Search Results buttons, a page of 50 keyword results each
    Private Sub NextBt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles NextBt.Click
        startIndex += 50
        BackBt.IsEnabled = True
        searchSongs()
    End Sub
    Private Sub BackBt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BackBt.Click
        startIndex -= 50
        searchSongs()
        ' Checked after the search, so returning to startIndex 1 disables Back, while 51 keeps it
        ' enabled.
        If startIndex < 20 Then BackBt.IsEnabled = False
    End Sub

    'Removes item from array
    Private Function RemoveItemfromArray(ByVal MyArray() As String, ByVal item As Integer) As String()
        ' Builds an array one element shorter in which elements after item shift left. For
        ' example, {a, b, c, d} with item 1 gives {a, c, d}. A one-element array gives an empty
        ' array.
        Dim result(UBound(MyArray) - 1) As String
        Dim x As Integer = 0
        For x = 0 To UBound(MyArray) - 1
            If x < item Then
                result(x) = MyArray(x)
            Else
                result(x) = MyArray(x + 1)
            End If
        Next
        RemoveItemfromArray = result
    End Function

    'Clear search box on focus
    Private Sub SearchBox_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles SearchBox.GotFocus
        ' A LightGray foreground marks placeholder text. The comparison is by reference against
        ' the shared Brushes.LightGray, so only that exact brush counts.
        If SearchBox.Foreground Is Brushes.LightGray Then
            SearchBox.Foreground = Brushes.Black
            SearchBox.Text = ""
        End If
    End Sub

    'Search on Key Up = Enter
    Private Sub SearchBox_PreviewKeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles SearchBox.PreviewKeyUp
        If (e.Key = Windows.Input.Key.Enter) Then
            SearchBt_Click(Nothing, Nothing)
        End If
    End Sub

    'Open folder dialog to change save folder
    Private Sub changeSaveFolderBt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles changeSaveFolderBt.Click

        ' The dialog opens at the current folder. Cancel leaves the text unchanged.
        Dim dlg As New Forms.FolderBrowserDialog
        dlg.SelectedPath = SaveFolderTB.Text
        If dlg.ShowDialog = Forms.DialogResult.OK Then
            SaveFolderTB.Text = dlg.SelectedPath
        End If

    End Sub

    'Save folder button
    Private Sub setSaveFolder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles setSaveFolder.Click
        changeSaveFolderBt_Click(Nothing, Nothing)
    End Sub

    'Open folder button
    Private Sub openSaveFolder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles openSaveFolder.Click
        openFolder_Click(Nothing, Nothing)
    End Sub

    'In case the download folder changes the datagrid needs to change links
    Private Sub SaveFolderTB_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles SaveFolderTB.TextChanged

        ' DownPath is Nothing until the download list has been built, so there is nothing to
        ' re-point before then.
        If DownPath IsNot Nothing Then
            Dim folder As String = SaveFolderTB.Text
            If Not folder.EndsWith("\") Then folder &= "\"
            Dim i As Integer
            For i = 0 To DownPath.Count - 1
                ' Completed files already exist on disk, so only unfinished rows are moved. The
                ' file name is kept: "C:\Old\song.mp3" with the folder "D:\New" becomes
                ' "D:\New\song.mp3".
                If Not DownCompleted(i) Then
                    DownPath(i) = folder & System.IO.Path.GetFileName(DownPath(i))
                End If
            Next
        End If
    End Sub

    Private Sub audioFormatMenu(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The six menu items act as a radio group: every item except the sender is unchecked.
        If sender.Name <> "mp3Menu" Then mp3Menu.IsChecked = False
        If sender.Name <> "m4aMenu" Then m4aMenu.IsChecked = False
        If sender.Name <> "wmaMenu" Then wmaMenu.IsChecked = False
        If sender.Name <> "mp4Menu" Then mp4Menu.IsChecked = False
        If sender.Name <> "aacMenu" Then aacMenu.IsChecked = False
        If sender.Name <> "wavMenu" Then wavMenu.IsChecked = False

        ' The indexes 0 to 5 assume audioFormatCB lists its formats in this same order.
        If sender.Name = "mp3Menu" Then audioFormatCB.SelectedIndex = 0
        If sender.Name = "m4aMenu" Then audioFormatCB.SelectedIndex = 1
        If sender.Name = "wmaMenu" Then audioFormatCB.SelectedIndex = 2
        If sender.Name = "mp4Menu" Then audioFormatCB.SelectedIndex = 3
        If sender.Name = "aacMenu" Then audioFormatCB.SelectedIndex = 4
        If sender.Name = "wavMenu" Then audioFormatCB.SelectedIndex = 5
    End Sub

    'AudioFormat ComboBox
    Private Sub audioFormatCB_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles audioFormatCB.SelectionChanged

        ' SelectionChanged can fire while the XAML loads, before the menu fields are set. Only
        ' mp3Menu is tested, on the assumption that all six are set together.
        If mp3Menu IsNot Nothing Then
            If audioFormatCB.SelectedItem.Name = "mp3" Then mp3Menu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "m4a" Then m4aMenu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "wma" Then wmaMenu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "mp4" Then mp4Menu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "aac" Then aacMenu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "wav" Then wavMenu.IsChecked = True
        End If

    End Sub

    Public Sub DownloadThread(ByVal freeSlot As Integer, ByVal VideoCode As String, ByVal pageURL As String, ByVal SaveAs As String, ByVal Artist As String, ByVal SongTitle As String, ByVal VideoTitle As String)

        ' The thread runs this slot object's DownloadSegmented. Every field below is set before
        ' Start so the new thread sees them.
        Dim t As New Thread(AddressOf MyDownload(freeSlot).DownloadSegmented)
        MyDownload(freeSlot).Serial = Serial
        MyDownload(freeSlot).VideoCode = VideoCode
        MyDownload(freeSlot).pageURL = pageURL
        MyDownload(freeSlot).SaveAs = SaveAs
        MyDownload(freeSlot).Artist = Artist
        MyDownload(freeSlot).SongTitle = SongTitle
        MyDownload(freeSlot).VideoTitle = VideoTitle
        ' Album and cover are cleared so values left from the slot's previous download do not
        ' carry over.
        MyDownload(freeSlot).Album = ""
        MyDownload(freeSlot).AlbumCoverURL = ""

        t.Start()

    End Sub


    'On Timer function is repeated. Current timer is ~120ms 
    Private Sub onTimer()
        frame += 1
        ' frame cycles 0 to 7 to match the 8-pixel tile used by changeBGConverting.
        frame = frame Mod 8
        Dim i
        For i = 0 To numdownloads - 1
            ' Only active, non-failed slots that have reported some progress are painted.
            If MyDownload(i).Percent > 0 And MyDownload(i).isDownloading And MyDownload(i).Success = True Then

                ' Finds the slot's row in the download list. The results lookup below is separate
                ' because the same URL can also be shown on the current results page.
                Dim m As Integer = Array.LastIndexOf(downloadUrlArray, MyDownload(i).pageURL)
                If m <> -1 And MyDownload(i).State <> "Converting" Then
                    setProgress(DownFilename(m), MyDownload(i).Percent)
                End If
                If m <> -1 And MyDownload(i).State = "Converting" Then
                    changeBGConverting(DownFilename(m), frame, convertingUri)
                End If
                If m <> -1 And MyDownload(i).State = "Add ID3 Tags" Then
                    changeBGConverting(DownFilename(m), frame, ID3Uri)
                End If

                m = Array.LastIndexOf(ResURL, MyDownload(i).pageURL)
                If m <> -1 Then
                    If MyDownload(i).State = "Converting" Then
                        changeBGConverting(ResGrid(m), frame, convertingUri)
                    ElseIf MyDownload(i).State = "Add ID3 Tags" Then
                        changeBGConverting(ResGrid(m), frame, ID3Uri)
                    Else
                        setProgress(ResGrid(m), MyDownload(i).Percent)
                    End If
                    ' The percent is shown first and then replaced by any non-empty State text.
                    ResDownloadBt(m).Content = MyDownload(i).Percent & "%"
                    If MyDownload(i).State <> "" Then
                        ResDownloadBt(m).Content = MyDownload(i).State
                    End If
                End If
            End If

            If MyDownload(i).isComplete And MyDownload(i).Success Then
                ' The flag is cleared before downloadComplete, so each finished download is
                ' handled once even though the timer keeps ticking.
                MyDownload(i).isComplete = False
                downloadComplete(i)
            End If


        Next i


    End Sub

    Private Sub Window1_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Title = "MelraRo v" & version
        ' A DispatcherTimer ticks on the UI thread, so onTimer can update controls directly.
        Dim oTmr As New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.Send)
        AddHandler oTmr.Tick, AddressOf onTimer
        oTmr.Interval = New TimeSpan(0, 0, 0, 0, 120)
        oTmr.Start()
        mp3Menu.IsChecked = True
        ReadSettings()
        ' Closes the splash window stored in the application properties under this key.
        System.Windows.Application.Current.Properties("mySplashName").Close()

        'If more than a week has passed since last check
        If DateDiff(DateInterval.Day, DateSerial(2000, 1, 1), Now(), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) - lastUpdateCheck > 7 Then
            checkVersion(False)
        End If

    End Sub


    Private Sub openFolder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles openFolder.Click
        System.Diagnostics.Process.Start("explorer.exe", SaveFolderTB.Text)
    End Sub


    Public Function dosfilter(ByVal inputDOS As String) As String
        ' HTML entities are decoded first so that escaped characters are filtered too. Characters
        ' that Windows forbids in file names become spaces, the double quote becomes an
        ' apostrophe, and line breaks are removed. For example, "AC/DC: Live" becomes "AC DC
        ' Live".
        dosfilter = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(HttpUtility.HtmlDecode(inputDOS), ">", " "), "<", " "), ":", " "), """", "'"), "/", " "), "\", " "), "?", " "), "*", " "), "|", " "), vbLf, ""), vbCr, "")

    End Function


    Private Sub removeAllBt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles removeAllBt.Click
        ' The preview is stopped first.
        stopMp3()
        Dim i
        ' The count is taken once at the start. Index 1 is removed each time because the next row
        ' shifts into it, so Length - 1 removals empty the list down to the placeholder.
        For i = 1 To downloadUrlArray.Length - 1
            removeFromDownList(1)
        Next

    End Sub

    Private Sub removeFinishedBt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles removeFinishedBt.Click
        stopMp3()
        Dim i
        For i = 1 To downloadUrlArray.Length - 1
            'each removal leaves one row fewer than the loop counted
            If i >= downloadUrlArray.Length Then Exit For
            If DownCompleted(i) Then
                removeFromDownList(i)
                If downloadUrlArray.Length = 1 Then
                    Exit For
                Else
                    ' Steps back so that the row which shifted into index i is checked on the next
                    ' pass.
                    i -= 1
                End If
            End If
        Next
    End Sub

End Class
