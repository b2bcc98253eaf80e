' Runs the batch watermarking of the listed images and manages the image and watermark lists. The
' batch button gathers output options, disables controls and starts a background STA thread
' running ProcessWaterMarks. That thread hands each list index to SaveListItem on the UI
' dispatcher. SaveListItem loads the image into the preview, works out the output size and file
' name, and calls SaveImageOfControl, which gets an encoder from getImageFromControl and writes
' it. OutputFormat, SaveError, FailedImages and SuccessiveFailed are shared between these steps,
' and the watermark list is kept in step with the labels on CanvasPreview.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Renders the grid at its current laid-out size, rescales the render when the requested output
    ''' size differs, and returns an encoder holding one frame without writing anything. Any
    ''' extension outside the listed cases returns Nothing; the caller's Save then throws, and
    ''' SaveImageOfControl reports that as a failed save.
    ''' </summary>
    Private Function getImageFromControl(ByVal controlToConvert As Grid, ByVal Extension As String, ByVal Quality As Integer, ByVal OriginalFile As String, ByVal Width As Integer, ByVal Height As Integer) As BitmapEncoder

        Dim viewSize As New Size(controlToConvert.ActualWidth, controlToConvert.ActualHeight)

        ' Inform the control of the space we are providing for it
        controlToConvert.Measure(viewSize)

        ' At this point, our control knows how much space it desires and we can act on/with that information. In this example we KNOW that the control has all the
        ' information already so we don't care about the control's .DesiredSize property

        ' Arrange the control
        controlToConvert.Arrange(New Rect(viewSize))

        ' Render control to an in-memory image
        Dim renderBmp As New RenderTargetBitmap(CInt(viewSize.Width), CInt(viewSize.Height), 96, 96, PixelFormats.Default)
        ' At 96 DPI one device-independent unit is one pixel, so a grid laid out at 4000x3000
        ' renders to exactly 4000x3000 pixels, matching the image pixel size SaveListItem gives
        ' the canvas.
        renderBmp.Render(controlToConvert)

        ' Width and Height are the output size from SaveListItem. The preview grid is sized to the
        ' image's pixel size, so a mismatch means the user asked for a resize.
        If Not (controlToConvert.ActualWidth = Width And controlToConvert.ActualHeight = Height) Then

            ' The whole render is redrawn into the target rectangle, so a 4000x3000 render with
            ' Width 800 and Height 600 becomes 800x600, and a target of a different aspect ratio
            ' is stretched to fit.
            renderBmp = CType(CreateResizedImage(renderBmp, Width, Height), RenderTargetBitmap)

        End If

        Dim theImageEncoder As BitmapEncoder = Nothing

        ' The extension comes from Path.GetExtension, so it carries its leading dot, and
        ' lower-casing lets ".JPG" match.
        Select Case Extension.ToLower
            Case ".jpeg", ".jpg"

                ' JPEG output reopens the source file to copy its metadata and colour contexts, so
                ' the source must still be readable at save time. The decoder fits the source's
                ' format, and only a JPEG source gives metadata that a JPEG frame can carry.
                Using FileStream As New FileStream(OriginalFile, FileMode.Open, FileAccess.Read)

                    ' OnLoad decodes the frame while the stream is still open, so the frame, its
                    ' metadata and its colour contexts remain usable when the encoder frame is
                    ' built.
                    Dim BitmapDecoder As BitmapDecoder = Imaging.BitmapDecoder.Create(FileStream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad)

                    ' clone the MetaData from the original file
                    Dim DestinationMetadata As BitmapMetadata = Nothing
                    ' For a non-JPEG source DestinationMetadata stays Nothing and the frame is
                    ' written without metadata, but the source's colour contexts are still passed
                    ' on.
                    If TypeOf BitmapDecoder Is JpegBitmapDecoder Then
                        ' The decoder's metadata is frozen, so a clone is needed before SetQuery
                        ' can change it. The written pixels already carry any rotation the preview
                        ' applied, so the orientation tag is reset to the normal value.
                        DestinationMetadata = BitmapDecoder.Frames(0).Metadata.Clone

                        ' The actual rotation is lost after rendering image to preview, therefore preserve the original orientation information
                        ' relevant only for landscape images
                        ' Always use landscape orientation. That is maximum compatibility.
                        '[Landscape]	Horizontal (normal)	Mirror horizontal	Rotate 180		Mirror vertical			Mirror horizontal and rotate 270 CW		Rotate 90 CW (rotate 270 CCW)	Mirror horizontal and rotate 90 CW (rotate 270 CCW)	Rotate 270 CW (rotate 90 CCW)
                        'EXIF Orientation value 	1	2	3	4	5	6	7	8

                        DestinationMetadata.SetQuery("/app1/ifd/exif:{uint=274}", "1")
                    End If

                    Dim MyJpegEncoder As New JpegBitmapEncoder()
                    ' JpegBitmapEncoder accepts 1 to 100; a value outside that range throws, which
                    ' ends up as a failed save with SaveError set.
                    MyJpegEncoder.QualityLevel = Quality
                    theImageEncoder = MyJpegEncoder

                    ' The frame combines the resized render's pixels with the cloned metadata and
                    ' the source's colour contexts, all taken while the source stream is still
                    ' open.
                    theImageEncoder.Frames.Add(BitmapFrame.Create(renderBmp, Nothing, DestinationMetadata, BitmapDecoder.Frames(0).ColorContexts))
                End Using

            Case Is = ".png"
                theImageEncoder = New PngBitmapEncoder()
                theImageEncoder.Frames.Add(BitmapFrame.Create(renderBmp))
            Case Is = ".gif"
                'Need to change palette to Web gif, other wise transparency will not work
                theImageEncoder = New GifBitmapEncoder()
                theImageEncoder.Palette = BitmapPalettes.WebPaletteTransparent
                theImageEncoder.Frames.Add(BitmapFrame.Create(renderBmp))
            Case Is = ".bmp"
                theImageEncoder = New BmpBitmapEncoder()
                theImageEncoder.Frames.Add(BitmapFrame.Create(renderBmp))
            ' ".tif" and ".tiff" produce identical TIFF encoders.
            Case Is = ".tif"
                theImageEncoder = New TiffBitmapEncoder()
                theImageEncoder.Frames.Add(BitmapFrame.Create(renderBmp))
            Case Is = ".tiff"
                theImageEncoder = New TiffBitmapEncoder()
                theImageEncoder.Frames.Add(BitmapFrame.Create(renderBmp))
        End Select

        Return theImageEncoder

    End Function

    ''' <summary>
    ''' Draws the source stretched into a width by height rectangle and renders that at 96 DPI, so
    ''' the result is exactly width by height pixels whatever the source's aspect ratio. The object
    ''' returned is a RenderTargetBitmap, which is why getImageFromControl can cast it back.
    ''' </summary>
    Private Function CreateResizedImage(ByVal source As ImageSource, ByVal width As Integer, ByVal height As Integer) As ImageSource

        Dim rect As New Rect(0, 0, width, height)

        Dim visual As New DrawingVisual()

        ' Closing the DrawingContext commits the drawing to the visual, so it must end before
        ' bmp.Render, or the render would be empty.
        Using dc As DrawingContext = visual.RenderOpen()
            dc.DrawImage(source, rect)
        End Using

        Dim bmp As New RenderTargetBitmap(CInt(rect.Width), CInt(rect.Height), 96, 96, PixelFormats.[Default])

        bmp.Render(visual)

        Return bmp

    End Function

    ''' <summary>
    ''' Uses the same measure, arrange and 96 DPI render as getImageFromControl, but for a Viewbox,
    ''' and always returns a PNG encoder with no resizing or metadata.
    ''' </summary>
    Private Function getFullScreenImage(ByVal controlToConvert As Viewbox) As BitmapEncoder

        Dim viewSize As New Size(controlToConvert.ActualWidth, controlToConvert.ActualHeight)

        ' Inform the control of the space we are providing for it
        controlToConvert.Measure(viewSize)

        ' At this point, our control knows how much space it desires and we can act on/with that information. In this example we KNOW that the control has all the
        ' information already so we don't care about the control's .DesiredSize property

        ' Arrange the control
        controlToConvert.Arrange(New Rect(viewSize))

        ' Render control to an in-memory image
        Dim renderBmp As New RenderTargetBitmap(CInt(viewSize.Width), CInt(viewSize.Height), 96, 96, PixelFormats.Default)
        renderBmp.Render(controlToConvert)

        Dim theImageEncoder As BitmapEncoder = New PngBitmapEncoder()

        theImageEncoder.Frames.Add(BitmapFrame.Create(renderBmp))

        Return theImageEncoder

    End Function

    ''' <summary>
    ''' Deletes any file already at the target, then encodes straight into a new stream. Any
    ''' exception from rendering, encoding or file access is turned into a False result, with its
    ''' message left in SaveError.
    ''' </summary>
    Private Function SaveImageOfControl(ByVal controlToConvert As Grid, ByVal fileName As String, ByVal Quality As Integer, ByVal OriginalFileName As String, ByVal Width As Integer, ByVal Height As Integer) As Boolean

        Try

            ' Clearing first means SaveListItem, which copies SaveError into the item's Tag,
            ' stores an empty string on success rather than an earlier image's message.
            SaveError = ""
            If File.Exists(fileName) Then
                File.Delete(fileName)
            End If

            Using OutStream As New FileStream(fileName, FileMode.Create)

                Dim theImageEncoder As BitmapEncoder = getImageFromControl(controlToConvert, Path.GetExtension(fileName), Quality, OriginalFileName, Width, Height)

                theImageEncoder.Save(OutStream)

            End Using

            GC.Collect()

        Catch ex As Exception
            SaveError = ex.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Takes a zero-based list index and must run on the UI thread, because it reads and changes
    ''' controls; ProcessWaterMarks calls it through Dispatcher.Invoke. It returns False when the
    ''' item has no path, and also when no output path is set, since result then keeps its default.
    ''' </summary>
    Private Function SaveListItem(ByVal i As Integer) As Boolean

        Dim result As Boolean

        Dim EmbeddedDate As String = ""
        Dim File As String = ""

        Dim ListBoxItem As ListBoxItem = lstImages.Items.Item(i)
        Dim StackPanel As StackPanel

        StackPanel = ListBoxItem.Content

        lstImages.ScrollIntoView(ListBoxItem)

        ' The item layout is fixed: child 1 is the label holding the full source path, and child 0
        ' is the status image updated after saving.
        File = CType(StackPanel.Children.Item(1), Label).Content

        If Not String.IsNullOrEmpty(File) Then

            ' From here i is the one-based sequence number used by the rename tokens, so index 4
            ' gives "5", and "[###]" becomes "005".
            i += 1

            Dim RotateBitmap As New System.Windows.Media.Imaging.BitmapImage()

            ' Rotation, like UriSource, only takes effect when set between BeginInit and EndInit,
            ' which is why the orientation lookup sits inside this block.
            RotateBitmap.BeginInit()
            RotateBitmap.UriSource = New Uri("file://" & File.Replace("%", "%25").Replace("#", "%23"))

            Dim OrientationValue As Object = General.GetEXIFValue(274, File)

            If OrientationValue.ToString <> "" AndAlso mniAutoRotateImages.IsChecked Then
                RotateBitmap.Rotation = GetRotationFromOrientation(CInt(OrientationValue))
            End If

            RotateBitmap.EndInit()

            Dim Format As String = ""
            Dim PicHeight As Integer
            Dim PicWidth As Integer

            ' Any other choice gets a dot prefixed, so "png" becomes ".png". The source's own
            ' extension keeps its case, and getImageFromControl lower-cases it later.
            If OutputFormat.OutputFormat = "Same as source image" Then
                Format = Path.GetExtension(File)
            Else
                Format = "." & OutputFormat.OutputFormat
            End If

            imgPreview.Source = RotateBitmap
            imgPreview.Tag = File
            ' The preview and canvas take the loaded bitmap's pixel size, and getImageFromControl
            ' compares the output size against this size to decide whether to resize.
            ' ImagePixelWidth and ImagePixelHeight keep it for the rest of the window.
            imgPreview.Width = RotateBitmap.PixelWidth
            imgPreview.Height = RotateBitmap.PixelHeight
            CanvasPreview.Width = imgPreview.Width
            CanvasPreview.Height = imgPreview.Height
            ImagePixelWidth = CInt(imgPreview.Width)
            ImagePixelHeight = CInt(imgPreview.Height)

            If OutputFormat.ResizeImage Then
                'get ratio
                If OutputFormat.ResizeFormat = OutputOptions.ResizeType.Precentage Then
                    ' Width and height percentages apply independently, so a 4000x3000 image at 50
                    ' and 25 gives 2000x750. CInt rounds halves to even.
                    PicWidth = CInt((RotateBitmap.PixelWidth * OutputFormat.ResizeWidth) / 100)
                    PicHeight = CInt((RotateBitmap.PixelHeight * OutputFormat.ResizeHeight) / 100)
                ElseIf OutputFormat.ResizeFormat = OutputOptions.ResizeType.Absolute Then
                    'Absolute dimensions
                    If OutputFormat.AspectRatio Then
                        'Maintain aspect ratio.
                        If OutputFormat.ResizeHeight = 0 And OutputFormat.ResizeWidth <> 0 Then
                            'Maintain Width
                            PicWidth = OutputFormat.ResizeWidth
                            ' Only the width is given, so the height follows the source ratio:
                            ' width 800 of a 4000x3000 image gives 800*3000/4000 = 600.
                            PicHeight = CInt((PicWidth * RotateBitmap.PixelHeight) / RotateBitmap.PixelWidth)
                        ElseIf OutputFormat.ResizeHeight <> 0 And OutputFormat.ResizeWidth = 0 Then
                            'Maintain height
                            PicHeight = OutputFormat.ResizeHeight
                            PicWidth = CInt((PicHeight * RotateBitmap.PixelWidth) / RotateBitmap.PixelHeight)
                        ElseIf OutputFormat.ResizeWidth <> 0 And OutputFormat.ResizeHeight <> 0 Then
                            ' When both are given, the image is fitted inside the box. A 4000x3000
                            ' source (1.33) in an 800x800 box (1.0) is wider, so it becomes
                            ' 800x600. In a 1000x500 box (2.0) the height is fixed instead, giving
                            ' 667x500. If both are 0, neither branch runs and both sizes stay 0.
                            If (RotateBitmap.PixelWidth / RotateBitmap.PixelHeight) > (OutputFormat.ResizeWidth / OutputFormat.ResizeHeight) Then
                                'Because width is the longest side I will maintain width
                                PicWidth = OutputFormat.ResizeWidth
                                PicHeight = CInt((PicWidth * RotateBitmap.PixelHeight) / RotateBitmap.PixelWidth)
                            Else
                                'Because height is the longest side I will maintain height
                                PicHeight = OutputFormat.ResizeHeight
                                PicWidth = CInt((PicHeight * RotateBitmap.PixelWidth) / RotateBitmap.PixelHeight)
                            End If
                        End If

                    Else
                        'do not maintain the ratio
                        PicWidth = OutputFormat.ResizeWidth
                        ' Both values are used exactly, so the image is distorted when their ratio
                        ' differs from the source's.
                        PicHeight = OutputFormat.ResizeHeight
                    End If

                End If

                ' This applies only to absolute sizes. If either computed side is larger than the
                ' source, both fall back to the source size: a 640x480 image in an 800x800 box
                ' computes 800x600 and ends up at 640x480 with no resize.
                If OutputFormat.DontEnlargeSmallImage And OutputFormat.ResizeFormat = OutputOptions.ResizeType.Absolute Then
                    If PicWidth > RotateBitmap.PixelWidth Or PicHeight > RotateBitmap.PixelHeight Then
                        PicWidth = RotateBitmap.PixelWidth
                        PicHeight = RotateBitmap.PixelHeight
                    End If
                End If

            Else
                'Image is not resized, therefore width and height is image width and height
                PicHeight = RotateBitmap.PixelHeight
                PicWidth = RotateBitmap.PixelWidth
            End If

            ' Refreshing the watermarks and pumping pending UI work before saving lets the preview
            ' show this image's watermarks and new size when it is rendered.
            RefreshWatermarks()
            General.DoEvents()

            Dim CurrentDestinationFolder As String = ""
            Dim CurrentDestinationFile As String = ""
            Dim NewFilename As String

            If Not String.IsNullOrEmpty(CurrentDestinationFile) And Not String.IsNullOrEmpty(EmbeddedDate) Then
                If IO.File.Exists(CurrentDestinationFile) Then IO.File.Delete(CurrentDestinationFile)
            End If

            NewFilename = ""
            EmbeddedDate = ""
            CurrentDestinationFile = ""
            ' Renaming applies only when the option is on and a pattern is set. "[D]" yields
            ' MMddyyyy and "[DD]" ddMMyyyy for today. The longer "#" tokens are not broken by the
            ' "[#]" replacement, since "[##]" does not contain "[#]". For example, "Trip_[###]" at
            ' index 4 gives "Trip_005".
            If Not String.IsNullOrEmpty(OutputFormat.RenameFormat) And OutputFormat.Rename Then

                NewFilename = OutputFormat.RenameFormat.Trim

                NewFilename = NewFilename.Replace("[O]", Path.GetFileNameWithoutExtension(File))
                NewFilename = NewFilename.Replace("[#]", i.ToString)
                NewFilename = NewFilename.Replace("[##]", AdjustLength(i.ToString, 2))
                NewFilename = NewFilename.Replace("[###]", AdjustLength(i.ToString, 3))
                NewFilename = NewFilename.Replace("[####]", AdjustLength(i.ToString, 4))
                NewFilename = NewFilename.Replace("[D]", AdjustLength(DateTime.Today.Month.ToString, 2) & AdjustLength(DateTime.Today.Day.ToString, 2) & DateTime.Today.Year.ToString)
                NewFilename = NewFilename.Replace("[DD]", AdjustLength(DateTime.Today.Day.ToString, 2) & AdjustLength(DateTime.Today.Month.ToString, 2) & DateTime.Today.Year.ToString)

            Else
                NewFilename = Path.GetFileNameWithoutExtension(File)
            End If

            ' With no output path nothing is written, the status icon and failure counters stay
            ' unchanged, and the method returns False.
            If Not String.IsNullOrEmpty(OutputFormat.OutputPath) Then
                Dim CheckSource As Uri

                CurrentDestinationFolder = OutputFormat.OutputPath
                ' The folder is joined with a backslash, so "D:\Out", "Trip_005" and ".jpg" give
                ' "D:\Out\Trip_005.jpg".
                CurrentDestinationFile = CurrentDestinationFolder & "\" & NewFilename & Format

                ' The JPEG quality is passed for every format, but getImageFromControl only uses
                ' it in the JPEG branch.
                If SaveImageOfControl(Me.CanvasPreview, CurrentDestinationFile, CInt(OutputFormat.jpegQuality), File, PicWidth, PicHeight) Then
                    result = True
                    CheckSource = New Uri("/uMark3;component/Images/Checkmark1.gif", UriKind.Relative)
                    ' A success resets the run of failures, so SuccessiveFailed counts only
                    ' unbroken failures, while FailedImages totals them for the batch.
                    SuccessiveFailed = 0
                Else
                    result = False
                    CheckSource = New Uri("/uMark3;component/Images/x1.gif", UriKind.Relative)
                    FailedImages += 1
                    SuccessiveFailed += 1
                End If

                ' The item's Tag keeps this save's error text, which is empty after a success.
                ListBoxItem.Tag = SaveError
                CType(StackPanel.Children.Item(0), Image).Source = New System.Windows.Media.Imaging.BitmapImage(CheckSource)

            End If
        Else
            Return False
        End If

        Return result

    End Function

    ''' <summary>
    ''' Runs on the worker thread started by btnBatchSave_Click. Dispatcher.Invoke blocks until each
    ''' SaveListItem call returns, so images are saved in list order and the counters checked after
    ''' each call are current.
    ''' </summary>
    Private Sub ProcessWaterMarks()
        Try
            WaterMarkInProgress = True
            FailedImages = 0
            SuccessiveFailed = 0

            For CurrentImage As Integer = 0 To lstImages.Items.Count - 1
                lstImages.Dispatcher.Invoke(New SaveListBoxItem(AddressOf SaveListItem), CurrentImage)

                ' The prompt appears when the third failure in a row happens. If the user
                ' continues, the count goes past 3, so it does not ask again until a success
                ' resets it.
                If SuccessiveFailed = 3 Then
                    If MsgBox(General.Phrases.Item("187") & Environment.NewLine & Environment.NewLine & General.Phrases.Item("188") & Environment.NewLine & Environment.NewLine & General.Phrases.Item("189"), MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        Exit For
                    End If
                End If

            Next

            If FailedImages = 0 Then
                MsgBox(General.Phrases.Item("15"), MsgBoxStyle.Information)
            Else
                Dim ErrorMessage As String = General.Phrases.Item("14") & Environment.NewLine & Environment.NewLine
                ErrorMessage += General.Phrases.Item("190") & Environment.NewLine & Environment.NewLine
                ErrorMessage += General.Phrases.Item("191") & Environment.NewLine & Environment.NewLine
                ErrorMessage += General.Phrases.Item("192")
                MsgBox(ErrorMessage, MsgBoxStyle.Exclamation)
            End If

            ' Controls are re-enabled through the dispatcher because this thread does not own
            ' them. The Catch branch does the same, so an exception does not leave the window
            ' disabled.
            Dispatcher.Invoke(New EnableDisableControls(AddressOf EnableControls))

            WaterMarkInProgress = False

        Catch ex As Exception
            MsgBox(General.Phrases.Item("41") + ex.ToString)
            Dispatcher.Invoke(New EnableDisableControls(AddressOf EnableControls))
            WaterMarkInProgress = False
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing for an empty list. Otherwise it reads the options dialog's result, resets every
    ''' item's status icon, and starts the batch on its own thread so the UI thread stays free to
    ''' run the dispatched saves.
    ''' </summary>
    Private Sub btnBatchSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuStartWatermarking.Click, btnBatchSave.Click
        If lstImages.Items.Count < 1 Then
            MsgBox(General.Phrases.Item("30"), MsgBoxStyle.OkOnly)
            Exit Sub
        End If

        ' Proceed is reset before showing the reused dialog, so closing it without confirming
        ' counts as cancel.
        OutputOptionsWindow.Instance.Proceed = False
        OutputOptionsWindow.Instance.ShowDialog()

        If OutputOptionsWindow.Instance.Proceed Then
            Try
                Dim CheckSource As New Uri("/uMark3;component/Images/uMark16.png", UriKind.Relative)
                Dim ListBoxItem As ListBoxItem
                Dim StackPanel As StackPanel

                For Idx As Integer = 0 To lstImages.Items.Count - 1

                    ListBoxItem = lstImages.Items.Item(Idx)
                    StackPanel = ListBoxItem.Content
                    CType(StackPanel.Children.Item(0), Image).Source = New System.Windows.Media.Imaging.BitmapImage(CheckSource)

                Next

                DisableControls()
                ' The options are captured once here, and SaveListItem reads them for every image
                ' in the batch.
                OutputFormat = OutputOptionsWindow.Instance.OutputFormat

                'Watermark Images here
                Dim NewWaterMarkThread As New Thread(AddressOf ProcessWaterMarks)

                ' The thread is STA, as the UI calls made by ProcessWaterMarks, such as message
                ' boxes, expect. Being a background thread, it does not keep the process alive
                ' after the window closes.
                NewWaterMarkThread.SetApartmentState(ApartmentState.STA)
                NewWaterMarkThread.IsBackground = True
                NewWaterMarkThread.Start()

            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Pads on the left with zeros, so ("7", 3) gives "007", while a string already long enough,
    ''' such as ("1234", 3), is returned unchanged.
    ''' </summary>
    Private Function AdjustLength(ByVal Num As String, ByVal Len As Integer) As String
        'adjusts a string by padding 0's before it to reach a certain length

        If Num.Length < Len Then
            Do While Num.Length < Len
                Num = "0" & Num
            Loop
        End If

        Return Num
    End Function

    ''' <summary>
    ''' Joins every item's full path with a ";" after each one, so two items give "a.jpg;b.jpg;" and
    ''' an empty list gives "".
    ''' </summary>
    Public Function GetImageList() As String
        Dim ImageList As String = ""

        For Each ImageItem As ListBoxItem In lstImages.Items
            ImageList = ImageList & CStr(CType(CType(ImageItem.Content, StackPanel).Children.Item(1), Label).Content) & ";"
        Next

        Return ImageList
    End Function

    Private Sub btnAddFolder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAddFolder.Click, btnAddFolder.Click
        Main.ImageAmountMsg = False
        Dim ResultDilog As New AddFolder

        If ResultDilog.ShowDialog() Then

            ' Entries are matched exactly against lower-cased extensions that include the dot, so
            ' they only match when written like ".jpg".
            Dim ExtensionList() As String = ResultDilog.ExtensionList.Split(CChar(";"))

            AddImagesfromFolder(ResultDilog.Directory, ExtensionList, ResultDilog.IncludeSubdirectories)

            'Selects first image if there is no selecetd image
            If lstImages.HasItems And lstImages.SelectedIndex = -1 Then lstImages.SelectedIndex = 0

        End If
    End Sub

    ''' <summary>
    ''' Walks the folder tree recursively. Each call has its own Try, so an unreadable subfolder is
    ''' skipped while its siblings are still scanned, but a failure partway through a folder drops
    ''' the rest of that folder.
    ''' </summary>
    Private Sub AddImagesfromFolder(ByVal FolderName As String, ByVal Extenstions As String(), ByVal IncludeSubdirectories As Boolean)
        Try
            For Each ImageFile As String In Directory.GetFiles(FolderName)
                If Extenstions.Contains(Path.GetExtension(ImageFile).ToLower) Then AddImageToList(ImageFile)
            Next

            If IncludeSubdirectories Then
                For Each SubFolder As String In Directory.GetDirectories(FolderName)
                    AddImagesfromFolder(SubFolder, Extenstions, IncludeSubdirectories)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub mniOpenImages_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniOpenImages.Click
        Main.ImageAmountMsg = False
        Dim Ofd As New OpenFileDialog

        ' Each filter is a description and pattern pair separated by "|". The first entry combines
        ' every supported extension.
        Ofd.Filter = "Images|*.jpg; *.jpeg; *.bmp; *.png; *.gif; *.tif; *.tiff"
        Ofd.Filter += "|BMP Images|*.bmp"
        Ofd.Filter += "|GIF Images|*.gif"
        Ofd.Filter += "|JPG Images|*.jpg; *.jpeg"
        Ofd.Filter += "|PNG Images|*.png"
        Ofd.Filter += "|TIFF Images|*.tif; *.tiff"

        Ofd.Multiselect = True

        If Ofd.ShowDialog() = True Then
            For Each ImageFile As String In Ofd.FileNames
                AddImageToList(ImageFile)
            Next

            'Selects first image if there is no selecetd image
            If lstImages.HasItems And lstImages.SelectedIndex = -1 Then lstImages.SelectedIndex = 0

        End If
    End Sub

    Private Sub mniMoveUp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniMoveUp.Click
        MoveUp()
    End Sub

    Private Sub mniDeleteWatermark_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniDeleteWatermark.Click
        RemoveSelectedWatermark()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole watermark list to swap two entries. Every label is taken off the canvas,
    ''' the list is cleared, the two Watermark objects are swapped, and AddWaterMarkItem re-adds
    ''' them all in the new order.
    ''' </summary>
    Private Sub MoveWaterMarks(ByVal FirstIndex As Integer, ByVal SecondIndex As Integer)
        Dim WaterMarks As New List(Of Watermark)

        For i As Integer = 0 To lvWatermarks.Items.Count - 1
            Dim ThisWaterMark As Watermark = lvWatermarks.Items.Item(i).tag
            WaterMarks.Add(ThisWaterMark)

            CanvasPreview.Children.Remove(FindLabel(ThisWaterMark.LabelName))
        Next

        lvWatermarks.Items.Clear()

        Dim tempwatermark As Watermark = WaterMarks.Item(FirstIndex)
        WaterMarks.Item(FirstIndex) = WaterMarks.Item(SecondIndex)
        WaterMarks.Item(SecondIndex) = tempwatermark

        For Each WatermarkItem As Watermark In WaterMarks
            AddWaterMarkItem(WatermarkItem)
        Next
    End Sub

    ''' <summary>
    ''' Clearing the list inside MoveWaterMarks resets the selection, so the index is saved first.
    ''' Selecting index 2 swaps items 2 and 1 and then selects 1.
    ''' </summary>
    Private Sub MoveUp()
        If lvWatermarks.SelectedIndex <> -1 AndAlso lvWatermarks.SelectedIndex > 0 Then
            Dim tempIdx As Integer = lvWatermarks.SelectedIndex
            MoveWaterMarks(lvWatermarks.SelectedIndex, lvWatermarks.SelectedIndex - 1)
            lvWatermarks.SelectedIndex = tempIdx - 1
        End If
    End Sub

    ''' <summary>
    ''' The mirror of MoveUp: index 2 swaps items 3 and 2 and then selects 3. The last item cannot
    ''' move down.
    ''' </summary>
    Private Sub MoveDown()
        If lvWatermarks.SelectedIndex <> -1 AndAlso lvWatermarks.SelectedIndex < lvWatermarks.Items.Count - 1 Then
            Dim tempIdx As Integer = lvWatermarks.SelectedIndex
            MoveWaterMarks(lvWatermarks.SelectedIndex + 1, lvWatermarks.SelectedIndex)
            lvWatermarks.SelectedIndex = tempIdx + 1
        End If
    End Sub

    ''' <summary>
    ''' Removes the selected entry's canvas label and then its list item. The selection moves to the
    ''' previous entry, so removing index 3 selects 2.
    ''' </summary>
    Private Sub RemoveSelectedWatermark()
        If lvWatermarks.SelectedIndex <> -1 Then
            Dim tempIdx As Integer = lvWatermarks.SelectedIndex

            Dim ThisWaterMark As Watermark = lvWatermarks.Items.Item(lvWatermarks.SelectedIndex).tag
            Dim ThisControl As Label

            ThisControl = FindLabel(ThisWaterMark.LabelName)
            CanvasPreview.Children.Remove(ThisControl)

            lvWatermarks.Items.RemoveAt(lvWatermarks.SelectedIndex)

            If tempIdx > 0 Then
                lvWatermarks.SelectedIndex = tempIdx - 1
            Else
                If tempIdx = lstImages.Items.Count And lstImages.Items.Count = 0 Then
                    lvWatermarks.SelectedIndex = -1
                ElseIf tempIdx = 0 Then
                    lvWatermarks.SelectedIndex = tempIdx
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each label is removed from the canvas before the list is cleared, because the labels are
    ''' found through the Watermark stored in each item's tag.
    ''' </summary>
    Private Sub RemoveAllWateMarks()
        For i As Integer = 0 To lvWatermarks.Items.Count - 1

            Dim ThisWaterMark As Watermark = lvWatermarks.Items.Item(i).tag
            Dim ThisControl As Label

            ThisControl = FindLabel(ThisWaterMark.LabelName)
            CanvasPreview.Children.Remove(ThisControl)

        Next
        lvWatermarks.Items.Clear()
    End Sub

End Class

''' <summary>
''' Matches SaveListItem's signature so ProcessWaterMarks can pass it to Dispatcher.Invoke with the
''' list index as its argument.
''' </summary>
Public Delegate Function SaveListBoxItem(ByVal i As Integer) As Boolean
''' <summary>
''' Wraps EnableControls so the worker thread can run it on the UI dispatcher.
''' </summary>
Public Delegate Sub EnableDisableControls()
