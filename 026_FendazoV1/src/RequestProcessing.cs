/*
 * Takes one payment request as XML, carries it out on a pin-pad terminal over a serial or TCP
 * link, and returns the result as a serialized response. ProcessMessage loads the request into
 * m_strctReq, opens the link through InitComComponent, then picks a builder by Action. Each
 * builder joins FS-separated fields and passes them to CommSendReceive. That method runs the frame
 * exchange, answering intermediate frames with "990", and hands the collected frames to
 * ParseBankResponse, which fills m_strctResp using ParseCardType, ResolveCardEntryMode and
 * ParseError. Caught errors are stored as ResponseCode and Verbiage, and each return goes through
 * WriteTransResult; Dispose closes the link.
 */
using System;
using PayLTool;
using PayLComm;
using System.IO.Ports;
using ZenbeVia;
using System.Net.Sockets;
using FendazoV1.Properties;
using System.Threading;

namespace FendazoV1
{
    /// <summary>
    /// Request and response state live in fields, so one instance serves one request at a time; the
    /// link is created by ProcessMessage and released only by Dispose.
    /// </summary>
    class RequestProcessing : IDisposable
    {
        #region [Private Definition]
        /// <summary>
        /// ASCII file separator; it both joins outgoing fields and splits the fields of each
        /// received frame.
        /// </summary>
        private const char FIELD_SEPARATOR = (char)28;

        /// <summary>
        /// Nullable because InitComComponent clears both markers for TCP links; every later send
        /// and receive on this instance then passes null markers.
        /// </summary>
        private char? MSG_STX = (char)2;
        private char? MSG_ETX = (char)3;

        private ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        private ProcessorResponseParam m_strctResp = new ProcessorResponseParam();

        internal int m_intLogProc = 0;

        /// <summary>
        /// The ACK timeout applies only to the first send of a task; the "990" replies and frame
        /// waits use intTransTOMiliSec instead.
        /// </summary>
        int intACKTOMiliSec = 10000;
        /// <summary>
        /// Replaced on every ProcessMessage call, so this initial value is never the one used.
        /// </summary>
        int intTransTOMiliSec = 120000;
        #endregion
        /// <summary>
        /// Compared with "-1" after ProcessMessage returns; it is written only from outside this
        /// class.
        /// </summary>
        public string TokenID { get; set; }

        //Communication Object
        private PayLComm.PinPadTerminalComm m_objComm;


        /// <summary>
        /// Never throws for handled cases: the result, success or failure, is always the serialized
        /// m_strctResp. Only CardType is cleared before the request runs; other response fields
        /// keep values from any earlier call on this instance.
        /// </summary>
        public string ProcessMessage(string Parameters)
        {
            try
            {
                //Read in the message parameters from Paylink
                m_strctReq.DeSerializeXMLRequest(Parameters);

                //Reset cardtype here because Paylink does not reset it
                m_strctResp.CardType = string.Empty;

                // TransTO is read as milliseconds, e.g. "90000" gives 90000. A missing or
                // non-numeric value makes TryParse write 0, which the next line replaces with
                // 130000.
                if (!int.TryParse(m_strctReq.TransTO, out intTransTOMiliSec))
                {
                    intTransTOMiliSec = 130000;
                }

                //Setup the request based on communication type
                try
                {
                    // Opens the link before any action is chosen, so even an unsupported Action
                    // needs a valid CompType and numeric SerialPort; a bad port number throws
                    // FormatException and ends as "-1" in the outer handler.
                    InitComComponent();
                }
                catch (SocketException ex)
                {
                    // 10060 is the Winsock connection timeout. Other socket errors are reported
                    // as -1 with the error message. Any other exception from setup reaches the
                    // outer handlers.
                    if (ex.ErrorCode == 10060 && ex.SocketErrorCode == SocketError.TimedOut)
                    {
                        m_strctResp.ResponseCode = "200";
                        m_strctResp.Verbiage = "The payment terminal is not responding";

                        PayLLogger.WriteCommMsg($"Fendazo.ProcessMessage: IP Address: {m_strctReq.CompType}:" +
                                                $"{m_strctReq.SerialPort}" +
                                                $"The payment terminal is not responding", m_intLogProc, 1);

                        return WriteTransResult();
                    }

                    // Returned at once so no action is attempted on a link that failed to open.
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = ex.Message;
                    return WriteTransResult();
                }


                //Process the Request and Return the response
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

                    // Action "29" only checks that the terminal answers; SendPingTrans sets code
                    // 200 and its text itself on failure, and "11" then overwrites that code.
                    case "29":
                        if (SendPingTrans())
                            m_strctResp.ResponseCode = "0";
                        else
                            m_strctResp.ResponseCode = "11";
                        break;

                    case "51":
                        ProcessBatchClose();
                        break;

                    // Reported without contacting the terminal beyond opening the link.
                    default:
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                        break;
                }
            }
            catch (SocketException ex)
            {
                // A socket error with any other code leaves m_strctResp as it was and is still
                // serialized below.
                if (ex.ErrorCode == 10060)
                {
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = ex.Message;
                }
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }

