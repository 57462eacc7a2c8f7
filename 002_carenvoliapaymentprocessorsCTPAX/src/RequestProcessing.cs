/*
 * Turns a serialized payment request into an HTTPS form POST to a card-terminal web service, then
 * turns the service's reply into a serialized response string. ProcessMessage deserializes the
 * request into m_strctReq and picks a handler by action code. Each handler fills a
 * ProcessorMessage and passes it through ProcessTransactionRequest and SendRequest. SendRequest
 * returns the deserialized reply, or null if the call fails, and ParseProcessorResponse maps that
 * result onto m_strctResp using small Parse helpers. Both structures are instance fields shared by
 * every step, so the request must be deserialized before any handler runs, and WriteTransResult
 * serializes whatever m_strctResp holds at the end.
 */
using System;
using System.Linq;
using System.Text;
using ZenbeVia;
using PayLTool;
using System.Net.Sockets;
using System.Threading;
using System.Globalization;
using System.Net;
using System.IO;

namespace ca.renvolia.paymentprocessors.CT.PAX
{
    class RequestProcessing : IDisposable
    {
        private static String __TERMINAL_IP = string.Empty;

        #region Private Variables
        private int intACKTTOMilliSec = 5000;
        private int intKeepAliveInterval = 1000;
        /// <summary>
        /// Transport timeout in milliseconds, 130 seconds by default; ProcessMessage replaces it on
        /// every request from the request's TransTO value, and SendRequest applies it to all three
        /// HttpWebRequest timeouts.
        /// </summary>
        private int intTransTOMilliSec = 130000;
        /// <summary>
        /// Holds the deserialized request; every handler and the response parser read from it after
        /// ProcessMessage fills it.
        /// </summary>
        private ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        /// <summary>
        /// Built up field by field during one ProcessMessage call and turned into the returned
        /// string by WriteTransResult.
        /// </summary>
        private ProcessorResponseParam m_strctResp = new ProcessorResponseParam();
        /// <summary>
        /// Passed as the process identifier to every PayLLogger.WriteCommMsg call in this class.
        /// </summary>
        internal int m_intLogProc = 0;
        #endregion

        #region Properties
        public string TokenID { get; set; }
        #endregion

        public void Dispose()
        {
        }

        #region Public
        /// <summary>
        /// Exceptions raised inside the try are caught, so the caller gets a serialized response
        /// rather than an exception. Socket refusals and timeouts become "200", the same code used
        /// for a terminal that cannot be reached, and every other exception becomes "-1" carrying
        /// the exception message.
        /// </summary>
        public String ProcessMessage(string Parameters)
        {
            try
            {
                m_strctReq.DeSerializeXMLRequest(Parameters);
                m_strctResp.CardType = String.Empty;
                // On failure, int.TryParse writes 0 into the field, so the default has to be
                // assigned again; a missing or non-numeric TransTO therefore means 130 seconds.
                if (!int.TryParse(m_strctReq.TransTO, out intTransTOMilliSec))
                    intTransTOMilliSec = 130000;
                // If this fails, the call returns at once with a "200" reply and no handler is
                // dispatched.
                if(!InitializeConnection())
                {
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = "The payment terminal is not responding";
                    return WriteTransResult();
                }

                if(!String.IsNullOrWhiteSpace(m_strctReq.CustomValue.TerminalTransCounter))
                    Program.m_intServiceRequestNumber = Convert.ToInt32(m_strctReq.CustomValue.TerminalTransCounter);
                // "51" and "53" both close the batch, and "29" is accepted but sends nothing. Any
                // other code gets "-1" with the code added to Verbiage so the caller can see what
                // was rejected.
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
                        ProcessBatchClose();
                        break;

                    case "29":
                        break;

                    default:
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                        break;
                }

            }
            catch (SocketException exp)
            {
                // Connection refusal and timeout are reported like an unreachable terminal
                // ("200"); any other socket error is reported as a general error.
                if (exp.ErrorCode == (int)SocketError.ConnectionRefused || exp.ErrorCode == (int)SocketError.TimedOut)
                {
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = exp.Message;
                }
                else
                {
                    m_strctResp.ResponseCode = "-1"; //error occured
                    m_strctResp.Verbiage = exp.Message;
                }
            }
            catch (Exception exp)
            {
                m_strctResp.ResponseCode = "-1"; //error occured
                m_strctResp.Verbiage = exp.Message;
            }
            finally
            {
            }
            return WriteTransResult();
        }
        #endregion

