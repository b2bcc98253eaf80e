' Main window code-behind for an image watermarking tool: it sets up the window on load, fills the
' image list from a file dialog, and clears temporary files on close. Loading reads several
' per-user registry values to set menu check states and decide which optional steps run: the tips
' dialog and a background update check. It also sets the initial position of the shared watermark
' settings window. The Mode value on Main decides between a licensed layout and a free layout
' marked by an extra label on the preview canvas. SetLanguage swaps the XAML captions for entries
' of General.Phrases when the language is not English.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.IO
Imports System.Windows.Markup
Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private DragInProgress As Boolean
    Private DragLabel As Label
    Private OriginalLabelMousePos As Windows.Point
    Public LoadedSettings As New List(Of String)
    Private OutputFormat As New OutputOptions
    Dim FailedImages As Integer
    Dim SuccessiveFailed As Integer
    Dim SaveError As String


    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Closing the main window ends the whole application, after first emptying the temporary
    ''' working folder.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        ' The folder path ends in a backslash. Only files directly inside it are deleted;
        ' subfolders and the folder itself remain.
        Dim TempPath As String = Environment.GetEnvironmentVariable("temp") & "\uMark\"
        If Directory.Exists(TempPath) Then
            For Each IU As FileInfo In New DirectoryInfo(TempPath).GetFiles
                IU.Delete()
            Next
        End If
        ' Shutdown ends the application even while other windows, such as the settings window
        ' instance, are still open.
        Application.Current.Shutdown()

    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' With an empty image list, the settings window is placed 620 units left of the primary
        ' screen's right edge and 30 from the top. For example, on a screen 1920 units wide, Left
        ' becomes 1300. The view and zoom buttons stay disabled until there is an image to show,
        ' and fit-to-screen becomes the starting view.
        If lstImages.Items.Count = 0 Then
            General.SettingsWindowLeft = SystemParameters.PrimaryScreenWidth - 620
            General.SettingsWindowTop = 30
            WatermarkSettingsWindow.Instance.Left = General.SettingsWindowLeft
            WatermarkSettingsWindow.Instance.Top = General.SettingsWindowTop
            btnFitScreen.IsEnabled = False
            btnFullSize.IsEnabled = False
            btnZoomIn.IsEnabled = False
            btnZoomOut.IsEnabled = False
            btnFullScreen.IsEnabled = False
            FitScreenMode = True
            EnableDisableWaterMarkControls()
        End If
        EnableDisableWaterMarkControls()
        General.InitializeExifTags()

        ' The stored value is compared as text, so only the string "1" checks the menu item; any
        ' other result leaves it unchecked.
        Dim AddToExplorer As String = GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Add")
        If AddToExplorer = "1" Then
            Me.mniExplorerContext.IsChecked = True
        Else
            Me.mniExplorerContext.IsChecked = False
        End If
        ' "Pro" hides the register menu item, and "Free" adds a label with the free-mode phrase to
        ' the preview canvas. Any other Mode value does neither.
        If Main.Mode = "Pro" Then
            mniRegister.Visibility = Windows.Visibility.Collapsed
        ElseIf Main.Mode = "Free" Then
            Dim LB As New Label
            LB.Name = "TrialWatermark"
            LB.Content = General.Phrases("205")
            LB.HorizontalAlignment = Windows.HorizontalAlignment.Right
            LB.VerticalAlignment = Windows.VerticalAlignment.Bottom
            CanvasPreview.Children.Add(LB)
        End If


        General.DoEvents()
        ' On first run, explorer integration is offered first. The code then reads an install path
        ' from a different registry key than the one used elsewhere here, and offers the import
        ' only when that path has a Settings subfolder.
        If Main.FirstRun Then
            If MsgBox(General.Phrases("172"), MsgBoxStyle.Question + vbYesNo) = vbYes Then
                Main.AddToExplorer()
            End If
            Dim InstallDir As String = GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark Pro", "InstallPath")
            If Not String.IsNullOrEmpty(InstallDir) Then
                InstallDir = InstallDir & "\Settings"
                If Directory.Exists(InstallDir) Then
                    If MsgBox(General.Phrases("171"), MsgBoxStyle.Question + vbYesNo) = vbYes Then
                        Main.ImportOldSettings()
                    End If

                End If
            End If
        End If
        ' Every mode other than "Free" gets the second status phrase.
        If Main.Mode = "Free" Then
            lblVersionStatus.Content = General.Phrases("205")
        Else
            lblVersionStatus.Content = General.Phrases("206")
        End If

        ' ShowDialog blocks, so the update check below starts only after the tips dialog is
        ' closed.
        Dim TipsDialog As String = GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Tips")
        If TipsDialog = "1" Then
            Dim tips As New Tips
            tips.ShowDialog()
        End If

        ' Nothing stored counts as on, as the menu item's XAML shows. The answer arrives on this
        ' thread through GetLatestVersionCompleted.
        If GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark Pro3", "CheckUpdates") = "0" Then
            mnuCheckForNewVersionOnStartup.IsChecked = False
        Else
            Dim objUpdateCheck As New uMark3.Landaren.CheckUpdates
            AddHandler objUpdateCheck.GetLatestVersionCompleted, AddressOf CheckUpdates_GetLatestVersionCompleted
            objUpdateCheck.GetLatestVersionAsync("uMark Professional")
        End If

    End Sub

    ''' <summary>
    ''' For English the captions defined in XAML are kept as they are. Every other language replaces
    ''' menu headers, labels and tooltips with entries of General.Phrases.
    ''' </summary>
    Private Sub SetLanguage()
        If General.Lang <> "en" Then

            Me.mnuFile.Header = General.Phrases("20")
            Me.mnuWatermark.Header = General.Phrases("46")
            Me.mniOptions.Header = General.Phrases("49")
            Me.mniHelp.Header = General.Phrases("23")
            Me.mniOpenImages.Header = General.Phrases("7")
            Me.mniAddFolder.Header = General.Phrases("5")
            Me.mnuStartWatermarking.Header = General.Phrases("40")
            Me.mniExit.Header = General.Phrases("19")
            Me.mniAddTextWatermark2.Header = General.Phrases("9")
            Me.mniAddImageWatermark2.Header = General.Phrases("6")
            Me.mniLoadWatermarks.Header = General.Phrases("8")
            Me.mniDeleteWatermark.Header = General.Phrases("35")
            Me.mniMoveUp.Header = General.Phrases("27")
            Me.mniMoveDown.Header = General.Phrases("26")
            Me.mniSaveWatermarks.Header = General.Phrases("36")
            Me.mnuImportSettings.Header = General.Phrases("25")
            Me.mniExplorerContext.Header = General.Phrases("39")
            Me.mniLanguage.Header = General.Phrases("50")
            Me.mniHelpTopics.Header = General.Phrases("24")
            Me.mniVideoTutorials.Header = General.Phrases("43")
            Me.mniContactUs.Header = General.Phrases("13")
            Me.mnuTips.Header = General.Phrases("38")
            Me.mniRegister.Header = General.Phrases("31")
            Me.mnuCheckLatestVersion.Header = General.Phrases("12")
            Me.mniAbout.Header = General.Phrases("3")
            Me.mniSocialPage.Header = General.Phrases("42")
            Me.mniWatermarkingTips.Header = General.Phrases("44")
            Me.mniAutoRotateImages.Header = General.Phrases("227")

            Me.lblActualSize.Content = General.Phrases("4")
            Me.lblFitScreen.Content = General.Phrases("21")
            Me.lblZoomIn.Content = General.Phrases("47")
            Me.lblZoomOut.Content = General.Phrases("48")
            Me.lblFullScreen.Content = General.Phrases("22")
            Me.imgSocialPage.ToolTip = General.Phrases("42")
            Me.imgBlog.ToolTip = General.Phrases("45")


            ' Context menu items are reached by position, so changing the order of items in the
            ' XAML resource changes which caption each gets. Items 3, 6 and 9 are skipped. Each
            ' index used must hold a MenuItem, or CType throws InvalidCastException.
            With CType(Me.Resources("WaterMarkContextMenu"), ContextMenu)
                CType(.Items(0), System.Windows.Controls.MenuItem).Header() = General.Phrases("9")
                CType(.Items(1), System.Windows.Controls.MenuItem).Header() = General.Phrases("6")
                CType(.Items(2), System.Windows.Controls.MenuItem).Header() = General.Phrases("8")
                CType(.Items(4), System.Windows.Controls.MenuItem).Header() = General.Phrases("35")
                CType(.Items(5), System.Windows.Controls.MenuItem).Header() = General.Phrases("33")
                CType(.Items(7), System.Windows.Controls.MenuItem).Header() = General.Phrases("27")
                CType(.Items(8), System.Windows.Controls.MenuItem).Header() = General.Phrases("26")
                CType(.Items(10), System.Windows.Controls.MenuItem).Header() = General.Phrases("36")
            End With
            ' In the image context menu, the first four positions are all set and must all be
            ' MenuItem objects.
            With CType(Me.Resources("ImageContextMenu"), ContextMenu)
                CType(.Items(0), System.Windows.Controls.MenuItem).Header() = General.Phrases("7")
                CType(.Items(1), System.Windows.Controls.MenuItem).Header() = General.Phrases("5")
                CType(.Items(2), System.Windows.Controls.MenuItem).Header() = General.Phrases("34")
                CType(.Items(3), System.Windows.Controls.MenuItem).Header() = General.Phrases("32")
            End With
            ' These are the items and labels placed directly in the window, as opposed to the
            ' shared resource menus above, so they are set by name.
            Me.mniActualSize.Header() = General.Phrases("4")
            Me.mniFitScreen.Header() = General.Phrases("21")
            Me.mniZoomIn.Header() = General.Phrases("47")
            Me.mniZoomout.Header() = General.Phrases("48")
            Me.mniFullScreen.Header() = General.Phrases("22")
            Me.lblAddImages.Content = General.Phrases("7")
            Me.lblAddFolder.Content = General.Phrases("5")
            Me.mniRemoveSelectedImage.Header() = General.Phrases("34")
            Me.mniRemoveAllImages.Header() = General.Phrases("32")
            Me.lblAddWatermark.Content = General.Phrases("10")
            Me.mniAddTextWatermark.Header() = General.Phrases("9")
            Me.mniAddImageWatermark.Header() = General.Phrases("6")
            Me.mniAddSavedWatermark.Header() = General.Phrases("8")
            Me.btnMoveUp.ToolTip() = General.Phrases("27")
            Me.btnMoveDown.ToolTip() = General.Phrases("26")
            Me.btnSaveWatermark.ToolTip() = General.Phrases("36")
            Me.mniRemoveSelectedWaterMark.Header() = General.Phrases("35")
            Me.mniRemoveAllWatermarks.Header() = General.Phrases("33")
            Me.lblStart.Content = General.Phrases("40")
        End If

    End Sub

    ''' <summary>
    ''' Main.ImageAmountMsg is cleared before each new batch of files is added.
    ''' </summary>
    Private Sub btnOpen_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOpen.Click
        Main.ImageAmountMsg = False
        Dim openFileDialog As New Microsoft.Win32.OpenFileDialog
        ' The first filter entry combines every supported extension, so it is the one selected
        ' when the dialog opens. The later entries narrow the view to a single format.
        openFileDialog.Filter = "Images|*.jpg; *.jpeg; *.bmp; *.png; *.gif; *.tif; *.tiff"
        openFileDialog.Filter += "|BMP Images|*.bmp"
        openFileDialog.Filter += "|GIF Images|*.gif"
        openFileDialog.Filter += "|JPG Images|*.jpg; *.jpeg"
        openFileDialog.Filter += "|PNG Images|*.png"
        openFileDialog.Filter += "|TIFF Images|*.tif; *.tiff"
        openFileDialog.Multiselect = True

        ' The folder stored after the previous successful pick becomes the starting folder. When
        ' nothing is stored, the dialog picks its own default.
        Dim LastUsedFolder As String = GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark Pro3", "LastImagesPath")
        If Not String.IsNullOrEmpty(LastUsedFolder) Then
            openFileDialog.InitialDirectory = LastUsedFolder
        End If
        Dim LastImage As String = ""
        ' Cancelling the dialog adds nothing and leaves the stored folder unchanged.
        If openFileDialog.ShowDialog() = True Then
            ' Each chosen path goes through AddImageToList in the order the dialog returns them.
            ' LastImage keeps the final one so its folder can be remembered.
            For Each image As String In openFileDialog.FileNames
                AddImageToList(image)
                LastImage = image
            Next
            ' The folder of the last added file is written back, so the next dialog opens there.
            Main.SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark Pro3", "LastImagesPath", IO.Path.GetDirectoryName(LastImage))
            ' The first image is selected only when nothing is selected yet, so an existing
            ' selection survives adding more files.
            If lstImages.HasItems = True And lstImages.SelectedIndex = -1 Then
                lstImages.SelectedIndex = 0
            End If
        End If
    End Sub

End Class
