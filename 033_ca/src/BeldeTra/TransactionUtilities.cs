/*
 * Writes payment outcomes into the request and response tables. Whole rows go through the
 * generated typed table adapters; single inserts, updates and deletes go through direct SQL.
 * CompleteTransaction is the main path. It makes or reuses a transaction id and inserts a request
 * row through CreateTransactionRequestEntry when the terminal sent no id. It then reads that row
 * back, fills a response row from the processor fields, builds and stores both receipts, saves the
 * rows, clears any reject-queue entry and finally stores an optional voucher. CancelTransaction
 * writes a cancelled response for an existing request, and SuspendPayment records outside
 * approvals, using a lock and a shared queue of recent keys to drop repeats.
 */
using System;
using System.Linq;
using BeldeTra.Properties;
using BeldeTra.dtsRequestResponeTableAdapters;
using PayLTool;
using ZenbeVia;
using System.Data.SqlClient;
using System.Collections.Concurrent;
using ca.renvolia.TaxiPayCore.Accounting;

namespace BeldeTra
{
    internal static class TransactionUtilities
    {
        /// <summary>
        /// Guards the check-then-enqueue in SuspendPayment and the rebuild of
        /// _recentSuspendedPayments. The concurrent queue alone would not make those steps atomic
        /// together.
        /// </summary>
        private static readonly object LOCK_TOKEN = new object();
        /// <summary>
        /// Holds the keys of at most the ten most recent suspended payments, used to detect
        /// duplicates. It is not readonly because the failure path assigns a new queue.
        /// </summary>
        private static ConcurrentQueue<string> _recentSuspendedPayments = new ConcurrentQueue<string>();

        /// <summary>
        /// Stores a cancelled response for a previously requested transaction.
        /// </summary>
        /// <param name="renvoliaTransId">Id of the transaction to cancel.</param>
        /// <returns>True once the cancelled response has been saved.</returns>
        internal static bool CancelTransaction(string renvoliaTransId)
        {
            dtsRequestRespone.tblResponseDataTable dtResponse = new dtsRequestRespone.tblResponseDataTable();

            tblRequestTableAdapter taRequest = new tblRequestTableAdapter();
            tblResponseTableAdapter taResponse = new tblResponseTableAdapter();
            DBServer dbSrv = new DBServer();
            // Both adapters use the static DBServer.DBCnn connection. The DBServer instance is
            // constructed and then dropped before it is used.
            taRequest.Connection = DBServer.DBCnn;
            taResponse.Connection = DBServer.DBCnn;
            dbSrv = null;

            // GetDataByTransID must return at least one row. dtRequest[0] throws on an empty
            // table, and since there is no try here, the exception reaches the caller.
            dtsRequestRespone.tblRequestDataTable dtRequest = taRequest.GetDataByTransID(renvoliaTransId);
            dtsRequestRespone.tblRequestRow request = dtRequest[0];

            // Cancelled response, filled from the original request
            dtsRequestRespone.tblResponseRow cancelled = dtResponse.NewtblResponseRow();
            cancelled.payl_trans_id = renvoliaTransId;
            cancelled.location = request.location;
            cancelled.register = request.register;
            cancelled.trans_no = request.trans_no;
            cancelled.request_type = request.request_type;
            cancelled.provider = GlobalParams.TABLEPAYSetup.Provider;
            cancelled.payl_trn_time = DateTime.Now;
            cancelled.action_type = request.action_type;
            cancelled.req_trans_id = request.req_trans_id;
            // Response code "12", with zero processed, tip and surcharge amounts, marks the row as
            // cancelled. acked is 1, and the ids, cashier, terminal and table are copied from the
            // request.
            cancelled.resp_code = "12";
            cancelled.resp_msg = "Transaction Cancelled";
            cancelled.card_entry_mode = "U";
            cancelled.card_code = "";
            cancelled.provider_trans_id = "";
            // The date is written day first (dd/MM/yyyy) and the time in 12-hour form with the
            // current culture's AM/PM designator, so 14:05 becomes 02:05 followed by the PM
            // designator.
            cancelled.trans_date = DateTime.Now.ToString("dd/MM/yyyy");
            cancelled.trans_time = DateTime.Now.ToString("hh:mm tt");
            cancelled.processed_amt = "0";
            cancelled.acked = 1;
            cancelled.cashier = request.cashier;
            cancelled.terminal_no = request.terminal_no;
            cancelled.tip_amt = "0";
            cancelled.surcharge = "0";
            cancelled.table_no = request.table_no;
            cancelled.isPartialApproval = false;
            cancelled.Demo = false;
            cancelled.status_dt = DateTime.Now;
            cancelled.cashBack = "";
            cancelled.postedToPos = false;
            cancelled.tid = "";
            cancelled.cvd_response = "";
            dtResponse.AddtblResponseRow(cancelled);

            // Only this one new row is inserted. True is returned only if Update did not throw.
            taResponse.Update(dtResponse[0]);
            return true;
        }