            return WriteTransResult();
        }

        /// <summary>
        /// Setup the communication component
        /// </summary>
        void InitComComponent()
        {
            // CompType is either the literal "SERIAL" or, for TCP, the terminal's host; SerialPort
            // holds the COM number or the TCP port, matching those two cases.
            if (m_strctReq.CompType == "SERIAL")
            {
                // Fixed line settings of 19200 baud, even parity, 7 data bits and one stop bit;
                // only the port number comes from the request.
                m_objComm = new clsSerialPortCom(int.Parse(m_strctReq.SerialPort), 19200, Parity.Even,
                                                            7, StopBits.One, Handshake.None);
                m_objComm.LogComm = (m_strctReq.LogComm == "1" ? true : false);
                m_objComm.HonorECRI_LRC = true;
            }
            else
            {
                m_objComm = new TCPComClient(m_strctReq.CompType, int.Parse(m_strctReq.SerialPort));
                // TCP frames are sent and read without STX/ETX framing; the change lasts for the
                // life of this instance.
                MSG_STX = null;
                MSG_ETX = null;

                ((TCPComClient)m_objComm).FilterChar = Convert.ToChar(0x11);
                ((TCPComClient)m_objComm).HeartBeatIntervalMiliSec = 5000;
            }
        }

        #region [ Transaction Processing Methods ]
        /// <summary>
        /// Serilize the transaction status values into a XML string
        /// </summary>
        /// <returns></returns>
        string WriteTransResult()
        {
            return m_strctResp.SerializeResponse();
        }

