/*
 * Builds the named label/value fragments that a card receipt template is filled from, for either
 * the merchant copy or the customer copy. GetReceiptValues loads receipt label text for two
 * language codes through a typed table adapter, picks one table as the active set, and reads
 * transaction data from the shared m_Request[0] and m_Response[0] rows. It first adds a fixed set
 * of keys, several of them as empty placeholders. Later steps then overwrite those placeholders'
 * Label or Value by key, so the adds must come first. Each step has its own try block that logs
 * the key name and moves on, so one bad field leaves the rest of the dictionary intact. The method
 * also writes a default customer language back into m_Response[0].
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;

namespace BeldeTra
{
    partial class CrDbMsgProcess : IProcessorTrans
    {
        #region Implementation of IProcessorTrans

        /// <summary>
        /// Returns a dictionary keyed by placeholder name, never null. An exception that escapes
        /// the per-field try blocks is logged by the outer catch, and whatever was added up to that
        /// point is returned. isCustomerReceipt chooses the label table that was filled with the
        /// customer's language and the customer host status; false chooses the setup language and
        /// the merchant host status.
        /// </summary>
        private Dictionary<string, ReceiptFragment> GetReceiptValues(ClientSettings.CRDBParam objCrDBSetup, bool isCustomerReceipt = false)
        {
            Dictionary<string, ReceiptFragment> result = new Dictionary<string, ReceiptFragment>();
            // Starts as null so the finally block can tell whether a connection was ever taken and
            // needs closing.
            SqlConnection objConnection = null;
            // The one adapter fills both label tables over the same open connection. It is
            // disposed in the finally block.
            var adapter = new dtsOtherSettingsTableAdapters.tblReceiptTextTableAdapter();
            dtsOtherSettings.tblReceiptTextDataTable activeReceiptText;
            // activeReceiptText_en is filled with the setup language code and activeReceiptText_fr
            // with the customer language. Both start empty so the fallback rows further down can
            // detect a failed or empty load.
            var activeReceiptText_en = new dtsOtherSettings.tblReceiptTextDataTable();
            var activeReceiptText_fr = new dtsOtherSettings.tblReceiptTextDataTable();
            Tools tool = new Tools();
            // TransDate and TransTime are out targets for ParseDate. They stay empty if that step
            // throws first.
            var TransTime = "";
            var TransDate = "";
            string receiptTransactionType = string.Empty;

            Boolean signature = false;
            // A missing or unrecognised sig_req leaves signature false, because bool.TryParse
            // accepts only "true" or "false" in any letter case. This flag later picks between the
            // plain amount layout and the signature layout.
            bool.TryParse(m_Response[0].sig_req, out signature);

            decimal amount;
            // The amounts start at zero so that an absent or unparsable field deducts nothing from
            // the subtotal. When a TryParse call fails, it also writes 0 into its target.
            amount = 0;

            decimal processedAmount;
            processedAmount = 0;

            decimal tipAmount;
            tipAmount = 0;

            decimal surcharge;
            surcharge = 0;

            decimal donationAmount;
            donationAmount = 0;

            // Only the reference is chosen here; both tables are still empty. The active table
            // sees the rows added by the Fill calls below, because it is the same object.
            if (isCustomerReceipt)
                activeReceiptText = activeReceiptText_fr;

            else
                activeReceiptText = activeReceiptText_en;

            // Per-field error handler. It logs the field name with the full exception text, and
            // its own empty catch keeps a logging failure from breaking out of the caller's catch
            // block.
            Action<string, Exception> catchMethod = (field, exception) =>
            {
                try
                {

                    Logger.WriteErrorLog(string.Format("Error getting value {0} => {1}", field, exception.ToString()));
                }
                catch
                {
                }
            };
            try
            {
                // Only an exact action_type of "05" sets Isvoid. A null or differently padded code
                // leaves it false, which later picks the sale label instead of original_sale in
                // the subtotal label switch.
                bool Isvoid = (m_Request[0].action_type == "05");

                object originalTransactionID = "";
                object isPrintTip = false;
                bool PrintTipLine = false;
                bool PrintTotalLine = false;
                double originAmount = 0;

                string originalTransactionIDValue = string.Empty;
                string receiptTextTransactionType = string.Empty;
                if (Isvoid)
                {
                    try
                    {
                        // The original amount is looked up only when a non-blank original
                        // transaction id is present. A failed lookup or conversion is logged under
                        // "VALUE" and leaves originAmount at 0.
                        if (!string.IsNullOrWhiteSpace(m_Request[0].original_trans_id))
                        {
                            originalTransactionIDValue = m_Request[0].original_trans_id;
                            // Single quotes in the id are doubled so the value stays inside the
                            // SQL string literal. The stored processed_amt is in hundredths, so a
                            // stored 2500 becomes 25.0.
                            originAmount = Convert.ToDouble(DBServer.LookUpValue(string.Format("SELECT [processed_amt] FROM [tblResponse] WHERE [payl_trans_id]='{0}'", originalTransactionIDValue.Replace("'", "''")))) / 100;
                        }
                    }
                    catch (Exception ex)
                    {
                        catchMethod("VALUE", ex);
                    }
                }

                // The same setting is read twice. When both reads are non-null, the second one
                // decides PrintTipLine. Convert.ToBoolean accepts "True"/"False" text; any other
                // text throws into the outer catch, which ends the method with an empty
                // dictionary.
                originalTransactionID = DBServer.LookUpValue("SELECT s_value FROM tblServicesExt WHERE s_name = 'PT_PRINTTIPLINE'");

                if (originalTransactionID != null)
                {
                    PrintTipLine = Convert.ToBoolean(originalTransactionID);
                }
                isPrintTip = DBServer.LookUpValue("SELECT s_value FROM tblServicesExt WHERE s_name = 'PT_PRINTTIPLINE'");
                if (isPrintTip != null)
                {
                    PrintTipLine = Convert.ToBoolean(isPrintTip);
                }

                originalTransactionID = null;

                // The connection is opened explicitly and handed to the adapter so that both Fill
                // calls use it. The finally block closes and disposes it.
                objConnection = DBServer.DBCnn;
                objConnection.Open();
                adapter.Connection = objConnection;
                // Fills the setup-language table, passing "CRDB" and the configured language code
                // as the query parameters.
                adapter.Fill(activeReceiptText_en, "CRDB", GlobalParams.PAYLSetup.LangCode);

                // A null or empty customer language falls back to the setup language. The value is
                // written back into m_Response[0], so later readers of that row see the default
                // too. The second Fill then loads rows for the resulting code.
                if (m_Response[0].Iscust_langNull())
                    m_Response[0].cust_lang = GlobalParams.PAYLSetup.LangCode;
                else if (string.IsNullOrEmpty(m_Response[0].cust_lang))
                    m_Response[0].cust_lang = GlobalParams.PAYLSetup.LangCode;
                adapter.Fill(activeReceiptText_fr, "CRDB", m_Response[0].cust_lang);

                // When no terminal id is configured and the register is not "TPAY", terminal
                // settings are reloaded by location and register. The parameter is passed by
                // value, so the new object is visible only inside this method.
                if (string.IsNullOrEmpty(objCrDBSetup.TerminalID) && !(m_Request[0].register == "TPAY"))
                {

                    objCrDBSetup = new ClientSettings.CRDBParam();
                    ClientSettings clientSetting = new ClientSettings();
                    objCrDBSetup = clientSetting.GetTerminalSettingByLocationRegister(m_Request[0].location, m_Request[0].register);

                }
                // If the load returned no rows, one built-in row is added so that every
                // activeReceiptText[0] access below has a row to read. The two fallback rows carry
                // identical text.
                if (activeReceiptText_en.Count == 0)
                    activeReceiptText_en.AddtblReceiptTextRow("CRDB", "ENG", "Merchant#", "Log#", "Reg#", "Term#", "Card#", "Auth#", "Total:", "Inv#", "Link#",
                        "Customer Copy", "Merchant Copy", "PURCHASE", "REFUND", "VOID", "Tip Amt:", "*** APPROVED ***", null, null, null, null, null, null, null, null, null,
                        "Tran#", "Trace:", "SAVING", "CHEQUING", "DEFAULT", "Chip", "Swiped", "Proximity", "Manual", "Manual", "Other", null, "AID:", "TVR:", "TSI:", "DUPLICATE",
                        "Exp Date", "Card Type", "Name: ", "AIP", "CVMR", "ATC", "PS", "UP#", "IAD", "IAC", "DN=", "DF=", "OL=", "Signature", null, "Account", "TRANSACTION RECORD", "TTQ", "CTQ", "PURCHASE CORRECTION", "RETURN CORRECTION", "DEMO MODE", "SEQ:", "Cashier:", "TIP ADJUSTMENT", "ORIGINAL PURCHASE", "Ref:", "CREDIT CARD", "DEBIT CARD", "", "", "", "", "", "Tip:"
                        , "CASH", "Batch:", "Declined", "CVD Resp ", "TC:", "TCD:", "", "", "", "Donation:", "Bank Resp:");
                if (activeReceiptText_fr.Count == 0)
                    activeReceiptText_fr.AddtblReceiptTextRow("CRDB", "ENG", "Merchant#", "Log#", "Reg#", "Term#", "Card#", "Auth#", "Total:", "Inv#", "Link#",
                        "Customer Copy", "Merchant Copy", "PURCHASE", "REFUND", "VOID", "Tip Amt:", "*** APPROVED ***", null, null, null, null, null, null, null, null, null,
                        "Tran#", "Trace:", "SAVING", "CHEQUING", "DEFAULT", "Chip", "Swiped", "Proximity", "Manual", "Manual", "Other", null, "AID:", "TVR:", "TSI:", "DUPLICATE",
                        "Exp Date", "Card Type", "Name: ", "AIP", "CVMR", "ATC", "PS", "UP#", "IAD", "IAC", "DN=", "DF=", "OL=", "Signature", null, "Account", "TRANSACTION RECORD", "TTQ", "CTQ", "PURCHASE CORRECTION", "RETURN CORRECTION", "DEMO MODE", "SEQ:", "Cashier:", "TIP ADJUSTMENT", "ORIGINAL PURCHASE", "Ref:", "CREDIT CARD", "DEBIT CARD", "", "", "", "", "", "Tip:"
                        , "CASH", "Batch:", "Declined", "CVD Resp ", "TC:", "TCD:", "", "", "", "Donation:", "Bank Resp:");
                // processed_amt is in hundredths: "1500" becomes 15.00. A blank value skips the
                // parse and amount stays 0.
                if (!string.IsNullOrWhiteSpace(m_Response[0].processed_amt))
                {
                    if (decimal.TryParse(m_Response[0].processed_amt, out amount))
                    {
                        amount /= 100;
                    }
                }
                // Tip, surcharge and donation use the same hundredths scaling. A null or
                // non-numeric string leaves the value at 0. Donation is parsed only when its
                // column is not null.
                if (decimal.TryParse(m_Response[0].tip_amt, out tipAmount))
                {
                    tipAmount /= 100;
                }
                if (decimal.TryParse(m_Response[0].surcharge, out surcharge))
                {
                    surcharge /= 100;
                }
                if (!m_Response[0].IsdonationNull())
                {
                    if (decimal.TryParse(m_Response[0].donation, out donationAmount))
                    {
                        donationAmount /= 100;
                    }
                }

                // amount becomes the pre-extras subtotal. Example: processed 15.00, surcharge
                // 0.50, tip 2.00, no donation gives amount = 15.00 - 0.50 - 2.00 = 12.50.
                if (surcharge > 0)
                {
                    amount -= surcharge;
                }

                // The tip is subtracted whenever the tip text is non-empty. An unparsable tip was
                // already set to 0, so it takes nothing off.
                if (!string.IsNullOrEmpty(m_Response[0].tip_amt))
                {
                    amount -= tipAmount;
                }

                if (donationAmount > 0)
                {
                    amount -= donationAmount;
                }

                // processedAmount holds the full charged total and feeds the TOTALAMT line. In the
                // example above it stays 15.00, while amount is 12.50.
                if (decimal.TryParse(m_Response[0].processed_amt, out processedAmount))
                {
                    processedAmount /= 100;
                }

                // The two values differ when a tip, surcharge or donation was deducted. The label
                // chosen here is used only as the SUBTOTALAMT label in the no-signature,
                // no-tip-line layout.
                if (amount != processedAmount)
                {
                    switch (m_Request[0].action_type)
                    {
                        // Codes "10", "11" and "12" share the refund label, and "30" uses
                        // void_text. All other codes get the sale label, or original_sale when
                        // Isvoid is set.
                        case "10":
                        case "12":
                        case "11":
                            receiptTextTransactionType = activeReceiptText[0].refund;
                            break;
                        case "30":
                            receiptTextTransactionType = activeReceiptText[0].void_text;
                            break;
                        default:
                            if (!Isvoid)
                                receiptTextTransactionType = activeReceiptText[0].sale;
                            else
                                receiptTextTransactionType = activeReceiptText[0].original_sale;
                            break;
                    }
                }
                else
                {
                    // With no extras deducted, "30" asks RetrieveOriginalActionType which code the
                    // original request used. A refund code gives void_refund, and anything else
                    // gives void_purchase. Codes other than these leave the label empty.
                    switch (m_Request[0].action_type)
                    {
                        case "10":
                        case "12":
                        case "11":
                            receiptTextTransactionType = activeReceiptText[0].refund;
                            break;
                        case "30":
                            var originalActionType = RetrieveOriginalActionType();
                            if (originalActionType == "10" || originalActionType == "12" || originalActionType == "11")
                                receiptTextTransactionType = activeReceiptText[0].void_refund;
                            else
                                receiptTextTransactionType = activeReceiptText[0].void_purchase;
                            break;
                    }
                }

                // Each Add has its own try block. A failure, such as an exception while reading a
                // column, is logged under that key name and the remaining fields are still added.
                try
                {
                    // The account label starts with an empty value. The debit-account step and the
                    // expiry-date step below may fill it in.
                    result.Add("ACCOUNTTYPE", new ReceiptFragment(activeReceiptText[0].account, String.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("ACCOUNTTYPE", ex);
                }

                try
                {
                    result.Add("AUTHNUMBER", new ReceiptFragment(activeReceiptText[0].auth, m_Response[0].provider_trans_id));
                }
                catch (Exception ex)
                {
                    catchMethod("AUTHNUMBER", ex);
                }

                try
                {
                    result.Add("CARDCODE", new ReceiptFragment(activeReceiptText[0].card_type, m_Response[0].HostCardType));
                }
                catch (Exception ex)
                {
                    catchMethod("CARDCODE", ex);
                }

                try
                {
                    // Empty placeholders like this one must exist before the later steps assign
                    // Value by key. Without them, those assignments throw KeyNotFoundException and
                    // are only logged.
                    result.Add("CARDENTRYMETHOD", new ReceiptFragment());
                }
                catch (Exception ex)
                {
                    catchMethod("CARDENTRYMETHOD", ex);
                }

                try
                {
                    result.Add("CARDEXPDATE", new ReceiptFragment(activeReceiptText[0].exp_date, String.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("CARDEXPDATE", ex);
                }

                try
                {
                    result.Add("CARDHOLDERNAME", new ReceiptFragment(activeReceiptText[0].cust_name, m_Response[0].cust_name));
                }
                catch (Exception ex)
                {
                    catchMethod("CARDHOLDERNAME", ex);
                }

                try
                {
                    result.Add("CARDNUMBER", new ReceiptFragment(activeReceiptText[0].card_no, m_Response[0].card_no));
                }
                catch (Exception ex)
                {
                    catchMethod("CARDNUMBER", ex);
                }

                try
                {
                    result.Add("CARDTYPE", new ReceiptFragment(activeReceiptText[0].card_type, m_Response[0].card_type));
                }
                catch (Exception ex)
                {
                    catchMethod("CARDTYPE", ex);
                }

                try
                {
                    // The cashier comes from the request when it is non-blank, otherwise from the
                    // response.
                    result.Add("CASHIER", new ReceiptFragment(activeReceiptText[0].cashier, !string.IsNullOrWhiteSpace(m_Request[0].cashier) ? m_Request[0].cashier : m_Response[0].cashier));
                }
                catch (Exception ex)
                {
                    catchMethod("CASHIER", ex);
                }

                try
                {
                    // Both copy footers become empty strings when ExcludeReceiptCopyIndicator is
                    // set. The same flag also suppresses HEADER and FOOTER further down.
                    result.Add("CUSTOMERFOOTER", new ReceiptFragment(!GlobalParams.ExcludeReceiptCopyIndicator ? activeReceiptText[0].cust_copy : string.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("CUSTOMERFOOTER", ex);
                }

                try
                {
                    result.Add("CUSTOMERHEADER", new ReceiptFragment(activeReceiptText[0].trans_header));
                }
                catch (Exception ex)
                {
                    catchMethod("CUSTOMERHEADER", ex);
                }

                try
                {
                    result.Add("CVMRESULT", new ReceiptFragment());
                }
                catch (Exception ex)
                {
                    catchMethod("CVMRESULT", ex);
                }

                // The DEMO key exists only when the response's Demo flag is set. Templates that
                // reference it find no entry otherwise.
                if (m_Response[0].Demo)
                {
                    try
                    {
                        result.Add("DEMO", new ReceiptFragment(activeReceiptText[0].Demo));
                    }
                    catch (Exception ex)
                    {
                        catchMethod("DEMO", ex);
                    }
                }

                try
                {
                    // The label here is the literal "AAC" rather than text from the label table,
                    // so it does not change with the receipt language.
                    result.Add("EMVACC", new ReceiptFragment("AAC", m_Response[0].emv_ac));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVAC", ex);
                }

                try
                {
                    result.Add("EMVAID", new ReceiptFragment(activeReceiptText[0].EMV_aid, m_Response[0].emv_aid));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVAID", ex);
                }

                try
                {
                    result.Add("EMVAIP", new ReceiptFragment(activeReceiptText[0].emv_aip, m_Response[0].emv_aip));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVAIP", ex);
                }

                try
                {
                    result.Add("EMVAPPLABEL", new ReceiptFragment(m_Response[0].emv_app_label));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVAPPLABEL", ex);
                }

                try
                {
                    result.Add("EMVATC", new ReceiptFragment(activeReceiptText[0].emv_atc, m_Response[0].emv_atc));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVATC", ex);
                }

                try
                {
                    result.Add("EMVCMVR", new ReceiptFragment(activeReceiptText[0].emv_cmvr, m_Response[0].emv_cmvr));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVCMVR", ex);
                }

                try
                {
                    result.Add("EMVIACDN", new ReceiptFragment(m_Response[0].emv_iacdn));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVIACDN", ex);
                }

                try
                {
                    result.Add("EMVIACOL", new ReceiptFragment(activeReceiptText[0].emv_iacol, m_Response[0].emv_iacol));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVIACOL", ex);
                }

                try
                {
                    result.Add("EMVIAD", new ReceiptFragment(activeReceiptText[0].emv_iad, m_Response[0].emv_iad));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVIAD", ex);
                }

                try
                {
                    result.Add("EMVNAME", new ReceiptFragment(m_Response[0].emv_name));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVNAME", ex);
                }

                try
                {
                    result.Add("EMVPS", new ReceiptFragment(activeReceiptText[0].emv_ps, m_Response[0].emv_ps));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVPS", ex);
                }

                try
                {
                    result.Add("EMVRFIDCTQ", new ReceiptFragment(m_Response[0].emv_rfidctq));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVRFIDCTQ", ex);
                }

                try
                {
                    result.Add("EMVTSI", new ReceiptFragment(activeReceiptText[0].EMV_tsi, m_Response[0].emv_tsi));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVTSI", ex);
                }

                try
                {
                    result.Add("EMVTVR", new ReceiptFragment(activeReceiptText[0].EMV_tvr, m_Response[0].emv_tvr));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVTVR", ex);
                }

                try
                {
                    result.Add("HOSTCARDENTRYCODE", new ReceiptFragment(m_Response[0].HostCardEntryCode));
                }
                catch (Exception ex)
                {
                    catchMethod("HOSTCARDENTRYCODE", ex);
                }

                try
                {
                    result.Add("HOSTCARDTYPE", new ReceiptFragment(m_Response[0].HostCardType));
                }
                catch (Exception ex)
                {
                    catchMethod("HOSTCARDTYPE", ex);
                }

                try
                {
                    result.Add("HOSTISOCODE", new ReceiptFragment(m_Response[0].HostISOCode));
                }
                catch (Exception ex)
                {
                    catchMethod("HOSTISOCODE", ex);
                }

                try
                {
                    result.Add("HOSTRESPCODE", new ReceiptFragment(m_Response[0].host_response_code));
                }
                catch (Exception ex)
                {
                    catchMethod("HOSTRESPCODE", ex);
                }

                try
                {
                    // HOSTSTATUS takes the customer or merchant status text to match the receipt
                    // being built.
                    result.Add("HOSTSTATUS", new ReceiptFragment(isCustomerReceipt ? m_Response[0].HostStatusCust : m_Response[0].HostStatusMerch));
                }
                catch (Exception ex)
                {
                    catchMethod("HOSTSTATUS", ex);
                }

                try
                {
                    result.Add("INVOICENUMBER", new ReceiptFragment(activeReceiptText[0].inv_no, m_Response[0].invoice_no));
                }
                catch (Exception ex)
                {
                    catchMethod("INVOICENUMBER", ex);
                }

                try
                {
                    result.Add("LOCATION", new ReceiptFragment(activeReceiptText[0].loc, m_Request[0].location));
                }
                catch (Exception ex)
                {
                    catchMethod("LOCATION", ex);
                }

                try
                {
                    result.Add("MERCHANTFOOTER", new ReceiptFragment(!GlobalParams.ExcludeReceiptCopyIndicator ? activeReceiptText[0].merch_copy : string.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("MERCHANTFOOTER", ex);
                }

                try
                {
                    result.Add("MERCHANTHEADER", new ReceiptFragment(activeReceiptText[0].trans_header));
                }
                catch (Exception ex)
                {
                    catchMethod("MERCHANTHEADER", ex);
                }

                try
                {
                    // MERCHANTID is added only when ReceiptPrintMIDTID is on. A null merchantId in
                    // the response falls back to the configured default merchant id.
                    if (GlobalParams.ReceiptPrintMIDTID)
                    {
                        result.Add("MERCHANTID", new ReceiptFragment("MID", !m_Response[0].IsmerchantIdNull() ? m_Response[0].merchantId : GlobalParams.DefaultCRDBMerchantID));
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("MERCHANTID", ex);
                }

                try
                {
                    // The original transaction id is given as an empty string when the request
                    // column is null.
                    result.Add("ORIGTRANSID", new ReceiptFragment(!m_Request[0].Isoriginal_trans_idNull() ? m_Request[0].original_trans_id : string.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("ORIGTRANSID", ex);
                }

                try
                {
                    result.Add("RENVOLIATRANSID", new ReceiptFragment(activeReceiptText[0].payl_no, m_Request[0].payl_trans_id));
                }
                catch (Exception ex)
                {
                    catchMethod("RENVOLIATRANSID", ex);
                }

                try
                {
                    result.Add("REFERENCENUMBER", new ReceiptFragment(activeReceiptText[0]._ref, m_Response[0].transactionReferenceNumber));
                }
                catch (Exception ex)
                {
                    catchMethod("REFERENCENUMBER", ex);
                }

                try
                {
                    result.Add("REGISTER", new ReceiptFragment(activeReceiptText[0].reg, m_Response[0].register));
                }
                catch (Exception ex)
                {
                    catchMethod("REGISTER", ex);
                }

                try
                {
                    // The request id is taken from the request if present, then from the response,
                    // and is otherwise empty. The label comes from the future_10 column of the
                    // label table.
                    result.Add("REQTRANSID", new ReceiptFragment(activeReceiptText[0].future_10, !m_Request[0].Isreq_trans_idNull() ? m_Request[0].req_trans_id : !m_Response[0].Isreq_trans_idNull() ? m_Response[0].req_trans_id : string.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("REQTRANSID", ex);
                }

                try
                {
                    result.Add("RETAIN", new ReceiptFragment(activeReceiptText[0].retain));
                }
                catch (Exception ex)
                {
                    catchMethod("RETAIN", ex);
                }

                try
                {
                    result.Add("BATCHNUMBER", new ReceiptFragment(activeReceiptText[0].batch, m_Response[0].batch_no));
                }
                catch (Exception ex)
                {
                    catchMethod("BATCHNUMBER", ex);
                }

                try
                {
                    result.Add("SEQUENCENUMBER", new ReceiptFragment(activeReceiptText[0].sequence, m_Response[0].sequenceNumber));
                }
                catch (Exception ex)
                {
                    catchMethod("SEQUENCENUMBER", ex);
                }

                try
                {
                    result.Add("TDSEQUENCENUMBER", new ReceiptFragment());
                }
                catch (Exception ex)
                {
                    catchMethod("TDSEQUENCENUMBER", ex);
                }

                try
                {
                    result.Add("SIGNATUREMESSAGE", new ReceiptFragment());
                }
                catch (Exception ex)
                {
                    catchMethod("SIGNATUREMESSAGE", ex);
                }

                try
                {
                    // TERMINALNUMBER and TERMINALID use the response's terminal_id. PTTERMINALID
                    // and TDTERMINALNUMBER use the request's terminal_no. A blank value becomes an
                    // empty string.
                    result.Add("TERMINALNUMBER", new ReceiptFragment(activeReceiptText[0].term, !string.IsNullOrWhiteSpace(m_Response[0].terminal_id) ? m_Response[0].terminal_id : string.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("TERMINALNUMBER", ex);
                }

                try
                {
                    result.Add("PTTERMINALID", new ReceiptFragment("Term Id:", !string.IsNullOrWhiteSpace(m_Request[0].terminal_no) ? m_Request[0].terminal_no : string.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("PTTERMINALID", ex);
                }

                try
                {
                    result.Add("TDTERMINALNUMBER", new ReceiptFragment(activeReceiptText[0].term, !string.IsNullOrWhiteSpace(m_Request[0].terminal_no) ? m_Request[0].terminal_no : string.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("TDTERMINALNUMBER", ex);
                }

                try
                {
                    // TERMINALID is added only under the same ReceiptPrintMIDTID setting that
                    // controls MERCHANTID.
                    if (GlobalParams.ReceiptPrintMIDTID)
                    {
                        result.Add("TERMINALID", new ReceiptFragment("TID", !string.IsNullOrWhiteSpace(m_Response[0].terminal_id) ? m_Response[0].terminal_id : string.Empty));
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("TERMINALID", ex);
                }

                try
                {
                    result.Add("TRACE", new ReceiptFragment(activeReceiptText[0].trace, m_Response[0].trace));
                }
                catch (Exception ex)
                {
                    catchMethod("TRACE", ex);
                }

                try
                {
                    // These empty placeholders are filled by key later: TRANSDATE and TRANSTIME by
                    // the ParseDate step, TRANSRESULT by the host status step, and TRANSTYPE by
                    // the transaction type switch.
                    result.Add("TRANSDATE", new ReceiptFragment());
                }
                catch (Exception ex)
                {
                    catchMethod("TRANSDATE", ex);
                }

                try
                {
                    result.Add("TRANSID", new ReceiptFragment());
                }
                catch (Exception ex)
                {
                    catchMethod("TRANSID", ex);
                }

                try
                {
                    result.Add("TRANSRESULT", new ReceiptFragment());
                }
                catch (Exception ex)
                {
                    catchMethod("TRANSRESULT", ex);
                }

                try
                {
                    result.Add("TRANSTIME", new ReceiptFragment());
                }
                catch (Exception ex)
                {
                    catchMethod("TRANSTIME", ex);
                }

                try
                {
                    result.Add("TRANSTYPE", new ReceiptFragment());
                }
                catch (Exception ex)
                {
                    catchMethod("TRANSTYPE/", ex);
                }

                try
                {
                    // The debit RRN label is read from the future_6 column, and the APPROVED text
                    // from future_2. future_2 is also the source of the approved status text
                    // further down.
                    result.Add("DEBITRRN", new ReceiptFragment(activeReceiptText[0].future_6, m_Response[0].debit_rrn));
                }
                catch (Exception ex)
                {
                    catchMethod("DEBITRRN", ex);
                }

                try
                {
                    result.Add("APPROVED", new ReceiptFragment(activeReceiptText[0].future_2));
                }
                catch (Exception ex)
                {
                    catchMethod("APPROVED", ex);
                }

                try
                {
                    result.Add("TERMINALREFERENCENUMBER", new ReceiptFragment(activeReceiptText[0]._ref, m_Response[0].terminal_ref_no));
                }
                catch (Exception ex)
                {
                    catchMethod("TERMINALREFERENCENUMBER", ex);
                }

                try
                {
                    result.Add("DECLINED", new ReceiptFragment(activeReceiptText[0].declined));
                }
                catch (Exception ex)
                {
                    catchMethod("DECLINED", ex);
                }

                try
                {
                    result.Add("CVDRESPONSE", new ReceiptFragment());
                }
                catch (Exception ex)
                {
                    catchMethod("CVDRESPONSE", ex);
                }

                try
                {
                    result.Add("TDCUSTOMERNAME", new ReceiptFragment());
                }
                catch (Exception ex)
                {
                    catchMethod("TDCUSTOMERNAME", ex);
                }

                try
                {
                    // The EMV TC and TCD values are read only when their columns are non-null, and
                    // become empty strings otherwise.
                    result.Add("EMVTC", new ReceiptFragment(activeReceiptText[0].emv_tc, !m_Response[0].Isemv_tcNull() ? m_Response[0].emv_tc : string.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVTC", ex);
                }

                try
                {
                    result.Add("EMVTCD", new ReceiptFragment(activeReceiptText[0].emv_tcd, !m_Response[0].Isemv_tcdNull() ? m_Response[0].emv_tcd : string.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVTCD", ex);
                }

                try
                {
                    result.Add("CURRENCY", new ReceiptFragment(!m_Response[0].IsCurrencycodeNull() ? m_Response[0].Currencycode : string.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("CURRENCY", ex);
                }

                try
                {
                    result.Add("BANKRESPONSE", new ReceiptFragment(activeReceiptText[0].bankResponseCode, !m_Response[0].IsbankResponseCodeNull() ? m_Response[0].bankResponseCode : string.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("EMVTCD", ex);
                }

                try
                {
                    // This starts as the customer host status. If that is blank, it is later
                    // copied from the computed TRANSRESULT value.
                    result.Add("TRANSACTIONSTATUS", new ReceiptFragment(!string.IsNullOrWhiteSpace(m_Response[0].HostStatusCust) ? m_Response[0].HostStatusCust : string.Empty));
                }
                catch (Exception ex)
                {
                    catchMethod("TRANSACTIONSTATUS", ex);
                }


                try
                {
                    // The two host response entries exist only when ReceiptPrintHostResponse is
                    // on. Each blank value becomes an empty string.
                    if (GlobalParams.ReceiptPrintHostResponse)
                    {
                        result.Add("HOST_RESPONSE_CODE", new ReceiptFragment(!string.IsNullOrWhiteSpace(m_Response[0].host_response_code) ? m_Response[0].host_response_code : string.Empty));
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("HOST_RESPONSE_CODE", ex);
                }

                try
                {
                    if (GlobalParams.ReceiptPrintHostResponse)
                    {
                        result.Add("HOST_RESPONSE_MSG", new ReceiptFragment(!string.IsNullOrWhiteSpace(m_Response[0].host_response_text) ? m_Response[0].host_response_text : string.Empty));
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("HOST_RESPONSE_MSG", ex);
                }

                // These two Adds sit outside any per-field try block. An exception here goes to
                // the outer catch and stops all later steps.
                if (!m_Response[0].IsheaderNull() && !GlobalParams.ExcludeReceiptCopyIndicator)
                {
                    result.Add("HEADER", new ReceiptFragment(m_Response[0].header));
                }
                if (!m_Response[0].IsfooterNull() && !GlobalParams.ExcludeReceiptCopyIndicator)
                {
                    result.Add("FOOTER", new ReceiptFragment(m_Response[0].footer));
                }

                try
                {
                    // Applies only when card_type is "DEBIT ACCOUNT", ignoring letter case.
                    // Account "1" maps to the savings text, "2" to the chequing text, and "0" or
                    // anything else to the default text. This step reads activeReceiptText_fr
                    // whatever the receipt type is.
                    if (m_Response[0].card_type.Equals("DEBIT ACCOUNT", StringComparison.InvariantCultureIgnoreCase))
                    {
                        switch (m_Response[0].account)
                        {
                            case "0":
                                result["ACCOUNTTYPE"].Value = activeReceiptText_fr[0].acct_default;
                                break;
                            case "1":
                                result["ACCOUNTTYPE"].Value = activeReceiptText_fr[0].acct_sav;
                                break;
                            case "2":
                                result["ACCOUNTTYPE"].Value = activeReceiptText_fr[0].acct_cheq;
                                break;
                            default:
                                result["ACCOUNTTYPE"].Value = activeReceiptText_fr[0].acct_default;
                                break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("TRACE", ex);
                }

                try
                {
                    // The TRANSTYPE text is computed separately from the subtotal label above, and
                    // it covers more codes: "17", "18" and "19" map to the preauth texts. Code
                    // "05" gets the literal "TIP ADJUST", which does not come from the label
                    // table.
                    switch (m_Request[0].action_type)
                    {
                        case "17":
                            receiptTransactionType = activeReceiptText[0].preauth;
                            break;
                        case "19":
                            receiptTransactionType = activeReceiptText[0].preauth_cancel;
                            break;
                        case "18":
                            receiptTransactionType = activeReceiptText[0].preauth_complete;
                            break;
                        case "10":
                        case "12":
                        case "11":
                            receiptTransactionType = activeReceiptText[0].refund;
                            break;
                        case "30":
                            var originalActionType = RetrieveOriginalActionType();
                            if (originalActionType == "10" || originalActionType == "12" || originalActionType == "11")
                                receiptTransactionType = activeReceiptText[0].void_refund;
                            else
                                receiptTransactionType = activeReceiptText[0].void_purchase;
                            break;
                        case "05":
                            receiptTransactionType = "TIP ADJUST";
                            break;
                        default:
                            // For other codes, the tender word is chosen by card_type prefix,
                            // ignoring case. For example, "Debit Account" gives tenderType_Debit +
                            // " " + sale. A type that is neither debit nor cash falls to the
                            // credit tender word.
                            if (m_Response[0].card_type.StartsWith("DEBIT", StringComparison.InvariantCultureIgnoreCase))
                            {
                                receiptTransactionType = activeReceiptText[0].tenderType_Debit + " " + activeReceiptText[0].sale;
                            }
                            else if (m_Response[0].card_type.StartsWith("CASH", StringComparison.InvariantCultureIgnoreCase))
                            {
                                receiptTransactionType = activeReceiptText[0].tenderType_Cash + " " + activeReceiptText[0].sale;
                            }
                            else
                            {
                                receiptTransactionType = activeReceiptText[0].tenderType_Credit + " " + activeReceiptText[0].sale;
                            }
                            break;
                    }
                    result["TRANSTYPE"].Value = receiptTransactionType;
                }
                catch (Exception ex)
                {
                    catchMethod("TRACE", ex);
                }

                try
                {
                    // ParseDate receives the transaction date, the transaction time and
                    // payl_trn_time, and returns the date and time strings that are written into
                    // the placeholders.
                    ParseDate(m_Response[0].trans_date, m_Response[0].trans_time, m_Response[0].payl_trn_time, out TransDate, out TransTime);
                    result["TRANSDATE"].Value = TransDate;
                    result["TRANSTIME"].Value = TransTime;
                }
                catch (Exception ex)
                {
                    catchMethod("TRACE", ex);
                }

                try
                {
                    // Both branches mask the same way: the last four digits are kept and the
                    // number is left-padded with 'X' to its full length. Example:
                    // "1234567890123456" becomes "XXXXXXXXXXXX3456". A number of four or fewer
                    // characters keeps the raw value added earlier.
                    if (!m_Response[0].IsHostCardEntryCodeNull() && m_Response[0].card_no.Length > 4)
                    {
                        result["CARDNUMBER"].Label = activeReceiptText[0].card_no;
                        result["CARDNUMBER"].Value = m_Response[0].card_no.Substring(m_Response[0].card_no.Length - 4).PadLeft(m_Response[0].card_no.Length, 'X');
                    }
                    else if (!string.IsNullOrWhiteSpace(m_Response[0].card_no) && m_Response[0].card_no.Length > 4)
                    {
                        result["CARDNUMBER"].Label = activeReceiptText[0].card_no;
                        result["CARDNUMBER"].Value = m_Response[0].card_no.Substring(m_Response[0].card_no.Length - 4).PadLeft(m_Response[0].card_no.Length, 'X');
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("TRACE", ex);
                }

                try
                {
                    if (!m_Response[0].Iscard_entry_modeNull())
                    {
                        // The lambda ignores its argument and switches on
                        // m_Response[0].card_entry_mode directly. "CS" and "CM" join two entry
                        // labels with a slash. An unknown code is printed as is. A null entry mode
                        // skips the whole step, leaving the placeholder empty.
                        Func<string, string> _Func_getEntryMode = entryMode =>
                        {
                            switch (m_Response[0].card_entry_mode)
                            {
                                case "S":
                                    return activeReceiptText[0].entry_swipe;
                                case "I":
                                    return activeReceiptText[0].entry_chip;
                                case "M":
                                    return activeReceiptText[0].entry_manual;
                                case "C":
                                    return activeReceiptText[0].entry_tap;
                                case "N":
                                    return activeReceiptText[0].entry_not_present;
                                case "O":
                                    return activeReceiptText[0].entry_other;
                                case "CS":
                                    return activeReceiptText[0].entry_chip + "/" + activeReceiptText[0].entry_swipe;
                                case "CM":
                                    return activeReceiptText[0].entry_chip + "/" + activeReceiptText[0].entry_manual;
                                default:
                                    return m_Response[0].card_entry_mode;
                            }
                        };

                        result["CARDENTRYMETHOD"].Value = _Func_getEntryMode(m_Response[0].card_entry_mode);
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("TRACE", ex);
                }

                try
                {
                    // HOSTCARDTYPE was first added from HostCardType. It is replaced by card_type
                    // when the host value is null.
                    if (!m_Response[0].IsHostCardTypeNull())
                    {
                        result["HOSTCARDTYPE"].Value = m_Response[0].HostCardType;
                    }
                    else
                    {
                        result["HOSTCARDTYPE"].Value = m_Response[0].card_type;
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("TRACE", ex);
                }

                try
                {
                    // The host status text is used when the one for this receipt type is present.
                    // The fallback below builds the result text from the response code.
                    if (!isCustomerReceipt && !m_Response[0].IsHostStatusMerchNull())
                    {
                        result["TRANSRESULT"].Value = m_Response[0].HostStatusMerch;
                    }
                    else if (isCustomerReceipt && !m_Response[0].IsHostStatusCustNull())
                    {
                        result["TRANSRESULT"].Value = m_Response[0].HostStatusCust;
                    }
                    else
                    {
                        string transactionStatus = activeReceiptText[0].future_3;

                        // The -1 does not survive a failed parse, because int.TryParse writes 0
                        // into respCode on failure. A code that matches neither case keeps the
                        // future_3 text.
                        int respCode = -1;

                        int.TryParse(m_Response[0].resp_code, out respCode);

                        switch ((ResponseCodes)respCode)
                        {
                            case ResponseCodes.Success:
                                transactionStatus = activeReceiptText[0].future_2.ToUpper();
                                break;
                            case ResponseCodes.TransactionDeclined:
                                transactionStatus = activeReceiptText[0].declined.ToUpper();
                                break;
                        }

                        // Asterisks are stripped and the text trimmed. A text of "*** APPROVED
                        // ***" would become "APPROVED".
                        transactionStatus = transactionStatus.Replace("*", string.Empty).Trim();

                        // With a host code such as "123", the result reads "123  APPROVED", with
                        // two spaces between the parts.
                        if (!m_Response[0].Ishost_response_codeNull() && !string.IsNullOrWhiteSpace(m_Response[0].host_response_code))
                        {
                            // HostStatusCust and HostStatusMerch already have the response code concatenated with the message so only do this when they are empty
                            result["TRANSRESULT"].Value = string.Format("{0}  {1}", m_Response[0].host_response_code, transactionStatus);
                        }
                        else
                        {
                            result["TRANSRESULT"].Value = transactionStatus;
                        }
                    }

                    // TRANSACTIONSTATUS is copied from TRANSRESULT only when it is blank. This
                    // must run after TRANSRESULT is set.
                    if (string.IsNullOrWhiteSpace(result["TRANSACTIONSTATUS"].Value))
                    {
                        result["TRANSACTIONSTATUS"].Value = result["TRANSRESULT"].Value;
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("TRACE", ex);
                }

                try
                {
                    // CVM result "1" or "3" selects the future_8 text and "0" selects future_9.
                    // Any other value leaves CVMRESULT empty.
                    if (m_Response[0].cvm_result == "1" || m_Response[0].cvm_result == "3")
                    {
                        result["CVMRESULT"].Value = activeReceiptText[0].future_8;
                    }
                    else if (m_Response[0].cvm_result == "0")
                    {
                        result["CVMRESULT"].Value = activeReceiptText[0].future_9;
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("TRACE", ex);
                }

                try
                {
                    if (!m_Response[0].Iscvd_responseNull())
                    {
                        // The label and the value are joined into one string with no separator, so
                        // any spacing has to come from the label text.
                        result["CVDRESPONSE"].Value = activeReceiptText[0].cvd_response + m_Response[0].cvd_response;
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("CVDRESPONSE", ex);
                }

                try
                {
                    // TDSEQUENCENUMBER is filled only when a sequence number exists and no debit
                    // RRN is present. It uses the same joined label-plus-value form as the CVD
                    // line.
                    if (!m_Response[0].IssequenceNumberNull() && m_Response[0].Isdebit_rrnNull())
                    {
                        result["TDSEQUENCENUMBER"].Value = activeReceiptText[0].sequence + m_Response[0].sequenceNumber;
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("TDSEQUENCENUMBER", ex);
                }

                try
                {
                    // An expiry stored as "1225" becomes "12/25". Everything after the first two
                    // characters follows the slash. The account type is set here only when no
                    // usable expiry is present, and in that case it uses the active table.
                    if (!m_Response[0].Iscard_exp_dtNull() && m_Response[0].card_exp_dt.Length >= 4)
                    {
                        result["CARDEXPDATE"].Label = activeReceiptText[0].exp_date;
                        result["CARDEXPDATE"].Value = m_Response[0].card_exp_dt.Substring(0, 2) + "/" + m_Response[0].card_exp_dt.Substring(2);
                    }
                    else if (!m_Response[0].IsaccountNull() && !string.IsNullOrWhiteSpace(m_Response[0].account))
                    {
                        // Unlike the debit step above, unknown account codes have no default case
                        // and leave ACCOUNTTYPE unchanged.
                        switch (m_Response[0].account)
                        {
                            case "0":
                                result["ACCOUNTTYPE"].Value = activeReceiptText[0].acct_default;
                                break;
                            case "1":
                                result["ACCOUNTTYPE"].Value = activeReceiptText[0].acct_sav;
                                break;
                            case "2":
                                result["ACCOUNTTYPE"].Value = activeReceiptText[0].acct_cheq;
                                break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("TRACE", ex);
                }

                try
                {
                    // The message is added when a signature is required, or on the customer copy
                    // when ReceiptCustomerAddEndorsement is set. Manual or swiped entry gets
                    // swipe_msg; chip and all other modes get chip_msg.
                    if (signature || (GlobalParams.ReceiptCustomerAddEndorsement & isCustomerReceipt))
                    {
                        switch (m_Response[0].card_entry_mode)
                        {
                            case "M":
                            case "S":
                                result["SIGNATUREMESSAGE"].Value = activeReceiptText[0].swipe_msg;
                                break;
                            case "I":
                            default:
                                result["SIGNATUREMESSAGE"].Value = activeReceiptText[0].chip_msg;
                                break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("TRACE", ex);
                }

                try
                {
                    if (!m_Response[0].Iscust_nameNull())
                    {
                        // The name line is skipped for chip entry ("I"). Any other mode gets the
                        // label joined directly to the name.
                        if (m_Response[0].card_entry_mode != "I")
                        {
                            result["TDCUSTOMERNAME"].Value = activeReceiptText[0].cust_name + m_Response[0].cust_name;
                        }
                    }
                       
                }
                catch (Exception ex)
                {
                    catchMethod("TRACE", ex);
                }

                try
                {
                    // Without signature or tip line, the subtotal uses the transaction-type label
                    // and the extras are listed when non-zero. TOTALAMT is always added. Example:
                    // amount 12.50, tip 2.00, processed 15.00 gives SUBTOTALAMT 12.50, TIPAMT 2.00
                    // and TOTALAMT 15.00, formatted with the current culture's currency format.
                    if (!signature && !PrintTipLine)
                    {
                        if ((surcharge > 0) || (tipAmount > 0) || (donationAmount > 0))
                        {
                            result.Add("SUBTOTALAMT", new ReceiptFragment(receiptTextTransactionType, amount.ToString("c")));

                            if (surcharge != 0)
                            {
                                result.Add("SURCHARGEAMT", new ReceiptFragment(activeReceiptText[0].future_4, surcharge.ToString("c")));
                            }
                            if (tipAmount != 0)
                            {
                                result.Add("TIPAMT", new ReceiptFragment(activeReceiptText[0].future_1, tipAmount.ToString("c")));
                            }
                            if (donationAmount != 0)
                            {
                                result.Add("DONATIONAMT", new ReceiptFragment(activeReceiptText[0].donation, donationAmount.ToString("c")));
                            }
                        }
                        result.Add("TOTALAMT", new ReceiptFragment(activeReceiptText[0].total, processedAmount.ToString("c")));
                    }
                    else if (signature || PrintTipLine)
                    {
                        if ((surcharge > 0) || (tipAmount > 0) || (donationAmount > 0))
                        {
                            result.Add("SUBTOTALAMT", new ReceiptFragment(activeReceiptText[0].total, amount.ToString("c")));
                            if (surcharge != 0)
                            {
                                result.Add("SURCHARGEAMT", new ReceiptFragment(activeReceiptText[0].future_4, surcharge.ToString("c")));
                            }
                            if (tipAmount > 0)
                            {
                                result.Add("TIPAMT", new ReceiptFragment(activeReceiptText[0].future_1, tipAmount.ToString("c")));
                            }
                            if (donationAmount != 0)
                            {
                                result.Add("DONATIONAMT", new ReceiptFragment(activeReceiptText[0].donation, donationAmount.ToString("c")));
                            }
                            if (PrintTipLine)
                            {
                                result.Add("TIPLINE", new ReceiptFragment(activeReceiptText[0].tip, "X"));
                                result.Add("TOTALLINE", new ReceiptFragment(activeReceiptText[0].total, "X"));
                            }
                        }
                        else if (PrintTipLine)
                        {
                            result.Add("SUBTOTALAMT", new ReceiptFragment(activeReceiptText[0].total, amount.ToString("c")));

                            result.Add("TIPLINE", new ReceiptFragment(activeReceiptText[0].tip, "X"));
                            result.Add("TOTALLINE", new ReceiptFragment(activeReceiptText[0].total, "X"));
                        }
                        if (!PrintTipLine)
                        {
                            result.Add("TOTALAMT", new ReceiptFragment(activeReceiptText[0].total, processedAmount.ToString("c")));
                        }

                        result.Add("SIGNATURELINE", new ReceiptFragment(activeReceiptText[0].signature, "X"));
                    }
                }
                catch (Exception ex)
                {
                    catchMethod("TRACE", ex);
                }

                // The demo licence banner is added when the client id starts with "S" or "D". An
                // empty client id makes Substring throw, which the outer catch logs.
                if (new[] { "S", "D" }.Contains(GlobalParams.PAYLSetup.RenvoliaClientID.Substring(0, 1)))
                {
                    const string demoLicense = "||***** DEMO LICENSE *****|** NOT FOR RETAIL USE **|***** DEMO LICENSE *****||";
                    result.Add("DEMOLICENSE", new ReceiptFragment(demoLicense));
                }
            }
            catch (Exception x)
            {
                // Reaching this catch ends the building early. The dictionary keeps what was added
                // so far and is still returned.
                Logger.WriteLog(x);
            }
            finally
            {
                // The connection is closed only when it is still open, then it is always disposed.
                // The adapter and the setup-language table are disposed here too.
                if (objConnection != null)
                {
                    if (objConnection.State == System.Data.ConnectionState.Open)
                        objConnection.Close();
                    objConnection.Dispose();
                }
                activeReceiptText_en.Dispose();
                adapter.Dispose();
            }
            return result;
        }
        #endregion
    }
}
