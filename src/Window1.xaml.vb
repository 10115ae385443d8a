' Code-behind for the main window: it turns a result row's page URL into a media stream and sends
' it either to a preview download or to a segmented download slot. For URLs that isUrlYoutube
' accepts, downloadVideo fetches the page asynchronously, and OpenReadCallback reads it and passes
' the HTML to readVideoPage. readVideoPage extracts the title, artist and stream format list and
' picks one format. Other URLs go straight to readVideoPage with empty HTML. Stream addresses come
' from an external process started by runExe, whose first output line becomes the URI. Result and
' download rows live in parallel arrays indexed by row, and download slots index MyDownload.
Imports System.Net
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports Un4seen.Bass

Partial Public Class Window1

    Inherits System.Windows.Window

    ''' <summary>
    ''' Shown when the page fetch fails before any HTML has been read.
    ''' </summary>
    Public Const ERROR_CONNECTION_MSG As String = "Cannot connect to the Internet or the server is not available at the moment. Please check your internet connection or try again later."

    ''' <summary>
    ''' Shifts each character code by Shift and wraps once within the printable range 32 to 126.
    ''' With Shift 3, 'z' (122) becomes 125 '}', while '~' (126) gives 129, which is above 126 and
    ''' wraps to 32 + 3 - 1 = 34, a double quote. With Shift -1, a space (32) gives 31, which wraps
    ''' to 126 + (-1) + 1 = 126. Mid is 1-based, so the counter runs from 1 to Len(Text).
    ''' </summary>
    Public Function Encrypt(ByVal Text As String, ByVal Shift As Integer) As String

        Dim intCounter As Object
        Dim intPosition As Object
        Dim strScrambled As String = ""
        Const intHORZ_PAD As Integer = 126
        Const intVERT_PAD As Integer = 32
        For intCounter = 1 To Len(Text)

            intPosition = Asc(Mid(Text, intCounter, 1))

            intPosition = intPosition + Shift

            If intPosition > intHORZ_PAD Then intPosition = intVERT_PAD + (intPosition - intHORZ_PAD) - 1

            If intPosition < intVERT_PAD Then intPosition = intHORZ_PAD + (intPosition - intVERT_PAD) + 1

            strScrambled = strScrambled & Chr(intPosition)

        Next intCounter

        Encrypt = strScrambled

    End Function

    Public Serial As Object = ""
    Public Const numdownloads As Integer = 3
    Public Const numsegments As Integer = 5

    ''' <summary>
    ''' Holds indexes 0 to 3. The freeSlot values passed through downloadVideo select an element,
    ''' and OpenReadCallback writes the page URL back into it on failure.
    ''' </summary>
    Dim MyDownload(3) As DownloadSegmentedClass
    Public frame As Object = 0


    '''''''''''''''''''''''' CHANGE SETTINGS ''''''''''''''''''''''''''''''''''''''
    Public Const version As String = "4.5"
    Dim lastUpdateCheck As Object = 0
    Dim Http As Object
    Dim AppPath As Object = System.AppDomain.CurrentDomain.BaseDirectory

    '''''''''''' STATIC VARIABLE USIS IN THE PREVIEW PLAYER ''''''''''''''''''''''
    Dim chan As Integer

    '''''''''''' IMAGES IN RESULTS COLLECTION '''''''''''''''''''''''''''''''''''''
    Dim ratingUri As Object = New Uri("pack://application:,,,/MelraRo;component/Images/rating.png")
    Dim rating_ghostUri As Object = New Uri("pack://application:,,,/MelraRo;component/Images/rating_ghost.png")
    Dim previewUri As Object = New Uri("pack://application:,,,/MelraRo;component/Images/preview.png")
    Dim stopUri As Object = New Uri("pack://application:,,,/MelraRo;component/Images/stop.png")
    Dim loadingUri As Object = New Uri("pack://application:,,,/MelraRo;component/Images/loading.png")
    Dim convertingUri As Object = New Uri("pack://application:,,,/MelraRo;component/Images/stripe.png")
    Dim ID3Uri As Object = New Uri("pack://application:,,,/MelraRo;component/Images/stripe2.png")
    ''' <summary>
    ''' Built from the application base directory, so the cover image is looked up next to the
    ''' executable.
    ''' </summary>
    Dim defaultCoverUri As Object = New Uri(AppPath & "default-cdcover.jpg")

    ''''''''''''''''''''''' DOWNLOADING QUEUE '''''''''''''''''''''''''''''''''''''
    Dim downloadUrlQueue As List(Of String) = New List(Of String)
    Private downloadUrlArray() As String
    Private startIndex As Integer
    ''' <summary>
    ''' The search API's token for the page that starts at each startIndex.
    ''' </summary>
    Private pageTokens As New Dictionary(Of Integer, String)
    Dim previewURL As String


    ''''''''''''''''''''''''''' UITRAID3 PICTURE FRAMES ''''''''''''''''''''''''''
    Private m_UltraID3 As New HundredMilesSoftware.UltraID3Lib.UltraID3
    Private m_PictureFrames As HundredMilesSoftware.UltraID3Lib.ID3FrameCollection

    ''''''''''''''' RESULTS ARRAYS OF UI ELEMENTS IN DOWNLOAD TABLE '''''''''''''''
    Private ResTitle() As Label
    Private ResDownloadBt() As Button
    Private ResPreviewBt() As Button
    Private ResID() As Label
    Private ResDuration() As Label
    Private ResRating() As Border
    Private ResRatingImg() As Image
    Private ResGrid() As Grid
    Private ResLine() As Rectangle
    Private ResProgress() As ProgressBar
    Private ResURL() As String


    '''''''''''''' DOWNLOADS ARRAYS OF UI ELEMENTS IN DOWNLOAD TABLE ''''''''''''''
    Private DownFilename() As TextBox
    Private DownPath() As String
    Private DownCompleted() As Boolean
    Private DownTitle() As TextBox
    Private DownArtist() As TextBox
    Private DownAlbum() As TextBox
    Private DownAlbumCover() As Image
    Private DownGrid() As Grid
    Private DownRemoveBt() As Button
    Private DownPlayBt() As Button


    Private playMp3Id As Integer

    '''''''''''''''''''''''''' WINDOW1 CODE '''''''''''''''''''''''''
    Public Shared einaiEnergo As Object = False

    Public Sub New()
        ' BASS registration runs before the XAML components are created.
        BassNet.Registration("registered-user@example.com", "YOUR_BASS_REGISTRATION_KEY")
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Site pages need their HTML before a format can be chosen, so they are fetched asynchronously
    ''' and readVideoPage runs later from OpenReadCallback. Any other URL is handed on at once with
    ''' empty HTML.
    ''' </summary>
    Private Sub downloadVideo(ByVal url As String, ByVal freeSlot As Integer, ByVal Preview As Boolean)
        If isUrlYoutube(url) Then
            Dim client As New WebClient
            Dim pageUri As New Uri(url)
            AddHandler client.OpenReadCompleted, AddressOf OpenReadCallback
            ' Slots 0..2 carry url, freeSlot and Preview. OpenReadCallback reads them back by
            ' these indexes.
            Dim userState(3) As Object
            userState(0) = url
            userState(1) = freeSlot
            userState(2) = Preview
            client.OpenReadAsync(pageUri, userState)
        Else
            readVideoPage("", url, freeSlot, Preview)
        End If
    End Sub

    Private Sub readVideoPage(ByVal html As String, ByVal url As String, ByVal freeSlot As Integer, ByVal Preview As Boolean)
        Dim pageHtml As String
        Dim videoFormat As String
        Dim infoSong As String = ""
        Dim infoArtist As String = ""
        Dim videoTitle As String = ""
        Dim pos As Integer
        Dim streams() As String
        Dim formats(,) As Object
        Dim streamIndex As Object
        Dim formatCount As Integer
        Dim formatUrl As Object
        Dim itag As Object
        Dim optimum As Object

        If isUrlYoutube(url) Then
            pageHtml = html
            pos = 1
            ' The title and format searches start at position 1. The later IndexOf moves the
            ' search to the info block, and when that block is missing, song and artist stay
            ' empty.
            videoTitle = FindInText(pos, pageHtml, "og:title"" content=""", """")
            videoTitle = dosfilter(videoTitle)
            videoFormat = FindInText(pos, pageHtml, "url_encoded_fmt_stream_map"": """, """")
            pos = pageHtml.IndexOf("watch-extra-info-left")
            If pos <> -1 Then
                infoSong = FindInText(pos, pageHtml, "<strong>", "</strong>").ToString().Trim()
                infoArtist = FindInText(pos, pageHtml, "</a> - ", "</span>").ToString().Trim()
            End If
            ' Each comma-separated entry of the stream map becomes one row of formats, with the
            ' itag in column 0 and column 1 left empty.
            streams = videoFormat.Split(","c)
            ReDim formats(UBound(streams, 1), 1)
            formatCount = 0
            videoFormat = ""
            For streamIndex = 0 To UBound(streams, 1)
                ' Appending the terminator lets FindInText find the end of the itag value even
                ' when itag is the last field of the entry.
                streams(streamIndex) &= "\u0026"
                itag = FindInText(1, streams(streamIndex), "itag=", "\u0026")
                formatUrl = ""
                formats(formatCount, 0) = itag
                formats(formatCount, 1) = formatUrl
                videoFormat += formats(formatCount, 0) & "|" & formats(formatCount, 1) & ","
                formatCount += 1
            Next
            videoFormat = Mid(videoFormat, 1, Len(videoFormat) - 1)
            ' The returned value is used as a row index into formats, and the itag in that row
            ' becomes the format handed to the downloader.
            optimum = FindOptimumVideoFormat(formats)
            videoFormat = formats(optimum, 0)
        Else
            ' Non-site URLs have no page to parse, so the title of the result row that holds the URL
            ' serves as both artist and title, and the URL itself is passed on as the format.
            pos = Array.LastIndexOf(ResURL, url)
            If pos <> -1 Then infoArtist = ResTitle(pos).Content
            videoTitle = infoArtist
            videoFormat = url
        End If

        If Preview Then
            Dim previewClient As New WebClient
            Dim streamUri As Uri
            If isUrlYoutube(url) Then
                ' The chosen itag goes through QuoteArgument because it is placed inside the
                ' external process's argument string.
                streamUri = New Uri(runExe(url, "-g -f " & QuoteArgument(videoFormat)))
            Else
                streamUri = New Uri(runExe(url, "-g"))
            End If
            previewClient.Headers.Add("Accept", "image/jpeg, application/x-ms-application, image/gif, application/xaml+xml, image/pjpeg, application/x-ms-xbap, application/vnd.ms-excel, application/vnd.ms-powerpoint, application/msword, */*")
            previewClient.Headers.Add(HttpRequestHeader.UserAgent, "Mozilla/4.0 (compatible; MSIE 8.0; Windows NT 6.1; Trident/4.0; GTB6.6; SLCC2; .NET CLR 2.0.50727; .NET CLR 3.5.30729; .NET CLR 3.0.30729; Media Center PC 6.0; .NET4.0C; .NET4.0E; .NET CLR 1.1.4322; FDM)")
            AddHandler previewClient.DownloadFileCompleted, AddressOf FileDownloadComplete
            AddHandler previewClient.DownloadProgressChanged, AddressOf FileDownloadUpdate
            ' Preview data goes to a fixed preview.flv relative to the current directory. Progress
            ' and completion are reported through FileDownloadUpdate and FileDownloadComplete.
            previewClient.DownloadFileAsync(streamUri, "preview.flv")
        Else
            ' Full downloads use one temp file per slot, so slot 2 writes temp2.flv and different
            ' slots never share a file.
            DownloadThread(freeSlot, videoFormat, url, "temp" & CStr(freeSlot) & ".flv", infoSong, infoArtist, videoTitle)
        End If
    End Sub

    Private Function runExe(ByVal pageUrl As String, ByVal arg As String) As String
        Dim proc As New Process
        ' Removes the list= parameter up to, but not including, the next ampersand. For
        ' v=abc&list=XYZ&t=5 the result is v=abc&&t=5, and when list= is the last parameter
        ' everything from it to the end is cut.
        Dim listPos As Integer = pageUrl.IndexOf("list=")
        If listPos <> -1 Then
            Dim endPos As Integer = pageUrl.IndexOf("&", listPos)
            If endPos = -1 Then
                endPos = pageUrl.Length
            End If
            pageUrl = pageUrl.Remove(listPos, endPos - listPos)
        End If
        proc.StartInfo.FileName = AppPath & "mqbackground.xml"
        proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        proc.StartInfo.UseShellExecute = False
        proc.StartInfo.RedirectStandardOutput = True
        proc.StartInfo.RedirectStandardError = False
        proc.StartInfo.CreateNoWindow = True
        ' Double quotes are stripped from the URL before it is wrapped in quotes, so the URL stays
        ' a single argument.
        proc.StartInfo.Arguments = arg & " """ & Replace(pageUrl, """", "") & """"
        proc.Start()
        ' Standard output is read to the end before WaitForExit, so the child process cannot stall
        ' on a full output pipe while this method waits for it to exit.
        Dim lines() As String = proc.StandardOutput.ReadToEnd().Split(New Char() {ControlChars.Lf})
        proc.WaitForExit()
        proc.Close()
        ' Only the first line is used. Trim removes the carriage return left by splitting on line
        ' feed alone. Empty output yields an empty string.
        Return lines(0).Trim()
    End Function

    ''' <summary>
    ''' Quotes a value by Windows command-line rules, holding back a run of backslashes until the
    ''' next character is known. Before a double quote the run is doubled and one more backslash
    ''' escapes the quote. Before any other character the run is kept as is. At the end the run is
    ''' doubled because the closing quote follows. For a\"b the result is "a\\\"b" including the
    ''' outer quotes; Nothing or empty gives just two quotes.
    ''' </summary>
    Private Shared Function QuoteArgument(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder("""")
        Dim backslashes As Integer = 0
        For Each c As Char In If(value, "")
            If c = "\"c Then
                backslashes += 1
                Continue For
            End If
            If c = """"c Then
                sb.Append("\"c, backslashes * 2 + 1)
            Else
                sb.Append("\"c, backslashes)
            End If
            sb.Append(c)
            backslashes = 0
        Next
        sb.Append("\"c, backslashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Any failure, including reading e.Result after a failed request, jumps to L0. A failure
    ''' after the page was read is shown with its own message.
    ''' </summary>
    Private Sub OpenReadCallback(ByVal sender As Object, ByVal e As OpenReadCompletedEventArgs)
        On Error GoTo L0
        ' userState is taken first so the error handler can still reach the slot and URL.
        Dim userState As Object = e.UserState
        Dim reader As New IO.StreamReader(e.Result)
        Dim html As String = reader.ReadToEnd()
        reader.Close()
        readVideoPage(html, userState(0), userState(1), userState(2))
        Exit Sub
L0:
        If reader IsNot Nothing Then reader.Close()
        ' On failure the URL is stored back on the slot's download object and the row is removed
        ' from the results list.
        MyDownload(userState(1)).pageURL = userState(0)
        removeFromResList(userState(0))
        ' A Nothing html marks a failure before the page text arrived, and only that case gets the
        ' fixed network message.
        If html Is Nothing Then ConnectionErrorMessage() Else MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    Private Sub ConnectionErrorMessage()
        MsgBox(ERROR_CONNECTION_MSG, MsgBoxStyle.Critical, "Network Error")
    End Sub

    ''' <summary>
    ''' The window has no title bar, so dragging it anywhere moves it.
    ''' </summary>
    Private Sub Window_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        DragMove()
    End Sub

End Class
