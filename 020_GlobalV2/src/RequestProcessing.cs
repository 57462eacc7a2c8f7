/*
 * Handles one payment request from the message server and turns it into an exchange with an
 * attached payment terminal over a serial port or TCP. ProcessMessage deserializes the XML request
 * into m_strctReq and opens the link in InitComComponent. It then maps the Action code to a
 * terminal command made of fields joined by FIELD_SEPARATOR, and lets CommSendReceive send it,
 * acknowledge the terminal's frames and collect them. ParseBankResponse copies the tagged fields
 * of those frames into m_strctResp, which WriteTransResult serializes as the reply. Failures are
 * not thrown to the caller: they become ResponseCode "-1", or "200" when the terminal cannot be
 * reached, with a message in Verbiage. Dispose cancels and releases the link.
 */
using System;
using System.Linq;
using System.Net.Sockets;
using ZenbeVia;
using PayLTool;
using PayLComm;
using System.IO.Ports;

namespace GlobalV2
{
    /// <summary>
    /// Program creates one instance per request and keeps it, keyed by TokenID, until the client
    /// disconnects.
    /// </summary>
    class RequestProcessing : IDisposable
    {
        //separates the fields of the terminal messages
        private const char FIELD_SEPARATOR = (char)28;

        //common component to be used
        internal int m_intLogProc = 0;
        /// <summary>
        /// Set by Program before ProcessMessage. It is sent as field "002" in purchase and refund
        /// commands.
        /// </summary>
        internal int m_intTransType = 0;
        /// <summary>
        /// Created by InitComComponent on each ProcessMessage call. It is null until then, which
        /// Dispose checks for.
        /// </summary>
        private PinPadTerminalComm m_objComm = null;  //attached terminal should be TCP based or USB virtual COM port.

        /// <summary>
        /// Nullable because null means "no framing character". In TCP mode both are set to null and
        /// nothing in this class restores them.
        /// </summary>
        private System.Nullable<char> MSG_STX = (char)2;
        private System.Nullable<char> MSG_ETX = (char)3;

        //request and response structure definitions
        private ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        /// <summary>
        /// Lives as long as the instance. ProcessMessage clears only CardType, so other fields keep
        /// earlier values if one instance handles more than one message.
        /// </summary>
        private ProcessorResponseParam m_strctResp = new ProcessorResponseParam();

        /// <summary>
        /// Used only for sending the initial command. Receives and acknowledgements use
        /// intTransTOMiliSec instead.
        /// </summary>
        int intACKTOMiliSec = 10000; //Timeout in waiting for POS to respond Ack.
        int intTransTOMiliSec = 120000; //Timeout in waiting for user response

        public string TokenID
        {
            get;
            set;
        }
        
        public RequestProcessing() { }

        #region Public Methods

