Option Compare Text

Imports System.Net.Sockets
Imports System.IO
Imports System.Threading
Imports System.Xml

''' <summary>
''' The class is exposed to COM with ClassInterfaceType.None, so COM callers see only
''' IIxtaLinInterface. Public members outside that interface, such as CardStatus and TransResponse,
''' are reachable only from .NET. Each operation stores its outcome in instance fields that the
''' caller reads through the properties afterwards, and the next request clears most of them, so an
''' instance serves one operation at a time.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class clsIxtaLin
    Implements IIxtaLinInterface
    ' ''''' IxtaLin
    ' '''''
    ' ''''' Communication data format
    ' ''''' All message start with <TRANS> and</TRANS> as start and end indicators
    ' ''''' <REQUEST_TYPE>2 dgt code</REQUEST_TYPE><ACTION_TYPE>2 dgt code</ACTION_TYPE><PROVIDER>provider code</PROVIDER><AMOUNT>amount in cents</AMOUNT><TRACK1>track1 data</TRACK1>
    ' ''''' <TRACK2>track2 data</TRACK2><EMV></EMV><REQ_TRANS_ID>trans no from POS</REQ_TRANS_ID><CARD_NO>card no</CARD_NO>

    Public Const MSG_START_INDICATOR As String = "<TRANS>"
    Public Const MSG_END_INDICATOR As String = "</TRANS>"

#Region "Private class"

    ''' <summary>
    ''' Raised by the dialog helpers when the cashier backs out. Entry points that catch it by type
    ''' call SetUserCancelVar; the others report it through SetExceptionResponse with this message.
    ''' </summary>
    Public Class ExceptionUserCancel
        Inherits System.Exception
        Public Sub New()
            MyBase.New("User canceled the process")
        End Sub
    End Class

    ''' <summary>
    ''' Raised for negative amounts and reported through SetExceptionResponse with this message.
    ''' </summary>
    Public Class ExceptionInvalidAmt
        Inherits ArgumentException
        Public Sub New()
            MyBase.New("The amount passed is invalid")
        End Sub
    End Class

    ''' <summary>
    ''' Filled by the swipe handlers or by manual entry. The card prompts clear it before use, and
    ''' the credit/debit request reads it afterwards.
    ''' </summary>
    Private Structure CardInfo
        Public CardNum As String
        Public ExpDate As String
        Public Track2Data As String
        Public CardHolderName As String
        Public CardType As String
    End Structure

    Private Structure ServerInfo
        Public IP As String
        Public Port As Integer
        Public ClientID As String
    End Structure

    ''' <summary>
    ''' Parsed from the provider list reply. For credit/debit providers, GetCRDBProvider reads this
    ''' flag as permission for debit.
    ''' </summary>
    Private Structure ServiceProperties
        Public AllowCashBack As Boolean
    End Structure

    ''' <summary>
    ''' Values are the integers carried in the reply's CardStatus tag.
    ''' </summary>
    Public Enum CardStates
        Created = 0
        Loaded = 20
        OnHold = 40
        LostStolen = 80
        Damaged = 81
        ReplacedLostStolen = 85
        ReplacedDamaged = 86
        ReplacedOther = 87
        Cancelled = 90
        Expired = 91
        AuthRequired = 95
        Active = 99
    End Enum

    ''' <summary>
    ''' Performs one framed request and reply over TCP. The owner sets HostIP, PortNo,
    ''' intTOInMiliSec and MsgToSend, runs SendRequest on a worker thread, waits for it to end, then
    ''' reads SendResultFlag and RetResponse.
    ''' </summary>
    Private Class RenvoliaComSvc
        Private m_strRetMsg As String = ""
        Private m_boolSendRecOK As Boolean = False
        Private m_boolTerminateComm As Boolean
        Private m_strMsgToSend As String
        Private m_intTOInMiliSec As Integer
        Private m_strHostIP As String
        Private m_intPortNo As Integer

        Public ReadOnly Property RetResponse() As String
            Get
                Return m_strRetMsg
            End Get
        End Property

        Public ReadOnly Property SendResultFlag() As Boolean
            Get
                Return m_boolSendRecOK
            End Get
        End Property

        Public WriteOnly Property MsgToSend() As String
            Set(ByVal value As String)
                ' Stripping both indicators lets callers pass either a bare body or one already
                ' wrapped in TRANS tags, since SendRequest adds exactly one pair when sending.
                ' Indicator text inside a field value is removed as well.
                m_strMsgToSend = value.Replace(MSG_START_INDICATOR, String.Empty).Replace(MSG_END_INDICATOR, String.Empty)
            End Set
        End Property

        Public WriteOnly Property intTOInMiliSec() As Integer
            Set(ByVal value As Integer)
                m_intTOInMiliSec = value
            End Set
        End Property

        Public Property TerminateComm() As Boolean
            Get
                Return m_boolTerminateComm
            End Get
            Set(ByVal value As Boolean)
                m_boolTerminateComm = value
            End Set
        End Property

        Public WriteOnly Property HostIP() As String
            Set(ByVal value As String)
                m_strHostIP = value
            End Set
        End Property

        Public WriteOnly Property PortNo() As Integer
            Set(ByVal value As Integer)
                m_intPortNo = value
            End Set
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The exchange ends in one of five ways: a reply holding both indicators, a socket error
        ''' other than a timeout (a failure), intTOInMiliSec passing after the send without a
        ''' complete reply (the time-out failure), TerminateComm being set, or the thread being
        ''' aborted. SendTimeout and ReceiveTimeout bound single socket calls. Receive is called
        ''' only when bytes are already available, so the polling loop keeps its own deadline.
        ''' </summary>
        Public Sub SendRequest()
            Dim objTcpClnt As New TcpClient()
            Dim intReadBytes As Integer
            ' VB array bounds are inclusive, so this buffer holds 2049 bytes. Longer replies
            ' arrive over several Receive calls and are joined below.
            Dim arrDataReceived(2048) As Byte
            Dim arrSendBytes As Byte()

            Try
                Me.m_boolTerminateComm = False
                ' Each exchange starts with no text, so a second one on the same object reads its
                ' own reply only.
                Me.m_strRetMsg = String.Empty

                objTcpClnt = New TcpClient
                Try
                    objTcpClnt.Connect(m_strHostIP, m_intPortNo)
                    ' The timeouts are applied after Connect returns, so the connection attempt
                    ' uses the operating system's default wait rather than intTOInMiliSec.
                    objTcpClnt.SendTimeout = m_intTOInMiliSec
                    objTcpClnt.ReceiveTimeout = m_intTOInMiliSec
                Catch ex As Exception
                    ' Any connect failure is replaced by this fixed message, which the outer
                    ' handler copies into RetResponse with SendResultFlag False.
                    Throw New Exception("Communication with Renvolia service fail")
                End Try
                ' Outgoing text is encoded with the machine's default ANSI code page, while
                ' replies are decoded as UTF-8 further down.
                arrSendBytes = System.Text.Encoding.Default.GetBytes(MSG_START_INDICATOR + m_strMsgToSend + MSG_END_INDICATOR)

                ' send the text
                objTcpClnt.Client.Send(arrSendBytes)
                Dim objWaited As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()

                While Not Me.m_boolTerminateComm

                    ' check to see if any data has arrived yet
                    Try
                        If objTcpClnt.Client.Available > 0 Then
                            Do
                                intReadBytes = objTcpClnt.Client.Receive(arrDataReceived)

                                If intReadBytes > 0 Then
                                    ' The parts of a reply are appended to m_strRetMsg, cleared
                                    ' when this method starts.
                                    m_strRetMsg &= System.Text.Encoding.UTF8.GetString(arrDataReceived, 0, intReadBytes)
                                End If

                                ' Polling stops once both indicators are present. The indicators
                                ' stay in the text, and GetXMLTagValue reads tags from it
                                ' regardless.
                                If Me.m_strRetMsg.IndexOf(MSG_END_INDICATOR) > 0 AndAlso Me.m_strRetMsg.IndexOf(MSG_START_INDICATOR) >= 0 Then
                                    Exit While
                                End If
                            Loop While objTcpClnt.Client.Available > 0
                        End If
                    Catch se As SocketException
                        ' A timeout here only means no data was ready yet, so polling continues;
                        ' any other socket error (a reset connection) fails the exchange below.
                        If se.SocketErrorCode <> SocketError.TimedOut Then
                            Throw
                        End If
                    End Try

                    ' Each pass waits 200 ms, so a reply is picked up up to about 200 ms after it
                    ' arrives. A reply still incomplete intTOInMiliSec after the send (none came, or
                    ' the connection was closed without one) fails as a time-out below.
                    Thread.Sleep(200)
                    If objWaited.ElapsedMilliseconds > m_intTOInMiliSec Then
                        Throw New SocketException(CInt(SocketError.TimedOut))
                    End If
                End While

                ' Leaving the loop with a complete reply marks the exchange as successful, and the
                ' owner then parses the collected text. Leaving it through TerminateComm is judged by
                ' EvaluateReturnComStatus.
                If Me.m_boolTerminateComm Then
                    EvaluateReturnComStatus()
                Else
                    Me.m_boolSendRecOK = True
                End If
            Catch thbe As ThreadAbortException
                EvaluateReturnComStatus()
            Catch soex As SocketException
                If soex.SocketErrorCode = SocketError.TimedOut Then
                    m_strRetMsg = "Communication with server time out"
                Else
                    m_strRetMsg = soex.Message
                End If
                m_boolSendRecOK = False
            Catch ex As Exception
                m_strRetMsg = ex.Message
                m_boolSendRecOK = False
            Finally
                ' GetStream throws on a client that is not connected, hence the Connected check
                ' before closing the stream.
                If objTcpClnt.Connected AndAlso Not objTcpClnt.GetStream Is Nothing Then
                    objTcpClnt.GetStream.Close()
                End If
                objTcpClnt.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Decides the result when the exchange was cut short. No text at all, or a reply whose
        ''' TransRespCode is not "0", both become the fixed time-out message with a failed flag;
        ''' only a reply carrying code "0" counts as success.
        ''' </summary>
        Private Function EvaluateReturnComStatus() As Boolean
            SyncLock Me.m_strRetMsg
                If String.IsNullOrEmpty(m_strRetMsg) Then
                    m_strRetMsg = "Communication with server time out"
                    m_boolSendRecOK = False
                Else
                    If clsIxtaLin.GetXMLTagValue(m_strRetMsg, "TransRespCode") <> "0" Then
                        m_strRetMsg = "Communication with server time out"
                        m_boolSendRecOK = False
                    Else
                        m_boolSendRecOK = True
                    End If
                End If
            End SyncLock
        End Function

        ' this version of qurery does not raise unhandle exception, to avoid query loop execption call out side of this class
        Private Function QueryLastCrDbTransStatus() As Boolean
            Try
                Dim strLocation As String = clsIxtaLin.GetXMLTagValue(Me.m_strMsgToSend, "LOCATION")
                Dim strRegister As String = clsIxtaLin.GetXMLTagValue(Me.m_strMsgToSend, "REGISTER")
                Dim strPOSNo As String = clsIxtaLin.GetXMLTagValue(Me.m_strMsgToSend, "REQ_TRANS_ID")
                Dim strMsg As String
                Dim comTemp As New RenvoliaComSvc
                comTemp.HostIP = Me.m_strHostIP
                comTemp.PortNo = Me.m_intPortNo
                comTemp.intTOInMiliSec = Me.m_intTOInMiliSec
                comTemp.m_strMsgToSend = "<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>23</ACTION_TYPE><REQ_TRANS_ID>" & strPOSNo & "</REQ_TRANS_ID>" & _
                                         "<LOCATION>" & strLocation & "</LOCATION><REGISTER>" & strRegister
                comTemp.SendRequest()
                Dim strRespCode As String = clsIxtaLin.GetXMLTagValue(comTemp.RetResponse, "TransRespCode")
                strMsg = clsIxtaLin.GetXMLTagValue(comTemp.RetResponse, "ProviderTransID")

                If strRespCode = "0" AndAlso Not String.IsNullOrEmpty(strMsg) Then
                    Me.m_strRetMsg = comTemp.m_strRetMsg
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Me.m_strRetMsg = ex.Message
                Return False
            End Try
        End Function

    End Class
#End Region

    ''' <summary>
    ''' Provider codes are matched without regard to case, so a code passed in by the caller finds
    ''' its entry even if the service reported it in different capitals. The selection dialogs fill
    ''' their list in dictionary enumeration order and map the selected row index back to the key at
    ''' the same position.
    ''' </summary>
    Private m_arrGiftProviderList As New Dictionary(Of String, ServiceProperties)(StringComparer.OrdinalIgnoreCase)
    Private m_arrLoyaltyProviderList As New Dictionary(Of String, ServiceProperties)(StringComparer.OrdinalIgnoreCase)
    Private m_arrVIPProviderList As New Dictionary(Of String, ServiceProperties)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Sent to the service by RegisterDllVersion during Initialize.
    ''' </summary>
    Friend Const DLL_VERSION As String = "5.0"

#Region "local property"
    Private m_boolShowKeyboard As Boolean = True
    ' ''' <summary>
    ' ''' Renvolia Trans ID
    ' ''' </summary>
    ' ''' <remarks></remarks>
    Private m_strIxtaLinID As String = ""

    '' <summary>
    '' Amount processed by PAYLinq for this transaction
    '' </summary>
    '' <remarks></remarks>
    Private m_strProcessedAmt As String = ""
    ''' <summary>
    ''' Transaction Response Code, can be null if  the communication between Renvolia and server can not be established
    '''  0 - Success
    ''' -1 - User Cancelled, 
    ''' 1 - The service is not available
    '''  2 - Invalid Request
    '''  3 - Host time out
    '''  4 - Tran type is not supported by the provider
    '''  5 - Feature not implemented yet by the provider
    '''  6 - Input parameter error, invalid or missing amount,invalid or missing account data , invalid or missing general request data, duplicated request trans id.
    '''  7 - Server time out
    '''  8 - The transaction is voided 
    ''' 10 - Transaction is already voided
    ''' 11 - Transaction is already committed
    ''' 12 - Transaction is already refunded
    ''' 20 - Quasi-Cash purchase, not allowed for the time being
    '''  96 - Issuer system good, device failure
    '''  97 - Host system good, Amount under minimum required
    '''  98 - Issuer sytsem good, Insufficient balance
    ''' 99 - General Host failure: E0 - Decline, E1 - Withold card, E2 - Issuer system not available
    ''' </summary>
    ''' <remarks></remarks>
    Private m_strTransRespCode As String = ""

    ''' <summary>
    ''' Transaction response message.  Successful message differ by implementation
    ''' </summary>
    ''' <remarks></remarks>
    Private m_strTransRespMsg As String = ""

    ''' <summary>
    ''' Application transaction ID used by some implementation
    ''' </summary>
    ''' <remarks></remarks>
    Private m_strTransAppID As String = ""

    ''' <summary>
    ''' The Card used for the transaction, C=Credit, D=Debit EMV CHIP=1,CIP=2,Track 2=3
    ''' </summary>
    ''' <remarks></remarks>
    Private m_strCardUsed As String = ""

    Private m_strMerchRecpt As String = ""

    Private m_strCustomerRecpt As String = ""

    ''' <summary>
    ''' Card no when available
    ''' </summary>
    ''' <remarks></remarks>
    Private m_strCardNo As String = ""

    Private m_strCardBalance As String = ""

    Private m_strCardExpDt As String = ""

    Private m_boolTransactionCancel As Boolean

    Private m_strCardCode As String = ""

    Private m_strTransInvoice As String = ""

    Private m_strTipAmt As String = ""

    Private m_strSignature As String = ""

    Private m_strMimeType As String = ""

    Private m_imgSignature As Image

    Private m_strEMVName As String = ""

    Private m_strEMVAid As String = ""

    Private m_strEMVTvr As String = ""

    Private m_strEMVTsi As String = ""

    Private m_strTrace As String = ""

    Private m_strToken As String = ""

    Private m_strTokenExp As String = ""

    Private m_strReqTransID As String = ""

    Private m_strCheckNumber As String = ""

    Private m_strMEndorse As String = ""

    Private m_strCEndorse As String = ""

    Private m_strHeader As String = ""

    Private m_strFooter As String = ""

    Private m_strAccount As String = ""

    Private m_strCustLang As String = ""

    Private m_strTransactionCode As String = ""

    Private m_strSignatureReq As String = ""

    Private m_strCvmResult As String = ""

    Private m_strCustomerReference As String = ""

    Private m_strDebitRRN As String = ""

    Private m_strSurCharge As String = ""

    ''' <summary>
    ''' Cancelled until a reply supplies a numeric CardStatus. ResetTransVariable does not touch
    ''' this field, so a status carries over between requests.
    ''' </summary>
    Private m_intCardStatus As CardStates = CardStates.Cancelled

    Private m_PCServer As ServerInfo

    Private m_strResponseData As String

    Private m_strMsgTerminator As String

    ''' <summary>
    ''' 5 * 60 * 1000 = 300000 ms, five minutes. The CRDB and gift/loyalty values may be replaced by
    ''' GetConfigTransTimeout. The standard and VIP values never change after construction.
    ''' </summary>
    Private m_intTimeOutStdRequest As Integer = 5 * 60 * 1000

    Private m_intTimeOutMlsCRDB As Integer = 5 * 60 * 1000

    Private m_intTimeOutMlsGiftLoyalty As Integer = 5 * 60 * 1000

    Private m_intTimeOutMlsGiftVIP As Integer = 5 * 60 * 1000

    Private m_boolCardRead As Boolean

    Private m_objCrdInfo As CardInfo

    Private m_fProgress As clsProgressRelated
