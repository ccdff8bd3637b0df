Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The TCP link to the server (ClientVisio), against listeners on this machine's loopback only.
''' </summary>
Public Class ClientVisioTests
    <Fact>
    Public Sub ConnectWhereNothingListensFailsAndLeavesTheFlagsFalse()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        Dim client As New ClientVisio With {.ConnectStatus = True, .AutorizationStatus = True}
        Assert.False(client.Connect("127.0.0.1", port))
        Assert.False(client.ConnectStatus)
        Assert.False(client.AutorizationStatus)
    End Sub
End Class
