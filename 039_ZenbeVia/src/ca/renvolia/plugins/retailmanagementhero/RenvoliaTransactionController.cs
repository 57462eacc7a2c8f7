/*
 * Sends the card tenders of a point-of-sale transaction, one at a time, as XML over TCP to a local
 * payment host, and writes each host reply back onto its tender entry. Callers put
 * TransactionHolder objects, whose requests GetRenvoliaRequestFromTender can build, into both
 * Transactions and TransactionQueue, then call ProcessTransactions. Its worker thread dequeues
 * each holder and calls ProcessTransaction, which does the network exchange and passes approvals
 * and declines to the parse methods. Those methods update tender fields through the WPF dispatcher
 * and save the entry. Outcomes are reported through the four delegate fields, and a failure first
 * reverses every approved tender.
 */
using ca.renvolia.plugins.retailmanagementhero;
using BeldeTra.classes;
using RetailHero.POS.Core.Shared.Contracts.Models;
using RetailHero.POS.Core.Shared.Enumerations;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Threading;
using System.Xml;

namespace ca.renvolia.plugins.retailmanagementhero
{
    internal class RenvoliaTransactionController
    {
        #region Events
        
        public delegate void TransactionComplete();

        public delegate void TransactionPartialApproval();

        public delegate void TransactionFailed(String reason, ITenderEntry tenderEntry);

        public delegate void PromptForNextTender();

        public virtual void RaiseTransactionPartialApproval()
        {
            if (this.OnTransactionPartialApproval != null)
                OnTransactionPartialApproval();
        }

        public virtual void RaiseTransactionComplete()
        {
            if (this.OnTransactionComplete != null)
                OnTransactionComplete();
        }

        /// <summary>
        /// Reversal of approved tenders happens only when a failure handler is assigned. Without
        /// one, nothing is reversed and nothing is reported.
        /// </summary>
        public virtual void RaiseTransactionFailed(String reason, ITenderEntry tenderEntry)
        {
            if (this.OnTransactionFailed != null)
            {
                ReverseAllCurrentTransactions();

                OnTransactionFailed(reason, tenderEntry);
            }
        }

        public virtual void RaisePromptForNextTender()
        {
            if (this.OnPromptForNextTender != null)
                OnPromptForNextTender();
        }

        /// <summary>
        /// The host code assigns these handlers. Each Raise method checks for null, so an
        /// unassigned handler is simply skipped.
        /// </summary>
        public RenvoliaTransactionController.TransactionPartialApproval OnTransactionPartialApproval;

        public RenvoliaTransactionController.TransactionComplete OnTransactionComplete;

        public RenvoliaTransactionController.TransactionFailed OnTransactionFailed;

        public RenvoliaTransactionController.PromptForNextTender OnPromptForNextTender;

        #endregion

        /// <summary>
        /// True with two or more holders. Only in that case does ProcessTransactions pause and
        /// prompt between tenders.
        /// </summary>
        internal Boolean HasMultipleTenders
        {
            get
            {
                return Transactions.Count > 1;
            }
        }

        internal Boolean HasTransactions
        {
            get
            {
                return Transactions.Count > 0;
            }
        }

        /// <summary>
        /// Both read the pending queue. After a failure the remaining tenders stay queued, so
        /// IsComplete stays false.
        /// </summary>
        internal Boolean HasTransactionsRemaining
        {
            get
            {
                return TransactionQueue.Count > 0;
            }
        }
        
        internal Boolean IsComplete
        {
            get
            {
                return TransactionQueue.Count == 0;
            }
        }

        internal Boolean IsProcessing
        {
            get;
            set;
        }

        /// <summary>
        /// The worker sets this after each tender that is not the last. It then polls every 100 ms
        /// until IsPaused or ContinueProcessing is cleared.
        /// </summary>
        internal Boolean IsPaused
        {
            get;
            set;
        }

        /// <summary>
        /// True only while ReverseAllCurrentTransactions is running.
        /// </summary>
        internal Boolean RevsersingTransactions
        {
            get;
            set;
        } = false;

        internal ITransaction RHTransaction
        {
            get;
            set;
        }

        /// <summary>
        /// Clearing this stops the worker before it dequeues the next holder. A request that has
        /// already been sent runs to its end.
        /// </summary>
        internal Boolean ContinueProcessing
        {
            get;
            set;
        } = true;

