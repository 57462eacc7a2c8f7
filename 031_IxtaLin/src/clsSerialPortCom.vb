' Wraps one serial port that is opened in New, for a request and response exchange with a terminal
' device. Outgoing frames can be built with STX, ETX and an XOR LRC, and incoming frames are
' parsed, checked and answered with ACK or NAK. Receiving runs on two threads: StartPortRead
' starts a 10 ms timer whose Elapsed handler moves waiting bytes into a shared StringBuilder, and
' ReceiveFrameData drains that builder under the same lock and parses it. A read failure on the
' timer thread is stored in a field and rethrown by the caller's loop. Option Compare Text makes
' the string = comparisons in the parser case-insensitive.
Option Compare Text

Imports System.IO.Ports
Imports System.Timers

Class clsSerialPortCom

    Implements IDisposable

    Private disposedValue As Boolean = False

    '******************************* ACK ******************************************
    '   Name:       RESP_NAK
    '   Purpose:    NAK response             
    '*******************************************************************************
    Const RESP_ACK As Char = ChrW(6)
    ''' <summary>
    ''' Sent through SendData(String) after a frame's LRC character is checked: RESP_ACK on a match
    ''' or an honored repeat, RESP_NAK otherwise.
    ''' </summary>
    Const RESP_NAK As Char = ChrW(21)

    ''' <summary>
    ''' Interval of tmrRead; ReceiveFrameData sleeps 11 ms between buffer checks, just longer than
    ''' this.
    ''' </summary>
    Const PORT_READ_FREQ As Integer = 10  'ms


    ''' <summary>
    ''' Describes one outgoing frame as STX, data, ETX and an optional trailing LRC; both properties
    ''' drop STX and ETX from the frame when STXChar has code 0, which is also its value in a
    ''' default instance.
    ''' </summary>
    Public Structure TXPackageParam

        Sub New(ByVal STX As Char, ByVal ETX As Char, ByVal DataToSend As String, ByVal CalLRC As Boolean)
            If IsNothing(STX) Xor IsNothing(ETX) Then
                Throw New Exception("Both STX and ETX must be populated or set to nothing")
            End If

            STXChar = STX
            ETXChar = ETX
            TXData = DataToSend
            UseLRC = CalLRC
        End Sub

        Dim STXChar As Char
        Dim ETXChar As Char
        Dim TXData As String
        Dim UseLRC As Boolean


        ''' <summary>
        ''' Builds the frame as text; the LRC is the XOR of TXData and ETXChar and leaves STXChar
        ''' out, the same span ReceiveFrameData checks on incoming frames. Example: TXData "1" (code
        ''' 49) with ETX code 3 gives 49 Xor 3 = 50, so "2" is appended.
        ''' </summary>
        ReadOnly Property DataToSendString() As String
            Get
                Dim strFrame As String

                'build frame
                If AscW(STXChar) <> 0 Then
                    strFrame = STXChar & TXData & ETXChar
                Else
                    strFrame = TXData
                End If

                'add LRC?
                If UseLRC Then
                    'calculate
                    If Not IsNothing(ETXChar) Then
                        'add ETX in LRC calc
                        strFrame &= Chr(GetLRC(TXData & ETXChar))
                    Else
                        'not ext, use only TX data
                        strFrame &= Chr(GetLRC(TXData))
                    End If
                End If

                Return strFrame

            End Get

        End Property

        ReadOnly Property DataToSendByte() As Byte()
            Get
                ' When UseLRC is set the encoded frame is grown by one element for the LRC byte:
                ' ReDim Preserve with the old Length as upper bound turns a 5-byte frame into 6
                ' bytes, and the LRC goes into index 5.
                Dim byteFrame() As Byte


                'build frame
                If AscW(STXChar) <> 0 Then
                    ' One byte a character (Latin-1), the character code GetLRC XORs.
                    byteFrame = System.Text.Encoding.GetEncoding(28591).GetBytes(STXChar & TXData & ETXChar)
                Else
                    byteFrame = System.Text.Encoding.GetEncoding(28591).GetBytes(TXData)
                End If

                'add LRC?
                If UseLRC Then
                    'add space for LRC
                    ReDim Preserve byteFrame(byteFrame.Length)
                    'caculate
                    If Not IsNothing(ETXChar) Then
                        'add ETX in LRC calc
                        byteFrame(byteFrame.Length - 1) = GetLRC(TXData & ETXChar)
                    Else
                        'not ext, use only TX data
                        byteFrame(byteFrame.Length - 1) = GetLRC(TXData)
                    End If
                End If

                Return byteFrame

            End Get

        End Property

    End Structure

    ''' <summary>
    ''' Polls the port on a thread-pool thread; it runs between StartPortRead and StopPortRead.
    ''' </summary>
    Private WithEvents tmrRead As New System.Timers.Timer(PORT_READ_FREQ)
    Private WithEvents SerialPort1 As SerialPort
    ''' <summary>
    ''' Nothing unless LogSerialPort was set True; each write path checks for Nothing before
    ''' logging.
    ''' </summary>
    Private m_objLogWriter As System.IO.StreamWriter
    ''' <summary>
    ''' Read by tmrRead_Elapsed to decide whether to re-enable the timer; StopPortRead clears it
    ''' under SyncLock tmrRead.
    ''' </summary>
    Private m_boolPortRead As Boolean = False
    ''' <summary>
    ''' Set by the timer thread when a read fails, checked by ReceiveFrameData on each pass and
    ''' rethrown there as the inner exception; StartPortRead clears it.
    ''' </summary>
    Private m_objPortReadError As Exception

    '*********************PRIVATE PROPERTIES*****************************************
    '   Name:       m_boolHonorECRI_LRC 
    '   Purpose:    Honoring the device ECR LRC Request. This can be required for a 
    '               device that retry sending the same data and the same LRC. when it
    '               does not receive the correct ACK before time-out.
    '                                    
    '   Comments:    
    '*******************************************************************************
    Private m_boolHonorECRI_LRC As Boolean = False


    '*********************PRIVATE PROPERTIES*****************************************
    '   Name:       m_strLastLRCValue
    '   Purpose:    
    '   Comments:       
    '*******************************************************************************
    Private m_strLastLRCValue As String

    '*********************PRIVATE PROPERTIES*****************************************
    '   Name:       m_strBufferData
    '   Purpose:    
    '   Comments:       
    '*******************************************************************************
    Private m_strComBuffer As New Text.StringBuilder

    '*********************PUBLIC NEW********************************************
    '   Name:       New                       - the only signature of this routine.
    '   Purpose:    This is the communication constructor
    '   Comments:   
    '***************************************************************************
    Public Sub New(ByVal ComPortNo As Integer, ByVal ComBaudRate As Integer, _
            ByVal ComParity As Parity, ByVal ComDataBits As Integer, _
            ByVal ComStopBits As StopBits, ByVal ComHShake As Handshake)

        ' The port name must be among the system's port names, e.g. ComPortNo 3 must appear as
        ' "COM3", or New throws before any port is created; the port is opened here, so an open
        ' failure also surfaces from New.
        Try


            '*** Create a SeriaPort instance and set the
            ''  appropriate properties.
            If Not My.Computer.Ports.SerialPortNames.Contains("COM" & ComPortNo) Then
                Throw New Exception("COM port " & ComPortNo & " is not valid")
            End If
            SerialPort1 = New IO.Ports.SerialPort
            With SerialPort1
                .PortName = "COM" & ComPortNo
                .BaudRate = ComBaudRate
                .Parity = ComParity
                .DataBits = ComDataBits
                .StopBits = ComStopBits
                .Handshake = ComHShake
                ' Keeps 0x00 bytes in the input so they reach the parser as characters.
                .DiscardNull = False

                .ReceivedBytesThreshold = 1

                'reduce timeout so that looping for reading  reflect the manufacturer (9 msec)
                'approach not introducing additional delay
                .ReadTimeout = 9

                'open the port
                .Open()

            End With

        Catch ex As Exception

            Throw ex

        End Try

    End Sub

#Region " IDisposable Support "

    ''' <summary>
    ''' Releases the log writer, then the port after discarding unsent and unread bytes, then the
    ''' timer; once disposedValue is set, later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not IsNothing(m_objLogWriter) Then
                    m_objLogWriter.Close()
                    m_objLogWriter.Dispose()
                    m_objLogWriter = Nothing
                End If
                If Not IsNothing(SerialPort1) Then
                    'Clear buffer
                    SerialPort1.DiscardInBuffer()
                    SerialPort1.DiscardOutBuffer()
                    'release
                    SerialPort1.Close()
                    SerialPort1.Dispose()
                    SerialPort1 = Nothing
                End If

                If Not IsNothing(tmrRead) Then
                    tmrRead.Dispose()
                End If

            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region " Properties "

#Region " Log"
    ''' <summary>
    ''' True opens strLogPath\SerialCom.log, replacing any writer already open and overwriting the
    ''' file, because the StreamWriter is not in append mode; AutoFlush puts each entry on disk at
    ''' once. False closes the log.
    ''' </summary>
    WriteOnly Property LogSerialPort(ByVal strLogPath As String) As Boolean
        Set(ByVal Value As Boolean)
            If Value Then
                If Not IsNothing(m_objLogWriter) Then m_objLogWriter.Dispose()
                m_objLogWriter = New System.IO.StreamWriter(strLogPath & "\SerialCom.log")
                m_objLogWriter.AutoFlush = True
            Else
                If Not IsNothing(m_objLogWriter) Then
                    m_objLogWriter.Dispose()
                    m_objLogWriter = Nothing
                End If
            End If

        End Set
    End Property
#End Region
#Region " HonorECRI_LRC"
    ''' <summary>
    ''' When True, ReceiveFrameData ACKs a frame whose LRC does not match if the same LRC character
    ''' arrived with the previous rejected frame in the same call.
    ''' </summary>
    Public WriteOnly Property HonorECRI_LRC() As Boolean
        Set(ByVal Value As Boolean)
            m_boolHonorECRI_LRC = Value

        End Set

    End Property

    ''' <summary>
    ''' XORs the character codes of every character, starting from 0, so an empty string gives 0.
    ''' Example: "AB" plus ETX code 3 gives 65 Xor 66 = 3, then 3 Xor 3 = 0. CByte throws
    ''' OverflowException for any character above code 255.
    ''' </summary>
    Private Shared Function GetLRC(ByRef strTextData As String) As Byte

        Dim LRC As Byte   'LRC destination variable

        'perform XOR calculation
        For i As Int32 = 0 To strTextData.Length - 1
            LRC = (LRC Xor CByte(AscW(strTextData.Substring(i, 1))))
        Next

        Return LRC

    End Function

    ''' <summary>
    ''' Writes text through the port's own encoding and flushes; this overload is the one that logs,
    ''' so ACK and NAK show up in the log.
    ''' </summary>
    Private Sub SendData(ByVal strDataToSend As String)
        With SerialPort1
            .Write(strDataToSend)
            .BaseStream.Flush()
            If Not IsNothing(m_objLogWriter) Then
                m_objLogWriter.WriteLine(vbCrLf & "Sent (" & Now.ToString & "): " & strDataToSend)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Writes the bytes unchanged, e.g. a DataToSendByte frame, and logs nothing.
    ''' </summary>
    Private Sub SendData(ByVal DataToSend() As Byte)

        With SerialPort1
            .Write(DataToSend, 0, DataToSend.Length)
            .BaseStream.Flush()
        End With

    End Sub


#End Region

    ''' <summary>
    ''' Waits up to intRecTOInMiliSec for one frame and returns in strDataReceived the characters
    ''' between STX and ETX, without STX, ETX or LRC. Parser state lives outside the drain loop, so
    ''' a frame may span several drains. Without LRC it returns at ETX and sends no reply; with LRC
    ''' the next character is compared with GetLRC of the data plus ETX and the device gets ACK or
    ''' NAK. Throws on timeout or on a stored read error.
    ''' </summary>
    Friend Sub ReceiveFrameData(ByRef strDataReceived As String, _
                        ByVal chrSTX As Char, _
                           ByVal chrETX As Char, _
                              ByVal boolUseLRC As Boolean, _
                                 Optional ByVal intRecTOInMiliSec As Int32 = 30000)


        Dim dblTickTS As Double
        Dim strComData As String
        Dim boolSTXReceived As Boolean
        Dim boolLRCReceived As Boolean

        ' Deadline example: started at tick 1000 with the default 30000, the loop runs while the
        ' tick count is below 31000.
        dblTickTS = My.Computer.Clock.TickCount
        strComData = ""
        boolSTXReceived = False
        boolLRCReceived = False
        strDataReceived = ""

        Try

            ' Clears the shared buffer, the remembered LRC and any old error before polling, so
            ' leftovers from an earlier call, such as bytes after a previous frame's LRC, are
            ' dropped.
            StartPortRead()

            With SerialPort1

                Do While (dblTickTS + intRecTOInMiliSec) > My.Computer.Clock.TickCount

                    ' A failure recorded by the timer thread ends the wait at once instead of
                    ' running out the timeout.
                    If Not IsNothing(m_objPortReadError) Then
                        Throw New Exception("Communication error. Serial port read failed.", m_objPortReadError)
                    End If

                    If m_strComBuffer.Length > 0 Then

                        ' Holding the lock for the whole drain keeps tmrRead_Elapsed from
                        ' appending between the scan and the clear at the end, so no byte is lost.
                        SyncLock m_strComBuffer
                            For i As Int32 = 0 To m_strComBuffer.Length - 1

                                'convert to string for processing
                                strComData = m_strComBuffer(i)

                                ' Only the first STX opens a frame; later STX characters inside it
                                ' are kept as data, and an ETX arriving after the LRC flag is set
                                ' is taken as the LRC character.
                                If strComData = chrSTX AndAlso Not boolSTXReceived Then
                                    'found STX. any data prior to STX will be ignored
                                    boolSTXReceived = True
                                    strDataReceived = ""
                                    boolLRCReceived = False
                                ElseIf strComData = chrETX AndAlso boolSTXReceived AndAlso boolLRCReceived = False Then
                                    'reached end. collecting LRC char only
                                    If boolUseLRC Then
                                        boolLRCReceived = True
                                        Continue For
                                    Else
                                        'ETX reached, done
                                        Exit Sub
                                    End If

                                ElseIf boolLRCReceived Then
                                    'This will be the LRC char
                                    'Read every LRC until a match is found or time-out
                                    If strComData = CStr(ChrW(GetLRC(strDataReceived & CStr(chrETX)))) Then
                                        ' The data plus ETX XORs to the received character, so
                                        ' strDataReceived is accepted as the frame.
                                        If Not IsNothing(m_objLogWriter) Then m_objLogWriter.WriteLine(vbCrLf & "(" & Now.ToString & ") LRC matched. ACK")
                                        SendData(RESP_ACK)
                                        Exit Sub
                                    ElseIf m_boolHonorECRI_LRC AndAlso m_strLastLRCValue = strComData Then
                                        'This check is required for some device. Not for all of them.
                                        'Some device (like ANK 300) will send back the entire data again if it does not receive the correct LRC.
                                        'The correct one came from the MINI 88 DT's manual.
                                        If Not IsNothing(m_objLogWriter) Then m_objLogWriter.WriteLine(vbCrLf & "(" & Now.ToString & ") LRC not matched. ACK by hornoring device LRC")
                                        ' Example: a frame arrives with LRC character "X" that
                                        ' does not match and is NAKed; the device resends it with
                                        ' "X" again, and with HonorECRI_LRC set this second copy
                                        ' is ACKed and returned.
                                        SendData(RESP_ACK)
                                        Exit Sub
                                    Else
                                        'This must be re-cap of the entire frame data. ignore it
                                        boolSTXReceived = False
                                        ' Waits for a fresh STX, since the device is expected to
                                        ' resend the whole frame after NAK.
                                        strDataReceived = ""
                                        boolLRCReceived = False

                                        'capture the checksum char used 
                                        m_strLastLRCValue = strComData

                                        If Not IsNothing(m_objLogWriter) Then m_objLogWriter.WriteLine(vbCrLf & "(" & Now.ToString & ") LRC not matched. NAK")
                                        SendData(RESP_NAK)
                                    End If

                                ElseIf boolSTXReceived Then
                                    'add data
                                    strDataReceived &= strComData

                                End If

                            Next

                            ' Every scanned character is already in the parser state, so the
                            ' buffer is emptied; bytes appended later wait for the next pass.
                            m_strComBuffer.Length = 0

                        End SyncLock

                    End If
                    ' Slightly longer than the 10 ms timer period, so each pass usually finds a
                    ' fresh read.
                    Threading.Thread.Sleep(11)

                Loop

                'time-out
                Throw New Exception("Communication error. Timeout waiting for response from terminal device.")

            End With


        Finally
            ' Runs on every exit: ACK, no-LRC ETX, timeout, a port read error, or an exception from SendData.
            StopPortRead()
        End Try


    End Sub

    ''' <summary>
    ''' Reads the port directly rather than through tmrRead and keeps appending until the whole
    ''' timeout has passed, as nothing ends the loop early. Bytes are decoded with Encoding.Default,
    ''' not code page 28591. Read errors are swallowed, so the caller gets whatever arrived and no
    ''' exception.
    ''' </summary>
    Friend Sub ReadSerialData(ByRef strDataReceived As String, ByVal intRecTOInMiliSec As Int32)
        Dim dblTickTS As Double
        Dim byteBuffer() As Byte


        dblTickTS = My.Computer.Clock.TickCount
        strDataReceived = ""

        With SerialPort1
            Do While (dblTickTS + intRecTOInMiliSec) > My.Computer.Clock.TickCount

                If .BytesToRead > 0 Then
                    'any data
                    ReDim byteBuffer(.BytesToRead - 1)
                    Try
                        .Read(byteBuffer, 0, byteBuffer.Length)
                        Dim strBuffer As String = System.Text.Encoding.Default.GetString(byteBuffer)
                        strDataReceived &= strBuffer.ToString
                        If Not IsNothing(m_objLogWriter) Then m_objLogWriter.Write(strBuffer.ToString)

                        strBuffer = Nothing
                    Catch ex As TimeoutException
                    Catch ex1 As Exception
                    End Try


                End If

                Threading.Thread.Sleep(11)
            Loop
        End With


    End Sub

#End Region

    Private Sub tmrRead_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrRead.Elapsed
        Dim byteBuffer() As Byte
        Try

            ' Disabling first keeps a slow read from overlapping the next tick; the Finally turns
            ' the timer back on.
            tmrRead.Enabled = False
            With SerialPort1
                If .BytesToRead > 0 Then
                    'any data
                    ReDim byteBuffer(.BytesToRead - 1)
                    ' Same lock as the drain in ReceiveFrameData, so appends and clears never
                    ' interleave.
                    SyncLock m_strComBuffer
                        Try
                            .Read(byteBuffer, 0, byteBuffer.Length)
                            ' Code page 28591 maps each byte to the character with the same code,
                            ' so GetLRC over these characters equals the XOR of the received
                            ' bytes.
                            Dim strBuffer As String = System.Text.Encoding.GetEncoding(28591).GetString(byteBuffer)
                            m_strComBuffer.Append(strBuffer.ToString)
                            If Not IsNothing(m_objLogWriter) Then m_objLogWriter.Write(strBuffer.ToString)

                            strBuffer = Nothing
                        Catch ex As TimeoutException
                        Catch err As Exception
                            ' A timeout counts as no data yet; any other error is left for
                            ' ReceiveFrameData to rethrow.
                            m_objPortReadError = err
                        End Try
                    End SyncLock

                End If
            End With

        Catch ex As Exception
            m_objPortReadError = ex
        Finally
            ' Shares StopPortRead's lock, so a handler finishing after a stop cannot turn the
            ' timer back on.
            SyncLock tmrRead
                If m_boolPortRead Then tmrRead.Enabled = True
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Resets the buffer, remembered LRC and error before the timer starts, so the first tick never
    ''' sees state from an earlier call.
    ''' </summary>
    Private Sub StartPortRead()
        m_strComBuffer.Length = 0
        m_strLastLRCValue = ""
        m_objPortReadError = Nothing
        m_boolPortRead = True
        tmrRead.Start()
    End Sub

    ''' <summary>
    ''' Clearing the flag under the lock before Stop means an Elapsed already running will not
    ''' re-enable the timer.
    ''' </summary>
    Private Sub StopPortRead()
        SyncLock tmrRead
            m_boolPortRead = False
            tmrRead.Stop()
        End SyncLock
    End Sub

End Class
