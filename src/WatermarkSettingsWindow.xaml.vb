Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Edits one watermark live. There is a single instance: closing only hides it, so ShowDialog can
''' be called again for the next watermark.
''' </summary>
Public Class WatermarkSettingsWindow

    ''' <summary>
    ''' Keeps one Watermark object and the dialog's controls in step, so the main window's preview
    ''' follows each edit as it is made. Assigning WMark fills the controls through ShowWMark while
    ''' Loading is raised. After that, each user edit reaches Control_Changed, which copies the
    ''' controls into the object. It then calls the owner's AddWaterMarkItem the first time the
    ''' watermark has something to show, and RefreshWaterMark after that. The owner has to be a
    ''' MainWindow, because Control_Changed casts Owner to one. The insert list, the
    ''' special-character button and the colour buttons all feed into that same path.
    ''' </summary>
    Private Shared _Instance As WatermarkSettingsWindow
    Private _WMark As Watermark
    ' True while WMark is being shown in the controls, so their events do not write back.
    Private Loading As Boolean

    Public Shared ReadOnly Property Instance As WatermarkSettingsWindow
        Get
            ' The instance is created on first access, and no Owner is set here, so Owner must be
            ' assigned before any edit reaches Control_Changed.
            If _Instance Is Nothing Then _Instance = New WatermarkSettingsWindow
            Return _Instance
        End Get
    End Property

    Public Property WMark As Watermark
        Get
            Return _WMark
        End Get
        Set(value As Watermark)
            _WMark = value
            ' The controls are refilled at once, and nothing is written back during the refill
            ' because ShowWMark raises Loading.
            ShowWMark()
        End Set
    End Property

    Private Sub WatermarkSettingsWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' The items are plain font-name strings, so ShowWMark can select by FontFamily and
        ' Control_Changed can read it back with CStr.
        For Each fontName As String In Fonts.SystemFontFamilies.Select(Function(f) f.Source).OrderBy(Function(s) s)
            cmbFont.Items.Add(fontName)
        Next
    End Sub

    ''' <summary>
    ''' Fills the insert list with the file macros and the EXIF tags that ParseMacros replaces.
    ''' </summary>
    Public Sub LoadEXIFTags()
        cmbInsert.Items.Clear()
        ' Captions and macros alternate in this array, so the loop below steps by two and each
        ' pair must stay together. For example, i = 2 adds "Image name with extension" with
        ' "<<IMGNAMEEXT>>".
        Dim macros() As String = {"Image name", "<<IMGNAME>>", "Image name with extension", "<<IMGNAMEEXT>>", _
            "Folder", "<<FOLDER>>", "Full path", "<<FULLPATH>>", "Creation date", "<<CREATEDATE>>", _
            "Modification date", "<<MODDATE>>"}
        For i As Integer = 0 To macros.Length - 1 Step 2
            AddInsertItem(macros(i), macros(i + 1))
        Next
        For Each tag As ExifTag In General.ExifTags
            ' Each EXIF tag becomes a macro built from its number, and these are listed after the
            ' six file macros.
            AddInsertItem(tag.Name, "<<EXIF:" & tag.Number & ">>")
        Next
    End Sub

    Private Sub AddInsertItem(Caption As String, Macro As String)
        Dim cbi As New ComboBoxItem
        cbi.Content = Caption
        ' Only the caption is shown to the user, while the macro text is carried in Tag for
        ' cmbInsert_SelectionChanged to read.
        cbi.Tag = Macro
        cmbInsert.Items.Add(cbi)
    End Sub

    Private Sub ShowWMark()
        Loading = True
        With _WMark
            ' Only the group for the watermark's type is visible, but both groups' controls are
            ' still filled below.
            gbText.Visibility = If(.Type = WatermarkType.Text, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
            gbImage.Visibility = If(.Type = WatermarkType.Image, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)

            txtText.Text = .Text
            cmbFont.SelectedItem = .FontFamily
            txtFontSize.Text = .FontSize.ToString
            chkRelative.IsChecked = .IsRelative
            chkBold.IsChecked = .FontBold
            chkItalic.IsChecked = .FontItalic
            chkUnderline.IsChecked = .FontUnderline
            chkStrikethrough.IsChecked = .FontStrikethrough
            btnTextColor.Background = New SolidColorBrush(.TextColor)
            chkShadow.IsChecked = .Shadow
            btnShadowColor.Background = New SolidColorBrush(.ShadowColor)

            txtImagePath.Text = .ImagePath
            chkTransparent.IsChecked = .IsTransparent
            btnTransparentColor.Background = New SolidColorBrush(.TransparentColor)

            ' Setting the sliders raises ValueChanged, which would call Control_Changed if Loading
            ' were not already True.
            sldTransparency.Value = .Transparency
            sldRotation.Value = .Rotation
            chkHorizontalTiling.IsChecked = .HorizontalTiling
            txtHorizontalSpacing.Text = .HorizontalSpacing.ToString
            chkVerticalTiling.IsChecked = .VerticalTiling
            txtVerticalSpacing.Text = .VerticalSpacing.ToString
            txtPaddingLeft.Text = .PaddingLeft.ToString
            txtPaddingTop.Text = .PaddingTop.ToString
            txtPaddingRight.Text = .PaddingRight.ToString
            txtPaddingBottom.Text = .PaddingBottom.ToString
        End With
        ' ShowPosition saves and restores Loading, so Loading stays True here until the next line
        ' clears it.
        ShowPosition()
        Loading = False
    End Sub

    ''' <summary>
    ''' Position and custom offsets are also set by dragging on the preview.
    ''' </summary>
    Private Sub ShowPosition()
        ' Saving the previous flag lets this run both inside ShowWMark and on its own from
        ' Activated, without clearing Loading too early.
        Dim wasLoading As Boolean = Loading
        Loading = True
        ' The combo index is used as the WatermarkPosition value, and Control_Changed converts it
        ' back the same way, so the combo items must stay in the enum's order.
        cmbPosition.SelectedIndex = _WMark.Position
        txtCustomLeft.Text = _WMark.CustomPositionLeft.ToString
        txtCustomTop.Text = _WMark.CustomPositionTop.ToString
        Loading = wasLoading
    End Sub

    Private Sub WatermarkSettingsWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Only the position and the offsets are re-read on activation, since those are the values
        ' that change while the dialog is in the background.
        If _WMark IsNot Nothing Then ShowPosition()
    End Sub

    ''' <summary>
    ''' Returns the number in the box, or the old value when the box holds no number.
    ''' </summary>
    Private Function Num(tb As TextBox, OldValue As Integer) As Integer
        Dim n As Integer
        ' For example, "12" gives 12, but "" or "1x" returns OldValue, so a half-typed entry
        ' leaves the field unchanged instead of setting it to zero.
        If Integer.TryParse(tb.Text, n) Then Return n
        Return OldValue
    End Function

    ''' <summary>
    ''' Copies the controls into WMark, then adds it to the owner once it has something to show,
    ''' or refreshes it when it was already added.
    ''' </summary>
    Private Sub Control_Changed() Handles txtText.TextChanged, cmbFont.SelectionChanged, txtFontSize.TextChanged, _
        chkRelative.Click, chkBold.Click, chkItalic.Click, chkUnderline.Click, chkStrikethrough.Click, chkShadow.Click, _
        txtImagePath.TextChanged, chkTransparent.Click, sldTransparency.ValueChanged, sldRotation.ValueChanged, _
        cmbPosition.SelectionChanged, txtCustomLeft.TextChanged, txtCustomTop.TextChanged, _
        chkHorizontalTiling.Click, txtHorizontalSpacing.TextChanged, chkVerticalTiling.Click, txtVerticalSpacing.TextChanged, _
        txtPaddingLeft.TextChanged, txtPaddingTop.TextChanged, txtPaddingRight.TextChanged, txtPaddingBottom.TextChanged

        ' The null check also covers events raised while the controls are first built, before any
        ' watermark has been assigned.
        If Loading OrElse _WMark Is Nothing Then Exit Sub

        With _WMark
            ' Only the content field that matches the type is copied; font, tiling and padding
            ' fields are copied for both types.
            If .Type = WatermarkType.Text Then
                .Text = txtText.Text
            Else
                .ImagePath = txtImagePath.Text
            End If
            ' When no font is selected, the old family is kept.
            If cmbFont.SelectedItem IsNot Nothing Then .FontFamily = CStr(cmbFont.SelectedItem)
            .FontSize = Num(txtFontSize, .FontSize)
            .IsRelative = chkRelative.IsChecked.Value
            .FontBold = chkBold.IsChecked.Value
            .FontItalic = chkItalic.IsChecked.Value
            .FontUnderline = chkUnderline.IsChecked.Value
            .FontStrikethrough = chkStrikethrough.IsChecked.Value
            .Shadow = chkShadow.IsChecked.Value
            .IsTransparent = chkTransparent.IsChecked.Value

            ' CInt rounds halves to even, so a slider value of 44.5 gives 44 and 45.5 gives 46.
            .Transparency = CInt(sldTransparency.Value)
            .Rotation = CInt(sldRotation.Value)
            .Position = CType(cmbPosition.SelectedIndex, WatermarkPosition)
            .CustomPositionLeft = Num(txtCustomLeft, .CustomPositionLeft)
            .CustomPositionTop = Num(txtCustomTop, .CustomPositionTop)
            .HorizontalTiling = chkHorizontalTiling.IsChecked.Value
            .HorizontalSpacing = Num(txtHorizontalSpacing, .HorizontalSpacing)
            .VerticalTiling = chkVerticalTiling.IsChecked.Value
            .VerticalSpacing = Num(txtVerticalSpacing, .VerticalSpacing)
            .PaddingLeft = Num(txtPaddingLeft, .PaddingLeft)
            .PaddingTop = Num(txtPaddingTop, .PaddingTop)
            .PaddingRight = Num(txtPaddingRight, .PaddingRight)
            .PaddingBottom = Num(txtPaddingBottom, .PaddingBottom)

            ' AddWaterMarkItem sets LabelName, so a watermark without one has not been added yet.
            If .LabelName Is Nothing Then
                ' For example, a new text watermark with the text "   " is not added yet; once "A"
                ' is typed, it is added. An image watermark is only added once its path names an
                ' existing file.
                If (.Type = WatermarkType.Text AndAlso Not String.IsNullOrWhiteSpace(.Text)) OrElse _
                    (.Type = WatermarkType.Image AndAlso File.Exists(.ImagePath)) Then
                    CType(Owner, MainWindow).AddWaterMarkItem(_WMark)
                End If
            Else
                CType(Owner, MainWindow).RefreshWaterMark(_WMark)
            End If
        End With
    End Sub

    Private Sub InsertAtCaret(Value As String)
        Dim caret As Integer = txtText.CaretIndex
        ' Setting Text raises TextChanged, so the watermark is updated as well. The caret moves
        ' past the insertion: at caret 3, inserting "<<FOLDER>>" (10 characters) moves it to 13.
        txtText.Text = txtText.Text.Insert(caret, Value)
        txtText.CaretIndex = caret + Value.Length
        txtText.Focus()
    End Sub

    Private Sub cmbInsert_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbInsert.SelectionChanged
        If cmbInsert.SelectedIndex < 0 Then Exit Sub
        Dim macro As String = CStr(CType(cmbInsert.SelectedItem, ComboBoxItem).Tag)
        ' Clearing the selection lets the same entry be picked again next time; the
        ' SelectionChanged this raises is ignored by the check above.
        cmbInsert.SelectedIndex = -1
        InsertAtCaret(macro)
    End Sub

    Private Sub btnSpecialChar_Click(sender As Object, e As RoutedEventArgs) Handles btnSpecialChar.Click
        Dim scw As New SpecialCharWindow
        scw.Owner = Me
        ' ShowDialog returns a nullable Boolean, so the character is inserted only when the result
        ' is True, not when it is False or Nothing.
        If scw.ShowDialog() = True Then InsertAtCaret(scw.SelectedCharacter)
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowse.Click
        Dim ofd As New Microsoft.Win32.OpenFileDialog
        ofd.Filter = "Image files|*.bmp;*.gif;*.jpg;*.jpeg;*.png;*.tif;*.tiff;*.ico|All files|*.*"
        If ofd.ShowDialog() = True Then txtImagePath.Text = ofd.FileName
    End Sub

    ''' <summary>
    ''' Shows the Windows Forms colour dialog; returns the chosen colour, or the old one on cancel.
    ''' </summary>
    Private Function PickColor(OldColor As Color, Swatch As Button) As Color
        Dim cd As New System.Windows.Forms.ColorDialog
        ' The WPF colour is copied into a System.Drawing colour channel by channel, including
        ' alpha.
        cd.Color = System.Drawing.Color.FromArgb(OldColor.A, OldColor.R, OldColor.G, OldColor.B)
        If cd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            ' The chosen colour is also painted on the swatch; on cancel, both the colour and the
            ' swatch stay as they were.
            OldColor = Color.FromArgb(cd.Color.A, cd.Color.R, cd.Color.G, cd.Color.B)
            Swatch.Background = New SolidColorBrush(OldColor)
        End If
        Return OldColor
    End Function

    Private Sub btnTextColor_Click(sender As Object, e As RoutedEventArgs) Handles btnTextColor.Click
        ' Control_Changed never reads colours from the controls, so this assignment is what stores
        ' the colour. The call below then adds the watermark to the owner or refreshes it there.
        _WMark.TextColor = PickColor(_WMark.TextColor, btnTextColor)
        Control_Changed()
    End Sub

    Private Sub btnShadowColor_Click(sender As Object, e As RoutedEventArgs) Handles btnShadowColor.Click
        _WMark.ShadowColor = PickColor(_WMark.ShadowColor, btnShadowColor)
        Control_Changed()
    End Sub

    Private Sub btnTransparentColor_Click(sender As Object, e As RoutedEventArgs) Handles btnTransparentColor.Click
        _WMark.TransparentColor = PickColor(_WMark.TransparentColor, btnTransparentColor)
        Control_Changed()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Close raises Closing, which cancels the close and hides the window instead.
        Me.Close()
    End Sub

    Private Sub WatermarkSettingsWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' The window is reused, so it is only hidden.
        e.Cancel = True
        Me.Hide()
    End Sub

End Class