        /// <summary>
        /// Always returns a serialized response, even on failure. Errors are turned into
        /// ResponseCode and Verbiage here or in the Process* helpers.
        /// </summary>
        public string ProcessMessage(string Parameters)
        {
            try
            {
                this.m_strctReq.DeSerializeXMLRequest(Parameters);
                this.m_strctResp.CardType = string.Empty;

                // The value is taken as milliseconds without conversion, so "60000" waits one
                // minute. TryParse writes 0 on failure, so the default must be set again.
                if (Int32.TryParse(this.m_strctReq.TransTO, out this.intTransTOMiliSec) == false)
                {
                    //Default to 120 seconds if None is given
                    this.intTransTOMiliSec = 120000;
                }
                try
                {
                    InitComComponent();
                }
                catch (SocketException e)
                {
                    // Only a timed-out connect gets the friendly "not responding" reply straight
                    // away. Other socket errors are rethrown to the outer catch.
                    if (e.ErrorCode == 10060 && e.SocketErrorCode == SocketError.TimedOut)
                    {
                        this.m_strctResp.ResponseCode = "200";
                        this.m_strctResp.Verbiage = "The payment terminal is not responding";
                        return WriteTransResult();
                    }
                    throw;
                }

                // Action codes decide which terminal command is built. Purchase and refund switch
                // to the EBT form when IsEBT is true.
                switch (this.m_strctReq.Action)
                {
                    case ("00"):  //purchase
                        if (this.m_strctReq.IsEBT == true)
                        {
                            ProcessEBTPurchase();
                        }
                        else
                        {
                        ProcessPurchase();
                        }
                        break;
                    
                    case ("17"):  //Preauth
                        ProcessPreauth();
                        break;

                    case ("18"): //PreauthCommit
                        ProcessPreauthCommit();
                        break;
                     
                    case ("10"): //refund
                        if (this.m_strctReq.IsEBT == true)
                        {
                            ProcessEBTRefund();
                        }
                        else
                        {
                            ProcessRefund();
                        }
                        break;
                    
                    case ("30"):  //Void
                        ProcessVoid();
                        break;

                    case ("29"):  //Ping
                        // The response code reflects reachability only. When the ping fails,
                        // SendPingTrans has already set "200" and the Verbiage, and this branch
                        // replaces the code with "11" while keeping that Verbiage.
                        if (this.SendPingTrans())
                        {
                            this.m_strctResp.ResponseCode = "0";
                        }
                        else
                        {
                            this.m_strctResp.ResponseCode = "11";
                        }
                        break;

                    case ("51"): //Batch Close
                        ProcessBatchClose();
                        break;

                    case ("58"): //Batch Auto-Close
                        ProcessBatchAutoClose();
                        break;

                    case ("04"): //Force Auth
                        ForceAuth();
                        break;

                    default:
                        // An unknown action never touches the terminal beyond the connection
                        // opened above.
                        this.m_strctResp.ResponseCode = "-1";
                        this.m_strctResp.Verbiage = "Unsupported functionality: " + this.m_strctReq.Action;
                        break;
                }
            }
            catch (SocketException ex) //10060 connection timed out
            {
                // The numeric socket error decides the reply: these two codes report "200", and
                // every other socket error reports "-1". Both carry the exception text.
                if (ex.ErrorCode == 10060 ||  ex.ErrorCode == 10061) //wsaEtimeout or connection refused
                {
                    this.m_strctResp.ResponseCode = "200";
                    this.m_strctResp.Verbiage = ex.Message;
                }
                else
                {
                    this.m_strctResp.ResponseCode = "-1";
                    this.m_strctResp.Verbiage = ex.Message;
                }
            }
            catch (Exception ex)
            {
                this.m_strctResp.ResponseCode = "-1";
                this.m_strctResp.Verbiage = ex.Message;
            }
            return WriteTransResult();
        } //message processor

        //creates either TCP or COM port object for messaging
        private void InitComComponent()
        {
            // CompType does double duty: "SERIAL" selects a COM port. Any other value is passed as
            // the TCP host, with SerialPort then holding the TCP port. A non-numeric SerialPort
            // makes int.Parse throw, which ProcessMessage reports as "-1".
            if (this.m_strctReq.CompType == "SERIAL")
            {  
                // Fixed line settings: 19200 baud, 7 data bits, even parity, one stop bit and no
                // handshake. SerialPort is the COM port number.
                this.m_objComm = new clsSerialPortCom(int.Parse(this.m_strctReq.SerialPort),
                      19200, //BaudRate 
                      System.IO.Ports.Parity.Even, //Parity
                      7, //DataBit
                      StopBits.One, //StopBit 
                      Handshake.None); //HandShake
                this.m_objComm.LogComm = (this.m_strctReq.LogComm == "1" ? true : false);
                //IXe payment terminal sends back the LRC control byte with a leading 10 or 0xa.
                //prevents last byte from being captured and sent back to IXe
                this.m_objComm.HonorECRI_LRC = true;
            }
            else //INTERNET
            {
                // Also clears the framing characters, which every later send and receive on this
                // instance passes to the link.
                this.m_objComm = new TCPComClient(this.m_strctReq.CompType, int.Parse(this.m_strctReq.SerialPort));
                //TCP mode, so no STX/ETX framing and the DC1 character is filtered
                this.MSG_STX = null;
                this.MSG_ETX = null;
                ((TCPComClient)this.m_objComm).FilterChar = Convert.ToChar(0x11);
            }
        }
            
        private string WriteTransResult()
        {
            return this.m_strctResp.SerializeResponse();
        }

        //process 5-digit Action Code operations
        private void ProcessPurchase()
        {
            string TaskData = string.Empty;
            try
            { 
                // Builds "00", then "001" plus the unsigned amount, then "002" plus the
                // transaction type. For example, Amount "-1250" with type 2 gives "00", "0011250"
                // and "0022" joined by FIELD_SEPARATOR. A non-integer amount such as "12.50"
                // throws and is reported as "-1".
                TaskData = String.Join(Convert.ToString(FIELD_SEPARATOR), new string[]
                                        {"00", 
                                        "001" + Math.Abs(Int32.Parse(this.m_strctReq.Amount)).ToString(), 
                                        "002" + m_intTransType.ToString()});
  
                this.CommSendReceive(TaskData, true);
            }
            catch (Exception ex)
            {
                this.m_strctResp.ResponseCode = "-1";
                this.m_strctResp.Verbiage = ex.Message;
            }
        } //processPurchase

