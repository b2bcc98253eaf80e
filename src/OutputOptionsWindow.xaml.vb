Imports System.Windows.Controls

''' <summary>
''' One window, reused for every batch, so the controls keep their values between batches.
''' </summary>
Public Class OutputOptionsWindow
    Public Proceed As Boolean
    Public OutputFormat As New OutputOptions

    Private Shared _Instance As OutputOptionsWindow

    Public Shared ReadOnly Property Instance() As OutputOptionsWindow
        Get
            If _Instance Is Nothing Then
                _Instance = New OutputOptionsWindow
                ' Owned by the main window, so it is closed together with it.
                _Instance.Owner = Application.Current.MainWindow
            End If
            Return _Instance
        End Get
    End Property

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBrowse.Click
        Using dlg As New System.Windows.Forms.FolderBrowserDialog
            dlg.SelectedPath = txtOutputPath.Text
            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then txtOutputPath.Text = dlg.SelectedPath
        End Using
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        If txtOutputPath.Text.Trim = "" Then
            MsgBox(General.Phrases("210"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim Options As New OutputOptions
        Options.OutputFormat = CStr(CType(cmbFormat.SelectedItem, ComboBoxItem).Content)
        Options.jpegQuality = sldQuality.Value
        Options.ResizeImage = chkResize.IsChecked
        Options.ResizeFormat = If(rbAbsolute.IsChecked, OutputOptions.ResizeType.Absolute, OutputOptions.ResizeType.Precentage)
        ' A number that does not parse leaves 0.
        Integer.TryParse(txtWidth.Text, Options.ResizeWidth)
        Integer.TryParse(txtHeight.Text, Options.ResizeHeight)
        Options.AspectRatio = chkAspectRatio.IsChecked
        Options.DontEnlargeSmallImage = chkDontEnlarge.IsChecked
        Options.Rename = chkRename.IsChecked
        Options.RenameFormat = txtRenameFormat.Text
        Options.OutputPath = txtOutputPath.Text.Trim

        OutputFormat = Options
        Proceed = True
        Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Hide()
    End Sub

    ' Closing hides the window instead, so ShowDialog can show it again for the next batch.
    Private Sub OutputOptionsWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Hide()
    End Sub
End Class
