Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The TCP link to the server (ClientVisio), against listeners on this machine's loopback only.
''' </summary>
Public Class ClientVisioTests
    <Fact>
    Public Sub ConnectWhereNothingListensFailsAndLeavesTheFlagsFalse()
        ' Binding to port 0 makes the system pick a free port. Stopping the listener right away
        ' leaves a port where nothing listens.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        ' Both flags start True, so the asserts prove that a failed Connect resets them rather
        ' than merely leaving them untouched.
        Dim client As New ClientVisio With {.ConnectStatus = True, .AutorizationStatus = True}
        Assert.False(client.Connect("127.0.0.1", port))
        Assert.False(client.ConnectStatus)
        Assert.False(client.AutorizationStatus)
    End Sub

    <Fact>
    Public Sub ReconnectClosesTheOldLinkAndKeepsTheNewOneUp()
        Dim oldServer As New TcpListener(IPAddress.Loopback, 0)
        Dim newServer As New TcpListener(IPAddress.Loopback, 0)
        oldServer.Start()
        newServer.Start()
        Try
            Dim client As New ClientVisio
            Assert.True(client.Connect("127.0.0.1", CType(oldServer.LocalEndpoint, IPEndPoint).Port))
            ' The server side of the first link is kept so the test can see whether the client
            ' closes it.
            Dim oldLink = oldServer.AcceptTcpClient().GetStream()
            Assert.True(client.Connect("127.0.0.1", CType(newServer.LocalEndpoint, IPEndPoint).Port))
            newServer.AcceptTcpClient()

            oldLink.ReadTimeout = 5000
            ' Read returning 0 means the client closed the old link. The 5-second ReadTimeout
            ' makes the read throw instead of hanging if the link stays open.
            Assert.Equal(0, oldLink.Read(New Byte(0) {}, 0, 1))
            ' The pause gives the client time to react to the old link closing before the flags of
            ' the new link are checked.
            Threading.Thread.Sleep(200)
            Assert.True(client.ConnectStatus)
            Assert.True(client.myClient.Connected)
        Finally
            oldServer.Stop()
            newServer.Stop()
        End Try
    End Sub
End Class
