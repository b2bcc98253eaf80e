Imports System.Reflection

Public Class About

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The name and version come from the running assembly's metadata, so they always match the
        ' build.
        Dim Name As AssemblyName = Assembly.GetExecutingAssembly().GetName()
        lblName.Content = Name.Name
        lblVersion.Content = "Version " & Name.Version.ToString
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Close()
    End Sub

End Class