        private void ProcessPreauth()
        {
            string TaskData = string.Empty;
            try
            {
                // Same amount field as a purchase, but without a transaction-type field.
                TaskData = String.Join(Convert.ToString(FIELD_SEPARATOR), new string[]
                                        {"01", 
                                        "001" + Math.Abs(Int32.Parse(this.m_strctReq.Amount)).ToString()
                });

                this.CommSendReceive(TaskData, true);
            }
            catch (Exception ex)
            {
                this.m_strctResp.ResponseCode = "-1";
                this.m_strctResp.Verbiage = ex.Message;
            }
        } //ProcessPreauth

        private void ProcessPreauthCommit()
        {
            string TaskData = string.Empty;
            try
            {
                // Joining a single element adds no separator, so the command is just "02". The
                // batch commands below use the same pattern.
                TaskData = String.Join(Convert.ToString(FIELD_SEPARATOR), new string[]
                                        {"02" 
                                        });

                this.CommSendReceive(TaskData, true);
            }
            catch (Exception ex)
            {
                this.m_strctResp.ResponseCode = "-1";
                this.m_strctResp.Verbiage = ex.Message;
            }
        } //ProcessPreauthCommit

        private void ProcessRefund()
        {
            string TaskData = string.Empty;
            try
            {
                TaskData = String.Join(Convert.ToString(FIELD_SEPARATOR), new string[]
                                        {"03", 
                                        "001" + Math.Abs(Int32.Parse(this.m_strctReq.Amount)).ToString(),
                                        "002" + m_intTransType.ToString()
                });

                this.CommSendReceive(TaskData, true);
            }
            catch (Exception ex)
            {
                this.m_strctResp.ResponseCode = "-1";
                this.m_strctResp.Verbiage = ex.Message;
            }
        } //ProcessRefund

        private void ProcessVoid() 
        {
            string TaskData = string.Empty;
            try
            {
                // Only an original purchase ("00"), refund ("10") or an unspecified type can be
                // voided. The command carries no reference to the original transaction.
                if (this.m_strctReq.VoidOrigTransType == "00" || this.m_strctReq.VoidOrigTransType == "10" || string.IsNullOrEmpty(this.m_strctReq.VoidOrigTransType) )
                {
                    TaskData = "05";      
                    
                    this.CommSendReceive(TaskData, true);                    
                }
                else
                {
                    this.m_strctResp.ResponseCode = "-1";
                    this.m_strctResp.Verbiage = "Void is not support for the original transaction type";
                }
            }
            catch (Exception ex)
            {
                this.m_strctResp.ResponseCode = "-1";
                this.m_strctResp.Verbiage = ex.Message;
            }
        }

        //response is packed, so the payment terminal will send back response for each card type
        //that is in the batch. so can't just read one response.
        private void ProcessBatchClose()
        {
            string TaskData = string.Empty;
            try
            {
                // Only the command is sent here. The several per-card-type replies are gathered by
                // the loop in CommSendReceive.
                TaskData = String.Join(Convert.ToString(FIELD_SEPARATOR), new string[]
                                        {"20" 
                                                   });

                this.CommSendReceive(TaskData, true);
            }
            catch (Exception ex)
            {
                this.m_strctResp.ResponseCode = "-1";
                this.m_strctResp.Verbiage = ex.Message;
            }
        } //ProcessBatchClose

        private void ForceAuth()
        {
            string TaskData = string.Empty;
            try
            {
                // Adds field "003" with the cashier number as given. A null or empty number leaves
                // just "003".
                TaskData = String.Join(Convert.ToString(FIELD_SEPARATOR), new string[]
                                        {"04",
                                            "001" + Math.Abs(Int32.Parse(this.m_strctReq.Amount)).ToString() ,
                                            "003" + this.m_strctReq.CashierNumber
                                         });

                this.CommSendReceive(TaskData, true);
            }
            catch (Exception ex)
            {
                this.m_strctResp.ResponseCode = "-1";
                this.m_strctResp.Verbiage = ex.Message;
            }

        } //ForceAuth

