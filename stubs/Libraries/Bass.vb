' Stand-in for Un4seen.Bass (the BASS audio playback library and its .NET wrapper), which no
' registry serves. It plays no sound: it only hands out channel handles for files that exist, so
' the program's preview and play buttons run.

Namespace Un4seen.Bass

    Public Enum BASSInit
        BASS_DEVICE_DEFAULT = 0
    End Enum

    Public Enum BASSFlag
        BASS_DEFAULT = 0
    End Enum

    Public Class BassNet
        Public Shared Sub Registration(ByVal email As String, ByVal registrationKey As String)
        End Sub
    End Class

    Public Class Bass
        Private Shared lastHandle As Integer = 0

        Public Shared Function BASS_Init(ByVal device As Integer, ByVal freq As Integer, ByVal flags As BASSInit, ByVal win As IntPtr) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Gives a new handle for a file that exists, and 0 (no channel) otherwise.
        ''' </summary>
        Public Shared Function BASS_StreamCreateFile(ByVal file As String, ByVal offset As Long, ByVal length As Long, ByVal flags As BASSFlag) As Integer
            If Not System.IO.File.Exists(file) Then Return 0
            Return System.Threading.Interlocked.Increment(lastHandle)
        End Function

        Public Shared Function BASS_ChannelPlay(ByVal handle As Integer, ByVal restart As Boolean) As Boolean
            Return handle <> 0
        End Function

        Public Shared Function BASS_ChannelStop(ByVal handle As Integer) As Boolean
            Return handle <> 0
        End Function

        Public Shared Function BASS_StreamFree(ByVal handle As Integer) As Boolean
            Return handle <> 0
        End Function
    End Class

End Namespace
