Imports System.Text.RegularExpressions
Imports System.Xml
Imports Microsoft.Win32

Public Class ModuleTests

    ''' <summary>
    ''' Test files such as exif.jpg and noexif.png are read from a Data folder next to the test
    ''' binaries, so they must be copied to the output folder.
    ''' </summary>
    Private Shared ReadOnly DataDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")

    <Fact>
    Public Sub EnglishPhrasesHoldEveryIdTheSourcesLookUp()
        ' Lang is set before LoadPhrases so that the table being checked is the English one.
        General.Lang = "en"
        General.LoadPhrases()
        ' This climbs four folders up from the test output folder, so the test only finds the
        ' sources while the build output sits four levels below the folder that holds src.
        Dim SrcDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src"))
        Dim Ids As New List(Of String)
        For Each SourceFile As String In Directory.GetFiles(SrcDir, "*.vb", SearchOption.AllDirectories)
            ' This matches only literal all-digit ids, as in Phrases("205") or
            ' Phrases.Item("205"). Ids built from variables at run time are not collected.
            For Each m As Match In Regex.Matches(File.ReadAllText(SourceFile), "Phrases(?:\.Item)?\(""(\d+)""\)")
                Ids.Add(m.Groups(1).Value)
            Next
        Next
        ' This guards the scan itself. If the path or the pattern stopped matching, Ids would be
        ' empty and the next assertion would pass with nothing checked.
        Assert.Contains("205", Ids)
        ' A missing entry and an empty one both fail here, because IsNullOrEmpty covers the
        ' Nothing and the "" that CStr can give.
        Assert.Empty(Ids.Where(Function(id) String.IsNullOrEmpty(CStr(General.Phrases(id)))))
    End Sub

    <Fact>
    Public Sub ExifValuesAreReadAndFormatted()
        General.InitializeExifTags()
        Dim Jpeg As String = Path.Combine(DataDir, "exif.jpg")
        Assert.Equal(6, CInt(General.GetEXIFValue(274, Jpeg)))
        Assert.Equal("6", General.GetExifValueFromCode(274, General.GetEXIFValue(274, Jpeg)))
        ' The expected text keeps the raw numerator and denominator, giving "28/10" rather than a
        ' reduced fraction or a decimal.
        Assert.Equal("28/10", General.GetExifValueFromCode(33437, General.GetEXIFValue(33437, Jpeg)))
        Assert.Equal("TestCam", General.GetExifValueFromCode(271, General.GetEXIFValue(271, Jpeg)))
        ' For this tag the formatted value is the Base64 of every stored byte. That includes the
        ' eight-byte prefix of "ASCII" plus three zero bytes ahead of "Hello".
        Assert.Equal(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("ASCII" & New String(ChrW(0), 3) & "Hello")),
                     General.GetExifValueFromCode(37510, General.GetEXIFValue(37510, Jpeg)))
        ' A file with no EXIF data gives an empty string rather than an exception, and formatting
        ' that empty value for a missing file also gives "".
        Assert.Equal("", General.GetEXIFValue(274, Path.Combine(DataDir, "noexif.png")))
        Assert.Equal("", General.GetExifValueFromCode(274, General.GetEXIFValue(274, Path.Combine(DataDir, "missing.jpg"))))
    End Sub

    <Fact>
    Public Sub ExplorerEntryIsAddedAndRemoved()
        ' The test runs against the real HKEY_CURRENT_USER hive, so it changes the registry of the
        ' user running it.
        Const EntryKey As String = "Software\Classes\SystemFileAssociations\image\shell\uMark3"
        Main.AddToExplorer()
        Using Command As RegistryKey = Registry.CurrentUser.OpenSubKey(EntryKey & "\command")
            ' The command must end with a quoted %1 so that an image path containing spaces
            ' reaches the program as one argument.
            Assert.EndsWith("""%1""", CStr(Command.GetValue("")))
        End Using
        Assert.Equal("1", Main.GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Add"))

        Main.RemoveFromExplorer()
        ' OpenSubKey returns Nothing for an absent key, so this proves the whole uMark3 key is
        ' deleted, not just its command subkey.
        Assert.Null(Registry.CurrentUser.OpenSubKey(EntryKey))
        Assert.Equal("0", Main.GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro3", "Add"))
    End Sub

    <Fact>
    Public Sub OldSetsAreImportedWithTheirPaddingAndExistingSetsKept()
        ' The "N" GUID format gives a unique folder name without dashes, so parallel or repeated
        ' runs do not share files.
        Dim Root As String = Path.Combine(Path.GetTempPath(), "uMarkImport" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(Root, "Settings"))
        Directory.CreateDirectory(Path.Combine(Root, "New"))
        ' Pointing the old InstallPath at Root makes the import pick up the .ucs files written
        ' under Root\Settings.
        Main.SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro", "InstallPath", Root)
        Main.SettingsDir = Path.Combine(Root, "New") & Path.DirectorySeparatorChar
        File.WriteAllText(Path.Combine(Root, "Settings", "old.ucs"),
            "<Watermarklist>" &
            "<Watermark name=""WMark1"" type=""1""><Text>x</Text><Position>4</Position><Left>15</Left><Top>10</Top></Watermark>" &
            "<Watermark name=""WMark2"" type=""0""><LogoPath>a.png</LogoPath><Position>2</Position><Left>15</Left><Top>10</Top></Watermark>" &
            "</Watermarklist>")
        File.WriteAllText(Path.Combine(Root, "Settings", "kept.ucs"), "<Watermarklist />")
        File.WriteAllText(Path.Combine(Root, "New", "kept.ucs"), "<Watermarklist><Watermark /></Watermarklist>")

        Main.ImportOldSettings()

        Dim Doc As New XmlDocument
        Doc.Load(Path.Combine(Root, "New", "old.ucs"))
        Dim Paddings = Doc.SelectNodes("Watermarklist/Watermark").Cast(Of XmlElement).Select(
            Function(w) String.Join(",", {"PaddingTop", "PaddingBottom", "PaddingLeft", "PaddingRight", "Left", "Top"}.Select(Function(n) If(w(n) Is Nothing, "-", w(n).InnerText)))).ToList
        ' Left and Top are dropped and turned into paddings that depend on Position. Position 4
        ' with Left 15 and Top 10 gives top -20 and left -30, and position 2 gives top 10 and
        ' right -15.
        Assert.Equal({"-20,0,-30,0,-,-", "10,0,0,-15,-,-"}, Paddings)
        ' A set that already exists in the new folder keeps its contents and is not replaced by
        ' the old file of the same name.
        Assert.Equal("<Watermarklist><Watermark /></Watermarklist>", File.ReadAllText(Path.Combine(Root, "New", "kept.ucs")))
        Directory.Delete(Root, True)
    End Sub

    <Fact>
    Public Sub TipsAreReadAndEachNumberShowsOnce()
        General.Lang = "en"
        Main.ReadTips()
        Assert.NotEmpty(Main.htTips)
        Dim Keys = Main.htTips.Keys.Cast(Of String).Select(Function(k) CInt(k)).OrderBy(Function(k) k)
        ' Sorting both sides makes the check order-free. TipOrder must hold each tip number
        ' exactly once, with none missing and none extra.
        Assert.Equal(Keys, Main.TipOrder.OrderBy(Function(n) n))
        Assert.Equal(-1, Main.CurrentTip)
    End Sub

End Class
