/*
 * Runs one payment-terminal transaction per call. ProcessMessage reads the XML request, opens a
 * fresh serial or TCP link in InitComComponent, and dispatches on the action code to a builder
 * that joins command fields with character 28. CommSendReceive frames and sends that text, then
 * reads reply frames, polling with "990" while the terminal reports work in progress, and hands
 * the collected frames to ParseBankResponse, which copies reply fields into the response object.
 * Request, response, link and STX/ETX markers are instance state shared by these methods, so one
 * request must finish before the next starts on the same instance. Failures become response code
 * "200" when the terminal does not answer, or "-1" otherwise.
 */
using System;
using System.Text;
using System.Threading;
using System.IO.Ports;
using System.Net.Sockets;
using PayLTool;
using ZenbeVia;
using PayLComm;

namespace GLBTABV1
{   
    /// <summary>
    /// This module will handle all Global Credit/Debit transactions and return
    /// an equivalent response.
    /// </summary>
    class RequestProcessing:IDisposable
    {
        #region "Ascii Chars"
        /// <summary>
        /// Nullable so TCP mode can clear the frame markers; null means send and receive without
        /// STX/ETX. Each request sets them for its own link in InitComComponent.
        /// </summary>
        private char? MSG_STX = (char)2;
        private char? MSG_ETX = (char)3;
        #endregion

        #region "Members"
        /// <summary>
        /// Reused across requests; each call deserializes the new XML into this same object.
        /// </summary>
        private ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        private ProcessorResponseParam m_strctResp = new ProcessorResponseParam();
        /// <summary>
        /// ASCII 28 separates fields both in outgoing commands and in reply frames split by
        /// ParseBankResponse.
        /// </summary>
        private const char FIELD_SEPARATOR = (char)28;
        /// <summary>
        /// Timeout for the first SendData of a command; the status poll uses intTransTOMiliSec
        /// instead.
        /// </summary>
        private int intACKTOMiliSec = 10000;
        /// <summary>
        /// Overwritten on each request from the TransTO field; it bounds the wait for each reply
        /// frame and the status-poll send.
        /// </summary>
        private int intTransTOMiliSec = 120000;
        #endregion

        #region "IDisposable"
        /// <summary>
        /// Set by Program to the client token; Program finds this instance by it and disposes the
        /// instance at once when it reads "-1" after a message.
        /// </summary>
        public string TokenID { get; set; }
        #endregion

        /// <summary>
        /// The current link; replaced on every request and disposed by Dispose.
        /// </summary>
        private PinPadTerminalComm m_objComm = null;

