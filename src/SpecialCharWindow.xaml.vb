Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class SpecialCharWindow
    ''' <summary>
    ''' Holds the character from the most recent click. If the user confirms without clicking any
    ''' character, it keeps the default Char value.
    ''' </summary>
    Public SelectedCharacter As Char
    ''' <summary>
    ''' The label that is currently highlighted, so the next click can reset its background to
    ''' white.
    ''' </summary>
    Private PrevLabel As Label

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub SetLanguage()
        If General.Lang <> "en" Then
            Me.Title = General.Phrases("65")

            Me.btnOK.Content = General.Phrases("99")
            Me.btnCancel.Content = General.Phrases("145")
        End If

    End Sub

    Private Sub SpecialCharWindow_Initialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Cleared first so that a repeated Loaded event does not add duplicate labels.
        wpChars.Children.Clear()

        'get character codes between 127 and 255
        For i As Integer = 127 To 255
            Dim objLabel As New Label
            objLabel.IsTabStop = True
            objLabel.Content = Chr(i)
            objLabel.FontSize = 24

            objLabel.FontFamily = New System.Windows.Media.FontFamily("Verdana")
            objLabel.FontWeight = FontWeights.Bold
            objLabel.Cursor = Input.Cursors.Hand

            objLabel.Background = Brushes.White

            ' All labels share these handlers, which find their label through sender.
            AddHandler objLabel.MouseEnter, AddressOf Label_MouseEnter
            AddHandler objLabel.MouseLeave, AddressOf Label_MouseLeave
            AddHandler objLabel.MouseDown, AddressOf Label_MouseDown
            AddHandler objLabel.MouseDoubleClick, AddressOf Label_MouseDoubleclick

            wpChars.Children.Add(objLabel)
        Next

    End Sub

    Private Sub Label_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim objLabel As Label = CType(sender, Label)
        ' Content was set from Chr, so it converts straight back to Char.
        SelectedCharacter = CType(objLabel.Content, Char)
        lblSelectedChar.Content = SelectedCharacter
        ' On the first click no label is highlighted yet.
        If (Not PrevLabel Is Nothing) Then
            PrevLabel.Background = Brushes.White
        End If
        objLabel.Background = Brushes.LightSkyBlue
        PrevLabel = objLabel
    End Sub

    Private Sub Label_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim objLabel As Label = CType(sender, Label)
        ' The selected label keeps its light-blue highlight while hovered; only other labels turn
        ' yellow. The test compares references against the shared Brushes instance that
        ' Label_MouseDown assigns.
        If (Not (objLabel.Background Is Brushes.LightSkyBlue)) Then
            objLabel.Background = Brushes.Yellow
        End If
    End Sub

    Private Sub Label_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim objLabel As Label = CType(sender, Label)
        If (Not (objLabel.Background Is Brushes.LightSkyBlue)) Then
            objLabel.Background = Brushes.White
        End If
    End Sub

    Private Sub Label_MouseDoubleclick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' The MouseDown that comes before a double-click has already set SelectedCharacter, so
        ' closing with True returns the clicked character.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Me.DialogResult = True
        Me.Close()
    End Sub

End Class