#End Region

    Public Sub New()
        m_PCServer.IP = "127.0.0.1"
        m_PCServer.Port = 32000
        GetServerAddressPort()

    End Sub


    ''' <summary>
    ''' Uses the given address as is; Renvolia.ini is not read by this constructor.
    ''' </summary>
    Public Sub New(ByVal PayLinqServerIP As String, ByVal PayLinqServerPort As Integer)
        m_PCServer.IP = PayLinqServerIP
        m_PCServer.Port = PayLinqServerPort
    End Sub


    ' ''' <summary>
    ' ''' IP address of Renvolia Service
    ' ''' </summary>
    ' ''' <value></value>
    ' ''' <remarks></remarks>
    Public WriteOnly Property ServerIP() As String Implements IIxtaLinInterface.ServerIP
        Set(ByVal value As String)
            m_PCServer.IP = value
        End Set
    End Property

    ' ''' <summary>
    ' ''' IP port of the Renvolia service
    ' ''' </summary>
    ' ''' <value></value>
    ' ''' <remarks></remarks>
    Public WriteOnly Property ServerPort() As Integer Implements IIxtaLinInterface.ServerPort
        Set(ByVal value As Integer)
            m_PCServer.Port = value
        End Set
    End Property

    ' ''' <summary>
    ' ''' Client ID 
    ' ''' </summary>
    ' ''' <value></value>
    ' ''' <remarks>Applicable only if Paymenntree is configured to support multiple VPN links and requires client
    ''' to communicated multiple set of server.  One ClientID = one set of Renvolia server IP/Port to which the client
    ''' must connect with</remarks>
    Public WriteOnly Property ServerClientID() As String Implements IIxtaLinInterface.ServerClientID
        Set(ByVal value As String)
            m_PCServer.ClientID = value
        End Set
    End Property


    ' ''' <summary>
    ' ''' Show keyboard when user input data 
    ' ''' </summary>
    ' ''' <value></value>
    ' ''' <remarks></remarks>
    Public WriteOnly Property ShowKeyboard() As Boolean Implements IIxtaLinInterface.ShowKeyboard
        Set(ByVal value As Boolean)
            m_boolShowKeyboard = value
        End Set
    End Property


    ''' <summary>
    ''' Runs one exchange on a background thread while the calling thread waits, then copies the
    ''' reply into the result fields. Every call starts with ResetTransVariable, so the fields only
    ''' ever reflect the latest request. Methods that send several requests in a row (provider list,
    ''' timeout query, mode query, balance check, then the transaction) leave only the last reply
    ''' readable. The return value is True when the exchange completed, which says nothing about
    ''' TransRespCode; callers check that separately.
    ''' </summary>
    Friend Function SendRequest(ByVal strMsg As String, ByVal intTOInMiliSec As Integer, Optional ByVal boolCRDBRequest As Boolean = False) As Boolean
        Dim oCom As RenvoliaComSvc = Nothing
        Dim doubStartTime As Double
        doubStartTime = My.Computer.Clock.TickCount
        Dim thComThread As Thread = Nothing
        Dim boolShowTheMsg As Boolean
        Dim msgShowPanding As frmMsgBoxPro = Nothing


        Try
            ResetTransVariable()

            oCom = New RenvoliaComSvc
            ' The client ID goes after the caller's tags, inside the same TRANS frame.
            If String.IsNullOrEmpty(Me.m_PCServer.ClientID) Then
                oCom.MsgToSend = strMsg
            Else
                oCom.MsgToSend = strMsg & "<CLIENT_ID>" & Me.m_PCServer.ClientID & "</CLIENT_ID>"
            End If

            oCom.intTOInMiliSec = intTOInMiliSec
            oCom.HostIP = m_PCServer.IP
            oCom.PortNo = m_PCServer.Port


            ' IsBackground lets the process exit while an exchange is still waiting.
            thComThread = New Threading.Thread(AddressOf oCom.SendRequest)
            thComThread.IsBackground = True
            thComThread.Start()

            ' Joins in 100 ms slices; the wait has no limit of its own and lasts as long as the
            ' worker's exchange, which gives up intTOInMiliSec after its send.
            While thComThread.IsAlive
                thComThread.Join(100)
            End While


            If oCom.SendResultFlag Then
                Me.m_strResponseData = oCom.RetResponse
                ExtractResponse()
            Else
                m_strTransRespMsg = oCom.RetResponse
                ' Only callers that pass boolCRDBRequest get this blocking dialog. It appears
                ' before the follow-up query below and waits for the cashier.
                If boolCRDBRequest Then
                    msgShowPanding = New frmMsgBoxPro
                    With msgShowPanding
                        .Text = "Transaction timed out"
                        .intButtons = MessageBoxButtons.OK
                        .strMessage = "Error!" & vbCrLf & "No response was received from the payment terminal for the last transaction. " & vbCrLf & "Please see your User Guide for additional instructions"
                        .enumGuiStyle = frmMsgBoxPro.MsgBoxGuiStyleEnum.eOffice
                        .intIcon = MessageBoxIcon.Error
                        .intTimeout = 0
                        .boolHasNoButton = False
                        .boolCriticalMsgStyle = True
                        .ShowDialog()
                        .Close()
                    End With
                End If

                'check to see if the transaction was recorded, if it was the prevent the timeout
                ' The follow-up names the request's own REQ_TRANS_ID; a reply to it becomes the
                ' result, read like any other, and the return value is that exchange's flag.
                oCom.MsgToSend = "<REQUEST_TYPE>" & strMsg.Substring(strMsg.IndexOf("</REQUEST_TYPE>") - 2, 2) & "</REQUEST_TYPE><ACTION_TYPE>52</ACTION_TYPE><REQ_TRANS_ID>" & GetXMLTagValue(strMsg, "REQ_TRANS_ID") & "</REQ_TRANS_ID><LOCATION></LOCATION><REGISTER></REGISTER>"
                oCom.SendRequest()
                If oCom.SendResultFlag Then
                    Me.m_strResponseData = oCom.RetResponse
                    ExtractResponse()
                End If

            End If
            Return oCom.SendResultFlag

        Catch ex As Exception
            m_strTransRespMsg = ex.Message
            Return False
        Finally
            Try
                ' The worker has normally ended by now, because the loop above waits for it; the
                ' abort only applies when this block is reached through an exception.
                If Not IsNothing(thComThread) AndAlso thComThread.IsAlive Then
                    thComThread.Abort()
                    thComThread = Nothing
                End If
            Catch ex As Exception
                'it is ok to over look the exception
            End Try

            If boolShowTheMsg AndAlso Not IsNothing(msgShowPanding) Then
                msgShowPanding.Close()
                msgShowPanding.Dispose()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Raw XML formated response data
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    ''' <summary>
    ''' TransRespMsg and CardNo under the names that the C# hosts read.
    ''' </summary>
    Public ReadOnly Property TransVerbiage() As String
        Get
            Return TransRespMsg
        End Get
    End Property

    Public ReadOnly Property TransCardNo() As String
        Get
            Return CardNo
        End Get
    End Property

    Public ReadOnly Property TransResponse() As String
        Get
            ' Not part of IIxtaLinInterface, so COM callers cannot read it.
            Return Me.m_strResponseData
        End Get
    End Property

    ''' <summary>
    ''' Extract response data from xml buffer and put them in appropiate class variable
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ExtractResponse()
        ' An empty reply leaves every result field as ResetTransVariable set it, apart from this
        ' message.
        If Me.m_strResponseData = "" Then
            m_strTransRespMsg = "No response data received"
            Exit Sub
        End If

        ' Each field takes the first matching tag in the raw reply, and an absent tag gives an
        ' empty string.
        Me.m_strIxtaLinID = GetXMLTagValue(Me.m_strResponseData, "PAYLinqTransId")
        Me.m_strTransRespCode = GetXMLTagValue(Me.m_strResponseData, "TransRespCode")
        Me.m_strTransRespMsg = GetXMLTagValue(Me.m_strResponseData, "TransRespMsg")
        Me.m_strTransAppID = GetXMLTagValue(Me.m_strResponseData, "ProviderTransID")
        Me.m_strCardNo = GetXMLTagValue(Me.m_strResponseData, "CardNo")
        Me.m_strCardUsed = GetXMLTagValue(Me.m_strResponseData, "CardTypeUsed")
        Me.m_strProcessedAmt = GetXMLTagValue(Me.m_strResponseData, "ProcessedAmount")
        Me.m_strCardBalance = GetXMLTagValue(Me.m_strResponseData, "CardBalance")
        Me.m_strCardExpDt = GetXMLTagValue(Me.m_strResponseData, "CardExpDate")
        Me.m_strCardCode = GetXMLTagValue(Me.m_strResponseData, "CardCode")
        Me.m_strTransInvoice = GetXMLTagValue(Me.m_strResponseData, "InvoiceNumber")
        Me.m_strCustomerRecpt = GetXMLTagValue(Me.m_strResponseData, "CustomerReceipt")
        Me.m_strMerchRecpt = GetXMLTagValue(Me.m_strResponseData, "MerchantReceipt")
        Me.m_strTipAmt = GetXMLTagValue(Me.m_strResponseData, "TipAmt")
        Me.m_strSignature = GetXMLTagValue(Me.m_strResponseData, "Signature")
        Me.m_strMimeType = GetXMLTagValue(Me.m_strResponseData, "MimeType")

        ' A signature that is not valid Base64 makes getImage throw. That exception leaves
        ' ExtractResponse, and SendRequest then returns False with the exception text, leaving
        ' every field after this point empty.
        If Not String.IsNullOrEmpty(Me.m_strSignature) Then
            Me.m_imgSignature = getImage()
        End If

        Me.m_strEMVName = GetXMLTagValue(Me.m_strResponseData, "EMVName")
        Me.m_strEMVAid = GetXMLTagValue(Me.m_strResponseData, "EMVAid")
        Me.m_strEMVTvr = GetXMLTagValue(Me.m_strResponseData, "EMVTvr")
        Me.m_strEMVTsi = GetXMLTagValue(Me.m_strResponseData, "EMVTsi")
        Me.m_strTrace = GetXMLTagValue(Me.m_strResponseData, "Trace")
        Me.m_strToken = GetXMLTagValue(Me.m_strResponseData, "Token")
        Me.m_strTokenExp = GetXMLTagValue(Me.m_strResponseData, "Tokenexp")
        Me.m_strReqTransID = GetXMLTagValue(Me.m_strResponseData, "ReqTransID")
        Me.m_strCheckNumber = GetXMLTagValue(Me.m_strResponseData, "CheckNumber")
        Me.m_strMEndorse = GetXMLTagValue(Me.m_strResponseData, "MEndorse")
        Me.m_strCEndorse = GetXMLTagValue(Me.m_strResponseData, "CEndorse")
        Me.m_strHeader = GetXMLTagValue(Me.m_strResponseData, "Header")
        Me.m_strFooter = GetXMLTagValue(Me.m_strResponseData, "Footer")
        Me.m_strAccount = GetXMLTagValue(Me.m_strResponseData, "Account")
        Me.m_strCustLang = GetXMLTagValue(Me.m_strResponseData, "CustLang")
        Me.m_strTransactionCode = GetXMLTagValue(Me.m_strResponseData, "TransactionCode")
        Me.m_strSignatureReq = GetXMLTagValue(Me.m_strResponseData, "SignatureReq")
        Me.m_strCvmResult = GetXMLTagValue(Me.m_strResponseData, "CvmResult")
        Me.m_strCustomerReference = GetXMLTagValue(Me.m_strResponseData, "CustomerReference")
        Me.m_strDebitRRN = GetXMLTagValue(Me.m_strResponseData, "DebitRRN")
        Me.m_strSurCharge = GetXMLTagValue(Me.m_strResponseData, "SurCharge")

        ' An absent or non-numeric CardStatus makes Convert.ToInt32 throw, and the empty handler
        ' keeps the previous status. Any integer is stored, including values CardStates does not
        ' name.
        Try
            Me.m_intCardStatus = Convert.ToInt32(GetXMLTagValue(Me.m_strResponseData, "CardStatus"))
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' return tag value from an xml text passed
    ''' </summary>
    ''' <param name="XMLText"></param>
    ''' <param name="strTagName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetXMLTagValue(ByVal XMLText As String, ByVal strTagName As String) As String
        ' Finds the first opening tag and the first closing tag anywhere in the text, ignoring
        ' case, and returns what lies between them; nested or repeated tags are not handled.
        ' Returns an empty string when the opening tag is absent or the first closing tag does not
        ' come after it. XMLText must not be Nothing.
        Dim intStart As Integer = 0
        Dim intEnd As Integer = 0
        Dim strTagValue As String
        intStart = XMLText.ToUpper.IndexOf("<" & strTagName.ToUpper & ">")
        If intStart >= 0 Then
            intEnd = XMLText.ToUpper.IndexOf("</" & strTagName.ToUpper & ">")
            If intEnd > intStart Then
                ' The value starts after "<", the name and ">", that is at intStart + name length
                ' + 2. For "<A><AMOUNT>150</AMOUNT>" and AMOUNT: intStart = 3, value start = 3 + 6
                ' + 2 = 11, closing tag at 14, length 14 - 11 = 3, giving "150".
                strTagValue = XMLText.Substring(intStart + strTagName.Length + 2, intEnd - (intStart + strTagName.Length + 2))
                Return strTagValue
            End If
        End If

        Return String.Empty
    End Function


    ''' <summary>
    ''' Only "image/bmp", in any case, produces an image. Other MIME types return Nothing while
    ''' Signature still holds the Base64 text.
    ''' </summary>
    Private Function getImage() As Image
        Dim arr64 As Byte() = System.Convert.FromBase64String(Me.m_strSignature)
        Dim mIOStream As MemoryStream = New MemoryStream(arr64)
        mIOStream.Position = 0

        ' The stream is left open because Image.FromStream needs its stream for the lifetime of
        ' the image.
        If Me.m_strMimeType.ToLower = "image/bmp" Then
            Return Image.FromStream(mIOStream)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' This message carries no REQUEST_TYPE. If the exchange fails, the follow-up in SendRequest
    ''' cannot derive one, and the call ends with the Substring exception text in TransRespMsg.
    ''' </summary>
    Public Sub CommitTrans(ByVal PAYLinqTransID As String) Implements IIxtaLinInterface.CommitTrans
        SendRequest("<ACTION_TYPE>40</ACTION_TYPE>" & _
                    "<REQ_TRANS_ID>" & PAYLinqTransID & "</REQ_TRANS_ID>", Me.m_intTimeOutStdRequest)
    End Sub


#Region "General PayLinq I function"

    ''' <summary>
    ''' Registration failures are ignored.
    ''' </summary>
    Public Sub Initialize() Implements IIxtaLinInterface.Initialize
        RegisterDllVersion()
    End Sub

#End Region


#Region "CRDB functions"

    ' ''' <summary>
    ' ''' For  transaction performing credit/debit card purchase, if there is more than one credit/debit service registered
    ' ''' with Renvolia service, this functionl will  prompt for user to pick the provider fist   
    ' ''' </summary>
    ' ''' <param name="Cashier">Cashier Number</param>
    ' ''' <param name="LocationCode">Code to tell which location the trans is performed </param>
    ' ''' <param name="RegisterCode">Code to tell which cash register the trans is make on </param>
    ' ''' <param name="POSTransID" type ="Integer">POS trans ID that uniquely identify this trans in the POS system</param>
    ' ''' <param name="Amount">Amount to be charge in cents, 100 = $1</param>
    ' ''' <remarks>System save all the end of day response data in the log automatically</remarks>
    Public Sub CRDBPurchase(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer) Implements IIxtaLinInterface.CRDBPurchase
        ' Only the PCCHARGE provider has the card read here and sends card data. Any other
        ' provider gets only the amount, with boolCRDBRequest True, so only those show the timeout
        ' dialog on a failed exchange. This overload and the next differ only in the type of
        ' POSTransID.
        Dim Provider As String = ""
        Dim ChargeType As String = ""
        Dim CashierNo As String = ""
        Dim boolAllowDebit As Boolean
        Try
            Me.m_fProgress = New clsProgressRelated(Nothing, False)
            ' Get Renvolia service provider code for a  Credit/Debit card Purchase
            Provider = GetCRDBProvider(boolAllowDebit)

            ' GetCRDBProvider has already set the message when it returns Nothing. Exit Sub inside
            ' Try still runs the Finally block that disposes the progress object.
            If IsNothing(Provider) Then Exit Sub

            ' If it is Renvolia transaction then prompt for user to pick Card type
            If Provider.ToUpper = "PCCHARGE" Then
                ' Get which card used cradit/debit
                ChargeType = GetChargeType(Not boolAllowDebit)


                ' Get card info
                RetrieveCrDBCardNo()
            End If

            ' Runs after the card dialog. It returns "1" without prompting when the cashier prompt
            ' is disabled.
            CashierNo = GetCashierNo(Cashier)

            ' Start processing the transaction
            Me.m_fProgress.StartAutoProgress()
            If Provider.ToUpper = "PCCHARGE" Then
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>00</ACTION_TYPE>" & _
            "<REQ_TRANS_ID>" & POSTransID.ToString & "</REQ_TRANS_ID>" & _
            "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
            "<LOCATION>" & LocationCode & "</LOCATION>" & _
            "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
            "<CASHIER>" & CashierNo & "</CASHIER>" & _
            "<CARD_NO>" & Me.m_objCrdInfo.CardNum & "</CARD_NO>" & _
            "<EXP_DT>" & Me.m_objCrdInfo.ExpDate & "</EXP_DT>" & _
            "<TRACK2>" & Me.m_objCrdInfo.Track2Data & "</TRACK2>" & _
            "<CARD_HOLDER>" & Me.m_objCrdInfo.CardHolderName & "</CARD_HOLDER>" & _
            "<CHARGE_TYPE>" & ChargeType & "</CHARGE_TYPE>", Me.m_intTimeOutMlsCRDB)
            Else
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>00</ACTION_TYPE>" & _
            "<REQ_TRANS_ID>" & POSTransID.ToString & "</REQ_TRANS_ID>" & _
            "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
            "<LOCATION>" & LocationCode & "</LOCATION>" & _
            "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
            "<CASHIER>" & CashierNo & "</CASHIER>", Me.m_intTimeOutMlsCRDB, True)
            End If

        Catch ex As ExceptionUserCancel
            SetUserCancelVar()
        Catch ex As Exception
            SetExceptionResponse(ex)
        Finally
            Me.m_fProgress.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the Integer overload; POSTransID is sent as given.
    ''' </summary>
    Public Sub CRDBPurchase(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As String, ByVal Amount As Integer) Implements IIxtaLinInterface.CRDBPurchase
        Dim Provider As String = ""
        Dim ChargeType As String = ""
        Dim CashierNo As String = ""
        Dim boolAllowDebit As Boolean
        Try
            Me.m_fProgress = New clsProgressRelated(Nothing, False)
            ' Get Renvolia service provider code for a  Credit/Debit card Purchase
            Provider = GetCRDBProvider(boolAllowDebit)

            If IsNothing(Provider) Then Exit Sub

            ' If it is Renvolia transaction then prompt for user to pick Card type
            If Provider.ToUpper = "PCCHARGE" Then
                ' Get which card used cradit/debit
                ChargeType = GetChargeType(Not boolAllowDebit)


                ' Get card info
                RetrieveCrDBCardNo()
            End If

            CashierNo = GetCashierNo(Cashier)

            ' Start processing the transaction
            Me.m_fProgress.StartAutoProgress()

            If Provider.ToUpper = "PCCHARGE" Then
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>00</ACTION_TYPE>" & _
            "<REQ_TRANS_ID>" & POSTransID & "</REQ_TRANS_ID>" & _
            "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
            "<LOCATION>" & LocationCode & "</LOCATION>" & _
            "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
            "<CASHIER>" & CashierNo & "</CASHIER>" & _
            "<CARD_NO>" & Me.m_objCrdInfo.CardNum & "</CARD_NO>" & _
            "<EXP_DT>" & Me.m_objCrdInfo.ExpDate & "</EXP_DT>" & _
            "<TRACK2>" & Me.m_objCrdInfo.Track2Data & "</TRACK2>" & _
            "<CARD_HOLDER>" & Me.m_objCrdInfo.CardHolderName & "</CARD_HOLDER>" & _
            "<CHARGE_TYPE>" & ChargeType & "</CHARGE_TYPE>", Me.m_intTimeOutMlsCRDB)
            Else
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>00</ACTION_TYPE>" & _
            "<REQ_TRANS_ID>" & POSTransID & "</REQ_TRANS_ID>" & _
            "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
            "<LOCATION>" & LocationCode & "</LOCATION>" & _
            "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
            "<CASHIER>" & CashierNo & "</CASHIER>", Me.m_intTimeOutMlsCRDB, True)
            End If

        Catch ex As ExceptionUserCancel
            SetUserCancelVar()
        Catch ex As Exception
            SetExceptionResponse(ex)
        Finally
            Me.m_fProgress.Dispose()
        End Try
    End Sub


    ' ''' <summary>
    ' ''' For transaction performing credit/debit card refund, if there is more than one credit/debit service registered
    ' ''' with Renvolia service, this functionl will  prompt for user to pick the provider fist   
    ' ''' </summary>
    ' ''' <param name="Cashier">Cashier Number</param>
    ' ''' <param name="LocationCode">Code to tell which location the trans is performed </param>
    ' ''' <param name="RegisterCode">Code to tell which cash register the trans is make on </param>
    ' ''' <param name="POSTransID" Type="Integer">Trans ID that uniquely identify this trans in the POS system</param>
    ' ''' <param name="Amount">Amount to be charge in cents, 100 = $1</param>
    ' ''' <remarks>System save all the end of day response data in the log automatically</remarks>
    Public Sub CRDBRefund(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer) Implements IIxtaLinInterface.CRDBRefund
        ' Same as CRDBPurchase, plus VERIFONE, which asks for credit or debit and sends the choice
        ' without card data. This method has no ExceptionUserCancel handler, so a cancelled dialog
        ' goes through SetExceptionResponse. That gives TransRespCode "-1" and the message "User
        ' canceled the process", while TransactionCancel stays False.
        Dim Provider As String = ""
        Dim ChargeType As String = ""
        Dim CashierNo As String = ""
        Dim boolAllowDebit As Boolean

        Try
            Me.m_fProgress = New clsProgressRelated(Nothing, False)
            ' Get Renvolia service provider code for a  Credit/Debit card Purchase
            Provider = GetCRDBProvider(boolAllowDebit)

            If IsNothing(Provider) Then Exit Sub

            ' If it is Renvolia transaction then prompt for user to pick Card type
            If Provider.ToUpper = "PCCHARGE" Then
                ' Get which card used cradit/debit
                ChargeType = GetChargeType(Not boolAllowDebit)


                ' Get card info
                RetrieveCrDBCardNo()
            ElseIf Provider.ToUpper = "VERIFONE" Then
                ' False leaves both credit and debit selectable.
                ChargeType = GetChargeType(False)
            End If

            ' Get cashier number
            CashierNo = GetCashierNo(Cashier)

            ' Start processing the transaction
            Me.m_fProgress.StartAutoProgress()

            If Provider.ToUpper = "PCCHARGE" Then
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>10</ACTION_TYPE>" & _
            "<REQ_TRANS_ID>" & POSTransID.ToString & "</REQ_TRANS_ID>" & _
            "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
            "<LOCATION>" & LocationCode & "</LOCATION>" & _
            "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
            "<CASHIER>" & CashierNo & "</CASHIER>" & _
            "<CARD_NO>" & Me.m_objCrdInfo.CardNum & "</CARD_NO>" & _
            "<EXP_DT>" & Me.m_objCrdInfo.ExpDate & "</EXP_DT>" & _
            "<TRACK2>" & Me.m_objCrdInfo.Track2Data & "</TRACK2>" & _
            "<CARD_HOLDER>" & Me.m_objCrdInfo.CardHolderName & "</CARD_HOLDER>" & _
            "<CHARGE_TYPE>" & ChargeType & "</CHARGE_TYPE>", Me.m_intTimeOutMlsCRDB)
            ElseIf Provider.ToUpper = "VERIFONE" Then
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>10</ACTION_TYPE>" & _
            "<REQ_TRANS_ID>" & POSTransID.ToString & "</REQ_TRANS_ID>" & _
            "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
            "<LOCATION>" & LocationCode & "</LOCATION>" & _
            "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
            "<CASHIER>" & CashierNo & "</CASHIER>" & _
            "<CHARGE_TYPE>" & ChargeType & "</CHARGE_TYPE>", Me.m_intTimeOutMlsCRDB, True)
            Else
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>10</ACTION_TYPE>" & _
            "<REQ_TRANS_ID>" & POSTransID.ToString & "</REQ_TRANS_ID>" & _
            "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
            "<LOCATION>" & LocationCode & "</LOCATION>" & _
            "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
            "<CASHIER>" & CashierNo & "</CASHIER>", Me.m_intTimeOutMlsCRDB, True)
            End If


        Catch ex As Exception
            SetExceptionResponse(ex)
        Finally
            Me.m_fProgress.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Same flow and cancel reporting as the Integer overload; POSTransID is sent as given.
    ''' </summary>
    Public Sub CRDBRefund(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As String, ByVal Amount As Integer) Implements IIxtaLinInterface.CRDBRefund
        Dim Provider As String = ""
        Dim ChargeType As String = ""
        Dim CashierNo As String = ""
        Dim boolAllowDebit As Boolean

        Try
            Me.m_fProgress = New clsProgressRelated(Nothing, False)
            ' Get Renvolia service provider code for a  Credit/Debit card Purchase
            Provider = GetCRDBProvider(boolAllowDebit)

            If IsNothing(Provider) Then Exit Sub

            ' If it is Renvolia transaction then prompt for user to pick Card type
            If Provider.ToUpper = "PCCHARGE" Then
                ' Get which card used cradit/debit
                ChargeType = GetChargeType(Not boolAllowDebit)


                ' Get card info
                RetrieveCrDBCardNo()
            ElseIf Provider.ToUpper = "VERIFONE" Then
                ChargeType = GetChargeType(False)
            End If

            ' Get cashier number
            CashierNo = GetCashierNo(Cashier)

            ' Start processing the transaction
            Me.m_fProgress.StartAutoProgress()

            If Provider.ToUpper = "PCCHARGE" Then
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>10</ACTION_TYPE>" & _
            "<REQ_TRANS_ID>" & POSTransID & "</REQ_TRANS_ID>" & _
            "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
            "<LOCATION>" & LocationCode & "</LOCATION>" & _
            "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
            "<CASHIER>" & CashierNo & "</CASHIER>" & _
            "<CARD_NO>" & Me.m_objCrdInfo.CardNum & "</CARD_NO>" & _
            "<EXP_DT>" & Me.m_objCrdInfo.ExpDate & "</EXP_DT>" & _
            "<TRACK2>" & Me.m_objCrdInfo.Track2Data & "</TRACK2>" & _
            "<CARD_HOLDER>" & Me.m_objCrdInfo.CardHolderName & "</CARD_HOLDER>" & _
            "<CHARGE_TYPE>" & ChargeType & "</CHARGE_TYPE>", Me.m_intTimeOutMlsCRDB)
            ElseIf Provider.ToUpper = "VERIFONE" Then
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>10</ACTION_TYPE>" & _
            "<REQ_TRANS_ID>" & POSTransID & "</REQ_TRANS_ID>" & _
            "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
            "<LOCATION>" & LocationCode & "</LOCATION>" & _
            "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
            "<CASHIER>" & CashierNo & "</CASHIER>" & _
            "<CHARGE_TYPE>" & ChargeType & "</CHARGE_TYPE>", Me.m_intTimeOutMlsCRDB, True)
            Else
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>10</ACTION_TYPE>" & _
            "<REQ_TRANS_ID>" & POSTransID & "</REQ_TRANS_ID>" & _
            "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
            "<LOCATION>" & LocationCode & "</LOCATION>" & _
            "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
            "<CASHIER>" & CashierNo & "</CASHIER>", Me.m_intTimeOutMlsCRDB, True)
            End If


        Catch ex As Exception
            SetExceptionResponse(ex)
        Finally
            Me.m_fProgress.Dispose()
        End Try
    End Sub

    Public Sub CRDBVoid(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal PAYLinqTransID As String, ByVal Amount As Integer) Implements IIxtaLinInterface.CRDBVoid
        ' Works in two steps. The first request carries PAYLinqTransID as REQ_TRANS_ID. Only when
        ' it answers "0" is the void sent, with the same ID as TRANS_ID_TO_VOID and the POS ID as
        ' REQ_TRANS_ID. When the first step fails, its reply stays in the result fields and no
        ' void is sent.
        Dim CashierNo As String
        Try
            Me.m_fProgress = New clsProgressRelated(Nothing, False)
            ' Get cashier number
            CashierNo = GetCashierNo(Cashier)
            Me.m_fProgress.StartAutoProgress()
            SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>22</ACTION_TYPE>" & _
                     "<REQ_TRANS_ID>" & PAYLinqTransID.ToString & "</REQ_TRANS_ID>", Me.m_intTimeOutMlsCRDB)

            If Me.m_strTransRespCode = "0" Then
                ' These values come from the first step's reply; the void request that follows
                ' clears them.
                Me.m_fProgress.ProgressLabel2 = "Invoice Number: " & Me.m_strTransInvoice & vbCrLf & "Approval Code: " & Me.m_strTransAppID
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>30</ACTION_TYPE>" & _
                        "<TRANS_ID_TO_VOID>" & PAYLinqTransID.ToString & "</TRANS_ID_TO_VOID>" & _
                        "<LOCATION>" & LocationCode & "</LOCATION>" & _
                        "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
                        "<REQ_TRANS_ID>" & POSTransID.ToString & "</REQ_TRANS_ID>" & _
                        "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
                        "<CASHIER>" & CashierNo & "</CASHIER>", Me.m_intTimeOutMlsCRDB, True)
            End If
        Catch ex As Exception
            SetExceptionResponse(ex)
        Finally
            Me.m_fProgress.Dispose()
        End Try
    End Sub

    Public Sub CRDBVoid(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As String, ByVal PAYLinqTransID As String, ByVal Amount As Integer) Implements IIxtaLinInterface.CRDBVoid
        Dim CashierNo As String
        Try
            Me.m_fProgress = New clsProgressRelated(Nothing, False)
            ' Get cashier number
            CashierNo = GetCashierNo(Cashier)
            Me.m_fProgress.StartAutoProgress()
            SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>22</ACTION_TYPE>" & _
                     "<REQ_TRANS_ID>" & PAYLinqTransID.ToString & "</REQ_TRANS_ID>", Me.m_intTimeOutMlsCRDB)

            If Me.m_strTransRespCode = "0" Then
                Me.m_fProgress.ProgressLabel2 = "Invoice Number: " & Me.m_strTransInvoice & vbCrLf & "Approval Code: " & Me.m_strTransAppID
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>30</ACTION_TYPE>" & _
                        "<TRANS_ID_TO_VOID>" & PAYLinqTransID.ToString & "</TRANS_ID_TO_VOID>" & _
                        "<LOCATION>" & LocationCode & "</LOCATION>" & _
                        "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
                        "<REQ_TRANS_ID>" & POSTransID & "</REQ_TRANS_ID>" & _
                        "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
                        "<CASHIER>" & CashierNo & "</CASHIER>", Me.m_intTimeOutMlsCRDB, True)
            End If
        Catch ex As Exception
            SetExceptionResponse(ex)
        Finally
            Me.m_fProgress.Dispose()
        End Try
    End Sub

    Public Sub CRDBCloseCurrentBatch(ByVal AllTerminal As Boolean) Implements IIxtaLinInterface.CRDBCloseCurrentBatch
        ' With AllTerminal False, the service is asked for a '^'-separated list of terminal IDs.
        ' The cashier checks some, and one close request is sent per checked terminal, so the
        ' result fields hold only the last terminal's reply. Checking none sends nothing. A cancel
        ' goes through the generic handler: TransRespCode "-1", TransactionCancel False. A failed
        ' list request or a non-zero code leaves that reply as the result.
        Dim dlSelTermID As New frmTableTerminalSelection

        Try
            If Not AllTerminal Then
                If SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>28</ACTION_TYPE>", Me.m_intTimeOutMlsCRDB) Then
                    If TransRespCode = "0" Then
                        Dim arrTermIDBatchPending() As String
                        arrTermIDBatchPending = TransRespMsg.Split(New Char() {"^"c}, StringSplitOptions.RemoveEmptyEntries)

                        If arrTermIDBatchPending.Length > 0 Then

                            For Each strID As String In arrTermIDBatchPending
                                dlSelTermID.Text = "Select Terminal to close"
                                dlSelTermID.lst_table.Items.Add(strID)
                            Next
                            dlSelTermID.cmd_sel_all.Visible = True
                            dlSelTermID.cmd_del_sel.Visible = True
                            If dlSelTermID.ShowDialog = DialogResult.OK Then
                                For i As Integer = 0 To dlSelTermID.lst_table.CheckedItems.Count - 1
                                    SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>51</ACTION_TYPE><TERMINAL_NO>" & dlSelTermID.lst_table.CheckedItems(i).Text & "</TERMINAL_NO>", Me.m_intTimeOutMlsCRDB)
                                Next
                            Else
                                Throw New ExceptionUserCancel
                            End If
                        Else
                            ' Replaces the service's message for an empty list while TransRespCode
                            ' stays "0".
                            m_strTransRespMsg = "All terminals are without unclosed batch"
                        End If
                    End If
                End If
            Else
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>51</ACTION_TYPE><TERMINAL_NO>ALL</TERMINAL_NO>", Me.m_intTimeOutMlsCRDB)
            End If

        Catch ex As Exception
            SetExceptionResponse(ex)
        End Try
    End Sub

    Public Sub CRDBAutoCloseCurrentBatch(ByVal AllTerminal As Boolean) Implements IIxtaLinInterface.CRDBAutoCloseCurrentBatch
        ' Same flow as CRDBCloseCurrentBatch, with a different action code on the close requests.
        Dim dlSelTermID As New frmTableTerminalSelection

        Try
            If Not AllTerminal Then
                If SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>28</ACTION_TYPE>", Me.m_intTimeOutMlsCRDB) Then
                    If TransRespCode = "0" Then
                        Dim arrTermIDBatchPending() As String
                        arrTermIDBatchPending = TransRespMsg.Split(New Char() {"^"c}, StringSplitOptions.RemoveEmptyEntries)

                        If arrTermIDBatchPending.Length > 0 Then

                            For Each strID As String In arrTermIDBatchPending
                                dlSelTermID.Text = "Select Terminal to close"
                                dlSelTermID.lst_table.Items.Add(strID)
                            Next
                            dlSelTermID.cmd_sel_all.Visible = True
                            dlSelTermID.cmd_del_sel.Visible = True
                            If dlSelTermID.ShowDialog = DialogResult.OK Then
                                For i As Integer = 0 To dlSelTermID.lst_table.CheckedItems.Count - 1
                                    SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>58</ACTION_TYPE><TERMINAL_NO>" & dlSelTermID.lst_table.CheckedItems(i).Text & "</TERMINAL_NO>", Me.m_intTimeOutMlsCRDB)
                                Next
                            Else
                                Throw New ExceptionUserCancel
                            End If
                        Else
                            m_strTransRespMsg = "All terminals are without unclosed batch"
                        End If
                    End If
                End If
            Else
                SendRequest("<REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>58</ACTION_TYPE><TERMINAL_NO>ALL</TERMINAL_NO>", Me.m_intTimeOutMlsCRDB)
            End If

        Catch ex As Exception
            SetExceptionResponse(ex)
        End Try
    End Sub

#End Region


#Region "Gift and Loyalty Card general functions"


#Region "Gift Card"
    ' ''' <summary>
    ' ''' For service performing gift card fund, calculate the amount to fund for a gift card,  if there is more than one service registered
    ' ''' with Renvolia service, this system will  prompt for user to pick the provider fist   
    ' ''' </summary>
    ' ''' <param name="Cashier">Cashier Number</param>
    ' ''' <param name="LocationCode">Code to tell which location the trans is performed </param>
    ' ''' <param name="RegisterCode">Code to tell which cash register the trans is make on </param>
    ' ''' <param name="POSTransID" type ="Integer">POS trans ID that uniquely identify this trans in the POS system</param>
    ' ''' <param name="Amount">Amount to be charge in cents, 100 = $1</param>
    ''' <param name="Provider">Optional Gift card provider code.  System will prompt for user to select if no provider is passed, if more than one provided code is enable.</param>
    ''' <param name="CardID">Optional Giftcard number.  System will prompt for data entry if no value is passed.</param>
    ' ''' <remarks>System save all the end of day response data in the log automatically</remarks>
    Public Sub GiftCardFund(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer, Optional ByVal Provider As String = "", Optional ByVal CardID As String = "", Optional ByVal isQueued As Boolean = False, Optional ByVal isRefund As Boolean = False) Implements IIxtaLinInterface.GiftCardFund
        ' The queue checks run before the Try, so an exception from GiftCardServices reaches the
        ' caller instead of the result fields. Queued purchases block only refunds, while a queued
        ' redemption blocks every fund.
        Dim amountToUse As String = ""
        Dim giftCardNumber As String = ""
        Dim prvSelected As String

        '-- Do not allow transactions on a Card that has Queued Transactions Against it
        If isRefund AndAlso GiftCardServices.QueryQueuedGiftCardPurchase(m_PCServer.IP, m_PCServer.Port).GiftCards.Count > 0 Then
            m_strTransRespMsg = "One or more Queued transactions exist"
            Exit Sub
        End If

        If Not StringClassExtension.IsNullOrWhiteSpace(GiftCardServices.QueryQueuedGiftCardRedemption(m_PCServer.IP, m_PCServer.Port).CardNumber) Then
            m_strTransRespMsg = "One or more Queued transactions exist"
            Exit Sub
        End If

        Try
            If Amount < 0 Then
                Throw New ExceptionInvalidAmt()
            End If

            ' In posting mode there is no provider, card or balance prompt. Amount is sent as
            ' given, with Provider as passed and an empty card number. IsIxtaLinInPostingMode
            ' throws when the mode query fails, and that lands in the generic handler below.
            If Not IsIxtaLinInPostingMode() Then

                prvSelected = GetGiftProvider(Provider)

                If IsNothing(prvSelected) Then Exit Sub

                Provider = prvSelected

                ' Retrieve card info
                giftCardNumber = RetrieveGiftLoyaltyCardNo(CardID)

                ' Get card balance info
                GiftCardBalance(Provider, giftCardNumber)

                ' GiftCardBalance replaced all result fields, so a non-zero code leaves that
                ' balance reply as the outcome of this call.
                If Me.m_strTransRespCode <> "0" Then Exit Sub

                ' Balance and Amount are in cents while the dialog works in dollars. A balance of
                ' "2550" shows as 25.50, Amount 1000 shows as 10.00, and a confirmed 10.00 comes
                ' back as 1000. CInt rounds half to even, so 12.345 dollars would become 1234
                ' cents. For a fund, isQueued is passed as enableFundEdit, which decides whether
                ' the amount can be edited.
                If Not IsNumeric(Me.m_strCardBalance) Then m_strCardBalance = "0"

                ' calculate amount to fund 
                amountToUse = CInt(GetAmountToUse(CDec(Me.m_strCardBalance) / 100, Amount / 100, False, False, Me.m_strCardExpDt, False, isQueued) * 100).ToString
            Else
                amountToUse = Amount.ToString
            End If

            ' Now complete the funding
            SendRequest("<REQUEST_TYPE>10</REQUEST_TYPE><ACTION_TYPE>00</ACTION_TYPE>" & _
                        "<REQ_TRANS_ID>" & POSTransID.ToString & "</REQ_TRANS_ID>" & _
                        "<AMOUNT>" & amountToUse & "</AMOUNT>" & _
                        "<PROVIDER>" & Provider & "</PROVIDER>" & _
                        "<CARD_NO>" & giftCardNumber & "</CARD_NO>" & _
                        IIf(isQueued, "<ISQUEUED>True</ISQUEUED>", String.Empty) & _
                        "<LOCATION>" & IIf(Not StringClassExtension.IsNullOrWhiteSpace(LocationCode), LocationCode, GlobalProperties.Location) & "</LOCATION>" & _
                        "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
                        "<CASHIER>" & GetCashierNo(Cashier) & "</CASHIER>", Me.m_intTimeOutMlsGiftLoyalty)

        Catch ex As ExceptionUserCancel
            SetUserCancelVar()

        Catch ex As Exception
            SetExceptionResponse(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For  service requiring data inputs from cashier to perform Gift Card  balance inquiry
    ''' </summary>
    ''' <param name="Provider">Optional Gift card provider code.  System will prompt for user to select if no provider is passed, if more than one provided code is enable.</param>
    ''' <param name="CardID">Optional Giftcard number.  System will prompt for data entry if no value is passed.</param>
    ''' <remarks></remarks>
    Public Sub GiftCardInquiry(Optional ByVal Provider As String = "", Optional ByVal CardID As String = "") Implements IIxtaLinInterface.GiftCardInquiry
        Dim giftCardNumber As String = ""
        Dim prvSelected As String

        Try
            If Not IsIxtaLinInPostingMode() Then

                prvSelected = GetGiftProvider(Provider)

                If IsNothing(prvSelected) Then Exit Sub

                Provider = prvSelected

                ' Retrieve card info
                giftCardNumber = RetrieveGiftLoyaltyCardNo(CardID)

                ' PTREE cards show their history instead of the balance dialog. This comparison is
                ' case-sensitive, unlike the dictionary lookup that accepted the provider.
                If Provider = "PTREE" Then
                    ShowPmTreeCardHistory(giftCardNumber)
                Else
                    ' Get card balance info
                    GiftCardBalance(Provider, giftCardNumber)
                    If Me.m_strTransRespCode <> "0" Then Exit Sub

                    If Not IsNumeric(Me.m_strCardBalance) Then m_strCardBalance = "0"

                    ' Shown with boolBalanceOnly True, so the dialog only displays balance and
                    ' expiry; the returned amount is not sent.
                    Dim tmpAmt As String = CInt(GetAmountToUse(CDec(Me.m_strCardBalance) / 100, 0, False, False, Me.m_strCardExpDt, True) * 100).ToString
                End If
            End If

        Catch ex As ExceptionUserCancel
            SetUserCancelVar()

        Catch ex As Exception
            SetExceptionResponse(ex)
        End Try
    End Sub

    ' ''' <summary>
    ' ''' For service performing gift card redemption, if there is more than one service registered
    ' ''' with Renvolia service, this system will  prompt for user to pick the provider fist  
    ' ''' </summary>
    ' ''' <param name="Cashier">Cashier Number</param>
    ' ''' <param name="LocationCode">Code to tell which location the trans is performed </param>
    ' ''' <param name="RegisterCode">Code to tell which cash register the trans is make on </param>
    ' ''' <param name="POSTransID" type ="Integer">POS trans ID that uniquely identify this trans in the POS system</param>
    ' ''' <param name="Amount">Amount to be redeem in cents, 100 = $1</param>
    ''' <param name="Provider">Optional Gift card provider code.  System will prompt for user to select if no provider is passed, if more than one provided code is enable.</param>
    ''' <param name="CardID">Optional Giftcard number.  System will prompt for data entry if no value is passed.</param>
    ' ''' <remarks>System save all the end of day response data in the log automatically</remarks>
    Public Sub GiftCardRedeem(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer, Optional ByVal Provider As String = "", Optional ByVal CardID As String = "", Optional ByVal isQueued As Boolean = False, Optional ByVal AllowPartialApproval As Boolean = True) Implements IIxtaLinInterface.GiftCardRedeem
        ' Unlike GiftCardFund, both queues are checked for every redemption, and the check runs
        ' outside the Try.
        Dim amountToUse As String = ""
        Dim giftCardNumber As String = ""
        Dim prvSelected As String

        ''-- Do not allow transactions on a Card that has Queued Transactions Against it
        If (GiftCardServices.QueryQueuedGiftCardPurchase(m_PCServer.IP, m_PCServer.Port).GiftCards.Count > 0) OrElse (Not StringClassExtension.IsNullOrWhiteSpace(GiftCardServices.QueryQueuedGiftCardRedemption(m_PCServer.IP, m_PCServer.Port).CardNumber)) Then
            m_strTransRespMsg = "One or more Queued transactions exist"
            Exit Sub
        End If

        Try
            If Amount < 0 Then
                Throw New ExceptionInvalidAmt()
            End If

            If Not IsIxtaLinInPostingMode() Then


                prvSelected = GetGiftProvider(Provider)

                If IsNothing(prvSelected) Then Exit Sub

                Provider = prvSelected
' The expiry and zero-balance checks below jump back here to prompt for another card, but only
' when no CardID was passed. With a CardID they end the call, leaving the balance reply in the
' result fields.
next_lable:
                ' Retrieve card info
                giftCardNumber = RetrieveGiftLoyaltyCardNo(CardID)

                ' Get card balance info
                GiftCardBalance(Provider, giftCardNumber)

                If Me.m_strTransRespCode <> "0" Then Exit Sub

                If Not IsNumeric(Me.m_strCardBalance) Then m_strCardBalance = "0"

                Dim gfcardExpiryDate As DateTime = DateTime.MinValue

                ' Only MM/dd/yyyy expiries are checked. Text that fails to parse keeps MinValue
                ' and passes the check, and MaxValue is treated as no expiry.
                DateTime.TryParseExact(Me.m_strCardExpDt, "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, gfcardExpiryDate)

                If gfcardExpiryDate <> DateTime.MinValue AndAlso gfcardExpiryDate <> DateTime.MaxValue AndAlso gfcardExpiryDate.Date < DateTime.Now.Date Then
                    MsgBox(String.Format("Gift Card Expired on {0}", Me.m_strCardExpDt), MsgBoxStyle.OkOnly, "Expired")
                    If CardID = "" Then GoTo next_lable Else Exit Sub
                End If

                ' Only the exact text "0" counts as an empty card; non-numeric balances were
                ' turned into "0" just above.
                If Me.m_strCardBalance = "0" Then
                    MsgBox("Cannot redeem card.  Card has a zero balance.", MsgBoxStyle.OkOnly, String.Empty)
                    If CardID = "" Then GoTo next_lable Else Exit Sub
                End If

                ' calculate amount to use
                If AllowPartialApproval = True Then
                    ' AllowPartialApproval is passed as enableRedeemEdit, which decides whether
                    ' the total field in the dialog can be changed. The provider's cash-back flag
                    ' lets the cap rise to the full balance.
                    amountToUse = CInt(GetAmountToUse(CDec(Me.m_strCardBalance) / 100, Amount / 100, True, m_arrGiftProviderList(Provider).AllowCashBack, Me.m_strCardExpDt, False, False, True) * 100).ToString
                Else
                    amountToUse = CInt(GetAmountToUse(CDec(Me.m_strCardBalance) / 100, Amount / 100, True, m_arrGiftProviderList(Provider).AllowCashBack, Me.m_strCardExpDt, False, False, False) * 100).ToString
                End If

            Else
                amountToUse = Amount.ToString
            End If

            ' Now complete the redemption
            SendRequest("<REQUEST_TYPE>10</REQUEST_TYPE><ACTION_TYPE>10</ACTION_TYPE>" & _
                        "<REQ_TRANS_ID>" & POSTransID.ToString & "</REQ_TRANS_ID>" & _
                        "<AMOUNT>" & amountToUse & "</AMOUNT>" & _
                        "<PROVIDER>" & Provider & "</PROVIDER>" & _
                        "<CARD_NO>" & giftCardNumber & "</CARD_NO>" & _
                        IIf(isQueued, "<ISQUEUED>True</ISQUEUED>", String.Empty) & _
                        "<LOCATION>" & IIf(Not StringClassExtension.IsNullOrWhiteSpace(LocationCode), LocationCode, GlobalProperties.Location) & "</LOCATION>" & _
                        "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
                        "<CASHIER>" & GetCashierNo(Cashier) & "</CASHIER>", Me.m_intTimeOutMlsGiftLoyalty)

        Catch ex As ExceptionUserCancel
            SetUserCancelVar()

        Catch ex As Exception
            SetExceptionResponse(ex)
        End Try

    End Sub

    ' ''' <summary>
    ' ''' Perform Gift Card transaction voiding, one of POS Trans ID or IxtaLin Trans ID must be available for the giftcard to be voided
    ' ''' </summary>
    ' ''' <param name="Cashier">Cashier Number</param>
    ' ''' <param name="LocationCode">Code to tell which location the trans is performed </param>
    ' ''' <param name="RegisterCode">Code to tell which cash register the trans is make on </param>
    ' ''' <param name="POSTransID" type ="Integer">POS trans ID that uniquely identify this trans in the POS system</param>    
    ' ''' <param name="PAYLinqTransID">IxtaLin transaction ID</param>
    ' ''' <param name="Amount">Amount to be charge in cents, 100 = $1</param>
    ' ''' <remarks>System save all the end of day response data in the log automatically</remarks>
    Public Sub GiftCardVoid(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal PAYLinqTransID As String, ByVal Amount As Integer) Implements IIxtaLinInterface.GiftCardVoid
        ' With neither ID supplied, the cashier enters both IDs and the amount. A POSTransID of 0
        ' with a PAYLinqTransID present skips the dialog. This method has no handler, so
        ' ExceptionUserCancel from the cashier prompt reaches the caller.
        If POSTransID = 0 AndAlso StringClassExtension.IsNullOrWhiteSpace(PAYLinqTransID) Then
            Dim voidGiftTrans As New frmVoidGiftTrans
            voidGiftTrans.ShowDialog()
            If voidGiftTrans.DialogResult = DialogResult.OK Then
                Amount = voidGiftTrans.Amount
                POSTransID = voidGiftTrans.POSTransId
                PAYLinqTransID = voidGiftTrans.RenvoliaTransId
            Else
                Exit Sub
            End If
        End If
        SendRequest("<REQUEST_TYPE>10</REQUEST_TYPE><ACTION_TYPE>30</ACTION_TYPE>" & _
                    "<TRANS_ID_TO_VOID>" & PAYLinqTransID & "</TRANS_ID_TO_VOID>" & _
                    "<LOCATION>" & LocationCode & "</LOCATION>" & _
                    "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
                    "<REQ_TRANS_ID>" & POSTransID.ToString & "</REQ_TRANS_ID>" & _
                    "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
                    "<CASHIER>" & GetCashierNo(Cashier) & "</CASHIER>", Me.m_intTimeOutMlsGiftLoyalty)
    End Sub

    Public Sub GiftCardBalance(Optional ByVal Provider As String = "", Optional ByVal CardID As String = "") Implements IIxtaLinInterface.GiftCardBalance
        ' Only ExceptionUserCancel is handled here. "Provider is not supported" and other
        ' exceptions go to the caller, which for the fund and redeem paths is their generic
        ' handler. When no gift provider exists, prvSelected is Nothing and the request carries an
        ' empty PROVIDER tag.
        Dim giftCardNumber As String = ""
        Dim prvSelected As String

        Try

            prvSelected = GetGiftProvider(Provider)

            ' Retrieve card info
            giftCardNumber = RetrieveGiftLoyaltyCardNo(CardID)

            ' Get card balance info
            SendRequest("<REQUEST_TYPE>10</REQUEST_TYPE><ACTION_TYPE>20</ACTION_TYPE>" & _
                        "<PROVIDER>" & prvSelected & "</PROVIDER>" & _
                        "<CARD_NO>" & giftCardNumber & "</CARD_NO>", Me.m_intTimeOutMlsGiftLoyalty)

        Catch ex As ExceptionUserCancel
            SetUserCancelVar()

        End Try

    End Sub


    Private Function GetGiftProvider(ByVal strProvider As String) As String
        'get a list of provider, check and select if there is more than one

        InitGetProviderList("GIFT", m_arrGiftProviderList)
        ' no provider for gift card
        If m_arrGiftProviderList.Count = 0 Then
            ' Reached when the provider list is empty. A failed provider request leaves any list
            ' this instance fetched earlier in place, so this branch applies only when no earlier
            ' list exists.
            m_strTransRespMsg = "No gift provider available"
            Return Nothing
        End If

        ' GetConfigTransTimeout sends its own request, which replaces the result fields set by the
        ' provider query.
        GetConfigTransTimeout("GIFTLOY")

        ' A caller-supplied code must be in the list. It is returned as passed, not as the service
        ' spelled it.
        If strProvider.Trim <> "" Then
            If m_arrGiftProviderList.Keys.Contains(strProvider) Then
                Return strProvider
            Else
                Throw New Exception("Provider is not supported")
            End If
        End If

        ' more then one provider
        If m_arrGiftProviderList.Count = 1 Then
            ' This is the first entry as the dictionary enumerates it, which is the first code in
            ' the service's reply.
            Return m_arrGiftProviderList.Keys(0)
        Else
            Dim oSelForm As New frmSelectFromList
            oSelForm.Text = "Select Gift Card Type"
            Try
                For intCnt = 0 To m_arrGiftProviderList.Count - 1
                    oSelForm.lst_select.Items.Add(m_arrGiftProviderList.Keys(intCnt))
                Next
                If oSelForm.ShowDialog = DialogResult.OK Then
                    ' The list was filled in dictionary order, so the selected row index maps to
                    ' the key at the same position.
                    Return m_arrGiftProviderList.Keys(oSelForm.lst_select.SelectedIndices(0))
                Else
                    Throw New ExceptionUserCancel
                End If
            Finally
                oSelForm.Close()
                oSelForm.Dispose()
            End Try
        End If

        Return Nothing
    End Function

    Private Sub ShowPmTreeCardHistory(ByVal strCardNo As String)
        ' Requests the card history for the PTREE provider and shows it with a running balance;
        ' the balance label uses CardBalance from the same reply.
        Dim prvSelected As String = "PTREE"
        Dim oMirenoTransInq As frmMirenoGiftTransInquiry
        Dim decCurrBal As Decimal = 0

        Try
            '--Get Card History
            SendRequest("<REQUEST_TYPE>10</REQUEST_TYPE><ACTION_TYPE>21</ACTION_TYPE>" & _
                    "<PROVIDER>" & prvSelected & "</PROVIDER>" & _
                    "<CARD_NO>" & strCardNo & "</CARD_NO>", Me.m_intTimeOutMlsGiftLoyalty)

            If Me.m_strTransRespCode <> "0" Then Exit Sub

            oMirenoTransInq = New frmMirenoGiftTransInquiry

            With oMirenoTransInq
                .Text = "Renvolia Gift Card Transactions"
                ' CDec throws on an empty balance. Only ExceptionUserCancel is caught in this
                ' method, so that exception reaches GiftCardInquiry's generic handler.
                .lbl_bal_val.Text = (CDec(Me.m_strCardBalance) / 100.0).ToString("c")
                .lbl_card_no_val.Text = strCardNo

                ' The history arrives as XML inside TransRespMsg; any other message shows no
                ' dialog.
                If Me.m_strTransRespMsg.Length > 0 AndAlso Me.m_strTransRespMsg.StartsWith("<TransHistory>") Then
                    Dim stVCardHistory As StringReader = New StringReader(Me.m_strTransRespMsg)
                    Dim xVCardHistory As XmlReader = Nothing

                    Try
                        xVCardHistory = XmlReader.Create(stVCardHistory)
                        ' MoveToContent stops on the TransHistory root and the first Read moves
                        ' past it, so only the elements after the root become rows.
                        xVCardHistory.MoveToContent()

                        While xVCardHistory.Read()

                            Select Case xVCardHistory.NodeType
                                Case XmlNodeType.Element

                                    ' Every element needs a transAmt attribute. Decimal.Parse of
                                    ' an absent one throws, which ends the dialog through the
                                    ' handler below.
                                    Dim items As ListViewItem = .lst_crd_hist.Items.Add(Decimal.Parse(xVCardHistory.GetAttribute("transAmt")).ToString("c"))

                                    ' The running balance adds each non-voided transAmt in reply
                                    ' order. Voided rows are listed with their amount but do not
                                    ' change the balance. Amounts 50, -20 (voided), -10 give
                                    ' running values 50, 50, 40.
                                    If String.IsNullOrEmpty(xVCardHistory.GetAttribute("transVoided")) OrElse xVCardHistory.GetAttribute("transVoided") <> "1" Then
                                        decCurrBal += Decimal.Parse(xVCardHistory.GetAttribute("transAmt"))
                                    End If

                                    items.SubItems.Add(decCurrBal.ToString("c"))

                                    ' CDate and Decimal.Parse use the current culture.
                                    items.SubItems.Add(CDate(xVCardHistory.GetAttribute("transDtTm")).ToString)
                                    items.SubItems.Add(xVCardHistory.GetAttribute("transLoc"))
                                    items.SubItems.Add(xVCardHistory.GetAttribute("transReg"))
                                    items.SubItems.Add(xVCardHistory.GetAttribute("transNo"))
                                    items.SubItems.Add(xVCardHistory.GetAttribute("transCsh"))
                                    If Not String.IsNullOrEmpty(xVCardHistory.GetAttribute("transVoided")) AndAlso xVCardHistory.GetAttribute("transVoided") = "1" Then
                                        items.SubItems.Add("Yes")
                                    End If
                                    items = Nothing
                            End Select
                        End While

                        .ShowDialog()

                    Catch ex As Exception
                        SetExceptionResponse(ex)
                        Exit Sub
                    Finally
                        If Not IsNothing(xVCardHistory) Then xVCardHistory.Close()
                        stVCardHistory.Close()
                        stVCardHistory.Dispose()
                    End Try
                End If
            End With


        Catch ex As ExceptionUserCancel
            SetUserCancelVar()
        End Try

    End Sub
#End Region

#Region "Loyalty Card"
    ' ''' <summary>
    ' ''' For service performing loyalty card fund
    ' ''' </summary>
    ' ''' <param name="Cashier">Cashier Number</param>
    ' ''' <param name="LocationCode">Code to tell which location the trans is performed </param>
    ' ''' <param name="RegisterCode">Code to tell which cash register the trans is make on </param>
    ' ''' <param name="POSTransID" type ="Integer">POS trans ID that uniquely identify this trans in the POS system</param>
    ' ''' <param name="Amount">Amount to be charge in cents, 100 = $1</param>
    ''' <param name="Provider">Optional Gift card provider code.  System will prompt for user to select if no provider is passed, if more than one provided code is enable.</param>
    ''' <param name="CardID">Optional Giftcard number.  System will prompt for data entry if no value is passed.</param>
    ' ''' <remarks>System save all the end of day response data in the log automatically</remarks>
    Public Sub LoyaltyCardFund(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer, Optional ByVal Provider As String = "", Optional ByVal CardID As String = "") Implements IIxtaLinInterface.LoyaltyCardFund
        ' A caller-supplied Provider is used here without checking it against the loyalty list.
        Dim amountToUse As String = ""
        Dim LoyaltyCardNumber As String = ""

        Try
            If Amount < 0 Then
                Throw New ExceptionInvalidAmt()
            End If

            If Not IsIxtaLinInPostingMode() Then
                If Provider = "" Then
                    ' GetLoyaltyProvider returns Nothing when no loyalty provider exists.
                    Provider = GetLoyaltyProvider()
                    If IsNothing(Provider) Then Exit Sub
                End If

                ' Retrieve card info
                LoyaltyCardNumber = RetrieveGiftLoyaltyCardNo(CardID)

                ' Get card balance info
                LoyaltyCardBalance(Provider, LoyaltyCardNumber)
                If Me.m_strTransRespCode <> "0" Then Exit Sub

                If Not IsNumeric(Me.m_strCardBalance) Then m_strCardBalance = "0"

                ' calculate amount to fund 
                amountToUse = CInt(GetAmountToUse(CDec(Me.m_strCardBalance) / 100, Amount / 100, False, False, Me.m_strCardExpDt, False, False, True) * 100).ToString
            Else
                amountToUse = Amount.ToString
            End If

            ' Now complete the funding
            SendRequest("<REQUEST_TYPE>20</REQUEST_TYPE><ACTION_TYPE>00</ACTION_TYPE>" & _
                        "<REQ_TRANS_ID>" & POSTransID & "</REQ_TRANS_ID>" & _
                        "<AMOUNT>" & amountToUse & "</AMOUNT>" & _
                        "<PROVIDER>" & Provider & "</PROVIDER>" & _
                        "<CARD_NO>" & LoyaltyCardNumber & "</CARD_NO>" & _
                        "<LOCATION>" & LocationCode & "</LOCATION>" & _
                        "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
                        "<CASHIER>" & GetCashierNo(Cashier) & "</CASHIER>", Me.m_intTimeOutMlsGiftLoyalty)

        Catch ex As ExceptionUserCancel
            SetUserCancelVar()

        Catch ex As Exception
            SetExceptionResponse(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For  service requiring data inputs from cashier to perform Loyalty Card  balance inquiry
    ''' </summary>
    ''' <param name="Provider">Optional Gift card provider code.  System will prompt for user to select if no provider is passed, if more than one provided code is enable.</param>
    ''' <param name="CardID">Optional Giftcard number.  System will prompt for data entry if no value is passed.</param>
    ''' <remarks></remarks>
    Public Sub LoyaltyCardInquiry(Optional ByVal Provider As String = "", Optional ByVal CardID As String = "") Implements IIxtaLinInterface.LoyaltyCardInquiry
        Try
            If Not IsIxtaLinInPostingMode() Then
                If Provider = "" Then
                    Provider = GetLoyaltyProvider()
                    If IsNothing(Provider) Then Exit Sub
                End If

                ' Get card balance info
                LoyaltyCardBalance(Provider, RetrieveGiftLoyaltyCardNo(CardID))
                If Me.m_strTransRespCode <> "0" Then Exit Sub

                If Not IsNumeric(Me.m_strCardBalance) Then m_strCardBalance = "0"

                ' Balance-only dialog, as in GiftCardInquiry; nothing more is sent.
                GetAmountToUse(CDec(Me.m_strCardBalance) / 100, 0, False, False, Me.m_strCardExpDt, True)
            End If

        Catch ex As ExceptionUserCancel
            SetUserCancelVar()

        Catch ex As Exception
            SetExceptionResponse(ex)
        End Try
    End Sub

    ' ''' <summary>
    ' ''' For service performing loyalty card redemption, if there is more than one service registered
    ' ''' with Renvolia service, this system will  prompt for user to pick the provider fist  
    ' ''' </summary>
    ' ''' <param name="Cashier">Cashier  Number</param>
    ' ''' <param name="LocationCode">Code to tell which location the trans is performed </param>
    ' ''' <param name="RegisterCode">Code to tell which cash register the trans is make on </param>
    ' ''' <param name="POSTransID" type ="Integer">POS trans ID that uniquely identify this trans in the POS system</param>
    ' ''' <param name="Amount">Amount to be redeem in cents, 100 = $1</param>
    ''' <param name="Provider">Optional Gift card provider code.  System will prompt for user to select if no provider is passed, if more than one provided code is enable.</param>
    ''' <param name="CardID">Optional Giftcard number.  System will prompt for data entry if no value is passed.</param>
    ' ''' <remarks>System save all the end of day response data in the log automatically</remarks>
    Public Sub LoyaltyCardRedeem(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer, Optional ByVal Provider As String = "", Optional ByVal CardID As String = "") Implements IIxtaLinInterface.LoyaltyCardRedeem
        Dim amountToUse As String = ""
        Dim LoyaltyCardNumber As String = ""

        Try
            If Amount < 0 Then
                Throw New ExceptionInvalidAmt()
            End If

            If Not IsIxtaLinInPostingMode() Then
                If Provider = "" Then
                    Provider = GetLoyaltyProvider()
                    If IsNothing(Provider) Then Exit Sub
                Else
                    InitGetProviderList("LOYALTY", m_arrLoyaltyProviderList)
                End If

                ' Retrieve card info
                LoyaltyCardNumber = RetrieveGiftLoyaltyCardNo(CardID)


                ' Get card balance info
                LoyaltyCardBalance(Provider, LoyaltyCardNumber)
                If Me.m_strTransRespCode <> "0" Then Exit Sub

                ' The cash-back lookup below needs Provider in m_arrLoyaltyProviderList, which is
                ' fetched above also when the caller supplies Provider. A Provider not in the list
                ' makes the lookup throw KeyNotFoundException, which the generic handler reports.
                If Not IsNumeric(Me.m_strCardBalance) Then m_strCardBalance = "0"

                ' calculate amount to use
                amountToUse = CInt(GetAmountToUse(CDec(Me.m_strCardBalance) / 100, Amount / 100, True, m_arrLoyaltyProviderList(Provider).AllowCashBack, Me.m_strCardExpDt, False, False, True) * 100).ToString
            Else
                amountToUse = Amount.ToString
            End If

            ' Now complete the redemption
            SendRequest("<REQUEST_TYPE>20</REQUEST_TYPE><ACTION_TYPE>10</ACTION_TYPE>" & _
                        "<REQ_TRANS_ID>" & POSTransID.ToString & "</REQ_TRANS_ID>" & _
                        "<AMOUNT>" & amountToUse & "</AMOUNT>" & _
                        "<PROVIDER>" & Provider & "</PROVIDER>" & _
                        "<CARD_NO>" & LoyaltyCardNumber & "</CARD_NO>" & _
                        "<LOCATION>" & LocationCode & "</LOCATION>" & _
                        "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
                        "<CASHIER>" & GetCashierNo(Cashier) & "</CASHIER>", Me.m_intTimeOutMlsGiftLoyalty)

        Catch ex As ExceptionUserCancel
            SetUserCancelVar()

        Catch ex As Exception
            SetExceptionResponse(ex)
        End Try

    End Sub

    ' ''' <summary>
    ' ''' perform void on a loyalty card transaction
    ' ''' </summary>
    ' ''' <param name="Cashier">Cashier Number</param>
    ' ''' <param name="LocationCode">Code to tell which location the trans is performed </param>
    ' ''' <param name="RegisterCode">Code to tell which cash register the trans is make on </param>
    ' ''' <param name="POSTransID" type ="Integer">POS trans ID that uniquely identify this trans in the POS system</param>    
    ' ''' <param name="PAYLinqTransID">IxtaLin transaction ID</param>
    ' ''' <param name="Amount">Amount to be redeem in cents, 100 = $1</param>
    ' ''' <remarks>System save all the end of day response data in the log automatically</remarks>
    Public Sub LoyaltyTransVoid(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal PAYLinqTransID As String, ByVal Amount As Integer) Implements IIxtaLinInterface.LoyaltyTransVoid
        ' There is no handler here, so ExceptionUserCancel from the cashier prompt reaches the
        ' caller.
        SendRequest("<REQUEST_TYPE>20</REQUEST_TYPE><ACTION_TYPE>30</ACTION_TYPE>" & _
                    "<TRANS_ID_TO_VOID>" & PAYLinqTransID & "</TRANS_ID_TO_VOID>" & _
                    "<LOCATION>" & LocationCode & "</LOCATION>" & _
                    "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
                    "<REQ_TRANS_ID>" & POSTransID.ToString & "</REQ_TRANS_ID>" & _
                    "<AMOUNT>" & Amount.ToString & "</AMOUNT>" & _
                    "<CASHIER>" & GetCashierNo(Cashier) & "</CASHIER>", Me.m_intTimeOutMlsGiftLoyalty)
    End Sub

    Public Sub LoyaltyCardBalance(Optional ByVal Provider As String = "", Optional ByVal CardID As String = "") Implements IIxtaLinInterface.LoyaltyCardBalance
        Dim LoyaltyCardNumber As String = ""
        Dim prvSelected As String = Provider

        Try
            ' Retrieve card info

            If prvSelected = "" Then prvSelected = GetLoyaltyProvider()

            ' prvSelected is Nothing when no loyalty provider exists, and the request is then sent
            ' with an empty PROVIDER tag.
            LoyaltyCardNumber = RetrieveGiftLoyaltyCardNo(CardID)

            ' Get card balance info
            SendRequest("<REQUEST_TYPE>20</REQUEST_TYPE><ACTION_TYPE>20</ACTION_TYPE>" & _
                        "<PROVIDER>" & prvSelected & "</PROVIDER>" & _
                        "<CARD_NO>" & LoyaltyCardNumber & "</CARD_NO>", Me.m_intTimeOutMlsGiftLoyalty)


        Catch ex As ExceptionUserCancel
            SetUserCancelVar()
        End Try

    End Sub

    Private Function GetLoyaltyProvider() As String
        'get a list of provider, check and select if there is more than one

        InitGetProviderList("LOYALTY", m_arrLoyaltyProviderList)
        ' no provider for gift card
        If m_arrLoyaltyProviderList.Count = 0 Then
            m_strTransRespMsg = "No loyalty provider available"
            Return Nothing
        End If

        GetConfigTransTimeout("GIFTLOY")

        ' more then one provider
        If m_arrLoyaltyProviderList.Count = 1 Then
            ' This is the first entry as the dictionary enumerates it, which is the first code in
            ' the service's reply.
            Return m_arrLoyaltyProviderList.Keys(0)
        Else
            Dim oSelForm As New frmSelectFromList
            oSelForm.Text = "Select Loyalty Program"
            Try
                For intCnt = 0 To m_arrLoyaltyProviderList.Count - 1
                    oSelForm.lst_select.Items.Add(m_arrLoyaltyProviderList.Keys(intCnt))
                Next
                If oSelForm.ShowDialog = DialogResult.OK Then
                    Return m_arrLoyaltyProviderList.Keys(oSelForm.lst_select.SelectedIndices(0))
                Else
                    Throw New ExceptionUserCancel
                End If
            Finally
                oSelForm.Close()
                oSelForm.Dispose()
            End Try
        End If

        Return Nothing
    End Function

#End Region

#Region "VIP Card"


    ''' <summary>
    ''' For service performing VIP Reward point 
    ''' </summary>
    ''' <param name="Cashier">Cashier Number</param>
    ''' <param name="LocationCode">Code to tell which location the trans is performed </param>
    ''' <param name="RegisterCode">Code to tell which cash register the trans is make on </param>
    ''' <param name="POSTransID" type ="Integer">POS trans ID that uniquely identify this trans in the POS system</param>
    ''' <param name="Amount">Amount to be charge in cents, 100 = $1</param>
    ''' <param name="Provider">Service provider code.</param>
    ''' <param name="CardID">Optional VIP Reward Card ID.  Will prompt if not provided</param>
    ' ''' <remarks>System save all the end of day response data in the log automatically</remarks>
    Public Sub VIPCardFund(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer, Optional ByVal Provider As String = "", Optional ByVal CardID As String = "", Optional amountLabel As String = "") Implements IIxtaLinInterface.VIPCardFund
        ' The balance goes through GiftCardBalance, so the VIP provider code must also be in the
        ' gift provider list, otherwise "Provider is not supported" ends the call. Requests use
        ' m_intTimeOutMlsGiftVIP, which GetConfigTransTimeout never changes.
        Dim amountToUse As String = ""
        Dim VIPCardNumber As String = ""
        Dim dlMsgTransTDneed2Refresh As frmMsgBoxPro

        Try

            dlMsgTransTDneed2Refresh = New frmMsgBoxPro
            If Not IsIxtaLinInPostingMode() Then

                If Provider = "" Then
                    Provider = GetVIPProvider()
                    If IsNothing(Provider) Then Exit Sub
                End If

                ' Repeats the card prompt until the number starts with 29. A passed card that doesn't is
                ' replaced by the prompt after the warning.
                While True
                    ' Retrieve card info

                    If String.IsNullOrEmpty(CardID) Then
                        VIPCardNumber = RetrieveGiftLoyaltyCardNo("")
                    Else
                        VIPCardNumber = CardID
                    End If

                    If VIPCardNumber.StartsWith("29") Then
                        Exit While
                    Else
                        MsgBox("VIP Reward Cards start with 29.  Please enter a valid VIP Reward Card number", MsgBoxStyle.OkOnly, "VIP Rewards")
                        CardID = ""
                    End If
                End While

                Dim paylinq As New clsIxtaLin
                'obtain most recently processed amt from the last transaction
                Dim PaylinqTrans As String = ($"<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>57</ACTION_TYPE><LOCATION>{GlobalProperties.Location}</LOCATION><REGISTER>{GlobalProperties.Register}</REGISTER><REQ_TRANS_ID>{DateTime.Now.Ticks.ToString}</REQ_TRANS_ID></TRANS>")
                paylinq.SendRequest(PaylinqTrans, 10000)
                Dim LastTransAmount As Integer = 0
                ' A failed query or a non-integer ProcessedAmount leaves 0. With 0, GetAmountToUse
                ' shows its fund layout without the last-amount field.
                Integer.TryParse(paylinq.ProcessedAmount, LastTransAmount)

                ' Get card balance info
                GiftCardBalance(Provider, VIPCardNumber)

                If Me.m_strTransRespCode <> "0" Then Exit Sub

                If Not IsNumeric(Me.m_strCardBalance) Then m_strCardBalance = "0"

                ' With Amount 0, enableFundEdit is True, so the typed pretax amount is returned.
                ' For example, a last amount of 4250 cents shows as 42.50; typing 50.00 returns
                ' 5000 and asks for confirmation because 5000 > 4250.
                Dim intAmountToUse As Integer
                ' Loops until the amount is positive and, for a typed amount above the last
                ' transaction, confirmed. Answering No reopens the dialog. A non-zero Amount
                ' passed in is used as is and skips the confirmation.
                While True
                    ' calculate amount to use
                    If Amount = 0 Then
                        intAmountToUse = CInt(GetAmountToUse(CDec(Me.m_strCardBalance) / 100, Amount / 100, False, False, Me.m_strCardExpDt, False, ((Amount <= 0)), True, amountLabel, "Last Trans Amount", LastTransAmount / 100) * 100)
                    Else
                        intAmountToUse = Amount
                    End If
                    amountToUse = intAmountToUse.ToString

                    If intAmountToUse <= 0 Then
                        MsgBox("Pretax Amount must be greater than zero", MsgBoxStyle.OkOnly, "Amount Invalid")
                    ElseIf (intAmountToUse > LastTransAmount And Amount <> intAmountToUse) AndAlso MsgBox($"Pretax Sale {(intAmountToUse / 100).ToString("N2")} is greater than the last transaction amount of {(LastTransAmount / 100).ToString("N2")}.  Continue?", MsgBoxStyle.YesNo, "Confirm") = MsgBoxResult.No Then
                    Else
                        Exit While
                    End If
                End While
            Else
                amountToUse = Amount.ToString
            End If

            ' Now complete the funding
            SendRequest("<REQUEST_TYPE>25</REQUEST_TYPE><ACTION_TYPE>80</ACTION_TYPE>" & _
                        "<REQ_TRANS_ID>" & POSTransID & "</REQ_TRANS_ID>" & _
                        "<AMOUNT>" & amountToUse & "</AMOUNT>" & _
                        "<PROVIDER>" & Provider & "</PROVIDER>" & _
                        "<CARD_NO>" & VIPCardNumber & "</CARD_NO>" & _
                        "<LOCATION>" & LocationCode & "</LOCATION>" & _
                        "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
                        "<CASHIER>" & GetCashierNo(Cashier) & "</CASHIER>", Me.m_intTimeOutMlsGiftVIP)

        Catch ex As ExceptionUserCancel
            SetUserCancelVar()

        Catch ex As Exception
            SetExceptionResponse(ex)
        End Try
    End Sub


    ' ''' <summary>
    ' ''' For service performing VIP reward redemption
    ' ''' </summary>
    ' ''' <param name="Cashier">Cashier  Number</param>
    ' ''' <param name="LocationCode">Code to tell which location the trans is performed </param>
    ' ''' <param name="RegisterCode">Code to tell which cash register the trans is make on </param>
    ' ''' <param name="POSTransID" type ="Integer">POS trans ID that uniquely identify this trans in the POS system</param>
    ' ''' <param name="Amount">Amount to be redeem in cents, 100 = $1</param>
    ''' <param name="Provider">Service provider code.</param>
    ''' <param name="CardID">Optional VIP Reward Card ID.  Will prompt if not provided</param>
    ' ''' <remarks>System save all the end of day response data in the log automatically</remarks>
    Public Sub VIPCardRedeem(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer, Optional ByVal Provider As String = "", Optional ByVal CardID As String = "", Optional amountLabel As String = "") Implements IIxtaLinInterface.VIPCardRedeem
        ' Same card and balance steps as VIPCardFund, without the last-transaction query. A
        ' non-zero Amount is sent unchanged without opening the amount dialog.
        Dim amountToUse As String = ""
        Dim VIPCardNumber As String = ""

        Try
            If Amount < 0 Then
                Throw New ExceptionInvalidAmt()
            End If

            If Not IsIxtaLinInPostingMode() Then
                If Provider = "" Then
                    Provider = GetVIPProvider()
                    If IsNothing(Provider) Then Exit Sub
                End If

                While True
                    ' Retrieve card info
                    If String.IsNullOrEmpty(CardID) Then
                        VIPCardNumber = RetrieveGiftLoyaltyCardNo("")
                    Else
                        VIPCardNumber = CardID
                    End If

                    If VIPCardNumber.StartsWith("29") Then
                        Exit While
                    Else
                        MsgBox("VIP Reward Cards start with 29.  Please enter a valid VIP Reward Card number", MsgBoxStyle.OkOnly, "VIP Rewards")
                        CardID = ""
                    End If
                End While

                ' Get card balance info
                GiftCardBalance(Provider, VIPCardNumber)
                If Me.m_strTransRespCode <> "0" Then Exit Sub

                If Not IsNumeric(Me.m_strCardBalance) Then m_strCardBalance = "0"

                ' calculate amount to use
                If Amount = 0 Then
                    amountToUse = CInt(GetAmountToUse(CDec(Me.m_strCardBalance) / 100, Amount / 100, False, False, Me.m_strCardExpDt, False, ((Amount <= 0)), True, amountLabel) * 100).ToString
                Else
                    amountToUse = Amount.ToString
                End If
            Else
                amountToUse = Amount.ToString
            End If

            ' Now complete the redemption
            SendRequest("<REQUEST_TYPE>25</REQUEST_TYPE><ACTION_TYPE>81</ACTION_TYPE>" & _
                        "<REQ_TRANS_ID>" & POSTransID & "</REQ_TRANS_ID>" & _
                        "<AMOUNT>" & amountToUse & "</AMOUNT>" & _
                        "<PROVIDER>" & Provider & "</PROVIDER>" & _
                        "<CARD_NO>" & VIPCardNumber & "</CARD_NO>" & _
                        "<LOCATION>" & LocationCode & "</LOCATION>" & _
                        "<REGISTER>" & GetRegisterCode(RegisterCode) & "</REGISTER>" & _
                        "<CASHIER>" & GetCashierNo(Cashier) & "</CASHIER>", Me.m_intTimeOutMlsGiftVIP)

        Catch ex As ExceptionUserCancel
            SetUserCancelVar()

        Catch ex As Exception
            SetExceptionResponse(ex)
        End Try

    End Sub

    Private Function GetVIPProvider() As String
        Return "PTREE"
    End Function

#End Region


#End Region

#Region "Register functions"
    ''' <summary>
    ''' check if IxtaLin is running in Posting mode
    ''' </summary>    
    Private Function IsIxtaLinInPostingMode() As Boolean
        ' IxtaLin reply with a string with format
        ' 0,XX....XXX
        ' in implementation m_strTransRespCode 
        SendRequest("<REQUEST_TYPE>99</REQUEST_TYPE><ACTION_TYPE>01</ACTION_TYPE>", Me.m_intTimeOutStdRequest)

        ' A failed or non-zero mode query is raised as an exception, so callers abort inside their
        ' Try. Only a message of exactly "1" means posting mode.
        If Me.m_strTransRespCode <> "0" Then
            Throw New Exception(m_strTransRespMsg)
        Else
            Return (Me.m_strTransRespMsg = "1")
        End If

    End Function

    Private Sub RegisterDllVersion()
        Try
            ' Uses a one-second timeout. SendRequest reports failure through its return value
            ' rather than by throwing, and that value is ignored here.
            SendRequest("<REQUEST_TYPE>99</REQUEST_TYPE><ACTION_TYPE>02</ACTION_TYPE><PROVIDER>" & clsIxtaLin.DLL_VERSION & "</PROVIDER>", 1000)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Get service list 
    ''' </summary>
    Private Sub InitGetProviderList(ByVal strProviderType As String, ByRef ProviderList As Dictionary(Of String, ServiceProperties))
        ' The reply message has the form "code|flag^code|flag". For example, "ABC|1^XYZ|0" gives
        ' ABC with AllowCashBack True and XYZ with False. The list is cleared only after a
        ' completed exchange with code "0", so a failed request leaves the previous contents in
        ' place. When a code appears twice the first occurrence wins. An item without "|" throws
        ' IndexOutOfRangeException, which is rethrown to the caller with its stack intact.
        Dim oProperty As ServiceProperties
        Dim arrlist() As String
        Dim alOptionList() As String

        Try
            If Not SendRequest("<REQUEST_TYPE>99</REQUEST_TYPE><ACTION_TYPE>00</ACTION_TYPE><PROVIDER>" & strProviderType & "</PROVIDER>", Me.m_intTimeOutStdRequest) Then
                Exit Sub
            ElseIf Me.m_strTransRespCode <> "0" Then
                Exit Sub
            End If

            ProviderList.Clear()

            ' get a list of provider in the form of provider1Code|Allow Cash Back flag^provider2Code|Allow Cash Back Flag
            arrlist = m_strTransRespMsg.Split(New Char() {"^"c}, StringSplitOptions.RemoveEmptyEntries)

            ' Go thru the list and put it in the provider drop down list 
            For Each item As String In arrlist
                ' Now put each service info into the list
                alOptionList = item.Split("|"c)
                If Not ProviderList.ContainsKey(alOptionList(0)) Then
                    ' Resets the structure to its default before filling it.
                    oProperty = Nothing
                    If alOptionList(1) = "1" Then
                        oProperty.AllowCashBack = True
                    Else
                        oProperty.AllowCashBack = False
                    End If

                    ProviderList.Add(alOptionList(0), oProperty)
                End If
            Next
        Catch ex As Exception
            Throw
        End Try

    End Sub

    Private Function TablePay_DedicateCashierTerminal() As Boolean
        ' IxtaLin reply with a string with format
        ' 0,XX....XXX
        ' in implementation m_strTransRespCode 
        SendRequest("<REQUEST_TYPE>99</REQUEST_TYPE><ACTION_TYPE>03</ACTION_TYPE>", Me.m_intTimeOutStdRequest)

        If Me.m_strTransRespCode <> "0" Then
            Throw New Exception(m_strTransRespMsg)
        Else
            Return (Me.m_strTransRespMsg = "1")
        End If

    End Function

    ''' <summary>
    ''' Get a list of service registerd for credit/debit card service.  
    ''' </summary>
    ''' <param name="boolAllowDebit"></param>
    ''' <returns>return the first service selected or the only service available.
    ''' return nothing if no service provider is available.
    ''' boolean is return via param for the caller to check  if the service allow debit card.  
    ''' </returns>
    ''' <remarks></remarks>
    Private Function GetCRDBProvider(ByRef boolAllowDebit As Boolean) As String
        ' A fresh dictionary with the default comparer, so codes differing only in case are kept
        ' as separate entries, unlike in the gift and loyalty lists. Only the first provider is
        ' ever returned, and no selection dialog is shown for credit/debit.
        Dim arrProviderList As New Dictionary(Of String, ServiceProperties)

        InitGetProviderList("CRDB", arrProviderList)
        ' no provider
        If arrProviderList.Count = 0 Then
            ' An empty code means no reply was parsed; code 4 is the service's own answer. Any
            ' other code keeps the service's message.
            If (m_strTransRespCode = "4") Or (m_strTransRespCode = "") Then
                m_strTransRespMsg = "Renvolia service is not running or no Credit/Debit provider enabled"
            End If
            Return Nothing
        End If

        ' This request replaces the result fields set by the provider query.
        GetConfigTransTimeout("CRDB")

        ' first one alway has AllowCashBack status intact
        boolAllowDebit = (arrProviderList.Values(0).AllowCashBack)

        ' only one provider, just return the first one
        Return arrProviderList.Keys(0)

    End Function


    ''' <summary>
    ''' Get configure transaction timeout from server
    ''' </summary>
    ''' <param name="strTransType">Type of transaction to retrieve timeout setting for. Parameter values:
    ''' CRDB for credit debit
    ''' GIFTLOY for gift loyalty card
    ''' </param>
    ''' <remarks></remarks>
    Private Sub GetConfigTransTimeout(ByVal strTransType As String)
        ' The reply is a millisecond value, and one second is added on top of it: "60000" sets
        ' 61000. A failed exchange, a non-zero code or a non-numeric message keeps the previous
        ' timeout. IsNumeric also accepts forms such as "1.5" that Integer.Parse rejects; those
        ' end in the empty handler and leave the timeout unchanged.
        Try
            If strTransType = "CRDB" Then
                If Not SendRequest("<REQUEST_TYPE>99</REQUEST_TYPE><ACTION_TYPE>04</ACTION_TYPE><PROVIDER>CRDB</PROVIDER>", Me.m_intTimeOutStdRequest) Then
                    Exit Sub
                End If
            ElseIf strTransType = "GIFTLOY" Then
                If Not SendRequest("<REQUEST_TYPE>99</REQUEST_TYPE><ACTION_TYPE>04</ACTION_TYPE><PROVIDER>GIFTLOY</PROVIDER>", Me.m_intTimeOutStdRequest) Then
                    Exit Sub
                End If
            End If

            If Me.m_strTransRespCode <> "0" Then Throw New Exception(m_strTransRespMsg)

            If IsNumeric(Me.m_strTransRespMsg) Then
                If strTransType = "CRDB" Then
                    Me.m_intTimeOutMlsCRDB = Integer.Parse(Me.m_strTransRespMsg) + 1000
                ElseIf strTransType = "GIFTLOY" Then
                    Me.m_intTimeOutMlsGiftLoyalty = Integer.Parse(Me.m_strTransRespMsg) + 1000
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub
#End Region

#Region "Restaurant only function"
    ''' <summary>
    '''  Performing restaurant only table payment
    ''' </summary>
    ''' <param name="Cashier">Cashier Number</param>    
    ''' <param name="Table">Table Name</param>
    ''' <param name="Receipt" type="Integer">Receipt number</param>
    ''' <param name="Balance">Balance of the table</param>
    ''' <remarks>Information regard which register(terminal) the cashier is assign, which credit/debit card used is system managed.  
    ''' This function assume no user manual intervention from the caller, user of this function must obtain such information manually
    ''' from system operator, or by calling other method.</remarks>
    Public Sub TablePurchase(ByVal Cashier As String, ByVal [Table] As String, ByVal Receipt As Integer, ByVal Balance As Integer) Implements IIxtaLinInterface.TablePurchase
        ' The cashier value is sent as passed, without GetCashierNo, and no register tag is
        ' included.
        Try
            Me.m_fProgress = New clsProgressRelated(Nothing, False)
            Me.m_fProgress.StartAutoProgress()
            SendRequest("<REQUEST_TYPE>30</REQUEST_TYPE><ACTION_TYPE>60</ACTION_TYPE>" & _
                        "<RECEIPT_NO>" & Receipt & "</RECEIPT_NO>" & _
                        "<AMOUNT>" & Balance.ToString & "</AMOUNT>" & _
                        "<CASHIER>" & Cashier & "</CASHIER>" & _
                        "<TABLE_NO>" & [Table] & "</TABLE_NO>", Me.m_intTimeOutStdRequest)
        Catch ex As Exception
            SetExceptionResponse(ex)
        Finally
            Me.m_fProgress.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Performing restaurant only table pay, for billing only, system will use the last credit/debit card used to
    ''' this table number.  It make use of Initialize and GetXXXInfo function set
    ''' </summary>
    ''' <param name="Cashier">Cashier Number</param>    
    ''' <param name="Table">Table Name</param>    
    ''' <remarks>Information regard which register(terminal) the cashier is assign, which credit/debit card used is system managed.  
    ''' This function assume no user manual intervention from the caller, user of this function must obtain such information manually
    ''' from system operator, or by calling other method.</remarks>
    Public Sub TableTerminal(ByVal Cashier As String) Implements IIxtaLinInterface.TableTerminal
        Dim TerminalId As String                        'Terminal to use
        Dim oTerminalNo As List(Of String)              'list of terminals in use by same cashier
        Dim oTableList As Dictionary(Of String, Boolean)           ' list of all the pending table with pending balance
        Dim oAvailTerminalList As List(Of String)                  'list of available terminal for user
        Dim tableNolist As New List(Of String)
        Dim tableNo As String = ""
        Dim CashierNo As String
        Dim RegCode As String = ""


        Try
            ' Three lookups precede the payment: terminals the cashier already uses, terminals
            ' available to the cashier, and tables with pending balances. A failed first lookup
            ' ends the call with its reply in the result fields.
            Me.m_fProgress = New clsProgressRelated(Nothing, False)
            CashierNo = GetCashierNo(Cashier)
            Me.m_fProgress.StartAutoProgress()

            ' Check to see if user using any terminal....
            oTerminalNo = TablePayInUseTerminals(CashierNo)

            If IsNothing(oTerminalNo) Then
                Exit Sub
            Else
                ' RegCode is passed by value and stays empty, so the final request carries an
                ' empty REGISTER tag.
                oAvailTerminalList = TablePayAvailTerminals(CashierNo, RegCode)
                ' no terminal selected
                If IsNothing(oAvailTerminalList) Then
                    If IsNothing(oTerminalNo) OrElse oTerminalNo.Count = 0 Then
                        Exit Sub
                    End If
                End If
            End If


            Me.m_fProgress.StopAutoProgress()

            '' ------------------- Now start processing the request
            ' pick up table to pay
            oTableList = TablePayAvailTables(CashierNo, "")

            If oTableList Is Nothing Then Exit Sub
            tableNolist = TablePaySelectTable(oTableList)

            ' Table names are joined with a trailing "|": T1 and T4 give "T1|T4|".
            For i As Integer = 0 To tableNolist.Count - 1
                tableNo += tableNolist.Item(i) + "|"
            Next
            TerminalId = TablePaySelectTerminal(oAvailTerminalList)
            SendRequest("<REQUEST_TYPE>30</REQUEST_TYPE><ACTION_TYPE>61</ACTION_TYPE>" & _
                        "<CASHIER>" & CashierNo & "</CASHIER>" & _
                        "<TABLE_NO>" & tableNo & "</TABLE_NO>" & _
                        "<TERMINAL_NO>" & TerminalId & "</TERMINAL_NO>" & _
                        "<REGISTER>" & RegCode & "</REGISTER>", Me.m_intTimeOutStdRequest)
        Catch ex As ExceptionUserCancel
            SetUserCancelVar()
        Catch ex As Exception
            SetExceptionResponse(ex)
        Finally
            Me.m_fProgress.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Return a dictionary of available table to pay
    ''' </summary>
    ''' <param name="Cashier">CashierNo</param>
    ''' <param name="TerminalID">Optional terminal id</param>
    ''' <returns>Dictionary with key - table name; Value - payment pending</returns>
    ''' <remarks>If no value is pass for terminal ID, function return table available for the current logon cashier</remarks>
    Friend Function TablePayAvailTables(ByVal Cashier As String, ByVal TerminalID As String) As Dictionary(Of String, Boolean)
        ' The reply has the form "name|flag^name|flag", and a flag of "1" marks a pending payment.
        ' A duplicate name or an item without "|" throws; the handler below then records the
        ' exception and returns Nothing.
        Dim oTableDict As New Dictionary(Of String, Boolean)

        Try
            If SendRequest("<REQUEST_TYPE>30</REQUEST_TYPE><ACTION_TYPE>20</ACTION_TYPE>" & _
                        "<CASHIER>" & Cashier & "</CASHIER>" & _
                        "<TERMINAL_NO>" & TerminalID & "</TERMINAL_NO>", Me.m_intTimeOutStdRequest) Then
                If Me.TransRespCode = "0" Then

                    'split the delimeted list up
                    Dim strArrTableNos() As String
                    strArrTableNos = Me.TransRespMsg.Split(New Char() {"^"c}, StringSplitOptions.RemoveEmptyEntries)

                    Dim detail() As String
                    For Each item As String In strArrTableNos
                        detail = item.Split("|"c)
                        ' The key is the table name and the value is True only when the flag is
                        ' "1".
                        oTableDict.Add(detail(0), IIf(detail(1) = "1", True, False))
                    Next

                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            SetExceptionResponse(ex)
            Return Nothing
        End Try

        Return oTableDict
    End Function


    ''' <summary>
    ''' Return a list of terminal available for Cashier
    ''' </summary>
    ''' <param name="Cashier">Cashier Number to check for</param>
    ''' <returns>List of terminal available for user</returns>    
    Friend Function TablePayAvailTerminals(ByVal Cashier As String, ByVal RegisterCode As String) As List(Of String)
        ' Returns Nothing on a failed exchange or a non-zero code. An empty list means the service
        ' answered with no terminals.
        Dim arrTableNo As New List(Of String)

        Try
            If SendRequest("<REQUEST_TYPE>30</REQUEST_TYPE><ACTION_TYPE>21</ACTION_TYPE>" & _
                        "<CASHIER>" & Cashier & "</CASHIER>" & _
                        "<REGISTER>" & RegisterCode & "</REGISTER>", Me.m_intTimeOutStdRequest) Then
                If Me.TransRespCode = "0" Then

                    'split the delimeted list up
                    Dim strArr() As String
                    strArr = Me.TransRespMsg.Split(New Char() {"^"c}, StringSplitOptions.RemoveEmptyEntries)

                    For Each item As String In strArr
                        arrTableNo.Add(item)
                    Next

                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            SetExceptionResponse(ex)
            Return Nothing
        End Try

        Return arrTableNo
    End Function

    ''' <summary>
    ''' Return a list of terminal used by this cashier
    ''' </summary>
    ''' <param name="Cashier">Cashier Number</param>
    ''' <returns>A list of terminals that current login cashier is using</returns>
    Friend Function TablePayInUseTerminals(ByVal Cashier As String) As List(Of String)
        ' Returns Nothing on a failed exchange or a non-zero code. An empty list means the cashier
        ' uses no terminal.
        Dim arrTableNo As New List(Of String)

        Try
            If SendRequest("<REQUEST_TYPE>30</REQUEST_TYPE><ACTION_TYPE>22</ACTION_TYPE>" & _
                        "<CASHIER>" & Cashier & "</CASHIER>", Me.m_intTimeOutStdRequest) Then
                If Me.TransRespCode = "0" Then

                    'split the delimeted list up
                    Dim strArr() As String
                    strArr = Me.TransRespMsg.Split(New Char() {"^"c}, StringSplitOptions.RemoveEmptyEntries)

                    For Each item As String In strArr
                        arrTableNo.Add(item)
                    Next

                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            SetExceptionResponse(ex)
            Return Nothing
        End Try

        Return arrTableNo
    End Function

    Private Function TablePaySelectTerminal(ByVal arrTerminalList As List(Of String)) As String
        Dim oSelForm As New frmSelectFromList
        Dim strTerminalID As String = ""

        Try
            oSelForm.Text = "Select Terminal"
            For intCnt = 0 To arrTerminalList.Count - 1
                oSelForm.lst_select.Items.Add(arrTerminalList(intCnt))
            Next
            If oSelForm.ShowDialog = DialogResult.OK Then
                ' The list was filled in the same order as arrTerminalList, so the row index
                ' selects the terminal directly.
                strTerminalID = arrTerminalList(oSelForm.lst_select.SelectedIndices(0))
            Else
                Throw New ExceptionUserCancel
            End If
        Finally
            oSelForm.Close()
            oSelForm.Dispose()
        End Try

        Return strTerminalID
    End Function

    Private Function TablePaySelectTable(ByVal arrTableList As Dictionary(Of String, Boolean)) As List(Of String)
        ' Modified from pick from drop/down by pick from list
        Dim oTableSel As New frmTableTerminalSelection
        Dim itemSel As New List(Of String)

        Try
            ' A single table not flagged as pending is returned without a dialog. Otherwise tables
            ' flagged as pending start checked.
            If arrTableList.Count = 1 AndAlso arrTableList.Values(0) = False Then
                itemSel.Add(arrTableList.Keys(0))
                Return itemSel
            End If

            oTableSel.Text = "Select Tables"
            oTableSel.AllowSingleCheckedOnly = True
            For intCnt = 0 To arrTableList.Count - 1
                oTableSel.lst_table.Items.Add(arrTableList.Keys(intCnt)).Checked = arrTableList.Values(intCnt)
            Next
            If oTableSel.ShowDialog = DialogResult.OK Then
                For intCnt = 0 To oTableSel.lst_table.CheckedItems.Count - 1
                    ' The checked row's index maps to the dictionary key at the same position.
                    itemSel.Add(arrTableList.Keys(oTableSel.lst_table.CheckedItems(intCnt).Index))
                Next
            Else
                Throw New ExceptionUserCancel
            End If
        Finally
            oTableSel.Close()
            oTableSel.Dispose()
        End Try

        Return itemSel
    End Function
#End Region

#Region "Interface property"

    Public ReadOnly Property CustomerReceipt() As String Implements IIxtaLinInterface.CustomerReceipt
        Get
            Return m_strCustomerRecpt
        End Get
    End Property

    Public ReadOnly Property MerchantReceipt() As String Implements IIxtaLinInterface.MerchantReceipt
        Get
            Return m_strMerchRecpt
        End Get
    End Property

    Public ReadOnly Property PAYLinqTransId() As String Implements IIxtaLinInterface.PAYLinqTransId
        Get
            Return m_strIxtaLinID
        End Get
    End Property

    Public ReadOnly Property ProcessedAmount() As String Implements IIxtaLinInterface.ProcessedAmount
        Get
            Return m_strProcessedAmt
        End Get
    End Property

    Public ReadOnly Property TipAmt() As String Implements IIxtaLinInterface.TipAmt
        Get
            Return m_strTipAmt
        End Get
    End Property

    Public ReadOnly Property ProviderTransId() As String Implements IIxtaLinInterface.ProviderTransId
        Get
            Return m_strTransAppID
        End Get
    End Property

    Public ReadOnly Property CardNo() As String Implements IIxtaLinInterface.CardNo
        Get
            Return m_strCardNo
        End Get
    End Property

    Public ReadOnly Property TransRespCode() As String Implements IIxtaLinInterface.TransRespCode
        Get
            Return m_strTransRespCode
        End Get
    End Property

    Public ReadOnly Property TransRespMsg() As String Implements IIxtaLinInterface.TransRespMsg
        Get
            Return m_strTransRespMsg
        End Get
    End Property

    Public ReadOnly Property CardBalance() As String Implements IIxtaLinInterface.CardBalance
        Get
            Return m_strCardBalance
        End Get
    End Property

    ''' <summary>
    ''' Not part of IIxtaLinInterface, so COM callers cannot read it.
    ''' </summary>
    Public ReadOnly Property CardStatus() As CardStates
        Get
            Return m_intCardStatus
        End Get
    End Property

    Public ReadOnly Property CardTypeUsed() As String Implements IIxtaLinInterface.CardTypeUsed
        Get
            Return m_strCardUsed
        End Get
    End Property

    Public ReadOnly Property TransactionCancel() As Boolean Implements IIxtaLinInterface.TransactionCancel
        Get
            Return m_boolTransactionCancel
        End Get
    End Property

    Public ReadOnly Property CardExpDate() As String Implements IIxtaLinInterface.CardExpDate
        Get
            Return m_strCardExpDt
        End Get
    End Property

    Public ReadOnly Property CardCode() As String Implements IIxtaLinInterface.CardCode
        Get
            Return m_strCardCode
        End Get
    End Property

    Public ReadOnly Property InvoiceNumber() As String Implements IIxtaLinInterface.InvoiceNumber
        Get
            Return m_strTransInvoice
        End Get
    End Property

    Public ReadOnly Property Signature() As String Implements IIxtaLinInterface.Signature
        Get
            Return m_strSignature
        End Get
    End Property

    Public ReadOnly Property MimeType() As String Implements IIxtaLinInterface.MimeType
        Get
            Return m_strMimeType
        End Get
    End Property

    Public ReadOnly Property SigImage() As Image Implements IIxtaLinInterface.SigImage
        Get
            Return m_imgSignature
        End Get

    End Property

    Public ReadOnly Property EmvName() As String Implements IIxtaLinInterface.EmvName
        Get
            Return m_strEMVName
        End Get
    End Property

    Public ReadOnly Property EMVAid() As String Implements IIxtaLinInterface.EMVAid
        Get
            Return m_strEMVAid
        End Get
    End Property

    Public ReadOnly Property EMVTvr() As String Implements IIxtaLinInterface.EMVTvr
        Get
            Return m_strEMVTvr
        End Get
    End Property

    Public ReadOnly Property EMVTsi() As String Implements IIxtaLinInterface.EMVTsi
        Get
            Return m_strEMVTsi
        End Get
    End Property

    Public ReadOnly Property Trace() As String Implements IIxtaLinInterface.Trace
        Get
            Return m_strTrace
        End Get
    End Property

    Public ReadOnly Property Token() As String Implements IIxtaLinInterface.Token
        Get
            Return m_strToken
        End Get
    End Property

    Public ReadOnly Property TokenExp() As String Implements IIxtaLinInterface.TokenExp
        Get
            Return m_strTokenExp
        End Get
    End Property

    Public ReadOnly Property ReqTransID() As String Implements IIxtaLinInterface.ReqTransID
        Get
            Return m_strReqTransID
        End Get
    End Property

    Public ReadOnly Property CheckNumber() As String Implements IIxtaLinInterface.CheckNumber
        Get
            Return m_strCheckNumber
        End Get
    End Property

    Public ReadOnly Property MEndorse() As String Implements IIxtaLinInterface.MEndorse
        Get
            Return m_strMEndorse
        End Get
    End Property

    Public ReadOnly Property CEndorse() As String Implements IIxtaLinInterface.CEndorse
        Get
            Return m_strCEndorse
        End Get
    End Property

    Public ReadOnly Property Header() As String Implements IIxtaLinInterface.Header
        Get
            Return m_strHeader
        End Get
    End Property

    Public ReadOnly Property Footer() As String Implements IIxtaLinInterface.Footer
        Get
            Return m_strFooter
        End Get
    End Property

    Public ReadOnly Property Account() As String Implements IIxtaLinInterface.Account
        Get
            Return m_strAccount
        End Get
    End Property

    Public ReadOnly Property CustLang() As String Implements IIxtaLinInterface.CustLang
        Get
            Return m_strCustLang
        End Get
    End Property

    Public ReadOnly Property TransactionCode() As String Implements IIxtaLinInterface.TransactionCode
        Get
            Return m_strTransactionCode
        End Get
    End Property

    Public ReadOnly Property SignatureReq() As String Implements IIxtaLinInterface.SignatureReq
        Get
            Return m_strSignatureReq
        End Get
    End Property

    Public ReadOnly Property CvmResult() As String Implements IIxtaLinInterface.CvmResult
        Get
            Return m_strCvmResult
        End Get
    End Property

    Public ReadOnly Property CustomerReference() As String Implements IIxtaLinInterface.CustomerReference
        Get
            Return m_strCustomerReference
        End Get
    End Property

    Public ReadOnly Property DebitRRN() As String Implements IIxtaLinInterface.DebitRRN
        Get
            Return m_strDebitRRN
        End Get
    End Property

    Public ReadOnly Property SurCharge() As String Implements IIxtaLinInterface.SurCharge
        Get
            Return m_strSurCharge
        End Get
    End Property

#End Region

#Region "Private function"

    ''' <summary>
    ''' Prompt for credit or debit 
    ''' </summary>
    ''' <param name="boolCreditOnly"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetChargeType(ByVal boolCreditOnly As Boolean) As String
        ' Modified from pick from drop/down by popup form

        Dim oDbCrSelFrom As New frmDebitCredit_pop
        Try
            With oDbCrSelFrom
                ' The credit option is preselected and debit disabled.
                If boolCreditOnly Then
                    .opt_credit.Checked = True
                    .opt_debit.Enabled = False
                End If

                .ShowDialog()
                ' call the popup form to get select type
                Return .ChargeType
            End With
        Catch ex As Exception
            Throw ex
        Finally
            oDbCrSelFrom.Close()
            oDbCrSelFrom.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Retieve credit/debit card info from user 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RetrieveCrDBCardNo()
        Try
            ' Assigning Nothing clears every field of the structure, including those a previous
            ' swipe set. CardNum is then set to "" so the digit filter below can read its Length
            ' even when nothing was entered.
            Me.m_objCrdInfo = Nothing
            Me.m_objCrdInfo.CardNum = ""
            Dim newCardInput As New frmCardInput(False, False)
            newCardInput.ShowInTaskbar = True

            Try
                newCardInput.lbl_msg.Text = "Please swipe card into the reader or input credit card number"
                ' Swipes are parsed by CRDBCardReadComplete while the dialog is open. The handler
                ' is removed in Finally so the form's event no longer refers to this instance.
                AddHandler newCardInput.SwipeComplete, AddressOf CRDBCardReadComplete
                If newCardInput.ShowDialog = DialogResult.Cancel Then
                    Throw New ExceptionUserCancel
                End If

                ' Manual entry replaces the card number and expiry but leaves any swiped track 2
                ' data and cardholder name.
                If newCardInput.CardManualInput Then
                    m_objCrdInfo.CardNum = newCardInput.txt_card_no.Text
                    m_objCrdInfo.ExpDate = newCardInput.msk_exp_dt.Text
                End If

                Dim numstring As String = ""
                ' Keeps digits only: "1234-5678 9012" becomes "123456789012".
                For intCnt = 0 To m_objCrdInfo.CardNum.Length - 1
                    If Char.IsNumber(m_objCrdInfo.CardNum.Chars(intCnt)) Then
                        numstring &= m_objCrdInfo.CardNum.Chars(intCnt)
                    End If
                Next
                m_objCrdInfo.CardNum = numstring


            Finally
                RemoveHandler newCardInput.SwipeComplete, AddressOf CRDBCardReadComplete
                newCardInput.Close()
                newCardInput.Dispose()
            End Try
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Retieve gift/loyalty card info 
    ''' </summary>
    ''' <remarks></remarks>
    Private Function RetrieveGiftLoyaltyCardNo(ByVal strPassValue As String) As String
        Try
            ' A passed value is returned unchanged, without the digit filter applied to entered or
            ' swiped numbers.
            If String.IsNullOrEmpty(strPassValue) Then
                Me.m_objCrdInfo = Nothing
                Me.m_objCrdInfo.CardNum = ""

                Dim newCardInput As New frmCardInput(False, True)
                Try
                    newCardInput.lbl_msg.Text = "Please swipe/scan card"
                    newCardInput.ShowKeyboard = m_boolShowKeyboard
                    AddHandler newCardInput.SwipeComplete, AddressOf NONCrDbCardReadComplete

                    If newCardInput.ShowDialog = DialogResult.Cancel Then
                        Throw New ExceptionUserCancel
                    End If

                    If newCardInput.CardManualInput Then
                        m_objCrdInfo.CardNum = newCardInput.txt_card_no.Text
                    End If

                    Dim numstring As String = ""
                    For intCnt = 0 To m_objCrdInfo.CardNum.Length - 1
                        If Char.IsNumber(m_objCrdInfo.CardNum.Chars(intCnt)) Then
                            numstring &= m_objCrdInfo.CardNum.Chars(intCnt)
                        End If
                    Next

                    ' A read that leaves no digits counts as a cancel.
                    If numstring.Length > 0 Then
                        Return numstring
                    Else
                        Throw New ExceptionUserCancel
                    End If

                Finally
                    RemoveHandler newCardInput.SwipeComplete, AddressOf NONCrDbCardReadComplete

                    newCardInput.Close()
                    newCardInput.Dispose()
                End Try
            Else
                Return strPassValue
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Sub CRDBCardReadComplete(ByVal strReadData As String, ByRef boolStopRead As Boolean)
        Dim strTemp As String

        ' Reads that do not start with "%B" or ";" or do not end with "?" are ignored and leave
        ' boolStopRead unchanged.
        If strReadData.StartsWith("%B") OrElse strReadData.StartsWith(";") Then
            If strReadData.EndsWith("?") Then
                Try
                    m_boolCardRead = True
                    If strReadData.IndexOf("%B") >= 0 Then
                        ' Track 1 holds "%B", the card number, "^", the name, "^", then the expiry
                        ' as YYMM. The length IndexOf("?") - 2 assumes "%B" sits at index 0 and
                        ' ends the text just before the first "?", which closes track 1 when both
                        ' tracks are present.
                        strTemp = strReadData.Substring(strReadData.IndexOf("%B") + 2, strReadData.IndexOf("?"c) - 2)

                        Dim arrParseData() As String = strTemp.Split("^"c)

                        m_objCrdInfo.CardNum = arrParseData(0)
                        m_objCrdInfo.CardHolderName = arrParseData(1)

                        Dim strDate As String = arrParseData(2).Substring(0, 4)

                        ' YYMM from the card is stored as MMYY.
                        m_objCrdInfo.ExpDate = strDate.Substring(2, 2) & strDate.Substring(0, 2)
                        strDate = Nothing
                    End If


                    ' Track 2 runs from the first ";" to the end of the read. The trailing "?" is
                    ' stripped, and without it the track 2 data is discarded.
                    If strReadData.IndexOf(";") >= 0 Then
                        ' put in track 2 data regardless of the extraction of card and exp date
                        m_objCrdInfo.Track2Data = strReadData.Substring(strReadData.IndexOf(";"c) + 1)
                        ' if there is a '?' at the end then remove it
                        If m_objCrdInfo.Track2Data.EndsWith("?") Then
                            m_objCrdInfo.Track2Data = m_objCrdInfo.Track2Data.Remove(m_objCrdInfo.Track2Data.Length - 1, 1)
                        Else
                            m_objCrdInfo.Track2Data = ""
                        End If

                        ' Track 2 supplies the card number and expiry only when track 1 gave no
                        ' card number. The digits before "=" are the number, and the next four
                        ' characters, YYMM, become MMYY. Exit Sub still runs the Finally block.
                        If IsNothing(m_objCrdInfo.CardNum) OrElse m_objCrdInfo.CardNum.Length = 0 Then
                            If m_objCrdInfo.Track2Data.IndexOf("=") >= 0 Then
                                m_objCrdInfo.CardNum = m_objCrdInfo.Track2Data.Substring(0, m_objCrdInfo.Track2Data.IndexOf("="))
                                strTemp = m_objCrdInfo.Track2Data.Substring(m_objCrdInfo.Track2Data.IndexOf("=") + 1)
                                If strTemp.Length >= 4 Then
                                    m_objCrdInfo.ExpDate = strTemp.Substring(2, 2) & strTemp.Substring(0, 2)
                                End If
                                Exit Sub
                            End If
                        End If

                        ' if there is no card no updated yet, meaning no equal sign in track 2 data and during the check of '%B' with B as card  type, put it to cardno.
                        ' i cant think of any reason for execution if this reach, but for complete i will leave it here
                        If String.IsNullOrEmpty(m_objCrdInfo.CardNum) Then
                            m_objCrdInfo.CardNum = m_objCrdInfo.Track2Data

                        End If
                    End If


                Catch ex As Exception
                    SetExceptionResponse(ex)
                    Exit Sub
                Finally
                    ' Any read that passed the prefix and suffix checks stops reading, even if
                    ' parsing threw.
                    boolStopRead = True
                End Try
            End If
        End If

    End Sub

    Private Sub NONCrDbCardReadComplete(ByVal strReadData As String, ByRef boolStopRead As Boolean)
        Dim arrParseData As String()

        ' Takes the first "^" field after the leading "%" or ";", ending before the first "?". For
        ' a track 2 read the "=" part stays in CardNum, and the digit filter in
        ' RetrieveGiftLoyaltyCardNo keeps its digits too. GetCashierNo uses this handler for
        ' cashier cards as well.
        If strReadData.StartsWith("%") OrElse strReadData.StartsWith(";") Then
            If strReadData.EndsWith("?") Then
                Try
                    m_boolCardRead = True

                    If strReadData.IndexOf("%") >= 0 Then
                        arrParseData = strReadData.Substring(strReadData.IndexOf("%") + 1, strReadData.IndexOf("?"c) - 1).Split("^"c)
                        m_objCrdInfo.CardNum = arrParseData(0)
                    ElseIf strReadData.IndexOf(";") >= 0 Then
                        arrParseData = strReadData.Substring(strReadData.IndexOf(";") + 1, strReadData.IndexOf("?"c) - 1).Split("^"c)
                        m_objCrdInfo.CardNum = arrParseData(0)
                    End If
                Catch ex As Exception
                    SetExceptionResponse(ex)
                    Exit Sub
                Finally
                    boolStopRead = True
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Get amount to be used for transaction in dollars, currency in dollars
    ''' </summary>
    ''' <param name="decCurrentBal">Current balance of the card in dollars</param>
    ''' <param name="decInitialAmt">Initial input value in dollars</param>
    ''' <param name="boolRedeem">True for redeem, false for not redeem</param>
    ''' <param name="boolAllowCsh">True to enable cashback, false to disable cashback</param>
    ''' <returns>Amount to be used in dollars for transaction</returns>
    ''' <remarks>If Initail Amount = 0 and boolRedeem is true, cashier is allowed to enter a amount that will be redeemed. 
    ''' Otherwise, cashier will be display the amount that will be redeemed and disallow to change.  boolCash will indicate
    ''' a field where cashier can change if cash will be used for partial pay or cashier want to apply for a cash back</remarks>
    Private Function GetAmountToUse(ByVal decCurrentBal As Decimal, ByVal decInitialAmt As Decimal, ByVal boolRedeem As Boolean, ByVal boolAllowCsh As Boolean, ByVal strCardExpDate As String, ByVal boolBalanceOnly As Boolean, Optional ByVal enableFundEdit As Boolean = False, Optional ByVal enableRedeemEdit As Boolean = True, Optional ByVal amountLabel As String = "", Optional previousTransAmountLabel As String = "", Optional previousTransAmount As Double = 0.0) As Decimal
        ' Amounts here are in dollars; callers divide cents by 100 before the call and multiply
        ' the result by 100 after it. The Decimal result is converted from text box contents using
        ' the current culture, so text that is not a number throws InvalidCastException into the
        ' caller's generic handler. When enableFundEdit is set and the sale field is not blank,
        ' the sale field is returned. Otherwise the total field is returned, with a blank total
        ' counting as 0. Cancel throws ExceptionUserCancel.
        Dim oAmtForm As New frmTransAmt

        Try
            oAmtForm.txt_current_bal.Text = decCurrentBal.ToString("0.00")

            ' Balance-only view: amount fields and the Cancel button are hidden and OK is centred.
            If boolBalanceOnly Then
                oAmtForm.lbl_sale_amt.Visible = False
                oAmtForm.txt_sale_amt.Visible = False
                oAmtForm.txt_total_trans_amt.Visible = False
                oAmtForm.lbl_total_trans_amt.Visible = False
                oAmtForm.cmd_cancel.Visible = False
                oAmtForm.cmd_ok.Left = (oAmtForm.Width - oAmtForm.cmd_ok.Width) / 2
            ElseIf boolRedeem Then
                ' if initial amount is nothing, the assume this is the first action of this transaction
                ' if the card balance is less than desire amount, then desire amoutn become balance amount
                If decCurrentBal < decInitialAmt Then
                    ' Balance below the request: the sale amount and the cap both become the
                    ' balance. A balance of 25.00 with a request of 40.00 gives 25.00 for both.
                    oAmtForm.txt_sale_amt.Text = decCurrentBal.ToString("0.00")
                    oAmtForm.MaxAmtAllow = decCurrentBal
                ElseIf decInitialAmt = 0 Then
                    ' if not desired amount yet, then set desired amount
                    oAmtForm.lbl_sale_amt.Visible = False
                    ' A request of 0: the sale fields are hidden, and both the sale amount and the
                    ' cap become the full balance.
                    oAmtForm.txt_sale_amt.Visible = False
                    oAmtForm.MaxAmtAllow = decCurrentBal 'allows postpay incase the sale amount is not over the card balance
                    oAmtForm.txt_sale_amt.Text = decCurrentBal.ToString("0.00")
                Else
                    ' if the card has sufficient fund, then desired amount become redeem amount
                    oAmtForm.txt_sale_amt.Text = decInitialAmt.ToString("0.00")
                    ' The balance covers the request, so the sale amount and cap are the request.
                    ' With cash back allowed and a balance above the request, the line after this
                    ' block raises the cap to the full balance. A balance of 50.00 with a request
                    ' of 40.00 then keeps the sale at 40.00 with a cap of 50.00.
                    oAmtForm.MaxAmtAllow = decInitialAmt
                End If

                ' adjust if allow to use cash
                If boolAllowCsh And decCurrentBal > decInitialAmt Then oAmtForm.MaxAmtAllow = decCurrentBal
                oAmtForm.lbl_sale_amt.Text = "Redeem Amt"
                ' enableRedeemEdit decides whether the total field can be changed.
                oAmtForm.txt_total_trans_amt.Enabled = enableRedeemEdit
            Else
                ' Non-redeem with no previous amount is the fund layout: cap 0, no total field,
                ' and a sale field editable only with enableFundEdit.
                If previousTransAmount = 0.0 Then
                    ' if fund, then disallow cash back
                    oAmtForm.lbl_sale_amt.Text = "Fund Amt"
                    oAmtForm.txt_total_trans_amt.Visible = False
                    oAmtForm.lbl_total_trans_amt.Visible = False
                    oAmtForm.MaxAmtAllow = 0
                    oAmtForm.txt_sale_amt.Text = decInitialAmt.ToString("0.00")
                    oAmtForm.txt_sale_amt.Enabled = enableFundEdit
                ElseIf previousTransAmount <> 0.0 Then
                    ' Set new Top values
                    oAmtForm.lbl_total_trans_amt.Top = 16
                    ' With a previous amount, the total row moves to the top and the balance and
                    ' sale rows follow it, 8 pixels apart.
                    oAmtForm.txt_total_trans_amt.Top = 16
                    oAmtForm.lbl_current_bal.Top = oAmtForm.txt_total_trans_amt.Bottom + 8
                    oAmtForm.txt_current_bal.Top = oAmtForm.txt_total_trans_amt.Bottom + 8
                    oAmtForm.lbl_sale_amt.Top = oAmtForm.lbl_current_bal.Bottom + 8
                    oAmtForm.txt_sale_amt.Top = oAmtForm.lbl_current_bal.Bottom + 8
                End If
            End If

            ' Expiry and cash-back fields appear only in the layout without a previous amount. A
            ' blank expiry moves the balance and sale rows up by one label height, and the total
            ' starts equal to the sale text.
            If previousTransAmount = 0.0 Then
                If IsNothing(strCardExpDate) OrElse strCardExpDate = "" Then
                    oAmtForm.lbl_crd_exp_dt.Visible = False
                    oAmtForm.lbl_exp_dt_val.Visible = False

                    oAmtForm.lbl_current_bal.Top = oAmtForm.lbl_current_bal.Top - oAmtForm.lbl_crd_exp_dt.Height
                    oAmtForm.txt_current_bal.Top = oAmtForm.txt_current_bal.Top - oAmtForm.lbl_crd_exp_dt.Height

                    oAmtForm.lbl_sale_amt.Top = oAmtForm.lbl_sale_amt.Top - oAmtForm.lbl_crd_exp_dt.Height
                    oAmtForm.txt_sale_amt.Top = oAmtForm.txt_sale_amt.Top - oAmtForm.lbl_crd_exp_dt.Height
                Else
                    oAmtForm.lbl_exp_dt_val.Text = strCardExpDate
                End If

                If Not boolAllowCsh OrElse Not boolRedeem Then
                    oAmtForm.txt_cshbck_amt.Visible = False
                    oAmtForm.lbl_cshbck_amt.Visible = False
                End If

                oAmtForm.txt_cshbck_amt.Text = "0.00"
                oAmtForm.txt_total_trans_amt.Text = oAmtForm.txt_sale_amt.Text
            Else
                oAmtForm.lbl_crd_exp_dt.Visible = False
                oAmtForm.lbl_exp_dt_val.Visible = False
                oAmtForm.txt_cshbck_amt.Visible = False
                oAmtForm.lbl_cshbck_amt.Visible = False
                oAmtForm.txt_total_trans_amt.Enabled = False
                oAmtForm.txt_sale_amt.Enabled = True

                If amountLabel <> "" Then oAmtForm.lbl_sale_amt.Text = amountLabel
                ' With a previous amount, the total field shows it read-only and the sale field
                ' stays editable. The result then comes from the sale field when enableFundEdit is
                ' set.
                oAmtForm.txt_total_trans_amt.Text = previousTransAmount.ToString("N2")

                If (previousTransAmountLabel <> "") Then
                    oAmtForm.lbl_total_trans_amt.Text = previousTransAmountLabel
                Else
                    oAmtForm.lbl_total_trans_amt.Text = "Last Trans Amount"
                End If
            End If

            If oAmtForm.ShowDialog = DialogResult.OK Then
                If enableFundEdit AndAlso Not StringClassExtension.IsNullOrWhiteSpace(oAmtForm.txt_sale_amt.Text) Then
                    Return oAmtForm.txt_sale_amt.Text
                Else
                    If oAmtForm.txt_total_trans_amt.Text.Trim = "" Then
                        Return 0
                    Else
                        Return oAmtForm.txt_total_trans_amt.Text
                    End If
                End If
            Else
                Throw New ExceptionUserCancel
            End If
        Finally
            oAmtForm.Close()
            oAmtForm.Dispose()
        End Try

    End Function

    Private Sub ResetTransVariable()
        ' Clears the reply fields before each request. Card expiry, card code, invoice number,
        ' token, token expiry, signature image and card status are not cleared here. After a
        ' failed exchange they still hold the values of the last successful reply.
        m_boolTransactionCancel = False
        m_strIxtaLinID = String.Empty
        m_strProcessedAmt = String.Empty
        m_strTipAmt = String.Empty
        m_strTransRespCode = String.Empty
        m_strTransRespMsg = String.Empty
        m_strTransAppID = String.Empty
        m_strCardUsed = String.Empty
        m_strMerchRecpt = String.Empty
        m_strCustomerRecpt = String.Empty
        m_strCardNo = String.Empty
        m_strCardBalance = String.Empty
        m_strResponseData = String.Empty
        m_strSignature = String.Empty
        m_strMimeType = String.Empty
        m_strEMVName = String.Empty
        m_strEMVAid = String.Empty
        m_strEMVTvr = String.Empty
        m_strEMVTsi = String.Empty
        m_strTrace = String.Empty
        m_strReqTransID = String.Empty
        m_strCheckNumber = String.Empty
        m_strMEndorse = String.Empty
        m_strCEndorse = String.Empty
        m_strHeader = String.Empty
        m_strFooter = String.Empty
        m_strAccount = String.Empty
        m_strCustLang = String.Empty
        m_strTransactionCode = String.Empty
        m_strSignatureReq = String.Empty
        m_strCvmResult = String.Empty
        m_strCustomerReference = String.Empty
        m_strDebitRRN = String.Empty
        m_strSurCharge = String.Empty
    End Sub

    Private Sub SetUserCancelVar()
        ' TransactionCancel is the only way a caller can tell a cancel from an exception, since
        ' both set TransRespCode to "-1".
        m_boolTransactionCancel = True
        m_strTransRespCode = "-1"
        m_strTransRespMsg = "User cancelled"
    End Sub

    Private Sub SetExceptionResponse(ByVal ex As Exception)

        ' TransactionCancel is left as it was.
        m_strTransRespCode = "-1"
        m_strTransRespMsg = ex.Message
    End Sub

    Private Function GetCashierNo(ByVal strRegCode As String) As String
        Dim strCashierNo As String
        ' With the cashier prompt disabled, every request carries cashier "1", whatever was
        ' passed.
        If Not GlobalProperties.EnableCashierPrompt Then Return "1"

        Try
            ' A passed value is used as is. An entered or swiped one has only whitespace removed,
            ' so letters are kept.
            If String.IsNullOrEmpty(strRegCode) Then
                Dim newCardInput As New frmCardInput(False, True)
                Try
                    newCardInput.lbl_msg.Text = "Input Cashier Number"
                    newCardInput.lbl_card_no.Text = "Cashier#"

                    AddHandler newCardInput.SwipeComplete, AddressOf NONCrDbCardReadComplete

                    If newCardInput.ShowDialog = DialogResult.Cancel Then
                        Throw New ExceptionUserCancel
                    End If
                    If newCardInput.CardManualInput Then
                        strCashierNo = newCardInput.txt_card_no.Text
                    Else
                        ' A swiped cashier card arrives in m_objCrdInfo.CardNum through
                        ' NONCrDbCardReadComplete.
                        strCashierNo = Me.m_objCrdInfo.CardNum
                    End If

                    Dim numstring As String = ""
                    For intCnt = 0 To strCashierNo.Length - 1
                        If Not Char.IsWhiteSpace(strCashierNo.Chars(intCnt)) Then
                            numstring &= strCashierNo.Chars(intCnt)
                        End If
                    Next
                    Return numstring

                Finally
                    RemoveHandler newCardInput.SwipeComplete, AddressOf NONCrDbCardReadComplete

                    newCardInput.Close()
                    newCardInput.Dispose()
                End Try
            Else
                Return strRegCode
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function GetRegisterCode(ByVal strRegCode As String) As String
        Dim strFilePath As String

        If String.IsNullOrEmpty(strRegCode) Then
            ' The ini file is read with GetXMLTagValue, so its register entry is a tag and the
            ' match ignores case.
            strFilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Renvolia", "Renvolia", "Renvolia.ini")
            If File.Exists(strFilePath) Then
                Try
                    Return GetXMLTagValue(File.ReadAllText(strFilePath), "register")
                Catch ex As Exception
                    ' The register code is computed while a request's text is built, so the
                    ' SendRequest that follows clears this message again and the register goes out
                    ' empty.
                    m_strTransRespMsg = ex.Message
                End Try
            End If
            ' if file not exist or exception happens then return blank
            Return ""
        Else
            Return strRegCode
        End If
    End Function

    Private Function GetServerAddressPort() As Boolean
        Dim strFilePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Renvolia", "Renvolia", "Renvolia.ini")
        Dim strXMLSettings As String

        If File.Exists(strFilePath) Then
            Try
                strXMLSettings = File.ReadAllText(strFilePath)
                ' The host is assigned before the port is parsed. A port that fails CInt leaves
                ' the host from the file with the port already set, 32000 from the parameterless
                ' constructor.
                Me.m_PCServer.IP = GetXMLTagValue(strXMLSettings, "RenvoliaHost")
                Me.m_PCServer.Port = CInt(GetXMLTagValue(strXMLSettings, "RenvoliaPort"))
                Return True
            Catch ex As Exception
                m_strTransRespMsg = ex.Message

            End Try
        End If

        Return False
    End Function

    Public Sub UpdatePOSTrans(ByVal PAYLinqTransID As String, ByVal NewPOSTransID As Integer) Implements IIxtaLinInterface.UpdatePOSTrans
        Try
            ' SendRequest catches its own exceptions, so this handler covers only building the
            ' message.
            SendRequest("<REQUEST_TYPE>98</REQUEST_TYPE><ACTION_TYPE>23</ACTION_TYPE><REQ_TRANS_ID>" & PAYLinqTransID & "</REQ_TRANS_ID><TRANS_NO>" & NewPOSTransID.ToString & "</TRANS_NO>", Me.m_intTimeOutStdRequest)
        Catch ex As Exception
            SetExceptionResponse(ex)
        End Try
    End Sub

#End Region

End Class
