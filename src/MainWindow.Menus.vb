' Provides the main window's menu, toolbar and link handlers, together with helpers for preview
' sizing, control locking, version checks, theme and auto-rotate settings, and dragging
' watermarks. Settings such as AutoRotate, Theme and CheckUpdates are read and written under one
' current-user registry key through GetRegValue and Main.SetRegValue. imgPreview.Tag holds the
' path of the previewed file, and handlers use it to decide whether a preview exists to reload or
' redraw. Drag state lives in DragInProgress, DragLabel and OriginalLabelMousePos, which
' Handle_MouseDown sets, Handle_MouseMove reads and Handle_MouseUp clears.
Imports Microsoft.Win32
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Drawing.Drawing2D
Imports uMark3.Landaren

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Sizes Viewbox1 to the preview image, shrinking it to the primary screen while keeping the
    ''' aspect ratio when either side is too big. Example: a 4000x2000 image on a 1920x1080 screen
    ''' has a ratio of 2.0, which is more than 1.78, so the width becomes 1920 and the height
    ''' 1920*2000/4000 = 960.
    ''' </summary>
    Private Sub SetHeightAndWidth()
        If imgPreview.Source.Width > Forms.Screen.PrimaryScreen.Bounds.Width Or imgPreview.Source.Height > Forms.Screen.PrimaryScreen.Bounds.Height Then
            ' A wider image than the screen is limited by width, and a taller one is limited by
            ' height.
            If imgPreview.Source.Width / imgPreview.Source.Height > Forms.Screen.PrimaryScreen.Bounds.Width / Forms.Screen.PrimaryScreen.Bounds.Height Then
                Viewbox1.Width = Forms.Screen.PrimaryScreen.Bounds.Width
                Viewbox1.Height = Viewbox1.Width * imgPreview.Source.Height / imgPreview.Source.Width
            Else
                Viewbox1.Height = Forms.Screen.PrimaryScreen.Bounds.Height
                Viewbox1.Width = Viewbox1.Height * imgPreview.Source.Width / imgPreview.Source.Height
            End If
            ' Fill stretches the image into the reduced box; the aspect ratio is still kept
            ' because the box was sized from it.
            Viewbox1.Stretch = Media.Stretch.Fill
        Else
            Viewbox1.Width = imgPreview.Source.Width
            Viewbox1.Height = imgPreview.Source.Height
            ' An image that fits is shown at its own pixel size, without scaling.
            Viewbox1.Stretch = Media.Stretch.None
        End If
    End Sub

    ''' <summary>
    ''' Removes a text watermark whose text is empty or only whitespace. Watermarks without a
    ''' LabelName, and those of other types, are left alone.
    ''' </summary>
    Private Sub RemoveEmptyWaterMarks(wmrk As Watermark)
        If wmrk.LabelName IsNot Nothing Then
            If wmrk.Type = WatermarkType.Text Then
                If String.IsNullOrEmpty(wmrk.Text.Trim) Then
                    RemoveWaterMark(wmrk)
                End If
            End If
        End If
    End Sub
    Private Sub mniExplorerContext_Checked(sender As Object, e As RoutedEventArgs) Handles mniExplorerContext.Checked
        Main.AddToExplorer()
    End Sub

    Private Sub mniExplorerContext_Unchecked(sender As Object, e As RoutedEventArgs) Handles mniExplorerContext.Unchecked
        Main.RemoveFromExplorer()
    End Sub

    ''' <summary>
    ''' Public entry point that brings the window forward and adds each given path in order. It then
    ''' selects the first image if the list has items but none is selected, so the preview has
    ''' something to show, and fits it to the screen.
    ''' </summary>
    Public Sub AddImages(ByVal Images() As String)
        ' Resets this Main flag before the batch of additions.
        Main.ImageAmountMsg = False
        ' A minimized window is restored first, because Show alone does not un-minimize it.
        If Me.WindowState = System.Windows.WindowState.Minimized Then
            Me.WindowState = System.Windows.WindowState.Normal
        End If
        Me.Show()
        For i As Integer = 0 To Images.Length - 1
            Me.AddImageToList(Images(i))
        Next
        If Me.lstImages.HasItems And Me.lstImages.SelectedIndex = -1 Then
            Me.lstImages.SelectedIndex = 0
        End If
        Me.FitScreen()
    End Sub

    Private Sub mnuImportSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuImportSettings.Click
        Main.ImportOldSettings()
    End Sub

    Private Sub mniAbout_Click(sender As Object, e As RoutedEventArgs) Handles mniAbout.Click
        Dim objAbout As New About
        objAbout.ShowDialog()
    End Sub
    ''' <summary>
    ''' The mode is checked again after the dialog closes, so the status label changes only if
    ''' registration switched the mode to Pro.
    ''' </summary>
    Private Sub mniRegister_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniRegister.Click
        Dim frm As New Key
        frm.ShowDialog()
        If Mode = "Pro" Then
            lblVersionStatus.Content = uMark3.General.Phrases("206")
        End If
    End Sub

    Private Sub mniContactUs_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniContactUs.Click
        Process.Start("http://www.vendor.example/Contact.aspx?s=uMark")
    End Sub

    Private Sub mnuTips_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuTips.Click
        Dim frm As New Tips()
        frm.ShowDialog()
    End Sub

    Private Sub mniVideoTutorials_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniVideoTutorials.Click
        Process.Start("http://www.vendor.example/Products/umark/Videos.aspx")
    End Sub

    Private Sub ScrollViewer1_PreviewMouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ScrollViewer1.PreviewMouseLeftButtonDown
    End Sub

    Private Sub ScrollViewer1_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ScrollViewer1.PreviewMouseLeftButtonUp, ScrollViewer1.MouseLeftButtonUp
    End Sub

    ''' <summary>
    ''' Locks the toolbar, the menus, the watermark list and both context menus, and shows a wait
    ''' cursor. EnableControls undoes exactly this set, so the two methods must be changed together.
    ''' </summary>
    Private Sub DisableControls()
        btnAddFolder.IsEnabled = False
        btnAddWatermark.IsEnabled = False
        btnDeleteWatermark.IsEnabled = False
        btnOpen.IsEnabled = False
        btnRemoveImage.IsEnabled = False
        btnFullSize.IsEnabled = False
        btnFitScreen.IsEnabled = False
        btnZoomIn.IsEnabled = False
        btnZoomOut.IsEnabled = False
        btnFullScreen.IsEnabled = False
        btnMoveUp.IsEnabled = False
        btnMoveDown.IsEnabled = False
        btnBatchSave.IsEnabled = False
        Me.Cursor = System.Windows.Input.Cursors.Wait
        mnuWatermark.IsEnabled = False
        mnuFile.IsEnabled = False
        lvWatermarks.IsEnabled = False
        lstImages.ContextMenu.IsEnabled = False
        lvWatermarks.ContextMenu.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Reverses DisableControls by re-enabling the same controls and restoring the arrow cursor.
    ''' </summary>
    Private Sub EnableControls()
        btnAddFolder.IsEnabled = True
        btnAddWatermark.IsEnabled = True
        btnDeleteWatermark.IsEnabled = True
        btnOpen.IsEnabled = True
        btnRemoveImage.IsEnabled = True
        btnFullSize.IsEnabled = True
        btnFitScreen.IsEnabled = True
        btnZoomIn.IsEnabled = True
        btnZoomOut.IsEnabled = True
        btnFullScreen.IsEnabled = True
        btnMoveUp.IsEnabled = True
        btnMoveDown.IsEnabled = True
        btnBatchSave.IsEnabled = True
        Me.Cursor = System.Windows.Input.Cursors.Arrow
        mnuWatermark.IsEnabled = True
        mnuFile.IsEnabled = True
        lvWatermarks.IsEnabled = True
        lstImages.ContextMenu.IsEnabled = True
        lvWatermarks.ContextMenu.IsEnabled = True
        ' Runs once a batch has finished.
        If mnuDeleteWatermarkAfterAdding.IsChecked Then RemoveAllWateMarks()
    End Sub

    Private Sub ScrollViewer1_PreviewMouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles ScrollViewer1.PreviewMouseMove
    End Sub


    Private Sub mniRemoveAllWatermarks_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniRemoveAllWatermarks.Click
        RemoveAllWateMarks()
    End Sub

    Private Sub mniRemoveSelectedWaterMark_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniRemoveSelectedWaterMark.Click
        RemoveSelectedWatermark()
    End Sub

    Private Sub mniRemoveSelectedImage_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniRemoveSelectedImage.Click
        RemoveSelectedImage()
    End Sub

    Private Sub mniRemoveAllImages_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniRemoveAllImages.Click
        RemoveAllImages()
    End Sub
    ''' <summary>
    ''' Clears the image list and the preview. Setting Tag to Nothing marks that no preview exists,
    ''' so the auto-rotate and simple-watermark handlers skip reloading.
    ''' </summary>
    Private Sub RemoveAllImages()
        lstImages.Items.Clear()
        imgPreview.Source = Nothing
        imgPreview.Tag = Nothing
        CanvasPreview.Visibility = Windows.Visibility.Hidden
        statusbarDetails.Content = General.Phrases("211")
        ' Watermark controls are refreshed for the empty list, and the view controls are disabled
        ' because no image is left to zoom or fit.
        EnableDisableWaterMarkControls()
        DisableViewControls()
    End Sub
    ''' <summary>
    ''' Disables only the zoom, fit and full-screen buttons; the list and menu controls keep their
    ''' state.
    ''' </summary>
    Private Sub DisableViewControls()
        btnFitScreen.IsEnabled = False
        btnFullSize.IsEnabled = False
        btnZoomIn.IsEnabled = False
        btnZoomOut.IsEnabled = False
        btnFullScreen.IsEnabled = False
    End Sub
    ''' <summary>
    ''' Shares RemoveSelectedWatermark with the other removal menu item.
    ''' </summary>
    Private Sub mniRemoveSelectedWaterMarks_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        RemoveSelectedWatermark()
    End Sub

    Private Sub mniHelpTopics_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniHelpTopics.Click
        ' The help file is looked up in the application folder under Languages, in the subfolder
        ' for the current language, so each language carries its own help file.
        Process.Start(AppDomain.CurrentDomain.BaseDirectory & "Languages\" & uMark3.General.Lang & "\uMark3.chm")
    End Sub
    ''' <summary>
    ''' Runs the version check synchronously and compares both versions as integers through
    ''' GetVersionValue. Any exception from the call or from parsing shows the message for phrase 11
    ''' instead.
    ''' </summary>
    Private Sub mnuCheckLatestVersion_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuCheckLatestVersion.Click
        Dim objUpdateCheck As New uMark3.Landaren.CheckUpdates
        Try
            Dim NewVersion As String = objUpdateCheck.GetLatestVersion("uMark Professional")
            ' Example: a reply of "3.12" gives 312, and "3.11" gives 311, so the user is offered
            ' the download page; a reply of "3.11" shows the phrase 28 message.
            If GetVersionValue(NewVersion) > GetVersionValue("3.11") Then
                If MsgBox(uMark3.General.Phrases("1"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    Process.Start("http://www.vendor.example/Downloads.aspx")
                End If
            Else
                MsgBox(uMark3.General.Phrases("28"), MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            MsgBox(uMark3.General.Phrases("11"), MsgBoxStyle.Exclamation)
        End Try
    End Sub
    Private Sub CheckUpdates_GetLatestVersionCompleted(sender As Object, e As GetLatestVersionCompletedEventArgs)
        ' The check at start speaks only of a newer version. A failed call or an unreadable
        ' version throws here and stays silent.
        Try
            If GetVersionValue(e.Result) > GetVersionValue("3.11") Then
                If MsgBox(uMark3.General.Phrases("1"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    Process.Start("http://www.vendor.example/Downloads.aspx")
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub mnuCheckForNewVersionOnStartup_Click(sender As Object, e As RoutedEventArgs)
        ' The checked state is stored as "1" or "0" and applies to later start-ups.
        Main.SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "CheckUpdates", If(mnuCheckForNewVersionOnStartup.IsChecked, "1", "0"))
    End Sub
    ''' <summary>
    ''' Turns "major.minor" into major*100 + minor, so "3.11" becomes 311 and "4" becomes 400. Only
    ''' the first two parts count, and a non-numeric part makes CInt throw, which the callers catch.
    ''' </summary>
    Private Function GetVersionValue(ByVal Str As String) As Integer
        Dim Strs As String() = Str.Split(".")
        If Strs.Length = 1 Then
            Return CInt(Strs(0)) * 100
        End If
        Return (CInt(Strs(0)) * 100) + CInt(Strs(1))
    End Function

    Private Sub mniSocialPage_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniSocialPage.Click
        Process.Start("https://social.example/watermarkapp")
    End Sub

    Private Sub imgSocialPage_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles imgSocialPage.MouseDown
        Process.Start("https://social.example/watermarkapp")
    End Sub

    Private Sub imgBlog_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles imgBlog.MouseDown
        Process.Start("http://www.vendor.example/Products/uMark/Blog/")
    End Sub

    Private Sub imgMicroblog_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles imgMicroblog.MouseDown
        Process.Start("https://microblog.example/watermarkapp")
    End Sub

    Private Sub imgCommunity_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles imgCommunity.MouseDown
        Process.Start("https://community.example/watermarkapp/posts")
    End Sub

    Private Sub mniHomepage_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniHomepage.Click
        Process.Start("http://www.vendor.example/Products/uMark/")
    End Sub

    Private Sub mniWatermarkingTips_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniWatermarkingTips.Click
        Process.Start("http://www.vendor.example/Products/uMark/Blog/")
    End Sub

    ''' <summary>
    ''' Shows the path stored in the clicked item's Tag; an item with no path shows nothing.
    ''' </summary>
    Private Sub ListBoxItem1_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim Path As String = CStr(CType(sender, ListBoxItem).Tag)
        If Not String.IsNullOrEmpty(Path) Then
            MsgBox(Path, MsgBoxStyle.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Restores settings before the window loads. Checking the controls here raises their Checked
    ''' handlers, and the IsLoaded guards in those handlers keep them from writing the registry or
    ''' reloading the preview at this stage.
    ''' </summary>
    Private Sub MainWindow_Initialized(sender As Object, e As System.EventArgs) Handles Me.Initialized
        SetLanguage()
        Dim AutoRotate As String = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "AutoRotate")
        ' A missing AutoRotate value is treated as on and written back as "1", so later starts
        ' find it set.
        If String.IsNullOrEmpty(AutoRotate) Or AutoRotate = "1" Then
            mniAutoRotateImages.IsChecked = True
            Main.SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "AutoRotate", "1")
        Else
            mniAutoRotateImages.IsChecked = False
        End If
        ' Checking the stored theme's button applies it through rbTheme_Checked.
        Select Case GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Theme")
            Case "Blue"
                rbBlueTheme.IsChecked = True
            Case "Black"
                rbBlackTheme.IsChecked = True
        End Select
    End Sub
    ''' <summary>
    ''' Any Tag other than Blue or Black falls back to the third brush. Because of the IsLoaded
    ''' check, a theme restored during start-up is applied but not written back to the registry.
    ''' </summary>
    Private Sub rbTheme_Checked(sender As Object, e As RoutedEventArgs) Handles rbSilverTheme.Checked, rbBlueTheme.Checked, rbBlackTheme.Checked
        ' The window and its main grid take DefaultBackgroundBrush as a DynamicResource, so
        ' replacing the resource recolours both. Each theme button's Tag holds its theme name.
        Dim Theme As String = CStr(CType(sender, RadioButton).Tag)
        Select Case Theme
            Case "Blue"
                Me.Resources("DefaultBackgroundBrush") = New SolidColorBrush(Color.FromRgb(&HC8, &HDA, &HF0))
            Case "Black"
                Me.Resources("DefaultBackgroundBrush") = New SolidColorBrush(Color.FromRgb(&H70, &H70, &H70))
            Case Else
                Me.Resources("DefaultBackgroundBrush") = New SolidColorBrush(Color.FromRgb(&HE8, &HE8, &HE8))
        End Select
        If IsLoaded Then Main.SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Theme", Theme)
    End Sub
    ''' <summary>
    ''' Each theme menu item's Icon is a theme RadioButton, and checking it runs rbTheme_Checked.
    ''' Menu and buttons therefore share one path for applying and saving the theme.
    ''' </summary>
    Private Sub mniTheme_Click(sender As Object, e As RoutedEventArgs) Handles mniSilverTheme.Click, mniBlueTheme.Click, mniBlackTheme.Click
        CType(CType(sender, MenuItem).Icon, RadioButton).IsChecked = True
    End Sub
    Private Sub mnuMakeSimpleWatermarks_Click(sender As Object, e As RoutedEventArgs) Handles mnuMakeSimpleWatermarks.Click
        ' The watermarks are redrawn with or without macro expansion.
        If imgPreview.Tag IsNot Nothing Then RefreshWatermarks()
    End Sub
    ''' <summary>
    ''' In Free mode the language dialog is replaced by the Pro limitation notice.
    ''' </summary>
    Private Sub mniLanguage_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniLanguage.Click
        If Not Mode = "Free" Then
            Dim objLang As New SetLanguage
            objLang.ShowDialog()
        Else
            Main.ProFeatureLimitation("Language Selection is available only for Pro mode of uMark")
        End If
    End Sub
    ''' <summary>
    ''' Starts a drag only for watermarks that are tiled in neither direction. The press point is
    ''' recorded relative to the label, and the mouse is captured so moves and the release still
    ''' reach this label when the pointer leaves it.
    ''' </summary>
    Private Sub Handle_MouseDown(ByVal sender As [Object], ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim clickedLabel As Label = CType(sender, Label)
        Dim wmark As Watermark = clickedLabel.Tag
        If wmark.HorizontalTiling = False And wmark.VerticalTiling = False Then
            OriginalLabelMousePos = e.GetPosition(clickedLabel)
            DragLabel = clickedLabel
            DragInProgress = True
            Mouse.Capture(clickedLabel)
        End If
    End Sub
    ''' <summary>
    ''' Ends the drag by releasing capture and clearing the shared drag state; a release without a
    ''' drag does nothing.
    ''' </summary>
    Private Sub Handle_MouseUp(ByVal sender As [Object], ByVal e As System.Windows.Input.MouseButtonEventArgs)

        If DragInProgress Then
            DragLabel.ReleaseMouseCapture()
            DragInProgress = False
            DragLabel = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Places the label so that the point first grabbed stays under the pointer: canvas position
    ''' minus grab offset. Example: grabbed at (10,5) within the label, pointer at (110,65) on the
    ''' canvas gives a margin of (100,60).
    ''' </summary>
    Private Sub Handle_MouseMove(ByVal sender As [Object], ByVal e As System.Windows.Input.MouseEventArgs)
        If DragInProgress Then
            Dim currentMousePos As System.Windows.Point = e.GetPosition(CanvasPreview)
            Dim mouseDeltaX As Double = currentMousePos.X - OriginalLabelMousePos.X
            Dim mouseDeltaY As Double = currentMousePos.Y - OriginalLabelMousePos.Y
            ' Left and top alignment make the margin an offset from the canvas's top-left corner.
            DragLabel.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
            DragLabel.VerticalAlignment = System.Windows.VerticalAlignment.Top
            DragLabel.Margin = New System.Windows.Thickness(mouseDeltaX, _
                mouseDeltaY, 0, 0)
            ' The watermark switches to a custom position and stores the rounded offsets, keeping
            ' its model in line with what is shown.
            With CType(DragLabel.Tag, Watermark)
                .Position = WatermarkPosition.Custom
                .CustomPositionLeft = CInt(mouseDeltaX)
                .CustomPositionTop = CInt(mouseDeltaY)
            End With
        End If
    End Sub
    ''' <summary>
    ''' In Free mode the result is False when the list holds 50 images; any other mode allows the
    ''' addition.
    ''' </summary>
    Public Function CheckToAddImage() As Boolean
        Dim Result As Boolean = True
        If Main.Mode = "Free" Then
            If lstImages.Items.Count = 50 Then
                Result = False
            End If
        End If
        Return Result
    End Function
    ''' <summary>
    ''' In Free mode the result is False when two watermarks are in the list; any other mode allows
    ''' the addition.
    ''' </summary>
    Public Function CheckToAddWatermark() As Boolean
        Dim Result As Boolean = True
        If Main.Mode = "Free" Then
            If lvWatermarks.Items.Count = 2 Then
                Result = False
            End If
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Maps the EXIF Orientation value to a WPF rotation: 3 is upside down, 6 needs a quarter turn
    ''' clockwise, and 8 needs three quarter turns. Every other value, including the mirrored
    ''' orientations, gives no rotation.
    ''' </summary>
    Public Function GetRotationFromOrientation(ByVal orientation As Integer) As System.Windows.Media.Imaging.Rotation
        Select Case orientation
            Case 3
                Return System.Windows.Media.Imaging.Rotation.Rotate180
            Case 6
                Return System.Windows.Media.Imaging.Rotation.Rotate90
            Case 8
                Return System.Windows.Media.Imaging.Rotation.Rotate270
            Case Else
                Return System.Windows.Media.Imaging.Rotation.Rotate0
        End Select
    End Function
    ''' <summary>
    ''' Saves the setting and reloads the current preview, rotated by its EXIF orientation tag
    ''' (274).
    ''' </summary>
    Private Sub mniAutoRotateImages_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniAutoRotateImages.Checked
        If Not IsLoaded Then Return
        Main.SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "AutoRotate", "1")
        If imgPreview.Tag IsNot Nothing Then
            Dim ImgFile As String = CStr(imgPreview.Tag)
            Dim bmp As New System.Windows.Media.Imaging.BitmapImage
            ' Rotation has to be set between BeginInit and EndInit, which is why the object
            ' initializer form is not used here.
            bmp.BeginInit()
            Dim EXIFOrientation As Object = uMark3.General.GetEXIFValue(274, ImgFile)
            ' "%" and "#" are escaped so the file URI reads them as part of the path, not as an
            ' escape sequence or a fragment. "%" is replaced first so the "%" in "%23" is not
            ' escaped again.
            bmp.UriSource = New Uri("file://" & ImgFile.Replace("%", "%25").Replace("#", "%23"))
            ' Rotation is applied only when the lookup yields a value.
            If EXIFOrientation.ToString <> "" Then
                bmp.Rotation = GetRotationFromOrientation(CInt(EXIFOrientation))
            End If
            bmp.EndInit()
            imgPreview.Source = bmp
        End If
    End Sub
    ''' <summary>
    ''' Saves the setting and reloads the current preview in its stored orientation, ignoring EXIF
    ''' data.
    ''' </summary>
    Private Sub mniAutoRotateImages_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniAutoRotateImages.Unchecked
        If Not IsLoaded Then Return
        Main.SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "AutoRotate", "0")
        If imgPreview.Tag IsNot Nothing Then
            Dim ImgFile As String = CStr(imgPreview.Tag)
            Dim bmp As New System.Windows.Media.Imaging.BitmapImage(New Uri("file://" & ImgFile.Replace("%", "%25").Replace("#", "%23")))
            imgPreview.Source = bmp
        End If
    End Sub

End Class