        /// <summary>
        /// TransactionQueue holds the holders still to send, while Transactions keeps every holder
        /// for counting and reversal. The progress message uses both counts.
        /// </summary>
        internal Queue<TransactionHolder> TransactionQueue
        {
            get;
            set;
        } = new Queue<TransactionHolder>();

        internal List<TransactionHolder> Transactions
        {
            get;
            set;
        } = new List<TransactionHolder>();

        public class TransactionHolder
        {
            public Boolean IsNegativeSale
            {
                get;
                set;
            }

            public Boolean IsPartialApproval
            {
                get;
                set;
            }

            /// <summary>
            /// A holder counts as processed once its tender entry has a non-blank BankNumber.
            /// ParseSuccessResponse sets it to the host's PAYLinqTransId, and a successful reversal
            /// clears it to null again.
            /// </summary>
            public Boolean Processed
            {
                get
                {
                    return !String.IsNullOrWhiteSpace(TenderEntry.BankNumber);
                }
            }

            public RenvoliaTransRequest Request
            {
                get;
                set;
            }

            public String RawResponse
            {
                get;
                set;
            } = String.Empty;

            public RenvoliaTransResponse Response
            {
                get;
                set;
            } = new RenvoliaTransResponse();

            /// <summary>
            /// Only the exact code "0" counts as success. This check, not the parsing path, decides
            /// what ProcessTransaction returns.
            /// </summary>
            public Boolean Success
            {
                get
                {
                    return Response.TransRespCode == "0";
                }
            }

            public ITenderEntry TenderEntry
            {
                get;
                set;
            }
        }

        /// <summary>
        /// Static, so every controller uses the same loopback endpoint and the host must be
        /// reachable on this machine.
        /// </summary>
        internal static String HOST_IP = "127.0.0.1";

        internal static Int32 HOST_PORT = 32000;

        public RenvoliaTransactionController()
        {
            // Each constructed controller adds its own handler and none is removed. With several
            // instances, one unhandled exception is logged once per instance.
            System.AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(CurrentDomain_UnhandledException);
        }

        public RenvoliaTransactionController(ITransaction transaction) : this()
        {
            this.RHTransaction = transaction;
        }

        /// <summary>
        /// Builds a request for one tender without sending it. The amount is in cents, the request
        /// type comes from the tender code, and the action type comes from the transaction's state.
        /// The transactionHolder argument is not read.
        /// </summary>
        internal static RenvoliaTransRequest GetRenvoliaRequestFromTender(ITransaction transaction, ITenderEntry tender, TransactionHolder transactionHolder)
        {
            RenvoliaTransRequest request = new RenvoliaTransRequest();

            // Converts to whole cents and drops the sign, because ActionType decides between sale
            // and refund. For example, 12.34 gives 1234 and -5.00 gives 500.
            request.Amount = Math.Abs(Convert.ToInt32(tender.Amount * 100));

            //  type
            switch (tender.Tender.Code)
            {
                case "PT_CR":
                    request.RequestType = "00"; //credit
                    break;

                case "PT_CRDB":
                    request.RequestType = "00"; //credit
                    break;

                case "PT_DB":
                    request.RequestType = "01"; //debit
                    break;

                case "PT_EBT":
                    request.RequestType = "15"; //ebt all
                    break;

                case "PT_EBTCASH":
                    request.RequestType = "17"; //ebt cash
                    break;

                case "PT_EBTFOOD":
                    request.RequestType = "16"; //ebt food
                    break;

                case "PT_GIFT":
                    request.RequestType = "10"; //gift card payment/prepayment
                    break;

                default:
                    request.RequestType = "00"; //credit
                    break;
            }

            // Voiding a recalled transaction is checked before the sale/refund test below.
            if (transaction.RecallType == RecallType.VoidATransaction)
            {
                Logger.WriteLog(Logger.LOG_TYPES.INFO, "RenvoliaTransactionController.ProcessTransaction: REFUND (RecallType=VoidATransaction)");

                request.ActionType = "30"; //void/refund

                if (transaction.RecallType == RecallType.VoidATransaction)
                {
                    Logger.WriteLog(Logger.LOG_TYPES.INFO, String.Format("RenvoliaTransactionController.ProcessTransaction: Recalled transaction available (# {0}", transaction.SelectedRecallTransaction.TransactionNumber));

                    // Matches the tender being voided to a recalled tender by absolute amount. If
                    // several match, the last match's BankNumber wins; if none match,
                    // TransIdToVoid stays unset.
                    foreach (ITenderEntry tenderEntryItem in transaction.TenderEntry_GetCollectionByTransactionNumber(transaction.SelectedRecallTransaction.TransactionNumber))
                    {
                        if (Math.Abs(tenderEntryItem.Amount) == Math.Abs(tender.Amount))
                            request.TransIdToVoid = tenderEntryItem.BankNumber;
                    }
                }
            }

            else if (transaction.Transaction_Total > 0 || transaction.AccountPayment_Amount > 0)
            {
                // A positive total or account payment makes this a sale. A total of zero or less
                // with no account payment falls through to refund "10".
                Logger.WriteLog(Logger.LOG_TYPES.INFO, "RenvoliaTransactionController.ProcessTransaction: SALE " + (transaction.AccountPayment_Amount > 0 ? " (PAYMENT ON ACCOUNT)" : ""));

                request.ActionType = "00"; //debit sale
            }
            else
            {
                Logger.WriteLog(Logger.LOG_TYPES.INFO, "RenvoliaTransactionController.ProcessTransaction: REFUND");

                request.ActionType = "10"; //debit refund
            }

            return request;
        }

