/*
 * Routes each incoming table-pay request by its request type to a handler that queries the POS for
 * tables and checks, begins, cancels or completes card transactions, posts approved payments back
 * to the POS, or reads receipts and history from the database. The static _queue holds checks that
 * are in progress, including splits: QueryPOS serves from it and prunes it, TransactionBegin
 * claims a queued check for one terminal and stamps it with a new transaction id, and PostPayment
 * reads that id back, applies the payment to the queued balance and drops the entry once the
 * balance reaches zero. The usual order is a query, then TransactionBegin (or SplitCheck, which
 * seeds the queue first), then postPayment, with TransactionCancel removing the queue entry and
 * releasing the check at the POS. RepostTransaction rebuilds a postPayment request from a stored
 * response row and runs PostPayment in repost mode, which skips completion, queue updates and
 * receipts.
 */
using ca.renvolia.EvriBex.extensions;
using ca.renvolia.TaxiPayCore.Accounting;
using Newtonsoft.Json;
using ZenbeVia;
using BeldeTra;
using BeldeTra.Properties;
using PayLTool;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace ca.renvolia.TablePay
{
    internal static partial class TablePayProcessor
    {
        /// <summary>
        /// Shared by every handler for the life of the process: QueryPOS, SplitCheck and
        /// TransactionBegin add, claim or prune entries, and PostPayment and TransactionCancel
        /// update or remove them, so a change to how entries are keyed must be made in all of them.
        /// </summary>
        static TablePayQueue _queue = new TablePayQueue();

        /// <summary>
        /// Single entry point that dispatches on RequestType; SplitCheck also calls back in here to
        /// run a query. Handlers build and return their own response, so no state is shared between
        /// calls except the static queue.
        /// </summary>
        public static TablePayResponse ProcessRequest(TablePayRequest request)
        {
            switch (request.RequestType)
            {
                case RequestTypes.QUEUE_CLEARQUEUE:
                    return ClearQueue(request);
                case RequestTypes.ADMIN_CLOSEBATCH:
                    return BatchClose(request);
                // All the query request types, and queryReceipt below, go to QueryPOS, which
                // filters by whichever of Server, Table and Check the request carries; the request
                // type only matters there for queryReceipt, which asks the POS to print instead of
                // query.
                case RequestTypes.query:
                    return QueryPOS(request);
                case RequestTypes.QUERY_CHECKSBYSERVERNUMBER:
                    return QueryPOS(request);
                case RequestTypes.QUERY_CHECKBYCHECKNUMBER:
                    return QueryPOS(request);
                case RequestTypes.QUERY_CHECKSBYTABLENUMBER:
                    return QueryPOS(request);
                case RequestTypes.QUERY_TABLESBYSERVERNUMBER:
                    return QueryPOS(request);
                case RequestTypes.TRANSACTION_BEGIN:
                    return TransactionBegin(request);
                case RequestTypes.TRANSACTION_CANCEL:
                    return TransactionCancel(request);
                case RequestTypes.TRANSACTION_COMPLETE:
                    return TransactionComplete(request);
                case RequestTypes.postPayment:
                    return PostPayment(request);
                case RequestTypes.postPaymentSimple:
                    return PostPaymentSimple(request);
                case RequestTypes.TRANSACTION_SPLITCHECK:
                    return SplitCheck(request);
                case RequestTypes.suspendPayment:
                    return SuspendPayment(request);
                case RequestTypes.queryReceipt:
                    return QueryPOS(request);
                // Unlike the other receipt query, this one reads the stored receipt from the local
                // database, using the Check field as the transaction id.
                case RequestTypes.queryReceiptByRenvoliaTransId:
                    return GetRenvoliaReceipt(request);
                case RequestTypes.queryTransactionHistory:
                    return QueryTransactionHistory(request);
                // An unrecognised type gets ERROR_UNSPECIFIED with the type name in the text, e.g.
                // "Unknown Request Type: X", rather than an exception.
                default:
                    TablePayResponse response = new TablePayResponse();
                    response.responseCode = ResultCodes.ERROR_UNSPECIFIED;
                    response.responseText = string.Format("Unknown Request Type: {0}", request.RequestType.ToString());
                    return response;
            }
        }

        /// <summary>
        /// Looks up the stored response row for renvoliaTransId, copies it into a postPayment
        /// request and sends it through PostPayment in repost mode. Returns true only when
        /// PostPayment answers SUCCESS; otherwise responseMessage gets the response text, which in
        /// repost mode is the POS error message, or "Transaction not found" when no row exists.
        /// </summary>
        public static bool RepostTransaction(string renvoliaTransId, ref string responseMessage)
        {
            bool result = true;

            // Created up front so that a lookup which throws leaves an empty table instead of
            // null; the row check below then reports the transaction as not found.
            dtsRequestRespone.tblResponseDataTable ds = new dtsRequestRespone.tblResponseDataTable();
            BeldeTra.dtsRequestResponeTableAdapters.tblResponseTableAdapter ta = new BeldeTra.dtsRequestResponeTableAdapters.tblResponseTableAdapter();

            try
            {
                {
                    ta.Connection = DBServer.DBCnn;
                    ds = ta.GetTransByPayLID(renvoliaTransId);
                }
            }
            catch (Exception ex)
            {
                // The exception is only logged; control falls through to the empty-row check, so a
                // database failure and a missing row give the same false result.
                Logger.WriteDebugLog("Thrown exception in GetTransID: " + ex.Message);
            }

            if (ds == null || ds.Rows.Count == 0)
            {
                responseMessage = "Transaction not found";
                return false;
            }

            // Only the first matching row is used. The stored req_trans_id becomes the check
            // number, so PostPayment will look for a queued check under that value.
            TablePayRequest request = new TablePayRequest
            {
                ClientId = GlobalParams.RenvoliaRuntimeConfiguration.ClientId,
                NumberOfSplits = 1,
                RequestType = RequestTypes.postPayment,
                Check = ds[0].req_trans_id,
                Server = ds[0].cashier,
                Table = ds[0].table_no,
                SendTransactionCompleteNotification = false
            };

            // Every stored response column is copied so the POS receives the same payment data as
            // the first post. HostCardType is assigned twice in this list; the later assignment
            // from the HostCardType column is the one that stays.
            request.PaymentResponse.TransId = ds[0].req_trans_id;
            request.PaymentResponse.CardType = ds[0].card_type;
            request.PaymentResponse.Verbiage = ds[0].resp_msg;
            request.PaymentResponse.CardNumber = ds[0].card_no;
            request.PaymentResponse.HostCardType = ds[0].card_type;
            request.PaymentResponse.InvoiceNo = ds[0].invoice_no;
            request.PaymentResponse.AuthCode = ds[0].provider_trans_id;
            request.PaymentResponse.TransDate = ds[0].trans_date;
            request.PaymentResponse.TransTime = ds[0].trans_time;
            request.PaymentResponse.CardExpirationDate = ds[0].card_exp_dt;
            request.PaymentResponse.ApprovedAmount = ds[0].processed_amt;
            request.PaymentResponse.CardEntryMode = ds[0].card_entry_mode;
            request.PaymentResponse.TerminalID = ds[0].terminal_no;
            request.PaymentResponse.Tip = ds[0].tip_amt;
            request.PaymentResponse.MimeType = ds[0].mime_type;
            request.PaymentResponse.EmvName = ds[0].emv_name;
            request.PaymentResponse.EmvAid = ds[0].emv_aid;
            request.PaymentResponse.EmvTvr = ds[0].emv_tvr;
            request.PaymentResponse.EmvTsi = ds[0].emv_tsi;
            request.PaymentResponse.Trace = ds[0].trace;
            request.PaymentResponse.Account = ds[0].account;
            request.PaymentResponse.Language = ds[0].cust_lang;
            request.PaymentResponse.Token = ds[0].token;
            request.PaymentResponse.TokenExp = ds[0].tokenexp;
            request.PaymentResponse.Surcharge = ds[0].surcharge;
            request.PaymentResponse.SignatureReq = ds[0].sig_req;
            request.PaymentResponse.CvmResult = ds[0].cvm_result;
            request.PaymentResponse.CustomerReference = ds[0].cust_ref;
            request.PaymentResponse.DebitRRN = ds[0].debit_rrn;
            request.PaymentResponse.SequenceNumber = ds[0].sequenceNumber;
            request.PaymentResponse.TransactionReferenceNumber = ds[0].transactionReferenceNumber;
            request.PaymentResponse.EMVAc = ds[0].emv_ac;
            request.PaymentResponse.EMVAcType = ds[0].emv_ac_type;
            request.PaymentResponse.EMVAIP = ds[0].emv_aip;
            request.PaymentResponse.EMVAppLabel = ds[0].emv_app_label;
            request.PaymentResponse.EMVATC = ds[0].emv_atc;
            request.PaymentResponse.EMVCMVR = ds[0].emv_cmvr;
            request.PaymentResponse.EMVIACDF = ds[0].emv_iacdf;
            request.PaymentResponse.EMVIACDN = ds[0].emv_iacdn;
            request.PaymentResponse.EMVIACOL = ds[0].emv_iacol;
            request.PaymentResponse.EMVIAD = ds[0].emv_iad;
            request.PaymentResponse.EMVPS = ds[0].emv_ps;
            request.PaymentResponse.EMVRFIDTTQ = ds[0].emv_rfidttq;
            request.PaymentResponse.EMVUPD = ds[0].emv_upd;
            request.PaymentResponse.HostCardEntryCode = ds[0].HostCardEntryCode;
            request.PaymentResponse.HostStatusMerch = ds[0].HostStatusMerch;
            request.PaymentResponse.HostStatusCust = ds[0].HostStatusCust;
            request.PaymentResponse.EmvRFIDCTQ = ds[0].emv_rfidctq;
            request.PaymentResponse.HostCardType = ds[0].HostCardType;
            request.PaymentResponse.BatchNo = ds[0].batch_no;
            request.PaymentResponse.HostISOCode = ds[0].HostISOCode;
            request.PaymentResponse.CVDResponse = ds[0].cvd_response;
            request.PaymentResponse.Donation = ds[0].donation;

            // With isRepost true, PostPayment does not call CompleteTransaction again, uses this
            // id when flagging the transaction as posted, and skips queue balance updates and
            // receipts.
            TablePayResponse response = PostPayment(request, true, renvoliaTransId);
            result = response.responseCode == ResultCodes.SUCCESS;

            if (!result)
            {
                responseMessage = response.responseText;
            }

            return result;
        }

        #region Request Type Handlers
        /// <summary>
        /// Resolves the terminal and location for the requesting IP address, builds a card request
        /// carrying fixed action and request codes plus the table-pay token, and sends its XML to
        /// the terminal through TCPClientReq. The result is SUCCESS when ProcessMessage returns
        /// true and ERROR_UNSPECIFIED otherwise; no response text is set either way.
        /// </summary>
        static TablePayResponse BatchClose(TablePayRequest request)
        {
            TablePayResponse response = new TablePayResponse();

            string locationId = string.Empty;
            string terminalId = string.Empty;
            TCPClientReq.GetTerminalIDAndLocationIdByIPAddress(out terminalId, out locationId, request.TerminalIPAddress);

            CrDbRequest crdbRequest = new CrDbRequest
            {
                ActionType = "51",
                IPAddress = request.TerminalIPAddress,
                IsTablePayInitiated = true,
                Location = locationId,
                RequestType = "30",
                TablePayTransactionToken = request.TransactionToken,
                TerminalId = terminalId
            };

            TCPClientReq tcpRequest = new TCPClientReq();

            if (tcpRequest.ProcessMessage(crdbRequest.XML))
            {
                response.responseCode = ResultCodes.SUCCESS;
            }
            else
            {
                response.responseCode = ResultCodes.ERROR_UNSPECIFIED;
                return response;
            }

            return response;
        }

        /// <summary>
        /// Drops all queued entries for the request's table and answers with the shared success
        /// response whether or not anything was queued.
        /// </summary>
        static TablePayResponse ClearQueue(TablePayRequest request)
        {
            _queue.ClearTable(request.Table);
            return TablePayResponse.RESPONSE_SUCCESS;
        }

        static void CloseDeliveryOrder(string tableId)
        {
        }

        /// <summary>
        /// The response starts as SUCCESS and keeps that code in every path: an empty Check returns
        /// no receipts, a missing row adds a "cannot be found" message as the receipt text, and a
        /// row with a null receipt_data column adds nothing.
        /// </summary>
        static TablePayResponse GetRenvoliaReceipt(TablePayRequest request)
        {
            TablePayResponse response = new TablePayResponse();
            response.responseCode = ResultCodes.SUCCESS;
            response.terminalIp = request.TerminalIPAddress;

            try
            {
                // Whitespace-only or empty Check skips the database entirely and returns the
                // success response with no receipts.
                if (!string.IsNullOrWhiteSpace(request.Check))
                {
                    // The using block disposes the connection returned by DBServer.DBCnn when
                    // done; it is opened only if it is not already open.
                    using (SqlConnection cnn = DBServer.DBCnn)
                    {
                        if (cnn.State != System.Data.ConnectionState.Open) cnn.Open();

                        // Check Number holds the renvolia trans id when this request type is used                        
                        using (SqlCommand cmd = new SqlCommand(__SQL_TABLEPAY_STATEMENTS.TRANSACTIONS_PAYMENTRECEIPTBYRENVOLIATRANSID, cnn))
                        {
                            cmd.Parameters.AddWithValue("@renvoliaTransId", request.Check);
                            using (SqlDataReader rdr = cmd.ExecuteReader())
                            {
                                if (rdr.HasRows)
                                {
                                    // Only the first row is read, so if several rows match the id
                                    // only one receipt is returned.
                                    rdr.Read();

                                    if (rdr.ColumnExistsNotNull("receipt_data"))
                                    {
                                        response.receipts.Add((string)rdr["receipt_data"]);
                                    }
                                }
                                else
                                {
                                    response.receipts.Add(string.Format("Receipt Data for transaction {0} cannot be found", request.Check));
                                }

                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            finally
            {
            }

            return response;
        }

        /// <summary>
        /// This method is used to push a POS transaction result through to the POS processor
        /// </summary>
        /// <param name="transactionDetail"></param>
        /// <returns>The response of the POS processor</returns>
        static POS.POSResponse PostPOSTransactionResult(POS.POSRequest transactionDetail)
        {
            return POS.POSProcessor.ProcessRequest(transactionDetail);
        }

        /// <summary>
        /// Completes the transaction record (unless reposting), adjusts amounts for a mandatory
        /// tip, posts the payment to the POS, flags the record as posted, then updates or removes
        /// the queued check and may start the next split. The order matters: the transaction id
        /// from CompleteTransaction or the queue is needed by SetTransactionPostedToPos, and the
        /// queue update uses processedAmount after the tip adjustment.
        /// </summary>
        static TablePayResponse PostPayment(TablePayRequest tablePayRequest, bool isRepost = false, string renvoliaTransId = "")
        {
            TablePayResponse response = new TablePayResponse();

            // The check number is the queue key. A queued check supplies the servicing terminal,
            // the transaction id set by TransactionBegin, the refund flag and the mandatory tip
            // data, and only queued checks get balance tracking and split continuation below.
            TablePayQueue.QueuedCheck queuedCheck = _queue.GetQueuedCheck(tablePayRequest.Check);
            bool isQueuedCheck = queuedCheck != null;
            string newRenvoliaTransId = string.Empty;
            string check = tablePayRequest.Check;
            string terminal = isQueuedCheck ? queuedCheck.ServicingTerminal : "";
            string server = tablePayRequest.Server;
            string table = tablePayRequest.Table;
            // transId starts as the check number and is what the POS post uses as the check; the
            // express-check branch below can replace it.
            string transId = tablePayRequest.Check;
            string expressCheckSeverSegment = string.Empty;

            // Determine if we are processing multiple payments
            bool multiplePayments = tablePayRequest.PaymentResponseCollection != null && tablePayRequest.PaymentResponseCollection.Count > 0;


            // Perform transformations based on Table Types
            if (GlobalParams.TABLEPAYSetup.ExpressCheckEnabled && tablePayRequest.Server.Length > GlobalParams.TABLEPAYSetup.ExpressCheckServerLength)
            {
                // In express-check mode the Server field holds the server number followed by the
                // check number. With ExpressCheckServerLength 3 and Server "1234567", server
                // becomes "123" and transId "4567". A Server exactly as long as the configured
                // length is not split and falls to the substitution branch.
                expressCheckSeverSegment = tablePayRequest.Server.Substring(0, GlobalParams.TABLEPAYSetup.ExpressCheckServerLength);
                server = expressCheckSeverSegment;
                transId = tablePayRequest.Server.Substring(GlobalParams.TABLEPAYSetup.ExpressCheckServerLength);
            }
            else if (GlobalParams.TABLEPAYSetup.CheckSubstitionEnabled)
            {
                // With substitution type SERVER, the configured server number replaces the
                // request's server for both delivery and table orders; only the delivery case also
                // keeps it in expressCheckSeverSegment.
                if (GlobalParams.TABLEPAYSetup.CheckSubstitionType == "SERVER")
                {
                    if (tablePayRequest.DeliveryEnabled)
                    {
                        expressCheckSeverSegment = GlobalParams.TABLEPAYSetup.CheckSubstitionServerNumber;
                        server = GlobalParams.TABLEPAYSetup.CheckSubstitionServerNumber;
                    }
                    else
                    {
                        expressCheckSeverSegment = string.Empty;
                        server = GlobalParams.TABLEPAYSetup.CheckSubstitionServerNumber;
                    }
                }
            }

            // Get transaction amounts from the payment request and store in local variables
            Int32 processedAmount = 0;
            Int32 cashBack = 0;
            Int32 surcharge = 0;
            Int32 tip = 0;
            Int32 donation = 0;

            // Amounts arrive as strings of whole cents; any value that fails to parse, including
            // null or empty, leaves its variable at 0.
            int.TryParse(tablePayRequest.PaymentResponse.ApprovedAmount, out processedAmount);
            int.TryParse(tablePayRequest.PaymentResponse.CashBack, out cashBack);
            int.TryParse(tablePayRequest.PaymentResponse.Surcharge, out surcharge);
            int.TryParse(tablePayRequest.PaymentResponse.Tip, out tip);
            int.TryParse(tablePayRequest.PaymentResponse.Donation, out donation);

            // processedAmount becomes the net sale. For ApprovedAmount "5000", Tip "800",
            // Surcharge "100" and no cash back or donation, it is 5000 - 800 - 100 = 4100.
            processedAmount = processedAmount - tip - surcharge - cashBack - donation;
            // Preliminary refund flag from the queued balance; for non-delivery requests it is
            // recomputed below from the POS query or the queued check.
            bool isRefund = isQueuedCheck && queuedCheck != null && queuedCheck.Balance < 0;

            // Reuses the transaction id that TransactionBegin stored on the queued check, so
            // completion and the posted flag apply to that same record.
            if (isQueuedCheck && queuedCheck != null && !string.IsNullOrWhiteSpace(queuedCheck.RenvoliaTransId))
            {
                newRenvoliaTransId = queuedCheck.RenvoliaTransId;
            }

            // Terminal lookup falls back in order: the queued check's servicing terminal, then the
            // terminal for the request's IP address, then the terminal for its serial number.
            if (string.IsNullOrWhiteSpace(terminal))
            {
                terminal = TCPClientReq.GetTerminalIDByIPAddress(tablePayRequest.TerminalIPAddress);
            }

            if (string.IsNullOrEmpty(terminal) && !string.IsNullOrWhiteSpace(tablePayRequest.TerminalSerialNumber))
            {
                terminal = TCPClientReq.GetTerminalIDBySerialNumber(tablePayRequest.TerminalSerialNumber);
            }

            string custReceiptCash = string.Empty;
            string merchReceipt = string.Empty;

            // Reposts skip this block because the transaction was already completed when first
            // posted.
            if (!isRepost)
            {
                if (multiplePayments)
                {
                    // Each payment in the collection is completed separately with its own net
                    // amount, but all calls share newRenvoliaTransId and the two receipt strings
                    // by reference.
                    foreach (ProcessorResponseParam paymentResponse in tablePayRequest.PaymentResponseCollection)
                    {
                        // Build the approved amount and tip of this payment (the main response's amounts stay for the POS post below)
                        Int32.TryParse(paymentResponse.ApprovedAmount, out int paymentAmount);
                        Int32.TryParse(paymentResponse.CashBack, out int paymentCashBack);
                        Int32.TryParse(paymentResponse.Surcharge, out int paymentSurcharge);
                        Int32.TryParse(paymentResponse.Tip, out int paymentTip);
                        Int32.TryParse(paymentResponse.Donation, out int paymentDonation);

                        // Same net calculation as above, per payment: ApprovedAmount "3000" with
                        // Tip "500" gives 2500 for this payment's record.
                        paymentAmount = paymentAmount - paymentTip - paymentSurcharge - paymentCashBack - paymentDonation;

                        // The main PaymentResponse is not completed here, so the multiple-payment
                        // path records only the collection entries.
                        TransactionUtilities.CompleteTransaction(ref newRenvoliaTransId, server, table, transId, GlobalParams.RenvoliaRuntimeConfiguration.InstallationLocationId, "TPAY", terminal, paymentAmount, paymentResponse, 27, ref custReceiptCash, ref merchReceipt);
                    }
                }
                else
                {
                    TransactionUtilities.CompleteTransaction(ref newRenvoliaTransId, server, table, transId, GlobalParams.RenvoliaRuntimeConfiguration.InstallationLocationId, "TPAY", terminal, processedAmount, tablePayRequest.PaymentResponse, 27, ref custReceiptCash, ref merchReceipt);
                }
            }
            else // This is a repost
            {
                // For a repost the caller's id is the one flagged as posted at the end.
                newRenvoliaTransId = renvoliaTransId;
            }

            // Check for a $0.00 transaction from POSConnect
            // This means that a secondary payment was taken (Cash, Card Gift, etc.) and the amount has already been entered into the POS
            if (tablePayRequest.PaymentResponse.ApprovedAmount == "0")
            {
                // Only the exact string "0" takes this path; completion has already run above, but
                // the POS post, the posted flag, queue updates and receipts are all skipped.
                PayLLogger.WriteCommMsg(@"Approved transaction received with amount of zero (0).  Auto-responding success");
                response.responseCode = ResultCodes.SUCCESS;
                response.responseText = "Success, no amount provided";

                // Let's try to make this more useful by returning the number of checks on the table
                TablePayRequest tpr = new TablePayRequest
                {
                    Server = server,
                    Table = table
                };

                // Queries with only Server and Table. QueryPOS also prunes non-split queued checks
                // for that server and table as a side effect.
                TablePayResponse tempResponse = QueryPOS(tpr);

                if (tempResponse.tables.Where(x => x.tableNumber == tablePayRequest.Table).Count() > 0)
                {
                    // checksRemaining is set only when the reply includes the request's table;
                    // otherwise it keeps its default.
                    response.checksRemaining = tempResponse.tables[0].checks.Count;
                }

                return response;
            }

            // ENHANCEMENT 5.5g+ - TablePay Platform Setting to print a Cash Transaction Receipt from TablePay
            string custReceipt = string.Empty;
            // Builds a customer cash receipt from a resource template by replacing $...$
            // placeholders; the result is only returned further down for a queued check when
            // printing is requested or auto-printing of cash receipts is on.
            if (tablePayRequest.PaymentResponse.HostCardType == "CASH")
            {
                // change for fr-CA, dates will use "yyyy-MM-dd" and hours will use "HH:mm:ss tt" instead of "MM/dd/yyy" and "hh:mm:ss tt"
                bool isFrench = GlobalParams.PAYLSetup.LangCode.StartsWith("fr", StringComparison.InvariantCultureIgnoreCase);

                custReceipt = "\r\n\r\n" + (isFrench ? Resources.RECEIPTS_TABLEPAY_CASH_FR : Resources.RECEIPTS_TABLEPAY_CASH_EN) + "\r\n\r\n";
                // English dates come out as "03/14/2024"-style month/day/year, French ones as
                // year-month-day.
                string dateFormat = isFrench ? "yyyy-MM-dd" : "MM/dd/yyyy";
                string timeFormat = isFrench ? "HH:mm:ss tt" : "hh:mm:ss tt";

                custReceipt = custReceipt.Replace("$DATE$", DateTime.Now.ToString(dateFormat));
                custReceipt = custReceipt.Replace("$TIME$", DateTime.Now.ToString(timeFormat));
                custReceipt = custReceipt.Replace("$CASHIER$", tablePayRequest.Server);
                custReceipt = custReceipt.Replace("$TABLE$", tablePayRequest.Table);
                custReceipt = custReceipt.Replace("$TRANSID$", tablePayRequest.Check);
                // The amount is the gross ApprovedAmount in cents: "2550" prints as "25.50". It is
                // formatted before any mandatory tip adjustment below.
                custReceipt = custReceipt.Replace("$AMOUNT$", (Convert.ToDouble(tablePayRequest.PaymentResponse.ApprovedAmount) / 100.0).ToString("F2"));

                custReceipt = custReceipt.Replace("$TRANSTYPE$", isFrench ? "           ACHAT" : "          PURCHASE");

                // derive an approval code from the transaction id digits
                int[] approvalCode = newRenvoliaTransId.Reverse().Where((x, i) => (i % 2) == 1).Take(4).Select(i => Convert.ToInt32(i.ToString())).ToArray();
                // The code is the digit sum padded to two places followed by the digits: 9+7+5+3 =
                // 24 gives "249753", after seven spaces. A single digit 5 would give "05" + "5".
                custReceipt = custReceipt.Replace("$APPROVALCODE$", "       " + approvalCode.Sum().ToString().PadLeft(2, '0') + string.Join<int>("", approvalCode));
            }

            // This post carries the server, table and check after the express-check and
            // substitution transforms above, not the raw request values.
            POS.POSRequest request = new POS.POSRequest(responseRequired: true);

            // This request needs to ALWAYS expect a response (In this case we'll expect it to always be coming 
            // somewhere internally, it is not a terminal request)
            request.ResponseRequired = true;

            request.Check = transId;
            request.Server = server;
            request.Table = table;
            request.PFAVer = tablePayRequest.PFAVer;

            request.PaymentResponse = tablePayRequest.PaymentResponse;
            request.TerminalSerialNumber = tablePayRequest.TerminalSerialNumber;

            request.TransactionCode = POS.POSRequest.TransactionCodes.PostPaymentToPOS;

            // If this is a multiposttransaction, we're going to need to copy all the Processor Responses over and post them, keeping them all "free standing" to this TS
            // that way each individual payment actually ends up tied to a different TS - matching the POS.
            if (tablePayRequest.PaymentResponseCollection.Count > 0)
            {
                // Every payment in the collection goes to the POS with this request, so each is
                // posted as its own payment.
                request.PaymentResponseCollection.AddRange(tablePayRequest.PaymentResponseCollection);
            }

            request.ExtendedProperties.Xml = tablePayRequest.ExtendedProperties.Xml;

            // The payment response is round-tripped through its XML form before the amount and tip
            // edits below change it.
            request.PaymentResponse.DeSerializeXMLResponse(tablePayRequest.PaymentResponse.SerializeResponse());

            // Donation is already excluded from processedAmount; this setting also zeroes the
            // donation field the POS receives.
            if (GlobalParams.PAYLSetup.ExcludeDonationFromPayment)
            {
                request.PaymentResponse.Donation = "0";
            }

            bool atIsMandatory = false;
            int atAmount = 0;
            int queryBalance = 0;

            // Mandatory tip data comes from the POS for unqueued checks and from the queued check
            // otherwise. Delivery requests skip this, so no mandatory tip is applied and isRefund
            // keeps its queued-balance value.
            if (!tablePayRequest.DeliveryEnabled)
            {
                if (!isQueuedCheck)
                {
                    TablePayRequest tablePayRequestForIsMandatory = new TablePayRequest();
                    tablePayRequestForIsMandatory.Server = server;
                    tablePayRequestForIsMandatory.Table = table;
                    tablePayRequestForIsMandatory.Check = transId;

                    // This query also prunes matching non-split queued checks, as QueryPOS always
                    // does before looking at the queue.
                    TablePayResponse queryResponseForIsMandatory = QueryPOS(tablePayRequestForIsMandatory);

                    if (queryResponseForIsMandatory.hasTables)
                    {
                        // Only the first check of the first returned table is read; its amount
                        // also sets isRefund and its revenue center is passed to the POS post.
                        atIsMandatory = queryResponseForIsMandatory.tables[0].checks[0].tipMandatory;
                        atAmount = queryResponseForIsMandatory.tables[0].checks[0].tipAmount;
                        isRefund = queryResponseForIsMandatory.tables[0].checks[0].amount < 0;
                        queryBalance = queryResponseForIsMandatory.tables[0].checks[0].amount;
                        request.RevenueCenter = queryResponseForIsMandatory.tables[0].checks[0].revenueCenter;
                    }

                    // Delay for 250ms following the query transaction as so the terminals can catch up on processing
                    Thread.Sleep(250);
                }
                else
                {
                    // Queued checks carry the tip data captured when they were queried, so no POS
                    // round trip is needed here.
                    atIsMandatory = queuedCheck.Check.tipMandatory;
                    atAmount = queuedCheck.Check.tipAmount;
                    isRefund = queuedCheck.Balance < 0;
                }
            }

            bool isGiftCard = request.PaymentResponse.CardTypePT.Equals("GIFT");
            bool isOmniBridge = GlobalParams.TablePayPlatform.ID.StartsWith("OMNIBRIDGE");


            // Applies only to payments, not refunds, when the check marks the tip as mandatory,
            // and only when the platform ID lacks the prefix tested here or the request's
            // PFAMajorVer is negative.
            if (!isRefund && atIsMandatory && (!GlobalParams.TablePayPlatform.ID.StartsWith("OMNIBRIDGE") || tablePayRequest.PFAMajorVer < 0))
            {
                // For the interface type or subtype named here, with atAmount 1000: processed 600
                // and tip 200 total 800, which is within 1000, so the whole 800 becomes tip and
                // the approved amount 0.
                if (string.Equals(GlobalParams.TABLEPAYSetup.InterfaceType, "POSITOUCH") || string.Equals(GlobalParams.TABLEPAYSetup.InterfaceType_SubType, "POSITOUCH"))
                {
                    if (processedAmount + tip <= atAmount)
                    {
                        // If the tip + amountProcessed is less than or equal to atAmount -> set tip = tip + amounProcessed and amountProcessed to zero
                        int incomingTips = processedAmount + tip;
                        processedAmount = 0;
                        request.PaymentResponse.ApprovedAmount = processedAmount.ToString();

                        request.PaymentResponse.Tip = incomingTips.ToString();
                    }
                    else
                    {
                        if (tip == 0 && processedAmount <= atAmount)
                        {
                            int incomingTips = processedAmount;
                            processedAmount = 0;
                            request.PaymentResponse.ApprovedAmount = processedAmount.ToString();
                            request.PaymentResponse.Tip = incomingTips.ToString();

                        }
                        else
                        {
                            // Else do tip = tip + isMandatory, amountProcessed = amountProcessed - isMandatory
                            processedAmount -= atAmount;
                            request.PaymentResponse.ApprovedAmount = processedAmount.ToString();
                            request.PaymentResponse.Tip = (tip + atAmount).ToString();
                        }
                    }
                }
                else
                {
                    // For other interfaces a payment no larger than the mandatory tip is split in
                    // half with integer division: processed 701 gives a tip increase of 350 and
                    // approved 351, so the odd cent stays with the sale.
                    if (processedAmount <= atAmount)
                    {
                        // split given amount
                        int halfOfAmtWTip = processedAmount / 2;
                        processedAmount -= halfOfAmtWTip;
                        request.PaymentResponse.ApprovedAmount = processedAmount.ToString();
                        request.PaymentResponse.Tip = (tip + halfOfAmtWTip).ToString();
                    }
                    else
                    {
                        // Otherwise move the mandatory tip amount from the processed amount into the tip
                        processedAmount -= atAmount;
                        request.PaymentResponse.ApprovedAmount = processedAmount.ToString();
                        request.PaymentResponse.Tip = (tip + atAmount).ToString();
                    }
                }
            }


            // Convert the RenvoliaCode to the correct cardType for the host
            if (!string.IsNullOrWhiteSpace(request.PaymentResponse.CardTypePT))
            {
                // The POS receives the client card code mapped from CardTypePT when present,
                // otherwise from the existing CardType.
                request.PaymentResponse.CardType = DBServer.ClientCodeFromPayLinqCardCode(request.PaymentResponse.CardTypePT);
            }
            else
            {
                request.PaymentResponse.CardType = DBServer.ClientCodeFromPayLinqCardCode(request.PaymentResponse.CardType);
            }

            // Unless payments are combined, post the processed amount (net of tips and adjustments) to the POS
            if (!GlobalParams.PAYLSetup.CombinePayment)
            {
                if (isRefund)
                {
                    request.PaymentResponse.ApprovedAmount = processedAmount.ToString();

                }
                else
                {
                    request.PaymentResponse.ApprovedAmount = processedAmount.ToString();
                }
            }

            POS.POSResponse renderResponse = POS.POSProcessor.ProcessRequest(request);

            // The POS error code is cast straight into the table-pay result codes, so both enums
            // must keep matching numeric values.
            response.responseCode = (ResultCodes)renderResponse.ErrorCode;

            // A failed repost reports the POS error text, which RepostTransaction hands back to
            // its caller.
            if (isRepost && !response.success)
            {
                response.responseText = renderResponse.ErrorMessage;
            }
            else if (response.success)
            {
                // ENHANCEMENT 5.5g+ - Kick off a final suspended payment removal process, to prevent requests received on this transaction token from reappearing accidentially
                if (request.PaymentResponseCollection != null && request.PaymentResponseCollection.Count > 0)
                {
                    // On success, suspended payments for this table and check are deleted by auth
                    // code, one per collection entry or one for the single payment, so they do not
                    // show up again on later queries.
                    foreach (var item in request.PaymentResponseCollection)
                    {
                        TransactionUtilities.DeleteSuspendedPayment(tablePayRequest.Table, tablePayRequest.Check, item.AuthCode);
                    }
                }
                else
                {
                    TransactionUtilities.DeleteSuspendedPayment(tablePayRequest.Table, tablePayRequest.Check, tablePayRequest.PaymentResponse.AuthCode);
                }
            }

            if (GlobalParams.TABLEPAYSetup.AutoCloseDeliveryOrder)
            {
                // Runs when automatic closing of delivery orders is configured, using the table
                // from the POS request.
                CloseDeliveryOrder(request.Table);
            }

            //
            // Now that the payment has been processed, update the paylogix.transactions record
            //
            TransactionUtilities.SetTransactionPostedToPos(newRenvoliaTransId, response.success);

            // Only first posts of queued checks touch the balance.
            if (!isRepost && isQueuedCheck)
            {
                // Update the Queued Check by decrementing the payment amount - if the balance is zero remove the Queued Check
                if (!isRefund)
                {
                    // With a mandatory tip, the amount moved into the tip is added back so the
                    // queue balance falls by the full share of the check: approved 2000 plus
                    // atAmount 1000 reduces the balance by 3000.
                    if (atIsMandatory)
                    {
                        queuedCheck.ApplyPayment(processedAmount + atAmount);
                    }
                    else
                    {
                        queuedCheck.ApplyPayment(processedAmount);
                    }
                }
                else
                {
                    queuedCheck.ApplyRefund(processedAmount);
                }

                // An entry is removed only at a balance of exactly zero; any remainder keeps it
                // queued for the next payment.
                if (queuedCheck.Balance == 0)
                {
                    _queue.RemoveQueuedCheck(queuedCheck);
                }
            }


            // Start auto settlement for Split Checks
            if (!isRepost && isQueuedCheck)
            {
                //Gets Checks sitting in Queue from TablePay Terminals TableSplit()
                POS.POSCheck nextCheckInQueue = _queue.GetChecks(0, string.Empty, tablePayRequest.Check).FirstOrDefault();

                if (nextCheckInQueue != null)
                {
                    // If one remains, TransactionBegin starts it at once and its response replaces
                    // this one, with the code SUCCESS_CHECKSPLIT, so the terminal moves straight
                    // to the next payment.
                    response = TransactionBegin(tablePayRequest);
                    response.responseCode = ResultCodes.SUCCESS_CHECKSPLIT;
                }
                else
                {
                    // No Split Checks in POS DB
                    // Query POS to see how many checks remain on the table...
                    TablePayRequest tablePayRequestClearSplits = new TablePayRequest();
                    tablePayRequestClearSplits.Server = tablePayRequest.Server;
                    tablePayRequestClearSplits.Table = tablePayRequest.Table;

                    // With nothing left in the queue, the POS is asked what remains on the table
                    // so the terminal can show the count.
                    TablePayResponse responseClearSplits = QueryPOS(tablePayRequestClearSplits);


                    // Let's try to make this more useful by returning the number of checks on the table
                    if (responseClearSplits.tables.Where(x => x.tableNumber == tablePayRequest.Table).Count() > 0)
                    {
                        response.checksRemaining = responseClearSplits.tables[0].checks.Count;
                    }
                }
            }

            // The cash receipt is returned only for first posts of queued checks, and only when
            // the terminal asked to print or cash receipts print automatically.
            if (!isRepost && isQueuedCheck && !string.IsNullOrWhiteSpace(custReceipt) && (tablePayRequest.PaymentResponse.PrintReceipt || GlobalParams.TablePayPlatform.AutoPrintCashReceipt))
            {
                response.receipts.Add(custReceipt);
            }

            // The merchant copy is skipped when the cardholder verification was a signature; it is
            // whatever text CompleteTransaction wrote, including for the multiple-payment case.
            if (!isRepost && GlobalParams.TablePayPlatform.PrintMerchantReceipt && !tablePayRequest.PaymentResponse.CvmResult.Equals("SIGNATURE", StringComparison.InvariantCultureIgnoreCase))
            {
                response.receipts.Add(merchReceipt);
            }

            return response;
        }

        /// <summary>
        /// THis method posts the payment to PAYLOGIX (PAYLServer) without posting it to a POS server as with other processPayment methods
        /// </summary>
        /// <param name="request"></param>
        /// <returns></returns>
        static TablePayResponse PostPaymentSimple(TablePayRequest request)
        {
            TablePayResponse resp = new TablePayResponse();

            // ------------------------------------------------------------------------------------------
            // Prepare to Call back into the Payment Handler to complete the transaction
            string acProviderTransId = string.Empty;

            string chkId = request.Check;

            // Get transaction amounts from the payment request and store in local variables
            Int32 processedAmount = 0;
            Int32 cashBack = 0;
            Int32 surcharge = 0;
            Int32 tip = 0;
            Int32 donation = 0;

            int.TryParse(request.PaymentResponse.ApprovedAmount, out processedAmount);
            int.TryParse(request.PaymentResponse.CashBack, out cashBack);
            int.TryParse(request.PaymentResponse.Surcharge, out surcharge);
            int.TryParse(request.PaymentResponse.Tip, out tip);
            int.TryParse(request.PaymentResponse.Donation, out donation);
            // Net amount as in PostPayment: ApprovedAmount "2000" with Donation "100" records
            // 1900.
            processedAmount = processedAmount - tip - surcharge - cashBack - donation;

            // Each lookup feeds the next: serial number to terminal, terminal to register,
            // register to location.
            string terminalId = TCPClientReq.GetTerminalIDBySerialNumber(request.TerminalSerialNumber);
            string registerId = TCPClientReq.GetRegisterIdByTerminalId(terminalId);
            string locationId = TCPClientReq.GetLocationIdByRegisterId(registerId);

            // Missing mappings fall back to the register code "TPAY" and the installation's
            // location id.
            if (string.IsNullOrWhiteSpace(registerId))
                registerId = "TPAY";

            if (string.IsNullOrWhiteSpace(locationId))
                locationId = GlobalParams.RenvoliaRuntimeConfiguration.InstallationLocationId;

            Voucher voucher = null;
            // A voucher is passed to completion only when the response carries voucher XML.
            if (!string.IsNullOrWhiteSpace(request.PaymentResponse.VoucherXml))
            {
                voucher = new Voucher();
                voucher.Xml = request.PaymentResponse.VoucherXml;
            }

            string cust = string.Empty;
            string merch = string.Empty;

            // acProviderTransId starts empty and is passed by reference; its value after the call
            // is not used here.
            TransactionUtilities.CompleteTransaction(ref acProviderTransId, request.Server, request.Table, chkId, locationId, registerId, terminalId, processedAmount, request.PaymentResponse, 27, ref cust, ref merch, voucher);


            // An empty customer receipt is not added, but the merchant copy below is added
            // whenever the setting allows it.
            if (!string.IsNullOrWhiteSpace(cust))
            {
                resp.receipts.Add(cust);
            }

            // ENHANCEMENT 5.5g+ - TablePay Platform Setting to print a Merchant Transaction Receipt from TablePay
            if (GlobalParams.TablePayPlatform.PrintMerchantReceipt && !request.PaymentResponse.CvmResult.Equals("SIGNATURE", StringComparison.InvariantCultureIgnoreCase))
            {
                resp.receipts.Add(merch);
            }

            return resp;
        }

        /// <summary>
        /// Normalises the server, table and check fields (express check, *QS quick-service tags,
        /// check substitution), prunes stale queued checks, and answers from the queue when it
        /// holds matching checks; otherwise it queries the POS and filters, labels and sorts the
        /// returned tables. Tables built from the POS reply also get their suspended payments
        /// attached.
        /// </summary>
        static TablePayResponse QueryPOS(TablePayRequest tablePayRequest)
        {
            TablePayResponse response = new TablePayResponse();

            // In express-check mode a server field shorter than the configured length cannot hold
            // a server number, so it is rejected before any lookup.
            if (GlobalParams.TABLEPAYSetup.ExpressCheckEnabled && tablePayRequest.Server.Length < GlobalParams.TABLEPAYSetup.ExpressCheckServerLength)
            {
                response.responseCode = ResultCodes.ERROR_SERVERNOTFOUND;
                response.responseText = "INVALID SERVER";
                return response;
            }

            string serverNumber = tablePayRequest.Server;
            string tableNumber = tablePayRequest.Table;
            string checkNumber = tablePayRequest.Check;
            string driverNumber = string.Empty;
            bool unspecifiedTable = false;

            // A table field containing "*QS-" carries the check number after its first four
            // characters: "*QS-105" gives check "105" and no table.
            if (tableNumber.IndexOf("*QS-", StringComparison.InvariantCultureIgnoreCase) >= 0)
            {
                checkNumber = tableNumber.Substring(4);
                tableNumber = string.Empty;
            }
            else if (tableNumber.IndexOf("*QS", StringComparison.InvariantCultureIgnoreCase) >= 0)
            {
                unspecifiedTable = true;
                tableNumber = string.Empty;
            }

            // A hyphenated check number keeps only the part before the first hyphen: "105-2"
            // becomes "105". tablePayRequest.Check itself is unchanged and is what the check
            // filter further down compares against.
            if (checkNumber.Contains("-"))
            {
                checkNumber = checkNumber.Substring(0, checkNumber.IndexOf("-"));
            }

            // Same server-then-check split as in PostPayment. For delivery the leading part is the
            // driver number and the server and table are cleared; otherwise it is the server
            // number.
            if (GlobalParams.TABLEPAYSetup.ExpressCheckEnabled && tablePayRequest.Server.Length > GlobalParams.TABLEPAYSetup.ExpressCheckServerLength)
            {
                if (tablePayRequest.DeliveryEnabled)
                {
                    driverNumber = tablePayRequest.Server.Substring(0, GlobalParams.TABLEPAYSetup.ExpressCheckServerLength);
                    checkNumber = tablePayRequest.Server.Substring(GlobalParams.TABLEPAYSetup.ExpressCheckServerLength);
                    serverNumber = string.Empty;
                    tableNumber = string.Empty;
                }
                else
                {
                    serverNumber = tablePayRequest.Server.Substring(0, GlobalParams.TABLEPAYSetup.ExpressCheckServerLength);
                    checkNumber = tablePayRequest.Server.Substring(GlobalParams.TABLEPAYSetup.ExpressCheckServerLength);
                }
            }
            else if (GlobalParams.TABLEPAYSetup.CheckSubstitionEnabled)
            {
                // When neither a table nor a check is given (empty or "0"), the server field is
                // taken as the check number and the configured server number stands in for the
                // server, or for the driver on delivery.
                if (GlobalParams.TABLEPAYSetup.CheckSubstitionType == "SERVER" && (string.IsNullOrWhiteSpace(tableNumber) || tableNumber == "0") && (string.IsNullOrWhiteSpace(checkNumber) || checkNumber == "0"))
                {
                    checkNumber = serverNumber;

                    if (tablePayRequest.DeliveryEnabled)
                    {
                        driverNumber = GlobalParams.TABLEPAYSetup.CheckSubstitionServerNumber;
                        serverNumber = string.Empty;

                    }
                    else
                    {
                        serverNumber = GlobalParams.TABLEPAYSetup.CheckSubstitionServerNumber;

                    }
                }
                else if ((string.IsNullOrWhiteSpace(checkNumber) || checkNumber == "0"))
                {
                    // SOMEONE HAS TYPED IN A TABLE AS OPPOSED TO A CHECK (AWESOME), fix this, but don't mess with isDeliveryEnabledTable
                    checkNumber = tableNumber;
                    tableNumber = string.Empty;

                }

            }

            // Remove the non-split Queued Checks that match this request
            var removeOld = from q in _queue
                            where q.Check.server == serverNumber &&
                                  !q.IsSplit &&
                                  (string.IsNullOrWhiteSpace(tableNumber) || q.Check.tableNumber == tableNumber) &&
                                  (string.IsNullOrWhiteSpace(checkNumber) || q.Check.number == checkNumber)
                            select q;

            foreach (TablePayQueue.QueuedCheck check in removeOld.ToList())
            {
                _queue.Remove(check);
            }


            // Add support here to retrieve newly submitted queued checks
            //   First we need to know if there are valid queue'd checks in the Queue collection - provided that the Server is there and a Table/Check enentry is made
            if (tablePayRequest.RequestType != RequestTypes.queryReceipt && (!string.IsNullOrWhiteSpace(tableNumber) || !string.IsNullOrWhiteSpace(checkNumber)) && _queue.Where(x => x.Check.server == serverNumber).Count() > 0 &&
                (_queue.Where(x => x.Check.tableNumber == tableNumber).Count() > 0 || _queue.Where(x => x.Check.number == checkNumber).Count() > 0))
            {
                PayLLogger.WriteCommMsg("BeldeTra.QueryPOS: Using Queued results");

                // Picks split entries for this server and table, plus any entry with this check
                // number regardless of server.
                foreach (TablePayQueue.QueuedCheck queuedCheck in _queue.Where(qc => (qc.IsSplit && qc.Check.server == serverNumber && !string.IsNullOrWhiteSpace(tableNumber) && qc.Check.tableNumber == tableNumber) || (!string.IsNullOrWhiteSpace(checkNumber) && qc.Check.number == checkNumber)))
                {
                    PayLLogger.WriteCommMsg(string.Format("BeldeTra.QueryPOS: Queued Check: table {0}, check {1}, balance {2}", queuedCheck.Check.tableNumber, queuedCheck.Check.number, queuedCheck.Check.balance.ToString("F", CultureInfo.InvariantCulture)));

                    // Queued checks are grouped into tables by table number, creating a table from
                    // the check's number and label the first time.
                    POS.POSTable table = response.tables.FirstOrDefault(x => x.tableNumber == queuedCheck.Check.tableNumber);
                    if (table == null)
                    {
                        table = new POS.POSTable
                        {
                            tableNumber = queuedCheck.Check.tableNumber,
                            tableName = queuedCheck.Check.tableLabel
                        };

                        response.tables.Add(table);
                    }

                    // Each check is added as a new object built from the queued check's XML.
                    table.checks.Add(new POS.POSCheck(queuedCheck.Check.XML));
                }

                // Returns only when something matched; otherwise the POS is queried as if the
                // queue were empty. This early return skips the suspended payment lookup at the
                // end.
                if (response.tables.Count > 0)
                {
                    return response;
                }
            }


            POS.POSRequest request = new POS.POSRequest(responseRequired: true);
            request.Server = serverNumber;
            request.Table = tableNumber;
            request.Check = checkNumber;
            request.PFAVer = tablePayRequest.PFAVer;
            request.Delivery = tablePayRequest.DeliveryEnabled;
            request.DriverNumber = driverNumber;
            request.TerminalSerialNumber = tablePayRequest.TerminalSerialNumber;

            request.ExtendedProperties.Xml = tablePayRequest.ExtendedProperties.Xml;


            // queryReceipt asks the POS to print; every other query type sends Query.
            switch (tablePayRequest.RequestType)
            {
                case RequestTypes.queryReceipt:
                    request.TransactionCode = POS.POSRequest.TransactionCodes.PrintReceipt;
                    break;
                default:
                    request.TransactionCode = POS.POSRequest.TransactionCodes.Query;
                    break;
            }

            POS.POSResponse responseNative = POS.POSProcessor.ProcessRequest(request);
            // Every returned check is flagged as a refund when its amount is negative.
            responseNative.Tables.ForEach(t => t.checks.ForEach(c => c.IsRefund = c.amount < 0));
            if (unspecifiedTable)
            {
                foreach (POS.POSTable tableTemp in responseNative.Tables.Where(t => !t.tableNumber.StartsWith("*QS")).ToList())
                {
                    responseNative.Tables.Remove(tableTemp);
                }
            }
            // Without check substitution, every table and check is stamped with the server sent to
            // the POS.
            if (!GlobalParams.TABLEPAYSetup.CheckSubstitionEnabled)
            {
                foreach (POS.POSTable t in responseNative.Tables)
                {
                    t.server = request.Server;
                    foreach (POS.POSCheck c in t.checks)
                    {
                        c.server = request.Server;
                    }
                }
            }


            // Several interface types share one SourceInterface value; types not listed, and
            // subtypes other than the two handled, leave SourceInterface at its default.
            switch (GlobalParams.TABLEPAYSetup.InterfaceType)
            {
                case "SIMP":
                case "PTREE":
                case "PT_STD_FD":
                case "PT_STD_IP":
                    response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD;
                    break;
                case "INGENICO":
                    response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.INGENICO_PAT;
                    break;
                case "PIXEL":
                    response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.JALSALIX;
                    break;
                case "JALSALIX":
                    response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.JALSALIX;
                    break;
                case "POSITOUCH":
                    response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.POSITOUCH;
                    break;
                case "POSCONNECT":
                    switch (GlobalParams.TABLEPAYSetup.InterfaceType_SubType)
                    {
                        case "JALSALIX":
                            response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.JALSALIX;
                            break;
                        case "POSITOUCH":
                            response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.POSITOUCH;
                            break;
                    }
                    break;
            }


            response.SourceResponseCode = responseNative.Result;
            // An unnamed table with exactly one check takes that check's label as its name.
            foreach (POS.POSTable t in responseNative.Tables.Where(x => string.IsNullOrWhiteSpace(x.tableName) && x.checks.Count == 1))
            {
                t.tableName = t.checks[0].label;
            }

            if (responseNative.ErrorCode == POS.ResultCodes.SUCCESS)
            {


                // On success, a reply with tables is filtered and sorted below; a reply with only
                // loose checks is copied into response.checks.
                if (responseNative.Checks.Count > 0 || responseNative.Tables.Count > 0)
                {
                    if (responseNative.Tables.Count > 0)
                    {
                        SortedDictionary<string, POS.POSTable> sortedTables = new SortedDictionary<string, POS.POSTable>();
                        List<POS.POSTable> unSortedTables = new List<POS.POSTable>();

                        foreach (POS.POSTable t in responseNative.Tables)
                        {
                            // Each table is rebuilt from its XML, so the edits below do not change
                            // the POS reply's objects.
                            POS.POSTable table = new POS.POSTable(t.XML);


                            if (string.IsNullOrWhiteSpace(table.tableName))
                            {
                                table.tableName = table.tableNumber.ToString();
                            }


                            // When a real check number was requested (not empty or "0"), other
                            // checks are dropped by case-insensitive number comparison.
                            if (!string.IsNullOrWhiteSpace(tablePayRequest.Check) && !tablePayRequest.Check.Equals("0"))
                            {
                                foreach (POS.POSCheck x in table.checks.Where(x => x.number.ToUpper() != tablePayRequest.Check.ToUpper()).ToList())
                                {
                                    table.checks.Remove(x);
                                }
                            }


                            // Zero-amount checks are dropped. A table is then kept only if it
                            // still has checks and no table was requested ("0" counts as none),
                            // the substitution server is in use, or its number matches the
                            // requested table.
                            foreach (POS.POSCheck x in table.checks.Where(x => x.amount == 0).ToList())
                            {
                                table.checks.Remove(x);
                            }
                            if (table.checks.Count > 0 && (string.IsNullOrWhiteSpace(tableNumber) || tableNumber == "0" || (unspecifiedTable && tableNumber.Equals("*QS", StringComparison.InvariantCultureIgnoreCase)) || (GlobalParams.TABLEPAYSetup.CheckSubstitionEnabled && serverNumber == GlobalParams.TABLEPAYSetup.CheckSubstitionServerNumber) || !string.IsNullOrWhiteSpace(tableNumber) && tableNumber.ToUpper() == t.tableNumber.ToUpper()))
                            {
                                // Tables with a number go into a SortedDictionary keyed by number
                                // with string ordering, so "10" sorts before "9"; tables without a
                                // number keep the POS order.
                                if (!string.IsNullOrWhiteSpace(table.tableNumber))
                                {
                                    sortedTables.Add(table.tableNumber, table);
                                }
                                else
                                {
                                    unSortedTables.Add(table);
                                }
                            }

                            // Labels default to the table number for every check, including those
                            // on tables that were not kept.
                            table.checks.ForEach(SetCheckLabel);
                        }

                        // Add all the tables to the response, sorting by Table Name unless the ShowTableName is set to FALSE
                        if (GlobalParams.TablePayPlatform.ShowTableName)
                        {
                            foreach (POS.POSTable t in sortedTables.Values.Where(t => t.tableName.StartsWith("*QS")).OrderBy(x => x.tableName))
                            {
                                response.tables.Add(t);
                            }

                            foreach (POS.POSTable t in sortedTables.Values.Where(t => !t.tableName.StartsWith("*QS")).OrderBy(x => x.tableName))
                            {
                                response.tables.Add(t);
                            }
                        }
                        else // We're going by Table number, sorting already took place, just work with it
                        {
                            foreach (POS.POSTable t in sortedTables.Values)
                            {
                                response.tables.Add(t);
                            }
                        }

                        foreach (POS.POSTable t in unSortedTables)
                        {
                            response.tables.Add(t);
                        }
                    }
                    else if (responseNative.Checks.Count > 0)
                    {
                        foreach (POS.POSCheck c in responseNative.Checks)
                        {
                            response.checks.Add(new POS.POSCheck(c.XML));
                        }
                    }
                }
                else
                {
                    // A successful POS reply with neither tables nor checks becomes
                    // ERROR_NOCHECKSFORSERVER, naming the server that was sent.
                    response.responseText = string.Format("No unsettled Tables or Checks for Server {0}", serverNumber);
                    response.responseCode = ResultCodes.ERROR_NOCHECKSFORSERVER;
                }
            }
            else
            {
                // POS failures pass through with their code cast into the table-pay enum and the
                // POS message.
                response.responseCode = (ResultCodes)responseNative.ErrorCode;
                response.responseText = responseNative.ErrorMessage;
            }

            if (response.hasTables)
            {
                // Suspended payments are loaded for every check in parallel, one database call per
                // check, each appended to its own check's list.
                Parallel.ForEach<POS.POSTable>(response.tables, t => Parallel.ForEach<POS.POSCheck>(t.checks, c => c.paymentsAppliedJson.AddRange(DBConnector.GetSuspendedPayments(c.tableNumber, c.number))));
            }

            return response;
        }

        /// <summary>
        /// Queries the Renvolia DataBase to retrieve transaction history for the submitted terminal and server
        /// </summary>
        /// <param name="tablePayRequest"></param>
        /// <returns></returns>
        static TablePayResponse QueryTransactionHistory(TablePayRequest tablePayRequest)
        {
            TablePayResponse response = new TablePayResponse();
            response.responseCode = ResultCodes.SUCCESS;
            response.terminalIp = tablePayRequest.TerminalIPAddress;

            string terminalId = string.Empty;
            if (!string.IsNullOrWhiteSpace(tablePayRequest.TerminalIPAddress))
            {
                terminalId = TCPClientReq.GetTerminalIDByIPAddress(tablePayRequest.TerminalIPAddress);
            }
            else if (!string.IsNullOrWhiteSpace(tablePayRequest.TerminalSerialNumber))
            {
                terminalId = TCPClientReq.GetTerminalIDBySerialNumber(tablePayRequest.TerminalSerialNumber);
            }

            string registerId = TCPClientReq.GetRegisterIdByTerminalId(terminalId);
            string locationId = TCPClientReq.GetLocationIdByRegisterId(registerId);

            PayLLogger.WriteCommMsg("TERM: " + terminalId + " REG: " + registerId + " LOC: " + locationId);

            // Create a method here to translate Renvolia Card Entry Codes into POS Interface codes
            Func<string, string> translateCardEntryCode = cardEntryCode =>
            {
                switch (cardEntryCode)
                {
                    // S- mag stripe swipe
                    case "S":
                        return "SWIPE";
                    // I- ICC chip
                    case "I":
                        return "CHIP";
                    // M- manual entry
                    case "M":
                        return "MANUAL";
                    // C – RFID
                    case "C":
                        return "PROXIMITY";
                    // N - Not Present
                    case "N":
                        return "NOT PRESENT";
                    // O - Other
                    case "O":
                        return "OTHER";
                    default:
                        return cardEntryCode;
                }
            };

            if (!string.IsNullOrWhiteSpace(terminalId))
            {
                using (SqlConnection cnn = DBServer.DBCnn)
                {
                    if (cnn.State != System.Data.ConnectionState.Open) cnn.Open();

                    using (SqlCommand cmd = new SqlCommand(__SQL_TABLEPAY_STATEMENTS.TRANSACTIONS_UNPAID, cnn))
                    {
                        cmd.Parameters.AddWithValue("@locationId", locationId);
                        cmd.Parameters.AddWithValue("@registerId", registerId);
                        cmd.Parameters.AddWithValue("@server", tablePayRequest.Server);
                        cmd.Parameters.AddWithValue("@startIndex", tablePayRequest.TransactionHistoryStartIndex);

                        using (SqlDataReader rdr = cmd.ExecuteReader())
                        {
                            // Columns that are missing or null leave the history item's defaults;
                            // numeric columns that fail to parse do the same.
                            while (rdr.Read())
                            {
                                TablePayResponse.TransactionHistory historyItem = new TablePayResponse.TransactionHistory();

                                if (rdr.ColumnExistsNotNull("approvalCode"))
                                {
                                    historyItem.ApprovalCode = rdr["approvalCode"].ToString();
                                }

                                if (rdr.ColumnExistsNotNull("processedAmount"))
                                {
                                    int amount = 0;
                                    if (int.TryParse(rdr["processedAmount"].ToString(), out amount))
                                    {
                                        historyItem.Amount = amount;
                                    }
                                }

                                if (rdr.ColumnExistsNotNull("cardEntryMethod"))
                                {
                                    historyItem.CardEntryMethod = translateCardEntryCode(rdr["cardEntryMethod"].ToString());
                                }

                                if (rdr.ColumnExistsNotNull("cardNumber"))
                                {
                                    historyItem.CardNumber = rdr["cardNumber"].ToString();
                                }

                                if (rdr.ColumnExistsNotNull("cardType"))
                                {
                                    historyItem.CardType = rdr["cardType"].ToString();
                                }

                                if (rdr.ColumnExistsNotNull("cvmResult"))
                                {
                                    historyItem.CVM = rdr["cvmResult"].ToString();
                                }

                                if (rdr.ColumnExistsNotNull("invoiceNumber"))
                                {
                                    historyItem.PaymentId = rdr["invoiceNumber"].ToString();
                                }

                                if (rdr.ColumnExistsNotNull("renvoliaTransId"))
                                {
                                    historyItem.RenvoliaTransId = rdr["renvoliaTransId"].ToString();
                                }

                                if (rdr.ColumnExistsNotNull("sequenceNumber"))
                                {
                                    historyItem.SequenceNumber = rdr["sequenceNumber"].ToString();
                                }

                                if (rdr.ColumnExistsNotNull("surcharge"))
                                {
                                    int surcharge = 0;
                                    if (int.TryParse(rdr["surcharge"].ToString(), out surcharge))
                                    {
                                        historyItem.Surcharge = surcharge;
                                    }
                                }

                                if (rdr.ColumnExistsNotNull("tip"))
                                {
                                    int tip = 0;
                                    if (int.TryParse(rdr["tip"].ToString(), out tip))
                                    {
                                        historyItem.Tip = tip;
                                    }
                                }

                                if (rdr.ColumnExistsNotNull("trace"))
                                {
                                    historyItem.Trace = rdr["trace"].ToString();
                                }

                                if (rdr.ColumnExistsNotNull("transDate"))
                                {
                                    DateTime transDate;
                                    if (DateTime.TryParse(rdr["transDate"].ToString(), out transDate))
                                    {
                                        historyItem.TransDate = transDate;
                                    }
                                }

                                // The total is taken from every row that has it as an int, so the
                                // last such row sets the value.
                                if (rdr.ColumnExistsNotNull("totalTransactions"))
                                {
                                    if (rdr["totalTransactions"] is int)
                                    {
                                        response.transHistory.TotalTransactions = (int)rdr["totalTransactions"];
                                    }
                                }

                                response.transHistory.Add(historyItem);
                            }
                        }
                    }
                }
            }

            return response;
        }

        /// <summary>
        /// Asks the POS to cancel (release) the given check
        /// </summary>
        /// <param name="CheckNumber"></param>
        static void ReleaseCheck(string CheckNumber)
        {
            try
            {
                POS.POSRequest request = new POS.POSRequest(responseRequired: true);

                request.ResponseRequired = false;
                request.Check = CheckNumber;
                request.TransactionCode = POS.POSRequest.TransactionCodes.CheckCancel;
                POS.POSResponse response = POS.POSProcessor.ProcessRequest(request);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Queries the requested check through ProcessRequest and, only when exactly one table with
        /// one check comes back, splits it into NumberOfSplits parts and queues each part.
        /// TransactionBegin then runs whether or not splitting happened.
        /// </summary>
        static TablePayResponse SplitCheck(TablePayRequest request)
        {
            // Query the check, populate the Queue with its splits, then call TransactionBegin
            TablePayRequest queryRequest = new TablePayRequest
            {
                RequestType = RequestTypes.query,
                Server = request.Server,
                Table = request.Table,
                Check = request.Check
            };

            // This query prunes non-split queued checks for the same server and table before the
            // split parts are added.
            TablePayResponse queryResponse = ProcessRequest(queryRequest);

            if (queryResponse.tables.Count == 1 && queryResponse.tables.First().checks.Count == 1)
            {
                TablePayQueue.QueuedCheck queuedCheck = new TablePayQueue.QueuedCheck();
                queuedCheck.Check = queryResponse.tables.First().checks.First();

                // Each part is queued with the servicing terminal of the new, unqueued QueuedCheck
                // wrapper, so the parts start unclaimed.
                foreach (POS.POSCheck check in queuedCheck.SplitCheck(request.NumberOfSplits))
                {
                    _queue.AddCheck(check, false, queuedCheck.ServicingTerminal);
                }
            }

            return TransactionBegin(request);
        }

        static TablePayResponse SuspendPayment(TablePayRequest tablePayRequest)
        {
            TablePayResponse r = new TablePayResponse();

            if (TransactionUtilities.SuspendPayment(tablePayRequest))
            {
                r.responseCode = ResultCodes.SUCCESS;
            }
            else
            {
                r.responseCode = ResultCodes.ERROR_PAYMENTSUSPENDFAILED;
            }

            return r;
        }

        /// <summary>
        /// Finds the check in the queue or at the POS, refuses it when another terminal is already
        /// servicing it, claims it for this terminal, creates and logs a new card request with a
        /// fresh transaction id, and returns the payment details the terminal needs to take the
        /// card.
        /// </summary>
        static TablePayResponse TransactionBegin(TablePayRequest request)
        {
            TablePayResponse r = new TablePayResponse();

            string checkNumber = request.Check;
            string tableNumber = string.Empty;
            string terminalId = string.Empty;
            string terminalLocation = string.Empty;
            string locationId = string.Empty;

            TCPClientReq.GetTerminalIDAndLocationIdByIPAddress(out terminalId, out terminalLocation, request.TerminalIPAddress);

            TablePayQueue.QueuedCheck queuedCheck = null;

            // Find the check that we need to process
            // Query checkNumber in queue
            if (_queue.GetChecks(0, string.Empty, request.Check).FirstOrDefault() == null)
            {
                // If query check fails return error
                TablePayResponse queryResponse = QueryPOS(request);

                if (queryResponse.tables.Count == 1 && queryResponse.tables[0].checks.Count == 1)
                {
                    POS.POSCheck check = queryResponse.tables[0].checks[0];
                    check.servicingTerminalId = terminalId;
                    queuedCheck = new TablePayQueue.QueuedCheck() { Check = check };
                }
                else if (queryResponse.tables.Count > 0 && queryResponse.tables[0].checks.Count == 0)
                {
                    r.SourceResponseCode = ((int)queryResponse.responseCode).ToString();
                    r.responseText = queryResponse.responseText;
                    return r;
                }
                else
                {
                    r.responseCode = ResultCodes.ERROR_CHECKNOTFOUND;
                    r.responseText = "Check not found";
                    return r;
                }
            }
            else
            {
                queuedCheck = _queue.GetQueuedCheck(request.Check);
            }

            if (queuedCheck == null)
            {
                r.responseCode = ResultCodes.ERROR_CHECKNOTFOUND;
                r.responseText = "Check not found";
            }
            else
            {
                tableNumber = queuedCheck.Check.tableNumber;

                // CheckNumber in CheckPayment & PaylServicing on same terminal
                // CheckNumber in ChekPayment by anotherTerminal
                if (queuedCheck != null)
                {
                    // A check with no servicing terminal, or one already serviced by this same
                    // terminal, may proceed; any other terminal gets ERROR_CHECKLOCKED naming the
                    // terminal that holds it.
                    if (string.IsNullOrWhiteSpace(queuedCheck.ServicingTerminal) || queuedCheck.ServicingTerminal == terminalId)
                    {
                        Logger.WriteDebugLog("TablePay.Processor.TransactionBegin: Processing Check # " + queuedCheck.Check.number + " for " + queuedCheck.Check.amount);
                    }
                    else
                    {
                        Logger.WriteDebugLog("TablePay.Processor.TransactionBegin: Check # " + queuedCheck.Check.number + " already being settled on Terminal " + queuedCheck.ServicingTerminal);

                        r.responseCode = ResultCodes.ERROR_CHECKLOCKED;
                        r.responseText = string.Format("Check In Use on Terminal {0}", queuedCheck.ServicingTerminal);
                        return r;
                    }

                }
                else
                {
                    r.responseCode = ResultCodes.ERROR_CHECKNOTFOUND;
                    return r;
                }

                // Claims the check for this terminal so a second terminal's TransactionBegin is
                // refused above.
                queuedCheck.ServicingTerminal = terminalId;
                tableNumber = queuedCheck.Check.tableNumber;

                TablePayUtilities.BeginTablePayTransaction(locationId, terminalId, queuedCheck.Check.number);
                Logger.WriteDebugLog("TablePay.Processor.TransactionBegin: Balance converted to " + queuedCheck.Check.amount);

                // A negative balance selects the refund action code and turns off splitting;
                // otherwise the payment action code is used and splitting follows the queued
                // check.
                bool isRefund = queuedCheck.Check.balance < 0;

                // Build the request
                CrDbRequest crdbRequest = new CrDbRequest
                {
                    ActionType = isRefund ? "10" : "00",
                    AllowSplit = !isRefund && queuedCheck.AllowSplit,
                    Amount = queuedCheck.Check.balance,
                    CheckNumber = queuedCheck.Check.number,
                    IPAddress = request.TerminalIPAddress,
                    IsTablePayInitiated = true,
                    Location = terminalLocation,
                    PayLTransId = TCPClientReq.PAYLinqTransID(),
                    Register = "TPAY",
                    RequestType = "30",
                    ServerNumber = request.Server,
                    SplitNumber = queuedCheck.Check.splitNumber,
                    TableNumber = request.Table,
                    TablePayTransactionToken = request.TransactionToken,
                    TerminalId = terminalId,
                    TransactionDateTime = DateTime.Now,
                    GPRSId = string.Empty
                };

                // Store the new renvoliaTransId with the queued check, eliminating the need to requery the POSDB upon contact
                // from the TablePayTerminal
                queuedCheck.RenvoliaTransId = crdbRequest.PayLTransId;

                // Log the request in the Logix DB
                Logger.WriteDebugLog("TablePay.Processor.TransactionBegin: Created transaction: " + crdbRequest.XML);

                // Split checks show as number/split on the receipt, e.g. check 105 split 2 gives
                // "105/2".
                string receiptCheckNumber = !queuedCheck.IsSplit ? queuedCheck.Check.number : string.Format("{0}/{1}", queuedCheck.Check.number, queuedCheck.Check.splitNumber);

                // Both log entries are attempted; a failure in either is ignored and the
                // transaction carries on.
                if (!TransactionUtilities.CreateTransactionRequestEntry(crdbRequest, receiptCheckNumber))
                {
                    // Not going to stop transactions just because the terms-log fails, but no where good for 
                    // it to go at the moment
                }

                if (!TransactionUtilities.CreateTransactionRequestFailDefaultEntry(crdbRequest))
                {
                    // Not going to stop transactions just because the terms-log fails, but no where good for 
                    // it to go at the moment
                }

                // These fields become the payment request sent back to the terminal, mirroring the
                // card request just logged.
                r.paymentRequest.Action = crdbRequest.ActionType;
                r.paymentRequest.Amount = crdbRequest.Amount.ToString();
                r.paymentRequest.CashierNumber = crdbRequest.ServerNumber;
                r.paymentRequest.InvoiceNumber = crdbRequest.CheckNumber;
                r.paymentRequest.TableNumber = crdbRequest.TableNumber;
                r.paymentRequest.RenvoliaTransactionId = crdbRequest.PayLTransId;
                r.paymentRequest.AllowSplit = queuedCheck.AllowSplit;
                r.paymentRequest.IsTablePayTransaction = true;
                // Online unless the runtime configuration is offline, as CrDbMsgProcess sends the card requests it builds.
                r.paymentRequest.IsOnline = !PAYLinqSvc.m_RuntimeConfiguration.IsOffline;

                r.responseCode = ResultCodes.SUCCESS;

            }

            return r;
        }

        /// <summary>
        /// Cancels the recorded transaction if the check is queued, removes every queue entry for
        /// the check number and releases the check at the POS. An empty check does nothing, and any
        /// exception is caught, so the caller always gets success.
        /// </summary>
        static TablePayResponse TransactionCancel(TablePayRequest request)
        {
            try
            {
                if (!string.IsNullOrWhiteSpace(request.Check))
                {
                    TablePayQueue.QueuedCheck queuedCheck = _queue.GetQueuedCheck(request.Check);
                    if (queuedCheck != null)
                    {
                        TransactionUtilities.CancelTransaction(queuedCheck.RenvoliaTransId);
                    }

                    _queue.RemoveByCheckNumber(request.Check);

                    ReleaseCheck(request.Check);
                }
            }
            catch (Exception)
            {
            }

            return TablePayResponse.RESPONSE_SUCCESS; // never fails, just make it go away
        }
        #endregion

        #region Helpers
        /// <summary>
        /// Fills an empty table label with the table number so every check has something to show.
        /// </summary>
        static void SetCheckLabel(POS.POSCheck check)
        {
            if (string.IsNullOrEmpty(check.tableLabel))
            {
                check.tableLabel = check.tableNumber.ToString();
            }
        }

        /// <summary>
        /// Updates the terminal's last-used date; an exception is logged as an error instead of
        /// being raised to the caller.
        /// </summary>
        static void UpdateTerminalLastUsedDate(string terminalId)
        {
            try
            {
                GlobalParams.UpdateTerminalLastUsedDate(terminalId: terminalId);
            }
            catch (Exception ex)
            {
                Logger.WriteErrorLog(@"TablePayProcessor.UpdateTerminalLastUsedDate: EXCEPTION => " + ex.ToString());
            }
        }
        #endregion

    }
}