        private void ProcessBatchAutoClose() 
        {
            string TaskData = string.Empty;
            try
            {
                TaskData = String.Join(Convert.ToString(FIELD_SEPARATOR), new string[]
                                        {"21" 
                                         });

                this.CommSendReceive(TaskData, true);
            }
            catch (Exception ex)
            {
                this.m_strctResp.ResponseCode = "-1";
                this.m_strctResp.Verbiage = ex.Message;
            }
        } //ProcessBatchAutoClose

        private void ProcessEBTPurchase()
        {
            string TaskData = string.Empty;
            try
            {
                // Same layout as a normal purchase, except that field "002" is fixed at "4"
                // instead of m_intTransType.
                TaskData = String.Join(Convert.ToString(FIELD_SEPARATOR), new string[]
                                        {"00", 
                                        "001" + Math.Abs(Int32.Parse(this.m_strctReq.Amount)).ToString(), 
                                        "0024" }); //EBT Operator

                this.CommSendReceive(TaskData, true);
            }
            catch (Exception ex)
            {
                this.m_strctResp.ResponseCode = "-1";
                this.m_strctResp.Verbiage = ex.Message;
            }
        } //ProcessEBTPurchase

        private void ProcessEBTRefund()
        {
            string TaskData = string.Empty;
            try
            {
                TaskData = String.Join(Convert.ToString(FIELD_SEPARATOR), new string[]
                                        {"03", 
                                        "001" + Math.Abs(Int32.Parse(this.m_strctReq.Amount)).ToString(),
                                        "0024"
                });

                this.CommSendReceive(TaskData, true);
            }
            catch (Exception ex)
            {
                this.m_strctResp.ResponseCode = "-1";
                this.m_strctResp.Verbiage = ex.Message;
            }
        } //ProcessEBTRefund


        #endregion

        #region Private Methods

        //this is core function of local data sending process
        private void CommSendReceive(string strTaskMsg, bool boolGetResponse)
        {
            PinPadTerminalComm.TXPackageParam strctTranParam;
            string tmpResponse = "";

            // Every caller passes true for boolGetResponse, so each command waits for the
            // terminal's replies.
            try
            {
                //payment terminal doesn't parse message and shutdown the socket
                //if STX character is included in the message to the payment terminal
                strctTranParam = new PinPadTerminalComm.TXPackageParam(this.MSG_STX
                                , this.MSG_ETX
                                , strTaskMsg
                                , this.m_strctReq.CompType == "SERIAL" ? true : false);

                // The log shows CompType and SerialPort as address:port. In serial mode that is
                // "SERIAL" and the COM number.
                PayLLogger.WriteCommMsg("GlobalV2.CommSendReceive: IP Address: " + this.m_strctReq.CompType + ":" + this.m_strctReq.SerialPort + " Message sent: " + strctTranParam.DataToSendString,
                    this.m_intLogProc, 1);

                //send the message to the payment terminal
                m_objComm.SendData(strctTranParam, this.intACKTOMiliSec);  

                // Leaves right after the send when no reply is wanted.
                if (boolGetResponse == false) { return; }

                //receive transaction information back from payment terminal
                //payment terminal DE12 (amount field), so need to specify binary flag
                //to accomodate the emedded non-printable characters.
                 string[] arrbankResponses = new string[] {""};  
                
                // Loops until a frame ends the exchange. Each frame overwrites the last slot of
                // arrbankResponses, and a new slot is added only when a partial-approval sequence
                // is still incomplete.
                while (true)
                {
                    m_objComm.ReceiveFrameData(ref tmpResponse, MSG_STX, MSG_ETX,
                                    this.m_strctReq.CompType == "SERIAL" ? true : false,
                                    this.intTransTOMiliSec, // Timeout
                                    200, //payment terminal communication port timeout in milliseconds
                                    null);

                    // Only the last slot is replaced, so earlier frames of a multi-part reply are
                    // kept.
                    arrbankResponses[(arrbankResponses.Length-1)] = tmpResponse;
                
                    PayLLogger.WriteCommMsg("GlobalV2.CommSendReceive: IP Address: " + this.m_strctReq.CompType + ":" + this.m_strctReq.SerialPort + " Mesage received: " + tmpResponse,
                        this.m_intLogProc, 1);

                    // A frame starting with "99" is intermediate. If its third character is "0",
                    // the frames gathered so far are parsed at once. The terminal is answered with
                    // "990" in every such case and the loop continues.
                    if ((tmpResponse.Length >= 3) && (tmpResponse.Substring(0, 2) == "99") )
                    {
                        //99 is intermediate field. Based on actual one, inspect last byte and
                        //perform approp action.
                        if (tmpResponse.Substring(2, 1) == "0")
                        {
                            ParseBankResponse(arrbankResponses);
                        }

                        //acknowledge the payment terminal that POS received the message
                        strctTranParam = new PinPadTerminalComm.TXPackageParam(this.MSG_STX, this.MSG_ETX, "990",
                            this.m_strctReq.CompType == "SERIAL" ? true : false);

                        PayLLogger.WriteCommMsg("GlobalV2.CommSendReceive: IP Address: " + this.m_strctReq.CompType + ":" + this.m_strctReq.SerialPort + " Message sent: " + strctTranParam.DataToSendString, 
                            this.m_intLogProc, 1);
                        // The acknowledgement uses the long transaction timeout, not the one used
                        // for the initial send.
                        m_objComm.SendData(strctTranParam, this.intTransTOMiliSec);

                    } //message does start with "99"
                    else if (
                                (tmpResponse.Length >= 3) && (tmpResponse.Substring(2, 1) != "0")
                                && (!this.ParseFinalResponse(ref arrbankResponses)) //multipartial approved progress has not finished, so wait another response
                            ) 
                    {
                        //Move to next transaction type export information(e.g., from Debit to Credit, Amex to Visa/MC), and receive bank transaction progress infomation in credit mode.
                        Array.Resize(ref arrbankResponses, arrbankResponses.Length + 1);

                        // Reached when the frame is at least three characters long, its third
                        // character is not "0" and ParseFinalResponse found no completed sequence.
                        // Frames shorter than three characters, or with "0" as the third
                        // character, fall to the final else, which parses everything and ends the
                        // loop.
                        strctTranParam = new PinPadTerminalComm.TXPackageParam(this.MSG_STX, this.MSG_ETX, "990"
                           , this.m_strctReq.CompType == "SERIAL" ? true : false); 

                        PayLLogger.WriteCommMsg("Fendazo.CommSendReceive: IP Address: " + this.m_strctReq.CompType + ":" + this.m_strctReq.SerialPort +  
                            "Data to send: " + strctTranParam.DataToSendString, 
                            this.m_intLogProc, 1);
                    
                        //acknowledge the payment terminal that POS received the message
                        m_objComm.SendData(strctTranParam, this.intTransTOMiliSec);
                    }
                    else { ParseBankResponse(arrbankResponses); break; }
                }
            }
            catch
            {
                throw;
            }

        } //commSendReceive

