/*
 * Turns one processor reply into the first row of m_Response and keeps related tables in step. The
 * reply is stripped of NUL characters and deserialized into a ProcessorResponseParam. The response
 * code is then mapped, and each reply field is copied into the row inside its own try/catch, so
 * one failing field does not stop the others. Missing date, time and cash auth values are filled
 * from a single timestamp. Device serial and merchant id are written back to the database, and for
 * action type "30" the request's void link is matched against stored responses that carry the same
 * auth code. A serialized copy of the reply ends up in ProcessorResponse.
 */
using System;
using System.Diagnostics;
using ZenbeVia;
using System.Xml.Serialization;
using System.Threading;
using PayLComm;
using System.Data;

namespace BeldeTra
{
    internal partial class CrDbMsgProcess : IProcessorTrans
    {
        // Implementation detail in processing response from the processor
        protected void ParseResponse(string strResponse, string terminalId)
        {
            // Start of the ten-second window used by the card-type loop further down.
            DateTime dtFirstLoop;
            // Holds the parsed reply. Later steps write defaults back into it, such as TransDate,
            // TransTime and a cash AuthCode, and these then flow into m_Response and the final
            // ProcessorResponse copy.
            ProcessorResponseParam respParam = new ProcessorResponseParam();
            // Filled only through the out parameter of PayLinqRespCodeFromProviderCode. If it is
            // still empty, resp_msg takes the plain verbiage. Otherwise it is used as a format
            // template with the verbiage as {0}.
            string respCodeWithParam = "";

            // Logs the raw reply before NUL characters are removed, so the log shows exactly what
            // arrived.
            Logger.WriteDebugLog("strResponse: " + strResponse);

            // Removes every NUL character (char 0) before deserialization, because NUL is not a
            // legal character in XML text.
            strResponse = strResponse.Replace(Convert.ToString(Convert.ToChar(0)), "");

            // Deserialize the response
            respParam.DeSerializeXMLResponse(strResponse);

            // Copies the deserialized card type into CardTypePT, so that value is part of what
            // SerializeResponse produces at the end.
            respParam.CardTypePT = respParam.CardType;


            // Approved is recognised by comparing against the approved code as text, so the reply must
            // carry exactly that code ("0"). The message is then the processor's verbiage, or empty
            // when there is none.
            if (String.IsNullOrEmpty(respParam.ResponseCode) == false && respParam.ResponseCode == ResponseCodeParam.Approved.ToString())
            {
                {
                    {
                        // Every assignment into m_Response or m_Request below sits in its own
                        // try/catch. A failing field is written to the error log and left as it
                        // was, and parsing carries on with the next field.
                        try
                        {
                            // Stores the approved code's text rather than the reply's own value.
                            // The condition above has already shown the two are equal.
                            m_Response[0].resp_code = ResponseCodeParam.Approved.ToString();

                        }
                        catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
                        try
                        {
                            m_Response[0].resp_msg = String.IsNullOrEmpty(respParam.Verbiage) ? "" : respParam.Verbiage;
                        }
                        catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
                    }
                }
            }
            else
            {
                // A Renvolia response code, when present, wins over the generic mapping and is
                // stored verbatim in the else branch below.
                if (string.IsNullOrWhiteSpace(respParam.RenvoliaResponseCode))
                {
                    // Any code other than the generic error goes through the provider mapping. For
                    // example, a missing ResponseCode (null) is not equal to the generic error
                    // text, so it lands here and the generic error text is passed in its place.
                    if (respParam.ResponseCode != ResponseCodeParam.ErrorGeneric.ToString())
                    {
                        try
                        {
                            // The lookup uses the request's provider and action_type, and the
                            // generic error is passed as the fallback. If this call throws,
                            // resp_code keeps its earlier value and respCodeWithParam stays empty,
                            // so the message falls back to the plain verbiage.
                            m_Response[0].resp_code = DBServer.PayLinqRespCodeFromProviderCode(m_Request[0].provider, string.IsNullOrEmpty(respParam.ResponseCode) ? ResponseCodeParam.ErrorGeneric.ToString() : respParam.ResponseCode, m_Request[0].action_type, ResponseCodeParam.ErrorGeneric.ToString(), out respCodeWithParam);
                        }
                        catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
                    }
                    else
                    {
                        try
                        {
                            // The generic error skips the lookup entirely. Because of that,
                            // respCodeWithParam stays empty and the branch below always uses the
                            // plain verbiage.
                            m_Response[0].resp_code = ResponseCodeParam.ErrorGeneric.ToString();
                        }
                        catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
                    }
                    // Empty here means either no mapping was attempted or the mapping gave no
                    // message template.
                    if (string.IsNullOrEmpty(respCodeWithParam))
                    {
                        try
                        {
                            // A null verbiage is turned into an empty string, so resp_msg is never
                            // left null by this line.
                            m_Response[0].resp_msg = String.IsNullOrEmpty(respParam.Verbiage) ? "" : respParam.Verbiage;
                        }
                        catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
                    }
                    else
                    {
                        try
                        {
                            // Example: a template "Declined: {0}" with verbiage "NSF" gives
                            // "Declined: NSF", and a null verbiage gives "Declined: ". If the
                            // template uses an index above {0}, string.Format throws a
                            // FormatException, which is logged, and resp_msg is left unchanged.
                            m_Response[0].resp_msg = string.Format(respCodeWithParam, respParam.Verbiage);
                        }
                        catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
                    }
                }
                else
                {
                    {
                        {
                            try
                            {
                                // The Renvolia code is copied as it stands, with no database
                                // mapping, so respCodeWithParam plays no part in this branch.
                                m_Response[0].resp_code = respParam.RenvoliaResponseCode;

                            }
                            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
                            try
                            {
                                // Same null-to-empty handling as the approved branch.
                                m_Response[0].resp_msg = String.IsNullOrEmpty(respParam.Verbiage) ? "" : respParam.Verbiage;
                            }
                            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
                        }
                    }
                }
            }


            // Taken just before the loop, so the ten-second limit counts only the card-type step.
            dtFirstLoop = DateTime.Now;

            // The body ends in break on both of its normal paths: either after the lookup, or at
            // the bottom when CardType is empty. Only an exception reaching the outer catch makes
            // it wait and go round again.
            while (DateTime.Now < dtFirstLoop.AddSeconds(10))
            {
                try
                {
                    // With no card type in the reply, nothing is looked up and card_type keeps its
                    // earlier value.
                    if (!String.IsNullOrEmpty(respParam.CardType))
                    {
                        try
                        {
                            // Turns the reply's card code into a card name through the database. A
                            // failure here is caught and logged on the spot, so the break below
                            // still runs.
                            m_Response[0].card_type = DBServer.CardNameFromPayLinqCardCode(respParam.CardType);
                        }
                        catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
                        // Leaves the loop once the lookup has been tried, whether or not it
                        // succeeded.
                        break;
                    }

                }
                catch (Exception ex)
                {
                    // Once the window from dtFirstLoop has passed, the exception is rethrown out
                    // of ParseResponse, which stops the rest of the field copying.
                    Logger.WriteLog(ex);
                    if (DateTime.Now > dtFirstLoop.AddSeconds(10))
                        throw ex;

                    // Waits one second before the next attempt, so at most about ten retries fit
                    // in the window.
                    Thread.Sleep(1000);

                    continue;
                }

                // Reached when CardType is empty, and ends the loop without any lookup.
                break;

            }
            // One timestamp is taken so that a default date, a default time and a generated cash
            // auth code all come from the same instant.
            DateTime dtCurr = DateTime.Now;

            // A blank date becomes six digits in the form two-digit year, month, day.
            if (string.IsNullOrWhiteSpace(respParam.TransDate))
            {
                // Written back into respParam rather than straight into the row, so the trans_date
                // copy below and the final serialized ProcessorResponse both pick it up.
                respParam.TransDate = dtCurr.ToString("yyMMdd");
            }
            if (string.IsNullOrWhiteSpace(respParam.TransTime))
            {
                // A blank time uses the 24-hour clock: hours, minutes, seconds.
                respParam.TransTime = dtCurr.ToString("HHmmss");
            }
            
            // A cash sale with no auth code gets one made from the current time's ticks, so each
            // cash sale gets its own six characters. It must be set before provider_trans_id is
            // copied, and the void lookup later depends on that value.
            if (respParam.CardType == "CASH" && string.IsNullOrWhiteSpace(respParam.AuthCode))
            {
                // If the generated code cannot be built, the error is logged and AuthCode stays
                // blank, which makes provider_trans_id null further down.
                try
                {
                    // The base64 of the eight tick bytes is twelve characters, so Substring(0, 6)
                    // does not go out of range; its first six come from the fast-changing low bytes.
                    respParam.AuthCode = Convert.ToBase64String(BitConverter.GetBytes(dtCurr.Ticks)).Substring(0, 6).ToUpper();
                }
                catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }

            }

