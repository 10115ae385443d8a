Imports System.Net
Imports System.Web.HttpUtility
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.IO
Imports System.Web
Imports Un4seen.Bass
Imports HundredMilesSoftware.UltraID3Lib
Imports System.Diagnostics
Imports System.Xml.Serialization

Partial Public Class Window1
    Inherits System.Windows.Window

    Private Sub addToiTunesCB_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles addToiTunesCB.Checked
        ' Checked also fires when code sets IsChecked. The check is skipped when both the box and
        ' the menu are already checked, so syncing them does not repeat the probe.
        If Not (addToiTunesCB.IsChecked And addToiTunesMenu.IsChecked).GetValueOrDefault() Then
            Dim loading As New iTunesLoading
            Try
                loading.Show()
                ' Creating the COM application object is the availability test. If it fails, the
                ' Catch unchecks both controls.
                Dim myITunesApp As New iTunesLib.iTunesApp

                addToiTunesCB.IsChecked = True
                addToiTunesMenu.IsChecked = True
                loading.Close()
            Catch ex As Exception
                loading.Close()
                MsgBox("Cannot find iTunes on your computer. Make sure you have the latest version of iTunes installed.")
                addToiTunesCB.IsChecked = False
                addToiTunesMenu.IsChecked = False
            End Try
        End If
    End Sub

    Private Sub addToiTunesCB_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles addToiTunesCB.Unchecked
        ' Keeps the menu item and the checkbox in step.
        addToiTunesCB.IsChecked = False
        addToiTunesMenu.IsChecked = False
    End Sub

    Private Sub addToiTunes(ByVal filename As String)
        Try
            ' A new application object is created for each file. A failure only shows a message
            ' and leaves the downloaded file as it is.
            Dim myITunesApp As New iTunesLib.iTunesApp
            myITunesApp.LibraryPlaylist.AddFile(filename)
        Catch ex As Exception
            MsgBox("Cannot find iTunes on your computer. Make sure you have the latest version of iTunes installed.")
        End Try
    End Sub

    Private Sub MenuBuy_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuBuy.Click
        System.Diagnostics.Process.Start("http://www.songseeker.example/buy.asp?refID=program")
    End Sub

    Private Sub MenuHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuHelp.Click
        System.Diagnostics.Process.Start("http://www.songseeker.example/help.asp?refID=program")
    End Sub

    Private Sub MenuAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuAbout.Click
        Dim splash As New MySplash
        splash.versionLb.Content = "v" & version
        splash.ShowDialog()
        ' Stored under the same key that Window1_Loaded closes.
        Application.Current.Properties("mySplashName") = splash 'so that we can close it later
    End Sub

    Private Sub MenuUpdate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuUpdate.Click
        checkVersion(True)
    End Sub

    Private Sub exitMenu_Clicked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles exitMenu.Click
        Me.Close()
    End Sub

    Private Sub unDemonize()
        ' Hides the demo label and the buy menu, and relabels the activation menu for changing the
        ' serial.
        DemoLb.Visibility = Windows.Visibility.Hidden
        MenuBuy.Visibility = Windows.Visibility.Hidden
        activateMenu.Header = "Change serial"
    End Sub

    Private Sub activateMenu_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles activateMenu.Click
        ' This result is replaced by the query below for the serial typed in the dialog.
        einaiEnergo = GetURL("http://www.songseeker.example/cs.asp?s=" & HttpUtility.UrlEncode(Encrypt(Serial, 22)))
        Dim myActivate As New Activate
        myActivate.SerialTB.Text = Serial
        myActivate.ShowDialog()
        einaiEnergo = GetURL("http://www.songseeker.example/cs.asp?s=" & HttpUtility.UrlEncode(Encrypt(myActivate.Serial, 22)))
        ' For example, the reply "12" or "True" activates, "0" reports expired, and "False"
        ' reports a wrong serial. Any other text that Val reads as 0 also reports expired.
        If einaiEnergo = "True" Or Val(einaiEnergo) > 0 Then
            Dim FileName As String = "serial.txt"
            ' The serial is written to the current directory, where ReadSerial reads it at the
            ' next start.
            Dim sw As New StreamWriter(FileName)
            sw.Write(myActivate.Serial)
            sw.Close()
            unDemonize()
            Serial = myActivate.Serial
            MsgBox("Congatulations! Your copy is now activated!")
        ElseIf Val(einaiEnergo) <= 0 And einaiEnergo <> "False" Then
            MsgBox("This serial number has expired.")
        Else
            MsgBox("Wrong serial number.")
        End If
    End Sub

    Private Function GetURL(ByVal URL) As String
        Dim objWebRequest As HttpWebRequest = HttpWebRequest.Create(URL)

        objWebRequest.Method = "GET"

        ' A synchronous request that blocks the calling thread. Failures are thrown to the caller.
        Dim objWebResponse As HttpWebResponse = objWebRequest.GetResponse()

        Dim objStreamReader As New StreamReader(objWebResponse.GetResponseStream())

        GetURL = objStreamReader.ReadToEnd()

        objWebResponse.Close()
    End Function

    Private Sub LogoImg_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles LogoImg.MouseLeftButtonDown
        System.Diagnostics.Process.Start("http://www.songseeker.example/index.asp?refID=program")
    End Sub

    Private Sub checkVersion(ByVal showMessage As Boolean)
        Dim myWebClient As New WebClient
        ' Runs asynchronously. showMessage travels as the user state, so the callback knows
        ' whether an up-to-date result should be announced.
        AddHandler myWebClient.DownloadStringCompleted, AddressOf AlertCheckUpdateDownloaded

        Dim URI As New Uri("http://www.songseeker.example/checkversion.asp?version=" & version)
        myWebClient.DownloadStringAsync(URI, showMessage)
        ' Stored when the request is sent, not when it succeeds, so even a failed check postpones
        ' the next automatic check for another week.
        lastUpdateCheck = DateDiff(DateInterval.Day, DateSerial(2000, 1, 1), Now)
    End Sub

    Public Sub AlertCheckUpdateDownloaded(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs)
        ' Cancelled or failed checks are ignored without a message.
        If e.Cancelled = False And e.Error Is Nothing Then
            If e.Result = "Update" Then
                If MsgBox("An updated version of MelraRo is available. Would you like to download it now for free?", MsgBoxStyle.YesNo, "Update MelraRo") = MsgBoxResult.Yes Then
                    System.Diagnostics.Process.Start("http://www.songseeker.example/update.asp?version=" & version)
                    ' Closing runs Window1_Closing, which saves settings and ends the process.
                    Me.Close()
                    Exit Sub
                End If
            ElseIf e.UserState = True Then
                MsgBox("You have the latest version of MelraRo (v " & version & ")", , "MelraRo")
            End If
        End If
    End Sub

    Sub WriteSettings()
        ' Any write failure is skipped silently. FileMode.Create replaces the old file.
        On Error Resume Next
        'first the save path
        Dim settingsFile As New FileStream("settings.txt", FileMode.Create, FileAccess.ReadWrite)
        Dim binWriter As New StreamWriter(settingsFile)
        'version number
        binWriter.WriteLine("MelraRo 1.0")
        'SaveFolder location
        binWriter.WriteLine(SaveFolderTB.Text)
        ' The line order is the format ReadSettings expects: header, save folder, format index,
        ' iTunes flag, then lastUpdateCheck.
        binWriter.WriteLine(audioFormatCB.SelectedIndex)
        binWriter.WriteLine(addToiTunesCB.IsChecked)
        binWriter.WriteLine(lastUpdateCheck)
        'and close it
        binWriter.Close()
    End Sub

    Sub ReadSettings()
        Try
            Dim settingsFile As New FileStream("settings.txt", FileMode.Open, FileAccess.Read)
            Dim trgStream As New StreamReader(settingsFile)

            ' A different header keeps the defaults already set.
            If trgStream.ReadLine <> "MelraRo 1.0" Then MsgBox("Wrong settings file. Using defaults.") : trgStream.Close() : Exit Sub

            Dim saveFolder As String = trgStream.ReadLine
            ' A folder that no longer exists is ignored, so the default stays.
            If Directory.Exists(saveFolder) Then SaveFolderTB.Text = saveFolder

            ' Each text line is converted implicitly. A bad value, or a missing file, throws into
            ' the empty Catch, and the remaining settings keep their defaults.
            audioFormatCB.SelectedIndex = trgStream.ReadLine
            addToiTunesCB.IsChecked = trgStream.ReadLine
            lastUpdateCheck = CInt(trgStream.ReadLine)

            'close it
            trgStream.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Window1_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        On Error Resume Next
        ' Resizes titles for rows startIndex to startIndex + 20. Rows that are missing or out of
        ' range raise errors that On Error Resume Next skips.
        For i = startIndex To startIndex + 20
            ' 300 pixels are left for the row's other columns.
            ResTitle(i).MaxWidth = ResultsStackPanel.ActualWidth - 300
        Next
    End Sub

End Class
