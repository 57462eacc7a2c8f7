/*
 * Carries out one payment request against the card host over HTTPS and turns the result into the
 * serialized response the client expects. ProcessMessage deserializes the XML request, checks the
 * merchant terminal id and dispatches on the action code. Purchase and refund post a form to the
 * smart terminal, poll the returned request every 500 ms until it is COMPLETE, then fetch the
 * resulting transaction; void sends a PUT to the original transaction instead.
 * ParseProcessorResponse and the Parse helpers map the host JSON into m_strctResp, which
 * WriteTransResult serializes. All HTTP calls build URLs from EndPoints.EndPointHostName and
 * authenticate with Program.APILogin and Program.APIKey.
 */
using ZenbeVia;
using PayLTool;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Reflection;
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Runtime.Serialization.Json;

namespace ca.renvolia.paymentprocessors.PayJunction
{
    class RequestProcessing : IDisposable
    {
        #region "Constants/Data Members"


        /// <summary>
        /// Overwritten by DeSerializeXMLRequest on each ProcessMessage call.
        /// </summary>
        private ZenbeVia.ProcessorRequestParamCrDB m_strctReq = new ZenbeVia.ProcessorRequestParamCrDB();
        /// <summary>
        /// Only CardType is cleared at the start of ProcessMessage. The other fields begin at their
        /// defaults because Program creates a new instance for each message.
        /// </summary>
        private ZenbeVia.ProcessorResponseParam m_strctResp = new ZenbeVia.ProcessorResponseParam();

        /// <summary>
        /// Taken from UUIDTerminal and placed in the smartterminals URL paths.
        /// </summary>
        private string __SmartTerminalID = string.Empty;
        /// <summary>
        /// Parsed from CustomValue.MerchantTerminalId and sent as TerminalID in every payload.
        /// </summary>
        int __MerchantTerminalID;

        internal int m_intLogProc = 0;
        #endregion
        #region "Properties/Enumerations"

        /// <summary>
        /// Set by Program to the client token; Program disposes and removes instances by matching
        /// this value.
        /// </summary>
        public string TokenID { get; set; }
        #endregion

        /// <summary>
        /// Holds nothing to release; Program calls it before dropping an instance from its list.
        /// </summary>
        public void Dispose()
        {
        }