            // The signature and its mime type are copied only when a signature is present.
            // Otherwise both fields keep whatever they held before.
            if (!string.IsNullOrEmpty(respParam.Signature))
            {
                try
                {
                    m_Response[0].signature_capture = respParam.Signature;
                }
                catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
                try
                {
                    // The mime type is copied as it stands, even if empty, because it only has
                    // meaning next to the signature.
                    m_Response[0].mime_type= respParam.MimeType;
                }
                catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            }


            try
            {
                // From here on, most fields follow one rule: an empty or null reply value becomes
                // null in the row instead of "".
                m_Response[0].g_card_balance = string.IsNullOrEmpty(respParam.CardBalance) ? null : respParam.CardBalance;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                // The terminal number comes from the request row, not from the reply.
                m_Response[0].terminal_no = m_Request[0].terminal_no;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].card_no = string.IsNullOrEmpty(respParam.CardNumber) ? null : respParam.CardNumber;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }

            try
            {
                // Defaults to 0, so a missing or non-integer amount ends up as "0". For example,
                // "12.50" fails TryParse and gives "0".
                int converted = 0;
                Int32.TryParse(respParam.ApprovedAmount, out converted);
                // The sign is dropped: "-500" is stored as "500". If the value is Int32.MinValue,
                // Math.Abs throws an OverflowException, which is logged, and processed_amt is left
                // unchanged.
                m_Response[0].processed_amt = Math.Abs(converted).ToString();
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }

