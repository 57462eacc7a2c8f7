Imports System.Net
Imports System.Net.Sockets
Imports PayLComm

''' <summary>
''' Tests the TCP client against a loopback listener that plays the payment terminal. Connect starts
''' an accept, builds the client, which connects to the listener's port, and returns both ends. Each
''' test closes the terminal socket and stops the listener after disposing the client. The cases
''' cover plain framing without an LRC, stripping of a filter character used as a keep-alive, a
''' heartbeat watchdog that ends a silent link with a timed-out SocketException, and the error a
''' failed connect surfaces.
''' </summary>
Public Class TCPComClientTests
    Const STX As Char = ChrW(2)
    Const ETX As Char = ChrW(3)
    Const DC1 As Char = ChrW(17)

    ''' <summary>A terminal on 127.0.0.1 and the client connected to it.</summary>
    Private Shared Function Connect(ByRef objListener As TcpListener, ByRef objTerminal As TcpClient) As TCPComClient
        objListener = New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        ' The accept is started before the client is built because the constructor connects; the
        ' result is collected afterwards.
        Dim objAccept = objListener.AcceptTcpClientAsync()
        Dim objClient As New TCPComClient("127.0.0.1", CType(objListener.LocalEndpoint, IPEndPoint).Port)
        objTerminal = objAccept.Result
        Return objClient
    End Function

    Private Shared Sub Send(ByVal objTerminal As TcpClient, ByVal strData As String)
        Dim byteData = Text.Encoding.ASCII.GetBytes(strData)
        objTerminal.GetStream().Write(byteData, 0, byteData.Length)
    End Sub

    <Fact>
    Public Sub RequestGoesOutAndAFrameSentInOneWriteArrivesWhole()
        Dim objListener As TcpListener = Nothing, objTerminal As TcpClient = Nothing
        Using objClient = Connect(objListener, objTerminal)
            ' With the final flag False no LRC is added, so the request is exactly STX, data, ETX.
            objClient.SendData(New PinPadTerminalComm.TXPackageParam(STX, ETX, "00|1000", False), 1000)
            Dim byteIn(99) As Byte
            objTerminal.ReceiveTimeout = 3000
            ' A single read is taken as the whole request on loopback; ReceiveTimeout keeps it
            ' from hanging.
            Dim intRead = objTerminal.GetStream().Read(byteIn, 0, byteIn.Length)
            Assert.Equal(STX & "00|1000" & ETX, Text.Encoding.ASCII.GetString(byteIn, 0, intRead))

            ' The reply goes out in one write, and the client must return only the data between
            ' STX and ETX.
            Send(objTerminal, STX & "APPROVED|1000|AUTH01" & ETX)
            Dim strReply As String = Nothing
            objClient.ReceiveFrameData(strReply, STX, ETX, False, 3000)
            Assert.Equal("APPROVED|1000|AUTH01", strReply)
        End Using
        objTerminal.Close()
        objListener.Stop()
    End Sub

    <Fact>
    Public Sub KeepAliveCharactersAreStrippedAndDoNotEndTheWait()
        Dim objListener As TcpListener = Nothing, objTerminal As TcpClient = Nothing
        Using objClient = Connect(objListener, objTerminal)
            objClient.FilterChar = DC1
            ' A lone DC1 arrives first; it must be stripped without ending or satisfying the
            ' receive.
            Send(objTerminal, DC1)
            Dim objLater = Threading.Tasks.Task.Run(Sub()
                                                        Threading.Thread.Sleep(500)
                                                        ' After 500 ms a keep-alive precedes the real frame,
                                                        ' so the filter must also work ahead of STX.
                                                        Send(objTerminal, DC1 & STX & "DONE" & ETX)
                                                    End Sub)
            Dim strReply As String = Nothing
            objClient.ReceiveFrameData(strReply, STX, ETX, False, 3000)
            objLater.Wait()
            Assert.Equal("DONE", strReply)
        End Using
        objTerminal.Close()
        objListener.Stop()
    End Sub

    <Fact>
    Public Sub KeepAlivesHoldTheLinkAndThreeSilentHeartBeatIntervalsEndItAsTimedOut()
        Dim objListener As TcpListener = Nothing, objTerminal As TcpClient = Nothing
        Using objClient = Connect(objListener, objTerminal)
            objClient.FilterChar = DC1
            ' Three silent intervals of 300 ms, about 900 ms, are expected to end the link, per
            ' the test name.
            objClient.HeartBeatIntervalMiliSec = 300
            ' The terminal works for longer than three intervals, sending a keep-alive every interval.
            Dim objWork = Threading.Tasks.Task.Run(Sub()
                                                       ' Four keep-alives 300 ms apart take about 1.2 s,
                                                       ' more than three intervals, so the reply only
                                                       ' arrives if each DC1 restarts the heartbeat wait.
                                                       For i = 1 To 4
                                                           Threading.Thread.Sleep(300)
                                                           Send(objTerminal, DC1)
                                                       Next
                                                       Send(objTerminal, STX & "DONE" & ETX)
                                                   End Sub)
            Dim strReply As String = Nothing
            objClient.ReceiveFrameData(strReply, STX, ETX, False, 5000)
            objWork.Wait()
            Assert.Equal("DONE", strReply)

            ' Then it falls silent: the link is lost long before the 5 s receive timeout.
            Dim objWatch = Diagnostics.Stopwatch.StartNew()
            ' No more bytes come, so the heartbeat, not the 5 s receive timeout, must end this
            ' wait.
            Dim ex = Assert.Throws(Of SocketException)(Sub() objClient.ReceiveFrameData(strReply, STX, ETX, False, 5000))
            Assert.Equal(SocketError.TimedOut, ex.SocketErrorCode)
            ' 4 s leaves margin over the roughly 900 ms of three intervals while staying well
            ' under 5 s.
            Assert.True(objWatch.ElapsedMilliseconds < 4000)
        End Using
        objTerminal.Close()
        objListener.Stop()
    End Sub

    <Fact>
    Public Sub UnreachableTerminalGivesTheTimedOutErrorOfCode200()
        ' A port that was free a moment ago: nothing listens there.
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Dim intPort = CType(objListener.LocalEndpoint, IPEndPoint).Port
        ' Binding port 0 got a free port; stopping the listener leaves nothing listening there.
        objListener.Stop()

        ' The constructor connects, so it is expected to throw; Dispose runs only if it does not.
        Dim ex = Assert.Throws(Of SocketException)(Sub() Call New TCPComClient("127.0.0.1", intPort).Dispose())
        ' The processors answer code 200 "The payment terminal is not responding" for exactly this.
        Assert.Equal(10060, ex.ErrorCode)
        ' ErrorCode 10060 and SocketError.TimedOut are the same Winsock value, and the client must
        ' surface this failed connect with both.
        Assert.Equal(SocketError.TimedOut, ex.SocketErrorCode)
    End Sub
End Class
