/*
 * Turns a response DataTable into the tag-delimited text returned to the client, and resolves
 * numeric response codes to readable messages. SerializeResponseMsg walks the first row's columns,
 * renames each one through DBFieldNameToMsgFieldName and drops any column it cannot map.
 * ResolveRespCodeToMsg first asks the database, over DBServer's connection and the return-code
 * table adapter, for a description in the configured language. It falls back to fixed English text
 * when that lookup fails or finds nothing. UnpackClientMessage returns its input unchanged.
 */
using System;
using ca.renvolia.SynoRex;

namespace BeldeTra
{
    static class Messaging
    {
        internal static string UnpackClientMessage(string strMsg)
        {
            return strMsg;
        }

        /// <summary>
        /// Only row 0 is serialized, with columns emitted in table order, and an empty table yields
        /// the empty string. Example: resp_code "00", req_trans_id "17" and an unmapped column
        /// produce
        /// &lt;TransRespCode&gt;00&lt;/TransRespCode&gt;&lt;reqtransid&gt;17&lt;/reqtransid&gt;&lt;CheckNumber&gt;17&lt;/CheckNumber&gt;.
        /// </summary>
        internal static string SerializeResponseMsg(dtsRequestRespone.tblResponseDataTable dtResponse)
        {

            string strRetVal = "";
            if (dtResponse.Count > 0)
            {
                for (int i = 0; i < dtResponse.Columns.Count; i++)
                {
                    string strColTag = DBFieldNameToMsgFieldName(dtResponse.Columns[i].ColumnName);
                    // An empty tag means the column has no message field, so it is left out
                    // entirely.
                    if (strColTag != string.Empty)
                    {
                        strRetVal += "<" + strColTag + ">"
                            + GetDataColumnValue(dtResponse[0][i])
                            + "</" + strColTag + ">";
                        // The request transaction id is sent twice, as reqtransid and again as
                        // CheckNumber, with the same value.
                        if (strColTag == "reqtransid") strRetVal += "<CheckNumber>"
                            + GetDataColumnValue(dtResponse[0][i])
                            + "</CheckNumber>";
                    }
                }
            }
            return strRetVal;
        }

        /// <summary>
        /// A NULL cell becomes the empty string; any other value is cast to string, so a mapped
        /// column holding a non-string type throws InvalidCastException.
        /// </summary>
        private static string GetDataColumnValue(object value)
        {
            if (value == DBNull.Value)
                return "";
            else
                return (string)value;
        }