        /// <summary>
        /// Joins all collected frames and looks for the last FIELD_SEPARATOR followed by "100"
        /// whose preceding character is "0". When found, the array shrinks to one element holding
        /// the joined text from three characters before that separator. For example, "7770" plus
        /// "&lt;FS&gt;100Z" joins to "7770&lt;FS&gt;100Z". The separator is at index 4 and index 3
        /// is '0', so the array becomes ["770&lt;FS&gt;100Z"] and true is returned.
        /// </summary>
        private bool ParseFinalResponse(ref string[] arrMultiTransInfo)
        {
            string strUnionMsgInfo = "";
            int i;

            for (i = 0; i < arrMultiTransInfo.Length; i++)
            {
                strUnionMsgInfo += arrMultiTransInfo[i];
            }

            // The i > 0 check ignores a match at the very start, which has no preceding character.
            i = strUnionMsgInfo.LastIndexOf(Convert.ToString(FIELD_SEPARATOR) + "100");
            if ((i > 0) && (strUnionMsgInfo.Substring(i - 1, 1) == "0"))
            {
                Array.Resize(ref arrMultiTransInfo, 1);
                // Math.Max keeps the start at zero when fewer than three characters precede the
                // separator.
                arrMultiTransInfo[0] = strUnionMsgInfo.Substring(Math.Max(i - 3, 0));

                return true;
            }
            else
            {
                return false;
            }
        }

