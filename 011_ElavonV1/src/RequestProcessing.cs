/*
 * Drives one payment-terminal transaction for a deserialized XML request and returns the
 * serialized result. ProcessMessage reads the request, opens a serial or TCP link in
 * InitComComponent, and maps the Action code to one terminal command. Each command builder calls
 * CommSendReceive, which sends the frame, then keeps receiving frames and acknowledging them with
 * "990" until a final reply arrives. ParseBankResponse then copies tagged fields into m_strctResp.
 * All methods share m_strctReq, m_strctResp and m_objComm, so InitComComponent must run before any
 * send. Dispose cancels and releases the link.
 */
using System;
using System.IO.Ports;
using System.Net.Sockets;
using System.Threading;
using PayLComm;
using ZenbeVia;
using PayLTool;

namespace ElavonV1
{
    class RequestProcessing : IDisposable
    {
        /// <summary>
        /// These are nullable because InitComComponent clears both in TCP mode, where frames are
        /// built and read without STX/ETX.
        /// </summary>
        private char? MSG_STX = (char)0X2;
        private char? MSG_ETX = (char)0X3;
        const char FIELD_SEPARATOR = (char)0X1c;
        private PinPadTerminalComm m_objComm;

        private ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        private ProcessorResponseParam m_strctResp = new ProcessorResponseParam();
        /// <summary>
        /// Timeout for the first send of each command. Confirmations and frame reads use
        /// intTransTOMiliSec instead.
        /// </summary>
        private int intACKTOMiliSec = 10000;
        /// <summary>
        /// Replaced by the request's TransTO. A failed parse sets it to 0, so ProcessMessage
        /// restores 120000 in that case.
        /// </summary>
        private int intTransTOMiliSec = 120000;
        internal int m_intLogProc = 0;
        public string TokenID { get; set; }