        /// <summary>
        /// Maps each database column name to its message tag by exact, case-sensitive match.
        /// Several names map to themselves. Unknown names return the empty string, which
        /// SerializeResponseMsg treats as a column to skip.
        /// </summary>
        internal static string DBFieldNameToMsgFieldName(string strColName)
        {
            switch (strColName)
            {
                case "payl_trans_id":
                    return "PAYLinqTransId";
                case "processed_amt":
                    return "ProcessedAmount";
                case "resp_code":
                    return "TransRespCode";
                case "resp_msg":
                    return "TransRespMsg";
                case "card_type":
                    return "CardTypeUsed";
                case "card_no":
                    return "CardNo";
                case "g_card_balance":
                    return "CardBalance";
                case "provider_trans_id":
                    return "ProviderTransID";
                case "card_exp_dt":
                    return "CardExpDate";
                case "card_code":
                    return "CardCode";
                case "invoice_no":
                    return "InvoiceNumber";
                case "recpt_merchant":
                    return "MerchantReceipt";
                case "recpt_customer":
                    return "CustomerReceipt";
                case "tip_amt":
                    return "TipAmt";
                case "signature_capture":
                    return "Signature";
                case "mime_type":
                    return "MimeType";
                case "emv_name":
                    return "EmvName";
                case "emv_aid":
                    return "EmvAid";
                case "emv_tvr":
                    return "EmvTvr";
                case "emv_tsi":
                    return "EmvTsi";
                case "trace":
                    return "Trace";
                case "merch_endorse":
                    return "MEndorse";
                case "cust_endorse":
                    return "CEndorse";
                case "header":
                    return "Header";
                case "footer":
                    return "Footer";
                case "account":
                    return "Account";
                case "cust_lang":
                    return "CustLang";
                case "token":
                    return "Token";
                case "tokenexp":
                    return "TokenExp";
                case "card_entry_mode":
                    return "cardentrymode";
                // SerializeResponseMsg compares the tag text reqtransid exactly to add
                // CheckNumber, so renaming this tag also stops that extra element.
                case "req_trans_id":
                    return "reqtransid";
                case "trans_code":
                    return "TransactionCode";
                case "surcharge":
                    return "SurCharge";
                case "sig_req":
                    return "SignatureReq";
                case "cvm_result":
                    return "CvmResult";
                case "cust_ref":
                    return "CustomerReference";
                case "debit_rrn":
                    return "DebitRRN";
                case "cashier":
                    return "ServerNumber";
                case "device_id":
                    return "DeviceID";
                case "table_no":
                    return "TableNumber";
                case "trans_status":
                    return "TransactionStatus";
                case "terminal_ref_no":
                    return "TerminalReference";
                case "host_response_text":
                    return "HostResponseMsg";
                case "host_response_code":
                    return "HostResponseCode";
                case "batch_no":
                    return "BatchNo";
                case "terminal_id":
                    return "TerminalID";
                case "merchant_id":
                    return "MerchantID";
                case "cust_name":
                    return "CustomerName";
                case "cust_card_desc":
                    return "CustomerCardDescription";
                case "sequenceNumber":
                    return "SequenceNumber";
                case "transactionReferenceNumber":
                    return "TransactionReferenceNumber";
                case "emv_ac":
                    return "EMVAc";
                case "emv_ac_type":
                    return "EMVAcType";
                case "emv_aip":
                    return "EMVAIP";
                case "emv_app_label":
                    return "EMVAppLabel";
                case "emv_atc":
                    return "EMVATC";
                case "emv_cmvr":
                    return "EMVCMVR";
                case "emv_iacdf":
                    return "EMVIACDF";
                case "emv_iacdn":
                    return "EMVIACDN";
                case "emv_iacol":
                    return "EMVIACOL";
                case "emv_iad":
                    return "EMVIAD";
                case "emv_ps":
                    return "EMVPS";
                case "emv_rfidttq":
                    return "EMVRFIDTTQ";
                case "emv_rfidctq":
                    return "EMVRFIDCTQ";
                case "emv_upd":
                    return "EMVUPD";
                case "HostCardEntryCode":
                    return "HostCardEntryCode";
                case "HostStatusMerch":
                    return "HostStatusMerch";
                case "HostStatusCust":
                    return "HostStatusCust";
				case "cvd_response":
                    return "CVDResponse";
                case "emv_tc":
                    return "EMVTC";
                case "emv_tcd":
                    return "EMVTcd";
                case "donation":
                    return "Donation";
                case "CardStatus":
                    return "CardStatus";
                case "Currencycode":
                    return "CurrencyCode";
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Converts the enum to its integer value as text and calls the string overload, so both
        /// overloads share the database lookup and the fallback.
        /// </summary>
        internal static string ResolveRespCodeToMsg(ResponseCodes respcode)
        {
            return ResolveRespCodeToMsg(((int)respcode).ToString());
        }

        /// <summary>
        /// A database description for the code in GlobalParams.PAYLSetup.LangCode wins. Any
        /// exception in that lookup, including int.Parse failing on a non-numeric code, is
        /// swallowed and the fixed text below is used.
        /// </summary>
        internal static string ResolveRespCodeToMsg(string respcode)
        {
            try
            {
                object tmpval = null;
                using (System.Data.SqlClient.SqlConnection cnn = DBServer.DBCnn)
                {
                    cnn.Open();
                    using (dtsOtherSettingsTableAdapters.tblRetCodeTableAdapter mTA = new dtsOtherSettingsTableAdapters.tblRetCodeTableAdapter())
                    {
                        mTA.Connection = cnn;
                        tmpval = mTA.PayLinqRespDesc(int.Parse(respcode), GlobalParams.PAYLSetup.LangCode);
                    }
                    cnn.Close();
                    // A null result means no description row for this code and language, so
                    // control falls through to the built-in messages.
                    if (tmpval != null) return (string)tmpval;
                }
            }
            catch
            { }

            // This int.Parse is outside the try, so a non-numeric code throws FormatException
            // here; a numeric value with no case below gets Generic Error.
            switch ((ResponseCodes)int.Parse(respcode))
            {
                case ResponseCodes.Success:
                    return "Success";

                case ResponseCodes.MessageFormatInvalid:
                    return "Request contain invalid values or fields are missing";

                case ResponseCodes.RequestTypeNotSuport:
                    return "Request type not supported";

                case ResponseCodes.AmountInvalid:
                    return "Invalid amount value";

                case ResponseCodes.ProviderNotSupport:
                    return "Service is not support";

                case ResponseCodes.ActionNotSupportForType:
                    return "The action request is not supported by the current provider";

                case ResponseCodes.MissingDataRequest:
                    return "Not all require information is supplied with a remote request";

                // Both timeout codes share one message.
                case ResponseCodes.ProcessTimeOut:
                case ResponseCodes.ProcessTimeoutSendReversal:
                    return "Time out waiting for provider to process the transaction request";

                case ResponseCodes.TerminalParamNotSetup:
                    return "Terminal setting is missing for the current request";

                case ResponseCodes.MissingProviderClientID:
                    return "The transaction requires a provider client ID. However, the client id is not set up.";

                case ResponseCodes.TransactionMissing:
                    return "The Paylinq transaction specified does not exist";

                case ResponseCodes.AutoReversalFail:
                    return "Could not reverse previous un-acked transaction";

                case ResponseCodes.AckInvalidTrans:
                    return "Calling Ack on an invalid transaction. The transaction does not exist or canceled";

                case ResponseCodes.VoidAmtNotEqual:
                    return "Calling void with an invalid amount";

                case ResponseCodes.OriginalTransWithoutAmt:
                    return "The original transaction to void has no amount";

                case ResponseCodes.AutoReversalPreviousTransFail:
                    return "Can not reverse previous time out transaction for same card";

                case ResponseCodes.PreviousTransUnCommit:
                    return "Can't process current transaction because previous transactions was not committed";

                case ResponseCodes.InvalidTransNo:
                    return "Invalid request transaction ID. Must be a number";

                case ResponseCodes.PostingToIncorrectTrans:
                    return "Posting transaction does not match any transaction";

                case ResponseCodes.ActionNotSupportForRemoteCall:
                    return "Action is not support for a remote request";

                case ResponseCodes.CardWithUncommittedTrans:
                    return "Cannot perform another transaction for card that is in uncommitted transaction";

                case ResponseCodes.NoTransToPostTo:
                    return "There is no posting transaction to post to. Please cancel the posting mode";

                case ResponseCodes.TablePayTableMissing:
                    return "Request to assign a terminal to a table pay transaction with incorrect table number";

                case ResponseCodes.TerminalNotSetUp:
                    return "Terminal is not setup";

                case ResponseCodes.CreditProviderNotSetup:
                    return "Credit/Debit provider is not setup";

                case ResponseCodes.RequiredSettingNotComplete:
                    return "Required setup information is not completed";

                case ResponseCodes.NoTerminalWithOpenBatch:
                    return "No terminals with open batch";

                case ResponseCodes.TablePayDupplicateReceipt:
                    return "Duplicate receipt number";

                case ResponseCodes.RenvoliaConfigurationError:
                    return "Renvolia Configuration Not Complete/Invalid";

                // Reached for any code without its own case, including integers that no
                // ResponseCodes member defines.
                default:
                    return "Generic Error";
            }

        }
    }
}