        public string ProcessMessage(string Parameters)
        {
            try
            {
                m_strctReq.DeSerializeXMLRequest(Parameters);
                m_strctResp.CardType = string.Empty;

                __SmartTerminalID = m_strctReq.UUIDTerminal;

                // A missing or non-integer terminal id stops here with code 200 and no HTTP call.
                // A null CustomValue throws instead and ends as code -1.
                if (!Int32.TryParse(m_strctReq.CustomValue.MerchantTerminalId, out __MerchantTerminalID))
                {
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = "Missing required parameters: Merchant Terminal ID";
                    return WriteTransResult();
                }

                // A non-numeric TransTO falls back to 130000 ms.
                if (!Int32.TryParse(m_strctReq.TransTO, out intTransTOMilliSec))
                    intTransTOMilliSec = 130000;

                // InitializeConnection returns false only if copying CompType throws.
                if(!InitializeConnection())
                {
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = "The payment terminal is not responding";
                    return WriteTransResult();
                }
                
                // Action codes: 00 purchase, 10 refund, 30 void, 51 and 53 batch close, and 29
                // accepted with no work. For 29 and batch close the response is serialized with
                // whatever fields it already holds.
                switch (m_strctReq.Action)
                {

                    case "00":
                        ProcessPurchase();
                        break;

                    case "10":
                        ProcessRefund();
                        break;

                    case "30":
                        ProcessVoid();
                        break;

                    case "51":
                    case "53":
                        ProcessBatchClose();  // ...PayJunction does not support batches
                        break;

                    case "29":  // Set default tip
                        break;

                    default:
                        // For an unknown code such as 99 the reply carries -1 and "Unsupported
                        // functionality: 99".
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                        break;
                }
            }
            catch (SocketException SockEx)
            {
                if (SockEx.ErrorCode == 10060 || SockEx.ErrorCode == 10061)//mapping connection timeout and host not found error to pp not connected
                {
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = SockEx.Message;
                }
                else
                {
                    // Other socket errors are reported as -1 with the socket message.
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = SockEx.Message;
                }
            }
            catch (Exception ex)
            {
                // Any other failure, such as an Amount that double.Parse rejects, becomes -1 with
                // the exception message.
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
            // Every path, including both catch blocks, ends by serializing m_strctResp.
            return WriteTransResult();
        }

        /// <summary>
        /// Drops the first two characters: "AB1234" gives "1234". A value shorter than two
        /// characters throws.
        /// </summary>
        string GetInvoiceNumber()
        {
            return m_strctReq.RenvoliaTransactionId.Substring(2);
        }

        /// <summary>
        /// Pads to at least two digits: 7 gives "07", and 123 stays "123".
        /// </summary>
        string GetNextRequestNumber()
        {
            return Program.m_intServiceRequestNumber.ToString().PadLeft(2, '0');
        }

        bool InitializeConnection()
        {
            try
            {
                // __TERMINAL_IP is static, so the last request's CompType is the value every
                // instance sees.
                __TERMINAL_IP = m_strctReq.CompType;

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Blank values, the text "null" and values shorter than two characters count as needing a
        /// signature. Otherwise the text after the first two characters must equal one listed code
        /// as a whole: "1E03" leaves "03" and returns true, while "1E0300" leaves "0300" and
        /// returns false.
        /// </summary>
        bool IsSignatureRequired(string cvmResult)
        {
            if (string.IsNullOrWhiteSpace(cvmResult) || cvmResult.Length < 2 || cvmResult.Equals("null", StringComparison.InvariantCultureIgnoreCase))
                return true;

            string cvmFlags = cvmResult.Substring(2);

            // these are from ProcessorRequestParam.REQUEST_PIN_ENTERED
            if (cvmFlags == "03" || cvmFlags == "05" || cvmFlags == "43" || cvmFlags == "45" || cvmFlags == "1E" || cvmFlags == "5E")
                return true;

            return false;
        }

        string ParseAccountType(string accountType)
        {
            // Exact, case-sensitive match after trimming: CHECKING gives 2, SAVINGS 1 and anything
            // else 0. A null input throws.
            switch (accountType.Trim())         // only applicable if debit card
            {
                case "CHECKING":
                    return "2";
                case "SAVINGS":
                    return "1";
                default:
                    return "0"; // unknown?
            }
        }

        /// <summary>
        /// Fills the response from the host's transaction JSON. A null result sets only Verbiage
        /// and leaves ResponseCode as it was. A null response member means failure with code 300.
        /// Approved and declined results otherwise fill the same fields, differing in their codes
        /// and in which vault member supplies the card type.
        /// </summary>
        void ParseProcessorResponse(ProcessorResponseMessage result)
        {
            if (result == null)
            {
                m_strctResp.Verbiage = "Processing Error";               
                return;
            }
                
            try
            {
                if (result.response == null) // failed
                {
                    m_strctResp.RenvoliaResponseCode = "300";
                    m_strctResp.ResponseCode = "300";
                }
                else if (result.response.approved)  // approved
                {
                    m_strctResp.RenvoliaResponseCode = "0";
                    m_strctResp.ResponseCode = "0";

                    // amountBase is a dollar string converted to cents: "10.50" gives 1050,
                    // written as "1050".
                    m_strctResp.ApprovedAmount = (Convert.ToDouble(result.amountBase, CultureInfo.InvariantCulture) * 100).ToString();

                    // A null processor, settlement or vault member throws here or below, and the
                    // catch then replaces the code with 200.
                    if (!string.IsNullOrWhiteSpace(result.response.processor.approvalCode))
                    {
                        m_strctResp.AuthCode = result.response.processor.approvalCode.Trim();
                    }

                    if (!string.IsNullOrWhiteSpace(result.settlement.settlementId.ToString()))
                    { 
                        m_strctResp.BatchNo = result.settlement.settlementId.ToString().Trim();   // settlementId would not be known at transaction processing
                    }

                    if (!string.IsNullOrWhiteSpace(result.vault.lastFour))
                    {
                        // Only the last four digits are kept, behind twelve asterisks: lastFour
                        // 1234 gives ************1234.
                        m_strctResp.CardNumber = "************" + result.vault.lastFour.Trim();
                    }

                    // The approved branch reads vault.accountType, so CHECKING or SAVINGS gives
                    // DEBIT, and the same value then sets Account to 2 or 1.
                    m_strctResp.CardType = ParseCardType(result.vault.accountType);

                    if (m_strctResp.CardType == "DEBIT")
                    {
                        m_strctResp.Account = ParseAccountType(result.vault.accountType);
                    }

                    if (!string.IsNullOrWhiteSpace(result.method))
                    {
                        m_strctResp.CardEntryMode = ParseCardEntryType(result.method);
                    }

                    // fake out the CvmResult
                    m_strctResp.CvmResult = string.Empty;   // default to blank -- no signature required
                    // SignatureReq is fixed to FALSE here; IsSignatureRequired is not consulted.
                    m_strctResp.SignatureReq = "FALSE";     // since we cannot rely on CvmResult

                    if (!string.IsNullOrWhiteSpace(result.invoiceNumber))
                    {
                        m_strctResp.InvoiceNo = result.invoiceNumber;
                    }

                    m_strctResp.TermRefNo = result.transactionId.ToString();

                    if(!string.IsNullOrWhiteSpace(result.amountSurcharge))
                    {
                        m_strctResp.Surcharge = (Convert.ToDouble(result.amountSurcharge, CultureInfo.InvariantCulture) * 100).ToString();
                    }

                    if (!string.IsNullOrWhiteSpace(result.amountTip))
                    {
                        // The tip is written to Surcharge as well, so when both amounts are
                        // present the tip value is what remains.
                        m_strctResp.Surcharge = (Convert.ToDouble(result.amountTip, CultureInfo.InvariantCulture) * 100).ToString();
                    }

                    m_strctResp.Verbiage = result.response.message;

                    m_strctResp.TransactionReferenceNumber = result.transactionId.ToString();

                    DateTime dt;
                    // The text must match yyyy-MM-ddTHH:mm:ssZ exactly, with T and Z as literals,
                    // and the time is taken as local. Fractional seconds or an offset fail the
                    // parse, and the current local time is used instead.
                    if (!DateTime.TryParseExact(result.created, "yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out dt))
                        dt = DateTime.Now;

                    // The '/' and ':' in these patterns are replaced by the current culture's date
                    // and time separators.
                    m_strctResp.TransDate = dt.ToString("dd/MM/yyyy");
                    m_strctResp.TransTime = dt.ToString("HH:mm:ss");
                }
                else    // transaction failed
                {
                    // Declined results pass the host's code through unchanged and leave
                    // RenvoliaResponseCode untouched.
                    m_strctResp.ResponseCode = result.response.code;
                   
                    m_strctResp.ApprovedAmount = (Convert.ToDouble(result.amountBase, CultureInfo.InvariantCulture) * 100).ToString();

                    if (!string.IsNullOrWhiteSpace(result.response.processor.approvalCode))
                    {
                        m_strctResp.AuthCode = result.response.processor.approvalCode.Trim();
                    }

                    if (!string.IsNullOrWhiteSpace(result.settlement.settlementId.ToString()))
                    {
                        m_strctResp.BatchNo = result.settlement.settlementId.ToString().Trim();   // settlementId would not be known at transaction processing
                    }

                    if (!string.IsNullOrWhiteSpace(result.vault.lastFour))
                    {
                        m_strctResp.CardNumber = "************" + result.vault.lastFour.Trim();
                    }

                    // This branch reads vault.type rather than vault.accountType for the card type
                    // and account.
                    m_strctResp.CardType = ParseCardType(result.vault.type);

                    if (m_strctResp.CardType == "DEBIT")
                    {
                        m_strctResp.Account = ParseAccountType(result.vault.type);
                    }

                    if (!string.IsNullOrWhiteSpace(result.method))
                    {
                        m_strctResp.CardEntryMode = ParseCardEntryType(result.method);
                    }

                    // fake out the CvmResult
                    m_strctResp.CvmResult = string.Empty;   // default to blank -- no signature required
                    m_strctResp.SignatureReq = "FALSE";     // since we cannot rely on CvmResult

                    if (!string.IsNullOrWhiteSpace(result.invoiceNumber))
                    {
                        m_strctResp.InvoiceNo = result.invoiceNumber;
                    }

                    m_strctResp.TermRefNo = result.transactionId.ToString();

                    if (!string.IsNullOrWhiteSpace(result.amountSurcharge))
                    {
                        m_strctResp.Surcharge = (Convert.ToDouble(result.amountSurcharge, CultureInfo.InvariantCulture) * 100).ToString();
                    }

                    if (!string.IsNullOrWhiteSpace(result.amountTip))
                    {
                        m_strctResp.Surcharge = (Convert.ToDouble(result.amountTip, CultureInfo.InvariantCulture) * 100).ToString();
                    }
                    m_strctResp.Verbiage = result.response.message;

                    m_strctResp.TransactionReferenceNumber = result.transactionId.ToString();

                    DateTime dt;
                    if (!DateTime.TryParseExact(result.created, "yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out dt))
                        dt = DateTime.Now;

                    m_strctResp.TransDate = dt.ToString("dd/MM/yyyy");
                    m_strctResp.TransTime = dt.ToString("HH:mm:ss");

                }
            }
            catch (Exception)
            {
                // Any exception while mapping, including a malformed amount, reports code 200 with
                // a generic message. Fields set before the failure stay set.
                m_strctResp.Verbiage = "Processing Error";
                m_strctResp.ResponseCode = "200";
            }
        }

        string ParseCardEntryType(string entryType)
        {
            // source is from ProcessorRequestParam.MIRENO_AccountData_How_Entered
            switch (entryType.Trim())
            {
                case "KEYED":
                    return "M";
                case "SWIPED":
                    return "S";
                case "CHIP":
                    return "I";
                case "CONTACTLESS":
                    return "C";
                default:
                    return "O";
            }
        }

        string ParseCardType(string cardtype)
        {
            // Both CHECKING and SAVINGS map to DEBIT, which is what makes ParseProcessorResponse
            // fill Account. Unknown names give UNKNOWN, and a null input throws.
            switch (cardtype.Trim())
            {
                case "AMERICAN_EXPRESS":
                    return "AMEX";
                case "CHECKING":
                    return "DEBIT";
                case "SAVINGS":
                    return "DEBIT";
                case "DINERS":
                    return "DINERS";
                case "MASTERCARD":
                    return "M/C";
                case "VISA":
                    return "VISA";
                case "DISCOVER":
                    return "DISCOVER";
                case "JCB":
                    return "JCB";
                default:
                    return "UNKNOWN";
            }
        }

        string ParseReceipt(string originalReceipt)
        {
            // receipt lines are separated by the hex sequence "1E 1D"
            byte[] groupSeparator = { 0x1E, 0x1D };
            // Splits on the two-byte sequence. Each non-blank piece then loses its first six
            // characters, so a non-blank piece shorter than six throws. The pieces are rejoined
            // with the platform newline.
            string[] receiptLines =  originalReceipt.Split(new string[] { System.Text.Encoding.ASCII.GetString(groupSeparator) }, StringSplitOptions.None);
            for(int intX = 0; intX < receiptLines.Length; intX++)
            {
                if (!string.IsNullOrWhiteSpace(receiptLines[intX]))
                    receiptLines[intX] = receiptLines[intX].Substring(6);
            }
            return string.Join(Environment.NewLine, receiptLines);            
        }

        string ParseResponseCode(string result)
        {
            // Only 00 counts as success (0); every other value, null included, maps to 200.
            if (result == "00")
                return "0";

            return "200";
        }

        void ParseEMVTc(string strEMVTc)
        {
            // Input "X1: ABCD" gives EMVAcType X1 and EMVAc ABCD. ":ABCD" sets only EMVAc, and
            // text without a colon sets nothing.
            strEMVTc = strEMVTc.Trim();
            if (strEMVTc.Length > 0)
            {
                int iPos = strEMVTc.IndexOf(":");
                if (iPos == 0)
                {
                    m_strctResp.EMVAc = strEMVTc.Substring(1);
                }
                else if (iPos > 0)
                {
                    m_strctResp.EMVAcType = strEMVTc.Substring(0, iPos).Trim();
                    m_strctResp.EMVAc = strEMVTc.Substring(iPos + 1).Trim();
                }
            }
        }

        /// <summary>
        /// Leaves the response untouched, so batch-close actions return whatever m_strctResp
        /// already holds.
        /// </summary>
        void ProcessBatchClose()
        {
        }

        void ProcessPurchase()
        {
            // Amount arrives in cents and is sent in dollars: 1050 becomes 10.5.
            List<KeyValuePair<string, string>> requestPayload = new ProcessorMessage()
            {
                AmountBase = (double.Parse(m_strctReq.Amount) / 100),
                TerminalID = __MerchantTerminalID
            }.GetRequestPaymentMessage();

            string endPoint = string.Format("https://{0}/smartterminals/{1}/request-payment", EndPoints.EndPointHostName, __SmartTerminalID);

            ProcessorResponseMessage response = PostRequest(EndPoints.GetEndPoint(endPoint)
                                                            , new FormUrlEncodedContent(requestPayload));

            if (response.errors != null && (response.errors.Count() > 0))  // send failed
            {
                m_strctResp.ResponseCode = "200";
                foreach (Errors err in response.errors)
                {
                    // Each error is appended as "message (parameter)" with no separator between
                    // entries.
                    m_strctResp.Verbiage += err.message + " (" + err.parameter + ")";
                }
            }
            else
            {
                // parse response and check on status
                Guid requestPaymentId = response.requestPaymentId;

                // The poll URL uses the requestPaymentId returned by the post.
                endPoint = string.Format("https://{0}/smartterminals/requests/{1}", EndPoints.EndPointHostName, response.requestPaymentId);

                const int intSecondMilliSec = 500;   // delay of 500ms seems optimal

                // pool until status is complete
                do
                {
                    // The loop has no count or time limit. It ends only when a poll returns null
                    // errors and a status of COMPLETE in any letter case, or when an exception
                    // escapes. For example, when GetRequest returns null, response.errors throws,
                    // and ProcessMessage reports that as -1.
                    response = GetRequest(EndPoints.GetEndPoint(endPoint));
                    Thread.Sleep(intSecondMilliSec);
                    
                }
                while ((response.errors != null || response.status.ToUpper() != "COMPLETE"));

            }
            /*
                * Process results
                */

            if (response.transactionId > 0)
            {
                // A response with a transaction id is replaced by the full transaction record,
                // which ParseProcessorResponse then maps. Without an id, the status response
                // itself is mapped.
                endPoint = string.Format("https://{0}/transactions/{1}", EndPoints.EndPointHostName, response.transactionId);
                response = GetRequest(EndPoints.GetEndPoint(endPoint));
            }

            // This also runs on the error path, so it can overwrite the 200 set above.
            ParseProcessorResponse(response);
        }


        void ProcessRefund()
        {
            // Same flow as ProcessPurchase, with the refund payload posted to the same
            // request-payment endpoint.
            List<KeyValuePair<string, string>> requestPayload = new ProcessorMessage()
            {
                AmountBase = (Double.Parse(m_strctReq.Amount) / 100),
                TerminalID = __MerchantTerminalID
            }.GetRequestRefundMessage();

            string endPoint = string.Format("https://{0}/smartterminals/{1}/request-payment", EndPoints.EndPointHostName, __SmartTerminalID);

            ProcessorResponseMessage response = PostRequest(EndPoints.GetEndPoint(endPoint)
                                                            , new FormUrlEncodedContent(requestPayload));

            if (response.errors != null && (response.errors.Count() > 0))  // send failed
            {
                m_strctResp.ResponseCode = "200";
                foreach (Errors err in response.errors)
                {
                    m_strctResp.Verbiage += err.message + " (" + err.parameter + ")";
                }
            }
            else
            {
                // parse response and check on status
                Guid requestPaymentId = response.requestPaymentId;

                endPoint = string.Format("https://{0}/smartterminals/requests/{1}", EndPoints.EndPointHostName, response.requestPaymentId);

                const int intSecondMilliSec = 500;   // delay of 500ms seems optimal

                // pool until status is complete
                do
                {
                    response = GetRequest(EndPoints.GetEndPoint(endPoint));
                    Thread.Sleep(intSecondMilliSec);
                    
                }
                while ((response.errors != null || response.status.ToUpper() != "COMPLETE"));

            }
            /*
                * Process results
                */

            if (response.transactionId > 0)
            {
                endPoint = string.Format("https://{0}/transactions/{1}", EndPoints.EndPointHostName, response.transactionId);
                response = GetRequest(EndPoints.GetEndPoint(endPoint));
            }

            ParseProcessorResponse(response);
        }

        ProcessorResponseMessage ProcessTransactionRequest(ProcessorMessage request, string endPoint)
        {
            // Builds the payment form from the given message and posts it to the endpoint after
            // passing the endpoint through EndPoints.GetEndPoint.
            List<KeyValuePair<string, string>> requestPayload = request.GetRequestPaymentMessage();

            return PostRequest(EndPoints.GetEndPoint(endPoint)
                                                            , new FormUrlEncodedContent(requestPayload));
        }

        void ProcessVoid()
        {
            List<KeyValuePair<string, string>> requestPayload = new ProcessorMessage()
            {
                AmountBase = (double.Parse(m_strctReq.Amount) / 100),
                TerminalID = __MerchantTerminalID
            }.GetRequestVoidMessage();

            // The void goes straight to the original transaction's URL, keyed by
            // VoidOrigTrxRefNumber, as a PUT with no polling.
            string endPoint = string.Format("https://{0}/transactions/{1}", EndPoints.EndPointHostName, m_strctReq.VoidOrigTrxRefNumber);

            ProcessorResponseMessage response = PutRequest(EndPoints.GetEndPoint(endPoint)
                                                            , new FormUrlEncodedContent(requestPayload));

            if (response.errors != null && (response.errors.Count() > 0))  // send failed
            {
                m_strctResp.ResponseCode = "200";
                foreach (Errors err in response.errors)
                {
                    m_strctResp.Verbiage += err.message + " (" + err.parameter + ")";
                }
            }
            /*
                * Process results
                */

            ParseProcessorResponse(response);
        }

        /// <summary>
        /// Each call uses a new HttpClient carrying the Basic login and application key from
        /// Program. The status code is not checked; whatever body comes back is deserialized.
        /// Blocking on .Result wraps failures in AggregateException, which ProcessMessage reports
        /// as -1 rather than through its SocketException branch.
        /// </summary>
        ProcessorResponseMessage PostRequest(string url, FormUrlEncodedContent content)
        {
            ProcessorResponseMessage processorResponse = null;

            using (var client = new HttpClient())
            {
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Program.APILogin);
                client.DefaultRequestHeaders.Add("X-PJ-Application-Key", Program.APIKey);

                using (var response = client.PostAsync(url
                                        , content).Result)
                {
                    processorResponse = ProcessorResponseMessage.Deserialize(response.Content.ReadAsStringAsync().Result);
                }                    

                return processorResponse;
            }
        }

        /// <summary>
        /// Unlike PostRequest and PutRequest, this catches every failure, logs it and returns null.
        /// The raw JSON is written to the comm log before it is deserialized.
        /// </summary>
        ProcessorResponseMessage GetRequest(string url)
        {
            ProcessorResponseMessage processorResponse = null;
            try
            {
                using (var client = new HttpClient())
                {
                    client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Program.APILogin);
                    client.DefaultRequestHeaders.Add("X-PJ-Application-Key", Program.APIKey);

                    using (var response = client.GetAsync(url).Result)
                    {
                        var jsonResponse = response.Content.ReadAsStringAsync().Result;
                        PayLLogger.WriteCommMsg("GetRequest response: " + jsonResponse);

                        processorResponse = ProcessorResponseMessage.Deserialize(jsonResponse);
                    }                   
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ELOG, ex.Message);
            }

            return processorResponse;
        }

        /// <summary>
        /// Same as PostRequest but sends a PUT; failures propagate to ProcessMessage.
        /// </summary>
        ProcessorResponseMessage PutRequest(string url, FormUrlEncodedContent content)
        {
            ProcessorResponseMessage processorResponse = null;

            using (var client = new HttpClient())
            {
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Program.APILogin);
                client.DefaultRequestHeaders.Add("X-PJ-Application-Key", Program.APIKey);

                using (var response = client.PutAsync(url
                                        , content).Result)
                {
                    processorResponse = ProcessorResponseMessage.Deserialize(response.Content.ReadAsStringAsync().Result);
                }

                return processorResponse;
            }
        }

        string WriteTransResult()
        {
            // Every result path in ProcessMessage serializes through here.
            return m_strctResp.SerializeResponse();
        }

        /// <summary>
        /// Posts a prompt request to the terminal. When the host returns a requestId, it polls that
        /// request every 500 ms until COMPLETE; without one it stops at once. Exceptions are logged
        /// rather than thrown.
        /// </summary>
        int getChoices()
        {
            try
            {
                List<KeyValuePair<string, string>> requestPayload = new ProcessorMessage()
                {
                    TerminalID = __MerchantTerminalID
                }.GetRequestPromptMessage();

                string endPoint = string.Format("https://{0}/smartterminals/{1}/request-prompt", EndPoints.EndPointHostName, __SmartTerminalID);

                ProcessorResponseMessage response = PostRequest(EndPoints.GetEndPoint(endPoint)
                                                                , new FormUrlEncodedContent(requestPayload));

                if (response.requestId != null)
                {
                    endPoint = string.Format("https://{0}/smartterminals/requests/{1}", EndPoints.EndPointHostName, response.requestId);

                    // pool until status is complete
                    do
                    {
                        response = GetRequest(EndPoints.GetEndPoint(endPoint));
                        Thread.Sleep(500);

                    }
                    while ((response.errors != null || response.status.ToUpper() != "COMPLETE"));
                }
                else
                {
                    return -1;                    
                }

                return -1;
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ELOG, ex.Message);
            }
            return -1;
        }



        #region "Class Constants"
        int intACKTTOMilliSec = 5000;
        int intKeepAliveInterval = 1000;
        /// <summary>
        /// Only a default: ProcessMessage overwrites it from TransTO on every call.
        /// </summary>
        int intTransTOMilliSec = 130000;
        #endregion

        #region "Class Variables"
        static string __TERMINAL_IP = string.Empty;
        #endregion

    }
}
