using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using System.Text;
using BeldeTra;
using ZenbeVia;
using PayLTool;
using PayLComm;
using TetraV2.classes;
using System.Net.WebSockets;
using System.Threading.Tasks;
using System.Linq;
using Newtonsoft.Json;

namespace TetraV2
{
    class RequestProcessor : IDisposable
    {
        private const char FIELD_SEPARATOR = (char)(28);

        private Nullable<char> MSG_STX = (char)2;
        private Nullable<char> MSG_ETX = (char)3;

        private ProcessorRequestParamCrDB _renvoliaRequest = new ProcessorRequestParamCrDB();
        private ProcessorResponseParam _renvoliaResponse = new ProcessorResponseParam();

        private string _ipAddress = string.Empty;

        private TcpClient m_objComm = null;

        int intACKTOMiliSec = 10000;
        private int _transactionTimeoutInMilliseconds = 120000;
        internal int _loggingLevel = 0;
        private static Dictionary<string, string> _lastTransTracker = new Dictionary<string, string>();

        public string TokenID { get; set; }

        #region IDisposable

        public void Dispose()
        {
            if (m_objComm != null && m_objComm.Client != null)
            {
                m_objComm.Client.Close();
                m_objComm.Client.Dispose();
            }
        }
        #endregion

        #region Message Processing
        public string ProcessMessage(string Parameters)
        {
            try
            {
                _renvoliaRequest.DeSerializeXMLRequest(Parameters);
                _renvoliaResponse.CardType = string.Empty;

                if (!int.TryParse(_renvoliaRequest.TransTO, out _transactionTimeoutInMilliseconds))
                {
                    _transactionTimeoutInMilliseconds = 120000;
                }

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
                        _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.TransactionNotSupported);
                        _renvoliaResponse.Verbiage = "Unsupported functionality: " + _renvoliaRequest.Action;
                        break;
                }
            }
            catch (SocketException sockEx)
            {
                if (sockEx.ErrorCode == 10060 || sockEx.ErrorCode == 10061)
                {
                    _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.TransactionCancelled);
                    _renvoliaResponse.Verbiage = sockEx.Message;
                }
                else
                {
                    _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);
                    _renvoliaResponse.Verbiage = sockEx.Message;
                }
            }
            catch (Exception ex)
            {
                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);
                _renvoliaResponse.Verbiage = ex.Message;
            }

            _renvoliaResponse.RenvoliaResponseCode = _renvoliaResponse.ResponseCode;

            return WriteTransResult();
        }

        #endregion

        #region Payment Processing

        private bool IsPartialApproval(string status)
        {
            return status.Equals("210");
        }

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

        private string ParseCardEntryMode(string cardEntryMode)
        {
            var entryMode = (TetraWSTSICashierTransResponse.CARDENTRYMODES)Enum.Parse(typeof(TetraWSTSICashierTransResponse.CARDENTRYMODES), cardEntryMode);
            switch (entryMode)
            {
                case TetraWSTSICashierTransResponse.CARDENTRYMODES.card_not_present_manual:
                case TetraWSTSICashierTransResponse.CARDENTRYMODES.chip_fallback_to_manual:
                case TetraWSTSICashierTransResponse.CARDENTRYMODES.manual_entry:
                    return "M";

                case TetraWSTSICashierTransResponse.CARDENTRYMODES.chip_fallback_to_swipe:
                case TetraWSTSICashierTransResponse.CARDENTRYMODES.magnetic_strip:
                    return "S";

                case TetraWSTSICashierTransResponse.CARDENTRYMODES.insert:
                    return "I";

                case TetraWSTSICashierTransResponse.CARDENTRYMODES.tap:
                    return "C";

                default:
                    return "O";
            }
        }

        private string ParseCardType(string cardType)
        {
            if (string.IsNullOrWhiteSpace(cardType))
            {
                return "UNKNOWN";
            }

            var ct = (TetraWSTSICashierTransResponse.CARDTYPES)Enum.Parse(typeof(TetraWSTSICashierTransResponse.CARDTYPES), cardType);

            switch (ct)
            {
                case TetraWSTSICashierTransResponse.CARDTYPES.amex:
                    return "AMEX";

                case TetraWSTSICashierTransResponse.CARDTYPES.cash:
                    return "CASH";

                case TetraWSTSICashierTransResponse.CARDTYPES.debit:
                    return "DEBIT";

                case TetraWSTSICashierTransResponse.CARDTYPES.dinerclub:
                    return "DINERS";

                case TetraWSTSICashierTransResponse.CARDTYPES.discover:
                    return "DISCOVER";

                case TetraWSTSICashierTransResponse.CARDTYPES.ebt_cash_benifit:
                    return "EBTCASH";

                case TetraWSTSICashierTransResponse.CARDTYPES.ebt_food_stamp:
                    return "EBTFOODSTAMP";

                case TetraWSTSICashierTransResponse.CARDTYPES.gift:
                    return "GIFT";

                case TetraWSTSICashierTransResponse.CARDTYPES.jcb:
                    return "JCB";

                case TetraWSTSICashierTransResponse.CARDTYPES.mastercard:
                    return "M/C";

                case TetraWSTSICashierTransResponse.CARDTYPES.other_credit:
                    return "UNKNOWN";

                case TetraWSTSICashierTransResponse.CARDTYPES.paypal:
                    return "UNKNOWN";

                case TetraWSTSICashierTransResponse.CARDTYPES.unionpay:
                    return "UNIONPAY";

                case TetraWSTSICashierTransResponse.CARDTYPES.visa:
                    return "VISA";

                default:
                    return "UNKNOWN";
            }

        }

        private void ParseError(TetraWSTSICashierTransResponse response)
        {
            if (response.@event.Resource.error_info == null) return;

            var err = response.@event.Resource.error_info;

            _renvoliaResponse.Verbiage = string.Format("Terminal error: Code {0}, Ext Code {1}, Facility {2}, Text {3}", 
                err.code, err.code_extended, err.facility, err.text);
        }

        private string ParseAVMResult(string avsResult)
        {
            if (string.IsNullOrWhiteSpace(avsResult))
            {
                return string.Empty;
            }

            return avsResult;
        }

        private string ParseCVMResult(string cvmResult)
        {
            if (string.IsNullOrWhiteSpace(cvmResult))
            {
                return string.Empty;
            }

            return cvmResult;
        }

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

        private string ParseStatusCode(string status)
        {
            try
            {
                var result = (TetraWSTSICashierTransResponse.STATUSES)Enum.Parse(typeof(TetraWSTSICashierTransResponse.STATUSES), status);

                switch (result)
                {
                    case TetraWSTSICashierTransResponse.STATUSES.approved:
                        _renvoliaResponse.Verbiage = "Approved";
                        return ResponseCodeUtils.GetValue(ResponseCodes.Success);

                    case TetraWSTSICashierTransResponse.STATUSES.batch_empty:
                        _renvoliaResponse.Verbiage = "Batch Empty";
                        return ResponseCodeUtils.GetValue(ResponseCodes.Success);

                    case TetraWSTSICashierTransResponse.STATUSES.battery_low:
                        _renvoliaResponse.Verbiage = "Battery low";
                        return ResponseCodeUtils.GetValue(ResponseCodes.ProviderGenError);

                    case TetraWSTSICashierTransResponse.STATUSES.cancelled_by_user:
                        _renvoliaResponse.Verbiage = "Cancelled on Pinpad";
                        return ResponseCodeUtils.GetValue(ResponseCodes.CancelledByCustomerOnPinpad);

                    case TetraWSTSICashierTransResponse.STATUSES.cash_drawer_failed:
                        _renvoliaResponse.Verbiage = "Cash drawer failed";
                        return ResponseCodeUtils.GetValue(ResponseCodes.ProviderGenError);

                    case TetraWSTSICashierTransResponse.STATUSES.cash_drawer_success:
                        _renvoliaResponse.Verbiage = "Cash drawer success";
                        return ResponseCodeUtils.GetValue(ResponseCodes.Success);

                    case TetraWSTSICashierTransResponse.STATUSES.communication_error:
                        _renvoliaResponse.Verbiage = "Communication Error";
                        return ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);

                    case TetraWSTSICashierTransResponse.STATUSES.completed:
                        _renvoliaResponse.Verbiage = "Success";
                        return ResponseCodeUtils.GetValue(ResponseCodes.Success);

                    case TetraWSTSICashierTransResponse.STATUSES.declined_by_merchant:
                        _renvoliaResponse.Verbiage = "Declined";
                        return ResponseCodeUtils.GetValue(ResponseCodes.TransactionDeclined);

                    case TetraWSTSICashierTransResponse.STATUSES.decline_by_host_or_card:
                        _renvoliaResponse.Verbiage = "Declined";
                        return ResponseCodeUtils.GetValue(ResponseCodes.TransactionDeclined);

                    case TetraWSTSICashierTransResponse.STATUSES.error:
                        _renvoliaResponse.Verbiage = "Terminal error";
                        return ResponseCodeUtils.GetValue(ResponseCodes.ProviderGenError);

                    case TetraWSTSICashierTransResponse.STATUSES.function_not_completed:
                        _renvoliaResponse.Verbiage = "Transaction not completed";
                        return ResponseCodeUtils.GetValue(ResponseCodes.TransactionNotCompleted);

                    case TetraWSTSICashierTransResponse.STATUSES.init:
                        _renvoliaResponse.Verbiage = "Initializing";
                        return ResponseCodeUtils.GetValue(ResponseCodes.TerminalBusyWaitingForPreviousResponse);

                    case TetraWSTSICashierTransResponse.STATUSES.invalid_ecr_parameter:
                        _renvoliaResponse.Verbiage = "Invalid ECR Parameter";
                        return ResponseCodeUtils.GetValue(ResponseCodes.ProviderGenError);

                    case TetraWSTSICashierTransResponse.STATUSES.last_message_not_available:
                        _renvoliaResponse.Verbiage = "Last message not available";
                        return ResponseCodeUtils.GetValue(ResponseCodes.NotAvailable);

                    case TetraWSTSICashierTransResponse.STATUSES.partially_approved:
                        _renvoliaResponse.Verbiage = "Partial Approval";
                        _renvoliaResponse.IsPartialApproval = true;
                        return ResponseCodeUtils.GetValue(ResponseCodes.Success);

                    case TetraWSTSICashierTransResponse.STATUSES.progress:
                        _renvoliaResponse.Verbiage = "In process";
                        return ResponseCodeUtils.GetValue(ResponseCodes.TerminalBusyWaitingForPreviousResponse);

                    case TetraWSTSICashierTransResponse.STATUSES.terminal_not_available:
                        _renvoliaResponse.Verbiage = "Terminal not available";
                        return ResponseCodeUtils.GetValue(ResponseCodes.TerminalBusyWaitingForPreviousResponse);

                    case TetraWSTSICashierTransResponse.STATUSES.timeout_on_user_input:
                        _renvoliaResponse.Verbiage = "Timeout on Pinpad";
                        return ResponseCodeUtils.GetValue(ResponseCodes.TimeoutWaitingForinput);

                    case TetraWSTSICashierTransResponse.STATUSES.transaction_record_not_found:
                        _renvoliaResponse.Verbiage = "Transaction Not Found";
                        return ResponseCodeUtils.GetValue(ResponseCodes.TransactionNotCompleted);

                    default:
                        _renvoliaResponse.Verbiage = string.Format("Unknown status from Terminal => {0}", status);
                        return ResponseCodeUtils.GetValue(ResponseCodes.GenericError);
                }
            }
            catch (Exception)
            {
                // The response from the terminal is unknown (doesn't match our enum)
                _renvoliaResponse.Verbiage = string.Format("Unknown status from Terminal => {0}", status);
                return ResponseCodeUtils.GetValue(ResponseCodes.GenericError);
            }
        }

        private void ProcessRequest(string terminalIp, int port, TetraWSTSICashierTransRequest request, bool isSaleOrRefund = false, bool isRecallingLastTrans = false)
        {
            _ipAddress = terminalIp;
            TetraWSTSICashierTransResponse tetraTransResponse = null;

            try
            {
                using (var ws = new ClientWebSocket())
                {
                    var cts = new CancellationTokenSource();

                    var connectTask = ws.ConnectAsync(new Uri(string.Format("ws://{0}:{1}/tsi/v1/payment", terminalIp, port)), cts.Token);

                    connectTask.Wait(2000);

                    if(ws.State != WebSocketState.Open)
                    {
                        try
                        {
                            cts.Cancel();
                        }
                        catch (AggregateException ae)
                        {
                            if (ae.InnerExceptions.Count != 1 || !(ae.InnerExceptions[0] is TaskCanceledException))
                            {
                                PayLLogger.WriteCommMsg(string.Format("TetraV2.RequestProcessing.ProcessRequest: AggregateException cancelling connection => {0}", ae.ToString()));
                            }
                        }
                        catch (ObjectDisposedException)
                        {
                            PayLLogger.WriteCommMsg("TetraV2.RequestProcessing.ProcessRequest: ObjectDisposedException cancelling connection");
                        }

                        PayLLogger.WriteCommMsg("TetraV2.RequestProcessing.ProcessRequest: Could not connect with terminal");

                        _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.PaymentTerminalNotResponding);
                        _renvoliaResponse.Verbiage = "Terminal not responding";

                        return;
                    }

                    var reqMsg = request.JSONRequest;
                    PayLLogger.WriteCommMsg(string.Format("TetraV2.RequestProcessing.ProcessRequest: Request to terminal => {0}", reqMsg));

                    var reqData = new ArraySegment<byte>(Encoding.UTF8.GetBytes(reqMsg));

                    ws.SendAsync(reqData, WebSocketMessageType.Text, true, CancellationToken.None);

                    bool gotSignal = false;
                    bool gotTransResponse = false;
                    bool gotTimeout = false;
                    bool gotClosedSignal = false;
                    DateTime endTime = DateTime.Now.AddMilliseconds(_transactionTimeoutInMilliseconds - 15000);
                    if (isRecallingLastTrans)
                    {
                        endTime = DateTime.Now.AddMilliseconds(10000);
                    }

                    while (ws.State == WebSocketState.Open && !gotSignal && DateTime.Now < endTime && !gotTransResponse && !gotClosedSignal)
                    {
                        var ms = new System.IO.MemoryStream();
                        WebSocketReceiveResult result = null;

                        try
                        {
                            do
                            {
                                var receiveBuffer = new byte[1024];
                                var cancelationToken = new CancellationTokenSource(endTime.Subtract(DateTime.Now));

                                result = ws.ReceiveAsync(new ArraySegment<byte>(receiveBuffer), cancelationToken.Token).Result;

                                ms.Write(receiveBuffer, 0, result.Count);

                                if (result.MessageType == WebSocketMessageType.Close)
                                {
                                    PayLLogger.WriteCommMsg("TetraV2.RequestProcessing.ProcessRequest: Terminal issued a CLOSE request");

                                    gotClosedSignal = true;
                                    ws.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None);
                                }
                            } while (!result.EndOfMessage && result.MessageType != WebSocketMessageType.Close);
                        }
                        catch (AggregateException ae)
                        {
                            if (ae.InnerExceptions.Count == 1 && ae.InnerExceptions[0] is TaskCanceledException)
                            {
                                gotTimeout = true;

                                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);
                                if (isRecallingLastTrans) {
                                    PayLLogger.WriteCommMsg("TetraV2.RequestProcessing.ProcessRequest: Receive timeout reached attempting to recall last transaction");
                                    _renvoliaResponse.Verbiage = "Communication timeout processing transaction and unable to recall transaction result.  Verify transaction status with payment processor.";
                                }
                                else
                                {
                                    PayLLogger.WriteCommMsg("TetraV2.RequestProcessing.ProcessRequest: Receive timeout reached");
                                }
                            }
                            else
                            {
                                throw;
                            }
                        }
                        catch (OperationCanceledException)
                        {
                            PayLLogger.WriteCommMsg("TetraV2.RequestProcessing.ProcessRequest: (OperationCanceledException) Timeout receiving response");
                            gotTimeout = true;

                        }

                        if (!gotTimeout)
                        {
                            try
                            {
                                var msg = Encoding.UTF8.GetString(ms.ToArray());
                                PayLLogger.WriteCommMsg(string.Format("TetraV2.RequestProcessing.ProcessRequest: Received from terminal => {0}", msg));

                                var jsonObj = (Newtonsoft.Json.Linq.JObject)JsonConvert.DeserializeObject(msg);

                                if (jsonObj["response"] != null)
                                {
                                    // We received an ACK or Error response back
                                    var transResponseAck = JsonConvert.DeserializeObject<TetraWSTSICashierTransRequestAck>(msg);

                                    switch (transResponseAck.response.Resource.status.ToLower())
                                    {
                                        case "starting":
                                            PayLLogger.WriteCommMsg("TetraV2.RequestProcessing.ProcessRequest: Terminal ack, starting");
                                            break;

                                        case "error":

                                            _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);

                                            if (transResponseAck.response.Resource.error_info != null)
                                            {
                                                if (isRecallingLastTrans && transResponseAck.response.Resource.error_info.code == "5" && transResponseAck.response.Resource.error_info.facility == "WsTsi")
                                                {
                                                    _renvoliaResponse.Verbiage = "Communication timeout processing transaction and unable to recall transaction result.  Verify transaction status with payment processor.";
                                                }
                                                else
                                                {
                                                    PayLLogger.WriteCommMsg("TetraV2.RequestProcessing.ProcessRequest: Terminal request error");
                                                    _renvoliaResponse.Verbiage = string.Format("Terminal error: {0}", transResponseAck.response.Resource.error_info.text);
                                                }
                                            }
                                            else
                                            {
                                                _renvoliaResponse.Verbiage = "Terminal error occurred";
                                            }
                                            gotSignal = true;
                                            break;
                                    }
                                }
                                else if (jsonObj["event"] != null)
                                {
                                    // We received a transaction response
                                    tetraTransResponse = JsonConvert.DeserializeObject<TetraWSTSICashierTransResponse>(msg);

                                    var ackMsg = request.JSONAck;
                                    PayLLogger.WriteCommMsg(string.Format("TetraV2.RequestProcessing.ProcessRequest: Sending ACK to terminal => {0}", ackMsg));

                                    var ackData = new ArraySegment<byte>(Encoding.UTF8.GetBytes(ackMsg));

                                    ws.SendAsync(ackData, WebSocketMessageType.Text, true, CancellationToken.None).Wait(TimeSpan.FromSeconds(1));

                                    gotTransResponse = true;
                                }
                            }
                            catch (JsonSerializationException jse)
                            {
                                PayLLogger.WriteCommMsg(string.Format("Exception deserializing response => {0}", jse.ToString()));
                            }
                            catch (Exception ex)
                            {
                                PayLLogger.WriteCommMsg(string.Format("Exception processing response => {0}", ex.ToString()));
                            }
                        }
                    }

                    try
                    {
                        ws.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "Request complete", CancellationToken.None);
                    }
                    catch (AggregateException ae)
                    {
                        PayLLogger.WriteCommMsg(string.Format("TetraV2.RequestProcessing.ProcessRequest: AggregateException cancelling connection => {0}", ae.ToString()));
                    }
                    catch (ObjectDisposedException)
                    {
                        PayLLogger.WriteCommMsg("TetraV2.RequestProcessing.ProcessRequest: AggregateException cancelling connection");
                    }
                }

                //Statuses that return 'function_not_completed' have been seen to have successfully process the transactions
                //This check waits 5 seconds and does a "recall", in which it will try to validate whether a transaction actually went through

                var runRecovery = false;
                try
                {
                    runRecovery = !isRecallingLastTrans && ShouldRunRecovery(tetraTransResponse);
                }
                catch (Exception ex)
                {
                    PayLLogger.WriteCommMsg(string.Format("TetraV2.RequestProcessing.ProcessRequest: Exception checking whether to recover transaction => {0}", ex.ToString()));
                }

                if (!runRecovery && tetraTransResponse != null && tetraTransResponse.@event != null && tetraTransResponse.@event.Resource != null && tetraTransResponse.@event.Resource.results != null && tetraTransResponse.@event.Resource.results.Count > 0)
                {
                    ProcessResponse(tetraTransResponse, isSaleOrRefund, isRecallingLastTrans);
                }
                else
                {
                    if (tetraTransResponse == null)
                    {
                        PayLLogger.WriteCommMsg("Error processing response => response is NULL");
                    }
                    else if (tetraTransResponse.@event == null)
                    {
                        PayLLogger.WriteCommMsg("Error processing response => event is NULL");
                    }
                    else if (tetraTransResponse.@event.Resource == null)
                    {
                        PayLLogger.WriteCommMsg("Error processing response => resource is NULL");
                    }
                    else if (tetraTransResponse.@event.Resource.results == null || tetraTransResponse.@event.Resource.results.Count == 0)
                    {
                        PayLLogger.WriteCommMsg("Error processing response => results is NULL or empty");
                    }

                    if (!isRecallingLastTrans)
                    {
                        if (runRecovery)
                        {
                            PayLLogger.WriteCommMsg(string.Format("TetraV2.RequestProcessing.ProcessRequest: Received status {0}, will attempt transaction recovery (5s delay)", tetraTransResponse.@event.Resource.results[0].status));
                            Thread.Sleep(5000);
                        }
                        else
                        {
                            PayLLogger.WriteCommMsg("TetraV2.RequestProcessing.ProcessRequest: Attempting transaction recovery");
                        }
                        isRecallingLastTrans = true;
                        var reqRecall = new TetraWSTSICashierTransRequest()
                        {
                            RequestType = TetraWSTSICashierTransRequest.REQUESTTYPES.RECALL_LAST_TRANSACTION
                        };

                        ProcessRequest(terminalIp, port, reqRecall, isSaleOrRefund, true);
                    }
                    else
                    {
                        try
                        {
                            ProcessResponse(tetraTransResponse, isSaleOrRefund, isRecallingLastTrans);
                        }
                        catch(Exception ex)
                        {
                            PayLLogger.WriteCommMsg(string.Format("Exception parsing transaction response during revovery => {0}", ex.ToString()));
                        }
                    }
                }
            }
            catch(InvalidOperationException ioe)
            {
                PayLLogger.WriteCommMsg(string.Format("Exception processing request => {0}", ioe.ToString()));

                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.ProviderGenError);
                _renvoliaResponse.Verbiage = "Error parsing response, verify transaction result";
            }
            catch (Exception ex)
            {
                if (ex.InnerException != null && ex.InnerException is WebSocketException)
                {
                    PayLLogger.WriteCommMsg(string.Format("WebScoketException => {0}", ex.ToString()));

                    _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.PaymentTerminalNotResponding);
                    _renvoliaResponse.Verbiage = ex.InnerException.Message;
                }
                else
                {
                    PayLLogger.WriteCommMsg(string.Format("Exception ({0}) processing request => {1}", ex.GetType().Name, ex.ToString()));
                    _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.PaymentTerminalNotResponding);
                    _renvoliaResponse.Verbiage = (ex.InnerException ?? ex).Message;
                }
            }
        }

        private void ProcessRequest_BatchClose()
        {
            try
            {
                var transReq = new TetraWSTSICashierTransRequest();
                transReq.RequestType = TetraWSTSICashierTransRequest.REQUESTTYPES.SETTLEMENT;

                ProcessRequest(_renvoliaRequest.CompType, int.Parse(_renvoliaRequest.SerialPort), transReq);

            }
            catch (Exception ex)
            {
                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);
                _renvoliaResponse.Verbiage = ex.Message;
            }
        }

        private bool ProcessRequest_Ping()
        {
            bool isEnabled = false;

            // send ping
            try
            {
                PinPadTerminalComm.TXPackageParam tx = new PinPadTerminalComm.TXPackageParam(MSG_STX, MSG_ETX, "000010", (_renvoliaRequest.CompType == "SERIAL"));

                try
                {
                    m_objComm.SendTimeout = 1000;
                    m_objComm.Client.Send(Encoding.ASCII.GetBytes(tx.DataToSendString));
                }
                catch { }
            }
            catch
            {
            }

            if (!isEnabled)
            {
                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.PaymentTerminalNotResponding);
                _renvoliaResponse.Verbiage = "The payment terminal is not responding";
                return false;
            }

            return true;
        }

        private void ProcessRequest_Purchase()
        {
            try
            {
                var transReq = new TetraWSTSICashierTransRequest();
                transReq.RequestType = TetraWSTSICashierTransRequest.REQUESTTYPES.SALE;
                transReq.ClerkId = _renvoliaRequest.CashierNumber;
                int.TryParse(_renvoliaRequest.Amount, out transReq.Amount);

                ProcessRequest(_renvoliaRequest.CompType, int.Parse(_renvoliaRequest.SerialPort), transReq, true);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteCommMsg(string.Format("ProcessRequest_Purchase: Exception processing request => {0}", ex.ToString()));

                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);
                _renvoliaResponse.Verbiage = ex.Message;
            }

        }

        private void ProcessRequest_Purchase_EBT()
        {
            try
            {
                var transReq = new TetraWSTSICashierTransRequest();
                transReq.IsEBT = true;
                transReq.RequestType = TetraWSTSICashierTransRequest.REQUESTTYPES.SALE;
                transReq.ClerkId = _renvoliaRequest.CashierNumber;
                int.TryParse(_renvoliaRequest.Amount, out transReq.Amount);

                ProcessRequest(_renvoliaRequest.CompType, int.Parse(_renvoliaRequest.SerialPort), transReq, true);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteCommMsg(string.Format("ProcessRequest_Purchase_EBT: Exception processing request => {0}", ex.ToString()));

                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);
                _renvoliaResponse.Verbiage = ex.Message;
            }

        }

        private void ProcessRequest_Refund()
        {
            try
            {
                var transReq = new TetraWSTSICashierTransRequest();
                transReq.RequestType = TetraWSTSICashierTransRequest.REQUESTTYPES.REFUND;
                transReq.ClerkId = _renvoliaRequest.CashierNumber;
                int.TryParse(_renvoliaRequest.Amount, out transReq.Amount);

                ProcessRequest(_renvoliaRequest.CompType, int.Parse(_renvoliaRequest.SerialPort), transReq, true);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteCommMsg(string.Format("ProcessRequest_Refund: Exception processing request => {0}", ex.ToString()));

                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);
                _renvoliaResponse.Verbiage = ex.Message;
            }
        }

        private void ProcessRequest_Refund_EBT()
        {
            try
            {
                var transReq = new TetraWSTSICashierTransRequest();
                transReq.IsEBT = true;
                transReq.RequestType = TetraWSTSICashierTransRequest.REQUESTTYPES.REFUND;
                transReq.ClerkId = _renvoliaRequest.CashierNumber;
                int.TryParse(_renvoliaRequest.Amount, out transReq.Amount);

                ProcessRequest(_renvoliaRequest.CompType, int.Parse(_renvoliaRequest.SerialPort), transReq, true);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteCommMsg(string.Format("ProcessRequest_Refund_EBT: Exception processing request => {0}", ex.ToString()));

                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);
                _renvoliaResponse.Verbiage = ex.Message;
            }

        }

        private void ProcessRequest_Void()
        {
            try
            {
                var transReq = new TetraWSTSICashierTransRequest();
                transReq.RequestType = TetraWSTSICashierTransRequest.REQUESTTYPES.VOID;
                transReq.ClerkId = _renvoliaRequest.CashierNumber;
                transReq.ReferenceNo = _renvoliaRequest.VoidOrigTrxRefNumber;
                int.TryParse(_renvoliaRequest.Amount, out transReq.Amount);

                ProcessRequest(_renvoliaRequest.CompType, int.Parse(_renvoliaRequest.SerialPort), transReq);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteCommMsg(string.Format("ProcessRequest_Void: Exception processing request => {0}", ex.ToString()));

                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);
                _renvoliaResponse.Verbiage = ex.Message;
            }
        }

        private void ProcessResponse(TetraWSTSICashierTransResponse response, bool isSaleOrRefund = false, bool isRecallingLastTrans = false)
        {
            if (response == null || response.@event == null || response.@event.Resource == null || response.@event.Resource.results == null || response.@event.Resource.results.Count == 0)
            {
                PayLLogger.WriteCommMsg("TetraWSTSICashierTransResponse: No response available");

                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);
                _renvoliaResponse.Verbiage = "No response provided";
            }
            else if (response.IsTerminalError)
            {
                PayLLogger.WriteCommMsg("TetraWSTSICashierTransResponse: Terminal error response received");

                _renvoliaResponse.ResponseCode = ParseStatusCode(response.@event.Resource.status);
                ParseError(response);
            }
            else if (!response.IsSuccess)
            {
                PayLLogger.WriteCommMsg("TetraWSTSICashierTransResponse: Unsuccessful response received");

                _renvoliaResponse.ResponseCode = ParseStatusCode(response.@event.Resource.results[0].status);
                ParseError(response);
            }
            else
            {
                // Success response
                PayLLogger.WriteCommMsg("TetraWSTSICashierTransResponse: Parsing successful response");

                DateTime transaction_date_time = DateTime.Now;
                _renvoliaResponse.TransDate = transaction_date_time.ToString("dd/MM/yyyy");
                _renvoliaResponse.TransTime = transaction_date_time.ToString("HH:mm:ss");
                Func<string, string> isVerificationRequired = (cvmResult) =>
                {
                    if (string.IsNullOrWhiteSpace(cvmResult))
                    {
                        return "false";
                    }

                    switch (cvmResult)
                    {
                        case "0":
                        case "1":
                            return "false";

                        default:
                            return "true";
                    }
                };

                if (response.@event.Resource != null
                    && response.@event.Resource.results != null
                    && response.@event.Resource.results.Count >= 1)
                {
                    var result = response.@event.Resource.results[0];

                    DateTime transaction_date;
                    DateTime transaction_time;
                    if (!string.IsNullOrEmpty(result.transaction_date)
                        && !string.IsNullOrEmpty(result.transaction_time)
                        && DateTime.TryParseExact(result.transaction_date, "yy/MM/dd", null, System.Globalization.DateTimeStyles.None, out transaction_date)
                        && DateTime.TryParseExact(result.transaction_time, "HH:mm:ss", null, System.Globalization.DateTimeStyles.None, out transaction_time))
                    {
                        _renvoliaResponse.TransDate = transaction_date.ToString("dd/MM/yyyy");
                        _renvoliaResponse.TransTime = transaction_time.ToString("HH:mm:ss");
                    }
                    if (isSaleOrRefund)
                    {
                        string tmpTransHistory = string.Format("{0} {1}", result.transaction_date, result.transaction_time);

                        if (isRecallingLastTrans && _lastTransTracker.ContainsKey(_ipAddress))
                        {
                            if (_lastTransTracker[_ipAddress] == string.Format("{0}", tmpTransHistory))
                            {
                                PayLLogger.WriteCommMsg("Recalling last transaction failed (previous transaction returne)");

                                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.ProcessTimeOut);
                                _renvoliaResponse.Verbiage = "Timeout (RECALL failed) - Please contact your payment processor for transaction status";

                                return;
                            }
                            else if (string.IsNullOrWhiteSpace(tmpTransHistory))
                            {
                                PayLLogger.WriteCommMsg("Recalling last transaction failed (cannot validate transaction date & time)");

                                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.ProcessTimeOut);
                                _renvoliaResponse.Verbiage = "Timeout (RECALL failed) - Please contact your payment processor for transaction status";

                                return;
                            }

                            //Recalled transaction is valid
                        }

                        if (!string.IsNullOrWhiteSpace(tmpTransHistory))
                        {
                            if (_lastTransTracker.ContainsKey(_ipAddress))
                            {
                                _lastTransTracker[_ipAddress] = string.Format("{0}", tmpTransHistory);
                            }
                            else
                            {
                                _lastTransTracker.Add(_ipAddress, string.Format("{0}", tmpTransHistory));
                            }
                        }
                    }

                    _renvoliaResponse.HostRespCode = result.host_response_code ?? "";
                    _renvoliaResponse.HostRespText = result.host_response_text ?? "";
                    _renvoliaResponse.HostISOCode = result.host_response_isocode ?? "";
                    _renvoliaResponse.ResponseCode = ParseStatusCode(result.status);
                    _renvoliaResponse.ApprovedAmount = result.total_amount ?? "";
                    _renvoliaResponse.AuthCode = result.authorization_no ?? "";
                    _renvoliaResponse.BatchNo = result.batch_no ?? "";
                    _renvoliaResponse.CustomerName = result.customer_name ?? "";
                    _renvoliaResponse.CvmResult = ParseCVMResult(result.cvm_result ?? "0");
                    _renvoliaResponse.IsPartialApproval = result.status == TetraWSTSICashierTransResponse.STATUSES.partially_approved.ToString();
                    _renvoliaResponse.InvoiceNo = result.reference_no ?? "";
                    _renvoliaResponse.Language = "ENG";
                    _renvoliaResponse.MerchantID = result.merchant_id ?? "";
                    _renvoliaResponse.Surcharge = result.surcharge_amount ?? "";
                    _renvoliaResponse.SignatureReq = isVerificationRequired(result.cvm_result ?? "0");
                    _renvoliaResponse.TerminalID = result.terminal_id ?? "";
                    _renvoliaResponse.TransactionReferenceNumber = result.reference_no ?? "";

                    if (result.card != null)
                    {
                        var card = result.card;

                        _renvoliaResponse.CardNumber = card.account_no ?? "";
                        _renvoliaResponse.CardEntryMode = ParseCardEntryMode(card.entry_mode.text ?? "");
                        _renvoliaResponse.CardType = ParseCardType(card.type.text);
                        _renvoliaResponse.CardTypePT = ParseCardType(card.type.text);
                        _renvoliaResponse.HostCardType = card.type.text ?? "";
                    }

                    if (result.parameters != null)
                    {
                        _renvoliaResponse.Signature = result.parameters.SignatureData ?? "";

                        if (!string.IsNullOrWhiteSpace(result.parameters.SignatureFormat))
                        {
                            _renvoliaResponse.MimeType = "image/bmp";
                        }
                    }

                    if (result.emv != null)
                    {
                        _renvoliaResponse.EmvAid = result.emv.aid ?? "";
                        _renvoliaResponse.EMVAppLabel = result.emv.application_label ?? "";
                        _renvoliaResponse.EmvTsi = result.emv.tsi ?? "";
                        _renvoliaResponse.EmvTvr = result.emv.tvr ?? "";
                    }
                }
                else
                {
                    _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.CommunicationError);
                    _renvoliaResponse.Verbiage = "Response contained no results";
                }
            }
        }

        private bool ShouldRunRecovery(TetraWSTSICashierTransResponse transactionResponse)
        {
            return transactionResponse != null 
                && transactionResponse.@event != null 
                && transactionResponse.@event.Resource != null 
                && transactionResponse.@event.Resource.results != null 
                && transactionResponse.@event.Resource.results.Count > 0
                && string.Equals(transactionResponse.@event.Resource.results[0].status, "function_not_completed");
        }

        private bool TransStatusIsApproved(string strStatus)
        {
            return (strStatus == "00" || strStatus == "01");
        }

        private bool TransStatusIsNotComplete(string strStatus)
        {
            return (strStatus == "10"
                || strStatus == "11"
                || strStatus == "12"
                || strStatus == "13"
                || strStatus == "14"
                || strStatus == "15"
                || strStatus == "16"
                || strStatus == "30"
                || strStatus == "95");
        }


        private string WriteTransResult()
        {
            return(_renvoliaResponse.SerializeResponse());
        }

        private void StartTransactionWatcher(RequestProcessor requestProcessor)
        {
        }

        private void TransactionWatchLooper(object requestProcessor)
        {
        }
        #endregion
    }
}
