using System;
using System.Linq;
using System.Threading;
using PayLComm;
using System.IO.Ports;
using PayLTool;

namespace MirenoCrDb
{
    /// <summary>
    /// Handles one request: opens the serial port named in the request, sends one tagged frame and
    /// fills the response from the terminal's tagged reply. Dispose closes the port.
    /// </summary>
    class RequestProcessing : IDisposable
    {
        #region Class level variables
        /// <summary>
        /// Fields go both ways as tag and value pairs joined by this character, e.g.
        /// "10001^260^10002^1" is tag 10001 with value 260, then tag 10002 with value 1.
        /// </summary>
        const char FIELD_SEPARATOR = (char)94; // Caret sign ^
        const char MSG_STX = (char)0x02; // start of transmission
        const char MSG_ETX = (char)0x03; //end of transmission

        ZenbeVia.ProcessorRequestParamCrDB m_strctReq = new ZenbeVia.ProcessorRequestParamCrDB();
        ZenbeVia.ProcessorResponseParam m_strctResp = new ZenbeVia.ProcessorResponseParam();

        PayLComm.clsSerialPortCom m_objComm = null;

        /// <summary>
        /// Only the port number and timeout come from the request. Baud, parity, data bits, stop
        /// bits and handshake stay fixed here: 9600, even, 7, one, none.
        /// </summary>
        int intInitCommPort = 1;
        int intInitCommBaudRate = 9600;
        Parity intInitCommParity = Parity.Even;
        StopBits intInitCommStopBits = StopBits.One;
        int intInitCommDataBits = 7;
        Handshake intInitCommHndShake = Handshake.None;
        bool boolInitLogSerialCom = false;

        /// <summary>
        /// This is the wait for the terminal's acknowledgement of a sent frame. The reply wait
        /// below can be set per request.
        /// </summary>
        int intACKTOMiliSec = 10000;
        int intTransTOMiliSec = 120000;
        #endregion

        #region Properties
        public string TokenID { get; set; }
        internal int m_intLogProc = 0;
        #endregion

        #region Public methods
        public string ProcessMessage(string Parameters)
        {
            try
            {
                m_strctReq.DeSerializeXMLRequest(Parameters);

                // A non-numeric port throws here and is reported with code "104" by the outer
                // catch.
                intInitCommPort = int.Parse(m_strctReq.SerialPort);
                // A missing or non-numeric timeout becomes 86,400,000 ms, i.e. 1000 × 60 × 60 ×
                // 24, so the reply wait lasts a full day.
                if (!int.TryParse(m_strctReq.TransTO, out intTransTOMiliSec))
                {
                    intTransTOMiliSec = 86400000; //24 hours = (1000 * 60 * 60 * 24) milisec
                }
                boolInitLogSerialCom = m_strctReq.LogComm == "1" ? true : false;

                try
                {
                    m_objComm = new PayLComm.clsSerialPortCom(intInitCommPort,
                                                              intInitCommBaudRate,
                                                              intInitCommParity,
                                                              intInitCommDataBits,
                                                              intInitCommStopBits,
                                                              intInitCommHndShake);
                }
                catch (Exception initSerCom_ex)
                {
                    // Marks this instance so the caller disposes it and stops tracking it.
                    m_strctResp.ResponseCode = "11";
                    m_strctResp.Verbiage = initSerCom_ex.Message;
                    TokenID = "-1";
                    return WriteTransResult();
                }

                m_objComm.LogComm = boolInitLogSerialCom;

                // Cleared before dispatch, so only the approval path of ParseBankResponse supplies
                // a card type.
                m_strctResp.CardType = String.Empty; //Set default

                switch (m_strctReq.Action)
                {
                    case "00": // purchase
                        ProcessPurchase();
                        break;
                    case "10": // refund
                        ProcessRefund();
                        break;
                    case "30": // void
                        ProcessVoid();
                        break;
                    // Connection types other than "SERIAL" report success without contacting the
                    // terminal.
                    case "29": // Send Ping, only valid for serial connection
                        if (m_strctReq.CompType == "SERIAL") // serial
                        {
                            if (SendPingTrans())
                            {
                                m_strctResp.ResponseCode = "0"; // Ping OK
                            }
                            else
                            {
                                m_strctResp.ResponseCode = "11"; // Ping failed
                            }
                        }
                        else
                        {
                            m_strctResp.ResponseCode = "0"; // Ping OK
                        }
                        break;
                    default:
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                        break;
                }
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "104";
                m_strctResp.Verbiage = ex.Message;
            }
            return WriteTransResult();
        }
        #endregion

