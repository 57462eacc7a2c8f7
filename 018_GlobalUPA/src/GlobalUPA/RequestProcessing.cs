using System;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using GlobalUPA;
using Newtonsoft.Json;
using ZenbeVia;
using BeldeTra;
using WelbeRioTool;

namespace GlobalUPA
{
    /// <summary>
    /// Handles one terminal request per instance: the request and response structs are fields, and
    /// the TCP connection is opened by ProcessMessage and closed after the exchange or by Dispose.
    /// </summary>
    class RequestProcessing : IDisposable
    {
        const  char FIELD_SEPARATOR = '\u001C';

        internal static int    SPSI_MAX_PACKET_LEN   = 1024;
        Nullable<char> MSG_STX = '\u0002';
        Nullable<char> MSG_ETX = '\u0003';
        ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        ProcessorResponseParam m_strctResp = new ProcessorResponseParam();

        internal int m_intLogProc;
        internal int m_intTransType;
        internal TcpClient m_tcpClient;

        int intACKTOMiliSec = 10000;
        int intTransTOMiliSec = 120 * 1000;
        public string TokenID
        {
            get;
            set;
        }

        public string ProcessMessage(string Parameters)
        {
            try
            {
                m_strctReq.DeSerializeXMLRequest(Parameters);
                m_strctResp.CardType = string.Empty;

                // TransTO is the overall wait in milliseconds. If it is missing or not an integer,
                // TryParse leaves the field at zero, so the 120000 fallback must be set again
                // here.
                if (!int.TryParse(m_strctReq.TransTO, out intTransTOMiliSec))
                {
                    //Timeout out was invalid show default value for timeout.
                    intTransTOMiliSec = 120000;
                }

                try
                {
                    // The connection is opened here, before the action is checked, so even an
                    // unsupported action must reach the terminal first.
                    InitComComponent();
                }
                catch (SocketException ex)
                {
                    // Only a timeout or a refused connection gets a terminal-specific message
                    // here. Any other SocketException falls through to the action switch with no
                    // connection and is reported through the outer handlers.
                    if (ex.ErrorCode == 10060 && ex.SocketErrorCode == SocketError.TimedOut)
                    {
                        m_strctResp.ResponseCode = "200";
                        m_strctResp.Verbiage = "The payment terminal is not responding";
                        return WriteTransResult();
                    }
                    else if (ex.ErrorCode == 10061 && ex.SocketErrorCode == SocketError.ConnectionRefused)
                    {
                        m_strctResp.ResponseCode = "200";
                        m_strctResp.Verbiage = "The payment terminal actively refused the connection. Please ensure app is running.";
                        return WriteTransResult();
                    }
                    
                }

                // The action codes are the host's own: 00 sale, 10 refund, 30 void, 51 batch
                // close.
                switch (m_strctReq.Action)
                {
                    case "00":
                        ProcessPurchase();
                        break;

                    case "10":
                        ProcessRefund();
                        break;

                    case "30":
                        ProcessVoid();
                        break;

                    case "51":
                        ProcessBatchClose();
                        break;

                    default:
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = ("Unsupported functionality: " + m_strctReq.Action);
                        break;
                }
            }
            catch (SocketException ex)
            {
                // The socket error codes are compared as plain numbers. 10060 (timed out) and
                // 10061 (refused) map to response code 200, and every other socket error maps to
                // -1.
                if (ex.ErrorCode == 10060 || ex.ErrorCode == 10061)
                {
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = ex.Message;
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = ex.Message;
                }
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
            // A serialized response is always returned, even after an exception, so the caller
            // never receives a thrown error.
            return WriteTransResult();
        }

        void InitComComponent()
        {
            // SERIAL is refused. Any other CompType value is used as the host name or IP address,
            // and SerialPort is used as the TCP port number.
            if (m_strctReq.CompType == "SERIAL")
                throw new NotImplementedException();

            // The TcpClient constructor connects at once, so a timeout or refusal is raised here
            // as a SocketException.
            m_tcpClient = new TcpClient(m_strctReq.CompType, int.Parse(m_strctReq.SerialPort));
        }

        string WriteTransResult()
        {
            return m_strctResp.SerializeResponse();
        }

        void ProcessPurchase()
        {
            try
            {
                GlobalUPARequest receipt = new GlobalUPARequest();
                receipt.data.command = "Sale";
                // GlobalUPA does not like a 15 character requestId. We will use the last 12 digits.
                receipt.data.requestId = m_strctReq.RenvoliaTransactionId.Substring(m_strctReq.RenvoliaTransactionId.Length -12);
                receipt.data.EcrId = getECRID();
                receipt.data.data.transaction = new requestTransaction();
                // Amount arrives in cents. For example, 1234 becomes "12.34".
                receipt.data.data.transaction.baseAmount = (Convert.ToDecimal(m_strctReq.Amount) / 100).ToString(("0.00"), System.Globalization.CultureInfo.InvariantCulture);
                if (string.IsNullOrEmpty(m_strctReq.TipAmount) == false)
                {
                    receipt.data.data.transaction.tipAmount = (Convert.ToDecimal(m_strctReq.TipAmount) / 100).ToString(("0.00"), System.Globalization.CultureInfo.InvariantCulture);
                }

                // Tax handling on the terminal is turned off for every sale.
                receipt.data.data.transaction.disableTax = 1;

                CommSendReceive(receipt);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        void ProcessRefund()
        {
            try
            {
                // Refund uses double, unlike sale which uses decimal. The value is still formatted
                // to two places, so 500 becomes "5.00".
                double douTransAmount = Convert.ToDouble(m_strctReq.Amount) / 100;

                GlobalUPARequest receipt = new GlobalUPARequest();
                receipt.data.command = "Refund";
                receipt.data.EcrId = getECRID();
                receipt.data.requestId = m_strctReq.RenvoliaTransactionId.Substring(m_strctReq.RenvoliaTransactionId.Length - 12);

                receipt.data.data.transaction = new requestTransaction();
                // Refund sends totalAmount, while sale sends baseAmount and tipAmount.
                receipt.data.data.transaction.totalAmount = douTransAmount.ToString(("0.00"), System.Globalization.CultureInfo.InvariantCulture);

                CommSendReceive(receipt);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        void ProcessVoid()
        {
            try
            {
                GlobalUPARequest receipt = new GlobalUPARequest();
                receipt.data.command = "Void";
                receipt.data.requestId = m_strctReq.RenvoliaTransactionId.Substring(m_strctReq.RenvoliaTransactionId.Length - 12);
                receipt.data.EcrId = getECRID();

                receipt.data.data.transaction = new requestTransaction();
                // A void points to the original by the terminal's transaction number, not by the
                // request id.
                receipt.data.data.transaction.tranNo = m_strctReq.VoidOrigTrxRefNumber;

                CommSendReceive(receipt);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        void ProcessBatchClose()
        {
            try
            {
                GlobalUPARequest receipt = new GlobalUPARequest();
                receipt.data.command = "EODProcessing";
                receipt.data.requestId = m_strctReq.RenvoliaTransactionId.Substring(m_strctReq.RenvoliaTransactionId.Length - 12);
                receipt.data.EcrId = getECRID();
                // EOD has no transaction body. With data set to null, NullValueHandling.Ignore
                // leaves it out of the JSON entirely.
                receipt.data.data = null;

                CommSendReceive(receipt);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Sends one framed request and reads until the terminal sends READY or the transaction
        /// timeout passes. Each MSG with a Success or Failed result is parsed and answered with
        /// ACK. The connection is closed afterwards in both cases.
        /// </summary>
        void CommSendReceive(GlobalUPARequest request)
        {
            try
            {
                DateTime endTime;
                string response = string.Empty;
                GlobalUPAResponse parsedResponse = null;
                string json = JsonConvert.SerializeObject(request, Formatting.None, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore, FloatParseHandling = FloatParseHandling.Decimal });
                // Frame layout: the STX bytes, then the UTF-8 JSON, then the ETX bytes.
                byte[] strPacketToSend = GlobalUPAConstants.STX.Concat(Encoding.UTF8.GetBytes(json)).ToArray().Concat(GlobalUPAConstants.ETX).ToArray();

                WelbeRioLogger.WriteCommMsg(("GlobalUPA.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message sent: " + Encoding.UTF7.GetString(strPacketToSend)), m_intLogProc, (int)WelbeRioLogger.LOGLEVEL.LOG_PACKET);

                m_tcpClient.Client.Send(strPacketToSend);
                // The deadline is counted from the send, so it covers the whole exchange,
                // including any time the customer spends at the pinpad.
                endTime = DateTime.Now.AddMilliseconds(intTransTOMiliSec);
                bool isReadyReceived = false;

                // The deadline is checked between reads, and each read first waits briefly for
                // data, so a silent terminal cannot hold this loop past endTime.
                while (isReadyReceived == false && DateTime.Now <= endTime)
                {
                    // Wait up to 50 ms for data so the deadline is rechecked while the terminal is silent.
                    if (!m_tcpClient.Client.Poll(50000, SelectMode.SelectRead))
                        continue;

                    // read all the data available on the port.... 
                    // We need a memey stream for the while loop
                    // because the data output by the GlobalUPA.dll
                    // is too large to read a one iteration of the while loop
                    // 1024 (SPSI_MAX_PACKET_LEN) seems to the only packet size
                    // that won't produce errors ( System.IO.IOException ),
                    // but at times we don't receive the entrity message, with 
                    // a packet size of 1024.
                    MemoryStream memeyStream = new MemoryStream();
                    byte[] localPacketToReceive = new byte[SPSI_MAX_PACKET_LEN];
                    int DataSizeReceived = 0;

                    do
                    {
                        // Receive returns 0 when the peer closes the connection. After that the
                        // outer loop keeps reading zero bytes, with 50 ms sleeps, until the
                        // deadline.
                        DataSizeReceived = m_tcpClient.Client.Receive(localPacketToReceive);
                        memeyStream.Write(localPacketToReceive, 0, DataSizeReceived);
                    }
                    while (DataSizeReceived != 0 && m_tcpClient.Client.Available > 0);

                    // Bytes are decoded as UTF-8, and the frame checks below compare against the
                    // same decoding, so the STX and ETX tests stay consistent with each other.
                    response = response + Encoding.UTF8.GetString(memeyStream.ToArray());

                    if (memeyStream.ToArray().Count() == 0)
                    {
                        Thread.Sleep(50);
                    }

                    // Every complete frame ending in ETX is handled in turn, so frames that arrive
                    // together are split apart and a partial frame waits for the next read.
                    string strEtx = Encoding.UTF8.GetString(GlobalUPAConstants.ETX);
                    while (response.Contains(strEtx))
                    {
                        string strRemainder = response.Substring(response.IndexOf(strEtx, StringComparison.Ordinal) + strEtx.Length);
                        response = response.Substring(0, response.Length - strRemainder.Length);
                        WelbeRioLogger.WriteCommMsg(("GlobalUPA.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message received: " + response), m_intLogProc, (int)WelbeRioLogger.LOGLEVEL.LOG_PACKET);

                        try
                        {
                            // Strip the STX/ETX framing before decoding the message
                            if (response.StartsWith(Encoding.UTF8.GetString(GlobalUPAConstants.STX)))
                            {
                                response = response.Substring(Encoding.UTF8.GetString(GlobalUPAConstants.STX).Length);
                            }
                            if (response.EndsWith(strEtx))
                            {
                                response = response.Substring(0, response.Length - strEtx.Length);
                            }

                            parsedResponse = JsonConvert.DeserializeObject<GlobalUPAResponse>(response);
                            if (parsedResponse.message == "MSG")
                            {
                                // A MSG without Success or Failed is not acknowledged and changes
                                // nothing in the response.
                                if (parsedResponse.data.cmdResult.result == "Success" || parsedResponse.data.cmdResult.result == "Failed")
                                {
                                    // The result is recorded before the ACK is sent. If parsing
                                    // throws, the catch below drops the message and no ACK goes
                                    // out.
                                    ParseBankResponse(parsedResponse);

                                    var ack = new GlobalUPARequest();
                                    ack.message = "ACK";
                                    strPacketToSend = null;
                                    json = json = JsonConvert.SerializeObject(ack, Formatting.None, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore, FloatParseHandling = FloatParseHandling.Decimal });
                                    strPacketToSend = GlobalUPAConstants.STX.Concat(Encoding.UTF8.GetBytes(json)).ToArray().Concat(GlobalUPAConstants.ETX).ToArray();

                                    WelbeRioLogger.WriteCommMsg(("GlobalUPA.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message sent: " + Encoding.UTF7.GetString(strPacketToSend)), m_intLogProc, (int)WelbeRioLogger.LOGLEVEL.LOG_PACKET);

                                    m_tcpClient.Client.Send(strPacketToSend);
                                }
                            }
                            else if (parsedResponse.message == "ACK")
                            {
                                //We don't do anything in the case of an ACK Response.
                                parsedResponse = null;
                                // This clearing is superseded by the reset after the try
                                // block, which runs for every decoded frame.
                                response = string.Empty;
                            }
                            else if (parsedResponse.message == "READY")
                            {
                                isReadyReceived = true;
                                // Leaves the frame loop, and the read loop then ends. READY is the only way an exchange counts
                                // as finished; a result without READY still ends as a timeout
                                // below.
                                break;
                            }
                        }
                        catch (Exception)
                        {
                            // Messages that cannot be decoded are ignored; keep waiting.
                        }
                        // After every complete frame, whether it was handled or not, the buffer
                        // keeps only what followed it, so the next frame starts clean.
                        response = strRemainder;
                    }
                }

                m_tcpClient.Close();

                // This overwrites any result code already set from a MSG, so a completed
                // transaction still reports a timeout if READY never arrived.
                if (isReadyReceived == false)
                {
                    m_strctResp.ResponseCode = Convert.ToInt32(ResponseCodes.ProcessTimeOut).ToString();
                    m_strctResp.Verbiage = "Communication Timeout";
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Copies the terminal reply into the response. A Failed result sets only the verbiage and
        /// code. A Success result reads host, payment and, if present, EMV data, and any of host or
        /// payment being null throws to the caller.
        /// </summary>
        void ParseBankResponse(GlobalUPAResponse response)
        {
            try
            {
                
                if (response != null)
                {
                    if (response.data.cmdResult.result == "Failed")
                    {
                        m_strctResp.Verbiage = response.data.cmdResult.errorMessage;
                        parseResponseCode(response.data.cmdResult.errorCode);
                        return;
                    }

                    m_strctResp.Verbiage = response.data.data.host.responseText;
                    // parseResponseCode sets ResponseCode, and a non-empty gatewayResponseCode
                    // below replaces it with the gateway's raw value.
                    parseResponseCode(response.data.data.host.responseCode);

                    DateTime date;
                    // The result of TryParseExact is ignored. On failure date stays at
                    // DateTime.MinValue, giving "01/01/0001" and "00:00".
                    DateTime.TryParseExact(response.data.data.host.respDateTime, 
                        new string[] { "MM/dd/yy h:mm tt", "MM/dd/yy hh:mm tt" }, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out date);
                    m_strctResp.TransDate = date.ToString("dd/MM/yyyy"); ;
                    m_strctResp.TransTime = date.ToString("HH:mm");

                    // ToString() on a null gatewayResponseCode throws, which aborts parsing and
                    // skips the ACK.
                    if (string.IsNullOrEmpty(response.data.data.host.gatewayResponseCode.ToString()) == false)
                        m_strctResp.ResponseCode = response.data.data.host.gatewayResponseCode.ToString();
                    if (string.IsNullOrEmpty(response.data.data.host.responseCode) == false)
                        m_strctResp.HostRespCode = response.data.data.host.responseCode;
                    if (string.IsNullOrEmpty(response.data.data.host.responseText) == false)
                        m_strctResp.HostRespText = response.data.data.host.responseText;
                    if (string.IsNullOrEmpty(response.data.data.host.IsoRespCode) == false)
                        m_strctResp.HostISOCode = response.data.data.host.IsoRespCode;
                    if (string.IsNullOrEmpty(response.data.data.host.BankRespCode) == false)
                        m_strctResp.BankResponseCode = response.data.data.host.BankRespCode;
                    // Amounts come back in units and are returned in cents. For example, "12.34"
                    // becomes "1234".
                    if (string.IsNullOrEmpty(response.data.data.host.tipAmount) == false)
                        m_strctResp.Tip = (Convert.ToDecimal(response.data.data.host.tipAmount, System.Globalization.CultureInfo.InvariantCulture) * 100).ToString("0");
                    if (string.IsNullOrEmpty(response.data.data.host.cashbackAmount) == false)
                        m_strctResp.CashBack = (Convert.ToDecimal(response.data.data.host.cashbackAmount, System.Globalization.CultureInfo.InvariantCulture) * 100).ToString("0");
                    if (string.IsNullOrEmpty(response.data.data.host.surcharge) == false)
                        m_strctResp.Surcharge = (Convert.ToDecimal(response.data.data.host.surcharge, System.Globalization.CultureInfo.InvariantCulture) * 100).ToString("0");
                    if (string.IsNullOrEmpty(response.data.data.host.totalAmount) == false)
                        m_strctResp.ApprovedAmount = (Convert.ToDecimal(response.data.data.host.totalAmount, System.Globalization.CultureInfo.InvariantCulture) * 100).ToString("0");
                    if (string.IsNullOrEmpty(response.data.data.host.totalAmount) == false)
                        m_strctResp.ApprovedAmount = (Convert.ToDecimal(response.data.data.host.totalAmount, System.Globalization.CultureInfo.InvariantCulture) * 100).ToString("0");
                    if (string.IsNullOrEmpty(response.data.data.host.referenceNumber) == false)
                        m_strctResp.TermRefNo = response.data.data.host.referenceNumber;
                    if (string.IsNullOrEmpty(response.data.data.payment.invoiceNbr) == false)
                        m_strctResp.InvoiceNo = response.data.data.payment.invoiceNbr;
                    // cardGroup and cardType must not be null, because ParseCardType calls ToUpper
                    // on both.
                    m_strctResp.CardType = ParseCardType(response.data.data.payment.cardType, response.data.data.payment.cardGroup);
                    m_strctResp.CustomerCardDescription = response.data.data.payment.cardType;
                    m_strctResp.CardNumber = response.data.data.payment.maskedPan;
                    if (string.IsNullOrEmpty(response.data.data.payment.AccountType) == false)
                        m_strctResp.Account = ParseAccount(response.data.data.payment.AccountType);
                    m_strctResp.CardEntryMode = ResolveCardEntryMode(response.data.data.payment.cardAcquisition);
                    if (string.IsNullOrEmpty(response.data.data.payment.signatureLine) == false)
                        m_strctResp.SignatureReq = (response.data.data.payment.signatureLine != "0").ToString();

                    // EMV tags are copied only when the card produced chip data. Fields with empty
                    // tags keep their earlier values.
                    if (response.data.data.EMV != null)
                    {
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv4F) == false)
                            m_strctResp.EmvAid = response.data.data.EMV.emv4F;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv50) == false)
                            m_strctResp.EMVAppLabel = response.data.data.EMV.emv50;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv5F20) == false)
                            m_strctResp.CustomerName = response.data.data.EMV.emv5F20;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv82) == false)
                            m_strctResp.EMVAIP = response.data.data.EMV.emv82;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv95) == false)
                            m_strctResp.EmvTvr = response.data.data.EMV.emv95;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv9B) == false)
                            m_strctResp.EmvTsi = response.data.data.EMV.emv9B;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv9F0D) == false)
                            m_strctResp.EMVIACDF = response.data.data.EMV.emv9F0D;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv9F0E) == false)
                            m_strctResp.EMVIACDN = response.data.data.EMV.emv9F0E;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv9F0F) == false)
                            m_strctResp.EMVIACOL = response.data.data.EMV.emv9F0F;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv9F10) == false)
                            m_strctResp.EMVIAD = response.data.data.EMV.emv9F10;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv9F26) == false)
                            m_strctResp.EMVAc = response.data.data.EMV.emv9F26;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv9F27) == false)
                            m_strctResp.EMVAcType = response.data.data.EMV.emv9F27;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv9F34) == false)
                            m_strctResp.CvmResult = response.data.data.EMV.emv9F34;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv9F36) == false)
                            m_strctResp.EMVATC = response.data.data.EMV.emv9F36;
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv5F2A) == false)
                            m_strctResp.CurrencyCode = ParseCurrencyCode(response.data.data.EMV.emv5F2A);
                        if (string.IsNullOrEmpty(response.data.data.EMV.emv5F2D) == false)
                            m_strctResp.Language = parseLanguageCode(response.data.data.EMV.emv5F2D);
                    }

                    m_strctResp.AuthCode = response.data.data.host.approvalCode;
                    m_strctResp.SequenceNumber = response.data.data.host.tranNo;
                    m_strctResp.TransactionReferenceNumber = response.data.data.host.tranNo;
                }
            }
            catch
            {
                throw;
            }
        }

        private string ParseCardType(string strTransCardType, string cardGroup)
        {
            // A DEBIT card group takes precedence over the brand, so a Visa debit card is reported
            // as DEBIT.
            if (cardGroup.ToUpper() == "DEBIT")
                return "DEBIT";

            switch (strTransCardType.ToUpper())
            {
                case "INTERAC":
                case "DEBIT":
                    return "DEBIT";
                case "VISA":
                    return "VISA";
                case "MASTERCARD":
                case "MAESTRO":
                    return "M/C";
                case "AMEX":
                case "AMERICAN EXPRESS":
                    return "AMEX";
                case "DINERS":
                    return "DINERS";
                case "DISCOVER":
                    return "DISCOVER";
                case "JCB":
                    return "JCB";
                case "UNIONPAY":
                    return "UNIONPAY";
                default:
                    return "UNKNOWN";
            }

        }

        private string ParseAccount(string AccountType)
        {
            // Matches English, French and Spanish labels: chequing gives 2, savings gives 1, and
            // anything else gives 0.
            switch (AccountType.ToUpper())
            {
                case "CHEQUING":
                case "CHÈQUE":
                    return "2";
                case "SAVINGS":
                case "ÉPARGNES":
                case "AHORROS":
                    return "1";
                default:
                    //Default
                    return "0";
            }
        }

        /// <summary>
        /// Maps a terminal or host code to a ResponseCodes value and stores it in ResponseCode.
        /// Unlisted codes replace the verbiage with the raw code and give GenericError.
        /// </summary>
        private void parseResponseCode(string code)
        {
            // The default is Success, but every path of the switch assigns a value, so this
            // starting value is never what gets returned.
            ResponseCodes iReturn = ResponseCodes.Success;

            switch (code)
            {
                case "00":
                    iReturn = ResponseCodes.Success;
                    break;
                case "APP000": // An unrecognized message was received by the UPA Controller.
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "APP001": // The user canceled out of the transaction or payment application by pressing the Cancel key on the Pinpad.
                    iReturn = ResponseCodes.CancelledByCustomerOnPinpad;
                    break;
                case "APP002": // The user did not respond to an input prompt by the timeout value specified on the POS message.
                    iReturn = ResponseCodes.ProcessTimeOut;
                    break;
                case "APP003": // One or more of the optional fields of a POS message are not valid. For example, if both the authCapture and ISOCurrencyCode flags are specified, this error is returned since ISOCurrencyCode is an invalid field for authCaptureonly.
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "APP005": // The POS messages field or the host message field does not have a valid value.
                    iReturn = ResponseCodes.RequestTypeNotSuport;
                    break;
                case "APP006": // The payment application does not accept a transaction or card that was attempted.
                    iReturn = ResponseCodes.TransactionNotAllowed;
                    break;
                case "APP007": // The user canceled out of the transaction with the Cancel key on the Pinpad or an error message displayed on the UPA.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "APP009": // The UPA Controller received a message before it has returned a response to a previously received message.
                    iReturn = ResponseCodes.TerminalBusyWaitingForPreviousResponse;
                    break;
                case "APP010": // A general upa exception has occurred that the application was unable to handle.
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "APP011": //UPA is already engaged processing an EMV transaction. Contactless transactions must be canceled before starting a new EMV transaction.
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "AUTHCOMP003": //This field is required for certain types of messages. This error is returned when such a message is received without the required field or when the value for the field contains an illegal value or is beyond the legal extents for that value.
                    iReturn = ResponseCodes.AmountInvalid;
                    break;
                case "BAL001": // Balance inquiry is not supported on this host or on this card.
                    iReturn = ResponseCodes.NotAvailable;
                    break;
                case "BATCH001": //No terminal with an open batch
                    iReturn = ResponseCodes.NoTerminalWithOpenBatch;
                    break;
                case "BATCH002": //No terminal with an open batch
                    iReturn = ResponseCodes.NoTerminalWithOpenBatch;
                    break;
                case "CARD002": // The card has been administratively blocked as no payment or loads for an extended period of time.
                    iReturn = ResponseCodes.CardBlocked;
                    break;
                case "CARD003": // A card that is recognized as not belonging to your program.
                    iReturn = ResponseCodes.InvalidProgram;
                    break;
                case "CARD004": // A card that is expired.
                    iReturn = ResponseCodes.CardIsNotValid;
                    break;
                case "CARD005": // A card that has not yet been activated.
                    iReturn = ResponseCodes.CardIsNotValid;
                    break;
                case "CARD006": // A card number was not obtained from the stripe or keyed and a stripe was not presented within the time specified by the Host configuration options.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "CARD007": // An invalid card number has been entered.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "CARD009": // This error is injected when in Test mode and an ABORT sub command is sent.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "CARD011": // An invalid card number has been entered. This error message specifically occurs when the host returns a response that the account number is not recognized.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "COF001": // The Host did not provide a proper reference number for this transaction
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "COF002": // The host returned that the original transaction did not exist
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "COF003": // The host returned that the original transaction did not exist
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "COF004": // One or more fields sent to host did not have expected values.
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "CPC001": //AC01 : Taken from the Host
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "CPC002": //AC02 : Taken from the Host
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "DL001": //Error note : Please note the Application will set this error code and the Application determines which Error Code to send back
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "DWNLD001": //INTERNET DOWNLOAD ERROR!
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "DWNLD002": //INTERNET DOWNLOAD ERROR!
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "ENC001":
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "ENC002":
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "ENC003": //Key Injection Server unable to produce Initial Key Set.
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "EOD003": //Could not process EOD
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "ERR000": //Unknown error received from Partner Gateway
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "ERR002": // Does not have a SCA ID or HOST ID of a valid value.
                    iReturn = ResponseCodes.RequestTypeNotSuport;
                    break;
                case "ERR003": //The AMT Required field is blank
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "ERR004": //The AMT Unauthorized field is blank
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "ERR005": //The POSType field is blank
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "ERR006": //The POSType field is not valid
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "ERR008": //The Session Token is blank
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "ERR009": //The Session Token is incorrect
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "ERR010": //The Request Type is blank
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "ERR011": //The Request Type is not valid
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "ERR012": //The Request Type is not supported
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "ERR013": //The Request Type is not supported for the APIs Request Type
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "ERR014": //The amount is blank
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "ERR015": //The amount is invalid, must be greater than 0
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "ERR017": //A fatal error occurred during the authorization with the Host
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "ERR21": //Need something other than partner gateway error
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "FILE001": // FILE CORRUPT!
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "FILE002": // FILE CORRUPT!
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "FILE003": // FILE CORRUPT!
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "HOST001": //Expected when the application gets a 'null' from the Hosting Service
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "HOST002": //Location was null when building the authorization activation
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "LDG001": //General amount error.
                    iReturn = ResponseCodes.AmountInvalid;
                    break;
                case "MKT001": //Perform Sale
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "MKT002": //Get Balance
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "PARM001": // An unrecognized message was received by the UPA Controller.	
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "PARM003":
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "PARM004":
                    iReturn = ResponseCodes.MessageFormatInvalid;
                    break;
                case "PIN001": // Key Injection Server unable to produce Initial Key Set.			
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "SAF001": // Refund has been stored as SAF, but is declined by the host. The transaction is removed from the SAF database
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "SAF002": // Refund has been stored as SAF, but is declined by the host. The Transaction will be flagged as an issue and sent to the issue report when a manual or auto report is requested.
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "SAF003": // Refund has been stored as SAF.
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "SAF004": // A SAF (Stored and Forwarded) transaction was declined. Please verify if the amount was properly charged against the card, or manually process the transaction as a sale.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "SALE001": // The user canceled out of the transaction with the Cancel key on the Pinpad or an error message displayed on the UPA.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "SALE002": // An invalid time in day parameter was passed into the database.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "SALE003": // An invalid card number has been entered. This error message specifically occurs when the card fails a LUHN check.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "SALE004": // The card has been administratively blocked as no payment or loads for an extended period of time.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "SALE005": // An invalid card entry has been detected.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "SALE006": // The transaction was sent, but no response was received from the host.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "SALE007": // A Stored and Forwarded transaction was declined at the host.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "SALE008": // The host was down and host provided instructions to decline the transaction..
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "SALE009": // The Terminal has been administratively disabled.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                case "SALE013"://An invalid card number has been entered.
                    iReturn = ResponseCodes.TransactionCancelled;
                    break;
                /*
                 * Tip values appear to be worthless in the context of our usage.
                 * They are kept because they are specified as error codes - 
                 * but we should never receive them.
                 * */
                case "TIP001": // Cannot tip a prepaid transaction - Does not meet criteria for cash back
                    iReturn = ResponseCodes.NotAllowed;
                    break;
                case "TIP002": // Host not found
                    iReturn = ResponseCodes.NotAvailable;
                    break;
                case "TIP003": // Tip not allowed on this card type
                    iReturn = ResponseCodes.NotAllowed;
                    break;
                case "TRAN001": // The transaction specified does not exist in the database.		
                    iReturn = ResponseCodes.TransactionMissing;
                    break;
                case "TRAN002": // The user declined to sign off on the transaction.
                    iReturn = ResponseCodes.TransactionDeclined;
                    break;
                case "TRAN003": // The transaction has already been settled, cannot be cancled.		
                    iReturn = ResponseCodes.CancelNotAllowed;
                    break;
                case "TRAN004": // The transaction cannot be processed against this card number (class type, processing restrictions, etc).		
                    iReturn = ResponseCodes.CardNotSupported;
                    break;
                case "TRAN005": // An unknown error has been encountered.		
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "TZ001": // WARNING TIMEZONE OUT OF SYNC!
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "UD001": // The file download failed due to an error. Please check the URL and verify if the information is correct.
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "UD002": // The file download failed, since no file was provided with the update.
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "UD003": // The file is incorrect and not in the proper .JAR file format..
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "UD004": // The host you are attempting to connect to is currently unavailable.
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "UD005": // The file you are attempting to download was not on the proper host, and failed security tests..
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "UD006": // The file you are attempting to download was not on the proper host, and failed security tests..
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "UD007": // The file you are attempting to download was not on the proper host, and failed security tests..
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "VOID001": // The user canceled out of the transaction with the Cancel key on the Pinpad or an error message displayed on the UPA.
                    iReturn = ResponseCodes.CancelNotAllowed;
                    break;
                case "VOID002": // The transaction has already been settled or cannot be processed by the host. 
                    iReturn = ResponseCodes.TransactionDeclined;
                    break;
                case "VOID003": // The resend reversal has exceeded the maximum number of retries allowed and is no longer resent.
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                case "VOID004": // An invalid card entry has been detected.  Please swipe card.
                    iReturn = ResponseCodes.ProviderGenError;
                    break;
                default:
                    m_strctResp.Verbiage = ("Unknown response code received (code " + code + ")");
                    iReturn = ResponseCodes.GenericError;
                    break;
            }

            //parse the int value into a string        
            m_strctResp.ResponseCode = Convert.ToInt32(iReturn).ToString();
        }

        /// <summary>
        /// The numeric currency code from EMV tag 5F2A is converted through ISOCurrencyCodeLookup.
        /// </summary>
        private string ParseCurrencyCode(string currencyNumber)
        {
            return new ISOCurrencyCodeLookup().FindCodeFromString(currencyNumber);
        }

        private string parseLanguageCode(string LanguageCode)
        {
            // Card's Language (FRA or ENG)
            switch (LanguageCode)
            {
                case "6672":
                    return "FRA";
                case "656E":
                    return "ENG";
                default:
                    return string.Empty;
            }
        }

        private string ResolveCardEntryMode(string strMsgData)
        {
            // Keyed, scanned and unknown-source entries all count as manual (M). Any unlisted
            // value gives O.
            switch (strMsgData)
            {
                case "NONE":
                case "MANUAL":
                case "SCAN":
                    return "M";
                case "SWIPE":
                    return "S";
                case "INSERT":
                    return "I";
                case "TAP":
                    return "C";
                default:
                    return "O";
            }
        }

        /// <summary>
        /// The ECR id is taken from OrigTransId. For example, a 15-character id keeps its last 12
        /// characters. An empty id gives "1".
        /// </summary>
        private string getECRID()
        {
            //Defaults to a single character; otherwise the last 12 characters of the original transaction id are used.
            string ecrId = "1";
            if (string.IsNullOrEmpty(m_strctReq.OrigTransId) == false)
            {
                if (m_strctReq.OrigTransId.Length <= 12)
                {
                    ecrId = m_strctReq.OrigTransId;
                }
                else
                {
                    ecrId = m_strctReq.OrigTransId.Substring(m_strctReq.OrigTransId.Length - 12);
                }
            }
            return ecrId;
        }

        /// <summary>
        /// Safe to call after CommSendReceive has already closed the client, because the field is
        /// only nulled here.
        /// </summary>
        public void Dispose()
        {
            if (m_tcpClient != null)
            {
                m_tcpClient.Close();
                m_tcpClient = null;
            }
        }
    }
}
