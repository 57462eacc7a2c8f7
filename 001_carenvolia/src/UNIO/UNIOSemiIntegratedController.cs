/*
 * Passes a payment request from the processor layer to a UNIO terminal and blocks until the
 * terminal's result arrives. ProcessTransactionRequest builds an ExecuteRequest message from the
 * request's action code and registers the transaction in a pool keyed by terminal address. It then
 * hands the message to the OnSendTransactionNotificationToTerminal subscriber and polls every half
 * second for up to 130 seconds. ProcessTransactionResponse is called with the terminal's result
 * message. It finds the pooled entry by the same address, copies the result fields into the stored
 * response and sets Complete, which ends the wait. Every read or change of the pool happens under
 * a lock on the pool itself.
 */
namespace ca.renvolia.UNIO {
    using System;
    using System.Collections.Generic;
    using System.Threading;
    using ZenbeVia;
    using PayLTool;
    using UNIO;
    
    internal class UNIOSemiIntegratedController : UNIOBase {

        #region Members

        // AppId MUST be a GUID
        internal const string __APP_ID = "00000000-0000-0000-0000-000000000000";

        // List of pending transactions.
        Dictionary<string, SemiIntegratedTransaction> _transactionPool = new Dictionary<string, SemiIntegratedTransaction>();

        /// <summary>
        /// Carries one pending transaction between the two methods: the caller's request and
        /// response objects plus the UNIO messages built for them. Complete is volatile because
        /// ProcessTransactionResponse sets it on one thread while ProcessTransactionRequest reads
        /// it on another in its polling loop.
        /// </summary>
        internal class SemiIntegratedTransaction
        {
            public ZenbeVia.ProcessorRequestParamCrDB TransRequest;
            public ZenbeVia.ProcessorResponseParam TransResponse;
            public UNIOMessage UNIORequest;
            public UNIOMessage UNIOResponse;
            public string TerminalIp = string.Empty;
            public volatile bool Complete;
        }

        #endregion Members

        #region Delegates

        #region SendTransactionNotificationToTerminal

        /// <summary>
        /// Returns true when the message reached the terminal. A false return makes
        /// ProcessTransactionRequest fail the transaction at once with code -1 instead of waiting.
        /// </summary>
        public delegate bool SendTransactionNotificationToTerminal(UNIOMessage message);

        public event SendTransactionNotificationToTerminal OnSendTransactionNotificationToTerminal;

        /// <summary>
        /// With no subscriber this throws. Inside ProcessTransactionRequest the exception lands in
        /// the catch block, which gives code -1 and the generic error text. With several
        /// subscribers, the multicast call returns only the last handler's result.
        /// </summary>
        internal virtual bool RaiseSendTransactionNotificationToTerminal(UNIOMessage message)
        {
            if (OnSendTransactionNotificationToTerminal != null)
            {
                return OnSendTransactionNotificationToTerminal(message);
            }
            else
            {
                throw new NotImplementedException("Processor must subscribe to UNIOSemiIntegratedController.OnSendTransactionNotificationToTerminal");
            }
        }

        #endregion SendTransactionNotificationToTerminal

        #endregion Delegates

        #region Properties

        /// <summary>
        /// Read only when building a sale (action 00): true sends the sale as AUTH, false sends it
        /// as SALE.
        /// </summary>
        bool _enableTips = false;

        internal bool EnableTips
        {
            get { return _enableTips; }
            set { _enableTips = value; }
        }

        #endregion Properties

        #region Constructors

