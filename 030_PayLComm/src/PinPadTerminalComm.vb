''' <summary>
''' Base of the links to a PIN-pad terminal (TCPComClient, clsSerialPortCom): the processors hold
''' either one as a PinPadTerminalComm and send and receive frames through it.
''' </summary>
Public MustInherit Class PinPadTerminalComm
    Implements IDisposable

    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Frame layout is STX + data + ETX + optional LRC byte. Without STX and ETX the frame is the
    ''' data alone (plus the LRC of the data when asked).
    ''' </summary>
    Public Structure TXPackageParam
        Public STXChar As Char?
        Public ETXChar As Char?
        Public TXData As String
        Public UseLRC As Boolean

        Public Sub New(ByVal STX As Char?, ByVal ETX As Char?, ByVal data As String, ByVal useLRC As Boolean)
            STXChar = STX
            ETXChar = ETX
            TXData = data
            Me.UseLRC = useLRC
        End Sub

        Public ReadOnly Property DataToSendString() As String
            Get
                Dim strFrame As String = TXData
                If STXChar.HasValue Then strFrame = STXChar.Value & strFrame
                If ETXChar.HasValue Then strFrame &= ETXChar.Value
                If UseLRC Then
                    ' The LRC covers the data and ETX, not STX.
                    strFrame &= ChrW(GetLRC(If(ETXChar.HasValue, TXData & ETXChar.Value, TXData)))
                End If
                Return strFrame
            End Get
        End Property
    End Structure

    ''' <summary>Set by the processor to stop a pending receive.</summary>
    Public Property CancelCommuncation As Boolean
    ''' <summary>Writes what is sent and received to the communication log.</summary>
    Public Property LogComm As Boolean
    ''' <summary>
    ''' Accepts a frame whose LRC differs from the computed one when the device sends the same LRC
    ''' again; some devices repeat the frame with the same LRC when they get no ACK.
    ''' </summary>
    Public Property HonorECRI_LRC As Boolean
    ''' <summary>Keep-alive character the terminal sends between frames; it is not data.</summary>
    Public Property HeartBeatChar As Char?
    ''' <summary>Interval of the terminal's keep-alive; nothing received for three intervals means the link is lost.</summary>
    Public Property HeartBeatIntervalMiliSec As Integer

    Public MustOverride Sub SendData(ByVal strctDataToSend As TXPackageParam, ByVal intTOInMiliSec As Integer)

    Public MustOverride Sub ReceiveFrameData(ByRef strDataReceived As String, ByVal chrSTX As Char?, ByVal chrETX As Char?, ByVal boolUseLRC As Boolean,
       ByVal intRecTOInMiliSec As Integer, Optional ByVal intSleepInterval As Integer = 200, Optional ByVal chrRS As Char? = Nothing)

    ''' <summary>
    ''' XOR of the low byte of every character, seeded with zero. Example: "AB" plus ETX ChrW(3)
    ''' gives &amp;H41 Xor &amp;H42 Xor &amp;H03 = &amp;H00.
    ''' </summary>
    Public Shared Function GetLRC(ByVal strTextData As String) As Byte
        Dim LRC As Byte
        For i As Integer = 0 To strTextData.Length - 1
            LRC = LRC Xor CByte(AscW(strTextData(i)) And &HFF)
        Next
        Return LRC
    End Function

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

Namespace MiscCommProp
    ''' <summary>
    ''' How a terminal is attached. The terminal settings hold PP_TYPE_SERIAL or PP_TYPE_ETHERNET;
    ''' TCPIP and PCIPP are other names of a network terminal. SERIAL and COM are also written into
    ''' requests by their names, so they keep values of their own.
    ''' </summary>
    Public Enum PinPadCommType
        PP_TYPE_SERIAL = 0
        PP_TYPE_ETHERNET = 1
        SERIAL = 2
        COM = 3
        SSL = 4
        TCPIP = PP_TYPE_ETHERNET
        PCIPP = PP_TYPE_ETHERNET
    End Enum
End Namespace
