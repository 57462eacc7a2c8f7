/*
 * Builds the customer and merchant receipt texts for transactions whose processing failed, and
 * stores them on the first response row. Labels come from the receipt-text table in two languages:
 * the merchant setup language for the merchant copy and the customer's language for the customer
 * copy. A built-in English row is added when the table has no row for a language. For each entry
 * in m_FailedResponses the method appends one block of lines to both copies. It reads the first
 * request and response rows (m_Request[0], m_Response[0]) and may look up the voided transaction
 * through RetrieveOriginalActionType.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using ZenbeVia;
using static BeldeTra.ClientSettings;
using PayLTool;
using System.Linq.Expressions;

namespace BeldeTra
{
    internal partial class CrDbMsgProcess : IProcessorTrans
    {

        /// <summary>
        /// Opens a database connection, loads the two label tables, then walks m_FailedResponses
        /// and appends lines to two strings, CustReceipt and MerchReceipt. Each line is formatted
        /// by MyTool.FormatString with the same first argument of 38 and ends with CRLF. At the end
        /// of each iteration the strings are written to recpt_customer and recpt_merchant, subject
        /// to the check on existing text below. Any exception is logged and swallowed, so the
        /// caller gets no signal and the response rows keep whatever was written before the
        /// failure.
        /// </summary>
        protected internal void BuildFailedResponseReceipt(CRDBParam objCrDBSetup)
        {
            // Held outside the try block so the finally block can close and dispose it even when
            // Open or a later step throws.
            SqlConnection MyDBCnn = null;
            // One adapter fills two tables: ReceiptsText holds merchant-language labels and
            // ReceiptsTextCust holds customer-language labels. Both are read through row [0]
            // further down.
            dtsOtherSettingsTableAdapters.tblReceiptTextTableAdapter adapter = new dtsOtherSettingsTableAdapters.tblReceiptTextTableAdapter();
            dtsOtherSettings.tblReceiptTextDataTable ReceiptsText = new dtsOtherSettings.tblReceiptTextDataTable();
            dtsOtherSettings.tblReceiptTextDataTable ReceiptsTextCust = new dtsOtherSettings.tblReceiptTextDataTable();
            Tools MyTool = new Tools();
            // These strings are declared outside the loop and are never reset inside it, so each
            // iteration appends to the text built by earlier iterations.
            string CustReceipt = "";
            string MerchReceipt = "";
            string strTemp;
            string strAccount;
            // Set from ProcessAmt at the start of the amount section and then reduced by surcharge
            // and tip. It is compared with the original amount to decide how the amount lines are
            // printed.
            decimal decTotal = 0;

            try
            {
                //Open SQL Server connection
                MyDBCnn = DBServer.DBCnn;
                // Open must succeed before the adapter runs. If it throws, control goes straight
                // to the catch and no receipt is written.
                MyDBCnn.Open();

                adapter.Connection = MyDBCnn;
                // Merchant labels are keyed by the fixed "CRDB" identifier and the configured
                // setup language.
                adapter.Fill(ReceiptsText, "CRDB", GlobalParams.PAYLSetup.LangCode);

                // A null or empty customer language is replaced by the setup language, and the
                // value is written back into the response row. Other code that later reads
                // cust_lang sees the resolved value.
                if (m_Response[0].Iscust_langNull())
                {
                    m_Response[0].cust_lang = GlobalParams.PAYLSetup.LangCode;
                }
                else
                {
                    if (String.IsNullOrEmpty(m_Response[0].cust_lang))
                    {
                        m_Response[0].cust_lang = GlobalParams.PAYLSetup.LangCode;
                    }
                }

                // Loads customer labels for the resolved language. When the customer language
                // equals the setup language, this table holds the same labels as the merchant one.
                adapter.Fill(ReceiptsTextCust, "CRDB", m_Response[0].cust_lang);

                // Lets GetTerminalInfo fill in the terminal when the setup has none. The value is
                // passed by ref, so any change it makes is seen by the terminal checks further
                // down.
                if (String.IsNullOrEmpty(objCrDBSetup.TerminalID))
                {
                    GetTerminalInfo(ref objCrDBSetup);
                }

                // Every later access reads ReceiptsText[0]. When the fill finds no row for the
                // language, this built-in English row is added so that index 0 exists. Its values
                // are passed by position and must follow the column order the generated
                // AddtblReceiptTextRow method expects.
                if (ReceiptsText.Count == 0) ReceiptsText.AddtblReceiptTextRow("CRDB", "ENG", "Merchant#", "Log#", "Reg#", "Term#", "Card#", "Auth#", "Total:", "Inv#", "Link#", "Customer Copy", "Merchant Copy", "PURCHASE",
                    "REFUND", "VOID", "Tip Amt:", "*** APPROVED ***", null, null, null, null, null, null, null, null, null,
                    "Tran#", "Trace:", "SAVING", "CHEQUING", "DEFAULT", "Chip", "Swiped", "Proximity", "Manual", "Manual", "Other",
                    null, "AID:", "TVR:", "TSI:", "DUPLICATE", "Exp Date", "Card Type", "Name: ", "AIP", "CVMR", "ATC", "PS", "UP#", "IAD", "IAC", "DN=", "DF=", "OL=", "Signature", null, "Account", "TRANSACTION RECORD",
                    "TTQ", "CTQ", "PURCHASE CORRECTION", "RETURN CORRECTION", "DEMO MODE", "SEQ:", "Cashier:", "TIP ADJUSTMENT", "ORIGINAL PURCHASE", "Ref:",
                    "CREDIT CARD", "DEBIT CARD", "", "", "", "", "", "Tip:", "CASH", "Batch:",
                    "Declined", "CVD Resp ", "TC:", "TCD:", "", "", "", "Donation:",
                    "Bank Resp:");

                // Same guarantee for the customer-language table, so ReceiptsTextCust[0] always
                // has a row.
                if (ReceiptsTextCust.Count == 0) ReceiptsTextCust.AddtblReceiptTextRow("CRDB", "ENG", "Merchant#", "Log#", "Reg#", "Term#", "Card#", "Auth#", "Total:", "Inv#", "Link#", "Customer Copy", "Merchant Copy", "PURCHASE",
                    "REFUND", "VOID", "Tip Amt:", null, null, null, null, null, null, null, null, null, null, null,
                    "Trace:", "SAVING", "CHEQUING", "DEFAULT", "Chip", "Swiped", "Proximity", "Manual", "Manual", "Other",
                    null, "AID:", "TVR:", "TSI:", "DUPLICATE", "Exp Date", "Card Type", "Name: ", "AIP", "CVMR", "ATC", "PS", "UP#", "IAD", "IAC", "DN=", "DF=", "OL=", "Signature", null, "Account", "TRANSACTION RECORD",
                    "TTQ", "CTQ", "PURCHASE CORRECTION", "RETURN CORRECTION", "DEMO MODE", "SEQ:", "Cashier:", "TIP ADJUSTMENT", "ORIGINAL PURCHASE", "Ref:",
                    "CREDIT CARD", "DEBIT CARD", "", "", "", "", "", "Tip:", "CASH", "Batch:",
                    "Declined", "CVD Resp ", "TC:", "TCD:", "", "", "", "Donation:",
                    "Bank Resp:");

                // Each failed response produces one full block: header, identifiers, transaction
                // type, date, card, EMV data, amounts, status and a copy label.
                foreach (ProcessorFailedResponseParam response in m_FailedResponses)
                {
                    // The header line is skipped when the trans_header column is DBNull.
                    if (!ReceiptsTextCust[0].Istrans_headerNull())
                    {
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].trans_header, 3) + "\r\n";
                        MerchReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].trans_header, 3) + "\r\n";
                    }

                    // Pipe characters in the response header become line breaks. For example,
                    // "Store|Main St" prints as two lines, and both copies receive the same text.
                    if (!String.IsNullOrEmpty(response.Header))
                    {
                        strTemp = response.Header.Replace("|", "\r\n");
                        MerchReceipt += strTemp + "\r\n";
                        CustReceipt += strTemp + "\r\n";
                    }

                    // The demo line uses each copy's own label table.
                    if (response.Demo)
                    {
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].Demo, 3) + "\r\n";
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].Demo, 3) + "\r\n";
                    }

                    // Merchant ID priority is the response value first, then
                    // GlobalParams.DefaultCRDBMerchantID. If both are empty, no merchant line is
                    // printed.
                    if (!String.IsNullOrEmpty(response.MerchID))
                    {
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].merc + " " + response.MerchID, 1) + "\r\n";
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].merc + " " + response.MerchID, 1) + "\r\n";
                    }
                    else if (!String.IsNullOrEmpty(GlobalParams.DefaultCRDBMerchantID))
                    {
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].merc + " " + GlobalParams.DefaultCRDBMerchantID, 1) + "\r\n";
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].merc + " " + GlobalParams.DefaultCRDBMerchantID, 1) + "\r\n";
                    }

                    if (!String.IsNullOrEmpty(response.TermID))
                    {
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].term + " " + response.TermID, 1) + "\r\n";
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].term + " " + response.TermID, 1) + "\r\n";
                    }

                    // Builds one line for the customer copy from fixed-width pieces. PadRight
                    // widens but never truncates. For example, a location label "Log#" with
                    // location "5" gives "Log#5" plus five spaces, which makes 10 characters. The
                    // third piece comes from the first available source: the response's
                    // ReqTransID, the request's req_trans_id, or the terminal ID when the setup is
                    // not single-terminal. If none applies, the line has only location and
                    // register.
                    strTemp = (ReceiptsTextCust[0].loc + GlobalParams.PAYLSetup.Loc).PadRight(10, ' ') + (ReceiptsTextCust[0].reg + m_Response[0].register).PadRight(10, ' ');
                    if (!String.IsNullOrEmpty(response.ReqTransID)) strTemp += (ReceiptsTextCust[0].future_10 + response.ReqTransID).PadRight(17);
                    else if (!m_Request[0].Isreq_trans_idNull())
                    {
                        strTemp += (ReceiptsTextCust[0].future_10 + m_Request[0].req_trans_id).PadRight(17);
                    }
                    else if (!String.IsNullOrEmpty(objCrDBSetup.TerminalID) && !objCrDBSetup.SingleTerm) strTemp += (ReceiptsTextCust[0].term + objCrDBSetup.TerminalID).PadRight(17);

                    CustReceipt += MyTool.FormatString(38, strTemp, 1) + "\r\n";


                    // The cashier line is written without FormatString and is skipped when the
                    // request has no cashier.
                    if (!m_Request[0].IscashierNull())
                    {
                        CustReceipt += ReceiptsTextCust[0].cashier + " " + m_Request[0].cashier + "\r\n";
                    }


                    // Same three-piece line as the customer copy, but built from merchant-language
                    // labels.
                    strTemp = (ReceiptsText[0].loc + GlobalParams.PAYLSetup.Loc).PadRight(10, ' ') + (ReceiptsText[0].reg + m_Response[0].register).PadRight(10, ' ');
                    if (!String.IsNullOrEmpty(response.ReqTransID)) strTemp += (ReceiptsText[0].future_10 + response.ReqTransID).PadRight(17);
                    else if (!m_Request[0].Isreq_trans_idNull())
                    {
                        strTemp += (ReceiptsText[0].future_10 + m_Request[0].req_trans_id).PadRight(17);
                    }
                    else if (!String.IsNullOrEmpty(objCrDBSetup.TerminalID) && !objCrDBSetup.SingleTerm) strTemp += (ReceiptsText[0].term + objCrDBSetup.TerminalID).PadRight(17);

                    MerchReceipt += MyTool.FormatString(38, strTemp, 1) + "\r\n";

                    if (!m_Request[0].IscashierNull())
                    {
                        MerchReceipt += ReceiptsText[0].cashier + " " + m_Request[0].cashier + "\r\n";
                    }

                    // Only the customer copy gets this extra terminal line. It is added when a
                    // terminal ID exists, the setup is not single-terminal, and the first response
                    // row has a req_trans_id.
                    if (!String.IsNullOrEmpty(objCrDBSetup.TerminalID) && !objCrDBSetup.SingleTerm && !m_Response[0].Isreq_trans_idNull())
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].term + " " + objCrDBSetup.TerminalID, 1) + "\r\n";

                    // Action types "10", "11" and "12" all print the refund label. "30" prints a
                    // void label chosen from the original transaction. Any other value prints the
                    // sale label.
                    switch (m_Request[0].action_type)
                    {
                        case "10":
                        case "12":
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].refund, 1) + "\r\n";
                            CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].refund, 1) + "\r\n";
                            break;
                        case "11":
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].refund, 1) + "\r\n";
                            CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].refund, 1) + "\r\n";
                            break;
                        case "30":
                            // For "30", the original action type decides between void-refund and
                            // void-purchase. The lookup returns "00" when nothing is found, which
                            // falls into the void-purchase branch.
                            strTemp = RetrieveOriginalActionType();
                            if (strTemp == "10" || strTemp == "12" || strTemp == "11")
                            {
                                MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].void_refund, 1) + "\r\n";
                                CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].void_refund, 1) + "\r\n";
                            }
                            else
                            {
                                MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].void_purchase, 1) + "\r\n";
                                CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].void_purchase, 1) + "\r\n";
                            }
                            break;
                        default:
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].sale, 1) + "\r\n";
                            CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].sale, 1) + "\r\n";
                            break;
                    }

                    string strDateReceipt;
                    string strTimeReceipt;
                    // ParseDate turns the response date and time into display strings, with the
                    // first response row's payl_trn_time passed as an extra input. Date and time
                    // go on one line.
                    ParseDate(response.TransDate, response.TransTime, m_Response[0].payl_trn_time, out strDateReceipt, out strTimeReceipt);
                    MerchReceipt += MyTool.FormatString(38, strDateReceipt, strTimeReceipt, "") + "\r\n";
                    CustReceipt += MyTool.FormatString(38, strDateReceipt, strTimeReceipt, "") + "\r\n";

                    // With a host entry code, the code is printed beside the masked number.
                    // Without one, the masked number stands alone.
                    if (!String.IsNullOrEmpty(response.CardNo))
                    {
                        if (!String.IsNullOrEmpty(response.HostCardEntryCode))
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].card_no + " " + response.CardNo.Substring(response.CardNo.Length - 4).PadLeft(response.CardNo.Length, 'X'), response.HostCardEntryCode, "") + "\r\n";
                            // Both copies keep only the last 4 digits and pad with X to the
                            // full length. Example: a 16-digit number shows 12 X's followed by
                            // its last 4 digits. Substring throws if CardNo has fewer than 4
                            // characters, and the catch then ends receipt building.
                            CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].card_no + " " + response.CardNo.Substring(response.CardNo.Length - 4).PadLeft(response.CardNo.Length, 'X'),
                                                                    response.HostCardEntryCode, "") + "\r\n";
                        }
                        else
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].card_no + " " + response.CardNo.Substring(response.CardNo.Length - 4).PadLeft(response.CardNo.Length, 'X'), 1) + "\r\n";
                            CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].card_no + " " + response.CardNo.Substring(response.CardNo.Length - 4).PadLeft(response.CardNo.Length, 'X'), 1)
                                            + "\r\n";
                        }
                    }

                    // Cleared first so that a missing entry mode adds no line and leaves no value
                    // from the previous step.
                    strTemp = String.Empty;
                    if (!String.IsNullOrEmpty(response.CardEntryMode))
                    {
                        // The one-letter codes S, I, M, C, N and O pick a label. Any other code
                        // prints the first response row's card_entry_mode as-is, not this failed
                        // response's code.
                        switch (response.CardEntryMode)
                        {
                            case "S":
                                strTemp = ReceiptsText[0].entry_swipe;
                                break;
                            case "I":
                                strTemp = ReceiptsText[0].entry_chip;
                                break;
                            case "M":
                                strTemp = ReceiptsText[0].entry_manual;
                                break;
                            case "C":
                                strTemp = ReceiptsText[0].entry_tap;
                                break;
                            case "N":
                                strTemp = ReceiptsText[0].entry_not_present;
                                break;
                            case "O":
                                strTemp = ReceiptsText[0].entry_other;
                                break;
                            default:
                                strTemp = m_Response[0].card_entry_mode;
                                break;
                        }
                        MerchReceipt += MyTool.FormatString(38, strTemp, 1) + "\r\n";

                        // The same mapping is repeated with customer-language labels, so each copy
                        // shows the entry mode in its own language.
                        switch (response.CardEntryMode)
                        {
                            case "S":
                                strTemp = ReceiptsTextCust[0].entry_swipe;
                                break;
                            case "I":
                                strTemp = ReceiptsTextCust[0].entry_chip;
                                break;
                            case "M":
                                strTemp = ReceiptsTextCust[0].entry_manual;
                                break;
                            case "C":
                                strTemp = ReceiptsTextCust[0].entry_tap;
                                break;
                            case "N":
                                strTemp = ReceiptsTextCust[0].entry_not_present;
                                break;
                            case "O":
                                strTemp = ReceiptsTextCust[0].entry_other;
                                break;
                            default:
                                strTemp = m_Response[0].card_entry_mode;
                                break;
                        }
                        CustReceipt += MyTool.FormatString(38, strTemp, 1) + "\r\n";
                    }

                    // The card type text comes from the first non-empty of HostCardType,
                    // CustCardDesc and CardCode. CardCode is used even when empty, which then
                    // means no card type is shown.
                    strTemp = String.Empty;
                    if (!String.IsNullOrEmpty(response.HostCardType))
                    {
                        strTemp = response.HostCardType;
                    }
                    else if (!String.IsNullOrEmpty(response.CustCardDesc))
                        strTemp = response.CustCardDesc;
                    else
                    {
                        strTemp = response.CardCode;
                    }

                    // Expiry is split after the second character. For example, "1225" prints as
                    // "12/25". When a card type is present it shares the line. A value shorter
                    // than 2 characters makes Substring throw, which ends receipt building through
                    // the catch.
                    if (!String.IsNullOrEmpty(response.CardExpDt))
                    {
                        if (string.IsNullOrEmpty(strTemp))
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].exp_date + " " + response.CardExpDt.Substring(0, 2) + "/" + response.CardExpDt.Substring(2), 1) + "\r\n";
                            CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].exp_date + " " + response.CardExpDt.Substring(0, 2) + "/" + response.CardExpDt.Substring(2), 1) + "\r\n";
                        }
                        else
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].exp_date + " " + response.CardExpDt.Substring(0, 2) + "/" + response.CardExpDt.Substring(2), ReceiptsText[0].card_type + " " + strTemp, "") + "\r\n";
                            CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].exp_date + " " + response.CardExpDt.Substring(0, 2) + "/" + response.CardExpDt.Substring(2), ReceiptsTextCust[0].card_type + " " + strTemp, "") + "\r\n";
                        }
                    }
                    else if (!String.IsNullOrEmpty(response.Account))
                    {
                        // Used only when there is no expiry. Account "0", "1" and "2" map to the
                        // default, savings and chequing labels. Any other value leaves the account
                        // name empty but still prints the account label.
                        strAccount = "";
                        switch (response.Account)
                        {
                            case "0":
                                strAccount = ReceiptsText[0].acct_default;
                                break;
                            case "1":
                                strAccount = ReceiptsText[0].acct_sav;
                                break;
                            case "2":
                                strAccount = ReceiptsText[0].acct_cheq;
                                break;
                        }
                        if (String.IsNullOrEmpty(strTemp))
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].account + " " + strAccount, 1) + "\r\n";
                        }
                        else
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].account + " " + strAccount, ReceiptsText[0].card_type + " " + strTemp, "") + "\r\n";
                        }
                        strAccount = "";
                        switch (response.Account)
                        {
                            case "0":
                                strAccount = ReceiptsTextCust[0].acct_default;
                                break;
                            case "1":
                                strAccount = ReceiptsTextCust[0].acct_sav;
                                break;
                            case "2":
                                strAccount = ReceiptsTextCust[0].acct_cheq;
                                break;
                        }
                        if (String.IsNullOrEmpty(strTemp))
                        {
                            CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].account + " " + strAccount, 1) + "\r\n";
                        }
                        else
                        {
                            CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].account + " " + strAccount, ReceiptsTextCust[0].card_type + " " + strTemp, "") + "\r\n";
                        }
                    }
                    else if (!String.IsNullOrEmpty(strTemp))
                    {
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].card_type + " " + strTemp, 2) + "\r\n";
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].card_type + " " + strTemp, 2) + "\r\n";
                    }

                    // The AID and the application label share a line when both exist. When only
                    // one exists, it is printed alone. These lines go to both copies.
                    if (!String.IsNullOrEmpty(response.EmvAid))
                    {
                        if (!String.IsNullOrEmpty(response.EMVAppLabel))
                        {
                            MerchReceipt += MyTool.FormatString(38, response.EmvAid, response.EMVAppLabel, "") + "\r\n";
                            CustReceipt += MyTool.FormatString(38, response.EmvAid, response.EMVAppLabel, "") + "\r\n";
                        }
                        else
                        {
                            MerchReceipt += MyTool.FormatString(38, response.EmvAid, 1) + "\r\n";
                            CustReceipt += MyTool.FormatString(38, response.EmvAid, 1) + "\r\n";
                        }
                    }
                    else if (!String.IsNullOrEmpty(response.EMVAppLabel))
                    {
                        MerchReceipt += MyTool.FormatString(38, response.EMVAppLabel, 2) + "\r\n";
                        CustReceipt += MyTool.FormatString(38, response.EMVAppLabel, 2) + "\r\n";
                    }


                    // Trace number line, printed on both copies when present.
                    if (!String.IsNullOrEmpty(response.Trace))
                    {
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].trace + " " + response.Trace, 1) + "\r\n";
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].trace + " " + response.Trace, 1) + "\r\n";
                    }

                    // With an invoice number, the invoice and MessageIdentifier share a line.
                    // Without one, MessageIdentifier is printed alone under the payl_no label.
                    if (!String.IsNullOrEmpty(response.InvoiceNo))
                    {
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].inv_no + " " + response.InvoiceNo, ReceiptsText[0].payl_no + " " + response.MessageIdentifier, "") + "\r\n";
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].inv_no + " " + response.InvoiceNo, ReceiptsTextCust[0].payl_no + " " + response.MessageIdentifier, "") + "\r\n";
                    }
                    else
                    {
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].payl_no + " " + response.MessageIdentifier, 2) + "\r\n";
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].payl_no + " " + response.MessageIdentifier, 2) + "\r\n";
                    }

                    // DebitRRN is printed under the future_6 label.
                    if (!String.IsNullOrEmpty(response.DebitRRN))
                    {
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].future_6 + " " + response.DebitRRN, 2) + "\r\n";
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].future_6 + " " + response.DebitRRN, 2) + "\r\n";
                    }

                    // From here to the amount section, the EMV detail lines (TVR/TSI, TTQ/CTQ,
                    // cryptogram, AIP/CVMR, ATC/PS/UPD, IAD, IAC) go to the merchant copy only.
                    // The customer copy receives none of them.
                    if (!String.IsNullOrEmpty(response.EmvTvr))
                    {
                        if (!String.IsNullOrEmpty(response.EmvTsi))
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].EMV_tvr + " " + response.EmvTvr, ReceiptsText[0].EMV_tsi + " " + response.EmvTsi, "") + "\r\n";
                        }
                        else
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].EMV_tvr + " " + response.EmvTvr, 1) + "\r\n";
                        }
                    }
                    else
                    {
                        if (!String.IsNullOrEmpty(response.EmvTsi))
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].EMV_tsi + " " + response.EmvTsi, 2) + "\r\n";
                        }
                    }

                    // When CTQ is paired with TTQ, the CTQ value is printed without its emv_ctq
                    // label.
                    if (!String.IsNullOrEmpty(response.EMVRFIDTTQ))
                    {
                        if (!String.IsNullOrEmpty(response.EmvRFIDCTQ))
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].emv_ttq + " " + response.EMVRFIDTTQ, response.EmvRFIDCTQ, "") + "\r\n";
                        }
                        else
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].emv_ttq + " " + response.EMVRFIDTTQ, 1) + "\r\n";
                        }
                    }
                    else
                    {
                        if (!String.IsNullOrEmpty(response.EmvRFIDCTQ))
                        {
                            MerchReceipt += MyTool.FormatString(38, response.EmvRFIDCTQ, 2) + "\r\n";
                        }
                    }

                    // The cryptogram line needs both the type and the value. If either is empty,
                    // nothing is printed.
                    if (!String.IsNullOrEmpty(response.EMVAc) && !String.IsNullOrEmpty(response.EMVAcType))
                    {
                        MerchReceipt += MyTool.FormatString(38, response.EMVAcType + " " + response.EMVAc, 1) + "\r\n";
                    }

                    if (!String.IsNullOrEmpty(response.EMVAIP))
                    {
                        if (!String.IsNullOrEmpty(response.EMVCMVR))
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].emv_aip + " " + response.EMVAIP, ReceiptsText[0].emv_cmvr + " " + response.EMVCMVR, "") + "\r\n";
                        }
                        else
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].emv_aip + " " + response.EMVAIP, 1) + "\r\n";
                        }
                    }
                    else
                    {
                        if (!String.IsNullOrEmpty(response.EMVCMVR))
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].emv_cmvr + " " + response.EMVCMVR, 2) + "\r\n";
                        }
                    }

                    // This block runs when any of ATC, PS or UPD is present.
                    if (!(String.IsNullOrEmpty(response.EMVATC) && String.IsNullOrEmpty(response.EMVPS)) || !String.IsNullOrEmpty(response.EMVUPD))
                    {
                        strTemp = String.Empty;
                        if (!String.IsNullOrEmpty(response.EMVATC))
                        {
                            strTemp += ReceiptsText[0].emv_atc + " " + response.EMVATC;
                        }
                        if (!String.IsNullOrEmpty(response.EMVPS))
                        {
                            // ATC and PS are joined by three spaces. For example, ATC "001A" and
                            // PS "01" give "<atc label> 001A   <ps label> 01". UPD then goes
                            // beside that text, or alone if it is empty.
                            if (strTemp != string.Empty) strTemp += "   ";
                            strTemp += ReceiptsText[0].emv_ps + " " + response.EMVPS;
                        }

                        if (!String.IsNullOrEmpty(response.EMVUPD))
                        {
                            if (strTemp == string.Empty)
                                MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].emv_upd + " " + response.EMVUPD, 2) + "\r\n";
                            else
                                MerchReceipt += MyTool.FormatString(38, strTemp, ReceiptsText[0].emv_upd + " " + response.EMVUPD, "") + "\r\n";
                        }
                        else
                        {
                            MerchReceipt += MyTool.FormatString(38, strTemp, 1) + "\r\n";
                        }
                    }
                    if (!String.IsNullOrEmpty(response.EMVIAD))
                    {
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].emv_iad + " " + response.EMVIAD, 1) + "\r\n";
                    }

                    // The IAC lines combine the emv_iac label with the denial and default codes on
                    // one line when both are present. The online code gets its own line below.
                    if (!String.IsNullOrEmpty(response.EMVIACDN))
                    {
                        if (!String.IsNullOrEmpty(response.EMVIACDF))
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].emv_iac + " " + ReceiptsText[0].emv_iacdn + response.EMVIACDN, ReceiptsText[0].emv_iacdf + " " + response.EMVIACDF, "") + "\r\n";
                        }
                        else
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].emv_iac + " " + ReceiptsText[0].emv_iacdn + " " + response.EMVIACDN, 1) + "\r\n";
                        }
                    }
                    else
                    {
                        if (!String.IsNullOrEmpty(response.EMVIACDF))
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].emv_iac + " ", ReceiptsText[0].emv_iacdf + " " + response.EMVIACDF, "") + "\r\n";
                        }
                    }

                    if (!String.IsNullOrEmpty(response.EMVIACOL))
                    {
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].emv_iac + " " + ReceiptsText[0].emv_iacol + " " + response.EMVIACOL, 1) + "\r\n";
                    }

                    // Amounts arrive in minor units and are divided by 100. For example, "1500"
                    // becomes 15.00. decimal.Parse uses the current culture and throws on
                    // non-numeric text, which ends receipt building through the catch.
                    if (!String.IsNullOrWhiteSpace(response.ProcessAmt))
                    {
                        decTotal = decimal.Parse(response.ProcessAmt) / 100;
                    }

                    if (!String.IsNullOrEmpty(response.Surcharge))
                    {
                        decTotal -= decimal.Parse(response.Surcharge) / 100;
                    }

                    if (!String.IsNullOrEmpty(response.TipAmt))
                    {
                        decTotal -= decimal.Parse(response.TipAmt) / 100;
                    }

                    // The two values differ only when a non-zero surcharge or tip was subtracted.
                    // For example, ProcessAmt "1500", Surcharge "100" and TipAmt "200" give
                    // decTotal 12.00. That prints the transaction label with 12.00, then a
                    // surcharge line with 1.00 (future_4), then a tip line with 2.00 (future_1).
                    // The total line further down shows 15.00. ToString("c") uses the current
                    // culture's currency format.
                    if (!String.IsNullOrWhiteSpace(response.ProcessAmt) && decTotal != decimal.Parse(response.ProcessAmt) / 100)
                    {
                        switch (m_Request[0].action_type)
                        {
                            case "10":
                            case "12":
                                MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].refund, decTotal.ToString("c"), "") + "\r\n";
                                CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].refund, decTotal.ToString("c"), "") + "\r\n";
                                break;
                            case "11":
                                MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].refund, decTotal.ToString("c"), "") + "\r\n";
                                CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].refund, decTotal.ToString("c"), "") + "\r\n";
                                break;
                            case "30":
                                strTemp = RetrieveOriginalActionType();
                                if (strTemp == "10" || strTemp == "12" || strTemp == "11")
                                {
                                    MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].void_refund, 1) + "\r\n";
                                    CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].void_refund, 1) + "\r\n";
                                }
                                else
                                {
                                    MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].void_purchase, 1) + "\r\n";
                                    CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].void_purchase, 1) + "\r\n";
                                }
                                break;
                            default:
                                MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].sale, decTotal.ToString("c"), "") + "\r\n";
                                CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].sale, decTotal.ToString("c"), "") + "\r\n";
                                break;
                        }
                        if (!String.IsNullOrEmpty(response.Surcharge))
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].future_4, (decimal.Parse(response.Surcharge) / 100).ToString("c"), "") + "\r\n";
                            CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].future_4, (decimal.Parse(response.Surcharge) / 100).ToString("c"), "") + "\r\n";
                        }

                        if (!String.IsNullOrEmpty(response.TipAmt))
                        {
                            MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].future_1, (decimal.Parse(response.TipAmt) / 100).ToString("c"), "") + "\r\n";
                            CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].future_1, (decimal.Parse(response.TipAmt) / 100).ToString("c"), "") + "\r\n";
                        }
                    }
                    else
                    {
                        // With no surcharge or tip, refund codes print the refund label and "30"
                        // prints void_text. Any other action type adds no line here, because this
                        // switch has no default case.
                        switch (m_Request[0].action_type)
                        {
                            case "10":
                            case "12":
                                MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].refund, 1) + "\r\n";
                                CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].refund, 1) + "\r\n";
                                break;
                            case "11":
                                MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].refund, 1) + "\r\n";
                                CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].refund, 1) + "\r\n";
                                break;
                            case "30":
                                MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].void_text, 1) + "\r\n";
                                CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].void_text, 1) + "\r\n";
                                break;
                        }
                    }

                    // An empty ProcessAmt prints a zero total rather than failing.
                    if (String.IsNullOrEmpty(response.ProcessAmt))
                    {
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].total + " " + (decimal.Parse("0") / 100).ToString("c"), 1) + "\r\n";
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].total + " " + (decimal.Parse("0") / 100).ToString("c"), 1) + "\r\n";
                    }
                    else
                    {
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].total + " " + (decimal.Parse(response.ProcessAmt) / 100).ToString("c"), 1) + "\r\n";
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].total + " " + (decimal.Parse(response.ProcessAmt) / 100).ToString("c"), 1) + "\r\n";
                    }

                    // A host-supplied status text takes priority. Otherwise the declined label is
                    // printed. Merchant and customer status are chosen independently.
                    if (!String.IsNullOrEmpty(response.HostStatusMerch))
                    {
                        MerchReceipt += MyTool.FormatString(38, response.HostStatusMerch, 3) + "\r\n";
                    }
                    else
                    {
                        MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].declined, 3) + "\r\n";
                    }

                    if (!String.IsNullOrEmpty(response.HostStatusCust))
                    {
                        CustReceipt += MyTool.FormatString(38, response.HostStatusCust, 3) + "\r\n";
                    }
                    else
                    {
                        CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].declined, 3) + "\r\n";
                    }

                    // The copy label ends each block, followed by extra blank lines that separate
                    // blocks.
                    CustReceipt += MyTool.FormatString(38, ReceiptsTextCust[0].cust_copy, 3) + "\r\n\r\n\r\n";
                    MerchReceipt += MyTool.FormatString(38, ReceiptsText[0].merch_copy, 3) + "\r\n\r\n\r\n";


                    // An empty recpt_customer simply takes the built text. Existing text is split
                    // on the literal four-character sequence backslash, r, backslash, n, not on
                    // real line breaks.
                    if (String.IsNullOrEmpty(m_Response[0].recpt_customer))
                    {
                        m_Response[0].recpt_customer = CustReceipt;
                    }
                    else
                    {
                        // When the split yields no pieces, the new text is appended. Otherwise the
                        // existing text is replaced when any piece is longer than 40 characters,
                        // and kept unchanged when none is. For example, a 50-character receipt
                        // without that sequence forms one piece longer than 40 and is replaced.
                        string[] receipts = m_Response[0].recpt_customer.Split(new string[] { "\\r\\n" }, StringSplitOptions.RemoveEmptyEntries);
                        if (receipts.Length == 0)
                        {
                            m_Response[0].recpt_customer += CustReceipt;
                        }
                        else
                        {
                            foreach (string receipt in receipts)
                            {
                                if (receipt.Length > 40)
                                {
                                    m_Response[0].recpt_customer = CustReceipt;
                                    break;
                                }
                            }
                        }
                    }

                    // The same keep-or-replace rule is applied to the merchant receipt.
                    if (String.IsNullOrEmpty(m_Response[0].recpt_merchant))
                    {
                        m_Response[0].recpt_merchant = MerchReceipt;
                    }
                    else
                    {
                        string[] receipts = m_Response[0].recpt_merchant.Split(new string[] { "\\r\\n" }, StringSplitOptions.RemoveEmptyEntries);
                        if (receipts.Length == 0)
                        {
                            m_Response[0].recpt_merchant += MerchReceipt;
                        }
                        else
                        {
                            foreach (string receipt in receipts)
                            {
                                if (receipt.Length > 40)
                                {
                                    m_Response[0].recpt_merchant = MerchReceipt;
                                    break;
                                }
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                // Errors are logged and not rethrown, so receipt text may be partly written or
                // missing.
                Logger.WriteLog(ex);
            }
            finally
            {
                // The connection is closed only if still open and is always disposed. The customer
                // label table and the adapter are disposed with it.
                if (MyDBCnn != null)
                {
                    if (MyDBCnn.State == ConnectionState.Open) MyDBCnn.Close();
                    MyDBCnn.Dispose();
                }
                ReceiptsTextCust.Dispose();
                adapter.Dispose();
            }
        }

        /// <summary>
        /// Returns the action type of the transaction named by the request's trans_id_to_void, as
        /// loaded by GetCrDbTransInfo. Only the first returned row is used.
        /// </summary>
        private string RetrieveOriginalActionType()
        {
            dtsRequestRespone.tblResponseDataTable tbl = new dtsRequestRespone.tblResponseDataTable();
            GetCrDbTransInfo(m_Request[0].trans_id_to_void, ref tbl);
            if (tbl.Rows.Count > 0)
            {
                return tbl[0].action_type;
            }
            // "00" is returned when no row is found. Callers then treat it as a non-refund and
            // print the void-purchase label.
            return "00";
        }

    }
}
