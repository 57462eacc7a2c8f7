' Runs TCP exchanges with a server given by host name or IP and port, and refuses to build the
' object unless a connection opens within three seconds. The constructor makes the connection on a
' background thread, and a shared lock and flag decide whether that thread may hand the socket
' over. Every read and send method uses that one connected client and needs a successfully built
' object. Each method clears the shared response buffer, which `TransResponse` exposes afterwards.
' `FilterChar` sets a keep-alive character that `ReceiveFrameData` strips from incoming text.
Option Compare Text
Option Strict On
Imports System
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class TCPComClient
    Inherits PinPadTerminalComm
#Region "Private Fields"
    ''' <summary>
    ''' Assigned only by TestCanConnect, and only when it connects before the constructor's wait
    ''' ends; the send and receive methods use it without a null check.
    ''' </summary>
    Private m_objTCPClient As TcpClient

    Private Structure ServerInfo

        Friend IP As String
        Friend Port As Integer

    End Structure

    Private m_PCServer As ServerInfo
    ''' <summary>
    ''' Nothing means no filtering; once FilterChar sets it, there is no way back to Nothing.
    ''' </summary>
    Private m_strKeepAliveChar As Char?
    ''' <summary>
    ''' Each public send or receive method resets this first, so it holds only the latest exchange.
    ''' </summary>
    Private m_strResponseData As String


#End Region

#Region " Construtor "

    Public Sub New(ServerIP As String, ServerPort As Integer)


        m_PCServer.Port = ServerPort

        ' From host or IP?
        If ServerIP = Environment.MachineName Then
            m_PCServer.IP = "127.0.0.1"
        Else
            m_PCServer.IP = ServerIP
        End If

        Dim t As New Threading.Thread(AddressOf TestCanConnect)
        t.IsBackground = True
        m_boolHostTestCnnOK = False
        t.Start()
        ' Waits at most 3000 ms; the connect attempt may still be running afterwards.
        t.Join(3000)
        ' Setting the ended flag under the same lock TestCanConnect uses means a connection
        ' finishing after the wait is discarded rather than stored.
        SyncLock m_objHostTestLock
            m_boolHostTestEnded = True
        End SyncLock
        t.Abort()

        ' The OK flag is set only inside the lock while the test had not ended, so a late success
        ' can never pass this check.
        If Not m_boolHostTestCnnOK Then
            Throw New System.Net.Sockets.SocketException(CInt(Sockets.SocketError.TimedOut))
        End If

    End Sub

    Private Sub TestCanConnect()
        ' Create a new Client
        Dim NewTCPClient As New TcpClient()
        ' Records ownership: if the client was not handed to m_objTCPClient, Finally closes it,
        ' including when Connect throws.
        Dim boolKept As Boolean = False

        Try
            NewTCPClient.Connect(m_PCServer.IP, m_PCServer.Port)

            SyncLock m_objHostTestLock
                If NewTCPClient.Connected AndAlso Not m_boolHostTestEnded Then
                    boolKept = True
                    m_objTCPClient = NewTCPClient
                    m_boolHostTestCnnOK = True

                End If
            End SyncLock

        Catch   'This exception is expected if server is not there

        Finally
            If Not boolKept Then
                NewTCPClient.Close()
            End If
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' These three fields are shared between the constructor and the connect thread and are only
    ''' written under m_objHostTestLock.
    ''' </summary>
    Private m_boolHostTestCnnOK As Boolean
    Private ReadOnly m_objHostTestLock As New Object()
    Private m_boolHostTestEnded As Boolean

    ''' <summary>
    ''' Closes the stream, then the client, and swallows errors so the base Dispose always runs.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)

        If m_objTCPClient IsNot Nothing Then

            Try
                If m_objTCPClient.Connected Then

                    If m_objTCPClient.GetStream IsNot Nothing Then
                        m_objTCPClient.GetStream.Close()
                    End If
                End If
                m_objTCPClient.Close()

            Catch ex As Exception
                Dim ex1 = ex
            End Try

        End If

        MyBase.Dispose(disposing)

    End Sub
