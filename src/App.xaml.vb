''' <summary>
''' Shows a splash window when the WPF application starts, stores it in the application-wide
''' properties, and exposes metadata about the running assembly.
''' </summary>
Public Class Application
    Public mySplashWin As New MySplash

    Private Sub Application_Startup(sender As Object, e As System.Windows.StartupEventArgs) Handles Me.Startup
        ' Regular splash screen

        Me.mySplashWin.Show()
        ' Storing the window here lets other code fetch it by this key.
        Current.Properties("mySplashName") = Me.mySplashWin
    End Sub

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()>
        Get
            ' Builds a new AssemblyInfo on every read.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
