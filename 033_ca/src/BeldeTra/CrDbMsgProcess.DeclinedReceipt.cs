/*
 * Builds the customer and merchant receipt texts for a declined credit or debit transaction and
 * stores them on the first response row, m_Response[0]. The main path chooses a template pair from
 * GlobalParams.ReceiptTemplate and reads the print width from the merchant template. When the host
 * receipt is missing or too wide, it rebuilds both copies with BuildReceiptByTemplate, either
 * appending them or replacing the stored text depending on m_FailedResponses, and then re-appends
 * any gift card section. Any exception on that path switches to a fallback that loads label rows
 * from tblReceiptText and assembles 38-column text line by line. Errors inside the fallback are
 * logged and swallowed, so the method itself never throws.
 */
using System;
using System.Xml;
using System.Security.Cryptography;
using System.Xml.Serialization;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Xml.Schema;
using System.Net.Http;
using System.Data.SqlClient;
using System.Data;
using System.Linq;
using Newtonsoft.Json;
using ZenbeVia;
using PayLComm;
using PayLTool;
using BeldeTra.Properties;
using System.Windows.Forms;
using BeldeTra.dtsOtherSettingsTableAdapters;

namespace BeldeTra
{
    partial class CrDbMsgProcess:IProcessorTrans
    {
        /// <summary>
        /// Called with the credit/debit settings for this transaction. The method returns nothing;
        /// its result is the recpt_customer and recpt_merchant fields it rewrites on m_Response[0],
        /// which it reads and modifies together with m_Request[0] and m_FailedResponses.
        /// </summary>
        protected internal void BuildDeclinedReceipt(ClientSettings.CRDBParam objCrDBSetup)
        {
            string strCustomerCopyTemplate;
            string strMerchantCopyTemplate;
            // The gift card flag and section are captured before any rebuild, because the rebuild
            // below may overwrite recpt_customer and the section would otherwise be lost.
            bool blnGiftCardReceipt = false;
            string strGiftCardSignatureSection = string.Empty;

            try
            {
                // Only a host customer receipt whose trimmed text begins with "GIFT CARD" counts;
                // leading spaces are ignored, so "  GIFT CARD BAL..." matches, while an empty or
                // whitespace-only receipt never does.
                if (!string.IsNullOrWhiteSpace(m_Response[0].recpt_customer)
                    && m_Response[0].recpt_customer.Trim().StartsWith("GIFT CARD"))
                {
                    blnGiftCardReceipt = true;
                    strGiftCardSignatureSection = m_Response[0].recpt_customer;
                }

                // This starting value is overwritten by the TryParse below, which sets it to 0 on
                // failure; the line after the parse restores 38 in that case.
                int effectiveReceiptWidth = 38;

                // Each recognised template name selects a matched customer/merchant resource pair.
                // Any other value, including an unset one, falls through to the ECR pair.
                switch (GlobalParams.ReceiptTemplate)
                {
                    case "ECR":
                        strCustomerCopyTemplate = BeldeTra.Properties.Resources.RECEIPTS_CRDB_CUSTOMER_ECR;
                        strMerchantCopyTemplate = BeldeTra.Properties.Resources.RECEIPTS_CRDB_MERCHANT_ECR;
                        break;
                    case "TERMINAL":
                        strCustomerCopyTemplate = BeldeTra.Properties.Resources.RECEIPTS_CRDB_CUSTOMER_TERMINAL;
                        strMerchantCopyTemplate = BeldeTra.Properties.Resources.RECEIPTS_CRDB_MERCHANT_TERMINAL;
                        break;
                    case "SHARP":
                        strCustomerCopyTemplate = BeldeTra.Properties.Resources.RECEIPTS_CRDB_CUSTOMER_SHARP;
                        strMerchantCopyTemplate = BeldeTra.Properties.Resources.RECEIPTS_CRDB_MERCHANT_SHARP;
                        break;
                    case "TD":
                        strCustomerCopyTemplate = BeldeTra.Properties.Resources.RECEIPTS_CRDB_CUSTOMER_TD;
                        strMerchantCopyTemplate = BeldeTra.Properties.Resources.RECEIPTS_CRDB_MERCHANT_TD;
                        break;
                    default:
                        strCustomerCopyTemplate = BeldeTra.Properties.Resources.RECEIPTS_CRDB_CUSTOMER_ECR;
                        strMerchantCopyTemplate = BeldeTra.Properties.Resources.RECEIPTS_CRDB_MERCHANT_ECR;
                        break;
                }

                // The width is read only from the merchant template. The template must parse as
                // XML with a RECEIPT root carrying a WIDTH attribute; a missing element or
                // attribute raises an exception here, which sends control to the hand-built
                // fallback in the catch block.
                var documentSettings = new XmlDocument() { InnerXml = strMerchantCopyTemplate };
                // A non-numeric WIDTH such as "wide" makes TryParse fail and leave 0, so the
                // fallback value of 38 is reassigned.
                if (!Int32.TryParse(documentSettings["RECEIPT"].Attributes["WIDTH"].InnerText, out effectiveReceiptWidth))
                {
                    effectiveReceiptWidth = 38;
                }

                // The host receipt is kept as-is unless it is empty or any of its CRLF-separated
                // lines is longer than the template width. Example: with WIDTH 38, a host line of
                // 45 characters forces both copies to be rebuilt from the templates, while lines
                // of 38 or fewer leave the host text untouched.
                if (String.IsNullOrEmpty(m_Response[0].recpt_customer) ||
                    m_Response[0].recpt_customer.Split(new string[] { "\r\n" }, StringSplitOptions.None)
                    .Where(x => x.Length > effectiveReceiptWidth).Count() > 0)
                {

                    String strTempMerchant, strTest;

                    // The last argument is false for the merchant copy and true for the customer
                    // copy. BuildReceiptByTemplate fills each template from this object's state;
                    // any exception it raises lands in the fallback catch.
                    strTempMerchant = BuildReceiptByTemplate(objCrDBSetup, strMerchantCopyTemplate, false);
                    strTest = BuildReceiptByTemplate(objCrDBSetup, strCustomerCopyTemplate, true);

                    // When earlier failed responses are recorded, the new declined receipt is
                    // added after the existing text so the earlier ones stay on the printout.
                    // Concatenating onto a null string in C# simply yields the new text.
                    if (m_FailedResponses != null)
                    {
                        //Just append our new declined trans
                        m_Response[0].recpt_customer = m_Response[0].recpt_customer + strTest;
                        m_Response[0].recpt_merchant = m_Response[0].recpt_merchant + strTempMerchant;

                    }
                    else
                    {
                        // With no earlier failures, the rebuilt copies replace whatever the host
                        // sent.
                        m_Response[0].recpt_customer = strTest;
                        m_Response[0].recpt_merchant = strTempMerchant;
                    }
                }

                // The saved gift card text is added after a blank line to both copies, whether or
                // not they were rebuilt above.
                if (blnGiftCardReceipt)
                {
                    m_Response[0].recpt_customer += string.Format("\r\n\r\n{0}", strGiftCardSignatureSection);
                    m_Response[0].recpt_merchant += string.Format("\r\n\r\n{0}", strGiftCardSignatureSection);
                }
            }
            catch (Exception ex)
            {

                // Starts as null so the finally block can tell whether a connection was ever
                // obtained before it closes and disposes it.
                SqlConnection conn = null;
                // One adapter fills two label tables. dtblRsEn receives labels in the terminal's
                // configured language, and dtblRs receives labels in the customer's language.
                // dtblRsEn supplies the labels for strTempCust and dtblRs those for
                // strTempMerchant throughout this block.
                tblReceiptTextTableAdapter RspAdptEn = new tblReceiptTextTableAdapter();
                dtsOtherSettings.tblReceiptTextDataTable dtblRsEn = new dtsOtherSettings.tblReceiptTextDataTable();
                dtsOtherSettings.tblReceiptTextDataTable dtblRs = new dtsOtherSettings.tblReceiptTextDataTable();
                Tools tool = new Tools();
                String strTempMerchant = "", strTempCust = "";
                // Holds the amount before surcharge and tip, in currency units. It stays 0 when
                // processed_amt is blank.
                decimal subTotal = 0;

                try
                {
                    // The connection is opened here and assigned to the adapter below, so both
                    // Fill calls run on it. It is closed and disposed in the finally block.
                    conn = DBServer.DBCnn;
                    conn.Open();

                    RspAdptEn.Connection = conn;
                    // Loads the "CRDB" label row for the terminal language from
                    // GlobalParams.PAYLSetup.LangCode.
                    RspAdptEn.Fill(dtblRsEn, "CRDB", GlobalParams.PAYLSetup.LangCode);

                    // A customer language that is null or empty defaults to the terminal language.
                    // Both tables then hold the same language, and the response row keeps the
                    // defaulted value for later use.
                    if (m_Response[0].Iscust_langNull())
                    {
                        m_Response[0].cust_lang = GlobalParams.PAYLSetup.LangCode;
                    }
                    else if (string.IsNullOrEmpty(m_Response[0].cust_lang))
                    {
                        m_Response[0].cust_lang = GlobalParams.PAYLSetup.LangCode;
                    }

                    // Loads the "CRDB" label row for the customer's language, which may be the
                    // defaulted one.
                    RspAdptEn.Fill(dtblRs, "CRDB", m_Response[0].cust_lang);

                    // A blank TerminalID is filled in through GetTerminalInfo before it is read in
                    // the register line and the multi-terminal line below; the settings object is
                    // passed by ref.
                    if (string.IsNullOrEmpty(objCrDBSetup.TerminalID))
                    {
                        GetTerminalInfo(ref objCrDBSetup);
                    }

                    // An empty result would make every dtblRsEn[0] access below throw, so a
                    // built-in English row is added. Its arguments are positional and must follow
                    // the column order of the generated AddtblReceiptTextRow signature; inserting
                    // or moving one value shifts every label after it. Passing null stores DBNull
                    // in that column.
                    if (dtblRsEn.Count == 0)
                    {
                        dtblRsEn.AddtblReceiptTextRow("CRDB", "ENG", "Merchant#", "Log#", "Reg#", "Term#", "Card#",
                                                        "Auth#", "Total:", "Inv#", "Link#", "Customer Copy", "Merchant Copy", "PURCHASE", "REFUND",
                                                        "VOID", "Tip Amt:", "*** APPROVED ***", null, null, null, null, null, null, null, null, null,
                                                        "Tran#", "Trace:", "SAVING", "CHEQUING", "DEFAULT", "Chip", "Swiped", "Proximity", "Manual",
                                                        "Manual", "Other", null, "AID:", "TVR:", "TSI:", "DUPLICATE", "Exp Date", "Card Type",
                                                        "Name: ", "AIP",
                                                        "CVMR", "ATC", "PS", "UP#", "IAD", "IAC", "DN=", "DF=", "OL=", "Signature", null, "Account",
                                                        "TRANSACTION RECORD",
                                                        "TTQ", "CTQ", "PURCHASE CORRECTION", "RETURN CORRECTION", "DEMO MODE", "SEQ:", "Cashier:",
                                                        "TIP ADJUSTMENT", "ORIGINAL PURCHASE", "Ref:", "CREDIT CARD", "DEBIT CARD", "", "", "", "", "",
                                                        "Tip:", "CASH", "Batch:", "Declined", "CVD Resp ", "TC:", "TCD:", "", "", "","Donation:","Bank Resp:");
                    }

                    // Same safeguard for the customer-language table. This row differs from the
                    // one above in that it passes null where the other passes "*** APPROVED ***"
                    // and "Tran#".
                    if (dtblRs.Count == 0)
                    {
                        dtblRs.AddtblReceiptTextRow("CRDB", "ENG", "Merchant#", "Log#", "Reg#", "Term#", "Card#",
                                                        "Auth#", "Total:", "Inv#", "Link#", "Customer Copy", "Merchant Copy", "PURCHASE", "REFUND",
                                                        "VOID", "Tip Amt:", null, null, null, null, null, null, null, null, null, null, null,
                                                        "Trace:", "SAVING", "CHEQUING", "DEFAULT", "Chip", "Swiped", "Proximity", "Manual",
                                                        "Manual", "Other", null, "AID:", "TVR:", "TSI:", "DUPLICATE", "Exp Date", "Card Type",
                                                        "Name: ", "AIP",
                                                        "CVMR", "ATC", "PS", "UP#", "IAD", "IAC", "DN=", "DF=", "OL=", "Signature", null, "Account",
                                                        "TRANSACTION RECORD",
                                                        "TTQ", "CTQ", "PURCHASE CORRECTION", "RETURN CORRECTION", "DEMO MODE", "SEQ:", "Cashier:",
                                                        "TIP ADJUSTMENT", "ORIGINAL PURCHASE", "Ref:", "CREDIT CARD", "DEBIT CARD", "", "", "", "", "",
                                                        "Tip:", "CASH", "Batch:", "Declined", "CVD Resp ", "TC:", "TCD:", "", "", "", "Donation:","Bank Resp:");
                    }

                    // The transaction header is optional in the label row, so it is checked for
                    // null before it is centred on the 38-column line.
                    if (!dtblRs[0].Istrans_headerNull())
                    {
                        strTempMerchant += tool.FormatString(38, dtblRs[0].trans_header, PayLTool.Tools.StringJustify.CENTER) + "\r\n";
                        strTempCust += tool.FormatString(38, dtblRs[0].trans_header, PayLTool.Tools.StringJustify.CENTER) + "\r\n";
                    }

                    if (!m_Response[0].IsheaderNull())
                    {
                        // A host header uses "|" as its line separator. For example, "STORE
                        // 12|MAIN ST" prints as two lines on both copies.
                        string strHeader = m_Response[0].header.Replace("|", "\r\n");
                        strTempCust += strHeader + "\r\n";
                        strTempMerchant += strHeader + "\r\n";
                    }
                    // Demo mode adds a centred demo banner, using each copy's own label table.
                    if (m_Response[0].Demo)
                    {
                        strTempCust += tool.FormatString(38, dtblRsEn[0].Demo, PayLTool.Tools.StringJustify.CENTER) + "\r\n";
                        strTempMerchant += tool.FormatString(38, dtblRs[0].Demo, PayLTool.Tools.StringJustify.CENTER) + "\r\n";
                    }

                    // Prefers the merchant ID returned by the host and otherwise uses
                    // GlobalParams.DefaultCRDBMerchantID. If neither is set, no merchant line is
                    // printed.
                    if (!m_Response[0].IsmerchantIdNull())
                    {
                        strTempMerchant += tool.FormatString(38, dtblRs[0].merc + " " + m_Response[0].merchantId, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        strTempCust += tool.FormatString(38, dtblRsEn[0].merc + " " + m_Response[0].merchantId, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                    }
                    else if (!string.IsNullOrEmpty(GlobalParams.DefaultCRDBMerchantID))
                    {
                        strTempMerchant += tool.FormatString(38, dtblRs[0].merc + " " + GlobalParams.DefaultCRDBMerchantID, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        strTempCust += tool.FormatString(38, dtblRsEn[0].merc + " " + GlobalParams.DefaultCRDBMerchantID, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                    }

                    if (!m_Response[0].Isterminal_idNull())
                    {
                        strTempMerchant += tool.FormatString(38, dtblRs[0].term + " " + m_Response[0].terminal_id, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        strTempCust += tool.FormatString(38, dtblRsEn[0].term + " " + m_Response[0].terminal_id, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                    }

                    // Builds fixed columns: location label plus location padded to 10 characters,
                    // then register label plus register number padded to 10. For example, a
                    // location pair of "L#7" becomes "L#7" followed by 7 spaces, so the next field
                    // always starts at column 11.
                    String strText = (dtblRs[0].loc + GlobalParams.PAYLSetup.Loc).PadRight(10, ' ') +
                                     (dtblRs[0].reg + m_Response[0].register).PadRight(10, ' ');

                    // The third column is chosen by precedence: the response's req_trans_id, then
                    // the request's, then the terminal ID, but only when the terminal is not in
                    // single-terminal mode. It is padded to 17, so the whole line is at most 37
                    // characters before FormatString fits it to 38.
                    if (!m_Response[0].Isreq_trans_idNull())
                        strText += (dtblRs[0].future_10 + m_Response[0].req_trans_id).PadRight(17);
                    else if (!m_Request[0].Isreq_trans_idNull())
                    {
                        strText += (dtblRs[0].future_10 + m_Request[0].req_trans_id).PadRight(17);
                    }
                    else if (!string.IsNullOrEmpty(objCrDBSetup.TerminalID) && !objCrDBSetup.SingleTerm)
                        strText += (dtblRs[0].term + objCrDBSetup.TerminalID).PadRight(17);

                    strTempMerchant += tool.FormatString(38, strText, PayLTool.Tools.StringJustify.LEFT) + "\r\n";

                    // The cashier line is appended raw, without FormatString, so a long cashier
                    // name is not fitted to the 38-column width.
                    if (!m_Request[0].IscashierNull())
                    {
                        strTempMerchant += dtblRs[0].cashier + " " + m_Request[0].cashier + "\r\n";
                    }

                    // Repeats the same three-column layout for the other copy, using the
                    // terminal-language labels.
                    strText = (dtblRsEn[0].loc + GlobalParams.PAYLSetup.Loc).PadRight(10, ' ') +
                              (dtblRsEn[0].reg + m_Response[0].register).PadRight(10, ' ');

                    if (!m_Response[0].Isreq_trans_idNull())
                        strText += (dtblRsEn[0].future_10 + m_Response[0].req_trans_id).PadRight(17);
                    else if (!m_Request[0].Isreq_trans_idNull())
                    {
                        strText += (dtblRsEn[0].future_10 + m_Request[0].req_trans_id).PadRight(17);
                    }
                    else if (!string.IsNullOrEmpty(objCrDBSetup.TerminalID) && !objCrDBSetup.SingleTerm)
                        strText += (dtblRsEn[0].term + objCrDBSetup.TerminalID).PadRight(17);

                    strTempCust += tool.FormatString(38, strText, PayLTool.Tools.StringJustify.LEFT) + "\r\n";

                    if (!m_Request[0].IscashierNull())
                    {
                        strTempCust += dtblRsEn[0].cashier + " " + m_Request[0].cashier + "\r\n";
                    }

                    // When the terminal ID did not appear in the register line because a
                    // req_trans_id took that column, this line adds it on its own. It is added to
                    // the merchant text only.
                    if (!string.IsNullOrEmpty(objCrDBSetup.TerminalID) && !objCrDBSetup.SingleTerm &&
                        !m_Response[0].Isreq_trans_idNull())
                        strTempMerchant += tool.FormatString(38, dtblRs[0].term + " " + objCrDBSetup.TerminalID,
                                                        PayLTool.Tools.StringJustify.LEFT) + "\r\n";

                    // Action types 10, 11 and 12 print the refund label, and 30 prints a void
                    // label. For a void, RetrieveOriginalActionType decides between void-refund
                    // and void-purchase. Every other code prints the sale label.
                    switch (m_Request[0].action_type)
                    {
                        case "10":
                        case "12":
                        case "11":
                            strTempCust += tool.FormatString(38, dtblRsEn[0].refund, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                            strTempMerchant += tool.FormatString(38, dtblRs[0].refund, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                            break;
                        case "30":
                            switch (RetrieveOriginalActionType())
                            {
                                case "10":
                                case "12":
                                case "11":
                                    strTempCust += tool.FormatString(38, dtblRsEn[0].void_refund, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                                    strTempMerchant += tool.FormatString(38, dtblRs[0].void_refund, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                                    break;
                                default:
                                    strTempCust += tool.FormatString(38, dtblRsEn[0].void_purchase, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                                    strTempMerchant += tool.FormatString(38, dtblRs[0].void_purchase, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                                    break;
                            }
                            break;
                        default:
                            strTempCust += tool.FormatString(38, dtblRsEn[0].sale, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                            strTempMerchant += tool.FormatString(38, dtblRs[0].sale, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                            break;
                    }
                    string strDate, strTime;

                    // ParseDate derives the printed date and time strings from the response's
                    // transaction date, transaction time and payl_trn_time fields.
                    ParseDate(m_Response[0].trans_date, m_Response[0].trans_time, m_Response[0].payl_trn_time, out strDate, out strTime);

                    strTempMerchant += tool.FormatString(38, strDate, strTime, "") + "\r\n";
                    strTempCust += tool.FormatString(38, strDate, strTime, "") + "\r\n";
                    // card_no must have at least 4 characters, or Substring throws and the whole
                    // fallback is abandoned. This masked copy keeps only the last 4 digits, padded
                    // back to full length with X. Example: "4111111111111111" becomes
                    // "XXXXXXXXXXXX1111". Both copies print this masked form.
                    if (!m_Response[0].Iscard_noNull())
                    {
                        // When the host supplies an entry code, it shares the line with the masked
                        // card number. Otherwise the masked number is printed left-justified
                        // alone.
                        if (!m_Response[0].IsHostCardEntryCodeNull())
                        {
                            strTempMerchant += tool.FormatString(38, dtblRs[0].card_no + " " + m_Response[0].card_no.Substring(m_Response[0].card_no.Length - 4).PadLeft(m_Response[0].card_no.Length, 'X'), m_Response[0].HostCardEntryCode, "") + "\r\n";
                            strTempCust += tool.FormatString(38, dtblRsEn[0].card_no + " " + m_Response[0].card_no.Substring(m_Response[0].card_no.Length - 4).PadLeft(m_Response[0].card_no.Length, 'X'), m_Response[0].HostCardEntryCode, "") + "\r\n";
                        }
                        else
                        {
                            strTempMerchant += tool.FormatString(38, dtblRs[0].card_no + " " + m_Response[0].card_no.Substring(m_Response[0].card_no.Length - 4).PadLeft(m_Response[0].card_no.Length, 'X'), PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                            strTempCust += tool.FormatString(38, dtblRsEn[0].card_no + " " + m_Response[0].card_no.Substring(m_Response[0].card_no.Length - 4).PadLeft(m_Response[0].card_no.Length, 'X'), PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        }
                    }
                    strText = string.Empty;
                    if (!m_Response[0].Iscard_entry_modeNull())
                    {

                        switch (m_Response[0].card_entry_mode)
                        {
                            case "S":
                                strText = dtblRsEn[0].entry_swipe;
                                break;
                            case "I":
                                strText = dtblRsEn[0].entry_chip;
                                break;
                            case "M":
                                strText = dtblRsEn[0].entry_manual;
                                break;
                            case "C":
                                strText = dtblRsEn[0].entry_tap;
                                break;
                            case "N":
                                strText = dtblRsEn[0].entry_not_present;
                                break;
                            case "O":
                                strText = dtblRsEn[0].entry_other;
                                break;
                            default:
                                strText = m_Response[0].card_entry_mode;
                                break;
                        }

                        strTempCust += tool.FormatString(38, strText, PayLTool.Tools.StringJustify.LEFT) + "\r\n";

                        //process again in the required language for the customer copy.
                        switch (m_Response[0].card_entry_mode)
                        {
                            case "S":
                                strText = dtblRs[0].entry_swipe;
                                break;
                            case "I":
                                strText = dtblRs[0].entry_chip;
                                break;
                            case "M":
                                strText = dtblRs[0].entry_manual;
                                break;
                            case "C":
                                strText = dtblRs[0].entry_tap;
                                break;
                            case "N":
                                strText = dtblRs[0].entry_not_present;
                                break;
                            case "O":
                                strText = dtblRs[0].entry_other;
                                break;
                            default:
                                strText = m_Response[0].card_entry_mode;
                                break;
                        }

                        strTempMerchant += tool.FormatString(38, strText, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                    }
                    // The card type text prefers HostCardType and uses card_type when the host
                    // type is null. It is combined with the expiry, the account or shown alone
                    // below.
                    if (!m_Response[0].IsHostCardTypeNull())
                    {
                        strText = m_Response[0].HostCardType;
                    }
                    else
                    {
                        strText = m_Response[0].card_type;
                    }
                    // The expiry is split after two characters, so "1225" prints as "12/25". A
                    // value shorter than two characters throws, and the inner catch then abandons
                    // the fallback with the receipts unchanged.
                    if (!m_Response[0].Iscard_exp_dtNull())
                    {
                        strTempMerchant += tool.FormatString(38, dtblRs[0].exp_date + " " + m_Response[0].card_exp_dt.Substring(0, 2) + "/" + m_Response[0].card_exp_dt.Substring(2),
                                                        dtblRs[0].card_type + " " + strText, "") + "\r\n";
                        strTempCust += tool.FormatString(38, dtblRsEn[0].exp_date + " " + m_Response[0].card_exp_dt.Substring(0, 2) + "/" + m_Response[0].card_exp_dt.Substring(2),
                                                        dtblRsEn[0].card_type + " " + strText, "") + "\r\n";
                    }
                    else if (!m_Response[0].IsaccountNull())
                    {
                        String strTemp = "";
                        if (!m_Response[0].IsaccountNull())
                        {
                            switch (m_Response[0].account)
                            {
                                case "0": strTemp = dtblRsEn[0].acct_default; break;
                                case "1": strTemp = dtblRsEn[0].acct_sav; break;
                                case "2": strTemp = dtblRsEn[0].acct_cheq; break;
                            }
                        }

                        strTempCust += tool.FormatString(38, dtblRsEn[0].account + " " + strTemp, dtblRsEn[0].card_type + " " + strText, "") + "\r\n";

                        strTemp = "";
                        if (!m_Response[0].IsaccountNull())
                        {
                            switch (m_Response[0].account)
                            {
                                case "0": strTemp = dtblRs[0].acct_default; break;
                                case "1": strTemp = dtblRs[0].acct_sav; break;
                                case "2": strTemp = dtblRs[0].acct_cheq; break;
                            }
                        }

                        strTempMerchant += tool.FormatString(38, dtblRs[0].account + " " + strTemp, dtblRs[0].card_type + " " + strText, "") + "\r\n";
                    }
                    else
                    {
                        // With neither expiry nor account, the card type line is right-justified
                        // on its own.
                        strTempMerchant += tool.FormatString(38, dtblRs[0].card_type + " " + strText, PayLTool.Tools.StringJustify.RIGHT) + "\r\n";
                        strTempCust += tool.FormatString(38, dtblRsEn[0].card_type + " " + strText, PayLTool.Tools.StringJustify.RIGHT) + "\r\n";
                    }
                    if (!m_Response[0].Iscust_nameNull())
                    {
                        strTempMerchant += tool.FormatString(38, dtblRs[0].cust_name + " " + m_Response[0].cust_name, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        strTempCust += tool.FormatString(38, dtblRsEn[0].cust_name + " " + m_Response[0].cust_name, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                    }
                    // The EMV application ID and label share one line when both exist. If only one
                    // is present, the ID is left-justified and the label right-justified.
                    if (!m_Response[0].Isemv_aidNull())
                    {
                        if (!m_Response[0].Isemv_app_labelNull())
                        {
                            strTempMerchant += tool.FormatString(38, m_Response[0].emv_aid, m_Response[0].emv_app_label, "") + "\r\n";
                            strTempCust += tool.FormatString(38, m_Response[0].emv_aid, m_Response[0].emv_app_label, "") + "\r\n";
                        }
                        else
                        {
                            strTempMerchant += tool.FormatString(38, m_Response[0].emv_aid, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                            strTempCust += tool.FormatString(38, m_Response[0].emv_aid, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        }
                    }
                    else if (!m_Response[0].Isemv_app_labelNull())
                    {
                        strTempMerchant += tool.FormatString(38, m_Response[0].emv_app_label, PayLTool.Tools.StringJustify.RIGHT) + "\r\n";
                        strTempCust += tool.FormatString(38, m_Response[0].emv_app_label, PayLTool.Tools.StringJustify.RIGHT) + "\r\n";
                    }
                    if (!m_Response[0].IstraceNull())
                    {
                        strTempMerchant += tool.FormatString(38, dtblRs[0].trace + " " + m_Response[0].trace, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        strTempCust += tool.FormatString(38, dtblRsEn[0].trace + " " + m_Response[0].trace, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                    }

                    // The invoice number pairs with the payl transaction ID when present.
                    // Otherwise the payl ID is printed right-justified alone.
                    if (!m_Response[0].Isinvoice_noNull())
                    {
                        strTempMerchant += tool.FormatString(38, dtblRs[0].inv_no + " " + m_Response[0].invoice_no,
                                                        dtblRs[0].payl_no + " " + m_Response[0].payl_trans_id, "") + "\r\n";
                        strTempCust += tool.FormatString(38, dtblRsEn[0].inv_no + " " + m_Response[0].invoice_no,
                                                        dtblRsEn[0].payl_no + " " + m_Response[0].payl_trans_id, "") + "\r\n";
                    }
                    else
                    {
                        strTempMerchant += tool.FormatString(38, dtblRs[0].payl_no + " " + m_Response[0].payl_trans_id, PayLTool.Tools.StringJustify.RIGHT) + "\r\n";
                        strTempCust += tool.FormatString(38, dtblRsEn[0].payl_no + " " + m_Response[0].payl_trans_id, PayLTool.Tools.StringJustify.RIGHT) + "\r\n";
                    }

                    // The debit reference number is printed with the future_6 label,
                    // right-justified.
                    if (!m_Response[0].Isdebit_rrnNull())
                    {
                        strTempMerchant += tool.FormatString(38, dtblRs[0].future_6 + " " + m_Response[0].debit_rrn, PayLTool.Tools.StringJustify.RIGHT) + "\r\n";
                        strTempCust += tool.FormatString(38, dtblRsEn[0].future_6 + " " + m_Response[0].debit_rrn, PayLTool.Tools.StringJustify.RIGHT) + "\r\n";
                    }

                    // This EMV section, covering TVR and TSI here and running through the IAC
                    // lines below, is appended only to strTempCust. Each pair shares a line when
                    // both values exist. Otherwise the first value is printed left-justified or
                    // the second right-justified.
                    if (!m_Response[0].Isemv_tvrNull())
                    {
                        if (!m_Response[0].Isemv_tsiNull())
                        {
                            strTempCust += tool.FormatString(38, dtblRsEn[0].EMV_tvr + " " + m_Response[0].emv_tvr,
                                                            dtblRsEn[0].EMV_tsi + " " + m_Response[0].emv_tsi, "") + "\r\n";
                        }
                        else
                        {
                            strTempCust += tool.FormatString(38, dtblRsEn[0].EMV_tvr + " " + m_Response[0].emv_tvr, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        }
                    }
                    else
                    {
                        if (!m_Response[0].Isemv_tsiNull())
                        {
                            strTempCust += tool.FormatString(38, dtblRsEn[0].EMV_tsi + " " + m_Response[0].emv_tsi, PayLTool.Tools.StringJustify.RIGHT) + "\r\n";
                        }
                    }

                    if (!m_Response[0].Isemv_rfidttqNull())
                    {
                        if (!m_Response[0].Isemv_rfidctqNull())
                        {
                            strTempCust += tool.FormatString(38, dtblRsEn[0].emv_ttq + " " + m_Response[0].emv_rfidttq,
                                                            m_Response[0].emv_rfidctq, "") + "\r\n";
                        }
                        else
                        {
                            strTempCust += tool.FormatString(38, dtblRsEn[0].emv_ttq + " " + m_Response[0].emv_rfidttq, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        }
                    }
                    else
                    {
                        if (!m_Response[0].Isemv_rfidctqNull())
                        {
                            strTempCust += tool.FormatString(38, m_Response[0].emv_rfidctq, PayLTool.Tools.StringJustify.RIGHT) + "\r\n";
                        }
                    }

                    // The cryptogram line needs both its type and its value; either one missing
                    // skips the line.
                    if (!m_Response[0].Isemv_acNull() && !m_Response[0].Isemv_ac_typeNull())
                    {
                        strTempCust += tool.FormatString(38, m_Response[0].emv_ac_type + " " + m_Response[0].emv_ac, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                    }

                    if (!m_Response[0].Isemv_aipNull())
                    {
                        if (!m_Response[0].Isemv_cmvrNull())
                        {
                            strTempCust += tool.FormatString(38, dtblRsEn[0].emv_aip + " " + m_Response[0].emv_aip, dtblRsEn[0].emv_cmvr + " " + m_Response[0].emv_cmvr, "") + "\r\n";
                        }
                        else
                        {
                            strTempCust += tool.FormatString(38, dtblRsEn[0].emv_aip + " " + m_Response[0].emv_aip, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        }
                    }
                    else
                    {
                        if (!m_Response[0].Isemv_cmvrNull())
                        {
                            strTempCust += tool.FormatString(38, dtblRsEn[0].emv_cmvr + " " + m_Response[0].emv_cmvr, PayLTool.Tools.StringJustify.RIGHT) + "\r\n";
                        }
                    }

                    // The block runs when ATC or PS is present, or when UPD is present. ATC and PS
                    // are joined with three spaces into strText, and UPD then either shares the
                    // line or is printed right-justified alone when strText is empty.
                    if (!(m_Response[0].Isemv_atcNull() && m_Response[0].Isemv_psNull()) || !m_Response[0].Isemv_updNull())
                    {
                        strText = string.Empty;
                        if (!m_Response[0].Isemv_atcNull())
                        {
                            strText += dtblRsEn[0].emv_atc + " " + m_Response[0].emv_atc;
                        }
                        if (!m_Response[0].Isemv_psNull())
                        {
                            if (strText != string.Empty) strText += "   ";
                            strText += dtblRsEn[0].emv_ps + " " + m_Response[0].emv_ps;
                        }
                        if (!m_Response[0].Isemv_updNull())
                        {
                            if (strText == string.Empty)
                                strTempCust += tool.FormatString(38, dtblRsEn[0].emv_upd + " " + m_Response[0].emv_upd, PayLTool.Tools.StringJustify.RIGHT) + "\r\n";
                            else
                                strTempCust += tool.FormatString(38, strText, dtblRsEn[0].emv_upd + " " + m_Response[0].emv_upd, "") + "\r\n";
                        }
                        else
                        {
                            strTempCust += tool.FormatString(38, strText, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        }
                    }

                    if (!m_Response[0].Isemv_iadNull())
                    {
                        strTempCust += tool.FormatString(38, dtblRsEn[0].emv_iad + " " + m_Response[0].emv_iad, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                    }

                    // The IAC values are printed in pairs. Denial and default share a line when
                    // both exist, and the online value always gets its own line.
                    if (!m_Response[0].Isemv_iacdnNull())
                    {
                        if (!m_Response[0].Isemv_iacdfNull())
                        {
                            strTempCust += tool.FormatString(38, dtblRsEn[0].emv_iac + " " + dtblRsEn[0].emv_iacdn + m_Response[0].emv_iacdn,
                                                            dtblRsEn[0].emv_iacdf + " " + m_Response[0].emv_iacdf, "") + "\r\n";
                        }
                        else
                        {
                            strTempCust += tool.FormatString(38, dtblRsEn[0].emv_iac + " " + dtblRsEn[0].emv_iacdn + " " + m_Response[0].emv_iacdn, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        }
                    }
                    else
                    {
                        if (!m_Response[0].Isemv_iacdfNull())
                        {
                            strTempCust += tool.FormatString(38, dtblRsEn[0].emv_iac + " ",
                                                            dtblRsEn[0].emv_iacdf + " " + m_Response[0].emv_iacdf, "") + "\r\n";
                        }
                    }

                    if (!m_Response[0].Isemv_iacolNull())
                    {
                        strTempCust += tool.FormatString(38, dtblRsEn[0].emv_iac + " " + dtblRsEn[0].emv_iacol + " " + m_Response[0].emv_iacol,
                                                        PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                    }

                    // Amounts arrive as integer cents. Example: processed_amt "1250", surcharge
                    // "150", tip "100" gives 12.50 - 1.50 - 1.00 = 10.00. A non-numeric amount
                    // makes decimal.Parse throw, which ends the fallback in the inner catch.
                    if (!string.IsNullOrWhiteSpace(m_Response[0].processed_amt))
                    {
                        subTotal = decimal.Parse(m_Response[0].processed_amt) / 100;
                    }

                    if (!m_Response[0].IssurchargeNull())
                    {
                        subTotal -= decimal.Parse(m_Response[0].surcharge) / 100;
                    }

                    if (!string.IsNullOrEmpty(m_Response[0].tip_amt))
                    {
                        subTotal -= decimal.Parse(m_Response[0].tip_amt) / 100;
                    }

                    // The breakdown is printed only when surcharge or tip changed the subtotal. In
                    // the example above, 10.00 differs from 12.50, so the sale or refund line
                    // shows the 10.00 subtotal and the surcharge and tip lines follow. The "c"
                    // format uses the current culture's currency symbol and decimals.
                    if (!string.IsNullOrWhiteSpace(m_Response[0].processed_amt) && subTotal != decimal.Parse(m_Response[0].processed_amt) / 100)
                    {
                        switch (m_Request[0].action_type)
                        {
                            case "10":
                            case "12":
                            case "11":
                                strTempCust += tool.FormatString(38, dtblRsEn[0].refund, subTotal.ToString("c"), "") + "\r\n";
                                strTempMerchant += tool.FormatString(38, dtblRs[0].refund, subTotal.ToString("c"), "") + "\r\n";
                                break;
                            // For a void, the breakdown prints only the void label without an
                            // amount, chosen by the original action type as above.
                            case "30":
                                switch (RetrieveOriginalActionType())
                                {
                                    case "10":
                                    case "12":
                                    case "11":
                                        strTempCust += tool.FormatString(38, dtblRsEn[0].void_refund, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                                        strTempMerchant += tool.FormatString(38, dtblRs[0].void_refund, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                                        break;
                                    default:
                                        strTempCust += tool.FormatString(38, dtblRsEn[0].void_purchase, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                                        strTempMerchant += tool.FormatString(38, dtblRs[0].void_purchase, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                                        break;
                                }
                                break;
                            default:
                                strTempCust += tool.FormatString(38, dtblRsEn[0].sale, subTotal.ToString("c"), "") + "\r\n";
                                strTempMerchant += tool.FormatString(38, dtblRs[0].sale, subTotal.ToString("c"), "") + "\r\n";
                                break;
                        }

                        if (!m_Response[0].IssurchargeNull())
                        {
                            strTempMerchant += tool.FormatString(38, dtblRs[0].future_4, (decimal.Parse(m_Response[0].surcharge) / 100).ToString("c"), "") + "\r\n";
                            strTempCust += tool.FormatString(38, dtblRsEn[0].future_4, (decimal.Parse(m_Response[0].surcharge) / 100).ToString("c"), "") + "\r\n";
                        }

                        if (!string.IsNullOrEmpty(m_Response[0].tip_amt))
                        {
                            strTempMerchant += tool.FormatString(38, dtblRs[0].future_1, (decimal.Parse(m_Response[0].tip_amt) / 100).ToString("c"), "") + "\r\n";
                            strTempCust += tool.FormatString(38, dtblRsEn[0].future_1, (decimal.Parse(m_Response[0].tip_amt) / 100).ToString("c"), "") + "\r\n";
                        }
                    }
                    else
                    {
                        // With no surcharge or tip, refunds print the refund label and voids the
                        // void_text label. A sale adds no line here and relies on the total line
                        // below.
                        switch (m_Request[0].action_type)
                        {
                            case "10":
                            case "12":
                            case "11":
                                strTempCust += tool.FormatString(38, dtblRsEn[0].refund, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                                strTempMerchant += tool.FormatString(38, dtblRs[0].refund, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                                break;
                            case "30":
                                strTempCust += tool.FormatString(38, dtblRsEn[0].void_text, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                                strTempMerchant += tool.FormatString(38, dtblRs[0].void_text, PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                                break;
                        }
                    }
                    // An empty processed_amt prints a zero total, formatted in the current
                    // culture's currency. Otherwise the total is processed_amt divided by 100.
                    if (String.IsNullOrEmpty(m_Response[0].processed_amt))
                    {
                        strTempMerchant += tool.FormatString(38, dtblRs[0].total + " " + (decimal.Parse("0") / 100).ToString("c"), PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        strTempCust += tool.FormatString(38, dtblRsEn[0].total + " " + (decimal.Parse("0") / 100).ToString("c"), PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                    }

                    else
                    {
                        strTempMerchant += tool.FormatString(38, dtblRs[0].total + " " + (decimal.Parse(m_Response[0].processed_amt) / 100).ToString("c"), PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                        strTempCust += tool.FormatString(38, dtblRsEn[0].total + " " + (decimal.Parse(m_Response[0].processed_amt) / 100).ToString("c"), PayLTool.Tools.StringJustify.LEFT) + "\r\n";
                    }

                    // Each status line prefers the host status text when supplied. When it is
                    // null, the future_3 label is centred instead.
                    if (!m_Response[0].IsHostStatusMerchNull())
                    {
                        strTempCust += tool.FormatString(38, m_Response[0].HostStatusMerch, PayLTool.Tools.StringJustify.CENTER) + "\r\n";
                    }
                    else
                    {
                        strTempCust += tool.FormatString(38, dtblRsEn[0].future_3, PayLTool.Tools.StringJustify.CENTER) + "\r\n";
                    }

                    if (!m_Response[0].IsHostStatusCustNull())
                    {
                        strTempMerchant += tool.FormatString(38, m_Response[0].HostStatusCust, PayLTool.Tools.StringJustify.CENTER) + "\r\n";
                    }
                    else
                    {
                        strTempMerchant += tool.FormatString(38, dtblRs[0].future_3, PayLTool.Tools.StringJustify.CENTER) + "\r\n";
                    }

                    // The copy labels end the texts without a trailing line break.
                    strTempCust += tool.FormatString(38, dtblRsEn[0].merch_copy, PayLTool.Tools.StringJustify.CENTER);
                    strTempMerchant += tool.FormatString(38, dtblRs[0].cust_copy, PayLTool.Tools.StringJustify.CENTER);

                    // The host text in recpt_customer is replaced by the built text only when it
                    // is empty, when splitting it yields no parts, or when any part is longer than
                    // 40 characters. Otherwise the host text is kept. The 40 here is fixed and
                    // independent of the template width used earlier.
                    if (String.IsNullOrEmpty(m_Response[0].recpt_customer))
                    {
                        m_Response[0].recpt_customer = strTempMerchant;

                    }
                    else
                    {
                        string[] strCheck = m_Response[0].recpt_customer.Split(new string[] { "\\r\\n" }, StringSplitOptions.RemoveEmptyEntries);
                        if (strCheck.Length == 0)
                        {
                            m_Response[0].recpt_customer = strTempMerchant;
                        }
                        else
                        {
                            foreach (string s in strCheck)
                            {
                                if (s.Length > 40)
                                {
                                    m_Response[0].recpt_customer = strTempMerchant;
                                    break;
                                }
                            }
                        }
                    }

                    // The same replace-or-keep rule is applied to recpt_merchant.
                    if (String.IsNullOrEmpty(m_Response[0].recpt_merchant))
                    {
                        m_Response[0].recpt_merchant = strTempCust;
                    }
                    else
                    {
                        string[] strCheck = m_Response[0].recpt_merchant.Split(new string[] { "\\r\\n" }, StringSplitOptions.RemoveEmptyEntries);
                        if (strCheck.Length == 0)
                        {
                            m_Response[0].recpt_merchant = strTempCust;
                        }
                        else
                        {
                            foreach (string s in strCheck)
                            {
                                if (s.Length > 40)
                                {
                                    m_Response[0].recpt_merchant = strTempCust;
                                    break;
                                }
                            }
                        }
                    }
                }
                catch (Exception eq)
                {
                    // Any failure while building the fallback is logged and not rethrown. The
                    // method returns normally, leaving both receipt fields as they were before the
                    // failing step.
                    Logger.WriteLog(eq);
                }
                finally
                {
                    // The connection is closed only if it is open and is then disposed. dtblRs and
                    // the adapter are disposed here as well, whether or not the fallback
                    // succeeded.
                    if (conn != null)
                    {
                        if (conn.State == ConnectionState.Open) conn.Close();
                        conn.Dispose();
                    }

                    dtblRs.Dispose();
                    RspAdptEn.Dispose();
                }
            }
        }
    }
}
