Namespace Landaren

    Public Class Key

        Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
            ' Main.CheckKey asks the licence service and, only when it accepts, stores the key
            ' and switches to Pro.
            If Main.CheckKey(txtKey.Text) Then
                MsgBox(General.Phrases("208"), MsgBoxStyle.Information)
                DialogResult = True
            Else
                MsgBox(General.Phrases("207"), MsgBoxStyle.Exclamation)
            End If
        End Sub

    End Class

End Namespace