        #region Private/Helper methods
        private string WriteTransResult()
        {
            return m_strctResp.SerializeResponse();
        }
        private void ProcessPurchase()
        {
            String strTaskMsg = String.Empty;
            try
            {
                // The amount is sent as whole cents with the sign dropped, e.g. "-1250" becomes
                // "1250". A non-integer or empty amount throws and is reported as code "-1".
                strTaskMsg = String.Join(Convert.ToString(FIELD_SEPARATOR),
                                        new string[] {"10001", // Tag name for transaction type
                                    "260",   // Transaction type(Sale)
                                    "10002", // Tag name for account type
                                    "1",     // Account Type(Default)
                                    "10007", // Tag name for amount
                                    Math.Abs(Int32.Parse(m_strctReq.Amount)).ToString(),   // Amount with two decimals
                                    "10022", // Invoice No. the POS system clerk need to enter when prompted
                                    "65613"}); // For Purchase: Korta debit
                #region send command as is, but with logs
                // Send and get response from the pin pad device
                CommSendReceive(m_objComm, strTaskMsg, true, true);
                #endregion
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }
        private void ProcessRefund()
        {
            String strTaskMsg = String.Empty;
            try
            {
                // Same amount rule as purchase; only the transaction type, account type and last
                // value differ.
                strTaskMsg = String.Join(Convert.ToString(FIELD_SEPARATOR),
                                        new string[] {"10001", // Tag name for transaction type
                                    "262",   // Transaction type(Refund)
                                    "10002", // Tag name for account type
                                    "16",     // Account Type: Credit, Add the saving bit
                                    "10007", // Tag name for amount
                                    Math.Abs(Int32.Parse(m_strctReq.Amount)).ToString(),   // Amount with two decimals
                                    "10022", // Invoice No. the POS system clerk need to enter when prompted
                                    "65769"}); // Korta credit for purchase or refund
                #region send command as is, but with logs
                // Send and get response from the pin pad device
                CommSendReceive(m_objComm, strTaskMsg, true, true);
                #endregion
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }
        private void ProcessVoid()
        {
            String strTaskMsg = String.Empty;
            try
            {
                // Same amount rule as purchase, with the void transaction type.
                strTaskMsg = String.Join(Convert.ToString(FIELD_SEPARATOR),
                                        new string[] {"10001", // Tag name for transaction type
                                    "45",   // Transaction type(Void)
                                    "10002", // Tag name for account type
                                    "10",     // Account Type
                                    "10007", // Tag name for amount
                                    Math.Abs(Int32.Parse(m_strctReq.Amount)).ToString(),   // Amount with two decimals
                                    "10022", // Invoice No. the POS system clerk need to enter when prompted
                                    "65648"});
                #region send command as is, but with logs
                // Send and get response from the pin pad device
                CommSendReceive(m_objComm, strTaskMsg, true, true);
                #endregion
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }
        /// <summary>
        /// Sends a reset frame, pauses, sends the real frame and, when asked, waits for one framed
        /// reply and parses it. Exceptions from the real send or the receive reach the caller's
        /// catch.
        /// </summary>
        private void CommSendReceive(PayLComm.clsSerialPortCom objComm, String strTaskMsg, Boolean boolGetResponse, Boolean boolWarnBeforeTO)
        {
            String strRespData = "";

            try
            {
                // clear/reset the pin pad device because we found earlier (try out the purchase transaction by 
                // follow the instruction on the user guide, when send request the first time after the device is on, 
                // it return some other thing (not the same as others after) we don't know what the first return is

                PayLComm.PinPadTerminalComm.TXPackageParam TxParam = new PinPadTerminalComm.TXPackageParam(MSG_STX, MSG_ETX,
                    String.Join(Convert.ToString(FIELD_SEPARATOR), new string[] { "10001", "0" }) + "\r\n", // Tag name for transaction type 0(none/reset)
                   true);

                // A failure of the reset send is ignored. Only the real send below can abort the
                // transaction.
                try
                { m_objComm.SendData(TxParam, intACKTOMiliSec); }
                catch { } // flush the junk data, there always is junk on first transaction

                // Gives the terminal two seconds to settle after the reset before the real frame
                // arrives.
                System.Threading.Thread.Sleep(2000);

                TxParam = new PinPadTerminalComm.TXPackageParam(MSG_STX, MSG_ETX, strTaskMsg, true);
                PayLLogger.WriteCommMsg(   //add logs
                    "MirenoCrdb.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Terminal Request: " + TxParam.DataToSendString,
                    m_intLogProc, PayLLogger.LogPriority.LOW);

                // Send after the flush
                objComm.SendData(TxParam, intACKTOMiliSec);

                if (!boolGetResponse)
                {
                    return;
                }
                // Receive the response from the pin pad device
                objComm.WarnBeforeTO = boolWarnBeforeTO;

                // Waits up to the transaction timeout, because the customer works at the terminal
                // during this time.
                objComm.ReceiveFrameData(ref strRespData, MSG_STX, MSG_ETX, true, intTransTOMiliSec);

                // Reset so a later receive on this port does not inherit the warning setting.
                objComm.WarnBeforeTO = false;

                // An empty or null reply leaves the approval fields unset and reports "-1".
                if (strRespData != null && strRespData.Length > 0)
                {
                    PayLLogger.WriteCommMsg(   //add logs
                       "MirenoCrdb.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Terminal Response: " + MaskCardData(strRespData),
                       m_intLogProc, PayLLogger.LogPriority.LOW);
                    ParseBankResponse(strRespData);
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "No valid response received";
                }
            }
            catch
            { throw; }
        }
        /// <summary>
        /// Before logging, the values of tags 11001 and 11002 are replaced by asterisks of the same
        /// length. For example, "11001^4111^11003^500" logs as "11001^****^11003^500".
        /// </summary>
        private String MaskCardData(String strRespData)
        {
            String[] arrFields = strRespData.Split(FIELD_SEPARATOR);
            // Tags sit at even positions. The loop stops one short of the end, so a trailing tag
            // with no value is left as is.
            for (int intIdx = 0; intIdx < arrFields.Length - 1; intIdx = intIdx + 2)
            {
                if (arrFields[intIdx] == "11001" || arrFields[intIdx] == "11002")
                {
                    arrFields[intIdx + 1] = new String('*', arrFields[intIdx + 1].Length);
                }
            }
            return String.Join(Convert.ToString(FIELD_SEPARATOR), arrFields);
        }
        /// <summary>
        /// Makes a single attempt, since intTry starts at 1. Success requires tag "11010" with
        /// value "103" somewhere in the reply.
        /// </summary>
        private bool SendPingTrans()
        {
            bool boolReturn = false;
            String strRespData = "";
            int intTry = 1;

            try
            {
                while ((!boolReturn) && intTry > 0)
                {
                    // Build the customized message request string on how to use the payment terminal device.
                    PayLComm.PinPadTerminalComm.TXPackageParam TxParam = new PinPadTerminalComm.TXPackageParam(MSG_STX, MSG_ETX,
                        String.Join(Convert.ToString(FIELD_SEPARATOR), new string[] { "10001", // Tag name for transaction type
                                                                                  "66",   // Transaction type(Ping)
                                                                                  "10002", // Tag name for account type
                                                                                  "1",     // Account Type(Default)
                                                                                  "10007", // Tag name for amount
                                                                                  "0",   // .00
                                                                                  "10022", // The POS system clerk enter an invoice no. when prompt
                                                                                   "65613"}) + "\r\n", // For Purchase: Korta debit
                       true);
                    // A failed send is ignored. The five-second receive below still decides the
                    // result.
                    try
                    { m_objComm.SendData(TxParam, 1000); }
                    catch { }

                    // Return ping command response from the pin pad device
                    m_objComm.ReceiveFrameData(ref strRespData, MSG_STX, MSG_ETX, true, 5000);
                    
                    // Check if there were any response/acknowledgement from the payment device 
                    if (strRespData != null && strRespData.Length > 0)
                    {
                        String[] arrRespData = strRespData.Split(FIELD_SEPARATOR);

                        // With an odd number of fields, the value lookup for the last tag runs
                        // past the array. The catch below then returns false.
                        for (int intIdx = 0; intIdx <= arrRespData.Length - 1; intIdx = intIdx + 2)
                        {
                            // Check if the Ping request is approved.
                            if (arrRespData[intIdx] == "11010" && arrRespData[intIdx + 1] == "103") //(SoftPay connection OK)
                            {
                                boolReturn = true;
                                break;
                            }
                        }
                    }
                    intTry--;
                }
            }
            catch
            {
                // Returns false without setting a verbiage, so the caller's code "11" is the only
                // result.
                return false;
            }
            // Display communication error message.
            if (!boolReturn)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = "The payment terminal is not responding";
                return false;
            }
            return true;
        }
        /// <summary>
        /// Priority order: an 11010 value wins over an 11005 decline reason, which wins over an
        /// auth code. With none of them present, the result is "-1". Exceptions go back to
        /// ProcessPurchase, ProcessRefund or ProcessVoid.
        /// </summary>
        private void ParseBankResponse(String strRespData)
        {
            int intIdx;
            String strDCTransRV = String.Empty;
            String strCardType = String.Empty;
            String strErrorCode = String.Empty;
            String strCardIssuerCode = String.Empty;
            String[] arrRespData = null;

            try
            {
                arrRespData = strRespData.Split(FIELD_SEPARATOR);
                if (arrRespData.Length == 0)
                {
                    throw new Exception("No valid response received");
                }

                // Scan through the response array after seaprate FS carats the "^" for the pin pad bank response code and responses. 
                for (intIdx = 0; intIdx <= arrRespData.Length - 1; intIdx = intIdx + 2)
                {
                    // Check for transaction approved/declined messages
                    switch (arrRespData[intIdx])
                    {
                        case "11001": //Card Number
                            m_strctResp.CardNumber = arrRespData[intIdx + 1];
                            break;
                        case "11002": //Card Expiration Date
                            m_strctResp.CardExpirationDate = arrRespData[intIdx + 1];
                            break;
                        case "11003": //Transaction purchase/refund amount
                            m_strctResp.ApprovedAmount = arrRespData[intIdx + 1];
                            break;
                        case "11004": //Authentication Code
                            // An empty auth code is stored as "X" so the approval test below still
                            // finds a value.
                            if (arrRespData[intIdx + 1] == "")
                            {
                                m_strctResp.AuthCode = "X";
                            }
                            else
                            {
                                m_strctResp.AuthCode = arrRespData[intIdx + 1];
                            }
                            break;
                        case "11005": //DC Trans Processing code decline reason code
                            strDCTransRV = arrRespData[intIdx + 1];
                            break;
                        case "11006": //Card type
                            strCardType = arrRespData[intIdx + 1];
                            break;
                        case "11007":
                            try
                            {
                                // Six digits such as "031524" become "03/15/24" and then the local
                                // short date. An unparseable value is passed on with the slashes
                                // inserted. A value shorter than five characters makes Insert
                                // throw.
                                m_strctResp.TransDate = DateTime.ParseExact(arrRespData[intIdx + 1].Trim().Insert(2, "/").Insert(5, "/"), "MM/dd/yy", null).ToShortDateString();
                            }
                            catch
                            {
                                m_strctResp.TransDate = arrRespData[intIdx + 1].Trim().Insert(2, "/").Insert(5, "/");
                            }
                            break;
                        case "11008":
                            try
                            {
                                // Same scheme for time: "143005" becomes "14:30:05" and then the
                                // local short time.
                                m_strctResp.TransTime = DateTime.ParseExact(arrRespData[intIdx + 1].Trim().Insert(2, ":").Insert(5, ":"), "HH:mm:ss", null).ToShortTimeString();
                            }
                            catch
                            {
                                m_strctResp.TransTime = arrRespData[intIdx + 1].Trim().Insert(2, ":").Insert(5, ":");
                            }
                            break;
                        case "11009":
                            m_strctResp.InvoiceNo = arrRespData[intIdx + 1];
                            break;
                        case "11010": //Error Code or Status "103" for approval or higher "eight" digit for declination
                            strErrorCode = arrRespData[intIdx + 1];
                            break;
                        case "11031": // Card issuer code
                            strCardIssuerCode = arrRespData[intIdx + 1];
                            break;
                    }
                }

                // Any 11010 value, including "103", becomes the response code, with its text from
                // ParseError.
                if (!String.IsNullOrEmpty(strErrorCode))
                {
                    m_strctResp.ResponseCode = strErrorCode;
                    m_strctResp.Verbiage = ParseError(strErrorCode);
                }
                // If the ret value is not null and not empty that means the transaction was declined
                else if (!String.IsNullOrEmpty(strDCTransRV) && strDCTransRV.Trim().Length > 0)
                {
                    m_strctResp.ResponseCode = "18";
                    m_strctResp.Verbiage = "Transaction decline. Return code: " + strDCTransRV; // strTemp begins with the transaction decline code
                }
                // If auth code is found to be postive, transaction is approved. 
                else if (!String.IsNullOrEmpty(m_strctResp.AuthCode) && m_strctResp.AuthCode.Trim().Length > 0)
                {
                    m_strctResp.ResponseCode = "0";
                    m_strctResp.CardType = ParseCardType(strCardType, strCardIssuerCode); // To return a card type the POS excepts
                    
                }
                // Well something has gone wrong ... returned string didn't contain any valid response information like error codes, authcodes ...
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "Unable to determine if transaction is approved or declined. Neither error code nor approval/decline info is returned";
                }

                // A signature is requested only for entry mode "M" or "S" on a card that is not
                // "DEBIT".
                if ((m_strctResp.CardEntryMode == "M" || m_strctResp.CardEntryMode == "S") && m_strctResp.CardType != "DEBIT")
                {
                    m_strctResp.SignatureReq = "True";
                }
                else
                {
                    m_strctResp.SignatureReq = "False";
                }
            }
            catch
            {
                throw;
            }
        }
        private String ParseError(String strErrorCode)
        {
            String strReturn = String.Empty;

            switch (strErrorCode)
            {
                case "101":
                    strReturn = "User canceled during SoftPay processing";
                    break;
                case "102":
                    strReturn = "Formatting error in ECR's transaction packet";
                    break;
                case "103":
                    strReturn = "Error occurred during SoftPay processing";
                    break;
                case "104":
                    strReturn = "Current transaction rejected because device still waiting for a previous transaction response";
                    break;
                case "105":
                    strReturn = "Device is not able to communication with SoftPay application";
                    break;
                default:
                    strReturn = "Unknown error code " + strErrorCode;
                    break;
            }
            return strReturn;
        }
        private String ParseCardType(String strTransCardType, String strCardIssuer)
        {
            String strReturn = String.Empty;

            // check for empty strings 
            if ((strTransCardType.Trim().Length == 0) | (strCardIssuer.Trim().Length == 0))
            {
                return "UNKNOWN";
            }

            // trans type = 1 means debit; trans type = anything else means credit
            if (strTransCardType == "1")
            {
                return "DEBIT";
            }

            // trans type <> 1; T, sometime the type number will not be the same as the card type even if it is not debit
            // T, get the type by its account number
            return new clsUtility().ParseCardTypeByNum(strCardIssuer);
        }
        #endregion

        #region IDisposable Members

        /// <summary>
        /// Sets the cancel flag before disposing the port. Does nothing when the port was never
        /// opened.
        /// </summary>
        public void Dispose()
        {
            if (m_objComm != null)
            {
                m_objComm.CancelCommuncation = true;
                m_objComm.Dispose();
            }
        }
        #endregion
    }
}
