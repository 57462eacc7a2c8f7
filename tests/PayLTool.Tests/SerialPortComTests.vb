Imports System.Net
Imports System.Net.Sockets
Imports PayLComm

''' <summary>
''' Tests the serial link class by pointing its device pattern at a loopback TCP listener and
''' playing the payment terminal on the accepted stream. xUnit builds a fresh instance per test, so
''' each test gets its own listener, link and terminal stream, and Dispose closes both ends.
''' Terminal-side reads and writes use Latin-1, so each char maps to one byte. Frame builds the
''' expected STX, data, ETX and LRC bytes on its own. Tests that need the terminal to answer during
''' a call run it on a Task started before the blocking link call, then check that Task's result
''' afterwards.
''' </summary>
Public Class SerialPortComTests
    Implements IDisposable
    Const STX As Char = ChrW(2)
    Const ETX As Char = ChrW(3)
    Const ACK As Char = ChrW(6)
    Const NAK As Char = ChrW(21)

    Private m_objTerminal As NetworkStream
    Private m_objLink As clsSerialPortCom

    ''' <summary>The COM port number is mapped to a serial line served over TCP; the test plays the terminal there.</summary>
    Public Sub New()
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        ' The {0} placeholder is expected to take the port number passed to the constructor, so
        ' the link opens a TCP connection to this listener instead of a device; the variable is
        ' process-wide and is set again here before each test.
        Environment.SetEnvironmentVariable("PAYL_SERIAL_DEVICE", "tcp://127.0.0.1:{0}")
        m_objLink = New clsSerialPortCom(CType(objListener.LocalEndpoint, IPEndPoint).Port, 19200, IO.Ports.Parity.Even, 7, IO.Ports.StopBits.One, IO.Ports.Handshake.None)
        ' The link connects during construction; the pending connection waits in the listener
        ' backlog, so this synchronous accept returns it.
        m_objTerminal = objListener.AcceptTcpClient().GetStream()
        ' Three seconds bounds each terminal read, so a link that never writes fails the test
        ' instead of hanging it.
        m_objTerminal.ReadTimeout = 3000
        ' Only the one accepted connection is needed; stopping the listener leaves that stream
        ' open.
        objListener.Stop()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_objLink.Dispose()
        m_objTerminal.Close()
    End Sub

    Private Sub TerminalSends(ByVal strData As String)
        ' Code page 28591 (ISO-8859-1) maps chars 0 to 255 one-to-one onto bytes, so control chars
        ' and the LRC byte pass unchanged.
        Dim byteData = Text.Encoding.GetEncoding(28591).GetBytes(strData)
        m_objTerminal.Write(byteData, 0, byteData.Length)
    End Sub

    Private Function TerminalReads(ByVal intCount As Integer) As String
        Dim byteData(intCount - 1) As Byte
        Dim intDone As Integer
        ' Read can return fewer bytes than asked, so it loops until exactly intCount bytes have
        ' arrived.
        While intDone < intCount
            intDone += m_objTerminal.Read(byteData, intDone, intCount - intDone)
        End While
        Return Text.Encoding.GetEncoding(28591).GetString(byteData)
    End Function

    ''' <summary>The LRC XORs the data and ETX, without STX; worked out here by hand.</summary>
    Private Shared Function Frame(ByVal strData As String) As String
        ' Seeding with ETX folds it into the XOR; for "00" the LRC is 3 Xor 48 Xor 48 = 3.
        Dim intLRC As Integer = AscW(ETX)
        For Each c In strData
            intLRC = intLRC Xor AscW(c)
        Next
        Return STX & strData & ETX & ChrW(intLRC)
    End Function

    <Fact>
    Public Sub SendFramesWithLrcAndSendsAgainOnNakUntilAck()
        Dim strExpected = Frame("00|1234")
        ' The terminal runs on a Task because SendData blocks until it sees ACK.
        Dim objTerminal = Threading.Tasks.Task.Run(Function()
                                                       Dim strFirst = TerminalReads(strExpected.Length)
                                                       TerminalSends(NAK)
                                                       Dim strSecond = TerminalReads(strExpected.Length)
                                                       TerminalSends(ACK)
                                                       Return {strFirst, strSecond}
                                                   End Function)
        ' With the final flag True the link is expected to append the LRC, matching what Frame
        ' builds.
        m_objLink.SendData(New PinPadTerminalComm.TXPackageParam(STX, ETX, "00|1234", True), 2000)
        ' Both transmissions must be byte-identical: a NAK makes the link resend the same frame.
        Assert.Equal({strExpected, strExpected}, objTerminal.Result)
    End Sub

    <Fact>
    Public Sub SendWithoutAckTimesOut()
        ' No terminal answers, so after 300 ms the link must give up with a timeout.
        Dim ex = Assert.Throws(Of Exception)(Sub() m_objLink.SendData(New PinPadTerminalComm.TXPackageParam(STX, ETX, "00", True), 300))
        Assert.Contains("Timeout waiting for ACK", ex.Message)
    End Sub

    <Fact>
    Public Sub ReceiveAnswersNakToABadLrcAndAckToTheGoodFrame()
        Dim strGood = Frame("APPROVED|1234")
        ' Xor 1 flips only the low bit of the LRC byte, so the data is intact but the check fails.
        Dim strBad = strGood.Substring(0, strGood.Length - 1) & ChrW(AscW(strGood(strGood.Length - 1)) Xor 1)
        Dim objTerminal = Threading.Tasks.Task.Run(Function()
                                                       ' Noise before STX is dropped.
                                                       TerminalSends("xx" & strBad)
                                                       ' One byte is read: the link's answer to the bad
                                                       ' frame.
                                                       Dim strFirst = TerminalReads(1)
                                                       TerminalSends(strGood)
                                                       Return strFirst & TerminalReads(1)
                                                   End Function)
        Dim strReply As String = Nothing
        m_objLink.ReceiveFrameData(strReply, STX, ETX, True, 3000)
        Assert.Equal("APPROVED|1234", strReply)
        Assert.Equal(NAK & ACK, objTerminal.Result)
    End Sub

    <Fact>
    Public Sub HonorECRI_LRCAcceptsTheDevicesRepeatedLrc()
        ' With this flag on, a frame whose LRC differs from the computed one is NAKed the first
        ' time and accepted when the device resends it with the same LRC, as the two-byte result
        ' shows.
        m_objLink.HonorECRI_LRC = True
        Dim strGood = Frame("DECLINED|51")
        Dim strOwnLrc = strGood.Substring(0, strGood.Length - 1) & "#"
        Dim objTerminal = Threading.Tasks.Task.Run(Function()
                                                       TerminalSends(strOwnLrc)
                                                       Dim strFirst = TerminalReads(1)
                                                       TerminalSends(strOwnLrc)
                                                       Return strFirst & TerminalReads(1)
                                                   End Function)
        Dim strReply As String = Nothing
        m_objLink.ReceiveFrameData(strReply, STX, ETX, True, 3000)
        Assert.Equal("DECLINED|51", strReply)
        Assert.Equal(NAK & ACK, objTerminal.Result)
    End Sub

    <Fact>
    Public Sub ReceiveWithoutAFrameTimesOut()
        ' STX with no ETX: the frame never completes, so only the receive timeout can end the
        ' call.
        TerminalSends(STX & "PART")
        Dim strReply As String = Nothing
        Dim ex = Assert.Throws(Of Exception)(Sub() m_objLink.ReceiveFrameData(strReply, STX, ETX, True, 300))
        Assert.Contains("Timeout waiting for response", ex.Message)
    End Sub

    <Fact>
    Public Sub ALineResetDuringAReceiveIsAReadErrorNotATimeout()
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        ' A separate link and line are built because this test tears its line down.
        Using objLink As New clsSerialPortCom(CType(objListener.LocalEndpoint, IPEndPoint).Port, 19200, IO.Ports.Parity.Even, 7, IO.Ports.StopBits.One, IO.Ports.Handshake.None)
            Dim objLine As TcpClient = objListener.AcceptTcpClient()
            objListener.Stop()
            ' The line goes down (reset) while the link waits for a reply.
            objLine.Client.LingerState = New LingerOption(True, 0)
            objLine.Close()
            Dim strReply As String = Nothing
            Dim ex = Assert.Throws(Of Exception)(Sub() objLink.ReceiveFrameData(strReply, STX, ETX, True, 3000))
            ' The reset must surface as a read failure, not as the 3 s receive timeout.
            Assert.Contains("Serial port read failed", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub AComPortWithoutADeviceIsRefused()
        ' A path with no device behind it; the class constructor sets the variable again for the
        ' next test.
        Environment.SetEnvironmentVariable("PAYL_SERIAL_DEVICE", "/nonexistent/ttyS{0}")
        ' Construction is expected to throw, so Dispose is only reached if it succeeds.
        Dim ex = Assert.Throws(Of Exception)(Sub() Call New clsSerialPortCom(7, 19200, IO.Ports.Parity.Even, 7, IO.Ports.StopBits.One, IO.Ports.Handshake.None).Dispose())
        Assert.Equal("COM port 7 is not valid", ex.Message)
    End Sub
End Class