            try
            {
                m_Response[0].tip_amt = string.IsNullOrEmpty(respParam.Tip) ? null : respParam.Tip;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }

            try
            {
                // The auth code, including one generated for cash above, becomes
                // provider_trans_id. The void lookup for action type "30" searches by this value.
                m_Response[0].provider_trans_id = string.IsNullOrEmpty(respParam.AuthCode) ? null : respParam.AuthCode;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].invoice_no = string.IsNullOrEmpty(respParam.InvoiceNo) ? null : respParam.InvoiceNo;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].card_exp_dt = string.IsNullOrEmpty(respParam.CardExpirationDate) ? null : respParam.CardExpirationDate;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].trans_date = string.IsNullOrEmpty(respParam.TransDate) ? null : respParam.TransDate;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].trans_time = string.IsNullOrEmpty(respParam.TransTime) ? null : respParam.TransTime;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].card_entry_mode = string.IsNullOrEmpty(respParam.CardEntryMode) ? null : respParam.CardEntryMode;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                // Unlike its neighbours, this lookup is not guarded by an empty check, so it is
                // called even when the reply has no card type.
                m_Response[0].card_code = DBServer.ClientCodeFromPayLinqCardCode(respParam.CardType);
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].recpt_customer = string.IsNullOrEmpty(respParam.TerminalReceipt) ? null : respParam.TerminalReceipt;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_name = string.IsNullOrEmpty(respParam.EmvName) ? null : respParam.EmvName;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_aid = string.IsNullOrEmpty(respParam.EmvAid) ? null : respParam.EmvAid;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_tsi = string.IsNullOrEmpty(respParam.EmvTsi) ? null : respParam.EmvTsi;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_tvr = string.IsNullOrEmpty(respParam.EmvTvr) ? null : respParam.EmvTvr;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].trace = string.IsNullOrEmpty(respParam.Trace) ? null : respParam.Trace;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].merch_endorse = string.IsNullOrEmpty(respParam.MerchantEndorse) ? null : respParam.MerchantEndorse;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].cust_endorse = string.IsNullOrEmpty(respParam.CustomerEndorse) ? null : respParam.CustomerEndorse;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].header = string.IsNullOrEmpty(respParam.Header) ? null : respParam.Header;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].footer = string.IsNullOrEmpty(respParam.Footer) ? null : respParam.Footer;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].account = string.IsNullOrEmpty(respParam.Account) ? null : respParam.Account;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].cust_lang = string.IsNullOrEmpty(respParam.Language) ? null : respParam.Language;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].token = string.IsNullOrEmpty(respParam.Token) ? null : respParam.Token;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].tokenexp = string.IsNullOrEmpty(respParam.TokenExp) ? null : respParam.TokenExp;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].surcharge = string.IsNullOrEmpty(respParam.Surcharge) ? null : respParam.Surcharge;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].sig_req = string.IsNullOrEmpty(respParam.SignatureReq) ? null : respParam.SignatureReq;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].cvm_result = string.IsNullOrEmpty(respParam.CvmResult) ? null : respParam.CvmResult;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].cust_ref = string.IsNullOrEmpty(respParam.CustomerReference) ? null : respParam.CustomerReference;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].debit_rrn = string.IsNullOrEmpty(respParam.DebitRRN) ? null : respParam.DebitRRN;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].trans_status = string.IsNullOrEmpty(respParam.TransStatus) ? null : respParam.TransStatus;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].terminal_ref_no = string.IsNullOrEmpty(respParam.TermRefNo) ? null : respParam.TermRefNo;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].host_response_text = string.IsNullOrEmpty(respParam.HostRespText) ? null : respParam.HostRespText;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].host_response_code = string.IsNullOrEmpty(respParam.HostRespCode) ? null : respParam.HostRespCode;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].batch_no = string.IsNullOrEmpty(respParam.BatchNo) ? null : respParam.BatchNo;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                // The reply's TerminalID is copied into both terminal_id here and tid further
                // down.
                m_Response[0].terminal_id = string.IsNullOrEmpty(respParam.TerminalID) ? null : respParam.TerminalID;

            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].cust_name = string.IsNullOrEmpty(respParam.CustomerName) ? null : respParam.CustomerName;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].cust_card_desc = string.IsNullOrEmpty(respParam.CustomerCardDescription) ? null : respParam.CustomerCardDescription;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].sequenceNumber = string.IsNullOrEmpty(respParam.SequenceNumber) ? null : respParam.SequenceNumber;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].transactionReferenceNumber = string.IsNullOrEmpty(respParam.TransactionReferenceNumber) ? null : respParam.TransactionReferenceNumber;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].recpt_merchant = string.IsNullOrEmpty(respParam.MerchantReceipt) ? null : respParam.MerchantReceipt;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_ac = string.IsNullOrEmpty(respParam.EMVAc) ? null : respParam.EMVAc;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_ac_type = string.IsNullOrEmpty(respParam.EMVAcType) ? null : respParam.EMVAcType;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_aip = string.IsNullOrEmpty(respParam.EMVAIP) ? null : respParam.EMVAIP;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_app_label = string.IsNullOrEmpty(respParam.EMVAppLabel) ? null : respParam.EMVAppLabel;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_atc = string.IsNullOrEmpty(respParam.EMVATC) ? null : respParam.EMVATC;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_cmvr = string.IsNullOrEmpty(respParam.EMVCMVR) ? null : respParam.EMVCMVR;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_iacdf = string.IsNullOrEmpty(respParam.EMVIACDF) ? null : respParam.EMVIACDF;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_iacdn = string.IsNullOrEmpty(respParam.EMVIACDN) ? null : respParam.EMVIACDN;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_iacol = string.IsNullOrEmpty(respParam.EMVIACOL) ? null : respParam.EMVIACOL;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_iad = string.IsNullOrEmpty(respParam.EMVIAD) ? null : respParam.EMVIAD;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_ps = string.IsNullOrEmpty(respParam.EMVPS) ? null : respParam.EMVPS;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_rfidttq = string.IsNullOrEmpty(respParam.EMVRFIDTTQ) ? null : respParam.EMVRFIDTTQ;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_rfidctq = string.IsNullOrEmpty(respParam.EmvRFIDCTQ) ? null : respParam.EmvRFIDCTQ;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_upd = string.IsNullOrEmpty(respParam.EMVUPD) ? null : respParam.EMVUPD;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].HostCardEntryCode = string.IsNullOrEmpty(respParam.HostCardEntryCode) ? null : respParam.HostCardEntryCode;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].HostStatusMerch = string.IsNullOrEmpty(respParam.HostStatusMerch) ? null : respParam.HostStatusMerch;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].HostStatusCust = string.IsNullOrEmpty(respParam.HostStatusCust) ? null : respParam.HostStatusCust;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                // Copied directly with no empty-to-null mapping, as is Demo below.
                m_Response[0].isPartialApproval = respParam.IsPartialApproval;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].HostCardType = string.IsNullOrEmpty(respParam.HostCardType) ? null : respParam.HostCardType;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].Demo = respParam.Demo;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].HostISOCode = string.IsNullOrEmpty(respParam.HostISOCode) ? null : respParam.HostISOCode;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].merchantId = string.IsNullOrEmpty(respParam.MerchantID) ? null : respParam.MerchantID;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].merchantName = string.IsNullOrEmpty(respParam.MerchantName) ? null : respParam.MerchantName;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].tid = string.IsNullOrEmpty(respParam.TerminalID) ? null : respParam.TerminalID;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].cvd_response = string.IsNullOrEmpty(respParam.CVDResponse) ? null : respParam.CVDResponse;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_tc = string.IsNullOrEmpty(respParam.EMVTC) ? null : respParam.EMVTC;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].emv_tcd = string.IsNullOrEmpty(respParam.EMVTcd) ? null : respParam.EMVTcd;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].recpt_giftcard = string.IsNullOrEmpty(respParam.GiftCardReceipt) ? null : respParam.GiftCardReceipt;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].donation = string.IsNullOrEmpty(respParam.Donation) ? null : respParam.Donation;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
			try
            {
                m_Response[0].Currencycode = string.IsNullOrEmpty(respParam.CurrencyCode) ? null : respParam.CurrencyCode;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            try
            {
                m_Response[0].bankResponseCode = string.IsNullOrEmpty(respParam.BankResponseCode) ? null : respParam.BankResponseCode;
            }
            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
            
            // Replaces m_FailedResponses only when the reply lists at least one failure. Otherwise
            // the earlier list stays in place.
            if (respParam.FailedResponse != null && respParam.FailedResponse.Count > 0)
                m_FailedResponses = respParam.FailedResponse;

            // Both the reply's DeviceId and the terminalId argument must be non-blank before the
            // terminal row's serialNumber is changed.
            if (!string.IsNullOrWhiteSpace(respParam.DeviceId) && !string.IsNullOrWhiteSpace(terminalId))
            {
                // Both values go through EscapeSqlValue, so a quote inside either one stays within
                // its quoted literal in the statement.
                string com = string.Format(@"UPDATE [tblTerminal] SET [serialNumber]='{0}' WHERE [terminal_id]='{1}'",
                                     EscapeSqlValue(respParam.DeviceId), EscapeSqlValue(terminalId));
                DBServer.ExecuteNonQuery(com, null);
            }

            // Logs the void link as it stands before the reconciliation below changes it.
            Logger.WriteDebugLog("trans id to void is null: " + Convert.ToString(m_Request[0].Istrans_id_to_voidNull()));
            Logger.WriteDebugLog("trans id to void: " + m_Request[0].trans_id_to_void);

            // For action type "30", the request's trans_id_to_void is matched against stored
            // responses that share this reply's auth code, and the request row is saved again
            // whenever the link changes.
            if (m_Request[0].action_type == "30")
            {
                //get ptrans id
                Logger.WriteDebugLog("get void info");
                // Starts empty. If the lookup below throws, the table stays empty, and the count
                // checks treat that as zero matches.
                dtsRequestRespone.tblResponseDataTable tblResp = new dtsRequestRespone.tblResponseDataTable();
                
                // Fills tblResp by ref with stored response rows whose auth matches
                // provider_trans_id, so it relies on that field having been set above.
                try { GetCrDbTransInfoByAuth(m_Response[0].provider_trans_id, ref tblResp); }
                catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }

                // With no link yet, a link is always written: either the single match or the
                // marker "NA".
                if (m_Request[0].Istrans_id_to_voidNull())
                {
                    // Exactly one match is taken as the transaction being voided, and its
                    // payl_trans_id becomes the link.
                    if (tblResp.Rows.Count == 1)
                    {
                        try
                        {
                            // Takes the stored transaction's payl_trans_id as the link value.
                            m_Request[0].trans_id_to_void = tblResp[0].payl_trans_id;
                        }
                        catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
                    }
                    else//tblResp_VOID.Rows.Count == 0 or more then one result, basring on non null trans_id_to_void to avoid void again
                    {
                        try
                        {
                            // Zero or several matches give "NA", so the field is no longer null
                            // and later passes go to the else-if branch instead of this one.
                            m_Request[0].trans_id_to_void = "NA";
                        }
                        catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }
                    }

                    // Saves the changed request row back to the request table, so the link found
                    // here is kept in the database.
                    dtsRequestResponeTableAdapters.tblRequestTableAdapter ta = new dtsRequestResponeTableAdapters.tblRequestTableAdapter();
                    //update request table
                    DBServer dbs = new DBServer();
                    // Uses the shared connection from DBServer, which is closed again right after
                    // Update.
                    ta.Connection = DBServer.DBCnn;
                    ta.Update(m_Request);
                    // Closes the shared connection once the save is done, whether or not Update
                    // opened it.
                    if (ta != null && ta.Connection != null) { ta.Connection.Close(); }
                }
                else if (tblResp != null)
                {
                    // With a link already set, a single match replaces it only when the two
                    // differ. An equal value causes no database write.
                    if (tblResp.Rows.Count == 1)
                    {
                        if (m_Request[0].trans_id_to_void != tblResp[0].payl_trans_id)
                        {
                            try
                            {
                                // Replaces the old link with the match's payl_trans_id.
                                m_Request[0].trans_id_to_void = tblResp[0].payl_trans_id;
                            }
                            catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }

                            dtsRequestResponeTableAdapters.tblRequestTableAdapter ta = new dtsRequestResponeTableAdapters.tblRequestTableAdapter();
                            //update request table
                            DBServer dbs = new DBServer();
                            ta.Connection = DBServer.DBCnn;
                            // Writes the corrected link back to the request table.
                            ta.Update(m_Request);
                            if (ta != null && ta.Connection != null) { ta.Connection.Close(); }
                        }
                    }
                    else if (tblResp.Rows.Count >= 1)
                    {
                        // The id is placed in the filter as a quoted string literal, so a
                        // non-numeric id such as "NA" simply finds no match. When the current link
                        // is among the matches it is kept. Otherwise the first match replaces it.
                        if (tblResp.Select("payl_trans_id = '" + EscapeSqlValue(m_Request[0].trans_id_to_void) + "'").Length == 0) // search unsuccessfull, use new key
                        {
                            // On this path the current link is not among the matches, so the first
                            // matching row's id is adopted and saved.
                            if (m_Request[0].trans_id_to_void != tblResp[0].payl_trans_id)
                            {
                                try
                                {
                                    // Adopts the first row's payl_trans_id as the new link.
                                    m_Request[0].trans_id_to_void = tblResp[0].payl_trans_id;
                                }
                                catch (Exception ex) { Logger.WriteErrorLog(ex.ToString()); }

                                dtsRequestResponeTableAdapters.tblRequestTableAdapter ta = new dtsRequestResponeTableAdapters.tblRequestTableAdapter();
                                //update request table
                                DBServer dbs = new DBServer();
                                ta.Connection = DBServer.DBCnn;
                                // Saves the request row with its new link.
                                ta.Update(m_Request);
                                if (ta != null && ta.Connection != null) { ta.Connection.Close(); }
                            }
                        }
                    }
                }
            }
            // A non-blank merchant id from the reply updates two places: the in-memory
            // CRDBPlatform settings and the tblPlatform row that matches that platform's ID and
            // display name.
            if (!m_Response[0].IsmerchantIdNull() && !string.IsNullOrWhiteSpace(m_Response[0].merchantId))
            {
                try
                {
                    //store mId back to DB & memory
                    GlobalParams.CRDBPlatform.MerchantID = m_Response[0].merchantId;
                    // All three values are escaped. If the update fails, the in-memory MerchantID
                    // set above remains changed while the database keeps its old value.
                    DBServer.ExecuteNonQuery(string.Format(@"UPDATE [tblPlatform] SET [merchant_id]='{0}' WHERE [platform_code]='{1}' AND [platform_name]='{2}'",
                                         EscapeSqlValue(m_Response[0].merchantId),
                                         EscapeSqlValue(GlobalParams.CRDBPlatform.ID),
                                         EscapeSqlValue(GlobalParams.CRDBPlatform.DisplayName)), null);
                }
                catch (Exception ex) { Logger.WriteErrorLog("Exception updating Merchant Id for Credit/Debit Platform => " + ex.ToString()); }
            }

            // ProcessorResponse is a fresh object built from respParam's serialized form, so it
            // includes the defaults filled in above.
            ProcessorResponse = new ProcessorResponseParam();
            ProcessorResponse.DeSerializeXMLResponse(respParam.SerializeResponse());
        }

        // Doubles single quotes so a value stays inside its SQL string literal
        private static string EscapeSqlValue(object value)
        {
            // A null value becomes an empty string, and each single quote is doubled. For example,
            // a'b becomes a''b, which keeps the value inside its '...' literal.
            return value == null ? "" : value.ToString().Replace("'", "''");
        }
    }
}
