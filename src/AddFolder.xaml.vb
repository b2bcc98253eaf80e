''' <summary>
''' Collects a folder, a set of image extensions and a subfolder choice, and returns them through
''' public fields. The caller should read Directory, ExtensionList and IncludeSubdirectories only
''' after ShowDialog returns True, because they stay unset when the dialog is cancelled or the
''' folder check fails.
''' </summary>
Public Class AddFolder

    Public Directory As String
    Public ExtensionList As String
    Public IncludeSubdirectories As Boolean

    Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowse.Click
        Using fbd As New System.Windows.Forms.FolderBrowserDialog
            ' The typed path seeds the browser, and cancelling leaves the text box unchanged.
            fbd.SelectedPath = txtFolder.Text
            If fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then txtFolder.Text = fbd.SelectedPath
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Nothing is stored and the dialog stays open until the folder exists.
        If Not IO.Directory.Exists(txtFolder.Text) Then
            MsgBox(General.Phrases("209"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' Lower-case extensions with their dot, as AddImagesfromFolder compares them.
        Dim Extensions As New List(Of String)
        If chkBMP.IsChecked Then Extensions.Add(".bmp")
        If chkGIF.IsChecked Then Extensions.Add(".gif")
        If chkJPG.IsChecked Then Extensions.AddRange({".jpg", ".jpeg"})
        If chkPNG.IsChecked Then Extensions.Add(".png")
        If chkTIFF.IsChecked Then Extensions.AddRange({".tif", ".tiff"})

        Directory = txtFolder.Text
        ExtensionList = String.Join(";", Extensions)
        ' IsChecked is a nullable Boolean, so an indeterminate box converts to False.
        IncludeSubdirectories = chkSubfolders.IsChecked
        DialogResult = True
    End Sub

End Class
