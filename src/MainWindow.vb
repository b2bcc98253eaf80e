' Drives the main window of an image watermarking tool. Dropped files are filtered by extension
' and listed in lstImages, and the selected one is loaded into imgPreview, with optional
' EXIF-based rotation. Each watermark exists twice: as a ListViewItem in lvWatermarks whose Tag
' holds the Watermark, and as a Label on CanvasPreview whose Name is the watermark's LabelName.
' MakeWatermark rebuilds that label's content from the Watermark's settings. Selecting an image
' must set ImagePixelWidth and ImagePixelHeight before RefreshWatermarks runs, while FitScreenMode
' remembers which view mode to reapply afterwards.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Imaging

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Only ever incremented, so each watermark added during this window's life gets a distinct
    ''' LabelName (WMark1, WMark2, ...), even after others are removed.
    ''' </summary>
    Private WMarkCount As Integer
    ''' <summary>
    ''' Pixel size of the previewed image, set on each selection; MakeWatermark reads the height
    ''' when it computes relatively sized fonts.
    ''' </summary>
    Public ImagePixelWidth As Integer
    Public ImagePixelHeight As Integer
    ''' <summary>
    ''' True after FitScreen and False after FullSize; reapplied when a new image is selected or the
    ''' window state changes. The zoom buttons do not change it.
    ''' </summary>
    Private FitScreenMode As Boolean
    ''' <summary>
    ''' While True, selection changes and both view-mode switches return at once without touching
    ''' the preview.
    ''' </summary>
    Private WaterMarkInProgress As Boolean


    ''' <summary>
    ''' Adds a path to lstImages unless it is already listed. Each entry is a horizontal StackPanel
    ''' whose child 1 is a Label holding the full path, and other methods read the path back from
    ''' that exact position.
    ''' </summary>
    Private Sub AddImageToList(ImgPath As String)
        Dim ImageExists As Boolean = False

        ' Without registration in Free mode, the list is capped at 50 entries. The check is for
        ' exactly 50, so the 51st file reaches this branch. The message shows only while
        ' ImageAmountMsg is False; once it is True, further files are skipped without a message
        ' until Window_Drop resets the flag.
        If Not Main.IsRegistered AndAlso Main.Mode = "Free" AndAlso lstImages.Items.Count = 50 Then
            If Main.ImageAmountMsg = False Then
                Main.ProFeatureLimitation(General.Phrases("195"))
                Main.ImageAmountMsg = True
                Exit Sub
            End If
        Else

            'First we check if the image is already in the images list. If it is we ignore it.

            If lstImages.Items.Count > 0 Then
                Dim origItm As String
                Dim origStackpanel As StackPanel
                ' A duplicate is detected by comparing each entry's stored path with ImgPath,
                ' stopping at the first match.
                For i As Integer = 0 To lstImages.Items.Count - 1
                    origStackpanel = lstImages.Items(i).content
                    origItm = CType(origStackpanel.Children.Item(1), Label).Content
                    If origItm = ImgPath Then
                        ImageExists = True
                        Exit For
                    End If
                Next
            End If

            'If this image was not already in the list we add it.

            If ImageExists = False Then
                CanvasPreview.Visibility = Visibility.Visible

                Dim myStackPanel As New StackPanel
                Dim fileNameImage As New Image
                Dim fileNameLabel As New Label
                Dim objLBI As New ListBoxItem

                myStackPanel.Orientation = Orientation.Horizontal

                ' Relative URI to an icon resource compiled into the application.
                Dim Iconuri As New Uri("/uMark3;component/Images/uMark16.png", UriKind.Relative)

                'Create taskbar-like items
                fileNameLabel.Content = ImgPath
                fileNameImage.Source = New BitmapImage(Iconuri)
                fileNameImage.Width = 16
                fileNameImage.Height = 16
                fileNameLabel.Padding = New Thickness(0)
                fileNameLabel.Margin = New Thickness(4, 0, 0, 0)
                myStackPanel.Children.Add(fileNameImage)
                myStackPanel.Children.Add(fileNameLabel)
                objLBI.Content = myStackPanel

                'Add item to the list
                AddHandler objLBI.MouseDoubleClick, AddressOf ListBoxItem1_MouseDoubleClick
                ' Double-clicking an entry is routed to ListBoxItem1_MouseDoubleClick.
                lstImages.Items.Add(objLBI)
                ' The canvas is shown when an entry is added, but with this menu option checked it
                ' is hidden again; it becomes visible on the next selection.
                If mnuMakeImageInvisibleOnListsChanged.IsChecked Then CanvasPreview.Visibility = Visibility.Hidden
            End If

            ' Runs for new and duplicate paths alike, so control state always follows the current
            ' list.
            EnableDisableWaterMarkControls()
        End If

    End Sub

    ''' <summary>
    ''' Delete removes the selected image through RemoveSelectedImage.
    ''' </summary>
    Private Sub lstImages_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lstImages.KeyDown
        If e.Key = Key.Delete Then
            RemoveSelectedImage()
        End If
    End Sub

    ''' <summary>
    ''' Loads the selected path into imgPreview at its pixel size and sizes the canvas to match, so
    ''' watermark coordinates are in image pixels. It then rebuilds every watermark and reapplies
    ''' the view mode.
    ''' </summary>
    Private Sub lstImages_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstImages.SelectionChanged
        If WaterMarkInProgress Then Exit Sub
        If lstImages.SelectedIndex < 0 Then Exit Sub

        Dim bi As BitmapImage
        Dim selImg As StackPanel = CType(lstImages.SelectedItem.content, StackPanel)
        Dim imgPath As String = CType(selImg.Children.Item(1), Label).Content

        General.PreviewImage = imgPath
        statusbarDetails.Content = imgPath
        CanvasPreview.Visibility = Visibility.Visible

        bi = New BitmapImage()
        bi.BeginInit()
        ' The % is escaped before the #, because escaping # first would turn its own %23 into
        ' %2523. For a file named a#1.jpg, the URI ends in a%231.jpg.
        bi.UriSource = New Uri("file://" + imgPath.Replace("%", "%25").Replace("#", "%23"))

        ' EXIF tag 274 is read and, when present and auto-rotate is checked, turned into a
        ' rotation by GetRotationFromOrientation. Rotation must be set between BeginInit and
        ' EndInit to take effect.
        Dim ori = General.GetEXIFValue(274, imgPath)
        If ori.ToString <> "" Then
            If mniAutoRotateImages.IsChecked Then
                bi.Rotation = GetRotationFromOrientation(ori)
            End If
        End If

        bi.EndInit()

        imgPreview.Source = bi
        imgPreview.Tag = imgPath
        ' Pixel dimensions are used rather than DPI-scaled sizes, so one preview unit equals one
        ' image pixel.
        imgPreview.Width = bi.PixelWidth
        imgPreview.Height = bi.PixelHeight
        CanvasPreview.Width = imgPreview.Width
        CanvasPreview.Height = imgPreview.Height

        ImagePixelWidth = CInt(imgPreview.Width)
        ImagePixelHeight = CInt(imgPreview.Height)

        ' Must follow the size assignments above, since relative font sizes and tiling rectangles
        ' are computed from them.
        RefreshWatermarks()

        ' The five view buttons start disabled and are enabled on the first selection;
        ' btnFitScreen serves as the marker for all of them.
        If btnFitScreen.IsEnabled = False Then
            btnFitScreen.IsEnabled = True
            btnFullSize.IsEnabled = True
            btnZoomIn.IsEnabled = True
            btnZoomOut.IsEnabled = True
            btnFullScreen.IsEnabled = True
        End If

        If FitScreenMode Then
            FitScreen()
        Else
            FullSize()
        End If

    End Sub

    Private Sub mniExit_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mniExit.Click
        Application.Current.Shutdown()
    End Sub

    ''' <summary>
    ''' Opens the watermark-type context menu above the button.
    ''' </summary>
    Private Sub btnAddWatermark_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnAddWatermark.Click
        mnuAddWatermark.PlacementTarget = btnAddWatermark
        mnuAddWatermark.Placement = System.Windows.Controls.Primitives.PlacementMode.Top
        mnuAddWatermark.IsOpen = True
    End Sub

    ''' <summary>
    ''' Both menu items share this handler. WMark is read back after the modal dialog closes, and
    ''' that object is what RemoveEmptyWaterMarks receives.
    ''' </summary>
    Private Sub mniAddTextWatermark_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mniAddTextWatermark2.Click, mniAddTextWatermark.Click
        If CheckToAddWatermark() Then
            Dim wmrc As New Watermark(WatermarkType.Text)
            WatermarkSettingsWindow.Instance.WMark = wmrc
            ' Only text watermarks get EXIF tags loaded, since only their text is passed through
            ' ParseMacros.
            WatermarkSettingsWindow.Instance.LoadEXIFTags()
            WatermarkSettingsWindow.Instance.Owner = Me
            WatermarkSettingsWindow.Instance.ShowDialog()
            wmrc = WatermarkSettingsWindow.Instance.WMark
            RemoveEmptyWaterMarks(wmrc)
        Else
            ' Shown when CheckToAddWatermark returns False.
            Main.ProFeatureLimitation(General.Phrases("196"))
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the text case, but no EXIF tags are loaded.
    ''' </summary>
    Private Sub mniAddImageWatermark_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mniAddImageWatermark2.Click, mniAddImageWatermark.Click
        If CheckToAddWatermark() Then
            Dim wmrc As New Watermark(WatermarkType.Image)
            WatermarkSettingsWindow.Instance.WMark = wmrc
            WatermarkSettingsWindow.Instance.Owner = Me
            WatermarkSettingsWindow.Instance.ShowDialog()
            wmrc = WatermarkSettingsWindow.Instance.WMark
            RemoveEmptyWaterMarks(wmrc)
        Else
            Main.ProFeatureLimitation(General.Phrases("196"))
        End If
    End Sub

    ''' <summary>
    ''' Creates both halves of a watermark: the lvWatermarks entry, whose Tag holds w, and an empty
    ''' canvas Label named by LabelName, which MakeWatermark then fills. LabelName is assigned here,
    ''' so nothing can look the watermark up before this call.
    ''' </summary>
    Public Sub AddWaterMarkItem(w As Watermark)

        WMarkCount += 1
        w.LabelName = "WMark" & WMarkCount

        'Create new watermark taskbar item
        Dim myListItem As New ListViewItem
        myListItem.Tag = w
        Dim myStackPanel As New StackPanel
        Dim WMarkImage As New Image
        Dim WMarklabel As New Label
        myStackPanel.Orientation = Orientation.Horizontal
        Dim iconuri As Uri
        If w.Type = WatermarkType.Text Then
            iconuri = New Uri("/uMark3;component/Images/Normal.png", UriKind.Relative)
            ' Newlines are flattened to spaces so that multi-line text shows on one line in the
            ' list.
            WMarklabel.Content = w.Text.Replace(Environment.NewLine, " ")
        Else
            iconuri = New Uri("/uMark3;component/Images/image.png", UriKind.Relative)
            WMarklabel.Content = Path.GetFileName(w.ImagePath)
        End If

        WMarkImage.Source = New BitmapImage(iconuri)
        WMarkImage.Width = 16
        WMarkImage.Height = 16
        WMarklabel.Padding = New Thickness(0)
        WMarklabel.Margin = New Thickness(4, 0, 0, 0)
        myStackPanel.Children.Add(WMarkImage)
        myStackPanel.Children.Add(WMarklabel)
        myListItem.Content = myStackPanel

        lvWatermarks.Items.Add(myListItem)

        'Now we initialize the preview panel
        Dim innerLabel As New Label
        ' This Name is the only link FindLabel uses to reach the label later.
        innerLabel.Name = w.LabelName

        'Working with an invisible canvas just makes easier to manage the watermarks (added as children of the canvas);
        'the canvas is placed above the Image control and has to have a trasparent background.
        'To add the watermarks to the Canvas, the don't work directly on the IMAGE control (cause they display on top of it)
        'Instead, they work with "linked" labels (innerLabel) which contain the original watermarking text or image or BORDER

        CanvasPreview.Children.Add(innerLabel)

        'Add the new watermark
        MakeWatermark(w)
    End Sub

    ''' <summary>
    ''' Rebuilds every watermark against the current image, since macro text and relative font sizes
    ''' depend on its path and height.
    ''' </summary>
    Private Sub RefreshWatermarks()
        For Each lvitem As ListViewItem In lvWatermarks.Items
            MakeWatermark(CType(lvitem.Tag, Watermark))
        Next
    End Sub

    ''' <summary>
    ''' Matches list entries by LabelName, updates the caption the same way AddWaterMarkItem builds
    ''' it, then redraws the canvas label.
    ''' </summary>
    Public Sub RefreshWaterMark(w As Watermark)
        'Update the watermark listItem
        For Each lvitem As ListViewItem In lvWatermarks.Items
            If CType(lvitem.Tag, Watermark).LabelName = w.LabelName Then
                Dim spnl As StackPanel = CType(lvitem.Content, StackPanel)
                If w.Type = WatermarkType.Text Then
                    CType(spnl.Children.Item(1), Label).Content = w.Text.Replace(Environment.NewLine, " ")
                ElseIf w.Type = WatermarkType.Image Then
                    CType(spnl.Children.Item(1), Label).Content = Path.GetFileName(w.ImagePath)
                End If
            End If
        Next

        'Update the watermark preview
        MakeWatermark(w)
    End Sub

    ''' <summary>
    ''' Removes the first list entry whose LabelName matches, together with the canvas label of the
    ''' same name; WMarkCount is not decreased.
    ''' </summary>
    Public Sub RemoveWaterMark(w As Watermark)
        For i As Integer = 0 To lvWatermarks.Items.Count - 1
            If CType(lvWatermarks.Items(i).Tag, Watermark).LabelName = w.LabelName Then
                lvWatermarks.Items.RemoveAt(i)
                CanvasPreview.Children.Remove(FindLabel(w.LabelName))
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Converts a percentage of a pixel height to a point size at the screen's horizontal DPI,
    ''' using points = pixels × 72 / DPI. For Percent 5, Height 1000 and 96 DPI, 50 pixels give 3600
    ''' / 96 = 37.5, which the Integer assignment rounds to 38.
    ''' </summary>
    Private Function GetFontFromHeight(Height As Double, Percent As Double) As Integer
        Dim MyFontSize As Integer
        Dim g As System.Drawing.Graphics

        ' A Graphics object for handle zero is created only to read DpiX and is disposed right
        ' after.
        g = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)

        MyFontSize = (((Percent / 100) * Height) * 72) / g.DpiX
        g.Dispose()

        Return MyFontSize
    End Function

    ''' <summary>
    ''' Rebuilds the canvas label for w from scratch: text or image content, opacity and margin.
    ''' Then it sets either a fixed alignment with mouse handlers or a tiled rectangle covering the
    ''' image. Called when a watermark is added or refreshed, and for every watermark when the image
    ''' changes.
    ''' </summary>
    Public Sub MakeWatermark(w As Watermark)
        Dim innerLabel As Label
        Dim watermarkText As TextBlock
        Dim DecTypeUnderline As TextDecoration, DecTypeStrikethrough As TextDecoration, Effect As DropShadowEffect
        Dim bi As BitmapImage

        Dim retSize As New Size

        Dim FoldedRotation As Double

        Dim VerticalSpacing As Double
        Dim HorizontalSpacing As Double

        Dim WMarkLabelHeight As Double
        Dim WMarkLabelWidth As Double

        Dim newMargin As Thickness

        innerLabel = FindLabel(w.LabelName)
        innerLabel.Tag = w

        If innerLabel Is Nothing Then Exit Sub

        innerLabel.Padding = New Thickness(0)

        ' FontSize is a point size unless IsRelative is set, in which case it is a percentage of
        ' the image height.
        Dim WMarkFontSize As Integer = w.FontSize

        If w.IsRelative Then
            ' ImagePixelHeight holds the preview image's pixel height. It is set in
            ' lstImages_SelectionChanged before RefreshWatermarks.
            WMarkFontSize = GetFontFromHeight(ImagePixelHeight, w.FontSize)
        End If

        If w.Type = WatermarkType.Text Then
            watermarkText = New TextBlock()

            ' As simple text, the watermark shows its text as typed, without macro expansion.
            If mnuMakeSimpleWatermarks.IsChecked Then
                watermarkText.Text = w.Text
            Else
                ' imgPreview.Tag holds the current image path, which is set during selection.
                watermarkText.Text = ParseMacros(w.Text, imgPreview.Tag.ToString)
            End If
            watermarkText.FontFamily = New FontFamily(w.FontFamily)
            watermarkText.Foreground = New SolidColorBrush(w.TextColor)
            watermarkText.FontSize = WMarkFontSize
            If w.FontBold Then watermarkText.FontWeight = FontWeights.Bold
            If w.FontItalic Then watermarkText.FontStyle = FontStyles.Italic
            If w.FontUnderline Then
                DecTypeUnderline = New TextDecoration()
                DecTypeUnderline.Location = TextDecorationLocation.Underline
                watermarkText.TextDecorations.Add(DecTypeUnderline)
            End If
            If w.FontStrikethrough Then
                DecTypeStrikethrough = New TextDecoration()
                DecTypeStrikethrough.Location = TextDecorationLocation.Strikethrough
                watermarkText.TextDecorations.Add(DecTypeStrikethrough)
            End If
            If w.Shadow = True Then
                Effect = New DropShadowEffect
                Effect.BlurRadius = 2
                Effect.ShadowDepth = 2
                Effect.Color = w.ShadowColor
                watermarkText.Effect = Effect
            End If

            ' Measured before any rotation, so retSize is the unrotated text size used by the
            ' tiling math below.
            watermarkText.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            retSize = watermarkText.DesiredSize

            If w.Rotation > 0 Then
                ' A LayoutTransform, so the laid-out size follows the rotation; rotations of zero
                ' or less are not applied.
                watermarkText.LayoutTransform = New RotateTransform(w.Rotation)
            End If

            innerLabel.Content = watermarkText
        Else
            ' If the image file is missing, the label's previous content is left in place.
            If File.Exists(w.ImagePath) Then
                Dim watermarkImage As New Image
                ' Same escaping order as in lstImages_SelectionChanged.
                bi = New BitmapImage(New Uri("file://" & w.ImagePath.Replace("%", "%25").Replace("#", "%23")))

                Dim iatt As System.Drawing.Imaging.ImageAttributes
                Dim bmimg As System.Drawing.Image
                Dim bm As System.Drawing.Bitmap
                Dim g As System.Drawing.Graphics
                Dim cm As System.Drawing.Imaging.ColorMap

                ' While the image is redrawn into a new bitmap of the same pixel size, pixels
                ' exactly equal to TransparentColor, alpha included, are remapped to fully
                ' transparent.
                If w.IsTransparent Then
                    iatt = New System.Drawing.Imaging.ImageAttributes
                    bmimg = System.Drawing.Image.FromFile(w.ImagePath)

                    bm = New System.Drawing.Bitmap(bi.PixelWidth, bi.PixelHeight)
                    g = System.Drawing.Graphics.FromImage(bm)

                    cm = New System.Drawing.Imaging.ColorMap()
                    cm.OldColor = System.Drawing.Color.FromArgb(w.TransparentColor.A, w.TransparentColor.R, w.TransparentColor.G, w.TransparentColor.B)
                    cm.NewColor = System.Drawing.Color.FromArgb(0, 0, 0, 0)
                    Dim cmarray() As System.Drawing.Imaging.ColorMap = {cm}

                    iatt.SetRemapTable(cmarray)

                    Dim rct As New System.Drawing.Rectangle(0, 0, bm.Width, bm.Height)

                    g.DrawImage(bmimg, rct, 0, 0, bmimg.Width, bmimg.Height, System.Drawing.GraphicsUnit.Pixel, iatt)

                    Try
                        Using imgms As New MemoryStream
                            ' PNG keeps the alpha channel produced by the remap.
                            bm.Save(imgms, System.Drawing.Imaging.ImageFormat.Png)

                            Dim bi2 As New BitmapImage

                            bi2.BeginInit()
                            bi2.StreamSource = imgms
                            ' OnLoad decodes the stream during EndInit, so the bitmap stays usable
                            ' after the Using block disposes the stream.
                            bi2.CacheOption = BitmapCacheOption.OnLoad
                            bi2.EndInit()

                            watermarkImage.Source = bi2
                        End Using
                    Catch ex As Exception

                    Finally
                        ' Runs whether or not encoding succeeded; if an exception was caught,
                        ' watermarkImage has no Source.
                        bm.Dispose()
                        g.Dispose()
                        iatt.Dispose()
                        bmimg.Dispose()
                    End Try
                Else
                    watermarkImage.Source = bi
                End If

                ' The watermark image is shown at its pixel size, one unit per pixel.
                watermarkImage.Width = bi.PixelWidth
                watermarkImage.Height = bi.PixelHeight
                watermarkImage.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
                retSize = watermarkImage.DesiredSize
                If w.Rotation > 0 Then
                    watermarkImage.LayoutTransform = New RotateTransform(w.Rotation)
                End If

                ' This second measure follows the LayoutTransform, so retSize here is the rotated
                ' layout size.
                watermarkImage.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
                retSize = watermarkImage.DesiredSize
                innerLabel.Content = watermarkImage
            End If
        End If

        ' Transparency is a percentage, so a value of 30 gives an opacity of 0.7.
        innerLabel.Opacity = (100 - w.Transparency) / 100

        ' The padding fields become the label's margin; the Custom position below replaces it with
        ' its own offsets.
        newMargin = New Thickness(w.PaddingLeft, w.PaddingTop, w.PaddingRight, w.PaddingBottom)

        'Now some real magic begins...

        innerLabel.Margin = newMargin

        If w.HorizontalTiling = False And w.VerticalTiling = False Then
            'If neither Horizontal nor Vertical Tiling is checked, we change the position according to the pre-defined options

            Select Case w.Position

                Case WatermarkPosition.Custom
                    innerLabel.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                    innerLabel.VerticalAlignment = System.Windows.VerticalAlignment.Top
                    ' Custom positions are offsets from the canvas's top-left corner.
                    innerLabel.Margin = New Thickness(w.CustomPositionLeft, w.CustomPositionTop, 0, 0)

                Case WatermarkPosition.TopLeft
                    innerLabel.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                    innerLabel.VerticalAlignment = System.Windows.VerticalAlignment.Top

                Case WatermarkPosition.TopCenter
                    innerLabel.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                    innerLabel.VerticalAlignment = System.Windows.VerticalAlignment.Top

                Case WatermarkPosition.TopRight
                    innerLabel.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                    innerLabel.VerticalAlignment = System.Windows.VerticalAlignment.Top

                Case WatermarkPosition.MiddleLeft
                    innerLabel.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                    innerLabel.VerticalAlignment = System.Windows.VerticalAlignment.Center

                Case WatermarkPosition.MiddleCenter
                    innerLabel.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                    innerLabel.VerticalAlignment = System.Windows.VerticalAlignment.Center

                Case WatermarkPosition.MiddleRight
                    innerLabel.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                    innerLabel.VerticalAlignment = System.Windows.VerticalAlignment.Center

                Case WatermarkPosition.BottomLeft
                    innerLabel.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                    innerLabel.VerticalAlignment = System.Windows.VerticalAlignment.Bottom

                Case WatermarkPosition.BottomCenter
                    innerLabel.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                    innerLabel.VerticalAlignment = System.Windows.VerticalAlignment.Bottom

                Case WatermarkPosition.BottomRight
                    innerLabel.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                    innerLabel.VerticalAlignment = System.Windows.VerticalAlignment.Bottom

            End Select

            ' The move cursor and the mouse handlers are attached only when the mode is not Free.
            If Main.Mode <> "Free" Then
                innerLabel.Cursor = Input.Cursors.SizeAll
                AddHandler innerLabel.MouseDown, AddressOf Handle_MouseDown
                AddHandler innerLabel.MouseUp, AddressOf Handle_MouseUp
                AddHandler innerLabel.MouseMove, AddressOf Handle_MouseMove
            End If

        Else
            'The watermark was configured with the tiling option
            'It can be HorizontalTiling OR VerticalTiling

            'We use the VisualBrush bc it scales automatically depending the images size.

            If w.Rotation > 90 Then
                ' Rotations above 90 are reduced modulo 90, so 120 becomes 30 and 180 becomes 0;
                ' exactly 90 stays 90.
                FoldedRotation = w.Rotation Mod 90
            Else
                FoldedRotation = w.Rotation
            End If

            ' Bounding box of the rotated content. For 200×50 content at 30°, width = 0.866×200 +
            ' 0.5×50 ≈ 198 and height = 0.866×50 + 0.5×200 ≈ 143.
            WMarkLabelWidth = Math.Round(Math.Cos(DegToRad(FoldedRotation)) * retSize.Width + Math.Sin(DegToRad(FoldedRotation)) * retSize.Height)
            WMarkLabelHeight = Math.Round(Math.Cos(DegToRad(FoldedRotation)) * retSize.Height + Math.Sin(DegToRad(FoldedRotation)) * retSize.Width)

            ' In the 91–179 and 270–359 ranges, the box is turned a quarter from what the folded
            ' angle gives, so width and height are exchanged. At 120° the box above becomes 143
            ' wide and 198 high.
            If (w.Rotation >= 91 And w.Rotation <= 179) Or (w.Rotation >= 270 And w.Rotation <= 359) Then
                Dim dTmp As Integer
                dTmp = WMarkLabelWidth
                WMarkLabelWidth = WMarkLabelHeight
                WMarkLabelHeight = dTmp
            End If

            ' A rectangle the size of the image receives the tiled brush, so the pattern spans the
            ' whole image.
            Dim r As New System.Windows.Shapes.Rectangle
            r.Height = imgPreview.Height
            r.Width = imgPreview.Width
            Dim vBrush As New VisualBrush()
            vBrush.TileMode = TileMode.Tile
            vBrush.ViewboxUnits = BrushMappingMode.Absolute
            vBrush.ViewportUnits = BrushMappingMode.Absolute

            ' Each tile cell is the watermark box plus the user's spacing. With only horizontal
            ' tiling, the cell height is the full image height, so a single row repeats across;
            ' vertical-only tiling gives a single column.
            If w.HorizontalTiling Then
                HorizontalSpacing = WMarkLabelWidth + w.HorizontalSpacing
            Else
                HorizontalSpacing = imgPreview.Width
            End If
            If w.VerticalTiling Then
                VerticalSpacing = WMarkLabelHeight + w.VerticalSpacing
            Else
                VerticalSpacing = imgPreview.Height
            End If

            ' Viewbox and Viewport are equal and absolute, so each cell shows the content at 1:1
            ' without scaling.
            vBrush.Viewbox = New Rect(0, 0, HorizontalSpacing, VerticalSpacing)
            vBrush.Viewport = New Rect(0, 0, HorizontalSpacing, VerticalSpacing)

            ' The TextBlock or Image built above becomes the brush's visual, and the label then
            ' holds only the rectangle.
            vBrush.Visual = innerLabel.Content

            r.Fill = vBrush
            innerLabel.Content = r
            innerLabel.Cursor = Input.Cursors.Arrow
            ' A tiled watermark covers the whole image, so the mouse handlers are detached and the
            ' cursor is reset.
            RemoveHandler innerLabel.MouseDown, AddressOf Handle_MouseDown
            RemoveHandler innerLabel.MouseUp, AddressOf Handle_MouseUp
            RemoveHandler innerLabel.MouseMove, AddressOf Handle_MouseMove
        End If

    End Sub

    ''' <summary>
    ''' For example, 30 degrees gives π/6 ≈ 0.5236 radians.
    ''' </summary>
    Private Function DegToRad(degrees As Double) As Double
        Return degrees * Math.PI / 180
    End Function

    ''' <summary>
    ''' Searches the canvas children from index 1, so the first child is never matched; returns
    ''' Nothing when no label has the given name.
    ''' </summary>
    Private Function FindLabel(lblName As String) As Label
        For i As Integer = 1 To CanvasPreview.Children.Count - 1
            If CType(CanvasPreview.Children(i), Label).Name = lblName Then
                Return CType(CanvasPreview.Children(i), Label)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Expands placeholders in watermark text for the given image path. &lt;&lt;IMGNAME&gt;&gt; can
    ''' be replaced before &lt;&lt;IMGNAMEEXT&gt;&gt; because the longer tag does not contain the
    ''' shorter one.
    ''' </summary>
    Private Function ParseMacros(Text As String, ImgPath As String) As String

        'Replace static fields
        Text = Text.Replace("<<IMGNAME>>", Path.GetFileNameWithoutExtension(ImgPath))
        Text = Text.Replace("<<IMGNAMEEXT>>", Path.GetFileName(ImgPath))
        Text = Text.Replace("<<FOLDER>>", Path.GetDirectoryName(ImgPath))
        Text = Text.Replace("<<FULLPATH>>", ImgPath)

        'Replace file dates
        Dim nfo As New FileInfo(ImgPath)
        ' The file dates use the current culture's short date format.
        Text = Text.Replace("<<CREATEDATE>>", nfo.CreationTime.ToShortDateString)
        Text = Text.Replace("<<MODDATE>>", nfo.LastWriteTime.ToShortDateString)
        nfo = Nothing

        'Replace EXIF tags
        Dim rgx As New Regex("<<EXIF:\d*>>")
        ' Each <<EXIF:n>> tag is replaced by the formatted value of EXIF tag n. For <<EXIF:123>>,
        ' splitting at the colon gives 123>>, and removing >> leaves 123.
        Dim mtches = rgx.Matches(Text)
        Dim tagCode As Integer
        If mtches.Count > 0 Then
            For Each m As Match In mtches
                tagCode = CInt(m.Value.Split(":"c)(1).Replace(">>", ""))
                ' Replace swaps every occurrence of the matched tag at once, so a repeated tag is
                ' resolved on its first match.
                Text = Text.Replace(m.Value, General.GetExifValueFromCode(tagCode, General.GetEXIFValue(tagCode, ImgPath)))
            Next
        End If

        Return Text
    End Function

    ''' <summary>
    ''' Delete removes the selected watermark; Enter opens it for editing.
    ''' </summary>
    Private Sub lvWatermarks_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lvWatermarks.KeyDown
        If e.Key = Key.Delete Then
            RemoveSelectedWatermark()
        ElseIf e.Key = Key.Enter Then
            EditWatermark()
        End If
    End Sub

    Private Sub lvWatermarks_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvWatermarks.MouseDoubleClick
        EditWatermark()
    End Sub

    ''' <summary>
    ''' Edits the given watermark, or the selected one if none is passed; does nothing when neither
    ''' exists.
    ''' </summary>
    Private Sub EditWatermark(Optional wmrk As Watermark = Nothing)

        If wmrk Is Nothing Then
            If lvWatermarks.SelectedIndex > -1 Then
                wmrk = CType(CType(lvWatermarks.SelectedItem, ListViewItem).Tag, Watermark)
            End If
        End If

        If wmrk IsNot Nothing Then
            WatermarkSettingsWindow.Instance.WMark = wmrk
            If wmrk.Type = WatermarkType.Text Then WatermarkSettingsWindow.Instance.LoadEXIFTags()
            WatermarkSettingsWindow.Instance.Owner = Me
            WatermarkSettingsWindow.Instance.ShowDialog()
            RemoveEmptyWaterMarks(wmrk)
        End If


    End Sub

    ''' <summary>
    ''' Shows the preview at its pixel size. NaN lets the Viewbox size itself to its content,
    ''' Stretch None disables scaling, and scrollbars appear when the image is larger than the view.
    ''' </summary>
    Private Sub FullSize()

        If WaterMarkInProgress Then Exit Sub

        Me.FitScreenMode = False

        Viewbox1.Width = System.Double.NaN
        Viewbox1.Height = System.Double.NaN
        Viewbox1.Stretch = System.Windows.Media.Stretch.None

        ScrollViewer1.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        ScrollViewer1.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
    End Sub

    Private Sub btnFullSize_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnFullSize.Click, mniActualSize.Click
        FullSize()
    End Sub

    ''' <summary>
    ''' Scales the preview to fit the view. With scrollbars disabled, the Viewbox is limited to the
    ''' visible area, and Uniform stretch keeps the aspect ratio.
    ''' </summary>
    Private Sub FitScreen()

        If WaterMarkInProgress Then Exit Sub

        Me.FitScreenMode = True

        Viewbox1.Width = System.Double.NaN
        Viewbox1.Height = System.Double.NaN
        Viewbox1.Stretch = System.Windows.Media.Stretch.Uniform

        ScrollViewer1.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
        ScrollViewer1.VerticalScrollBarVisibility = ScrollBarVisibility.Disabled
    End Sub

    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs)
        ' After maximise or restore the preview is refitted in the current view mode.
        If FitScreenMode Then
            FitScreen()
        Else
            FullSize()
        End If
    End Sub

    Private Sub btnFitScreen_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnFitScreen.Click, mniFitScreen.Click
        FitScreen()
    End Sub

    Private Sub btnZoomIn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnZoomIn.Click, mniZoomIn.Click
        ' Widens the Viewbox by 10% of its rendered width, for example from 800 to 880, and
        ' Uniform stretch derives the height. FitScreenMode is left unchanged, so the next image
        ' returns to the earlier mode.
        Dim i As Integer = CInt(Viewbox1.ActualWidth)
        i = CInt(i + ((i * 10) / 100))
        Viewbox1.Stretch = Stretch.Uniform
        Viewbox1.Width = i

        ScrollViewer1.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        ScrollViewer1.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
    End Sub

    Private Sub btnZoomOut_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnZoomOut.Click, mniZoomout.Click
        Dim i As Integer = CInt(Viewbox1.ActualWidth)
        ' Narrows the Viewbox by 10% of its rendered width, for example from 800 to 720.
        i = CInt(i - ((i * 10) / 100))
        Viewbox1.Stretch = Stretch.Uniform
        Viewbox1.Width = i

        ScrollViewer1.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        ScrollViewer1.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
    End Sub

    ''' <summary>
    ''' Resetting ImageAmountMsg lets the image-limit message appear once per drop. Each dropped
    ''' path must pass IsValidImage before it is added.
    ''' </summary>
    Private Sub Window_Drop(sender As Object, e As System.Windows.DragEventArgs) Handles Me.Drop
        If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
            Main.ImageAmountMsg = False
            Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop, True), String())
            For Each file As String In files
                If IsValidImage(file) Then AddImageToList(file)
            Next

            'JUST IN CASE
            If lstImages.HasItems And lstImages.SelectedIndex = -1 Then
                ' Selecting the first entry when nothing is selected raises SelectionChanged,
                ' which loads the preview.
                lstImages.SelectedIndex = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accepts an existing file whose extension, upper-cased and without the dot, is in the list.
    ''' "photo.jpeg" passes as JPEG, while a file without an extension yields an empty string and
    ''' fails.
    ''' </summary>
    Private Function IsValidImage(FileName As String) As Boolean
        Dim imgExts As New Generic.List(Of String)

        If File.Exists(FileName) Then
            imgExts.Add("JPG") : imgExts.Add("JPEG") : imgExts.Add("PNG") : imgExts.Add("BMP")
            imgExts.Add("GIF") : imgExts.Add("TIF") : imgExts.Add("TIFF")

            Dim ext As String = System.IO.Path.GetExtension(FileName).TrimStart("."c).ToUpper
            If imgExts.Contains(ext) Then
                Return True
            Else
                Return False
            End If
        End If

        Return False
    End Function

End Class