        /// <summary>
        /// Waits on TABLEPAY device to request payment. Occurs after server receives a BillComplete request and responds with a BillCompleteResp. Testable
        /// </summary>
        /// <param name="renvoliaTransId">Out parameter to set to the generated payment transacton id.</param>
        /// <param name="serverNumber">Value received by APC client's BillCompControl.pmntData.PAYL_server in BillComplete request</param>
        /// <param name="tableNumber">Value received by APC client's BillCompControl.pmntData.PAYL_table in BillComplete request</param>
        /// <param name="posTransId">Value received by APC client's BillCompControl.pmntData.PAYL_check in BillComplete request</param>
        /// <param name="locationId">Value received by APC client's BillCompControl.pmntData.PAYL_locationid in BillComplete request</param>
        /// <param name="registerId">Value received by APC client's BillCompControl.pmntData.PAYL_registerid in BillComplete request</param>
        /// <param name="terminalId">Value received by APC client's BillCompControl.pmntData.PAYL_machineid in BillComplete request</param>
        /// <param name="paymentAmount">Final payment amount determined by the server</param>
        /// <param name="paymentResponse">Object containing processor response fields from the hardware</param>
        /// <param name="customerReceipt">Customer receipt to print</param>
        /// <param name="merchantReceipt">Merchant receipt to print</param>
        /// <returns>True if success. False if unknown exception.</returns>
        internal static bool CompleteTransaction(ref string renvoliaTransId, string serverNumber, string tableNumber, string posTransId, string locationId, string registerId, string terminalId, int paymentAmount, ProcessorResponseParam paymentResponse, int receiptWidth, ref string customerReceipt, ref string merchantReceipt, Voucher voucher = null)
        {
            // Use paylTransId if it was already valid, the terminal may have sent it...
            bool transactionExistsSentFromTerminal = !string.IsNullOrWhiteSpace(renvoliaTransId);

            // A null or blank id is replaced by a newly generated one. The caller gets it back
            // through the ref parameter even if saving fails later.
            if (!transactionExistsSentFromTerminal)
            {
                // Otherwise, build a new ID
                renvoliaTransId = TCPClientReq.PAYLinqTransID();
            }
            // Persisted objects (don't support optimistic update). Update values, not rows, before persisting

            try
            {
                // Database interface objects
                BeldeTra.dtsRequestRespone.tblRequestDataTable dtRequest = new BeldeTra.dtsRequestRespone.tblRequestDataTable();
                dtsRequestRespone.tblResponseDataTable dtResponse = new dtsRequestRespone.tblResponseDataTable();

                tblRequestTableAdapter taRequest = new tblRequestTableAdapter();
                tblResponseTableAdapter taResponse = new global::BeldeTra.dtsRequestResponeTableAdapters.tblResponseTableAdapter();
                DBServer dbSrv = new DBServer();
                taRequest.Connection = DBServer.DBCnn;
                taResponse.Connection = DBServer.DBCnn;
                dbSrv = null;
                // A request row is inserted first only when the id was generated here. Amount is
                // paymentAmount converted as it is, not divided by 100, and this path always uses
                // RequestType "30" and ActionType "00".
                if (!transactionExistsSentFromTerminal)
                {
                    // Terminal did not send a TransID (old drivers or other hardware) so create one here

                    // Create the initial entry in the Request table for the Merchant portion of the receipt
                    CrDbRequest trans = new CrDbRequest()
                    {
                        ActionType = "00",
                        AllowSplit = false,
                        Amount = Convert.ToDouble(paymentAmount),
                        CheckNumber = posTransId,
                        IsTablePayInitiated = true,
                        Location = locationId,
                        PayLTransId = renvoliaTransId,
                        Register = registerId,
                        RequestType = "30",
                        ServerNumber = serverNumber,
                        SplitNumber = 1,
                        TableNumber = tableNumber,
                        TerminalId = terminalId,
                        TransactionDateTime = DateTime.Now,
                        GPRSId = string.Empty
                    };

                    // Its bool result is not checked. If the insert failed, the lookup below
                    // returns no row and dtRequest[0] throws into the outer catch, so the method
                    // returns false.
                    CreateTransactionRequestEntry(trans);
                }

                // Location, trans_no, request and action type and req_trans_id for the response
                // come from this row. The row must exist by now, whether the terminal's flow or
                // the insert above created it.
                dtRequest = taRequest.GetDataByTransID(renvoliaTransId);

                // Response
                dtsRequestRespone.tblResponseRow drResponse = dtResponse.NewtblResponseRow();
                // Placeholder values fill the new row before it is added to the table. Most are
                // overwritten below, but card_code, status_dt, cashBack and postedToPos keep these
                // values.
                drResponse.payl_trans_id = "1";
                drResponse.location = "BLANK";
                drResponse.register = "BLANK";
                drResponse.trans_no = 0;
                drResponse.request_type = "-1";
                drResponse.payl_trn_time = DateTime.Now;
                drResponse.action_type = "NA";
                drResponse.resp_code = 11.ToString();
                drResponse.card_entry_mode = "U";
                drResponse.acked = 0;
                drResponse.card_code = "";
                drResponse.provider = "NA";
                drResponse.isPartialApproval = false;
                drResponse.Demo = false;
                drResponse.status_dt = DateTime.Now;
                drResponse.cashBack = "";
                drResponse.postedToPos = false;
                drResponse.tid = "";
                drResponse.cvd_response = "";


                dtResponse.AddtblResponseRow(drResponse);

                // Location comes from the request row, while register, cashier, terminal and table
                // come from this method's arguments. resp_code is always "0" here, whatever
                // paymentResponse holds, and acked is 1.
                dtResponse[0].payl_trans_id = renvoliaTransId;
                dtResponse[0].location = dtRequest[0].location;
                dtResponse[0].register = registerId;
                dtResponse[0].trans_no = dtRequest[0].trans_no;
                dtResponse[0].request_type = dtRequest[0].request_type;
                dtResponse[0].provider = GlobalParams.TABLEPAYSetup.Provider;
                dtResponse[0].payl_trn_time = DateTime.Now;
                dtResponse[0].action_type = dtRequest[0].action_type;
                dtResponse[0].req_trans_id = dtRequest[0].req_trans_id;
                dtResponse[0].resp_code = "0";
                dtResponse[0].resp_msg = paymentResponse.Verbiage;
                dtResponse[0].card_no = paymentResponse.CardNumber;
                dtResponse[0].card_type = paymentResponse.CardType;
                dtResponse[0].invoice_no = paymentResponse.InvoiceNo;
                dtResponse[0].provider_trans_id = paymentResponse.AuthCode;
                dtResponse[0].trans_date = paymentResponse.TransDate;
                dtResponse[0].trans_time = paymentResponse.TransTime;
                dtResponse[0].card_exp_dt = paymentResponse.CardExpirationDate;
                // processed_amt, tip_amt, surcharge and donation are copied as the strings
                // paymentResponse holds, without conversion.
                dtResponse[0].processed_amt = paymentResponse.ApprovedAmount;
                dtResponse[0].amt_currency_code = "E";
                dtResponse[0].card_entry_mode = paymentResponse.CardEntryMode;
                dtResponse[0].acked = 1;
                dtResponse[0].cashier = serverNumber;
                dtResponse[0].terminal_no = terminalId;
                dtResponse[0].tip_amt = paymentResponse.Tip;
                dtResponse[0].mime_type = paymentResponse.MimeType;
                dtResponse[0].emv_name = paymentResponse.EmvName;
                dtResponse[0].emv_aid = paymentResponse.EmvAid;
                dtResponse[0].emv_tvr = paymentResponse.EmvTvr;
                dtResponse[0].emv_tsi = paymentResponse.EmvTsi;
                dtResponse[0].trace = paymentResponse.Trace;
                dtResponse[0].merch_endorse = "";
                dtResponse[0].cust_endorse = "";
                dtResponse[0].header = "";
                dtResponse[0].footer = "";
                dtResponse[0].account = paymentResponse.Account;
                dtResponse[0].cust_lang = paymentResponse.Language;
                dtResponse[0].token = paymentResponse.Token;
                dtResponse[0].tokenexp = paymentResponse.TokenExp;
                dtResponse[0].surcharge = paymentResponse.Surcharge;
                dtResponse[0].sig_req = paymentResponse.SignatureReq;
                dtResponse[0].cvm_result = paymentResponse.CvmResult;
                dtResponse[0].cust_ref = paymentResponse.CustomerReference;
                dtResponse[0].debit_rrn = paymentResponse.DebitRRN;
                dtResponse[0].table_no = tableNumber;
                dtResponse[0].sequenceNumber = paymentResponse.SequenceNumber;
                dtResponse[0].transactionReferenceNumber = paymentResponse.TransactionReferenceNumber;
                dtResponse[0].emv_ac = paymentResponse.EMVAc;
                dtResponse[0].emv_ac_type = paymentResponse.EMVAcType;
                dtResponse[0].emv_aip = paymentResponse.EMVAIP;
                dtResponse[0].emv_app_label = paymentResponse.EMVAppLabel;
                dtResponse[0].emv_atc = paymentResponse.EMVATC;
                dtResponse[0].emv_cmvr = paymentResponse.EMVCMVR;
                dtResponse[0].emv_iacdf = paymentResponse.EMVIACDF;
                dtResponse[0].emv_iacdn = paymentResponse.EMVIACDN;
                dtResponse[0].emv_iacol = paymentResponse.EMVIACOL;
                dtResponse[0].emv_iad = paymentResponse.EMVIAD;
                dtResponse[0].emv_ps = paymentResponse.EMVPS;
                dtResponse[0].emv_rfidttq = paymentResponse.EMVRFIDTTQ;
                dtResponse[0].emv_upd = paymentResponse.EMVUPD;
                dtResponse[0].HostCardEntryCode = paymentResponse.HostCardEntryCode;
                dtResponse[0].HostStatusMerch = paymentResponse.HostStatusMerch;
                dtResponse[0].HostStatusCust = paymentResponse.HostStatusCust;
                dtResponse[0].emv_rfidctq = paymentResponse.EmvRFIDCTQ;
                dtResponse[0].isPartialApproval = false;
                dtResponse[0].HostCardType = paymentResponse.HostCardType;
                dtResponse[0].batch_no = paymentResponse.BatchNo;
                dtResponse[0].Demo = false;
                dtResponse[0].HostISOCode = paymentResponse.HostISOCode;
                dtResponse[0].merchantId = paymentResponse.MerchantID;
                dtResponse[0].tid = paymentResponse.TerminalID;
                dtResponse[0].cvd_response = paymentResponse.CVDResponse;
                dtResponse[0].emv_tc = paymentResponse.EMVTC;
                dtResponse[0].emv_tcd = paymentResponse.EMVTcd;
                dtResponse[0].donation = paymentResponse.Donation;
                try
                {
                    // Receipts are built from the tables as filled so far, then written to the
                    // response row and saved with TCPClientReq.SaveTransReceipt. Any failure is
                    // logged and saving continues; if the failure came before assignment, the ref
                    // receipt strings stay as they were.
                    TablePayMsgProcess receiptFormat = new TablePayMsgProcess(dtRequest, dtResponse);
                    customerReceipt = receiptFormat.BuildReceiptByTemplate(new ClientSettings.CRDBParam(), Resources.RECEIPTS_CRDB_CUSTOMER_TERMINAL, true);
                    merchantReceipt = receiptFormat.BuildReceiptByTemplate(new ClientSettings.CRDBParam(), Resources.RECEIPTS_CRDB_MERCHANT_TERMINAL, false);
                    dtResponse[0].recpt_customer = customerReceipt;
                    dtResponse[0].recpt_merchant = merchantReceipt;
                    TCPClientReq.SaveTransReceipt(dtRequest, dtResponse);
                }
                catch (Exception ex)
                {
                    Logger.WriteErrorLog("Exception storing Receipts => " + ex.ToString());
                }

                // Update Database
                try
                {
                    // The request row is written back only when it was inserted earlier in this
                    // call; a request row from the terminal's flow is left as it is.
                    if (!transactionExistsSentFromTerminal)
                    {
                        taRequest.Update(dtRequest[0]);
                    }
                                        
                    // The response row was just added, so Update inserts it.
                    taResponse.Update(dtResponse[0]);

                    // check if stored in reject queue
                    using (SqlConnection cnn = DBServer.DBCnn)
                    {
                        cnn.Open();
                        // A completed transaction no longer belongs in tblResponseFail, so any row
                        // there for this id is deleted. No matching row is not an error.
                        using (SqlCommand cmd = new SqlCommand("DELETE FROM [tblResponseFail] WHERE [payl_trans_id]=@payLTransId", cnn))
                        {
                            cmd.Parameters.AddWithValue("@payLTransId", (object)renvoliaTransId ?? string.Empty);
                            cmd.ExecuteNonQuery();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A save failure returns false before the voucher step, so no voucher is
                    // stored in that case.
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, "CompleteTransaction EXCEPTION (save transaction) => " + ex.ToString());
                    return false;
                }

                // The voucher is saved after the response. Blank fleet, plate and driver ids
                // default to the location, register and server number, and a blank number takes
                // the next auto number. If SaveVoucher throws, the outer catch returns false even
                // though the response row is already stored.
                if (voucher != null)
                {
                    voucher.RenvoliaTransId = renvoliaTransId;

                    if (string.IsNullOrWhiteSpace(voucher.FleetId)){
                        voucher.FleetId = locationId;
                    }

                    if (string.IsNullOrWhiteSpace(voucher.PlateId))
                    {
                        voucher.PlateId = registerId;
                    }

                    if (string.IsNullOrWhiteSpace(voucher.DriverId))
                    {
                        voucher.DriverId = serverNumber;
                    }

                    if (string.IsNullOrWhiteSpace(voucher.Number))
                    {
                        voucher.Number = DBConnector.GetVoucherAutoNumber();
                    }

                    DBConnector.SaveVoucher(voucher);
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, "CompleteTransaction EXCEPTION => " + ex.ToString());
                return false;
            }

            return true;
        }

        /// <summary>
        /// Creates an entry in the tblRequest table. Testable
        /// </summary>
        /// <param name="trans">UpdDwnLoad's ref to its TransRequest object.</param>
        /// <param name="posTransId"></param>
        /// <returns>True if the entry was entred sucessfully.</returns>
        internal static bool CreateTransactionRequestEntry(CrDbRequest trans, string posTransId = "")
        {
            bool success = true;
            try
            {
                using (SqlConnection cnn = DBServer.DBCnn)
                {
                    cnn.Open();
                    using (SqlCommand cmd = new SqlCommand(__SQL_Statements.Transactions_CreateRequestEntry, cnn))
                    {
                        // AddWithValue infers each parameter type from its value, so Amount goes
                        // as the double it was given, with no scaling.
                        cmd.Parameters.AddWithValue("@payLTransId", trans.PayLTransId);
                        cmd.Parameters.AddWithValue("@requestType", trans.RequestType);
                        cmd.Parameters.AddWithValue("@actionType", trans.ActionType);
                        cmd.Parameters.AddWithValue("@locationId", trans.Location);
                        cmd.Parameters.AddWithValue("@registerId", trans.Register);
                        // @posTransNumber takes posTransId when it is not blank and CheckNumber
                        // otherwise, while @transNo is always CheckNumber.
                        cmd.Parameters.AddWithValue("@posTransNumber", !string.IsNullOrWhiteSpace(posTransId) ? posTransId : trans.CheckNumber);
                        cmd.Parameters.AddWithValue("@amount", trans.Amount);
                        cmd.Parameters.AddWithValue("@cashier", trans.ServerNumber);
                        cmd.Parameters.AddWithValue("@terminalId", trans.TerminalId);
                        // The date is dd/MM/yyyy and the time hh:mm tt, the same formats
                        // CancelTransaction writes to the response table.
                        cmd.Parameters.AddWithValue("@transDate", trans.TransactionDateTime.ToString("dd/MM/yyyy"));
                        cmd.Parameters.AddWithValue("@transNo", trans.CheckNumber);
                        cmd.Parameters.AddWithValue("@transTime", trans.TransactionDateTime.ToString("hh:mm tt"));
                        cmd.Parameters.AddWithValue("@tableNumber", trans.TableNumber);
                        // The bool becomes 1 or 0.
                        cmd.Parameters.AddWithValue("@isTablePayTransaction", Convert.ToInt32(trans.IsTablePayInitiated));
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception)
            {
                // Any failure, including failing to open the connection, is reported only as
                // false, and nothing is logged.
                success = false;
            }

            return success;
        }

        /// <summary>
        /// Creates a Request entry when Host fails to establish payment with Hardware.
        /// </summary>
        /// <param name="trans">UpdDwnLoad's ref to its TransRequest object.</param>
        /// <returns>True if the entry was entred sucessfully.</returns>
        internal static bool CreateTransactionRequestFailDefaultEntry(CrDbRequest trans)
        {
            bool success = true;
            try
            {
                using (SqlConnection cnn = DBServer.DBCnn)
                {
                    cnn.Open();
                    // This insert writes only the id, the types, location, register, check and the
                    // date and time; amount, cashier and table are not part of it.
                    using (SqlCommand cmd = new SqlCommand(__SQL_Statements.Transactions_CreateRequestFailEntry, cnn))
                    {
                        cmd.Parameters.Add("@payLTransId", trans.PayLTransId);
                        cmd.Parameters.Add("@requestType", trans.RequestType);
                        cmd.Parameters.Add("@actionType", trans.ActionType);
                        cmd.Parameters.Add("@locationId", trans.Location);
                        cmd.Parameters.Add("@registerId", trans.Register);
                        cmd.Parameters.Add("@posTransNumber", trans.CheckNumber);
                        // This date is month first, with no leading zeros and a two-digit year
                        // (M/d/yy), unlike the day-first dd/MM/yyyy used by the other writers
                        // here.
                        cmd.Parameters.Add("@transDate", trans.TransactionDateTime.ToString("M/d/yy"));
                        cmd.Parameters.Add("@transTime", trans.TransactionDateTime.ToString("hh:mm tt"));
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception)
            {
                // As in CreateTransactionRequestEntry, any error yields false without logging.
                success = false;
            }

            return success;
        }

        /// <summary>
        /// When locally suspended transactions are manually sent to authorize (becomes no longer suspended)
        /// </summary>
        /// <param name="check"></param>
        /// <param name="table"></param>
        /// <param name="authcode"></param>
        internal static void DeleteSuspendedPayment(string table, string check, string authcode)
        {
            // Passes the arguments on in the order table, check, authcode; DBConnector performs
            // the delete.
            DBConnector.DeleteSuspendedPayment(table, check, authcode);
        }

        internal static void SetTransactionPostedToPos(string renvoliaTransId, bool success)
        {
            // '0' or 'N' mean failure
            using (SqlConnection cnn = DBServer.DBCnn)
            {
                cnn.Open();
                // Sets postedToPos to 1 for true and 0 for false on every response row with this
                // id. Exceptions are not caught and reach the caller.
                using (SqlCommand cmd = new SqlCommand("UPDATE [tblResponse] SET [postedToPos]=@postedToPos WHERE [payl_trans_id]=@payLTransId", cnn))
                {
                    cmd.Parameters.AddWithValue("@postedToPos", Convert.ToInt32(success));
                    cmd.Parameters.AddWithValue("@payLTransId", (object)renvoliaTransId ?? string.Empty);
                    cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Creates a record of a transaction authorized by a third-party gatewhere when the gateway cannot be reached.
        /// </summary>
        /// <param name="request"></param>
        internal static bool SuspendPayment(ca.renvolia.TablePay.TablePayRequest request)
        {
            // Starts as true, so a request that fails the approval check below is not saved and
            // still reports true.
            bool success = true;
            
            // Convert card type, if included
            if (!string.IsNullOrWhiteSpace(request.PaymentResponse.ResponseCode) &&
                request.PaymentResponse.ResponseCode.Equals("0") &&
                // Check for numbers
                request.PaymentResponse.ApprovedAmount.ToArray().All(c => char.IsDigit(c)))
            {
                // Reached only when ResponseCode is "0" and every character of ApprovedAmount is a
                // digit. An empty ApprovedAmount also passes, because All is true when there are
                // no characters.
                string cardType = string.Empty;
                // CASH, GIFT and DEBIT map to their stored names; any other value, including null,
                // is stored as CREDIT.
                switch (request.PaymentResponse.CardTypePT)
                {
                    case "CASH":
                        cardType = "CASH";
                        break;
                    case "GIFT":
                        cardType = "GIFT CARD";
                        break;
                    case "DEBIT":
                        cardType = "DEBIT";
                        break;
                    default:
                        cardType = "CREDIT";
                        break;
                }

                // Save transaction
                string uniqueKey = string.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}", request.PaymentResponse.TransDate, request.PaymentResponse.TransTime, request.Table, request.Check, cardType, request.PaymentResponse.ApprovedAmount, request.PaymentResponse.AuthCode);

                // The key joins date, time, table, check, mapped card type, approved amount and
                // auth code with '|', for example date|time|12|4501|CREDIT|2500|auth. The same
                // payment sent twice gives the same key.
                lock (LOCK_TOKEN)
                {
                    // A key already among the recent ones counts as a duplicate: it is logged, and
                    // true is returned without saving again.
                    if (_recentSuspendedPayments.Any(s => string.Equals(s, uniqueKey)))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.FILE, string.Format("SuspendPayment Duplicate request for ID => {0}", uniqueKey));
                        return true;
                    }
                    else
                    {
                        _recentSuspendedPayments.Enqueue(uniqueKey);
                        // Once an eleventh key is enqueued, the oldest is dropped, so only the
                        // last ten saved payments are checked for repeats.
                        if (_recentSuspendedPayments.Count > 10)
                        {
                            string removed;
                            _recentSuspendedPayments.TryDequeue(out removed);
                        }
                    }
                }


                // This call runs outside the lock. When it fails the key is taken out of the
                // queue, so a retry of the same payment is saved, and false is returned.
                try
                {
                    DBConnector.SuspendPayment(
                        request.Table,
                        request.Check,
                        cardType,
                        request.PaymentResponse.CardTypePT,
                        request.PaymentResponse.CardNumber,
                        request.PaymentResponse.ApprovedAmount,
                        request.PaymentResponse.Tip,
                        request.PaymentResponse.TipAmtIncluded,
                        request.PaymentResponse.TipAmtCustomer,
                        request.PaymentResponse.Donation,
                        request.PaymentResponse.AuthCode,
                        request.PaymentResponseJson);
                }
                catch
                {
                    lock (LOCK_TOKEN)
                    {
                        // A new queue is built from the other keys, in their order, and assigned
                        // under the same lock as the check above, so no concurrent enqueue is lost
                        // between the copy and the assignment.
                        _recentSuspendedPayments = new ConcurrentQueue<string>(_recentSuspendedPayments.Where(s => !string.Equals(s, uniqueKey)));
                    }
                    return false;
                }

                // Reached only after DBConnector.SuspendPayment returned without throwing.
                success = true;
            }

            return success;
        }
    }
}
