' A stand-in for the vendor's update, language and licence servers, not the real ones:
' POST /CheckUpdates.asmx answers the SOAP 1.1 call GetLatestVersion with the version it was given
' for the program name, /Products/uMark/Lang/default.xml and /Products/uMark/Lang/<code>.zip serve
' the language folders of a local folder, and /CheckKey refuses every key.
Public Class StubServer

    Private Const LangPath As String = "/Products/uMark/Lang/"
    Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const ServiceNs As String = "http://landaren.com/CheckUpdates"

    Private ReadOnly Listener As New HttpListener
    Private ReadOnly Versions As Dictionary(Of String, String)
    Private ReadOnly LanguagesDir As String

    Public Sub New(Prefix As String, Versions As Dictionary(Of String, String), LanguagesDir As String)
        Listener.Prefixes.Add(Prefix)
        Me.Versions = Versions
        Me.LanguagesDir = LanguagesDir
    End Sub

    Public Sub Start()
        Listener.Start()
        Dim Worker As New Threading.Thread(AddressOf Serve)
        Worker.IsBackground = True
        Worker.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim Context As HttpListenerContext
            Try
                Context = Listener.GetContext()
            Catch ex As Exception
                Return ' the listener was stopped
            End Try
            Dim Response As HttpListenerResponse = Context.Response
            Dim Body() As Byte
            Try
                Body = Answer(Context.Request, Response)
            Catch ex As Exception
                Response.StatusCode = 500
                Response.ContentType = "text/plain; charset=utf-8"
                Body = Encoding.UTF8.GetBytes(ex.Message)
            End Try
            Response.ContentLength64 = Body.Length
            Response.OutputStream.Write(Body, 0, Body.Length)
            Response.Close()
        Loop
    End Sub

    Private Function Answer(Request As HttpListenerRequest, Response As HttpListenerResponse) As Byte()
        Dim Path As String = Request.Url.AbsolutePath
        Dim Languages As Dictionary(Of String, String()) = FindLanguages()
        Dim Code As String = IO.Path.GetFileNameWithoutExtension(Path)
        If Path = "/CheckUpdates.asmx" AndAlso Request.HttpMethod = "POST" Then
            Response.ContentType = "text/xml; charset=utf-8"
            Return GetLatestVersion(Request.InputStream)
        ElseIf Path = "/CheckKey" Then
            Response.ContentType = "text/plain"
            Return Encoding.ASCII.GetBytes("0")
        ElseIf Path = LangPath & "default.xml" Then
            Response.ContentType = "text/xml; charset=utf-8"
            Return LanguageList(Languages)
        ElseIf Path = LangPath & Code & ".zip" AndAlso Languages.ContainsKey(Code) Then
            Response.ContentType = "application/zip"
            Return LanguageZip(Code, Languages(Code)(0))
        End If
        Response.StatusCode = 404
        Response.ContentType = "text/plain"
        Return Encoding.ASCII.GetBytes("Not found")
    End Function

    ' Reads ProgramName from the wrapped document/literal request and answers the version given for it.
    Private Function GetLatestVersion(Input As Stream) As Byte()
        Dim Doc As New XmlDocument
        Doc.XmlResolver = Nothing
        Doc.Load(Input)
        Dim Ns As New XmlNamespaceManager(Doc.NameTable)
        Ns.AddNamespace("soap", SoapNs)
        Ns.AddNamespace("c", ServiceNs)
        Dim Node As XmlNode = Doc.SelectSingleNode("/soap:Envelope/soap:Body/c:GetLatestVersion/c:ProgramName", Ns)
        If Node Is Nothing Then Throw New ArgumentException("The SOAP body has no GetLatestVersion/ProgramName.")
        Dim Version As String = ""
        Versions.TryGetValue(Node.InnerText, Version)
        Return WriteXml(Sub(W)
                            W.WriteStartElement("soap", "Envelope", SoapNs)
                            W.WriteStartElement("soap", "Body", SoapNs)
                            W.WriteStartElement("GetLatestVersionResponse", ServiceNs)
                            W.WriteElementString("GetLatestVersionResult", ServiceNs, Version)
                            W.WriteEndElement()
                            W.WriteEndElement()
                            W.WriteEndElement()
                        End Sub)
    End Function

    ' Code -> {folder, language name} for each subfolder whose phrases.lr names its language.
    Private Function FindLanguages() As Dictionary(Of String, String())
        Dim Result As New Dictionary(Of String, String())
        If LanguagesDir Is Nothing Then Return Result
        For Each Folder As String In Directory.GetDirectories(LanguagesDir)
            Dim File As String = IO.Path.Combine(Folder, "phrases.lr")
            If Not IO.File.Exists(File) Then Continue For
            Dim Doc As New XmlDocument
            Doc.XmlResolver = Nothing
            Doc.Load(File)
            Dim Node As XmlElement = CType(Doc.SelectSingleNode("LanguagePhrases/Language"), XmlElement)
            If Node IsNot Nothing Then Result(Node.GetAttribute("code")) = {Folder, Node.InnerText}
        Next
        Return Result
    End Function

    Private Function LanguageList(Languages As Dictionary(Of String, String())) As Byte()
        Return WriteXml(Sub(W)
                            W.WriteStartElement("Languages")
                            For Each Language As KeyValuePair(Of String, String()) In Languages
                                W.WriteStartElement("Language")
                                W.WriteAttributeString("file", Language.Key & ".zip")
                                W.WriteString(Language.Value(1))
                                W.WriteEndElement()
                            Next
                            W.WriteEndElement()
                        End Sub)
    End Function

    ' Zips the language folder with entries "<code>/...", so extracting into Languages\ gives Languages\<code>\...
    Private Function LanguageZip(Code As String, Folder As String) As Byte()
        Using Buffer As New MemoryStream
            Using Archive As New ZipArchive(Buffer, ZipArchiveMode.Create)
                For Each File As String In Directory.GetFiles(Folder, "*", SearchOption.AllDirectories)
                    Dim Name As String = Code & "/" & File.Substring(Folder.Length).TrimStart(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar).Replace("\", "/")
                    Using Source As Stream = IO.File.OpenRead(File), Target As Stream = Archive.CreateEntry(Name).Open()
                        Source.CopyTo(Target)
                    End Using
                Next
            End Using
            Return Buffer.ToArray()
        End Using
    End Function

    Private Function WriteXml(Write As Action(Of XmlWriter)) As Byte()
        Using Buffer As New MemoryStream
            Using W As XmlWriter = XmlWriter.Create(Buffer, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
                W.WriteStartDocument()
                Write(W)
                W.WriteEndDocument()
            End Using
            Return Buffer.ToArray()
        End Using
    End Function

End Class
