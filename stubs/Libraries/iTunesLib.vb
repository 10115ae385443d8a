' Stand-in for iTunesLib, the iTunes program reached through COM: a host program that is not
' rebuilt here. Creating the application always succeeds, and adding a file does nothing.

Namespace iTunesLib

    Public Class iTunesApp
        Public ReadOnly Property LibraryPlaylist As New Playlist
    End Class

    Public Class Playlist
        Public Sub AddFile(ByVal filePath As String)
        End Sub
    End Class

End Namespace
