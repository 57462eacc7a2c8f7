/*
 * Turns one XML request into a framed serial exchange with a payment terminal and returns a
 * serialized response. ProcessMessage reads the port, timeout, logging and version settings, opens
 * the port, and dispatches on the action code. Purchase, refund and void each build a
 * '^'-separated tag/value command that CommSendReceive sends. The ping action uses SendPingTrans
 * instead. Terminal replies are decoded by ParseBankResponse into the shared response object,
 * using ParseError, ParseCardType and ResolveCardEntryMode. The serialized form of that object is
 * the return value. Errors are caught along the way and recorded as response codes and verbiage,
 * so the caller always gets a serialized response.
 */
using System;
using PayLComm;
using ZenbeVia;
using PayLTool;
using System.IO.Ports;

namespace GlobalV1
{
    class RequestProcessing : IDisposable
    {
        /// <summary>
        /// Packets are framed with control characters 2 and 3 around the payload, and fields inside
        /// the payload are joined with '^'.
        /// </summary>
        private const char   FIELD_SEPARATOR = '^';
        private const char   MSG_STX = (char)2;
        private const char MSG_ETX = (char)3;

        /// <summary>
        /// Log level forwarded to PayLLogger.WriteCommMsg. It is set by the caller before each
        /// ProcessMessage call.
        /// </summary>
        internal int m_intLogProc = 0;
        /// <summary>
        /// The value "-1" is written when opening the serial port fails. Program checks for that
        /// value to dispose this object and drop it.
        /// </summary>
        public string TokenID { get; set; }
        private clsSerialPortCom m_objComm;

        private ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        private ProcessorResponseParam m_strctResp = new ProcessorResponseParam();

        /// <summary>
        /// Only the port number and the transaction timeout are replaced per request. The line
        /// settings stay at 9600 baud, 7 data bits, even parity and one stop bit. The handshake
        /// field is never assigned, so it keeps the enum default, Handshake.None.
        /// </summary>
        private int intInitCommPort = 1; 
        private int intInitCommBaudRate = 9600;
        private Parity intInitCommParity = Parity.Even;
        private StopBits intInitCommStopBits =  StopBits.One;
        private int intInitCommDataBits = 7;
        private System.IO.Ports.Handshake intInitCommHndShake;
        /// <summary>
        /// ACK timeout of 10 s applies to each SendData call. The 120 s transaction timeout is the
        /// default wait for the terminal's reply frame.
        /// </summary>
        private Int32 intACKTOMiliSec = 10000;
        private Int32 intTransTOMiliSec = 120000;
        private bool boolInitLogSerialCom;