        /// <summary>
        /// Returns at once because the queue is drained on a new thread. The callbacks raised from
        /// here therefore run on that worker thread, not the UI thread.
        /// </summary>
        public void ProcessTransactions()
        {
            Logger.WriteLog(Logger.LOG_TYPES.INFO, String.Format("RenvoliaTransactionController.ProcessTransactions: Total Tenders => {0}", Transactions.Count));

            new Thread(new ThreadStart(() =>
            {
                while (ContinueProcessing && TransactionQueue.Count > 0)
                {
                    //  while PAUSED
                    if (IsPaused && ContinueProcessing)
                    {
                        Thread.Sleep(100);
                        continue;
                    }

                    //  if we're just not paused anymore but don't want to continue processing, break
                    if (!ContinueProcessing)
                        break;

                    // Worked example: with 3 holders in Transactions and 3 still queued, 3 - (3 -
                    // 1) gives "1 of 3". With 1 left queued it gives "3 of 3".
                    Logger.WriteLog(Logger.LOG_TYPES.INFO, String.Format("RenvoliaTransactionController.ProcessTransactions: Processing transaction {0} of {1}", Transactions.Count - (TransactionQueue.Count - 1), Transactions.Count));

                    TransactionHolder transactionHolder = TransactionQueue.Dequeue();

                    // Holders that already carry a BankNumber are dequeued and skipped, so an
                    // approved tender left in the queue is not charged again.
                    if (!transactionHolder.Processed)
                    {
                        // A failure stops the worker for good. The failure callback is raised,
                        // which first reverses approved tenders, and any remaining holders stay
                        // queued.
                        if (!ProcessTransaction(transactionHolder))
                        {
                            Logger.WriteLog(Logger.LOG_TYPES.INFO, "RenvoliaTransactionController.ProcessTransactions: Transaction failed to process, breaking");

                            RaiseTransactionFailed(transactionHolder.Response.HostResponseMsg, transactionHolder.TenderEntry);

                            return;
                        }

                        // Another tender remains: either stop on a partial approval or pause and
                        // prompt. On the last tender, report completion unless it was partially
                        // approved. ParseSuccessResponse has raised the partial approval already.
                        if (HasMultipleTenders && TransactionQueue.Count > 0)
                        {
                            //  if the last transaction resulted in a partially approved amount
                            if (transactionHolder.IsPartialApproval)
                            {
                                // Stops the worker without raising completion; the remaining
                                // holders stay in the queue.
                                return;
                            }

                            // The worker then waits in the pause branch until IsPaused or
                            // ContinueProcessing is cleared.
                            IsPaused = true;

                            RaisePromptForNextTender();
                        }
                        else if (!transactionHolder.IsPartialApproval)
                        {
                            RaiseTransactionComplete();
                        }
                    }
                }

                Logger.WriteLog(Logger.LOG_TYPES.INFO, "RenvoliaTransactionController.ProcessTransactions: Transaction queue empty");
            })).Start();
        }

