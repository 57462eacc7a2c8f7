/*
 * Drives a Clover payment terminal one request at a time. ProcessMessage deserializes an XML
 * request, connects to the terminal at the request's address and resets the device. It then
 * dispatches on the action code to a sale, auth, manual refund, void, tip adjust, batch closeout
 * or pairing step, and returns the serialized response. Each Process* method sends one SDK request
 * through the connector, then ParseProcessorResponse polls the CloverListener until it reports
 * completion, falling back to GetResultFromFailedConnection when the wait runs out. Pairing is
 * coordinated through static state on Program (__PAIRING_REQUIRED, __PAIRING_PIN,
 * __PAIRING_AUTH_KEYS), which the static OnPairing* handlers write and InitializeConnection and
 * ProcessMessage read; request and response are instance fields, so calls on one instance must not
 * overlap.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Net.Sockets;

namespace ca.renvolia.paymentprocessors.Clover
{
    /// <summary>
    /// Holds one connector and listener pair at a time, replaced on every message; Dispose detaches
    /// the listener from the connector.
    /// </summary>
    internal class RequestProcessing : IDisposable
    {
        /// <summary>
        /// ASCII control characters 28, 29 and 30 (file, group and record separators), exposed as
        /// internal delimiter constants.
        /// </summary>
        internal const char __MSG_FS = (char)28;
        internal const char __MSG_GS = (char)29;
        internal const char __MSG_RS = (char)30;

        #region . Event Handlers .

        /// <summary>
        /// The three pairing callbacks live in fields because GetConnector passes them by ref to
        /// Program.GetCloverConnectorForTerminal; the constructor fills them with closures over
        /// this instance.
        /// </summary>
        private com.clover.remotepay.transport.PairingDeviceConfiguration.OnPairingCodeHandler _pairingCodeHandler;
        private com.clover.remotepay.transport.PairingDeviceConfiguration.OnPairingSuccessHandler _pairingSuccessHandler;
        private com.clover.remotepay.transport.PairingDeviceConfiguration.OnPairingStateHandler _pairingStateHandler;

        #endregion

        internal static int SPSI_MAX_PACKET_LEN = 1024;

        #region Constructor

        /// <summary>
        /// Each closure captures this, so the static OnPairing* handlers know which instance's
        /// __TERMINAL_IP and __PAIRING_REQUESTED the event belongs to.
        /// </summary>
        public RequestProcessing()
        {
            // set handlers
            _pairingCodeHandler = delegate (string pairingCode)
            {
                OnPairingCode(this, pairingCode);
            };

            // The two strings are forwarded as the state and message arguments of OnPairingState,
            // which only logs them.
            _pairingStateHandler = delegate (string x, string y)
            {
                OnPairingState(this, x, y);
            };

            // The token goes to OnPairingSuccess together with the instance, so that handler can
            // store it under this terminal and clear this instance's pending pairing flag.
            _pairingSuccessHandler = delegate (string pairingAuthToken)
            {
                OnPairingSuccess(this, pairingAuthToken);
            };
        }
        #endregion

        #region IDisposable Methods

        /// <summary>
        /// Only detaches the listener and drops the connector reference; nothing is called to close
        /// the connector itself. A second call does nothing because the connector is already null.
        /// </summary>
        public void Dispose()
        {
            if (__CONNECTOR != null)
            {
                __CONNECTOR.RemoveCloverConnectorListener(__LISTENER);
                __CONNECTOR = null;
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Connector and listener are replaced together by InitializeConnection; __LISTENER is the
        /// object whose completion and reset flags the Process* methods and the recovery path poll.
        /// </summary>
        private com.clover.remotepay.sdk.CloverConnector __CONNECTOR;
        private CloverListener __LISTENER;
        /// <summary>
        /// Set from the request's CompType; it is the key into Program's pairing collections and
        /// the address sent in the pairing update messages.
        /// </summary>
        private string __TERMINAL_IP = String.Empty;
        /// <summary>
        /// Set when InitializeConnection sees this terminal in Program.__PAIRING_REQUIRED, and
        /// cleared by OnPairingSuccess or by the 30-second timeout in InitializeTerminalPairing; it
        /// persists between messages on the same instance.
        /// </summary>
        private bool __PAIRING_REQUESTED = false;

        private int intACKTTOMilliSec = 5000;
        private int intKeepAliveInterval = 1000;
        /// <summary>
        /// Overall transaction limit in milliseconds, replaced per message from the request's
        /// TransTO; ParseProcessorResponse waits this value minus 10 seconds before starting
        /// recovery.
        /// </summary>
        private int intTransTOMilliSec = 120000;
        private const string RESPONSE_CODE_REFIX = "CLOVER_";

        /// <summary>
        /// The request object is reused and refilled by DeSerializeXMLRequest on each message,
        /// while ProcessMessage creates a new response object per message.
        /// </summary>
        private ZenbeVia.ProcessorRequestParamCrDB m_strctReq = new ZenbeVia.ProcessorRequestParamCrDB();
        private ZenbeVia.ProcessorResponseParam m_strctResp = new ZenbeVia.ProcessorResponseParam();

        internal int m_intLogProc;
        public string TokenID { get; set; }

        /// <summary>
        /// Runs the whole request cycle and returns the serialized response; failures inside the
        /// try are turned into a response code and verbiage instead of propagating to the caller.
        /// </summary>
        public string ProcessMessage(string Parameters)
        {
            string strCmd = String.Empty;
            string strParam = String.Empty;

            try
            {
                // Converts the raw xml string to a strongly typed object
                PayLTool.PayLLogger.WriteDebugMsg(String.Format("CLOVER: Received message for processing => {0}", Parameters));
                m_strctReq.DeSerializeXMLRequest(Parameters);
                // A fresh response per message keeps fields from an earlier transaction out of
                // this reply.
                m_strctResp = new ZenbeVia.ProcessorResponseParam();
                m_strctResp.CardType = String.Empty;

                // Get transaction timeout (default set already)
                if (!Int32.TryParse(m_strctReq.TransTO, out this.intTransTOMilliSec))
                {
                    // TryParse writes 0 into the field when TransTO is missing or not an integer,
                    // so this line restores the default. For example, TransTO "60000" gives a 60 s
                    // limit and a 50 s wait in ParseProcessorResponse.
                    this.intTransTOMilliSec = 120000;
                }

                if (!Program._unioCashierEnabled)
                {
                    // The terminal IP is taken from this request first, so the auth key is
                    // stored under the terminal that InitializeConnection connects to below.
                    __TERMINAL_IP = m_strctReq.CompType;
                    // A key supplied with the request replaces any key already stored for that
                    // terminal, so the stored key matches the latest request before the connector
                    // is obtained.
                    if (!String.IsNullOrWhiteSpace(m_strctReq.CustomValue.TerminalAuthKey))
                    {
                        if (!Program.__PAIRING_AUTH_KEYS.ContainsKey(__TERMINAL_IP))
                        {
                            Program.__PAIRING_AUTH_KEYS.Add(__TERMINAL_IP, m_strctReq.CustomValue.TerminalAuthKey);
                        }
                        else
                        {
                            Program.__PAIRING_AUTH_KEYS[__TERMINAL_IP] = m_strctReq.CustomValue.TerminalAuthKey;
                        }
                    }

                    // Initialize Terminal
                    if (!this.InitializeConnection())
                    {
                        // A failed connect is reported one of two ways. If a pairing code event
                        // arrived for this terminal during the wait, the PIN itself becomes the
                        // response code and the pending entry and PIN are cleared, so the next
                        // message starts over. Otherwise the terminal is reported as not
                        // responding.
                        if (Program.__PAIRING_REQUIRED.Contains(__TERMINAL_IP))
                        {
                            m_strctResp.ResponseCode = Program.__PAIRING_PIN;
                            m_strctResp.Verbiage = String.Format("Please enter the following code on the payment terminal: {0}", Program.__PAIRING_PIN);
                            Program.__PAIRING_REQUIRED.Remove(__TERMINAL_IP);
                            Program.__PAIRING_PIN = String.Empty;
                        }
                        else
                        {
                            m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.PaymentTerminalNotResponding);
                            m_strctResp.Verbiage = "The payment terminal is not responding";
                        }

                        // Returning inside the try still runs the finally block below, which
                        // reconnects only when the connector is null.
                        return WriteTransResult();
                    }

                    #region Sequence processed on each transaction

                    // Get device status
                    GetDeviceStatus();

                    PayLTool.PayLLogger.WriteCommMsg(String.Format("Requesting device reset (device ready: {0})", __CONNECTOR.IsReady.ToString()));
                    // Resetting is raised before ResetDevice so the wait loop can tell when it
                    // drops back to false. Up to six resets are sent, each given one second: with
                    // intResetRetry at 0 to 4 a failed wait retries, and at 5 the message fails
                    // with PaymentTerminalNotResponding after about six seconds.
                    __LISTENER.Resetting = true;
                    int intResetRetry = 0;
                    while (true)
                    {
                        __CONNECTOR.ResetDevice();
                        DateTime tResetTO = DateTime.Now.AddSeconds(1);
                        // Polls every 10 ms until the flag clears or the one-second window ends;
                        // the check after the loop tells the two outcomes apart.
                        while (__LISTENER.Resetting && tResetTO > DateTime.Now)
                        {
                            System.Threading.Thread.Sleep(10);
                        }

                        if (!__LISTENER.Resetting)
                        {
                            break;
                        }

                        if (intResetRetry >= 5)
                        {
                            PayLTool.PayLLogger.WriteCommMsg("ProcessMessage: Reset Device timed out after 5 retries");

                            m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.PaymentTerminalNotResponding);
                            m_strctResp.Verbiage = "Reset Device timed out 5 retries";
                            return WriteTransResult();
                        }

                        intResetRetry++;
                    }

                    // A counter from the request overrides Program.m_intServiceRequestNumber;
                    // Convert.ToInt32 throws on non-numeric text, which lands in the generic catch
                    // and returns -1.
                    if (!String.IsNullOrWhiteSpace(m_strctReq.CustomValue.TerminalTransCounter))
                    {
                        Program.m_intServiceRequestNumber = Convert.ToInt32(m_strctReq.CustomValue.TerminalTransCounter);
                    }

                    // Process message and return result
                    switch (m_strctReq.Action)
                    {
                        // Action 29 does no terminal work beyond the connect, status request and
                        // reset above, so the reply is the fresh response object as it stands.
                        case "29":
                            break;

                        case "00":
                            // With tip prompting on, Canadian purchases run as a sale with
                            // on-screen tip, while USA and every other country run as an auth.
                            // Without tip prompting every purchase is a sale. A null Country makes
                            // ToUpper throw, which returns -1 through the generic catch.
                            if (Program._promptForTip)
                            {
                                switch (m_strctReq.Country.ToUpper())
                                {
                                    case "CAN":
                                        this.ProcessPurchaseAsSale();
                                        break;
                                    case "USA":
                                    default:
                                        this.ProcessPurchaseAsAuth();
                                        break;
                                }
                            }
                            else
                            {
                                this.ProcessPurchaseAsSale();
                            }
                            break;

                        case "10":
                            this.ProcessManualRefund();
                            break;

                        case "30":
                            this.ProcessVoid();
                            break;

                        case "05":
                            this.ProcessTipAdjust();
                            break;

                        // Both action codes lead to the same closeout.
                        case "51":
                        case "53":
                            this.ProcessBatchClose();
                            break;

                        // Pairing reaches here only after InitializeConnection reported the
                        // connector ready; a terminal that raised a pairing code has already
                        // returned early above.
                        case "24":
                            this.InitializeTerminalPairing();
                            break;

                        default:
                            // Unknown actions still went through the connect and reset steps
                            // before being rejected here.
                            m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.RequestTypeNotSuport);
                            m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                            break;
                    }

                    #endregion
                }
                else
                {
                    // Unio mode skips the terminal entirely; the controller receives both objects
                    // by ref and may replace either before WriteTransResult serializes
                    // m_strctResp.
                    Program._unioSemiIntegratedController.ProcessTransactionRequest(ref m_strctReq, ref m_strctResp);
                }
            }
            catch (SocketException ex)
            {
                // Timeouts and refused connections are reported as a cancelled transaction; any
                // other socket error becomes the generic -1.
                if (ex.ErrorCode == (int)SocketError.TimedOut ||
                    ex.ErrorCode == (int)SocketError.ConnectionRefused)
                {
                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.TransactionCancelled);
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
            finally
            {
                // Reinitialize the terminal connection if it was lost (skip if Unio mode enabled)
                try
                {
                    // Runs after every path, including the early returns. The connector is null
                    // here after Dispose or when GetConnector returned null; a failure is only
                    // logged and leaves the response already built untouched.
                    if (!Program._unioCashierEnabled && __CONNECTOR == null)
                    {
                        InitializeConnection();
                    }
                }
                catch (Exception ex)
                {
                    PayLTool.PayLLogger.WriteCommMsg(String.Format("ProcessMessage: Exception resetting Terminal after transaction => {0}", ex.ToString()));
                }
            }

            //call method to write processed result
            return WriteTransResult();
        }

        /// <summary>
        /// Resolves the connector for the request's terminal address (CompType) and port
        /// (SerialPort, which must parse as an integer or Convert.ToInt32 throws), handing over the
        /// pairing callbacks by ref.
        /// </summary>
        private com.clover.remotepay.sdk.CloverConnector GetConnector()
        {
            return Program.GetCloverConnectorForTerminal(m_strctReq.CompType, Convert.ToInt32(m_strctReq.SerialPort),
                                ref _pairingCodeHandler, ref _pairingSuccessHandler, ref _pairingStateHandler);
        }

        /// <summary>
        /// Sends a status request without asking for the last message to be resent, and does not
        /// wait; any reply reaches the listener.
        /// </summary>
        private void GetDeviceStatus()
        {
            PayLTool.PayLLogger.WriteCommMsg("Requesting device status");
            var retrieveDeviceStatusRequest = new com.clover.remotepay.transport.RetrieveDeviceStatusRequest();
            retrieveDeviceStatusRequest.sendLastMessage = false;
            this.__CONNECTOR.RetrieveDeviceStatus(retrieveDeviceStatusRequest);
        }

        /// <summary>
        /// Creates a listener bound to the connector and registers it, so the connector's events
        /// from now on update that listener's state; detaching the previous listener is left to the
        /// caller.
        /// </summary>
        private CloverListener GetListener(com.clover.remotepay.sdk.CloverConnector connector)
        {

            CloverListener aListener = new CloverListener(connector);
            aListener.Connector = connector;

            connector.AddCloverConnectorListener(aListener);
            return aListener;
        }

        /// <summary>
        /// Pads to at least two digits: 7 gives "07", while 123 stays "123".
        /// </summary>
        private string GetNextRequestNumber()
        {
            return Program.m_intServiceRequestNumber.ToString().PadLeft(2, '0');
        }

        /// <summary>
        /// Reconnects if needed, resets the device with a 5 s wait, and asks for status with the
        /// last message resent. It then waits up to 10 s for the connector to be ready, requests
        /// the payment by its external id, and waits up to 10 s more for the listener to complete.
        /// Every failure is only logged, so the caller parses whatever the listener holds
        /// afterwards; the worst case adds about 25 s.
        /// </summary>
        private void GetResultFromFailedConnection()
        {
            PayLTool.PayLLogger.WriteCommMsg("Beginning timeout transaction recovery");
            try
            {
                if (__CONNECTOR == null)
                {
                    if (!InitializeConnection())
                    {
                        PayLTool.PayLLogger.WriteCommMsg("Clover Connector is NULL, and failed reinitialization (timeout recovery)");
                        return;
                    }
                }

                PayLTool.PayLLogger.WriteCommMsg("Requesting device reset (timeout recovery)");
                // Unlike ProcessMessage, the reset is sent once, and the code moves on whether or
                // not the flag clears within the 5 s window.
                __LISTENER.Resetting = true;
                __CONNECTOR.ResetDevice();
                DateTime tResetTO = DateTime.Now.AddSeconds(5);
                while (__LISTENER.Resetting && tResetTO > DateTime.Now)
                {
                    System.Threading.Thread.Sleep(10);
                }

                com.clover.remotepay.transport.RetrieveDeviceStatusRequest request = new com.clover.remotepay.transport.RetrieveDeviceStatusRequest();
                request.sendLastMessage = true;
                PayLTool.PayLLogger.WriteCommMsg("Getting Clover Device Status (timeout recovery)");
                this.__CONNECTOR.RetrieveDeviceStatus(request);

                DateTime tReadyTO = DateTime.Now.AddSeconds(10);
                while (!this.__CONNECTOR.IsReady && DateTime.Now < tReadyTO)
                {
                    Thread.Sleep(10);
                }

                if (!this.__CONNECTOR.IsReady)
                {
                    PayLTool.PayLLogger.WriteCommMsg("Connector is not ready after retrieve device status after 10 seconds (timeout recovery)");
                    return;
                }

                PayLTool.PayLLogger.WriteCommMsg("Requesting last Payment Result (timeout recovery)");
                com.clover.remotepay.transport.RetrievePaymentRequest retrievePaymentRequest = new com.clover.remotepay.transport.RetrievePaymentRequest();
                // Sale, auth and manual refund send RenvoliaTransactionId as ExternalId, so the
                // same value identifies the payment to look up.
                retrievePaymentRequest.externalPaymentId = m_strctReq.RenvoliaTransactionId;
                this.__CONNECTOR.RetrievePayment(retrievePaymentRequest);

                DateTime tListenerTO = DateTime.Now.AddSeconds(10);
                while (!__LISTENER.ProcessingComplete && DateTime.Now < tListenerTO)
                {
                    System.Threading.Thread.Sleep(100);
                }

                // Only logs; the caller still reads the listener fields afterwards.
                if (DateTime.Now > tListenerTO)
                {
                    PayLTool.PayLLogger.WriteCommMsg("Attempt to get last payment result timedout failed after 10 seconds (timeout recovery)");
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteCommMsg("RECOVERY EXCEPTION: " + ex.ToString());
            }
        }

        /// <summary>
        /// Rebuilds the connector and listener on every call, then waits up to 10 s (30 s for
        /// action 24) for the connector to report ready. The wait also ends early once
        /// OnPairingCode adds this terminal to Program.__PAIRING_REQUIRED, in which case
        /// __PAIRING_REQUESTED is set. The return value is IsReady read after the wait, whichever
        /// condition ended it.
        /// </summary>
        private bool InitializeConnection()
        {
            this.__TERMINAL_IP = m_strctReq.CompType;

            // The previous listener is detached before the new one is attached, so the old one
            // stops receiving this connector's events.
            if (this.__CONNECTOR != null && this.__LISTENER != null)
            {
                this.__CONNECTOR.RemoveCloverConnectorListener(this.__LISTENER);
            }
            this.__CONNECTOR = this.GetConnector();
            this.__LISTENER = this.GetListener(this.__CONNECTOR);

            DateTime tTimeout = DateTime.Now.AddSeconds(10);

            // enable pairing while we're processing the message
            if (m_strctReq.Action == "24")
            {
                tTimeout = DateTime.Now.AddSeconds(30);
            }

            // The shared pairing set is checked on each 100 ms pass, so a pairing code event ends
            // the wait without running out the timeout.
            while (!this.__CONNECTOR.IsReady && DateTime.Now < tTimeout && !Program.__PAIRING_REQUIRED.Contains(__TERMINAL_IP))
            {
                System.Threading.Thread.Sleep(100);
            }

            // Pairing takes precedence over the not-ready message; both branches only log, and the
            // caller decides from the return value.
            if (Program.__PAIRING_REQUIRED.Contains(__TERMINAL_IP))
            {
                __PAIRING_REQUESTED = true;
                PayLTool.PayLLogger.WriteDebugMsg("Terminal pairing is required");
            }
            else if (!this.__CONNECTOR.IsReady)
            {
                PayLTool.PayLLogger.WriteDebugMsg("Terminal is not ready after 10 seconds");
            }

            return this.__CONNECTOR.IsReady;
        }

        /// <summary>
        /// With no pairing pending, sets a success response saying the terminal is already paired.
        /// Otherwise it waits up to 30 s, in 250 ms steps, for OnPairingSuccess to clear
        /// __PAIRING_REQUESTED. On timeout the response becomes -99 and the flag is cleared; if
        /// pairing completes in time, no response fields are set here.
        /// </summary>
        private void InitializeTerminalPairing()
        {
            if (!__PAIRING_REQUESTED)
            {
                m_strctResp.ResponseCode = "0";
                m_strctResp.Verbiage = "Terminal is already paired and ready for use";
            }

            // When no pairing was pending, the loop condition is false at once, so the timeout
            // check below cannot fire.
            DateTime tPairingTimeout = DateTime.Now.AddSeconds(30);
            while (__PAIRING_REQUESTED && DateTime.Now < tPairingTimeout)
            {
                System.Threading.Thread.Sleep(250);
            }

            if (DateTime.Now > tPairingTimeout)
            {
                m_strctResp.ResponseCode = "-99";
                m_strctResp.Verbiage = "Timeout pairing terminal (30 seconds)";
                __PAIRING_REQUESTED = false;
            }
        }

        /// <summary>
        /// CVM codes "0" and "1" return false; "2", "3", any other value and null all return true.
        /// </summary>
        private bool IsSignatureRequired(string cvmResult)
        {
            switch (cvmResult)
            {
                case "1":
                case "0":
                    return false;
                case "2":
                case "3":
                default:
                    return true;
            }
        }

        /// <summary>
        /// Maps the account type to the Account code: chequing gives 2, savings gives 1, and
        /// credit, none or anything else give 0.
        /// </summary>
        private string ParseAccountType(com.clover.sdk.v3.payments.AccountType accountType)
        {
            switch (accountType)
            {
                case com.clover.sdk.v3.payments.AccountType.CHEQUING:
                    return "2";
                case com.clover.sdk.v3.payments.AccountType.CREDIT:
                    return "0";
                case com.clover.sdk.v3.payments.AccountType.NONE:
                    return "0";
                case com.clover.sdk.v3.payments.AccountType.SAVINGS:
                    return "1";
                default:
                    return "0";
            }
        }

        /// <summary>
        /// Blocks until the listener reports completion or until the transaction limit minus 10 s
        /// passes (110 s with the default 120000 ms), then copies the listener's results into
        /// m_strctResp. A null listener yields code 2 without waiting.
        /// </summary>
        private void ParseProcessorResponse(CloverListener listener)
        {
            if (listener == null)
            {
                m_strctResp.ResponseCode = "2";
                m_strctResp.Verbiage = "Processing Error";
                return;
            }

            // With TransTO below 10000 the deadline is already past, so the loop is skipped and
            // recovery runs straight away.
            DateTime tTOMax = DateTime.Now.AddMilliseconds(this.intTransTOMilliSec - 10000); // Subtract max wait time off timeout to force recovery to run
            bool bTransTimeout = false;
            //wait for processor to respond
            while (!listener.ProcessingComplete && DateTime.Now < tTOMax)
            {
                // A disconnect does not end the wait by itself: the inner loop waits for the
                // device to return within the same deadline. A reconnect breaks out even if
                // processing is not complete, which sends the code to recovery below.
                if (!listener.DeviceDisconnected)
                {
                    Thread.Sleep(100);
                    continue;
                }

                PayLTool.PayLLogger.WriteCommMsg(String.Format("Device was reported disconnected after {0} seconds", (tTOMax - DateTime.Now).TotalSeconds));
                while (listener.DeviceDisconnected && DateTime.Now < tTOMax)
                {
                    Thread.Sleep(100);
                }

                if (DateTime.Now > tTOMax)
                {
                    PayLTool.PayLLogger.WriteCommMsg("Timeout expired and device was not reconnected");
                    bTransTimeout = true;
                }
                else
                {
                    PayLTool.PayLLogger.WriteCommMsg(String.Format("Device reconnected {0} seconds prior to timeout", (DateTime.Now - tTOMax).TotalSeconds));
                    break;
                }
            }

            // Covers both an ordinary timeout and one that ran out while the device was
            // disconnected.
            if (DateTime.Now > tTOMax)
            {
                PayLTool.PayLLogger.WriteCommMsg("Transaction Timeout");
                bTransTimeout = true;
            }

            // Recovery runs after a timeout or on any exit with processing incomplete, such as a
            // reconnect; parsing then continues with whatever the listener holds.
            if (bTransTimeout || !listener.ProcessingComplete)
            {
                GetResultFromFailedConnection();
            }

            //parse the output
            try
            {
                // The approved amount includes the tip: Amount 1000 with TipAmount 150 gives
                // "1150"; without a tip it is Amount alone.
                if (listener.TipAmount > 0)
                {
                    long nApprovedAmount = 0;
                    nApprovedAmount += listener.Amount;
                    nApprovedAmount += listener.TipAmount;

                    m_strctResp.ApprovedAmount = nApprovedAmount.ToString(); 
                }
                else
                {
                    m_strctResp.ApprovedAmount = listener.Amount.ToString();
                }

                // Entry mode, CardType and HostCardType are filled only on success;
                // CustomerCardDescription is set for every result.
                bool bSuccess = listener.Result == CloverListener.Results.Success;
                m_strctResp.Tip = listener.TipAmount.ToString();
                m_strctResp.TransStatus = listener.CardTransactionState.ToString();
                m_strctResp.InvoiceNo = listener.OrderId;
                m_strctResp.CustomerCardDescription = ParseCardType(listener.CardType, listener.TenderType);
                m_strctResp.CardNumber = listener.MaskedCardNumber;
                m_strctResp.Language = ParseLanguage(listener.CardLanguage);
                m_strctResp.CustomerName = listener.CardholderName;
                if (bSuccess)
                {
                    m_strctResp.CardEntryMode = ParseCardEntryType(listener.CardEntryType);
                }

                m_strctResp.EmvAid = listener.EMVApplicationID;
                m_strctResp.EmvName = listener.EMVName;
                m_strctResp.EMVAppLabel = listener.EMVApplicationLabel;

                m_strctResp.MerchantID = listener.MerchantGatewayID;
                m_strctResp.MerchantName = listener.MerchantName;
                m_strctResp.AuthCode = listener.AuthNumber;
                // Replaced further down by ParseResponseCode; HostRespText is likewise written
                // again for non-success results.
                m_strctResp.ResponseCode = listener.Result.ToString();
                m_strctResp.HostRespText = listener.ResultMessage;
                m_strctResp.SequenceNumber = listener.TransactionNumber;
                m_strctResp.Trace = listener.ReferenceId;
                m_strctResp.TransactionReferenceNumber = listener.PaymentId;
                if (bSuccess)
                {
                    m_strctResp.CardType = ParseCardType(listener.CardType, listener.TenderType);
                }

                if (bSuccess)
                {
                    m_strctResp.HostCardType = ParseCardType(listener.CardType, listener.TenderType);
                }

                // This represents the verification method
                m_strctResp.CvmResult = ParseCVMResult(listener.CVMResult);
                m_strctResp.Surcharge = listener.ServiceCharge.ToString();
                m_strctResp.Account = ParseAccountType(listener.AccountType);

                // A captured signature is returned as base64 PNG and marks no signature as still
                // required; otherwise the need is derived from the CVM result.
                if (listener.SignatureBytes != null)
                {
                    m_strctResp.Signature = Convert.ToBase64String(listener.SignatureBytes);
                    m_strctResp.MimeType = "image/png";
                    m_strctResp.SignatureReq = false.ToString();
                }
                else
                {
                    m_strctResp.SignatureReq = IsSignatureRequired(m_strctResp.CvmResult).ToString();
                }

                // Closeout text, when present, is returned as the merchant receipt.
                if (!String.IsNullOrWhiteSpace(listener.CloseoutResult))
                {
                    m_strctResp.MerchantReceipt = listener.CloseoutResult;
                }

                // Two codes come from one result. ResponseCode uses ResponseCodeUtils.GetValue,
                // while RenvoliaResponseCode is the enum's integer value as text; unmapped results
                // give -1 and TransactionNotSupported respectively.
                m_strctResp.ResponseCode = ParseResponseCode(listener.Result);
                m_strctResp.RenvoliaResponseCode = ParseToRenvoliaResponseCode(listener.Result);

                // Non-success results also expose the listener's message as the verbiage.
                if (listener.Result != CloverListener.Results.Success)
                {
                    m_strctResp.HostRespText = listener.ResultMessage;
                    m_strctResp.Verbiage = listener.ResultMessage;
                }
            }
            catch (Exception)
            {
                //Do nothing
            }
        }

        /// <summary>
        /// Maps entry methods to one-letter codes: swipe gives S, chip I, contactless C, keyed or
        /// manual M, voice N, and anything else O.
        /// </summary>
        private String ParseCardEntryType(com.clover.sdk.v3.payments.CardEntryType entryType)
        {
            switch (entryType)
            {
                case com.clover.sdk.v3.payments.CardEntryType.SWIPED:
                case com.clover.sdk.v3.payments.CardEntryType.OFFLINE_SWIPED:
                    return "S";
                case com.clover.sdk.v3.payments.CardEntryType.EMV_CONTACT:
                    return "I";
                case com.clover.sdk.v3.payments.CardEntryType.EMV_CONTACTLESS:
                case com.clover.sdk.v3.payments.CardEntryType.MSD_CONTACTLESS:
                    return "C";
                case com.clover.sdk.v3.payments.CardEntryType.KEYED:
                case com.clover.sdk.v3.payments.CardEntryType.OFFLINE_KEYED:
                case com.clover.sdk.v3.payments.CardEntryType.PINPAD_MANUAL_ENTRY:
                    return "M";
                case com.clover.sdk.v3.payments.CardEntryType.VOICE:
                    return "N";
                default:
                    return "O";
            }
        }

        /// <summary>
        /// Tender type wins over card type: "Debit Card" or "INTERAC" in any case, or exactly
        /// "UNKNOWN", gives DEBIT before the card type is checked. A null tender falls through to
        /// the card type map, where unmapped types give UNKNOWN.
        /// </summary>
        private string ParseCardType(com.clover.sdk.v3.payments.CardType cardtype, string tenderType)
        {
            if (tenderType != null)
            {
                if (tenderType.Equals("Debit Card", StringComparison.InvariantCultureIgnoreCase)
                    || tenderType.Equals("INTERAC", StringComparison.InvariantCultureIgnoreCase)
                    || tenderType.Equals("UNKNOWN"))
                {
                    return "DEBIT";
                }
            }

            switch (cardtype)
            {
                case com.clover.sdk.v3.payments.CardType.AMEX:
                    return "AMEX";
                case com.clover.sdk.v3.payments.CardType.CHINA_UNION_PAY:
                    return "UNIONPAY";
                case com.clover.sdk.v3.payments.CardType.DINERS_CLUB:
                    return "DINERS";
                case com.clover.sdk.v3.payments.CardType.DISCOVER:
                    return "DISCOVER";
                case com.clover.sdk.v3.payments.CardType.EBT:
                    return "EBT";
                case com.clover.sdk.v3.payments.CardType.JCB:
                    return "JCB";
                case com.clover.sdk.v3.payments.CardType.MC:
                    return "M/C";
                case com.clover.sdk.v3.payments.CardType.VISA:
                    return "VISA";
                case com.clover.sdk.v3.payments.CardType.INTERAC:
                    return "DEBIT";
                case com.clover.sdk.v3.payments.CardType.CARTE_BLANCHE:
                    return "BLANCHE";
                case com.clover.sdk.v3.payments.CardType.LASER:
                    return "LASER";
                case com.clover.sdk.v3.payments.CardType.GIFT_CARD:
                    return "GIFT";
                case com.clover.sdk.v3.payments.CardType.MAESTRO:
                    return "MAESTRO";
                default:
                    return "UNKNOWN";
            }
        }

        private String ParseCVMResult(string cvmResult)
        {
            return cvmResult;
        }

        private String ParseError(string errorCode)
        {
            return string.Empty;
        }

        /// <summary>
        /// Trims and upper-cases before matching, so " fr " gives FRA; null, blank and other
        /// languages give an empty string.
        /// </summary>
        private String ParseLanguage(string strLanguage)
        {
            if (String.IsNullOrWhiteSpace(strLanguage))
            {
                return String.Empty;
            }

            switch (strLanguage.Trim().ToUpper())
            {
                case "FR":
                    return "FRA";
                case "EN":
                    return "ENG";
                default:
                    return String.Empty;
            }
        }

        /// <summary>
        /// Splits on the two-character sequence of record separator then group separator, drops the
        /// first six characters of every non-blank segment, and rejoins with the platform newline.
        /// Each non-blank segment must be at least six characters long, since Substring(6) throws
        /// on a shorter one.
        /// </summary>
        private string ParseReceipt(string originalReceipt)
        {
            byte[] BoundaryChars = new byte[] { 0x1E, 0x1D };
            string[] results = originalReceipt.Split(new string[] { Encoding.ASCII.GetString(BoundaryChars) }, StringSplitOptions.None);
            for (int i = 0; i < results.Length; i++)
            {
                if (!String.IsNullOrWhiteSpace(results[i]))
                {
                    results[i] = results[i].Substring(6);
                }
            }

            // Rejoin w/ carriage return
            return String.Join(Environment.NewLine, results);
        }

        /// <summary>
        /// Error and unmapped results both return the literal -1 rather than a looked-up code.
        /// </summary>
        private String ParseResponseCode(CloverListener.Results result)
        {
            switch (result)
            {
                case CloverListener.Results.Cancel:
                    return BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.CancelledByCustomerOnPinpad);
                case CloverListener.Results.Error:
                    return "-1";
                case CloverListener.Results.Fail:
                    return BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.TransactionDeclined);
                case CloverListener.Results.Success:
                    return BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.Success);
                default:
                    return "-1";
            }
        }

        private String ParseToRenvoliaResponseCode(CloverListener.Results result)
        {
            BeldeTra.ResponseCodes code;
            switch (result)
            {
                case CloverListener.Results.Cancel:
                    code = BeldeTra.ResponseCodes.CancelledByCustomerOnPinpad;
                    break;
                case CloverListener.Results.Error:
                    code = BeldeTra.ResponseCodes.ProviderGenError;
                    break;
                case CloverListener.Results.Fail:
                    code = BeldeTra.ResponseCodes.TransactionDeclined;
                    break;
                case CloverListener.Results.Success:
                    code = BeldeTra.ResponseCodes.Success;
                    break;
                default:
                    code = BeldeTra.ResponseCodes.TransactionNotSupported;
                    break;
            }

            return ((int)code).ToString();
        }

        /// <summary>
        /// The closeout outcome is read back through ParseProcessorResponse, which copies the
        /// listener's closeout text into MerchantReceipt.
        /// </summary>
        private void ProcessBatchClose()
        {
            com.clover.remotepay.sdk.CloseoutRequest request = new com.clover.remotepay.sdk.CloseoutRequest();
            request.AllowOpenTabs = true; // Allow Clover Pre-Auth
            __CONNECTOR.Closeout(request);
            ParseProcessorResponse(__LISTENER);
        }

        private void ProcessGetBatchTotals()
        {
        }

        /// <summary>
        /// Shares its settings with the sale. The amount is parsed with Convert.ToInt64 and throws
        /// on non-numeric text, and the transaction id goes out as ExternalId for later recovery.
        /// Confirmations and signatures are accepted automatically, with no duplicate checking and
        /// no restart after failure, and printing is off when Program._disablePrintAtTerminal is
        /// set. No tip mode is set here.
        /// </summary>
        private void ProcessPurchaseAsAuth()
        {
            com.clover.remotepay.sdk.AuthRequest request = new com.clover.remotepay.sdk.AuthRequest();
            request.Amount = Convert.ToInt64(m_strctReq.Amount);
            request.ExternalId = m_strctReq.RenvoliaTransactionId;
            request.AutoAcceptPaymentConfirmations = true;
            request.AutoAcceptSignature = true;
            request.DisableDuplicateChecking = true;
            request.CardEntryMethods = Program.CardEntryMethods;
            request.DisableRestartTransactionOnFail = true;
            if (Program._disablePrintAtTerminal)
            {
                request.DisableReceiptSelection = true;
                request.DisablePrinting = true;
            }

            __CONNECTOR.Auth(request);

            this.ParseProcessorResponse(__LISTENER);
        }

        /// <summary>
        /// Adds on-screen tip entry before payment when Program._promptForTip is set; the outcome
        /// is collected afterwards by ParseProcessorResponse polling the listener.
        /// </summary>
        private void ProcessPurchaseAsSale()
        {
            com.clover.remotepay.sdk.SaleRequest request = new com.clover.remotepay.sdk.SaleRequest();
            request.Amount = Convert.ToInt64(m_strctReq.Amount);
            request.ExternalId = m_strctReq.RenvoliaTransactionId;
            request.AutoAcceptPaymentConfirmations = true;
            request.AutoAcceptSignature = true;
            request.DisableDuplicateChecking = true;
            request.CardEntryMethods = Program.CardEntryMethods;
            request.DisableRestartTransactionOnFail = true;
            if (Program._disablePrintAtTerminal )
            {
                request.DisableReceiptSelection = true;
                request.DisablePrinting = true;
            }

            if (Program._promptForTip)
            {
                request.TipMode = com.clover.remotepay.sdk.TipMode.ON_SCREEN_BEFORE_PAYMENT;
            }

            __CONNECTOR.Sale(request);

            this.ParseProcessorResponse(__LISTENER);
        }

        /// <summary>
        /// Requests a full refund with empty order and payment ids; the amount is still parsed from
        /// the request.
        /// </summary>
        private void ProcessRefund()
        {
            com.clover.remotepay.sdk.RefundPaymentRequest request = new com.clover.remotepay.sdk.RefundPaymentRequest();
            request.Amount = Convert.ToInt64(m_strctReq.Amount);
            request.FullRefund = true;
            request.OrderId = String.Empty;
            request.PaymentId = String.Empty;
            __CONNECTOR.RefundPayment(request);

            this.ParseProcessorResponse(__LISTENER);
        }

        /// <summary>
        /// Refund with no original payment reference: it uses Program.CardEntryMethods and sends
        /// the transaction id as ExternalId, the same id recovery looks up.
        /// </summary>
        private void ProcessManualRefund()
        {
            com.clover.remotepay.sdk.ManualRefundRequest request = new com.clover.remotepay.sdk.ManualRefundRequest();
            request.Amount = Convert.ToInt64(m_strctReq.Amount);
            request.AutoAcceptPaymentConfirmations = true;
            request.DisableDuplicateChecking = true;
            request.ExternalId = m_strctReq.RenvoliaTransactionId;
            request.DisableRestartTransactionOnFail = true;
            request.CardEntryMethods = Program.CardEntryMethods;
            __CONNECTOR.ManualRefund(request);

            this.ParseProcessorResponse(__LISTENER);
        }

        /// <summary>
        /// Targets an existing payment by OrigInvNum as order id and VoidOrigTrxRefNumber as
        /// payment id; TipAmount must parse as a 64-bit integer.
        /// </summary>
        private void ProcessTipAdjust()
        {
            com.clover.remotepay.sdk.TipAdjustAuthRequest request = new com.clover.remotepay.sdk.TipAdjustAuthRequest();
            request.OrderID = m_strctReq.OrigInvNum;
            request.PaymentID = m_strctReq.VoidOrigTrxRefNumber;
            request.TipAmount = Convert.ToInt64(m_strctReq.TipAmount);

            __CONNECTOR.TipAdjustAuth(request);

            this.ParseProcessorResponse(__LISTENER);
        }

        /// <summary>
        /// Voids by original invoice number and transaction reference, giving the USER_CANCEL name
        /// as the reason.
        /// </summary>
        private void ProcessVoid()
        {
            com.clover.remotepay.sdk.VoidPaymentRequest request = new com.clover.remotepay.sdk.VoidPaymentRequest();
            request.OrderId = m_strctReq.VoidOrigInvoiceNo;
            request.PaymentId = m_strctReq.VoidOrigTrxRefNumber;
            request.VoidReason = CloverListener.VoidReason.USER_CANCEL.ToString();

            __CONNECTOR.VoidPayment(request);

            this.ParseProcessorResponse(__LISTENER);
            // Set after parsing, so the original authorization code from the request overrides
            // whatever auth number the listener returned.
            m_strctResp.AuthCode = m_strctReq.VoidOrigAthCode;
        }

        private string WriteTransResult()
        {
            //NOTE: here we only return the processor response and the console app will send back to renvolia server
            return m_strctResp.SerializeResponse();
        }
        #endregion

        /// <summary>
        /// Marks this terminal as needing pairing, which ends InitializeConnection's wait, and
        /// stores the code in Program.__PAIRING_PIN for ProcessMessage to return. It then sends an
        /// UpdatePairingCode message as UTF-8 XML to the TablePay host over a new TCP connection; a
        /// send failure is logged, and the pairing state stays recorded.
        /// </summary>
        public static void OnPairingCode(RequestProcessing proc, string pairingCode)
        {
            PayLTool.PayLLogger.WriteCommMsg(String.Format("CLOVER: Pairing required for IP {0}, code is {1}", proc.__TERMINAL_IP, pairingCode));
            Program.__PAIRING_REQUIRED.Add(proc.__TERMINAL_IP);
            Program.__PAIRING_PIN = pairingCode;

            var pairingCodeMsg = new ZenbeVia.RenvoliaConfigurationUpdate();
            pairingCodeMsg.Action = ZenbeVia.RenvoliaConfigurationUpdate.ACTION.UpdatePairingCode;
            pairingCodeMsg.TerminalIpAddress = proc.__TERMINAL_IP;
            pairingCodeMsg.TerminalPairingCode = pairingCode;

            try
            {
                using (var sendClient = new TcpClient())
                {
                    sendClient.Connect(ca.renvolia.TablePay.TablePayConnector._tablePayHostIpAddress,
                                       ca.renvolia.TablePay.TablePayConnector._tablePayHostPort);
                    sendClient.Client.Send(Encoding.UTF8.GetBytes(pairingCodeMsg.XML));
                    sendClient.Close();
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "OnPairingCode: Exception while updating Clover Pairing code => " + ex.ToString());
            }
        }

        /// <summary>
        /// Only logs; null state or message are written as empty strings.
        /// </summary>
        public static void OnPairingState(RequestProcessing proc, string state, string message)
        {
            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.COMM,
                                         String.Format("OnPairingState: State = {0}, Message = {1}", state ?? String.Empty, message ?? String.Empty));
        }

        /// <summary>
        /// Sends the new auth token to the TablePay host and stores it in
        /// Program.__PAIRING_AUTH_KEYS under the terminal IP, adding or replacing it. It then sends
        /// an UpdatePairingCode with an empty code and clears __PAIRING_REQUESTED, which ends the
        /// wait in InitializeTerminalPairing. Each send uses its own connection, and a failure in
        /// one is logged without stopping the later steps.
        /// </summary>
        public static void OnPairingSuccess(RequestProcessing proc, string pairingAuthToken)
        {
            var addPairingTokenMsg = new ZenbeVia.RenvoliaConfigurationUpdate();
            addPairingTokenMsg.Action = ZenbeVia.RenvoliaConfigurationUpdate.ACTION.TerminalPairingCodeUpdate;
            addPairingTokenMsg.TerminalIpAddress = proc.__TERMINAL_IP;
            addPairingTokenMsg.TerminalPairingCode = pairingAuthToken;

            try
            {
                using (var sendClient = new TcpClient())
                {
                    sendClient.Connect(ca.renvolia.TablePay.TablePayConnector._tablePayHostIpAddress,
                                       ca.renvolia.TablePay.TablePayConnector._tablePayHostPort);
                    sendClient.Client.Send(Encoding.UTF8.GetBytes(addPairingTokenMsg.XML));
                    sendClient.Close();
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "OnPairingSuccess: Exception while updating Clover Pairing Token => " + ex.ToString());
            }

            if (!Program.__PAIRING_AUTH_KEYS.ContainsKey(proc.__TERMINAL_IP))
            {
                PayLTool.PayLLogger.WriteCommMsg(String.Format("CLOVER: Pairing Token not found for IP {0}, adding new token", proc.__TERMINAL_IP));
                Program.__PAIRING_AUTH_KEYS.Add(proc.__TERMINAL_IP, pairingAuthToken);
            }
            else
            {
                PayLTool.PayLLogger.WriteCommMsg(String.Format("CLOVER: Updating Pairing Token for IP {0}",
                                                               proc.__TERMINAL_IP));
                Program.__PAIRING_AUTH_KEYS[proc.__TERMINAL_IP] = pairingAuthToken;
            }

            // Same message type that OnPairingCode sends, here carrying an empty code for this
            // terminal.
            var pairingCodeMsg = new ZenbeVia.RenvoliaConfigurationUpdate();
            pairingCodeMsg.Action = ZenbeVia.RenvoliaConfigurationUpdate.ACTION.UpdatePairingCode;
            pairingCodeMsg.TerminalIpAddress = proc.__TERMINAL_IP;
            pairingCodeMsg.TerminalPairingCode = String.Empty;

            try
            {
                using (var sendClient = new TcpClient())
                {
                    sendClient.Connect(ca.renvolia.TablePay.TablePayConnector._tablePayHostIpAddress,
                                       ca.renvolia.TablePay.TablePayConnector._tablePayHostPort);
                    sendClient.Client.Send(Encoding.UTF8.GetBytes(pairingCodeMsg.XML));
                    sendClient.Close();
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "Exception while updating Clover Pairing code => " + ex.ToString());
            }

            proc.__PAIRING_REQUESTED = false;
        }
    }
}
