' A stand-in for the vendor's update, language and licence servers, not the real ones: starts StubServer.
' Usage: uMark3.Stubs.exe [--host localhost] [--port 8080] [--version "Program name=1.2"]... [--languages DIR]
Module Program

    Sub Main(Args() As String)
        Dim Host As String = "localhost"
        Dim Port As String = "8080"
        Dim Versions As New Dictionary(Of String, String)
        Dim LanguagesDir As String = Nothing
        For I As Integer = 0 To Args.Length - 2 Step 2
            Select Case Args(I)
                Case "--host" : Host = Args(I + 1)
                Case "--port" : Port = Args(I + 1)
                Case "--languages" : LanguagesDir = Args(I + 1)
                Case "--version"
                    Dim Eq As Integer = Args(I + 1).IndexOf("="c)
                    Versions(Args(I + 1).Substring(0, Eq)) = Args(I + 1).Substring(Eq + 1)
                Case Else : Throw New ArgumentException("Unknown option " & Args(I))
            End Select
        Next
        Dim Prefix As String = "http://" & Host & ":" & Port & "/"
        Dim Server As New StubServer(Prefix, Versions, LanguagesDir)
        Server.Start()
        Console.WriteLine("Stand-in server listening on " & Prefix & " (Ctrl+C stops it)")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
