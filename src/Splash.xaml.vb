' Splash window that closes itself when the user presses a key or releases a mouse button, whether
' the input reaches the image or the window.
Imports System.Windows

Public Class MySplash

    Private Sub Image1_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Image1.KeyDown
        Me.Close()
    End Sub

    Private Sub Image1_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Image1.MouseUp
        Me.Close()
    End Sub

    ''' <summary>
    ''' Window-level handlers close on release, while the image closes on key press.
    ''' </summary>
    Private Sub MySplash_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyUp
        Me.Close()
    End Sub

    Private Sub MySplash_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseUp
        Me.Close()
    End Sub
End Class