        public string ProcessMessage(string Parameters)
        {
            try
            {
                m_strctReq.DeSerializeXMLRequest(Parameters);

                // CardType is emptied first, so it is filled only when ParseBankResponse sees an
                // approved status.
                m_strctResp.CardType = string.Empty;

                if (!int.TryParse(m_strctReq.TransTO, out intTransTOMiliSec))
                {
                    intTransTOMiliSec = 120000;
                }

                try
                {
                    InitComComponent();
                }
                catch (SocketException ex)
                {
                    // 10060 is the Windows socket timed-out code. A terminal that does not answer
                    // the connect gets ResponseCode "200" straight away. Any other socket error is
                    // rethrown to the outer handlers below.
                    if (ex.ErrorCode == 10060 && ex.SocketErrorCode == SocketError.TimedOut)
                    {
                        m_strctResp.ResponseCode = "200";
                        m_strctResp.Verbiage = "The payment terminal is not responding";
                        return WriteTransResult();
                    }
                    throw;
                }
                // Request Action codes differ from the terminal command codes: purchase "00" sends
                // "00", refund "10" sends "03", void "30" sends "05", batch close "51" sends "20",
                // and "29" sends a ping.
                switch (m_strctReq.Action)
                {
                    case "00":
                        this.ProcessPurchase();
                        break;
                    case "10":
                        this.ProcessRefund();
                        break;
                    case "30":
                        this.ProcessVoid();
                        break;
                    case "29":
                        if (this.SendPingTrans())
                        {
                            // These codes replace whatever SendPingTrans set. A failed ping
                            // therefore ends with ResponseCode "11" but keeps its "not responding"
                            // Verbiage.
                            m_strctResp.ResponseCode = "0";
                        }
                        else
                        {
                            m_strctResp.ResponseCode = "11";
                        }
                        break;

                    case "51":
                        this.ProcessBatchClose();
                        break;
                    default:
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                        break;
                }
            }
            catch (System.Net.Sockets.SocketException ex)
            {
                // 10060 (timed out) and 10061 (connection refused) are reported as "200" like an
                // unreachable terminal. Other socket errors become "-1" with the exception text.
                if (ex.ErrorCode == 10060 || ex.ErrorCode == 10061)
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
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
            return WriteTransResult();
        }
        private void InitComComponent()
        {
            // In SERIAL mode the SerialPort field is a COM port number. Otherwise CompType holds
            // the host that the log lines call the IP Address, and SerialPort holds its TCP port.
            // A non-numeric port makes int.Parse throw, which ProcessMessage turns into "-1".
            if (m_strctReq.CompType == "SERIAL")
            {
                
                // Line settings are fixed: 19200 baud, even parity, 7 data bits, one stop bit, no
                // handshake.
                m_objComm = new clsSerialPortCom(int.Parse(m_strctReq.SerialPort), 19200, Parity.Even, 7, StopBits.One, Handshake.None);

                m_objComm.LogComm = m_strctReq.LogComm == "1" ? true : false;

                (m_objComm).HonorECRI_LRC = true;
                return;
            }

            m_objComm = new TCPComClient(m_strctReq.CompType, int.Parse(m_strctReq.SerialPort));
            MSG_STX = null;
            MSG_ETX = null;
            ((TCPComClient)m_objComm).FilterChar = Convert.ToChar(0X11);
        }
        private string WriteTransResult()
        {
            return m_strctResp.SerializeResponse();
        }
        private void ProcessPurchase()
        {
            string strCmdDataToSend = string.Empty;
            try
            {
                // Amount is sent without sign. For example, "-1250" gives "00", FS, "0011250", FS,
                // "0020". A non-numeric value, or one outside int range, throws and is reported as
                // "-1".
                strCmdDataToSend = string.Join(Convert.ToString(FIELD_SEPARATOR), "00", "001" + Math.Abs(int.Parse(m_strctReq.Amount)).ToString(), "0020");
                this.CommSendReceive(strCmdDataToSend, true);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }
        private void ProcessRefund()
        {
            string strCmdDataToSend = string.Empty;
            try
            {
                strCmdDataToSend = string.Join(Convert.ToString(FIELD_SEPARATOR), "03", "001" + Math.Abs(int.Parse(m_strctReq.Amount)).ToString(), "0020");
                this.CommSendReceive(strCmdDataToSend, true);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }
        private void ProcessVoid()
        {
            string strCmdDataToSend = string.Empty;
            try
            {
                // Only an empty original type or one of "00" and "10" may be voided. Any other
                // type is rejected without sending anything to the terminal.
                if (m_strctReq.VoidOrigTransType != "00"
                    && m_strctReq.VoidOrigTransType != "10" && !string.IsNullOrEmpty(m_strctReq.VoidOrigTransType))
                {
                    {
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Void is not support for the original transaction type";
                    }
                }
                else
                {
                    // The void command carries no amount or reference fields.
                    strCmdDataToSend = "05";
                    this.CommSendReceive(strCmdDataToSend, true);
                }
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }
        private void ProcessBatchClose()
        {
            string strCmdDataToSend = string.Empty;
            try
            {
                // Join with a single value adds no separator, so exactly "20" is sent.
                strCmdDataToSend = string.Join(Convert.ToString(FIELD_SEPARATOR), "20");
                this.CommSendReceive(strCmdDataToSend, true);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }
        /// <summary>
        /// Sends strTaskMsg and, when boolGetResponse is true, reads frames until a final reply
        /// arrives. The last slot of strMultiTransInfo always holds the latest frame. Exceptions
        /// propagate to the calling Process method, which turns them into ResponseCode "-1".
        /// </summary>
        private void CommSendReceive(string strTaskMsg, bool boolGetResponse)
        {
            PinPadTerminalComm.TXPackageParam objTransParam;

            string strREcData = "";
            try
            {
                objTransParam = new PinPadTerminalComm.TXPackageParam(MSG_STX, MSG_ETX, strTaskMsg, m_strctReq.CompType == "SERIAL");

                PayLLogger.WriteCommMsg("ElavonV1.CommSendReceive: IP Address: "
                    + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Send Data: " + objTransParam.DataToSendString, m_intLogProc, 1);

                m_objComm.SendData(objTransParam, intACKTOMiliSec);

                if (!boolGetResponse)
                    return;

                //parsing the multiple messages from the response

                string[] strMultiTransInfo = new string[] { "" };


                // Frames starting with "99" are acknowledged with "990" and overwrite the same
                // slot on the next read. If their third character is "0", the pieces gathered so
                // far are parsed first. A frame whose third character is not "0" is checked by
                // ParseFinalResponse. If that finds no final status, the array grows by an empty
                // slot, so the next frame is kept as a continuation, and "990" is sent. Anything
                // else ends the loop.
                while (true)
                {
                    m_objComm.ReceiveFrameData(ref strREcData, MSG_STX, MSG_ETX, m_strctReq.CompType == "SERIAL", intTransTOMiliSec, 200);
                    strMultiTransInfo[strMultiTransInfo.Length - 1] = strREcData;

                    PayLLogger.WriteCommMsg("ElavonV1.CommSendReceive: IP Address: "
                    + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " strREcData: " + strREcData);

                    if (strREcData.Length >= 3 && strREcData.Substring(0, 2) == "99")
                    {
                        if (strREcData.Substring(2, 1) == "0") //the msg requires merchant confirmation before proceeding
                        {
                            ParseBankResponse(strMultiTransInfo);
                            System.Threading.Thread.Sleep(1000);
                        }


                        objTransParam = new PinPadTerminalComm.TXPackageParam(MSG_STX, MSG_ETX, "990", m_strctReq.CompType == "SERIAL");

                        PayLLogger.WriteCommMsg("ElavonV1.CommSendReceive: IP Address: "
                        + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Send Confirmation: " + objTransParam.DataToSendString);

                        m_objComm.SendData(objTransParam, intTransTOMiliSec);
                    }
                    else if (strREcData.Length >= 3 && strREcData.Substring(2, 1) != "0"
                        && !ParseFinalResponse(ref strMultiTransInfo))
                    {
                        //change the length of the array and put an empty element at the end
                        Array.Resize<string>(ref strMultiTransInfo, strMultiTransInfo.Length + 1);
                        strMultiTransInfo[strMultiTransInfo.Length - 1] = "";

                        objTransParam = new PinPadTerminalComm.TXPackageParam(MSG_STX, MSG_ETX, "990", m_strctReq.CompType == "SERIAL");

                        PayLLogger.WriteCommMsg("Fendazo.CommSendReceive: IP Address: "
                        + m_strctReq.CompType + ":" + m_strctReq.SerialPort + "Data to send: " + objTransParam.DataToSendString, m_intLogProc, 1);

                        m_objComm.SendData(objTransParam, intTransTOMiliSec);
                    }
                    else
                        break;
                }

                // Parsing is skipped only when characters 0–4 plus everything from index 7 read
                // "0001000", so characters 5 and 6 are ignored. Replies shorter than five
                // characters are never parsed.
                if (strREcData.Length >= 5 && strREcData.Substring(0, 5) +
                     strREcData.Substring(7) != "0001000")
                {
                    ParseBankResponse(strMultiTransInfo);
                }
            }
            catch
            {

                throw;
            }

        }



        /// <summary>
        /// Joins all pieces and looks for the last separator followed by "100". When the character
        /// before it is "0", the array is reduced to one element starting three characters before
        /// that separator (or at the start, when fewer come before it), and true is returned.
        /// </summary>
        private bool ParseFinalResponse(ref string[] arrMultiTransInfo)
        {
            string strFullResponse = "";
            for (int i = 0; i < arrMultiTransInfo.Length; i++)
                strFullResponse += arrMultiTransInfo[i];

            // For a joined text "AB00" + FS + "1001", the separator is at index 4 and index 3
            // holds "0", so the array becomes the single piece "B00" + FS + "1001". A separator at
            // index 0 or no match returns false.
            int intIndex = strFullResponse.LastIndexOf(Convert.ToString(FIELD_SEPARATOR) + "100");
            // A status of fewer than three characters before the separator is kept from the start.
            if (intIndex > 0 && strFullResponse.Substring(intIndex - 1, 1) == "0")
            {
                Array.Resize<string>(ref arrMultiTransInfo, 1);
                arrMultiTransInfo[0] = strFullResponse.Substring(Math.Max(intIndex - 3, 0));

                return true;
            }
            else
                return false;
        }
        private bool SendPingTrans()
        {
            //send a ping transaction
            bool boolPingOK = false;
            string strREcData = "";
            try
            {
                // Errors while sending are ignored, so success depends only on a reply starting
                // with "30" within 3 seconds.
                PinPadTerminalComm.TXPackageParam objTransParam = new PinPadTerminalComm.TXPackageParam(this.MSG_STX, this.MSG_ETX, "000010", m_strctReq.CompType == "SERIAL");
                try
                {
                    this.m_objComm.SendData(objTransParam, 1000);
                }
                catch
                {
                }

                this.m_objComm.ReceiveFrameData(ref strREcData, MSG_STX, MSG_ETX, m_strctReq.CompType == "SERIAL", 3000, 200);
                if (strREcData != null && strREcData.Length > 2 && strREcData.Substring(0, 2) == "30")
                {
                    boolPingOK = true;
                    // On success it pauses one second before ProcessMessage returns the result.
                    Thread.Sleep(1000);
                }
            }
            catch { }

            if (boolPingOK == false)
            {
                m_strctResp.ResponseCode = "200";
                m_strctResp.Verbiage = "The payment terminal is not responding";
                return false;
            }

            return true;
        }
        /// <summary>
        /// Gives fixed text for the known status codes. Other codes fall back to the host's
        /// response text, or to "Unknown error code" with the code appended.
        /// </summary>
        string ParseError(string strErrorCode, string strHostMsg)
        {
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
                    if (!String.IsNullOrEmpty(strHostMsg))
                        return strHostMsg;
                    return "Unknown error code " + strErrorCode;
            }

        }
        /// <summary>
        /// "00" and "01" mean approved. ParseBankResponse then sets ResponseCode "0" and resolves
        /// the card type.
        /// </summary>
        bool TransStatusIsApproved(string strStatus)
        {
            return (strStatus == "00" || strStatus == "01");
        }
        /// <summary>
        /// These statuses are returned as the ResponseCode itself, with text from ParseError.
        /// </summary>
        bool TransStatusIsNotComplete(string strStatus)
        {
            return (strStatus == "10" || strStatus == "11" || strStatus == "12" || strStatus == "13" || strStatus == "14"
                || strStatus == "15" || strStatus == "16" || strStatus == "30");
        }

        /// <summary>
        /// Each piece is split on FS. The first two characters of its first field are the status,
        /// and each later field is a three-character tag followed by its value. Pieces are handled
        /// in order, so later values overwrite earlier ones. Receipt tags 700–725 append instead. A
        /// field shorter than three characters makes Substring throw, and the error reaches the
        /// caller's catch.
        /// </summary>
        void ParseBankResponse(string[] strRespData)
        {
            string[] arrRespFields;

            string strMsgType = string.Empty;

            string strTransCardType = string.Empty;
            string strHostResponseText = string.Empty;

            try
            {
                for (int k = 0; k < strRespData.Length; k++)
                {

                    arrRespFields = strRespData[k].Split(new char[] { FIELD_SEPARATOR });
                    if (arrRespFields[0].Length >= 2)
                    {
                        // If the first field is shorter than two characters, the status from the
                        // previous piece is kept.
                        strMsgType = arrRespFields[0].Substring(0, 2).Trim();
                    }
                    for (int i = 1; i < arrRespFields.Length; i++)
                    {
                        switch (arrRespFields[i].Substring(0, 3))
                        {
                            case "101":
                                m_strctResp.TransStatus = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "102":
                                try
                                {
                                    // Six digits MMddyy get a slash after the second and fourth
                                    // digit. The result is reformatted as a culture short date, or
                                    // kept as the slashed text if parsing fails.
                                    m_strctResp.TransDate =
                                        DateTime.ParseExact(arrRespFields[i].Substring(3).Trim().Insert(2, "/").Insert(5, "/"), "MM/dd/yy", null).ToShortDateString();
                                }
                                catch
                                {
                                    m_strctResp.TransDate = arrRespFields[i].Substring(3).Trim().Insert(2, "/").Insert(5, "/");
                                }
                                break;
                            case "103":
                                try
                                {

                                    // Six digits HHmmss become HH:mm:ss and then a culture short
                                    // time. If parsing fails, the text with colons is kept.
                                    m_strctResp.TransTime =
                                    DateTime.ParseExact(arrRespFields[i].Substring(3).Trim().Insert(2, ":").Insert(5, ":"), "HH:mm:ss", null).ToShortTimeString();
                                }
                                catch
                                {
                                    m_strctResp.TransTime = arrRespFields[i].Substring(3).Trim().Insert(2, ":").Insert(5, ":");
                                }
                                break;

                            case "105":
                                m_strctResp.Tip = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "107":
                                m_strctResp.Surcharge = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "109":
                                m_strctResp.ApprovedAmount = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "110":
                                m_strctResp.InvoiceNo = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "112":
                                m_strctResp.TermRefNo = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "300":
                                strTransCardType = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "301":
                                m_strctResp.CustomerCardDescription = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "302":
                                m_strctResp.CardNumber = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "303":
                                m_strctResp.Language = ParseLanguage(arrRespFields[i].Substring(3).Trim());
                                break;
                            case "304":
                                m_strctResp.CustomerName = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "305":
                                m_strctResp.Account = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "306":
                                m_strctResp.CardEntryMode = ResolveCardEntryMode(arrRespFields[i].Substring(3).Trim());
                                break;
                            case "308":
                                m_strctResp.EmvAid = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "309":
                                m_strctResp.EmvTvr = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "310":
                                m_strctResp.EmvTsi = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "311":
                                m_strctResp.EmvName = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "312":
                                // Values "0" and "1" mean no signature, and every other value
                                // means a signature is required. The raw value is kept in
                                // CvmResult either way.
                                if (arrRespFields[i].Substring(3).Trim() == "0")
                                {
                                    m_strctResp.SignatureReq = "False";
                                }
                                else if (arrRespFields[i].Substring(3).Trim() == "1")
                                {
                                    m_strctResp.SignatureReq = "False";
                                }
                                else if (arrRespFields[i].Substring(3).Trim() == "3")
                                {
                                    m_strctResp.SignatureReq = "True";
                                }
                                else
                                {
                                    m_strctResp.SignatureReq = "True";
                                }
                                m_strctResp.CvmResult = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "315":
                                m_strctResp.CustomerReference = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "400":
                                m_strctResp.AuthCode = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "401":
                                m_strctResp.ResponseCode = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "402":
                                strHostResponseText = arrRespFields[i].Substring(3).Trim();
                                m_strctResp.HostRespText = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "403":
                                m_strctResp.HostRespCode = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "404":
                                m_strctResp.DebitRRN = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "406":
                                m_strctResp.Trace = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "500":
                                m_strctResp.BatchNo = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "601":
                                m_strctResp.TerminalID = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "602":
                                m_strctResp.MerchantID = arrRespFields[i].Substring(3).Trim();
                                break;
                            case "700":
                            case "701":
                            case "702":
                            case "703":
                            case "704":
                            case "705":
                            case "706":
                                // Each line is prefixed with "|". Starting from an empty Header,
                                // lines "A" and "B" give "|A|B". Footer and both endorsement
                                // fields are built the same way.
                                m_strctResp.Header = (m_strctResp.Header + "|" + arrRespFields[i].Substring(3).Trim());
                                break;
                            case "707":
                            case "708":
                            case "709":
                            case "710":
                            case "711":
                            case "712":
                            case "713":
                                m_strctResp.Footer = (m_strctResp.Footer + "|" + arrRespFields[i].Substring(3).Trim());
                                break;
                            case "714":
                            case "715":
                            case "716":
                            case "717":
                            case "718":
                            case "719":
                                m_strctResp.MerchantEndorse = (m_strctResp.MerchantEndorse + "|" + arrRespFields[i].Substring(3).Trim());
                                break;
                            case "720":
                            case "721":
                            case "722":
                            case "723":
                            case "724":
                            case "725":
                                m_strctResp.CustomerEndorse = (m_strctResp.CustomerEndorse + "|" +
                                    arrRespFields[i].Substring(3).Trim());
                                break;
                        }
                    }
                    // When the status is neither approved nor not-complete, ResponseCode keeps any
                    // value that tag 401 supplied.
                    if (TransStatusIsApproved(strMsgType))
                    {
                        m_strctResp.ResponseCode = "0";
                        m_strctResp.CardType = ParseCardType(strTransCardType);
                    }
                    else if (TransStatusIsNotComplete(strMsgType))
                    {
                        m_strctResp.ResponseCode = strMsgType;
                        m_strctResp.Verbiage = ParseError(strMsgType, strHostResponseText);
                    }
                }

            }
            catch
            {
                throw;
            }

        }

        /// <summary>
        /// Two-digit card type codes map to scheme names. Any unlisted code, including an empty
        /// one, gives "UNKNOWN".
        /// </summary>
        private string ParseCardType(string strTransCardType)
        {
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
                default:
                    return "UNKNOWN";

            }
        }
        private string ParseLanguage(string strLanguage)
        {
            switch (strLanguage)
            {
                case "0":
                    return "ENG";
                case "1":
                    return "FRA";
                default:
                    return "";

            }
        }
        /// <summary>
        /// Maps the terminal's entry-mode digit to a one-letter code. Any unlisted value gives "O".
        /// </summary>
        string ResolveCardEntryMode(string strMsgData)
        {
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
        #region IDisposable Members

        /// <summary>
        /// CancelCommuncation is set before Dispose on the link. m_objComm is null when
        /// InitComComponent never ran, so nothing is released in that case.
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
