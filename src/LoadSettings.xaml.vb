Public Class LoadSettings

    Public Setting As String

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' A missing folder leaves the list empty.
        If IO.Directory.Exists(Main.SettingsDir) Then
            For Each SettingFile As String In IO.Directory.GetFiles(Main.SettingsDir, "*.ucs")
                lstSettings.Items.Add(IO.Path.GetFileNameWithoutExtension(SettingFile))
            Next
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click, lstSettings.MouseDoubleClick
        If lstSettings.SelectedIndex > -1 Then
            ' The name without ".ucs"; the caller adds SettingsDir and the extension.
            Setting = CStr(lstSettings.SelectedItem)
            DialogResult = True
        End If
    End Sub

End Class
