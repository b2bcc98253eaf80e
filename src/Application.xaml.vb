Imports Microsoft.Win32

Class Application

    ''' <summary>
    ''' Language, edition and first run are settled before the main window exists, since its
    ''' Initialized and Loaded handlers read all three. Main's members are named unqualified here,
    ''' since Main in this class is the generated entry point.
    ''' </summary>
    Private Sub Application_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        General.Lang = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Lang")
        If String.IsNullOrEmpty(General.Lang) Then General.Lang = "en"
        General.LoadPhrases()

        Dim StoredKey As String = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Key")
        If Not String.IsNullOrEmpty(StoredKey) Then CheckKey(StoredKey)

        FirstRun = String.IsNullOrEmpty(GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "FirstRun"))
        SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "FirstRun", "0")

        Dim Window As New MainWindow
        Window.Show()
        ' The Explorer entry passes the image path as the argument.
        If e.Args.Length > 0 Then Window.AddImages(e.Args)
    End Sub

End Class
