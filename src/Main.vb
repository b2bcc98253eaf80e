' Holds the program-wide edition, first-run and tip state, and wraps the registry reads and writes
' that startup and the dialogs use. Application_Startup reads the stored language, key and
' first-run flag through GetRegValue before the main window is built. CheckKey is called there and
' from the Key dialog, and it sets Mode and IsRegistered only after the service accepts.
' AddToExplorer writes the context-menu command whose %1 reaches Application_Startup as its
' arguments, and it and RemoveFromExplorer record the choice in the Add value. ImportOldSettings
' rewrites the older install's watermark sets into SettingsDir through GetPadding and
' GetWaterMarkPadding, while ReadTips refills htTips and TipOrder.
Imports System.IO
Imports System.Xml
Imports Microsoft.Win32

''' <summary>
''' Edition, first run, registry, the Explorer entry, old watermark sets and tips.
''' </summary>
Public Module Main

    ''' <summary>
    ''' Stays "Free" unless CheckKey gets an accepting answer, at startup from the stored key or
    ''' from the Key dialog.
    ''' </summary>
    Public Mode As String = "Free"
    Public IsRegistered As Boolean
    Public FirstRun As Boolean
    Public ImageAmountMsg As Boolean
    ''' <summary>
    ''' Ends with a backslash, so callers append a file name directly, as ImportOldSettings does
    ''' with SettingsDir &amp; Path.GetFileName(OldSet).
    ''' </summary>
    Public SettingsDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\uMark\Settings\"

    ''' <summary>
    ''' Keys are the id attributes as strings and values are the tip texts, both filled by ReadTips.
    ''' </summary>
    Public htTips As New Hashtable
    ''' <summary>
    ''' Holds the same ids as Integers, so an Integer key finds nothing in htTips until it is
    ''' converted back, e.g. htTips(CStr(3)).
    ''' </summary>
    Public TipOrder As New List(Of Integer)
    Public CurrentTip As Integer = -1

    ''' <summary>
    ''' A per-user verb under SystemFileAssociations\image applies to every file Windows classes as
    ''' an image and needs no administrator rights.
    ''' </summary>
    Private Const ExplorerKey As String = "Software\Classes\SystemFileAssociations\image\shell\uMark3"

    ''' <summary>
    ''' CreateSubKey opens the key and creates it when missing, so even a read leaves the key
    ''' behind. A missing value gives Nothing, which callers test with String.IsNullOrEmpty, and any
    ''' exception gives "".
    ''' </summary>
    Public Function GetRegValue(HKey As Microsoft.Win32.RegistryKey, SubKey As String, ValueName As String) As String
        Dim sk As Microsoft.Win32.RegistryKey
        Try
            sk = HKey.CreateSubKey(SubKey)
            Return sk.GetValue(ValueName)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Errors are swallowed, so a failed write leaves the previous value in place without notice.
    ''' </summary>
    Public Sub SetRegValue(HKey As RegistryKey, SubKey As String, ValueName As String, Value As String)
        Try
            Using sk As RegistryKey = HKey.CreateSubKey(SubKey)
                sk.SetValue(ValueName, Value)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ProFeatureLimitation(Message As String)
        MsgBox(Message, MsgBoxStyle.Information, General.Phrases("205"))
    End Sub

    ''' <summary>
    ''' Asks the licence service whether the key is valid. Only its answer "1" stores the key and
    ''' switches to the Pro edition; a refusal or no answer changes nothing.
    ''' </summary>
    Public Function CheckKey(RegistrationKey As String) As Boolean
        Try
            Using Client As New Net.WebClient
                ' The key travels as the "key" query parameter appended to the settings URL, e.g.
                ' ...?key=ABC.
                Client.QueryString.Add("key", RegistrationKey)
                ' Trim lets an answer such as "1" followed by a line break still count, while a
                ' timeout or network error reaches the Catch and returns False.
                If Client.DownloadString(My.Settings.uMarkV3_Landaren_CheckKey).Trim <> "1" Then Return False
            End Using
        Catch ex As Exception
            Return False
        End Try
        ' Runs only after the Using block has closed the client, and only on an accepting answer.
        SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Key", RegistrationKey)
        Mode = "Pro"
        IsRegistered = True
        Return True
    End Function

    Public Sub AddToExplorer()
        Try
            Using sk As RegistryKey = Registry.CurrentUser.CreateSubKey(ExplorerKey & "\command")
                ' Explorer replaces %1 with the clicked file's path, and the quotes keep paths
                ' with spaces as one argument, which arrives in e.Args at startup.
                sk.SetValue("", """" & Reflection.Assembly.GetExecutingAssembly().Location & """ ""%1""")
            End Using
            Using sk As RegistryKey = Registry.CurrentUser.CreateSubKey(ExplorerKey)
                ' The verb's default value is the menu text, taken from the language active when
                ' the entry is added.
                sk.SetValue("", General.Phrases("10"))
            End Using
        Catch ex As Exception
        End Try
        ' Sits outside the Try, so it is written even when creating the keys above threw.
        SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Add", "1")
    End Sub

    Public Sub RemoveFromExplorer()
        Try
            ' False makes a missing key no error, so removing twice does nothing more.
            Registry.CurrentUser.DeleteSubKeyTree(ExplorerKey, False)
        Catch ex As Exception
        End Try
        SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Add", "0")
    End Sub

    ''' <summary>
    ''' Copies the old version's watermark sets into SettingsDir, turning each watermark's Left and
    ''' Top into the four Padding elements. A set whose name SettingsDir already holds is skipped,
    ''' and so is a set that cannot be read.
    ''' </summary>
    Public Sub ImportOldSettings()
        Dim OldDir As String = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro", "InstallPath") & "\Settings"
        If Not Directory.Exists(OldDir) Then Return
        ' Needed before Doc.Save, and a no-op when the folder exists.
        Directory.CreateDirectory(SettingsDir)
        For Each OldSet As String In Directory.GetFiles(OldDir, "*.ucs")
            Dim NewSet As String = SettingsDir & Path.GetFileName(OldSet)
            ' Existing sets are never overwritten, so a repeated import only adds sets that are
            ' still missing.
            If File.Exists(NewSet) Then Continue For
            Try
                Dim Doc As New XmlDocument
                ' No resolver means external DTDs or entities are not fetched while loading.
                Doc.XmlResolver = Nothing
                Doc.Load(OldSet)
                For Each node As XmlElement In Doc.SelectNodes("Watermarklist/Watermark")
                    Dim LeftNode As XmlNode = node.SelectSingleNode("Left")
                    Dim TopNode As XmlNode = node.SelectSingleNode("Top")
                    ' A watermark lacking Left or Top, such as one already converted, is left
                    ' unchanged.
                    If LeftNode Is Nothing OrElse TopNode Is Nothing Then Continue For
                    ' CType from String to the enum converts the text as a number, so non-numeric
                    ' or missing Position text throws and the Catch skips the whole set.
                    Dim Position As WatermarkPosition = CType(node.SelectSingleNode("Position").InnerText, WatermarkPosition)
                    Dim Padding As XmlDocumentFragment = Doc.CreateDocumentFragment()
                    ' Text watermarks and the other type map the same Left and Top to different
                    ' paddings, as the two functions below show.
                    If CType(node.GetAttribute("type"), WatermarkType) = WatermarkType.Text Then
                        Padding.InnerXml = GetWaterMarkPadding(Position, LeftNode.InnerText, TopNode.InnerText)
                    Else
                        Padding.InnerXml = GetPadding(Position, LeftNode.InnerText, TopNode.InnerText)
                    End If
                    ' The fragment takes Left's place, so the four Padding elements sit where Left
                    ' was.
                    node.ReplaceChild(Padding, LeftNode)
                    node.RemoveChild(TopNode)
                Next
                ' Reached only when every watermark converted, so a failure anywhere writes no
                ' file for that set.
                Doc.Save(NewSet)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Keeps the sign for left and top edges and negates it for right and bottom. Example: TopRight
    ''' with Left 20 and Top 10 gives PaddingTop 10 and PaddingRight -20. Values copied unchanged
    ''' stay as text, while negated ones pass through CInt, so "12.6" becomes -13.
    ''' </summary>
    Private Function GetPadding(ByVal Position As WatermarkPosition, ByVal padleft As String, ByVal padTop As String) As String
        Dim padding As String = ""
        Select Case Position
            Case WatermarkPosition.TopLeft, WatermarkPosition.TopCenter, WatermarkPosition.MiddleLeft, WatermarkPosition.MiddleCenter
                padding = "<PaddingTop>" & padTop & "</PaddingTop>" & vbNewLine & "<PaddingBottom>0</PaddingBottom>" & vbNewLine & "<PaddingLeft>" & padleft & "</PaddingLeft>" & vbNewLine & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.TopRight, WatermarkPosition.MiddleRight
                padding = "<PaddingTop>" & padTop & "</PaddingTop>" & vbNewLine & "<PaddingBottom>0</PaddingBottom>" & vbNewLine & "<PaddingLeft>0</PaddingLeft>" & vbNewLine & "<PaddingRight>" & (-1 * CInt(padleft)) & "</PaddingRight>"
            Case WatermarkPosition.BottomLeft, WatermarkPosition.BottomCenter
                padding = "<PaddingTop>0</PaddingTop>" & vbNewLine & "<PaddingBottom>" & padTop & "</PaddingBottom>" & vbNewLine & "<PaddingLeft>" & padleft & "</PaddingLeft>" & vbNewLine & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.BottomRight
                padding = "<PaddingTop>0</PaddingTop>" & vbNewLine & "<PaddingBottom>" & (-1 * CInt(padTop)) & "</PaddingBottom>" & vbNewLine & "<PaddingLeft>0</PaddingLeft>" & vbNewLine & "<PaddingRight>" & (-1 * CInt(padleft)) & "</PaddingRight>"
        End Select
        Return padding
    End Function
    ''' <summary>
    ''' For text watermarks, the top and middle rows negate Top, with the middle row doubling it,
    ''' and the left and center columns negate Left, with center doubling it. Example: MiddleCenter
    ''' with Left 15 and Top 8 gives PaddingTop -16 and PaddingLeft -30. Bottom rows copy Top, and
    ''' MiddleRight and BottomRight copy Left, unchanged.
    ''' </summary>
    Private Function GetWaterMarkPadding(ByVal Position As WatermarkPosition, ByVal padleft As String, ByVal PadTop As String) As String
        Dim padding As String = ""
        Select Case Position
            Case WatermarkPosition.TopLeft
                padding = "<PaddingTop>" & (-1 * CInt(PadTop)) & "</PaddingTop>" & vbNewLine & "<PaddingBottom>0</PaddingBottom>" & vbNewLine & "<PaddingLeft>" & (-1 * CInt(padleft)) & "</PaddingLeft>" & vbNewLine & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.TopCenter
                padding = "<PaddingTop>" & (-1 * CInt(PadTop)) & "</PaddingTop>" & vbNewLine & "<PaddingBottom>0</PaddingBottom>" & vbNewLine & "<PaddingLeft>" & (-2 * CInt(padleft)) & "</PaddingLeft>" & vbNewLine & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.TopRight
                padding = "<PaddingTop>" & (-1 * CInt(PadTop)) & "</PaddingTop>" & vbNewLine & "<PaddingBottom>0</PaddingBottom>" & vbNewLine & "<PaddingLeft>0</PaddingLeft>" & vbNewLine & "<PaddingRight>" & (-1 * CInt(padleft)) & "</PaddingRight>"
            Case WatermarkPosition.MiddleLeft
                padding = "<PaddingTop>" & (-2 * CInt(PadTop)) & "</PaddingTop>" & vbNewLine & "<PaddingBottom>0</PaddingBottom>" & vbNewLine & "<PaddingLeft>" & (-1 * CInt(padleft)) & "</PaddingLeft>" & vbNewLine & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.MiddleCenter
                padding = "<PaddingTop>" & (-2 * CInt(PadTop)) & "</PaddingTop>" & vbNewLine & "<PaddingBottom>0</PaddingBottom>" & vbNewLine & "<PaddingLeft>" & (-2 * CInt(padleft)) & "</PaddingLeft>" & vbNewLine & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.MiddleRight
                padding = "<PaddingTop>" & (-2 * CInt(PadTop)) & "</PaddingTop>" & vbNewLine & "<PaddingBottom>0</PaddingBottom>" & vbNewLine & "<PaddingLeft>0</PaddingLeft>" & vbNewLine & "<PaddingRight>" & padleft & "</PaddingRight>"
            Case WatermarkPosition.BottomLeft
                padding = "<PaddingTop>0</PaddingTop>" & vbNewLine & "<PaddingBottom>" & PadTop & "</PaddingBottom>" & vbNewLine & "<PaddingLeft>" & (-1 * CInt(padleft)) & "</PaddingLeft>" & vbNewLine & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.BottomCenter
                padding = "<PaddingTop>0</PaddingTop>" & vbNewLine & "<PaddingBottom>" & PadTop & "</PaddingBottom>" & vbNewLine & "<PaddingLeft>" & (-1 * CInt(padleft)) & "</PaddingLeft>" & vbNewLine & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.BottomRight
                padding = "<PaddingTop>0</PaddingTop>" & vbNewLine & "<PaddingBottom>" & PadTop & "</PaddingBottom>" & vbNewLine & "<PaddingLeft>0</PaddingLeft>" & vbNewLine & "<PaddingRight>" & padleft & "</PaddingRight>"
        End Select
        Return padding
    End Function

    ''' <summary>
    ''' Reads Languages\(Lang)\tips.lr, one Tip element with its id per tip, and shuffles the
    ''' order in which they show.
    ''' </summary>
    Public Sub ReadTips()
        Dim Doc As New XmlDocument
        Doc.XmlResolver = Nothing
        ' Has no Catch, so a missing or malformed tips file throws out of ReadTips.
        Doc.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Languages", General.Lang, "tips.lr"))
        htTips.Clear()
        ' Only direct Tip children of the root count, and a repeated id keeps its last text.
        For Each node As XmlElement In Doc.DocumentElement.SelectNodes("Tip")
            htTips(node.GetAttribute("id")) = node.InnerText
        Next
        Dim Rnd As New Random
        ' OrderBy draws one random key per id and sorts by it, which shuffles. A non-numeric id
        ' throws here, after htTips has already been filled.
        TipOrder = htTips.Keys.Cast(Of String).Select(Function(id) CInt(id)).OrderBy(Function(id) Rnd.Next).ToList
        CurrentTip = -1
    End Sub

End Module
