Imports System.Net
Imports System.Net.Sockets
Imports PayLTool

''' <summary>
''' Checks IsWCFHostOnLine against a loopback listener: the host is reported online while the
''' listener accepts and offline once it stops.
''' </summary>
Public Class NetworkToolsTests
    <Fact>
    Public Sub AHostIsOnlineOnlyWhileItsPortAcceptsConnections()
        ' Port 0 lets the system pick a free port, so the test needs no fixed one.
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Dim intPort = CType(objListener.LocalEndpoint, IPEndPoint).Port
        Assert.True(New NetworkTools().IsWCFHostOnLine("127.0.0.1", intPort))

        ' Nothing listens there any more: the connect is refused.
        objListener.Stop()
        Assert.False(New NetworkTools().IsWCFHostOnLine("127.0.0.1", intPort))
    End Sub
End Class
