/*
 * Turns a serialized payment request into one transaction on a payment terminal reached over a
 * WebSocket, then turns the terminal's final event back into a serialized response. ProcessMessage
 * loads the request into _renvoliaRequest and picks a sale, refund, void or settlement builder by
 * action code. Each builder fills an IngenicoNUATransRequest and hands it to ProcessRequest.
 * ProcessRequest connects, sends JSON and reads messages until a completed or error event or a
 * deadline, then passes that event to ProcessResponse, which maps its fields onto
 * _renvoliaResponse. The result is always returned by WriteTransResult serializing that one shared
 * response object, whether processing succeeded or failed.
 */
using IngenicoNUA.classes;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ZenbeVia;
using BeldeTra;
using PayLTool;
using System;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;

namespace IngenicoNUA
{
    /// <summary>
    /// One instance keeps one request object and one response object across calls. ProcessMessage
    /// clears only CardType before each message, so any other response field set by an earlier
    /// message on the same instance stays unless the new path overwrites it.
    /// </summary>
    internal class RequestProcessing : IDisposable
    {
        #region Members

        /// <summary>
        /// Start and end framing characters, passed as nullable chars to the TXPackageParam built
        /// in ProcessRequest_Ping.
        /// </summary>
        private char? MSG_STX = '\u0002';
        private char? MSG_ETX = '\u0003';
        private const char FIELD_SEPARATOR = '\u001C';

        /// <summary>
        /// Shared request state. ProcessMessage fills it from the Parameters string, and the
        /// ProcessRequest_* builders read the terminal host (CompType), port (SerialPort), amount
        /// and reference numbers from it.
        /// </summary>
        private ProcessorRequestParamCrDB _renvoliaRequest = new ProcessorRequestParamCrDB();
        /// <summary>
        /// Shared result. Every path writes a response code and verbiage here, and WriteTransResult
        /// serializes it.
        /// </summary>
        private ProcessorResponseParam _renvoliaResponse = new ProcessorResponseParam();

        internal int _loggingLevel;
        private int intACKTOMiliSec = 10000;

        /// <summary>
        /// Overall transaction timeout in milliseconds. ProcessMessage replaces it with the
        /// request's TransTO, and ProcessRequest uses this value minus 2000 as its receive
        /// deadline.
        /// </summary>
        private int _transactionTimeoutInMilliseconds = 120000;

        /// <summary>
        /// Raw TCP client, used only by ProcessRequest_Ping and released by Dispose. The WebSocket
        /// path does not touch it.
        /// </summary>
        private TcpClient m_objComm = null;

        /// <summary>
        /// When true, ProcessRequest sends print_receipt as false, overriding the true set by
        /// ProcessRequest_BatchClose. Because it is static, it applies to every instance.
        /// </summary>
        public static bool DisableReceiptPrinting { get; set; }

        public static int _flowId = 0;

        /// <summary>
        /// Each read increments the static counter shared by all instances and returns the new
        /// value. The first request gets flow_id 1, the next 2, and so on. Reading the property
        /// anywhere else, even for logging, also uses up a number.
        /// </summary>
        public static int FlowId
        {
            get
            {
                return ++_flowId;
            }
        }

        /// <summary>
        /// Static currency applied to every request amount. GetCurrency sends its integer enum
        /// value, not its name.
        /// </summary>
        public static IngenicoNUATransRequest.CURRENCIES Currency { get; set; } = IngenicoNUATransRequest.CURRENCIES.USD;



        #endregion

        #region token processing properties
        public string TokenID { get; set; }

        #endregion


        /// <summary>
        /// Closes and disposes the socket under m_objComm, and only when both the client and its
        /// socket exist.
        /// </summary>
        public void Dispose()
        {
            if (m_objComm != null && m_objComm.Client != null)
            {
                m_objComm.Client.Close();
                m_objComm.Client.Dispose();
            }
        }

        #region Methods

