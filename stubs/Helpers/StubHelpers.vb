' Stand-in for the three helper programs that MelraRo starts from its own folder and that can't be
' had: mqbackground.xml (the video page tool), cnlayout.xml (the audio converter) and mntge.xml
' (the image labeller). The build puts a copy of it there under each name; it acts on the
' arguments that MelraRo passes, whatever name it runs under.

Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Module StubHelpers

    Sub Main(ByVal args As String())
        If args.Length = 0 Then Return
        Select Case args(0)
            Case "-title"
                ' -title "<address>": the page's title, or the file name of what isn't a page.
                Console.WriteLine(Title(args(args.Length - 1)))
            Case "-g"
                ' -g [-f <format>] "<address>": every address counts as a direct stream.
                Console.WriteLine(args(args.Length - 1))
            Case "-i"
                ' -i "<input>" -y -vn <options> "<output>": copies, converting nothing.
                File.Copy(args(1), args(args.Length - 1), True)
            Case "-label"
                ' The cover is left as it is.
        End Select
    End Sub

    ''' <summary>
    ''' The text of the page's title; for an address with no HTML title, its file name without the
    ''' extension; nothing when the address can't be fetched.
    ''' </summary>
    Private Function Title(ByVal address As String) As String
        Try
            Dim request As HttpWebRequest = WebRequest.Create(address)
            Using response As WebResponse = request.GetResponse()
                If response.ContentType.ToLowerInvariant().Contains("html") Then
                    Dim page As String
                    Using reader As New StreamReader(response.GetResponseStream())
                        page = reader.ReadToEnd()
                    End Using
                    Dim found As Match = Regex.Match(page, "<title[^>]*>(.*?)</title>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    If found.Success Then Return Regex.Replace(WebUtility.HtmlDecode(found.Groups(1).Value), "\s+", " ").Trim()
                End If
                Return Path.GetFileNameWithoutExtension(Uri.UnescapeDataString(response.ResponseUri.AbsolutePath))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Module
