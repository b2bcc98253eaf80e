Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Threading
Imports System.Xml

''' <summary>
''' One EXIF tag of the table that InitializeExifTags builds.
''' </summary>
Public Class ExifTag
    ''' <summary>
    ''' The EXIF tag id that GetExifValueFromCode looks up in the table.
    ''' </summary>
    Public Number As Integer
    Public Name As String
    ''' <summary>
    ''' Chooses how GetExifValueFromCode turns the tag's value into text.
    ''' </summary>
    Public Format As FormatInstr
End Class

''' <summary>
''' Language and phrases, EXIF, DoEvents and the settings window's place.
''' </summary>
Public Module General

    ''' <summary>
    ''' Names the Languages subfolder that LoadPhrases reads, so set it before calling LoadPhrases.
    ''' </summary>
    Public Lang As String = "en"
    ''' <summary>
    ''' Maps phrase id to text. Looking up an id that is not in the file gives Nothing.
    ''' </summary>
    Public Phrases As New Hashtable
    Public PreviewImage As String
    Public SettingsWindowLeft As Double
    Public SettingsWindowTop As Double
    Public ExifTags As New List(Of ExifTag)

    ''' <summary>
    ''' Reads Languages\(Lang)\phrases.lr beside the exe: one Phrase element with its id per phrase.
    ''' </summary>
    Public Sub LoadPhrases()
        Dim Doc As New XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities.
        Doc.XmlResolver = Nothing
        Doc.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Languages", Lang, "phrases.lr"))
        ' The clear runs only after Load succeeds, so a missing or malformed file throws and keeps
        ' the previous phrases.
        Phrases.Clear()
        For Each node As XmlElement In Doc.DocumentElement.SelectNodes("Phrase")
            ' If an id repeats, the last element with that id wins.
            Phrases(node.GetAttribute("id")) = node.InnerText
        Next
    End Sub

    Public Sub DoEvents()
        Dim Frame As New DispatcherFrame
        ' The callback is queued at Background priority, so it runs only after all queued work of
        ' higher priority.
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf ExitFrame), Frame)
        ' PushFrame runs a nested message loop until ExitFrame sets Continue to False, and only
        ' then does DoEvents return.
        Dispatcher.PushFrame(Frame)
    End Sub

    Private Function ExitFrame(ByVal Frame As Object) As Object
        CType(Frame, DispatcherFrame).Continue = False
        Return Nothing
    End Function

    Public Sub InitializeExifTags()
        ' Clearing first lets the table be rebuilt with no duplicate entries.
        ExifTags.Clear()
        AddExifTag(270, "Image description", FormatInstr.ALLCHAR)
        AddExifTag(271, "Camera make", FormatInstr.ALLCHAR)
        AddExifTag(272, "Camera model", FormatInstr.ALLCHAR)
        AddExifTag(274, "Orientation", FormatInstr.NO_OP)
        AddExifTag(305, "Software", FormatInstr.ALLCHAR)
        AddExifTag(306, "Date and time", FormatInstr.ALLCHAR)
        AddExifTag(315, "Artist", FormatInstr.ALLCHAR)
        AddExifTag(33432, "Copyright", FormatInstr.ALLCHAR)
        AddExifTag(33434, "Exposure time", FormatInstr.FRACTION)
        AddExifTag(33437, "F-number", FormatInstr.FRACTION)
        AddExifTag(34850, "Exposure program", FormatInstr.NO_OP)
        AddExifTag(34855, "ISO speed", FormatInstr.NO_OP)
        AddExifTag(36864, "EXIF version", FormatInstr.ALLCHAR)
        AddExifTag(36867, "Date taken", FormatInstr.ALLCHAR)
        AddExifTag(36868, "Date digitized", FormatInstr.ALLCHAR)
        AddExifTag(37383, "Metering mode", FormatInstr.NO_OP)
        AddExifTag(37385, "Flash", FormatInstr.NO_OP)
        AddExifTag(37386, "Focal length", FormatInstr.FRACTION)
        ' The user comment bytes are passed on as Base64 rather than read as text.
        AddExifTag(37510, "User comment", FormatInstr.BASE64)
        AddExifTag(40962, "Image width", FormatInstr.NO_OP)
        AddExifTag(40963, "Image height", FormatInstr.NO_OP)
        AddExifTag(41987, "White balance", FormatInstr.NO_OP)
        AddExifTag(42016, "Image unique ID", FormatInstr.ALLCHAR)
    End Sub

    Private Sub AddExifTag(ByVal Number As Integer, ByVal Name As String, ByVal Format As FormatInstr)
        ExifTags.Add(New ExifTag With {.Number = Number, .Name = Name, .Format = Format})
    End Sub

    ''' <summary>
    ''' Returns "" when the file has no such tag or cannot be read, a number for SHORT (3) and LONG
    ''' (4) tags, and the raw bytes for every other type.
    ''' </summary>
    Public Function GetEXIFValue(ByVal Tag As Integer, ByVal ImagePath As String) As Object
        Try
            ' FromFile decodes the whole image just to read one tag. The Using block releases the
            ' file when the read is done.
            Using Img As System.Drawing.Image = System.Drawing.Image.FromFile(ImagePath)
                ' Checking the id list first avoids the exception that GetPropertyItem raises for
                ' an absent tag.
                If Not Img.PropertyIdList.Contains(Tag) Then Return ""
                Dim Item As PropertyItem = Img.GetPropertyItem(Tag)
                Select Case Item.Type
                    Case 3
                        ' Only the first value of a multi-value tag is read.
                        Return CInt(BitConverter.ToUInt16(Item.Value, 0))
                    Case 4
                        Return CLng(BitConverter.ToUInt32(Item.Value, 0))
                    Case Else
                        Return Item.Value
                End Select
            End Using
        Catch ex As Exception
            ' Any failure, such as a missing or non-image file, gives the same "" as a missing
            ' tag.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Turns a value of GetEXIFValue into the macro's text by the tag's FormatInstr; a tag outside
    ''' the table is taken as NO_OP.
    ''' </summary>
    Public Function GetExifValueFromCode(ByVal Tag As Integer, ByVal Value As Object) As String
        ' The "" that GetEXIFValue returns for a missing tag passes through unchanged.
        If TypeOf Value Is String Then Return Value
        Dim Format As FormatInstr = FormatInstr.NO_OP
        ' Find returns Nothing for a tag that is not in the table, so Format stays NO_OP.
        Dim Found As ExifTag = ExifTags.Find(Function(t) t.Number = Tag)
        If Found IsNot Nothing Then Format = Found.Format
        Select Case Format
            Case FormatInstr.FRACTION
                ' A rational is two 32-bit numbers, numerator then denominator. F-number values 28
                ' and 10 give "28/10", with no reduction.
                Return BitConverter.ToUInt32(Value, 0) & "/" & BitConverter.ToUInt32(Value, 4)
            Case FormatInstr.ALLCHAR
                ' Trailing NUL padding is removed, but NULs inside the text stay.
                Return Text.Encoding.ASCII.GetString(Value).TrimEnd(ChrW(0))
            Case FormatInstr.BASE64
                Return Convert.ToBase64String(Value)
            Case Else
                ' A number from GetEXIFValue prints as plain digits, so orientation 6 gives "6".
                Return Value.ToString
        End Select
    End Function

End Module