        /// <summary>
        /// Sends one holder's request and waits for the complete XML reply. It returns true only
        /// when the exchange raised no error and the reply code is "0". Every failure path writes a
        /// response code and message into transactionHolder.Response rather than throwing.
        /// </summary>
        public Boolean ProcessTransaction(TransactionHolder transactionHolder)
        {
            Boolean success = true;

            RenvoliaTransRequest request = transactionHolder.Request;

            // The generated id is kept on the request, so sending the same holder again reuses it.
            // Reversals append "V" to it instead of making a new one.
            if (String.IsNullOrWhiteSpace(request.POSTransId))
            {
                request.POSTransId = GetTransId();
            }

            Logger.WriteLog(Logger.LOG_TYPES.INFO, String.Format("RenvoliaTransactionController.ProcessTransaction: Processing => Type {0}, Action {1} for {2}", request.RequestType, request.ActionType, request.Amount));

            IsProcessing = true;

            // Records whether Send completed, so an IOException can be reported as a failure to
            // send or a failure to receive.
            Boolean sentToHost = false;

            String requestXML = request.Xml;
            String responseXML = String.Empty;

            try
            {
                using (TcpClient tcp = new TcpClient())
                {
                    try
                    {
                        //  attempt to connect, waiting at most the time allowance
                        Logger.WriteLog(Logger.LOG_TYPES.DEBUG, String.Format("RenvoliaTransactionController.ProcessTransaction: Connecting to host {0}/{1}", HOST_IP, HOST_PORT));
                        tcp.ConnectAsync(HOST_IP, HOST_PORT).Wait(2500);
                    }
                    catch (Exception e)
                    {
                        Logger.WriteLog(Logger.LOG_TYPES.ERROR, "RenvoliaTransactionController.ProcessTransaction: Unable to connect to host => " + e.ToString());

                        transactionHolder.Response.TransRespCode = ((int)TRANSACTION_RESPONSE_CODES.TIMEOUT_RESPONSE).ToString();
                        transactionHolder.Response.TransRespMsg = "TIMEOUT CONNECTING TO RENVOLIA";
                    }

                    //  set the send/read timeouts
                    tcp.SendTimeout = 2500;
                    tcp.ReceiveTimeout = 130 * 1000; //  2 minutes and 10 seconds; plenty of time for the pinpad to timeout and us get a response

                    Logger.WriteLog(Logger.LOG_TYPES.DEBUG, "RenvoliaTransactionController.ProcessTransaction: Sending request to host => " + requestXML);

                    tcp.Client.Send(Encoding.UTF8.GetBytes(request.Xml));

                    sentToHost = true;

                    MemoryStream ms = new MemoryStream();
                    Boolean receiveComplete = false;

                    // The read loop's deadline is about 130 seconds after sending. Each Receive
                    // call also has its own timeout.
                    DateTime timeout = DateTime.Now.AddMilliseconds(tcp.ReceiveTimeout);

                    //  read the incoming stream
                    do
                    {
                        Byte[] responseBytes = new Byte[1024];

                        // Reads at most 1024 bytes per call, so one reply can arrive over several
                        // passes.
                        Int32 bytesRead = tcp.Client.Receive(responseBytes, 0, responseBytes.Length, SocketFlags.None);

                        if (bytesRead > 0)
                        {
                            ms.Write(responseBytes, 0, bytesRead);

                            Logger.WriteLog(Logger.LOG_TYPES.DEBUG, String.Format("RenvoliaTransactionController.ProcessTransaction: Received {0} bytes => {1}", bytesRead, Encoding.UTF8.GetString(responseBytes, 0, bytesRead)));
                        }

                        // Decodes the whole buffer on each pass, not just the new bytes. A
                        // multi-byte UTF-8 character split across two reads therefore decodes
                        // correctly once both halves have arrived.
                        responseXML = Encoding.UTF8.GetString(ms.ToArray());

                        // The reply counts as complete when it ends with a closing TRANS tag. The
                        // comparison ignores case and trailing whitespace.
                        receiveComplete = responseXML.Trim().ToUpper().EndsWith("</TRANS>");
                    }
                    while (!receiveComplete && timeout > DateTime.Now);

                    if (receiveComplete)
                    {
                        Logger.WriteLog(Logger.LOG_TYPES.DEBUG, "RenvoliaTransactionController.ProcessTransaction: Response complete");

                        transactionHolder.RawResponse = responseXML;

                        transactionHolder.Response.Xml = responseXML;

                        // The parse step updates and saves the tender entry. Success is still
                        // judged afterwards from Response.TransRespCode.
                        ParseTransactionResponse(transactionHolder);
                    }
                    else
                    {
                        success = false;

                        Logger.WriteLog(Logger.LOG_TYPES.ERROR, "RenvoliaTransactionController.ProcessTransaction: Timeout (response incomplete) ResponseXML => " + responseXML);

                        transactionHolder.Response.TransRespCode = ((int)TRANSACTION_RESPONSE_CODES.TIMEOUT_RESPONSE).ToString();
                        transactionHolder.Response.TransRespMsg = "TRANSACTION TIMED OUT WAITING FOR RESPONSE";
                    }
                }
            }
            catch (IOException e)
            {
                // Before Send finished, the host cannot have received the request; after it, the
                // host may have acted on it. That is why the two cases log different messages.
                if (!sentToHost)
                {
                    success = false;

                    Logger.WriteLog(Logger.LOG_TYPES.ERROR, "RenvoliaTransactionController.ProcessTransaction: IOException (REQUEST NOT SENT) => " + e.ToString());

                    transactionHolder.Response.TransRespCode = ((int)TRANSACTION_RESPONSE_CODES.TIMEOUT_RESPONSE).ToString();
                    transactionHolder.Response.TransRespMsg = "TIMEOUT SENDING TRANSACTION";
                }
                else
                {
                    success = false;

                    Logger.WriteLog(Logger.LOG_TYPES.ERROR, "RenvoliaTransactionController.ProcessTransaction: IOException (REQUEST SENT) => " + e.ToString());

                    transactionHolder.Response.TransRespCode = ((int)TRANSACTION_RESPONSE_CODES.TIMEOUT_RESPONSE).ToString();
                    transactionHolder.Response.TransRespMsg = "TRANSACTION RECEIVING TRANSACTION RESPONSE";
                }
            }
            catch (XmlException e)
            {
                // An XmlException here is reported with the formatting-error code instead of the
                // generic host error.
                success = false;

                Logger.WriteLog(Logger.LOG_TYPES.ERROR, "RenvoliaTransactionController.ProcessTransaction: XmlException\r\nXML => " + responseXML + "\r\nException => " + e.ToString());

                transactionHolder.Response.TransRespCode = ((int)TRANSACTION_RESPONSE_CODES.FORMATTING_ERROR).ToString();
                transactionHolder.Response.TransRespMsg = "TRANSACTION RESPONSE FORMATTING ERRORS";
            }
            catch (Exception e)
            {
                success = false;

                Logger.WriteLog(Logger.LOG_TYPES.ERROR, "RenvoliaTransactionController.ProcessTransaction: Exception\r\nXML => " + responseXML + "\r\nException => " + e.ToString());

                transactionHolder.Response.TransRespCode = ((int)TRANSACTION_RESPONSE_CODES.HOST_ERROR).ToString();
                transactionHolder.Response.TransRespMsg = "ERROR PROCESSING TRANSACTION";
            }

            // Both conditions must hold: a clean exchange and a host code of "0". A declined card
            // leaves success true but Success false.
            return success && transactionHolder.Success;
        }

