''' <summary>
''' Closes itself on the Escape key or on any mouse button press.
''' </summary>
Public Class FullScreen

    Private Sub FullScreen_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then Close()
    End Sub

    Private Sub FullScreen_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        Close()
    End Sub

End Class
