Imports System.IO
Imports System.Net
Imports System.Web.HttpUtility
Imports HundredMilesSoftware.UltraID3Lib
Imports System.Drawing


Partial Public Class Window1
    Inherits System.Windows.Window


    Partial Public Class DownloadSegmentedClass

        ''' <summary>
        ''' Resets the per-download fields before a slot is reused. audioFormat is not touched here,
        ''' so it keeps whatever the previous download set.
        ''' </summary>
        Public Sub init()
            Percent = 0
            isComplete = False
            Success = True
            isDownloading = False
            pageURL = ""
            URL = ""
            SaveAs = ""
            Artist = ""
            SongTitle = ""
            VideoTitle = ""
            Album = ""
            AlbumCoverURL = ""
            VideoCode = ""
            State = ""
        End Sub
        ''' <summary>
        ''' Page address of the track. removeFromDownList compares it with the removed row's URL to
        ''' tell whether this slot is working on that track. URL below holds the media address
        ''' returned by the server.
        ''' </summary>
        Public pageURL As String
        Public URL As String
        ''' <summary>
        ''' Base name under data_dir with no extension. The part files, the joined file and the
        ''' converted file all derive from it; the converted one adds audioFormat.
        ''' </summary>
        Public SaveAs As String
        Public Artist As String
        Public SongTitle As String
        Public VideoTitle As String
        Public Album As String
        Public AlbumCoverURL As String
        Public VideoCode As String
        ''' <summary>
        ''' Includes the leading dot, such as ".mp3", because it is appended straight to SaveAs and
        ''' compared with ".mp3".
        ''' </summary>
        Public audioFormat As String
        ''' <summary>
        ''' Progress text set by downloadSegmentedComplete: "Converting", then "Add ID3 Tags", then
        ''' "OK!".
        ''' </summary>
        Public State As String


        ''' <summary>
        ''' Posts the video code to the server and returns the raw response body. The caller expects
        ''' the media URL followed by one flag character.
        ''' </summary>
        Public Function requestURL(ByVal VideoCode, ByVal Serial) As String

            ' The code and the serial both go through the same character shift before URL
            ' encoding, with different shift amounts.
            VideoCode = Encrypt(VideoCode, -20)
            VideoCode = "data=" & UrlEncode(VideoCode)


            Dim Request As HttpWebRequest
            Dim Response As HttpWebResponse

            Request = HttpWebRequest.Create("http://www.MelraRo.example/getData.asp?s=" & UrlEncode(Encrypt(Serial, 33)))
            Request.Method = "POST"
            ' ContentLength counts characters, which matches the bytes sent because UrlEncode
            ' output is plain ASCII.
            Request.ContentLength = VideoCode.Length
            Request.ContentType = "application/x-www-form-urlencoded"
            Dim WriteStream As New StreamWriter(Request.GetRequestStream)
            WriteStream.Write(VideoCode)
            ' Closing the writer flushes the body, which has to be fully written before
            ' GetResponse is called.
            WriteStream.Close()
            Response = Request.GetResponse()
            Dim ReadStream As New StreamReader(Response.GetResponseStream)
            Dim data As String = ReadStream.ReadToEnd
            Response.Close()
            Return data

        End Function


        ''' <summary>
        ''' Runs on the caller's thread and blocks until every part thread ends or one fails,
        ''' polling every 100 ms. It returns False only when the size check fails or an exception is
        ''' thrown; a failed part leaves Success False but still returns True.
        ''' </summary>
        Public Function DownloadSegmented() As Boolean
            Try


                Percent = 0
                isComplete = False
                isDownloading = True

                Dim NumParts As Integer = numsegments - 1
                ' isUrlYoutube returns False for every URL, so runExe is always called with just
                ' "-g", and its output replaces VideoCode.
                If isUrlYoutube(pageURL) Then
                    VideoCode = runExe(pageURL, "-g -f " & VideoCode)
                Else
                    VideoCode = runExe(pageURL, "-g")
                End If

                Dim response As String
                response = requestURL(VideoCode, Serial)

                ' get url
                URL = Mid(response, 1, Len(response) - 1)
                ' segmented url
                Dim isSegmentedAllow As Boolean = (Mid(response, Len(response), 1) = "Y")

                ' GetFileSize sends a HEAD request. A server that reports no length gives -1,
                ' which the size check below rejects.
                Dim filesize As Long = GetFileSize(URL)
                Dim partsize As Double = Int(filesize / 4)
                If isSegmentedAllow And (filesize > partsize) Then filesize = partsize

                ' Ceiling makes the parts cover the whole file. With filesize 1000 and numsegments
                ' 3, parts are 334 bytes: 0-333, 334-667 and 668-999, with the last end forced to
                ' filesize - 1.
                Dim SinglePartSize As Integer = Math.Ceiling(filesize / numsegments)


                ' Sizes under 5 bytes end the download here, after the message, with isDownloading
                ' cleared.
                If filesize < 5 Then System.Windows.MessageBox.Show("File error or file too small.") : isDownloading = False : Return False

                Dim dr(NumParts) As DownloadRangeClass
                Dim t(NumParts) As Threading.Thread
                Dim StartByteCnter As Integer = 0
                Dim i
                For i = 0 To NumParts
                    dr(i) = New DownloadRangeClass
                    ' The thread is created before the range fields are set. This works because
                    ' Start is called only after they are filled.
                    t(i) = New Threading.Thread(AddressOf dr(i).DownloadRange)
                    dr(i).URL = URL
                    dr(i).StartByte = StartByteCnter
                    dr(i).EndByte = StartByteCnter + SinglePartSize - 1
                    If i = NumParts Then
                        dr(i).EndByte = filesize - 1
                    End If
                    StartByteCnter = StartByteCnter + SinglePartSize

                    ' The part index is in the name so JoinFile can rebuild the same names and
                    ' append the parts in order.
                    dr(i).SaveAs = SaveAs & ".part-" & i & ".dat"
                    t(i).Start()
                Next
                Dim isCompleted As Boolean = False
                ' Each pass sums BytesRead over all parts for Percent; with 500 of 1000 bytes
                ' read, Percent is 50. The loop ends when no thread is alive or any part has set
                ' Success to False.
                Do
                    isCompleted = True
                    Dim totalBytesRead As Double = 0
                    For i = 0 To NumParts
                        If t(i).IsAlive Then isCompleted = False
                        totalBytesRead += dr(i).BytesRead
                        If dr(i).Success = False Then Success = False
                    Next
                    Percent = Int(100 * totalBytesRead / filesize)
                    Threading.Thread.Sleep(100)
                Loop While Not isCompleted And Success

                ' On success the parts are joined, converted and tagged, and only then is
                ' isComplete set. On failure every part's Success is set False, so threads still
                ' running leave their read loops at the next check.
                If Success Then
                    'Join files
                    JoinFile(SaveAs, numsegments)
                    'Make mp3 file with id3 tags
                    downloadSegmentedComplete()
                    isComplete = True
                Else
                    For i = 0 To NumParts
                        dr(i).Success = False
                    Next
                    Percent = 0
                End If
                isDownloading = False
                Return True
            Catch ex As Exception
                MsgBox(ERROR_CONNECTION_MSG, vbCritical, "Network Error")
                isDownloading = False
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Runs the helper executable on the page URL and returns the first line of its standard
        ''' output.
        ''' </summary>
        Public Function runExe(ByVal pageUrl As String, ByVal arg As String) As String
            Dim myProcess As New Process()
            ' Removes the "list=" parameter up to the next "&". For "watch?v=a&list=b&t=1", the
            ' text "list=b" is cut, leaving "watch?v=a&&t=1". With no later "&", the rest of the
            ' URL goes.
            Dim pos = pageUrl.IndexOf("list=")
            If pos <> -1 Then
                Dim end_pos = pageUrl.IndexOf("&", pos)
                If end_pos = -1 Then
                    end_pos = pageUrl.Length
                End If
                pageUrl = pageUrl.Remove(pos, (end_pos - pos))
            End If
            myProcess.StartInfo.FileName = AppDomain.CurrentDomain.BaseDirectory & "mqbackground.xml"
            myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            myProcess.StartInfo.UseShellExecute = False
            myProcess.StartInfo.RedirectStandardOutput = True
            myProcess.StartInfo.RedirectStandardError = False
            myProcess.StartInfo.CreateNoWindow = True
            ' Double quotes are stripped from the URL so it stays one quoted argument.
            myProcess.StartInfo.Arguments = arg & " """ & pageUrl.Replace("""", "") & """"
            myProcess.Start()

            ' Output is read to the end before WaitForExit, so a full redirected output buffer
            ' cannot leave both processes waiting. Splitting on line feed and trimming drops a
            ' trailing carriage return: "abc\r\ndef" returns "abc".
            Dim arr = myProcess.StandardOutput.ReadToEnd().Split(vbLf)

            myProcess.WaitForExit()
            myProcess.Close()

            Return arr(0).Trim
        End Function


        Private Function isUrlYoutube(ByVal url As String) As Boolean
            Return False
        End Function



        ''' <summary>
        ''' Called only after JoinFile has produced the joined file at data_dir &amp; SaveAs. It
        ''' converts that file to data_dir &amp; SaveAs &amp; audioFormat, deletes the joined file
        ''' and tags the result.
        ''' </summary>
        Public Sub downloadSegmentedComplete()

            State = "Converting"
            ConvertSegmentedAudio(data_dir & SaveAs, data_dir & SaveAs & audioFormat, audioFormat)
            ' The joined file is deleted only after conversion succeeds, since a failed conversion
            ' throws before this line.
            My.Computer.FileSystem.DeleteFile(data_dir & SaveAs)
            State = "Add ID3 Tags"
            ' This is a case-sensitive match, so only the exact ".mp3" string gets tags.
            If audioFormat = ".mp3" Then
                addID3Tags(data_dir & SaveAs & audioFormat)
            End If
            State = "OK!"
        End Sub


        ''' <summary>
        ''' On Error GoTo L0 means any failure silently skips the remaining steps, possibly after
        ''' some tags are already written.
        ''' </summary>
        Private Sub addID3Tags(ByVal inFilename As String)
            On Error GoTo L0

            ' Without an artist, the video title is split at its last hyphen, with spaces kept: "A
            ' - B - C" gives artist "A - B " and title " C". queryLastFm may then replace both.
            If Artist = "" Then
                Dim pos As Integer = VideoTitle.LastIndexOf("-")
                If pos <> -1 Then
                    Artist = VideoTitle.Substring(0, pos)
                    SongTitle = VideoTitle.Substring(pos + 1)
                End If
            End If

            queryLastFm()
            ' If there is still no title after the lookup, the whole video title is used.
            If SongTitle = "" Then SongTitle = VideoTitle


            'Add ID3 tags to mp3 file
            m_UltraID3.Read(inFilename)
            m_UltraID3.ID3v23Tag.Frames.SetTextEncoding(TextEncodingTypes.UTF16)
            With m_UltraID3.ID3v23Tag
                .WriteFlag = True
                .Artist = Artist
                .Comments = "www.MelraRo.example"
                .Album = Album
                .Title = SongTitle

            End With

            'add album cover
            Dim filename = "default-cdcover.jpg"
            Dim NowPlayingCoverPath As String = prog_dir & filename
            ' With a cover address, the image is saved next to the audio file as its name plus
            ' ".jpg". It is then passed through mntge.xml, whose input and output are both that
            ' same file.
            If AlbumCoverURL <> "" Then
                filename = inFilename + ".jpg"
                NowPlayingCoverPath = filename
                DownloadImage(AlbumCoverURL, NowPlayingCoverPath)

                Dim myService As ProcessStartInfo = New ProcessStartInfo(prog_dir & "mntge.xml")
                myService.WindowStyle = ProcessWindowStyle.Hidden
                myService.UseShellExecute = False
                myService.CreateNoWindow = True
                myService.Arguments = " -label ""www.MelraRo.example"" " & " """ & _
                filename & """ -geometry +0+0 -background Gold """ & filename & """"
                Dim p2 As Process = Process.Start(myService)
                p2.WaitForExit()
            End If

            ' DownloadImage clears AlbumCoverURL on failure, so this second check falls back to
            ' the default cover even after a failed download. On success AlbumCoverURL becomes the
            ' local jpg path.
            If AlbumCoverURL = "" Then
                filename = "default-cdcover.jpg"
                NowPlayingCoverPath = prog_dir & filename
            Else
                AlbumCoverURL = NowPlayingCoverPath
            End If


            ' The bitmap is disposed only after Write, because the picture frame is built from it.
            Dim img As New Bitmap(NowPlayingCoverPath)
            Dim frame As New ID3PictureFrame(img, PictureTypes.Other, String.Empty, TextEncodingTypes.UTF16)
            m_UltraID3.ID3v23Tag.Frames.Add(frame)
            m_UltraID3.Write()
            img.Dispose()

            'Add ID3 tags to mp3 file
            m_UltraID3.Read(inFilename)
            ' A second read and write sets the same text frames again on the file that now carries
            ' the picture frame.
            m_UltraID3.ID3v23Tag.Frames.SetTextEncoding(TextEncodingTypes.UTF16)
            With m_UltraID3.ID3v23Tag
                .WriteFlag = True
                .Artist = Artist
                .Comments = "www.MelraRo.example"
                .Album = Album
                .Title = SongTitle

            End With
            m_UltraID3.Write()
L0:
        End Sub
        ''' <summary>
        ''' Fills SongTitle, AlbumCoverURL, Album and Artist from Last.fm's search results and first
        ''' track page by scanning the HTML for fixed markers. Any error jumps to L0, which still
        ''' disposes the client and leaves unset fields as they were.
        ''' </summary>
        Private Sub queryLastFm()
            On Error GoTo L0

            Dim myWebClient As New WebClient()

            ' Spaces become "+" and bracketed text is removed. UrlEncode then turns each "+" into
            ' "%2b", which is turned back: "My Song (Live)" becomes "My+Song+" after removal and
            ' stays that after encoding.
            Dim searchKey = VideoTitle.Trim.Replace(" ", "+")
            searchKey = removeTextInside(searchKey, "(", ")")
            searchKey = removeTextInside(searchKey, "[", "]")
            searchKey = UrlEncode(searchKey)
            searchKey = searchKey.Replace("%2b", "+")

            Dim myUrl As String = "http://www.last.fm/search?q=" & searchKey & "&type=track"
            Dim myStream As Stream = myWebClient.OpenRead(myUrl)
            Dim sr As New StreamReader(myStream)
            Dim myPage As String = sr.ReadToEnd()
            sr.Close()
            Dim pos As Integer = myPage.IndexOf("Track results for")


            ' Without the "Track results for" marker, myUrl stays the search page, which is
            ' fetched again. The pos checks below then skip every field except the cover test.
            If pos <> -1 Then myUrl = "http://www.last.fm" & FindInText(pos, myPage, "<a href=" & Chr(34), Chr(34)).ToString.Trim
            myStream = myWebClient.OpenRead(myUrl)
            sr = New StreamReader(myStream)
            myPage = sr.ReadToEnd()
            sr.Close()


            If pos <> -1 Then SongTitle = FindInText(1, myPage, """og:title"" content=" & Chr(34), Chr(34))
            If pos <> -1 Then AlbumCoverURL = FindInText(1, myPage, """og:image"" content=" & Chr(34), Chr(34))
            ' Last.fm's placeholder image is dropped so addID3Tags uses the default cover.
            If AlbumCoverURL.IndexOf("default_album") <> -1 Then AlbumCoverURL = ""

            ' The Album and Artist lookups chain through pos: if "inAlbum" is missing, the artist
            ' is not looked up either.
            If pos <> -1 Then pos = myPage.IndexOf("inAlbum")
            If pos <> -1 Then Album = FindInText(pos, myPage, "itemprop=""name"" content=" & Chr(34), Chr(34))

            If pos <> -1 Then pos = myPage.IndexOf("byArtist")
            If pos <> -1 Then Artist = FindInText(pos, myPage, "itemprop=""name"" content=" & Chr(34), Chr(34))
L0:
            myWebClient.Dispose()
        End Sub

        ''' <summary>
        ''' Removes everything from the first d1 to the last d2, both included: "a(b)c(d)e" becomes
        ''' "ae". If the last d2 comes before the first d1, Mid gets a negative length and throws.
        ''' </summary>
        Function removeTextInside(ByVal s As String, ByVal d1 As String, ByVal d2 As String) As String
            Dim e As String = s


            Dim start As Long = InStr(s, d1)
            If start Then                         'if start > 0 then d1 has been found
                Dim last As Long = InStrRev(s, d2)
                If last Then
                    Dim txt As String = Mid(s, start, last - start + 1) 'Found text
                    e = e.Replace(txt, "")
                End If
            End If
            Return e
        End Function

        ''' <summary>
        ''' Searches MusicBrainz for the first matching track and reads its title, artist and
        ''' release, then fetches the release page for the cover image. Errors jump to L0 and leave
        ''' the fields as set so far.
        ''' </summary>
        Private Sub queryMusicBrainz()
            On Error GoTo L0
            Dim myWebClient = New WebClient()

            Dim myUrl As String = "http://musicbrainz.org/search/textsearch.html?query="

            ' With a known artist, the query adds an artist filter to the song title; otherwise
            ' the whole video title is searched.
            If Artist <> "" Then
                myUrl = myUrl & SongTitle.Replace(" ", "+")
                myUrl = myUrl & "+AND+artist%3A" & Artist & "&adv=on"
            Else
                myUrl = myUrl & VideoTitle.Replace(" ", "+")
            End If

            myUrl = myUrl & "&type=track&limit=1&handlearguments=1"
            Dim myStream As Stream = myWebClient.OpenRead(myUrl)
            Dim sr As New StreamReader(myStream)
            Dim myPage As String = sr.ReadToEnd()

            Dim pos As Integer = myPage.IndexOf("<h1>Search Results</h1>")
            If pos <> -1 Then pos = myPage.IndexOf("href=" & Chr(34) & "/track/", pos)
            If pos <> -1 Then SongTitle = HtmlDecode(FindInText(pos, myPage, ">", "</").ToString.Trim)

            ' Each lookup starts from the previous match's position, so the artist and release
            ' links read are those after the first track link.
            If pos <> -1 Then pos = myPage.IndexOf("href=" & Chr(34) & "/artist/", pos)
            If pos <> -1 Then Artist = HtmlDecode(FindInText(pos, myPage, ">", "</").ToString.Trim)

            If pos <> -1 Then pos = myPage.IndexOf("href=" & Chr(34) & "/release/", pos)
            ' The search starts 15 characters before pos so that the "/release/" inside the href
            ' found at pos is matched.
            If pos <> -1 Then myUrl = "http://musicbrainz.org" & "/release/" & FindInText(pos - 15, myPage, "/release/", Chr(34)).ToString.Trim

            If pos <> -1 Then Album = HtmlDecode(FindInText(pos, myPage, ">", "</").ToString.Trim)

            myStream = myWebClient.OpenRead(myUrl)
            sr = New StreamReader(myStream)
            myPage = sr.ReadToEnd()

            ' The cover is read from the release page only. If the marker is missing,
            ' AlbumCoverURL is unchanged.
            pos = myPage.IndexOf("<img class=" & Chr(34) & "asin" & Chr(34))
            If pos <> -1 Then AlbumCoverURL = FindInText(pos, myPage, "src=""", """").ToString.Trim
L0:
        End Sub


        ''' <summary>
        ''' Saves the image at URL to SaveAs. On any error it releases what was opened and clears
        ''' AlbumCoverURL, which addID3Tags reads as no cover.
        ''' </summary>
        Private Sub DownloadImage(ByVal URL As String, ByVal SaveAs As String)
            On Error GoTo L0
            Dim myStream As Stream = HttpWebRequest.Create(URL).GetResponse.GetResponseStream()
            Dim dlImage = System.Drawing.Bitmap.FromStream(myStream)
            dlImage.Save(SaveAs)
            dlImage.Dispose()
            myStream.Flush()
            myStream.Close()
            Exit Sub
L0:
            If dlImage IsNot Nothing Then dlImage.Dispose()
            If myStream IsNot Nothing Then myStream.Close()
            AlbumCoverURL = ""


        End Sub


        ''' <summary>
        ''' Returns the text between the first Pattern1 at or after start and the next Pattern2. For
        ''' text ab"cd"ef, start 1 and both patterns a quote, Pattern1 is at 3, st is 4, en is 6 and
        ''' the result is "cd". A missing Pattern2 returns the whole text. Callers pass 0-based
        ''' IndexOf positions to 1-based InStr, which starts one character earlier, so the marker at
        ''' pos is still found.
        ''' </summary>
        Private Function FindInText(ByVal start, ByVal text, ByVal Pattern1, ByVal Pattern2)
            Dim st As Integer
            Dim en As Integer
            'Find the text between pattern1 and pattern2
            st = InStr(start, text, Pattern1) + Len(Pattern1)
            en = InStr(st, text, Pattern2)
            If en >= st Then
                FindInText = Mid(text, st, en - st)
            Else
                FindInText = text
            End If
        End Function

        ''' <summary>
        ''' Picks codec and bitrate arguments by extension: unlisted extensions keep "-ab 192k" and
        ''' ".wav" gets none. It then runs cnlayout.xml from the input file to ToFilename and waits
        ''' for it to exit.
        ''' </summary>
        Private Sub ConvertSegmentedAudio(ByVal inFilename As String, ByVal ToFilename As String, ByVal ext As String)

            Dim argName As String = "-ab 192k"
            Select Case ext
                Case Is = ".mp3"
                    argName = "-ab 192k"
                Case Is = ".m4a"
                    argName = "-acodec aac -strict experimental -ab 192k"
                Case Is = ".aac"
                    argName = "-acodec aac -strict experimental -ab 192k"
                Case Is = ".wma"
                    argName = "-acodec wmav2 -ab 192k"
                Case Is = ".mp4"
                    argName = "-acodec aac -strict experimental -ab 192k"
                Case Is = ".wav"
                    argName = ""
            End Select


            Dim myService As ProcessStartInfo = New ProcessStartInfo(prog_dir & "cnlayout.xml")
            myService.UseShellExecute = False
            myService.CreateNoWindow = True
            myService.WindowStyle = ProcessWindowStyle.Hidden
            ' Both paths are quoted so names with spaces stay single arguments.
            myService.Arguments = "-i " & Chr(34) & inFilename & Chr(34) & _
                                    " -y -vn " & argName & " " & Chr(34) & ToFilename & Chr(34)

            Using p2 As Process = Process.Start(myService)
                p2.WaitForExit()
                ' A failed conversion keeps the source file, and the download ends as failed.
                If p2.ExitCode <> 0 Then Throw New IOException("The audio conversion failed.")
            End Using
        End Sub


        ''' <summary>
        ''' HEAD asks only for headers, so no body is downloaded. ContentLength is -1 when the
        ''' server sends no length.
        ''' </summary>
        Function GetFileSize(ByVal URL As String) As Long
            Dim Request As HttpWebRequest
            Request = HttpWebRequest.Create(URL)
            Request.Method = "HEAD"
            Request.UserAgent = "Mozilla/4.0 (compatible; MSIE 8.0; Windows NT 6.1; Trident/4.0; GTB6.6; SLCC2; .NET CLR 2.0.50727; .NET CLR 3.5.30729; .NET CLR 3.0.30729; Media Center PC 6.0; .NET4.0C; .NET4.0E; .NET CLR 1.1.4322; FDM)"
            Request.Accept = "image/jpeg, application/x-ms-application, image/gif, application/xaml+xml, image/pjpeg, application/x-ms-xbap, application/vnd.ms-excel, application/vnd.ms-powerpoint, application/msword, */*"
            Using Response As HttpWebResponse = Request.GetResponse()
                GetFileSize = Response.ContentLength
            End Using
        End Function

        ''' <summary>
        ''' Shifts each character code by Shift and wraps it into 32..126, where FirstLet is the
        ''' upper bound and LastLet the lower. "A" (65) with -20 becomes 45, "-".
        ''' </summary>
        Function Encrypt(ByVal Text As String, ByVal Shift As Integer) As String
            Dim ctr
            Dim TempLet
            Dim EncryptString As String = ""
            Dim FirstLet As Integer = 126
            Dim LastLet As Integer = 32

            For ctr = 1 To Len(Text)
                'Convert the letter into its ASCII number
                TempLet = Asc(Mid(Text, ctr, 1))
                'Change the letter
                TempLet = TempLet + Shift
                'Make sure the number is between firstlet and lastlet
                If TempLet > FirstLet Then
                    ' Overflow wraps to the bottom: 126 ("~") plus 33 is 159, giving 32 + 33 - 1 =
                    ' 64, "@".
                    TempLet = LastLet + (TempLet - FirstLet) - 1
                End If
                If TempLet < LastLet Then
                    ' Underflow wraps to the top: 32 (space) minus 20 is 12, giving 126 - 20 + 1 =
                    ' 107, "k". One wrap is enough for shifts within the 95-character range.
                    TempLet = FirstLet + (TempLet - LastLet) + 1
                End If
                'Add the encrypted character to the total EncryptString
                EncryptString = EncryptString & Chr(TempLet)
            Next

            Encrypt = EncryptString
        End Function


        ''' <summary>
        ''' Parts are combined in index order from 0 to numparts-1, matching the ascending byte
        ''' ranges. They are deleted only after the combined file is written.
        ''' </summary>
        Public Sub JoinFile(ByVal filename As String, ByVal numparts As Integer)
            Dim sourceFileList As List(Of String) = New List(Of String)
            Dim i
            For i = 0 To numparts - 1
                sourceFileList.Add(data_dir & filename & ".part-" & i & ".dat")
            Next
            CombineFiles(sourceFileList, data_dir & filename)
            For i = 0 To numparts - 1
                IO.File.Delete(data_dir & filename & ".part-" & i & ".dat")
            Next
        End Sub
        ''' <summary>
        ''' FileMode.Create truncates any existing target. Each part is read whole into memory and
        ''' appended.
        ''' </summary>
        Public Sub CombineFiles(ByVal sourceFileList As List(Of String), ByVal targetFile As String)
            Dim i As Integer = 1
            Using outputStream As New FileStream(targetFile, FileMode.Create)
                Using outputWriter As BinaryWriter = New BinaryWriter(outputStream)
                    For Each file As String In sourceFileList
                        Using fileInputStream As FileStream = New FileStream(file, FileMode.Open)
                            Using binaryInputStream As BinaryReader = New BinaryReader(fileInputStream)
                                outputWriter.Write(binaryInputStream.ReadBytes(fileInputStream.Length))
                            End Using
                        End Using
                        i += 1
                    Next
                End Using
            End Using
        End Sub


    End Class

    Partial Public Class DownloadRangeClass
        ''' <summary>
        ''' Written by the part's own thread and read by the polling loop in DownloadSegmented to
        ''' compute Percent.
        ''' </summary>
        Public BytesRead = 0
        Public URL
        Public isRunning = True
        Public StartByte As Integer
        Public EndByte As Integer
        Public SaveAs
        ''' <summary>
        ''' Shared stop flag: the thread sets it False on an error, and DownloadSegmented sets it
        ''' False to end the read loop early.
        ''' </summary>
        Public Success = True
        Public prog_dir = AppDomain.CurrentDomain.BaseDirectory

        'Thread body: fetches bytes StartByte..EndByte of URL into the file SaveAs
        Public Sub DownloadRange()
            Try
                Dim Request As HttpWebRequest = HttpWebRequest.Create(URL)
                ' AddRange asks for bytes StartByte through EndByte, both included, so adjacent
                ' parts must not overlap.
                Request.AddRange(StartByte, EndByte)
                Using Response As WebResponse = Request.GetResponse(), ReadStream As Stream = Response.GetResponseStream(), WriteStream As New FileStream(SaveAs, FileMode.Create)
                    ' 65535 is the upper bound, so the buffer holds 65536 bytes.
                    Dim buffer(65535) As Byte
                    Dim count As Integer = ReadStream.Read(buffer, 0, buffer.Length)
                    'a removed download or a closing window sets Success to False
                    Do While count > 0 And Success
                        WriteStream.Write(buffer, 0, count)
                        BytesRead += count
                        count = ReadStream.Read(buffer, 0, buffer.Length)
                    Loop
                End Using
            Catch ex As Exception
                Success = False
            End Try
            ' isRunning is cleared whether the range finished, stopped or failed.
            isRunning = False
        End Sub
    End Class


End Class