        /// <summary>
        /// Voids every holder whose response succeeded by resending it through ProcessTransaction
        /// with action "30". When a void is confirmed, it clears the tender's card details and
        /// replaces Request and Response. Clearing BankNumber makes the holder unprocessed again. A
        /// failed void leaves the holder as it was, apart from its edited request.
        /// </summary>
        public void ReverseAllCurrentTransactions()
        {
            RevsersingTransactions = true;

            if (Transactions.Any(h => h.Success))
            {
                Logger.WriteLog(Logger.LOG_TYPES.INFO, String.Format("RenvoliaTransactionController.ReverseAllCurrentTransactions: Reversing {0} transaction(s)", Transactions.Count(h => h.Success)));

                foreach (TransactionHolder transactionHolderItem in Transactions.Where(h => h.Success))
                {
                    Logger.WriteLog(Logger.LOG_TYPES.INFO, "RenvoliaTransactionController.ReverseAllCurrentTransactions: Reversing " + transactionHolderItem.TenderEntry.Tender.Code + " " + transactionHolderItem.Request.POSTransId + "/" + transactionHolderItem.Response.PAYLinqTransId + "/" + transactionHolderItem.TenderEntry.AmountText);

                    //  swap to void/refund
                    transactionHolderItem.Request.ActionType = "30";
                    // The void points at the host id returned by the original approval.
                    transactionHolderItem.Request.TransIdToVoid = transactionHolderItem.Response.PAYLinqTransId;

                    // Gives the void its own POS id, distinct from the sale's; for example, "1A2B"
                    // becomes "1A2BV".
                    transactionHolderItem.Request.POSTransId += "V";

                    if (ProcessTransaction(transactionHolderItem))
                    {
                        transactionHolderItem.TenderEntry.AccountHolder = null;
                        transactionHolderItem.TenderEntry.BankNumber = null;
                        transactionHolderItem.TenderEntry.CreditCardApprovalCode = null;
                        transactionHolderItem.TenderEntry.Data = null;
                        transactionHolderItem.TenderEntry.Description = null;
                        transactionHolderItem.TenderEntry.PaymentID = 0;
                        transactionHolderItem.TenderEntry.CreditCardNumber = null;
                        transactionHolderItem.TenderEntry.Swiped = false;

                        Logger.WriteLog(Logger.LOG_TYPES.INFO, "RenvoliaTransactionController.ReverseAllCurrentTransactions: Reversal success " + transactionHolderItem.TenderEntry.Tender.Code + " " + transactionHolderItem.Request.POSTransId + "/" + transactionHolderItem.Response.PAYLinqTransId + "/" + transactionHolderItem.TenderEntry.AmountText);

                        transactionHolderItem.Request = new RenvoliaTransRequest();
                        transactionHolderItem.Response = new RenvoliaTransResponse();
                    }

                    // Waits half a second before the next reversal.
                    Thread.Sleep(500);
                }
            }
            else
            {
                Logger.WriteLog(Logger.LOG_TYPES.INFO, "RenvoliaTransactionController.ReverseAllCurrentTransactions: No transactions to reverse");
            }

            RevsersingTransactions = false;
        }

