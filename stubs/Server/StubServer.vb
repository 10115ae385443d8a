' Stand-in for MelraRo's own web server, which can't be had: www.licensing.example and
' www.songseeker.example (cs.asp, the licence check; checkversion.asp) and www.MelraRo.example
' (getData.asp, the first step of every download). The hosts file points those names at the
' machine that runs it. As a licence server stand-in it refuses every serial.

Imports System.IO
Imports System.Net
Imports System.Web

Module StubServer

    ''' <summary>
    ''' The latest version that the stand-in knows: the program's own.
    ''' </summary>
    Private ReadOnly LatestVersion As New Version(4, 5)

    ''' <summary>
    ''' Listens on the prefix given as the first argument, by default port 80 under any host name.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim prefix As String = If(args.Length > 0, args(0), "http://+:80/")
        Dim listener As New HttpListener
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("Listening on " & prefix)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim text As String
        Select Case request.Url.AbsolutePath.ToLowerInvariant()
            Case "/cs.asp"
                text = "False"
            Case "/getdata.asp"
                ' The body is "data=" and the stream address shifted by -20. Every serial counts as
                ' unlicensed, so the address is followed by the restricted answer, "Y".
                Dim body As String
                Using reader As New StreamReader(request.InputStream)
                    body = reader.ReadToEnd()
                End Using
                text = Shift(HttpUtility.ParseQueryString(body)("data"), 20) & "Y"
            Case "/checkversion.asp"
                Dim asked As Version = Nothing
                If Version.TryParse(request.QueryString("version"), asked) AndAlso asked < LatestVersion Then
                    text = "Update"
                Else
                    text = LatestVersion.ToString()
                End If
            Case Else
                context.Response.StatusCode = 404
                Return
        End Select
        Console.WriteLine(request.Url.AbsolutePath & " -> " & text)
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
        context.Response.ContentType = "text/plain"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Shifts each character within printable ASCII 32..126, wrapping past either end, as the
    ''' program's Encrypt does.
    ''' </summary>
    Private Function Shift(ByVal text As String, ByVal by As Integer) As String
        Dim result As New System.Text.StringBuilder
        For Each c As Char In If(text, "")
            Dim code As Integer = AscW(c) + by
            If code > 126 Then code -= 95
            If code < 32 Then code += 95
            result.Append(ChrW(code))
        Next
        Return result.ToString()
    End Function

End Module
