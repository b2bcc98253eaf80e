Imports System.Xml
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class SetLanguage

    ''' <summary>
    ''' Shows the download panel with a placeholder entry while the remote catalog downloads, then
    ''' fills the list with one item per language. Any failure empties the list and disables the
    ''' download button.
    ''' </summary>
    Private Sub hlMoreLanguages_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles hlMoreLanguages.Click
        gbLanguages.Visibility = Windows.Visibility.Visible

        Dim lbi As New ListBoxItem
        lbi.Content = General.Phrases("181")
        lbLanguages.Items.Add(lbi)

        ' The wait cursor and DoEvents let the panel and placeholder draw before the synchronous
        ' download below blocks the UI thread.
        Cursor = Cursors.Wait

        General.DoEvents()
        Try

            Dim strXMLServerLocation As String = "http://languages.example/Products/uMark/Lang/default.xml"

            Dim result As String
            Using webClient As New System.Net.WebClient
                ' UTF-8 decoding keeps non-ASCII language names in the catalog intact.
                webClient.Encoding = System.Text.Encoding.UTF8
                result = webClient.DownloadString(strXMLServerLocation)
            End Using

            ' The placeholder is removed only after a successful download; on failure the Catch
            ' clears it instead.
            lbLanguages.Items.Clear()

            ' Retrieves the xmlNodeList Object.
            Dim xmlDoc As XmlDocument = New XmlDocument()
            ' With no resolver, the parser does not fetch external DTDs or entities that the
            ' downloaded document refers to.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(result)

            ' The root element must be named Languages. Each Language child's text is the display
            ' name, and its file attribute is the archive path that btnDownload_Click appends to
            ' the base URL. A node without that attribute throws, which sends the whole load to
            ' the Catch.
            Dim xmlNodeList As XmlNodeList = xmlDoc.SelectNodes("Languages/Language")

            For Each xmlNode As XmlNode In xmlNodeList

                Dim lboItem As New ListBoxItem

                lboItem.Content = xmlNode.InnerText
                lboItem.Tag = xmlNode.Attributes("file").Value
                lbLanguages.Items.Add(lboItem)

            Next
            btnDownload.IsEnabled = True
            xmlDoc = Nothing

        Catch ex As Exception
            MsgBox(General.Phrases("182"), MsgBoxStyle.Exclamation)
            lbLanguages.Items.Clear()
            btnDownload.IsEnabled = False
        Finally
            Cursor = Cursors.Arrow
        End Try

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        ' Tag holds the language code read by LoadLanguages. Nothing is saved when no item is
        ' selected or the choice equals the current language, but the dialog still closes with
        ' True.
        If cmbLanguage.SelectedItem IsNot Nothing AndAlso CType(cmbLanguage.SelectedItem, ComboBoxItem).Tag <> General.Lang Then
            General.Lang = CType(cmbLanguage.SelectedItem, ComboBoxItem).Tag
            ' Saved under the current user's registry hive, so the choice outlasts this session.
            SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Lang", General.Lang)
            MsgBox(General.Phrases("183"), MsgBoxStyle.Information)
        End If

        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Sets captions from General.Phrases only when the language is not English; for English the
    ''' window keeps the captions it was designed with.
    ''' </summary>
    Private Sub SetLanguage()
        If General.Lang <> "en" Then
            Me.Title = General.Phrases("50")

            Me.lblSelect.Content = General.Phrases("50")
            Me.btnOK.Content = General.Phrases("99")

            Me.hlMoreLanguages.Inlines.Clear()
            Me.hlMoreLanguages.Inlines.Add(General.Phrases("178"))

            Me.gbLanguages.Header = General.Phrases("179")

            Me.btnDownload.Content = General.Phrases("180")

        End If

    End Sub

    ''' <summary>
    ''' Runs at Initialized, before the window is first shown, so the translated captions appear
    ''' from the first render.
    ''' </summary>
    Private Sub SetLanguage_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        LoadLanguages()
    End Sub

    ''' <summary>
    ''' Rebuilds the combo box from the installed language folders; it runs on load and again after
    ''' each successful download.
    ''' </summary>
    Private Sub LoadLanguages()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory & "\Languages"
        Dim D As New IO.DirectoryInfo(dir)
        Dim Dirs() As IO.DirectoryInfo
        Dirs = D.GetDirectories()
        cmbLanguage.Items.Clear()
        For Each folder As IO.DirectoryInfo In Dirs
            ' Only folders whose names are two characters long, such as "de", count as languages,
            ' and each must contain phrases.lr.
            If folder.Name.Length = 2 Then
                dir = folder.FullName & "\phrases.lr"
                If IO.File.Exists(dir) Then
                    ' A malformed file, or one missing the Language node or code attribute, throws
                    ' inside this Try, and that folder is silently left out of the list.
                    Try
                        Dim xmlDoc As New XmlDocument
                        xmlDoc.XmlResolver = Nothing
                        xmlDoc.Load(dir)
                        Dim xmlNode As XmlNode
                        xmlNode = xmlDoc.SelectSingleNode("LanguagePhrases/Language")
                        Dim cboItem As New ComboBoxItem
                        cboItem.Content = xmlNode.InnerText
                        cboItem.Tag = xmlNode.Attributes("code").Value
                        ' Preselects the entry whose code matches the active General.Lang.
                        If General.Lang = xmlNode.Attributes("code").Value Then cboItem.IsSelected = True
                        cmbLanguage.Items.Add(cboItem)
                    Catch ex As Exception

                    End Try

                End If
            End If
        Next
    End Sub

    Private Sub btnDownload_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDownload.Click
        ' Without a selection the click does nothing.
        If lbLanguages.SelectedIndex > -1 Then
            Try
                ' Disabled during the synchronous download to block repeat clicks; the Finally
                ' block turns it back on whatever the outcome.
                btnDownload.IsEnabled = False
                Dim strURL As String = "http://languages.example/Products/uMark/Lang/"
                strURL += CType(lbLanguages.SelectedItem, ListBoxItem).Tag
                Dim strLocalFile As String = IO.Path.GetTempPath
                ' The archive goes into the temp folder under the file-name part of Tag. For
                ' example, Tag "de/de.zip" gives "de.zip" there.
                strLocalFile += IO.Path.GetFileName(CStr(CType(lbLanguages.SelectedItem, ListBoxItem).Tag))
                Dim strUnzipTo As String = AppDomain.CurrentDomain.BaseDirectory & "Languages\"
                Using WebClient As New Net.WebClient
                    WebClient.DownloadFile(strURL, strLocalFile)
                End Using
                If IO.File.Exists(strLocalFile) Then
                    ' Each entry name is resolved against the full extraction root. An entry such
                    ' as "..\x.dll" resolves outside strRoot and fails the prefix test. The
                    ' resulting IOException stops the work before anything is extracted, and the
                    ' Catch reports it.
                    Dim strRoot As String = IO.Path.GetFullPath(strUnzipTo)
                    Using zf As New ZipFile(strLocalFile)
                        For Each entry As ZipEntry In zf
                            Dim strTarget As String = IO.Path.GetFullPath(IO.Path.Combine(strRoot, entry.Name))
                            If Not strTarget.StartsWith(strRoot, StringComparison.OrdinalIgnoreCase) Then
                                Throw New IO.IOException()
                            End If
                        Next
                    End Using
                    ' Extraction starts only after every entry has passed the check above.
                    Dim FZip As New FastZip()
                    FZip.ExtractZip(strLocalFile, strUnzipTo, "")
                    FZip = Nothing
                    ' Reloads the combo box so the new language can be chosen right away.
                    LoadLanguages()
                    MsgBox(General.Phrases("185"), MsgBoxStyle.Information)
                Else
                    MsgBox(General.Phrases("184"), MsgBoxStyle.Exclamation)
                End If
            Catch ex As Exception
                MsgBox(General.Phrases("184"), MsgBoxStyle.Exclamation)
            Finally
                btnDownload.IsEnabled = True
            End Try
        End If
    End Sub
End Class