        //this is spearte function added for ping which has precise meaning to us.
        //just want to determine if the payment device is attached.
        //since IXe and i9500 use intermediate fields and stx etx, we aren't really going
        //to understand the response sent back.
        private bool SendPingTrans()
        {
            // Stays false unless an acknowledging reply is read, so every failure path below ends
            // with the "not responding" result.
            bool sentSuccess = false;
            string tmpResponse = "";
          
            try
            {
                PinPadTerminalComm.TXPackageParam strctTranParam;
                // Sent with the same framing as other commands. The short timeouts keep a ping
                // from waiting as long as a transaction.
                strctTranParam = new PinPadTerminalComm.TXPackageParam(this.MSG_STX, 
                    this.MSG_ETX, 
                    "000010", 
                    this.m_strctReq.CompType == "SERIAL" ? true : false);

                try
                {
                    //send the ping to the payment terminal
                    m_objComm.SendData(strctTranParam, 1000);
                }
                catch 
                {
                    //when serial port mode, the payment device sends back DLE a(not 30), and throws exception
                    //2nd attempt when it works
                }

                // Reads whether or not the send threw, because in serial mode the send can fail
                // even though the terminal answered.
                this.m_objComm.ReceiveFrameData(ref tmpResponse 
                    , MSG_STX 
                    , MSG_ETX,
                    this.m_strctReq.CompType == "SERIAL" ? true : false, 
                    3000, // Timeout
                    200, //payment terminal communication port timeout in milliseconds
                    null);

                // Only a reply longer than two characters that begins with "30" counts. Any
                // exception from the receive is swallowed and treated as no reply.
                if (tmpResponse != null && 
                      tmpResponse.Length > 2)
                {
                        if (tmpResponse.Substring(0, 2) == "30") //terminal responding with ack
                        {
                            sentSuccess = true; 

                            //gives the terminal time to finish processing the ping
                            System.Threading.Thread.Sleep(1000); 
                        }
                }
            }
            catch { }
          
                // Sets the response fields itself. The caller then replaces the code with "11".
                if (sentSuccess == false)
                {
                    //payment terminal not responding with ACK back to server
                    this.m_strctResp.ResponseCode = "200";
                    this.m_strctResp.Verbiage = "The payment terminal is not responding";
                    return false;
                }
                else
                {
                    return true;
                }
        } //SendPingTrans
      
        private string ParseError(string strErrorCode, string strHostMsg)
        {
            // These codes are the same set that TransStatusIsNotComplete accepts. For other codes
            // the host text is returned, and without host text the code itself is reported.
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
                    return "Declined by Merchant"; //cashback or surcharge disagreed to
                case "30":
                    return "Invalid ECR/PC Parameter";
                case "95":
                    return "Terminal busy";
            }

            if (string.IsNullOrEmpty(strHostMsg) == false)
            {
                return strHostMsg;
            }
            return "Unknown error code " + strErrorCode;
        } //parseError


        private bool TransStatusIsApproved(string strStatus)
        {
            // Side effect: status "01" marks the response as a partial approval even though it
            // also counts as approved.
            if (strStatus == "01") 
            {
                this.m_strctResp.IsPartialApproval = true; 
            }
            
            return (strStatus == "00" || strStatus == "01") ? true : false;
        }

        private bool TransStatusIsNotComplete(string strStatus)
        {            
            // Status codes that carry an error message. Any status in neither this list nor the
            // approved list leaves ResponseCode unchanged.
            return (strStatus == "10" || strStatus == "11" || strStatus == "12" || strStatus == "13" ||
                strStatus == "14" || strStatus == "15" || strStatus == "16" ||
                strStatus == "30" || strStatus == "95") ? true : false;
        }

