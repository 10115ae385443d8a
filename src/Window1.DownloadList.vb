' Keeps the download list as parallel arrays indexed by row position, with one WPF grid row built
' for each queued track. Every row control's Tag holds its row index, and each handler uses it to
' reach the matching entries in downloadUrlArray, DownPath, DownCompleted and the control arrays.
' Removal shifts the contents of later rows up one slot and deletes the last panel row, so the
' controls never need re-tagging. Renames move the file once it is complete, tag edits write ID3
' data only to mp3 paths, and playMp3Id tracks the single previewing row, with -1 meaning none.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.IO
Imports System.Net
Imports System.Windows.Threading
Imports System.Web.Script.Serialization
Imports System.Windows.Interop
Imports System.Security.Cryptography
Imports HundredMilesSoftware.UltraID3Lib

Partial Public Class Window1
    Inherits System.Windows.Window

#Region "Downloads Management"

    ''' <summary>
    ''' The new row's index is the current length of downloadUrlArray, or 0 when it is Nothing. For
    ''' example, with two rows already listed, the new row gets index 2 and every array grows to
    ''' length 3.
    ''' </summary>
    Private Sub addToDownload(ByVal id As Integer)
        'save the url of the track to be downloaded
        Dim currentQueueCount = If(downloadUrlArray Is Nothing, 0, downloadUrlArray.Count)
        ' The queue is kept apart from downloadUrlArray; removeFromDownList checks it to decide
        ' whether the track must also be cleared from the results list.
        downloadUrlQueue.Add(ResURL(id))

        Dim newRowHeight As Integer = 24

        'grid
        Array.Resize(downloadUrlArray, currentQueueCount + 1)
        ' Every per-row array is resized to the same length so that one index reaches all parts of
        ' a row.
        Array.Resize(DownFilename, currentQueueCount + 1)
        Array.Resize(DownTitle, currentQueueCount + 1)
        Array.Resize(DownArtist, currentQueueCount + 1)
        Array.Resize(DownAlbum, currentQueueCount + 1)
        Array.Resize(DownGrid, currentQueueCount + 1)
        Array.Resize(DownRemoveBt, currentQueueCount + 1)
        Array.Resize(DownPlayBt, currentQueueCount + 1)
        Array.Resize(DownPath, currentQueueCount + 1)
        Array.Resize(DownCompleted, currentQueueCount + 1)
        Array.Resize(DownAlbumCover, currentQueueCount + 1)

        'save 
        downloadUrlArray(currentQueueCount) = ResURL(id)
   
        'set texts
        DownFilename(currentQueueCount) = New TextBox
        DownFilename(currentQueueCount).MaxWidth = 200
        ' The filename is the result's ToolTip plus the selected format's name as the extension,
        ' so "Song" with "mp3" gives "Song.mp3", which DownPath then joins to the save folder.
        DownFilename(currentQueueCount).Text = ResTitle(id).ToolTip & "." & audioFormatCB.SelectedItem.name
        DownPath(currentQueueCount) = SaveFolderTB.Text + "\" + DownFilename(currentQueueCount).Text
        ' The row starts as not completed, so editFilename only changes the stored path until a
        ' file exists to move.
        DownCompleted(currentQueueCount) = False
        DownTitle(currentQueueCount) = New TextBox
        DownTitle(currentQueueCount).Text = ""
        DownArtist(currentQueueCount) = New TextBox
        DownArtist(currentQueueCount).Text = ""
        DownAlbum(currentQueueCount) = New TextBox
        DownAlbum(currentQueueCount).Text = ""
        DownFilename(currentQueueCount).Height = newRowHeight
        DownTitle(currentQueueCount).Height = newRowHeight
        DownArtist(currentQueueCount).Height = newRowHeight
        DownAlbum(currentQueueCount).Height = newRowHeight
        ' The Tag carries the row index that the LostFocus, click and remove handlers use to find
        ' this row's data.
        DownFilename(currentQueueCount).Tag = currentQueueCount
        DownTitle(currentQueueCount).Tag = currentQueueCount
        DownArtist(currentQueueCount).Tag = currentQueueCount
        DownAlbum(currentQueueCount).Tag = currentQueueCount

        'when editing filename or id3 tag 
        AddHandler DownFilename(currentQueueCount).LostFocus, AddressOf editFilename
        ' Leaving the filename box triggers a rename; leaving any of the three tag boxes writes
        ' all three tags.
        AddHandler DownAlbum(currentQueueCount).LostFocus, AddressOf editID3Tag
        AddHandler DownTitle(currentQueueCount).LostFocus, AddressOf editID3Tag
        AddHandler DownArtist(currentQueueCount).LostFocus, AddressOf editID3Tag

        'set background brush
        Dim brush As Media.Brush = New SolidColorBrush(Color.FromArgb(128, 255, 255, 255))
        DownFilename(currentQueueCount).Background = brush
        DownTitle(currentQueueCount).Background = brush
        DownArtist(currentQueueCount).Background = brush
        DownAlbum(currentQueueCount).Background = brush

        'disable adding ID3 data
        DownTitle(currentQueueCount).IsEnabled = False
        ' These boxes start disabled; removeFromDownList carries each row's enabled state up along
        ' with its text.
        DownArtist(currentQueueCount).IsEnabled = False
        DownAlbum(currentQueueCount).IsEnabled = False

        'crate controls
        DownRemoveBt(currentQueueCount) = New Button
        DownRemoveBt(currentQueueCount).Content = "x"
        DownRemoveBt(currentQueueCount).Height = 18
        DownRemoveBt(currentQueueCount).Width = 22
        DownRemoveBt(currentQueueCount).FontSize = 10
        DownRemoveBt(currentQueueCount).Padding = New Windows.Thickness(0, 0, 0, 0)
        DownRemoveBt(currentQueueCount).BorderBrush = New SolidColorBrush(Color.FromArgb(50, 120, 120, 120))
        DownRemoveBt(currentQueueCount).Tag = currentQueueCount


        DownAlbumCover(currentQueueCount) = New Image
        ' A placeholder cover from the application folder is shown; removal copies this Source
        ' between rows like the other visuals.
        DownAlbumCover(currentQueueCount).Source = New BitmapImage(New Uri(AppPath & "downloading_song.png"))
        DownAlbumCover(currentQueueCount).Stretch = Media.Stretch.UniformToFill
        DownAlbumCover(currentQueueCount).Width = 45
        DownAlbumCover(currentQueueCount).Height = 45
        DownAlbumCover(currentQueueCount).HorizontalAlignment = Windows.HorizontalAlignment.Center
        DownAlbumCover(currentQueueCount).VerticalAlignment = Windows.VerticalAlignment.Center
        DownAlbumCover(currentQueueCount).Tag = currentQueueCount
        AddHandler DownAlbumCover(currentQueueCount).MouseLeftButtonDown, AddressOf DownAlbumCover_Click

        AddHandler DownRemoveBt(currentQueueCount).Click, AddressOf DownRemoveBt_Click

        DownPlayBt(currentQueueCount) = New Button

        Dim bi As Image = New Image()
        bi.Source = New BitmapImage(previewUri)
        DownPlayBt(currentQueueCount).Content = bi
        DownPlayBt(currentQueueCount).Height = 22
        DownPlayBt(currentQueueCount).Width = 22
        DownPlayBt(currentQueueCount).Background = Media.Brushes.Transparent
        DownPlayBt(currentQueueCount).BorderBrush = Media.Brushes.Transparent
        DownPlayBt(currentQueueCount).Tag = currentQueueCount
        ' The play button starts disabled. Its image source also serves as the playing marker that
        ' removeFromDownList reads.
        DownPlayBt(currentQueueCount).IsEnabled = False
        AddHandler DownPlayBt(currentQueueCount).Click, AddressOf DownPlayBt_Click

        'layout
        DownGrid(currentQueueCount) = New Windows.Controls.Grid
        DownGrid(currentQueueCount).ShowGridLines = False
        DownGrid(currentQueueCount).Height = 50
        Dim gradientBrush As New Media.LinearGradientBrush
        gradientBrush.StartPoint = New Point(0.5, 0)
        gradientBrush.EndPoint = New Point(0.5, 1)
        gradientBrush.GradientStops.Add(
            New GradientStop(System.Windows.Media.Colors.White, 0.0))
        gradientBrush.GradientStops.Add(
            New GradientStop(System.Windows.Media.Colors.WhiteSmoke, 1.0))

        DownGrid(currentQueueCount).Background = gradientBrush

        Dim col0 As New Controls.ColumnDefinition
        Dim col1 As New Controls.ColumnDefinition
        Dim col2 As New Controls.ColumnDefinition
        Dim col3 As New Controls.ColumnDefinition
        Dim col4 As New Controls.ColumnDefinition
        Dim col5 As New Controls.ColumnDefinition
        Dim col6 As New Controls.ColumnDefinition

        col0.Width = New GridLength(22)
        col1.Width = New GridLength(30)
        col2.Width = New GridLength(50)
        ' The star column takes whatever width the fixed columns leave, and those sum to 282
        ' pixels (22+30+50+60+60+60).
        col3.Width = New GridLength(200, GridUnitType.Star)
        col4.Width = New GridLength(60)
        col5.Width = New GridLength(60)
        col6.Width = New GridLength(60)

        DownGrid(currentQueueCount).ColumnDefinitions.Add(col0)
        DownGrid(currentQueueCount).ColumnDefinitions.Add(col1)
        DownGrid(currentQueueCount).ColumnDefinitions.Add(col2)
        DownGrid(currentQueueCount).ColumnDefinitions.Add(col3)
        DownGrid(currentQueueCount).ColumnDefinitions.Add(col4)
        DownGrid(currentQueueCount).ColumnDefinitions.Add(col5)
        DownGrid(currentQueueCount).ColumnDefinitions.Add(col6)

        ' Columns run remove, play, cover, filename, artist, title, album, which differs from the
        ' order the tag boxes were created in.
        Grid.SetColumn(DownRemoveBt(currentQueueCount), 0)
        Grid.SetColumn(DownPlayBt(currentQueueCount), 1)
        Grid.SetColumn(DownAlbumCover(currentQueueCount), 2)
        Grid.SetColumn(DownFilename(currentQueueCount), 3)
        Grid.SetColumn(DownArtist(currentQueueCount), 4)
        Grid.SetColumn(DownTitle(currentQueueCount), 5)
        Grid.SetColumn(DownAlbum(currentQueueCount), 6)
        DownGrid(currentQueueCount).Children.Add(DownRemoveBt(currentQueueCount))
        DownGrid(currentQueueCount).Children.Add(DownPlayBt(currentQueueCount))
        DownGrid(currentQueueCount).Children.Add(DownAlbumCover(currentQueueCount))
        DownGrid(currentQueueCount).Children.Add(DownFilename(currentQueueCount))
        DownGrid(currentQueueCount).Children.Add(DownArtist(currentQueueCount))
        DownGrid(currentQueueCount).Children.Add(DownTitle(currentQueueCount))
        DownGrid(currentQueueCount).Children.Add(DownAlbum(currentQueueCount))

        ' Rows are appended in index order, so panel child n is row n; removal relies on this when
        ' it drops the last child.
        DownloadsStackPanel.Children.Add(DownGrid(currentQueueCount))
    End Sub

    Private Sub editFilename(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Tag is the row index set in addToDownload.
        Dim id = sender.Tag
        ' A failed move puts the file's name back in the box, so the stored path stays on the file.
        On Error Resume Next 'it will have an error when people are renaming the file without finishing the download
        ' Only a completed download has a file on disk. MoveFile is told to overwrite, so an
        ' existing file with the new name is replaced.
        If DownCompleted(id) = True Then
            My.Computer.FileSystem.MoveFile(DownPath(id), Path.GetDirectoryName(DownPath(id)) & "\" & sender.Text, True)
            If Err.Number <> 0 Then sender.Text = Path.GetFileName(DownPath(id)) : Exit Sub
        End If
        ' The path follows the text box: the file was moved, or it is not downloaded yet.
        DownPath(id) = Path.GetDirectoryName(DownPath(id)) & "\" & sender.Text
    End Sub

    ''' <summary>
    ''' Runs for any of the three tag boxes and rewrites all three fields from the row's current box
    ''' text.
    ''' </summary>
    Private Sub editID3Tag(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim id = sender.Tag
        ' The comparison ignores case, so ".MP3" is an mp3 too. Any other format's box is just
        ' cleared.
        If System.IO.Path.GetExtension(DownPath(id)).ToLower() <> ".mp3" Then
            sender.Text = ""
        Else
            m_UltraID3.Read(DownPath(id))
            m_UltraID3.ID3v23Tag.Frames.SetTextEncoding(TextEncodingTypes.UTF16)
            ' WriteFlag is set before the fields are assigned, and all three values are taken from
            ' the boxes even if only one was edited.
            With m_UltraID3.ID3v23Tag
                .WriteFlag = True
                .Artist = DownArtist(id).Text
                .Album = DownAlbum(id).Text
                .Title = DownTitle(id).Text
            End With

            'modify id3
            Try
                ' If the write fails, the tag stays unwritten and the user is told to close the
                ' player; the boxes keep their new text.
                m_UltraID3.Write()

            Catch ex As Exception
                MsgBox("MelraRo cannot edit song information during playback. Please close media player and try again.", MsgBoxStyle.Information)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Covers three cases: nothing playing starts this row; clicking the playing row stops it;
    ''' another row playing is reset, stopped and replaced by this one. For example, with row 1
    ''' playing, clicking row 3 restores row 1's preview image, stops playback, sets playMp3Id to 3
    ''' and plays row 3's path.
    ''' </summary>
    Private Sub DownPlayBt_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim bi As Image = New Image()
        If (playMp3Id = -1) Then
            playMp3Id = sender.Tag
            bi.Source = New BitmapImage(stopUri)
            playMp3(DownPath(sender.Tag))
        ElseIf sender.Tag = playMp3Id Then
            bi.Source = New BitmapImage(previewUri)
            stopMp3()
            playMp3Id = -1
        Else
            Dim bi1 As Image = New Image()
            bi1.Source = New BitmapImage(previewUri)
            DownPlayBt(playMp3Id).Content = bi1
            stopMp3()
            playMp3Id = sender.Tag
            bi.Source = New BitmapImage(stopUri)
            playMp3(DownPath(sender.Tag))
        End If
        ' A fresh image is set on every click; its source is what removeFromDownList tests to spot
        ' the playing row.
        sender.Content = bi
    End Sub

    Private Sub DownAlbumCover_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The file may not exist yet while downloading, so the click opens it only once it is on
        ' disk.
        If File.Exists(DownPath(sender.Tag)) Then
            Process.Start(DownPath(sender.Tag))
        End If
    End Sub

    Private Sub DownRemoveBt_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        removeFromDownList(sender.Tag)
    End Sub

    ''' <summary>
    ''' The id is a row index, and the row's URL is looked up before downloadUrlArray shrinks.
    ''' </summary>
    Private Sub removeFromDownList(id As Integer)
        'stop music if needed
        Dim i = id
        ' A row counts as playing when its button image source contains "stop.png"; removing that
        ' row stops playback and clears playMp3Id.
        If (DirectCast(DownPlayBt(id).Content, Image).Source.ToString().IndexOf("stop.png") <> -1) Then
            stopMp3()
            playMp3Id = -1
        End If
        ' The playing row moves up with the rows below the removed one.
        If playMp3Id > id Then playMp3Id -= 1


        ' Each later row's text, path, completion state, visuals and enabled states are copied one
        ' slot up. For example, with four rows and id 1, rows 2 and 3 move into 1 and 2; removing
        ' the last row skips the loop.
        For i = id To downloadUrlArray.Count - 2
            DownFilename(i).Text = DownFilename(i + 1).Text
            DownTitle(i).Text = DownTitle(i + 1).Text
            DownArtist(i).Text = DownArtist(i + 1).Text
            DownAlbum(i).Text = DownAlbum(i + 1).Text
            DownPath(i) = DownPath(i + 1)
            DownCompleted(i) = DownCompleted(i + 1)
            DownGrid(i).Background = DownGrid(i + 1).Background
            DownFilename(i).Background = DownFilename(i + 1).Background
            DownAlbumCover(i).Source = DownAlbumCover(i + 1).Source
            DirectCast(DownPlayBt(i).Content, Image).Source = DirectCast(DownPlayBt(i + 1).Content, Image).Source
            DownPlayBt(i).IsEnabled = DownPlayBt(i + 1).IsEnabled
            DownTitle(i).IsEnabled = DownTitle(i + 1).IsEnabled
            DownArtist(i).IsEnabled = DownArtist(i + 1).IsEnabled
            DownAlbum(i).IsEnabled = DownAlbum(i + 1).IsEnabled

        Next

        ' After the shift the last grid holds a duplicate of the row above, so that panel child is
        ' the one removed.
        DownloadsStackPanel.Children.RemoveAt(DownloadsStackPanel.Children.Count - 1)
        ' The URL is kept before RemoveItemfromArray drops it, for the results-list check below.
        Dim removedUrl = downloadUrlArray(id)

        downloadUrlArray = RemoveItemfromArray(downloadUrlArray, id)

        'clear track from res list
        Dim isDownloading As Boolean = False
        i = 0
        ' Scans the first numdownloads entries of MyDownload for one whose pageURL matches the
        ' removed track.
        Do While (i < numdownloads)
            If (MyDownload(i).pageURL = removedUrl) Then
                isDownloading = True
            End If
            i = i + 1
        Loop
        ' The track is cleared from the results list only while it is still queued or downloading.
        If (downloadUrlQueue.Contains(removedUrl) Or isDownloading) Then
            removeFromResList(removedUrl)
        End If
    End Sub

    'when item is hovered, change the background 
    Private Sub changeBG(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The hover tint applies only to results not already in the download list; "#10000000" is
        ' black at alpha 16.
        If Not downloadUrlArray.Contains(ResURL(sender.Tag)) Then
            Dim bc As New BrushConverter
            sender.Background = bc.ConvertFrom("#10000000")
        End If
    End Sub

#End Region

End Class
