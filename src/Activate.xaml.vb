Public Class Activate
    ''' <summary>
    ''' The serial the user typed, read by the caller after ShowDialog.
    ''' </summary>
    Public Serial As String = ""

    Private Sub ActivateBt_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ActivateBt.Click
        Serial = SerialTB.Text
        Close()
    End Sub
End Class
