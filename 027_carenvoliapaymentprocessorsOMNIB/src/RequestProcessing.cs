/*
 * Handles one XML payment request. It parses the request and works out the transaction timeout,
 * plus the terminal's IP and port in local mode. It then either sends the request over TCP to a
 * payment terminal or publishes it as JSON through the shared PATHWAY connector and waits for a
 * reply. The parsed request and the response object live in instance fields that every step reads
 * and writes, so every outcome, errors included, comes back as a serialized response string. In
 * cloud mode the instance registers itself under its message id in
 * Program._pathwayCashierRequests, and SetCashierResponse delivers the result by replacing the
 * response and raising a flag that the sending thread polls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ca.renvolia.paymentprocessors.OMNIBridge.classes;
using static ca.renvolia.SynoRex.RenvoliaPlatform;

namespace ca.renvolia.paymentprocessors.OMNIBridge
{
    class RequestProcessing : IDisposable
    {
        public string TokenID { get; set; }
        private string _terminalIp = string.Empty;
        private int _terminalPort = 9876;

        //used in setting the ACK timeout after ENQ is sent
        private int intACKTTOMilliSec = 5 * 1000;

        private int intKeepAliveInterval = 1 * 1000;

        //Transaction timeout, taken from the TransTO value of the request
        private int intTransTOMilliSec = 120 * 1000;

        //Indicates Maximum packet legth sent by CardHolder Pinpads
        internal static int SPSI_MAX_PACKET_LEN = 1024; //1024 bytes


        private ZenbeVia.ProcessorRequestParamCrDB m_strctReq = new ZenbeVia.ProcessorRequestParamCrDB();
        private ZenbeVia.ProcessorResponseParam m_strctResp = new ZenbeVia.ProcessorResponseParam();

        /// <summary>
        /// Shared by all instances and seeded once per process with a random start between 1 and
        /// 99998. Each PATHWAY send increments it and uses the new value as its message id.
        /// </summary>
        private static long _pathwayId = new Random(Guid.NewGuid().GetHashCode()).Next(1, 99999);
        private static bool __PAIRING_REQUESTED = false;

        internal int m_intLogProc = 0;

        // Special Message Delimiters defined in 
        // SPSI_InterfaceGuide_V53_revB.doc
        internal const char __MSG_FS = (char)28; //field   (Row: FS, Hex: 1C, Dec: 28)  
        internal const char __MSG_GS = (char)29; //group   (Row: GS, Hex: 1D, Dec: 29) 
        internal const char __MSG_RS = (char)30; //record  (Row: RS, Hex: 1E, Dec: 30)

        /// <summary>
        /// Set only by SetCashierResponse and polled by the PATHWAY wait loop; the local TCP path
        /// does not read it.
        /// </summary>
        bool _responseReceived = false;

        public RequestProcessing() { }

        public void Dispose() { }

        #region <<<Process Message>>>

        /// <summary>
        /// Fills m_strctReq from the XML, resolves the timeout and terminal address, then delegates
        /// to SendRequestToRenvoliaForAndroid. Failures are turned into serialized responses by the
        /// catch blocks below rather than thrown to the caller.
        /// </summary>
        public string ProcessMessage(string request)
        {
            try
            {
                PayLTool.PayLLogger.WriteCommMsg(string.Format("RENVOLIA for Android: Received message for processing => {0}", request));

                m_strctReq.DeSerializeXMLRequest(request);
                m_strctResp.CardType = String.Empty;

                // TransTO is used as a millisecond count exactly as written, so 30000 gives a 30
                // second timeout. A value that does not parse as an int falls back to 120000.
                if (!int.TryParse(m_strctReq.TransTO, out intTransTOMilliSec))
                {
                    // If the TransTO is not a value number, choose some default value
                    intTransTOMilliSec = 120 * 1000;
                }

                // Only local mode needs a terminal address; cloud mode leaves _terminalIp and
                // _terminalPort as they are.
                if (Program._connectionType == TablePayHostLocales.LOCAL)
                {
                    IPAddress ip = null;

                    int port = 0;
                    // CompType and SerialPort are tried first as the terminal address; TerminalIp
                    // and TerminalPort are consulted only when CompType is blank.
                    if (!string.IsNullOrWhiteSpace(m_strctReq.CompType) &&
                        !string.IsNullOrWhiteSpace(m_strctReq.CompType))
                    {
                        // An address that is not a valid IP, or a port that is not an integer,
                        // ends the request with code -1 before anything is sent.
                        if (!IPAddress.TryParse(m_strctReq.CompType, out ip) || !int.TryParse(m_strctReq.SerialPort, out port))
                        {
                            m_strctResp.ResponseCode = "-1";
                            m_strctResp.Verbiage = string.Format("Invalid Terminal IP ({0}) or Port ({1})", m_strctReq.CompType, m_strctReq.SerialPort);

                            PayLTool.PayLLogger.WriteCommMsg(string.Format("RENVOLIA for Android: {0}", m_strctResp.Verbiage));
                            return m_strctResp.SerializeResponse();
                        }
                    }
                    else if (!string.IsNullOrWhiteSpace(m_strctReq.TerminalIp) &&
                        !string.IsNullOrWhiteSpace(m_strctReq.TerminalPort))
                    {
                        if (!IPAddress.TryParse(m_strctReq.TerminalIp, out ip) || !int.TryParse(m_strctReq.TerminalPort, out port))
                        {
                            m_strctResp.ResponseCode = "-1";
                            m_strctResp.Verbiage = string.Format("Invalid Terminal IP ({0}) or Port ({1})", m_strctReq.TerminalIp, m_strctReq.TerminalPort);

                            PayLTool.PayLLogger.WriteCommMsg(string.Format("RENVOLIA for Android: {0}", m_strctResp.Verbiage));
                            return m_strctResp.SerializeResponse();
                        }
                    }


                    _terminalIp = ip.ToString();
                    _terminalPort = port;
                }

                return SendRequestToRenvoliaForAndroid(request);
            }
            catch (ArgumentException ex)
            {
                PayLTool.PayLLogger.WriteCommMsg(string.Format("RENVOLIA for Android: {0}", m_strctResp.Verbiage));
                // SendRequestToRenvoliaForAndroid_Pathway throws ArgumentException when PATHWAY
                // configuration or the request's PathwayId is blank. ParamName puts the missing
                // setting's name into the returned verbiage.
                m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.TransactionNotCompleted);
                m_strctResp.Verbiage = String.Format("Required configuration information missing for transaction ({0})", ex.ParamName);

                return m_strctResp.SerializeResponse();
            }
            catch (SocketException sockEx)
            {
                // These two error codes are reported as code 200; every other socket error becomes
                // -1. Both keep the socket's message as verbiage.
                if (sockEx.ErrorCode == 10060 || sockEx.ErrorCode == 10061)
                {
                    m_strctResp.ResponseCode = "200"; // MSG_CONN_TO_SERVER_TIMEOUT
                    m_strctResp.Verbiage = sockEx.Message;
                }
                else
                {
                    m_strctResp.ResponseCode = "-1"; // MSG_RESP_FAILED_GENERAL
                    m_strctResp.Verbiage = sockEx.Message;
                }
                return m_strctResp.SerializeResponse();
            }
            catch (Exception e)
            {
                m_strctResp.ResponseCode = "-1"; // MSG_RESP_FAILED_GENERAL
                m_strctResp.Verbiage = e.Message;

                return m_strctResp.SerializeResponse();
            }

        }
        #endregion

        #region << Pathway Callbacks

        /// <summary>
        /// Receive response from the PATHWAY server
        /// Main - Set response value - Clean up from collections
        /// </summary>
        /// <param name="response"></param>
        public void SetCashierResponse(ZenbeVia.ProcessorResponseParam response)
        {
            // Replaces the whole response object, so the PATHWAY wait loop serializes exactly what
            // was delivered here; the object is stored before the flag is raised.
            m_strctResp = response;
            _responseReceived = true;
        }

        #endregion

        #region << SPSI Methods >>

        /// <summary>
        /// Reads TransTO again, straight from the ReqInfo root of the raw XML. It then routes by
        /// connection type: CLOUD goes to PATHWAY, and every other type goes to the local TCP
        /// terminal.
        /// </summary>
        private string SendRequestToRenvoliaForAndroid(string request)
        {
            try
            {
                // Get the timeout value from the ReqInfo
                System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
                doc.LoadXml(request);
                // A missing ReqInfo or TransTO element makes the indexer return null, and the
                // resulting exception is caught below, so the value set in ProcessMessage stays in
                // force.
                if (int.TryParse(doc["ReqInfo"]["TransTO"].InnerText, out int parsedTransTO)) intTransTOMilliSec = parsedTransTO;
            }
            catch (Exception)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.DEBUG, "Unable to parse TransTO from request, using default");
            }

            if (Program._connectionType == TablePayHostLocales.CLOUD)
            {
                return SendRequestToRenvoliaForAndroid_Pathway(request);
            }

            return SendRequestToRenvoliaForAndroid_Local(request);
        }

        /// <summary>
        /// Sends the request framed with a six-digit length prefix and reads back a reply framed
        /// the same way. On success it returns the terminal's raw text rather than m_strctResp;
        /// each failure path returns a serialized m_strctResp.
        /// </summary>
        private string SendRequestToRenvoliaForAndroid_Local(string request)
        {
            string response = string.Empty;

            try
            {
                using (TcpClient client = new TcpClient(_terminalIp, _terminalPort))
                {
                    // Each blocking Receive below may wait up to the full transaction timeout.
                    client.ReceiveTimeout = intTransTOMilliSec;

                    // Prepend length indicator
                    var temp = System.Text.Encoding.UTF8.GetBytes(request).ToList();
                    // The prefix is the UTF-8 byte count, not the character count, zero-padded to
                    // six digits. A 250-byte request goes out as "000250" followed by those 250
                    // bytes.
                    temp.InsertRange(0, System.Text.Encoding.UTF8.GetBytes(temp.Count.ToString().PadLeft(6, '0')));
                    client.Client.Send(temp.ToArray());

                    PayLTool.PayLLogger.WriteCommMsg("RENVOLIA for Android: Waiting for a response from the terminal...");
                    // Reading length indicator
                    int intReceivedAmount = 0;
                    var buffer = new byte[6]; // Should be always 6 wide
                    // The six header bytes may arrive in pieces, so up to five Receive calls fill
                    // the buffer at the right offset. A call returning 0 still uses up an attempt,
                    // so a closed connection ends at the short-header check.
                    int attempts = 5;
                    while (intReceivedAmount < 6 && attempts > 0)
                    {
                        intReceivedAmount += client.Client.Receive(buffer, intReceivedAmount, 6 - intReceivedAmount, SocketFlags.None);
                        attempts--;
                    }
                    if (intReceivedAmount < 6)
                    {
                        PayLTool.PayLLogger.WriteCommMsg($"RENVOLIA for Android: Failed to parse length indicator, not numeric => {System.Text.Encoding.UTF8.GetString(buffer)}");
                        m_strctResp.ResponseCode = ((int)BeldeTra.ResponseCodes.UnhandledException).ToString();
                        m_strctResp.Verbiage = "Communication error";
                        response = m_strctResp.SerializeResponse();
                        return response;
                    }

                    PayLTool.PayLLogger.WriteCommMsg($"RENVOLIA for Android: Message length indicator received => {intReceivedAmount}/{System.Text.Encoding.UTF8.GetString(buffer)}");


                    // The header must be six digits, e.g. "000512" announces 512 bytes. A negative
                    // or non-numeric header ends the exchange with an error asking the operator to
                    // check the pinpad.
                    if (!int.TryParse(System.Text.Encoding.UTF8.GetString(buffer), out int packetLength) || packetLength < 0)
                    {
                        PayLTool.PayLLogger.WriteCommMsg($"RENVOLIA for Android: Failed to parse length indicator, not numeric => {System.Text.Encoding.UTF8.GetString(buffer)}");
                        m_strctResp.ResponseCode = ((int)BeldeTra.ResponseCodes.UnhandledException).ToString();
                        m_strctResp.Verbiage = "Error parsing terminal response, verify result on pinpad";
                        response = m_strctResp.SerializeResponse();
                        return response;
                    }

                    // Each buffer is sized to the bytes still outstanding, so nothing past the
                    // message is consumed. A header of 000000 skips the loop and returns an empty
                    // string.
                    int count = 0;
                    // Reading Request String
                    while (count < packetLength)
                    {
                        buffer = new byte[packetLength - count];
                        int received = client.Client.Receive(buffer, 0, buffer.Length, SocketFlags.None);
                        if (received <= 0)
                        {
                            PayLTool.PayLLogger.WriteCommMsg($"RENVOLIA for Android: Connection closed after {count}/{packetLength} bytes of the response");
                            m_strctResp.ResponseCode = ((int)BeldeTra.ResponseCodes.UnhandledException).ToString();
                            m_strctResp.Verbiage = "Communication error";
                            response = m_strctResp.SerializeResponse();
                            return response;
                        }
                        count += received;
                        string tmpSPSIWrapped = System.Text.Encoding.UTF8.GetString(buffer, 0, received);
                        response += tmpSPSIWrapped;
                    }

                    PayLTool.PayLLogger.WriteCommMsg($"RENVOLIA for Android: Received response => {response}");
                }
            }
            catch (SocketException e)
            {
                PayLTool.PayLLogger.WriteCommMsg($"RENVOLIA for Android: SocketException => {e.ToString()}");
                if (e.ErrorCode == 10060 || e.ErrorCode == 10061) // Timeout
                {
                    // Both grouped error codes map to 314 with a fixed message; other socket
                    // errors map to UnableToConnectToService with the socket's own message.
                    m_strctResp.ResponseCode = "314";
                    m_strctResp.Verbiage = "The payment terminal is not responding";
                }
                else // Connection error
                {
                    m_strctResp.ResponseCode = ((int)BeldeTra.ResponseCodes.UnableToConnectToService).ToString();
                    m_strctResp.Verbiage = e.Message;
                }
                response = m_strctResp.SerializeResponse();
            }
            catch (FormatException e)
            {
                PayLTool.PayLLogger.WriteCommMsg($"RENVOLIA for Android: FormatException => {e.ToString()}");
                m_strctResp.ResponseCode = ((int)BeldeTra.ResponseCodes.UnhandledException).ToString();
                m_strctResp.Verbiage = "Error parsing terminal response";
                response = m_strctResp.SerializeResponse();
            }
            catch (Exception e)
            {
                PayLTool.PayLLogger.WriteCommMsg($"RENVOLIA for Android: Exception => {e.ToString()}");
                m_strctResp.ResponseCode = ((int)BeldeTra.ResponseCodes.UnhandledException).ToString();
                m_strctResp.Verbiage = e.Message;
                response = m_strctResp.SerializeResponse();
            }

            return response;
        }

        /// <summary>
        /// Publishes the request through the shared PATHWAY connector, then blocks until
        /// SetCashierResponse is called on this instance or the deadline passes. Blank connector
        /// settings or a blank PathwayId throw ArgumentException before anything is sent.
        /// </summary>
        private string SendRequestToRenvoliaForAndroid_Pathway(string request)
        {
            if (string.IsNullOrWhiteSpace(Program._pathwayConnector.ClientId))
            {
                throw new ArgumentException("Required PATHWAY configuration missing or invalid", nameof(Program._pathwayConnector.ClientId));
            }
            if (string.IsNullOrWhiteSpace(Program._pathwayConnector.LocationId))
            {
                throw new ArgumentException("Required PATHWAY configuration missing or invalid", nameof(Program._pathwayConnector.LocationId));
            }
            if (string.IsNullOrWhiteSpace(Program._pathwayConnector.RegisterId))
            {
                throw new ArgumentException("Required PATHWAY configuration missing or invalid", nameof(Program._pathwayConnector.RegisterId));
            }
            if (string.IsNullOrWhiteSpace(m_strctReq.PathwayId))
            {
                throw new ArgumentException("PATHWAY ID is required", nameof(m_strctReq.PathwayId));
            }

            // The id assigned below increments the shared _pathwayId and uses the new value. A
            // counter at 500 gives this message id 501, and the next send from any instance gets
            // 502.
            var message = new PathwayPackage();

            // Store off the Pathway message ID before sending,
            // this way we know what the transaction is for
            message.pathway.id = _pathwayId = _pathwayId + 1;
            message.pathway.service = "cashierpay";
            message.pathway.clientId = Program._pathwayConnector.ClientId;
            message.pathway.location = Program._pathwayConnector.LocationId;
            message.pathway.register = Program._pathwayConnector.RegisterId;
            message.pathway.terminal = m_strctReq.PathwayId;
            // The instance is registered under the same id that goes out in the message; the entry
            // is removed below only on timeout.
            Program._pathwayCashierRequests.Add(message.pathway.id, this);

            // Mapping of request types to actions
            Func<string, string> getActionText = requestType =>
            {
                // Action codes other than these six are sent as "unknown" rather than rejected.
                switch (requestType)
                {
                    case "00": return "purchase";
                    case "01": return "fund";
                    case "10": return "refund";
                    case "20": return "balance";
                    case "30": return "void";
                    case "33": return "activate";
                    default: return "unknown";
                }
            };

            // An amount containing a point is multiplied by 100 and truncated by the cast: "12.50"
            // becomes 1250 and "12.345" becomes 1234. An amount without a point is used as is, so
            // "1250" stays 1250. An amount that parses in neither form throws, and ProcessMessage
            // reports it as -1.
            var msgData = new
            {
                type = "credit", // The only type we send using the generic processor interface
                        card = m_strctReq.CardNumber,
                        action = getActionText(m_strctReq.Action),
                        amount = (m_strctReq.Amount.Contains(".") ? (long)(System.Decimal.Parse(m_strctReq.Amount) * 100) : Int64.Parse(m_strctReq.Amount)), // If the amount has a decimal, multiply by 100 before converting to long (to avoid precision loss)
                        invoice = m_strctReq.MessageIdentifier,
                        cashierNum = m_strctReq.CashierNumber,
                        voidOrigInvoiceNum = m_strctReq.VoidOrigInvoiceNo,
                        voidOrigTrxRefNum = m_strctReq.VoidOrigTrxRefNumber
            };

            // Both objects are round-tripped into JObject so the anonymous data object can sit as
            // a "data" property beside the package fields in one serialized message.
            JObject jsonMessage = JsonConvert.DeserializeObject<JObject>(JsonConvert.SerializeObject(message));
            jsonMessage.Add("data", JsonConvert.DeserializeObject<JObject>(JsonConvert.SerializeObject(msgData)));
            string jsonMsg = JsonConvert.SerializeObject(jsonMessage);

            PayLTool.PayLLogger.WriteCommMsg($"Sending PATHWAY message => {jsonMsg}");
            Program._pathwayConnector.SendMessage(jsonMsg);

            // The deadline stops two seconds short of the transaction timeout: the default 120000
            // ms waits 118 seconds, polling every 250 ms. A TransTO of 2000 or less gives a
            // deadline that has already passed, so there is no wait.
            DateTime timeout = DateTime.Now.AddMilliseconds(intTransTOMilliSec - 2000);

            while (!_responseReceived && DateTime.Now < timeout)
            {
                // Wait for a response
                System.Threading.Thread.Sleep(250);
            }

            // Remove it from the collection if it's a timeout
            if (!_responseReceived)
            {
                // On timeout m_strctResp gets TransactionNotCompleted and the registry entry is
                // dropped. Otherwise the object delivered by SetCashierResponse is returned as it
                // stands.
                PayLTool.PayLLogger.WriteCommMsg("Timed out waiting for PATHWAY terminal response");
                m_strctResp.ResponseCode = ((int)BeldeTra.ResponseCodes.TransactionNotCompleted).ToString();
                m_strctResp.Verbiage = "Timed out waiting for transaction result.  Verify terminal result.";
                Program._pathwayCashierRequests.Remove(message.pathway.id);
            }

            return m_strctResp.SerializeResponse();
        }

        #endregion

    }
}