        public UNIOSemiIntegratedController()
        {
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// Blocks the calling thread until the terminal answers or about 130 seconds pass. Every
        /// outcome is reported through transResponse.ResponseCode and Verbiage rather than by
        /// throwing, because any exception is caught below.
        /// </summary>
        internal void ProcessTransactionRequest(ref ZenbeVia.ProcessorRequestParamCrDB transRequest, ref ZenbeVia.ProcessorResponseParam transResponse)
        {
            SemiIntegratedTransaction transaction = null;
            try
            {
                // This same instance is what the finally block compares against the pool, so it
                // only ever removes its own entry.
                transaction = new SemiIntegratedTransaction();
                transaction.TransRequest = transRequest;
                transaction.TransResponse = transResponse;
                transaction.UNIORequest = new UNIOMessage();
                // The pool is keyed on CompType, which also serves as the terminal address. A
                // second request for the same terminal while one is pending throws here on the
                // duplicate key, and the caller gets code -1. The finally block leaves the first
                // request's entry in place.
                lock (_transactionPool)
                {
                    _transactionPool.Add(transRequest.CompType, transaction);
                }

                // AppId MUST be a GUID
                transaction.UNIORequest.AppId = __APP_ID;
                // CompType doubles as the terminal's IP address and SerialPort as its port.
                // Convert.ToInt32 throws on a value it cannot convert. The entry is already pooled
                // by then, so the catch reports code -1 and the finally block removes the entry.
                transaction.UNIORequest.TerminalIPAddress = transRequest.CompType;
                transaction.UNIORequest.TerminalIPPort = Convert.ToInt32(transRequest.SerialPort);
                // Every request, whatever its action, opens the same terminal activity with
                // receipts disabled. The switch below only adds the extras specific to each
                // action.
                transaction.UNIORequest.Action = UNIOMessage.ACTIONTYPES.ExecuteRequest;
                transaction.UNIORequest.ExecuteRequest.Class = "ca.renvolia.paswt.MainActivity";
                transaction.UNIORequest.ExecuteRequest.Package = "ca.renvolia.paswt";
                transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.Boolean, "EnableReceipt", "false"));

                // Set the required fields for each type of message
                switch (transRequest.Action)
                {
                    // Amount is passed through as given with the Long data type. ExternalID
                    // carries the caller's MessageIdentifier.
                    case "00":   // sale

                        transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "TransType", (EnableTips ? "AUTH" : "SALE")));
                        transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.Long, "Amount", transRequest.Amount));
                        transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "ExternalID", transRequest.MessageIdentifier));
                        break;

                    // A tip adjustment points at the earlier payment by sending
                    // VoidOrigTraceNumber as PaymentId and VoidOrigInvoiceNo as OrderId. It sends
                    // only TipAmount, not Amount.
                    case "05":   // tip
                        transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "TransType", "TIPADJUST"));
                        transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.Long, "TipAmount", transRequest.TipAmount));
                        transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "PaymentId", transRequest.VoidOrigTraceNumber));
                        transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "OrderId", transRequest.VoidOrigInvoiceNo));
                        break;

                    // Refund has the same three extras as sale, but the type is always REFUND
                    // whatever EnableTips holds.
                    case "10":   // refund
                        transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "TransType", "REFUND"));
                        transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.Long, "Amount", transRequest.Amount));
                        transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "ExternalID", transRequest.MessageIdentifier));
                        break;

                    // Void identifies the payment by VoidOrigTrxRefNumber, where tip adjustment
                    // uses VoidOrigTraceNumber. Any action other than 00, 05, 10 or 30 matches no
                    // case and is sent with only the EnableReceipt extra.
                    case "30":   // void
                        transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "TransType", "VOID"));
                        transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "PaymentId", transRequest.VoidOrigTrxRefNumber));
                        transaction.UNIORequest.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "OrderId", transRequest.VoidOrigInvoiceNo));
                        break;
                }

                // Send the request to the UNIO terminal
                if (!RaiseSendTransactionNotificationToTerminal(transaction.UNIORequest))
                {
                    // A refused send fails at once without waiting. The entry is removed here, so
                    // the finally block finds nothing left to remove.
                    transResponse.ResponseCode = "-1";
                    transResponse.Verbiage = "Communication timeout with Terminal";
                    lock (_transactionPool)
                    {
                        _transactionPool.Remove(transRequest.CompType);
                    }
                    return;
                }

                // Wait for the transaction to complete, but timeout after 130 seconds, regardless
                // NOTE: This may include a 120 second tip wait time on the terminal.
                DateTime timeout = DateTime.Now.AddSeconds(130);
                // Becomes true once the pool no longer holds this terminal's key. After that the
                // pool is not checked again, and the loop only watches Complete and the deadline.
                bool waitingOnNotification = false;
                // Polls every 500 ms, so the loop makes at most about 260 passes before the
                // 130-second deadline ends it. ProcessTransactionResponse setting Complete ends it
                // sooner.
                while (!transaction.Complete && DateTime.Now < timeout)
                {
                    if (!waitingOnNotification)
                    {
                        // ContainsPending takes the pool lock, so this check cannot interleave
                        // with an Add or Remove on another thread.
                        if (!ContainsPending(transRequest.CompType))
                        {
                            waitingOnNotification = true;
                        }
                        else
                        {
                            // This branch cannot fire inside the loop, because the loop already
                            // stops at timeout. Reaching the limit is handled after the loop.
                            if (DateTime.Now > timeout.AddSeconds(5))
                            {
                                transResponse.ResponseCode = "-1";
                                transResponse.Verbiage = "Communication timeout with Terminal";
                                lock (_transactionPool)
                                {
                                    _transactionPool.Remove(transRequest.CompType);
                                }
                                break;
                            }
                        }
                    }
                    // The thread sleeps between polls instead of spinning, so a result that
                    // arrives mid-sleep is noticed at most half a second later.
                    Thread.Sleep(500);
                }
                // Complete still being false means the deadline passed with no terminal result.
                // The caller gets -1, and the finally block then drops the pool entry.
                if (!transaction.Complete)
                {
                    transResponse.ResponseCode = "-1";
                    transResponse.Verbiage = "Communication timeout with Terminal";
                }
            }
            catch (Exception ex)
            {

                // The duplicate-key Add, a failed port conversion and a missing send subscriber
                // all end here with code -1 and the same generic text. The full exception goes
                // only to the file log.
                transResponse.ResponseCode = "-1";
                transResponse.Verbiage = "An error occured communicating with terminal";
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Clover.ProcessMessage: Exception => " + ex.ToString());
            }
            finally
            {
                // Removes this request's entry on every exit path, so a late terminal result finds
                // no entry and is ignored.
                lock (_transactionPool)
                {
                    SemiIntegratedTransaction pending;
                    if (_transactionPool.TryGetValue(transRequest.CompType, out pending) && pending == transaction)
                    {
                        _transactionPool.Remove(transRequest.CompType);
                    }
                }
            }
        }

        /// <summary>
        /// Here request is the terminal's incoming result and response is the reply sent back to
        /// it. A result is matched to a waiting transaction only by request.TerminalIPAddress,
        /// which must equal the CompType used when the request was pooled. With no matching entry
        /// the method returns at once, leaving response unchanged and setting nothing.
        /// </summary>
        internal void ProcessTransactionResponse(UNIOMessage request, ref UNIOMessage response)
        {
            SemiIntegratedTransaction trans;
            bool found;
            // The entry is not removed here. The waiting ProcessTransactionRequest removes it in
            // its finally block after it sees Complete.
            lock (_transactionPool)
            {
                found = _transactionPool.TryGetValue(request.TerminalIPAddress, out trans);
            }
            if (!found || trans == null)
            {
                return;
            }

            // The IP pool for UNIO contains the IP (so we don't have the port).
            // Therefore, I take the results and parse each result with the correct value
            if (request.ResultType == UNIOMessage.ResultTypes.INUSE)
            {
                // An in-use terminal is reported with code 200, and none of the form results are
                // read.
                trans.TransResponse.ResponseCode = "200";
                trans.TransResponse.Verbiage = "Terminal In Use";
            }
            else
            {
                string lastErrorMessage = String.Empty;
                // Keys are upper-cased before matching, so "cardNo" and "CARDNO" fill the same
                // field, and unknown keys are ignored. When two pairs set the same field, the
                // later one wins.
                foreach (KeyValuePair<string, string> formResult in request.FormResults)
                {
                    switch (formResult.Key.ToUpper())
                    {
                        case "PROCESSAMT":
                            trans.TransResponse.ApprovedAmount = formResult.Value;
                            break;
                        case "PROVIDERTRANSID":
                            trans.TransResponse.AuthCode = formResult.Value;
                            break;
                        case "CARDNO":
                            trans.TransResponse.CardNumber = formResult.Value;
                            break;
                        case "CARDENTRYMETHOD":
                            trans.TransResponse.CardEntryMode = formResult.Value;
                            break;
                        case "EMVAPPLABEL":
                            trans.TransResponse.EMVAppLabel = formResult.Value;
                            break;
                        case "INVOICENO":
                            trans.TransResponse.InvoiceNo = formResult.Value;
                            break;
                        case "TRANSACTIONREFERENCENUMBER":
                            trans.TransResponse.TransactionReferenceNumber = formResult.Value;
                            break;
                        case "TRACE":
                            trans.TransResponse.Trace = formResult.Value;
                            break;
                        case "TIPAMT":
                            trans.TransResponse.Tip = formResult.Value;
                            break;
                        case "SEQUENCENUMBER":
                            trans.TransResponse.SequenceNumber = formResult.Value;
                            break;
                        // CARDCODE also fills HostCardType. A HOSTCARDTYPE pair therefore
                        // overrides it only when it comes after CARDCODE in FormResults; if it
                        // comes first, CARDCODE replaces it.
                        case "CARDCODE":
                            trans.TransResponse.CardType = formResult.Value;
                            trans.TransResponse.HostCardType = formResult.Value;
                            break;
                        case "MERCHID":
                            trans.TransResponse.MerchantID = formResult.Value;
                            break;
                        case "SURCHARGE":
                            trans.TransResponse.Surcharge = formResult.Value;
                            break;
                        case "CUSTCARDDESC":
                            trans.TransResponse.CustomerCardDescription = formResult.Value;
                            break;
                        case "HOSTCARDTYPE":
                            trans.TransResponse.HostCardType = formResult.Value;
                            break;
                        case "CARDBALANCE":
                            trans.TransResponse.CardBalance = formResult.Value;
                            break;
                        case "CUSTNAME":
                            trans.TransResponse.CustomerName = formResult.Value;
                            break;
                        case "CVMRESULT":
                            trans.TransResponse.CvmResult = formResult.Value;
                            break;
                        case "EMVAID":
                            trans.TransResponse.EmvAid = formResult.Value;
                            break;
                        case "EMVNAME":
                            trans.TransResponse.EmvName = formResult.Value;
                            break;
                        // Both keys feed one message and blank values are skipped, so the last
                        // non-blank one wins. For example, FAILREASON "Card expired" followed by
                        // an empty VERBIAGE leaves "Card expired".
                        case "FAILREASON":
                        case "VERBIAGE":
                            if (!string.IsNullOrWhiteSpace(formResult.Value))
                            {
                                lastErrorMessage = formResult.Value;
                            }
                            break;
                    }
                }

                // A missing or blank PROVIDERTRANSID falls back to the request's VoidOrigAthCode.
                if (string.IsNullOrWhiteSpace(trans.TransResponse.AuthCode))
                {
                    trans.TransResponse.AuthCode = trans.TransRequest.VoidOrigAthCode;
                }

                // Only the result type decides the outcome: TRUE gives 0 and CANCEL gives 12. Any
                // other type gives -1 with the last non-blank FAILREASON or VERBIAGE, or "Unknown
                // Error" when there was none.
                if (request.ResultType == UNIOMessage.ResultTypes.TRUE)
                {
                    trans.TransResponse.ResponseCode = "0";
                    trans.TransResponse.Verbiage = "Complete";
                }
                else if (request.ResultType == UNIOMessage.ResultTypes.CANCEL)
                {
                    trans.TransResponse.ResponseCode = "12";
                    trans.TransResponse.Verbiage = "Cancelled on Pinpad";
                }
                else
                {
                    trans.TransResponse.ResponseCode = "-1";
                    trans.TransResponse.Verbiage = (string.IsNullOrWhiteSpace(lastErrorMessage) ? "Unknown Error" : lastErrorMessage);
                }

            }

            // Return a message back to UNIO indicating completion.
            response.Action = UNIOMessage.ACTIONTYPES.RESET;

            // All transactions wait for this flag before they timeout after 130 seconds
            trans.Complete = true;
        }

        /// <summary>
        /// Used by the polling loop to learn whether its key is still pooled. Taking the lock keeps
        /// the check consistent with the Add and Remove calls in ProcessTransactionRequest.
        /// </summary>
        private bool ContainsPending(string key)
        {
            lock (_transactionPool)
            {
                return _transactionPool.ContainsKey(key);
            }
        }

        #endregion Methods
    }
}
