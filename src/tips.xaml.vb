Imports System.Windows.Threading
Imports Microsoft.Win32
Imports uMark3.Main

Public Class Tips

    Private Sub Tips_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'set whether it starts up automatically
        If GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Tips") = "1" Then
            chkStartup.IsChecked = True
        Else
            chkStartup.IsChecked = False
        End If

        'read the tips
        If htTips.Count = 0 Then
            ReadTips()
        End If

        ShowNextTip()
    End Sub

    Private Sub SetLanguage()
        ' English keeps the XAML text, and other languages overwrite it from Phrases.
        If Lang <> "en" Then
            Title = Phrases("38") 'Tips
            lblTips.Content = Phrases("186") 'Got a Tip for Us?
            chkStartup.Content = Phrases("146") 'Show tips on startup
            lblNextTip.Content = Phrases("147") 'Next Tip
            lblOK.Content = Phrases("99") 'OK
        End If
    End Sub

    Private Sub ShowNextTip()

        CurrentTip += 1
        ' CurrentTip is raised before use and wraps to 0 once it reaches the tip count, so it
        ' never indexes past the end.
        If CurrentTip = htTips.Count Then CurrentTip = 0

        ' TipOrder maps the display position to a tip key, and htTips is keyed by that number as a
        ' string.
        txtTip.Text = htTips(TipOrder(CurrentTip).ToString)

    End Sub

    Private Sub chkStartup_Checked(sender As Object, e As RoutedEventArgs) Handles chkStartup.Checked
        SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Tips", "1")
    End Sub

    Private Sub chkStartup_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkStartup.Unchecked
        SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Tips", "2")
    End Sub

    Private Sub btnNextTip_Click(sender As Object, e As RoutedEventArgs) Handles btnNextTip.Click
        ShowNextTip()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Close()
    End Sub

End Class
