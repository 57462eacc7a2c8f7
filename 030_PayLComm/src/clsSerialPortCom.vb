Imports System.IO.Ports
Imports System.Net.Sockets
Imports PayLTool

''' <summary>
''' Serial link to a PIN-pad terminal: frames of STX + data + ETX + LRC; the receiver answers a
''' frame with ACK when the LRC matches and NAK when it does not (then the frame is sent again).
''' </summary>
Public Class clsSerialPortCom
    Inherits PinPadTerminalComm

    Const RESP_ACK As Char = ChrW(6)
    Const RESP_NAK As Char = ChrW(21)
    Const PORT_READ_FREQ As Integer = 10  'ms
    Const SEND_TRIES As Integer = 3

    Private SerialPort1 As SerialPort
    Private m_objStream As IO.Stream
    ' One character a byte, so the LRC byte goes out as it is.
    Private m_objEncoding As Text.Encoding = Text.Encoding.GetEncoding(28591)
    Private m_boolClosed As Boolean
    Private m_strComBuffer As New Text.StringBuilder
    Private m_strLastLRCValue As String
    Private m_dateLastRx As Date
    Private m_objReadError As Exception

    ''' <summary>When set, a warning is written to the communication log before a receive times out.</summary>
    Public Property WarnBeforeTO As Boolean

    Public Sub New(ByVal ComPortNo As Integer, ByVal ComBaudRate As Integer,
            ByVal ComParity As Parity, ByVal ComDataBits As Integer,
            ByVal ComStopBits As StopBits, ByVal ComHShake As Handshake)

        Dim strPortName As String = GetPortName(ComPortNo)
        If strPortName.StartsWith("tcp://") Then
            ' A serial line served over TCP (as ser2net serves one).
            Dim objUri As New Uri(strPortName)
            StartReader(New TcpClient(objUri.Host, objUri.Port).GetStream())
            Return
        End If
        If Not SerialPort.GetPortNames().Contains(strPortName) AndAlso Not IO.File.Exists(strPortName) Then
            Throw New Exception("COM port " & ComPortNo & " is not valid")
        End If
        SerialPort1 = New SerialPort(strPortName, ComBaudRate, ComParity, ComDataBits, ComStopBits)
        SerialPort1.Handshake = ComHShake
        ' The reader wakes up this often to see whether the port was closed.
        SerialPort1.ReadTimeout = 100
        SerialPort1.Open()
        StartReader(SerialPort1.BaseStream)
    End Sub

    ''' <summary>
    ''' COM port n on Windows. Elsewhere the device that the PAYL_SERIAL_DEVICE environment variable
    ''' names, with {0} standing for n (default /dev/ttyS{0}); tcp://host:{0} reaches a serial line
    ''' served over TCP.
    ''' </summary>
    Public Shared Function GetPortName(ByVal ComPortNo As Integer) As String
        If IO.Path.DirectorySeparatorChar = "\"c Then Return "COM" & ComPortNo
        Dim strPattern As String = Environment.GetEnvironmentVariable("PAYL_SERIAL_DEVICE")
        If String.IsNullOrEmpty(strPattern) Then strPattern = "/dev/ttyS{0}"
        Return String.Format(strPattern, ComPortNo)
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        m_boolClosed = True
        If disposing Then
            Try
                If SerialPort1 IsNot Nothing Then SerialPort1.Close() Else m_objStream.Close()
            Catch ex As Exception
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub StartReader(ByVal objStream As IO.Stream)
        m_objStream = objStream
        Dim t As New Threading.Thread(AddressOf ReadPort)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>Collects what the terminal sends until the link is closed.</summary>
    Private Sub ReadPort()
        Dim byteBuffer(1023) As Byte
        Dim intRead As Integer
        Do Until m_boolClosed
            Try
                intRead = m_objStream.Read(byteBuffer, 0, byteBuffer.Length)
            Catch ex As TimeoutException
                Continue Do
            Catch ex As Exception
                m_objReadError = ex
                Exit Do
            End Try
            If intRead <= 0 Then
                ' The line was closed (a hung-up port reads as its end).
                m_objReadError = New IO.EndOfStreamException()
                Exit Do
            End If
            SyncLock m_strComBuffer
                m_strComBuffer.Append(m_objEncoding.GetString(byteBuffer, 0, intRead))
                m_dateLastRx = Date.Now
            End SyncLock
        Loop
    End Sub

    Private Sub Log(ByVal strMsg As String)
        If LogComm Then PayLLogger.WriteCommMsg("clsSerialPortCom: " & strMsg)
    End Sub

    Private Sub Write(ByVal strData As String)
        Dim byteData() As Byte = m_objEncoding.GetBytes(strData)
        m_objStream.Write(byteData, 0, byteData.Length)
        m_objStream.Flush()
    End Sub

    ''' <summary>
    ''' The next received character, or Nothing once dateDeadline passes or the call is cancelled.
    ''' Nothing received for three keep-alive intervals means the terminal is gone; so does a failed
    ''' port read.
    ''' </summary>
    Private Function NextChar(ByVal dateDeadline As Date) As Char?
        Do
            SyncLock m_strComBuffer
                If m_strComBuffer.Length > 0 Then
                    Dim chr As Char = m_strComBuffer(0)
                    m_strComBuffer.Remove(0, 1)
                    Return chr
                End If
            End SyncLock
            If m_objReadError IsNot Nothing Then Throw New Exception("Communication error. Serial port read failed.", m_objReadError)
            If Date.Now > dateDeadline OrElse CancelCommuncation Then Return Nothing
            If HeartBeatIntervalMiliSec > 0 AndAlso Date.Now.Subtract(m_dateLastRx).TotalMilliseconds > HeartBeatIntervalMiliSec * 3 Then
                Throw New SocketException(SocketError.TimedOut)
            End If
            Threading.Thread.Sleep(PORT_READ_FREQ)
        Loop
    End Function

    ''' <summary>
    ''' Sends the frame. A frame with an LRC must be answered with ACK within intTOInMiliSec; on NAK
    ''' it is sent again, up to three times in all.
    ''' </summary>
    Public Overrides Sub SendData(ByVal strctDataToSend As PinPadTerminalComm.TXPackageParam, ByVal intTOInMiliSec As Integer)
        ' Anything left from an earlier exchange is stale.
        SyncLock m_strComBuffer
            m_strComBuffer.Length = 0
        End SyncLock
        For intTry As Integer = 1 To SEND_TRIES
            Write(strctDataToSend.DataToSendString)
            Log("Sent: " & strctDataToSend.DataToSendString)
            If Not strctDataToSend.UseLRC Then Return
            Dim dateDeadline As Date = Date.Now.AddMilliseconds(intTOInMiliSec)
            m_dateLastRx = Date.Now
            Dim chr As Char?
            Do
                chr = NextChar(dateDeadline)
            Loop Until chr Is Nothing OrElse chr = RESP_ACK OrElse chr = RESP_NAK
            If chr Is Nothing Then Throw New Exception("Communication error. Timeout waiting for ACK from terminal device.")
            If chr = RESP_ACK Then Return
            Log("NAK received")
        Next
        Throw New Exception("Communication error. The terminal device refused the message (NAK).")
    End Sub

    Public Overrides Sub ReceiveFrameData(ByRef strDataReceived As String, ByVal chrSTX As Char?, ByVal chrETX As Char?, ByVal boolUseLRC As Boolean,
       ByVal intRecTOInMiliSec As Integer, Optional ByVal intSleepInterval As Integer = 200, Optional ByVal chrRS As Char? = Nothing)

        Dim dateDeadline As Date = Date.Now.AddMilliseconds(intRecTOInMiliSec)
        Dim boolSTXReceived As Boolean = Not chrSTX.HasValue
        Dim boolLRCReceived As Boolean = False
        Dim chr As Char?

        strDataReceived = ""
        m_strLastLRCValue = Nothing
        m_dateLastRx = Date.Now
        Do
            chr = NextChar(dateDeadline)
            If chr Is Nothing Then Exit Do

            If HeartBeatChar.HasValue AndAlso chr = HeartBeatChar.Value AndAlso Not boolLRCReceived Then
                ' keep-alive, not data
            ElseIf chrSTX.HasValue AndAlso chr = chrSTX.Value AndAlso Not boolSTXReceived Then
                ' found STX. any data prior to STX is ignored
                boolSTXReceived = True
                strDataReceived = ""
            ElseIf chrETX.HasValue AndAlso chr = chrETX.Value AndAlso boolSTXReceived AndAlso Not boolLRCReceived Then
                If Not boolUseLRC Then
                    Log("Received: " & strDataReceived)
                    Return
                End If
                boolLRCReceived = True
            ElseIf boolLRCReceived Then
                ' This is the LRC char
                If chr = ChrW(GetLRC(strDataReceived & chrETX.Value)) Then
                    Log("Received: " & strDataReceived & " LRC matched. ACK")
                    Write(RESP_ACK)
                    Return
                ElseIf HonorECRI_LRC AndAlso m_strLastLRCValue = CStr(chr) Then
                    ' The device sent the same frame and LRC again: take it as the device computes it.
                    Log("Received: " & strDataReceived & " LRC not matched. ACK by honoring device LRC")
                    Write(RESP_ACK)
                    Return
                Else
                    ' Ask for the frame again
                    m_strLastLRCValue = CStr(chr)
                    Log("Received: " & strDataReceived & " LRC not matched. NAK")
                    boolSTXReceived = Not chrSTX.HasValue
                    boolLRCReceived = False
                    strDataReceived = ""
                    Write(RESP_NAK)
                End If
            ElseIf boolSTXReceived Then
                strDataReceived &= chr
            End If
        Loop

        If CancelCommuncation Then
            strDataReceived = ""
            Return
        End If
        If WarnBeforeTO Then PayLLogger.WriteCommMsg("clsSerialPortCom: no complete frame received within " & intRecTOInMiliSec & " ms")
        Throw New Exception("Communication error. Timeout waiting for response from terminal device.")
    End Sub
End Class