        /// <summary>
        /// Logs every unhandled exception in the process, not only those from this class.
        /// ExceptionObject is cast to Exception to read its message.
        /// </summary>
        private void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            Logger.WriteLog(Logger.LOG_TYPES.ERROR, "RenvoliaTransactionController.UnhandledException: Terminating => " + e.IsTerminating);

            if (e.ExceptionObject != null)
            {
                Logger.WriteLog(Logger.LOG_TYPES.ERROR, "RenvoliaTransactionController.UnhandledException: " + ((Exception)e.ExceptionObject).Message);
                Logger.WriteLog(Logger.LOG_TYPES.ERROR, "RenvoliaTransactionController.UnhandledException: " + ((Exception)e.ExceptionObject).ToString());
            }
        }

        /// <summary>
        /// Builds a time-based id from the two-digit year, the day of year padded to three digits,
        /// and HHmmss plus hundredths. That gives 13 decimal digits, which are parsed as a number
        /// and written as uppercase hex with at least four digits. Two calls within the same
        /// hundredth of a second return the same id.
        /// </summary>
        private String GetTransId()
        {
            DateTime currentDateTime = DateTime.Now;

            return Int64.Parse(
                currentDateTime.ToString("yy") 
                + currentDateTime.DayOfYear.ToString().PadLeft(3, '0') 
                + currentDateTime.ToString("HHmmssff")
                )
                .ToString("X4");
        }

        /// <summary>
        /// Routes the reply by its numeric code, then saves the tender entry to the POS transaction
        /// whether it was approved or declined. A non-numeric code skips both the field updates and
        /// the save.
        /// </summary>
        private void ParseTransactionResponse(TransactionHolder transactionHolder)
        {
            Int32 responseCode = -1;

            if (!int.TryParse(transactionHolder.Response.TransRespCode, out responseCode))
            {
                Logger.WriteLog(Logger.LOG_TYPES.ERROR, "RenvoliaPaymentViewModel.ParseTransactionResponse: Invalid response code (" + transactionHolder.Response.TransRespCode + ")");

                return;
            }

            if (responseCode == (Int32)TRANSACTION_RESPONSE_CODES.APPROVAL)
            {
                ParseSuccessResponse(transactionHolder);
            }
            else
            {
                ParseErrorResponse(transactionHolder);
            }

            // The save runs here on the worker thread, after the field updates have run on the
            // UI thread (Invoke waits for each).
            RHTransaction.TenderEntry_Save(transactionHolder.TenderEntry);
        }