        #region "Message Processing"
        /// <summary>
        /// Entry into main processor
        /// </summary>
        /// <param name="Parameters"></param>
        /// <returns></returns>
        public string ProcessMessage(string Parameters)
        {
            try
            {
                //Deserialize parameter XML Data
                m_strctReq.DeSerializeXMLRequest(Parameters);
                // A new response object each time, so no fields carry over from the previous
                // transaction.
                m_strctResp = new ProcessorResponseParam();

                //Get comm timeout value  
                if(!int.TryParse(m_strctReq.TransTO, out intTransTOMiliSec))
                {
                    // TryParse leaves 0 on failure, so the 120000 ms default is restored; without
                    // it, a bad TransTO would give a zero receive timeout.
                    intTransTOMiliSec = 120000;
                }
                
                //Initialize Comm Component Object
                try
                {
                    // Opens a new connection on every request; the previous m_objComm is disposed
                    // before it is replaced.
                    InitComComponent();
                }
                catch (SocketException ex)
                {
                    // 10060 is the Winsock connection timeout; only that case is answered at once,
                    // any other socket error is passed on to the outer handler.
                    if (ex.ErrorCode == 10060)
                    {
                        // The SocketError value is checked too; a 10060 code without TimedOut is
                        // rethrown like any other socket error.
                        if (ex.SocketErrorCode == SocketError.TimedOut)
                        {
                            m_strctResp.ResponseCode = "200";
                            m_strctResp.Verbiage = "The payment terminal is not responding";                           
                            return WriteTransResult();
                        }
                    } 
                    throw;
                }
                //Process transaction Type
                switch (m_strctReq.Action)
                {
                    case "00": //Purchase
                        ProcessPurchase();
                        break;
                    case "10": //Refund
                        ProcessRefund();
                        break;
                    case "30": //void
                        ProcessVoid();
                        break;
                    case "29": //ping
                        // A reachable terminal gives "0". Otherwise SendPingTrans has already set
                        // "200" and its verbiage, and "11" replaces only the code, leaving that
                        // verbiage in place.
                        if (SendPingTrans())
                        {
                            m_strctResp.ResponseCode = "0";
                            break;
                        }
                        m_strctResp.ResponseCode = "11";
                        break;
                    case "51": //close
                        ProcessBatchClose();
                        break;
                    default:
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                        break;
                }
            }
            catch (SocketException ex)
            {
                // 10061 is the Winsock connection-refused code. Both it and a timeout that escaped
                // the inner check map to "200", with the socket message as verbiage.
                if(ex.ErrorCode == 10060 || ex.ErrorCode == 10061)
                {
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = ex.Message;
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = ex.Message;
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteDebugMsg(ex.Message);
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }

            // Reached after the switch and after both exception branches, so the caller gets a
            // serialized response for each handled failure.
            return WriteTransResult();
        }

        /// <summary>
        /// Initialize communication component
        /// </summary>
        private void InitComComponent()
        {
            if (m_objComm != null)
            {
                m_objComm.Dispose();
                m_objComm = null;
            }
            // Exact, case-sensitive match: any other CompType, including lower-case "serial",
            // selects TCP and is passed as TCPComClient's first argument.
            if (m_strctReq.CompType == "SERIAL")
            {
                // SerialPort is parsed as the port number, and a non-numeric value throws
                // FormatException, which ProcessMessage reports as "-1". The line is fixed at
                // 19200 baud, even parity, 7 data bits, one stop bit and no handshake, with
                // heartbeat character 17 every 5000 ms.
                m_objComm = new clsSerialPortCom(
                    Int32.Parse(m_strctReq.SerialPort),
                    19200,
                    Parity.Even,
                    7,
                    StopBits.One,
                    Handshake.None);
                m_objComm.LogComm = (m_strctReq.LogComm == "1");
                m_objComm.HonorECRI_LRC = true;
                m_objComm.HeartBeatChar = Convert.ToChar(17);
                m_objComm.HeartBeatIntervalMiliSec = 5000;
                // Serial frames carry STX/ETX, even after an earlier TCP request cleared them.
                MSG_STX = (char)2;
                MSG_ETX = (char)3;
            }
            else
            {
                // In TCP mode CompType and SerialPort become the two constructor arguments, the
                // second parsed as an integer.
                m_objComm = new TCPComClient(
                    m_strctReq.CompType, Int32.Parse(m_strctReq.SerialPort));
                // TCP frames have no STX/ETX; a later SERIAL request sets them again.
                MSG_STX = null;
                MSG_ETX = null;
                ((TCPComClient)m_objComm).FilterChar = Convert.ToChar(17);
            }
        }

        /// <summary>
        /// Returns the serialized response value
        /// </summary>
        /// <returns></returns>
        private string WriteTransResult()
        {            
            return m_strctResp.SerializeResponse();
        }

        #endregion

        #region "Processing"

        private void ProcessPurchase()
        {
            string strTaskMsg = string.Empty;
            
            // Builds three fields: command "00", field 001 with the unsigned amount, and "0020".
            // For Amount "-1250" the text is 00, FS, 0011250, FS, 0020. A non-numeric amount, or
            // Int32.MinValue, whose Math.Abs overflows, throws and is caught below as "-1".
            try
            {
                //Body Message
                 strTaskMsg = string.Join( Convert.ToString(FIELD_SEPARATOR)
                         ,new string[] { 
                                 "00"  //Command
                                ,"001" + Math.Abs(Int32.Parse(m_strctReq.Amount)).ToString()  //Amount
                                ,"0020"  //EDC Type
                             }
                          );

                // CommSendReceive sets the response fields itself, including "200" on a timeout,
                // so nothing more is needed here on success.
                CommSendReceive(strTaskMsg, true);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode= "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        private void ProcessRefund()
        {
            string strTaskMsg = string.Empty;

            // Same layout as a purchase with command "03"; the amount is also sent without its
            // sign.
            try
            {
                //Body Message
                strTaskMsg = string.Join(Convert.ToString(FIELD_SEPARATOR)
                        , new string[] { 
                                 "03"  //Command
                                ,"001" + Math.Abs(Int32.Parse(m_strctReq.Amount)).ToString()  //Amount
                                ,"0020"  //EDC Type
                             }
                         );

                CommSendReceive(strTaskMsg, true);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        private void ProcessVoid()
        {
            string strTaskMsg = string.Empty;

            try
            {
                // Only purchases ("00") and refunds ("10") can be voided; anything else is
                // answered with "-1" without contacting the terminal.
                if ((m_strctReq.VoidOrigTransType != "00") && (m_strctReq.VoidOrigTransType != "10"))
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "Void is not support for the original transaction type";
                    return;
                }

                //Body Message
                strTaskMsg = string.Join(Convert.ToString(FIELD_SEPARATOR)
                        , new string[] { 
                                 "05"  //Command
                                ,"127" + Math.Abs(Int32.Parse(m_strctReq.Amount)).ToString()  //Amount
                                ,"0020"  //EDC Type
                                ,"134" + m_strctReq.VoidOrigTransType  //Transaction type
                             }
                         );

                // The void carries the amount under field 127 rather than 001, plus field 134 with
                // the original type, for example 05, FS, 1271250, FS, 0020, FS, 13400.
                CommSendReceive(strTaskMsg, true);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        private void ProcessBatchClose()
        {
            string strTaskMsg = string.Empty;

            // A single-element Join yields just "20", with no separator.
            try
            {
                //Body Message
                strTaskMsg = string.Join(Convert.ToString(FIELD_SEPARATOR)
                        , new string[] { 
                                             "20"
                             }
                         );
                CommSendReceive(strTaskMsg, true);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Main processing function. Sends the request to the terminal and,
        /// if needed, collects the terminal's responses.
        /// </summary>
        /// <param name="strTaskMsg">Transaction request body message</param>
        /// <param name="boolGetResponse">Do we need to wait on a responses</param>
        private void CommSendReceive(string strTaskMsg, bool boolGetResponse)
        {
            string m_strRecvMsg = "";
            PinPadTerminalComm.TXPackageParam objTxParam;

            try
            {                
                if (m_strctReq.CompType == "SERIAL")
                    Thread.Sleep(500);//allow bank to catchup

                // The last argument is true only for SERIAL and is passed the same way to every
                // send and receive in this class.
                objTxParam=new PinPadTerminalComm.TXPackageParam(MSG_STX,
                                                        MSG_ETX,
                                                        strTaskMsg,
                                                        (m_strctReq.CompType == "SERIAL") ? true:false);

                // The first send uses the 10 s acknowledgement timeout.
                m_objComm.SendData(objTxParam, intACKTOMiliSec);
                PayLLogger.WriteDebugMsg("Request sent");

                if (!boolGetResponse) return;
                

                //allow bank to catchup
                Thread.Sleep(500);
                // Frames go into the last slot, and the array grows only when a frame signals that
                // another reply follows, so a pending "99" frame is overwritten by the next frame
                // read.
                string[] responses = { "" };
                while (true)
                {
                    // listen for response
                    m_objComm.ReceiveFrameData(ref m_strRecvMsg,
                                               MSG_STX,
                                               MSG_ETX,
                                               (m_strctReq.CompType == "SERIAL") ? true : false,
                                               intTransTOMiliSec,
                                               200,
                                               null);

                    PayLLogger.WriteDebugMsg(m_strRecvMsg);
                    // The loop is steered by the first three characters. With a "99" prefix and
                    // "0" as the third character, a "990" status request is sent after 1 s and
                    // another frame is read. A "99" prefix with any other third character just
                    // reads again. A non-99 frame whose third character is not "0" opens a new
                    // slot. Anything else ends the loop, including frames shorter than three
                    // characters. For example "001…" adds a slot and "000…" stops.
                    responses[responses.Length - 1] = m_strRecvMsg;
                    // break if no additional reply
                    if (m_strRecvMsg.Length >= 3 && m_strRecvMsg.Substring(0, 2) == "99")
                    {
                        if (m_strRecvMsg.Substring(2, 1) == "0")
                        {
                            // if in progress, send status request after a delay
                            Thread.Sleep(1000);
                            objTxParam = new PinPadTerminalComm.TXPackageParam(MSG_STX,
                                                                    MSG_ETX,
                                                                    "990",
                                                                    (m_strctReq.CompType == "SERIAL") ? true : false);

                            // The status request waits with the transaction timeout rather than
                            // the 10 s acknowledgement timeout.
                            m_objComm.SendData(objTxParam, intTransTOMiliSec);
                        }
                    }
                    else if (m_strRecvMsg.Length >= 3 && m_strRecvMsg.Substring(2, 1) != "0")
                    {
                        // additional response pending
                        Array.Resize(ref responses, responses.Length + 1);
                    }
                    else
                        break;
                }

                // All collected frames are parsed in arrival order, so later frames can overwrite
                // fields set by earlier ones.
                ParseBankResponse(responses);

            }
            catch (Exception ex)
            {
                // Any exception whose message contains "timeout", in any letter case, becomes
                // "200" and returns normally, so the caller's catch does not replace it with "-1".
                // Other errors are logged and rethrown.
                if (ex.Message.ToLower().IndexOf("timeout") >= 0)
                {
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = "The payment terminal is not responding";                  
                    return;
                }
                
                PayLLogger.WriteDebugMsg(ex.Message);
                throw;
            }            
        }
        /// <summary>
        /// Send ping test
        /// </summary>
        /// <returns></returns>
        private bool SendPingTrans()
        {
            bool boolConnected = false;
            string m_strRecvMsg = "";
            PinPadTerminalComm.TXPackageParam objTxParam;
            try
            {
                // Sends a fixed "000010" probe. Failure or timeout of this send is ignored,
                // because only the reply decides the result.
                objTxParam = new PinPadTerminalComm.TXPackageParam(MSG_STX, MSG_ETX, "000010", (m_strctReq.CompType == "SERIAL") ? true : false);
                try
                {
                    m_objComm.SendData(objTxParam, 1000);
                }
                catch { } //okay if timed out

                // Waits at most 3 s for a reply frame.
                m_objComm.ReceiveFrameData(ref m_strRecvMsg, 
                                            MSG_STX,
                                            MSG_ETX,
                                            (m_strctReq.CompType == "SERIAL") ? true : false,
                                            3000, 200, null);
                // Only a reply longer than two characters that starts with "30" counts as
                // connected, and a 1 s pause follows it.
                if (m_strRecvMsg != null && m_strRecvMsg.Length > 2 && m_strRecvMsg.Substring(0, 2) == "30")
                {
                    boolConnected = true;
                    Thread.Sleep(1000);
                }
            }
            catch { } //failure of connection

            // A missing or different reply, or any exception, leaves the flag false and sets
            // "200".
            if (!boolConnected)
            {
                m_strctResp.ResponseCode = "200";
                m_strctResp.Verbiage = "The payment terminal is not responding";               
                return false;
            }

            return true;
        }

        private string ParseError(string strErrorCode, string strHostMsg)
        {
            // The listed codes are exactly those TransStatusIsNotComplete accepts. The default
            // returns the host message, or names the unknown code when that message is empty.
            switch (strErrorCode)
            {
                case "10":
                    return "Decline By Card Online";
                case "11":
                    return "Communication Error";
                case "12":
                    return "Cancelled by User";
                case "13":
                    return "Timed out on User Input";
                case "14":
                    return "Transaction not completed";
                case "15":
                    return "Batch Empty";
                case "16":
                    return "Declined by Merchant";
                case "30":
                    return "Invalid ECR/PC Parameter";
                case "95":
                    return "Terminal busy";
                default:
                    return string.IsNullOrEmpty(strHostMsg) ? ("Unknown error code " + strErrorCode) : strHostMsg;
            }
        }

        private bool TransStatusIsApproved(string strStatus)
        {
            // Status "00" and "01" both count as approved.
            return (strStatus == "00" || strStatus == "01");
        }

        private bool TransStatusIsNotComplete(string strStatus)
        {
            return (strStatus == "10" || strStatus == "11" || strStatus == "12" || strStatus == "13" ||
                strStatus == "14" || strStatus == "15" || strStatus == "16" || strStatus == "30" || strStatus == "95");
        }
        /// <summary>
        /// Breaks host response into strucutre that client can digest
        /// </summary>
        /// <param name="strRespData"></param>
        private void ParseBankResponse(string[] strRespData)
        {
            string[] strSubData;
            string strStatus = string.Empty;
            string strTransCardType = string.Empty;
            string strMessage = string.Empty;
            int intCtr;

            try
            {           
                // Frames are handled in order, and the last frame's status decides the final code.
                // Status, card type and host message carry over to later frames that lack them.
                foreach(string sResp in strRespData)
                {
                    // Pending frames with a "99" prefix are skipped.
                    if(sResp.Length >=3 && sResp.Substring(0, 2) == "99")
                    {
                        //pending, ignore
                        continue;
                    }
                    strSubData = sResp.Split(FIELD_SEPARATOR);
                    // A first field shorter than two characters keeps the status from the previous
                    // frame.
                    if (strSubData[0].Length >= 2)
                        strStatus = strSubData[0].Substring(0, 2).Trim();

                    for (intCtr = 1; intCtr < strSubData.Length; intCtr++)
                    {
                        // The first three characters of each field are its code and the rest is
                        // its value. A field shorter than three characters throws, and the
                        // exception reaches the caller's handler. Unlisted codes are ignored.
                        switch (strSubData[intCtr].Substring(0, 3)) //get field code
                        {
                            case "102": //reply Date
                                try
                                {
                                    // Six digits become yy/MM/dd by inserting slashes at positions
                                    // 2 and 5, and are then shown as a short date in the current
                                    // culture. If parsing fails, the slashed text is stored as is.
                                    m_strctResp.TransDate = DateTime.ParseExact(strSubData[intCtr].Substring(3).Trim().Insert(2, "/").Insert(5, "/"), "yy/MM/dd", null).ToShortDateString();
                                }
                                catch
                                {
                                    m_strctResp.TransDate = strSubData[intCtr].Substring(3).Trim().Insert(2, "/").Insert(5, "/");
                                }
                                break;
                            case "103": //reply Time
                                try
                                {
                                    // Same for time: "143005" becomes "14:30:05", is parsed as
                                    // HH:mm:ss and shown as a short time; unparsable text is kept
                                    // with its colons.
                                    m_strctResp.TransTime = DateTime.ParseExact(strSubData[intCtr].Substring(3).Trim().Insert(2, ":").Insert(5, ":"), "HH:mm:ss", null).ToShortTimeString();
                                }
                                catch
                                {
                                    m_strctResp.TransTime = strSubData[intCtr].Substring(3).Trim().Insert(2, ":").Insert(5, ":");
                                }
                                break;
                            case "105": //reply Tip
                                m_strctResp.Tip = strSubData[intCtr].Substring(3).Trim();
                                break;
                            case "109": //reply Approvel amount
                                m_strctResp.ApprovedAmount = strSubData[intCtr].Substring(3).Trim();
                                break;
                            case "110": //reply Invoice number
                                m_strctResp.InvoiceNo = strSubData[intCtr].Substring(3).Trim();
                                break;
                            case "300": //reply Transaction card type
                                strTransCardType = strSubData[intCtr].Substring(3).Trim();
                                break;
                            case "302": //reply Card number
                                m_strctResp.CardNumber = strSubData[intCtr].Substring(3).Trim();
                                break;
                            case "306": //reply Card Entry mode
                                m_strctResp.CardEntryMode = ResolveCardEntryMode(strSubData[intCtr].Substring(3).Trim());
                                break;
                            case "400": //reply Authorization code
                                m_strctResp.AuthCode = strSubData[intCtr].Substring(3).Trim();
                                break;
                            case "401": //reply Tran Response Code
                                // This value stands only if the frame's status is neither approved
                                // nor in the not-complete list; otherwise it is replaced below.
                                m_strctResp.ResponseCode = strSubData[intCtr].Substring(3).Trim();
                                break;
                            case "402": //reply Host Response Msg
                                strMessage = strSubData[intCtr].Substring(3).Trim();
                                break;                        
                        }

                    }

                    //Write Trans Response
                    if (TransStatusIsApproved(strStatus))
                    {
                        // Approval overrides any field 401 code with "0", and the card type is set
                        // only here.
                        m_strctResp.ResponseCode = "0"; //Success
                        m_strctResp.CardType = ParseCardType(strTransCardType);//Transaction Card Type for Approval
                    }
                    else if (TransStatusIsNotComplete(strStatus))
                    {
                        // The two-digit status becomes the response code and its text the
                        // verbiage. Other statuses leave ResponseCode as field 401 or earlier
                        // steps set it.
                        m_strctResp.ResponseCode = strStatus; //Failure
                        m_strctResp.Verbiage = ParseError(strStatus, strMessage);
                    }
                }
            }
            catch
            {
                throw;
            }            
        }

        private string ParseCardType(string strTransCardType)
        {
            // Codes "00" to "07" map to names. Anything else, including the empty type left when
            // field 300 was absent, gives "UNKNOWN".
            switch (strTransCardType)
            {
                case "00":
                    return "DEBIT";
                case "01":
                    return "VISA";
                case "02":
                    return "M/C";
                case "03":
                    return "AMEX";
                case "04":
                    return "DINERS";
                case "05":
                    return "DISCOVER";
                case "06":
                    return "JCB";
                case "07":
                    return "UNIONPAY";
            }
            return "UNKNOWN";
        }

        private string ResolveCardEntryMode(string strMsgData)
        {
            // Raw entry codes map to single letters, with 0 and 4 sharing one letter and 3 and 5
            // sharing another; any unlisted value gives "O".
            switch (strMsgData)
            {
                case "0":
                case "4":
                    return "S";
                case "1":
                    return "I";
                case "2":
                    return "C";
                case "3":
                case "5":
                    return "M";
                case "6":
                    return "N";                  
                default:
                    return "O";
            }
        }
        #endregion
      

        public void Dispose()
        {
            // Sets the cancel flag on the link before disposing it; m_objComm keeps its reference
            // afterwards.
            if (m_objComm!=null)
            {
                m_objComm.CancelCommuncation = true;
                m_objComm.Dispose();
            }
        }
    }
}