        /// <summary>
        /// Entry point for one request. Exceptions raised while deserializing or processing are
        /// caught here and turned into a response code and verbiage before the response is
        /// serialized.
        /// </summary>
        public string ProcessMessage(string Parameters)
        {
            try
            {
                _renvoliaRequest.DeSerializeXMLRequest(Parameters);
                _renvoliaResponse.CardType = string.Empty;

                // int.TryParse writes 0 on failure, so the default has to be restored afterwards:
                // a TransTO of "abc" or an empty one gives 120000 ms, not 0. A value that parses,
                // such as "30000", is used as is and gives a 28000 ms receive deadline in
                // ProcessRequest.
                if (!int.TryParse(_renvoliaRequest.TransTO, out _transactionTimeoutInMilliseconds))
                {
                    _transactionTimeoutInMilliseconds = 120000;
                }

                // Action codes: 00 is sale and 10 is refund, each with an EBT variant that takes
                // the same path. 30 is void and 51 is settlement. Any other code yields -1, with
                // the code echoed in the verbiage.
                switch (_renvoliaRequest.Action)
                {
                    case "00":
                        if (_renvoliaRequest.IsEBT)
                        {
                            ProcessRequest_Purchase_EBT();
                        }
                        else
                        {
                            ProcessRequest_Purchase();
                        }
                        break;
                    case "10":
                        if (_renvoliaRequest.IsEBT)
                        {
                            ProcessRequest_Refund_EBT();
                        }
                        else
                        {
                            ProcessRequest_Refund();
                        }
                        break;
                    case "30":
                        ProcessRequest_Void();
                        break;
                    case "51":
                        ProcessRequest_BatchClose();
                        break;
                    default:
                        _renvoliaResponse.ResponseCode = "-1";
                        _renvoliaResponse.Verbiage = "Unsupported functionality: " + _renvoliaRequest.Action;
                        break;
                }
            }
            catch (SocketException ex)
            {
                // Two specific socket error codes are reported as response code 200. Every other
                // socket error, like any other exception, becomes -1 with the exception message as
                // the verbiage.
                if (ex.ErrorCode == 10060
                    || ex.ErrorCode == 10061)
                {
                    _renvoliaResponse.ResponseCode = "200";
                    _renvoliaResponse.Verbiage = ex.Message;
                }
                else
                {
                    _renvoliaResponse.ResponseCode = "-1";
                    _renvoliaResponse.Verbiage = ex.Message;
                }
            }
            catch (Exception ex)
            {
                _renvoliaResponse.ResponseCode = "-1";
                _renvoliaResponse.Verbiage = ex.Message;
            }

            // Reached on every path through the try, so the caller receives a serialized response
            // even after an exception.
            return WriteTransResult();
        }

        /// <summary>
        /// Casts the static Currency enum to its underlying integer, which is what the request's
        /// currency field carries.
        /// </summary>
        private int GetCurrency()
        {
            return (int)Currency;
        }

        /// <summary>
        /// Produces the lowercase enum name, so TXN_TYPES.SALE becomes "sale". The value sent to
        /// the terminal therefore depends on how the enum members are spelled.
        /// </summary>
        private string GetTxnType(IngenicoNUATransRequest.TXN_TYPES type)
        {
            return type.ToString().ToLower();
        }

        /// <summary>
        /// True only for the exact string "210". A null argument throws, because Equals is called
        /// on it.
        /// </summary>
        private bool IsPartialApproval(string status)
        {
            return status.Equals("210");
        }