        #region Private Functions

        private String GetInvoiceNumber()
        {
            // Drops the first two characters of the transaction id, so "AB12345" becomes "12345".
            // An id of exactly two characters gives an empty string, while a shorter or null id
            // throws, and that exception ends in ProcessMessage's catch as "-1".
            return m_strctReq.RenvoliaTransactionId.Substring(2);
        }

        private String GetNextRequestNumber()
        {
            return Program.m_intServiceRequestNumber.ToString().PadLeft(2, '0');
        }

        private bool InitializeConnection()
        {
            try
            {
                __TERMINAL_IP = m_strctReq.CompType;
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        private bool IsSignatureRequired(string cvmResult)
        {
            // Only the first two characters decide the result, so "1E0300" yields true through
            // "1E" and "1F0002" yields false. The literal text "null" in any letter case counts as
            // absent.
            if (String.IsNullOrWhiteSpace(cvmResult) || cvmResult.Length < 2 || cvmResult.Equals("null", StringComparison.InvariantCultureIgnoreCase)) return false;
            //03, 05, 1E, 5E, 43, 45
            switch (cvmResult.Substring(0,2))
            {
                case "03":
                case "05":
                case "43":
                case "45":
                case "1E":
                case "5E":
                    return true;
                default:
                    return false;
            }
        }

        private String ParseAccountType(String accountType)
        {
            // Maps "C" to "2", "S" to "1" and anything else to "0". The input is trimmed first,
            // and a null value would throw, so callers check for blank before calling.
            switch (accountType.Trim())
            {
                case "C":
                    return "2";
                case "S":
                    return "1";
                default:
                    return "0";
            }
        }

        /// <summary>
        /// Text that is exactly MMddyyyy is rewritten as dd/MM/yyyy, which moves the day in front
        /// of the month. Any other text, including null, is returned unchanged. The null provider
        /// means the current culture, so the "/" in the output takes that culture's date separator.
        /// </summary>
        private String ParseDate(String date)
        {
            try
            {
                DateTime convertedDate;
                if(DateTime.TryParseExact(date,"MMddyyyy",null,DateTimeStyles.None, out convertedDate))
                {
                    date = convertedDate.ToString("dd/MM/yyyy");
                }
            }
            catch
            {
            }
            return date;
        }

        /// <summary>
        /// "143005" becomes "14:30:05", with the ":" taking the current culture's time separator.
        /// Text that does not match HHmmss exactly, including null, is returned unchanged.
        /// </summary>
        private String ParseTime(String time)
        {
            try
            {
                DateTime convertedTime;
                if (DateTime.TryParseExact(time, "HHmmss", null, DateTimeStyles.None, out convertedTime))
                {
                    time = convertedTime.ToString("HH:mm:ss");
                }
            }
            catch
            {

            }
            return time;
        }

        /// <summary>
        /// Sorts a reply into one of three outcomes: approved, where every terminal field is
        /// copied; a reply carrying an operation status, such as a batch close; or a return-code
        /// error. Each outcome writes only some response fields, so fields it leaves alone keep
        /// their earlier values.
        /// </summary>
        private void ParseProcessorResponse(ProcessorResponseMessage result)
        {
            if(result == null)
            {
                // ResponseCode is left as it was, so the caller sees only this Verbiage text.
                m_strctResp.Verbiage = "Processing Error";
                /*
                 * Not returning 200 - declined in this case as sometimes a valid response is received even on a null return
                 * 
                 */
                return;
            }
            try
            {
                // Only ReturnCode "00" takes the approved path. Every field copy below is guarded,
                // because the terminal may leave fields blank. Fields that are used without a
                // guard (amount, invoiceNumber, cardType, trxDate, trxTime) throw on
                // null and fall into the catch, which turns the whole reply into a decline.
                if (result.ReturnCode == ProcessorMessage.CTPAX_ReturnCode_TransactionApproved)
                {
                    if (!String.IsNullOrWhiteSpace(result.accountType)) //get account 
                        m_strctResp.Account = ParseAccountType(result.accountType);
                    // Leading zeros are removed, so "0001250" becomes "1250", and an all-zero
                    // amount becomes an empty string. The same trimming applies to surcharge, tip
                    // and token below.
                    m_strctResp.ApprovedAmount = result.amount.TrimStart(new Char[] { '0' });
                    // When the terminal sends no authorization number and the request names an
                    // original transaction to void, the auth code from the voided transaction is
                    // reported instead.
                    if(!String.IsNullOrWhiteSpace(result.authorizationNumber))
                        m_strctResp.AuthCode = result.authorizationNumber.Trim();
                    else if (!String.IsNullOrWhiteSpace(m_strctReq.VoidOrigTrxRefNumber))
                        m_strctResp.AuthCode = m_strctReq.VoidOrigAthCode;
                    if(!String.IsNullOrWhiteSpace(result.batchNumber))
                        m_strctResp.BatchNo = result.batchNumber.Trim();
                    if(!String.IsNullOrWhiteSpace(result.cardNumber))
                        m_strctResp.CardNumber = result.cardNumber.Trim();
                    m_strctResp.CardType = ParseCardType(result.cardType);
                    if(!String.IsNullOrWhiteSpace(result.cvmResults))
                    {
                        m_strctResp.CvmResult = result.cvmResults.Trim();
                        m_strctResp.SignatureReq = IsSignatureRequired(m_strctResp.CvmResult) ? "TRUE" : "FALSE";
                    }
                    else
                    {
                        m_strctResp.CvmResult = string.Empty;
                        // A blank CVM result is treated as needing a signature.
                        m_strctResp.SignatureReq = "TRUE";
                    }
                    if(!String.IsNullOrWhiteSpace(result.emvAID))
                        m_strctResp.EmvAid = result.emvAID.Trim();
                    if(!String.IsNullOrWhiteSpace(result.emvLabel))
                        m_strctResp.EMVAppLabel = result.emvLabel.Trim();

                    if (!String.IsNullOrWhiteSpace(result.emvTC))
                        ParseEMVTc(result.emvTC);

                    if(!String.IsNullOrWhiteSpace(result.emvTSI))
                        m_strctResp.EmvTsi = result.emvTSI.Trim();
                    if(!String.IsNullOrWhiteSpace(result.emvTVR))
                        m_strctResp.EmvTvr = result.emvTVR.Trim();
                    if(!String.IsNullOrWhiteSpace(result.errorDescription))
                        m_strctResp.HostRespText = result.errorDescription.Trim();
                    if(!String.IsNullOrWhiteSpace(result.expirationDate))
                        m_strctResp.CardExpirationDate = result.expirationDate.Trim();
                    
                    if(!String.IsNullOrEmpty(result.holderName))
                        m_strctResp.CustomerName = result.holderName.Trim();
                    m_strctResp.InvoiceNo = result.invoiceNumber.TrimStart(new Char[] { '0' });
                    m_strctResp.Language = ParseLanguage(result.languageCode);
                    if (!String.IsNullOrWhiteSpace(result.referenceNumber)) 
                        m_strctResp.TermRefNo = result.referenceNumber;
                    m_strctResp.ResponseCode = ParseResponseCode(result.ReturnCode);
                    if(!String.IsNullOrWhiteSpace(result.sequenceNumber))
                        m_strctResp.SequenceNumber = result.sequenceNumber.Trim();
                    if(!String.IsNullOrWhiteSpace(result.surchargeAmount))
                        m_strctResp.Surcharge = result.surchargeAmount.TrimStart(new Char[] { '0' });
                    if (!String.IsNullOrWhiteSpace(result.terminalDisp)) 
                        m_strctResp.Verbiage = result.terminalDisp.Trim();
                    // A terminal invoice number, when present, replaces the reference number set a
                    // few lines above.
                    if (!String.IsNullOrWhiteSpace(result.terminalInvoiceNumber))
                        m_strctResp.TermRefNo = result.terminalInvoiceNumber.Trim();
                    if(!String.IsNullOrWhiteSpace(result.tipAmount))
                        m_strctResp.Tip = result.tipAmount.TrimStart(new Char[] { '0' });
                    if(!String.IsNullOrWhiteSpace(result.token))
                        m_strctResp.Token = result.token.TrimStart(new Char[] { '0' });
                    if(!String.IsNullOrWhiteSpace(result.transactionNumber))
                        m_strctResp.TransactionReferenceNumber = result.transactionNumber;
                    m_strctResp.TransDate = ParseDate(result.trxDate);
                    if(!String.IsNullOrWhiteSpace(result.trxMethod))
                        m_strctResp.CardEntryMode = ParseCardEntryType(result.trxMethod);
                    m_strctResp.TransTime =  ParseTime(result.trxTime);
                    // When both fields are present, the entry mode derived from trxType replaces
                    // the one derived from trxMethod.
                    if (!String.IsNullOrWhiteSpace(result.trxType)) 
                        m_strctResp.CardEntryMode = ParseCardEntryType(result.trxType) ;
                }
                else if(!String.IsNullOrWhiteSpace(result.operationStatus))
                {
                    // For batch-close actions, builds a fixed-layout receipt. Status "00", total
                    // "1500" and no error text give "Batch Close", "Status:      00" and "Batch
                    // Total: 1500" on three lines. An error description goes on its own line,
                    // indented by 13 spaces to line up under the values.
                    if(m_strctReq.Action == "51" || m_strctReq.Action == "53")
                        m_strctResp.MerchantReceipt = String.Format("Batch Close\r\nStatus:      {0}\r\n{1}Batch Total: {2}\r\n",
                            result.operationStatus, String.IsNullOrWhiteSpace(result.errorDescription) ? string.Empty : ("             " + result.errorDescription + "\r\n") , result.totalAmount);
                    // Only the status "00" maps to approved "0"; any other status becomes "200".
                    m_strctResp.ResponseCode = ParseResponseCode(result.operationStatus);
                }
                else
                {
                    switch (result.ReturnCode)
                    {
                        // These P-codes get RenvoliaResponseCode "300", and the next group gets
                        // "305". In both groups ResponseCode is not set here, so it stays at its
                        // prior value. Only the default branch marks the reply as declined with
                        // "200".
                        case "P270":
                        case "P206":
                        case "P212":
                        case "P214":
                        case "P234":
                            m_strctResp.Verbiage = result.errorDescription;
                            m_strctResp.RenvoliaResponseCode = "300";
                            break;
                        case "P354":
                        case "P306":
                        case "P312":
                        case "P313":
                        case "P332":
                            m_strctResp.Verbiage = result.errorDescription;
                            m_strctResp.RenvoliaResponseCode = "305";
                            break;
                        default:
                            m_strctResp.Verbiage = result.errorDescription;
                            m_strctResp.ResponseCode = "200";
                            break;
                    }
                }
            }
            catch (Exception)
            {
                m_strctResp.Verbiage = "Processing Error";
                m_strctResp.ResponseCode = "200";
            }
        }

        private string ParseCardEntryType(String entryType)
        {
            // The input is trimmed before matching. "T@1" and "M" map to "M", "C" and "D" map to
            // "I", and "T" maps to "C". "D@1", "S" and any code not listed all map to "S".
            switch(entryType.Trim())
            {
                case "T@1":
                case "M":
                    return "M";

                case "C":
                case "D":
                    return "I";

                case "T":
                    return "C";

                case "D@1":
                case "S":
                default:
                    return "S";
            }
        }

        private String ParseCardType(string cardtype)
        {
            // The one-letter code is trimmed before matching, so " V" gives "VISA", and any letter
            // not listed gives "UNKNOWN".
            switch (cardtype.Trim())
            {
                case "A":
                    return "AMEX";

                case "D":
                    return "DEBIT";

                case "I":
                    return "DINERS";

                case "M":
                    return "M/C";
               
                case "V":
                    return "VISA";

                default:
                    return "UNKNOWN";
            }
        }
        
        private String ParseLanguage(String strLanguage)
        {
            // Matching is exact and case-sensitive, so "f", null and any other value give "ENG".
            switch (strLanguage)
            {
                case "F":
                    return "FRA";
                default:
                    return "ENG";
            }
        }

        private string ParseReceipt(string originalReceipt)
        {
            String[] seperator = new String[] { Encoding.ASCII.GetString(new Byte[]{0x1E, 0x1D}) }; //ascii values for characters 1E & 1D
            Array splitReceipt = originalReceipt.Split(seperator, StringSplitOptions.None);

            for (int intIndex = 0; intIndex < splitReceipt.Length; intIndex++)
            {
                if (!String.IsNullOrWhiteSpace((string)splitReceipt.GetValue(intIndex)))
                {
                    splitReceipt.SetValue(((string)splitReceipt.GetValue(intIndex)).Substring(6), intIndex);
                }
            }

            return String.Join(Environment.NewLine, (string[])splitReceipt);
        }
        private string ParseResponseCode(string result)
        {
            // Only the exact string "00" gives "0"; everything else, including null, gives "200".
            switch (result)
            {
                case "00": //Approved
                    return "0";
                default: //unknown response
                    return "200";
            }
        }

        /// <summary>
        /// "TC:ABCD" sets EMVAcType to "TC" and EMVAc to "ABCD", each trimmed. A leading colon, as
        /// in ":ABCD", sets only EMVAc, untrimmed after the colon. Text with no colon leaves both
        /// fields unchanged.
        /// </summary>
        private void ParseEMVTc(String strEMVTc)
        {
           
                strEMVTc = strEMVTc.Trim();
                if (strEMVTc.Length > 0)
                {
                    int intLocColon = strEMVTc.IndexOf(":");
                    if (intLocColon == 0)
                    {
                        m_strctResp.EMVAc = strEMVTc.Substring(1);
                    }
                    else if (intLocColon > 0)
                    {
                        m_strctResp.EMVAcType = strEMVTc.Substring(0, intLocColon).Trim();
                        m_strctResp.EMVAc = strEMVTc.Substring(intLocColon + 1).Trim();
                    }
                }
           
        }

        /// <summary>
        /// Sends the batch number from the request with a fixed operator id of "1". The endpoint
        /// template goes through ProcessTransactionRequest, and the reply feeds
        /// ParseProcessorResponse like every other action.
        /// </summary>
        private void ProcessBatchClose()
        {
            ProcessorMessageBatchClose requestMessageBatchClose = new ProcessorMessageBatchClose();
            requestMessageBatchClose.CompanyNumber = Program.__COMPANY_NUMBER;
            requestMessageBatchClose.MerchantNumber = Program.__MERCHANT_ID;
            requestMessageBatchClose.BatchNumber = m_strctReq.BatchNumber;
            requestMessageBatchClose.OperatorID = "1";

            ProcessorResponseMessage result = ProcessTransactionRequest(requestMessageBatchClose, "https://{0}/v1/closeBatch");
            ParseProcessorResponse(result);
        }

        /// <summary>
        /// Sends the request amount with the invoice number derived by GetInvoiceNumber. Input type
        /// "N", language "E" and currency "CAD" are fixed, and the cashier number is used as the
        /// operator id.
        /// </summary>
        private void ProcessPurchase()
        {
            ProcessorMessage requestMessage = new ProcessorMessage();
            requestMessage.Amount = m_strctReq.Amount;
            requestMessage.InvoiceNumber = GetInvoiceNumber();
            requestMessage.CompanyNumber = Program.__COMPANY_NUMBER;
            requestMessage.MerchantNumber = Program.__MERCHANT_ID;
            requestMessage.InputType = "N";
            requestMessage.LanguageCode = "E";
            requestMessage.CurrencyCode = "CAD";
            requestMessage.OperatorID = m_strctReq.CashierNumber;

            ProcessorResponseMessage result = ProcessTransactionRequest(requestMessage, "https://{0}/v1/purchase");
            ParseProcessorResponse(result);
        }

        /// <summary>
        /// Builds the same fields as a purchase; only the endpoint template differs.
        /// </summary>
        private void ProcessRefund()
        {
            ProcessorMessage requestMessage = new ProcessorMessage();
            requestMessage.MerchantNumber = Program.__MERCHANT_ID;
            requestMessage.CompanyNumber = Program.__COMPANY_NUMBER;
            requestMessage.Amount = m_strctReq.Amount;
            requestMessage.InvoiceNumber = GetInvoiceNumber();
            requestMessage.InputType = "N";
            requestMessage.LanguageCode = "E";
            requestMessage.CurrencyCode = "CAD";
            requestMessage.OperatorID = m_strctReq.CashierNumber;

            ProcessorResponseMessage result = ProcessTransactionRequest(requestMessage, "https://{0}/v1/refund");
            ParseProcessorResponse(result);
        }

        /// <summary>
        /// Sets the merchant terminal id from the request's custom values, which every action
        /// needs. It then logs the readable message and sends the Base64 form of it.
        /// </summary>
        private ProcessorResponseMessage ProcessTransactionRequest(ProcessorMessage request, string endPoint)
        {
            request.MerchantTerminalNumber = m_strctReq.CustomValue.MerchantTerminalId;
            String strRequest = request is ProcessorMessageBatchClose ? ((ProcessorMessageBatchClose)request).GetRequestMessage() : request.GetRequestMessage();
            PayLLogger.WriteCommMsg(String.Format("CT_PAX.ProcessTransactionRequest: IP Address: {0}:{1} Message sent: {2}", m_strctReq.CompType, m_strctReq.SerialPort, strRequest), m_intLogProc, (int)LoggingMode.LOG_FINE);
            String strRequest64 = request is ProcessorMessageBatchClose ? ((ProcessorMessageBatchClose)request).GetRequestMessageBase64() : request.GetRequestMessageBase64();
            return SendRequest(EndPoints.GetEndPoint(endPoint), strRequest64 );
        }

        /// <summary>
        /// Sends no amount or currency. The original invoice number and transaction number from the
        /// request identify what is being voided.
        /// </summary>
        private void ProcessVoid()
        {
            ProcessorMessage requestMessage = new ProcessorMessage();
            requestMessage.CompanyNumber = Program.__COMPANY_NUMBER;;
            requestMessage.MerchantNumber = Program.__MERCHANT_ID;
            requestMessage.OriginalInvoiceNumber = m_strctReq.VoidOrigInvoiceNo;
            requestMessage.OriginalTransactionNumber = m_strctReq.VoidOrigTrxRefNumber;
            requestMessage.InputType = "N"; 
            requestMessage.LanguageCode = "E";
            requestMessage.OperatorID = m_strctReq.CashierNumber;

            ProcessorResponseMessage result = ProcessTransactionRequest(requestMessage, "https://{0}/v1/void");
            ParseProcessorResponse(result);
        }

        /// <summary>
        /// Returns the deserialized reply, or null on any failure, and ParseProcessorResponse
        /// reports that null as "Processing Error". The start time is kept only to log how long a
        /// failed call ran.
        /// </summary>
        private ProcessorResponseMessage SendRequest(String url, string content)
        {
            DateTime start = DateTime.Now;
            try
            {
                // ServicePointManager settings apply to the whole process, not just this request.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(url);

                httpWebRequest.ReadWriteTimeout = intTransTOMilliSec;
                httpWebRequest.Timeout = intTransTOMilliSec;
                httpWebRequest.ContinueTimeout = intTransTOMilliSec;
                
                httpWebRequest.Method = "POST";

                UTF8Encoding utfEncoding = new UTF8Encoding();

                // The API key comes from Program, and the Base64 payload is placed into the form
                // body as passed in.
                String formParam = string.Format("auth-api-key={0}&payload={1}", Program.__API_AUTH_KEY, content);

                byte[] byte1 = utfEncoding.GetBytes(formParam);
                // The length must be set before GetRequestStream is called, because the body is
                // written in a single piece afterwards.
                httpWebRequest.ContentLength = byte1.LongLength;
                httpWebRequest.ContentType = "application/x-www-form-urlencoded";

                httpWebRequest.Accept = "application/json";
                httpWebRequest.UserAgent = "Renvolia, Inc.";

                using (Stream streamWriter = httpWebRequest.GetRequestStream())
                {
                    streamWriter.Write(byte1, 0, byte1.Length);
                }
                PayLLogger.WriteCommMsg($"CT_PAX.SendRequest: Prepairing to read response", m_intLogProc, (int)LoggingMode.LOG_FINE);
                // GetResponse throws WebException both for timeouts and for non-success HTTP
                // statuses, so both cases land in the first catch.
                using (WebResponse webResponse = httpWebRequest.GetResponse())
                {
                    String result = new StreamReader(webResponse.GetResponseStream()).ReadToEnd();
                    webResponse.Close();
                    PayLLogger.WriteCommMsg(String.Format("CT_PAX.SendRequest: IP Address: {0}:{1} Message received: {2}", m_strctReq.CompType, m_strctReq.SerialPort, result), m_intLogProc, (int)LoggingMode.LOG_FINE);
                    return ProcessorResponseMessage.Deserialize(result);
                }
            }
            catch(WebException wexp)
            {
                // Logs the seconds elapsed since start, then the exception itself.
                PayLLogger.WriteLog(PayLLogger.LogType.LOG_TYPE_INFO, String.Format("Timeout occured: actual time {0} seconds", DateTime.Now.Subtract(start).TotalSeconds));
                PayLLogger.WriteLog(PayLLogger.LogType.LOG_TYPE_INFO, wexp);
                return null;
            }
            catch(Exception e)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.LOG_TYPE_INFO, e);
                return null;
            }
        }

        private String WriteTransResult()
        {
            // Serializes m_strctResp in whatever state the earlier steps left it.
            return m_strctResp.SerializeResponse();
        }
        #endregion
    }
}
