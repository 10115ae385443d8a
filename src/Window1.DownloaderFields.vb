' Holds the state of each download in the nested segmented-download class: an identifier, progress
' and status flags, two folder paths and an ID3 tag object.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Imports System.Web.Script.Serialization
Imports HundredMilesSoftware
Imports System.Windows.Threading

Partial Public Class Window1
    Inherits Window

    '////////////////////////////////////FOR VIDEO DOWNLOADER/////////////////////////////////////

    Partial Class DownloadSegmentedClass
        ''' <summary>
        ''' These fields have no As clause, so they are typed Object.
        ''' </summary>
        Public Serial = ""
        Public Percent = 0
        Public isComplete = False
        Public isDownloading = False
        Public Success = True
        Public prog_dir = AppDomain.CurrentDomain.BaseDirectory
        ''' <summary>
        ''' Ends with a backslash, so a file name can be appended directly.
        ''' </summary>
        Public data_dir = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MelraRo\"

        Public m_UltraID3 As New UltraID3Lib.UltraID3()
    End Class

End Class