        /// <summary>
        /// Treats 207, 210 and 211 as successful, and every other string, including null, as not
        /// successful.
        /// </summary>
        private bool IsTransactionSuccessful(string status)
        {
            switch (status)
            {
                case "207":
                case "210":
                case "211":
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Collapses the terminal's entry-mode text to one letter: manual modes give M, swipe modes
        /// give S, INSERT gives I, the two contactless modes give C, and anything else gives O.
        /// Matching is case-sensitive, so "swipe" in lowercase becomes O.
        /// </summary>
        private string ParseCardEntryMode(string cardEntryMode)
        {
            switch (cardEntryMode)
            {
                case "MANUAL":
                case "FALLBACK/MANUAL":
                    return "M";
                case "SWIPE":
                case "FALLBACK/SWIPE":
                    return "S";
                case "INSERT":
                    return "I";
                case "CLESS_EMV":
                case "CLESS_MSD":
                    return "C";
                default:
                    return "O";
            }
        }

        /// <summary>
        /// Blank input gives UNKNOWN. Any value starting with DEBIT in any case, for example "Debit
        /// Visa", gives DEBIT before the brand switch runs. Other values are upper-cased and
        /// matched exactly, so "Mastercard" becomes "M/C" and an unlisted brand becomes UNKNOWN.
        /// </summary>
        private string ParseCardType(string cardType)
        {
            if (string.IsNullOrWhiteSpace(cardType))
            {
                return "UNKNOWN";
            }
            else if (cardType.StartsWith("DEBIT", StringComparison.InvariantCultureIgnoreCase))
            {
                return "DEBIT";
            }

            switch (cardType.ToUpper())
            {
                case "AMEX":
                    return "AMEX";
                case "DEBIT":
                    return "DEBIT";
                case "DISCOVER":
                    return "DISCOVER";
                case "EBT":
                    return "EBT";
                case "JCB":
                    return "JCB";
                case "MASTERCARD":
                    return "M/C";
                case "VISA":
                    return "VISA";
                case "UNIONPAY":
                    return "UNIONPAY";
                default:
                    return "UNKNOWN";
            }
        }

        /// <summary>
        /// Maps a terminal error code to fixed text. For any other code the host message is used,
        /// and only when that is empty does the result name the code: "99" with no host message
        /// gives "Unknown error code 99".
        /// </summary>
        private string ParseError(string strErrorCode, string strHostMsg)
        {
            switch (strErrorCode)
            {
                case "10": return "Decline By Card Online";
                case "11": return "Communication Error";
                case "12": return "Cancelled by User";
                case "13": return "Timed out on User Input";
                case "14": return "Transaction not completed";
                case "15": return "Batch Empty";
                case "16": return "Declined by Merchant";
                case "30": return "Invalid ECR/PC Parameter";
                case "95": return "Terminal busy";
                default:
                    if (!string.IsNullOrEmpty(strHostMsg)) return strHostMsg;
                    return "Unknown error code " + strErrorCode;
            }
        }

        /// <summary>
        /// Turns a null or blank value into an empty string and passes everything else through
        /// unchanged.
        /// </summary>
        private string ParseAVMResult(string avsResult)
        {
            if (string.IsNullOrWhiteSpace(avsResult))
            {
                return string.Empty;
            }

            return avsResult;
        }

        /// <summary>
        /// Only NO_CVM, in any case, gives "0"; everything else, including an empty string, gives
        /// "2". The argument must not be null because ToUpper is called on it, which is why
        /// ProcessResponse passes cvm_type ?? "".
        /// </summary>
        private string ParseCVMResult(string cvmResult)
        {
            switch (cvmResult.ToUpper())
            {
                case "NO_CVM":
                    return "0";
                case "SIGNATURE":
                default:
                    return "2";
            }
        }

        /// <summary>
        /// "0" gives ENG, "1" gives FRA, and anything else gives an empty string.
        /// </summary>
        private string ParseLanguage(string strLanguage)
        {
            switch (strLanguage)
            {
                case "0":
                    return "ENG";
                case "1":
                    return "FRA";
                default:
                    return "";
            }
        }

        /// <summary>
        /// Returns the response code string and sets Verbiage as a side effect. A non-blank
        /// txn_status that matches one of the five listed values wins. Otherwise the raw status is
        /// parsed as a STATUSES name. Enum.Parse is case-sensitive and throws on null or on an
        /// unknown name, and ProcessResponse catches that as ProviderGenError.
        /// </summary>
        private string ParseToResponseCode(string transactionStatus, string status)
        {
            if (!string.IsNullOrWhiteSpace(transactionStatus))
            {
                switch (transactionStatus.ToUpper())
                {
                    case "APPROVED":
                        _renvoliaResponse.Verbiage = "SUCCESS";
                        return ResponseCodeUtils.GetValue(ResponseCodes.Success);
                    case "DECLINED":
                        _renvoliaResponse.Verbiage = "DECLINED";
                        return ResponseCodeUtils.GetValue(ResponseCodes.TransactionDeclined);
                    case "CARD_DECLINED":
                        _renvoliaResponse.Verbiage = "CARD DECLINED";
                        return ResponseCodeUtils.GetValue(ResponseCodes.TransactionDeclined);
                    case "MERCHANT_DECLINED":
                        _renvoliaResponse.Verbiage = "MERCHANT DECLINED";
                        return ResponseCodeUtils.GetValue(ResponseCodes.TransactionDeclined);
                    case "TO_REVERSE":
                        _renvoliaResponse.Verbiage = "DECLINED";
                        return ResponseCodeUtils.GetValue(ResponseCodes.TransactionDeclined);
                }
            }

            // Example: a blank txn_status with status "partially_approved" gives Success and the
            // verbiage "Partial Approval". Cases that assign no Verbiage, such as battery_low or
            // the cash drawer statuses, leave whatever verbiage the response already held.
            switch ((IngenicoNUATransResponse.STATUSES)Enum.Parse(typeof(IngenicoNUATransResponse.STATUSES), status))
            {
                case IngenicoNUATransResponse.STATUSES.approved:
                    _renvoliaResponse.Verbiage = "Approved";
                    return ResponseCodeUtils.GetValue(ResponseCodes.Success);
                case IngenicoNUATransResponse.STATUSES.batch_empty:
                    _renvoliaResponse.Verbiage = "Batch Empty";
                    return ResponseCodeUtils.GetValue(ResponseCodes.Success);
                case IngenicoNUATransResponse.STATUSES.battery_low:
                    return ResponseCodeUtils.GetValue(ResponseCodes.ProviderGenError);
                case IngenicoNUATransResponse.STATUSES.cancelled_by_user:
                    _renvoliaResponse.Verbiage = "Cancelled on Pinpad";
                    return ResponseCodeUtils.GetValue(ResponseCodes.CancelledByCustomerOnPinpad);
                case IngenicoNUATransResponse.STATUSES.cash_drawer_failed:
                    return ResponseCodeUtils.GetValue(ResponseCodes.ProviderGenError);
                case IngenicoNUATransResponse.STATUSES.cash_drawer_success:
                    return ResponseCodeUtils.GetValue(ResponseCodes.ProviderGenError);
                case IngenicoNUATransResponse.STATUSES.communication_error:
                    _renvoliaResponse.Verbiage = "Communication Error";
                    return ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);
                case IngenicoNUATransResponse.STATUSES.completed:
                    _renvoliaResponse.Verbiage = "Success";
                    return ResponseCodeUtils.GetValue(ResponseCodes.Success);
                case IngenicoNUATransResponse.STATUSES.declined_by_merchant:
                    _renvoliaResponse.Verbiage = "Declined";
                    return ResponseCodeUtils.GetValue(ResponseCodes.TransactionDeclined);
                case IngenicoNUATransResponse.STATUSES.decline_by_host_or_card:
                    _renvoliaResponse.Verbiage = "Declined";
                    return ResponseCodeUtils.GetValue(ResponseCodes.TransactionDeclined);
                case IngenicoNUATransResponse.STATUSES.function_not_completed:
                    _renvoliaResponse.Verbiage = "Incomplete";
                    return ResponseCodeUtils.GetValue(ResponseCodes.ProviderGenError);
                case IngenicoNUATransResponse.STATUSES.init:
                    // Internal Use Only, should not be returning this value.
                    return ResponseCodeUtils.GetValue(ResponseCodes.ProviderGenError);
                case IngenicoNUATransResponse.STATUSES.invalid_ecr_parameter:
                    _renvoliaResponse.Verbiage = "Invalid ECR Parameter";
                    return ResponseCodeUtils.GetValue(ResponseCodes.ProviderGenError);
                case
                    IngenicoNUATransResponse.STATUSES.partially_approved:
                    _renvoliaResponse.Verbiage = "Partial Approval";
                    return ResponseCodeUtils.GetValue(ResponseCodes.Success);
                // progress shares the timeout mapping, so a transaction still reported as in
                // progress is returned as a pinpad input timeout.
                case
                    IngenicoNUATransResponse.STATUSES.timeout_on_user_input:
                case
                    IngenicoNUATransResponse.STATUSES.progress:
                    _renvoliaResponse.Verbiage = "Timeout on Pinpad";
                    return ResponseCodeUtils.GetValue(ResponseCodes.TimeoutWaitingForinput);
                case IngenicoNUATransResponse.STATUSES.last_message_not_available:
                case IngenicoNUATransResponse.STATUSES.transaction_record_not_found:
                    _renvoliaResponse.Verbiage = "Transaction Not Found";
                    return ResponseCodeUtils.GetValue(ResponseCodes.TransactionNotCompleted);
                case IngenicoNUATransResponse.STATUSES.error:
                    _renvoliaResponse.Verbiage = "Error";
                    return ResponseCodeUtils.GetValue(ResponseCodes.ProviderGenError);
                default:
                    return ResponseCodeUtils.GetValue(ResponseCodes.GenericError);
            }
        }

        /// <summary>
        /// Maps the code from the terminal's error_info to a ResponseCodes member and returns that
        /// member's integer value as a string. Unlisted codes, including null, give GenericError.
        /// </summary>
        private string ParseErrorToResponseCode(string errorCode)
        {
            ResponseCodes responseCode = ResponseCodes.Success;

            switch (errorCode)
            {
                case "0":
                    responseCode = ResponseCodes.Success;
                    break;
                case "1":
                    responseCode = ResponseCodes.CommunicationError;
                    break;
                case "2":
                    responseCode = ResponseCodes.MessageFormatInvalid;
                    break;
                case "3":
                    responseCode = ResponseCodes.RequestTypeNotSuport;
                    break;
                case "4":
                    responseCode = ResponseCodes.PaymentTerminalNotResponding;
                    break;
                case "7":
                    responseCode = ResponseCodes.TerminalBusyWaitingForPreviousResponse;
                    break;
                case "8":
                    responseCode = ResponseCodes.CancelledByCustomerOnPinpad;
                    break;
                case "10":
                    responseCode = ResponseCodes.ProviderGenError;
                    break;
                case "14":
                    responseCode = ResponseCodes.ProviderGenError;
                    break;
                case "26":
                    responseCode = ResponseCodes.TransactionMissing;
                    break;
                case "30":
                    responseCode = ResponseCodes.InvalidAmount;
                    break;
                case "31":
                    responseCode = ResponseCodes.CancelNotAllowed;
                    break;
                case "32":
                    responseCode = ResponseCodes.ProviderGenError;
                    break;
                case "35":
                    responseCode = ResponseCodes.AmountInvalid;
                    break;
                case "36":
                    responseCode = ResponseCodes.TerminalParamNotSetup;
                    break;
                case "38":
                    responseCode = ResponseCodes.TimeoutWaitingForinput;
                    break;
                case "40":
                    responseCode = ResponseCodes.ProviderGenError;
                    break;
                case "41":
                    responseCode = ResponseCodes.PaymentTerminalNotResponding;
                    break;
                case "42":
                    responseCode = ResponseCodes.CancelledByCustomerOnPinpad;
                    break;
                case "43":
                    responseCode = ResponseCodes.TimeoutWaitingForinput;
                    break;
                case "48":
                    responseCode = ResponseCodes.TimeoutWaitingForinput;
                    break;
                case "52":
                    responseCode = ResponseCodes.ProcessTimeOut;
                    break;
                default:
                    responseCode = ResponseCodes.GenericError;
                    break;
            }

            return ((int)responseCode).ToString();
        }

        private void ProcessRequest(string terminalIp, int port, IngenicoNUATransRequest ingenicoRequest)
        {
            IngenicoNUATransResponse transactionResponse = null;

            string baseUrl = string.Format("ws://{0}:{1}", terminalIp, port);

            ingenicoRequest.request.header.endpoint = "/NAR/v1/transaction";
            ingenicoRequest.request.header.flow_id = FlowId.ToString();
            if (ingenicoRequest.request.resource.amount != null
                && ingenicoRequest.request.resource.amount.transaction_amount != null)
            {
                // Overwrites any currency the builder set with the static Currency. Requests
                // without an amount, such as void and settlement, are left without one.
                ingenicoRequest.request.resource.amount.transaction_amount.currency = GetCurrency();
            }

            // Overrides whatever the builder set, so the true from ProcessRequest_BatchClose
            // becomes false when DisableReceiptPrinting is on.
            ingenicoRequest.request.resource.print_receipt = !DisableReceiptPrinting;

            // Counts failed connect attempts. Failures with connRetry at 0, 1 and 2 retry after
            // 500 ms, and the fourth failure gives up, so at most four connects are tried.
            int connRetry = 0;

            while (true)
            {
                try
                {
                    // A continue inside this using disposes the socket before the next attempt, so
                    // each retry starts with a new ClientWebSocket.
                    using (ClientWebSocket connection = new ClientWebSocket())
                    {
                        connection.Options.KeepAliveInterval = TimeSpan.FromSeconds(5);
                        // Cancelled at the receive deadline set below. This is what unblocks a
                        // ReceiveAsync that is waiting on a silent terminal.
                        var cancellationToken = new CancellationTokenSource();

                        try
                        {
                            // Wait(10000) returns false after 10 s without throwing, so a slow
                            // connect is not retried; it falls through to the state check below.
                            // Only a connect that faults, which makes Wait throw, reaches the
                            // retry branch.
                            connection.ConnectAsync(new Uri(baseUrl), CancellationToken.None).Wait(10000);
                        }
                        catch (Exception ex)
                        {
                            if (connRetry < 3)
                            {
                                PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Could not connect with terminal within 5 seconds [RETRYING] ({ex.Message})");
                                if (ex.InnerException != null)
                                {
                                    PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Inner Exception {ex.InnerException.Message}");
                                }
                                Thread.Sleep(500);
                                connRetry++;
                                continue;
                            }
                            else
                            {
                                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.PaymentTerminalNotResponding);
                                _renvoliaResponse.Verbiage = $"{GetType().FullName}.ProcessRequest: Unable to communicate with payment terminal";
                                break;
                            }
                        }

                        // Reached when the connect timed out without faulting or ended in any
                        // state other than Open. This attempt is not retried, and the terminal is
                        // reported as not responding.
                        if (connection.State != WebSocketState.Open)
                        {
                            connection.Abort();
                            PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Could not connect with terminal within 5 seconds");
                            _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.PaymentTerminalNotResponding);
                            _renvoliaResponse.Verbiage = $"Terminal not responding";
                            break;
                        }

                        //remove any null and default valued fields so they do not cause errors when processing the transaction
                        string jsonRequest = JsonConvert.SerializeObject(ingenicoRequest, Formatting.None, new JsonSerializerSettings()
                        {
                            NullValueHandling = NullValueHandling.Ignore ,
                            DefaultValueHandling = DefaultValueHandling.Ignore 
                        });

                        // DefaultValueHandling.Ignore drops members equal to their type's default,
                        // not only nulls. A field holding false or 0 on a non-nullable member is
                        // therefore missing from both the logged and the sent JSON.
                        PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Request to terminal => {jsonRequest}");
                        var buffer = new ArraySegment<byte>(Encoding.UTF8.GetBytes(jsonRequest));
                        connection.SendAsync(buffer, WebSocketMessageType.Text, true, cancellationToken.Token);

                        bool isTransactionComplete = false;
                        bool transactionTimedOut = false;

                        // Both deadlines are the transaction timeout less 2000 ms, so 120000 gives
                        // 118000. Math.Max keeps CancelAfter from getting a negative value. A
                        // TransTO below 2000 therefore cancels at once and the loop below never
                        // runs, which ends in "Transaction Result not received".
                        DateTime messageTimeout = DateTime.Now.AddMilliseconds(_transactionTimeoutInMilliseconds - 2000);
                        cancellationToken.CancelAfter(Math.Max(0, _transactionTimeoutInMilliseconds - 2000));

                        // Each pass reads one whole WebSocket message. The loop ends on a
                        // completed or error event, on a message with no event, when the socket
                        // leaves the Open state, or at either deadline.
                        while (connection.State == WebSocketState.Open
                            && !isTransactionComplete
                            && DateTime.Now < messageTimeout
                            && !transactionTimedOut)
                        {
                            // Collects the fragments of one message. A message longer than the
                            // 1024-byte buffer arrives over several ReceiveAsync calls and is
                            // joined here until EndOfMessage.
                            MemoryStream messageData = new MemoryStream();

                            // Inside this loop, continue reads the next message on the same pass,
                            // while break returns to the outer loop, which re-checks completion
                            // and the deadlines. A continue inside the event switch applies to
                            // this loop. A break inside that switch only leaves the switch and
                            // then reaches the break after it.
                            while (true)
                            {
                                var responseBuffer = new byte[1024];
                                WebSocketReceiveResult result;
                                try
                                {
                                    // Blocking on .Result wraps failures in an AggregateException.
                                    // Only a failure while the token is cancelled counts as a
                                    // timeout. Any other failure, such as a WebSocketException
                                    // from a dropped connection, escapes to the outer catch, which
                                    // skips CloseAsync.
                                    result = connection.ReceiveAsync(new ArraySegment<byte>(responseBuffer), cancellationToken.Token).Result;
                                }
                                catch (AggregateException) when (cancellationToken.IsCancellationRequested)
                                {
                                    transactionTimedOut = true;
                                    break;
                                }
                                messageData.Write(responseBuffer, 0, result.Count);

                                if (result.EndOfMessage)
                                {
                                    try
                                    {
                                        string jsonResponse = Encoding.UTF8.GetString(messageData.ToArray());
                                        IngenicoNUATransResponse eventResponse = JsonConvert.DeserializeObject<IngenicoNUATransResponse>(jsonResponse);
                                        // Reset so that a message read after a continue starts
                                        // empty instead of being appended to this one.
                                        messageData = new MemoryStream();

                                        // Plain responses with status ok are not treated as
                                        // results; the result only arrives as an event. A response
                                        // whose resource is null throws here, and the catch below
                                        // logs it.
                                        if (eventResponse.response != null
                                            && eventResponse.response.resource.status.Equals("ok"))
                                        {
                                            continue;
                                        }

                                        if (eventResponse.@event != null)
                                        {
                                            string eventType = eventResponse.@event.resource.event_type;
                                            // Info, resume and suspending event types are logged
                                            // and reading continues. completed and error end the
                                            // transaction, with this event as its result. Any
                                            // other event type falls out of the switch unlogged,
                                            // and control returns to the outer loop to read the
                                            // next message.
                                            switch (eventType)
                                            {
                                                case "non_fatal_error_info":
                                                case "print_receipt":
                                                    PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Response from terminal [INFO] => {jsonResponse}");
                                                    continue;
                                                case "resume":
                                                    PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Response from terminal [RESUME] => {jsonResponse}");
                                                    continue;
                                                case "enter_last_4_digits":
                                                case "enter_moto_data":
                                                case "merchant_decision":
                                                case "update_purchase_card_data":
                                                case "update_transaction_qual_data":
                                                    PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Response from terminal [SUSPENDING] => {jsonResponse}");
                                                    continue;
                                                case "completed":
                                                    PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Response from terminal [COMPLETED] => {jsonResponse}");
                                                    transactionResponse = eventResponse;
                                                    isTransactionComplete = true;
                                                    break;
                                                case "error":
                                                    PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Response from terminal [ERROR] => {jsonResponse}");
                                                    transactionResponse = eventResponse;
                                                    isTransactionComplete = true;
                                                    break;
                                            }
                                        }
                                        else
                                        {
                                            // A message with neither an ok response nor an event
                                            // ends the loop with no result. That is later reported
                                            // as "Transaction Result not received".
                                            PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Response from terminal [ERROR] => {jsonResponse}");
                                            isTransactionComplete = true;
                                        }
                                        break;
                                    }
                                    catch (JsonSerializationException jEx)
                                    {
                                        PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Exception deserializing response => {jEx.ToString()}");
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Exception deserializing response => {ex.ToString()}");
                                        break;
                                    }
                                }
                            }
                        }

                        try
                        {
                            // Closes with CancellationToken.None, since the transaction token may
                            // already be cancelled and would cut the close short. A failed close
                            // is only logged and does not change the result.
                            connection.CloseAsync(WebSocketCloseStatus.NormalClosure, "Complete", CancellationToken.None).Wait();
                        }
                        catch (Exception ex)
                        {
                            PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Exception closing connection => {ex.ToString()}");
                        }
                    }

                    if (transactionResponse != null)
                    {
                        //We always want to attempt to process a response.
                        ProcessResponse(transactionResponse);
                    }
                    else
                    {
                        // Covers a timeout, a socket that closed early, a message with no event,
                        // or a deadline reached with no completed or error event.
                        PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: transaction response not received");
                        _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.PaymentTerminalNotResponding);
                        _renvoliaResponse.Verbiage = $"{GetType().FullName}.ProcessRequest: Transaction Result not received";
                    }
                    break;
                }
                catch (InvalidOperationException ivoEx)
                {
                    // An InvalidOperationException is only logged. The response code and verbiage
                    // keep whatever they held before this call.
                    PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Exception processing request => {ivoEx.ToString()}");
                    break;
                }
                catch (Exception ex)
                {
                    // Only an exception wrapping a WebSocketException sets the
                    // terminal-not-responding result. Other exceptions are logged and leave the
                    // response unchanged.
                    if (ex.InnerException != null
                        && ex.InnerException is WebSocketException)
                    {
                        PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: WebScoketException => {ex.ToString()}");
                        _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.PaymentTerminalNotResponding);
                        _renvoliaResponse.Verbiage = ex.InnerException.Message;
                    }
                    else
                    {
                        PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessRequest: Exception processing request => {ex.ToString()}");
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// Builds a settlement request with the caller's transaction id as the invoice.
        /// ProcessRequest replaces the true print_receipt set here with !DisableReceiptPrinting.
        /// </summary>
        private void ProcessRequest_BatchClose()
        {
            try
            {
                IngenicoNUATransRequest ingenicoRequest = new IngenicoNUATransRequest();

                // Setup Request Headers
                ingenicoRequest.request.resource.txn_type = GetTxnType(IngenicoNUATransRequest.TXN_TYPES.SETTLEMENT);
                ingenicoRequest.request.resource.invoice = _renvoliaRequest.RenvoliaTransactionId;
                ingenicoRequest.request.resource.print_receipt = true;

                // CompType carries the terminal host and SerialPort the WebSocket port. int.Parse
                // throws FormatException on a non-numeric port, and the catch turns that into -1
                // with the exception message.
                ProcessRequest(_renvoliaRequest.CompType, int.Parse(_renvoliaRequest.SerialPort), ingenicoRequest);
            }
            catch (Exception ex)
            {
                _renvoliaResponse.ResponseCode = "-1";
                _renvoliaResponse.Verbiage = ex.Message;
            }
        }

        private bool ProcessRequest_Ping()
        {
            bool isStatusOk = false;

            try
            {
                // The last argument is true only when CompType is exactly "SERIAL".
                PayLComm.PinPadTerminalComm.TXPackageParam txTempDataParam = new PayLComm.PinPadTerminalComm.TXPackageParam(
                    MSG_STX, MSG_ETX, "000010", (_renvoliaRequest.CompType == "SERIAL"));

                try
                {
                    m_objComm.SendTimeout = 1000;
                    m_objComm.Client.Send(Encoding.ASCII.GetBytes(txTempDataParam.DataToSendString));
                }
                catch
                {
                }
            }
            catch
            {
            }

            if (!isStatusOk)
            {
                _renvoliaResponse.ResponseCode = "200";
                _renvoliaResponse.Verbiage = "The payment terminal is not responding";
                return false;
            }

            return true;
        }

        private void ProcessRequest_Purchase()
        {
            try
            {
                long amount = 0;
                // The amount is parsed as a whole number. A failed parse, such as "12.50", leaves
                // amount at 0, and the sale is still sent to the terminal.
                long.TryParse(_renvoliaRequest.Amount, out amount);

                var ingenicoRequest = new IngenicoNUATransRequest();

                // Setup Request Headers
                ingenicoRequest.request.resource.txn_type = GetTxnType(IngenicoNUATransRequest.TXN_TYPES.SALE);
                ingenicoRequest.request.resource.amount = new Amount()
                {
                    transaction_amount = new TransactionAmount()
                    {
                        value = amount,
                        currency = GetCurrency()
                    }
                };
                
                ProcessRequest(_renvoliaRequest.CompType, int.Parse(_renvoliaRequest.SerialPort), ingenicoRequest);
            }
            catch (Exception ex)
            {
                _renvoliaResponse.ResponseCode = "-1";
                _renvoliaResponse.Verbiage = ex.Message;
            }
        }

        private void ProcessRequest_Purchase_EBT()
        {
            // The request has no EBT tender: the terminal reads the card and reports EBT in cust_card_type.
            ProcessRequest_Purchase();
        }

        /// <summary>
        /// Same shape as ProcessRequest_Purchase, with txn_type set to refund. Only the amount is
        /// sent; no original reference goes with it.
        /// </summary>
        private void ProcessRequest_Refund()
        {
            try
            {
                long amount = 0;
                long.TryParse(_renvoliaRequest.Amount, out amount);

                var ingenicoRequest = new IngenicoNUATransRequest();

                // Setup Request Headers
                ingenicoRequest.request.resource.txn_type = GetTxnType(IngenicoNUATransRequest.TXN_TYPES.REFUND);
                ingenicoRequest.request.resource.amount = new Amount()
                {
                    transaction_amount = new TransactionAmount()
                    {
                        value = amount,
                        currency = GetCurrency()
                    }
                };

                ProcessRequest(_renvoliaRequest.CompType, int.Parse(_renvoliaRequest.SerialPort), ingenicoRequest);
            }
            catch (Exception ex)
            {
                _renvoliaResponse.ResponseCode = "-1";
                _renvoliaResponse.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// EBT refunds take the plain refund path unchanged.
        /// </summary>
        private void ProcessRequest_Refund_EBT()
        {
            ProcessRequest_Refund();
        }

        /// <summary>
        /// A void sends the original reference number as given and no amount. A null ref_num is
        /// dropped from the JSON by NullValueHandling.Ignore.
        /// </summary>
        private void ProcessRequest_Void()
        {
            try
            {
                var ingenicoRequest = new IngenicoNUATransRequest();

                // Setup Request Headers
                ingenicoRequest.request.resource.txn_type = GetTxnType(IngenicoNUATransRequest.TXN_TYPES.VOID);
                ingenicoRequest.request.resource.ref_num = _renvoliaRequest.VoidOrigTrxRefNumber;
                ProcessRequest(_renvoliaRequest.CompType, int.Parse(_renvoliaRequest.SerialPort), ingenicoRequest);
            }
            catch (Exception ex)
            {
                _renvoliaResponse.ResponseCode = "-1";
                _renvoliaResponse.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Copies the final completed or error event onto _renvoliaResponse. ParseToResponseCode
        /// runs first for both kinds of event. For an error status, its code and verbiage are then
        /// replaced by those from error_info. Any exception while reading fields, such as a missing
        /// amount, turns the whole result into ProviderGenError with the exception text.
        /// </summary>
        private void ProcessResponse(IngenicoNUATransResponse response)
        {
            PayLLogger.WriteCommMsg("IngenicoNUA.RequestProcessing.ProcessResponse()");

            // Uses the local clock. hh with tt gives a 12-hour time, so 14:05:09 is written as
            // 02:05:09 PM.
            DateTime now = DateTime.Now;
            _renvoliaResponse.TransDate = now.ToString("MM/dd/yyyy");
            _renvoliaResponse.TransTime = now.ToString("hh:mm:ss tt");

            // Works on the already-mapped CvmResult, which ParseCVMResult limits to "0" or "2".
            // NO_CVM therefore gives False, and every other CVM type, or none at all, gives True.
            Func<string, string> getSigReqFromCVMResult = delegate (string cvmResult)
            {
                if (string.IsNullOrWhiteSpace(cvmResult))
                {
                    return "True"; // default
                }
                else
                {
                    switch (cvmResult)
                    {
                        case "0":
                        case "1":
                            return "False";
                        case "2":
                        case "3":
                        default:
                            return "True";
                    }
                }
            };
            
            // Read outside the try. ProcessRequest passes only completed or error events, so
            // @event is set on this call path.
            var resource = response.@event.resource;
            try
            {
                _renvoliaResponse.HostRespText = resource.host_response_text ?? "";
                _renvoliaResponse.ResponseCode = ParseToResponseCode(resource.txn_status, resource.status);

                // A status of error, in any case, takes the error_info branch; any other status
                // fills in the approval fields.
                if (!resource.status.Equals(IngenicoNUATransResponse.STATUSES.error.ToString(), StringComparison.InvariantCultureIgnoreCase))
                {
                    _renvoliaResponse.AuthCode = resource.host_approval_code ?? "";
                    // Exact, case-sensitive match on "partially_approved".
                    _renvoliaResponse.IsPartialApproval = resource.status == IngenicoNUATransResponse.STATUSES.partially_approved.ToString();
                    _renvoliaResponse.MerchantID = resource.merchant_id ?? "";
                    _renvoliaResponse.InvoiceNo = resource.ref_num ?? "";
                    _renvoliaResponse.TransactionReferenceNumber = resource.ref_num ?? "";
                    _renvoliaResponse.TerminalID = resource.term_id ?? "";
                    // final_amt must be present. A null amount or final_amt throws, and the catch
                    // then reports ProviderGenError even for an approved event.
                    _renvoliaResponse.ApprovedAmount = resource.amount.final_amt.value.ToString() ?? "";
                    if (resource.amount.tip != null)
                    {
                        _renvoliaResponse.Tip = resource.amount.tip.value.ToString() ?? "";
                    }

                    _renvoliaResponse.Language = "ENG";
                    _renvoliaResponse.CvmResult = ParseCVMResult(resource.cvm_type ?? "");
                    _renvoliaResponse.SignatureReq = getSigReqFromCVMResult(_renvoliaResponse.CvmResult ?? "");

                    _renvoliaResponse.CardNumber = resource.pan ?? "";
                    _renvoliaResponse.CardEntryMode = ParseCardEntryMode(resource.entry_mode ?? "");

                    // The card brand feeds CardType, while cust_card_type feeds both CardTypePT
                    // and the raw HostCardType. An EBT purchase whose cust_card_type is "EBT"
                    // yields a CardTypePT of EBT.
                    _renvoliaResponse.CardType = ParseCardType(resource.cust_card_brand);
                    _renvoliaResponse.CardTypePT = ParseCardType(resource.cust_card_type);
                    _renvoliaResponse.HostCardType = resource.cust_card_type ?? "";

                    _renvoliaResponse.EmvAid = resource.emv_aid ?? "";
                    _renvoliaResponse.EmvTvr = resource.emv_tvr ?? "";
                }
                else
                {
                    // error_info must be present on error events. If it is null, the catch reports
                    // ProviderGenError.
                    _renvoliaResponse.ResponseCode = ParseErrorToResponseCode(response.@event.resource.error_info.code);
                    _renvoliaResponse.Verbiage = response.@event.resource.error_info.text;
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteCommMsg($"IngenicoNUA.RequestProcessing.ProcessResponse: Exception {ex.ToString()}");
                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.ProviderGenError);
                _renvoliaResponse.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// True only for "00" or "01".
        /// </summary>
        private bool TransStatusIsApproved(string strStatus)
        {
            return (strStatus == "00" || strStatus == "01");
        }

        /// <summary>
        /// True for the same codes that ParseError gives fixed text for: 10 through 16, 30 and 95.
        /// </summary>
        private bool TransStatusIsNotComplete(string strStatus)
        {
            return (strStatus == "10" || strStatus == "11" || strStatus == "12" ||
                    strStatus == "13" || strStatus == "14" || strStatus == "15" ||
                    strStatus == "16" || strStatus == "30" || strStatus == "95");
        }

        /// <summary>
        /// Serializes the shared response in whatever state processing left it.
        /// </summary>
        private string WriteTransResult()
        {
            return _renvoliaResponse.SerializeResponse();
        }

        #endregion
    }
}