#Region "Reading from TCP"

    ''' <summary>
    ''' One blocking Receive, bounded by the timeout, then drains whatever is already queued; e.g.
    ''' 1500 waiting bytes come in as 1024 and then 476. A closed peer gives an empty string.
    ''' </summary>
    Public Sub ReadData(ByRef strDataReceived As String, intRecTOInMiliSec As Integer)

        Dim m_available As Integer
        Dim inStream(1023) As Byte

        m_strResponseData = String.Empty
        ' Set TCP receive timeout

        m_objTCPClient.ReceiveTimeout = intRecTOInMiliSec

        m_objTCPClient.ReceiveBufferSize = 1024
        m_available = m_objTCPClient.Client.Receive(inStream)
        ' ASCII decoding turns bytes above 127 into '?'.
        m_strResponseData = Encoding.ASCII.GetString(inStream, 0, m_available)

        ' if there is more data in the buffer, continue RX
        If m_objTCPClient.Client.Available > 0 Then
            Do
                m_available = m_objTCPClient.Client.Receive(inStream)
                If m_available > 0 Then
                    m_strResponseData &= Encoding.ASCII.GetString(inStream, 0, m_available)
                End If
            Loop While m_available > 0 AndAlso m_objTCPClient.Client.Available > 0
        End If

        strDataReceived = m_strResponseData

    End Sub
    ''' <summary>
    ''' Polls rather than blocks. The loop runs while bytes are queued, or while nothing has arrived
    ''' yet, the deadline is ahead and the exchange is not cancelled. Once text exists and the queue
    ''' is empty after a sleep, it returns what it has, even without a full frame.
    ''' </summary>
    Public Overrides Sub ReceiveFrameData(ByRef strDataReceived As String, chrSTX As Char?, chrETX As Char?, boolUseLRC As Boolean, _
       intRecTOInMiliSec As Integer, Optional intSleepInterval As Integer = 200, Optional chrRS As Char? = Nothing)

        Dim m_available As Integer
        Dim inStream(1023) As Byte
        Dim intTickCountEnding As Double

        intTickCountEnding = My.Computer.Clock.TickCount

        m_strResponseData = String.Empty
        ' Set TCP receive timeout
        m_objTCPClient.ReceiveTimeout = 3000
        m_objTCPClient.ReceiveBufferSize = 1024

        Dim dateLastRx As DateTime = Date.Now
        While m_objTCPClient.Client.Available > 0 OrElse _
            (m_strResponseData = "" AndAlso ((intTickCountEnding + intRecTOInMiliSec) > My.Computer.Clock.TickCount) AndAlso Not CancelCommuncation)

            If m_objTCPClient.Client.Available > 0 Then          ' if there is more data in the buffer, continue RX
                m_available = m_objTCPClient.Client.Receive(inStream)

                If m_available > 0 Then

                    ' Separates chunks with chrRS, e.g. "AB" then "CD" becomes "AB", RS, "CD".
                    If m_strResponseData.Length > 0 And Not IsNothing(chrRS) Then
                        m_strResponseData &= CStr(chrRS)
                    End If
                    m_strResponseData &= Encoding.ASCII.GetString(inStream, 0, m_available)
                    dateLastRx = Date.Now
                End If
            End If

            ' With an interval of 1000 ms, silence of over 3000 ms since the last chunk (or since
            ' entry) throws a timeout.
            If Me.HeartBeatIntervalMiliSec > 0 Then
                Dim dateNow As DateTime = Date.Now
                Dim tsDiff As TimeSpan = dateNow.Subtract(dateLastRx)
                If tsDiff.TotalMilliseconds > Me.HeartBeatIntervalMiliSec * 3 Then
                    ' We got nothing from the pinpad for too long, connection might have been lost
                    Throw New SocketException(Sockets.SocketError.TimedOut)
                End If

            End If

            If Not IsNothing(m_strKeepAliveChar) Then ' Keep alive character check
                ' A reply of only keep-alive characters trims to empty, so the loop keeps waiting.
                m_strResponseData = m_strResponseData.Replace(Convert.ToChar(m_strKeepAliveChar), " "c).Trim()

            End If

            'No LRC check for TCP communication
            If Not IsNothing(chrSTX) AndAlso m_strResponseData.IndexOf(Convert.ToChar(chrSTX)) >= 0 AndAlso _
                Not IsNothing(chrETX) AndAlso m_strResponseData.IndexOf(Convert.ToChar(chrETX)) > 0 Then

                ' A frame counts as complete when STX is present and ETX is past index 0; STX ABC
                ' ETX becomes "ABC".
                m_strResponseData = m_strResponseData.Replace(Convert.ToChar(chrSTX), " "c).Replace(Convert.ToChar(chrETX), " "c).Trim()
                Exit While

            End If

            Thread.Sleep(intSleepInterval)

        End While

        strDataReceived = m_strResponseData

    End Sub
#End Region

#Region "Sending To TCP"

    ''' <summary>
    ''' ASCII encodes the payload and sends it in a single Send call; nothing is read back.
    ''' </summary>
    Public Overrides Sub SendData(ByVal strctDataToSend As PinPadTerminalComm.TXPackageParam, ByVal intTOInMiliSec As Integer)

        m_strResponseData = String.Empty
        ' Set TCP tranceive timeout
        m_objTCPClient.SendTimeout = intTOInMiliSec
        m_objTCPClient.Client.Send(ASCIIEncoding.ASCII.GetBytes(strctDataToSend.DataToSendString))

    End Sub

    ''' <summary>
    ''' Re-encodes the UTF-8 bytes into dstEncoding, writes them, then reads a single chunk of at
    ''' most 1024 bytes; any more stays queued. STX and ETX are stripped as in ReceiveFrameData, and
    ''' the result is read through TransResponse because True is always returned.
    ''' </summary>
    Public Function SendRequestWaitResponse(ByVal strctDataToSend As PinPadTerminalComm.TXPackageParam, ByVal dstEncoding As System.Text.Encoding, _
                                            ByVal intTOInMiliSec As Integer) As Boolean

        Dim inStream(1023) As Byte
        Dim m_available As Integer

        m_strResponseData = String.Empty
        ' Set TCP tranceive timeout
        m_objTCPClient.SendTimeout = intTOInMiliSec
        m_objTCPClient.ReceiveTimeout = intTOInMiliSec
        ' Turns off Nagle batching so the short request leaves at once.
        m_objTCPClient.NoDelay = True
        m_objTCPClient.ReceiveBufferSize = 1024

        Dim strBytesIN As Byte() = System.Text.Encoding.UTF8.GetBytes(strctDataToSend.DataToSendString)
        Dim strBytesOut As Byte() = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, dstEncoding, strBytesIN)

        Dim objStream As NetworkStream = m_objTCPClient.GetStream()
        objStream.Write(strBytesOut, 0, strBytesOut.Length)
        objStream.Flush()

        m_available = m_objTCPClient.Client.Receive(inStream)
        m_strResponseData = dstEncoding.GetString(inStream, 0, m_available)

        If Not IsNothing(strctDataToSend.STXChar) AndAlso m_strResponseData.IndexOf(Convert.ToChar(strctDataToSend.STXChar)) >= 0 AndAlso _
                Not IsNothing(strctDataToSend.ETXChar) AndAlso m_strResponseData.IndexOf(Convert.ToChar(strctDataToSend.ETXChar)) > 0 Then

            m_strResponseData = m_strResponseData.Replace(Convert.ToChar(strctDataToSend.STXChar), " "c).Replace(Convert.ToChar(strctDataToSend.ETXChar), " "c).Trim()

        End If

        Return True

    End Function
#End Region

    Public WriteOnly Property FilterChar As Char

        Set(ByVal value As Char)
            m_strKeepAliveChar = value
        End Set

    End Property
    Public ReadOnly Property TransResponse As String
        Get
            Return m_strResponseData
        End Get
    End Property

End Class
