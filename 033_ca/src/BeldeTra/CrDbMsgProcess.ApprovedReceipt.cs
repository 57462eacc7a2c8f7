/*
 * Builds the customer and merchant receipt texts for an approved card transaction and stores them
 * in the first response row. The main path picks a customer and merchant XML template pair by the
 * configured receipt template name. It reads the print width from the merchant template and passes
 * both templates to BuildReceiptByTemplate when the existing customer receipt is empty, is a gift
 * card message, or has a line that is too wide. Any exception on that path drops into a second
 * builder, which assembles both copies line by line from label rows loaded from the database and
 * from response and request fields. Both paths read and write the shared m_Response and m_Request
 * rows, so a receipt is only produced when each holds at least one row.
 */
using System;
using System.Linq;
using System.Xml;
using System.Data.SqlClient;

namespace BeldeTra
{
    internal partial class CrDbMsgProcess : IProcessorTrans
    {
        /// <summary>
        /// receiptWidth is only used by the line-by-line builder in the catch block; the template
        /// path takes its width from the template's WIDTH attribute instead. objCrDBSetup supplies
        /// the terminal id and the single-terminal flag, and the catch path may swap it for
        /// settings looked up by location and register.
        /// </summary>
        protected internal void BuildApprovedReceipt(ClientSettings.CRDBParam objCrDBSetup, int receiptWidth = 38)
        {
            try
            {
                bool isGiftCard = false;
                string giftCardMsg = string.Empty;
                // A customer receipt that starts with GIFT CARD once trimmed is treated as a
                // message rather than a receipt. It is kept in giftCardMsg so it can be added back
                // after the template build overwrites recpt_customer.
                if ((!string.IsNullOrWhiteSpace(m_Response[0].recpt_customer)) &&
                    m_Response[0].recpt_customer.Trim().StartsWith("GIFT CARD"))
                {
                    isGiftCard = true;
                    giftCardMsg = m_Response[0].recpt_customer;
                }
                // Used when the template's WIDTH attribute does not parse as a whole number; it
                // matches the default value of receiptWidth.
                const int defaultReceiptWidth = 38;
                int templateReceiptWidth;
                string template_ecr;
                string template_paytec;
                // Each template name selects a customer template (template_ecr) and a merchant
                // template (template_paytec). Any other value, including null, falls to the ECR
                // pair, because a switch on a null string goes to default.
                switch (GlobalParams.ReceiptTemplate)
                {
                    case "TERMINAL":
                        template_ecr = Properties.Resources.RECEIPTS_CRDB_CUSTOMER_TERMINAL;
                        template_paytec = Properties.Resources.RECEIPTS_CRDB_MERCHANT_TERMINAL;
                        break;
                    case "SHARP":
                        template_ecr = Properties.Resources.RECEIPTS_CRDB_CUSTOMER_SHARP;
                        template_paytec = Properties.Resources.RECEIPTS_CRDB_MERCHANT_SHARP;
                        break;
                    case "TD":
                        template_ecr = Properties.Resources.RECEIPTS_CRDB_CUSTOMER_TD;
                        template_paytec = Properties.Resources.RECEIPTS_CRDB_MERCHANT_TD;
                        break;
                    default:
                        template_ecr = Properties.Resources.RECEIPTS_CRDB_CUSTOMER_ECR;
                        template_paytec = Properties.Resources.RECEIPTS_CRDB_MERCHANT_ECR;
                        break;
                }

                //Add receipt width parsing from XML receipts
                var receiptXmldocument = new XmlDocument
                                         {
                                             InnerXml = template_paytec
                                         };

                // Only the merchant template's width is read, and it is then used to judge the
                // customer receipt's lines as well. If the template has no RECEIPT root or no
                // WIDTH attribute, the XML indexers return null and this line throws. Control then
                // passes to the line-by-line builder in the catch block.
                if (!int.TryParse(receiptXmldocument["RECEIPT"].Attributes["WIDTH"].InnerText, out templateReceiptWidth))
                {
                    templateReceiptWidth = defaultReceiptWidth;
                }

                // The template build runs when there is no customer receipt, when it holds only a
                // gift card message, or when any of its lines is wider than the template width.
                if (string.IsNullOrEmpty(m_Response[0].recpt_customer) || isGiftCard ||
                    m_Response[0].recpt_customer.Split(new string[] { "\r\n" }, StringSplitOptions.None).Any(x => x.Length > templateReceiptWidth))
                {
                    // Both copies are built from the same objCrDBSetup. The last argument is false
                    // for the merchant template and true for the customer template.
                    var MerchantReceipt = BuildReceiptByTemplate(objCrDBSetup, template_paytec,false);
                    var receipt = BuildReceiptByTemplate(objCrDBSetup, template_ecr, true);

                    // When m_FailedResponses is set, the built receipts are appended after
                    // whatever text the response row already holds, so that earlier text prints
                    // first. Otherwise the built text replaces both receipt fields outright.
                    if (m_FailedResponses != null)
                    {
                        m_Response[0].recpt_customer = m_Response[0].recpt_customer + receipt;
                        m_Response[0].recpt_merchant = m_Response[0].recpt_merchant + MerchantReceipt;
                    }
                    else
                    {
                        m_Response[0].recpt_customer = receipt;
                        m_Response[0].recpt_merchant = MerchantReceipt;
                    }
                }

                // The template output has replaced the gift card text, so the saved message is
                // added back to the end of both copies after a blank line.
                if (isGiftCard)
                {
                    m_Response[0].recpt_customer += $"\r\n\r\n{giftCardMsg}";
                    m_Response[0].recpt_merchant += $"\r\n\r\n{giftCardMsg}";
                }
            }
            catch (Exception ex)
            {
                // Any failure on the template path ends here, including a template without a
                // readable width. The error is logged, and both receipts are then rebuilt line by
                // line below.
                Logger.WriteErrorLog("EXEPTION in new Receipt Builder => " + ex.ToString());
                // These are declared outside the inner try so that the finally block can close the
                // connection and dispose the label table and adapter, whether the build succeeds
                // or throws.
                SqlConnection myConnection = null;
                BeldeTra.dtsOtherSettingsTableAdapters.tblReceiptTextTableAdapter daRecp = new BeldeTra.dtsOtherSettingsTableAdapters.tblReceiptTextTableAdapter();
                dtsOtherSettings.tblReceiptTextDataTable dtRecp = new dtsOtherSettings.tblReceiptTextDataTable();
                dtsOtherSettings.tblReceiptTextDataTable dtCustRecpText = new dtsOtherSettings.tblReceiptTextDataTable();
                Tools t = new Tools();
                // merchrecp and custrecp accumulate the merchant and customer copies. Nearly every
                // block below appends one CRLF-terminated line to each, so the order of the blocks
                // is the print order.
                string merchrecp = "";
                string custrecp = "";
                try
                {
                    // Action type 05 is handled as a tip adjustment. IsCancel later suppresses the
                    // total and write-in lines and switches the amount line to the original sale.
                    // bPrintTipLine starts with the same value, but the PT_PRINTTIPLINE setting
                    // below overrides it when that row exists.
                    bool IsCancel = m_Request[0].action_type == "05";
                    bool bPrintTipLine = m_Request[0].action_type == "05";
                    bool bTipLinesPrinted = false;
                    double dOriginalSaleAmt = 0d;
                    decimal dOriginalTotal = 0.0M;
                    string sOriginalTipRequiredTrans = string.Empty;
                    if (IsCancel)
                    {
                        try
                        {
                            // For a tip adjustment that names its original transaction, the
                            // original processed amount is read from tblResponse and divided by
                            // 100, so 2500 becomes 25.00. Single quotes in the id are doubled
                            // before it goes into the query text. A lookup or conversion failure
                            // is ignored: the amount stays at 0, while the id stays set for the
                            // trace line.
                            if (!string.IsNullOrWhiteSpace(m_Request[0].original_trans_id))
                            {
                                sOriginalTipRequiredTrans = m_Request[0].original_trans_id;
                                dOriginalSaleAmt = Convert.ToDouble(DBServer.LookUpValue(string.Format("SELECT [processed_amt] FROM [tblResponse] WHERE [welberio_trans_id]='{0}'", sOriginalTipRequiredTrans.Replace("'", "''")))) / 100;
                            }
                        }
                        catch (Exception) { }
                    }
                    // When the PT_PRINTTIPLINE row exists, its value decides whether the tip,
                    // total and signature write-in lines print. A value that Convert.ToBoolean
                    // cannot read throws, which ends this builder in the inner catch without
                    // writing any receipt.
                    object objResult = DBServer.LookUpValue("SELECT s_value FROM tblServicesExt WHERE s_name = 'PT_PRINTTIPLINE'");
                    if (objResult != null)
                    {
                        bPrintTipLine = Convert.ToBoolean(objResult);
                    }

                    objResult = null;

                    // The connection is opened once here and shared by both Fill calls. The
                    // finally block closes and disposes it.
                    myConnection = DBServer.DBCnn;
                    myConnection.Open();
                    daRecp.Connection = myConnection;

                    // The merchant copy takes its labels in the installation's language code,
                    // while the customer copy takes them in the customer's language.
                    daRecp.Fill(dtRecp, "CRDB", GlobalParams.WELBERIOSetup.LangCode);
                    // A null or empty cust_lang is replaced with the installation language and
                    // written back to the response row, so the second Fill and any later reader
                    // see a value.
                    if (m_Response[0].Iscust_langNull())
                    {
                        m_Response[0].cust_lang = GlobalParams.WELBERIOSetup.LangCode;
                    }
                    else if (string.IsNullOrEmpty(m_Response[0].cust_lang))
                    {
                        m_Response[0].cust_lang = GlobalParams.WELBERIOSetup.LangCode;
                    }
                    daRecp.Fill(dtCustRecpText, "CRDB", m_Response[0].cust_lang);

                    // When no terminal id was configured and the register is neither TPAY nor
                    // TABLEPAY, terminal settings are looked up by the request's location and
                    // register. The result replaces objCrDBSetup only inside this method, because
                    // reassigning a parameter does not change the caller's reference.
                    if ((string.IsNullOrEmpty(objCrDBSetup.TerminalID)) &&
                        (m_Request[0].register != "TPAY") &&
                        (m_Request[0].register != "TABLEPAY"))
                    {
                        objCrDBSetup = new ClientSettings.CRDBParam();

                        ClientSettings settings = new ClientSettings();
                        objCrDBSetup = settings.GetTerminalSettingByLocationRegister(m_Request[0].location, m_Request[0].register);
                    }

                    #region recp text default check
                    // When the language has no label row, one English row is added so that every
                    // dtRecp[0] access below has a row to read. The arguments must follow the
                    // generated AddtblReceiptTextRow column order exactly, and the columns given
                    // null stay null.
                    if (dtRecp.Count == 0)
                    {
                        dtRecp.AddtblReceiptTextRow("CRDB", "ENG", "Merchant#", "Log#", "Reg#", "Term#", "Card#", "Auth#", "Total:", "Inv#", "Link#", "Customer Copy", "Merchant Copy", "PURCHASE", "REFUND", "VOID", "Tip Amt:", "*** APPROVED ***", null, null, null, null, null, null, null, null, null, "Tran#", "Trace:", "SAVING", "CHEQUING", "DEFAULT", "Chip", "Swiped", "Proximity", "Manual", "Manual", "Other", null, "AID:", "TVR:", "TSI:", "DUPLICATE", "Exp Date", "Card Type", "Name: ", "AIP", "CVMR", "ATC", "PS", "UP#", "IAD", "IAC", "DN=", "DF=", "OL=", "Signature", null, "Account", "TRANSACTION RECORD", "TTQ", "CTQ", "PURCHASE CORRECTION", "RETURN CORRECTION", "DEMO MODE", "SEQ:", "Cashier:", "TIP ADJUSTMENT", "ORIGINAL PURCHASE", "Ref:", "CREDIT CARD", "DEBIT CARD", "", "", "", "", "", "Tip:", "CASH", "Batch:", "Declined", "CVD Resp ", "TC:", "TCD:", "", "", "", "Donation:", "Bank Resp:");
                    }

                    // The same English default row covers a customer language with no stored
                    // labels, so dtCustRecpText[0] also always exists past this point.
                    if (dtCustRecpText.Count == 0)
                    {
                        dtCustRecpText.AddtblReceiptTextRow("CRDB", "ENG", "Merchant#", "Log#", "Reg#", "Term#", "Card#", "Auth#", "Total:", "Inv#", "Link#", "Customer Copy", "Merchant Copy", "PURCHASE", "REFUND", "VOID", "Tip Amt:", "*** APPROVED ***", null, null, null, null, null, null, null, null, null, "Tran#", "Trace:", "SAVING", "CHEQUING", "DEFAULT", "Chip", "Swiped", "Proximity", "Manual", "Manual", "Other", null, "AID:", "TVR:", "TSI:", "DUPLICATE", "Exp Date", "Card Type", "Name: ", "AIP", "CVMR", "ATC", "PS", "UP#", "IAD", "IAC", "DN=", "DF=", "OL=", "Signature", null, "Account", "TRANSACTION RECORD", "TTQ", "CTQ", "PURCHASE CORRECTION", "RETURN CORRECTION", "DEMO MODE", "SEQ:", "Cashier:", "TIP ADJUSTMENT", "ORIGINAL PURCHASE", "Ref:", "CREDIT CARD", "DEBIT CARD", "", "", "", "", "", "Tip:", "CASH", "Batch:", "Declined", "CVD Resp ", "TC:", "TCD:", "", "", "", "Donation:", "Bank Resp:");
                    }
                    #endregion

                    // Optional columns are tested with their Is...Null method before being read,
                    // because reading a null column through a typed data row property throws.
                    if (!dtRecp[0].Istrans_headerNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].trans_header, FormattedRecpSide.Center) + "\r\n";
                    }

                    if (!dtCustRecpText[0].Istrans_headerNull())
                    {
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].trans_header, FormattedRecpSide.Center) + "\r\n";
                    }