        private void ParseBankResponse(string[] strRespData)
        {
            int i;
            string[] strTmpMsg;
            string TransStatus = string.Empty;
            string CardType = string.Empty;
            string HostCode = string.Empty;
            string sMerchantId = string.Empty;

            try
            {
                // Frames are handled in order, and each one can overwrite fields set by an earlier
                // frame. The local TransStatus, CardType and HostCode carry over, so a later frame
                // without them reuses earlier values.
                for (int j = 0; j < strRespData.Length; j++)
                {
                    strTmpMsg = strRespData[j].Split(FIELD_SEPARATOR);

                    // The status comes from the first two characters of the first field. A shorter
                    // first field keeps the status from the previous frame.
                    if (strTmpMsg[0].Length >= 2) { TransStatus = strTmpMsg[0].Substring(0, 2).Trim(); }

                    //Skip the first one, since it is transaction actionCode field.
                    for (i = 1; i < strTmpMsg.Length; i++)
                    {
                        // Each later field is a three-character tag followed by its value. A field
                        // shorter than three characters makes Substring throw, which reaches
                        // ProcessMessage as a "-1" result. Unknown tags are ignored.
                        switch (strTmpMsg[i].Substring(0, 3))
                        {
                            //Status fields
                            case "101":
                                this.m_strctResp.TransStatus = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "102":
                                try
                                {
                                    // A yyMMdd value gets slashes after its second and fourth
                                    // digits, is parsed as yy/MM/dd and is re-emitted as
                                    // dd/MM/yyyy. If parsing fails, the slashed text is kept as it
                                    // is.
                                    this.m_strctResp.TransDate = DateTime.ParseExact(strTmpMsg[i].Substring(3).Trim().Insert(2, "/").Insert(5, "/"), "yy/MM/dd", null).ToString("dd/MM/yyyy");
                                }
                                catch
                                {
                                    this.m_strctResp.TransDate = strTmpMsg[i].Substring(3).Trim().Insert(2, "/").Insert(5, "/");
                                }
                                break;
                            case "103":
                                try
                                {
                                    // HHmmss becomes HH:mm:ss, and ToShortTimeString formats it
                                    // using the current culture. An unparsable value is kept with
                                    // its colons.
                                    this.m_strctResp.TransTime = DateTime.ParseExact(strTmpMsg[i].Substring(3).Trim().Insert(2, ":").Insert(5, ":"), "HH:mm:ss", null).ToShortTimeString();
                                }
                                catch
                                {
                                    this.m_strctResp.TransTime = strTmpMsg[i].Substring(3).Trim().Insert(2, ":").Insert(5, ":");
                                }
                                break;
                            case "105":
                                this.m_strctResp.Tip = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "106":
                                this.m_strctResp.CashBack = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "107":
                                this.m_strctResp.Surcharge = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "109":
                                this.m_strctResp.ApprovedAmount = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "110": //Used in preauth/commit transaction as original invoice number prompt returned from local network server.
                                this.m_strctResp.InvoiceNo = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "112":
                                this.m_strctResp.TermRefNo = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "113":
                                this.m_strctResp.SequenceNumber = strTmpMsg[i].Substring(3).Trim();
                                break;

                            //cardholder info fields
                            case "300":
                                CardType = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "301":
                                this.m_strctResp.CustomerCardDescription = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "302":
                                this.m_strctResp.CardNumber = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "303":
                                this.m_strctResp.Language = ParseLanguage(strTmpMsg[i].Substring(3).Trim());
                                break;
                            case "304":
                                this.m_strctResp.CustomerName = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "305":
                                this.m_strctResp.Account = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "306":
                                this.m_strctResp.CardEntryMode = ResolveCardEntryMode(strTmpMsg[i].Substring(3).Trim());
                                break;
                            case "308":
                                // comes back during debit and credit from the terminal, example:  A0000000031010 
                                this.m_strctResp.EmvAid = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "309":
                                this.m_strctResp.EmvTvr = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "310":
                                this.m_strctResp.EmvTsi = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "311":
                                this.m_strctResp.EmvName = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "312":
                                // CVM values "0" and "1" mean no signature, "3" and any other
                                // value mean a signature is required. The raw value is also kept
                                // in CvmResult.
                                if (strTmpMsg[i].Substring(3).Trim() == "0")
                                {
                                    this.m_strctResp.SignatureReq = "False";
                                }
                                else if (strTmpMsg[i].Substring(3).Trim() == "1")
                                {
                                    this.m_strctResp.SignatureReq = "False";
                                }
                                else if (strTmpMsg[i].Substring(3).Trim() == "3")
                                {
                                    this.m_strctResp.SignatureReq = "True";
                                }
                                else
                                {
                                    this.m_strctResp.SignatureReq = "True";
                                }
                                this.m_strctResp.CvmResult = strTmpMsg[i].Substring(3).Trim();
                                break;

                            //Host Response fields
                            case "400":
                                this.m_strctResp.AuthCode = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "401":
                                this.m_strctResp.HostRespCode = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "402":
                                // Kept locally as well, so ParseError can use the host text as its
                                // fallback message.
                                HostCode = strTmpMsg[i].Substring(3).Trim();
                                this.m_strctResp.HostRespText = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "403":
                                this.m_strctResp.HostISOCode = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "404":
                                this.m_strctResp.DebitRRN = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "406":
                                this.m_strctResp.Trace = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "500":
                                this.m_strctResp.BatchNo = strTmpMsg[i].Substring(3).Trim();
                                break;

                            //Device Info fields
                            case "600":
                                this.m_strctResp.Demo = (strTmpMsg[i].Substring(3).Trim() == "1" ? true : false);
                                break;
                            case "601":
                                this.m_strctResp.TerminalID = strTmpMsg[i].Substring(3).Trim();
                                break;
                            case "602":
                                sMerchantId = strTmpMsg[i].Substring(3).Trim();
                                // MerchantID is assigned only when the value contains a space.
                                // Otherwise it keeps whatever it held before.
                                if (sMerchantId.IndexOf(" ") >= 0)
                                {
                                    this.m_strctResp.MerchantID = sMerchantId;
                                }
                                break;

                            //Receipt Info fields
                            //Header fields
                            case "700":
                            case "701":
                            case "702":
                            case "703":
                            case "704":
                            case "705":
                            case "706":
                                // Each receipt line is appended with a leading "|", so the result
                                // starts with "|" and lines stay in the order received. The footer
                                // and endorsement groups below follow the same rule.
                                this.m_strctResp.Header = this.m_strctResp.Header + "|" + strTmpMsg[i].Substring(3).Trim();
                                break;

                            //Footer fields
                            case "707":
                            case "708":
                            case "709":
                            case "710":
                            case "711":
                            case "712":
                            case "713":
                                this.m_strctResp.Footer = this.m_strctResp.Footer + "|" + strTmpMsg[i].Substring(3).Trim();
                                break;

                            //Merchant Endorsement fields
                            case "714":
                            case "715":
                            case "716":
                            case "717":
                            case "718":
                            case "719":
                                this.m_strctResp.MerchantEndorse = this.m_strctResp.MerchantEndorse + "|" + strTmpMsg[i].Substring(3).Trim();
                                break;

                            //Customer Endorsement fields
                            case "720":
                            case "721":
                            case "722":
                            case "723":
                            case "724":
                            case "725":
                                this.m_strctResp.CustomerEndorse = this.m_strctResp.CustomerEndorse + "|" + strTmpMsg[i].Substring(3).Trim();
                                break;
                        } //match against substring at position 0 of padded 3 zeroes in front
                    } //loop through modem responses

                    // Decided per frame, so the last frame with an approved or error status
                    // determines the final ResponseCode.
                    if (TransStatusIsApproved(TransStatus)) //approved and partial approval
                    {
                        this.m_strctResp.ResponseCode = "0";
                        // Card type is named from the code in field "300". Codes not listed below
                        // become "UNKNOWN".
                        this.m_strctResp.CardType = ParseCardType(CardType, this.m_strctResp.CardNumber);
                    }
                    else if (TransStatusIsNotComplete(TransStatus)) //first time this stuff is hit is card reader not readible error
                    {
                        this.m_strctResp.ResponseCode = TransStatus;
                        this.m_strctResp.Verbiage = ParseError(TransStatus, HostCode);
                    }
                } //byte array received from payment terminal for each multiple card type transactions
            }
            catch
            {
                throw;
            }
        } //parseBankResponse