        public string ProcessMessage(String Parameters)
        {
            try
            {
                m_strctReq.DeSerializeXMLRequest(Parameters);
                m_strctResp.CardType = String.Empty;
                // A missing or non-numeric port makes Int32.Parse throw, which falls to the outer
                // catch and returns ResponseCode "-1".
                intInitCommPort = Int32.Parse(m_strctReq.SerialPort);
                // TryParse stores 0 when it fails, so the explicit reset is what brings the
                // default of 120000 ms back.
                if (!Int32.TryParse(m_strctReq.TransTO, out intTransTOMiliSec)) intTransTOMiliSec = 120000;
                // Only the exact string "1" turns on serial logging.
                boolInitLogSerialCom = m_strctReq.LogComm == "1" ? true:false;

                try
                {
                    // If the port object cannot be constructed, the code returns "11" with the
                    // exception text. It also sets TokenID to "-1" so the caller releases this
                    // instance.
                    m_objComm = new clsSerialPortCom(intInitCommPort, intInitCommBaudRate, intInitCommParity, intInitCommDataBits, intInitCommStopBits, intInitCommHndShake);
                }
                catch (Exception ex)
                {
                    m_strctResp.ResponseCode = "11";
                    m_strctResp.Verbiage = ex.Message;
                    this.TokenID = "-1";
                    return WriteTransResult();
                }
                

                // Any version outside these four strings, including null, takes the other LRC
                // mode.
                if (m_strctReq.Version == "Vx570-S12" ||
                    m_strctReq.Version == "Vx570-S13" ||
                    m_strctReq.Version == "Vx810-S12" ||
                    m_strctReq.Version == "Vx810-S13")
                {
                    m_objComm.HonorECRI_LRC = false;    //Calculate LRC based on data and left tagging ^
                }
                else
                {
                    m_objComm.HonorECRI_LRC = true;     //Calculate LRC based on ECRI tagging and combine it with the data.
                }

                if (boolInitLogSerialCom)
                {
                    m_objComm.LogComm = true;
                }

                //Start CrDB processing
                switch (m_strctReq.Action)
                {

                    // Action codes: "00" purchase, "10" refund, "30" void and "29" terminal check.
                    // Any other code is reported as unsupported.
                    case "00":
                        ProcessPurchase();
                        break;
                    case "10":
                        ProcessRefund();
                        break;
                    case "30":
                        ProcessVoid();
                        break;
                    case "29":
                        // Only a SERIAL connection type actually probes the terminal. Other types
                        // report "0" without any I/O. When the probe fails, "11" overwrites the
                        // "104" set by SendPingTrans but keeps its verbiage.
                        if (m_strctReq.CompType == "SERIAL")
                        {
                            if (SendPingTrans())
                            {
                                m_strctResp.ResponseCode = "0";
                            }
                            else
                            {
                                m_strctResp.ResponseCode = "11";
                            }
                        }
                        else
                        {
                            m_strctResp.ResponseCode = "0";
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
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }

            // Response fields set by the handlers above, including error codes from caught
            // exceptions, end up in this single serialized result.
            return WriteTransResult();
        }
       
        private string WriteTransResult()
        {
            return m_strctResp.SerializeResponse();
        }

        /// <summary>
        /// Builds four tag/value pairs. For an amount of "-1250", Math.Abs gives 1250, and the
        /// command is "10001^1^10002^1^10007^1250^10022^65613". A non-numeric or out-of-range
        /// amount, or int.MinValue, for which Math.Abs overflows, lands in the catch as
        /// ResponseCode "-1".
        /// </summary>
        private void ProcessPurchase()
        {

            string myCmd = string.Empty;

            try
            {
                myCmd = String.Join(Convert.ToString(FIELD_SEPARATOR),
                                    "10001", "1",
                                    "10002", "1",
                                    "10007", Math.Abs(Int32.Parse(m_strctReq.Amount)).ToString(),
                                    "10022", "65613");

                CommSendReceive(m_objComm, myCmd, true, true);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Same layout and amount handling as ProcessPurchase; only the values for tags 10002 and
        /// 10022 differ.
        /// </summary>
        private void ProcessRefund()
        {

            string myCmd = string.Empty;

            try
            {
                myCmd = String.Join(Convert.ToString(FIELD_SEPARATOR),
                                    "10001", "1",
                                    "10002", "16",
                                    "10007", Math.Abs(Int32.Parse(m_strctReq.Amount)).ToString(),
                                    "10022", "65664");

                CommSendReceive(m_objComm, myCmd, true, true);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Same layout as the purchase command with different values for tags 10001, 10002 and
        /// 10022. The amount is still parsed, so a void request needs a numeric Amount too.
        /// </summary>
        private void ProcessVoid()
        {

            string myCmd = string.Empty;

            try
            {

                myCmd = String.Join(Convert.ToString(FIELD_SEPARATOR), 
                                    "10001", "45", 
                                    "10002", "10", 
                                    "10007", Math.Abs(Int32.Parse(m_strctReq.Amount)).ToString(), 
                                    "10022", "65648");

                CommSendReceive(m_objComm, myCmd, true, true);

            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Sends a preliminary tag 10001=0 packet followed by CRLF, ignoring any error, then sends
        /// the task packet and waits up to intTransTOMiliSec for a framed reply. All callers pass
        /// m_objComm, so both packets go through the same port object. Any exception from the task
        /// send or the receive is rethrown to the calling handler, which turns it into ResponseCode
        /// "-1".
        /// </summary>
        private void CommSendReceive(clsSerialPortCom objComm, string strTaskMsg, bool boolGetResponse, bool boolWarnBeforeTO)
        {

            string strResp = "";
            try
            {
                //We are sending a request that puts Verifone terminal in transaction mode. The purpose is to put back serial port to higher speed. Otherwise, we will have to restart the Verifone machine.
                //We can expect the same response the POS opertation will be 104, device busy, which is acceptable.
                PinPadTerminalComm.TXPackageParam myPckage = new PinPadTerminalComm.TXPackageParam
                    (MSG_STX, MSG_ETX, String.Join(Convert.ToString(FIELD_SEPARATOR), "10001", "0") + "\r\n", true);

                PayLLogger.WriteCommMsg("GlobalV1.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message sent: " + myPckage.DataToSendString, m_intLogProc, 1);
                try
                {
                    m_objComm.SendData(myPckage, intACKTOMiliSec);
                }
                catch { }

                PinPadTerminalComm.TXPackageParam pckg = new PinPadTerminalComm.TXPackageParam
                        (MSG_STX, MSG_ETX, strTaskMsg, true);

                objComm.SendData(pckg, intACKTOMiliSec);

                // When no reply is wanted, the response object is left as it is. Every current
                // caller passes true.
                if (!boolGetResponse) return;

                // WarnBeforeTO is on only for the duration of this receive and is cleared right
                // after it.
                objComm.WarnBeforeTO = boolWarnBeforeTO;
                            objComm.ReceiveFrameData(ref strResp, MSG_STX, MSG_ETX, true, intTransTOMiliSec, 200);
                objComm.WarnBeforeTO = false;
                
                // A reply that is null or empty counts as a failure; anything else is decoded into
                // the response fields.
                if (strResp != null && strResp.Length > 0)
                {
                    PayLLogger.WriteCommMsg("GlobalV2.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " message received: " + strResp, m_intLogProc, 1);
                    ParseBankResponse(strResp);
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "No valid response received";
                }
            }
            catch
            {
                throw;
            }

        }
        
        /// <summary>
        /// Sends the same wake-up packet CommSendReceive uses, then a tag 10001=66 probe with a 500
        /// ms ACK timeout, and waits 3 s for a frame. Send errors are ignored. The terminal counts
        /// as responsive only when the reply starts with "11010^103". A missing or different reply
        /// sets "104" and its verbiage. An exception while receiving or splitting returns false
        /// without touching the response.
        /// </summary>
        private bool SendPingTrans()
        {
            bool boolOK = false;
            string strResp = "";
            PinPadTerminalComm.TXPackageParam pckg;
            pckg = new PinPadTerminalComm.TXPackageParam
                (MSG_STX, MSG_ETX, String.Join(Convert.ToString(FIELD_SEPARATOR), "10001", "0") + "\r\n", true);
            try
            {
                m_objComm.SendData(pckg, intACKTOMiliSec);
            }
            catch { }

            try
            {
                pckg = new PinPadTerminalComm.TXPackageParam
                    (MSG_STX, MSG_ETX, String.Join(Convert.ToString(FIELD_SEPARATOR), "10001", "66", "10002", "1", "10007", "0", "10022", "65613") + "\r\n", true);
                try
                {
                    m_objComm.SendData(pckg, 500);
                }
                catch { }


                m_objComm.ReceiveFrameData(ref strResp, MSG_STX, MSG_ETX, true, 3000, 200);

                if (strResp != null && strResp.Length > 0)
                {
                    string[] fields = strResp.Split(FIELD_SEPARATOR);
                    // A reply with only one field makes fields[1] throw, which the catch below
                    // turns into false.
                    if (fields[0] == "11010" && 
                        fields[1] == "103")
                    {
                        boolOK = true;
                    }
                }
            }
            catch { return false; }
            if (!boolOK)
            {
                m_strctResp.ResponseCode = "104";
                m_strctResp.Verbiage = "The payment terminal is not responding";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Reads the reply as alternating tag and value fields; for "11004^A1^11051^2", AuthCode
        /// becomes "A1" and CardEntryMode "S". Unknown tags are skipped. A trailing tag with no
        /// value makes fields[i + 1] throw, and the exception propagates to the calling handler.
        /// </summary>
        private void ParseBankResponse(String strRespData)
        {

            int i;
            string strRetCode = string.Empty;
            string strBankRetCode = string.Empty;
            string strErrorCode = string.Empty;
            string strSignatureInd = string.Empty;

            string[] fields = strRespData.Split(FIELD_SEPARATOR);

            try
            {
                if (fields.Length == 0) throw new Exception("No valid response received");
                
                for (i = 0; i <= fields.Length - 1; i+=2)
                {
                    switch (fields[i])
                    {
                        case "11001":
                            m_strctResp.CardNumber = fields[i + 1];
                            break;
                        case "11002":
                            m_strctResp.CardExpirationDate = fields[i + 1];
                            break;
                        case "11003":
                            m_strctResp.ApprovedAmount = fields[i + 1];
                            break;
                        case "11004":
                            m_strctResp.AuthCode = fields[i + 1];
                            break;
                        case "11005":
                            strRetCode = fields[i + 1];
                            break;
                        case "11006":
                            strBankRetCode = fields[i + 1];
                            break;
                        case "11007":
                            try
                            {
                                // A six-digit MMddyy date such as "031524" becomes "03/15/24", is
                                // parsed with the two-digit year, and is rewritten as
                                // "15/03/2024".
                                m_strctResp.TransDate = (DateTime.ParseExact(fields[i + 1].Trim().Insert(2, "/").Insert(5, "/"), "MM/dd/yy", null)).ToString("dd/MM/yyyy");
                            }
                            catch 
                            {
                                // If the value does not parse as a date, it is kept in month-first
                                // order with the slashes inserted.
                                m_strctResp.TransDate = fields[i + 1].Trim().Insert(2, "/").Insert(5, "/");
                            }
                            break;
                        case "11008":
                            try
                            {
                                // A six-digit value such as "143005" becomes "14:30:05". Values
                                // that do not parse keep the raw digits with colons inserted.
                                m_strctResp.TransTime = (DateTime.ParseExact(fields[i + 1].Trim().Insert(2, ":").Insert(5, ":"), "HH:mm:ss", null)).ToString("HH:mm:ss");
                            }
                            catch
                            {
                                m_strctResp.TransTime = fields[i + 1].Trim().Insert(2, ":").Insert(5, ":");
                            }
                            break;
                        case "11009":
                            m_strctResp.InvoiceNo = fields[i + 1];
                            break;
                        case "11010":
                            strErrorCode = fields[i + 1];
                            break;
                        case "11031":
                            strSignatureInd = fields[i + 1];
                            break;
                        case "11051":
                            m_strctResp.CardEntryMode = ResolveCardEntryMode(fields[i + 1]);
                            break;
                        default:
                            break;
                    }
                }

                // Outcome precedence: an error code from tag 11010 wins, then any non-blank return
                // code from tag 11005 counts as a decline. Otherwise an auth code means approval.
                // With none of these the result is undetermined.
                if (!String.IsNullOrEmpty(strErrorCode))
                {
                    m_strctResp.ResponseCode = strErrorCode;
                    m_strctResp.Verbiage = ParseError(strErrorCode);
                }
                else
                {
                    if (!string.IsNullOrEmpty(strRetCode) && strRetCode.Trim().Length > 0)
                    {
                        m_strctResp.ResponseCode = "18";
                        m_strctResp.Verbiage = "Transaction decline. Return code: " + strRetCode;
                    }
                    else
                    {
                        if (!String.IsNullOrEmpty(m_strctResp.AuthCode) && m_strctResp.AuthCode.Trim().Length > 0)
                        {
                            m_strctResp.ResponseCode = "0";
                            // On approval both tag 11006 and tag 11031 are required. If either is
                            // blank, ParseCardType throws, and the whole response becomes "-1".
                            m_strctResp.CardType = ParseCardType(strBankRetCode, strSignatureInd);
                        }
                        else
                        {
                            m_strctResp.ResponseCode = "-1";
                            m_strctResp.Verbiage = "Unable to determine if transaction is approved or declined. Neither error code nor approval/decline info is returned";
                        }
                    }
                }

                // A signature is required for manual ("M") or swiped ("S") entry unless the card
                // type is DEBIT. For "S" with VISA the result is "True"; for "S" with DEBIT it is
                // "False".
                if ((m_strctResp.CardEntryMode == "M" || m_strctResp.CardEntryMode == "S") && m_strctResp.CardType != "DEBIT") m_strctResp.SignatureReq = "True";
                else m_strctResp.SignatureReq = "False";
            }
            catch { throw; }
        }

        /// <summary>
        /// Codes "101" to "106" get fixed texts. Any other code gets "Unknown error code " plus the
        /// code.
        /// </summary>
        private string ParseError(string strErrorCode)
        {
            switch (strErrorCode)
            {
                case "101":
                    return "User canceled during SoftPay processing";
                case "102":
                    return "Formatting error in ECR's transaction packet";
                case "103":
                    return "Error occurred during SoftPay processing";
                case "104":
                    return "Current transaction rejected because device still waiting for a previous transaction response";
                case "105":
                    return "Device is not able to communication with SoftPay application";
                case "106":
                    return "Amount exceeded in test environment";
                default:
                    return "Unknown error code " + strErrorCode;
            }
        }

        /// <summary>
        /// The '|' evaluates both checks, so a null argument throws either way. A transaction type
        /// of "1" means DEBIT. Otherwise the card type comes from clsUtility using the issuer
        /// value.
        /// </summary>
        private string ParseCardType(string strTransCardType, string strCardIssuer)
        {
            if (strTransCardType.Trim().Length==0 | strCardIssuer.Trim().Length==0) throw new Exception("Card type/issuer code is missing");
            if (strTransCardType == "1") return "DEBIT";
            return new clsUtility().ParseCardTypeByNum(strCardIssuer); 
            
        }

        /// <summary>
        /// Digits "1" to "5" map to M, S, I, C and B. Any other value, including null, maps to "O".
        /// </summary>
        private string ResolveCardEntryMode(string strMsgData)
        {
            switch (strMsgData)
            {
                case "1":
                    return "M";
                case "2":
                    return "S";
                case "3":
                    return "I";
                case "4":
                    return "C";
                case "5":
                    return "B";

                default:
                    return "O";
            }
        }

        /// <summary>
        /// Communication is cancelled before the port object is disposed. Nothing happens if
        /// construction in ProcessMessage was never reached or threw.
        /// </summary>
        public void Dispose()
        {
            if (m_objComm != null)
            {
                m_objComm.CancelCommuncation = true;
                m_objComm.Dispose();
            }
        }
    }
}