                    if (!m_Response[0].IsheaderNull())
                    {
                        // The response header uses | as a line separator. It is turned into CRLF,
                        // and the same text goes on both copies without centring.
                        string header = m_Response[0].header.Replace("|", "\r\n");
                        merchrecp += header + "\r\n";
                        custrecp += header + "\r\n";
                    }

                    if (m_Response[0].Demo)
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].Demo, FormattedRecpSide.Center) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].Demo, FormattedRecpSide.Center) + "\r\n";
                    }

                    // The merchant id comes from the response when present, otherwise from the
                    // global default. With neither, no merchant line is printed.
                    if (!m_Response[0].IsmerchantIdNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, (dtRecp[0].merc + " " + m_Response[0].merchantId), FormattedRecpSide.Left) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, (dtCustRecpText[0].merc + " " + m_Response[0].merchantId), FormattedRecpSide.Left) + "\r\n";
                    }
                    else if (!string.IsNullOrEmpty(GlobalParams.DefaultCRDBMerchantID))
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, (dtRecp[0].merc + " " + GlobalParams.DefaultCRDBMerchantID), FormattedRecpSide.Left) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, (dtCustRecpText[0].merc + " " + GlobalParams.DefaultCRDBMerchantID), FormattedRecpSide.Left) + "\r\n";
                    }

                    if (!m_Response[0].Isterminal_idNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, (dtRecp[0].term + " " + m_Response[0].terminal_id), FormattedRecpSide.Left) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, (dtCustRecpText[0].term + " " + m_Response[0].terminal_id), FormattedRecpSide.Left) + "\r\n";

                    }

                    // The location text and the register text are each padded to 10 characters and
                    // the third field to 17, so all three fit in 37 characters on a 38-wide line.
                    // For example, a 6-character location text gains 4 trailing spaces. Below 38
                    // columns, a CRLF is inserted so that the third field starts its own line.
                    string temp = (dtRecp[0].loc + GlobalParams.WELBERIOSetup.Loc).PadRight(10, ' ') + (dtRecp[0].reg + m_Response[0].register).PadRight(10, ' ');
                    // The third field takes the first available of: the response's req_trans_id,
                    // the request's req_trans_id, or the configured terminal id when the setup is
                    // not single-terminal. With none of these, the line holds only location and
                    // register.
                    if (!m_Response[0].Isreq_trans_idNull())
                    {
                        if (receiptWidth < 38)
                        {
                            temp += "\r\n";
                        }
                        temp += (dtRecp[0].future_10 + m_Response[0].req_trans_id).PadRight(17);
                    }
                    else if (!m_Request[0].Isreq_trans_idNull())
                    {
                        if (receiptWidth < 38)
                        {
                            temp += "\r\n";
                        }
                        temp += (dtCustRecpText[0].future_10 + m_Request[0].req_trans_id).PadRight(17);
                    }
                    else if ((!string.IsNullOrEmpty(objCrDBSetup.TerminalID)) && (!objCrDBSetup.SingleTerm))
                    {
                        if (receiptWidth < 38)
                        {
                            temp += "\r\n";
                        }
                        temp += (dtRecp[0].term + objCrDBSetup.TerminalID).PadRight(17);
                    }

                    merchrecp = merchrecp + t.FormatString(receiptWidth, temp, FormattedRecpSide.Left) + "\r\n";
                    // The merchant copy gets its cashier line right after the location line, ahead
                    // of any Term ID line. The customer copy gets its cashier line after the Term
                    // ID line, further down.
                    if (!m_Request[0].IscashierNull() && !string.IsNullOrWhiteSpace(m_Request[0].cashier))
                    {
                        merchrecp = merchrecp + dtRecp[0].cashier + " " + m_Request[0].cashier + "\r\n";
                    }

                    // At 38 columns or more, the customer copy repeats the same three-field line
                    // with customer-language labels. Narrower receipts pass location and register
                    // to the two-value FormatString overload and print the transaction or terminal
                    // id unpadded on a line of its own.
                    if (receiptWidth >= 38)
                    {
                        temp = (dtCustRecpText[0].loc + GlobalParams.WELBERIOSetup.Loc).PadRight(10, ' ') + (dtCustRecpText[0].reg + m_Response[0].register).PadRight(10, ' ');

                        if (!m_Response[0].Isreq_trans_idNull())
                        {
                            temp += (dtCustRecpText[0].future_10 + m_Response[0].req_trans_id).PadRight(17);
                        }
                        else if (!m_Request[0].Isreq_trans_idNull())
                        {
                            temp += (dtCustRecpText[0].future_10 + m_Request[0].req_trans_id).PadRight(17);
                        }
                        else if ((!string.IsNullOrEmpty(objCrDBSetup.TerminalID)) && (!objCrDBSetup.SingleTerm))
                        {
                            temp += (dtCustRecpText[0].term + objCrDBSetup.TerminalID).PadRight(17);
                        }

                        custrecp = custrecp + t.FormatString(receiptWidth, temp, FormattedRecpSide.Left) + "\r\n";
                        // The request's terminal number is added to both copies under a fixed
                        // English label. The narrow-width branch below does the same.
                        if (!m_Request[0].Isterminal_noNull())
                        {
                            custrecp = custrecp + "Term ID: " + m_Request[0].terminal_no + "\r\n";
                            merchrecp = merchrecp + "Term ID: " + m_Request[0].terminal_no + "\r\n";
                        }
                    }
                    else
                    {
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].loc + GlobalParams.WELBERIOSetup.Loc, dtCustRecpText[0].reg + m_Response[0].register, "") + "\r\n";
                        if (!m_Response[0].Isreq_trans_idNull())
                        {
                            custrecp = custrecp + dtCustRecpText[0].future_10 + m_Response[0].req_trans_id + "\r\n";
                        }
                        else if (!m_Request[0].Isreq_trans_idNull())
                        {
                            custrecp = custrecp + dtCustRecpText[0].future_10 + m_Request[0].req_trans_id + "\r\n";
                        }
                        else if ((!string.IsNullOrEmpty(objCrDBSetup.TerminalID)) && (!objCrDBSetup.SingleTerm))
                        {
                            custrecp = custrecp + dtCustRecpText[0].term + objCrDBSetup.TerminalID + "\r\n";
                        }
                        if (!m_Request[0].Isterminal_noNull())
                        {
                            custrecp = custrecp + "Term ID: " + m_Request[0].terminal_no + "\r\n";
                            merchrecp = merchrecp + "Term ID: " + m_Request[0].terminal_no + "\r\n";
                        }
                    }

                    if (!m_Request[0].IscashierNull() && !string.IsNullOrWhiteSpace(m_Request[0].cashier))
                    {
                        custrecp = custrecp + dtCustRecpText[0].cashier + " " + m_Request[0].cashier + "\r\n";
                    }

                    // The transaction-type line depends on the request's action type. 10, 11 and
                    // 12 print the refund label. 30 prints void refund or void purchase, depending
                    // on the original transaction. 05 prints a fixed TIP ADJUST. Anything else is
                    // a sale prefixed by the debit or credit tender label.
                    switch (m_Request[0].action_type)
                    {
                        case "10":
                        case "12":
                        case "11":
                            merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].refund, FormattedRecpSide.Left) + "\r\n";
                            custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].refund, FormattedRecpSide.Left) + "\r\n";
                            break;

                        case "30":
                            // When the voided transaction's own action type is one of the refund
                            // codes 10, 11 or 12, the void is labelled as a void refund; any other
                            // result is labelled as a void purchase.
                            String sOriginalTransAction = RetrieveOriginalActionType();
                            if ((sOriginalTransAction == "12") ||
                                (sOriginalTransAction == "10") ||
                                (sOriginalTransAction == "11"))
                            {
                                merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].void_refund, FormattedRecpSide.Left) + "\r\n";
                                custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].void_refund, FormattedRecpSide.Left) + "\r\n";
                            }
                            else
                            {
                                merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].void_purchase, FormattedRecpSide.Left) + "\r\n";
                                custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].void_purchase, FormattedRecpSide.Left) + "\r\n";
                            }
                            break;

                        case "05":
                            merchrecp = merchrecp + t.FormatString(receiptWidth, "TIP ADJUST", FormattedRecpSide.Left) + "\r\n";
                            custrecp = custrecp + t.FormatString(receiptWidth, "TIP ADJUST", FormattedRecpSide.Left) + "\r\n";
                            break;

                        default:
                            // A card_type starting with DEBIT, in any letter case, selects the
                            // debit tender label. Every other value is treated as credit.
                            if (m_Response[0].card_type.StartsWith("DEBIT", StringComparison.InvariantCultureIgnoreCase))
                            {
                                merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].tenderType_Debit + " " + dtRecp[0].sale, FormattedRecpSide.Left) + "\r\n";
                                custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].tenderType_Debit + " " + dtCustRecpText[0].sale, FormattedRecpSide.Left) + "\r\n";
                            }
                            else
                            {
                                merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].tenderType_Credit + " " + dtRecp[0].sale, FormattedRecpSide.Left) + "\r\n";
                                custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].tenderType_Credit + " " + dtCustRecpText[0].sale, FormattedRecpSide.Left) + "\r\n";
                            }
                            break;
                    }

                    if (!m_Response[0].IssequenceNumberNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].sequence + m_Response[0].sequenceNumber, FormattedRecpSide.Right) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].sequence + m_Response[0].sequenceNumber, FormattedRecpSide.Right) + "\r\n";
                    }

                    // The reference number prints only when it is present, not blank, and not
                    // equal to the sequence number already printed, so one value never appears on
                    // two lines.
                    if ((!m_Response[0].IstransactionReferenceNumberNull()) &&
                        !string.IsNullOrWhiteSpace(m_Response[0].transactionReferenceNumber) &&
                        (m_Response[0].IssequenceNumberNull() || (m_Response[0].sequenceNumber != m_Response[0].transactionReferenceNumber)))
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0]._ref + m_Response[0].transactionReferenceNumber, FormattedRecpSide.Right) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0]._ref + m_Response[0].transactionReferenceNumber, FormattedRecpSide.Right) + "\r\n";
                    }

                    string sRecpDate, sRecpTime;
                    // ParseDate produces the display date and time from the response's transaction
                    // date, transaction time and welberio_trn_time. Both copies print the same
                    // pair on one line.
                    ParseDate(m_Response[0].trans_date, m_Response[0].trans_time, m_Response[0].welberio_trn_time, out sRecpDate, out sRecpTime);

                    merchrecp = merchrecp + t.FormatString(receiptWidth, sRecpDate, sRecpTime, "") + "\r\n";
                    custrecp = custrecp + t.FormatString(receiptWidth, sRecpDate, sRecpTime, "") + "\r\n";

                    // Both copies keep the last 4 digits and mask the rest with X at the same
                    // length; for example, a 16-digit number prints as 12 X characters then the
                    // last 4. Numbers of 4 digits or fewer are not printed at all.
                    if (!m_Response[0].IsHostCardEntryCodeNull() && (m_Response[0].card_no.Length > 4))
                    {
                        // When the host sent an entry code, it shares the masked card-number line
                        // as a second value. Otherwise the masked number is printed alone,
                        // left-aligned.
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].card_no + " " + m_Response[0].card_no.Substring(m_Response[0].card_no.Length - 4).PadLeft(m_Response[0].card_no.Length, 'X'), m_Response[0].HostCardEntryCode, "") + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].card_no + " " + m_Response[0].card_no.Substring(m_Response[0].card_no.Length - 4).PadLeft(m_Response[0].card_no.Length, 'X'), m_Response[0].HostCardEntryCode, "") + "\r\n";
                    }
                    else if (!string.IsNullOrWhiteSpace(m_Response[0].card_no) && (m_Response[0].card_no.Length > 4))
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].card_no + " " + m_Response[0].card_no.Substring(m_Response[0].card_no.Length - 4).PadLeft(m_Response[0].card_no.Length, 'X'), FormattedRecpSide.Left) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].card_no + " " + m_Response[0].card_no.Substring(m_Response[0].card_no.Length - 4).PadLeft(m_Response[0].card_no.Length, 'X'), FormattedRecpSide.Left) + "\r\n";
                    }

                    temp = string.Empty;
                    if (!m_Response[0].Iscard_entry_modeNull())
                    {
                        Func<string, string> parseEntryMode = (entryMode) =>
                        {
                            switch (m_Response[0].card_entry_mode)
                            {
                                case "S":
                                    return dtRecp[0].entry_swipe;
                                case "I":
                                    return dtRecp[0].entry_chip;
                                case "M":
                                    return dtRecp[0].entry_manual;
                                case "C":
                                    return dtRecp[0].entry_tap;
                                case "N":
                                    return dtRecp[0].entry_not_present;
                                case "O":
                                    return dtRecp[0].entry_other;
                                default:
                                    return m_Response[0].card_entry_mode;
                            }
                        };

                        merchrecp = merchrecp + t.FormatString(receiptWidth, parseEntryMode(m_Response[0].card_entry_mode), FormattedRecpSide.Left) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, parseEntryMode(m_Response[0].card_entry_mode), FormattedRecpSide.Left) + "\r\n";
                    }

                    // temp now holds the card type text, preferring HostCardType over card_type.
                    // Whichever of the next three branches runs prints it.
                    if (!m_Response[0].IsHostCardTypeNull())
                    {
                        temp = m_Response[0].HostCardType;
                    }
                    else
                    {
                        temp = m_Response[0].card_type;
                    }

                    // An expiry date of at least four characters prints as its first two
                    // characters, a slash and the rest, so 1225 becomes 12/25, beside the card
                    // type. Without one, a non-blank account code takes its place. Failing both,
                    // the card type stands alone, right-aligned.
                    if (!m_Response[0].Iscard_exp_dtNull() && (m_Response[0].card_exp_dt.Length >= 4))
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].exp_date + " " + m_Response[0].card_exp_dt.Substring(0, 2) + "/" + m_Response[0].card_exp_dt.Substring(2), (dtRecp[0].card_type + " " + temp), "") + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].exp_date + " " + m_Response[0].card_exp_dt.Substring(0, 2) + "/" + m_Response[0].card_exp_dt.Substring(2), (dtCustRecpText[0].card_type + " " + temp), "") + "\r\n";
                    }
                    else if (!m_Response[0].IsaccountNull() && !string.IsNullOrWhiteSpace(m_Response[0].account))
                    {
                        string sAccount = "";
                        if (!m_Response[0].IsaccountNull())
                        {
                            // Account codes 0, 1 and 2 map to the default, savings and chequing
                            // labels. Any other code leaves the account name blank after the
                            // account label.
                            switch (m_Response[0].account)
                            {
                                case "0":
                                    sAccount = dtRecp[0].acct_default;
                                    break;
                                case "1":
                                    sAccount = dtRecp[0].acct_sav;
                                    break;
                                case "2":
                                    sAccount = dtRecp[0].acct_cheq;
                                    break;
                            }
                        }
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].account + " " + sAccount, (dtRecp[0].card_type + " " + temp), "") + "\r\n";

                        // The same lookup is repeated with customer-language labels for the
                        // customer copy.
                        sAccount = "";
                        if (!m_Response[0].IsaccountNull())
                        {
                            switch (m_Response[0].account)
                            {
                                case "0":
                                    sAccount = dtCustRecpText[0].acct_default;
                                    break;
                                case "1":
                                    sAccount = dtCustRecpText[0].acct_sav;
                                    break;
                                case "2":
                                    sAccount = dtCustRecpText[0].acct_cheq;
                                    break;
                            }
                        }
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].account + " " + sAccount, (dtCustRecpText[0].card_type + " " + temp), "") + "\r\n";

                    }
                    else
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].card_type + " " + temp, FormattedRecpSide.Right) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].card_type + " " + temp, FormattedRecpSide.Right) + "\r\n";
                    }

                    if (!m_Response[0].Iscust_nameNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].cust_name + " " + m_Response[0].cust_name, FormattedRecpSide.Left) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].cust_name + " " + m_Response[0].cust_name, FormattedRecpSide.Left) + "\r\n";
                    }

                    // The EMV application name goes on the merchant copy only. So do the TVR, TSI,
                    // TTQ, CTQ, cryptogram, AIP, CMVR, ATC, PS, UPD, IAD and IAC lines further
                    // down. The AID and the application label go on both copies.
                    if (!m_Response[0].Isemv_nameNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, m_Response[0].emv_name, FormattedRecpSide.Left) + "\r\n";
                    }

                    if (!m_Response[0].Isemv_aidNull())
                    {
                        merchrecp = merchrecp + dtRecp[0].EMV_aid + " " + m_Response[0].emv_aid + "\r\n";
                        custrecp = custrecp + dtCustRecpText[0].EMV_aid + " " + m_Response[0].emv_aid + "\r\n";
                    }

                    if (!m_Response[0].Isemv_app_labelNull())
                    {
                        merchrecp = merchrecp + m_Response[0].emv_app_label + "\r\n";
                        custrecp = custrecp + m_Response[0].emv_app_label + "\r\n";
                    }

                    // For a tip adjustment, the original transaction id prints under the trace
                    // label, ahead of any trace value the response carries, so such a receipt can
                    // show two trace lines.
                    if (!string.IsNullOrWhiteSpace(sOriginalTipRequiredTrans))
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].trace + " " + sOriginalTipRequiredTrans, FormattedRecpSide.Left) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].trace + " " + sOriginalTipRequiredTrans, FormattedRecpSide.Left) + "\r\n";
                    }

                    if (!m_Response[0].IstraceNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].trace + " " + m_Response[0].trace, FormattedRecpSide.Left) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].trace + " " + m_Response[0].trace, FormattedRecpSide.Left) + "\r\n";
                    }

                    if (!m_Response[0].Isinvoice_noNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].inv_no + " " + m_Response[0].invoice_no, FormattedRecpSide.Right) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].inv_no + " " + m_Response[0].invoice_no, FormattedRecpSide.Right) + "\r\n";
                    }

                    // The welberio transaction id line is printed on both copies with no
                    // condition.
                    merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].welberio_no + " " + m_Response[0].welberio_trans_id, FormattedRecpSide.Right) + "\r\n";
                    custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].welberio_no + " " + m_Response[0].welberio_trans_id, FormattedRecpSide.Right) + "\r\n";

                    // When a non-blank debit_rrn is present, the authorisation number shares its
                    // line, with the future_6 label on the right-hand value. Otherwise a non-blank
                    // provider_trans_id prints alone.
                    if (!m_Response[0].Isdebit_rrnNull() && !string.IsNullOrWhiteSpace(m_Response[0].debit_rrn))
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].auth + " " + m_Response[0].provider_trans_id, (dtRecp[0].future_6 + " " + m_Response[0].debit_rrn), "") + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].auth + " " + m_Response[0].provider_trans_id, (dtCustRecpText[0].future_6 + " " + m_Response[0].debit_rrn), "") + "\r\n";
                    }
                    else if (!string.IsNullOrWhiteSpace(m_Response[0].provider_trans_id))
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].auth + " " + m_Response[0].provider_trans_id, FormattedRecpSide.Left) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].auth + " " + m_Response[0].provider_trans_id, FormattedRecpSide.Left) + "\r\n";
                    }

                    // Paired values follow one pattern. When both are present, they share one
                    // line. When only the first is present, it prints left-aligned; when only the
                    // second is present, it prints right-aligned. The TTQ/CTQ and AIP/CMVR pairs
                    // below work the same way.
                    if (!m_Response[0].Isemv_tvrNull())
                    {
                        if (!m_Response[0].Isemv_tsiNull())
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].EMV_tvr + " " + m_Response[0].emv_tvr, dtRecp[0].EMV_tsi + " " + m_Response[0].emv_tsi, "") + "\r\n";
                        }
                        else
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].EMV_tvr + " " + m_Response[0].emv_tvr, FormattedRecpSide.Left) + "\r\n";
                        }
                    }
                    else
                    {
                        if (!m_Response[0].Isemv_tsiNull())
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, (dtRecp[0].EMV_tsi + " " + m_Response[0].emv_tsi), FormattedRecpSide.Right) + "\r\n";
                        }
                    }

                    if (!m_Response[0].Isemv_rfidttqNull())
                    {
                        if (!m_Response[0].Isemv_rfidctqNull())
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].emv_ttq + " " + m_Response[0].emv_rfidttq, dtRecp[0].emv_ctq + " " + m_Response[0].emv_rfidctq, "") + "\r\n";
                        }
                        else
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].emv_ttq + " " + m_Response[0].emv_rfidttq, FormattedRecpSide.Left) + "\r\n";
                        }
                    }
                    else if (!m_Response[0].Isemv_rfidctqNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, (dtRecp[0].emv_ctq + " " + m_Response[0].emv_rfidctq), FormattedRecpSide.Right) + "\r\n";
                    }

                    // The application cryptogram prints only when both the value and its type are
                    // present, as type, colon, value.
                    if (!m_Response[0].Isemv_acNull() && !m_Response[0].Isemv_ac_typeNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, (m_Response[0].emv_ac_type + ": " + m_Response[0].emv_ac), FormattedRecpSide.Left) + "\r\n";
                    }

                    if (!m_Response[0].Isemv_aipNull())
                    {
                        if (!m_Response[0].Isemv_cmvrNull())
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].emv_aip + " " + m_Response[0].emv_aip, dtRecp[0].emv_cmvr + " " + m_Response[0].emv_cmvr, "") + "\r\n";
                        }
                        else
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].emv_aip + " " + m_Response[0].emv_aip, FormattedRecpSide.Left) + "\r\n";
                        }
                    }
                    else if (!m_Response[0].Isemv_cmvrNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, (dtRecp[0].emv_cmvr + " " + m_Response[0].emv_cmvr), FormattedRecpSide.Right) + "\r\n";
                    }

                    // ATC and PS are joined with three spaces into one text. UPD then goes beside
                    // that text, or alone and right-aligned when ATC and PS are both absent. With
                    // no UPD, the ATC/PS text prints left-aligned.
                    if (!m_Response[0].Isemv_atcNull() || !m_Response[0].Isemv_psNull() || !m_Response[0].Isemv_updNull())
                    {
                        temp = string.Empty;
                        if (!m_Response[0].Isemv_atcNull())
                        {
                            temp = temp + dtRecp[0].emv_atc + " " + m_Response[0].emv_atc;
                        }

                        if (!m_Response[0].Isemv_psNull())
                        {
                            if (temp != string.Empty) temp += "   ";
                            temp = temp + dtRecp[0].emv_ps + " " + m_Response[0].emv_ps;
                        }

                        if (!m_Response[0].Isemv_updNull())
                        {
                            if (temp == string.Empty) merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].emv_upd + " " + m_Response[0].emv_upd, FormattedRecpSide.Right) + "\r\n";
                            else merchrecp = merchrecp + t.FormatString(receiptWidth, temp, dtRecp[0].emv_upd + " " + m_Response[0].emv_upd, "") + "\r\n";
                        }
                        else
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, temp, FormattedRecpSide.Left) + "\r\n";
                        }

                    }

                    if (!m_Response[0].Isemv_iadNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].emv_iad + " " + m_Response[0].emv_iad, FormattedRecpSide.Left) + "\r\n";
                    }

                    // When both iacdn and iacdf exist, they share one line, with the IAC label
                    // leading the first half. When only iacdf exists, the IAC label stands alone
                    // on the left and iacdf goes on the right.
                    if (!m_Response[0].Isemv_iacdnNull())
                    {
                        if (!m_Response[0].Isemv_iacdfNull())
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].emv_iac + " " + dtRecp[0].emv_iacdn + m_Response[0].emv_iacdn, dtRecp[0].emv_iacdf + " " + m_Response[0].emv_iacdf, "") + "\r\n";
                        }
                        else
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].emv_iac + " " + dtRecp[0].emv_iacdn + " " + m_Response[0].emv_iacdn, FormattedRecpSide.Left) + "\r\n";
                        }
                    }
                    else if (!m_Response[0].Isemv_iacdfNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].emv_iac + " ", dtRecp[0].emv_iacdf + " " + m_Response[0].emv_iacdf, "") + "\r\n";
                    }

                    if (!m_Response[0].Isemv_iacolNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].emv_iac + " " + dtRecp[0].emv_iacol + " " + m_Response[0].emv_iacol, FormattedRecpSide.Left) + "\r\n";
                    }

                    // The base amount is worked out in currency units as processed_amt over 100,
                    // less surcharge over 100, less tip_amt over 100. Values that do not parse are
                    // left out. For processed_amt 1250, surcharge 50 and tip 200, that gives 12.50
                    // - 0.50 - 2.00 = 10.00.
                    if (!string.IsNullOrWhiteSpace(m_Response[0].processed_amt))
                    {
                        if (decimal.TryParse(m_Response[0].processed_amt, out dOriginalTotal))
                        {
                            dOriginalTotal = dOriginalTotal / 100;
                        }
                    }

                    if (!m_Response[0].IssurchargeNull())
                    {
                        decimal dSurcharge = 0.00m;
                        if (decimal.TryParse(m_Response[0].surcharge, out dSurcharge))
                        {
                            dOriginalTotal = dOriginalTotal - dSurcharge / 100;
                        }

                    }

                    if (!string.IsNullOrEmpty(m_Response[0].tip_amt))
                    {
                        decimal dTipamount = 0.00m;
                        if (decimal.TryParse(m_Response[0].tip_amt, out dTipamount))
                        {
                            dOriginalTotal = dOriginalTotal - dTipamount / 100;
                        }
                    }

                    // total is the whole processed amount in units, or 0 when it does not parse.
                    // It is compared with the base amount to tell whether a surcharge or tip was
                    // taken out.
                    decimal total = 0.00m;
                    if (decimal.TryParse(m_Response[0].processed_amt, out total))
                    {
                        total = total / 100;
                    }

                    // In the example above, 10.00 differs from 12.50. The type label is then
                    // printed with 10.00, followed by 0.50 under the future_4 label and 2.00 under
                    // the future_1 label, each formatted to two decimals.
                    if (dOriginalTotal != total)
                    {
                        //This is surcharge Total
                        switch (m_Request[0].action_type)
                        {
                            case "10":
                            case "12":
                            case "11":
                                merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].refund, dOriginalTotal.ToString("F2"), "") + "\r\n";
                                custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].refund, dOriginalTotal.ToString("F2"), "") + "\r\n";
                                break;

                            case "30":
                                merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].void_text, dOriginalTotal.ToString("F2"), "") + "\r\n";
                                custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].void_text, dOriginalTotal.ToString("F2"), "") + "\r\n";
                                break;

                            default:
                                // A tip adjustment falls into this default branch. It prints the
                                // original sale amount read from tblResponse, rather than the base
                                // amount.
                                if (!IsCancel)
                                {
                                    merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].sale, dOriginalTotal.ToString("F2"), "") + "\r\n";
                                    custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].sale, dOriginalTotal.ToString("F2"), "") + "\r\n";
                                }
                                else
                                {
                                    merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].original_sale, dOriginalSaleAmt.ToString("F2"), "") + "\r\n";
                                    custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].original_sale, dOriginalSaleAmt.ToString("F2"), "") + "\r\n";
                                }
                                break;

                        }

                        if (!m_Response[0].IssurchargeNull())
                        {
                            decimal dSurcharge = 0.00m;
                            if (decimal.TryParse(m_Response[0].surcharge, out dSurcharge))
                            {
                                dSurcharge = dSurcharge / 100;
                                merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].future_4, dSurcharge.ToString("F2"), "") + "\r\n";
                                custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].future_4, dSurcharge.ToString("F2"), "") + "\r\n";
                            }

                        }

                        if (!string.IsNullOrEmpty(m_Response[0].tip_amt))
                        {
                            decimal dTipamount = 0.00m;
                            if (decimal.TryParse(m_Response[0].tip_amt, out dTipamount))
                            {
                                dTipamount = dTipamount / 100;
                                merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].future_1, dTipamount.ToString("F2"), "") + "\r\n";
                                custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].future_1, dTipamount.ToString("F2"), "") + "\r\n";
                            }
                        }


                    }
                    else
                    {
                        // With no surcharge or tip, refunds and voids repeat their type label here
                        // with no amount, and sales print nothing. The amount then appears only on
                        // the total line.
                        switch (m_Request[0].action_type)
                        {
                            case "10":
                            case "12":
                            case "11":
                                merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].refund, FormattedRecpSide.Left) + "\r\n";
                                custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].refund, FormattedRecpSide.Left) + "\r\n";
                                break;

                            case "30":
                                String sOriginalTransAction = RetrieveOriginalActionType();
                                if ((sOriginalTransAction == "12") ||
                                    (sOriginalTransAction == "10") ||
                                    (sOriginalTransAction == "11"))
                                {
                                    merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].void_refund, FormattedRecpSide.Left) + "\r\n";
                                    custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].void_refund, FormattedRecpSide.Left) + "\r\n";
                                }
                                else
                                {
                                    merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].void_purchase, FormattedRecpSide.Left) + "\r\n";
                                    custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].void_purchase, FormattedRecpSide.Left) + "\r\n";
                                }
                                break;

                        }
                    }

                    // Tip adjustments skip the total line and the write-in block. Every other type
                    // prints the full processed amount, or 0.00 when it does not parse.
                    if (!IsCancel)
                    {
                        decimal dtotal = 0.00m;
                        if (decimal.TryParse(m_Response[0].processed_amt, out dtotal))
                        {
                            dtotal = dtotal / 100;
                        }
                        merchrecp = merchrecp + t.FormatString(receiptWidth, (dtRecp[0].total + " " + dtotal.ToString("F2")), FormattedRecpSide.Left) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, (dtCustRecpText[0].total + " " + dtotal.ToString("F2")), FormattedRecpSide.Left) + "\r\n";

                        // The write-in block gives the merchant copy tip, total and signature
                        // blanks, each label padded to 12 characters; the customer copy gets only
                        // tip and total. Setting bTipLinesPrinted stops the separate signature
                        // line below from printing a second signature blank.
                        if (bPrintTipLine)
                        {
                            merchrecp = merchrecp + "\r\n" +
                                        t.FormatString(receiptWidth, dtRecp[0].tip.PadRight(12) + " ________________________", FormattedRecpSide.Left) + "\r\n\r\n";
                            merchrecp = merchrecp +
                                        t.FormatString(receiptWidth, dtRecp[0].total.PadRight(12) + " ________________________", FormattedRecpSide.Left) + "\r\n\r\n";
                            merchrecp = merchrecp +
                                        t.FormatString(receiptWidth, (dtRecp[0].signature + ":").PadRight(12) + " ________________________", FormattedRecpSide.Left) + "\r\n\r\n";
                            bTipLinesPrinted = true;

                            custrecp = custrecp + "\r\n" +
                                        t.FormatString(receiptWidth, dtCustRecpText[0].tip.PadRight(12) + " ________________________", FormattedRecpSide.Left) + "\r\n\r\n";
                            custrecp = custrecp +
                                        t.FormatString(receiptWidth, dtCustRecpText[0].total.PadRight(12) + " ________________________", FormattedRecpSide.Left) + "\r\n\r\n";
                        }
                    }

                    if (!m_Response[0].IsCurrencycodeNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, m_Response[0].Currencycode, FormattedRecpSide.Left) + "\r\n";
                        custrecp = custrecp + t.FormatString(receiptWidth, m_Response[0].Currencycode, FormattedRecpSide.Left) + "\r\n";
                    }

                    // CVM result 1 or 3 prints the future_8 text, and 0 prints the future_9 text,
                    // centred on the merchant copy only. Other values print nothing.
                    if (!m_Response[0].Iscvm_resultNull())
                    {
                        if ((m_Response[0].cvm_result == "1") || (m_Response[0].cvm_result == "3"))
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].future_8, FormattedRecpSide.Center) + "\r\n";
                        }
                        else if (m_Response[0].cvm_result == "0")
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].future_9, FormattedRecpSide.Center) + "\r\n";
                        }
                    }

                    // sig_req is compared with TRUE after upper-casing. The signature line is
                    // skipped when the write-in block already printed one. Swiped and manual
                    // entries then add the swipe message to the merchant copy, and chip entries
                    // add the chip message to both copies.
                    if (!m_Response[0].Issig_reqNull())
                    {
                        if (m_Response[0].sig_req.ToUpper() == "TRUE")
                        {
                            if (!bTipLinesPrinted)
                            {
                                merchrecp += "\r\n\r\nX____________________________________\r\n";
                                merchrecp += t.FormatString(receiptWidth, dtRecp[0].signature, FormattedRecpSide.Center);
                            }

                            merchrecp += "\r\n";
                            if ((m_Response[0].card_entry_mode == "M") || (m_Response[0].card_entry_mode == "S"))
                            {
                                if (!dtRecp[0].Isswipe_msgNull())
                                {
                                    // The stored message is split on the four-character text
                                    // backslash, r, backslash, n. Empty pieces are dropped, and
                                    // each remaining piece is centred on its own line.
                                    string[] msg = dtRecp[0].swipe_msg.Split(new string[] { "\\r\\n" }, StringSplitOptions.RemoveEmptyEntries);
                                    for (int i = 0; i < msg.Length; i++)
                                    {
                                        merchrecp = merchrecp + t.FormatString(receiptWidth, msg[i], FormattedRecpSide.Center) + "\r\n";
                                    }
                                }
                            }
                            else if (m_Response[0].card_entry_mode == "I")
                            {
                                if (!dtRecp[0].Ischip_msgNull())
                                {
                                    string[] msg = dtRecp[0].chip_msg.Split(new string[] { "\\r\\n" }, StringSplitOptions.RemoveEmptyEntries);
                                    for (int i = 0; i < msg.Length; i++)
                                    {
                                        merchrecp = merchrecp + t.FormatString(receiptWidth, msg[i], FormattedRecpSide.Center) + "\r\n";
                                    }
                                }

                                if (!dtCustRecpText[0].Ischip_msgNull())
                                {
                                    string[] msg = dtCustRecpText[0].chip_msg.Split(new string[] { "\\r\\n" }, StringSplitOptions.RemoveEmptyEntries);
                                    for (int i = 0; i < msg.Length; i++)
                                    {
                                        custrecp = custrecp + t.FormatString(receiptWidth, msg[i], FormattedRecpSide.Center) + "\r\n";
                                    }
                                }
                            }
                        }
                    }

                    // The merchant status line comes from HostStatusMerch when set. Otherwise it
                    // joins the ISO code, the future_2 label and the host response code with " -
                    // ", leaving out whichever code is absent. For example, ISO code 00 and
                    // response code 001 give 00, then the label, then 001.
                    if (!m_Response[0].IsHostStatusMerchNull())
                    {
                        merchrecp = merchrecp + t.FormatString(receiptWidth, m_Response[0].HostStatusMerch, FormattedRecpSide.Center) + "\r\n";
                    }
                    else
                    {
                        if (!m_Response[0].Ishost_response_codeNull() && !m_Response[0].IsHostISOCodeNull())
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, m_Response[0].HostISOCode + " - " + dtRecp[0].future_2 + " - " + m_Response[0].host_response_code, FormattedRecpSide.Center) + "\r\n";
                        }
                        else if (!m_Response[0].Ishost_response_codeNull())
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].future_2 + " - " + m_Response[0].host_response_code, FormattedRecpSide.Center) + "\r\n";
                        }
                        else if (!m_Response[0].IsHostISOCodeNull())
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, m_Response[0].HostISOCode + " - " + dtRecp[0].future_2, FormattedRecpSide.Center) + "\r\n";
                        }
                        else
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].future_2, FormattedRecpSide.Center) + "\r\n";
                        }
                    }
                    // The customer status line follows the same rules, using HostStatusCust and
                    // the customer-language label.
                    if (!m_Response[0].IsHostStatusCustNull())
                    {
                        custrecp = custrecp + t.FormatString(receiptWidth, m_Response[0].HostStatusCust, FormattedRecpSide.Center) + "\r\n";
                    }
                    else
                    {
                        if (!m_Response[0].Ishost_response_codeNull() && !m_Response[0].IsHostISOCodeNull())
                        {
                            custrecp = custrecp + t.FormatString(receiptWidth, m_Response[0].HostISOCode + " - " + dtCustRecpText[0].future_2 + " - " + m_Response[0].host_response_code, FormattedRecpSide.Center) + "\r\n";
                        }
                        else if (!m_Response[0].Ishost_response_codeNull())
                        {
                            custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].future_2 + " - " + m_Response[0].host_response_code, FormattedRecpSide.Center) + "\r\n";
                        }
                        else if (!m_Response[0].IsHostISOCodeNull())
                        {
                            custrecp = custrecp + t.FormatString(receiptWidth, m_Response[0].HostISOCode + " - " + dtCustRecpText[0].future_2, FormattedRecpSide.Center) + "\r\n";
                        }
                        else
                        {
                            custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].future_2, FormattedRecpSide.Center) + "\r\n";
                        }
                    }

                    if (!m_Response[0].IsbankResponseCodeNull())
                    {
                        custrecp = custrecp + t.FormatString(receiptWidth, dtCustRecpText[0].bankResponseCode + " " + m_Response[0].bankResponseCode, FormattedRecpSide.Center) + "\r\n";
                        merchrecp = merchrecp + t.FormatString(receiptWidth, dtRecp[0].bankResponseCode + " " + m_Response[0].bankResponseCode, FormattedRecpSide.Center) + "\r\n";

                    }

                    // Each language row's retain text closes its copy's body. It is split on the
                    // same literal backslash sequence as the signature messages and centred line
                    // by line.
                    if (!dtRecp[0].IsretainNull())
                    {
                        string[] msg = dtRecp[0].retain.Split(new string[] { "\\r\\n" }, StringSplitOptions.RemoveEmptyEntries);
                        for (int i = 0; i < msg.Length; i++)
                        {
                            merchrecp = merchrecp + t.FormatString(receiptWidth, msg[i], FormattedRecpSide.Center) + "\r\n";
                        }
                    }

                    if (!dtCustRecpText[0].IsretainNull())
                    {
                        string[] msg = dtCustRecpText[0].retain.Split(new string[] { "\\r\\n" }, StringSplitOptions.RemoveEmptyEntries);
                        for (int i = 0; i < msg.Length; i++)
                        {
                            custrecp = custrecp + t.FormatString(receiptWidth, msg[i], FormattedRecpSide.Center) + "\r\n";
                        }
                    }

                    // Footer | separators become CRLFs, as with the header, and the same footer
                    // goes on both copies.
                    if (!m_Response[0].IsfooterNull())
                    {
                        merchrecp += m_Response[0].footer.Replace("|", "\r\n") + "\r\n";
                        custrecp += m_Response[0].footer.Replace("|", "\r\n") + "\r\n";
                    }

                    // Each receipt ends with its copy label and no trailing CRLF.
                    custrecp += t.FormatString(receiptWidth, dtCustRecpText[0].cust_copy, FormattedRecpSide.Center);
                    merchrecp += t.FormatString(receiptWidth, dtRecp[0].merch_copy, FormattedRecpSide.Center);

                    // The built copy is stored when the response has no customer receipt. It is
                    // also stored when splitting the existing text on the literal backslash
                    // sequence, with empty pieces dropped, yields no pieces or any piece over 40
                    // characters. Text broken only by real CRLFs stays one piece, so it is kept
                    // only while its whole length is 40 or less.
                    if (string.IsNullOrEmpty(m_Response[0].recpt_customer))
                    {
                        m_Response[0].recpt_customer = custrecp;
                    }
                    else
                    {
                        string[] poscuscopy = m_Response[0].recpt_customer.Split(new string[] { "\\r\\n" }, StringSplitOptions.RemoveEmptyEntries);
                        if (poscuscopy.Length == 0)
                        {
                            m_Response[0].recpt_customer = custrecp;
                        }
                        else
                        {
                            foreach (string code in poscuscopy)
                            {
                                if (code.Length > 40)
                                {
                                    m_Response[0].recpt_customer = custrecp;
                                    break;
                                }
                            }
                        }

                    }

                    // The merchant receipt follows the same replace-or-keep rule as the customer
                    // receipt.
                    if (string.IsNullOrEmpty(m_Response[0].recpt_merchant))
                    {
                        m_Response[0].recpt_merchant = merchrecp;
                    }
                    else
                    {
                        string[] posmercopy = m_Response[0].recpt_merchant.Split(new string[] { "\\r\\n" }, StringSplitOptions.RemoveEmptyEntries);
                        if (posmercopy.Length == 0)
                        {
                            m_Response[0].recpt_merchant = merchrecp;
                        }
                        else
                        {
                            foreach (string code in posmercopy)
                            {
                                if (code.Length > 40)
                                {
                                    m_Response[0].recpt_merchant = merchrecp;
                                    break;
                                }
                            }
                        }
                    }

                }
                catch (Exception ex1)
                {
                    // A failure here is only logged. Any receipt field not yet assigned keeps its
                    // earlier value, while a cust_lang already written back stays changed.
                    Logger.WriteLog(ex1);
                }
                finally
                {
                    // Cleanup runs on every outcome. The connection is closed only if it is open
                    // and then disposed, followed by the merchant label table and the adapter.
                    if (myConnection != null)
                    {
                        if (myConnection.State == System.Data.ConnectionState.Open)
                            myConnection.Close();
                        myConnection.Dispose();
                    }
                    dtRecp.Dispose();
                    daRecp.Dispose();
                }
            }
        }
    }
}