        // ----Parse Credit Card Type
        private string ParseCardType(string strTransCardType, string strCardNo)
        {
            // Two-digit codes. Both "08" and any unlisted or empty code give "UNKNOWN".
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
                case "08":
                    return "UNKNOWN";
                case "09":
                    return "GIFT";
                case "10":
                    return "CASH";
                case "11":
                    return "EBTFOODSTAMP";
                case "12":
                    return "EBTCASH";
                default:
                    return "UNKNOWN";
            }
        }

        // ---- Parse Language
        private string ParseLanguage(string strLanguage)
        {
            // Only "0" and "1" are recognized. Anything else gives an empty string.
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

        // ---- Resolve Card Entry method
        private string ResolveCardEntryMode(string strMsgData)
        {
            // Single-character codes map to one-letter entry modes. Empty or unlisted codes give
            // "O".
            switch (strMsgData)
            {
                //Swiped
                case "0":
                case "4":
                    return "S";
                //Manually entered
                case "1":
                    return "I";
                //Smart card
                case "2":
                    return "C";
                //Swiped and COF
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

        #region IDisposable Interface implementation

        //this function terminates the comport handle to enable the port to talk with multiple applications
        public void Dispose()
        {
            // Does nothing when no link was created. Otherwise it sets the cancel flag before
            // disposing, so that the link is told to stop before it is released.
            if (this.m_objComm != null)
            {
                this.m_objComm.CancelCommuncation = true;
                this.m_objComm.Dispose();
            }
        }

        #endregion

    } //REQUEST PROCESSING CLASS

} //GLOBAL V2 NAMESPCAE
