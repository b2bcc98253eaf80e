' Saves and reloads named sets of watermarks as indented UTF-8 XML files with the .ucs extension
' under SettingsDir, and handles several list, preview and menu buttons. Saving walks lvWatermarks
' in display order, reads each item's Tag as a Watermark and writes one Watermark element per
' item. Loading first drops any list items and canvas labels that came from the same set, then
' parses the file and hands each rebuilt Watermark to AddWaterMarkItem. LoadedSettings holds the
' names of the sets loaded so far and decides whether saving offers to overwrite the single loaded
' set. When Mode is "Free", both saving and loading call ProFeatureLimitation instead.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Xml

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' With an empty watermark list nothing happens, and no message is shown.
    ''' </summary>
    Private Sub mniSaveWatermarks_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniSaveWatermarks.Click, btnSaveWatermark.Click
        If lvWatermarks.Items.Count > 0 Then
            If Mode <> "Free" Then
                Dim showNormalYesNo As Boolean
                Dim WatermarkSet As String
                ' When exactly one set is loaded, the user is offered its name; answering Yes
                ' reuses it and clears showNormalYesNo, so the later overwrite prompt is skipped.
                ' With zero or several loaded sets, or on No, a name is asked for and an existing
                ' file of that name must be confirmed with Phrases("2").
                If LoadedSettings.Count <> 1 Then
                    WatermarkSet = InputBox(Phrases("17"), Phrases("37"))
                    showNormalYesNo = True
                Else
                    If MsgBox(Phrases("29") & LoadedSettings(0) & "?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        WatermarkSet = LoadedSettings(0)
                        showNormalYesNo = False
                    Else
                        WatermarkSet = InputBox(Phrases("17"), Phrases("37"))
                        showNormalYesNo = True
                    End If
                End If

                ' If the settings folder cannot be created, the handler stops before asking about
                ' overwriting or writing anything.
                If Not Directory.Exists(SettingsDir) Then
                    Try
                        Directory.CreateDirectory(SettingsDir)
                    Catch ex As Exception
                        MsgBox(Phrases("193") & Environment.NewLine & Phrases("192"), MsgBoxStyle.Exclamation)
                        Return
                    End Try
                End If

                ' A cancelled or blank InputBox yields an empty name, so no file is written.
                If Not String.IsNullOrEmpty(WatermarkSet) Then
                    ' The path is built by plain concatenation, so SettingsDir needs a trailing
                    ' separator; a set named Logo becomes SettingsDir followed by Logo.ucs.
                    Dim Setting As String = SettingsDir + WatermarkSet + ".ucs"
                    If File.Exists(Setting) And showNormalYesNo = True Then
                        If MsgBox(Phrases("2"), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return
                    End If
                    Dim xmlsettings As New XmlWriterSettings()
                    xmlsettings.Indent = True
                    xmlsettings.Encoding = Encoding.UTF8
                    Try
                        Dim Writer As XmlWriter = XmlWriter.Create(Setting, xmlsettings)
                        Writer.WriteStartDocument()
                        Writer.WriteStartElement("Watermarklist")
                        ' Element order here must match LoadSetting, which reads the Font children
                        ' by position rather than by name.
                        For i As Integer = 0 To lvWatermarks.Items.Count - 1
                            Dim wm As Watermark = lvWatermarks.Items(i).tag
                            Writer.WriteStartElement("Watermark")
                            ' The name attribute comes first and type second, because LoadSetting
                            ' reads the type as attribute index 1.
                            Writer.WriteAttributeString("name", wm.LabelName)
                            ' Type and Position pass through VB's implicit string conversion, and
                            ' LoadSetting turns the stored text back into the enums with CType, so
                            ' the two conversions must stay compatible.
                            Writer.WriteAttributeString("type", wm.Type)
                            If wm.Type = WatermarkType.Text Then
                                Writer.WriteElementString("Text", wm.Text)
                                Writer.WriteStartElement("Font")
                                Writer.WriteElementString("Name", wm.FontFamily)
                                ' Booleans are stored as the text VB gives them, "True" or
                                ' "False", which CBool reads back.
                                Writer.WriteElementString("Bold", wm.FontBold)
                                Writer.WriteElementString("Italic", wm.FontItalic)
                                Writer.WriteElementString("Underline", wm.FontUnderline)
                                Writer.WriteElementString("Strike", wm.FontStrikethrough)
                                Writer.WriteElementString("Size", wm.FontSize)
                                ' IsRelative is the seventh Font child; LoadSetting only reads it
                                ' when seven children are present.
                                Writer.WriteElementString("IsRelative", wm.IsRelative)
                                Writer.WriteEndElement()
                                Writer.WriteElementString("Shadow", wm.Shadow)
                                ' Colors are stored as Color.ToString, for example "#FF000000" for
                                ' opaque black, a form that ColorConverter.ConvertFromString
                                ' parses on load.
                                Writer.WriteElementString("ShadowColor", wm.ShadowColor.ToString)
                                Writer.WriteElementString("Color", wm.TextColor.ToString)
                            ElseIf wm.Type = WatermarkType.Image Then
                                Writer.WriteElementString("LogoPath", wm.ImagePath)
                                Writer.WriteElementString("IsTransparent", wm.IsTransparent)
                                Writer.WriteElementString("TransparentColor", wm.TransparentColor.ToString)
                            End If
                            ' The placement, padding and tiling fields below are written for both
                            ' text and image watermarks.
                            Writer.WriteElementString("Transparency", wm.Transparency)
                            Writer.WriteElementString("Rotation", wm.Rotation)
                            Writer.WriteElementString("Position", wm.Position)
                            Writer.WriteElementString("PaddingTop", wm.PaddingTop)
                            Writer.WriteElementString("PaddingBottom", wm.PaddingBottom)
                            Writer.WriteElementString("PaddingLeft", wm.PaddingLeft)
                            Writer.WriteElementString("PaddingRight", wm.PaddingRight)
                            Writer.WriteElementString("CustomPositionLeft", wm.CustomPositionLeft)
                            Writer.WriteElementString("CustomPositionTop", wm.CustomPositionTop)
                            Writer.WriteElementString("HTiling", wm.HorizontalTiling)
                            Writer.WriteElementString("HSpacing", wm.HorizontalSpacing)
                            Writer.WriteElementString("VTiling", wm.VerticalTiling)
                            Writer.WriteElementString("VSpacing", wm.VerticalSpacing)
                            Writer.WriteEndElement()
                        Next
                        Writer.WriteEndElement()
                        Writer.WriteEndDocument()
                        ' Closing the writer flushes the buffered XML to the file.
                        Writer.Close()
                    Catch ex As Exception
                        MsgBox(Phrases("193") & Environment.NewLine & Phrases("192"), MsgBoxStyle.Exclamation)
                    End Try
                End If
            Else
                ProFeatureLimitation(Phrases("197"))
            End If
        End If
    End Sub
    Private Sub mniMoveDown_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniMoveDown.Click
        MoveDown()
    End Sub
    Private Sub btnMoveUp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnMoveUp.Click
        MoveUp()
    End Sub
    Private Sub btnMoveDown_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnMoveDown.Click
        MoveDown()
    End Sub
    Private Sub btnDeleteWatermark_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnDeleteWatermark.Click
        ' The removal popup is opened above the button rather than under the mouse.
        mnuRemoveWatermark.PlacementTarget = btnDeleteWatermark
        mnuRemoveWatermark.Placement = PlacementMode.Top
        mnuRemoveWatermark.IsOpen = True
    End Sub
    ''' <summary>
    ''' The LoadSettings dialog returns the chosen set's name without folder or extension, which
    ''' LoadSetting then combines with SettingsDir.
    ''' </summary>
    Private Sub mniAddSavedWatermark_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mniAddSavedWatermark.Click, mniLoadWatermarks.Click
        If Mode <> "Free" Then
            Dim Loadset As New LoadSettings
            If Loadset.ShowDialog Then
                Dim Setting = Loadset.Setting
                LoadSetting(Setting)
            End If
        Else
            ProFeatureLimitation(Phrases("197"))
        End If
    End Sub
    ''' <summary>
    ''' Reloading a set that is already shown replaces its watermarks rather than adding a second
    ''' copy of each.
    ''' </summary>
    Private Sub LoadSetting(ByVal Setting As String)
        'Remove existing settings
        Dim removed As New List(Of ListViewItem)
        ' Matching items are collected first and removed in a second loop, because removing them
        ' inside this indexed loop would shift the later items and skip some.
        For i As Integer = 0 To Me.lvWatermarks.Items.Count - 1
            Dim item As ListViewItem = Me.lvWatermarks.Items(i)
            If CType(item.Tag, Watermark).SettingName = Setting Then
                removed.Add(item)
                ' The watermark's canvas label is found by its LabelName and removed at the same
                ' time, so the preview and the list stay in step.
                CanvasPreview.Children.Remove(FindLabel(DirectCast(item.Tag, Watermark).LabelName))
            End If
        Next
        For i As Integer = 0 To removed.Count - 1
            lvWatermarks.Items.Remove(removed(i))
        Next
        'Read xml setting
        If Not LoadedSettings.Contains(Setting) Then LoadedSettings.Add(Setting)
        Dim Doc As New XmlDocument
        ' With no resolver, the document cannot pull in external DTDs or entities while it loads.
        Doc.XmlResolver = Nothing
        Dim Path = SettingsDir + Setting + ".ucs"
        Doc.Load(Path)
        ' The root must be Watermarklist, and each child is taken to be one Watermark element, as
        ' the save handler writes them.
        Dim scheme As XmlNode = Doc.SelectSingleNode("Watermarklist")
        Dim schemenodes As XmlNodeList = scheme.ChildNodes
        For Each node As XmlNode In schemenodes
            ' Attribute index 1 is the type, given the name-then-type order the save handler
            ' writes.
            Dim type As String = node.Attributes(1).Value
            Dim watermark As New Watermark(CType(type, WatermarkType))
            ' IsRelative starts as False, so files whose Font holds only six children load with
            ' absolute font sizes.
            watermark.IsRelative = False
            watermark.SettingName = Setting
            For i As Integer = 0 To node.ChildNodes.Count - 1
                Dim element As XmlElement = node.ChildNodes(i)
                Select Case element.Name
                    Case "Text"
                        watermark.Text = element.InnerText
                    Case "Font"
                        ' Font children are read by index: 0 Name, 1 Bold, 2 Italic, 3 Underline,
                        ' 4 Strike, 5 Size, and 6 IsRelative when present.
                        watermark.FontFamily = element.ChildNodes(0).ChildNodes(0).Value
                        watermark.FontBold = CBool(element.ChildNodes(1).ChildNodes(0).Value)
                        watermark.FontItalic = CBool(element.ChildNodes(2).ChildNodes(0).Value)
                        watermark.FontUnderline = CBool(element.ChildNodes(3).ChildNodes(0).Value)
                        watermark.FontStrikethrough = CBool(element.ChildNodes(4).ChildNodes(0).Value)
                        watermark.FontSize = CInt(element.ChildNodes(5).ChildNodes(0).Value)
                        If element.ChildNodes.Count = 7 Then watermark.IsRelative = CBool(element.ChildNodes(6).ChildNodes(0).Value)
                    Case "Shadow"
                        ' For simple elements, ChildNodes(0) is the text node holding the value.
                        watermark.Shadow = CBool(element.ChildNodes(0).Value)
                    Case "ShadowColor"
                        watermark.ShadowColor = ColorConverter.ConvertFromString(element.ChildNodes(0).Value)
                    Case "Color"
                        watermark.TextColor = ColorConverter.ConvertFromString(element.ChildNodes(0).Value)
                    Case "Transparency"
                        watermark.Transparency = CInt(element.ChildNodes(0).Value)
                    Case "Rotation"
                        watermark.Rotation = CInt(element.ChildNodes(0).Value)
                    Case "Position"
                        ' The stored Position text is converted back to the enum with CType, the
                        ' reverse of the implicit conversion used when saving.
                        watermark.Position = CType(element.ChildNodes(0).Value, WatermarkPosition)
                    Case "PaddingTop"
                        watermark.PaddingTop = CInt(element.ChildNodes(0).Value)
                    Case "PaddingBottom"
                        watermark.PaddingBottom = CInt(element.ChildNodes(0).Value)
                    Case "PaddingLeft"
                        watermark.PaddingLeft = CInt(element.ChildNodes(0).Value)
                    Case "PaddingRight"
                        watermark.PaddingRight = CInt(element.ChildNodes(0).Value)
                    Case "CustomPositionLeft"
                        watermark.CustomPositionLeft = CInt(element.ChildNodes(0).Value)
                    Case "CustomPositionTop"
                        watermark.CustomPositionTop = CInt(element.ChildNodes(0).Value)
                    Case "HTiling"
                        watermark.HorizontalTiling = CBool(element.ChildNodes(0).Value)
                    Case "HSpacing"
                        watermark.HorizontalSpacing = CInt(element.ChildNodes(0).Value)
                    Case "VTiling"
                        watermark.VerticalTiling = CBool(element.ChildNodes(0).Value)
                    Case "VSpacing"
                        watermark.VerticalSpacing = CInt(element.ChildNodes(0).Value)
                    ' The image-only elements appear only in image watermarks, and any element
                    ' name not listed here is ignored.
                    Case "LogoPath"
                        watermark.ImagePath = element.ChildNodes(0).Value
                    Case "IsTransparent"
                        watermark.IsTransparent = CBool(element.ChildNodes(0).Value)
                    Case "TransparentColor"
                        watermark.TransparentColor = ColorConverter.ConvertFromString(element.ChildNodes(0).Value)
                End Select
            Next
            ' Each watermark is added as soon as its elements are read, so the list follows the
            ' order of the file.
            AddWaterMarkItem(watermark)
        Next
    End Sub
    ''' <summary>
    ''' Every watermark control depends only on whether at least one image is listed, not on whether
    ''' any watermark exists.
    ''' </summary>
    Private Sub EnableDisableWaterMarkControls()
        If lstImages.Items.Count < 1 Then
            btnAddWatermark.IsEnabled = False
            btnDeleteWatermark.IsEnabled = False
            btnMoveUp.IsEnabled = False
            btnMoveDown.IsEnabled = False
            btnBatchSave.IsEnabled = False
            mnuWatermark.IsEnabled = False
            lvWatermarks.ContextMenu.IsEnabled = False
        Else
            btnAddWatermark.IsEnabled = True
            btnDeleteWatermark.IsEnabled = True
            btnMoveUp.IsEnabled = True
            btnMoveDown.IsEnabled = True
            btnBatchSave.IsEnabled = True
            mnuWatermark.IsEnabled = True
            lvWatermarks.ContextMenu.IsEnabled = True
        End If
    End Sub
    Private Sub btnRemoveImage_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnRemoveImage.Click
        mnuRemoveImage.PlacementTarget = btnRemoveImage
        mnuRemoveImage.Placement = PlacementMode.Top
        mnuRemoveImage.IsOpen = True
    End Sub
    ''' <summary>
    ''' After removal the selection moves to the previous image. For example, removing index 3
    ''' selects 2, removing index 0 of three images selects the new first image, and removing the
    ''' last remaining image clears the preview.
    ''' </summary>
    Private Sub RemoveSelectedImage()
        If lstImages.SelectedIndex <> -1 Then
            Dim selected As Integer = Me.lstImages.SelectedIndex
            lstImages.Items.RemoveAt(selected)
            If selected > 0 Then
                lstImages.SelectedIndex = selected - 1
            ElseIf selected = lstImages.Items.Count And lstImages.Items.Count = 0 Then
                Me.lstImages.SelectedIndex = -1
                imgPreview.Source = Nothing
                imgPreview.Tag = Nothing
                Me.CanvasPreview.Visibility = Windows.Visibility.Hidden
                statusbarDetails.Content = General.Phrases("211")
                DisableViewControls()
            ElseIf selected = 0 Then
                Me.lstImages.SelectedIndex = selected
            End If
            EnableDisableWaterMarkControls()
            ' With this menu option checked, the canvas is hidden after any removal, even when
            ' another image stays selected.
            If mnuMakeImageInvisibleOnListsChanged.IsChecked Then CanvasPreview.Visibility = Windows.Visibility.Hidden
        End If
    End Sub
    Private Sub mniEditWatermarkSettings_Click(sender As Object, e As RoutedEventArgs) Handles mniEditWatermarkSettings.Click, btnEditWatermark.Click
        EditWatermark()
    End Sub
    ''' <summary>
    ''' Passes the canvas's ActualWidth and ActualHeight, rounded by CInt, and puts the first frame
    ''' of the result on the clipboard.
    ''' </summary>
    Private Sub mnuCopyToClipboard_Click(sender As Object, e As RoutedEventArgs) Handles mnuCopyToClipboard.Click, btnCopyClipboard.Click
        ' The preview is taken as the full-screen view takes it.
        Clipboard.SetImage(getImageFromControl(CanvasPreview, ".bmp", 90, "", CInt(CanvasPreview.ActualWidth), CInt(CanvasPreview.ActualHeight)).Frames(0))
    End Sub
    Private Sub btnFullScreen_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnFullScreen.Click, mniFullScreen.Click
        ' The canvas is captured with the same arguments as the clipboard copy and shown in a
        ' modal FullScreen window.
        Dim fullscreenwindow As New FullScreen
        Try
            DoEvents()
            fullscreenwindow.FullScreenImage.Source = getImageFromControl(CanvasPreview, ".bmp", 90, "", CInt(CanvasPreview.ActualWidth), CInt(CanvasPreview.ActualHeight)).Frames(0)
            fullscreenwindow.ShowDialog()
            ' Once the modal window closes, the preview layout is restored by FullSize or
            ' FitScreen, according to FitScreenMode.
            If Not FitScreenMode Then
                FullSize()
            Else
                FitScreen()
            End If
        Catch ex As Exception
            ' On any failure the window is closed if it is active, Phrases("18") is shown, and the
            ' layout is restored just as on success.
            If fullscreenwindow.IsActive Then fullscreenwindow.Close()
            MsgBox(Phrases("18"))
            If Not FitScreenMode Then
                FullSize()
            Else
                FitScreen()
            End If
        End Try
    End Sub
End Class