        /// <summary>
        /// Builds a purchase task; a non-numeric Amount or a null MessageIdentifier throws and is
        /// stored here as "-1", so it never reaches the terminal.
        /// </summary>
        void ProcessPurchase()
        {
            string strTaskMsg = string.Empty;

            try
            {
                // Example: Amount "-1250" and MessageIdentifier 42 give "00", "0011250", "0020",
                // "0044200000" joined by FS. The sign is dropped, and the identifier is
                // right-padded with '0' and cut to seven characters, so "123456789" becomes
                // "1234567".
                strTaskMsg = string.Join(Convert.ToString(FIELD_SEPARATOR),
                                            "00",
                                            $"001{Math.Abs(int.Parse(m_strctReq.Amount))}",
                                            "0020",
                                            $"004{m_strctReq.MessageIdentifier.ToString().PadRight(7, '0').Substring(0, 7)}");

                CommSendReceive(strTaskMsg, true, false);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Same layout as a purchase with task code "03", but the last field is the fixed
        /// "005000000" rather than a message identifier.
        /// </summary>
        void ProcessRefund()
        {
            string strTaskMsg = string.Empty;

            try
            {
                strTaskMsg = string.Join(Convert.ToString(FIELD_SEPARATOR),
                                            "03",
                                            $"001{Math.Abs(int.Parse(m_strctReq.Amount))}",
                                            "0020",
                                            "005000000");

                CommSendReceive(strTaskMsg, true, false);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Only a purchase ("00") or refund ("10") can be voided; they map to task codes "05" and
        /// "06", and anything else is refused without sending.
        /// </summary>
        void ProcessVoid()
        {
            string strTaskMsg = string.Empty;
            string strTransType = string.Empty;

            try
            {
                //Validate Void Supported                                        
                if (m_strctReq.VoidOrigTransType == "00")
                    strTransType = "05";
                else if (m_strctReq.VoidOrigTransType == "10")
                    strTransType = "06";
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "Void is not support for the original transaction type";
                    return;
                }

                // The original authorization code is sent as given after "005", with no padding or
                // length check.
                strTaskMsg = string.Join(Convert.ToString(FIELD_SEPARATOR),
                                            strTransType,
                                            $"001{Math.Abs(int.Parse(m_strctReq.Amount))}",
                                            "0020",
                                            $"005{m_strctReq.VoidOrigAthCode}");

                CommSendReceive(strTaskMsg, true, false);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        void ProcessBatchClose()
        {
            string strTaskMsg = string.Empty;

            try
            {
                // Join with a single value returns just "20", so the batch-close task has no
                // separators.
                strTaskMsg = string.Join(Convert.ToString(FIELD_SEPARATOR), "20");
                CommSendReceive(strTaskMsg, true, false);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }
        #endregion

        /// <summary>
        /// Communicate the payment terminal
        /// </summary>
        void CommSendReceive(string strTaskMsg, bool boolGetResponse, bool boolWarnBeforeTO)
        {
            string strRespData = "";

            try
            {
                // The final flag selects serial framing; for TCP both markers are already null.
                PayLComm.PinPadTerminalComm.TXPackageParam TXPackage = new PinPadTerminalComm.TXPackageParam(MSG_STX,
                                                                                                MSG_ETX,
                                                                                                strTaskMsg,
                                                                                                m_strctReq.CompType == "SERIAL");
                PayLLogger.WriteCommMsg($"Fendazo.CommSendReceive: IP Address: {m_strctReq.CompType}:{m_strctReq.SerialPort}" +
                                        $" Data to send: {TXPackage.DataToSendString}", m_intLogProc, 1);

                m_objComm.SendData(TXPackage, intACKTOMiliSec);

                // All current callers pass true, so the loop below always runs.
                if (!boolGetResponse) return;

                // Holds the frames of the reply. Only the last slot is written, and a new slot is
                // added after each non-final frame.
                string[] resps = new string[] { "" };
                while (true)
                {
                    // Waits up to the transaction timeout for one frame; the result lands in
                    // strRespData, which is reused on each pass.
                    m_objComm.ReceiveFrameData(ref strRespData, MSG_STX, MSG_ETX, m_strctReq.CompType == "SERIAL",
                                                intTransTOMiliSec, 200, null);

                    // Overwrites the current last slot, so a frame handled by the "99" branch is
                    // replaced by the next frame unless a slot was added.
                    resps[resps.Length - 1] = strRespData;
                    PayLLogger.WriteCommMsg($"Fendazo.CommSendReceive: IP Address: {m_strctReq.CompType}:{m_strctReq.SerialPort}" +
                                            $" Data Received: {strRespData}", m_intLogProc, 1);

                    // A frame starting "99" is acknowledged with "990" and the loop keeps waiting;
                    // the collected frames are parsed first only when its third character is '0'.
                    if (strRespData.Length >= 3 && strRespData.Substring(0, 2) == "99")
                    {
                        if (strRespData.Substring(2, 1) == "0")
                            ParseBankResponse(resps);

                        TXPackage = new PinPadTerminalComm.TXPackageParam(MSG_STX, MSG_ETX, "990", m_strctReq.CompType == "SERIAL");
                        PayLLogger.WriteCommMsg($"Fendazo.CommSendReceive: IP Address: {m_strctReq.CompType}:{m_strctReq.SerialPort}" +
                                                $"Data to send: {TXPackage.DataToSendString}", m_intLogProc, 1);
                        m_objComm.SendData(TXPackage, intTransTOMiliSec);

                        continue;
                    }
                    else if (strRespData.Length >= 3 && strRespData.Substring(2, 1) != "0")
                    {
                        // On success the frames have been merged into one element, so the parse
                        // after the loop sees a single joined frame.
                        if (ParseFinalResponse(ref resps))
                            break;

                        // Add a slot so the next frame is kept after this one.
                        Array.Resize(ref resps, resps.Length + 1);

                        TXPackage = new PinPadTerminalComm.TXPackageParam(MSG_STX, MSG_ETX, "990", m_strctReq.CompType == "SERIAL");
                        PayLLogger.WriteCommMsg($"Fendazo.CommSendReceive: IP Address: {m_strctReq.CompType}:{m_strctReq.SerialPort}" +
                                                $"Data to send: {TXPackage.DataToSendString}", m_intLogProc, 1);
                        m_objComm.SendData(TXPackage, intTransTOMiliSec);
                        continue;
                    }
                    else
                    {
                        // Also reached with an empty frame; ParseBankResponse then parses what was
                        // collected.
                        break;
                    }
                }

                // Runs once after the loop, in addition to any parses already done in the "99"
                // branch; repeated fields are overwritten, but Header and Footer are appended
                // again.
                ParseBankResponse(resps);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Joins the collected frames and looks for the last FS followed by "100" with a '0' just
        /// before it. If found, the array is trimmed to one element holding the text from three
        /// characters before that FS (or from the start, when fewer come before it) onward.
        /// </summary>
        private bool ParseFinalResponse(ref string[] arrMultiTransInfo)
        {
            string trans = "";

            for (int i = 0; i < arrMultiTransInfo.Length; i++)
            {
                trans += arrMultiTransInfo[i];
            }

            // Example: joined "1200<FS>1005" gives index 4; the character at 3 is '0', so the
            // result is "200<FS>1005". With "00<FS>100" the index is 2, so index - 3 is below zero
            // and the whole text is kept.
            int index = trans.LastIndexOf(Convert.ToString(FIELD_SEPARATOR) + "100");

            // index > 0 keeps index - 1 from going negative. A status of fewer than three
            // characters before the match is kept from the start of the text.
            if (index > 0 && trans.Substring(index - 1, 1) == "0")
            {
                // Frames are only merged when this returns true; on false the array is left as
                // given so the caller can add a slot.
                Array.Resize(ref arrMultiTransInfo, 1);

                arrMultiTransInfo[0] = trans.Substring(Math.Max(index - 3, 0));

                return true;


            }

            return false;

        }

        bool SendPingTrans()
        {
            // Starts false so that any exception, or a missing or short reply, reports the
            // terminal as not responding.
            bool blnReplying = false;

            string strRes = "";

            try
            {
                // Task "000010" is sent with character 6 in the end-marker slot in place of
                // MSG_ETX; the reply is read with the instance's normal markers.
                PayLComm.PinPadTerminalComm.TXPackageParam TXPackage = new PinPadTerminalComm.TXPackageParam(MSG_STX,
                                                                                                Convert.ToChar(06),
                                                                                                "000010",
                                                                                                m_strctReq.CompType == "SERIAL");

                //For payworks fendazo, we have to attempt to abort any on going current transaction before we ping
                try
                {
                    // A failed send is ignored; the reply is still awaited below, for at most
                    // three seconds.
                    m_objComm.SendData(TXPackage, 1000);
                }
                catch { }
                m_objComm.ReceiveFrameData(ref strRes, MSG_STX, MSG_ETX, m_strctReq.CompType == "SERIAL", 3000, 200, null);

                // Only a reply longer than two characters that starts with "32" counts as the
                // terminal answering.
                if ((strRes != null) && (strRes.Length > 2) && (strRes.Substring(0, 2) == "32"))
                {
                    blnReplying = true;
                    PayLLogger.WriteLog(PayLLogger.LogType.LogFileWithOutErrorCode, "Terminal ping succeeded.");

                    //For Payworks, need to hold some time for payworks to process the escape request. Otherwise proceeding with
                    //new purchase will interfer with the completion of escape button push.
                    Thread.Sleep(2000);
                }
            }
            catch
            {
            }

            // Sets code 200 here, so callers need only the returned flag.
            if (!blnReplying)
            {
                m_strctResp.ResponseCode = "200";
                m_strctResp.Verbiage = "The payment terminal is not responding";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Parse Error code and resturn the response code for Paylink
        /// </summary>
        /// <param name="strErrorCode"></param>
        /// <param name="strHostMsg"></param>
        /// <returns></returns>
        string ParseError(string strErrorCode, string strHostMsg)
        {
            // The case labels must stay in step with TransStatusIsNotComplete, since only statuses
            // listed there reach this method.
            switch (strErrorCode)
            {
                case "10":
                    return "Decline";

                case "11":
                    return "Decline By Card Online";

                case "12":
                    return "Communication Error";

                case "13":
                    return "Cancelled by User";

                case "14":
                    return "Timed out on User Input";

                case "15":
                    return "Transaction not completed";

                case "16":
                    return "Transaction Not Completed, Card Removed prior to connection to the host is established.";

                case "17":
                    return "Chip malfunction occurs during communication with the card.";

                case "18":
                    return "Declined by card offline";

                case "19":
                    return "Card Removed";

                case "20":
                    return "Chip malfunction";

                case "21":
                    return "MAC reversal; Neither Host Response nor Host Response ISO codes sent to the ECR";

                case "22":
                    return "Controller reversal; Neither Host Response nor Host Response ISO codes sent to the ECR";

                case "30":
                    return "Transaction not supported";

                case "31":
                    return "Transaction not allowed";

                case "32":
                    return "Invalid ECR/PC Parameter";

                case "33":
                    return "Card blocked; Cardholder needs to supply a new card";

                case "34":
                    return "Application blocked; Cardholder needs to supply a new card";

                case "35":
                    return "Refund limit exceeded for the card type";

                case "95":
                    return "Terminal is not in the Idle state or it is in Stand-Alone mode. Terminal Can’t accept a new request";

                // Unlisted codes use the host text from field 402 when the terminal sent one, e.g.
                // status "40" with no 402 field gives "Unknown error code 40".
                default:
                    if (!string.IsNullOrEmpty(strHostMsg))
                        return strHostMsg;
                    return $"Unknown error code {strErrorCode}";
            }
        }

        bool TransStatusIsApproved(string strStatus)
        {
            // Approved statuses become ResponseCode "0" in ParseBankResponse, overriding any value
            // from field 401.
            return (strStatus == "00" || strStatus == "01");
        }

        /// <summary>
        /// Statuses in this list take their text from ParseError.
        /// </summary>
        bool TransStatusIsNotComplete(string strStatus)
        {
            // Statuses outside both this list and TransStatusIsApproved leave ResponseCode and
            // Verbiage as they were, e.g. from field 401.
            return (strStatus == "10" ||
                    strStatus == "11" ||
                    strStatus == "12" ||
                    strStatus == "13" ||
                    strStatus == "14" ||
                    strStatus == "15" ||
                    strStatus == "16" ||
                    strStatus == "17" ||
                    strStatus == "18" ||
                    strStatus == "19" ||
                    strStatus == "20" ||
                    strStatus == "21" ||
                    strStatus == "22" ||
                    strStatus == "30" ||
                    strStatus == "31" ||
                    strStatus == "32" ||
                    strStatus == "33" ||
                    strStatus == "34" ||
                    strStatus == "35" ||
                    strStatus == "95");
        }

        /// <summary>
        /// Parse the bank response
        /// </summary>
        /// <param name="strRespData"></param>
        void ParseBankResponse(string[] strRespData)
        {
            int j;
            string[] strTmp;

            // Declared outside the frame loop, so status, card values and amount carry over from
            // earlier frames to later ones in the same call.
            string strRes = string.Empty;
            string strCardTransType = string.Empty;
            string strCardType = string.Empty;
            string strNameChoice = string.Empty;
            string strTransAmount = string.Empty;

            try
            {
                for (int i = 0; i < strRespData.Length; i++)
                {
                    // The first field starts with the two-character status; every other field is a
                    // three-character tag followed by its value.
                    strTmp = strRespData[i].Split(FIELD_SEPARATOR);

                    //Trans status code
                    if (strTmp[0].Length >= 2)
                        strRes = strTmp[0].Substring(0, 2).Trim();

                    for (j = 1; j < strTmp.Length; j++)
                    {
                        // A field shorter than three characters, such as an empty one from two
                        // adjacent separators, throws here and is passed up to the caller.
                        switch (strTmp[j].Substring(0, 3))
                        {
                            //Trans date (yy/MM/dd)
                            case "102":
                                try
                                {
                                    // Six digits get slashes after the second and fourth
                                    // characters and are read as yy/MM/dd; the result is then
                                    // shown in the current culture's short date format.
                                    m_strctResp.TransDate = DateTime.ParseExact(strTmp[j].Substring(3).Trim().Insert(2, "/").Insert(5, "/"),
                                        "yy/MM/dd", null).ToShortDateString();
                                }
                                catch
                                {
                                    // Text that does not parse is kept with its slashes; text too
                                    // short for the inserts throws from here as well and is passed
                                    // up.
                                    m_strctResp.TransDate = strTmp[j].Substring(3).Trim().Insert(2, "/").Insert(5, "/");
                                }
                                break;

                            //Trans time (HH:mm:ss)
                            case "103":
                                try
                                {
                                    // Example: "134501" becomes "13:45:01" and is then shown in
                                    // the culture's short time format, which may drop the seconds.
                                    m_strctResp.TransTime = DateTime.ParseExact(strTmp[j].Substring(3).Trim().Insert(2, ":").Insert(5, ":"),
                                        "HH:mm:ss", null).ToShortTimeString();
                                }
                                catch
                                {
                                    m_strctResp.TransTime = strTmp[j].Substring(3).Trim().Insert(2, ":").Insert(5, ":");
                                }
                                break;

                            //Transaction amount
                            case "109":
                                m_strctResp.ApprovedAmount = strTmp[j].Substring(3).Trim();
                                break;

                            //Tips
                            case "105":
                                m_strctResp.Tip = strTmp[j].Substring(3).Trim();
                                break;

                            //Surcharge
                            case "107":
                                m_strctResp.Surcharge = strTmp[j].Substring(3).Trim();
                                break;

                            //Invoice number
                            case "110":
                                m_strctResp.InvoiceNo = strTmp[j].Substring(3).Trim();
                                break;

                            //Card transaction type credit or debit
                            case "300":
                                strCardTransType = strTmp[j].Substring(3).Trim();
                                break;

                            //Card type name
                            case "301":
                                strCardType = strTmp[j].Substring(3).Trim();
                                break;

                            case "302":
                                m_strctResp.CardNumber = strTmp[j].Substring(3).Trim();
                                break;

                            case "303":
                                if (strTmp[j].Substring(3).Trim() == "1")
                                    m_strctResp.Language = "FRA";
                                else
                                    m_strctResp.Language = "ENG";
                                break;

                            case "305":
                                m_strctResp.CardEntryMode = ResolveCardEntryMode(strTmp[j].Substring(3).Trim());
                                break;

                            //EMV AID
                            case "306":
                                m_strctResp.EmvAid = strTmp[j].Substring(3).Trim();
                                break;

                            case "307": //EMV TVR 
                            case "308": //EMV TVR 
                                m_strctResp.EmvTvr = strTmp[j].Substring(3).Trim();
                                break;

                            case "309": //EMV TSI 
                            case "310": //EMV TSI 
                                m_strctResp.EmvTsi = strTmp[j].Substring(3).Trim();
                                break;

                            case "312":
                                m_strctResp.EmvName = strTmp[j].Substring(3).Trim();
                                break;

                            case "400":
                                m_strctResp.AuthCode = strTmp[j].Substring(3).Trim();
                                break;

                            case "401":
                                // The terminal's own response code; replaced by "0" for approved
                                // statuses and by the status for listed failures.
                                m_strctResp.ResponseCode = strTmp[j].Substring(3).Trim();
                                break;

                            case "402":
                                strNameChoice = strTmp[j].Substring(3).Trim();
                                break;

                            case "420":
                                // Kept aside and applied after all fields of the frame, so a 420
                                // value overrides the 109 amount whatever their order.
                                strTransAmount = strTmp[j].Substring(3).Trim();
                                break;

                            case "602":
                            case "603":
                            case "604":
                                // Appended with a leading "|" on every parse and never cleared
                                // here, so repeated parses add repeated lines.
                                m_strctResp.Header += "|" + strTmp[j].Substring(3).Trim();
                                break;

                            case "708":
                            case "709":
                                m_strctResp.Footer += "|" + strTmp[j].Substring(3).Trim();
                                break;
                         }
                    }

                    if (!string.IsNullOrEmpty(strTransAmount))
                        m_strctResp.ApprovedAmount = strTransAmount;

                    //Success
                    if (TransStatusIsApproved(strRes))
                    {
                        m_strctResp.ResponseCode = "0";
                        m_strctResp.CardType = ParseCardType(strCardTransType, strCardType, m_strctResp.CardNumber);
                    }
                    else if (TransStatusIsNotComplete(strRes))
                    {
                        m_strctResp.ResponseCode = strRes;
                        m_strctResp.Verbiage = ParseError(strRes, strNameChoice);
                    }

                    // Computed for every frame from the current entry mode and card type; manual
                    // or swiped non-debit cards need a signature.
                    if ((m_strctResp.CardEntryMode == "M" ||
                        m_strctResp.CardEntryMode == "S") && m_strctResp.CardType != "DEBIT")
                        m_strctResp.SignatureReq = "True";
                    else
                        m_strctResp.SignatureReq = "False";
                }
            }
            catch
            {
                throw;
            }
        }

        string ParseCardType(string strTransCardType, string strCardName, string strCardNo)
        {
            // Returns "UNKNOWN" only when both type and name are blank; if only the type is blank,
            // the default branch below works from the card number and ignores the name.
            if (strTransCardType.Trim().Length == 0 && strCardName.Trim().Length == 0)
                return "UNKNOWN";

            // "1" maps known card names to fixed short names, "2" is always DEBIT, and anything
            // else falls back to the card number.
            switch (strTransCardType)
            {
                case "1":
                    switch (strCardName)
                    {
                        case "VISA":
                            return "VISA";

                        case "MASTERCARD":
                        case "MC":
                            return "M/C";

                        case "AMERICAN EXPRESS":
                        case "AMEX":
                            return "AMEX";

                        case "DISCOVER":
                            return "DISCOVER";

                        case "CARTE BLANCHE":
                            return "BLANCHE";

                        case "DINERS CLUB":
                            return "DINERS";

                        case "JBC":
                        case "JCB":
                            return "JCB";

                        case "UNIONPAY":
                            return "UNIONPAY";

                        default:
                            // An unmatched name under type "1" is resolved from the card number by
                            // clsUtility, not from the name.
                            return new clsUtility().ParseCardTypeByNum(strCardNo);
                    }

                case "2":
                    return "DEBIT";

                default:
                    return new clsUtility().ParseCardTypeByNum(strCardNo);
            }
        }

        string ResolveCardEntryMode(string strMsgData)
        {
            // Several terminal codes share one result, e.g. "S" and "F" both give "S", and "T" and
            // "H" both give "C".
            switch (strMsgData)
            {
                case "S":
                case "F":
                    return "S";

                case "C":
                    return "I";

                case "T":
                case "H":
                    return "C";

                case "M":
                case "G":
                    return "M";

                default:
                    // Unknown or empty codes give "O", which never triggers a signature request.
                    return "O";
            }
        }

        #region [ Misc. Functions and subroutings]
        /// <summary>
        /// Close any open communication port.
        /// </summary>
        public void Dispose()
        {
            // m_objComm is null when InitComComponent never ran or threw before assigning it.
            if (m_objComm != null)
            {
                // The cancel flag is set before disposing, so any wait still running on the link
                // can see it.
                m_objComm.CancelCommuncation = true;
                m_objComm.Dispose();
            }
        }
        #endregion
    }
}