        /// <summary>
        /// On a decline, only the customer receipt is copied into the tender's Data. All other card
        /// fields keep their values.
        /// </summary>
        private void ParseErrorResponse(TransactionHolder transactionHolder)
        {
            Logger.WriteLog(Logger.LOG_TYPES.INFO, "RenvoliaPaymentViewModel.ParseErrorResponse(): Response Code => " + transactionHolder.Response.TransRespCode);
            Logger.WriteLog(Logger.LOG_TYPES.INFO, "RenvoliaPaymentViewModel.ParseErrorResponse(): Transaction Result => " + transactionHolder.RawResponse);

            RenvoliaTransResponse transResponseLocal = transactionHolder.Response;
            ITenderEntry tenderEntry = transactionHolder.TenderEntry;

            System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, new System.Action(() =>
            {
                tenderEntry.Data = transResponseLocal.CustomerReceipt;
            }));
        }

        /// <summary>
        /// Copies an approved reply onto the tender entry, one dispatcher call per field, and
        /// reduces the amount on a partial approval. It raises the partial-approval callback last.
        /// Any exception is logged and swallowed, and fields already set stay in place.
        /// </summary>
        private void ParseSuccessResponse(TransactionHolder transactionHolder)
        {
            Logger.WriteLog(Logger.LOG_TYPES.INFO, "RenvoliaPaymentViewModel.ParseSuccessResponse()");

            try
            {
                Boolean lastTenderRequired = false;

                RenvoliaTransResponse transResponseLocal = transactionHolder.Response;
                ITenderEntry tenderEntry = transactionHolder.TenderEntry;

                // Tender fields are set through the UI dispatcher because ITenderEntry belongs to
                // the UI thread. Invoke waits until each update has run.
                System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, new System.Action(() =>
                {
                    tenderEntry.BankNumber = transResponseLocal.PAYLinqTransId;
                }));

                System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, new System.Action(() =>
                {
                    tenderEntry.CreditCardApprovalCode = transResponseLocal.ProviderTransID;
                }));

                //  if your transaction is a sale or refund
                if (transactionHolder.Request.ActionType != "30")
                {
                    decimal tipAmount = 0;

                    //  tip
                    if (decimal.TryParse(transResponseLocal.TipAmt, out tipAmount))
                    {
                        // A tip above zero marks the tender as over-tendering. The tip amount
                        // itself is not stored.
                        if (tipAmount > 0)
                        {
                            Logger.WriteLog(Logger.LOG_TYPES.WARNING, "RenvoliaTransactionController.ParseSuccessResponse: Tip received (" + transResponseLocal.TipAmt + "), setting IsOverTendering=true");

                            System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, new System.Action(() =>
                            {
                                tenderEntry.IsOverTendering = true;
                            }));
                        }
                    }

                    //  surcharge
                    decimal surchargeAmount = 0;

                    // The surcharge arrives in cents and is stored in currency units. If it does
                    // not parse, surchargeAmount stays 0 for the next step.
                    if (decimal.TryParse(transResponseLocal.SurCharge, out surchargeAmount))
                    {
                        Logger.WriteLog(Logger.LOG_TYPES.INFO, String.Format("RenvoliaTransactionController.ParseSuccessResponse: Setting DebitSurcharge to value {0}", surchargeAmount / 100));

                        System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, new System.Action(() =>
                        {
                            tenderEntry.DebitSurcharge = surchargeAmount / 100;
                        }));
                    }

                    //  approved amount, less the surcharge
                    decimal processedAmount = 0;

                    if (decimal.TryParse(transResponseLocal.ProcessedAmount, out processedAmount))
                    {
                        // Worked example: ProcessedAmount "2150" and SurCharge "150" give |21.50 -
                        // 1.50| = 20.00. Against a 25.00 tender, that is a partial approval and
                        // the tender is changed to 20.00.
                        processedAmount = Math.Abs(processedAmount / 100 - surchargeAmount / 100);

                        Logger.WriteLog(Logger.LOG_TYPES.INFO, String.Format("RenvoliaTransactionController.ParseSuccessResponse: Processed Amount finalized as {0}", processedAmount));

                        transactionHolder.IsPartialApproval = Math.Abs(processedAmount) < Math.Abs(tenderEntry.Amount);

                        if (transactionHolder.IsPartialApproval)
                        {
                            Logger.WriteLog(Logger.LOG_TYPES.DEBUG, "RenvoliaTransactionController.ParseSuccessResponse: Approved Amount is different than requested, IsPartialApproval is true");

                            Logger.WriteLog(Logger.LOG_TYPES.DEBUG, String.Format("RenvoliaTransactionController.ParseSuccessResponse: Partial approval, calling ChangeAmount for value {0}", processedAmount));
                            lastTenderRequired = true;

                            System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, new System.Action(() =>
                            {
                                tenderEntry.ChangeAmount(processedAmount);
                            }));
                        }
                    }
                    else
                    {
                        Logger.WriteLog(Logger.LOG_TYPES.WARNING, "RenvoliaTransactionController.ParseSuccessResponse: Failed to parse Processed Amount (" + transResponseLocal.ProcessedAmount + ")");
                    }
                }
                else
                {
                    Logger.WriteLog(Logger.LOG_TYPES.WARNING, "RenvoliaTransactionController.ParseSuccessResponse: Transaction is VOID, ignoring amounts");
                }

                Logger.WriteLog(Logger.LOG_TYPES.DEBUG, "RenvoliaTransactionController.ParseSuccessResponse: Setting AccountHolder to value " + transResponseLocal.CustomerName);

                System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, new System.Action(() =>
                {
                    tenderEntry.AccountHolder = transResponseLocal.CustomerName;
                }));

                Logger.WriteLog(Logger.LOG_TYPES.DEBUG, "RenvoliaTransactionController.ParseSuccessResponse: Setting Data to value " + transResponseLocal.CustomerReceipt);

                System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, new System.Action(() =>
                {
                    tenderEntry.Data = transResponseLocal.CustomerReceipt;
                }));

                Logger.WriteLog(Logger.LOG_TYPES.DEBUG, "RenvoliaTransactionController.ParseSuccessResponse: Setting Description to value " + tenderEntry.Description);

                System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, new System.Action(() =>
                {
                    tenderEntry.Description = (tenderEntry.Description + " RENVOLIA").Trim();
                }));

                // Substring(5) drops the first five characters of the host id before conversion.
                // An id shorter than that throws here, and the catch below skips all remaining
                // field updates.
                Logger.WriteLog(Logger.LOG_TYPES.DEBUG, "RenvoliaTransactionController.ParseSuccessResponse: Setting PaymentID to value " + transResponseLocal.PAYLinqTransId.Substring(5));

                System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, new System.Action(() =>
                {
                    tenderEntry.PaymentID = Convert.ToInt32(transResponseLocal.PAYLinqTransId.Substring(5)); //chop off the PAYLn
                }));

                Logger.WriteLog(Logger.LOG_TYPES.DEBUG, "RenvoliaTransactionController.ParseSuccessResponse: Setting CardEntryMode to value " + transResponseLocal.CardEntryMode);

                // Only modes S, N and M set Swiped; any other mode leaves its current value.
                switch (transResponseLocal.CardEntryMode)
                {
                    case "S": //swiped
                    case "N": //contactless on most terminal families
                    case "M": //keyed vaulted on IDT family
                        System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, new System.Action(() =>
                        {
                            tenderEntry.Swiped = true;
                        }));
                        break;
                }

                Logger.WriteLog(Logger.LOG_TYPES.DEBUG, "RenvoliaTransactionController.ParseSuccessResponse: Setting CreditCardNumber to value " + transResponseLocal.CardNo);

                //  don't save the card number for gift cards because we're not storing it; it'll be the gift #
                if (transResponseLocal.CardCode != "GIFT")
                {
                    System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Normal, new System.Action(() =>
                    {
                        tenderEntry.CreditCardNumber = transResponseLocal.CardNo;
                    }));
                }

                // Raised after all fields are set, so a handler sees the reduced amount.
                // ProcessTransactions then stops without raising completion.
                if (lastTenderRequired)
                {
                    Logger.WriteLog(Logger.LOG_TYPES.INFO, "RenvoliaTransactionController.ParseSuccessResponse: Is partial approval, raising RaiseTransactionPartialApproval()");

                    RaiseTransactionPartialApproval();
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLog(Logger.LOG_TYPES.ERROR, "RenvoliaTransactionController.ParseSuccessResponse: Exception caught => " + ex.ToString());

                if (ex.InnerException != null)
                {
                    Logger.WriteLog(Logger.LOG_TYPES.ERROR, "RenvoliaTransactionController.ParseSuccessResponse: Inner exception => " + ex.InnerException.ToString());
                }
            }
        }
    }
}
