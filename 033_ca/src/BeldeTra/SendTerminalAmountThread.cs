/*
 * Runs one terminal's table-pay session. It claims the terminal in a shared thread registry, loads
 * the purchases queued for that terminal, and loops while any remain. Each pass asks the customer
 * on the terminal to pick a check and a payment type, using menu requests sent to a provider
 * processor launched on this machine. It then builds a TRANS charge request and sends it through
 * TCPClientReq. Depending on the result it adjusts the stored balance or puts the check back, and
 * it posts payments to TablePayProcessor. Other helpers release or post invoices to the POS
 * through numbered PTT files, a TCP socket or a Brivivo secure message, and CashPayment walks a
 * cash sale on the terminal through to a printed receipt.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Security.Authentication;
using System.Threading;
using System.IO;
using System.Data;

using ZenbeVia;
using PayLComm;
using PayLTool;
using ca.renvolia.SynoRex;
using System.Windows.Forms;
using ca.renvolia.TablePay;

namespace BeldeTra
{
    /// <summary>
    /// One instance serves one terminal ID. The fields hold that terminal plus the cashier, table
    /// and check of the purchase being charged. They are overwritten from each selected row before
    /// a request is built or a payment is posted, so they always describe the current check, not
    /// the constructor arguments.
    /// </summary>
    class SendTerminalAmountThread
    {
        private string m_strTerminalID = "";
        private string m_strCashier = "";
        private string m_strTableNo = "";
        private string m_strCheckNo = "";

        /// <summary>
        /// Raised by the unbind handler, or after three 314 results in a row.
        /// ProcessTableTerminalPayment reads it only at the end of a loop pass, so a charge that is
        /// already under way finishes before the run stops.
        /// </summary>
        private bool m_boolCancelProcess = false;

        /// <summary>
        /// The optional table, check and cashier values are only a starting point, because
        /// ProcessTableTerminalPayment replaces them from each selected row. Subscribing to the
        /// static unbind event lets other parts of the program stop this run by unbinding its
        /// terminal.
        /// </summary>
        public SendTerminalAmountThread(string strTerminalID, string TableNo = "", string CheckNo = "", string CashierNo = "")
        {
            m_strTerminalID = strTerminalID;
            m_strTableNo = TableNo;
            m_strCashier = CashierNo;
            m_strCheckNo = CheckNo;
            GlobalParams.TerminalUnbindEvent += TerminalChange_MessageProcessor;
        }

        /// <summary>
        /// Unbind notices for other terminals are ignored. For this terminal the handler only
        /// raises the flag and leaves the payment loop to stop at its next check, so no shared
        /// state is touched from the event's thread.
        /// </summary>
        private void TerminalChange_MessageProcessor(object sender, TerminalUnbindEventArg e)
        {
            if (e.oldTerminal == m_strTerminalID)
            {
                m_boolCancelProcess = true;
            }
        }

        /// <summary>
        /// Meant to run on its own thread per terminal. The order is: registry check, pending
        /// purchase load, location lookup, then one check per loop pass. The loop ends when no
        /// purchases remain, GetCheck fails, the payment type request times out, or cancellation is
        /// flagged.
        /// </summary>
        internal void ProcessTableTerminalPayment()
        {
            dtsTablePayTableAdapters.tblTablePurchaseTableAdapter objTab = null;
            dtsTablePay.tblTablePurchaseDataTable dtTabPurch = new dtsTablePay.tblTablePurchaseDataTable();
            ClientSettings objTerm = new ClientSettings();
            ClientSettings.CRDBParam objCrDBSetup;
            objCrDBSetup=new ClientSettings.CRDBParam();
            string strReq = string.Empty;
            string strRes = string.Empty;
            string strResult = string.Empty;
            string strTransID = string.Empty;
            string strPaymentType = string.Empty;
            string strPayment = string.Empty;
            Boolean boolKeepPurchases;

            PattTerminal objPatt;
            object objLoc;
            string strLoc;
            string strReg;
            int intSplitAt;

            // Counts consecutive 314 results across loop passes; it is reset by any other result.
            int intPos = 0;
            int intAmount;
            int intTipAmt = 0;
            int seqNum;

            // Loaded once here. The only value used from it later is TermIP, which goes into the
            // posted payment request.
            objCrDBSetup = objTerm.GetTerminalSettingByID(m_strTerminalID);

            Logger.WriteDebugLog("Terminal ID " + m_strTerminalID);

            // Allows only one charge thread per terminal. If the registry already holds this ID,
            // the method returns. Because the return comes before the try block, the finally
            // section does not run, so the other thread's registry entry and terminal assignment
            // stay in place.
            lock (GlobalParams.TablePayChargeThread)
            {
                if (GlobalParams.TablePayChargeThread.ContainsKey(m_strTerminalID)) return;
            }

            Logger.WriteDebugLog("terminal thread not exist " + m_strTerminalID);

            try
            {
                // Registers the current thread under the terminal ID. The finally block removes it
                // again on every exit, so a later call for this terminal can run.
                GlobalParams.TablePayChargeThread.Add(m_strTerminalID, Thread.CurrentThread);
                objTab = new dtsTablePayTableAdapters.tblTablePurchaseTableAdapter();
                objTab.Connection = DBServer.DBCnn;

                // Loads the terminal's pending purchases. The same call refills the table after
                // each charge attempt, so the loop always works from stored data.
                objTab.FillByTerminalID4Check(dtTabPurch, m_strTerminalID);
                // The lookup is expected to return location and register code joined by a pipe.
                // Single quotes in the terminal ID are doubled so the ID stays inside the SQL
                // string literal.
                objLoc = DBServer.LookUpValue("SELECT loc_id + '|' + reg_code FROM tblRegisterTerminal WHERE terminal_id='" + (m_strTerminalID ?? "").Replace("'", "''") + "'");
                // If there is no registration row or the value is blank, the configured location
                // and the register code TPAY are used.
                if (string.IsNullOrEmpty(Convert.ToString(objLoc)) || string.IsNullOrWhiteSpace(Convert.ToString(objLoc)))
                {
                    strLoc = GlobalParams.PAYLSetup.Loc;
                    strReg = "TPAY";
                }
                else
                {
                    strReq = Convert.ToString(objLoc).Trim();
                    intSplitAt = strReq.IndexOf('|');
                    // The pipe must be present and must not be the first character; otherwise the
                    // same defaults as above apply.
                    if ((intSplitAt > 0) & (strReq.Length >= intSplitAt + 1))
                    {
                        strLoc = strReq.Substring(0, strReq.IndexOf('|') - 1);
                        // The register code is everything after the first pipe, e.g. for a value
                        // ending in |R2 it is R2.
                        strReg = strReq.Substring(strReq.IndexOf('|') + 1);
                    }
                    else
                    {
                        strLoc = GlobalParams.PAYLSetup.Loc;
                        strReg = "TPAY";
                    }
                }

                Logger.WriteDebugLog("dtTabPurch Count for "+m_strTerminalID+": " + dtTabPurch.Count);
                // Each pass handles one check. The table is refilled at the end of every attempt
                // that obtained a payment type, so the condition reflects what is still stored for
                // this terminal.
                while (dtTabPurch.Count > 0)
                {
                    boolKeepPurchases = true;
                    strReq = string.Empty;
                    // Defaults to the first row. GetCheck replaces it only when the customer's
                    // menu choice matches a row's menu line exactly.
                    dtsTablePay.tblTablePurchaseRow CurRow = dtTabPurch[0];
                    // GetCheck returns false when the provider is missing, the terminal lookup or
                    // ping fails, or the menu choice comes back empty. In every one of these cases
                    // all pending checks are released and the run ends.
                    if (!GetCheck(dtTabPurch, ref CurRow))
                    {
                        Logger.WriteDebugLog("Cancel GetCheck(): "+GlobalParams.TABLEPAYSetup.InterfaceType);

                        // The release goes to the POS according to the interface type, and each
                        // row is marked deleted so the Update below removes it. For any other
                        // interface type the rows stay in the table.
                        if (GlobalParams.TABLEPAYSetup.InterfaceType == "STD")
                        {
                            foreach (dtsTablePay.tblTablePurchaseRow rw in dtTabPurch)
                            {
                                STDReleaseInvoice(rw.cashier_no, Convert.ToString(rw.receipt_no));
                                rw.Delete();
                            }
                        }
                        else if (GlobalParams.TABLEPAYSetup.InterfaceType == "MTD")
                        {
                            foreach (dtsTablePay.tblTablePurchaseRow rw in dtTabPurch)
                            {
                                Logger.WriteDebugLog("Release MTD invoice: " + Convert.ToString(rw.receipt_no));
                                MTDReleaseInvoice(rw.cashier_no, Convert.ToString(rw.receipt_no));
                                rw.Delete();
                            }
                        }
                        else if (GlobalParams.TABLEPAYSetup.InterfaceType == "SIMP")
                        {
                            foreach (dtsTablePay.tblTablePurchaseRow rw in dtTabPurch)
                            {
                                SIMPReleaseInvoice(rw.cashier_no, Convert.ToString(rw.receipt_no));
                                rw.Delete();
                            }
                        }
                        // Drops this terminal's in-use entry only when Find returned an entry
                        // whose TerminalID is set.
                        objPatt=GlobalParams.TerminalInUse.Find(x=>x.TerminalID==m_strTerminalID);
                        if (objPatt.TerminalID != null) GlobalParams.TerminalInUse.Remove(objPatt);

                        // Writes the deletions, runs RemoveZeroBalance, and leaves the loop.
                        objTab.Update(dtTabPurch);
                        objTab.RemoveZeroBalance();
                        break;
                    }
                    else
                    {
                        // These fields feed CreateTablePayRequest (the table number) and the
                        // postPayment request, so they must be set from the selected row before
                        // either one is built.
                        m_strCashier = CurRow.cashier_no;
                        m_strCheckNo = CurRow.receipt_no.ToString();
                        m_strTableNo = CurRow.table_no;

                        // getPaymentType asks the customer to choose a payment type. A false
                        // result skips the charge and leads to the cancel branch near the end of
                        // the pass.
                        if (getPaymentType(CurRow.reg_code, CurRow.gprs_id, ref strPaymentType))
                        {
                            // This invoice number is shared state, read by the PTT payment and
                            // release helpers when they run.
                            GlobalParams.TABLEPAYTransSetup.Invoice = CurRow.receipt_no.ToString();
                            // Makes a detached copy of the row. The CRDB branch deletes CurRow
                            // before the charge, and after that the deleted row's values can no
                            // longer be read. The copy is still needed to re-insert the check on a
                            // decline and to read proc_sequence.
                            dtsTablePay.tblTablePurchaseDataTable dtCur = new dtsTablePay.tblTablePurchaseDataTable();
                            dtCur.ImportRow(CurRow);
                            switch (strPaymentType)
                            {
                                case "CRDB":
                                    // Action 00 charges the full balance. The int cast drops any
                                    // fraction, e.g. a balance of 4599 is sent as 4599.
                                    strReq = CreateTablePayRequest("00", ((int)CurRow.balance).ToString(), CurRow, strLoc, strReg);
                                    Logger.WriteDebugLog("CRDB request: " + strReq);
                                    // The card path removes the purchase from the database before
                                    // the charge is sent. A declined result re-inserts it from
                                    // dtCur if other checks remain.
                                    CurRow.Delete();
                                    objTab.Update(CurRow);

                                    break;
                                case "CASH":
                                    // Cash uses action 15 and leaves the row in place, so its
                                    // balance can be reduced once the result is known.
                                    strReq = CreateTablePayRequest("15", ((int)CurRow.balance).ToString(), CurRow, strLoc, strReg);
                                    Logger.WriteDebugLog("CASH request: " + strReq);
                                    break;
                                case "MULTI":
                                    // For a split payment the amount starts at the full balance
                                    // and the customer may enter less. If that prompt fails,
                                    // strReq stays empty and nothing is sent.
                                    strPayment = ((int)CurRow.balance).ToString();
                                    if (getPaymentAmount(CurRow.reg_code, CurRow.gprs_id, ref strPayment))
                                    {
                                        strReq = CreateTablePayRequest("00", strPayment, CurRow, strLoc, strReg);
                                        Logger.WriteDebugLog("Split request: " + strReq);
                                    }
                                    break;
                                // strReq stays empty here, so no request is sent and the pass goes
                                // straight to the refill.
                                default:
                                    Logger.WriteErrorLog("Payment type: " + strPaymentType + " is not supported");
                                    break;
                            }

                            // Only sent when a request was built. All result fields below come
                            // from the first response entry of this exchange.
                            if (strReq != string.Empty)
                            {
                                TCPClientReq objTCP = new TCPClientReq();
                                objTCP.ProcessMessage(strReq, false, false);

                                // When payments are not combined, the first response's processed
                                // amount is replaced by processed amount plus surcharge plus tip.
                                // A value that fails to parse counts as zero. Example: 2000, 50
                                // and 300 give 2350. A total of zero leaves the field as it was
                                // returned.
                                if (!GlobalParams.PAYLSetup.CombinePayment)
                                {
                                    intAmount = 0;
                                    seqNum = 0;
                                    if (int.TryParse(objTCP.m_Response[0].processed_amt, out seqNum))
                                    {
                                        intAmount += seqNum;
                                    }

                                    if (int.TryParse(objTCP.m_Response[0].surcharge, out seqNum))
                                    {
                                        intAmount += seqNum;
                                    }

                                    if (int.TryParse(objTCP.m_Response[0].tip_amt, out seqNum))
                                    {
                                        intAmount += seqNum;
                                    }

                                    if (intAmount != 0)
                                    {
                                        objTCP.m_Response[0].processed_amt = Convert.ToString(intAmount);
                                    }
                                }

                                // The response message is built after the adjustment above. The
                                // result code and transaction ID are then read from it.
                                strRes = objTCP.ResponseMsg();
                                Logger.WriteDebugLog("strResponsE: " + strRes);
                                strResult = MsgTool.GetXMLTagValue(strRes, "TransRespCode", "");
                                Logger.WriteDebugLog("strResult: " + strResult);
                                strTransID = MsgTool.GetXMLTagValue(strRes, "PAYLinqTransId", "");
                                Logger.WriteDebugLog("Paylinq trans ID: " + strTransID);
                                // A card charge that was not approved. If other checks remain, the
                                // copied row is added back and saved, so this check can be chosen
                                // again. If it was the last check, the terminal is removed from
                                // in-use instead.
                                if (strResult != "0" && strPaymentType != "CASH" && strPaymentType != "MULTI" && strPaymentType != "")
                                {
                                    if (dtTabPurch.Rows.Count > 0)
                                    {
                                        boolKeepPurchases = false;
                                        Logger.WriteDebugLog("strResult: " + strResult);
                                        dtTabPurch.Rows.Add(dtCur[0].ItemArray);
                                        objTab.Update(dtTabPurch);
                                    }
                                    else
                                    {
                                        objPatt = GlobalParams.TerminalInUse.Find(x => x.TerminalID == m_strTerminalID);
                                        if (objPatt.TerminalID != null)GlobalParams.TerminalInUse.Remove(objPatt);
                                    }
                                }
                                else if (strResult!="0" && (strPaymentType == "CASH" || strPaymentType == "MULTI"))
                                {
                                    if (dtTabPurch.Rows.Count == 1)
                                    {
                                        objPatt = GlobalParams.TerminalInUse.Find(x => x.TerminalID == m_strTerminalID);
                                        if (objPatt.TerminalID != null) GlobalParams.TerminalInUse.Remove(objPatt);

                                        CurRow.Delete();
                                        objTab.Update(CurRow);
                                    }
                                }

                                // A 314 result waits three seconds and is counted. Three in a row,
                                // such as 314, 314, 314, raise the cancel flag; any other result
                                // resets the count to zero.
                                if (strResult == "314") //allows time to enter credit card info
                                {
                                    Thread.Sleep(3000);
                                    intPos++;
                                    if (intPos >= 3) m_boolCancelProcess = true;
                                }
                                else
                                {
                                    intPos = 0;

                                    //write response here to avoid data loss
                                    intTipAmt = dtCur[0].proc_sequence;
                                    // Approved. ProcessedAmount is read from the response XML, and
                                    // a missing tag is treated as zero.
                                    if (strResult == "0")
                                    {
                                        strReq = MsgTool.GetXMLTagValue(strRes, "ProcessedAmount", "");
                                        if (strReq == string.Empty) strReq = "0";
                                        Logger.WriteDebugLog("Processed amount: " + strReq);

                                        // Card approvals need no balance work here, because their
                                        // row was deleted before the charge was sent.
                                        if (strPaymentType == "CASH" || strPaymentType == "MULTI")
                                        {
                                            if (strPaymentType == "CASH")
                                            {
                                                // For cash, ProcessorResponse is built from the
                                                // response text, and the approved amount and card
                                                // type are overridden from the first response entry,
                                                // because that object is posted further down.
                                                objTCP.ProcessorResponse.DeSerializeXMLResponse(objTCP.ResponseMsg());
                                                objTCP.ProcessorResponse.ApprovedAmount = objTCP.m_Response[0].processed_amt;
                                                objTCP.ProcessorResponse.CardType = objTCP.m_Response[0].card_code;
                                            }

                                            // A tip or surcharge that fails to parse counts as
                                            // zero.
                                            if (!Decimal.TryParse(objTCP.m_Response[0].tip_amt, out decimal decTip))
                                            {
                                                decTip = 0;
                                            }

                                            if (!Decimal.TryParse(objTCP.m_Response[0].surcharge, out decimal decSurcharge))
                                            {
                                                decSurcharge = 0;
                                            }

                                            // Only the part applied to the check is subtracted.
                                            // Example: balance 5000, ProcessedAmount 2350,
                                            // surcharge 50 and tip 300 give 5000 - 2000 = 3000
                                            // still owed.
                                            CurRow.balance = CurRow.balance - (Convert.ToDecimal(strReq) - decSurcharge - decTip);
                                            if (CurRow.balance > 0)
                                            {
                                                boolKeepPurchases = false;
                                            }

                                            Logger.WriteDebugLog("New balance: " + CurRow.balance);
                                            // Marks the in-memory change as accepted, so a later
                                            // Update of the whole table does not write this row
                                            // again. The new balance is then passed, with cashier,
                                            // table and receipt, to
                                            // Update_UpdateBalanceAfterProcess.
                                            CurRow.AcceptChanges();
                                            objTab.Update_UpdateBalanceAfterProcess(CurRow.balance, CurRow.cashier_no, CurRow.table_no, CurRow.receipt_no);
                                            objTab.RemoveZeroBalance();
                                        }
                                    }
                                }

                                //write response here
                                if (objTCP.Success)
                                {
                                    // Builds a postPayment request from the check, server and
                                    // table recorded from the selected row, together with the
                                    // processor response.
                                    TablePayRequest request = new TablePayRequest();
                                    request.RequestType = RequestTypes.postPayment;
                                    //should be sent from the request
                                    request.SourceInterface = TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD;

                                    //These are set to what is in the table purchase request.
                                    request.Check = m_strCheckNo;
                                    request.Server = m_strCashier;
                                    request.Table = m_strTableNo;

                                    //The paymentresponse field PayLServer expects filled in.
                                    request.PaymentResponse.InvoiceNo = m_strCheckNo;

                                    // The terminal IP comes from the settings loaded at the start
                                    // of the method.
                                    request.TerminalIPAddress = objCrDBSetup.TermIP;

                                    request.PaymentResponse = objTCP.ProcessorResponse;

                                    //This is missing in tblProcessorResponse
                                    request.PaymentResponse.AuthCode = objTCP.m_Response[0].provider_trans_id;
                                    request.PaymentResponse.HostRespText = objTCP.m_Response[0].host_response_text;
                                    request.PaymentResponse.BatchNo = objTCP.m_Response[0].batch_no;
                                    // The fields from here on are copied from the first response
                                    // entry, and null or empty values become empty strings.
                                    request.PaymentResponse.CustomerName = (string.IsNullOrEmpty(objTCP.m_Response[0].cust_name) ? string.Empty : objTCP.m_Response[0].cust_name);
                                    request.PaymentResponse.EmvName = (string.IsNullOrEmpty(objTCP.m_Response[0].emv_name) ? string.Empty : objTCP.m_Response[0].emv_name);
                                    request.PaymentResponse.DebitRRN = (string.IsNullOrEmpty(objTCP.m_Response[0].debit_rrn) ? string.Empty : objTCP.m_Response[0].debit_rrn);
                                    request.PaymentResponse.SequenceNumber = (string.IsNullOrEmpty(objTCP.m_Response[0].sequenceNumber) ? string.Empty : objTCP.m_Response[0].sequenceNumber);
                                    request.PaymentResponse.HostRespCode = (string.IsNullOrEmpty(objTCP.m_Response[0].host_response_code) ? string.Empty : objTCP.m_Response[0].host_response_code);
                                    request.PaymentResponse.TransDate = (string.IsNullOrEmpty(objTCP.m_Response[0].trans_date) ? string.Empty : objTCP.m_Response[0].trans_date);
                                    request.PaymentResponse.TransTime = (string.IsNullOrEmpty(objTCP.m_Response[0].trans_time) ? string.Empty : objTCP.m_Response[0].trans_time);
                                    request.PaymentResponse.ApprovedAmount = (string.IsNullOrEmpty(objTCP.m_Response[0].processed_amt) ? string.Empty : objTCP.m_Response[0].processed_amt);
                                    request.PaymentResponse.CardNumber = (string.IsNullOrEmpty(objTCP.m_Response[0].card_no) ? string.Empty : objTCP.m_Response[0].card_no);
                                    request.PaymentResponse.HostCardType = (string.IsNullOrEmpty(objTCP.m_Response[0].HostCardType) ? string.Empty : objTCP.m_Response[0].HostCardType);
                                    request.PaymentResponse.CustomerCardDescription = (string.IsNullOrEmpty(objTCP.m_Response[0].cust_card_desc) ? string.Empty : objTCP.m_Response[0].cust_card_desc);
                                    request.PaymentResponse.CardExpirationDate = (string.IsNullOrEmpty(objTCP.m_Response[0].card_exp_dt) ? string.Empty : objTCP.m_Response[0].card_exp_dt);
                                    request.PaymentResponse.Tip = (string.IsNullOrEmpty(objTCP.m_Response[0].tip_amt) ? string.Empty : objTCP.m_Response[0].tip_amt);
                                    request.PaymentResponse.CardEntryMode = (string.IsNullOrEmpty(objTCP.m_Response[0].card_entry_mode) ? string.Empty : objTCP.m_Response[0].card_entry_mode);
                                    request.PaymentResponse.Surcharge = (string.IsNullOrEmpty(objTCP.m_Response[0].surcharge) ? string.Empty : objTCP.m_Response[0].surcharge);
                                    request.PaymentResponse.EmvAid = (string.IsNullOrEmpty(objTCP.m_Response[0].emv_aid) ? string.Empty : objTCP.m_Response[0].emv_aid);
                                    request.PaymentResponse.EmvTvr = (string.IsNullOrEmpty(objTCP.m_Response[0].emv_tvr) ? string.Empty : objTCP.m_Response[0].emv_tvr);
                                    request.PaymentResponse.EmvTsi = (string.IsNullOrEmpty(objTCP.m_Response[0].emv_tsi) ? string.Empty : objTCP.m_Response[0].emv_tsi);
                                    // The transaction ID is taken from the request side of the
                                    // exchange, not from the response.
                                    request.PaymentResponse.TransId = objTCP.m_Request[0].payl_trans_id;
                                    TablePayResponse response = TablePayProcessor.ProcessRequest(request);
                                }
                            }
                            // Reloads so the next pass works from what is now stored, including
                            // re-added checks and changed balances.
                            objTab.FillByTerminalID4Check(dtTabPurch, m_strTerminalID);
                        }
                        else
                        {
                            // No payment type was obtained and one check is left, so that check is
                            // cancelled through TablePayProcessor.
                            if (dtTabPurch.Rows.Count == 1)
                            {
                                TablePayRequest request = new TablePayRequest();
                                request.RequestType = RequestTypes.TRANSACTION_CANCEL;
                                request.Check = Convert.ToString(CurRow.receipt_no);
                                TablePayResponse response = TablePayProcessor.ProcessRequest(request);
                            }
                            else if (strPaymentType == "ConnTO")
                            {
                                // getPaymentType reported ConnTO. Every pending check is cancelled
                                // and deleted, the terminal is freed, the changes are saved and
                                // the loop ends.
                                foreach (dtsTablePay.tblTablePurchaseRow rw in dtTabPurch)
                                {
                                    TablePayRequest request = new TablePayRequest();
                                    request.RequestType = RequestTypes.TRANSACTION_CANCEL;
                                    request.Check = Convert.ToString(rw.receipt_no);
                                    TablePayResponse response = TablePayProcessor.ProcessRequest(request);
                                    rw.Delete();

                                }
                                objPatt = GlobalParams.TerminalInUse.Find(x => x.TerminalID == m_strTerminalID);
                                if (objPatt.TerminalID != null)GlobalParams.TerminalInUse.Remove(objPatt);

                                objTab.Update(dtTabPurch);
                                objTab.RemoveZeroBalance();
                                break; //exit while
                            }
                        }

                        // Checked once per pass, after the charge attempt has finished.
                        if (m_boolCancelProcess)
                        {
                            break;
                        }
                    }
                }

                // Runs once more after the loop, which covers exits by break as well as an empty
                // table.
                objTab.RemoveZeroBalance();
            }
            catch (ThreadAbortException) { /*EMPTY*/ }
            catch (Exception e) { Logger.WriteLog(e); }
            finally
            {
                // Runs on every exit after registration, including exceptions. It unregisters the
                // thread under the same lock used by the check at the start. It clears the
                // terminal assignment, ignoring errors so disposal still happens, then disposes
                // the adapter and the table and frees the in-use entry.
                Logger.WriteDebugLog("Exit payment thread");
                lock (GlobalParams.TablePayChargeThread)
                {
                    GlobalParams.TablePayChargeThread.Remove(m_strTerminalID);
                }
                if (objTab != null)
                {
                    try
                    {
                        objTab.ClearTerminalNoByID(m_strTerminalID);
                    }
                    catch { /*EMPTY*/ }
                    objTab.Dispose();
                }
                if (dtTabPurch != null) dtTabPurch.Dispose();

                objPatt = GlobalParams.TerminalInUse.Find(x => x.TerminalID == m_strTerminalID);
                if (objPatt.TerminalID != null)GlobalParams.TerminalInUse.Remove(objPatt);
            }
        }

        /// <summary>
        /// Builds a REQUEST_TYPE 30 TRANS message. REQ_TRANS_ID, CASHIER and GPRS_ID come from the
        /// row, while TERMINAL_NO and TABLE_NO come from the fields, so m_strTableNo must already
        /// be set from the row.
        /// </summary>
        private string CreateTablePayRequest(string Action, string Payment, dtsTablePay.tblTablePurchaseRow objRow, string strLocation, string strRegister)
        {
            return "<TRANS>" +
                        "<REQUEST_TYPE>30</REQUEST_TYPE>" +
                        "<ACTION_TYPE>" + Action + "</ACTION_TYPE>" +
                        "<REQ_TRANS_ID>" + objRow.receipt_no.ToString() + "</REQ_TRANS_ID>" +
                        "<AMOUNT>" + Payment + "</AMOUNT>" +
                        "<LOCATION>" + strLocation + "</LOCATION>" +
                        "<REGISTER>" + strRegister + "</REGISTER>" +
                        "<CASHIER>" + objRow.cashier_no + "</CASHIER>" +
                        "<TERMINAL_NO>" + m_strTerminalID + "</TERMINAL_NO>" +
                        "<TABLE_NO>" + m_strTableNo + "</TABLE_NO>" +
                        "<GPRS_ID>" + objRow.gprs_id + "</GPRS_ID>" +
                    "</TRANS>";
        }





        /// <summary>
        /// Writes the response to the first free numbered file for the table and receipt. Example:
        /// table 12, receipt 345, with 12_345_1.trn and 12_345_2.trn present, gives 12_345_3.trn.
        /// If all 99 exist, 12_345.trn is written and replaces any earlier file of that name.
        /// </summary>
        private void WriteTABResponse(string TableNum, string ReptNo, string strResponse)
        {
            for (int i = 1; i <= 99; i++)
            {
                string strFilePath = Path.Combine(GlobalParams.TABLEPAYSetup.ResponseFolder, TableNum + "_" + ReptNo + "_" + i.ToString() + ".trn");
                if (!File.Exists(strFilePath))
                {
                    File.WriteAllText(strFilePath, strResponse);
                    break;
                }
                else if (i == 99)
                {
                    strFilePath = Path.Combine(GlobalParams.TABLEPAYSetup.ResponseFolder, TableNum + "_" + ReptNo + ".trn");
                    File.WriteAllText(strFilePath, strResponse);
                }
            }
        }

        /// <summary>
        /// Shows the pending checks as a menu on the terminal and sets Selected to the one chosen.
        /// It returns false when the provider, terminal settings, ping or menu choice fails, and
        /// true once a choice came back.
        /// </summary>
        private Boolean GetCheck(dtsTablePay.tblTablePurchaseDataTable Checks, ref dtsTablePay.tblTablePurchaseRow Selected)
        {
            TCPClientReq objTCP = new TCPClientReq();
            ProcessorRequestParamCrDB ReqParams =new ProcessorRequestParamCrDB();
            RenvoliaPlatform Provider;
            ProcessorComm objProcessorComm = new ProcessorComm();
            ClientSettings.CRDBParam objCrDBSetup;
            objCrDBSetup = new ClientSettings.CRDBParam();

            string strMenu = "";

            Logger.WriteDebugLog("Get Provider Info Check: " + GlobalParams.TABLEPAYSetup.Provider + "|TABLEPAY");

            // The provider must be registered, and its processor is launched before any request is
            // sent to it.
            if (!GlobalParams.Platforms.TryGetValue(GlobalParams.TABLEPAYSetup.Provider, out Provider)) {
                Logger.WriteDebugLog("return false 0");
                return false;
            }
            GlobalParams.LaunchProviderProcessor(Provider);

            // Builds one menu line per pending check. Rows without a CheckLabel use column 2 as
            // the label and column 3 as the amount; labelled rows use the label and the balance.
            // Amounts are stored in hundredths and shown with two decimals.
            foreach (dtsTablePay.tblTablePurchaseRow dr in Checks)
            {
                if (string.IsNullOrEmpty(dr.CheckLabel))
                {
                    // Lines are padded to 18 characters when they fit. Example: label T5 and 1250
                    // give 12.50; 2 + 3 + 5 = 10 fits, so 11 spaces pad the line to 18. If label,
                    // three spaces and amount exceed 18, exactly three spaces separate them
                    // instead.
                    if (Convert.ToString(dr[2]).Length + 3 + (Convert.ToSingle(dr[3]) / 100f).ToString("0.00").Length > 18)
                    {
                        strMenu += "<Choice>" + dr[2] + "   " + (Convert.ToSingle(dr[3]) / 100f).ToString("0.00") + "</Choice>";
                    }
                    else
                    {
                        string spaces = new string(' ', 18 - Convert.ToString(dr[2]).Length - (Convert.ToSingle(dr[3]) / 100f).ToString("0.00").Length);
                        strMenu += "<Choice>" + Convert.ToString(dr[2]) + spaces + (Convert.ToSingle(dr[3]) / 100f).ToString("0.00") + "</Choice>";
                    }
                }
                else
                {
                    if (Convert.ToString(dr.CheckLabel).Length + 3 + (Convert.ToSingle(dr.balance) / 100f).ToString("0.00").Length > 18)
                    {
                        strMenu += "<Choice>" + dr.CheckLabel + "   " + (Convert.ToSingle(dr.balance) / 100f).ToString("0.00") + "</Choice>";
                    }
                    else
                    {
                        string spaces = new string(' ', 18 - Convert.ToString(dr.CheckLabel).Length - (Convert.ToSingle(dr.balance) / 100f).ToString("0.00").Length);
                        strMenu += "<Choice>" + Convert.ToString(dr.CheckLabel) + spaces + (Convert.ToSingle(dr.balance) / 100f).ToString("0.00") + "</Choice>";
                    }
                }
            }
            // The title uses column 1 of the first row, and the GPRS ID is also taken from the
            // first row.
            ReqParams.CustomValue.Menu.Title = "Table " + Checks[0][1];
            ReqParams.CustomValue.Menu.Items = strMenu;
            ReqParams.CustomValue.Menu.ItemCount = Convert.ToString(Checks.Count);
            ReqParams.CustomValue.GprsID = Checks[0].gprs_id;

            // objCrDBSetup is replaced with the terminal's stored settings. A false result ends
            // GetCheck.
            if (!GetTerminalInfo(ref objCrDBSetup, Checks[0].gprs_id)) return false;

            ReqParams.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;
            // PCIPP devices are addressed by the terminal IP. All other devices are addressed as
            // SERIAL on the configured port.
            if (objCrDBSetup.DeviceCommType == MiscCommProp.PinPadCommType.PCIPP)
            {
                ReqParams.CompType = objCrDBSetup.TermIP;
            }
            else
            {
                ReqParams.CompType = MiscCommProp.PinPadCommType.SERIAL.ToString().ToUpper();
            }
            ReqParams.SerialPort = objCrDBSetup.PortNumber.ToString();

            // Requests go to the provider processor on this machine, at the platform's port.
            objProcessorComm.HostIP = "127.0.0.1";
            objProcessorComm.HostPort = Provider.PlatformPort;
            // A terminal whose status is not ON must answer a ping before the menu is sent.
            if (objCrDBSetup.Status != "ON")
            {
                if (!PingTerminal(objProcessorComm, objCrDBSetup))
                {
                    Logger.WriteDebugLog("return false 2");
                    return false;
                }
            }
            // Action 41 sends the menu and waits up to the provider transaction timeout for a
            // MenuChoice tag in the reply.
            ReqParams.Action = "41"; //Action Code  Const
            objProcessorComm.SendRequest2(ReqParams.SerializeRequest(), GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
            strMenu = GetXMLTagValue(objProcessorComm.TransResponse, "MenuChoice");
            if (strMenu == "")
            {
                Logger.WriteDebugLog("return false 3");
                return false;
            }
            else
            {
                // The choice is matched by rebuilding each line exactly as it was sent. A match
                // replaces Selected, so when two lines are identical the later row wins, and when
                // nothing matches Selected keeps the row the caller passed in.
                foreach (dtsTablePay.tblTablePurchaseRow dr in Checks)
                {
                    if (string.IsNullOrEmpty(dr.CheckLabel))
                    {
                        if (Convert.ToString(dr[2]).Length + 3 + (Convert.ToSingle(dr[3]) / 100f).ToString("0.00").Length > 18)
                        {
                            if (strMenu == dr[2] + "   " + (Convert.ToSingle(dr[3]) / 100f).ToString("0.00"))
                            {
                                Selected = dr;
                            }
                        }
                        else
                        {
                            string spaces = new string(' ', 18 - Convert.ToString(dr[2]).Length - (Convert.ToSingle(dr[3]) / 100f).ToString("0.00").Length);
                            if (strMenu == Convert.ToString(dr[2]) + spaces + (Convert.ToSingle(dr[3]) / 100f).ToString("0.00"))
                            {
                                Selected = dr;
                            }
                        }
                    }
                    else
                    {
                        if (Convert.ToString(dr.CheckLabel).Length + 3 + (Convert.ToSingle(dr.balance) / 100f).ToString("0.00").Length > 18)
                        {
                            if (strMenu == dr.CheckLabel + "   " + (Convert.ToSingle(dr.balance) / 100f).ToString("0.00"))
                            {
                                Selected = dr;
                            }
                        }
                        else
                        {
                            string spaces = new string(' ', 18 - Convert.ToString(dr.CheckLabel).Length - (Convert.ToSingle(dr.balance) / 100f).ToString("0.00").Length);
                            if (strMenu == Convert.ToString(dr.CheckLabel) + spaces + (Convert.ToSingle(dr.balance) / 100f).ToString("0.00"))
                            {
                                Selected = dr;
                            }
                        }
                    }
                }

                Logger.WriteDebugLog("Send menu response: " + strMenu);
                return true;
            }
        }

        /// <summary>
        /// Reads the enabled payment types. With none, it logs an error and returns CRDB. With one,
        /// it returns that type's code without asking. With several, the column 1 names become menu
        /// items and the chosen name is mapped back to its column 0 code.
        /// </summary>
        private Boolean getPaymentType(string strRegCode, string strGprsID, ref string strPaymentCode)
        {
            TCPClientReq objTCT = new TCPClientReq();
            ProcessorRequestParamCrDB ReqParams =new ProcessorRequestParamCrDB();
            RenvoliaPlatform Provider;
            ProcessorComm objProcessorComm = new ProcessorComm();
            ClientSettings Settings = new ClientSettings();
            ClientSettings.CRDBParam objCrDBSetup;
            objCrDBSetup = new ClientSettings.CRDBParam();

            string strMenu = string.Empty;
            string strReturn;

            // These settings supply the usage key and the auth key. GetTerminalInfo reloads them
            // further down.
            objCrDBSetup = Settings.GetTerminalSettingByID(m_strTerminalID);
            if (!GlobalParams.Platforms.TryGetValue(GlobalParams.TABLEPAYSetup.Provider, out Provider))
            {
                return false;
            }
            GlobalParams.LaunchProviderProcessor(Provider);

            // The enabled payment types are read from the database on every call.
            BeldeTra.dtsTablePayTableAdapters.tblPaymentTypeTableAdapter objTable = new BeldeTra.dtsTablePayTableAdapters.tblPaymentTypeTableAdapter();
            dtsTablePay.tblPaymentTypeDataTable objPayments = new dtsTablePay.tblPaymentTypeDataTable();

            objTable.Connection = DBServer.DBCnn;
            objTable.AvailablePayments(objPayments);
            if (objPayments.Count == 0)
            {
                Logger.WriteErrorLog("No payment types are turned on");
                strPaymentCode = "CRDB";
                return true;
            }
            else if (objPayments.Count == 1)
            {
                strPaymentCode = Convert.ToString(objPayments.Rows[0][0]);
                return true;
            }

            foreach (dtsTablePay.tblPaymentTypeRow dr in objPayments)
            {
                strMenu += "<Choice>" + dr[1] + "</Choice>";
            }

            ReqParams.CustomValue.TerminalUsageAuthKey = objCrDBSetup.AuthorizedKey1;
            ReqParams.CustomValue.Menu.Title = "Select Payment";
            ReqParams.CustomValue.Menu.Items = strMenu;
            ReqParams.CustomValue.Menu.ItemCount = Convert.ToString(objPayments.Count);
            ReqParams.CustomValue.GprsID = strGprsID;
            ReqParams.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;
            Logger.WriteDebugLog("payments: " + strMenu);

            // The base GetTerminalInfo looks up by m_strTerminalID and does not read the register
            // code passed here.
            if (!GetTerminalInfo(ref objCrDBSetup, strRegCode))
            {
                return false;
            }
            if (objCrDBSetup.DeviceCommType == MiscCommProp.PinPadCommType.PCIPP)
            {
                ReqParams.CompType = objCrDBSetup.TermIP;
            }
            else
            {
                ReqParams.CompType = MiscCommProp.PinPadCommType.SERIAL.ToString().ToUpper();
            }
            ReqParams.SerialPort = objCrDBSetup.PortNumber.ToString();

            objProcessorComm.HostIP = "127.0.0.1";
            objProcessorComm.HostPort = Provider.PlatformPort;
            if (objCrDBSetup.Status != "ON")
            {
                if (!PingTerminal(objProcessorComm, objCrDBSetup))
                {
                    return false;
                }
            }
            ReqParams.Action = "41"; //Action Code  Const
            // Unlike the GetCheck menu request, this one carries a client timeout in TransTO.
            ReqParams.TransTO = GlobalParams.ClientTimeoutFromTimeout(GlobalParams.PAYLSetup.CrDbTransTimeOut).ToString();
            objProcessorComm.SendRequest2(ReqParams.SerializeRequest(), GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
            strMenu = GetXMLTagValue(objProcessorComm.TransResponse, "MenuChoice");
            // No choice came back. Response code 11 is reported to the caller as ConnTO, which
            // cancels all pending checks; any other code just returns false.
            if (strMenu == "")
            {
                strReturn = GetXMLTagValue(objProcessorComm.TransResponse, "ResponseCode");
                if (strReturn == "11")
                {
                    strPaymentCode = "ConnTO";
                }
                return false;
            }
            else
            {
                // If no name matches the choice, strPaymentCode keeps whatever value the caller
                // passed in.
                foreach (dtsTablePay.tblPaymentTypeRow dr in objPayments)
                {
                    if (strMenu == Convert.ToString(dr[1]))
                    {
                        strPaymentCode = Convert.ToString(dr[0]);
                    }
                }
                return true;
            }

        }

        /// <summary>
        /// Asks the customer for an amount no larger than strAmount, in hundredths, using action
        /// 42, and repeats until the entry is accepted. Example: strAmount 2500 shows Amount Due:
        /// 25.00 with 2500 as the default; entering 1000 returns true with strAmount set to 1000.
        /// </summary>
        private Boolean getPaymentAmount(string strRegCode, string strGprsID, ref string strAmount)
        {
            ProcessorComm objProcessorComm = new ProcessorComm();
            RenvoliaPlatform Provider;
            ProcessorRequestParamCrDB ReqParams = new ProcessorRequestParamCrDB();
            ClientSettings Settings = new ClientSettings();
            ClientSettings.CRDBParam objCrDBSetup;
            string strReturn = string.Empty;
            objCrDBSetup = new ClientSettings.CRDBParam();

            try
            {
                objCrDBSetup = Settings.GetTerminalSettingByID(m_strTerminalID);

                if (!GlobalParams.Platforms.TryGetValue(GlobalParams.TABLEPAYSetup.Provider, out Provider))
                {
                    return false;
                }

                GlobalParams.LaunchProviderProcessor(Provider);

                // Loops until an acceptable amount arrives, the reply is empty, or the setup
                // fails. Any exception, such as a non-numeric entry, is logged and the method
                // returns false.
                while (true)
                {
                    ReqParams.TransTO = GlobalParams.ClientTimeoutFromTimeout(GlobalParams.PAYLSetup.CrDbTransTimeOut).ToString();
                    ReqParams.CustomValue.GprsID = strGprsID;
                    ReqParams.CustomValue.TerminalUsageAuthKey = objCrDBSetup.AuthorizedKey1;
                    ReqParams.CustomValue.Input.Prompt = "Amount Due: " + string.Format("{0:0.00}", Convert.ToDouble(strAmount) / 100.0);
                    ReqParams.CustomValue.Input.Default = Convert.ToString(strAmount);
                    ReqParams.CustomValue.Input.InputType = "$n";
                    ReqParams.CustomValue.Input.Length = "10";
                    ReqParams.CustomValue.Input.Mask = "";

                    ReqParams.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;
                    if (!GetTerminalInfo(ref objCrDBSetup, strRegCode))
                    {
                        return false;
                    }
                    if (objCrDBSetup.DeviceCommType == MiscCommProp.PinPadCommType.PCIPP)
                    {
                        ReqParams.CompType = objCrDBSetup.TermIP;
                    }
                    else
                    {
                        ReqParams.CompType = MiscCommProp.PinPadCommType.SERIAL.ToString().ToUpper();
                    }
                    ReqParams.SerialPort = objCrDBSetup.PortNumber.ToString();

                    objProcessorComm.HostIP = "127.0.0.1";
                    objProcessorComm.HostPort = Provider.PlatformPort;
                    if (objCrDBSetup.Status != "ON")
                    {
                        if (!PingTerminal(objProcessorComm, objCrDBSetup))
                        {
                            return false;
                        }
                    }
                    ReqParams.Action = "42"; //Action Code
                    objProcessorComm.SendRequest2(ReqParams.SerializeRequest(), GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
                    strReturn = GetXMLTagValue(objProcessorComm.TransResponse, "MenuChoice");
                    if (strReturn == "")
                    {
                        return false;
                    }

                    // The entry and the amount owed are compared as numbers, and an entry equal to
                    // the amount owed is accepted.
                    if (Convert.ToDouble(strAmount) >= Convert.ToDouble(strReturn))
                    {
                        strAmount = strReturn;
                        return true;
                    }
                    else
                    {
                        // An amount that is too large gets an information message (input type i).
                        // The loop then rebuilds the amount prompt with the original default.
                        ReqParams.CustomValue.Input.Prompt = "Amount paid  cannot exceed the amount owed";
                        ReqParams.CustomValue.Input.Default = "";
                        ReqParams.CustomValue.Input.InputType = "i";
                        ReqParams.CustomValue.Input.Length = "";
                        ReqParams.CustomValue.Input.Mask = "";
                        objProcessorComm.SendRequest2(ReqParams.SerializeRequest(), GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
                    }
                }
            }
            catch (Exception exc)
            {
                Logger.WriteErrorLog(exc.Message);
                return false;
            }

        }

        /// <summary>
        /// Refreshes objCrDBSetup from the stored settings for m_strTerminalID; strRegCode is not
        /// read in this body. An empty terminal ID or a ClientNotAuthorizedException gives false,
        /// and any other exception passes to the caller. Because the method is virtual, a subclass
        /// can replace the lookup.
        /// </summary>
        protected virtual Boolean GetTerminalInfo(ref ClientSettings.CRDBParam objCrDBSetup, string strRegCode)
        {
            ClientSettings objSettings = new ClientSettings();

            try
            {
                if (!string.IsNullOrEmpty(m_strTerminalID)) {
                    objCrDBSetup = objSettings.GetTerminalSettingByID(m_strTerminalID);
                }
                else {
                    Logger.WriteErrorLog("Terminal ID was not supplied");
                    return false;
                }
            }
            catch (ClientSettings.ClientNotAuthorizedException exc)
            {
                Logger.WriteErrorLog(exc.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Sends action 29 (ping) to the device, choosing PCIPP or SERIAL the same way as the menu
        /// requests. It returns true only when the response code is 0.
        /// </summary>
        protected virtual Boolean PingTerminal(ProcessorComm cTCPCom, ClientSettings.CRDBParam objCrDBSetup)
        {
            ProcessorRequestParamCrDB ReqParams =new ProcessorRequestParamCrDB();
            ProcessorResponseParam RespParams = new ProcessorResponseParam();


            ReqParams.Action = "29"; //Action Code PING DEV
            ReqParams.SerialPort = objCrDBSetup.PortNumber.ToString();
            ReqParams.TransTO = GlobalParams.ClientTimeoutFromTimeout(GlobalParams.PAYLSetup.CrDbTransTimeOut).ToString();

            if (objCrDBSetup.DeviceCommType == MiscCommProp.PinPadCommType.PCIPP)
            {
                ReqParams.CompType = objCrDBSetup.TermIP;
            }
            else
            {
                ReqParams.CompType = MiscCommProp.PinPadCommType.SERIAL.ToString().ToUpper();
            }
            // The wait uses the client timeout, not the provider timeout that the menu requests
            // use.
            cTCPCom.SendRequest2(ReqParams.SerializeRequest(), GlobalParams.ClientTimeoutFromTimeout(GlobalParams.PAYLSetup.CrDbTransTimeOut));
            RespParams.DeSerializeXMLResponse(cTCPCom.TransResponse);
            // On success the terminal is marked ON in tblTerminal, so later requests skip the
            // ping. A failed update is ignored and the ping still counts as answered.
            if (RespParams.ResponseCode == (Convert.ToString(0)))
            {
                try
                {
                    DBServer.ExecuteNonQuery("UPDATE tblTerminal SET term_status='ON' WHERE terminal_id='" + (objCrDBSetup.TerminalID ?? "").Replace("'", "''") + "'", null);
                }
                catch { /*EMPTY*/ }

                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Posts an approved payment to the MTD interface as a file exchange and returns true only
        /// when the answer file reports Success. A result that is not approved still posts a zero
        /// payment of type Other, and the invoice is released in every case.
        /// </summary>
        private Boolean ProcessMTDResponse(string strResponse)
        {
            string strResult;
            string strOutXML = "";
            try
            {
                Logger.WriteDebugLog("MTD Response");
                // The file name uses the current interface file number padded to six digits, e.g.
                // 42 gives PTT000042.xml. The counter then advances, so the next helper gets a new
                // name.
                strOutXML = "PTT" + GlobalParams.TABLEPAYSetup.InterfaceFileNum.PadLeft(6, '0') + ".xml";
                GlobalParams.TABLEPAYSetup.IncrementFile();

                strResult = GetXMLTagValue(strResponse, "TransRespCode");
                if (strResult == "0")
                {
                    // ProcessedAmount is in hundredths and is converted to units, e.g. 2350
                    // becomes 23.5.
                    string strAmt = Convert.ToString(Convert.ToDouble(GetXMLTagValue(strResponse, "ProcessedAmount")) / 100.0);
                    string strTip = GetXMLTagValue(strResponse, "TipAmt");

                    string strCardType = GetXMLTagValue(strResponse, "CardCode");
                    // Card codes are normalised: DISC, VISA, AMEX, MASTERCARD and CASH pass
                    // unchanged, M/C becomes MASTERCARD, DEBIT ACCOUNT becomes Debit, and anything
                    // else becomes Other. Matching ignores case, but the original text is kept for
                    // the codes that pass unchanged.
                    switch (strCardType.ToUpper())
                    {
                        case "DISC":
                        case "VISA":
                        case "AMEX":
                        case "MASTERCARD":
                        case "CASH":
                            break;
                        case "M/C":
                            strCardType = "MASTERCARD";
                            break;
                        case "DEBIT ACCOUNT":
                            strCardType = "Debit";
                            break;
                        default:
                            strCardType = "Other";
                            break;

                    }
                    Logger.WriteDebugLog("Send Payment");
                    string strRequest = "<PTTRequest>" +
                                            "<TransactionCode>Payment</TransactionCode>" +
                                            "<DeviceID>" + GlobalParams.TABLEPAYTransSetup.DeviceID + "</DeviceID>" +
                                            "<WaiterNumber>" + GlobalParams.TABLEPAYTransSetup.Cashier + "</WaiterNumber>" +
                                            "<InvoiceNumber>" + GlobalParams.TABLEPAYTransSetup.Invoice + "</InvoiceNumber>" +
                                            "<Payments>" +
                                                "<Payment>" +
                                                    "<PaymentNumber>1</PaymentNumber>" +
                                                    "<PaymentAmount>" + strAmt + "</PaymentAmount>" +
                                                    "<TipsAmount>" + strTip + "</TipsAmount>" +
                                                    "<CardType>" + strCardType + "</CardType>" +
                                                "</Payment>" +
                                            "</Payments>" +
                                        "</PTTRequest>";

                    // The request is written as R plus the file name in the interface folder, and
                    // the answer is expected as A plus the same name.
                    StreamWriter writer = new StreamWriter(GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\R" + strOutXML);
                    writer.WriteLine(strRequest);
                    writer.Close();

                    Logger.WriteDebugLog("Response file: " + GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\A" + strOutXML);
                    DateTime Start = DateTime.Now;
                    // Polls once a second and gives up with false after 30 seconds.
                    while (!File.Exists(GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\A" + strOutXML))
                    {
                        Thread.Sleep(1000);
                        if (DateTime.Now > Start.AddSeconds(30))
                        {
                            Logger.WriteDebugLog("File not found");
                            return false;
                        }
                    }

                    StreamReader reader = new StreamReader(GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\A" + strOutXML);
                    strResponse = reader.ReadToEnd();
                    reader.Close();

                    Logger.WriteDebugLog("Result: " + GetXMLTagValue(strResponse, "Result"));
                    // Only a Result of Success returns true; any other answer falls through to
                    // false.
                    if (GetXMLTagValue(strResponse, "Result") == "Success")
                    {
                        Logger.WriteDebugLog("Success found");
                        return true;
                    }
                }
                else
                {
                    // A transaction that was not approved still sends a payment of 0 with card
                    // type Other, through the same file exchange.
                    Logger.WriteDebugLog("Send Payment");
                    string strRequest = "<PTTRequest>" +
                                            "<TransactionCode>Payment</TransactionCode>" +
                                            "<DeviceID>" + GlobalParams.TABLEPAYTransSetup.DeviceID + "</DeviceID>" +
                                            "<WaiterNumber>" + GlobalParams.TABLEPAYTransSetup.Cashier + "</WaiterNumber>" +
                                            "<InvoiceNumber>" + GlobalParams.TABLEPAYTransSetup.Invoice + "</InvoiceNumber>" +
                                            "<Payments>" +
                                                "<Payment>" +
                                                    "<PaymentNumber>1</PaymentNumber>" +
                                                    "<PaymentAmount>0</PaymentAmount>" +
                                                    "<TipsAmount>0</TipsAmount>" +
                                                    "<CardType>Other</CardType>" +
                                                "</Payment>" +
                                            "</Payments>" +
                                        "</PTTRequest>";

                    StreamWriter writer = new StreamWriter(GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\R" + strOutXML);
                    writer.WriteLine(strRequest);
                    writer.Close();

                    Logger.WriteDebugLog("Response file: " + GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\A" + strOutXML);
                    DateTime Start = DateTime.Now;
                    while (!File.Exists(GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\A" + strOutXML))
                    {
                        Thread.Sleep(1000);
                        if (DateTime.Now > Start.AddSeconds(30))
                        {
                            Logger.WriteDebugLog("File not found");
                            return false;
                        }
                    }

                    StreamReader reader = new StreamReader(GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\A" + strOutXML);
                    strResponse = reader.ReadToEnd();
                    reader.Close();

                    Logger.WriteDebugLog("Result: " + GetXMLTagValue(strResponse, "Result"));
                    if (GetXMLTagValue(strResponse, "Result") == "Success")
                    {
                        Logger.WriteDebugLog("Success found");
                        return true;
                    }
                }
                return false;

            }
            catch (Exception e)
            {
                Logger.WriteDebugLog(e.Message);
                throw (e);
            }
            finally
            {
                // The invoice is released on every exit, including exceptions. This writes a
                // further PTT file under its own number.
                MTDReleaseInvoice(GlobalParams.TABLEPAYTransSetup.Cashier, GlobalParams.TABLEPAYTransSetup.Invoice);
            }
        }

        /// <summary>
        /// Writes an InvoiceRelease request under a new file number to the interface folder, and an
        /// identical copy into its BACKUP subfolder.
        /// </summary>
        private void MTDReleaseInvoice(string strCashier, string strInvoice)
        {
            string strOutXML;
            strOutXML = "PTT" + GlobalParams.TABLEPAYSetup.InterfaceFileNum.PadLeft(6, '0') + ".xml";
            GlobalParams.TABLEPAYSetup.IncrementFile();
            string aRequest;
            aRequest = "<PTTRequest>" +
                            "<TransactionCode>InvoiceRelease</TransactionCode>" +
                            "<DeviceID>" + GlobalParams.TABLEPAYTransSetup.DeviceID + "</DeviceID>" +
                            "<WaiterNumber>" + strCashier + "</WaiterNumber>" +
                            "<InvoiceNumber>" + strInvoice + "</InvoiceNumber>" +
                        "</PTTRequest>";

            StreamWriter writer = new StreamWriter(GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\R" + strOutXML);
            writer.WriteLine(aRequest);
            writer.Close();

            writer = new StreamWriter(GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\BACKUP\\R" + strOutXML);
            writer.WriteLine(aRequest);
            writer.Close();
        }

        /// <summary>
        /// On an approved result, wraps the whole terminal response in a PTTRequest and writes it,
        /// with a BACKUP copy, under a new file number. No answer file is awaited, so true only
        /// means the files were written.
        /// </summary>
        private Boolean ProcessSIMPResponse(string strResponse, Boolean boolSendCancel)
        {
            string strResult;
            string strOutXML = "";
            try
            {
                Logger.WriteDebugLog("Simp Response");
                strOutXML = "PTT" + GlobalParams.TABLEPAYSetup.InterfaceFileNum.PadLeft(6, '0') + ".xml";
                GlobalParams.TABLEPAYSetup.IncrementFile();
                strResult = GetXMLTagValue(strResponse, "TransRespCode");
                if (strResult == "0")
                {
                    string strReq = "<PTTRequest>" + strResponse + "</PTTRequest>";
                    StreamWriter writer = new StreamWriter(GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\R" + strOutXML);
                    writer.WriteLine(strReq);
                    writer.Close();

                    writer = new StreamWriter(GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\BACKUP\\R" + strOutXML);
                    writer.WriteLine(strReq);
                    writer.Close();

                    return true;
                }
                else
                {
                    return false;
                }

            }
            catch (Exception exc)
            {
                Logger.WriteDebugLog(exc.Message);
                throw (exc);
            }
            finally
            {
                // The release runs whenever boolSendCancel is true, whether or not the result was
                // approved, and even after an exception.
                if (boolSendCancel)
                {
                    SIMPReleaseInvoice(GlobalParams.TABLEPAYTransSetup.Cashier, GlobalParams.TABLEPAYTransSetup.Invoice);
                }
            }
        }

        /// <summary>
        /// Writes a CheckCancel request, addressed by server and check number, to the interface
        /// folder and to BACKUP under a new file number.
        /// </summary>
        private void SIMPReleaseInvoice(string strCashier, string strInvoice)
        {
            string strOutXML;
            strOutXML = "PTT" + GlobalParams.TABLEPAYSetup.InterfaceFileNum.PadLeft(6, '0') + ".xml";
            GlobalParams.TABLEPAYSetup.IncrementFile();
            string aRequest;
            aRequest = "<PTTRequest>" +
                            "<TransactionCode>CheckCancel</TransactionCode>" +
                            "<DeviceID>" + GlobalParams.TABLEPAYTransSetup.DeviceID + "</DeviceID>" +
                            "<ServerNumber>" + strCashier + "</ServerNumber>" +
                            "<CheckNumber>" + strInvoice + "</CheckNumber>" +
                        "</PTTRequest>";

            StreamWriter writer = new StreamWriter(GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\R" + strOutXML);
            writer.WriteLine(aRequest);
            writer.Close();

            writer = new StreamWriter(GlobalParams.TABLEPAYSetup.InterfaceFolder + "\\BACKUP\\R" + strOutXML);
            writer.WriteLine(aRequest);
            writer.Close();
        }

        /// <summary>
        /// On an approved result, wraps the terminal response and sends it over TCP without waiting
        /// for a reply. In that mode SendPOSRequest returns false after sending, and a failed
        /// connection also gives false.
        /// </summary>
        private Boolean ProcessSTDResponse(string strResponse, Boolean boolSendCancel)
        {
            string strResult;
            try
            {
                Logger.WriteDebugLog("Standard Response");
                strResult = GetXMLTagValue(strResponse, "TransRespCode");
                if (strResult == "0")
                {
                    string strReq = "<PTTRequest>" + strResponse + "</PTTRequest>";

                    return SendPOSRequest(strReq, out strReq, false);
                }
                else
                {
                    return false;
                }

            }
            catch (Exception exc)
            {
                Logger.WriteDebugLog(exc.Message);
                throw (exc);
            }
            finally
            {
                if (boolSendCancel)
                {
                    STDReleaseInvoice(GlobalParams.TABLEPAYTransSetup.Cashier, GlobalParams.TABLEPAYTransSetup.Invoice);
                }
            }
        }

        /// <summary>
        /// Takes a file number although nothing is written to a file. The CheckCancel request goes
        /// over TCP, and its outcome is discarded.
        /// </summary>
        private void STDReleaseInvoice(string strCashier, string strInvoice)
        {
            string strRet;
            string strOutXML;
            strOutXML = "PTT" + GlobalParams.TABLEPAYSetup.InterfaceFileNum.PadLeft(6, '0') + ".xml";
            GlobalParams.TABLEPAYSetup.IncrementFile();
            string aRequest;
            aRequest = "<PTTRequest>" +
                            "<TransactionCode>CheckCancel</TransactionCode>" +
                            "<DeviceID>" + GlobalParams.TABLEPAYTransSetup.DeviceID + "</DeviceID>" +
                            "<ServerNumber>" + strCashier + "</ServerNumber>" +
                            "<CheckNumber>" + strInvoice + "</CheckNumber>" +
                        "</PTTRequest>";
            SendPOSRequest(aRequest, out strRet, false);
        }

        /// <summary>
        /// Connects to the POS host and port and sends the request. It returns true only when a
        /// reply containing both PTTRequest tags is read.
        /// </summary>
        private Boolean SendPOSRequest(string strRequest, out string strResponse, Boolean boolResponse)
        {
            System.Net.Sockets.TcpClient objTCP;
            byte[] byteRequest;
            // Replies are read in chunks of up to 2048 bytes.
            byte[] byteResponse = new byte[2048];

            strResponse = string.Empty;
            objTCP = new System.Net.Sockets.TcpClient();
            try
            {
                objTCP.Connect(GlobalParams.TABLEPAYSetup.PosIP, GlobalParams.TABLEPAYSetup.PosPort);
                // Sends and receives each wait up to 30 seconds.
                objTCP.SendTimeout = 30000;
                objTCP.ReceiveTimeout = 30000;
                // The request and the reply are both converted with Encoding.Default.
                byteRequest = System.Text.Encoding.Default.GetBytes(strRequest);
                PayLLogger.WriteCommMsg("BeldeTra.TablePayMsgProcess.SendPOSRequest: Sent: " + strRequest, GlobalParams.PAYLSetup.LogPtree, 1);
                objTCP.Client.Send(byteRequest);

                // In reply mode, reading continues until the accumulated text contains both an
                // opening and a closing PTTRequest tag; then the connection is closed and the
                // method returns true.
                if (boolResponse)
                {
                    while (strResponse == string.Empty)
                    {
                        try
                        {
                            // Reads only when data is already waiting; otherwise the loop polls
                            // again.
                            if (objTCP.Client.Available > 0)
                            {
                                do
                                {
                                    int retCnt = objTCP.Client.Receive(byteResponse);
                                    if (retCnt > 0)
                                    {
                                        strResponse += System.Text.Encoding.Default.GetString(byteResponse);
                                    }
                                    if ((strResponse.IndexOf("<PTTRequest>") >= 0) && (strResponse.IndexOf("</PTTRequest>") > 0))
                                    {
                                        PayLLogger.WriteCommMsg("BeldeTra.TablePayMsgProcess.SendPOSRequest: Response: " + strResponse, GlobalParams.PAYLSetup.LogPtree, 1);
                                        objTCP.Close();
                                        return true;
                                    }
                                }
                                while (objTCP.Client.Available > 0);
                            }
                        }
                        catch (System.Net.Sockets.SocketException e)
                        {
                            throw e;
                        }
                    }
                }
                else
                {
                    objTCP.Close();
                }
            }
            catch (Exception exc)
            {
                strResponse = exc.Message;
            }
            return false;
        }
        /// <summary>
        /// Returns the text between the first opening tag and the first closing tag, ignoring case.
        /// Example: "&lt;a&gt;&lt;MenuChoice&gt;Cash&lt;/MenuChoice&gt;" gives start 3 + 10 + 2 =
        /// 15 and closing tag at 19, so 4 characters: Cash. A missing tag, or a closing tag before
        /// the opening one, gives an empty string.
        /// </summary>
        private string GetXMLTagValue(string XMLText, string strTagName)
        {
            int intPos1 = 0;
            int intPos2 = 0;

            intPos1 = XMLText.ToUpper().IndexOf("<" + strTagName.ToUpper() + ">");
            if (intPos1 < 0)
            {
                return string.Empty;
            }


            intPos2 = XMLText.ToUpper().IndexOf("</" + strTagName.ToUpper() + ">");
            if (intPos2 > intPos1)
            {
                return XMLText.Substring((intPos1) + (strTagName.Length) + 2, intPos2 - (intPos1 + strTagName.Length + 2));
            }
            else
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Runs a cash sale on the terminal. It prompts for the amount tendered with action 42,
        /// shows the change or the remaining balance, sets strPayment, then prints a receipt with
        /// action 43. It returns false if the provider, settings, ping or amount entry fails.
        /// </summary>
        internal Boolean CashPayment(dtsRequestRespone.tblRequestRow objReq, ref string strPayment)
        {
            TCPClientReq objTCT = new TCPClientReq();
            ProcessorRequestParamCrDB ReqParams = new ProcessorRequestParamCrDB();
            RenvoliaPlatform Provider;
            ProcessorComm objProcessorComm = new ProcessorComm();
            ClientSettings Settings = new ClientSettings();
            ClientSettings.CRDBParam objCrDBSetup;
            string strReq;

            objCrDBSetup = new ClientSettings.CRDBParam();
            objCrDBSetup = Settings.GetTerminalSettingByID(m_strTerminalID);

            if (!GlobalParams.Platforms.TryGetValue(GlobalParams.TABLEPAYSetup.Provider, out Provider))
            {
                return false;
            }

            GlobalParams.LaunchProviderProcessor(Provider);

            ReqParams.TransTO = GlobalParams.ClientTimeoutFromTimeout(GlobalParams.PAYLSetup.CrDbTransTimeOut).ToString();
            ReqParams.CustomValue.GprsID = objReq.gprs_id;
            ReqParams.CustomValue.TerminalUsageAuthKey = objCrDBSetup.AuthorizedKey1;
            ReqParams.CustomValue.Input.Prompt = "Amount Due: " + string.Format("{0:0.00}", (Convert.ToDouble(objReq.amount) / 100.0));
            ReqParams.CustomValue.Input.Default = Convert.ToString(objReq.amount);
            ReqParams.CustomValue.Input.InputType = "$n";
            ReqParams.CustomValue.Input.Length = "10";
            ReqParams.CustomValue.Input.Mask = "";
            ReqParams.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;

            if (!GetTerminalInfo(ref objCrDBSetup, objReq.register))
            {
                return false;
            }
            if (objCrDBSetup.DeviceCommType == MiscCommProp.PinPadCommType.PCIPP)
            {
                ReqParams.CompType = objCrDBSetup.TermIP;
            }
            else
            {
                ReqParams.CompType = MiscCommProp.PinPadCommType.SERIAL.ToString().ToUpper();
            }
            ReqParams.SerialPort = objCrDBSetup.PortNumber.ToString();

            objProcessorComm.HostIP = "127.0.0.1";
            objProcessorComm.HostPort = Provider.PlatformPort;
            if (objCrDBSetup.Status != "ON")
            {
                if (!PingTerminal(objProcessorComm, objCrDBSetup))
                {
                    return false;
                }
            }


            ReqParams.Action = "42"; //Action Code
            objProcessorComm.SendRequest2(ReqParams.SerializeRequest(), GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
            strReq = GetXMLTagValue(objProcessorComm.TransResponse, "MenuChoice");
            if (strReq == "")
            {
                return false;
            }

            // The entered amount is at least the amount due: the screen shows the change and
            // strPayment is the full amount due. Example: due 2500, entered 3000 shows Change Due:
            // 5.00 and strPayment is 2500.
            if (System.Convert.ToDecimal(strReq) >= System.Convert.ToDecimal(objReq.amount))
            {

                ReqParams.CustomValue.TerminalUsageAuthKey = objCrDBSetup.AuthorizedKey1;
                ReqParams.CustomValue.Input.Prompt = "Amount Due: " + string.Format("{0:0.00}", (Convert.ToDouble(objReq.amount) / 100.0)) + " Amount Paid: " +
                    string.Format("{0:0.00}", System.Convert.ToDecimal(strReq) / 100) + " " + "Change Due: " + string.Format("{0:0.00}", ((System.Convert.ToDecimal(strReq) - Convert.ToDecimal(objReq.amount)) / 100));
                ReqParams.CustomValue.Input.Default = "";
                ReqParams.CustomValue.Input.InputType = "i";
                ReqParams.CustomValue.Input.Length = "";
                ReqParams.CustomValue.Input.Mask = "";
                ReqParams.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;
                objProcessorComm.SendRequest2(ReqParams.SerializeRequest(), GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
                strPayment = Convert.ToString(objReq.amount);
            }
            else // Split Payment
            {
                // Less than the amount due means a split payment, and strPayment becomes the
                // entered amount. Example: due 2500, entered 1000 shows Balance: 15.00 and
                // strPayment is 1000.
                ReqParams.CustomValue.TerminalUsageAuthKey = objCrDBSetup.AuthorizedKey1;
                ReqParams.CustomValue.Input.Prompt = "Amount Due: " + string.Format("{0:0.00}", (Convert.ToDouble(objReq.amount) / 100.0)) + " Amount Paid: " +
                                        string.Format("{0:0.00}", System.Convert.ToDecimal(strReq) / 100) + " " + "Balance: " + string.Format("{0:0.00}", (Convert.ToDecimal(objReq.amount) - System.Convert.ToDecimal(strReq)) / 100);
                ReqParams.CustomValue.Input.Default = "";
                ReqParams.CustomValue.Input.InputType = "i";
                ReqParams.CustomValue.Input.Length = "";
                ReqParams.CustomValue.Input.Mask = "";
                ReqParams.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;
                objProcessorComm.SendRequest2(ReqParams.SerializeRequest(), GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
                strPayment = Convert.ToString(objReq.amount);
                strPayment = strReq;
            }

            // The input fields are cleared so that the action 43 request carries only the receipt.
            ReqParams.CustomValue.TerminalUsageAuthKey = objCrDBSetup.AuthorizedKey1;
            ReqParams.CustomValue.Input.Prompt = "";
            ReqParams.CustomValue.Input.Default = "";
            ReqParams.CustomValue.Input.InputType = "";
            ReqParams.CustomValue.Input.Length = "";
            ReqParams.CustomValue.Input.Mask = "";
            ReqParams.CustomValue.GprsID = objReq.gprs_id;


            ReqParams.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;
            ReqParams.Action = "43"; //Action Code
            if (System.Convert.ToDecimal(strReq) < System.Convert.ToDecimal(objReq.amount))
            {
                // In the receipt markup, company and location names have & replaced by *, which
                // keeps a bare ampersand out of the tagged text. Amounts are hundredths shown in
                // the current culture's currency format. The last line reads Balance when
                // underpaid and Change otherwise.
                ReqParams.CustomValue.Receipt =
                    "<t>" +
                    "<c>" +
                    "<b>" +
                    GlobalParams.PAYLSetup.CompName.Replace("&", "*") +
                    "</b>" +
                    "</c>" +
                    "</t>" +
                    "<lf/><t><c><b>" +
                    GlobalParams.PAYLSetup.LocName.Replace("&", "*") +
                    "</b></c></t>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<t><c><b>CASH SALE</b></c></t>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<t>Term ID: " + objReq.terminal_no + "</t>" +
                    "<lf/>" +
                    "<t>REF: " + objReq.req_trans_id + "</t>" +
                    "<lf/>" +
                    "<t>" + System.DateTime.Now.ToString("MM/dd/yy") + "</t>" +
                    "<t>" + System.DateTime.Now.ToString("HH:mm:ss") + "</t>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<t><b>Amount Due</b></t>" +
                    "<t><b>" + (System.Convert.ToDecimal(objReq.amount) / 100).ToString("c") + "</b></t>" +
                    "<lf/>" +
                    "<t><b>Amount Paid</b></t>" +
                    "<t><b>" + (System.Convert.ToDecimal(strReq) / 100).ToString("c") + "</b></t>" +
                    "<lf/>" +
                    "<t><b>Balance</b></t>" +
                    "<t><b>" + (System.Convert.ToDecimal(Convert.ToDecimal(objReq.amount) - System.Convert.ToDecimal(strReq)) / 100).ToString("c") + "</b></t>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<t><c>Thank you</c></t>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<lf/>";
            }
            else
            {
                ReqParams.CustomValue.Receipt =
                    "<t>" +
                    "<c>" +
                    "<b>" +
                    GlobalParams.PAYLSetup.CompName.Replace("&", "*") +
                    "</b>" +
                    "</c>" +
                    "</t>" +
                    "<lf/><t><c><b>" +
                    GlobalParams.PAYLSetup.LocName.Replace("&", "*") +
                    "</b></c></t>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<t><c><b>CASH SALE</b></c></t>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<t>Term ID: " + objReq.terminal_no + "</t>" +
                    "<lf/>" +
                    "<t>REF: " + objReq.req_trans_id + "</t>" +
                    "<lf/>" +
                    "<t>" + System.DateTime.Now.ToString("MM/dd/yy") + "</t>" +
                    "<t>" + System.DateTime.Now.ToString("HH:mm:ss") + "</t>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<t><b>Amount Due</b></t>" +
                    "<t><b>" + (System.Convert.ToDecimal(objReq.amount) / 100).ToString("c") + "</b></t>" +
                    "<lf/>" +
                    "<t><b>Amount Paid</b></t>" +
                    "<t><b>" + (System.Convert.ToDecimal(strReq) / 100).ToString("c") + "</b></t>" +
                    "<lf/>" +
                    "<t><b>Change</b></t>" +
                    "<t><b>" + (Convert.ToDecimal(System.Convert.ToDecimal(strReq) - Convert.ToDecimal(objReq.amount)) / 100).ToString("c") + "</b></t>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<t><c>Thank you</c></t>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<lf/>" +
                    "<lf/>";
            }
            objProcessorComm.SendRequest2(ReqParams.SerializeRequest(), GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));

            // Returns true once the receipt request is sent; the reply to that request is not
            // checked.
            return true;
        }

        /// <summary>
        /// Applies an approved terminal payment to the Brivivo host as a secure POSRequest. It
        /// returns true only when the host answers with res 1 and echoes the same message ID. Any
        /// exception is logged and rethrown.
        /// </summary>
        private Boolean ProcessBrivivoResponse(string strResponse)
        {
            string strResult;
            string strAmt;
            Brivivo.POSRequest objRequest = new Brivivo.POSRequest();
            ZenbeVia.MsgClient objMC = new ZenbeVia.MsgClient(GlobalParams.TABLEPAYSetup.PosIP, GlobalParams.TABLEPAYSetup.PosPort);
            uint uID = 0;

            try
            {
                Logger.WriteDebugLog("BRIVIVO Response");


                // Unlike the PTT helpers, this one advances the counter first and uses the new
                // value as the message ID, which the response must echo back.
                GlobalParams.TABLEPAYSetup.IncrementFile();
                uID = uint.Parse(GlobalParams.TABLEPAYSetup.InterfaceFileNum);

                strResult = GetXMLTagValue(strResponse, "TransRespCode");
                Logger.WriteDebugLog("1");
                if (strResult == "0")
                {
                    objRequest.POSDefaultInfo = new Brivivo.POSRequestPOSDefaultInfo();
                    objRequest.Ident = new Brivivo.TrnIdent();
                    objRequest.Payment = new Brivivo.POSRequestPayment();
                    objRequest.Auth = new Brivivo.POSRequestAuth();


                    objRequest.Ident.id = uID;
                    objRequest.Ident.termserialno = m_strTerminalID;
                    objRequest.Ident.ttype = "46";
                    objRequest.POSDefaultInfo.server = m_strCashier;
                    // The table and check fields must be numeric, because uint.Parse throws
                    // otherwise and the exception is logged and rethrown.
                    objRequest.POSDefaultInfo.table = uint.Parse(m_strTableNo);
                    objRequest.POSDefaultInfo.check = uint.Parse(m_strCheckNo);

                    objRequest.Payment.edc = 0;
                    // ProcessedAmount is passed on as sent, in hundredths. An empty tip becomes 0.
                    objRequest.Payment.pamt = long.Parse(GetXMLTagValue(strResponse, "ProcessedAmount"));

                    strAmt = GetXMLTagValue(strResponse, "TipAmt");
                    if (strAmt.Trim() == "") {
                        strAmt = "0";
                    }
                    objRequest.Payment.tamt = long.Parse(double.Parse(strAmt).ToString());
                    objRequest.Payment.acct = GetXMLTagValue(strResponse, "CardNo");
                    objRequest.Payment.exp = GetXMLTagValue(strResponse, "CardExpDate");
                    objRequest.Auth.auth = GetXMLTagValue(strResponse, "ProviderTransID");

                    Logger.WriteDebugLog("PAMT: " + objRequest.Payment.pamt);
                    // Card codes are mapped to numeric card types, ignoring case; CASH and any
                    // unknown code both give 7, and both gift card codes give 9.
                    switch (GetXMLTagValue(strResponse, "CardCode").ToUpper())
                    {
                        case "DEBIT ACCOUNT":
                            objRequest.Payment.cardType = "0";
                            break;
                        case "M/C":
                            objRequest.Payment.cardType = "1";
                            break;
                        case "VISA":
                            objRequest.Payment.cardType = "2";
                            break;
                        case "DINERS":
                            objRequest.Payment.cardType = "3";
                            break;
                        case "DISC":
                            objRequest.Payment.cardType = "4";
                            break;
                        case "AMEX":
                            objRequest.Payment.cardType = "5";
                            break;
                        case "JCB":
                            objRequest.Payment.cardType = "6";
                            break;
                        case "GIVEXGC":
                        case "PTREEGC":
                            objRequest.Payment.cardType = "9";
                            break;
                        case "CASH":
                            objRequest.Payment.cardType = "7";
                            break;
                        default:
                            objRequest.Payment.cardType = "7";
                            break;
                    }
                    Logger.WriteDebugLog("7");
                    strResponse = Brivivo.MsgUtility.Serialize<Brivivo.POSRequest>(objRequest);
                    Logger.WriteDebugLog("Applying Brivivo payment " + strResponse);
                    // Sent with ASCII encoding and a 30-second timeout, with the reply framed by
                    // POSResponse tags. A failed send logs whatever reply text there is.
                    if (!objMC.SendSecureRequest(strResponse, System.Text.Encoding.ASCII, 30000, true, "<POSResponse>", "</POSResponse>", System.Security.Authentication.SslProtocols.Ssl3))
                    {
                        Logger.WriteDebugLog(objMC.TransResponse);
                        return false;
                    }

                    if (string.IsNullOrEmpty(objMC.TransResponse))
                    {
                        Logger.WriteDebugLog("No response received");
                        return false;
                    }

                    Brivivo.POSResponse objResponseOut;
                    objResponseOut = Brivivo.MsgUtility.DeSerialize<Brivivo.POSResponse>(objMC.TransResponse);
                    if (objResponseOut == null)
                    {
                        Logger.WriteErrorLog("Failed applying charge information. No response from restaurant host application");
                        return false;
                    }
                    // A payment counts as applied only when res is 1 and the echoed ID equals uID.
                    // A result from the terminal that is not approved returns false without
                    // contacting the host.
                    if (objResponseOut.POSDefaultInfo.res != 1)
                    {
                        if (string.IsNullOrEmpty(objResponseOut.POSDefaultInfo.rtext))
                            Logger.WriteErrorLog("Failed applying charge information. No detail response present");
                        else
                            Logger.WriteErrorLog("Failed applying charge information. " + objResponseOut.POSDefaultInfo.rtext);
                        return false;
                    }
                    else if (uID != objResponseOut.Ident.id)
                    {
                        Logger.WriteErrorLog("Response ID not match");
                        return false;
                    }
                    else
                    {
                        return objResponseOut.POSDefaultInfo.res == 1;
                    }

                }
                Logger.WriteDebugLog("Received unsuccessful transaction response from terminal - " + strResult);
                return false;
            }
            catch (Exception exc)
            {
                Logger.WriteDebugLog(exc.Message);
                throw (exc);
            }
        }
    }
}
