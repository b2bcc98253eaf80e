' Tests the program's update check against the stand-in for the vendor's update server (stubs/).
Public Class StubServerTests

    <Fact>
    Public Sub GetLatestVersionReturnsTheVersionTheStandInWasGiven()
        ' Binding to port 0 makes the system pick a free loopback port, which is released at once
        ' for the server to use.
        Dim Finder As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        Finder.Start()
        Dim Port As Integer = CType(Finder.LocalEndpoint, System.Net.IPEndPoint).Port
        Finder.Stop()
        Dim Versions As New Dictionary(Of String, String) From {{"uMark Professional", "3.12"}}
        ' With no languages folder, FindLanguages returns an empty list, so only the update path
        ' is exercised.
        Dim Server As New Global.uMark3.Stubs.StubServer("http://localhost:" & Port & "/", Versions, Nothing)
        Server.Start()
        Try
            Dim Client As New Global.uMark3.Landaren.CheckUpdates()
            Client.Url = "http://localhost:" & Port & "/CheckUpdates.asmx"
            Assert.Equal("3.12", Client.GetLatestVersion("uMark Professional"))
        Finally
            ' Closing the listener makes GetContext throw, which ends the server's background
            ' thread.
            Server.Stop()
        End Try
    End Sub

End Class
